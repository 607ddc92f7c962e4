' Wraps the standard Windows Forms file and color dialogs and the shell folder browser in shared
' functions. Each function returns True only when the user confirms, and then writes the choice
' into a ByRef argument; otherwise that argument keeps the caller's value. Every file and color
' function creates its own dialog, configures it, shows it modally and disposes it before
' returning. Folder selection goes through the private FolderBrowser class. It calls the shell
' directly through P/Invoke and uses a callback to set the caption and start selection, and to let
' an optional IFolderValidator enable or disable OK.
Option Explicit On
Option Strict On


Imports System.Runtime.InteropServices

Public Class Dialog

   ''' <summary>
   ''' The answer of a dialog, with the value of the matching DialogResult.
   ''' </summary>
   Public Enum STATUS
      ''' <summary>
      ''' Only OK is defined, and its numeric value is taken from DialogResult.OK, so a STATUS and a
      ''' DialogResult compare by the same number.
      ''' </summary>
      OK = DialogResult.OK
   End Enum

#Region "Save/Open File"

   ''' <summary>
   ''' Opens a single file that must exist. The start folder and the suggested name are both derived
   ''' from startFileName through the Path helpers, so one full path seeds both fields.
   ''' </summary>
   Public Shared Function OpenFile(ByVal title As String, ByVal startFileName As String, ByVal filter As String, ByVal filterIndex As Integer, ByRef fileName As String) As Boolean

      Dim openDialog As New OpenFileDialog()

      openDialog.CheckPathExists = True
      openDialog.CheckFileExists = True
      openDialog.Multiselect = False
      openDialog.ValidateNames = True
      openDialog.DereferenceLinks = True

      openDialog.Title = title
      openDialog.InitialDirectory = Path.GetParent(startFileName)
      openDialog.FileName = Path.GetName(startFileName, False)
      openDialog.Filter = filter
      openDialog.FilterIndex = filterIndex
      ' RestoreDirectory makes the dialog put the process's current directory back after closing,
      ' so browsing here does not change how relative paths resolve elsewhere.
      openDialog.RestoreDirectory = True

      ' The function name doubles as the result variable, and fileName is assigned only on OK, so
      ' a cancel leaves the caller's string as it was.
      OpenFile = (openDialog.ShowDialog() = DialogResult.OK)

      If (OpenFile) Then fileName = openDialog.FileName

      openDialog.Dispose()

   End Function


   ''' <summary>
   ''' Same as the previous overload, except that fileShouldExist drives CheckFileExists; False lets
   ''' the user type the name of a file that is not there yet.
   ''' </summary>
   Public Shared Function OpenFile(ByVal title As String, ByVal startFileName As String, ByVal filter As String, ByVal filterIndex As Integer, ByVal fileShouldExist As Boolean, ByRef fileName As String) As Boolean

      Dim openDialog As New OpenFileDialog()

      openDialog.CheckPathExists = True
      openDialog.CheckFileExists = fileShouldExist
      openDialog.Multiselect = False
      openDialog.ValidateNames = True
      openDialog.DereferenceLinks = True

      openDialog.Title = title
      openDialog.InitialDirectory = Path.GetParent(startFileName)
      openDialog.FileName = Path.GetName(startFileName, False)
      openDialog.Filter = filter
      openDialog.FilterIndex = filterIndex
      openDialog.RestoreDirectory = True

      OpenFile = (openDialog.ShowDialog() = DialogResult.OK)

      If (OpenFile) Then fileName = openDialog.FileName

      openDialog.Dispose()
   End Function


   ''' <summary>
   ''' Takes the start folder and the suggested name separately instead of splitting one path; the
   ''' folder is passed through Path.GetStandardPath first.
   ''' </summary>
   Public Shared Function OpenFile(ByVal title As String, ByVal initialDirectory As String, ByVal initialFilename As String, ByVal filter As String, ByVal filterIndex As Integer, ByVal fileShouldExist As Boolean, ByRef fileName As String) As Boolean

      Dim openDialog As New OpenFileDialog()

      openDialog.CheckPathExists = True
      openDialog.CheckFileExists = fileShouldExist
      openDialog.Multiselect = False
      openDialog.ValidateNames = True
      openDialog.DereferenceLinks = True

      openDialog.Title = title
      openDialog.InitialDirectory = Path.GetStandardPath(initialDirectory)
      openDialog.FileName = initialFilename
      openDialog.Filter = filter
      openDialog.FilterIndex = filterIndex
      openDialog.RestoreDirectory = True

      OpenFile = (openDialog.ShowDialog() = DialogResult.OK)

      If (OpenFile) Then fileName = openDialog.FileName

      openDialog.Dispose()
   End Function

   ''' <summary>
   ''' Adds canCancel, which decides whether the user may leave the dialog without choosing a file.
   ''' </summary>
   Public Shared Function OpenFile(ByVal title As String, ByVal initialDirectory As String, ByVal initialFilename As String, ByVal filter As String, ByVal filterIndex As Integer, ByVal fileShouldExist As Boolean, ByVal canCancel As Boolean, ByRef fileName As String) As Boolean

      Dim openDialog As New OpenFileDialog()

      openDialog.CheckPathExists = True
      openDialog.CheckFileExists = fileShouldExist
      openDialog.Multiselect = False
      openDialog.ValidateNames = True
      openDialog.DereferenceLinks = True

      openDialog.Title = title
      openDialog.InitialDirectory = Path.GetStandardPath(initialDirectory)
      openDialog.FileName = initialFilename
      openDialog.Filter = filter
      openDialog.FilterIndex = filterIndex
      openDialog.RestoreDirectory = True

      ' With canCancel False, the dialog is shown again after every cancel or close, so the loop
      ' ends only on OK; fileName is then always set and the function always returns True.
      If (Not canCancel) Then
         Do
            OpenFile = (openDialog.ShowDialog() = DialogResult.OK)
         Loop Until (OpenFile)
         fileName = openDialog.FileName
      Else
         ' With canCancel True, this behaves exactly like the overload without that parameter.
         OpenFile = (openDialog.ShowDialog() = DialogResult.OK)
         If (OpenFile) Then fileName = openDialog.FileName
      End If

      openDialog.Dispose()
   End Function

   ''' <summary>
   ''' Multi-select variant: fileNames is replaced as a whole with every selected path, and only on
   ''' OK.
   ''' </summary>
   Public Shared Function OpenFile(ByVal title As String, ByVal startFileName As String, ByVal filter As String, ByVal filterIndex As Integer, ByRef fileNames As String()) As Boolean

      '---- Possible only if file should exist!

      Dim openDialog As New OpenFileDialog()

      openDialog.CheckPathExists = True
      openDialog.CheckFileExists = True
      openDialog.Multiselect = True
      openDialog.ValidateNames = True
      openDialog.DereferenceLinks = True

      openDialog.Title = title
      openDialog.InitialDirectory = Path.GetParent(startFileName)
      openDialog.FileName = Path.GetName(startFileName, False)
      openDialog.Filter = filter
      openDialog.FilterIndex = filterIndex
      openDialog.RestoreDirectory = True

      OpenFile = (openDialog.ShowDialog() = DialogResult.OK)

      If (OpenFile) Then fileNames = openDialog.FileNames

      openDialog.Dispose()

   End Function


   ''' <summary>
   ''' Asks before overwriting an existing file but not before creating a new one; CheckFileExists
   ''' is False so a name that does not exist yet is accepted.
   ''' </summary>
   Public Shared Function SaveFile(ByVal title As String, ByVal startFileName As String, ByVal filter As String, ByVal filterIndex As Integer, ByRef fileName As String) As Boolean

      Dim saveDialog As New SaveFileDialog()

      saveDialog.CheckPathExists = True
      saveDialog.CreatePrompt = False
      saveDialog.OverwritePrompt = True
      saveDialog.ValidateNames = True

      saveDialog.Title = title
      saveDialog.InitialDirectory = Path.GetParent(startFileName)
      saveDialog.FileName = Path.GetName(startFileName, False)
      saveDialog.CheckFileExists = False
      saveDialog.Filter = filter
      saveDialog.FilterIndex = filterIndex
      saveDialog.RestoreDirectory = True

      SaveFile = (saveDialog.ShowDialog() = DialogResult.OK)

      If (SaveFile) Then fileName = saveDialog.FileName

      saveDialog.Dispose()

   End Function

   ''' <summary>
   ''' Same as the previous SaveFile, but the caller decides whether the dialog appends the filter's
   ''' extension to a name typed without one.
   ''' </summary>
   Public Shared Function SaveFile(ByVal title As String, ByVal startFileName As String, ByVal addExtension As Boolean, ByVal filter As String, ByVal filterIndex As Integer, ByRef fileName As String) As Boolean

      Dim saveDialog As New SaveFileDialog()

      saveDialog.CheckPathExists = True
      saveDialog.CreatePrompt = False
      saveDialog.OverwritePrompt = True
      saveDialog.ValidateNames = True
      saveDialog.AddExtension = addExtension

      saveDialog.Title = title
      saveDialog.InitialDirectory = Path.GetParent(startFileName)
      saveDialog.FileName = Path.GetName(startFileName, False)
      saveDialog.CheckFileExists = False
      saveDialog.Filter = filter
      saveDialog.FilterIndex = filterIndex
      saveDialog.RestoreDirectory = True

      SaveFile = (saveDialog.ShowDialog() = DialogResult.OK)

      If (SaveFile) Then fileName = saveDialog.FileName

      saveDialog.Dispose()

   End Function

#End Region

#Region "Color"

   ''' <summary>
   ''' Presets the picker with colorA. On OK the picked color is written back through the ByRef
   ''' argument; on cancel colorA is untouched and False is returned.
   ''' </summary>
   Public Shared Function Color(ByRef colorA As System.Drawing.Color) As Boolean

      Dim colorPick As New ColorDialog

      colorPick.Color = colorA
      Color = (colorPick.ShowDialog() = DialogResult.OK)
      If Color Then colorA = colorPick.Color
      colorPick.Dispose()

   End Function

#End Region

#Region "Folder"
   ''' <summary>
   ''' Forwards to FolderBrowser. hWndOwner is the native owner window handle as a 32-bit integer,
   ''' and validator may be Nothing to skip per-selection checks.
   ''' </summary>
   Public Shared Function OpenFolder(ByVal hWndOwner As Integer, ByVal caption As String, ByVal title As String, ByVal startFolderPath As String, ByVal validator As IFolderValidator, ByRef folderPath As String) As Boolean
      Return FolderBrowser.OpenFolder(hWndOwner, caption, title, startFolderPath, validator, folderPath)
   End Function

   ''' <summary>
   ''' Implemented by callers to decide, each time the user selects a folder in the browser, whether
   ''' OK may be pressed; it receives the selection's file-system path.
   ''' </summary>
   Public Interface IFolderValidator

      Function IsValidFolder(ByVal folder As String) As Boolean

   End Interface


#Region "FolderBrowser"

   ''' <summary>
   ''' Keeps the caption, start path and validator of one browse in instance fields, because the
   ''' native callback reaches them only through the delegate bound to this instance. OpenFolder
   ''' creates a new instance per call, so nothing carries over between browses.
   ''' </summary>
   Private Class FolderBrowser
      Private Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Int32)

      Private Declare Function CoInitialize Lib "ole32.dll" (<MarshalAs(UnmanagedType.AsAny)> ByVal o As Object) As Int32
      Private Declare Sub CoUninitialize Lib "ole32.dll" ()
      ''' <summary>
      ''' These are the ANSI entry points, so strings are marshalled as single-byte text, and
      ''' pointers and handles travel as Int32.
      ''' </summary>
      Private Declare Function SHBrowseForFolder Lib "shell32" Alias "SHBrowseForFolderA" (ByRef lpbi As BrowseInfo) As Int32
      Private Declare Function SHGetPathFromIDList Lib "shell32" Alias "SHGetPathFromIDListA" (ByVal pidList As Int32, ByVal lpBuffer As String) As Int32
      Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As String) As Int32
      Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32

      ''' <summary>
      ''' Sequential layout mirrors the shell's BROWSEINFO structure field by field, so the member
      ''' order must not change.
      ''' </summary>
      <StructLayout(LayoutKind.Sequential)> _
      Private Structure BrowseInfo
         Dim hWnd As Int32
         Dim pIDLRoot As Int32
         <MarshalAs(UnmanagedType.LPStr)> Dim pszDisplayName As String
         <MarshalAs(UnmanagedType.LPStr)> Dim lpszTitle As String
         Dim ulFlags As Int32
         Dim lpfnCallBack As CBFunction
         Dim lParam As Int32
         Dim iImage As Int32
      End Structure

      ''' <summary>
      ''' Signature of the shell's browse callback: dialog window handle, message code, message
      ''' parameter and the lParam given in BrowseInfo.
      ''' </summary>
      Private Delegate Function CBFunction(ByVal hWnd As Int32, ByVal uMsg As Int32, ByVal lParam As Int32, ByVal lpData As Int32) As Int32

      <Flags()> _
      Private Enum BrowseDialogFlags As Integer
         BIF_RETURNONLYFSDIRS = &H1
         BIF_DONTGOBELOWDOMAIN = &H2
         BIF_STATUSTEXT = &H4
         BIF_RETURNFSANCESTORS = &H8
         BIF_EDITBOX = &H10
         BIF_VALIDATE = &H20
         BIF_NEWDIALOGSTYLE = &H40
         BIF_NONEWFOLDERBUTTON = &H200
         BIF_BROWSEFORCOMPUTER = &H1000
         BIF_BROWSEFORPRINTER = &H2000
         BIF_BROWSEINCLUDEFILES = &H4000
      End Enum

      Private Const WM_USER As Integer = &H400
      Private Const WM_SETTEXT As Integer = &HC
      ''' <summary>
      ''' The BFFM_INITIALIZED and BFFM_SELCHANGED codes arrive in the callback from the shell; the
      ''' WM_USER-based codes are messages sent back to the dialog window.
      ''' </summary>
      Private Const BFFM_INITIALIZED As Integer = 1
      Private Const BFFM_SELCHANGED As Integer = 2
      Private Const BFFM_ENABLEOK As Integer = WM_USER + 101
      Private Const BFFM_SETSELECTION As Integer = WM_USER + 102
      Private Const BFFM_SETSTATUSTEXT As Integer = WM_USER + 100
      ''' <summary>
      ''' Buffers are sized MAX_PATH + 1 to leave room for the terminating null character.
      ''' </summary>
      Private Const MAX_PATH As Integer = 260
      Private Const S_OK As Integer = 0
      Private Const STATUS_ID As Integer = 12916

      ''' <summary>
      ''' Copied from Browse's arguments just before the dialog opens, and read only by
      ''' BrowseCallbackProc.
      ''' </summary>
      Private _caption As String
      Private _startPath As String
      Private _validator As IFolderValidator

      ''' <summary>
      ''' Private so that instances come only from OpenFolder.
      ''' </summary>
      Private Sub New()
         MyBase.New()
      End Sub

      Public Shared Function OpenFolder(ByVal hwnd As Integer, ByVal caption As String, ByVal title As String, ByVal startFolderPath As String, ByVal validator As IFolderValidator, ByRef folderPath As String) As Boolean
         Return (New FolderBrowser()).Browse(hwnd, caption, title, startFolderPath, validator, folderPath)
      End Function

      ''' <summary>
      ''' Fills BrowseInfo and stores the callback's data in fields. It then initialises COM for the
      ''' thread, shows the shell dialog and converts the returned item ID list to a path. On cancel
      ''' SHBrowseForFolder returns 0, so path is not written and the function keeps its default
      ''' False.
      ''' </summary>
      Private Function Browse(ByVal hwnd As Integer, ByVal caption As String, ByVal title As String, ByVal startPath As String, ByVal validator As IFolderValidator, ByRef path As String) As Boolean
         Dim coInit As Boolean
         Dim ret As Int32
         Dim bf As BrowseInfo

         With bf
            .hWnd = hwnd
            .pIDLRoot = 0
            ' The shell writes the display name into this buffer, so it is pre-filled with
            ' MAX_PATH + 1 spaces.
            .pszDisplayName = Space(MAX_PATH + 1)
            .lpszTitle = title
            .ulFlags = 583
            ' Binding to this instance's method is what gives the callback access to _caption,
            ' _startPath and _validator.
            .lpfnCallBack = AddressOf Me.BrowseCallbackProc
            .lParam = 0
            .iImage = 0
         End With

         _caption = caption
         _startPath = startPath
         _validator = validator
         ' CoUninitialize is called below only when this call succeeded (S_OK or S_FALSE).
         coInit = (CoInitialize(Nothing) >= S_OK) 'true or false
         ' Blocks until the dialog closes and returns a pointer to the selected item ID list, or 0
         ' when the user cancels.
         ret = SHBrowseForFolder(bf)
         If ret <> 0 Then
            ' The path must be read before CoTaskMemFree, because the caller owns the returned ID
            ' list and it is invalid once freed.
            path = GetPath(ret)
            CoTaskMemFree(ret)
            Browse = True
         End If
         If coInit Then CoUninitialize()
      End Function

      ''' <summary>
      ''' Runs on the dialog's thread. On initialization it sets the window text to _caption and
      ''' selects _startPath; wParam 1 tells the shell that lParam is a path string rather than an
      ''' ID list. On each selection change, lp is the new item's ID list: its path goes to the
      ''' validator, and OK is enabled or disabled to match. Exceptions are caught so none travel
      ''' back into native code, and the function always returns 0.
      ''' </summary>
      Private Function BrowseCallbackProc(ByVal hWnd As Int32, ByVal uMsg As Int32, ByVal lp As Int32, ByVal pData As Int32) As Int32
         Try
            Select Case uMsg
               Case BFFM_INITIALIZED
                  SendMessage(hWnd, WM_SETTEXT, 0, _caption)
                  SendMessage(hWnd, BFFM_SETSELECTION, 1, _startPath)
               Case BFFM_SELCHANGED
                  If _validator IsNot Nothing Then
                     ' A selection with no file-system path yields an empty string from GetPath
                     ' and is still passed to the validator.
                     Dim folder As String = GetPath(lp)
                     If folder IsNot Nothing Then
                        If _validator.IsValidFolder(folder) Then
                           SendMessage(hWnd, BFFM_ENABLEOK, 0, 1)
                        Else
                           SendMessage(hWnd, BFFM_ENABLEOK, 0, 0)
                        End If
                     End If
                  End If
            End Select
         Catch
            ' do nothing!
         End Try
      End Function

      ''' <summary>
      ''' Converts an item ID list to a path: SHGetPathFromIDList fills a space-padded buffer, which
      ''' is then cut at the first null character. Returns an empty string for a 0 pointer, or when
      ''' no null is found because the buffer was left untouched.
      ''' </summary>
      Private Function GetPath(ByVal pIDL As Integer) As String
         Dim ret As Integer
         Dim path As String = ""
         If pIDL <> 0 Then
            Dim s As String = Space(MAX_PATH + 1)
            ret = SHGetPathFromIDList(pIDL, s)
            ' InStr is 1-based, so a null at position 11 means a 10-character path and
            ' Substring(0, 10) keeps it.
            ret = InStr(1, s, Chr(0))
            If (ret > 0) Then path = s.Substring(0, ret - 1)
         End If
         Return path
      End Function

   End Class

#End Region

#End Region

End Class
