' Lets the user pick a firm, year, index, activity code, customer, document type and invoice from
' a DatabaseManager, preview that invoice as text or as HTML through an embedded XSL sheet, and
' export it as an XML electronic invoice with optional digital signing. The combos cascade. Each
' SetX method fills one combo from _manager's current state, and each handler updates _manager and
' then refills the combos below it. RemoveHandlers and AddHandlers bracket refills, so selections
' made while filling don't start the cascade again. Per-firm settings live in _prefs under the
' manager's current firm: SetControls copies them into the checked controls, ReadAllControls
' copies them back, and AssertAllControlToDisk saves them to disk.
Imports XadesNetLib
Imports System.IO

Public Class ChooseInvoiceForm

#Region "Constants"

    ''' <summary>
    ''' Chooses which signature format DoSign produces; DEFAULT_SIGNING_METHOD picks one value, and
    ''' nothing in the form changes it.
    ''' </summary>
    Enum DigitalSigningCodes
        CAdES_BES
        XAdES_BES
    End Enum
    ''' <summary>
    ''' Read only by DoSign: CAdES_BES writes a ".p7m" file beside the exported XML, and XAdES_BES
    ''' writes a separate "_signed.xml" file.
    ''' </summary>
    Dim DEFAULT_SIGNING_METHOD As DigitalSigningCodes = DigitalSigningCodes.CAdES_BES

    ''' <summary>
    ''' Embedded resource name; GetResourceStream resolves it with and without the "DorveRen." prefix.
    ''' </summary>
    Dim XSL_TRANSFORM_RESOURCE As String = "fatturapa_v12.xsl"

#End Region

#Region "Fields"

    ''' <summary>
    ''' Created and loaded on the first OnLoad; it holds the window bounds and one FirmPrefs per
    ''' firm key, and it is written back by AssertAllControlToDisk.
    ''' </summary>
    Dim _prefs As Prefs
    ''' <summary>
    ''' Created lazily by SetControls; its CurrentFirm, CurrentYear, CurrentIndex and CurrentCodAtt
    ''' decide what every SetX method lists.
    ''' </summary>
    Dim _manager As DatabaseManager
    ''' <summary>
    ''' Keeps AddHandlers and RemoveHandlers balanced, so each handler is attached at most once and
    ''' a removal without an earlier addition does nothing.
    ''' </summary>
    Dim _eventsAdded As Boolean

#End Region

#Region "Class Definitiions"

    ''' <summary>
    ''' Item of cmbCustomer: either the single "all customers" entry (IsAll True, CodCli Nothing) or
    ''' one customer code paired with its name.
    ''' </summary>
    Private Class CustomerItem
        Implements IComparable

        Private _considerAll As Boolean
        Private _codCli As String
        Private _name As String

        ''' <summary>
        ''' Builds the "all" entry; SetInvoices reads IsAll as "apply no customer filter".
        ''' </summary>
        Public Sub New()
            _considerAll = True
            _codCli = Nothing
            _name = ObraNor.TR.f("Tutti")
        End Sub

        Public Sub New(cliCode As String, cliName As String)
            _considerAll = False
            _codCli = cliCode
            _name = cliName
        End Sub

        Public ReadOnly Property IsAll As Boolean
            Get
                Return _considerAll
            End Get
        End Property

        Public ReadOnly Property CodCli As String
            Get
                Return _codCli
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' The "all" entry shows a fixed text; any other entry shows "(code) name", e.g. "(C01)
        ''' Rossi".
        ''' </summary>
        Overrides Function ToString() As String
            If _considerAll Then
                Return "Tutti"
            Else
                Return "(" + _codCli + ") " + _name
            End If
        End Function

        ''' <summary>
        ''' Used by the sorted combo to order its items; the DirectCast throws InvalidCastException
        ''' if obj is not a CustomerItem.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return Compare(Me, DirectCast(obj, CustomerItem))
        End Function

        ''' <summary>
        ''' The "all" entry compares greater than any customer, so in a sorted combo it lands last.
        ''' Customers are ordered by Name, not by code, so two customers with equal names compare as
        ''' 0.
        ''' </summary>
        Private Shared Function Compare(item1 As CustomerItem, item2 As CustomerItem) As Integer
            If (item1.IsAll) AndAlso (Not item2.IsAll) Then
                Return 1
            ElseIf (item1.IsAll) AndAlso (item2.IsAll) Then
                Return 0
            ElseIf (Not item1.IsAll) AndAlso (item2.IsAll) Then
                Return -1
            Else
                Return String.Compare(item1.Name, item2.Name)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Entry of cmbInvoiceNo: ID holds the invoice number (NUMFAT), and Text holds that number
    ''' joined with its suffix by DatabaseManager.GetInvoiceIDStr.
    ''' </summary>
    Private Class InvoiceIDItem
        Implements IComparable

        Public ReadOnly ID As Integer
        Public ReadOnly Text As String

        Public Sub New(ID As Integer, displayText As String)
            Me.ID = ID
            Me.Text = displayText
        End Sub

        Overrides Function ToString() As String
            Return Text
        End Function

        ''' <summary>
        ''' Equality and hashing look only at ID, so two items with the same number and different
        ''' display text count as equal.
        ''' </summary>
        Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is InvoiceIDItem Then
                Return Me.ID = DirectCast(obj, InvoiceIDItem).ID
            Else
                Return MyBase.Equals(obj)
            End If
        End Function

        Overrides Function GetHashCode() As Integer
            Return Me.ID
        End Function

        ''' <summary>
        ''' Orders by ascending ID for list.Sort in SetInvoices; e.g. IDs 12 and 7 give 12 - 7 = 5,
        ''' so 7 sorts first.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return Me.ID - DirectCast(obj, InvoiceIDItem).ID
        End Function
    End Class

#End Region

#Region "Form Definitions"

    ''' <summary>
    ''' Prefs are loaded only on the first load. Handlers are detached while SetControls fills the
    ''' combos, so selections made during filling don't run the cascade, and they are attached once
    ''' filling ends.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)

        If _prefs Is Nothing Then
            _prefs = New Prefs
            _prefs.Load()
            _prefs.LoadDesktopBounds(Me)
        End If

        RemoveHandlers()

        btnPreview.Visible = True

        Me.Text = "DorveRen " + Application.ProductVersion + " - Esporta fattura elettronica"

        SetControls()

        AddHandlers()
    End Sub

    ''' <summary>
    ''' Control values and window bounds are saved before the base class raises Closing, so they
    ''' reach disk even when a Closing handler cancels the close.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        AssertAllControlToDisk()

        MyBase.OnClosing(e)
    End Sub

    ''' <summary>
    ''' The path label is shortened to fit its current width, so it must be refitted on every
    ''' resize.
    ''' </summary>
    Protected Overrides Sub OnResize(e As System.EventArgs)
        MyBase.OnResize(e)

        SetTargetPath()
    End Sub

    ''' <summary>
    ''' Returns the FirmPrefs that _prefs keeps for the manager's current firm, or Nothing when
    ''' there is no manager or no current firm.
    ''' </summary>
    Private ReadOnly Property FirmPrefs As FirmPrefs
        Get
            If _manager IsNot Nothing AndAlso
                _manager.CurrentFirm IsNot Nothing Then
                Return _prefs.Firm(_manager.CurrentFirm)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Mirrors radioAt. The setter writes only when the value differs, so an unchanged value raises
    ''' no CheckedChanged and no preview rebuild.
    ''' </summary>
    Protected Property UseAtChar As Boolean
        Get
            Return radioAt.Checked
        End Get
        Set(value As Boolean)
            If radioAt.Checked <> value Then
                radioAt.Checked = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The order matters: ReadAllControls first copies the control values into _prefs, and only
    ''' then are the bounds and the whole prefs written. Before OnLoad has created _prefs, this does
    ''' nothing.
    ''' </summary>
    Private Sub AssertAllControlToDisk()
        If _prefs IsNot Nothing Then
            ReadAllControls()
            _prefs.SaveDesktopBounds(Me)
            _prefs.Save()
        End If
    End Sub

    ''' <summary>
    ''' The certificate path comes from application settings; DoSign passes it to both signing
    ''' methods.
    ''' </summary>
    Private Function GetCertificatePath() As String
        Return My.Settings.CertificatePath
    End Function

    Private Function GetCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Return New System.Security.Cryptography.X509Certificates.X509Certificate2(GetCertificatePath, "<CERTIFICATE_PASSWORD>")
    End Function

    ''' <summary>
    ''' On the first call this creates the manager, sets its line width from the preview box, and
    ''' restores the last-used firm only if that key is still among the manager's FirmKeys.
    ''' </summary>
    Private Sub SetControls()
        Dim curFirmPrefs As FirmPrefs = Nothing

        If _manager Is Nothing Then
            _manager = New DatabaseManager
            _manager.NChars = GetNChars()

            If (_prefs.CurrentFirmKey IsNot Nothing) AndAlso
                (_manager.FirmKeys.Contains(_prefs.CurrentFirmKey)) Then
                _manager.CurrentFirm = _prefs.CurrentFirmKey
            End If
        End If
        ' A blank FirmPrefs stands in when no firm is current or _prefs has none for it, so the
        ' block below always has an object to read.
        If _manager.CurrentFirm IsNot Nothing Then
            curFirmPrefs = _prefs.Firm(_manager.CurrentFirm)
        End If
        If (curFirmPrefs Is Nothing) Then
            curFirmPrefs = New FirmPrefs
        End If

        ' The order matters: each combo is filled from manager state, and SetInvoices reads the
        ' activity code, document type and customer that the steps before it selected.
        SetFirms()
        SetYears()
        SetIndexes()
        SetCodAtts()
        SetCustomers()
        SetDocTypes()
        SetInvoices()

        If (curFirmPrefs IsNot Nothing) Then
            ' Emitter and transmitter data are pushed only when an emitter is stored; the bollo,
            ' ritenuta, contract, order, recipient code and payment controls are set in every
            ' case.
            If curFirmPrefs.Emitter IsNot Nothing Then
                AnagraficaControl1.DatiAna = curFirmPrefs.Emitter.DatiAnagrafici
                AnagraficaControl1.DatiSede = curFirmPrefs.Emitter.Sede

                TrasmissionControl1.IsSame = curFirmPrefs.TrasmitterIsSame

                TrasmissionControl1.DatiTrasmissione = curFirmPrefs.ProgressivoUnivoco

                If curFirmPrefs.TrasmitterIsSame Then
                    TrasmissionControl1.DatiAna = curFirmPrefs.Emitter.DatiAnagrafici
                    TrasmissionControl1.DatiSede = curFirmPrefs.Emitter.Sede
                Else
                    TrasmissionControl1.DatiAna = curFirmPrefs.Trasmitter.DatiAnagrafici
                    TrasmissionControl1.DatiSede = curFirmPrefs.Trasmitter.Sede
                End If
            End If

            ' Repeated outside the Emitter check, so the progressive number is shown even when no
            ' emitter is stored.
            TrasmissionControl1.DatiTrasmissione = curFirmPrefs.ProgressivoUnivoco

            BolloControl1.Dati = curFirmPrefs.Bollo
            RitenutaControl1.Dati = curFirmPrefs.Ritenuta
            cigContrattoControl.Dati = curFirmPrefs.Contratto
            cigOrdineAcquistoControl.Dati = curFirmPrefs.OrdineAcquisto
            CodiceDestinatarioControl1.Dati = curFirmPrefs.CodiceDestinatario
            PagamentoControl1.Dati = curFirmPrefs.Pagamento
        End If

        ' Refreshes the preview, totals, date, recipient code and target path for whichever
        ' invoice SetInvoices left selected.
        ChangedInvoice()
    End Sub

    ''' <summary>
    ''' Rebuilds the firm combo and selects the manager's current firm, or the first firm when none
    ''' of them matches.
    ''' </summary>
    Private Sub SetFirms()
        Dim index As Integer

        cmbFirms.SuspendLayout()
        cmbFirms.Items.Clear()

        cmbFirms.Sorted = True

        ' On a sorted combo, Add returns the position where the item was inserted, so that index
        ' can be used directly to select it.
        For Each firm In _manager.FirmKeys
            index = cmbFirms.Items.Add(firm)

            If firm = _manager.CurrentFirm Then
                cmbFirms.SelectedIndex = index
            End If
        Next

        ' This fallback changes only the combo; since handlers are detached during the refill, the
        ' manager's CurrentFirm stays as it was.
        If (cmbFirms.Items.Count > 0) AndAlso (cmbFirms.SelectedItem Is Nothing) Then
            cmbFirms.SelectedIndex = 0
        End If
        cmbFirms.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Selects the year the manager uses; the combo is sorted, so it is looked up after filling.
    ''' </summary>
    Private Sub SetYears()
        cmbYear.SuspendLayout()
        cmbYear.Items.Clear()

        cmbYear.Sorted = True

        If (_manager.Years IsNot Nothing) AndAlso (_manager.Years.Count > 0) Then
            For Each year As Integer In _manager.Years
                cmbYear.Items.Add(year)
            Next
            If cmbYear.Items.Count > 0 Then
                ' IndexOf gives -1 when the manager's current year is not in the list, and a
                ' SelectedIndex of -1 leaves no year selected.
                cmbYear.SelectedIndex = cmbYear.Items.IndexOf(_manager.CurrentYear)
            End If
        End If
        cmbYear.ResumeLayout(True)
    End Sub

    Private Sub SetIndexes()
        cmbIndexes.SuspendLayout()
        cmbIndexes.Items.Clear()

        cmbIndexes.Sorted = True

        If (_manager.Indexes IsNot Nothing) AndAlso (_manager.Indexes.Count > 0) Then
            For Each index As String In _manager.Indexes
                cmbIndexes.Items.Add(index)
            Next
            If cmbIndexes.Items.Count > 0 Then
                ' As with years, IndexOf gives -1, and so no selection, when the manager's current
                ' index is not listed.
                cmbIndexes.SelectedIndex = cmbIndexes.Items.IndexOf(_manager.CurrentIndex)
            End If
        End If
        cmbIndexes.ResumeLayout(True)
    End Sub

    Private Sub SetCodAtts()
        cmbCodAtt.SuspendLayout()
        cmbCodAtt.Items.Clear()

        cmbCodAtt.Sorted = True

        ' Selects the first activity code. When there are no codes, customers and invoices are
        ' rebuilt here directly, because no selection change will trigger that rebuild.
        If (_manager.CodAtts IsNot Nothing) AndAlso (_manager.CodAtts.Count > 0) Then
            For Each codAtt In _manager.CodAtts
                cmbCodAtt.Items.Add(codAtt)
            Next

            cmbCodAtt.SelectedIndex = 0
        Else
            cmbCodAtt.SelectedItem = -1

            SetCustomers()
            SetInvoices()
        End If
        cmbCodAtt.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The "all" entry is always added, so the combo is never empty. Keys and names are paired by
    ''' position, so both arrays must have the same length.
    ''' </summary>
    Private Sub SetCustomers()
        cmbCustomer.SuspendLayout()
        cmbCustomer.Items.Clear()

        cmbCustomer.Sorted = True

        Dim allCustomers As New CustomerItem
        cmbCustomer.Items.Add(allCustomers)

        Dim customerKeys As String() = _manager.CustomerKeys
        Dim customerNames As String() = _manager.CustomerNames

        For i As Integer = 0 To customerKeys.Length - 1
            Dim customer = New CustomerItem(customerKeys(i), customerNames(i))
            cmbCustomer.Items.Add(customer)
        Next

        ' The sorted combo shows "Tutti" last, so it is selected by item, not by index 0.
        If cmbCustomer.Items.Count > 0 Then
            cmbCustomer.SelectedItem = allCustomers
        End If

        cmbCustomer.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Gathers the distinct TIPOFAT values of the GetInvoices rows as Hashtable keys and skips type
    ''' "X"; e.g. rows A, B, A, X give A and B. The combo is sorted, and its first type is selected.
    ''' </summary>
    Private Sub SetDocTypes()
        Dim outDocTypes As New Hashtable

        Dim outTable As DataTable = _manager.GetInvoices
        If outTable IsNot Nothing Then
            For Each row As DataRow In outTable.Rows
                Dim docType As String = CStr(row("TIPOFAT"))

                If docType <> "X" Then
                    outDocTypes(docType) = True
                End If
            Next
            outTable.Dispose()
        End If

        cmbTipoDoc.SuspendLayout()
        cmbTipoDoc.Items.Clear()
        cmbTipoDoc.Sorted = True
        For Each docType As String In outDocTypes.Keys
            cmbTipoDoc.Items.Add(docType)
        Next
        If cmbTipoDoc.Items.Count > 0 Then
            cmbTipoDoc.SelectedIndex = 0
        End If
        cmbTipoDoc.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Rebuilds cmbInvoiceNo from the GetInvoices rows that match the selected activity code,
    ''' document type and customer filter. When no activity code or document type is selected, it
    ''' returns without touching the existing list.
    ''' </summary>
    Private Sub SetInvoices()
        Dim codAtt As Integer
        Dim tipoDoc As String
        Dim codCli As String
        Dim invCodAtt As Integer
        Dim invTipoDoc As String
        Dim numFat As Integer
        Dim suffix As String
        Dim codFpa As String
        Dim custMatch, codMatch As Boolean
        Dim selCustomer As CustomerItem
        Dim selCustomerID As String = Nothing
        Dim onlySelCustomer As Boolean
        Dim externDB As Boolean
        Dim compareCodFpa As Boolean
        Dim sel As Boolean
        Dim codUnivoci As FPACUEntry() = Nothing
        Dim list As New List(Of InvoiceIDItem)
        Dim invoiceIDstr As String

        codUnivoci = Nothing

        If (cmbCodAtt IsNot Nothing) AndAlso (cmbCodAtt.SelectedItem IsNot Nothing) Then
            codAtt = CType(cmbCodAtt.SelectedItem, Integer)

            If (cmbTipoDoc IsNot Nothing) AndAlso (cmbTipoDoc.SelectedItem IsNot Nothing) Then
                tipoDoc = cmbTipoDoc.SelectedItem

                ' The combo holds only CustomerItem objects. With nothing selected,
                ' onlySelCustomer stays False, so every customer matches.
                selCustomer = cmbCustomer.SelectedItem
                If selCustomer IsNot Nothing Then
                    onlySelCustomer = (Not selCustomer.IsAll)
                    selCustomerID = selCustomer.CodCli
                End If

                cmbInvoiceNo.SuspendLayout()
                cmbInvoiceNo.Items.Clear()

                ' When the manager reports FPACU data, a row must also have its FPA_CU code among
                ' its customer's codici univoci to be listed.
                externDB = _manager.HasFPACU()

                Dim table As DataTable = _manager.GetInvoices
                If table IsNot Nothing Then
                    For Each row As DataRow In table.Rows
                        codCli = CType(row("CODCLI"), String)
                        invTipoDoc = CType(row("TIPOFAT"), String)
                        invCodAtt = CType(row("CODATT"), Integer)
                        numFat = CType(row("NUMFAT"), Integer)

                        ' Extract the suffix
                        suffix = _manager.GetInvoiceSuffix(invCodAtt, invTipoDoc)
                        ' The display text combines the number with the suffix that belongs to
                        ' this row's activity code and document type.
                        invoiceIDstr = DatabaseManager.GetInvoiceIDStr(numFat, suffix)

                        ' While traversing, check customer ID
                        If onlySelCustomer Then
                            custMatch = (String.Compare(codCli, selCustomerID) = 0)
                        Else
                            custMatch = True
                        End If

                        ' Check for CodCli
                        If custMatch AndAlso (externDB) Then
                            ' Fetched again for every matching row. When codUnivoci comes back
                            ' Nothing, compareCodFpa stays False and the row is dropped.
                            sel = _manager.GetCodUnivociFPA(codCli, codUnivoci)

                            codFpa = CType(row("FPA_CU"), String)
                            compareCodFpa = False

                            If codUnivoci IsNot Nothing Then
                                For Each nxcu In codUnivoci
                                    If (String.Compare(nxcu.CodUnivoco, codFpa) = 0) Then
                                        compareCodFpa = True
                                        Exit For
                                    End If
                                Next
                            End If

                            codMatch = (custMatch) AndAlso (compareCodFpa)
                        Else
                            codMatch = (custMatch)
                        End If

                        ' Default
                        If codMatch AndAlso (invTipoDoc <> "X") AndAlso (invTipoDoc = tipoDoc) AndAlso (invCodAtt = codAtt) Then
                            list.Add(New InvoiceIDItem(numFat, invoiceIDstr))
                        End If
                    Next
                    table.Dispose()
                End If

                ' Sorted by ascending number through InvoiceIDItem.CompareTo before being added to
                ' the combo.
                list.Sort()
                For Each item In list
                    cmbInvoiceNo.Items.Add(item)
                Next

                ' The first invoice is selected automatically; while handlers are attached, this
                ' raises ChangedInvoice.
                If (cmbInvoiceNo.Items.Count > 0) Then
                    cmbInvoiceNo.SelectedIndex = 0
                End If
                cmbInvoiceNo.ResumeLayout(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the text preview. NChars is refreshed first because it depends on the present width
    ''' and font of txtPreview, which is why a resize also calls this method.
    ''' </summary>
    Private Sub SetInvoicePreview()
        Dim codAtt As Integer
        Dim tipoDoc As String = ""
        Dim invoiceID As Integer
        Dim preview As String

        txtPreview.SuspendLayout()

        If _manager IsNot Nothing Then
            _manager.NChars = GetNChars()
        End If

        ' radioAt picks which rows the text includes; it is passed to GetInvoiceText as atChar,
        ' and toggling it rebuilds the preview through FilterRowsChanged.
        Dim atChar = radioAt.Checked

        ' With no document type or no invoice number selected, the preview is cleared.
        If GetInvoiceIDs(codAtt, tipoDoc, invoiceID) Then
            preview = _manager.GetInvoiceText(codAtt, tipoDoc, invoiceID, atChar)
            txtPreview.Text = preview
        Else
            txtPreview.Clear()
        End If

        txtPreview.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Sets the invoice total and the VAT total on the payment control. The total falls back to 0
    ''' when no invoice is selected or GetInvoiceInfo returns False.
    ''' </summary>
    Private Sub SetInvoiceTotalAmount()
        Dim codAtt As Integer
        Dim tipoDoc As String = ""
        Dim invoiceID As Integer
        Dim atChar As Boolean
        Dim ii As InvoiceInfo = Nothing
        Dim valueTot As Double = 0
        Dim sel As Boolean

        PagamentoControl1.SuspendLayout()

        atChar = radioAt.Checked

        If GetInvoiceIDs(codAtt, tipoDoc, invoiceID) Then
            If _manager.GetInvoiceInfo(codAtt, tipoDoc, invoiceID,
                                       ii) Then
                valueTot = ii.totale
            Else
                valueTot = 0
            End If
        Else
            valueTot = 0
        End If

        PagamentoControl1.ImportoFattura = valueTot

        ' Tax
        Dim groups As DatabaseManager.VATGroup() = Nothing

        ' The VAT groups go both to the mapping control and into the sum below, with the IDs that
        ' GetInvoiceIDs set (zeros when nothing is selected).
        sel = _manager.GetVATInfo(codAtt, tipoDoc, invoiceID, atChar, groups)
        MapVATControl1.VATGroups = groups

        Dim valueIVA As Double = 0
        ' The VAT total is the sum of Imposta over all groups; e.g. groups of 22.00 and 4.40 give
        ' 26.40.
        For Each group In groups
            valueIVA += group.Imposta
        Next

        PagamentoControl1.ImportoTotaleIVA = valueIVA

        PagamentoControl1.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The payment reference date is the invoice's document date, or today when no invoice is
    ''' selected or none is found.
    ''' </summary>
    Private Sub SetInvoiceDate()
        Dim codAtt As Integer
        Dim tipoDoc As String = ""
        Dim invoiceID As Integer
        Dim numFat As String = ""
        Dim ii As InvoiceInfo = Nothing
        Dim codCli As String = Nothing
        Dim dateField As Date

        PagamentoControl1.SuspendLayout()

        If GetInvoiceIDs(codAtt, tipoDoc, invoiceID) Then
            If _manager.GetInvoiceInfo(codAtt, tipoDoc, invoiceID, ii) Then
                dateField = ii.dateDoc
            Else
                dateField = Today
            End If
        Else
            dateField = Today
        End If

        PagamentoControl1.dtpRiferimento.Value = dateField

        PagamentoControl1.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Offers the selected customer's codici univoci as candidates and shows the selected invoice's
    ''' own FPA code, or an empty code when there is none. With no customer selected, it returns
    ''' before touching anything.
    ''' </summary>
    Private Sub SetInvoiceDestinatario()
        Dim codAtt As Integer
        Dim codCli As String = Nothing
        Dim cu As FPACUEntry() = Nothing
        Dim tipoDoc As String = ""
        Dim invoiceID As Integer
        Dim customer As CustomerItem
        Dim ii As InvoiceInfo = Nothing

        customer = cmbCustomer.SelectedItem

        If customer Is Nothing Then
            Return
        End If

        codCli = customer.CodCli

        CodiceDestinatarioControl1.SuspendLayout()

        ' Extract cod univoci
        _manager.GetCodUnivociFPA(codCli, cu)
        CodiceDestinatarioControl1.Candidates = cu

        If GetInvoiceIDs(codAtt, tipoDoc, invoiceID) Then
            If _manager.GetInvoiceInfo(codAtt, tipoDoc, invoiceID, ii) Then
                CodiceDestinatarioControl1.Dati = ii.fpaCU
            Else
                CodiceDestinatarioControl1.Dati = ""
            End If
        Else
            CodiceDestinatarioControl1.Dati = ""
        End If

        ' Split payment depends on the recipient code that was just set, so it must be chosen
        ' after it.
        SetPaymentAfterCodiceDestinatario()

        CodiceDestinatarioControl1.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Sets split payment to "S" only when exactly one FPACU entry matches the customer and the
    ''' shown recipient code and that entry has Split set. Otherwise it sets "N" while a customer is
    ''' selected, and changes nothing when none is.
    ''' </summary>
    Private Sub SetPaymentAfterCodiceDestinatario()
        Dim splitPayment As Boolean

        If cmbCustomer.SelectedItem IsNot Nothing Then
            splitPayment = True

            Dim codCli, codSF As String

            codCli = DirectCast(cmbCustomer.SelectedItem, CustomerItem).CodCli
            codSF = CodiceDestinatarioControl1.Dati

            ' Code is only for possible AA, EE entries and other multiple entries
            Dim Max1 As FPACUEntry() = Nothing

            ' This overload also takes the recipient code. Zero matches or more than one match
            ' leave splitPayment True, so "N" is chosen below.
            If _manager.GetCodUnivociFPA(codCli, codSF, Max1) Then
                If (Max1 IsNot Nothing) AndAlso (Max1.Length = 1) Then
                    ' Select single item
                    If Max1(0).Split Then
                        PagamentoControl1.SetSelectedSplitPayment("S")
                        ' Do not call again (maybe temporary setting)
                        splitPayment = False
                    End If
                End If

            End If
        Else
            splitPayment = False
        End If

        If splitPayment Then
            PagamentoControl1.SetSelectedSplitPayment("N")
        End If
    End Sub

    ''' <summary>
    ''' Builds the text of lblFullPath: a status message, followed by the quoted target path
    ''' whenever enableBtn is set. The loop below shortens the path from the middle until the text
    ''' fits the label.
    ''' </summary>
    Private Sub SetTargetPath()
        Dim targetPath As String = Nothing
        Dim i As Integer
        Dim g As Graphics
        Dim margin As Integer
        Dim enableBtn As Boolean
        Dim outDirectory As String
        Dim outMessage As String = ""
        Dim outPath As String = ""
        Dim sizeF As SizeF

        If Me.FirmPrefs IsNot Nothing Then
            outDirectory = Me.FirmPrefs.OutputPath
            ' Four outcomes: folder and file both exist; folder exists but the file doesn't; a
            ' folder is set but can't be reached (its path is shown); no folder is set (no path is
            ' shown).
            If ObraNor.Path.IsDirectory(outDirectory) Then
                targetPath = GetOutputPath()
                If ObraNor.Path.IsFile(targetPath) Then
                    outMessage = "La fattura verrà salvata nel file già esistente"
                    outPath = targetPath
                    enableBtn = True
                Else
                    outMessage = "La fattura verrà salvata nel file"
                    outPath = targetPath
                    enableBtn = True
                End If
            Else
                If (outDirectory IsNot Nothing) AndAlso (outDirectory.Length > 0) Then
                    ' Existent but unavailable directory
                    outMessage = "Non è raggiungibile il percorso di salvataggio"
                    outPath = outDirectory
                    enableBtn = True
                Else
                    ' No path specified
                    outMessage = "Non è stato specificato alcun percorso di salvataggio."
                    enableBtn = False
                End If
            End If
        Else
            outMessage = "Scegliere una ragione sociale"
        End If

        Dim message As String = ""

        g = Me.CreateGraphics

        ' margin starts at 0, so the first pass tries the full path; each later pass keeps one
        ' character less at each end around an ellipsis. The loop stops when the text fits, after
        ' 100 passes, or when half the length minus margin reaches 0.
        Do
            ' Fit

            message = outMessage

            ' E.g. a 40-character path with margin 1 keeps 19 characters from each end. With an
            ' empty path, i is 0 on the first pass, so only the status message is shown.
            i = outPath.Length \ 2 - margin
            If i <= 0 Then
                Exit Do
            End If

            If enableBtn Then
                If margin > 0 Then
                    ' Char.ConvertFromUtf32(&H2026) yields the single horizontal ellipsis
                    ' character.
                    message += " """ + outPath.Substring(0, i) + Char.ConvertFromUtf32(&H2026) + outPath.Substring(outPath.Length - i) + """."
                Else
                    message += " """ + outPath + """."
                End If
            End If

            sizeF = g.MeasureString(message, lblFullPath.Font)

            margin += 1
        Loop While (sizeF.Width > lblFullPath.Width) AndAlso (margin < 100)

        g.Dispose()

        lblFullPath.Text = message
    End Sub

    ''' <summary>
    ''' Joins the firm's output folder, a "\" and GetInvoiceFileName; returns Nothing when no firm
    ''' is selected.
    ''' </summary>
    Private Function GetOutputPath() As String
        Dim path As String
        Dim fileName As String
        Dim targetPath As String

        targetPath = Nothing
        If Me.FirmPrefs IsNot Nothing Then
            path = Me.FirmPrefs.OutputPath
            fileName = GetInvoiceFileName()
            targetPath = path + "\" + fileName
        End If

        Return targetPath
    End Function

    ''' <summary>
    ''' Runs on every invoice change so values entered for one invoice don't carry over to the next:
    ''' contract and order data, recipient code, row filter, rounding, split payment, 30 payment
    ''' days, attachments and VAT mapping.
    ''' </summary>
    Private Sub ResetInvoiceExtData()
        cigContrattoControl.Dati = New DatiContratto
        cigOrdineAcquistoControl.Dati = New DatiOrdineAcquisto
        CodiceDestinatarioControl1.Dati = ""

        ' If this changes the radio and handlers are attached, FilterRowsChanged rebuilds the
        ' preview.
        radioAll.Checked = True

        PagamentoControl1.txtRounding.Text = "0"
        PagamentoControl1.cmbSplitPayment.SelectedIndex = 0
        PagamentoControl1.ForceGiorni(30)

        AttachmentControl1.Files = Nothing

        MapVATControl1.VATGroups = Nothing
    End Sub

    ''' <summary>
    ''' Zeroes the ByRef arguments and fills them from the current selections. Returns True only
    ''' when a document type and a non-zero invoice number are both set, so callers can skip
    ''' database queries otherwise.
    ''' </summary>
    Private Function GetInvoiceIDs(ByRef codAtt As Integer, ByRef tipoDoc As String, ByRef invoiceID As Integer) As Boolean
        codAtt = 0
        tipoDoc = ""
        invoiceID = 0
        If cmbCodAtt.SelectedItem IsNot Nothing Then
            codAtt = CType(cmbCodAtt.SelectedItem, Integer)
        End If
        If cmbTipoDoc.SelectedItem IsNot Nothing Then
            tipoDoc = cmbTipoDoc.SelectedItem
        End If
        If cmbInvoiceNo.SelectedItem IsNot Nothing Then
            invoiceID = DirectCast(cmbInvoiceNo.SelectedItem, InvoiceIDItem).ID
        End If

        Return ((tipoDoc.Length > 0) AndAlso (invoiceID <> 0))
    End Function

    ''' <summary>
    ''' The name is "IT", then the VAT id code (or the codice fiscale when that code is empty), then
    ''' "_", the ProgressivoUnivoco and ".xml"; e.g. id 01234567890 and progressive 00001 give
    ''' "IT01234567890_00001.xml".
    ''' </summary>
    Private Function GetInvoiceFileName() As String
        Dim fileName As String
        Dim curFirmPrefs As FirmPrefs

        curFirmPrefs = Me.FirmPrefs
        If curFirmPrefs Is Nothing Then
            Return Nothing
        End If

        fileName = "IT"
        If curFirmPrefs.Emitter.DatiAnagrafici.IdFiscaleIVA.IdCodice.Length > 0 Then
            fileName += curFirmPrefs.Emitter.DatiAnagrafici.IdFiscaleIVA.IdCodice
        ElseIf curFirmPrefs.Emitter.DatiAnagrafici.CodiceFiscale.Length > 0 Then
            fileName += curFirmPrefs.Emitter.DatiAnagrafici.CodiceFiscale
        End If
        fileName += "_"
        fileName += curFirmPrefs.ProgressivoUnivoco + ".xml"

        Return fileName
    End Function

#End Region

#Region "Handlers Definitions"

    ''' <summary>
    ''' The year and index combos share ChangedYear. The Changed event of every control in
    ''' GetCheckControls goes to CheckedControlChanged.
    ''' </summary>
    Private Sub AddHandlers()
        If _eventsAdded Then
            Return
        End If

        AddHandler cmbFirms.SelectedIndexChanged, AddressOf Me.ChangedFirm
        AddHandler cmbYear.SelectedIndexChanged, AddressOf Me.ChangedYear
        AddHandler cmbIndexes.SelectedIndexChanged, AddressOf Me.ChangedYear
        AddHandler cmbCodAtt.SelectedIndexChanged, AddressOf Me.ChangedCodAtt
        AddHandler cmbCustomer.SelectedIndexChanged, AddressOf Me.ChangedCustomer
        AddHandler cmbTipoDoc.SelectedIndexChanged, AddressOf Me.ChangedDocType
        AddHandler cmbInvoiceNo.SelectedIndexChanged, AddressOf Me.ChangedInvoice

        AddHandler txtPreview.Resize, AddressOf Me.PreviewResized

        AddHandler radioAll.CheckedChanged, AddressOf Me.FilterRowsChanged
        AddHandler radioAt.CheckedChanged, AddressOf Me.FilterRowsChanged

        For Each chk In GetCheckControls()
            AddHandler chk.Changed, AddressOf Me.CheckedControlChanged
        Next

        _eventsAdded = True
    End Sub

    ''' <summary>
    ''' Must detach exactly the set AddHandlers attaches, with the same AddressOf targets, so the
    ''' next AddHandlers does not stack a second copy.
    ''' </summary>
    Private Sub RemoveHandlers()
        If Not _eventsAdded Then
            Return
        End If

        RemoveHandler cmbFirms.SelectedIndexChanged, AddressOf Me.ChangedFirm
        RemoveHandler cmbYear.SelectedIndexChanged, AddressOf Me.ChangedYear
        RemoveHandler cmbIndexes.SelectedIndexChanged, AddressOf Me.ChangedYear
        RemoveHandler cmbCodAtt.SelectedIndexChanged, AddressOf Me.ChangedCodAtt
        RemoveHandler cmbCustomer.SelectedIndexChanged, AddressOf Me.ChangedCustomer
        RemoveHandler cmbTipoDoc.SelectedIndexChanged, AddressOf Me.ChangedDocType
        RemoveHandler cmbInvoiceNo.SelectedIndexChanged, AddressOf Me.ChangedInvoice

        RemoveHandler txtPreview.Resize, AddressOf Me.PreviewResized

        RemoveHandler radioAll.CheckedChanged, AddressOf Me.FilterRowsChanged
        RemoveHandler radioAt.CheckedChanged, AddressOf Me.FilterRowsChanged

        For Each chk In GetCheckControls()
            RemoveHandler chk.Changed, AddressOf Me.CheckedControlChanged
        Next

        _eventsAdded = False
    End Sub

    ''' <summary>
    ''' Handles edits in the checked controls. A payment edit reformats the amount, a recipient code
    ''' edit re-chooses split payment, and an emitter or transmitter edit saves to prefs and
    ''' refreshes the path label, whose file name uses the VAT id and the progressive number.
    ''' </summary>
    Private Sub CheckedControlChanged(sender As Object, e As System.EventArgs)
        Dim amount As Double

        ' The tab check limits this to edits made while the payment page is visible. The round
        ' trip through StringToCurrency and CurrencyToString normalises what was typed, and
        ' ForceTab keeps the page shown.
        If (sender Is PagamentoControl1) AndAlso (TabControl1.SelectedTab Is SearchPage(PagamentoControl1)) Then
            amount = FEBuilder.StringToCurrency(PagamentoControl1.txtImportoPagamento.Text)
            PagamentoControl1.txtImportoPagamento.Text = FEBuilder.CurrencyToString(amount)
            ForceTab(PagamentoControl1)
        End If

        If (sender Is CodiceDestinatarioControl1) AndAlso (TabControl1.SelectedTab Is SearchPage(CodiceDestinatarioControl1)) Then
            SetPaymentAfterCodiceDestinatario()
        End If

        If (sender Is TrasmissionControl1) OrElse (sender Is AnagraficaControl1) Then
            ReadAllControls()
            SetTargetPath()
        End If
    End Sub

    Private Sub FilterRowsChanged(sender As Object, e As System.EventArgs)
        SetInvoicePreview()
    End Sub

    Private Sub PreviewResized(sender As Object, e As System.EventArgs)
        SetInvoicePreview()
    End Sub

    ''' <summary>
    ''' Estimates how many characters fit across txtPreview: width minus 16, divided by the font
    ''' size in points, times 1.17; e.g. width 416 at 10 pt gives 400 / 10 * 1.17 = 46.8, truncated
    ''' to 46.
    ''' </summary>
    Private Function GetNChars() As Integer
        Dim value As Integer

        value = CType(Math.Truncate((txtPreview.Width - 16) / txtPreview.Font.SizeInPoints * 1.17), Integer)

        Return value
    End Function

    Private Sub ChangedFirm(sender As Object, e As System.EventArgs)
        RemoveHandlers()
        ' Runs while _manager.CurrentFirm is still the old firm, so ReadAllControls saves the
        ' values shown on screen under the previous firm before the switch.
        AssertAllControlToDisk()

        Dim firm As String

        firm = DirectCast(cmbFirms.SelectedItem, String)
        If (firm IsNot Nothing) AndAlso (_manager.FirmKeys.Contains(firm)) Then
            _prefs.CurrentFirmKey = firm
            _manager.CurrentFirm = firm
            ' Refills every combo and control for the new firm while handlers are detached, so the
            ' refill does not re-enter this handler.
            SetControls()
        End If

        AddHandlers()
    End Sub

    ''' <summary>
    ''' Serves both the year and the index combo. The index is applied before the year is checked,
    ''' and a year the manager lists triggers a refill of the lists below it.
    ''' </summary>
    Private Sub ChangedYear(sender As Object, e As System.EventArgs)
        RemoveHandlers()

        Dim year As Integer

        year = DirectCast(cmbYear.SelectedItem, Integer)

        _manager.CurrentIndex = DirectCast(cmbIndexes.SelectedItem, String)
        If (year <> Nothing) AndAlso (_manager.Years.Contains(year)) Then
            _manager.CurrentYear = year

            SetIndexes()
            SetCodAtts()
            SetCustomers()
            SetDocTypes()
            SetInvoices()
            ChangedInvoice()
        End If

        AddHandlers()
    End Sub

    ''' <summary>
    ''' A listed code updates the manager and refills customers, types and invoices. With no
    ''' selection, the manager gets -1 and only customers are refilled.
    ''' </summary>
    Private Sub ChangedCodAtt(sender As Object, e As System.EventArgs)
        RemoveHandlers()

        If (cmbCodAtt.SelectedItem IsNot Nothing) Then
            Dim codAtt As Integer

            codAtt = DirectCast(cmbCodAtt.SelectedItem, Integer)

            If _manager.CodAtts.Contains(codAtt) Then
                _manager.CurrentCodAtt = codAtt
                SetCustomers()
                SetDocTypes()
                SetInvoices()
                ChangedInvoice()
            End If
        Else
            _manager.CurrentCodAtt = -1

            SetCustomers()
        End If

        AddHandlers()
    End Sub

    ''' <summary>
    ''' Refills document types and invoices with handlers still attached, so selections made during
    ''' the refill raise ChangedDocType and ChangedInvoice in turn.
    ''' </summary>
    Private Sub ChangedCustomer(sender As Object, e As System.EventArgs)
        Dim customer As CustomerItem

        customer = DirectCast(cmbCustomer.SelectedItem, CustomerItem)

        If (customer IsNot Nothing) Then
            SetDocTypes()
            SetInvoices()
        End If
    End Sub

    Private Sub ChangedDocType(sender As Object, e As System.EventArgs)
        SetInvoices()

        ChangedInvoice()
    End Sub

    ''' <summary>
    ''' Event adapter for cmbInvoiceNo that forwards to the parameterless refresh.
    ''' </summary>
    Private Sub ChangedInvoice(sender As Object, e As System.EventArgs)
        ChangedInvoice()
    End Sub

    ''' <summary>
    ''' Central refresh after the selected invoice changes. ResetInvoiceExtData runs first, so that
    ''' the Set methods after it can fill in the new invoice's amounts, date and recipient code.
    ''' </summary>
    Private Sub ChangedInvoice()
        Dim sel As Boolean

        sel = Not (cmbInvoiceNo.SelectedItem Is Nothing)

        ResetInvoiceExtData()

        SetInvoicePreview()
        SetInvoiceTotalAmount()
        SetInvoiceDate()
        SetInvoiceDestinatario()
        SetTargetPath()

        btnExport.Enabled = sel
        btnPreview.Enabled = sel

        ' Do not allow path change if initial path not selected
        btnChoosePath.Enabled = (Me.FirmPrefs IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Picks a folder through a save-file dialog: a placeholder "file.xml" in the current folder is
    ''' offered, and only the parent folder of the chosen file is stored, followed by a label
    ''' refresh.
    ''' </summary>
    Private Sub btnChoosePath_Click(sender As System.Object, e As System.EventArgs) Handles btnChoosePath.Click
        Dim currentPath As String
        Dim message As String
        Dim path As String = Nothing

        currentPath = Me.FirmPrefs.OutputPath
        If Not (currentPath.EndsWith("\")) Then
            currentPath += "\"
        End If
        currentPath += "file.xml"

        message = currentPath

        If ObraNor.Dialog.SaveFile("Scegli la cartella di destinazione", currentPath, _
                                       "File XML|*.xml",
                                       ObraNor.Dialog.STATUS.OK, message) Then
            path = ObraNor.Path.GetParent(message)
            Me.FirmPrefs.OutputPath = path

            SetTargetPath()
        End If
    End Sub

    ''' <summary>
    ''' Export flow: check stops (abort) and alerts (ask), save prefs, check the selections and the
    ''' target folder, warn about an existing or locked file, write the XML, advance the progressive
    ''' number, sign if requested, then show one message box with the outcome.
    ''' </summary>
    Private Sub btnExport_Click(sender As System.Object, e As System.EventArgs) Handles btnExport.Click
        Dim codAtt As Integer
        Dim tipoDoc As String
        Dim invoiceID As Integer
        Dim errMsg As String = Nothing
        Dim stream As FileStream = Nothing
        Dim path As String
        Dim useDigitalSigning As Boolean
        Dim outError As Boolean = False

        errMsg = ""

        If Not CheckStops() Then
            MsgBox("E' necessario sistemare alcune impostazioni di esportazione senza le quali non si può continuare.", _
                   MsgBoxStyle.Critical, "Sistemare impostazioni")
            Exit Sub
        ElseIf Not CheckControls() Then
            If MsgBox("E' necessario controllare alcune impostazioni non conformi. Vuoi procedere lo stesso?", _
                      MsgBoxStyle.Question Or MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel, _
                      "Impostazioni non conformi") <> MsgBoxResult.Ok Then
                Exit Sub
            End If
        End If

        ' Saved before exporting, so FirmPrefs and the file name reflect exactly what is on
        ' screen.
        AssertAllControlToDisk()

        useDigitalSigning = chkDigitalSigning.Checked

        If cmbCodAtt.SelectedItem Is Nothing Then
            MsgBox("E' necessario specificare un codice attività.", _
                   MsgBoxStyle.Exclamation)

            Return
        End If

        If cmbTipoDoc.SelectedItem Is Nothing Then
            MsgBox("E' necessario specificare un tipo documento.", _
           MsgBoxStyle.Exclamation)

            Return
        End If

        If cmbInvoiceNo.SelectedItem Is Nothing Then
            MsgBox("E' necessario selezionare una fattura.", _
                   MsgBoxStyle.Exclamation)

            Return
        End If

        codAtt = CType(cmbCodAtt.SelectedItem, Integer)
        tipoDoc = cmbTipoDoc.SelectedItem
        invoiceID = DirectCast(cmbInvoiceNo.SelectedItem, InvoiceIDItem).ID

        If invoiceID = 0 Then
            errMsg = "Nessuna fattura selezionata"
            outError = True
        End If

        SetTargetPath()
        ' The file name depends on the progressive number as it was saved just above.
        path = GetOutputPath()

        ' GetParent on the full path gives the folder whose existence is checked.
        If Not ObraNor.Path.IsDirectory(ObraNor.Path.GetParent(path)) Then
            MsgBox("La cartella di destinazione " + ObraNor.Path.GetParent(path) + " non è raggiungibile. Impostare un'altra cartella.",
                   MsgBoxStyle.Critical, "Errore")
            Return
        End If

        If ObraNor.Path.IsFile(path) Then
            Dim mb As MsgBoxResult = MsgBox("Il file """ + path + """ è già esistente. Proseguire comunque?",
                                            MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.Critical,
                                            "Attenzione")
            If mb = MsgBoxResult.No Then
                Exit Sub
            End If


            ' Probes the existing file before the real write. The real write then truncates it
            ' with FileMode.Create. A file that another program holds cannot be opened at all.
            Dim tempStream As FileStream = Nothing
            Try
                tempStream = New FileStream(path, System.IO.FileMode.OpenOrCreate)
            Catch ex As IOException
            End Try
            If tempStream Is Nothing OrElse Not tempStream.CanWrite Then
                mb = MsgBox("Il file """ + path + """ sembra essere in uso. Proseguire comunque?",
                            MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.Critical,
                            "Attenzione")
                tempStream?.Dispose()

                If mb = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
            tempStream?.Dispose()
        End If

        If Not outError Then
            Try
                ' FileMode.Create truncates any existing file. IncreaseProgressivo runs once
                ' DoExport returns, whatever its result; an exception while opening the stream or
                ' inside DoExport skips it.
                stream = New FileStream(path, System.IO.FileMode.Create)
                If DoExport(stream, errMsg) Then
                    errMsg = "Fattura salvata in formato XML in " + path + "."
                    outError = False
                Else
                    outError = True
                End If
                Me.FirmPrefs.IncreaseProgressivo()
            Catch ex As Exception
                errMsg = "E' occorso un errore durante la produzione del file: " + vbCrLf + ex.Message
                outError = True
            Finally
                If Not (stream Is Nothing) Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try
        End If

        If Not outError Then
            ' Signing runs only after a successful write and reads the file at path. DoSign puts
            ' its own message into errMsg, and that message is shown as information.
            If useDigitalSigning Then
                Try
                    If useDigitalSigning Then
                        DoSign(path, errMsg)
                    End If
                Catch ex As Exception
                    errMsg = "Errore durante la generazione della fattura elettronica"
                    outError = True
                End Try
            End If
        End If


        If outError Then
            MsgBox(errMsg, MsgBoxStyle.Critical)
        Else
            MsgBox(errMsg, MsgBoxStyle.Information)
        End If

        ' Shows the progressive number, which may have just advanced, so the next export gets a
        ' new file name.
        TrasmissionControl1.DatiTrasmissione = Me.FirmPrefs.ProgressivoUnivoco
    End Sub

    ''' <summary>
    ''' Writes the XML for the selected invoice and the control values to stream, which the caller
    ''' owns and closes. Returns False with no message when a selection is missing, and sets
    ''' errorStr when attachments can't be read or building throws.
    ''' </summary>
    Private Function DoExport(stream As Stream, ByRef errorStr As String) As Boolean
        If Me.cmbCodAtt.SelectedItem Is Nothing Then
            Return False
        End If

        If Me.cmbTipoDoc.SelectedItem Is Nothing Then
            Return False
        End If

        If Me.cmbInvoiceNo.SelectedItem Is Nothing Then
            Return False
        End If

        Dim codAtt As Integer = Me.cmbCodAtt.SelectedItem
        Dim tipoDoc As String = Me.cmbTipoDoc.SelectedItem
        Dim invoiceID As Integer = DirectCast(Me.cmbInvoiceNo.SelectedItem, InvoiceIDItem).ID
        Dim err As Boolean
        Dim atChar As Boolean = radioAt.Checked

        Dim outError As Boolean

        ' GetInvoiceIDs re-reads the same selections and also requires a non-empty type and a
        ' non-zero invoice number.
        If Not GetInvoiceIDs(codAtt, tipoDoc, invoiceID) Then
            Return False
        End If

        Dim feb As FEBuilder


        Try
            feb = New FEBuilder

            feb.DatiRitenuta = RitenutaControl1.Dati
            feb.DatiBollo = BolloControl1.Dati
            feb.DatiContratto = New DatiContratto(cigContrattoControl.Dati)
            feb.DatiOrdineAcquisto = New DatiOrdineAcquisto(cigOrdineAcquistoControl.Dati)
            feb.CodiceDestinatario = CodiceDestinatarioControl1.Dati
            feb.DatiPagamento = PagamentoControl1.Dati

            feb.VATGroups = MapVATControl1.VATGroups

            ' Reading attachments can throw when files are missing or in use; that case gets its
            ' own message. Here err True means the read succeeded.
            Try
                feb.Allegati = AttachmentControl1.Allegati
                err = True
            Catch ex As Exception
                err = False
            End Try
            If Not err Then
                errorStr = "Non si riesce a recuperare il contenuto dei file allegati: controllare che siano ancora disponibili e non siano in uso da altre applicazioni."
                Return False
            End If

            feb.NumProgressivoInvio = TrasmissionControl1.DatiTrasmissione

            Dim cp As CedentePrestatore

            cp = New CedentePrestatore
            cp.DatiAnagrafici = AnagraficaControl1.DatiAna
            cp.Sede = AnagraficaControl1.DatiSede
            feb.CedentePrestatore = cp

            ' When IsSame is set, the transmitter is the same CedentePrestatore object as the
            ' emitter.
            If TrasmissionControl1.IsSame Then
                feb.Trasmittente = cp
            Else
                cp = New CedentePrestatore

                cp.DatiAnagrafici = TrasmissionControl1.DatiAna
                cp.Sede = TrasmissionControl1.DatiSede
                feb.Trasmittente = cp
            End If

            ' Fill reads the invoice from the manager, with the same atChar row filter the text
            ' preview uses.
            feb.Fill(Me._manager, codAtt, tipoDoc, invoiceID, atChar)

            feb.Save(stream)

            outError = False
        Catch ex As Exception
            errorStr = "E' occorso un errore durante la produzione del file: " + vbCrLf + ex.Message
            outError = True
        Finally

        End Try

        Return Not outError
    End Function

    ''' <summary>
    ''' Signs file with the certificate at GetCertificatePath into a separate output file: file plus
    ''' ".p7m" for CAdES (e.g. "a.xml" gives "a.xml.p7m"), or the path returned by
    ''' GetExtensionRemovedPath plus "_signed.xml" for XAdES. Returns False only when an exception
    ''' is caught.
    ''' </summary>
    Private Function DoSign(ByVal file As String, ByRef errorStr As String) As Boolean
        Dim outError As Boolean

        Try
            Select Case DEFAULT_SIGNING_METHOD

                Case DigitalSigningCodes.CAdES_BES

                    Dim fileP7M As String

                    fileP7M = file + ".p7m"

                    If DigitalSigning.SignCADES(file, GetCertificatePath, _
                                                fileP7M) Then
                        errorStr = "File firmato digitalmente"
                    Else
                        errorStr = "Problema nella generazione della firma digitale: " + errorStr
                    End If

                Case DigitalSigningCodes.XAdES_BES
                    Dim outFile As String
                    outFile = ObraNor.Path.GetExtensionRemovedPath(file) + "_signed.xml"

                    If DigitalSigning.SignXADES(file,
                                                GetCertificatePath,
                                                outFile) Then
                        errorStr = "File firmato digitalmente"
                    Else
                        errorStr = "Problema nella generazione della firma digitale"
                    End If

            End Select
        Catch ex As Exception
            errorStr = "Errore durante la generazione della fattura elettronica"
            outError = True
        End Try

        Return Not outError
    End Function

    Private Sub btnPreview_Click(sender As System.Object, e As System.EventArgs) Handles btnPreview.Click
        PreviewHTML()
    End Sub

    ''' <summary>
    ''' Runs the same steps as PreviewHTML: export to memory, rewind, transform with the embedded
    ''' XSL sheet, show the result and dispose all three streams. A failed export shows no message
    ''' here.
    ''' </summary>
    Private Sub TransformWithFile()
        Dim errStr As String = Nothing
        Dim streamXSL As System.IO.Stream
        Dim memStream As System.IO.Stream
        Dim htmlStream As System.IO.Stream = Nothing

        streamXSL = GetResourceStream(Me.GetType, XSL_TRANSFORM_RESOURCE)
        streamXSL.Seek(0, SeekOrigin.Begin)

        memStream = New MemoryStream()

        If DoExport(memStream, errStr) Then
            memStream.Seek(0, SeekOrigin.Begin)

            htmlStream = New MemoryStream
            If XSLTTransform.Make(memStream, streamXSL, htmlStream) Then
                htmlStream.Seek(0, SeekOrigin.Begin)

                HTMLPreviewWindow.HandleDialog(Me, _prefs, htmlStream)
            End If
        End If

        If Not (streamXSL Is Nothing) Then
            streamXSL.Close()
            streamXSL.Dispose()
        End If

        If Not (memStream Is Nothing) Then
            memStream.Close()
            memStream.Dispose()
        End If

        If Not (htmlStream Is Nothing) Then
            htmlStream.Close()
            htmlStream.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Preview for btnPreview: exports to memory with the current control values, without touching
    ''' the output file or the progressive number, transforms the XML to HTML and shows it. A failed
    ''' export shows errStr instead.
    ''' </summary>
    Private Sub PreviewHTML()
        Dim errStr As String = Nothing
        Dim streamXSL As System.IO.Stream
        Dim memStream As System.IO.Stream
        Dim htmlStream As System.IO.Stream = Nothing

        streamXSL = GetResourceStream(Me.GetType, XSL_TRANSFORM_RESOURCE)
        streamXSL.Seek(0, SeekOrigin.Begin)

        memStream = New MemoryStream()

        If DoExport(memStream, errStr) Then
            ' Writing leaves the stream at its end, so it is rewound before the transform reads
            ' it.
            memStream.Seek(0, SeekOrigin.Begin)

            htmlStream = New MemoryStream
            If XSLTTransform.Make(memStream, streamXSL, htmlStream) Then
                htmlStream.Seek(0, SeekOrigin.Begin)

                HTMLPreviewWindow.HandleDialog(Me, _prefs, htmlStream)
            End If
        Else
            MsgBox(errStr, MsgBoxStyle.Critical)
        End If


        If Not (htmlStream Is Nothing) Then
            htmlStream.Close()
            htmlStream.Dispose()
        End If

        If Not (memStream Is Nothing) Then
            memStream.Close()
            memStream.Dispose()
        End If

        If Not (streamXSL Is Nothing) Then
            streamXSL.Close()
            streamXSL.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Looks up the resource scoped to the type's namespace first, then with an explicit "DorveRen."
    ''' prefix. Returns Nothing if neither name exists.
    ''' </summary>
    Public Shared Function GetResourceStream(type As Type, resName As String) As Stream
        Dim stream As Stream = Nothing

        Try
            ' This overload scopes the name by the type's namespace. Exceptions are discarded so
            ' the prefixed lookup still runs.
            stream = type.Module.Assembly.GetManifestResourceStream(type, resName)
        Catch ex As Exception
        End Try
        If (stream Is Nothing) Then
            stream = type.Module.Assembly.GetManifestResourceStream(type, "DorveRen." + resName)
        End If

        Return stream
    End Function

    ''' <summary>
    ''' Stops are blocking problems: the first control that reports one is brought into view, and
    ''' export is refused.
    ''' </summary>
    Private Function CheckStops() As Boolean
        For Each chk In GetCheckControls()
            If chk.HasStops Then
                ForceTab(chk)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Alerts are warnings: the first control that reports one is shown, and the caller asks
    ''' whether to go on anyway.
    ''' </summary>
    Private Function CheckControls() As Boolean
        For Each chk In GetCheckControls()
            If chk.HasAlerts Then
                ForceTab(chk)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fixed order of the checked controls: CheckStops and CheckControls report the first hit in
    ''' this order, and the handler wiring uses the same list.
    ''' </summary>
    Private Function GetCheckControls() As CheckedControl()
        Dim list As New List(Of CheckedControl)

        list.Add(AnagraficaControl1)
        list.Add(TrasmissionControl1)
        list.Add(BolloControl1)
        list.Add(RitenutaControl1)
        list.Add(cigContrattoControl)
        list.Add(cigOrdineAcquistoControl)
        list.Add(CodiceDestinatarioControl1)
        list.Add(MapVATControl1)
        list.Add(PagamentoControl1)

        Return list.ToArray
    End Function

    ''' <summary>
    ''' Copies every checked control into the current firm's prefs. With no firm, a blank FirmPrefs
    ''' is filled and then dropped. The transmitter data is written only when it differs from the
    ''' emitter.
    ''' </summary>
    Private Sub ReadAllControls()
        Dim curFirmPrefs As FirmPrefs

        curFirmPrefs = Me.FirmPrefs
        If curFirmPrefs Is Nothing Then
            curFirmPrefs = New FirmPrefs
        End If

        curFirmPrefs.Emitter.DatiAnagrafici = AnagraficaControl1.DatiAna
        curFirmPrefs.Emitter.Sede = AnagraficaControl1.DatiSede

        curFirmPrefs.TrasmitterIsSame = TrasmissionControl1.IsSame
        If Not curFirmPrefs.TrasmitterIsSame Then
            curFirmPrefs.Trasmitter.DatiAnagrafici = TrasmissionControl1.DatiAna
            curFirmPrefs.Trasmitter.Sede = TrasmissionControl1.DatiSede
        End If

        curFirmPrefs.ProgressivoUnivoco = TrasmissionControl1.DatiTrasmissione

        curFirmPrefs.Bollo = BolloControl1.Dati
        curFirmPrefs.Ritenuta = RitenutaControl1.Dati
        curFirmPrefs.Contratto = New DatiContratto(cigContrattoControl.Dati)
        curFirmPrefs.OrdineAcquisto = New DatiOrdineAcquisto(cigOrdineAcquistoControl.Dati)

        curFirmPrefs.CodiceDestinatario = CodiceDestinatarioControl1.Dati
        curFirmPrefs.Pagamento = PagamentoControl1.Dati

        If _manager.CurrentFirm IsNot Nothing Then
            _prefs.Firm(_manager.CurrentFirm) = curFirmPrefs
        End If
    End Sub

    ''' <summary>
    ''' Switches to the page holding chk; if no page contains it, the current tab stays.
    ''' </summary>
    Private Sub ForceTab(chk As CheckedControl)
        Dim tab As TabPage

        tab = SearchPage(chk)

        If tab IsNot Nothing Then
            TabControl1.SelectedTab = tab
        End If
    End Sub

    ''' <summary>
    ''' Returns the first tab page whose control tree contains ctrl, or Nothing.
    ''' </summary>
    Private Function SearchPage(ctrl As Control) As TabPage
        For Each tab As TabPage In TabControl1.TabPages
            If SearchControl(ctrl, tab.Controls) Then
                Return tab
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search over collection and the children of each element, compared by reference.
    ''' </summary>
    Private Function SearchControl(ctrl As Control, collection As IList) As Boolean
        For Each elem As Control In collection
            If elem Is ctrl Then
                Return True
            Else
                If SearchControl(ctrl, elem.Controls) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Switching tabs saves the controls, focuses the new page's first control (which must be a
    ''' CheckedControl), and refreshes the transmitter when the transmitter page opens.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles TabControl1.SelectedIndexChanged

        AssertAllControlToDisk()
        DirectCast(TabControl1.SelectedTab.Controls(0), CheckedControl).SetFocus()

        If TabControl1.SelectedTab Is tabTrasmitter Then
            TrasmissionGotFocus()
        End If
    End Sub

    Private Sub TabControl1_TabIndexChanged(sender As Object, e As System.EventArgs) Handles TabControl1.TabIndexChanged
        AssertAllControlToDisk()
    End Sub

    ''' <summary>
    ''' When the transmitter equals the emitter, it copies the emitter data that
    ''' AssertAllControlToDisk has just saved, so edits made on the emitter page appear on the
    ''' transmitter page.
    ''' </summary>
    Private Sub TrasmissionGotFocus()
        Dim curFirmPrefs As FirmPrefs

        If _manager.CurrentFirm Is Nothing Then
            Return
        End If

        curFirmPrefs = _prefs.Firm(_manager.CurrentFirm)
        If curFirmPrefs Is Nothing Then
            Return
        End If

        If curFirmPrefs.TrasmitterIsSame Then
            TrasmissionControl1.DatiAna = curFirmPrefs.Emitter.DatiAnagrafici
            TrasmissionControl1.DatiSede = curFirmPrefs.Emitter.Sede
        End If
    End Sub

#End Region


End Class
