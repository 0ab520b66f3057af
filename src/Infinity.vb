''' <summary>
''' Maps unbounded values into an interval bounded by Range and back, then uses that mapping to
''' shrink vector components by depth. With positive Range and Base above 1, ToLogAxis sends |x| to
''' Range·(1/Base)^(Range/|x|), which climbs toward Range as |x| grows, and FromLogAxis inverts it,
''' so FromLogAxis(ToLogAxis(x)) gives x back up to rounding. FrustumInf0 scales components 1 and 2
''' by (Range − ToLogAxis(depth))/Range, and InvFrustumInf0 divides by the same factor for a given
''' depth. Range and Base are read on every call, so changing them changes every later mapping.
''' </summary>
Public Class Infinity
    Implements IComparable, ICloneable
#Region "Property"
    Public Range As Double = 1.0#
    Public Base As Double = 2.0#
#End Region

#Region "Method"
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim clb As Infinity = New Infinity(Me.Range, Me.Base)
        Return clb
    End Function

    ''' <summary>
    ''' Returns a bit mask, not an ordering: bit 1 when Range differs and bit 2 when Base differs,
    ''' so 0 means both match; a Nothing or non-Infinity argument throws from the cast or the field
    ''' read.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim Flag As Integer = 0
        Dim m1, m2 As Infinity
        m1 = Me
        m2 = CType(obj, Infinity)

        If m1.Range <> m2.Range Then
            Flag = Flag Or CInt(1)
        End If

        If m1.Base <> m2.Base Then
            Flag = Flag Or CInt(2)
        End If

        Return Flag
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The type test also turns Nothing into False before CompareTo can throw on it.
        If Not TypeOf obj Is Infinity Then Return False
        Dim flag As Integer = CompareTo(obj)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Operator =(ByVal lh As Infinity, ByVal rh As Infinity) As Boolean
        ' Two Nothing operands are equal and one Nothing operand is unequal, so only pairs of
        ' instances reach CompareTo.
        If lh Is Nothing Or rh Is Nothing Then Return lh Is rh
        Dim flag As Integer = lh.CompareTo(rh)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(ByVal lh As Infinity, ByVal rh As Infinity) As Boolean
        Return Not(lh = rh)
    End Operator

    Public Sub New()
        Me.Range = 1.0#
        Me.Base = 2.0#
    End Sub

    Public Sub New(ByVal r As Double, ByVal b As Double)
        Me.Range = r
        Me.Base = b
    End Sub

    Public Function FromLogAxis(ByVal x As Double) As Double
        Dim y As Double
        ' NaN and magnitudes at or beyond Range, the top of what ToLogAxis produces, map to
        ' +Infinity.
        If(Double.IsNaN(x) Or Me.Range <= Math.Abs(x)) Then
            y = Double.PositiveInfinity
        Else
            ' Solves z = Range·(1/Base)^y for y; with Range 1, Base 2 and x 0.25 the log ratio is
            ' 2, so y is 0.5.
            y = Me.Range / (Math.Log(Math.Abs(x) / Me.Range) / Math.Log(1.0# / Me.Base))
            If(Double.IsNaN(y) Or Double.IsInfinity(y)) Then
                y = Double.PositiveInfinity
            End If
        End If
        If(x < 0.0#) Then
            y *= -1.0#
        End If
        Return y
    End Function

    Public Function ToLogAxis(ByVal x As Double) As Double
        ' x = 0 makes y Infinity and maps to 0; with Range 1, Base 2 and x 0.5, y is 2 and z is
        ' 0.25.
        Dim y As Double = Me.Range / Math.Abs(x)
        Dim z As Double
        If(Double.IsNaN(y) Or Double.IsInfinity(y)) Then
            z = 0.0#
        Else
            z = Me.Range * Math.Pow(1.0# / Me.Base, y)
            If(Double.IsNaN(z) Or Double.IsInfinity(z)) Then
                z = 0.0#
            End If
        End If
        If(x < 0.0#) Then
            z *= -1.0#
        End If
        Return z
    End Function

    Public Function FrustumInf0(ByVal v As Vector) As Vector
        Dim vt As Vector = New Vector(4)
        Dim v2 As Vector = CType(v.Clone(), Vector)
        v2 = v2.Homogeneous()
        vt.x(0) = 1.0#
        ' With Range 1, Base 2 and depth 1 the factor is 0.5; it tends to 1 as depth nears 0 and
        ' to 0 as depth grows.
        vt.x(1) = (Me.Range - Me.ToLogAxis(v2.x(3))) * v2.x(1) / Me.Range
        vt.x(2) = (Me.Range - Me.ToLogAxis(v2.x(3))) * v2.x(2) / Me.Range
        vt.x(3) = 0.0#
        Return vt
    End Function

    Public Function InvFrustumInf0(ByVal v As Vector, ByVal z As Double) As Vector
        Dim vt As Vector = New Vector(4)
        Dim v2 As Vector = CType(v.Clone(), Vector)
        v2 = v2.Homogeneous()
        vt.x(0) = 1.0#
        vt.x(1) = Me.Range * v2.x(1) / (Me.Range - Me.ToLogAxis(z))
        vt.x(2) = Me.Range * v2.x(2) / (Me.Range - Me.ToLogAxis(z))
        vt.x(3) = z / Me.Range
        Return vt
    End Function

    Public Function FrustumInf(ByVal v As Vector) As Vector
        Dim v0 As Vector = Me.FrustumInf0(v) / Me.Range
        Return v0
    End Function

    Public Function InvFrustumInf(ByVal v As Vector, ByVal z As Double) As Vector
        Dim v0 As Vector = Me.InvFrustumInf0(v, z) * Me.Range
        Return v0
    End Function
#End Region
End Class
