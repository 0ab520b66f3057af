''' <summary>
''' Holds a quaternion as four doubles in q, with w in element 0 and x, y, z in elements 1 to 3.
''' Operators return new instances and leave their operands unchanged. Inverse and Normal rely on
''' the division operator, which returns zero for a zero divisor instead of throwing. Matrix builds
''' a 4×4 rotation, and Lerp, Slerp and Slerp2 blend toward another quaternion by t.
''' </summary>
Public Class Quaternion
	Implements IComparable, ICloneable

	Function Clone() As Object Implements ICloneable.Clone
		Dim i As New Quaternion

		i.q = q.Clone

		Return i
	End Function

	''' <summary>
	''' Sets bit i when component i differs, so a difference only in y gives 1 &lt;&lt; 2 = 4. The
	''' comparison is exact, so rounding noise counts as a difference.
	''' </summary>
	Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
		CompareTo = 0

		With Me
			Dim o As Quaternion = obj, i As Integer
			For i = 0 To 3
				If (.q.x(i) <> o.q.x(i)) Then
					CompareTo = CompareTo Or (1 << i)
				End If
			Next
		End With
	End Function

	Overrides Function Equals(obj As Object) As Boolean
		Dim i As Integer
		i = CompareTo(obj)
		If i = 0 Then
			Return True
		End If
		Return False
	End Function

	Shared Operator =(lh As Quaternion, rh As Quaternion) As Boolean
		Dim i As Integer = lh.CompareTo(rh)
		If i = 0 Then
			Return True
		End If
		Return False
	End Operator

	Shared Operator <>(lh As Quaternion, rh As Quaternion) As Boolean
		Return Not (lh = rh)
	End Operator

	Public q As New Vector(4)

	Sub New()
		Dim i As Integer
		For i = 0 To 3
			q.x(i) = 0
		Next
	End Sub

	Sub New(ByVal w As Double, ByVal x As Double, ByVal y As Double, ByVal z As Double)
		q.x(0) = w : q.x(1) = x : q.x(2) = y : q.x(3) = z
	End Sub

	Sub New(ByVal s As Double, ByVal v As Vector)
		q.x(0) = s : q.x(1) = v.x(0) : q.x(2) = v.x(1) : q.x(3) = v.x(2)
	End Sub

	Shared Operator *(lh As Quaternion, rh As Double) As Quaternion
		Dim i As Integer = 0

		Dim q As New Quaternion
		For i = 0 To 3
			q.q.x(i) = lh.q.x(i) * rh
		Next

		Return q
	End Operator

	''' <summary>
	''' A zero divisor yields the zero quaternion, so the Inverse or Normal of a zero quaternion is
	''' zero rather than infinite.
	''' </summary>
	Shared Operator /(lh As Quaternion, rh As Double) As Quaternion
		Dim i As Integer = 0

		Dim q As New Quaternion
		If (rh = 0) Then
			Return q
		End If

		For i = 0 To 3
			q.q.x(i) = lh.q.x(i) / rh
		Next
		Return q
	End Operator

	Shared Operator +(lh As Quaternion, rh As Quaternion) As Quaternion
		Dim i As Integer = 0

		Dim q As New Quaternion
		For i = 0 To 3
			q.q.x(i) = lh.q.x(i) + rh.q.x(i)
		Next

		Return q
	End Operator

	Shared Operator -(lh As Quaternion, rh As Quaternion) As Quaternion
		Dim i As Integer = 0

		Dim q As New Quaternion
		For i = 0 To 3
			q.q.x(i) = lh.q.x(i) - rh.q.x(i)
		Next

		Return q
	End Operator

	''' <summary>
	''' Hamilton product, which is not commutative; (0,1,0,0)·(0,0,1,0) gives (0,0,0,1).
	''' </summary>
	Shared Operator *(lh As Quaternion, rh As Quaternion) As Quaternion
		Dim q As New Quaternion
		q.q.x(0) = lh.q.x(0) * rh.q.x(0) - lh.q.x(1) * rh.q.x(1) - lh.q.x(2) * rh.q.x(2) - lh.q.x(3) * rh.q.x(3)
		q.q.x(1) = lh.q.x(0) * rh.q.x(1) + lh.q.x(1) * rh.q.x(0) + lh.q.x(2) * rh.q.x(3) - lh.q.x(3) * rh.q.x(2)
		q.q.x(2) = lh.q.x(0) * rh.q.x(2) - lh.q.x(1) * rh.q.x(3) + lh.q.x(2) * rh.q.x(0) + lh.q.x(3) * rh.q.x(1)
		q.q.x(3) = lh.q.x(0) * rh.q.x(3) + lh.q.x(1) * rh.q.x(2) - lh.q.x(2) * rh.q.x(1) + lh.q.x(3) * rh.q.x(0)
		Return q
	End Operator

	Function SquareAbs() As Double
		Dim i As Integer = 0

		SquareAbs = 0
		Dim q As New Quaternion
		q = Clone()
		For i = 0 To 3
			SquareAbs += q.q.x(i) * q.q.x(i)
		Next
	End Function

	Function Abs() As Double
		Abs = 0
		Abs = Math.Sqrt(SquareAbs)
	End Function

	Function Conjugation() As Quaternion
		Dim q As New Quaternion(Me.q.x(0), -Me.q.x(1), -Me.q.x(2), -Me.q.x(3))
		Return q
	End Function

	Function Inverse() As Quaternion
		Inverse = New Quaternion
		Inverse = Conjugation() / SquareAbs()
	End Function

	Function Normal() As Quaternion
		Normal = New Quaternion
		Normal = Me / Abs()
	End Function

	Function Dot(ByVal rh As Quaternion) As Double
		Dim i As Integer

		Dot = 0
		For i = 0 To 3
			Dot += q.x(i) * rh.q.x(i)
		Next
	End Function

	''' <summary>
	''' Axis must have four elements, or the zero quaternion is returned. Components 1 to 3 take
	''' elements 1 to 3 of Axis.Homogeneous.NormalVec times sin(θ/2). θ = π gives w = 0.
	''' </summary>
	Function RotAxisQuat(ByVal Axis As Vector, ByVal theta As Double) As Quaternion
		Dim i As Integer = 0, w As New Quaternion

		If (Axis.x.Length <> 4) Then
			Return w
		End If

		Dim v As Vector = Axis.Homogeneous.NormalVec
		w.q.x(0) = Math.Cos(theta / 2)
		For i = 1 To 3
			w.q.x(i) = v.x(i) * Math.Sin(theta / 2)
		Next

		RotAxisQuat = w

	End Function


	''' <summary>
	''' The rotation block fills rows and columns 1 to 3. Element (0,0) is 1 and the rest of row and
	''' column 0 stays zero. (1, 0, 0, 0) gives the identity.
	''' </summary>
	Function Matrix() As Matrix
		Dim Mat As New Matrix(4)
		Dim q As New Quaternion

		q = Clone()

		Mat.x(0).x(0) = 1
		Mat.x(0).x(1) = 0
		Mat.x(0).x(2) = 0
		Mat.x(0).x(3) = 0
		Mat.x(1).x(0) = 0
		Mat.x(1).x(1) = 1 - 2 * q.q.x(2) * q.q.x(2) - 2 * q.q.x(3) * q.q.x(3)
		Mat.x(1).x(2) = 2 * q.q.x(1) * q.q.x(2) - 2 * q.q.x(0) * q.q.x(3)
		Mat.x(1).x(3) = 2 * q.q.x(1) * q.q.x(3) + 2 * q.q.x(0) * q.q.x(2)
		Mat.x(2).x(0) = 0
		Mat.x(2).x(1) = 2 * q.q.x(2) * q.q.x(1) + 2 * q.q.x(0) * q.q.x(3)
		Mat.x(2).x(2) = 1 - 2 * q.q.x(1) * q.q.x(1) - 2 * q.q.x(3) * q.q.x(3)
		Mat.x(2).x(3) = 2 * q.q.x(2) * q.q.x(3) - 2 * q.q.x(0) * q.q.x(1)
		Mat.x(3).x(0) = 0
		Mat.x(3).x(1) = 2 * q.q.x(3) * q.q.x(1) - 2 * q.q.x(0) * q.q.x(2)
		Mat.x(3).x(2) = 2 * q.q.x(3) * q.q.x(2) + 2 * q.q.x(0) * q.q.x(1)
		Mat.x(3).x(3) = 1 - 2 * q.q.x(1) * q.q.x(1) - 2 * q.q.x(2) * q.q.x(2)
		Return Mat

	End Function

	''' <summary>
	''' t = 0 returns Me scaled to unit length. A zero blend, such as q = −Me at t = 0.5, returns
	''' the zero quaternion through the division rule.
	''' </summary>
	Function Lerp(q As Quaternion, t As Double) As Quaternion
		Dim i As Integer = 0

		Dim r As New Quaternion
		For i = 0 To 3
			r.q.x(i) = (1 - t) * Me.q.x(i) + t * q.q.x(i)
		Next

		Return r / r.Abs

	End Function

	''' <summary>
	''' Dot serves as the cosine, which assumes unit inputs. A cosine of ±1 makes ta zero and
	''' returns a copy of Me. A negative cosine always gives θ &gt; π/2, so n becomes −1 and q's
	''' weight is negated. t = 0 yields Me and t = 1 yields n·q.
	''' </summary>
	Function Slerp(q As Quaternion, t As Double) As Quaternion
		Dim cosTh As Double, theta As Double
		Dim r As New Quaternion

		cosTh = Me.Dot(q)
		Dim ta As Double = 1 - cosTh * cosTh
		theta = Math.Acos(cosTh)

		Dim denom As Double, s As Double
		Dim n As Double = 1

		If (ta = 0) Then
			r = Me.Clone
			Return r
		Else
			If (cosTh < 0) Then
				If (Math.PI / 2 < theta) Then
					n = -1
				End If
				cosTh = -cosTh
				theta = Math.Acos(cosTh)
				denom = Math.Sin(theta * (1 - t)) / Math.Sin(theta)
				s = Math.Sin(theta * t) / Math.Sin(theta)
			Else
				denom = Math.Sin(theta * (1 - t)) / Math.Sin(theta)
				s = Math.Sin(theta * t) / Math.Sin(theta)
			End If
		End If
		r.q.x(0) = Me.q.x(0) * denom + q.q.x(0) * s * n
		r.q.x(1) = Me.q.x(1) * denom + q.q.x(1) * s * n
		r.q.x(2) = Me.q.x(2) * denom + q.q.x(2) * s * n
		r.q.x(3) = Me.q.x(3) * denom + q.q.x(3) * s * n

		Return r

	End Function

	''' <summary>
	''' The m factors cancel, so the weights are 1 − t and t, with no normalization; t = 0.25 gives
	''' 0.75·Me + 0.25·q. A cosine of ±1 makes m zero and returns the zero quaternion.
	''' </summary>
	Function Slerp2(q As Quaternion, t As Double) As Quaternion
		Dim cosTh As Double
		Dim w As Quaternion

		cosTh = Me.Dot(q)
		Dim m As Double = Math.Sqrt(1 - cosTh * cosTh)
		w = New Quaternion

		If (m = 0) Then
			Return w
		End If

		w = Me * ((m * (1 - t)) / m) + q * ((m * t) / m)

		Return w

	End Function


	''' <summary>
	''' Divides (1 − w, x, y, z) by √(2(1 − w)). For w = 0.5, a = 1, so x, y and z pass through
	''' unchanged. For w = 1, a is zero and the components become NaN or infinity.
	''' </summary>
	Function Sphere4D() As Vector
		Dim a As Double, i As Integer

		Dim v As New Vector(4, True)
		a = Math.Sqrt(2 * (1 - q.x(0)))
		v.x(0) = (1 - q.x(0)) / a
		For i = 1 To 3
			v.x(i) = q.x(i) / a
		Next

		Sphere4D = v

	End Function

End Class
