#Region "Point3D"
''' <summary>
''' Punto in uno spazio tridimesionale.
''' </summary>
<System.Serializable, System.Diagnostics.DebuggerDisplay("{X}; {Y}; {Z}")> _
Public Class Point3D
    Implements ICloneable
    ''' <summary>
    ''' Protected fields let derived classes set coordinates without going through CanChange. They
    ''' are marked non-CLS-compliant because a visible identifier starting with an underscore is not
    ''' CLS-compliant.
    ''' </summary>
    <System.CLSCompliant(False)> _
    Protected _x As Double
    <System.CLSCompliant(False)> _
    Protected _y As Double
    <System.CLSCompliant(False)> _
    Protected _z As Double
#Region "Constants"
    Private Const MIN_LENGTH As Double = 0.001
#End Region
#Region "Fixed Points"
    ''' <summary>
    ''' These shared points are FixedPoint3D instances. Any setter, Move, Pan or Scale that would
    ''' really change them throws NotSupportedException, while a no-op such as Origin.X = 0 or
    ''' Origin.Scale(5) does nothing.
    ''' </summary>
    Public Shared ReadOnly Origin As Point3D = New FixedPoint3D(0, 0, 0)
    Public Shared ReadOnly XDir As Point3D = New FixedPoint3D(1, 0, 0)
    Public Shared ReadOnly YDir As Point3D = New FixedPoint3D(0, 1, 0)
    Public Shared ReadOnly ZDir As Point3D = New FixedPoint3D(0, 0, 1)
    ''' <summary>
    ''' Punto immutabile.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{X}; {Y}; {Z}")> _
    Private Class FixedPoint3D
        Inherits Point3D
        Public Sub New(x As Double, y As Double, z As Double)
            ' The fields are written directly because every public mutator goes through CanChange,
            ' which throws in this class.
            Me._x = x
            Me._y = y
            Me._z = z
        End Sub
        Protected Overrides Function CanChange(newX As Double, newY As Double, newz As Double) As Boolean
            ' Throws instead of returning False, so a real change to a fixed point is reported
            ' rather than silently skipped.
            Throw New System.NotSupportedException()
        End Function
    End Class
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Point3D"/>.
    ''' </summary>
    Public Sub New()
        Me._x = 0
        Me._y = 0
        Me._z = 0
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Point3D"/>.
    ''' </summary>
    ''' <param name="x">Coordinata X.</param>
    ''' <param name="y">Coordinata Y.</param>
    ''' <param name="z">Coordinata Z.</param>
    Public Sub New(x As Double, y As Double, z As Double)
        Me._x = x
        Me._y = y
        Me._z = z
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Point3D"/>.
    ''' </summary>
    ''' <param name="p">Punto 2D.</param>
    Public Sub New(p As Point2D)
        Me._x = p.X
        Me._y = p.Y
        Me._z = 0
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Point3D"/>.
    ''' </summary>
    ''' <param name="p">Punto 2D.</param>
    ''' <param name="z">Coordinata Z.</param>
    Public Sub New(p As Point2D, z As Double)
        Me._x = p.X
        Me._y = p.Y
        Me._z = z
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Point3D"/>.
    ''' </summary>
    ''' <param name="p">Punto 3D.</param>
    Public Sub New(p As Point3D)
        Me._x = p.X
        Me._y = p.Y
        Me._z = p.z
    End Sub
#End Region
#Region "Operators"
    ''' <summary>
    ''' Ricava la somma di due punti.
    ''' </summary>
    ''' <param name="a">Primo punto.</param>
    ''' <param name="b">Secondo punto.</param>
    ''' <returns>Punto somma.</returns>
    Public Shared Operator +(a As Point3D, b As Point3D) As Point3D
        ' Operators always build a new plain Point3D and leave both operands untouched, so results
        ' computed from fixed points can be changed.
        Return New Point3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator
    ''' <summary>
    ''' Ricava la differenza tra due punti.
    ''' </summary>
    ''' <param name="a">Primo punto.</param>
    ''' <param name="b">Secondo punto.</param>
    ''' <returns>Punto differenza.</returns>
    Public Shared Operator -(a As Point3D, b As Point3D) As Point3D
        Return New Point3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Operator
    ''' <summary>
    ''' Ricava il prodotto scalare tra due punti.
    ''' </summary>
    ''' <param name="a">Primo punto.</param>
    ''' <param name="b">Secondo punto.</param>
    ''' <returns>Prodotto scalare.</returns>
    Public Shared Operator *(a As Point3D, b As Point3D) As Double
        ' Between two points, * is the dot product and returns a Double, not a point.
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Operator
    ''' <summary>
    ''' Ricava il prodotto di un punto per uno scalare.
    ''' </summary>
    ''' <param name="real">Lo scalare.</param>
    ''' <param name="obj">Il punto.</param>
    ''' <returns>Punto prodotto.</returns>
    Public Shared Operator *(real As Double, obj As Point3D) As Point3D
        Return New Point3D(real * obj.X, real * obj.Y, real * obj.Z)
    End Operator
    ''' <summary>
    ''' Ricava il prodotto di un punto per uno scalare.
    ''' </summary>
    ''' <param name="obj">Il punto.</param>
    ''' <param name="real">Lo scalare.</param>
    ''' <returns>Punto prodotto.</returns>
    Public Shared Operator *(obj As Point3D, real As Double) As Point3D
        Return New Point3D(real * obj.X, real * obj.Y, real * obj.Z)
    End Operator
    ''' <summary>
    ''' Ricava il prodotto vettoriale tra due punti.
    ''' </summary>
    ''' <param name="a">Primo punto.</param>
    ''' <param name="b">Secondo punto.</param>
    ''' <returns>Prodotto vettoriale.</returns>
    Public Shared Operator ^(a As Point3D, b As Point3D) As Point3D
        ' VB's ^ is used here as the cross product. XDir ^ YDir gives (0, 0, 1), and swapping the
        ' operands flips the sign.
        Return New Point3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
    End Operator
#End Region
#Region "Changes"
    ''' <summary>
    ''' Verifica se le coordinate del punto possono cambiare.
    ''' <remarks>Classi derivate possono solo estendere le condizioni.</remarks>
    ''' </summary>
    Protected Overridable Function CanChange(newX As Double, newY As Double, newZ As Double) As Boolean
        ' Overrides may only add conditions. Returning False makes the mutator skip both the
        ' change and OnChanged without any error.
        Return True
    End Function
    ''' <summary>
    ''' Segnala che le coordinate del punto sono cambiate.
    ''' <remarks>Classi derivate possono aggiungere compiti.</remarks>
    ''' </summary>
    Protected Overridable Sub OnChanged()
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Ottiene o imposta la coordinata X del punto.
    ''' </summary>
    Public Overridable Property X() As Double
        Get
            Return Me._x
        End Get
        Set(ByVal Value As Double)
            ' The equality test runs first, so assigning the current value never calls CanChange
            ' or OnChanged.
            If Me._x <> Value AndAlso CanChange(Value, Me._y, Me._z) Then
                Me._x = Value
                OnChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Ottiene o imposta la coordinata Y del punto.
    ''' </summary>
    Public Overridable Property Y() As Double
        Get
            Return Me._y
        End Get
        Set(ByVal Value As Double)
            If Me._y <> Value AndAlso CanChange(Me._x, Value, Me._z) Then
                Me._y = Value
                OnChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Ottiene o imposta la coordinata Z del punto.
    ''' </summary>
    Public Overridable Property Z() As Double
        Get
            Return Me._z
        End Get
        Set(ByVal Value As Double)
            If Me._z <> Value AndAlso CanChange(Me._x, Me._y, Value) Then
                Me._z = Value
                OnChanged()
            End If
        End Set
    End Property
#End Region
#Region "Move"
    ''' <summary>
    ''' Sposta il punto a nuove coordinate.
    ''' </summary>
    ''' <param name="newX">Nuova coordinata X.</param>
    ''' <param name="newY">Nuova coordinata Y.</param>
    ''' <param name="newZ">Nuova coordinate Z.</param>
    Public Overridable Sub Move(newX As Double, newY As Double, newZ As Double)
        ' All three coordinates are checked and committed together, giving one CanChange call and
        ' one OnChanged. Setting X, Y and Z one by one could raise OnChanged three times.
        If Me._x <> newX OrElse Me._y <> newY OrElse Me._z <> newZ Then
            If CanChange(newX, newY, newZ) Then
                Me._x = newX
                Me._y = newY
                Me._z = newZ
                OnChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sposta il punto a nuove coordinate.
    ''' </summary>
    ''' <param name="newPoint">Nuove coordinate.</param>
    Public Overridable Sub Move(newPoint As Point2D, newZ As Double)
        If Me._x <> newPoint.X OrElse Me._y <> newPoint.Y OrElse Me._z <> newZ Then
            If CanChange(newPoint.X, newPoint.Y, newZ) Then
                Me._x = newPoint.X
                Me._y = newPoint.Y
                Me._z = newZ
                OnChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sposta il punto a nuove coordinate.
    ''' </summary>
    ''' <param name="newPoint">Nuove coordinate.</param>
    Public Overridable Sub Move(newPoint As Point3D)
        If Me._x <> newPoint.X OrElse Me._y <> newPoint.Y OrElse Me._z <> newPoint.z Then
            If CanChange(newPoint.X, newPoint.Y, newPoint.z) Then
                Me._x = newPoint.X
                Me._y = newPoint.Y
                Me._z = newPoint.z
                OnChanged()
            End If
        End If
    End Sub
#End Region
#Region "Pan"
    Public Overridable Sub Pan(panX As Double, panY As Double, panZ As Double)
        ' Only a nonzero offset counts as a change. CanChange receives the resulting coordinates,
        ' not the offsets.
        If panX <> 0 OrElse panY <> 0 OrElse panZ <> 0 Then
            If CanChange(Me._x + panX, Me._y + panY, Me._z + panZ) Then
                Me._x += panX
                Me._y += panY
                Me._z += panZ
                OnChanged()
            End If
        End If
    End Sub
    Public Overridable Sub Pan(pan As Point2D, panZ As Double)
        If pan.X <> 0 OrElse pan.Y <> 0 OrElse panZ <> 0 Then
            If CanChange(Me._x + pan.X, Me._y + pan.Y, Me._z + panZ) Then
                Me._x += pan.X
                Me._y += pan.Y
                Me._z += panZ
                OnChanged()
            End If
        End If
    End Sub
    Public Overridable Sub Pan(pan As Point3D)
        If pan.X <> 0 OrElse pan.Y <> 0 OrElse pan.Z <> 0 Then
            If CanChange(Me._x + pan.X, Me._y + pan.Y, Me._z + pan.Z) Then
                Me._x += pan.X
                Me._y += pan.Y
                Me._z += pan.Z
                OnChanged()
            End If
        End If
    End Sub
#End Region
#Region "Scale"
    Public Overridable Sub Scale(factor As Double)
        Scale(factor, factor, factor)
    End Sub
    Public Overridable Sub Scale(factorX As Double, factorY As Double, factorZ As Double)
        Dim newX As Double = Me._x * factorX
        Dim newY As Double = Me._y * factorY
        Dim newZ As Double = Me._z * factorZ
        ' The computed coordinates are compared, so factor 1, or a point at the origin, is no
        ' change. For example, (2, 0, 3) scaled by 2 becomes (4, 0, 6).
        If Me._x <> newX OrElse Me._y <> newY OrElse Me._z <> newZ Then
            If CanChange(newX, newY, newZ) Then
                Me._x = newX
                Me._y = newY
                Me._z = newZ
                OnChanged()
            End If
        End If
    End Sub
#End Region
#Region "Length"
    Public Shared Function HasLength(x As Double, y As Double, z As Double, Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
        ' Squared values are compared to avoid a square root. With the default 0.001 the threshold
        ' is 1e-6, so (0.0005, 0, 0) gives 2.5e-7 and returns False.
        Return x * x + y * y + z * z >= minLength * minLength
    End Function
    Public Shared Function HasLength(p As Point3D, Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
        Return HasLength(p.X, p.Y, p.Z, minLength)
    End Function
    Public Shared Function HasLength(p As Point2D, z As Double, Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
        Return HasLength(p.X, p.Y, z, minLength)
    End Function
    Public Function HasLength(Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
        Return HasLength(Me._x, Me._y, Me._z, minLength)
    End Function
    Public ReadOnly Property SquareLength() As Double
        Get
            Return Me._x * Me._x + Me._y * Me._y + Me._z * Me._z
        End Get
    End Property
    Public ReadOnly Property Length() As Double
        Get
            Return System.Math.Sqrt(Me._x * Me._x + Me._y * Me._y + Me._z * Me._z)
        End Get
    End Property

    Public ReadOnly Property Direction() As Point3D
        Get
            Return Geom.PointDirection(Me._x, Me._y, Me._z)
        End Get
    End Property
#End Region
#Region "Equality"
    Public Overrides Function ToString() As String
        ' The numbers use the current culture's format and are separated by "; ".
        Return Me._x.ToString & "; " & Me._y.ToString & "; " & Me._z.ToString
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Exact comparison, tolerance 0.
        Return Equals(obj, 0)
    End Function
    Public Overloads Function Equals(obj As Point3D) As Boolean
        Return Equals(obj, 0)
    End Function
    Public Overloads Function Equals(obj As Point3D, tolerance As Double) As Boolean
        ' A null argument falls through and returns False, the Boolean default.
        If obj IsNot Nothing Then
            With obj
                ' The tolerance is an inclusive limit per coordinate, not a distance. Writing Not
                ' (... <= ...) makes a NaN coordinate compare unequal.
                If Not (System.Math.Abs(Me._x - ._x) <= tolerance) _
                    OrElse Not (System.Math.Abs(Me._y - ._y) <= tolerance) _
                    OrElse Not (System.Math.Abs(Me._z - ._z) <= tolerance) _
                    Then Return False
            End With
            Return True
        End If
    End Function
    Public Overloads Function Equals(obj As Object, tolerance As Double) As Boolean
        ' Only an object of the identical runtime type can compare equal here. Through this
        ' overload a FixedPoint3D never equals a plain Point3D with the same coordinates, though
        ' the typed overload accepts them. Nothing returns False, the Boolean default.
        If obj IsNot Nothing AndAlso obj.GetType() Is Me.GetType() Then
            Return Equals(CType(obj, Point3D), tolerance)
        End If
    End Function
#End Region
#Region " ICloneable "
    Public Overridable Shadows Function Clone() As Point3D
        ' Always builds a plain Point3D, so a clone of a fixed point is mutable.
        Return New Point3D(Me)
    End Function
    Protected Overridable Function ObjClone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
#End Region
End Class
#End Region
