''' <summary>
''' Describes one column of a possibly nested column header: its field key, header text, width,
''' visibility, content type, formatting, description and two text styles. Parent and children are
''' kept as integer positions in the owning ColumnPackager, not as object references. Every
''' navigation member resolves those positions through Packager, so it yields Nothing while no
''' packager is set. Group widths and leaf counts are computed recursively over visible children,
''' and a group's own width is ignored once it has children. Linking is one-sided: AddChild and the
''' Parent setter each update only this node, so callers must set both sides themselves.
''' </summary>
Public Class ColumnNode
    Private _packager As ColumnPackager
    ''' <summary>
    ''' Stored in _parent for a root node; GetNodeDepth in ColumnPackager tests against the literal
    ''' -1, so the two values must stay equal.
    ''' </summary>
    Public Const NoParent As Integer = -1
    Private _field As String
    Private _header As String
    Private _width As Double
    Private _visible As Boolean
    Private _contentType As ContentType
    Private _formatting As String
    ''' <summary>
    ''' Whole-number width kept apart from _width; AddNode defaults it to CInt of the width, and
    ''' nothing here derives one from the other afterwards.
    ''' </summary>
    Private _assignedWidth As Integer
    Private _description As String
    ''' <summary>
    ''' Both styles are held by reference: clones share the same TextStyle objects, equality tests
    ''' identity, and RemovedHandler clears them.
    ''' </summary>
    Private _cellStyle As TextStyle
    Private _headerStyle As TextStyle
    ''' <summary>
    ''' Packager positions of the children in insertion order, with duplicates allowed; Nothing
    ''' means there are no children.
    ''' </summary>
    Private _children() As Integer
    ''' <summary>
    ''' Packager position of the parent, or NoParent for a root.
    ''' </summary>
    Private _parent As Integer
    ''' <summary>
    ''' Used only for clones; the fields stay at their defaults until SetDataInClone fills them.
    ''' </summary>
    Private Sub New()
        'nothing
    End Sub
    Public Sub New(ByVal inField As String, _
                ByVal inHeader As String, _
                ByVal inWidth As Double, _
                ByVal visible As Boolean, _
                ByVal content As ContentType, _
                ByVal formatting As String, _
                ByVal assignedWidth As Integer, _
                ByVal description As String, _
                ByVal cellStyle As TextStyle, _
                ByVal headerStyle As TextStyle)
        ' Every new node starts as a root; links are added later by position.
        _parent = NoParent
        _field = inField
        _header = inHeader
        _width = inWidth
        _visible = visible
        _contentType = content
        _formatting = formatting
        _assignedWidth = assignedWidth
        _description = description
        _cellStyle = cellStyle
        _headerStyle = headerStyle
    End Sub

    ''' <summary>Crea una versione "vuota" (senza contenuto) del nodo
    ''' originale.</summary>
    Public Shared Function CreateAsEmpty(ByVal original As ColumnNode) _
        As ColumnNode
        Dim ris As New ColumnNode()
        ' Copies every field, including the parent and child positions, but not the packager, so
        ' the result cannot navigate until one is assigned.
        original.SetDataInClone(ris)
        ris.Header = ""
        Return ris
    End Function


    ''' <summary>Confronta i vari campi dell'istanza corrente
    ''' con quelli dell'istanza passata come parametro.</summary>
    ''' <param name="obj">Valore da confrontare con l'istanza corrente.</param>
    ''' <returns>Se ogni campo dei due oggetti risulta uguale:
    ''' <c>True</c>, altrimenti <c>False</c>.</returns>
    Protected Function ValuesAreEquals(ByVal obj As Object) As Boolean
        Dim comp As ColumnNode
        ' DirectCast requires obj to be a ColumnNode; any other type throws InvalidCastException.
        comp = DirectCast(obj, ColumnNode)
        If comp._width <> _width Then Return False
        If comp._visible <> _visible Then Return False
        If comp._contentType <> _contentType Then Return False
        ' Formatting uses the VB <> operator, for which Nothing equals an empty string, while
        ' field, header and description go through String.Compare, which is case-sensitive and
        ' culture-aware and keeps Nothing apart from an empty string.
        If comp._formatting <> _formatting Then Return False
        If comp._assignedWidth <> _assignedWidth Then Return False
        If String.Compare(comp._field, _field) <> 0 Then Return False
        If String.Compare(comp._header, _header) <> 0 Then Return False
        If String.Compare(comp._description, _description) <> 0 Then Return False
        ' The styles must be the very same objects; equal-looking copies count as different.
        If comp._cellStyle IsNot _cellStyle Then Return False
        If comp._headerStyle IsNot _headerStyle Then Return False
        ' Links are compared as raw positions and the packager itself is not compared, so a match
        ' only means the same layout.
        If comp._parent <> _parent Then Return False
        If Not Datas.ArraysAreEqual(comp._children, _children) Then Return False
        comp = Nothing
        Return True
    End Function

    ''' <summary>Crea un clone senza dati dell'istanza corrente.</summary>
    ''' <returns>Un clone senza dati dell'istanza corrente.</returns>
    Protected Function GetEmptyClone() As ColumnNode
        Return New ColumnNode()
    End Function

    ''' <summary>Imposta nell'oggetto passato come parametro i
    ''' valori attualmente presenti nell'istanza corrente.</summary>
    ''' <param name="obj">Oggetto in cui inserire i dati attualmente presenti
    ''' in questa istanza.</param>
    Protected Sub SetDataInClone(ByVal obj As ColumnNode)
        Dim i As Integer
        With obj
            ._field = _field
            ._header = _header
            ._width = _width
            ._visible = _visible
            ._assignedWidth = _assignedWidth
            ._contentType = _contentType
            ._formatting = _formatting
            ._description = _description
            ._parent = _parent
            ' A new array is filled element by element, so a later AddChild or RemoveChild on
            ' either node leaves the other untouched.
            If Not _children Is Nothing Then
                ReDim ._children(_children.Length - 1)
                For i = 0 To ._children.Length - 1
                    ._children(i) = _children(i)
                Next
            Else
                ._children = Nothing
            End If
            ._cellStyle = _cellStyle
            ._headerStyle = _headerStyle
        End With
    End Sub

    ''' <summary>Indica se viene mantenuto un riferimento ad un certo
    ''' oggetto.</summary>
    Protected Function HasHardRef(ByVal obj As Object) As Boolean
        ' Falls through to the default False when obj is neither style.
        If obj Is _cellStyle Then Return True
        If obj Is _headerStyle Then Return True
    End Function

    ''' <summary>Indica se viene mantenuto un riferimento ad un certo
    ''' oggetto attraverso un riferimento non forte.</summary>
    Protected Function HasSoftRef(ByVal obj As Object) As Boolean
        Return False
    End Function

    ''' <summary>Gestisce delle speciali operazioni che devono essere eseguite
    ''' nel momento in cui viene rimosso un riferimento verso un certo oggetto.</summary>
    Protected Sub RemovedHandler(ByVal obj As Object)
        ' Both checks run, so a style used for cells and header alike is cleared from both.
        If obj Is _cellStyle Then _cellStyle = Nothing
        If obj Is _headerStyle Then _headerStyle = Nothing
    End Sub


    Public Property Packager() As ColumnPackager
        Get
            Return _packager
        End Get
        Friend Set(ByVal value As ColumnPackager)
            _packager = value
        End Set
    End Property

    Public Property Field() As String
        Get
            Return _field
        End Get
        Set(ByVal value As String)
            _field = value
        End Set
    End Property

    Public Property Header() As String
        Get
            Return _header
        End Get
        Set(ByVal value As String)
            _header = value
        End Set
    End Property

    Public Property Content() As ContentType
        Get
            Return _contentType
        End Get
        Set(ByVal value As ContentType)
            ' Only Generic and Number pass here; the constructor and SetDataInClone assign the
            ' field directly.
            If value <> ContentType.Number AndAlso value <> ContentType.Generic Then _
                Throw New NotSupportedException("Questo tipo di dato non è ancora supportato.")
            _contentType = value
        End Set
    End Property

    Public Property Formatting() As String
        Get
            Return _formatting
        End Get
        Set(ByVal value As String)
            _formatting = value
        End Set
    End Property

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            ' Zero or negative values are ignored and the old width is kept; AddNodes copies
            ' widths through this setter, so a copied width of 0 stays 0.
            If (value > 0) Then _width = value
        End Set
    End Property

    Public Property AssignedWidth() As Integer
        Get
            Return _assignedWidth
        End Get
        Set(ByVal value As Integer)
            _assignedWidth = value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return _visible
        End Get
        Set(ByVal value As Boolean)
            _visible = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same text as Header.
    ''' </summary>
    Public ReadOnly Property ShownHeader() As String
        Get
            Return _header
        End Get
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property CellStyle() As TextStyle
        Get
            Return _cellStyle
        End Get
        Set(ByVal value As TextStyle)
            _cellStyle = value
        End Set
    End Property

    Public Property HeaderStyle() As TextStyle
        Get
            Return _headerStyle
        End Get
        Set(ByVal value As TextStyle)
            _headerStyle = value
        End Set
    End Property

#Region "Children"
    Public Sub AddChild(ByVal child As ColumnNode)
        ' Stores the child's packager position; a node not held by Packager gives -1, which is
        ' stored as it is. Packager must be set.
        AddChild(Packager.IndexOf(child))
    End Sub

    Public Sub AddChild(ByVal index As Integer)
        If _children Is Nothing Then
            ReDim _children(0)
        Else
            ' ReDim Preserve takes an upper bound, so passing the old length grows the array by
            ' one: length 2 becomes 3, and the new slot 2 is filled below.
            ReDim Preserve _children(_children.Length)
        End If
        _children(_children.Length - 1) = index
    End Sub

    Public Sub RemoveChild(ByVal child As ColumnNode)
        ' Finds where the child's packager position sits inside _children; only the first
        ' occurrence is removed.
        Dim pos As Integer = Array.IndexOf(_children, Packager.IndexOf(child))
        If pos >= 0 Then RemoveChild(pos)
    End Sub

    ''' <summary>
    ''' Here index is a position within _children, unlike AddChild(Integer), whose argument is a
    ''' packager position.
    ''' </summary>
    Public Sub RemoveChild(ByVal index As Integer)
        Dim i As Integer
        If _children.Length > 1 Then
            ' Shifts left, then drops the last slot: removing position 1 from {4, 7, 9} gives {4,
            ' 9, 9}, then {4, 9}.
            For i = index + 1 To _children.Length - 1
                _children(i - 1) = _children(i)
            Next
            ReDim Preserve _children(_children.Length - 2)
        Else
            ' Nothing, not an empty array, marks the childless state, matching a newly built node.
            _children = Nothing 'now i have not children
        End If
    End Sub

    ''' <summary>
    ''' index is a position in _children; the result is Nothing when there are no children or no
    ''' packager.
    ''' </summary>
    Default Public ReadOnly Property Children(ByVal index As Integer) As ColumnNode
        Get
            If _children IsNot Nothing AndAlso Packager IsNot Nothing Then
                Return Packager(_children(index))
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ChildrenCount() As Integer
        Get
            ' With no children the getter falls through to the default 0.
            If _children IsNot Nothing Then Return _children.Length
        End Get
    End Property

    ''' <summary>
    ''' Counts the visible leaves below this node. A visible child adds its own visible-leaf count,
    ''' or 1 when that count is 0, and hidden children and their subtrees add nothing. Example: a
    ''' visible child with two visible leaves, a visible leaf and a hidden child give 2 + 1 = 3.
    ''' </summary>
    Public ReadOnly Property VisibleChildrenCount() As Integer
        Get
            Dim result As Integer
            If _children IsNot Nothing AndAlso Packager IsNot Nothing Then
                Dim tmp As ColumnNode
                Dim i As Integer
                Dim q As Integer
                For i = 0 To _children.Length - 1
                    tmp = Children(i)
                    If Not tmp Is Nothing AndAlso tmp.Visible Then
                        q = tmp.VisibleChildrenCount
                        ' q is 0 both for a leaf and for a child whose own children are all
                        ' hidden, so either counts as one column.
                        If q <> 0 Then
                            result += q
                        Else
                            result += 1
                        End If
                    End If
                Next
            End If
            Return result
        End Get
    End Property


    ''' <summary>
    ''' Width of the columns this node spans: a leaf returns its own width, while a group returns
    ''' the recursive sum over its visible children. Example: visible children of 40 and 60 plus a
    ''' hidden one of 30 give 100, and a group with every child hidden gives 0.
    ''' </summary>
    Public Function GetChildrenWidth() As Double
        Dim result As Double
        ' Without a packager the children cannot be resolved, so the node is measured as a leaf.
        If _children IsNot Nothing AndAlso Packager IsNot Nothing AndAlso _
            _children.Length <> 0 Then
            Dim tmp As ColumnNode
            Dim i As Integer
            For i = 0 To _children.Length - 1
                tmp = Children(i)
                If Not tmp Is Nothing AndAlso tmp.Visible Then
                    result += tmp.GetChildrenWidth
                End If
            Next
            Return result
        Else
            Return _width
        End If
    End Function

    ''' <summary>
    ''' Raw packager position of the parent; AddNodes shifts it by an offset when copying.
    ''' </summary>
    Public Property ParentIndex() As Integer
        Get
            Return _parent
        End Get
        Set(ByVal value As Integer)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' Raw packager position of the child at the given slot of _children; AddNodes reads it to
    ''' remap links.
    ''' </summary>
    Public Property ChildIndex(ByVal index As Integer) As Integer
        Get
            Return _children(index)
        End Get
        Set(value As Integer)
            _children(index) = value
        End Set
    End Property

    Public Property Parent() As ColumnNode
        Get
            If _parent >= 0 AndAlso Packager IsNot Nothing Then
                Return Packager(_parent)
            End If
            Return Nothing
        End Get
        Set(ByVal value As ColumnNode)
            ' A node not held by Packager yields -1, which equals NoParent and turns this node
            ' into a root; the parent's child list is not touched.
            _parent = Packager.IndexOf(value)
        End Set
    End Property

    ''' <summary>
    ''' Walks up level steps: 0 is this node, 1 the parent and 2 the grandparent. A negative level,
    ''' or reaching a root before level steps, gives Nothing.
    ''' </summary>
    Public ReadOnly Property Parent(ByVal level As Integer) As ColumnNode
        Get
            If level < 0 Then
                Return Nothing
            ElseIf (level = 0) Then
                Return Me
            End If
            If _parent < 0 Then
                Return Nothing
            ElseIf level = 1 Then
                Return Me.Parent
            Else
                Return Me.Parent.Parent(level - 1)
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The Content setter accepts only Generic and Number, but the other members can still arrive
    ''' through the constructor.
    ''' </summary>
    Public Enum ContentType
        Generic = 0
        StringA = 1
        IntegerA = 2
        Number = 3
        FormattedNumber = 4
        Size = 5
        Complex = 6
    End Enum

End Class
