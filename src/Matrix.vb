''' <summary>
''' Stores a matrix as an array of row Vectors and provides element-wise and matrix arithmetic,
''' transposition, inversion, determinants, Jacobi eigen-decomposition and rotation helpers.
''' Inversion and determinants augment the matrix with an identity block. LUDMat feeds [A|I] to
''' SubLUD for LU elimination and back substitution, InverseMat00 feeds it to SimEQ for Gauss-Jordan
''' reduction, and each reads the inverse from the right half. EigenVec drives Jacobi with scratch
''' matrices, and Diagonal and DiagonalMat repackage its eigenvalues or rotation matrix. The
''' rotation and quaternion helpers treat a 4×4 matrix as homogeneous with index 0 as the scale
''' slot, so Homogeneous, Trace, QT and Vector read the rotation block from indices 1 to 3.
''' </summary>
Public Class Matrix
    Implements IComparable, ICloneable


    ''' <summary>
    ''' Rows of the matrix; methods that need the column count read it from x(0), so rows are
    ''' expected to share one length.
    ''' </summary>
    Public x As Vector()
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Each row is cloned here, and the Matrix(Vector()) constructor clones each row once more.
        Dim newx As Vector() = New Vector(x.Length - 1) {}
        For n = 0 To x.Length - 1
            newx(n) = DirectCast(x(n).Clone, Vector)
        Next
        Return New Matrix(newx)
    End Function

    ''' <summary>
    ''' Returns a bit mask, not an ordering. Bit 0 is set when the row count or the first row's
    ''' length differs, and bit i+1 (2 &lt;&lt; i) is set when row i differs under Vector's =
    ''' operator, checked up to the shorter row count. For two 3-row matrices differing only in row
    ''' 2 this gives 2 &lt;&lt; 2 = 8. Zero means equal. obj must be a Matrix or DirectCast throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim epsilon As Integer = 0
        Dim i As Integer
        With Me
            Dim lh As Matrix = Me
            Dim rh As Matrix = DirectCast(obj, Matrix)
            If lh.x.Length <> rh.x.Length Or lh.x(0).x.Length <> rh.x(0).x.Length Then
                epsilon = epsilon Or (1 << 0)
            End If
            For i = 0 To Math.Min(lh.x.Length, rh.x.Length) - 1
                If Not (lh.x(i) = rh.x(i)) Then epsilon = epsilon Or (2 << i)
            Next
            Return epsilon
        End With
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        If Me.CompareTo(obj) = 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Equality and Equals both mean CompareTo found no difference bits.
    ''' </summary>
    Public Shared Operator =(ByVal lh As Matrix, ByVal rh As Matrix) As Boolean
        If lh.CompareTo(rh) = 0 Then Return True
        Return False
    End Operator
    Public Shared Operator <>(ByVal lh As Matrix, ByVal rh As Matrix) As Boolean
        Return Not (lh = rh)
    End Operator


    Public Sub New(ByVal m As Integer, ByVal n As Integer)
        ReDim x(m - 1)
        For i As Integer = 0 To m - 1
            x(i) = New Vector(n)
        Next
    End Sub

    ''' <summary>
    ''' Stores clones of px's rows rather than the caller's Vector objects.
    ''' </summary>
    Public Sub New(ByVal px As Vector())
        ReDim x(px.Length - 1)
        For i As Integer = 0 To px.Length - 1
            x(i) = DirectCast(px(i).Clone(), Vector)
        Next

    End Sub

    ''' <summary>
    ''' Copies the top-left m×n block of the 2-D array; px must have at least m rows and n columns.
    ''' </summary>
    Public Sub New(ByVal px As Double(,), ByVal m As Integer, ByVal n As Integer)
        ReDim x(m - 1)
        For i As Integer = 0 To m - 1
            Dim p As Double() = New Double(n - 1) {}
            For j As Integer = 0 To n - 1
                p(j) = px(i, j)
            Next
            x(i) = New Vector(p)
        Next
    End Sub


    ''' <summary>
    ''' ZeroMat, UnitMat, the scalar operators and the failure paths of the matrix operators all
    ''' build their results with this square constructor.
    ''' </summary>
    Public Sub New(ByVal n As Integer)
        'submat-zero
        ReDim x(n - 1)
        For i As Integer = 0 To n - 1
            x(i) = New Vector(n)
        Next
    End Sub

    Public Shared Operator +(ByVal lh As Matrix, ByVal rh As Matrix) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        ' Needs lh square and rh with the same row count; otherwise a fresh n×n matrix is returned
        ' instead of an exception. Only row counts are compared here.
        If lh.x.Length <> rh.x.Length Or lh.x.Length <> lh.x(0).x.Length Then Return New Matrix(lh.x.Length)
        For i As Integer = 0 To lh.x.Length - 1
            ret.x(i) = lh.x(i) + rh.x(i)
        Next
        Return ret
    End Operator
    Public Shared Operator -(ByVal lh As Matrix, ByVal rh As Matrix) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        ' Same shape rule as +, applied row by row with subtraction.
        If lh.x.Length <> rh.x.Length Or lh.x.Length <> lh.x(0).x.Length Then Return New Matrix(lh.x.Length)
        For i As Integer = 0 To lh.x.Length - 1
            ret.x(i) = lh.x(i) - rh.x(i)
        Next
        Return ret
    End Operator
    Public Shared Operator *(ByVal lh As Matrix, ByVal rh As Matrix) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        If lh.x.Length <> rh.x.Length Or lh.x.Length <> lh.x(0).x.Length Then Return New Matrix(lh.x.Length)
        ' Transposing rh turns its columns into rows, so entry (i, j) is row i of lh times column
        ' j of rh under Vector's * operator.
        Dim rht As Matrix = rh.TransposedMat
        For i As Integer = 0 To lh.x.Length - 1
            For j As Integer = 0 To lh.x.Length - 1
                ret.x(i).x(j) = lh.x(i) * rht.x(j)
            Next
        Next
        Return ret
    End Operator
    Public Shared Operator /(ByVal lh As Matrix, ByVal rh As Matrix) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        If lh.x.Length <> rh.x.Length Or lh.x.Length <> lh.x(0).x.Length Then Return New Matrix(lh.x.Length)
        ' Same row-by-column pattern as *, but each entry uses Vector's / operator between row i
        ' of lh and column j of rh.
        Dim rht As Matrix = rh.TransposedMat
        For i As Integer = 0 To lh.x.Length - 1
            For j As Integer = 0 To lh.x.Length - 1
                ret.x(i).x(j) = lh.x(i) / rht.x(j)
            Next
        Next
        Return ret
    End Operator

    Public Shared Operator *(ByVal lh As Matrix, ByVal rh As Vector) As Vector
        Dim lv As New Vector(rh.x.Length)
        ' The vector's length must equal lh's row count; otherwise a new vector of that length is
        ' returned.
        If lh.x.Length <> rh.x.Length Then Return New Vector(rh.x.Length)
        Dim rv As Vector = DirectCast(rh.Clone(), Vector)
        ' A homogeneous input is passed through Homogeneous on a clone and treated as ordinary for
        ' the row products. The result carries the homogeneous flag instead, and rh itself is
        ' untouched.
        If rv.bHomo Then
            rv = rv.Homogeneous
            rv.bHomo = False
            lv.bHomo = True
        End If
        For i As Integer = 0 To rv.x.Length - 1
            lv.x(i) = lh.x(i) * rv
        Next
        Return lv
    End Operator
    Public Shared Operator /(ByVal lh As Matrix, ByVal rh As Vector) As Vector
        Dim lv As New Vector(rh.x.Length)
        If lh.x.Length <> rh.x.Length Then Return New Vector(rh.x.Length)
        Dim rv As Vector = DirectCast(rh.Clone(), Vector)
        ' Same homogeneous handling as Matrix*Vector, with Vector's / operator per row.
        If rv.bHomo Then
            rv = rv.Homogeneous
            rv.bHomo = False
            lv.bHomo = True
        End If
        For i As Integer = 0 To rv.x.Length - 1
            lv.x(i) = lh.x(i) / rv
        Next
        Return lv
    End Operator
    Public Shared Operator +(ByVal lh As Matrix, ByVal rh As Double) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        ' The scalar is applied to each row through Vector's scalar operator, replacing the rows
        ' of the fresh n×n result.
        For i As Integer = 0 To lh.x.Length - 1
            ret.x(i) = lh.x(i) + rh
        Next
        Return ret
    End Operator

    Public Shared Operator -(ByVal lh As Matrix, ByVal rh As Double) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        For i As Integer = 0 To lh.x.Length - 1
            ret.x(i) = lh.x(i) - rh
        Next
        Return ret
    End Operator
    Public Shared Operator *(ByVal lh As Matrix, ByVal rh As Double) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        For i As Integer = 0 To lh.x.Length - 1
            ret.x(i) = lh.x(i) * rh
        Next
        Return ret
    End Operator
    Public Shared Operator /(ByVal lh As Matrix, ByVal rh As Double) As Matrix
        Dim ret As New Matrix(lh.x.Length)
        ' A zero divisor returns the freshly built n×n matrix instead of dividing.
        If rh = 0 Then Return ret
        For i As Integer = 0 To lh.x.Length - 1
            ret.x(i) = lh.x(i) / rh
        Next
        Return ret
    End Operator

    Public Function ZeroMat() As Matrix
        Return New Matrix(x.Length)
    End Function
    Public Function UnitMat() As Matrix
        Dim ret As New Matrix(x.Length)
        Dim zerovec As New Vector(x.Length)
        For i As Integer = 0 To x.Length - 1
            ' Row i of the result is UnitVec(i) of a length-n zero vector.
            ret.x(i) = zerovec.UnitVec(i)
        Next
        Return ret
    End Function
    Public Function TransposedMat() As Matrix
        ' The column count comes from row 0. A 2×3 matrix gives a 3×2 one with newmat(i)(j) =
        ' x(j)(i).
        Dim newmat As New Matrix(x(0).x.Length, x.Length)
        For i As Integer = 0 To x(0).x.Length - 1
            For j As Integer = 0 To x.Length - 1
                newmat.x(i).x(j) = x(j).x(i)
            Next
        Next
        Return newmat
    End Function


    ''' <summary>
    ''' Runs LU elimination in place on the first m columns of an m×n array, then solves for the
    ''' other n−m columns. Returns 1 when m is outside 1..n, 2 on a zero pivot and 0 on success; iex
    ''' counts row swaps for the determinant sign. On success the L multipliers sit below the
    ''' diagonal, U sits on and above it, and columns m..n−1 hold U⁻¹L⁻¹ applied to the row-swapped
    ''' right block.
    ''' </summary>
    Function SubLUD(ByVal mx As Matrix, ByVal m As Integer, ByVal n As Integer, ByRef iex As Integer) As Integer

        Dim a As Double
        Dim j As Integer
        iex = 0
        If m <= 0 Or m > n Then Return 1
        If m > 1 Then
            ' Forward elimination over the first m−1 columns. The pivot is the first nonzero entry
            ' at or below the diagonal, not the largest one.
            For i As Integer = 0 To m - 1 - 1
                For j = i To m - 1
                    a = mx.x(j).x(i)
                    If a <> 0.0 Then Exit For
                Next
                ' If no nonzero entry was found, j has run past the end and a holds the last zero
                ' entry checked.
                If a = 0.0 Then
                    Return 2
                End If
                ' Whole rows are swapped, including multipliers already stored left of column i,
                ' so L stays consistent with the permuted rows.
                If j <> i Then
                    For k As Integer = 0 To n - 1
                        Dim d As Double = mx.x(i).x(k)
                        mx.x(i).x(k) = mx.x(j).x(k)
                        mx.x(j).x(k) = d
                    Next
                    iex += 1
                End If
                For j = i + 1 To m - 1
                    ' The multiplier is stored in the slot it eliminates, which becomes L's entry.
                    Dim wk As Double = mx.x(j).x(i) / a
                    mx.x(j).x(i) = wk
                    For k As Integer = i + 1 To n - 1
                        mx.x(j).x(k) = mx.x(j).x(k) - mx.x(i).x(k) * wk
                    Next
                Next
            Next
            ' With no right-hand columns there is nothing to back-substitute, so the last diagonal
            ' entry is not checked here.
            If m = n Then Return 0
        End If
        If mx.x(m - 1).x(m - 1) = 0.0 Then Return 2
        ' Back substitution starts with the last row, whose right part is divided by U(m−1,m−1).
        a = 1.0 / mx.x(m - 1).x(m - 1)
        For i As Integer = m To n - 1
            mx.x(m - 1).x(i) *= a
        Next
        If m = 1 Then Return 0
        ' Going upward, X(i,k) = (B(i,k) − Σ_{j>i} U(i,j)·X(j,k)) / U(i,i), so every row used on
        ' the right has already been solved.
        For i As Integer = m - 2 To 0 Step -1
            a = mx.x(i).x(i)
            For k As Integer = m To n - 1
                Dim d As Double = 0.0
                For j = m - 1 To i + 1 Step -1
                    d += mx.x(i).x(j) * mx.x(j).x(k)
                Next
                mx.x(i).x(k) = (mx.x(i).x(k) - d) / a
            Next
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Augments the square matrix with an identity block, runs SubLUD and splits the result. l gets
    ''' the unit-diagonal multipliers, u the upper triangle, and dt the product of u's diagonal,
    ''' negated for an odd swap count. The return value is the inverse from the right half. l and u
    ''' must be n×n already and describe the row-swapped matrix. On failure a zero n×n matrix is
    ''' returned and l, u and dt are untouched. Example: [[0,1],[2,3]] swaps once, U's diagonal is 2
    ''' and 1, dt = −2, and the inverse is [[−1.5,0.5],[1,0]].
    ''' </summary>
    Public Function LUDMat(ByRef l As Matrix, ByRef u As Matrix, ByRef dt As Double) As Matrix
        Dim newmat As New Matrix(x.Length, x.Length)
        Dim iex As Integer, mx As New Matrix(x.Length, (x.Length) * 2)
        Dim im As New Matrix(x.Length, x.Length)
        iex = 0
        ' nrow is the augmented width 2n, passed to SubLUD as its column count.
        Dim ncol As Integer = x.Length, nrow As Integer = ncol + ncol
        For i As Integer = 0 To ncol - 1
            For k As Integer = 0 To nrow - 1
                If k < ncol Then
                    mx.x(i).x(k) = x(i).x(k)
                Else
                    If k = i + ncol Then
                        mx.x(i).x(k) = 1.0
                    Else
                        mx.x(i).x(k) = 0.0
                    End If
                End If
            Next
        Next

        Dim ret As Integer = SubLUD(mx, ncol, nrow, iex)
        If ret <> 0 Then
            Return im.ZeroMat
        End If

        dt = 1.0
        For i As Integer = 0 To ncol - 1
            For k As Integer = 0 To ncol - 1
                If k < i Then
                    l.x(i).x(k) = mx.x(i).x(k)
                    u.x(i).x(k) = 0.0
                ElseIf k = i Then
                    l.x(i).x(k) = 1.0
                    u.x(i).x(k) = mx.x(i).x(k)
                    dt = dt * mx.x(i).x(k)
                Else
                    l.x(i).x(k) = 0.0
                    u.x(i).x(k) = mx.x(i).x(k)
                End If
            Next
        Next
        If iex Mod 2 <> 0 Then dt = -dt
        For i As Integer = 0 To ncol - 1
            For k As Integer = 0 To ncol - 1
                im.x(i).x(k) = mx.x(i).x(k + ncol)
            Next
        Next

        Return im
    End Function


    ''' <summary>
    ''' Reduces this matrix in place by Gauss-Jordan elimination: the first m columns become the
    ''' identity and columns m..n−1 become the solution for those right-hand columns. dt gets the
    ''' determinant of the left m×m block, or 0 when m is outside 1..n or a column has no nonzero
    ''' pivot. In those cases the freshly allocated mx is returned and Me may already be partly
    ''' reduced.
    ''' </summary>
    Public Function SimEQ(ByVal m As Integer, ByVal n As Integer, ByRef dt As Double) As Matrix
        Dim mx As New Matrix(x.Length, x(0).x.Length)
        Dim buf As Double
        Dim p As Double
        If m < 1 Or m > n Then
            dt = 0
            mx.ZeroMat()
            Return mx
        End If
        ' m = 1 divides row 0 into mx without touching Me; a zero leading entry leaves mx as
        ' allocated.
        If m = 1 Then
            buf = x(0).x(0)
            If buf <> 0.0 Then
                For k As Integer = 0 To n - 1
                    mx.x(0).x(k) = x(0).x(k) / buf
                Next
            End If
            dt = buf
            Return mx
        End If
        buf = 1.0
        For i As Integer = 0 To m - 1
            Dim s As Integer = i
            ' Finds the first row at or below i with a nonzero entry in column i.
            While s < m AndAlso Me.x(s).x(i) = 0
                s += 1
            End While
            If s >= m Then
                dt = 0.0
                mx.ZeroMat()
                Return mx
            End If
            ' Columns left of i are already zero in both rows, so swapping from column i onward is
            ' enough.
            If s <> i Then
                For k As Integer = i To n - 1
                    p = Me.x(i).x(k)
                    Me.x(i).x(k) = Me.x(s).x(k)
                    Me.x(s).x(k) = p
                Next
                buf = -buf
            End If
            p = Me.x(i).x(i)
            ' buf accumulates the pivots, with its sign flipped per swap, giving the determinant
            ' once every column is done.
            buf = buf * p
            Me.x(i).x(i) = 1.0
            For k As Integer = i + 1 To n - 1
                Me.x(i).x(k) = Me.x(i).x(k) / p
            Next
            ' Column i is cleared from every other row, above as well as below, so no back
            ' substitution is needed afterwards.
            For j As Integer = 0 To m - 1
                If i <> j Then
                    p = Me.x(j).x(i)
                    Me.x(j).x(i) = 0.0
                    For k As Integer = i + 1 To n - 1
                        Me.x(j).x(k) = Me.x(j).x(k) - Me.x(i).x(k) * p
                    Next
                End If
            Next
        Next
        dt = buf
        ' The result is the same object as Me, not a copy.
        mx = Me
        Return mx
    End Function
    Public Function InverseMat(ByRef dt As Double) As Matrix
        Return Me.InverseMat00(dt)
    End Function
    ''' <summary>
    ''' Builds [A|I] in a scratch matrix, reduces it with SimEQ and copies the right half; Me is
    ''' left unchanged. SimEQ reduces the scratch matrix in place, so its return value is not
    ''' needed. dt is the determinant, and the copied half is only the inverse when dt is nonzero,
    ''' because SimEQ stops early on a missing pivot.
    ''' </summary>
    Public Function InverseMat00(ByRef dt As Double) As Matrix
        Dim m As Integer = Me.x.Length
        Dim mx As New Matrix(Me.x.Length, Me.x.Length * 2)
        Dim n As Integer
        Dim umx As New Matrix(x.Length, x.Length)
        If m < 1 Then Return Me.ZeroMat()
        n = m + m
        For i As Integer = 0 To m - 1
            For k As Integer = 0 To m - 1
                mx.x(i).x(k) = Me.x(i).x(k)
            Next
        Next
        For i As Integer = 0 To m - 1
            For k As Integer = 0 To m - 1
                If i = k Then
                    mx.x(i).x(k + m) = 1.0
                Else
                    mx.x(i).x(k + m) = 0.0
                End If
            Next
        Next
        mx.SimEQ(m, n, dt)
        For i As Integer = 0 To m - 1
            For k As Integer = 0 To m - 1
                umx.x(i).x(k) = mx.x(i).x(k + m)
            Next
        Next
        Return umx
    End Function

    ''' <summary>
    ''' Runs Gauss-Jordan on a clone without row swaps. Every row operation is repeated on ret,
    ''' which starts as the unit matrix, so ret ends as the inverse. dt is only set to −1 here. A
    ''' non-square matrix returns the unit matrix. Each diagonal entry used as a pivot must be
    ''' nonzero, since 1/0 is infinite in Double arithmetic.
    ''' </summary>
    Public Function InverseMat01(ByRef dt As Double) As Matrix
        dt = -1.0
        Dim ret As New Matrix(x.Length, x(0).x.Length)
        Dim pivot As Double
        ret = ret.UnitMat
        If (x.Length <> x(0).x.Length) Then Return ret
        Dim mx As Matrix = DirectCast(Me.Clone, Matrix)
        Dim n As Integer = ret.x.Length - 1


        For p As Integer = 0 To n
            pivot = 1 / mx.x(p).x(p)

            For j As Integer = 0 To n
                mx.x(p).x(j) *= +pivot
                ret.x(p).x(j) *= +pivot
            Next

            For i As Integer = 0 To n
                If p <> i Then
                    ' The factor for row i is read after row p was scaled to a leading 1, so
                    ' subtracting clears column p.
                    pivot = mx.x(i).x(p)

                    For j As Integer = 0 To n
                        mx.x(i).x(j) -= mx.x(p).x(j) * pivot
                        ret.x(i).x(j) -= ret.x(p).x(j) * pivot
                    Next

                End If

            Next
        Next
        Return ret

    End Function
    ''' <summary>
    ''' dt starts at −1 and is replaced by the determinant only when LUDMat succeeds. The temporary
    ''' l and u matrices are discarded.
    ''' </summary>
    Public Function DeterminMatInvMat(ByRef dt As Double) As Matrix
        dt = -1
        Return LUDMat(New Matrix(x.Length, x.Length), New Matrix(x.Length, x.Length), dt)
    End Function

    Public Function DeterminMat() As Double
        Dim value As Double
        ' value starts at 0 and LUDMat leaves it alone on failure, so a zero pivot makes this
        ' report 0.
        LUDMat(New Matrix(x.Length, x.Length), New Matrix(x.Length, x.Length), value)
        Return value
    End Function

    ''' <summary>
    ''' Absolute value, used by Jacobi to find the largest off-diagonal entry.
    ''' </summary>
    Function fabs(ByVal x As Double) As Double
        Dim xx As Double = x
        If (xx < 0.0) Then xx *= -1.0
        Return xx
    End Function

    ''' <summary>
    ''' Classical Jacobi eigenvalue method. A1 starts as a copy of A and X1 as the identity. Each
    ''' pass zeroes the largest off-diagonal entry of A1 with a plane rotation built into A2,
    ''' accumulates the rotation into X2, then copies both back. Returns 0 when every off-diagonal
    ''' magnitude is below eps, and 1 when ct rotations are used up or ct ≤ 0. All matrices must be
    ''' at least n×n; on return A1's diagonal holds the eigenvalue estimates and X1's columns the
    ''' matching vectors.
    ''' </summary>
    Public Function Jacobi(ByVal n As Integer, ByVal ct As Integer, ByVal eps As Double, ByRef A As Matrix, ByRef A1 As Matrix, ByRef A2 As Matrix, ByRef X1 As Matrix, ByRef X2 As Matrix) As Integer
        Dim ex As Integer = 0, flg As Integer = 1, maxA As Double, maxp As Integer = 0, maxq As Integer = 0
        Dim t As Double, c As Double, s As Double, y As Double, z As Double

        For i As Integer = 0 To n - 1
            For j As Integer = 0 To n - 1
                A1.x(i).x(j) = A.x(i).x(j)
                X1.x(i).x(j) = 0.0
            Next
            X1.x(i).x(i) = 1.0
        Next

        While flg > 0 And ex < ct

            ' 最大要素の絶対値を求める
            maxA = 0.0
            ' Both triangles are scanned, and the strict > keeps the first of equal magnitudes, so
            ' for symmetric input the entry with p < q wins.
            For i As Integer = 0 To n - 1
                For j As Integer = 0 To n - 1
                    If (i <> j) Then
                        If (fabs(A1.x(i).x(j)) > maxA) Then
                            maxA = fabs(A1.x(i).x(j))
                            maxp = i
                            maxq = j
                        End If
                    End If
                Next
            Next

            ' 最大要素がeps未満ならば終了
            If (maxA < eps) Then
                flg = 0
            Else
                ' The angle comes from y = −a_pq and z = (a_pp − a_qq)/2, with s and c chosen so
                ' the new (p,q) entry is zero. Example: [[2,1],[1,2]] gives y = −1, z = 0, t = 0
                ' and s = c = √0.5, so the new diagonal is 1 and 3.
                y = -A1.x(maxp).x(maxq)
                z = 0.5 * (A1.x(maxp).x(maxp) - A1.x(maxq).x(maxq))
                t = fabs(z) / Math.Sqrt(y * y + z * z)
                s = Math.Sqrt(0.5 * (1.0 - t))
                If (y * z < 0.0) Then s = -s
                c = Math.Sqrt(1.0 - s * s)
                For i As Integer = 0 To n - 1
                    If (i = maxp) Then
                        For j As Integer = 0 To n - 1
                            If (j = maxp) Then
                                ' The diagonal formulas use 2·A1(p,q), treating A1(p,q) and
                                ' A1(q,p) as equal, so A must be symmetric.
                                A2.x(maxp).x(maxp) = A1.x(maxp).x(maxp) * c * c + A1.x(maxq).x(maxq) * s * s - 2 * A1.x(maxp).x(maxq) * s * c
                            Else
                                If (j = maxq) Then
                                    ' The rotation is chosen to make this entry zero, so zero is
                                    ' stored directly.
                                    A2.x(maxp).x(maxq) = 0.0
                                Else
                                    A2.x(maxp).x(j) = A1.x(maxp).x(j) * c - A1.x(maxq).x(j) * s
                                End If
                            End If
                        Next
                    Else
                        If (i = maxq) Then
                            For j As Integer = 0 To n - 1
                                If (j = maxq) Then
                                    A2.x(maxq).x(maxq) = A1.x(maxp).x(maxp) * s * s + A1.x(maxq).x(maxq) * c * c + 2 * A1.x(maxp).x(maxq) * s * c
                                Else
                                    If (j = maxp) Then
                                        A2.x(maxq).x(maxp) = 0.0
                                    Else
                                        A2.x(maxq).x(j) = A1.x(maxq).x(j) * c + A1.x(maxp).x(j) * s
                                    End If
                                End If
                            Next
                        Else
                            ' Rows other than p and q change only in columns p and q.
                            For j As Integer = 0 To n - 1
                                If (j = maxp) Then
                                    A2.x(i).x(maxp) = A1.x(i).x(maxp) * c - A1.x(i).x(maxq) * s
                                Else
                                    If (j = maxq) Then
                                        A2.x(i).x(maxq) = A1.x(i).x(maxq) * c + A1.x(i).x(maxp) * s
                                    Else
                                        A2.x(i).x(j) = A1.x(i).x(j)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
                ' X2 is X1 times the rotation, so only columns p and q change.
                For i As Integer = 0 To n - 1
                    For j As Integer = 0 To n - 1
                        If (j = maxp) Then
                            X2.x(i).x(maxp) = X1.x(i).x(maxp) * c - X1.x(i).x(maxq) * s
                        Else
                            If (j = maxq) Then
                                X2.x(i).x(maxq) = X1.x(i).x(maxq) * c + X1.x(i).x(maxp) * s
                            Else
                                X2.x(i).x(j) = X1.x(i).x(j)
                            End If
                        End If
                    Next
                Next
                ex += 1

                ' A2 and X2 are fully rewritten on each pass and copied back so the next pass
                ' starts from the rotated matrices.
                For i As Integer = 0 To n - 1
                    For j As Integer = 0 To n - 1
                        A1.x(i).x(j) = A2.x(i).x(j)
                        X1.x(i).x(j) = X2.x(i).x(j)
                    Next
                Next
            End If
        End While

        Return flg
    End Function

    ''' <summary>
    ''' Checks that A is square and that det and eigen match its size, returning 1 otherwise, the
    ''' same code Jacobi uses for non-convergence. On success the reduced diagonal goes into det and
    ''' the accumulated rotations into eigen, whose columns are the eigenvectors. On failure det and
    ''' eigen keep their old contents. A is only read.
    ''' </summary>
    Public Function EigenVec(ByVal ct As Integer, ByVal eps As Double, ByRef A As Matrix, ByRef det As Vector, ByRef eigen As Matrix) As Integer
        Dim A1 As Matrix
        Dim A2 As Matrix
        Dim X1 As Matrix
        Dim X2 As Matrix
        Dim i As Integer, j As Integer, n As Integer
        If (A.x.Length <> A.x(0).x.Length) Then Return 1
        If (A.x.Length <> det.x.Length) Then Return 1
        If (A.x.Length <> eigen.x.Length Or eigen.x.Length <> eigen.x(0).x.Length) Then Return 1

        A1 = New Matrix(A.x.Length)
        A2 = New Matrix(A.x.Length)

        X1 = New Matrix(A.x.Length)
        X2 = New Matrix(A.x.Length)

        n = A.x.Length
        j = Jacobi(n, ct, eps, A, A1, A2, X1, X2)

        If (j = 0) Then
            For i = 0 To n - 1
                det.x(i) = A1.x(i).x(i)
            Next
            For i = 0 To n - 1
                For k As Integer = 0 To n - 1
                    eigen.x(i).x(k) = X1.x(i).x(k)
                Next
            Next
        End If
        Return j
    End Function

    ''' <summary>
    ''' Returns a copy of EigenVec's eigenvector matrix, not a diagonal matrix. It returns a fresh
    ''' n×n matrix when Jacobi does not converge within ct rotations.
    ''' </summary>
    Public Function DiagonalMat(ByVal ct As Integer, ByVal eps As Double) As Matrix
        Dim ret As Integer
        Dim det As New Vector(x.Length)
        Dim eig As New Matrix(x.Length)
        Dim diag As Matrix
        ret = EigenVec(ct, eps, Me, det, eig)
        If ret <> 0 Then Return New Matrix(x.Length)
        diag = New Matrix(x.Length)
        For i As Integer = 0 To x.Length - 1
            For k = 0 To x.Length - 1
                diag.x(i).x(k) = eig.x(i).x(k)
            Next
        Next
        Return diag
    End Function
    Public Function DiagonalMat() As Matrix
        ' Defaults are at most 1000 rotations and an off-diagonal tolerance of 1e-10.
        Return DiagonalMat(1000, 1.0E-10)
    End Function

    ''' <summary>
    ''' Places EigenVec's eigenvalues on the diagonal of a fresh n×n matrix. On failure the fresh
    ''' matrix comes back with nothing placed.
    ''' </summary>
    Public Function Diagonal(ByVal ct As Integer, ByVal eps As Double) As Matrix
        Dim ret As Integer
        Dim det As New Vector(x.Length)
        Dim eig As New Matrix(x.Length)
        Dim diag As Matrix
        ret = EigenVec(ct, eps, Me, det, eig)
        If ret <> 0 Then Return New Matrix(x.Length)
        diag = New Matrix(x.Length)
        For i As Integer = 0 To x.Length - 1
            diag.x(i).x(i) = det.x(i)
        Next
        Return diag
    End Function
    Public Function Diagonal() As Matrix
        Return Diagonal(1000, 1.0E-10)
    End Function

#Region "dot"
#Region "rotation"
    ''' <summary>
    ''' Accepts a 3×3 matrix with a 3-component axis or a 4×4 matrix with a 4-component axis;
    ''' anything else returns a fresh matrix of the row count. The axis is divided by V.Abs and fed
    ''' to the standard axis-angle rotation formula, with theta in radians. In the 3×3 case the
    ''' rotation alone is returned and Me's entries are unused. In the 4×4 case it is embedded below
    ''' a row-0 unit vector and multiplied on the right of Me.
    ''' </summary>
    Public Function RotAxis(ByVal axis As Vector, ByVal theta As Double) As Matrix
        ' And binds tighter than Or, so this reads (3×3 with a length-3 axis) or (4×4 with a
        ' length-4 axis).
        If Not (x.Length = 3 And x(0).x.Length = 3 And x.Length = axis.x.Length Or _
                x.Length = 4 And x(0).x.Length = 4 And x.Length = axis.x.Length) Then
            Return New Matrix(x.Length)
        End If
        Dim ax, ay, az, s, c As Double
        Dim A, U As Matrix
        Dim V As Vector
        Dim ret As Matrix
        Dim i As Integer
        V = New Vector(3)
        U = New Matrix(3)
        If x.Length = 3 Then
            V = DirectCast(axis.Clone, Vector)
        Else
            V = axis.ToNormal
        End If
        V /= V.Abs
        ax = V.x(0)
        ay = V.x(1)
        az = V.x(2)
        c = Math.Cos(theta)
        s = Math.Sin(theta)

        A = New Matrix(3)
        A.x(0).x(0) = c + ax * ax * (1.0 - c)
        A.x(0).x(1) = ax * ay * (1 - c) - az * s
        A.x(0).x(2) = ax * az * (1 - c) + ay * s

        A.x(1).x(0) = ay * ax * (1 - c) + az * s
        A.x(1).x(1) = c + ay * ay * (1 - c)
        A.x(1).x(2) = ay * az * (1 - c) - ax * s

        A.x(2).x(0) = az * ax * (1 - c) - ay * s
        A.x(2).x(1) = az * ay * (1 - c) + ax * s
        A.x(2).x(2) = c + az * az * (1 - c)
        If (x.Length = 3) Then Return A
        ret = New Matrix(4)
        i = 0
        ' Row 0 is the unit vector for the homogeneous slot. Rows 1 to 3 take A's rows through
        ' ToHomo, with element 0 cleared.
        ret.x(i) = ret.x(i).UnitVec(0)
        For i = 0 To 2
            ret.x(i + 1) = A.x(i).ToHomo
            ret.x(i + 1).x(0) = 0
        Next

        Return Me * ret
    End Function

    ''' <summary>
    ''' Uses the same shape checks as RotAxis. The rotation converts Me to a normalised quaternion,
    ''' calls the Quaternion type's RotAxisQuat, and converts back through its Matrix member.
    ''' </summary>
    Public Function RotAxisQuat(ByVal axis As Vector, ByVal theta As Double) As Matrix
        If Not (x.Length = 3 And x(0).x.Length = 3 And x.Length = axis.x.Length Or _
                x.Length = 4 And x(0).x.Length = 4 And x.Length = axis.x.Length) Then
            Return New Matrix(x.Length)
        End If
        Dim matq As Quaternion
        Dim A As New Matrix(x.Length)

        matq = Me.Quaternion
        A = matq.RotAxisQuat(axis, theta).Matrix
        Return A
    End Function
#End Region

#Region "Homogeneous"
    ''' <summary>
    ''' Treats x(0)(0) as the scale: rows from 1 on are divided by it, and row 0 stays the unit row
    ''' from UnitMat. A zero scale returns the unit matrix. Example: x(0)(0) = 2 turns row [0,4,0,0]
    ''' into [0,2,0,0].
    ''' </summary>
    Public Function Homogeneous() As Matrix
        Dim i As Integer = 0, j As Integer = 0
        Dim ret As New Matrix(x.Length)
        ret = ret.UnitMat
        If x(0).x(0) = 0.0 Then
            Return ret
        End If
        For i = 1 To x.Length - 1
            For j = 0 To x(0).x.Length - 1
                ret.x(i).x(j) = x(i).x(j) / x(0).x(0)
            Next
        Next
        Return ret
    End Function
#End Region

    Public Function Pos() As Vector
        Dim lv As New Vector(4, True)
        lv = lv.ZeroVec()
        ' The zero vector is created with the homogeneous flag and applied to Me through the
        ' Matrix·Vector operator.
        lv = Me * lv
        Return lv
    End Function

#Region "Quaternion"
    ''' <summary>
    ''' Sums the diagonal from index 1, skipping the homogeneous slot, so for a 4×4 transform it is
    ''' the trace of the 3×3 rotation block; the unit matrix gives 3.
    ''' </summary>
    Public Function Trace() As Double
        Dim s As Double = 0.0
        For i As Integer = 1 To x.Length - 1
            s += x(i).x(i)
        Next
        Return s
    End Function
    Public Function QSIGN(ByVal x As Double) As Double
        ' Zero counts as positive, so the sign factor is never 0.
        If (0 <= x) Then Return 1 Else Return -1
    End Function
    Public Function QNORM(ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double) As Double
        Return Math.Sqrt(a * a + b * b + c * c + d * d)
    End Function


    ''' <summary>
    ''' Converts the rotation block (indices 1 to 3 of the homogeneous copy) into quaternion
    ''' components; it needs at least four rows and columns. Each squared magnitude is a ±
    ''' combination of the diagonal, clamped at 0 so Sqrt never gets a negative. The largest
    ''' component stays positive, and the others take signs from off-diagonal differences or sums. b
    ''' is True only when q.x(0) was largest. Example: the 4×4 unit matrix gives (1, 0, 0, 0) with b
    ''' True.
    ''' </summary>
    Public Function QT(ByRef b As Boolean) As Quaternion
        Dim q As Double
        Dim mx As Matrix
        Dim ret As New Quaternion
        mx = DirectCast(Clone, Matrix)
        mx = mx.Homogeneous
        ret.q.x(0) = (mx.x(1).x(1) + mx.x(2).x(2) + mx.x(3).x(3) + 1) / 4
        ret.q.x(1) = (mx.x(1).x(1) - mx.x(2).x(2) - mx.x(3).x(3) + 1) / 4
        ret.q.x(2) = (-mx.x(1).x(1) + mx.x(2).x(2) - mx.x(3).x(3) + 1) / 4
        ret.q.x(3) = (-mx.x(1).x(1) - mx.x(2).x(2) + mx.x(3).x(3) + 1) / 4
        If ret.q.x(0) < 0.0 Then ret.q.x(0) = 0.0
        If ret.q.x(1) < 0.0 Then ret.q.x(1) = 0.0
        If ret.q.x(2) < 0.0 Then ret.q.x(2) = 0.0
        If ret.q.x(3) < 0.0 Then ret.q.x(3) = 0.0
        ret.q.x(0) = Math.Sqrt(ret.q.x(0))
        ret.q.x(1) = Math.Sqrt(ret.q.x(1))
        ret.q.x(2) = Math.Sqrt(ret.q.x(2))
        ret.q.x(3) = Math.Sqrt(ret.q.x(3))
        q = ret.q.x(0)
        If q < ret.q.x(1) Then q = ret.q.x(1)
        If q < ret.q.x(2) Then q = ret.q.x(2)
        If q < ret.q.x(3) Then q = ret.q.x(3)
        ' Ties between equal magnitudes resolve in index order through the ElseIf chain.
        b = False
        If q = ret.q.x(0) Then
            b = True
            ret.q.x(0) *= 1.0
            ret.q.x(1) *= QSIGN(mx.x(3).x(2) - mx.x(2).x(3))
            ret.q.x(2) *= QSIGN(mx.x(1).x(3) - mx.x(3).x(1))
            ret.q.x(3) *= QSIGN(mx.x(2).x(1) - mx.x(1).x(2))
        ElseIf q = ret.q.x(1) Then
            ret.q.x(0) *= QSIGN(mx.x(3).x(2) - mx.x(2).x(3))
            ret.q.x(1) *= 1.0
            ret.q.x(2) *= QSIGN(mx.x(2).x(1) + mx.x(1).x(2))
            ret.q.x(3) *= QSIGN(mx.x(1).x(3) + mx.x(3).x(1))
        ElseIf q = ret.q.x(2) Then
            ret.q.x(0) *= QSIGN(mx.x(1).x(3) - mx.x(3).x(1))
            ret.q.x(1) *= QSIGN(mx.x(2).x(1) + mx.x(1).x(2))
            ret.q.x(2) *= 1.0
            ret.q.x(3) *= QSIGN(mx.x(3).x(2) + mx.x(2).x(3))
        Else
            ret.q.x(0) *= QSIGN(mx.x(2).x(1) - mx.x(1).x(2))
            ret.q.x(1) *= QSIGN(mx.x(1).x(3) + mx.x(3).x(1))
            ret.q.x(2) *= QSIGN(mx.x(3).x(2) + mx.x(2).x(3))
            ret.q.x(3) *= 1.0
        End If
        Return ret
    End Function
    Public Function Quaternion() As Quaternion
        Dim m As Boolean
        Dim quat As Quaternion = Me.QT(m)
        Dim q As Double = QNORM(quat.q.x(0), quat.q.x(1), quat.q.x(2), quat.q.x(3))
        ' A zero norm is replaced by 1, so the division leaves the components unchanged.
        If q = 0.0 Then q = 1.0
        quat /= q
        Return quat
    End Function

    ''' <summary>
    ''' Packs an angle and an unnormalised axis. x(0) is acos((Trace − 1)/2), taken from Me itself.
    ''' x(1) to x(3) are differences of opposite off-diagonal entries of the homogeneous copy.
    ''' Example: the 4×4 unit matrix gives angle 0 and axis (0,0,0). A trace outside [−1, 3] makes
    ''' Math.Acos return NaN.
    ''' </summary>
    Public Function Vector() As Vector
        Dim ret As New Vector(4)
        Dim mx As Matrix
        mx = DirectCast(Me.Clone, Matrix)
        mx = mx.Homogeneous
        ret.x(0) = Math.Acos((Me.Trace() - 1.0) / 2.0)
        ret.x(1) = mx.x(3).x(2) - mx.x(2).x(3)
        ret.x(2) = mx.x(1).x(3) - mx.x(3).x(1)
        ret.x(3) = mx.x(2).x(1) - mx.x(1).x(2)
        Return ret
    End Function

#End Region
    ''' <summary>
    ''' Works on the homogeneous copy, so Me is not modified. For each row from 1 on, the column-0
    ''' entry is set aside and zeroed so NormalVec acts only on the remaining components, then it is
    ''' restored.
    ''' </summary>
    Public Function NormalRotMat() As Matrix
        Dim ret As New Matrix(x.Length)
        Dim t As Double
        ret = Me.Homogeneous
        For i As Integer = 1 To x.Length - 1
            t = ret.x(i).x(0)
            ret.x(i).x(0) = 0.0
            ret.x(i) = ret.x(i).NormalVec
            ret.x(i).x(0) = t
        Next

        Return ret
    End Function

#End Region
End Class
