' Turns the formatter's document-writing calls into spreadsheet cells by driving an ExcelWriter
' over the caller's BinaryWriter. A 1-based cursor, _currentCell, marks where the next value goes.
' Each chunk fills one cell and moves one column right, while line, page and bar breaks move the
' cursor down and back to column 1. Table rows are first gathered into parallel arrays indexed by
' column position and grown by ExpandArrays. WriteTableRow then emits them, typing body cells as
' number, integer or text from the column node stored for each slot. WriteDocumentHeader registers
' the fonts and resets the once-per-document guard, and WriteDocumentFooter appends the closing
' record, so it has to be the final call.
Imports System.IO

Public Class ExcelFormatter
    Inherits XSLTFormatterBase

    ''' <summary>
    ''' Row and Column are 1-based here; ExcelWriter.WriteValue subtracts one when it builds the
    ''' record.
    ''' </summary>
    Private Structure Cell
        Public Row As Integer
        Public Column As Integer
    End Structure

    ''' <summary>
    ''' Position of the next cell. It starts at row 1, column 1 and is moved only by the writing
    ''' methods below, not reset between tables.
    ''' </summary>
    Private _currentCell As Cell
    Private _excelWriter As ExcelWriter
    ''' <summary>
    ''' _headerText, _rowText, _node and _cellStyle are parallel arrays indexed by column position
    ''' and kept at length _nColumns by ExpandArrays; ClearTableData sets all four to Nothing.
    ''' </summary>
    Private _headerText() As String
    Private _rowText() As String
    Private _node() As ColumnNode
    Private _cellStyle() As TextStyle
    ''' <summary>
    ''' Next free slot in _rowText for the body row being gathered; reset by WriteTableRowStart and
    ''' ClearTableData.
    ''' </summary>
    Private _cellCount As Integer
    Private _nColumns As Integer
    ''' <summary>
    ''' Set by the first write after WriteDocumentHeader, so EnsureHeaderAndFooter does its work
    ''' once per document.
    ''' </summary>
    Private _headerAndFooterWritten As Boolean

    ''' <summary>
    ''' The ExcelWriter built here writes its begin-of-file record to writer at once. It does not
    ''' own writer, so ExcelWriter.Close at the footer leaves the stream open for the caller.
    ''' </summary>
    Public Sub New(ByVal writer As BinaryWriter, data As PageData)
        MyBase.New(writer, data)
        _excelWriter = New ExcelWriter(writer)
        _currentCell.Row = 1
        _currentCell.Column = 1
    End Sub

    ''' <summary>
    ''' These flags describe a formatter that builds output by direct calls, with no XSLT step, no
    ''' truncation, no row spans and no pictures.
    ''' </summary>
    Public Overrides ReadOnly Property OutputMethod As String
        Get
            Return "text"
        End Get
    End Property

    Public Overrides ReadOnly Property HasDirectCreation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasXSLTCreation As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property NeedsTruncation As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasRowSpan As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasPictures As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Local definitions"

    ''' <summary>
    ''' Returns "" for Nothing, otherwise the text as given: a cell holds plain text, as
    ''' WriteParagraph writes it.
    ''' </summary>
    Protected Overrides Function GetCleanedText(ByVal text As String, ByVal codification As TextCoding) As String
        If (text Is Nothing) Then
            Return ""
        Else
            Return text
        End If
    End Function

#End Region

    ''' <summary>
    ''' Registers four font table entries in this order, while every cell this class writes passes
    ''' xlsFont0. Clearing the flag makes the next write of this document run EnsureHeaderAndFooter
    ''' again.
    ''' </summary>
    Public Overrides Sub WriteDocumentHeader()
        With _excelWriter
            .SetFont("Arial", 10, ExcelWriter.FontFormatting.xlsNoFormat)
            .SetFont("Arial", 10, ExcelWriter.FontFormatting.xlsBold)
            .SetFont("Arial", 10, ExcelWriter.FontFormatting.xlsBold Or ExcelWriter.FontFormatting.xlsUnderline)
            .SetFont("Courier", 12, ExcelWriter.FontFormatting.xlsItalic)
        End With
        _headerAndFooterWritten = False
    End Sub

    Public Overrides Sub WriteTextStyles(styles As TextStyles, tableStyles As TableStyles)
    End Sub

    ''' <summary>
    ''' Appends the end-of-file record; any cell written after this lands past that record.
    ''' </summary>
    Public Overrides Sub WriteDocumentFooter()
        _excelWriter.Close()
    End Sub

    Public Overrides Sub WriteParagraph(text As String)
        Call WriteParagraph(text, Nothing)
    End Sub

    ' In Excel mode, the paragraph is nothing else than a line of text
    Public Overrides Sub WriteParagraph(ByVal text As String, paragraphStyle As TextStyle)
        ' The given style is dropped and Standard coding is passed on; the next overload ignores
        ' both and writes the text unchanged.
        Call WriteParagraph(text, Nothing, TextCoding.Standard)
    End Sub

    ''' <summary>
    ''' Writes the text as one cell at the cursor, then moves to column 1 of the next row. A Nothing
    ''' text still produces an empty text cell, because ExcelWriter measures it with Len, which
    ''' gives 0.
    ''' </summary>
    Public Overrides Sub WriteParagraph(ByVal text As String, style As TextStyle, ByVal coding As TextCoding)
        EnsureHeaderAndFooter()
        _excelWriter.WriteValue(ExcelWriter.ValueTypes.xlsText, ExcelWriter.CellFont.xlsFont0, ExcelWriter.CellAlignment.xlsLeftAlign, ExcelWriter.CellHiddenLocked.xlsNormal, _currentCell.Row, _currentCell.Column, text)
        _currentCell.Column = 1
        _currentCell.Row += 1
    End Sub

    ''' <summary>
    ''' With newLine, even empty text writes a cell and ends the row; without it, Nothing or ""
    ''' writes nothing and the cursor stays where it is.
    ''' </summary>
    Public Overrides Sub WriteText(ByVal text As String, Optional newLine As Boolean = False)
        Dim cleanText As String = GetCleanedText(text)
        EnsureHeaderAndFooter()
        If newLine Then
            WriteChunkLine(cleanText)
        Else
            If text IsNot Nothing AndAlso text.Length <> 0 Then WriteChunk(cleanText)
        End If
    End Sub

    Public Overrides Sub WriteStyledText(ByVal text As String, style As TextStyle, ByVal coding As TextCoding)
        EnsureHeaderAndFooter()
        If text IsNot Nothing AndAlso text.Length <> 0 Then
            WriteChunk(GetCleanedText(text, coding))
        End If
    End Sub

    ''' <summary>
    ''' Raw text reaches the cell without GetCleanedText, and with newLine an empty raw text still
    ''' occupies a cell.
    ''' </summary>
    Public Overrides Sub WriteStyledRaw(raw As String, style As TextStyle, Optional newLine As Boolean = False)
        EnsureHeaderAndFooter()
        If newLine Then
            WriteChunkLine(raw)
        Else
            WriteChunk(raw)
        End If
    End Sub

    Public Overrides Sub WriteRaw(ByVal raw As String)
        EnsureHeaderAndFooter()
        WriteChunk(raw)
    End Sub

    ''' <summary>
    ''' Adding 3 leaves two empty rows: from row 5 the next write lands on row 8.
    ''' </summary>
    Public Overrides Sub WriteNewPage()
        EnsureHeaderAndFooter()
        _currentCell.Row += 3
        _currentCell.Column = 1
    End Sub

    ''' <summary>
    ''' Adding 2 leaves one empty row between the content before and after the bar.
    ''' </summary>
    Public Overrides Sub WriteNewHorizontalBar()
        EnsureHeaderAndFooter()
        _currentCell.Row += 2
        _currentCell.Column = 1
    End Sub

    ''' <summary>
    ''' If a WriteChunkLine has already moved the cursor to a fresh row, this call leaves that row
    ''' empty.
    ''' </summary>
    Public Overrides Sub WriteNewLine()
        EnsureHeaderAndFooter()
        _currentCell.Row += 1
        _currentCell.Column = 1
    End Sub

    ''' <summary>
    ''' The base call runs first, then the column buffers are emptied so the header starts from zero
    ''' columns.
    ''' </summary>
    Public Overrides Sub WriteTableStart()
        EnsureHeaderAndFooter()
        MyBase.WriteTableStart()
        ClearTableData()
    End Sub

    ''' <summary>
    ''' Builds one spreadsheet row per depth level, from 0 to the maximum depth, and each row
    ''' repeats the visible columns ItemsCountPerRow times. A node appears on the row of its own
    ''' depth, and a visible leaf from a shallower level gets an empty placeholder so deeper cells
    ''' stay under the right column. With maximum depth 1, leaf A and parent B with leaves B1 and
    ''' B2, row 0 holds A and B, and row 1 holds an empty cell, B1 and B2. Nothing is written when
    ''' Packager or its Columns is Nothing.
    ''' </summary>
    Public Overrides Sub WriteTableHeader()
        If True Then
            If (Packager IsNot Nothing) AndAlso (Packager.Columns IsNot Nothing) Then
                Dim maximumDepth As Integer
                Dim i As Integer
                Dim j As Integer
                Dim k As Integer
                Dim currentNode As ColumnNode
                Dim currentDepth As Integer
                Dim node As ColumnNode

                maximumDepth = Packager.GetMaximumDepth()
                WriteTableHeaderStart()
                For j = 0 To maximumDepth
                    WriteTableHeaderRowStart()
                    For k = 1 To ItemsCountPerRow
                        For i = 0 To Packager.Count - 1
                            node = Packager(i)
                            currentDepth = Packager.GetNodeDepth(i)
                            If node.Visible Then
                                If currentDepth = j Then
                                    WriteTableHeaderRowItem(node)
                                ElseIf currentDepth < j AndAlso node.VisibleChildrenCount = 0 Then
                                    currentNode = ColumnNode.CreateAsEmpty(node)
                                    WriteTableHeaderRowItem(currentNode)
                                End If
                            End If
                        Next
                    Next
                    WriteTableHeaderRowEnd()
                Next
                WriteTableHeaderEnd()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts from empty buffers; WriteTableRowStart then makes _rowText an empty array because
    ''' _nColumns is 0.
    ''' </summary>
    Public Overrides Sub WriteTableHeaderStart()
        MyBase.WriteTableHeaderStart()
        ClearTableData()
        WriteTableRowStart()
    End Sub

    Public Overrides Sub WriteTableHeaderEnd()
    End Sub

    ''' <summary>
    ''' Each header item goes to slot _nColumns, so the arrays grow by one per item and hold the
    ''' header texts in call order.
    ''' </summary>
    Public Overrides Sub WriteTableHeaderRowItem(node As ColumnNode)
        MyBase.WriteTableHeaderRowItem(node)
        ExpandArrays(_nColumns, node)
    End Sub

    ''' <summary>
    ''' Each header level is emitted from its own items only, so the buffers are cleared for each
    ''' level.
    ''' </summary>
    Public Overrides Sub WriteTableHeaderRowStart()
        ClearTableData()
    End Sub

    ''' <summary>
    ''' Header cells are written as text whatever the column's content type.
    ''' </summary>
    Public Overrides Sub WriteTableHeaderRowEnd()
        Call WriteTableRow(True, _headerText, _cellStyle)
    End Sub

    ''' <summary>
    ''' Writes an empty text cell at column 1 of the row after the last table row, then moves down
    ''' one more row.
    ''' </summary>
    Public Overrides Sub WriteTableEnd()
        WriteChunkLine("")
    End Sub

    ''' <summary>
    ''' Only _rowText and _cellCount are reset. _node and _cellStyle keep their slots from the
    ''' header, and WriteTableRow needs _node to type the body cells.
    ''' </summary>
    Public Overrides Sub WriteTableRowStart()
        ReDim _rowText(_nColumns - 1)
        _cellCount = 0
    End Sub

    Public Overrides Sub WriteTableRowItemInterspace()
    End Sub

    ''' <summary>
    ''' ExpandArrays overwrites slot _cellCount of all four arrays with this node's header data,
    ''' growing them if the row is wider than the header. The next two lines then replace the text
    ''' and style with the cell's own, so _node(i) ends up holding the node of the i-th body cell.
    ''' </summary>
    Public Overrides Sub WriteTableRowItem(node As ColumnNode, isHeader As Boolean, text As String, ByVal coding As TextCoding)
        ExpandArrays(_cellCount, node)
        _rowText(_cellCount) = GetCleanedText(text, coding)
        _cellStyle(_cellCount) = node.CellStyle
        _cellCount += 1
    End Sub

    ''' <summary>
    ''' The whole _rowText is written, so slots not filled since WriteTableRowStart still produce a
    ''' cell each and keep later columns aligned.
    ''' </summary>
    Public Overrides Sub WriteTableRowEnd()
        Call WriteTableRow(False, _rowText, _cellStyle)
    End Sub

    Public Overrides Sub WriteTableRowItemUpper(node As ColumnNode)

    End Sub

    Public Overrides Sub WriteTableRowItemContent(node As ColumnNode, text As String)

    End Sub

    Public Overrides Sub WriteTableRowItemBottom(node As ColumnNode)

    End Sub

    Public Overrides Function GetTableBorderWidth() As Double
        Return 10
    End Function

    Public Overrides Function GetTableIntercolumnWidth() As Double
        Return 20
    End Function

    ''' <summary>
    ''' Scales by 1440/25.4: an input of 25.4 returns 1440, and 10 returns about 566.93.
    ''' </summary>
    Public Overrides Function ConvertLength(v As Double) As Double
        Return v * 1440 / 25.4
    End Function

#Region "Helper functions"

    ''' <summary>
    ''' The flag is set before the two calls, so anything they write through the public methods
    ''' cannot re-enter this block.
    ''' </summary>
    Private Sub EnsureHeaderAndFooter()
        If _headerAndFooterWritten = False Then
            _headerAndFooterWritten = True
            WriteNotes()
            WriteHeaderAndFooter()
        End If
    End Sub

    Private Sub WriteNotes()
    End Sub

    Private Sub WriteHeaderAndFooter()
    End Sub

    ''' <summary>
    ''' When position is at or past _nColumns, all four arrays grow to position + 1 slots and keep
    ''' their contents; with _nColumns 2 and position 2 they go from two to three slots. The first
    ''' growth after ClearTableData creates one-slot arrays, sized for position 0. The slot then
    ''' receives the node's shown header, its header style and the node itself.
    ''' </summary>
    Private Sub ExpandArrays(ByVal position As Integer, ByVal node As ColumnNode)
        If position >= _nColumns Then
            _nColumns = position + 1
            If _headerText Is Nothing Then
                ReDim _rowText(0 To 0)
                ReDim _headerText(0 To 0)
                ReDim _cellStyle(0 To 0)
                ReDim _node(0 To 0)
            Else
                ReDim Preserve _rowText(0 To _nColumns - 1)
                ReDim Preserve _headerText(0 To _nColumns - 1)
                ReDim Preserve _cellStyle(0 To _nColumns - 1)
                ReDim Preserve _node(0 To _nColumns - 1)
            End If
        End If
        _rowText(position) = node.ShownHeader
        _headerText(position) = node.ShownHeader
        _cellStyle(position) = node.HeaderStyle
        _node(position) = node
    End Sub

    ''' <summary>
    ''' Resets all per-table buffers, which WriteTableStart, WriteTableHeaderStart and
    ''' WriteTableHeaderRowStart rely on to start from zero columns.
    ''' </summary>
    Private Sub ClearTableData()
        _headerText = Nothing
        _rowText = Nothing
        _cellStyle = Nothing
        _node = Nothing
        _cellCount = 0
        _nColumns = 0
    End Sub

    Private Sub StartTableRow(ByVal nColumns As Integer)
    End Sub

    Private Sub CompleteTableRow(ByVal nColumns As Integer)
    End Sub

    ''' <summary>
    ''' Writes texts left to right from the cursor column, then WriteChunkLine("") adds an empty
    ''' text cell after the last value and moves to column 1 of the next row. For three texts at row
    ''' 4, the values land in columns 1 to 3, the empty cell in column 4, and the cursor ends at row
    ''' 5, column 1. Body rows read _node(i) for each slot, so _node must be at least as long as
    ''' texts.
    ''' </summary>
    Private Sub WriteTableRow(ByVal isRowHeader As Boolean, ByVal texts() As String, styles() As TextStyle)

        If texts IsNot Nothing Then
            Dim i As Integer
            Dim c As Integer = texts.Length()

            StartTableRow(c)

            If isRowHeader Then
                For i = 0 To c - 1
                    WriteRaw(texts(i))
                Next
            Else
                For i = 0 To c - 1
                    ' Number columns become floating-point cells, IntegerA columns become integer
                    ' cells (or number cells when out of range), and any other content stays text.
                    Select Case _node(i).Content
                        Case ColumnNode.ContentType.Number
                            WriteNumber(texts(i))
                        Case ColumnNode.ContentType.IntegerA
                            WriteInteger(texts(i))
                        Case Else
                            WriteRaw(texts(i))
                    End Select
                Next
            End If

            WriteChunkLine("")

            CompleteTableRow(c)

        End If
    End Sub

#End Region

    Public Sub IncludeTextFile(ByVal filePath As String)
    End Sub

    Public Overrides Sub SetTabs(values() As Double)
        MyBase.SetTabs(values)
    End Sub

    Public Overrides Sub WriteTabbedText(ByVal text As String)
        Call WriteTabbedText(text, Nothing)
    End Sub

    ''' <summary>
    ''' CurrentTab counts the cells written in the current tabbed row and wraps to 0 once it reaches
    ''' TabWidths.Length, so TabWidths must not be Nothing. With three tab widths, each call fills
    ''' one column and the third call moves to the next row.
    ''' </summary>
    Public Overrides Sub WriteTabbedText(ByVal text As String, style As TextStyle)
        Dim width As Double = 0
        Dim i As Integer
        EnsureHeaderAndFooter()
        If (CurrentTab = TabWidths.Length) Then CurrentTab = 0
        If (CurrentTab = 0) Then
            For i = 0 To TabWidths.Length - 1
                width += TabWidths(i)
            Next
        End If
        WriteChunk(GetCleanedText(text))
        CurrentTab += 1
        If (CurrentTab = TabWidths.Length) Then
            WriteNewLine()
        End If
    End Sub

    ''' <summary>
    ''' Only Infinity and NaN have replacements; other codes return Nothing.
    ''' </summary>
    Public Overrides Function SymbolString(code As SymbolCodes) As String
        Select Case code
            Case SymbolCodes.Infinity
                Return "\u8734"
            Case SymbolCodes.NaN
                Return "!"
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub WriteInteger(ByVal text As String)
        Dim intValue As Integer

        ' Val reads only the leading numeric part and gives 0 for text that does not start
        ' with a number. ExcelWriter stores an integer cell as a Short, which the sheet reads
        ' unsigned, so values outside 0..32767 are written as a number cell.
        intValue = CInt(Val(text))
        EnsureHeaderAndFooter()
        ' CInt rounds half to even and raises an OverflowException outside the Integer range. So
        ' "2.5" gives an integer cell of 2, "3.5" gives 4, and "40000" gives a number cell.
        _excelWriter.WriteValue(If(intValue < 0 OrElse intValue > Short.MaxValue, ExcelWriter.ValueTypes.xlsNumber, ExcelWriter.ValueTypes.xlsInteger), ExcelWriter.CellFont.xlsFont0, ExcelWriter.CellAlignment.xlsLeftAlign, ExcelWriter.CellHiddenLocked.xlsNormal, _currentCell.Row, _currentCell.Column, intValue)
        _currentCell.Column += 1
    End Sub

    Private Sub WriteNumber(ByVal text As String)
        Dim doubleValue As Double

        ' Val reads a period as the decimal point in every culture and skips spaces, so "1 234.5"
        ' gives 1234.5, "1,5" gives 1 and "" gives 0.
        doubleValue = Val(text)
        EnsureHeaderAndFooter()
        _excelWriter.WriteValue(ExcelWriter.ValueTypes.xlsNumber, ExcelWriter.CellFont.xlsFont0, ExcelWriter.CellAlignment.xlsLeftAlign, ExcelWriter.CellHiddenLocked.xlsNormal, _currentCell.Row, _currentCell.Column, doubleValue)
        _currentCell.Column += 1
    End Sub

    ''' <summary>
    ''' Unlike the public writers, WriteChunk and WriteChunkLine do not call EnsureHeaderAndFooter;
    ''' their callers do that first.
    ''' </summary>
    Protected Overrides Sub WriteChunk(ByVal text As String)
        _excelWriter.WriteValue(ExcelWriter.ValueTypes.xlsText, ExcelWriter.CellFont.xlsFont0, ExcelWriter.CellAlignment.xlsLeftAlign, ExcelWriter.CellHiddenLocked.xlsNormal, _currentCell.Row, _currentCell.Column, text)
        _currentCell.Column += 1
    End Sub

    ''' <summary>
    ''' Writes the same text record as WriteChunk, but the cursor moves to column 1 of the next row
    ''' instead of one column right.
    ''' </summary>
    Protected Overrides Sub WriteChunkLine(ByVal text As String)
        _excelWriter.WriteValue(ExcelWriter.ValueTypes.xlsText, ExcelWriter.CellFont.xlsFont0, ExcelWriter.CellAlignment.xlsLeftAlign, ExcelWriter.CellHiddenLocked.xlsNormal, _currentCell.Row, _currentCell.Column, text)
        _currentCell.Column = 1
        _currentCell.Row += 1
    End Sub


    Public Overrides Sub WriteBullet(bulletCode As BulletCodes, code As HierarchicalTreeCodes)
    End Sub

End Class      'ExcelFormatter
