''' <summary>
''' Holds the ordered list of ColumnNode objects that make up a column tree. A node's position in
''' this list is the number other nodes store as their parent or child link. Each add sets the
''' node's Packager to this instance so that it can resolve those positions. AddNodes appends
''' another packager's tree and shifts every link by the current count, while the depth queries
''' follow ParentIndex upward through Item.
''' </summary>
Public Class ColumnPackager
    ''' <summary>
    ''' Nothing in this class removes or reorders entries, which keeps stored positions valid.
    ''' </summary>
    Private _tmpColumns As IList = New ArrayList()

    ''' <summary>Ritorna gli oggetti di tipo <c>ColumnNode</c>
    ''' memorizzati.</summary>
    Public ReadOnly Property Columns() As IEnumerable
        Get
            Return _tmpColumns
        End Get
    End Property

    ''' <summary>Consente di ottenere il numero di colonne inserite.</summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return _tmpColumns.Count
        End Get
    End Property

    ''' <summary>Consente di ottenere la <see cref="T:ColumnNode"/> memorizzata in
    ''' corrispondenza del valore passato.</summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ColumnNode
        Get
            Return DirectCast(_tmpColumns(index), ColumnNode)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first node whose Field matches fieldKey by case-sensitive String.Compare, or -1
    ''' when none does.
    ''' </summary>
    Public ReadOnly Property IndexOf(ByVal fieldKey As String) As Integer
        Get
            Dim i As Integer = 0
            Dim c As ColumnNode
            For Each c In Columns
                If String.Compare(fieldKey, c.Field) = 0 Then Return i
                i += 1
            Next
            Return - 1
        End Get
    End Property

    ''' <summary>
    ''' Matches by reference, not by value; the result is -1 when the node is not in this list.
    ''' </summary>
    Public ReadOnly Property IndexOf(ByVal node As ColumnNode) As Integer
        Get
            Dim i As Integer = 0
            Dim c As ColumnNode
            For Each c In Columns
                If node Is c Then Return i
                i += 1
            Next
            Return - 1
        End Get
    End Property


    Friend Function ValuesAreEquals(ByVal obj As Object) As Boolean
        ' obj must be a ColumnPackager; the two node lists are handed to Datas.ArraysAreEqual.
        Return ObraNor.Datas.ArraysAreEqual(_tmpColumns, DirectCast(obj, ColumnPackager)._tmpColumns)
    End Function

    Public Sub AddNodes(ByVal packager As ColumnPackager)
        Dim i As Integer
        Dim n As ColumnNode
        ' Positions are worked out before anything is added, because Count grows in the next loop.
        ' Example: with 3 nodes here and 2 in packager, corresponding is {3, 4}, so a source child
        ' link of 1 becomes 4.
        Dim corresponding(packager.Count - 1) As Integer
        For i = 0 To packager.Count - 1
            corresponding(i) = Count + i 'this is the newer position in the this 
        Next
        Dim c As ColumnNode
        Dim j As Integer
        For i = 0 To packager.Count - 1
            c = packager(i)
            ' Width and assigned width start at 0 and are set in the last loop; child links are
            ' remapped through corresponding.
            n = New ColumnNode(c.Field, c.Header, 0, _
                               c.Visible, c.Content, c.Formatting, 0, _
                               c.Description, c.CellStyle, c.HeaderStyle)
            For j = 0 To c.ChildrenCount - 1
                n.AddChild(corresponding(c.ChildIndex(j)))
            Next
            c = Nothing
            n.Packager = Me
            _tmpColumns.Add(n)
        Next
        Dim c2 As ColumnNode
        ' Parents are set in a second pass, reading each source node's link by source position.
        For i = 0 To packager.Count - 1
            c2 = packager(i)
            If c2.ParentIndex <> ColumnNode.NoParent Then
                Item(corresponding(i)).ParentIndex = corresponding(c2.ParentIndex)
            End If
            c2 = Nothing
        Next
        Dim fc As ColumnNode
        For i = 0 To packager.Count - 1
            fc = packager(i)
            ' Width goes through the setter, which ignores values of 0 or below, so such source
            ' widths leave the copy at 0.
            Item(corresponding(i)).Width = fc.Width
            Item(corresponding(i)).AssignedWidth = fc.AssignedWidth
            fc = Nothing
        Next
    End Sub


    Public Function AddNode(ByVal inField As String, _
                        ByVal inHeader As String, _
                        ByVal inWidth As Double, _
                        ByVal visible As Boolean, _
                        ByVal content As ColumnNode.ContentType, _
                        ByVal formatting As String, _
                        ByVal assignedWidth As Integer, _
                        ByVal description As String, _
                        ByVal cellStyle As TextStyle, _
                        ByVal headerStyle As TextStyle) _
        As ColumnNode
        Dim n As New ColumnNode(inField, inHeader, inWidth, _
                                visible, content, formatting, assignedWidth, description, cellStyle, headerStyle)
        n.Packager = Me
        _tmpColumns.Add(n)
        Return n
    End Function

    Public Function AddNode(ByVal field As String, ByVal header As String, ByVal width As Double) As ColumnNode
        ' Shorthand for a visible Generic column without formatting, description or styles. The
        ' assigned width is CInt(width), which rounds halves to even, so 10.5 gives 10 and 11.5
        ' gives 12.
        Return AddNode(field, header, width, True, ColumnNode.ContentType.Generic, _
            "", CInt(width), "", Nothing, Nothing)
    End Function

    Public Function AddNumberNode(ByVal field As String, ByVal header As String, ByVal width As Double, _
                                  ByVal formatting As String, _
                                  ByVal description As String, _
                                  ByVal cellStyle As TextStyle, Byval headerStyle as TextStyle) As ColumnNode
        ' Same defaults as the short AddNode, but with Number content and caller-given formatting,
        ' description and styles.
        Return AddNode(field, header, width, True, ColumnNode.ContentType.Number, formatting, _
                       CInt(width), description, cellStyle, headerStyle)
    End Function

    ''' <summary>
    ''' Largest depth among visible nodes, with roots at depth 0; an empty packager gives 0. A
    ''' hidden ancestor does not stop a visible node from counting.
    ''' </summary>
    Public Function GetMaximumDepth() As Integer
        Dim i As Integer
        Dim m As Integer
        Dim d As Integer
        If Not Columns Is Nothing Then
            For i = 0 To Count - 1
                If Item(i).Visible Then
                    d = GetNodeDepth(i)
                    If m < d Then
                        m = d
                    End If
                End If
            Next
        End If
        Return m
    End Function

    Public Function GetNodeDepth(ByVal index As Integer) As Integer
        Dim c As ColumnNode
        Dim d As Integer
        d = 0
        c = Item(index)
        ' Counts the steps up to a root, so a child of a root gives 1; the parent links must end
        ' at a root for this loop to stop.
        While (c.ParentIndex <> - 1)
            d += 1
            c = Item(c.ParentIndex)
        End While
        Return d
    End Function
End Class
