' Wraps record objects such as Row, Blank, LabelSST, RK, Number, Header, Footer, ColInfo,
' DefaultColWidth, DBCell and MergedCells in classes that keep their own copy of each setting and
' push every change into the record they own. A caller fills in cell values, styles, row settings,
' column ranges, merges and header or footer text. Each wrapper then hands back its bytes through
' WriteRecord or WriteCell, which mostly just call the record's Serialize. ExcelCell picks its
' cell record from the runtime type of its value, and ExcelRow tracks the span of columns in use
' so that its Row record carries it. ExcelColInfo and ExcelMergedCells turn 1-based positions into
' 0-based record fields, and Helper turns 1-based column numbers into letter references.
Option Explicit On

Imports System.Globalization
Imports System.Text
Imports ObraNor.ExcelBIFF8Writer.ExcelDBCell
Imports ObraNor.ExcelBIFF8Writer.Helper

Partial Public Class ExcelBIFF8Writer

    Partial Public Class ExcelCellStyle

        ''' <summary>
        ''' Every property of the style follows the same pattern. The setter keeps the value in its
        ''' own backing field, copies it into the m_xf record (cast to Byte where the target needs
        ''' it), and sets m_styleUpdated so StyleUpdated reports a change. Getters return the
        ''' backing field, not what m_xf holds, and nothing in this class clears the flag.
        ''' </summary>
        Public Property FontIndex() As Integer
            Get
                Return m_fontIndex
            End Get
            Set(ByVal value As Integer)
                m_fontIndex = value
                m_xf.FontIndex = m_fontIndex
                m_styleUpdated = True
            End Set
        End Property
        ''' <summary>
        ''' The format index goes to m_xf unchanged, just as FontIndex does, and neither is checked
        ''' here against any list of fonts or formats.
        ''' </summary>
        Public Property FormatIndex() As Integer
            Get
                Return m_formatIndex
            End Get
            Set(ByVal value As Integer)
                m_formatIndex = value
                m_xf.FormatIndex = m_formatIndex
                m_styleUpdated = True
            End Set
        End Property

        'CellLockProtection
        Public Property CellIsLocked() As Boolean
            Get
                Return m_cellLocked
            End Get
            Set(ByVal value As Boolean)
                m_cellLocked = value
                m_xf.CellIsLocked = m_cellLocked
                m_styleUpdated = True
            End Set
        End Property
        Public Property FormulaHidden() As Boolean
            Get
                Return m_formulaHidden
            End Get
            Set(ByVal value As Boolean)
                m_formulaHidden = value
                m_xf.FormulaHidden = m_formulaHidden
                m_styleUpdated = True
            End Set
        End Property

        ''' <summary>
        ''' The enum reaches m_xf through a Byte cast, so only values from 0 to 255 can be stored. A
        ''' larger value throws OverflowException after the backing field has already changed.
        ''' </summary>
        Public Property StyleType() As enumType
            Get
                Return m_styleType
            End Get
            Set(ByVal value As enumType)
                m_styleType = value
                m_xf.StyleType = CType(m_styleType, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property HorizontalAlignment() As enum_H_Alignment
            Get
                Return m_horizAlign
            End Get
            Set(ByVal value As enum_H_Alignment)
                m_horizAlign = value
                m_xf.HorizontalAlignment = CType(m_horizAlign, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property WrapText() As Boolean
            Get
                Return m_wrapText
            End Get
            Set(ByVal value As Boolean)
                m_wrapText = value
                m_xf.WrapText = m_wrapText
                m_styleUpdated = True
            End Set
        End Property

        Public Property VerticalAlignment() As enum_V_Alignment
            Get
                Return m_vertAlign
            End Get
            Set(ByVal value As enum_V_Alignment)
                m_vertAlign = value
                m_xf.VerticalAlignment = CType(m_vertAlign, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property TextRotationAngle() As Byte
            Get
                Return m_RotateAngle
            End Get
            Set(ByVal value As Byte)
                ' Angles above 180 throw a plain Exception before any field is touched, so a
                ' failed set leaves the style as it was. Byte already rules out negative values,
                ' which leaves 0 to 180 as the accepted range.
                If value > 180 Then Throw New System.Exception()
                m_RotateAngle = value
                m_xf.TextRotationAngle = m_RotateAngle
                m_styleUpdated = True
            End Set
        End Property

        Public Property StackText() As Boolean
            Get
                Return m_stackText
            End Get
            Set(ByVal value As Boolean)
                m_stackText = value
                m_xf.StackText = m_stackText
                m_styleUpdated = True
            End Set
        End Property

        Public Property LeftLineStyle() As enumLineStyle
            Get
                Return m_L_LineStyle
            End Get
            Set(ByVal value As enumLineStyle)
                m_L_LineStyle = value
                m_xf.LeftLineStyle = CType(m_L_LineStyle, Byte)
                ' When a visible left line is chosen while its colour is still 0, the colour is
                ' set to cSystemBorder through LeftLineColour, so m_xf gets that colour as well.
                ' Order matters: a colour set before the style is kept, while one set afterwards
                ' replaces the default.
                If m_L_LineStyle <> enumLineStyle.xfbtNone AndAlso m_L_Colour = 0 Then
                    LeftLineColour = enumColors.cSystemBorder
                End If
                m_styleUpdated = True
            End Set
        End Property

        Public Property LeftLineColour() As enumColors
            Get
                Return m_L_Colour
            End Get
            Set(ByVal value As enumColors)
                m_L_Colour = value
                m_xf.LeftLineColour = CType(m_L_Colour, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property RightLineStyle() As enumLineStyle
            Get
                Return m_R_LineStyle
            End Get
            Set(ByVal value As enumLineStyle)
                m_R_LineStyle = value
                m_xf.RightLineStyle = CType(m_R_LineStyle, Byte)
                ' Same defaulting as the left side: a right line other than none with colour 0
                ' gets cSystemBorder written both to the field and to m_xf.
                If m_R_LineStyle <> enumLineStyle.xfbtNone AndAlso m_R_Colour = 0 Then
                    RightLineColour = enumColors.cSystemBorder
                End If
                m_styleUpdated = True
            End Set
        End Property
        Public Property RightLineColour() As enumColors
            Get
                Return m_R_Colour
            End Get
            Set(ByVal value As enumColors)
                m_R_Colour = value
                m_xf.RightLineColour = CType(m_R_Colour, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property TopLineStyle() As enumLineStyle
            Get
                Return m_T_LineStyle
            End Get
            Set(ByVal value As enumLineStyle)
                m_T_LineStyle = value
                m_xf.TopLineStyle = CType(m_T_LineStyle, Byte)
                ' A visible top line with no colour chosen yet falls back to cSystemBorder through
                ' the TopLineColour property.
                If m_T_LineStyle <> enumLineStyle.xfbtNone AndAlso m_T_Colour = 0 Then
                    TopLineColour = enumColors.cSystemBorder
                End If
                m_styleUpdated = True
            End Set
        End Property
        Public Property TopLineColour() As enumColors
            Get
                Return m_T_Colour
            End Get
            Set(ByVal value As enumColors)
                m_T_Colour = value
                m_xf.TopLineColour = CType(m_T_Colour, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property BottomLineStyle() As enumLineStyle
            Get
                Return m_B_LineStyle
            End Get
            Set(ByVal value As enumLineStyle)
                m_B_LineStyle = value
                m_xf.BottomLineStyle = CType(m_B_LineStyle, Byte)
                ' A visible bottom line with colour 0 gets cSystemBorder, so setting only
                ' BottomLineStyle still yields a coloured line in m_xf.
                If m_B_LineStyle <> enumLineStyle.xfbtNone AndAlso m_B_Colour = 0 Then
                    BottomLineColour = enumColors.cSystemBorder
                End If
                m_styleUpdated = True
            End Set
        End Property
        Public Property BottomLineColour() As enumColors
            Get
                Return m_B_Colour
            End Get
            Set(ByVal value As enumColors)
                m_B_Colour = value
                m_xf.BottomLineColour = CType(m_B_Colour, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property Pattern() As enumFill
            Get
                Return m_fillPattern
            End Get
            Set(ByVal value As enumFill)
                m_fillPattern = value
                m_xf.FillPattern = CType(m_fillPattern, Byte)
                m_styleUpdated = True
            End Set
        End Property
        ''' <summary>
        ''' Fill colours get no default, unlike border colours, so a pattern set without colours
        ''' keeps whatever colours m_xf already has.
        ''' </summary>
        Public Property PatternForeColour() As enumColors
            Get
                Return m_fillForeColour
            End Get
            Set(ByVal value As enumColors)
                m_fillForeColour = value
                m_xf.PatternForeColour = CType(m_fillForeColour, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property PatternBackColour() As enumColors
            Get
                Return m_fillBackColour
            End Get
            Set(ByVal value As enumColors)
                m_fillBackColour = value
                m_xf.PatternBackColour = CType(m_fillBackColour, Byte)
                m_styleUpdated = True
            End Set
        End Property

        Public Property DiagLineTopLeftToBottomRight() As Boolean
            Get
                Return m_D_TLBR
            End Get
            Set(ByVal value As Boolean)
                m_D_TLBR = value
                ' The Boolean is written into m_xf as the number 1 or 0.
                If value Then
                    m_xf.DiagLineTopLeftToBottonRight = 1
                Else
                    m_xf.DiagLineTopLeftToBottonRight = 0
                End If
                m_styleUpdated = True
            End Set
        End Property

        Public Property DiagLineTopRightToBottomLeft() As Boolean
            Get
                Return m_D_TRBL
            End Get
            Set(ByVal value As Boolean)
                m_D_TRBL = value
                If value Then
                    m_xf.DiagLineTopRightToBottonLeft = 1
                Else
                    m_xf.DiagLineTopRightToBottonLeft = 0
                End If
                m_styleUpdated = True
            End Set
        End Property

        Public Property DiagLineStyle() As enumLineStyle
            Get
                Return m_D_LineStyle
            End Get
            Set(ByVal value As enumLineStyle)
                m_D_LineStyle = value
                m_xf.DiagLineStyle = CType(value, Byte)
                ' The diagonal line gets the same cSystemBorder default as the four sides when its
                ' colour is still 0.
                If m_D_LineStyle <> enumLineStyle.xfbtNone AndAlso m_D_Colour = 0 Then
                    DiagLineColour = enumColors.cSystemBorder
                End If
                m_styleUpdated = True
            End Set
        End Property
        Public Property DiagLineColour() As enumColors
            Get
                Return m_D_Colour
            End Get
            Set(ByVal value As enumColors)
                m_D_Colour = value
                m_xf.DiagLineColour = CType(value, Byte)
                m_styleUpdated = True
            End Set
        End Property
        ''' <summary>
        ''' The value is held as enumUsedAttrib but passed to m_xf as the Byte exactly as given.
        ''' </summary>
        Public Property UseParentStyleOptions() As Byte
            'enumUsedAttrib
            Get
                Return CType(m_usedAttribute, Byte)
            End Get
            Set(ByVal value As Byte)
                m_usedAttribute = CType(value, enumUsedAttrib)
                m_xf.UsedAttribute = value
                m_styleUpdated = True
            End Set
        End Property

        Public Property BorderLineStyle() As enumLineStyle
            Get
                Return m_Bdr_LineStyle
            End Get
            Set(ByVal value As enumLineStyle)
                ' Writes the style to all four sides of m_xf at once, but leaves m_L_LineStyle,
                ' m_R_LineStyle, m_T_LineStyle and m_B_LineStyle as they were. The per-side
                ' getters, and the HasThickBorderAbove and HasThickBorderBelow checks on a cell,
                ' therefore keep reporting the earlier per-side values.
                m_Bdr_LineStyle = value
                m_xf.TopLineStyle = CType(value, Byte)
                m_xf.LeftLineStyle = CType(value, Byte)
                m_xf.BottomLineStyle = CType(value, Byte)
                m_xf.RightLineStyle = CType(value, Byte)
                ' The default test reads BorderColour, not the per-side colours. While
                ' BorderColour is still 0, any side colour set earlier is overwritten by
                ' cSystemBorder on all four sides of m_xf.
                If m_Bdr_LineStyle <> enumLineStyle.xfbtNone AndAlso BorderColour = 0 Then
                    BorderColour = enumColors.cSystemBorder
                End If
                m_styleUpdated = True
            End Set
        End Property
        Public Property BorderColour() As enumColors
            Get
                Return m_Bdr_Colour
            End Get
            Set(ByVal value As enumColors)
                m_Bdr_Colour = value
                ' Fills all four side colours of m_xf while the per-side colour fields and their
                ' getters stay unchanged.
                m_xf.TopLineColour = CType(value, Byte)
                m_xf.LeftLineColour = CType(value, Byte)
                m_xf.BottomLineColour = CType(value, Byte)
                m_xf.RightLineColour = CType(value, Byte)
                m_styleUpdated = True
            End Set
        End Property


        Public ReadOnly Property StyleUpdated() As Boolean
            Get
                ' The font and format objects carry their own update flags, and a change in either
                ' marks the whole style as updated. Because the getter copies that into
                ' m_styleUpdated, the result stays true on later reads even if those flags are
                ' cleared.
                If m_font.FontUpdated Then m_styleUpdated = True
                If m_format.FormatUpdated Then m_styleUpdated = True
                Return m_styleUpdated
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Turns the format-code text gathered by ExcelHeaderOrFooterBase into the bytes of a Footer
    ''' record.
    ''' </summary>
    Public Class ExcelFooter
        Inherits ExcelHeaderOrFooterBase

        Dim m_footer As Footer
        Public Sub New()
            m_footer = New Footer()
        End Sub

        ''' <summary>
        ''' With no text the footer returns an empty array, so no record bytes are produced.
        ''' Otherwise, text that does not begin with a section code gets "&amp;L" in front, so "Page
        ''' &amp;P" becomes "&amp;LPage &amp;P". The prefix is written back into mString, so a
        ''' second call finds "&amp;L" already there and adds nothing.
        ''' </summary>
        Friend Function WriteRecord() As Byte()
            Dim b() As Byte
            Dim s As String

            If mString.Length = 0 Then
                b = New Byte() {}
                Return b
            Else
                ' Left returns the whole string when it is shorter than two characters, so a
                ' one-character text such as "x" also gets the "&L" prefix.
                s = Left(mString, 2)
                Select Case s
                    Case "&L", "&C", "&R"
                    Case Else
                        mString = "&L" & mString
                End Select
            End If
            ' Encoding.Unicode gives UTF-16 little-endian bytes, two per character for ordinary
            ' text, and these go to the record's Header property.
            b = System.Text.Encoding.Unicode.GetBytes(mString)
            m_footer.Header = b
            Return m_footer.Serialize
        End Function
    End Class


    ''' <summary>
    ''' Holds up to 256 cells of one worksheet row, together with the Row record that carries the
    ''' row's number, style index, height, visibility, spacing flags and used column span. The
    ''' debugger shows it through ToString as "Row (n)".
    ''' </summary>
    <DebuggerDisplay("{ToString}")>
    Public Class ExcelRow
        Inherits System.Object


        ''' <summary>
        ''' Row block and stream position are only stored and returned here; nothing in this class
        ''' reads them.
        ''' </summary>
        Private m_iRowBlock As Short
        ''' <summary>
        ''' One slot per 0-based column; a slot stays Nothing until a cell is assigned to it.
        ''' </summary>
        Private arrCells() As ExcelCell
        Private m_cellStyle As ExcelCellStyle
        Private m_row As Row
        ''' <summary>
        ''' m_firstCol is the lowest column in use and m_lastCol is one past the highest. Both start
        ''' at -1, meaning no column has been used yet.
        ''' </summary>
        Private m_firstCol As Short
        Private m_lastCol As Short
        Dim m_rowNumber As Short
        Dim m_sheetNumber As Short
        Dim m_styleIndex As Short
        Dim m_streamPosition As Int32
        Dim m_hidden As Boolean


        'Over flow per row 65536
        '              at the same time 256 columns 65536*256 .This is how handles all the cells

        Public Sub New()
            ' An upper bound of 255 gives 256 slots for columns 0 to 255. A larger index raises
            ' IndexOutOfRangeException in Cell and AddCell.
            ReDim arrCells(255)
            m_row = New Row()
            m_cellStyle = New ExcelCellStyle()
            m_cellStyle.Init()
            m_firstCol = -1
            m_lastCol = -1
        End Sub

        Public Overrides Function ToString() As String
            ' Shows the row number as it was set, without the one that the RowNumber getter adds.
            Return "Row (" & m_rowNumber.ToString & ")"
        End Function

        '8.125
        Default Public Property Cell(ByVal index As Short) As ExcelCell
            Get
                ' A negative column returns Nothing instead of raising an error. Only the getter
                ' makes this check.
                If index < 0 Then Return Nothing
                Return arrCells(index)
            End Get
            Set(ByVal Value As ExcelCell)
                ' The column span is widened before the cell is stored, so assigning through the
                ' indexer is enough for the column to count in the Row record. Assigning Nothing
                ' widens it too.
                Me.SetColumnsRange(index)
                arrCells(index) = Value
            End Set

        End Property

        Public ReadOnly Property FirstUsedCol() As Short
            Get
                Return m_firstCol
            End Get
        End Property

        Public ReadOnly Property LastUsedCol() As Short
            Get
                Return m_lastCol
            End Get
        End Property


        Public Property SheetNumber() As Short
            Get
                Return m_sheetNumber
            End Get
            Set(ByVal value As Short)
                m_sheetNumber = value
            End Set
        End Property

        Public ReadOnly Property Style() As ExcelCellStyle
            Get
                Return m_cellStyle
            End Get
        End Property

        Public Property RowNumber() As Short
            Get
                ' The getter adds one to the stored value, while the setter passes its value
                ' unchanged to the Row record, so setting 4 reads back as 5. With 32767 stored,
                ' the sum no longer fits a Short and the cast throws OverflowException.
                Return CType(m_rowNumber + 1, Short)
            End Get
            Set(ByVal value As Short)
                m_rowNumber = value
                m_row.RowNumber = m_rowNumber
            End Set
        End Property

        'Style
        Public Property StyleIndex() As Short
            Get
                Return m_styleIndex
            End Get
            Set(ByVal value As Short)
                m_styleIndex = value
                ' The index goes into the Row record's ExtendedFormatIndex. The Style object of
                ' the row is not linked to this index anywhere here.
                m_row.ExtendedFormatIndex = value
            End Set
        End Property

        'Height
        Public Property Height() As Short
            Get
                ' Height passes straight through to the record's HeightInPoints, with no
                ' conversion done here.
                Return m_row.HeightInPoints
            End Get
            Set(ByVal value As Short)
                m_row.HeightInPoints = value
            End Set
        End Property


        'Hidden
        Public Property Hidden() As Boolean
            Get
                Return m_hidden
            End Get
            Set(ByVal value As Boolean)
                m_hidden = value
                ' Hidden is kept both in a field and in the record; the getter reads the field.
                m_row.Hidden = value
            End Set
        End Property


        'RowBlock
        Public Property RowBlock() As Short
            Get
                Return m_iRowBlock
            End Get
            Set(ByVal value As Short)
                m_iRowBlock = value
            End Set
        End Property

        'AdditionalSpaceAbove
        Public Property AdditionalSpaceAbove() As Boolean
            Get
                ' Both spacing flags live only in the Row record; there is no backing field.
                Return m_row.AdditionalSpaceAbove
            End Get
            Set(ByVal value As Boolean)
                m_row.AdditionalSpaceAbove = value
            End Set
        End Property

        'AdditionalSpaceBelow
        Public Property AdditionalSpaceBelow() As Boolean
            Get
                Return m_row.AdditionalSpaceBelow
            End Get
            Set(ByVal value As Boolean)
                m_row.AdditionalSpaceBelow = value
            End Set
        End Property

        'StreamPosition
        Public Property StreamPosition() As Int32
            Get
                Return m_streamPosition
            End Get
            Set(ByVal value As Int32)
                m_streamPosition = value
            End Set
        End Property

        '8.125
        Friend Sub AddCell(ByVal iColumn As Short, ByVal oCell As ExcelCell)
            ' Stores the cell without touching FirstUsedCol or LastUsedCol. A caller that uses
            ' AddCell must also call SetColumnsRange for the column to appear in the Row record's
            ' range.
            arrCells(iColumn) = oCell
        End Sub

        Friend Sub SetColumnsRange(ByVal iColumn As Short)
            'part of 8.115c
            If m_firstCol = -1 Then
                m_firstCol = iColumn
            Else
                If iColumn < m_firstCol Then
                    m_firstCol = iColumn
                End If
            End If
            ' The last column is kept as an exclusive bound. Using column 3 and then column 1
            ' leaves first at 1 and last at 4. A later column of 3 or less leaves last unchanged,
            ' because only iColumn >= m_lastCol moves it.
            If m_lastCol = -1 Then
                m_lastCol = CType(iColumn + 1, Short)
            Else
                If iColumn >= m_lastCol Then
                    m_lastCol = CType(iColumn + 1, Short)
                End If
            End If
            ' Both bounds are copied into the Row record on every call, so the record matches the
            ' fields after each update.
            m_row.FirstColumnNumber = m_firstCol
            m_row.LastColumnNumber = m_lastCol
        End Sub

        Friend Function WriteRecord() As Byte()
            ' Only the Row record is serialized; the cells in arrCells produce their own bytes
            ' through ExcelCell.WriteCell.
            Return m_row.Serialize
        End Function

    End Class




    ''' <summary>
    ''' Holds one cell's value, position, style index and shared-string index. WriteCell turns these
    ''' into a Blank, LabelSST, Number or RK record according to the value's runtime type.
    ''' </summary>
    Public Class ExcelCell
        Inherits Object


        Private pWorkbook As ExcelWorkbook

        Private m_cellStyle As ExcelCellStyle
        ''' <summary>
        ''' Each record object is created the first time it is needed and reused on later WriteCell
        ''' calls. The Number record serves plain numbers, integers and dates that have a time part.
        ''' </summary>
        Private m_blank As Blank
        Private m_label As LabelSST
        Private m_integer As RK
        Private m_float As Number

        Dim m_styleIndex As Short
        Dim m_row As Short
        Dim m_col As Short
        Dim m_sheetNumber As Short
        ''' <summary>
        ''' Any object can be stored; CellType decides from its runtime type which record the cell
        ''' becomes.
        ''' </summary>
        Dim m_value As Object
        Dim m_resolvedValue As Object
        ''' <summary>
        ''' Index of the cell's text in the workbook's shared string table, used only when the value
        ''' is a non-empty String.
        ''' </summary>
        Dim m_SSTIndex As Integer

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' CELL class constructor
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Sub New()
            m_cellStyle = New ExcelCellStyle()
            ' The style index stays at -1 until a caller assigns one, and WriteCell copies
            ' m_styleIndex into the record exactly as it stands.
            m_styleIndex = -1
        End Sub

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Cell value
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Property Value() As Object
            Get
                Return m_value
            End Get
            Set(ByVal Value As Object)
                m_value = Value
                m_resolvedValue = True
            End Set
        End Property

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Resolved cell value for export into Excel file
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public ReadOnly Property ResolvedValue() As Object
            Get
                ' Only strings pass through; numbers, dates and Nothing all come back as "", so
                ' this is not a text form of every value.
                If TypeOf m_value Is String Then Return DirectCast(m_value, String)
                Return ""
            End Get
        End Property


        Public Property Style() As ExcelCellStyle
            Get
                Return m_cellStyle
            End Get
            Set(ByVal Value As ExcelCellStyle)
                m_cellStyle = Value
            End Set
        End Property

        Public Property SSTindex() As Integer
            Get
                Return m_SSTIndex
            End Get
            Set(ByVal value As Integer)
                m_SSTIndex = value
            End Set
        End Property

        Public Property Workbook() As ExcelWorkbook
            Get
                Return pWorkbook
            End Get
            Set(ByVal Value As ExcelWorkbook)
                pWorkbook = Value
            End Set
        End Property

        Public Property Row() As Short
            Get
                Return m_row
            End Get
            Set(ByVal Value As Short)
                m_row = Value
            End Set
        End Property

        Public Property Column() As Short
            Get
                Return m_col
            End Get
            Set(ByVal Value As Short)
                m_col = Value
            End Set
        End Property


        Public Property SheetNumber() As Short
            Get
                Return m_sheetNumber
            End Get
            Set(ByVal value As Short)
                m_sheetNumber = value
            End Set
        End Property


        Public Property StyleIndex() As Short
            Get
                Return m_styleIndex
            End Get
            Set(ByVal Value As Short)
                m_styleIndex = Value
            End Set
        End Property


        Public ReadOnly Property CellReference() As String
            Get
                ' Delegates to CellReferenceFromRowColumn, passing the stored row and column
                ' unchanged.
                Return CellReferenceFromRowColumn(m_row, m_col)
            End Get
        End Property

        Public ReadOnly Property HasThickBorderAbove() As Boolean
            Get
                ' Double and thick top lines both count as thick. The check reads the style's
                ' per-side TopLineStyle field.
                Return m_cellStyle.TopLineStyle = enumLineStyle.xfbtDouble Or m_cellStyle.TopLineStyle = enumLineStyle.xfbtThick
            End Get
        End Property

        Public ReadOnly Property HasThickBorderBelow() As Boolean
            Get
                Return m_cellStyle.BottomLineStyle = enumLineStyle.xfbtDouble Or m_cellStyle.BottomLineStyle = enumLineStyle.xfbtThick
            End Get
        End Property

        Public ReadOnly Property CellType() As enumCellTypes
            Get
                ' The tests run in this order: Nothing, the integral types, String, the floating
                ' types, then DateTime. Any other type, such as Boolean, falls through to Blank,
                ' so the value is dropped and only the style is written.
                If m_value Is Nothing Then Return enumCellTypes.Blank
                ' Integer, Short, Long and Byte count as Int. Single and Decimal are written as
                ' Number.
                If TypeOf m_value Is Integer OrElse TypeOf m_value Is Short OrElse TypeOf m_value Is Long OrElse TypeOf m_value Is Byte Then
                    Return enumCellTypes.Int
                End If
                If TypeOf m_value Is String Then
                    Return enumCellTypes.Label
                End If
                If TypeOf m_value Is Double OrElse TypeOf m_value Is Single OrElse TypeOf m_value Is Decimal Then
                    Return enumCellTypes.Number
                End If
                If TypeOf m_value Is DateTime Then
                    Return enumCellTypes.DateTime
                End If
                Return enumCellTypes.Blank
            End Get
        End Property

        Friend Function WriteCell() As Byte()

            Dim s As String
            Dim dt As DateTime
            Dim v As Double
            Dim f As Double

            ' Each case copies the cell's style index, row and column into its record and returns
            ' the serialized bytes. CellType yields only the five handled values, so Case Else is
            ' reached only if that property changes.
            Select Case CellType

                Case enumCellTypes.Blank
                    If m_blank Is Nothing Then
                        m_blank = New Blank()
                    End If
                    m_blank.CellStyle = m_styleIndex
                    m_blank.Row = m_row
                    m_blank.Column = m_col
                    Return m_blank.Serialize

                Case enumCellTypes.Label
                    s = DirectCast(m_value, String)
                    ' An empty string is written as a Blank record, so it needs no shared string
                    ' entry.
                    If s = "" Then
                        If m_blank Is Nothing Then
                            m_blank = New Blank()
                        End If
                        m_blank.CellStyle = m_styleIndex
                        m_blank.Row = m_row
                        m_blank.Column = m_col
                        Return m_blank.Serialize
                    End If
                    If m_label Is Nothing Then
                        m_label = New LabelSST()
                    End If
                    m_label.CellStyle = m_styleIndex
                    m_label.Row = m_row
                    m_label.Column = m_col
                    ' The SST index is taken as already set; nothing here looks up the text or
                    ' checks the index.
                    m_label.SSTIndex = m_SSTIndex
                    Return m_label.Serialize

                Case enumCellTypes.Number
                    If m_float Is Nothing Then
                        m_float = New Number()
                    End If
                    m_float.CellStyle = m_styleIndex
                    m_float.Row = m_row
                    m_float.Column = m_col
                    ' CType turns Single and Decimal into Double, so a Decimal can lose digits
                    ' beyond what Double holds.
                    m_float.Value = CType(m_value, Double)
                    Return m_float.Serialize

                Case enumCellTypes.Int
                    'NOTE:  if value is too big Excel reports a problem file
                    If m_float Is Nothing Then
                        m_float = New Number()
                    End If
                    m_float.CellStyle = m_styleIndex
                    m_float.Row = m_row
                    m_float.Column = m_col
                    ' The integral value is widened to Long before it is stored in the Number
                    ' record, so integers go out as Number records rather than RK.
                    m_float.Value = CType(m_value, Long)
                    Return m_float.Serialize

                Case enumCellTypes.DateTime
                    If TypeOf m_value Is DateTime Then
                        dt = DirectCast(m_value, DateTime)
                        ' ToOADate gives the day count as the whole part and the time of day as
                        ' the fraction, and f keeps only that fraction.
                        v = dt.ToOADate
                        f = (v - System.Math.Floor(v))
                    ElseIf TypeOf m_value Is Double Then
                        v = DirectCast(m_value, Double)
                        f = ((v - System.Math.Floor(v)))
                    End If

                    ' The Double f is tested as a Boolean, so any nonzero fraction counts as true.
                    ' A serial of 100.5 has fraction 0.5 and goes out as a Number holding 100.5. A
                    ' serial of 100.0 gives f = 0 and goes out as an RK record holding the Integer
                    ' 100.
                    If f Then
                        If m_float Is Nothing Then
                            m_float = New Number()
                        End If
                        m_float.CellStyle = m_styleIndex
                        m_float.Row = m_row
                        m_float.Column = m_col
                        m_float.Value = v
                        Return m_float.Serialize
                    Else
                        If m_integer Is Nothing Then
                            m_integer = New RK()
                        End If
                        m_integer.CellStyle = m_styleIndex
                        m_integer.Row = m_row
                        m_integer.Column = m_col
                        ' CType to Integer would round, but v has no fraction in this branch, so
                        ' the value is exact.
                        m_integer.Value = CType(v, Integer)
                        Return m_integer.Serialize
                    End If

                Case Else
                    Throw New System.Exception()

            End Select

        End Function

    End Class

    ''' <summary>
    ''' Builds header or footer text in mString from ampersand format codes. Every method appends to
    ''' the end, so the order of calls is the order of the codes in the output.
    ''' </summary>
    Public Class ExcelHeaderOrFooterBase
        Protected mString As String

        Public Sub New()
            mString = ""
        End Sub

        Public Sub AddText(ByVal sText As String)
            If sText = "" Then Exit Sub
            Dim lAmpPos As Integer = 1
            ' Ampersands need to be duplicated
            Do
                ' InStr is 1-based, searches from lAmpPos, and returns 0 once no ampersand is
                ' left.
                lAmpPos = InStr(lAmpPos, sText, "&")
                If lAmpPos = 0 Then Exit Do
                ' Left keeps the text up to and including the ampersand, and Mid repeats it from
                ' that ampersand on, so the ampersand appears twice. Stepping two places skips
                ' both copies: "A&B" becomes "A&&B", and the next search starts at 4 and finds
                ' nothing.
                sText = Left(sText, lAmpPos) & Mid(sText, lAmpPos)
                lAmpPos += 2
            Loop

            mString = mString & sText
        End Sub

        Public Sub SetFont(ByVal fontName As String, ByVal fontStyle As enumFontStyle)
            Dim sStyle As String = ""

            ' Produces &"name,Style"; for example, SetFont("Name", fsBold) appends &"Name,Bold".
            mString = mString & "&"""
            mString = mString & fontName & ","

            Select Case fontStyle
                Case enumFontStyle.fsRegular : sStyle = "Regular"
                Case enumFontStyle.fsBold : sStyle = "Bold"
                Case enumFontStyle.fsItalic : sStyle = "Italic"
                Case enumFontStyle.fsBoldItalic : sStyle = "Bold Italic"
                    ' Otherwise there was a problem
            End Select

            ' For a style not matched above, sStyle stays "" and the code ends as &"name," with no
            ' style word.
            mString = mString & sStyle & """"

        End Sub

        Public Sub SetFontSize(ByVal fontSize As Integer)
            ' The size is appended as decimal digits, so 12 adds "&12".
            mString = mString & "&" & fontSize
        End Sub

        ' Start left-aligned header/footer
        Public Sub StartLeftSection()
            mString = mString & "&L"
        End Sub

        ' Start centered header/footer
        Public Sub StartCenterSection()
            mString = mString & "&C"
        End Sub

        ' Start right-aligned header/footer
        Public Sub StartRightSection()
            mString = mString & "&R"
        End Sub
        ' Add 'Page X' where X is the page number

        Public Sub AddPageNumber()
            mString = mString & "&P"
        End Sub

        ' Add the total number of pages in the worksheet

        Public Sub AddPageCount()
            mString = mString & "&N"
        End Sub

        ' Add the current date in SHORT format
        Public Sub AddCurrentDate()
            mString = mString & "&D"
        End Sub

        ' Add the current time in SHORT format
        Public Sub AddCurrentTime()
            mString = mString & "&T"
        End Sub

        ' Add the sheet name
        Public Sub AddSheetName()
            mString = mString & "&A"
        End Sub

        ' Add the current filename and path
        Public Sub AddFileName()
            mString = mString & "&F"
        End Sub

        ' Turn underline on
        Public Sub SetUnderlineOn()
            mString = mString & "&U"
        End Sub

        ' Turn underline OFF
        Public Sub SetUnderlineOff()
            ' Appends the same &U code as SetUnderlineOn, because the code switches underlining on
            ' and off in turn.
            mString = mString & "&U"
        End Sub

        ' Turn double-underline on
        Public Sub SetDoubleUnderlineOn()
            mString = mString & "&E"
        End Sub

        ' Turn double-underline OFF
        Public Sub SetDoubleUnderlineOff()
            ' Appends the same &E as SetDoubleUnderlineOn, relying on the code toggling double
            ' underlining.
            mString = mString & "&E"
        End Sub

        ' Turn strikethru font effect on/off
        Public Sub SetStrikeOutOnOff()
            mString = mString & "&S"
        End Sub

        ' Turn superscript font effect on/off
        Public Sub SetSuperScriptOutOnOff()
            mString = mString & "&X"
        End Sub

        ' Turn subscript font effect on/off
        Public Sub SetSubScriptOutOnOff()
            mString = mString & "&Y"
        End Sub
    End Class

    ''' <summary>
    ''' Turns the gathered format-code text into the bytes of a Header record, in the same way
    ''' ExcelFooter does for footers.
    ''' </summary>
    Public Class ExcelHeader
        Inherits ExcelHeaderOrFooterBase

        Dim m_header As Header
        Public Sub New()
            m_header = New Header()
        End Sub

        ''' <summary>
        ''' No text yields an empty array. Text without a leading &amp;L, &amp;C or &amp;R gets
        ''' "&amp;L" added and kept in mString, so repeated calls add it only once.
        ''' </summary>
        Friend Function WriteRecord() As Byte()
            Dim b() As Byte
            Dim s As String

            If mString.Length = 0 Then
                b = New Byte() {}
                Return b
            Else
                s = Left(mString, 2)
                Select Case s
                    Case "&L", "&C", "&R"
                    Case Else
                        mString = "&L" & mString
                End Select
            End If
            b = System.Text.Encoding.Unicode.GetBytes(mString)
            ' The UTF-16 bytes go to the Header record's Data property.
            m_header.Data = b
            Return m_header.Serialize
        End Function
    End Class


    ''' <summary>
    ''' Describes one range of columns sharing a width and style index, and serializes it through a
    ''' ColInfo record.
    ''' </summary>
    Public Class ExcelColInfo

        Private m_styleIdx As Integer
        Private m_from As Integer
        Private m_to As Integer
        Private m_colInfo As ColInfo

        Public Sub New()
            m_colInfo = New ColInfo()
        End Sub
        Friend Function WriteRecord() As Byte()
            Return m_colInfo.Serialize
        End Function

        Public ReadOnly Property FromColumn() As Integer
            Get
                Return m_from
            End Get
        End Property
        Public ReadOnly Property ToColumn() As Integer
            Get
                Return m_to
            End Get
        End Property
        Public ReadOnly Property StyleIndex() As Integer
            Get
                Return m_styleIdx
            End Get
        End Property

        ''' <summary>
        ''' vFrom and vTo arrive 1-based and are kept as given for the getters, while the record
        ''' receives them minus one, so columns 1 to 3 become 0 to 2. Width and style index pass
        ''' through unchanged, and each Int16 cast throws OverflowException above 32767.
        ''' </summary>
        Friend Sub SetColumnStyle(ByVal vFrom As Integer, ByVal vTo As Integer, ByVal vWidth As Integer, ByVal iStyleIndex As Integer)
            m_from = vFrom
            m_to = vTo
            m_styleIdx = iStyleIndex
            m_colInfo.FirstColumn = CType(vFrom - 1, Int16)
            m_colInfo.LastColumn = CType(vTo - 1, Int16)
            m_colInfo.Width = CType(vWidth, Int16)
            m_colInfo.CellStyle = CType(iStyleIndex, Int16)
        End Sub

    End Class

    ''' <summary>
    ''' Wraps a DefaultColWidth record. StreamOffset is only stored and returned here.
    ''' </summary>
    Public Class DefColWidth
        Private m_def As DefaultColWidth
        Private m_streamOffset As Integer

        Public Sub New()
            m_def = New DefaultColWidth()
        End Sub

        Public Function WriteRecord() As Byte()
            Return m_def.Serialize
        End Function

        Public Property StreamOffset() As Integer
            Get
                Return m_streamOffset
            End Get
            Set(ByVal value As Integer)
                m_streamOffset = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Mirrors RowOffset and CellOffsets into a DBCell record as they are set, so WriteRecord needs
    ''' no extra step. StreamOffset is only stored and returned here.
    ''' </summary>
    Public Class ExcelDBCell

        Private m_dbcell As DBCell
        Private m_rowOffset As Integer
        Private m_cellOffsets() As Short
        Private m_streamOffset As Integer

        Public Sub New()
            m_dbcell = New DBCell()
        End Sub

        Public Function WriteRecord() As Byte()
            Return m_dbcell.Serialize
        End Function

        Public Property RowOffset() As Integer
            Get
                Return m_rowOffset
            End Get
            Set(ByVal value As Integer)
                m_rowOffset = value
                m_dbcell.RowOffset = value
            End Set
        End Property

        Public Property CellOffsets() As Short()
            Get
                Return m_cellOffsets
            End Get
            Set(ByVal value() As Short)
                m_cellOffsets = value
                ' The same array is handed to both the field and the DBCell record.
                m_dbcell.CellOffsets = value
            End Set
        End Property

        Public Property StreamOffset() As Integer
            Get
                Return m_streamOffset
            End Get
            Set(ByVal value As Integer)
                m_streamOffset = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Collects merged ranges in a growable array and writes all of them as one MergedCells record.
    ''' </summary>
    Public Class ExcelMergedCells

        Private m_merged As MergedCells
        Private m_arrMergedCells() As MergedCells.tMergedCells
        Private m_total As Integer

        Public Sub New()
            m_merged = New MergedCells()
            ' The array starts with 10 slots, and m_total counts how many of them are in use.
            ReDim m_arrMergedCells(9)
        End Sub

        Friend Function WriteRecord() As Byte()
            Dim b() As Byte
            ' Trims the array to the used entries so only those are serialized. The trim is kept,
            ' so a later AddMergedCells grows the array again. With no merges the result is an
            ' empty array, and no record bytes are produced.
            If m_total > 0 Then
                ReDim Preserve m_arrMergedCells(m_total - 1)
                m_merged.MergedCells = m_arrMergedCells
                b = m_merged.Serialize
            Else
                b = New Byte() {}
            End If
            Return b
        End Function

        Friend Sub AddMergedCells(ByVal iFirstRow As Integer, _
                                  ByVal iLastRow As Integer, _
                                  ByVal iFirstColumn As Integer, _
                                  ByVal iLastColumn As Integer)
            'should start from 1
            If iFirstRow > 0 Then iFirstRow -= 1
            ' Each bound above zero drops by one, so rows 2 to 3 become 1 to 2. A bound of 0 stays
            ' 0, which makes 0 and 1 both mean the first row or column.
            If iLastRow > 0 Then iLastRow -= 1
            If iFirstColumn > 0 Then iFirstColumn -= 1
            If iLastColumn > 0 Then iLastColumn -= 1

            'we are  0 based
            If m_total >= m_arrMergedCells.Length Then
                ' ReDim takes the new upper bound, so Length + 10 adds 11 slots; 10 slots become
                ' 21.
                ReDim Preserve m_arrMergedCells(m_arrMergedCells.Length + 10)
            End If

            m_total += 1
            ' Bounds are stored as given, not reordered. Each Int16 cast throws OverflowException
            ' above 32767.
            m_arrMergedCells(m_total - 1).mcFirstCol = CType(iFirstColumn, Int16)
            m_arrMergedCells(m_total - 1).mcFirstRow = CType(iFirstRow, Int16)
            m_arrMergedCells(m_total - 1).mcLastCol = CType(iLastColumn, Int16)
            m_arrMergedCells(m_total - 1).mcLastRow = CType(iLastRow, Int16)
        End Sub

        Public ReadOnly Property Total() As Integer
            Get
                Return m_total
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Helper
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class Helper

        ''' <summary>
        ''' Used only to find the sheet's name when building a reference.
        ''' </summary>
        Private m_workSheets As WorkSheets
        Public Sub New(ByVal sheets As WorkSheets)
            m_workSheets = sheets
        End Sub

        '8.125
        Public Function ConvertColRowToRef(ByVal columnNumber As Integer, ByVal rowNumber As Integer, ByVal sheet As ExcelWorkSheet) As String
            ' Finds the sheet's position in m_workSheets and reads its Name there. The column is
            ' turned into letters and the row is appended as given, so column 3, row 7 on a sheet
            ' named Data gives "Data!C7". The sheet name is not quoted.
            Dim iSheet As Integer = m_workSheets.IndexOf(sheet)
            Dim sSheet As String = m_workSheets.Item(iSheet).Name & "!"
            Return sSheet & Me.ConvertColNumToString(columnNumber) & CStr(rowNumber)
        End Function


        Public Function ConvertColNumToString(ByVal col As Integer) As String
            ' The column number is 1-based; 0 and negative values are clamped to "A".
            col -= 1
            If (col < 0) Then col = 0
            If (col < 26) Then
                Return Chr(col + Asc("A"))
            Else
                ' From column 27 on, col \ 26 picks the first letter and col Mod 26 the second.
                ' Column 28 gives col 27, which yields 1, so "A", and 1 again, so "B", making
                ' "AB". Column 256 gives col 255, which yields 9, so "I", and 21, so "V", making
                ' "IV".
                Dim c0 As Integer = CInt(col \ 26 + Asc("A") - 1)
                ' Formats c0 with six decimals and then cuts it back to the whole part before the
                ' dot, which is c0 again as text. InvariantCulture keeps "." as the separator so
                ' InStr finds it, and Chr turns the number into the first letter.
                Dim s0 As String = c0.ToString("0.000000", CultureInfo.InvariantCulture)
                Dim c1 As Char = Chr(CByte(Left(s0, InStr(s0, ".") - 1)))
                Return CStr(c1) & Chr(col Mod 26 + Asc("A"))
            End If
        End Function

    End Class

   
End Class
