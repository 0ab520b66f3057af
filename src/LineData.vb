''' <summary>
''' Pairs exactly two vectors with a colour and a Material, and every constructor and Clone copies
''' these so that no two instances share a vector or material.
''' </summary>
Public Class LineData
    Implements ICloneable
    Public v As Vector()
    Public vcol As Microsoft.Xna.Framework.Color
    Public mtr As Material

    Sub New()
        Dim i As Integer
        v = New Vector(1) {}
        For i = 0 To 1
            v(i) = New Vector(4, True)
        Next
        vcol = Microsoft.Xna.Framework.Color.White
        mtr = New Material()

    End Sub

    Sub New(ByVal pv As Vector(), ByVal pvc As Microsoft.Xna.Framework.Color, ByVal pm As Material)
        Dim i As Integer
        v = New Vector(1) {}
        For i = 0 To 1
            ' Only pv(0) and pv(1) are read; extra entries are ignored and fewer than two throws.
            v(i) = CType(pv(i).Clone(), Vector)
        Next
        vcol = pvc
        mtr = CType(pm.Clone(), Material)

    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone

        ' The default constructor's vectors and material are built here and then replaced below.
        Dim tmp As New LineData
        Dim i As Integer

        For i = 0 To 1
            tmp.v(i) = CType(Me.v(i).Clone, Vector)
        Next

        tmp.vcol = Me.vcol
        tmp.mtr = CType(Me.mtr.Clone(), Material)

        Return tmp
    End Function

End Class
