''' <summary>
''' Computes the standard reflected CRC-32 checksum of a byte array or a whole file using a
''' 256-entry lookup table. Each public call rebuilds the shared table in InitCrc32, which also
''' returns the all-ones starting register. AddCrc32 then folds in each byte, and GetCrc32 inverts
''' the result. Because VB Integer is signed, the right shifts are emulated with masks and integer
''' division.
''' </summary>
Public Class CRC32
    Private Const SEED As Integer = -306674912 ' = &HEDB88320
    ''' <summary>
    ''' All-ones starting register, since -1 has every bit set.
    ''' </summary>
    Private Const PRECONDITION As Integer = -1

    ''' <summary>
    ''' Shared lookup table, rewritten with the same values on each Compute, ComputeHex or
    ''' ComputeFileCRC call.
    ''' </summary>
    Private Shared Crc32Table(255) As Integer

    Private Shared Function InitCrc32(ByVal seedValue As Integer, ByVal inPrecondition As Integer) As Integer
        Dim i, j As Integer

        For i = 0 To 255
            Dim dwCrc As Integer = i

            For j = 0 To 7
                ' Clearing the low bit makes the division by 2 exact, and masking off the sign bit
                ' afterwards gives a logical shift. For example, -3 (&HFFFFFFFD) becomes -4, then
                ' -2, then &H7FFFFFFE.
                Dim x As Integer = dwCrc And &HFFFFFFFE ' -2
                x \= 2
                ' Don't use right shift here... 
                ' VB doesn't like it for some reason.
                x = x And 2147483647
                ' The low bit of the register decides whether the polynomial is XORed in.
                If (dwCrc And &H1) Then
                    dwCrc = x Xor seedValue
                Else
                    dwCrc = x
                End If

            Next

            Crc32Table(i) = dwCrc
        Next

        Return inPrecondition
    End Function

    Private Shared Function AddCrc32(ByRef bytes() As Byte, ByVal CRC32 As Integer) As Integer
        Dim byt As Byte
        Dim tmp As Integer
        Dim index As Integer

        For Each byt In bytes
            ' Same logical-shift trick, by 8: clear the low byte, divide by 256 and keep 24 bits.
            ' The low byte XOR the data byte indexes the table, always within 0 to 255.
            tmp = CRC32 And &HFFFFFF00
            tmp \= 256
            tmp = tmp And &HFFFFFF
            index = CRC32 And 255
            index = index Xor byt

            CRC32 = tmp Xor Crc32Table(index)

        Next
        Return CRC32

    End Function

    Private Shared Function GetCrc32(ByVal CRC32 As Integer) As Integer
        ' &HFFFFFFFF is -1 as an Integer, so this inverts every bit; an empty array gives -1 Xor
        ' -1 = 0.
        Return CRC32 Xor &HFFFFFFFF
    End Function

    Public Shared Function Compute(ByRef bytes() As Byte) As Integer
        Dim crc As Integer
        crc = InitCrc32(SEED, PRECONDITION)
        crc = AddCrc32(bytes, crc)
        Return GetCrc32(crc)
    End Function

    Public Shared Function ComputeHex(ByRef bytes() As Byte) As String
        Dim crc As Integer
        crc = InitCrc32(SEED, PRECONDITION)
        crc = AddCrc32(bytes, crc)
        ' Hex gives uppercase digits with no leading zeros, so values below &H10000000 come back
        ' shorter than eight characters.
        Return Hex(GetCrc32(crc))
    End Function

    Public Shared Function ComputeFileCRC(ByVal fileName As String, ByRef crcHex As String) As Boolean
        Dim srcBytes() As Byte
        Try
            Dim reader As System.IO.BinaryReader
            Using stream As New System.IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
                reader = New System.IO.BinaryReader(stream)
                ' Any failure, including a file longer than Integer.MaxValue bytes overflowing
                ' CInt, ends in the Catch with a False result and crcHex unchanged.
                srcBytes = reader.ReadBytes(CInt(stream.Length))
                reader.Close()
            End Using
            crcHex = ComputeHex(srcBytes)
            Return True

        Catch
            Return False
        End Try
    End Function


End Class
