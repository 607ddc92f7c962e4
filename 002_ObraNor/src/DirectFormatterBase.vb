''' <summary>
''' Turns a column value into the text a formatter writes for a cell. GetNodeText estimates how many
''' characters fit in the column and passes that to GetFormattedValue, which formats the value as a
''' number or as text. When the formatter's NeedsTruncation is set, the output is padded or cut to
''' that character count. Otherwise the width only feeds the number formatting, and the result is
''' trimmed so it may run past the column edge.
''' </summary>
Public Class DirectFormatterBase
    'This class is here as a helper class for formatters.

    'This routine formats the text in the node. This routine only applies to columns, not to groups, cell, and literals.
    Friend Shared Function GetNodeText(ByVal formatter As FormatterBase, ByVal node As ColumnNode, _
                 ByVal value As Object, _
                    Optional ByVal staticText As String = Nothing, _
                    Optional ByVal inGroup As Boolean = False, _
                    Optional ByVal groupField As String = Nothing, _
                    Optional ByVal firstItem As Boolean = False) As String

        ' Assumes an average character is three quarters of the font size wide.
        Dim percentFill As Double = 3 / 4 '75%
        Dim column1CharsWide As Double
        ' The estimate is only made when content may spill over and a positive font size is known;
        ' otherwise AssignedWidth is used directly as the character count.
        If (Not formatter.NeedsTruncation AndAlso Not node.CellStyle Is Nothing AndAlso node.CellStyle.FontSize > 0) Then
            ' 72/25.4 is points per millimetre. Example: if AssignedWidth / ConvertLength(1) is 50
            ' and the font size is 10, then 50 * 72 / 25.4 = 141.7, and dividing by 7.5 gives
            ' 18.9, floored to 18 characters.
            column1CharsWide = System.Math.Floor(node.AssignedWidth / formatter.ConvertLength(1) * 72.0 / 25.4 / (percentFill * node.CellStyle.FontSize))
        Else
            column1CharsWide = node.AssignedWidth
        End If

        ' Only columns with Number content are formatted as numbers; all other content goes
        ' through the text branch.
        Dim result As String = GetFormattedValue(formatter, value, CInt(column1CharsWide), _
                                                 node.Content = ColumnNode.ContentType.Number, node.Formatting)

        Return result
    End Function

    Friend Shared Function GetFormattedValue(ByVal formatter As FormatterBase, _
                                             ByVal value As Object, _
                                             ByVal width As Integer, _
                                              ByVal isNumber As Boolean, _
                                               ByVal formatting As String) As String

        Dim decimals As Integer
        Dim factor As Double
        Dim asIs As Boolean = True
        ' Numbers get 6 decimals when no formatting string is given, otherwise the count
        ' NumberPackaging derives from it; for text the decimals play no part.
        If isNumber Then
            factor = 1.0
            If formatting Is Nothing OrElse formatting.Length = 0 Then
                decimals = 6
            Else
                decimals = NumberPackaging.GetFinalFormattingDecimals(formatting)
            End If
        Else
            decimals = 0
        End If

        Dim result As String

        ' Truncating output keeps every cell exactly width characters so columns line up; a
        ' missing value becomes width spaces.
        If formatter.NeedsTruncation Then
            If isNumber Then
                If value Is Nothing Then
                    result = Space(width)
                Else
                    If Not value Is Nothing Then
                        ' CDbl raises an exception if the value cannot be converted to a Double.
                        result = Str.FormatReal(factor * CDbl(value), _
                          width, decimals, Str.AlignCodes.Right, False, False)
                    Else
                        result = Space(width) 'need one here, none specified
                    End If
                End If
            Else
                If value Is Nothing Then
                    result = Space(width)
                Else
                    Dim text As String
                    If Not value Is Nothing Then
                        text = CStr(value)
                    Else
                        text = ""
                    End If
                    ' Example with width 5: "Hello World" is cut to "Hello", and "Hi" is padded
                    ' with three spaces.
                    If (text.Length >= width) Then
                        result = text.Substring(0, width)
                    Else
                        result = text
                    End If

                    If (text.Length < width) Then
                        result = result & Space(width - text.Length) 'pad out the field width
                    End If
                End If
            End If

        Else
            'OK to push past column boundaries.
            If isNumber Then
                ' Without truncation a missing value yields an empty string rather than blanks.
                If value Is Nothing Then
                    result = ""
                Else

                    If Not value Is Nothing Then
                        ' Trim$ removes the alignment padding so the number takes only its own
                        ' width.
                        result = Trim$(Str.FormatReal(factor * CDbl(value), _
                              width, decimals, Str.AlignCodes.Right, False, False))
                    Else
                        result = "" 'omit the blank
                    End If
                End If
            Else
                If value Is Nothing Then
                    result = ""
                Else
                    If Not value Is Nothing Then
                        ' Text is passed through whole, whatever its length.
                        result = CStr(value)
                    Else
                        result = ""
                    End If
                End If
            End If
        End If

        Return result
    End Function
End Class
