<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrasmissionControl
    Inherits Global.DorveRen.CheckedControl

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
        Dim DatiAnagrafici3 As DorveRen.DatiAnagrafici = New DorveRen.DatiAnagrafici()
        Dim Sede1 As DorveRen.Sede = New DorveRen.Sede()
        Me.AnagraficaControl1 = New DorveRen.AnagraficaControl()
        Me.chkTrasmitterIsEmitter = New System.Windows.Forms.CheckBox()
        Me.lblProgressivoInvio = New System.Windows.Forms.Label()
        Me.numProgressivoInvio = New System.Windows.Forms.NumericUpDown()
        CType(Me.numProgressivoInvio, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AnagraficaControl1
        '
        Me.AnagraficaControl1.DatiAna = DatiAnagrafici3
        Me.AnagraficaControl1.DatiSede = Sede1
        Me.AnagraficaControl1.Location = New System.Drawing.Point(0, 28)
        Me.AnagraficaControl1.MinimumSize = New System.Drawing.Size(401, 109)
        Me.AnagraficaControl1.Name = "AnagraficaControl1"
        Me.AnagraficaControl1.ShowRF = True
        Me.AnagraficaControl1.Size = New System.Drawing.Size(528, 112)
        Me.AnagraficaControl1.TabIndex = 3
        '
        'chkTrasmitterIsEmitter
        '
        Me.chkTrasmitterIsEmitter.Location = New System.Drawing.Point(3, 3)
        Me.chkTrasmitterIsEmitter.Name = "chkTrasmitterIsEmitter"
        Me.chkTrasmitterIsEmitter.Size = New System.Drawing.Size(525, 19)
        Me.chkTrasmitterIsEmitter.TabIndex = 2
        Me.chkTrasmitterIsEmitter.Text = "Coincide all'emittente"
        Me.chkTrasmitterIsEmitter.UseVisualStyleBackColor = True
        '
        'lblProgressivoInvio
        '
        Me.lblProgressivoInvio.Location = New System.Drawing.Point(534, 5)
        Me.lblProgressivoInvio.Name = "lblProgressivoInvio"
        Me.lblProgressivoInvio.Size = New System.Drawing.Size(97, 20)
        Me.lblProgressivoInvio.TabIndex = 4
        Me.lblProgressivoInvio.Text = "N.progressivo invio"
        '
        'numProgressivoInvio
        '
        Me.numProgressivoInvio.Location = New System.Drawing.Point(637, 3)
        Me.numProgressivoInvio.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numProgressivoInvio.Name = "numProgressivoInvio"
        Me.numProgressivoInvio.Size = New System.Drawing.Size(60, 20)
        Me.numProgressivoInvio.TabIndex = 7
        Me.numProgressivoInvio.ThousandsSeparator = True
        '
        'TrasmissionControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.numProgressivoInvio)
        Me.Controls.Add(Me.lblProgressivoInvio)
        Me.Controls.Add(Me.AnagraficaControl1)
        Me.Controls.Add(Me.chkTrasmitterIsEmitter)
        Me.Name = "TrasmissionControl"
        Me.Size = New System.Drawing.Size(700, 162)
        CType(Me.numProgressivoInvio, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AnagraficaControl1 As AnagraficaControl
    Friend WithEvents chkTrasmitterIsEmitter As System.Windows.Forms.CheckBox
    Friend WithEvents lblProgressivoInvio As System.Windows.Forms.Label
    Friend WithEvents numProgressivoInvio As System.Windows.Forms.NumericUpDown

End Class
