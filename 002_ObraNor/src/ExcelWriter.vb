' Writes a spreadsheet in the version-2 binary format as a flat sequence of records. Each record
' is a packed structure that begins with a 16-bit opcode and a 16-bit payload length.
' WriteStructure marshals every record byte for byte into the BinaryWriter as soon as a method is
' called, and WriteString appends single-byte characters after records that carry text, so the
' file order is the call order. Either constructor writes the begin-of-file record, and Close
' appends the end-of-file record, closing the underlying writer only when this class opened the
' file itself.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class ExcelWriter

#Region "Enumeration definitions"

    ''' <summary>
    ''' SetMargin uses these values directly as record opcodes, one per page side.
    ''' </summary>
    Public Enum MarginTypes
        xlsLeftMargin = &H26
        xlsRightMargin = &H27
        xlsTopMargin = &H28
        xlsBottomMargin = &H29
    End Enum

    ''' <summary>
    ''' Stored unchanged in rgbAttr2 of a cell record.
    ''' </summary>
    Public Enum CellFont
        xlsFont0 = 0          'Font(0) is always default present font            
        xlsFont1 = &H40
        xlsFont2 = &H80
        xlsFont3 = &HC0
    End Enum

    ''' <summary>
    ''' Alignment values 0 to 4 can be combined with Or with the border and shading bits into the
    ''' single byte rgbAttr3: xlsRightAlign Or xlsBottomBorder gives 67.
    ''' </summary>
    Public Enum CellAlignment
        xlsGeneralAlign = 0
        xlsLeftAlign = 1
        xlsCenterAlign = 2
        xlsRightAlign = 3
        xlsFillCell = 4
        xlsLeftBorder = 8
        xlsRightBorder = 16
        xlsTopBorder = 32
        xlsBottomBorder = 64
        xlsShaded = 128
    End Enum

    ''' <summary>
    ''' Stored unchanged in rgbAttr1 of a cell record.
    ''' </summary>
    Public Enum CellHiddenLocked
        xlsNormal = 0
        xlsLocked = &H40
        xlsHidden = &H80
    End Enum

    ''' <summary>
    ''' Bit flags stored in the font record's first attribute byte; xlsBold Or xlsUnderline, as the
    ''' formatter passes, gives 5.
    ''' </summary>
    Public Enum FontFormatting
        xlsNoFormat = 0
        xlsBold = 1
        xlsItalic = 2
        xlsUnderline = 4
        xlsStrikeout = 8


    End Enum

    ''' <summary>
    ''' Chooses which record layout WriteValue builds.
    ''' </summary>
    Public Enum ValueTypes
        xlsInteger
        xlsNumber
        xlsText
    End Enum

#End Region

#Region "Structure definitions"

    ' Define the Excel Internal Record Structures
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure tInteger
        ''' <summary>
        ''' Pack:=1 removes padding, so this structure marshals to 13 bytes: the 4-byte opcode and
        ''' length header plus the 9 payload bytes that WriteValue puts in length.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public row As Short
        Public col As Short
        Public rgbAttr1 As Byte
        Public rgbAttr2 As Byte
        Public rgbAttr3 As Byte
        Public intValue As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure tNumber
        ''' <summary>
        ''' Packed to 19 bytes: the 4-byte header plus the 15 payload bytes set in length.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public row As Short
        Public col As Short
        Public rgbAttr1 As Byte
        Public rgbAttr2 As Byte
        Public rgbAttr3 As Byte
        Public NumberValue As Double
    End Structure


    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure tText
        ''' <summary>
        ''' Packed to 12 bytes, with the text bytes written separately after it. So length is 8 plus
        ''' the text length, and TextLength, being a Byte, caps the text at 255 characters.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public row As Short
        Public col As Short
        Public rgbAttr1 As Byte
        Public rgbAttr2 As Byte
        Public rgbAttr3 As Byte
        Public TextLength As Byte
    End Structure

    ' Beginning of File and End of File structures
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure BEG_FILE_RECORD
        ''' <summary>
        ''' 8 bytes in all; length 4 counts version and ftype.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public version As Short
        Public ftype As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure END_FILE_RECORD
        ''' <summary>
        ''' Header only; Initialize sets just the opcode, so length stays 0.
        ''' </summary>
        Public opcode As Short
        Public length As Short
    End Structure

    'Page Layout structures
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure MARGIN_RECORD_LAYOUT
        ''' <summary>
        ''' The length of 8 is the size of MarginValue.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public MarginValue As Double
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure COLWIDTH_RECORD
        ''' <summary>
        ''' The length of 4 counts the two column bytes and the width.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public col1 As Byte
        Public col2 As Byte
        Public ColumnWidth As Short
    End Structure


    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure FONT_RECORD
        ''' <summary>
        ''' The 5 fixed payload bytes are followed by the font name, so length is 5 plus the name
        ''' length.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public FontHeight As Short
        Public FontAttributes1 As Byte
        Public FontAttributes2 As Byte
        Public FontNameLength As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure HEADER_FOOTER_RECORD
        ''' <summary>
        ''' The text bytes follow this structure, so length is 1 plus the text length.
        ''' </summary>
        Public opcode As Short
        Public length As Short
        Public TextLength As Byte

    End Structure

    'Page Setup structures
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure PRINT_GRIDLINES_RECORD
        Public opcode As Short
        Public length As Short
        Public PrintFlag As Short
    End Structure


    'Protection structures
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure PROTECT_SPREADSHEET_RECORD
        Public opcode As Short
        Public length As Short
        Public Protect As Short

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure PASSWORD_RECORD
        ''' <summary>
        ''' Only this header is marshalled; the password characters follow through WriteString, and
        ''' length equals their count.
        ''' </summary>
        Public opcode As Short
        Public length As Short
    End Structure


#End Region

    Private _writer As BinaryWriter
    ''' <summary>
    ''' True only when the file-name constructor created the writer; this decides whether Close
    ''' closes it.
    ''' </summary>
    Private _ownsWriter As Boolean
    Private _beginFileMarker As BEG_FILE_RECORD
    Private _endFileMarker As END_FILE_RECORD

#Region "Constructor and initialization"

    ''' <summary>
    ''' CreateFile runs before Initialize so that the begin record goes into the new file.
    ''' </summary>
    Public Sub New(ByVal fileName As String)
        CreateFile(fileName)
        _ownsWriter = True
        Initialize()
    End Sub

    ''' <summary>
    ''' The writer is borrowed: this instance writes to it, but Close leaves it open.
    ''' </summary>
    Public Sub New(ByVal writer As BinaryWriter)
        _writer = writer
        _ownsWriter = False
        Initialize()
    End Sub

    ''' <summary>
    ''' Because the begin record is written here, every instance starts its output with it, before
    ''' any cell, font or layout record.
    ''' </summary>
    Private Sub Initialize()
        'HEADERS 
        _beginFileMarker.opcode = &H9
        _beginFileMarker.length = &H4
        _beginFileMarker.version = &H2    'Excel v2 file format
        _beginFileMarker.ftype = &H10

        _endFileMarker.opcode = &HA   'End of file
        WriteStructure(_beginFileMarker)
    End Sub

#End Region

#Region "Finalization"


    ''' <summary>
    ''' StructureToPtr copies the value into unmanaged memory in its declared packed layout, and
    ''' Marshal.Copy brings back exactly SizeOf bytes, so the record reaches the stream without
    ''' padding. A boxed Byte, as WriteString passes, marshals to one byte.
    ''' </summary>
    Private Sub WriteStructure(ByVal obj As ValueType)
        Dim arr() As Byte
        Dim size As Integer
        Dim ptr As IntPtr
        size = Runtime.InteropServices.Marshal.SizeOf(obj)
        ReDim arr(0 To size - 1)
        ptr = Runtime.InteropServices.Marshal.AllocHGlobal(size)
        Runtime.InteropServices.Marshal.StructureToPtr(obj, ptr, False)
        Runtime.InteropServices.Marshal.Copy(ptr, arr, 0, size)
        Runtime.InteropServices.Marshal.FreeHGlobal(ptr)
        _writer.Write(arr)
    End Sub

    ''' <summary>
    ''' Each character becomes one byte from its Asc code, and a code above 255 raises an
    ''' OverflowException. Nothing or "" writes no bytes, because Len returns 0.
    ''' </summary>
    Private Sub WriteString(ByVal s As String)
        Dim i As Integer
        Dim c As Integer
        Dim b As Byte
        c = Len(s)
        For i = 0 To c - 1
            b = CByte(Asc(s(i)))
            WriteStructure(b)
        Next i
    End Sub

#End Region

#Region "Public methods"

    ''' <summary>
    ''' FileMode.OpenOrCreate does not truncate, so bytes of an older, longer file would remain past
    ''' the new end if that file were still present when opened.
    ''' </summary>
    Private Sub CreateFile(ByVal filePath As String)
        If Path.IsFile(filePath) Then Path.KillFile(filePath)
        _writer = New BinaryWriter(New FileStream(filePath, FileMode.OpenOrCreate))
    End Sub

    ''' <summary>
    ''' Appends the end-of-file record; a borrowed writer stays open, and any further writes would
    ''' follow that record.
    ''' </summary>
    Public Sub Close()
        WriteStructure(_endFileMarker)
        If _ownsWriter Then CloseWriter()
    End Sub

    Private Sub CloseWriter()
        If _writer IsNot Nothing Then
            _writer.Close()
            _writer = Nothing
        End If
    End Sub

#Region "Write Application OPCODE Values"

    ''' <summary>
    ''' row and col are 1-based and are stored zero-based as 16-bit values. Values above 32767 are
    ''' shifted by 65536 so the Short keeps the same bit pattern: row 40000 becomes -25536, then
    ''' -25537, which reads as 39999 unsigned. value must convert to the type that ValueType
    ''' selects: Short for integers, Double for numbers, String for text. The function returns 0.
    ''' </summary>
    Public Function WriteValue(ByVal ValueType As ValueTypes, ByVal CellFontUsed As CellFont, ByVal Alignment As CellAlignment, ByVal HiddenLocked As CellHiddenLocked, ByVal row As Integer, ByVal col As Integer, ByVal value As Object) As Integer
        Dim strValueLength As Integer
        Dim shRowIndex As Short
        Dim shColIndex As Short

        If (row > 32767) Then
            shRowIndex = CType(CType(row - 65536, Short) - 1, Short)
        Else
            shRowIndex = CType(CType(row, Short) - 1, Short)
        End If

        If (col > 32767) Then
            shColIndex = CType(CType(col - 65536, Short) - 1, Short)
        Else
            shColIndex = CType(CType(col, Short) - 1, Short)
        End If

        Select Case ValueType
            Case ValueTypes.xlsInteger

                Dim IntValue As tInteger

                IntValue.opcode = 2
                IntValue.length = 9
                IntValue.row = shRowIndex
                IntValue.col = shColIndex
                IntValue.rgbAttr1 = CType(HiddenLocked, Byte)
                IntValue.rgbAttr2 = CType(CellFontUsed, Byte)
                IntValue.rgbAttr3 = CType(Alignment, Byte)
                ' A value outside the Short range raises an OverflowException here;
                ' ExcelFormatter.WriteInteger avoids this by switching to a number cell.
                IntValue.intValue = CType(value, Short)

                WriteStructure(IntValue)

            Case ValueTypes.xlsNumber

                Dim NumberValue As tNumber

                NumberValue.opcode = 3
                NumberValue.length = 15
                NumberValue.row = shRowIndex
                NumberValue.col = shColIndex
                NumberValue.rgbAttr1 = CType(HiddenLocked, Byte)
                NumberValue.rgbAttr2 = CType(CellFontUsed, Byte)
                NumberValue.rgbAttr3 = CType(Alignment, Byte)
                NumberValue.NumberValue = CType(value, Double)

                WriteStructure(NumberValue)

            Case ValueTypes.xlsText
                Dim TextValue As String
                Dim TextContent As tText

                TextValue = CType(value, String)
                strValueLength = Len(TextValue)

                TextContent.opcode = 4
                TextContent.length = 2 + 8
                ' A text longer than 255 characters raises an OverflowException here, because
                ' TextLength is one byte.
                TextContent.TextLength = CType(strValueLength, Byte)
                ' For "abc" the length is 11: the 8 fixed payload bytes plus 3 characters.
                TextContent.length = CType(8 + strValueLength, Short)
                TextContent.row = shRowIndex
                TextContent.col = shColIndex
                TextContent.rgbAttr1 = CType(HiddenLocked, Byte)
                TextContent.rgbAttr2 = CType(CellFontUsed, Byte)
                TextContent.rgbAttr3 = CType(Alignment, Byte)
                WriteStructure(TextContent)
                ' The characters follow the 12-byte structure directly, matching the count in
                ' TextLength.
                WriteString(TextValue)
        End Select


        Return 0

    End Function

#End Region

#Region "Write Page Layout Elements"

    Public Function SetMargin(ByVal Margin As MarginTypes, ByVal MarginValue As Double) As Integer

        Dim MarginRecord As MARGIN_RECORD_LAYOUT

        ' The margin enum value is itself the opcode, so each side is a separate record type.
        MarginRecord.opcode = CType(Margin, Short)
        MarginRecord.length = 8
        MarginRecord.MarginValue = MarginValue
        WriteStructure(MarginRecord)

        Return 0

    End Function

    ''' <summary>
    ''' Columns are 1-based and stored zero-based in one byte, so 1 to 255 are accepted and 0
    ''' overflows. The width is scaled by 256: 10 gives 2560, and 128 or more overflows the Short.
    ''' </summary>
    Public Function SetColumnWidth(ByVal FirstColumn As Byte, ByVal LastColumn As Byte, ByVal WidthValue As Integer) As Integer

        Dim ColumnWidthValue As COLWIDTH_RECORD

        ColumnWidthValue.opcode = 36
        ColumnWidthValue.length = 4
        ColumnWidthValue.col1 = CType(FirstColumn - 1, Byte)
        ColumnWidthValue.col2 = CType(LastColumn - 1, Byte)
        ColumnWidthValue.ColumnWidth = CType(WidthValue * 256, Short)
        WriteStructure(ColumnWidthValue)

        Return 0
    End Function

#End Region

#Region "Write Font Table Entries"

    ''' <summary>
    ''' The height is stored multiplied by 20, so 10 becomes 200. The name is limited to 255
    ''' characters by its one-byte length, and "Arial" gives a record length of 10.
    ''' </summary>
    Public Function SetFont(ByVal FontName As String, ByVal FontHeight As Integer, ByVal FontFormat As FontFormatting) As Integer
        Dim sSize As Integer
        Dim FontRecord As FONT_RECORD

        sSize = Len(FontName)

        FontRecord.opcode = 49
        FontRecord.length = CType(5 + sSize, Short)
        FontRecord.FontHeight = CType(FontHeight * 20, Short)
        FontRecord.FontAttributes1 = CType(FontFormat, Byte)
        FontRecord.FontAttributes2 = 0
        FontRecord.FontNameLength = CType(Len(FontName), Byte)


        WriteStructure(FontRecord)
        WriteString(FontName)

        Return 0
    End Function

#End Region

#Region "Write Page Setup and Printer Options"

    ''' <summary>
    ''' Header text is limited to 255 characters by the one-byte TextLength; "Page" gives a record
    ''' length of 5.
    ''' </summary>
    Public Function SetHeader(ByVal HeaderText As String) As Integer

        Dim TextValue As HEADER_FOOTER_RECORD
        Dim TextLength As Integer
        TextLength = Len(HeaderText)

        TextValue.opcode = 20 'header opcode
        TextValue.length = CType(1 + TextLength, Short)
        TextValue.TextLength = CType(TextLength, Byte)
        WriteStructure(TextValue)
        WriteString(HeaderText)

        Return 0
    End Function

    ''' <summary>
    ''' Uses the same layout as SetHeader under opcode 21, with the same 255-character limit.
    ''' </summary>
    Public Function SetFooter(ByVal FooterText As String) As Integer

        Dim TextValue As HEADER_FOOTER_RECORD
        Dim TextLength As Integer
        TextLength = Len(FooterText)

        TextValue.opcode = 21   'footer opcode
        TextValue.length = CType(1 + TextLength, Short)
        TextValue.TextLength = CType(TextLength, Byte)

        WriteStructure(TextValue)
        WriteString(FooterText)

        Return 0

    End Function


    ''' <summary>
    ''' A record is written at the moment of assignment, so setting the property twice writes two
    ''' records.
    ''' </summary>
    Public WriteOnly Property PrintGridLines() As Boolean

        Set(ByVal Value As Boolean)
            Dim PrintGrid As PRINT_GRIDLINES_RECORD

            PrintGrid.opcode = 43
            PrintGrid.length = 2
            If (Value = True) Then
                PrintGrid.PrintFlag = 1
            Else
                PrintGrid.PrintFlag = 0
            End If
            WriteStructure(PrintGrid)
        End Set

    End Property

#End Region

#Region "Write Password Protection Records"

    ''' <summary>
    ''' Each assignment writes one record, with 1 for True and 0 for False.
    ''' </summary>
    Public WriteOnly Property ProtectSpreadsheet() As Boolean

        Set(ByVal Value As Boolean)
            Dim [Protected] As PROTECT_SPREADSHEET_RECORD

            [Protected].opcode = 18
            [Protected].length = 2
            If (Value = True) Then
                [Protected].Protect = 1
            Else
                [Protected].Protect = 0
            End If
            WriteStructure([Protected])
        End Set

    End Property

    ''' <summary>
    ''' The password is written as given, one byte per character, and the record length is its
    ''' character count.
    ''' </summary>
    Public Function SetFilePassword(ByVal PasswordText As String) As Integer

        Dim PasswordLength As Integer
        Dim TextValue As PASSWORD_RECORD

        PasswordLength = Len(PasswordText)

        TextValue.opcode = 47
        TextValue.length = CType(PasswordLength, Short)

        WriteStructure(TextValue)
        WriteString(PasswordText)

        Return 0

    End Function

#End Region

#End Region

End Class      'ExcelWriter
