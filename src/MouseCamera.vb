''' <summary>
''' Turns mouse drags into changes of a 4×4 camera matrix m. MouseDown, MouseMove and MouseUp only
''' record whether a button is held (bd) and the latest mouse state (bm). One of the UpdateFrame
''' variants must then be called once per frame to apply that state. Each drag handler reads the
''' cursor's offset from the window centre, not its movement, so holding the cursor still off-centre
''' keeps turning or moving the camera on every frame. The left button drives yaw and pitch, the
''' right drives roll plus motion along axis 3, and the middle drives sideways translation;
''' UpdateFrame2 applies this to entries of a passed-in Local instead of m.
''' </summary>
Public Class MouseCamera
    Implements ICloneable
    ''' <summary>
    ''' Camera transform. Every translation in this class treats entries x(1).x(0), x(2).x(0) and
    ''' x(3).x(0) as the position and adds to them.
    ''' </summary>
    Public m As Matrix = New Matrix(4)
    Public YawRate As Double = 1 'ヨーレート[Yaw=Pan]
    Public PitchRate As Double = 1 'ピッチレート[Pitch=Tilt]
    Public RollRate As Double = 1 'ロールレート[Roll=Rock]
    Public ZoomRate As Double = 1 'ズームレート[Zoom=Accel]
    Public Width As Integer = 0
    Public Height As Integer = 0
    ''' <summary>
    ''' Set by RollAndAccel and never reset on release, so UpdateFrame keeps moving the camera by
    ''' Accel * ZoomRate each frame until a right-drag at the vertical centre brings it back to 0.
    ''' </summary>
    Public Accel As Double = 0 '加速度
    ''' <summary>
    ''' True from a press of any button until a MouseUp in which all three buttons are released; the
    ''' UpdateFrame variants act only while it is set.
    ''' </summary>
    Public bd As Boolean = False
    ''' <summary>
    ''' Last mouse state seen while a button was held; the UpdateFrame variants read buttons and
    ''' position from this, not from the live mouse.
    ''' </summary>
    Public bm As Microsoft.Xna.Framework.Input.MouseState
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Width and Height must be non-zero before any drag handler runs, because every angle and
    ''' offset divides by them; the parameterless constructor leaves both 0.
    ''' </summary>
    Public Sub New(pm As Matrix, w As Integer, h As Integer)
        m = pm.Clone
        Width = w : Height = h
    End Sub
    Public Sub New(pm As Matrix, w As Integer, h As Integer, y As Double, p As Double, r As Double, z As Double)
        m = pm.Clone : Width = w : Height = h
        YawRate = y : PitchRate = p : RollRate = r : ZoomRate = z
    End Sub
    ''' <summary>
    ''' m is cloned so the copy can be rotated independently; bm is a structure, so it is copied by
    ''' value.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pntr As New MouseCamera
        pntr.m = m.Clone
        pntr.YawRate = YawRate : pntr.PitchRate = PitchRate : pntr.RollRate = RollRate : pntr.ZoomRate = ZoomRate
        pntr.Width = Width : pntr.Height = Height
        pntr.Accel = Accel
        pntr.bd = bd
        pntr.bm = bm
        Return pntr
    End Function

    ''' <summary>
    ''' Records the state at press time, so an update has a position even before the first
    ''' MouseMove.
    ''' </summary>
    Public Sub MouseDown(ms As Microsoft.Xna.Framework.Input.MouseState)
        If ms.LeftButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Or _
           ms.RightButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Or _
           ms.MiddleButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then
            bd = True : bm = ms
        End If
    End Sub
    Public Sub MouseMove(ms As Microsoft.Xna.Framework.Input.MouseState)
        ' Moves that arrive while no button is held are ignored, so bm keeps the state from the
        ' last drag.
        If bd Then bm = ms
    End Sub
    Public Sub MouseUp(ms As Microsoft.Xna.Framework.Input.MouseState)
        ' Releasing one of two held buttons keeps the drag alive; bd clears only once all three
        ' buttons are up.
        If ms.LeftButton = Microsoft.Xna.Framework.Input.ButtonState.Released And _
           ms.RightButton = Microsoft.Xna.Framework.Input.ButtonState.Released And _
           ms.MiddleButton = Microsoft.Xna.Framework.Input.ButtonState.Released Then
            bd = False
        End If
    End Sub
    Public Sub UpdateFrame()
        If bd Then
            If bm.LeftButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then YawAndPitch(bm)
            If bm.RightButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then RollAndAccel(bm)
            If bm.MiddleButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then Translate(bm)
        End If


        ' Runs every frame, whether or not a button is held. Example: Accel 0.25 and ZoomRate 2
        ' give a step of 0.5 along unit axis 3 on each call.
        Dim accel_tmp As Double = Accel * ZoomRate
        Dim v As New Vector(4, True) : v = v.ZeroVec : v.x(3) = accel_tmp
        Dim sm As Matrix = m.Clone : sm.x(1).x(0) = 0 : sm.x(2).x(0) = 0 : sm.x(3).x(0) = 0 '平行移動のタームを消す。
        ' With the position entries zeroed in the copy, the product turns v by the camera's
        ' orientation only, so the step follows the camera's axes and the current position does
        ' not leak into it.
        v = sm * v
        With m
            .x(1).x(0) += v.x(1) '回転の及ぼしていないv→平行移動

            .x(2).x(0) += v.x(2)
            .x(3).x(0) += v.x(3)

        End With
    End Sub
    ''' <summary>
    ''' Works on a Local instead of m: buf(a) takes yaw, pitch and roll, and buf(a + 1) takes the
    ''' zoom distance.
    ''' </summary>
    Public Sub UpdateFrame2(ByRef cmr As Local, a As Integer, min As Double)
        If bd Then
            If bm.LeftButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then YawAndPitch2(bm, cmr, a)
            If bm.RightButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then RollAndZoom2(bm, cmr, a + 1, min)
            If bm.MiddleButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then Translate2(bm, cmr, a)
        End If
    End Sub
    Public Sub UpdateFrame3()
        If bd Then
            If bm.LeftButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then YawAndPitch3(bm)
            If bm.RightButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then RollAndZoom3(bm)
            If bm.MiddleButton = Microsoft.Xna.Framework.Input.ButtonState.Pressed Then Translate3(bm)
        End If
    End Sub
    Public Sub YawAndPitch(ms As Microsoft.Xna.Framework.Input.MouseState)
        ' Offset from the window centre. Width / 2 is a Double, so the difference is rounded to
        ' Integer when it is passed to Point. Example: Width 800 and ms.X 600 give 200.
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, ms.Y - Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        ' 200 / 800 * π * 1 = π/4 per frame. Inside the window |offset| ≤ Width/2, so yaw reaches
        ' at most π/2 * YawRate; the clamp only matters for rates above 2 or a cursor outside the
        ' window.
        Dim yaw As Double = v.x(0) / Width * Math.PI * YawRate
        If Math.PI < yaw Then
            yaw = Math.PI
        ElseIf yaw < -Math.PI Then
            yaw = -Math.PI
        End If
        Dim pitch As Double = v.x(1) / Height * Math.PI * PitchRate
        If Math.PI < pitch Then
            pitch = Math.PI
        ElseIf pitch < -Math.PI Then
            pitch = -Math.PI
        End If

        Dim x As New Vector(4, True) : x = x.UnitVec(1) '回転直前にx軸単位ベクトル生成
        Dim y As New Vector(4, True) : y = y.UnitVec(2) '回転直前にy軸単位ベクトル生成
        ' Yaw is applied before pitch, and each result replaces m, so turns build up on every
        ' call.
        m = m.RotAxis(y, yaw)
        m = m.RotAxis(x, pitch)
    End Sub
    Public Sub RollAndAccel(ms As Microsoft.Xna.Framework.Input.MouseState)
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, ms.Y - Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        Dim roll As Double = v.x(0) / Width * Math.PI * RollRate
        If Math.PI < roll Then
            roll = Math.PI
        ElseIf roll < -Math.PI Then
            roll = -Math.PI
        End If

        ' Not clamped: it ranges from about -0.5 to 0.5 inside the window and is positive when the
        ' cursor is below centre. It is only stored here; UpdateFrame applies it.
        Accel = v.x(1) / Height

        Dim z As New Vector(4, True) : z = z.UnitVec(3) '回転直前にz軸単位ベクトル生成
        m = m.RotAxis(z, roll)
    End Sub
    Public Sub Translate(ms As Microsoft.Xna.Framework.Input.MouseState)
        ' Y is negated so that a cursor above centre gives a positive offset, the opposite sign
        ' from the rotation handlers.
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, 0 - ms.Y + Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        ' Pan distances scale with ZoomRate, not with a rate of their own. Example: Width 800,
        ' Height 600, and a cursor 100 right of and 150 above centre give x 0.125 and y 0.25 at
        ' ZoomRate 1.
        Dim x As Double = v.x(0) / Width * ZoomRate
        Dim y As Double = v.x(1) / Height * ZoomRate

        Dim z As New Vector(4, True) : z = z.ZeroVec : z.x(1) = x : z.x(2) = y
        Dim sm As Matrix = m.Clone : sm.x(1).x(0) = 0 : sm.x(2).x(0) = 0 : sm.x(3).x(0) = 0 '平行移動のタームを消す。
        z = sm * z
        With m
            .x(1).x(0) += z.x(1) '回転の及ぼしていないv→平行移動

            .x(2).x(0) += z.x(2)
            .x(3).x(0) += z.x(3)

        End With
    End Sub
    Public Sub YawAndPitch2(ms As Microsoft.Xna.Framework.Input.MouseState, ByRef cmr As Local, a As Integer)
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, ms.Y - Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        Dim yaw As Double = v.x(0) / Width * Math.PI * YawRate
        If Math.PI < yaw Then
            yaw = Math.PI
        ElseIf yaw < -Math.PI Then
            yaw = -Math.PI
        End If
        Dim pitch As Double = v.x(1) / Height * Math.PI * PitchRate
        If Math.PI < pitch Then
            pitch = Math.PI
        ElseIf pitch < -Math.PI Then
            pitch = -Math.PI
        End If

        Dim x As New Vector(4, True) : x = x.UnitVec(1) '回転直前にx軸単位ベクトル生成
        Dim y As New Vector(4, True) : y = y.UnitVec(2) '回転直前にy軸単位ベクトル生成
        ' Both angles are negated relative to YawAndPitch, so the same drag turns buf(a) the
        ' opposite way.
        cmr.lcl.buf(a) = cmr.lcl.buf(a).RotAxis(y, -yaw)
        cmr.lcl.buf(a) = cmr.lcl.buf(a).RotAxis(x, -pitch)
    End Sub
    Public Sub RollAndZoom2(ms As Microsoft.Xna.Framework.Input.MouseState, ByRef cmr As Local, a As Integer, min As Double)
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, ms.Y - Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        Dim roll As Double = v.x(0) / Width * Math.PI * RollRate
        If Math.PI < roll Then
            roll = Math.PI
        ElseIf roll < -Math.PI Then
            roll = -Math.PI
        End If

        Dim zoom As Double = v.x(1) / Height * ZoomRate

        Dim z As New Vector(4, True) : z = z.UnitVec(3) '回転直前にz軸単位ベクトル生成
        ' Here a - 1 is the caller's a, because UpdateFrame2 passes a + 1. So the roll lands on
        ' the same entry as yaw and pitch, and the zoom lands on the next one.
        cmr.lcl.buf(a - 1) = cmr.lcl.buf(a - 1).RotAxis(z, -roll)
        cmr.lcl.buf(a).x(3).x(0) += zoom

        ' Keeps the entry at or below -min. Example: min 2, entry -2.5 and zoom +1 give -1.5,
        ' which is reset to -2.
        If -min < cmr.lcl.buf(a).x(3).x(0) Then cmr.lcl.buf(a).x(3).x(0) = -min
    End Sub
    Public Sub Translate2(ms As Microsoft.Xna.Framework.Input.MouseState, ByRef cmr As Local, a As Integer)
    End Sub
    Public Sub YawAndPitch3(ms As Microsoft.Xna.Framework.Input.MouseState)
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, ms.Y - Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        Dim yaw As Double = v.x(0) / Width * Math.PI * YawRate
        If Math.PI < yaw Then
            yaw = Math.PI
        ElseIf yaw < -Math.PI Then
            yaw = -Math.PI
        End If
        Dim pitch As Double = v.x(1) / Height * Math.PI * PitchRate
        If Math.PI < pitch Then
            pitch = Math.PI
        ElseIf pitch < -Math.PI Then
            pitch = -Math.PI
        End If

        Dim x As New Vector(4, True) : x = x.UnitVec(1) '回転直前にx軸単位ベクトル生成
        Dim y As New Vector(4, True) : y = y.UnitVec(2) '回転直前にy軸単位ベクトル生成
        m = m.RotAxis(y, yaw)
        m = m.RotAxis(x, pitch)
    End Sub
    Public Sub RollAndZoom3(ms As Microsoft.Xna.Framework.Input.MouseState)
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, ms.Y - Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        Dim roll As Double = v.x(0) / Width * Math.PI * RollRate
        If Math.PI < roll Then
            roll = Math.PI
        ElseIf roll < -Math.PI Then
            roll = -Math.PI
        End If

        ' Unlike RollAndAccel, the vertical offset becomes a one-off step on each call instead of
        ' being stored in Accel, so the motion stops when the button is released.
        Dim zoom As Double = v.x(1) / Height * ZoomRate

        Dim z As New Vector(4, True) : z = z.ZeroVec : z.x(3) = zoom
        ' The step direction comes from m as it is before the roll below is applied.
        Dim sm As Matrix = m.Clone : sm.x(1).x(0) = 0 : sm.x(2).x(0) = 0 : sm.x(3).x(0) = 0 '平行移動のタームを消す。
        z = sm * z
        Dim x As New Vector(4, True) : x = x.UnitVec(3) '回転直前にz軸単位ベクトル生成
        m = m.RotAxis(x, roll)
        With m
            .x(1).x(0) += z.x(1) '回転の及ぼしていないv→平行移動

            .x(2).x(0) += z.x(2)
            .x(3).x(0) += z.x(3)

        End With
    End Sub
    Public Sub Translate3(ms As Microsoft.Xna.Framework.Input.MouseState)
        ' Same computation as Translate; UpdateFrame3 uses it for the middle button.
        Dim p As Microsoft.Xna.Framework.Point = New Microsoft.Xna.Framework.Point(ms.X - Width / 2, 0 - ms.Y + Height / 2)
        Dim v As New Vector(2) : v.x(0) = p.X : v.x(1) = p.Y
        Dim x As Double = v.x(0) / Width * ZoomRate
        Dim y As Double = v.x(1) / Height * ZoomRate

        Dim z As New Vector(4, True) : z = z.ZeroVec : z.x(1) = x : z.x(2) = y
        Dim sm As Matrix = m.Clone : sm.x(1).x(0) = 0 : sm.x(2).x(0) = 0 : sm.x(3).x(0) = 0 '平行移動のタームを消す。
        z = sm * z
        With m
            .x(1).x(0) += z.x(1) '回転の及ぼしていないv→平行移動

            .x(2).x(0) += z.x(2)
            .x(3).x(0) += z.x(3)

        End With
    End Sub
End Class
