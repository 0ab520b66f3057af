''' <summary>
''' Computes a body's starting position and velocity from orbital elements. The constructor solves
''' Kepler's equation at a day offset, then again 15·m_t minutes later. It divides the difference by
''' that interval to get an in-plane velocity scaled by m_mv / CNST_C. It then rotates both vectors
''' out of the orbit plane with ecliptic. kepler and ecliptic read the element fields, so those must
''' be set before either runs. CompareTo, Equals and the operators report which fields differ as a
''' bitmask, not as an ordering.
''' </summary>
Public Class Planet
    Implements IComparable, ICloneable

    Public m_pno As Integer
    Public m_dat0 As DateTime

    Public m_a As Double
    Public m_e As Double
    Public m_l0 As Double
    Public m_nperday As Double
    Public m_ra As Double
    Public m_rb As Double
    Public m_t As Double
    Public m_s As Double
    Public m_i As Double
    Public m_w As Double
    Public m_mv As Double
    Public CNST_C As Double

    Public m_m As Double
    Public m_r As Double

    Public x0 As Vector
    Public v0 As Vector

    ''' <summary>
    ''' Scalars are copied, and x0 and v0 go through Vector.Clone rather than sharing the
    ''' references.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim o As New Planet

        o.m_pno = m_pno
        o.m_dat0 = m_dat0
        o.m_a = m_a
        o.m_e = m_e
        o.m_l0 = m_l0
        o.m_nperday = m_nperday
        o.m_ra = m_ra
        o.m_rb = m_rb
        o.m_t = m_t
        o.m_s = m_s
        o.m_i = m_i
        o.m_w = m_w
        o.m_mv = m_mv
        o.CNST_C = CNST_C
        o.m_m = m_m
        o.m_r = m_r

        o.x0 = x0.Clone
        o.v0 = v0.Clone

        Return o
    End Function

    ''' <summary>
    ''' Returns a mask with one bit per differing field, from &amp;H1 for m_pno up to &amp;H10000
    ''' for v0. For example, differing only in m_a and v0 gives &amp;H4 Or &amp;H10000 =
    ''' &amp;H10004. The value is never negative and implies no order, so it suits equality tests,
    ''' not sorting.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        CompareTo = 0

        With Me
            Dim o As Planet = obj
            If (.m_pno <> o.m_pno) Then
                CompareTo = CompareTo Or &H1
            End If

            If (.m_dat0 <> o.m_dat0) Then
                CompareTo = CompareTo Or &H2
            End If
            If (.m_a <> o.m_a) Then
                CompareTo = CompareTo Or &H4
            End If
            If (.m_e <> o.m_e) Then
                CompareTo = CompareTo Or &H8
            End If
            If (.m_l0 <> o.m_l0) Then
                CompareTo = CompareTo Or &H10
            End If
            If (.m_nperday <> o.m_nperday) Then
                CompareTo = CompareTo Or &H20
            End If
            If (.m_ra <> o.m_ra) Then
                CompareTo = CompareTo Or &H40
            End If
            If (.m_rb <> o.m_rb) Then
                CompareTo = CompareTo Or &H80
            End If
            If (.m_t <> o.m_t) Then
                CompareTo = CompareTo Or &H100
            End If
            If (.m_s <> o.m_s) Then
                CompareTo = CompareTo Or &H200
            End If
            If (.m_i <> o.m_i) Then
                CompareTo = CompareTo Or &H400
            End If
            If (.m_w <> o.m_w) Then
                CompareTo = CompareTo Or &H800
            End If
            If (.CNST_C <> o.CNST_C) Then
                CompareTo = CompareTo Or &H1000
            End If
            If (.m_m <> o.m_m) Then
                CompareTo = CompareTo Or &H2000
            End If
            If (.m_r <> o.m_r) Then
                CompareTo = CompareTo Or &H4000
            End If
            If (.x0 <> o.x0) Then
                CompareTo = CompareTo Or &H8000
            End If
            If (.v0 <> o.v0) Then
                CompareTo = CompareTo Or &H10000
            End If
        End With
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim i As Integer = CompareTo(obj)
        If (i = 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Operator =(lh As Planet, rh As Planet) As Boolean
        Dim i As Integer = lh.CompareTo(rh)
        If (i = 0) Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(lh As Planet, rh As Planet) As Boolean
        Return Not (lh = rh)
    End Operator

    Public Sub New()
        x0 = New Vector(3)
        v0 = New Vector(3)
    End Sub

    ''' <summary>
    ''' nday only places the body and is not stored; a body with m_pno = 0 ends with zero position
    ''' and velocity.
    ''' </summary>
    Public Sub New(pno As Integer, nday As Double, dat0 As DateTime,
    aa As Double, ae As Double, al0 As Double, anperday As Double,
    ara As Double, arb As Double,
    at As Double, aas As Double, ai As Double, aw As Double,
    am As Double, ar As Double, amv As Double, ac As Double)
        m_pno = pno
        m_dat0 = dat0
        m_a = aa
        m_e = ae
        m_l0 = al0
        m_nperday = anperday
        m_ra = ara
        m_rb = arb
        m_t = at
        m_s = aas
        m_i = ai
        m_w = aw
        m_m = am
        m_r = ar
        m_mv = amv
        CNST_C = ac

        Dim x1 As Vector
        x1 = New Vector(2)
        kepler(nday, x1)
        x0 = New Vector(3)
        x0.x(0) = x1.x(0)
        x0.x(1) = x1.x(1)
        x0.x(2) = 0

        Dim x2, vw As Vector
        vw = New Vector(3)
        v0 = New Vector(3)
        x2 = New Vector(2)
        ' Adds 15·m_t minutes expressed in days, since 15/(24·60) converts minutes to days; m_t =
        ' 1 adds about 0.0104 day.
        kepler(nday + ((15 / (24 * 60)) * m_t), x2)
        Dim dv = x2 - x1
        ' Divides the displacement by the same interval in seconds (60·15·m_t, so 900 s for m_t =
        ' 1), then by CNST_C, and scales by m_mv.
        v0.x(0) = ((dv.x(0) / (60 * 15 * m_t)) / CNST_C) * m_mv
        v0.x(1) = ((dv.x(1) / (60 * 15 * m_t)) / CNST_C) * m_mv
        v0.x(2) = 0

        ' If any rotated component is NaN, the position falls back to the origin instead of
        ' passing NaN on.
        Dim xw = New Vector(3)
        ecliptic(x0.x(0), x0.x(1), xw)
        If (Double.IsNaN(xw.x(0)) Or Double.IsNaN(xw.x(1)) Or Double.IsNaN(xw.x(2))) Then
            x0.x(0) = 0
            x0.x(1) = 0
            x0.x(2) = 0
        Else
            x0.x(0) = xw.x(0)
            x0.x(1) = xw.x(1)
            x0.x(2) = xw.x(2)
        End If

        ecliptic(v0.x(0), v0.x(1), vw)
        If (Double.IsNaN(vw.x(0)) Or Double.IsNaN(vw.x(1)) Or Double.IsNaN(vw.x(2))) Then
            v0.x(0) = 0
            v0.x(1) = 0
            v0.x(2) = 0
        Else
            v0.x(0) = vw.x(0)
            v0.x(1) = vw.x(1)
            v0.x(2) = vw.x(2)
        End If

    End Sub

    ''' <summary>
    ''' Returns the true anomaly in radians and writes in-plane x and y in metres into xx. Returns 0
    ''' with xx zeroed on the early exits. xx must not be Nothing, because ZeroVec is called on it
    ''' before anything else. The mean anomaly is m_nperday·nday + m_l0 in degrees, converted to
    ''' radians by de (π/180).
    ''' </summary>
    Public Function kepler(nday As Double, ByRef xx As Vector) As Double
        Dim AU As Double = 1.495978707E+11
        Dim de As Double = 0.017453292519943
        Dim c, E1, E2, E3, E4, E5, E6, nu As Double
        Dim n0 As Integer
        Dim n, rad, sq, s, e As Double

        xx = xx.ZeroVec
        Dim ex, ey As Double
        ' Body 0 has no orbit, so xx keeps the zero vector.
        If (m_pno = 0) Then
            Return 0
        End If

        ' For negative days, adds 360000 degrees (1000 full turns) to m_l0 to keep the mean
        ' longitude positive. The field keeps this increase, so later calls see it too. If the sum
        ' is still negative, 0 is returned.
        If (nday < 0) Then
            m_l0 += 360000
            If (((m_nperday * nday) + m_l0) < 0) Then
                Return 0
            End If
        End If

        n = (m_nperday * nday) + m_l0
        n *= de
        E1 = m_e * m_e
        E2 = m_e * m_e * m_e
        E3 = m_e * m_e * m_e * m_e
        E4 = m_e * m_e * m_e * m_e * m_e
        E5 = m_e * m_e * m_e * m_e * m_e * m_e
        E6 = m_e * m_e * m_e * m_e * m_e * m_e * m_e

        ' First guess for the eccentric anomaly, from its series in powers of m_e up to the
        ' seventh. For m_e = 0 every term after n vanishes.
        e = n + (m_e - (1 / 8) * E2 + (1 / 192) * E4 - (1 / 9216) * E6) * Math.Sin(n) + ((1 / 2) * E1 - (1 / 6) * E3 + (1 / 48) * E5) * Math.Sin(2 * n) + ((3 / 8) * E2 - (27 / 128) * E4 + (243 / 5120) * E6) * Math.Sin(3 * n) + ((1 / 3) * E3 - (4 / 15) * E5) * Math.Sin(4 * n) + ((125 / 384) * E4 - (3125 / 9216) * E6) * Math.Sin(5 * n) + (27 / 80) * E5 * Math.Sin(6 * n) + (16807 / 46080) * E6 * Math.Sin(7 * n)

        n0 = 0
        ' Newton iteration on n = e − m_e·sin(e), where c is the correction; it stops once |c|
        ' falls below 1e-7 radians.
        Do While True
            c = (n - e + (m_e * Math.Sin(e))) / (1 - (m_e * Math.Cos(e)))
            e = e + c
            If (Math.Abs(c) < 0.0000001) Then
                Exit Do
            End If
            n0 += 1
        Loop

        ' Atan covers only −π/2 to π/2, so π is added when cos(e) − m_e is negative. That puts ν
        ' in the correct half of the orbit.
        sq = Math.Sqrt((1 - E1))
        s = sq * Math.Sin(e) / (Math.Cos(e) - m_e)
        nu = System.Math.Atan(s)
        If (Math.Cos(e) - m_e < 0) Then nu = nu + Math.PI

        ' Radius in the units of m_a. For example, m_a = 1, m_e = 0 and n = 0 give ν = 0, radius 1
        ' and xx = (AU, 0).
        rad = ((m_a) * (1 - E1)) / (1 + (m_e * Math.Cos(nu)))
        ex = rad * Math.Cos(nu)
        ey = rad * Math.Sin(nu)

        xx = New Vector(2)
        ' m_a is in astronomical units, so scaling by AU gives metres.
        xx.x(0) = ex * AU
        xx.x(1) = ey * AU
        Return nu

    End Function

    ''' <summary>
    ''' Rotates the plane point (x, y, 0) by m_w about z, tilts it by m_i about x, then rotates it
    ''' by m_s about z, all in degrees. The first two results are swapped before storing. xyz is
    ''' left unchanged unless it has exactly three elements. With m_i = 0, z comes out 0.
    ''' </summary>
    Public Sub ecliptic(x As Double, y As Double, ByRef xyz As Vector)
        If (xyz.x.Length <> 3) Then
            Exit Sub
        End If

        Dim de As Double = 0.017453292519943
        Dim dB As Double
        Dim s, t As Double
        s = m_s * de
        dB = m_i * de
        t = m_w * de
        Dim pvec As New Vector(3)
        pvec.x(0) = (x * ((Math.Cos(s) * Math.Cos(t)) - (Math.Sin(s) * Math.Cos(dB) * Math.Sin(t)))) _
        - (y * ((Math.Cos(s) * Math.Sin(t)) + (Math.Sin(s) * Math.Cos(dB) * Math.Cos(t))))
        pvec.x(1) = (x * ((Math.Sin(s) * Math.Cos(t)) + (Math.Cos(s) * Math.Cos(dB) * Math.Sin(t)))) _
        - (y * ((Math.Sin(s) * Math.Sin(t)) - (Math.Cos(s) * Math.Cos(dB) * Math.Cos(t))))
        pvec.x(2) = (x * Math.Sin(dB) * Math.Sin(t) + y * Math.Sin(dB) * Math.Cos(t))

        xyz.x(0) = pvec.x(1)
        xyz.x(1) = pvec.x(0)
        xyz.x(2) = pvec.x(2)

    End Sub

    Public Function fabs(x As Double) As Double
        fabs = x
        If (fabs < 0) Then
            fabs = -fabs
        End If
    End Function

    ''' <summary>
    ''' Negates components by quadrant. x &lt; 0, y &lt; 0 negates vy. x &lt; 0, y ≥ 0 negates both.
    ''' x ≥ 0, y &lt; 0 changes nothing. x ≥ 0, y ≥ 0 negates vx.
    ''' </summary>
    Public Sub sgnv(ByRef x As Double, ByRef y As Double,
                    ByRef vx As Double, ByRef vy As Double)
        If (x < 0) Then
            If (y < 0) Then
                vy *= -1
            Else
                vx *= -1
                vy *= -1
            End If
        Else
            If (y < 0) Then
            Else
                vx *= -1
            End If
        End If
    End Sub


End Class
