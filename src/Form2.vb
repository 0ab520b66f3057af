''' <summary>
''' A date dialog: it opens with the picker set to today, OK closes it with DialogResult OK and
''' Cancel closes it with No, and GetValue then returns the picked date.
''' </summary>
Public Class Form2

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonCANCEL_Click(sender As Object, e As EventArgs) Handles ButtonCANCEL.Click
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.DateTimePicker.Value = DateTime.Today
    End Sub

    Public Function GetValue() As System.DateTime
        Return Me.DateTimePicker.Value
    End Function
End Class
