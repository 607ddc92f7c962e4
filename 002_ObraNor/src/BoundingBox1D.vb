' Keeps the smallest interval that covers every value fed to it. A new box is empty, and each
' Update either takes the first value as both bounds or widens Min or Max, recomputing Size only
' when a bound actually moves. Reset returns the box to empty, and Inflate relies on this to
' rebuild the interval around its center. Intersection tests reject empty boxes, then pass the
' bounds to Math.IntersectionBetweenIntervals.
#Region "BoundingBox1D"
<System.Diagnostics.DebuggerDisplay("Size={Size} Min={Min} Max={Max}")> _
Public Class BoundingBox1D
    Implements ICloneable
    ''' <summary>
    ''' _size always equals _max - _min, because Update is the only place that moves a bound and it
    ''' recomputes the size whenever it does.
    ''' </summary>
    Private _min, _max, _size As Double
    ''' <summary>
    ''' While this is true, Reset leaves min, max and size at zero, so those values mean nothing
    ''' until the first Update.
    ''' </summary>
    Private _isEmpty As Boolean
#Region "Construction"
    Public Sub New()
        Reset()
    End Sub
    Public Sub New(value As Double)
        Me.New()
        Update(value)
    End Sub
    Public Sub New(min As Double, max As Double)
        Me.New()
        Update(min)
        Update(max)
    End Sub
    Public Sub New(boundingBox As BoundingBox1D)
        Me.New()
        Update(boundingBox)
    End Sub
    Public Sub New(values() As Double)
        Me.New()
        Update(values)
    End Sub
#End Region
#Region "Properties"
    Public ReadOnly Property Min() As Double
        Get
            Return _min
        End Get
    End Property
    Public ReadOnly Property Max() As Double
        Get
            Return _max
        End Get
    End Property
    Public ReadOnly Property Size() As Double
        Get
            Return _size
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return _isEmpty
        End Get
    End Property
#End Region
#Region "Equality"
    ''' <summary>
    ''' Size is left out of the check because it follows from the two bounds.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj IsNot Nothing AndAlso TypeOf (obj) Is BoundingBox1D Then
            Dim boundingBox = CType(obj, BoundingBox1D)
            If IsEmpty AndAlso boundingBox.IsEmpty Then
                Return True
            ElseIf _min <> boundingBox._min OrElse _max <> boundingBox._max Then
                Return False
            End If
            Return True
        End If
        Return False
    End Function
#End Region
#Region "Update"
    Public Sub Reset()
        _min = 0
        _max = 0
        _size = 0
        _isEmpty = True
    End Sub
    ''' <summary>
    ''' Example: on [2,5], Update(7) sets max to 7 and size to 5 and returns True, while Update(3)
    ''' changes nothing and returns False.
    ''' </summary>
    Public Function Update(value As Double) As Boolean
        Dim modified = False
        If _isEmpty Then
            _isEmpty = False
            _min = value
            _max = value
            modified = True
        Else
            If _min > value Then
                _min = value
                modified = True
            End If
            If _max < value Then
                _max = value
                modified = True
            End If
        End If
        If modified Then
            _size = _max - _min
        End If
        Return modified
    End Function
    Public Function Update(values() As Double) As Boolean
        Dim modified As Boolean = False
        For i As Integer = 0 To values.Length - 1
            ' Or rather than OrElse, so every value is still applied after one has already widened
            ' the box.
            modified = modified Or Update(values(i))
        Next
        Return modified
    End Function
    Public Function Update(boundingBox As BoundingBox1D) As Boolean
        If boundingBox.IsEmpty Then Return False
        ' An empty source is skipped because its zero bounds are not real values; Or applies both
        ' bounds.
        Return Update(boundingBox._min) Or Update(boundingBox._max)
    End Function
#End Region
#Region " ICloneable "
    Public Overridable Shadows Function Clone() As BoundingBox1D
        Return New BoundingBox1D(Me)
    End Function
    Protected Overridable Function ObjClone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
#End Region
#Region "Intersection"
    Public Shared Function Intersect(a As Double, b As BoundingBox1D) As Boolean
        If b.IsEmpty Then Return False
        ' The single value becomes an interval 1e-9 wide on each side, so it can use the interval
        ' test.
        Return Math.IntersectionBetweenIntervals(a - 0.000000001, a + 0.000000001, b._min, b._max)
    End Function
    Public Shared Function Intersect(a As BoundingBox1D, b As BoundingBox1D) As Boolean
        If a.IsEmpty OrElse b.IsEmpty Then Return False
        Return Math.IntersectionBetweenIntervals(a._min, a._max, b._min, b._max)
    End Function
    Public Function Intersect(value As Double) As Boolean
        Return BoundingBox1D.Intersect(value, Me)
    End Function
    Public Function Intersect(obj As BoundingBox1D) As Boolean
        Return BoundingBox1D.Intersect(obj, Me)
    End Function
#End Region
#Region "Other"
    Public Function Center() As Double
        Return 0.5 * (_min + _max)
    End Function

    Public Sub Inflate(factor As Double)
        ' The factor scales the current size, so a zero or negative factor is refused.
        If factor <= 0 Then Throw New System.NotSupportedException()
        Dim centerValue As Double = Me.Center
        ' Example: on [2,6] with factor 1.5, the center is 4 and halfSize is 3, which gives [1,7].
        Dim halfSize = Me.Size * factor * 0.5
        ' Without Reset, Update could only widen the box, so a factor below 1 would have no
        ' effect.
        Me.Reset()
        Update(centerValue - halfSize)
        Update(centerValue + halfSize)
    End Sub
#End Region
End Class
#End Region
