''' <summary>
''' Describes meshes. A Polygon holds copies of Triangles, each with three vertices, a normal, two
''' colours and a Material, plus a Local transform stack and a Label. Each Polygon constructor
''' clones its inputs rather than keeping the caller's references, and recomputes every triangle
''' normal from its vertices. The two constructors without range and base also invert each
''' Material.bl; the other two leave it. Clone goes through a range-and-base overload, so a copy
''' keeps its flags. Equality looks only at Base.
''' </summary>
Public Class Local
    Implements ICloneable

    Public lcl As New MyQueue(Of Matrix)
    Public bcmr As Boolean = False

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim i As New Local

        i.lcl = lcl.Clone
        i.bcmr = bcmr

        Return i
    End Function

    ''' <summary>
    ''' Starts from the 4×4 identity and right-multiplies each buffered matrix in index order,
    ''' giving I·buf(0)·buf(1)·…. An empty queue yields the identity. Reordering the entries changes
    ''' the result, since matrix products do not commute.
    ''' </summary>
    Public Function Mat() As Matrix
        Dim i As Integer
        Mat = New Matrix(4)

        Mat = Mat.UnitMat

        For i = 0 To lcl.Count - 1
            Mat *= lcl.buf(i)
        Next
    End Function
End Class

Public Class Material
    Implements ICloneable

    Public ka As Double
    Public kb As Double

    Public bl As Boolean

    ''' <summary>
    ''' Defaults: both coefficients 1 and the flag off.
    ''' </summary>
    Public Sub New()
        ka = 1
        kb = 1
        bl = False
    End Sub

    Public Sub New(ByVal pka As Double, ByVal pkb As Double)
        ka = pka
        kb = pkb
        bl = False
    End Sub

    Public Sub New(ByVal pka As Double, ByVal pkb As Double, ByVal pbl As Boolean)
        ka = pka
        kb = pkb
        bl = pbl
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim o As New Material

        o.ka = ka
        o.kb = kb
        o.bl = bl

        Return o
    End Function
End Class

Partial Public Class Label
    Implements ICloneable

    Public offset As System.Windows.Point
    Public str As Paragraph
    Public col As Microsoft.Xna.Framework.Color

    Public Sub New(ByVal pstr As String, ByVal pofs As System.Windows.Point, ByVal pcol As Microsoft.Xna.Framework.Color)
        offset = pofs
        str = New Paragraph(pstr)
        col = pcol
    End Sub

    Public Sub New(ByVal pstr As String, ByVal pofs As System.Windows.Point)
        offset = pofs
        str = New Paragraph(pstr)
        col = Microsoft.Xna.Framework.Color.White
    End Sub

    ''' <summary>
    ''' The paragraph is cloned rather than shared; offset and colour are value copies.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim i As New Label

        i.offset = offset
        i.str = CType(str.Clone, Paragraph)
        i.col = col

        Return i
    End Function
End Class

Public Class Triangle
    Implements ICloneable

    ''' <summary>
    ''' Three vertices, indices 0 to 2; their order fixes the normal's direction when a Polygon
    ''' recomputes it.
    ''' </summary>
    Public v(2) As Vector
    Public n As Vector
    Public vcol As Microsoft.Xna.Framework.Color
    Public tcol As Microsoft.Xna.Framework.Color
    Public mtr As Material

    Public Sub New()
        Dim i As Integer
        For i = 0 To 2
            v(i) = New Vector(4, True)
        Next

        n = New Vector(4, True)
        vcol = Microsoft.Xna.Framework.Color.White
        tcol = Microsoft.Xna.Framework.Color.Black

        mtr = New Material()
    End Sub

    ''' <summary>
    ''' Clones the first three entries of pv plus the normal and material, so pv needs at least
    ''' three elements.
    ''' </summary>
    Public Sub New(ByVal pv() As Vector, ByVal pn As Vector, ByVal pvc As Microsoft.Xna.Framework.Color, ByVal ptc As Microsoft.Xna.Framework.Color, ByVal pm As Material)
        Dim i As Integer
        For i = 0 To 2
            v(i) = pv(i).Clone
        Next
        n = pn.Clone
        vcol = pvc
        tcol = ptc
        mtr = pm.Clone
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim i As Integer
        Dim o As New Triangle
        For i = 0 To 2
            o.v(i) = v(i).Clone
        Next
        o.n = n.Clone
        o.vcol = vcol
        o.tcol = tcol
        o.mtr = mtr.Clone

        Return o
    End Function
End Class

Public Class Polygon
    Implements IComparable, ICloneable

    Public Local As New Local
    Public v() As Triangle
    ''' <summary>
    ''' Range and Base keep these defaults unless a constructor taking rg and bs sets them.
    ''' </summary>
    Public Range As Double = 1
    Public Base As Double = 2
    Public Label As New Label()

    ''' <summary>
    ''' Clones every triangle, then passes Range, Base and clones of Local and Label to the
    ''' five-argument constructor. That constructor clones again and recomputes normals, but leaves
    ''' mtr.bl as it is.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim i As Integer
        Dim vv(v.Length - 1) As Triangle
        For i = 0 To v.Length - 1
            vv(i) = v(i).Clone
        Next
        Dim p As New Polygon(Local.Clone, vv, Range, Base, Label.Clone)

        Return p
    End Function

    ''' <summary>
    ''' Returns &amp;H1 when Base differs and 0 otherwise; triangles, Local, Range and Label never
    ''' affect equality.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        CompareTo = 0

        With Me
            Dim o As Polygon = obj
            If (.Base <> o.Base) Then
                CompareTo = CompareTo Or &H1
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

    Public Shared Operator =(lh As Polygon, rh As Polygon) As Boolean
        Dim i As Integer = lh.CompareTo(rh)
        If (i = 0) Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(lh As Polygon, rh As Polygon) As Boolean
        Return Not (lh = rh)
    End Operator

    ''' <summary>
    ''' Sets each normal to the unit cross product (v1 − v0) × (v2 − v0); swapping two vertices
    ''' reverses it. An empty array gives an empty v, since n is −1 and ReDim v(−1) has no elements.
    ''' </summary>
    Public Sub New(ByVal lcl As Local, ByVal p() As Triangle)
        Local = lcl.Clone
        Dim i As Integer, n As Integer = p.Length - 1
        ReDim v(n)
        For i = 0 To n
            v(i) = p(i).Clone
        Next
        For i = 0 To n
            Dim v0 As Vector = v(i).v(0).Clone
            Dim v1 As Vector = v(i).v(1).Clone
            Dim v2 As Vector = v(i).v(2).Clone
            Dim v01 As Vector = v1 - v0
            Dim v02 As Vector = v2 - v0
            v(i).n = v01.Cross(v02).NormalVec
            v(i).mtr.bl = Not v(i).mtr.bl
        Next
    End Sub

    ''' <summary>
    ''' Like the two-argument form, but stores Range and Base and does not invert mtr.bl.
    ''' </summary>
    Public Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal rg As Double, bs As Double)
        Local = lcl.Clone
        Range = rg
        Base = bs
        Dim i As Integer, n As Integer = p.Length - 1
        ReDim v(n)
        For i = 0 To n
            v(i) = p(i).Clone
        Next
        For i = 0 To n
            Dim v0 As Vector = v(i).v(0).Clone
            Dim v1 As Vector = v(i).v(1).Clone
            Dim v2 As Vector = v(i).v(2).Clone
            Dim v01 As Vector = v1 - v0
            Dim v02 As Vector = v2 - v0
            v(i).n = v01.Cross(v02).NormalVec
        Next
    End Sub

    ''' <summary>
    ''' Same work as the two-argument form, including the mtr.bl inversion, plus a cloned Label.
    ''' </summary>
    Public Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal lbl As Label)
        Local = lcl.Clone
        Label = lbl.Clone
        Dim i As Integer, n As Integer = p.Length - 1
        ReDim v(n)
        For i = 0 To n
            v(i) = p(i).Clone
        Next
        For i = 0 To n
            Dim v0 As Vector = v(i).v(0).Clone
            Dim v1 As Vector = v(i).v(1).Clone
            Dim v2 As Vector = v(i).v(2).Clone
            Dim v01 As Vector = v1 - v0
            Dim v02 As Vector = v2 - v0
            v(i).n = v01.Cross(v02).NormalVec
            v(i).mtr.bl = Not v(i).mtr.bl
        Next
    End Sub

    ''' <summary>
    ''' Clone relies on this overload, so it must keep mtr.bl unchanged for copies to match their
    ''' source.
    ''' </summary>
    Public Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal rg As Double, bs As Double, ByVal lbl As Label)
        Local = lcl.Clone
        Label = lbl.Clone
        Range = rg
        Base = bs
        Dim i As Integer, n As Integer = p.Length - 1
        ReDim v(n)
        For i = 0 To n
            v(i) = p(i).Clone
        Next
        For i = 0 To n
            Dim v0 As Vector = v(i).v(0).Clone
            Dim v1 As Vector = v(i).v(1).Clone
            Dim v2 As Vector = v(i).v(2).Clone
            Dim v01 As Vector = v1 - v0
            Dim v02 As Vector = v2 - v0
            v(i).n = v01.Cross(v02).NormalVec
        Next
    End Sub

End Class
