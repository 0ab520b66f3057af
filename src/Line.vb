' Holds a line as an array of LineData entries together with a Local, a Label, Range and Base
' values and an Opt flag, and keeps its own copies of all of them. Each constructor clones the
' given Local, every entry and, when passed, the Label, so later changes by the caller do not
' reach the line. Clone builds a full copy through the widest constructor, and equality looks at
' Base alone.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class Line
    Implements IComparable, ICloneable
    Public Local As New Local
    Public v As LineData()
    Public Range As Double = 1.0#
    Public Base As Double = 2.0#
    Public Label As New Label
    Public Opt As Boolean = False

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Each entry is cloned here and again by the constructor, so the copy shares no LineData
        ' with this line or with pnt.
        Dim pnt As LineData() = New LineData(Me.v.Length - 1) {}
        Dim i As Integer
        For i = 0 To Me.v.Length - 1
            pnt(i) = CType(Me.v(i).Clone(), LineData)
        Next
        Dim lin As Line
        lin = New Line(CType(Me.Local.Clone(), Local), pnt, Me.Range, Me.Base, CType(Me.Label.Clone(), Label), Me.Opt)
        Return lin
    End Function

    ''' <summary>
    ''' Only Base is compared, setting bit 1 when it differs; lines whose entries, Range or Label
    ''' differ still return 0 and count as equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim Flag As Integer = 0
        Dim m1, m2 As Line
        m1 = Me
        m2 = CType(obj, Line)
        If(m1.Base <> m2.Base) Then
            Flag = Flag Or CInt(1)
        End If
        Return Flag
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' No type test precedes CompareTo, so a non-Line argument throws from the cast instead of
        ' returning False.
        Dim flag As Integer = CompareTo(obj)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Operator =(ByVal lh As Line, ByVal rh As Line) As Boolean
        ' lh must not be Nothing, since CompareTo is called on it directly.
        Dim flag As Integer = lh.CompareTo(rh)
        If(flag = 0) Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(ByVal lh As Line, ByVal rh As Line) As Boolean
        Return Not(lh = rh)
    End Operator

    ''' <summary>
    ''' Constructors without a Label argument keep the new Label from the field initializer, and
    ''' those without rg and bs keep Range 1 and Base 2.
    ''' </summary>
    Sub New(ByVal lcl As Local, ByVal pv As LineData())
        Me.Local = CType(lcl.Clone(), Local)
        Dim i As Integer
        Dim j As Integer
        ' An empty pv gives j = -1, which allocates an empty array and skips the loop; a Nothing
        ' pv throws.
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal rg As Double, ByVal bs As Double)
        Me.Local = CType(lcl.Clone(), Local)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
        Me.Range = rg
        Me.Base = bs
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal lbl As Label)
        Me.Local = CType(lcl.Clone(), Local)
        Me.Label = CType(lbl.Clone(), Label)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label)
        Me.Local = CType(lcl.Clone(), Local)
        Me.Label = CType(lbl.Clone(), Label)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
        Me.Range = rg
        Me.Base = bs
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal po As Boolean)
        Me.Local = CType(lcl.Clone(), Local)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
        Me.Opt = po
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal rg As Double, ByVal bs As Double, ByVal po As Boolean)
        Me.Local = CType(lcl.Clone(), Local)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
        Me.Range = rg
        Me.Base = bs
        Me.Opt = po
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal lbl As Label, ByVal po As Boolean)
        Me.Local = CType(lcl.Clone(), Local)
        Me.Label = CType(lbl.Clone(), Label)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
        Me.Opt = po
    End Sub

    Sub New(ByVal lcl As Local, ByVal pv As LineData(), ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label, ByVal po As Boolean)
        Me.Local = CType(lcl.Clone(), Local)
        Me.Label = CType(lbl.Clone(), Label)
        Dim i As Integer
        Dim j As Integer
        j = pv.Length - 1
        Me.v = New LineData(j) {}
        For i = 0 To j
            Me.v(i) = CType(pv(i).Clone(), LineData)
        Next
        Me.Range = rg
        Me.Base = bs
        Me.Opt = po
    End Sub
End Class
