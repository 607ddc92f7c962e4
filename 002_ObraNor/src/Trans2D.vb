#Region "Trans2D"
''' <summary>
''' Sistema di riferimento spaziale.
''' </summary>
<System.Serializable, System.Diagnostics.DebuggerDisplay("O=({_orig.X}; {_orig.Y}) X=({_xDir.X}; {_xDir.Y}) Y=({_yDir.X}; {_yDir.Y})")> _
Public Class Trans2D
    Implements ICloneable
    ''' <summary>
    ''' An origin plus two axes, with the y axis being the x axis turned 90 degrees
    ''' counterclockwise. The fields are set only in constructors and the accessors return copies,
    ''' so a frame cannot be altered through its members.
    ''' </summary>
    Private _orig As Point2D
    Private _xDir As Point2D
    Private _yDir As Point2D
#Region "Fixed Trans2D"
    Public Shared ReadOnly Identity As Trans2D = New Trans2D()
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans2D"/>.
    ''' </summary>
    Public Sub New()
        Me._orig = New Point2D(0, 0)
        Me._xDir = New Point2D(1, 0)
        Me._yDir = New Point2D(0, 1)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans2D"/>.
    ''' </summary>
    ''' <param name="origin">Punto origine.</param>
    ''' <param name="pointOnLocalXAxis">Punto sull'asse x.</param>
    ''' <exception cref="System.ArgumentException">Coincidenza punto origine e punto d'orientamento.</exception>
    Public Sub New(origin As Point2D, pointOnLocalXAxis As Point2D)
        Dim pxd As Point2D
        Try
            ' Any exception raised while building the direction is rethrown as ArgumentException,
            ' without the original as inner exception.
            pxd = Geom.PointDifference(pointOnLocalXAxis, origin).Direction
        Catch ex As System.Exception
            Throw New System.ArgumentException("Definition point's on Origin.")
        End Try
        Me._orig = New Point2D(origin)
        Me._xDir = pxd
        ' Mapping (x, y) to (-y, x) keeps the frame right-handed. For example, an x axis of (0, 1)
        ' gives a y axis of (-1, 0).
        Me._yDir = New Point2D(-Me._xDir.Y, Me._xDir.X)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans2D"/>.
    ''' </summary>
    ''' <param name="originX">Coordinata x dell'origine.</param>
    ''' <param name="originY">Coordinata y dell'origine.</param>
    ''' <param name="xAngle">Angolo che definisce l'orientamento della'asse x.</param>
    ''' <exception cref="System.ArgumentException">Coincidenza punto origine e punto d'orientamento.</exception>
    Public Sub New(originX As Double, originY As Double, xAngle As Double)
        ' xAngle is in radians, counterclockwise from the global x axis. The second point lies at
        ' unit distance along (cos, sin), so pi/2 points the x axis along global y.
        Me.New(New Point2D(originX, originY), New Point2D(originX + System.Math.Cos(xAngle), originY + System.Math.Sin(xAngle)))
    End Sub
    Public Sub New(origin As Point2D, xAngle As Double)
        Me.New(origin.X, origin.Y, xAngle)
    End Sub
    ''' <summary>
    ''' Crea una nuova istanza della classe <see cref="Trans2D"/>.
    ''' </summary>
    ''' <param name="trans2D">Sistema di riferimento.</param>
    Public Sub New(trans2D As Trans2D)
        ' The accessors return copies, so the new frame shares no point objects with the source.
        Me._orig = trans2D.Origin
        Me._xDir = trans2D.XDir
        Me._yDir = trans2D.YDir
    End Sub
#End Region
#Region "Equality"
    Public Overrides Function ToString() As String
        Return Me._orig.ToString() & ", " & Me._xDir.ToString() & ", " & Me._yDir.ToString()
    End Function
#End Region
#Region "Represetations"
    ''' <summary>
    ''' Ottiene le coordinate dell'orgine del sistema di riferimento.
    ''' </summary>
    ''' <returns>Il punto origine.</returns>
    Public Function Origin() As Point2D
        ' A copy; changing it does not move the frame.
        Return New Point2D(Me._orig)
    End Function
    ''' <summary>
    ''' Ottiene un versore coassiale con l'asse x.
    ''' </summary>
    ''' <returns>Versore coassiale con l'asse x.</returns>
    Public Function XDir() As Point2D
        Return New Point2D(Me._xDir)
    End Function
    ''' <summary>
    ''' Ottiene un versore coassiale con l'asse y.
    ''' </summary>
    ''' <returns>Versore coassiale con l'asse y.</returns>
    Public Function YDir() As Point2D
        Return New Point2D(Me._yDir)
    End Function
#End Region
#Region "Point Space conversion"
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema globale.
    ''' </summary>
    ''' <param name="localPoint">Punto nello spazio locale.</param>
    ''' <returns>Punto nello spazio globale.</returns>
    Public Function PointGlobal(localPoint As Point2D) As Point2D
        ' Works on a copy, so the argument itself is not moved.
        Dim point As Point2D = New Point2D(localPoint)
        Me.ToGlobal(point)
        Return point
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di una collezione di punti nel sistema globale.
    ''' </summary>
    ''' <param name="localPoint">Punti nello spazio locale.</param>
    ''' <returns>Punti nello spazio globale.</returns>
    Public Function PointGlobal(localPoint() As Point2D) As Point2D()
        ' An empty array gives an empty result.
        Dim globalPoints(localPoint.Length - 1) As Point2D
        For i As Integer = 0 To localPoint.Length - 1
            globalPoints(i) = Me.PointGlobal(localPoint(i))
        Next
        Return globalPoints
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di una collezione di punti nel sistema globale.
    ''' </summary>
    ''' <param name="localPoints">Punti nello spazio locale.</param>
    ''' <returns>Punti nello spazio globale.</returns>
    Public Function PointGlobal(localPoints As Point2Ds) As Point2Ds
        Dim globalPoints As Point2Ds = New Point2Ds(localPoints, False, False, 10)
        Me.ToGlobal(globalPoints)
        Return globalPoints
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema globale.
    ''' </summary>
    ''' <param name="x">Coordinata x del punto nello spazio locale.</param>
    ''' <param name="y">Coordinata y del punto nello spazio locale.</param>
    ''' <returns>Punto nello spazio globale.</returns>
    Public Function PointGlobal(x As Double, y As Double) As Point2D
        Dim point As Point2D = New Point2D(x, y)
        Me.ToGlobal(point)
        Return point
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema locale.
    ''' </summary>
    ''' <param name="globalPoint">Punto nello spazio globale.</param>
    ''' <returns>Punto nello spazio locale.</returns>
    Public Function PointLocal(globalPoint As Point2D) As Point2D
        Dim point As Point2D = New Point2D(globalPoint)
        Me.ToLocal(point)
        Return point
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di una collezione di punti nel sistema locale.
    ''' </summary>
    ''' <param name="globalPoint">Punto nello spazio globale.</param>
    ''' <returns>Punto nello spazio locale.</returns>
    Public Function PointLocal(globalPoint() As Point2D) As Point2D()
        Dim localPoints(globalPoint.Length - 1) As Point2D
        For i As Integer = 0 To globalPoint.Length - 1
            localPoints(i) = Me.PointLocal(globalPoint(i))
        Next
        Return localPoints
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di una collezione di punti nel sistema locale.
    ''' </summary>
    ''' <param name="globalPoints">Punti nello spazio globale.</param>
    ''' <returns>Punti nello spazio locale.</returns>
    Public Function PointLocal(globalPoints As Point2Ds) As Point2Ds
        Dim localPoints As Point2Ds = New Point2Ds(globalPoints, False, False, 10)
        Me.ToLocal(localPoints)
        Return localPoints
    End Function
    ''' <summary>
    ''' Ottiene le coordinate di un punto nel sistema locale.
    ''' </summary>
    ''' <param name="x">Coordinata x del punto nello spazio locale.</param>
    ''' <param name="y">Coordinata y del punto nello spazio locale.</param>
    ''' <returns>Punto nello spazio locale.</returns>
    Public Function PointLocal(x As Double, y As Double) As Point2D
        Dim point As Point2D = New Point2D(x, y)
        Me.ToLocal(point)
        Return point
    End Function
#End Region
#Region "Space conversion"
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio locale à globale.
    ''' </summary>
    ''' <param name="point">Coordinate del punto.</param>
    Public Sub ToGlobal(point As Point2D)
        With point
            ' Both new coordinates are computed from the original values before the single Move
            ' call, so x is not overwritten while y still needs it. Global = origin + x * xDir + y
            ' * yDir. With origin (10, 5), xDir (0, 1) and yDir (-1, 0), the local point (2, 3)
            ' becomes (7, 7).
            point.Move(Me._xDir.X * .X + Me._yDir.X * .Y + Me._orig.X, Me._xDir.Y * .X + Me._yDir.Y * .Y + Me._orig.Y)
        End With
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punti nello spazio locale à globale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti.</param>
    Public Sub ToGlobal(points() As Point2D)
        ' Each element itself is passed to ToGlobal; unlike PointGlobal, no copies are made.
        For i As Integer = 0 To points.Length - 1
            Me.ToGlobal(points(i))
        Next
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punti nello spazio locale à globale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti.</param>
    Public Sub ToGlobal(points As Point2Ds)
        For i As Integer = 0 To points.Count - 1
            Me.ToGlobal(points(i))
        Next
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punto nello spazio globale à locale.
    ''' </summary>
    ''' <param name="point">Coordinate del punto.</param>
    Public Sub ToLocal(point As Point2D)
        Dim Vdif As Point2D = Geom.PointDifference(point, Me._orig)
        ' Projects the difference onto each axis with dot products. This inverts ToGlobal only
        ' while the axes are unit length and perpendicular to each other.
        point.Move(Me._xDir.X * Vdif.X + Me._xDir.Y * Vdif.Y, Me._yDir.X * Vdif.X + Me._yDir.Y * Vdif.Y)
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punti nello spazio globale à locale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti.</param>
    Public Sub ToLocal(points() As Point2D)
        ' Each element itself is passed to ToLocal; no copies are made.
        For i As Integer = 0 To points.Length - 1
            Me.ToLocal(points(i))
        Next
    End Sub
    ''' <summary>
    ''' Gestisce il cambio di sistema di riferimento punti nello spazio globale à locale.
    ''' </summary>
    ''' <param name="points">Coordinate dei punti.</param>
    Public Sub ToLocal(points As Point2Ds)
        For i As Integer = 0 To points.Count - 1
            Me.ToLocal(points(i))
        Next
    End Sub
#End Region
#Region " ICloneable "
    Public Overridable Shadows Function Clone() As Trans2D
        Return New Trans2D(Me)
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
    Public Overloads Function Equals(obj As Trans2D) As Boolean
        Return Equals(obj, 0)
    End Function
    Public Overloads Function Equals(obj As Trans2D, tolerance As Double) As Boolean
        ' A null argument returns False, the Boolean default.
        If obj IsNot Nothing Then
            With obj
                If Not Me._orig.Equals(._orig, tolerance) OrElse _
                    Not Me._xDir.Equals(._xDir, tolerance) OrElse _
                    Not Me._yDir.Equals(._yDir, tolerance) Then Return False
            End With
            Return True
        End If
    End Function
    Public Overloads Function Equals(obj As Object, tolerance As Double) As Boolean
        ' Only an object of the identical runtime type can compare equal. Nothing yields False,
        ' the Boolean default.
        If obj IsNot Nothing AndAlso obj.GetType() Is Me.GetType() Then
            Return Equals(CType(obj, Trans2D), tolerance)
        End If
    End Function
End Class
#End Region
