' Wraps the three parts of a queued form event (the message code, the sending control and the
' event data) in three classes with one shape. Each has a public field, a parameterless
' constructor that leaves the field empty, a constructor that takes the value, Clone, and equality
' built on CompareTo. CompareTo returns 0 when the wrapped values match and 1 otherwise, and
' Equals, = and <> all go through it, so the classes report sameness, not order. Each CompareTo
' casts with DirectCast, so comparing with another type raises InvalidCastException, and comparing
' with Nothing fails when the field is read.
#Region "PadMsg"
Public Class PadMsg
    Implements IComparable
    Implements ICloneable

    Public Msg As ENumPadMsg
    '---------------------------------------------------------------
    '	Clone()
    '
    '	get deep-copy
    '
    '---------------------------------------------------------------
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Msg is an enumeration value, so the copy is fully independent of the original.
        Dim cpy As New PadMsg
        cpy.Msg = Msg

        Return cpy
    End Function
    '---------------------------------------------------------------
    '	CompareTo()
    '
    '   比較
    ' 		同一なら 0,	異なる場合は 1 を返す
    '
    '---------------------------------------------------------------
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim res As Integer = 0
        Dim SrcA As PadMsg = Me
        Dim SrcB As PadMsg = DirectCast(obj, PadMsg)

        ' Only Msg is compared. For example, MSG_BTN1_CLK against MSG_BTN2_CLK gives 1, and since
        ' nothing else is ORed in, 1 is the largest possible result.
        If SrcA.Msg <> SrcB.Msg Then res = res Or 1

        Return res
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Equals passes obj straight to CompareTo, so it follows the same cast rules.
        Dim res As Integer = CompareTo(obj)

        If res = 0 Then
            Return True		' 一致
        End If
        Return False		' 不一致
    End Function
    Public Overloads Shared Operator =(ByVal lh As PadMsg, ByVal rh As PadMsg) As Boolean
        ' CompareTo is called on lh directly, so the left operand must not be Nothing. A Nothing
        ' right operand reaches CompareTo and fails when its field is read.
        Dim res As Integer = lh.CompareTo(rh)

        If res = 0 Then
            Return True		' equal
        End If

        ' unequal
        Return False
    End Operator
    Public Overloads Shared Operator <>(ByVal lh As PadMsg, ByVal rh As PadMsg) As Boolean
        ' Defined as the negation of =, so it has the same requirement on its operands.
        Return Not lh = rh
    End Operator

    Public Sub New()
        ' Clone relies on this constructor too, before it overwrites the field.
        Msg = ENumPadMsg.MSG_NULL
    End Sub
    Public Sub New(ByVal pmsg As ENumPadMsg)
        Msg = pmsg
    End Sub
End Class
#End Region
#Region "PadObject"
Public Class PadObject
    Implements IComparable
    Implements ICloneable

    Public Obj As Object
    '---------------------------------------------------------------
    '	Clone()
    '
    '	get deep-copy
    '
    '---------------------------------------------------------------
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim cpy As New PadObject
        ' When Obj holds a control, the copy refers to that same control; only the wrapper is new.
        cpy.Obj = Obj

        Return cpy
    End Function
    '---------------------------------------------------------------
    '	CompareTo()
    '
    '   比較
    ' 		同一なら 0,	異なる場合は 1 を返す
    '
    '---------------------------------------------------------------
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim res As Integer = 0
        Dim SrcA As PadObject = Me
        Dim SrcB As PadObject = DirectCast(obj, PadObject)

        ' Object.Equals takes Nothing on either side; a control equals only itself.
        If Not Object.Equals(SrcA.Obj, SrcB.Obj) Then res = res Or 1

        Return res
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim res As Integer = CompareTo(obj)

        If res = 0 Then
            Return True		' 一致
        End If
        Return False		' 不一致
    End Function
    Public Overloads Shared Operator =(ByVal lh As PadObject, ByVal rh As PadObject) As Boolean
        Dim res As Integer = lh.CompareTo(rh)

        If res = 0 Then
            Return True		' equal
        End If

        ' unequal
        Return False
    End Operator
    Public Overloads Shared Operator <>(ByVal lh As PadObject, ByVal rh As PadObject) As Boolean
        Return Not lh = rh
    End Operator

    Public Sub New()
        ' This empty form is what the form queues for a close request, which has no sending
        ' control.
        Obj = Nothing
    End Sub
    Public Sub New(ByVal pobj As Object)
        Obj = pobj
    End Sub
End Class
#End Region
#Region "PadEventArgs"
Public Class PadEventArgs
    Implements IComparable
    Implements ICloneable

    Public e As EventArgs
    '---------------------------------------------------------------
    '	Clone()
    '
    '	get deep-copy
    '
    '---------------------------------------------------------------
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim cpy As New PadEventArgs
        ' The copy shares the original's EventArgs instance, so a clone compares equal to its
        ' source.
        cpy.e = e

        Return cpy
    End Function
    '---------------------------------------------------------------
    '	CompareTo()
    '
    '   比較
    ' 		同一なら 0,	異なる場合は 1 を返す
    '
    '---------------------------------------------------------------
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim res As Integer = 0
        Dim SrcA As PadEventArgs = Me
        Dim SrcB As PadEventArgs = DirectCast(obj, PadEventArgs)

        ' The stored EventArgs decides equality through its own Equals. Plain EventArgs compares
        ' references, so two separate instances count as different. A close request holds
        ' Nothing, which equals only Nothing.
        If Not Object.Equals(SrcA.e, SrcB.e) Then res = res Or 1

        Return res
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim res As Integer = CompareTo(obj)

        If res = 0 Then
            Return True		' 一致
        End If
        Return False		' 不一致
    End Function
    Public Overloads Shared Operator =(ByVal lh As PadEventArgs, ByVal rh As PadEventArgs) As Boolean
        Dim res As Integer = lh.CompareTo(rh)

        If res = 0 Then
            Return True		' equal
        End If

        ' unequal
        Return False
    End Operator
    Public Overloads Shared Operator <>(ByVal lh As PadEventArgs, ByVal rh As PadEventArgs) As Boolean
        Return Not lh = rh
    End Operator

    Public Sub New()
        ' Left empty for a close request, and CompareTo treats two empty wrappers as equal.
        e = Nothing
    End Sub
    Public Sub New(ByVal pe As EventArgs)
        e = pe
    End Sub
End Class
#End Region
