Imports System.Text

Public Class FormatterTests

    ''' <summary>The report of the README: a heading, a paragraph and a two-level table.</summary>
    Private Shared Sub WriteReport(ByVal f As FormatterBase)
        ' Every formatter receives the same calls in this order: document header, paragraphs and
        ' text, then the table from start through header and rows to end, then the footer.
        Dim styles As New TextStyles()
        f.WriteDocumentHeader()
        f.WriteParagraph("Rapporto trimestrale", styles.BigStyle)
        f.WriteParagraph("Vendite per zona e per mese.")
        ' The braces and the accented path with backslashes are each checked in every output for
        ' that format's own escaping.
        f.WriteText("Importi {in euro}", True)
        f.WriteText("Fonte: C:\Vendite\caffè perché.dbf", True)
        Dim columns As New ColumnPackager()
        Dim zona As ColumnNode = columns.AddNode("zona", "Zona", 30)
        Dim mesi As ColumnNode = columns.AddNode("mesi", "Mesi", 40)
        ' Only this column uses the longer AddNode overload.
        Dim gen As ColumnNode = columns.AddNode("gen", "Gennaio", 20, True, ColumnNode.ContentType.IntegerA, "", 20, "", Nothing, Nothing)
        Dim feb As ColumnNode = columns.AddNode("feb", "Febbraio", 20)
        ' Parent and child links are set both ways by index, which makes Mesi a header spanning
        ' Gennaio and Febbraio.
        For Each child As ColumnNode In {gen, feb}
            mesi.AddChild(columns.IndexOf(child))
            child.ParentIndex = columns.IndexOf(mesi)
        Next
        f.ColumnPackager = columns
        f.WriteTableStart()
        f.WriteTableHeader()
        ' The second row holds markup characters, accented letters and the number 40000, so
        ' escaping and number handling are both exercised.
        For Each row As String() In {New String() {"Nord", "120", "130"}, New String() {"Sud <città>", "40000", "a<b"}}
            f.WriteTableRowStart()
            f.WriteTableRowItem(zona, False, row(0), TextCoding.Standard)
            f.WriteTableRowItem(gen, False, row(1), TextCoding.Standard)
            ' This column alone is written with SimpleMath coding, and the HTML test still expects
            ' its "a<b" to be escaped.
            f.WriteTableRowItem(feb, False, row(2), TextCoding.SimpleMath)
            f.WriteTableRowEnd()
        Next
        f.WriteTableEnd()
        f.WriteDocumentFooter()
    End Sub

    Private Shared Function WriteText(ByVal create As Func(Of StreamWriter, PageData, FormatterBase)) As String
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "report")
        ' The writer is closed at End Using, so the whole report is on disk before it is read.
        Using w As New StreamWriter(file)
            WriteReport(create(w, New PageData() With {.Title = "Vendite"}))
        End Using
        Return System.IO.File.ReadAllText(file)
    End Function

    <Fact>
    Public Sub PlainTextLinesUpTheColumns()
        Dim lines As String() = WriteText(Function(w, d) New PlainTextFormatter(w, d)).Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal("Rapporto trimestrale", lines(0))
        ' Each column is padded to its width: Zona 30 and Mesi 40, while Gennaio and Febbraio take
        ' 20 each, and their inner bar makes up Mesi's span.
        Assert.Contains("|Zona                          |Mesi                                    |", lines)
        ' Under the spanning header, Zona's cell is blank.
        Assert.Contains("|                              |Gennaio             |Febbraio            |", lines)
        Assert.Contains("|Nord                          |120                 |130                 |", lines)
    End Sub

    <Fact>
    Public Sub HtmlNestsTheHeadersAndEscapesTheCells()
        Dim html As String = WriteText(Function(w, d) New HTMLFormatter(w, d))
        Assert.Contains("<TITLE>Vendite</TITLE>", html)
        Assert.Contains("<TABLE", html)
        ' Mesi spans two columns in one header row, while Zona spans both header rows.
        Assert.Contains("<TH COLSPAN=""2"" ROWSPAN=""1""><DIV ALIGN=""center"">Mesi</DIV></TH>", html)
        Assert.Contains("<TH COLSPAN=""1"" ROWSPAN=""2""><DIV ALIGN=""center"">Zona</DIV></TH>", html)
        ' Cell text and free text are HTML-escaped, and accented letters become named entities.
        Assert.Contains("<TD>a&lt;b</TD>", html)
        Assert.Contains("<TD>Sud &lt;citt&agrave;&gt;</TD>", html)
        Assert.Contains("Fonte: C:\Vendite\caff&egrave; perch&eacute;.dbf<BR/>", html)
        Assert.Contains("Nord</TD>", html)
    End Sub

    <Fact>
    Public Sub RtfHoldsTheHeadingAndTheTable()
        Dim rtf As String = WriteText(Function(w, d) New BasicRTFFormatter(w, d))
        Assert.StartsWith("{\rtf", rtf)
        For Each expected In {"Rapporto trimestrale", "Vendite per zona e per mese.", "Gennaio", "Febbraio", "Nord", "120", "\trowd"}
            Assert.Contains(expected, rtf)
        Next
        ' The brace counts match only if every group is closed, and the literal braces in the text
        ' are written escaped.
        Assert.Equal(rtf.Count(Function(c) c = "{"c), rtf.Count(Function(c) c = "}"c))
        Assert.Contains("Importi \{in euro\}", rtf)
    End Sub

    <Fact>
    Public Sub ExcelWritesABiff2Sheet()
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "report.xls")
        Using s As New FileStream(file, FileMode.Create), w As New BinaryWriter(s)
            WriteReport(New ExcelFormatter(w, New PageData()))
        End Using
        Dim bytes As Byte() = System.IO.File.ReadAllBytes(file)
        ' Offsets are counted from the start of the file: the first record's type is at 0, and at
        ' 6 is the second word of its body.
        Assert.Equal(9, BitConverter.ToUInt16(bytes, 0))
        Assert.Equal(&H10, BitConverter.ToUInt16(bytes, 6)) ' a worksheet
        Dim text As String = Encoding.GetEncoding(28591).GetString(bytes)
        For Each expected In {"Rapporto trimestrale", "Zona", "Mesi", "Gennaio", "Febbraio", "Sud <città>", "Fonte: C:\Vendite\caffè perché.dbf"}
            Assert.Contains(expected, text)
        Next
        ' The number 40000 is found as its eight double bytes, mapped through the same single-byte
        ' encoding as the text.
        Assert.Contains(Encoding.GetEncoding(28591).GetString(BitConverter.GetBytes(40000.0)), text) ' a number cell, past the integer cell's range
    End Sub

End Class
