' Stand-in for the XNA Framework's Microsoft.Xna.Framework.Graphics namespace (XNA is not to be had
' here). The device is a plain ARGB frame that Present shows in the game's window.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Microsoft.Xna.Framework.Graphics

    Public Structure Viewport
        Public Width As Integer
        Public Height As Integer
    End Structure

    Public Class GraphicsDevice
        Friend ReadOnly Pixels() As Integer
        Private ReadOnly frame As Bitmap
        Private ReadOnly target As System.Windows.Forms.Control
        Public ReadOnly Property Viewport As Viewport

        Friend Sub New(w As Integer, h As Integer, window As System.Windows.Forms.Control)
            ReDim Pixels(w * h - 1)
            frame = New Bitmap(w, h, PixelFormat.Format32bppArgb)
            _Viewport = New Viewport With {.Width = w, .Height = h}
            target = window
            AddHandler target.Paint, Sub(s, e) e.Graphics.DrawImageUnscaled(frame, 0, 0)
        End Sub

        Public Sub Clear(c As Color)
            Dim v As Integer = Argb(c.R, c.G, c.B)
            For i As Integer = 0 To Pixels.Length - 1
                Pixels(i) = v
            Next
        End Sub

        Friend Shared Function Argb(r As Integer, g As Integer, b As Integer) As Integer
            Return &HFF000000 Or (r << 16) Or (g << 8) Or b
        End Function

        ''' <summary>Blends one pixel of colour (r, g, b) with coverage a (0..255) into the frame.</summary>
        Friend Sub Blend(x As Integer, y As Integer, r As Integer, g As Integer, b As Integer, a As Integer)
            If x < 0 OrElse y < 0 OrElse x >= _Viewport.Width OrElse y >= _Viewport.Height OrElse a <= 0 Then Return
            Dim i As Integer = y * _Viewport.Width + x
            If a < 255 Then
                Dim d As Integer = Pixels(i)
                r = (r * a + ((d >> 16) And 255) * (255 - a)) \ 255
                g = (g * a + ((d >> 8) And 255) * (255 - a)) \ 255
                b = (b * a + (d And 255) * (255 - a)) \ 255
            End If
            Pixels(i) = Argb(r, g, b)
        End Sub

        ''' <summary>Copies the frame into the window.</summary>
        Friend Sub Present()
            If target.IsDisposed Then Return
            Dim bits As BitmapData = frame.LockBits(New System.Drawing.Rectangle(0, 0, frame.Width, frame.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(Pixels, 0, bits.Scan0, Pixels.Length)
            frame.UnlockBits(bits)
            Using g As System.Drawing.Graphics = target.CreateGraphics()
                g.DrawImageUnscaled(frame, 0, 0)
            End Using
        End Sub
    End Class

    Public Class Texture2D
        Friend Width, Height As Integer
        Friend Pixels() As Integer

        ''' <summary>Loads an image file (PNG) into straight-alpha ARGB pixels.</summary>
        Public Shared Function FromStream(device As GraphicsDevice, stream As IO.Stream) As Texture2D
            Dim t As New Texture2D
            Using src As New Bitmap(stream), bmp As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                    g.DrawImageUnscaled(src, 0, 0)
                End Using
                t.Width = bmp.Width : t.Height = bmp.Height
                t.Pixels = PixelsOf(bmp)
            End Using
            Return t
        End Function

        ''' <summary>The ARGB pixels of a 32-bit ARGB bitmap, row by row.</summary>
        Friend Shared Function PixelsOf(bmp As Bitmap) As Integer()
            Dim px(bmp.Width * bmp.Height - 1) As Integer
            Dim bits As BitmapData = bmp.LockBits(New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(bits.Scan0, px, 0, px.Length)
            bmp.UnlockBits(bits)
            Return px
        End Function
    End Class

    Public Enum SpriteEffects
        None
    End Enum

    ''' <summary>
    ''' A font described by a .spritefont file, drawn through System.Drawing.
    ''' </summary>
    Public Class SpriteFont
        Friend ReadOnly Name As String
        Friend ReadOnly Size As Single
        Friend ReadOnly Style As FontStyle

        Friend Sub New(name As String, size As Single, style As FontStyle)
            Me.Name = name : Me.Size = size : Me.Style = style
        End Sub

        Friend Function Make(scale As Single) As Font
            Return New Font(Name, Size * scale, Style, GraphicsUnit.Pixel)
        End Function

        Public Function MeasureString(text As String) As Vector2
            Using f As Font = Make(1), bmp As New Bitmap(1, 1), g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                Dim s As SizeF = g.MeasureString(text, f)
                Return New Vector2(s.Width, s.Height)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Draws at once into the device's frame: textures stretched to the target and tinted by the
    ''' colour, text through its font.
    ''' </summary>
    Public Class SpriteBatch
        Private ReadOnly device As GraphicsDevice

        Public Sub New(graphicsDevice As GraphicsDevice)
            device = graphicsDevice
        End Sub

        ''' <summary>
        ''' Begin and End do nothing in this stub, because each Draw and DrawString writes into the
        ''' frame at once. XNA collects sprites between Begin and End and draws them at End.
        ''' </summary>
        Public Sub Begin()
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub Draw(texture As Texture2D, position As Vector2, color As Color)
            Draw(texture, New Rectangle(CInt(Math.Floor(position.X)), CInt(Math.Floor(position.Y)), texture.Width, texture.Height), color)
        End Sub

        ''' <summary>
        ''' Texture alpha is blended here as straight alpha, while XNA's default SpriteBatch blend
        ''' state expects premultiplied colours.
        ''' </summary>
        Public Sub Draw(texture As Texture2D, destinationRectangle As Rectangle, color As Color)
            Dim d As Rectangle = destinationRectangle
            For y As Integer = Math.Max(d.Y, 0) To Math.Min(d.Y + d.Height, device.Viewport.Height) - 1
                Dim ty As Integer = (y - d.Y) * texture.Height \ d.Height
                For x As Integer = Math.Max(d.X, 0) To Math.Min(d.X + d.Width, device.Viewport.Width) - 1
                    Dim p As Integer = texture.Pixels(ty * texture.Width + (x - d.X) * texture.Width \ d.Width)
                    device.Blend(x, y, ((p >> 16) And 255) * color.R \ 255, ((p >> 8) And 255) * color.G \ 255,
                                 (p And 255) * color.B \ 255, ((p >> 24) And 255) * color.A \ 255)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rotation, effects and layerDepth are ignored, and the font is sized by scale.Y alone.
        ''' XNA rotates, flips and scales text by both components.
        ''' </summary>
        Public Sub DrawString(spriteFont As SpriteFont, text As String, position As Vector2, color As Color, rotation As Single,
                              origin As Vector2, scale As Vector2, effects As SpriteEffects, layerDepth As Single)
            Dim s As Vector2 = spriteFont.MeasureString(text)
            Dim w As Integer = CInt(Math.Ceiling(s.X * scale.X)) + 1, h As Integer = CInt(Math.Ceiling(s.Y * scale.Y)) + 1
            Using f As Font = spriteFont.Make(scale.Y), bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                    g.DrawString(text, f, Brushes.White, 0, 0)
                End Using
                Dim px() As Integer = Texture2D.PixelsOf(bmp)
                Dim x0 As Integer = CInt(Math.Floor(position.X - origin.X * scale.X)), y0 As Integer = CInt(Math.Floor(position.Y - origin.Y * scale.Y))
                For y As Integer = 0 To h - 1
                    For x As Integer = 0 To w - 1
                        device.Blend(x0 + x, y0 + y, color.R, color.G, color.B, ((px(y * w + x) >> 24) And 255) * color.A \ 255)
                    Next
                Next
            End Using
        End Sub
    End Class

End Namespace
