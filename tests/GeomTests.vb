Imports System.Drawing

Public Class GeomTests

    <Fact>
    Public Sub IntervalIntersectionTakesEitherOrderOfBounds()
        Dim i1, i2 As Double
        Assert.Equal(2.0, ObraNor.Math.GetIntervalIntersection(5, 1, 8, 3, i1, i2), 9)
        Assert.Equal(3.0, i1)
        Assert.Equal(5.0, i2)
        Assert.Equal(0.0, ObraNor.Math.GetIntervalIntersection(0, 1, 1, 2, i1, i2))
    End Sub

    <Fact>
    Public Sub PointInAnLShapedPolygon()
        Dim l As New Polygon2D()
        For Each p In {New Point2D(0, 0), New Point2D(2, 0), New Point2D(2, 1), New Point2D(1, 1), New Point2D(1, 2), New Point2D(0, 2)}
            l.AddPoint(p.X, p.Y)
        Next
        Assert.True(l.PtInPolygonOld(0.5, 1.5, 0.001))
        Assert.True(l.PtInPolygonOld(1.5, 0.5, 0.001))
        Assert.False(l.PtInPolygonOld(1.5, 1.5, 0.001))
        Assert.False(l.PtInPolygonOld(3, 0.5, 0.001))
    End Sub

    <Fact>
    Public Sub VectorLengthAndAngle()
        Assert.Equal(5.0, New Point2D(3, 4).Length, 9)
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
            Assert.Equal(Color.Black.ToArgb(), bitmap.GetPixel(30, 40).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(30, 70).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(70, 40).ToArgb())
            Dim label As Boolean = False
            For x As Integer = 60 To 75
                For y As Integer = 5 To 15
                    If bitmap.GetPixel(x, y).ToArgb() <> Color.White.ToArgb() Then label = True
                Next
            Next
            Assert.True(label)
        End Using
    End Sub

    <Fact>
    Public Sub SignedAreaAndConvexity()
        Dim square As Point2D() = {New Point2D(0, 0), New Point2D(0, 1), New Point2D(1, 1), New Point2D(1, 0)}
        Assert.Equal(1.0, System.Math.Abs(Point2Ds.GetSignedArea(square)), 9)
        Assert.Equal(-Point2Ds.GetSignedArea(square), Point2Ds.GetSignedArea(square.Reverse().ToArray()), 9)
        Dim l As New Polygon2D()
        For Each p In {New Point2D(0, 0), New Point2D(2, 0), New Point2D(2, 1), New Point2D(1, 1), New Point2D(1, 2), New Point2D(0, 2)}
            l.AddPoint(p.X, p.Y)
        Next
        Assert.False(l.IsConvex())
        Assert.Equal(3.0, System.Math.Abs(l.GetSignedArea()), 9)
    End Sub

    <Fact>
    Public Sub RotatedFrameMapsLocalToGlobalAndBack()
        Dim frame As New Trans2D(1, 2, System.Math.PI / 2)
        Dim g As Point2D = frame.PointGlobal(1, 0)
        Assert.Equal(1.0, g.X, 9)
        Assert.Equal(3.0, g.Y, 9)
        Dim back As Point2D = frame.PointLocal(g)
        Assert.Equal(1.0, back.X, 9)
        Assert.Equal(0.0, back.Y, 9)
    End Sub

End Class
