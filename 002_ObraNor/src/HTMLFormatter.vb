''' <summary>
''' Renders a document as HTML on the stream writer given to the constructor. Callers open with
''' WriteDocumentHeader, make content calls and close with WriteDocumentFooter; each content call
''' writes its tags at once. Text passes through GetCleanedText, and font flags become nested
''' B/I/S/U tags built by GetStyleCode. Tables come from the ColumnPackager's column tree: the
''' header gets one row per tree depth with COLSPAN/ROWSPAN cells, then each data cell is one TD.
''' Base-class state (CurrentTab, TabWidths, BulletCounter) carries position between calls for
''' tabbed lines and nested lists.
''' </summary>
Public Class HTMLFormatter
    Inherits XSLTFormatterBase

    Public Const USES_DIRECT_OUTPUT As Boolean = True

    Public Sub New(ByVal streamWriter As System.IO.StreamWriter, ByVal data As PageData)
        MyBase.New(streamWriter, data)
    End Sub

    Public Overrides ReadOnly Property HasXSLTCreation() As Boolean
        Get
            Return False
        End Get
    End Property
#Region "New members (ISS)"

#End Region


#Region "Implementations"
    Public Overrides ReadOnly Property HasRowSpan() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property NeedsTruncation() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property HasPictures() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property OutputMethod() As String
        Get
            Return "html"
        End Get
    End Property
    ''' <summary>
    ''' Lengths pass through unchanged, so tab widths stay in logical units and WriteTabbedText
    ''' reads them as character counts.
    ''' </summary>
    Public Overrides Function ConvertLength(ByVal v As Double) As Double
        Return v * 1
    End Function

    ''' <summary>
    ''' Opens HTML, HEAD and BODY; WriteDocumentFooter closes BODY and HTML, so the two must be
    ''' called as a pair around all content.
    ''' </summary>
    Public Overrides Sub WriteDocumentHeader()
        Me.Writer.WriteLine("<HTML>")
        Me.Writer.WriteLine("<HEAD>")
        Me.Writer.WriteLine("<TITLE>" & Me.PageData.Title & "</TITLE>")
        Me.Writer.WriteLine("</HEAD>")
        Me.Writer.WriteLine("<BODY>")
    End Sub

    Public Overrides Sub WriteDocumentFooter()
        Me.Writer.WriteLine("</BODY>")
        Me.Writer.WriteLine("</HTML>")
    End Sub

    ''' <summary>
    ''' Without a style the paragraph is always left-aligned and the text is cleaned with the
    ''' standard coding.
    ''' </summary>
    Public Overrides Sub WriteParagraph(ByVal text As String)
        Me.Writer.WriteLine("<p align=""left"">")
        Me.Writer.WriteLine(GetCleanedText(text))
        Me.Writer.WriteLine("</p>")
    End Sub
    Public Overrides Sub WriteParagraph(ByVal text As String, ByVal style As TextStyle)
        WriteParagraph(text, style, ObraNor.TextCoding.Standard)
    End Sub
    ''' <summary>
    ''' The paragraph attributes come from GetParagraphStyleCode, and the body is written by
    ''' WriteStyledText so that font tags sit inside the p element.
    ''' </summary>
    Public Overrides Sub WriteParagraph(ByVal text As String, ByVal style As TextStyle, ByVal coding As ObraNor.TextCoding)
        Dim buf As String = GetParagraphStyleCode(style)
        Me.Writer.WriteLine("<p" & buf & ">")
        WriteStyledText(text, style, coding)
        Me.Writer.WriteLine("</p>")
    End Sub
    ''' <summary>
    ''' A null style gives an empty string and a bare p tag. Center gives ' ALIGN="center"'. An
    ''' alignment outside the four cases leaves ps Nothing and gives ALIGN="".
    ''' </summary>
    Private Function GetParagraphStyleCode(ByVal paragraphStyle As TextStyle) As String
        Dim ps As String = Nothing
        Dim buf As String = ""

        If paragraphStyle IsNot Nothing Then
            Select Case paragraphStyle.Alignment
                Case ParagraphAlignmentCodes.Left : ps = "left"
                Case ParagraphAlignmentCodes.Right : ps = "right"
                Case ParagraphAlignmentCodes.Justify : ps = "justify"
                Case ParagraphAlignmentCodes.Center : ps = "center"
            End Select
            buf &= " ALIGN=""" & ps & """"
        End If

        Return buf
    End Function
    Public Overrides Sub WriteText(ByVal text As String, Optional ByVal newLine As Boolean = False)
        Dim cleanedText As String = GetCleanedText(text)
        ' With newLine the break tag goes on the same output line as the text.
        If newLine Then
            Me.Writer.WriteLine(cleanedText & "<BR/>")
        Else
            Me.Writer.Write(cleanedText)
        End If
    End Sub

    Public Overrides Sub WriteStyledText(ByVal text As String, ByVal style As TextStyle, ByVal coding As ObraNor.TextCoding)
        Dim lead As String
        Dim term As String
        Dim cleanedText As String

        lead = GetStyleCode(style, False)
        term = GetStyleCode(style, True)
        cleanedText = GetCleanedText(text)

        ' Text is wrapped only when the style sets at least one of the four font flags; otherwise
        ' lead is Nothing and the cleaned text is written bare.
        If lead IsNot Nothing AndAlso lead.Length > 0 Then
            cleanedText = lead & cleanedText & term
        End If

        Me.Writer.WriteLine(cleanedText)
    End Sub

    ''' <summary>
    ''' Opening tags are appended in the order B, I, S, U, and closing tags are prepended, so they
    ''' nest correctly. For Bold and Italic, lead is "&lt;B&gt;&lt;I&gt;" and term is
    ''' "&lt;/I&gt;&lt;/B&gt;". Callers call it twice, once for each half.
    ''' </summary>
    Private Function GetStyleCode(ByVal style As TextStyle, ByVal ending As Boolean) As String
        Dim lead As String = Nothing
        Dim term As String = Nothing

        If style IsNot Nothing Then
            If (style.FontStyle And System.Drawing.FontStyle.Bold) <> 0 Then
                lead &= "<B>"
                term = "</B>" & term
            End If
            If (style.FontStyle And System.Drawing.FontStyle.Italic) <> 0 Then
                lead &= "<I>"
                term = "</I>" & term
            End If
            If (style.FontStyle And System.Drawing.FontStyle.Strikeout) <> 0 Then
                lead &= "<S>"
                term = "</S>" & term
            End If
            If (style.FontStyle And System.Drawing.FontStyle.Underline) <> 0 Then
                lead &= "<U>"
                term = "</U>" & term
            End If
        End If
        Return IIf(ending, term, lead)

    End Function

    ''' <summary>
    ''' HTML output has no pages, so a page break is shown as a horizontal rule, the same mark
    ''' WriteNewHorizontalBar writes.
    ''' </summary>
    Public Overrides Sub WriteNewPage()
        Me.Writer.WriteLine("<HR/>")

    End Sub

    Public Overrides Sub WriteNewHorizontalBar()
        Me.Writer.WriteLine("<HR/>")
    End Sub

    Public Overrides Sub WriteNewLine()
        Me.Writer.WriteLine("<BR/>")
    End Sub

    ''' <summary>
    ''' Unlike WriteStyledText, the raw string is not cleaned, so any markup in it reaches the
    ''' output as is. The optional break is written on its own line after it.
    ''' </summary>
    Public Overrides Sub WriteStyledRaw(ByVal raw As String, ByVal style As ObraNor.TextStyle, Optional ByVal newLine As Boolean = False)
        Dim lead As String
        Dim term As String
        lead = GetStyleCode(style, False)
        term = GetStyleCode(style, True)
        If lead IsNot Nothing AndAlso lead.Length > 0 Then
            raw = lead & raw & term
        End If
        Me.Writer.WriteLine(raw)
        If newLine Then
            Me.WriteNewLine()
        End If
    End Sub
    Public Overrides Sub WriteRaw(ByVal raw As String)
        Me.Writer.WriteLine(raw)
    End Sub
    ''' <summary>
    ''' Scrive inizio vera e propria della tabella
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub WriteTableStart()
        ' The centered paragraph opened here is closed by WriteTableEnd after the table, so the
        ' two calls must be paired.
        Me.Writer.WriteLine("<P ALIGN=""center"">")
        Me.Writer.WriteLine("<TABLE BORDER=""1"">")
    End Sub

    ''' <summary>
    ''' Scrive riga header della tabella
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub WriteTableHeader()
        Dim j As Integer
        Dim i As Integer
        Dim node As ColumnNode
        Dim dep As Integer
        Dim maxDepth As Integer

        ' Always True, so the recursive path below is the only one taken.
        Dim doRicorsivo As Boolean = True 'NON PASSARE ALTRO VALORE

        If doRicorsivo Then
            'Invoca ricorsivamente WriteRowItem fino a coprire tutti gli header della tabella
            If (Me.Packager IsNot Nothing AndAlso Me.Packager.Columns IsNot Nothing) Then
                ' Each depth level of the column tree becomes one header row. For each level the
                ' whole column list is repeated ItemsCountPerRow times. With maxDepth 1 and two
                ' items per row, two TR rows are written, each listing that level's visible nodes
                ' twice. Nothing is written when there is no packager or no columns.
                maxDepth = Me.Packager.GetMaximumDepth()
                For i = 0 To maxDepth
                    WriteTableHeaderStart()
                    For j = 1 To Me.ItemsCountPerRow
                        For k As Integer = 0 To Packager.Count - 1
                            node = Packager(k)
                            dep = Packager.GetNodeDepth(k)
                            'Visualizza nodo se visibile ed al livello i-mo
                            If node.Visible AndAlso dep = i Then
                                WriteTableHeaderRowItem(node)
                            End If
                        Next
                    Next
                    WriteTableHeaderEnd()
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Scrive inizio della riga di caption
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub WriteTableHeaderStart()
        ' The base call runs first, then the TR opening that WriteTableHeaderEnd closes through
        ' WriteTableRowEnd.
        MyBase.WriteTableHeaderStart()
        Me.WriteTableRowStart()
    End Sub
    Public Overrides Sub WriteTableHeaderRowItem(ByVal node As ColumnNode)
        MyBase.WriteTableHeaderRowItem(node)
        ' The cell shows ShownHeader, but whether a cell is written at all depends on Header.
        Dim text As String = GetCleanedText(node.ShownHeader)
        Dim rowspan As Integer = 1
        Dim colspan As Integer = 1
        Dim s As String


        With (node)
            If (.Header.Length = 0) Then
                ' A node with an empty Header writes no cell at all.
                Exit Sub
            Else
                If (.VisibleChildrenCount <> 0) Then
                    ' A parent spans its visible children in one row.
                    colspan = .VisibleChildrenCount
                    rowspan = 1
                Else
                    ' A leaf spans the rows from its depth down to the deepest level. With
                    ' maxDepth 2, a leaf at depth 0 gets ROWSPAN 3, which fills the rows where
                    ' WriteTableHeader skips it.
                    rowspan = 1 + node.Packager.GetMaximumDepth() - node.Packager.GetNodeDepth(node.Packager.IndexOf(node))
                End If
                s = "<TH COLSPAN=""" & colspan.ToString & """ ROWSPAN=""" & rowspan.ToString & """>"
                ' A blank header becomes "." so the cell still has content.
                If text Is Nothing OrElse Microsoft.VisualBasic.Trim(text).Length = 0 Then
                    text = "."
                End If
                s &= "<DIV ALIGN=""center"">" & text & "</DIV></TH>"
            End If
        End With

        Writer.WriteLine(s)
    End Sub
    Public Overrides Sub WriteTableHeaderEnd()
        Me.WriteTableRowEnd()
    End Sub
    Public Overrides Sub WriteTableEnd()

        Me.Writer.WriteLine("</TABLE>")
        Me.Writer.WriteLine("</P>")

    End Sub
    Public Overrides Sub WriteTableRowStart()

        Me.Writer.WriteLine("<TR>")

    End Sub
    Public Overrides Sub WriteTableRowEnd()

        ' The leading line break keeps the closing tag off the line of text written earlier with
        ' Write.
        Me.Writer.WriteLine(vbCrLf & "</TR>")

    End Sub

    ''' <summary>
    ''' HTML rows get no spacer cells between items.
    ''' </summary>
    Public Overrides Sub WriteTableRowItemInterspace()

    End Sub

    'Scrive spazio prefissato a tag del testo contenuto
    Public Overrides Sub WriteTableRowItem(ByVal node As ColumnNode, ByVal isHeader As Boolean, ByVal text As String, ByVal coding As TextCoding)
        ' Cell text is always escaped, whatever its coding; only the non-breaking space that
        ' WriteTableItem puts in an empty cell is written raw.
        WriteTableItem(node, text, False, coding)

    End Sub

    Private Sub WriteTableItem(ByVal node As ColumnNode, ByVal text As String, ByVal isRaw As Boolean, ByVal coding As ObraNor.TextCoding)
        Dim align As String = Nothing
        Dim space As String
        Dim cleanedText As String

        ' An empty cell gets a raw non-breaking space so the cell still has content.
        If (text Is Nothing OrElse text.Length = 0) Then
            text = "&nbsp;"
            isRaw = True
        End If
        If (node.CellStyle IsNot Nothing) Then
            ' Only center and right produce an ALIGN attribute; any other alignment falls back to
            ' a plain TD.
            Select Case node.CellStyle.Alignment
                Case ParagraphAlignmentCodes.Center : align = "center"
                Case ParagraphAlignmentCodes.Right : align = "right"
            End Select

        End If
        If (align IsNot Nothing) Then
            space = "<TD ALIGN=""" & align & """>"
        Else
            space = "<TD>"
        End If

        If isRaw Then
            Me.Writer.WriteLine(space)
            Me.Writer.Write(text)
            Me.Writer.WriteLine("</TD>")
        Else
            ' Escaped text is written on one line with its tags, while raw text is spread over
            ' three lines.
            cleanedText = GetCleanedText(text, coding)
            space &= cleanedText & "</TD>"
            Me.Writer.WriteLine(space)
        End If
    End Sub
#End Region
#Region "Default Tabulated interface members"
    Public Overrides Sub WriteTabbedText(ByVal text As String)
        ' Passes a typed Nothing to pick the styled overload. Tab widths must already be set
        ' through SetTabs or the indexer.
        Me.WriteTabbedText(text, DirectCast(Nothing, TextStyle))
    End Sub

    Public Overrides Sub WriteTabbedText(ByVal text As String, ByVal style As ObraNor.TextStyle)
        Dim spaces As String = ""
        Dim cut As Integer
        Dim i As Integer
        ' When the previous call used the last tab, the position wraps to the first column, so no
        ' exception is raised for extra calls.
        If Me.CurrentTab = Me.TabWidths.Length Then
            CurrentTab = 0
        End If
        If Me.CurrentTab < Me.TabWidths.Length Then
            ' Widths count characters. For width 10, "abc" is followed by 7 "&nbsp;"; longer text
            ' is cut to 10 characters.
            cut = CInt(Me.ConvertLength(Me.TabWidths(CurrentTab)))
            If text.Length < cut Then
                For i = 1 To cut - text.Length
                    spaces &= "&nbsp;"
                Next
            Else
                text = text.Substring(0, cut)
            End If
        End If
        ' Padding is added after cleaning, so the non-breaking space entities are not escaped.
        Me.Writer.Write(Me.GetCleanedText(text) & spaces)
        Me.CurrentTab += 1
        ' A break is written after the last column so the next call starts a new line.
        If Me.CurrentTab = Me.TabWidths.Length Then
            Me.WriteNewLine()
        End If
    End Sub
#End Region

#Region "Bullet implementation"


    Public Overrides Sub WriteBullet(ByVal bulletCode As BulletCodes, ByVal code As HierarchicalTreeCodes)
        ' The base call moves BulletCounter first, so Level and Index here reflect the new
        ' position.
        MyBase.WriteBullet(bulletCode, code)
        Dim fromState As Integer = Me.BulletCounter.Level
        Dim isBulletText As Boolean = Me.BulletCounter.Index > 0
        ' A positive Index means an earlier item is still open, so it is closed before anything
        ' else is written.
        If isBulletText Then
            Me.Writer.Write("</li>")
            Me.Writer.Write(vbCrLf)
        End If
        Select Case code
            Case ObraNor.HierarchicalTreeCodes.SameLevel
                Me.Writer.Write("<li>")

            Case ObraNor.HierarchicalTreeCodes.InnerLevel
                ' A deeper level opens a nested list and its first item together.
                Me.Writer.Write("<ul>")
                Me.Writer.Write("<li>")

            Case ObraNor.HierarchicalTreeCodes.OuterLevel
                ' Going out one level closes only the list; no new item is opened here.
                Me.Writer.Write("</ul>")

            Case ObraNor.HierarchicalTreeCodes.ResetLevel
                ' Writes one closing ul for each level counted by Level after the move.
                For i As Integer = fromState To 1 Step -1
                    Me.Writer.Write("</ul>")
                Next
        End Select
    End Sub
#End Region
#Region "Bookmark implementation"
    'API Bookmark writing
    Public Overrides Sub WriteBookmarkStart(ByVal mark As String)
        ' Writes an anchor named mark, so links to "#mark" can reach it.
        Me.Writer.Write("<a name=""" & System.Net.WebUtility.HtmlEncode(mark) & """>")
    End Sub
    ''' <summary>
    ''' Closes the anchor opened by WriteBookmarkStart.
    ''' </summary>
    Public Overrides Sub WriteBookmarkEnd(ByVal mark As String)
        Me.Writer.Write("</a>")
    End Sub
    Public Overrides Sub WriteStyledBookmark(ByVal text As String, ByVal style As ObraNor.TextStyle, ByVal mark As String)
        ' The anchor is placed inside the p element rather than around it, so styled text and
        ' anchor share one paragraph.
        Me.Writer.WriteLine("<p" & GetParagraphStyleCode(style) & ">")
        Me.WriteBookmarkStart(mark)
        Me.WriteStyledText(text, style, ObraNor.TextCoding.Standard)
        Me.WriteBookmarkEnd(mark)
        Me.Writer.WriteLine("</p>")
    End Sub
#End Region
End Class
