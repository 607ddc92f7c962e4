' Windows Forms control that keeps up to four attachment file paths in _files and shows them,
' index by index, as items in listFiles. Paths arrive through the Files setter, the Add button's
' open-file dialog or a file drop. The button and drop paths pass a duplicate check, IsValidFile
' and CanAdd before being appended, and each change ends in RefreshButtons, which updates which
' buttons are enabled. The allowed extensions come from a lazily built FilterItem list that also
' feeds the dialog filter and the icons keyed by extension. Allegati reads each listed file from
' disk and encodes its content in Base64.
Imports System.IO
Imports System.Text

''' <summary>
''' Lista attachment
''' ATTENZIONE: se aggiungo qualche estensione all'elenco da utilizzare per permettere la selezione di file, devo fare assolutamente la stessa cosa in programma 
'''
''' </summary>
''' <remarks></remarks>
Partial Public Class AttachmentControl
    Inherits CheckedControl

    ''' <summary>
    ''' Limits checked by CanAdd: at most four files, each up to 500,000 bytes, and up to 2,000,000
    ''' bytes together. Paths assigned through Files do not go through these checks.
    ''' </summary>
    Private Const MAX_FILES_COUNT As Integer = 4
    Private Const MAX_FILE_LENGTH As Integer = 500000           '500 KB
    Private Const MAX_FILES_LENGTH As Integer = 2000000         '2.0 MB
    ''' <summary>
    ''' Allowed extensions with their filter descriptions; created on the first call to
    ''' GetAllowedFilter, so read it only through that method.
    ''' </summary>
    Private _items As List(Of FilterItem)
    ''' <summary>
    ''' Current paths, kept in step with listFiles so that list item i shows _files(i); any change
    ''' to this array has to be matched in the list. Starts empty and is reset to a zero-length
    ''' array rather than Nothing.
    ''' </summary>
    Private _files() As String = New String() {}
#Region " Class filter item "
    Private Class FilterItem
        Public ReadOnly Ext As String
        Public ReadOnly Description As String
        Public Sub New(ByVal ext As String, ByVal description As String)
            Me.Ext = ext
            Me.Description = description
        End Sub
    End Class

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' percorsi dei file da allegare
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Files() As String()
        Get
            ' Returns a copy, so callers cannot change the stored paths; an empty _files gives
            ' result(-1), a zero-length array.
            If _files IsNot Nothing Then
                Dim result(_files.Length - 1) As String
                _files.CopyTo(result, 0)
                Return result
            Else
                Return New String() {}
            End If
        End Get
        Set(ByVal value As String())
            ' Rebuilds the list only when the new array differs in length or in any element,
            ' compared case-sensitively. Assigning Nothing clears the list.
            If Not ArraysAreMatching(value, _files) Then
                If value IsNot Nothing Then
                    ' Copies value into a new array, so later changes to the caller's array do not
                    ' reach _files.
                    ReDim _files(value.Length - 1)
                    value.CopyTo(_files, 0)
                Else
                    ReDim _files(-1)
                End If
                AddItems()
                RefreshButtons()
            End If
        End Set
    End Property


    ''' <summary>
    ''' allegati con il contenuto dei file in base64
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Allegati() As Allegati()
        Get
            ' Files are read from disk on every call, so each access re-reads every file. Returns
            ' an empty array while no paths have been set.
            If _files IsNot Nothing Then
                ' One Allegati per stored path, in the same order as the list.
                Dim result(_files.Length - 1) As Allegati
                Dim utf As New System.Text.UTF8Encoding()

                For index As Integer = 0 To _files.Length - 1
                    Dim file As New FileStream(_files(index), FileMode.Open, FileAccess.Read)
                    Dim bytesFile As BinaryReader = New BinaryReader(file)

                    Dim size As Integer = file.Length
                    Dim bytes(size - 1) As Byte


                    ' The whole file is read in one call into a buffer sized to its length, then
                    ' Base64-encoded.
                    bytesFile.Read(bytes, 0, size)

                    bytesFile.Close()
                    file.Dispose()

                    result(index) = New Allegati()
                    ' Compression algorithm and description are left empty; format and name are
                    ' taken from the path through ObraNor.Path.
                    result(index).AlgoritmoCompressione = ""
                    result(index).DescrizioneAttachment = ""
                    result(index).FormatoAttachment = ObraNor.Path.GetExtension(_files(index))
                    result(index).NomeAttachment = ObraNor.Path.GetName(_files(index), False)
                    result(index).Attachment = Convert.ToBase64String(bytes)
                Next
                Return result
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the icons once: if the image list already holds any image it returns at once,
    ''' otherwise it adds one generated icon per allowed extension, keyed by the extension text so
    ''' ListViewItem.ImageKey can find it.
    ''' </summary>
    Private Sub AssertIcons()
        If ImageList1.Images.Count > 0 Then Exit Sub
        Dim exts() As String = Nothing
        GetAllowedExtensions(exts)
        For Each ext As String In exts
            AssertIcon(ext)
        Next
    End Sub

    ''' <summary>
    ''' Skips extensions that already have an image under that key, so repeated calls do not add
    ''' duplicates.
    ''' </summary>
    Private Sub AssertIcon(ByVal ext As String)
        Dim icon As Bitmap = Nothing
        If ImageList1.Images(ext) Is Nothing Then
            icon = New Bitmap(32, 32)
            If CreateIconFileBitmap(ext, icon) Then
                ImageList1.Images.Add(ext, icon)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints on bitmap the icon of a file type: a sheet with the extension written on it.
    ''' </summary>
    Private Function CreateIconFileBitmap(ByVal ext As String, ByVal bitmap As Bitmap) As Boolean
        ' Page outline inside the 32x32 bitmap: top edge from x 5, a folded corner cut from (21,1)
        ' to (27,7), bottom at y 30. The extension is drawn centred in the band from y 10 to 24 in
        ' a 7-pixel bold font.
        Dim sheet() As Point = {New Point(5, 1), New Point(21, 1), New Point(27, 7), New Point(27, 30), New Point(5, 30)}
        Using g As Graphics = Graphics.FromImage(bitmap), font As New Font(FontFamily.GenericSansSerif, 7, FontStyle.Bold, GraphicsUnit.Pixel),
              format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            g.Clear(Color.Transparent)
            g.FillPolygon(Brushes.White, sheet)
            g.DrawPolygon(Pens.Gray, sheet)
            g.DrawLines(Pens.Gray, New Point() {New Point(21, 1), New Point(21, 7), New Point(27, 7)})
            g.DrawString(ext, font, Brushes.DarkBlue, New RectangleF(1, 10, 30, 14), format)
        End Using
        ' The caller adds the bitmap only on True, and this method returns True whenever it
        ' finishes.
        Return True
    End Function

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim currentFile As String = ""
        Dim text As String = Nothing
        ' The count is checked first, so the dialog is not opened when four files are already
        ' listed; the chosen path then goes through the case-insensitive duplicate check and
        ' CanAdd's type and size checks.
        If CanAdd() Then
            If ObraNor.Dialog.OpenFile("Seleziona file da allegare", currentFile, GetAllowedFilter(), 1, currentFile) Then
                If IsAlreadyExisting(currentFile) Then
                    MsgBox("File già presente nella lista", MsgBoxStyle.Critical, "Attenzione")
                ElseIf Not CanAdd(currentFile, text) Then
                    MsgBox(text, MsgBoxStyle.Critical, "Attenzione")
                Else
                    ' Grows the array by one slot while keeping the existing paths, then appends
                    ' the path to both _files and the list at the same index.
                    ReDim Preserve _files(_files.Length)
                    _files(_files.Length - 1) = currentFile
                    AddItem(currentFile)
                End If
            End If
        Else
            MsgBox("Non si possono aggiungere altri file", MsgBoxStyle.Critical, "Attenzione")
        End If
        RefreshButtons()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        DeleteSelected()
        RefreshButtons()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ReDim _files(-1)
        AddItems()
        RefreshButtons()
    End Sub

    Private Sub listFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listFiles.SelectedIndexChanged
        RefreshButtons()
    End Sub

    ''' <summary>
    ''' Add stays enabled below four files, Clear while the list has items, and Delete while
    ''' something is selected.
    ''' </summary>
    Private Sub RefreshButtons()
        btnAdd.Enabled = CanAdd()
        btnClear.Enabled = listFiles.Items.Count > 0
        btnDelete.Enabled = listFiles.SelectedItems.Count > 0
    End Sub

    ''' <summary>
    ''' Builds the dialog filter as description|*.EXT pairs joined by |, in _items order, for
    ''' example File PDF|*.PDF|Testo piano|*.TXT; the dialog receives index 1, the first pair.
    ''' </summary>
    Private Function GetAllowedFilter() As String
        Dim exts() As String = Nothing
        Dim descriptions() As String = Nothing
        Dim result As New StringBuilder()
        GetAllowedFilter(exts, descriptions)
        For index As Integer = 0 To exts.Length - 1
            If index > 0 Then result.Append("|")
            result.Append(descriptions(index))
            result.Append("|*.")
            result.Append(exts(index))
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Creates _items on first use and returns its extensions and descriptions as parallel arrays
    ''' with matching indexes.
    ''' </summary>
    Private Sub GetAllowedFilter(ByRef exts() As String, ByRef descriptions() As String)
        Dim toRemove As New List(Of FilterItem)
        If _items Is Nothing Then
            _items = New List(Of FilterItem)
            _items.Add(New FilterItem("PDF", "File PDF"))
            _items.Add(New FilterItem("TXT", "Testo piano"))
            _items.Add(New FilterItem("RTF", "File RTF"))
            _items.Add(New FilterItem("DOC", "File Word"))
            _items.Add(New FilterItem("DOCX", "File Word 2007 o superiore"))
            _items.Add(New FilterItem("XLS", "File Excel"))
            _items.Add(New FilterItem("XLSX", "File Excel 2007 o superiore"))
        End If
        ReDim exts(_items.Count - 1)
        ReDim descriptions(_items.Count - 1)
        For index As Integer = 0 To _items.Count - 1
            exts(index) = _items(index).Ext
            descriptions(index) = _items(index).Description
        Next
    End Sub
    Private Sub GetAllowedExtensions(ByRef exts() As String)
        Dim descriptions() As String = Nothing
        GetAllowedFilter(exts, descriptions)
    End Sub

    ''' <summary>
    ''' Clears the list and refills it from _files, so item indexes match array indexes again;
    ''' layout is suspended while the items are added.
    ''' </summary>
    Private Sub AddItems()
        listFiles.SuspendLayout()
        listFiles.Items.Clear()
        For index As Integer = 0 To _files.Length - 1
            AddItem(_files(index))
        Next
        listFiles.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Item text is the file name, the tooltip is the full path, and the image key is the
    ''' upper-cased extension, matching the upper-case keys made by AssertIcons.
    ''' </summary>
    Private Sub AddItem(ByVal fileName As String)
        AssertIcons()
        Dim ext As String = ObraNor.Path.GetExtension(fileName).ToUpper()
        Dim name As String = ObraNor.Path.GetName(fileName, False)
        Dim item As New ListViewItem()
        item.Text = name
        item.ToolTipText = fileName
        item.ImageKey = ext
        listFiles.Items.Add(item)
    End Sub


    ''' <summary>
    ''' Returns the selected indexes sorted ascending, or an empty array when there is no selection.
    ''' </summary>
    Private Function GetSelectedIndexes() As Integer()
        Dim result() As Integer
        If listFiles.SelectedIndices IsNot Nothing Then
            ReDim result(listFiles.SelectedIndices.Count - 1)
            listFiles.SelectedIndices.CopyTo(result, 0)
        Else
            ReDim result(-1)
        End If
        Array.Sort(result)
        Return result
    End Function

    ''' <summary>
    ''' First moves the unselected paths forward in order, then removes list items from the highest
    ''' selected index down, so the lower indexes stay valid during removal. Example: four files
    ''' with 1 and 3 selected gives _files f0, f2 with last = 2; items 3 and then 1 are removed, and
    ''' ReDim Preserve trims the array to two.
    ''' </summary>
    Private Sub DeleteSelected()
        Dim selectedIndexes() As Integer = GetSelectedIndexes()
        Dim last As Integer
        For index As Integer = 0 To _files.Length - 1
            If Not selectedIndexes.Contains(index) Then
                _files(last) = _files(index)
                last += 1
            End If
        Next
        Array.Reverse(selectedIndexes)
        listFiles.SuspendLayout()
        For Each index As Integer In selectedIndexes
            listFiles.Items.RemoveAt(index)
        Next
        listFiles.ResumeLayout(True)
        ReDim Preserve _files(last - 1)
    End Sub

    Private Function IsAlreadyExisting(ByVal fileName As String) As Boolean
        For index As Integer = 0 To _files.Length - 1
            ' Case-insensitive, so paths differing only in letter case count as the same file.
            If String.Compare(_files(index), fileName, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Equal when both are the same reference, or both are non-null with the same length and
    ''' elements that are equal in order, compared case-sensitively; one Nothing and one not gives
    ''' False.
    ''' </summary>
    Private Function ArraysAreMatching(ByVal a() As String, ByVal b() As String) As Boolean
        If a Is b Then Return True
        If a IsNot Nothing AndAlso b Is Nothing Then Return False
        If a Is Nothing AndAlso b IsNot Nothing Then Return False
        If a.Length <> b.Length Then Return False
        For index As Integer = 0 To a.Length - 1
            If String.Compare(a(index), b(index), False) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Count limit only: True while fewer than four paths are stored.
    ''' </summary>
    Private Function CanAdd() As Boolean
        Return _files.Length < MAX_FILES_COUNT
    End Function

    ''' <summary>
    ''' Checks count, then type, then single-file size, then stored total plus this file. Example:
    ''' stored files of 1,700,000 bytes plus a 400,000-byte file give 2,100,000, which is over
    ''' 2,000,000, so the file is rejected with the combined-size message. At the count limit it
    ''' returns False and leaves text unset. If FileInfo or IsValidFile throws, the exception is
    ''' swallowed and only the stored total is compared.
    ''' </summary>
    Private Function CanAdd(ByVal fileName As String, ByRef text As String) As Boolean
        If CanAdd() Then
            Dim totalSize As Integer = GetTotalLength(_files)
            Try

                Dim fi As New FileInfo(fileName)

                'VERIFICA VALIDITA' DEL FILE
                If Not IsValidFile(fileName) Then
                    text = "Il file non è di tipo consentito"
                    Return False
                End If

                If fi.Length > MAX_FILE_LENGTH Then
                    text = "Il file supera le dimensioni consentite"
                    Return False
                End If
                totalSize += fi.Length
            Catch ex As Exception
            End Try
            If totalSize > MAX_FILES_LENGTH Then
                text = "L'unione dei file supera le dimensioni consentite"
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sums the sizes of the stored files that exist on disk as a Long, then narrows the sum to
    ''' Integer; paths missing from disk count as zero. If anything throws, the function ends
    ''' without a Return and yields 0.
    ''' </summary>
    Private Function GetTotalLength(ByVal files() As String) As Integer
        Try
            Dim fi As FileInfo
            Dim totalLength As Long
            Dim index As Integer
            For index = 0 To files.Length - 1
                fi = New FileInfo(files(index))
                If fi.Exists Then totalLength += fi.Length
            Next
            Return CInt(totalLength)
        Catch ex As Exception

        End Try
    End Function

    Private Sub listFiles_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles listFiles.DragDrop
        ' Proceeds only when DragEnter has set the Move effect and the data holds at least one
        ' path.
        If e IsNot Nothing AndAlso (e.Effect And DragDropEffects.Move) <> 0 Then
            Dim drops() As String = GetDroppingPaths(e)
            If drops IsNot Nothing AndAlso drops.Length > 0 Then
                AddTaskFromDrop(e)
            End If
        End If
    End Sub

    Private Sub listFiles_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles listFiles.DragEnter
        ' Accepts the drag as a move only when the data carries file paths; otherwise Effect is
        ' not set here and DragDrop ignores the drop.
        Dim drops() As String = GetDroppingPaths(e)
        If drops IsNot Nothing AndAlso drops.Length > 0 Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub

    Private Sub listFiles_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles listFiles.DragOver

    End Sub

    ''' <summary>
    ''' Dropped files go through the duplicate and type checks and the count and size limits in
    ''' CanAdd.
    ''' </summary>
    Private Sub AddTaskFromDrop(ByVal e As System.Windows.Forms.DragEventArgs)
        Dim drops() As String = GetDroppingPaths(e)
        If drops IsNot Nothing Then
            Dim filePath As String
            Dim alreadyImported As Boolean
            Dim tot As Integer = 0
            Dim totalAlreadyImported As Integer = 0
            Dim totalUnknowns As Integer = 0
            Dim currentFile As String
            Dim p As String
            Dim cont As Boolean
            Dim text As String
            ' Each dropped path falls into one case: a duplicate, counted in both
            ' totalAlreadyImported and totalUnknowns; valid but rejected by CanAdd, which shows
            ' its own message and is not counted; valid and added; or not an allowed type, counted
            ' in totalUnknowns.
            For Each p In drops
                alreadyImported = False
                cont = True
                text = Nothing
                For Each currentFile In _files
                    If String.Compare(currentFile, p, True) = 0 Then
                        alreadyImported = True
                        Exit For
                    End If
                Next
                If alreadyImported Then
                    cont = False
                    totalAlreadyImported += 1
                    totalUnknowns += 1
                ElseIf IsValidFile(p) AndAlso Not CanAdd(p, text) Then
                    cont = False
                    ' CanAdd leaves text unset when the count limit is reached, so the count
                    ' message is supplied here.
                    If text Is Nothing Then text = "Non si possono aggiungere altri file"
                    MsgBox(text, MsgBoxStyle.Critical, "Attenzione")
                ElseIf IsValidFile(p) Then
                    tot += 1

                    ReDim Preserve _files(_files.Length)
                    _files(_files.Length - 1) = p
                    AddItem(p)
                Else
                    totalUnknowns += 1
                    cont = False
                End If
            Next
            ' One summary message after the loop, in which duplicates take priority over type
            ' errors. Example: dropping a duplicate, a file of an unlisted type and a PDF gives
            ' tot 1, totalAlreadyImported 1 and totalUnknowns 2, so the duplicate message is shown
            ' as Critical.
            If totalUnknowns > 0 Then
                Dim style As MsgBoxStyle
                Dim message As String
                If totalAlreadyImported > 0 Then
                    style = MsgBoxStyle.Critical
                    message = "File già presente tra i file da allegare alla fattura in preparazione."
                ElseIf tot > 0 Then
                    style = MsgBoxStyle.Exclamation
                    message = "Qualche file tra quelli trascinati non è di tipo valido."
                Else
                    style = MsgBoxStyle.Critical
                    If totalUnknowns > 1 Then
                        message = "I file trascinati non sono di tipo valido."
                    Else
                        message = "Il file trascinato non è di tipo valido."
                    End If
                End If
                MsgBox(message, style, Nothing)
            End If
        End If
        RefreshButtons()
    End Sub

    ''' <summary>
    ''' Matches the extension from ObraNor.Path.GetExtension against the allowed list, ignoring
    ''' letter case.
    ''' </summary>
    Private Function IsValidFile(ByVal path As String) As Boolean
        Dim ext As String = ObraNor.Path.GetExtension(path)
        Dim exts() As String = Nothing
        GetAllowedExtensions(exts)
        For Each e As String In exts
            If String.Compare(ext, e, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads the file-drop format and skips any non-string entries. It returns an empty
    ''' array, never Nothing.
    ''' </summary>
    Private Function GetDroppingPaths(ByVal drgevent As System.Windows.Forms.DragEventArgs) As String()
        Dim result() As String = New String() {}
        If drgevent IsNot Nothing Then
            With drgevent
                If .Data IsNot Nothing AndAlso .Data.GetDataPresent(DataFormats.FileDrop) Then
                    Dim path As String
                    Dim blob As Array = .Data.GetData(DataFormats.FileDrop)
                    If blob IsNot Nothing AndAlso blob.Length > 0 Then
                        For Each item As Object In blob
                            If item IsNot Nothing AndAlso TypeOf item Is String Then
                                path = CStr(item)
                                ReDim Preserve result(result.Length)
                                result(result.Length - 1) = path
                            End If
                        Next
                    End If
                End If
            End With
        End If
        Return result
    End Function

End Class
