<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PagamentoControl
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblIstitutoFinanziario = New System.Windows.Forms.Label()
        Me.txtIstitutoFinanziario = New DorveRen.RegularTextBox()
        Me.lblImporto = New System.Windows.Forms.Label()
        Me.txtImportoPagamento = New DorveRen.CurrencyTextBox()
        Me.lblModalitaPagamento = New System.Windows.Forms.Label()
        Me.cmbModalitaPagamento = New System.Windows.Forms.ComboBox()
        Me.lblIBAN = New System.Windows.Forms.Label()
        Me.txtIBAN = New DorveRen.RegularTextBox()
        Me.lblDataRiferimento = New System.Windows.Forms.Label()
        Me.lblGiorni = New System.Windows.Forms.Label()
        Me.txtGiorni = New DorveRen.RegularTextBox()
        Me.lblDataScadenza = New System.Windows.Forms.Label()
        Me.dtpRiferimento = New System.Windows.Forms.DateTimePicker()
        Me.dtpScadenza = New System.Windows.Forms.DateTimePicker()
        Me.lblTotalAmount = New System.Windows.Forms.Label()
        Me.txtTotalAmount = New DorveRen.CurrencyTextBox()
        Me.lblRounding = New System.Windows.Forms.Label()
        Me.txtRounding = New DorveRen.CurrencyTextBox()
        Me.cmbSplitPayment = New System.Windows.Forms.ComboBox()
        Me.lblSplitPayment = New System.Windows.Forms.Label()
        Me.chkShowRefDate = New System.Windows.Forms.CheckBox()
        Me.chkShowDays = New System.Windows.Forms.CheckBox()
        Me.chkShowPaymentDate = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblIstitutoFinanziario
        '
        Me.lblIstitutoFinanziario.Location = New System.Drawing.Point(3, 135)
        Me.lblIstitutoFinanziario.Name = "lblIstitutoFinanziario"
        Me.lblIstitutoFinanziario.Size = New System.Drawing.Size(137, 20)
        Me.lblIstitutoFinanziario.TabIndex = 10
        Me.lblIstitutoFinanziario.Text = "Istituto Finanziario"
        '
        'txtIstitutoFinanziario
        '
        Me.txtIstitutoFinanziario.Location = New System.Drawing.Point(146, 135)
        Me.txtIstitutoFinanziario.Name = "txtIstitutoFinanziario"
        Me.txtIstitutoFinanziario.Size = New System.Drawing.Size(161, 20)
        Me.txtIstitutoFinanziario.TabIndex = 11
        '
        'lblImporto
        '
        Me.lblImporto.Location = New System.Drawing.Point(3, 85)
        Me.lblImporto.Name = "lblImporto"
        Me.lblImporto.Size = New System.Drawing.Size(137, 20)
        Me.lblImporto.TabIndex = 6
        Me.lblImporto.Text = "Importo Pagamento"
        '
        'txtImportoPagamento
        '
        Me.txtImportoPagamento.Enabled = False
        Me.txtImportoPagamento.Location = New System.Drawing.Point(146, 82)
        Me.txtImportoPagamento.Name = "txtImportoPagamento"
        Me.txtImportoPagamento.Size = New System.Drawing.Size(161, 20)
        Me.txtImportoPagamento.TabIndex = 7
        '
        'lblModalitaPagamento
        '
        Me.lblModalitaPagamento.Location = New System.Drawing.Point(3, 109)
        Me.lblModalitaPagamento.Name = "lblModalitaPagamento"
        Me.lblModalitaPagamento.Size = New System.Drawing.Size(137, 20)
        Me.lblModalitaPagamento.TabIndex = 8
        Me.lblModalitaPagamento.Text = "Modalità Pagamento"
        '
        'cmbModalitaPagamento
        '
        Me.cmbModalitaPagamento.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModalitaPagamento.FormattingEnabled = True
        Me.cmbModalitaPagamento.Location = New System.Drawing.Point(146, 108)
        Me.cmbModalitaPagamento.Name = "cmbModalitaPagamento"
        Me.cmbModalitaPagamento.Size = New System.Drawing.Size(161, 21)
        Me.cmbModalitaPagamento.TabIndex = 9
        '
        'lblIBAN
        '
        Me.lblIBAN.Location = New System.Drawing.Point(317, 135)
        Me.lblIBAN.Name = "lblIBAN"
        Me.lblIBAN.Size = New System.Drawing.Size(118, 20)
        Me.lblIBAN.TabIndex = 18
        Me.lblIBAN.Text = "IBAN"
        '
        'txtIBAN
        '
        Me.txtIBAN.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtIBAN.Location = New System.Drawing.Point(441, 132)
        Me.txtIBAN.MaxLength = 27
        Me.txtIBAN.Name = "txtIBAN"
        Me.txtIBAN.Size = New System.Drawing.Size(256, 20)
        Me.txtIBAN.TabIndex = 19
        '
        'lblDataRiferimento
        '
        Me.lblDataRiferimento.Location = New System.Drawing.Point(314, 58)
        Me.lblDataRiferimento.Name = "lblDataRiferimento"
        Me.lblDataRiferimento.Size = New System.Drawing.Size(121, 20)
        Me.lblDataRiferimento.TabIndex = 12
        Me.lblDataRiferimento.Text = "Data Riferimento"
        '
        'lblGiorni
        '
        Me.lblGiorni.Location = New System.Drawing.Point(314, 83)
        Me.lblGiorni.Name = "lblGiorni"
        Me.lblGiorni.Size = New System.Drawing.Size(121, 20)
        Me.lblGiorni.TabIndex = 14
        Me.lblGiorni.Text = "Giorni"
        '
        'txtGiorni
        '
        Me.txtGiorni.Location = New System.Drawing.Point(441, 81)
        Me.txtGiorni.MaxLength = 34
        Me.txtGiorni.Name = "txtGiorni"
        Me.txtGiorni.Size = New System.Drawing.Size(161, 20)
        Me.txtGiorni.TabIndex = 15
        '
        'lblDataScadenza
        '
        Me.lblDataScadenza.Location = New System.Drawing.Point(314, 109)
        Me.lblDataScadenza.Name = "lblDataScadenza"
        Me.lblDataScadenza.Size = New System.Drawing.Size(121, 20)
        Me.lblDataScadenza.TabIndex = 16
        Me.lblDataScadenza.Text = "Scadenza"
        '
        'dtpRiferimento
        '
        Me.dtpRiferimento.Location = New System.Drawing.Point(441, 55)
        Me.dtpRiferimento.Name = "dtpRiferimento"
        Me.dtpRiferimento.Size = New System.Drawing.Size(161, 20)
        Me.dtpRiferimento.TabIndex = 13
        '
        'dtpScadenza
        '
        Me.dtpScadenza.Location = New System.Drawing.Point(441, 106)
        Me.dtpScadenza.Name = "dtpScadenza"
        Me.dtpScadenza.Size = New System.Drawing.Size(161, 20)
        Me.dtpScadenza.TabIndex = 17
        '
        'lblTotalAmount
        '
        Me.lblTotalAmount.Location = New System.Drawing.Point(3, 6)
        Me.lblTotalAmount.Name = "lblTotalAmount"
        Me.lblTotalAmount.Size = New System.Drawing.Size(137, 20)
        Me.lblTotalAmount.TabIndex = 0
        Me.lblTotalAmount.Text = "Importo totale (da fattura)"
        '
        'txtTotalAmount
        '
        Me.txtTotalAmount.Location = New System.Drawing.Point(146, 3)
        Me.txtTotalAmount.MaxLength = 6
        Me.txtTotalAmount.Name = "txtTotalAmount"
        Me.txtTotalAmount.ReadOnly = True
        Me.txtTotalAmount.Size = New System.Drawing.Size(161, 20)
        Me.txtTotalAmount.TabIndex = 1
        '
        'lblRounding
        '
        Me.lblRounding.Location = New System.Drawing.Point(3, 32)
        Me.lblRounding.Name = "lblRounding"
        Me.lblRounding.Size = New System.Drawing.Size(137, 20)
        Me.lblRounding.TabIndex = 2
        Me.lblRounding.Text = "Arrotondamento"
        '
        'txtRounding
        '
        Me.txtRounding.Location = New System.Drawing.Point(146, 29)
        Me.txtRounding.MaxLength = 20
        Me.txtRounding.Name = "txtRounding"
        Me.txtRounding.Size = New System.Drawing.Size(161, 20)
        Me.txtRounding.TabIndex = 3
        '
        'cmbSplitPayment
        '
        Me.cmbSplitPayment.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSplitPayment.FormattingEnabled = True
        Me.cmbSplitPayment.Location = New System.Drawing.Point(146, 55)
        Me.cmbSplitPayment.Name = "cmbSplitPayment"
        Me.cmbSplitPayment.Size = New System.Drawing.Size(161, 21)
        Me.cmbSplitPayment.TabIndex = 5
        '
        'lblSplitPayment
        '
        Me.lblSplitPayment.Location = New System.Drawing.Point(3, 61)
        Me.lblSplitPayment.Name = "lblSplitPayment"
        Me.lblSplitPayment.Size = New System.Drawing.Size(137, 20)
        Me.lblSplitPayment.TabIndex = 4
        Me.lblSplitPayment.Text = "Esigibilità IVA"
        '
        'chkShowRefDate
        '
        Me.chkShowRefDate.Location = New System.Drawing.Point(608, 55)
        Me.chkShowRefDate.Name = "chkShowRefDate"
        Me.chkShowRefDate.Size = New System.Drawing.Size(175, 20)
        Me.chkShowRefDate.TabIndex = 20
        Me.chkShowRefDate.Text = "Indica in fattura"
        Me.chkShowRefDate.UseVisualStyleBackColor = True
        '
        'chkShowDays
        '
        Me.chkShowDays.Location = New System.Drawing.Point(608, 81)
        Me.chkShowDays.Name = "chkShowDays"
        Me.chkShowDays.Size = New System.Drawing.Size(175, 20)
        Me.chkShowDays.TabIndex = 21
        Me.chkShowDays.Text = "Indica in fattura"
        Me.chkShowDays.UseVisualStyleBackColor = True
        '
        'chkShowPaymentDate
        '
        Me.chkShowPaymentDate.Location = New System.Drawing.Point(608, 106)
        Me.chkShowPaymentDate.Name = "chkShowPaymentDate"
        Me.chkShowPaymentDate.Size = New System.Drawing.Size(175, 20)
        Me.chkShowPaymentDate.TabIndex = 22
        Me.chkShowPaymentDate.Text = "Indica in fattura"
        Me.chkShowPaymentDate.UseVisualStyleBackColor = True
        '
        'PagamentoControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblIstitutoFinanziario)
        Me.Controls.Add(Me.txtIstitutoFinanziario)
        Me.Controls.Add(Me.lblImporto)
        Me.Controls.Add(Me.txtImportoPagamento)
        Me.Controls.Add(Me.lblModalitaPagamento)
        Me.Controls.Add(Me.cmbModalitaPagamento)
        Me.Controls.Add(Me.lblIBAN)
        Me.Controls.Add(Me.txtIBAN)
        Me.Controls.Add(Me.lblDataRiferimento)
        Me.Controls.Add(Me.lblGiorni)
        Me.Controls.Add(Me.txtGiorni)
        Me.Controls.Add(Me.lblDataScadenza)
        Me.Controls.Add(Me.dtpRiferimento)
        Me.Controls.Add(Me.dtpScadenza)
        Me.Controls.Add(Me.lblTotalAmount)
        Me.Controls.Add(Me.txtTotalAmount)
        Me.Controls.Add(Me.lblRounding)
        Me.Controls.Add(Me.txtRounding)
        Me.Controls.Add(Me.cmbSplitPayment)
        Me.Controls.Add(Me.lblSplitPayment)
        Me.Controls.Add(Me.chkShowRefDate)
        Me.Controls.Add(Me.chkShowDays)
        Me.Controls.Add(Me.chkShowPaymentDate)
        Me.Name = "PagamentoControl"
        Me.Size = New System.Drawing.Size(786, 162)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblIstitutoFinanziario As System.Windows.Forms.Label
    Friend WithEvents txtIstitutoFinanziario As DorveRen.RegularTextBox
    Friend WithEvents lblImporto As System.Windows.Forms.Label
    Friend WithEvents txtImportoPagamento As DorveRen.CurrencyTextBox
    Friend WithEvents lblModalitaPagamento As System.Windows.Forms.Label
    Friend WithEvents cmbModalitaPagamento As System.Windows.Forms.ComboBox
    Friend WithEvents lblIBAN As System.Windows.Forms.Label
    Friend WithEvents txtIBAN As DorveRen.RegularTextBox
    Friend WithEvents lblDataRiferimento As System.Windows.Forms.Label
    Friend WithEvents lblGiorni As System.Windows.Forms.Label
    Friend WithEvents txtGiorni As DorveRen.RegularTextBox
    Friend WithEvents lblDataScadenza As System.Windows.Forms.Label
    Friend WithEvents dtpRiferimento As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpScadenza As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblTotalAmount As System.Windows.Forms.Label
    Friend WithEvents txtTotalAmount As DorveRen.CurrencyTextBox
    Friend WithEvents lblRounding As System.Windows.Forms.Label
    Friend WithEvents txtRounding As DorveRen.CurrencyTextBox
    Friend WithEvents cmbSplitPayment As System.Windows.Forms.ComboBox
    Friend WithEvents lblSplitPayment As System.Windows.Forms.Label
    Friend WithEvents chkShowRefDate As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowDays As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowPaymentDate As System.Windows.Forms.CheckBox

End Class
