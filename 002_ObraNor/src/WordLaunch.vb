''' <summary>
''' Starts Word with command-line switches to show or print a file, and finds WinWord.exe under the
''' Program Files folder. Launch quotes the executable and file paths and starts them with Shell.
''' Search tries the Office version folders from newest to oldest through AttemptSearch and
''' ScanFile.
''' </summary>
Public Class WordLaunch
    Inherits ApplicationLaunch

    Private Const WinWordFile As String = "WinWord.exe"
    Public Shared Function Launch(ByVal readerPath As String, ByVal file As String, _
        Optional ByVal code As ActionCodes = ActionCodes.Show) As Boolean

        ' WINWORD.EXE [/n] [/m<macro name>] [/q] [/w] [/a] [switches] ["filename"]
        Const pgwStyle As AppWinStyle = AppWinStyle.NormalFocus
        Select Case code
            Case ActionCodes.Show
                Shell("""" & readerPath & """ """ & file & """", pgwStyle)

            Case ActionCodes.Print
                'print option from menu
                Shell("""" & readerPath & """ /p """ & file & """", pgwStyle)

            Case ActionCodes.PrintSilent
                'show with print dialog
                Shell("""" & readerPath & """ /t """ & file & _
                  """ printername drivername portname", AppWinStyle.MinimizedFocus)

        End Select
        ' Returns True for every code, even one that matches no case and starts nothing.
        Return True
    End Function

    Public Shared Function Search(ByRef path As String) As Boolean
        path = ""

        'office is probably a 32 bit application ...
        Const Folder As String = "Microsoft Office\Office"
        Dim prgFilesPath As String = ObraNor.Path.GetSpecialPath(Environment.SpecialFolder.ProgramFiles)
        ' For example, it probes Microsoft Office\Office14\WinWord.exe first, then Office13, down
        ' to Office9, and stops at the first file found.
        For ver As Integer = 14 To 9 Step -1
            If AttemptSearch(prgFilesPath, Folder & ver.ToString(), path) Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' When the file is missing, this returns the Boolean default, False, and leaves result as the
    ''' empty string set by Search.
    ''' </summary>
    Private Shared Function AttemptSearch(ByVal prgPath As String, ByVal relPath As String, ByRef result As String) As Boolean
        If ScanFile(prgPath & "\" & relPath & "\" & WinWordFile, result) Then
            Return True
        End If
    End Function


End Class
