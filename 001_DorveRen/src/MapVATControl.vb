''' <summary>
''' Shows one row per VAT group so the user can pick a Natura code and type a normative reference
''' for each, then hands the groups back with those choices applied. Setting VATGroups rebuilds
''' every row through SetIVA, which removes the old rows and builds one panel per group with
''' CreateRow, filling its Natura combo through FillItems and GetItem. Reading VATGroups walks the
''' rows through GetIVA and copies the current selections onto the stored groups. _rows and _groups
''' are parallel arrays of equal length, so row i always shows group i. HasStops and SetFocus read
''' the same combos to report a missing required choice and to place the cursor on it.
''' </summary>
Public Class MapVATControl
    Inherits CheckedControl

    ''' <summary>
    ''' Row i holds the controls for _groups(i); both arrays are resized together in SetIVA.
    ''' </summary>
    Private _rows() As ControlRow
    Private _groups() As DatabaseManager.VATGroup
    '*************************************************************************************************************************************
    '****************************************************  CONSTRUCTOR  ******************************************************************
    '*************************************************************************************************************************************
    Public Sub New()

        ' Chiamata richiesta da Progettazione Controlli Windows.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Each read builds a fresh array from the stored groups plus what is currently selected on
    ''' screen, so reading twice can give different Natura values if the user changed a combo in
    ''' between. Assigning it rebuilds all rows.
    ''' </summary>
    Public Property VATGroups() As DatabaseManager.VATGroup()
        Get
            Dim groups() As DatabaseManager.VATGroup = Nothing
            GetIVA(groups)
            Return groups
        End Get
        Set(ByVal value() As DatabaseManager.VATGroup)
            SetIVA(value)
        End Set
    End Property
    ''' <summary>
    ''' A combo only gets items when FillItems found at least two Natura values, giving at least
    ''' three entries with the blank one. For example, values N2 and N3 give three entries. Such a
    ''' row blocks the host until a non-blank entry is picked; rows with an empty combo never block.
    ''' </summary>
    Public Overrides Function HasStops() As Boolean
        If MyBase.HasStops() Then
            Return True
        End If
        If _rows IsNot Nothing Then
            For i As Integer = 0 To _rows.Length - 1
                If _rows(i).ComboMap.Items.Count >= 2 Then
                    Dim combo As EsenteItem = DirectCast(_rows(i).ComboMap.SelectedItem, EsenteItem)
                    ' SelectedItem is Nothing when the stored Natura matched none of the offered
                    ' values, and this counts as no choice just like the blank entry.
                    If (combo Is Nothing OrElse combo.Unchoosen) Then
                        'segnala, nessuna scelta se necessaria
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns an empty array, not Nothing, when no groups have been set yet, so callers can always
    ''' read Length.
    ''' </summary>
    Private Sub GetIVA(ByRef groups() As DatabaseManager.VATGroup)
        If _rows IsNot Nothing AndAlso _groups IsNot Nothing Then
            ReDim groups(_rows.Length - 1)
            For i As Integer = 0 To _rows.Length - 1
                Dim item As EsenteItem = DirectCast(_rows(i).ComboMap.SelectedItem, EsenteItem)
                groups(i) = _groups(i)
                ' The blank entry and an empty selection both map to an empty Natura, which is
                ' what HasStops reports as missing.
                If item IsNot Nothing AndAlso Not item.Unchoosen Then
                    groups(i).Natura = item.Value
                Else
                    groups(i).Natura = ""
                End If
                groups(i).RiferimentoNormativo = _rows(i).TextRiferimento.Text.Trim
            Next
        Else
            ReDim groups(-1)
        End If
    End Sub
    ''' <summary>
    ''' Old rows are removed and disposed before new ones are built, so controls and event handlers
    ''' never pile up across repeated assignments. A Nothing argument leaves both arrays empty
    ''' instead of Nothing.
    ''' </summary>
    Private Sub SetIVA(ByVal groups() As DatabaseManager.VATGroup)
        Dim active As Boolean
        Dim i As Integer
        Dim csize As Integer
        Me.SuspendLayout()
        If _rows IsNot Nothing Then
            For i = 0 To _rows.Length - 1
                RemoveRow(_rows(i))
            Next
            ReDim _rows(-1)
        End If
        If groups IsNot Nothing Then
            ReDim _rows(groups.Length - 1)
            ReDim _groups(groups.Length - 1)
            For i = 0 To groups.Length - 1
                ' Row i is placed at y = 24 + i * 24, below the 24-pixel header line that holds
                ' the column labels.
                _rows(i) = CreateRow(i, groups(i).CodIVA, groups(i).Percentage, groups(i).Description, groups(i).TipoIVA, groups(i).Imponibile, groups(i).Natura, groups(i).RiferimentoNormativo, groups(i).EsigibilitaIVA)
                _groups(i) = groups(i)
            Next
        Else
            ReDim _rows(-1)
            ReDim _groups(-1)
        End If
        ' The header labels are greyed out when no group has a TipoIVA other than 1, including the
        ' case of no groups at all.
        active = ShouldBeActive()
        lblCoIVA.Enabled = active
        lblDescIVA.Enabled = active
        lblTipoIVA.Enabled = active
        lblImponibile.Enabled = active
        lblNatura.Enabled = active
        lblRefNormativo.Enabled = active
        If _rows IsNot Nothing Then
            ' For example, three rows need 3 * 24 + 24 = 96 pixels. The control only grows here;
            ' it is never shrunk when fewer rows follow.
            csize = _rows.Length * 24 + 24
        Else
            csize = 24
        End If
        If Me.Height < csize Then
            Me.Height = csize
        End If
        If _rows IsNot Nothing Then
            For i = 0 To _rows.Length - 1
                ' A row is editable only while some group is active and its own TipoIVA is not 1;
                ' rows with TipoIVA 1 stay read-only even when the others are enabled.
                _rows(i).Panel.Enabled = If(Not active OrElse _groups(i).TipoIVA = 1, False, True)
            Next
        End If
        Me.ResumeLayout(True)
    End Sub
    Private Function ShouldBeActive() As Boolean
        Dim i As Integer
        If _groups IsNot Nothing Then
            For i = 0 To _groups.Length - 1
                If _groups(i).TipoIVA <> 1 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' The suggestion handler is detached before the combo is disposed, and the panel is taken off
    ''' the form before its children are cleared and disposed.
    ''' </summary>
    Private Sub RemoveRow(ByVal row As ControlRow)
        If row.Panel IsNot Nothing Then
            Me.Controls.Remove(row.Panel)
            row.Panel.Controls.Clear()
        End If
        If row.ButtonSuggestions IsNot Nothing Then
            RemoveHandler row.ButtonSuggestions.SelectedValueChanged, AddressOf Me.SuggestionClicked
            row.ButtonSuggestions.Dispose()
            row.ButtonSuggestions = Nothing
        End If
        If row.ComboMap IsNot Nothing Then
            row.ComboMap.Dispose()
            row.ComboMap = Nothing
        End If
        If row.TextCodIVA IsNot Nothing Then
            row.TextCodIVA.Dispose()
            row.TextCodIVA = Nothing
        End If
        If row.TextDesc IsNot Nothing Then
            row.TextDesc.Dispose()
            row.TextDesc = Nothing
        End If
        If row.TextImponibile IsNot Nothing Then
            row.TextImponibile.Dispose()
            row.TextImponibile = Nothing
        End If
        If row.TextRiferimento IsNot Nothing Then
            row.TextRiferimento.Dispose()
            row.TextRiferimento = Nothing
        End If
        If row.TextTipo IsNot Nothing Then
            row.TextTipo.Dispose()
            row.TextTipo = Nothing
        End If
        If row.Panel IsNot Nothing Then
            row.Panel.Dispose()
            row.Panel = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Builds one 24-pixel panel holding, left to right, the read-only code, description, type and
    ''' taxable amount, the Natura combo, the editable reference box and the suggestion dropdown,
    ''' then adds the panel to this control.
    ''' </summary>
    Private Function CreateRow(ByVal index As Integer, ByVal codIVA As String, ByVal percIVA As Double, ByVal description As String, ByVal tipoIVA As Integer, ByVal imponibile As Double, ByVal natura As String, ByVal rifNormativo As String, ByVal esigibilita As String) As ControlRow
        Dim ret As ControlRow
        ret.Panel = New Panel
        With ret.Panel
            .Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            .Location = New Point(0, 24 + index * 24)
            .Size = New Size(Me.Width, 24)
        End With

        ret.TextCodIVA = New RegularTextBox
        With ret.TextCodIVA
            .Size = New Size(60, 20)
            .Location = New Point(3, 3)
            .ReadOnly = True
            .Text = codIVA
        End With

        ret.TextDesc = New RegularTextBox
        With ret.TextDesc
            .Size = New Size(120, 20)
            .Location = New Point(71, 3)
            .ReadOnly = True
            .Text = description
        End With

        ret.TextTipo = New RegularTextBox
        With ret.TextTipo
            .Size = New Size(30, 20)
            .Location = New Point(199, 3)
            .ReadOnly = True
            .Text = tipoIVA.ToString
        End With

        ret.TextImponibile = New CurrencyTextBox
        With ret.TextImponibile
            .Size = New Size(60, 20)
            .Location = New Point(237, 3)
            .ReadOnly = True
            .Text = FEBuilder.CurrencyToString(imponibile)
        End With

        ret.ComboMap = New ComboBox
        With ret.ComboMap
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Size = New Size(240, 20)
            ' The combo spans x 305 to 545, which leaves a gap before the reference box that
            ' starts at 553.
            .Location = New Point(232 + 73, 3)

            FillItems(ret.ComboMap, percIVA, tipoIVA, natura)
        End With

        ret.TextRiferimento = New RegularTextBox
        With ret.TextRiferimento
            .Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            ' The width leaves 48 pixels at the right edge for the suggestion dropdown, which sits
            ' at Width - 40 and is 32 wide. Because the box is anchored left and right, it keeps
            ' that gap when the panel is resized.
            .Size = New Size(ret.Panel.Width - 553 - 48, 20)
            .Location = New Point(553, 3)
            .ReadOnly = False
            .MaxLength = 90

            ' MaxLength only limits what the user types, not text set from code, so a longer
            ' stored reference is cut to 90 characters here to keep the two consistent.
            If rifNormativo IsNot Nothing Then
                'ATTENZIONE: Se supero la lunghezza massima dovuta al MaxLength, imposto capo digt.
                If rifNormativo.Length > 90 Then
                    .Text = Strings.Left(rifNormativo, 90)
                Else
                    .Text = rifNormativo
                End If
            Else
                .Text = ""
            End If
        End With

        ret.ButtonSuggestions = New ComboBox
        With ret.ButtonSuggestions
            .Anchor = CType(((System.Windows.Forms.AnchorStyles.Top) Or
            System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Size = New Size(32, 20)
            ' The closed box is only 32 pixels wide and acts like a button, while the open list is
            ' 400 pixels wide so the long suggestion text can be read.
            .DropDownWidth = 400
            .Location = New Point(ret.Panel.Width - 40, 3)

            FillSuggestItems(ret.ButtonSuggestions)
        End With


        ret.Panel.SuspendLayout()
        ret.Panel.Controls.AddRange(New Control() {ret.TextCodIVA, ret.TextDesc, ret.TextTipo, ret.TextImponibile, ret.ComboMap, ret.TextRiferimento, ret.ButtonSuggestions})
        ret.Panel.ResumeLayout(False)

        ' The handler is attached only once the controls are in place, and RemoveRow detaches it
        ' again.
        AddHandler ret.ButtonSuggestions.SelectedValueChanged, AddressOf Me.SuggestionClicked

        Me.Controls.Add(ret.Panel)

        Return ret
    End Function
    ''' <summary>
    ''' Leaves the combo empty when fewer than two Natura values are allowed for this rate and type,
    ''' which means no choice is needed. Otherwise a blank entry comes first, then one entry per
    ''' value. The entry equal to the stored Natura is preselected.
    ''' </summary>
    Private Function FillItems(ByVal cmb As ComboBox, ByVal percIVA As Double, ByVal tipoIVA As Integer, ByVal currentNatura As String) As Boolean
        Dim it() As String
        Dim sit As String
        Dim item As EsenteItem

        it = DatabaseManager.GetNaturaValues(percIVA, tipoIVA)

        If it IsNot Nothing AndAlso it.Length >= 2 Then
            cmb.Items.Add(GetItem(""))
            For Each sit In it
                item = GetItem(sit)
                cmb.Items.Add(item)
                ' The blank entry is skipped in the match, so an empty stored Natura leaves the
                ' combo without a selection instead of selecting the blank line.
                If Not item.Unchoosen AndAlso item.Value = currentNatura Then
                    cmb.SelectedItem = item
                End If
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' An empty key gives the blank entry, which counts as no choice. N1 to N6 get their fixed
    ''' labels. Any other key returned by GetNaturaValues raises an exception, which stops the row
    ''' from being built.
    ''' </summary>
    Private Function GetItem(ByVal key As String) As EsenteItem
        Select Case key
            Case ""
                Return New EsenteItem
            Case "N1"
                Return New EsenteItem("N1", "escluse ex art. 15")
            Case "N2"
                Return New EsenteItem("N2", "non soggette")
            Case "N3"
                Return New EsenteItem("N3", "non imponibili")
            Case "N4"
                Return New EsenteItem("N4", "esenti")
            Case "N5"
                Return New EsenteItem("N5", "regime del margine")
            Case "N6"
                Return New EsenteItem("N6", "inversione contabile (reverse charge)")
        End Select
        Throw New Exception("Caso non previsto")
    End Function
    '*************************************************************************************************************************************
    '****************************************************  OVERRIDES  ********************************************************************
    '*************************************************************************************************************************************
    Friend Overrides Sub SetFocus()
        If _rows IsNot Nothing Then
            For i As Integer = 0 To _rows.Length - 1
                ' Index -1 means nothing is selected and index 0 is the blank entry, so the cursor
                ' goes to the first row that still needs a Natura choice. Rows with an empty combo
                ' are skipped.
                If _rows(i).ComboMap.Items.Count > 0 AndAlso _rows(i).ComboMap.SelectedIndex <= 0 Then
                    _rows(i).ComboMap.Focus()
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Adds the single fixed suggestion only once, so calling it again on the same combo does not
    ''' duplicate the entry.
    ''' </summary>
    Private Function FillSuggestItems(ByVal cmb As ComboBox) As Boolean
        If cmb.Items.Count = 0 Then
            cmb.Items.Add("IVA A VS.CARICO EX ART.17-TER, DPR N.633/72 OP.CON SCISSIONE DEI PAGAMENTI DM 23.1.15 (SPLIT PAYMENT)")
        End If

        Return True
    End Function
    Private Sub SuggestionClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim cmb As ComboBox
        Dim i As Integer

        cmb = DirectCast(sender, ComboBox)

        ' The sender is matched against each row by reference to find which reference box to fill.
        ' The selected text is cut to that box's MaxLength of 90 characters.
        For i = 0 To _rows.Length - 1
            If _rows(i).ButtonSuggestions Is sender AndAlso cmb.SelectedItem IsNot Nothing Then
                Dim str As String
                str = cmb.SelectedItem.ToString
                _rows(i).TextRiferimento.Text = str.Substring(0, _rows(i).TextRiferimento.MaxLength)
            End If
        Next
    End Sub
    '*************************************************************************************************************************************
    '****************************************************  STRUCTURES  *******************************************************************
    '*************************************************************************************************************************************
    Private Structure ControlRow
        Dim Panel As Panel
        Dim TextCodIVA As TextBox
        Dim TextDesc As TextBox
        Dim TextTipo As TextBox
        ''' <summary>
        ''' Read-only, and filled through the currency formatting in FEBuilder.CurrencyToString.
        ''' </summary>
        Dim TextImponibile As TextBox       'timbro fatture
        Dim TextRiferimento As TextBox
        Dim ComboMap As ComboBox
        Dim ButtonSuggestions As ComboBox   'timbro fatture
    End Structure
    '*************************************************************************************************************************************
    '****************************************************  CLASSES  **********************************************************************
    '*************************************************************************************************************************************
    Private Class EsenteItem
        ''' <summary>
        ''' An item built with no arguments has empty value and text and is marked unchosen; an item
        ''' built with a value and text is marked chosen.
        ''' </summary>
        Private _value As String
        Private _text As String
        Private _unchoosen As Boolean
        '*************************************************************************************************************************************
        '****************************************************  CONSTRUCTOR  ******************************************************************
        '*************************************************************************************************************************************
        Public Sub New()
            _value = ""
            _text = ""
            _unchoosen = True
        End Sub
        Public Sub New(ByVal value As String, ByVal text As String)
            _value = value
            _text = text
            _unchoosen = False
        End Sub
        '*************************************************************************************************************************************
        '****************************************************  PROPERTY  *********************************************************************
        '*************************************************************************************************************************************
        Public ReadOnly Property Unchoosen() As Boolean
            Get
                Return _unchoosen
            End Get
        End Property
        Public ReadOnly Property Value() As String
            Get
                Return _value
            End Get
        End Property
        '*************************************************************************************************************************************
        '****************************************************  OVERRIDES  ********************************************************************
        '*************************************************************************************************************************************
        Public Overrides Function ToString() As String
            ToString = ""
            If _value IsNot Nothing AndAlso _value.Length > 0 Then
                ToString = _value & " - " & _text
            End If
        End Function

        ''' <summary>
        ''' Keeps the default reference comparison, so the combo matches its selected item only by
        ''' identity and not by value.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return MyBase.Equals(obj)
        End Function
        ''' <summary>
        ''' Two Nothing values count as equal and Nothing never equals an item. Otherwise only the
        ''' values are compared, case-sensitively, and the display text is ignored.
        ''' </summary>
        Public Overloads Shared Function Equals(ByVal a As EsenteItem, ByVal b As EsenteItem) As Boolean
            If a IsNot Nothing AndAlso b Is Nothing Then
                Return False
            End If
            If a Is Nothing AndAlso b IsNot Nothing Then
                Return False
            End If
            If a Is Nothing AndAlso b Is Nothing Then
                Return True
            End If
            Return String.Compare(a._value, b._value, False) = 0
        End Function
    End Class
End Class
