Imports System.IO
Imports System.Text

''' <summary>
''' Reads a dBASE III table (.DBF) into a DataTable: one column for each field, named as the
''' field. C fields are right-trimmed (blank reads ""), N and F are Doubles, D are Dates and L are
''' Booleans; an empty N, F, D or L reads as DBNull. Deleted records are skipped.
''' </summary>
Public Class DBFReader

    Private Const HEADER_SIZE As Integer = 32
    Private Const FIELD_DESCRIPTOR_SIZE As Integer = 32
    Private Const HEADER_END As Byte = &HD

    Public Shared Function ReadDBF(ByVal path As String) As DataTable
        ' Code page 1252 maps each byte to one character, so byte offsets and lengths from the
        ' header also count characters.
        Dim encoding As Encoding = Encoding.GetEncoding(1252)
        Dim table As New DataTable(IO.Path.GetFileNameWithoutExtension(path))
        Dim types As New List(Of Char), lengths As New List(Of Integer)

        Using reader As New BinaryReader(File.OpenRead(path))
            Dim header() As Byte = reader.ReadBytes(HEADER_SIZE)
            ' Header fields are little-endian: record count at bytes 4 to 7, header length at 8
            ' and 9, record length at 10 and 11.
            Dim recordCount As Integer = BitConverter.ToInt32(header, 4)
            Dim headerLength As Integer = BitConverter.ToInt16(header, 8)
            Dim recordLength As Integer = BitConverter.ToInt16(header, 10)

            ' Reads one descriptor at a time while a whole 32-byte descriptor still fits before
            ' headerLength. A 0x0D first byte ends the list sooner.
            Do While reader.BaseStream.Position + FIELD_DESCRIPTOR_SIZE <= headerLength
                Dim field() As Byte = reader.ReadBytes(FIELD_DESCRIPTOR_SIZE)
                If field(0) = HEADER_END Then Exit Do
                ' The name takes the first 11 bytes and is cut at the first NUL.
                Dim name As String = encoding.GetString(field, 0, 11).Split(ChrW(0))(0).Trim()
                ' Uppercasing makes lowercase type letters map to the same column types.
                Dim type As Char = Char.ToUpperInvariant(ChrW(field(11)))
                Select Case type
                    Case "N"c, "F"c : table.Columns.Add(name, GetType(Double))
                    Case "D"c : table.Columns.Add(name, GetType(Date))
                    Case "L"c : table.Columns.Add(name, GetType(Boolean))
                    Case Else : table.Columns.Add(name, GetType(String))
                End Select
                types.Add(type)
                ' The length byte at offset 16 (0 to 255) is kept in a list parallel to types and
                ' to the column order.
                lengths.Add(field(16))
            Loop

            ' Seeking to headerLength skips the terminator and any padding, wherever the
            ' descriptor loop stopped.
            reader.BaseStream.Position = headerLength
            For r As Integer = 1 To recordCount
                Dim record() As Byte = reader.ReadBytes(recordLength)
                ' A short read means the file ends early, so reading stops instead of parsing a
                ' partial record.
                If record.Length < recordLength Then Exit For
                If record(0) = AscW("*"c) Then Continue For
                Dim row As DataRow = table.NewRow()
                ' Byte 0 is the deletion flag, so fields start at 1 and lie back to back. For
                ' example, lengths 10 and 8 give offsets 1 and 11.
                Dim offset As Integer = 1
                For f As Integer = 0 To types.Count - 1
                    row(f) = ParseValue(types(f), encoding.GetString(record, offset, lengths(f)))
                    offset += lengths(f)
                Next
                table.Rows.Add(row)
            Next
        End Using

        Return table
    End Function

    Private Shared Function ParseValue(ByVal type As Char, ByVal raw As String) As Object
        ' Leading spaces survive here, so C fields keep them.
        Dim text As String = raw.TrimEnd(" "c, ChrW(0))
        Select Case type
            Case "N"c, "F"c
                Dim value As Double
                ' Numbers may be right-aligned with leading spaces. Invariant culture reads "
                ' 12.50" as 12.5.
                If Double.TryParse(text.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return value
                Return DBNull.Value
            Case "D"c
                Dim value As Date
                If Date.TryParseExact(text.Trim(), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, value) Then Return value
                Return DBNull.Value
            Case "L"c
                ' A blank or any other mark, such as "?", reads as DBNull.
                Select Case text.Trim().ToUpperInvariant()
                    Case "T", "Y" : Return True
                    Case "F", "N" : Return False
                    Case Else : Return DBNull.Value
                End Select
            Case Else
                Return text
        End Select
    End Function

End Class
