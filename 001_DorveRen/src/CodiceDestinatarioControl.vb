' Selects a six-character recipient code from a combo box that can hold candidate entries or free
' typed text. Candidates are copied, sorted and loaded as DestinatarioItem wrappers that display
' the code plus an optional description. Dati reads back only the code through GetCodUnivoco.
' Writing Dati selects a matching candidate or falls back to plain text. CheckControls flags any
' code that is not exactly six characters, and both focus loss and selection changes raise
' Changed.
#Region "Imports"

#End Region

Public Class CodiceDestinatarioControl
    Inherits CheckedControl

#Region "Construction logic"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' AddHandlers is overridden below, so this call also hooks SelectedIndexChanged on the
        ' combo.
        AddHandlers()
    End Sub

#End Region


#Region "Manage handlers (lost focus + selected element changed)"
    Protected Overrides Sub AddHandlers()
        MyBase.AddHandlers()

        ' A selection change raises Changed without revalidating; validation happens on focus loss
        ' or through Dati.
        AddHandler cmbCodDest.SelectedIndexChanged, AddressOf SelectedIndexChanged
    End Sub

    Protected Overrides Sub RemoveHandlers()
        MyBase.RemoveHandlers()

        RemoveHandler cmbCodDest.SelectedIndexChanged, AddressOf SelectedIndexChanged
    End Sub

    Private Sub SelectedIndexChanged(sender As Object, e As EventArgs)
        RaiseChangedEvent()
    End Sub

#End Region

#Region "Destinatario & candidates"

    Public Property Dati() As String
        Get
            ' The code is read before CheckControls, which only repaints the combo and does not
            ' change its text.
            Dim Dato As String = GetCodUnivoco()
            CheckControls()
            Return Dato
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                ' Matching is case-insensitive anyway, but an unmatched value is stored upper-case
                ' as plain text.
                SetCodDest(value.ToUpper)
            Else
                SetCodDest("")
            End If
            CheckControls()
        End Set
    End Property


    Dim _candidates As FPACUEntry()
    Public Property Candidates As FPACUEntry()
        Get
            Return _candidates
        End Get
        Set(value As FPACUEntry())
            ' Assigning an equal array does nothing, so the list and the current selection are not
            ' rebuilt.
            If Not AreSameCandidates(value) Then
                If value IsNot Nothing Then
                    ' The entries are sorted in a private array, so the caller's array is not
                    ' reordered. Array.Sort needs the entries to be comparable.
                    ReDim _candidates(value.Length - 1)
                    value.CopyTo(_candidates, 0)
                    Array.Sort(_candidates)
                Else
                    _candidates = Nothing
                End If

                ' Rebuilding the list also tries to keep the current code selected.
                Me.PrepareAutocompletion()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Compares against the stored sorted copy position by position, so the same entries passed in
    ''' a different order count as different and cause a rebuild.
    ''' </summary>
    Private Function AreSameCandidates(b As FPACUEntry()) As Boolean
        If _candidates Is Nothing AndAlso b Is Nothing Then Return True
        If _candidates IsNot Nothing AndAlso b Is Nothing Then Return False
        If _candidates Is Nothing AndAlso b IsNot Nothing Then Return False

        If _candidates.Length <> b.Length Then Return False
        For i As Integer = 0 To _candidates.Length - 1
            If Not FPACUEntry.Equals(_candidates(i), b(i)) Then Return False
        Next
        Return True
    End Function

    Private Class DestinatarioItem
        Private _item As FPACUEntry

        Public Sub New(item As FPACUEntry)
            _item = item
        End Sub

        Public ReadOnly Property Entry As FPACUEntry
            Get
                Return _item
            End Get
        End Property

        ''' <summary>
        ''' Example: code "ABC123" with description " Sede " shows "ABC123 (Sede)"; with no
        ''' description it shows only "ABC123".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String
            str = _item.CodUnivoco

            If (_item.Description IsNot Nothing) AndAlso (_item.Description.Length > 0) Then
                str = str + " (" + _item.Description.Trim + ")"
            End If

            Return str
        End Function

        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            ' The instance Equals keeps the base behaviour. Only the shared overload below
            ' compares wrappers, using their entries' CodCli and ignoring case.
            Return MyBase.Equals(obj)
        End Function

        Public Shared Overloads Function Equals(ByVal a As DestinatarioItem, ByVal b As DestinatarioItem) As Boolean
            If a Is Nothing AndAlso b Is Nothing Then Return True
            If a IsNot Nothing AndAlso b Is Nothing Then Return False
            If a Is Nothing AndAlso b IsNot Nothing Then Return False

            Return (String.Compare(a.Entry.CodCli, b.Entry.CodCli, True) = 0)
        End Function
    End Class

#End Region

#Region "Check controls"
    Protected Overrides Sub CheckControls()
        Dim codice As String
        codice = Me.GetCodUnivoco()

        ' Passes only at exactly six characters: "ABC12" is flagged and "ABC123" passes. Typed
        ' text is cut by GetCodUnivoco first, so "ABC1234" is checked as "ABC123" and passes.
        CheckControl(Me.cmbCodDest, (codice IsNot Nothing) AndAlso (codice.Length = 6))
    End Sub

#End Region


#Region "Read (convert) controls to FE"
    ''' <summary>
    ''' Restituisce il valore letto dal ComboBox per l'elemento corrente. Il valore restituito contiene solo il codice, senza la descrizione facoltativa e non modifica eventuali segnaposto (XXXXXX/9999999).
    ''' </summary>
    Private Function GetCodUnivoco() As String
        'Cerca prima tra gli elementi ComboBox.Items, se non riesce
        'legge da TextBox troncando la lunghezza del valore a 6 caratteri
        Dim tstcod As String = ""
        Dim ptr As Integer = 0

        ' Checks in order: a wrapped candidate gives its code upper-cased; a plain string item is
        ' trimmed and cut to six characters; otherwise the typed text is trimmed and cut the same
        ' way.
        If (TypeOf cmbCodDest.SelectedItem Is DestinatarioItem) Then
            tstcod = DirectCast(cmbCodDest.SelectedItem, DestinatarioItem).Entry.CodUnivoco.ToUpper
        ElseIf (TypeOf (cmbCodDest.SelectedItem) Is String) Then
            tstcod = DirectCast(cmbCodDest.SelectedItem, String)
            tstcod = tstcod.Trim
            If (tstcod.Length > 6) Then tstcod = tstcod.Substring(0, 6)
        ElseIf (cmbCodDest.Text IsNot Nothing) Then
            tstcod = cmbCodDest.Text
            tstcod = cmbCodDest.Text
            tstcod = tstcod.Trim
            If (tstcod.Length > 6) Then tstcod = tstcod.Substring(0, 6)
        End If

        Return tstcod
    End Function

    Private Sub ReadControls()

    End Sub
#End Region


#Region "Setup controls "
    Private Sub PrepareAutocompletion()
        Dim item As DestinatarioItem
        Dim itemToSelect As DestinatarioItem = Nothing

        'Cerchiamo il codice ufficio corrente
        Dim currentCod As String = Nothing
        ' The code is read before Items is cleared, because clearing removes the selection it
        ' comes from.
        currentCod = Me.GetCodUnivoco()

        'Mettiamo i candidati svuotando prima la lista
        cmbCodDest.SuspendLayout()
        cmbCodDest.Items.Clear()
        If (_candidates IsNot Nothing) Then
            For i As Integer = 0 To _candidates.Length - 1
                item = New DestinatarioItem(_candidates(i))
                cmbCodDest.Items.Add(item)

                ' Matches case-insensitively; when several candidates share a code, the last one
                ' is selected.
                If (currentCod IsNot Nothing AndAlso _
                    String.Compare(currentCod, item.Entry.CodUnivoco, True) = 0) Then
                    itemToSelect = item
                End If
            Next
        End If

        'Se abbiamo un oggetto da selezionare lo selezioniamo, altrimenti
        'selezioniamo il primo in lista
        If (itemToSelect IsNot Nothing) Then
            Me.cmbCodDest.SelectedItem = itemToSelect
        Else
            If (Me.cmbCodDest.Items.Count > 0) Then
                ' With no match, the first sorted candidate is selected, replacing whatever code
                ' was there.
                Me.cmbCodDest.SelectedItem = Me.cmbCodDest.Items(0)
            End If
        End If

        cmbCodDest.ResumeLayout(True)
    End Sub


    Private Sub SetCodDest(ByVal value As String)
        Dim AnySelected As Boolean

        cmbCodDest.SuspendLayout()

        For Each o As DestinatarioItem In cmbCodDest.Items
            ' Selects the first case-insensitive match and stops searching.
            If (String.Compare(o.Entry.CodUnivoco, value, True) = 0) Then
                cmbCodDest.SelectedItem = o
                AnySelected = True
                Exit For
            End If
        Next

        ' A value that matches no candidate is kept as plain text, and CheckControls then
        ' checks its length.
        If (Not AnySelected) Then
            ' The selection is cleared first so the typed value is not displaced by a previously
            ' selected item.
            cmbCodDest.SelectedIndex = -1
            cmbCodDest.Text = value
        End If

        cmbCodDest.ResumeLayout(True)
    End Sub


#End Region

End Class
