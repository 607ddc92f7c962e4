' Holds the table layout styles: TableStyles is a list of TableStyle objects that adds two
' built-in entries when it is constructed and creates further entries through an Add overload that
' returns the new style. Each TableStyle keeps a reference to the list that owns it, and its
' settings are stored only through ValuesSet, which is reached from the constructors and from
' Modify. A change always follows the same order: compare with the current values, run the shared
' ValuesTest check, then store. So a check that throws leaves the style unchanged. ValuesAreGood
' runs the same check in advance and hands back any exception instead of letting it propagate.
Imports System.Collections.Generic
Imports System.Drawing

Public Class TableStyles
    Inherits List(Of TableStyle)

    ''' <summary>
    ''' Adds the two built-in styles in a fixed order, so in a new list the predefined style is at
    ''' index 0 and the raw-text style is at index 1. Apart from their descriptions, the two differ
    ''' only in the rawFormat flag (False, then True) and the stored interspace (5, then 4). Both
    ''' have a light grey header, an empty cell colour array, interspace switched off and 144 as the
    ''' raw character count.
    ''' </summary>
    Public Sub New()
        'Predefined style
        _predefinedStyle = New TableStyle(Me, TR.f("Normale"), True, 1, True, False, 144, Color.FromArgb(192, 192, 192), New Color() {}, False, 5)
        Add(_predefinedStyle)

        '"RAW" style
        _rawStyle = New TableStyle(Me, TR.f("Testo piano"), True, 1, True, True, 144, Color.FromArgb(192, 192, 192), New Color() {}, False, 4)
        Add(_rawStyle)
    End Sub

    ''' <summary>
    ''' The style is kept in a field as well as in the list, so PredefinedStyle keeps returning this
    ''' instance even if list operations later move or remove it.
    ''' </summary>
    Private _predefinedStyle As TableStyle
    Public ReadOnly Property PredefinedStyle() As TableStyle
        Get
            Return _predefinedStyle
        End Get
    End Property

    ''' <summary>
    ''' Same arrangement as the predefined style: this field keeps the raw-text instance added
    ''' second by the constructor.
    ''' </summary>
    Private _rawStyle As TableStyle
    Public ReadOnly Property RawStyle() As TableStyle
        Get
            Return _rawStyle
        End Get
    End Property

    ''' <summary>
    ''' Builds a style owned by this list, appends it at the end and returns it so the caller can
    ''' keep a reference. Overloads leaves the inherited Add(item) available, and the line below
    ''' calls it.
    ''' </summary>
    Public Overloads Function Add(description As String, useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, widthFitting As Boolean, rawFormat As Boolean, charsNumberRaw As Integer, headerBackcolor As Color, cellBackcolors As Color(), useItemInterspace As Boolean, interspace As Double) As TableStyle
        Dim item As New TableStyle(Me, description, useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, headerBackcolor, cellBackcolors, useItemInterspace, interspace)
        Add(item)
        Return item
    End Function

End Class

''' <summary>
''' A single table layout style. Its settings can only be read through read-only properties and can
''' only be changed through Modify, which checks before storing.
''' </summary>
Public Class TableStyle

    Private _showBorder As Boolean
    Private _borderWidth As Double
    Private _showUpperBorder As Boolean
    Private _showLowerBorder As Boolean
    Private _showLeftBorder As Boolean
    Private _showRightBorder As Boolean
    Private _fillingOrder As TableStyle.FillingOrder

    ''' <summary>
    ''' Copies every setting of obj but attaches the copy to the list passed in table, which does
    ''' not have to be obj's owner. ValuesSet copies the colour array again, so the two styles do
    ''' not share one array.
    ''' </summary>
    Public Sub New(table As TableStyles, obj As TableStyle)
        Me.New(table, obj.Description, _
               obj._useMoreItemsPerRow, obj._itemsCountPerRow, obj._widthFitting, _
               obj._rawFormat, obj._charsNumberRaw, _
               obj._headerBackcolor, obj._cellBackcolors, obj._useItemInterspace, obj._itemInterspace)
    End Sub

    ''' <summary>
    ''' Friend, so only code in the same assembly, such as TableStyles, can create a style from
    ''' explicit values.
    ''' </summary>
    Friend Sub New(table As TableStyles, description As String, _
               useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, widthFitting As Boolean, _
               rawFormat As Boolean, charsNumberRaw As Integer, _
               headerBackcolor As Color, cellBackcolors As Color(), _
               useItemInterspace As Boolean, itemInterspace As Double)

        _table = table

        ' The check runs only when the object is exactly a TableStyle. For an instance of a
        ' derived type this test is False, and construction goes straight to ValuesSet. Nothing is
        ' passed as the item because the style is not yet complete.
        If Me.GetType() Is GetType(TableStyle) Then
            ValuesTest(table, Nothing, description, _
                       useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, _
                       headerBackcolor, cellBackcolors, _
                       useItemInterspace, itemInterspace)
        End If

        ValuesSet(description, _
                  useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, _
                  headerBackcolor, cellBackcolors, _
                  useItemInterspace, itemInterspace)
    End Sub

    Private _table As TableStyles
    Public ReadOnly Property Table() As TableStyles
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

    ''' <summary>
    ''' Compares candidate values with the stored ones. The description uses ordinal, case-sensitive
    ''' String.Equals. The header colour uses the Color operator, which in System.Drawing also
    ''' compares the colour's name and known-colour state, so Color.Black and Color.FromArgb(0, 0,
    ''' 0) count as different. The cell colour arrays go through Datas.ArraysAreEqual.
    ''' </summary>
    Protected Function ValuesAreEquals(description As String, useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, widthFitting As Boolean, rawFormat As Boolean, charsNumberRaw As Integer, headerBackcolor As Color, cellBackcolors As Color(), useItemInterspace As Boolean, itemInterspace As Double) As Boolean
        If Not String.Equals(description, _description) Then Return False
        If useMoreItemsPerRow <> _useMoreItemsPerRow OrElse itemsCountPerRow <> _itemsCountPerRow OrElse widthFitting <> _widthFitting OrElse rawFormat <> _rawFormat OrElse charsNumberRaw <> _charsNumberRaw OrElse headerBackcolor <> _headerBackcolor OrElse Not Datas.ArraysAreEqual(cellBackcolors, _cellBackcolors) OrElse useItemInterspace <> _useItemInterspace OrElse itemInterspace <> _itemInterspace Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Compares two styles field by field. With testDescription False the descriptions are ignored,
    ''' so two styles that differ only in name compare equal. Otherwise caseSensitive chooses
    ''' Ordinal or OrdinalIgnoreCase; for example "Normale" and "normale" match only when
    ''' caseSensitive is False.
    ''' </summary>
    Public Function ValuesAreEquals(obj As TableStyle, testDescription As Boolean, caseSensitive As Boolean) As Boolean
        If testDescription AndAlso Not String.Equals(obj._description, _description, If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) Then Return False
        If obj._useMoreItemsPerRow <> _useMoreItemsPerRow OrElse obj._itemsCountPerRow <> _itemsCountPerRow OrElse obj._widthFitting <> _widthFitting OrElse obj._rawFormat <> _rawFormat OrElse obj._charsNumberRaw <> _charsNumberRaw OrElse obj._headerBackcolor <> _headerBackcolor OrElse Not Datas.ArraysAreEqual(obj._cellBackcolors, _cellBackcolors) OrElse obj._useItemInterspace <> _useItemInterspace OrElse obj._itemInterspace <> _itemInterspace Then Return False
        Return True
    End Function

    ''' <summary>
    ''' This is the only place where settings are written, and it does no checking of its own, so
    ''' Modify and the constructor decide whether ValuesTest runs first.
    ''' </summary>
    Protected Sub ValuesSet(description As String, _
                                      useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, widthFitting As Boolean, rawFormat As Boolean, charsNumberRaw As Integer, _
                                      headerBackcolor As Color, cellBackcolors As Color(), _
                                      useItemInterspace As Boolean, itemInterspace As Double)

        _description = description
        _useMoreItemsPerRow = useMoreItemsPerRow
        _itemsCountPerRow = itemsCountPerRow
        _widthFitting = widthFitting
        _rawFormat = rawFormat
        _charsNumberRaw = charsNumberRaw
        _headerBackcolor = headerBackcolor
        ' The incoming colours are copied into a new array, so later edits to the caller's array
        ' do not reach the style. Nothing becomes a zero-length array (ReDim to upper bound -1),
        ' so CellBackcolors is not Nothing once a style has been built.
        If cellBackcolors IsNot Nothing Then
            ReDim _cellBackcolors(cellBackcolors.Length - 1)
            cellBackcolors.CopyTo(_cellBackcolors, 0)
        Else
            ReDim _cellBackcolors(-1)
        End If
        _useItemInterspace = useItemInterspace
        _itemInterspace = itemInterspace

    End Sub

    ''' <summary>
    ''' Runs the shared check again on the values currently stored, passing Me as the item being
    ''' checked.
    ''' </summary>
    Protected Sub ValuesTest()
        ValuesTest(Table, Me, Description, _
                   _useMoreItemsPerRow, _itemsCountPerRow, _widthFitting, _rawFormat, _charsNumberRaw, _
                   _headerBackcolor, _cellBackcolors, _
                   _useItemInterspace, _itemInterspace)
    End Sub

    ' -------- Static part

    Protected Shared Sub ValuesTest(table As TableStyles, item As TableStyle, _
                                    description As String, _
                                    useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, widthFitting As Boolean, rawFormat As Boolean, charsNumberRaw As Integer, _
                                    headerBackcolor As Color, cellBackcolors As Color(), _
                                    useItemInterspace As Boolean, itemInterspace As Double)
        'Usata dalle classi derivate
    End Sub

    ''' <summary>
    ''' Runs the shared ValuesTest inside a Try block. If it returns normally, ex is set to Nothing
    ''' and the result is True; if it throws, the exception is handed back through ex with a False
    ''' result. The shared ValuesTest body in this class is empty, so here the call returns True.
    ''' The item can be Nothing when values are checked for a style that does not exist yet.
    ''' </summary>
    Public Shared Function ValuesAreGood(table As TableStyles, item As TableStyle, _
                                         description As String, _
                                         useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, widthFitting As Boolean, rawFormat As Boolean, charsNumberRaw As Integer, _
                                         headerBackcolor As Color, cellBackcolors As Color(), _
                                         useItemInterspace As Boolean, itemInterspace As Double, _
                                         ByRef ex As Exception) As Boolean
        Try

            ValuesTest(table, item, description, _
                       useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, _
                       headerBackcolor, cellBackcolors, _
                       useItemInterspace, itemInterspace)
            ex = Nothing
            Return True

        Catch exc As Exception
            ex = exc
            Return False
        End Try
    End Function

    ' -------

    Public Function Modify(description As String, _
                           useMoreItemsPerRow As Boolean, itemsCountPerRow As Integer, _
                           widthFitting As Boolean, rawFormat As Boolean, _
                           charsNumberRaw As Integer, _
                           headerBackcolor As Color, cellBackcolors As Color(), _
                           useItemInterspace As Boolean, itemInterspace As Double) As Boolean

        ' Returns False and changes nothing when every value, including the description, already
        ' matches. The description is compared case-sensitively here, so renaming "Normale" to
        ' "normale" counts as a change and is stored.
        If ValuesAreEquals(description, useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, headerBackcolor, cellBackcolors, useItemInterspace, itemInterspace) Then Return False

        Dim isMainStyle As Boolean = ValuesAreEquals(Me.Description, useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, headerBackcolor, cellBackcolors, useItemInterspace, itemInterspace)

        ' The check runs before ValuesSet, so if ValuesTest throws, the exception leaves Modify
        ' and the old settings stay in place.
        ValuesTest(Table, Me, description, _
                   useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, _
                   headerBackcolor, cellBackcolors, _
                   useItemInterspace, itemInterspace)
        ValuesSet(description, _
                  useMoreItemsPerRow, itemsCountPerRow, widthFitting, rawFormat, charsNumberRaw, _
                  headerBackcolor, cellBackcolors, _
                  useItemInterspace, itemInterspace)


        ' True tells the caller that at least one value was different and the new set has been
        ' stored.
        Return True
    End Function

    Private _useMoreItemsPerRow As Boolean
    Public ReadOnly Property UseMoreItemsPerRow() As Boolean
        Get
            Return _useMoreItemsPerRow
        End Get
    End Property

    Private _itemsCountPerRow As Integer
    Public ReadOnly Property ItemsCountPerRow() As Integer
        Get
            Return _itemsCountPerRow
        End Get
    End Property

    Private _widthFitting As Boolean
    Public ReadOnly Property WidthFitting() As Boolean
        Get
            Return _widthFitting
        End Get
    End Property

    Private _rawFormat As Boolean
    Public ReadOnly Property RawFormat() As Boolean
        Get
            Return _rawFormat
        End Get
    End Property

    Private _charsNumberRaw As Integer
    Public ReadOnly Property CharsNumberRaw() As Integer
        Get
            Return _charsNumberRaw
        End Get
    End Property

    Private _headerBackcolor As Color
    Public ReadOnly Property HeaderBackcolor() As Color
        Get
            Return _headerBackcolor
        End Get
    End Property

    ''' <summary>
    ''' The property returns the stored array itself rather than a copy of it.
    ''' </summary>
    Private _cellBackcolors As Color()
    Public ReadOnly Property CellBackcolors() As Color()
        Get
            Return _cellBackcolors
        End Get
    End Property

    Private _useItemInterspace As Boolean
    Public ReadOnly Property UseItemInterspace() As Boolean
        Get
            Return _useItemInterspace
        End Get
    End Property

    Private _itemInterspace As Double
    Public ReadOnly Property ItemInterspace() As Double
        Get
            Return _itemInterspace
        End Get
    End Property

    ''' <summary>
    ''' RowColumn and ColumnRow are the two values of this nested enum, which is the type of the
    ''' _fillingOrder field.
    ''' </summary>
    Public Enum FillingOrder
        RowColumn = 0
        ColumnRow = 1
    End Enum

End Class
