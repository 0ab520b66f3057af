''' <summary>
''' Holds six Double values n, f, l, r, b, t (default 1, 10, -5, 5, -5, 5) and maps a Vector through
''' a 4x4 Matrix built from them. CompareTo is not an ordering: it sets bit 1, 2, 4, 8, 16 or 32 for
''' each of n, f, l, r, b, t that differs, so 0 means all six match, which Equals and = rely on. g
''' multiplies the vector by that matrix; with the defaults, entry (1,1) is 2*1/(5-(-5)) = 0.2 and
''' entry (3,0) is -(2*1*10)/(10-1) ≈ -2.22. InvFrustum rebuilds the same matrix, inverts it with
''' InverseMat and multiplies.
''' </summary>
Public Class Frustum
    Implements IComparable
    Implements ICloneable

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim rv As New Frustum
        rv.n = Me.n
        rv.f = Me.f
        rv.l = Me.l
        rv.r = Me.r
        rv.b = Me.b
        rv.t = Me.t
        Return rv
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim rv As Integer = 0
        Dim lh As Frustum = Me
        Dim rh As Frustum = CType(obj, Frustum)

        If lh.n <> rh.n Then
            rv = rv Or 1
        End If
        If lh.f <> rh.f Then
            rv = rv Or 2
        End If
        If lh.l <> rh.l Then
            rv = rv Or 4
        End If
        If lh.r <> rh.r Then
            rv = rv Or 8
        End If
        If lh.b <> rh.b Then
            rv = rv Or 16
        End If
        If lh.t <> rh.t Then
            rv = rv Or 32
        End If

        Return rv
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is Frustum Then Return False
        Dim rv As Integer = Me.CompareTo(obj)
        If rv = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Operator =(ByVal lh As Frustum, ByVal rh As Frustum) As Boolean
        If lh Is Nothing Or rh Is Nothing Then Return lh Is rh
        Dim rv As Integer = lh.CompareTo(rh)
        If rv = 0 Then
            Return True
        Else
            Return False
        End If
    End Operator
    Public Shared Operator <>(ByVal lh As Frustum, ByVal rh As Frustum) As Boolean
        Return Not lh = rh
    End Operator


    Sub New()
        Me.n = 1
        Me.f = 10
        Me.l = -5
        Me.r = 5
        Me.b = -5
        Me.t = 5
    End Sub

    Sub New(ByVal pn As Double, ByVal pf As Double, _
            ByVal pl As Double, ByVal pr As Double, _
            ByVal pb As Double, ByVal pt As Double)
        Me.n = pn
        Me.f = pf
        Me.l = pl
        Me.r = pr
        Me.b = pb
        Me.t = pt
    End Sub

    Public Function g(ByVal v As Vector) As Vector
        Dim m As New Matrix(4)

        m.x(0).x(0) = 0
        m.x(0).x(1) = 0
        m.x(0).x(2) = 0
        m.x(0).x(3) = -1

        m.x(1).x(0) = 0
        m.x(1).x(1) = 2 * Me.n / (Me.r - Me.l)
        m.x(1).x(2) = 0
        m.x(1).x(3) = (Me.r + Me.l) / (Me.r - Me.l)

        m.x(2).x(0) = 0
        m.x(2).x(1) = 0
        m.x(2).x(2) = 2 * Me.n / (Me.t - Me.b)
        m.x(2).x(3) = (Me.t + Me.b) / (Me.t - Me.b)

        m.x(3).x(0) = -(2 * Me.n * Me.f) / (Me.f - Me.n)
        m.x(3).x(1) = 0
        m.x(3).x(2) = 0
        m.x(3).x(3) = -(Me.f + Me.n) / (Me.f - Me.n)

        Dim rv As Vector = m * v

        Return rv
    End Function

    Public Function InvFrustum(ByVal v As Vector) As Vector
        Dim m As New Matrix(4)

        m.x(0).x(0) = 0
        m.x(0).x(1) = 0
        m.x(0).x(2) = 0
        m.x(0).x(3) = -1

        m.x(1).x(0) = 0
        m.x(1).x(1) = 2 * Me.n / (Me.r - Me.l)
        m.x(1).x(2) = 0
        m.x(1).x(3) = (Me.r + Me.l) / (Me.r - Me.l)

        m.x(2).x(0) = 0
        m.x(2).x(1) = 0
        m.x(2).x(2) = 2 * Me.n / (Me.t - Me.b)
        m.x(2).x(3) = (Me.t + Me.b) / (Me.t - Me.b)

        m.x(3).x(0) = -(2 * Me.n * Me.f) / (Me.f - Me.n)
        m.x(3).x(1) = 0
        m.x(3).x(2) = 0
        m.x(3).x(3) = -(Me.f + Me.n) / (Me.f - Me.n)

        Dim det As Double
        m = m.InverseMat(det)

        Dim rv As Vector = m * v

        Return rv
    End Function

    Public n As Double
    Public f As Double
    Public l As Double
    Public r As Double
    Public b As Double
    Public t As Double
End Class
