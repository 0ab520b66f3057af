' Stand-in for the XNA Framework's Microsoft.Xna.Framework namespace (XNA is not to be had here).
' Game runs its loop in a plain Windows Forms window; only the members the program calls are here.
Imports System.Windows.Forms

Namespace Microsoft.Xna.Framework

    Public Class Game
        Implements IDisposable

        Public ReadOnly Property Content As New Content.ContentManager
        Public Property GraphicsDevice As Graphics.GraphicsDevice
        Public ReadOnly Property Window As New GameWindow
        Friend Manager As GraphicsDeviceManager
        Private initialized As Boolean
        Private exiting As Boolean

        Protected Overridable Sub Initialize()
            LoadContent()
        End Sub
        Protected Overridable Sub LoadContent()
        End Sub
        Protected Overridable Sub UnloadContent()
        End Sub
        Protected Overridable Sub Update(gameTime As GameTime)
        End Sub
        Protected Overridable Sub Draw(gameTime As GameTime)
        End Sub

        ''' <summary>
        ''' Loops until Exit or the window is closed, then unloads the content.
        ''' </summary>
        Public Sub Run()
            Do
                RunOneFrame()
            Loop Until exiting
            UnloadContent()
        End Sub

        ''' <summary>
        ''' One frame: on the first call the window of the preferred back-buffer size opens and
        ''' Initialize runs; then the window messages are pumped, Update and Draw run and the frame
        ''' is shown.
        ''' </summary>
        Public Sub RunOneFrame()
            If Not initialized Then
                initialized = True
                Dim w As Integer = If(Manager Is Nothing, 800, Manager.PreferredBackBufferWidth)
                Dim h As Integer = If(Manager Is Nothing, 480, Manager.PreferredBackBufferHeight)
                Window.Form = New Form With {.Text = Me.GetType().Assembly.GetName().Name, .ClientSize = New System.Drawing.Size(w, h),
                    .FormBorderStyle = FormBorderStyle.FixedSingle, .MaximizeBox = False, .StartPosition = FormStartPosition.Manual,
                    .Location = New System.Drawing.Point(0, 30)}
                AddHandler Window.Form.FormClosed, Sub() exiting = True
                Input.Mouse.Window = Window.Form
                GraphicsDevice = New Graphics.GraphicsDevice(w, h, Window.Form)
                Window.Form.Show()
                Initialize()
            End If
            Application.DoEvents()
            If exiting Then Return
            Dim gt As New GameTime
            Update(gt)
            If exiting Then
                Window.Form.Close()
                Return
            End If
            Draw(gt)
            GraphicsDevice.Present()
        End Sub

        Public Sub [Exit]()
            exiting = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Window.Form IsNot Nothing Then Window.Form.Dispose()
        End Sub
    End Class

    Public Class GameWindow
        Friend Form As Form
        ''' <summary>The client area in screen coordinates.</summary>
        Public ReadOnly Property ClientBounds As Rectangle
            Get
                Dim r As System.Drawing.Rectangle = Form.RectangleToScreen(Form.ClientRectangle)
                Return New Rectangle(r.X, r.Y, r.Width, r.Height)
            End Get
        End Property
    End Class

    Public Class GraphicsDeviceManager
        Public Property PreferredBackBufferWidth As Integer = 800
        Public Property PreferredBackBufferHeight As Integer = 480
        Public Sub New(game As Game)
            game.Manager = Me
        End Sub
    End Class

    ''' <summary>
    ''' GameTime carries no times in this stub, and RunOneFrame makes a fresh empty one for each
    ''' frame. XNA's GameTime gives the elapsed and total game time.
    ''' </summary>
    Public Class GameTime
    End Class

    Public Enum PlayerIndex
        One
    End Enum

    Public Structure Color
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte
        Public Property A As Byte
        Public Sub New(r As Integer, g As Integer, b As Integer, a As Integer)
            Me.R = Math.Min(Math.Max(r, 0), 255) : Me.G = Math.Min(Math.Max(g, 0), 255)
            Me.B = Math.Min(Math.Max(b, 0), 255) : Me.A = Math.Min(Math.Max(a, 0), 255)
        End Sub
        Public Shared ReadOnly Property White As New Color(255, 255, 255, 255)
        Public Shared ReadOnly Property Black As New Color(0, 0, 0, 255)
        Public Shared ReadOnly Property Red As New Color(255, 0, 0, 255)
        Public Shared ReadOnly Property Green As New Color(0, 128, 0, 255)
        Public Shared ReadOnly Property Blue As New Color(0, 0, 255, 255)
        Public Shared ReadOnly Property Cyan As New Color(0, 255, 255, 255)
        Public Shared ReadOnly Property LightGreen As New Color(144, 238, 144, 255)
        Public Shared Operator =(lh As Color, rh As Color) As Boolean
            Return lh.R = rh.R AndAlso lh.G = rh.G AndAlso lh.B = rh.B AndAlso lh.A = rh.A
        End Operator
        Public Shared Operator <>(lh As Color, rh As Color) As Boolean
            Return Not lh = rh
        End Operator
    End Structure

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Point
        Public X As Integer
        Public Y As Integer
        Public Sub New(x As Integer, y As Integer)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Rectangle
        Public X As Integer
        Public Y As Integer
        Public Width As Integer
        Public Height As Integer
        Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
        End Sub
        Public ReadOnly Property Right As Integer
            Get
                Return X + Width
            End Get
        End Property
        Public ReadOnly Property Top As Integer
            Get
                Return Y
            End Get
        End Property
    End Structure

End Namespace
