Option Explicit On
Option Strict On

''' <summary>
''' Class with shared methods for formatting real numbers and strings as vectors
''' </summary>
''' <remarks></remarks>
Public Class Str

    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Align string as Left (pad Rigth with spaces) or Right (pad Left with spaces)
    ''' </summary>
    ''' <param name="text">String to be aligned</param>
    ''' <param name="length">Final length </param>
    ''' <param name="alignCode">Align code. The default setting is Right.</param>
    ''' <returns>text aligned in final length</returns>
    ''' <remarks>
    ''' The method never truncates string </remarks>
    Public Shared Function Align(ByVal text As String, ByVal length As Integer, _
                                 Optional ByVal alignCode As AlignCodes = AlignCodes.Right) As String
        Dim Len_text As Integer
        Dim ret As String = Nothing

        ' Len gives 0 for Nothing, so with a positive length a Nothing text is padded like an
        ' empty string.
        Len_text = Len(text)
        ' A length of zero or less means "keep the text as it is", so the first case below returns
        ' it unchanged.
        If length <= 0 Then length = Len_text
        Select Case length
            Case Len_text
                ret = text
            ' When the text is longer than length it is cut: right alignment keeps the rightmost
            ' characters and left alignment the leftmost, e.g. "12345" at length 3 gives "345" or
            ' "123".
            Case Is < Len_text
                If alignCode = AlignCodes.Right Then
                    ret = Right(text, length)
                Else
                    ret = Left(text, length)
                End If
            ' Example: "12" at length 5 gives "   12" right aligned and "12   " left aligned.
            Case Is > Len_text
                If alignCode = AlignCodes.Left Then
                    ret = text & New String(" "c, length - Len_text)
                Else
                    ret = New String(" "c, length - Len_text) & text
                End If
        End Select
        Return ret
    End Function

    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Format as string of specified length including digits, point and _
    ''' decimal digits. 
    ''' </summary>
    ''' <param name="value">Numeric value to be converted</param>
    ''' <param name="length">Desired string length</param>
    ''' <param name="decimalDigits">Decimal digits</param>
    ''' <param name="alignCode">Filler alignment. The default setting is Right</param>
    ''' <param name="forcePointSeparator">Performs a Val(); therefore it preserves the point _
    ''' separator as a structural element 
    ''' </param>
    ''' <param name="suppressFinal0">Deletes ending 0 for digits and decimal digits. _
    ''' The resulting string maybe left aligned and therefore truncated 
    ''' </param>
    ''' <returns>Value as formatted string</returns>
    ''' <remarks>The method q:<list type="bullet">
    ''' <item>always performs digit count to length</item>
    ''' <item>When possible it decrases decimal digits to accomodate similarly to a double _
    ''' digit variation</item>
    ''' <item>Uses exponential notation when necessary</item></list></remarks>
    Public Shared Function FormatReal(ByVal value As Byte, ByVal length As Integer, _
                                      ByVal decimalDigits As Integer, _
                                      Optional ByVal alignCode As AlignCodes = AlignCodes.Right, _
                                      Optional ByVal forcePointSeparator As Boolean = False, _
                                      Optional ByVal suppressFinal0 As Boolean = False) As String
        ' Every numeric overload widens to Double and delegates, so all formatting rules live in
        ' the Double version.
        Return FormatReal(CDbl(value), length, decimalDigits, alignCode,
                          forcePointSeparator, suppressFinal0)

    End Function
    Public Shared Function FormatReal(ByVal value As Short, ByVal length As Integer, _
                                      ByVal decimalDigits As Integer, _
                                      Optional ByVal alignCode As AlignCodes = AlignCodes.Right, _
                                      Optional ByVal forcePointSeparator As Boolean = False, _
                                      Optional ByVal suppressFinal0 As Boolean = False) As String
        Return FormatReal(CDbl(value), length, decimalDigits, alignCode,
                          forcePointSeparator, suppressFinal0)
    End Function
    Public Shared Function FormatReal(ByVal value As Integer, ByVal length As Integer, _
                                      ByVal decimalDigits As Integer, _
                                      Optional ByVal alignCode As AlignCodes = AlignCodes.Right, _
                                      Optional ByVal forcePointSeparator As Boolean = False, _
                                      Optional ByVal suppressFinal0 As Boolean = False) As String
        Return FormatReal(CDbl(value), length, decimalDigits, alignCode,
                          forcePointSeparator, suppressFinal0)
    End Function
    Public Shared Function FormatReal(ByVal value As Long, ByVal length As Integer, _
                                      ByVal decimalDigits As Integer, _
                                      Optional ByVal alignCode As AlignCodes = AlignCodes.Right, _
                                      Optional ByVal forcePointSeparator As Boolean = False, _
                                      Optional ByVal suppressFinal0 As Boolean = False) As String
        Return FormatReal(CDbl(value), length, decimalDigits, alignCode,
                          forcePointSeparator, suppressFinal0)
    End Function
    Public Shared Function FormatReal(ByVal value As Single, ByVal length As Integer, _
                                      ByVal decimalDigits As Integer, _
                                      Optional ByVal alignCode As AlignCodes = AlignCodes.Right, _
                                      Optional ByVal forcePointSeparator As Boolean = False, _
                                      Optional ByVal suppressFinal0 As Boolean = False) As String
        Return FormatReal(CDbl(value), length, decimalDigits, alignCode,
                          forcePointSeparator, suppressFinal0)
    End Function
    Public Shared Function FormatReal(ByVal value As Double, ByVal length As Integer, _
                                      ByVal decimalDigits As Integer, _
                                      Optional ByVal alignCode As AlignCodes = AlignCodes.Right, _
                                      Optional ByVal forcePointSeparator As Boolean = False, _
                                      Optional ByVal suppressFinal0 As Boolean = False) As String
        Dim strValue As String
        Dim Len_str As Integer
        Dim fmt As String

        ' The pattern keeps at least one integer digit and exactly decimalDigits decimals, e.g. 3
        ' decimals give "#0.000" and 1.5 becomes "1.500". Format uses the current culture's
        ' decimal separator.
        Select Case decimalDigits
            Case Is > 0
                fmt = "#0." & New String("0"c, decimalDigits)
            Case Else
                fmt = "#0"
        End Select
        strValue = Format(value, fmt)
        Len_str = Len(strValue)
        Select Case True
            Case Len_str <= length
                strValue = Str.Align(strValue, length, alignCode)
            ' Too wide: retry with one decimal fewer until it fits or no decimals remain. Example:
            ' 123.456 at length 6 with 3 decimals is "123.456" (7 chars), so 2 decimals give
            ' "123.46". The recursive call leaves the point and zero options at their defaults
            ' because this outer call applies them once to the final text below.
            Case decimalDigits > 0
                strValue = FormatReal(value, length, decimalDigits - 1, alignCode)
            ' Still too wide without decimals: switch to exponential notation. The mantissa
            ' decimals are sized so the text is length wide: one digit, the point, length - 6
            ' decimals and a 4-character exponent, e.g. length 10 gives "0.0000E+00", as in
            ' "1.2346E+05".
            Case Else
                If value > 0 Then
                    If length > 6 Then
                        fmt = "0." & New String("0"c, length - 6) & "E+00"
                    Else
                        fmt = "0E+00"
                    End If
                Else
                    If length > 7 Then
                        fmt = "0." & New String("0"c, length - 7) & "E+00"
                    Else
                        ' With 6 or fewer characters (7 with sign) only the bare "0E+00" form
                        ' remains, e.g. 1234567 at length 6 becomes " 1E+06".
                        fmt = "0E+00"
                    End If
                End If
                strValue = Format(value, fmt)
                Len_str = Len(strValue)
                ' The exponential text is only padded, never cut, so it can come out wider than
                ' length when even the shortest form does not fit.
                If Len_str < length Then
                    strValue = Str.Align(strValue, length, alignCode)
                End If
        End Select
        ' Point replacement runs before zero suppression so that SuppressFinalZeros looks for the
        ' separator that is actually in the text.
        If forcePointSeparator Then
            strValue = Str.ForcePoint(strValue)
        End If
        If suppressFinal0 Then
            Return SuppressFinalZeros(strValue, forcePointSeparator)
        Else
            Return strValue
        End If
    End Function

    '---------------------------------------------------------------------------
    ''' <summary>Careful!. Uses cdbl, which uses current input format: _
    ''' if system point is comma, only comma-separated strings will be used; _
    ''' otherwise only point-separated will be converted correctly. You can use _
    ''' SystemDecimalSeparator() to find out the system format.
    ''' </summary>
    ''' <param name="value">Value to format </param>
    ''' <returns>Formatted string with the system decimal separator replaced by a point</returns>
    ''' <remarks></remarks>
    Public Shared Function ForcePoint(ByVal value As Byte) As String
        Return ForcePoint(CStr(value))
    End Function
    Public Shared Function ForcePoint(ByVal value As Short) As String
        Return ForcePoint(CStr(value))
    End Function
    Public Shared Function ForcePoint(ByVal value As Integer) As String
        Return ForcePoint(CStr(value))
    End Function
    Public Shared Function ForcePoint(ByVal value As Long) As String
        Return ForcePoint(CStr(value))
    End Function
    Public Shared Function ForcePoint(ByVal value As Single) As String
        Return ForcePoint(CStr(value))
    End Function
    Public Shared Function ForcePoint(ByVal value As Double) As String
        Return ForcePoint(CStr(value))
    End Function
    ''' <summary>
    ''' Every occurrence of the system separator is replaced, not only the first.
    ''' </summary>
    Public Shared Function ForcePoint(ByVal value As String) As String
        Dim sep As String
        sep = SystemDecimalSeparator()
        If sep = "." Then
            Return value
        Else
            Return Replace(value, sep, ".")
        End If
    End Function

    '---------------------------------------------------------------------------
    ''' <summary>Suppress final unuseful zeros from the string result of a format operation.</summary>
    ''' <param name="value">String value to be tuned-up</param>
    ''' <param name="usePoint">Digit separator is point. Even if the _
    ''' system digit separator is comma, (point if true)</param>
    ''' <returns>String withot rightmost 0, after decimal separator</returns>
    ''' <remarks>The algorithm works relying on the regularity of a strings result _
    ''' from the Format operation. In case of comma use, SystemDecimalSeparator()  _
    ''' is called to find out the system format.</remarks>
    Public Shared Function SuppressFinalZeros(ByVal value As String, _
                                              Optional ByVal UsePoint As Boolean = True) As String
        Dim numPart, pex, mex As String
        Dim sep As Char = "."c
        Dim sepPos As Integer
        Dim chars() As Char
        Dim expPos, exp1Pos, exp2Pos As Integer

        ' Only the mantissa is trimmed; the exponent part starting at "E+" or "E-" is set aside
        ' and appended unchanged.
        expPos = value.IndexOf("E+")
        exp2Pos = value.IndexOf("E-")
        exp1Pos = -1
        ' With UsePoint False the separator is the system one, matching text produced by Format
        ' without ForcePoint.
        If UsePoint = False Then
            sep = CChar(SystemDecimalSeparator().Substring(0, 1))
        End If
        If expPos >= 0 Then
            exp1Pos = expPos
        ElseIf exp2Pos >= 0 Then
            exp1Pos = exp2Pos
        End If
        If exp1Pos >= 0 Then
            numPart = value.Substring(0, exp1Pos)
            pex = value.Substring(exp1Pos)
        Else
            numPart = value
            pex = ""
        End If
        ' Only nonzero digits are searched, and exp2Pos is reused below for the position of the
        ' last nonzero digit in the mantissa.
        chars = {"1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}
        sepPos = numPart.LastIndexOf(sep)
        exp2Pos = numPart.LastIndexOfAny(chars)
        ' Examples with a point separator: "0.000" gives "0" (a sign is dropped too, "-0.00" gives
        ' "0"); "1200" has no separator and stays "1200"; "12.00" gives "12"; "12.50" gives
        ' "12.5"; "1.20E+05" gives "1.2E+05".
        If exp2Pos = -1 Then
            mex = "0"
        ElseIf sepPos = -1 Then
            mex = numPart
        ElseIf sepPos > exp2Pos Then
            mex = numPart.Substring(0, sepPos)
        ElseIf exp2Pos = -1 Then
            mex = numPart
        Else
            mex = numPart.Substring(0, exp2Pos + 1)
        End If
        Return mex & pex
    End Function

    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the system decimal separator setting
    ''' </summary>
    ''' <returns>Sytem decimal separator as string</returns>
    ''' <remarks></remarks>
    Public Shared Function SystemDecimalSeparator() As String
        ' Format(1.1, "#.#") gives "1.1" or "1,1" depending on culture, so its second character is
        ' the separator.
        Return Mid(Format(1.1, "#.#"), 2, 1)
    End Function

    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Extracts from string sString proper substrings demilited by a _
    ''' specified character sDelimitator to sOutString(1 to itemscount). _
    ''' Optionally function also identifies and keeps enclosed in quote _
    ''' a text proper of the same string.
    ''' </summary>
    ''' <param name="sString">Input string</param>
    ''' <param name="sDelimitator">Input delimitator string</param>
    ''' <param name="sOutString">Output returned string array</param>
    ''' <param name="bUseWinFile32"> (Default False) True to enable quote usage</param>
    ''' <returns>Returns true if input strings has more than one substring</returns>
    ''' <remarks></remarks>
    Public Shared Function StrToVector(ByVal sString As String,
                                ByVal sDelimitator As String,
                                ByRef sOutString() As String,
                                Optional ByVal bUseWinFile32 As Boolean = False) As Boolean
        Dim i As Integer
        Dim j, k, n As Integer
        Dim QuoteOffset() As Integer
        Dim NewOffset() As Integer
        Dim iTextLen As Integer
        Dim QuoteLen As Integer
        Dim iFirstPos As Integer
        Dim lDelimitLen As Integer
        Dim sQuote As String = """"
        Dim Del() As Integer = Nothing
        Dim NumQuote As Integer
        Dim bEqual() As Boolean
        Dim bShall As Boolean

        '.. Entra con un dimensione>0 per consentire di chiamare la funzione con
        '.. item indescrive su array non ancora dimensionati
        ReDim sOutString(0)
        '..
        iFirstPos = 1
        lDelimitLen = Len(sDelimitator)
        iTextLen = Len(sString)
        ' Empty or Nothing input is the only case that returns False; sOutString then holds just
        ' the unused slot 0.
        If iTextLen = 0 Then
            Return False
        End If
        '..scaling delimitator positions in DEL(word count -> position)
        ReDim QuoteOffset(0)
        ' QuoteOffset collects the 1-based positions of every delimiter found, from index 1 on;
        ' slot 0 stays unused.
        Do
            k = InStr(iFirstPos, sString, sDelimitator)
            If k > 0 Then
                ' Delimitator found
                ' if first character and there is only the delimitator in the string
                If k = 1 Then
                    If iTextLen = lDelimitLen Then
                        '' Exits loop leaving ITEMSCOUNT = 0
                        Exit Do
                    End If
                End If
                n += 1
                ReDim Preserve QuoteOffset(n + 1)
                QuoteOffset(n) = k
            End If
            iFirstPos = k + lDelimitLen
        Loop While k <> 0
        ' Quote positions are collected the same way into Del, again 1-based.
        If bUseWinFile32 Then
            '..same scaling for quote positions
            iFirstPos = 1
            QuoteLen = Len(sQuote)
            iTextLen = Len(sString)
            ReDim Del(0)
            Do
                k = InStr(iFirstPos, sString, sQuote)
                If k > 0 Then
                    ' Delimitator found
                    ' if first character and there is only the delimitator in the string
                    If k = 1 Then
                        If iTextLen = QuoteLen Then
                            '' Exits loop leaving ITEMSCOUNT = 0
                            Exit Do
                        End If
                    End If
                    NumQuote += 1
                    ReDim Preserve Del(NumQuote + 1)
                    Del(NumQuote) = k
                End If
                iFirstPos = k + QuoteLen
            Loop While k <> 0
        End If

        ' No delimiter found: the whole string becomes the single item, including a string made
        ' only of the delimiter.
        If n = 0 Then
            '..True only if the whole string is a delimitator
            '..Then add a void component
            '..return [ false, "" ]
            n = 1
            ReDim QuoteOffset(n + 1)
            QuoteOffset(n) = iTextLen + 1
        ElseIf QuoteOffset(n) < iTextLen Then
            '..return [ true, sString, s_c, s_c_str ]
            n += 1
            ' A closing offset one past the end turns the text after the last delimiter into a
            ' final item. With a one-character delimiter at the very end this step is skipped, so
            ' "a,b," gives "a" and "b" with no empty third item.
            ReDim Preserve QuoteOffset(n + 1)
            QuoteOffset(n) = iTextLen + 1
        End If

        ' Quotes take effect only when they pair up; an odd count disables them and every
        ' delimiter splits. Delimiters strictly between quotes 1 and 2, 3 and 4, and so on are
        ' dropped, and the quote characters stay in the items. Example: a,"b,c",d with "," gives
        ' a, "b,c" and d.
        If bUseWinFile32 And (NumQuote > 0 And NumQuote Mod 2 = 0) Then
            ReDim bEqual(n + 1)
            For i = 1 To NumQuote Step 2
                For j = 1 To n
                    If (QuoteOffset(j) > Del(i) And QuoteOffset(j) < Del(i + 1)) Then
                        bEqual(j) = True
                    End If
                Next
            Next
            ' NewOffset keeps slot 0 unused so the kept offsets stay 1-based and n becomes their
            ' count.
            ReDim NewOffset(0)
            For j = 1 To n
                If Not bEqual(j) Then
                    ReDim Preserve NewOffset(UBound(NewOffset) + 1)
                    NewOffset(UBound(NewOffset)) = QuoteOffset(j)
                End If
            Next
            QuoteOffset = NewOffset
            n = UBound(QuoteOffset)
        End If
        ReDim sOutString(n)
        iFirstPos = 1
        For i = 1 To n
            ' Item i runs from just after the previous delimiter up to, not including, the
            ' delimiter at QuoteOffset(i).
            sOutString(i) = Mid$(sString, iFirstPos, QuoteOffset(i) - iFirstPos)
            iFirstPos = QuoteOffset(i) + lDelimitLen
        Next i
        If n > 0 Then
            bShall = True
        Else
            bShall = False
        End If
        Return bShall
    End Function
    '---------------------------------------------------------------------------
    ''' <summary>Create a new name appending to prefix string a _
    ''' progressive numerical suffix 1..n with all digits, so that _
    ''' the newlly created name is nownere contained in a _
    ''' string array of the other existing names. The rightmost number _
    ''' is always extracted.</summary>
    ''' <param name="prefix">Common prefix for all names.</param>
    ''' <param name="existing">String array of existing names. If names contain _
    ''' right number, they can be rooted in different major prefixes.</param>
    ''' <param name="StripFinalSuffix">True if final suffix is striped from prefix.</param>
    ''' <returns>New unique string</returns>
    ''' <remarks>The algorithm starts assuming final index = 0, so that new string is exactly _
    ''' the prefix. If such string is present in the existing arry, it is iteratively _
    ''' changed adding an index string, incremented by one in the loop. When the composite _
    ''' new string is not within the existing strings, its value is returned.<code>
    ''' Dim result as string
    ''' result = CreateNewName("Experiment", New String(){})
    ''' 'result = "Experiment"
    ''' '
    ''' result = CreateNewName("Experiment 1", New String(){})
    ''' 'result = "Experiment" - Final numeric suffix is removed
    ''' '
    ''' result = CreateNewName("Experiment 1", New String(){"Experiment","Experiment 2"})
    ''' 'Result = "Experiment 3"
    ''' </code>
    ''' You can call this function with existing names in a collection: in this case the returned
    ''' sequential numbering is computed by assuming the same root for all existing names
    ''' </remarks>
    ''' See Also <seealso cref="CreateNewName(String, Collections.ICollection, Boolean, String)"/>
    Public Shared Function CreateNewName(ByVal prefix As String, ByVal existing() As String,
                                         Optional ByVal stripFinalSuffix As Boolean = True,
                                         Optional ByVal separator As String = " ") As String
        Dim i As Integer
        Dim name As String ' Temporary string in array
        Dim Shall As Boolean

        ' Stripping first makes "Experiment 1" restart from the root "Experiment" instead of
        ' numbering on top of its old suffix.
        If stripFinalSuffix Then
            prefix = Str.StripFinalSuffix(prefix, separator)
        End If
        ' With Nothing or an empty array the prefix is returned without numbering.
        If Not (existing Is Nothing) Then
            Do
                name = prefix
                ' The suffix is i + 1, so the first numbered name is "prefix 2", never "prefix 1":
                ' the bare prefix counts as the first.
                If i > 0 Then
                    name &= separator & (i + 1).ToString
                End If
                Shall = False
                ' Each try rescans the whole array; the comparison ignores case, so "experiment"
                ' also blocks "Experiment".
                For Each temp As String In existing
                    If String.Compare(name, temp, True) = 0 Then
                        '' String present in existing
                        '' Increment the numeric suffix and retry
                        Shall = True
                        i += 1
                        Exit For
                    End If
                Next
            Loop While Shall
        Else
            '' There is no existing array
            '' Return the prefix
            name = prefix
        End If
        Return name
    End Function
    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Create a new name appending to prefix string a _
    ''' progressive numerical suffix 1..n with all digits, so that _
    ''' the newly created names is nownere contained in a _
    ''' string array of the other existing names.
    ''' </summary>
    ''' <param name="prefix">Common prefix for all names. If existing names contain _
    ''' numbers, this number are considered to differenciate the prefix.</param>
    ''' <param name="existing">Collection of string with existing names.</param>
    ''' <param name="stripFinalDigits">True if final digits are removed from prefix.</param>
    ''' <param name="separator">Separator charcacter(s) to be interposed between root and number.</param>
    ''' <returns>The new name</returns>
    ''' <remarks>If the collection count is 0, a new collection is created and filled with the items _
    ''' in the input collection. If such string count (maybe reduced by removing void _
    ''' strings) is 0, the internal string array is assumed void and is set to Nothing_
    ''' before calling the string array version of this function.</remarks>
    ''' See Also <seealso cref="CreateNewName(String, String(), Boolean, String)"/>
    Public Shared Function CreateNewName(ByVal prefix As String, ByVal existing As ICollection,
                            Optional ByVal stripFinalDigits As Boolean = True,
                            Optional ByVal separator As String = " ") As String
        Dim i As Integer
        Dim temp As Object
        Dim tStrings() As String = Nothing

        If Not (existing Is Nothing) Then
            If existing.Count > 0 Then
                ReDim tStrings(existing.Count - 1)
                ' Nothing items are skipped and the others converted with ToString; i counts the
                ' kept ones.
                For Each temp In existing
                    If Not (temp Is Nothing) Then
                        tStrings(i) = temp.ToString
                        i += 1
                    End If
                Next temp
                ' The array is shrunk to the kept items; if none were kept it becomes Nothing, so
                ' the array version returns the prefix without numbering.
                If i > 0 Then
                    If i < existing.Count Then
                        ReDim Preserve tStrings(i - 1)
                    End If
                Else
                    tStrings = Nothing
                End If
            End If
        End If
        Return CreateNewName(prefix, tStrings, stripFinalDigits, separator)
    End Function

    ''' <summary>
    ''' In a string extracts and eventually strips final suffix 
    ''' </summary>
    ''' <param name="name">the input string.</param>
    ''' <param name="separator">Separator character(s) (default is space).</param>
    ''' <returns>The stripped string.</returns>
    ''' <remarks>The supposed format is AN, where A is a string of arbitrary characters, _
    ''' Even N =will be not considered) which be the character(s) suffix and N is a numeric string _
    ''' with - or _ - . The suffix is therefore defined as the last occurance of the character(s) _
    ''' as a separator. It can be coincident with the whole string or with 1. <code>
    ''' Dim b as string
    ''' a = StripFinalSuffix("Experiement 1") ' a = "Experiement"
    ''' a = StripFinalSuffix("ILAnalysis2", "") ' a = "ILAnalysis2" - No separator: not stripped
    ''' The function does not check that A is not a numeric string: in such case the name is unchanged: _
    ''' b = StripFinalSuffix("Experiement 1 2") ' a = "Experiement 1 2"
    ''' </code></remarks>
    Public Shared Function StripFinalSuffix(ByVal name As String, _
                                            Optional ByVal separator As String = " ") As String
        Dim i, l As Integer

        If separator Is Nothing OrElse separator.Length = 0 Then
            Return name
        End If
        i = InStrRev(name, separator)
        ' No separator (0) or a separator as first character leaves the name as is, so the root is
        ' never empty.
        If i <= 1 Then
            Return name
        End If
        '..here i is after first character of string and l is after last
        For l = i + separator.Length To name.Length
            Select Case Asc(Mid(name, l, 1))
                Case 45, 48 To 57 '" - " or "0-9"

                Case Else
                    Return name
            End Select
        Next
        ' Only the last suffix is removed: "Experiment 1 2" gives "Experiment 1".
        Return Left(name, i - 1)
    End Function


    '---------------------------------------------------------------------------
    ''' <summary>Declare left or right string padding</summary>
    ''' <remarks></remarks>
    Public Enum AlignCodes
        Left = 0
        Right = 1
    End Enum


End Class
