' Paragraph holds a piece of message text with a MessageFontType, a SpriteFont and a Vector2 Size.
' Comparison and equality look at Text only, so paragraphs that differ only in font or size are
' equal.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

Public Class Paragraph
    Implements IComparable, ICloneable

    Public FontType As MessageFontType = Test.MessageFontType.Normal
    Public Text As String = ""
    Public Font As SpriteFont
    Public Size As Vector2
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pntr As New Paragraph
        pntr.FontType = FontType
        pntr.Text = Text
        ' The copy shares the same SpriteFont; it is not duplicated.
        pntr.Font = Font
        pntr.Size = Size
        Return pntr
    End Function
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim flg As Integer = 0
        Dim thisptr As Paragraph = Me
        ' obj is converted directly to Paragraph without cloning; the result is 0 for equal Text
        ' and 1 otherwise.
        Dim objptr As Paragraph = obj
        If thisptr.Text <> objptr.Text Then flg = flg Or 1
        Return flg
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim flg As Integer = CompareTo(obj)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Function
    Public Shared Operator =(lh As Paragraph, rh As Paragraph) As Boolean
        Dim flg As Integer = lh.CompareTo(rh)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Operator
    Public Shared Operator <>(lh As Paragraph, rh As Paragraph) As Boolean
        Return Not (lh = rh)
    End Operator

    Public Sub New()
    End Sub
    Public Sub New(str As String)
        Text = str
    End Sub
    Public Sub New(ft As MessageFontType, str As String)
        FontType = ft : Text = str
    End Sub
End Class
