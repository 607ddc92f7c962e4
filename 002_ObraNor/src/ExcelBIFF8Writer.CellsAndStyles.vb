' Writes cells into an in-memory workbook and turns fonts, alignments and colours into indexes
' that the workbook reuses. A writer is built either from a file name, in which case it owns and
' later closes the stream, or from a caller's BinaryWriter. Either way it starts with one workbook
' holding one visible sheet. Callers get a font index from GetFont, pass it to GetStyle to get a
' style index, then pass that to WriteCell, whose row and column are shifted by the constructor's
' offsets. Nothing reaches the stream until Save or Close writes the whole book out, and colours
' are matched against a fixed palette held in a shared table built on first use.
Imports System
Imports System.IO
Imports System.Drawing

Partial Public Class ExcelBIFF8Writer
    ''' <summary>
    ''' Shared palette table keyed by the ARGB integer of a colour, with its enumColors entry as the
    ''' value; it stays Nothing until AssertColorMapping first fills it, and all instances share it.
    ''' </summary>
    Private Shared _colorMap As Hashtable
    Private _writer As BinaryWriter
    ''' <summary>
    ''' True only when the writer was opened here from a file name; Close then closes the writer and
    ''' its stream, while a caller's writer is left open.
    ''' </summary>
    Private _ownsWriter As Boolean
    ''' <summary>
    ''' Added to every row passed to WriteCell, as the column offset is to every column, so callers
    ''' can write at zero-based positions inside a block that starts elsewhere on the sheet.
    ''' </summary>
    Private _rowOffset As Integer
    Private _columnOffset As Integer
    Private _book As ExcelWorkbook
    Private _sheet As ExcelWorkSheet

    Public Sub New(ByVal fileName As String)
        Me.New(fileName, 0, 0)
    End Sub

    ''' <summary>
    ''' The file is opened by GetWriter before the main constructor runs, and the writer is then
    ''' marked as owned so Close releases it.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal rowOffset As Integer, ByVal colOffset As Integer)
        MyClass.New(GetWriter(fileName), rowOffset, colOffset)
        _ownsWriter = True
    End Sub

    Public Sub New(ByVal writer As BinaryWriter)
        MyClass.New(writer, 0, 0)
    End Sub

    ''' <summary>
    ''' Builds a fresh workbook and its first visible sheet, named from the TR.f result followed by
    ''' 1; every later WriteCell goes to this one sheet.
    ''' </summary>
    Public Sub New(ByVal writer As BinaryWriter, ByVal rowOffset As Integer, ByVal colOffset As Integer)
        _writer = writer
        _rowOffset = rowOffset
        _columnOffset = colOffset
        _book = New ExcelWorkbook
        _sheet = _book.CreateSheet(TR.f("Foglio") + 1.ToString(), True)
    End Sub

    Public ReadOnly Property Book() As ExcelWorkbook
        Get
            Return _book
        End Get
    End Property

    Public ReadOnly Property Sheet() As ExcelWorkSheet
        Get
            Return _sheet
        End Get
    End Property

    Private Shared Function GetWriter(ByVal filename As String) As BinaryWriter
        Dim fs As FileStream
        ' FileMode.Create overwrites an existing file and truncates it to zero length.
        fs = New FileStream(filename, FileMode.Create)
        Return New BinaryWriter(fs)
    End Function

    ''' <summary>
    ''' Same as Close. The whole book is written on each call, so only one of the two should be
    ''' called, and only once.
    ''' </summary>
    Public Sub Save()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the whole workbook through the writer; only for an owned writer are the writer and
    ''' the stream beneath it then closed, so a caller-supplied writer must be closed by the caller.
    ''' </summary>
    Public Sub Close()
        Dim underlyingStream As Stream = Nothing
        ' The stream is taken before saving so it can still be closed after the writer has been
        ' disposed.
        underlyingStream = _writer.BaseStream
        _book.Save(_writer)
        If _ownsWriter Then
            _writer.Close()
            _writer.Dispose()
            If underlyingStream IsNot Nothing Then
                underlyingStream.Close()
                underlyingStream.Dispose()
            End If
        End If
    End Sub

    Public Sub WriteCell(ByVal row As Integer, ByVal col As Integer, ByVal value As Object)
        WriteCell(row, col, value, 0)
    End Sub

    ''' <summary>
    ''' A style index outside 0 to CellStyles.Count - 1 is ignored and the cell keeps whatever style
    ''' it had, but the value is set either way. Example: with offsets 2 and 1, WriteCell(0, 0, x,
    ''' 3) fills row 2, column 1 and applies style 3 if it exists.
    ''' </summary>
    Public Sub WriteCell(ByVal row As Integer, ByVal col As Integer, ByVal value As Object, ByVal styleIndex As Integer)
        Dim cell As ExcelCell
        Dim style As ExcelCellStyle = Nothing

        cell = _sheet.GetCell(row + _rowOffset, col + _columnOffset)

        If styleIndex >= 0 Then
            If styleIndex < _book.CellStyles.Count Then
                style = _book.CellStyles(styleIndex)
                If style IsNot Nothing Then cell.Style = style
            End If
        End If

        cell.Value = value
    End Sub

    ''' <summary>
    ''' Builds a font from the arguments and returns its index from CreateNewFont, which reuses an
    ''' equal font already stored. The size goes through CShort, which rounds halves to even: 10.5
    ''' gives 10 and 11.5 gives 12. Without hasForeColor the font keeps its default colour.
    ''' </summary>
    Public Function GetFont(ByVal fontName As String, ByVal fontSize As Double, ByVal fontStyle As FontStyle, ByVal hasForeColor As Boolean, ByVal color As Color) As Integer
        Dim f As ExcelFont = New ExcelFont
        Dim fIndex As Integer

        f.Name = fontName
        f.Size = CShort(fontSize)
        ' Each FontStyle flag is tested on its own, so Bold Or Italic sets both properties.
        f.Bold = (fontStyle And FontStyle.Bold) <> 0
        f.Underline = (fontStyle And FontStyle.Underline) <> 0
        f.Italic = (fontStyle And FontStyle.Italic) <> 0
        f.Struckout = (fontStyle And FontStyle.Strikeout) <> 0
        If hasForeColor Then f.Color = ColorToEnumColors(color)
        fIndex = _book.CreateNewFont(f)
        Return fIndex

    End Function

    ''' <summary>
    ''' Needs a font index already in Fonts, since any other value throws from the list indexer. The
    ''' style is deduplicated by CreateNewStyle, so repeated calls with equal settings return the
    ''' same index.
    ''' </summary>
    Public Function GetStyle(ByVal fontIndex As Integer, ByVal alignment As ParagraphAlignmentCodes, ByVal hasBackColor As Boolean, ByVal backColor As Color) As Integer
        Dim fnt As ExcelFont
        Dim cs As ExcelCellStyle
        Dim styleIndex As Integer

        fnt = _book.Fonts(fontIndex)

        '*** Create new ExcelCellStyle and assign font
        cs = New ExcelCellStyle
        cs.Font = fnt
        cs.FontIndex = fontIndex

        '*** Paragraph alignment
        Select Case alignment
            Case ParagraphAlignmentCodes.Center
                cs.HorizontalAlignment = enum_H_Alignment.xfhaCenter
            ' Justify maps to general alignment, and any value not listed keeps the style's
            ' default alignment.
            Case ParagraphAlignmentCodes.Justify
                cs.HorizontalAlignment = enum_H_Alignment.xfhaGeneral
            Case ParagraphAlignmentCodes.Left
                cs.HorizontalAlignment = enum_H_Alignment.xfhaLeft
            Case ParagraphAlignmentCodes.Right
                cs.HorizontalAlignment = enum_H_Alignment.xfhaRight
        End Select
        If hasBackColor Then cs.PatternBackColour = ColorToEnumColors(backColor)

        styleIndex = _book.CreateNewStyle(cs)


        Return styleIndex

    End Function
    ''' <summary>
    ''' Same as the overload above, but it also puts the format string on the style's Format object
    ''' before the equality lookup, so styles that differ only in format get separate indexes.
    ''' </summary>
    Public Function GetStyle(ByVal fontIndex As Integer, ByVal alignment As ParagraphAlignmentCodes, ByVal format As String, ByVal hasBackColor As Boolean, ByVal backColor As Color) As Integer
        Dim fnt As ExcelFont
        Dim cs As ExcelCellStyle
        Dim styleIndex As Integer

        fnt = _book.Fonts(fontIndex)

        '*** Create new ExcelCellStyle and assign font
        cs = New ExcelCellStyle
        cs.Font = fnt
        cs.FontIndex = fontIndex
        cs.Format.FormatString = format

        '*** Paragraph alignment
        Select Case alignment
            Case ParagraphAlignmentCodes.Center
                cs.HorizontalAlignment = enum_H_Alignment.xfhaCenter
            Case ParagraphAlignmentCodes.Justify
                cs.HorizontalAlignment = enum_H_Alignment.xfhaGeneral
            Case ParagraphAlignmentCodes.Left
                cs.HorizontalAlignment = enum_H_Alignment.xfhaLeft
            Case ParagraphAlignmentCodes.Right
                cs.HorizontalAlignment = enum_H_Alignment.xfhaRight
        End Select
        If hasBackColor Then cs.PatternBackColour = ColorToEnumColors(backColor)

        styleIndex = _book.CreateNewStyle(cs)


        Return styleIndex

    End Function
    ''' <summary>
    ''' Returns special values for three system colours, a palette entry when the ARGB matches
    ''' exactly, and otherwise the palette entry with the smallest GetColorDistance; in both palette
    ''' cases the stored value is shifted by 7 before it is returned.
    ''' </summary>
    Public Shared Function ColorToEnumColors(ByVal color As Color) As enumColors

        ' Color.Equals compares the known-colour identity as well as the ARGB value, so these
        ' tests match the system colours themselves and not plain colours with the same
        ' components.
        If color.Equals(SystemColors.ActiveBorder) Then

            Return enumColors.cSystemBorder
        End If

        If color.Equals(SystemColors.Window) Then

            Return enumColors.cSystemBackground
        End If

        If color.Equals(SystemColors.WindowText) Then

            Return enumColors.cSystemText
        End If

        AssertColorMapping()

        ' The key includes alpha. Entries built with FromArgb from a six-digit hex number have
        ' alpha 0, so an opaque colour never matches them exactly and falls through to the
        ' distance search, which ignores alpha.
        Dim col As Integer = color.ToArgb()
        If _colorMap.Contains(col) Then

            Return CType((CInt(_colorMap(col)) + 7), enumColors)
        End If

        ' minDist marks that a candidate has been taken, so the first key is accepted whatever its
        ' distance. Example: for (250, 10, 0), Red (255, 0, 0) scores 5 + 10 + 0 = 15 and wins
        ' unless another entry scores lower; on a tie, the entry met first in Hashtable order
        ' wins.
        Dim minDist As Boolean = False
        Dim dist, minColor As Integer, minKey As enumColors

        For Each keyvar As Integer In _colorMap.Keys
            dist = GetColorDistance(Color.FromArgb(keyvar), color)
            If Not minDist OrElse dist < minColor Then
                minKey = DirectCast(_colorMap(keyvar), enumColors)
                minColor = dist
                minDist = True
            End If
        Next

        Return CType((CInt(minKey) + 7), enumColors)

    End Function

    ''' <summary>
    ''' Sum of the absolute differences of the red, green and blue channels, from 0 for equal RGB up
    ''' to 765 for black against white; alpha is not compared.
    ''' </summary>
    Public Shared Function GetColorDistance(ByVal a As Color, ByVal b As Color) As Integer

        Dim ar As Integer = CInt(a.R) - CInt(b.R)
        Dim ab As Integer = CInt(a.B) - CInt(b.B)
        Dim ag As Integer = CInt(a.G) - CInt(b.G)
        If ar < 0 Then ar = -ar
        If ab < 0 Then ab = -ab
        If ag < 0 Then ag = -ag
        Return ar + ab + ag

    End Function

    ''' <summary>
    ''' Builds the shared palette on the first call only; every later call returns at once.
    ''' </summary>
    Private Shared Sub AssertColorMapping()

        If _colorMap IsNot Nothing Then Return

        _colorMap = New Hashtable

        ' A later entry with the same ARGB overwrites an earlier one: Lime ends up mapped to cLime
        ' rather than cBrightGreen, and Olive to cOliveGreen rather than cDarkYellow.
        AddColorEntry(enumColors.cBlack, Color.Black)
        AddColorEntry(enumColors.cWhite, Color.White)
        AddColorEntry(enumColors.cRed, Color.Red)
        AddColorEntry(enumColors.cBrightGreen, Color.Lime)
        AddColorEntry(enumColors.cBlue, Color.Blue)
        AddColorEntry(enumColors.cYellow, Color.Yellow)
        AddColorEntry(enumColors.cPink, Color.Pink)
        AddColorEntry(enumColors.cTurquoise, Color.Turquoise)
        AddColorEntry(enumColors.cDarkRed, Color.DarkRed)
        AddColorEntry(enumColors.cGreen, Color.Green)
        AddColorEntry(enumColors.cDarkBlue, Color.DarkBlue)
        AddColorEntry(enumColors.cDarkYellow, Color.Olive)
        AddColorEntry(enumColors.cViolet, Color.Violet)
        AddColorEntry(enumColors.cTeal, Color.Teal)
        AddColorEntry(enumColors.cGrey_25, Color.Silver)
        AddColorEntry(enumColors.cGrey_50, Color.Gray)

        AddColorEntry(enumColors.cPeriwinkle, Color.FromArgb(&H9999FF))
        AddColorEntry(enumColors.cIvory, Color.Ivory)
        AddColorEntry(enumColors.cDarkPurple, Color.FromArgb(&H660066))
        AddColorEntry(enumColors.cSkyBlue, Color.SkyBlue)
        AddColorEntry(enumColors.cLightTurquoise, Color.FromArgb(&HCCFFFF))
        AddColorEntry(enumColors.cLightGreen, Color.LightGreen)
        AddColorEntry(enumColors.cLightYellow, Color.LightYellow)
        AddColorEntry(enumColors.cPaleBlue, Color.FromArgb(&H99CCFF))
        AddColorEntry(enumColors.cRose, Color.RosyBrown)
        AddColorEntry(enumColors.cLavender, Color.Lavender)
        AddColorEntry(enumColors.cTan, Color.Tan)
        AddColorEntry(enumColors.cLightBlue, Color.FromArgb(&H3366FF))
        AddColorEntry(enumColors.cAqua, Color.Aqua)
        AddColorEntry(enumColors.cLime, Color.Lime)
        AddColorEntry(enumColors.cGold, Color.Gold)
        AddColorEntry(enumColors.cLightOrange, Color.FromArgb(&HFF9900))
        AddColorEntry(enumColors.cOrange, Color.Orange)
        AddColorEntry(enumColors.cGrey_40, Color.FromArgb(&H969696))
        AddColorEntry(enumColors.cBlueGray, Color.FromArgb(&H666699))
        AddColorEntry(enumColors.cDarkTeal, Color.FromArgb(&H3366))
        AddColorEntry(enumColors.cSeaGreen, Color.SeaGreen)
        AddColorEntry(enumColors.cDarkGreen, Color.DarkGreen)
        AddColorEntry(enumColors.cOliveGreen, Color.Olive)
        AddColorEntry(enumColors.cBrown, Color.Brown)
        AddColorEntry(enumColors.cPlum, Color.Plum)
        AddColorEntry(enumColors.cIndigo, Color.Indigo)
        AddColorEntry(enumColors.cGrey_80, Color.FromArgb(&H333333))

    End Sub

    ''' <summary>
    ''' Keyed by the ARGB integer, so a colour maps to whatever the last call with that colour
    ''' stored.
    ''' </summary>
    Private Shared Sub AddColorEntry(ByVal value As enumColors, ByVal color As Color)

        Dim iColor As Integer = color.ToArgb()
        _colorMap(iColor) = value
    End Sub
End Class
