<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CodiceDestinatarioControl
    Inherits CheckedControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCodDest = New System.Windows.Forms.Label()
        Me.cmbCodDest = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'lblCodDest
        '
        Me.lblCodDest.Location = New System.Drawing.Point(3, 3)
        Me.lblCodDest.Name = "lblCodDest"
        Me.lblCodDest.Size = New System.Drawing.Size(148, 20)
        Me.lblCodDest.TabIndex = 2
        Me.lblCodDest.Text = "Codice destinatario"
        '
        'cmbCodDest
        '
        Me.cmbCodDest.FormattingEnabled = True
        Me.cmbCodDest.Location = New System.Drawing.Point(157, 3)
        Me.cmbCodDest.MaxLength = 6
        Me.cmbCodDest.Name = "cmbCodDest"
        Me.cmbCodDest.Size = New System.Drawing.Size(364, 21)
        Me.cmbCodDest.TabIndex = 0
        '
        'CodiceDestinatarioControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbCodDest)
        Me.Controls.Add(Me.lblCodDest)
        Me.Name = "CodiceDestinatarioControl"
        Me.Size = New System.Drawing.Size(524, 69)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblCodDest As System.Windows.Forms.Label
    Friend WithEvents cmbCodDest As System.Windows.Forms.ComboBox

End Class
