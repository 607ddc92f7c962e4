''' <summary>
''' Small helpers on values: swapping, minimum and maximum, comparing lists and comparing
''' numbers within a tolerance.
''' </summary>
Public NotInheritable Class Datas

    Private Sub New()
    End Sub

    Public Shared Sub Swap(ByRef a As Double, ByRef b As Double)
        Dim t As Double = a
        a = b
        b = t
    End Sub

    Public Shared Function Min(ByVal a As Double, ByVal b As Double) As Double
        Return If(a < b, a, b)
    End Function

    Public Shared Function Max(ByVal a As Double, ByVal b As Double) As Double
        Return If(a > b, a, b)
    End Function

    ''' <summary>
    ''' True when both are Nothing, or both hold the same count of elements and each pair is
    ''' equal by Equals.
    ''' </summary>
    Public Shared Function ArraysAreEqual(ByVal a As IList, ByVal b As IList) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
        If a.Count <> b.Count Then Return False
        For i As Integer = 0 To a.Count - 1
            If Not Object.Equals(a(i), b(i)) Then Return False
        Next
        Return True
    End Function

    Public Shared Function IsAEqualB(ByVal a As Double, ByVal b As Double, ByVal tolerance As Double) As Boolean
        Return System.Math.Abs(a - b) <= tolerance
    End Function

    Public Shared Function IsALessB(ByVal a As Double, ByVal b As Double, ByVal tolerance As Double) As Boolean
        Return a < b - tolerance
    End Function

    Public Shared Function IsAGreatB(ByVal a As Double, ByVal b As Double, ByVal tolerance As Double) As Boolean
        Return a > b + tolerance
    End Function

End Class
