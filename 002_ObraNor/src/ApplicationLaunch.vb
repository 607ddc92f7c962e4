''' <summary>
''' Base for the launcher classes. Exists tests a given executable path, and ScanFile sets result
''' only when that file exists.
''' </summary>
Public Class ApplicationLaunch

    Public Shared Function Exists(ByVal readerPath As String) As Boolean
        Return Path.IsFile(readerPath)
    End Function

    Protected Shared Function ScanFile(ByVal path As String, ByRef result As String) As Boolean
        Dim fi As New System.IO.FileInfo(path)
        If fi.Exists Then
            result = path
            Return True
        End If
    End Function

End Class
