' Turns workbook and worksheet settings into the byte records of a BIFF8 stream, with one nested
' class for each kind of record. Each class keeps its values in private fields set through
' properties. Its Serialize method lays them into a new byte array: the record ID in the first two
' bytes, the body length in the next two, and the body from offset 4. Most records have a fixed
' size, but the sheet name, string table, offset list or header and footer text make some bodies
' grow, and Serialize sizes the array from that content on each call. A few Serialize methods
' return two consecutive records in one array, and the Helper part adds worksheet access and
' area-reference text.
Partial Public Class ExcelBIFF8Writer
    Partial Public Class Helper
        ''' <summary>
        ''' Builds a three-dimensional area reference from two sheet names and two corners. For
        ''' example, sheets named S1 and S3 give "S1:S3!" followed by the converted start column,
        ''' rowFrom, a colon, the converted end column and rowTo. Rows go in as given, with no
        ''' offset. Names are not quoted, and the range form is written even when both sheets are
        ''' the same object. A Nothing sheet fails when its Name is read.
        ''' </summary>
        Public Function ConvertColRowToAreaRef( _
            ByVal columnFrom As Integer, ByVal rowFrom As Integer, _
                ByVal columnTo As Integer, ByVal rowTo As Integer, _
                ByVal sheetFrom As ExcelWorkSheet, ByVal sheetTo As ExcelWorkSheet) As String
            Dim arearef As String = sheetFrom.Name
            arearef &= ":" & sheetTo.Name
            arearef &= "!"
            arearef &= ConvertColNumToString(columnFrom) & CStr(rowFrom) & ":" & ConvertColNumToString(columnTo) & CStr(rowTo)
            Return arearef
        End Function
        ''' <summary>
        ''' Exposes the writer's m_workSheets field without a setter, so callers can reach the
        ''' sheets but cannot assign a different collection to the field.
        ''' </summary>
        Public ReadOnly Property WorkSheets() As ExcelBIFF8Writer.WorkSheets
            Get
                Return m_workSheets
            End Get
        End Property
    End Class
    ''' <summary>
    ''' BOUNDSHEET record: 12 bytes of header and fixed fields, then the sheet name, with the buffer
    ''' allowing one byte per name character.
    ''' </summary>
    Public Class BoundSheet
        ' BOUNDSHEET - Defines a worksheet
        Private Const ID As Int16 = &H85
        ''' <summary>
        ''' Written as a 4-byte value at offset 4. Serialize does not compute it, so it stays 0
        ''' unless StreamPosition is set first.
        ''' </summary>
        Private field_1_stream_Position As Int32
        Private field_2_visibility As Int16
        Private Const field_3_sheet_type As Byte = 0
        Private field_4_sheet_name As String
        ''' <summary>
        ''' Set only inside Serialize, so RecordSize reads 0 until the first Serialize call and
        ''' afterwards reflects the name length at that call.
        ''' </summary>
        Private recLen As Integer

        Public Function Serialize() As Byte()
            ' For the name "Data" (4 characters), recLen is 16: 4 header bytes, 4 for the
            ' position, 2 for visibility, 2 for the count byte and the byte after it, then 4 name
            ' bytes. A Nothing name fails here.
            recLen = 12 + field_4_sheet_name.Length
            Dim retval(0 To recLen - 1) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            ' Only the low length byte is written, and byte 3 stays zero. If recLen - 4 is above
            ' 255 (a name longer than 247 characters), CByte throws an OverflowException.
            retval(2) = CByte(recLen - 4)
            offset = 4
            CopyMemory(retval, offset, field_1_stream_Position)
            offset = 8
            CopyMemory(retval, offset, field_2_visibility)
            ' Character count of the name. Byte 11 next to it is left at zero, and the name text
            ' starts at offset 12.
            retval(10) = CByte(field_4_sheet_name.Length)
            retval(11) = CByte(0)
            offset = 12
            CopyMemory(retval, offset, field_4_sheet_name)

            Return retval
        End Function

        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return recLen
            End Get
        End Property
        Public Property Name() As String
            Get
                Return field_4_sheet_name
            End Get
            Set(ByVal Value As String)
                field_4_sheet_name = Value
            End Set
        End Property
        ''' <summary>
        ''' Visible is stored as 0 and hidden as 1 in the 2-byte field at offset 8. The getter
        ''' treats any nonzero value as hidden.
        ''' </summary>
        Public Property Visible() As Boolean
            Get
                Return (field_2_visibility = 0)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    field_2_visibility = 0
                Else
                    field_2_visibility = 1
                End If
            End Set
        End Property
        Public Property StreamPosition() As Integer
            Get
                Return field_1_stream_Position
            End Get
            Set(ByVal Value As Integer)
                field_1_stream_Position = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' BOF record: a fixed 20-byte record whose only settable value is the substream type; the
    ''' other body values are constants.
    ''' </summary>
    Public Class BOF
        ' BOF - Beginning of File
        Private Const ID As Int16 = &H809
        Private Const field_1_version As Int16 = &H600S
        ''' <summary>
        ''' Starts as bofWorkbook, so a worksheet BOF needs DataType set to bofWorkSheet before
        ''' Serialize.
        ''' </summary>
        Private field_2_type As eBOFTypes = eBOFTypes.bofWorkbook
        Private Const field_3_build As Int16 = &H27F3S
        Private Const field_4_year As Int16 = &H7CDS
        Private Const field_5_history As Int32 = &H40C9S
        Private Const field_6_rversion As Int32 = &H106S

        ' The subtypes of the BOF record
        Enum eBOFTypes
            bofWorkbook = &H5S
            bofWorkSheet = &H10S
        End Enum

        Public Function Serialize() As Byte()
            Dim retval(0 To 19) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            ' Body length 16, which with the 4 header bytes gives the 20 that RecordSize reports.
            retval(2) = CByte(16)
            offset = 4
            CopyMemory(retval, offset, field_1_version)
            offset = 6
            CopyMemory(retval, offset, CInt(field_2_type))
            offset = 8
            CopyMemory(retval, offset, field_3_build)
            offset = 10
            CopyMemory(retval, offset, field_4_year)
            offset = 12
            CopyMemory(retval, offset, field_5_history)
            offset = 16
            CopyMemory(retval, offset, field_6_rversion)
            Return retval
        End Function

        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        ''' <summary>
        ''' Write-only: the type can be changed but not read back, and only Serialize reads the
        ''' field.
        ''' </summary>
        Public WriteOnly Property DataType() As eBOFTypes
            Set(ByVal Value As eBOFTypes)
                field_2_type = Value
            End Set
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 20
            End Get
        End Property
    End Class
    ''' <summary>
    ''' 6-byte record with ID &amp;HE1 and a 2-byte body holding the code page. The value starts at
    ''' &amp;H4B0 and can be changed through CodePage.
    ''' </summary>
    Public Class InterfaceHdr
        Private Const ID As Int16 = &HE1
        Private field_2_codepage As Int16 = &H4B0S

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(2)
            offset = 4
            CopyMemory(retval, offset, field_2_codepage)
            Return retval
        End Function

        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public Property CodePage() As Int16
            Get
                Return field_2_codepage
            End Get
            Set(ByVal Value As Int16)
                field_2_codepage = Value
            End Set
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 6
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Header-only record of 4 bytes: ID &amp;HE2 followed by a zero length, with no body.
    ''' </summary>
    Public Class InterfaceEnd
        Private Const ID As Int16 = &HE2

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            Dim retval(0 To 3) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(0)
            Return retval
        End Function
        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 4
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Same 4-byte header-only layout as InterfaceEnd, with ID &amp;H1C0. Byte 2 is set to zero
    ''' explicitly, though the new array already holds zero there.
    ''' </summary>
    Public Class Excel9File
        Private Const ID As Int16 = &H1C0S

        Public Sub New()
        End Sub
        Public Function Serialize() As Byte()
            Dim retval(0 To 3) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(0)
            Return retval
        End Function
        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 4
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Fixed 116-byte record with ID &amp;H5C: the 4 header bytes plus a 112-byte body holding the
    ''' user name from offset 4, with the rest left as zero bytes.
    ''' </summary>
    Public Class WriteAccess
        Private Const ID As Int16 = &H5CS
        ''' <summary>
        ''' Starts empty and never becomes Nothing, because the setter ignores Nothing.
        ''' </summary>
        Private _userName As String = ""

        Public Function Serialize() As Byte()
            ' The size does not depend on the name: it is 4 header bytes plus 112 body bytes
            ' whatever the name length.
            Dim retval(0 To 115) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            ' Only the low length byte is set. 112 fits in it, and byte 3 stays zero.
            retval(2) = CByte(112)
            offset = 4
            CopyMemory(retval, offset, _userName)
            Return retval
        End Function
        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public Property UserName() As String
            Get
                Return _userName
            End Get
            Set(ByVal Value As String)
                ' Assigning Nothing leaves the previous name in place rather than clearing it.
                If Value IsNot Nothing Then
                    ' Names are capped at 110 characters. A 120-character value keeps its first
                    ' 110, and a value of exactly 110 takes the Substring branch with the same
                    ' result.
                    If Value.Length < 110 Then
                        _userName = Value
                    Else
                        _userName = Value.Substring(0, 110)
                    End If
                End If
            End Set
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 116
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Same 6-byte layout as InterfaceHdr but with ID &amp;H42. Both classes default to the code
    ''' page value &amp;H4B0 and are set independently of each other.
    ''' </summary>
    Public Class DefaultCodePage
        Private Const ID As Int16 = &H42
        Private field_2_codepage As Int16 = &H4B0S

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(2)
            offset = 4
            CopyMemory(retval, offset, field_2_codepage)
            Return retval
        End Function
        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public Property CodePage() As Int16
            Get
                Return field_2_codepage
            End Get
            Set(ByVal Value As Int16)
                field_2_codepage = Value
            End Set
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 6
            End Get
        End Property
    End Class
    ''' <summary>
    ''' 6-byte record with ID &amp;H161 and a 2-byte flag body that is 0 by default.
    ''' </summary>
    Public Class DoubleStreamFile
        Private Const ID As Int16 = &H161S
        Private field_DSF As Int16 = 0

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(2)
            offset = 4
            CopyMemory(retval, offset, field_DSF)
            Return retval
        End Function
        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        ''' <summary>
        ''' True stores 1 and False stores 0; the getter treats any nonzero value as True.
        ''' </summary>
        Public Property DoubleStream() As Boolean
            Get
                Return (field_DSF <> 0)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    field_DSF = 1
                Else
                    field_DSF = 0
                End If
            End Set
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 6
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Emits two complete records in one 12-byte array and keeps no settable state. Unlike most
    ''' classes here it has no SID or RecordSize, so a caller cannot get its size from this class.
    ''' </summary>
    Public Class CalcMode
        Private Const ID As Int16 = &HDS

        ''' <summary>
        ''' Bytes are set directly rather than through CopyMemory. Each ID, length and value here
        ''' fits in its low byte, so the high bytes stay zero from the new array. The first record
        ''' takes bytes 0 to 5: ID 13 (the value of the ID constant), length 2, value 1.
        ''' </summary>
        Public Function Serialize() As Byte()
            Dim retval(0 To 11) As Byte
            retval(0) = 13
            retval(2) = 2
            retval(4) = 1
            ' The second record starts at byte 6 and runs to byte 11: ID &HC, length 2, value
            ' &H64.
            retval(6) = &HCS
            retval(8) = 2
            retval(10) = &H64S
            Return retval
        End Function
    End Class
    ''' <summary>
    ''' Header-only 4-byte record with ID 10 and a zero length. SID and RecordSize are Short here,
    ''' as in Dimensions and Window2, where most other classes use Integer.
    ''' </summary>
    Public Class EOF
        Private Const ID As Int16 = &HAS

        Public Function Serialize() As Byte()
            Dim retval(0 To 3) As Byte
            ' Only byte 0 gets the ID 10; bytes 1 to 3, including the length, stay zero.
            retval(0) = 10
            Return retval
        End Function
        Public ReadOnly Property SID() As Short
            Get
                Return ID
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short
            Get
                Return 4
            End Get
        End Property
    End Class
    ''' <summary>
    ''' 18-byte record with ID &amp;H200 holding a row and column range. First and last rows are
    ''' 4-byte values at offsets 4 and 8; first and last columns are 2-byte values at 12 and 14. All
    ''' four start at 0 and are written exactly as set, with no check on their order.
    ''' </summary>
    Public Class Dimensions
        Private Const ID As Int16 = &H200S
        Private field_1_first_row As Int32
        Private field_2_last_row As Int32
        Private field_3_first_col As Int16
        Private field_4_last_col As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 17) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            ' Body length 14: two 4-byte rows plus two 2-byte columns.
            retval(2) = CByte(14)
            offset = 4
            CopyMemory(retval, offset, field_1_first_row)
            offset = 8
            CopyMemory(retval, offset, field_2_last_row)
            offset = 12
            CopyMemory(retval, offset, field_3_first_col)
            offset = 14
            CopyMemory(retval, offset, field_4_last_col)
            Return retval
        End Function

        Public ReadOnly Property SID() As Short
            Get
                Return ID
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Short
            Get
                Return 18
            End Get
        End Property

        Public Property FirstRow() As Integer
            Get
                Return field_1_first_row
            End Get
            Set(ByVal Value As Integer)
                field_1_first_row = Value
            End Set
        End Property

        Public Property LastRow() As Integer
            Get
                Return field_2_last_row
            End Get
            Set(ByVal Value As Integer)
                field_2_last_row = Value
            End Set
        End Property

        Public Property FirstColumn() As Short
            Get
                Return field_3_first_col
            End Get
            Set(ByVal Value As Short)
                field_3_first_col = Value
            End Set
        End Property

        Public Property LastColumn() As Short
            Get
                Return field_4_last_col
            End Get
            Set(ByVal Value As Short)
                field_4_last_col = Value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' 38-byte record with ID &amp;HA1. Eight 2-byte values sit at offsets 4 to 18, two 8-byte
    ''' Double margins at 20 and 28, and a 2-byte copy count at 36. Every field defaults to 0 and is
    ''' written exactly as set.
    ''' </summary>
    Public Class Setup
        Private Const ID As Int16 = &HA1S
        Private field_1_page_size As Int16
        Private field_2_scale_factor As Int16
        Private field_3_start_page As Int16
        Private field_4_fit_wide As Int16
        Private field_5_fit_high As Int16
        Private field_6_options As Int16
        Private field_7_horiz_dpi As Int16
        Private field_8_vert_dpi As Int16
        Private field_9_header_margin As Double
        Private field_10_footer_margin As Double
        Private field_11_copies As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 37) As Byte
            Dim offset As Integer

            ' 161 is &HA1, the ID written straight into the low byte. Body length 34 = 8 × 2 + 2 ×
            ' 8 + 2.
            retval(0) = 161
            retval(2) = 34
            offset = 4
            CopyMemory(retval, offset, field_1_page_size)
            offset = 6
            CopyMemory(retval, offset, field_2_scale_factor)
            offset = 8
            CopyMemory(retval, offset, field_3_start_page)
            offset = 10
            CopyMemory(retval, offset, field_4_fit_wide)
            offset = 12
            CopyMemory(retval, offset, field_5_fit_high)
            offset = 14
            CopyMemory(retval, offset, field_6_options)
            offset = 16
            CopyMemory(retval, offset, field_7_horiz_dpi)
            offset = 18
            CopyMemory(retval, offset, field_8_vert_dpi)
            offset = 20
            ' Each Double margin takes 8 bytes, hence the jumps from 20 to 28 and then to 36.
            CopyMemory(retval, offset, field_9_header_margin)
            offset = 28
            CopyMemory(retval, offset, field_10_footer_margin)
            offset = 36
            CopyMemory(retval, offset, field_11_copies)
            Return retval
        End Function

        Public Property PaperSize() As Int16
            Get
                Return field_1_page_size
            End Get
            Set(ByVal Value As Int16)
                field_1_page_size = Value
            End Set
        End Property

        Public Property ScaleFactor() As Int16
            Get
                Return field_2_scale_factor
            End Get
            Set(ByVal Value As Int16)
                field_2_scale_factor = Value
            End Set
        End Property

        Public Property StartPage() As Int16
            Get
                Return field_3_start_page
            End Get
            Set(ByVal Value As Int16)
                field_3_start_page = Value
            End Set
        End Property

        Public Property FitPagesWide() As Int16
            Get
                Return field_4_fit_wide
            End Get
            Set(ByVal Value As Int16)
                field_4_fit_wide = Value
            End Set
        End Property

        Public Property FitPagesHigh() As Int16
            Get
                Return field_5_fit_high
            End Get
            Set(ByVal Value As Int16)
                field_5_fit_high = Value
            End Set
        End Property

        Public Property OptionFlags() As Int16
            Get
                Return field_6_options
            End Get
            Set(ByVal Value As Int16)
                field_6_options = Value
            End Set
        End Property

        Public Property HorizontalDpi() As Int16
            Get
                Return field_7_horiz_dpi
            End Get
            Set(ByVal Value As Int16)
                field_7_horiz_dpi = Value
            End Set
        End Property

        Public Property VerticalDpi() As Int16
            Get
                Return field_8_vert_dpi
            End Get
            Set(ByVal Value As Int16)
                field_8_vert_dpi = Value
            End Set
        End Property

        Public Property HeaderMargin() As Double
            Get
                Return field_9_header_margin
            End Get
            Set(ByVal Value As Double)
                field_9_header_margin = Value
            End Set
        End Property

        Public Property FooterMargin() As Double
            Get
                Return field_10_footer_margin
            End Get
            Set(ByVal Value As Double)
                field_10_footer_margin = Value
            End Set
        End Property

        Public Property Copies() As Int16
            Get
                Return field_11_copies
            End Get
            Set(ByVal Value As Int16)
                field_11_copies = Value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' 6-byte record with ID &amp;H81 and a 2-byte options word, which is 0 unless Options is set.
    ''' </summary>
    Public Class WSBool
        Private Const ID As Int16 = &H81S
        Private field_1_options As Int16 = 0

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer

            ' 129 is the ID &H81, written directly into the low byte.
            retval(0) = 129
            retval(2) = CByte(2)
            offset = 4
            CopyMemory(retval, offset, field_1_options)
            Return retval
        End Function

        Public Property Options() As Int16
            Get
                Return field_1_options
            End Get
            Set(ByVal Value As Int16)
                field_1_options = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' TMargin, BMargin, LMargin and RMargin share one layout: 12 bytes, with the ID in byte 0,
    ''' body length 8 in byte 2 and the Double value at offset 4. They differ only in ID: 40 here,
    ''' and 41, 38 and 39 in the other three.
    ''' </summary>
    Public Class TMargin
        Private Const ID As Int16 = 40
        Private field_1_value As Double 'size is 8 bytes (IEEE 64bit)

        Public Function Serialize() As Byte()
            Dim retval(0 To 11) As Byte
            ' offset starts at 4 here because the header bytes are set directly, not through
            ' CopyMemory.
            Dim offset As Integer = 4
            retval(0) = 40
            retval(2) = 8
            CopyMemory(retval, offset, field_1_value)
            Return retval
        End Function

        Public Property Value() As Double
            Get
                Return field_1_value
            End Get
            Set(ByVal Value As Double)
                field_1_value = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Same 12-byte layout as TMargin, with ID 41 in byte 0.
    ''' </summary>
    Public Class BMargin
        Private Const ID As Int16 = 41
        Private field_1_value As Double

        Public Function Serialize() As Byte()
            Dim retval(0 To 11) As Byte
            Dim offset As Integer = 4
            retval(0) = 41
            retval(2) = 8
            CopyMemory(retval, offset, field_1_value)
            Return retval
        End Function

        Public Property Value() As Double
            Get
                Return field_1_value
            End Get
            Set(ByVal Value As Double)
                field_1_value = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Same 12-byte layout as TMargin, with ID 38 in byte 0.
    ''' </summary>
    Public Class LMargin
        Private Const ID As Int16 = 38
        Private field_1_value As Double

        Public Function Serialize() As Byte()
            Dim retval(0 To 11) As Byte
            Dim offset As Integer = 4
            retval(0) = 38
            retval(2) = 8
            CopyMemory(retval, offset, field_1_value)
            Return retval
        End Function

        Public Property Value() As Double
            Get
                Return field_1_value
            End Get
            Set(ByVal Value As Double)
                field_1_value = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Same 12-byte layout as TMargin, with ID 39 in byte 0.
    ''' </summary>
    Public Class RMargin
        Private Const ID As Int16 = 39
        Private field_1_value As Double

        Public Function Serialize() As Byte()
            Dim retval(0 To 11) As Byte
            Dim offset As Integer = 4
            retval(0) = 39
            retval(2) = 8
            CopyMemory(retval, offset, field_1_value)
            Return retval
        End Function

        Public Property Value() As Double
            Get
                Return field_1_value
            End Get
            Set(ByVal Value As Double)
                field_1_value = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' 6-byte record with ID &amp;H83. The 2-byte value at offset 4 comes from Options and is 0 by
    ''' default.
    ''' </summary>
    Public Class HCenter
        Private Const ID As Int16 = &H83S
        Private field_1_align As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer = 4
            retval(0) = &H83S
            retval(2) = 2
            CopyMemory(retval, offset, field_1_align)
            Return retval
        End Function

        Public Property Options() As Int16
            Get
                Return field_1_align
            End Get
            Set(ByVal Value As Int16)
                field_1_align = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Same layout as HCenter with ID &amp;H84, written as 132 in byte 0.
    ''' </summary>
    Public Class VCenter
        Private Const ID As Int16 = &H84S
        Private field_1_align As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer = 4
            retval(0) = 132
            retval(2) = 2
            CopyMemory(retval, offset, field_1_align)
            Return retval
        End Function

        Public Property Options() As Int16
            Get
                Return field_1_align
            End Get
            Set(ByVal Value As Int16)
                field_1_align = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Serialize returns 12 bytes: this record (ID 43, with a 2-byte value from Options) followed
    ''' by a second, fixed record.
    ''' </summary>
    Public Class PrintGridLines
        Private Const ID As Int16 = 43
        Private field_1_print As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 11) As Byte
            Dim offset As Integer = 4
            retval(0) = 43
            retval(2) = 2
            CopyMemory(retval, offset, field_1_print)
            ' The second record sits at byte 6: ID 130, length 2, value 1. It is the same whatever
            ' Options holds.
            retval(6) = 130
            retval(8) = 2
            retval(10) = 1
            Return retval
        End Function

        Public Property Options() As Int16
            Get
                Return field_1_print
            End Get
            Set(ByVal Value As Int16)
                field_1_print = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' 6-byte record with ID 42 and a 2-byte value from Options, 0 by default.
    ''' </summary>
    Public Class PrintSheetHeaders
        Private Const ID As Int16 = 42
        Private field_1_print As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer = 4
            retval(0) = 42
            retval(2) = 2
            CopyMemory(retval, offset, field_1_print)
            Return retval
        End Function

        Public Property Options() As Int16
            Get
                Return field_1_print
            End Get
            Set(ByVal Value As Int16)
                field_1_print = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' 6-byte record with ID 19 holding a single 2-byte value.
    ''' </summary>
    Public Class Password
        Private Const ID As Int16 = 19
        Private field_1_password As Int16

        Public Function Serialize() As Byte()
            Dim retval(0 To 5) As Byte
            Dim offset As Integer = 4
            retval(0) = 19
            retval(2) = 2
            CopyMemory(retval, offset, field_1_password)
            Return retval
        End Function

        ''' <summary>
        ''' Stored and written exactly as given. Nothing here derives it from password text, so the
        ''' caller supplies the finished 16-bit value.
        ''' </summary>
        Public Property Hash() As Int16
            Get
                Return field_1_password
            End Get
            Set(ByVal Value As Int16)
                field_1_password = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Variable-length record with ID &amp;H20B: 20 fixed bytes followed by one 4-byte offset per
    ''' row block. With three offsets the array is 32 bytes, the length at offset 2 is 28, and the
    ''' offsets go to 20, 24 and 28.
    ''' </summary>
    Public Class Index
        Private Const ID As Int16 = &H20BS
        ''' <summary>
        ''' Has no property, so it is always written as 0 at offset 4.
        ''' </summary>
        Private field_1_notUsed As Int32
        Private field_2_firstRowUsed As Int32
        Private field_3_LastRowUsedPlus1 As Int32
        Private field_4_DefColOffset As Int32
        ''' <summary>
        ''' Kept equal to the length of m_RowBlockOffsets by the DBCellOffsets setter, the only
        ''' place either field is assigned.
        ''' </summary>
        Private m_NumberOfRowBlocks As Int32
        Private m_RowBlockOffsets() As Int32

        Public Function Serialize() As Byte()
            Dim RecLen As Integer
            ' The size grows with the block count. With no offsets set, the record is 20 bytes
            ' with length 16.
            RecLen = 20 + (4 * m_NumberOfRowBlocks)
            Dim retval(0 To RecLen - 1) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            offset = 2
            ' Unlike the fixed records, the length is written as a full 2-byte value, so bodies
            ' past 255 bytes keep their high byte.
            CopyMemory(retval, offset, CType(RecLen - 4, Int16))
            offset = 4
            CopyMemory(retval, offset, field_1_notUsed)
            offset = 8
            CopyMemory(retval, offset, field_2_firstRowUsed)
            offset = 12
            CopyMemory(retval, offset, field_3_LastRowUsedPlus1)
            offset = 16
            CopyMemory(retval, offset, field_4_DefColOffset)

            offset = 20
            ' With no blocks the loop is skipped, so m_RowBlockOffsets is not read and may still
            ' be Nothing.
            If m_NumberOfRowBlocks > 0 Then
                For i As Integer = 0 To m_NumberOfRowBlocks - 1
                    CopyMemory(retval, offset, m_RowBlockOffsets(i))
                    offset += 4
                Next
            End If
            Return retval
        End Function
        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 20 + (4 * m_NumberOfRowBlocks)
            End Get
        End Property
        Public Property FirstRowIndex() As Int32
            Get
                Return field_2_firstRowUsed
            End Get
            Set(ByVal Value As Int32)
                field_2_firstRowUsed = Value
            End Set
        End Property
        ''' <summary>
        ''' Backed by field_3_LastRowUsedPlus1 and written unchanged at offset 12; no adjustment by
        ''' one happens here.
        ''' </summary>
        Public Property LastRowIndex() As Int32
            Get
                Return field_3_LastRowUsedPlus1
            End Get
            Set(ByVal Value As Int32)
                field_3_LastRowUsedPlus1 = Value
            End Set
        End Property
        Public Property DefColumnRecordOffset() As Int32
            Get
                Return field_4_DefColOffset
            End Get
            Set(ByVal Value As Int32)
                field_4_DefColOffset = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting the array also sets the block count, so size and content stay in step. Assigning
        ''' Nothing fails at Value.Length. The setter keeps the same array, so later changes to its
        ''' elements show up in the next Serialize.
        ''' </summary>
        Public Property DBCellOffsets() As Int32()
            Get
                Return m_RowBlockOffsets
            End Get
            Set(ByVal Value As Int32())
                m_NumberOfRowBlocks = Value.Length
                m_RowBlockOffsets = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' String table with ID &amp;HFC: 4 header bytes and two 4-byte counts, followed by the strings
    ''' as measured by CalculateStringsArrayLength and written by CopyUnicodeStrings.
    ''' </summary>
    Public Class SST
        Private Const ID As Int16 = &HFC
        Private field_1_total_strings As Integer
        Private field_2_string_number As Integer
        Private mStrings() As String

        Public Function Serialize() As Byte()
            ' 12 covers the header and both counts; with no strings set, the record is just these
            ' 12 bytes.
            Dim RecLen As Integer = 12
            If field_2_string_number > 0 Then
                ' The string bytes are measured across the whole array. CopyUnicodeStrings below
                ' must write no more than this, or it would run past the buffer.
                RecLen += CalculateStringsArrayLength(mStrings, mStrings.Length)
            End If

            Dim retval(0 To RecLen - 1) As Byte
            Dim offset As Integer
            CopyMemory(retval, offset, ID)
            offset = 2
            CopyMemory(retval, offset, RecLen - 4)
            offset = 4
            CopyMemory(retval, offset, field_1_total_strings)
            offset = 8
            CopyMemory(retval, offset, field_2_string_number)

            ' Checked again so that an empty or unset table never reads mStrings.
            If field_2_string_number > 0 Then
                offset = 12
                ' Copies from index 0 through field_2_string_number - 1, starting at byte 12. The
                ' setter keeps that count equal to the array length, so the range spans the whole
                ' array.
                CopyUnicodeStrings(mStrings, 0, field_2_string_number - 1, retval, offset)
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Both counts take the array length, so they are always equal here. Assigning Nothing
        ''' fails at value.Length.
        ''' </summary>
        Public Property SharedStrings() As String()
            Get
                Return mStrings
            End Get
            Set(ByVal value As String())
                field_1_total_strings = value.Length
                field_2_string_number = value.Length
                mStrings = value
            End Set
        End Property

        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' 22-byte record with ID 61 and nine 2-byte values. The defaults are width &amp;H3C00, height
    ''' &amp;H2D00, both positions and tabs 0, one selected tab and a tab ratio of &amp;H258.
    ''' </summary>
    Public Class Window1
        Private Const ID As Int16 = 61
        Private field_1_h_hold As Int16 = 0
        Private field_2_v_hold As Int16 = 0
        Private field_3_width As Int16 = &H3C00S
        Private field_4_height As Int16 = &H2D00S
        ''' <summary>
        ''' Bit flags: the masks &amp;H1, &amp;H2, &amp;H8, &amp;H10 and &amp;H20 each have a
        ''' Boolean property. Bit &amp;H4 and the higher bits have no property of their own.
        ''' </summary>
        Private field_5_options As Int16
        Private field_6_selected_tab As Int16 = 0
        Private field_7_displayed_tab As Int16 = 0
        Private field_8_num_selected_tabs As Int16 = 1
        Private field_9_tab_width_ratio As Int16 = &H258S

        Public Function Serialize() As Byte()
            Dim retval(0 To 21) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            ' Body length 18 = nine 2-byte fields.
            retval(2) = CByte(18)
            offset = 4
            CopyMemory(retval, offset, field_1_h_hold)
            offset = 6
            CopyMemory(retval, offset, field_2_v_hold)
            offset = 8
            CopyMemory(retval, offset, field_3_width)
            offset = 10
            CopyMemory(retval, offset, field_4_height)
            offset = 12
            CopyMemory(retval, offset, field_5_options)

            offset = 14
            CopyMemory(retval, offset, field_6_selected_tab)

            offset = 16
            CopyMemory(retval, offset, field_7_displayed_tab)

            offset = 18
            CopyMemory(retval, offset, field_8_num_selected_tabs)
            offset = 20
            CopyMemory(retval, offset, field_9_tab_width_ratio)
            Return retval
        End Function

        Public ReadOnly Property SID() As Integer
            Get
                Return CInt(ID)
            End Get
        End Property

        Public ReadOnly Property RecordSize() As Integer
            Get
                Return 22
            End Get
        End Property

        Public Property HorizontalPosition() As Short
            Get
                Return field_1_h_hold
            End Get
            Set(ByVal Value As Short)
                field_1_h_hold = Value
            End Set
        End Property
        Public Property VerticalPosition() As Short
            Get
                Return field_2_v_hold
            End Get
            Set(ByVal Value As Short)
                field_2_v_hold = Value
            End Set
        End Property
        Public Property Width() As Short
            Get
                Return field_3_width
            End Get
            Set(ByVal Value As Short)
                field_3_width = Value
            End Set
        End Property
        Public Property Height() As Short
            Get
                Return field_4_height
            End Get
            Set(ByVal Value As Short)
                field_4_height = Value
            End Set
        End Property
        Public Property ActivewWorksheet() As Short
            Get
                Return field_6_selected_tab
            End Get
            Set(ByVal Value As Short)
                field_6_selected_tab = Value
            End Set
        End Property
        Public Property FirstVisibleWorksheet() As Short
            Get
                Return field_7_displayed_tab
            End Get
            Set(ByVal Value As Short)
                field_7_displayed_tab = Value
            End Set
        End Property
        Public Property SelectedWorksheets() As Short
            Get
                Return field_8_num_selected_tabs
            End Get
            Set(ByVal Value As Short)
                field_8_num_selected_tabs = Value
            End Set
        End Property

        Public Property TabWidth() As Short
            Get
                Return field_9_tab_width_ratio
            End Get
            Set(ByVal Value As Short)
                field_9_tab_width_ratio = Value
            End Set
        End Property

        ''' <summary>
        ''' Each flag getter tests its mask with And, so any options value with that bit set reads
        ''' True. Each setter goes through SetBit with the same mask.
        ''' </summary>
        Public Property WindowHidden() As Boolean
            Get
                Return (field_5_options And &H1S) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_5_options, &H1S, Value)
            End Set
        End Property
        Public Property Iconic() As Boolean
            Get
                Return (field_5_options And &H2S) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_5_options, &H2S, Value)
            End Set
        End Property
        Public Property HorizontalScrollBar() As Boolean
            Get
                Return (field_5_options And &H8S) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_5_options, &H8S, Value)
            End Set
        End Property
        Public Property VerticalScrollBar() As Boolean
            Get
                Return (field_5_options And &H10S) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_5_options, &H10S, Value)
            End Set
        End Property
        Public Property DisplayTabsAtBottom() As Boolean
            Get
                Return (field_5_options And &H20S) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetBit(field_5_options, &H20S, Value)
            End Set
        End Property
    End Class
    ''' <summary>
    ''' 22-byte record: three 2-byte fields at 4, 6 and 8, a 4-byte grid line color at 10, two
    ''' 2-byte zoom values at 14 and 16, and 4 reserved bytes at 18. Both zoom values start at 100.
    ''' </summary>
    Public Class Window2
        ' WINDOW2 - Window Information
        Private Const ID As Int16 = &H23ES
        Private _optionFlags As Int16 = 0
        Private _firstVisibleRow As Int16 = 0
        Private _firstVisibleCol As Int16 = 0
        Private _gridlineColorIndex As Int32 = 0
        Private _wScaleSLV As Int16 = 100 'zoom level in preview mode
        Private _wScaleNormal As Int16 = 100
        Private _reserved As Int32 = 0

        Public Function Serialize() As Byte()
            Dim retval(0 To 21) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(18)
            offset = 4
            CopyMemory(retval, offset, _optionFlags)
            offset = 6
            CopyMemory(retval, offset, _firstVisibleRow)
            offset = 8
            CopyMemory(retval, offset, _firstVisibleCol)
            offset = 10
            ' The color index takes 4 bytes, so the next field starts at 14, not 12.
            CopyMemory(retval, offset, _gridlineColorIndex)
            offset = 14
            CopyMemory(retval, offset, _wScaleSLV)
            offset = 16
            CopyMemory(retval, offset, _wScaleNormal)
            offset = 18
            ' _reserved has no property and is always written as 0, filling bytes 18 to 21.
            CopyMemory(retval, offset, _reserved)
            Return retval
        End Function

        Public ReadOnly Property SID() As Short
            Get
                Return ID
            End Get
        End Property

        Public ReadOnly Property RecordSize() As Short
            Get
                Return 22
            End Get
        End Property
        Public Property OptionFlags() As Int16
            Get
                Return _optionFlags
            End Get
            Set(ByVal Value As Int16)
                _optionFlags = Value
            End Set
        End Property
        Public Property FirstVisibleRow() As Int16
            Get
                Return _firstVisibleRow
            End Get
            Set(ByVal Value As Int16)
                _firstVisibleRow = Value
            End Set
        End Property
        Public Property FirstVisibleColumn() As Int16
            Get
                Return _firstVisibleCol
            End Get
            Set(ByVal Value As Int16)
                _firstVisibleCol = Value
            End Set
        End Property
        Public Property GridLineColor() As Int32
            Get
                Return _gridlineColorIndex
            End Get
            Set(ByVal Value As Int32)
                _gridlineColorIndex = Value
            End Set
        End Property
        Public Property PreviewZoom() As Int16
            Get
                Return _wScaleSLV
            End Get
            Set(ByVal Value As Int16)
                _wScaleSLV = Value
            End Set
        End Property
        Public Property NormalZoom() As Int16
            Get
                Return _wScaleNormal
            End Get
            Set(ByVal Value As Int16)
                _wScaleNormal = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' 8-byte record with ID &amp;H1AE: a 2-byte count at offset 4 and the constant at offset 6.
    ''' TotalSheets is written exactly as set and defaults to 0.
    ''' </summary>
    Public Class SupBook
        Private Const ID As Int16 = &H1AES
        Private field_1_num_sheets As Int16
        ' field_2_ref_byte1 always 0401h
        Private Const field_2 As Int16 = &H401S

        Public Function Serialize() As Byte()
            Dim retval(0 To 7) As Byte
            Dim offset As Integer

            CopyMemory(retval, offset, ID)
            retval(2) = CByte(4)
            offset = 4
            CopyMemory(retval, offset, field_1_num_sheets)
            offset = 6
            CopyMemory(retval, offset, field_2)
            Return retval
        End Function

        Public Property TotalSheets() As Short
            Get
                Return field_1_num_sheets
            End Get
            Set(ByVal Value As Short)
                field_1_num_sheets = Value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Variable-length record with ID &amp;H14. Its body is a 2-byte character count, a 1-byte flag
    ''' and the raw bytes from mHeader.
    ''' </summary>
    Public Class Header
        Private Const ID As Int16 = &H14S
        ''' <summary>
        ''' Starts as an empty array, so Serialize gives an 8-byte record with count 0 when no data
        ''' was set. Assigning Nothing to Data makes Serialize fail on Length.
        ''' </summary>
        Private mHeader() As Byte = New Byte() {}

        Public Function Serialize() As Byte()
            Dim RecLen As Short
            ' CShort limits the data to 32759 bytes; more raises an OverflowException.
            RecLen = CShort(8 + mHeader.Length)
            Dim retval(0 To RecLen - 1) As Byte
            Dim offset As Integer

            ' Only the low ID byte is set. &H14 fits in it, and byte 1 stays zero.
            retval(0) = &H14S
            offset = 2
            CopyMemory(retval, offset, RecLen - 4)
            offset = 4
            ' The string: its count of characters, the flag 1 for UTF-16 and the data. For 10 data
            ' bytes, RecLen is 18, offset 2 gets 14, offset 4 gets 5, the data fills 7 to 16 and
            ' byte 17 stays zero.
            CopyMemory(retval, offset, CShort(mHeader.Length \ 2))
            retval(6) = 1
            offset = 7
            CopyMemory(retval, offset, mHeader)
            Return retval
        End Function

        ''' <summary>
        ''' The bytes are copied unchanged after the flag 1, so they must already be two bytes per
        ''' character. An odd length gives a count rounded down, while every byte is still copied.
        ''' </summary>
        Public Property Data() As Byte()
            Get
                Return mHeader
            End Get
            Set(ByVal Value As Byte())
                mHeader = Value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Same layout as Header, with ID &amp;H15 and the data from mFooter; the worked sizes given
    ''' for Header apply byte for byte.
    ''' </summary>
    Public Class Footer
        Private Const ID As Int16 = &H15S
        Private mFooter() As Byte = New Byte() {}

        Public Function Serialize() As Byte()
            Dim RecLen As Short
            RecLen = CShort(8 + mFooter.Length)
            Dim retval(0 To RecLen - 1) As Byte
            Dim offset As Integer

            retval(0) = &H15S
            offset = 2
            CopyMemory(retval, offset, RecLen - 4)
            offset = 4
            ' Character count is half the byte length, rounded down as in Header.
            CopyMemory(retval, offset, CShort(mFooter.Length \ 2))
            retval(6) = 1
            offset = 7
            CopyMemory(retval, offset, mFooter)
            Return retval
        End Function

        ''' <summary>
        ''' Despite its name, this property holds the footer's bytes; the same
        ''' two-bytes-per-character rule as Header.Data applies.
        ''' </summary>
        Public Property Header() As Byte()
            Get
                Return mFooter
            End Get
            Set(ByVal Value As Byte())
                mFooter = Value
            End Set
        End Property

    End Class
    Partial Public Class Font
        'FONT - Describes a font
        Private Const ID As Int16 = 49
        Private field_1_size As Int16
        Private field_2_Attributes As Int16
        Private field_3_colour_index As Int16
        Private field_4_bold_weight As Int16
        Private field_5_super_sub_script As Int16
        Private field_6_underline As Byte
        Private field_7_family As Byte
        Private field_8_charset As Byte
        Private field_10_font_name_len As Byte
        Private field_11_font_name As String
        Private recLen As Short

        ''' <summary>
        ''' Each new font starts with Size 10, FontName "Tahoma" and Bold_Weight 400, set through
        ''' their properties, so a caller only changes the values that differ.
        ''' </summary>
        Public Sub New()
            Size = 10
            FontName = "Tahoma"
            Bold_Weight = 400
        End Sub
    End Class
End Class
