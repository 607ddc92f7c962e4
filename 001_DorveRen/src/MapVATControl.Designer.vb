<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapVATControl
    Inherits CheckedControl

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

    'Richiesto da Progettazione Controlli Windows
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue richiede la Progettazione Controlli Windows
    'Può essere modificata l'utilizzo di Progettazione Controlli Windows.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblRefNormativo = New System.Windows.Forms.Label()
        Me.lblNatura = New System.Windows.Forms.Label()
        Me.lblImponibile = New System.Windows.Forms.Label()
        Me.lblTipoIVA = New System.Windows.Forms.Label()
        Me.lblDescIVA = New System.Windows.Forms.Label()
        Me.lblCoIVA = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblRefNormativo
        '
        Me.lblRefNormativo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRefNormativo.Location = New System.Drawing.Point(553, 4)
        Me.lblRefNormativo.Name = "lblRefNormativo"
        Me.lblRefNormativo.Size = New System.Drawing.Size(95, 16)
        Me.lblRefNormativo.TabIndex = 5
        Me.lblRefNormativo.Text = "Riferimento normativo"
        '
        'lblNatura
        '
        Me.lblNatura.Location = New System.Drawing.Point(298, 4)
        Me.lblNatura.Name = "lblNatura"
        Me.lblNatura.Size = New System.Drawing.Size(40, 16)
        Me.lblNatura.TabIndex = 4
        Me.lblNatura.Text = "Natura"
        '
        'lblImponibile
        '
        Me.lblImponibile.Location = New System.Drawing.Point(232, 4)
        Me.lblImponibile.Name = "lblImponibile"
        Me.lblImponibile.Size = New System.Drawing.Size(60, 16)
        Me.lblImponibile.TabIndex = 3
        Me.lblImponibile.Text = "Imponibile"
        '
        'lblTipoIVA
        '
        Me.lblTipoIVA.Location = New System.Drawing.Point(196, 4)
        Me.lblTipoIVA.Name = "lblTipoIVA"
        Me.lblTipoIVA.Size = New System.Drawing.Size(30, 16)
        Me.lblTipoIVA.TabIndex = 2
        Me.lblTipoIVA.Text = "Tipo"
        '
        'lblDescIVA
        '
        Me.lblDescIVA.Location = New System.Drawing.Point(70, 4)
        Me.lblDescIVA.Name = "lblDescIVA"
        Me.lblDescIVA.Size = New System.Drawing.Size(120, 16)
        Me.lblDescIVA.TabIndex = 1
        Me.lblDescIVA.Text = "Descrizione"
        '
        'lblCoIVA
        '
        Me.lblCoIVA.Location = New System.Drawing.Point(4, 4)
        Me.lblCoIVA.Name = "lblCoIVA"
        Me.lblCoIVA.Size = New System.Drawing.Size(60, 16)
        Me.lblCoIVA.TabIndex = 0
        Me.lblCoIVA.Text = "Codice IVA"
        '
        'MapVATControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblRefNormativo)
        Me.Controls.Add(Me.lblNatura)
        Me.Controls.Add(Me.lblImponibile)
        Me.Controls.Add(Me.lblTipoIVA)
        Me.Controls.Add(Me.lblDescIVA)
        Me.Controls.Add(Me.lblCoIVA)
        Me.Name = "MapVATControl"
        Me.Size = New System.Drawing.Size(651, 80)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblCoIVA As System.Windows.Forms.Label
    Friend WithEvents lblDescIVA As System.Windows.Forms.Label
    Friend WithEvents lblTipoIVA As System.Windows.Forms.Label
    Friend WithEvents lblImponibile As System.Windows.Forms.Label
    Friend WithEvents lblNatura As System.Windows.Forms.Label
    Friend WithEvents lblRefNormativo As System.Windows.Forms.Label

End Class
