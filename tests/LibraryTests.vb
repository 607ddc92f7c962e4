Imports System.Xml

Public Class LibraryTests

    ''' <summary>
    ''' Subclass that calls the PrefsBase save and load helpers from inside, so tests can drive them
    ''' against an XmlDocument node or a streaming reader and writer.
    ''' </summary>
    Private Class SamplePrefs
        Inherits PrefsBase

        ''' <summary>
        ''' Writes saved as a "flags" child of a fresh root, then loads that child into loaded and
        ''' returns it. Passing Nothing or a preallocated array shows how LoadArray treats the
        ''' target's existing length.
        ''' </summary>
        Public Function RoundTrip(ByVal saved As Boolean(), ByVal loaded As Boolean()) As Boolean()
            Dim doc As New XmlDocument()
            Dim root As XmlNode = doc.AppendChild(doc.CreateElement("prefs"))
            SaveArray(root, "flags", saved)
            ' The path must match the name given to SaveArray, because SelectSingleNode looks only
            ' among the root's children here.
            LoadArray(root.SelectSingleNode("flags"), loaded)
            Return loaded
        End Function

        ''' <summary>
        ''' The window positions written here are the ones this instance got from SaveDesktopBounds
        ''' earlier, which the test relies on when it restores the form.
        ''' </summary>
        Public Sub SaveTo(ByVal root As XmlNode, ByVal names As String(), ByVal days As Date())
            SaveArray(root, "names", names)
            SaveArray(root, "days", days)
            SaveWindowPositions(root)
        End Sub

        ''' <summary>
        ''' Days come back as strings, not dates, so the test sees the text written for each Date.
        ''' Elements are found by name, so these loads need not follow the order of saving.
        ''' </summary>
        Public Sub LoadFrom(ByVal root As XmlNode, ByRef names As String(), ByRef days As String())
            LoadArray(root.SelectSingleNode("names"), names)
            LoadArray(root.SelectSingleNode("days"), days)
            LoadWindowPositions(root)
        End Sub

        ''' <summary>
        ''' The reader is forward-only, so the ReadToFollowing calls must name elements in the order
        ''' they were written. Each load has to stop before the next element, or the following
        ''' search cannot find it.
        ''' </summary>
        Public Function ThroughStream(ByVal names As String()) As String()
            Dim text As New StringWriter()
            Using writer As New XmlTextWriter(text)
                writer.WriteStartElement("prefs")
                SaveArray(writer, "names", names)
                SaveWindowPositions(writer)
                writer.WriteEndElement()
            End Using
            Dim loaded As String() = Nothing
            ' Reading starts only after the Using block above has disposed the writer, which
            ' closes the document, so text holds all of it.
            Using reader As New XmlTextReader(New StringReader(text.ToString()))
                reader.ReadToFollowing("names")
                LoadArray(reader, loaded)
                ' This must be the element name SaveWindowPositions writes.
                reader.ReadToFollowing("windowpositions")
                LoadWindowPositions(reader)
            End Using
            Return loaded
        End Function

        ''' <summary>Saves an empty last entry, an empty array and no window positions, then what follows.</summary>
        Public Function EmptiesThroughStream() As String()()
            ' Each later ReadToFollowing works only if the loader before it stopped no further
            ' than the next element; reading "after" last checks this across all three.
            Dim text As New StringWriter()
            Using writer As New XmlTextWriter(text)
                writer.WriteStartElement("prefs")
                ' The trailing empty string must survive as its own entry: the test expects two
                ' entries, not one.
                SaveArray(writer, "names", {"ALFA", ""})
                ' The test expects this empty array to load back as Nothing, not as a zero-length
                ' array.
                SaveArray(writer, "none", New String() {})
                ' A fresh instance has had no SaveDesktopBounds call, so this block carries no
                ' positions.
                SaveWindowPositions(writer)
                SaveArray(writer, "after", {"BETA"})
                writer.WriteEndElement()
            End Using
            Dim names As String() = Nothing, none As String() = Nothing, after As String() = Nothing
            Using reader As New XmlTextReader(New StringReader(text.ToString()))
                reader.ReadToFollowing("names")
                LoadArray(reader, names)
                reader.ReadToFollowing("none")
                LoadArray(reader, none)
                reader.ReadToFollowing("windowpositions")
                LoadWindowPositions(reader)
                reader.ReadToFollowing("after")
                LoadArray(reader, after)
            End Using
            ' Returned in write order: names, the empty array, then the element after the window
            ' positions.
            Return {names, none, after}
        End Function

        ''' <summary>
        ''' Lets the test raise Changed from outside; the handler receives param as its second
        ''' argument.
        ''' </summary>
        Public Sub Announce(ByVal param As Object)
            RaiseChangedEvent(param)
        End Sub
    End Class

    <Fact>
    Public Sub PrefsKeepBooleanArraysAndTheLongerLength()
        Dim prefs As New SamplePrefs()
        ' With Nothing as the target, the loaded array takes the saved length, three here.
        Assert.Equal({True, False, True}, prefs.RoundTrip({True, False, True}, Nothing))
        ' New Boolean(3) has four elements. Loading two saved values yields four entries: the two
        ' saved ones first, then False, so the longer length wins.
        Assert.Equal({False, True, False, False}, prefs.RoundTrip({False, True}, New Boolean(3) {}))
    End Sub

    <Fact>
    Public Sub PrefsKeepStringsDatesAndWindowPositionsInXml()
        ' A manual start position stops Show from placing the window, so the bounds set below are
        ' the ones that get saved.
        Using form As New Form() With {.StartPosition = FormStartPosition.Manual}
            form.Show()
            form.DesktopBounds = New System.Drawing.Rectangle(40, 50, 300, 200)
            ' Lets the window system apply the bounds before SaveDesktopBounds reads them.
            Application.DoEvents()
            Dim saved As New SamplePrefs()
            saved.SaveDesktopBounds(form)
            Dim doc As New XmlDocument()
            Dim root As XmlNode = doc.AppendChild(doc.CreateElement("prefs"))
            saved.SaveTo(root, {"ALFA", "BETA"}, {New Date(2026, 3, 7)})
            Dim loaded As New SamplePrefs()
            Dim names As String() = Nothing, days As String() = Nothing
            loaded.LoadFrom(root, names, days)
            Assert.Equal({"ALFA", "BETA"}, names)
            ' The Date was read back as text, so this pins its written form: year, month and day
            ' joined by hyphens, with no leading zeros.
            Assert.Equal({"2026-3-7"}, days)
            Dim streamed As New SamplePrefs()
            ' A second instance gets the same bounds, so the streaming path is checked on its own.
            streamed.SaveDesktopBounds(form)
            Assert.Equal({"ALFA", "BETA"}, streamed.ThroughStream({"ALFA", "BETA"}))
            Dim empties As String()() = New SamplePrefs().EmptiesThroughStream()
            Assert.Equal({"ALFA", ""}, empties(0))
            Assert.Null(empties(1))
            Assert.Equal({"BETA"}, empties(2))
            ' The form is first moved elsewhere, so the check proves the bounds come from each
            ' prefs instance: once via the XmlDocument, once via the stream.
            For Each prefs As SamplePrefs In {loaded, streamed}
                form.DesktopBounds = New System.Drawing.Rectangle(0, 0, 100, 100)
                prefs.LoadDesktopBounds(form)
                Application.DoEvents()
                Assert.Equal(New System.Drawing.Rectangle(40, 50, 300, 200), form.DesktopBounds)
            Next
            Dim heard As Object = Nothing
            AddHandler loaded.Changed, Sub(sender, param) heard = param
            loaded.Announce("ditta")
            Assert.Equal("ditta", heard)
        End Using
    End Sub

    <Fact>
    Public Sub XmlUtilitiesWriteAndReadListsAndIndexedValues()
        Dim text As New StringWriter()
        Using writer As New XmlTextWriter(text)
            XMLUtilities.Write(writer, "firms", "firm", {"ALFA", "BETA"})
        End Using
        Dim firms As String() = Nothing
        Using reader As New XmlTextReader(New StringReader(text.ToString()))
            ' Moves the reader from the start of the document onto the root element before Read
            ' collects the "firm" children.
            reader.MoveToContent()
            XMLUtilities.Read(reader, "firm", firms)
        End Using
        Assert.Equal({"ALFA", "BETA"}, firms)
        Dim doc As New XmlDocument()
        Dim root As XmlNode = doc.AppendChild(doc.CreateElement("prefs"))
        XMLUtilities.SetChildValue(root, "widths", New Integer() {5, 0, 7})
        Dim widths As Integer() = {1}
        ' The one-element array is replaced, so the result has the stored length, three, including
        ' the zero.
        Assert.True(XMLUtilities.GetChildValue(root, "widths", widths))
        Assert.Equal({5, 0, 7}, widths)
        ' A missing child makes GetChildValue return False.
        Assert.False(XMLUtilities.GetChildValue(root, "heights", widths))
    End Sub

    <Fact>
    Public Sub Crc32IsTheStandardOne()
        ' The test does not fix the letter case, so the text is upper-cased. The expected text is
        ' the common CRC-32 check value for the nine ASCII digits.
        Assert.Equal("CBF43926", CRC32.ComputeHex(System.Text.Encoding.ASCII.GetBytes("123456789")).ToUpperInvariant())
        Assert.Equal(&HCBF43926, CRC32.Compute(System.Text.Encoding.ASCII.GetBytes("123456789")))
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "cifre.txt")
        System.IO.File.WriteAllText(file, "123456789")
        ' Preset so the next assert shows that a successful call overwrites the out argument.
        Dim hex As String = "invariato"
        Assert.True(CRC32.ComputeFileCRC(file, hex))
        Assert.Equal("CBF43926", hex.ToUpperInvariant())
        ' A missing file returns False and leaves hex as the previous call set it.
        Assert.False(CRC32.ComputeFileCRC(file & ".mancante", hex))
        Assert.Equal("CBF43926", hex.ToUpperInvariant())
    End Sub

    <Fact>
    Public Sub PathSplitsFileNamesFromEitherSeparator()
        ' Backslash paths are split even where the platform separator differs; the next asserts
        ' use DirectorySeparatorChar.
        Assert.Equal("C:\dati\fatture", ObraNor.Path.GetParent("C:\dati\fatture\file.xml"))
        Assert.Equal("file.xml", ObraNor.Path.GetName("C:\dati\fatture\file.xml"))
        Dim sep As String = System.IO.Path.DirectorySeparatorChar
        Assert.Equal(sep & "tmp" & sep & "out", ObraNor.Path.GetParent(sep & "tmp" & sep & "out" & sep & "file.xml"))
        Assert.Equal("file.xml", ObraNor.Path.GetName(sep & "tmp" & sep & "file.xml"))
    End Sub

    <Fact>
    Public Sub TextHelpersAlignNameAndDate()
        ' The default is right alignment with spaces: "12" in width 5 gets three spaces before it.
        Assert.Equal("   12", Str.Align("12", 5))
        Assert.Equal("12   ", Str.Align("12", 5, Str.AlignCodes.Left))
        ' Text longer than the width keeps its last characters, so "12345" in width 3 gives "345".
        Assert.Equal("345", Str.Align("12345", 3))
        ' "experiment 2" counts as taken despite its lower case, so the new number skips to 3.
        Assert.Equal("Experiment 3", Str.CreateNewName("Experiment 1", {"Experiment", "experiment 2"}))
        Assert.Equal("2026/03/07 09:05:02", Formats.GetDateStr(New Date(2026, 3, 7, 9, 5, 2)))
        Assert.Equal("20260307090502", Formats.GetCompactDateStr(New Date(2026, 3, 7, 9, 5, 2)))
        ' Only a final space-and-number suffix goes; "ILAnalysis2" has no space before its digit
        ' and stays as it is.
        Assert.Equal("Experiment 1", Str.StripFinalSuffix("Experiment 1 2"))
        Assert.Equal("ILAnalysis2", Str.StripFinalSuffix("ILAnalysis2"))
        Assert.Equal("Tutti", TR.f("Tutti"))
    End Sub

    <Fact>
    Public Sub NumbersAreFormattedWithAPointAndSplitIntoVectors()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The Italian culture makes the comma the decimal separator, so the asserts can tell
        ' culture output from forced-point output.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            Assert.Equal(",", Str.SystemDecimalSeparator())
            ' Width 7 with three decimals: "1,500" has five characters, so it is padded on the
            ' left with two spaces.
            Assert.Equal("  1,500", Str.FormatReal(1.5, 7, 3))
            ' With the fifth argument True a point is used. Three decimals would need seven
            ' characters, more than width 6, so the expected result keeps two.
            Assert.Equal("123.46", Str.FormatReal(123.456, 6, 3, Str.AlignCodes.Right, True))
            ' With the sixth argument True the trailing zero goes, and "12.5" is expected without
            ' padding to width 6.
            Assert.Equal("12.5", Str.FormatReal(12.5, 6, 2, Str.AlignCodes.Left, True, True))
            ' Too long for width 10 in fixed form, the value is expected in exponent form, with
            ' the mantissa rounded to fit ten characters.
            Assert.Equal("1.2346E+10", Str.FormatReal(12345678901.0, 10, 2, Str.AlignCodes.Right, True))
            Assert.Equal("3.25", Str.ForcePoint(3.25))
        Finally
            ' Restored in Finally so a failed assert cannot leave later tests on the Italian
            ' culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Trailing zeros and the bare point are dropped, and the sign with them when only zero
        ' remains.
        Assert.Equal("0", Str.SuppressFinalZeros("-0.00"))
        ' Only the mantissa is trimmed; the exponent keeps its zeros.
        Assert.Equal("1.2E+05", Str.SuppressFinalZeros("1.20E+05"))
        Assert.Equal("1200", Str.SuppressFinalZeros("1200"))
        Dim parts As String() = Nothing
        ' With the last argument True, a quoted part stays one item, quotes included.
        Assert.True(Str.StrToVector("a,""b,c"",d", ",", parts, True))
        ' Items start at index 1; index 0 stays Nothing.
        Assert.Equal({Nothing, "a", """b,c""", "d"}, parts)
        ' A trailing separator adds no empty last item.
        Assert.True(Str.StrToVector("a,b,", ",", parts))
        Assert.Equal({Nothing, "a", "b"}, parts)
        Assert.False(Str.StrToVector("", ",", parts))
    End Sub

    <Fact>
    Public Sub PageUnitsConvertBetweenInchHundredthsAndMillimetres()
        ' 100 hundredths of an inch is one inch, or 25.4 mm; the check allows three decimals.
        Assert.Equal(25.4F, PageSetupUtilities.ToMM(100), 3)
        Assert.Equal(100.0F, PageSetupUtilities.ToInch100s(25.4), 3)
    End Sub

    <Fact>
    Public Sub EmailAddressesAreChecked()
        ' Surrounding spaces are accepted. The next asserts reject an empty string, a domain
        ' without a dot and a space inside the address.
        Assert.True(NetUtilities.TestEmail(" mario.rossi@esempio.it "))
        Assert.False(NetUtilities.TestEmail(""))
        Assert.False(NetUtilities.TestEmail("mario.rossi@esempio"))
        Assert.False(NetUtilities.TestEmail("mario rossi@esempio.it"))
    End Sub

    <Fact>
    Public Sub RegistryKeysAndValuesUnderTheCurrentUser()
        ' A GUID in the name gives each run its own key, so leftovers from an earlier run cannot
        ' interfere.
        Dim key As String = "Software\DorveRenTest" & Guid.NewGuid().ToString("N")
        Assert.True(ObraNor.Registry.CreateKey(key))
        Assert.True(ObraNor.Registry.SetValue(key, "Cartella", "C:\Fatture"))
        Dim value As String = Nothing
        Assert.True(ObraNor.Registry.GetValue(key, "Cartella", value))
        Assert.Equal("C:\Fatture", value)
        Assert.True(ObraNor.Registry.DeleteValue(key, "Cartella"))
        Assert.False(ObraNor.Registry.GetValue(key, "Cartella", value))

        ' The intermediate keys do not exist yet; SetValue is expected to create them.
        Dim firm As String = key & "\Ditte\ALFA"
        Assert.True(ObraNor.Registry.SetValue(firm, "CartellaFatture", "C:\ALFA"))
        Assert.True(ObraNor.Registry.SetValue(key & "\Ditte", "CartellaModelli", "C:\Modelli"))
        Dim found As String = Nothing, name As String = Nothing
        ' The subkey name is matched without regard to case, and the full path comes back; the
        ' test ignores case when comparing it.
        Assert.True(ObraNor.Registry.SearchKey(key, "alfa", found))
        Assert.Equal(firm, found, ignoreCase:=True)
        Assert.True(ObraNor.Registry.SearchFirstValue(key, "cartellafatture", found, name, value))
        Assert.Equal(firm, found, ignoreCase:=True)
        Assert.Equal("C:\ALFA", value)
        Dim keys As String() = Nothing, names As String() = Nothing, values As String() = Nothing
        ' With False the name matches as a part, so both longer value names count. The sort is
        ' needed because the order of results is not fixed.
        Assert.Equal(2, ObraNor.Registry.SearchAllValues(key, "Cartella", keys, names, values, False))
        Assert.Equal({"C:\ALFA", "C:\Modelli"}, values.OrderBy(Function(v) v).ToArray())
        ' With the default matching, nothing is found: the value with exactly this name was
        ' deleted above.
        Assert.Equal(0, ObraNor.Registry.SearchAllValues(key, "Cartella", keys, names, values))
        ' A key with subkeys stays without the recursive flag; with the flag the whole test tree
        ' goes.
        Assert.False(ObraNor.Registry.DeleteKey(key, False))
        Assert.True(ObraNor.Registry.DeleteKey(key, True))
    End Sub

    <Fact>
    Public Sub FilesAreCreatedCopiedMovedAndDeleted()
        Dim root As String = NewTempFolder()
        Dim folder As String = System.IO.Path.Combine(root, "a", "b")
        Assert.True(ObraNor.Path.CreatePath(folder))
        Assert.True(ObraNor.Path.IsDirectory(folder))
        Dim report As String = System.IO.Path.Combine(folder, "report.txt")
        File.WriteAllText(report, "uno")
        Assert.True(ObraNor.Path.IsFile(report))
        ' The file exists, so the free name adds _1 before the extension.
        Assert.EndsWith("report_1.txt", ObraNor.Path.GetFreeFileName(report))
        Dim copy As String = System.IO.Path.Combine(root, "c", "copia.txt")
        ' Folder c does not exist yet, and the copy is expected to create it. The second copy
        ' fails because overwriting is off.
        Assert.True(ObraNor.Path.CopyFile(report, copy, False))
        Assert.False(ObraNor.Path.CopyFile(report, copy, False))
        Dim moved As String = System.IO.Path.Combine(root, "spostato.txt")
        Assert.True(ObraNor.Path.MoveFile(copy, moved, False))
        Assert.False(ObraNor.Path.IsFile(copy))
        Assert.Equal("uno", File.ReadAllText(moved))
        Assert.True(ObraNor.Path.KillFile(moved))
        ' Copies the tree under a, then moves the copy, so only the moved tree remains.
        Assert.True(ObraNor.Path.CopyDirectory(System.IO.Path.Combine(root, "a"), System.IO.Path.Combine(root, "copia"), False))
        Assert.True(ObraNor.Path.MoveDirectory(System.IO.Path.Combine(root, "copia"), System.IO.Path.Combine(root, "spostata"), False))
        Assert.False(ObraNor.Path.IsDirectory(System.IO.Path.Combine(root, "copia")))
        Assert.Equal("uno", File.ReadAllText(System.IO.Path.Combine(root, "spostata", "b", "report.txt")))
        Assert.True(ObraNor.Path.KillDirectory(System.IO.Path.Combine(root, "a"), True))
        Assert.False(ObraNor.Path.IsDirectory(folder))
        ' An empty path, a deleted file and a missing source all give False.
        Assert.False(ObraNor.Path.IsFile(""))
        Assert.False(ObraNor.Path.KillFile(moved))
        Assert.False(ObraNor.Path.CopyFile(moved, copy, True))
    End Sub

    <Fact>
    Public Sub FreeAndTemporaryNamesSkipWhatExists()
        Dim temp As String = NewTempFolder()
        Dim oldTmp As String = Environment.GetEnvironmentVariable("TMP")
        ' The test expects GetTempPath to follow TMP, so TMP is pointed at an empty folder and
        ' restored in Finally.
        Environment.SetEnvironmentVariable("TMP", temp)
        Try
            File.WriteAllText(System.IO.Path.Combine(temp, "fattura.xml"), "")
            File.WriteAllText(System.IO.Path.Combine(temp, "fattura_1.xml"), "")
            Directory.CreateDirectory(System.IO.Path.Combine(temp, "lavoro"))
            Assert.Equal(temp, ObraNor.Path.GetTempPath())
            ' Only the file name is used, and its _5 suffix is dropped; fattura.xml and
            ' fattura_1.xml exist, so _2 is the first free name.
            Assert.EndsWith("fattura_2.xml", ObraNor.Path.GetTempFreeFilePath("C:\altro\fattura_5.xml"))
            Assert.EndsWith("lavoro_1", ObraNor.Path.GetTempFreeDirectoryPath("lavoro"))
            ' Returns only the free name, without folder or extension; a missing folder gives "".
            Assert.Equal("fattura_2", ObraNor.Path.GetFreeFileName("fattura", "xml", temp))
            Assert.Equal("", ObraNor.Path.GetFreeFileName("fattura", "xml", System.IO.Path.Combine(temp, "mancante")))
        Finally
            Environment.SetEnvironmentVariable("TMP", oldTmp)
        End Try
        Assert.Equal("xml", ObraNor.Path.GetExtension("C:\dati\fattura.xml"))
        Assert.Equal("fattura", ObraNor.Path.GetName("C:\dati\fattura.xml", True))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ObraNor.Path.GetSpecialPath(Environment.SpecialFolder.ApplicationData))
        Dim reader As String = "invariato"
        ' No reader is expected to be found here, and the out argument is cleared to "".
        Assert.False(AdobeLaunch.Search(reader))
        Assert.Equal("", reader)
        Assert.False(ApplicationLaunch.Exists(System.IO.Path.Combine(temp, "AcroRd32.exe")))
    End Sub

    <Fact>
    Public Sub AsciiFieldsAndLinesRoundTrip()
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "dati.txt")
        Using w As New AsciiWriter(file, False, System.Text.Encoding.UTF8)
            w.Separator = ";"
            w.ForcePoint = True
            w.Write("Città", 12, 3.5, True)
            w.WriteLine("riga libera")
        End Using
        Dim text As String = Nothing, number As Integer, value As Double, flag As Boolean, line As String = Nothing
        ' The reader needs the same separator and point setting, and must read the fields back in
        ' the order and types they were written.
        Using r As New AsciiReader(file, System.Text.Encoding.UTF8)
            r.Separator = ";"
            r.ForcePoint = True
            r.Read(text)
            r.Read(number)
            r.Read(value)
            r.Read(flag)
            r.ReadLine(line)
            Assert.True(r.EOF)
        End Using
        Assert.Equal("Città", text)
        Assert.Equal(12, number)
        Assert.Equal(3.5, value)
        Assert.True(flag)
        Assert.Equal("riga libera", line)

        Dim lines As String() = Nothing
        AsciiWriter.WriteAllLines(file, {"uno", "due"})
        AsciiReader.ReadAllLines(file, lines)
        Assert.Equal({"uno", "due"}, lines)

        ' Empty items at the end of a line, then the rest of a line after one item.
        AsciiWriter.WriteAllLines(file, {"x;;", ";", "a;b"})
        ' "x;;" holds three items (x and two empties) and ";" holds two empties, so the five reads
        ' span both lines. Then "a" is read as an item, and ReadLine returns the rest of its line,
        ' "b".
        Using r As New AsciiReader(file)
            r.Separator = ";"
            Dim items(4) As String
            For i As Integer = 0 To 4
                r.Read(items(i))
            Next
            Assert.Equal({"x", "", "", "", ""}, items)
            r.Read(text)
            r.ReadLine(line)
            Assert.True(r.EOF)
        End Using
        Assert.Equal("a", text)
        Assert.Equal("b", line)
    End Sub

End Class
