Imports System.Text

Public Class DBFReaderTests

    ''' <summary>
    ''' Builds a 32-byte field descriptor: the ASCII name from byte 0, the type letter at byte 11
    ''' and the length at byte 16, with every other byte zero.
    ''' </summary>
    Private Shared Function Field(ByVal name As String, ByVal type As Char, ByVal length As Byte) As Byte()
        Dim b(31) As Byte
        Encoding.ASCII.GetBytes(name).CopyTo(b, 0)
        b(11) = AscW(type)
        b(16) = length
        Return b
    End Function

    <Fact>
    Public Sub ReadsTypesTrimsTextAndSkipsDeletedRecords()
        Dim fields As Byte()() = {Field("NAME", "C"c, 6), Field("QTY", "N"c, 6), Field("DAY", "D"c, 8), Field("OK", "L"c, 1)}
        ' Each record starts with a flag byte, where "*" marks record two deleted, so three of the
        ' four rows are expected back; each is 1+6+6+8+1 = 22 bytes.
        Dim records As String() = {" " & "ab    " & " 12.50" & "20260102" & "T",
                                   "*" & "gone  " & "     1" & "20260103" & "F",
                                   " " & "      " & "     2" & "        " & "?",
                                   " " & "x     " & "      " & "20261231" & "f"}
        ' Header: version 3 in byte 0, record count as Int32 at 4, header length 32+32×4+1 = 161
        ' at 8, counting the 0x0D terminator, and record length at 10.
        Dim header(31) As Byte
        header(0) = 3
        BitConverter.GetBytes(records.Length).CopyTo(header, 4)
        BitConverter.GetBytes(CShort(32 + 32 * fields.Length + 1)).CopyTo(header, 8)
        BitConverter.GetBytes(CShort(records(0).Length)).CopyTo(header, 10)
        Dim file As String = System.IO.Path.Combine(NewTempFolder(), "TEST.DBF")
        Using s As New FileStream(file, FileMode.Create)
            s.Write(header, 0, 32)
            For Each f In fields
                s.Write(f, 0, 32)
            Next
            s.WriteByte(&HD)
            For Each r In records
                s.Write(Encoding.ASCII.GetBytes(r), 0, r.Length)
            Next
            ' 0x1A marks the end of the data.
            s.WriteByte(&H1A)
        End Using

        Dim table As DataTable = DBFReader.ReadDBF(file)

        Assert.Equal({"NAME", "QTY", "DAY", "OK"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(3, table.Rows.Count)
        Assert.Equal("ab", table.Rows(0)("NAME"))
        Assert.Equal(12.5, table.Rows(0)("QTY"))
        Assert.Equal(New Date(2026, 1, 2), table.Rows(0)("DAY"))
        Assert.Equal(True, table.Rows(0)("OK"))
        ' Blank text reads as "", while a blank date, a blank number and "?" in a logical field
        ' read as null; lowercase "f" reads as False.
        Assert.Equal("", table.Rows(1)("NAME"))
        Assert.Equal(2.0, table.Rows(1)("QTY"))
        Assert.True(table.Rows(1).IsNull("DAY"))
        Assert.True(table.Rows(1).IsNull("OK"))
        Assert.True(table.Rows(2).IsNull("QTY"))
        Assert.Equal(False, table.Rows(2)("OK"))
    End Sub

End Class
