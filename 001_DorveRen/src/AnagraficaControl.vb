Public Class AnagraficaControl

    Inherits CheckedControl

    Private _showRF As Boolean = True
    Private _allowsFirm As Boolean = True


    Public Sub New()

        ' Questa chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        SetRfTexts()
        ' SetRfTexts must run before anything sets cmbRegFisc.SelectedIndex, because index 0
        ' exists only once the RF items are filled.
        AddHandlers()


    End Sub

    Public Property ShowRF() As Boolean
        Get
            ShowRF = _showRF
        End Get
        Set(ByVal Value As Boolean)
            ' The refresh runs only on a real change; AllowsFirm rechecks on every set.
            If _showRF <> Value Then
                _showRF = Value
                SetControls()
            End If
        End Set
    End Property

    Public Property DatiAna() As DatiAnagrafici
        Get

            Dim d As New DatiAnagrafici
            d.CodiceFiscale = txtFiscalCode.Text
            d.IdFiscaleIVA = New IdFiscaleIVA
            d.IdFiscaleIVA.IdCodice = txtPartitaIVA.Text
            d.IdFiscaleIVA.IdPaese = "IT"
            d.RegimeFiscale = cmbRegFisc.Text
            d.Anagrafica = New Anagrafica
            d.Anagrafica.Denominazione = txtRagSoc.Text
            ' Reading the property also refreshes the field markings, and every read returns a new
            ' object.
            CheckControls()
            Return d
        End Get
        Set(ByVal Value As DatiAnagrafici)
            If Value IsNot Nothing Then
                txtFiscalCode.Text = UCase(Value.CodiceFiscale)
                If Value.RegimeFiscale IsNot Nothing AndAlso Value.RegimeFiscale.Length > 0 Then
                    cmbRegFisc.SelectedItem = Value.RegimeFiscale
                Else
                    ' Index 0 is "RF01", the default when no regime is given.
                    cmbRegFisc.SelectedIndex = 0
                End If
            Else
                txtFiscalCode.Text = ""
                cmbRegFisc.SelectedIndex = 0
            End If
            If Value IsNot Nothing AndAlso Value.IdFiscaleIVA IsNot Nothing Then
                txtPartitaIVA.Text = Value.IdFiscaleIVA.IdCodice
            Else
                txtPartitaIVA.Text = ""
            End If

            If Value IsNot Nothing AndAlso Value.Anagrafica IsNot Nothing Then
                txtRagSoc.Text = Value.Anagrafica.Denominazione
            Else
                txtRagSoc.Text = ""
            End If
            CheckControls()
        End Set
    End Property

    Public Property DatiSede() As Sede

        Get
            Dim sede As New Sede
            sede.Indirizzo = txtAddress.Text
            sede.NumeroCivico = txtNumCiv.Text
            sede.Comune = txtTown.Text
            sede.Provincia = txtProv.Text
            sede.Nazione = "IT"
            sede.CAP = txtCAP.Text
            CheckControls()
            Return sede
        End Get
        Set(ByVal Value As Sede)
            If Value IsNot Nothing Then
                txtAddress.Text = Value.Indirizzo
                txtNumCiv.Text = Value.NumeroCivico
                txtTown.Text = Value.Comune
                txtProv.Text = Value.Provincia
                txtCAP.Text = Value.CAP
            Else
                txtAddress.Text = ""
                txtNumCiv.Text = ""
                txtTown.Text = ""
                txtProv.Text = ""
                txtCAP.Text = ""
            End If
            CheckControls()
        End Set
    End Property

    Public Property AllowsFirm() As Boolean
        Get
            AllowsFirm = _allowsFirm
        End Get
        Set(ByVal Value As Boolean)
            _allowsFirm = Value
            CheckControls()
        End Set
    End Property

    Private Sub SetControls()
        CheckControls()
    End Sub

    Private Sub ReadControls()
        CheckControls()
    End Sub


    Private Sub AnagraficaControl_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        CheckControls()
    End Sub

    Private Sub txtFiscalCode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFiscalCode.LostFocus
        ' The value is stored trimmed and upper-case, matching the upper-casing done by the
        ' DatiAna setter.
        txtFiscalCode.Text = Trim(txtFiscalCode.Text.ToUpper)
    End Sub


    Protected Overrides Sub CheckControls()
        If Enabled Then
            lblRegFisc.Visible = _showRF
            cmbRegFisc.Visible = _showRF
            CheckControl(txtRagSoc, Trim(txtRagSoc.Text).Length > 0)
            CheckControl(txtAddress, Trim(txtAddress.Text).Length > 0)
            CheckControl(txtTown, Trim(txtTown.Text).Length > 0)
            ' MaxLength is 2, so this requires exactly two characters of any kind.
            CheckControl(txtProv, Trim(txtProv.Text).Length >= 2)
            CheckControl(txtCAP, IsValidZIP())
            CheckControl(txtPartitaIVA, IsPartitaIVA(txtPartitaIVA.Text.Trim))
            Dim fiscalcode As String = Me.txtFiscalCode.Text.Trim

            If _allowsFirm Then
                ' When firms are allowed, an 11-digit VAT-style number is also accepted as the tax
                ' code.
                CheckControl(txtFiscalCode, IsCodiceFiscale(fiscalcode) OrElse IsPartitaIVA(fiscalcode))
            Else
                CheckControl(txtFiscalCode, IsCodiceFiscale(fiscalcode))
            End If
            If ShowRF Then
                ' The combo is valid only while an item is selected, and it is checked only while
                ' it is shown.
                Dim validCombo As Boolean = cmbRegFisc.SelectedItem IsNot Nothing
                CheckControl(lblRegFisc, validCombo)
                CheckControl(cmbRegFisc, validCombo)
            End If
        Else
            CheckControl(txtRagSoc, True)
            CheckControl(txtAddress, True)
            CheckControl(txtTown, True)
            CheckControl(txtProv, True)
            CheckControl(txtCAP, True)
            CheckControl(txtPartitaIVA, True)
            CheckControl(txtFiscalCode, True)
        End If
    End Sub


    Private Function IsValidZIP() As Boolean
        Dim pos As Int32
        Dim valid As Boolean = False

        ' With MaxLength 5 this means exactly five digits; an empty field is invalid.
        If txtCAP.Text.Length >= 5 Then
            valid = True
            For pos = 0 To txtCAP.Text.Length - 1
                If Not Char.IsDigit(txtCAP.Text, pos) Then
                    valid = False
                    Exit For
                End If
            Next
        End If

        Return valid
    End Function

    Private Sub SetRfTexts()
        ' The guard stops a second call from adding the RF01 to RF18 list twice.
        If cmbRegFisc.Items.Count = 0 Then
            cmbRegFisc.SuspendLayout()
            For I = 1 To 18
                Dim rfstr As String = "RF"
                ' Numbers below 10 are zero-padded, giving "RF01" rather than "RF1".
                If I < 10 Then
                    rfstr = rfstr & "0"
                End If
                rfstr = rfstr & I.ToString
                cmbRegFisc.Items.Add(rfstr)
            Next
            cmbRegFisc.ResumeLayout(True)
        End If
    End Sub
    Private Function IsPartitaIVA(ByVal text As String) As Boolean
        Dim fiscalCode As Long
        Return IsPartitaIVA(text, fiscalCode)
    End Function
    Private Function IsPartitaIVA(ByVal text As String, ByRef fiscalCode As Long) As Boolean
        ' fiscalCode stays 0 on every False return and holds the parsed number only on success.
        fiscalCode = 0
        If text Is Nothing Then
            Return False
        End If
        text = text.Trim
        If text.Length <> 11 Then Return False
        Dim index As Int32

        Dim somma As Int32
        Dim extracted As Int32
        Dim doubledoTo9 As Int32
        For index = 0 To text.Length - 1
            If Not Char.IsDigit(text, index) Then Return False
            extracted = Int32.Parse(text(index))
            If (index Mod 2) = 0 Then
                somma += extracted
            Else
                ' Odd indexes count the digit doubled, less 9 when the double exceeds 9: 7 gives
                ' 14, then 5.
                Select Case extracted
                    Case 0
                        doubledoTo9 = 0
                    Case 1
                        doubledoTo9 = 2
                    Case 2
                        doubledoTo9 = 4
                    Case 3
                        doubledoTo9 = 6
                    Case 4
                        doubledoTo9 = 8
                    Case 5
                        doubledoTo9 = 1
                    Case 6
                        doubledoTo9 = 3
                    Case 7
                        doubledoTo9 = 5
                    Case 8
                        doubledoTo9 = 7
                    Case 9
                        doubledoTo9 = 9
                End Select
                somma += doubledoTo9
            End If
        Next
        ' The last digit is the check digit. For "12345678903" the even indexes give 1+3+5+7+9+3 =
        ' 28 and the odd ones 4+8+3+7+0 = 22, so the total of 50 is valid.
        If somma Mod 10 = 0 Then
            fiscalCode = Long.Parse(text)
            Return True
        End If
        Return False
    End Function

    ' 01234567890123456
    ' from   wikipedia
    'I rimanenti 7 caratteri identificano il contribuente e sono composti in questo modo:
    'le prime tre cifre sono rappresentate dalle prime tre consonanti del cognome, in ordine alfabetico; 
    'se le consonanti non bastano si completa con delle vocali (sempre in ordine alfabetico)
    '	NB: 
    '	La lettera “Y” che generalmente non è disgiunta viene trasformata in “vocale” 
    '	quando compariranno 2 consonanti o più in fondo al cognome 
    'Le quattro cifre successive rappresentano il nome del contribuente e si compongono così: 
    'si prendono, in ordine alfabetico, le prime 3 consonanti del nome, nel caso di 4 o più consonanti si prendono la 1ª, la 3ª e la 4ª; 
    'se le consonanti non bastano si completa con vocali (sempre in ordine alfabetico). Vale anche qui “Y” --> vocale 

    'Le due cifre che seguono sono composte nel seguente modo: 
    'ultime 2 cifre dell’anno di nascita
    'per il mese di nascita si utilizza una lettera tramite questo prospetto: 
    'NB: 
    'Gennaio – A 
    'Febbraio – B
    'Marzo – C
    'Aprile – D
    'Maggio – E
    'Giugno – H
    'Luglio – L
    'Agosto –M
    'Settembre – P
    'Ottobre – R
    'Novembre – S
    'Dicembre – T 
    'per il giorno di nascita basta aggiungere 40 a chi è nato come donna. 
    'ATTENZIONE: nonostante le regole non contemplino la possibilità di nascere dopo il 59esimo giorno in quanto milite, 
    'è successo perciò nei pregressi questo numero può arrivare a 71 (31+40)


    Public Function IsCodiceFiscale(ByVal text As String) As Boolean
        If text Is Nothing Then Return False
        text = text.Trim
        If text.Length <> 16 Then Return False
        Dim index As Int32
        Dim Dispari As Int32
        For index = 0 To text.Length - 1
            ' Letters are required at indexes 0-5, 8, 11 and 15 and digits at the rest, so a code
            ' with a letter in a digit position returns False here.
            Select Case index
                Case 0 To 5, 8, 11, 15
                    If Not Char.IsLetter(text, index) Then Return False
                Case 6, 7, 9, 10, 12, 13, 14
                    If Not Char.IsDigit(text, index) Then Return False
            End Select
        Next
        Dim c As Char
        ' Upper-casing comes after the layout check and before the lookups, whose tables hold
        ' capitals only, so lower-case input still passes.
        text = UCase(text)
        For index = 1 To 13 Step 2
            c = text(index)
            If Char.IsDigit(c) Then
                Dispari += InStr("0123456789", c)
            ElseIf Char.IsLetter(c) Then
                Dispari += InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ", c)
            End If
        Next
        ' Indexes 0 to 14 by twos use the second pair of tables; the check letter at index 15 is
        ' left out of the sum.
        For index = 0 To 14 Step 2
            c = text(index)
            If Char.IsDigit(c) Then
                Dispari += InStr("10   2 3 4   5 6 7 8 9    ", c)
            ElseIf Char.IsLetter(c) Then
                Dispari += InStr("BAKPLCQDREVOSFTGUHMINJWZYX", c)
            End If
        Next
        ' InStr is 1-based, so each of the 15 lookups above (7 odd, 8 even indexes) adds one too
        ' many, and subtracting 15 removes that. The remainder mod 26 then maps 0 to "A" and 25 to
        ' "Z": a corrected sum of 53 gives 53 mod 26 = 1, so text(15) must be "B".
        Dispari = (1 + (Dispari - 15) Mod 26) + Asc("A") - 1
        Dim ch = Chr(Dispari)
        Return ch = text(15)
    End Function
End Class
