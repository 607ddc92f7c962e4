''' <summary>
''' Edits the payment block of an invoice as a whole through Dati: payment method, split-payment
''' mode, rounding, amount, bank details, reference date, term in days and due date. The invoice
''' total and VAT amount come in through ImportoFattura and ImportoTotaleIVA. Each change to either
''' of them, to the rounding or to either combo runs CheckControls. CheckControls recomputes the
''' payment amount through ForceImportoPagamento and flags each field. The reference date, day count
''' and due date keep each other in step through their change handlers, and both combos are filled
''' in the constructor so that selection by code can find items.
''' </summary>
Public Class PagamentoControl
    '-------------------------------------------------------------------------------------------------------------------------------
    ' COSTRUTTORE
    '-------------------------------------------------------------------------------------------------------------------------------
    Public Sub New()
        InitializeComponent()
        ' The combos are filled before AddHandlers runs and before any Dati assignment, since
        ' SetSelectedSplitPayment and SetSelectedPagamento search these items and fall back to
        ' Items(0).
        Call FillSplitPayment() ' Precarica dati split payment
        Call FillModalitaPagamento() ' Precarica le modalità di pagamento
        Call AddHandlers() ' aggiungi handlers
    End Sub
    '
    '--------------------------------------------------------------------------------------------------------------------------------
    ' interfaccia verso l'esterno
    '--------------------------------------------------------------------------------------------------------------------------------
    Public Property ImportoFattura() As Double
        Get
            ' The value is parsed back from the displayed text rather than taken from
            ' _importoTotale, so it reflects whatever text the box holds.
            Return FEBuilder.StringToCurrency(txtTotalAmount.Text.Trim)
        End Get
        Set(ByVal value As Double)
            _importoTotale = value
            txtTotalAmount.Text = FEBuilder.CurrencyToString(value)
            ' Rerunning the checks recomputes txtImportoPagamento from the new total, so the
            ' payment amount follows every total change.
            CheckControls()
        End Set
    End Property
    '
    ' gestisce l'importo iva (precisamente imponibile) per la gestione dell'importo del pagamento in seguito a spit payment
    Public Property ImportoTotaleIVA() As Double
        Get
            Return _importoTotaleIVA
        End Get
        Set(ByVal value As Double)
            _importoTotaleIVA = value
            ' Refreshes the checks so split payments subtract the new VAT amount.
            CheckControls()
        End Set
    End Property
    '
    ' dati in ingresso e in uscita
    Public Property Dati() As DatiPagamentoExt
        Get
            ' A new object is built on each read, and CondizioniPagamento is always written as
            ' "TP02" whatever the user chose.
            Dim DatiP As New DatiPagamentoExt
            DatiP.Arrotondamento = FEBuilder.StringToCurrency(txtRounding.Text.Trim)
            ' Both combos need a selection here, because SelectedItem is cast and its Code read
            ' directly; the Dati setter always selects an item in each.
            DatiP.SplitPayment = DirectCast(cmbSplitPayment.SelectedItem, SplitPaymentItem).Code
            DatiP.CondizioniPagamento = "TP02"
            DatiP.DettaglioPagamento = New DettaglioPagamento
            DatiP.DettaglioPagamento.ModalitaPagamento = DirectCast(cmbModalitaPagamento.SelectedItem, ModalitaPagamentoItem).Code
            ' The amount is copied as trimmed text, while the rounding above is parsed through
            ' FEBuilder.StringToCurrency.
            DatiP.DettaglioPagamento.ImportoPagamento = txtImportoPagamento.Text.Trim
            DatiP.DettaglioPagamento.IstitutoFinanziario = txtIstitutoFinanziario.Text.Trim
            DatiP.DettaglioPagamento.IBAN = txtIBAN.Text.Trim
            DatiP.DettaglioPagamento.DataRiferimentoTerminiPagamento = FEBuilder.DateToString(dtpRiferimento.Value)
            DatiP.DettaglioPagamento.GiorniTerminiPagamento = txtGiorni.Text.Trim
            DatiP.DettaglioPagamento.DataScadenzaPagamento = FEBuilder.DateToString(dtpScadenza.Value)
            DatiP.ShowReferenceDate = chkShowRefDate.Checked
            DatiP.ShowNumDays = chkShowDays.Checked
            DatiP.ShowPaymentDate = chkShowPaymentDate.Checked
            Return DatiP
        End Get
        Set(ByVal value As DatiPagamentoExt)

            ' A null value and a value with a null DettaglioPagamento both take the defaults
            ' branch, so the rounding and split code of such an object are not loaded.
            If (Not value Is Nothing) AndAlso (Not value.DettaglioPagamento Is Nothing) Then
                txtRounding.Text = FEBuilder.CurrencyToString(value.Arrotondamento)
                SetSelectedSplitPayment(value.SplitPayment)
                SetSelectedPagamento(value.DettaglioPagamento.ModalitaPagamento)
                txtImportoPagamento.Text = value.DettaglioPagamento.ImportoPagamento
                txtIstitutoFinanziario.Text = value.DettaglioPagamento.IstitutoFinanziario
                txtIBAN.Text = value.DettaglioPagamento.IBAN
                ' The reference date is set before the days, so ForceGiorni, fired by the
                ' txtGiorni change, counts from the loaded reference. The due date is set last so
                ' the stored due date wins. If that changes dtpScadenza, its handler rewrites
                ' txtGiorni with the day difference when it is positive.
                SetDate(dtpRiferimento, value.DettaglioPagamento.DataRiferimentoTerminiPagamento)
                txtGiorni.Text = value.DettaglioPagamento.GiorniTerminiPagamento
                SetDate(dtpScadenza, value.DettaglioPagamento.DataScadenzaPagamento)
                chkShowRefDate.Checked = value.ShowReferenceDate
                chkShowDays.Checked = value.ShowNumDays
                chkShowPaymentDate.Checked = value.ShowPaymentDate
            Else
                ' The defaults select "N" and the bonifico code, so CheckControls flags the empty
                ' IBAN and institute fields as not valid.
                txtRounding.Text = "0"
                SetSelectedSplitPayment("N")
                SetSelectedPagamento(DEFAULT_MODALITA_PAGAMENTO)
                txtImportoPagamento.Text = ""
                txtIstitutoFinanziario.Text = ""
                txtIBAN.Text = ""
                dtpRiferimento.Value = Date.Today
                txtGiorni.Text = "30"
                ' The due date is set explicitly to today plus 30 days, matching the "30" just
                ' written to txtGiorni.
                dtpScadenza.Value = DateAdd(DateInterval.Day, 30, dtpRiferimento.Value)
                chkShowRefDate.Checked = True
                chkShowDays.Checked = True
                chkShowPaymentDate.Checked = True
            End If
        End Set
    End Property
    '
    ' forza l'importo del pagamento in base allo split payment
    Private Sub ForceImportoPagamento()
        ' Both values are parsed from the text boxes, so the result follows what is typed in the
        ' rounding field as well as the total set through ImportoFattura.
        Dim ImportoTot As Double = FEBuilder.StringToCurrency(txtTotalAmount.Text)
        Dim Arrotondamento As Double = FEBuilder.StringToCurrency(txtRounding.Text)
        Dim selectedItem As SplitPaymentItem = DirectCast(cmbSplitPayment.SelectedItem, SplitPaymentItem)
        Dim SplitCode As String
        Dim importoPagamento As Double
        ' With no selection, for example before Dati is first set, the mode is treated as "I" and
        ' no VAT is subtracted.
        If Not selectedItem Is Nothing Then
            SplitCode = selectedItem.Code
        Else
            ' default
            SplitCode = "I" ' immediata
        End If
        Select Case SplitCode
            Case "S" ' scissione pagamenti
                ' Split payment takes the VAT amount off the total. For example, total
                ' 122.00, rounding 0.00 and VAT 22.00 give 100.00 for "S", and 122.00 for
                ' "D", "I" or "N".
                importoPagamento = ImportoTot + Arrotondamento - _importoTotaleIVA
            ' For example, a total of 100.00 with rounding 0.01 gives a payment of 100.01.
            Case Else ' immeadiata, differita o non specificato
                importoPagamento = ImportoTot + Arrotondamento
        End Select
        ' This overwrites any amount typed by hand each time CheckControls runs.
        txtImportoPagamento.Text = FEBuilder.CurrencyToString(importoPagamento)
    End Sub
    '
    '-------------------------------------------------------------------------------------------------------------------------------
    ' GESTIONE DATA RIFERIMENTO E SCADENZA
    '-------------------------------------------------------------------------------------------------------------------------------
    Private Sub dtpRiferimento_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpRiferimento.ValueChanged
        Dim intGiorni As Integer
        Try
            ' Non-numeric, zero or negative day counts leave the due date unchanged. With 30 days,
            ' moving the reference date moves the due date to the new reference plus 30, so the
            ' term stays fixed.
            If (Integer.TryParse(txtGiorni.Text, intGiorni)) Then
                If (intGiorni > 0) Then
                    dtpScadenza.Value = DateAdd(DateInterval.Day, intGiorni, dtpRiferimento.Value)
                End If
            End If
        Catch ex As Exception
            ' per ora nulla
        End Try
    End Sub
    '
    Private Sub txtRounding_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRounding.TextChanged
        CheckControls()
    End Sub
    '
    Private Sub txtGiorni_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGiorni.TextChanged
        Try
            Dim intGiorni As Integer
            ' Text that does not parse is ignored, and ForceGiorni also ignores values of zero or
            ' less.
            If (Integer.TryParse(txtGiorni.Text, intGiorni)) Then
                ForceGiorni(intGiorni)
            End If
        Catch ex As Exception
            ' per ora nulla
        End Try
    End Sub
    '
    Private Sub dtpScadenza_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpScadenza.ValueChanged
        Try
            ' DateDiff returns a Long, which CInt narrows. A due date on or before the reference
            ' gives 0 or less and leaves txtGiorni as it is. The resulting txtGiorni change calls
            ' ForceGiorni, which computes the same due date, so the cycle ends because
            ' DateTimePicker raises ValueChanged only when the value changes.
            Dim Giorni As Integer = CInt(DateDiff(DateInterval.Day, dtpRiferimento.Value, dtpScadenza.Value))
            If Giorni > 0 Then
                txtGiorni.Text = Giorni.ToString
            End If
        Catch ex As Exception
            ' nulla
        End Try
    End Sub
    '
    '--------------------------------------------------------------------------------------------------------------------------------------
    Private Sub cmbSplitPayment_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSplitPayment.SelectedIndexChanged
        CheckControls()
    End Sub
    '
    Private Sub cmbModalitaPagamento_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbModalitaPagamento.SelectedIndexChanged
        CheckControls()
    End Sub
    '
    ' esegue i controlli su tutte le informazioni
    Protected Overrides Sub CheckControls()
        Dim GG As Integer = 0
        Dim isBonifico As Boolean = False
        Dim validata As Boolean = False
        Dim checked As Boolean = False
        ' The split flag is true for any selected code other than "N"; no selection counts as
        ' false.
        checked = (cmbSplitPayment.SelectedItem IsNot Nothing AndAlso (DirectCast(cmbSplitPayment.SelectedItem, SplitPaymentItem).Code <> "N"))
        CheckControl(lblSplitPayment, checked)
        CheckControl(cmbSplitPayment, checked)
        ' The payment amount is recomputed on every check, so split, rounding and total changes
        ' all reach txtImportoPagamento.
        ForceImportoPagamento()
        If cmbModalitaPagamento.SelectedItem IsNot Nothing Then
            ' Bonifico is recognised only by its code equalling DEFAULT_MODALITA_PAGAMENTO.
            isBonifico = (DirectCast(cmbModalitaPagamento.SelectedItem, ModalitaPagamentoItem).Code = DEFAULT_MODALITA_PAGAMENTO) 'bonifico
        End If
        ' An empty day field is accepted. "abc" fails to parse and leaves GG at 0, and "-5" gives
        ' -5, so both are flagged false.
        If txtGiorni.Text.Length > 0 Then
            Integer.TryParse(txtGiorni.Text, GG)
            CheckControl(txtGiorni, GG > 0)
        Else
            CheckControl(txtGiorni, True)
        End If
        If isBonifico Then ' bonifico
            ' For bonifico the IBAN is required and must pass CheckIban.ValidateIBAN.
            If txtIBAN.Text.Length > 0 Then
                validata = HasValidIban(txtIBAN.Text)
                CheckControl(txtIBAN, validata)
            Else
                CheckControl(txtIBAN, False)
            End If
            If txtIstitutoFinanziario.Text.Length > 0 Then
                ' The institute takes the IBAN's result, so a filled institute counts as valid
                ' only when the IBAN is valid; an empty IBAN leaves validata False.
                CheckControl(txtIstitutoFinanziario, validata)
            Else
                CheckControl(txtIstitutoFinanziario, False)
            End If
        Else
            ' For any other method, both bank fields are flagged valid only when they are empty.
            CheckControl(txtIstitutoFinanziario, txtIstitutoFinanziario.Text.Length = 0)
            CheckControl(txtIBAN, txtIBAN.Text.Length = 0)
        End If
    End Sub
    '
    Private Function HasValidIban(ByVal iban As String) As Boolean
        ' Delegates to CheckIban.ValidateIBAN; within this class it is called only from the
        ' bonifico branch of CheckControls.
        Return CheckIban.ValidateIBAN(iban)
    End Function
    '
    ' imposta il campo giorni al numero indicato calcolando la scadenza
    Public Sub ForceGiorni(ByVal numGg As Integer)
        Try
            ' Values of zero or less are ignored. txtGiorni is not written here, but the
            ' dtpScadenza change handler rewrites it from the date difference.
            If (numGg > 0) Then
                dtpScadenza.Value = DateAdd(DateInterval.Day, numGg, dtpRiferimento.Value)
            End If
        Catch ex As Exception
            ' per ora nulla
        End Try
    End Sub
    '
    '--------------------------------------------------------------------------------------------------------------------------------------
    ' METODI PRIVATI
    '--------------------------------------------------------------------------------------------------------------------------------------
    ' riempe la combo split payment
    Private Sub FillSplitPayment()
        With cmbSplitPayment
            .SuspendLayout()
            ' Clearing first means a repeated call does not duplicate entries. The insertion order
            ' makes "N" the Items(0) fallback of SetSelectedSplitPayment.
            .Items.Clear()
            Call AddSplitPaymentItem("N", "Non specificata")
            Call AddSplitPaymentItem("S", "Split Payment")
            Call AddSplitPaymentItem("D", "Differita")
            Call AddSplitPaymentItem("I", "Immediata")
            .ResumeLayout(True)
        End With
    End Sub
    '
    ' imposta la voce split payment in base al codice
    Public Sub SetSelectedSplitPayment(ByVal code As String)
        For Each item As SplitPaymentItem In cmbSplitPayment.Items
            ' Matching goes through the Equals(String) overload, which uses culture-aware,
            ' case-sensitive String.Compare, so "s" does not select "S". An unknown code or
            ' Nothing falls through to the first item.
            If item.Equals(code) Then
                cmbSplitPayment.SelectedItem = item
                Return
            End If
        Next
        cmbSplitPayment.SelectedItem = cmbSplitPayment.Items(0)
    End Sub
    '
    ' aggrega voce a split payment
    Private Sub AddSplitPaymentItem(ByVal code As String, ByVal text As String)
        cmbSplitPayment.Items.Add(New SplitPaymentItem(code, text))
    End Sub
    '
    ' riempie combo pagamento
    Private Sub FillModalitaPagamento()
        With cmbModalitaPagamento
            .SuspendLayout()
            .Items.Clear()
            ' MP01 is first, so it is the fallback when SetSelectedPagamento gets an unknown code.
            Call AddPagamentoItem("MP01", "contanti")
            Call AddPagamentoItem("MP02", "assegno")
            Call AddPagamentoItem("MP03", "assegno circolare")
            Call AddPagamentoItem("MP04", "contanti presso Tesoreria")
            ' The same field supplies the bonifico code here, in the Dati defaults and in the
            ' bonifico test of CheckControls.
            Call AddPagamentoItem(DEFAULT_MODALITA_PAGAMENTO, "bonifico")  ' MP05 = "bonifico"
            Call AddPagamentoItem("MP06", "vaglia cambiario")
            Call AddPagamentoItem("MP07", "bollettino bancario")
            Call AddPagamentoItem("MP08", "carta di credito")
            Call AddPagamentoItem("MP09", "RID")
            Call AddPagamentoItem("MP10", "RID utenze")
            Call AddPagamentoItem("MP11", "RID veloce")
            Call AddPagamentoItem("MP12", "RIBA")
            Call AddPagamentoItem("MP13", "MAV")
            Call AddPagamentoItem("MP14", "quietanza erario")
            Call AddPagamentoItem("MP15", "giroconto su conti di contabilità speciale")
            Call AddPagamentoItem("MP16", "domiciliazione bancaria")
            Call AddPagamentoItem("MP17", "domiciliazione postale")
            .ResumeLayout(True)
        End With
    End Sub
    '
    ' aggrega una voce a pagamenti
    Private Sub AddPagamentoItem(ByVal code As String, ByVal text As String)
        cmbModalitaPagamento.Items.Add(New ModalitaPagamentoItem(code, text))
    End Sub
    '
    ' imposta il pagamneto per codice
    Private Sub SetSelectedPagamento(ByVal code As String)
        For Each item As ModalitaPagamentoItem In cmbModalitaPagamento.Items
            ' The lookup matches codes through Equals(String), as in SetSelectedSplitPayment; an
            ' unknown code selects Items(0).
            If item.Equals(code) Then
                cmbModalitaPagamento.SelectedItem = item
                Return
            End If
        Next
        cmbModalitaPagamento.SelectedItem = cmbModalitaPagamento.Items(0)
    End Sub
    '
    '---------------------------------------------------------------------------------------------------------------------------------
    ' contenitore per tipo pagamento
    '---------------------------------------------------------------------------------------------------------------------------------
    Private Class SplitPaymentItem
        ''' <summary>
        ''' Pairs a split code with its display text; the combo shows Text through ToString, and
        ''' Dati exports Code.
        ''' </summary>
        Private _code As String
        Private _text As String
        ' costruttore
        Public Sub New(ByVal code As String, ByVal text As String)
            _code = code
            _text = text
        End Sub
        ' confronto
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Dispatching on the runtime type lets item.Equals("S") compare against Code. Nothing
            ' matches neither TypeOf test, so it and other types fall to the base equality.
            Select Case True
                Case TypeOf obj Is SplitPaymentItem
                    Return Equals(DirectCast(obj, SplitPaymentItem))
                Case TypeOf obj Is String
                    Return Equals(DirectCast(obj, String))
                Case Else
                    Return MyBase.Equals(obj)
            End Select
        End Function
        Public Overloads Function Equals(ByVal code As String) As Boolean
            ' String.Compare gives a nonzero result when code is Nothing and Code is not, so
            ' Nothing does not match.
            Return (String.Compare(code, Me.Code) = 0)
        End Function
        Public Overloads Function Equals(ByVal obj As SplitPaymentItem) As Boolean
            Return Equals(obj.Code)
        End Function
        ' proprieta
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Text() As String
            Get
                Return _text
            End Get
        End Property
        Public Overrides Function ToString() As String
            ' The combo displays what ToString returns, so the list shows Text and not the code.
            Return Text
        End Function
    End Class
    '----------------------------------------------------------------------------------------------------------------------------------
    Private Class ModalitaPagamentoItem
        ''' <summary>
        ''' Pairs a payment-method code such as "MP05" with its display text, with the same
        ''' comparison rules as SplitPaymentItem.
        ''' </summary>
        Private _code As String
        Private _text As String
        ' costruttore
        Public Sub New(ByVal code As String, ByVal text As String)
            _code = code
            _text = text
        End Sub
        ' confronto
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Select Case True
                Case TypeOf obj Is ModalitaPagamentoItem
                    Return Equals(DirectCast(obj, ModalitaPagamentoItem))
                Case TypeOf obj Is String
                    Return Equals(DirectCast(obj, String))
                Case Else
                    Return MyBase.Equals(obj)
            End Select
        End Function
        Public Overloads Function Equals(ByVal code As String) As Boolean
            Return (String.Compare(code, Me.Code) = 0)
        End Function
        Public Overloads Function Equals(ByVal obj As ModalitaPagamentoItem) As Boolean
            Return Equals(obj.Code)
        End Function
        ' proprieta
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Text() As String
            Get
                Return _text
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class
    '----------------------------------------------------------------------------------------------------------------------------------
    ' campi privati
    Private DEFAULT_MODALITA_PAGAMENTO As String = "MP05"
    Private _importoTotale As Double
    ''' <summary>
    ''' Subtracted from the payment amount only for split code "S"; it is 0 until ImportoTotaleIVA
    ''' is set.
    ''' </summary>
    Private _importoTotaleIVA As Double
End Class
