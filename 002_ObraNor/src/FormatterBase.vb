''' <summary>
''' Shared base for report writers. Most members are overridable no-ops, so a subclass only
''' overrides what its format supports; the MustOverride members at the end are the minimum every
''' writer provides.
''' </summary>
Public MustInherit Class FormatterBase
    ''' <summary>
    ''' Packager attached to the layout
    ''' </summary>
    ''' <remarks></remarks>
    Protected Packager As ColumnPackager
    Protected StyleTags As Hashtable
    Private _tableStyle As TableStyle
    ''' <summary>
    ''' Returned by GetSymbolString for any symbol code without a mapping.
    ''' </summary>
    Friend Const SYMBOL_STRING_UNMAPPED As String = "§"
#Region "Page Data management"

    ''' <summary>
    ''' Gets the page width in rendering unit of measure.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetPageWidth() As Double
        ' Scales the summed margins by 25.4/100, e.g. Left=100 and Right=100 give 200 * 0.254 =
        ' 50.8. PaperSize.Width is subtracted without conversion, so it must already be in the
        ' same unit as this result.
        Dim marginSize As Double = (_pageData.Margins.Left + _pageData.Margins.Right) * 25.4 / 100 'in mmt
        ' The subtraction happens in page units and ConvertLength is applied only once, to the
        ' final width.
        Return Me.ConvertLength(_pageData.PaperSize.Width - marginSize)
    End Function

    Public ReadOnly Property PageData() As PageData
        Get
            ' Stays Nothing until a subclass calls SetPageData; GetPageWidth dereferences it, so
            ' it throws before then.
            Return _pageData
        End Get
    End Property
    Private _pageData As PageData
    Protected Sub SetPageData(ByVal value As PageData)
        _pageData = value
    End Sub
#End Region

#Region "Text"
    ''' <summary>
    ''' Writes formatters text style information.
    ''' </summary>
    ''' <param name="styles">Text styles used by a layout.</param>
    ''' <param name="tableStyles">Tabelle styles used by a layout.</param>
    ''' <remarks>This function writes text style information into output file.</remarks>
    Public Overridable Sub WriteTextStyles(styles As TextStyles, tableStyles As TableStyles)
    End Sub
    ''' <summary>
    ''' Writes a Styled Text raw information
    ''' </summary>
    ''' <param name="text">Testo da visualizzare</param>
    ''' <param name="style">Paragraph style.</param>
    Public Sub WriteStyledText(ByVal text As String, ByVal style As TextStyle)
        ' Shortcut for the Standard coding; subclasses implement only the three-argument overload.
        WriteStyledText(text, style, ObraNor.TextCoding.Standard)
    End Sub


#End Region

#Region "Table interface"

#End Region
    Public Property ColumnPackager() As ColumnPackager
        Get
            Return Packager
        End Get
        Set(ByVal Value As ColumnPackager)
            Packager = Value
        End Set
    End Property
    Public Property TableStyle As TableStyle
        Get
            Return _tableStyle
        End Get
        Set(value As TableStyle)
            _tableStyle = value
        End Set
    End Property
    ''' <summary>
    ''' Gets the number of items to be listed per row
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ItemsCountPerRow() As Integer
        Get
            ' Falls back to 1 when there is no table style or multi-item rows are off, so loops
            ' over repeated items always run at least once.
            If (Me._tableStyle IsNot Nothing AndAlso _tableStyle.UseMoreItemsPerRow) Then
                Return _tableStyle.ItemsCountPerRow
            Else
                Return 1
            End If
        End Get
    End Property
#Region "Table development"
    ''' <summary>
    ''' Field value that marks the generated spacer column; IsInterstitialNode recognises spacers
    ''' only through this string.
    ''' </summary>
    Private Const INTERSTITIAL_NODE_KEY As String = "INTERSTITIAL_NODE_KEY"
    ''' <summary>
    ''' Gets the inter-column spacer node.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This node is built from the table style when the column spacer is used.
    ''' If the Column spacer is not used, this functions returns Nothing</remarks>
    Protected Function GetInterstitialNode() As ColumnNode
        Dim interpace As Integer
        Dim interstitialNode As ColumnNode = Nothing

        ' A spacer is built only when every condition holds; otherwise Nothing is returned and
        ' callers must test for it.
        If Me.TableStyle IsNot Nothing AndAlso Me.TableStyle.UseItemInterspace _
            AndAlso Me.TableStyle.UseMoreItemsPerRow _
                AndAlso Me.TableStyle.ItemsCountPerRow > 1 _
                AndAlso Me.TableStyle.ItemInterspace > 0.0 Then
            ' Converts the spacer width to rendering units and subtracts one. CInt rounds, so an
            ' interspace of 5 with an identity ConvertLength gives 4.
            interpace = CInt(Me.ConvertLength(Me.TableStyle.ItemInterspace)) - 1
            ' A new node is created on every call, so spacers are matched by Field and not by
            ' reference.
            interstitialNode = New ColumnNode(INTERSTITIAL_NODE_KEY, "", _
                                               Me.TableStyle.ItemInterspace, True, ColumnNode.ContentType.Generic, "", interpace, "", Nothing, Nothing)
        End If
        Return interstitialNode
    End Function
    ''' <summary>
    ''' Gets a value that indicates whether the node is interstitial in the table.
    ''' </summary>
    ''' <param name="node"></param>
    ''' <returns></returns>
    ''' <remarks>This function checks if node name belongs to constant INTERSTITIAL_NODE_KEY 
    ''' defined in this class. It is used only when the ColumnSpacer is used.</remarks>
    Protected Function IsInterstitialNode(ByVal node As ColumnNode) As Boolean
        ' Case-sensitive comparison; any real column whose Field equals the key is also treated as
        ' a spacer.
        Return String.Compare(node.Field, INTERSTITIAL_NODE_KEY, False) = 0
    End Function


#End Region

#Region "Table Interface Extensions"

    'Estenisione dell'interfaccia per gestire alcune differenze notevoli tra i formati HTML e RTF.

    Public Overridable Sub WriteTableStart()

    End Sub

    Public Overridable Sub WriteTableHeaderStart()
    End Sub
    Public Overridable Sub WriteTableHeaderRowStart()
    End Sub
    Public Overridable Sub WriteTableHeaderRowItem(ByVal node As ColumnNode)
    End Sub

    Public Overridable Sub WriteTableHeaderRowItemInterspace()
        ' Writes a header cell only when a spacer applies under the current table style.
        Dim interstitial As ColumnNode = GetInterstitialNode()
        If interstitial IsNot Nothing Then
            WriteTableHeaderRowItem(interstitial)
        End If
    End Sub


    Public Overridable Sub WriteTableHeaderRowEnd()
    End Sub
    Public Overridable Sub WriteTableHeaderLastRowItem(ByVal node As ColumnNode)
    End Sub
    Public Overridable Sub WriteTableHeaderLastRowStart()
    End Sub
    Public Overridable Sub WriteTableHeaderLastRowEnd()
    End Sub

    Public Overridable Sub WriteTableRowItemUpper(ByVal node As ColumnNode)
    End Sub

    ''' <summary>
    ''' If the inherited class uses its own functiotn to format the content, this function returns the cleaned/formatted version of the text
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="codification"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetCleanedText(ByVal text As String, ByVal codification As TextCoding) As String
        ' Default leaves text unchanged; writers that must escape or re-encode text override this.
        Return text
    End Function
    'GetCleanedText
    Protected Function GetCleanedText(ByVal text As String) As String
        Return GetCleanedText(text, TextCoding.Standard)
    End Function


    Public Overridable Sub WriteTableRowItemContent(ByVal node As ColumnNode, ByVal text As String)

    End Sub

    Public Overridable Sub WriteTableRowItemBottom(ByVal node As ColumnNode)

    End Sub

    ''' <summary>
    ''' Zero by default; formats without drawn borders keep this value.
    ''' </summary>
    Public Overridable Function GetTableBorderWidth() As Double
        Return 0.0
    End Function

    Public Overridable Function GetTableIntercolumnWidth() As Double
        Return 0.0
    End Function

#End Region

#Region "Interfaccia testo tabulato"

    Private _tabWidths As Double()
    ''' <summary>
    ''' Gets tabulation widths.
    ''' </summary>
    Protected ReadOnly Property TabWidths() As Double()
        Get
            Return _tabWidths
        End Get
    End Property
    Protected CurrentTab As Integer

    ''' <summary>
    ''' Copies the values so later changes to the caller's array do not alter the tab layout, and
    ''' restarts counting at the first tab.
    ''' </summary>
    Public Overridable Sub SetTabs(ByVal values() As Double)
        If values IsNot Nothing Then
            ReDim _tabWidths(values.Length - 1)
            values.CopyTo(_tabWidths, 0)
        Else
            _tabWidths = Nothing
        End If
        ' Every call resets the tab position, including a call with Nothing.
        Me.CurrentTab = 0
    End Sub

    Default Public Property TabValue(ByVal index As Integer) As Double
        Get
            ' Throws when no widths are set or the index is outside the array.
            Return _tabWidths(index)
        End Get
        Set(ByVal Value As Double)
            ' The setter grows the array to index + 1 and keeps existing values. With 3 widths,
            ' setting index 5 gives length 6 and leaves indices 3 and 4 at 0.
            If _tabWidths Is Nothing Then
                ReDim _tabWidths(index)
            End If
            If (index >= _tabWidths.Length) Then
                ReDim Preserve _tabWidths(index)
            End If
            _tabWidths(index) = Value


        End Set
    End Property

    Public Overridable Sub WriteTabbedText(ByVal text As String)
        ' The counter is advanced before the check, so this throws as soon as it reaches the
        ' number of widths, or when no widths are set.
        Me.CurrentTab += 1
        If (_tabWidths Is Nothing OrElse CurrentTab >= _tabWidths.Length) Then
            Throw New Exception("Numero tab pianificati inferiore a quelli utilizzati")
        End If
    End Sub

    Public Overridable Sub WriteTabbedText(ByVal text As String, ByVal style As ObraNor.TextStyle)
        WriteTabbedText(text)
    End Sub
    Public Overridable Function SymbolString(ByVal code As SymbolCodes) As String
        Return GetSymbolString(code)
    End Function
    ''' <summary>
    ''' Plain-text fallbacks for formats without symbol fonts; NaN maps to an empty string.
    ''' </summary>
    Friend Shared Function GetSymbolString(ByVal code As SymbolCodes) As String
        Select Case code
            Case SymbolCodes.BorderHorizontal : Return "-"
            Case SymbolCodes.BorderVertical : Return "|"
            Case SymbolCodes.BorderTopLeft : Return "+"
            Case SymbolCodes.BorderTopRight : Return "+" 'risultato incerto
            Case SymbolCodes.BorderBottomLeft : Return "+" 'risultatoi incerto
            Case SymbolCodes.BorderBottomRight : Return "+" 'risultato incerto
            Case SymbolCodes.Degrees : Return "."
            Case SymbolCodes.Diameter : Return "d"
            Case SymbolCodes.Exponent2 : Return "2"
            Case SymbolCodes.Exponent3 : Return "3"
            Case SymbolCodes.Infinity : Return "inf"
            Case SymbolCodes.NaN : Return ""
            Case SymbolCodes.Sigma : Return "s"
            Case 224 : Return "a"
            Case Else : Return SYMBOL_STRING_UNMAPPED
        End Select
    End Function
#End Region

#Region "Pictures and emb.ded"
    ''' <summary>
    ''' Writes an metafile using specified style sheages (or paragraph style) and dpi resolution
    ''' </summary>
    ''' <param name="emfFile">Path of the file to be included.</param>
    ''' <param name="dpi">Dpi resolution to be applied</param>
    ''' <param name="style">SHaring text (to apply to bullet text). If the formatter does not use pictures, this style it can be used for the final paragraph.</param>
    ''' <param name="wmfFile">Alternate path of file to be included.</param>
    ''' <remarks>This function is available only for formarters that provide picture include.</remarks>
    Public Overridable Sub WriteMetaFile(ByVal emfFile As String, ByVal dpi As Double, ByVal style As ObraNor.TextStyle, Optional ByVal wmfFile As String = "", Optional incorpora As Boolean = True)
    End Sub
    Public Overridable Sub WriteBitmapFile(ByVal imgFile As String, ByVal dpi As Double, ByVal style As ObraNor.TextStyle)
    End Sub
#End Region

#Region "HTML bullets"

    Private _bulletListCounter As ChapterCounter
    ''' <summary>
    ''' Created on first access, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property BulletCounter() As ChapterCounter
        Get
            AssertBulletCounter()
            Return _bulletListCounter
        End Get
    End Property
    ''' <summary>
    ''' Moves the counter before any output; overrides call this first and then read the counter's
    ''' new state.
    ''' </summary>
    Public Overridable Sub WriteBullet(ByVal bulletCode As BulletCodes, ByVal code As HierarchicalTreeCodes)
        AssertBulletCounter()
        _bulletListCounter.Move(code)
    End Sub
    Private Sub AssertBulletCounter()
        If _bulletListCounter Is Nothing Then
            _bulletListCounter = New ChapterCounter
        End If
    End Sub
#End Region

#Region "Bookmarks"
    Public Overridable Sub WriteBookmarkStart(ByVal mark As String)
    End Sub
    Public Overridable Sub WriteBookmarkEnd(ByVal mark As String)
    End Sub
    ''' <summary>
    ''' Default places the bookmark markers outside the paragraph written by WriteParagraph.
    ''' </summary>
    Public Overridable Sub WriteStyledBookmark(ByVal text As String, ByVal paragraphStyle As TextStyle, ByVal mark As String)
        WriteBookmarkStart(mark)
        WriteParagraph(text, paragraphStyle)
        WriteBookmarkEnd(mark)
    End Sub
#End Region

#Region "New members (ISS)"
    Public Overridable Sub WriteTOCStart()

    End Sub
    Public Overridable Sub WriteTOCEnd()

    End Sub

    ''' <summary>
    ''' Default output is the text, then the page number after one space when requested, then a line
    ''' break.
    ''' </summary>
    Public Overridable Sub WriteTOCItem(ByVal text As String, ByVal hasPageNumber As Boolean, ByVal pageNumber As String, ByVal fillingChar As String, ByVal hyperlinkObj As String, ByVal style As ObraNor.TextStyle)
        WriteStyledText(text, style, ObraNor.TextCoding.Standard)
        If hasPageNumber Then
            WriteStyledText(" " & pageNumber, style, ObraNor.TextCoding.Standard)
        End If
        WriteNewLine()
    End Sub
#End Region


#Region "Abstract functions"
    Public MustOverride ReadOnly Property NeedsTruncation() As Boolean
    Public MustOverride ReadOnly Property HasRowSpan() As Boolean
    Public MustOverride ReadOnly Property HasDirectCreation() As Boolean
    Public MustOverride ReadOnly Property HasXSLTCreation() As Boolean
    Public MustOverride ReadOnly Property HasPictures() As Boolean

    Public MustOverride Function ConvertLength(ByVal logicUnits As Double) As Double

    Public MustOverride Sub WriteDocumentHeader()
    Public MustOverride Sub WriteDocumentFooter()
    Public MustOverride Sub WriteParagraph(ByVal text As String)
    Public MustOverride Sub WriteParagraph(ByVal text As String, ByVal style As TextStyle)
    Public MustOverride Sub WriteParagraph(ByVal text As String, ByVal style As TextStyle, ByVal coding As TextCoding)
    Public MustOverride Sub WriteText(ByVal text As String, Optional ByVal newLine As Boolean = False)
    Public MustOverride Sub WriteStyledText(ByVal text As String, ByVal style As TextStyle, ByVal coding As TextCoding)

    Public MustOverride Sub WriteStyledRaw(ByVal raw As String, ByVal style As TextStyle, Optional ByVal newLine As Boolean = False)
    Public MustOverride Sub WriteNewPage()
    Public MustOverride Sub WriteNewHorizontalBar()
    Public MustOverride Sub WriteNewLine()
    'inserisce "a capo" (uno o più, compresa eventuale interlinea contenuta in styleString)
    Public MustOverride Sub WriteTableHeader()
    Public MustOverride Sub WriteTableHeaderEnd()
    Public MustOverride Sub WriteTableEnd()
    Public MustOverride Sub WriteTableRowStart()


    Public MustOverride Sub WriteTableRowItem(ByVal node As ColumnNode, ByVal isHeader As Boolean, ByVal text As String, ByVal coding As TextCoding)

    Public MustOverride Sub WriteTableRowItemInterspace()
    Public MustOverride Sub WriteTableRowEnd()

    Protected MustOverride Sub WriteChunk(ByVal text As String)
    Protected MustOverride Sub WriteChunkLine(ByVal text As String)

    Public MustOverride Sub WriteRaw(ByVal text As String)

#End Region
End Class
