' Models a planar polygon as a list of Point2D vertices inherited from Point2Ds, together with a
' closed flag. On that list it provides section properties (area, centroid, moments of inertia),
' point containment and proximity tests, orientation and convexity checks, affine transforms,
' offsetting and cutting by lines. Neighbour access wraps around through GetNext and GetPrev, so
' most loops treat the last vertex as joined to the first. Bounding-box extremes are cached
' lazily, and the base-class change hooks clear that cache and raise Change. The shared functions
' build new polygons from existing ones (left/right/split cuts, append, offset, cleanup) and hand
' them back through ByRef arguments or return values.
Imports ObraNor.Math
Imports ObraNor.Datas
Imports ObraNor.ExtensionMethods


''' <summary>
''' Vertices live in the inherited _array with _count of them in use, and the code here indexes
''' _array directly, so only indexes 0 to _count - 1 are valid anywhere in this class.
''' </summary>
Public Class Polygon2D
    Inherits Point2Ds

    ''' <summary>
    ''' Set by ClosePolygon and cleared by Clear. While it is set, AddPoint and both AddPointTest
    ''' variants refuse new vertices, while the inherited Add and InsertAt still add. It also
    ''' decides whether GetLength, NearestPointOnPolygon and FindEdge include the edge from the last
    ''' vertex back to the first.
    ''' </summary>
    Private _Is_Close As Boolean
    ''' <summary>
    ''' Unique per instance in the process, taken from the shared counter at construction and used
    ''' by ObjKey; CopySelf leaves it unchanged, so a copy keeps its own number.
    ''' </summary>
    Private _MyHandleNumber As Integer

    ''' <summary>
    ''' Shared by all instances and incremented by each constructor; the value after the increment
    ''' becomes the new instance's handle, so the first polygon created gets 1.
    ''' </summary>
    Shared Gl_HandleCounter As Integer

    Private Const ID_PUNTO_GIA_USATO As Integer = -3
    Private Const ID_PUNTO_LIBERO As Integer = -1
    Private Const ID_PUNTO_SULL_ASSE As Integer = -2
    Private Const ID_PUNTO_INTERSEZIONE As Integer = -20

    ''' <summary>
    ''' Raised from SezioneCambiata, that is whenever the base-class hooks report an add, remove or
    ''' change, and after ScaleFactor and Swap.
    ''' </summary>
    Public Event Change()

    ''' <summary>
    ''' Creates an empty, open polygon carrying the next handle number.
    ''' </summary>
    Public Sub New()
        MyBase.New(10)

        Gl_HandleCounter += 1
        _MyHandleNumber = Gl_HandleCounter

        Me.Clear()
    End Sub

    ''' <summary>
    ''' Copies the vertices and the closed state of p into a new instance with its own handle
    ''' number; Clone relies on this constructor.
    ''' </summary>
    Public Sub New(ByVal p As Polygon2D)
        MyBase.New(10)

        Gl_HandleCounter += 1
        _MyHandleNumber = Gl_HandleCounter
        Me.Clear()
        Me.CopySelf(p)
    End Sub

    ''' <summary>
    ''' Appends every point of the collection in order and then marks the result closed, so AddPoint
    ''' on it returns False from then on.
    ''' </summary>
    Public Sub New(ByVal points As Point2Ds)
        Me.New()
        Dim p As Point2D
        For Each p In points
            Me.Add(p)
        Next
        Me.ClosePolygon()

    End Sub

    ''' <summary>
    ''' Cached bounding-box extremes; each one is meaningful only while its matching flag below is
    ''' True.
    ''' </summary>
    Private _xmax As Double
    Private _ymax As Double
    Private _xmin As Double
    Private _ymin As Double


    ''' <summary>
    ''' Cleared by SezioneCambiata, Clear and CopySelf, and set by the matching
    ''' GetXmin/GetXmax/GetYmin/GetYmax after a full scan, so repeated calls return the cached value
    ''' until the next change notification.
    ''' </summary>
    Private _XMaxCalcolata As Boolean
    Private _YMaxCalcolata As Boolean
    Private _XMinCalcolata As Boolean
    Private _YMinCalcolata As Boolean

    ''' <summary>
    ''' Classifies a vertex relative to the test point (x, y): 0 right and above, 1 left and above,
    ''' 2 left and below, 3 right and below, numbered counterclockwise. A vertex with X equal to x
    ''' counts as left and one with Y equal to y counts as below, so every vertex falls in exactly
    ''' one quadrant.
    ''' </summary>
    Private Function quadrant(ByVal vertex As Point2D, ByVal x As Double, ByVal y As Double) As Integer
        Return CInt(IIf(vertex.X > x,
            IIf(vertex.Y > y, 0, 3),
            IIf(vertex.Y > y, 1, 2)))
    End Function


    ''' <summary>
    ''' X coordinate where the line through pt1 and pt2 meets the horizontal y = yy. Example: (0,0)
    ''' to (2,2) at yy = 1 gives 2 - 1 * (-2 / -2) = 1. The two Y values must differ; adjust_delta
    ''' calls it only for diagonal quadrant jumps, where one end is above yy and the other is not,
    ''' which guarantees that.
    ''' </summary>
    Private Function x_intercept(ByVal pt1 As Point2D, ByVal pt2 As Point2D, ByVal yy As Double) As Double
        Return pt2.X - (pt2.Y - yy) * ((pt1.X - pt2.X) / (pt1.Y - pt2.Y))
    End Function

    ''' <summary>
    ''' Turns the raw quadrant difference of one edge into a signed count of quarter turns for the
    ''' winding sum in PointInPolyGGIV. A difference of ±3 is really a single step across the 3/0
    ''' boundary (3 to 0 gives -3, which becomes +1). A difference of ±2 skips a quadrant
    ''' diagonally, and its direction depends on which side of the point the edge crosses the
    ''' horizontal line. Differences of ±1 and 0 pass through unchanged.
    ''' </summary>
    Private Sub adjust_delta(ByRef Delta As Integer, ByVal vertex As Point2D, ByVal next_vertex As Point2D, ByVal xx As Double, ByVal yy As Double)
        Select Case Delta
            Case 3
                Delta = -1
            Case -3
                Delta = 1
            Case -2, 2
                ' neither side in s,t then adjust delta according to x-intercept
                ' location relative to the point
                If (x_intercept(vertex, next_vertex, yy) > xx) Then
                    ' Example: from quadrant 0 (upper right) to quadrant 2 (lower left) the raw
                    ' delta is +2. If the edge meets y = yy right of the point, it swept through
                    ' quadrant 3, which is clockwise, so the delta becomes -2.
                    Delta = -Delta
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Single invalidation point: forgets all four cached extremes so the next GetX/Y min/max call
    ''' rescans the vertices, then notifies listeners through Change.
    ''' </summary>
    Private Sub SezioneCambiata()
        _XMaxCalcolata = False
        _YMaxCalcolata = False
        _XMinCalcolata = False
        _YMinCalcolata = False

        RaiseEvent Change()
    End Sub
    ''' <summary>
    ''' Returns a Polygon2D typed as the base collection, with the same vertices and closed state
    ''' but a new handle number.
    ''' </summary>
    Public Overrides Function Clone() As Point2Ds
        Return New Polygon2D(Me)
    End Function

    ''' <summary>
    ''' Resets the closed flag, the cached extremes and their flags, then empties the vertex list
    ''' through the base class; afterwards the polygon accepts AddPoint again.
    ''' </summary>
    Public Overrides Function Clear() As Boolean
        _Is_Close = False

        _xmax = 0
        _ymax = 0
        _xmin = 0
        _ymin = 0

        _XMaxCalcolata = False
        _YMaxCalcolata = False
        _XMinCalcolata = False
        _YMinCalcolata = False

        MyBase.Clear()
    End Function
    ''' <summary>
    ''' Key made of a fixed prefix followed by the handle number, so handle 12 gives 2DPOLYGON12.
    ''' </summary>
    Public Function ObjKey() As String
        Return "2DPOLYGON" & _MyHandleNumber.ToString.Trim
    End Function
    ''' <summary>
    ''' Appends a vertex unless the polygon has been closed; the result is True only when the base
    ''' Add returns an index of 0 or more.
    ''' </summary>
    Public Function AddPoint(ByVal x As Double, ByVal y As Double) As Boolean
        If _Is_Close Then
            Return False
        Else
            Return (Me.Add(x, y) > -1)
        End If
    End Function
    ''' <summary>
    ''' Like AddPoint, but drops the vertex when it lies within toll of the current last vertex,
    ''' which keeps consecutive duplicates out; the first vertex is always accepted. It returns
    ''' False both when the polygon is closed and when the point is dropped. Example: with last
    ''' vertex (0,0) and toll 0.1, the point (0.05,0) is dropped.
    ''' </summary>
    Public Function AddPointTest(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim rit As Boolean = False

        If _Is_Close Then
        Else
            'Il vertice non deve essere uguale al precedente.
            If _count > 0 Then
                If Geom.Distance(New Point2D(x, y), _array(_count - 1)) <= toll Then
                    GoTo fine_func
                End If
            End If
            Return (Me.Add(x, y) > -1)
        End If
fine_func:
        Return rit
    End Function
    ''' <summary>
    ''' Same as AddPointTest, but also refuses a point within toll of the first vertex. LeftPolygon
    ''' uses it for the cut point found on the closing edge, which could otherwise repeat the start
    ''' of the ring.
    ''' </summary>
    Public Function AddPointTestFirstLast(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim rit As Boolean = False

        If _Is_Close Then
        Else
            'Il vertice non deve essere uguale sia al precedente che al primo.
            If _count > 0 Then
                If Geom.Distance(New Point2D(x, y), _array(_count - 1)) <= toll Then
                    GoTo fine_func
                ElseIf Geom.Distance(New Point2D(x, y), _array(0)) <= toll Then
                    GoTo fine_func
                End If
            End If
            Return (Me.Add(x, y) > -1)
        End If


fine_func:
        Return rit
    End Function
    ''' <summary>
    ''' Repeatedly deletes one vertex whose turn disagrees with the polygon's overall orientation,
    ''' then restarts the scan until a full pass finds none; the result is True if anything was
    ''' removed. Restarting after each removal is needed because Remove shifts later indexes and
    ''' changes the neighbours of the vertices on both sides of the removed one. Each vertex is
    ''' judged by whether its next neighbour lies right of the segment from its previous neighbour
    ''' to itself, with coordinates read through the default X property and Y.
    ''' </summary>
    Public Function RemoveConcavity() As Boolean
        Dim trovato As Boolean

        Dim pos As Integer
        Dim posNext As Integer
        Dim posPrev As Integer
        Dim rit As Boolean

        ' The two branches differ only in which answer marks a vertex for removal. In clockwise
        ' order a vertex is removed when its next neighbour is not to the right; otherwise it is
        ' removed when its next neighbour is to the right.
        If Me.IsClockWiseOrder Then
            'Il polygono e' orientato orario (in un sistema con y cresente verso l'alto e x verso destra
            Do
                trovato = False
                ' A For bound is evaluated once, but each pass that removes a vertex exits and
                ' starts a new For, so GetLastPoint follows the shrinking count.
                For pos = 0 To Me.GetLastPoint
                    posNext = Me.GetNext(pos)
                    posPrev = Me.GetPrev(pos)
                    If Geom.IsPointPRightOfSegmentAB(Me(posNext), Me.Y(posNext), _
                                                     Me(posPrev), Me.Y(posPrev), _
                                                     Me(pos), Me.Y(pos)) = False Then
                        Me.Remove(pos)
                        trovato = True
                        rit = True
                        Exit For
                    End If
                Next
                If trovato = False Then Exit Do
            Loop
        Else
            'Il Polygon è orientato antiorario
            Do
                trovato = False
                For pos = 0 To Me.GetLastPoint
                    posNext = Me.GetNext(pos)
                    posPrev = Me.GetPrev(pos)
                    If Geom.IsPointPRightOfSegmentAB(Me(posNext), Me.Y(posNext), _
                                                     Me(posPrev), Me.Y(posPrev), _
                                                     Me(pos), Me.Y(pos)) = True Then
                        Me.Remove(pos)
                        trovato = True
                        rit = True

                        Exit For
                    End If
                Next
                If trovato = False Then Exit Do
            Loop
        End If
        Return rit
    End Function

    ''' <summary>
    ''' Only sets the flag and appends no closing vertex; wrap-around to the first vertex is handled
    ''' by GetNext and GetPrev.
    ''' </summary>
    Public Sub ClosePolygon()
        _Is_Close = True
    End Sub

    ''' <summary>
    ''' Index of the following vertex with wrap-around: the last index, and any index beyond it,
    ''' maps to 0, so with 3 vertices GetNext(2) is 0.
    ''' </summary>
    Public Function GetNext(ByVal Pos As Integer) As Integer
        If (Pos < Me._count - 1) Then
            Return Pos + 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Index of the preceding vertex with wrap-around: GetPrev(0) is _count - 1, which is -1 on an
    ''' empty polygon.
    ''' </summary>
    Public Function GetPrev(ByVal Pos As Integer) As Integer
        If (Pos = 0) Then
            Return Me._count - 1
        Else
            Return Pos - 1
        End If
    End Function

    ''' <summary>
    ''' Default property, so p(i) reads or writes the X of vertex i. That is why code throughout
    ''' this class pairs p(i) with p.Y(i) to get a vertex's coordinates.
    ''' </summary>
    Default Public Property X(ByVal pos As Integer) As Double
        Get
            Return Me._array(pos).X
        End Get
        Set(ByVal Value As Double)
            Me._array(pos).X = Value
        End Set
    End Property

    Public Property Y(ByVal pos As Integer) As Double
        Get
            Return Me._array(pos).Y
        End Get
        Set(ByVal Value As Double)
            Me._array(pos).Y = Value
        End Set
    End Property


    Public Function IsClose() As Boolean
        Return Me._Is_Close
    End Function

    ''' <summary>
    ''' Returns -1 for an empty polygon, so For loops up to it then run zero times.
    ''' </summary>
    Public Function GetLastPoint() As Integer
        Return Me._count - 1
    End Function
    Public Function GetFirstPoint() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Overwrites one vertex's coordinates in place. An index below 0, or at or beyond the count,
    ''' is reported through a message box instead of raising, and nothing is changed.
    ''' </summary>
    Public Sub ChangeXY(ByVal Pos As Integer, ByVal Nuova_coord_X As Double, ByVal Nuova_Coord_Y As Double)

        If (Pos < 0) Then
            MsgBox("indice negativo nella class ReaPolygon2D")
        Else
            If (Pos >= Me._count) Then
                MsgBox("indice > del numero di punti nella class ReaPolygon2D")
            Else
                Me._array(Pos).X = Nuova_coord_X
                Me._array(Pos).Y = Nuova_Coord_Y
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rotates every vertex about the origin, clockwise for positive angles in a y-up frame: (1,0)
    ''' rotated by π/2 gives nx = 0 and ny = -1. Angles with magnitude up to 1e-5 leave the
    ''' coordinates untouched. TroncaPolygon computes the rotated height of its cutting line with
    ''' this same formula.
    ''' </summary>
    Public Sub Rotate(ByVal angolo_in_radianti_positivo_orario As Double)
        Dim pos As Integer
        Dim coseno As Double
        Dim seno As Double
        Dim nx As Double
        Dim ny As Double

        If System.Math.Abs(angolo_in_radianti_positivo_orario) > 0.00001 Then
            coseno = System.Math.Cos(angolo_in_radianti_positivo_orario)
            seno = System.Math.Sin(angolo_in_radianti_positivo_orario)

            For pos = 0 To _count - 1
                nx = _array(pos).X * coseno + _array(pos).Y * seno
                ny = -_array(pos).X * seno + _array(pos).Y * coseno
                _array(pos).X = nx
                _array(pos).Y = ny
            Next
        End If
    End Sub

    ''' <summary>
    ''' Scales about the origin independently in x and y; a single negative factor mirrors across an
    ''' axis and so reverses the winding of the vertices.
    ''' </summary>
    Public Sub ScaleFactor(ByVal fattoreX As Double, ByVal fattoreY As Double)

        Dim i As Integer
        For i = 0 To _count - 1
            _array(i).X = fattoreX * _array(i).X
            _array(i).Y = fattoreY * _array(i).Y
        Next

        SezioneCambiata()
    End Sub


    ''' <summary>
    ''' Exchanges the coordinates of vertices i and j, not the Point2D objects themselves, and
    ''' invalidates the cached extremes.
    ''' </summary>
    Public Sub Swap(ByVal i As Integer, ByVal j As Integer)
        Dim tempx As Double
        Dim tempy As Double

        tempx = _array(i).X
        tempy = _array(i).Y

        _array(i).X = _array(j).X
        _array(i).Y = _array(j).Y

        _array(j).X = tempx
        _array(j).Y = tempy

        SezioneCambiata()
    End Sub
    ''' <summary>
    ''' Inserts (new_X, new_Y) before the current vertex at Pos, so [A,B,C] with Pos 1 becomes
    ''' [A,P,B,C]. Pos must be an existing index; otherwise, or when the base Add fails, the
    ''' function ends with its default False. With ControllaSeEsiste the point is also refused when
    ''' it is closer than tolleranza to the vertex at Pos or to its predecessor, the two vertices it
    ''' would sit between.
    ''' </summary>
    Public Function InsertAt(ByVal Pos As Integer, _
                             ByVal new_X As Double, _
                             ByVal new_Y As Double, _
                             Optional ControllaSeEsiste As Boolean = False, _
                             Optional ByVal tolleranza As Double = 1.0#) As Boolean
        Dim i As Integer
        If Pos >= 0 And Pos < _count Then
            If ControllaSeEsiste Then
                If Geom.Distance(new_X, new_Y, _array(Pos).X, _array(Pos).Y) < tolleranza Then Return False
                If Geom.Distance(new_X, new_Y, _array(GetPrev(Pos)).X, _array(GetPrev(Pos)).Y) < tolleranza Then Return False
            End If
            ' The list first grows by one placeholder at the end, then coordinates are shifted up
            ' one slot from the back, so nothing is overwritten before it has been copied; only X
            ' and Y move, and the Point2D objects stay in their slots.
            If Add(0, 0) > -1 Then
                For i = _count - 1 To Pos + 1 Step -1
                    _array(i).X = _array(i - 1).X
                    _array(i).Y = _array(i - 1).Y
                Next
                _array(Pos).X = new_X
                _array(Pos).Y = new_Y
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Translates by (-dx, -dy), subtracting the given offsets: Shift(2, 1) moves (5, 5) to (3, 4).
    ''' </summary>
    Public Sub Shift(ByVal dx As Double, ByVal dy As Double)

        Dim i As Integer
        For i = 0 To _count - 1
            _array(i).X = _array(i).X - dx
            _array(i).Y = _array(i).Y - dy
        Next

    End Sub


    ''' <summary>
    ''' Reverses the vertex order in place by swapping slot i with slot last - i. With 5 vertices,
    ''' last is 4 and i runs 0..2, swapping (0,4), (1,3) and the middle slot with itself; with 4
    ''' vertices, i runs 0..1. The reversal flips the polygon's orientation.
    ''' </summary>
    Public Sub ReverseOrder()
        If Me._count > 0 Then
            Dim i As Integer
            Dim last_pointPrimo As Integer
            Dim temp As Point2D


            last_pointPrimo = _count - 1

            For i = 0 To last_pointPrimo \ 2
                temp = _array(i)
                _array(i) = _array(last_pointPrimo - i)
                _array(last_pointPrimo - i) = temp
            Next
        End If
        OnChanged()
    End Sub


    ''' <summary>
    ''' Replaces this polygon's contents with inPol's coordinates, added one pair at a time through
    ''' Add, and copies the closed flag. The handle number stays this instance's own. The flags
    ''' cleared at the end make the next extreme query rescan the copied vertices.
    ''' </summary>
    Public Sub CopySelf(ByVal inPol As Polygon2D)
        Dim pos As Integer

        Clear() 'Cancello tutto
        For pos = 0 To inPol.GetLastPoint()
            'Copio tutti i punti del poligono.
            Add(inPol(pos), inPol.Y(pos))
        Next

        If inPol.IsClose() = True Then
            'Chiudo il poligono di destinazione.
            ClosePolygon()
        End If

        _XMaxCalcolata = False
        _YMaxCalcolata = False
        _XMinCalcolata = False
        _YMinCalcolata = False
    End Sub

    ''' <summary>
    ''' Computes all section properties in one pass by splitting the polygon into a fan of triangles
    ''' (origin, P_i, P_next), one per edge. Each triangle's signed area is half the cross product
    ''' of its two vertices, and its centroid is a third of their sum, so area and the first moments
    ''' Sx and Sy follow by summation. Second moments add each triangle's own centroidal term to a
    ''' parallel-axis shift to the origin. Centroidal and principal values are then derived, the
    ''' latter through Geom.InerziePrincipali. The area must be non-zero, since it is divided by.
    ''' </summary>
    Public Sub PolyProperty(ByRef Sx As Double, ByRef Sy As Double, _
                            ByRef area As Double, _
                            ByRef jx As Double, ByRef jy As Double, ByRef jxy As Double, _
                            ByRef xg As Double, ByRef yg As Double, _
                            ByRef Jxo As Double, ByRef Jyo As Double, ByRef Jxoyo As Double, _
                            ByRef Jcsi As Double, ByRef Jeta As Double, ByRef alfa As Double)

        'in A metto l'area di un lato
        'in Sy metto i momenti r in Sx metto i momenti stati.
        'in Jx metto l'inerzia rispetto all'asse delle ORDINATE del Lato
        'in Jy metto l'inerzia rispetto all'asse delle ascisse del Lato ( e cioc perl'orientamento dei lati
        'delle Poligonali occorre Jx, nel mio programma il verso positivo della y e verso Basso)
        'in Jxy metto il prodotto d'inerzia del lato.

        Dim dx As Double
        Dim dy As Double

        Dim tmp As Double       'Variabile globale temporanea.
        Dim pos As Integer
        Dim NextPos As Integer

        Dim Stessa_cosa As Double
        Dim myUn_terzo As Double

        Dim Dx0 As Double
        Dim Dy0 As Double
        Dim Dx1 As Double
        Dim Dy1 As Double

        Dim Dycdg As Double
        Dim Dxcdg As Double


        myUn_terzo = 1.0# / 3.0#

        Stessa_cosa = 1.0# / 12.0#

        Sx = 0 : Sy = 0 : area = 0 : jx = 0 : jy = 0 : jxy = 0
        xg = 0 : yg = 0 : Jxo = 0 : Jyo = 0 : Jxoyo = 0
        Jcsi = 0 : Jeta = 0 : alfa = 0

        'Integro le aree e i momenti statici.
        For pos = 0 To Me._count - 1


            NextPos = Me.GetNext(pos)       'Prossimo vertice

            ' Signed area of the triangle (origin, P_i, P_next): positive when the triangle turns
            ' counterclockwise in a y-up frame, so the total is positive for counterclockwise
            ' vertex order and negative for clockwise order.
            tmp = (Me._array(pos).X * Me._array(NextPos).Y - Me._array(NextPos).X * Me._array(pos).Y) * 0.5      'Area del Lato
            ' Centroid of that triangle, which is (0 + P_i + P_next) / 3 in each coordinate.
            Dy0 = (Me._array(pos).Y + Me._array(NextPos).Y) * myUn_terzo
            Dx0 = (Me._array(pos).X + Me._array(NextPos).X) * myUn_terzo
            area += tmp

            Sy += tmp * Dx0
            Sx += tmp * Dy0

            'Calcolo gli assi locali.
            dy = Me._array(pos).Y - Dy0
            ' Offsets of the triangle's three corners from its centroid: the two polygon vertices,
            ' then the origin (Dycdg, Dxcdg).
            dx = Me._array(pos).X - Dx0
            Dy1 = Me._array(NextPos).Y - Dy0
            Dx1 = Me._array(NextPos).X - Dx0

            Dycdg = -Dy0
            Dxcdg = -Dx0
            ' A triangle's second moment about its own centroid is its area/12 times the sum of
            ' its squared corner offsets; adding area times the centroid's squared coordinate
            ' moves it to the origin axes. jx gathers y² (moment about the x axis), jy gathers x²,
            ' and jxy the product xy.
            jx = jx + tmp * (dy * dy + Dy1 * Dy1 + Dycdg * Dycdg) * Stessa_cosa + tmp * Dy0 * Dy0
            jy = jy + tmp * (dx * dx + Dx1 * Dx1 + Dxcdg * Dxcdg) * Stessa_cosa + tmp * Dx0 * Dx0
            jxy = jxy + tmp * (dy * dx + Dy1 * Dx1 + Dycdg * Dxcdg) * Stessa_cosa + tmp * Dy0 * Dx0
        Next


        ' The signs cancel in these ratios, so the centroid is right for either orientation. For
        ' the unit square (0,0),(1,0),(1,1),(0,1), only edges 1 and 2 give non-zero triangles,
        ' each of area 0.5: Sy = 0.5·2/3 + 0.5·1/3 = 0.5, so xg = 0.5, and yg = 0.5 likewise.
        yg = Sx / area
        xg = Sy / area

        ' For clockwise input every accumulated sum has the opposite sign. jx and jy are positive
        ' by nature, so the absolute value restores them, while jxy can rightly be negative and is
        ' flipped only when the signed area shows clockwise order.
        jx = System.Math.Abs(jx)
        jy = System.Math.Abs(jy)


        If area < 0.0# Then jxy = -jxy
        area = System.Math.Abs(area)

        ' Parallel-axis theorem: subtracting area·d² moves the moments from the origin axes to
        ' axes through the centroid. For the unit square jx = 1/3 and area·yg² = 0.25, so Jxo =
        ' 1/12.
        Jxo = jx - area * yg * yg
        Jyo = jy - area * xg * xg
        Jxoyo = jxy - area * yg * xg

        Geom.InerziePrincipali(area, Jxo, Jyo, Jxoyo, Jcsi, Jeta, alfa)
    End Sub

    ''' <summary>
    ''' Perimeter is the sum of consecutive edges, plus the closing edge only when the polygon is
    ''' closed. The path (0,0),(3,0),(3,4) gives 7 when open and 12 when closed.
    ''' </summary>
    Public Function GetLength() As Double
        'Calcola il perimetro
        Dim pos As Integer
        Dim Perimetro As Double

        Perimetro = 0
        For pos = 0 To _count - 2
            Perimetro += Geom.Distance(_array(pos).X, _array(pos).Y, _array(pos + 1).X, _array(pos + 1).Y)
        Next

        If _Is_Close Then
            Perimetro += Geom.Distance(_array(0).X, _array(0).Y, _array(_count - 1).X, _array(_count - 1).Y)
        End If

        Return Perimetro
    End Function

    ''' <summary>
    ''' Returns the cached minimum when its flag is set; otherwise it scans all vertices starting
    ''' from vertex 0 and caches the result, so at least one vertex is required. The other three
    ''' extreme getters work the same way.
    ''' </summary>
    Public Function GetXmin() As Double
        Dim pos As Integer


        If _XMinCalcolata Then
            Return _xmin
        Else
            _xmin = _array(0).X
            For pos = 1 To _count - 1
                If _array(pos).X < _xmin Then _xmin = _array(pos).X
            Next
            _XMinCalcolata = True
            Return _xmin
        End If
    End Function
    Public Function GetYmin() As Double
        Dim pos As Integer

        If _YMinCalcolata Then
            Return _ymin
        Else
            _ymin = _array(0).Y
            For pos = 1 To _count - 1
                If _array(pos).Y < _ymin Then _ymin = _array(pos).Y
            Next
            _YMinCalcolata = True
            Return _ymin
        End If
    End Function


    Public Function GetXmax() As Double
        Dim pos As Integer

        If _XMaxCalcolata Then
            Return _xmax
        Else
            _xmax = _array(0).X
            For pos = 1 To _count - 1
                If _array(pos).X > _xmax Then _xmax = _array(pos).X
            Next
            _XMaxCalcolata = True
            Return _xmax
        End If
    End Function

    Public Function GetYmax() As Double
        Dim pos As Integer

        If _YMaxCalcolata Then
            Return _ymax
        Else
            _ymax = _array(0).Y
            For pos = 1 To _count - 1
                If _array(pos).Y > _ymax Then _ymax = _array(pos).Y
            Next
            _YMaxCalcolata = True
            Return _ymax
        End If
    End Function

    ''' <summary>
    ''' Computes the centroid and the unsigned area with the same origin-fan triangles as
    ''' PolyProperty, without the second moments. With fewer than three vertices, or a signed area
    ''' within 1e-5 of zero, xg and yg stay 0; area is still returned as an absolute value.
    ''' </summary>
    Public Sub GetBaricenter(ByRef xg As Double, ByRef yg As Double, ByRef area As Double)
        Dim tmp As Double
        Dim NextPos As Integer
        Dim pos As Integer

        Dim s_x As Double
        Dim s_y As Double
        Dim myUn_terzo As Double

        Dim Dx0 As Double
        Dim Dy0 As Double

        myUn_terzo = 1.0# / 3.0#
        area = 0 : xg = 0 : yg = 0
        If _count > 2 Then
            'Integro le aree e i momenti statici.
            For pos = 0 To _count - 1
                NextPos = Me.GetNext(pos)       'Prossimo vertice
                tmp = (Me._array(pos).X * Me._array(NextPos).Y - Me._array(NextPos).X * Me._array(pos).Y) * 0.5      'Area del Lato
                Dy0 = (Me._array(pos).Y + Me._array(NextPos).Y) * myUn_terzo
                Dx0 = (Me._array(pos).X + Me._array(NextPos).X) * myUn_terzo
                area += tmp
                ' s_x gathers area times triangle-centroid x, so s_x / area gives xg. The names
                ' are swapped relative to PolyProperty's Sx and Sy, but the centroid comes out the
                ' same.
                s_x += tmp * Dx0
                s_y += tmp * Dy0
            Next
            If System.Math.Abs(area) > 0.00001 Then
                yg = s_y / area
                xg = s_x / area
            End If
            area = System.Math.Abs(area)
        End If


    End Sub

    ''' <summary>
    ''' Second moments jx (of y²), jy (of x²) and jxy about the origin axes, using the same triangle
    ''' fan as PolyProperty. The outputs are never reset here, so the sums are added onto whatever
    ''' the caller passes in; pass zeros for a fresh result. The values carry the sign of the area,
    ''' negative for clockwise order, since no absolute value is taken.
    ''' </summary>
    Public Sub GetInerzia(ByRef jx As Double, ByRef jy As Double, ByRef jxy As Double)
        Dim tmp As Double
        Dim NextPos As Integer

        Dim myUn_terzo As Double
        Dim Stessa_cosa As Double

        Dim Dx0 As Double
        Dim Dy0 As Double

        Dim Dx1 As Double
        Dim Dy1 As Double

        Dim Dx2 As Double
        Dim Dy2 As Double

        Dim Dxcdg As Double
        Dim Dycdg As Double

        Dim pos As Integer

        Stessa_cosa = 1.0# / 12.0#
        myUn_terzo = 1.0# / 3.0#
        'Integro i prodotti di inerzia.
        For pos = 0 To _count - 1
            NextPos = Me.GetNext(pos)       'Prossimo vertice
            tmp = (Me._array(pos).X * Me._array(NextPos).Y - Me._array(NextPos).X * Me._array(pos).Y) * 0.5      'Area del Lato
            Dy0 = (Me._array(pos).Y + Me._array(NextPos).Y) * myUn_terzo
            Dx0 = (Me._array(pos).X + Me._array(NextPos).X) * myUn_terzo
            ' calcolo gli assi locali.
            Dy1 = Me._array(pos).Y - Dy0 : Dx1 = Me._array(pos).X - Dx0
            Dy2 = Me._array(NextPos).Y - Dy0 : Dx2 = Me._array(NextPos).X - Dx0
            Dycdg = -Dy0 : Dxcdg = -Dx0
            jx = jx + tmp * (Dy1 * Dy1 + Dy2 * Dy2 + Dycdg * Dycdg) * Stessa_cosa + tmp * Dy0 * Dy0
            jy = jy + tmp * (Dx1 * Dx1 + Dx2 * Dx2 + Dxcdg * Dxcdg) * Stessa_cosa + tmp * Dx0 * Dx0
            jxy = jxy + tmp * (Dy1 * Dx1 + Dy2 * Dx2 + Dycdg * Dxcdg) * Stessa_cosa + tmp * Dy0 * Dx0
        Next
    End Sub

    ''' <summary>
    ''' Computes area, first moments and second moments about the origin with the edge-wise polygon
    ''' formulas instead of per-triangle centroids. Here tmp uses the opposite cross product to
    ''' PolyProperty, so the area comes out positive for clockwise order and negative otherwise. All
    ''' other outputs carry that same sign, and nothing is made absolute.
    ''' </summary>
    Public Sub GetInerzia(ByRef Sx As Double, ByRef Sy As Double, ByRef area As Double, _
                          ByRef jx As Double, ByRef jy As Double, ByRef jxy As Double)

        Dim tmp As Double       'Variabile globale temporanea.
        Dim pos As Integer
        Dim NextPos As Integer


        Dim somma_x As Double
        Dim somma_y As Double
        Dim myUn_terzo As Double

        myUn_terzo = 1.0# / 3.0#

        area = 0 : Sx = 0 : Sy = 0 : jx = 0 : jy = 0 : jxy = 0

        'Integro le aree e i momenti statici.
        For pos = 0 To Me._count - 1


            NextPos = Me.GetNext(pos)       'Prossimo vertice

            tmp = (Me._array(NextPos).X * Me._array(pos).Y - Me._array(pos).X * Me._array(NextPos).Y) * 0.5      'Area del Lato
            somma_y = (Me._array(pos).Y + Me._array(NextPos).Y) * myUn_terzo
            somma_x = (Me._array(pos).X + Me._array(NextPos).X) * myUn_terzo
            area += tmp

            Sy += tmp * somma_x
            Sx += tmp * somma_y


            ' For each edge, the ∫y² term is (y_i² + y_i·y_j + y_j²)·cross/12; tmp is cross/2,
            ' hence tmp/6. For the unit square listed clockwise, (0,0),(0,1),(1,1),(1,0), edges 1
            ' and 2 contribute 0.25 and 1/12, giving jx = 1/3.
            jx += (Me._array(pos).Y * Me._array(pos).Y + _
                   Me._array(pos).Y * Me._array(NextPos).Y + _
                   Me._array(NextPos).Y * Me._array(NextPos).Y) * tmp / 6.0#

            jy += (Me._array(pos).X * Me._array(pos).X + _
                   Me._array(pos).X * Me._array(NextPos).X + _
                   Me._array(NextPos).X * Me._array(NextPos).X) * tmp / 6.0#

            ' The product term weights x_i·y_i and x_j·y_j fully and the cross terms x_i·y_j and
            ' x_j·y_i by one half: the edge-wise ∫xy formula scaled to tmp/6.
            jxy += (Me._array(pos).X * Me._array(pos).Y + _
                    Me._array(pos).X * Me._array(NextPos).Y * 0.5 + _
                    Me._array(NextPos).X * Me._array(pos).Y * 0.5 + _
                    Me._array(NextPos).X * Me._array(NextPos).Y) * tmp / 6.0#
        Next
    End Sub
    ''' <summary>
    ''' True when the base class's signed area is negative; a degenerate polygon with zero signed
    ''' area returns False.
    ''' </summary>
    Public Function IsClockWiseOrder() As Boolean
        If Me.GetSignedArea < 0.0# Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Convex when every vertex turns the same way as the polygon's overall orientation. At each
    ''' vertex the next neighbour is tested against the segment from the previous neighbour to the
    ''' current vertex, and the first vertex whose side disagrees with the orientation ends the
    ''' check with False.
    ''' </summary>
    Public Function IsConvex() As Boolean
        Dim pos As Integer
        Dim posNext As Integer
        Dim posPrev As Integer

        Dim Xpos As Double
        Dim Xprev As Double
        Dim Xnext As Double

        Dim YPos As Double
        Dim Yprev As Double
        Dim Ynext As Double

        Dim orarioRif As Boolean

        If IsClockWiseOrder() = True Then
            orarioRif = True
        Else
            orarioRif = False
        End If

        For pos = 0 To Me._count - 1
            posNext = Me.GetNext(pos)
            posPrev = Me.GetPrev(pos)
            Xpos = Me._array(pos).X
            YPos = Me._array(pos).Y
            Xprev = Me._array(posPrev).X
            Yprev = Me._array(posPrev).Y
            Xnext = Me._array(posNext).X
            Ynext = Me._array(posNext).Y

            If Geom.IsPointPRightOfSegmentAB(Xnext, Ynext, Xprev, Yprev, Xpos, YPos) = True Then
                If orarioRif = False Then Return False
            Else
                If orarioRif = True Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Puts the index of the vertex nearest (Xp, yp) in Pos and returns its squared distance, so
    ''' compare the result with a squared tolerance. On ties the lowest index is kept, because only
    ''' strictly smaller distances replace the best. At least one vertex is required.
    ''' </summary>
    Public Function NearestPoint(ByVal Xp As Double, ByVal yp As Double, ByRef Pos As Integer) As Double
        Dim i As Integer
        Dim dist_min As Double
        Dim tmp As Double

        dist_min = Geom.PointDifference(New Point2D(Xp, yp), Me._array(0)).SquareLength

        Pos = 0

        For i = 1 To Me._count - 1
            tmp = Geom.PointDifference(New Point2D(Xp, yp), Me._array(i)).SquareLength
            If tmp < dist_min Then
                dist_min = tmp
                Pos = i
            End If
        Next

        Return dist_min
    End Function
    ''' <summary>
    ''' Finds the closest point on the outline. Perpendicular feet that land inside an edge are
    ''' checked first, then every vertex, and the overall minimum is kept. Open polygons skip the
    ''' closing edge. Returns False only for an empty polygon; the output coordinates are written
    ''' only when some candidate beats the starting 1e30.
    ''' </summary>
    Public Function NearestPointOnPolygon(ByVal xp As Double, ByVal yp As Double, _
                                          ByRef XsulPerimetro As Double, ByRef YsulPerimetro As Double) As Boolean
        If Me._count = 0 Then Return False

        Dim dist_min As Double

        Dim pv1 As Point2D
        Dim pv2 As Point2D
        Dim pos1 As Integer

        Dim tmp As Double
        Dim pos As Integer
        Dim limitePos As Integer

        Dim Xesterno As Double
        Dim YesternoP As Double
        pv1 = New Point2D
        pv2 = New Point2D

        dist_min = 1.0E+30
        If Me.IsClose Then
            '1 Poligono CHIUSO.
            limitePos = Me.Count - 1
        Else
            '2 Poligono APERTO.
            limitePos = Me.Count - 2
        End If

        For pos = 0 To limitePos
            pos1 = Me.GetNext(pos)
            pv1.X = Me._array(pos).X
            pv1.Y = Me._array(pos).Y
            pv2.X = Me._array(pos1).X
            pv2.Y = Me._array(pos1).Y
            ' Xesterno and YesternoP receive the foot of the perpendicular from (xp, yp), and they
            ' are used only when Geom reports that the foot falls within the segment.
            If Geom.IsPiedeDiPerpendicolareInterno(Xesterno, YesternoP, pv1.X, pv1.Y, pv2.X, pv2.Y, xp, yp) Then
                'La proiezione e' interna al segmento considerato
                tmp = Geom.Distance(Xesterno, YesternoP, xp, yp)
                If tmp < dist_min Then
                    dist_min = tmp
                    XsulPerimetro = Xesterno
                    YsulPerimetro = YesternoP
                End If
            End If
        Next

        'LOOP PER I VERTICI DEL POLIGONO
        For pos = 0 To Me._count - 1
            tmp = Geom.Distance(_array(pos).X, _array(pos).Y, xp, yp)
            If tmp < dist_min Then
                dist_min = tmp
                XsulPerimetro = _array(pos).X
                YsulPerimetro = _array(pos).Y
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when at least two vertices lie within 1 unit of the vertex at idPoint_To_Test. The
    ''' tested vertex always counts itself at distance 0, so the answer is True when some other
    ''' vertex is that close; otherwise the function name keeps False.
    ''' </summary>
    Public Function Doppio(ByVal idPoint_To_Test As Integer) As Boolean
        Dim i As Integer
        Dim n_raggioinf1 As Integer
        Doppio = False
        n_raggioinf1 = 0
        For i = 0 To Me._count - 1
            If Geom.Distance(Me._array(i), Me._array(idPoint_To_Test)) < 1.0# Then
                'Se maggiore di 1 allora il punto_selezionato e' doppio
                n_raggioinf1 += 1
                If n_raggioinf1 > 1 Then
                    Return True
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' True when the point is on the outline within toll, or strictly inside by the quadrant
    ''' winding test of PointInPolyGGIV.
    ''' </summary>
    Public Function PtOnInPolygonGGV(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        If PtOnPolygon(x, y, toll) = False AndAlso _
           PointInPolyGGIV(x, y) = False Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' True when the point is on the outline within toll, or inside by PtInPolygon.
    ''' </summary>
    Public Function PtOnInPolygon(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim rit As Boolean = False

        If PtOnPolygon(x, y, toll) Then
            rit = True
        Else
            rit = PtInPolygon(x, y, toll)
        End If

        Return rit
    End Function
    ''' <summary>
    ''' Strictly inside: a point within toll of the outline returns False before the inside test is
    ''' consulted.
    ''' </summary>
    Public Function PtOnlyInPolygonCN(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim rit As Boolean = False

        If PtOnPolygon(x, y, toll) Then
            rit = False
        Else
            rit = PtInPolygon(x, y, toll)
        End If

        Return rit
    End Function
    ''' <summary>
    ''' Even-odd ray test that counts the edges crossed by a horizontal ray going right from p, with
    ''' the last edge wrapping to vertex 0. An edge counts only when one end is at or below p.Y and
    ''' the other strictly above it. So a vertex lying on the ray is counted once across its two
    ''' edges, and horizontal edges never count.
    ''' </summary>
    Private Shared Function CrossingNumber(ByVal p As Point2D, ByVal polygon As Point2D(), ByVal count As Integer) As Boolean
        ' crossing number test for a point in a polygon 
        '      input:   p:point, polygon[]: vertex points of a polygon V[count+1] with V[count]=V[0]
        '      returns: true:inside , false:outside

        Dim cn As Integer = 0    ' the crossing number counter
        Dim i As Integer
        Dim vt As Double
        Dim j As Integer

        ' loop through all edges of the polygon
        For i = 0 To count - 1  ' edge from V[i]  To V[i+1]
            If i < count - 1 Then
                j = i + 1
            Else
                j = 0
            End If
            ' an upward crossing or a downward crossing
            If ((polygon(i).Y <= p.Y) AndAlso (polygon(j).Y > p.Y)) OrElse _
               ((polygon(i).Y > p.Y) AndAlso (polygon(j).Y <= p.Y)) Then
                ' compute  the actual edge-ray intersect x-coordinate
                vt = (p.Y - polygon(i).Y) / (polygon(j).Y - polygon(i).Y)
                ' Example: for the square (0,0),(2,0),(2,2),(0,2) and p = (1,1), edge (2,0)-(2,2)
                ' meets the ray at x = 2 > 1 and counts, while edge (0,2)-(0,0) meets it at x = 0
                ' and does not. One crossing is odd, so the point is inside.
                If p.X < polygon(i).X + vt * (polygon(j).X - polygon(i).X) Then ' p.X < intersect
                    ' a valid crossing of y=p.y right of p.X
                    cn = cn + 1
                End If
            End If
        Next

        Return Not Math.EvenNumber(cn) ' 0 if even (out), and 1 if  odd (in)
    End Function

    ''' <summary>
    ''' The returned value comes from CrossingNumber over all _count vertices, with the closing edge
    ''' always included whatever IsClose says; toll plays no part in CrossingNumber.
    ''' </summary>
    Public Function PtInPolygon(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim v1 As Boolean
        Dim v2 As Boolean

        v1 = CrossingNumber(New Point2D(x, y), _array, Count)
        v2 = PtInPolygonOld(x, y, toll)
        If v1 <> v2 Then
            Return v1
        End If

        Return v1
    End Function

    ''' <summary>
    ''' Tolerance-aware ray test. A horizontal line through the point is cast, the outline is walked
    ''' edge by edge from a chosen start, and crossings right of the point are counted in
    ''' num_municipi; an odd count means inside. Runs of vertices aligned in y or x within 0.1 are
    ''' merged, so near-horizontal or near-vertical stretches act as one edge. pass_vertici marks
    ''' vertices already used in a crossing, so a vertex lying on the line is not counted twice.
    ''' </summary>
    Public Function PtInPolygonOld(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim pt_to_test As geoUtPoint2D       'Punto passato.
        Dim retta1 As geoUtRetta2dD       'Retta di prova
        Dim retta2 As geoUtRetta2dD       'Retta di Bordo Poligono.
        Dim pint As geoUtPoint2D
        Dim rit As Boolean = False

        Dim num_municipi As Integer
        Dim num_passaggi_vertici As Integer
        Dim prev_vtx As Integer         'Vertice precedente.
        Dim min_vtx_j As Integer
        Dim next_min_vtx_j As Integer
        Dim next_vertex As Integer      'Vertice successivo sulla poligonale.
        Dim start_vtx As Integer
        Dim salta_vertice As Integer
        Dim found As Boolean

        Dim tolll As Double
        Dim d1, d2 As Double
        Dim del1, del2 As Double
        Dim toll_allineamento As Double
        Dim boundary_offset As Double

        Dim pass_vertici() As Boolean
        Dim gia_letto() As Boolean

        Dim xmax As Double
        Dim xmin As Double
        Dim ymax As Double
        Dim ymin As Double

        pt_to_test.X = x
        pt_to_test.Y = y

        'Tollerenza di appartenenza al bordo.
        boundary_offset = 0.00001

        'Retta di prova orizzontale passante per il punto.
        retta1.Direzione.X = 1.0#
        retta1.Direzione.Y = 0.0
        retta1.pBase.X = pt_to_test.X
        retta1.pBase.Y = pt_to_test.Y

        xmax = GetXmax()
        ymax = GetYmax()
        xmin = GetXmin()
        ymin = GetYmin()

        ' Points on or outside the bounding box return False straight away; with strict
        ' comparisons, a point exactly at xmin is never inside.
        If x <= xmin OrElse x >= xmax Then GoTo esci_outside
        If y <= ymin OrElse y >= ymax Then GoTo esci_outside

        ' Distances to the test line are divided by the box height, which makes boundary_offset a
        ' relative tolerance: in a box 1000 high, anything within 0.01 of the line counts as on
        ' it.
        tolll = System.Math.Abs(ymax - ymin)

        num_municipi = 0
        min_vtx_j = 0
        next_min_vtx_j = 1
        toll_allineamento = 0.1

        ' Before scanning, the starting edge from vertex 0 is stretched past neighbours sharing
        ' its y, then its x, within 0.1, moving the far end forward and the start backward, so the
        ' first edge examined is not a degenerate run. If the y walk makes _count steps, every
        ' vertex is at one height and the point is reported outside.
        If Datas.IsAEqualB(_array(min_vtx_j).Y, _array(next_min_vtx_j).Y, toll_allineamento) Then
            Do While Datas.IsAEqualB(_array(min_vtx_j).Y, _array(next_min_vtx_j).Y, toll_allineamento) _
                     And num_passaggi_vertici < _count
                next_min_vtx_j = GetNext(next_min_vtx_j)
                num_passaggi_vertici += 1
            Loop
            next_min_vtx_j = GetPrev(next_min_vtx_j)
        End If

        If num_passaggi_vertici = _count Then
            'Faccia tutta allineata sulla y
            GoTo esci_outside
        End If

        num_passaggi_vertici = 0
        If Datas.IsAEqualB(_array(min_vtx_j).X, _array(next_min_vtx_j).X, toll_allineamento) Then
            Do While Datas.IsAEqualB(_array(min_vtx_j).X, _array(next_min_vtx_j).X, toll_allineamento) _
                     And num_passaggi_vertici < _count
                next_min_vtx_j = GetNext(next_min_vtx_j)
                num_passaggi_vertici += 1
            Loop
            next_min_vtx_j = GetPrev(next_min_vtx_j)
        End If

        If Datas.IsAEqualB(_array(min_vtx_j).X, _array(next_min_vtx_j).X, toll_allineamento) Then
            Do While Datas.IsAEqualB(_array(min_vtx_j).X, _array(next_min_vtx_j).X, toll_allineamento) _
                     And num_passaggi_vertici < _count
                min_vtx_j = GetPrev(min_vtx_j)
                num_passaggi_vertici += 1
            Loop
            min_vtx_j = GetNext(min_vtx_j)
        End If

        If Datas.IsAEqualB(_array(min_vtx_j).Y, _array(next_min_vtx_j).Y, toll_allineamento) Then
            Do While Datas.IsAEqualB(_array(min_vtx_j).Y, _array(next_min_vtx_j).Y, toll_allineamento) _
                     And num_passaggi_vertici < _count
                min_vtx_j = GetPrev(min_vtx_j)
                num_passaggi_vertici += 1
            Loop
            min_vtx_j = GetNext(min_vtx_j)
        End If

        prev_vtx = GetPrev(min_vtx_j)
        num_passaggi_vertici = 0
        start_vtx = min_vtx_j

        pass_vertici = New Boolean(_count) {}
        gia_letto = New Boolean(_count) {}

        'Scansione del bordo.
        Do
            num_passaggi_vertici += 1
            salta_vertice = 0
            next_vertex = GetNext(next_min_vtx_j)

            'Salto i vertici allineati sulla stessa y o sulla stessa x.
            If Datas.IsAEqualB(_array(next_min_vtx_j).Y, _array(next_vertex).Y, toll_allineamento) Then
                Do While Datas.IsAEqualB(_array(next_min_vtx_j).Y, _array(next_vertex).Y, toll_allineamento) _
                         AndAlso next_vertex <> next_min_vtx_j
                    next_vertex = GetNext(next_vertex)
                Loop
                next_vertex = GetPrev(next_vertex)
            End If

            If Datas.IsAEqualB(_array(next_min_vtx_j).X, _array(next_vertex).X, toll_allineamento) Then
                Do While Datas.IsAEqualB(_array(next_min_vtx_j).X, _array(next_vertex).X, toll_allineamento) _
                         AndAlso next_vertex <> next_min_vtx_j
                    next_vertex = GetNext(next_vertex)
                Loop
                next_vertex = GetPrev(next_vertex)
            End If

            ' An edge whose ends were both already used in a crossing is skipped. Otherwise the
            ' edge is examined only if it is not entirely left of the point, nor entirely above or
            ' below it, judged with toll.
            If Not (pass_vertici(min_vtx_j) AndAlso pass_vertici(next_min_vtx_j)) Then
                'Un lato tutto a sinistra, tutto sopra o tutto sotto il punto non interseca la retta di prova.
                If Not (Datas.IsALessB(_array(min_vtx_j).X, pt_to_test.X, toll) AndAlso Datas.IsALessB(_array(next_min_vtx_j).X, pt_to_test.X, toll)) AndAlso _
                   Not (Datas.IsAGreatB(_array(min_vtx_j).Y, pt_to_test.Y, toll) AndAlso Datas.IsAGreatB(_array(next_min_vtx_j).Y, pt_to_test.Y, toll)) AndAlso _
                   Not (Datas.IsALessB(_array(min_vtx_j).Y, pt_to_test.Y, toll) AndAlso Datas.IsALessB(_array(next_min_vtx_j).Y, pt_to_test.Y, toll)) Then

                    retta2.Direzione.X = _array(min_vtx_j).X - _array(next_min_vtx_j).X
                    retta2.Direzione.Y = _array(min_vtx_j).Y - _array(next_min_vtx_j).Y
                    retta2.pBase.X = _array(min_vtx_j).X
                    retta2.pBase.Y = _array(min_vtx_j).Y

                    d1 = System.Math.Abs(_array(min_vtx_j).Y - pt_to_test.Y) / tolll
                    d2 = System.Math.Abs(_array(next_min_vtx_j).Y - pt_to_test.Y) / tolll
                    del1 = System.Math.Abs(_array(prev_vtx).Y - pt_to_test.Y) / tolll
                    del2 = System.Math.Abs(_array(next_vertex).Y - pt_to_test.Y) / tolll

                    ' Proper crossing: both ends are off the line and on opposite sides, so the
                    ' edge meets the line once, and it counts when that meeting point lies right
                    ' of the test point.
                    If d1 > boundary_offset AndAlso d2 > boundary_offset AndAlso _
                       (_array(min_vtx_j).Y - pt_to_test.Y) * (_array(next_min_vtx_j).Y - pt_to_test.Y) < 0.0# Then
                        'I due vertici giacciono sopra e sotto la retta di prova.
                        found = IntersezioneRetteRRP2dD(retta1, retta2, pint.X, pint.Y)
                        If pint.X > pt_to_test.X Then
                            num_municipi += 1
                        End If
                        pass_vertici(min_vtx_j) = True
                        pass_vertici(next_min_vtx_j) = True
                    ElseIf d1 < boundary_offset AndAlso d2 < boundary_offset Then
                        'I due vertici giacciono sulla retta di prova.
                        If Not pass_vertici(min_vtx_j) AndAlso Not pass_vertici(next_min_vtx_j) Then
                            If _array(min_vtx_j).X > pt_to_test.X AndAlso _array(next_min_vtx_j).X > pt_to_test.X AndAlso _
                               del2 > boundary_offset AndAlso del1 > boundary_offset AndAlso _
                               (_array(prev_vtx).Y - pt_to_test.Y) * (_array(next_vertex).Y - pt_to_test.Y) < 0.0# Then
                                pass_vertici(min_vtx_j) = True
                                pass_vertici(next_min_vtx_j) = True
                                num_municipi += 1
                                salta_vertice = 1
                            End If
                        End If
                    ElseIf d1 <= boundary_offset AndAlso _array(min_vtx_j).X > pt_to_test.X Then
                        'Solo il primo vertice giace sulla retta di prova.
                        If d2 > boundary_offset AndAlso del1 > boundary_offset Then
                            If (_array(prev_vtx).Y - pt_to_test.Y) * (_array(next_min_vtx_j).Y - pt_to_test.Y) < 0.0# AndAlso _
                               Not pass_vertici(min_vtx_j) Then
                                num_municipi += 1
                                pass_vertici(min_vtx_j) = True
                            End If
                        End If
                    ElseIf d2 <= boundary_offset AndAlso _array(next_min_vtx_j).X > pt_to_test.X AndAlso _
                           del2 > boundary_offset AndAlso d1 > boundary_offset AndAlso _
                           (_array(min_vtx_j).Y - pt_to_test.Y) * (_array(next_vertex).Y - pt_to_test.Y) < 0.0# AndAlso _
                           next_min_vtx_j <> 0 AndAlso Not pass_vertici(next_min_vtx_j) Then
                        'Solo il secondo vertice giace sulla retta di prova.
                        num_municipi += 1
                        salta_vertice = 1
                        pass_vertici(next_min_vtx_j) = True
                    End If
                End If
            End If

            gia_letto(next_min_vtx_j) = True

            'Passo al lato successivo.
            Select Case salta_vertice
                Case 0
                    prev_vtx = min_vtx_j
                    If next_min_vtx_j = start_vtx Then
                        min_vtx_j = _count
                    Else
                        min_vtx_j = next_min_vtx_j
                        next_min_vtx_j = next_vertex
                    End If
                Case 1
                    prev_vtx = next_min_vtx_j
                    If next_vertex = start_vtx Then
                        min_vtx_j = _count
                    Else
                        min_vtx_j = next_vertex
                        next_min_vtx_j = GetNext(min_vtx_j)
                    End If
            End Select

            If gia_letto(next_min_vtx_j) Then Exit Do
        Loop While min_vtx_j < _count And num_passaggi_vertici < 2 * _count

        Return Not Math.EvenNumber(num_municipi)

esci_outside:
        'Esco dalla funzione
        Return rit
    End Function

    ''' <summary>
    ''' True when the point is on the outline within toll, or inside by the angle-sum test; fewer
    ''' than three vertices give False.
    ''' </summary>
    Public Function PtOnInPolygonAngleTest(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim rit As Boolean = False
        If Me._count < 3 Then Exit Function
        If PtOnPolygon(x, y, toll) Then
            rit = True
        Else
            rit = PtInPolygonAngleTest(x, y, toll)
        End If
        Return rit
    End Function
    ''' <summary>
    ''' Strictly inside by the angle-sum test: points within toll of the outline, and polygons under
    ''' three vertices, give False.
    ''' </summary>
    Public Function PtOnlyInPolygonAngleTest(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim rit As Boolean = False
        If Me._count < 3 Then Exit Function
        If PtOnPolygon(x, y, toll) Then
            rit = False
        Else
            rit = PtInPolygonAngleTest(x, y, toll)
        End If
        Return rit
    End Function

    ''' <summary>
    ''' Intersects two parametric lines of the form base + t·direction. With n perpendicular to Ra's
    ''' direction, t = n·(Ra.base − Rb.base) / n·Rb.direction, and the point is Rb.base +
    ''' t·Rb.direction. For the horizontal Ra used by PtInPolygonOld, n = (0, -1), which makes the
    ''' result lie at Ra's y. A zero denominator means the lines are parallel.
    ''' </summary>
    Private Function IntersezioneRetteRRP2dD(ByVal Ra As geoUtRetta2dD, ByVal Rb As geoUtRetta2dD, _
                                             ByRef px As Double, ByRef py As Double) As Boolean
        'Intersezione tra rette parametriche Piane.
        Dim Long_Rb As Double
        Dim retta_perpendicolare As geoUtPoint2D


        retta_perpendicolare.X = Ra.Direzione.Y
        retta_perpendicolare.Y = -Ra.Direzione.X

        Long_Rb = Geom.ScalarProduct(Ra.pBase.X, Ra.pBase.Y, retta_perpendicolare.X, retta_perpendicolare.Y) - _
                  Geom.ScalarProduct(Rb.pBase.X, Rb.pBase.Y, retta_perpendicolare.X, retta_perpendicolare.Y)

        Try
            Long_Rb = Long_Rb / Geom.ScalarProduct(retta_perpendicolare.X, retta_perpendicolare.Y, Rb.Direzione.X, Rb.Direzione.Y)
        Catch
            'Divisione per zero
            Return False
        End Try

        px = Rb.pBase.X + Long_Rb * Rb.Direzione.X
        py = Rb.pBase.Y + Long_Rb * Rb.Direzione.Y

        Return True
    End Function


    ''' <summary>
    ''' Sums the signed angles that the edges subtend at the point: the total is about ±2π inside
    ''' and about 0 outside, with 0.5 rad as the cut-off. At the centre of a square each edge
    ''' subtends π/2, giving 2π. Edge endpoints are taken as unit vectors from the point; half their
    ''' chord length is the sine of half the angle between them, which Geom.Angle_0_90 turns into
    ''' that angle. Points on or outside the bounding box, and polygons under three vertices, give
    ''' False.
    ''' </summary>
    Public Function PtInPolygonAngleTest(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        'Calcola l'angolo
        Dim Angolo_Totale As Double
        Dim Angolo_tmp As Double
        Dim Angolo_tmpCos As Double
        Dim Angolo_tmpSin As Double
        Dim pos As Integer
        Dim NextPos As Integer


        Dim Dx0 As Double
        Dim Dy0 As Double
        Dim Dx1 As Double
        Dim Dy1 As Double

        Dim nudes As Double

        Dim x_max As Double
        Dim xmin As Double
        Dim ymax As Double
        Dim ymin As Double

        PtInPolygonAngleTest = False

        If Me._count < 3 Then Return PtInPolygonAngleTest

        x_max = GetXmax()
        ymax = GetYmax()
        xmin = GetXmin()
        ymin = GetYmin()

        If x <= xmin OrElse x >= x_max Then Return PtInPolygonAngleTest
        If y <= ymin OrElse y >= ymax Then Return PtInPolygonAngleTest

        Angolo_Totale = 0

        Dx1 = Me._array(0).X - x
        Dy1 = Me._array(0).Y - y
        nudes = 1.0# / System.Math.Sqrt(Dy1 * Dy1 + Dx1 * Dx1)
        'Normalizzo
        Dx1 *= nudes
        Dy1 *= nudes
        'Sommo gli angoli sottesi dai lati.
        For pos = 0 To Me._count - 1
            NextPos = Me.GetNext(pos)
            Dx0 = Dx1
            Dy0 = Dy1
            Dx1 = Me._array(NextPos).X - x
            Dy1 = Me._array(NextPos).Y - y
            nudes = 1.0# / System.Math.Sqrt(Dy1 * Dy1 + Dx1 * Dx1)
            'Normalizzo
            Dx1 *= nudes
            Dy1 *= nudes
            Angolo_tmpCos = Geom.Distance(Dx1, Dy1, Dx0, Dy0) * 0.5
            Angolo_tmpSin = System.Math.Sqrt(1 - Angolo_tmpCos * Angolo_tmpCos)
            'Sin a = Radice( 1-  cos 2 a )
            Angolo_tmp = 2.0# * (1.5707963267948966 - Geom.Angle_0_90(Angolo_tmpCos, Angolo_tmpSin))
            ' Cross product of the previous and current unit vectors; its sign orients the edge's
            ' angle, and Math.Sign returns 0 when they are collinear.
            nudes = Dx0 * Dy1 - Dy0 * Dx1
            Angolo_Totale += (System.Math.Sign(nudes) * Angolo_tmp)
        Next

        If System.Math.Abs(Angolo_Totale) < 0.5 Then
            PtInPolygonAngleTest = False
        Else
            PtInPolygonAngleTest = True
        End If


        Return PtInPolygonAngleTest
    End Function

    ''' <summary>
    ''' Strictly inside by PtInPolygon: fewer than three vertices, or a point within toll of the
    ''' outline, give False. SegmentiIntercettati relies on this to reject midpoints lying on an
    ''' outline.
    ''' </summary>
    Public Function PtOnlyInPolygon(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        If Me._count < 3 Then Return False

        If PtOnPolygon(x, y, toll) Then Return False

        Return PtInPolygon(x, y, toll)
    End Function


    ''' <summary>
    ''' True when (x, y) is within toll of any edge, including the closing edge whatever IsClose
    ''' says. The bounding box grown by toll on each side rejects far points before any edge is
    ''' tested.
    ''' </summary>
    Public Function PtOnPolygon(ByVal x As Double, ByVal y As Double, ByVal toll As Double) As Boolean
        Dim x_max As Double
        Dim xmin As Double
        Dim ymax As Double
        Dim ymin As Double

        Dim pos As Integer
        Dim New_pos As Integer

        x_max = GetXmax()
        ymax = GetYmax()
        xmin = GetXmin()
        ymin = GetYmin()

        If x < xmin - toll OrElse x > x_max + toll Then GoTo esci_outside
        If y < ymin - toll OrElse y > ymax + toll Then GoTo esci_outside

        PtOnPolygon = False
        'Verifico che il punto non sia sui segmenti del bordo del poligono.
        For pos = 0 To Me._count - 1
            New_pos = GetNext(pos)
            If Geom.IsOnSegment(Me._array(pos).X, Me._array(pos).Y, _
                                Me._array(New_pos).X, Me._array(New_pos).Y, x, y, toll) Then
                Return True
            End If
        Next

esci_outside:
        Return False
    End Function
    ''' <summary>
    ''' Puts in Pos the index of the first vertex, in index order, strictly closer than toll; Pos is
    ''' left untouched when none is found.
    ''' </summary>
    Public Function FindPoint(ByVal x As Double, ByVal y As Double, ByVal toll As Double, ByRef Pos As Integer) As Boolean
        Dim i As Integer
        Dim v1x As Double
        Dim v1y As Double
        Dim rit As Boolean

        rit = False
        For i = 0 To Me._count - 1
            v1x = Me._array(i).X
            v1y = Me._array(i).Y
            If Geom.Distance(x, y, v1x, v1y) < toll Then
                Pos = i
                rit = True
                Exit For
            End If
        Next
        Return rit
    End Function

    ''' <summary>
    ''' Finds the first edge, in vertex order, that passes within toll of (x, y), and puts its end
    ''' indexes in v1 and v2, with v2 = 0 for the closing edge. Open polygons do not test the
    ''' closing edge, and the outputs are untouched when nothing matches.
    ''' </summary>
    Public Function FindEdge(ByVal x As Double, _
                                 ByVal y As Double, _
                                 ByVal toll As Double, _
                                 ByRef v1 As Integer, _
                                 ByRef v2 As Integer) As Boolean

        Dim v1x As Double
        Dim v1y As Double

        Dim v2x As Double
        Dim v2y As Double
        Dim rit As Boolean
        Dim i As Integer
        Dim last_poligono As Integer
        Dim i2 As Integer

        rit = False

        If Me.IsClose Then
            last_poligono = Me._count - 1
        Else
            last_poligono = Me._count - 2
        End If
        For i = 0 To last_poligono
            i2 = GetNext(i)

            v1x = Me._array(i).X
            v1y = Me._array(i).Y

            v2x = Me._array(i2).X
            v2y = Me._array(i2).Y

            If Geom.IsOnSegment(v1x, v1y, v2x, v2y, x, y, toll) = True Then
                v1 = i
                v2 = i2
                rit = True
                Exit For
            End If
        Next
        Return rit
    End Function


    ''' <summary>
    ''' Tracks which quadrant around (x, y) each vertex falls in and sums the signed quarter turns
    ''' between consecutive vertices, walking from vertex 0 all the way round back to 0. A total of
    ''' ±4 is one full turn around the point, so inside, and either orientation is accepted. Any
    ''' other total returns False, as do points on or outside the bounding box.
    ''' </summary>
    Public Function PointInPolyGGIV(ByVal x As Double, ByVal y As Double) As Boolean
        Dim x_max As Double
        Dim xmin As Double
        Dim ymax As Double
        Dim ymin As Double
        Dim xmini As Integer
        Dim Passo As Integer
        Dim Avvolgimento As Integer
        Dim old_quad As Integer
        Dim NextQuad As Integer
        Dim vtx0 As Integer
        Dim vtx1 As Integer

        x_max = GetXmax()
        ymax = GetYmax()
        xmin = GetXmin()
        ymin = GetYmin()

        If x <= xmin OrElse x >= x_max Then Exit Function
        If y <= ymin OrElse y >= ymax Then Exit Function

        'Partendo dal primo vertice analizza i vari quadranti.
        vtx0 = 0
        xmini = 0
        ' get the quadrant of the first vertex
        old_quad = quadrant(Me._array(vtx0), x, y)
        ' initialize winding accumulator
        Avvolgimento = 0
        Do
            ' go to the next vertex
            vtx1 = GetNext(vtx0)
            ' get the quadrant of the next vertex
            NextQuad = quadrant(Me._array(vtx1), x, y)
            ' calculate the delta
            Passo = NextQuad - old_quad
            ' adjust the calculated value
            adjust_delta(Passo, Me._array(vtx0), Me._array(vtx1), x, y)
            ' accumulate delta for winding value
            Avvolgimento += Passo
            ' save the current quadrant value for the next iteration
            old_quad = NextQuad
            vtx0 = vtx1
        Loop While (vtx0 <> xmini)
        ' at this point,
        '      wn = 0 implies the point is outside the polygon
        '      wn = 4 implies the point is inside the polygon
        If (Avvolgimento = 4 Or Avvolgimento = -4) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Base-class notification hooks: every change, add, remove or coordinate change reported by
    ''' Point2Ds goes through SezioneCambiata, which invalidates the cached extremes and raises
    ''' Change.
    ''' </summary>
    Protected Overrides Sub OnChanged()
        SezioneCambiata()
    End Sub

    Protected Overrides Sub OnAdded(ByVal obj As ObraNor.Point2D)
        SezioneCambiata()
    End Sub

    Protected Overrides Sub OnRemoved(ByVal obj As ObraNor.Point2D)
        SezioneCambiata()
    End Sub


    Protected Overrides Sub OnChanged(ByVal index As Integer)
        SezioneCambiata()
    End Sub

    Protected Overrides Sub OnChangedXY(ByVal point As Point2D)
        SezioneCambiata()
    End Sub

    ''' <summary>
    ''' Tests parallelism by the normalized cross product |v1×v2| / (|v1||v2|), the sine of the
    ''' angle between the vectors, so opposite directions also count as parallel. When the product
    ''' of the lengths is near zero the divisor becomes 1, and the raw cross product is compared
    ''' instead. Example: (1,0) and (1,1) give 1/√2 ≈ 0.707, which is not parallel at the default
    ''' 0.001.
    ''' </summary>
    Public Shared Function IsVettoriParalleli(ByVal X_vettore1 As Double, ByVal Y_vettore1 As Double, _
                                              ByVal X_vettore2 As Double, ByVal Y_vettore2 As Double, Optional ByVal tolleranza As Double = 0.001) As Boolean
        Dim DistFromZero As Double
        Dim old_vet_y As Double

        DistFromZero = System.Math.Sqrt((X_vettore1 * X_vettore1 + Y_vettore1 * Y_vettore1) * (X_vettore2 * X_vettore2 + Y_vettore2 * Y_vettore2))
        If DistFromZero < 0.000001 Then DistFromZero = 1.0#

        old_vet_y = (X_vettore1 * Y_vettore2 - X_vettore2 * Y_vettore1) / DistFromZero
        If System.Math.Abs(old_vet_y) < tolleranza Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the part of this polygon left of the infinite line from iniCuttingLine toward
    ''' endCuttingLine, using the normalized direction, or Nothing when fewer than three vertices
    ''' remain.
    ''' </summary>
    Public Function GetLeftPolygon(ByVal iniCuttingLine As Point2D, ByVal endCuttingLine As Point2D, Optional ByVal tolleranza_distanza As Double = 0.1) As Polygon2D
        Dim resultPoly As Polygon2D = Nothing
        Dim DirectionCuttingLine As Point2D
        DirectionCuttingLine = Geom.PointDifference(endCuttingLine, iniCuttingLine).Direction
        If Polygon2D.LeftPolygon(Me, iniCuttingLine.X, iniCuttingLine.Y, DirectionCuttingLine.X, DirectionCuttingLine.Y, resultPoly, , tolleranza_distanza) Then
            If resultPoly.Count > 2 Then Return resultPoly
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Mirror of GetLeftPolygon that keeps the right side of the same line, again returning Nothing
    ''' below three vertices.
    ''' </summary>
    Public Function GetRightPolygon(ByVal iniCuttingLine As Point2D, ByVal endCuttingLine As Point2D, Optional ByVal tolleranza_distanza As Double = 0.1) As Polygon2D
        Dim resultPoly As Polygon2D = Nothing
        Dim DirectionCuttingLine As Point2D
        DirectionCuttingLine = Geom.PointDifference(endCuttingLine, iniCuttingLine).Direction
        If Polygon2D.RightPolygon(Me, iniCuttingLine.X, iniCuttingLine.Y, DirectionCuttingLine.X, DirectionCuttingLine.Y, resultPoly, , tolleranza_distanza) Then
            If resultPoly.Count > 2 Then Return resultPoly
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Clips PoligonoIniziale against the line through the base point with the given direction and
    ''' returns the left side as a new closed polygon. outCuttedLength receives the total length of
    ''' its edges lying on the cut. Vertices are classified by a·x + b·y + c, where (a, b) is the
    ''' left normal of the direction, so positive means left. Along each edge, a left vertex is
    ''' kept, and the edge's meeting point with the line is added when the product of its end values
    ''' is at most tolleranza_distanza. Returns False only when nothing was kept.
    ''' </summary>
    Public Shared Function LeftPolygon(ByVal PoligonoIniziale As Polygon2D, _
                                         ByVal XpuntoBaseRettaDivisoria As Double, ByVal YpuntoBaseRettaDivisoria As Double, _
                                         ByVal XDirezioneRettaDivisoria As Double, ByVal YDirezioneRettaDivisoria As Double, _
                                         ByRef PoligonoASinistra As Polygon2D, Optional ByRef outCuttedLength As Double = 0.0#, _
                                         Optional ByVal tolleranza_distanza As Double = 0.1) As Boolean


        Dim pInterpoly As Point2D
        Dim p1 As Point2D
        Dim p2 As Point2D

        Dim a As Double
        Dim b As Double
        Dim c As Double

        Dim pos As Integer
        Dim pos_next As Integer

        Dim rettaTaglio As Point2D
        Dim rettaTaglio1 As Point2D

        Dim segnoDistanza() As Double

        Dim ret As Boolean
        Dim InterPointTagliato() As Integer

        'Il taglio avviene tramite una retta espressa dal punto di base e dal vettore Direzione di taglio.
        'Separa i punti a sinistra da quelli a destra della poligonale
        'ed inoltre calcola le intersezioni senza perdita di informazione.

        rettaTaglio = New Point2D(XpuntoBaseRettaDivisoria, YpuntoBaseRettaDivisoria)
        'Determino il secondo punto per individuare la retta.

        rettaTaglio1 = New Point2D(XpuntoBaseRettaDivisoria + 10.0# * XDirezioneRettaDivisoria, _
                                YpuntoBaseRettaDivisoria + 10.0# * YDirezioneRettaDivisoria)

        'Normale alla retta di taglio.
        pInterpoly = New Point2D(-YDirezioneRettaDivisoria, XDirezioneRettaDivisoria)
        'Equazione della retta ax + by + c =0
        a = pInterpoly.X
        b = pInterpoly.Y
        ' c makes the base point evaluate to 0. Example: base (0,2) with direction (1,0) gives a =
        ' 0, b = 1, c = -2, so a point's value is y - 2, positive above the line, which is its
        ' left side.
        c = -(a * XpuntoBaseRettaDivisoria + b * YpuntoBaseRettaDivisoria)

        ' Holds 1 at each output index produced as a cut point, and is sized for up to two output
        ' points per input edge.
        ReDim InterPointTagliato(PoligonoIniziale.Count * 2)

        'InterPointTagliato nella stessa posizione del PoligonoASinistra vale 1
        'se il punto e' un'intersezione con la retta di taglio.

        PoligonoASinistra = Nothing
        PoligonoASinistra = New Polygon2D

        ReDim segnoDistanza(PoligonoIniziale.Count)
        For pos = 0 To PoligonoIniziale.GetLastPoint
            pInterpoly = PoligonoIniziale.Item(pos)
            segnoDistanza(pos) = pInterpoly.X * a + pInterpoly.Y * b + c
            pInterpoly = Nothing
        Next
        segnoDistanza(UBound(segnoDistanza)) = segnoDistanza(0)
        For pos = 0 To PoligonoIniziale.GetLastPoint
            pos_next = PoligonoIniziale.GetNext(pos)
            p1 = New Point2D(PoligonoIniziale.Item(pos))
            p2 = New Point2D(PoligonoIniziale.Item(pos_next))

            'Un lato che giace sulla retta di taglio viene scartato.
            If Not (System.Math.Abs(segnoDistanza(pos)) < tolleranza_distanza AndAlso System.Math.Abs(segnoDistanza(pos_next)) < tolleranza_distanza) Then
                If segnoDistanza(pos) > tolleranza_distanza Then
                    PoligonoASinistra.AddPointTest(p1.X, p1.Y, tolleranza_distanza)
                End If
                If segnoDistanza(pos) * segnoDistanza(pos_next) <= tolleranza_distanza Then
                    Dim intersectPoint As Point2D = Nothing
                    If Geom.LineIntersection(rettaTaglio, rettaTaglio1, p1, p2, intersectPoint) Then
                        ' The closing edge's cut point can coincide with the first output point,
                        ' so it is also checked against the first vertex.
                        If pos = PoligonoIniziale.GetLastPoint Then
                            If PoligonoASinistra.AddPointTestFirstLast(intersectPoint.X, intersectPoint.Y, tolleranza_distanza) Then InterPointTagliato(PoligonoASinistra.GetLastPoint) = 1
                        Else
                            If PoligonoASinistra.AddPointTest(intersectPoint.X, intersectPoint.Y, tolleranza_distanza) Then InterPointTagliato(PoligonoASinistra.GetLastPoint) = 1
                        End If
                    End If
                End If
            End If
        Next
        outCuttedLength = 0.0#
        PoligonoASinistra.ClosePolygon()
        ' Example: the square (0,0),(4,0),(4,4),(0,4) cut with base (0,2) and direction (1,0) has
        ' values -2, -2, 2, 2. The output is (4,2),(4,4),(0,4),(0,2), with (4,2) and (0,2)
        ' flagged, and the wrap-around edge between those two gives outCuttedLength = 4.
        If PoligonoASinistra.Count > 0 Then
            For pos = 0 To PoligonoASinistra.GetLastPoint
                pos_next = PoligonoASinistra.GetNext(pos)
                If InterPointTagliato(pos) = 1 And InterPointTagliato(pos_next) = 1 Then
                    'Lato sulla retta di taglio.
                    outCuttedLength += Geom.Distance(PoligonoASinistra.Item(pos), PoligonoASinistra.Item(pos_next))
                End If
            Next
            ret = True
        Else
            ret = False
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The right side is computed as the left side of the same line with the direction reversed,
    ''' which negates a and b and so swaps the signs of all vertex values.
    ''' </summary>
    Public Shared Function RightPolygon(ByVal PoligonoIniziale As Polygon2D, _
                                        ByVal XpuntoBaseRettaDivisoria As Double, ByVal YpuntoBaseRettaDivisoria As Double, _
                                        ByVal XDirezioneRettaDivisoria As Double, ByVal YDirezioneRettaDivisoria As Double, _
                                        ByRef PoligonoADestra As Polygon2D, Optional ByRef outCuttedLength As Double = 0.0#, _
                                        Optional ByVal tolleranza_distanza As Double = 0.1) As Boolean
        Dim ret As Boolean
        ret = LeftPolygon(PoligonoIniziale, XpuntoBaseRettaDivisoria, YpuntoBaseRettaDivisoria, -XDirezioneRettaDivisoria, -YDirezioneRettaDivisoria, PoligonoADestra, outCuttedLength, tolleranza_distanza)
        Return ret
    End Function
    ''' <summary>
    ''' Cuts PoligonoIniziale with the finite segment A–B and returns the pieces left of A→B in
    ''' PoligoniASinistra, 1-based with slot 0 unused. With no vertex strictly right it returns
    ''' IsAllToLeftSide and the original as the only piece; with every vertex right it returns
    ''' IsAllToRightSide and leaves the array as passed. Otherwise each piece starts from the unused
    ''' left vertex farthest from the line. Walks forward and backward reach the first right-side
    ''' vertices, and a piece is built only when both crossing points lie on A–B within |AB|/1000.
    ''' </summary>
    Public Shared Function LeftSplitPolygon(ByRef PoligonoIniziale As Polygon2D, _
                                                     ByVal XaRettaDivisoria As Double, ByVal YaRettaDivisoria As Double, _
                                                     ByVal XbRettaDivisoria As Double, ByVal YbRettaDivisoria As Double, _
                                                     ByRef PoligoniASinistra() As Polygon2D, Optional ByRef outCuttedLength As Double = 0.0#) As enSplitResultConstants

        Dim a As Double
        Dim b As Double
        Dim c As Double

        Dim pos As Integer

        Dim intersectionPoint As Point2D = Nothing
        Dim intersectionPointI As Point2D = Nothing
        Dim intersectionPointF As Point2D = Nothing

        Dim rettaTaglio As Point2D
        Dim rettaTaglioF As Point2D

        Dim InterPointTagliato() As Integer

        Dim DirectionVX As Double
        Dim DirectionVY As Double

        Dim tolleranza_distanza As Double

        Dim InterceptPoint() As Double
        Dim gia_usato() As Boolean

        Dim posCurrentSegment As Integer
        Dim posNextSegmentInter As Integer
        Dim posCurrentPolySplit As Integer

        Dim resultSplit As enSplitResultConstants

        Dim CurrentFPolygon As Boolean
        Dim OpenContinue_The_Cutting As Boolean

        Dim IntersectF As Boolean
        Dim sBaseSwap As Double

        Dim NextSegmentInter As Integer

        Dim todoNextFirst As Boolean
        Dim countPoligoniGivers As Integer
        Dim NextPos As Integer
        Dim tempMinPos As Integer

        Dim dentroTaglio As Boolean
        Dim xUltimaInter As Double
        Dim yUltimaInter As Double

        'Il taglio avviene tramite la retta passante per i punti A e B.
        'Separa i punti a sinistra da quelli a destra della poligonale
        'ed inoltre calcola le intersezioni SENZA perdita di informazione.

        'punto base
        rettaTaglio = New Point2D(XaRettaDivisoria, YaRettaDivisoria)
        'secondo punto
        rettaTaglioF = New Point2D(XbRettaDivisoria, YbRettaDivisoria)
        'Vettore
        DirectionVX = XbRettaDivisoria - XaRettaDivisoria
        DirectionVY = YbRettaDivisoria - YaRettaDivisoria
        a = -DirectionVY
        b = DirectionVX
        c = -(a * XaRettaDivisoria + b * YaRettaDivisoria)

        ' The tolerance scales with the cutting segment: a segment 50 long accepts intersections
        ' within 0.05 of it.
        tolleranza_distanza = Geom.Distance(XaRettaDivisoria, YaRettaDivisoria, XbRettaDivisoria, YbRettaDivisoria) / 1000.0#
        ReDim InterPointTagliato(PoligonoIniziale.Count * 2)
        ReDim InterceptPoint(PoligonoIniziale.Count)
        ReDim gia_usato(PoligonoIniziale.GetLastPoint)

        outCuttedLength = 0.0#
        'Verifico il segno delle distanze dalla retta.
        OpenContinue_The_Cutting = True
        CurrentFPolygon = True
        ' InterceptPoint holds each vertex's signed line value. Right-side vertices, with negative
        ' values, are marked used up front, so they are never chosen as seeds or copied into a
        ' piece; vertices exactly on the line count as left here.
        For pos = 0 To PoligonoIniziale.GetLastPoint
            InterceptPoint(pos) = PoligonoIniziale(pos) * a + PoligonoIniziale.Y(pos) * b + c
            If InterceptPoint(pos) < 0.0# Then
                'A destra della retta.
                gia_usato(pos) = True
                CurrentFPolygon = False
            Else
                OpenContinue_The_Cutting = False
            End If
        Next
        InterceptPoint(UBound(InterceptPoint)) = InterceptPoint(0)
        If OpenContinue_The_Cutting Then
            'Poligono tutto a destra del taglio
            resultSplit = enSplitResultConstants.IsAllToRightSide
        ElseIf CurrentFPolygon Then
            'Poligono tutto a sinistra del taglio
            resultSplit = enSplitResultConstants.IsAllToLeftSide
            ReDim PoligoniASinistra(1)
            PoligoniASinistra(1) = PoligonoIniziale
        Else

            ' Each pass builds at most one left piece, and the loop ends when no unused vertex
            ' with a positive value remains.
            Do
                'Scelgo il punto non ancora usato piu' lontano a sinistra della retta.
                OpenContinue_The_Cutting = False
                IntersectF = False
                todoNextFirst = False
                sBaseSwap = 0.0#
                For pos = 0 To PoligonoIniziale.GetLastPoint
                    ' sBaseSwap starts at 0, so only strictly positive values qualify, and taking
                    ' the maximum picks the vertex farthest left of the line.
                    If gia_usato(pos) = False AndAlso sBaseSwap < InterceptPoint(pos) Then
                        sBaseSwap = InterceptPoint(pos)
                        posCurrentSegment = pos
                        todoNextFirst = True
                    End If
                Next
                If todoNextFirst = False Then Exit Do
                gia_usato(posCurrentSegment) = True

                todoNextFirst = False
                'Cerco in avanti il primo punto a destra della retta.
                posCurrentPolySplit = posCurrentSegment
                ' Forward walk from the seed, marking vertices used, up to the first right-side
                ' vertex. NextPos trails one step behind, so the edge NextPos→posCurrentPolySplit
                ' crosses the line and yields the exit point F.
                Do
                    NextPos = posCurrentPolySplit
                    posCurrentPolySplit = PoligonoIniziale.GetNext(posCurrentPolySplit)
                    gia_usato(posCurrentPolySplit) = True

                    If InterceptPoint(posCurrentPolySplit) < 0.0# Then
                        todoNextFirst = True
                        Exit Do
                    End If
                Loop While posCurrentPolySplit <> posCurrentSegment

                IntersectF = False
                If todoNextFirst AndAlso _
                   Geom.LineIntersection(rettaTaglio, rettaTaglioF, _
                                         PoligonoIniziale.Item(posCurrentPolySplit), _
                                         PoligonoIniziale.Item(NextPos), intersectionPointF) AndAlso _
                   Geom.IsOnSegment(rettaTaglio.X, rettaTaglio.Y, _
                                    rettaTaglioF.X, rettaTaglioF.Y, _
                                    intersectionPointF.X, intersectionPointF.Y, tolleranza_distanza) Then
                    'Il taglio incrocia il lato all'interno del segmento di taglio.
                    IntersectF = True
                End If

                'Cerco all'indietro il primo punto a destra della retta.
                todoNextFirst = False
                tempMinPos = posCurrentSegment
                ' Backward walk from the seed to the first right-side vertex; the edge
                ' tempMinPos→posNextSegmentInter yields the entry point I.
                Do
                    If IntersectF = False Then Exit Do

                    posNextSegmentInter = tempMinPos
                    tempMinPos = PoligonoIniziale.GetPrev(tempMinPos)
                    gia_usato(tempMinPos) = True

                    If InterceptPoint(tempMinPos) < 0.0# Then
                        todoNextFirst = True
                        Exit Do
                    End If
                Loop While posCurrentPolySplit <> posCurrentSegment

                OpenContinue_The_Cutting = False
                If todoNextFirst AndAlso _
                   Geom.LineIntersection(rettaTaglio, rettaTaglioF, _
                                         PoligonoIniziale.Item(tempMinPos), _
                                         PoligonoIniziale.Item(posNextSegmentInter), intersectionPointI) AndAlso _
                   Geom.IsOnSegment(rettaTaglio.X, rettaTaglio.Y, _
                                    rettaTaglioF.X, rettaTaglioF.Y, _
                                    intersectionPointI.X, intersectionPointI.Y, tolleranza_distanza) Then
                    OpenContinue_The_Cutting = True
                End If

                ' Each pass sets the result afresh, so the returned value reflects the last pass:
                ' InvalidSplitSegment when its crossings were missing or off the segment,
                ' NormalSplit when it built a piece.
                resultSplit = enSplitResultConstants.InvalidSplitSegment
                If Not (OpenContinue_The_Cutting And IntersectF) Then Continue Do

                'Trovati due punti di taglio validi: creo un nuovo poligono.
                countPoligoniGivers = countPoligoniGivers + 1
                ' The output array is 1-based: the first piece creates it with upper bound 1, and
                ' later pieces extend it with ReDim Preserve.
                If countPoligoniGivers = 1 Then
                    ReDim PoligoniASinistra(countPoligoniGivers)
                Else
                    ReDim Preserve PoligoniASinistra(countPoligoniGivers)
                End If

                PoligoniASinistra(countPoligoniGivers) = New Polygon2D
                PoligoniASinistra(countPoligoniGivers).AddPoint(intersectionPointI.X, intersectionPointI.Y)

                ' The piece is laid out as I, then the vertices from posNextSegmentInter forward
                ' through NextPos, then F.
                pos = posNextSegmentInter
                Do
                    PoligoniASinistra(countPoligoniGivers).AddPoint(PoligonoIniziale(pos), PoligonoIniziale.Y(pos))
                    pos = PoligonoIniziale.GetNext(pos)
                    If pos = NextPos Then
                        PoligoniASinistra(countPoligoniGivers).AddPoint(PoligonoIniziale(pos), PoligonoIniziale.Y(pos))
                        Exit Do
                    End If
                Loop While pos <> posNextSegmentInter

                PoligoniASinistra(countPoligoniGivers).AddPoint(intersectionPointF.X, intersectionPointF.Y)
                xUltimaInter = intersectionPointF.X
                yUltimaInter = intersectionPointF.Y

                'Percorro il resto del bordo a destra aggiungendo i punti a sinistra e le intersezioni.
                dentroTaglio = True
                NextSegmentInter = PoligonoIniziale.GetNext(NextPos)
                Do
                    pos = NextSegmentInter
                    NextSegmentInter = PoligonoIniziale.GetNext(NextSegmentInter)
                    If NextSegmentInter = posNextSegmentInter Then Exit Do

                    If InterceptPoint(pos) > 0.0# And Not gia_usato(pos) Then
                        gia_usato(pos) = True
                        dentroTaglio = False
                        PoligoniASinistra(countPoligoniGivers).AddPoint(PoligonoIniziale(pos), PoligonoIniziale.Y(pos))
                    End If

                    If InterceptPoint(pos) * InterceptPoint(NextSegmentInter) <= 0.0# AndAlso _
                       Geom.LineIntersection(rettaTaglio, rettaTaglioF, _
                                             PoligonoIniziale.Item(pos), _
                                             PoligonoIniziale.Item(NextSegmentInter), intersectionPoint) Then
                        PoligoniASinistra(countPoligoniGivers).AddPoint(intersectionPoint.X, intersectionPoint.Y)
                        If dentroTaglio Then
                            outCuttedLength += Geom.Distance(xUltimaInter, yUltimaInter, intersectionPoint.X, intersectionPoint.Y)
                        End If
                        xUltimaInter = intersectionPoint.X
                        yUltimaInter = intersectionPoint.Y
                        dentroTaglio = Not dentroTaglio
                    End If

                    If InterceptPoint(NextSegmentInter) > 0.0# And Not gia_usato(NextSegmentInter) Then
                        gia_usato(NextSegmentInter) = True
                        dentroTaglio = False
                        PoligoniASinistra(countPoligoniGivers).AddPoint(PoligonoIniziale(NextSegmentInter), PoligonoIniziale.Y(NextSegmentInter))
                    End If
                Loop While NextSegmentInter <> posNextSegmentInter

                PoligoniASinistra(countPoligoniGivers).ClosePolygon()
                resultSplit = enSplitResultConstants.NormalSplit

                ' Closing stretch of the cut, from the last crossing back to the entry point I.
                outCuttedLength += Geom.Distance(xUltimaInter, yUltimaInter, intersectionPointI.X, intersectionPointI.Y)
            Loop
        End If
        Return resultSplit
    End Function
    ''' <summary>
    ''' Joins two rings into one outline through a bridge between P1's vertex v1 and p2's vertex v2.
    ''' Example: P1 = [A,B,C] with v1 = 0 and p2 = [D,E] with v2 = 1 give A,B,C,A,E,D,E,A. Points
    ''' within 0.5 of the previous one are dropped. An index beyond either polygon's last vertex
    ''' returns without touching result; otherwise result is created, or cleared and reused.
    ''' </summary>
    Public Shared Sub AppendPolygon(ByVal P1 As Polygon2D, ByVal v1 As Integer, _
                                    ByVal p2 As Polygon2D, ByVal v2 As Integer, _
                                    ByRef result As Polygon2D)
        Dim v1c As Integer


        If v1 > P1.GetLastPoint Then Exit Sub

        If v2 > p2.GetLastPoint Then Exit Sub


        If result Is Nothing Then
            result = New Polygon2D
        Else
            result.Clear()
        End If



        v1c = v1
        Do
            result.AddPointTest(P1(v1c), P1.Y(v1c), 0.5)
            v1c = P1.GetNext(v1c)
        Loop While v1c <> v1

        result.AddPointTest(P1(v1), P1.Y(v1), 0.5)

        v1c = v2
        Do
            result.AddPointTest(p2(v1c), p2.Y(v1c), 0.5)
            v1c = p2.GetNext(v1c)
        Loop While v1c <> v2

        result.AddPointTest(p2(v2), p2.Y(v2), 0.5)
        result.AddPointTest(P1(v1), P1.Y(v1), 0.5)
        result.ClosePolygon()

    End Sub
    ''' <summary>
    ''' Keeps the part of p on or above the horizontal line y = Ybase. ResultPolygon copies the
    ''' vertices and inserts the crossing point after each edge that strictly crosses the line.
    ''' tipoCross tags each entry: -1 for an ordinary vertex, -2 for a crossing point or a vertex
    ''' exactly on the line. When no edge crosses, result stays empty and the function returns
    ''' False.
    ''' </summary>
    Public Shared Function UpPolygon(ByVal p As Polygon2D, ByVal Ybase As Double, ByRef result As Polygon2D) As Boolean

        Dim p1 As Point2D
        Dim p2 As Point2D
        Dim p3 As Point2D
        Dim p4 As Point2D
        Dim tipoCross() As Integer
        Dim pos As Integer
        Dim intersectionP As Point2D = Nothing
        Dim dist As Double
        Dim passoPrimo As Integer
        Dim i_res As Boolean
        Dim countBreak As Integer
        Dim maxPos As Integer
        Dim twist As Boolean
        Dim polCopia As Polygon2D
        Dim ResultPolygon As Polygon2D

        twist = True
        intersectionP = Nothing

        If result Is Nothing Then result = New Polygon2D

        result.Clear()

        polCopia = New Polygon2D()
        polCopia.CopySelf(p)

        p3 = New Point2D(0, Ybase)
        p4 = New Point2D(100, Ybase)

        ResultPolygon = New Polygon2D()
        ReDim tipoCross(0)
        For pos = 0 To polCopia.GetLastPoint
            p1 = polCopia.Item(pos)
            p2 = polCopia.Item(polCopia.GetNext(pos))

            'Inserisco I vertici originali e gli eventuali Punti di Intersezione.
            ResultPolygon.AddPoint(p1.X, p1.Y)
            passoPrimo = ResultPolygon.Count - 1
            ReDim Preserve tipoCross(passoPrimo)
            tipoCross(passoPrimo) = -1

            ' A strict sign change means the edge crosses the line between its ends; a vertex
            ' lying exactly on the line is tagged by the next branch instead.
            If (p1.Y - Ybase) * (p2.Y - Ybase) < 0.0# Then
                'Se il primo e il secondo punto stanno sopra e sotto.
                countBreak = countBreak + 1
                i_res = Geom.LineIntersection(p1, p2, p3, p4, intersectionP)
                ResultPolygon.AddPoint(intersectionP.X, intersectionP.Y)
                passoPrimo = ResultPolygon.Count - 1
                ReDim Preserve tipoCross(passoPrimo)
                tipoCross(passoPrimo) = -2
            ElseIf p1.Y = Ybase Then
                'altrimenti se giace sulla retta, accodo cmq il punto senza intersezione.
                tipoCross(passoPrimo) = -2
            End If
        Next
        ResultPolygon.ClosePolygon()

        If countBreak = 0 Then
            polCopia = Nothing
            ResultPolygon = Nothing
            twist = False
            GoTo pipppp
        End If

        'Ora prendo il punto sulla retta con la x minima.
        dist = 1.0E+30
        For pos = 0 To polCopia.Count - 1
            If tipoCross(pos) = -2 Then
                If ResultPolygon(pos) < dist Then
                    maxPos = pos
                    dist = ResultPolygon(pos)
                End If
            End If
        Next
        'Poi raccolgo a cominciare da tale punto la successione di tutti i punti sopra la linea orizzontale
        'e di quelli che giacciono sulla retta.
        passoPrimo = maxPos
        ' Walks the full ring once from the tagged entry with the smallest x, keeping tagged
        ' entries and those strictly above Ybase, so vertices exactly on the line survive through
        ' their tag.
        Do
            p3 = ResultPolygon.Item(passoPrimo)
            If tipoCross(passoPrimo) = -2 Then
                result.AddPoint(p3.X, p3.Y)
            Else

                If p3.Y > Ybase Then result.AddPoint(p3.X, p3.Y)
            End If
            passoPrimo = ResultPolygon.GetNext(passoPrimo)
        Loop While passoPrimo <> maxPos
        result.ClosePolygon()

        polCopia = Nothing
        ResultPolygon = Nothing
pipppp:
        Return twist
    End Function

    ''' <summary>
    ''' Rebuilds pol, dropping each vertex within tolerance of the previously kept one and then the
    ''' last one too if it is within tolerance of the first. The caller's reference is replaced with
    ''' the new closed polygon, and a minimum distance of 0 selects 0.5. Example at 0.5:
    ''' (0,0),(0.2,0),(3,0),(3,3),(0,0.1) becomes (0,0),(3,0),(3,3). pol needs at least one vertex.
    ''' </summary>
    Public Shared Function RemoveDoublePoints(ByRef pol As Polygon2D, Optional ByVal disanzaMinima As Double = 0) As Boolean
        '++ RemoveDoublePoints
        '   DESCR   : Cancella i punti troppo vicini
        '   IN      : ref pol      polilinea da controllare
        '           : disanzaMinima  se non specificato verra assegnato 0.5
        '                           riferito all'unita di misura (m,mm)della polilinea)
        '++ ED
        Dim pos As Integer
        Dim last_pos As Integer
        Dim polTemp As Polygon2D
        Dim tolleranza As Double
        If disanzaMinima = 0 Then
            tolleranza = 0.5
        Else
            tolleranza = disanzaMinima
        End If

        polTemp = New Polygon2D
        last_pos = pol.GetLastPoint

        'aggiungo il primo punto senza controllo distanza
        polTemp.AddPoint(pol(0), pol.Y(0))
        For pos = 1 To last_pos
            polTemp.AddPointTest(pol(pos), pol.Y(pos), tolleranza)
        Next

        last_pos = polTemp.GetLastPoint()
        If Geom.Distance(polTemp.Item(0), polTemp.Item(last_pos)) < tolleranza Then
            polTemp.Remove(last_pos)
        End If

        polTemp.ClosePolygon()
        'copio il nuovo poligono pulito in pol
        pol = Nothing
        pol = polTemp
        polTemp = Nothing
    End Function

    ''' <summary>
    ''' Swapping A and B reverses the segment's direction, so LeftSplitPolygon's left side becomes
    ''' this segment's right side, with the same segment and tolerance.
    ''' </summary>
    Public Shared Function RightSplitPolygon(ByRef PoligonoIniziale As Polygon2D, _
                                             ByVal XaRettaDivisoria As Double, ByVal YaRettaDivisoria As Double, _
                                             ByVal XbRettaDivisoria As Double, ByVal YbRettaDivisoria As Double, _
                                             ByRef PoligoniADestra() As Polygon2D, Optional ByRef outCuttedLength As Double = 0.0#) As enSplitResultConstants
        Dim RisultFunzSplit As enSplitResultConstants
        'inverto a e b: il punto A diventa B e il punto B diventa A.
        RisultFunzSplit = LeftSplitPolygon(PoligonoIniziale, _
                                            XbRettaDivisoria, YbRettaDivisoria, _
                                            XaRettaDivisoria, YaRettaDivisoria, _
                                            PoligoniADestra, outCuttedLength)
        Return RisultFunzSplit
    End Function


    ''' <summary>
    ''' Splits with the infinite line into both sides at once: positive vertices go left, negative
    ''' ones right, and the crossing point of each edge whose end values have a product of at most 0
    ''' goes to both. A vertex exactly on the line therefore reaches both pieces as a crossing point
    ''' of its edges rather than as itself. Consecutive points within 0.1 are merged. Returns True
    ''' if either side received any vertex.
    ''' </summary>
    Public Shared Function SplitPolygon(ByRef PoligonoIniziale As Polygon2D, _
                                             ByVal XpuntoBaseRettaDivisoria As Double, ByVal YpuntoBaseRettaDivisoria As Double, _
                                             ByVal XDirezioneRettaDivisoria As Double, ByVal YDirezioneRettaDivisoria As Double, _
                                             ByRef PoligonoASinistra As Polygon2D, _
                                             ByRef PoligonoADestra As Polygon2D) As Boolean

        Dim a As Double
        Dim b As Double
        Dim c As Double

        Dim pos As Integer
        Dim pos_next As Integer

        Dim intersectionPoint As Point2D = Nothing

        Dim rettaTaglio As Point2D
        Dim rettaTaglio1 As Point2D

        Dim segnoDistanza() As Double

        'Il taglio avviene tramite una retta espressa dal punto di base e dal vettore Direzione di taglio.
        'Separa i punti a sinistra da quelli a destra della poligonale
        'ed inoltre calcola le intersezioni senza perdita di informazione.

        rettaTaglio = New Point2D(XpuntoBaseRettaDivisoria, YpuntoBaseRettaDivisoria)
        'Determino il secondo punto per individuare la retta.

        rettaTaglio1 = New Point2D(XpuntoBaseRettaDivisoria + 10.0# * XDirezioneRettaDivisoria, _
                                YpuntoBaseRettaDivisoria + 10.0# * YDirezioneRettaDivisoria)

        'Normale alla retta di taglio.
        intersectionPoint = New Point2D(-YDirezioneRettaDivisoria, XDirezioneRettaDivisoria)

        'Equazione della retta ax + by + c =0
        a = intersectionPoint.X
        b = intersectionPoint.Y
        c = -(a * XpuntoBaseRettaDivisoria + b * YpuntoBaseRettaDivisoria)

        PoligonoASinistra = Nothing
        PoligonoASinistra = New Polygon2D
        PoligonoADestra = Nothing
        PoligonoADestra = New Polygon2D

        ReDim segnoDistanza(PoligonoIniziale.Count)
        For pos = 0 To PoligonoIniziale.GetLastPoint
            intersectionPoint = PoligonoIniziale.Item(pos)
            segnoDistanza(pos) = intersectionPoint.X * a + intersectionPoint.Y * b + c
            intersectionPoint = Nothing
        Next
        segnoDistanza(UBound(segnoDistanza)) = segnoDistanza(0)
        intersectionPoint = Nothing
        For pos = 0 To PoligonoIniziale.GetLastPoint
            pos_next = PoligonoIniziale.GetNext(pos)
            Dim PoligonoDiInterescioneSinistra As Point2D
            Dim PoligonoDiInterescioneDestra As Point2D
            PoligonoDiInterescioneSinistra = New Point2D(PoligonoIniziale.Item(pos))
            PoligonoDiInterescioneDestra = New Point2D(PoligonoIniziale.Item(pos_next))

            ' Exactly zero counts for neither side here, unlike LeftPolygon, which uses
            ' tolleranza_distanza.
            If segnoDistanza(pos) > 0.0# Then
                PoligonoASinistra.AddPointTest(PoligonoDiInterescioneSinistra.X, PoligonoDiInterescioneSinistra.Y, 0.1)
            ElseIf segnoDistanza(pos) < 0.0# Then
                PoligonoADestra.AddPointTest(PoligonoDiInterescioneSinistra.X, PoligonoDiInterescioneSinistra.Y, 0.1)
            End If
            If segnoDistanza(pos) * segnoDistanza(pos_next) <= 0.0# Then
                If Geom.LineIntersection(rettaTaglio, rettaTaglio1, PoligonoDiInterescioneSinistra, PoligonoDiInterescioneDestra, intersectionPoint) Then
                    PoligonoASinistra.AddPointTest(intersectionPoint.X, intersectionPoint.Y, 0.1)
                    PoligonoADestra.AddPointTest(intersectionPoint.X, intersectionPoint.Y, 0.1)
                End If
            End If
        Next

        PoligonoASinistra.ClosePolygon()
        PoligonoADestra.ClosePolygon()
        If PoligonoASinistra.Count() > 0 Or PoligonoADestra.Count() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Cuts p by the line through puntoBase with direction direzione into Pleft and PRight, which
    ''' must already exist since they are cleared, not created. A rotated copy makes the cut
    ''' horizontal, and crossing points are inserted and tagged as in UpPolygon; the copy is then
    ''' rotated back. Both sides are collected from the tagged point with the smallest rotated x:
    ''' cut points go to both, other vertices to the side of puntoBase→puntoBase+500·direzione they
    ''' lie on. Returns False, with both outputs empty, when no edge crosses.
    ''' </summary>
    Public Shared Function TroncaPolygon(ByRef p As Polygon2D, _
                                         ByRef puntoBase As Point2D, ByRef direzione As Point2D, _
                                         ByRef Pleft As Polygon2D, ByRef PRight As Polygon2D) As Boolean
        Dim pos As Integer
        Dim p1 As Point2D
        Dim p2 As Point2D
        Dim p3 As Point2D
        Dim p4 As Point2D
        Dim interPoint As Point2D
        Dim passoPrimo As Integer
        Dim i_res As Boolean
        Dim ang As Double
        Dim co As Double
        Dim y As Double
        Dim si As Double
        Dim PRuotato As Polygon2D
        Dim polTagliato As Polygon2D
        Dim tipoCross() As Integer

        Dim countBreak As Integer
        Dim maxPos As Integer

        Dim double_cut As Boolean
        Dim twist As Boolean
        Dim min_dist As Double

        twist = True
        PRuotato = New Polygon2D
        double_cut = False
        Pleft.Clear()
        PRight.Clear()
        PRuotato = New Polygon2D(p)
        ' A direction with |y| up to 1e-4 is treated as already horizontal, and the original
        ' coordinates are used unrotated.
        If System.Math.Abs(direzione.Y) > 0.0001 Then
            'Ruoto il poligono in modo che la retta di taglio sia orizzontale.
            ang = direzione.PreciseAngle
            co = System.Math.Cos(ang)
            si = System.Math.Sin(ang)
            ' The base point's ordinate after the same transform Rotate applies (ny = -x·sin +
            ' y·cos), so in the rotated frame the horizontal line at y passes through the rotated
            ' base point.
            y = (-puntoBase.X * si) + (puntoBase.Y * co)
            PRuotato.Rotate(ang)
            double_cut = True
        Else
            y = puntoBase.Y
        End If
        p3 = New Point2D(0, y)
        p4 = New Point2D(100, y)
        polTagliato = New Polygon2D()
        ReDim tipoCross(0)
        interPoint = Nothing
        p1 = New Point2D
        p2 = New Point2D
        For pos = 0 To PRuotato.Count - 1
            p1.X = PRuotato(pos)
            p1.Y = PRuotato.Y(pos)
            p2.X = PRuotato(PRuotato.GetNext(pos))
            p2.Y = PRuotato.Y(PRuotato.GetNext(pos))

            'Inserisco I vertici originali e gli eventuali punti di intersezione.
            polTagliato.AddPoint(p1.X, p1.Y)
            passoPrimo = polTagliato.Count - 1
            ReDim Preserve tipoCross(passoPrimo)
            tipoCross(passoPrimo) = -1

            If (p1.Y - y) * (p2.Y - y) < 0.0# Then
                'Se il primo e il secondo punto stanno sopra e sotto.
                countBreak = countBreak + 1

                i_res = Geom.LineIntersection(p1, p2, p3, p4, interPoint)
                polTagliato.AddPoint(interPoint.X, interPoint.Y)
                passoPrimo = polTagliato.Count - 1
                ReDim Preserve tipoCross(passoPrimo)
                tipoCross(passoPrimo) = -2
            ElseIf p1.Y = y Then
                'altrimenti se giace sulla retta accodo cmq il punto senza intersezione.
                tipoCross(passoPrimo) = -2
            End If
        Next
        polTagliato.ClosePolygon()
        If countBreak = 0 Then
            PRuotato = Nothing
            polTagliato = Nothing
            twist = False
        Else
            'Cerco il punto sulla retta con la x minima.
            min_dist = 1.0E+30
            For pos = 0 To PRuotato.Count - 1
                ' The start is chosen by x in the rotated frame, before polTagliato is rotated
                ' back.
                If tipoCross(pos) = -2 AndAlso polTagliato(pos) < min_dist Then
                    maxPos = pos
                    min_dist = polTagliato(pos)
                End If
            Next

            ' Rotating by -ang brings every point, including the inserted crossing points, back to
            ' the original frame, where the side tests below use the unrotated line.
            If double_cut Then
                polTagliato.Rotate(-ang)
            End If
            p1.X = puntoBase.X
            p1.Y = puntoBase.Y
            p2.X = puntoBase.X + 500.0# * direzione.X
            p2.Y = puntoBase.Y + 500.0# * direzione.Y
            passoPrimo = maxPos
            Do

                p3.X = polTagliato(passoPrimo)
                p3.Y = polTagliato.Y(passoPrimo)
                If tipoCross(passoPrimo) = -2 Then
                    Pleft.AddPoint(polTagliato(passoPrimo), polTagliato.Y(passoPrimo))
                ElseIf Geom.IsPointPLeftOfSegmentAB(p3, p1, p2) Then
                    Pleft.AddPoint(polTagliato(passoPrimo), polTagliato.Y(passoPrimo))
                End If
                passoPrimo = polTagliato.GetNext(passoPrimo)
            Loop While passoPrimo <> maxPos

            passoPrimo = maxPos
            Do
                p3.X = polTagliato(passoPrimo)
                p3.Y = polTagliato.Y(passoPrimo)

                If tipoCross(passoPrimo) = -2 Then
                    PRight.AddPoint(polTagliato(passoPrimo), polTagliato.Y(passoPrimo))
                ElseIf Geom.IsPointPRightOfSegmentAB(p3, p1, p2) Then
                    PRight.AddPoint(polTagliato(passoPrimo), polTagliato.Y(passoPrimo))
                End If
                passoPrimo = polTagliato.GetNext(passoPrimo)
            Loop While passoPrimo <> maxPos

            PRight.ClosePolygon()
            Pleft.ClosePolygon()

            PRuotato = Nothing
            polTagliato = Nothing
        End If

        Return twist
    End Function

    ''' <summary>
    ''' Offsets every edge by Offset along a normal and returns the polygon formed by the
    ''' intersections of consecutive offset edges, one per vertex whenever those lines meet. The
    ''' normal's turn direction is chosen from the orientation. A 2-vertex input is treated as a
    ''' segment and translated along its unit normal. resultPolygon is created if Nothing, otherwise
    ''' cleared and reused; returns True if any vertex was produced.
    ''' </summary>
    Public Shared Function PolygonOffset(ByVal p As Polygon2D, ByVal Offset As Double, ByRef resultPolygon As Polygon2D) As Boolean
        If resultPolygon Is Nothing Then resultPolygon = New Polygon2D
        resultPolygon.Clear()

        Dim ip As Integer
        Dim ipPrev As Integer
        Dim ipNext As Integer
        Dim [Module] As Double
        Dim XVertex1_1 As Double
        Dim XVertex1_2 As Double
        Dim XVertex2_1 As Double
        Dim YVertex1_1 As Double
        Dim YVertex1_2 As Double
        Dim YVertex2_1 As Double
        Dim X1_1 As Double
        Dim X1_2 As Double
        Dim X2_1 As Double
        Dim X2_2 As Double
        Dim Y1_1 As Double
        Dim Y1_2 As Double
        Dim Y2_1 As Double
        Dim Y2_2 As Double
        Dim Vx1 As Double
        Dim Vy1 As Double
        Dim Vx2 As Double
        Dim Vy2 As Double
        Dim TempOrarioRif As Double
        Dim isOrarioRif As Boolean
        Dim puntoIntersezione As Point2D

        'verifico il verso di rotazione del poligono.
        isOrarioRif = p.IsClockWiseOrder

        If p.Count = 2 Then
            Dim p1 As Point2D
            Dim p2 As Point2D
            Dim orto As Point2D
            p1 = New Point2D(p(0), p.Y(0))
            p2 = New Point2D(p(1), p.Y(1))

            If isOrarioRif Then
                orto = Geom.PointRealProduct(-Offset, Geom.PointDifference(p1, p2).Direction.Orto)
            Else
                orto = Geom.PointRealProduct(+Offset, Geom.PointDifference(p1, p2).Direction.Orto)
            End If
            p1.Pan(orto)
            p2.Pan(orto)
            resultPolygon.Add(p1)
            resultPolygon.Add(p2)
        Else
            For ip = 0 To p.GetLastPoint
                ipNext = p.GetNext(ip)
                ipPrev = p.GetPrev(ip)
                'Coordinate del vertice, del precedente e del successivo.
                XVertex1_1 = p(ip)
                YVertex1_1 = p.Y(ip)
                XVertex1_2 = p(ipPrev)
                YVertex1_2 = p.Y(ipPrev)
                XVertex2_1 = p(ipNext)
                YVertex2_1 = p.Y(ipNext)
                'Versori dei due lati.
                Vx1 = XVertex1_2 - XVertex1_1
                Vy1 = YVertex1_2 - YVertex1_1
                [Module] = System.Math.Sqrt(Vx1 * Vx1 + Vy1 * Vy1)
                Vx1 = Vx1 / [Module]
                Vy1 = Vy1 / [Module]
                Vx2 = XVertex1_1 - XVertex2_1
                Vy2 = YVertex1_1 - YVertex2_1
                [Module] = System.Math.Sqrt(Vx2 * Vx2 + Vy2 * Vy2)
                Vx2 = Vx2 / [Module]
                Vy2 = Vy2 / [Module]
                '
                '   Valuto il verso di rotazione dei lati (rif)
                If isOrarioRif Then
                    TempOrarioRif = Vx1
                    Vx1 = Vy1
                    Vy1 = -TempOrarioRif
                    TempOrarioRif = Vx2
                    Vx2 = Vy2
                    Vy2 = -TempOrarioRif
                Else
                    TempOrarioRif = Vx1
                    Vx1 = -Vy1
                    Vy1 = TempOrarioRif
                    TempOrarioRif = Vx2
                    Vx2 = -Vy2
                    Vy2 = TempOrarioRif
                End If
                '   calcola traccia della linea
                X1_2 = XVertex1_2 + Offset * Vx1
                Y1_2 = YVertex1_2 + Offset * Vy1
                X1_1 = XVertex1_1 + Offset * Vx1
                Y1_1 = YVertex1_1 + Offset * Vy1
                X2_2 = XVertex2_1 + Offset * Vx2
                Y2_2 = YVertex2_1 + Offset * Vy2
                X2_1 = XVertex1_1 + Offset * Vx2
                Y2_1 = YVertex1_1 + Offset * Vy2
                '   calcola intersezione
                puntoIntersezione = Nothing
                If Geom.LineIntersection(New Point2D(X1_2, Y1_2), New Point2D(X1_1, Y1_1), _
                                         New Point2D(X2_2, Y2_2), New Point2D(X2_1, Y2_1), puntoIntersezione) Then
                    resultPolygon.AddPoint(puntoIntersezione.X, puntoIntersezione.Y)

                End If
            Next
        End If
        resultPolygon.ClosePolygon()
        Return resultPolygon.Count > 0

    End Function

    'Returns the points
    Public Shared Function PolygonOffset(ByVal p As Polygon2D, ByVal offset() As Double, _
                                         ByRef results() As Polygon2D) As Boolean
        results = Nothing

        If (p.Count() < 3) Then Return False

        Dim lato As Integer
        Dim i As Integer
        Dim j As Integer
        Dim spostamento As Point2D
        Dim pInter As Point2D = Nothing
        Dim p1 As Point2D
        Dim p2 As Point2D
        Dim p3 As Point2D
        Dim p4 As Point2D
        Dim olist As ArrayList
        Dim pp As Point2D

        olist = New ArrayList
        For lato = 0 To p.Count - 1
            ' The index mapping keeps j = i + 1 with wrap-around: for 4 vertices, lato 2 gives (i,
            ' j) = (3, 0) and lato 3 gives (0, 1).
            If lato = p.Count() - 2 Then
                'Penultimo lato.
                i = lato + 1
                j = 0
            ElseIf lato = p.Count - 1 Then
                'Ultimo lato.
                i = 0
                j = 1
            Else
                'Considero una successione generica di punti.
                i = lato + 1
                j = lato + 2
            End If

            'get the orthogonal vector of the segment
            pp = Geom.PointDifference(p.Item(i), p.Item(lato)).Orto.Direction
            'Reverse it and multply it by the offset so it points to the inside
            spostamento = Geom.PointRealProduct(-offset(lato), pp)
            'The two points translated one offset inwards
            p1 = Geom.PointAddition(p.Item(lato), spostamento)
            p2 = Geom.PointAddition(p.Item(i), spostamento)

            'get the orthogonal vector of the successive segment
            pp = Geom.PointDifference(p.Item(j), p.Item(i)).Orto.Direction
            'Reverse it and multply it by the offset so it points to the inside
            spostamento = Geom.PointRealProduct(-offset(i), pp)
            'The two points translated one offset inwards
            p3 = Geom.PointAddition(p.Item(i), spostamento)
            p4 = Geom.PointAddition(p.Item(j), spostamento)

            'determine the intersection AT EVERY LINE LINK
            If Geom.LineIntersection(p1, p2, p3, p4, pInter) Then olist.Add(pInter)
        Next lato

        'return the resulting polygon, or nothing if there are less than 3 points
        If olist.Count() < 3 Then Return False
        ReDim results(0)
        results(0) = New Polygon2D
        For Each p1 In olist
            results(0).Add(p1)
        Next p1
        results(0).ClosePolygon()

        Return True
    End Function
    ''' <summary>
    ''' Recursive in-place quicksort of a(min..max) by X, using the middle element's X as pivot with
    ''' Hoare-style partitioning; equal keys may be reordered. Call with 0 and UBound for the whole
    ''' array; min must not exceed max, since the pivot element is read at once.
    ''' </summary>
    Public Shared Sub QuickSortByX(ByRef a() As Point2D, ByVal min As Integer, ByVal max As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim x As Double
        Dim TempSwap As Point2D

        i = min
        j = max
        x = a((i + j) \ 2).X

        Do
            While a(i).X < x : i = i + 1 : End While
            While a(j).X > x : j = j - 1 : End While
            If (i <= j) Then
                TempSwap = a(i)
                a(i) = a(j)
                a(j) = TempSwap
                i = i + 1
                j = j - 1
            End If
        Loop While (i <= j)
        If (j > min) Then QuickSortByX(a, min, j)
        If (i < max) Then QuickSortByX(a, i, max)

    End Sub

    ''' <summary>
    ''' Same algorithm as QuickSortByX, keyed on Y.
    ''' </summary>
    Public Shared Sub QuickSortByY(ByRef a() As Point2D, ByVal min As Integer, ByVal max As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim x As Double
        Dim w As Point2D

        i = min
        j = max
        x = a((i + j) \ 2).Y

        Do
            While a(i).Y < x : i = i + 1 : End While
            While a(j).Y > x : j = j - 1 : End While
            If (i <= j) Then
                w = a(i)
                a(i) = a(j)
                a(j) = w
                i = i + 1
                j = j - 1
            End If
        Loop While (i <= j)
        If (j > min) Then QuickSortByY(a, min, j)
        If (i < max) Then QuickSortByY(a, i, max)

    End Sub

    ''' <summary>
    ''' Finds the pieces of the line through P1 and p2 that lie inside a region made of solid
    ''' polygons (PolPieno True) and holes (False). All meeting points of the line with every
    ''' polygon's edges are gathered and sorted along the line. Each consecutive pair is kept when
    ''' its midpoint is strictly inside some solid polygon and not inside any hole, with the earlier
    ''' point in secondo and the later in primo. Returns True when at least one piece is kept.
    ''' </summary>
    Public Shared Function SegmentiIntercettati(ByRef pol() As Polygon2D, _
                                                ByRef PolPieno() As Boolean, _
                                                ByVal P1 As Point2D, ByVal p2 As Point2D, _
                                                ByRef primo() As Point2D, ByRef secondo() As Point2D) As Boolean
        Dim a As Double
        Dim b As Double
        Dim c As Double
        Dim i As Integer
        Dim m As Integer
        Dim max As Integer
        Dim j As Integer
        Dim myTollerance_inters As Double
        Dim inter As Point2D = Nothing

        myTollerance_inters = 0.05
        a = p2.Y - P1.Y
        b = -(p2.X - P1.X)
        ' a·x + b·y + c is zero on the line through P1 and p2 and proportional to the signed
        ' distance from it. Because (a, b) is not normalized, the 0.05 threshold corresponds to a
        ' distance of 0.05/|P1p2|.
        c = -P1.Y * b - a * P1.X
        max = -1


        primo = New Point2D() {}
        secondo = New Point2D() {}
        Dim pall() As Point2D
        pall = New Point2D() {}

        Dim k As Double
        Dim k0 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim trov As Boolean

        For m = 0 To pol.Length - 1
            x1 = pol(m).X(0)
            y1 = pol(m).Y(0)
            k = a * x1 + b * y1 + c
            trov = False

            For j = 0 To pol(m).GetLastPoint
                x1 = pol(m).X(j)
                y1 = pol(m).Y(j)
                k = a * x1 + b * y1 + c
                i = pol(m).GetNext(j)
                x2 = pol(m).X(i)
                y2 = pol(m).Y(i)
                k0 = a * x2 + b * y2 + c

                ' An end vertex on the line is taken as the meeting point itself; failing that the
                ' start vertex, and failing that a proper crossing computed by
                ' Geom.LineIntersection.
                If (System.Math.Abs(k0) < myTollerance_inters) Then
                    max = max + 1
                    ReDim Preserve pall(max)
                    pall(max) = New Point2D(x2, y2)
                Else
                    If (System.Math.Abs(k) < myTollerance_inters) Then
                        max = max + 1
                        ReDim Preserve pall(max)
                        pall(max) = New Point2D(x1, y1)
                    ElseIf (k * k0 <= 0.0#) Then
                        'Intersezione del lato con la retta.
                        If (Geom.LineIntersection(New Point2D(x1, y1), New Point2D(x2, y2), P1, p2, inter)) Then
                            max = max + 1
                            ReDim Preserve pall(max)
                            pall(max) = inter.Clone
                        End If
                    End If
                End If
            Next

        Next

        If pall.Length < 1 Then
            Return False
        Else
            'Se il segmento che stiamo testando è piu' orizzontale ordino rispetto alla coordinata x
            'altrimenti rispetto alla y.
            If System.Math.Abs(P1.X - p2.X) > System.Math.Abs(P1.Y - p2.Y) Then
                QuickSortByX(pall, 0, UBound(pall))
            Else
                QuickSortByY(pall, 0, UBound(pall))
            End If

            max = -1
            m = 1

            j = 2

            ReDim primo(max)
            ReDim secondo(max)
            Dim info As Boolean
            Dim xmed As Double
            Dim ymed As Double

            ' Example: along y = 1 through a solid square spanning x = 0 to 4 with a hole spanning
            ' x = 1 to 2, the sorted points 0, 1, 2, 4 give midpoints 0.5 (kept), 1.5 (inside the
            ' hole, dropped) and 3 (kept).
            For i = 0 To pall.Length - 2
                info = False
                'Punto medio tra due intersezioni consecutive.
                xmed = (pall(i).X + pall(i + 1).X) * 0.5
                ymed = (pall(i).Y + pall(i + 1).Y) * 0.5
                For j = 0 To pol.Length - 1
                    If PolPieno(j) Then
                        'Una volta che viene trovato un poligono pieno in cui il punto medio è interno
                        'gli altri poligoni pieni non vengono piu' esaminati.
                        If info = False AndAlso pol(j).PtOnlyInPolygon(xmed, ymed, myTollerance_inters) Then
                            info = True
                        End If
                    Else
                        'Se il punto medio e' dentro ad un buco il tratto viene scartato.
                        If pol(j).PtOnlyInPolygon(xmed, ymed, myTollerance_inters) Then
                            info = False
                            Exit For
                        End If
                    End If

                Next
                If info Then
                    max = max + 1
                    ReDim Preserve secondo(max)
                    ReDim Preserve primo(max)
                    secondo(max) = pall(i)
                    primo(max) = pall(i + 1)
                End If
            Next

        End If

        Return max >= 0

    End Function
    ''' <summary>
    ''' Rebuilds pol with one vertex per run of consecutive parallel edges and replaces the caller's
    ''' reference with the new closed polygon. A last vertex within distanceTOLL of the first is
    ''' first removed from pol itself. The walk starts at a vertex whose two edges are not parallel
    ''' (sine tolerance 0.01), and Max_loop_pol stops it after about one lap. Example:
    ''' (0,0),(1,0),(2,0),(2,2),(0,2) becomes (0,0),(2,0),(2,2),(0,2) followed by the start vertex
    ''' (0,0) again.
    ''' </summary>
    Public Shared Sub RemoveParallelEdgeSequence(ByRef pol As Polygon2D, Optional ByVal distanceTOLL As Double = 0.0001)
        Dim ilast As Integer
        Dim ip0 As Integer
        Dim ip1 As Integer
        Dim ip2 As Integer
        Dim tempPoly As Polygon2D
        Dim PosStartSequence As Integer

        Dim SeqDx0 As Double
        Dim SeqDy0 As Double
        Dim Dx0 As Double
        Dim Dy0 As Double
        Dim Dx1 As Double
        Dim Dy1 As Double

        Dim Max_loop_pol As Integer

        tempPoly = New Polygon2D
        ilast = pol.GetLastPoint

        If Geom.Distance(pol.Item(0), pol.Item(ilast)) < distanceTOLL Then
            'Remove duplicated point 
            pol.Remove(ilast)

        End If
        ilast = pol.GetLastPoint
        'trova il primo vertice con angolazione diversa dal primo 0-1
        For ip0 = 0 To ilast
            ip1 = pol.GetNext(ip0)
            ip2 = pol.GetPrev(ip0)

            Dx0 = pol(ip1) - pol(ip0)
            Dy0 = pol.Y(ip1) - pol.Y(ip0)
            Dx1 = pol(ip2) - pol(ip0)
            Dy1 = pol.Y(ip2) - pol.Y(ip0)
            If Not IsVettoriParalleli(Dx0, Dy0, Dx1, Dy1, 0.01) Then
                PosStartSequence = ip0
                Exit For
            End If
        Next

        'scorro i lati aggiungendo al poligono temporaneo un solo vertice
        'per ogni sequenza di lati paralleli
        ip0 = PosStartSequence
        Max_loop_pol = 0
        Do
            'prepara i tre vertici
            ip1 = pol.GetNext(ip0)
            ip2 = pol.GetNext(ip1)
            tempPoly.AddPointTest(pol(ip0), pol.Y(ip0), distanceTOLL)
            Max_loop_pol = Max_loop_pol + 1

            SeqDx0 = pol(ip1) - pol(ip0)
            SeqDy0 = pol.Y(ip1) - pol.Y(ip0)
            Dx1 = pol(ip2) - pol(ip1)
            Dy1 = pol.Y(ip2) - pol.Y(ip1)

            ' Extends the current run while each following edge stays parallel to the run's first
            ' edge within 0.001, so the run's intermediate vertices are never added.
            While IsVettoriParalleli(SeqDx0, SeqDy0, Dx1, Dy1, 0.001)
                ip1 = ip2
                ip2 = pol.GetNext(ip2)

                Dx1 = pol(ip2) - pol(ip1)
                Dy1 = pol.Y(ip2) - pol.Y(ip1)
                Max_loop_pol = Max_loop_pol + 1
            End While

            'il prossimo vertice da analizzare è quello comune
            ip0 = ip1

        Loop Until (ip0 = PosStartSequence) Or (Max_loop_pol > ilast + 1)
        'aggiungo l'ultimo vertice (quello da cui sono partito)
        tempPoly.AddPointTest(pol(PosStartSequence), pol.Y(PosStartSequence), distanceTOLL)
        ' chiudo
        tempPoly.ClosePolygon()
        'sostituisco il vecchio poligono con quello ripulito

        pol = Nothing
        pol = tempPoly
        tempPoly = Nothing

    End Sub
    ''' <summary>
    ''' In-place variant: it removes the middle vertex of each pair of consecutive parallel edges
    ''' from this polygon directly. It neither closes the polygon nor appends the start vertex
    ''' again.
    ''' </summary>
    Public Sub RemoveParallelEdgeSequence(Optional ByVal distanceTOLL As Double = 0.0001)
        Dim ilast As Integer
        Dim ip0 As Integer
        Dim ip1 As Integer
        Dim ip2 As Integer
        Dim tempPoly As Polygon2D
        Dim PosStartSequence As Integer

        Dim SeqDx0 As Double
        Dim SeqDy0 As Double
        Dim Dx0 As Double
        Dim Dy0 As Double
        Dim Dx1 As Double
        Dim Dy1 As Double

        Dim Max_loop_pol As Integer

        tempPoly = New Polygon2D
        ilast = GetLastPoint

        If Geom.Distance(Me.Item(0), Me.Item(ilast)) < distanceTOLL Then
            'Remove duplicated point 
            Remove(ilast)

        End If
        ilast = GetLastPoint
        'trova il primo vertice con angolazione diversa dal primo 0-1
        For ip0 = 0 To ilast
            ip1 = GetNext(ip0)
            ip2 = GetPrev(ip0)

            Dx0 = Me(ip1) - Me(ip0)
            Dy0 = Y(ip1) - Y(ip0)
            Dx1 = Me(ip2) - Me(ip0)
            Dy1 = Y(ip2) - Y(ip0)
            If Not IsVettoriParalleli(Dx0, Dy0, Dx1, Dy1, 0.01) Then
                PosStartSequence = ip0
                Exit For
            End If
        Next

        'scorro i lati eliminando i vertici intermedi delle sequenze di lati paralleli
        ip0 = PosStartSequence
        Max_loop_pol = 0
        Do
            'prepara i tre vertici
            ip1 = GetNext(ip0)
            ip2 = GetNext(ip1)
            Max_loop_pol = Max_loop_pol + 1

            SeqDx0 = Me(ip1) - Me(ip0)
            SeqDy0 = Y(ip1) - Y(ip0)
            Dx1 = Me(ip2) - Me(ip1)
            Dy1 = Y(ip2) - Y(ip1)

            ' Remove shifts later indexes down, so the neighbours are recomputed from ip0 rather
            ' than advanced, and the same corner is checked again against its new next edge.
            While IsVettoriParalleli(SeqDx0, SeqDy0, Dx1, Dy1, 0.001)

                Remove(ip1)

                ip1 = GetNext(ip0)
                ip2 = GetNext(ip1)


                Dx1 = Me(ip2) - Me(ip1)
                Dy1 = Y(ip2) - Y(ip1)
                Max_loop_pol = Max_loop_pol + 1

            End While


            'il prossimo vertice da analizzare è quello comune
            ip0 = ip1

        Loop Until (ip0 = PosStartSequence) Or (Max_loop_pol > ilast + 1)

    End Sub

    ''' <summary>
    ''' Outcome codes returned by LeftSplitPolygon and RightSplitPolygon.
    ''' </summary>
    Public Enum enSplitResultConstants
        InvalidSplitSegment = 0
        NormalSplit = -1
        IsAllToLeftSide = 1
        IsAllToRightSide = 2
    End Enum

    ''' <summary>
    ''' Plain coordinate pair used by PtInPolygonOld and IntersezioneRetteRRP2dD; as a Structure,
    ''' its fields start at 0 without construction.
    ''' </summary>
    Private Structure geoUtPoint2D
        Dim X As Double
        Dim Y As Double
    End Structure

    ''' <summary>
    ''' Parametric line whose points are pBase + t·Direzione for real t.
    ''' </summary>
    Private Structure geoUtRetta2dD
        Dim Direzione As geoUtPoint2D
        Dim pBase As geoUtPoint2D
    End Structure

    Private Enum pt_poly_relation
        INSIDE = -1
        OUTSIDE = 0
    End Enum

End Class
