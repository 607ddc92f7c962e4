''' <summary>
''' Starts Adobe Reader with command-line switches to show or print a file, and finds the Reader
''' executable under the Program Files folders. Launch builds a quoted command line for each
''' ActionCodes value and starts it with Shell. Search probes a fixed list of install folders,
''' newest version first, and passes each candidate through AttemptSearch and ScanFile, which fill
''' the ByRef path only when the file exists.
''' </summary>
Public Class AdobeLaunch
    Inherits ApplicationLaunch

    Private Const AdobeReaderFile As String = "AcroRd32.exe"
    Public Shared Function Launch(ByVal readerPath As String, ByVal file As String, _
        ByVal code As ActionCodes, ByVal pageNumber As Integer) As Boolean

        Const pgwStyle As AppWinStyle = AppWinStyle.NormalFocus
        Select Case code
            Case ActionCodes.Show
                ' For example, pageNumber 3 gives "reader" /A "page=3=OpenActions" "file". A value
                ' of 0 or less opens the file at its default page.
                If (pageNumber > 0) Then

                    'show starting at given page
                    Shell("""" & readerPath & """ /A ""page=" & _
                      pageNumber.ToString() & "=OpenActions"" " & """" & _
                      file & """", pgwStyle)
                Else
                    'show
                    Shell("""" & readerPath & """ " & """" & _
                      file & """", pgwStyle)
                End If

            Case ActionCodes.Print
                'show with print dialog
                Shell("""" & readerPath & """ /p """ & file & """", pgwStyle)

            Case ActionCodes.PrintSilent
                'print using given printform / drivername / portname

                '/t "filename""printername" ["drivername"] ["portname"]
                Shell("""" & readerPath & """ /t """ & file & _
                  """ printername drivername portname", _
                  AppWinStyle.MinimizedFocus)
            Case Else
                ' Codes that no case handles start nothing and report False.
                Return False
        End Select
        Return True
    End Function

    Public Shared Function Search(ByRef path As String) As Boolean
        ' Clearing path first means a caller sees an empty string when nothing is found.
        path = ""

        'search 64 bit first, then 32 bit
        Dim prg As String = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
        ' PROGRAMFILES(X86) is defined only on 64-bit Windows. There the Reader DC folder is tried
        ' first, then Reader 20.0 down to 5.0.
        If (prg IsNot Nothing) AndAlso (prg.Length > 0) Then
            'os is 64 bit - now look for specific version
            If AttemptSearch(prg, "Adobe\Acrobat Reader DC\Reader", path) Then Return True
            For ver As Integer = 20 To 5 Step -1
                If AttemptSearch(prg, "Adobe\Reader " & _
                    ver.ToString() & ".0\Reader", path) Then Return True
            Next
        End If

        'os may be 32 bit - now look for specific version
        prg = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        ' This runs when the first pass found nothing. It probes the same versions, 20.0 down to
        ' 5.0, under the native Program Files folder.
        For ver As Integer = 20 To 5 Step -1
            If AttemptSearch(prg, "Adobe\Reader " & _
                ver.ToString() & ".0\Reader", path) Then Return True
        Next

        Return False
    End Function


    ''' <summary>
    ''' When the executable is missing, this falls through and returns the Boolean default, False,
    ''' and leaves result unchanged.
    ''' </summary>
    Private Shared Function AttemptSearch(ByVal prgPath As String, ByVal relPath As String, ByRef result As String) As Boolean
        If ScanFile(prgPath & "\" & relPath & "\" & AdobeReaderFile, result) Then
            Return True
        End If
    End Function


End Class
