' Keeps the text styles of a document as a list of TextStyle objects. The constructor fills it
' with eleven built-in styles, and each one is also held in its own field behind a read-only
' property, so code can reach the header-cell style, for example, without searching by name.
' Built-in sizes are offsets from TextStyle.DefaultFontSize, and the fonts come from the shared
' defaults that TextStyle reads from the system. Further styles are appended through an Add
' overload that returns the new item, and IndexOf finds a style by its description, ignoring case.
Imports System.Collections.Generic
Imports System.Drawing

Public Class TextStyles
    Inherits List(Of TextStyle)

    Public Sub New()
        CreateMissingStyles()
    End Sub

    ''' <summary>
    ''' Each built-in style is created only while its field is Nothing, so a second call would add
    ''' nothing that is already present. In a new list the eleven styles are appended in this order,
    ''' which fixes their indexes from 0 to 10. With the default size of 10, the three cell styles
    ''' are 8, the symbols style is 10, "Titolo 1" to "Titolo 5" are 22, 14, 12, 11 and 10, and the
    ''' last style is 9.
    ''' </summary>
    Private Sub CreateMissingStyles()
        If _predefinedStyle Is Nothing Then
            ' Every built-in style is given black and white colours but with both Has flags False,
            ' and all have zero spacing before and after.
            _predefinedStyle = New TextStyle(Me, TR.f("Normale"), TextStyle.DefaultFontName, TextStyle.DefaultFontStyle, TextStyle.DefaultFontSize, ParagraphAlignmentCodes.Justify, False, Color.Black, False, Color.White, 0, 0)
            Add(_predefinedStyle)
        End If
        If _headerCellStyle Is Nothing Then
            _headerCellStyle = New TextStyle(Me, TR.f("Cella intestazione"), TextStyle.DefaultFontName, FontStyle.Bold, TextStyle.DefaultFontSize - 2, ParagraphAlignmentCodes.Center, False, Color.Black, False, Color.White, 0, 0)
            Add(_headerCellStyle)
        End If
        If _numberCellStyle Is Nothing Then
            _numberCellStyle = New TextStyle(Me, TR.f("Cella numerica"), TextStyle.DefaultMonospacedFontName, FontStyle.Regular, TextStyle.DefaultFontSize - 2, ParagraphAlignmentCodes.Right, False, Color.Black, False, Color.White, 0, 0)
            Add(_numberCellStyle)
        End If
        If _centeredCellStyle Is Nothing Then
            _centeredCellStyle = New TextStyle(Me, TR.f("Cella centrata"), TextStyle.DefaultMonospacedFontName, FontStyle.Regular, TextStyle.DefaultFontSize - 2, ParagraphAlignmentCodes.Center, False, Color.Black, False, Color.White, 0, 0)
            Add(_centeredCellStyle)
        End If
        If _symbolsStyle Is Nothing Then
            _symbolsStyle = New TextStyle(Me, TR.f("Simboli"), TextStyle.DefaultFontName, FontStyle.Italic, TextStyle.DefaultFontSize, ParagraphAlignmentCodes.Justify, False, Color.Black, False, Color.White, 0, 0)
            Add(_symbolsStyle)
        End If
        If _biggestStyle Is Nothing Then
            _biggestStyle = New TextStyle(Me, TR.f("Titolo 1"), TextStyle.DefaultFontName, FontStyle.Bold, TextStyle.DefaultFontSize + 12, ParagraphAlignmentCodes.Center, False, Color.Black, False, Color.White, 0, 0)
            Add(_biggestStyle)
        End If
        If _bigStyle Is Nothing Then
            _bigStyle = New TextStyle(Me, TR.f("Titolo 2"), TextStyle.DefaultFontName, FontStyle.Bold, TextStyle.DefaultFontSize + 4, ParagraphAlignmentCodes.Center, False, Color.Black, False, Color.White, 0, 0)
            Add(_bigStyle)
        End If
        If _titleStyle Is Nothing Then
            _titleStyle = New TextStyle(Me, TR.f("Titolo 3"), TextStyle.DefaultFontName, FontStyle.Bold, TextStyle.DefaultFontSize + 2, ParagraphAlignmentCodes.Left, False, Color.Black, False, Color.White, 0, 0)
            Add(_titleStyle)
        End If
        If _title4Style Is Nothing Then
            _title4Style = New TextStyle(Me, TR.f("Titolo 4"), TextStyle.DefaultFontName, FontStyle.Bold, TextStyle.DefaultFontSize + 1, ParagraphAlignmentCodes.Left, False, Color.Black, False, Color.White, 0, 0)
            Add(_title4Style)
        End If
        If _title5Style Is Nothing Then
            _title5Style = New TextStyle(Me, TR.f("Titolo 5"), TextStyle.DefaultFontName, FontStyle.Bold, TextStyle.DefaultFontSize, ParagraphAlignmentCodes.Left, False, Color.Black, False, Color.White, 0, 0)
            Add(_title5Style)
        End If
        If _inclusionStyle Is Nothing Then
            _inclusionStyle = New TextStyle(Me, TR.f("Verifiche"), TextStyle.DefaultMonospacedFontName, FontStyle.Regular, TextStyle.DefaultFontSize - 1, ParagraphAlignmentCodes.Left, False, Color.Black, False, Color.White, 0, 0)
            Add(_inclusionStyle)
        End If
    End Sub

    ''' <summary>
    ''' Builds a style owned by this list, appends it at the end and returns it. Overloads leaves
    ''' the inherited Add(item) available, and the line below calls it.
    ''' </summary>
    Public Overloads Function Add(description As String, fontName As String, fontStyle As FontStyle, fontSize As Double, alignment As ParagraphAlignmentCodes, hasForeColor As Boolean, foreColor As Color, hasBackColor As Boolean, backColor As Color, spaceBefore As Double, spaceAfter As Double) As TextStyle
        Dim item As New TextStyle(Me, description, fontName, fontStyle, fontSize, alignment, hasForeColor, foreColor, hasBackColor, backColor, spaceBefore, spaceAfter)
        Add(item)
        Return item
    End Function

    ''' <summary>
    ''' A read-only shadow of the list indexer: through a TextStyles reference, items can be read by
    ''' index but not replaced. An index outside 0 to Count - 1 makes the base list throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(index As Integer) As TextStyle
        Get
            Return MyBase.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Scans the list in order, comparing descriptions ignoring case under the current culture, and
    ''' returns the first match. So when two styles share a description, the later one is never
    ''' found. An empty list or no match returns -1. Overloads keeps the inherited
    ''' IndexOf(TextStyle) available as well.
    ''' </summary>
    Public Overloads Function IndexOf(searchName As String) As Integer
        Dim i As Integer
        For i = 0 To Count - 1
            If String.Compare(Me(i).Description, searchName, True) = 0 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Each built-in style field is set once by CreateMissingStyles and the same instance is added
    ''' to the list, so these properties keep returning it even after the list itself changes.
    ''' </summary>
    Private _predefinedStyle As TextStyle
    Public ReadOnly Property PredefinedStyle() As TextStyle
        Get
            Return _predefinedStyle
        End Get
    End Property

    ''' <summary>
    ''' Bold and centred at the default size plus 12, making it the largest of the built-in styles.
    ''' </summary>
    Private _biggestStyle As TextStyle
    Public ReadOnly Property BiggestStyle() As TextStyle
        Get
            Return _biggestStyle
        End Get
    End Property

    Private _bigStyle As TextStyle
    Public ReadOnly Property BigStyle() As TextStyle
        Get
            Return _bigStyle
        End Get
    End Property

    Private _titleStyle As TextStyle
    Public ReadOnly Property TitleStyle() As TextStyle
        Get
            Return _titleStyle
        End Get
    End Property

    ''' <summary>
    ''' Together with Title5Style, this continues the bold, left-aligned heading series at the
    ''' default size plus 1 and plus 0.
    ''' </summary>
    Private _title4Style As TextStyle
    Public ReadOnly Property Title4Style() As TextStyle
        Get
            Return _title4Style
        End Get
    End Property

    Private _title5Style As TextStyle
    Public ReadOnly Property Title5Style() As TextStyle
        Get
            Return _title5Style
        End Get
    End Property

    Private _symbolsStyle As TextStyle
    Public ReadOnly Property SymbolsStyle() As TextStyle
        Get
            Return _symbolsStyle
        End Get
    End Property

    Private _headerCellStyle As TextStyle
    Public ReadOnly Property HeaderCellStyle() As TextStyle
        Get
            Return _headerCellStyle
        End Get
    End Property

    Private _numberCellStyle As TextStyle
    Public ReadOnly Property NumberCellStyle() As TextStyle
        Get
            Return _numberCellStyle
        End Get
    End Property

    Private _centeredCellStyle As TextStyle
    Public ReadOnly Property CenteredCellStyle() As TextStyle
        Get
            Return _centeredCellStyle
        End Get
    End Property

    ''' <summary>
    ''' Uses the monospace default font, left-aligned, at one point below the default size.
    ''' </summary>
    Private _inclusionStyle As TextStyle
    Public ReadOnly Property InclusionStyle() As TextStyle
        Get
            Return _inclusionStyle
        End Get
    End Property

End Class
