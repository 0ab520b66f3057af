' Describes sphere objects. SphereData holds a four-component position Vector, a radius, two XNA
' colors and a Material. Sphere wraps a SphereData together with a Local, a Label and the Range
' and Base numbers. Every constructor and Clone copies the reference-type parts through their own
' Clone rather than keeping the objects passed in. Spheres order and compare equal by Base alone.
Imports Microsoft.Xna.Framework

Public Class SphereData
    Implements ICloneable
    ''' <summary>
    ''' Starts as a plain four-component zero vector.
    ''' </summary>
    Public v As New Vector(4)
    Public r As Double = 0.0
    Public vcol As Color = Color.White
    Public tcol As Color = Color.Black
    Public mtr As New Material
    ''' <summary>
    ''' Vector and Material are cloned; the colors are XNA Color structures, so assignment already
    ''' copies them.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim ret As New SphereData
        ret.v = CType(Me.v.Clone, Vector)
        ret.r = Me.r
        ret.vcol = Me.vcol
        ret.tcol = Me.tcol
        ret.mtr = CType(Me.mtr.Clone, Material)
        Return ret
    End Function
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Clones pv and pm, so later changes to the caller's Vector or Material do not reach this
    ''' object.
    ''' </summary>
    Public Sub New(ByVal pv As Vector, ByVal pr As Double, ByVal pvc As Color, ByVal ptc As Color, ByVal pm As Material)
        v = CType(pv.Clone, Vector)
        r = pr
        vcol = pvc
        tcol = ptc
        mtr = CType(pm.Clone, Material)
    End Sub
End Class


Public Class Sphere
    Implements IComparable
    Implements ICloneable
    '球面オブジェクトを定義するための関数とデータの集合
    Public Local As New Local
    Public v As SphereData
    ''' <summary>
    ''' Defaults kept by the two constructors that do not take rg and bs; Base is the only key for
    ''' CompareTo, Equals and the = operator.
    ''' </summary>
    Public Range As Double = 1.0
    Public Base As Double = 2.0
    Public Label As New Label
    Public Function Clone() As Object Implements ICloneable.Clone
        ' The five-argument constructor clones each argument again, so every part passes through
        ' Clone twice.
        Dim ret As New Sphere(CType(Me.Local.Clone, Local), CType(Me.v.Clone, SphereData), Me.Range, Me.Base, CType(Me.Label.Clone, Label))
        Return ret
    End Function
    ''' <summary>
    ''' Only Base is compared, and spheres sort by it: negative, zero or positive as Base is less
    ''' than, equal to or greater than the other's. Two spheres with the same Base are therefore
    ''' equal whatever their position, radius or colors.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim ret As Integer = 0
        Dim lh As Sphere = Me
        Dim rh As Sphere = CType(obj, Sphere)
        ret = lh.Base.CompareTo(rh.Base)
        Return ret
    End Function
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        ' TypeOf is False for Nothing and for other types, so those come out unequal instead of
        ' reaching the cast in CompareTo.
        If Not TypeOf obj Is Sphere Then Return False
        Dim ret As Integer = CompareTo(obj)
        If ret = 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Both operands must be non-Nothing, since CompareTo reads the Base of each.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal lh As Sphere, ByVal rh As Sphere) As Boolean
        Dim ret As Integer = lh.CompareTo(rh)
        If ret = 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Overloads Shared Operator <>(ByVal lh As Sphere, ByVal rh As Sphere) As Boolean
        Return Not (lh = rh)
    End Operator

    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData)
        Local = CType(lcl.Clone, Local)
        v = CType(pv.Clone, SphereData)
    End Sub

    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal rg As Double, ByVal bs As Double)
        Local = CType(lcl.Clone, Local)
        v = CType(pv.Clone, SphereData)
        Range = rg
        Base = bs
    End Sub

    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal lbl As Label)
        Local = CType(lcl.Clone, Local)
        Label = CType(lbl.Clone, Label)
        v = CType(pv.Clone, SphereData)
    End Sub

    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label)
        Local = CType(lcl.Clone, Local)
        Label = CType(lbl.Clone, Label)
        v = CType(pv.Clone, SphereData)
        Range = rg
        Base = bs
    End Sub
End Class
