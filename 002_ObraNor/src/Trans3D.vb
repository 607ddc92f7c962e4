#Region "Trans3D"
''' <summary>
''' Sistema di riferimento spaziale.
''' </summary>
<System.Serializable, System.Diagnostics.DebuggerDisplay("O=({_orig.X}; {_orig.Y}; {_orig.Z}) X=({_xDir.X}; {_xDir.Y}; {_xDir.Z}) Y=({_yDir.X}; {_yDir.Y}; {_yDir.Z}) Z=({_zDir.X}; {_zDir.Y}; {_zDir.Z})")> _
Public Class Trans3D
    Implements ICloneable
    ''' <summary>
    ''' An origin plus three axes. ToLocal applies the transpose of ToGlobal, which is its inverse
    ''' only while the axes are unit length and perpendicular to each other. The fields are assigned
    ''' only in constructors.
    ''' </summary>
    Private _orig As Point3D
    Private _xDir As Point3D
    Private _yDir As Point3D
    Private _zDir As Point3D
#Region "Constants"
    ''' <summary>
    ''' A squared threshold: 1e-8 corresponds to a length of 1e-4.
    ''' </summary>
    Private Const MIN_SQUARE_LENGTH As Double = 1.0E-08
#End Region
#Region "Fixed Trans3D"
    Public Shared ReadOnly Identity As Trans3D = New Trans3D()
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    Public Sub New()
        Me._orig = New Point3D(0, 0, 0)
        Me._xDir = New Point3D(1, 0, 0)
        Me._yDir = New Point3D(0, 1, 0)
        Me._zDir = New Point3D(0, 0, 1)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="origin">Punto origine.</param>
    ''' <param name="pointOnXLocalAxis">Punto sull'asse x.</param>
    ''' <param name="pointOnYLocalAxis">Punto sull'asse y.</param>
    ''' <param name="pointOnZLocalAxis">Punto sull'asse z.</param>
    Public Sub New(origin As Point3D, pointOnXLocalAxis As Point3D, pointOnYLocalAxis As Point3D, pointOnZLocalAxis As Point3D)
        Me.StandardBuilding(origin, pointOnXLocalAxis, pointOnYLocalAxis, pointOnZLocalAxis)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="origin">Punto origine.</param>
    ''' <param name="UCS">Definizione del piano.</param>
    Public Sub New(origin As Point3D, UCS As Point3D)
        Dim D, H As Point3D
        Dim TradAnglePI4, V As Point3D
        D = UCS.Direction
        ' Geom.IsVerticalAAA selects which global axis serves as the helper combined with D to
        ' derive the x axis.
        If Geom.IsVerticalAAA(D) Then
            TradAnglePI4 = New Point3D(0, 1, 0)
        Else
            TradAnglePI4 = New Point3D(0, 0, 1)
        End If
        ' D becomes the z axis and x and y are derived from it, so only UCS.Direction is used and
        ' no point on the other axes is needed.
        H = Geom.PointProduct(TradAnglePI4, D).Direction
        V = Geom.PointProduct(D, H)

        Me._orig = New Point3D(origin)
        Me._xDir = H
        Me._yDir = V
        Me._zDir = D
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="iniPoint">Punto iniziale.</param>
    ''' <param name="endPoint">Punto finale.</param>
    ''' <param name="rotation">Inclinazione.</param>
    ''' <param name="ortho">Punto ortogonale.</param>
    Public Sub New(iniPoint As Point3D, endPoint As Point3D, rotation As Double, Optional ByVal ortho As Point3D = Nothing)
        Dim R As Point3D = Nothing
        Dim rInv As Boolean
        Dim IniPoint2 As Point3D
        Dim H, V, Y As Point3D
        ' A copy, so later changes to the argument do not move this frame's origin.
        IniPoint2 = New Point3D(iniPoint)
        Y = Geom.PointBeamUp(iniPoint, endPoint, rotation, ortho, rInv, R)
        Dim Vdif As Point3D = Geom.PointDifference(Y, IniPoint2)
        ' rInv chooses the operand order of PointProduct; swapping the operands flips the sign of
        ' a cross product.
        If rInv Then
            H = Geom.PointProduct(Vdif, R).Direction
        Else
            H = Geom.PointProduct(R, Vdif).Direction
        End If
        V = Geom.PointProduct(H, Vdif)

        Me._orig = IniPoint2
        Me._xDir = H
        Me._yDir = Vdif
        Me._zDir = V
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="Trans3D">Sistema di riferimento.</param>
    Public Sub New(Trans3D As Trans3D)
        ' The accessors return copies, so no point objects are shared with the source.
        Me._orig = Trans3D.Origin
        Me._xDir = Trans3D.XDir
        Me._yDir = Trans3D.YDir
        Me._zDir = Trans3D.ZDir
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="points">Punti.</param>
    ''' <exception cref="System.ArgumentException"><paramref name="points"/> deve avere almeno tre punti non allineati.</exception>
    Public Sub New(points As Point3Ds)
        ArrayBuilding(points)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="points">Punti.</param>
    ''' <exception cref="System.ArgumentException"><paramref name="points"/> deve avere almeno tre punti non allineati.</exception>
    Public Sub New(points() As Point3D)
        ArrayBuilding(points)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans3D"/>.
    ''' </summary>
    ''' <param name="points">Punti.</param>
    ''' <exception cref="System.ArgumentException"><paramref name="points"/> deve avere almeno tre punti non allineati.</exception>
    Public Sub New(points As System.Collections.IList)
        ArrayBuilding(points)
    End Sub
    Private Sub ArrayBuilding(points As System.Collections.IList)
        Dim pPoint As Point3D
        Dim iPoint As Integer
        Dim fPoint, P, r As Point3D
        r = Nothing
        P = Nothing
        ' The first point is the origin. The loop takes the first later point far enough from it
        ' as the x point, then the first later point that passes the alignment test as the y
        ' point.
        fPoint = CType(points(0), Point3D)
        For iPoint = 1 To points.Count - 1
            pPoint = CType(points(iPoint), Point3D)
            If r Is Nothing Then
                ' P is recomputed only while no x point is chosen, so once r is set, P holds the
                ' offset from the origin to r.
                P = Geom.PointDifference(pPoint, fPoint)
                'controlla che non siano coincidenti
                If Geom.SquareDistance(fPoint, pPoint) >= MIN_SQUARE_LENGTH Then
                    r = pPoint
                End If
            Else
                Dim sPoint As Point3D = pPoint
                'controlla che i punti non siano allineati
                Dim c = Geom.PointProduct(P, Geom.PointDifference(sPoint, fPoint))
                ' The alignment test compares a squared length with 1e-8, so it depends on the
                ' distances between the points as well as on their angle.
                If c.SquareLength >= MIN_SQUARE_LENGTH Then
                    ' The origin is passed as the z point, so its zero offset is unusable and
                    ' StandardBuilding takes the x and y branch.
                    Me.StandardBuilding(fPoint, r, sPoint, fPoint)
                    Exit Sub
                End If
            End If
        Next
        ' Reached when fewer than three points are given or none passes both tests. An empty list
        ' already fails at points(0), and an element that is not a Point3D fails at CType.
        Throw New System.ArgumentException("Punti non validi.", "points")
    End Sub
    ''' <summary>
    ''' The first usable pair of axis points wins, checked in the order x and y, y and z, z and x. A
    ''' point is usable when its offset from the origin has a squared length above 1e-8. In each
    ''' branch one given axis is kept after normalizing (x, y and x respectively); the second given
    ''' point only enters through a product, and the remaining axes are rebuilt from products.
    ''' </summary>
    Private Sub StandardBuilding(origin As Point3D, pointOnXLocalAxis As Point3D, pointOnYLocalAxis As Point3D, pointOnZLocalAxis As Point3D)
        Dim H, R, V As Point3D
        Dim hIsSetted, rIsSetted, vIsSetted As Boolean
        H = Geom.PointDifference(pointOnXLocalAxis, origin)
        hIsSetted = H.SquareLength > Trans3D.MIN_SQUARE_LENGTH
        R = Geom.PointDifference(pointOnYLocalAxis, origin)
        rIsSetted = R.SquareLength > Trans3D.MIN_SQUARE_LENGTH
        V = Geom.PointDifference(pointOnZLocalAxis, origin)
        vIsSetted = V.SquareLength > Trans3D.MIN_SQUARE_LENGTH
        If hIsSetted And rIsSetted Then
            V = Geom.PointProduct(H, R)
            H = H.Direction
            V = V.Direction
            R = Geom.PointProduct(V, H)
        ElseIf rIsSetted And vIsSetted Then
            H = Geom.PointProduct(R, V)
            R = R.Direction
            H = H.Direction
            V = Geom.PointProduct(H, R)
        ElseIf vIsSetted And hIsSetted Then
            R = Geom.PointProduct(V, H)
            H = H.Direction
            R = R.Direction
            V = Geom.PointProduct(H, R)
        Else
            ' Fewer than two usable axis points means no plane can be fixed.
            Throw New System.ArgumentException("Punti non validi.", "points")
        End If

        Me._orig = New Point3D(origin)
        Me._xDir = H
        Me._yDir = R
        Me._zDir = V
    End Sub
#End Region
#Region "Equality"
    Public Overrides Function ToString() As String
        Return Me._orig.ToString() & ", " & Me._xDir.ToString() & ", " & Me._yDir.ToString() & ", " & Me._zDir.ToString()
    End Function
#End Region
#Region "Represetations"
    ''' <summary>
    ''' Ottiene le coordinate dell'orgine del sistema di riferimento.
    ''' </summary>
    ''' <returns>Il punto origine.</returns>
    Public Function Origin() As Point3D
        Return New Point3D(Me._orig)
    End Function
    ''' <summary>
    ''' Ottiene un versore coassiale con l'asse x.
    ''' </summary>
    ''' <returns>Versore coassiale con l'asse x.</returns>
    Public Function XDir() As Point3D
        Return New Point3D(Me._xDir)
    End Function
    ''' <summary>
    ''' Ottiene un versore coassiale con l'asse y.
    ''' </summary>
    ''' <returns>Versore coassiale con l'asse y.</returns>
    Public Function YDir() As Point3D
        Return New Point3D(Me._yDir)
    End Function
    ''' <summary>
    ''' Ottiene un versore coassiale con l'asse z.
    ''' </summary>
    ''' <returns>Versore coassiale con l'asse z.</returns>
    Public Function ZDir() As Point3D
        Return New Point3D(Me._zDir)
    End Function
#End Region
#Region "Point Space conversion"
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema globale.
    ''' </summary>
    ''' <param name="localPoint">Punto nello spazio locale.</param>
    ''' <returns>Punto nello spazio globale.</returns>
    Public Function PointGlobal(localPoint As Point3D) As Point3D
        Dim point As Point3D = New Point3D(localPoint)
        Me.ToGlobal(point)
        Return point
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema globale.
    ''' </summary>
    ''' <param name="x">Coordinata x del punto nello spazio locale.</param>
    ''' <param name="y">Coordinata y del punto nello spazio locale.</param>
    ''' <param name="z">Coordinata z del punto nello spazio locale.</param>
    ''' <returns>Punto nello spazio globale.</returns>
    Public Function PointGlobal(x As Double, y As Double, z As Double) As Point3D
        Dim point As Point3D = New Point3D(x, y, z)
        Me.ToGlobal(point)
        Return point
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema locale.
    ''' </summary>
    ''' <param name="globalPoint">Punto nello spazio globale.</param>
    ''' <returns>Punto nello spazio locale.</returns>
    Public Function PointLocal(globalPoint As Point3D) As Point3D
        Dim point As Point3D = New Point3D(globalPoint)
        Me.ToLocal(point)
        Return point
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema locale.
    ''' </summary>
    ''' <param name="x">Coordinata x del punto nello spazio globale.</param>
    ''' <param name="y">Coordinata y del punto nello spazio globale.</param>
    ''' <param name="z">Coordinata z del punto nello spazio globale.</param>
    ''' <returns>Punto nello spazio locale.</returns>
    Public Function PointLocal(x As Double, y As Double, z As Double) As Point3D
        Dim point As Point3D = New Point3D(x, y, z)
        Me.ToLocal(point)
        Return point
    End Function
#End Region
#Region "Space conversion"
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio locale à globale.
    ''' </summary>
    ''' <param name="point">Coordinate del punto nello spazio locale.</param>
    Public Sub ToGlobal(point As Point3D)
        With point
            ' All three new coordinates are computed from the original ones before the single Move
            ' call, so none is overwritten while still needed. Global = origin + x * xDir + y *
            ' yDir + z * zDir.
            point.Move(Me._xDir.X * .X + Me._yDir.X * .Y + Me._zDir.X * .Z + Me._orig.X, Me._xDir.Y * .X + Me._yDir.Y * .Y + Me._zDir.Y * .Z + Me._orig.Y, Me._xDir.Z * .X + Me._yDir.Z * .Y + Me._zDir.Z * .Z + Me._orig.Z)
        End With
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio locale à globale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti nello spazio locale.</param>
    Public Sub ToGlobal(points() As Point3D)
        ' Each element itself is passed to ToGlobal; unlike PointGlobal, no copies are made.
        For i As Integer = 0 To points.Length - 1
            Me.ToGlobal(points(i))
        Next
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio locale à globale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti nello spazio locale.</param>
    Public Sub ToGlobal(points As Point3Ds)
        For i As Integer = 0 To points.Count - 1
            Me.ToGlobal(points(i))
        Next
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio globale à locale.
    ''' </summary>
    ''' <param name="point">Coordinate del punto nello spazio globale.</param>
    Public Sub ToLocal(point As Point3D)
        ' The offset from the origin is projected onto each axis with dot products.
        Dim Vdif As Point3D = New Point3D(point.X - Me._orig.X, point.Y - Me._orig.Y, point.Z - Me._orig.Z)
        With Vdif
            point.Move(Me._xDir.X * .X + Me._xDir.Y * .Y + Me._xDir.Z * .Z, Me._yDir.X * .X + Me._yDir.Y * .Y + Me._yDir.Z * .Z, Me._zDir.X * .X + Me._zDir.Y * .Y + Me._zDir.Z * .Z)
        End With
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio globale à locale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti nello spazio globale.</param>
    Public Sub ToLocal(points() As Point3D)
        ' Each element itself is passed to ToLocal; no copies are made.
        For i As Integer = 0 To points.Length - 1
            Me.ToLocal(points(i))
        Next
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio globale à locale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti nello spazio globale.</param>
    Public Sub ToLocal(points As Point3Ds)
        For i As Integer = 0 To points.Count - 1
            Me.ToLocal(points(i))
        Next
    End Sub
#End Region
#Region " ICloneable "
    Public Overridable Shadows Function Clone() As Trans3D
        Return New Trans3D(Me)
    End Function
    Protected Overridable Function ObjClone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
#End Region
    ''' <summary>
    ''' Exact comparison, tolerance 0.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(obj, 0)
    End Function
    Public Overloads Function Equals(obj As Trans3D) As Boolean
        Return Equals(obj, 0)
    End Function
    Public Overloads Function Equals(obj As Trans3D, tolerance As Double) As Boolean
        ' A null argument returns False, the Boolean default.
        If obj IsNot Nothing Then
            With obj
                If Not Me._orig.Equals(._orig, tolerance) OrElse _
                    Not Me._xDir.Equals(._xDir, tolerance) OrElse _
                    Not Me._yDir.Equals(._yDir, tolerance) OrElse _
                    Not Me._zDir.Equals(._zDir, tolerance) Then Return False
            End With
            Return True
        End If
    End Function
    Public Overloads Function Equals(obj As Object, tolerance As Double) As Boolean
        ' Only the identical runtime type can compare equal. Nothing yields False, the Boolean
        ' default.
        If obj IsNot Nothing AndAlso obj.GetType() Is Me.GetType() Then
            Return Equals(CType(obj, Trans3D), tolerance)
        End If
    End Function
End Class
#End Region
