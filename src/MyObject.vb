''' <summary>
''' Four wrappers, one generic and one each for Integer, Double and String, hold a single public
''' data value and give it the IComparable and ICloneable members that MyQueue's type parameter
''' requires. In each of them, Equals, = and &lt;&gt; all go through CompareTo, which clones both
''' sides and reports only whether the values differ. CompareTo returns 0 for equal values and 1
''' otherwise, never a negative number, so it works as an equality test rather than an order.
''' </summary>
Public Class MyObject(Of T As {IComparable, ICloneable})
    Implements IComparable, ICloneable

    Public data As T
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Copies data as it is without calling T's own Clone, so for a reference type T the copy
        ' shares the same object.
        Dim pntr As New MyObject(Of T)
        pntr.data = data
        Return pntr
    End Function
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim flg As Integer = 0
        ' Clone returns Object, which is narrowed here by implicit conversion. obj.Clone is
        ' late-bound, so obj must be a MyObject(Of T) or convert to one.
        Dim thisptr As MyObject(Of T) = Clone()
        Dim objptr As MyObject(Of T) = obj.Clone
        ' Example: data 3 against 3 gives 0; 3 against 5 and 5 against 3 both give 1.
        If thisptr.data.CompareTo(objptr.data) <> 0 Then flg = flg Or 1
        Return flg
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim flg As Integer = CompareTo(obj)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Function
    Public Shared Operator =(lh As MyObject(Of T), rh As MyObject(Of T)) As Boolean
        ' lh must not be Nothing, because CompareTo is called on it.
        Dim flg As Integer = lh.CompareTo(rh)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Operator
    Public Shared Operator <>(lh As MyObject(Of T), rh As MyObject(Of T)) As Boolean
        Return Not (lh = rh)
    End Operator
End Class
Public Class MyInteger
    Implements IComparable, ICloneable

    Public data As Integer
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pntr As New MyInteger
        pntr.data = data
        Return pntr
    End Function
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim flg As Integer = 0
        Dim thisptr As MyInteger = Clone()
        Dim objptr As MyInteger = obj.Clone
        If thisptr.data.CompareTo(objptr.data) <> 0 Then flg = flg Or 1
        Return flg
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim flg As Integer = CompareTo(obj)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Function
    Public Shared Operator =(lh As MyInteger, rh As MyInteger) As Boolean
        Dim flg As Integer = lh.CompareTo(rh)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Operator
    Public Shared Operator <>(lh As MyInteger, rh As MyInteger) As Boolean
        Return Not (lh = rh)
    End Operator
End Class
Public Class MyDouble
    Implements IComparable, ICloneable

    Public data As Double
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pntr As New MyDouble
        pntr.data = data
        Return pntr
    End Function
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim flg As Integer = 0
        Dim thisptr As MyDouble = Clone()
        Dim objptr As MyDouble = obj.Clone
        ' Double.CompareTo treats NaN as equal to NaN, so two MyDouble values holding NaN are
        ' equal here, although NaN = NaN is False for plain Doubles.
        If thisptr.data.CompareTo(objptr.data) <> 0 Then flg = flg Or 1
        Return flg
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim flg As Integer = CompareTo(obj)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Function
    Public Shared Operator =(lh As MyDouble, rh As MyDouble) As Boolean
        Dim flg As Integer = lh.CompareTo(rh)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Operator
    Public Shared Operator <>(lh As MyDouble, rh As MyDouble) As Boolean
        Return Not (lh = rh)
    End Operator
End Class
Public Class MyString
    Implements IComparable, ICloneable

    Public data As String
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pntr As New MyString
        pntr.data = data
        Return pntr
    End Function
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim flg As Integer = 0
        Dim thisptr As MyString = Clone()
        Dim objptr As MyString = obj.Clone
        ' String.CompareTo uses the current culture's rules, not an ordinal comparison. A Nothing
        ' data on this side throws, while a Nothing on the other side gives 1.
        If thisptr.data.CompareTo(objptr.data) <> 0 Then flg = flg Or 1
        Return flg
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim flg As Integer = CompareTo(obj)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Function
    Public Shared Operator =(lh As MyString, rh As MyString) As Boolean
        Dim flg As Integer = lh.CompareTo(rh)
        If 0 = flg Then
            Return True
        Else : Return False
        End If
    End Operator
    Public Shared Operator <>(lh As MyString, rh As MyString) As Boolean
        Return Not (lh = rh)
    End Operator
End Class
