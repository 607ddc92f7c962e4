' Serves as the base for formatters that write XSLT stylesheet text to a StreamWriter. Chunks are
' wrapped in xsl:text, and content is escaped for XML, with runs of double spaces turned into
' non-breaking space entities. The shared helpers build the XSLT fragment for a table cell:
' GetNodeText chooses the source value and a character width, and GetFormattedValue picks between
' padding expressions, calls to named formatting templates and plain value-of elements. That
' choice depends on whether the formatter truncates and whether the value is a number.
' NumberPackaging supplies the decimal pattern used in format strings.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Printing
Imports System.IO

Public MustInherit Class XSLTFormatterBase
	Inherits FormatterBase

	''' <summary>
	''' The writer is stored as Object and cast to StreamWriter on each use, so a writer of another
	''' type fails at the first write.
	''' </summary>
	Private _writer As Object

	Public Sub New(ByVal writer As Object, ByVal data As PageData)
		Me._writer = writer
		Me.SetPageData(data)

	End Sub

	Protected ReadOnly Property Writer() As StreamWriter
		Get
			Return CType(Me._writer, StreamWriter)
		End Get
	End Property

	Public MustOverride ReadOnly Property OutputMethod() As String

	Public Overrides ReadOnly Property HasDirectCreation() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property HasXSLTCreation() As Boolean
		Get
			Return True
		End Get
	End Property

#Region " Low level helpers "

	Protected Overrides Sub WriteChunk(ByVal text As String)
		' Wrapping in xsl:text keeps the text, including its whitespace, literal in the stylesheet
		' output.
		CType(Me._writer, StreamWriter).Write("<xsl:text>" & text & "</xsl:text>")
	End Sub
	Protected Overrides Sub WriteChunkLine(ByVal text As String)
		CType(Me._writer, StreamWriter).WriteLine("<xsl:text>" & text & "</xsl:text>")
	End Sub

	Protected Overrides Function GetCleanedText(ByVal text As String, ByVal codification As TextCoding) As String
		Return XSLTFormatterBase.TransformReservedChars(text)
	End Function

	''' <summary>
	''' Escapes "&amp;" before the other replacements so the ampersands of entities added afterwards
	''' are not escaped again. Nothing or empty text is returned as is.
	''' </summary>
	Private Shared Function TransformReservedChars(ByVal text As String) As String
		If text Is Nothing OrElse text.Length = 0 Then
			Return text
		End If
		text = text.Replace("&", "&amp;")
		text = text.Replace("<", "&lt;")
		text = text.Replace(">", "&gt;")
		text = text.Replace("""", "&quot;")
		text = text.Replace("‘", "&#8216;")
		text = text.Replace("’", "&#8217;")
		text = text.Replace("°", "&deg;")
		text = text.Replace("à", "&agrave;")
		text = text.Replace("è", "&egrave;")
		text = text.Replace("é", "&eacute;")
		text = text.Replace("È", "&Egrave;")
		text = text.Replace("ì", "&igrave;")
		text = text.Replace("ò", "&ograve;")
		text = text.Replace("ù", "&ugrave;")
		Return ReplaceSpaces(text)
	End Function

	''' <summary>
	''' Repeats until a pass changes nothing. For "a   b", the first pass gives
	''' "a&amp;nbsp;&amp;nbsp; b" and the second finds no change, so a leftover odd space stays a
	''' plain space.
	''' </summary>
	Private Shared Function ReplaceSpaces(ByVal text As String) As String
		Dim t As String = text
		Dim success As Boolean
		Do
			t = Replace(t, "  ", "&nbsp;&nbsp;")
			success = String.Compare(text, t) <> 0
			text = t
		Loop While success
		Return t
	End Function

	Friend Shared Function Transform(ByVal text As String) As String
		Return XSLTFormatterBase.TransformReservedChars(text)
	End Function

	''' <summary>
	''' Static text is placed inside an XPath '...' literal, so apostrophes are replaced by the
	''' right single quote entity.
	''' </summary>
	Private Shared Function TransformReservedDelimiters(ByVal text As String) As String
		If text Is Nothing OrElse text.Length = 0 Then
			Return text
		End If
		text = text.Replace("'", "&#8217;")
		Return text
	End Function

#End Region

	''' <summary>
	''' Field uses the node's field path; inside a group, the group name and the separator after it
	''' are stripped, so group "order" and field "order/price" leave "price". For formatters that do
	''' not truncate, the character width is estimated from the font size; otherwise AssignedWidth
	''' is already a character count.
	''' </summary>
	Friend Shared Function GetNodeText(ByVal formatter As FormatterBase, ByVal node As ColumnNode, ByVal fill As TableFill, Optional ByVal staticText As String = Nothing, _
		Optional ByVal inGroup As Boolean = False, Optional ByVal groupField As String = Nothing, Optional ByVal firstItem As Boolean = False) As String
		Dim raw As String = ""
		Dim price_width As Double = 0.75
		Dim charsWidth As Double
		Select Case fill
			Case TableFill.Field
				raw = node.Field
				If inGroup AndAlso groupField IsNot Nothing AndAlso groupField.Length > 0 Then
					raw = Mid(raw, Len(groupField) + 2)
				End If
			Case TableFill.CustomField
				raw = staticText
			Case TableFill.StaticA
				raw = staticText
			Case TableFill.Empty
				raw = ""
		End Select
		If Not formatter.NeedsTruncation AndAlso node.CellStyle IsNot Nothing AndAlso node.CellStyle.FontSize > 0 Then
			' Example: AssignedWidth 50 with ConvertLength(1) = 1 gives 50 mm, and times 72/25.4
			' about 141.7 points. At font size 10, each character is taken as 0.75*10 = 7.5
			' points, so 18.9 floors to 18.
			charsWidth = System.Math.Floor(node.AssignedWidth / formatter.ConvertLength(1.0R) * 72 / 25.4 / (price_width * node.CellStyle.FontSize)) 'Valid for our purposes
		Else
			charsWidth = node.AssignedWidth
		End If
		Dim result As String = XSLTFormatterBase.GetFormattedValue(formatter, fill, raw, CInt(charsWidth), node.Content = ColumnNode.ContentType.Number, node.Formatting)
		' For the first item of a group, the fragment is wrapped in a for-each over the group's
		' first item, with "/" added only when the group path is non-empty.
		If firstItem Then
			If groupField.Length > 0 Then
				groupField &= "/"
			End If
			If formatter.HasXSLTCreation Then
				result = "<xsl:for-each select=""" & groupField & "item[1]"">" & result & "</xsl:for-each>"
			End If
		End If
		Return result

	End Function


	''' <summary>
	''' Numbers without a format string get six decimals, "#0.000000". Truncating formatters pad or
	''' cut each value to width inside XPath; the others emit value-of elements or the smart_format
	''' template call. Empty cells give padded spaces when truncating and an empty string otherwise.
	''' </summary>
	Friend Shared Function GetFormattedValue(ByVal formatter As FormatterBase, ByVal fill As TableFill, ByVal field As String, ByVal width As Integer, ByVal isNumber As Boolean, ByVal formatting As String) As String
		Dim factor As Double
		Dim text As String = ""
		Dim useSmartFormatting As Boolean = True
		Dim decimalFormat As String = formatting
		If isNumber Then
			factor = 1.0R
			If formatting Is Nothing OrElse formatting.Length = 0 Then
				Dim d As Integer = 6 'automatic number computation
				decimalFormat = NumberPackaging.GetDecimalFormatting(d)
			End If
		End If

		If formatter.NeedsTruncation Then
			Select Case fill
				Case TableFill.Empty
					text = GetStandardPadFormat("", width)

				Case TableFill.CustomField, TableFill.Field
					If useSmartFormatting Then
						If isNumber Then
							text = GetSmartRPadFormat(field, factor, decimalFormat, width)
						Else
							text = GetStandardPadFormat(field, width)
						End If
					Else
						If isNumber Then
							field = _
							"format-number(" & field & ",'" & decimalFormat & "')"
						End If
						text = GetStandardPadFormat(field, width)
					End If

				Case TableFill.StaticA
					If Not formatter.HasXSLTCreation Then
						text = field
					Else
						' Quoting makes the static text an XPath string literal inside the padding
						' expression.
						text = GetStandardPadFormat("'" & TransformReservedDelimiters(field) & "'", width)
					End If

			End Select
		Else
			'No horiz trimming needed for reports (e.g. html)
			Select Case fill
				Case TableFill.CustomField, TableFill.Field
					If useSmartFormatting Then
						If isNumber Then
							text = GetSmartFormat(field, factor, decimalFormat, width)
						Else
							text = "<xsl:value-of select=""" & field & """/>" & vbCrLf
						End If
					Else
						If isNumber Then
							field = _
							"format-number(" & field & ",'" & decimalFormat & "')"
						End If
						text = "<xsl:value-of select=""" & field & """/>"
					End If

				Case TableFill.StaticA
					If formatter.HasXSLTCreation Then
						text = "<xsl:text>" & field & "</xsl:text>" & vbCrLf
					Else
						text = field
					End If

				Case TableFill.Empty

			End Select
		End If
		Return text
	End Function

	''' <summary>
	''' Emits a call to the named template smart_rpadformat with the value, factor and format
	''' parameters; a negative maxlen omits the maxlen and spaces parameters.
	''' </summary>
	Private Shared Function GetSmartRPadFormat(ByVal field As String, ByVal factor As Double, ByVal numberFormat As String, ByVal maxlen As Integer) As String
		Dim str As String = "<xsl:call-template name=""smart_rpadformat"">" & vbCrLf
		str &= "<xsl:with-param name=""value"" select=""" & field & """/>" & vbCrLf
		str &= "<xsl:with-param name=""factor"" select=""" & ObraNor.Str.ForcePoint(factor) & """/>" & vbCrLf
		str &= "<xsl:with-param name=""format"" select=""'" & numberFormat & "'""/>" & vbCrLf
		If maxlen >= 0 Then
			str &= "<xsl:with-param name=""maxlen"" select=""" & maxlen & """/>" & vbCrLf
			str &= "<xsl:with-param name=""spaces"" select=""'" & New String(" "c, maxlen) & "'""/>"
		End If
		str &= "</xsl:call-template>"
		Return str
	End Function

	Private Shared Function GetSmartFormat(ByVal field As String, ByVal factor As Double, ByVal numberFormat As String, ByVal maxlen As Integer) As String
		Dim str As String = "<xsl:call-template name=""smart_format"">" & vbCrLf
		str &= "<xsl:with-param name=""value"" select=""" & field & """/>" & vbCrLf
		str &= "<xsl:with-param name=""factor"" select=""" & ObraNor.Str.FormatReal(factor, 30, 20, ObraNor.Str.AlignCodes.Left, True, True) & """/>" & vbCrLf
		str &= "<xsl:with-param name=""format"" select=""'" & numberFormat & "'""/>" & vbCrLf
		str &= "<xsl:with-param name=""maxlen"" select=""" & maxlen & """/>" & vbCrLf
		str &= "</xsl:call-template>" & vbCrLf
		Return str
	End Function

	''' <summary>
	''' Appends maxlen spaces to the value and keeps the first maxlen characters, so with maxlen 5 a
	''' value "ab" becomes "ab   ". A non-positive maxlen is treated as 0, which selects an empty
	''' string; an empty field yields just the spaces literal.
	''' </summary>
	Private Shared Function GetStandardPadFormat(ByVal field As String, ByVal maxlen As Integer) As String
		Dim spaces As String
		If maxlen > 0 Then
			spaces = New String(" "c, maxlen)
		Else
			spaces = ""
			maxlen = 0
		End If
		Dim s As String
		If field IsNot Nothing AndAlso field.Length > 0 Then
			s = "<xsl:value-of select=""substring(concat(" & field & ",'" & spaces & "'),1," & maxlen & ")""/>"
		Else
			s = "<xsl:value-of select=""'" & spaces & "'""/>"
		End If
		Return s
	End Function

End Class

Public Class NumberPackaging

	'Popular numbers will be wrapped in separate tags if an evaluation script is used
	Private Const SeparatorTag As String = "|"
	Private Const MeasureUnitTag As String = "MU"
	Private Const GreatnessCodeTag As String = "GC"

	''' <summary>
	''' For example, 2 gives "#0.00", while zero or a negative count gives "#0" with no decimal
	''' part.
	''' </summary>
	Friend Shared Function GetDecimalFormatting(ByVal decimalDigits As Integer) As String
		If decimalDigits > 0 Then
			Return "#0." & New String("0"c, decimalDigits)
		Else
			Return "#0"
		End If
	End Function

	''' <summary>
	''' Returns the 1-based position of the first ".", or 0 when there is none, so "#0.00" gives 3.
	''' </summary>
	Friend Shared Function GetFinalFormattingDecimals(ByVal formatting As String) As Integer
		Dim p As Integer = InStr(formatting, ".")
		Dim factor As Double
		If p > 0 Then
			factor = 10 ^ (p - formatting.Length)
		Else
			factor = 1
		End If
		Return p
	End Function

End Class
