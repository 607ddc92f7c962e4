<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnagraficaControl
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmbRegFisc = New System.Windows.Forms.ComboBox()
        Me.lblRegFisc = New System.Windows.Forms.Label()
        Me.txtNumCiv = New DorveRen.RegularTextBox()
        Me.lblNumCiv = New System.Windows.Forms.Label()
        Me.lblPartitaIVA = New System.Windows.Forms.Label()
        Me.txtPartitaIVA = New System.Windows.Forms.TextBox()
        Me.lblFiscalCode = New System.Windows.Forms.Label()
        Me.txtFiscalCode = New System.Windows.Forms.TextBox()
        Me.lblProv = New System.Windows.Forms.Label()
        Me.txtProv = New DorveRen.RegularTextBox()
        Me.lblCAP = New System.Windows.Forms.Label()
        Me.txtCAP = New DorveRen.RegularTextBox()
        Me.lblTown = New System.Windows.Forms.Label()
        Me.txtTown = New DorveRen.RegularTextBox()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.txtAddress = New DorveRen.RegularTextBox()
        Me.lblRagSoc = New System.Windows.Forms.Label()
        Me.txtRagSoc = New DorveRen.RegularTextBox()
        Me.SuspendLayout()
        '
        'cmbRegFisc
        '
        Me.cmbRegFisc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbRegFisc.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRegFisc.FormattingEnabled = True
        Me.cmbRegFisc.Location = New System.Drawing.Point(470, 81)
        Me.cmbRegFisc.Name = "cmbRegFisc"
        Me.cmbRegFisc.Size = New System.Drawing.Size(54, 21)
        Me.cmbRegFisc.TabIndex = 17
        '
        'lblRegFisc
        '
        Me.lblRegFisc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRegFisc.Location = New System.Drawing.Point(432, 84)
        Me.lblRegFisc.Name = "lblRegFisc"
        Me.lblRegFisc.Size = New System.Drawing.Size(32, 20)
        Me.lblRegFisc.TabIndex = 16
        Me.lblRegFisc.Text = "RF"
        '
        'txtNumCiv
        '
        Me.txtNumCiv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNumCiv.Location = New System.Drawing.Point(482, 29)
        Me.txtNumCiv.MaxLength = 9
        Me.txtNumCiv.Name = "txtNumCiv"
        Me.txtNumCiv.Size = New System.Drawing.Size(43, 20)
        Me.txtNumCiv.TabIndex = 5
        '
        'lblNumCiv
        '
        Me.lblNumCiv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNumCiv.Location = New System.Drawing.Point(457, 32)
        Me.lblNumCiv.Name = "lblNumCiv"
        Me.lblNumCiv.Size = New System.Drawing.Size(19, 20)
        Me.lblNumCiv.TabIndex = 4
        Me.lblNumCiv.Text = "N."
        '
        'lblPartitaIVA
        '
        Me.lblPartitaIVA.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPartitaIVA.Location = New System.Drawing.Point(251, 84)
        Me.lblPartitaIVA.Name = "lblPartitaIVA"
        Me.lblPartitaIVA.Size = New System.Drawing.Size(66, 20)
        Me.lblPartitaIVA.TabIndex = 14
        Me.lblPartitaIVA.Text = "Partita IVA"
        '
        'txtPartitaIVA
        '
        Me.txtPartitaIVA.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPartitaIVA.Location = New System.Drawing.Point(323, 81)
        Me.txtPartitaIVA.MaxLength = 11
        Me.txtPartitaIVA.Name = "txtPartitaIVA"
        Me.txtPartitaIVA.Size = New System.Drawing.Size(103, 20)
        Me.txtPartitaIVA.TabIndex = 15
        '
        'lblFiscalCode
        '
        Me.lblFiscalCode.Location = New System.Drawing.Point(3, 84)
        Me.lblFiscalCode.Name = "lblFiscalCode"
        Me.lblFiscalCode.Size = New System.Drawing.Size(94, 20)
        Me.lblFiscalCode.TabIndex = 12
        Me.lblFiscalCode.Text = "Codice fiscale"
        '
        'txtFiscalCode
        '
        Me.txtFiscalCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFiscalCode.Location = New System.Drawing.Point(103, 81)
        Me.txtFiscalCode.MaxLength = 16
        Me.txtFiscalCode.Name = "txtFiscalCode"
        Me.txtFiscalCode.Size = New System.Drawing.Size(142, 20)
        Me.txtFiscalCode.TabIndex = 13
        '
        'lblProv
        '
        Me.lblProv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProv.Location = New System.Drawing.Point(444, 58)
        Me.lblProv.Name = "lblProv"
        Me.lblProv.Size = New System.Drawing.Size(32, 20)
        Me.lblProv.TabIndex = 10
        Me.lblProv.Text = "Prov."
        '
        'txtProv
        '
        Me.txtProv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtProv.Location = New System.Drawing.Point(482, 55)
        Me.txtProv.MaxLength = 2
        Me.txtProv.Name = "txtProv"
        Me.txtProv.Size = New System.Drawing.Size(43, 20)
        Me.txtProv.TabIndex = 11
        '
        'lblCAP
        '
        Me.lblCAP.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCAP.Location = New System.Drawing.Point(365, 58)
        Me.lblCAP.Name = "lblCAP"
        Me.lblCAP.Size = New System.Drawing.Size(31, 20)
        Me.lblCAP.TabIndex = 8
        Me.lblCAP.Text = "CAP"
        '
        'txtCAP
        '
        Me.txtCAP.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCAP.Location = New System.Drawing.Point(402, 55)
        Me.txtCAP.MaxLength = 5
        Me.txtCAP.Name = "txtCAP"
        Me.txtCAP.Size = New System.Drawing.Size(36, 20)
        Me.txtCAP.TabIndex = 9
        '
        'lblTown
        '
        Me.lblTown.Location = New System.Drawing.Point(3, 58)
        Me.lblTown.Name = "lblTown"
        Me.lblTown.Size = New System.Drawing.Size(94, 20)
        Me.lblTown.TabIndex = 6
        Me.lblTown.Text = "Città/Comune"
        '
        'txtTown
        '
        Me.txtTown.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTown.Location = New System.Drawing.Point(103, 55)
        Me.txtTown.MaxLength = 255
        Me.txtTown.Name = "txtTown"
        Me.txtTown.Size = New System.Drawing.Size(256, 20)
        Me.txtTown.TabIndex = 7
        '
        'lblAddress
        '
        Me.lblAddress.Location = New System.Drawing.Point(3, 32)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(94, 20)
        Me.lblAddress.TabIndex = 2
        Me.lblAddress.Text = "Indirizzo"
        '
        'txtAddress
        '
        Me.txtAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAddress.Location = New System.Drawing.Point(103, 29)
        Me.txtAddress.MaxLength = 255
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(351, 20)
        Me.txtAddress.TabIndex = 3
        '
        'lblRagSoc
        '
        Me.lblRagSoc.Location = New System.Drawing.Point(3, 6)
        Me.lblRagSoc.Name = "lblRagSoc"
        Me.lblRagSoc.Size = New System.Drawing.Size(94, 20)
        Me.lblRagSoc.TabIndex = 0
        Me.lblRagSoc.Text = "Ragione sociale"
        '
        'txtRagSoc
        '
        Me.txtRagSoc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRagSoc.Location = New System.Drawing.Point(103, 3)
        Me.txtRagSoc.MaxLength = 255
        Me.txtRagSoc.Name = "txtRagSoc"
        Me.txtRagSoc.Size = New System.Drawing.Size(422, 20)
        Me.txtRagSoc.TabIndex = 1
        '
        'AnagraficaControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbRegFisc)
        Me.Controls.Add(Me.lblRegFisc)
        Me.Controls.Add(Me.txtNumCiv)
        Me.Controls.Add(Me.lblNumCiv)
        Me.Controls.Add(Me.lblPartitaIVA)
        Me.Controls.Add(Me.txtPartitaIVA)
        Me.Controls.Add(Me.lblFiscalCode)
        Me.Controls.Add(Me.txtFiscalCode)
        Me.Controls.Add(Me.lblProv)
        Me.Controls.Add(Me.txtProv)
        Me.Controls.Add(Me.lblCAP)
        Me.Controls.Add(Me.txtCAP)
        Me.Controls.Add(Me.lblTown)
        Me.Controls.Add(Me.txtTown)
        Me.Controls.Add(Me.lblAddress)
        Me.Controls.Add(Me.txtAddress)
        Me.Controls.Add(Me.lblRagSoc)
        Me.Controls.Add(Me.txtRagSoc)
        Me.MinimumSize = New System.Drawing.Size(528, 109)
        Me.Name = "AnagraficaControl"
        Me.Size = New System.Drawing.Size(528, 109)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblRagSoc As System.Windows.Forms.Label
    Friend WithEvents txtRagSoc As RegularTextBox
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents txtAddress As RegularTextBox
    Friend WithEvents lblTown As System.Windows.Forms.Label
    Friend WithEvents txtTown As RegularTextBox
    Friend WithEvents lblCAP As System.Windows.Forms.Label
    Friend WithEvents txtCAP As RegularTextBox
    Friend WithEvents lblProv As System.Windows.Forms.Label
    Friend WithEvents txtProv As RegularTextBox
    Friend WithEvents lblFiscalCode As System.Windows.Forms.Label
    Friend WithEvents txtFiscalCode As System.Windows.Forms.TextBox
    Friend WithEvents lblPartitaIVA As System.Windows.Forms.Label
    Friend WithEvents txtPartitaIVA As System.Windows.Forms.TextBox
    Friend WithEvents lblNumCiv As System.Windows.Forms.Label
    Friend WithEvents txtNumCiv As RegularTextBox
    Friend WithEvents lblRegFisc As System.Windows.Forms.Label
    Friend WithEvents cmbRegFisc As System.Windows.Forms.ComboBox

End Class
