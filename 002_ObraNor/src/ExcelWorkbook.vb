' Holds the workbook model: its sheets, fonts, number formats, cell styles and the fixed records
' written around them. Each CreateSheet call adds a sheet and a matching bound-sheet entry at the
' same position, so the sheet index and name index line up. Fonts and styles are stored once and
' found again by equality, so equal requests get the same index, while formats are numbered from
' 164 upward. Save with a file name opens the file and hands the writer to the Save overload that
' writes the book.
Imports System
Imports System.Collections.Generic
Imports System.IO

Partial Public Class ExcelBIFF8Writer
    Partial Public Class ExcelWorkbook
        Private _fileName As String
        Private _sheets As WorkSheets
        ''' <summary>
        ''' Parallel to _sheets: entry i holds the name and visibility of sheet i, and IndexOf by
        ''' name searches this list.
        ''' </summary>
        Private _colBoundSheets As List(Of ExcelBoundSheet)
        Private _password As String

        Private m_WorkbookSizeOnDisk As Integer
        Private m_openExcel As Boolean
        Private bFontsCreated As Boolean
        Private bActiveSheetSet As Boolean

        ''' <summary>
        ''' Fonts, formats and styles are referred to by list position, and nothing here removes or
        ''' reorders them, so an index once returned stays valid.
        ''' </summary>
        Private mColFonts As List(Of ExcelFont)
        Private mColFormats As List(Of ExcelFormat)
        Private mColCellStyles As List(Of ExcelCellStyle)
        Private recSST As ExcelSST
        Private recHelper As Helper
        Private recExternSheet As ExcelExternSheet

        Private recBOF As BOF
        Private recInterfaceHdr As InterfaceHdr
        Private recInterfaceEnd As InterfaceEnd
        Private recWriteAccess As WriteAccess
        Private recCodePage As DefaultCodePage
        Private recDoubleStreamFile As DoubleStreamFile
        Private recExcel9File As Excel9File
        Private recWindow1 As Window1
        Private recSupBook As SupBook

        Public Sub New()

            _sheets = New WorkSheets
            _colBoundSheets = New List(Of ExcelBoundSheet)
            mColFonts = New List(Of ExcelFont)
            mColFormats = New List(Of ExcelFormat)
            mColCellStyles = New List(Of ExcelCellStyle)

            recSST = New ExcelSST()
            recSupBook = New SupBook()
            recExternSheet = New ExcelExternSheet(Me)

            recHelper = New Helper(_sheets)

            recInterfaceHdr = New InterfaceHdr()
            recInterfaceEnd = New InterfaceEnd()
            recWriteAccess = New WriteAccess()
            recCodePage = New DefaultCodePage()
            recExcel9File = New Excel9File()
            recDoubleStreamFile = New DoubleStreamFile()

            recWindow1 = New Window1()
            ' Makes the first sheet the active one.
            recWindow1.ActivewWorksheet = 0

            ' Runs last, once the lists exist, so any default styles it adds take the first style
            ' indexes, ahead of any caller's style.
            CreateDefaultsCellStyles()
        End Sub

        '*** Codice che viene chiamato all'inizio per creare uno sheet

        Public Function CreateSheet(ByVal name As String, ByVal visible As Boolean) As ExcelWorkSheet
            ' SheetNumber is the count after adding, so the first sheet is numbered 1 while
            ' IndexOf gives 0 for it. Names are not checked for duplicates, and IndexOf by name
            ' finds the first match.
            Dim sheet As ExcelWorkSheet
            Dim recBoundSheet As ExcelBoundSheet
            sheet = New ExcelWorkSheet(Me, name, visible)
            _sheets.Add(sheet)
            sheet.SheetNumber = CShort(_sheets.Count)

            recBoundSheet = New ExcelBoundSheet
            recBoundSheet.SheetName = name
            recBoundSheet.Visible = visible
            _colBoundSheets.Add(recBoundSheet)
            Return sheet
        End Function

#Region "Fonts, Styles, and formats"

        ''' <summary>
        ''' Linear search using ExcelCellStyle.Equals: when an equal style is stored, its index is
        ''' returned and cs is dropped; otherwise cs is appended and gets the new last index.
        ''' </summary>
        Friend Function CreateNewStyle(ByVal cs As ExcelCellStyle) As Integer
            Dim temp As ExcelCellStyle, i As Integer

            For i = 0 To mColCellStyles.Count - 1
                temp = mColCellStyles(i)
                If temp.Equals(cs) Then
                    Return i
                End If
            Next

            mColCellStyles.Add(cs)

            Return mColCellStyles.Count - 1
        End Function


        Friend Function CreateNewFont(ByVal fnt As ExcelFont) As Integer
            Dim temp As ExcelFont, i As Integer

            ' Throws for a missing font, or for a Nothing or empty name, before anything is stored
            ' or the default font is set.
            If fnt Is Nothing Then Throw New Exception("Specificare un font")
            If fnt.Name Is Nothing OrElse fnt.Name.Length = 0 Then Throw New Exception("Specificare un nome per il font")

            '*** Create default font  if nothing was created
            If mColFonts.Count = 0 Then Me.SetDefaultFont("Arial", 10)

            ' Searched by Equals as for styles, so an equal font returns its existing index and
            ' fnt is not added.
            For i = 0 To mColFonts.Count - 1
                temp = mColFonts(i)
                If temp.Equals(CObj(fnt)) Then
                    Return i
                End If
            Next

            mColFonts.Add(fnt)

            Return mColFonts.Count - 1
        End Function

        ''' <summary>
        ''' A Nothing or empty format string adds nothing and returns 0, since VB treats Nothing as
        ''' equal to "". Otherwise the format is appended without a duplicate check and numbered
        ''' Count + 163, so the first gets 164 and the second 165.
        ''' </summary>
        Friend Function CreateNewFormat(ByVal fmt As ExcelFormat) As Integer
            If fmt.FormatString = "" Then Return Nothing

            mColFormats.Add(fmt)
            fmt.Index = CShort((mColFormats.Count + 163))
            Return fmt.Index
        End Function

        Public Function IndexOf(ByVal sheet As ExcelWorkSheet) As Integer
            Return _sheets.IndexOf(sheet)
        End Function

        ''' <summary>
        ''' Case-sensitive match on bound-sheet names, returning -1 when there is none; since both
        ''' lists are filled together, it agrees with IndexOf(sheet) for the same sheet.
        ''' </summary>
        Public Function IndexOf(ByVal sheetName As String) As Integer
            Dim i As Integer

            For i = 0 To _colBoundSheets.Count - 1
                If 0 = String.Compare(_colBoundSheets(i).SheetName, sheetName, False) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Public ReadOnly Property SharedStringTable() As ExcelSST
            Get
                Return recSST
            End Get
        End Property

        Public ReadOnly Property Fonts() As List(Of ExcelFont)
            Get
                Return mColFonts
            End Get
        End Property

        Public ReadOnly Property Formats() As List(Of ExcelFormat)
            Get
                Return mColFormats
            End Get
        End Property

        Public ReadOnly Property CellStyles() As List(Of ExcelCellStyle)
            Get
                Return mColCellStyles
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The Finally block disposes the writer and the file stream even when saving throws.
        ''' </summary>
        Public Sub Save(ByVal fname As String)
            Dim fs As FileStream = Nothing
            Dim writer As BinaryWriter = Nothing
            Try
                fs = New FileStream(fname, FileMode.Create)
                writer = New BinaryWriter(fs)

                Save(writer)

            Finally
                If writer IsNot Nothing Then writer.Dispose()
                If fs IsNot Nothing Then fs.Dispose()
            End Try
        End Sub

    End Class
End Class
