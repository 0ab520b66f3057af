''' <summary>
''' Xorshift generator over four Integer words. &gt;&gt; on Integer is arithmetic, so each right
''' shift masks off the copied sign bits to shift in zeros.
''' </summary>
Public Class MyRandom
    Private xors As Integer = 123456789
    Private y As Integer = 362436069
    Private z As Integer = 521288629
    Private w As Integer = 88675123

    Public Sub New()
        xorsSRand()
    End Sub
    Public Sub xorsSRand()
        Dim nxt As Random = New Random()
        Dim n As Integer = nxt.Next()

        ' Warms up with n + 1 draws, and n can reach Integer.MaxValue - 1, so construction can
        ' take billions of steps.
        For i As Integer = 0 To n
            xorsRand()
        Next
    End Sub
    Public Function xorsRand() As Integer
        Dim t As Integer = xors Xor (xors << 11)
        xors = y : y = z : z = w
        w = w Xor ((w >> 19) And &H1FFF) Xor (t Xor ((t >> 8) And &HFFFFFF))
        Return w
    End Function
    Public Function XORSRandom(nmin As Integer, nmax As Integer) As Integer
        Dim value As Double = (xorsRand() Mod Integer.MaxValue) / 2147483647

        ' Bounds given in either order are swapped so that nmin ≤ nmax.
        If nmax < nmin Then
            Dim tmp As Integer = nmax
            nmax = nmin
            nmin = tmp
        End If
        XORSRandom = nmin + CInt(Math.Floor(Math.Abs(value) * (CDbl(nmax) - nmin + 1)))
    End Function
    Public Function DoubleXORSRandom() As Double
        Dim value As Double = (xorsRand() Mod Integer.MaxValue) / 2147483647
        ' v2 is below 1e-9 in magnitude.
        Dim v2 As Double = (xorsRand() Mod Integer.MaxValue) / 4611686014132420609
        DoubleXORSRandom = value + v2
    End Function
End Class
