' Runs an XNA window that shows body 0 (labelled Sun) and either 8 or 14 further bodies in 3D. A
' separate Form1 pad drives it: its events arrive through three parallel queues, and Update drains
' and dispatches them. Each scene is built by InitRelative or InitKepler: PlanetInit reads
' Content\PlanetData.txt into planet and mp, then spheres, orbit polylines, an axis marker, a
' light and a Render3D are assembled, and the camera is aimed at body 0. Every Draw then calls
' UpdateFrameRelative, which steps rk and recentres on body 0, or UpdateFrameKepler, which
' recomputes every body from its orbital elements at the advanced date. Both copy positions into
' the sphere transforms, apply the mouse camera and the list-box target, render, and refresh the
' pad text and zoom rate. The state they share is dat, time, dt, speed, bfst and bStart.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input

''' <summary>
''' This is the main type for your game
''' </summary>
Public Class Game1
    Inherits Microsoft.Xna.Framework.Game

    Private WithEvents graphics As GraphicsDeviceManager
    Private WithEvents spriteBatch As SpriteBatch

    ''' <summary>
    ''' Loaded in LoadContent and handed out by InitParagraph to every label, so a scene can only be
    ''' built after LoadContent has run.
    ''' </summary>
    Dim font As SpriteFont
    Dim titleFont As SpriteFont
    Dim gradientFont As SpriteFont
    Dim outlineFont As SpriteFont

    ''' <summary>
    ''' The control window. Update moves it beside the game window every frame, and its MsgCue,
    ''' SenderCue and EventArgsCue queues carry its button, radio, check box, list box and close
    ''' events to Update.
    ''' </summary>
    Dim Pad As Form1
    ''' <summary>
    ''' All four are read from PNG files in LoadContent. white is the texture passed to Render and
    ''' DrawLine for drawing, back is the 360 × 360 backdrop, and center and pointer are overlay
    ''' sprites.
    ''' </summary>
    Dim back As Texture2D
    Dim white As Texture2D
    Dim pointer As Texture2D
    Dim center As Texture2D
    ''' <summary>
    ''' Mouse position in window pixels, sampled each Update and used both for the camera input test
    ''' and for drawing the pointer sprite.
    ''' </summary>
    Dim pos As Vector2

    ''' <summary>
    ''' True from the first line of InitRelative or InitKepler until their last line; Update removes
    ''' pad messages seen while it is true without handling them.
    ''' </summary>
    Dim bStart As Boolean

    ''' <summary>
    ''' Each scene build sizes both arrays to pn, which is 9 without asteroids and 15 with them.
    ''' PlanetInit fills them in data-file row order, and index 0 is the body labelled Sun.
    ''' </summary>
    Dim planet() As Planet
    Dim mp() As MassPoint
    ''' <summary>
    ''' Date the simulated clock counts from; the shown date is dat plus time. A rebuild without the
    ''' dialog first adds time to dat, so the new scene continues from the date that was on screen.
    ''' </summary>
    Dim dat As DateTime
    ''' <summary>
    ''' time is simulated seconds since dat. It is set to −1 during a build and to 0 on the first
    ''' frame. dt is the integration step in seconds, and a dt of 0 is treated as paused by both
    ''' frame updates.
    ''' </summary>
    Dim time, dt As Double
    ''' <summary>
    ''' Tracking state for body 1 (labelled Mercury) in UpdateFrameRelative, shown by SetInfo.
    ''' hialt2 is the distance to body 0 at the previous step and ntime counts detected passes.
    ''' theta, theta2 and theta3 hold angles taken from Theta, and verror is the day count at the
    ''' third pass.
    ''' </summary>
    Dim theta, theta2, theta3, verror, ntime, hialt, hialt2 As Double
    ''' <summary>
    ''' rgt is cleared when the distance to body 0 starts growing and set when it starts shrinking.
    ''' rgt2 and rgt4 gate the pass counter, so a new pass can only be counted after they are
    ''' re-armed on a shrinking step.
    ''' </summary>
    Dim rgt, rgt2, rgt3, rgt4 As Boolean
    Dim hialttmp, thetatmp As Double
    Dim col As Integer
    Dim runt As String
    ''' <summary>
    ''' Pace kept while paused. ButtonPAUSE stores dt here before zeroing it, and both frame updates
    ''' derive the per-frame span from it as 86400 × speed / 3600 seconds.
    ''' </summary>
    Dim speed As Double
    ''' <summary>
    ''' The running time shown in the pad is stopw.Elapsed plus ts. Start is called on every build,
    ''' and Start on a running Stopwatch keeps it going, so the time accumulates across rebuilds.
    ''' </summary>
    Dim stopw As Stopwatch
    Dim ts As TimeSpan

    ''' <summary>
    ''' Set by each build. PlanetInit reads the data file only while it is true. The first frame
    ''' afterwards clears it, zeroes time and sets dt to 0, so every new scene starts paused until
    ''' RUN.
    ''' </summary>
    Dim bfst As Boolean
    Dim bld As Boolean
    Dim mercury0 As Vector
    Dim dms As Integer
    ''' <summary>
    ''' Replaced by every build. Its sphere queue holds the pn bodies followed by the axis sphere,
    ''' and its line queue holds the axis marker followed by the orbits of bodies 1 to pn − 1.
    ''' </summary>
    Dim r3d As Render3D
    Dim Sphr() As Sphere
    Dim Line() As Line
    Dim Camera As Local
    Dim MC As MouseCamera
    ''' <summary>
    ''' One astronomical unit in metres. Positions are divided by it for display, and the distance
    ''' constants below are multiples of it.
    ''' </summary>
    Const AU As Double = 149597870700.0
    ''' <summary>
    ''' 100 × AU. A reset or a new scene places the camera this far along coordinate 3 before aiming
    ''' it at body 0.
    ''' </summary>
    Const DZ As Double = 14959787070000.0
    ''' <summary>
    ''' AU / 1,000,000. It is passed as the range, with CB as the base, to every Sphere, Line
    ''' and Render3D.
    ''' </summary>
    Const CR As Double = 149597.8707
    Const CB As Double = 8.0#
    Const YR As Double = 0.05
    Const PR As Double = 0.05
    Const RR As Double = 0.05
    ''' <summary>
    ''' 2.5 × AU. It is passed with YR, PR and RR to the MouseCamera constructor, and SetRate scales
    ''' it by the nearest-body distance to set MC.ZoomRate.
    ''' </summary>
    Const ZR As Double = 373994676750.0
    Dim bKepler As Boolean
    ''' <summary>
    ''' 0.2 × AU. SetRate scales it by a body's radius over body 0's radius to get that body's
    ''' arrival distance.
    ''' </summary>
    Const Arrive As Double = 29919574140.0
    Dim el As Euler
    Dim rk As RngKt
    ''' <summary>
    ''' Body counts with and without asteroids, including body 0; list indices above the active
    ''' count are rejected.
    ''' </summary>
    Const PlanetsNum = 15
    Const PlanetsANum = 9
    ''' <summary>
    ''' Mirrors Pad.CheckBox1 and decides which of the two counts is used as pn everywhere in this
    ''' class.
    ''' </summary>
    Dim asteroid As Boolean
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        graphics = New GraphicsDeviceManager(Me)
        ' Render, the backdrop, the mouse area and the crosshair all assume a 360 × 360 view.
        graphics.PreferredBackBufferWidth = 360
        graphics.PreferredBackBufferHeight = 360
        Content.RootDirectory = "Content"
    End Sub

    ''' <summary>
    ''' Initialize: opens the Pad, makes the camera, the integrators and the stopwatch, loads the
    ''' content, and builds the first scene for today in the mode the Pad's radio shows.
    ''' </summary>
    Protected Overrides Sub Initialize()

        ' The pad must exist before the first scene is built, because the build reads its radio
        ' button, list box and text box.
        Pad = New Form1
        Pad.Show()
        Dim m As New Matrix(4)
        ' The MouseCamera is created once, starting from the identity, and survives every rebuild;
        ' builds only replace MC.m and zero Accel.
        MC = New MouseCamera(m.UnitMat, 360, 360, YR, PR, RR, ZR)
        rk = New RngKt
        el = New Euler
        stopw = New Stopwatch
        ' MyBase.Initialize calls LoadContent, so the fonts that InitParagraph needs are loaded
        ' before the scene build below.
        MyBase.Initialize()

        ' The designer queued one MSG_RBTN_CHG when it checked RadioButton1; the scene is built
        ' here instead, so that message is dropped.
        Pad.MsgCue.Clear()
        Pad.SenderCue.Clear()
        Pad.EventArgsCue.Clear()
        bKepler = Pad.RadioButton1.Checked
        ' time is still 0 here, so the no-dialog path of the build leaves dat at today's midnight.
        dat = DateTime.Today
        If Not bKepler Then
            InitRelative(False)
        Else
            InitKepler(False)
        End If

    End Sub

    ''' <summary>
    ''' Content Load
    ''' </summary>
    Protected Overrides Sub LoadContent()

        spriteBatch = New SpriteBatch(GraphicsDevice)

        ' Textures are read straight from files under Content rather than through the content
        ' manager; a missing file throws FileNotFoundException here.
        Using stream As System.IO.Stream = System.IO.File.OpenRead("Content\Center.png")
            center = Texture2D.FromStream(GraphicsDevice, stream)
        End Using

        Using stream As System.IO.Stream = System.IO.File.OpenRead("Content\Cursor.png")
            pointer = Texture2D.FromStream(GraphicsDevice, stream)
        End Using

        Using stream As System.IO.Stream = System.IO.File.OpenRead("Content\White.png")
            white = Texture2D.FromStream(GraphicsDevice, stream)
        End Using

        Using stream As System.IO.Stream = System.IO.File.OpenRead("Content\mimiback.png")
            back = Texture2D.FromStream(GraphicsDevice, stream)
        End Using

        ' Fonts, unlike the textures, are loaded through the content manager by asset name.
        font = Content.Load(Of SpriteFont)("Font")
        titleFont = Content.Load(Of SpriteFont)("TitleFont")
        gradientFont = Content.Load(Of SpriteFont)("GradientFont")
        outlineFont = Content.Load(Of SpriteFont)("OutlineFont")

    End Sub

    ''' <summary>
    ''' Content Unload
    ''' </summary>
    Protected Overrides Sub UnloadContent()
    End Sub

    ''' <summary>
    ''' Update
    ''' </summary>
    ''' <param name="gameTime"></param>
    Protected Overrides Sub Update(gameTime As GameTime)

        ' Exit
        Dim gamePadState As GamePadState = GamePad.GetState(PlayerIndex.One)
        ' Only the Back button of player one's game pad ends the game here; the keyboard is not
        ' checked.
        If gamePadState.Buttons.Back = ButtonState.Pressed Then
            Me.Exit()
        End If

        pos.X = Mouse.GetState.X
        pos.Y = Mouse.GetState.Y
        ' Camera input is passed on only while the pointer is strictly inside the 360 × 360 view;
        ' outside it none of the three calls is made.
        If 0 < pos.X And pos.X < 360 And 0 < pos.Y And pos.Y < 360 Then
            'MouseCamera
            MC.MouseDown(Mouse.GetState)
            MC.MouseMove(Mouse.GetState)
            MC.MouseUp(Mouse.GetState)
        End If

        ' Keeps the pad 20 px right of the game window and 30 px above its top edge, so it follows
        ' when the window is moved.
        Pad.Location = New System.Drawing.Point(Window.ClientBounds.Right + 20, Window.ClientBounds.Top - 30)

        ' Drains every queued pad message this frame, oldest first, so handlers run from Update
        ' rather than from the pad's own event code.
        While Pad.MsgCue.Count <> 0
            ' While a scene is being built, messages are only removed, not handled.
            If Not bStart Then
                Select Case Pad.MsgCue.buf(0).Msg
                    Case ENumPadMsg.MSG_NULL
                    Case ENumPadMsg.MSG_BTN1_CLK
                        ButtonRESET_Click(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_BTN2_CLK
                        ButtonTURN_Click(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_BTN3_CLK
                        ButtonSTOP_Click(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_BTNSTART_CLK
                        ButtonSTART_Click(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_BTNRUN_CLK
                        ButtonRUN_Click(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_BTNPAUSE_CLK
                        ButtonPAUSE_Click(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_RBTN_CHG
                        RadioButton1_CheckedChanged(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_CBOX_CHG
                        CheckBox1_CheckedChanged(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_LBOX_CHG
                        ListBox1_SelectedIndexChanged(Pad.SenderCue.buf(0).Obj, Pad.EventArgsCue.buf(0).e)
                    Case ENumPadMsg.MSG_CLOSE
                        Me.Exit()
                End Select
            End If

            ' The three queues are parallel: index 0 of each belongs to the same event, so all
            ' three are popped together even when the message was ignored.
            Pad.MsgCue.Remove(0)
            Pad.SenderCue.Remove(0)
            Pad.EventArgsCue.Remove(0)

        End While

        MyBase.Update(gameTime)

    End Sub

    ''' <summary>
    ''' Draw
    ''' </summary>
    ''' <param name="gameTime"></param>
    Protected Overrides Sub Draw(gameTime As GameTime)

        GraphicsDevice.Clear(Color.Black)

        spriteBatch.Begin()
        ' bKepler selects the mode: false integrates numerically, true places bodies on Kepler
        ' orbits.
        If Not bKepler Then
            UpdateFrameRelative(spriteBatch)
        Else
            UpdateFrameKepler(spriteBatch)
        End If

        ' Drawn after the scene so it stays on top; its position is fixed in pixels and does not
        ' follow the viewport size.
        spriteBatch.Draw(center, New Vector2(166.0F, 166.0F), Color.White)

        ' The pointer sprite is drawn last, at the position sampled in Update.
        spriteBatch.Draw(pointer, pos, Color.White)
        spriteBatch.End()

        MyBase.Draw(gameTime)

    End Sub

    ''' <summary>
    ''' Gives a label paragraph the loaded font that matches its FontType, then measures its text so
    ''' Size is ready for layout. A FontType outside the four cases keeps whatever Font the
    ''' paragraph already had.
    ''' </summary>
    Public Sub InitParagraph(ByVal pg As Paragraph)

        Select Case pg.FontType
            Case MessageFontType.Normal
                pg.Font = font
            Case MessageFontType.Title
                pg.Font = titleFont
            Case MessageFontType.Gradient
                pg.Font = gradientFont
            Case MessageFontType.Outline
                pg.Font = outlineFont
        End Select

        ' The measurement has to come after the font is chosen, because the size depends on the
        ' font.
        pg.Size = pg.Font.MeasureString(pg.Text)

    End Sub

    ''' <summary>
    ''' Rejects a list index beyond the bodies present. With 9 bodies, index 9 is still accepted,
    ''' while 10 or more falls back to index 0, meaning no target.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim Index As Integer
        If asteroid Then
            Index = PlanetsNum
        Else
            Index = PlanetsANum
        End If

        If Index < Pad.ListBox1.SelectedIndex Then
            Pad.ListBox1.ClearSelected()
            Pad.ListBox1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Resets the target first, because an index valid with 15 bodies may not exist with 9. It then
    ''' rebuilds the current mode without the dialog, continuing from the shown date.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Pad.ListBox1.ClearSelected()
        Pad.ListBox1.SelectedIndex = 0

        asteroid = Pad.CheckBox1.Checked
        If Not bKepler Then
            InitRelative(False)
        Else
            InitKepler(False)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the current mode with the date dialog. If the dialog does not return OK, the build
    ''' restarts from the previous dat, not from the shown date.
    ''' </summary>
    Private Sub ButtonSTART_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not bKepler Then
            InitRelative(True)
        Else
            InitKepler(True)
        End If

    End Sub

    ''' <summary>
    ''' Example: entering 2 gives dt = speed = 7200 s. UpdateFrameRelative then takes 24 steps of
    ''' 7200 s per frame, and UpdateFrameKepler advances 86400 × 2 s per frame, so both modes move 2
    ''' days per frame.
    ''' </summary>
    Private Sub ButtonRUN_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' dt is in seconds; the text box gives hours per step. Text that is not a number leaves
        ' the pace and the mode as they were.
        Dim hours As Double
        If Not Double.TryParse(Pad.TextBoxSpeed.Text, hours) Then Exit Sub
        dt = 3600.0 * hours
        speed = dt

        If Not bKepler Then
            Dim pn As Integer
            If asteroid Then
                pn = PlanetsNum
            Else
                pn = PlanetsANum
            End If

            ' rk.Init is given clones of rk's current states, so the run resumes from where the
            ' bodies are now rather than from the scene's start.
            Dim mp(0 To pn - 1) As MassPoint

            For x = 0 To pn - 1
                mp(x) = rk.mp(x).Clone
            Next
            rk.Init(mp, dt)
        End If

    End Sub

    ''' <summary>
    ''' Both frame updates treat dt = 0 as paused. Nothing restores dt from speed, so RUN is what
    ''' resumes.
    ''' </summary>
    Private Sub ButtonPAUSE_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        speed = dt
        dt = 0.0

    End Sub

    ''' <summary>
    ''' Puts the camera back 100 AU out on coordinate 3, aims it at body 0 and stops acceleration.
    ''' The list selection is kept, so a selected target re-aims the camera on the next frame.
    ''' </summary>
    Private Sub ButtonRESET_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim m As New Matrix(4)
        m = m.UnitMat
        m.x(3).x(0) = DZ
        r3d.CameraMat = m.Clone
        MC.m = r3d.LookAtMat(0, True)
        r3d.CameraMat = MC.m.Clone
        MC.Accel = 0.0

    End Sub

    ''' <summary>
    ''' Negates the nine entries of MC.m at rows and columns 1–3. Row 0 and column 0, where this
    ''' class keeps translations, are left as they are.
    ''' </summary>
    Private Sub ButtonTURN_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        For i = 1 To 3
            For j = 1 To 3
                MC.m.x(i).x(j) *= -1.0
            Next
        Next

    End Sub

    ''' <summary>
    ''' Only acceleration is stopped; orientation, position and target are unchanged.
    ''' </summary>
    Private Sub ButtonSTOP_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        MC.Accel = 0.0

    End Sub

    ''' <summary>
    ''' Unless bld is set, switches mode and rebuilds without the dialog, so the new mode starts
    ''' from the shown date with positions recomputed from the file's elements.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not bld Then
            bKepler = Pad.RadioButton1.Checked
            If Not bKepler Then
                InitRelative(False)
            Else
                InitKepler(False)
            End If
        End If

    End Sub

    'バーの設定
    Private Sub SetRate()

        ' Finds the body nearest the viewpoint, releases the list target when the camera comes
        ' within its arrival distance, and sets MC.ZoomRate in proportion to the nearest distance.
        ' Only the pn bodies are checked, not the axis sphere.
        Dim minlen As Double = Double.MaxValue
        Dim num As Integer
        Dim det As Double

        Dim pn As Integer
        If asteroid Then
            pn = PlanetsNum
        Else
            pn = PlanetsANum
        End If

        For i = 0 To pn - 1
            ' Each body's position in view coordinates is the inverse of Camera.Mat × CameraMat
            ' applied to the body's transform, made homogeneous. Its length is then its distance
            ' from the viewpoint.
            Dim CO As Matrix = r3d.Camera.Mat
            CO *= r3d.CameraMat
            CO = CO.InverseMat(det)
            CO *= r3d.Sphr.buf(i).Local.Mat
            CO = CO.Homogeneous
            Dim pos As Vector = CO.Pos
            Dim newlen As Double = pos.Abs
            If newlen < minlen Then
                minlen = newlen
                num = i
            End If
        Next

        ' List entry 0 means no target and entry k targets body k − 1. Indices above the
        ' body count pn are ignored.
        If Pad.ListBox1.SelectedIndex <= pn Then
            If 0 < Pad.ListBox1.SelectedIndex Then
                Dim z As Integer = Pad.ListBox1.SelectedIndex - 1

                ' The target's arrival distance is Arrive × its radius / body 0's radius. minlen
                ' here is the distance of whichever body is nearest.
                If minlen < Arrive * r3d.Sphr.buf(z).v.r / r3d.Sphr.buf(0).v.r Then
                    MC.Accel = 0.0
                    Pad.ListBox1.SelectedIndex = 0
                End If

            End If
        End If

        ' The nearest body's own arrival distance is used as a floor, so the zoom rate never falls
        ' below it.
        Dim mindef As Double = Arrive * r3d.Sphr.buf(num).v.r / r3d.Sphr.buf(0).v.r

        If minlen < mindef Then
            minlen = mindef
        End If
        ' Upper clamp at 100/3 × AU.
        If 4986595690000.0 < minlen Then
            minlen = 4986595690000.0
        End If
        ' Example: with the nearest body 10 AU away, the rate is 10 / (100/3) × 2.5 AU = 0.75 AU.
        ' At 100/3 AU or beyond, it is ZR itself.
        MC.ZoomRate = minlen / 4986595690000.0 * ZR

    End Sub

    'で,タイトル情報の設定

    Private Sub SetInfoKepler()

        ' Writes the shown date, the viewpoint position in AU, the elapsed simulated years, the
        ' running time and the mouse help into the pad's text box.
        Dim ttime As Double
        Dim CO As Matrix = r3d.Camera.Mat

        CO *= r3d.CameraMat
        CO = CO.Homogeneous
        ' CP is the position part of the homogenised Camera.Mat × CameraMat, with coordinates in
        ' indices 1–3.
        Dim CP As Vector = CO.Pos
        CP = CP.Homogeneous
        ttime = time / 86400.0
        Dim s As String = ""
        ' Days × 86400 × 10^7 gives TimeSpan ticks of 100 ns. For example, time = 86400 s is
        ' 864,000,000,000 ticks, one day. Right after a build, time is −1, which is −1 s.
        Dim TT As New TimeSpan(CType((ttime * 10000000.0 * 60.0 * 60.0 * 24.0), Long))
        runt = stopw.Elapsed.Add(ts).ToString

        s += CType(dat + TT, String) + vbCr & vbLf
        s += String.Format("Pos(AU) = ({0:f3}, {1:f3}, {2:f3})", CP.x(1) / AU, CP.x(2) / AU, CP.x(3) / AU) & vbCr & vbLf
        ' Years are counted as 365.2425 days.
        s += String.Format("time = {0}", time / 86400.0 / 365.2425) & vbCr & vbLf & vbCr & vbLf

        s += vbCr & vbLf & "running time= " & runt & vbCr & vbLf & vbCr & vbLf

        s += "LButton : YawAndPitch" & vbCr & vbLf
        s += "RButton : RollAndAccel" & vbCr & vbLf
        s += "MButton : Translate" & vbCr & vbLf & vbCr & vbLf
        s += "Programed by ZQ7" & vbCr & vbLf
        s += "printf(""Hello World!\n"");" & vbCr & vbLf
        Pad.TextBox.Text = s

    End Sub

    'で,軸の表現と設定

    Private Overloads Sub SetLine(ByRef l As LineData(), ByVal r As Double, ByVal mtr As Material)

        ' Builds three axis segments of length r from the origin along coordinates 1, 2 and 3,
        ' coloured red, green and blue.
        Dim v As New List(Of Vector)
        Dim i, j As Integer

        For i = 0 To 3
            ' Vectors here are 4-element homogeneous; coordinates go into indices 1–3, and index 0
            ' is left as constructed.
            v.Add(New Vector(4, True))
        Next

        v(0).x(1) = 0.0
        v(0).x(2) = 0.0
        v(0).x(3) = 0.0
        v(1).x(1) = r
        v(1).x(2) = 0.0
        v(1).x(3) = 0.0
        v(2).x(1) = 0.0
        v(2).x(2) = r
        v(2).x(3) = 0.0
        v(3).x(1) = 0.0
        v(3).x(2) = 0.0
        v(3).x(3) = r

        Const n As Integer = 2
        ' ReDim on the ByRef parameter replaces the caller's array with a new one of three
        ' entries.
        ReDim l(0 To n)
        For i = 0 To n

            l(i) = New LineData
            For j = 0 To 1
                l(i).v(j) = New Vector(4, True)
            Next
            ' Each segment gets its own clone of the material.
            l(i).mtr = mtr.Clone
        Next

        l(0).v(0) = v(0)
        l(0).v(1) = v(1)
        l(0).vcol = Microsoft.Xna.Framework.Color.Red
        l(1).v(0) = v(0)
        l(1).v(1) = v(2)
        l(1).vcol = Microsoft.Xna.Framework.Color.Green
        l(2).v(0) = v(0)
        l(2).v(1) = v(3)
        l(2).vcol = Microsoft.Xna.Framework.Color.Blue

    End Sub

    ''' <summary>
    ''' Builds body i's orbit as a closed 48-segment polyline. It starts from the current position
    ''' x0, samples kepler at 47 later dates and closes back to the start. Bodies at index minor or
    ''' above are coloured light green, the others cyan, and the result is stored in Line(i) with an
    ''' identity transform.
    ''' </summary>
    Private Overloads Sub SetLine(ByVal i As Integer, ByVal minor As Integer)

        Const s As Integer = 48
        Dim l(0 To s - 1) As LineData

        Dim mtr As New Material(1.0, 1.0)
        Dim p1, p2 As Vector
        p1 = planet(i).x0.Clone

        For j = 1 To s - 1

            ' Sample j lies j/48 of the way through a span of 359.7501734906315 / m_nperday days
            ' after dat.
            Dim t As DateTime = dat.AddDays(359.7501734906315 / planet(i).m_nperday * (j / s))
            ' Assigning TotalDays to a Long rounds to the nearest whole day, ties to even, so
            ' samples fall on whole days since the epoch m_dat0.
            Dim dn As Long = (t - planet(i).m_dat0).TotalDays
            Dim r As New Vector(2)
            planet(i).kepler(dn, r)
            Dim sep As New Vector(3)
            sep.x(0) = r.x(0)
            sep.x(1) = r.x(1)
            sep.x(2) = 0.0
            Dim ecliptic_sep As New Vector(3)
            planet(i).ecliptic(sep.x(0), sep.x(1), ecliptic_sep)

            ' If ecliptic yields NaN in any coordinate, the point is placed at the origin.
            If Double.IsNaN(ecliptic_sep.x(0)) Or Double.IsNaN(ecliptic_sep.x(1)) Or Double.IsNaN(ecliptic_sep.x(2)) Then
                sep.x(0) = 0.0
                sep.x(1) = 0.0
                sep.x(2) = 0.0
            Else
                sep.x(0) = ecliptic_sep.x(0)
                sep.x(1) = ecliptic_sep.x(1)
                sep.x(2) = ecliptic_sep.x(2)
            End If

            Dim p0 As Vector = p1.ToHomo
            p2 = sep.ToHomo
            l(j - 1) = New LineData
            l(j - 1).v(0) = p0.Clone
            l(j - 1).v(1) = p2.Clone
            If minor <= i Then
                l(j - 1).vcol = Microsoft.Xna.Framework.Color.LightGreen
            Else
                l(j - 1).vcol = Microsoft.Xna.Framework.Color.Cyan
            End If
            l(j - 1).mtr = mtr.Clone
            ' The next segment starts where this one ended.
            p1 = sep.Clone
        Next

        p1 = p1.ToHomo
        ' l(0).v(0) is the homogeneous start point, so this last segment closes the loop.
        p2 = l(0).v(0).Clone
        l(s - 1) = New LineData
        l(s - 1).v(0) = p1.Clone
        l(s - 1).v(1) = p2.Clone
        If minor <= i Then
            l(s - 1).vcol = Microsoft.Xna.Framework.Color.LightGreen
        Else
            l(s - 1).vcol = Microsoft.Xna.Framework.Color.Cyan
        End If
        l(s - 1).mtr = mtr.Clone
        Dim m As New Matrix(4)
        Dim lcl As New Local
        m = m.UnitMat
        lcl.lcl.Enqueue(m)
        Line(i) = New Line(lcl, l, CR, CB)

    End Sub

    Private Sub SetAxis()

        Dim det As Double
        Dim mat As New Matrix(4)

        mat = r3d.Camera.Mat
        mat *= r3d.CameraMat
        mat = mat.InverseMat(det)
        mat.x(1).x(0) = 0.0
        mat.x(2).x(0) = 0.0
        mat.x(3).x(0) = 0.0

        r3d.Line.buf(0).Local.lcl.buf(1) = mat.Clone

    End Sub

    ''' <summary>
    ''' While MC.bd is set, draws a blue line from the viewport centre to MC.bm over the scene.
    ''' </summary>
    Private Sub DragLine(ByRef SB As SpriteBatch)

        If MC.bd Then

            Dim org As New System.Windows.Point(GraphicsDevice.Viewport.Width / 2.0, GraphicsDevice.Viewport.Height / 2.0)
            r3d.DrawLine(SB, white, Microsoft.Xna.Framework.Color.Blue, GraphicsDevice.Viewport.Width, GraphicsDevice.Viewport.Height, CType(GraphicsDevice.Viewport.Width / 2.0, Integer), CType(GraphicsDevice.Viewport.Height / 2.0, Integer), org, New System.Windows.Point(MC.bm.X, MC.bm.Y))

        End If

    End Sub

    ''' <summary>
    ''' Builds the Kepler-mode scene. With sw True, Form2 asks for the start date and only an OK
    ''' result changes dat; with sw False, dat is advanced by the simulated time so far. It then
    ''' reloads the data file, creates bodies, orbits, axis marker, light and renderer, and aims the
    ''' camera at body 0.
    ''' </summary>
    Private Sub InitKepler(ByVal sw As Boolean)

        bStart = True

        If sw Then

            Dim f As New Form2()
            f.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            f.Location = New System.Drawing.Point(Window.ClientBounds.Right + 20, Window.ClientBounds.Top)

            Dim dr As System.Windows.Forms.DialogResult = f.ShowDialog()
            If dr = System.Windows.Forms.DialogResult.OK Then

                dat = f.GetValue()

            ElseIf dr = System.Windows.Forms.DialogResult.No Then

                If Not sw Then
                    Exit Sub
                End If

            ElseIf dr = System.Windows.Forms.DialogResult.Cancel Then

                If Not sw Then
                    Exit Sub
                End If

            End If
            f.Dispose()

        Else

            Dim t As Double = time / 86400.0
            Dim ts As New TimeSpan(CType((t * 10000000.0 * 60.0 * 60.0 * 24.0), Long))
            dat += ts

        End If

        bfst = True
        Dim pn As Integer
        If asteroid Then
            pn = PlanetsNum
        Else
            pn = PlanetsANum
        End If
        ReDim mp(0 To pn - 1)
        theta = 0.0
        ReDim planet(0 To pn - 1)
        ' Fills planet and mp from the first pn data rows at date dat; bfst is true here, so the
        ' file is read.
        PlanetInit(pn - 1, dat)
        ' dt and speed start at one hour, but the first frame sets dt to 0, so the scene waits for
        ' RUN.
        dt = 3600.0
        speed = dt
        time = -1.0

        Dim m As New Matrix(4)
        Dim lcl As New Local
        Dim sc As New Local
        m = m.UnitMat
        sc.lcl.Enqueue(m)
        Dim obj As New MyQueue(Of Sphere)
        ' One extra slot, Sphr(pn), holds the sphere drawn at the axis marker.
        ReDim Sphr(0 To pn)

        For i = 0 To pn - 1
            Dim mtr As New Material(0.25, 0.8)
            Dim t As New Label
            Dim v As New Vector(4, True)
            v = v.ZeroVec
            Dim vcol As Microsoft.Xna.Framework.Color = Nothing
            Dim tcol As Microsoft.Xna.Framework.Color = Nothing
            ' Colours and labels are chosen by index while bodies come from file rows, so labels
            ' match only if the file lists the bodies in this order.
            Select Case i
                Case 0
                    vcol = New Microsoft.Xna.Framework.Color(192, 160, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(255, 192, 0, 255)
                    t = New Label("太陽(Sun)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    ' Only body 0 gets the three-argument Material with True.
                    mtr = New Material(0.25, 0.8, True)
                    Exit Select
                Case 1
                    vcol = New Microsoft.Xna.Framework.Color(160, 160, 160, 255)
                    tcol = New Microsoft.Xna.Framework.Color(192, 192, 192, 255)
                    t = New Label("水星(Mercury)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 2
                    vcol = New Microsoft.Xna.Framework.Color(0, 128, 160, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 160, 192, 255)
                    t = New Label("金星(Venus)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 3
                    vcol = New Microsoft.Xna.Framework.Color(0, 160, 192, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 192, 255, 255)
                    t = New Label("地球(Earth)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 4
                    vcol = New Microsoft.Xna.Framework.Color(160, 128, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(192, 160, 0, 255)
                    t = New Label("火星(Mars)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 5
                    vcol = New Microsoft.Xna.Framework.Color(128, 160, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(160, 192, 0, 255)
                    t = New Label("木星(Jupiter)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 6
                    vcol = New Microsoft.Xna.Framework.Color(160, 192, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(192, 255, 0, 255)
                    t = New Label("土星(Saturn)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 7
                    vcol = New Microsoft.Xna.Framework.Color(0, 160, 128, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 192, 160, 255)
                    t = New Label("天王星(Uranus)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 8
                    vcol = New Microsoft.Xna.Framework.Color(0, 192, 160, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 255, 192, 255)
                    t = New Label("海王星(Neptune)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 9
                    vcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    tcol = New Microsoft.Xna.Framework.Color(160, 160, 160, 255)
                    t = New Label("冥王星(Pluto)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 10
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("セレス(ceres)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 11
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("パラス(pallas)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 12
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("ジュノー(juno)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 13
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("ヴェスタ(vesta)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
                Case 14
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("キロン(chiron)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)
                    Exit Select
            End Select

            ' v is the zero vector; the body's position goes into the transform below instead, in
            ' column 0, rows 1–3.
            Dim sd As New SphereData(v, mp(i).r, vcol, tcol, mtr)
            ' The same Local instance is cleared and refilled with a single translation before
            ' each Sphere constructor call.
            lcl.lcl.Clear()
            m = m.UnitMat
            m.x(1).x(0) = mp(i).x.x(0)
            m.x(2).x(0) = mp(i).x.x(1)
            m.x(3).x(0) = mp(i).x.x(2)
            lcl.lcl.Enqueue(m)
            Sphr(i) = New Sphere(lcl, sd, CR, CB, t)
            obj.Enqueue(Sphr(i))
        Next

        ' Line(0) is the axis marker and Line(1) to Line(pn − 1) are the orbits; body 0 gets no
        ' orbit.
        Line = New Line(pn - 1) {}
        Dim lin As New MyQueue(Of Line)
        Dim lid(0 To 0) As LineData

        Dim mtr1 As New Material(1.0, 1.0)
        Dim t1 As New Label("Unit Vector", New System.Windows.Point(8, -24), Microsoft.Xna.Framework.Color.Cyan)
        InitParagraph(t1.str)

        ' Axis segments are CR / 4 = 37399.467675 long.
        SetLine(lid, 37399.467675, mtr1)
        lcl.lcl.Clear()
        lcl.bcmr = True
        m = m.UnitMat
        ' Fixed offset of the axis marker: −1.25 CR, −1.25 CR, 2 CR in coordinates 1–3. The
        ' identity queued after it is the slot that SetAxis overwrites every frame.
        m.x(1).x(0) = -186997.338375
        m.x(2).x(0) = -186997.338375
        m.x(3).x(0) = 299195.7414
        lcl.lcl.Enqueue(m)
        m = m.UnitMat
        lcl.lcl.Enqueue(m)
        Line(0) = New Line(lcl, lid, CR, CB, t1, True)
        lin.Enqueue(Line(0))
        Dim v1 = New Vector(4, True)
        v1 = v1.ZeroVec
        Dim sd1 As New SphereData(v1, 37399.467675, New Microsoft.Xna.Framework.Color(1, 1, 1, 255), Microsoft.Xna.Framework.Color.Black, mtr1)
        ' The marker sphere is given the same lcl as the axis line and the axis length as its
        ' radius.
        Sphr(pn) = New Sphere(lcl, sd1, CR, CB)
        obj.Enqueue(Sphr(pn))
        Dim n As Integer = 1
        While n <= pn - 1

            ' With minor = 9, orbits of bodies 9 and above are light green.
            SetLine(n, PlanetsANum)
            lin.Enqueue(Line(n))
            n += 1
        End While

        lcl.lcl.Clear()
        m = m.UnitMat
        lcl.lcl.Enqueue(m)
        ' Light parameters: kd = (0, 0, 1e-25), and a direction of (−1, −1, 1) in coordinates 1–3
        ' with 1 at index 0.
        Dim kd() As Double = New Double(0 To 2) {}
        kd(0) = 0.0
        kd(1) = 0.0
        kd(2) = 1.0E-25
        Dim ldir As New Vector(4, True)
        ldir.x(0) = 1.0
        ldir.x(1) = -1.0
        ldir.x(2) = -1.0
        ldir.x(3) = 1.0
        Dim lit As New Light(Microsoft.Xna.Framework.Color.Black, Microsoft.Xna.Framework.Color.White, lcl, kd, Microsoft.Xna.Framework.Color.Black, ldir, True)
        ' The renderer gets the identity scene transform, the axis and orbit lines, and all pn + 1
        ' spheres.
        r3d = New Render3D(sc, lin, obj, CR, CB, lit)
        Dim cc As New Matrix(4)
        cc = cc.UnitMat
        ' Start view: 100 AU out along coordinate 3, then turned towards body 0. The look-at
        ' result becomes both MC.m and CameraMat.
        cc.x(3).x(0) = DZ
        r3d.CameraMat = cc.Clone
        MC.m = r3d.LookAtMat(0, True)
        r3d.CameraMat = MC.m.Clone
        MC.Accel = 0.0
        stopw.Start()
        ' Text and zoom rate are set once here, so the pad is current before the first frame.
        SetInfoKepler()
        SetRate()
        bStart = False

    End Sub

    ''' <summary>
    ''' Per-frame update for the Kepler mode. When not paused, it advances time by the speed-derived
    ''' span and recomputes every body from its elements at dat + time. It then moves the spheres,
    ''' applies camera input and target, renders, and refreshes the text and zoom.
    ''' </summary>
    Private Sub UpdateFrameKepler(ByRef SB As SpriteBatch)

        ' First frame after a build: start the clock at 0 and pause.
        If bfst Then

            bfst = False
            time = 0.0
            dt = 0.0

        End If

        ' The backdrop is drawn first so the rendered scene covers it.
        SB.Draw(back, New Microsoft.Xna.Framework.Rectangle(0, 0, 360, 360), Color.White)

        Dim ttime As Double
        Dim pn As Integer
        If asteroid Then
            pn = PlanetsNum
        Else
            pn = PlanetsANum
        End If
        ttime = time / 86400.0
        ' Each hour of speed advances one day per frame: speed = 3600 gives 86400 s per frame. The
        ' advance uses speed, while dt here only acts as the paused flag.
        Dim dts As Double = 86400.0 * (speed / 3600.0)

        If dt <> 0.0 Then

            time += dts
            ttime = time / 86400.0

            Dim d As TimeSpan = New TimeSpan(CType((ttime * 10000000.0 * 60.0 * 60.0 * 24.0), Long))
            Dim t As DateTime = dat.Add(d)

            ' bfst is false by now, so PlanetInit takes the element branch and rewrites mp.
            PlanetInit(pn - 1, t)

        End If

        Dim m As New Matrix(4)
        For i = 0 To pn - 1
            m = m.UnitMat
            m.x(1).x(0) = mp(i).x.x(0)
            m.x(2).x(0) = mp(i).x.x(1)
            m.x(3).x(0) = mp(i).x.x(2)
            ' Slot 0 of each body's Local holds its translation.
            r3d.Sphr.buf(i).Local.lcl.buf(0) = m.Clone
        Next

        MC.UpdateFrame()
        r3d.CameraMat = MC.m.Clone
        If Pad.ListBox1.SelectedIndex <= pn Then
            If 0 < Pad.ListBox1.SelectedIndex Then
                ' A selected target replaces MC.m every frame with a look at body index − 1,
                ' overriding mouse rotation.
                MC.m = r3d.LookAtMat(Pad.ListBox1.SelectedIndex - 1, True)
            End If
        End If

        ' CameraMat is set again because MC.m may have just been replaced; SetAxis and Render both
        ' read it.
        r3d.CameraMat = MC.m.Clone
        SetAxis()

        ' Renders into the 360 × 360 view centred at 180, 180, using the white texture.
        r3d.Render(SB, white, 360, 360, 180, 180, True)

        DragLine(SB)
        SetInfoKepler()
        SetRate()

    End Sub

    ''' <summary>
    ''' Fills planet and mp for indices 0 to z. With bfst set, it parses the data file; otherwise it
    ''' re-evaluates each existing Planet at date dat. That parameter hides the field of the same
    ''' name.
    ''' </summary>
    Private Sub PlanetInit(ByVal z As Integer, ByVal dat As DateTime)

        If bfst Then
            Dim csvpath As String = "Content\PlanetData.txt"
            ' The data file is read as Shift-JIS text.
            Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift-JIS")
            ' Using closes the file even when a row fails to parse.
            Using sr As New System.IO.StreamReader(csvpath, sjisEnc)

            Dim a As Integer = 0
            While Not sr.EndOfStream

                Dim textLine As String = sr.ReadLine()
                Dim values As String() = textLine.Split(","c)

                Dim i As Integer
                ' Every tab and space is removed from each field, including inside names.
                For i = 0 To values.Length - 1
                    Dim blanks As Char() = New Char(0 To 1) {}
                    blanks(0) = ControlChars.Tab
                    blanks(1) = " "c

                    Dim c As Char
                    For Each c In blanks
                        values(i) = values(i).Replace(c.ToString(), "")
                    Next
                Next

                ' Lines whose first field starts with # are skipped, and so are empty lines.
                Dim fo As Char = If(values(0) = "", "#"c, values(0)(0))
                If fo.ToString() <> "#" Then

                    Dim nam As String = values(0)
                    ' Column layout: 0 name, 1 number, 2–7 epoch year, month, day, hour,
                    ' minute, second, 8–17 semi-major axis, eccentricity, mean anomaly, mean
                    ' motion, perihelion, aphelion, span factor, ascending node, inclination,
                    ' argument of perihelion, 18–20 mass, radius, velocity scale. A row with
                    ' fewer than 21 fields throws, and Parse follows the current culture's
                    ' number format.
                    Dim num As Integer = Integer.Parse(values(1))
                    Dim y As Integer = Integer.Parse(values(2))
                    Dim m As Integer = Integer.Parse(values(3))
                    Dim dd As Integer = Integer.Parse(values(4))
                    Dim h As Integer = Integer.Parse(values(5))
                    Dim n As Integer = Integer.Parse(values(6))
                    Dim s As Integer = Integer.Parse(values(7))

                    Dim Mean_distance As Double = Double.Parse(values(8))
                    Dim Eccentricity As Double = Double.Parse(values(9))
                    Dim Mean_anomaly As Double = Double.Parse(values(10))
                    Dim Mean_motion As Double = Double.Parse(values(11))
                    Dim Perihelion As Double = Double.Parse(values(12))
                    Dim Aphelion As Double = Double.Parse(values(13))
                    Dim Span_factor As Double = Double.Parse(values(14))
                    Dim Ascending_node As Double = Double.Parse(values(15))
                    Dim Inclination As Double = Double.Parse(values(16))

                    Dim Perihelion_argument As Double = Double.Parse(values(17))
                    Dim Mass As Double = Double.Parse(values(18))
                    Dim Radius As Double = Double.Parse(values(19))
                    Dim Velocity_scale As Double = Double.Parse(values(20))

                    Dim dates As New DateTime(y, m, dd, h, n, s)
                    Dim tspan As TimeSpan = dat - dates
                    Dim dn As Double = tspan.TotalDays
                    ' dn is the fractional number of days from the row's epoch to dat; the Planet
                    ' also receives rk.CNST_C.
                    planet(a) = New Planet(num, dn, dates, Mean_distance, Eccentricity, Mean_anomaly, Mean_motion, Perihelion, Aphelion, Span_factor, Ascending_node, Inclination, Perihelion_argument, Mass, Radius, Velocity_scale, rk.CNST_C)

                    ' mp(a) takes the Planet's x0 and v0 at dat, together with the row's mass and
                    ' radius.
                    mp(a) = New MassPoint(planet(a).x0, planet(a).v0, Mass, Radius)

                    ' Reading stops after data row z, so only the first z + 1 data rows are used.
                    ' A shorter file leaves the remaining entries of planet and mp unset.
                    If a = z Then
                        Exit While
                    End If
                    ' a counts data rows only; skipped lines do not advance it.
                    a += 1
                End If
            End While

            End Using

        Else

            ' Element branch: needs planet(0) to planet(z) from an earlier file read.
            For i = 0 To z
                Dim t As TimeSpan = dat - planet(i).m_dat0
                Dim dn As Double = t.TotalDays
                Dim r1 As New Vector(2)
                ' kepler gives the position in the orbit's plane, and ecliptic turns it into three
                ' coordinates; NaN in any coordinate puts the body at the origin.
                planet(i).kepler(dn, r1)

                planet(i).x0 = New Vector(3)
                planet(i).x0.x(0) = r1.x(0)
                planet(i).x0.x(1) = r1.x(1)
                planet(i).x0.x(2) = 0.0
                Dim x1 As New Vector(3)
                planet(i).ecliptic(planet(i).x0.x(0), planet(i).x0.x(1), x1)
                If Double.IsNaN(x1.x(0)) Or Double.IsNaN(x1.x(1)) Or Double.IsNaN(x1.x(2)) Then
                    planet(i).x0.x(0) = 0.0
                    planet(i).x0.x(1) = 0.0
                    planet(i).x0.x(2) = 0.0
                Else
                    planet(i).x0.x(0) = x1.x(0)
                    planet(i).x0.x(1) = x1.x(1)
                    planet(i).x0.x(2) = x1.x(2)
                End If

                planet(i).v0 = New Vector(3)
                ' Velocities are only derived in the numeric mode; in the Kepler mode, v0 stays
                ' the freshly created Vector(3).
                If Not bKepler Then
                    ' Finite difference: dex = 15 / 60 / 24 × m_t days is the same span as 900 ×
                    ' m_t seconds, so dr3 / (900 m_t) is displacement per second. That is then
                    ' divided by CNST_C and multiplied by m_mv. Example: m_t = 2 compares
                    ' positions 30 minutes apart and divides by 1800 s.
                    Dim dex As Double = 15.0 / 60.0 / 24.0 * planet(i).m_t
                    Dim r3 As New Vector(2)
                    planet(i).kepler(dn + dex, r3)
                    Dim dr3 As Vector = r3 - r1
                    planet(i).v0.x(0) = dr3.x(0) / (900.0 * planet(i).m_t) / planet(i).CNST_C * planet(i).m_mv
                    planet(i).v0.x(1) = dr3.x(1) / (900.0 * planet(i).m_t) / planet(i).CNST_C * planet(i).m_mv
                    planet(i).v0.x(2) = 0.0

                    Dim v2 As New Vector(3)
                    ' The velocity goes through the same ecliptic call as the position, with the
                    ' same NaN fallback.
                    planet(i).ecliptic(planet(i).v0.x(0), planet(i).v0.x(1), v2)
                    If Double.IsNaN(v2.x(0)) Or Double.IsNaN(v2.x(1)) Or Double.IsNaN(v2.x(2)) Then
                        planet(i).v0.x(0) = 0.0
                        planet(i).v0.x(1) = 0.0
                        planet(i).v0.x(2) = 0.0
                    Else
                        planet(i).v0.x(0) = v2.x(0)
                        planet(i).v0.x(1) = v2.x(1)
                        planet(i).v0.x(2) = v2.x(2)
                    End If

                End If

                ' A new MassPoint replaces mp(i); any holder of the old object keeps the old
                ' state.
                mp(i) = New MassPoint(planet(i).x0, planet(i).v0, planet(i).m_m, planet(i).m_r)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Numeric-mode info text. It shows the same date, position, years and running time as
    ''' SetInfoKepler, plus body 1's tracked angles, each shown negated, and its lap count.
    ''' </summary>
    Private Sub SetInfo()

        Dim ttime As Double
        Dim mat As Matrix = r3d.Camera.Mat

        mat *= r3d.CameraMat
        mat = mat.Homogeneous
        Dim pos As Vector = mat.Pos
        pos = pos.Homogeneous
        ttime = time / 86400.0
        Dim s As String = ""
        Dim TT As New TimeSpan(CType((ttime * 10000000.0 * 60.0 * 60.0 * 24.0), Long))
        runt = stopw.Elapsed.Add(ts).ToString
        Dim ct As Double = ntime
        ' ct is held at 3 or more, so the lap count ct − 2 is at least 1 and the average never
        ' divides by zero. For example, ntime = 5 shows 3 laps and −theta2 / 3.
        If ntime < 3.0 Then
            ct = 3.0
        End If

        s += CType(dat + TT, String) + vbCr & vbLf
        s += String.Format("Pos(AU) = ({0:f3}, {1:f3}, {2:f3})", pos.x(1) / AU, pos.x(2) / AU, pos.x(3) / AU) + vbCr & vbLf
        s += String.Format("time = {0}", time / 86400.0 / 365.2425) + vbCr & vbLf + vbCr & vbLf

        s += String.Format("MercuryTh = {0}", -theta) + vbCr & vbLf
        s += String.Format("MercuryTh2 = {0}", -theta2) + vbCr & vbLf
        s += String.Format("MercuryThAve = {0}", -theta2 / (ct - 2.0)) + vbCr & vbLf
        s += String.Format("MercuryLaps = {0}", ct - 2.0) + vbCr & vbLf
        s += vbCr & vbLf & "running time= " & runt & vbCr & vbLf & vbCr & vbLf

        s += "LButton : YawAndPitch" & vbCr & vbLf
        s += "RButton : RollAndAccel" & vbCr & vbLf
        s += "MButton : Translate" & vbCr & vbLf & vbCr & vbLf
        s += "Programed by ZQ7" & vbCr & vbLf
        s += "printf(""Hello World!\n"");" & vbCr & vbLf
        Pad.TextBox.Text = s
    End Sub

    ''' <summary>
    ''' Compares body 1's integrated position with its Kepler position at dat + time. When they
    ''' differ by more than m_a × AU / 100, it recomputes every body from its elements at that date,
    ''' restarts rk with mp and restarts el with clones of rk's states. Example: m_a = 1 allows 0.01
    ''' AU of drift.
    ''' </summary>
    Private Sub AdjustPlanet(ByRef pmp As MassPoint())

        Dim ttime As Double = time / 86400.0
        Dim tspan As TimeSpan = New TimeSpan(CType((ttime * 10000000.0 * 60.0 * 60.0 * 24.0), Long))
        Dim cdat As DateTime = dat + tspan
        Dim d As Vector, dd As Double, a As Integer
        Const i As Integer = 1

        ' Days since the epoch are rounded to a whole number by the Long conversion.
        Dim dn As Long = (cdat - planet(i).m_dat0).TotalDays
        Dim r As New Vector(2)
        planet(i).kepler(dn, r)
        Dim sep As New Vector(3)
        sep.x(0) = r.x(0)
        sep.x(1) = r.x(1)

        sep.x(2) = 0.0
        Dim ecliptic_sep As New Vector(3)
        planet(i).ecliptic(sep.x(0), sep.x(1), ecliptic_sep)
        If Double.IsNaN(ecliptic_sep.x(0)) Or Double.IsNaN(ecliptic_sep.x(1)) Or Double.IsNaN(ecliptic_sep.x(2)) Then

            sep.x(0) = 0.0
            sep.x(1) = 0.0
            sep.x(2) = 0.0
        Else
            sep.x(0) = ecliptic_sep.x(0)
            sep.x(1) = ecliptic_sep.x(1)
            sep.x(2) = ecliptic_sep.x(2)
        End If

        d = pmp(i).x - sep
        dd = d.Abs
        Dim pn As Integer
        ' bfst must be false when this runs, so PlanetInit takes the element branch instead of
        ' rereading the file.
        If planet(i).m_a * AU / 100.0 < dd Then
            If asteroid Then
                pn = PlanetsNum
            Else
                pn = PlanetsANum
            End If
            PlanetInit(pn - 1, cdat)

            rk.Init(mp, dt)

            Dim mp1(0 To pn - 1) As MassPoint
            For a = 0 To pn - 1
                mp1(a) = rk.mp(a).Clone
            Next

            el.Init(mp1, dt)

        End If

    End Sub

    ''' <summary>
    ''' Builds the numeric-mode scene the same way as InitKepler: date dialog when sw is True, data
    ''' file reload, bodies, orbits, axis marker, light and camera. It also resets the tracking
    ''' state for body 1 and starts rk and el from the loaded states.
    ''' </summary>
    Private Sub InitRelative(ByVal sw As Boolean)

        bStart = True

        If sw Then

            Dim f As New Form2()
            f.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            f.Location = New System.Drawing.Point(Window.ClientBounds.Right + 20, Window.ClientBounds.Top)

            Dim dr As System.Windows.Forms.DialogResult = f.ShowDialog()
            If dr = System.Windows.Forms.DialogResult.OK Then

                dat = f.GetValue()

            ElseIf dr = System.Windows.Forms.DialogResult.No Then

                If Not sw Then
                    Exit Sub
                End If

            ElseIf dr = System.Windows.Forms.DialogResult.Cancel Then

                If Not sw Then
                    Exit Sub
                End If

            End If
            f.Dispose()

        Else

            Dim t As Double = time / 86400.0
            Dim ts As New TimeSpan(CType((t * 10000000.0 * 60.0 * 60.0 * 24.0), Long))
            dat += ts

        End If

        bfst = True
        Dim pn As Integer
        If asteroid Then
            pn = PlanetsNum
        Else
            pn = PlanetsANum
        End If
        ReDim mp(0 To pn - 1)
        theta = 0.0
        ReDim planet(0 To pn - 1)
        PlanetInit(pn - 1, dat)
        dt = 3600.0
        speed = dt
        time = -1.0
        ' Tracking starts from body 1 relative to body 0, and hialt2 is their current distance,
        ' used as the previous distance on the first step.
        hialt = mp(1).v.x(0)
        rgt = True
        rgt2 = True
        rgt3 = True
        rgt4 = True
        hialt2 = (mp(1).x - mp(0).x).Abs
        mercury0 = mp(1).x.Clone
        ntime = 1.0
        theta = 0.0
        theta2 = 0.0
        theta3 = 0.0
        hialttmp = hialt2
        thetatmp = 0.0

        ' dt is 3600 here, so rk starts with one-hour steps; el then gets clones of rk's states
        ' with a one-day step.
        rk.Init(mp, dt)

        Dim mp1(0 To pn - 1) As MassPoint
        For i As Integer = 0 To pn - 1
            mp1(i) = rk.mp(i).Clone
        Next

        dt = 86400.0
        el.Init(mp1, dt)

        Dim m As New Matrix(4)
        Dim lcl As New Local, sc As New Local
        m = m.UnitMat
        sc.lcl.Enqueue(m)
        Dim obj As New MyQueue(Of Sphere)
        ReDim Sphr(0 To pn)

        Dim j As Integer
        j = 0
        While j < pn
            Dim mtr As New Material(0.25, 0.8)
            Dim t As New Label
            Dim v As New Vector(4, True)
            v = v.ZeroVec
            Dim vcol As Microsoft.Xna.Framework.Color = Nothing
            Dim tcol As Microsoft.Xna.Framework.Color = Nothing
            Select Case j
                Case 0
                    vcol = New Microsoft.Xna.Framework.Color(192, 160, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(255, 192, 0, 255)
                    t = New Label("太陽(Sun)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    mtr = New Material(0.25, 0.8, True)
                    Exit Select
                Case 1
                    vcol = New Microsoft.Xna.Framework.Color(160, 160, 160, 255)
                    tcol = New Microsoft.Xna.Framework.Color(192, 192, 192, 255)
                    t = New Label("水星(Mercury)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 2
                    vcol = New Microsoft.Xna.Framework.Color(0, 128, 160, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 160, 192, 255)
                    t = New Label("金星(Venus)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 3
                    vcol = New Microsoft.Xna.Framework.Color(0, 160, 192, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 192, 255, 255)
                    t = New Label("地球(Earth)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 4
                    vcol = New Microsoft.Xna.Framework.Color(160, 128, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(192, 160, 0, 255)
                    t = New Label("火星(Mars)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 5
                    vcol = New Microsoft.Xna.Framework.Color(128, 160, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(160, 192, 0, 255)
                    t = New Label("木星(Jupiter)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 6
                    vcol = New Microsoft.Xna.Framework.Color(160, 192, 0, 255)
                    tcol = New Microsoft.Xna.Framework.Color(192, 255, 0, 255)
                    t = New Label("土星(Saturn)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 7
                    vcol = New Microsoft.Xna.Framework.Color(0, 160, 128, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 192, 160, 255)
                    t = New Label("天王星(Uranus)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 8
                    vcol = New Microsoft.Xna.Framework.Color(0, 192, 160, 255)
                    tcol = New Microsoft.Xna.Framework.Color(0, 255, 192, 255)
                    t = New Label("海王星(Neptune)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 9
                    vcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    tcol = New Microsoft.Xna.Framework.Color(160, 160, 160, 255)
                    t = New Label("冥王星(Pluto)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 10
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("セレス(ceres)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 11
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("パラス(pallas)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 12
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("ジュノー(juno)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 13
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("ヴェスタ(vesta)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
                Case 14
                    vcol = New Microsoft.Xna.Framework.Color(64, 64, 64, 255)
                    tcol = New Microsoft.Xna.Framework.Color(128, 128, 128, 255)
                    t = New Label("キロン(chiron)", New System.Windows.Point(8.0, 0.0), Microsoft.Xna.Framework.Color.Green)
                    InitParagraph(t.str)

                    Exit Select
            End Select
            Dim sd As New SphereData(v, mp(j).r, vcol, tcol, mtr)
            lcl.lcl.Clear()
            m = m.UnitMat
            m.x(1).x(0) = mp(j).x.x(0)
            m.x(2).x(0) = mp(j).x.x(1)
            m.x(3).x(0) = mp(j).x.x(2)
            lcl.lcl.Enqueue(m)
            Sphr(j) = New Sphere(lcl, sd, CR, CB, t)
            obj.Enqueue(Sphr(j))
            j += 1
        End While

        Line = New Line(pn - 1) {}
        Dim lin As New MyQueue(Of Line)
        Dim lid(0 To 0) As LineData

        Dim mtr1 As New Material(1.0, 1.0)
        Dim t1 As New Label("Unit Vector", New System.Windows.Point(8, -24), Microsoft.Xna.Framework.Color.Cyan)
        InitParagraph(t1.str)

        SetLine(lid, 37399.467675, mtr1)
        lcl.lcl.Clear()
        lcl.bcmr = True
        m = m.UnitMat
        m.x(1).x(0) = -186997.338375
        m.x(2).x(0) = -186997.338375
        m.x(3).x(0) = 299195.7414
        lcl.lcl.Enqueue(m)
        m = m.UnitMat
        lcl.lcl.Enqueue(m)
        Line(0) = New Line(lcl, lid, CR, CB, t1, True)
        lin.Enqueue(Line(0))
        Dim v1 = New Vector(4, True)
        v1 = v1.ZeroVec
        Dim sd1 As New SphereData(v1, 37399.467675, New Microsoft.Xna.Framework.Color(1, 1, 1, 255), Microsoft.Xna.Framework.Color.Black, mtr1)
        Sphr(pn) = New Sphere(lcl, sd1, CR, CB)
        obj.Enqueue(Sphr(pn))
        Dim n As Integer = 1
        While n <= pn - 1

            SetLine(n, PlanetsANum)
            lin.Enqueue(Line(n))
            n += 1
        End While

        lcl.lcl.Clear()
        m = m.UnitMat
        lcl.lcl.Enqueue(m)
        Dim kd() As Double = New Double(0 To 2) {}
        kd(0) = 0.0
        kd(1) = 0.0
        kd(2) = 1.0E-25
        Dim ldir As New Vector(4, True)
        ldir.x(0) = 1.0
        ldir.x(1) = -1.0
        ldir.x(2) = -1.0
        ldir.x(3) = 1.0
        Dim lit As New Light(Microsoft.Xna.Framework.Color.Black, Microsoft.Xna.Framework.Color.White, lcl, kd, Microsoft.Xna.Framework.Color.Black, ldir, True)
        r3d = New Render3D(sc, lin, obj, CR, CB, lit)
        Dim cc As New Matrix(4)
        cc = cc.UnitMat
        cc.x(3).x(0) = DZ
        r3d.CameraMat = cc.Clone
        MC.m = r3d.LookAtMat(0, True)
        r3d.CameraMat = MC.m.Clone
        MC.Accel = 0.0
        stopw.Start()
        ' The Kepler-style text is written once here; SetInfo replaces it from the first frame on.
        SetInfoKepler()
        SetRate()
        bStart = False

    End Sub

    ''' <summary>
    ''' Per-frame update for the numeric mode. It runs rk for as many dt steps as fit into the
    ''' speed-derived span and recentres all bodies on body 0 after each step. It also tracks turns
    ''' in body 1's distance from body 0, then positions the spheres, applies camera and target,
    ''' renders, and refreshes the text and zoom.
    ''' </summary>
    Private Sub UpdateFrameRelative(ByRef SB As SpriteBatch)

        Dim d, b, r As Double

        If bfst Then

            bfst = False
            time = 0.0
            dt = 0.0

        End If

        SB.Draw(back, New Microsoft.Xna.Framework.Rectangle(0, 0, 360, 360), Color.White)

        ' rkmp is taken from rk.mp once and used for the steps, the recentring and the sphere
        ' positions.
        Dim rkmp() As MassPoint = rk.mp
        Dim a As Double = Math.Abs(dt)
        d = time / 86400.0
        b = (rkmp(1).x - rkmp(0).x).Abs

        Dim span As Double = Math.Abs(86400.0 * (speed / 3600.0))
        Dim i As Integer = 1

        ' ra is half of m_rb − m_ra for body 1; the turn tests only accept distances within (m_a ±
        ' ra) × AU.
        Dim ra As Double = (planet(i).m_rb - planet(i).m_ra) / 2.0
        Dim pn As Integer
        If asteroid Then
            pn = PlanetsNum
        Else
            pn = PlanetsANum
        End If
        If dt <> 0.0 Then

            ' The loop runs from dt to span in steps of |dt|. With dt = speed = 3600, that is 24
            ' steps and one simulated day per frame.
            For dts As Double = dt To span Step a

                time += dt
                d = time / 86400.0

                rk.UpdateFrame()

                ' Every body is shifted by body 0's position, then body 0 is set to zero, so
                ' coordinates stay relative to it.
                For z = 1 To pn - 1
                    rkmp(z).x -= rkmp(0).x
                Next

                Dim x0 As New Vector(3, False)

                x0 = x0.ZeroVec
                rkmp(0).x = x0
                Dim sep As Vector = rkmp(i).x - rkmp(0).x
                b = sep.Abs
                Dim Enter As Boolean = False
                Dim ton As Boolean = False

                ' r is the value Theta returns for the negated sep.UnitVec(1) against sep; it is
                ' the angle recorded at turns.
                r = (sep.UnitVec(1) * -1.0).Theta(sep)

                ' The distance is not below the previous step's while rgt is set and is within m_a
                ' + ra: mark a turn with ton and clear rgt. The first such turn after rgt2 was
                ' re-armed also clears rgt2.
                If hialt2 <= b And rgt Then
                    If b <= (planet(i).m_a + ra) * AU Then
                        ton = True
                        rgt = False
                        If rgt2 Then
                            rgt2 = False
                            Enter = True
                        End If
                    End If
                ElseIf b < hialt2 And Not rgt Then
                    ' The distance is shrinking again: rgt is set, and if b exceeds m_a − ra while
                    ' rgt2 is clear, rgt2 and rgt4 are re-armed and hialttmp and thetatmp are
                    ' seeded from b and theta.
                    rgt = True
                    If (planet(i).m_a - ra) * AU < b And Not rgt2 Then
                        rgt2 = True
                        rgt4 = True
                        hialttmp = b
                        thetatmp = theta
                    End If
                End If

                If ton Then

                    ' At a turn, keeps the smallest distance seen and its angle.
                    If b < hialttmp Then

                        hialttmp = b
                        thetatmp = r

                    End If

                End If

                ' A pass is counted when rgt4 is armed, rgt2 is clear and r differs from theta by
                ' more than 0.5; rgt4 is then cleared until the next re-arm.
                If rgt4 And Not rgt2 And ((r < theta - 0.5) Or (theta + 0.5 < r)) Then
                    ntime += 1.0
                    rgt4 = False
                    hialt = hialttmp
                    ' From the third count on, angles are measured from theta3, the angle held at
                    ' count 3, and verror keeps the day of that count.
                    If 3.0 <= ntime Then
                        If ntime = 3.0 Then
                            verror = d
                            theta3 = thetatmp
                            theta2 = 0.0
                            thetatmp = 0.0
                        End If

                        ' theta becomes the change since the previous count and theta2 the total
                        ' since theta3: theta = thetatmp − old theta2 − theta3, and theta2 =
                        ' thetatmp − theta3.
                        theta = thetatmp - theta2 - theta3
                        theta2 = thetatmp - theta3
                    End If
                End If
                ' This step's distance becomes the previous distance for the next step.
                hialt2 = b

                If 6 = ntime Then
                    b = (d - verror) / 3.0
                    theta = theta

                End If
            Next
        End If

        Dim m As New Matrix(4)
        Dim k As Integer
        ' Only the pn bodies are moved; the axis sphere Sphr(pn) keeps its own transform.
        For k = 0 To pn - 1
            m = m.UnitMat
            m.x(1).x(0) = rkmp(k).x.x(0)
            m.x(2).x(0) = rkmp(k).x.x(1)
            m.x(3).x(0) = rkmp(k).x.x(2)
            r3d.Sphr.buf(k).Local.lcl.buf(0) = m.Clone
        Next

        MC.UpdateFrame()
        r3d.CameraMat = MC.m.Clone
        ' Same target and camera order as in UpdateFrameKepler: a selected target overrides MC.m,
        ' then CameraMat is refreshed before SetAxis and Render.
        If Pad.ListBox1.SelectedIndex <= pn Then
            If 0 < Pad.ListBox1.SelectedIndex Then
                MC.m = r3d.LookAtMat(Pad.ListBox1.SelectedIndex - 1, True)
            End If
        End If

        r3d.CameraMat = MC.m.Clone
        SetAxis()

        r3d.Render(SB, white, 360, 360, 180, 180, True)

        DragLine(SB)
        SetInfo()
        SetRate()

    End Sub

End Class
