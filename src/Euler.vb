''' <summary>
''' Advances a set of MassPoint bodies under mutual gravity one frame at a time, keeping velocities
''' as fractions of CNST_C and combining them with relativistic addition. Init must run first: it
''' stores the bodies and step, can replace the two constants, and sizes the N-by-N pair arrays dx,
''' nrm, av, r and rdx that UpdateFrame refills each frame. UpdateFrame snapshots positions and
''' computes each pair's pull through GetA. It then turns each body's summed acceleration into a
''' velocity change with VelocityAccl2D or 3D, folds that change in with VelocityAdd2D or 3D, and
''' moves the body. The byte helpers split a double into mantissa and exponent so DoubleCeil can
''' nudge a speed up by units in the last place before the add methods compare it with 1.
''' </summary>
Public Class Euler

    Public CNST_G As Double = 6.673E-11
    Public CNST_C As Double = 299792458.0
    Public mp As MassPoint()
    Public dt As Double
    Public dx As Vector(,)
    Public nrm As Vector(,)
    Public av As Vector(,)
    Public r As Double(,)
    Public rdx As Double(,)

    ''' <summary>
    ''' In the little-endian byte order BitConverter gives, the high nibble of byte 6 holds the low
    ''' four exponent bits and its low nibble holds the top four mantissa bits. This writes the low
    ''' nibble of ee(0) into that high nibble and keeps every other bit of db. A Byte shift drops
    ''' bits past bit 7, so an ee(0) of 16 leaves the nibble at 0.
    ''' </summary>
    Public Function AndExponent(db As Byte(), ee As Byte()) As Byte()
        Dim b(7) As Byte
        For i = 0 To 5
            b(i) = db(i)
        Next
        b(6) = db(6) And CByte(&HF)
        b(6) = b(6) Or CByte(ee(0) << 4)
        b(7) = db(7)
        Return b
    End Function
    Public Function Exponent2Bytes(i As Long) As Byte()
        Return BitConverter.GetBytes(i)
    End Function
    ''' <summary>
    ''' Returns only those four exponent bits, 0 to 15, matching the four bits AndExponent writes
    ''' back.
    ''' </summary>
    Public Function Bytes2Exponent(b As Byte()) As Long
        Dim d As Byte() = New Byte(7) {}
        d(0) = (b(6) And CByte(&HF0)) >> 4
        Bytes2Exponent = BitConverter.ToInt64(d, 0)
    End Function

    ''' <summary>
    ''' Joins the mantissa of df (bytes 0 to 5 and the low nibble of byte 6) with the sign and
    ''' exponent bits of db (the high nibble of byte 6 and byte 7). Mantissa bit 52 of df, the
    ''' carry, is dropped.
    ''' </summary>
    Public Function AndFraction(db As Byte(), df As Byte()) As Byte()
        Dim b(7) As Byte
        For i As Integer = 0 To 5
            b(i) = df(i)
        Next
        b(6) = df(6) And CByte(&HF)
        b(6) = b(6) Or (db(6) And CByte(&HF0))
        b(7) = db(7)
        Return b
    End Function
    Public Function Fraction2Bytes(i As Long) As Byte()
        Return BitConverter.GetBytes(i)
    End Function
    ''' <summary>
    ''' Returns the 52 stored mantissa bits as a non-negative Long, with the exponent nibble and
    ''' byte 7 cleared; for 1.0 the result is 0.
    ''' </summary>
    Public Function Bytes2Fraction(b As Byte()) As Long
        Dim n(7) As Byte
        For i2 As Integer = 0 To 5
            n(i2) = b(i2)
        Next
        n(6) = b(6) And CByte(&HF)
        n(7) = CByte(&H0)
        Return BitConverter.ToInt64(n, 0)
    End Function

    Public Function Bytes2Double(b As Byte()) As Double
        Return BitConverter.ToDouble(b, 0)
    End Function
    Public Function Double2Bytes(d As Double) As Byte()
        Return BitConverter.GetBytes(d)
    End Function

    ''' <summary>
    ''' Adds 2^(n-1) to the 52-bit mantissa, so n = 1 steps a positive double up one unit in the
    ''' last place: 1.0 becomes 1.0000000000000002. A carry into bit 4 of byte 6 raises the exponent
    ''' by one, byte 7 taking the carry out of byte 6's exponent bits, and wraps the mantissa.
    ''' </summary>
    Public Function DoubleCeil(d As Double, n As Integer) As Double
        Dim db As Byte() = Double2Bytes(d)
        Dim df As Long = Bytes2Fraction(db)
        Dim i As Long = 1
        ' For n of 1 or less the loop does not run and i stays 1; n = 3 gives i = 4.
        For i2 As Integer = 1 To n - 1
            i *= 2
        Next
        df += i
        Dim fb As Byte() = Fraction2Bytes(df)
        ' Bit 4 of byte 6 is mantissa bit 52, which is set only when the sum reaches 2^52.
        If (fb(6) And CByte(&H10)) <> 0 Then
            Dim ee As Long = Bytes2Exponent(db)
            ee += 1
            Dim eb As Byte() = Exponent2Bytes(ee)
            db = AndExponent(db, eb)
            ' ee exceeds 15 only when the nibble was 15, and AndExponent has then written 0 into
            ' it, so the one added to byte 7 lands on exponent bit 4. For example,
            ' 1.9999999999999998 has nibble 15, and stepping it gives 2.0.
            If ee > 15 Then db(7) += CByte(1)
        End If
        db = AndFraction(db, fb)
        Return Bytes2Double(db)
    End Function

    ''' <summary>
    ''' v is a speed in units of c, and mu is the relativistic sum of |v| and tanh(|a| dt). Because
    ''' tanh stays below 1, mu exceeds 1 only when |v| is still above 1 here, and only then is the
    ''' plain sum v + a*dt divided by mu. With v zero, as UpdateFrame passes it, the result is just
    ''' a*dt. With |a| zero, v is returned as given and is not clamped.
    ''' </summary>
    Public Function VelocityAccl2D(v As Vector, a As Vector, dt As Double) As Vector
        'relativity vector addition

        If a.Abs = 0 Then
            Return v
        Else
            ' For a length above 1, the larger component by signed value is kept and the other is
            ' rewritten so the two squares sum to 1; (0.8, 0.9) becomes about (0.436, 0.9).
            If 1 < v.Abs Then
                If v.x(1) <= v.x(0) Then
                    v.x(1) = Math.Sqrt(1 - v.x(0) * v.x(0))
                End If
                If v.x(0) < v.x(1) Then
                    v.x(0) = Math.Sqrt(1 - v.x(1) * v.x(1))
                End If
            End If
            Dim vAbs As Double = v.Abs
            Dim aAbs As Double = a.Abs
            Dim tanhAdt As Double = Math.Tanh(aAbs * dt)
            Dim mu As Double = (vAbs + tanhAdt) / (vAbs * tanhAdt + 1)
            Dim w As Vector = v + a * dt
            If 1 < mu Then
                w /= mu
            End If
            Return w
        End If
    End Function
    ''' <summary>
    ''' Same steps as VelocityAccl2D with three components. Here the kept component leaves 1 - x^2
    ''' split evenly between the other two: x0 = 0.8 makes both others sqrt(0.18), about 0.424. The
    ''' three tests run in order, and each one sees components already rewritten by earlier tests.
    ''' </summary>
    Public Function VelocityAccl3D(v As Vector, a As Vector, dt As Double) As Vector
        'relativity vector addition
        If a.Abs = 0 Then
            Return v
        Else
            If 1 < v.Abs Then
                If (v.x(1) <= v.x(0) And v.x(2) <= v.x(0)) Then
                    v.x(1) = Math.Sqrt((1 - v.x(0) * v.x(0)) / 2)
                    v.x(2) = Math.Sqrt((1 - v.x(0) * v.x(0)) / 2)
                End If
                If (v.x(2) <= v.x(1) And (v.x(0) < v.x(1))) Then
                    v.x(2) = Math.Sqrt((1 - v.x(1) * v.x(1)) / 2)
                    v.x(0) = Math.Sqrt((1 - v.x(1) * v.x(1)) / 2)
                End If
                If (v.x(0) < v.x(2) And v.x(1) < v.x(2)) Then
                    v.x(0) = Math.Sqrt((1 - v.x(2) * v.x(2)) / 2)
                    v.x(1) = Math.Sqrt((1 - v.x(2) * v.x(2)) / 2)
                End If
            End If
            Dim vAbs As Double = v.Abs
            Dim aAbs As Double = a.Abs
            Dim tanhAdt As Double = Math.Tanh(aAbs * dt)
            Dim mu As Double = (vAbs + tanhAdt) / (vAbs * tanhAdt + 1)
            Dim w As Vector = v + a * dt
            If 1 < mu Then
                w /= mu
            End If
            Return w
        End If
    End Function
    ''' <summary>
    ''' Composes v0 and v1 as velocities in units of c. If either is zero, the other is returned,
    ''' divided by its DoubleCeil'ed length when that length is above 1. A length of exactly 1.0
    ''' becomes 1.0000000000000002 there, so the result ends just under 1. Otherwise both vectors
    ''' are rotated, combined, turned back and limited the same way, and only the first v0.x.Length
    ''' components of the 3-component sum are returned.
    ''' </summary>
    Public Function VelocityAdd2D(v0 As Vector, v1 As Vector) As Vector
        'relativity vector addition?

        Dim w As New Vector(v0.x.Length) 'result
        Dim i As Integer
        Dim v1Abs As Double = v1.Abs
        v1Abs = DoubleCeil(v1Abs, 1)
        If v0.Abs = 0 Then
            If 1 < v1Abs Then
                For i = 0 To v0.x.Length - 1
                    w.x(i) = v1.x(i) / v1Abs
                Next
            Else
                w = v1
            End If
            Return w
        Else
            'normal velocity vector addition
            v1Abs = v0.Abs
            v1Abs = DoubleCeil(v1Abs, 1)
            If v1.Abs = 0 Then
                If 1 < v1Abs Then
                    For i = 0 To v0.x.Length - 1
                        w.x(i) = v0.x(i) / v1Abs
                    Next
                Else
                    w = v0
                End If
                Return w
            Else
                'except v1 = 0,v0 = 0 normal vector addition for velocity
                Dim sum As New Vector(3)
                Dim v0Abs As Double = v0.Abs
                Dim v1temp As New Vector(3)
                Dim v0temp As New Vector(3)
                For i = 0 To v0.x.Length - 1
                    v1temp.x(i) = v1.x(i)
                    v0temp.x(i) = v0.x(i)
                Next
                ' After the loop i equals v0.x.Length, so for 2-component inputs these lines write
                ' the third component, leaving both copies in the z = 0 plane.
                v1temp.x(i) = 0
                v0temp.x(i) = 0
                ' preparation
                Dim uv As Vector = sum.UnitVec(0)
                Dim axis As Vector = v0temp.Cross(uv)
                ' axis is normal to both v0temp and uv, and theta is the angle between them. If
                ' that angle is NaN, v1temp's angle is used instead, and 0 if that is NaN too.
                Dim theta As Double = v0temp.Theta(uv)
                If Double.IsNaN(theta) Then
                    theta = v1temp.Theta(uv)
                    If Double.IsNaN(theta) Then
                        theta = 0
                    Else
                        v0temp = v1temp.RotAxis(axis, theta)
                    End If
                Else
                    v0temp = v0temp.RotAxis(axis, theta)
                End If
                v1temp = v1temp.RotAxis(axis, theta)
                ' When v1's parallel component times |v0| is exactly -1, the shared denominator
                ' below would be 0; nudging the component to -0.9999999999999999 keeps it nonzero.
                If v1temp.x(0) * v0Abs = -1 Then
                    v1temp.x(0) = -0.9999999999999999
                End If
                ' The formulas treat x as the direction of v0: the parallel part is (u + v)/(1 + u
                ' v) and the transverse parts are scaled by sqrt(1 - v^2)/(1 + u v). That is why
                ' both vectors are turned about axis by theta first and the result is turned back
                ' by -theta.
                sum.x(0) = (v1temp.x(0) + v0Abs) / (v1temp.x(0) * v0Abs + 1)
                sum.x(1) = v1temp.x(1) / (v1temp.x(0) * v0Abs + 1) * Math.Sqrt(1 - (v0Abs * v0Abs))
                sum.x(2) = v1temp.x(2) / (v1temp.x(0) * v0Abs + 1) * Math.Sqrt(1 - (v0Abs * v0Abs))
                sum = sum.RotAxis(axis, -theta)
                ' The length is stepped up one unit in the last place before the test, so a sum of
                ' length exactly 1 is still divided and comes out just below 1.
                v1Abs = sum.Abs
                v1Abs = DoubleCeil(v1Abs, 1)
                If 1 < v1Abs Then
                    For i = 0 To v0.x.Length - 1
                        w.x(i) = sum.x(i) / v1Abs
                    Next
                Else
                    For i = 0 To v0.x.Length - 1
                        w.x(i) = sum.x(i)
                    Next
                End If

                Return w
            End If
        End If
    End Function

    ''' <summary>
    ''' Same composition as VelocityAdd2D, working on 3-component vectors.
    ''' </summary>
    Public Function VelocityAdd3D(v0 As Vector, v1 As Vector) As Vector
        'relativity vector addition?
        Dim w As New Vector(v0.x.Length) 'result
        Dim v1Abs As Double = v1.Abs
        v1Abs = DoubleCeil(v1Abs, 1)
        If v0.Abs = 0 Then
            If 1 < v1Abs Then
                For i = 0 To v0.x.Length - 1
                    w.x(i) = v1.x(i) / v1Abs
                Next
            Else
                w = v1
            End If
            Return w
        Else
            'normal velocity vector addition
            v1Abs = v0.Abs
            v1Abs = DoubleCeil(v1Abs, 1)
            If v1.Abs = 0 Then
                If 1 < v1Abs Then
                    For i As Integer = 0 To v0.x.Length - 1
                        w.x(i) = v0.x(i) / v1Abs
                    Next
                Else
                    w = v0
                End If
                Return w
            Else
                'except v1 = 0,v0 = 0 normal vector addition for velocity
                Dim sum As New Vector(3)
                Dim v0Abs As Double = v0.Abs
                Dim v1temp As New Vector(3)
                Dim v0temp As New Vector(3)
                For i As Integer = 0 To v0.x.Length - 1
                    v1temp.x(i) = v1.x(i)
                    v0temp.x(i) = v0.x(i)
                Next
                ' preparation
                Dim uv As Vector = sum.UnitVec(0)
                Dim axis As Vector = v0temp.Cross(uv)
                Dim theta As Double = v0temp.Theta(uv)
                If Double.IsNaN(theta) Then
                    theta = v1temp.Theta(uv)
                    If Double.IsNaN(theta) Then
                        theta = 0
                    Else
                        v0temp = v1temp.RotAxis(axis, theta)
                    End If
                Else
                    v0temp = v0temp.RotAxis(axis, theta)
                End If
                v1temp = v1temp.RotAxis(axis, theta)
                ' With v1temp.x(0) = 0.5 after rotation and |v0| = 0.5, sum.x(0) = 1 / 1.25 = 0.8,
                ' not 1.0.
                sum.x(0) = (v1temp.x(0) + v0Abs) / (v1temp.x(0) * v0Abs + 1)
                sum.x(1) = v1temp.x(1) / (v1temp.x(0) * v0Abs + 1) * Math.Sqrt(1 - (v0Abs * v0Abs))
                sum.x(2) = v1temp.x(2) / (v1temp.x(0) * v0Abs + 1) * Math.Sqrt(1 - (v0Abs * v0Abs))
                sum = sum.RotAxis(axis, -theta)
                v1Abs = sum.Abs
                v1Abs = DoubleCeil(v1Abs, 1)
                If 1 < v1Abs Then
                    For i As Integer = 0 To v0.x.Length - 1
                        w.x(i) = sum.x(i) / v1Abs
                    Next
                Else
                    For i As Integer = 0 To v0.x.Length - 1
                        w.x(i) = sum.x(i)
                    Next
                End If

                Return w
            End If
        End If
    End Function


    ''' <summary>
    ''' Computes 2 G M / c^2 from the constants passed in rather than from CNST_G and CNST_C. For 1
    ''' kg with c = 299792458 and G = 6.673E-11 it is about 1.49E-27 m.
    ''' </summary>
    Public Function GetSRadius(mass As Double, cc As Double, cg As Double) As Double
        Return 2 * cg * mass / (cc * cc)
    End Function
    ''' <summary>
    ''' For v = 0.1, in units of c, this gives 0.03, which GetA applies as the factor 1.03.
    ''' </summary>
    Public Function ToSchwartz(v As Double) As Double
        ' esimate by the time dilation;
        Return 3 * v * v
    End Function
    ''' <summary>
    ''' Returns the acceleration toward a body of mass m and radius mr at distance r, in units of c
    ''' per second. Outside mr it is G m / r^2. Inside it is G m r / mr^3, growing linearly from 0
    ''' at the centre to the surface value, so r = mr / 2 gives half the surface pull. The result is
    ''' then raised by the factor 1 + 3 v^2.
    ''' </summary>
    Public Function GetA(r As Double, m As Double, mr As Double, v As Double) As Double
        If r = 0 Then
            Return 0
        End If
        Dim rr As Double = 1
        ' mr is passed by value, so setting it to r only makes the division below use r squared.
        If mr <= r Then
            mr = r
        Else
            rr = r / mr
            'Reduce acceleration by the proportion of r and  mr
            ' converge to the true outer field
        End If
        GetA = CNST_G * (m / mr / mr) * rr

        GetA *= (1 + ToSchwartz(v))
        ' A negative mass or a NaN product yields 0 rather than a push away from the body; this
        ' check comes before dividing by CNST_C.
        If GetA < 0 Or Double.IsNaN(GetA) Then
            Return 0
        End If
        GetA /= CNST_C
        Return GetA
    End Function

    ''' <summary>
    ''' Runs three passes in order. First it copies every body's position into x0 and x1 and its
    ''' velocity into v1, and clears a. Then it fills the pair arrays for each i &lt; j from those
    ''' copies. Last, for each body it sums its row of av, turns the sum into a velocity change,
    ''' adds that relativistically and moves the body. All pair accelerations are finished before
    ''' any body moves, so every body starts from the same state whatever the loop order. Loop
    ''' bounds take the dimension from mp(0).
    ''' </summary>
    Public Sub UpdateFrame()
        For i = 0 To mp.Length - 1
            For j = 0 To mp(0).x.x.Length - 1
                mp(i).x1.x(j) = mp(i).x.x(j)
                mp(i).x0.x(j) = mp(i).x.x(j)
                mp(i).v1.x(j) = mp(i).v.x(j)
                mp(i).a.x(j) = 0
            Next
        Next
        For i As Integer = 0 To mp.Length - 1 - 1
            For j As Integer = i + 1 To mp.Length - 1

                ' dx points from body j to body i, so nrm, its unit vector, also points from j to
                ' i.
                dx(i, j) = mp(i).x1 - mp(j).x1

                nrm(i, j) = dx(i, j) / dx(i, j).Abs 'nrm VS dx

                r(i, j) = dx(i, j).Abs 'approximate

                ' sep × vi is normal to the plane holding the separation and body i's velocity,
                ' and sep × rb lies in that plane perpendicular to sep. The length of vi passed
                ' through ProjectAxis with ra is the speed handed to GetA. When sep equals vi, a
                ' cross with UnitVec(1) or UnitVec(0) supplies the normal instead. When sep is
                ' zero, vj stays the zero vector and the speed is 0.
                Dim sep As New Vector(3)
                Dim ra As New Vector(3)
                Dim rb As New Vector(3)
                Dim vi As New Vector(3)
                Dim vj As New Vector(3)
                Dim ai As Double
                For k As Integer = 0 To dx(i, j).x.Length - 1
                    sep.x(k) = dx(i, j).x(k)
                    vi.x(k) = mp(i).v1.x(k)
                Next
                If sep.Abs <> 0 Then
                    If sep = vi Then
                        If sep = rb.UnitVec(0) Then
                            rb = sep.Cross(rb.UnitVec(1))
                        Else
                            rb = sep.Cross(rb.UnitVec(0))
                        End If
                    Else
                        rb = sep.Cross(vi)
                    End If
                    If sep = rb Then
                        ra = sep
                    Else
                        ra = sep.Cross(rb)
                    End If
                    vj = vi.ProjectAxis(ra)
                End If
                ai = GetA(r(i, j), mp(j).mass, mp(j).r, vj.Abs)
                Dim Am As Vector
                ' The minus sign reverses nrm so body i is pulled toward j; av(i, j) is i's
                ' acceleration from j's mass and radius.
                Am = nrm(i, j) * ai * (-1.0F)
                For k As Integer = 0 To Am.x.Length - 1
                    av(i, j).x(k) = Am.x(k)
                Next
                For k As Integer = 0 To dx(i, j).x.Length - 1
                    sep.x(k) = dx(i, j).x(k)
                    vi.x(k) = mp(j).v1.x(k)
                Next
                If sep.Abs <> 0 Then
                    If sep = vi Then
                        If sep = rb.UnitVec(0) Then
                            rb = sep.Cross(rb.UnitVec(1))
                        Else
                            rb = sep.Cross(rb.UnitVec(0))
                        End If
                    Else
                        rb = sep.Cross(vi)
                    End If
                    If sep = rb Then
                        ra = sep
                    Else
                        ra = sep.Cross(rb)
                    End If
                    vj = vi.ProjectAxis(ra)
                End If
                ' The same construction with body j's velocity gives j's acceleration from i's
                ' mass and radius, stored in av(j, i) along nrm, toward i.
                ai = GetA(r(i, j), mp(i).mass, mp(i).r, vj.Abs)

                Am = nrm(i, j) * ai
                For k As Integer = 0 To Am.x.Length - 1
                    av(j, i).x(k) = Am.x(k)
                Next

            Next
        Next
        For i As Integer = 0 To mp.Length - 1
            Dim deltaV As New Vector(mp(0).x.x.Length)
            Dim tempV As Vector
            ' av(i, i) is never written here and keeps the zero vector from Init, so summing the
            ' whole row adds only the other bodies' pulls.
            For j As Integer = 0 To mp.Length - 1
                For k As Integer = 0 To mp(i).v.x.Length - 1
                    mp(i).a.x(k) += av(i, j).x(k)
                Next
            Next

            tempV = New Vector(0)

            If mp(i).v.x.Length - 1 = 2 Then '3d
                ' With a zero starting velocity, VelocityAccl returns a * dt, because tanh of a
                ' finite value is below 1, so deltaV is the plain Newtonian change in units of c.
                tempV = VelocityAccl3D(New Vector(3), mp(i).a, dt)
            ElseIf mp(i).v.x.Length - 1 = 1 Then '2d
                tempV = VelocityAccl2D(New Vector(2), mp(i).a, dt)
            End If
            For k As Integer = 0 To mp(i).v.x.Length - 1
                deltaV.x(k) = tempV.x(k)
            Next


            If mp(0).x.x.Length = 3 Then '3d
                mp(i).v = VelocityAdd3D(mp(i).v, deltaV)
            ElseIf mp(0).x.x.Length = 2 Then '2d
                mp(i).v = VelocityAdd2D(mp(i).v, deltaV)
            End If

            For j As Integer = 0 To mp(i).x.x.Length - 1
                ' Velocities are fractions of c, so a step moves a body v * dt * CNST_C; v = 0.5
                ' with dt = 1 moves it about 1.5E8 m along that axis.
                mp(i).x.x(j) += mp(i).v.x(j) * dt * CNST_C
            Next
            ' rdx takes the distances held in r, measured before positions moved this frame. Only
            ' r(i, j) with i < j is written, and it serves both halves.
            For j As Integer = i To mp.Length - 1
                ' r(i, i) is never written after Init, so rdx(i, i) is set to 0 each frame.
                rdx(i, j) = r(i, j)
                rdx(j, i) = r(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Must run before UpdateFrame, which uses the arrays sized here. A cc or cg of 0 keeps the
    ''' current CNST_C or CNST_G. Every cell of the N-by-N arrays gets its own zero vector of
    ''' mp(0)'s dimension, and diagonal cells are filled twice.
    ''' </summary>
    Public Sub Init(pmp As MassPoint(), pdt As Double, cc As Double, cg As Double)
        mp = pmp
        dt = pdt
        If cc <> 0 Then
            CNST_C = cc
        End If
        If cg <> 0 Then
            CNST_G = cg
        End If
        ReDim rdx(mp.Length - 1, mp.Length - 1)
        ReDim dx(mp.Length - 1, mp.Length - 1)
        ReDim nrm(mp.Length - 1, mp.Length - 1)
        ReDim av(mp.Length - 1, mp.Length - 1)
        ReDim r(mp.Length - 1, mp.Length - 1)
        For i As Integer = 0 To mp.Length - 1
            For j As Integer = i To mp.Length - 1
                dx(i, j) = New Vector(mp(0).x.x.Length)
                nrm(i, j) = New Vector(mp(0).x.x.Length)
                av(i, j) = New Vector(mp(0).x.x.Length)
                r(i, j) = 0
                dx(j, i) = New Vector(mp(0).x.x.Length)
                nrm(j, i) = New Vector(mp(0).x.x.Length)
                av(j, i) = New Vector(mp(0).x.x.Length)
                r(j, i) = 0
            Next
        Next
        'dx valid;
        For i As Integer = 0 To mp.Length - 1
            ' rdx starts from the x1 positions the caller set. Off the diagonal, dx(j, i) is the
            ' negation of dx(i, j) and both get the same length. The diagonal holds x1 - x0, the
            ' body's own displacement between those two positions.
            For j As Integer = i To mp.Length - 1
                Dim temp As Double = 0
                If i <> j Then
                    dx(i, j) = mp(i).x1 - mp(j).x1
                    dx(j, i) = mp(j).x1 - mp(i).x1
                Else
                    dx(i, j) = mp(i).x1 - mp(j).x0
                End If

                For k As Integer = 0 To mp(0).x.x.Length - 1
                    temp += dx(i, j).x(k) * dx(i, j).x(k)
                Next
                rdx(i, j) = Math.Sqrt(temp)
                rdx(j, i) = Math.Sqrt(temp)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Passing 0 for both constants keeps CNST_C and CNST_G as they are.
    ''' </summary>
    Public Sub Init(pmp As MassPoint(), pdt As Double)
        Call Init(pmp, pdt, 0, 0)
    End Sub

End Class
