<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RitenutaControl
    Inherits DorveRen.CheckedControl

    'Control esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTipoRitenuta = New System.Windows.Forms.Label
        Me.cmbTipoRitenuta = New System.Windows.Forms.ComboBox
        Me.txtImportoRitenuta = New DorveRen.CurrencyTextBox
        Me.lblImporto = New System.Windows.Forms.Label
        Me.lblAliquota = New System.Windows.Forms.Label
        Me.txtRitenutaAliquota = New DorveRen.CurrencyTextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbCausalePagamento = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'lblTipoRitenuta
        '
        Me.lblTipoRitenuta.Location = New System.Drawing.Point(3, 7)
        Me.lblTipoRitenuta.Name = "lblTipoRitenuta"
        Me.lblTipoRitenuta.Size = New System.Drawing.Size(149, 20)
        Me.lblTipoRitenuta.TabIndex = 0
        Me.lblTipoRitenuta.Text = "Tipo"
        '
        'cmbTipoRitenuta
        '
        Me.cmbTipoRitenuta.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTipoRitenuta.FormattingEnabled = True
        Me.cmbTipoRitenuta.Location = New System.Drawing.Point(158, 4)
        Me.cmbTipoRitenuta.Name = "cmbTipoRitenuta"
        Me.cmbTipoRitenuta.Size = New System.Drawing.Size(175, 21)
        Me.cmbTipoRitenuta.TabIndex = 1
        '
        'txtImportoRitenuta
        '
        Me.txtImportoRitenuta.Location = New System.Drawing.Point(158, 32)
        Me.txtImportoRitenuta.Name = "txtImportoRitenuta"
        Me.txtImportoRitenuta.Size = New System.Drawing.Size(175, 20)
        Me.txtImportoRitenuta.TabIndex = 2
        '
        'lblImporto
        '
        Me.lblImporto.Location = New System.Drawing.Point(3, 35)
        Me.lblImporto.Name = "lblImporto"
        Me.lblImporto.Size = New System.Drawing.Size(149, 20)
        Me.lblImporto.TabIndex = 3
        Me.lblImporto.Text = "Importo"
        '
        'lblAliquota
        '
        Me.lblAliquota.Location = New System.Drawing.Point(3, 61)
        Me.lblAliquota.Name = "lblAliquota"
        Me.lblAliquota.Size = New System.Drawing.Size(149, 20)
        Me.lblAliquota.TabIndex = 5
        Me.lblAliquota.Text = "Aliquota"
        '
        'txtRitenutaAliquota
        '
        Me.txtRitenutaAliquota.Location = New System.Drawing.Point(158, 58)
        Me.txtRitenutaAliquota.Name = "txtRitenutaAliquota"
        Me.txtRitenutaAliquota.Size = New System.Drawing.Size(175, 20)
        Me.txtRitenutaAliquota.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(3, 87)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(149, 20)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Causale pagamento"
        '
        'cmbCausalePagamento
        '
        Me.cmbCausalePagamento.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbCausalePagamento.FormattingEnabled = True
        Me.cmbCausalePagamento.Location = New System.Drawing.Point(158, 84)
        Me.cmbCausalePagamento.Name = "cmbCausalePagamento"
        Me.cmbCausalePagamento.Size = New System.Drawing.Size(175, 21)
        Me.cmbCausalePagamento.TabIndex = 8
        '
        'RitenutaControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbCausalePagamento)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblAliquota)
        Me.Controls.Add(Me.txtRitenutaAliquota)
        Me.Controls.Add(Me.lblImporto)
        Me.Controls.Add(Me.txtImportoRitenuta)
        Me.Controls.Add(Me.cmbTipoRitenuta)
        Me.Controls.Add(Me.lblTipoRitenuta)
        Me.Name = "RitenutaControl"
        Me.Size = New System.Drawing.Size(336, 115)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTipoRitenuta As System.Windows.Forms.Label
    Friend WithEvents cmbTipoRitenuta As System.Windows.Forms.ComboBox
    Friend WithEvents txtImportoRitenuta As CurrencyTextBox
    Friend WithEvents lblImporto As System.Windows.Forms.Label
    Friend WithEvents lblAliquota As System.Windows.Forms.Label
    Friend WithEvents txtRitenutaAliquota As CurrencyTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbCausalePagamento As System.Windows.Forms.ComboBox

End Class
