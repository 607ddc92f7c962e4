' Renders report content as plain monospaced text written straight to the StreamWriter, overriding
' the XSLT base's chunk writers so text is not wrapped in xsl:text elements. Lengths are mapped to
' character columns from the page data's paper width, margins and CharsPerLine, and text is
' cleaned by replacing accented and special characters with ASCII approximations. Tables are drawn
' with "|" separators, "+" intersections and "-" rules: a header is written as one line per column
' depth, then closed by a rule line whose segments follow the same visibility rules so the borders
' line up. Tab stops cycle through TabWidths, ending a line after the last one.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO


Public Class PlainTextFormatter
	Inherits XSLTFormatterBase

#Region " Initialization "

	Public Sub New(ByVal writer As StreamWriter, ByVal data As PageData)
		MyBase.New(writer, data)
	End Sub

#End Region

#Region " Capability checks "

	Public Const USES_DIRECT_OUTPUT As Boolean = True

	Public Overrides ReadOnly Property OutputMethod() As String
		Get
			Return "text"
		End Get
	End Property

	''' <summary>
	''' Returning False makes the shared helpers in XSLTFormatterBase emit plain values instead of
	''' xsl elements where they test this flag, for example for StaticA text.
	''' </summary>
	Public Overrides ReadOnly Property HasXSLTCreation() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overrides ReadOnly Property HasRowSpan() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' True makes GetNodeText use AssignedWidth directly as a character count, and makes
	''' GetFormattedValue pad or cut each value to that width.
	''' </summary>
	Public Overrides ReadOnly Property NeedsTruncation() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property HasPictures() As Boolean
		Get
			Return False
		End Get
	End Property

#End Region

#Region " Main navigation "

	Public Overrides Function GetPageWidth() As Double
		' Widths for this formatter are counted in characters, so the page width is the configured
		' characters per line.
		Return PageData.CharsPerLine
	End Function

	''' <summary>
	''' Scales a length in millimetres to characters across the printable width. Example: paper
	''' width 210 and margins of 100 and 100 hundredths of an inch give 200*25.4/100 = 50.8, rounded
	''' to 51, leaving 159 mm; with 80 chars per line, v = 50 becomes 50*80/159, about 25.2. Results
	''' above CharsPerLine are clamped to it.
	''' </summary>
	Public Overrides Function ConvertLength(ByVal v As Double) As Double
		Dim totalmmw As Double = PageData.PaperSize.Width
		totalmmw = totalmmw - CInt((Me.PageData.Margins.Left + Me.PageData.Margins.Right) * 25.4 / 100)
		Dim a As Double = v * Me.PageData.CharsPerLine / totalmmw
		If a > Me.PageData.CharsPerLine Then a = Me.PageData.CharsPerLine
		Return a
	End Function

	Public Overrides Sub WriteDocumentHeader()
	End Sub

	Public Overrides Sub WriteDocumentFooter()
		' Ends the document with a line that holds a single space.
		Me.Writer.WriteLine(" ")
	End Sub

#End Region

#Region " Writing "

	Public Overrides Sub WriteParagraph(ByVal text As String)
		Me.WriteChunk(GetCleanedText(text) & NewLineChar())
	End Sub
	Public Overrides Sub WriteParagraph(ByVal text As String, ByVal style As TextStyle)
		Me.WriteParagraph(text)
	End Sub
	Public Overrides Sub WriteParagraph(ByVal text As String, ByVal style As TextStyle, ByVal coding As TextCoding)
		Me.WriteChunk(GetCleanedText(text) & NewLineChar())
	End Sub

	Public Overrides Sub WriteText(ByVal text As String, Optional ByVal newLine As Boolean = False)
		Dim T As String = GetCleanedText(text)
		If newLine Then
			' WriteChunkLine adds the writer's own line terminator after this CRLF, so newLine =
			' True leaves an empty line after the text.
			Me.WriteChunkLine(T & NewLineChar())
		Else
			Me.WriteChunk(T)
		End If
	End Sub

	Public Overrides Sub WriteStyledText(ByVal text As String, ByVal style As TextStyle, ByVal coding As TextCoding)
		Me.WriteText(text)
	End Sub

	Public Overrides Sub WriteStyledRaw(ByVal raw As String, ByVal style As TextStyle, Optional ByVal newLine As Boolean = False)
		' Raw output bypasses cleaning and is written unchanged.
		Me.Writer.Write(raw)
		If newLine Then Me.WriteNewLine()
	End Sub

	Public Overrides Sub WriteRaw(ByVal raw As String)
		Me.Writer.Write(raw)
	End Sub

	Public Overrides Sub WriteNewPage()
		' A page break is shown as three line breaks.
		Me.WriteText(NewLineChar() & NewLineChar() & NewLineChar())
	End Sub
	Public Overrides Sub WriteNewHorizontalBar()
		Dim x As String = ""
		' The rule is exactly CharsPerLine dashes long; zero or a negative value gives an empty
		' line.
		For i As Integer = 1 To Me.PageData.CharsPerLine
			x &= "-"
		Next
		Me.Writer.WriteLine(x)
	End Sub

	Public Overrides Sub WriteNewLine()
		Me.WriteText(NewLineChar())
	End Sub

	''' <summary>
	''' Writes one text line per column depth, from 0 to maxDepth. On line r, a visible column at
	''' depth r writes its padded header. A visible leaf above that depth (depth &lt; r, no visible
	''' children) writes a blank cell of its own width so the columns below stay aligned. Each line
	''' repeats the columns ItemsCountPerRow times, separated by the interspace, and the closing
	''' rule follows the deepest line. Nothing is written without a packager and its columns.
	''' </summary>
	Public Overrides Sub WriteTableHeader()
		If True Then
			Dim index, j As Integer
			Dim col As ColumnNode
			Dim nodeDepth As Integer
			If Me.Packager IsNot Nothing AndAlso Me.Packager.Columns IsNot Nothing Then
				Dim maxDepth As Integer = Packager.GetMaximumDepth()
				For r As Integer = 0 To maxDepth
					Me.WriteTableHeaderStart()
					For j = 1 To Me.ItemsCountPerRow
						If j > 1 Then
							Me.WriteTableHeaderRowItemInterspace()
						End If
						For index = 0 To Me.Packager.Count - 1
							col = Me.Packager.Item(index)
							nodeDepth = Me.Packager.GetNodeDepth(index)
							If col.Visible Then
								If nodeDepth = r Then
									Me.WriteTableHeaderRowItem(col)
								ElseIf nodeDepth < r AndAlso col.VisibleChildrenCount = 0 Then
									WritePaddedItem(col.AssignedWidth, "", ParagraphAlignmentCodes.Left)
									Me.WriteChunk(VerticalSymbol)
								End If
							End If
						Next
					Next
					Me.WriteTableHeaderRowEnd()
					If r = maxDepth Then Me.WriteTableHeaderEnd()
				Next
			End If
		End If
	End Sub

	Public Overrides Sub WriteTableHeaderStart()
		MyBase.WriteTableHeaderStart()
		Me.WriteTableHeaderRowStart()
	End Sub

	''' <summary>
	''' Draws the rule under the header: a "+", then for each repetition an interstitial segment
	''' (from the second repetition on) and one segment per column, followed by a line break.
	''' </summary>
	Public Overrides Sub WriteTableHeaderEnd()
		Dim col As ColumnNode
		Dim maxDepth As Integer
		Dim cols As System.Collections.IEnumerable = Nothing
		If Me.Packager IsNot Nothing Then
			cols = Me.Packager.Columns
			maxDepth = Me.Packager.GetMaximumDepth()
		End If
		If cols IsNot Nothing Then
			Me.WriteTableHeaderLastRowStart()
			For j As Integer = 1 To Me.ItemsCountPerRow
				If j > 1 Then
					col = Me.GetInterstitialNode()
					If col IsNot Nothing Then
						Me.WriteTableHeaderLastRowItem(col)
					End If
				End If
				For Each col In cols
					Me.WriteTableHeaderLastRowItem(col)
				Next
			Next
		End If

		Me.WriteChunkLine("")
	End Sub

	Public Overrides Sub WriteTableHeaderRowStart()
		Me.WriteChunk(Me.VerticalSymbol)
	End Sub

	Public Overrides Sub WriteTableHeaderRowItemInterspace()
		Dim k As Integer = 0
		' The interspace applies only when the style asks for several items per row with a
		' positive interspace; otherwise nothing is written.
		If Me.TableStyle IsNot Nothing AndAlso Me.TableStyle.UseItemInterspace AndAlso Me.TableStyle.UseMoreItemsPerRow AndAlso Me.TableStyle.ItemInterspace > 0 AndAlso Me.TableStyle.ItemsCountPerRow > 1 Then
			' k is the interspace width in characters; k-1 spaces plus "|" fill exactly k columns,
			' so k = 3 writes two spaces and then "|".
			k = CInt(Me.ConvertLength(Me.TableStyle.ItemInterspace))
			If k > 1 Then
				Me.WriteChunk(Space(k - 1))
			End If
			If k > 0 Then
				Me.WriteChunk(Me.VerticalSymbol)
			End If
		End If
	End Sub

	Public Overrides Sub WriteTableHeaderRowItem(ByVal node As ColumnNode)
		MyBase.WriteTableHeaderRowItem(node)
		Dim alignment As ParagraphAlignmentCodes
		If node.HeaderStyle IsNot Nothing Then alignment = node.HeaderStyle.Alignment Else alignment = ParagraphAlignmentCodes.Left
		WritePaddedItem(node.AssignedWidth, node.ShownHeader, alignment)
		Me.WriteChunk(Me.VerticalSymbol)
	End Sub

	Public Overrides Sub WriteTableHeaderRowEnd()
		MyBase.WriteTableHeaderRowEnd()
		Me.WriteChunk(NewLineChar())
	End Sub

	Public Overrides Sub WriteTableHeaderLastRowStart()
		Me.WriteChunk(Me.IntersectionSymbol)
	End Sub

	''' <summary>
	''' A segment is written for interstitial nodes and for visible columns that own a bottom cell:
	''' those at maximum depth, or leaves above it, matching the rule in WriteTableHeader. Columns
	''' with visible children get no segment, because their children's segments cover that width.
	''' </summary>
	Public Overrides Sub WriteTableHeaderLastRowItem(ByVal node As ColumnNode)
		Dim nodeDepth, maxDepth As Integer
		Dim text As String = Nothing
		Dim isInterstitial As Boolean = IsInterstitialNode(node)
		Dim canWrite As Boolean
		If isInterstitial Then
			canWrite = True
		Else
			If Me.Packager IsNot Nothing Then
				With Me.Packager
					maxDepth = .GetMaximumDepth()
					nodeDepth = .GetNodeDepth(.IndexOf(node))
				End With
			End If
			canWrite = node.Visible AndAlso (nodeDepth = maxDepth OrElse nodeDepth < maxDepth AndAlso node.VisibleChildrenCount = 0)
		End If
		If canWrite Then
			Dim w As Integer = node.AssignedWidth
			If w > 0 Then
				If isInterstitial Then
					' Interstitial gaps are filled with spaces rather than dashes, so the rule
					' breaks between repeated item groups.
					text &= Space(w)
				Else
					text &= New String(CChar(HorizontalSymbol), w)
				End If
			End If
			text &= Me.IntersectionSymbol
		End If
		Me.WriteChunk(text)
	End Sub

	Public Overrides Sub WriteTableEnd()
		Me.WriteChunk(NewLineChar())
	End Sub

	Public Overrides Sub WriteTableRowItemInterspace()
		Dim k As Integer = 0
		If Me.TableStyle IsNot Nothing AndAlso Me.TableStyle.UseItemInterspace AndAlso Me.TableStyle.UseMoreItemsPerRow AndAlso Me.TableStyle.ItemInterspace > 0 AndAlso Me.TableStyle.ItemsCountPerRow > 1 Then
			k = CInt(Me.ConvertLength(Me.TableStyle.ItemInterspace))
		End If
		If k > 1 Then
			Me.WriteChunk(Space(k - 1))
		End If
		If k > 0 Then
			Me.WriteChunk(Me.VerticalSymbol)
		End If
	End Sub

	Public Overrides Sub WriteTableRowStart()
		Me.WriteChunk(MyClass.VerticalSymbol)
	End Sub

	Public Overrides Sub WriteTableRowEnd()
		Me.WriteChunk(NewLineChar())
	End Sub

	''' <summary>
	''' Header cells take their alignment from HeaderStyle and data cells from CellStyle, and any
	''' missing style falls back to left. A Nothing node gives a zero-width cell, so only the "|"
	''' appears.
	''' </summary>
	Public Overrides Sub WriteTableRowItem(ByVal node As ColumnNode, ByVal isHeader As Boolean, ByVal text As String, ByVal coding As TextCoding)
		Dim alignment As ParagraphAlignmentCodes
		alignment = ParagraphAlignmentCodes.Left
		If node IsNot Nothing Then
			If isHeader Then
				If node.HeaderStyle IsNot Nothing Then alignment = node.HeaderStyle.Alignment
			ElseIf node.CellStyle IsNot Nothing Then
				alignment = node.CellStyle.Alignment
			End If
		End If
		WritePaddedItem(If(node IsNot Nothing, node.AssignedWidth, 0), GetCleanedText(text), alignment)
		Me.WriteChunk(Me.VerticalSymbol)
	End Sub

#End Region

#Region " Style "

	''' <summary>
	''' Borders and column gaps each take one character in plain text.
	''' </summary>
	Public Overrides Function GetTableBorderWidth() As Double
		Return 1.0R
	End Function

	Public Overrides Function GetTableIntercolumnWidth() As Double
		Return 1.0R
	End Function

#End Region

#Region " Low level helpers "

	''' <summary>
	''' Writes the text as is, where the base class would wrap it in xsl:text.
	''' </summary>
	Protected Overrides Sub WriteChunk(ByVal text As String)
		Me.Writer.Write(text)
	End Sub
	Protected Overrides Sub WriteChunkLine(ByVal text As String)
		Me.Writer.WriteLine(text)
	End Sub

	Private Function NewLineChar() As String
		Return Constants.vbCrLf
	End Function

#End Region

#Region " String singleton "

	Private Function VerticalSymbol() As String
		Return "|"
	End Function
	Private Function HorizontalSymbol() As String
		Return "-"
	End Function
	Private Function IntersectionSymbol() As String
		Return "+"
	End Function

	''' <summary>
	''' Fits text into exactly fixedWidth characters. For every alignment, longer text is cut from
	''' the right and shorter text is padded. Centering puts the odd extra space on the right: width
	''' 10 and "abc" give 3 spaces, "abc", then 4 spaces. A width of 0 yields an empty string.
	''' Alignments outside these four cases pass the text through unpadded.
	''' </summary>
	Private Sub WritePaddedItem(ByVal fixedWidth As Integer, ByVal text As String, ByVal alignment As ParagraphAlignmentCodes)
		Dim w As Integer
		w = fixedWidth
		Select Case alignment
			Case ParagraphAlignmentCodes.Left, ParagraphAlignmentCodes.Justify
				If w > 0 Then
					If text.Length >= w Then
						text = text.Substring(0, w)
					Else
						text = text.PadRight(w)
					End If
				Else
					text = Space(w)
				End If

			Case ParagraphAlignmentCodes.Right
				If w > 0 Then
					If text.Length >= w Then
						text = text.Substring(0, w)
					Else
						text = text.PadLeft(w)
					End If
				Else
					text = Space(w)
				End If

			Case ParagraphAlignmentCodes.Center
				If w > 0 Then
					If text.Length >= w Then
						text = text.Substring(0, w)
					Else
						Dim leftPad As Integer = (w - text.Length) \ 2
						text = Space(leftPad) & text & Space(w - leftPad - text.Length)
					End If
				Else
					text = Space(w)
				End If

		End Select
		Me.WriteChunk(text)
	End Sub

	Protected Overrides Function GetCleanedText(ByVal text As String, ByVal codification As TextCoding) As String
		Return MyClass.Transform(text)
	End Function

	''' <summary>
	''' Maps characters the plain output cannot show to ASCII. Accented vowels become the base
	''' letter followed by an apostrophe (é becomes e'), the degree sign becomes ".", superscripts
	''' become "*", curly quotes become straight apostrophes and ø becomes "d". Nothing becomes an
	''' empty string.
	''' </summary>
	Friend Shared Function Transform(ByVal text As String) As String
		If text IsNot Nothing Then
			text = text.Replace("°", ".")
			text = text.Replace("²", "*")
			text = text.Replace("³", "*")
			text = text.Replace("È", "E'")
			text = text.Replace("à", "a'")
			text = text.Replace("è", "e'")
			text = text.Replace("é", "e'")
			text = text.Replace("ì", "i'")
			text = text.Replace("ò", "o'")
			text = text.Replace("ø", "d")
			text = text.Replace("ù", "u'")
			text = text.Replace("‘", "'")
			text = text.Replace("’", "'")
			Return text
		Else
			Return ""
		End If
	End Function

#End Region

#Region " Tabs "

	Public Overrides Sub WriteTabbedText(ByVal text As String)
		WriteTabbedText(text, Nothing)
	End Sub

	''' <summary>
	''' Writes the text as one tab cell, padded or cut to the current tab's width converted to
	''' characters, then advances. When the index reaches TabWidths.Length the line ends, and the
	''' next call starts again at tab 0. If CurrentTab is already beyond the array, the text is
	''' written unpadded.
	''' </summary>
	Public Overrides Sub WriteTabbedText(ByVal text As String, ByVal style As TextStyle)
		text = GetCleanedText(text)
		If Me.CurrentTab = Me.TabWidths.Length Then
			Me.CurrentTab = 0
		End If
		If Me.CurrentTab < Me.TabWidths.Length Then
			Dim w As Integer = CInt(Me.ConvertLength(Me.TabWidths(Me.CurrentTab)))
			If text.Length < w Then
				text &= Space(w - text.Length)
			Else
				text = text.Substring(0, w)
			End If
		End If
		Me.Writer.Write(text)
		Me.CurrentTab += 1
		If Me.CurrentTab = Me.TabWidths.Length Then
			Me.Writer.WriteLine("")
		End If
	End Sub

#End Region

#Region " Symbol fonts "

	Public Overrides Function SymbolString(ByVal code As SymbolCodes) As String
		Return GetSymbolString(code)
	End Function

	''' <summary>
	''' Uses the base symbol string unless it is "§". In that case the symbol's numeric code is
	''' turned into a character with Chr and passed through Transform.
	''' </summary>
	Friend Shared Function GetSymbolString(ByVal code As SymbolCodes) As String
		Dim s As String = FormatterBase.GetSymbolString(code)
		If String.Compare(s, "§") = 0 Then
			s = Transform(Microsoft.VisualBasic.Chr(code))
		End If
		Return s
	End Function

	Public Overrides Sub WriteBullet(ByVal bulletCode As BulletCodes, ByVal code As HierarchicalTreeCodes)
		MyBase.WriteBullet(bulletCode, code)

	End Sub

#End Region


End Class
