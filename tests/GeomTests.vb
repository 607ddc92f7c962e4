Imports System.Drawing

Public Class GeomTests

    <Fact>
    Public Sub IntervalIntersectionTakesEitherOrderOfBounds()
        Dim i1, i2 As Double
        ' Bounds may come in either order: (5, 1) and (8, 3) are the intervals 1 to 5 and 3 to 8.
        ' Their overlap, 3 to 5, has length 2 and comes back through i1 and i2.
        Assert.Equal(2.0, ObraNor.Math.GetIntervalIntersection(5, 1, 8, 3, i1, i2), 9)
        Assert.Equal(3.0, i1)
        Assert.Equal(5.0, i2)
        ' Intervals that only touch at 1 give zero length.
        Assert.Equal(0.0, ObraNor.Math.GetIntervalIntersection(0, 1, 1, 2, i1, i2))
    End Sub

    <Fact>
    Public Sub PointInAnLShapedPolygon()
        ' This L has area 3: the block 0 to 2 by 0 to 1 plus the block 0 to 1 by 1 to 2. The
        ' notch, 1 to 2 by 1 to 2, lies outside it.
        Dim l As Polygon2D = Polygon(0, 0, 2, 0, 2, 1, 1, 1, 1, 2, 0, 2)
        ' One point in each arm is inside; the point in the notch and the point right of the shape
        ' are not.
        Assert.True(l.PtInPolygonOld(0.5, 1.5, 0.001))
        Assert.True(l.PtInPolygonOld(1.5, 0.5, 0.001))
        Assert.False(l.PtInPolygonOld(1.5, 1.5, 0.001))
        Assert.False(l.PtInPolygonOld(3, 0.5, 0.001))
    End Sub

    <Fact>
    Public Sub VectorLengthAndAngle()
        Assert.Equal(5.0, New Point2D(3, 4).Length, 9)
        ' PreciseAngle of (0, -1) comes back as 3π/2, not -π/2.
        Assert.Equal(0.75 * System.Math.PI, New Point2D(-1, 1).Angle, 9)
        Assert.Equal(1.5 * System.Math.PI, New Point2D(0, -1).PreciseAngle, 9)
    End Sub

    <Fact>
    Public Sub VirtualDrawerPaintsWhereTheTransformPutsTheShape()
        Using bitmap As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bitmap)
            g.Clear(Color.White)
            Using drawer As New VirtualDrawer(g)
                ' Model y grows upwards, so the rectangle from y -20 to -60 is drawn 20 to 60 pixels down.
                drawer.DrawRectangle(New Point2D(10, -60), New Point2D(50, -20), True)
                drawer.DrawText(New Point2D(60, -5), "W")
            End Using
            ' Pixel (30, 40) lies inside the filled area, 10 to 50 by 20 to 60. Pixel (30, 70) is
            ' below it and (70, 40) is to its right.
            Assert.Equal(Color.Black.ToArgb(), bitmap.GetPixel(30, 40).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(30, 70).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(70, 40).ToArgb())
            Dim label As Boolean = False
            ' Any non-white pixel in the box near the label's anchor counts, since text rendering
            ' may antialias.
            For x As Integer = 60 To 75
                For y As Integer = 5 To 15
                    If bitmap.GetPixel(x, y).ToArgb() <> Color.White.ToArgb() Then label = True
                Next
            Next
            Assert.True(label)
        End Using
    End Sub

    <Fact>
    Public Sub VirtualDrawerDrawsThroughAShiftedFrameWithPushedColours()
        Using bitmap As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bitmap)
            g.Clear(Color.White)
            Using drawer As New VirtualDrawer(g)
                ' Local coordinates are (x + 20, y - 30), and the screen turns local y downwards.
                drawer.Trans = New Trans3D(New Point3D(-20, 30, 0), New Point3D(-19, 30, 0), New Point3D(-20, 31, 0), New Point3D(-20, 30, 1))
                ' Pushed brush and pen colours apply to the draws that follow them.
                drawer.PushBrush(Color.Red)
                drawer.DrawPolygon(New Point2D() {New Point2D(0, 0), New Point2D(40, 0), New Point2D(0, -40)}, True)
                drawer.PushPen(Color.Blue, 1)
                drawer.DrawLine(New Point2D(0, 20), New Point2D(60, 20))
            End Using
            ' (25, 35) is inside the triangle (20, 30), (60, 30), (20, 70), while (55, 65) lies
            ' beyond its slanted side x + y = 90. (50, 10) is on the blue line.
            Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(25, 35).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(55, 65).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), bitmap.GetPixel(50, 10).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub SignedAreaAndConvexity()
        Dim square As Point2D() = {New Point2D(0, 0), New Point2D(0, 1), New Point2D(1, 1), New Point2D(1, 0)}
        ' This square is listed clockwise, so only the magnitude is fixed here; reversing the
        ' order must flip the sign.
        Assert.Equal(1.0, System.Math.Abs(Point2Ds.GetSignedArea(square)), 9)
        Assert.Equal(-Point2Ds.GetSignedArea(square), Point2Ds.GetSignedArea(square.Reverse().ToArray()), 9)
        Dim l As Polygon2D = Polygon(0, 0, 2, 0, 2, 1, 1, 1, 1, 2, 0, 2)
        Assert.False(l.IsConvex())
        ' The notch makes the L non-convex; its area is 2 + 1 = 3.
        Assert.Equal(3.0, System.Math.Abs(l.GetSignedArea()), 9)
    End Sub

    <Fact>
    Public Sub RotatedFrameMapsLocalToGlobalAndBack()
        Dim frame As New Trans2D(1, 2, System.Math.PI / 2)
        ' The frame sits at (1, 2), turned a quarter turn, so local (1, 0) goes to (1, 2) + (0, 1)
        ' = (1, 3). PointLocal maps it back.
        Dim g As Point2D = frame.PointGlobal(1, 0)
        Assert.Equal(1.0, g.X, 9)
        Assert.Equal(3.0, g.Y, 9)
        Dim back As Point2D = frame.PointLocal(g)
        Assert.Equal(1.0, back.X, 9)
        Assert.Equal(0.0, back.Y, 9)
    End Sub

    ''' <summary>
    ''' Takes coordinates as x, y pairs and adds one vertex per pair.
    ''' </summary>
    Private Shared Function Polygon(ParamArray xy() As Double) As Polygon2D
        Dim p As New Polygon2D()
        For i As Integer = 0 To xy.Length - 1 Step 2
            p.AddPoint(xy(i), xy(i + 1))
        Next
        Return p
    End Function

    <Fact>
    Public Sub PointsMoveScaleAndCompareWithinATolerance()
        Dim p As New Point2D(1, 2)
        ' (1, 2) panned by (2, -1) is (3, 1), and scaled by 2 it is (6, 2). Equals with a
        ' tolerance of 0.01 accepts 6.001 in x but not 6.1.
        p.Pan(2, -1)
        p.Scale(2)
        Assert.True(p.Equals(New Point2D(6.001, 2), 0.01))
        Assert.False(p.Equals(New Point2D(6.1, 2), 0.01))
        ' Direction scales to unit length, and Orto turns (1, 0) a quarter turn counterclockwise
        ' to (0, 1).
        Assert.True(New Point2D(0, 2).Direction.Equals(New Point2D(0, 1)))
        Assert.True(New Point2D(1, 0).Orto.Equals(New Point2D(0, 1)))
        ' Origin is shared and refuses Move, so a change needs a Clone; Origin stays at (0, 0).
        Dim moved As Point2D = Point2D.Origin.Clone()
        moved.Move(4, 5)
        Assert.Equal(0.0, Point2D.Origin.X)
        Assert.Throws(Of NotSupportedException)(Sub() Point2D.Origin.Move(1, 1))
        Dim q As New Point3D(1, 2, 3)
        ' (1, 2, 3) panned by (1, 1, 1) is (2, 3, 4), and halved it is (1, 1.5, 2). ^ is the cross
        ' product, so X ^ Y gives Z.
        q.Pan(New Point3D(1, 1, 1))
        q.Scale(0.5)
        Assert.True(q.Equals(New Point3D(1, 1.5, 2)))
        Assert.True((Point3D.XDir ^ Point3D.YDir).Equals(New Point3D(0, 0, 1)))
        ' The length is sqrt(9 + 16 + 144) = 13.
        Assert.Equal(13.0, New Point3D(3, 4, 12).Length, 9)
        Assert.True(New Point3D(0, 0, 5).Direction.Equals(New Point3D(0, 0, 1)))
    End Sub

    <Fact>
    Public Sub PointListsWrapAroundAndReverse()
        Dim points As New Point2Ds(New Point2D() {New Point2D(0, 0), New Point2D(1, 0), New Point2D(1, 1), New Point2D(0, 1)})
        ' Indexes wrap: after the last of four comes 0, and before 0 comes 3.
        Assert.Equal(0, points.NextIndex(3))
        Assert.Equal(3, points.PrevIndex(0))
        ' The counterclockwise square counts as right-hand ordered. Reversed, it starts at (0, 1),
        ' ends at (0, 0) and has signed area -1.
        Assert.True(points.IsRightHandOrdered)
        points.Reverse()
        Assert.True(points.FirstItem.Equals(New Point2D(0, 1)))
        Assert.True(points.LastItem.Equals(New Point2D(0, 0)))
        Assert.Equal(-1.0, points.GetSignedArea(), 9)
    End Sub

    <Fact>
    Public Sub RegularPolylineRefusesCrossingSegments()
        Dim line As New RegularPoint2Ds()
        For Each p In {New Point2D(0, 0), New Point2D(2, 0), New Point2D(2, 2), New Point2D(0, 2)}
            ' Each corner of the square extends the line without crossing it.
            Assert.True(line.CanAdd(p))
            line.Add(p)
        Next
        ' (0.05, 0) would end on the first segment, and (1, -1) would cross it at x = 2/3, so both
        ' are refused. Closing back to (0, 0) crosses nothing.
        Assert.False(line.CanAdd(New Point2D(0.05, 0)))
        Assert.False(line.CanAdd(New Point2D(1, -1)))
        Assert.True(line.CanClose())
        Dim bowTie As New RegularPoint2Ds(New Point2D() {New Point2D(0, 0), New Point2D(2, 0), New Point2D(0, 2), New Point2D(2, 2)})
        ' In the bow tie, the segment from (2, 0) to (0, 2) and the closing one from (2, 2) to (0,
        ' 0) cross at (1, 1).
        Assert.False(bowTie.CanClose())
        Assert.False(RegularPoint2Ds.ValuesAreGood(bowTie))
    End Sub

    <Fact>
    Public Sub SquareCentroidAndInertia()
        Dim xg, yg, area As Double
        Polygon(0, 0, 1, 0, 1, 1, 0, 1).GetBaricenter(xg, yg, area)
        Assert.Equal(0.5, xg, 9)
        Assert.Equal(0.5, yg, 9)
        Assert.Equal(1.0, area, 9)
        Dim l As Polygon2D = Polygon(0, 0, 2, 0, 2, 1, 1, 1, 1, 2, 0, 2)
        l.GetBaricenter(xg, yg, area)
        ' The L splits into area 2 centred at (1, 0.5) and area 1 at (0.5, 1.5). So xg = (2 + 0.5)
        ' / 3 and yg = (1 + 1.5) / 3, both 5/6.
        Assert.Equal(5.0 / 6.0, xg, 9)
        Assert.Equal(5.0 / 6.0, yg, 9)
        Dim jx, jy, jxy As Double
        ' Moments are taken about the coordinate axes, not the centroid: for the unit square, the
        ' integrals of y², x² and xy are 1/3, 1/3 and 1/4.
        Polygon(0, 0, 1, 0, 1, 1, 0, 1).GetInerzia(jx, jy, jxy)
        Assert.Equal(1.0 / 3.0, jx, 9)
        Assert.Equal(1.0 / 3.0, jy, 9)
        Assert.Equal(0.25, jxy, 9)
    End Sub

    <Fact>
    Public Sub SquareSplitOffsetTruncatedAndSorted()
        Dim square As Polygon2D = Polygon(0, 0, 2, 0, 2, 2, 0, 2)
        Dim xg, yg, area As Double
        ' The cut runs along y = 0.5 heading toward +x. The left side is the part above it, 2 by
        ' 1.5, with area 3 centred at y 1.25; the right side is the strip below.
        Dim left As Polygon2D = square.GetLeftPolygon(New Point2D(0, 0.5), New Point2D(1, 0.5))
        left.GetBaricenter(xg, yg, area)
        Assert.Equal(3.0, area, 9)
        Assert.Equal(1.25, yg, 9)
        square.GetRightPolygon(New Point2D(0, 0.5), New Point2D(1, 0.5)).GetBaricenter(xg, yg, area)
        Assert.Equal(1.0, area, 9)
        Assert.Equal(0.25, yg, 9)
        Dim bigger As Polygon2D = Nothing
        ' Offsetting by 1 grows the 2 by 2 square to 4 by 4, area 16, with the centre unchanged at
        ' x 1.
        Assert.True(Polygon2D.PolygonOffset(square, 1, bigger))
        bigger.GetBaricenter(xg, yg, area)
        Assert.Equal(16.0, area, 9)
        Assert.Equal(1.0, xg, 9)
        Dim upper As New Polygon2D(), lower As New Polygon2D()
        ' The areas show a horizontal cut at y = 1.5, so the second point acts as a direction: 0.5
        ' by 2 lies above and 1.5 by 2 below.
        Assert.True(Polygon2D.TroncaPolygon(square, New Point2D(0, 1.5), New Point2D(1, 0), upper, lower))
        upper.GetBaricenter(xg, yg, area)
        Assert.Equal(1.0, area, 9)
        lower.GetBaricenter(xg, yg, area)
        Assert.Equal(3.0, area, 9)
        Dim points As Point2D() = {New Point2D(3, 0), New Point2D(1, 1), New Point2D(2, 2), New Point2D(0, 3)}
        ' The bounds 0 and 3 are inclusive, so all four points are sorted.
        Polygon2D.QuickSortByX(points, 0, 3)
        Assert.Equal({0.0, 1.0, 2.0, 3.0}, points.Select(Function(p) p.X).ToArray())
    End Sub

    <Fact>
    Public Sub SpaceFrameMapsLocalToGlobalAndBack()
        ' X points toward (1, 3, 1), giving (0, 1, 0), and Y toward (0, 1, 1), giving (-1, 0, 0).
        ' The expected Z matches their cross product, even though the fourth point equals the
        ' origin.
        Dim frame As New Trans3D(New Point3D(1, 1, 1), New Point3D(1, 3, 1), New Point3D(0, 1, 1), New Point3D(1, 1, 1))
        Assert.True(frame.ZDir.Equals(New Point3D(0, 0, 1), 0.000000001))
        ' Local (2, 1, 3) maps to (1, 1, 1) + 2·(0, 1, 0) + 1·(-1, 0, 0) + 3·(0, 0, 1) = (0, 3,
        ' 4).
        Dim g As Point3D = frame.PointGlobal(2, 1, 3)
        Assert.True(g.Equals(New Point3D(0, 3, 4), 0.000000001))
        Assert.True(frame.PointLocal(g).Equals(New Point3D(2, 1, 3), 0.000000001))
        ' A coincident origin, x point and y point give no axes, so the constructor throws.
        Assert.Throws(Of ArgumentException)(Function() New Trans3D(Point3D.Origin, Point3D.Origin, Point3D.Origin, Point3D.XDir))
    End Sub

    <Fact>
    Public Sub BoundingBoxesUpdateIntersectInflateAndCentre()
        ' From 6, 2 and 4 the box spans 2 to 6. Touching at 6 counts as intersecting, while the
        ' point 6.5 does not.
        Dim line As New BoundingBox1D(New Double() {6, 2, 4})
        Assert.Equal(4.0, line.Size)
        Assert.True(line.Intersect(New BoundingBox1D(6, 9)))
        Assert.False(line.Intersect(6.5))
        ' Inflate scales about the centre: size 4 times 0.5 around 4 gives 3 to 5.
        line.Inflate(0.5)
        Assert.Equal(3.0, line.Min)
        Assert.Equal(5.0, line.Max)
        Dim box As New BoundingBox2D(New Point2D(4, 2), New Point2D(0, 0))
        ' Update returns whether the box grew: (3, -1) lowers min y to -1, while (1, 1) is already
        ' inside.
        Assert.True(box.Update(3, -1))
        Assert.False(box.Update(1, 1))
        Assert.True(box.Center.Equals(New Point2D(2, 0.5)))
        Assert.False(box.Intersect(New BoundingBox2D(New Point2D(5, 0), New Point2D(6, 1))))
        ' Scaling 4 by 3 by a factor of 2 around the centre (2, 0.5) gives 8 by 6, with min (-2,
        ' -2.5) and max (6, 3.5), which contains (5.5, 2.5).
        box.Inflate(2)
        Assert.True(box.Min.Equals(New Point2D(-2, -2.5)))
        Assert.True(box.Intersect(New Point2D(5.5, 2.5)))
        Dim space As New BoundingBox3D(New Point3D() {New Point3D(0, 0, 0), New Point3D(2, 4, 6)})
        Assert.True(space.Center.Equals(New Point3D(1, 2, 3)))
        ' Boxes that share only the corner (2, 4, 6) intersect, and a point past z 6 does not.
        ' Halving the box around (1, 2, 3) puts its max at (1.5, 3, 4.5).
        Assert.True(space.Intersect(New BoundingBox3D(New Point3D(2, 4, 6), New Point3D(3, 5, 7))))
        Assert.False(space.Intersect(New Point3D(1, 2, 7)))
        space.Inflate(0.5)
        Assert.True(space.Max.Equals(New Point3D(1.5, 3, 4.5)))
    End Sub

    <Fact>
    Public Sub GeomIntersectionsProjectionsAndNormals()
        Dim i As Point2D = Nothing
        ' The lines y = x and x + y = 2 meet at (1, 1), and two horizontal lines never meet. The
        ' segment that stops at (0.5, 0.5) falls short of that point.
        Assert.True(Geom.LineIntersection(New Point2D(0, 0), New Point2D(1, 1), New Point2D(0, 2), New Point2D(2, 0), i))
        Assert.True(i.Equals(New Point2D(1, 1), 0.000000001))
        Assert.False(Geom.LineIntersection(New Point2D(0, 0), New Point2D(1, 0), New Point2D(0, 1), New Point2D(1, 1), i))
        Assert.False(Geom.SegmentIntersection(New Point2D(0, 0), New Point2D(0.5, 0.5), New Point2D(0, 2), New Point2D(2, 0), i))
        Assert.True(Geom.PointProjectionOnLine(New Point2D(0, 0), New Point2D(2, 0), New Point2D(1, 3)).Equals(New Point2D(1, 0), 0.000000001))
        Dim floor As Point3D() = {New Point3D(0, 0, 0), New Point3D(1, 0, 0), New Point3D(0, 1, 0)}
        Assert.True(Geom.PointProjectionOnPlane(floor(0), floor(1), floor(2), New Point3D(2, 3, 4)).Equals(New Point3D(2, 3, 0), 0.000000001))
        Dim hit As Point3D = Nothing
        ' The line through (1, 1, 1) and (2, 3, 3) reaches z = 0 at parameter -0.5, at (0.5, 0,
        ' 0), which lies outside the two given points.
        Assert.True(Geom.LinePlaneIntersection(New Point3D(1, 1, 1), New Point3D(2, 3, 3), floor(0), floor(1), floor(2), hit))
        Assert.True(hit.Equals(New Point3D(0.5, 0, 0), 0.000000001))
        ' PointProduct of the floor's two edges is their cross product, the upward direction.
        Assert.True(Geom.PointProduct(Geom.PointDifference(floor(1), floor(0)), Geom.PointDifference(floor(2), floor(0))).Equals(New Point3D(0, 0, 1)))
        Assert.Equal(0.5, Geom.TriangleArea(floor(0), floor(1), floor(2)), 9)
        Assert.Equal(13.0, Geom.Distance(New Point3D(1, 2, 3), New Point3D(4, 6, 15)), 9)
        Assert.Equal(3.0, Geom.DistancePointFromLine(New Point2D(1, 3), New Point2D(0, 0), New Point2D(2, 0)), 9)
        Assert.Equal(2.0, Geom.DistancePointFromLine(New Point3D(1, 0, 2), New Point3D(0, 0, 0), New Point3D(3, 0, 0)), 9)
        Assert.True(Geom.IsPointPLeftOfSegmentAB(New Point2D(0, 1), New Point2D(0, 0), New Point2D(1, 0)))
        ' The result is in radians: (1, -1) lies at 7π/4.
        Assert.Equal(1.75 * System.Math.PI, Geom.Angle_0_360(1, -1), 9)
        Assert.Equal(0.5 * System.Math.PI, Geom.GetNormalizedAngle(2.5 * System.Math.PI), 9)
        ' Interpolating at x 4 between (0, 100) and (10, 200) gives 100 + 0.4·100 = 140. In the
        ' table, 2.5 lies between (1, 10) and (3, 30), which gives 25.
        Assert.Equal(140.0, ObraNor.Math.GetLinearInterpolation(0, 10, 100, 200, 4), 9)
        Dim table As Point2D() = {New Point2D(0, 0), New Point2D(1, 10), New Point2D(3, 30)}
        Assert.Equal(25.0, ObraNor.Math.GetLinearInterpolation(table, 2.5), 9)
        ' A table whose x values descend is refused.
        Assert.Throws(Of ArgumentException)(Function() ObraNor.Math.GetLinearInterpolation(table.Reverse().ToArray(), 2))
    End Sub

End Class
