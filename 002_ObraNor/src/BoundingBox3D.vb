''' <summary>
''' Axis-aligned 3D box that grows through Update. While empty, Min, Max and Size all sit at the
''' origin and IsEmpty is the only reliable state. Min, Max and Size are read-only references to
''' mutable points that Update moves in place, so anyone holding them sees later changes.
''' </summary>
<System.Diagnostics.DebuggerDisplay("Size=({Size.X}; {Size.Y}; {Size.Z}) Min=({Min.X}; {Min.Y}; {Min.Z}) Max=({Max.X}; {Max.Y}; {Max.Z})")>
Public Class BoundingBox3D
    Implements ICloneable

    ' Summary :
    '           Minimum and maximum points.
    '           Note: can not be declared as Points because of performance;
    '           there is exactly one descendant supported, two point, without
    '           virtual calls.
    Public ReadOnly Min As Point3D
    Public ReadOnly Max As Point3D
    Public ReadOnly Size As Point3D

    Private _isEmpty As Boolean

    ' Summary :
    '           Creates empty bounding box.
    Public Sub New()
        Me.Min = New Point3D()
        Me.Max = New Point3D()
        Me.Size = New Point3D()
        Me._isEmpty = True
    End Sub

    ' Summary :
    '           Creates bounding box around one given point.
    Public Sub New(ByVal point As Point3D)
        Me.New()
        Me.Update(point)
    End Sub

    ' Summary :
    '           Creates bounding box around two given point, wtitho usupposing
    '           which one is a mimimum and which one is a maximum.
    Public Sub New(ByVal min As Point3D, ByVal max As Point3D)
        Me.New()
        Me.Update(min)
        ' The corners may be given in either order; Update sorts each axis into Min and Max.
        Me.Update(max)
    End Sub

    ' Summary :
    '           Creates copy of given bounding box.
    Public Sub New(ByVal boundingBox As BoundingBox3D)
        Me.New()
        Update(boundingBox)
    End Sub

    ' Summary :
    '           Creates bounding box around given points.
    Public Sub New(ByVal points() As Point3D)
        Me.New()
        Me.Update(points)
    End Sub

    ' Summary :
    '           Creates bounding box around given points.
    Public Sub New(ByVal points As Point3Ds)
        Me.New()
        Me.Update(points)
    End Sub

    ' Summary:
    '           Is this bounding box identical with object given?
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not obj Is Nothing Then
            ' Subclass instances compare as boxes too. Any other type, or Nothing, returns
            ' False through the default value.
            If obj.GetType() Is GetType(BoundingBox3D) OrElse _
                    obj.GetType().IsSubclassOf(GetType(BoundingBox3D)) Then
                Dim objBoundingBox As BoundingBox3D = obj
                ' Two empty boxes are equal whatever their stored corners.
                If Me.IsEmpty AndAlso objBoundingBox.IsEmpty Then
                    Return True
                ElseIf Not Me.Min.Equals(objBoundingBox.Min) OrElse _
                        Not Me.Max.Equals(objBoundingBox.Max) Then
                    Return False
                End If
                Return True
            End If
        End If
    End Function


    ' Summary:
    '           Is this bounding box empty?
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return _isEmpty
        End Get
    End Property

    ' Summary:
    '           Makes this bounding box empty.
    Public Sub Reset()
        ' Resetting a box that is already empty leaves its stored coordinates as they are.
        If Not _isEmpty Then
            _isEmpty = True
            Min.Move(0, 0, 0)
            Max.Move(0, 0, 0)
            Size.Move(0, 0, 0)
        End If
    End Sub

    ' Summary:
    '           Updates bounding box to contain given coordinates.
    ' Result:
    '           Returns True if bounding box was changed.
    Public Overloads Function Update(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Boolean
        If _isEmpty Then
            ' The first point sets both corners, giving a zero Size.
            _isEmpty = False
            Min.Move(x, y, z)
            Max.Move(x, y, z)
            Update = True
        Else
            With Min
                If .X > x Then
                    .X = x
                    Update = True
                End If
                If .Y > y Then
                    .Y = y
                    Update = True
                End If
                If .Z > z Then
                    .Z = z
                    Update = True
                End If
            End With
            With Max
                If .X < x Then
                    .X = x
                    Update = True
                End If
                If .Y < y Then
                    .Y = y
                    Update = True
                End If
                If .Z < z Then
                    .Z = z
                    Update = True
                End If
            End With
        End If
        If Update Then
            ' Size is recomputed only when a corner moved. Example: box (0,0,0)-(2,1,1)
            ' updated with (3,-1,0.5) becomes (0,-1,0)-(3,1,1) with Size (3,2,1).
            Size.Move(Max.X - Min.X, Max.Y - Min.Y, Max.Z - Min.Z)
        End If
    End Function

    ' Summary:
    '           Updates bounding box to contain given point.
    ' Result:
    '           Returns True if bounding box was changed.
    Public Overloads Function Update(ByVal point As Point3D) As Boolean
        Return Update(point.X, point.Y, point.Z)
    End Function

    ' Summary:
    '           Updates bounding box to contain given array of points.
    ' Result:
    '           Returns True if bounding box was changed.
    Public Overloads Function Update(ByVal points() As Point3D) As Boolean
        Dim i As Integer
        For i = 0 To points.Length - 1
            With points(i)
                ' Or, not OrElse, so every point is applied even after an earlier one already
                ' changed the box. An empty array returns False.
                Update = Update Or Me.Update(.X, .Y, .Z)
            End With
        Next
    End Function

    ' Summary:
    '           Updates bounding box to contain given array of points.
    ' Result:
    '           Returns True if bounding box was changed.
    Public Overloads Function Update(ByVal points As Point3Ds) As Boolean
        Dim i As Integer
        For i = 0 To points.Count - 1
            With points(i)
                Update = Update Or Me.Update(.X, .Y, .Z)
            End With
        Next
    End Function


    ' Summary:
    '           Updates this bounding box to contain given
    '           bounding box.
    ' Result:
    '           Returns True if bounding box was changed.
    Public Overloads Function Update(ByVal boundingBox As BoundingBox3D) As Boolean
        If boundingBox.IsEmpty Then Return False
        ' Or evaluates both sides, so both corners are always applied.
        Return Me.Update(boundingBox.Min) Or Me.Update(boundingBox.Max)
    End Function

    ' Summary:
    '           Clone bounding box.
    Public Overridable Function Clone() As BoundingBox3D
        Return New BoundingBox3D(Me)
    End Function

    ' Summary:
    '           Clone bounding box.
    Protected Overridable Function ObjClone() As Object Implements System.ICloneable.Clone
        Return Me.Clone()
    End Function

    ' Summary:
    '           Tests intersection of bounding boxes.
    ' Result:
    '           Returns True if objects intersect.
    Public Overloads Shared Function Intersect(ByVal a As Point3D, ByVal b As BoundingBox3D) As Boolean
        ' The point is widened by 1e-9 on each side into a tiny box, so it can go through the
        ' same box-against-box test.
        If b.IsEmpty Then Return False
        Return Geom.ProxyTest(a.X - 0.000000001, a.Y - 0.000000001, a.Z - 0.000000001, _
                                         a.X + 0.000000001, a.Y + 0.000000001, a.Z + 0.000000001, _
                                         b.Min.X, b.Min.Y, b.Min.Z, b.Max.X, b.Max.Y, b.Max.Z)
    End Function

    ' Summary:
    '           Tests intersection of bounding boxes.
    ' Result:
    '           Returns True if objects intersect.
    Public Overloads Shared Function Intersect(ByVal a As BoundingBox3D, ByVal b As BoundingBox3D) As Boolean
        If a.IsEmpty OrElse b.IsEmpty Then Return False
        Return Geom.ProxyTest(a.Min.X, a.Min.Y, a.Min.Z, _
                                        a.Max.X, a.Max.Y, a.Max.Z, _
                                        b.Min.X, b.Min.Y, b.Min.Z, _
                                        b.Max.X, b.Max.Y, b.Max.Z)
    End Function


    ' Summary:
    '           Tests intersection of bounding boxes.
    ' Result:
    '           Returns True if objects intersect.
    Public Overloads Function Intersect(ByVal obj As Point3D) As Boolean
        Return Intersect(obj, Me)
    End Function

    ' Summary:
    '           Tests intersection of bounding boxes.
    ' Result:
    '           Returns True if objects intersect.
    Public Overloads Function Intersect(ByVal obj As BoundingBox3D) As Boolean
        If Me.IsEmpty OrElse obj.IsEmpty Then Return False
        With obj
            Return Geom.ProxyTest(Me.Min.X, Me.Min.Y, Me.Min.Z, _
                                            Me.Max.X, Me.Max.Y, Me.Max.Z, _
                                            .Min.X, .Min.Y, .Min.Z, _
                                            .Max.X, .Max.Y, .Max.Z)
        End With
    End Function

    ' Summary:
    '           Gets bounding box center.
    Public Function Center() As Point3D
        ' Example: Min (0,0,0) and Max (4,2,6) give (2,1,3).
        Return New Point3D(0.5 * (Me.Min.X + Me.Max.X), _
                           0.5 * (Me.Min.Y + Me.Max.Y), _
                           0.5 * (Me.Min.Z + Me.Max.Z))
    End Function

    ' Summary:
    '           Inflates bounding box by given factor.
    Public Sub Inflate(ByVal factor As Double)
        ' A zero or negative factor is rejected.
        If factor <= 0 Then Throw New NotSupportedException()
        Dim c As Point3D = Center()
        ' The centre and half-size are taken before Reset, which zeroes Size. Example: factor
        ' 0.5 on (0,0,0)-(4,2,6) gives c = (2,1,3), d = (1,0.5,1.5) and the new box
        ' (1,0.5,1.5)-(3,1.5,4.5). A factor above 1 grows the box about the same centre.
        Dim d As Point3D = Size * factor * 0.5
        Reset()
        Update(c - d)
        Update(c + d)
    End Sub

End Class
