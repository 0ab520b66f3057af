Partial Public Class Label

    ''' <summary>
    ''' An empty label: its text is an empty Paragraph, which Render3D.DrawLabel skips.
    ''' </summary>
    Public Sub New()
        str = New Paragraph
    End Sub
End Class
