Imports System.Drawing
Imports System.Text

Public Class ExcelTests

    ''' <summary>Reads back the cells of the Workbook stream: (zero-based row, column) to value.</summary>
    Private Shared Function ReadCells(ByVal file As String) As Dictionary(Of String, Object)
        Dim data As Byte()
        Using root = OpenMcdf.RootStorage.OpenRead(file), stream = root.OpenStream("Workbook"), copy As New MemoryStream()
            stream.CopyTo(copy)
            data = copy.ToArray()
        End Using
        Dim strings As New List(Of String), cells As New Dictionary(Of String, Object)
        Dim i As Integer = 0
        Do While i + 4 <= data.Length
            Dim type As Integer = BitConverter.ToUInt16(data, i), length As Integer = BitConverter.ToUInt16(data, i + 2)
            Dim p As Integer = i + 4
            Dim key As String = If(length >= 4, BitConverter.ToUInt16(data, p) & "," & BitConverter.ToUInt16(data, p + 2), "")
            Select Case type
                Case &HFC ' SST
                    Dim q As Integer = p + 8
                    For n As Integer = 1 To BitConverter.ToInt32(data, p + 4)
                        Dim chars As Integer = BitConverter.ToUInt16(data, q)
                        Dim wide As Boolean = (data(q + 2) And 1) = 1
                        strings.Add(If(wide, Encoding.Unicode.GetString(data, q + 3, chars * 2), Encoding.GetEncoding(28591).GetString(data, q + 3, chars)))
                        q += 3 + If(wide, chars * 2, chars)
                    Next
                Case &H14, &H15
                    If length > 0 Then
                        Dim chars As Integer = BitConverter.ToUInt16(data, p)
                        Dim wide As Boolean = (data(p + 2) And 1) = 1
                        cells(If(type = &H14, "header", "footer")) = If(wide, Encoding.Unicode.GetString(data, p + 3, chars * 2), Encoding.GetEncoding(28591).GetString(data, p + 3, chars))
                    End If
                Case &HFD : cells(key) = strings(BitConverter.ToInt32(data, p + 6))
                Case &H203 : cells(key) = BitConverter.ToDouble(data, p + 6)
                Case &H27E
                    Dim rk As Integer = BitConverter.ToInt32(data, p + 6)
                    Dim value As Double = If((rk And 2) = 2, CDbl(rk >> 2), BitConverter.Int64BitsToDouble(CLng(rk And &HFFFFFFFC) << 32))
                    cells(key) = If((rk And 1) = 1, value / 100, value)
            End Select
            i = p + length
        Loop
        Return cells
    End Function

    <Fact>
    Public Sub WritesAWorkbookWithTextNumbersDatesAndStyles()
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "prova.xls")
        Dim w As New ExcelBIFF8Writer(file)
        Dim bold As Integer = w.GetFont("Arial", 10, FontStyle.Bold, False, Color.Black)
        Dim yellow As Integer = w.GetStyle(bold, ParagraphAlignmentCodes.Left, True, Color.Yellow)
        Dim decimals As Integer = w.GetStyle(0, ParagraphAlignmentCodes.Right, "0.00", False, Color.White)
        w.WriteCell(1, 1, "Città è più", yellow)
        w.WriteCell(1, 2, 42)
        w.WriteCell(2, 1, 3.25, decimals)
        w.WriteCell(2, 2, New Date(2026, 12, 15))
        w.WriteCell(3, 3, "fine")
        w.Sheet.Header.StartCenterSection()
        w.Sheet.Header.AddText("Vendite")
        w.Sheet.Footer.StartRightSection()
        w.Sheet.Footer.AddPageNumber()
        w.Close()

        Dim cells = ReadCells(file)
        Assert.Equal("Città è più", cells("0,0"))
        Assert.Equal(42.0, cells("0,1"))
        Assert.Equal(3.25, cells("1,0"))
        Assert.Equal(New Date(2026, 12, 15).ToOADate(), cells("1,1"))
        Assert.Equal("fine", cells("2,2"))
        Assert.Equal("&CVendite", cells("header"))
        Assert.Equal("&R&P", cells("footer"))
        Assert.Equal(7, cells.Count)
    End Sub

    <Fact>
    Public Sub RowsAndColumnsAreOneBasedAndShiftedByTheOffsets()
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "offset.xls")
        Using s As New FileStream(file, FileMode.Create), writer As New BinaryWriter(s)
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
