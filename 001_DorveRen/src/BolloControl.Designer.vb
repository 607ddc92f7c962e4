<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BolloControl
    Inherits CheckedControl

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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
        Me.lblAliquota = New System.Windows.Forms.Label()
        Me.txtImportoBollo = New DorveRen.CurrencyTextBox()
        Me.lblImporto = New System.Windows.Forms.Label()
        Me.txtNumBollo = New DorveRen.RegularTextBox()
        Me.SuspendLayout()
        '
        'lblAliquota
        '
        Me.lblAliquota.Location = New System.Drawing.Point(3, 32)
        Me.lblAliquota.Name = "lblAliquota"
        Me.lblAliquota.Size = New System.Drawing.Size(149, 20)
        Me.lblAliquota.TabIndex = 9
        Me.lblAliquota.Text = "Importo"
        '
        'txtImportoBollo
        '
        Me.txtImportoBollo.Location = New System.Drawing.Point(161, 29)
        Me.txtImportoBollo.Name = "txtImportoBollo"
        Me.txtImportoBollo.Size = New System.Drawing.Size(161, 20)
        Me.txtImportoBollo.TabIndex = 8
        '
        'lblImporto
        '
        Me.lblImporto.Location = New System.Drawing.Point(3, 6)
        Me.lblImporto.Name = "lblImporto"
        Me.lblImporto.Size = New System.Drawing.Size(149, 20)
        Me.lblImporto.TabIndex = 7
        Me.lblImporto.Text = "Numero Bollo"
        '
        'txtNumBollo
        '
        Me.txtNumBollo.Location = New System.Drawing.Point(161, 3)
        Me.txtNumBollo.Name = "txtNumBollo"
        Me.txtNumBollo.Size = New System.Drawing.Size(161, 20)
        Me.txtNumBollo.TabIndex = 6
        '
        'BolloControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblAliquota)
        Me.Controls.Add(Me.txtImportoBollo)
        Me.Controls.Add(Me.lblImporto)
        Me.Controls.Add(Me.txtNumBollo)
        Me.Name = "BolloControl"
        Me.Size = New System.Drawing.Size(325, 93)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblAliquota As System.Windows.Forms.Label
    Friend WithEvents txtImportoBollo As CurrencyTextBox
    Friend WithEvents lblImporto As System.Windows.Forms.Label
    Friend WithEvents txtNumBollo As RegularTextBox
End Class
