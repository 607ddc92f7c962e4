' Describes a text style: font, size, alignment, optional fore and back colours and paragraph
' spacing, owned by a TextStyles list. A shared constructor reads the installed font family names
' and the system's generic sans-serif, monospace and serif names the first time the type is used.
' TextStyles uses the shared defaults to build its built-in styles. Settings are stored only
' through ValuesSet: Modify compares, runs the shared ValuesTest check and then stores, while
' ValuesAreGood runs the same check and returns any exception. The RtfPreview overloads all lead
' to one shared method that writes a small self-contained RTF document showing sample text in the
' style's font, size, weight and alignment, always in black.
Imports System.Drawing

Public Class TextStyle

    Private Shared ReadOnly _fontNames As String()
    Private Shared ReadOnly _defaultFontName As String
    Private Shared ReadOnly _defaultMonospacedFontName As String
    Private Shared ReadOnly _defaultSerifFontName As String

    ''' <summary>
    ''' Runs once, before the first use of the type. The family names are copied into a plain array
    ''' so the InstalledFontCollection can be disposed straight away. As a result, the list reflects
    ''' the fonts installed at that moment and is not refreshed afterwards.
    ''' </summary>
    Shared Sub New()
        ' Acqisizione dei caratteri disponibili
        Dim installedFontCollection1 As New System.Drawing.Text.InstalledFontCollection()
        Dim families As FontFamily() = installedFontCollection1.Families
        Dim i As Integer
        ReDim _fontNames(families.Length - 1)
        For i = 0 To families.Length - 1
            _fontNames(i) = families(i).Name
        Next
        installedFontCollection1.Dispose()
        _defaultFontName = FontFamily.GenericSansSerif.Name
        _defaultMonospacedFontName = FontFamily.GenericMonospace.Name
        _defaultSerifFontName = FontFamily.GenericSerif.Name
    End Sub

    ''' <summary>
    ''' Looks the name up in the list captured by the shared constructor using Array.IndexOf, which
    ''' is exact and case-sensitive. When the name is not found, it either throws an
    ''' ArgumentException tied to paramName or returns False, depending on throwError.
    ''' </summary>
    Private Shared Function TestFontName(name As String, paramName As String, throwError As Boolean) As Boolean
        If Array.IndexOf(_fontNames, name) < 0 Then
            If throwError Then Throw New ArgumentException(name + " : " + TR.f("font sconosciuto."), paramName)
            Return False
        End If
        Return True
    End Function

    Public Shared ReadOnly Property DefaultFontName() As String
        Get
            Return _defaultFontName
        End Get
    End Property

    Public Shared ReadOnly Property DefaultMonospacedFontName() As String
        Get
            Return _defaultMonospacedFontName
        End Get
    End Property


    Public Shared ReadOnly Property DefaultSerifFontName() As String
        Get
            Return _defaultSerifFontName
        End Get
    End Property

    Public Shared ReadOnly Property DefaultFontStyle() As FontStyle
        Get
            Return FontStyle.Regular
        End Get
    End Property

    ''' <summary>
    ''' TextStyles uses this as the base size: its heading and cell styles are this value plus or
    ''' minus a fixed offset.
    ''' </summary>
    Public Shared ReadOnly Property DefaultFontSize() As Double
        Get
            Return 10
        End Get
    End Property

    Public Shared ReadOnly Property DefaultAlignment() As ParagraphAlignmentCodes
        Get
            Return ParagraphAlignmentCodes.Left
        End Get
    End Property

    ' ------------


    Friend Sub New(table As TextStyles, obj As TextStyle)
        ' Copies every setting of obj but attaches the copy to the list passed in table, which
        ' does not have to be obj's owner.
        Me.New(table, obj.Description, obj._fontName, obj._fontStyle, obj._fontSize, obj._alignment, obj._hasForecolor, obj._forecolor, obj._hasBackcolor, obj._backcolor, obj.SpaceBefore, obj.SpaceAfter)
    End Sub

    Friend Sub New(table As TextStyles, description As String, _
                   fontName As String, fontStyle As FontStyle, fontSize As Double, _
                   alignment As ParagraphAlignmentCodes, _
                   hasForecolor As Boolean, _
                   forecolor As Color, hasBackcolor As Boolean, _
                   backcolor As Color, _
                   spaceBefore As Double, spaceAfter As Double)

        _table = table

        ' The check runs only when the object is exactly a TextStyle. An instance of a derived
        ' type skips it here and goes straight to ValuesSet, with Nothing as the item because the
        ' style is not yet complete.
        If Me.GetType() Is GetType(TextStyle) Then
            ValuesTest(table, Nothing, description, fontName, fontStyle, fontSize, _
                       alignment, hasForecolor, forecolor, _
                       hasBackcolor, backcolor, _
                       spaceBefore, spaceAfter)
        End If

        ValuesSet(description, fontName, fontStyle, fontSize, _
                       alignment, hasForecolor, forecolor, _
                       hasBackcolor, backcolor, _
                       spaceBefore, spaceAfter)

    End Sub

    ''' <summary>
    ''' Description and font name are compared ignoring case under the current culture, so a
    ''' difference in capitalisation alone is not a difference. Colours use Color.Equals, which in
    ''' System.Drawing also looks at the colour's name, so Color.Black differs from
    ''' Color.FromArgb(0, 0, 0). The fore and back colours are compared even when their Has flag is
    ''' False.
    ''' </summary>
    Protected Function ValuesAreEquals(description As String, _
                                        fontName As String, fontStyle As FontStyle, fontSize As Double, _
                                        alignment As ParagraphAlignmentCodes, _
                                        hasForecolor As Boolean, forecolor As Color, _
                                        hasBackcolor As Boolean, backcolor As Color, _
                                        spaceBefore As Double, spaceAfter As Double) As Boolean


        If String.Compare(description, _description, True) <> 0 OrElse String.Compare(_fontName, fontName, True) <> 0 OrElse _fontStyle <> fontStyle OrElse _fontSize <> fontSize OrElse _
             _alignment <> alignment OrElse _hasForecolor <> hasForecolor OrElse _hasBackcolor <> hasBackcolor OrElse _
             Not _forecolor.Equals(forecolor) OrElse Not _backcolor.Equals(backcolor) OrElse _
             _spaceBefore <> spaceBefore OrElse _spaceAfter <> spaceAfter Then Return False

        Return True
    End Function

    ''' <summary>
    ''' caseSensitive affects only the description; font names are always compared ignoring case.
    ''' With testDescription False, two styles that differ only in description compare equal.
    ''' </summary>
    Public Function ValuesAreEquals(obj As TextStyle, testDescription As Boolean, caseSensitive As Boolean) As Boolean
        Dim testDescriptionValue As Boolean
        If testDescription Then
            testDescriptionValue = String.Compare(obj._description, _description, Not caseSensitive) = 0
        Else
            testDescriptionValue = True
        End If
        If testDescriptionValue = False OrElse _
           String.Compare(_fontName, obj._fontName, True) <> 0 OrElse _fontStyle <> obj._fontStyle OrElse _fontSize <> obj._fontSize OrElse _
             _alignment <> obj._alignment OrElse _hasForecolor <> obj._hasForecolor OrElse _hasBackcolor <> obj._hasBackcolor OrElse _
             Not _forecolor.Equals(obj._forecolor) OrElse Not _backcolor.Equals(obj._backcolor) OrElse _
             _spaceBefore <> obj._spaceBefore OrElse _spaceAfter <> obj._spaceAfter Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Stores the values without any checking. The constructor and Modify run ValuesTest first
    ''' where a check is wanted.
    ''' </summary>
    Protected Sub ValuesSet(description As String, _
                         fontName As String, fontStyle As FontStyle, fontSize As Double, _
                         alignment As ParagraphAlignmentCodes, _
                         hasForecolor As Boolean, _
                         forecolor As Color, hasBackcolor As Boolean, _
                         backcolor As Color, _
                         spaceBefore As Double, spaceAfter As Double)

        _description = description
        _fontName = fontName
        _fontStyle = fontStyle
        _fontSize = fontSize
        _alignment = alignment
        _hasForecolor = hasForecolor
        _hasBackcolor = hasBackcolor
        _forecolor = forecolor
        _backcolor = backcolor
        _spaceBefore = spaceBefore
        _spaceAfter = spaceAfter

    End Sub

    ''' <summary>
    ''' Runs the shared check again on the stored values, passing Me as the item being checked.
    ''' </summary>
    Protected Sub ValuesTest()
        ValuesTest(Table, Me, Description, _fontName, _fontStyle, _fontSize, _
                   _alignment, _hasForecolor, _forecolor, _
                   _hasBackcolor, _backcolor, _
                   _spaceBefore, _spaceAfter)
    End Sub

    ''' <summary>
    ''' The body is empty in this class, so every call returns without throwing.
    ''' </summary>
    Protected Shared Sub ValuesTest(table As TextStyles, item As TextStyle, _
                                    description As String, _
                                    fontName As String, fontStyle As FontStyle, fontSize As Double, _
                                    alignment As ParagraphAlignmentCodes, _
                                    hasForecolor As Boolean, forecolor As Color, _
                                    hasBackcolor As Boolean, backcolor As Color, _
                                    spaceBefore As Double, spaceAfter As Double)

    End Sub

    ''' <summary>
    ''' Turns the outcome of ValuesTest into a return value: True with ex set to Nothing when it
    ''' returns, and False with the caught exception in ex when it throws. The item can be Nothing
    ''' when values are checked for a style that has not been created yet.
    ''' </summary>
    Public Shared Function ValuesAreGood(table As TextStyles, item As TextStyle, _
                         description As String, _
                         fontName As String, fontStyle As FontStyle, fontSize As Double, _
                         alignment As ParagraphAlignmentCodes, _
                         hasForecolor As Boolean, forecolor As Color, _
                         hasBackcolor As Boolean, backcolor As Color, _
                         spaceBefore As Double, spaceAfter As Double, _
                         ByRef ex As Exception) As Boolean
        Try

            ValuesTest(table, item, description, fontName, fontStyle, fontSize, _
                   alignment, hasForecolor, forecolor, _
                   hasBackcolor, backcolor, _
                   spaceBefore, spaceAfter)
            ex = Nothing
            Return True

        Catch exc As Exception
            ex = exc
            Return False
        End Try
    End Function

    Public Function Modify(description As String, _
                         fontName As String, fontStyle As FontStyle, fontSize As Double, _
                         alignment As ParagraphAlignmentCodes, _
                         hasForecolor As Boolean, forecolor As Color, _
                         hasBackcolor As Boolean, backcolor As Color, _
                         spaceBefore As Double, spaceAfter As Double) As Boolean

        ' Returns False and changes nothing when all values already match. Description and font
        ' name are compared ignoring case, so an edit that only changes capitalisation, such as
        ' "titolo" in place of "Titolo", counts as no change and is not stored.
        If ValuesAreEquals(description, fontName, fontStyle, fontSize, _
                 alignment, hasForecolor, forecolor, _
                 hasBackcolor, backcolor, _
                 spaceBefore, spaceAfter) Then Return False

        Dim isMainStyle As Boolean = ValuesAreEquals(Me.Description, fontName, fontStyle, fontSize, _
                                                     alignment, hasForecolor, forecolor, _
                                                     hasBackcolor, backcolor, _
                                                     spaceBefore, spaceAfter)
        ' The check runs before ValuesSet, so a thrown exception leaves Modify with the old
        ' settings still in place.
        ValuesTest(Table, Me, description, fontName, fontStyle, fontSize, _
                   alignment, hasForecolor, forecolor, _
                   hasBackcolor, backcolor, _
                   spaceBefore, spaceAfter)
        ValuesSet(description, fontName, fontStyle, fontSize, _
                  alignment, hasForecolor, forecolor, _
                  hasBackcolor, backcolor, _
                  spaceBefore, spaceAfter)

        ' True tells the caller that the values were different and have been stored.
        Return True
    End Function


    Private _table As TextStyles
    Public ReadOnly Property Table() As TextStyles
        Get
            Return _table
        End Get
    End Property
    Private _description As String
    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property
    Private _fontName As String
    Public ReadOnly Property FontName() As String
        Get
            Return _fontName
        End Get
    End Property
    Private _fontStyle As FontStyle
    Public ReadOnly Property FontStyle() As FontStyle
        Get
            Return _fontStyle
        End Get
    End Property
    Private _fontSize As Double
    Public ReadOnly Property FontSize() As Double
        Get
            Return _fontSize
        End Get
    End Property
    Private _alignment As ParagraphAlignmentCodes
    Public ReadOnly Property Alignment() As ParagraphAlignmentCodes
        Get
            Return _alignment
        End Get
    End Property
    Private _hasForecolor As Boolean
    Public ReadOnly Property HasForecolor() As Boolean
        Get
            Return _hasForecolor
        End Get
    End Property
    Private _forecolor As Color
    Public ReadOnly Property Forecolor() As Color
        Get
            Return _forecolor
        End Get
    End Property
    Private _hasBackcolor As Boolean
    Public ReadOnly Property HasBackcolor() As Boolean
        Get
            Return _hasBackcolor
        End Get
    End Property
    Private _backcolor As Color
    Public ReadOnly Property Backcolor() As Color
        Get
            Return _backcolor
        End Get
    End Property
    Private _spaceBefore As Double
    Public ReadOnly Property SpaceBefore() As Double
        Get
            Return _spaceBefore
        End Get
    End Property
    Private _spaceAfter As Double
    Public ReadOnly Property SpaceAfter() As Double
        Get
            Return _spaceAfter
        End Get
    End Property

    ''' <summary>
    ''' Uses the sample sentence passed through TR.f as the preview text.
    ''' </summary>
    Public Function RtfPreview() As String
        Return RtfPreview(TR.f("Il testo viene formattato in questa maniera."))
    End Function
    Public Function RtfPreview(text As String) As String
        Return RtfPreview(Me, text)
    End Function
    ''' <summary>
    ''' Only the font name, style, size and alignment come from the style. The colour is fixed to
    ''' black, so the fore and back colours and the paragraph spacing do not appear in the preview.
    ''' </summary>
    Public Shared Function RtfPreview(style As TextStyle, text As String) As String
        Return RtfPreview(text, _
                          style.FontName, style.FontStyle, style.FontSize, _
                          Color.Black, style.Alignment)
    End Function
    ''' <summary>
    ''' Joins four parts into the RTF. The font table holds one font at index 0, which \deff0 also
    ''' makes the document default. The colour table has a single entry that becomes index 1. The
    ''' stylesheet is fixed. Finally, one paragraph group wraps the text, which is inserted as
    ''' given.
    ''' </summary>
    Public Shared Function RtfPreview(text As String, _
                                      inFontName As String, inFontStyle As FontStyle, inFontSize As Double, _
                                      inFontColor As Color, _
                                      inAlignment As ParagraphAlignmentCodes) As String

        ' Indice colore del font
        Dim fontColorIndex As String = "1"

        ' Allineamento testo
        Dim paragraphDeclaration As String = "\pard\plain"
        ' An alignment code other than the four listed adds no alignment control word to the
        ' paragraph.
        Select Case inAlignment
            Case ParagraphAlignmentCodes.Center
                paragraphDeclaration &= "\qc"
            Case ParagraphAlignmentCodes.Justify
                paragraphDeclaration &= "\qj"
            Case ParagraphAlignmentCodes.Left
                paragraphDeclaration &= "\ql"
            Case ParagraphAlignmentCodes.Right
                paragraphDeclaration &= "\qr"
        End Select

        ' RTF font sizes are in half-points, hence the doubling. CInt rounds to the nearest
        ' integer with ties going to even: 10 gives \fs20, 10.25 gives 20.5 and then 20, and 10.75
        ' gives 21.5 and then 22.
        Dim fontSize As String = "\fs" & CInt(inFontSize * 2).ToString

        ' Impostazione del carattere e dello stile
        paragraphDeclaration &= fontSize & "\cf" & fontColorIndex
        ' FontStyle is a set of flags, so each flag is tested separately and several can be added.
        ' For a centred, 10-point, bold italic style the paragraph starts with
        ' \pard\plain\qc\fs20\cf1\b\i.
        If (inFontStyle And FontStyle.Bold) <> 0 Then paragraphDeclaration &= "\b"
        If (inFontStyle And FontStyle.Italic) <> 0 Then paragraphDeclaration &= "\i"
        If (inFontStyle And FontStyle.Strikeout) <> 0 Then paragraphDeclaration &= "\strike"
        If (inFontStyle And FontStyle.Underline) <> 0 Then paragraphDeclaration &= "\ul"


        ' Predefinizione delle dichiarazioni

        Dim fontTableDeclaration As String
        ' The name is compared ignoring case, and only this one name gets the modern font family;
        ' every other name is declared with the swiss family.
        If String.Compare(inFontName, "Courier New", True) = 0 Then
            fontTableDeclaration = "{\fonttbl{\f0\fmodern\fcharset0\fprq2" & inFontName & ";}}"
        Else
            fontTableDeclaration = "{\fonttbl{\f0\fswiss\fcharset0\fprq2" & inFontName & ";}}"
        End If

        ' The leading semicolon leaves entry 0 empty, so this RGB entry is index 1, which is why
        ' fontColorIndex is "1". For black it reads \red0\green0\blue0.
        Dim colorTableDeclaration As String = "{\colortbl;\red" & inFontColor.R.ToString & "\green" & inFontColor.G.ToString & "\blue" & inFontColor.B.ToString & ";}"

        ' The stylesheet defines style 0 in the same way whatever arguments are passed.
        Dim styleSheetDeclaration As String = "{\stylesheet{\ql\faauto\adjustright\fs24\cgrid\snext0 Normal;}}"

        ' Definizione del testo da attribuire al RTF
        Return "{\rtf1\ansi\ansicpg1252\uc1 \deff0\deflang1040\deflangfe1040" & _
                fontTableDeclaration & _
                colorTableDeclaration & _
                styleSheetDeclaration & _
               "{" & paragraphDeclaration & "{" & text & _
               "}{\par}}}"

    End Function
End Class
