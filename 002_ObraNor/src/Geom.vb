Public Class Geom

#Region "Constant"

    ''' <summary>
    ''' L'angolo giro in gradi.
    ''' </summary>
    Public Const DEG360 As Double = 360
    
    Public Const DEG270 As Double = 270
    
    Public Const DEG180 As Double = 180
    
    Public Const DEG90 As Double = 90
    
    Public Const DEG60 As Double = 60
    
    Public Const DEG45 As Double = 45
    
    Public Const DEG30 As Double = 30
    
    Public Const DEG15 As Double = 15
    
    ''' <summary>
    ''' Pi greco per due
    ''' </summary>
    Public Const RAD360 As Double = 2.0 * System.Math.PI
    
    Public Const RAD270 As Double = 1.5 * System.Math.PI
    
    Public Const RAD180 As Double = System.Math.PI
    
    Public Const RAD90 As Double = 0.5 * System.Math.PI
    
    Public Const RAD60 As Double = System.Math.PI / 3.0
    
    Public Const RAD45 As Double = 0.25 * System.Math.PI
    
    Public Const RAD30 As Double = System.Math.PI / 6.0
    
    Public Const RAD15 As Double = System.Math.PI / 12.0
    
    ''' <summary>
    ''' La conversione da Gradi a Radianti si esegue moltiplicando per questa costante.
    ''' </summary>
    Public Const DEG_TO_RAD As Double = System.Math.PI / 180.0
    
    ''' <summary>
    ''' La conversione da Radianti a Gradi si esegue moltiplicando per questa costante.
    ''' </summary>
    Public Const RAD_TO_DEG As Double = 180.0 / System.Math.PI

    ''' <summary>
    ''' Limit on the x and y components of a unit direction for it to count as vertical: each must
    ''' be below 1/64, about 0.9° off the Z axis along either axis.
    ''' </summary>
    Private Const AAA_tolerance As Double = 0.015625

#End Region

    ''' <summary>
    ''' Cofactor expansion along the first row. The ByRef arguments are only read.
    ''' </summary>
    Private Shared Function Det3X3(ByRef dA11 As Double, ByRef dA12 As Double, ByRef dA13 As Double, ByRef dA21 As Double, ByRef dA22 As Double, ByRef dA23 As Double, ByRef dA31 As Double, ByRef dA32 As Double, ByRef dA33 As Double) As Double

        Det3X3 = dA11 * (dA22 * dA33 - dA23 * dA32) - dA12 * (dA21 * dA33 - dA23 * dA31) + dA13 * (dA21 * dA32 - dA22 * dA31)

    End Function

    ''' <summary>
    ''' Coefficients of the plane Ax + By + Cz + D = 0 through the three points. Collinear points
    ''' give A = B = C = 0.
    ''' </summary>
    Private Shared Sub BuildPlane(ByVal a As Point3D, ByVal b As Point3D, ByVal P3 As Point3D, ByRef dA As Double, ByRef dB As Double, ByRef dC As Double, ByRef dD As Double)

        dA = Det3X3(a.Y, a.Z, 1.0, _
                    b.Y, b.Z, 1.0, _
                    P3.Y, P3.Z, 1.0)

        dB = -Det3X3(a.X, a.Z, 1, _
                     b.X, b.Z, 1, _
                     P3.X, P3.Z, 1)

        dC = Det3X3(a.X, a.Y, 1, _
                    b.X, b.Y, 1, _
                    P3.X, P3.Y, 1)

        dD = -Det3X3(a.X, a.Y, a.Z, _
                     b.X, b.Y, b.Z, _
                     P3.X, P3.Y, P3.Z)

    End Sub

    ''' <summary>
    ''' Describes the line through a and b as the intersection of two planes, so
    ''' LinePlaneIntersection can solve a 3×3 system. The 0.0001 thresholds are absolute, not
    ''' relative to the segment length.
    ''' </summary>
    Private Shared Sub BuildLinePlanes(ByVal a As Point3D, ByVal b As Point3D, _
                                       ByRef dA1 As Double, ByRef dB1 As Double, ByRef dC1 As Double, ByRef dD1 As Double, _
                                       ByRef dA2 As Double, ByRef dB2 As Double, ByRef dC2 As Double, ByRef dD2 As Double)

        Dim third As Point3D = Nothing
        Dim i As Boolean
        Dim p3 As Point3D, p4 As Point3D, dir As Point3D

        'Creo il terzo punto per la costruzione del piano
        dir = Geom.PointDifference(b, a)
        ' When a component of dir is near zero, the matching axis vector (scaled to |dir|) is
        ' almost perpendicular to dir, so a + third lies off the line. third × dir is
        ' perpendicular to both, so the two planes built below have different normals.
        If System.Math.Abs(dir.X) < 0.0001 Then
            third = New Point3D(dir.Length, 0, 0)
            i = False
        ElseIf System.Math.Abs(dir.Y) < 0.0001 Then
            third = New Point3D(0, dir.Length, 0)
            i = False
        ElseIf System.Math.Abs(dir.Z) < 0.0001 Then
            third = New Point3D(0, 0, dir.Length)
            i = False
        Else
            i = True
        End If

        ' All components are nonzero here. The first plane is free of y and the second free of x,
        ' and both contain a and b. Both need b.Z <> a.Z, which |dir.Z| >= 0.0001 guarantees.
        If i Then
            dA1 = b.Z - a.Z
            dB1 = 0
            dC1 = a.X - b.X
            dD1 = a.Z * b.X - b.Z * a.X

            dA2 = 0
            dB2 = b.Z - a.Z
            dC2 = a.Y - b.Y
            dD2 = a.Z * b.Y - b.Z * a.Y
        Else
            p3 = Geom.PointAddition(a, third)
            p4 = Geom.PointAddition(a, Geom.PointProduct(third, dir))

            BuildPlane(a, b, p3, dA1, dB1, dC1, dD1)
            BuildPlane(a, b, p4, dA2, dB2, dC2, dD2)
        End If

    End Sub

    ''' <summary>
    ''' Riconduce l'angolo passato all' intervallo [0,2Pi]
    ''' </summary>
    Public Shared Function GetNormalizedAngle(ByVal angle As Double) As Double

        ' 1e-5 degrees in radians. Angles within this of 0 or 2π snap to 0, so the result lies in
        ' [0, 2π). Each pass shifts by one turn, so the loop runs |angle| / 2π times. A NaN or
        ' infinite angle matches no branch and never leaves the loop. Examples: -π/2 → 3π/2; 5π →
        ' π.
        Const _tolleranza As Double = (0.00001 * Geom.DEG_TO_RAD)

        Do
            If (angle > (-_tolleranza) AndAlso angle < _tolleranza) OrElse (angle > (Geom.RAD360 - _tolleranza) AndAlso angle < (Geom.RAD360 + _tolleranza)) Then
                angle = 0
            End If

            If (angle >= 0 AndAlso angle < Geom.RAD360) Then Exit Do
            If (angle > Geom.RAD360) Then
                angle -= CDbl(Geom.RAD360)
            ElseIf (angle < 0) Then
                angle += CDbl(Geom.RAD360)
            End If
        Loop

        Return angle
    End Function


    Public Shared Function IsOnSegment(ByVal a1 As Point2D, ByVal a2 As Point2D, ByVal p As Point2D, Optional ByVal tolleranza As Double = 0.1) As Boolean
        Return IsOnSegment(a1.X, a1.Y, a2.X, a2.Y, p.X, p.Y, tolleranza)
    End Function

    ''' <summary>
    ''' A tolerance of 0 is replaced by 0.1. The point must be within tol of the infinite line and
    ''' closer than length + tol to both ends. Example: segment (0,0)-(10,0) accepts (10.05, 0.05).
    ''' Otherwise the function ends without a Return and gives False.
    ''' </summary>
    Public Shared Function IsOnSegment(ByVal xa1 As Double, ByVal ya1 As Double, ByVal xa2 As Double, ByVal ya2 As Double, ByVal Xp As Double, ByVal yp As Double, Optional ByVal tolleranza As Double = 0.1) As Boolean
        Dim lunghSegmPiuTolleranza As Double
        Dim tol As Double

        If tolleranza = 0 Then
            tol = 0.1
        Else
            tol = tolleranza
        End If
        If DistancePointFromLine(Xp, yp, xa1, ya1, xa2, ya2) < tol Then
            lunghSegmPiuTolleranza = Geom.Distance(xa1, ya1, xa2, ya2) + tol
            If Geom.Distance(Xp, yp, xa2, ya2) < lunghSegmPiuTolleranza And Geom.Distance(Xp, yp, xa1, ya1) < lunghSegmPiuTolleranza Then
                Return True
            End If
        End If
    End Function

    Public Shared Function ScalarProduct(ByVal a As Point2D, ByVal b As Point2D) As Double
        Return a.X * b.X + a.Y * b.Y
    End Function

    Public Shared Function ScalarProduct(ByVal xa As Double, ByVal ya As Double, ByVal xb As Double, ByVal yb As Double) As Double
        Return xa * xb + ya * yb
    End Function

    Public Shared Function ScalarProduct(ByVal a As Point3D, ByVal b As Point3D) As Double
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Function

    Public Shared Function PointAddition(ByVal a As Point2D, ByVal b As Point2D) As Point2D
        Return New Point2D(a.X + b.X, a.Y + b.Y)
    End Function

    Public Shared Function PointAddition(ByVal a As Point3D, ByVal b As Point3D) As Point3D
        Return New Point3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Function

    Public Shared Function PointDifference(ByVal a As Point2D, ByVal b As Point2D) As Point2D
        Return New Point2D(a.X - b.X, a.Y - b.Y)
    End Function

    Public Shared Function PointDifference(ByVal a As Point3D, ByVal b As Point3D) As Point3D
        Return New Point3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Function

    Public Shared Function PointRealProduct(ByVal real As Double, ByVal p As Point2D) As Point2D
        Return New Point2D(real * p.X, real * p.Y)
    End Function

    Public Shared Function PointRealProduct(ByVal real As Double, ByVal p As Point3D) As Point3D
        Return New Point3D(real * p.X, real * p.Y, real * p.Z)
    End Function

    Public Shared Function PointMiddle(ByVal a As Point2D, ByVal b As Point2D) As Point2D
        Return New Point2D(0.5 * (a.X + b.X), 0.5 * (a.Y + b.Y))
    End Function

    Public Shared Function PointMiddle(ByVal a As Point3D, ByVal b As Point3D) As Point3D
        Return New Point3D(0.5 * (a.X + b.X), 0.5 * (a.Y + b.Y), 0.5 * (a.Z + b.Z))
    End Function

    Public Shared Function PointMiddle(ByVal points As Point2Ds) As Point2D
        Return PointMiddle2D(points)
    End Function

    Public Shared Function PointMiddle(ByVal points() As Point2D) As Point2D
        Return PointMiddle2D(points)
    End Function

    Public Shared Function PointMiddle2D(ByVal points As ICollection) As Point2D
        ' An empty collection throws instead of dividing by zero.
        If points.Count = 0 Then Throw New Exception("None point found.")
        Dim x As Double = 0
        Dim y As Double = 0
        Dim w As Double = 1 / System.Convert.ToDouble(points.Count)
        For Each point As Point2D In points
            x += point.X
            y += point.Y
        Next
        Return New Point2D(w * x, w * y)
    End Function

    Public Shared Function PointMiddle(ByVal points As Point3Ds) As Point3D
        Return PointMiddle3D(points)
    End Function

    Public Shared Function PointMiddle(ByVal points() As Point3D) As Point3D
        Return PointMiddle3D(points)
    End Function

    Public Shared Function PointMiddle3D(ByVal points As ICollection) As Point3D
        If (points.Count = 0) Then Throw New Exception("None point found.")
        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0
        Dim w As Double = 1.0 / CType(points.Count, Double)
        For Each point As Point3D In points
            x += point.X
            y += point.Y
            z += point.Z
        Next
        Return New Point3D(w * x, w * y, w * z)
    End Function

    Public Shared Function PointPolar(ByVal length As Double, ByVal longitude As Double) As Point2D
        Return New Point2D(length * System.Math.Cos(longitude), length * System.Math.Sin(longitude))
    End Function

    Public Shared Function PointPolar(ByVal length As Double, ByVal longitude As Double, ByVal latitude As Double) As Point3D
        Return New Point3D(length * System.Math.Cos(latitude) * System.Math.Cos(longitude), length * System.Math.Cos(latitude) * System.Math.Sin(longitude), length * System.Math.Sin(latitude))
    End Function

    ''' <summary>
    ''' Cross product a × b, right-handed.
    ''' </summary>
    Public Shared Function PointProduct(ByVal a As Point3D, ByVal b As Point3D) As Point3D
        Return New Point3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il punto nello spazio indica una direzione verticale.
    ''' </summary>
    ''' <param name="p">Il punto nello spazio.</param>
    ''' <returns>TRUE se il punto nello spazio indica una direzione verticale, FALSE in caso contrario.</returns>
    Public Shared Function IsVerticalAAA(ByVal p As Point3D) As Boolean
        'Calcolo la versore associato al punto
        Dim dir As Point3D = p.Direction

        ' Both upward and downward directions count as vertical.
        If (System.Math.Abs(dir.X) >= AAA_tolerance OrElse System.Math.Abs(dir.Y) >= AAA_tolerance) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Intersects the infinite lines through each pair of points, using the slope-intercept form.
    ''' It returns True only when the point is finite. Example: (0,0)-(1,1) and (0,2)-(2,0) meet at
    ''' (1,1).
    ''' </summary>
    Public Shared Function LineIntersection(ByVal firstLineP1 As Point2D, ByVal firstLineP2 As Point2D, ByVal secondLineP1 As Point2D, ByVal secondLineP2 As Point2D, ByRef intersectionPoint As Point2D) As Boolean
        Dim retVal As Boolean
        Dim n1 As Boolean
        Dim n2 As Boolean
        Dim q As Double
        Dim q2 As Double
        Dim m As Double
        Dim p As Double
        Dim n As Double

        intersectionPoint = Nothing

        intersectionPoint = New Point2D()

        'prima retta
        m = firstLineP2.X - firstLineP1.X
        ' A run under 1e-10 is set to exactly zero, so the slope becomes ±Infinity (a vertical
        ' line). If the rise is also zero, the slope is NaN.
        If System.Math.Abs(m) < 0.0000000001 Then m = 0
        p = (firstLineP2.Y - firstLineP1.Y) / m
        ' NaN means both points share X and Y, so no line is defined; this throws rather than
        ' returning False.
        If Double.IsNaN(p) Then
            Throw New ArgumentException("Invalid first line.")
        End If
        If Double.IsInfinity(p) Then
            n1 = True
        Else
            q = firstLineP1.Y - firstLineP1.X * p
            n1 = False
        End If

        'seconda retta
        m = secondLineP2.X - secondLineP1.X
        If System.Math.Abs(m) < 0.0000000001 Then m = 0
        n = (secondLineP2.Y - secondLineP1.Y) / m
        If Double.IsNaN(n) Then
            Throw New ArgumentException("Invalid second line.")
        End If
        If Double.IsInfinity(n) Then
            n2 = True
        Else
            q2 = secondLineP1.Y - secondLineP1.X * n
            n2 = False
        End If

        'calcolo del punto di intersezione
        If Not n1 And Not n2 Then
            With intersectionPoint
                .X = (q2 - q) / (p - n)
                .Y = p * .X + q
            End With
        ElseIf n1 And Not n2 Then
            With intersectionPoint
                .X = firstLineP1.X
                .Y = n * firstLineP1.X + q2
            End With
        ElseIf Not n1 And n2 Then
            With intersectionPoint
                .X = secondLineP1.X
                .Y = p * secondLineP1.X + q
            End With
        ElseIf n1 And n2 Then
            retVal = True
        End If

        With intersectionPoint
            retVal = (retVal OrElse Double.IsInfinity(.X) OrElse Double.IsNaN(.X) OrElse Double.IsInfinity(.Y) OrElse Double.IsNaN(.Y))
        End With

        Return Not retVal
    End Function

    Public Shared Function SegmentIntersection(ByVal firstLineP1 As Point2D, _
                                               ByVal firstLineP2 As Point2D, _
                                               ByVal secondLineP1 As Point2D, _
                                               ByVal secondLineP2 As Point2D, _
                                               ByRef intersectionPoint As Point2D) As Boolean
        Dim a As Point2D
        Dim t As Trans2D
        Dim retVal As Boolean

        ' intersectionPoint keeps the line intersection even when False is returned below.
        If Not LineIntersection(firstLineP1, firstLineP2, secondLineP1, secondLineP2, intersectionPoint) Then Return False

        'Verifico se il punto e' interno al segmento.
        t = New Trans2D(firstLineP1, firstLineP2)
        a = t.PointLocal(intersectionPoint)
        ' retVal is never assigned, so these returns give False. A point counts as on the segment
        ' when its local X lies between 0 and the local X of the segment end.
        If ((a.X < 0) OrElse (a.X > t.PointLocal(firstLineP2).X)) Then Return retVal

        'Verifico se il punto e' interno al secondo segmento.
        t = New Trans2D(secondLineP1, secondLineP2)
        a = t.PointLocal(intersectionPoint)
        If (a.X < 0) OrElse (a.X > t.PointLocal(secondLineP2).X) Then Return retVal

        'Restituisco TRUE
        Return True
    End Function

    ''' <summary>
    ''' P1 + ((P − P1) · u) u, where u is the unit direction. Example: line (0,0)-(2,0) and point
    ''' (1,3) give (1,0).
    ''' </summary>
    Public Shared Function PointProjectionOnLine(ByVal lineP1 As Point2D, ByVal lineP2 As Point2D, ByVal pointToProject As Point2D) As Point2D
        Dim dir As Point2D = Geom.PointDifference(lineP2, lineP1).Direction
        Return Geom.PointAddition(lineP1, Geom.PointRealProduct(Geom.ScalarProduct(Geom.PointDifference(pointToProject, lineP1), dir), dir))
    End Function

    Public Shared Function PointProjectionOnLine(ByVal lineP1 As Point3D, ByVal lineP2 As Point3D, ByVal pointToProject As Point3D) As Point3D
        Dim dir As Point3D = Geom.PointDifference(lineP2, lineP1).Direction
        Return Geom.PointAddition(lineP1, Geom.PointRealProduct(Geom.ScalarProduct(Geom.PointDifference(pointToProject, lineP1), dir), dir))
    End Function

    Public Shared Function PointProjectionOnPlane(ByVal planeP1 As Point3D, ByVal planeP2 As Point3D, ByVal planeP3 As Point3D, ByVal pointToProject As Point3D) As Point3D
        Dim t As Trans3D = New Trans3D(planeP1, planeP2, planeP3, planeP1)
        Dim p As Point3D = t.PointLocal(pointToProject)
        p.Z = 0
        t.ToGlobal(p)
        Return p
    End Function

    ''' <summary>
    ''' Restituisce la longitude associata al punto nel piano xy, così da esprimere le coordinate polari nel piano del punto.
    ''' </summary>
    ''' <param name="p">Il punto nello spazio.</param>
    ''' <returns>La lunghezza associata al punto nel piano xy.</returns>
    Public Overloads Shared Function Longitude(ByVal p As Point2D) As Double
        Return Longitude(p.X, p.Y)
    End Function

    ''' <summary>
    ''' Returns the polar angle in [0, 2π). Atan only covers (-π/2, π/2), so quadrants are corrected
    ''' below. Examples: (-1, 1) → -π/4 + π = 3π/4; (1, -1) → 7π/4.
    ''' </summary>
    Public Overloads Shared Function Longitude(ByVal x As Double, ByVal y As Double) As Double
        Dim ratio As Double = y / x
        Dim result As Double

        ' ratio is infinite or NaN when x is zero (or too small). With x = 0 the angle is π/2 or
        ' 3π/2, and the origin throws.
        If (Double.IsInfinity(ratio) Or Double.IsNaN(ratio)) Then
            If ((x > 0 And y > 0) Or (x < 0 And y < 0) Or (x = 0 And y > 0)) Then
                result = (0.5 * System.Math.PI)
            ElseIf ((x > 0 And y < 0) Or (x < 0 And y > 0) Or (x = 0 And y < 0)) Then
                result = (1.5 * System.Math.PI)
            Else
                Throw New ArgumentException("Invalid point.")
            End If
        Else
            If (y = 0) Then
                If (x > 0) Then
                    result = 0
                Else
                    result = System.Math.PI
                End If
            Else
                result = System.Math.Atan(ratio)

                If (x < 0 And y > 0) Then
                    result += System.Math.PI
                ElseIf (x < 0 And y < 0) Then
                    result += System.Math.PI
                ElseIf (x > 0 And y < 0) Then
                    result += (2.0 * System.Math.PI)
                End If
            End If
        End If

        Return Geom.GetNormalizedAngle(result)
    End Function

    ''' <summary>
    ''' Restituisce il versore normale al piano individuato da tre punti nello spazio.
    ''' </summary>
    ''' <param name="PlanePoint1">Il primo punto che definisce il piano.</param>
    ''' <param name="PlanePoint2">Il secondo punto che definisce il piano.</param>
    ''' <param name="PlanePoint3">Il terzo punto che definisce il piano.</param>
    ''' <returns>La normale al piano individuato dai punti passati come parametro.</returns>
    Public Overloads Shared Function PointNormal(ByVal PlanePoint1 As Point3D, ByVal PlanePoint2 As Point3D, ByVal PlanePoint3 As Point3D, Optional ByVal rightHandRule As Boolean = True) As Point3D
        ' (P2 − P1) × (P3 − P1), as a unit vector. rightHandRule = False flips its sign.
        If rightHandRule Then
            Return Geom.PointProduct(Geom.PointDifference(PlanePoint2, PlanePoint1), Geom.PointDifference(PlanePoint3, PlanePoint1)).Direction
        Else
            Return Geom.PointProduct(Geom.PointDifference(PlanePoint3, PlanePoint1), Geom.PointDifference(PlanePoint2, PlanePoint1)).Direction
        End If
    End Function

    ''' <summary>
    ''' Restituisce il versore normale ad una retta.
    ''' </summary>
    ''' <param name="linePoint1">Il riferimento del primo punto passato alla retta. (ESTREMO ISTANZA)</param>
    ''' <param name="linePoint2">Il riferimento del secondo punto passato alla retta. (ESTREMO FINE)</param>
    ''' <param name="pointNormalOnLeftOfLine">Determina se il versore abbia verso destrorso o sinistrorso rispetto al verso assunto dagli estremi passati.</param>
    ''' <returns>Il versore perpendicolare alla retta.</returns>
    ''' <remarks>Equivale a scegliere un altro punto perpendicolare al verso della retta alle stesse coordinate di questi estremi da introdurrre sulla normale alla retta e poi calcolare la sottrazione tra questo punto e quello nuovo introdotto.</remarks>
    Public Overloads Shared Function PointNormal(ByVal linePoint1 As Point2D, ByVal linePoint2 As Point2D, Optional ByVal pointNormalOnLeftOfLine As Boolean = True) As Point2D
        ' Rotating the unit direction by +90° gives the left normal. Example: direction (1,0)
        ' gives (0,1) on the left and (0,-1) on the right.
        Dim p As Point2D = Geom.PointDifference(linePoint2, linePoint1).Direction
        If pointNormalOnLeftOfLine Then
            Return New Point2D(-p.Y, p.X)
        Else
            Return New Point2D(p.Y, -p.X)
        End If
    End Function

    ''' <summary>
    ''' dir is not normalized here, so the result has the same length as dir.
    ''' </summary>
    Public Overloads Shared Function PointNormal(ByVal dir As Point2D, Optional ByVal pointNormalOnLeftOfLine As Boolean = True) As Point2D
        If pointNormalOnLeftOfLine Then
            Return New Point2D(-dir.Y, dir.X)
        Else
            Return New Point2D(dir.Y, -dir.X)
        End If
    End Function

    Public Shared Function PlanesIntersection(ByVal firstPlaneP1 As Point3D, ByVal firstPlaneP2 As Point3D, ByVal firstPlaneP3 As Point3D, _
                                              ByVal secondPlaneP1 As Point3D, ByVal secondPlaneP2 As Point3D, ByVal secondPlaneP3 As Point3D, _
                                              ByRef intersectionLineP1 As Point3D, ByRef intersectionLineP2 As Point3D) As Boolean
        Dim i As Integer
        Dim a As Integer
        Dim maxScalprod As Double
        Dim maxLength As Double
        Dim lunghezza As Double
        Dim scalProd As Double
        Dim dir As Point3D
        Dim normV As Point3D = PointProduct(PointDifference(firstPlaneP2, firstPlaneP1), PointDifference(firstPlaneP3, firstPlaneP1)).Direction
        Dim normF As Point3D = PointProduct(PointDifference(secondPlaneP2, secondPlaneP1), PointDifference(secondPlaneP3, secondPlaneP1)).Direction

        ' Planes count as parallel when the unit normals are within about 0.08° (acos 0.999999),
        ' in either orientation.
        If System.Math.Abs(ScalarProduct(normV, normF)) > 0.999999 Then Return False
        ' The first point is repeated so that p(i + 1) closes the triangle's third edge when i =
        ' 2.
        Dim p() As Point3D = New Point3D(3) {secondPlaneP1, secondPlaneP2, secondPlaneP3, secondPlaneP1}
        ' Chooses the edge of the second triangle most aligned with the first plane's normal
        ' (largest |cos|). That edge's line crosses the first plane at the steepest angle, so the
        ' line–plane solve is best conditioned. i = 0 seeds the maximum.
        For i = 0 To 2
            dir = PointDifference(p(i), p(i + 1))
            lunghezza = dir.Length
            dir.Scale(1 / lunghezza)
            scalProd = System.Math.Abs(ScalarProduct(normV, dir))
            If i = 0 OrElse maxScalprod < scalProd Then
                a = i
                maxScalprod = scalProd
                maxLength = lunghezza
            End If
        Next i

        ' The edge's infinite line is intersected, not the segment, so the point may lie outside
        ' the triangle.
        If Not LinePlaneIntersection(p(a), p(a + 1), firstPlaneP1, firstPlaneP2, firstPlaneP3, intersectionLineP1) Then Return False
        ' normV × normF lies in both planes, but it is not normalized. The second point is
        ' maxLength · sin(angle between planes) away. For perpendicular planes the distance is
        ' exactly maxLength.
        intersectionLineP2 = PointAddition(intersectionLineP1, PointRealProduct(maxLength, PointProduct(normV, normF)))
        Return True
    End Function

    Public Shared Function LinePlaneIntersection(ByVal lineP1 As Point3D, ByVal lineP2 As Point3D, ByVal planeP1 As Point3D, ByVal planeP2 As Point3D, ByVal planeP3 As Point3D, ByRef intersectionPoint As Point3D) As Boolean
        Dim i As Integer
        Dim ddLinePlanesCoef(2, 2) As Double
        Dim ddLinePlanesTermNoti(2) As Double

        intersectionPoint = New Point3D()

        BuildLinePlanes(lineP1, lineP2, ddLinePlanesCoef(0, 0), ddLinePlanesCoef(0, 1), ddLinePlanesCoef(0, 2), ddLinePlanesTermNoti(0), ddLinePlanesCoef(1, 0), ddLinePlanesCoef(1, 1), ddLinePlanesCoef(1, 2), ddLinePlanesTermNoti(1))
        BuildPlane(planeP1, planeP2, planeP3, ddLinePlanesCoef(2, 0), ddLinePlanesCoef(2, 1), ddLinePlanesCoef(2, 2), ddLinePlanesTermNoti(2))

        For i = 0 To 2
            ddLinePlanesTermNoti(i) = -ddLinePlanesTermNoti(i)
        Next i

        ' A zero determinant means the line is parallel to the plane or the inputs are degenerate.
        ' 1/0 then gives Infinity, the products below give Infinity or NaN (0 × Infinity is NaN),
        ' and the check at the end returns False. intersectionPoint still holds those values.
        Dim dTemp As Double = 1.0 / Det3X3(ddLinePlanesCoef(0, 0), ddLinePlanesCoef(0, 1), ddLinePlanesCoef(0, 2), ddLinePlanesCoef(1, 0), ddLinePlanesCoef(1, 1), ddLinePlanesCoef(1, 2), ddLinePlanesCoef(2, 0), ddLinePlanesCoef(2, 1), ddLinePlanesCoef(2, 2))
        intersectionPoint.X = dTemp * Det3X3(ddLinePlanesTermNoti(0), ddLinePlanesCoef(0, 1), ddLinePlanesCoef(0, 2), ddLinePlanesTermNoti(1), ddLinePlanesCoef(1, 1), ddLinePlanesCoef(1, 2), ddLinePlanesTermNoti(2), ddLinePlanesCoef(2, 1), ddLinePlanesCoef(2, 2))
        intersectionPoint.Y = dTemp * Det3X3(ddLinePlanesCoef(0, 0), ddLinePlanesTermNoti(0), ddLinePlanesCoef(0, 2), ddLinePlanesCoef(1, 0), ddLinePlanesTermNoti(1), ddLinePlanesCoef(1, 2), ddLinePlanesCoef(2, 0), ddLinePlanesTermNoti(2), ddLinePlanesCoef(2, 2))
        intersectionPoint.Z = dTemp * Det3X3(ddLinePlanesCoef(0, 0), ddLinePlanesCoef(0, 1), ddLinePlanesTermNoti(0), ddLinePlanesCoef(1, 0), ddLinePlanesCoef(1, 1), ddLinePlanesTermNoti(1), ddLinePlanesCoef(2, 0), ddLinePlanesCoef(2, 1), ddLinePlanesTermNoti(2))

        With intersectionPoint
            Return Not (Double.IsInfinity(.X) OrElse Double.IsNaN(.X) OrElse Double.IsInfinity(.Y) OrElse Double.IsNaN(.Y) OrElse Double.IsInfinity(.Z) OrElse Double.IsNaN(.Z))
        End With
    End Function

    ''' <summary>
    ''' Restituisce la longitude associata al punto nello spazio, così da esprimere le coordinate polari nel piano xy del punto.
    ''' </summary>
    ''' <param name="p">Il punto nello spazio.</param>
    ''' <returns>La lunghezza associata al punto.</returns>
    Public Overloads Shared Function Longitude(ByVal p As Point3D) As Double
        Return Longitude(p.X, p.Y, p.Z)
    End Function

    ''' <summary>
    ''' The point is normalized first, so the origin throws in PointDirection. A direction along ±Z
    ''' has no longitude, and 3π/2 is returned for it.
    ''' </summary>
    Public Overloads Shared Function Longitude(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
        Dim [long] As Double
        Dim isVertcal As Boolean = False
        Dim p As Point3D = Geom.PointDirection(x, y, z)
        ' atan(z / √(1 − z²)) equals asin(z), the latitude. When |z| rounds above 1, the square
        ' root of a negative is NaN.
        Dim cosInclination As Double = System.Math.Atan(p.Z / System.Math.Sqrt(-p.Z * p.Z + 1))

        If Double.IsInfinity(cosInclination) OrElse Double.IsNaN(cosInclination) Then isVertcal = True

        If Not isVertcal Then
            Dim ratio As Double = p.Y / p.X

            If Double.IsInfinity(ratio) OrElse Double.IsNaN(ratio) Then
                If (p.X > 0 AndAlso p.Y > 0) OrElse (p.X < 0 AndAlso p.Y < 0) OrElse (p.X = 0 AndAlso p.Y > 0) Then
                    [long] = Geom.RAD90
                ElseIf (p.X > 0 AndAlso p.Y < 0) OrElse (p.X < 0 AndAlso p.Y > 0) OrElse (p.X = 0 AndAlso p.Y < 0) Then
                    [long] = Geom.RAD270
                ElseIf p.X = 0 AndAlso p.Y = 0 Then
                    isVertcal = True
                End If
            ElseIf p.Y = 0 Then
                If p.X > 0 Then
                    [long] = 0
                Else
                    [long] = Geom.RAD180
                End If
            Else
                [long] = System.Math.Atan(ratio)

                If (p.X < 0 AndAlso p.Y > 0) OrElse (p.X < 0 AndAlso p.Y < 0) Then
                    [long] += Geom.RAD180
                ElseIf p.X > 0 AndAlso p.Y < 0 Then
                    [long] += Geom.RAD360
                End If
            End If
        End If

        If isVertcal Then
            Return (Geom.RAD270)
        Else
            Return Geom.GetNormalizedAngle([long])
        End If
    End Function

    ''' <summary>
    ''' Restituisce la latitudine associata al punto nello spazio, così da esprimere le coordinate polari nel piano xy del punto.
    ''' </summary>
    ''' <param name="p">Il punto nello spazio.</param>
    ''' <returns>La lunghezza associata al punto.</returns>
    Public Overloads Shared Function Latitude(ByVal p As Point3D) As Double
        Return Latitude(p.X, p.Y, p.Z)
    End Function

    Public Overloads Shared Function Latitude(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
        Dim p As Point3D = Geom.PointDirection(x, y, z)
        Dim cosInclination As Double = System.Math.Atan(p.Z / System.Math.Sqrt(-p.Z * p.Z + 1))

        ' Reached only when |p.Z| rounds above 1. The sign of Z picks ±90°.
        If Double.IsInfinity(cosInclination) OrElse Double.IsNaN(cosInclination) Then
            If p.Z < 0 Then Return (-Geom.RAD90)
            Return (Geom.RAD90)
        End If

        Return cosInclination
    End Function

    Public Shared Function PointDirection(ByVal x As Double, ByVal y As Double) As Point2D
        ' A zero vector gives 1/0 = Infinity, then 0 × Infinity = NaN, so the check below throws.
        Dim scale As Double = 1 / Geom.Length(x, y)
        Dim p As New Point2D(scale * x, scale * y)

        If (Double.IsInfinity(p.X) OrElse Double.IsNaN(p.X) OrElse Double.IsInfinity(p.Y) OrElse Double.IsNaN(p.Y)) Then
            Throw New ArgumentException("Invalid point.")
        End If

        Return p
    End Function

    Public Shared Function PointDirection(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Point3D
        ' As in the 2D overload, a zero vector ends in ArgumentException.
        Dim scale As Double = 1 / Geom.Length(x, y, z)
        Dim p As New Point3D(scale * x, scale * y, scale * z)

        If (Double.IsInfinity(p.X) OrElse Double.IsNaN(p.X) OrElse Double.IsInfinity(p.Y) OrElse Double.IsNaN(p.Y) OrElse Double.IsInfinity(p.Z) OrElse Double.IsNaN(p.Z)) Then
            Throw New ArgumentException("Invalid point.")
        End If

        Return p
    End Function

    Public Shared Function Length(ByVal x As Double, ByVal y As Double) As Double
        Return System.Math.Sqrt((x * x) + (y * y))
    End Function

    Public Shared Function Length(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
        Return System.Math.Sqrt((x * x) + (y * y) + (z * z))
    End Function

    Public Shared Function SquareLength(ByVal x As Double, ByVal y As Double) As Double
        Return (x * x) + (y * y)
    End Function

    Public Shared Function SquareLength(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
        Return (x * x) + (y * y) + (z * z)
    End Function

    Public Overloads Shared Function SquareDistance(ByVal a As Point2D, ByVal b As Point2D) As Double
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Return (dx * dx) + (dy * dy)
    End Function

    Public Overloads Shared Function SquareDistance(ByVal aX As Double, ByVal aY As Double, ByVal bX As Double, ByVal bY As Double) As Double
        Dim dx As Double = bX - aX
        Dim dy As Double = bY - aY

        Return (dx * dx) + (dy * dy)
    End Function

    Public Overloads Shared Function SquareDistance(ByVal a As Point3D, ByVal b As Point3D) As Double
        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Dim dz As Double = a.Z - b.Z

        Return (dx * dx) + (dy * dy) + (dz * dz)
    End Function

    Public Overloads Shared Function SquareDistance(ByVal aX As Double, ByVal aY As Double, ByVal aZ As Double, ByVal bX As Double, ByVal bY As Double, ByVal bZ As Double) As Double
        Dim dx As Double = aX - bX
        Dim dy As Double = aY - bY
        Dim dz As Double = aZ - bZ
        Return (dx * dx) + (dy * dy) + (dz * dz)
    End Function

    Public Overloads Shared Function Distance(ByVal a As Point2D, ByVal b As Point2D) As Double
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y

        Return System.Math.Sqrt((dx * dx) + (dy * dy))
    End Function

    Public Overloads Shared Function Distance(ByVal xa As Double, ByVal ya As Double, ByVal xb As Double, ByVal yb As Double) As Double
        Dim dx As Double = xb - xa
        Dim dy As Double = yb - ya

        Return System.Math.Sqrt((dx * dx) + (dy * dy))
    End Function

    Public Overloads Shared Function Distance(ByVal a As Point3D, ByVal b As Point3D) As Double
        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Dim dz As Double = a.Z - b.Z

        Return System.Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz))
    End Function

    Public Overloads Shared Function Distance(ByVal xa As Double, ByVal ya As Double, ByVal za As Double, ByVal xb As Double, ByVal yb As Double, ByVal zb As Double) As Double
        Dim dx As Double = xb - xa
        Dim dy As Double = yb - ya
        Dim dz As Double = zb - za

        Return System.Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz))
    End Function

    Public Overloads Shared Function DistancePointFromLine(ByVal point As Point2D, ByVal lineP1 As Point2D, ByVal lineP2 As Point2D) As Double
        Return Distance(point, PointProjectionOnLine(lineP1, lineP2, point))
    End Function

    Public Overloads Shared Function DistancePointFromLine(ByVal point As Point3D, ByVal lineP1 As Point3D, ByVal lineP2 As Point3D) As Double
        Return Distance(point, PointProjectionOnLine(lineP1, lineP2, point))
    End Function

    ''' <summary>
    ''' Uses the implicit line m·x + n·y + p = 0 with m = dy and n = -dx. Example: line (0,0)-(4,0)
    ''' and point (1,3) give |−12| / 4 = 3.
    ''' </summary>
    Public Overloads Shared Function DistancePointFromLine(ByVal Xp As Double, ByVal yp As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim m As Double
        Dim p As Double
        Dim n As Double
        Dim r As Double

        m = y2 - y1
        n = -(x2 - x1)
        p = -y1 * n - m * x1
        r = System.Math.Sqrt(m * m + n * n)

        ' If the two line points nearly coincide, this returns the distance to the first point.
        If r < 0.00000001 Then
            DistancePointFromLine = Geom.Distance(Xp, yp, x1, y1)
        Else
            DistancePointFromLine = System.Math.Abs((m * Xp + n * yp + p)) / r
        End If
    End Function

    Public Overloads Shared Function SquareDistancePointFromLine(ByVal point As Point2D, ByVal lineP1 As Point2D, ByVal lineP2 As Point2D) As Double
        Return SquareDistance(point, PointProjectionOnLine(lineP1, lineP2, point))
    End Function

    Public Overloads Shared Function SquareDistancePointFromLine(ByVal point As Point3D, ByVal lineP1 As Point3D, ByVal lineP2 As Point3D) As Double
        Return SquareDistance(point, PointProjectionOnLine(lineP1, lineP2, point))
    End Function

    ''' <summary>
    ''' Prova di inclusione fra intervalli in uno spazio bidimensionale.
    ''' </summary>
    ''' <param name="a1x">Massima ascissa del riquadro A</param>
    ''' <param name="a1y">Massima ordinata del riquadro A</param>
    ''' <param name="a2x">Minima ascissa del riquadro A</param>
    ''' <param name="a2y">Minima ordinata del riquadro A</param>
    ''' <param name="b1x">Massima ascissa del riquadro B</param>
    ''' <param name="b1y">Massima ordinata del riquadro B</param>
    ''' <param name="b2x">Minima ascissa del riquadro B</param>
    ''' <param name="b2y">Minima ordinata del riquadro B</param>
    ''' <returns><btrue/> se i due riquadri si intersecano altrimenti <bfalse/>.</returns>
    Public Shared Function ProxyTest(ByVal a1x As Double, ByVal a1y As Double, ByVal a2x As Double, ByVal a2y As Double, ByVal b1x As Double, ByVal b1y As Double, ByVal b2x As Double, ByVal b2y As Double) As Boolean
        ' Returns True only when the intervals overlap on every axis.
        If (Not Math.IntersectionBetweenIntervals(a1x, a2x, b1x, b2x)) OrElse Not Math.IntersectionBetweenIntervals(a1y, a2y, b1y, b2y) Then Return False
        Return True
    End Function

    Public Shared Function ProxyTest(ByVal a1 As Point2D, ByVal a2 As Point2D, ByVal b1 As Point2D, ByVal b2 As Point2D) As Boolean
        Return ProxyTest(a1.X, a1.Y, a2.X, a2.Y, b1.X, b1.Y, b2.X, b2.Y)
    End Function

    Public Shared Function ProxyTest(ByVal a As BoundingBox2D, ByVal b As BoundingBox2D) As Boolean
        Return ProxyTest(a.Min.X, a.Min.Y, a.Max.X, a.Max.Y, b.Min.X, b.Min.Y, b.Max.X, b.Max.Y)
    End Function

    Public Shared Function ProxyTest(ByVal a1x As Double, ByVal a1y As Double, ByVal a1z As Double, ByVal a2x As Double, ByVal a2y As Double, ByVal a2z As Double, ByVal b1x As Double, ByVal b1y As Double, ByVal b1z As Double, ByVal b2x As Double, ByVal b2y As Double, ByVal b2z As Double) As Boolean
        If (Not Math.IntersectionBetweenIntervals(a1x, a2x, b1x, b2x)) OrElse (Not Math.IntersectionBetweenIntervals(a1y, a2y, b1y, b2y)) OrElse (Not Math.IntersectionBetweenIntervals(a1z, a2z, b1z, b2z)) Then Return False
        Return True
    End Function

    Public Shared Function ProxyTest(ByVal a1 As Point3D, ByVal a2 As Point3D, ByVal b1 As Point3D, ByVal b2 As Point3D) As Boolean
        Return ProxyTest(a1.X, a1.Y, a1.Z, a2.X, a2.Y, a2.Z, b1.X, b1.Y, b1.Z, b2.X, b2.Y, b2.Z)
    End Function

    Public Shared Function ProxyTest(ByVal a As BoundingBox3D, ByVal b As BoundingBox3D) As Boolean
        Return ProxyTest(a.Min.X, a.Min.Y, a.Min.Z, a.Max.X, a.Max.Y, a.Max.Z, b.Min.X, b.Min.Y, b.Min.Z, b.Max.X, b.Max.Y, b.Max.Z)
    End Function

    ''' <summary>
    ''' The vertical case builds the up offset (-sin r, cos r, 0), so rotation 0 points to +Y. It is
    ''' added for a beam going up and subtracted for one going down. That offset has unit length
    ''' whatever the beam length. isVertical and dir are outputs; dir is the unit vector from the
    ''' start point to the end point.
    ''' </summary>
    Public Shared Function PointBeamUp(ByVal beamIniPoint As Point3D, ByVal beamEndPoint As Point3D, ByVal rotation As Double, Optional ByVal ortho As Point3D = Nothing, Optional ByRef isVertical As Boolean = False, Optional ByRef dir As Point3D = Nothing) As Point3D
        Dim tempBeam As Point3D = PointDifference(beamIniPoint, beamEndPoint)
        Dim tempBeamUp As Point3D
        Dim p As Point3D

        dir = tempBeam.Direction
        dir.Scale(-1)
        isVertical = Geom.IsVerticalAAA(dir)

        If isVertical Then
            tempBeam = New Point3D(-System.Math.Sin(rotation), System.Math.Cos(rotation), 0)

            If (beamIniPoint.Z < beamEndPoint.Z) Then
                Return PointAddition(beamIniPoint, tempBeam)
            Else
                Return PointDifference(beamIniPoint, tempBeam)
            End If
        End If

        tempBeamUp = PointAddition(beamIniPoint, tempBeam)

        ' ortho replaces global Z as the reference direction. It is scaled by the beam length as
        ' given.
        If ortho Is Nothing Then
            p = PointAddition(beamIniPoint, New Point3D(0, 0, tempBeam.Length))
        Else
            p = PointAddition(beamIniPoint, PointRealProduct(tempBeam.Length, ortho))
        End If

        Dim tempTrans As New Trans3D(beamIniPoint, PointAddition(beamIniPoint, PointProduct(PointDifference(p, beamIniPoint), PointDifference(tempBeamUp, beamIniPoint))), beamIniPoint, tempBeamUp)
        Return tempTrans.PointGlobal(New Point3D(-System.Math.Sin(rotation), System.Math.Cos(rotation), 0))
    End Function

    ''' <summary>
    ''' Inverse of PointBeamUp. An up offset (-sin r, cos r) has longitude r + 90°, so subtracting
    ''' 90° returns r. Note that dirBeam here points from the end point to the start point.
    ''' </summary>
    Public Shared Function BeamRotation(ByVal beamIniPoint As Point3D, ByVal beamEndPoint As Point3D, ByVal beamUpPoint As Point3D, Optional ByVal ortho As Point3D = Nothing, Optional ByRef isVertical As Boolean = False) As Double
        Dim dirBeam As Point3D
        Dim finalBeamUpPoint3D As Point3D
        Dim finalBeamUpPoint2D As Point2D
        Dim origin As Point3D
        Dim tempDir As Point3D
        Dim tempTrans As Trans3D

        dirBeam = Geom.PointDifference(beamIniPoint, beamEndPoint).Direction
        isVertical = Geom.IsVerticalAAA(dirBeam)

        ' The offset is negated for a downward beam, mirroring PointBeamUp. An up point directly
        ' above or below the start point gives a zero 2D vector, and Longitude throws.
        If isVertical Then
            If beamIniPoint.Z < beamEndPoint.Z Then
                finalBeamUpPoint2D = New Point2D(beamUpPoint.X - beamIniPoint.X, beamUpPoint.Y - beamIniPoint.Y)
            Else
                finalBeamUpPoint2D = New Point2D(beamIniPoint.X - beamUpPoint.X, beamIniPoint.Y - beamUpPoint.Y)
            End If
        Else
            origin = New Point3D()

            If ortho Is Nothing Then
                ' Z × beam is horizontal and perpendicular to the beam. This is the lateral axis
                ' of the local frame.
                tempDir = PointProduct(New Point3D(0, 0, 1), dirBeam)
            Else
                tempDir = PointProduct(ortho, dirBeam)
            End If

            tempTrans = New Trans3D(origin, tempDir, origin, dirBeam)
            finalBeamUpPoint3D = tempTrans.PointLocal(Geom.PointDifference(beamUpPoint, beamIniPoint))
            finalBeamUpPoint2D = New Point2D(finalBeamUpPoint3D)
        End If
        Return Geom.GetNormalizedAngle(Geom.Longitude(finalBeamUpPoint2D) - Geom.RAD90)
    End Function

    ''' <summary>
    ''' Restituisce l'area di un triangolo formato da tre punti nello spazio.
    ''' </summary>
    ''' <param name="p1">Il primo punto del triangolo.</param>
    ''' <param name="p2">Il secondo punto del triangolo.</param>
    ''' <param name="p3">Il terzo punto del triangolo.</param>
    ''' <returns>L'area del triangolo.</returns>
    Public Shared Function TriangleArea(ByVal p1 As Point3D, ByVal p2 As Point3D, ByVal p3 As Point3D) As Double
        ' Half the magnitude of the cross product. Example: (0,0,0), (2,0,0), (0,3,0) gives 3.
        Return (0.5 * Geom.PointProduct(Geom.PointDifference(p2, p1), Geom.PointDifference(p3, p1)).Length)
    End Function

    ''' <summary>
    ''' The second line passes through P along (−(y2 − y1), x2 − x1), which is perpendicular to the
    ''' segment. xint and yint are written whenever the lines meet, even when the foot lies outside.
    ''' If they do not meet, the function ends without a Return and gives False.
    ''' </summary>
    Public Shared Function IsPiedeDiPerpendicolareInterno(ByRef xint As Double, ByRef yint As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal Xp As Double, ByVal yp As Double) As Boolean
        Dim intP1 As Point2D = Nothing
        Dim dirP1 As Point2D
        Dim intP2 As Point2D
        Dim dirP2 As Point2D
        Dim bintX As Double
        Dim bintY As Double

        bintX = Xp - y2 + y1
        bintY = yp + x2 - x1
        intP1 = New Point2D(x1, y1)
        dirP1 = New Point2D(x2, y2)
        intP2 = New Point2D(Xp, yp)
        dirP2 = New Point2D(bintX, bintY)

        ' intP1 is both the first line point and the output. firstLineP1 keeps the value passed
        ' in, even after the output argument is reset.
        If LineIntersection(intP1, dirP1, intP2, dirP2, intP1) Then
            xint = intP1.X
            yint = intP1.Y

            ' x1..y2 are ByVal, so reordering them does not reach the caller. After this, the test
            ' is against the segment's axis-aligned bounding box.
            If (x1 > x2) Then Datas.Swap(x1, x2)
            If (y1 > y2) Then Datas.Swap(y1, y2)

            If xint >= x1 And xint <= x2 And yint >= y1 And yint <= y2 Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il punto è sulla destra della retta AB.
    ''' <commentary>
    ''' Qui il determinate i cui vettori sono riga della matrice è proporzionale a un coseno: 
    ''' Cos(t) =  AB_x_dist * AB_y_dist - AB_y_dist * AB_x_dist. Se Cos(t) > 0 significa che 
    ''' l'angolo fra essi è &lt; 90 altrimenti è &gt;90
    ''' </commentary>
    ''' </summary>
    ''' <param name="px">L'ascissa del punto di cui testare la rotazione.</param>
    ''' <param name="py">L'ordinata del punto di cui testare la rotazione.</param>
    ''' <param name="ax">L'ascissa del punto di partenza della retta.</param>
    ''' <param name="ay">L'ordinata del punto di partenza della retta.</param>
    ''' <param name="bx">L'ascissa del punto di arrivo della retta.</param>
    ''' <param name="by">L'ordinata del punto di arrivo della retta.</param>
    ''' <returns>TRUE se il punto è sulla destra della retta, FALSE altrimenti.</returns>
    Public Shared Function IsPointPRightOfSegmentAB(ByVal px As Double, ByVal py As Double, ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double) As Boolean
        ' coefDet is the cross product (A − P) × (B − P), twice the signed area of triangle A, B,
        ' P. It is positive when P is left of A→B. Zero (P on the line) counts as right, so the
        ' Left functions return False for collinear points. Example: A(0,0), B(1,0), P(0,1) gives
        ' 1, so the result is False.
        Dim AB_x_dist As Double
        Dim AB_y_dist As Double
        Dim AP_x_dist As Double
        Dim AP_y_dist As Double
        Dim cosT As Double
        Dim coefDet As Double

        AB_x_dist = ax - px
        AB_y_dist = ay - py
        AP_x_dist = bx - px
        AP_y_dist = by - py

        'Determinante (calcolo coseno)
        coefDet = AB_x_dist * AP_y_dist - AP_x_dist * AB_y_dist
        cosT = coefDet

        If cosT > 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il punto è sulla sinistra della retta AB.
    ''' <commentary>
    ''' Qui il determinate i cui vettori sono riga della matrice è proporzionale a un coseno: 
    ''' Cos(t) =  AB_x_dist * AB_y_dist - AB_y_dist * AB_x_dist. Se Cos(t) > 0 significa che 
    ''' l'angolo fra essi è &lt; 90 altrimenti è &gt;90
    ''' </commentary>
    ''' </summary>
    ''' <param name="px">L'ascissa del punto di cui testare la rotazione.</param>
    ''' <param name="py">L'ordinata del punto di cui testare la rotazione.</param>
    ''' <param name="ax">L'ascissa del punto di partenza della retta.</param>
    ''' <param name="ay">L'ordinata del punto di partenza della retta.</param>
    ''' <param name="bx">L'ascissa del punto di arrivo della retta.</param>
    ''' <param name="by">L'ordinata del punto di arrivo della retta.</param>
    ''' <returns>TRUE se il punto è sulla sinistra della retta, FALSE altrimenti.</returns>
    Public Shared Function IsPointPLeftOfSegmentAB(ByVal px As Double, ByVal py As Double, ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double) As Boolean
        Return (Not Geom.IsPointPRightOfSegmentAB(px, py, ax, ay, bx, by))
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il punto è sulla sinistra della retta AB.
    ''' <commentary>
    ''' Qui il determinate i cui vettori sono riga della matrice è proporzionale a un coseno: 
    ''' Cos(t) =  AB_x_dist * AB_y_dist - AB_y_dist * AB_x_dist. Se Cos(t) > 0 significa che 
    ''' l'angolo fra essi è &lt; 90 altrimenti è &gt;90
    ''' </commentary>
    ''' </summary>
    ''' <param name="p">Il punto di cui testare la rotazione.</param>
    ''' <param name="a">Il punto di partenza della retta.</param>
    ''' <param name="b">Il punto di arrivo della retta.</param>
    ''' <returns>TRUE se il punto è sulla sinistra della retta, FALSE altrimenti.</returns>
    Public Shared Function IsPointPLeftOfSegmentAB(ByVal p As Point2D, ByVal a As Point2D, ByVal b As Point2D) As Boolean
        Return (Not Geom.IsPointPRightOfSegmentAB(p, a, b))
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il punto è sulla Destra della retta AB.
    ''' <commentary>
    ''' Qui il determinate i cui vettori sono riga della matrice è proporzionale a un coseno: 
    ''' Cos(t) =  AB_x_dist * AB_y_dist - AB_y_dist * AB_x_dist. Se Cos(t) > 0 significa che 
    ''' l'angolo fra essi è &lt; 90 altrimenti è &gt;90
    ''' </commentary>
    ''' </summary>
    ''' <param name="p">Il punto di cui testare la rotazione.</param>
    ''' <param name="a">Il punto di partenza della retta.</param>
    ''' <param name="b">Il punto di arrivo della retta.</param>
    ''' <returns>TRUE se il punto è sulla destra della retta, FALSE altrimenti.</returns>
    Public Shared Function IsPointPRightOfSegmentAB(ByVal p As Point2D, ByVal a As Point2D, ByVal b As Point2D) As Boolean
        ' Same test as the coordinate overload: collinear points count as right.
        Dim AB_x_dist As Double
        Dim AB_y_dist As Double
        Dim AP_x_dist As Double
        Dim AP_y_dist As Double
        Dim cosT As Double
        Dim coefDet As Double

        AB_x_dist = a.X - p.X
        AB_y_dist = a.Y - p.Y
        AP_x_dist = b.X - p.X
        AP_y_dist = b.Y - p.Y

        'Determinante (calcolo coseno)
        coefDet = AB_x_dist * AP_y_dist - AP_x_dist * AB_y_dist
        cosT = coefDet

        If cosT > 0 Then Return False
        Return True
    End Function

    Public Shared Sub InerziePrincipali(ByVal area As Double, ByVal Jxo As Double, ByVal Jyo As Double, ByVal Jxoyo As Double, ByRef Jcsi As Double, ByRef Jeta As Double, ByRef alfa As Double)
        'precondizione : area > 0
        Dim aQuadro As Double
        Dim mediaJ As Double
        Dim meta As Double
        Dim Jxr As Double 'Jx ruotata
        Dim Jyr As Double 'Jy ruotata
        Dim Jxyr As Double 'Jxy ruotata

        ' Every tolerance below is relative to area², which has the same units as the moments, so
        ' the tests do not depend on scale. area must be nonzero.
        aQuadro = area ^ 2
        mediaJ = (Jxo + Jyo) * 0.5
        meta = (System.Math.Sqrt((Jxo - Jyo) ^ 2 + 4 * Jxoyo * Jxoyo)) * 0.5
        Jcsi = mediaJ + meta
        Jeta = mediaJ - meta

        ' For equal moments, a zero product of inertia makes every axis principal, so alfa is 0.
        ' Otherwise the axes are at 45° and the moments are Jxo ± |Jxoyo|.
        If (System.Math.Abs(Jyo - Jxo) / aQuadro <= 0.0001) Then

            If (System.Math.Abs(Jxoyo) / aQuadro < 0.0001) Then
                alfa = 0
            Else

                If (Jxoyo > 0) Then
                    Jcsi = Jxo + Jxoyo
                    Jeta = Jxo - Jxoyo
                Else
                    Jcsi = Jxo - Jxoyo
                    Jeta = Jxo + Jxoyo
                End If

                alfa = RAD45
            End If
        Else

            If (System.Math.Abs(Jxoyo) / aQuadro < 0.0001) Then 'mi pare ammeno corretto confrontare con zero
                Jcsi = Jxo
                Jeta = Jyo
                alfa = 0
            Else
                ' tan 2α = -2·Jxy / (Jx − Jy). The result lies in (-45°, 45°).
                alfa = System.Math.Atan((-2 * Jxoyo) / (Jxo - Jyo)) * 0.5
            End If
        End If

        ' Atan yields one of two perpendicular axes. After rotating by it, if the rotated Jx is
        ' the smaller one, 90° is added so alfa points to the axis of Jcsi, the larger moment.
        ' Example: Jx = 10, Jy = 4, Jxy = 4 gives Jcsi = 12, Jeta = 2, and alfa = atan(-8/6)/2 ≈
        ' -26.57°. The rotated Jx is 12, so alfa is kept.
        If (alfa <> 0) Then
            RuotaInerzie(Jxo, Jyo, Jxoyo, alfa, Jxr, Jyr, Jxyr)
            If ((System.Math.Abs(Jxr - Jyr) / aQuadro) > 0.0001) Then

                If (Jxr < Jyr) Then alfa = alfa + RAD90
            End If
        End If
    End Sub

    ''' <summary>
    ''' At alfa = 0 the inputs come back unchanged. The invariant Jx + Jy is kept for any angle.
    ''' </summary>
    Public Shared Sub RuotaInerzie(ByVal Jx As Double, ByVal Jy As Double, ByVal Jxy As Double, ByVal alfa_in_radianti As Double, ByRef Jx_ruotato As Double, ByRef Jy_ruotato As Double, ByRef Jxy_ruotato As Double)

        Jx_ruotato = (Jx + Jy) * 0.5 + (Jx - Jy) * System.Math.Cos(2 * alfa_in_radianti) * 0.5 - Jxy * System.Math.Sin(2 * alfa_in_radianti)
        Jy_ruotato = (Jx + Jy) * 0.5 - (Jx - Jy) * System.Math.Cos(2 * alfa_in_radianti) * 0.5 + Jxy * System.Math.Sin(2 * alfa_in_radianti)
        Jxy_ruotato = (Jx - Jy) * System.Math.Sin(2 * alfa_in_radianti) * 0.5 + Jxy * System.Math.Cos(2 * alfa_in_radianti)
    End Sub

    Public Shared Function Angle_0_90(ByVal point As Point2D) As Double
        Return Angle_0_90(point.X, point.Y)
    End Function

    ''' <summary>
    ''' Returns atan(|y| / |x|) in [0, π/2], the angle folded into the first quadrant.
    ''' </summary>
    Public Shared Function Angle_0_90(ByVal x As Double, ByVal y As Double) As Double
        Dim tg As Double = System.Math.Abs(y)
        Dim o As Double = System.Math.Abs(x)

        If tg < 0.0000001 And o < 0.0000001 Then Return (0)  'distanza sì e no 100 nanometri
        If o < 0.0000001 Then Return (Geom.RAD90)  'distanza sì e no 100 nanometri
        If tg = 0 Then Return 0

        Return System.Math.Atan(tg / o)
    End Function

    ''' <summary>
    ''' l'angolo viene restituito in radianti in quanto ciò che incide è solo la variazione dell' angolo e non un fattore moltiplicativo
    ''' </summary>
    Public Shared Function Angle_0_360(ByVal point As Point2D) As Double
        Return Angle_0_360(point.X, point.Y)
    End Function

    ''' <summary>
    ''' |x| ≤ 1e-6 counts as on the Y axis. Only y &gt; 1e-6 gives π/2; everything else, including
    ''' the origin, gives 3π/2. This threshold is ten times larger than the one in Angle_0_90.
    ''' Example: (-1, -1) → 5π/4.
    ''' </summary>
    Public Shared Function Angle_0_360(ByVal x As Double, ByVal y As Double) As Double
        Dim t As Double

        t = 0.000001
        If x > t Then
            If y >= 0 Then
                Return Angle_0_90(x, y)
            Else
                Return (Geom.RAD360 - Angle_0_90(x, -y))
            End If
        ElseIf x < -t Then
            If (y > 0) Then
                Return (Geom.RAD180 - Angle_0_90(-x, y))
            Else
                Return (Geom.RAD180 + Angle_0_90(-x, -y))
            End If
        Else
            If (y > t) Then Return (Geom.RAD90)
            Return (Geom.RAD270)
        End If
    End Function

    ''' <summary>
    ''' Restituisce TRUE se i punti sono complanari.
    ''' </summary>
    ''' <param name="planePoint1">Il punto sul piano per cui verificare la complanarita'.</param>
    ''' <param name="planePoint2">Il punto sul piano per cui verificare la complanarita'.</param>
    ''' <param name="planePoint3">Il punto sul piano per cui verificare la complanarita'.</param>
    ''' <param name="pointToTest">Il punto di cui testare la complanarita'.</param>
    ''' <returns>TRUE se i punti sono complanari.</returns>
    Public Shared Function ComplanarityTest(ByVal planePoint1 As Point3D, ByVal planePoint2 As Point3D, ByVal planePoint3 As Point3D, ByVal pointToTest As Point3D, Optional ByVal tolerance As Double = 0.001) As Boolean
        Try
            Dim n As Point3D = Geom.PointNormal(planePoint1, planePoint2, planePoint3)
            If n.SquareLength > 0 Then
                Dim a As Double = n.X
                Dim b As Double = n.Y
                Dim c As Double = n.Z
                Dim d As Double = -(a * planePoint1.X + b * planePoint1.Y + c * planePoint1.Z)
                Return (System.Math.Abs(a * pointToTest.X + b * pointToTest.Y + c * pointToTest.Z + d) <= tolerance)
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ordina i punti passati in senso antiorario a partire dal punto con ascissa e ordinata più piccola verso quella più grande.
    ''' Il criterio di ordinamento è basato sui punti. Questi punti sono ordinati in senso antiorario come s assumesse che essi siano
    ''' punti proiezioni ortogonali all' angolo destro ideale.
    ''' </summary>
    ''' <remarks>I punti sono ordinati in senso antiorario a partire da quello più a sinistra e in basso. Negli altri quadranti classici del 
    ''' piano di Cartesio il criterio è indentico ma, ai fini di facilitare l' ordinamento, si assume che i punti passati siano
    ''' proiezioni ortogonali su un sistema Cartesiano ortogonale.
    ''' Se il quadrilatero passato non può essere ordinato in senso antiorario positivo, una soluzione esiste 
    ''' invertendo gli ultimi due punti. Una volta definito il primo punto e scelta la prima porzione retta dell' ordinamento, 
    ''' l' unico criterio risolutivo di ambiguità è quello di scegliere la versione del poligono che fa variare 
    ''' l' azimut della retta in senso antiorario, cioè senza incrocio di questi vettori.
    ''' </remarks>
    Public Shared Function ArrangePoints(ByRef a As Point2D, ByRef b As Point2D, ByRef c As Point2D, ByRef d As Point2D) As Boolean
        Dim dirAB As Point3D = New Point3D(Geom.PointDifference(a, b).Direction, 0)
        Dim dirBC As Point3D = New Point3D(Geom.PointDifference(b, c).Direction, 0)
        Dim dirCD As Point3D = New Point3D(Geom.PointDifference(c, d).Direction, 0)

        ' Only the turn test is inside Try. Failures while computing the three directions above
        ' propagate to the caller.
        Try
            'Verifico se l'azimut dei vettori varia in senso antiorario (positivo) o meno.
            If (Geom.PointProduct(dirAB, dirBC).Direction.Z > 0) <> (Geom.PointProduct(dirBC, dirCD).Direction.Z > 0) Then
                'Se il segno di prodotto vettore cambia, allora inverto i punti.
                Dim temp As Point2D = New Point2D(c)
                c = New Point2D(d)
                d = temp
            End If
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The canonical order is increasing X, then increasing Y for X within the tolerance. This
    ''' returns True unless the pair is already in that order. Equal points return True. Example:
    ''' (0,5) → (0.005,1) has the same abscissa and 5 &gt; 1, so True.
    ''' </summary>
    Public Shared Function MustReversePoints(ByVal iniX As Double, ByVal iniY As Double, ByVal endX As Double, ByVal endY As Double, Optional ByVal sameAscissaToll As Double = 0.01) As Boolean
        If iniX < endX - sameAscissaToll Then Return False

        If (System.Math.Abs(iniX - endX) < sameAscissaToll) Then
            If iniY < endY Then Return False
            Return True
        End If

        Return True
    End Function

    Public Shared Function MustReversePoints(ByVal iniP As Point2D, ByVal endP As Point2D, Optional ByVal sameAscissaToll As Double = 0.01) As Boolean
        Return MustReversePoints(iniP.X, iniP.Y, endP.X, endP.Y, sameAscissaToll)
    End Function

    ''' <summary>
    ''' Returns the index of the point with the smallest projection on dir, or -1 for an empty
    ''' array. A point replaces the current minimum only if it lies strictly behind it along dir.
    ''' Example: dir (1,0) with X values 3, 1, 2 gives 1.
    ''' </summary>
    Public Shared Function GetMinPoint(ByVal onLinePoints() As Point2D, ByVal dir As Point2D) As Integer
        Dim i As Integer
        Dim p As Point2D
        Dim minPointPosition As Integer = 0

        If onLinePoints.Length = 0 Then Return -1

        For i = 1 To onLinePoints.Length - 1
            p = (onLinePoints(i) - onLinePoints(minPointPosition)).Direction

            If Geom.ScalarProduct(p, dir) < 0 Then minPointPosition = i
        Next

        Return minPointPosition
    End Function

End Class
