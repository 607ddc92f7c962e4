Public Class GeomTests

    <Fact>
    Public Sub IntervalIntersectionTakesEitherOrderOfBounds()
        Dim i1, i2 As Double
        Assert.Equal(2.0, ObraNor.Math.GetIntervalIntersection(5, 1, 8, 3, i1, i2), 9)
        Assert.Equal(3.0, i1)
        Assert.Equal(5.0, i2)
    End Sub

End Class
