Imports Xunit

Public Class MathTests

    Private Shared Function V(ParamArray x() As Double) As Vector
        Return New Vector(x)
    End Function

    <Fact>
    Sub DistanceDotLineMeasuresFromThePoint()
        Dim o As New Vector(3)
        Assert.Equal(1.0, o.DistanceDotLine(V(1, 1, 0), o, V(2, 0, 0)), 9)
        Assert.Equal(3.0, o.DistanceDotLine(V(0, 3, 0), o, V(1, 0, 0)), 9)
    End Sub

    <Fact>
    Sub Sphere4DInvertsTheQuaternionMap()
        Dim q As Quaternion = New Quaternion(0, 1, 0, 0).Sphere4D.Sphere4D
        Assert.Equal({0.0, 1.0, 0.0, 0.0}, q.q.x, New Close())
        Assert.Equal({0.5, 0.5, 0.5, 0.5}, V(0.5, 0.5, 0.5, 0.5).Sphere4D.q.x, New Close())
    End Sub

    <Fact>
    Sub SlerpAcrossANegativeDotStaysOnTheUnitSphere()
        Dim r As Quaternion = New Quaternion(1, 0, 0, 0).Slerp(New Quaternion(-0.6, 0.8, 0, 0), 0.5)
        Assert.Equal({0.894427191, -0.447213595, 0.0, 0.0}, r.q.x, New Close())
    End Sub

    <Fact>
    Sub XORSRandomStaysWithinItsBounds()
        Dim rnd As New MyRandom
        For i As Integer = 1 To 1000
            Assert.InRange(rnd.XORSRandom(10, 20), 10, 20)
        Next
    End Sub

    <Fact>
    Sub RotAxisReadsAHomogeneousAxis()
        Dim r As Vector = New Vector({1.0, 1, 0, 0}, True).RotAxis(New Vector({1.0, 0, 0, 1}, True), Math.PI / 2)
        Assert.Equal({1.0, 0.0, 1.0, 0.0}, r.x, New Close())
    End Sub

    Private Class Close
        Implements IEqualityComparer(Of Double)
        Public Function Equals1(a As Double, b As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            Return Math.Abs(a - b) < 0.000001
        End Function
        Public Function GetHashCode1(d As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            Return 0
        End Function
    End Class
End Class
