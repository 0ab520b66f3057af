''' <summary>
''' Holds a vector of doubles in x. When bHomo is set, x(0) is the homogeneous weight and the
''' coordinates follow it. The element-wise operators clone their operands and divide homogeneous
''' ones through by x(0) with Homogeneous. They then work from index 1, so the weight stays 1, while
''' plain vectors use every index. The vector and matrix operators answer a size mismatch, and
''' scalar / answers a zero divisor, with a zero vector or 0 instead of an exception. Angles,
''' rotations, projections, point–line distances and form conversions are built on this arithmetic.
''' </summary>
Public Class Vector
    Implements IComparable
    Implements ICloneable
    '次元を決める要素の数　Vector(2)なら2次元　Vector(4)なら4次元、Vector(3,True)なら3次元同次座標ベクトル
    Public x() As Double
    '同次座標系のベクトルであればTrue
    Public bHomo As Boolean

    ''' <summary>
    ''' Uses the plain array constructor and then copies bHomo, because the (array, True)
    ''' constructor would replace a weight such as 2 in x(0) with 1.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        '自身のクローンをつくって返す
        Dim ret(x.Length - 1) As Double
        For i As Integer = 0 To x.Length - 1
            ret(i) = Me.x(i)
        Next i
        Dim v As New Vector(ret)
        v.bHomo = bHomo
        Return v
    End Function

#Region "比較演算子"
    ''' <summary>
    ''' Returns a bit mask of differences, not an ordering sign. Bit 0 marks differing bHomo, bit 1
    ''' differing length, and bit i + 2 each differing shared component, compared exactly. Example:
    ''' plain (1, 2, 3) against (1, 5, 3) gives &amp;H4 &lt;&lt; 1 = 8.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim ret As Integer = 0
        Dim a As Vector = Me
        Dim b As Vector = CType(obj, Vector)
        If a.bHomo <> b.bHomo Then
            ret = ret Or &H1
        End If
        If a.x.Length <> b.x.Length Then
            ret = ret Or &H2
        End If
        For i As Integer = 0 To Math.Min(a.x.Length, b.x.Length) - 1
            If a.x(i) <> b.x(i) Then
                ret = ret Or (&H4 << i)
            End If
        Next i
        Return ret
    End Function
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim ret As Integer = CompareTo(obj)
        If ret = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overloads Shared Operator =(ByVal lh As Vector, ByVal rh As Vector) As Boolean
        Dim ret As Integer = lh.CompareTo(rh)
        If ret = 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Overloads Shared Operator <>(ByVal lh As Vector, ByVal rh As Vector) As Boolean
        Return Not (lh = rh)
    End Operator
#End Region

    Public Sub New(ByVal n As Integer)
        '何次元かを与えて生成
        ReDim x(n - 1)
        For i As Integer = 0 To n - 1
            x(i) = 0
        Next i
        bHomo = False
    End Sub
    Public Sub New(ByVal px() As Double)
        ReDim x(px.Length - 1)
        For i As Integer = 0 To px.Length - 1
            x(i) = px(i)
        Next i
        bHomo = False
    End Sub
    Public Sub New(ByVal n As Integer, ByVal pb As Boolean)
        '何次元かとそれが同次座標系であるかを与えて生成
        ReDim x(n - 1)
        For i As Integer = 0 To n - 1
            x(i) = 0
        Next i
        bHomo = pb
        If bHomo Then
            x(0) = 1
        End If
    End Sub

    ''' <summary>
    ''' With pb True the weight in px(0) is replaced: New({2, 4, 6, 8}, True) holds (1, 4, 6, 8),
    ''' not the point (2, 3, 4).
    ''' </summary>
    Public Sub New(ByVal px() As Double, ByVal pb As Boolean)
        ReDim x(px.Length - 1)
        For i As Integer = 0 To px.Length - 1
            x(i) = px(i)
        Next i
        bHomo = pb
        If bHomo Then
            x(0) = 1
        End If
    End Sub

#Region "算術演算子"
    ''' <summary>
    ''' The result takes lh's length and flag, and a mismatch gives lh's zero vector. Only lh's flag
    ''' decides normalizing, and rh is then divided by its own x(0) too. Example: homogeneous (2, 2,
    ''' 4, 6) + (1, 1, 1, 1) sum to (1, 2, 3, 4), the skipped weight keeping the constructor's 1.
    ''' </summary>
    Public Overloads Shared Operator +(ByVal lh As Vector, ByVal rh As Vector) As Vector
        '加算
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        If lh.x.Length <> rh.x.Length Then
            Return New Vector(lh.x.Length, lh.bHomo)
        End If

        Dim tmp As Integer = 0
        Const bit As Integer = &H1
        Dim a As Vector = CType(lh.Clone, Vector)
        Dim b As Vector = CType(rh.Clone, Vector)
        '同次座標系であれば法線座標系に。
        If a.bHomo Then
            tmp = tmp Or bit
            a = a.Homogeneous
            b = b.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            ret.x(i) = a.x(i) + b.x(i)
        Next i

        Return ret
    End Operator

    Public Overloads Shared Operator -(ByVal lh As Vector, ByVal rh As Vector) As Vector
        '減算
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        If lh.x.Length <> rh.x.Length Then
            Return New Vector(lh.x.Length, lh.bHomo)
        End If

        Dim tmp As Integer = 0
        Const bit As Integer = &H1
        Dim a As Vector = CType(lh.Clone, Vector)
        Dim b As Vector = CType(rh.Clone, Vector)
        If a.bHomo Then
            tmp = tmp Or bit
            a = a.Homogeneous
            b = b.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            ret.x(i) = a.x(i) - b.x(i)
        Next i
        Return ret
    End Operator

    ''' <summary>
    ''' Dot product, 0 on a length mismatch; homogeneous operands leave the weight out, so (2, 2, 4,
    ''' 6) * (1, 1, 1, 1) = 1 + 2 + 3 = 6.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal lh As Vector, ByVal rh As Vector) As Double
        '内積を返す
        Dim ret As Double = 0
        If lh.x.Length <> rh.x.Length Then
            Return ret
        End If
        Dim tmp As Integer = 0
        Const bit As Integer = &H1
        Dim a As Vector = CType(lh.Clone, Vector)
        Dim b As Vector = CType(rh.Clone, Vector)
        If a.bHomo Then
            tmp = tmp Or bit
            a = a.Homogeneous
            b = b.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            ret += a.x(i) * b.x(i)
        Next i
        Return ret
    End Operator

    ''' <summary>
    ''' Sums the component quotients over the same indices as the dot product and returns 0 at once
    ''' if any divisor component is 0. Example: (2, 6) / (1, 3) = 2 + 2 = 4, while (2, 6) / (1, 0) =
    ''' 0.
    ''' </summary>
    Public Overloads Shared Operator /(ByVal lh As Vector, ByVal rh As Vector) As Double
        Dim ret As Double = 0
        If lh.x.Length <> rh.x.Length Then
            Return ret
        End If
        Dim tmp As Integer = 0
        Const bit As Integer = &H1
        Dim a As Vector = CType(lh.Clone, Vector)
        Dim b As Vector = CType(rh.Clone, Vector)
        If a.bHomo Then
            tmp = tmp Or bit
            a = a.Homogeneous
            b = b.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            If b.x(i) = 0 Then
                Return 0
            End If
            ret += a.x(i) / b.x(i)
        Next i
        Return ret
    End Operator

    ''' <summary>
    ''' rh's row count and first row length must match lh, or a zero vector is returned. Component i
    ''' is v dotted with row i of rh.TransposedMat. A homogeneous v is normalized and its flag
    ''' cleared, so the inner Vector * Vector includes index 0 and leaves the rows unscaled. The
    ''' result is flagged homogeneous again, with its weight taken from the product.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal lh As Vector, ByVal rh As Matrix) As Vector
        'Matrixによる変換
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        If lh.x.Length <> rh.x.Length Or lh.x.Length <> rh.x(0).x.Length Then
            Return New Vector(lh.x.Length, lh.bHomo)
        End If
        Dim v As Vector = CType(lh.Clone, Vector)
        If v.bHomo Then
            v = v.Homogeneous
            v.bHomo = False
            ret.bHomo = True
        End If
        Dim b As Matrix = rh.TransposedMat
        For i As Integer = 0 To v.x.Length - 1
            ret.x(i) = v * b.x(i)
        Next i
        Return ret
    End Operator

    ''' <summary>
    ''' Same shape rules as the matrix product, but each component is the Vector / Vector quotient
    ''' sum against row i of rh.TransposedMat, so a row with a zero entry gives 0 there.
    ''' </summary>
    Public Overloads Shared Operator /(ByVal lh As Vector, ByVal rh As Matrix) As Vector
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        If lh.x.Length <> rh.x.Length Or lh.x.Length <> rh.x(0).x.Length Then
            Return New Vector(lh.x.Length, lh.bHomo)
        End If
        Dim v As Vector = CType(lh.Clone, Vector)
        If v.bHomo Then
            v = v.Homogeneous
            v.bHomo = False
            ret.bHomo = True
        End If
        Dim b As Matrix = rh.TransposedMat
        For i As Integer = 0 To v.x.Length - 1
            ret.x(i) = v / b.x(i)
        Next i
        Return ret
    End Operator

    ''' <summary>
    ''' Adds rh to each coordinate after normalizing a homogeneous lh: (2, 2, 4, 6) + 1 gives (1, 2,
    ''' 3, 4).
    ''' </summary>
    Public Overloads Shared Operator +(ByVal lh As Vector, ByVal rh As Double) As Vector
        'スカラー加算
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        Dim v As Vector = CType(lh.Clone, Vector)
        Dim a As Double = rh
        Const bit As Integer = 1
        Dim tmp As Integer = 0
        If v.bHomo Then
            tmp = bit
            v = v.Homogeneous
        End If
        For i As Integer = tmp To v.x.Length - 1
            ret.x(i) = v.x(i) + a
        Next i

        Return ret
    End Operator

    Public Overloads Shared Operator -(ByVal lh As Vector, ByVal rh As Double) As Vector
        'スカラー減算
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        Dim v As Vector = CType(lh.Clone, Vector)
        Dim a As Double = rh
        Const bit As Integer = 1
        Dim tmp As Integer = 0
        If v.bHomo Then
            tmp = bit
            v = v.Homogeneous
        End If
        For i As Integer = tmp To v.x.Length - 1
            ret.x(i) = v.x(i) - a
        Next i
        Return ret
    End Operator

    Public Overloads Shared Operator *(ByVal lh As Vector, ByVal rh As Double) As Vector
        'スカラー乗算　直交座標系でも同次座標系でもスカラー積のみを実行する。同次座標はその成分を計算する。
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        Dim v As Vector = CType(lh.Clone, Vector)
        Dim a As Double = rh
        Const bit As Integer = 1
        Dim tmp As Integer = 0
        If v.bHomo Then
            tmp = bit
            v = v.Homogeneous
        End If
        For i As Integer = tmp To v.x.Length - 1
            ret.x(i) = v.x(i) * a
        Next i
        Return ret
    End Operator

    ''' <summary>
    ''' NormalVec and ProjectAxis rely on this zero-divisor branch to turn a zero length into a zero
    ''' vector rather than NaN components.
    ''' </summary>
    Public Overloads Shared Operator /(ByVal lh As Vector, ByVal rh As Double) As Vector
        'スカラー除算　直交座標系でも同次座標系でもスカラー積のみを実行する。同次座標はその成分を計算する。
        Dim ret As New Vector(lh.x.Length, lh.bHomo)
        If rh = 0 Then
            Return New Vector(lh.x.Length, lh.bHomo)
        End If
        Dim v As Vector = CType(lh.Clone, Vector)
        Dim a As Double = rh
        Const bit As Integer = 1
        Dim tmp As Integer = 0
        If v.bHomo Then
            tmp = bit
            v = v.Homogeneous
        End If
        For i As Integer = tmp To v.x.Length - 1
            ret.x(i) = v.x(i) / a
        Next i
        Return ret
    End Operator
#End Region

    ''' <summary>
    ''' Same sum as the * operator but without its length check, so rh needs at least as many
    ''' components as Me; extra ones are ignored.
    ''' </summary>
    Public Function Dot(ByVal rh As Vector) As Double
        '内積を返す
        Dim ret As Double = 0
        Dim tmp As Integer = 0
        Const bit As Integer = 1
        Dim a As Vector = CType(Me.Clone, Vector)
        Dim b As Vector = CType(rh.Clone, Vector)
        If a.bHomo Then
            tmp = tmp Or bit
            a = a.Homogeneous
            b = b.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            ret += a.x(i) * b.x(i)
        Next i
        Return ret
    End Function

    ''' <summary>
    ''' The z part of the cross product of two planar vectors, its sign giving the turn from Me to
    ''' rh; 0 when either is not 2D. Example: (1, 0) with (0, 1) gives 1, and with (0, −1) gives −1.
    ''' </summary>
    Public Function Cross2D(ByVal rh As Vector) As Double
        Dim ret As Double = 0
        If x.Length <> 2 Or x.Length <> rh.x.Length Then
            Return ret
        End If
        ret = x(0) * rh.x(1) - x(1) * rh.x(0)
        Return ret
    End Function

    ''' <summary>
    ''' Accepts 3 or 4 components matching rh, since And binds tighter than Or. Homogeneous inputs
    ''' become 3D points through ToNormal, and the result gets weight 1. A plain 4-component input
    ''' uses x(0) to x(2) and returns only 3 components. Example: (1, 0, 0) × (0, 1, 0) = (0, 0, 1).
    ''' </summary>
    Public Function Cross(ByVal rh As Vector) As Vector
        '外積を返す　左手系　同次表現は判定のみ
        Dim ret As Vector
        If x.Length <> 3 And x.Length <> 4 Or x.Length <> rh.x.Length Then
            Return New Vector(x.Length, bHomo)
        End If
        Dim a As Vector = CType(Me.Clone, Vector)
        Dim b As Vector = CType(rh.Clone, Vector)
        If bHomo Then
            a = a.Homogeneous.ToNormal
            b = b.Homogeneous.ToNormal
        End If
        Dim c(2) As Double
        c(0) = a.x(1) * b.x(2) - a.x(2) * b.x(1)
        c(1) = a.x(2) * b.x(0) - a.x(0) * b.x(2)
        c(2) = a.x(0) * b.x(1) - a.x(1) * b.x(0)
        '元が同次座標系であればその成分を返す
        ret = New Vector(c)
        If bHomo Then
            ret = ret.ToHomo
        End If
        Return ret
    End Function


    Public Function ZeroVec() As Vector
        'ゼロベクトルをつくって返す
        Dim ret(x.Length - 1) As Double
        For i As Integer = 0 To x.Length - 1
            ret(i) = 0
        Next i
        Return New Vector(ret, bHomo)
    End Function

    ''' <summary>
    ''' An index past the end gives the zero vector. With bHomo the weight is forced to 1, so
    ''' UnitVec(0) is (1, 0, 0, 0) and UnitVec(2) is (1, 0, 1, 0).
    ''' </summary>
    Public Function UnitVec(ByVal a As Integer) As Vector
        'a番目の方向が単位長さである単位ベクトルをつくって返す
        Dim ret As Vector
        If x.Length - 1 < a Then
            ret = ZeroVec()
        Else
            ret = ZeroVec()
            ret.x(a) = 1
            If bHomo Then
                ret.x(0) = 1
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Example: (3, 4) gives (0.6, 0.8); a zero vector stays zero because scalar / returns a zero
    ''' vector for a zero divisor.
    ''' </summary>
    Public Function NormalVec() As Vector
        Return Me / Me.Abs
    End Function

    Public Function NormalVec(ByVal a As Vector) As Vector
        '自身からaへ向かう単位ベクトルを返す
        Dim ret As Vector = a - Me
        Return ret.NormalVec
    End Function

    ''' <summary>
    ''' Homogeneous vectors count only normalized coordinates: (2, 6, 8, 0) becomes (1, 3, 4, 0) and
    ''' gives 9 + 16 = 25.
    ''' </summary>
    Public Function SquareAbs() As Double
        '二乗ノルムを返す
        Dim ret As Double = 0
        Dim a As Vector = CType(Me.Clone, Vector)
        Dim tmp As Integer = 0
        Const bit As Integer = 1
        If a.bHomo Then
            tmp = bit
            a = a.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            ret += a.x(i) * a.x(i)
        Next i
        Return ret
    End Function

    Public Function Abs() As Double
        'ノルムを返す
        Return Math.Sqrt(SquareAbs())
    End Function

    ''' <summary>
    ''' Divides by Abs directly, so unlike NormalVec a zero vector yields NaN components from 0 / 0.
    ''' </summary>
    Public Function DirectionCosine() As Vector
        Dim ret As New Vector(x.Length, bHomo)
        Dim d As Double = Abs()
        Dim tmp As Integer = 0
        Const bit As Integer = 1
        Dim a As Vector = CType(Me.Clone, Vector)
        If a.bHomo Then
            tmp = bit
            a = a.Homogeneous
        End If
        For i As Integer = tmp To a.x.Length - 1
            ret.x(i) = a.x(i) / d
        Next i
        Return ret
    End Function

    ''' <summary>
    ''' In radians. For 2D vectors the sign comes from Cross2D, giving −π to π; other sizes give 0
    ''' to π. Example: (1, 0) to (0, −1) has cosine 0 and cross −1, so the result is −π/2.
    ''' </summary>
    Public Function Theta(ByVal rh As Vector) As Double
        'ベクトルlh,rh間の角度を計算　次元が等しい必要あり
        Dim a As Double = 1
        Dim b As Double = 0
        Dim c As Double
        If x.Length = 2 Then
            c = Cross2D(rh)
            If c < 0 Then
                a = -1
            End If
        End If
        b = Dot(rh) / (Abs() * rh.Abs)
        ' Rounding can put the cosine of (anti)parallel vectors just past ±1; a zero vector's NaN
        ' passes through.
        b = Math.Max(-1.0, Math.Min(1.0, b))
        Return Math.Acos(b) * a
    End Function

    ''' <summary>
    ''' True for angles above −π/2 up to π/2 inclusive, so in 2D exactly −π/2 fails while π/2
    ''' passes; a NaN angle fails both tests and returns True.
    ''' </summary>
    Public Function ThetaN(ByVal rh As Vector) As Boolean
        '2ベクトル間の角度が-π/2~π/2の範囲内かどうか
        Dim a As Double = Theta(rh)
        If a <= -Math.PI / 2 Or Math.PI / 2 < a Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Counterclockwise rotation by theta radians for 2D vectors. Example: (1, 0) by π/2 gives (0,
    ''' 1) up to rounding, since Math.Cos(π/2) is not exactly 0.
    ''' </summary>
    Public Function Rot2D(ByVal theta As Double) As Vector
        Dim ret() As Double
        If x.Length <> 2 Then
            Return New Vector(x.Length, bHomo)
        End If
        ReDim ret(x.Length - 1)
        ret(0) = Me.x(0) * Math.Cos(theta) - Me.x(1) * Math.Sin(theta)
        ret(1) = Me.x(0) * Math.Sin(theta) + Me.x(1) * Math.Cos(theta)
        Return New Vector(ret)
    End Function

    ''' <summary>
    ''' Applies v cosθ + (k × v) sinθ + k (k · v)(1 − cosθ), with k the unit axis, xb holding k × v
    ''' and xc holding k (k · v). Only the first three coordinates rotate. Example: (1, 0, 0) about
    ''' (0, 0, 1) by π/2 has k × v = (0, 1, 0) and k · v = 0, giving about (0, 1, 0).
    ''' </summary>
    Public Function RotAxis(ByVal axis As Vector, ByVal theta As Double) As Vector
        Dim a As Vector
        Dim b As Vector
        Dim c As Vector
        Dim retVec As Vector
        Dim xa() As Double
        Dim xb() As Double
        Dim xc() As Double
        If Me.x.Length <> 3 And Me.x.Length <> 4 Or Me.x.Length <> axis.x.Length Then
            Return New Vector(Me.x.Length, bHomo)
        End If
        a = CType(Me.Clone, Vector)
        '同次座標系なら法線座標系にする
        If a.bHomo Then
            a = a.Homogeneous.ToNormal
        End If
        If axis.bHomo Then
            axis = axis.Homogeneous.ToNormal
        End If
        '単位ベクトルにする
        axis = axis / axis.Abs
        ReDim xa(2)
        xa(0) = a.x(0)
        xa(1) = a.x(1)
        xa(2) = a.x(2)
        retVec = New Vector(xa) * Math.Cos(theta)
        ReDim xb(2)
        xb(0) = (0 - axis.x(2) * a.x(1)) + (axis.x(1) * a.x(2))
        xb(1) = (axis.x(2) * a.x(0)) + (0 - axis.x(0) * a.x(2))
        xb(2) = (-axis.x(1) * a.x(0)) + (axis.x(0) * a.x(1)) + 0
        b = New Vector(xb) * Math.Sin(theta)
        ReDim xc(2)
        xc(0) = (axis.x(0) * axis.x(0) * a.x(0))
        xc(0) = xc(0) + (axis.x(0) * axis.x(1) * a.x(1))
        xc(0) = xc(0) + (axis.x(0) * axis.x(2) * a.x(2))
        xc(1) = (axis.x(1) * axis.x(0) * a.x(0))
        xc(1) = xc(1) + (axis.x(1) * axis.x(1) * a.x(1))
        xc(1) = xc(1) + (axis.x(1) * axis.x(2) * a.x(2))
        xc(2) = (axis.x(2) * axis.x(0) * a.x(0))
        xc(2) = xc(2) + (axis.x(2) * axis.x(1) * a.x(1))
        xc(2) = xc(2) + (axis.x(2) * axis.x(2) * a.x(2))
        c = New Vector(xc) * (1 - Math.Cos(theta))
        retVec = retVec + b + c
        '元が同次座標系であればその成分を返す
        If Me.bHomo Then
            retVec = retVec.ToHomo
        ElseIf Me.x.Length = 4 Then
            retVec = New Vector({retVec.x(0), retVec.x(1), retVec.x(2), Me.x(3)})
        End If
        Return retVec
    End Function

    ''' <summary>
    ''' Needs 4 components on both vectors. Me is divided by its own x(0) even when bHomo is False.
    ''' The product with the matrix from Quaternion.RotAxisQuat is an operator of Matrix.
    ''' </summary>
    Public Function RotAxisQuat(ByVal axis As Vector, ByVal theta As Double) As Vector
        '四元数による回転
        If x.Length <> 4 Or x.Length <> axis.x.Length Then
            Return New Vector(x.Length, bHomo)
        End If
        Dim qROT As New Quaternion
        Dim a As Vector = CType(Me.Clone, Vector)
        a = a.Homogeneous
        Dim mat As New Matrix(4)
        mat = mat.UnitMat
        mat = qROT.RotAxisQuat(axis, theta).Matrix
        a = mat * a
        Return a
    End Function

    ''' <summary>
    ''' Evaluates (axis * (Me · axis)) / |axis|², so the axis need not be unit length, and a zero
    ''' axis gives a zero vector. Example: (3, 4) onto (2, 0) gives (12, 0) / 4 = (3, 0).
    ''' </summary>
    Public Function ProjectAxis(ByVal axis As Vector) As Vector
        '基になるベクトルを軸に射影　射影先と元の次元が等しくないと動作しない。
        If x.Length <> axis.x.Length Then
            Return New Vector(x.Length, bHomo)
        End If
        Return axis * Me.Dot(axis) / axis.SquareAbs
    End Function

    ''' <summary>
    ''' Distance from p to the infinite line through a and b, by Pythagoras on |ap| and its
    ''' projection onto ab; Me is not used. Example: p = (3, 4), a = (0, 0), b = (1, 0) gives √(25 −
    ''' 9) = 4.
    ''' </summary>
    Public Function DistanceDotLine(ByVal p As Vector, ByVal a As Vector, ByVal b As Vector) As Double
        Dim ab As Vector = b - a
        Dim ap As Vector = p - a
        Dim dist As Double = ap.Abs
        Dim h As Double = ap.ProjectAxis(ab).Abs
        If dist < h Then
            Return 0
        End If
        Return Math.Sqrt(dist * dist - h * h)
    End Function

    ''' <summary>
    ''' The lines run through a0, a1 and b0, b1 with unit directions va and vb. The closest points
    ''' a0 + aK va and b0 + bK vb go to reta and retb, and the result is the distance between them.
    ''' </summary>
    Public Function DistancePointLineLine(ByRef reta As Vector, ByRef retb As Vector, ByVal a0 As Vector, ByVal a1 As Vector, ByVal b0 As Vector, ByVal b1 As Vector) As Double
        '2直線間の最短距離とそのときの各直線上の点の座標を返す
        Dim dist As Double = 0
        Dim ba As Vector = b0 - a0
        Dim ab As Vector = a0 - b0
        Dim va As Vector = a0.NormalVec(a1)
        Dim vb As Vector
        Dim aK As Double
        Dim bK As Double
        ' A line given by two equal points takes the other line's direction reversed. The pair
        ' then tests as parallel below, so DistanceDotLine gives the point-to-line distance, with
        ' reta and retb left at a0 and b0.
        If b0 = b1 Then
            vb = va * -1
        Else
            vb = b0.NormalVec(b1)
        End If
        If a0 = a1 Then
            If b0 = b1 Then
                reta = a0
                retb = b0
                Return ba.Abs
            End If
            va = vb * -1
        End If
        '平行なら直線と単一の点で距離を計算する。
        ' Rounding can leave the squared cosine of parallel directions just under 1. The line
        ' through a0 along va stands for a degenerate first line.
        If 1 - va.Dot(vb) * va.Dot(vb) < 0.000000000001 Then
            reta = a0
            retb = b0
            Return DistanceDotLine(b0, a0, a0 + va)
        End If
        ' With c = va · vb, both parameters divide by 1 − c², which the parallel test keeps away
        ' from 0. Example: a0 = (0, 0, 0), a1 = (1, 0, 0), b0 = (0, 0, 1), b1 = (0, 1, 1) give c =
        ' 0, aK = bK = 0 and distance 1.
        aK = (1 / (1 - (va.Dot(vb) * va.Dot(vb)))) * ((va.Dot(ba)) + (va.Dot(vb) * vb.Dot(ab)))
        bK = (1 / (1 - (va.Dot(vb) * va.Dot(vb)))) * (vb.Dot(ab) + (va.Dot(vb) * va.Dot(ba)))
        ' Expands |(a0 + aK va) − (b0 + bK vb)|² term by term, using |va| = |vb| = 1.
        dist = a0.Abs * a0.Abs + (aK * aK) + (2 * aK * va.Dot(a0)) + b0.Abs * b0.Abs + (bK * bK) + (2 * bK * vb.Dot(b0)) - 2 * a0.Dot(b0) - 2 * aK * va.Dot(b0) - 2 * bK * vb.Dot(a0) - 2 * aK * bK * va.Dot(vb)
        reta = a0 + va * aK
        retb = b0 + vb * bK
        Return Math.Sqrt(dist)
    End Function

    ''' <summary>
    ''' True only for a distance of exactly 0, meaning the lines meet; reta and retb are filled
    ''' either way.
    ''' </summary>
    Public Function PointLineLine(ByRef reta As Vector, ByRef retb As Vector, ByVal a0 As Vector, ByVal a1 As Vector, ByVal b0 As Vector, ByVal b1 As Vector) As Boolean
        Dim d As Double = DistancePointLineLine(reta, retb, a0, a1, b0, b1)
        If d <> 0 Then
            Return False
        End If
        Return True
    End Function

    Public Function DistanceLineLine(ByVal a0 As Vector, ByVal a1 As Vector, ByVal b0 As Vector, ByVal b1 As Vector) As Double
        '直線間の最小距離を返す
        Dim ab As New Vector(a0.x.Length, a0.bHomo)
        Dim ba As New Vector(a0.x.Length, a0.bHomo)
        Return DistancePointLineLine(ab, ba, a0, a1, b0, b1)
    End Function

    ''' <summary>
    ''' Divides every component, x(0) included, by x(0) and keeps the flag: (2, 2, 4, 6) gives (1,
    ''' 1, 2, 3). A zero weight gives infinite or NaN components.
    ''' </summary>
    Public Function Homogeneous() As Vector
        '各成分をx(0)で割って同次座標を正規化する
        Dim ret As New Vector(Me.x.Length, Me.bHomo)
        For i As Integer = 0 To x.Length - 1
            ret.x(i) = Me.x(i) / Me.x(0)
        Next i
        Return ret
    End Function

    ''' <summary>
    ''' The result always has weight 1 and copies without dividing: (3, 4) gives (1, 3, 4), and (2,
    ''' 2, 4, 6) gives (1, 2, 4, 6).
    ''' </summary>
    Public Function ToHomo() As Vector
        '同次座標系に変換　x.Lengthが3を超えれば2番目からの3成分で変換する
        Dim ret As Vector
        Dim ti As Integer = 0
        Dim n As Integer = x.Length
        If n > 3 Then
            ti = 1
            n = 3
        End If
        ret = New Vector(n + 1, True)
        ret.x(0) = 1
        For i As Integer = 0 To n - 1
            ret.x(i + 1) = Me.x(i + ti)
        Next i
        Return ret
    End Function

    ''' <summary>
    ''' Divides by the weight and drops it, giving a plain vector one shorter: (2, 2, 4, 6) gives
    ''' (1, 2, 3). bHomo is not checked.
    ''' </summary>
    Public Function ToNormal() As Vector
        '法線座標系に変換　同次座標系でのみ使用可能
        Dim ret As New Vector(x.Length - 1)
        For i As Integer = 1 To x.Length - 1
            ret.x(i - 1) = Me.x(i) / Me.x(0)
        Next i
        Return ret
    End Function

    ''' <summary>
    ''' Reads x(0) as the rotation angle in radians, not halved, and x(1) to x(3) as the axis made
    ''' unit length, then builds m, the 3×3 axis–angle rotation matrix. In the 4×4 result, row 0 is
    ''' (1, 0, 0, 0). Rows 1 to 3 are a 0 followed by each row of m rescaled to unit length, all
    ''' flagged plain.
    ''' </summary>
    Public Function Matrix() As Matrix
        '四元数を行列に変換
        Dim ret As New Matrix(4)
        If x.Length <> 4 Then
            Return ret.UnitMat
        End If
        Dim v As New Vector(4, True)
        Dim a, b, sita As Double
        Dim n As Vector
        Dim m As Matrix
        n = New Vector({x(1), x(2), x(3)}).NormalVec
        sita = x(0)
        '回転角
        a = Math.Cos(sita) '余弦
        b = 1 - a
        m = New Matrix(3)
        m.x(0).x(0) = a + (b * n.x(0) * n.x(0))
        m.x(0).x(1) = (b * n.x(0) * n.x(1)) - (Math.Sin(sita) * n.x(2))
        m.x(0).x(2) = (b * n.x(2) * n.x(0)) + (Math.Sin(sita) * n.x(1))
        m.x(1).x(0) = (b * n.x(0) * n.x(1)) + (Math.Sin(sita) * n.x(2))
        m.x(1).x(1) = a + (b * n.x(1) * n.x(1))
        m.x(1).x(2) = (b * n.x(1) * n.x(2)) - (Math.Sin(sita) * n.x(0))
        m.x(2).x(0) = (b * n.x(2) * n.x(0)) - (Math.Sin(sita) * n.x(1))
        m.x(2).x(1) = (b * n.x(1) * n.x(2)) + (Math.Sin(sita) * n.x(0))
        m.x(2).x(2) = a + (b * n.x(2) * n.x(2))
        ret.x(0) = v.UnitVec(0)
        ret.x(0).bHomo = False
        For i As Integer = 1 To 3
            ret.x(i) = m.x(i - 1).NormalVec.ToHomo
            ret.x(i).x(0) = 0
            ret.x(i).bHomo = False
        Next i
        Return ret
    End Function

    ''' <summary>
    ''' With s the squared sum of x(0) to x(3), returns ((−x0² + x1² + x2² + x3²) / s, 2 x0 x1 / s,
    ''' 2 x0 x2 / s, 2 x0 x3 / s). This has length 1 for any nonzero input, and a zero vector gives
    ''' NaN. Example: (1, 1, 0, 0) has s = 2 and gives (0, 1, 0, 0).
    ''' </summary>
    Public Function Sphere4D() As Quaternion
        Dim ret As New Quaternion
        Dim a As Double = 0
        For i As Integer = 0 To 3
            a += x(i) * x(i)
        Next i
        ret.q.x(0) = -x(0) * x(0)
        For i As Integer = 1 To 3
            ret.q.x(0) += x(i) * x(i)
        Next i
        ret.q.x(0) = ret.q.x(0) / a
        For i As Integer = 1 To 3
            ret.q.x(i) = ((2 * x(0)) * x(i)) / a
        Next i
        Return ret
    End Function
End Class
