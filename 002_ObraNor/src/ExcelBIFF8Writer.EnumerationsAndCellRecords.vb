' Defines the option, style, colour and paper enumerations used to build BIFF8 worksheet records,
' and small record classes that each hold their fields and turn them into a byte array with
' Serialize. Apart from an empty MergedCells, which yields Nothing, each Serialize allocates a
' zero-filled array, puts the record ID at offset 0 and the body length at offset 2, then writes
' the fields at fixed offsets through the CopyMemory helper. Properties only store values and
' nothing is computed until Serialize runs, so every field must be set first. SheetProtection
' packs four protection records into one 24-byte block and computes the 16-bit password hash held
' by its Password child.
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class ExcelBIFF8Writer

#Region "Excel Enumerations"

#Region "Options Flag Enumerations"
    'Window2 Options Flags
    Public Enum enumWindow2Options
        ''' <summary>
        ''' Each option is a distinct power of two, so several can be combined with Or into one
        ''' flags value; showing grid lines and the sheet header, for example, is 2 Or 4 = 6.
        ''' </summary>
        eShowFormulas = 1
        eShowGridLines = 2
        eShowSheetHeader = 4
        eFrozenPanes = 8
        eShowZeroValues = 16
        eDefaultHdr = 32
        eRightToLeft = 64
        eDisplayGuts = 128
        eFrozenNoSplit = 256
        eSheetSelected = 512
        eSheetVisible = 1024
        eSaveAsPageBreakPreview = 2048
    End Enum
    'Setup Options Flags
    Public Enum enumSetupOptions
        ''' <summary>
        ''' Bit flags combined with Or; the value 32 has no member here, and sPrintPortrait shares
        ''' the value 2 with enumPaperOrientation.oPortrait.
        ''' </summary>
        sPrintPagesInRows = 1
        sPrintPortrait = 2
        sSettingsInitialized = 4
        sPrintBlackAndWhite = 8
        sDraftQuality = 16
        sOrientationNotInitialized = 64
        sUseStartPageNumber = 128
    End Enum
    'Extended Format Used Attributes Flags
    Public Enum enumUsedAttrib
        'NOTE- Only need to set the XFUsedAttributes when using XF Type 0 (Cell Type) XF Records
        '      otherwise set CellStyle to zero. See enumType.
        xfuDontUseParentNumberFormat = &H1
        ''' <summary>
        ''' Bits 0 to 5, one per attribute group, so any subset can be combined with Or into a
        ''' single used-attribute value.
        ''' </summary>
        xfuDontUseParentFont = &H2
        xfuDontUseParentAlignment = &H4
        xfuDontUseParentBorderLines = &H8
        xfuDontUseParentBackgroundStyle = &H10
        xfuDontUseParentCellProtection = &H20
    End Enum
#End Region

#Region "Structure Enumerations"
    'Extended Format Type
    Public Enum enumType
        xftCell = 0
        xftStyle = 1
    End Enum
    'Alignment Flags- Horizontal
    Public Enum enum_H_Alignment
        ''' <summary>
        ''' Consecutive codes from 0 to 6 rather than flags, so only one horizontal alignment
        ''' applies at a time.
        ''' </summary>
        xfhaGeneral = 0
        xfhaLeft = 1
        xfhaCenter = 2
        xfhaRight = 3
        xfhaFill = 4
        xfhaJustify = 5
        xfhaCenterSelection = 6
    End Enum
    'Alignment Flags- Vertical
    Public Enum enum_V_Alignment
        xfvaTop = 0
        xfvaCenter = 1
        xfvaBottom = 2
        xfvaJustify = 3
    End Enum
    'Font Attributes (flags) Enumeration
    Public Enum enumFontAttributes
        ''' <summary>
        ''' Combinable flags: attBold Or attItalic gives 3, and attNormal is the empty set, so
        ''' testing it with And is always zero.
        ''' </summary>
        attNormal = &H0
        attBold = &H1
        attItalic = &H2
        attUnderlined = &H4
        attStruckOut = &H8
    End Enum
    'Different Font Family Types
    Public Enum enumFontFamily
        ffNone = 0
        ffRoman = 1
        ffSwiss = 2
        ffModern = 3
        ffScript = 4
        ffDecorative = 5
    End Enum
    'The 4 different Font Styles
    Public Enum enumFontStyle
        ''' <summary>
        ''' fsBoldItalic (3) equals fsBold Or fsItalic, so the bold and italic bits can be tested
        ''' separately with And.
        ''' </summary>
        fsRegular = 0
        fsBold = 1
        fsItalic = 2
        fsBoldItalic = 3
    End Enum
    'The 2 most common FontStyle Weights
    Public Enum enumFontBoldWeight
        cc_400_Normal = 400
        cc_700_Bold = 700
    End Enum
    'Font Escapement Types
    Public Enum enumFontEscapement
        escNone = &H0
        escSuperScript = &H1
        escSubScript = &H2
    End Enum
    'Underline Types
    Public Enum enumFontUnderlineType
        uNone = &H0
        uSingle = &H1
        uDouble = &H2
        ''' <summary>
        ''' The accounting variants are the single and double codes with &amp;H20 added, giving
        ''' &amp;H21 and &amp;H22.
        ''' </summary>
        uSingleAccounting = &H21
        uDoubleAccounting = &H22
    End Enum
    'Fill (Background/Pattern) Styles
    Public Enum enumFill
        ''' <summary>
        ''' Consecutive pattern codes from 0 to &amp;H10; a value outside that range has no member
        ''' here.
        ''' </summary>
        xffNone = &H0
        xffSolid = &H1
        xffFineDots = &H2
        xffAltBars = &H3
        xffSparseDots = &H4
        xffThickHorizontalBands = &H5
        xffThickVerticalBands = &H6
        xffThickBackwardDiag = &H7
        xffThickForwardDiag = &H8
        xffBigSpots = &H9
        xffBricks = &HA
        xffThinHorizontalBands = &HB
        xffThinVerticalBands = &HC
        xffThinBackwardDiag = &HD
        xffThinForwardDiag = &HE
        xffSquares = &HF
        xffDiamonds = &H10
    End Enum
    'Line Styles (applicable to border)
    Public Enum enumLineStyle
        ''' <summary>
        ''' Consecutive codes from 0 to &amp;HD; only the first eight carry descriptions.
        ''' </summary>
        xfbtNone = &H0          ' Default "Cell Line" or empty "Style Line"
        xfbtThin = &H1         ' Thin Line
        xfbtMedium = &H2       ' Medium Line
        xfbtDashed = &H3        ' Dashed Line
        xfbtDotted = &H4       ' Dotted Line
        xfbtThick = &H5        ' Thick Line
        xfbtDouble = &H6       ' Double Line
        xfbtHair = &H7          ' Hairline
        xfbtMedium_Dashed = &H8
        xfbtDashDot = &H9
        xfbtMedium_DashDot = &HA
        xfbtDashDotDot = &HB
        xfbtMedium_DashDotDot = &HC
        xfbtSlanted_DashDot = &HD
    End Enum
    'Default Cell Types
    Public Enum enumCellTypes
        Int = 0         ' must be 0
        Blank = 1       ' must be 1
        Label = 2       ' must be 2
        Number = 3      ' must be 3
        Formula = 4     ' must be 4
        DateTime = 5    ' must be 5
    End Enum
    'Printer Paper Size Enums
    Public Enum enumPaperSize
        ''' <summary>
        ''' Consecutive codes from 1 to 11; other paper codes can still be passed by casting an
        ''' Integer to this enum.
        ''' </summary>
        psLetter = 1
        psLetterSmall = 2
        psTabloid = 3
        psLedger = 4
        psLegal = 5
        psStatement = 6
        psExecutive = 7
        psA3 = 8
        psA4 = 9
        psA4Small = 10
        psA5 = 11
    End Enum
    'PaperOrientations
    Public Enum enumPaperOrientation
        ''' <summary>
        ''' oPortrait has the same value as the sPrintPortrait bit of enumSetupOptions and
        ''' oLandscape is that bit cleared, so an orientation can be combined with the setup flags
        ''' using Or.
        ''' </summary>
        oPortrait = 2
        oLandscape = 0
    End Enum
#End Region

#Region "Color Palette Enumeration"
    Public Enum enumColors
        ''' <summary>
        ''' Members without explicit values take the previous value plus one, so cBlack is 1 and
        ''' cGrey_80 is 56; inserting or removing a member shifts every later colour. The last three
        ''' entries jump to &amp;H40, &amp;H41 and &amp;H7FFF.
        ''' </summary>
        cBlack = 1
        cWhite
        cRed
        cBrightGreen
        cBlue
        cYellow
        cPink
        cTurquoise
        cDarkRed
        cGreen
        cDarkBlue
        cDarkYellow
        cViolet
        cTeal
        cGrey_25
        cGrey_50
        cPeriwinkle
        cPlum
        cIvory
        cLightTurquoise
        cDarkPurple
        cCoral
        cOceanBlue
        cIceBlue
        cDarkBlueP
        cPinkP
        cYellowP
        cTurquoiseP
        cVioletP
        cDarkRedP
        cTealP
        cBlueP
        cSkyBlue
        cLightTurquoiseP
        cLightGreen
        cLightYellow
        cPaleBlue
        cRose
        cLavender
        cTan
        cLightBlue
        cAqua
        cLime
        cGold
        cLightOrange
        cOrange
        cBlueGray
        cGrey_40
        cDarkTeal
        cSeaGreen
        cDarkGreen
        cOliveGreen
        cBrown
        cPlumP
        cIndigo
        cGrey_80
        cSystemBorder = &H40    ' System window text color in chart
        cSystemBackground = &H41  ' System window background color in chart
        cSystemText = &H7fff     ' System window text color in chart
    End Enum
#End Region

#Region "Font Attributes Enumerations- Character Set"
    ''' <summary>
    ''' Common character sets, there are definitely more.
    ''' </summary>
    Public Enum enumFontCharacterSet
        ''' <summary>
        ''' Codes are not consecutive; only the listed ones are named, and any other value can still
        ''' be passed by casting an Integer.
        ''' </summary>
        csANSI = 0                          'US English and most Western European Languages
        csSymbol = 2                        'Windows Symbol Font Frequently Webdings and Symbols
        'Other Character Sets
        csAppleRoman = 77
        csASNI_Japanese = 128               'Shift JIS Includes Kanji
        csANSI_Korean_Hangul = 129          'Unified Hangul Code
        csANSI_Korean_Johab = 130
        csANSI_Chinese_Simplified = 134     'GB 2312 PRC
        csANSI_Chinese_Traditional = 136    'Chinese Big Five Taiwan
        csANSI_Greek = 161
        csANSI_Turkish = 162
        csANSI_Vietnamese = 163
        csANSI_Hebrew = 177
        csANSI_Arabic = 178
        csANSI_Baltic = 186
        csANSI_Cyrillic = 204
        csANSI_Thai = 222
        csANSI_LatinII = 238
        csANSI_LatinI = 255                 'Some anomalies may apply
    End Enum
#End Region

#End Region

#Region "Record Structures"

#Region "Number Record"
    ''' <summary>
    ''' Holds one floating-point cell, made of row, column, XF index and value, and serializes it as
    ''' an 18-byte record.
    ''' </summary>
    Public Class Number
        ''' <summary>
        ''' 515 is &amp;H203.
        ''' </summary>
        Private Const ID As Short = 515
        Private field_1_row As Short
        Private field_2_col As Short
        Private field_3_xf As Short
        Private field_4_value As Double

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            ' 18 bytes: the 4-byte header, three 2-byte fields at 4, 6 and 8, and the 8-byte
            ' Double at 10, which ends at byte 17.
            Dim tRecord(17) As Byte
            CopyMemory(tRecord, 0, ID)
            ' Only the low byte of the body length is written; the high byte stays 0 from the new
            ' array, which is correct because the body is 14 bytes (18 minus the 4-byte header).
            tRecord(2) = 14
            CopyMemory(tRecord, 4, field_1_row)
            CopyMemory(tRecord, 6, field_2_col)
            CopyMemory(tRecord, 8, field_3_xf)
            CopyMemory(tRecord, 10, field_4_value)
            Return tRecord
        End Function
        Public Property Row() As Short
            Get
                Return field_1_row
            End Get
            Set(ByVal value As Short)
                field_1_row = value
            End Set
        End Property
        Public Property Column() As Short
            Get
                Return field_2_col
            End Get
            Set(ByVal value As Short)
                field_2_col = value
            End Set
        End Property
        ''' <summary>
        ''' Index of an XF record, written as-is; it is not checked against any table here.
        ''' </summary>
        Public Property CellStyle() As Short
            Get
                Return field_3_xf
            End Get
            Set(ByVal value As Short)
                field_3_xf = value
            End Set
        End Property
        Public Property Value() As Double
            Get
                Return field_4_value
            End Get
            Set(ByVal value As Double)
                field_4_value = value
            End Set
        End Property
    End Class
#End Region

#Region "MulBlank Record"
    ''' <summary>
    ''' Writes a blank-cell range record; as used here it covers a single cell, because Column sets
    ''' the first and last column together.
    ''' </summary>
    Public Class MulBlank
        Private Const ID As Short = 190
        Private field_1_row As Short
        Private field_2_first_col As Short
        Private field_3_xf As Short
        Private field_4_last_col As Short

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            ' 12 bytes: a 4-byte header, then row, first column, style index and last column,
            ' for an 8-byte body.
            Dim tRecord(11) As Byte
            CopyMemory(tRecord, 0, ID)
            ' The body is 8 bytes (12 minus the header), so writing only the low byte is enough
            ' and the high byte stays 0.
            tRecord(2) = 8
            CopyMemory(tRecord, 4, field_1_row)
            CopyMemory(tRecord, 6, field_2_first_col)
            CopyMemory(tRecord, 8, field_3_xf)
            CopyMemory(tRecord, 10, field_4_last_col)
            Return tRecord
        End Function
        Public Property Row() As Short
            Get
                Return field_1_row
            End Get
            Set(ByVal value As Short)
                field_1_row = value
            End Set
        End Property
        ''' <summary>
        ''' The setter writes both ends of the range, so Column = 5 gives first = last = 5, a range
        ''' of one blank cell; the getter returns only the first column.
        ''' </summary>
        Public Property Column() As Short
            Get
                Return field_2_first_col
            End Get
            Set(ByVal value As Short)
                field_2_first_col = value
                field_4_last_col = value
            End Set
        End Property
        Public Property CellStyle() As Short
            Get
                Return field_3_xf
            End Get
            Set(ByVal value As Short)
                field_3_xf = value
            End Set
        End Property
    End Class
#End Region

#Region "LabelSST Record"
    ''' <summary>
    ''' A cell whose content is an Integer index into a string table instead of the text itself,
    ''' serialized as a 14-byte record.
    ''' </summary>
    Public Class LabelSST
        Private Const ID As Short = 253
        Private field_1_row As Short
        Private field_2_col As Short
        Private field_3_xf As Short
        Private field_4_sstIdx As Integer

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            ' 14 bytes: the header, row, column and XF as 2-byte values at 4, 6 and 8, and the
            ' 4-byte Integer index at 10, which leaves a body length of 10.
            Dim tRecord(13) As Byte
            CopyMemory(tRecord, 0, ID)
            tRecord(2) = 10
            CopyMemory(tRecord, 4, field_1_row)
            CopyMemory(tRecord, 6, field_2_col)
            CopyMemory(tRecord, 8, field_3_xf)
            CopyMemory(tRecord, 10, field_4_sstIdx)
            Return tRecord
        End Function
        Public Property Row() As Short
            Get
                Return field_1_row
            End Get
            Set(ByVal value As Short)
                field_1_row = value
            End Set
        End Property
        Public Property Column() As Short
            Get
                Return field_2_col
            End Get
            Set(ByVal value As Short)
                field_2_col = value
            End Set
        End Property
        Public Property CellStyle() As Short
            Get
                Return field_3_xf
            End Get
            Set(ByVal value As Short)
                field_3_xf = value
            End Set
        End Property
        ''' <summary>
        ''' Written as a 4-byte value; it is not checked against the size of any string table here.
        ''' </summary>
        Public Property SSTIndex() As Integer
            Get
                Return field_4_sstIdx
            End Get
            Set(ByVal value As Integer)
                field_4_sstIdx = value
            End Set
        End Property
    End Class
#End Region

#Region "MergedCells Record"
    ''' <summary>
    ''' Collects merged ranges and writes them as one record with a count followed by four Shorts
    ''' per range.
    ''' </summary>
    Public Class MergedCells
        Private Const ID As Short = 229
        Private field_1_total As Short
        Private m_mergedCells() As tMergedCells

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            ' No ranges means no record: the method returns Nothing, not an empty array, so
            ' callers must check for Nothing before writing.
            If field_1_total = 0 Then
                Return Nothing
            End If
            Dim tRecord() As Byte
            Dim recordLength As Short
            Dim pos As Integer
            ' 4-byte header, a 2-byte count and 8 bytes per range: two ranges give 6 + 16 = 22
            ' bytes and a length field of 18.
            Dim totalSize As Integer = 6 + 8 * field_1_total
            ReDim tRecord(totalSize - 1)
            Dim i As Integer
            CopyMemory(tRecord, 0, ID)
            ' CShort throws an OverflowException once the body passes 32767 bytes, which happens
            ' above 4095 ranges (4096 ranges give 32770).
            recordLength = CShort(totalSize - 4)
            CopyMemory(tRecord, 2, recordLength)
            CopyMemory(tRecord, 4, field_1_total)
            pos = 6
            ' The loop bound is field_1_total, which was fixed from the array length when the
            ' array was assigned.
            For i = 0 To field_1_total - 1
                CopyMemory(tRecord, pos, m_mergedCells(i).mcFirstRow)
                CopyMemory(tRecord, pos + 2, m_mergedCells(i).mcLastRow)
                CopyMemory(tRecord, pos + 4, m_mergedCells(i).mcFirstCol)
                CopyMemory(tRecord, pos + 6, m_mergedCells(i).mcLastCol)
                pos += 8
            Next
            Return tRecord
        End Function
        ''' <summary>
        ''' The setter takes the count from the array length, so the count and the array always
        ''' change together; assigning Nothing throws at value.Length.
        ''' </summary>
        Public Property MergedCells() As tMergedCells()
            Get
                Return m_mergedCells
            End Get
            Set(ByVal value As tMergedCells())
                field_1_total = CShort(value.Length)
                m_mergedCells = value
            End Set
        End Property

        ''' <summary>
        ''' One range, written in field order: first row, last row, first column, last column.
        ''' </summary>
        Public Structure tMergedCells
            Public mcFirstRow As Short
            Public mcLastRow As Short
            Public mcFirstCol As Short
            Public mcLastCol As Short
        End Structure
    End Class
#End Region

#Region "Format Record"
    ''' <summary>
    ''' Holds a number-format string and its index, serialized with the text stored one byte per
    ''' character.
    ''' </summary>
    Public Class Format
        Private Const ID As Short = 1054
        Private field_1_index As Short
        Private field_2_string As String
        Private mFormatLen As Short
        Private recLen As Short

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            ' The size assumes one byte per character: header 4, index 2, length 2, option byte 1,
            ' then the text, so "0.00" gives 13 bytes and a body length of 9. FormatString must be
            ' set before this call, because field_2_string is otherwise Nothing.
            recLen = CShort(9 + field_2_string.Length)
            Dim tRecord(recLen - 1) As Byte
            Dim recordLength As Short
            CopyMemory(tRecord, 0, ID)
            recordLength = CShort(recLen - 4)
            CopyMemory(tRecord, 2, recordLength)
            CopyMemory(tRecord, 4, field_1_index)
            ' mFormatLen is set only by the FormatString setter, so it matches the string length
            ' used for sizing above.
            CopyMemory(tRecord, 6, mFormatLen)
            ' An option byte of 0 marks the text as 8-bit characters in the BIFF8 string layout.
            tRecord(8) = 0
            CopyMemory(tRecord, 9, field_2_string)
            Return tRecord
        End Function
        Public Property Index() As Short
            Get
                Return field_1_index
            End Get
            Set(ByVal value As Short)
                field_1_index = value
            End Set
        End Property
        Public Property FormatString() As String
            Get
                Return field_2_string
            End Get
            Set(ByVal value As String)
                mFormatLen = CShort(value.Length)
                field_2_string = value
            End Set
        End Property
        Public ReadOnly Property SID() As Short
            Get
                Return ID
            End Get
        End Property
        ''' <summary>
        ''' Matches the array size in Serialize, so space can be reserved without serializing.
        ''' </summary>
        Public ReadOnly Property RecordSize() As Short
            Get
                Return CShort(9 + mFormatLen)
            End Get
        End Property
    End Class
#End Region

#Region "ColInfo Record"
    ''' <summary>
    ''' Describes a span of columns with a width, an XF index and a hidden flag, serialized as 16
    ''' bytes.
    ''' </summary>
    Public Class ColInfo
        Private Const ID As Short = 125
        Private field_1_first_col As Short
        Private field_2_last_col As Short
        Private field_3_width As Short
        Private field_4_xf As Short
        Private field_5_flags As Short
        Private field_6_not_used As Short
        ''' <summary>
        ''' Scale between the Width property and the stored value: the setter multiplies by it and
        ''' the getter divides by it.
        ''' </summary>
        Private Const multiplier As Single = 36.57F

        Public Sub New()
            field_5_flags = 0
            field_6_not_used = 0
        End Sub
        Public Function Serialize() As Byte()
            Dim tRecord(15) As Byte
            ' The ID is written as a single byte because 125 fits in the low byte; the high bytes
            ' of the ID and of the 12-byte body length stay 0.
            tRecord(0) = 125
            tRecord(2) = 12
            CopyMemory(tRecord, 4, field_1_first_col)
            CopyMemory(tRecord, 6, field_2_last_col)
            CopyMemory(tRecord, 8, field_3_width)
            CopyMemory(tRecord, 10, field_4_xf)
            CopyMemory(tRecord, 12, field_5_flags)
            CopyMemory(tRecord, 14, field_6_not_used)
            Return tRecord
        End Function
        Public Property FirstColumn() As Short
            Get
                Return field_1_first_col
            End Get
            Set(ByVal value As Short)
                field_1_first_col = value
            End Set
        End Property
        Public Property LastColumn() As Short
            Get
                Return field_2_last_col
            End Get
            Set(ByVal value As Short)
                field_2_last_col = value
            End Set
        End Property
        ''' <summary>
        ''' The width round-trips through the multiplier: Width = 10 stores CShort(365.7) = 366, and
        ''' reading it back gives CShort(366 / 36.57) = 10. Widths above 896 overflow, because 897 *
        ''' 36.57 is about 32803 and CShort throws.
        ''' </summary>
        Public Property Width() As Short
            Get
                Return CShort(field_3_width / multiplier)
            End Get
            Set(ByVal value As Short)
                field_3_width = CShort(value * multiplier)
            End Set
        End Property
        Public Property CellStyle() As Short
            Get
                Return field_4_xf
            End Get
            Set(ByVal value As Short)
                field_4_xf = value
            End Set
        End Property
        ''' <summary>
        ''' Hidden is bit 0 of the flags word; the setter passes mask 1 to SetBit and the getter
        ''' tests the same bit directly.
        ''' </summary>
        Public Property Hidden() As Boolean
            Get
                Return (field_5_flags And 1) <> 0
            End Get
            Set(ByVal value As Boolean)
                SetBit(field_5_flags, 1, value)
            End Set
        End Property
    End Class
#End Region

#Region "DBCell Record"
    ''' <summary>
    ''' Holds a 4-byte row offset followed by a list of 2-byte cell offsets, serialized as one
    ''' variable-length record.
    ''' </summary>
    Public Class DBCell
        Private Const ID As Short = 215
        Private field_1_RowOffset As Integer
        Private m_NumberOfCellOffsets As Integer
        Private m_CellOffset() As Short

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            Dim tRecord() As Byte
            Dim recordLength As Short
            ' 4-byte header, 4-byte row offset, then 2 bytes per cell offset: three offsets give
            ' 14 bytes and a body length of 10.
            Dim totalSize As Short = CShort(8 + 2 * m_NumberOfCellOffsets)
            ReDim tRecord(totalSize - 1)
            Dim pos, i As Integer
            CopyMemory(tRecord, 0, ID)
            recordLength = CShort(totalSize - 4)
            CopyMemory(tRecord, 2, recordLength)
            CopyMemory(tRecord, 4, field_1_RowOffset)
            pos = 8
            ' If CellOffsets was never set, the count is 0 and the record is 8 bytes holding only
            ' the row offset.
            If m_NumberOfCellOffsets > 0 Then
                For i = 1 To m_NumberOfCellOffsets
                    CopyMemory(tRecord, pos, m_CellOffset(i - 1))
                    pos += 2
                Next
            End If
            Return tRecord
        End Function
        Public ReadOnly Property SID() As Short
            Get
                Return ID
            End Get
        End Property
        ''' <summary>
        ''' Uses the same formula as Serialize, so it always equals the length of the array that
        ''' Serialize returns.
        ''' </summary>
        Public ReadOnly Property RecordSize() As Short
            Get
                Return CShort(8 + 2 * m_NumberOfCellOffsets)
            End Get
        End Property
        ''' <summary>
        ''' The setter takes the count from the array length; assigning Nothing throws at
        ''' value.Length.
        ''' </summary>
        Public Property CellOffsets() As Short()
            Get
                Return m_CellOffset
            End Get
            Set(ByVal value As Short())
                m_CellOffset = value
                m_NumberOfCellOffsets = value.Length
            End Set
        End Property
        Public Property RowOffset() As Integer
            Get
                Return field_1_RowOffset
            End Get
            Set(ByVal value As Integer)
                field_1_RowOffset = value
            End Set
        End Property
    End Class
#End Region

#Region "DefaultColWidth Record"
    ''' <summary>
    ''' A fixed record whose width is the constant 8; nothing on it can be set.
    ''' </summary>
    Public Class DefaultColWidth
        Private Const ID As Short = 85
        Private Const field_1_Width As Short = 8

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            Dim tRecord(5) As Byte
            CopyMemory(tRecord, 0, ID)
            tRecord(2) = 2
            CopyMemory(tRecord, 4, field_1_Width)
            Return tRecord
        End Function
        Public ReadOnly Property SID() As Short
            Get
                Return ID
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short
            Get
                ' 6 = the 4-byte header plus the 2-byte width.
                Return 6
            End Get
        End Property
    End Class
#End Region

#Region "Protect Record"
    ''' <summary>
    ''' A 6-byte protection flag record; ProtectSheet sets its value to 1.
    ''' </summary>
    Public Class Protect
        Private Const ID As Short = 18
        Private field_1_protect As Short

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            Dim tRecord(5) As Byte
            ' ID 18 fits in one byte, so only the low byte is written and the high byte stays 0.
            tRecord(0) = 18
            tRecord(2) = 2
            CopyMemory(tRecord, 4, field_1_protect)
            Return tRecord
        End Function
        Public Property Protect() As Short
            Get
                Return field_1_protect
            End Get
            Set(ByVal value As Short)
                field_1_protect = value
            End Set
        End Property
    End Class
#End Region

#Region "ObjectProtection Record"
    ''' <summary>
    ''' Same 6-byte layout as Protect, with ID 99; ProtectSheet sets its value to 1 together with
    ''' the other flags.
    ''' </summary>
    Public Class ObjectProtection
        Private Const ID As Short = 99
        Private field_1_protect As Short

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            Dim tRecord(5) As Byte
            tRecord(0) = 99
            tRecord(2) = 2
            CopyMemory(tRecord, 4, field_1_protect)
            Return tRecord
        End Function
        Public Property Protect() As Short
            Get
                Return field_1_protect
            End Get
            Set(ByVal value As Short)
                field_1_protect = value
            End Set
        End Property
    End Class
#End Region

#End Region
    
#Region "Worksheet Option Structures"
    'These structures are not part of the recordtype heirarchy

#Region "Header Footer Structure"
    
#End Region

#Region "Sheet Protection Structure"
    ''' <summary>
    ''' Owns the four records that make up sheet protection, sets them through ProtectSheet and
    ''' packs them with WriteRecord.
    ''' </summary>
    Public Class SheetProtection
        Private m_password As Password
        Private m_protect As Protect
        Private m_objProtect As ObjectProtection
        Private m_scenProtect As ScenProtect

        ''' <summary>
        ''' The children are created here so that WriteRecord and ProtectSheet can use them without
        ''' null checks.
        ''' </summary>
        Public Sub New()
            'Instantiate children objects
            m_password = New Password
            m_protect = New Protect
            m_objProtect = New ObjectProtection
            m_scenProtect = New ScenProtect
        End Sub
        Friend Function WriteRecord() As Byte()
            ' 24 bytes are four 6-byte slots, filled in order with Protect, ScenProtect,
            ' ObjectProtection and Password at 0, 6, 12 and 18; each child must serialize to
            ' exactly 6 bytes for the slots to line up.
            Dim tSheetProtectionRecord(23) As Byte

            Dim RecordBuffer() As Byte
            RecordBuffer = m_protect.Serialize
            'flatten here
            'Note: Cell protection is a by product of sheet protection
            CopyMemory(tSheetProtectionRecord, 0, RecordBuffer)

            RecordBuffer = m_scenProtect.Serialize
            'flatten here
            CopyMemory(tSheetProtectionRecord, 6, RecordBuffer)

            RecordBuffer = m_objProtect.Serialize
            'flatten here
            CopyMemory(tSheetProtectionRecord, 12, RecordBuffer)

            RecordBuffer = m_password.Serialize
            'flatten here (the password is not used and only the SID and RecordSize are Serialized
            'other members of the class are ignored when it gets Serialized)
            CopyMemory(tSheetProtectionRecord, 18, RecordBuffer)

            Return tSheetProtectionRecord
        End Function
        ''' <summary>
        ''' Sets all three protection flags to 1. A password of "" or Nothing leaves the existing
        ''' hash unchanged, because Len returns 0 for both.
        ''' </summary>
        Friend Sub ProtectSheet(ByVal password As String)
            'Protect sheet
            m_protect.Protect = 1
            m_scenProtect.Protect = 1
            m_objProtect.Protect = 1
            'Hash password
            If Len(password) > 0 Then
                m_password.Hash = GetPasswordHash(password)
            End If
        End Sub
        ''' <summary>
        ''' XORs together each character code rotated left by its 1-based position within 15 bits,
        ''' then XORs the result with the length and &amp;HCE4B. For "a": 97 rotated by 1 is 194,
        ''' 194 Xor 1 = 195, and 195 Xor &amp;HCE4B = &amp;HCE88, which is returned as the signed
        ''' Short -12664.
        ''' </summary>
        Private Function GetPasswordHash(ByVal password As String) As Short
            'Passwords are hashed to secure
            'for the purpose of folding into the file record
            Dim tmpChr As Short
            Dim tmpVal As Short
            Dim iHash As Short
            Dim tmpRet As Short
            Dim iLen As Short
            iHash = 0
            tmpVal = 0
            ' Nothing and "" both give iLen = 0, so the loop below is skipped.
            If Not password Is Nothing Then
                If password.Length > 0 Then
                    iLen = CShort(password.Length)
                Else
                    iLen = 0
                End If
            Else
                iLen = 0
            End If
            For c As Short = 1 To iLen
                ' Asc gives the character code in the system ANSI code page; c is both the 1-based
                ' position and the rotation amount.
                tmpChr = CShort(Asc(Mid(password, c, 1)))
                tmpRet = RotateBit(tmpChr, c)
                iHash = iHash Xor tmpRet
            Next
            ' Xor with the Integer constant widens the result to Integer, and it can exceed 32767;
            ' taking the low two bytes through BitConverter reads them as a signed Short, where
            ' CShort would throw.
            tmpVal = BitConverter.ToInt16(BitConverter.GetBytes(iHash Xor iLen Xor &HCE4B), 0)
            GetPasswordHash = tmpVal
        End Function
        ''' <summary>
        ''' Rotates a value left by bit places within 15 bits. For 97 (&amp;H61) rotated by 9: 97
        ''' &lt;&lt; 9 = &amp;HC200, then bit 15 is cleared and moved to bit 0, which gives
        ''' &amp;H4201.
        ''' </summary>
        Private Function RotateBit(ByVal value As Short, ByVal bit As Short) As Short
            Dim tmp As Integer
            tmp = CInt(value)
            ' Rotating by bit Mod 15 is the same 15-bit rotation. For characters up to 255 the
            ' shifted value stays below bit 23, so this single pass moves every overflow bit back
            ' into bits 0 to 14.
            tmp = tmp << (bit Mod 15)
            For c As Short = 15 To 30
                Dim mask1 As Integer
                mask1 = 1 << c
                If (tmp And mask1) <> 0 Then
                    tmp = tmp And Not mask1
                    'shift 15 to lowest order bit (rotate)
                    Dim mask2 As Integer
                    mask2 = 1 << (c - 15)
                    tmp = tmp Or mask2
                End If
            Next

            ' For character codes up to 255 no bit above 14 is left set after the loop, so the
            ' result stays between 0 and &H7FFF and CShort cannot overflow.
            RotateBit = CShort(tmp And &HFFFF)
        End Function
    End Class
#End Region

#End Region

    End Class
