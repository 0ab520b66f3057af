#If WINDOWS OrElse XBOX Then
Module Program
    ''' <summary>
    ''' The main entry point for the application.
    ''' </summary>
    <STAThread()>
    Sub Main(args As String())
        ' Run returns when the game exits, and Using then disposes it.
        Using game As New Game1
            game.Run()
        End Using
    End Sub
End Module
#End If
