Imports ObraNor.Geom

''' <summary>
''' Collection of Point2D with special methods for stretching and for closing
''' </summary>
''' <remarks></remarks>
Public Class RegularPoint2Ds
    Inherits Point2Ds
    Public Const SAME_POINT_TOLL As Double = 0.1
    Public Const SAME_POINT_SQUARE_TOLL As Double = SAME_POINT_TOLL * SAME_POINT_TOLL

    '''' <summary>
    '''' Costruttore senza parametri
    '''' </summary>
    '''' <remarks></remarks>
    Public Sub New(Optional ByVal allocationBlockSize As Integer = 10)
        MyBase.New(allocationBlockSize)
    End Sub

    Public Sub New(points() As Point2D, Optional ByVal isReadOnly As Boolean = False, _
                                          Optional ByVal isFixedSize As Boolean = False, Optional ByVal allocationBlockSize As Integer = 10)
        MyBase.New(points, isReadOnly, isFixedSize, allocationBlockSize)
    End Sub

    Public Sub New(ByVal points As Point2Ds, Optional ByVal isReadOnly As Boolean = False, _
                                          Optional ByVal isFixedSize As Boolean = False, Optional ByVal allocationBlockSize As Integer = 10)
        MyBase.New(points, isReadOnly, isFixedSize, allocationBlockSize)
    End Sub

    Public Sub New(ByVal points As RegularPoint2Ds, Optional ByVal isReadOnly As Boolean = False, _
                                          Optional ByVal isFixedSize As Boolean = False, Optional ByVal allocationBlockSize As Integer = 10)
        MyBase.New(points, isReadOnly, isFixedSize, allocationBlockSize)
    End Sub

    ''' <summary>
    ''' verifica che la serie di punti sia valida per definire una polilinea
    ''' </summary>
    ''' <returns>True se routine OK</returns>
    ''' <remarks></remarks>
    Public Function ValuesAreGood() As Boolean
        Return PointsAreGood(Me)
    End Function

    ''' <summary>
    ''' verifica che la serie di punti sia valida per definire una polilinea
    ''' </summary>
    ''' <returns>True se routine OK</returns>
    ''' <remarks></remarks>
    Public Shared Function ValuesAreGood(ByVal points() As Point2D) As Boolean
        Return PointsAreGood(points)
    End Function

    ''' <summary>
    ''' verifica che la serie di punti sia valida per definire una polilinea
    ''' </summary>
    ''' <returns>True se routine OK</returns>
    ''' <remarks></remarks>
    Public Shared Function ValuesAreGood(ByVal points As Point2Ds) As Boolean
        Return PointsAreGood(points)
    End Function

    ''' <summary>
    ''' verifica che la serie di punti sia valida per definire una polilinea
    ''' </summary>
    ''' <returns>True se routine OK</returns>
    ''' <remarks></remarks>
    Private Shared Function PointsAreGood(ByVal points As System.Collections.IEnumerable) As Boolean
        ' A null input is never valid.
        If points Is Nothing Then Return False
        'aggiunge tutti i punti alla lista di lavoro
        Dim pp As New RegularPoint2Ds
        ' Each point is checked only against the points accepted before it, so the input order
        ' matters. An element that is not a Point2D throws on the cast.
        For Each act_p As Point2D In points
            If Not pp.CanAdd(act_p) Then
                Return False
            Else
                pp.Add(act_p)
            End If

        Next
        'controlla che i punti siano Right Hand Oriented
        If Not pp.IsRightHandOrdered Then Return False
        'controlla che i punti non si intersechino tra di loro
        Return pp.CanClose()
    End Function

    ''' <summary>
    ''' Cerca se il punto deve essere aggiunto
    ''' </summary>
    ''' <param name="p">nuovo punto</param>
    ''' <returns>Se True il punto può essere aggiunto</returns>
    ''' <remarks></remarks>
    Public Overloads Function CanAdd(ByVal p As Point2D) As Boolean
        Dim csP As Point2D
        Dim csPMi0 As New Point2D(0, 0)
        Dim csP2 As New Point2D(0, 0)
        Dim csPi, csD As Point2D
        Dim pPi As Point2D = Nothing
        Dim pS2 As Point2D
        Dim len As Double
        Dim t As Trans2D
        Dim i As Integer
        Dim c1 As Integer = Me.Count
        Select Case c1
            Case 0
                Return True
            Case 1
                ' With a single point, the only check is that the new point is at least 0.1 away
                ' (squared distance 0.01).
                Return Geom.SquareDistance(Me(0), p) >= SAME_POINT_SQUARE_TOLL
            Case Is > 1
                'calcola direzione
                csD = Geom.PointDifference(p, Me(Me.Count - 1))
                ' A new point less than 0.01 from the last point is rejected, so that Direction is
                ' never taken from a zero-length difference.
                If csD.Length < SAME_POINT_SQUARE_TOLL Then Return False
                csD = csD.Direction
                'calcola punto offset 
                pS2 = Geom.PointAddition(Me(Me.Count - 1), Geom.PointRealProduct(0.010100000000000001, csD))
                For i = 0 To Me.Count - 2
                    ' In this local frame Me(i) is the origin and Me(i+1) lies at (len, 0). This
                    ' is why csPMi0 and csP2 = (len, 0) stand for the existing segment.
                    t = New Trans2D(Me(i), Me(i + 1))
                    len = t.PointLocal(Me(i + 1)).X
                    csPi = t.PointLocal(pS2)
                    csP = t.PointLocal(p)
                    ' If both ends of the new segment lie within 0.01 of the segment's line, the
                    ' two are collinear. Any overlap of their X ranges is then rejected.
                    If System.Math.Abs(csPi.Y) < SAME_POINT_SQUARE_TOLL AndAlso _
                       System.Math.Abs(csP.Y) < SAME_POINT_SQUARE_TOLL Then
                        'la polilinea è coincidente con la linea da aggiungere
                        If IntervalliSovrapposti(0, len, csPi.X, csP.X, SAME_POINT_SQUARE_TOLL) Then Return False
                    ElseIf i < Me.Count - 2 Then
                        csP2.X = len
                        ' A crossing needs the two local Y values to lie on opposite sides of the
                        ' X axis, allowing 0.01. The intersection must then fall within the
                        ' segment's length, from 0 to len.
                        If IntervalliSovrapposti(0, 0, csPi.Y, csP.Y, SAME_POINT_SQUARE_TOLL) AndAlso _
                           Geom.LineIntersection(csPMi0, csP2, csPi, csP, pPi) AndAlso _
                           ValoreInIntervallo(pPi.X, 0, len, SAME_POINT_SQUARE_TOLL) Then
                            Return False
                        End If
                    End If
                Next
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Cerca se la strada può essere chiusa
    ''' </summary>
    ''' <returns>Se True la polilinea ha remature</returns>
    ''' <remarks></remarks>
    Public Function CanClose() As Boolean
        Dim csP As Point2D
        Dim csP1 As New Point2D(0, 0)
        Dim csP2 As New Point2D(0, 0)
        Dim csPi, csD As Point2D
        Dim pPi As Point2D = Nothing
        Dim d As Double
        Dim t As Trans2D
        Dim i As Integer
        Dim c1 As Integer = Me.Count
        Select Case c1
            Case Is < 3
                Return False
            ' Three distinct points cannot make the closing segment cross a non-adjacent segment,
            ' because none exists.
            Case 3
                Return True
            Case Else
                'controllano che le linee di chiusure non taglino gli elementi
                For i = 1 To Me.Count - 3
                    'Calcola direzione
                    csD = Geom.PointDifference(Me(i + 1), Me(i))
                    d = csD.Length
                    t = New Trans2D(Me(i), Me(i + 1))
                    csP = t.PointLocal(Me(Me.Count - 1))
                    csPi = t.PointLocal(Me(0))
                    If System.Math.Abs(csP.Y) < SAME_POINT_SQUARE_TOLL AndAlso _
                       System.Math.Abs(csPi.Y) < SAME_POINT_SQUARE_TOLL Then
                        'la polilinea è coincidente con la linea da aggiungere
                        If IntervalliSovrapposti(0, d, csP.X, csPi.X, SAME_POINT_SQUARE_TOLL) Then Return False
                    Else
                        csP2.X = d
                        If IntervalliSovrapposti(0, 0, csP.Y, csPi.Y, SAME_POINT_SQUARE_TOLL) AndAlso _
                           Geom.LineIntersection(csP1, csP2, csP, csPi, pPi) AndAlso _
                           ValoreInIntervallo(pPi.X, 0, d, SAME_POINT_SQUARE_TOLL) Then
                            Return False
                        End If
                    End If
                Next
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Test se i punti possono essere stirati
    ''' </summary>
    ''' <param name="targetRect"></param>
    ''' <param name="offset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CanStretch(ByVal targetRect As BoundingBox2D, ByVal offset As Point2D) As Boolean
        ' The stretched result must pass the full polyline rules: adding points in order,
        ' orientation and closing.
        Dim clone As New RegularPoint2Ds(Me)
        clone.Stretch(targetRect, offset)
        Return clone.ValuesAreGood
    End Function

    ''' <summary>
    ''' Esegue lo stiramento di PLN contenute nemlla targetRect applicandogli l'offset fornito 
    ''' </summary>
    ''' <param name="targetRect">Rectangolo di selezione</param>
    ''' <param name="offset">Offset da applicare</param>
    ''' <remarks></remarks>
    Public Sub Stretch(ByVal targetRect As BoundingBox2D, ByVal offset As Point2D)
        Dim i As Integer
        For i = 0 To Me.Count - 1
            Dim p As Point2D = Me.Item(i)
            With p
                'sposta gli estremiti dello stiramento
                If (ValoreInIntervallo(.X, targetRect.Min.X, targetRect.Max.X) And ValoreInIntervallo(.Y, targetRect.Min.Y, targetRect.Max.Y)) Then
                    .Pan(offset)
                End If
            End With
            p = Nothing
        Next
    End Sub

#Region "Utilities"

    ''' <summary>
    ''' Cerca se gli intervalli sono comuni
    ''' </summary>
    ''' <param name="a1">Inizio intervallo A</param>
    ''' <param name="a2">fine intervallo A</param>
    ''' <param name="b1">Inizio intervallo B</param>
    ''' <param name="b2">Fine intervallo B</param>
    ''' <param name="tolerance">Tolleranza numerica/param>
    ''' <returns>Se True gli intervalli sono comuni</returns>
    ''' <remarks></remarks>
    Private Function IntervalliSovrapposti(ByVal a1 As Double, ByVal a2 As Double, _
                                           ByVal b1 As Double, ByVal b2 As Double, _
                                           ByVal tolerance As Double) As Boolean
        If ValoreInIntervallo(a1, b1, b2, tolerance) Then
            Return True
        ElseIf ValoreInIntervallo(a2, b1, b2, tolerance) Then
            Return True
        ElseIf ValoreInIntervallo(b1, a1, a2, tolerance) Then
            Return True
        ElseIf ValoreInIntervallo(b2, a1, a2, tolerance) Then
            Return True
        End If
        ' Nothing converted to Boolean is False.
        Return Nothing
    End Function

    ''' <summary>
    ''' Cerca se un valore è compreso nell'intervallo
    ''' </summary>
    ''' <param name="value">Valore da verificare</param>
    ''' <param name="min">Valore inferiore intervallo</param>
    ''' <param name="max">Valore superiore intervallo</param>
    ''' <param name="tolerance">tolleranza numerica</param>
    ''' <returns>True se il valore è compreso nell'intervallo</returns>
    ''' <remarks></remarks>
    Private Function ValoreInIntervallo(ByVal value As Double, _
                                        ByVal min As Double, _
                                        ByVal max As Double, Optional ByVal tolerance As Double = 0) As Boolean
        ' The bounds may be passed in either order, for example when csPi.X is greater than csP.X.
        If min > max Then
            Datas.Swap(min, max) 'riordina in caso min > max
        End If
        Return value >= min - tolerance AndAlso value <= max + tolerance
    End Function

#End Region


End Class
