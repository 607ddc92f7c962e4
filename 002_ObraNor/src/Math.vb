''' <summary>
''' Linear interpolation between scalars, 2D and 3D points, and along a list of points sorted by X.
''' The numeric overloads work out the fraction p falls between p1 and p2 and apply it to each
''' coordinate through one private helper. Interval helpers test whether two ranges overlap and
''' measure how long the overlap is.
''' </summary>
Public Class Math

#Region " Linear Interpolation "

    ''' <summary>
    ''' The mult argument is the fraction of the way from v1 to v2, so v1=2, v2=6 and mult=0.25 give
    ''' 3. Values of mult outside 0..1 extrapolate. A NaN or infinite input or result throws.
    ''' </summary>
    Private Shared Function GetLinearInterpolation(ByVal v1 As Double, ByVal v2 As Double, ByVal mult As Double) As Double
        Dim v As Double

        If Double.IsNaN(mult) OrElse Double.IsInfinity(mult) Then Throw New ArgumentException("Interpolation cannot be evalutated")
        ' Equal ends return v1 directly, whatever the (finite) fraction is.
        If (v1 = v2) Then Return v1
        v = v1 + mult * (v2 - v1)
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Throw New ArgumentException("Interpolation cannot be evalutated")
        Return v
    End Function

    Public Shared Function GetLinearInterpolation _
        (ByVal p1 As Double, ByVal p2 As Double, _
        ByVal v1 As Double, ByVal v2 As Double, _
        ByVal p As Double) As Double

        Dim mult As Double

        ' With p1=0, p2=10 and p=4, mult is 0.4, so v1=100 and v2=200 give 140. When p1 equals p2,
        ' mult is NaN or infinite and the helper throws.
        mult = (p - p1) / (p2 - p1)
        Return GetLinearInterpolation(v1, v2, mult)
    End Function

    Public Shared Function GetLinearInterpolation _
        (ByVal p1 As Double, ByVal p2 As Double, _
        ByVal v1 As Point2D, ByVal v2 As Point2D, _
        ByVal p As Double) As Point2D

        Dim mult As Double

        ' Both coordinates use the same fraction, so the result lies on the straight segment from
        ' v1 to v2.
        mult = (p - p1) / (p2 - p1)
        Return New Point2D _
            (GetLinearInterpolation(v1.X, v2.X, mult), GetLinearInterpolation(v1.Y, v2.Y, mult))
    End Function

    Public Shared Function GetLinearInterpolation _
        (ByVal p1 As Double, ByVal p2 As Double, _
        ByVal v1 As Point3D, ByVal v2 As Point3D, _
        ByVal p As Double) As Point3D

        Dim mult As Double
        mult = (p - p1) / (p2 - p1)
        Return New Point3D(GetLinearInterpolation _
        (v1.X, v2.X, mult), GetLinearInterpolation(v1.Y, v2.Y, mult), _
        GetLinearInterpolation(v1.Z, v2.Z, mult))
    End Function

    Public Shared Function GetLinearInterpolation(ByVal points As Point2Ds, ByVal p As Double) As Double
        Return GetLinearInterpolation(CType(points, IList), p)
    End Function

    Public Shared Function GetLinearInterpolation(ByVal points() As Point2D, ByVal p As Double) As Double
        Return GetLinearInterpolation(CType(points, IList), p)
    End Function

    ''' <summary>
    ''' Interpolates Y at X=p along the polyline through the points, using the first segment whose
    ''' right end is at or beyond p. Example: for (0,0), (10,100), (20,0) and p=15, the first
    ''' segment ends at 10, and the second gives mult 0.5 and the value 50. A value of p below the
    ''' first X extrapolates along the first segment.
    ''' </summary>
    Public Shared Function GetLinearInterpolation(ByVal points As IList, ByVal p As Double) As Double
        Dim i As Integer
        Dim p1 As Point2D = Nothing
        Dim p2 As Point2D = Nothing

        If points.Count < 2 Then Throw New ArgumentException("Fornire almeno due punti per eseguire l'interpolazione")
        For i = 0 To points.Count - 2
            ' Each step reuses the previous right point as the new left point, so each item is
            ' cast once.
            If i = 0 Then p1 = CType(points(i), Point2D) Else p1 = p2
            p2 = CType(points(i + 1), Point2D)
            ' Order is checked only up to the segment that is used; points after it are never
            ' examined.
            If Not (p2.X > p1.X) Then Throw New ArgumentException _
                ("La lista dei punti deve essere ordinata per x crescenti")
            If (p <= p2.X) Then Return GetLinearInterpolation(p1.X, p2.X, p1.Y, p2.Y, p)
        Next i
        ' Reached only when p is beyond the last X, and extrapolates along the final segment.
        Return GetLinearInterpolation(p1.X, p2.X, p1.Y, p2.Y, p)
    End Function

#End Region

#Region " IntermediateValues "

    ''' <summary>
    ''' Orders each pair's ends before the strict test, so intervals can be given either way round.
    ''' Intervals that only touch at an end, such as [0,5] and [5,9], count as intersecting.
    ''' </summary>
    Public Shared Function IntervalIntersect _
        (ByVal a1 As Double, ByVal a2 As Double, ByVal b1 As Double, ByVal b2 As Double) As Boolean

        If (a1 < a2) Then
            If (b1 < b2) Then
                Return IntersectionBetweenIntervals(a1, a2, b1, b2)
            Else
                Return IntersectionBetweenIntervals(a1, a2, b2, b1)
            End If
        Else
            If (b1 < b2) Then
                Return IntersectionBetweenIntervals(a2, a1, b1, b2)
            Else
                Return IntersectionBetweenIntervals(a2, a1, b2, b1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the overlap length with each pair put in order first. For example, [0,5] and [8,3]
    ''' give 2.
    ''' </summary>
    Public Shared Function GetIntervalIntersection _
        (ByVal a1 As Double, ByVal a2 As Double, ByVal b1 As Double, ByVal b2 As Double) As Double

        If (a1 < a2) Then
            If (b1 < b2) Then
                Return GetIntersectionBetweenIntervals(a1, a2, b1, b2)
            Else
                Return GetIntersectionBetweenIntervals(a1, a2, b2, b1)
            End If
        Else
            If (b1 < b2) Then
                Return GetIntersectionBetweenIntervals(a2, a1, b1, b2)
            Else
                Return GetIntersectionBetweenIntervals(a2, a1, b2, b1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Like the overload above, but also returns the overlap bounds. For a=[0,5] and b=[3,8],
    ''' int1=3 and int2=5, and the result is 2. Both bounds are 0 when the overlap has no length.
    ''' </summary>
    Public Shared Function GetIntervalIntersection(ByVal a1 As Double, ByVal a2 As Double, ByVal b1 As Double, ByVal b2 As Double, _
        ByRef int1 As Double, ByRef int2 As Double) As Double

        If (a1 > a2) Then Datas.Swap(a1, a2)
        If (b1 > b2) Then Datas.Swap(b1, b2)
        If (a1 = a2) OrElse (b1 = b2) OrElse (b2 <= a1) OrElse (b1 >= a2) Then
            int1 = 0
            int2 = 0
            Return 0
        Else
            int1 = Datas.Max(a1, b1)
            int2 = Datas.Min(a2, b2)
            Return int2 - int1
        End If
    End Function

    ''' <summary>
    ''' Closed-interval test: once neither interval lies wholly past the other, the ranges share at
    ''' least one point.
    ''' </summary>
    Friend Shared Function IntersectionBetweenIntervals _
        (ByVal a1 As Double, ByVal a2 As Double, ByVal b1 As Double, ByVal b2 As Double) As Boolean

        ' Bounds must already be ascending; the public wrappers make sure of that.
        If a1 > a2 OrElse b1 > b2 Then
            Throw New Exception("Points must be in ascending order.")
        End If

        If b1 > a2 Then
            Return False
        End If

        If a1 > b2 Then
            Return False
        End If

        If ((a1 >= b1) AndAlso (a1 <= b2)) Then Return True
        If ((a2 >= b1) AndAlso (a2 <= b2)) Then Return True
        If ((b1 >= a1) AndAlso (b1 <= a2)) Then Return True
        If ((b2 >= a1) AndAlso (b2 <= a2)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Zero-width intervals, and intervals that meet only at an end, give 0 instead of a negative
    ''' length.
    ''' </summary>
    Private Shared Function GetIntersectionBetweenIntervals _
        (ByVal a1 As Double, ByVal a2 As Double, ByVal b1 As Double, ByVal b2 As Double) As Double

        If a1 > a2 OrElse b1 > b2 Then
            Throw New Exception("Values must be in ascending order.")
        End If

        If a1 = a2 OrElse b1 = b2 Then Return 0
        If (b1 >= a2) OrElse (a1 >= b2) Then Return 0
        Return Datas.Min(a2, b2) - Datas.Max(a1, b1)
    End Function

#End Region

    ''' <summary>
    ''' VB Mod keeps the dividend's sign, so -3 Mod 2 is -1 (odd) and -4 Mod 2 is 0 (even).
    ''' </summary>
    Public Shared Function EvenNumber(ByVal n As Long) As Boolean
        If (n Mod 2) = 0 Then Return True Else Return False
    End Function

End Class
