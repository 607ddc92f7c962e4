Imports System.ComponentModel

''' <summary>
''' Представляет список точек.
''' </summary>
Public Class Point3Ds
    Implements ICloneable, IList

	Private _array As Point3D()
	Private _count As Integer
	Private _isReadOnly As Boolean
	Private _isFixedSize As Boolean
	Private _allocationBlockSize As Integer

	Public Sub New(Optional allocationBlockSize As Integer = 10)
		Me.New(New Point3D() {}, 0, False, False, allocationBlockSize)
	End Sub

	Public Sub New(points As Point3D(), Optional isReadOnly As Boolean = False, Optional isFixedSize As Boolean = False, _
				   Optional allocationBlockSize As Integer = 10)
		Me.New(points, points.Length, isReadOnly, isFixedSize, allocationBlockSize)
	End Sub

	Public Sub New(points As Point3Ds, Optional isReadOnly As Boolean = False, Optional isFixedSize As Boolean = False, _
		   Optional allocationBlockSize As Integer = 10)
		' The source's _count is passed, so spare slots past its count are not copied.
		Me.New(points._array, points._count, isReadOnly, isFixedSize, allocationBlockSize)
	End Sub

	Private Sub New(points As Point3D(), count As Integer, Optional isReadOnly As Boolean = False, Optional isFixedSize As Boolean = False, _
		   Optional allocationBlockSize As Integer = 10)
		' A block size below 1 would let the array stop growing when full.
		If allocationBlockSize < 1 Then
			Throw New ArgumentOutOfRangeException()
		End If
		' Each source point is copied into a new MyPoint3D owned by this list, so the new list
		' shares no point objects with its source. Capacity starts equal to count.
		If (count = 0) Then
			Me._array = New Point3D() {}
		Else
			Me._array = New Point3D(count - 1) {}
			For i As Integer = 0 To count - 1
				Me._array(i) = New MyPoint3D(Me, points(i))
			Next i
		End If
		Me._count = Me._array.Length
		Me._isReadOnly = isReadOnly
		Me._isFixedSize = isFixedSize
		Me._allocationBlockSize = allocationBlockSize
	End Sub

#Region "IList Members"

	Private Function ListAdd(obj As Object) As Integer Implements IList.Add
		Dim pt = CType(obj, Point3D)
		Return Me.Add(pt.X, pt.Y, pt.Z)
	End Function

	Private Property ListItem(index As Integer) As Object Implements IList.Item
		Get
			Return Me(index)
		End Get
		Set(value As Object)
			Me(index) = CType(value, Point3D)
		End Set
	End Property

#End Region

#Region "ICollection Members"

	Private ReadOnly Property ListCount() As Integer Implements System.Collections.ICollection.Count
		Get
			Return Me._count
		End Get
	End Property

	Private ReadOnly Property ListIsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
			' SyncRoot is the current backing array, which growth and Clear replace, so the object
			' returned changes over time.
			Return Me._array.IsSynchronized
		End Get
	End Property

	Private ReadOnly Property ListSyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
		Get
			Return Me._array.SyncRoot
		End Get
	End Property

	Private Sub IListCopyTo(array As System.Array, index As Integer) Implements System.Collections.ICollection.CopyTo
		If array Is Nothing Then
			Throw New ArgumentNullException("array")
		End If
		If index < 0 Then
			Throw New ArgumentOutOfRangeException("index")
		End If
		If (array.Rank <> 1) Then
			Throw New ArgumentException("Multidimensional array not allowed.", "array")
		End If
		If (index > array.Length) Then
			Throw New ArgumentException("Wrong starting index.", "array")
		End If
		' Count 3 into an array of length 5 from index 3 leaves 2 slots and throws.
		If (Me._count > array.Length - index) Then
			Throw New ArgumentException("Not enough space.", "array")
		End If
		For i As Integer = 0 To Me._count - 1
			array.SetValue(Me._array(i), index)
			index += 1
		Next i
	End Sub

#End Region

#Region "IEnumerable Member"

	Private Function IListGetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return New ListEnumerator(Me)
	End Function

#End Region

#Region "IList Members"

	Private Function IListIndexOf(obj As Object) As Integer Implements IList.IndexOf
		Try
			' A value that cannot be cast to Point3D gives -1 instead of an exception.
			Return Me.IndexOf(CType(obj, Point3D))
		Catch
			Return -1
		End Try
	End Function

	Private Function ListContains(obj As Object) As Boolean Implements IList.Contains
		Return Me.IListIndexOf(obj) <> -1
	End Function

	Private ReadOnly Property ListIsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
		Get
			Return Me._isFixedSize
		End Get
	End Property

	Private ReadOnly Property ListIsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
		Get
			Return Me._isReadOnly
		End Get
	End Property

	Private Sub ListClear() Implements System.Collections.IList.Clear
		Me.Clear()
	End Sub

	Private Sub ListInsert(index As Integer, obj As Object) Implements System.Collections.IList.Insert
		Me.Insert(index, CType(obj, Point3D))
	End Sub

	Private Sub ListRemove(obj As Object) Implements System.Collections.IList.Remove
		Me.Remove(CType(obj, Point3D))
	End Sub

	Private Sub ListRemoveAt(index As Integer) Implements System.Collections.IList.RemoveAt
		' The Boolean result is dropped, so a veto is silent through IList.
		Me.Remove(index)
	End Sub

#End Region

	''' <summary>
	''' Значение, передаваемое в конструктор объекта списка точек.
	''' Определяет, на сколько ячеек увеличивается внутренний массив, когда в нем не хватает места для добавляемой точки. 
	''' Это необходимо для того, чтобы уменьшить количество обращений
	''' к менеджеру памяти, ибо этот процесс весьма ресурсозатратный.
	''' </summary>
	Protected ReadOnly Property AllocationBlockSize As Integer
		Get
			Return Me._allocationBlockSize
		End Get
	End Property


	''' <summary>
	''' Получает значение, определяющее, является ли список только для чтения.
	''' </summary>
	Public ReadOnly Property IsReadOnly As Boolean
		Get
			Return Me._isReadOnly
		End Get
	End Property

	''' <summary>
	''' Получает или задает значение, определяющее, является ли размер списка фиксированный или динамический. Если этот параметр задан, то при 
	''' добавлении новых точек в список будет выброшено исключение.
	''' </summary>
	Public Property IsFixedSize As Boolean
		Get
			Return Me._isFixedSize
		End Get
		Protected Set(value As Boolean)
			Me._isFixedSize = value
		End Set
	End Property

	''' <summary>
	''' Добавляет новую точку в список.
	''' </summary>
	''' <param name="x">X-координата добавляемой точки.</param>
	''' <param name="y">Y-координата добавляемой точки.</param>
	''' <param name="z">Z-координата добавляемой точки.</param>
	''' <returns>Индекс добавленной точки или -1, если точка не была добавлена.</returns>
	Public Overloads Function Add(x As Double, y As Double, z As Double) As Integer
		' Read-only and fixed-size throw before any hook is asked; a veto from CanChange or CanAdd
		' returns -1 instead of throwing.
		If Me._isReadOnly OrElse Me._isFixedSize Then
			Throw New NotSupportedException
		End If

		If (Not Me.CanChange() OrElse Not Me.CanAdd(x, y, z)) Then
			Return -1
		End If

		Dim index As Integer = Me._count
		If (index = Me._array.Length) Then
			' UBound of an empty array is -1, so with block 10 the first growth gives length 10; a
			' full array of length 10 grows to 20.
			ReDim Preserve Me._array(UBound(Me._array) + Me._allocationBlockSize)
		End If
		' Only the coordinates are stored, never the caller's point object.
		Me._array(index) = New MyPoint3D(Me, x, y, z)
		Me._count += 1
		' Hooks run after _count has been updated, OnAdded before OnChanged.
		Me.OnAdded(Me._array(index))
		Me.OnChanged()
		Return index
	End Function

	''' <summary>
	''' Добавляет новую точку в список.
	''' </summary>
	''' <param name="point">Добавляемая точка.</param>
	''' <returns>Индекс добавленной точки или -1, если точка не была добавлена.</returns>
	Public Overloads Function Add(point As Point3D) As Integer
		Return Me.Add(point.X, point.Y, point.Z)
	End Function

	''' <summary>
	''' Добавляет к списку точек другой список точек.
	''' </summary>
	''' <param name="points">Добавляемый список точек.</param>
	Public Sub AddRange(points As Point3Ds)
		' Each point goes through Add on its own, so vetoed points are skipped without notice
		' while the rest are added.
		For Each point As Point3D In points
			Me.Add(point)
		Next point
	End Sub

	''' <summary>
	''' Добавляет к списку точек массив точек.
	''' </summary>
	''' <param name="points">Добавляемый массив точек.</param>
	Public Sub AddRange(points As Point3D())
		For Each point As Point3D In points
			Me.Add(point)
		Next point
	End Sub

	''' <summary>
	''' Вставляет точку в список.
	''' </summary>
	''' <param name="index">Индекс вставки точки.</param>
	''' <param name="point">Вставляемая точка.</param>
	''' <returns>Индекс вставленной точки или -1, если точка не была вставлена.</returns>
	Public Overloads Function Insert(index As Integer, point As Point3D) As Integer
		Return Me.Insert(index, point.X, point.Y, point.Z)
	End Function


	''' <summary>
	''' Вставляет точку в список.
	''' </summary>
	''' <param name="index">Индекс вставки точки.</param>
	''' <param name="x">X-координата вставляемой точки.</param>
	''' <param name="y">Y-координата вставляемой точки.</param>
	''' <param name="z">Z-координата вставляемой точки.</param>
	''' <returns>Индекс вставленной точки или -1, если точка не была вставлена.</returns>
	Public Overloads Function Insert(index As Integer, x As Double, y As Double, z As Double) As Integer
		If Me._isReadOnly OrElse Me._isFixedSize Then
			Throw New NotSupportedException
		End If
		' Hooks are asked before the index is checked. Index equal to Count appends at the end.
		If (Not Me.CanChange() OrElse Not Me.CanAdd(x, y, z)) Then
			Return -1
		End If
		If index < 0 OrElse index > Me.Count Then
			Throw New ArgumentOutOfRangeException
		End If
		If (Me.Count = Me._array.Length) Then
			ReDim Preserve Me._array(UBound(Me._array) + Me._allocationBlockSize)
		End If
		' Shifting runs from the end down so no point is overwritten before it moves; the growth
		' above guarantees the slot at Count exists.
		For i As Integer = Me.Count - 1 To index Step -1
			Me._array(i + 1) = Me._array(i)
		Next
		Me._array(index) = New MyPoint3D(Me, x, y, z)
		Me._count += 1
		Me.OnAdded(Me._array(index))
		Me.OnChanged()
		Return index
	End Function

	''' <summary>
	''' Удаляет точку из списка.
	''' </summary>
	''' <param name="index">Индекс удаляемой точки.</param>
	''' <returns>True - если точка была удалена.</returns>
	''' <exception cref="NotSupportedException">Список точек, предоставляемый для чтения, не может быть изменен.</exception>
	''' <exception cref="NotSupportedException">Список, количество точек которого фиксируется, не может быть изменен.</exception>
	''' <exception cref="ArgumentOutOfRangeException">Аргумент index выходит за пределы допустимого диапазона: меньше, чем 0 
	''' или больше или равно значению, возвращаемому свойством Count.</exception>
	Public Function Remove(index As Integer) As Boolean
		If Me._isReadOnly OrElse Me._isFixedSize Then
			Throw New NotSupportedException
		End If
		' Unlike Insert, the index is checked before the hooks are asked.
		If index < 0 Or index >= Me._count Then
			Throw New ArgumentOutOfRangeException
		End If
		If (Not Me.CanChange() OrElse Not Me.CanRemove(index)) Then
			Return False
		End If
		Dim pt As MyPoint3D = CType(Me._array(index), MyPoint3D)
		' The removed point is detached from this list before the array is shifted.
		pt.Owner = Nothing
		' After the shift the old last slot still holds a reference, but it lies past _count and
		' is never read as an element.
		For i As Integer = index + 1 To Me._count - 1
			Me._array(i - 1) = Me._array(i)
		Next i
		Me._count -= 1
		Me.OnRemoved(pt)
		Me.OnChanged()
		Return True
	End Function

	''' <summary>
	''' Удаляет точку из списка.
	''' </summary>
	''' <param name="point">Удаляемая точка.</param>
	''' <returns>True - если точка была удалена.</returns>
	''' <exception cref="NotSupportedException">Список, предоставляемый для чтения, не может быть изменен.</exception>
	''' <exception cref="NotSupportedException">Список, количество точек которого фиксируется, не может быть изменен.</exception>
	Public Function Remove(point As Point3D) As Boolean
		' Matching is by reference, so only point objects held by this list are found. With no
		' match the function ends without Return and yields False.
		For i As Integer = 0 To Me._count - 1
			If Me._array(i) Is point Then
				Return Me.Remove(i)
			End If
		Next i
	End Function

	''' <summary>
	''' Удаляет все точки из списка.
	''' </summary>
	''' <returns>True, если список был очищен.</returns>
	Public Function Clear() As Boolean
		If Me._isReadOnly OrElse Me._isFixedSize Then
			Throw New NotSupportedException
		End If
		' An empty list skips the vetoes, so clearing it always succeeds and still calls
		' OnChanged.
		If Me._count <> 0 Then
			If (Not Me.CanChange() OrElse Not Me.CanClear()) Then
				Return False
			End If
		End If
		' The old array and length are kept so OnRemoved can be raised after the list is already
		' empty, last point first.
		Dim array As Point3D() = Me._array
		Dim length As Integer = Me._count
		For i As Integer = 0 To Me._count - 1
			CType(Me._array(i), MyPoint3D).Owner = Nothing
		Next i
		' Capacity drops to zero; the next Add regrows by one block.
		Me._array = New Point3D() {}
		Me._count = 0
		For i As Integer = length - 1 To 0 Step -1
			Me.OnRemoved(array(i))
		Next i
		Me.OnChanged()
		Return True
	End Function

	''' <summary>
	''' Получает или задает точку. 
	''' </summary>
	''' <param name="index">Индекс точки.</param>
	Default Public Property Item(index As Integer) As Point3D
		Get
			If index < 0 Or index >= Me._count Then
				Throw New ArgumentOutOfRangeException()
			End If
			Return Me._array(index)
		End Get
		Set(value As Point3D)
			' Fixed size is not checked, because replacing a point keeps the count.
			If Me._isReadOnly Then
				Throw New NotSupportedException()
			End If
			If index < 0 Or index >= Me._count Then
				Throw New ArgumentOutOfRangeException
			End If
			' If CanChange() refuses, the assignment is ignored without an exception.
			If (Me.CanChange()) Then
				If Not Me.CanChange(index, value) Then
					Exit Property
				End If
				CType(Me._array(index), MyPoint3D).Owner = Nothing
				' A copy is stored, so reading the index back returns a different object from the
				' one assigned.
				Me._array(index) = New MyPoint3D(Me, value)
				Me.OnChanged(index)
				Me.OnChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Получает следующий в направлении от точки с индексом <paramref name="actualIndex"/> элемент списка точек.
	''' </summary>
	''' <param name="actualIndex">Индекс точки, для которой нужно получить следующий элемент.</param>
	''' <value>Следующий элемент списка точек. Если точка с индексом <paramref name="actualIndex"/> - последняя в списке, то возвращается
	''' первая точка в списке.</value>
	Public ReadOnly Property NextItem(actualIndex As Integer) As Point3D
		Get
			' Any index at or past the last wraps to the first point; count 4 and index 3 give
			' point 0. On an empty list Item(0) throws.
			If actualIndex < Me._count - 1 Then
				Return Item(actualIndex + 1)
			End If
			Return Item(0)
		End Get
	End Property

	''' <summary>
	''' Получает предыдущий в направлении от точки с индексом <paramref name="actualIndex"/> элемент списка точек.
	''' </summary>
	''' <param name="actualIndex">Индекс точки, для которой нужно получить предыдущий элемент.</param>
	''' <value>Предыдущий элемент списка точек. Если точка с индексом <paramref name="actualIndex"/> - первая в списке, то возвращается
	''' последняя точка в списке.</value>
	Public ReadOnly Property PrevItem(actualIndex As Integer) As Point3D
		Get
			' Index 0 or any negative index wraps to the last point; on an empty list Item(-1)
			' throws.
			If actualIndex > 0 Then
				Return Item(actualIndex - 1)
			End If
			Return Item(Me._count - 1)
		End Get
	End Property

	''' <summary>
	''' Получает первый элемент списка точек.
	''' </summary>
	Public ReadOnly Property FirstItem As Point3D
		Get
			If Me._count > 0 Then
				Return Me.Item(0)
			End If
			Return Nothing
		End Get
	End Property


	''' <summary>
	''' Получает последнюю точку списка.
	''' </summary>
	Public ReadOnly Property LastItem() As Point3D
		Get
			If Me._count > 0 Then
				Return Me.Item(Me._count - 1)
			End If
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Получает список объектов из текущего списка точек.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Never)>
	Public ReadOnly Property Items() As Object()
		Get
			Dim objects As Object() = New Object(Me.Count - 1) {}
			Me.IListCopyTo(objects, 0)
			Return objects
		End Get
	End Property


	''' <summary>
	''' Определяет индекс указанной точки в списке.
	''' </summary>
	''' <param name="point">Точка, индекс которой необходимо определить.</param>
	''' <returns>Индекс point, если он был найден в списке, в противном случае - -1.</returns>
	Public Function IndexOf(point As Point3D) As Integer
		' The search covers the whole backing array, spare slots included, so hits at or past
		' _count are discarded. A miss gives -1, which passes the check.
		Dim i As Integer = Array.IndexOf(Of Point3D)(Me._array, point)
		If (i < Me._count) Then
			Return i
		End If
		Return -1
	End Function

	''' <summary>
	''' Содержится ли точка в списке.
	''' </summary>
	''' <param name="p">Точка, проверяемая на наличие в списке.</param>
	''' <param name="tolerance">Точность сравнения.</param>
	''' <returns>True, если точка p найдена в списке.</returns>
	Public Function Contains(p As Point3D, tolerance As Double) As Boolean
		For i As Integer = 0 To Me._count - 1
			' With no point within tolerance the loop ends without Return and yields False.
			If p.Equals(Me._array(i), tolerance) Then
				Return True
			End If
		Next i
	End Function

	''' <summary>
	''' Получает количество точек, содержащихся в списке.
	''' </summary>
	Public ReadOnly Property Count As Integer
		Get
			Return Me._count
		End Get
	End Property

	''' <summary>
	''' Получает перечислитель для использования в цикле foreach (Оператор For Each в Visual Basic).
	''' </summary>
	''' <returns>Перечислитель для коллекции.</returns>
	Public Function GetEnumerator() As Collections.IEnumerator
		Return Me.IListGetEnumerator()
	End Function

	''' <summary>
	''' Копирует элементы этого списка в существующий массив одномерный массив, начиная с указанного индекса целевого массива.
	''' </summary>
	''' <param name="array">Одномерный массив, являющийся местом назначения для скопированных элементов. Для массива должна быть задана индексация 
	''' с нуля.</param>
	''' <param name="index">Элемент массива <paramref name="array"/>, с которого начинается копирование.</param>
	Public Sub CopyTo(array As Array, index As Integer)
		' Any array other than a Point3D array throws InvalidCastException here.
		Dim points As Point3D() = CType(array, Point3D())
		If points.Length - index < Me._count Then
			Throw New ArgumentException("Not enough space.", "array")
		End If
		For i As Integer = 0 To Me._count - 1
			points(index + i) = Me._array(i)
		Next i
	End Sub

	''' <summary>
	''' Преобразует список точек в массив.
	''' </summary>
	''' <returns>Массив, содержащий точки из списка.</returns>
	Public Function ToArray() As Point3D()
		' The array holds the list's own point objects, so changing their coordinates still goes
		' through this list's hooks.
		Dim pts As Point3D() = New Point3D(Me.Count - 1) {}
		Me.CopyTo(pts, 0)
		Return pts
	End Function

	''' <summary>
	''' Определяет, равен ли данный список точек текущему списку.
	''' </summary>
	''' <param name="obj">Список точек, сравниваемый с текущим списком.</param>
	''' <returns>true, если Object представлен тем же списком точек, что и текущий список.</returns>
	Public Overrides Function Equals(obj As Object) As Boolean
		' Tolerance 0.0 is used, the exact comparison of Point3D.Equals.
		Return Me.Equals(obj, 0.0)
	End Function


	''' <summary>
	''' Определяет, равен ли данный список точек текущему списку.
	''' </summary>
	''' <param name="obj">Список точек, сравниваемый с текущим списком.</param>
	''' <returns>true, если Object представлен тем же списком точек, что и текущий список.</returns>
	Public Overloads Function Equals(obj As Point3Ds) As Boolean
		Return Me.Equals(obj, 0.0)
	End Function

	''' <summary>
	''' Определяет, равен ли данный список точек текущему с определенной точностью.
	''' </summary>
	''' <param name="obj">Список точек, сравниваемый с текущим списком.</param>
	''' <param name="tolerance">Количество значащих цифр после запятой, по которым осуществляется сравнение.</param>
	''' <returns>true, если Object представлен тем же списком точек, что и текущий список с точностью <paramref name="tolerance"/>.</returns>
	Overloads Function Equals(obj As Point3Ds, tolerance As Double) As Boolean
		If Not obj Is Nothing Then
			Dim pts As Point3Ds = CType(obj, Point3Ds)
			' Points are compared pairwise in order, so a reversed list does not equal the
			' original; spare capacity is ignored.
			If (Me._count <> pts._count) Then
				Return False
			End If
			For i As Integer = 0 To Me._count - 1
				If Not Me._array(i).Equals(pts._array(i), tolerance) Then
					Return False
				End If
			Next i
			Return True
		End If
	End Function

	''' <summary>
	''' Определяет, равен ли данный список точек текущему с определенной точностью.
	''' </summary>
	''' <param name="obj">Список точек, сравниваемый с текущим списком.</param>
	''' <param name="tolerance">Количество значащих цифр после запятой, по которым осуществляется сравнение.</param>
	''' <returns>true, если Object представлен тем же списком точек, что и текущий список с точностью <paramref name="tolerance"/>.</returns>
	Overloads Function Equals(obj As Object, tolerance As Double) As Boolean
		' The runtime types must match exactly, so a subclass instance never equals a plain
		' Point3Ds.
		If obj IsNot Nothing AndAlso obj.GetType Is Me.GetType Then
			Return Me.Equals(CType(obj, Point3Ds), tolerance)
		End If
	End Function


	''' <summary>
	''' Определяет, равны ли два списка точек.
	''' </summary>
	''' <param name="objA">Первый сравниваемый объект.</param>
	''' <param name="objB">Второй сравниваемый объект.</param>
	''' <returns>True, если objA равен objB.</returns>
	Overloads Shared Function Equals(objA As Object, objB As Object) As Boolean
		If objA Is Nothing Then
			Return objB Is Nothing
		End If
		Try
			' Any exception, such as a non-list objA, ends in the Catch, and the function
			' yields False.
			Return CType(objA, Point3Ds).Equals(objB)
		Catch
		End Try
	End Function

	''' <summary>
	''' Создает поверхностную копию текущего списка точек.
	''' </summary>
	''' <returns>Поверхностная копия текущего списка точек.</returns>
	Public Overridable Function Clone() As Point3Ds
		' The flags and block size carry over, so a clone of a read-only list is read-only too.
		Return New Point3Ds(Me._array, Me._count, Me._isReadOnly, Me._isFixedSize, Me._allocationBlockSize)
	End Function

	''' <summary>
	''' Subclasses override this to return their own type through ICloneable.
	''' </summary>
	Protected Overridable Function ObjClone() As Object
		Return Me.Clone()
	End Function

	Private Function ICloneableClone() As Object Implements System.ICloneable.Clone
		Return Me.ObjClone()
	End Function


	''' <summary>
	''' Определяет, можно ли изменить список (вставлять или удалять из него точки). Вызывается перед вставкой, удалением и очисткой списка.
	''' </summary>
	''' <returns>True, если список может быть изменен.</returns>
	Protected Overridable Function CanChange() As Boolean
		Return True
	End Function

	''' <summary>
	''' Определяет, можно ли добавить точку в список.
	''' </summary>
	''' <param name="x">X-координата проверяемой точки.</param>
	''' <param name="y">Y-координата проверяемой точки.</param>
	''' <param name="z">Z-координата проверяемой точки.</param>
	''' <returns>True - если точка может быть добавлена в список.</returns>
	Protected Overridable Function CanAdd(x As Double, y As Double, z As Double) As Boolean
		Return True
	End Function


	''' <summary>
	''' Определяет, можно ли удалить точку из списка.
	''' </summary>
	''' <param name="index">Индекс удаляемой точки.</param>
	''' <returns>True - если точка может быть удалена из списка.</returns>
	Protected Overridable Function CanRemove(index As Integer) As Boolean
		Return True
	End Function

	''' <summary>
	''' Определяет, можно ли очистить список.
	''' </summary>
	''' <returns>True, если список может быть очищен.</returns>
	Protected Overridable Function CanClear() As Boolean
		Return True
	End Function

	''' <summary>
	''' Определяет, можно ли задать точку P по индексу index.
	''' </summary>
	''' <param name="index">Индекс присваиваемой точки.</param>
	''' <param name="newPoint">Точка, присваиваемая по индексу index.</param>
	''' <returns>True, если точка может быть задана.</returns>
	Protected Overridable Function CanChange(index As Integer, newPoint As Point3D) As Boolean
		Return True
	End Function

	''' <summary>
	''' Определяет, возможно ли изменение координат точки point.
	''' </summary>
	''' <param name="point">Точка, чьи координаты могут быть изменены.</param>
	''' <param name="newX">Новое значение X-координаты точки.</param>
	''' <param name="newY">Новое значение Y-координаты точки.</param>
	''' <param name="newZ">Новое значение Z-координаты точки.</param>
	''' <returns>True, если изменение значения координат допускается.</returns>
	Protected Overridable Function CanChangeXYZ(point As Point3D, newX As Double, newY As Double, newZ As Double) As Boolean
		Return True
	End Function

	''' <summary>
	''' Вызывается после того, как список будет изменен (точка будет вставлена или удалена).
	''' </summary>
	''' <remarks>Также вызывается при присваивании значения точке по определенному индексу.</remarks>
	Protected Overridable Sub OnChanged()
	End Sub

	''' <summary>
	''' Вызывается после добавления точки в список.
	''' </summary>
	''' <param name="obj">Точка, добавленная в список.</param>
	Protected Overridable Sub OnAdded(obj As Point3D)
	End Sub

	''' <summary>
	''' Вызывается после изменения списка точек, в результате удаления (или очистки) точки.
	''' </summary>
	''' <param name="obj">Точка, удаленная из списка.</param>
	Protected Overridable Sub OnRemoved(obj As Point3D)
	End Sub

	''' <summary>
	''' Вызывается после присвоения точки по индексу <paramref name="index"/>.
	''' </summary>
	''' <param name="index">Индекс точки, которой было присвоено значение.</param>
	Protected Overridable Sub OnChanged(index As Integer)
	End Sub

	''' <summary>
	''' Вызывается после изменении координат точки.
	''' </summary>
	''' <param name="point">Измененная точка.</param>
	Protected Overridable Sub OnChangedXYZ(point As Point3D)
	End Sub

	''' <summary>
	''' Инвертирует порядок следования точек в списке.
	''' </summary>
	Public Sub Reverse()
		' Only read-only blocks reversing, because the count stays the same; fixed-size lists may
		' be reversed.
		If Me._isReadOnly Then
			Throw New NotSupportedException
		End If
		' A single point returns without calling any hook. An empty list falls through: lastIndex
		' becomes -1, no swap runs, but OnChanged still fires.
		If (Me._count = 1) Then
			Exit Sub
		End If
		If (Not Me.CanChange()) Then
			Exit Sub
		End If
		Dim pt As Point3D
		Dim mirrorIndex As Integer
		' lastIndex is the last index of the first half, floor((count - 1) / 2); CInt rounds
		' halves to even, and the check below corrects upward rounding. Count 4: 1.5 rounds to 2,
		' then drops to 1, so 0↔3 and 1↔2 are swapped. Count 5 gives 2, and the middle point swaps
		' with itself.
		Dim lastIndex As Integer = CInt(((0.5) * ((Me._count - 1))))
		If ((2 * lastIndex) > (Me._count - 1)) Then
			lastIndex -= 1
		End If
		mirrorIndex = Me._count
		' Every veto is asked before any swap, so a refusal leaves the order untouched instead of
		' half reversed.
		For i As Integer = 0 To lastIndex
			mirrorIndex -= 1
			If Not Me.CanChange(i, Me._array(mirrorIndex)) Then
				Exit Sub
			End If
			If Not Me.CanChange(mirrorIndex, Me._array(i)) Then
				Exit Sub
			End If
		Next i
		mirrorIndex = Me._count
		For j As Integer = 0 To lastIndex
			mirrorIndex -= 1
			pt = Me._array(j)
			Me._array(j) = Me._array(mirrorIndex)
			Me._array(mirrorIndex) = pt
		Next j
		Me.OnChanged()
		' Every index is reported, including an odd list's middle point, which does not move.
		For k As Integer = 0 To Me._count - 1
			Me.OnChanged(k)
		Next k
	End Sub


	''' <summary>
	''' Every stored point is of this type, so coordinate changes on it are vetoed and reported
	''' through the owning list.
	''' </summary>
	<DebuggerDisplay("{X}; {Y}; {Z}")>
	Private Class MyPoint3D
		Inherits Point3D

		Public Owner As Point3Ds

		Public Sub New(owner As Point3Ds, value As Point3D)
			Me.Owner = owner
			Me._x = value.X
			Me._y = value.Y
			Me._z = value.Z
		End Sub

		Public Sub New(owner As Point3Ds, x As Double, y As Double, z As Double)
			Me.Owner = owner
			Me._x = x
			Me._y = y
			Me._z = z
		End Sub


		Public Sub New(owner As Point3Ds)
			Me.Owner = owner
		End Sub

		''' <summary>
		''' The owning list decides whether new coordinates are accepted.
		''' </summary>
		Protected Overrides Function CanChange(newX As Double, newY As Double, newZ As Double) As Boolean
			If Me.Owner Is Nothing Then
				Return True
			End If
			Return Me.Owner.CanChangeXYZ(Me, newX, newY, newZ)
		End Function


		Protected Overrides Sub OnChanged()
			If Me.Owner IsNot Nothing Then Me.Owner.OnChangedXYZ(Me)
		End Sub

	End Class

End Class
