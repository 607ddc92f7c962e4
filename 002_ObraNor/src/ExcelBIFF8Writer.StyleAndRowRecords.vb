' Builds the byte images of individual BIFF8 worksheet records: fonts, window and scenario
' protection, blank and RK number cells, external sheet references, extended formats (XF), styles,
' selections and rows. Each nested class keeps its field values, set through properties, and its
' Serialize method lays them out at fixed offsets, mostly through the CopyMemory helper. Every
' array Serialize builds starts with the record number in bytes 0-1 and the length of the
' remaining bytes in bytes 2-3. Several classes (ExtendedFormat, Row) keep separate unpacked
' sub-values and merge them into packed bit fields, either on every setter call or at
' serialization time. Properties must be set before Serialize is called. Font returns Nothing for
' an empty name, and ExternSheet returns an empty array when it has no entries, so callers must
' handle both results.
Partial Public Class ExcelBIFF8Writer

#Region "Font (FONT - 31h)"
    ' <summary>
    ' Questo record definisce un font
    ' </summary>
    ' <remarks>Il font di default (DAT=FONTNAME e SIZE della sezione [EXCEL]) deve essere stato definìto
    ' prima di scrivere qualsiasi cella.
    ' Normal width of the EXCEL column is 8.43 characters, or approximately 64 points.</remarks>
    Partial Public Class Font

        '- bit FontScriptStyle: Specifies the script style. 
        ' 0x000 = (No superscript/subscript) Font is normal
        ' 0x001 = (Superscript) Font is superscripted
        ' 0x002 = (Subscript) Font is subscripted
        '- 0x00 = None
        '- 0x01 = Single
        '- 0x02 = Double
        '- 0x21 = Single accounting
        '- 0x22 = Double accounting

        Public Function Serialize() As Byte()
            ' Layout is a 4-byte header, fixed fields at offsets 4 to 19, then the name at two
            ' bytes per character from offset 20. For "Arial" (5 characters) recLen is 5 * 2 + 20
            ' = 30 and the length field holds 26.
            Dim retval As Byte() 'Array di byte da restituire
            Dim FName_Buffer As Byte()

            'La lunghezza della struttura è dinamica (20 byte + 2 per ogni carattere del nome)
            recLen = CShort(field_10_font_name_len * 2 + 20)

            ' recLen is already updated when this exits, so RecordSize reflects the name length
            ' even when no record is produced. Callers get Nothing, not an empty array, and must
            ' check for it. If the name was never assigned and is Nothing, .Length throws here.
            If field_11_font_name.Length = 0 Then Return Nothing

            'Scrivo solo se c'è una descrizione
            retval = New Byte(recLen - 1) {} 'Ridimensiono l'array per contenere il record

            Dim idx As Integer = 0
            CopyMemory(retval, idx, CShort(&H31))

            idx = 2
            ' The length field excludes the 2-byte record number and the 2-byte length itself,
            ' hence recLen - 4.
            CopyMemory(retval, idx, recLen - 4)

            idx = 4
            ' field_1_size holds twentieths of a point, as converted by the Size property.
            CopyMemory(retval, idx, field_1_size)
            idx = 6
            CopyMemory(retval, idx, field_2_Attributes)
            idx = 8
            CopyMemory(retval, idx, field_3_colour_index)
            idx = 10
            CopyMemory(retval, idx, field_4_bold_weight)
            idx = 12
            CopyMemory(retval, idx, field_5_super_sub_script)
            idx = 14
            CopyMemory(retval, idx, field_6_underline)
            ' Underline, family and charset are single bytes at 14, 15 and 16. Byte 17 is written
            ' as zero.
            idx = 15
            CopyMemory(retval, idx, field_7_family)
            idx = 16
            CopyMemory(retval, idx, field_8_charset)
            retval(17) = 0
            ' Byte 18 holds the character count, not the byte count. The buffer written at 20 is
            ' twice as long, matching the recLen formula.
            retval(18) = field_10_font_name_len
            ' This byte and the recLen formula both assume two bytes per name character. Changing
            ' how the name is stored means changing both.
            retval(19) = 1 'attributes fisso: 0001

            ' The converted buffer is expected to be 2 * field_10_font_name_len bytes, so it ends
            ' exactly at the last byte of retval.
            FName_Buffer = ConvertToUnicode(field_11_font_name)

            idx = 20
            CopyMemory(retval, idx, FName_Buffer)
            Return retval
        End Function

        Public ReadOnly Property SID() As Short
            Get
                Return &H31
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short 'Read Only
            Get
                Return recLen
            End Get
        End Property
        ''' <summary>
        ''' The stored value is the size multiplied by 20: setting 11 stores 220, and the getter
        ''' divides back with integer division, so a stored 230 reads as 11. Value * 20 is computed
        ''' as Integer and CShort throws OverflowException above 1638 (1639 * 20 = 32780).
        ''' </summary>
        Public Property Size() As Short
            Get
                Return CShort(field_1_size \ 20)
            End Get
            Set(ByVal Value As Short)
                field_1_size = CShort(Value * 20)
            End Set
        End Property
        Public Property Attributes() As Short
            Get
                Return field_2_Attributes
            End Get
            Set(ByVal Value As Short)
                field_2_Attributes = Value
                ' Bit 0 set makes Bold_Weight 700; otherwise the weight already set is kept.
                If (Value And 1) <> 0 Then
                    field_4_bold_weight = 700
                End If
            End Set
        End Property
        Public Property ColorIndex() As Short
            Get
                Return field_3_colour_index
            End Get
            Set(ByVal Value As Short)
                field_3_colour_index = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting this after Attributes replaces the 700 forced by bit 0 of Attributes, so
        ''' whichever of the two is set last decides the weight.
        ''' </summary>
        Public Property Bold_Weight() As Short
            Get
                Return field_4_bold_weight
            End Get
            Set(ByVal Value As Short)
                field_4_bold_weight = Value
            End Set
        End Property
        ''' <summary>
        ''' Holds the script-style codes listed at the top of the class and is written as two bytes
        ''' at offset 12.
        ''' </summary>
        Public Property Escapement() As Short
            Get
                Return field_5_super_sub_script
            End Get
            Set(ByVal Value As Short)
                field_5_super_sub_script = Value
            End Set
        End Property
        Public Property Underline() As Byte
            Get
                Return field_6_underline
            End Get
            Set(ByVal Value As Byte)
                field_6_underline = Value
            End Set
        End Property
        Public Property Family() As Byte
            Get
                Return field_7_family
            End Get
            Set(ByVal Value As Byte)
                field_7_family = Value
            End Set
        End Property
        Public Property CharSet() As Byte
            Get
                Return field_8_charset
            End Get
            Set(ByVal Value As Byte)
                field_8_charset = Value
            End Set
        End Property
        Public Property FontName() As String
            Get
                Return field_11_font_name
            End Get
            Set(ByVal Value As String)
                ' Serialize sizes the record from this cached length, so the name must only be
                ' changed through this setter. CByte throws OverflowException for names longer
                ' than 255 characters, and a Nothing value throws at .Length.
                field_10_font_name_len = CByte(Value.Length)
                field_11_font_name = Value
            End Set
        End Property
    End Class
#End Region

#Region "Window Protection (WINDOWPROTECT - 19h)"
    ''' <summary>
    ''' Serialize produces a fixed 6-byte record whose only data is the 2-byte Protect value at
    ''' offset 4.
    ''' </summary>
    Public Class WindowProtect
        Private Const ID As Short = &H19
        Private field_1_protect As Short

        Public Function Serialize() As Byte()
            Dim retval(5) As Byte
            ' Only the low byte of the record number is stored. Byte 1 stays zero because the
            ' constant fits in one byte and a new array starts zero-filled. The same holds for the
            ' length 2 in byte 2.
            retval(0) = ID
            retval(2) = 2
            Dim idx As Integer = 4
            CopyMemory(retval, idx, field_1_protect)
            Return retval
        End Function
        Public Property Protect() As Short
            Get
                Return field_1_protect
            End Get
            Set(ByVal Value As Short)
                field_1_protect = Value
            End Set
        End Property
    End Class
#End Region

#Region "Blank (BLANK - 201h)"
    ''' <summary>
    ''' A formatted empty cell, identified by row, column and XF index.
    ''' </summary>
    Public Class Blank
        Private Const ID As Short = &H201
        Private field_1_row As Short
        Private field_2_col As Short
        Private field_3_xf As Short

        Public Function Serialize() As Byte()
            ' Layout: record number at 0, length 6 at 2, then row, column and XF index as 2-byte
            ' values at 4, 6 and 8.
            Dim retval(9) As Byte 'Da 0 a 9 = 10 byte
            Dim idx As Integer = 0

            CopyMemory(retval, idx, CShort(ID)) 'Byte 0-1

            ' Only the low byte is set. Byte 3 keeps the zero the new array starts with.
            retval(2) = 6  'Byte 2-3, valore fisso 6

            idx = 4
            CopyMemory(retval, idx, field_1_row)
            idx = 6
            CopyMemory(retval, idx, field_2_col)
            idx = 8
            CopyMemory(retval, idx, field_3_xf)
            Return retval
        End Function
        Public Property Row() As Short
            Get
                Return field_1_row
            End Get
            Set(ByVal Value As Short)
                field_1_row = Value
            End Set
        End Property
        Public Property Column() As Short
            Get
                Return field_2_col
            End Get
            Set(ByVal Value As Short)
                field_2_col = Value
            End Set
        End Property
        Public Property CellStyle() As Short
            Get
                Return field_3_xf
            End Get
            Set(ByVal Value As Short)
                field_3_xf = Value
            End Set
        End Property
    End Class
#End Region

#Region "External Reference Workbook (EXTERNSHEET - 17h)"
    ''' <summary>
    ''' An external-sheet reference table: a count followed by one 6-byte entry per tExternSheet.
    ''' </summary>
    Public Class ExternSheet
        Structure tExternSheet
            Dim tIndex As Short 'The index to the XCT record of this external workbook (from 0)
            Dim tFirstSheet As Short 'Index to first worksheet in external workbook (from 0)
            Dim tLastSheet As Short 'Index to last worksheet in external workbook (from 0)
        End Structure

        Private Const ID As Short = &H17
        ''' <summary>
        ''' This count is only updated by the ExternSheets setter, which keeps it in step with the
        ''' array length.
        ''' </summary>
        Private field_1_num As Integer = 0
        Private field_2_structs As tExternSheet() = Nothing

        Public Function Serialize() As Byte()
            ' With no entries the result is an empty array rather than Nothing, so a caller
            ' appending the bytes writes nothing.
            If field_1_num = 0 Then
                Dim r As Byte() = New Byte() {}
                Return r
            End If

            Dim lenRec As Short
            Dim data As Byte()
            'Calcolo quanto deve essere grande la matrice
            lenRec = CShort(4 + field_1_num * 6 + 2)
            data = New Byte(lenRec - 1) {}

            'Inizializzo gli attributi del record
            data(0) = ID
            Dim idx As Integer = 2
            CopyMemory(data, idx, (lenRec - 4))
            idx = 4
            CopyMemory(data, idx, field_1_num)

            idx = 6
            Dim i As Integer
            ' Each entry writes its three Short fields at idx, idx + 2 and idx + 4, then idx
            ' advances by 6.
            For i = 0 To field_1_num - 1
                CopyMemory(data, idx, field_2_structs(i).tIndex)
                CopyMemory(data, idx + 2, field_2_structs(i).tFirstSheet)
                CopyMemory(data, idx + 4, field_2_structs(i).tLastSheet)
                idx += 6
            Next i

            Return data
        End Function
        Public Property ExternSheets() As tExternSheet()
            Get
                Return field_2_structs
            End Get
            Set(ByVal Value As tExternSheet())
                ' The caller's array is kept by reference, so later changes to its elements show
                ' up in Serialize, but the count stays the length at assignment. Assigning Nothing
                ' throws at .Length.
                field_2_structs = Value
                field_1_num = Value.Length
            End Set
        End Property
    End Class
#End Region

#Region "Extended Format (XF - E0h)"
    ''' <summary>
    ''' Every border, alignment and fill property keeps its sub-value in an m-prefixed field already
    ''' shifted to its bit position. The setter then rebuilds the whole packed field by ORing all
    ''' sub-values of that field, so the setting order does not matter within a field.
    ''' </summary>
    Public Class ExtendedFormat
        Private Const ID As Short = &HE0
        Private field_1_font_index As Short
        Private field_2_format_index As Short
        Private field_3_cell_options As Short
        Private field_4_alignment_options As Byte
        Private field_4a_rotation_options As Byte 'EXCEL incorrectly drops four bits here, doesn’t allow 180 degree text.
        '0 - Text displayed horizontally
        '1 - Text displayed rotated 90 degrees counterclockwise
        '2 - Text displayed rotated 90 degrees clockwise
        '3..254 - Text displayed rotated
        '255 - Letters of text are displayed stacked vertically, characters are rotated for Asian text only
        Private field_5_indentation_options As Byte
        ''' <summary>
        ''' Setters of the line-style properties OR &amp;H20 into this byte. Setters of the colour
        ''' and fill properties leave it alone.
        ''' </summary>
        Private field_6_used_Attribute As Byte
        ''' <summary>
        ''' Packs left, right, top and bottom line styles, left and right colours, and both diagonal
        ''' flags.
        ''' </summary>
        Private field_7_border_options1 As Integer
        ''' <summary>
        ''' Packs top, bottom and diagonal colours, diagonal style and fill pattern.
        ''' </summary>
        Private field_8_border_options2 As Integer
        ''' <summary>
        ''' Packs pattern foreground (low bits) and background (shifted by 128).
        ''' </summary>
        Private field_9_fill_palette_options As Short

        ''' <summary>
        ''' Unpacked sub-values used only to rebuild the packed fields above. Each one holds its
        ''' value after shifting, not the raw property value.
        ''' </summary>
        Private mHAlign As Byte
        Private mWrapText As Byte
        Private mVAlign As Byte
        Private mLeftLineStyle As Integer
        Private mRightLineStyle As Integer
        Private mTopLineStyle As Integer
        Private mBottomLineStyle As Integer
        Private mLeftColourIndex As Integer
        Private mRightColourIndex As Integer
        Private mDiagTLBR As Integer
        Private mDiagTRBL As Integer
        Private mTopColourIndex As Integer
        Private mBottomColourIndex As Integer
        Private mDiagColourIndex As Integer
        Private mDiagLineStyle As Integer
        Private mFillPattern As Integer
        Private mPatternFore As Short
        Private mPatternBack As Short
        '---------------------------------------
        Public Function Serialize() As Byte()
            ' Layout: 4-byte header, font index at 4, format index at 6, cell options at 8, four
            ' single bytes at 10 to 13, two 4-byte border fields at 14 and 18, and the 2-byte fill
            ' field at 22, which totals 24 bytes.
            Dim retval(23) As Byte 'Da 0 a 23 = 24 byte
            Dim idx As Integer = 0
            CopyMemory(retval, idx, CShort(ID)) 'Byte 0-1
            ' The low byte of length 20 goes in byte 2. Byte 3 stays zero.
            retval(2) = 20  'Byte 2-3, valore fisso 20

            idx = 4
            CopyMemory(retval, idx, field_1_font_index)
            idx = 6
            CopyMemory(retval, idx, field_2_format_index)
            idx = 8
            CopyMemory(retval, idx, field_3_cell_options)
            idx = 10
            ' Offsets 10 to 13 each take one Byte field, so idx advances by 1 here.
            CopyMemory(retval, idx, field_4_alignment_options)
            idx = 11
            CopyMemory(retval, idx, field_4a_rotation_options)
            idx = 12
            CopyMemory(retval, idx, field_5_indentation_options)
            idx = 13
            CopyMemory(retval, idx, field_6_used_Attribute)
            idx = 14
            ' The two Integer border fields take four bytes each, so the last field lands at 22.
            CopyMemory(retval, idx, field_7_border_options1)
            idx = 18
            CopyMemory(retval, idx, field_8_border_options2)
            idx = 22
            CopyMemory(retval, idx, field_9_fill_palette_options)
            Return retval
        End Function
        Public ReadOnly Property SID() As Short 'Read Only
            Get
                Return CShort(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short 'Read Only
            Get
                Return 24 '4 + 20
            End Get
        End Property
        ''' <summary>
        ''' The Integer value is narrowed with CShort, which throws OverflowException outside
        ''' -32768..32767. The same applies to FormatIndex.
        ''' </summary>
        Public Property FontIndex() As Integer
            Get
                Return field_1_font_index
            End Get
            Set(ByVal Value As Integer)
                field_1_font_index = CShort(Value)
            End Set
        End Property
        Public Property FormatIndex() As Integer
            Get
                Return field_2_format_index
            End Get
            Set(ByVal Value As Integer)
                field_2_format_index = CShort(Value)
            End Set
        End Property
        Public Property CellIsLocked() As Boolean
            Get
                ' Tests mask 1 of the cell options. FormulaHidden below tests mask 2, and both
                ' setters pass the same mask to SetBit.
                Return ((field_3_cell_options And 1S) <> 0)
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_3_cell_options, 1, Value)
            End Set
        End Property
        Public Property FormulaHidden() As Boolean
            Get
                Return ((field_3_cell_options And 2S) <> 0)
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_3_cell_options, 2, Value)
            End Set
        End Property
        Public Property StyleType() As Byte
            Get
                If ((field_3_cell_options And 4S) <> 0) Then Return 1
                Return 0
            End Get
            Set(ByVal Value As Byte)
                ' 1 marks a style XF and any other value a cell XF. The getter only ever returns 0
                ' or 1, from bit 2.
                If (Value = 1) Then
                    'It is a StyleType XF
                    field_3_cell_options = field_3_cell_options Or 4S
                    ' Also sets bits 4 to 14 (&H7FF0). Switching back to a cell XF clears only bit
                    ' 2 with &HFFFB, so those bits stay set.
                    field_3_cell_options = field_3_cell_options Or &H7FF0S
                Else
                    'It is a CellType XF
                    field_3_cell_options = field_3_cell_options And &HFFFBS
                End If
            End Set
        End Property
        Public Property HorizontalAlignment() As Byte
            Get
                Return mHAlign
            End Get
            Set(ByVal Value As Byte)
                mHAlign = Value
                ' The alignment byte is rebuilt from the three mirrors. The raw horizontal value
                ' is ORed in unshifted, so any bit it shares with wrap (8) or vertical (16) also
                ' turns those settings on in the written byte.
                field_4_alignment_options = 0
                field_4_alignment_options = field_4_alignment_options Or mHAlign
                field_4_alignment_options = field_4_alignment_options Or mWrapText
                field_4_alignment_options = field_4_alignment_options Or mVAlign
            End Set
        End Property
        Public Property WrapText() As Boolean
            Get
                Return CBool(((mWrapText And CType(8, Byte))) <> 0)
            End Get
            Set(value As Boolean)
                If value Then
                    ' Wrap is bit 3 (value 8) of the alignment byte. The getter reads only that
                    ' bit of the mirror.
                    mWrapText = CType(8, Byte)
                Else
                    mWrapText = CType(0, Byte)
                End If
                field_4_alignment_options = 0
                field_4_alignment_options = field_4_alignment_options Or mHAlign
                field_4_alignment_options = field_4_alignment_options Or mWrapText
                field_4_alignment_options = field_4_alignment_options Or mVAlign
            End Set
        End Property
        Public Property VerticalAlignment() As Byte
            Get
                Return mVAlign
            End Get
            Set(ByVal Value As Byte)
                ' Any non-zero input collapses to 16, so setting 2 and reading back gives 16, not
                ' 2.
                If (Value <> 0) Then
                    mVAlign = 16 'Center
                Else
                    mVAlign = 0 'Top
                End If

                field_4_alignment_options = 0
                field_4_alignment_options = field_4_alignment_options Or mHAlign
                field_4_alignment_options = field_4_alignment_options Or mWrapText
                field_4_alignment_options = field_4_alignment_options Or mVAlign
            End Set
        End Property
        ''' <summary>
        ''' Written as the byte at offset 11. StackText writes the same byte.
        ''' </summary>
        Public Property TextRotationAngle() As Byte
            Get
                Return field_4a_rotation_options
            End Get
            Set(ByVal Value As Byte)
                field_4a_rotation_options = Value
            End Set
        End Property
        Public Property StackText() As Boolean
            Get
                ' True for any non-zero rotation, not only the stacked value &HFF: a
                ' TextRotationAngle of 45 also reads as stacked.
                Return field_4a_rotation_options <> 0
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    field_4a_rotation_options = &HFF
                Else
                    field_4a_rotation_options = 0
                End If
            End Set
        End Property
        ''' <summary>
        ''' Assigning this replaces the whole byte, so the &amp;H20 bit set earlier by line-style
        ''' setters is lost unless it is included in Value.
        ''' </summary>
        Public Property UsedAttribute() As Byte
            Get
                Return field_6_used_Attribute
            End Get
            Set(ByVal Value As Byte)
                field_6_used_Attribute = Value
            End Set
        End Property
        Public Property LeftLineStyle() As Byte
            Get
                Return CByte(mLeftLineStyle)
            End Get
            Set(ByVal Value As Byte)
                ' The left style goes in unshifted, in bits 0 to 3. Values of 16 or more spill
                ' into the right-style bits.
                mLeftLineStyle = Value
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                ' Rebuilding from all eight mirrors keeps the other sub-values intact while this
                ' one changes.
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property LeftLineColour() As Byte
            Get
                Return CByte(mLeftColourIndex \ 65536)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 65536 into bits 16 to 22. A colour of 128 or more reaches bit 23, the
                ' start of the right colour.
                mLeftColourIndex = CInt(Value) * 65536
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property RightLineStyle() As Byte
            Get
                Return CByte(mRightLineStyle \ 16)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 16 into bits 4 to 7. The getter divides by 16 to return the raw
                ' value.
                mRightLineStyle = CInt(Value) * 16
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property RightLineColour() As Byte
            Get
                Return CByte(mRightColourIndex \ 8388608)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 8388608 (2^23) into bit 23 and up. Even 255 fits in Integer
                ' (2,139,095,040).
                mRightColourIndex = CInt(Value) * 8388608
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property TopLineStyle() As Byte
            Get
                Return CByte(mTopLineStyle \ 256)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 256 into bits 8 to 11.
                mTopLineStyle = CInt(Value) * 256
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property TopLineColour() As Byte
            Get
                Return CByte(mTopColourIndex)
            End Get
            Set(ByVal Value As Byte)
                ' The top colour goes unshifted into bits 0 to 6 of the second border field. Like
                ' every colour setter, it does not touch the used-attribute byte.
                mTopColourIndex = CInt(Value)
                field_8_border_options2 = 0
                field_8_border_options2 = field_8_border_options2 Or mTopColourIndex
                field_8_border_options2 = field_8_border_options2 Or mBottomColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagLineStyle
                field_8_border_options2 = field_8_border_options2 Or mFillPattern
            End Set
        End Property
        Public Property BottomLineStyle() As Byte
            Get
                Return CByte(mBottomLineStyle \ 4096)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 4096 into bits 12 to 15, the last nibble before the left colour.
                mBottomLineStyle = CInt(Value) * 4096
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property BottomLineColour() As Byte
            Get
                Return CByte(mBottomColourIndex \ 128)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 128 into bits 7 to 13, directly above the top colour.
                mBottomColourIndex = CInt(Value) * 128
                field_8_border_options2 = 0
                field_8_border_options2 = field_8_border_options2 Or mTopColourIndex
                field_8_border_options2 = field_8_border_options2 Or mBottomColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagLineStyle
                field_8_border_options2 = field_8_border_options2 Or mFillPattern
            End Set
        End Property
        Public Property DiagLineTopLeftToBottonRight() As Byte
            Get
                Return CByte(mDiagTLBR \ 1073741824)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 2^30 into bit 30. Only 0 and 1 fit: 2 * 1073741824 exceeds Integer
                ' and throws OverflowException.
                mDiagTLBR = CInt(Value) * 1073741824
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property DiagLineTopRightToBottonLeft() As Byte
            Get
                Return CByte(CInt(mDiagTRBL) \ CInt(Int32.MinValue))
            End Get
            Set(ByVal Value As Byte)
                ' Multiplying by Int32.MinValue puts a 1 into bit 31 (the result is Int32.MinValue
                ' itself), and the getter divides back to 1. Any value above 1 throws
                ' OverflowException.
                mDiagTRBL = CInt(Value) * CInt(Int32.MinValue)
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                field_7_border_options1 = 0
                field_7_border_options1 = field_7_border_options1 Or mLeftLineStyle
                field_7_border_options1 = field_7_border_options1 Or mRightLineStyle
                field_7_border_options1 = field_7_border_options1 Or mTopLineStyle
                field_7_border_options1 = field_7_border_options1 Or mBottomLineStyle
                field_7_border_options1 = field_7_border_options1 Or mLeftColourIndex
                field_7_border_options1 = field_7_border_options1 Or mRightColourIndex
                field_7_border_options1 = field_7_border_options1 Or mDiagTLBR
                field_7_border_options1 = field_7_border_options1 Or mDiagTRBL
            End Set
        End Property
        Public Property DiagLineStyle() As Byte
            Get
                Return CByte(mDiagLineStyle \ 2097152)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 2^21 into bits 21 and up of the second border field.
                mDiagLineStyle = CInt(Value) * 2097152
                field_6_used_Attribute = CByte(field_6_used_Attribute Or &H20)
                field_8_border_options2 = 0
                field_8_border_options2 = field_8_border_options2 Or mTopColourIndex
                field_8_border_options2 = field_8_border_options2 Or mBottomColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagLineStyle
                field_8_border_options2 = field_8_border_options2 Or mFillPattern
            End Set
        End Property
        Public Property DiagLineColour() As Byte
            Get
                Return CByte(mDiagColourIndex \ 16384)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 16384 into bits 14 to 20, above the bottom colour.
                mDiagColourIndex = CInt(Value) * 16384
                field_8_border_options2 = 0
                field_8_border_options2 = field_8_border_options2 Or mTopColourIndex
                field_8_border_options2 = field_8_border_options2 Or mBottomColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagLineStyle
                field_8_border_options2 = field_8_border_options2 Or mFillPattern
            End Set
        End Property
        Public Property FillPattern() As Byte
            Get
                Return CByte(mFillPattern \ 67108864)
            End Get
            Set(ByVal Value As Byte)
                ' Shifted by 2^26 into bits 26 to 31. Values up to 31 fit (31 * 67108864 =
                ' 2,080,374,784), and 32 or more throws OverflowException.
                mFillPattern = CInt(Value) * 67108864
                field_8_border_options2 = 0
                field_8_border_options2 = field_8_border_options2 Or mTopColourIndex
                field_8_border_options2 = field_8_border_options2 Or mBottomColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagColourIndex
                field_8_border_options2 = field_8_border_options2 Or mDiagLineStyle
                field_8_border_options2 = field_8_border_options2 Or mFillPattern
            End Set
        End Property
        Public Property PatternForeColour() As Byte
            Get
                Return CByte(mPatternFore)
            End Get
            Set(ByVal Value As Byte)
                ' The foreground colour takes the low bits of the fill word unshifted.
                mPatternFore = Value
                field_9_fill_palette_options = 0
                field_9_fill_palette_options = field_9_fill_palette_options Or mPatternFore
                field_9_fill_palette_options = field_9_fill_palette_options Or mPatternBack
            End Set
        End Property
        Public Property PatternBackColour() As Byte
            Get
                Return CByte(mPatternBack)
            End Get
            Set(ByVal Value As Byte)
                ' The background colour is stored already multiplied by 128, so it sits above the
                ' foreground colour. For example, 64 becomes 8192.
                mPatternBack = CType(CInt(Value) * 128, Short)
                field_9_fill_palette_options = 0
                field_9_fill_palette_options = field_9_fill_palette_options Or mPatternFore
                field_9_fill_palette_options = field_9_fill_palette_options Or mPatternBack
            End Set
        End Property
    End Class
#End Region

#Region "Style (STYLE - 293h)"
    ''' <summary>
    ''' Names a cell XF as a style, either as a built-in style number or as a user-defined name.
    ''' </summary>
    Public Class Style
        '- 0 = A user-defined style is being specified, and the actual name is stored in the record.
        Public Enum sStyleType
            sUserDefined = 0
            sBuiltIn = 1
        End Enum
        Public Enum sBuiltInStyles As Integer
            bsNormal = 0
            bsComma = 3
            bsCurrency = 4
            bsPercent = 5
            bsCommaZero = 6
            bsCurrencyZero = 7
        End Enum
        Private Const ID As Short = &H293
        ''' <summary>
        ''' A new instance is built-in unless StyleType is changed before Serialize.
        ''' </summary>
        Private sType As sStyleType = sStyleType.sBuiltIn
        Private field_1_xf_index As Short
        Private field_2_builtin_style As Byte
        Private field_3_name_length As Short
        Private field_4_name As String

        Public Function Serialize() As Byte()
            Dim retval As Byte()
            ' A built-in style is a fixed 8 bytes: header, XF index, style number and a zero byte.
            If sType = sStyleType.sBuiltIn Then
                retval = New Byte(7) {}
            Else
                ' A user-defined style takes 8 bytes plus one per name character. Len of Nothing
                ' is 0, so an unset name gives an 8-byte record.
                retval = New Byte(Len(field_4_name) + 7) {}
            End If
            Dim lenRec As Short
            Dim idx As Integer
            idx = 0
            CopyMemory(retval, idx, CShort(ID))
            ' The length is derived from the array just allocated, so it follows whichever branch
            ' sized the array.
            lenRec = CShort(retval.Length - 4) 'Il -4 significa togli il tipo record (2 byte) e la lunghezza (2 byte)
            idx = 2
            CopyMemory(retval, idx, lenRec)
            idx = 4
            CopyMemory(retval, idx, field_1_xf_index)
            If sType = sStyleType.sBuiltIn Then
                ' Byte 7 is never written and keeps its initial zero.
                retval(6) = field_2_builtin_style
            Else
                ' The 2-byte name length goes at 6 and the name from 8, filling the Len(name)
                ' bytes allocated for it.
                idx = 6 : CopyMemory(retval, idx, field_3_name_length)
                idx = 8 : CopyMemory(retval, idx, field_4_name)
            End If
            Return retval
        End Function

        Public ReadOnly Property SID() As Short
            Get
                Return CShort(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short
            Get
                Return 22 'In questo modo non devo tenere conto anche dei 4 byte del SID e Record Size
            End Get
        End Property
        Public Property StyleType() As sStyleType
            Get
                Return sType
            End Get
            Set(ByVal Value As sStyleType)
                sType = Value
            End Set
        End Property
        Public Property XFIndex() As Short
            Get
                Return field_1_xf_index
            End Get
            Set(ByVal Value As Short)
                ' Each call ORs into this field, so a later call can add bits but never clear
                ' them.
                field_1_xf_index = field_1_xf_index Or Value
            End Set
        End Property
        Public Property BuiltinStyle() As sBuiltInStyles
            Get
                ' Reads back whatever byte was stored, even if it matches no enum member.
                Return CType(field_2_builtin_style, sBuiltInStyles)
            End Get
            Set(ByVal Value As sBuiltInStyles)
                field_2_builtin_style = CByte(Value)
            End Set
        End Property
        Public Property UserStyleName() As String
            Get
                Return field_4_name
            End Get
            Set(ByVal Value As String)
                ' The length is cached here for Serialize. A Nothing value throws at .Length.
                field_3_name_length = CShort(Value.Length)
                field_4_name = Value
            End Set
        End Property
    End Class
#End Region

#Region "Selection (SELECTION - 1Dh)"
    ''<summary>
    ''Describes the position of the cell cursor and the active cell within
    ''the selected cells.
    ''</summary>
    ''<remarks></remarks>
    Public Class Selection
        Private Const ID As Short = &H1D
        ''' <summary>
        ''' Written as the single byte at offset 4. The index constant below fills the 2 bytes at 9.
        ''' </summary>
        Private Const paneID As Short = CShort(3)
        Private Const index As Short = CShort(0)
        Private field_2_active_row As Short
        Private field_3_active_col As Short

        Public Function Serialize() As Byte()
            Dim activeCol As Byte
            ' Layout: header, pane byte at 4, active row at 5, active column at 7, index at 9,
            ' range count 1 at 11, then one range of first row, last row, first column and last
            ' column.
            Dim retval(18) As Byte
            ' CByte throws OverflowException for columns outside 0..255, before anything is
            ' written.
            activeCol = CByte(field_3_active_col)
            Dim idx As Integer = 0

            CopyMemory(retval, idx, ID)
            ' Length 15, so the record fills all 19 bytes.
            retval(2) = 15
            retval(4) = CByte(paneID)
            idx = 5
            CopyMemory(retval, idx, field_2_active_row)
            idx = 7
            CopyMemory(retval, idx, field_3_active_col)
            idx = 9
            CopyMemory(retval, idx, index)
            idx = 11
            ' Declares exactly one range, which the following four writes describe.
            CopyMemory(retval, idx, CShort(1))
            idx = 13
            ' First and last row are both the active row, and first and last column are both the
            ' active column as bytes. The selection is therefore the active cell alone.
            CopyMemory(retval, idx, field_2_active_row)
            idx = 15
            CopyMemory(retval, idx, field_2_active_row)
            idx = 17
            CopyMemory(retval, idx, activeCol)
            idx = 18
            CopyMemory(retval, idx, activeCol)
            Return retval
        End Function
        Public Property Row() As Short
            Get
                Return field_2_active_row
            End Get
            Set(ByVal Value As Short)
                field_2_active_row = Value
            End Set
        End Property
        Public Property Column() As Short
            Get
                Return field_3_active_col
            End Get
            Set(ByVal Value As Short)
                field_3_active_col = Value
            End Set
        End Property
    End Class
#End Region

#Region "Scenario Protection (SCENPROTECT - DDh)"
    Public Class ScenProtect
        Private Const ID As Short = &HDD
        Private field_1_protect As Short

        Public Function Serialize() As Byte()
            Dim retval(5) As Byte
            retval(0) = ID
            retval(2) = 2
            Dim idx As Integer = 4
            CopyMemory(retval, idx, field_1_protect)
            Return retval
        End Function
        Public Property Protect() As Short
            Get
                Return field_1_protect
            End Get
            Set(ByVal Value As Short)
                field_1_protect = Value
            End Set
        End Property
    End Class
#End Region

#Region "Row (ROW - 208h)"
    ''<summary>
    ''Describes the attributes of a single row in a sheet. The maximum number
    ''of the ROW records in each worksheet is 256.  These are actually only
    ''used to efficiently store column widths and default cell attributes for
    ''the column in areas where the cells have been changed.
    ''</summary>
    ''<remarks></remarks>
    Public Class Row
        ''' <summary>
        ''' Factor by which HeightInPoints multiplies its input to get the stored height. The getter
        ''' divides by the literal 15.
        ''' </summary>
        Private Const SCREEN_TwipsPerPixelY As Integer = 15
        Private Const ID As Short = &H208
        Private field_1_row_number As Short = CShort(0)
        Private field_2_first_col As Short = CShort(0)
        ''' <summary>
        ''' Defaults describe one row with columns 0 to 1.
        ''' </summary>
        Private field_3_last_col As Short = CShort(1)
        ''' <summary>
        ''' The default height of 300 reads back as 20 through HeightInPoints.
        ''' </summary>
        Private field_4_height As Short = CShort(300) '300
        Private field_5_not_used As Short = CShort(0)
        Private field_6_not_used As Short = CShort(0)
        Private field_7_option_flags As Byte = CByte(0)
        Private field_8_option_flags As Byte = CByte(0)
        Private field_9_option_flags As Short = CShort(0)

        ''' <summary>
        ''' Flag values are chosen so they can be ORed without overlap: &amp;H20 hidden, &amp;H40
        ''' manual height, &amp;H80 explicit format.
        ''' </summary>
        Private mRowHidden As Byte = CByte(0)
        Private mRowHeightManuallySet As Byte = CByte(0)
        Private mRowExplicitFormat As Byte = CByte(0)
        Private mXFIndex As Short
        Private mSpaceAbove As Short
        Private mSpaceBelow As Short

        Public Function Serialize() As Byte()
            Dim data(19) As Byte

            ' The flags byte is recomputed on every call, so repeated Serialize calls give the
            ' same bytes. A hidden row with set height and an XF index gives &HE0.
            field_7_option_flags = mRowHidden
            field_7_option_flags = field_7_option_flags Or mRowHeightManuallySet
            field_7_option_flags = field_7_option_flags Or mRowExplicitFormat

            'Always put defaultAttr on
            field_8_option_flags = 0

            ' The XF index is only written when the explicit-format flag is on. Index 15 with
            ' AdditionalSpaceAbove gives 15 Or &H1000 = &H100F. An index of &H1000 or more shares
            ' bits with the space flags.
            If (mRowExplicitFormat <> CByte(0)) Then field_9_option_flags = mXFIndex Else field_9_option_flags = 0

            field_9_option_flags = field_9_option_flags Or mSpaceAbove
            field_9_option_flags = field_9_option_flags Or mSpaceBelow

            ' Offset 17 is finally 1, whatever the earlier assignment set.
            field_8_option_flags = 1

            'Modifica-----------------------------------------------
            ' Memorizza ID (byte 0-1), lunghezza successiva (byte 2-3)
            ' e ID row number (byte 4-5)
            Dim idx As Integer = 0
            CopyMemory(data, idx, ID)
            ' Low byte of length 16, since 4 + 16 gives the 20-byte array.
            data(2) = 16  'Il -4 perchè tolgo i primi 4 byte (lunghezza record e ID)
            idx = 4
            CopyMemory(data, idx, field_1_row_number)
            '-------------------------------------------------------

            idx = 6 : CopyMemory(data, idx, field_2_first_col)
            ' First column, last column, height and two unused Shorts follow at 6 to 14, then the
            ' two flag bytes at 16 and 17 and the Short at 18.
            idx = 8 : CopyMemory(data, idx, field_3_last_col)
            idx = 10 : CopyMemory(data, idx, field_4_height)
            idx = 12 : CopyMemory(data, idx, field_5_not_used)
            idx = 14 : CopyMemory(data, idx, field_6_not_used)
            idx = 16 : CopyMemory(data, idx, field_7_option_flags)
            idx = 17 : CopyMemory(data, idx, field_8_option_flags)
            idx = 18 : CopyMemory(data, idx, field_9_option_flags)
            Return data
        End Function
        Public ReadOnly Property SID() As Short 'Read Only
            Get
                Return CShort(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short 'Read Only
            Get
                Return 20 '4 + 16
            End Get
        End Property
        Public Property RowNumber() As Integer
            Get
                Return field_1_row_number
            End Get
            Set(ByVal Value As Integer)
                ' CShort throws OverflowException for row numbers outside -32768..32767.
                field_1_row_number = CShort(Value)
            End Set
        End Property
        Public Property FirstColumnNumber() As Short
            Get
                Return field_2_first_col
            End Get
            Set(ByVal Value As Short)
                ' Column numbers are limited to 0..255. Anything else raises an exception and
                ' keeps the previous value.
                If (Value < 0) OrElse (Value > 255) Then
                    Throw New System.Exception("Numero di colonna non valido")
                End If
                field_2_first_col = Value
            End Set
        End Property
        Public Property LastColumnNumber() As Short
            Get
                Return field_3_last_col
            End Get
            Set(ByVal Value As Short)
                If (Value < 0) OrElse (Value > 255) Then
                    Throw New System.Exception("Numero di colonna non valido")
                End If
                field_3_last_col = Value
            End Set
        End Property
        Public Property Hidden() As Boolean
            Get
                Return ((mRowHidden And CByte(&H20)) <> 0)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    mRowHidden = CByte(&H20)
                Else
                    mRowHidden = CByte(0)
                End If
            End Set
        End Property
        Public Property HeightInPoints() As Short
            Get
                ' Uses floating division, so CShort rounds (halves to even) instead of truncating:
                ' a stored 310 gives 20.67 and reads as 21.
                Return CShort(field_4_height / 15)
            End Get
            Set(ByVal Value As Short)
                ' The multiplication happens before the range check. Above 2184 (2185 * 15 =
                ' 32775), CShort throws OverflowException instead of the range exception, so the
                ' upper limit &H2000 is never reached.
                Dim valueLocZZZ As Short = CShort(Value * SCREEN_TwipsPerPixelY)
                If (Value < 1) OrElse (Value > &H2000S) Then
                    Throw New System.Exception("Altezza riga non valida")
                End If

                field_4_height = valueLocZZZ
                ' Any successful set marks the height as explicitly set. Nothing in this class
                ' clears that flag again.
                mRowHeightManuallySet = &H40
            End Set
        End Property
        Public Property ExtendedFormatIndex() As Short
            Get
                Return mXFIndex
            End Get
            Set(ByVal Value As Short)
                mXFIndex = Value
                ' Only positive indices enable the flag. A zero or negative index is stored but
                ' left out of the serialized flags word.
                If (Value > CShort(0)) Then
                    mRowExplicitFormat = &H80
                Else
                    mRowExplicitFormat = CByte(0)
                End If
            End Set
        End Property
        Public Property AdditionalSpaceAbove() As Boolean
            Get
                ' Each property stores its own fixed bit, &H1000 above and &H2000 below, which
                ' Serialize ORs into the last flags word.
                Return (mSpaceAbove = &H1000S)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    mSpaceAbove = &H1000S
                Else
                    mSpaceAbove = CShort(0)
                End If
            End Set
        End Property
        Public Property AdditionalSpaceBelow() As Boolean
            Get
                Return (mSpaceBelow = &H2000S)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    mSpaceBelow = &H2000S
                Else
                    mSpaceBelow = CShort(0)
                End If
            End Set
        End Property
    End Class
#End Region

#Region "RK (BIFF8) (RK - 27Eh)"
    ''' <summary>
    ''' A number cell with row, column, XF index and a 4-byte encoded value.
    ''' </summary>
    Public Class RK
        Private Const ID As Short = &H27E
        'This is same is NUMBER except that the value is compressed (but less precision)

        Private field_1_row As Short
        Private field_2_col As Short
        Private field_3_xf As Short
        Private field_4_RK As Integer 'stored as value * 4

        Public Function Serialize() As Byte()
            ' Layout: header, row at 4, column at 6, XF at 8, and the encoded value as 4 bytes at
            ' 10, for 14 bytes in total.
            Dim retval(13) As Byte
            Dim idx As Integer = 0

            'Memorizza ID (byte 0-1), lunghezza successiva (byte 2-3)
            CopyMemory(retval, idx, CShort(ID)) 'Byte 0-1
            retval(2) = 10  '3*2 + 4
            idx = 4
            CopyMemory(retval, idx, field_1_row)
            idx = 6
            CopyMemory(retval, idx, field_2_col)
            idx = 8
            CopyMemory(retval, idx, field_3_xf)
            idx = 10
            CopyMemory(retval, idx, field_4_RK)
            Return retval
        End Function
        Public Property Row() As Short
            Get
                Return field_1_row
            End Get
            Set(ByVal Value As Short)
                field_1_row = Value
            End Set
        End Property
        Public Property Column() As Short
            Get
                Return field_2_col
            End Get
            Set(ByVal Value As Short)
                field_2_col = Value
            End Set
        End Property
        Public Property CellStyle() As Short
            Get
                Return field_3_xf
            End Get
            Set(ByVal Value As Short)
                field_3_xf = Value
            End Set
        End Property
        Public Property Value() As Integer
            Get
                ' Integer division by 4 drops the two low flag bits: 30 reads back as 7.
                Return field_4_RK \ 4
            End Get
            Set(ByVal dval As Integer)
                ' The integer is shifted left two bits and bit 1 is set, leaving bit 0 clear: 7
                ' becomes 28 Or 2 = 30. Multiplying by 4 throws OverflowException outside
                ' -536870912..536870911.
                field_4_RK = dval
                field_4_RK = field_4_RK * 4
                field_4_RK = field_4_RK Or 2
            End Set
        End Property
    End Class
#End Region

End Class
