Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The program as Program.Main joins it: a Game1 stepped one frame at a time, with its Pad found
''' among the open forms and worked through its controls.
''' </summary>
Friend Class Session
    Implements IDisposable

    Public ReadOnly Game As Game1
    Public ReadOnly Pad As Form1

    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Game = New Game1
        Game.RunOneFrame()
        Pad = Application.OpenForms.OfType(Of Form1)().Last()
    End Sub

    Public Function Ctl(Of T As Control)(name As String) As T
        Return CType(Pad.Controls.Find(name, True)(0), T)
    End Function

    Public Function Field(name As String) As Object
        Return GetType(Game1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Game)
    End Function

    Public Sub Frames(n As Integer)
        For i As Integer = 1 To n
            Game.RunOneFrame()
        Next
    End Sub

    ''' <summary>Clicks a Pad button and runs the frame that handles it.</summary>
    Public Sub Click(name As String)
        Ctl(Of Button)(name).PerformClick()
        Game.RunOneFrame()
    End Sub

    Public ReadOnly Property Info As String()
        Get
            Return Ctl(Of TextBox)("TextBox").Lines
        End Get
    End Property

    Public ReadOnly Property Shown As Date
        Get
            Return Date.Parse(Info(0))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return CType(Field("planet"), Planet()).Length
        End Get
    End Property

    ''' <summary>Clicks Start and answers the "Day" dialog with a date and the named button.</summary>
    Public Sub Start(day As Date, button As String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f As Form2 = Application.OpenForms.OfType(Of Form2)().FirstOrDefault()
                               If f Is Nothing Then Return
                               t.Stop()
                               CType(f.Controls.Find("DateTimePicker", True)(0), DateTimePicker).Value = day
                               CType(f.Controls.Find(button, True)(0), Button).PerformClick()
                           End Sub
        t.Start()
        Click("ButtonSTART")
        t.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pad.Dispose()
        Game.Dispose()
    End Sub
End Class
