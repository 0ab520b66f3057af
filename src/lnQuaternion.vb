' Stores a rotation in logarithmic form as three numbers, which Axis reads as the rotation axis
' times half the angle, and blends such values linearly before turning the result into a
' Quaternion. The arithmetic operators work component by component and each returns a new
' instance, leaving both operands unchanged. Lerp combines weighted values with those operators,
' Axis recovers axis and angle from the sum, and Quaternion.RotAxisQuat builds the final rotation.
Imports System.Windows.Forms
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class LnQuaternion
    Implements IComparable, ICloneable
    Public q As Vector
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim lnq As LnQuaternion = New LnQuaternion()
        lnq.q = CType(Me.q.Clone(), Vector)
        Return lnq
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim Flag As Integer = 0
        Dim m1, m2 As LnQuaternion
        Dim i As Integer
        m1 = Me
        m2 = CType(obj, LnQuaternion)
        ' Bit 2^i is set when component i differs, giving a mask from 0 to 7 rather than an
        ' ordering.
        For i = 0 To 2
            If(m1.q.x(i) <> m2.q.x(i)) Then
                Flag = Flag Or CInt(2 ^ i)
            End If
        Next
        Return Flag
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is LnQuaternion Then Return False
        Dim flag As Integer = CompareTo(obj)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Operator =(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As Boolean
        If lh Is Nothing Or rh Is Nothing Then Return lh Is rh
        Dim flag As Integer = lh.CompareTo(rh)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As Boolean
        Return Not(lh = rh)
    End Operator

    Sub New()
        Dim i As Integer
        Me.q = New Vector(3)
        For i = 0 To 2
            Me.q.x(i) = 0.0#
        Next
    End Sub

    Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.q = New Vector(3)
        Me.q.x(0) = x
        Me.q.x(1) = y
        Me.q.x(2) = z
    End Sub

    Sub New(ByVal v As Vector)
        Me.q = New Vector(3)
        Me.q.x(0) = v.x(0)
        Me.q.x(1) = v.x(1)
        Me.q.x(2) = v.x(2)
    End Sub

    Public Shared Operator *(ByVal lh As LnQuaternion, ByVal rh As Double) As LnQuaternion
        Dim i As Integer = 0
        Dim ln As LnQuaternion = New LnQuaternion()
        For i = 0 To 2
            ln.q.x(i) = lh.q.x(i) * rh
        Next
        Return ln
    End Operator

    Public Shared Operator /(ByVal lh As LnQuaternion, ByVal rh As Double) As LnQuaternion
        Dim i As Integer = 0
        Dim ln As LnQuaternion = New LnQuaternion()
        ' Dividing by zero returns the zero value instead of Infinity or NaN components.
        If(rh = 0.0#) Then
            Return ln
        End If
        For i = 0 To 2
            ln.q.x(i) = lh.q.x(i) / rh
        Next
        Return ln
    End Operator

    Public Shared Operator +(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As LnQuaternion
        Dim i As Integer = 0
        Dim ln As LnQuaternion = New LnQuaternion()
        For i = 0 To 2
            ln.q.x(i) = lh.q.x(i) + rh.q.x(i)
        Next
        Return ln
    End Operator

    Public Shared Operator -(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As LnQuaternion
        Dim i As Integer = 0
        Dim ln As LnQuaternion = New LnQuaternion()
        For i = 0 To 2
            ln.q.x(i) = lh.q.x(i) - rh.q.x(i)
        Next
        Return ln
    End Operator

    Public Function SquareAbs() As Double
        Dim i As Integer = 0
        Dim a As Double = 0.0#
        Dim ln As LnQuaternion = CType(Me.Clone(), LnQuaternion)
        For i = 0 To 2
            a = a + ln.q.x(i) * ln.q.x(i)
        Next
        Return a
    End Function

    Public Function Abs() As Double
        Dim a As Double = 0.0#
        a = Math.Sqrt(Me.SquareAbs())
        Return a
    End Function

    Public Function RotAxisLNQuat(ByVal Axis As Vector, ByVal theta As Double) As LnQuaternion
        ' The scaled axis passes through ToNormal, and the constructor copies components 0 to 2 of
        ' its result.
        Dim ln As LnQuaternion = New LnQuaternion((Axis * (theta / 2.0#)).ToNormal())
        Return ln
    End Function

    Public Sub Axis(ByRef Axis As Vector, ByRef theta As Double)
        Dim i As Integer = 0
        Dim a As Double = Me.Abs()
        ' The length of q is half the angle; for q = (0, 0, π/4), theta is π/2 and components 1 to
        ' 3 of Axis become 0, 0, 1.
        theta = 2.0# * a
        Dim rh As Double = 1.0#
        Axis = New Vector(4, True)
        ' A zero-length q has no direction, so this branch avoids dividing by zero and returns
        ' Axis.UnitVec(1) with theta 0.
        If(a = 0.0#) Then
            Axis = Axis.UnitVec(1)
        Else
            For i = 1 To 3
                Axis.x(i) = Me.q.x(i - 1) / a
            Next
            Axis = Axis.NormalVec()
        End If
    End Sub

    Public Function Lerp(ByVal d0 As Double, ByVal q As LnQuaternion(), ByVal d As Double()) As Quaternion
        Dim i As Integer = 0
        ' Weights are applied as given, not normalised; d needs at least as many entries as q, and
        ' this value gets weight d0.
        Dim ln As LnQuaternion = Me * d0
        For i = 0 To q.Length - 1
            ln += q(i) * d(i)
        Next
        Dim a As New Vector(4, True)
        Dim theta As Double
        ln.Axis(a, theta)
        Dim lq As New Quaternion
        lq = lq.RotAxisQuat(a, theta)
        Return lq
    End Function

    Public Function Lerp(ByVal q As LnQuaternion, ByVal t As Double) As Quaternion
        ' t = 0 gives this rotation and t = 1 gives q; halfway between zero and (0, 0, π/2) is (0,
        ' 0, π/4), which Axis turns into a rotation by π/2.
        Dim ln As LnQuaternion = Me * (1.0# - t) + q * t
        Dim a As New Vector(4, True)
        Dim theta As Double
        ln.Axis(a, theta)
        Dim lq As New Quaternion
        lq = lq.RotAxisQuat(a, theta)
        Return lq
    End Function
End Class
