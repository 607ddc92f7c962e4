<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChooseInvoiceForm
    Inherits System.Windows.Forms.Form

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
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DatiAnagrafici1 As DorveRen.DatiAnagrafici = New DorveRen.DatiAnagrafici()
        Dim Sede1 As DorveRen.Sede = New DorveRen.Sede()
        Dim DatiAnagrafici2 As DorveRen.DatiAnagrafici = New DorveRen.DatiAnagrafici()
        Dim Sede2 As DorveRen.Sede = New DorveRen.Sede()
        Dim DatiRitenuta1 As DorveRen.DatiRitenuta = New DorveRen.DatiRitenuta()
        Dim DatiBollo1 As DorveRen.DatiBollo = New DorveRen.DatiBollo()
        Dim DatiDocumentoItem1 As DorveRen.DatiDocumentoItem = New DorveRen.DatiDocumentoItem()
        Dim DatiDocumentoItem2 As DorveRen.DatiDocumentoItem = New DorveRen.DatiDocumentoItem()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChooseInvoiceForm))
        Me.cmbFirms = New System.Windows.Forms.ComboBox()
        Me.lblFirm = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbYear = New System.Windows.Forms.ComboBox()
        Me.lblNumInvoice = New System.Windows.Forms.Label()
        Me.cmbInvoiceNo = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.radioAt = New System.Windows.Forms.RadioButton()
        Me.radioAll = New System.Windows.Forms.RadioButton()
        Me.txtPreview = New System.Windows.Forms.TextBox()
        Me.btnPreview = New System.Windows.Forms.Button()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabEmitter = New System.Windows.Forms.TabPage()
        Me.AnagraficaControl1 = New DorveRen.AnagraficaControl()
        Me.tabTrasmitter = New System.Windows.Forms.TabPage()
        Me.TrasmissionControl1 = New DorveRen.TrasmissionControl()
        Me.tabRitenuta = New System.Windows.Forms.TabPage()
        Me.RitenutaControl1 = New DorveRen.RitenutaControl()
        Me.tabBollo = New System.Windows.Forms.TabPage()
        Me.BolloControl1 = New DorveRen.BolloControl()
        Me.tabOrdineAcquisto = New System.Windows.Forms.TabPage()
        Me.cigOrdineAcquistoControl = New DorveRen.CUPCIGChooseControl()
        Me.tabContratto = New System.Windows.Forms.TabPage()
        Me.cigContrattoControl = New DorveRen.CUPCIGChooseControl()
        Me.tabDestinatario = New System.Windows.Forms.TabPage()
        Me.CodiceDestinatarioControl1 = New DorveRen.CodiceDestinatarioControl()
        Me.tabMapVAT = New System.Windows.Forms.TabPage()
        Me.MapVATControl1 = New DorveRen.MapVATControl()
        Me.tabPayment = New System.Windows.Forms.TabPage()
        Me.PagamentoControl1 = New DorveRen.PagamentoControl()
        Me.tabAttachments = New System.Windows.Forms.TabPage()
        Me.AttachmentControl1 = New DorveRen.AttachmentControl()
        Me.chkDigitalSigning = New System.Windows.Forms.CheckBox()
        Me.lblDestinatario = New System.Windows.Forms.Label()
        Me.cmbCustomer = New System.Windows.Forms.ComboBox()
        Me.lblCodAtt = New System.Windows.Forms.Label()
        Me.cmbCodAtt = New System.Windows.Forms.ComboBox()
        Me.lblIndex = New System.Windows.Forms.Label()
        Me.cmbIndexes = New System.Windows.Forms.ComboBox()
        Me.lblTipoDoc = New System.Windows.Forms.Label()
        Me.cmbTipoDoc = New System.Windows.Forms.ComboBox()
        Me.lblFullPath = New System.Windows.Forms.Label()
        Me.btnChoosePath = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabEmitter.SuspendLayout()
        Me.tabTrasmitter.SuspendLayout()
        Me.tabRitenuta.SuspendLayout()
        Me.tabBollo.SuspendLayout()
        Me.tabOrdineAcquisto.SuspendLayout()
        Me.tabContratto.SuspendLayout()
        Me.tabDestinatario.SuspendLayout()
        Me.tabMapVAT.SuspendLayout()
        Me.tabPayment.SuspendLayout()
        Me.tabAttachments.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbFirms
        '
        Me.cmbFirms.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFirms.FormattingEnabled = True
        Me.cmbFirms.Location = New System.Drawing.Point(74, 12)
        Me.cmbFirms.Name = "cmbFirms"
        Me.cmbFirms.Size = New System.Drawing.Size(80, 21)
        Me.cmbFirms.TabIndex = 0
        '
        'lblFirm
        '
        Me.lblFirm.Location = New System.Drawing.Point(12, 15)
        Me.lblFirm.Name = "lblFirm"
        Me.lblFirm.Size = New System.Drawing.Size(56, 20)
        Me.lblFirm.TabIndex = 1
        Me.lblFirm.Text = "Azienda"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(160, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 20)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Esercizio"
        '
        'cmbYear
        '
        Me.cmbYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbYear.FormattingEnabled = True
        Me.cmbYear.Location = New System.Drawing.Point(218, 12)
        Me.cmbYear.Name = "cmbYear"
        Me.cmbYear.Size = New System.Drawing.Size(50, 21)
        Me.cmbYear.TabIndex = 2
        '
        'lblNumInvoice
        '
        Me.lblNumInvoice.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNumInvoice.Location = New System.Drawing.Point(887, 15)
        Me.lblNumInvoice.Name = "lblNumInvoice"
        Me.lblNumInvoice.Size = New System.Drawing.Size(41, 20)
        Me.lblNumInvoice.TabIndex = 5
        Me.lblNumInvoice.Text = "N.Doc."
        '
        'cmbInvoiceNo
        '
        Me.cmbInvoiceNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbInvoiceNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInvoiceNo.FormattingEnabled = True
        Me.cmbInvoiceNo.Location = New System.Drawing.Point(934, 12)
        Me.cmbInvoiceNo.Name = "cmbInvoiceNo"
        Me.cmbInvoiceNo.Size = New System.Drawing.Size(62, 21)
        Me.cmbInvoiceNo.TabIndex = 4
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.radioAt)
        Me.GroupBox1.Controls.Add(Me.radioAll)
        Me.GroupBox1.Controls.Add(Me.txtPreview)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 39)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(984, 162)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Anteprima"
        '
        'radioAt
        '
        Me.radioAt.Appearance = System.Windows.Forms.Appearance.Button
        Me.radioAt.Location = New System.Drawing.Point(8, 50)
        Me.radioAt.Name = "radioAt"
        Me.radioAt.Size = New System.Drawing.Size(29, 24)
        Me.radioAt.TabIndex = 3
        Me.radioAt.TabStop = True
        Me.radioAt.Text = "@"
        Me.radioAt.UseVisualStyleBackColor = True
        '
        'radioAll
        '
        Me.radioAll.Appearance = System.Windows.Forms.Appearance.Button
        Me.radioAll.Location = New System.Drawing.Point(8, 20)
        Me.radioAll.Name = "radioAll"
        Me.radioAll.Size = New System.Drawing.Size(29, 24)
        Me.radioAll.TabIndex = 2
        Me.radioAll.TabStop = True
        Me.radioAll.Text = "*"
        Me.radioAll.UseVisualStyleBackColor = True
        '
        'txtPreview
        '
        Me.txtPreview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPreview.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPreview.Location = New System.Drawing.Point(43, 20)
        Me.txtPreview.Multiline = True
        Me.txtPreview.Name = "txtPreview"
        Me.txtPreview.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtPreview.Size = New System.Drawing.Size(935, 136)
        Me.txtPreview.TabIndex = 0
        '
        'btnPreview
        '
        Me.btnPreview.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPreview.Location = New System.Drawing.Point(838, 415)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(75, 23)
        Me.btnPreview.TabIndex = 7
        Me.btnPreview.Text = "Anteprima"
        Me.btnPreview.UseVisualStyleBackColor = True
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Location = New System.Drawing.Point(921, 415)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(75, 23)
        Me.btnExport.TabIndex = 7
        Me.btnExport.Text = "Esporta"
        Me.btnExport.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.tabEmitter)
        Me.TabControl1.Controls.Add(Me.tabTrasmitter)
        Me.TabControl1.Controls.Add(Me.tabRitenuta)
        Me.TabControl1.Controls.Add(Me.tabBollo)
        Me.TabControl1.Controls.Add(Me.tabOrdineAcquisto)
        Me.TabControl1.Controls.Add(Me.tabContratto)
        Me.TabControl1.Controls.Add(Me.tabDestinatario)
        Me.TabControl1.Controls.Add(Me.tabMapVAT)
        Me.TabControl1.Controls.Add(Me.tabPayment)
        Me.TabControl1.Controls.Add(Me.tabAttachments)
        Me.TabControl1.Location = New System.Drawing.Point(12, 207)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(984, 202)
        Me.TabControl1.TabIndex = 8
        '
        'tabEmitter
        '
        Me.tabEmitter.Controls.Add(Me.AnagraficaControl1)
        Me.tabEmitter.Location = New System.Drawing.Point(4, 22)
        Me.tabEmitter.Name = "tabEmitter"
        Me.tabEmitter.Size = New System.Drawing.Size(976, 176)
        Me.tabEmitter.TabIndex = 3
        Me.tabEmitter.Text = "Emittente"
        Me.tabEmitter.UseVisualStyleBackColor = True
        '
        'AnagraficaControl1
        '
        Me.AnagraficaControl1.AllowsFirm = True
        Me.AnagraficaControl1.DatiAna = DatiAnagrafici1
        Me.AnagraficaControl1.DatiSede = Sede1
        Me.AnagraficaControl1.Location = New System.Drawing.Point(4, 4)
        Me.AnagraficaControl1.MinimumSize = New System.Drawing.Size(500, 109)
        Me.AnagraficaControl1.Name = "AnagraficaControl1"
        Me.AnagraficaControl1.ShowRF = True
        Me.AnagraficaControl1.Size = New System.Drawing.Size(500, 160)
        Me.AnagraficaControl1.TabIndex = 0
        '
        'tabTrasmitter
        '
        Me.tabTrasmitter.Controls.Add(Me.TrasmissionControl1)
        Me.tabTrasmitter.Location = New System.Drawing.Point(4, 22)
        Me.tabTrasmitter.Name = "tabTrasmitter"
        Me.tabTrasmitter.Size = New System.Drawing.Size(976, 176)
        Me.tabTrasmitter.TabIndex = 5
        Me.tabTrasmitter.Text = "Trasmittente"
        Me.tabTrasmitter.UseVisualStyleBackColor = True
        '
        'TrasmissionControl1
        '
        Me.TrasmissionControl1.DatiAna = DatiAnagrafici2
        Me.TrasmissionControl1.DatiSede = Sede2
        Me.TrasmissionControl1.DatiTrasmissione = "00000"
        Me.TrasmissionControl1.IsSame = False
        Me.TrasmissionControl1.Location = New System.Drawing.Point(9, 7)
        Me.TrasmissionControl1.Name = "TrasmissionControl1"
        Me.TrasmissionControl1.Size = New System.Drawing.Size(703, 147)
        Me.TrasmissionControl1.TabIndex = 0
        '
        'tabRitenuta
        '
        Me.tabRitenuta.Controls.Add(Me.RitenutaControl1)
        Me.tabRitenuta.Location = New System.Drawing.Point(4, 22)
        Me.tabRitenuta.Name = "tabRitenuta"
        Me.tabRitenuta.Padding = New System.Windows.Forms.Padding(3)
        Me.tabRitenuta.Size = New System.Drawing.Size(976, 176)
        Me.tabRitenuta.TabIndex = 0
        Me.tabRitenuta.Text = "Ritenuta"
        Me.tabRitenuta.UseVisualStyleBackColor = True
        '
        'RitenutaControl1
        '
        Me.RitenutaControl1.Dati = DatiRitenuta1
        Me.RitenutaControl1.Location = New System.Drawing.Point(7, 7)
        Me.RitenutaControl1.Name = "RitenutaControl1"
        Me.RitenutaControl1.Size = New System.Drawing.Size(336, 115)
        Me.RitenutaControl1.TabIndex = 0
        '
        'tabBollo
        '
        Me.tabBollo.Controls.Add(Me.BolloControl1)
        Me.tabBollo.Location = New System.Drawing.Point(4, 22)
        Me.tabBollo.Name = "tabBollo"
        Me.tabBollo.Size = New System.Drawing.Size(976, 176)
        Me.tabBollo.TabIndex = 1
        Me.tabBollo.Text = "Bollo"
        Me.tabBollo.UseVisualStyleBackColor = True
        '
        'BolloControl1
        '
        Me.BolloControl1.Dati = DatiBollo1
        Me.BolloControl1.Location = New System.Drawing.Point(4, 4)
        Me.BolloControl1.Name = "BolloControl1"
        Me.BolloControl1.Size = New System.Drawing.Size(325, 93)
        Me.BolloControl1.TabIndex = 0
        '
        'tabOrdineAcquisto
        '
        Me.tabOrdineAcquisto.Controls.Add(Me.cigOrdineAcquistoControl)
        Me.tabOrdineAcquisto.Location = New System.Drawing.Point(4, 22)
        Me.tabOrdineAcquisto.Name = "tabOrdineAcquisto"
        Me.tabOrdineAcquisto.Padding = New System.Windows.Forms.Padding(3)
        Me.tabOrdineAcquisto.Size = New System.Drawing.Size(976, 176)
        Me.tabOrdineAcquisto.TabIndex = 7
        Me.tabOrdineAcquisto.Text = "Ordine acquisto"
        Me.tabOrdineAcquisto.UseVisualStyleBackColor = True
        '
        'cigOrdineAcquistoControl
        '
        Me.cigOrdineAcquistoControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cigOrdineAcquistoControl.Dati = DatiDocumentoItem1
        Me.cigOrdineAcquistoControl.Location = New System.Drawing.Point(6, 6)
        Me.cigOrdineAcquistoControl.Name = "cigOrdineAcquistoControl"
        Me.cigOrdineAcquistoControl.Size = New System.Drawing.Size(964, 164)
        Me.cigOrdineAcquistoControl.TabIndex = 1
        '
        'tabContratto
        '
        Me.tabContratto.Controls.Add(Me.cigContrattoControl)
        Me.tabContratto.Location = New System.Drawing.Point(4, 22)
        Me.tabContratto.Name = "tabContratto"
        Me.tabContratto.Padding = New System.Windows.Forms.Padding(3)
        Me.tabContratto.Size = New System.Drawing.Size(976, 176)
        Me.tabContratto.TabIndex = 2
        Me.tabContratto.Text = "Contratto"
        Me.tabContratto.UseVisualStyleBackColor = True
        '
        'cigContrattoControl
        '
        Me.cigContrattoControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cigContrattoControl.Dati = DatiDocumentoItem2
        Me.cigContrattoControl.Location = New System.Drawing.Point(6, 6)
        Me.cigContrattoControl.Name = "cigContrattoControl"
        Me.cigContrattoControl.Size = New System.Drawing.Size(964, 164)
        Me.cigContrattoControl.TabIndex = 0
        '
        'tabDestinatario
        '
        Me.tabDestinatario.Controls.Add(Me.CodiceDestinatarioControl1)
        Me.tabDestinatario.Location = New System.Drawing.Point(4, 22)
        Me.tabDestinatario.Name = "tabDestinatario"
        Me.tabDestinatario.Padding = New System.Windows.Forms.Padding(3)
        Me.tabDestinatario.Size = New System.Drawing.Size(976, 176)
        Me.tabDestinatario.TabIndex = 4
        Me.tabDestinatario.Text = "Destinatario"
        Me.tabDestinatario.UseVisualStyleBackColor = True
        '
        'CodiceDestinatarioControl1
        '
        Me.CodiceDestinatarioControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CodiceDestinatarioControl1.Candidates = Nothing
        Me.CodiceDestinatarioControl1.Dati = ""
        Me.CodiceDestinatarioControl1.Location = New System.Drawing.Point(6, 6)
        Me.CodiceDestinatarioControl1.Name = "CodiceDestinatarioControl1"
        Me.CodiceDestinatarioControl1.Size = New System.Drawing.Size(967, 164)
        Me.CodiceDestinatarioControl1.TabIndex = 0
        '
        'tabMapVAT
        '
        Me.tabMapVAT.Controls.Add(Me.MapVATControl1)
        Me.tabMapVAT.Location = New System.Drawing.Point(4, 22)
        Me.tabMapVAT.Name = "tabMapVAT"
        Me.tabMapVAT.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMapVAT.Size = New System.Drawing.Size(976, 176)
        Me.tabMapVAT.TabIndex = 9
        Me.tabMapVAT.Text = "Esenzioni IVA"
        Me.tabMapVAT.UseVisualStyleBackColor = True
        '
        'MapVATControl1
        '
        Me.MapVATControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MapVATControl1.Location = New System.Drawing.Point(6, 6)
        Me.MapVATControl1.Name = "MapVATControl1"
        Me.MapVATControl1.Size = New System.Drawing.Size(964, 164)
        Me.MapVATControl1.TabIndex = 0
        Me.MapVATControl1.VATGroups = New DorveRen.DatabaseManager.VATGroup(-1) {}
        '
        'tabPayment
        '
        Me.tabPayment.Controls.Add(Me.PagamentoControl1)
        Me.tabPayment.Location = New System.Drawing.Point(4, 22)
        Me.tabPayment.Name = "tabPayment"
        Me.tabPayment.Size = New System.Drawing.Size(976, 176)
        Me.tabPayment.TabIndex = 8
        Me.tabPayment.Text = "Pagamento"
        Me.tabPayment.UseVisualStyleBackColor = True
        '
        'PagamentoControl1
        '
        Me.PagamentoControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PagamentoControl1.ImportoFattura = 0.0R
        Me.PagamentoControl1.ImportoTotaleIVA = 0.0R
        Me.PagamentoControl1.Location = New System.Drawing.Point(3, 3)
        Me.PagamentoControl1.Name = "PagamentoControl1"
        Me.PagamentoControl1.Size = New System.Drawing.Size(970, 170)
        Me.PagamentoControl1.TabIndex = 0
        '
        'tabAttachments
        '
        Me.tabAttachments.Controls.Add(Me.AttachmentControl1)
        Me.tabAttachments.Location = New System.Drawing.Point(4, 22)
        Me.tabAttachments.Name = "tabAttachments"
        Me.tabAttachments.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAttachments.Size = New System.Drawing.Size(976, 176)
        Me.tabAttachments.TabIndex = 10
        Me.tabAttachments.Text = "Allegati"
        Me.tabAttachments.UseVisualStyleBackColor = True
        '
        'AttachmentControl1
        '
        Me.AttachmentControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AttachmentControl1.Files = New String(-1) {}
        Me.AttachmentControl1.Location = New System.Drawing.Point(6, 6)
        Me.AttachmentControl1.Name = "AttachmentControl1"
        Me.AttachmentControl1.Size = New System.Drawing.Size(964, 164)
        Me.AttachmentControl1.TabIndex = 0
        '
        'chkDigitalSigning
        '
        Me.chkDigitalSigning.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkDigitalSigning.Enabled = False
        Me.chkDigitalSigning.Location = New System.Drawing.Point(12, 415)
        Me.chkDigitalSigning.Name = "chkDigitalSigning"
        Me.chkDigitalSigning.Size = New System.Drawing.Size(200, 17)
        Me.chkDigitalSigning.TabIndex = 9
        Me.chkDigitalSigning.Text = "Applica la firma digitale"
        Me.chkDigitalSigning.UseVisualStyleBackColor = True
        Me.chkDigitalSigning.Visible = False
        '
        'lblDestinatario
        '
        Me.lblDestinatario.Location = New System.Drawing.Point(486, 15)
        Me.lblDestinatario.Name = "lblDestinatario"
        Me.lblDestinatario.Size = New System.Drawing.Size(39, 20)
        Me.lblDestinatario.TabIndex = 11
        Me.lblDestinatario.Text = "Cliente"
        '
        'cmbCustomer
        '
        Me.cmbCustomer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbCustomer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCustomer.FormattingEnabled = True
        Me.cmbCustomer.Location = New System.Drawing.Point(531, 12)
        Me.cmbCustomer.Name = "cmbCustomer"
        Me.cmbCustomer.Size = New System.Drawing.Size(253, 21)
        Me.cmbCustomer.TabIndex = 10
        '
        'lblCodAtt
        '
        Me.lblCodAtt.Location = New System.Drawing.Point(397, 15)
        Me.lblCodAtt.Name = "lblCodAtt"
        Me.lblCodAtt.Size = New System.Drawing.Size(22, 20)
        Me.lblCodAtt.TabIndex = 12
        Me.lblCodAtt.Text = "Att."
        '
        'cmbCodAtt
        '
        Me.cmbCodAtt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCodAtt.FormattingEnabled = True
        Me.cmbCodAtt.Location = New System.Drawing.Point(425, 12)
        Me.cmbCodAtt.Name = "cmbCodAtt"
        Me.cmbCodAtt.Size = New System.Drawing.Size(55, 21)
        Me.cmbCodAtt.TabIndex = 13
        '
        'lblIndex
        '
        Me.lblIndex.Location = New System.Drawing.Point(274, 15)
        Me.lblIndex.Name = "lblIndex"
        Me.lblIndex.Size = New System.Drawing.Size(27, 20)
        Me.lblIndex.TabIndex = 15
        Me.lblIndex.Text = "Ind."
        '
        'cmbIndexes
        '
        Me.cmbIndexes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbIndexes.FormattingEnabled = True
        Me.cmbIndexes.Location = New System.Drawing.Point(304, 12)
        Me.cmbIndexes.Name = "cmbIndexes"
        Me.cmbIndexes.Size = New System.Drawing.Size(87, 21)
        Me.cmbIndexes.TabIndex = 14
        '
        'lblTipoDoc
        '
        Me.lblTipoDoc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTipoDoc.Location = New System.Drawing.Point(790, 16)
        Me.lblTipoDoc.Name = "lblTipoDoc"
        Me.lblTipoDoc.Size = New System.Drawing.Size(56, 20)
        Me.lblTipoDoc.TabIndex = 17
        Me.lblTipoDoc.Text = "Tipo doc."
        '
        'cmbTipoDoc
        '
        Me.cmbTipoDoc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTipoDoc.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoDoc.FormattingEnabled = True
        Me.cmbTipoDoc.Location = New System.Drawing.Point(842, 12)
        Me.cmbTipoDoc.Name = "cmbTipoDoc"
        Me.cmbTipoDoc.Size = New System.Drawing.Size(39, 21)
        Me.cmbTipoDoc.TabIndex = 16
        '
        'lblFullPath
        '
        Me.lblFullPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFullPath.Location = New System.Drawing.Point(12, 416)
        Me.lblFullPath.Name = "lblFullPath"
        Me.lblFullPath.Size = New System.Drawing.Size(739, 18)
        Me.lblFullPath.TabIndex = 18
        Me.lblFullPath.Text = "\\Path\nextfile"
        '
        'btnChoosePath
        '
        Me.btnChoosePath.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnChoosePath.Location = New System.Drawing.Point(757, 415)
        Me.btnChoosePath.Name = "btnChoosePath"
        Me.btnChoosePath.Size = New System.Drawing.Size(75, 23)
        Me.btnChoosePath.TabIndex = 19
        Me.btnChoosePath.Text = "Percorso..."
        Me.btnChoosePath.UseVisualStyleBackColor = True
        '
        'ChooseInvoiceForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 450)
        Me.Controls.Add(Me.btnChoosePath)
        Me.Controls.Add(Me.lblFullPath)
        Me.Controls.Add(Me.cmbTipoDoc)
        Me.Controls.Add(Me.lblTipoDoc)
        Me.Controls.Add(Me.lblIndex)
        Me.Controls.Add(Me.cmbIndexes)
        Me.Controls.Add(Me.cmbCodAtt)
        Me.Controls.Add(Me.lblCodAtt)
        Me.Controls.Add(Me.lblDestinatario)
        Me.Controls.Add(Me.cmbCustomer)
        Me.Controls.Add(Me.chkDigitalSigning)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnPreview)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblNumInvoice)
        Me.Controls.Add(Me.cmbInvoiceNo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbYear)
        Me.Controls.Add(Me.lblFirm)
        Me.Controls.Add(Me.cmbFirms)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(800, 400)
        Me.Name = "ChooseInvoiceForm"
        Me.Text = "Selvelio - Esporta fattura elettronica"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.tabEmitter.ResumeLayout(False)
        Me.tabTrasmitter.ResumeLayout(False)
        Me.tabRitenuta.ResumeLayout(False)
        Me.tabBollo.ResumeLayout(False)
        Me.tabOrdineAcquisto.ResumeLayout(False)
        Me.tabContratto.ResumeLayout(False)
        Me.tabDestinatario.ResumeLayout(False)
        Me.tabMapVAT.ResumeLayout(False)
        Me.tabPayment.ResumeLayout(False)
        Me.tabAttachments.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmbFirms As System.Windows.Forms.ComboBox
    Friend WithEvents lblFirm As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbYear As System.Windows.Forms.ComboBox
    Friend WithEvents lblNumInvoice As System.Windows.Forms.Label
    Friend WithEvents cmbInvoiceNo As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtPreview As System.Windows.Forms.TextBox
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents btnPreview As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabRitenuta As System.Windows.Forms.TabPage
    Friend WithEvents RitenutaControl1 As DorveRen.RitenutaControl
    Friend WithEvents tabBollo As System.Windows.Forms.TabPage
    Friend WithEvents BolloControl1 As DorveRen.BolloControl
    Friend WithEvents chkDigitalSigning As System.Windows.Forms.CheckBox
    Friend WithEvents tabContratto As System.Windows.Forms.TabPage
    Friend WithEvents cigContrattoControl As DorveRen.CUPCIGChooseControl
    Friend WithEvents tabEmitter As System.Windows.Forms.TabPage
    Friend WithEvents AnagraficaControl1 As DorveRen.AnagraficaControl
    Friend WithEvents lblDestinatario As System.Windows.Forms.Label
    Friend WithEvents cmbCustomer As System.Windows.Forms.ComboBox
    Friend WithEvents tabDestinatario As System.Windows.Forms.TabPage
    Friend WithEvents CodiceDestinatarioControl1 As DorveRen.CodiceDestinatarioControl
    Friend WithEvents lblCodAtt As System.Windows.Forms.Label
    Friend WithEvents cmbCodAtt As System.Windows.Forms.ComboBox
    Friend WithEvents lblIndex As System.Windows.Forms.Label
    Friend WithEvents cmbIndexes As System.Windows.Forms.ComboBox
    Friend WithEvents lblTipoDoc As System.Windows.Forms.Label
    Friend WithEvents cmbTipoDoc As System.Windows.Forms.ComboBox
    Friend WithEvents TrasmissionControl1 As DorveRen.TrasmissionControl
    Friend WithEvents tabOrdineAcquisto As System.Windows.Forms.TabPage
    Friend WithEvents tabTrasmitter As System.Windows.Forms.TabPage
    Friend WithEvents cigOrdineAcquistoControl As DorveRen.CUPCIGChooseControl
    Friend WithEvents tabPayment As System.Windows.Forms.TabPage
    Friend WithEvents PagamentoControl1 As DorveRen.PagamentoControl
    Friend WithEvents tabMapVAT As System.Windows.Forms.TabPage
    Friend WithEvents MapVATControl1 As DorveRen.MapVATControl
    Friend WithEvents tabAttachments As System.Windows.Forms.TabPage
    Friend WithEvents AttachmentControl1 As DorveRen.AttachmentControl
    Friend WithEvents radioAt As System.Windows.Forms.RadioButton
    Friend WithEvents radioAll As System.Windows.Forms.RadioButton
    Friend WithEvents lblFullPath As System.Windows.Forms.Label
    Friend WithEvents btnChoosePath As System.Windows.Forms.Button

End Class
