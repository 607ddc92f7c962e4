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

End Class
