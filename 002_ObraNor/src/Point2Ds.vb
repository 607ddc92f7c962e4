Imports System.ComponentModel

''' <summary>
''' Editable list of 2D points kept in a buffer that grows in blocks. Only the first _count
''' slots are live. Every stored point is a MyPoint2D owned by this list, so an edit to one
''' member's coordinates also passes through this list's hooks. A mutator that is vetoed by a
''' Can* hook returns False or -1 instead of throwing. Read-only and fixed-size violations throw
''' NotSupportedException.
''' </summary>
Public Class Point2Ds
    Implements ICloneable, System.Collections.IList

#Region " Nested Classes "

    ''' <summary>
    ''' Point type the list stores, so that a coordinate change on one member reaches the list
    ''' that owns it.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{X}; {Y}")> _
    Private Class MyPoint2D : Inherits Point2D
        Public Owner As Point2Ds
        Public Sub New(ByVal owner As Point2Ds, ByVal value As Point2D)
            Me.Owner = owner
            ' The coordinates are copied into a new object. The list never holds the caller's
            ' point, so later edits to that point do not reach this list.
            Me._x = value.X
            Me._y = value.Y
        End Sub
        Public Sub New(ByVal owner As Point2Ds, ByVal x As Double, ByVal y As Double)
            Me.Owner = owner
            Me._x = x
            Me._y = y
        End Sub
        Public Sub New(ByVal owner As Point2Ds)
            Me.Owner = owner
        End Sub
        Protected Overrides Function CanChange(ByVal newX As Double, ByVal newY As Double) As Boolean
            ' Lets the owning list veto a coordinate change on this member.
            Return Owner Is Nothing OrElse Owner.CanChangeXY(Me, newX, newY)
        End Function
        Protected Overrides Sub OnChanged()
            ' The cached winding is dropped before the hook runs, so an OnChangedXY handler
            ' that reads IsRightHandOrdered sees the new coordinates.
            If Owner Is Nothing Then Return
            Owner.ResetBuffers()
            Owner.OnChangedXY(Me)
        End Sub
    End Class

#End Region

    ' Summary:
    '           Point storage array
    <CLSCompliant(False)> Protected _array() As Point2D

    ' Summary:
    '           Current count
    <CLSCompliant(False)> Protected _count As Integer

    Private _isReadOnly As Boolean
    Private _isFixedSize As Boolean
    Private _allocationBlockSize As Integer
    ''' <summary>
    ''' Boxed Boolean cache for IsRightHandOrdered. Nothing means it is not yet computed, and
    ''' ResetBuffers sets it back to Nothing after every change.
    ''' </summary>
    Private _isRightHandOrdered As Object

    ' Summary:
    '           Creates empty array of points.
    ' Event :
    '           allocationBlockSize: when array is resized, this is the number
    '                       of additinal points that are preallocated
    '                       to reduce number of resize operations.
    Public Sub New(Optional ByVal allocationBlockSize As Integer = 10)
        ' Starts with a zero-length buffer, so the first Add grows it by one allocation block.
        Me.New(New Point2D() {}, 0, False, False, allocationBlockSize)
    End Sub

    ' Summary:
    '           Creates copy of given array of points.
    ' Event :
    '           array: array to be copied
    '           allocationBlockSize: when array is resized, this is the number
    '                       of additinal points that are preallocated
    '                       to reduce number of resize operations.
    Public Sub New(ByVal points() As Point2D, _
                    Optional ByVal isReadOnly As Boolean = False, Optional ByVal isFixedSize As Boolean = False, _
                    Optional ByVal allocationBlockSize As Integer = 10)
        Me.New(points, points.Length, isReadOnly, isFixedSize, allocationBlockSize)
    End Sub

    ' Summary:
    '           Creates copy of given array of points.
    ' Event :
    '           points: collection to be copied
    '           allocationBlockSize: when array is resized, this is the number
    '                       of additinal points that are preallocated
    '                       to reduce number of resize operations.
    Public Sub New(ByVal points As Point2Ds, _
                    Optional ByVal isReadOnly As Boolean = False, Optional ByVal isFixedSize As Boolean = False, _
                    Optional ByVal allocationBlockSize As Integer = 10)
        ' Only the first _count slots of the source buffer are copied, not its spare capacity.
        Me.New(points._array, points._count, isReadOnly, isFixedSize, allocationBlockSize)
    End Sub

    ' Summary:
    '           Helper constructor.
    ' Event :
    '           array: array to be copied
    '           allocationBlockSize: when array is resized, this is the number
    '                       of additinal points that are preallocated
    '                       to reduce number of resize operations.
    Private Sub New(ByVal points() As Point2D, ByVal count As Integer, _
                    Optional ByVal isReadOnly As Boolean = False, Optional ByVal isFixedSize As Boolean = False, _
                    Optional ByVal allocationBlockSize As Integer = 10)

        ' allocation block must be one or bigger
        If allocationBlockSize < 1 Then Throw New ArgumentOutOfRangeException()

        ' Create array of precise size
        If count = 0 Then
            Me._array = New Point2D() {}
        Else
            ReDim Me._array(count - 1)
            Dim i As Integer
            For i = 0 To count - 1
                ' Each source point is wrapped in a new MyPoint2D owned by this list, so the
                ' two lists share no point objects.
                Me._array(i) = New MyPoint2D(Me, points(i))
            Next
        End If

        ' The buffer is sized exactly, so the count equals its length and the first Add or
        ' Insert grows it.
        Me._count = Me._array.Length

        Me._isReadOnly = isReadOnly
        Me._isFixedSize = isFixedSize
        ' Growth adds this many slots at once. Example: a full 3-slot buffer with block size
        ' 10 becomes 13 slots, leaving room for 10 more points before the next copy.
        Me._allocationBlockSize = allocationBlockSize
    End Sub

#Region " IList Methods "

    '   Summary : 
    '           Add function of IList interface.
    Private Function System_Collections_IList_Add(ByVal obj As Object) As Integer Implements System.Collections.IList.Add
        ' The argument is converted implicitly to Point2D, so an object of another type throws
        ' here.
        Dim p As Point2D = obj
        ' Returns -1 when a hook vetoes the addition.
        Return Add(p.X, p.Y)
    End Function

    '   Summary:
    '           Item property of IList interface.
    Private Property System_Collections_IList_Item(index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me(index)
        End Get
        Set(value As Object)
            Me(index) = value
        End Set
    End Property

    '   Summary:
    '           Count property of ICollection interface.
    Private ReadOnly Property System_Collections_ICollection_Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return _count
        End Get
    End Property

    '   Summary:
    '           IsSynchronized property of ICollection interface.
    Private ReadOnly Property System_Collections_ICollection_IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return _array.IsSynchronized
        End Get
    End Property

    '   Summary:
    '           SyncRoot property of ICollection interface.
    Private ReadOnly Property System_Collections_ICollection_SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            ' This is the current buffer, which Add, Insert and Clear can replace with a new
            ' array, so the object returned can change between calls.
            Return _array.SyncRoot
        End Get
    End Property

    '   Summary:
    '           CopyTo subroutine of ICollection interface.
    Private Sub IListCopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

        ' Argument validations
        If array Is Nothing Then Throw New ArgumentNullException("array")
        If index < 0 Then Throw New ArgumentOutOfRangeException("index")
        If array.Rank <> 1 Then Throw New ArgumentException("Multidimensional array not allowed.", "array")
        If index >= array.Length Then Throw New ArgumentException("Wrong starting index.", "array")
        ' Example: a 10-slot array with index 7 has room for 3 points, so a list of 4 is
        ' rejected.
        If _count > array.Length - index Then Throw New ArgumentException("Not enough space.", "array")

        Dim i As Integer
        For i = 0 To _count - 1
            ' The list's own members are stored, not copies, so the destination references the
            ' live points of this list.
            array.SetValue(_array(i), index)
            index += 1
        Next
    End Sub

    '   Summary:
    '           GetEnumerator function of IEnumerable interface.
    Private Function IListGetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New ListEnumerator(Me)
    End Function

    '   Summary:
    '           IndexOf function of IList interface.
    Private Function IListIndexOf(ByVal obj As Object) As Integer Implements System.Collections.IList.IndexOf
        Try
            ' A failed conversion is caught and reported as not found, so a non-Point2D
            ' argument yields -1 rather than an exception.
            Return IndexOf(CType(obj, Point2D))
        Catch
            Return -1
        End Try
    End Function

    '   Summary:
    '           Contains function of IList interface.
    Private Function System_Collections_IList_Contains(ByVal obj As Object) As Boolean Implements System.Collections.IList.Contains
        Return IListIndexOf(obj) <> -1
    End Function

    '   Summary:
    '           IsFixedSize property of IList interface.
    Private ReadOnly Property System_Collections_IList_IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return _isFixedSize
        End Get
    End Property

    '   Summary:
    '           IsReadOnly property of IList interface.
    Private ReadOnly Property System_Collections_IList_IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return _isReadOnly
        End Get
    End Property

    '   Summary:
    '           Clear subroutine of IList interface.
    Private Sub System_Collections_IList_Clear() Implements System.Collections.IList.Clear
        Clear()
    End Sub

    '   Summary:
    '           Insert subroutine of IList interface.
    Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal obj As Object) Implements System.Collections.IList.Insert
        Insert(index, CType(obj, Point2D))
    End Sub

    '   Summary:
    '           Remove subroutine of IList interface.
    Private Sub System_Collections_IList_Remove(ByVal obj As Object) Implements System.Collections.IList.Remove
        Remove(CType(obj, Point2D))
    End Sub

    '   Summary:
    '           RemoveAt subroutine of IList interface.
    Private Sub System_Collections_IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        Remove(index)
    End Sub

#End Region

    ' Summary:
    '           Actual block size for reallocation of array buffer size.
    Protected ReadOnly Property AllocationBlockSize() As Integer
        Get
            Return _allocationBlockSize
        End Get
    End Property

    ' Summary:
    '           Read only property.
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
    End Property

    ' Summary:
    '           Fixed size Boolean property. If turned on (True) then
    '           Add, Insert and Remove methods will raise an error.
    Public Property IsFixedSize() As Boolean
        Get
            Return _isFixedSize
        End Get
        Protected Set(ByVal isFixedSize As Boolean)
            ' Fixed size only blocks changes to the count. The Item setter and Reverse still
            ' work on a fixed-size list.
            _isFixedSize = isFixedSize
        End Set
    End Property


    ' Summary:
    '           Add point to collection.
    ' Result:
    '           Index of added member.
    Public Function Add(ByVal x As Double, ByVal y As Double) As Integer

        ' Is collection read only?
        If _isReadOnly OrElse _isFixedSize Then Throw New NotSupportedException()

        ' The general veto is asked before the coordinate-specific one. Either refusal leaves
        ' the list untouched and returns -1.
        If Not CanChange() Then Return -1
        If Not CanAdd(x, y) Then Return -1

        ' Reference actual index
        Dim lastIndex As Integer = _count

        ' Resize array if needed
        If lastIndex = _array.Length Then ReDim Preserve _array(_array.Length - 1 + _allocationBlockSize)

        ' Insert to last array position
        _array(lastIndex) = New MyPoint2D(Me, x, y)

        ' Increase count
        _count += 1

        ' Reset buffers
        Me.ResetBuffers()

        ' Add event
        OnAdded(_array(lastIndex))
        ' Buffers are reset and OnAdded runs before the general OnChanged, so both handlers
        ' see the new point in place.
        Me.OnChanged()

        ' Result = index of inserted point
        Return lastIndex

    End Function

    ' Summary:
    '           Add point to collection.
    ' Result:
    '           Index of added member.
    Public Function Add(ByVal point As Point2D) As Integer
        ' Only the coordinates are taken; the caller's object is not stored.
        Return Add(point.X, point.Y)
    End Function

    ' Summary:
    '           Adds given points.
    Public Overloads Sub AddRange(ByVal points As Point2Ds)
        ' Each point goes through Add, so hooks run per point and a veto skips only that
        ' point. A read-only or fixed-size list throws on the first point.
        For Each curPoint As Point2D In points
            Add(curPoint)
        Next
    End Sub

    ' Summary:
    '           Adds given points.
    Public Overloads Sub AddRange(ByVal points() As Point2D)
        For Each curPoint As Point2D In points
            Add(curPoint)
        Next
    End Sub

    ' Summary:
    '           Insert point to collection to given position.
    ' Result:
    '           Index of inserted member.
    Public Function Insert(ByVal index As Integer, ByVal point As Point2D) As Integer
        Return Insert(index, point.X, point.Y)
    End Function

    ' Summary:
    '           Insert point to collection to given position.
    ' Result:
    '           Index of inserted member.
    Public Function Insert(ByVal index As Integer, ByVal x As Double, ByVal y As Double) As Integer

        ' Is collection read only?
        If _isReadOnly OrElse _isFixedSize Then Throw New NotSupportedException()

        ' Can this action be performed?
        If Not CanChange() Then Return -1
        ' Hooks are asked before the index is range-checked, so a vetoed insert returns -1
        ' even for an out-of-range index.
        If Not CanAdd(x, y) Then Return -1

        ' Is index valid?
        If index < 0 OrElse index > Count Then Throw New ArgumentOutOfRangeException()

        ' Resize array if needed (before moving members!)
        If Count = _array.Length Then ReDim Preserve _array(_array.Length - 1 + _allocationBlockSize)

        ' Move remaining members to ensure space for new member
        Dim i As Integer
        ' Members are shifted from the end downward, so each one moves before its slot is
        ' overwritten. The buffer was grown first because the top member moves into slot
        ' Count. An index equal to Count appends without shifting.
        For i = Count - 1 To index Step -1
            _array(i + 1) = _array(i)
        Next

        ' Insert member to given index position
        _array(index) = New MyPoint2D(Me, x, y)

        ' Increase count
        _count += 1

        ' Reset buffers
        Me.ResetBuffers()

        ' Add event
        OnAdded(_array(index))
        Me.OnChanged()

        Return index

    End Function

    ' Summary:
    '           Remove member from collection.
    Public Overloads Function Remove(ByVal index As Integer) As Boolean

        ' Is collection read only?
        If _isReadOnly OrElse _isFixedSize Then Throw New NotSupportedException()

        ' Index in legal range?
        If index < 0 Or index >= _count Then Throw New ArgumentOutOfRangeException()

        ' Can this action be performed?
        If Not CanChange() Then Return False
        ' The index is range-checked before the hooks run, so CanRemove only ever sees a valid
        ' index.
        If Not CanRemove(index) Then Return False

        ' Remove member
        Dim removedMember As MyPoint2D = _array(index)
        ' Owner is cleared so the removed point no longer refers to this list.
        removedMember.Owner = Nothing

        ' Move remaining members
        Dim i As Integer
        ' Members after the removed one shift down by one; the buffer keeps its capacity.
        For i = index + 1 To _count - 1
            _array(i - 1) = _array(i)
        Next

        ' Decrease count
        _count -= 1

        ' Reset buffers
        Me.ResetBuffers()

        ' Add event
        OnRemoved(removedMember)
        ' OnRemoved receives the detached point after the count has already dropped.
        Me.OnChanged()

        Return True
    End Function


    ' Summary:
    '           Remove member from collection.
    Public Overloads Function Remove(ByVal point As Point2D) As Boolean
        Dim i As Integer
        For i = 0 To _count - 1
            ' Matching is by reference, not by coordinates. A point not in the list falls
            ' through and returns False, the function's default value.
            If _array(i) Is point Then Return Me.Remove(i)
        Next
    End Function

    ' Summary:
    '           Removes all members.
    Public Overridable Function Clear() As Boolean

        ' Is collection read only?
        If _isReadOnly OrElse _isFixedSize Then Throw New NotSupportedException()

        ' Can this action be performed?
        If _count <> 0 Then
            ' An empty list skips the vetoes, so clearing it always succeeds and still raises
            ' OnChanged.
            If Not CanChange() Then Return False
            If Not CanClear() Then Return False
        End If

        ' Keep old members
        Dim oldArray() As Point2D = _array
        ' The old buffer is kept so OnRemoved can be raised after the list is already empty.
        Dim oldCount As Integer = _count

        ' Remove all members
        Dim i As Integer
        For i = 0 To _count - 1
            CType(_array(i), MyPoint2D).Owner = Nothing
        Next
        ' The buffer is replaced by an empty one, so capacity drops to zero and the next Add
        ' reallocates.
        _array = New Point2D() {}
        _count = 0

        ' Reset buffers
        Me.ResetBuffers()

        ' Add event
        For i = oldCount - 1 To 0 Step -1
            ' Removal events run from the last point to the first.
            OnRemoved(oldArray(i))
        Next
        Me.OnChanged()

        Return True

    End Function


    ' Summary:
    '           Point property.
    Default Public Overloads Property Item(ByVal index As Integer) As Point2D
        Get

            ' Is index in legal range?
            If index < 0 Or index >= _count Then Throw New ArgumentOutOfRangeException()

            Return _array(index)

        End Get

        Set(ByVal value As Point2D)

            ' Is collection read only?
            If _isReadOnly Then Throw New NotSupportedException()

            ' Is index in legal range?
            If index < 0 Or index >= _count Then Throw New ArgumentOutOfRangeException()

            ' Can this action be performed?
            If Not CanChange() Then Return
            ' A vetoed replacement returns silently and leaves the old point in place.
            If Not CanChange(index, value) Then Return

            ' Replace point
            CType(_array(index), MyPoint2D).Owner = Nothing

            ' The new member is a copy owned by this list, so afterwards Item(index) Is value
            ' is False.
            _array(index) = New MyPoint2D(Me, value)

            ' Reset buffers
            Me.ResetBuffers()

            Me.OnChanged()
            ' The general change event comes before the indexed one.
            Me.OnChanged(index)

        End Set
    End Property


    ' Summary:
    '           Gets index of next point.
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property NextIndex(ByVal actualIndex As Integer) As Integer
        Get
            ' Indices wrap around, treating the points as a closed ring. Example: with 4
            ' points NextIndex(3) is 0 and PrevIndex(0) is 3.
            If actualIndex < _count - 1 Then
                Return actualIndex + 1
            Else
                Return 0
            End If
        End Get
    End Property


    ' Summary:
    '           Gets next point.
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property NextItem(ByVal actualIndex As Integer) As Point2D
        Get
            ' On an empty list NextIndex is 0, and Item then throws
            ' ArgumentOutOfRangeException.
            Return Item(NextIndex(actualIndex))
        End Get
    End Property

    ' Summary:
    '           Gets index of previous point.
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property PrevIndex(ByVal actualIndex As Integer) As Integer
        Get
            If actualIndex > 0 Then
                Return actualIndex - 1
            Else
                ' On an empty list this is -1, and PrevItem then throws from the Item range
                ' check.
                Return _count - 1
            End If
        End Get
    End Property


    ' Summary:
    '           Gets previous point.
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property PrevItem(ByVal actualIndex As Integer) As Point2D
        Get
            Return Item(PrevIndex(actualIndex))
        End Get
    End Property


    ' Summary:
    '           Gets first point in collection. If collection is empty, returns Nothing.
    Public ReadOnly Property FirstItem() As Point2D
        Get
            If _count > 0 Then
                Return Item(0)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ' Summary:
    '           Gets last point in collection. If collection is empty, returns Nothing.
    Public ReadOnly Property LastItem() As Point2D
        Get
            If _count > 0 Then
                Return Item(_count - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ' Summary:
    '           Returns list items.
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property Items() As Object()
        Get
            If Count = 0 Then Return New Object() {}
            Dim sA(Count - 1) As Object
            IListCopyTo(sA, 0)
            Return sA
        End Get
    End Property


    ' Summary:
    '           Returns index of point in collection. If point is not found, -1 is returned.
    Public Overloads Function IndexOf(ByVal point As Point2D) As Integer
        ' Array.IndexOf searches the whole buffer, including spare slots past the count, so a
        ' hit there is discarded.
        Dim index As Integer = Array.IndexOf(Of Point2D)(_array, point)
        If index < _count Then
            Return index
        Else
            Return -1
        End If
    End Function


    ' Summary:
    '           Returns the index of the first occurence of the given
    '           Point2D in the collection. Comparison is done using the
    '           given tolerance.
    ' Result:
    '           The index of the Point2D or -1 if not found.
    Public Overloads Function IndexOf(ByVal point As Point2D, ByVal tolerance As Double) As Integer
        Dim i As Integer
        For i = 0 To _count - 1
            ' Returns the first match within tolerance, scanning from index 0.
            If point.Equals(_array(i), tolerance) Then Return i
        Next
        Return -1
    End Function


    ' Summary:
    '           Return True if given point is somewhere in list.
    Public Overloads Function Contains(ByVal p As Point2D, ByVal tolerance As Double) As Boolean
        Return IndexOf(p, tolerance) >= 0
    End Function


    ' Summary:
    '           Number of points in collection.
    Public ReadOnly Property Count() As Integer
        Get
            Return _count
        End Get
    End Property


    ' Summary:
    '           Returns enumerator of this collection.
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return IListGetEnumerator()
    End Function


    ' Summary:
    '           Copy elements to given array.
    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)

        ' The argument must be a Point2D array; any other array type throws here.
        Dim dest() As Point2D = CType(array, Point2D())

        ' Destination array must have room for all members
        If dest.Length - index < _count Then Throw New ArgumentException("Not enough space.", "array")

        ' Copy members
        Dim i As Integer
        For i = 0 To _count - 1
            ' Members are copied by reference, not duplicated.
            dest(index + i) = _array(i)
        Next
    End Sub

    ' Summary:
    '           Make array of points.
    Public Function ToArray() As Point2D()
        Dim dest(Count - 1) As Point2D
        CopyTo(dest, 0)
        Return dest
    End Function


    ' Summary:
    '           Is this object equal to other object?
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Uses zero tolerance. Only another Point2Ds of exactly the same runtime type can
        ' compare equal.
        Return Equals(obj, 0)
    End Function

    ' Summary:
    '           Is this object equal to other object?
    Public Overloads Function Equals(ByVal obj As Point2Ds) As Boolean
        Return Equals(obj, 0)
    End Function

    ' Summary:
    '           Is this object equal to other object? Comparison is executed with given tolerance.
    ' Result:
    '           True if object are equal.
    Public Overloads Function Equals(ByVal obj As Point2Ds, ByVal tolerance As Double) As Boolean
        ' A Nothing argument returns False through the function's default value.
        If Not obj Is Nothing Then
            Dim objPoint As Point2Ds = CType(obj, Point2Ds)

            If Me._count <> objPoint._count Then Return False

            Dim i As Integer
            For i = 0 To _count - 1
                ' Points are compared pairwise in order, so the same points shifted or
                ' reversed compare unequal here.
                If Not _array(i).Equals(objPoint._array(i), tolerance) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function


    ' Summary:
    '           Is this object equal to other object? Comparison is executed with given tolerance
    '           considering given shift of items in list.
    ' Result:
    '           True if object are equal.
    Public Overloads Function Equals(ByVal obj As Point2Ds, ByVal sameShape As Boolean) As Boolean
        Return Equals(obj, sameShape, 0)
    End Function

    ' Summary:
    '           Is this object equal to other object? Comparison is executed with given tolerance
    '           considering given shift of items in list.
    ' Result:
    '           True if object are equal.
    Public Overloads Function Equals(ByVal obj As Point2Ds, ByVal sameShape As Boolean, ByVal tolerance As Double) As Boolean
        ' Without sameShape this is the plain in-order comparison.
        If Not sameShape Then Return Me.Equals(obj, tolerance)

        If Not obj Is Nothing Then
            Dim objPoint As Point2Ds = CType(obj, Point2Ds)

            If Me._count <> objPoint._count Then Return False

            Dim i, k As Integer
            Dim equal As Boolean
            ' Tries every cyclic shift i of the other list. Example: A,B,C against C,A,B
            ' matches at i = 1, where member k of this list is compared with member k+1 (mod
            ' 3) of the other. Reversed order is not tried.
            For i = 0 To _count - 1
                equal = True
                For k = 0 To _count - 1
                    ' Compare K-th member of THIS array with i-M member of OBJ array
                    Dim j As Integer = k + i
                    ' j is at most 2*_count - 2, so one subtraction brings it back into range.
                    If j >= _count Then j -= _count
                    If Not _array(k).Equals(objPoint._array(j), tolerance) Then equal = False
                Next
                ' Are all members equal?
                If equal Then Return True
            Next

            ' Not found
            Return False
        End If
    End Function

    ' Summary:
    '           Is this object equal to other object? Comparison is executed with given tolerance.
    ' Result:
    '           True if object are equal.
    Public Overloads Function Equals(ByVal obj As Object, ByVal tolerance As Double) As Boolean
        ' Requires exactly the same runtime type, so a subclass instance never equals a base
        ' Point2Ds. Any other argument returns False through the default value.
        If Not obj Is Nothing AndAlso obj.GetType() Is Me.GetType() Then
            Return Me.Equals(CType(obj, Point2Ds), tolerance)
        End If
    End Function

    ' Summary:
    '           Is this object equal to other object?
    Public Overloads Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
        Try
            ' Any exception, including one from a Nothing objA or an objA that is not a
            ' Point2Ds, is swallowed and yields False.
            Return CType(objA, Point2Ds).Equals(objB)
        Catch
        End Try
    End Function


    ' Summary:
    '           Clone object.
    Public Overridable Function Clone() As Point2Ds
        ' The helper constructor wraps every point in a new MyPoint2D owned by the clone, so
        ' the clone shares no points with this list. Its buffer is sized exactly to the count.
        Return New Point2Ds(_array, _count, _isReadOnly, _isFixedSize, _allocationBlockSize)
    End Function

    ' Summary:
    '           Clone object. Implements ICloneable interface.
    Protected Overridable Function ObjClone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ' Summary:
    '           Returns signed area of polygon. Resulting area is positive
    '           when arranged clockwise, negative if counter-clockwise.
    Public Function GetSignedArea() As Double
        Return GetSignedArea(_array, _count)
    End Function

    ' Summary:
    '           Returns signed area of polygon. Resulting area is positive
    '           when arranged clockwise, negative if counter-clockwise.
    Public Shared Function GetSignedArea(ByVal points() As Point2D) As Double
        Return GetSignedArea(points, points.Length)
    End Function

    ' Summary:
    '           Returns signed area of polygon. Resulting area is positive
    '           when arranged clockwise, negative if counter-clockwise.
    Private Shared Function GetSignedArea(ByVal points() As Point2D, ByVal count As Integer) As Double
        Dim A As Double
        Dim j As Integer = count - 1
        Dim i As Integer
        For i = 0 To count - 1
            ' Shoelace sum over the edges from point j to point i. Because j starts at the
            ' last point, the closing edge is included. Example: (0,0), (1,0), (1,1), (0,1)
            ' sums to 2 and returns +1, and the reverse order returns -1. Fewer than three
            ' points give 0.
            A += points(j).X * points(i).Y - points(j).Y * points(i).X
            j = i
        Next
        A *= 0.5
        Return A
    End Function

    ' Summary:
    '           Returns True if points are right hand ordered.
    Public ReadOnly Property IsRightHandOrdered() As Boolean
        Get
            If _isRightHandOrdered Is Nothing Then
                ' Fewer than three points, or a zero area, count as right-hand ordered; only a
                ' negative area makes this False.
                Me._isRightHandOrdered = Not (_count >= 3 AndAlso GetSignedArea() < 0)
            End If
            Return _isRightHandOrdered
        End Get
    End Property

    ' Summary:
    '           Reverse ordering of members.
    Public Sub Reverse()

        ' Is collection read only?
        If _isReadOnly Then Throw New NotSupportedException()

        ' Single point can't be reversed
        If _count = 1 Then Return

        ' Can this action be performed?
        If Not CanChange() Then Return

        ' Switch members
        Dim tmp As Point2D
        Dim left, right As Integer
        ' CInt rounds half to even, and the correction leaves nPointsD2 as the last left index
        ' to swap. Example: 4 points give CInt(1.5) = 2, corrected to 1, which swaps 0 with 3
        ' and 1 with 2. 5 points give 2, which swaps 0 with 4, 1 with 3 and 2 with itself. 0
        ' points give -1, so nothing is swapped.
        Dim nPointsD2 As Integer = CInt(0.5 * (_count - 1))
        If 2 * nPointsD2 > _count - 1 Then nPointsD2 -= 1
        right = _count
        For left = 0 To nPointsD2
            right -= 1
            ' Every swap can be vetoed, and all swaps are asked before any member moves, so a
            ' refusal leaves the order untouched. Each call passes the point that would land
            ' at that index.
            If Not CanChange(left, _array(right)) Then Return
            If Not CanChange(right, _array(left)) Then Return
        Next

        right = _count
        For left = 0 To nPointsD2
            right -= 1
            tmp = _array(left)
            _array(left) = _array(right)
            _array(right) = tmp
        Next

        ' Reset buffers
        Me.ResetBuffers()

        ' Add event
        Me.OnChanged()
        Dim i As Integer
        For i = 0 To _count - 1
            ' After a reversal every index reports a change, following the general event.
            Me.OnChanged(i)
        Next

    End Sub


    Private Sub ResetBuffers()
        ' The only buffered value. Every mutation, and every coordinate edit on a member,
        ' passes through here.
        _isRightHandOrdered = Nothing
    End Sub

#Region " Delegates "

    ''' <summary>
    ''' Veto hooks for subclasses. CanChange() is asked before any specific hook on every
    ''' mutation. Returning False makes the call return False or -1 without changing anything.
    ''' </summary>
    Protected Overridable Function CanChange() As Boolean

        ' Default implementation
        Return True
    End Function

    Protected Overridable Function CanAdd(ByVal x As Double, ByVal y As Double) As Boolean

        ' Default implementation
        Return True
    End Function

    Protected Overridable Function CanRemove(ByVal index As Integer) As Boolean

        ' Default implementation
        Return True
    End Function

    Protected Overridable Function CanClear() As Boolean

        ' Default implementation
        Return True
    End Function

    Protected Overridable Function CanChange(ByVal index As Integer, ByVal newPoint As Point2D) As Boolean

        ' Default implementation
        Return True
    End Function

    ''' <summary>
    ''' Asked by a member point before its own coordinates change.
    ''' </summary>
    Protected Overridable Function CanChangeXY(ByVal point As Point2D, ByVal newX As Double, ByVal newY As Double) As Boolean
        ' Default implementation
        Return True
    End Function

    ''' <summary>
    ''' Raised once per mutation, after the buffer and count are updated.
    ''' </summary>
    Protected Overridable Sub OnChanged()
        ' Default implementation
    End Sub

    Protected Overridable Sub OnAdded(ByVal obj As Point2D)
        ' Default implementation
    End Sub

    Protected Overridable Sub OnRemoved(ByVal obj As Point2D)
        ' Default implementation
    End Sub

    Protected Overridable Sub OnChanged(ByVal index As Integer)
        ' Default implementation
    End Sub

    ''' <summary>
    ''' Raised after a member's own coordinates changed, with the cache already reset.
    ''' </summary>
    Protected Overridable Sub OnChangedXY(ByVal point As Point2D)
        ' Default implementation
    End Sub

#End Region

End Class
