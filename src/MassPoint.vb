' Holds the state of a point mass: the scalars mass, r and va and ten vectors of one common
' length. The vector constructor stores px and pv themselves, so the caller and the point share
' those two vectors, while the other eight are newly allocated. Clone copies every vector, and
' CompareTo reports which of the thirteen fields differ as a bit mask, which Equals and the =
' operator reduce to all-equal or not.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class MassPoint
    Implements IComparable, ICloneable
    Public mass As Double = 0.0#
    Public r As Double = 0.0#
    Public x As Vector
    Public v As Vector
    Public va As Double = 0.0#
    Public x0 As Vector
    Public x1 As Vector
    Public v1 As Vector
    Public v2 As Vector
    Public vn As Vector
    Public w As Vector
    Public w1 As Vector
    Public a As Vector
    ''' <summary>
    ''' Every vector is cloned, so a step that changes the copy's vectors in place leaves this
    ''' instance as it was.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' The sized constructor allocates all ten vectors only for them to be replaced by clones
        ' below; their length is taken from x.
        Dim m As MassPoint = New MassPoint(Me.x.x.Length)
        m.mass = Me.mass
        m.r = Me.r
        m.x = Me.x.Clone
        m.v = Me.v.Clone
        m.va = Me.va
        m.x0 = Me.x0.Clone
        m.x1 = Me.x1.Clone
        m.v1 = Me.v1.Clone
        m.v2 = Me.v2.Clone
        m.vn = Me.vn.Clone
        m.w = Me.w.Clone
        m.w1 = Me.w1.Clone
        m.a = Me.a.Clone
        Return m
    End Function

    ''' <summary>
    ''' Bits run 1, 2, 4 up to 4096 in field order from mass to a, so a point differing only in mass
    ''' and v yields 1 Or 8 = 9; vector fields use Vector's &lt;&gt; operator.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim Flag As Integer = 0
        Dim m1, m2 As MassPoint
        m1 = Me
        m2 = CType(obj, MassPoint)
        If(m1.mass <> m2.mass) Then
            Flag = Flag Or 1
        End If
        If(m1.r <> m2.r) Then
            Flag = Flag Or 2
        End If
        If(m1.x <> m2.x) Then
            Flag = Flag Or 4
        End If
        If(m1.v <> m2.v) Then
            Flag = Flag Or 8
        End If
        If(m1.va <> m2.va) Then
            Flag = Flag Or 16
        End If
        If(m1.x0 <> m2.x0) Then
            Flag = Flag Or 32
        End If
        If(m1.x1 <> m2.x1) Then
            Flag = Flag Or 64
        End If
        If(m1.v1 <> m2.v1) Then
            Flag = Flag Or 128
        End If
        If(m1.v2 <> m2.v2) Then
            Flag = Flag Or 256
        End If
        If(m1.vn <> m2.vn) Then
            Flag = Flag Or 512
        End If
        If(m1.w <> m2.w) Then
            Flag = Flag Or 1024
        End If
        If(m1.w1 <> m2.w1) Then
            Flag = Flag Or 2048
        End If
        If(m1.a <> m2.a) Then
            Flag = Flag Or 4096
        End If
        Return Flag
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' No type test or Nothing check precedes CompareTo, so other arguments throw instead of
        ' returning False.
        Dim flag As Integer = CompareTo(obj)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Operator =(ByVal lh As MassPoint, ByVal rh As MassPoint) As Boolean
        ' lh must not be Nothing, as CompareTo is called on it directly.
        Dim flag As Integer = lh.CompareTo(rh)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(ByVal lh As MassPoint, ByVal rh As MassPoint) As Boolean
        Return Not(lh = rh)
    End Operator

    ''' <summary>
    ''' mass, r and va stay 0 while all ten vectors get length n.
    ''' </summary>
    Sub New(ByVal n As Integer)
        Me.x = New Vector(n)
        Me.v = New Vector(n)
        Me.x0 = New Vector(n)
        Me.x1 = New Vector(n)
        Me.v1 = New Vector(n)
        Me.v2 = New Vector(n)
        Me.vn = New Vector(n)
        Me.w = New Vector(n)
        Me.w1 = New Vector(n)
        Me.a = New Vector(n)
    End Sub

    Sub New(ByVal px As Vector, ByVal pv As Vector, ByVal pm As Double, ByVal pr As Double)
        Me.mass = pm
        Me.r = pr
        ' px and pv are kept by reference, not cloned, so changes the caller makes to them show up
        ' in this point.
        Me.x = px
        Me.v = pv
        Me.x0 = New Vector(px.x.Length)
        Me.x1 = New Vector(px.x.Length)
        Me.v1 = New Vector(px.x.Length)
        Me.v2 = New Vector(px.x.Length)
        Me.vn = New Vector(px.x.Length)
        Me.w = New Vector(px.x.Length)
        Me.w1 = New Vector(px.x.Length)
        Me.a = New Vector(px.x.Length)
    End Sub
End Class
