''' <summary>
''' A growable array of clones with a Count. Despite the name, Dequeue takes the last item, so it
''' behaves as a stack. Every add stores a clone of its argument and Dequeue returns a clone, and
''' buf is resized with ReDim Preserve on each add or removal.
''' </summary>
Public Class MyQueue(Of T As {IComparable, ICloneable})
    Implements ICloneable
    Public buf() As T 'データの保存領域
    Public Count As Integer = 0 '保存されているオブジェクトの数


    Public Sub XEnqueue(pnt As T) '重複したオブジェクトは追加しない
        Dim chk As Integer
        If Count = 0 Then
            Dim cnt As Integer = Count
            ReDim Preserve buf(cnt)
            buf(cnt) = pnt.Clone
            Count += 1
        Else
            chk = 0
            For x As Integer = 0 To Count - 1
                ' Duplicates are found with T's Equals, which for the types in MyObject.vb
                ' compares data only.
                If pnt.Equals(buf(x)) Then
                    chk = 1
                    Exit For
                End If
            Next
            If chk = 0 Then
                Dim cnt As Integer = Count
                ReDim Preserve buf(cnt)
                buf(cnt) = pnt.Clone
                Count += 1
            End If
        End If
    End Sub
    Public Sub Enqueue(pnt As T)
        Dim cnt As Integer = Count
        ReDim Preserve buf(cnt)
        buf(cnt) = pnt.Clone
        Count += 1
    End Sub
    ''' <summary>
    ''' Count must be at least 1; with Count 1, buf becomes an empty array.
    ''' </summary>
    Public Function Dequeue() As T
        Dim cnt As Integer = Count - 1
        Dequeue = buf(cnt).Clone
        ReDim Preserve buf(cnt - 1)
        Count = cnt
    End Function
    Public Sub Clear()
        ' Leaves one default slot while Count is 0; the next add overwrites it.
        ReDim buf(0)
        Count = 0
    End Sub
    Public Sub Remove(a As Integer)
        ' An index outside 0..Count - 1, such as IndexOf's -1 for an item not held, removes nothing.
        If 0 <= a And a < Count Then
            For i = a To Count - 2
                buf(i) = buf(i + 1).Clone
            Next
            ReDim Preserve buf(Count - 2)
            Count -= 1
        End If
    End Sub
    Public Sub Remove(a As T)
        Remove(IndexOf(a))
    End Sub
    ''' <summary>
    ''' b must be between 0 and Count; b = Count appends.
    ''' </summary>
    Public Sub Insert(a As T, b As Integer)
        Dim cnt As Integer = Count
        ReDim Preserve buf(cnt)
        For i = cnt - 1 To b Step -1
            buf(i + 1) = buf(i).Clone
        Next
        buf(b) = a.Clone
        Count += 1
    End Sub
    Public Function IndexOf(a As T)
        Dim x As T
        Dim i As Integer
        IndexOf = -1
        Dim flg As Integer = 0
        If 0 < Count Then
            For i = 0 To Count - 1
                x = buf(i).Clone
                If a.Equals(x) Then
                    flg = 1 : Exit For
                End If
            Next
            If flg <> 0 Then IndexOf = i
        End If
    End Function
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pntr As New MyQueue(Of T)
        ' Array.Clone is shallow, so the copy's buf holds the same item objects. With Count 0, the
        ' copy's buf stays Nothing.
        If 0 < Count Then pntr.buf = buf.Clone
        pntr.Count = Count
        Return pntr
    End Function
End Class
