Imports System.Windows.Forms
Imports Xunit

Public Class BuildTests

    <Fact>
    Sub PadClickQueuesOneEntryInEachQueueAndRemovingTheHeadKeepsThemInStep()
        Using pad As New Form1
            pad.Show()
            Dim before As Integer = pad.MsgCue.Count
            Dim button As Button = CType(pad.Controls.Find("Button1", True)(0), Button)
            button.PerformClick()
            Assert.Equal(before + 1, pad.MsgCue.Count)
            Assert.Equal(pad.MsgCue.Count, pad.SenderCue.Count)
            Assert.Equal(pad.MsgCue.Count, pad.EventArgsCue.Count)
            ' The click's entry must be appended at the tail, at index before, in the same slot of
            ' both queues.
            Assert.Equal(ENumPadMsg.MSG_BTN1_CLK, pad.MsgCue.buf(before).Msg)
            Assert.Same(button, pad.SenderCue.buf(before).Obj)

            ' Taking the head off all three queues together keeps them aligned. The last entry
            ' left is the click, since it was queued last.
            While pad.MsgCue.Count > 1
                pad.MsgCue.Remove(0)
                pad.SenderCue.Remove(0)
                pad.EventArgsCue.Remove(0)
            End While
            Assert.Equal(ENumPadMsg.MSG_BTN1_CLK, pad.MsgCue.buf(0).Msg)
            Assert.Same(button, pad.SenderCue.buf(0).Obj)
            Assert.Equal(1, pad.EventArgsCue.Count)
        End Using
    End Sub

    <Fact>
    Sub QueuedEntriesCompareCloseRequestsAndControls()
        Dim args As New MyQueue(Of PadEventArgs)
        args.XEnqueue(New PadEventArgs)
        args.XEnqueue(New PadEventArgs)
        args.XEnqueue(New PadEventArgs(EventArgs.Empty))
        ' Three XEnqueue calls must leave two entries, so one of them has to add nothing.
        Assert.Equal(2, args.Count)
        Using a As New Button, b As New Button
            Assert.True(New PadObject(a) = New PadObject(a))
            Assert.False(New PadObject(a) = New PadObject(b))
        End Using
        ' Removing args that match no queued entry must leave the count unchanged.
        args.Remove(New PadEventArgs(New EventArgs))
        Assert.Equal(2, args.Count)
    End Sub

    <Fact>
    Sub DefaultLabelClones()
        Dim copy As Test.Label = CType(New Test.Label().Clone, Test.Label)
        ' A clone of an empty Label must still hold empty text.
        Assert.Equal("", copy.str.Text)
    End Sub
End Class
