' Builds one Italian electronic-invoice XML document (FatturaElettronica, header plus body) from
' invoice data that a DatabaseManager supplies, and writes it to a stream. The caller first sets
' the properties that are not read from the database: transmitter, seller, CodiceDestinatario,
' progressive number, payment data and VAT groups. Fill then reads the customer, the general
' invoice data and the invoice rows, and builds the whole tree in document order through the
' Create* methods. Every element is appended as it is created, so the order of the calls fixes the
' order of the XML children. Save only works after Fill has completed without returning early, and
' the numeric and date helpers keep every value culture-independent.
Imports System.IO
Imports System.Xml

''' <summary>
''' One instance holds the state of a single invoice: Fill appends the root element to _document, so
''' each invoice needs a new instance.
''' </summary>
Public Class FEBuilder
    Const USE_SPLIT_PAYMENT = True
    Const PRINT_ALL_ROWS = True

    Private FE_VERSION As String = "1.2"
    Private SDI_FORMAT As String = "FPA12"

    Private _filterAt As Boolean = False 'sostituisce tutti i caratteri @ con ,

    ''' <summary>
    ''' Owned by this instance and built up in place by Fill; Save writes it out as it stands.
    ''' </summary>
    Private _document As New XmlDocument
    Private _manager As DatabaseManager = Nothing

    Private _invoiceCodAtt As Integer
    Private _invoiceTipoDoc As String
    ''' <summary>
    ''' Key of the invoice being exported, stored by Fill so that CreateDettagliLinee can later
    ''' fetch the rows with the same key.
    ''' </summary>
    Private _invoiceID As Integer = 0

    ''' <summary>
    ''' The document is still empty here, so inserting before the missing DocumentElement places the
    ''' declaration as the first node; the root element that Fill appends lands after it.
    ''' </summary>
    Sub New()
        'Create a the xml header
        Dim decl As XmlDeclaration = _document.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        _document.InsertBefore(decl, _document.DocumentElement)
    End Sub


    Private _IDStrFattura As String = "" 'Identificativo stringa della fattura
    ''' <summary>
    ''' Becomes True only as the last step of a Fill that reached the end, so a Fill that returned
    ''' early leaves Save refusing to write.
    ''' </summary>
    Private _filled As Boolean = False

    ''' <summary>
    ''' Throws if Fill never completed; otherwise the caller keeps ownership of the stream.
    ''' </summary>
    Public Sub Save(stream As Stream)
        If Not _filled Then Throw New Exception("Fattura non caricata da Selvelio")
        _document.Save(stream)
    End Sub

    ' Header info
    Private _emitterCode As String
    Private _emitterRagSoc1 As String
    Private _emitterRagSoc2 As String 'Deve essere unita a ragSoc1
    Private _emitterPartitaIVA As String
    Private _emitterFiscalCode As String 'RF 11B: nuova versione: 20120702
    Private _emitterAddress As String
    Private _emitterTown As String
    Private _emitterProv As String
    Private _emitterZIP As String

    ''' <summary>
    ''' These customer fields are handed to GetInvoiceCustomer during Fill and later read by
    ''' CreateHeader for CessionarioCommittente.
    ''' </summary>
    Private _targetCode As String 'cod cliente
    Private _targetRagSoc1 As String
    Private _targetRagSoc2 As String 'Deve essere unita a ragSoc1
    Private _targetPartitaIVA As String
    Private _targetFiscalCode As String 'RF 11B: nuova versione: 20120702
    Private _targetAddress As String
    Private _targetTown As String
    Private _targetProv As String
    Private _targetZIP As String

    ' Codice Destinatario
    Private _codiceDestinatario As String
    ''' <summary>
    ''' Must be set before Fill, because CreateHeader calls ToUpper on it without a null check.
    ''' </summary>
    Public Property CodiceDestinatario() As String
        Get
            Return _codiceDestinatario
        End Get
        Set(ByVal value As String)
            _codiceDestinatario = value
        End Set
    End Property

    ' -- Dati generali -Dati generali documento
    Private _tipoFattura As String
    Private _dataFattura As Date
    '   -- "DatiRitenuta" (opzionale)
    Private _datiRitenuta As DatiRitenuta
    ''' <summary>
    ''' Optional; CreateDatiRitenuta writes the block only when all four of its text fields are
    ''' non-empty.
    ''' </summary>
    Public Property DatiRitenuta() As DatiRitenuta
        Get
            Return _datiRitenuta
        End Get
        Set(ByVal value As DatiRitenuta)
            _datiRitenuta = value
        End Set
    End Property
    '   -- "DatiBollo" (opzionale)
    Private _datiBollo As DatiBollo
    ''' <summary>
    ''' Optional; CreateDatiBollo writes the block only when both NumeroBollo and ImportoBollo are
    ''' non-empty.
    ''' </summary>
    Public Property DatiBollo() As DatiBollo
        Get
            Return _datiBollo
        End Get
        Set(ByVal value As DatiBollo)
            _datiBollo = value
        End Set
    End Property

    ' -- "DatiContratto" (opzionale)
    Private _datiContratto As DatiContratto
    ''' <summary>
    ''' Written only when its IdDocumento is non-empty, using the same writer as DatiOrdineAcquisto.
    ''' </summary>
    Public Property DatiContratto() As DatiContratto
        Get
            Return _datiContratto
        End Get
        Set(ByVal value As DatiContratto)
            _datiContratto = value
        End Set
    End Property

    ' -- "DatiOrdineAcquisto (opzionale)
    Private _datiOrdineAcquisto As DatiOrdineAcquisto
    Public Property DatiOrdineAcquisto() As DatiOrdineAcquisto
        Get
            Return _datiOrdineAcquisto
        End Get
        Set(ByVal value As DatiOrdineAcquisto)
            _datiOrdineAcquisto = value
        End Set
    End Property

    ' -- "DatiTrasporto" (opzionale) RF 54
    Private _datiTrasporto As DatiTrasporto
    ''' <summary>
    ''' Only the presence of this object is tested in CreateBody; its fields are not read there.
    ''' </summary>
    Public Property DatiTrasporto() As DatiTrasporto
        Get
            Return _datiTrasporto
        End Get
        Set(ByVal value As DatiTrasporto)
            _datiTrasporto = value
        End Set
    End Property

    ' -- "DatiPagamento" (opzionale) RF 53

    Private _datiCedentePrestatore As CedentePrestatore
    ''' <summary>
    ''' Must be set before Fill: CreateHeader reads its DatiAnagrafici and Sede without null checks
    ''' and uses them for the CedentePrestatore block.
    ''' </summary>
    Public Property CedentePrestatore() As CedentePrestatore
        Get
            Return _datiCedentePrestatore
        End Get
        Set(ByVal value As CedentePrestatore)
            _datiCedentePrestatore = value
        End Set
    End Property

    Private _datiTrasmitter As CedentePrestatore 'pseudo-trasmittente
    ''' <summary>
    ''' Only IdFiscaleIVA.IdPaese and CodiceFiscale are read, becoming IdPaese and IdCodice of
    ''' IdTrasmittente.
    ''' </summary>
    Public Property Trasmittente() As CedentePrestatore
        Get
            Return _datiTrasmitter
        End Get
        Set(ByVal value As CedentePrestatore)
            _datiTrasmitter = value
        End Set
    End Property

    Private _numProgressivo As String
    ''' <summary>
    ''' Written verbatim (trimmed) as ProgressivoInvio.
    ''' </summary>
    Public Property NumProgressivoInvio() As String
        Get
            Return _numProgressivo
        End Get
        Set(ByVal value As String)
            _numProgressivo = value
        End Set
    End Property

    Private _datiPagamento As DatiPagamentoExt
    ''' <summary>
    ''' Must be set before Fill: CalculateImportoTotale, CreateDatiRiepilogoElement and the
    ''' Arrotondamento element dereference it directly, and its SplitPayment value becomes
    ''' EsigibilitaIVA of every summary block.
    ''' </summary>
    Public Property DatiPagamento() As DatiPagamentoExt
        Get
            Return _datiPagamento
        End Get
        Set(ByVal value As DatiPagamentoExt)
            _datiPagamento = value
        End Set
    End Property

#Region "DatiGeneraliDocumento"
    ''' <summary>
    ''' Document-level amounts; _importoTotale and _importoIVA are recomputed from the VAT groups,
    ''' while the others come from the invoice info loaded in Fill.
    ''' </summary>
    Private _sconto As Double
    Private _importoSconto As Double
    Private _importoTotale As Double
    Private _importoIVA As Double
    Private _totaleTrasporto As Double
    Private _totaleVarie As Double
    Private _articolo15 As Double
    Private _totale As Double

#End Region

#Region "Dettagli Linee"

    ''' <summary>
    ''' Must be set before Fill; each group produces one DatiRiepilogo and feeds the document total,
    ''' and SearchNatura looks up a line's Natura here by CodIVA.
    ''' </summary>
    Private _groups As DatabaseManager.VATGroup()
    Public Property VATGroups() As DatabaseManager.VATGroup()
        Get
            Return _groups
        End Get
        Set(ByVal value As DatabaseManager.VATGroup())
            _groups = value
        End Set
    End Property

#End Region

    Private _allegati As Allegati()

#Region "Allegati"
    ''' <summary>
    ''' The getter hands back a new array, so a caller who replaces its entries does not change the
    ''' attachments stored here.
    ''' </summary>
    Public Property Allegati() As Allegati()
        Get
            If _allegati IsNot Nothing Then
                Dim arr(_allegati.Length - 1) As Allegati
                _allegati.CopyTo(arr, 0)
                Return arr
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Allegati())
            ' Assigning the stored array back to itself is skipped; any other array is copied into
            ' a fresh one, and Nothing clears the attachments.
            If value IsNot _allegati Then 'Per evitare loop
                If value IsNot Nothing Then
                    ReDim _allegati(value.Length - 1)
                    value.CopyTo(_allegati, 0)
                Else
                    _allegati = Nothing
                End If
            End If
        End Set
    End Property

#End Region

    'Importa i dati di Selvelio nelle proprietà

    Public Sub Fill(manager As DatabaseManager, codAtt As Integer, tipoDoc As String, invoiceID As Integer, filterAtChar As Boolean)

        Dim iinfo As InvoiceInfo = Nothing
        ' The thread culture is switched to invariant for the whole build, so the number and date
        ' conversions below use a dot as decimal separator; every exit of Fill restores the saved
        ' culture.
        Dim currentThreadCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

        _manager = manager
        _filterAt = filterAtChar

        _invoiceCodAtt = codAtt
        _invoiceTipoDoc = tipoDoc
        _invoiceID = invoiceID

        ' If the customer cannot be read, Fill returns with _filled still False and nothing
        ' appended, so Save will throw.
        Dim done As Boolean = _manager.GetInvoiceCustomer(codAtt, tipoDoc, invoiceID, _targetCode, _targetRagSoc1, _targetRagSoc2, _
                        _targetAddress, _targetTown, _targetProv, _targetZIP, _targetPartitaIVA, _targetFiscalCode)

        If Not done Then
            Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
            Exit Sub
        End If

        'Carico i dati generali del documento
        Dim failed As Boolean = Not _manager.GetInvoiceInfo(codAtt, tipoDoc, invoiceID, iinfo)

        ' The general document data comes from the InvoiceInfo filled by GetInvoiceInfo: number
        ' string, document type, date, discount and the other totals.
        _IDStrFattura = iinfo.idStr
        _tipoFattura = iinfo.fatTipo
        _dataFattura = iinfo.dateDoc
        _sconto = iinfo.scontoTot
        _totaleTrasporto = iinfo.totTrasp
        _totaleVarie = iinfo.totVarie
        _articolo15 = iinfo.totArt15
        _totale = iinfo.totale

        ' On this failure the tree is still empty and _filled stays False.
        If failed Then
            Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
            Exit Sub 'Errore non gestito
        End If

        ' The total must be known before CreateBody writes ImportoTotaleDocumento, which comes
        ' ahead of the summary blocks that recompute it.
        CalculateImportoTotale()

        ' The root is created with the ns2 prefix bound to the namespace URI, and the same URI is
        ' then declared explicitly as the xmlns:ns2 attribute.
        Dim main As XmlElement = _document.CreateElement("ns2:FatturaElettronica", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")
        Dim vers As XmlAttribute = _document.CreateAttribute("versione")

        vers.Value = FE_VERSION
        main.Attributes.Append(vers)

        main.SetAttribute("versione", "FPA12")
        main.SetAttribute("xmlns:ns2", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")

        _document.AppendChild(main)

        'Fatturazione elettronica
        CreateHeader(main)

        'Body element
        CreateBody(main)

        ' Reached only after the header and body were both built; a thrown exception above skips
        ' both the culture restore and the flag.
        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
        _filled = True

    End Sub

#Region "Create Elements"

    ''' <summary>
    ''' Builds FatturaElettronicaHeader with DatiTrasmissione, CedentePrestatore and
    ''' CessionarioCommittente, in that order, and returns the header node.
    ''' </summary>
    Private Function CreateHeader(parent As XmlNode) As XmlNode
        'il nome della funzione non è corretto, il nodo Header è un altro
        Dim main As XmlNode = CreateElement(parent, "FatturaElettronicaHeader")

        ' ---- Dati Trasmissione
        Dim transmissionData As XmlNode = CreateElement(main, "DatiTrasmissione")

        Dim transmitter As XmlNode = CreateElement(transmissionData, "IdTrasmittente")

        ' Trasmittente must be set, as its nested DatiAnagrafici and IdFiscaleIVA are read without
        ' checks.
        CreateElement(transmitter, "IdPaese", _datiTrasmitter.DatiAnagrafici.IdFiscaleIVA.IdPaese)

        CreateElement(transmitter, "IdCodice", _datiTrasmitter.DatiAnagrafici.CodiceFiscale)

        CreateElement(transmissionData, "ProgressivoInvio", _numProgressivo)
        CreateElement(transmissionData, "FormatoTrasmissione", SDI_FORMAT)
        ' FormatoTrasmissione comes from SDI_FORMAT, and the recipient code is written in upper
        ' case.
        CreateElement(transmissionData, "CodiceDestinatario", _codiceDestinatario.ToUpper)

        'cedente prestatore
        Dim emitterData As XmlNode = CreateElement(main, "CedentePrestatore")

        ' The seller block takes all of its data from the CedentePrestatore property and is the
        ' only role written with RegimeFiscale.
        CreateRoleElement(emitterData, "ME", _datiCedentePrestatore.DatiAnagrafici.IdFiscaleIVA.IdCodice,
                        _datiCedentePrestatore.DatiAnagrafici.CodiceFiscale, True,
                        _datiCedentePrestatore.DatiAnagrafici.RegimeFiscale,
                        _datiCedentePrestatore.DatiAnagrafici.Anagrafica.Denominazione,
                        _datiCedentePrestatore.Sede.Indirizzo,
                        _datiCedentePrestatore.Sede.NumeroCivico,
                        _datiCedentePrestatore.Sede.Comune,
                        _datiCedentePrestatore.Sede.CAP,
                        _datiCedentePrestatore.Sede.Provincia,
                        _datiCedentePrestatore.Sede.Nazione)

        'Cessionario committente
        Dim targetData As XmlNode = CreateElement(main, "CessionarioCommittente")

        ' The customer block uses the database fields: the two business-name parts are joined with
        ' a space and trimmed afterwards, so an empty second part leaves no trailing blank;
        ' NumeroCivico is empty and Nazione is IT.
        CreateRoleElement(targetData, _targetCode, _targetPartitaIVA, _targetFiscalCode, False, Nothing,
                        _targetRagSoc1 & " " & _targetRagSoc2, _targetAddress, "", _targetTown,
                        _targetZIP, _targetProv, "IT")
        'Cosa fare nel caso di più soggetti trasmittenti? 1.1.1 in questo momento non gestito
        'Cosa fare nel caso che la fatturazione per conto terzi venga gestita?
        Return main
    End Function

    ''' <summary>
    ''' Writes DatiAnagrafici and Sede under parent, skipping empty optional values; codCliente is
    ''' accepted but not used in this method.
    ''' </summary>
    Private Sub CreateRoleElement(ByVal parent As XmlNode, ByVal codCliente As String, ByVal partitaIVA As String, ByVal fiscalCode As String,
                ByVal hasRegimeFiscale As Boolean, ByVal regimeFiscale As String, ByVal ragSoc As String,
                ByVal address As String, numCiv As String, ByVal town As String, ByVal CAP As String, ByVal prov As String,
                ByVal nation As String)


        ' The parameters are ByVal, so the trimming only changes the local copies used below.
        TrimString(partitaIVA)
        TrimString(fiscalCode)
        TrimString(regimeFiscale)
        TrimString(ragSoc)
        TrimString(address)
        TrimString(numCiv)
        TrimString(town)
        TrimString(CAP)
        TrimString(prov)
        TrimString(nation)

        'Cedente/prestatore - "CedentePrestatore"
        '   Dati anagrafici - "DatiAnagrafici"
        Dim targetDati As XmlNode = CreateElement(parent, "DatiAnagrafici")

        ' IdFiscaleIVA is written only when a VAT number is present, and its country is always IT
        ' regardless of the nation argument.
        If partitaIVA IsNot Nothing AndAlso partitaIVA.Length > 0 Then
            Dim tgtFiscalIDData As XmlNode = CreateElement(targetDati, "IdFiscaleIVA")
            CreateElement(tgtFiscalIDData, "IdPaese", "IT")
            CreateElement(tgtFiscalIDData, "IdCodice", partitaIVA)
        End If

        ' CodiceFiscale and Denominazione are dropped when they are empty after trimming.
        CreateOptionalElement(targetDati, "CodiceFiscale", fiscalCode)

        Dim emitterPersona As XmlNode = CreateElement(targetDati, "Anagrafica")
        CreateOptionalElement(emitterPersona, "Denominazione", ragSoc)


        ' Sede children are appended in the order Indirizzo, NumeroCivico, CAP, Comune, Provincia,
        ' Nazione, whatever the order of the parameters.
        Dim targetSede As XmlNode = CreateElement(parent, "Sede")
        CreateOptionalElement(targetSede, "Indirizzo", address)
        CreateOptionalElement(targetSede, "NumeroCivico", numCiv)
        CreateOptionalElement(targetSede, "CAP", CAP)
        CreateOptionalElement(targetSede, "Comune", town)
        CreateOptionalElement(targetSede, "Provincia", prov)
        CreateOptionalElement(targetSede, "Nazione", nation)

        ' Appended at this point, RegimeFiscale ends up after Anagrafica inside DatiAnagrafici.
        If hasRegimeFiscale Then
            CreateOptionalElement(targetDati, "RegimeFiscale", regimeFiscale)
        End If

    End Sub

    ''' <summary>
    ''' Builds FatturaElettronicaBody: DatiGenerali, then DatiBeniServizi with the lines followed by
    ''' the VAT summaries, then DatiPagamento and the attachments.
    ''' </summary>
    Private Function CreateBody(parent As XmlNode) As XmlNode
        'Nodo
        Dim main As XmlNode = CreateElement(parent, "FatturaElettronicaBody")

        '"Dati generali"
        Dim general As XmlNode = CreateElement(main, "DatiGenerali")

        '   "Dati generali documento"
        Dim generalDoc As XmlNode = CreateElement(general, "DatiGeneraliDocumento")

        ' Divisa is always EUR, and the date is formatted by DateToString.
        CreateElement(generalDoc, "TipoDocumento", _tipoFattura)
        CreateElement(generalDoc, "Divisa", "EUR")
        CreateElement(generalDoc, "Data", DateToString(_dataFattura))
        CreateElement(generalDoc, "Numero", _IDStrFattura)

        '   -- "DatiRitenuta" (opzionale)
        CreateDatiRitenuta(generalDoc)

        '   -- "DatiBollo" (opzionale)
        CreateDatiBollo(generalDoc)

        ' A document discount of zero writes no ScontoMaggiorazione; a positive value is written
        ' as SC and a negative one as MG.
        If _sconto <> 0 Then
            Dim sconto As XmlNode = CreateElement(generalDoc, "ScontoMaggiorazione")
            If (_sconto > 0) Then
                CreateElement(sconto, "Tipo", "SC") 'Sconto
            Else
                CreateElement(sconto, "Tipo", "MG") 'Maggiorazione
            End If
            CreateElement(sconto, "Percentuale", CurrencyToString(_sconto))
            CreateElement(sconto, "Importo", CurrencyToString(_importoSconto))
        End If

        ' This value was computed by CalculateImportoTotale as the sum of taxable amount plus tax
        ' over all VAT groups.
        CreateElement(generalDoc, "ImportoTotaleDocumento", CurrencyToString(_importoTotale))
        ' Reads DatiPagamento without a null check, so DatiPagamento is needed here even though
        ' CreateDatiPagamentoElement tolerates Nothing.
        CreateElement(generalDoc, "Arrotondamento", CurrencyToString(_datiPagamento.Arrotondamento))
        CreateElement(generalDoc, "Art73", "SI") 'fisso con la nuova versione 1.2

        '   -- "DatiOrdineAcquisto" (opzionale)
        If _datiOrdineAcquisto IsNot Nothing AndAlso _datiOrdineAcquisto.IdDocumento IsNot Nothing AndAlso _datiOrdineAcquisto.IdDocumento.Length > 0 Then
            ' Reached only when the order reference has a non-empty IdDocumento; the contract
            ' block below uses the same rule and the same writer.
            Dim salRef As XmlNode = CreateElement(general, "DatiOrdineAcquisto")
            CreateDatiOrdineElement(salRef, _datiOrdineAcquisto)
        End If
        ' -- "DatiContratto" (opzionale)
        If _datiContratto IsNot Nothing AndAlso _datiContratto.IdDocumento IsNot Nothing AndAlso _datiContratto.IdDocumento.Length > 0 Then
            Dim salRef As XmlNode = CreateElement(general, "DatiContratto")
            CreateDatiOrdineElement(salRef, _datiContratto)
        End If

        ' -- "DatiTrasporto" (opzionale) RF54

        If _datiTrasporto IsNot Nothing Then
            ' The carrier data written here comes from literal values in this method rather than
            ' from the DatiTrasporto object.
            Dim trasp As XmlNode = CreateElement(general, "DatiTrasporto")
            Dim CRivenditore As XmlNode = CreateElement(trasp, "DatiAnagraficiVettore")
            CreateElement(CRivenditore, "DataOraConsegna", "2012-10-22T16:46:12.000+02:00")
            Dim tgtFiscalIDData As XmlNode = CreateElement(CRivenditore, "IdFiscaleIVA")
            CreateElement(tgtFiscalIDData, "IdPaese", "IT")
            CreateElement(tgtFiscalIDData, "IdCodice", "24681012141")
            Dim emitterPersona As XmlNode = CreateElement(CRivenditore, "Anagrafica")
            CreateElement(emitterPersona, "Denominazione", "Trasporto spa")
            CreateElement(trasp, "DataOraConsegna", "2012-10-22T16:46:12.000+02:00")
        End If

        '"Dati Beni e Servizi"
        Dim beniEservizi As XmlNode = CreateElement(main, "DatiBeniServizi")

        ' The lines come before the summaries because both are children of DatiBeniServizi and
        ' appear in call order.
        CreateDettagliLinee(beniEservizi)

        ' This call recomputes _importoTotale and _importoIVA after ImportoTotaleDocumento has
        ' already been written from the same groups.
        CreateDatiRiepilogoElement(beniEservizi)

        '* INIZIO DATI PAGAMENTO
        Dim datiPagamento As XmlNode = CreateDatiPagamentoElement(main)
        '* FINE DATI PAGAMENTO

        '   -- "Allegati" (opzionale)
        '   ------------------------
        CreateAllegati(main)
        Return main
    End Function

    ''' <summary>
    ''' The block is all-or-nothing: if any of the four required fields is missing or empty,
    ''' DatiRitenuta is omitted entirely.
    ''' </summary>
    Private Sub CreateDatiRitenuta(parent As XmlNode)
        If _datiRitenuta Is Nothing Then Exit Sub
        If _datiRitenuta.TipoRitenuta Is Nothing OrElse _datiRitenuta.TipoRitenuta.Length = 0 Then Exit Sub
        If _datiRitenuta.AliquotaRitenuta Is Nothing OrElse _datiRitenuta.AliquotaRitenuta.Length = 0 Then Exit Sub
        If _datiRitenuta.ImportoRitenuta Is Nothing OrElse _datiRitenuta.ImportoRitenuta.Length = 0 Then Exit Sub
        If _datiRitenuta.CausalePagamento Is Nothing OrElse _datiRitenuta.CausalePagamento.Length = 0 Then Exit Sub

        Dim ritenutaNode As XmlNode = CreateElement(parent, "DatiRitenuta")
        CreateElement(ritenutaNode, "TipoRitenuta", _datiRitenuta.TipoRitenuta)
        CreateElement(ritenutaNode, "AliquotaRitenuta", _datiRitenuta.AliquotaRitenuta)
        CreateElement(ritenutaNode, "ImportoRitenuta", _datiRitenuta.ImportoRitenuta)
        CreateElement(ritenutaNode, "CausalePagamento", _datiRitenuta.CausalePagamento)
    End Sub

    ''' <summary>
    ''' Omitted entirely unless both the stamp number and the amount are non-empty.
    ''' </summary>
    Private Sub CreateDatiBollo(parent As XmlNode)
        If _datiBollo Is Nothing Then Exit Sub
        If _datiBollo.NumeroBollo Is Nothing OrElse _datiBollo.NumeroBollo.Length = 0 Then Exit Sub
        If _datiBollo.ImportoBollo Is Nothing OrElse _datiBollo.ImportoBollo.Length = 0 Then Exit Sub

        Dim bolloNode As XmlNode = CreateElement(parent, "DatiBollo")
        CreateElement(bolloNode, "NumeroBollo", _datiBollo.NumeroBollo)
        CreateElement(bolloNode, "ImportoBollo", _datiBollo.ImportoBollo)
    End Sub

    ''' <summary>
    ''' Writes the children of DatiOrdineAcquisto or DatiContratto; RiferimentoNumeroLinea and Data
    ''' are validated first and left out when they are unusable.
    ''' </summary>
    Private Sub CreateDatiOrdineElement(parent As XmlNode, data As DatiDocumentoItem)
        Dim myDate As Date
        Dim idn As Integer
        Dim bIdn As Boolean = False
        Dim bDat As Boolean = False

        Dim a As String = data.RiferimentoNumeroLinea

        If a IsNot Nothing Then
            a = a.Trim()
        End If

        ' The line reference counts only as a positive integer once trimmed; "0", "-3" or "abc"
        ' leave bIdn False and drop the element.
        If a IsNot Nothing AndAlso a.Length > 0 AndAlso Integer.TryParse(a, idn) Then
            bIdn = idn > 0
        End If

        ' The date is accepted only if Date.TryParse succeeds under the invariant culture set by
        ' Fill; it is then parsed again and written as year-month-day.
        If data.Data IsNot Nothing AndAlso data.Data.Length > 0 AndAlso Date.TryParse(data.Data, myDate) Then bDat = True

        'if lines numbers are not enabled is inconsistent to write a line number here
        If bIdn Then CreateOptionalElement(parent, "RiferimentoNumeroLinea", data.RiferimentoNumeroLinea)
        ' IdDocumento is written unconditionally, as the callers only get here when it is
        ' non-empty.
        CreateElement(parent, "IdDocumento", data.IdDocumento)
        If bDat Then CreateElement(parent, "Data", DateToString(CDate(data.Data)))
        CreateOptionalElement(parent, "NumItem", data.NumItem)
        CreateOptionalElement(parent, "CodiceCommessaConvenzione", data.CodiceCommessaConvenzione)
        CreateOptionalElement(parent, "CodiceCUP", data.CodiceCUP)
        CreateOptionalElement(parent, "CodiceCIG", data.CodiceCIG)
    End Sub

    ''' <summary>
    ''' Turns the invoice rows into DettaglioLinee elements in three passes: load every row, fill in
    ''' missing VAT codes, then emit the rows that have a description.
    ''' </summary>
    Private Sub CreateDettagliLinee(parent As XmlNode)

        Dim description(), unitaMisura(), sc(), codIVA(), codArt() As String
        Dim I, numLines, cont As Integer
        Dim prezzoUnitarioList(), prezzoTotaleList() As Double
        Dim quantitaList() As Double
        Dim empty As Integer

        ' The row array is sized to all rows, including ones that may be skipped later; with zero
        ' rows the arrays are empty and no lines are written.
        Dim invRows() As DataRow = _manager.GetInvoiceRows(_invoiceCodAtt, _invoiceTipoDoc, _invoiceID, _filterAt)
        numLines = invRows.Count 'Dimensionato a tutte le righe

        ReDim description(numLines - 1)
        ReDim sc(numLines - 1)
        ReDim codIVA(numLines - 1)
        ReDim codArt(numLines - 1)
        ReDim prezzoUnitarioList(numLines - 1)
        ReDim prezzoTotaleList(numLines - 1)
        ReDim quantitaList(numLines - 1)
        ReDim unitaMisura(numLines - 1)

        'Carico tutti i dati delle righe
        For I = 0 To invRows.Count - 1
            'Carichiamo tutte le descrizioni, viene caricata anche la riga di ritenuta d'acconto oppure riga con prezzo 0 che potrebbe essere eliminata
            GetDettagliLinea(invRows(I), description(I), unitaMisura(I), sc(I), codIVA(I), codArt(I), quantitaList(I), prezzoUnitarioList(I), prezzoTotaleList(I))
        Next
        'Riempimento automatico del codice IVA delle righe che ne sono prive
        For I = 0 To invRows.Count - 1
            ' A row without a VAT code takes the code of the nearest later row that has one,
            ' otherwise of the nearest earlier row; for codes "", "22", "", "10" the result is 22,
            ' 22, 10, 10.
            If codIVA(I).Trim() = "" Then
                empty = -1
                'Cerco da questa riga in poi
                For J As Integer = I + 1 To invRows.Count - 1
                    ' The forward search only sees codes as loaded, while the backward search can
                    ' see codes already filled in by this loop, so with "22", "", "" both blanks
                    ' become 22.
                    If codIVA(J).Trim() <> "" Then
                        empty = J
                        Exit For
                    End If
                Next
                'Se non trovato cerco nelle righe precedenti
                If empty < 0 Then
                    For J As Integer = I - 1 To 0 Step -1
                        If codIVA(J).Trim() <> "" Then
                            empty = J
                            Exit For
                        End If
                    Next
                End If

                ' If no row has a code, the blank codes stay blank and GetCodIVA later decides
                ' whether any VAT element is written.
                If empty >= 0 Then
                    codIVA(I) = codIVA(empty)
                End If
            End If

        Next
        'Creo le righe valide
        For I = 0 To invRows.Count - 1
            ' Rows with a blank description are skipped, and cont counts only the emitted rows, so
            ' NumeroLinea runs 1, 2, 3 without gaps.
            If Not (description(I).Trim().Length > 0) Then Continue For
            cont += 1
            CreateDettagliLinea(parent, cont, description(I), unitaMisura(I), sc(I), codIVA(I), codArt(I), quantitaList(I), prezzoUnitarioList(I), prezzoTotaleList(I))
        Next
    End Sub

    ''' <summary>
    ''' Reads one DataRow into its ByRef outputs; text columns become "" when null, and the function
    ''' always returns True.
    ''' </summary>
    Private Function GetDettagliLinea(row As DataRow, ByRef description As String, ByRef unitaMisura As String,
                                       ByRef sc As String, ByRef codIVA As String, ByRef codArt As String, ByRef quantita As Double,
                                       ByRef prezzoUnitario As Double, ByRef totImponibile As Double) As Boolean

        sc = DBToString(row, "SCONTO")
        codIVA = DBToString(row, "CODIVA")
        codArt = DBToString(row, "CODART")

        ' A null quantity defaults to 1, while a null price or taxable amount defaults to 0.
        If Not row.IsNull("QTA") Then
            quantita = CDbl(row("QTA"))
        Else
            quantita = 1
        End If
        If Not row.IsNull("PREZZO") Then
            prezzoUnitario = CDbl(row("PREZZO"))
        Else
            prezzoUnitario = 0
        End If
        If Not row.IsNull("IMPONIB") Then
            totImponibile = CDbl(row("IMPONIB"))
        Else
            totImponibile = 0
        End If
        description = DBToString(row, "DESC")
        unitaMisura = DBToString(row, "UM")

        Return True

    End Function

    ''' <summary>
    ''' Writes one DettaglioLinee and decides whether quantity times unit price, minus a rounded
    ''' per-unit discount, reproduces the taxable total; if not, the line is written as one unit
    ''' priced at the total.
    ''' </summary>
    Private Function CreateDettagliLinea(ByVal parent As XmlNode,
                    ByVal index As Integer, ByVal description As String, ByVal unitaMisura As String,
                    ByVal sc As String, ByVal codIVA As String, ByVal codArt As String, ByVal quantita As Double,
                    ByVal prezzoUnitario As Double, ByVal totImponibile As Double) As XmlNode
        Dim optionalNode As XmlNode
        Dim uManName As String
        Dim dettaglioLinee As XmlNode
        Dim lineHasAmounts As Boolean
        Dim totAmount As Double
        Dim importoUnitario As Double
        Dim importoSconto As Double
        Dim prezzoImponibile As Double
        Dim prezzoNetto As Double
        Dim arrotondamento As Double

        ' The discount text from the row is reduced to a signed sum; any non-zero result marks the
        ' line with TipoCessionePrestazione SC.
        Dim sconto As Double = CalculateSconto(sc)
        dettaglioLinee = CreateElement(parent, "DettaglioLinee")
        CreateElement(dettaglioLinee, "NumeroLinea", index.ToString())
        If sconto <> 0 Then
            CreateElement(dettaglioLinee, "TipoCessionePrestazione", "SC") 'Sconto
        End If
        ' An article code, when present, is written with CodiceTipo INT.
        If codArt.Length > 0 Then
            optionalNode = CreateElement(dettaglioLinee, "CodiceArticolo")
            CreateElement(optionalNode, "CodiceTipo", "INT")
            CreateElement(optionalNode, "CodiceValore", codArt)
        End If
        ' Example: price 10, quantity 3, taxable 27 gives a difference of 3, a per-unit discount
        ' of 1.00 and a net price of 9, and 9 times 3 matches 27, so the amounts are kept.
        If quantita > 0 Then
            'Testo se il prezzo unitario moltiplicato per la quantità corrisponde al valore del prezzo totale
            'se necessario faccio i calcoli per stare entro i limiti stabiliti dalle regole tecniche
            totAmount = prezzoUnitario * quantita ' Questo è il valore che deve combaciare con il prezzo totale senza contare lo sconto
            importoSconto = totAmount * sconto / 100
            importoUnitario = totAmount - totImponibile
            prezzoImponibile = importoUnitario / quantita
            ' Math.Round uses banker's rounding at midpoints; the per-unit difference is cut to
            ' cents so that the discount element holds a two-decimal amount.
            arrotondamento = Math.Round(prezzoImponibile * 100) / 100
            prezzoNetto = prezzoUnitario - arrotondamento
            ' Example of a mismatch: price 10, quantity 3, taxable 31 gives -0.33 per unit, a net
            ' of 10.33, and 30.99 differs from 31 by more than half a cent, so the line falls back
            ' to one unit.
            lineHasAmounts = Math.Abs(totImponibile - prezzoNetto * quantita) < 0.005
        Else
            ' For zero or negative quantities the amounts are written as they are, and
            ' arrotondamento stays 0, so no line discount is added.
            lineHasAmounts = True
        End If

        CreateElement(dettaglioLinee, "Descrizione", description)

        If lineHasAmounts Then
            CreateElement(dettaglioLinee, "Quantita", QuantityToString(quantita))
            CreateOptionalElement(dettaglioLinee, "UnitaMisura", unitaMisura)
            CreateElement(dettaglioLinee, "PrezzoUnitario", CurrencyToString(prezzoUnitario, 4))
            ' A positive per-unit difference is a discount (SC); a negative one is written as a
            ' surcharge (MG) with its absolute value.
            If arrotondamento > 0 Then
                optionalNode = CreateElement(dettaglioLinee, "ScontoMaggiorazione")
                CreateElement(optionalNode, "Tipo", "SC") ' Sconto
                CreateElement(optionalNode, "Importo", CurrencyToString(arrotondamento, 2))
            ElseIf arrotondamento < 0 Then
                optionalNode = CreateElement(dettaglioLinee, "ScontoMaggiorazione")
                CreateElement(optionalNode, "Tipo", "MG") ' maggiorazione
                CreateElement(optionalNode, "Importo", CurrencyToString(-arrotondamento, 2))
            End If
        Else
            ' The fallback keeps the total exact: quantity 1 at the taxable amount as unit price.
            CreateElement(dettaglioLinee, "Quantita", QuantityToString(1))
            CreateElement(dettaglioLinee, "PrezzoUnitario", CurrencyToString(totImponibile, 4))
        End If

        CreateElement(dettaglioLinee, "PrezzoTotale", CurrencyToString(totImponibile))

        uManName = ""
        Dim codiceNatura As String = ""
        Dim tipo As Integer
        Dim percIva As Double

        ' AliquotaIVA and Natura are written only when the VAT code exists in the database; the
        ' description returned into uManName is not used here.
        If GetCodIVA(codIVA, percIva, uManName, tipo) Then
            codiceNatura = SearchNatura(codIVA)
            ' The rate is written when it is positive or when a Natura exists, so a zero-rate line
            ' with a Natura gets AliquotaIVA 0.00.
            If percIva > 0 OrElse (codiceNatura IsNot Nothing AndAlso codiceNatura.Length > 0) Then
                'Controllare la natura
                CreateElement(dettaglioLinee, "AliquotaIVA", CurrencyToString(percIva))
            End If

            If codiceNatura.Length > 0 Then
                CreateElement(dettaglioLinee, "Natura", codiceNatura)
            End If
        End If

        Return dettaglioLinee

    End Function

    ''' <summary>
    ''' Linear search over the VAT groups by exact CodIVA match; returns "" when there are no groups
    ''' or no match.
    ''' </summary>
    Private Function SearchNatura(codIva As String) As String
        If _groups IsNot Nothing Then
            For I As Integer = 0 To _groups.Length - 1
                If _groups(I).CodIVA = codIva Then Return _groups(I).Natura
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Sums a discount string of signed terms: "10+5" gives 15 and "10-2" gives 8, so chained
    ''' discounts are added, not compounded.
    ''' </summary>
    Private Function CalculateSconto(sc As String) As Double
        Dim c As String
        Dim ch As String = ""
        Dim prevSign As Double = 1
        Dim signible As Boolean
        Dim values As Double() = New Double() {}
        Dim valuesStr As String() = New String() {}
        Dim sign As Double
        Dim total As Double

        ' Digits and dots build the current term; a + or - starts a new term with that sign; any
        ' other character is skipped without ending the term.
        For I As Integer = 0 To sc.Length - 1
            signible = False
            c = sc(I)
            If Char.IsDigit(CChar(c)) OrElse c = "." Then
                ch &= c
            ElseIf c = "+" Then
                sign = 1
                ch = ""
                signible = True
            ElseIf c = "-" Then
                sign = -1
                ch = ""
                signible = True
            End If

            ' A slot is added for every sign and once for the first character, so a leading sign
            ' does not leave an empty first term, and "-5" gives -5.
            If signible OrElse valuesStr.Length = 0 Then
                ReDim Preserve valuesStr(0 To valuesStr.Length)
                ReDim Preserve values(0 To values.Length)
            End If
            If signible Then prevSign = sign
            If ch.Length > 0 Then
                valuesStr(valuesStr.Length - 1) = ch
                ' The running term is parsed again after each character, so the slot always holds
                ' the value of the longest digit run read so far; an empty string returns 0.
                values(values.Length - 1) = Double.Parse(ch) * prevSign
            End If
        Next

        ' Terms that never got digits stay 0 in values and do not change the sum.
        total = 0
        For I As Integer = 0 To values.Length - 1
            total += values(I)
        Next

        Return total
    End Function

    ''' <summary>
    ''' Looks up a VAT code and returns False when it is unknown, leaving the ByRef outputs
    ''' untouched; an unparsable PERC gives a rate of 0.
    ''' </summary>
    Private Function GetCodIVA(codIVA As String, ByRef perc As Double, ByRef desc As String, ByRef tipo As Integer) As Boolean
        Dim row As DataRow = _manager.GetCodIva(codIVA)
        If row IsNot Nothing Then
            desc = DBToString(row, "DESC")
            Dim val As String = DBToString(row, "PERC")
            Dim d As Double
            If Double.TryParse(val, d) Then
                perc = d
            Else
                perc = 0
            End If
            ' TIPO is converted with CInt and is expected to be non-null.
            tipo = CInt(row("TIPO"))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes one DatiRiepilogo per VAT group, in group order, and rebuilds the document totals
    ''' from the groups; returns the last block, or Nothing when there are no groups.
    ''' </summary>
    Private Function CreateDatiRiepilogoElement(ByVal parent As XmlNode) As XmlNode
        Dim optionalNode As XmlNode = Nothing
        Dim imposta As Double
        Dim y As String
        Dim imponibile As Double
        'Per tutti i gruppi
        _importoTotale = 0
        ' Example: groups with taxable amount and tax of 100/22 and 50/5 leave _importoTotale at
        ' 177 and _importoIVA at 27.
        _importoIVA = 0

        For I As Integer = 0 To _groups.Length - 1
            imponibile = _groups(I).Imponibile
            imposta = _groups(I).Imposta
            optionalNode = CreateElement(parent, "DatiRiepilogo")
            CreateElement(optionalNode, "AliquotaIVA", CurrencyToString(_groups(I).Percentage))
            CreateOptionalElement(optionalNode, "Natura", _groups(I).Natura)
            CreateElement(optionalNode, "ImponibileImporto", CurrencyToString(imponibile))
            CreateElement(optionalNode, "Imposta", CurrencyToString(imposta))
            ' Every group carries the same EsigibilitaIVA, taken from the payment data.
            y = _datiPagamento.SplitPayment
            CreateElement(optionalNode, "EsigibilitaIVA", y)
            ' The totals come from the same group values as CalculateImportoTotale, so the
            ' ImportoTotaleDocumento already written agrees with these summaries.
            _importoTotale += imponibile + imposta
            CreateOptionalElement(optionalNode, "RiferimentoNormativo", _groups(I).RiferimentoNormativo)
            _importoIVA += imposta
        Next

        Return optionalNode
    End Function

    ''' <summary>
    ''' Pre-computes the document total and VAT from the groups so that CreateBody can write
    ''' ImportoTotaleDocumento before the summaries exist; _groups and _datiPagamento must both be
    ''' set.
    ''' </summary>
    Private Sub CalculateImportoTotale()
        Dim imposta, imponibile As Double
        Dim y As String
        'Per tutti i gruppi
        _importoTotale = 0
        _importoIVA = 0
        For I As Integer = 0 To _groups.Length - 1
            imponibile = _groups(I).Imponibile
            imposta = _groups(I).Imposta
            _importoIVA += imposta
            y = _datiPagamento.SplitPayment
            _importoTotale += imponibile + imposta
        Next
    End Sub

    ''' <summary>
    ''' Copies the extended payment data into a new DatiPagamento and lets it write itself under a
    ''' DatiPagamento element; with no payment data nothing is appended and Nothing is returned.
    ''' </summary>
    Private Function CreateDatiPagamentoElement(parent As XmlNode) As XmlNode
        Dim node As XmlNode = Nothing
        Dim dp As DatiPagamentoExt
        Dim nDp As DatiPagamento
        If _datiPagamento IsNot Nothing Then
            node = CreateElement(parent, "DatiPagamento")
            dp = _datiPagamento
            ' The copy allows individual terms to be blanked for output without changing the
            ' stored payment data.
            nDp = New DatiPagamento()
            nDp.CondizioniPagamento = dp.CondizioniPagamento
            nDp.DettaglioPagamento.Beneficiario = dp.DettaglioPagamento.Beneficiario
            nDp.DettaglioPagamento.ModalitaPagamento = dp.DettaglioPagamento.ModalitaPagamento
            nDp.DettaglioPagamento.DataRiferimentoTerminiPagamento = dp.DettaglioPagamento.DataRiferimentoTerminiPagamento
            nDp.DettaglioPagamento.GiorniTerminiPagamento = dp.DettaglioPagamento.GiorniTerminiPagamento
            nDp.DettaglioPagamento.DataScadenzaPagamento = dp.DettaglioPagamento.DataScadenzaPagamento
            nDp.DettaglioPagamento.ImportoPagamento = dp.DettaglioPagamento.ImportoPagamento
            nDp.DettaglioPagamento.CodUfficioPostale = dp.DettaglioPagamento.CodUfficioPostale
            nDp.DettaglioPagamento.CognomeQuietanzante = dp.DettaglioPagamento.CognomeQuietanzante
            nDp.DettaglioPagamento.NomeQuietanzante = dp.DettaglioPagamento.NomeQuietanzante
            nDp.DettaglioPagamento.CFQuietanzante = dp.DettaglioPagamento.CFQuietanzante
            nDp.DettaglioPagamento.TitoloQuietanzante = dp.DettaglioPagamento.TitoloQuietanzante
            nDp.DettaglioPagamento.IstitutoFinanziario = dp.DettaglioPagamento.IstitutoFinanziario
            nDp.DettaglioPagamento.IBAN = dp.DettaglioPagamento.IBAN
            nDp.DettaglioPagamento.ABI = dp.DettaglioPagamento.ABI
            nDp.DettaglioPagamento.CAB = dp.DettaglioPagamento.CAB
            nDp.DettaglioPagamento.BIC = dp.DettaglioPagamento.BIC
            nDp.DettaglioPagamento.ScontoPagamentoAnticipato = dp.DettaglioPagamento.ScontoPagamentoAnticipato
            nDp.DettaglioPagamento.DataLimitePagamentoAnticipato = dp.DettaglioPagamento.DataLimitePagamentoAnticipato
            nDp.DettaglioPagamento.PenalitaPagamentiRitardati = dp.DettaglioPagamento.PenalitaPagamentiRitardati
            nDp.DettaglioPagamento.DataDecorrenzaPenale = dp.DettaglioPagamento.DataDecorrenzaPenale
            nDp.DettaglioPagamento.CodicePagamento = dp.DettaglioPagamento.CodicePagamento
            ' Each Show flag decides whether its date or day count is kept; a hidden one is set to
            ' "" in the copy.
            If Not _datiPagamento.ShowReferenceDate Then nDp.DettaglioPagamento.DataRiferimentoTerminiPagamento = ""
            If Not _datiPagamento.ShowNumDays Then nDp.DettaglioPagamento.GiorniTerminiPagamento = ""
            If Not _datiPagamento.ShowPaymentDate Then nDp.DettaglioPagamento.DataScadenzaPagamento = ""
            ' DatiPagamento is appended after the DatiBeniServizi element, so it follows the lines
            ' and summaries in the body.
            nDp.Write(node)
        End If

        Return node
    End Function

    ''' <summary>
    ''' Each attachment gets its own Allegati element, appended after DatiPagamento, and writes its
    ''' content into it; without attachments nothing is added.
    ''' </summary>
    Private Function CreateAllegati(parent As XmlNode) As XmlNode()
        If _allegati Is Nothing Then Return Nothing
        Dim xmlAllegati(_allegati.Length - 1) As XmlNode

        For ii As Integer = 0 To _allegati.Length - 1
            xmlAllegati(ii) = CreateElement(parent, "Allegati")
            _allegati(ii).Write(xmlAllegati(ii))
        Next

        Return xmlAllegati

    End Function

#End Region

    ''' <summary>
    ''' Converts a column value to a string, mapping DBNull to ""; the column-name overload below
    ''' applies the same rule.
    ''' </summary>
    Private Shared Function DBToString(row As DataRow, fieldIndex As Integer) As String

        Dim a As String
        Dim val As Object
        a = ""
        If Not row.IsNull(fieldIndex) Then
            val = row(fieldIndex)
            If val IsNot Nothing Then
                a = CStr(val)
            End If
        End If
        Return a
    End Function

    Friend Shared Function DBToString(row As DataRow, columnName As String) As String

        Dim a As String
        Dim val As Object
        a = ""
        If Not row.IsNull(columnName) Then
            val = row(columnName)
            If val IsNot Nothing Then
                a = CStr(val)
            End If
        End If
        Return a
    End Function

    ''' <summary>
    ''' Prefixes zeros up to numDigits, or keeps only the last numDigits characters: "42" with 5
    ''' gives "00042", and 123456 with 4 gives "3456".
    ''' </summary>
    Public Shared Function RPadNumber(value As String, numDigits As Integer) As String

        Dim l As Integer
        Dim result As String
        Dim ch As Char
        Dim num As Integer

        ' Text that parses as an integer goes through the integer overload, so surrounding spaces
        ' are dropped by the parse before padding.
        If Integer.TryParse(value, num) Then
            Return RPadNumber(num, numDigits)
        End If
        l = value.Length
        If l <= numDigits Then
            ch = "0"c
            result = StrDup(numDigits - l, ch) & value
        Else
            result = Right(value, numDigits)
        End If

        Return result
    End Function

    Public Shared Function RPadNumber(value As Integer, numDigits As Integer) As String

        Dim l As Integer
        Dim result, s As String
        Dim ch As Char

        s = CStr(value)
        l = s.Length
        If l <= numDigits Then
            ch = "0"c
            result = (StrDup(numDigits - l, ch)) + s
        Else
            result = Right(s, numDigits)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Quantities are written with exactly four decimals in invariant form, so 3 becomes "3.0000".
    ''' </summary>
    Public Shared Function QuantityToString(value As Double) As String
        Return CurrencyToString(value, 4, False)
    End Function

    ''' <summary>
    ''' Defaults to two decimals and invariant culture, so 27 becomes "27.00".
    ''' </summary>
    Public Shared Function CurrencyToString(value As Double) As String
        Return CurrencyToString(value, False)
    End Function

    Public Shared Function CurrencyToString(value As Double, decimals As Integer) As String
        Return CurrencyToString(value, decimals, False)
    End Function

    Public Shared Function StringToCurrency(value As String) As Double
        Return StringToCurrency(value, False)
    End Function

    Public Shared Function CurrencyToString(value As Double, useCultureString As Boolean) As String
        Return CurrencyToString(value, 2, useCultureString)
    End Function

    ''' <summary>
    ''' The format is "0." followed by decimals-1 "#" and a final "0"; the last zero placeholder
    ''' forces every decimal position, so 1.5 with 4 decimals gives "1.5000".
    ''' </summary>
    Public Shared Function CurrencyToString(value As Double, decimals As Integer, useCultureString As Boolean) As String
        Dim currentCulture As Globalization.CultureInfo = Nothing

        ' Unless the culture string is requested, the thread culture is swapped to invariant just
        ' for the Format call and then restored, which gives a dot as decimal separator.
        If Not useCultureString Then
            currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
            System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        End If
        Dim result As String
        If decimals > 0 Then
            result = Format(value, "0." & New String("#"c, decimals - 1) & "0")
        Else
            result = Format(value, "0")
        End If
        If Not useCultureString Then
            System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        End If

        Return result
    End Function

    ''' <summary>
    ''' Parses an amount under the invariant culture and returns 0 when parsing fails.
    ''' </summary>
    Public Shared Function StringToCurrency(value As String, useCultureString As Boolean) As Double

        Dim currentCulture As Globalization.CultureInfo = Nothing
        Dim result As Double = 0

        If useCultureString Then
            ' With useCultureString, the UI culture's decimal separator is first replaced by a
            ' dot, so "12,5" in a comma culture becomes 12.5.
            value = Replace(value, Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator, ".")
        End If
        currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Double.TryParse(value, result)

        System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture

        Return result
    End Function

    ''' <summary>
    ''' Trims in place and leaves Nothing as Nothing.
    ''' </summary>
    Private Shared Sub TrimString(ByRef s As String)
        If s IsNot Nothing Then
            s = Trim(s)
        End If
    End Sub

    Private Shared Sub TrimArray(ByRef s() As String)
        If s IsNot Nothing Then
            For I As Integer = 0 To s.Length - 1
                If s(I) IsNot Nothing Then
                    s(I) = Trim(s(I))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Year-month-day with month and day padded to two digits; the time part is ignored.
    ''' </summary>
    Public Shared Function DateToString(d As Date) As String

        Dim a As String
        a = d.Year.ToString() + "-"
        If d.Month < 10 Then a += "0"
        a += d.Month.ToString() + "-"
        If d.Day < 10 Then a += "0"
        a += d.Day.ToString()

        Return a

    End Function

    '		occorre esprimere la data compresa l'ora del giorno espressa nella forma: AAAA-MM-GGTOO:MM:SS.SSS.

    Public Shared Function DateTimeToString(d As Date) As String
        ' Same date part as DateToString, followed by T and hours, minutes and seconds padded to
        ' two digits.
        Dim date1 As String
        date1 = d.Year.ToString() + "-"
        If d.Month < 10 Then date1 += "0"
        date1 = date1 + d.Month.ToString() + "-"
        If d.Day < 10 Then date1 += "0"
        date1 += d.Day.ToString()
        date1 += "T"
        If d.Hour < 10 Then date1 += "0"
        date1 = date1 + d.Hour.ToString() + ":"
        If d.Minute < 10 Then date1 += "0"
        date1 = date1 + d.Minute.ToString() + ":"
        If d.Second < 10 Then date1 += "0"
        date1 = date1 + d.Second.ToString() + "."
        ' Milliseconds are padded to three digits: 7 becomes "007" and 45 becomes "045".
        If d.Millisecond < 10 Then date1 += "0"
        If d.Millisecond < 100 Then date1 += "0"
        date1 += d.Millisecond.ToString()

        Return date1
    End Function

    ''' <summary>
    ''' Creates the element in the parent's document and appends it, so sibling order follows call
    ''' order.
    ''' </summary>
    Private Function CreateElement(parent As XmlNode, name As String) As XmlElement
        Dim child As XmlElement

        child = CType(parent.OwnerDocument.CreateElement(name), XmlElement)
        parent.AppendChild(child)
        Return child
    End Function

    ''' <summary>
    ''' Whitespace-only values are skipped, and the Trim from Microsoft.VisualBasic turns Nothing
    ''' into an empty string, so Nothing is skipped too; returns Nothing when no element was added.
    ''' </summary>
    Private Function CreateOptionalElement(parent As XmlNode, name As String, value As String) As XmlElement
        value = Trim(value)
        If value IsNot Nothing AndAlso value.Length > 0 Then
            Return CreateElement(parent, name, value)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike CreateOptionalElement, this always adds the element: a Nothing value gives an empty
    ''' element and any other value is written trimmed.
    ''' </summary>
    Private Function CreateElement(parent As XmlNode, name As String, value As String) As XmlElement
        Dim child As XmlElement

        child = CType(parent.OwnerDocument.CreateElement(name), XmlElement)
        If value IsNot Nothing Then child.InnerText = Trim(value)
        parent.AppendChild(child)

        Return child
    End Function

    Private Function CreateElement(parent As XmlNode, name As String, value As Decimal) As XmlElement
        Dim child As XmlElement

        child = CType(parent.OwnerDocument.CreateElement(name), XmlElement)
        child.Value = value.ToString()
        parent.AppendChild(child)

        Return child
    End Function

End Class
