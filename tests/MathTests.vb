Imports Xunit

Public Class MathTests

    Private Shared Function V(ParamArray x() As Double) As Vector
        Return New Vector(x)
    End Function

    <Fact>
    Sub DistanceDotLineMeasuresFromThePoint()
        Dim o As New Vector(3)
        ' Both lines lie along the x axis, so the points (1, 1, 0) and (0, 3, 0) are 1 and 3 away
        ' from them.
        Assert.Equal(1.0, o.DistanceDotLine(V(1, 1, 0), o, V(2, 0, 0)), 9)
        Assert.Equal(3.0, o.DistanceDotLine(V(0, 3, 0), o, V(1, 0, 0)), 9)
    End Sub

    <Fact>
    Sub Sphere4DInvertsTheQuaternionMap()
        ' Applying Sphere4D twice must give back the starting quaternion.
        Dim q As Quaternion = New Quaternion(0, 1, 0, 0).Sphere4D.Sphere4D
        Assert.Equal({0.0, 1.0, 0.0, 0.0}, q.q.x, New Close())
        Assert.Equal({0.5, 0.5, 0.5, 0.5}, V(0.5, 0.5, 0.5, 0.5).Sphere4D.q.x, New Close())
    End Sub

    <Fact>
    Sub SlerpAcrossANegativeDotStaysOnTheUnitSphere()
        ' The dot product here is -0.6. Negating the second quaternion to (0.6, -0.8) and going
        ' halfway along the 53.13° arc gives (cos 26.57°, -sin 26.57°) = (2, -1)/√5.
        Dim r As Quaternion = New Quaternion(1, 0, 0, 0).Slerp(New Quaternion(-0.6, 0.8, 0, 0), 0.5)
        Assert.Equal({0.894427191, -0.447213595, 0.0, 0.0}, r.q.x, New Close())
    End Sub

    <Fact>
    Sub XORSRandomStaysWithinItsBounds()
        Dim rnd As New MyRandom
        For i As Integer = 1 To 1000
            ' InRange includes both ends, so 10 and 20 themselves are allowed.
            Assert.InRange(rnd.XORSRandom(10, 20), 10, 20)
        Next
    End Sub

    <Fact>
    Sub RotAxisReadsAHomogeneousAxis()
        ' The axis is the x axis with a fourth component of 1. Turning (1, 1, 0) by 90° about it
        ' gives (1, 0, 1), and the trailing 0 is kept.
        Dim r As Vector = New Vector({1.0, 1, 0, 0}, True).RotAxis(New Vector({1.0, 0, 0, 1}, True), Math.PI / 2)
        Assert.Equal({1.0, 0.0, 1.0, 0.0}, r.x, New Close())
    End Sub

    <Fact>
    Sub ComparisonsOfUnequalSizesOrNothingAnswerFalse()
        Assert.False(V(1, 2, 3) = V(1, 2))
        Assert.False(New Matrix(3) = New Matrix(2))
        Assert.False(New Infinity().Equals(Nothing))
        Assert.False(New Infinity().Equals("Infinity"))
        Assert.False(New Infinity() = Nothing)
    End Sub

    <Fact>
    Sub SpheresSortByBase()
        Dim list As New List(Of Sphere)
        For Each b As Double In {3.0, 1.0, 2.0}
            ' The last constructor argument is the Base value that Sort orders by.
            list.Add(New Sphere(New Local, New SphereData, 1.0, b))
        Next
        list.Sort()
        Assert.Equal({1.0, 2.0, 3.0}, list.Select(Function(s) s.Base))
    End Sub

    <Fact>
    Sub ClonesKeepTheirOwnState()
        Assert.NotNull(New Light().Clone)
        Dim m As New MassPoint(V(1, 2, 3), V(0, 0, 0), 1, 1)
        ' Changing the clone's position must leave the original at 1.
        CType(m.Clone, MassPoint).x.x(0) = 5
        Assert.Equal(1.0, m.x.x(0))
    End Sub

    <Fact>
    Sub SingularMatrixGivesTheZeroInverse()
        Dim dt As Double
        ' The determinant is 1·4 - 2·2 = 0, and the expected result for that singular case is dt =
        ' -1 with an all-zero inverse.
        Dim inv As Matrix = New Matrix({V(1, 2), V(2, 4)}).DeterminMatInvMat(dt)
        Assert.Equal(-1.0, dt)
        Assert.All(inv.x, Sub(r) Assert.Equal({0.0, 0.0}, r.x))
    End Sub

    <Fact>
    Sub AngleMatrixTakesTheAxisAsGiven()
        Assert.True(V(0, 0, 0, 1).Matrix = New Matrix(4).UnitMat)
        Assert.Equal(1.0, V(-Math.PI / 2, 0, 0, 1).Matrix.x(1).x(2), 9)
    End Sub

    <Fact>
    Sub AnglesAndLineDistancesSurviveRounding()
        ' Rounding can push the cosine of a vector with itself above 1, and Math.Acos would then
        ' give NaN. The test expects exactly 0.
        Assert.Equal(0.0, V(1, 1, 1).Theta(V(1, 1, 1)))
        Dim o As New Vector(3)
        ' Parallel lines whose unit directions square their cosine to just under 1.
        Assert.Equal(Math.Sqrt(1.5), o.DistanceLineLine(o, V(1, 1, 0), V(1, 0, 1), V(3, 2, 1)), 9)
        ' A first line given by two equal points.
        Assert.Equal(3.0, o.DistanceLineLine(V(0, 3, 0), V(0, 3, 0), V(5, 0, 0), V(6, 0, 0)), 9)
    End Sub

    <Fact>
    Sub ClippedLineDepthFollowsTheLine()
        Dim p0 As Vector = V(-2, 0, 10), p1 As Vector = V(2, 0, 20)
        ' Clipping x to [-1, 1] cuts the line at t = 0.25 and t = 0.75. Depth follows the line, so
        ' z = 10 + 10·0.25 = 12.5 and 10 + 10·0.75 = 17.5.
        Assert.Equal(1, New Render3D().LineClipping(p0, p1, V(-1, -1), V(1, 1)))
        Assert.Equal(12.5, p0.x(2), 9)
        Assert.Equal(17.5, p1.x(2), 9)
    End Sub

    <Fact>
    Sub IntegratorHandlesTheLastBodyAndBodiesOnALine()
        Dim rk As New RngKt
        rk.Init({New MassPoint(V(0, 0, 0), V(0, 0, 0), 1.0E+30, 1000000.0), New MassPoint(V(1.0E+11, 0, 0), V(0, 0.0001, 0), 1.0E+24, 1000000.0)}, 3600)
        rk.UpdateFrame()
        ' After one hour the last body's va is expected near the 0.0001 it was given in y.
        Assert.InRange(rk.mp(1).va, 0.00009, 0.00011)

        ' Bodies on a line move as the same bodies do on the x axis in space.
        Dim line As New RngKt
        line.Init({New MassPoint(V(0), V(0), 1.0E+30, 1000000.0), New MassPoint(V(1000000000.0), V(0), 1.0E+24, 1000000.0)}, 3000)
        rk.Init({New MassPoint(V(0, 0, 0), V(0, 0, 0), 1.0E+30, 1000000.0), New MassPoint(V(1000000000.0, 0, 0), V(0, 0, 0), 1.0E+24, 1000000.0)}, 3000)
        line.UpdateFrame()
        rk.UpdateFrame()
        ' The velocities are scaled by 1e6 before the nine-digit comparison, so the tiny
        ' velocities after one step still differ in the compared digits.
        Assert.Equal(rk.mp(1).v.x(0) * 1000000.0, line.mp(1).v.x(0) * 1000000.0, 9)
    End Sub

    Private Class Close
        Implements IEqualityComparer(Of Double)
        Public Function Equals1(a As Double, b As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            ' Values are equal when they differ by less than 1e-6.
            Return Math.Abs(a - b) < 0.000001
        End Function
        Public Function GetHashCode1(d As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            ' Every value shares one hash, so close values never land in different buckets and
            ' Equals1 alone decides.
            Return 0
        End Function
    End Class
End Class
