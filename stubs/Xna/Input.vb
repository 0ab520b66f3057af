' Stand-in for the XNA Framework's Microsoft.Xna.Framework.Input namespace (XNA is not to be had
' here): the mouse is read from Windows Forms, and no game pad is ever connected.
Imports System.Windows.Forms

Namespace Microsoft.Xna.Framework.Input

    Public Enum ButtonState
        Released
        Pressed
    End Enum

    Public Structure MouseState
        Public X As Integer
        Public Y As Integer
        Public LeftButton As ButtonState
        Public RightButton As ButtonState
        Public MiddleButton As ButtonState
    End Structure

    Public Class Mouse
        Friend Shared Window As Control

        ''' <summary>The cursor relative to the game window's client area, and the three buttons.</summary>
        Public Shared Function GetState() As MouseState
            Dim p As System.Drawing.Point = Window.PointToClient(Control.MousePosition)
            Dim b As MouseButtons = Control.MouseButtons
            Return New MouseState With {.X = p.X, .Y = p.Y,
                .LeftButton = If((b And MouseButtons.Left) <> 0, ButtonState.Pressed, ButtonState.Released),
                .RightButton = If((b And MouseButtons.Right) <> 0, ButtonState.Pressed, ButtonState.Released),
                .MiddleButton = If((b And MouseButtons.Middle) <> 0, ButtonState.Pressed, ButtonState.Released)}
        End Function
    End Class

    Public Structure GamePadButtons
        Public Back As ButtonState
    End Structure

    Public Structure GamePadState
        Public Buttons As GamePadButtons
    End Structure

    Public Class GamePad
        ''' <summary>No pad is connected: every button reads Released.</summary>
        Public Shared Function GetState(playerIndex As PlayerIndex) As GamePadState
            Return New GamePadState
        End Function
    End Class

End Namespace
