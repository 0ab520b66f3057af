' Draws a software-rasterised 3D scene of polygons, spheres and line strips into an XNA
' SpriteBatch, one 1×1 tinted sprite per pixel, with a per-pixel depth buffer. Render is the entry
' point: it allocates and clears ZBuf, builds each object's view matrix from the camera, and sends
' primitives to FillTriangle, DrawTriangle, FillEllipse, DrawEllipse and DrawClippingLine. Each of
' those projects camera-space points either through Infinity (when BInf) or through Frs with a
' perspective divide, then maps them to pixels around the viewport centre (l, t). ZBuf is shared
' by every draw method and must be allocated by Render first. Labels are checked against ZBuf
' before each object is drawn and are painted after all geometry.
Imports System.Math
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Color = Microsoft.Xna.Framework.Color
Imports Rectangle = Microsoft.Xna.Framework.Rectangle
Imports Point = System.Windows.Point

Public Class Render3D
	''' <summary>
	''' Depth bias for line and outline pixels: they store their depth minus LineDelta divided by
	''' the starting depth, so they sit slightly nearer than their true depth. With a starting depth
	''' of 2 the stored value is 0.05 nearer.
	''' </summary>
	Public Const LineDelta As Double = 0.1#
	''' <summary>
	''' Each queue is read by index through buf from 0 to Count-1. Every constructor stores a Clone
	''' of the caller's queue rather than the caller's own queue.
	''' </summary>
	Public Line As New MyQueue(Of Line)
	Public Poly As New MyQueue(Of Polygon)
	Public Sphr As New MyQueue(Of Sphere)

	''' <summary>
	''' Indexed (pixel Y minus viewport top, pixel X minus viewport left) and sized (h+1)×(w+1), so
	''' the inclusive bounds checks of the draw methods stay in range. -1 marks a pixel that nothing
	''' has written yet, and a smaller value means nearer.
	''' </summary>
	Public ZBuf(,) As Double

	''' <summary>
	''' Range and Base are passed to every Infinity built here, so they only take effect while BInf
	''' is True.
	''' </summary>
	Public Range As Double = 1     'Clipping Range(unit:meter)
	Public Base As Double = 2		 'Range ratio (for short distance precision)
	''' <summary>
	''' The camera transform is always Camera.Mat multiplied by CameraMat. Render inverts that
	''' product to move objects into camera space.
	''' </summary>
	Public Camera As New Local
	Public CameraMat As New Matrix(4)
	''' <summary>
	''' Chooses the projection used everywhere here: True uses Infinity's FrustumInf/InvFrustumInf,
	''' and False uses Frs.g followed by a divide by component 3. Only the constructors that take a
	''' Frustum set it to False, so Frs is assigned whenever it is False.
	''' </summary>
	Public BInf As Boolean = True	 'If use infinity frustum -> fov=180 deg

	Public Frs As Frustum
	''' <summary>
	''' Render copies lgt.px.Mat() into lgt.Mat at the start of each frame, before any GetColor
	''' call.
	''' </summary>
	Public lgt As New Light
	''' <summary>
	''' Leaves every field at its declared default and does not reset CameraMat to UnitMat, unlike
	''' all the other constructors.
	''' </summary>
	Sub New
	End Sub
	'camera,line,frustum,light,line,clipping range,
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal fr As Frustum)
		Camera = c.Clone : Line = ln.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal fr As Frustum, ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum, _
		  ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum)
		Camera = c.Clone : Line = ln.Clone : Sphr = p.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum, _
		  ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Sphr = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), _
		  ByVal fr As Frustum)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Sphr = pp.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), _
		  ByVal fr As Frustum, ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Sphr = pp.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum)
		Camera = c.Clone : Poly = p.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum, ByVal l As Light)
		Camera = c.Clone : Poly = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum)
		Camera = c.Clone : Sphr = p.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum, ByVal l As Light)
		Camera = c.Clone : Sphr = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal fr As Frustum)
		Camera = c.Clone : Poly = p.Clone : Sphr = pp.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal fr As Frustum, ByVal l As Light)
		Camera = c.Clone : Poly = p.Clone : Sphr = pp.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
		BInf = False : Frs = fr.Clone
	End Sub
	''' <summary>
	''' Constructors without a Frustum leave BInf True and Frs unset, so only the Infinity
	''' projection is used. The overloads with rg and bs override Range and Base for it.
	''' </summary>
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line))
		Camera = c.Clone : Line = ln.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Line = ln.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Range = rg : Base = bs : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon))
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double, _
		  ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Range = rg : Base = bs : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere))
		Camera = c.Clone : Line = ln.Clone : Sphr = p.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Line = ln.Clone : Sphr = p.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Sphr = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, _
		  ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Sphr = p.Clone : Range = rg : Base = bs : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere))
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Sphr = pp.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), _
		  ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Sphr = pp.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), _
		  ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Sphr = pp.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), _
		  ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
		Camera = c.Clone : Line = ln.Clone : Poly = p.Clone : Sphr = pp.Clone : Range = rg : Base = bs : lgt = l.Clone
		CameraMat = CameraMat.UnitMat
	End Sub
	'no line
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon))
		Camera = c.Clone : Poly = p.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Poly = p.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal l As Light)
		Camera = c.Clone : Poly = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
		Camera = c.Clone : Poly = p.Clone : Range = rg : Base = bs : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere))
		Camera = c.Clone : Sphr = p.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Sphr = p.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal l As Light)
		Camera = c.Clone : Sphr = p.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
		Camera = c.Clone : Sphr = p.Clone : Range = rg : Base = bs : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere))
		Camera = c.Clone : Poly = p.Clone : Sphr = pp.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
		Camera = c.Clone : Poly = p.Clone : Sphr = pp.Clone : Range = rg : Base = bs : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal l As Light)
		Camera = c.Clone : Poly = p.Clone : Sphr = pp.Clone : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub
	Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, _
		  ByVal l As Light)
		Camera = c.Clone : Poly = p.Clone : Sphr = pp.Clone : Range = rg : Base = bs : lgt = l.Clone : CameraMat = CameraMat.UnitMat
	End Sub


	''' <summary>
	''' Builds a view matrix from three basis vectors. The eye argument only sets the z direction;
	''' the translation comes from column 0 of CameraMat, not from eye.
	''' </summary>
	Function LookAtMat(ByVal eye As Vector, ByVal lookat As Vector, ByVal up As Vector) As Matrix
		Dim ref As Matrix
		Dim dummy, zaxis, xaxis, yaxis As Vector
		Dim t, rotate As Matrix
		Dim det As Double

		' Row 0 of the transpose is column 0 of CameraMat. Component 0 acts as the homogeneous
		' slot, and components 1–3 are spatial.
		ref = CameraMat.TransposedMat : dummy = ref.x(0).Clone : dummy.bHomo = True
		' z points from eye to lookat; x is up×z, and y is z×x, so the three axes are orthonormal
		' when up is not parallel to z.
		zaxis = lookat - eye : zaxis = zaxis.NormalVec : xaxis = up.Cross(zaxis) : xaxis = xaxis.NormalVec
		yaxis = zaxis.Cross(xaxis) : yaxis = yaxis.NormalVec

		' The axes fill rows 1–3 of the spatial 3×3 block. Row and column 0 stay as in the unit
		' matrix, so translation lives in column 0.
		rotate = (New Matrix(4)).UnitMat
		rotate.x(1).x(1) = xaxis.x(1) : rotate.x(1).x(2) = xaxis.x(2) : rotate.x(1).x(3) = xaxis.x(3)
		rotate.x(2).x(1) = yaxis.x(1) : rotate.x(2).x(2) = yaxis.x(2) : rotate.x(2).x(3) = yaxis.x(3)
		rotate.x(3).x(1) = zaxis.x(1) : rotate.x(3).x(2) = zaxis.x(2) : rotate.x(3).x(3) = zaxis.x(3)
		' det receives the determinant as an output and is not checked; a degenerate basis (up
		' parallel to the view direction) is not rejected here.
		t = rotate.InverseMat(det)
		' Writes the translation into column 0 after inverting, so the inverse never touches it.
		t.x(1).x(0) = dummy.x(1) : t.x(2).x(0) = dummy.x(2) : t.x(3).x(0) = dummy.x(3)

		Return t
	End Function
	''' <summary>
	''' Aims the camera at the origin of sphere ni when nb is True, or of polygon ni otherwise. It
	''' derives a side vector and passes it to the three-argument overload as its up argument.
	''' </summary>
	Function LookAtMat(ByVal ni As Integer, ByVal nb As Boolean) As Matrix 'when rendering, judge sphere or polygon
		Dim camerac, lookatc, zaxis, upaxis, normal, xaxis As Vector
		Dim c1, c2 As New Matrix(4)
		Dim p As Vector, sp As Sphere, pl As Polygon

		If nb Then
			sp = Sphr.buf(ni) : c2 = sp.Local.Mat
		Else
			pl = Poly.buf(ni) : c2 = pl.Local.Mat
		End If
		' The camera's world position is the Pos of Camera.Mat × CameraMat, the same product
		' Render inverts.
		c1 = Camera.Mat : c1 *= CameraMat
		camerac = c1.Pos : camerac = camerac.Homogeneous
		lookatc = c2.Pos : lookatc = lookatc.Homogeneous

		zaxis = lookatc - camerac : zaxis = zaxis.NormalVec
		' p is the unit vector on component 1 and normal the unit vector on component 3; they are
		' the two candidate reference axes.
		p = New Vector(4, True) : p = p.UnitVec(1)
		normal = New Vector(4, True) : normal = normal.UnitVec(3)

		' If the view direction equals ±p exactly, z×p would be zero and could not be normalised,
		' so the component-3 axis is used instead. The comparison is exact, so a nearly parallel
		' direction still takes p.
		If zaxis = p Or zaxis = p * -1 Then : upaxis = normal.Clone : Else : upaxis = p.Clone : End If   'if z-axis= world y-axis
		' The side vector is z×reference, normalised. The overload then forms its own x as this
		' vector × z.
		xaxis = zaxis.Cross(upaxis) : xaxis = (xaxis.Homogeneous).NormalVec

		Return LookAtMat(camerac, lookatc, xaxis)
	End Function
	''' <summary>
	''' Same construction as the index-based overload, but the target is an arbitrary point v.
	''' </summary>
	Function LookAtMat(ByVal v As Vector) As Matrix 'for other
		Dim zaxis, upaxis, normal, c1, camerac, lookatc, xaxis As Vector
		Dim t As New Matrix(4)

		t = Camera.Mat : t *= CameraMat
		camerac = t.Pos : camerac = camerac.Homogeneous

		lookatc = v.Clone : lookatc = lookatc.Homogeneous

		zaxis = lookatc - camerac : zaxis = zaxis.NormalVec
		c1 = New Vector(4, True) : c1 = c1.UnitVec(1) : normal = New Vector(4, True) : normal = normal.UnitVec(3)

		If zaxis = c1 Or zaxis = c1 * -1 Then : upaxis = normal.Clone : Else : upaxis = c1.Clone : End If 'if z-axis= world y-axis
		xaxis = zaxis.Cross(upaxis) : xaxis = (xaxis.Homogeneous).NormalVec

		Return LookAtMat(camerac, lookatc, xaxis)
	End Function
	''' <summary>
	''' Variant that moves the inverted camera transform by v and takes the negated Pos of that
	''' product as the camera position before building the same basis toward v.
	''' </summary>
	Function LookAtMat2(ByVal v As Vector) As Matrix
		Dim t, tt As Matrix
		Dim camerac, lookatc, zaxis, c1, normal, upaxis, xaxis As Vector
		Dim a As Double

		' t becomes inverse(Camera.Mat × CameraMat) × translation(v), with v's components 1–3
		' written into column 0 of a unit matrix.
		t = New Matrix(4) : tt = New Matrix(4) : t = Camera.Mat : t *= CameraMat : t = t.InverseMat(a) : tt = tt.UnitMat
		tt.x(1).x(0) = v.x(1) : tt.x(2).x(0) = v.x(2) : tt.x(3).x(0) = v.x(3) : t *= tt
		camerac = t.Pos * -1 : camerac = camerac.Homogeneous

		lookatc = v.Clone : lookatc = lookatc.Homogeneous

		zaxis = lookatc - camerac
		zaxis = zaxis.NormalVec

		c1 = New Vector(4, True) : c1 = c1.UnitVec(1) : normal = New Vector(4, True) : normal = normal.UnitVec(3)

		If zaxis = c1 Or zaxis = c1 * -1 Then : upaxis = normal.Clone : Else : upaxis = c1.Clone : End If
		xaxis = zaxis.Cross(upaxis) : xaxis = (xaxis.Homogeneous).NormalVec

		Return LookAtMat(camerac, lookatc, xaxis)
	End Function

	''' <summary>
	''' Outcode of a point against the rectangle [min, max] on components 0 and 1: 1 means left of
	''' min x, 2 right of max x, 4 below min y, 8 above max y. Zero means inside. Example: with min
	''' (0,0) and max (100,100), point (-5,120) gives 1+8 = 9.
	''' </summary>
	Function SeqCode(ByVal p As Vector, ByVal min As Vector, ByVal max As Vector) As Integer
		SeqCode = 0
		If p.x(0) < min.x(0) Then : SeqCode += 1 : End If
		If max.x(0) < p.x(0) Then : SeqCode += 2 : End If
		If p.x(1) < min.x(1) Then : SeqCode += 4 : End If
		If max.x(1) < p.x(1) Then : SeqCode += 8 : End If
	End Function
	''' <summary>
	''' Finds where segment p0–p1 meets the vertical line x = clipx. It succeeds only if the
	''' crossing lies within [min y, max y], and then writes components 0 and 1 of p in place.
	''' </summary>
	Function IntsecX(ByVal p0 As Vector, ByVal p1 As Vector, ByVal clipx As Double, ByVal min As Vector, ByVal max As Vector, _
	ByRef p As Vector) As Boolean    'in screen coord
		Dim y As Double
		' Linear interpolation of y at clipx. Example: p0 (−10,5), p1 (10,15), clipx 0 gives y =
		' 10·10/20 + 5 = 10.
		y = ((p1.x(1) - p0.x(1)) * (clipx - p0.x(0))) / (p1.x(0) - p0.x(0)) + p0.x(1)
		' A zero x-span makes the division non-finite; the undivided product is used instead so
		' the bounds test below still gets a number.
		If Double.IsNaN(y) Or Double.IsInfinity(y) Then : y = (p1.x(1) - p0.x(1)) * (clipx - p0.x(0)) : End If 'if value too large
		' A crossing outside the rectangle's y-range means this edge is not where the segment
		' enters, so the caller tries the next edge.
		If y < min.x(1) Or max.x(1) < y Then : Return False : End If
		p.x(0) = clipx : p.x(1) = y : Return True
	End Function
	''' <summary>
	''' Mirror of IntsecX for a horizontal line y = clipy, checked against the rectangle's x-range.
	''' </summary>
	Function IntsecY(ByVal p0 As Vector, ByVal p1 As Vector, ByVal clipy As Double, ByVal min As Vector, ByVal max As Vector, _
	ByRef p As Vector) As Boolean
		Dim x As Double
		x = ((p1.x(0) - p0.x(0)) * (clipy - p0.x(1))) / (p1.x(1) - p0.x(1)) + p0.x(0)
		If Double.IsNaN(x) Or Double.IsInfinity(x) Then : x = (p1.x(0) - p0.x(0)) * (clipy - p0.x(1)) : End If
		If x < min.x(0) Or max.x(0) < x Then : Return False : End If
		p.x(0) = x : p.x(1) = clipy : Return True
	End Function

	''' <summary>
	''' Tries each edge flagged in code in the order left, right, top, bottom. The first crossing
	''' that lies on the rectangle wins and is written into p.
	''' </summary>
	Function LineClippedPoint(ByVal code As Edge, ByVal p0 As Vector, ByVal p1 As Vector, ByVal min As Vector, _
	ByVal max As Vector, ByRef p As Vector) As Boolean
		If (code And Edge.LEFT) <> 0 Then
			If IntsecX(p0, p1, min.x(0), min, max, p) Then : Return True : End If
		End If
		If (code And Edge.RIGHT) <> 0 Then
			If IntsecX(p0, p1, max.x(0), min, max, p) Then : Return True : End If
		End If
		If (code And Edge.TOP) <> 0 Then
			If IntsecY(p0, p1, min.x(1), min, max, p) Then : Return True : End If
		End If
		If (code And Edge.BOTTOM) <> 0 Then
			If IntsecY(p0, p1, max.x(1), min, max, p) Then : Return True : End If
		End If
		Return False
	End Function
	''' <summary>
	''' Clips segment p0–p1 to the rectangle on components 0 and 1 and carries component 2 along
	''' linearly in component 0. It returns 0 when both ends are already inside (ends unchanged), -1
	''' when the segment misses the rectangle, and 1 when ends were replaced by clipped points.
	''' </summary>
	Function LineClipping(ByRef p0 As Vector, ByRef p1 As Vector, ByVal min As Vector, ByVal max As Vector) As Integer
		Dim z0, z1 As Edge
		Dim dz0, dz1 As Double
		Dim clip0, clip1 As Vector
		Dim dtdx As Double

		' The clipped points start as copies so that component 2 and any unclipped end keep their
		' original values.
		clip0 = p0.Clone : clip1 = p1.Clone : z0 = SeqCode(p0, min, max) : z1 = SeqCode(p1, min, max)
		If z0 = 0 And z1 = 0 Then : Return 0 : End If
		' A bit set in both outcodes means both ends are past the same edge, so no part can be
		' visible.
		If (z0 And z1) <> 0 Then : Return -1 : End If
		If z0 <> 0 Then
			' Each clipped point is computed from the original p0 and p1, not from an already
			' clipped end.
			If Not LineClippedPoint(z0, p0, p1, min, max, clip0) Then : Return -1 : End If
		End If
		If z1 <> 0 Then
			If Not LineClippedPoint(z1, p0, p1, min, max, clip1) Then : Return -1 : End If
		End If

		' Component 2 per unit of component 0. Example: p0 (−10,5,2) and p1 (10,5,4) with min x 0:
		' clip0 lands at x 0, dtdx = 0.1, and its component 2 becomes 10·0.1 + 2 = 3.
		dtdx = (p1.x(2) - p0.x(2)) / (p1.x(0) - p0.x(0))
		' With no x-span, the whole component-2 difference is used as the slope.
		If Double.IsNaN(dtdx) Or Double.IsInfinity(dtdx) Then : dtdx = p1.x(2) - p0.x(2) : End If

		dz0 = clip0.x(0) - p0.x(0) : dz1 = clip1.x(0) - p1.x(0)
		clip0.x(2) = dz0 * dtdx + p0.x(2) : clip1.x(2) = dz1 * dtdx + p1.x(2)
		p0 = clip0 : p1 = clip1
		Return 1
	End Function
	''' <summary>
	''' Plain screen-space line with no depth test, used for label leader lines. Pixels outside the
	''' viewport rectangle centred on (l, t) are skipped one by one rather than clipped.
	''' </summary>
	Sub DrawLine(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal vcol As Color, ByVal w As Integer, ByVal h As Integer, _
	ByVal l As Integer, ByVal t As Integer, ByVal p1 As Point, ByVal p2 As Point)
		Dim d, e, ix, iy, ax, ay As Integer
		' l and t are the viewport centre, so bx1 and bx2 are its left and top edges in
		' SpriteBatch pixels.
		Dim bx1 As Integer = l - w / 2	 'begin x-position in the control
		Dim bx2 As Integer = t - h / 2
		Dim tmp As Point

		ix = p2.X - p1.X : iy = p2.Y - p1.Y : ax = Abs(ix) : ay = Abs(iy)
		' Swaps the endpoints so the loop always counts upward along the major axis, with x for
		' shallow lines and y for steep ones. Ties with ax equal to ay take the y branch.
		If ay < ax And ix < 0 Or ax <= ay And iy < 0 Then : tmp = New Point(p1.X, p1.Y) : p1 = p2 : p2 = tmp : ix = -ix : iy = -iy : End If

		d = 0
		' Integer error stepping: d collects the minor span each step and moves the minor
		' coordinate one pixel each time d passes the major span. Example: (0,0) to (4,2) gives
		' (0,0), (1,0), (2,1), (3,1), (4,2).
		If ay < ax Then 'when angle<45, x,y increase one-by-one
			e = p1.Y
			For x As Integer = p1.X To p2.X
				d += ay
				If ax < d Then : d -= ax : If iy < 0 Then : e -= 1 : Else : e += 1 : End If : End If
				tmp = New Point(x, e)
				' The bounds are inclusive on both sides, matching ZBuf's (h+1)×(w+1) size.
				If 0 <= tmp.X - bx1 And tmp.X - bx1 <= w And 0 <= tmp.Y - bx2 And tmp.Y - bx2 <= h Then
					SB.Draw(white, New Rectangle(tmp.X, tmp.Y, 1, 1), vcol)    'in the frame
				End If
			Next
		Else 'when angle>45
			e = p1.X
			For y As Integer = p1.Y To p2.Y
				d += ax
				If ay < d Then : d -= ay : If ix < 0 Then : e -= 1 : Else : e += 1 : End If : End If
				tmp = New Point(e, y)
				If 0 <= tmp.X - bx1 And tmp.X - bx1 <= w And 0 <= tmp.Y - bx2 And tmp.Y - bx2 <= h Then
					SB.Draw(white, New Rectangle(tmp.X, tmp.Y, 1, 1), vcol)    'in the frame
				End If
			Next
		End If
	End Sub 'screen line
	''' <summary>
	''' Depth-tested line. cz starts at z1 and moves by axz per x step or ayz per y step. Each drawn
	''' pixel gets a lit colour from lgt using normal n, material mtr and camera matrix cmrmat.
	''' </summary>
	Sub DrawLine(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal vcol As Color, ByVal n As Vector, ByVal w As Integer, ByVal h As Integer, _
	ByVal l As Integer, ByVal t As Integer, ByVal p1 As Point, ByVal p2 As Point, ByVal z1 As Double, ByVal z2 As Double, _
	ByVal axz As Double, ByVal ayz As Double, ByVal mtr As Material, ByVal cmrmat As Matrix)
		Dim d, e, ix, iy, ax, ay As Integer
		' Built from the current Range and Base, so it matches the projection used when the
		' endpoints were projected.
		Dim inf As New Infinity(Range, Base)
		Dim bx1 As Integer = l - w / 2 : Dim bx2 As Integer = t - h / 2 : Dim tmp As Point
		Dim z, cz As Double
		Dim buf As Color
		Dim v As Vector

		ix = p2.X - p1.X : iy = p2.Y - p1.Y : ax = Abs(ix) : ay = Abs(iy)
		' Swapping the ends must also swap the depths and negate both slopes, or cz would run from
		' the wrong end.
		If ay < ax And ix < 0 Or ax <= ay And iy < 0 Then
			tmp = New Point(p1.X, p1.Y) : p1 = p2 : p2 = tmp : ix = -ix : iy = -iy
			z = z1 : z1 = z2 : z2 = z : axz = -axz : ayz = -ayz
		End If
		cz = z1 : d = 0
		If ay < ax Then
			e = p1.Y
			For x As Integer = p1.X To p2.X
				d += ay
				If ax < d Then : d -= ax : If iy < 0 Then : e -= 1 : Else : e += 1 : End If : End If
				tmp = New Point(x, e)
				If 0 <= tmp.X - bx1 And tmp.X - bx1 <= w And 0 <= tmp.Y - bx2 And tmp.Y - bx2 <= h Then
					z = ZBuf(tmp.Y - bx2, tmp.X - bx1)
					' A pixel is drawn only if it is strictly nearer than what ZBuf holds, or if
					' ZBuf is still empty (-1).
					If cz < z Or z = -1 Then
						' Rebuilds a point from the pixel: components 1 and 2 are normalised
						' screen coordinates (−1..1 across the viewport, y flipped). Example: w
						' 400, l 300, pixel X 400 gives 0.5.
						v = New Vector(4, True) : v.x(0) = 1
						v.x(1) = (tmp.X - l) / (w / 2) : v.x(2) = -(tmp.Y - t) / (h / 2) : v.x(3) = 0
						' Undoes the projection so lighting gets a camera-space position: Infinity
						' inverts it from the depth, while the frustum path stores the depth in
						' component 3 directly.
						If BInf Then : v = inf.InvFrustumInf(v, cz) : Else : v.x(3) = cz : End If
						buf = lgt.GetColor(vcol, n, v, mtr, cmrmat, False)
						SB.Draw(white, New Rectangle(tmp.X, tmp.Y, 1, 1), buf)    'draw point

						' Stores a depth nudged nearer by LineDelta/z1, so a fill at almost the
						' same depth drawn later fails the strict test and leaves the line
						' visible.
						ZBuf(tmp.Y - bx2, tmp.X - bx1) = cz - Abs(LineDelta / z1)
					End If
				End If
				' Depth advances on every loop step, whether or not the pixel was visible or
				' drawn, so it stays in step with x.
				cz += axz
			Next
		Else
			e = p1.X
			For y As Integer = p1.Y To p2.Y
				d += ax
				If ay < d Then : d -= ay : If ix < 0 Then : e -= 1 : Else : e += 1 : End If : End If
				tmp = New Point(e, y)
				If 0 <= tmp.X - bx1 And tmp.X - bx1 <= w And 0 <= tmp.Y - bx2 And tmp.Y - bx2 <= h Then
					z = ZBuf(tmp.Y - bx2, tmp.X - bx1)
					If cz < z Or z = -1 Then
						v = New Vector(4, True) : v.x(0) = 1
						v.x(1) = (tmp.X - l) / (w / 2) : v.x(2) = -(tmp.Y - t) / (h / 2) : v.x(3) = 0
						If BInf Then : v = inf.InvFrustumInf(v, cz) : Else : v.x(3) = cz : End If
						buf = lgt.GetColor(vcol, n, v, mtr, cmrmat, False)
						SB.Draw(white, New Rectangle(tmp.X, tmp.Y, 1, 1), buf)    'draw point
						ZBuf(tmp.Y - bx2, tmp.X - bx1) = cz - Abs(LineDelta / z1)
					End If
				End If
				' Per-row depth step for steep lines, kept in step with y the same way.
				cz += ayz
			Next
		End If
	End Sub '3Dline
	''' <summary>
	''' Projects a camera-space segment, clips it first to the viewport and then to non-negative
	''' depth, and rasterises what remains with the depth-tested DrawLine. Nothing is drawn if
	''' either clip rejects the segment.
	''' </summary>
	Sub DrawClippingLine(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal vcol As Color, ByVal n As Vector, ByVal w As Integer, _
	ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal mtr As Material, _
	ByVal cmrmat As Matrix)    '3D
		Dim inf As New Infinity(Range, Base)
		Dim n1, n2 As Vector
		Dim buf1 As Vector = v1.Clone : Dim buf2 As Vector = v2.Clone
		Dim min, max, p1, p2, bp1, bp2 As Vector
		Dim p3, p4 As Point
		Dim dzsx, dzsy As Double

		' Works on clones, so the caller's vectors are left unchanged.
		buf1 = buf1.Homogeneous : buf2 = buf2.Homogeneous 'homogeneous coordinate

		' Both branches produce normalised screen coordinates in components 1 and 2. On the
		' frustum path, those are divided by component 3 and negated, and component 3 is then set
		' back to the camera-space depth.
		If BInf Then : bp1 = inf.FrustumInf(buf1) : bp2 = inf.FrustumInf(buf2)
		Else : bp1 = Frs.g(buf1) : bp2 = Frs.g(buf2)
			bp1.x(0) = 1 : bp1.x(1) = -bp1.x(1) / bp1.x(3) : bp1.x(2) = -bp1.x(2) / bp1.x(3) : bp1.x(3) = buf1.x(3)
			bp2.x(0) = 1 : bp2.x(1) = -bp2.x(1) / bp2.x(3) : bp2.x(2) = -bp2.x(2) / bp2.x(3) : bp2.x(3) = buf2.x(3)
		End If

		min = New Vector(2) : max = New Vector(2) : p1 = New Vector(3) : p2 = New Vector(3)
		' The viewport rectangle in pixels. Example: w 400 and l 300 give x from 100 to 500.
		min.x(0) = -w / 2 + l : min.x(1) = -h / 2 + t
		max.x(0) = w / 2 + l : max.x(1) = h / 2 + t
		' Each end becomes (pixel x, pixel y, depth). Screen y is flipped because pixel rows grow
		' downward.
		p1.x(0) = bp1.x(1) * (w / 2) + l : p1.x(1) = -bp1.x(2) * (h / 2) + t : p1.x(2) = buf1.x(3)
		p2.x(0) = bp2.x(1) * (w / 2) + l : p2.x(1) = -bp2.x(2) * (h / 2) + t : p2.x(2) = buf2.x(3)

		' First pass: clip to the viewport in x and y, interpolating depth in x.
		If 0 <= LineClipping(p1, p2, min, max) Then
			' Second pass reuses LineClipping with y and depth swapped: the rectangle becomes
			' viewport x by depth from 0 upward, so the part behind the camera is cut at depth 0
			' and screen y is interpolated along x.
			min.x(1) = 0
			max.x(1) = Double.MaxValue
			n1 = New Vector(3) : n2 = New Vector(3)
			n1.x(0) = p1.x(0) : n1.x(1) = p1.x(2) : n1.x(2) = p1.x(1)
			n2.x(0) = p2.x(0) : n2.x(1) = p2.x(2) : n2.x(2) = p2.x(1)
			If 0 <= LineClipping(n1, n2, min, max) Then
				' Swaps the components back to (x, y, depth) after the depth clip.
				p1.x(0) = n1.x(0) : p1.x(1) = n1.x(2) : p1.x(2) = n1.x(1)
				p2.x(0) = n2.x(0) : p2.x(1) = n2.x(2) : p2.x(2) = n2.x(1)
				p3 = New Point(CInt(p1.x(0)), CInt(p1.x(1)))
				p4 = New Point(CInt(p2.x(0)), CInt(p2.x(1)))
				' Depth per pixel along x and along y. DrawLine uses whichever matches its major
				' axis.
				dzsx = (p2.x(2) - p1.x(2)) / (p2.x(0) - p1.x(0))
				dzsy = (p2.x(2) - p1.x(2)) / (p2.x(1) - p1.x(1))
				' A zero span on an axis makes the slope non-finite. The full depth difference
				' replaces it, but DrawLine only uses that axis's slope when it is the major one.
				If Double.IsNaN(dzsx) Or Double.IsInfinity(dzsx) Then : dzsx = p2.x(2) - p1.x(2) : End If   'if value too large
				If Double.IsNaN(dzsy) Or Double.IsInfinity(dzsy) Then : dzsy = p2.x(2) - p1.x(2) : End If
				DrawLine(SB, white, vcol, n, w, h, l, t, p3, p4, p1.x(2), p2.x(2), dzsx, dzsy, mtr, cmrmat)
			End If
		End If
	End Sub 'homogeneous
	''' <summary>
	''' Wireframe triangle: the three edges are clipped and drawn separately, so shared corners are
	''' drawn more than once.
	''' </summary>
	Sub DrawTriangle(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal vcol As Color, ByVal n As Vector, ByVal w As Integer, _
	ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal v3 As Vector, _
	ByVal mtr As Material, ByVal cmrmat As Matrix)
		DrawClippingLine(SB, white, vcol, n, w, h, l, t, v1, v2, mtr, cmrmat)
		DrawClippingLine(SB, white, vcol, n, w, h, l, t, v2, v3, mtr, cmrmat)
		DrawClippingLine(SB, white, vcol, n, w, h, l, t, v3, v1, mtr, cmrmat)
	End Sub
	''' <summary>
	''' Scanline fill of a projected triangle with a per-pixel depth test. Depth is interpolated in
	''' screen space along the edges and then across each span. Pixels with zero or negative depth
	''' are skipped.
	''' </summary>
	Sub FillTriangle(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal tcol As Color, ByVal n As Vector, ByVal w As Integer, _
	ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal v3 As Vector, _
	ByVal mtr As Material, ByVal cmrmat As Matrix)
		Dim inf As New Infinity(Range, Base)
		Dim bp1, bp2, bp3, p1, p2, p3 As Vector
		Dim v As Vector
		Dim dx1, dx2, dx3, dz1, dz2, dz3, sx, sz, z, zx, zb, sl, sr, dzsx, dzsy As Double
		Dim xl, xr, y, yl, yr, b, bf, ofs, minx, maxx As Integer
		Dim tz As Point
		Dim buf As Color

		' Clones first because the vertices are reordered below and must not reorder the caller's
		' vectors.
		v1 = v1.Clone : v2 = v2.Clone : v3 = v3.Clone
		v1 = v1.Homogeneous : v2 = v2.Homogeneous : v3 = v3.Homogeneous

		' Same projection as DrawClippingLine. Afterwards component 3 of each v is its
		' camera-space depth, used for the edge depths.
		If BInf Then : bp1 = inf.FrustumInf(v1) : bp2 = inf.FrustumInf(v2) : bp3 = inf.FrustumInf(v3)
		Else : bp1 = Frs.g(v1) : bp2 = Frs.g(v2) : bp3 = Frs.g(v3)
			bp1.x(0) = 1 : bp1.x(1) = -bp1.x(1) / bp1.x(3) : bp1.x(2) = -bp1.x(2) / bp1.x(3) : bp1.x(3) = v1.x(3)
			bp2.x(0) = 1 : bp2.x(1) = -bp2.x(1) / bp2.x(3) : bp2.x(2) = -bp2.x(2) / bp2.x(3) : bp2.x(3) = v2.x(3)
			bp3.x(0) = 1 : bp3.x(1) = -bp3.x(1) / bp3.x(3) : bp3.x(2) = -bp3.x(2) / bp3.x(3) : bp3.x(3) = v3.x(3)
		End If

		' Vertices are rounded to whole pixels, so the edge slopes below are exact ratios of
		' integers.
		p1 = New Vector(2) : p1.x(0) = CInt(bp1.x(1) * (w / 2)) + l : p1.x(1) = CInt(-bp1.x(2) * (h / 2)) + t
		p2 = New Vector(2) : p2.x(0) = CInt(bp2.x(1) * (w / 2)) + l : p2.x(1) = CInt(-bp2.x(2) * (h / 2)) + t
		p3 = New Vector(2) : p3.x(0) = CInt(bp3.x(1) * (w / 2)) + l : p3.x(1) = CInt(-bp3.x(2) * (h / 2)) + t
		' bf and b are the viewport's left and top in pixels, used to index ZBuf.
		bf = CInt(l - w / 2) : b = CInt(t - h / 2)

		' Moves the topmost vertex (smallest pixel y) into slot 1, and the next step orders slots
		' 2 and 3. Screen points, projected points and camera-space vertices are swapped together
		' so they stay matched.
		If p2.x(1) < p1.x(1) And p2.x(1) <= p3.x(1) Then 'sort by y-coord
			v = v1.Clone : v1 = v2.Clone : v2 = v.Clone
			v = bp1.Clone : bp1 = bp2.Clone : bp2 = v.Clone
			v = p1.Clone : p1 = p2.Clone : p2 = v.Clone
		ElseIf p3.x(1) < p1.x(1) And p3.x(1) <= p2.x(1) Then
			v = v1.Clone : v1 = v3.Clone : v3 = v.Clone
			v = bp1.Clone : bp1 = bp3.Clone : bp3 = v.Clone
			v = p1.Clone : p1 = p3.Clone : p3 = v.Clone
		End If
		If p3.x(1) < p2.x(1) Then
			v = v2.Clone : v2 = v3.Clone : v3 = v.Clone
			v = bp2.Clone : bp2 = bp3.Clone : bp3 = v.Clone
			v = p2.Clone : p2 = p3.Clone : p3 = v.Clone
		End If

		' dx1 and dz1 follow the upper short edge (1→2), dx2 and dz2 the long edge (1→3), and dx3
		' and dz3 the lower short edge (2→3), each as change per row.
		dx1 = (p2.x(0) - p1.x(0)) / (p2.x(1) - p1.x(1)) : dx2 = (p3.x(0) - p1.x(0)) / (p3.x(1) - p1.x(1))
		dx3 = (p3.x(0) - p2.x(0)) / (p3.x(1) - p2.x(1))
		dz1 = (v2.x(3) - v1.x(3)) / (p2.x(1) - p1.x(1)) : dz2 = (v3.x(3) - v1.x(3)) / (p3.x(1) - p1.x(1))
		dz3 = (v3.x(3) - v2.x(3)) / (p3.x(1) - p2.x(1))
		' A flat edge (zero rows) gives a non-finite slope. The whole difference is used instead
		' so the sums stay finite; the y = p2 snap in the row loop covers the flat middle edge.
		If Double.IsNaN(dx1) Or Double.IsInfinity(dx1) Then : dx1 = p2.x(0) - p1.x(0) : End If   'if denominator==0
		If Double.IsNaN(dx2) Or Double.IsInfinity(dx2) Then : dx2 = p3.x(0) - p1.x(0) : End If
		If Double.IsNaN(dx3) Or Double.IsInfinity(dx3) Then : dx3 = p3.x(0) - p2.x(0) : End If
		If Double.IsNaN(dz1) Or Double.IsInfinity(dz1) Then : dz1 = v2.x(3) - v1.x(3) : End If
		If Double.IsNaN(dz2) Or Double.IsInfinity(dz2) Then : dz2 = v3.x(3) - v1.x(3) : End If
		If Double.IsNaN(dz3) Or Double.IsInfinity(dz3) Then : dz3 = v3.x(3) - v2.x(3) : End If

		' sx and sz walk the short edges, while sl (x) and sr (depth) walk the long edge. minx and
		' maxx form the triangle's bounding box, which later caps spans that overshoot from the
		' per-row stepping.
		sx = p1.x(0) : sl = p1.x(0) : minx = CInt(p1.x(0)) : maxx = CInt(p1.x(0))
		If p2.x(0) < minx Then : minx = CInt(p2.x(0)) : End If
		If p3.x(0) < minx Then : minx = CInt(p3.x(0)) : End If
		If maxx < p2.x(0) Then : maxx = CInt(p2.x(0)) : End If
		If maxx < p3.x(0) Then : maxx = CInt(p3.x(0)) : End If
		sz = v1.x(3) : sr = v1.x(3)

		' yr stops one row above the lowest vertex and is then clamped to the view's bottom row. A
		' top vertex above the view moves yl down to the view's top row, the edges with it.
		yl = CInt(p1.x(1)) : yr = CInt(p3.x(1) - 1)
		' When rows above the view are skipped, the short edge is moved by ofs rows and the long
		' edge by y − yl rows. If the middle vertex is already above the view, the short edge
		' restarts at p2 on the lower edge, and ofs counts only rows below p2.
		If yl < -h / 2 + t Then
			y = -h / 2 + t : ofs = y - yl
			If p2.x(1) < y Then : sx = p2.x(0) : sz = v2.x(3) : dzsx = dx3 : dzsy = dz3 : ofs = CInt(y - p2.x(1))
			Else : dzsx = dx1 : dzsy = dz1
			End If
			sx += dzsx * ofs : sz += dzsy * ofs : sl += dx2 * (y - yl) : sr += dz2 * (y - yl) : yl = y
		End If
		' Rows below the view are dropped by clamping yr to the viewport's bottom row.
		If h / 2 + t < yr Then : yr = CInt(h / 2 + t) : End If
		For y = yl To yr
			' Both edges step before the row is drawn. On the middle vertex's row, the short edge
			' snaps to p2 exactly so rounding errors from the upper edge do not carry into the
			' lower one.
			If y = p2.x(1) Then : sx = p2.x(0) : sz = v2.x(3)
			ElseIf y < p2.x(1) Then : sx += dx1 : sz += dz1
			Else : sx += dx3 : sz += dz3
			End If
			sl += dx2 : sr += dz2

			' Puts the smaller x in xr and the larger in xl, with z the depth at xr and zx the
			' depth at xl.
			If sx < sl Then : xr = CInt(sx) : xl = CInt(sl) : z = sz : zx = sr
			Else : xr = CInt(sl) : xl = CInt(sx) : z = sr : zx = sz
			End If
			' Capping spans to the bounding box and then to the viewport keeps the x loop inside
			' the drawable range.
			If xr < minx Then : xr = minx : End If
			If maxx < xl Then : xl = maxx : End If

			If xr < -w / 2 + l Then : xr = CInt(-w / 2 + l) : End If
			If w / 2 + l < xl Then : xl = CInt(w / 2 + l) : End If

			' Depth step per pixel across the span. When xl equals xr this is not finite, but the
			' single pixel is drawn with z before the step is added.
			dzsx = (zx - z) / (xl - xr)

			For x = xr To xl
				tz = New Point(x, y)
				If 0 <= tz.X - bf And tz.X - bf <= w And 0 <= tz.Y - b And tz.Y - b <= h Then
					zb = ZBuf(tz.Y - b, tz.X - bf)
					' The extra 0 < z test skips pixels whose depth is zero or negative. Fills
					' store their exact depth with no bias, so earlier edge pixels, stored
					' slightly nearer, stay visible.
					If (z < zb Or zb = -1) And 0 < z Then
						v = New Vector(4, True) : v.x(0) = 1
						v.x(1) = (tz.X - l) / (w / 2) : v.x(2) = -(tz.Y - t) / (h / 2) : v.x(3) = 0
						' Same reconstruction as in DrawLine, then lighting with the triangle's
						' fill colour tcol.
						If BInf Then : v = inf.InvFrustumInf(v, z) : Else : v.x(3) = z : End If
						buf = lgt.GetColor(tcol, n, v, mtr, cmrmat, False)

						SB.Draw(white, New Rectangle(tz.X, tz.Y, 1, 1), buf)    'draw point
						ZBuf(tz.Y - b, tz.X - bf) = z
					End If
				End If
				z += dzsx
			Next
		Next
	End Sub
	''' <summary>
	''' For pixel offset (x, y) from the ellipse centre, returns through z and n the depth and unit
	''' surface normal of the sphere of radius r whose projected box runs from corner v1 to corner
	''' v2. Both are found by rotating radius vectors by angles taken from the pixel's position in
	''' that box.
	''' </summary>
	Sub SetZN(ByRef z As Double, ByRef n As Vector, ByVal v1 As Vector, ByVal v2 As Vector, ByVal r As Double, ByVal x As Integer, _
	ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer)
		Dim cx As Integer
		Dim inf As New Infinity(Range, Base)
		Dim n1, a, b As Vector
		Dim rect As Rectangle
		Dim ptx, pty, pxx, pxy As Integer
		Dim angy, angx As Double
		Dim buf1 As Vector = v1.Clone : Dim buf2 As Vector = v2.Clone : Dim v As Vector

		buf1 = buf1.Homogeneous : buf2 = buf2.Homogeneous    'homogeneous coordinate

		If BInf Then : v = inf.FrustumInf(buf1) : n1 = inf.FrustumInf(buf2)
		Else : v = Frs.g(buf1) : n1 = Frs.g(buf2)
			v.x(0) = 1 : v.x(1) = -v.x(1) / v.x(3) : v.x(2) = -v.x(2) / v.x(3) : v.x(3) = buf1.x(3)
			n1.x(0) = 1 : n1.x(1) = -n1.x(1) / n1.x(3) : n1.x(2) = -n1.x(2) / n1.x(3) : n1.x(3) = buf2.x(3)
		End If
		' Reprojects both corners the same way the caller did, to recover the box size in pixels.
		ptx = CInt(v.x(1) * (w / 2)) + l   'x-start coordinate in the screen
		pty = CInt(-v.x(2) * (h / 2)) + t
		pxx = Abs(CInt(n1.x(1) * (w / 2)) + l - ptx)
		pxy = Abs(CInt(-n1.x(2) * (h / 2)) + t - pty)
		rect = New Rectangle(ptx, pty, pxx, pxy)

		' cx and pxx are the box's half-width and half-height plus one pixel, so offsets at the
		' box edge stay in the arc-cosine's domain.
		cx = CInt(rect.Width / 2 + 1)
		pxx = CInt(rect.Height / 2 + 1)
		' Horizontal angle from the relative offset. Outside ±cx Acos returns NaN, which is turned
		' into 0. The vertical Acos has no such guard.
		angx = Acos(x / cx)
		If Double.IsNaN(angx) Then : angx = 0 : End If
		angy = Acos(y / pxx)
		' a is r along component 1, and b is r along the negative component-3 axis, rotated about
		' a by the vertical angle.
		a = New Vector(4, True)
		a = a.UnitVec(1) * r
		b = New Vector(4, True)
		b = b.UnitVec(3) * -r
		' n is a rotated about that tilted b by the horizontal angle, a point on the sphere
		' relative to its centre that is not yet normalised.
		b = b.RotAxisQuat(a, angy)	 'y'
		n = a.RotAxisQuat(b, angx)	 'not weighted

		' Acos gives exactly PI only when x/cx is exactly −1, and there b's component 3 gives the
		' depth offset instead of n's. Either way the offset is added to the corner's camera-space
		' depth.
		If Abs(angx) = PI Then
			z = b.x(3) + buf1.x(3)
		Else
			z = n.x(3) + buf1.x(3)
		End If
		' The normal is normalised only after its raw component 3 has been used for the depth.
		n = n.NormalVec
	End Sub
	''' <summary>
	''' Outline of a projected sphere. For each row of the upper half, and its mirror in the lower
	''' half, it draws only the band between that row's half-width and the next row's. Each pixel
	''' gets its own depth and normal from SetZN and is lit with the outline colour.
	''' </summary>
	Sub DrawEllipse(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal vcol As Color, ByVal w As Integer, ByVal h As Integer, _
	ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal r As Double, ByVal mtr As Material, _
	ByVal cmrmat As Matrix)
		Dim cx, pxx, pxy, ptx, pty, flag As Integer
		Dim inf As New Infinity(Range, Base)
		Dim buf1 As Vector = v1.Clone : Dim buf2 As Vector = v2.Clone : Dim nbuf1, nbuf2 As Vector : Dim rect As Rectangle
		Dim lbx, lby, m, lbz As Integer
		Dim angx, cl1, cl2, cz, cz2, cz3 As Double
		Dim p2, p4 As Point
		Dim c2, c3 As Color
		Dim v2n, nbuf As Vector

		' Gives up if either corner is behind the camera, as the projection below would be
		' meaningless.
		If v1.x(3) < 0 Or v2.x(3) < 0 Then : Exit Sub : End If
		buf1 = buf1.Homogeneous : buf2 = buf2.Homogeneous    'homogeneous coordinate

		If BInf Then : nbuf1 = inf.FrustumInf(buf1) : nbuf2 = inf.FrustumInf(buf2)
		Else : nbuf1 = Frs.g(buf1) : nbuf2 = Frs.g(buf2)
			nbuf1.x(0) = 1 : nbuf1.x(1) = -nbuf1.x(1) / nbuf1.x(3) : nbuf1.x(2) = -nbuf1.x(2) / nbuf1.x(3) : nbuf1.x(3) = buf1.x(3) 'homogeneous->screen coord.
			nbuf2.x(0) = 1 : nbuf2.x(1) = -nbuf2.x(1) / nbuf2.x(3) : nbuf2.x(2) = -nbuf2.x(2) / nbuf2.x(3) : nbuf2.x(3) = buf2.x(3)
		End If
		' The box's top-left pixel and size. Its centre is then at rect.X + cx, rect.Y + pxx.
		ptx = CInt(nbuf1.x(1) * (w / 2)) + l : pty = CInt(-nbuf1.x(2) * (h / 2)) + t   'x-start coordinate in the screen
		pxx = Abs(CInt(nbuf2.x(1) * (w / 2)) + l - ptx) : pxy = Abs(CInt(-nbuf2.x(2) * (h / 2)) + t - pty)
		rect = New Rectangle(ptx, pty, pxx, pxy)

		lbx = CInt(l - w / 2) : lby = CInt(t - h / 2)
		v2n = New Vector(4, True)

		' m is the number of rows in the upper half, capped by a value derived from the viewport's
		' bottom edge coordinate.
		cx = CInt(rect.Width / 2 + 1) : pxx = CInt(rect.Height / 2 + 1) : m = pxx
		If (h / 2 + t) / 2 + 1 < m Then : m = CInt((h / 2 + t) / 2 + 1) : End If

		' y runs over the upper half only (−m..−1); the inner flag loop mirrors each row.
		For y = -m To -1
			' Half-width of the ellipse on row y is cx·cos(asin(y/pxx)). Example: pxx 11 and cx 11
			' give 0 on row −11 and 4.58 on row −10, so that top row draws from x −5 to 5.
			angx = Asin(y / Abs(pxx)) : cl1 = Cos(angx) * Abs(cx)    'left-most x-pos when current y-pos=y
			' Rows wider than this bound, which is derived from the viewport's right edge
			' coordinate, are skipped altogether.
			If (w / 2 + l) / 2 + 1 < Abs(cl1) Then Continue For

			angx = Asin((y + 1) / Abs(pxx))
			cl2 = Cos(angx) * Abs(cx) 'left-most x-pos of next curve
			lbz = y

			' flag 0 draws row y in the upper half. flag 1 draws its mirror −y−1, so y = −1 maps
			' to row 0 and y = −m to row m−1.
			For flag = 0 To 1
				If flag = 1 Then : lbz = 0 - lbz - 1 : End If
				' Draws the band on the negative-x side, from −cl2 to −cl1. The loop after it
				' draws the matching positive-x band.
				For x = CInt(-cl2) To CInt(-cl1)    'right loop
					p2 = New Point(x + rect.X + cx, lbz + rect.Y + pxx)
					If 0 <= p2.X - lbx And p2.X - lbx <= w And 0 <= p2.Y - lby And p2.Y - lby <= h Then
						cz = ZBuf(p2.Y - lby, p2.X - lbx)
						' Depth and normal are computed for every in-view pixel before the depth
						' test, because the test needs the sphere's depth at that pixel.
						Call SetZN(cz2, v2n, v1, v2, r, x, lbz, w, h, l, t)

						' Outline pixels store a depth nudged nearer by LineDelta, like lines. A
						' fill already drawn at the same computed depth is not overwritten,
						' because the test is strict.
						If cz2 < cz Or cz = -1 Then
							nbuf = New Vector(4, True) : nbuf.x(0) = 1
							nbuf.x(1) = (p2.X - l) / (w / 2) : nbuf.x(2) = -(p2.Y - t) / (h / 2) : nbuf.x(3) = 0
							If BInf Then : nbuf = inf.InvFrustumInf(nbuf, cz2) : Else : nbuf.x(3) = cz2 : End If
							c2 = lgt.GetColor(vcol, v2n, nbuf, mtr, cmrmat, True)

							SB.Draw(white, New Rectangle(p2.X, p2.Y, 1, 1), c2) 'draw point
							ZBuf(p2.Y - lby, p2.X - lbx) = cz2 - Abs(LineDelta / cz2)
						End If
					End If
				Next
				For x = CInt(cl1) To CInt(cl2)    'left loop
					p4 = New Point(x + rect.X + cx, lbz + rect.Y + pxx)
					If 0 <= p4.X - lbx And p4.X - lbx <= w And 0 <= p4.Y - lby And p4.Y - lby <= h Then
						cz = ZBuf(p4.Y - lby, p4.X - lbx)
						Call SetZN(cz3, v2n, v1, v2, r, x, lbz, w, h, l, t)
						If cz3 < cz Or cz = -1 Then
							nbuf = New Vector(4, True) : nbuf.x(0) = 1
							nbuf.x(1) = (p4.X - l) / (w / 2) : nbuf.x(2) = -(p4.Y - t) / (h / 2) : nbuf.x(3) = 0
							If BInf Then : nbuf = inf.InvFrustumInf(nbuf, cz3) : Else : nbuf.x(3) = cz3 : End If
							c3 = lgt.GetColor(vcol, v2n, nbuf, mtr, cmrmat, True)

							SB.Draw(white, New Rectangle(p4.X, p4.Y, 1, 1), c3) 'draw point
							ZBuf(p4.Y - lby, p4.X - lbx) = cz3 - Abs(LineDelta / cz3)
						End If
					End If
				Next
			Next
		Next
	End Sub
	''' <summary>
	''' Solid sphere: the same row-by-row ellipse walk as DrawEllipse, but each row is filled across
	''' the wider half-width, with per-pixel depth and normal from SetZN and the fill colour.
	''' </summary>
	Sub FillEllipse(ByRef SB As SpriteBatch, ByVal white As Texture2D, ByVal vcol As Color, ByVal w As Integer, ByVal h As Integer, _
	ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal r As Double, ByVal mtr As Material, _
	ByVal cmrmat As Matrix)
		Dim cx, pxx, pxy, flag, ptx, pty, sx1, sx2 As Integer
		Dim inf As New Infinity(Range, Base)
		Dim buf1 As Vector = v1.Clone : Dim buf2 As Vector = v2.Clone : Dim nbuf1, nbuf2 As Vector : Dim rect As Rectangle
		Dim lbx, lby, m, cl1, lbz As Integer
		Dim angx, cz, cz2 As Double
		Dim p2 As Point
		Dim c2 As Color
		Dim nbuf, v1n As Vector

		If v1.x(3) < 0 Or v2.x(3) < 0 Then : Exit Sub : End If
		buf1 = buf1.Homogeneous : buf2 = buf2.Homogeneous    'homogeneous coordinate

		If BInf Then : nbuf1 = inf.FrustumInf(buf1) : nbuf2 = inf.FrustumInf(buf2)
		Else : nbuf1 = Frs.g(buf1) : nbuf2 = Frs.g(buf2)
			nbuf1.x(0) = 1 : nbuf1.x(1) = -nbuf1.x(1) / nbuf1.x(3) : nbuf1.x(2) = -nbuf1.x(2) / nbuf1.x(3) : nbuf1.x(3) = buf1.x(3) 'homogeneous->screen coord.
			nbuf2.x(0) = 1 : nbuf2.x(1) = -nbuf2.x(1) / nbuf2.x(3) : nbuf2.x(2) = -nbuf2.x(2) / nbuf2.x(3) : nbuf2.x(3) = buf2.x(3)
		End If
		ptx = CInt(nbuf1.x(1) * (w / 2)) + l : pty = CInt(-nbuf1.x(2) * (h / 2)) + t   'x-start coordinate in the screen
		pxx = Abs(CInt(nbuf2.x(1) * (w / 2)) + l - ptx) : pxy = Abs(CInt(-nbuf2.x(2) * (h / 2)) + t - pty)
		rect = New Rectangle(ptx, pty, pxx, pxy)

		lbx = CInt(l - w / 2) : lby = CInt(t - h / 2)
		v1n = New Vector(4, True)

		cx = CInt(rect.Width / 2 + 1) : pxx = CInt(rect.Height / 2 + 1) : m = pxx
		If (h / 2 + t) / 2 + 1 < m Then : m = CInt((h / 2 + t) / 2 + 1) : End If

		For y = -m To -1
			angx = Asin(y / Abs(pxx)) : sx1 = CInt(Cos(angx) * Abs(cx))    'left-most x-pos when current y-pos=y
			angx = Asin((y + 1) / Abs(pxx)) : sx2 = CInt(Cos(angx) * Abs(cx)) 'left-most x-pos of next curve
			' The next row's half-width is the wider of the two in the upper half, so using it on
			' both mirrored rows leaves no gap between rows.
			cl1 = Abs(sx2)
			' Rows wider than the bound from the viewport's right edge coordinate are clamped to
			' it rather than skipped.
			If (w / 2 + l) / 2 + 1 < cl1 Then : cl1 = CInt((w / 2 + l) / 2 + 1) : End If
			lbz = y
			For flag = 0 To 1
				If flag = 1 Then : lbz = 0 - lbz - 1 : End If
				For x = -cl1 To cl1
					p2 = New Point(x + rect.X + cx, lbz + rect.Y + pxx)
					If 0 <= p2.X - lbx And p2.X - lbx <= w And 0 <= p2.Y - lby And p2.Y - lby <= h Then
						cz = ZBuf(p2.Y - lby, p2.X - lbx)
						Call SetZN(cz2, v1n, v1, v2, r, x, lbz, w, h, l, t)
						If cz2 < cz Or cz = -1 Then
							nbuf = New Vector(4, True) : nbuf.x(0) = 1
							nbuf.x(1) = (p2.X - l) / (w / 2) : nbuf.x(2) = -(p2.Y - t) / (h / 2) : nbuf.x(3) = 0
							If BInf Then : nbuf = inf.InvFrustumInf(nbuf, cz2) : Else : nbuf.x(3) = cz2 : End If
							c2 = lgt.GetColor(vcol, v1n, nbuf, mtr, cmrmat, True)

							SB.Draw(white, New Rectangle(p2.X, p2.Y, 1, 1), c2) 'draw point
							' Stored with no bias, so a later outline or line pixel at nearly the
							' same depth can still pass the depth test.
							ZBuf(p2.Y - lby, p2.X - lbx) = cz2 'fill inside
						End If
					End If
				Next
			Next
		Next
	End Sub
	''' <summary>
	''' True when v1 is in front of the camera, projects inside the viewport, and is nearer than
	''' what ZBuf holds there (or the pixel is still empty). Render calls it before each object is
	''' drawn, so only earlier objects can hide its label.
	''' </summary>
	Function CheckLabel(ByVal v1 As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer) As Boolean
		Dim inf As New Infinity(Range, Base)
		Dim bx1 As Integer
		Dim bx2 As Integer
		Dim buf As Vector = v1.Clone
		Dim sbuf As Vector

		' A negative depth means the point is behind the camera, so its label is never shown.
		If v1.x(3) < 0 Then : Return False : End If

		buf = buf.Homogeneous
		If BInf Then : sbuf = inf.FrustumInf(buf)
		Else : sbuf = Frs.g(buf) : sbuf.x(0) = 1 : sbuf.x(1) = -sbuf.x(1) / sbuf.x(3) : sbuf.x(2) = -sbuf.x(2) / sbuf.x(3) : sbuf.x(3) = buf.x(3) : End If
		Dim p As Double = sbuf.x(1) * (w / 2) + l : Dim q As Double = -sbuf.x(2) * (h / 2) + t   'x-start coordinate in the screen
		bx1 = CInt(l - w / 2) : bx2 = CInt(t - h / 2)
		' Works on unrounded pixel positions with the same inclusive bounds as the draw methods.
		If 0 <= p - bx1 And p - bx1 <= w And 0 <= q - bx2 And q - bx2 <= h Then
			Dim po As New Point(p, q)
			Dim z As Double = buf.x(3) : Dim pz As Double = ZBuf(po.Y - bx2, po.X - bx1)
			' Compares the point's camera-space depth with the stored depth at the pixel.
			If z < pz Or pz = -1 Then 'if in the screen & smaller than depth buffer then draw
				Return True
			End If
		End If
		Return False
	End Function 'label & line
	''' <summary>
	''' Draws a label's text at 0.4 scale, with a leader line from the anchor point and an underline
	''' beneath the text. A negative offset.X puts the text to the left of the anchor. There is no
	''' depth test here; visibility was decided earlier by CheckLabel.
	''' </summary>
	Sub DrawLabel(ByRef SB As SpriteBatch, ByRef white As Texture2D, ByVal v1 As Vector, ByVal w As Integer, ByVal h As Integer, _
	ByVal l As Integer, ByVal t As Integer, ByVal lbl As Label)
		Dim inf As New Infinity(Range, Base)
		Dim bx1 As Integer
		Dim bx2 As Integer
		Dim buf As Vector = v1.Clone
		Dim sbuf As Vector
		' An empty text draws nothing, not even the leader lines.
		If lbl.str.Text = "" Then : Exit Sub : End If   'no display

		buf = buf.Homogeneous
		If BInf Then : sbuf = inf.FrustumInf(buf)
		Else : sbuf = Frs.g(buf) : sbuf.x(0) = 1 : sbuf.x(1) = -sbuf.x(1) / sbuf.x(3) : sbuf.x(2) = -sbuf.x(2) / sbuf.x(3) : sbuf.x(3) = buf.x(3) : End If
		Dim p As Double = sbuf.x(1) * (w / 2) + l : Dim q As Double = -sbuf.x(2) * (h / 2) + t   'x-start coordinate in the screen
		bx1 = CInt(l - w / 2) : bx2 = CInt(t - h / 2)
		If 0 <= p - bx1 And p - bx1 <= w And 0 <= q - bx2 And q - bx2 <= h Then
			Dim po As New Point(p, q) : Dim z As New Vector2(0.4, 0.4)
			Dim t1, t2, t3, t4, t5 As Integer

			' Example: anchor (200,150), offset (−10,5) and text 100×20 give a text box from x 150
			' to 190 and y 155 to 163. The leader runs to (190,163) and the underline back to
			' (150,163).
			If lbl.offset.X < 0 Then
				t1 = CInt(po.X + lbl.offset.X - lbl.str.Size.X * z.X) : t4 = CInt(po.Y + lbl.offset.Y)
				t2 = CInt(t1 + lbl.str.Size.X * z.X) : t3 = t1 : t5 = CInt(t4 + lbl.str.Size.Y * z.Y)
			Else
				t1 = CInt(po.X + lbl.offset.X) : t4 = CInt(po.Y + lbl.offset.Y)
				t2 = t1 : t3 = CInt(t1 + lbl.str.Size.X * z.X) : t5 = CInt(t4 + lbl.str.Size.Y * z.Y)
			End If

			' Leader from the anchor to the underline's end nearest the anchor, drawn with the
			' plain screen-space DrawLine, so it ignores depth.
			Call DrawLine(SB, white, lbl.col, w, h, l, t, po, New Point(t2, t5))    'x-line
			Call DrawLine(SB, white, lbl.col, w, h, l, t, New Point(t2, t5), New Point(t3, t5))    'y-line
			' Draws with the label's own font and colour, scaled by z, with the text's top-left at
			' (t1, t4).
			SB.DrawString(lbl.str.Font, lbl.str.Text, New Vector2(t1, t4), lbl.col, 0, New Vector2(0, 0), z, SpriteEffects.None, 0)
		End If
	End Sub 'line label
	''' <summary>
	''' Draws one frame into a w×h viewport centred on (l, t). b enables backface culling and solid
	''' fills; when it is False only wireframes and outlines are drawn, with no culling. Polygons
	''' are drawn first, then spheres, then lines, and labels last.
	''' </summary>
	Sub Render(ByRef SB As SpriteBatch, ByRef white As Texture2D, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, _
	ByVal b As Boolean)
		' ZBuf is allocated again each frame, sized to the viewport with inclusive bounds.
		ZBuf = New Double(h, w) {}

		Dim s1, s2, s3, s4 As Integer
		Dim lblPoly(), lblSphr(), lblLine() As Boolean
		Dim posPoly(), posSphr(), posLine() As Vector
		Dim pt1, pt2, pt3, cpt, nmbd, nbuf, vtx, lnorm, buf1, buf2 As Vector
		Dim zpl, z0 As Double
		Dim blb As Boolean
		Dim inf As Infinity
		Dim mat1, mat2, mat3, bmtx1, bmtx2, nm3, nmtx, trasf3, linmtx As Matrix
		Dim c4 As Color
		' Fills every cell with -1, meaning empty, which every depth test accepts.
		For i1 = 0 To h 'initialize z-buffer
			For i2 = 0 To w
				ZBuf(i1, i2) = -1
			Next
		Next

		' One label flag and one anchor slot per object. An empty queue gives a zero-length array.
		ReDim posPoly(Poly.Count - 1) : ReDim lblPoly(Poly.Count - 1) : ReDim posSphr(Sphr.Count - 1) : ReDim lblSphr(Sphr.Count - 1)
		ReDim posLine(Me.Line.Count - 1) : ReDim lblLine(Me.Line.Count - 1)

		For s1 = 0 To Poly.Count - 1 : lblPoly(s1) = False : Next
		For s2 = 0 To Sphr.Count - 1 : lblSphr(s2) = False : Next
		For s3 = 0 To Me.Line.Count - 1 : lblLine(s3) = False : Next

		' Updates the light's matrix before any GetColor call this frame.
		lgt.Mat = lgt.px.Mat()
		For s1 = 0 To Poly.Count - 1 'for all polygons
			mat3 = New Matrix(4)

			' Objects whose Local.bcmr is set use the unit matrix as view matrix, so their
			' coordinates are already camera-relative. All others use the inverse of the camera
			' transform.
			If Poly.buf(s1).Local.bcmr Then : mat3 = mat3.UnitMat
			Else : mat3 = Camera.Mat : mat3 *= CameraMat : mat3 = mat3.InverseMat(z0) : End If
			bmtx2 = CType(mat3.Clone, Matrix)

			' mat3 maps the object's local coordinates into camera space. The view-only copy in
			' bmtx2 is what lighting receives.
			mat3 *= Poly.buf(s1).Local.Mat : mat3 = mat3.Homogeneous
			nmtx = CType(mat3.Clone, Matrix)
			' Inverse-transpose of the model-view matrix, used to transform normals for the
			' culling test.
			nm3 = New Matrix(4) : nm3 = nmtx.InverseMat(z0) : nm3 = nm3.TransposedMat : nm3 = nm3.Homogeneous

			' The object's origin in camera space is the label anchor. It is tested against ZBuf
			' before this object's triangles are drawn.
			cpt = mat3.Pos : blb = CheckLabel(cpt, w, h, l, t)
			For s2 = 0 To Poly.buf(s1).v.Length - 1
				'Normal vectors
				nmbd = nm3 * Poly.buf(s1).v(s2).n 'set normal
				nmbd = nmbd.Homogeneous

				nbuf = mat3 * Poly.buf(s1).v(s2).n : nbuf = nbuf.Homogeneous : pt1 = mat3 * Poly.buf(s1).v(s2).v(0)

				pt1 = pt1.Homogeneous : pt2 = mat3 * Poly.buf(s1).v(s2).v(1) : pt2 = pt2.Homogeneous
				pt3 = mat3 * Poly.buf(s1).v(s2).v(2) : pt3 = pt3.Homogeneous
				' Picks the vertex with the largest depth (component 3), falling back to pt3 on
				' ties, as the point for the facing test.
				If pt2.x(3) < pt1.x(3) And pt3.x(3) < pt1.x(3) Then : vtx = pt1.Clone
				ElseIf pt3.x(3) < pt2.x(3) And pt1.x(3) < pt2.x(3) Then : vtx = pt2.Clone
				Else : vtx = pt3.Clone
				End If

				' The sign of the dot product of that vertex and the transformed normal decides
				' which way the triangle faces the camera.
				zpl = vtx.Dot(nmbd)
				' Draws the edges only for triangles with a non-positive product when culling, or
				' for every triangle when b is False.
				If zpl <= 0 Or Not b Then    'backface cull
					Call DrawTriangle(SB, white, Poly.buf(s1).v(s2).vcol, nbuf, w, h, l, t, pt1, pt2, pt3, Poly.buf(s1).v(s2).mtr, bmtx2)
					' A black fill colour means no fill. Edges go first, and their depth bias
					' keeps them visible over the fill.
					If Poly.buf(s1).v(s2).tcol <> Color.Black And b Then
						Call FillTriangle(SB, white, Poly.buf(s1).v(s2).tcol, nbuf, w, h, l, t, pt1, pt2, pt3, Poly.buf(s1).v(s2).mtr, bmtx2)
					End If
				End If
			Next
			If blb Then
				lblPoly(s1) = True : posPoly(s1) = cpt.Clone
			End If
		Next
		' Each sphere is drawn from two corners of its bounding square: the transformed centre
		' shifted by the radius in opposite directions on components 1 and 2.
		For s2 = 0 To Sphr.Count - 1 'sphere
			inf = New Infinity(Range, Base)
			mat2 = New Matrix(4)

			If Sphr.buf(s2).Local.bcmr Then : mat2 = mat2.UnitMat
			Else : mat2 = Camera.Mat : mat2 *= CameraMat : mat2 = mat2.InverseMat(z0) : End If
			bmtx1 = CType(mat2.Clone, Matrix)

			mat2 *= Sphr.buf(s2).Local.Mat : mat2 = mat2.Homogeneous : cpt = mat2.Pos
			blb = CheckLabel(cpt, w, h, l, t)
			pt1 = CType(Sphr.buf(s2).v.v.Clone, Vector)
			' pt1 is the corner at minus radius on component 1 and plus radius on component 2,
			' which is the top-left on screen; pt2 is the opposite corner.
			pt1 = mat2 * pt1 : pt1.x(1) -= Sphr.buf(s2).v.r : pt1.x(2) += Sphr.buf(s2).v.r : pt1 = pt1.Homogeneous

			pt2 = CType(Sphr.buf(s2).v.v.Clone, Vector)
			pt2 = mat2 * pt2 : pt2.x(1) += Sphr.buf(s2).v.r : pt2.x(2) -= Sphr.buf(s2).v.r
			pt2 = pt2.Homogeneous

			If BInf Then : buf2 = inf.FrustumInf(pt1) : buf1 = inf.FrustumInf(pt2)
			Else : buf2 = Frs.g(pt1) : buf1 = Frs.g(pt2)
				buf2.x(0) = 1 : buf2.x(1) = -buf2.x(1) / buf2.x(3) : buf2.x(2) = -buf2.x(2) / buf2.x(3) : buf2.x(3) = pt1.x(3)
				buf1.x(0) = 1 : buf1.x(1) = -buf1.x(1) / buf1.x(3) : buf1.x(2) = -buf1.x(2) / buf1.x(3) : buf1.x(3) = pt2.x(3)
			End If

			' The fill comes before the outline, and like polygons it depends on b and on a
			' non-black fill colour.
			If Sphr.buf(s2).v.tcol <> Color.Black And b Then : Call FillEllipse(SB, white, Sphr.buf(s2).v.tcol, w, h, l, t, pt1, pt2, Sphr.buf(s2).v.r, Sphr.buf(s2).v.mtr, bmtx1) : End If
			Call DrawEllipse(SB, white, Sphr.buf(s2).v.vcol, w, h, l, t, pt1, pt2, Sphr.buf(s2).v.r, Sphr.buf(s2).v.mtr, bmtx1)
			If blb Then
				lblSphr(s2) = True : posSphr(s2) = CType(cpt.Clone, Vector)
			End If
		Next
		' Line objects use the same view and model matrices as polygons.
		For s3 = 0 To Me.Line.Count - 1
			mat1 = New Matrix(4)

			If Me.Line.buf(s3).Local.bcmr Then : mat1 = mat1.UnitMat
			Else : mat1 = Camera.Mat : mat1 *= CameraMat : mat1 = mat1.InverseMat(z0) : End If
			linmtx = CType(mat1.Clone, Matrix)

			mat1 *= Me.Line.buf(s3).Local.Mat : mat1 = mat1.Homogeneous
			trasf3 = CType(mat1.Clone, Matrix)
			nmtx = New Matrix(4) : nmtx = trasf3.InverseMat(z0) : nmtx = nmtx.TransposedMat : nmtx = nmtx.Homogeneous
			' Lines get a normal vector with component 0 set to 0 for lighting instead of a
			' transformed surface normal.
			lnorm = New Vector(4, True) : lnorm.x(0) = 0

			cpt = mat1.Pos : blb = CheckLabel(cpt, w, h, l, t)
			For s4 = 0 To Me.Line.buf(s3).v.Length - 1
				buf1 = mat1 * Me.Line.buf(s3).v(s4).v(0) : buf1 = buf1.Homogeneous
				buf2 = mat1 * Me.Line.buf(s3).v(s4).v(1) : buf2 = buf2.Homogeneous

				' With Opt set, a segment whose second end is nearer than its first is drawn
				' dimmer; other segments keep their colour.
				If Me.Line.buf(s3).Opt Then
					If buf2.x(3) < buf1.x(3) Then    'next step when last point is smaller
						c4 = Me.Line.buf(s3).v(s4).vcol
						' Example: colour (90,120,200) becomes (30,40,100); red and green are
						' divided by 3 and blue by 2.
						c4.R = CByte(c4.R / 3) : c4.G = CByte(c4.G / 3) : c4.B = CByte(c4.B / 2)
						Call DrawClippingLine(SB, white, c4, lnorm, w, h, l, t, buf1, buf2, Me.Line.buf(s3).v(s4).mtr, linmtx)
					Else    'current step
						Call DrawClippingLine(SB, white, Me.Line.buf(s3).v(s4).vcol, lnorm, w, h, l, t, buf1, buf2, Me.Line.buf(s3).v(s4).mtr, linmtx)
					End If
				Else
					Call DrawClippingLine(SB, white, Me.Line.buf(s3).v(s4).vcol, lnorm, w, h, l, t, buf1, buf2, Me.Line.buf(s3).v(s4).mtr, linmtx)
				End If
			Next
			If blb Then : lblLine(s3) = True : posLine(s3) = CType(cpt.Clone, Vector) : End If
		Next
		' Labels are drawn after all geometry, so they overlay it, and they use anchors recorded
		' in the passes above.
		For s1 = 0 To Poly.Count - 1
			If lblPoly(s1) Then : Call DrawLabel(SB, white, posPoly(s1), w, h, l, t, Poly.buf(s1).Label) : End If
		Next
		For s2 = 0 To Sphr.Count - 1
			If lblSphr(s2) Then : Call DrawLabel(SB, white, posSphr(s2), w, h, l, t, Sphr.buf(s2).Label) : End If
		Next
		For s3 = 0 To Me.Line.Count - 1
			If lblLine(s3) Then : Call DrawLabel(SB, white, posLine(s3), w, h, l, t, Me.Line.buf(s3).Label) : End If
		Next 'draw label
	End Sub
End Class
