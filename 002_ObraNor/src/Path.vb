Imports System.Runtime.InteropServices

Public Class Path

#Region "Path type"

    Private Const DRIVE_REMOVABLE As Integer = 2
    Private Const DRIVE_FIXED As Integer = 3
    Private Const DRIVE_REMOTE As Integer = 4
    Private Const DRIVE_CDROM As Integer = 5

    ''' <summary>
    ''' Values follow the GetDriveType return codes 0 to 6, so GetDriveType returns the API result
    ''' directly as this type. The DRIVE_ constants above use the same numbers.
    ''' </summary>
    Public Enum DriveTypeCodes
        Unknown = 0
        NoRootDir
        Removable
        Fixed
        Remote
        CDROM
        RAMDisk
    End Enum

#End Region

    Friend Const PATH_SEPARATOR As String = "\"
    Friend Const EXT_SEPARATOR As String = "."

    Private Declare Auto Function GetShortPathName Lib "kernel32" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer
    Private Declare Auto Function PathMakeSystemFolder Lib "Shlwapi.dll" (ByVal path As String) As Integer
    Private Declare Auto Function APIGetDriveType Lib "kernel32" Alias "GetDriveType" (ByVal nDrive As String) As Integer

#Region "File & directory"

    Public Shared Function IsFile(ByVal fullPathFileName As String) As Boolean
        Return System.IO.File.Exists(fullPathFileName)
    End Function

    ''' <summary>
    ''' Dir accepts wildcards and returns only the bare name of the first match, so the full path is
    ''' rebuilt from the parent of fileName; "C:\d\*.log" can give "C:\d\first.log". A relative
    ''' parent is resolved against the current directory. foundFullPathFileName is set only when
    ''' True is returned.
    ''' </summary>
    Public Shared Function SearchFile(ByVal fileName As String, ByRef foundFullPathFileName As String) As Boolean
        ' Dichiara le variabili
        Dim foundPath As String
        Dim parent As String

        fileName = GetStandardPath(fileName)

        ' Se il nome del file contiene solo caratteri validi
        Try
            ' Se esiste un file, Dir ritorner? il percorso completo del file trovato
            ' Il carattere "\" pu? essere prezzo del nome in questo caso Dir non ritorna alcun file anche se fileName punta veramente ad un file
            foundPath = Dir(fileName)
        Catch e As Exception
            Return False
        End Try

        If foundPath Is Nothing Then
            Return False
        ElseIf foundPath.Length = 0 Then
            Return False
        Else
            ' Funzione Dir non riesce a ritornare il percorso completo del file cercato
            parent = Path.GetParent(fileName)
            If Not Path.IsFullPath(parent) Then
                ' GetParent returns its input unchanged when there is no backslash, which means
                ' fileName is a bare name in the current directory.
                If parent = fileName Then
                    parent = Environment.CurrentDirectory
                Else
                    parent = Environment.CurrentDirectory + "\" + parent
                End If
            End If
            foundPath = parent + "\" + GetName(foundPath)
            ' Controlla il risultato
            If Path.IsFile(foundPath) Then
                foundFullPathFileName = foundPath
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Shared Function IsDirectory(ByVal fullPathDirectoryName As String) As Boolean
        Return System.IO.Directory.Exists(Path.GetStandardPath(fullPathDirectoryName))
    End Function

    ''' <summary>
    ''' Both "a\b" and "\a\b" count as not full, because neither begins with the root GetDrive
    ''' finds.
    ''' </summary>
    Public Shared Function IsFullPath(ByVal fullPath As String) As Boolean

        Return (Path.GetDrive(fullPath).Length > 0)
    End Function

    ''' <summary>
    ''' Different spellings of one item, such as a long name and its 8.3 form, are matched by
    ''' comparing short names. This is tried only when both paths exist and are the same kind.
    ''' </summary>
    Public Shared Function IsSameDirectoryOrFile(ByVal path1 As String, ByVal path2 As String) As Boolean
        ' Dichiara le variabili
        Dim shortPath1 As String
        Dim shortPath2 As String

        path1 = path1.ToUpper.Trim
        path2 = path2.ToUpper.Trim

        ' Confronta i nomi
        If String.Compare(path1, path2, True) = 0 Then
            Return True
        End If

        ' Trova gli eventuali link
        If Path.IsFile(path1) AndAlso Path.IsFile(path2) Then
            ' Ok, go ahead!
        ElseIf Path.IsDirectory(path1) AndAlso Path.IsDirectory(path2) Then
            ' Ok, go ahead!
        Else
            ' Leaving without a Return gives the Boolean default, False, and the same happens when
            ' the short names differ.
            Exit Function
        End If

        shortPath1 = Path.GetShortPath(path1)
        shortPath2 = Path.GetShortPath(path2)

        ' Confronta i nomi
        If String.Compare(shortPath1, shortPath2, True) = 0 Then
            Return True
        End If

    End Function

    Public Shared Function SearchDirectory(ByVal directoryName As String, ByRef foundFullPathDirectoryName As String) As Boolean
        ' Dichiara le variabili
        Dim foundPath As String
        Dim parent As String

        directoryName = GetStandardPath(directoryName)

        ' Se il nome del file contiene solo caratteri validi
        Try
            ' Se esiste una directory, Dir ritorner? il percorso completo della directory trovata
            ' I caratteri "\" non sono inclusi nel nome quindi anche se la directory esiste Dir non trova nulla
            foundPath = Dir(directoryName, FileAttribute.Directory)
        Catch e As Exception
            Return False
        End Try

        If foundPath Is Nothing Then
            Return False
        ElseIf foundPath.Length = 0 Then
            Return False
        Else
            ' Funzione Dir non riesce a ritornare il percorso completo della directory cercata
            parent = Path.GetParent(directoryName)
            If Not Path.IsFullPath(parent) Then
                ' Same bare-name case as in SearchFile: there is no backslash, so the current
                ' directory is the parent.
                If parent = directoryName Then
                    parent = Environment.CurrentDirectory
                Else
                    parent = Environment.CurrentDirectory + "\" + parent
                End If
            End If
            foundPath = parent + "\" + GetName(foundPath)
            ' Controlla il risultato
            If Path.IsDirectory(foundPath) Then
                foundFullPathDirectoryName = foundPath
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Exceptions from opening the file are not caught here and reach the caller.
    ''' </summary>
    Public Shared Function IsFileClosed(ByVal fullPathFileName As String) As Boolean
        ' A closed file cannot be read (so write) and this raise an exeption
        Using reader As New IO.StreamReader(fullPathFileName)
            Return reader.BaseStream.CanRead
        End Using
    End Function

#End Region

#Region "Path extraction"

    ''' <summary>
    ''' Removes every trailing backslash, so "C:\Temp\\" gives "C:\Temp" and "C:\" gives "C:". A
    ''' string made only of backslashes comes back unchanged, and an empty or Nothing input is
    ''' returned as is because Len gives 0.
    ''' </summary>
    Public Shared Function GetStandardPath(ByVal path As String) As String
        ' Dichiara variabili
        Dim c As Integer
        Dim letter As String

        ' Legge l'ultimo carattere per vedere se ? un delimitatore
        c = Len(path)
        Do While c
            ' Toglie caratteri finali
            letter = Mid$(path, c, 1)
            If letter <> "\" Then
                ' Il carattere non ? un delimitatore e viene quindi preso nella stringa
                path = Mid$(path, 1, c)
                Exit Do
            End If
            c -= 1
        Loop

        Return path
    End Function

    'format: directory\...\file.ext
    Public Shared Function GetDescription(ByVal path As String, Optional ByVal maxLength As Integer = 50) As String
        ' Dichiara le variabili
        Dim drive As String
        Dim description As String
        Dim length As Integer

        'check
        path = GetStandardPath(path)
        length = path.Length
        If length <= maxLength Then Return path

        'restituisce stringa
        description = path
        drive = GetDrive(description) & "\"
        Dim separatorPosition As Integer
        separatorPosition = drive.Length
        Do
            separatorPosition = InStr(separatorPosition + 1, path, "\", CompareMethod.Text)
            If separatorPosition = 0 Then Return (drive & "...")
            description = drive & "..." & Mid$(path, separatorPosition)
            length = description.Length
            If length < maxLength Then Return description
        Loop

    End Function

    ''' <summary>
    ''' GetShortPathName returns the number of characters written, without the terminating null, or
    ''' 0 on failure such as a path that does not exist. On failure the input is returned unchanged.
    ''' The buffer holds 1024 characters.
    ''' </summary>
    Public Shared Function GetShortPath(ByVal path As String) As String
        ' Dichiara le variabili
        Dim shortPath As String = New String(" "c, 1024)
        Dim result As Integer

        ' Trova il nome corrispondente nel formato DOS
        result = GetShortPathName(GetStandardPath(path), shortPath, shortPath.Length)
        If result Then
            Return Left(shortPath, result)
        Else
            Return path
        End If
    End Function

    ''' <summary>
    ''' Checks each backslash-separated part against the 8.3 form: at most 8 characters before the
    ''' dot, at most 3 after it, and no spaces. Colons are dropped so a "C:" part passes. "PROGRA~1"
    ''' passes, while "Program Files" fails.
    ''' </summary>
    Public Shared Function IsShortPath(ByVal path As String) As Boolean
        ' Dichiara le variabili
        Dim dirs() As String
        Dim dir As String
        Dim ext As String

        ' Divide la stringa nelle varie directory
        dirs = Split(path, "\")

        ' Verifica se tutte le directory sono in formato DOS
        For Each dir In dirs
            ' Toglie il nome del drive
            dir = Replace(dir, ":", "")
            ' Formato DOS per il nome di file: max 8 caratteri iniziali ed eventualmente un'altra estensione di 0..3 caratteri seguita da punto
            ext = GetExtension(dir)
            If ext.Length > 3 OrElse InStr(ext, " ") Then Return False
            ' Si toglie l'estensione e si valuta il nome
            dir = GetName(dir, True)
            If dir.Length > 8 OrElse InStr(dir, " ") Then Return False
        Next

        Return True
    End Function

    Public Shared Function GetExtensionRemovedPath(ByVal path As String) As String
        ' Dichiara variabili
        Dim c As Integer
        Dim letter As String

        ' Legge l'ultimo carattere per vedere se ? un delimitatore
        path = GetStandardPath(path)
        c = path.Length
        Do While c
            ' Toglie caratteri finali
            letter = Mid$(path, c, 1)
            If letter = EXT_SEPARATOR Then
                ' Il carattere non ? un delimitatore e viene quindi preso nella stringa
                path = Mid$(path, 1, c - 1)
                Exit Do
            ElseIf letter = PATH_SEPARATOR Then
                Exit Do
            End If
            c -= 1
        Loop

        Return path
    End Function

    ''' <summary>
    ''' Returns the root without its backslash, such as "C:" for "C:\a\b", and only when the path
    ''' itself starts with that root. A relative path gets the root of the current drive, which it
    ''' does not start with, so "" is returned. Input that makes GetDirectoryRoot throw also gives
    ''' "".
    ''' </summary>
    Public Shared Function GetDrive(ByVal path As String) As String
        ' Dichiara le variabili
        Dim drive As String = Nothing

        ' Verifica che il path sia valido
        Try
            drive = System.IO.Directory.GetDirectoryRoot(path)
            drive = GetStandardPath(drive)
        Catch e As Exception
            ' Non fare nulla
        End Try

        ' Ritorna il risultato
        If drive Is Nothing Then
            Return ""
        ElseIf InStr(path, drive, CompareMethod.Text) = 1 Then
            Return drive
        Else
            Return ""
        End If

    End Function

    Public Shared Function GetParent(ByVal path As String) As String
        ' Dichiara variabili
        Dim c As Integer

        ' Legge l'ultimo carattere per vedere se ? un delimitatore
        path = GetStandardPath(path)
        c = Len(path)
        Do While c
            ' Toglie caratteri finali
            If Mid$(path, c, 1) = "\" OrElse Mid$(path, c, 1) = System.IO.Path.DirectorySeparatorChar Then
                ' Il carattere non ? un delimitatore e viene quindi preso nella stringa
                path = Mid$(path, 1, c - 1)
                Exit Do
            End If
            c -= 1
        Loop

        Return path
    End Function

    Public Shared Function GetName(ByVal path As String, Optional ByVal withoutExtension As Boolean = False) As String
        ' Dichiara variabili
        Dim c As Integer

        ' Toglie estensione, se richiesto
        path = GetStandardPath(path)
        If withoutExtension Then
            path = GetExtensionRemovedPath(path)
        End If

        ' Legge l'ultimo carattere per vedere se ? un delimitatore
        c = Len(path)
        Do While c
            ' Toglie caratteri finali
            If Mid$(path, c, 1) = "\" OrElse Mid$(path, c, 1) = System.IO.Path.DirectorySeparatorChar Then
                ' Il carattere non ? un delimitatore e viene quindi preso nella stringa
                path = Mid$(path, c + 1)
                Exit Do
            End If
            c -= 1
        Loop

        Return path
    End Function

    Public Shared Function GetExtension(ByVal path As String) As String
        ' Dichiara variabili
        Dim c As Integer
        Dim letter As String
        Dim extension As String = ""

        ' Legge l'ultimo carattere per vedere se ? un delimitatore
        path = GetStandardPath(path)
        c = Len(path)
        Do While c
            ' Toglie caratteri finali
            letter = Mid$(path, c, 1)
            If letter = EXT_SEPARATOR Then
                ' Il carattere non ? un delimitatore e viene quindi preso nella stringa
                extension = Mid$(path, c + 1)
                Exit Do
            ElseIf letter = PATH_SEPARATOR Then
                Exit Do
            End If
            c -= 1
        Loop

        Return extension
    End Function

#End Region

#Region "Free path & temp files"

    ''' <summary>
    ''' A trailing "_N" is dropped from the name before searching, so numbering restarts from the
    ''' bare name. With report.txt and report_1.txt present, "report_5.txt" gives report_2.txt. Only
    ''' the first underscore is examined, and the suffix must round-trip through Val, so "my_file_2"
    ''' and "a_01" are kept whole. The name is only tested, not created.
    ''' </summary>
    Public Shared Function GetFreeFileName(ByVal typicalFullPath As String) As String
        ' Dichiara variabili
        Dim parent As String
        Dim fileName As String
        Dim fullPathName As String
        Dim c As Integer
        Dim completeFullPath As String
        Dim extension As String
        Dim position As Integer

        ' Trova l'indice
        parent = GetParent(typicalFullPath)
        fileName = GetName(typicalFullPath, True)
        position = InStr(1, fileName, "_")
        If position > 1 Then
            extension = Mid$(fileName, position + 1)
            If Val(extension).ToString.Trim = extension Then fileName = Left(fileName, position - 1)
        End If
        extension = Path.GetExtension(typicalFullPath)
        If Len(extension) > 0 Then extension = "." + extension

        'create next name
        fullPathName = parent + "\" + fileName
        If IsFile(fullPathName + extension) Then
            'add number
            fullPathName += "_"
            Do
                c = c + 1
                completeFullPath = fullPathName + c.ToString.Trim + extension
            Loop While IsFile(completeFullPath)
        Else
            'name ok
            completeFullPath = fullPathName + extension
        End If

        'Return result
        Return completeFullPath
    End Function

    ''' <summary>
    ''' Same naming rules as GetFreeFileName, but only existing directories are checked, so a file
    ''' with the chosen name is not detected.
    ''' </summary>
    Public Shared Function GetFreeDirectoryPath(ByVal typicalFullPath As String) As String
        ' Dichiara variabili
        Dim parent As String
        Dim fileName As String
        Dim fullPathName As String
        Dim c As Integer
        Dim completeFullPath As String
        Dim extension As String
        Dim position As Integer

        ' Trova l'indice
        parent = GetParent(typicalFullPath)
        fileName = GetName(typicalFullPath, True)
        position = InStr(1, fileName, "_")
        If position > 1 Then
            extension = Mid$(fileName, position + 1)
            If CStr(Val(extension)).Trim = extension Then fileName = Left(fileName, position - 1)
        End If
        extension = Path.GetExtension(typicalFullPath)
        If Len(extension) > 0 Then extension = "." + extension

        'create next name
        fullPathName = parent + "\" + fileName
        If IsDirectory(fullPathName + extension) Then
            'add number
            fullPathName += "_"
            Do
                c = c + 1
                completeFullPath = fullPathName + c.ToString.Trim + extension
            Loop While IsDirectory(completeFullPath)
        Else
            'name ok
            completeFullPath = fullPathName + extension
        End If

        'Return result
        Return completeFullPath
    End Function

    ''' <summary>
    ''' Returns only the free name, without the folder and without the extension; extension is
    ''' passed without its dot. An empty path means the current directory. A missing directory or
    ''' any runtime error gives "". With shortPathName, the base loses one character per pass until
    ''' the free name has at most 8 characters, and the counter keeps its value across passes.
    ''' </summary>
    Public Shared Function GetFreeFileName(ByVal base As String, ByVal extension As String, Optional ByVal path As String = "", Optional ByVal shortPathName As Boolean = False) As String
        ' Dichiara variabili
        Dim result As String
        Dim count As Integer

        On Error GoTo WriteError

        ' Inizializza
        GetFreeFileName = ""
        If path = "" Then path = CurDir()

        ' Verifica che la directory esista
        path = GetStandardPath(path)
        If Not IsDirectory(path) Then Exit Function

        ' Crea il nuovo path
        Do
            ' Prepara la stringa base del file
            If count = 0 Then
                result = base
            Else
                result = base & "_" & count.ToString.Trim
            End If

            ' Verifica che il nome non sia gi? utilizzato
            If extension = "" Then
                If IsFile(path & "\" & result) Then
                    count = count + 1
                    ' Vai al ciclo successivo
                    GoTo SearchNextFile
                Else
                    ' Usa questo nome
                End If
            Else
                If IsFile(path & "\" & result & "." & extension) Then
                    count = count + 1
                    ' Vai al ciclo successivo
                    GoTo SearchNextFile
                Else
                    ' Usa questo nome
                End If
            End If

            ' Esci dal ciclo se il nome va bene o se la stringa non pu? diventare abbastanza corta
            If Not shortPathName OrElse Len(result) <= 8 Then Exit Do

            ' Riduci lunghezza della stringa
            base = Left(base, Len(base) - 1)

SearchNextFile:
        Loop

        ' Ritorna il valore
        Return result

WriteError:
        Return ""
    End Function

    'return the path of current user temp directory
    'ex: 'C:\Documents And Settings\User\Local Settings\Temp'
    Public Shared Function GetTempPath() As String
        'return temp path
        Dim tempPath As String
        ' TMP takes precedence over TEMP. GetEnvironmentVariable gives Nothing for an unset
        ' variable, and the VB = operator treats that as equal to "", so TEMP is tried next. If
        ' neither is set, the result is Nothing.
        tempPath = System.Environment.GetEnvironmentVariable("TMP")
        If tempPath = "" Then tempPath = System.Environment.GetEnvironmentVariable("TEMP")
        Return tempPath
    End Function

    Public Shared Function GetTempFreeFilePath() As String
        'Return path of a free file name
        'the path is in the temp directory and has extension '.tmp'
        Return GetTempFreeFilePath("~.tmp")
    End Function

    ''' <summary>
    ''' Only the name part of typicalName is used; any folder in it is dropped and the name is
    ''' placed in the temp directory.
    ''' </summary>
    Public Shared Function GetTempFreeFilePath(ByVal typicalName As String) As String
        'Return path of a free file name
        'the path is in the temp directory and has extension '.tmp'
        Dim result As String = GetTempPath()
        result = GetStandardPath(result)
        Dim fileName As String = Path.GetName(typicalName)
        result = GetFreeFileName(result & "\" & fileName)
        Return result
    End Function

    Public Shared Function GetTempFreeDirectoryPath() As String
        'Return path of a free directory name
        'the path is in the temp directory
        Return GetTempFreeDirectoryPath("~tmp")
    End Function

    Public Shared Function GetTempFreeDirectoryPath(ByVal typicalName As String) As String
        'Return path of a free directory name
        'the path is in the temp directory
        Dim result As String = GetTempPath()
        result = GetStandardPath(result)
        Dim fileName As String = Path.GetName(typicalName)
        result = GetFreeDirectoryPath(result & "\" & fileName)
        Return result
    End Function

#End Region

#Region "Kill file & directory"

    ''' <summary>
    ''' The VB Kill accepts wildcards, so * or ? in the name removes every match. Any failure,
    ''' including a missing file, gives False.
    ''' </summary>
    Public Shared Function KillFile(ByVal fullPathFileName As String) As Boolean
        ' Cancella il file
        Try
            Kill(fullPathFileName)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing directory gives False without any attempt. With recursive set to False, a
    ''' non-empty directory fails.
    ''' </summary>
    Public Shared Function KillDirectory(ByVal fullPathDirectory As String, ByVal recursive As Boolean) As Boolean
        ' Cancella la directory
        If Path.IsDirectory(fullPathDirectory) Then
            Try
                System.IO.Directory.Delete(fullPathDirectory, recursive)
                Return True
            Catch e As Exception
                Return False
            End Try
        End If
    End Function

    Public Shared Function PutInRecycleBin(ByVal fullPath As String) As Boolean
        Return PutInRecycleBin(New String() {fullPath})
    End Function

    Public Shared Function PutInRecycleBin(ByVal fullPaths() As String) As Boolean
        Dim mPathNames As String
        ' SHFileOperation reads pFrom as a list of null-terminated names followed by one more
        ' null. Joining with a null separates the names, and the two nulls appended end the last
        ' name and the list.
        mPathNames = Join(fullPaths, vbNullChar) & vbNullChar & vbNullChar
        ' Dichiara le variabili
        Dim lngRetValue As Integer
        ' Cancella intera struttura
        Dim FileOp As New SHFILEOPSTRUCT()
        With FileOp
            .hWnd = IntPtr.Zero
            .wFunc = FO_DELETE
            ' This block is unmanaged memory and must be released with FreeHGlobal after the shell
            ' call, whatever the call returns.
            .pFrom = Runtime.InteropServices.Marshal.StringToHGlobalAuto(mPathNames)
            .pTo = IntPtr.Zero
            .hNameMaps = IntPtr.Zero
            ' The flags are separate bits, so adding them is the same as combining them: &H10 +
            ' &H40 = &H50. FOF_ALLOWUNDO is what sends items to the Recycle Bin instead of
            ' deleting them outright, and FOF_NOCONFIRMATION suppresses the shell prompt.
            .fFlags = FOF_NOCONFIRMATION + FOF_ALLOWUNDO
        End With
        ' Mette in CestinoH
        lngRetValue = SHFileOperation(FileOp)
        ' Aggiorna icona sul desktop
        SHChangeNotify(SHCNE_ALLEVENTS, SHCNF_DWORD, IntPtr.Zero, IntPtr.Zero)
        ' Cancella l'allocazione della stringa dalla memoria
        Runtime.InteropServices.Marshal.FreeHGlobal(FileOp.pFrom)
        ' Verifica il risultato delle opera
        If lngRetValue <> 0 Then Return False
        ' A nonzero return code and a set abort flag both count as failure.
        If FileOp.fAnyOperationsAborted <> 0 Then Return False

        ' Return true
        Return True
    End Function

    Private Const FO_DELETE As Integer = &H3
    Private Const FOF_ALLOWUNDO As Integer = &H40
    Private Const FOF_NOCONFIRMATION As Integer = &H10
    Private Const SHCNE_ALLEVENTS As Integer = &H7FFFFFFF
    Private Const SHCNF_DWORD As Integer = &H3

    ''' <summary>
    ''' Field order and types follow the Win32 SHFILEOPSTRUCT layout that the shell reads. fFlags is
    ''' Short because the native flags field is 16 bits, so reordering or retyping a field breaks
    ''' the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Auto)>
    Private Class SHFILEOPSTRUCT
        Public hWnd As IntPtr
        <MarshalAs(UnmanagedType.U4)> Public wFunc As Integer
        Public pFrom As IntPtr
        Public pTo As IntPtr
        Public fFlags As Short
        Public fAnyOperationsAborted As Integer
        Public hNameMaps As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> Public sProgress As String
    End Class

    Private Declare Auto Function SHFileOperation Lib "shell32.dll" (ByVal lpFileOp As SHFILEOPSTRUCT) As Integer
    Private Declare Auto Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)

#End Region

#Region "Search all"

    ''' <summary>
    ''' GetLogicalDrives gives roots such as "C:\", which are stored as "C:".
    ''' </summary>
    Public Shared Function SearchAllDrives(ByRef drives() As String) As Integer
        ' Dichiara le variabili
        Dim c As Integer
        drives = IO.Directory.GetLogicalDrives()
        For c = 0 To drives.Length - 1
            drives(c) = Path.GetStandardPath(drives(c))
        Next
        Return drives.Length
    End Function

    ''' <summary>
    ''' On any error the count is 0 and directories keeps whatever it held, so callers index by the
    ''' returned count, not by the array.
    ''' </summary>
    Public Shared Function SearchAllDirectories(ByVal directory As String, ByVal searchCriteria As String, ByRef directories() As String) As Integer
        ' Dichiara le variabili
        Try
            directories = IO.Directory.GetDirectories(directory, searchCriteria)
        Catch e As Exception
            Exit Function
        End Try
        Return directories.Length
    End Function

    ''' <summary>
    ''' Same error rule as SearchAllDirectories: count 0 and files left as it was.
    ''' </summary>
    Public Shared Function SearchAllFiles(ByVal directory As String, ByVal searchCriteria As String, ByRef files() As String) As Integer
        ' Dichiara le variabili
        Try
            files = IO.Directory.GetFiles(directory, searchCriteria)
        Catch e As Exception
            Exit Function
        End Try
        Return files.Length
    End Function

#End Region

#Region "Create path"

    ''' <summary>
    ''' Returns True only when this call creates the directory. An existing directory gives False,
    ''' which is why callers test IsDirectory first.
    ''' </summary>
    Public Shared Function CreatePath(ByVal pathToCreate As String) As Boolean
        ' Verifica se esiste gi?
        If Not Path.IsDirectory(pathToCreate) Then
            ' Crea il percorso
            Try
                System.IO.Directory.CreateDirectory(pathToCreate)
                Return True
            Catch e As Exception
                Return False
            End Try
        End If
    End Function

#End Region

#Region "Special path"

    Public Shared Function GetSystemPath() As String
        ' Dichiara variabili
        Dim result As String = Nothing

        ' Crea percorso
        Try
            result = System.Environment.SystemDirectory
        Catch e As Exception
            ' Nessuna azione: il comando ? andato in eror
        End Try

        ' Ritorna il risultato
        Return result
    End Function

    ''' <summary>
    ''' "C:\Windows\System32" gives "C:\Windows". If the system path could not be read, Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function GetWindowsPath() As String
        ' Crea percorso
        Dim result As String = Path.GetParent(Path.GetSystemPath)
        Return result
    End Function

    Public Shared Function GetSpecialPath(ByVal specialPathCode As Environment.SpecialFolder) As String
        Return System.Environment.GetFolderPath(specialPathCode)
    End Function

#End Region

#Region "Format"

    ''' <summary>
    ''' Adds a double quote at each end that lacks one, so C:\My Files becomes "C:\My Files" and an
    ''' already quoted path stays unchanged.
    ''' </summary>
    Public Shared Function GetFormattedPath(ByVal path As String) As String
        ' Controlla se il percorso ha uno spazio
        If Not path.StartsWith(ControlChars.Quote) Then path = ControlChars.Quote & path
        If Not path.EndsWith(ControlChars.Quote) Then path = path & ControlChars.Quote
        ' Ritorna il valore previsto
        Return path
    End Function

#End Region

#Region "Copy file or directory"

    Public Shared Function CopyFile(ByVal sourcePath As String, ByVal destinationPath As String, ByVal overWriteIfExist As Boolean) As Boolean
        ' Controlla che esista il percorso di destinazione
        Dim parent As String = GetParent(destinationPath)
        If parent <> GetStandardPath(destinationPath) AndAlso Not IsDirectory(parent) AndAlso Not CreatePath(parent) Then Return False
        ' Copia il file
        Try
            System.IO.File.Copy(sourcePath, destinationPath, overWriteIfExist)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies subfolders first, depth first, and then the files. It stops at the first failure and
    ''' leaves whatever was already copied in place.
    ''' </summary>
    Public Shared Function CopyDirectory(ByVal sourcePath As String, ByVal destinationPath As String, ByVal overWriteFilesIfExist As Boolean) As Boolean
        ' Dichiara le variabili
        Dim c As Integer
        Dim directoryCount As Integer
        Dim directories() As String = Nothing
        Dim fileCount As Integer
        Dim files() As String = Nothing

        ' Controlla che esista il percorso di destinazione
        If Not IsDirectory(destinationPath) AndAlso Not CreatePath(destinationPath) Then Return False
        ' Copia le directory collocate nella cartella origine
        directoryCount = SearchAllDirectories(sourcePath, "*.*", directories)
        For c = 0 To directoryCount - 1
            If Not CopyDirectory(directories(c), destinationPath & PATH_SEPARATOR & GetName(directories(c)), overWriteFilesIfExist) Then Return False
        Next
        ' Copia i file collocati nella cartella origine
        fileCount = SearchAllFiles(sourcePath, "*.*", files)
        For c = 0 To fileCount - 1
            If Not CopyFile(files(c), destinationPath & PATH_SEPARATOR & GetName(files(c)), overWriteFilesIfExist) Then Return False
        Next
        ' Esce senza errori
        Return True
    End Function

#End Region

#Region "Move file or directory"

    ''' <summary>
    ''' File.Move refuses an existing destination, so with overWriteIfExist the destination is
    ''' deleted first. If the move then fails, the old destination is already gone.
    ''' </summary>
    Public Shared Function MoveFile(ByVal sourcePath As String, ByVal destinationPath As String, ByVal overWriteIfExist As Boolean) As Boolean
        ' Verifica se il file deve essere sovrascritto
        If overWriteIfExist AndAlso IsFile(destinationPath) AndAlso Not KillFile(destinationPath) Then Return False
        ' Controlla che esista il percorso di destinazione
        Dim parent As String = GetParent(destinationPath)
        If parent <> GetStandardPath(destinationPath) AndAlso Not IsDirectory(parent) AndAlso Not CreatePath(parent) Then Return False
        ' Sposta il file
        Try
            System.IO.File.Move(sourcePath, destinationPath)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the contents item by item and deletes the source tree only at the end. A failure
    ''' partway leaves items split between source and destination.
    ''' </summary>
    Public Shared Function MoveDirectory(ByVal sourcePath As String, ByVal destinationPath As String, ByVal overWriteFilesIfExist As Boolean) As Boolean
        ' Dichiara le variabili
        Dim c As Integer
        Dim directoryCount As Integer
        Dim directories() As String = Nothing
        Dim fileCount As Integer
        Dim files() As String = Nothing

        ' Controlla che esista il percorso di destinazione
        If Not IsDirectory(destinationPath) AndAlso Not CreatePath(destinationPath) Then Return False
        ' Sposta le directory collocate nella cartella origine
        directoryCount = SearchAllDirectories(sourcePath, "*.*", directories)
        For c = 0 To directoryCount - 1
            If Not MoveDirectory(directories(c), destinationPath & PATH_SEPARATOR & GetName(directories(c)), overWriteFilesIfExist) Then Return False
        Next
        ' Sposta i file collocati nella cartella origine
        fileCount = SearchAllFiles(sourcePath, "*.*", files)
        For c = 0 To fileCount - 1
            If Not MoveFile(files(c), destinationPath & PATH_SEPARATOR & GetName(files(c)), overWriteFilesIfExist) Then Return False
        Next
        ' Cancella la cartella origine
        If Not KillDirectory(sourcePath, True) Then Return False
        ' Esce senza errori
        Return True
    End Function

#End Region

#Region "Get drive type"

    Public Shared Function GetDriveType(ByVal driveName As String) As DriveTypeCodes
        Return APIGetDriveType(driveName)
    End Function

#End Region

End Class
