Imports System.Drawing
Imports System.Text

Public Class ExcelTests

    ''' <summary>
    ''' Reads back the cells of the Workbook stream: (zero-based row, column) to value. When styles
    ''' is given, it gets each cell's font weight, font colour, format and background colour.
    ''' </summary>
    Private Shared Function ReadCells(ByVal file As String, Optional ByVal styles As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, Object)
        Dim data As Byte()
        ' The workbook is a compound file; only its stream named Workbook is copied into memory,
        ' so records can be read by byte offset after the file is closed.
        Using root = OpenMcdf.RootStorage.OpenRead(file), stream = root.OpenStream("Workbook"), copy As New MemoryStream()
            stream.CopyTo(copy)
            data = copy.ToArray()
        End Using
        Dim strings As New List(Of String), cells As New Dictionary(Of String, Object)
        Dim fonts As New List(Of String), xfs As New List(Of Integer()), formats As New Dictionary(Of Integer, String)
        Dim i As Integer = 0
        ' Each record is a 2-byte type and a 2-byte body length, followed by the body. The loop
        ' stops once fewer than four bytes remain for a header.
        Do While i + 4 <= data.Length
            Dim type As Integer = BitConverter.ToUInt16(data, i), length As Integer = BitConverter.ToUInt16(data, i + 2)
            Dim p As Integer = i + 4
            ' Cell records start with a 2-byte row and a 2-byte column, which become a zero-based
            ' key such as "0,1". Bodies shorter than four bytes get an empty key.
            Dim key As String = If(length >= 4, BitConverter.ToUInt16(data, p) & "," & BitConverter.ToUInt16(data, p + 2), "")
            Select Case type
                ' Font entries keep the word at body offset 6, then the word at offset 4. The test
                ' reads them as weight, then colour, for example "700 10".
                Case &H31 : fonts.Add(BitConverter.ToUInt16(data, p + 6) & " " & BitConverter.ToUInt16(data, p + 4))
                ' Style entries keep the font index, the format index and a 7-bit field taken from
                ' bits 7 to 13 of the word at offset 18, which is read back as the background
                ' colour.
                Case &HE0 : xfs.Add({BitConverter.ToUInt16(data, p), BitConverter.ToUInt16(data, p + 2), (BitConverter.ToUInt16(data, p + 18) >> 7) And &H7F})
                ' Format strings are keyed by their index. The text is single-byte; its length
                ' comes from offset 2 and its characters start at offset 5.
                Case &H41E : formats(BitConverter.ToUInt16(data, p)) = Encoding.GetEncoding(28591).GetString(data, p + 5, BitConverter.ToUInt16(data, p + 2))
                Case &HFC ' SST
                    ' Shared strings start eight bytes into the body, and offset 4 holds how many
                    ' follow. Each is a 2-byte character count, then an option byte whose bit 0
                    ' marks two-byte characters, then the characters.
                    Dim q As Integer = p + 8
                    For n As Integer = 1 To BitConverter.ToInt32(data, p + 4)
                        Dim chars As Integer = BitConverter.ToUInt16(data, q)
                        Dim wide As Boolean = (data(q + 2) And 1) = 1
                        strings.Add(If(wide, Encoding.Unicode.GetString(data, q + 3, chars * 2), Encoding.GetEncoding(28591).GetString(data, q + 3, chars)))
                        q += 3 + If(wide, chars * 2, chars)
                    Next
                Case &H14, &H15
                    ' An empty header or footer record has no body, so it leaves no entry.
                    If length > 0 Then
                        Dim chars As Integer = BitConverter.ToUInt16(data, p)
                        Dim wide As Boolean = (data(p + 2) And 1) = 1
                        cells(If(type = &H14, "header", "footer")) = If(wide, Encoding.Unicode.GetString(data, p + 3, chars * 2), Encoding.GetEncoding(28591).GetString(data, p + 3, chars))
                    End If
                ' A string cell holds, at offset 6, an index into the shared strings read earlier,
                ' so those strings must come before their cells in the stream.
                Case &HFD : cells(key) = strings(BitConverter.ToInt32(data, p + 6))
                Case &H203 : cells(key) = BitConverter.ToDouble(data, p + 6)
                Case &H27E
                    ' In this compact number, bit 1 set means the upper 30 bits are a signed
                    ' integer; otherwise they are the top 30 bits of a double. Bit 0 set divides
                    ' the result by 100. For 42 written as an integer, rk is 42 << 2 Or 2 = 170,
                    ' and 170 >> 2 gives 42.
                    Dim rk As Integer = BitConverter.ToInt32(data, p + 6)
                    Dim value As Double = If((rk And 2) = 2, CDbl(rk >> 2), BitConverter.Int64BitsToDouble(CLng(rk And &HFFFFFFFC) << 32))
                    cells(key) = If((rk And 1) = 1, value / 100, value)
            End Select
            ' Styles are recorded only for the three cell kinds handled above. The cell's style
            ' index sits at body offset 4.
            If styles IsNot Nothing AndAlso (type = &HFD OrElse type = &H203 OrElse type = &H27E) Then
                ' Font index 4 is never used, so the fifth FONT record has index 5.
                Dim xf As Integer() = xfs(BitConverter.ToUInt16(data, p + 4))
                styles(key) = fonts(If(xf(0) > 4, xf(0) - 1, xf(0))) & " " & If(formats.ContainsKey(xf(1)), formats(xf(1)), CStr(xf(1))) & " " & xf(2)
            End If
            ' The next record begins right after this body, whatever its type.
            i = p + length
        Loop
        Return cells
    End Function

    <Fact>
    Public Sub WritesAWorkbookWithTextNumbersDatesAndStyles()
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "prova.xls")
        Dim w As New ExcelBIFF8Writer(file)
        ' GetFont and GetStyle return indexes; WriteCell takes the style index as its last
        ' argument.
        Dim bold As Integer = w.GetFont("Arial", 10, FontStyle.Bold Or FontStyle.Italic, True, Color.Red)
        Dim yellow As Integer = w.GetStyle(bold, ParagraphAlignmentCodes.Left, True, Color.Yellow)
        Dim italic As Integer = w.GetFont("Arial", 10, FontStyle.Italic Or FontStyle.Strikeout, False, Color.Black)
        Dim decimals As Integer = w.GetStyle(italic, ParagraphAlignmentCodes.Right, "#,##0.000", False, Color.White)
        ' WriteCell rows and columns are one-based, so (1, 1) is read back under key "0,0".
        w.WriteCell(1, 1, "Città è più", yellow)
        w.WriteCell(1, 2, 42)
        w.WriteCell(2, 1, 3.25, decimals)
        ' A date is stored as its OLE Automation number, which is why the assertion below compares
        ' with ToOADate.
        w.WriteCell(2, 2, New Date(2026, 12, 15))
        w.WriteCell(3, 3, "fine")
        w.WriteCell(3, 4, "Ωμέγα")
        w.Sheet.Header.StartCenterSection()
        w.Sheet.Header.AddText("Vendite")
        w.Sheet.Footer.StartRightSection()
        w.Sheet.Footer.AddPageNumber()
        ' Close finishes the file before ReadCells opens it.
        w.Close()

        Dim styles As New Dictionary(Of String, String)
        Dim cells = ReadCells(file, styles)
        Assert.Equal("Città è più", cells("0,0"))
        Assert.Equal(42.0, cells("0,1"))
        Assert.Equal(3.25, cells("1,0"))
        Assert.Equal(New Date(2026, 12, 15).ToOADate(), cells("1,1"))
        Assert.Equal("fine", cells("2,2"))
        Assert.Equal("Ωμέγα", cells("2,3"))
        Assert.Equal("&CVendite", cells("header"))
        Assert.Equal("&R&P", cells("footer"))
        ' Six cells plus the header and footer entries make eight.
        Assert.Equal(8, cells.Count)
        ' Bold whatever the italic flag, red is palette index 10 and yellow 13; the format is kept.
        Assert.Equal("700 10 0 13", styles("0,0"))
        ' The custom format comes back as its text because a format record exists for it. The
        ' first style's format has no such record, so it appears as its index, 0.
        Assert.Equal("400 0 #,##0.000 65", styles("1,0"))
    End Sub

    <Fact>
    Public Sub RowsAndColumnsAreOneBasedAndShiftedByTheOffsets()
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "offset.xls")
        Using s As New FileStream(file, FileMode.Create), writer As New BinaryWriter(s)
            ' The two extra arguments shift positions: row r lands at zero-based r + 2 - 1 and
            ' column c at c + 1 - 1. So (1, 1) reads back as "2,1" and (0, 0) as "1,0".
            Dim w As New ExcelBIFF8Writer(writer, 2, 1)
            w.WriteCell(1, 1, "primo")
            w.WriteCell(0, 0, "zero")
            w.Close()
        End Using
        Dim cells = ReadCells(file)
        Assert.Equal("primo", cells("2,1"))
        Assert.Equal("zero", cells("1,0"))
    End Sub

End Class
