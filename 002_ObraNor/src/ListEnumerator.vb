''' <summary>
''' Walks an IList by position for enumeration, starting just before the first item. MoveNext
''' advances a shared index that Current reads, and Reset puts it back before the start.
''' </summary>
Friend Class ListEnumerator
    Implements IEnumerator

    ' Fields
    Private _list As IList
    Private _index As Integer

    ' Methods
    Friend Sub New(ByVal list As IList)
        _list = list
        _index = -1
    End Sub

    Private Sub IEnumerator_Reset() Implements IEnumerator.Reset
        _index = -1
    End Sub

    Private Function IEnumerator_MoveNext() As Boolean Implements IEnumerator.MoveNext
        _index += 1
        ' Past the end the index is held at Count, so repeated MoveNext calls keep returning False
        ' and the index does not keep growing.
        If (_index > _list.Count - 1) Then
            If _index > _list.Count Then
                _index = _list.Count
            End If
            Return False
        End If
        Return True
    End Function

    ' Properties
    Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
        Get
            ' Current throws before the first MoveNext and after the last one, because the index
            ' is then -1 or Count.
            If (_index >= 0 And _index <= _list.Count - 1) Then
                Return _list.Item(_index)
            End If
            Throw New InvalidOperationException
        End Get
    End Property

End Class
