''' <summary>
''' Turns user actions on the form into queued messages instead of handling them in place. Each
''' button click, the radio button and check box changes, the list box selection change and the
''' window's close command add one entry to each of the three public queues. The entries for one
''' event are added in a fixed order, so items at equal positions in MsgCue, SenderCue and
''' EventArgsCue describe one event. A reader must take the three out together to keep the queues
''' aligned.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' MsgCue says what happened, SenderCue holds the control that raised it and EventArgsCue holds
    ''' its event data; every handler below adds one item to all three.
    ''' </summary>
    Public MsgCue As New MyQueue(Of PadMsg)
    Public SenderCue As New MyQueue(Of PadObject)
    Public EventArgsCue As New MyQueue(Of PadEventArgs)

    Const WM_SYSCOMMAND As Integer = &H112
    Const SC_CLOSE As Integer = &HF060

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' The low four bits of wParam are masked off before comparing, so a value such as &HF062
        ' still matches SC_CLOSE. The close is only queued: the message is not passed to the base
        ' procedure, so the window does not close itself here.
        If m.Msg = WM_SYSCOMMAND AndAlso (m.WParam.ToInt64() And &HFFF0) = SC_CLOSE Then
            MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_CLOSE))
            ' A close request has no sender or event data, so empty wrappers hold its place and
            ' keep the three queues in step.
            SenderCue.Enqueue(New PadObject)
            EventArgsCue.Enqueue(New PadEventArgs)
        Else
            ' Every other message, including other system commands, gets the default handling.
            MyBase.WndProc(m)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_BTN1_CLK))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_BTN2_CLK))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_BTN3_CLK))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub ButtonSTART_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSTART.Click
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_BTNSTART_CLK))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub ButtonRUN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRUN.Click
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_BTNRUN_CLK))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub ButtonPAUSE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPAUSE.Click
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_BTNPAUSE_CLK))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    ''' <summary>
    ''' CheckedChanged fires both when the button becomes checked and when it becomes unchecked, so
    ''' both changes are queued.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_RBTN_CHG))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_CBOX_CHG))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        MsgCue.Enqueue(New PadMsg(ENumPadMsg.MSG_LBOX_CHG))
        SenderCue.Enqueue(New PadObject(sender))
        EventArgsCue.Enqueue(New PadEventArgs(e))
    End Sub

End Class
