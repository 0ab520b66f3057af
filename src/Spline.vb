''' <summary>
''' Fits a natural cubic spline through values taken at t = 0, 1, …, num and evaluates it. init
''' copies the points into a. It solves the tridiagonal system, with 4 on the diagonal and 1 beside
''' it, for c, keeping both end c at 0, and then derives d and b. calc reads segment floor(t) and
''' uses the first or last segment when t falls outside 0 to num. At least two points are needed.
''' </summary>
Public Class Spline
    Public MaxSplineSize As Integer = 100       'スプラインの端点数の上限
    Public num As Integer                       'スプライン曲線の数=端点数-1
    Public a(MaxSplineSize + 1) As Double
    Public b(MaxSplineSize + 1) As Double
    Public c(MaxSplineSize + 1) As Double
    Public d(MaxSplineSize + 1) As Double
    Public Sub New()
        num = 0
    End Sub
    Public Sub init(ByVal sp() As Double, ByVal spnum As Integer)
        '端点の値からスプラインの係数を計算する
        Dim i As Integer
        Dim t As Double
        Dim w(MaxSplineSize + 1) As Double
        num = spnum - 1
        For i = 0 To num
            a(i) = sp(i)
        Next
        c(num) = 0.0
        c(0) = 0.0
        For i = 1 To num - 1
            c(i) = 3.0 * (a(i - 1) - 2.0 * a(i) + a(i + 1))
        Next
        w(0) = 0.0
        For i = 1 To num - 1
            t = 4.0 - w(i - 1)
            c(i) = (c(i) - c(i - 1)) / t
            w(i) = 1.0 / t
        Next
        For i = num - 1 To 0 Step -1
            c(i) = c(i) - c(i + 1) * w(i)
        Next
        b(num) = 0.0
        d(num) = 0.0
        For i = 0 To num - 1
            d(i) = (c(i + 1) - c(i)) / 3.0
            b(i) = a(i + 1) - a(i) - c(i) - d(i)
        Next
    End Sub
    Public Function calc(ByVal t As Double) As Double
        '任意の位置tでの値を求める
        Dim tr As Double

        ' Example: with num = 4, t = 2.5 uses segment 2 with tr = 0.5, and t = 7 uses segment 3
        ' with tr = 4, extrapolating the last cubic.
        Dim i As Integer = CInt(Math.Floor(t))
        If i < 0 Then
            i = 0
        ElseIf i >= num Then
            i = num - 1
        End If
        tr = t - i
        calc = a(i) + (b(i) + (c(i) + d(i) * tr) * tr) * tr
    End Function
End Class
