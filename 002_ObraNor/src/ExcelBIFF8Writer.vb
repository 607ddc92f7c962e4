' Low-level byte helpers for building BIFF8 records: bit masking, copying numbers and strings into
' byte buffers at a given offset, hex parsing, A1-style cell references and sizing of string
' lists. The string helpers share one layout: a 2-byte character count, then a flag byte set to 1
' when the string needs two bytes per character, then the characters. CalculateStringsArrayLength
' and EvaluateStringsCount measure exactly what CopyUnicodeStrings writes, so a caller can size or
' split a buffer before copying.
Imports Microsoft.Win32
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Globalization

Partial Public Class ExcelBIFF8Writer

    Private Const MAX_RECORD_LENGTH As Integer = 8228
    Private Const MAX_RECORD_CONTENT_LENGTH As Integer = 8188

    ''' <summary>
    ''' Sets or clears the masked bits of value in place. Example: value &amp;H0004 with mask
    ''' &amp;H0001 and enable True gives &amp;H0005, while mask &amp;H0004 with enable False gives
    ''' 0.
    ''' </summary>
    Public Shared Sub SetBit(ByRef value As Int16, ByVal mask As Int16, ByVal enable As Boolean)
        If enable Then
            value = value Or mask
        Else
            value = value And (Not mask)
        End If
    End Sub
    ''' <summary>
    ''' The CopyMemory overloads write at offset without advancing it, even though offset is ByRef,
    ''' so the caller moves the offset itself. None checks bounds, so writing past the end of b
    ''' throws.
    ''' </summary>
    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByVal value As Boolean)
        If value Then
            b(offset) = 1
        Else
            b(offset) = 0
        End If
    End Sub

    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByVal value As Byte)
        b(offset) = value
    End Sub

    ''' <summary>
    ''' BitConverter gives the bytes in the machine's byte order, little-endian on usual hardware as
    ''' BIFF8 expects; Int16 writes 2 bytes, Int32 writes 4 and Double writes 8.
    ''' </summary>
    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByVal value As Int16)
        Dim src As Byte() = BitConverter.GetBytes(value)
        For i As Int32 = 0 To src.Length - 1
            b(offset + i) = src(i)
        Next
    End Sub
    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByVal value As Int32)
        Dim src As Byte() = BitConverter.GetBytes(value)
        For i As Int32 = 0 To src.Length - 1
            b(offset + i) = src(i)
        Next
    End Sub

    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByVal value As Double)
        Dim src As Byte() = BitConverter.GetBytes(value)
        For i As Int32 = 0 To src.Length - 1
            b(offset + i) = src(i)
        Next
    End Sub
    ''' <summary>
    ''' One byte per character, the low byte of each UTF-16 code unit (Latin-1), as BIFF8 stores a
    ''' compressed string.
    ''' </summary>
    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByVal value As String)
        ' Characters outside code page 28591 become the encoding's replacement character, so
        ' StringNeedsUnicode decides whether this overload fits a string.
        Dim src As Byte() = System.Text.Encoding.GetEncoding(28591).GetBytes(value)
        For i As Int32 = 0 To src.Length - 1
            b(offset + i) = src(i)
        Next
    End Sub
    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef offset As Int32, ByRef src As Byte())
        For i As Int32 = 0 To src.Length - 1
            b(offset + i) = src(i)
        Next
    End Sub

    ''' <summary>
    ''' Copies the smallest of three amounts: length, what remains in src after sourceOffset, and
    ''' what remains in b after targetOffset. Example: a 10-byte src read from 4 and a 5-byte b
    ''' written from 2, with length 8, gives min(6, 3) = 3 bytes.
    ''' </summary>
    Public Shared Sub CopyMemory(ByRef b As Byte(), ByRef targetOffset As Int32, ByRef src As Byte(), ByVal sourceOffset As Int32, ByVal length As Int32)
        Dim l1 As Int32 = System.Math.Min(src.Length - sourceOffset, length)
        Dim l2 As Int32 = System.Math.Min(b.Length - targetOffset, length)
        Dim tot As Int32 = System.Math.Min(l1, l2)
        For i As Int32 = 0 To tot - 1
            b(targetOffset + i) = src(sourceOffset + i)
        Next
    End Sub
    ''' <summary>
    ''' Parses pairs of hex digits into bytes, so "0A1F" gives {10, 31}. An odd-length string throws
    ''' on its last Substring call, and non-hex text throws from CByte.
    ''' </summary>
    Friend Shared Function GetBytesFromHex(ByVal s As String) As Byte()
        Dim ss As String
        Dim btmp As Byte()
        ReDim btmp(s.Length \ 2 - 1)
        Dim j As Int32
        For i As Int32 = 0 To s.Length - 1 Step 2
            ss = "&H" & s.Substring(i, 2)
            btmp(j) = CByte(ss)
            j += 1
        Next
        Return btmp
    End Function
    ''' <summary>
    ''' Two bytes per character, low byte first (UTF-16LE). An empty string gives an empty
    ''' array.
    ''' </summary>
    Public Shared Function ConvertToUnicode(ByVal s As String) As Byte()
        Dim val As Int32 = 0
        Dim b(2 * s.Length - 1) As Byte
        For i As Int32 = 0 To s.Length - 1
            b(val) = CByte(AscW(s.Substring(i, 1)) And &HFF)
            b(val + 1) = CByte((AscW(s.Substring(i, 1)) >> 8) And &HFF)
            val = val + 2
        Next
        Return b
    End Function
    Public Shared Function CellReferenceFromRowColumn(ByVal iRow As Int32, ByVal iColumn As Int32) As String
        Dim letter As String
        Dim sFormat As String
        ' & binds more loosely than +, so iRow + 1 is added first; row 0, column 0 gives A1.
        If iColumn < 26 Then
            letter = Chr(iColumn + 65) & iRow + 1
            Return letter
        Else
            ' Two letters: the first comes from the whole part of iColumn \ 26 and the second from
            ' the remainder. Example: column 27, row 4 gives 1 + 64 = 65 for A, then 27 Mod 26 = 1
            ' for B, so AB5. This covers columns 26 to 701.
            sFormat = CSng(iColumn \ 26 + 64).ToString("0.000000", CultureInfo.InvariantCulture)
            letter = Chr(CByte(Left(sFormat, InStr(sFormat, ".") - 1)))
            letter = letter & Chr(iColumn Mod 26 + 65)
            letter = letter & iRow + 1
        End If
        Return letter
    End Function

    ''' <summary>
    ''' True when any UTF-16 unit has a non-zero high byte, which means a character above U+00FF: é
    ''' fits in one byte but € needs two. An empty string gives False.
    ''' </summary>
    Public Shared Function StringNeedsUnicode(ByVal s As String) As Boolean
        Dim b As Byte() = System.Text.Encoding.Unicode.GetBytes(s)
        For i As Int32 = 0 To b.Length - 2 Step 2
            If b(i + 1) > 0 Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Measures the first bufferLength strings in the layout CopyUnicodeStrings writes: 3 header
    ''' bytes plus 1 byte per character, or 2 per character when the string needs Unicode. Example:
    ''' {"ab", "€"} gives 5 + 5 = 10.
    ''' </summary>
    Public Shared Function CalculateStringsArrayLength(ByRef buffer As String(), ByVal bufferLength As Int32) As Int32
        Dim len As Int32
        Dim unicode As Boolean
        Dim totlen As Int32

        For i As Int32 = 0 To bufferLength - 1
            len = buffer(i).Length
            unicode = StringNeedsUnicode(buffer(i))
            If unicode Then
                totlen = totlen + 3 + (len * 2)
            Else
                totlen = totlen + 3 + len
            End If
        Next
        Return totlen
    End Function
    ''' <summary>
    ''' Counts how many strings from startPosition fit in maxBytes and stops at the first one that
    ''' does not fit, even if later ones would; totalLength returns their byte total. Example: plain
    ''' strings of lengths 3 and 4 with maxBytes 10 take 6 bytes, then 6 + 7 &gt; 10, so 1 is
    ''' returned.
    ''' </summary>
    Public Shared Function EvaluateStringsCount _
    (ByRef buffer As String(), ByVal bufferLength As Int32, ByVal startPosition As Int32, ByVal maxBytes As Int32, ByRef totalLength As Int32) As Int32
        Dim len As Int32
        Dim strlen As Int32
        Dim unicode As Boolean
        Dim strCount As Int32

        totalLength = 0
        For i As Int32 = startPosition To bufferLength - 1
            len = buffer(i).Length
            unicode = StringNeedsUnicode(buffer(i))
            If unicode Then
                strlen = 3 + (len * 2)
            Else
                strlen = 3 + len
            End If
            If totalLength + strlen > maxBytes Then
                Exit For
            Else
                totalLength = totalLength + strlen
                strCount = strCount + 1
            End If
        Next
        Return strCount
    End Function
    ''' <summary>
    ''' Writes src(indexFrom) through src(indexTo) inclusive and leaves targetPosition just past the
    ''' last byte written; the result is always True.
    ''' </summary>
    Public Shared Function CopyUnicodeStrings _
    (ByRef src As String(), ByVal indexFrom As Int32, ByVal indexTo As Int32, ByRef target As Byte(), ByRef targetPosition As Int32) As Boolean
        Dim unicode As Boolean
        Dim wlen As Short

        For i As Int32 = indexFrom To indexTo
            ' CShort throws for a string longer than 32767 characters.
            wlen = CShort((src(i).Length))
            CopyMemory(target, targetPosition, wlen)
            unicode = ExcelBIFF8Writer.StringNeedsUnicode(src(i))
            If unicode Then
                ' Only the Unicode case sets the flag byte, and otherwise it keeps whatever target
                ' already held, so that byte must start at zero. Example: "€" writes 01 00 01 AC
                ' 20 and moves on 5 bytes.
                target(targetPosition + 2) = 1
            End If
            targetPosition += 3
            If wlen > 0 Then
                If unicode Then
                    CopyMemory(target, targetPosition, ExcelBIFF8Writer.ConvertToUnicode(src(i)))
                    targetPosition += (2 * wlen)
                Else
                    CopyMemory(target, targetPosition, CStr(src(i)))
                    targetPosition += wlen
                End If
            End If
        Next

        Return True
    End Function

End Class
