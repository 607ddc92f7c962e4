Imports System.Xml

Public Class LibraryTests

    Private Class FlagPrefs
        Inherits PrefsBase

        Public Function RoundTrip(ByVal saved As Boolean(), ByVal loaded As Boolean()) As Boolean()
            Dim doc As New XmlDocument()
            Dim root As XmlNode = doc.AppendChild(doc.CreateElement("prefs"))
            SaveArray(root, "flags", saved)
            LoadArray(root.SelectSingleNode("flags"), loaded)
            Return loaded
        End Function
    End Class

    <Fact>
    Public Sub PrefsKeepBooleanArraysAndTheLongerLength()
        Dim prefs As New FlagPrefs()
        Assert.Equal({True, False, True}, prefs.RoundTrip({True, False, True}, Nothing))
        Assert.Equal({False, True, False, False}, prefs.RoundTrip({False, True}, New Boolean(3) {}))
    End Sub

    <Fact>
    Public Sub Crc32IsTheStandardOne()
        Assert.Equal("CBF43926", CRC32.ComputeHex(System.Text.Encoding.ASCII.GetBytes("123456789")).ToUpperInvariant())
    End Sub

    <Fact>
    Public Sub PathSplitsFileNamesFromEitherSeparator()
        Assert.Equal("C:\dati\fatture", ObraNor.Path.GetParent("C:\dati\fatture\file.xml"))
        Assert.Equal("file.xml", ObraNor.Path.GetName("C:\dati\fatture\file.xml"))
        Dim sep As String = System.IO.Path.DirectorySeparatorChar
        Assert.Equal(sep & "tmp" & sep & "out", ObraNor.Path.GetParent(sep & "tmp" & sep & "out" & sep & "file.xml"))
        Assert.Equal("file.xml", ObraNor.Path.GetName(sep & "tmp" & sep & "file.xml"))
    End Sub

    <Fact>
    Public Sub TextHelpersAlignNameAndDate()
        Assert.Equal("   12", Str.Align("12", 5))
        Assert.Equal("12   ", Str.Align("12", 5, Str.AlignCodes.Left))
        Assert.Equal("345", Str.Align("12345", 3))
        Assert.Equal("Experiment 3", Str.CreateNewName("Experiment 1", {"Experiment", "experiment 2"}))
        Assert.Equal("2026/03/07 09:05:02", Formats.GetDateStr(New Date(2026, 3, 7, 9, 5, 2)))
    End Sub

    <Fact>
    Public Sub EmailAddressesAreChecked()
        Assert.True(NetUtilities.TestEmail(" mario.rossi@esempio.it "))
        Assert.False(NetUtilities.TestEmail(""))
        Assert.False(NetUtilities.TestEmail("mario.rossi@esempio"))
        Assert.False(NetUtilities.TestEmail("mario rossi@esempio.it"))
    End Sub

    <Fact>
    Public Sub RegistryKeysAndValuesUnderTheCurrentUser()
        Dim key As String = "Software\DorveRenTest" & Guid.NewGuid().ToString("N")
        Assert.True(ObraNor.Registry.CreateKey(key))
        Assert.True(ObraNor.Registry.SetValue(key, "Cartella", "C:\Fatture"))
        Dim value As String = Nothing
        Assert.True(ObraNor.Registry.GetValue(key, "Cartella", value))
        Assert.Equal("C:\Fatture", value)
        Assert.True(ObraNor.Registry.DeleteValue(key, "Cartella"))
        Assert.False(ObraNor.Registry.GetValue(key, "Cartella", value))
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
        Assert.EndsWith("report_1.txt", ObraNor.Path.GetFreeFileName(report))
        Dim copy As String = System.IO.Path.Combine(root, "c", "copia.txt")
        Assert.True(ObraNor.Path.CopyFile(report, copy, False))
        Assert.False(ObraNor.Path.CopyFile(report, copy, False))
        Dim moved As String = System.IO.Path.Combine(root, "spostato.txt")
        Assert.True(ObraNor.Path.MoveFile(copy, moved, False))
        Assert.False(ObraNor.Path.IsFile(copy))
        Assert.Equal("uno", File.ReadAllText(moved))
        Assert.True(ObraNor.Path.KillFile(moved))
        Assert.True(ObraNor.Path.KillDirectory(System.IO.Path.Combine(root, "a"), True))
        Assert.False(ObraNor.Path.IsDirectory(folder))
        Assert.False(ObraNor.Path.IsFile(""))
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
    End Sub

End Class
