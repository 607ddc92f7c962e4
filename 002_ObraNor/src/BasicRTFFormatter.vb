' Renders a report as RTF by overriding the formatter base's write calls and sending RTF control
' words straight to the StreamWriter. Calls must run in a set order. WriteDocumentHeader opens the
' document. WriteTextStyles then writes the font, colour and style tables and fills the lookups
' that later style codes reuse: StyleTags, _colorTableDictionary and the font and style numbers.
' The first content call lazily writes document info, page setup, header and footer through
' EnsureHeaderAndFooter, and WriteDocumentFooter closes the outer group. Text passes through
' GetCleanedText, which turns HTML tags or plain special characters into RTF escapes. Tables are
' buffered one row at a time in parallel per-column arrays, and pictures are embedded as
' hex-encoded EMF with an optional WMF fallback sized from GDI screen measurements.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Public Class BasicRTFFormatter
Inherits XSLTFormatterBase

    ''' <summary>
    ''' Shared by all instances and set once, by the first constructor, to Courier New; GetStyleCode
    ''' compares style font names against it when deciding whether to add the monospace font number.
    ''' </summary>
    Private Shared _inclusionFontName As String

    Public Const USES_DIRECT_OUTPUT As Boolean = True
    Private Const OPTIMIZE_STYLE_CODE As Boolean = False
    Private Const OPTIMIZE_BORDER_STYLE As Boolean = True

    Public Sub New _
      (
      ByVal writer As System.IO.StreamWriter,
      ByVal data As PageData
      )
        MyBase.New(writer, data)
        ' Only the first instance fills the shared name; later instances find it already set and
        ' leave it.
        If _inclusionFontName Is Nothing Then
            _inclusionFontName = "Courier New"
        End If
    End Sub

    ''' <summary>
    ''' The overridden properties give fixed answers to the base class: text output, no XSLT
    ''' creation step, no row spans, no truncation, and picture support.
    ''' </summary>
    Public Overrides ReadOnly Property OutputMethod() As String
        Get
            Return "text"
        End Get
    End Property

    Public Overrides ReadOnly Property HasXSLTCreation() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasRowSpan() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property NeedsTruncation() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasPictures() As Boolean
        Get
            Return True
        End Get
    End Property

    'Attenzione: i caratteri speciali già codificati non devono essere processati.
    Protected Overrides Function GetCleanedText _
        (
        ByVal text As String,
        ByVal codification As TextCoding
        ) As String
        ' Null text becomes an empty string. A coding other than HTML or Standard returns the text
        ' unchanged.
        If text IsNot Nothing Then
            Select Case codification
                ' HTML coding takes the text as already RTF-safe: backslashes and braces are not
                ' escaped, and only accented characters and the listed tags are rewritten. Each
                ' opening tag becomes a group with the matching toggle and each closing tag a bare
                ' brace, so "a <b>x</b>" becomes "a {\b1 x}". Unbalanced tags therefore leave
                ' unbalanced braces.
                Case TextCoding.HTML
                    text = GetCleanedTextPure(text)
                    text = text.Replace("<b>", "{\b1 ")
                    text = text.Replace("</b>", "}")
                    text = text.Replace("<u>", "{\ul ")
                    text = text.Replace("</u>", "}")
                    text = text.Replace("<i>", "{\i ")
                    text = text.Replace("</i>", "}")
                    text = text.Replace("<br>", "\par ")
                    text = text.Replace("<br/>", "\par ")
                    text = text.Replace("<sup>", "{\super ")
                    text = text.Replace("</sup>", "}")
                    text = text.Replace("<sub>", "{\sub ")
                    text = text.Replace("</sub>", "}")

                    'Gestione dei "&#x;" in quanto RTF è codificato in UTF-7.
                    'Pattern di ricerca: "&#" + da 1 a 4 cifre numeriche + ";".
                    Dim entityRegex As New System.Text.RegularExpressions.Regex("\&\#(\d{1,4})\;")
                    'Esadecimale: 3d = 61 (codice carattere "=").
                    '"=" viene utilizzato per terminare la sequenza di testo.
                    text = entityRegex.Replace(text, "\u$1\'3d")

                ' Escaping order matters here. Backslashes are doubled first, then braces are
                ' escaped, so the backslashes and braces added afterwards by {\'26} and
                ' GetCleanedTextPure are not escaped again. Example: "a\b{&}è" becomes
                ' "a\\b\{{\'26}\}{\'e8}".
                Case TextCoding.Standard
                    text = text.Replace("\", "\\")
                    text = text.Replace("{", "\{")
                    text = text.Replace("}", "\}")
                    'codice carattere esadecimale "a": a eccezione dei caratteri speciali minori 32 e dei caratteri > 128
                    'tutti quelli che possono dare eccezione con un hardcoding
                    text = text.Replace("&", "{\'26}")
                    text = GetCleanedTextPure(text)
            End Select
            Return text
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Replaces a fixed set of accented letters, superscript digits and symbols with RTF hex
    ''' escapes of their single-byte codes, and curly single quotes with \lquote and \rquote. Each
    ''' replacement is wrapped in its own group, which keeps a following letter from joining the
    ''' control word. Characters not listed pass through unchanged.
    ''' </summary>
    Private Shared Function GetCleanedTextPure(ByVal text As String) As String
        text = text.Replace("°", "{\'b0}")
        text = text.Replace("²", "{\'b2}") 'cifra 2 in apice
        text = text.Replace("³", "{\'b3}") 'cifra 3 in apice
        text = text.Replace("È", "{\'c8}")
        text = text.Replace("à", "{\'e0}")
        text = text.Replace("è", "{\'e8}")
        text = text.Replace("é", "{\'e9}")
        text = text.Replace("ì", "{\'ec}")
        text = text.Replace("ò", "{\'f2}")
        text = text.Replace("÷", "{\'f7}")
        text = text.Replace("ø", "{\'f8}")
        text = text.Replace("ù", "{\'f9}")
        text = text.Replace("‘", "{\lquote}")
        text = text.Replace("’", "{\rquote}")
        Return text
    End Function

    ''' <summary>
    ''' Opens the outer RTF group that WriteDocumentFooter closes. It also clears the flag, so the
    ''' next content call writes this document's info block, header and footer once.
    ''' </summary>
    Public Overrides Sub WriteDocumentHeader()
        Writer.WriteLine("{\rtf1\ansi")
        _headerAndFooterWritten = False
    End Sub

    Public Overrides Sub WriteTextStyles _
      (
      ByVal styles As TextStyles,
      ByVal tableStyles As TableStyles
      )

        ' Font numbers start at 1 and follow the first appearance of each FontName; a repeated
        ' name reuses its number through lookupTable. Example: styles using Arial, Courier New,
        ' Arial give \f1 Arial and \f2 Courier New, and the Greek font then takes \f3. The font 0
        ' named in \deff0 gets no entry in this table.
        Writer.WriteLine("\deff0{\fonttbl") 'Font di default

        'Autoinclusione dei font.
        Dim fontIndex As Integer
        Dim fontId As String
        Dim style As TextStyle
        Dim styleIndex As Integer
        Dim tableStyleItem As TableStyle
        Dim entryValue As UnionStyle
        Dim lookupTable As New Hashtable
        For Each style In styles

            If Not lookupTable.Contains(style.FontName) Then
                fontIndex += 1
                lookupTable.Add(style.FontName, fontIndex)
                fontId = "\f" & fontIndex.ToString
                Writer.WriteLine _
                    (
                    "{" & fontId & "\fnil\fcharset0 " &
                    style.FontName & ";}"
                    )
                ' The match is case-insensitive, and the number found is kept in
                ' _monospaceFontIndex for GetStyleCode to add to ad-hoc codes of monospace styles.
                If String.Compare(style.FontName, "Courier New", True) = 0 Then
                    _monospaceFontIndex = fontIndex
                End If
            End If

        Next

        ' The Greek-charset font is always appended after the style fonts. Its number is kept in
        ' _greekFontIndex, which SymbolString uses to write Sigma.
        fontIndex += 1
        lookupTable.Add("Times New Roman Greek", fontIndex)
        fontId = "\f" & fontIndex.ToString
        Writer.WriteLine("{" & fontId & "\fnil\fcharset161 Times New Roman Greek;}")
        _greekFontIndex = fontIndex

        Writer.WriteLine("}") 'Chiusura tabella FONTS

        'Aggiunta della stylesheet.
        WriteColorTable(styles, tableStyles)
        ' StyleTags starts empty, so each GetStyleCode call inside this loop builds a fresh code.
        ' A style is added only after its own code is built, and from then on GetStyleCode returns
        ' the stored stylesheet code for it.
        StyleTags = New Hashtable
        Writer.WriteLine("{\stylesheet")

        For Each style In styles

            Dim currentStyle As TextStyle = style
            ' Paragraph styles are numbered from 1 in enumeration order, and the table styles
            ' below continue the same sequence. The character form holds only the font number and
            ' character properties; the paragraph form also starts with \sN, which ties text
            ' written with it to the stylesheet entry.
            styleIndex += 1
            ' isBuildingStyleTable is True here because the font is already given by the
            ' lookupTable number; the monospace override would only repeat it.
            entryValue.CharacterStyleCode =
                    "\f" & CInt(lookupTable(currentStyle.FontName)).ToString & GetStyleCode(style, False, True)
            entryValue.ParagraphStyleCode = (
                    "\s" & styleIndex.ToString &
                    "\f" & CInt(lookupTable(currentStyle.FontName)).ToString &
                    GetStyleCode(style, True, True)
                    )
            Dim code As String = (
                  "{" & entryValue.ParagraphStyleCode &
                  "\li1440\ri0\widctlpar\aspalpha\aspnum\faauto\adjustright\rin0\lin1440\itap0"
                  )

            code &= (
                  "\lang1040\langfe1040\cgrid\langnp1040\langfenp1040 \sbasedon0 \snext" &
                  styleIndex.ToString
                  )
            code &= currentStyle.Description & ";}"
            Writer.WriteLine(code)
            ' UnionStyle is a structure, so Add stores a boxed copy and reusing entryValue in the
            ' next iteration leaves earlier entries unchanged. Add throws if styles yields an
            ' equal key twice.
            StyleTags.Add(style, entryValue)
            currentStyle = Nothing

        Next

        ' Writing styles.
        For Each tableStyleItem In tableStyles

            Dim currentTableStyle As TableStyle = tableStyleItem
            ' Each table style gets the next number as a \*\ts entry with its row and cell
            ' borders. _basicTableStyleIndex ends up holding the last number, and every \trowd in
            ' WriteTbldef refers to it; with no table styles it stays 0.
            styleIndex += 1
            Dim identifier = "\*\ts" & styleIndex.ToString
            Dim code As String = (
                  "{" & identifier &
                  "\li1440\ri0\widctlpar\aspalpha\aspnum\faauto\adjustright\rin0\lin1440\itap0"
                  )

            code &= (
                  "\lang1040\langfe1040\cgrid\langnp1040\langfenp1040 \sbasedon0 \snext" &
                  styleIndex.ToString & "\sautoupd "
                  )

            code &= "\tsrowd\clvertalt"

            code &= GetTableCellBorder(True)
            code &= GetTableRowBorder()
            code &= tableStyleItem.Description & ";}"
            _basicTableStyleIndex = styleIndex
            Writer.WriteLine(code)
            currentTableStyle = Nothing

        Next
        ' End Of Table' Style


        Writer.WriteLine("}") 'Fine stylesheet

        ' Writes a single fixed list definition with override \ls1. WriteBullet's numbered items
        ' refer to it with \ls1 and end the list with \ls0.
        Writer.WriteLine("{\*\latentstyles\lsdstimax156\lsdlockeddef0}")
        Writer.WriteLine("{\*\listtable")
        Writer.WriteLine("{\list\listtemplateid-1486222986\listhybrid")
        Writer.WriteLine("{\listlevel\levelnfc0\levelnfcn0\leveljc0\leveljcn0\levelfollow0")
        Writer.WriteLine("\levelstartat1\levelspace360\levelindent0{\leveltext\leveltemplateid68157455\'02\'00.;}")
        Writer.WriteLine("{\levelnumbers\'01;}\rtlch\fcs1 \af0 \ltrch\fcs0 \fi-360\li720\jclisttab\tx720\lin720 }")
        Writer.WriteLine("{\listname ;}\listid662927176}")
        Writer.WriteLine("}")
        Writer.WriteLine("{\*\listoverridetable{\listoverride\listid662927176\listoverridecount0\ls1}}")


    End Sub

    Private Sub WriteColorTable _
      (
      ByVal styles As TextStyles,
      ByVal tableStyleList As TableStyles
      )

        Dim index As Integer
        Dim style As TextStyle
        Dim tableStyleItem As TableStyle

        ' The leading semicolon leaves entry 0 empty, which is the reader's automatic colour, so
        ' real colours are numbered from 1. Text styles contribute fore- and background colours
        ' only when their flags are set; table styles always contribute their header colour plus
        ' any banding colours.
        Writer.WriteLine("{\colortbl;")
        For Each style In styles

            If style.HasForecolor Then
                WriteColorTableEntry(style.Forecolor)
            End If

            If style.HasBackcolor Then
                WriteColorTableEntry(style.Backcolor)
            End If

        Next style

        For Each tableStyleItem In tableStyleList

            WriteColorTableEntry(tableStyleItem.HeaderBackcolor)

            If Not (tableStyleItem.CellBackcolors Is Nothing) Then
                For index = 0 To tableStyleItem.CellBackcolors.Length - 1
                    WriteColorTableEntry(tableStyleItem.CellBackcolors(index))
                Next index
            End If

        Next tableStyleItem

        Writer.WriteLine("}")

    End Sub

    Private Sub WriteColorTableEntry _
      (
      ByVal entryColor As Color
      )

        ' Writes a colour only the first time it is seen and gives it the count before insertion
        ' plus 1, which matches its position in \colortbl. Example: red, blue, red gives red 1 and
        ' blue 2, and no third entry is written. Keys use Color equality, which also compares how
        ' the colour was created, so a named colour and the same ARGB built from numbers get
        ' separate entries.
        If GetColorEntryIndex(entryColor) = 0 Then
            Writer.Write(
                    "\red" & entryColor.R.ToString &
                    "\green" & entryColor.G.ToString &
                    "\blue" & entryColor.B.ToString & ";"
                    )
            If _colorTableDictionary Is Nothing Then
                _colorTableDictionary = New Hashtable
            End If
            _colorTableDictionary(entryColor) = _colorTableDictionary.Count + 1
        End If

    End Sub

    Private Function GetColorEntryIndex _
      (
      ByVal entryColor As Color
      ) As Integer

        ' Returns 0 when nothing has been registered yet or the colour is absent, because CInt of
        ' the missing Hashtable value (Nothing) is 0. Callers treat 0 as no entry.
        GetColorEntryIndex = 0
        If Not (_colorTableDictionary Is Nothing) Then
            GetColorEntryIndex = CInt(_colorTableDictionary(entryColor))
        End If

    End Function

    Public Overrides Sub WriteDocumentFooter()
        Writer.WriteLine("}")
    End Sub

    Public Overrides Sub WriteParagraph _
      (
      ByVal text As String
      )
        ' The one- and two-argument overloads treat the text as HTML-coded.
        WriteParagraph(text, Nothing, TextCoding.HTML)
    End Sub

    Public Overrides Sub WriteParagraph _
      (
      ByVal text As String,
      ByVal style As TextStyle
      )
        WriteParagraph(text, style, TextCoding.HTML)
    End Sub

    Public Overrides Sub WriteParagraph _
      (
      ByVal text As String,
      ByVal style As TextStyle,
      ByVal coding As TextCoding
      )

        EnsureHeaderAndFooter()
        ' The paragraph code comes first, so its \sN, alignment and spacing belong to the
        ' paragraph ended by \par. The text sits in a nested group, so character changes from HTML
        ' tags end before \par. Only a non-null style becomes _lastUsedStyle, which WriteNewLine
        ' reuses.
        WriteChunkLine(
                "{" & GetStyleCode(style, True) &
                "{" & GetCleanedText(text, coding) & "}\par}"
                )
        If Not (style Is Nothing) Then
            _lastUsedStyle = style
        End If

    End Sub

    Public Overrides Sub WriteText(ByVal text As String, Optional ByVal newLine As Boolean = False)
        ' The text is cleaned before EnsureHeaderAndFooter runs, but nothing reaches the writer
        ' until after it.
        Dim cleanedText As String = GetCleanedText(text)
        EnsureHeaderAndFooter()
        ' With newLine, the group and \par are written even for empty text, which gives a blank
        ' line. Without newLine, null or empty text writes nothing.
        If newLine Then
            WriteChunkLine("{" & cleanedText & "} \par")
        ElseIf Not (text Is Nothing) AndAlso (text.Length <> 0) Then
            WriteChunk("{" & cleanedText & "}")
        End If
    End Sub

    Public Overrides Sub WriteStyledText _
      (
      ByVal text As String,
      ByVal style As TextStyle,
      ByVal coding As TextCoding
      )

        EnsureHeaderAndFooter()
        ' Uses the character form of the style code, so no paragraph properties or \par are added.
        ' Null or empty text writes nothing and leaves _lastUsedStyle unchanged.
        If Not (text Is Nothing) AndAlso (text.Length <> 0) Then

            WriteChunkLine(
                    "{" & GetStyleCode(style, False) &
                    "{" & GetCleanedText(text, coding) & "}}"
                    )

            If Not (style Is Nothing) Then
                _lastUsedStyle = style
            End If

        End If

    End Sub

    Public Overrides Sub WriteStyledRaw(ByVal raw As String, ByVal style As TextStyle, Optional ByVal newLine As Boolean = False)
        EnsureHeaderAndFooter()
        WriteChunk("{" & GetStyleCode(style, False) & "{")
        ' raw is written inside the style group without cleaning; newLine ends the paragraph
        ' before the outer group closes.
        Writer.Write(raw)
        If newLine Then
            WriteChunk("}\par}")
        Else
            WriteChunk("}}")
        End If
        If Not (style Is Nothing) Then
            _lastUsedStyle = style
        End If
    End Sub

    Public Overrides Sub WriteRaw(ByVal raw As String)
        EnsureHeaderAndFooter()
        ' The text is written untouched, so callers pass RTF that is already escaped.
        ' WriteTableRow relies on this for cell text that was cleaned when the cell was buffered.
        Writer.Write(raw)
    End Sub

    ''' <summary>
    ''' Holds both forms of a stylesheet entry: the paragraph form (\sN, font and paragraph
    ''' properties) and the character form (font and character properties only).
    ''' </summary>
    Private Structure UnionStyle
        Public ParagraphStyleCode As String
        Public CharacterStyleCode As String
    End Structure

    Private Function GetStyleCode _
      (
      ByVal style As TextStyle,
      ByVal isParagraphStyle As Boolean
      ) As String
        Return GetStyleCode(style, isParagraphStyle, False)
    End Function

    Private Function GetStyleCode(style As TextStyle, isParagraphStyle As Boolean, isBuildingStyleTable As Boolean) As String
        ' A null style gives an empty string. A style registered in StyleTags returns its stored
        ' paragraph or character code; any other style gets a code built from its own properties.
        If Not (style Is Nothing) Then
            If (Not (StyleTags Is Nothing)) AndAlso (StyleTags.Contains(style)) Then
                If isParagraphStyle Then
                    GetStyleCode = CType(StyleTags(style), UnionStyle).ParagraphStyleCode
                Else
                    GetStyleCode = CType(StyleTags(style), UnionStyle).CharacterStyleCode
                End If
            Else
                Dim currentStyle = style
                ' Font size is written in half-points, so 10.5 pt becomes \fs21.
                GetStyleCode = "\fs" & CInt(2 * currentStyle.FontSize).ToString
                ' Outside the stylesheet build, an unregistered style in the monospace font gets
                ' \f with the Courier New number. Other fonts get no \f and keep whatever the
                ' surrounding group uses.
                If (Not isBuildingStyleTable) AndAlso (_monospaceFontIndex > 0) AndAlso (String.Compare(style.FontName, _inclusionFontName, True) = 0) Then
                    GetStyleCode = GetStyleCode & "\f" & _monospaceFontIndex.ToString()
                End If
                If (currentStyle.FontStyle And FontStyle.Bold) <> 0 Then
                    GetStyleCode = GetStyleCode & "\b1"
                End If
                If (currentStyle.FontStyle And FontStyle.Italic) <> 0 Then
                    GetStyleCode = GetStyleCode & "\i"
                End If
                If (currentStyle.FontStyle And FontStyle.Strikeout) <> 0 Then
                    GetStyleCode = GetStyleCode & "\strike"
                End If
                If (currentStyle.FontStyle And FontStyle.Underline) <> 0 Then
                    GetStyleCode = GetStyleCode & "\ul"
                End If
                ' Alignment is a paragraph property, so the character form never carries it.
                If isParagraphStyle Then
                    If currentStyle.Alignment = ParagraphAlignmentCodes.Left Then
                        GetStyleCode = GetStyleCode & "\ql"
                    End If
                    If currentStyle.Alignment = ParagraphAlignmentCodes.Right Then
                        GetStyleCode = GetStyleCode & "\qr"
                    End If
                    If currentStyle.Alignment = ParagraphAlignmentCodes.Center Then
                        GetStyleCode = GetStyleCode & "\qc"
                    End If
                    If currentStyle.Alignment = ParagraphAlignmentCodes.Justify Then
                        GetStyleCode = GetStyleCode & "\qj"
                    End If
                End If
                ' Spacing in points is converted to twips: SpaceBefore 6 gives \sb120.
                If currentStyle.SpaceBefore <> 0 Then
                    GetStyleCode = GetStyleCode &
                          "\sb" & CInt(currentStyle.SpaceBefore * 20).ToString
                End If
                If currentStyle.SpaceAfter <> 0 Then
                    GetStyleCode = GetStyleCode &
                          "\sa" & CInt(currentStyle.SpaceAfter * 20).ToString
                End If
                ' The \cf number comes from the forecolor and the \cb and \chcbpat number from the
                ' backcolor. Either is 0 when the colour was not written to the colour table,
                ' which leaves the automatic colour.
                Dim backcolorIndex = GetColorEntryIndex(style.Forecolor)
                Dim forecolorIndex = GetColorEntryIndex(style.Backcolor)
                If style.HasForecolor Then
                    GetStyleCode = GetStyleCode & "\cf" & CStr(backcolorIndex)
                End If
                If style.HasBackcolor Then
                    GetStyleCode = GetStyleCode & "\cb" & CStr(forecolorIndex) & "\chshdng0\chcbpat" & CStr(forecolorIndex)
                End If
                currentStyle = Nothing
            End If
        Else
            GetStyleCode = ""
        End If
    End Function

    Public Overrides Sub WriteNewPage()
        EnsureHeaderAndFooter()
        Writer.WriteLine("{\page}")
        ' Every line-ending writer resets CurrentTab, so the next WriteTabbedText starts a new row
        ' of tab stops.
        CurrentTab = 0
    End Sub

    Public Overrides Sub WriteNewHorizontalBar()
        ' Draws a horizontal rule as a small picture whose shape properties mark it as a rule; the
        ' embedded metafile bytes are fixed and only the declared size depends on the page.
        ' Calling EnsureHeaderAndFooter from inside WriteHeaderAndFooter causes no repeat, because
        ' the flag is already set by then.
        EnsureHeaderAndFooter()
        Writer.WriteLine("{{\pict")
        Writer.WriteLine("{\*\picprop\shplid1025")
        Writer.WriteLine("{\sp{\sn shapeType}{\sv 1}}")
        Writer.WriteLine("{\sp{\sn fFlipH}{\sv 0}}")
        Writer.WriteLine("{\sp{\sn fFlipV}{\sv 0}}")
        Writer.WriteLine("{\sp{\sn fillColor}{\sv 10070188}}")
        Writer.WriteLine("{\sp{\sn fFilled}{\sv 1}}")
        Writer.WriteLine("{\sp{\sn fLine}{\sv 0}}")
        Writer.WriteLine("{\sp{\sn alignHR}{\sv 1}}")
        Writer.WriteLine("{\sp{\sn dxHeightHR}{\sv 30}}")
        Writer.WriteLine("{\sp{\sn fStandardHR}{\sv 1}}")
        Writer.WriteLine("{\sp{\sn fHorizRule}{\sv 1}}")
        Writer.WriteLine("{\sp{\sn fLayoutInCell}{\sv 1}}")
        Writer.WriteLine("}")

        ' Twips per millimetre: 20 × 72 / 25.4 ≈ 56.69.
        Dim imm2 As Double = 20 * 72 / 25.4

        'x è larghezza, y è altezza
        Dim shpWidth As Double 'dimensioni metafile pagina
        Dim shpHeight As Double
        Dim xScale As Double
        Dim yScale As Double
        Dim scaledWidth As Double 'dimensioni applicate
        Dim scaledHeight As Double

        ' Printable width in hundredths of a millimetre: paper width in mm × 100, minus both
        ' margins, which are in hundredths of an inch and become hundredths of a millimetre when
        ' multiplied by 25.4. Example: 210 mm paper with margins of 100 and 100 gives 21000 − 5080
        ' = 15920.
        shpWidth = Me.PageData.PaperSize.Width * 100 -
          ((Me.PageData.Margins.Left + Me.PageData.Margins.Right) * 25.4)

        shpHeight = 53
        xScale = 250
        yScale = 10
        ' Goal size in twips: 15920 / 250 × 56.69 ≈ 3610 wide and 53 / 10 × 56.69 ≈ 300 high. The
        ' same 250 and 10 are written as \picscalex and \picscaley.
        scaledWidth = shpWidth / xScale * imm2
        scaledHeight = shpHeight / yScale * imm2

        Dim h As String
        h = "\picw" & Trim(Str.FormatReal(shpWidth, 20, 0, Str.AlignCodes.Left, False, True)) & "\pich" & Trim(Str.FormatReal(shpHeight, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf
        h &= "\picwgoal" & Trim(Str.FormatReal(scaledWidth, 20, 0, Str.AlignCodes.Left, False, True)) & "\pichgoal" &
        Trim(Str.FormatReal(scaledHeight, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf
        h &= "\picscalex" & Trim(Str.FormatReal(xScale, 20, 0, Str.AlignCodes.Left, False, True)) &
             "\picscaley" & Trim(Str.FormatReal(yScale, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf

        ' \blipupi96 declares 96 units per inch for the picture data that follows.
        Writer.WriteLine("\wmetafile8" & h & "\blipupi96")
        Writer.WriteLine("010009000003340000000200080000000000050000000b0200000000050000000c020200830207000000fc020000ffffff000000040000002d0100")
        Writer.WriteLine("0008000000fa0200000000000000000000040000002d010100070000001b040200830200000000030000000000}")
        Writer.WriteLine("\par}")
        CurrentTab = 0
    End Sub

    Public Overrides Sub WriteNewLine()
        EnsureHeaderAndFooter()
        ' The blank paragraph reuses the paragraph code of the last style written, so its height
        ' and spacing match the preceding text; with no style used yet, a bare \par is written.
        If _lastUsedStyle IsNot Nothing Then
            Writer.WriteLine("{" & GetStyleCode(_lastUsedStyle, True) & "\par}")
        Else
            Writer.WriteLine("\par")
        End If
        CurrentTab = 0
    End Sub

    ''' <summary>
    ''' Buffers for the row being built, one slot per column, kept the same length by
    ''' ExpandTableArrays. They hold the cleaned cell text, its style, the column node, the border
    ''' string last written for the column, and whether the column is an interstitial spacer.
    ''' </summary>
    Private _rowText As String()
    Private _node As ColumnNode()
    Private _cellStyle As TextStyle()
    Private _cellBorder As String()
    Private _isInterstitial As Boolean()
    ''' <summary>
    ''' _cellCount is the next slot WriteTableRowItem fills, and _nColumns is the current length of
    ''' the buffers.
    ''' </summary>
    Private _cellCount As Integer
    Private _nColumns As Integer 'Indica il numero di colonne, di intestazione compresa.
    ''' <summary>
    ''' Counts rows written since the last WriteTableHeaderEnd; WriteTbldef uses it to pick the
    ''' banding colour.
    ''' </summary>
    Private _tableRowCounter As Integer
    ''' <summary>
    ''' Font and style numbers assigned in WriteTextStyles; 0 means no number has been assigned.
    ''' </summary>
    Private _greekFontIndex As Integer
    Private _monospaceFontIndex As Integer
    Private _basicTableStyleIndex As Integer
    ''' <summary>
    ''' Created lazily by WriteColorTableEntry and mapping each Color to its \colortbl number.
    ''' </summary>
    Private _colorTableDictionary As IDictionary
    Private _lastUsedStyle As TextStyle
    Private _headerAndFooterWritten As Boolean


    ''' <summary>
    ''' Border width is in twips. The colour value is a number in the colour table written by
    ''' WriteColorTable, so the colour it names depends on how many colours were registered.
    ''' </summary>
    Private Const TABLE_BORDER_WIDTH As Integer = 10
    Private Const TABLE_BORDER_COLOR_INDEX As Integer = 11
    Private Const TABLE_BORDER_THICKNESS_STYLE As String = "\brdrs"

    Public Overrides Sub WriteTableStart()
        EnsureHeaderAndFooter()
        ' Buffers are cleared after the base call so column counts from an earlier table do not
        ' carry over.
        MyBase.WriteTableStart()
        ClearTableData()
    End Sub

    Public Overrides Sub WriteTableHeader()
        Dim columnIndex As Integer
        Dim rowIndex As Integer
        Dim hideColumn As Boolean = True ' IsColumnHide

        ' hideColumn is always True, so the header is written whenever a packager with columns
        ' exists.
        If hideColumn Then
            If Me.Packager IsNot Nothing Then
                If Me.Packager.Columns IsNot Nothing Then
                    Dim maximumDepth As Integer = Me.Packager.GetMaximumDepth
                    Dim emptyNode As ColumnNode

                    ' Writing The content of the Table Header
                    WriteTableHeaderStart()

                    ' Writes one header row per tree depth from 0 to the maximum, repeated
                    ' ItemsCountPerRow times across the row with a spacer between repeats.
                    ' Example: a group at depth 0 with two children, plus a leaf at depth 0, gives
                    ' row 0 with the group and the leaf, and row 1 with the two children and an
                    ' empty cell under the leaf.
                    For rowIndex = 0 To maximumDepth

                        ' Writing The content of the Table Header Row.

                        WriteTableHeaderRowStart()

                        For columnIndex = 1 To Me.ItemsCountPerRow

                            ' Writing The content of the Table Header Row Item.

                            If columnIndex > 1 Then
                                WriteTableHeaderRowItemInterspace()
                            End If

                            For treeIndex = 0 To Me.Packager.Count - 1

                                Dim node As ColumnNode = Me.Packager.Item(treeIndex)
                                Dim depth As Integer = Me.Packager.GetNodeDepth(treeIndex)

                                If node.Visible Then
                                    If depth = rowIndex Then
                                        WriteTableHeaderRowItem(node)

                                    ElseIf depth < rowIndex Then
                                        ' A visible node above this row with no visible children
                                        ' gets an empty placeholder, so its column keeps a cell in
                                        ' every deeper header row.
                                        If node.VisibleChildrenCount = 0 Then
                                            emptyNode = ColumnNode.CreateAsEmpty(node)
                                            WriteTableHeaderRowItem(emptyNode)
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' Writing The content of the Table Header Row.
                        WriteTableHeaderRowEnd()
                    Next

                    WriteTableHeaderEnd()
                End If
            End If
        End If
    End Sub

    Public Overrides Sub WriteTableHeaderStart()
        MyBase.WriteTableHeaderStart()
        ' _nColumns is 0 after clearing, so WriteTableRowStart allocates an empty text array and
        ' header items then grow the buffers one column at a time.
        ClearTableData()
        WriteTableRowStart()
    End Sub

    Public Overrides Sub WriteTableHeaderEnd()
        ' Dropping the border record and the row counter makes the first body row recompute
        ' borders and start banding from counter 1.
        _cellBorder = Nothing
        _tableRowCounter = 0
    End Sub

    Public Overrides Sub WriteTableHeaderRowItem _
      (
      ByVal node As ColumnNode
      )
        MyBase.WriteTableHeaderRowItem(node)
        ' Appends the node as the next column. ExpandTableArrays at _nColumns grows every buffer
        ' by one and fills the new slot with the node's cleaned header text and header style.
        ExpandTableArrays(_nColumns, node, IsInterstitialNode(node))
    End Sub

    Public Overrides Sub WriteTableHeaderRowStart()
        ' Each header row is rebuilt from empty buffers, so columns from the previous depth do not
        ' carry over.
        ClearTableData()
    End Sub

    Public Overrides Sub WriteTableHeaderRowEnd()
        ' Passing True makes WriteTbldef add \trhdr and use the header background colour.
        WriteTableRow(True, _rowText, _cellStyle)
    End Sub

    Public Overrides Sub WriteTableEnd()
        ' \pard resets the paragraph properties left by the table rows, \intbl included, before
        ' the blank paragraph. The buffers are then dropped so the next table starts empty.
        WriteChunkLine("\pard \par")
        ClearTableData()
    End Sub

    Public Overrides Sub WriteTableRowStart()
        ' Sizes the text array to the columns known from the header and restarts filling at column
        ' 0. The style, node and border buffers keep their header values until each cell
        ' overwrites them. With _nColumns 0, New String(-1) {} is an empty array.
        _rowText = New String(_nColumns - 1) {}
        _cellCount = 0
    End Sub

    Public Overrides Sub WriteTableRowItemInterspace()
        Dim node As ColumnNode = GetInterstitialNode()
        node = GetInterstitialNode()
        ' An interstitial column gets an empty Standard-coded cell. When GetInterstitialNode
        ' returns Nothing, no cell is added.
        If Not (node Is Nothing) Then
            WriteTableRowItem(node, False, "", TextCoding.Standard)
        End If

    End Sub

    Public Overrides Sub WriteTableRowItem _
      (
            ByVal node As ColumnNode,
            ByVal isHeader As Boolean,
            ByVal text As String,
            ByVal coding As TextCoding
      )
        ' ExpandTableArrays first fills the slot with header defaults, growing the buffers if the
        ' row has more cells than the header. The slot's text and style are then replaced with the
        ' cell's own values. The text is cleaned here, once, because WriteTableRow writes it with
        ' WriteRaw.
        ExpandTableArrays(_cellCount, node, IsInterstitialNode(node))
        _rowText(_cellCount) = GetCleanedText(text, coding)
        If isHeader Then
            _cellStyle(_cellCount) = node.HeaderStyle
        Else
            _cellStyle(_cellCount) = node.CellStyle
        End If
        _cellCount += 1
    End Sub

    Public Overrides Sub WriteTableRowEnd()
        WriteTableRow(False, _rowText, _cellStyle)
    End Sub

    Public Overrides Sub WriteTableRowItemUpper _
      (
      ByVal node As ColumnNode
      )

        Dim cellWidth As Integer
        Dim totalCellWidth As Integer
        Dim totalWidth As Integer
        If totalWidth <> 0 Then
            cellWidth = node.AssignedWidth
        Else
            cellWidth = 100
        End If
        totalCellWidth += cellWidth

        Dim code As String = "\clvertalt" & GetTableCellBorder(False) & "\intbl"
        code = code & "\clftsWidth3\clwWidth" & cellWidth.ToString & "\cellx" & totalCellWidth.ToString
        WriteChunkLine(code)

    End Sub

    Public Overrides Sub WriteTableRowItemContent _
            (ByVal node As ColumnNode, ByVal text As String)
    End Sub

    Public Overrides Sub WriteTableRowItemBottom _
      (
      ByVal node As ColumnNode
      )

    End Sub

    Public Overrides Function GetTableBorderWidth() As Double
        Return TABLE_BORDER_WIDTH
    End Function

    Public Overrides Function GetTableIntercolumnWidth() As Double
        Return 20
    End Function

    Protected Overrides Sub WriteChunk _
      (
      ByVal text As String
      )
        ' WriteChunk and WriteChunkLine go straight to the writer, with no buffering or cleaning.
        Writer.Write(text)
    End Sub

    Protected Overrides Sub WriteChunkLine _
      (
      ByVal text As String
      )
        Writer.WriteLine(text)
    End Sub

    ''' <summary>
    ''' Standard GetDeviceCaps indexes: physical width and height in millimetres, then width and
    ''' height in pixels.
    ''' </summary>
    Private Const HORZSIZE As Integer = 4
    Private Const VERTSIZE As Integer = 6
    Private Const HORZRES As Integer = 8
    Private Const VERTRES As Integer = 10

    Public Overrides Function ConvertLength(ByVal v As Double) As Double
        ' Millimetres to twips: 25.4 mm gives 1440 and 10 mm about 567.
        Return v * 1440 / 25.4
    End Function

    Private Sub EnsureHeaderAndFooter()
        If Not _headerAndFooterWritten Then
            ' The flag is set before writing because WriteHeaderAndFooter calls
            ' WriteNewHorizontalBar, which calls back here; setting it afterwards would recurse
            ' without end. Every content writer calls this first, so the info block, page setup,
            ' header and footer come before the first body text. They must follow WriteTextStyles,
            ' because the header and footer use font \f1 from the font table.
            _headerAndFooterWritten = True
            WriteNotes()
            WriteHeaderAndFooter()
        End If
    End Sub

    Private Sub WriteNotes()

        Dim data As PageData = PageData
        Writer.WriteLine("{\info")
        ' The info fields are cleaned like body text; Author fills both \author and \operator.
        Writer.WriteLine("{\title {" & GetCleanedText(data.Title) & "}}")
        Writer.WriteLine("{\subject {" & GetCleanedText(data.Subject) & "}}")
        Writer.WriteLine("{\author {" & GetCleanedText(data.Author) & "}}")
        Writer.WriteLine("{\operator {" & GetCleanedText(data.Author) & "}}")
        Writer.WriteLine("{\*\manager {" & GetCleanedText(data.Manager) & "}}")
        Writer.WriteLine("{\*\company {" & GetCleanedText(data.Company) & "}}")
        Writer.WriteLine("}")
        ' Paper size in mm is converted to twips: 210 × 1440 / 25.4 ≈ 11905.5, which rounds to
        ' \paperw11906.
        Writer.WriteLine("\paperw" & CInt(data.PaperSize.Width * 1440 / 25.4).ToString)
        Writer.WriteLine("\paperh" & CInt(data.PaperSize.Height * 1440 / 25.4).ToString)
        ' Margins are in hundredths of an inch, and 14.4 twips each: a margin of 100 gives
        ' \margl1440, one inch.
        Writer.WriteLine("\margl" & CInt(14.4 * data.Margins.Left).ToString)
        Writer.WriteLine("\margr" & CInt(14.4 * data.Margins.Right).ToString)
        Writer.WriteLine("\margt" & CInt(14.4 * data.Margins.Top).ToString)
        Writer.WriteLine("\margb" & CInt(14.4 * data.Margins.Bottom).ToString)
        Writer.WriteLine("\pgnstart" & data.FirstPage.ToString)
        ' A page wider than it is tall is flagged as landscape; the width and height written above
        ' stay as given.
        If data.PaperSize.Width > data.PaperSize.Height Then
            Writer.WriteLine("\landscape")
        End If

        data = Nothing

        Writer.WriteLine("\fet0")


    End Sub

    Private Sub WriteHeaderAndFooter()
        Dim boxHeader As Boolean
        ' boxHeader is always False, so the shape groups are never written. The header is the
        ' header text in font 1 at 7 pt followed by a rule; the footer is a rule, the page-number
        ' field and the footer text.
        boxHeader = False
        Writer.WriteLine("{\header\pard\plain\widctlpar\adjustright\cgrid\lang1024")

        If (boxHeader) Then
            Writer.WriteLine("{\lang1024 ")
            'startGRoup
            Writer.WriteLine("{\shp{\*\shpinst\shpleft13\shptop299\shpright10525\shpbottom299\shpfhdr1\shpbxcolumn")
            Writer.WriteLine("\shpbypara\shpwr3\shpwrk0\shpfblwtxt0\shpz0\shplid2049")
            Writer.WriteLine("{\sp{\sn shapeType}{\sv 20}}")
            Writer.WriteLine("{\sp{\sn fFlipH}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn fFlipV}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn shapePath}{\sv 4}}")
            Writer.WriteLine("{\sp{\sn fFillOK}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn fFilled}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn lineWidth}{\sv 25400}}")
            Writer.WriteLine("{\sp{\sn fArrowheadsOK}{\sv 1}}}")
            Writer.WriteLine("{\shprslt{\*\do\dobxcolumn\dobypara\dodhgt8192\dpline\dpptx0\dppty0\dpptx10512\dppty0\dpx13")
            Writer.WriteLine("\dpy299\dpxsize10512\dpysize0\dplinew40\dplinecor0\dplinecog0\dplinecob0}}}}")
        End If

        Writer.WriteLine("{\fs14\f1 " & GetCleanedText(PageData.HeaderText) & "\par}")
        WriteNewHorizontalBar()
        Writer.WriteLine("}") 'Rimosso \par che andava ad occupare una riga in più nella pagina successiva.

        Writer.WriteLine("{\footer\pard\plain")
        Writer.WriteLine("{")
        WriteNewHorizontalBar()
        Writer.WriteLine("\widctlpar\pvpara\phmrg\posxr\posy0\adjustright\lang1040")
        ' The PAGE field's stored result is FirstPage until the reader recalculates the field.
        Writer.WriteLine("\cgrid\fs14\f1 {Pag.}{\field{\*\fldinst {PAGE}}{\fldrslt {\lang1024 " + PageData.FirstPage.ToString + "}}}")
        Writer.WriteLine("{\par }\pard\plain\widctlpar\adjustright\lang1040\cgrid ")

        If (boxHeader) Then

            'startGRoup
            Writer.WriteLine("{\lang1024 ")
            Writer.WriteLine("{\shp{\*\shpinst\shpleft13\shptop-117\shpright10525\shpbottom-117")
            Writer.WriteLine("\shpfhdr1\shpbxcolumn\shpbypara\shpwr3\shpwrk0\shpfblwtxt0\shpz1\shplid2050")
            Writer.WriteLine("{\sp{\sn shapeType}{\sv 20}}")
            Writer.WriteLine("{\sp{\sn fFlipH}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn fFlipV}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn shapePath}{\sv 4}}")
            Writer.WriteLine("{\sp{\sn fFillOK}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn fFilled}{\sv 0}}")
            Writer.WriteLine("{\sp{\sn lineWidth}{\sv 25400}}")
            Writer.WriteLine("{\sp{\sn fArrowheadsOK}{\sv 1}}}")
            Writer.WriteLine("{\shprslt{\*\do\dobxcolumn\dobypara\dodhgt8193\dpline\dpptx0\dppty0\dpptx10512\dppty0")
            Writer.WriteLine("\dpx13\dpy-117\dpxsize10512\dpysize0\dplinew40\dplinecor0\dplinecog0\dplinecob0}}}}")
        End If

        ' The closing braces end the inner group opened after \footer and then the footer group
        ' itself.
        Writer.WriteLine("\fs14\f1 " & GetCleanedText(PageData.FooterText) & "\par}}")

    End Sub
    'safety
    Private Sub ExpandTableArrays _
      (
      ByVal position As Integer,
      ByVal node As ColumnNode,
      ByVal isInterstitial As Boolean
      )
        ' Grows all five buffers to position + 1 when position is past the end, keeping existing
        ' entries. The slot is then filled with the node's cleaned header text, header style, the
        ' node and its interstitial flag. When _rowText is Nothing the buffers are created with a
        ' single slot, which fits the position 0 that callers pass right after ClearTableData.
        If position >= _nColumns Then
            _nColumns = position + 1
            If _rowText Is Nothing Then
                ReDim _rowText(0)
                ReDim _cellStyle(0)
                ReDim _node(0)
                ReDim _cellBorder(0)
                ReDim _isInterstitial(0)
            Else
                ReDim Preserve _rowText(_nColumns - 1)
                ReDim Preserve _cellStyle(_nColumns - 1)
                ReDim Preserve _node(_nColumns - 1)
                ReDim Preserve _cellBorder(_nColumns - 1)
                ReDim Preserve _isInterstitial(_nColumns - 1)
            End If
        End If
        _rowText(position) = GetCleanedText(node.ShownHeader, TextCoding.HTML)
        _cellStyle(position) = node.HeaderStyle
        _node(position) = node
        _isInterstitial(position) = isInterstitial
    End Sub

    Private Sub ClearTableData()
        ' _cellBorder and _tableRowCounter are left alone here; WriteTableHeaderEnd resets them.
        _rowText = Nothing
        _cellStyle = Nothing
        _node = Nothing
        _cellCount = 0
        _nColumns = 0
        _isInterstitial = Nothing
    End Sub

    Private Sub WriteTbldef _
      (
            ByVal isRowHeader As Boolean,
            ByVal nColumns As Integer
      )

        Dim cellStringBorder As String
        Dim cellBgColor As Color
        Dim cellIntercolumnWidth As String
        Dim cellBgColorIndex As Integer
        Dim cellWidth As Integer
        Dim totalCellWidth As Integer
        Dim isInterstitialColumn As Boolean
        Dim cellColorIndex As Integer
        Dim cellStyle = ""
        Dim bordersEliminated As Boolean

        If isRowHeader Then

            'Elimina il colore del bordo perchè Word 6 non lo gestisce e occupa parecchio spazio in più.
            bordersEliminated = False
        Else

            'Elimina il colore del bordo perchè OpenOffice Writer lo visualizza con un colore diverso da quello previsto per il formato RTF,
            '(mentre Word funziona correttamente) cosa impossibile per Tabelle con un numero elevato di colonne e righe.
            bordersEliminated = False
        End If

        ' Every row refers to the last table style number, and each gets 30-twip gaps and left and
        ' right padding plus the full set of row borders.
        WriteChunkLine("\trowd\ts" & _basicTableStyleIndex.ToString() & "\trgaph30\trleft0")
        WriteTableRowBorder()

        If isRowHeader Then
            ' \trhdr marks header rows so they repeat at the top of each page the table crosses.
            WriteChunk("\trhdr")
        End If

        WriteChunkLine(
                "\trkeep\trftsWidth1\trautofit1\trpaddl30\trpaddr30\trpaddfl3\trpaddft3\trpaddfr3\trpaddfb3"
                )

        Dim totalWidth As Double

        ' Cell widths use the nodes' AssignedWidth when their sum is nonzero; if all are 0, each
        ' cell gets 100. Right edges accumulate: widths 1000 and 500 give \cellx1000 and
        ' \cellx1500, and three all-zero columns give 100, 200 and 300.
        For columnIndex = 0 To nColumns - 1
            totalWidth = totalWidth + _node(columnIndex).AssignedWidth
        Next

        ' _cellBorder keeps the border string last written for each column; it is allocated on the
        ' first row after a header end.
        If _cellBorder Is Nothing Then
            ReDim _cellBorder(nColumns - 1)
        End If
        For index = 0 To nColumns - 1
            isInterstitialColumn = IsInterstitialNode(_node(index))
            cellStringBorder = "\clvertalt" & GetTableCellBorder(isInterstitialColumn)
            If totalWidth <> 0 Then
                cellWidth = _node(index).AssignedWidth
            Else
                cellWidth = 100
            End If
            totalCellWidth = totalCellWidth + cellWidth
            If bordersEliminated AndAlso (String.Compare(_cellBorder(index), cellStringBorder) = 0) Then
                cellIntercolumnWidth = ""
            Else
                cellIntercolumnWidth = cellStringBorder
            End If
            ' Header rows use the header colour. Body rows cycle through CellBackcolors using
            ' _tableRowCounter, which WriteTableRow increments before this runs: with two banding
            ' colours, the first body row after WriteTableHeaderEnd has counter 1 and takes
            ' CellBackcolors(1), and the next takes CellBackcolors(0). Interstitial columns, and
            ' tables without a table style, get Transparent.
            If Not (Me.TableStyle Is Nothing) AndAlso Not (isInterstitialColumn) Then
                If isRowHeader Then
                    cellBgColor = Me.TableStyle.HeaderBackcolor
                Else
                    If Me.TableStyle.CellBackcolors IsNot Nothing Then
                        If Not (Me.TableStyle.CellBackcolors Is Nothing) AndAlso
                          (Me.TableStyle.CellBackcolors.Length > 0) Then
                            cellColorIndex = _tableRowCounter Mod _
                                    Me.TableStyle.CellBackcolors.Length
                            cellBgColor = Me.TableStyle.CellBackcolors(cellColorIndex)
                        End If
                    End If

                End If
            Else
                cellBgColor = Color.Transparent
            End If
            ' Shading is written only when the colour's alpha is above 0 and the colour is in the
            ' colour table; Transparent has alpha 0 and gets none.
            If cellBgColor.A > 0 Then
                cellBgColorIndex = GetColorEntryIndex(cellBgColor)
                If cellBgColorIndex > 0 Then
                    cellIntercolumnWidth &=
                          "\clcbpat" & CStr(cellBgColorIndex) & "\clshdng0"
                End If
            End If
            ' \intbl, the fixed-width type 3 (twips), the cell width and the cumulative right edge
            ' end each cell definition.
            cellIntercolumnWidth = (
                    cellIntercolumnWidth & "\intbl\clftsWidth3\clwWidth" &
                    cellWidth.ToString & "\cellx" & totalCellWidth.ToString
                    )
            _cellBorder(index) = cellStringBorder
            WriteChunkLine(cellIntercolumnWidth)
        Next

    End Sub

    Private Sub WriteTableRowBorder _
      (
      )

        WriteChunkLine(GetTableRowBorder)

    End Sub

    ''' <summary>
    ''' Builds the same single-line border, 10 twips wide in the fixed colour, for all six row
    ''' edges: top, left, bottom, right and the inner horizontal and vertical lines.
    ''' </summary>
    Private Function GetTableRowBorder _
      (
      ) As String
        Dim borderWidth As Integer = TABLE_BORDER_WIDTH
        Dim borderColorIndex As Integer = TABLE_BORDER_COLOR_INDEX
        Dim cellBorderStyle As String = ""
        If borderWidth > 0 Then
            cellBorderStyle &= "\brdrw" & CStr(borderWidth)
        End If
        If borderColorIndex > 0 Then
            cellBorderStyle &= "\brdrcf" & CStr(borderColorIndex)
        End If

        Dim tableRowBorder As String = "\trbrdrt" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
        tableRowBorder &= "\trbrdrl" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
        tableRowBorder &= "\trbrdrb" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
        tableRowBorder &= "\trbrdrr" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
        tableRowBorder &= "\trbrdrh" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
        tableRowBorder &= "\trbrdrv" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle

        Return tableRowBorder
    End Function

    Private Function GetTableCellBorder _
      (
        ByVal isInterstitialColumn As Boolean
      ) As String
        Dim cellBorderStyle As String = ""
        Dim borderWidth As Integer

        ' Interstitial columns get no cell borders at all. Other cells get their four outer edges
        ' with the standard width.
        If isInterstitialColumn Then
            borderWidth = 0
        Else
            borderWidth = TABLE_BORDER_WIDTH
        End If

        If borderWidth > 0 Then
            cellBorderStyle &= "\brdrw" & CStr(borderWidth)
        End If

        Dim cellBorder As String
        If isInterstitialColumn Then
            cellBorder = ""
        Else
            cellBorder = "\clbrdrt" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
            cellBorder &= "\clbrdrl" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
            cellBorder &= "\clbrdrb" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
            cellBorder &= "\clbrdrr" & TABLE_BORDER_THICKNESS_STYLE & cellBorderStyle
        End If

        Return cellBorder
    End Function

    Private Sub WriteTableRow _
      (
      ByVal isRowHeader As Boolean,
      ByVal texts As String(),
      ByVal styles As TextStyle()
      )
        ' Null texts means no cell was buffered, and nothing is written. The column count is the
        ' length of the text array, so the style and node buffers must be at least as long.
        If (texts Is Nothing) Then
            Exit Sub
        End If

        Dim nColumns As Integer = texts.Length
        Dim columnIndex As Integer
        ' The counter rises once per row, before either WriteTbldef call, so both copies of the
        ' row definition get the same banding colour.
        _tableRowCounter = _tableRowCounter + 1
        WriteChunk("{")
        ' The row definition is written before the cells and again before \row, so both carry
        ' identical borders, shading and \cellx edges.
        WriteTbldef(isRowHeader, nColumns)
        WriteChunkLine("}")
        WriteChunk("{\intbl")
        Dim code As String = ""
        For columnIndex = 0 To nColumns - 1
            ' Each cell is its own paragraph with its style's paragraph code. Its text was cleaned
            ' when buffered and is written raw, so it is not escaped twice.
            code = GetStyleCode(styles(columnIndex), True)
            WriteChunk("{" & code & "{")
            WriteRaw(texts(columnIndex))
            WriteChunkLine("}\cell}")
        Next
        WriteChunkLine("}")
        WriteChunk("{")
        WriteTbldef(isRowHeader, nColumns)
        WriteChunkLine("\row}")

    End Sub

    Public Sub IncludeTextFile(ByVal filePath As String)
        EnsureHeaderAndFooter()
        ' Each backslash becomes four. RTF escaping turns them into two inside the field
        ' instruction, where a doubled backslash stands for one in the path: C:\a becomes C:\\\\a
        ' in the file.
        filePath = filePath.Replace("\", "\\\\")
        Dim code As String
        code = "{\field{\*\fldinst { INCLUDETEXT """ & filePath & """ }}{\fldrslt }}"
        Writer.WriteLine(code)
    End Sub

    Public Overrides Sub SetTabs(ByVal values As Double())
        MyBase.SetTabs(values)
    End Sub

    Public Overrides Sub WriteTabbedText _
      (
      ByVal text As String
      )
        ' The overload without a style writes the cell with an empty style code.
        WriteTabbedText(text, Nothing)
    End Sub

    Public Overrides Sub WriteTabbedText _
      (
      ByVal text As String,
      ByVal style As TextStyle
      )

        EnsureHeaderAndFooter()

        ' Once the last tab column has been written, the next call starts a new line at column 0.
        If CurrentTab = TabWidths.Length Then
            CurrentTab = 0
        End If

        ' At the start of each line, cumulative tab stops are written in twips. Widths of 20 and
        ' 30 mm give stops at 20 and 50 mm, about \tx1134 and \tx2835.
        If (CurrentTab = 0) Then
            Dim totalWidth As Double
            Dim index As Integer
            For index = 0 To TabWidths.Length - 1
                totalWidth = totalWidth + TabWidths(index)
                WriteChunk("\tx" & Trim(Str.FormatReal(ConvertLength(totalWidth), 10, 0, Str.AlignCodes.Right, False, False)))
            Next
        End If

        WriteChunk("{" & GetStyleCode(style, False) & "{")
        ' The text is cleaned with the single-argument GetCleanedText and written inside the
        ' character-style group.
        Writer.Write(GetCleanedText(text))
        ' Columns before the last end with \tab; the last ends the paragraph with \par.
        If Me.CurrentTab < TabWidths.Length - 1 Then
            WriteChunk("\tab")
        Else
            WriteChunk("\par")
        End If
        WriteChunkLine("}}")
        If Not (style Is Nothing) Then
            _lastUsedStyle = style
        End If
        CurrentTab = CurrentTab + 1

    End Sub

    Public Overrides Function SymbolString(ByVal code As SymbolCodes) As String
        Return GetSymbolString(code, _greekFontIndex)
    End Function

    Friend Shared Function GetSymbolString _
      (
      ByVal code As SymbolCodes,
      ByVal fontIndex As Integer
      ) As String

        Select Case code
            Case SymbolCodes.BorderHorizontal
                Return "\u9472\'2d"
            Case SymbolCodes.BorderVertical
                Return "\u9474\'a6"
            Case SymbolCodes.BorderTopLeft
                Return "\u9484\'2b"
            Case SymbolCodes.BorderTopRight
                Return "\u9488\'2b"
            Case SymbolCodes.BorderBottomLeft
                Return "\u9492\'2b"
            Case SymbolCodes.BorderBottomRight
                Return "\u9496\'2b"
            Case SymbolCodes.Degrees
                Return "\'b0"
            Case SymbolCodes.Exponent2
                Return "\'b2"
            Case SymbolCodes.Exponent3
                Return "\'b3"
            Case SymbolCodes.Diameter
                Return "\'f8"
            Case SymbolCodes.Infinity
                Return "\u8734"
            Case SymbolCodes.NaN 'il valore seguente NaN ("!") non è definito.
                Return "!"
            Case SymbolCodes.Sigma
                Return "{\f" & fontIndex.ToString & " \'f3}"
            Case Else
                Return "\'" & LCase(Hex(code))

        End Select

    End Function

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    'EmfHeader
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure tagENHMETAHEADER
        ''' <summary>
        ''' The fields follow the EMF header layout in order, and Pack:=1 puts each at the byte
        ''' offset SetResolution patches. The Frame fields sit at 0x18–0x24, the device size in
        ''' pixels at 0x48 and 0x4C, and the device size in millimetres at 0x50 and 0x54.
        ''' </summary>
        Dim iType As Integer
        Dim nSize As Integer
        Dim BoundsLeft As Integer
        Dim BoundsTop As Integer
        Dim BoundsRight As Integer
        Dim BoundsBottom As Integer
        Dim FrameLeft As Integer
        Dim FrameTop As Integer
        Dim FrameRight As Integer
        Dim FrameBottom As Integer
        Dim dSignature As Integer
        Dim nVersion As Integer
        Dim nBytes As Integer
        Dim nRecords As Integer
        Dim nHandles As Short
        Dim sReserved As Short
        Dim nDescription As Integer
        Dim offDescription As Integer
        Dim nPalEntries As Integer
        Dim szlWidthDevPixels As Integer
        Dim szlHeightDevPixels As Integer
        Dim szWidthDevMM As Integer
        Dim szHeightDevMM As Integer
    End Structure

    <DllImport("gdi32", EntryPoint:="CreateEnhMetaFileA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function CreateEnhMetaFile _
      (
      ByVal hdcRef As Integer,
      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String,
      ByVal lpRect As RECT,
      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDescription As String
      ) As Integer
    End Function

    <DllImport("gdi32", EntryPoint:="CloseEnhMetaFile", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function CloseEnhMetaFile _
      (
      ByVal hdc As Integer
      ) As Integer
    End Function

    <DllImport("gdi32", EntryPoint:="DeleteEnhMetaFile", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function DeleteEnhMetaFile _
        (
        ByVal hemf As Integer
        ) As Integer
    End Function

    'serve a recuperare il file originale
    <DllImport("gdi32", EntryPoint:="GetEnhMetaFileA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetEnhMetaFile _
      (
      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszMetaFile As String
      ) As Integer
    End Function

    <DllImport("gdi32", EntryPoint:="GetEnhMetaFileDescriptionA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetEnhMetaFileDescription _
      (
      ByVal hemf As Integer,
      ByVal cchBuffer As Integer,
      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDescription As String
      ) As Integer
    End Function

    ''' <summary>
    ''' Copies the header of an open EMF handle into lpemh; cbBuffer limits how many bytes are
    ''' copied.
    ''' </summary>
    <DllImport("gdi32", EntryPoint:="GetEnhMetaFileHeader", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetEnhMetaFileHeader _
      (
      ByVal hemf As Integer,
      ByVal cbBuffer As Integer,
      ByRef lpemh As tagENHMETAHEADER
      ) As Integer
    End Function

    ''' <summary>
    ''' A null argument gives a memory DC compatible with the screen, which WriteBitmapFile uses as
    ''' the reference device for recording.
    ''' </summary>
    <DllImport("gdi32", EntryPoint:="CreateCompatibleDC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function CreateCompatibleDC _
      (
      ByVal hdc As IntPtr
      ) As IntPtr
    End Function

    <DllImport("gdi32", EntryPoint:="DeleteDC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function DeleteDC _
      (
      ByVal hdc As IntPtr
      ) As Integer
    End Function

    'serve ad ottenere l' "handle" della window dello schermo/monitor per effettuare il rilascio
    'della risorsa attraverso ReleaseDC.
    <DllImport("user32", EntryPoint:="GetDesktopWindow", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetDesktopWindow _
        (
        ) As Integer
    End Function

    ''' <summary>
    ''' The DC of the desktop window measures the screen in GetFactors and must be returned with
    ''' ReleaseDC.
    ''' </summary>
    <DllImport("user32", EntryPoint:="GetDC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetDC _
      (
      ByVal hWnd As Integer
      ) As Integer
    End Function

    <DllImport("gdi32", EntryPoint:="GetDeviceCaps", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetDeviceCaps _
      (
      ByVal hdc As Integer,
      ByVal nIndex As Integer
      ) As Integer
    End Function

    <DllImport("user32", EntryPoint:="ReleaseDC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function ReleaseDC _
      (
      ByVal hWnd As Integer,
      ByVal hdc As Integer
      ) As Integer
    End Function

    Public Overrides Sub WriteMetaFile(ByVal emfFile As String, ByVal dpi As Double, ByVal style As TextStyle, Optional ByVal wmfFile As String = "", Optional ByVal incorpora As Boolean = True)
        Dim gN_CDC As Integer
        Dim xAspectRatio As Double
        Dim yAspectRatio As Double
        Dim pictwidth As Double
        Dim pictheight As Double
        Dim emfWidth As Integer
        Dim emfHeight As Integer
        Dim scaledWidth As Double
        Dim scaledHeight As Double
        Dim thisItem As String
        Dim thisItemFac As String
        Dim thisWmfItem As String
        Dim imm As Double
        Dim hENhMetaFile As Integer
        Dim lrc As Integer
        Dim WmfTheImage As String
        Dim corrDPI As Double

        WmfTheImage = Nothing
        corrDPI = 1

        ' A missing file returns without writing anything, not even the pending header.
        If Not Path.IsFile(emfFile) Then
            Exit Sub
        End If
        EnsureHeaderAndFooter()
        ' With incorpora False, nothing is written except the header and footer if they are still
        ' pending.
        If incorpora = True Then

            hENhMetaFile = GetEnhMetaFile(emfFile)

            ' A file GDI cannot open as an EMF is skipped silently.
            If hENhMetaFile = 0 Then
                Exit Sub
            End If

            Dim emh As tagENHMETAHEADER 'EnvMetaFileHeader

            lrc = GetEnhMetaFileHeader(hENhMetaFile, Len(emh), emh)
            ' EMF frame sizes are in hundredths of a millimetre, so a 50 mm wide picture has
            ' emfWidth 5000.
            emfWidth = emh.FrameRight - emh.FrameLeft
            emfHeight = emh.FrameBottom - emh.FrameTop
            GetFactors(xAspectRatio, yAspectRatio)

            ' Frame size is converted to screen pixels: 0.01 × 5000 × 3.78 pixels per mm ≈ 189
            ' pixels. At dpi 96 that gives scaledWidth 25.4 × 189 / 96 ≈ 50 mm and emfWidthRTF
            ' 1440 × 189 / 96 ≈ 2835 twips.
            pictwidth = 0.01 * emfWidth * xAspectRatio

            pictheight = 0.01 * emfHeight * yAspectRatio

            scaledWidth = 25.4 * pictwidth / dpi
            scaledHeight = 25.4 * pictheight / dpi

            Dim emfWidthRTF As Double
            Dim emfHeightRTF As Double
            emfWidthRTF = 1440 * pictwidth / dpi
            emfHeightRTF = 1440 * pictheight / dpi

            ' The handle is freed once its header has been read; TransferHex reads the file again
            ' as raw bytes.
            gN_CDC = DeleteEnhMetaFile(hENhMetaFile)

            thisItem = ""

            'Write the header

            thisItem = thisItem & "{{\*\shppict{\pict"

            'Write some property info
            'Note: These values are probably optional

            thisItem = thisItem & "{\*\picprop\shplid1027" & vbNewLine
            thisItem = thisItem & "{\sp{\sn shapeType}{\sv 75}}" & vbNewLine
            thisItem = thisItem & "{\sp{\sn fFlipH}{\sv 0}}"
            thisItem = thisItem & "{\sp{\sn fFlipV}{\sv 0}}" & vbNewLine
            thisItem = thisItem & "{\sp{\sn pibFlags}{\sv 2}}" & vbNewLine
            thisItem = thisItem & "{\sp{\sn fLine}{\sv 0}}" & vbNewLine
            thisItem = thisItem & "{\sp{\sn fLayoutInCell}{\sv 1}}" & vbNewLine
            thisItem = thisItem & "}"

            ' Scale the metafile.
            ' Set the height, width, scale, and cropping information.
            Dim xScale As Double
            Dim yScale As Double

            ' The picture is written at 100% in both directions and uncropped; its printed size
            ' comes from the goal values in twips.
            xScale = 100
            yScale = 100

            Dim S As String
            S = "\picscalex" & Trim(Str.FormatReal(xScale, 10, 0, Str.AlignCodes.Right, False, False))
            S = S & "\picscaley" & Trim(Str.FormatReal(yScale, 10, 0, Str.AlignCodes.Right, False, False))

            thisItem = thisItem & S & vbNewLine

            thisItem = thisItem & "\piccropl0\piccropr0\piccropt0\piccropb0"

            thisItem = thisItem & "\picw" & Trim(Str.FormatReal(pictwidth, 20, 0, Str.AlignCodes.Left, False, True)) & "\pich" & Trim(Str.FormatReal(pictheight, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf     'get the original width of the image in pixels
            thisItemFac = "\picwgoal" & Trim(Str.FormatReal(emfWidthRTF, 20, 0, Str.AlignCodes.Left, False, True)) & "\pichgoal" &
               Trim(Str.FormatReal(emfHeightRTF, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf

            'The goal values use TWIPS as unit
            thisItem = thisItem & thisItemFac

            thisItem = thisItem & "\emfblip\bliptag2073825125"

            ' Nesting: two groups opened here hold the paragraph style, then thisItem opens an
            ' outer group, \shppict and \pict. The "}}" after the hex closes \pict and \shppict,
            ' the optional \nonshppict closes itself, and the last three braces close the outer
            ' group and the two style groups.
            WriteChunkLine("{" & GetStyleCode(style, True) & "{")
            Writer.WriteLine(thisItem)

            ' At 200 dpi or more there is no correction. Below that, GetDpiCorrection scales the
            ' millimetre size that TransferHex writes into the EMF header.
            If dpi >= 200 Then
                corrDPI = 1
            Else
                corrDPI = GetDpiCorrection()
            End If

            TransferHex(Writer, emfFile, True, CInt(pictwidth), CInt(pictheight), corrDPI * scaledWidth, corrDPI * scaledHeight, emfWidth, emfHeight)

            Writer.WriteLine("}}")
            ' When a WMF file is given, it is added as a \nonshppict alternative with the same
            ' goal size in twips.
            If Path.IsFile(wmfFile) Then
                S = "\picscalex" & Trim(Str.FormatReal(xScale, 10, 0, Str.AlignCodes.Right, False, False))
                S = S & "\picscaley" & Trim(Str.FormatReal(yScale, 10, 0, Str.AlignCodes.Right, False, False))

                imm = dpi
                ' The units per inch written in \blipupi is capped at 191.
                If imm > 191 Then imm = 191

                ' \picw and \pich are the size in hundredths of a millimetre: 50 mm gives 5000.
                WmfTheImage = "\picw" & Trim(Str.FormatReal(100 * scaledWidth, 20, 0, Str.AlignCodes.Left, False, True)) & "\pich" & Trim(Str.FormatReal(100 * scaledHeight, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf
                thisWmfItem = WmfTheImage & "\picwgoal" & Trim(Str.FormatReal(emfWidthRTF, 20, 0, Str.AlignCodes.Left, False, True)) & "\pichgoal" &
                   Trim(Str.FormatReal(emfHeightRTF, 20, 0, Str.AlignCodes.Left, False, True)) & vbCrLf

                Writer.WriteLine("{\nonshppict{\pict" & S & "\piccropl0\piccropr0\piccropt0\piccropb0")
                Writer.WriteLine(thisWmfItem & "\wmetafile8\bliptag403788558\blipupi" & CInt(imm).ToString)
                Writer.WriteLine("{\*\blipuid 1811530e84043545607be93a67649bea}")
                TransferHex(Writer, wmfFile)
                Writer.Write("}}")
            End If

            Writer.WriteLine("}")
            WriteChunkLine("}}")
        End If

    End Sub

    Public Overrides Sub WriteBitmapFile(ByVal imgFile As String, ByVal dpi As Double, ByVal style As TextStyle)
        ' A null or missing file throws instead of returning silently as WriteMetaFile does.
        If (imgFile Is Nothing) OrElse Not Path.IsFile(imgFile) Then
            Throw New Exception("Immagine bitmap non trovata in fase di incapsulamento.")
        End If

        Dim sourceBitmap As New Bitmap(imgFile)
        Dim tempUnscaledEMF As String = Nothing
        Dim tempUnscaledWMF As String = Nothing
        Try
            'Conversione bitmap->emf.
            Dim ptrInitialContext As IntPtr = CreateCompatibleDC(IntPtr.Zero)
            tempUnscaledEMF = Path.GetTempFreeFilePath("temp.emf")
            Dim emfMetaFile As New System.Drawing.Imaging.Metafile _
                (
                tempUnscaledEMF,
                ptrInitialContext,
                System.Drawing.Imaging.EmfType.EmfOnly
                )
            Dim context As Graphics
            context = Graphics.FromImage(emfMetaFile)
            context.DrawImage(sourceBitmap, 0, 0)
            ' The Graphics is disposed before the Metafile so recording ends before the file is
            ' closed and read for conversion; the memory DC is released afterwards.
            context.Dispose()
            emfMetaFile.Dispose()
            DeleteDC(ptrInitialContext)

            'Dalla EMF creata acquisendo i dati EMF tramite la creazione del context, ricavo la versione WMF. Il comando 
            'funziona perchè le due strutture sono molto simili e, soprattuto, perchè nell'EMF i dati sono comunque 
            'restituiti in WMF.
            tempUnscaledWMF = Path.GetTempFreeFilePath("temp.wmf")
            If Not MetaFileUtilities.ConvertFromEMFToWMF(tempUnscaledWMF, tempUnscaledEMF) Then
                Throw New Exception("Non si è riusciti a convertire il file WMF a partire dal EMF.")
            End If

            'Codice di incapsulamento.
            WriteMetaFile(tempUnscaledEMF, dpi, style, tempUnscaledWMF)

        Finally
            'Pulizia dei file temporanei
            If tempUnscaledEMF IsNot Nothing AndAlso Path.IsFile(tempUnscaledEMF) Then
                ' Runs whether or not conversion or writing threw. Each temporary file is removed
                ' only if its path was assigned and the file exists, and the bitmap is disposed
                ' last.
                Path.KillFile(tempUnscaledEMF)
            End If
            If tempUnscaledWMF IsNot Nothing AndAlso Path.IsFile(tempUnscaledWMF) Then
                Path.KillFile(tempUnscaledWMF)
            End If

            sourceBitmap.Dispose()
        End Try
    End Sub

    Private Shared Sub TransferHex _
      (
      ByVal outputWriter As System.IO.StreamWriter,
      ByVal inFileName As String
      )
        ' The overload without size arguments writes the file's bytes unchanged.
        TransferHex(outputWriter, inFileName, False, 0, 0, 0, 0, 0, 0)
    End Sub

    Private Shared Sub TransferHex _
      (
      ByVal outputWriter As System.IO.StreamWriter,
      ByVal inFileName As String,
      ByVal forceEMFDeviceSize As Boolean,
      ByVal pxWidth As Integer,
      ByVal pxHeight As Integer,
      ByVal mmWidth As Double,
      ByVal mmHeight As Double,
      ByVal pictEMFWidth As Integer,
      ByVal pictEMFHeight As Integer
      )

        ' The whole file is read into memory; closing the reader closes the FileStream too.
        Dim binReader As New BinaryReader _
            (
            New FileStream(inFileName, FileMode.Open, FileAccess.Read)
            )
        Dim bytes() As Byte
        bytes = binReader.ReadBytes(CInt(binReader.BaseStream.Length))
        binReader.Close()

        Dim index As Integer
        Dim hexLine As String = Nothing
        ' When asked, the EMF header in the byte copy is patched before hex output; the file on
        ' disk is not changed.
        If forceEMFDeviceSize Then
            SetResolution _
            (
            bytes, 0, 0, 0, 0, pxWidth, pxHeight,
            CInt(mmWidth), CInt(mmHeight), pictEMFWidth, pictEMFHeight
            )
        End If

        For index = 0 To bytes.Length - 1
            hexLine = hexLine & CharToHex(bytes(index))
            If (index / 64) = (index \ 64) Then
                outputWriter.WriteLine(hexLine)
                hexLine = ""
            End If
        Next
        outputWriter.WriteLine(hexLine)

    End Sub

    Private Shared Function CharToHex _
      (
      ByVal byteValue As Byte
      ) As String

        ' Hex gives uppercase digits without padding, so values below 16 get a leading zero: 10
        ' gives 0A and 200 gives C8.
        Dim hexText As String = Hex(byteValue)
        If byteValue < 16 Then
            hexText = "0" & hexText
        End If

        Return hexText
    End Function

    Private Shared Sub SetResolution _
      (
      ByRef data As Byte(),
      ByVal frameLeft As Integer,
      ByVal frameTop As Integer,
      ByVal frameRight As Integer,
      ByVal frameBottom As Integer,
      ByVal pxWidth As Integer,
      ByVal pxHeight As Integer,
      ByVal mmWidth As Integer,
      ByVal mmHeight As Integer,
      ByVal pictEMFWidth As Integer,
      ByVal pictEMFHeight As Integer
      )

        ' Only the frame right and bottom are computed; the frame left and top written back are
        ' the values passed in, which TransferHex always passes as 0.
        Dim bounds_left As Integer = LittleEndianToInt(data, 8)
        Dim bounds_bottom As Integer = LittleEndianToInt(data, &HC)
        Dim bounds_top As Integer = LittleEndianToInt(data, &H10)
        Dim bounds_right As Integer = LittleEndianToInt(data, &H14)
        Dim frame_left As Integer = LittleEndianToInt(data, &H18)
        Dim frame_bottom As Integer = LittleEndianToInt(data, &H1C)
        Dim frame_top As Integer = LittleEndianToInt(data, &H20)
        Dim frame_right As Integer = LittleEndianToInt(data, &H24)
        Dim num_bytes As Integer
        Dim num_records As Integer
        Dim num_handles As Integer
        Dim unused As Integer

        Dim currentFrameWidth, currentFrameHeight, currentMMWidth, currentMMHeight,
            expectedXPixelRatio, expectedYPixelRatio As Double
        ' currentMMWidth is hundredths of a millimetre per screen pixel, and expectedXPixelRatio
        ' is hundredths of a millimetre per pixel at the target size.
        GetFactors(currentFrameWidth, currentFrameHeight)
        currentMMWidth = 100 / currentFrameWidth
        currentMMHeight = 100 / currentFrameHeight
        expectedXPixelRatio = 100.0 * mmWidth / pxWidth
        expectedYPixelRatio = 100.0 * mmHeight / pxHeight

        ' Frame right is rescaled by the ratio of target to screen size per pixel. Example: 50 mm
        ' over 189 px gives 26.46, the same as 100 / 3.78 on the screen, so the ratio is 1 and
        ' frameRight equals pictEMFWidth.
        frameRight = CInt(expectedXPixelRatio / currentMMWidth * pictEMFWidth)
        frameBottom = CInt(expectedYPixelRatio / currentMMHeight * pictEMFHeight)

        num_bytes = LittleEndianToInt(data, &H48) '72

        num_records = LittleEndianToInt(data, &H4C) '76

        num_handles = LittleEndianToInt(data, &H50) '80

        unused = LittleEndianToInt(data, &H54) '84

        ' Writes the frame rectangle, then the pixel size over the device pixel fields and the
        ' millimetre size over the device millimetre fields.
        IntToLittleEndian(frameLeft, data, &H18)
        IntToLittleEndian(frameTop, data, &H1C)
        IntToLittleEndian(frameRight, data, &H20)
        IntToLittleEndian(frameBottom, data, &H24)
        IntToLittleEndian(pxWidth, data, &H48)
        IntToLittleEndian(pxHeight, data, &H4C)
        IntToLittleEndian(mmWidth, data, &H50)
        IntToLittleEndian(mmHeight, data, &H54)
    End Sub

    Private Shared Function LittleEndianToInt _
      (
      ByRef arr As Byte(),
      ByVal offset As Integer
      ) As Integer

        Dim value As Long
        ' Reads four little-endian bytes as a signed 32-bit value. Example: bytes 10 00 00 FF give
        ' 16 − (256 − 255) × 16777216 = −16777200.
        value = arr(offset) + arr(offset + 1) * 256 + arr(offset + 2) * 65536
        If arr(offset + 3) >= 128 Then
            value = value - ((256 - arr(offset + 3)) * 16777216)
        Else
            value = value + arr(offset + 3) * 16777216
        End If
        Return Convert.ToInt32(value)

    End Function

    Private Shared Sub IntToLittleEndian _
      (
      ByVal value As Integer,
      ByRef arr As Byte(),
      ByVal offset As Integer
      )
        ' Splits a value into four little-endian bytes, highest first: 300 gives bytes 44, 1, 0, 0
        ' at offsets 0 to 3. A negative value gives a negative quotient, which CByte rejects with
        ' an OverflowException.
        arr(offset + 3) = CByte(value \ 16777216)
        value = value - 16777216 * arr(offset + 3)
        arr(offset + 2) = CByte(value \ 65536)
        value = value - 65536 * arr(offset + 2)
        arr(offset + 1) = CByte(value \ 256)
        value = value - 256 * arr(offset + 1)
        arr(offset) = CByte(value)
    End Sub

    'Ottiene il rapporto a 100 mm tra il pixel e i millimetri.
    'Usato per il calcolo dell'aspectratio, e quindi la grandeza reale dell'immagine.
    Private Shared Sub GetFactors _
      (
      ByRef lPixelPerMm100_X As Double,
      ByRef lPixelPerMm100_Y As Double
      )
        Dim lDeskHWND As Integer
        Dim hDDC As Integer
        Dim lDeviceResH As Integer
        Dim lDeviceResV As Integer
        Dim lPixelsPerInch As Integer
        Dim lScreenWidth As Integer
        Dim rtr As Integer

        ' Reads the desktop's physical size in millimetres and its size in pixels, then releases
        ' the DC before dividing. lPixelsPerInch receives the vertical pixel count. Both results
        ' are pixels per millimetre: a 1920-pixel screen reported as 508 mm wide gives about 3.78.
        lDeskHWND = GetDesktopWindow()
        hDDC = GetDC(lDeskHWND)
        lDeviceResH = GetDeviceCaps(hDDC, HORZSIZE)
        lDeviceResV = GetDeviceCaps(hDDC, VERTSIZE)
        lScreenWidth = GetDeviceCaps(hDDC, HORZRES) 'screen X resolution
        lPixelsPerInch = GetDeviceCaps(hDDC, VERTRES) 'screen Y resolution

        rtr = ReleaseDC(lDeskHWND, hDDC)
        lPixelPerMm100_X = lScreenWidth / lDeviceResH
        lPixelPerMm100_Y = lPixelsPerInch / lDeviceResV

    End Sub

    ' Restituisce il fattore di correzione da 
    'applicare all'immagine in funzione della situazione.
    'Restituisce 1 in caso tutto vada bene.
    Private Function GetDpiCorrection _
        (
        ) As Double
        Dim correctionReference As Double
        Dim thisItemFac As Double

        ' 96 / 25.4 ≈ 3.78 is pixels per millimetre at 96 dpi. Dividing it by the measured
        ' horizontal value gives 1 when the screen matches, and 1.25 when the screen reports about
        ' 3.02; the vertical factor is ignored.
        GetFactors(correctionReference, thisItemFac)
        Return 96 / 25.4 / correctionReference

    End Function
    Public Overrides Sub WriteBullet(ByVal bulletCode As BulletCodes, ByVal code As HierarchicalTreeCodes)
        EnsureHeaderAndFooter()
        ' The level is read before the base call, and ResetLevel closes one brace per level
        ' counted at that moment, matching the groups opened by earlier InnerLevel calls.
        Dim level As Integer = BulletCounter.Level
        MyBase.WriteBullet(bulletCode, code)
        Dim i As Integer
        Dim BulletString As String

        Select Case bulletCode
            Case BulletCodes.Numerical
                Select Case code
                    Case HierarchicalTreeCodes.InnerLevel
                        Writer.Write("{\sectd" & _
                                          " \linex0\endnhere\sectlinegrid360\sectdefaultcl\sftnbj")


                    Case HierarchicalTreeCodes.SameLevel
                        ' Numbered items write their number as list text and then attach the
                        ' paragraph to list \ls1 defined in WriteTextStyles.
                        BulletString = BulletCounter.Numbering
                        Writer.Write("{\listtext\pard\plain \hich\dbch\loch" & _
                                            " " & BulletString & ".\tab}\pard\plain\jclisttab\tx720\ls1")
                    Case HierarchicalTreeCodes.OuterLevel
                        Writer.WriteLine("}")
                    Case HierarchicalTreeCodes.ResetLevel
                        'OuterLevel might be never called.
                        For i = 0 To level - 1
                            Writer.Write("}")
                        Next
                        Writer.Write("{\ls0 }")
                End Select
            Case BulletCodes.Standard

                Select Case code
                    Case HierarchicalTreeCodes.SameLevel
                        ' Standard bullets indent with one 200-twip tab per level before the dash.
                        For i = 0 To BulletCounter.Level - 1
                            Writer.Write("\tx200 \tab ")
                        Next
                        Writer.Write("- ")
                End Select
        End Select
    End Sub
    Public Overrides Sub WriteBookmarkStart(ByVal mark As String)
        EnsureHeaderAndFooter()
        ' The mark is written as given, without cleaning, so it must be a valid bookmark name.
        Writer.Write("{\*\bkmkstart " & mark & "}")
    End Sub
    Public Overrides Sub WriteBookmarkEnd(ByVal mark As String)
        EnsureHeaderAndFooter()
        Writer.Write("{\*\bkmkend " & mark & "}")
    End Sub
    Public Overrides Sub WriteStyledBookmark _
        (ByVal text As String, ByVal paragraphStyle As TextStyle, ByVal mark As String)
        EnsureHeaderAndFooter()
        ' The bookmark spans the styled text inside one group that \par ends, and the paragraph
        ' style becomes _lastUsedStyle when given.
        Writer.Write("{")
        WriteBookmarkStart(mark)
        WriteChunkLine(GetStyleCode(paragraphStyle, True) & "{" & GetCleanedText(text) & "}")
        If Not (paragraphStyle Is Nothing) Then
            _lastUsedStyle = paragraphStyle
        End If
        WriteBookmarkEnd(mark)
        Writer.WriteLine("\par }")
    End Sub
    Public Overrides Sub WriteTOCStart()
        EnsureHeaderAndFooter()
        ' The tab stop is at 86% of GetPageWidth, right-aligned with a dot leader for page
        ' numbers; the Double is rounded on assignment to Integer. The field's result group stays
        ' open: WriteTOCItem writes entries into it and WriteTOCEnd closes the result and the
        ' field.
        Dim tx As Integer = 0.86 * Me.GetPageWidth
        Writer.Write("\pard\plain\s15\ql")
        Writer.Write("\li0\ri0\widctlpar\tqr\tldot\tx" & tx.ToString & "\aspalpha\aspnum\faauto\adjustright\rin0\lin0\itap0")
        Writer.Write("\fs24\lang1040\langfe1040\cgrid\langnp1040\langfenp1040")
        Writer.Write("{\field\fldedit{\*\fldinst { TOC \\o \\h \\z \\t ""Titolo 3;3"" }}{\fldrslt")
    End Sub
    Public Overrides Sub WriteTOCEnd()
        EnsureHeaderAndFooter()
        Writer.Write("}}")
        Writer.WriteLine()
    End Sub
    Public Overrides Sub WriteTOCItem _
            (ByVal text As String, ByVal hasPageNumber As Boolean, _
            ByVal pageNumber As String, _
            ByVal fillingChar As String, ByVal hyperlinkObj As String, ByVal style As TextStyle)
        EnsureHeaderAndFooter()
        ' Each entry is a HYPERLINK field to the bookmark hyperlinkObj; with hasPageNumber, a
        ' nested PAGEREF field to the same bookmark follows a tab. Text and page number are
        ' written Standard-coded with the character form of the style, and empty text writes
        ' nothing.
        Writer.Write("{\field\fldedit")
        Writer.Write("{\*\fldinst {\lang1024\langfe1024\noproof HYPERLINK \\l """ & hyperlinkObj & """}")
        ' The same data field string serves both the HYPERLINK and the PAGEREF instruction.
        Dim df = "{\*\datafield " & GetDataField(hyperlinkObj, fillingChar) & "}"
        Writer.Write(df)
        Writer.Write("}")
        Writer.Write("{\fldrslt{\lang1024\langfe1024\noproof")
        WriteStyledText(text, style, TextCoding.Standard)
        Writer.Write("}{\lang1024\langfe1024\noproof\webhidden \tab }")
        If hasPageNumber Then
            Writer.Write("{\field")
            Writer.Write("{\*\fldinst{\lang1024\langfe1024\noproof\webhidden " & " PAGEREF " & hyperlinkObj & " \\h }")
            Writer.Write(df)
            Writer.Write("}")
            Writer.Write("{\fldrslt{\lang1024\langfe1024\noproof\webhidden")
            WriteStyledText(pageNumber, style, TextCoding.Standard)
            Writer.Write("}}")
            Writer.Write("}")
        End If
        Writer.Write("}")
        Writer.Write("}")
        Writer.Write("{\lang1024\langfe1024\noproof \par }")
    End Sub
    Private Shared Function GetDataField _
            (ByVal hyperlinkObj As String, ByVal fillingChar As String) As String
        ' Builds a hex string: a fixed prefix, the name length plus one as one byte, "0000", then
        ' each character as "00" followed by its code, then "000000". Example: "ab" adds "030000",
        ' "0061", "0062" and "000000". Names of 255 characters or more make CByte throw.
        Dim dataField As String = "08d0c9ea79f9bace118c8200aa004ba90b0200000008000000" & LCase(CharToHex(CByte(hyperlinkObj.Length + 1))) & "0000"
        For index As Integer = 0 To hyperlinkObj.Length - 1
            dataField &= "00" & LCase(CharToHex(CByte(Asc(hyperlinkObj.Chars(index)))))
        Next
        dataField &= "000000"
        Return dataField
    End Function
End Class
