Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' One test a job of shared/JOBS.md, through the real Game1 as Program.Main starts it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' The astronomical unit in metres, used to turn the simulated positions, which are in metres,
    ''' into AU.
    ''' </summary>
    Const AU As Double = 149597870700.0

    <Fact>
    Sub StartShowsTodayTheOrbitsAndThePad()
        Using s As New Session
            ' At start the shown date is today.
            Assert.Equal(Date.Today, s.Shown)
            ' At start the camera is expected 100 AU out along z from the origin, with the time
            ' counter at 0.
            Assert.Equal("Pos(AU) = (0.000, 0.000, 100.000)", s.Info(1))
            Assert.Equal("time = 0", s.Info(2))
            Assert.Contains(s.Info, Function(l) l.StartsWith("running time= "))
            Assert.Contains("LButton : YawAndPitch", s.Info)
            Assert.True(s.Ctl(Of RadioButton)("RadioButton1").Checked)
            ' Nine bodies at start, the count that the asteroid test later sees grow by six to 15.
            Assert.Equal(9, s.Count)
            Assert.Equal(Color.Cyan, CType(s.Field("Line"), Line())(8).v(0).vcol)
            ' 360 matches the 360 by 360 capture that the target test takes of the game window.
            Assert.Equal(360, s.Game.Window.ClientBounds.Width)
        End Using
    End Sub

    <Fact>
    Sub StartRebuildsForTheDayPickedAndCancelKeepsIt()
        Using s As New Session
            ' OK on the date dialog rebuilds the bodies for that day and restarts the time at 0.
            ' Cancel at 511 must leave both the date and the bodies alone, and must close every
            ' Form2.
            s.Start(New Date(2000, 1, 1), "ButtonOK")
            s.Frames(2)
            Assert.Equal(New Date(2000, 1, 1), s.Shown)
            Assert.Equal("time = 0", s.Info(2))
            s.Start(New Date(2010, 6, 1), "ButtonCANCEL")
            Assert.Equal(New Date(2000, 1, 1), s.Shown)
            Assert.Empty(Application.OpenForms.OfType(Of Form2)())
        End Using
    End Sub

    <Fact>
    Sub RunAdvancesBySpeedEachFrameAndPauseHolds()
        Using s As New Session
            Dim day As Date = s.Shown
            ' Element 3 of mp is taken as Earth, in the same way that the planet-data test reads
            ' it.
            Dim earth As Vector = CType(s.Field("mp"), MassPoint())(3).x
            s.Ctl(Of TextBox)("TextBoxSpeed").Text = "2"
            s.Click("ButtonRUN")
            s.Frames(2)
            Assert.Equal(day.AddDays(6), s.Shown)
            Assert.NotEqual(earth.x(0), CType(s.Field("mp"), MassPoint())(3).x.x(0))

            s.Click("ButtonPAUSE")
            ' The Info(2) text taken while paused must not change over later frames.
            Dim held As String = s.Info(2)
            s.Frames(2)
            Assert.Equal(held, s.Info(2))
            ' Text that is not a number leaves the pause as it is.
            s.Ctl(Of TextBox)("TextBoxSpeed").Text = ""
            s.Click("ButtonRUN")
            Assert.Equal(held, s.Info(2))
            s.Ctl(Of TextBox)("TextBoxSpeed").Text = "2"
            s.Click("ButtonRUN")
            Assert.NotEqual(held, s.Info(2))
        End Using
    End Sub

    <Fact>
    Sub CalcModeRebuildsFromTheDateShown()
        Using s As New Session
            s.Click("ButtonRUN")
            s.Click("ButtonPAUSE")
            Dim day As Date = s.Shown
            ' RadioButton2 leaves Kepler mode for the RngKt integrator. The rebuild must start
            ' from the date already shown, not from today.
            s.Ctl(Of RadioButton)("RadioButton2").Checked = True
            s.Frames(1)
            Assert.False(CBool(s.Field("bKepler")))
            Assert.Equal(day, s.Shown)

            Dim rk As RngKt = CType(s.Field("rk"), RngKt)
            ' Element 1 of the integrator's bodies is read as Mercury, and the MercuryTh and
            ' MercuryLaps lines check that.
            Dim mercury As Double = rk.mp(1).x.x(0)
            s.Click("ButtonRUN")
            s.Frames(3)
            Assert.NotEqual(mercury, rk.mp(1).x.x(0))
            Assert.Contains(s.Info, Function(l) l.StartsWith("MercuryTh = "))
            Assert.Contains(s.Info, Function(l) l.StartsWith("MercuryLaps = "))

            s.Ctl(Of RadioButton)("RadioButton1").Checked = True
            s.Frames(1)
            Assert.True(CBool(s.Field("bKepler")))
            Assert.DoesNotContain(s.Info, Function(l) l.StartsWith("MercuryTh"))
        End Using
    End Sub

    <Fact>
    Sub AsteroidAddsSixBodiesAndResetsTheTarget()
        Using s As New Session
            ' The target is set away from 0 first, so the reset to 0 that follows the asteroid
            ' switch can be seen.
            s.Ctl(Of ListBox)("ListBox1").SelectedIndex = 4
            s.Ctl(Of CheckBox)("CheckBox1").Checked = True
            s.Frames(1)
            Assert.Equal(15, s.Count)
            Assert.Equal(0, s.Ctl(Of ListBox)("ListBox1").SelectedIndex)
            Assert.Equal(Color.LightGreen, CType(s.Field("Line"), Line())(10).v(0).vcol)
            s.Ctl(Of CheckBox)("CheckBox1").Checked = False
            s.Frames(1)
            Assert.Equal(9, s.Count)
        End Using
    End Sub

    <Fact>
    Sub TargetTurnsTheCameraStopsOnArrivalAndFallsBackBeyondTheBodies()
        Using s As New Session
            Dim list As ListBox = s.Ctl(Of ListBox)("ListBox1")
            ' There are only nine bodies, so index 12 has no body behind it and the selection must
            ' fall back to 0.
            list.SelectedIndex = 12
            s.Frames(1)
            Assert.Equal(0, list.SelectedIndex)

            Dim mc As MouseCamera = CType(s.Field("MC"), MouseCamera)
            Dim before As Double = mc.m.x(1).x(1)
            list.SelectedIndex = 6
            s.Frames(1)
            ' Choosing a real target must turn the camera, which shows up as a change in this
            ' component of mc.m.
            Assert.NotEqual(before, mc.m.x(1).x(1))

            ' Put the camera 0.01 AU sunward of Jupiter, flying: the next frame arrives.
            Dim jupiter As Vector = CType(s.Field("mp"), MassPoint())(5).x
            ' Scaling Jupiter's position by k keeps its direction and shortens its distance by
            ' 0.01 AU. At 5.2 AU, for example, k = 1 - 0.01/5.2 ≈ 0.99808.
            Dim k As Double = 1.0 - 0.01 * AU / jupiter.Abs
            For i As Integer = 0 To 2
                ' The camera position is written into column 0 of rows 1 to 3 of mc.m.
                mc.m.x(i + 1).x(0) = jupiter.x(i) * k
            Next
            ' A nonzero Accel makes the camera count as flying. Arrival must then zero Accel and
            ' reset the target to 0.
            mc.Accel = 0.001
            s.Frames(1)
            Assert.Equal(0, list.SelectedIndex)
            Assert.Equal(0.0, mc.Accel)

            ' Jupiter is seen at the centre of the game window, over the placeholders drawn there.
            Dim game As Form = Application.OpenForms.Cast(Of Form)().First(Function(f) Not TypeOf f Is Form1)
            Using shot As New Drawing.Bitmap(360, 360)
                game.DrawToBitmap(shot, New Drawing.Rectangle(0, 0, 360, 360))
                Dim p As Drawing.Color = shot.GetPixel(180, 180)
                Assert.True(p.G > 100 AndAlso p.B < p.G, p.ToString())
                ' Its disc is filled with its fill colour (160, 192, 0) lit, not its outline's (128, 160,
                ' 0): red to green stays 0.83, not 0.80.
                p = shot.GetPixel(172, 172)
                ' Of the two ratios, 160/192 is about 0.833 and 128/160 is 0.800, and the
                ' threshold of 0.815 lies between them.
                Assert.True(p.G > 100 AndAlso p.B < 50 AndAlso p.R / p.G > 0.815, p.ToString())
            End Using
        End Using
    End Sub

    <Fact>
    Sub MouseDragMovesTheCamera()
        Using s As New Session
            Dim r As Rectangle = s.Game.Window.ClientBounds
            Dim start As String = s.Info(1)
            ' The coordinates are screen coordinates, the client origin plus (300, 100). In
            ' xdotool, button 2 is the middle button. This test needs an X display with xdotool
            ' installed.
            Xdotool($"mousemove {r.X + 300} {r.Y + 100} mousedown 2")
            s.Frames(3)
            ' bd must stay true while the button is held and turn false after mouseup.
            Assert.True(CType(s.Field("MC"), MouseCamera).bd)
            Xdotool("mouseup 2")
            s.Frames(1)
            Assert.False(CType(s.Field("MC"), MouseCamera).bd)
            Assert.NotEqual(start, s.Info(1))
        End Using
    End Sub

    <Fact>
    Sub ResetTurnAndStopChangeTheCamera()
        Using s As New Session
            Dim mc As MouseCamera = CType(s.Field("MC"), MouseCamera)
            Dim facing As Double = mc.m.x(1).x(1)
            s.Click("Button2")
            ' Button2 turns the camera around, which flips the sign of this component.
            Assert.Equal(-facing, mc.m.x(1).x(1))

            mc.Accel = 3.0
            s.Click("Button3")
            Assert.Equal(0.0, mc.Accel)

            mc.Accel = 3.0
            s.Frames(2)
            ' Button1 must undo both the earlier turn and the flight. After one more frame the
            ' position text must read 100 AU again.
            s.Click("Button1")
            Assert.Equal(0.0, mc.Accel)
            Assert.Equal(facing, mc.m.x(1).x(1))
            s.Frames(1)
            Assert.Equal("Pos(AU) = (0.000, 0.000, 100.000)", s.Info(1))
        End Using
    End Sub

    <Fact>
    Sub ClosingThePadOrTheGameWindowEndsTheGame()
        Using s As New Session
            ' What Windows Forms hands the Pad for its close button, Alt+F4 or the window manager.
            Dim close As Message = Message.Create(s.Pad.Handle, &H112, New IntPtr(&HF060), IntPtr.Zero)
            ' WndProc is protected, so the test reaches it through reflection.
            GetType(Form1).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(s.Pad, {close})
            ' The close request must not dispose the Pad at once. The game ends instead, and Run
            ' at 667 returning rather than looping shows that.
            Assert.False(s.Pad.IsDisposed)
            s.Frames(1)
            s.Game.Run()
        End Using
        Using s As New Session
            ' Closing the game window raises FormClosed, which sets the exit flag, so Run must
            ' return.
            Application.OpenForms.Cast(Of Form)().First(Function(f) Not TypeOf f Is Form1).Close()
            s.Game.Run()
        End Using
    End Sub

    <Fact>
    Sub PlanetDataPutsEarthWhereItsElementsSay()
        Using s As New Session
            s.Start(New Date(2023, 1, 4), "ButtonOK")
            ' Earth's eccentricity is about 0.0167, which gives distances near 1 - 0.0167 ≈ 0.983
            ' AU in early January and 1 + 0.0167 ≈ 1.017 AU in early July.
            Assert.Equal(0.983, CType(s.Field("mp"), MassPoint())(3).x.Abs / AU, 3)
            s.Start(New Date(2023, 7, 6), "ButtonOK")
            Assert.Equal(1.017, CType(s.Field("mp"), MassPoint())(3).x.Abs / AU, 3)

            ' An edited file is read at the next rebuild: a circular Earth orbit, after a blank line.
            Dim path As String = IO.Path.Combine("Content", "PlanetData.txt")
            Dim sjis As Text.Encoding = Text.Encoding.GetEncoding("Shift-JIS")
            Dim original As String = IO.File.ReadAllText(path, sjis)
            Try
                ' Setting the eccentricity to zero leaves a distance equal to the semi-major axis,
                ' 1.00000388 AU, which rounds to 1.0000 at four places.
                IO.File.WriteAllText(path, vbCrLf & original.Replace(",1.00000388,0.01670130,", ",1.00000388,0.00000000,"), sjis)
                s.Start(New Date(2023, 1, 4), "ButtonOK")
                Assert.Equal(1.0, CType(s.Field("mp"), MassPoint())(3).x.Abs / AU, 4)
            Finally
                ' The original text is restored even when an assertion fails, so later tests read
                ' the real data.
                IO.File.WriteAllText(path, original, sjis)
            End Try
        End Using
    End Sub

    Private Shared Sub Xdotool(args As String)
        ' The test waits for xdotool to exit, so its mouse events are queued before the frames
        ' that follow.
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub
End Class
