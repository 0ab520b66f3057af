Imports System.Math
Imports Microsoft.Xna.Framework

Public Class Light
    Implements ICloneable
    Public acol As Color = Color.White 'Ambient color.
    Public px As Local  'Local position.
    Public pcol As Color = Color.White  'Point light color.
    Public kd(2) As Double  'Attenuation factor.
    Public dx As New Vector(4, True)  'Directional Light.
    Public dcol As Color = Color.White  'Directional color.
    Public enable As Boolean = False  'lighting enable
    Public Mat As New Matrix(4) 'Local coord. mat
    '\\ Clone() \\
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim t As New Light
        t.acol = acol
        ' A light made by New() has no local position, and its copy has none either.
        If px IsNot Nothing Then t.px = px.Clone
        t.pcol = pcol
        ' The array copy keeps the clone's coefficients apart from this light's.
        t.kd = kd.Clone
        t.dx = dx.Clone
        t.dcol = dcol
        t.enable = enable
        t.Mat = Mat.Clone
        Return t
    End Function
    '\\ New \\
    Public Sub New()
        dx = dx.ZeroVec  'make sure zero vector
        dx.x(0) = 1      'default directional vector
        Mat = Mat.UnitMat
    End Sub
    Public Sub New(ByVal pac As Color, ByVal ppc As Color, _
                   ByVal ppx As Local, ByVal k() As Double, _
                   ByVal pdc As Color, ByVal pdx As Vector, _
                   ByVal pb As Boolean)
        ' With fewer than three coefficients, every field keeps its default value.
        If k.Length < 3 Then 'insufficient Coeff
        Else
            acol = pac
            pcol = ppc
            px = ppx.Clone
            For i As Integer = 0 To 2 Step 1
                kd(i) = k(i)
            Next
            dcol = pdc
            dx = pdx.Clone
            enable = pb
            ' GetColor reads the light position from Mat.Pos, so the position comes from px's
            ' matrix.
            Mat = px.Mat
        End If
    End Sub
    '\\ GetAttenuation \\
    Public Function GetAttenuation(ByVal a As Integer) As Double
        'return one of attenuation coeff.
        If (a >= 0) And (a < 3) Then
            Return kd(a)
        Else
            ' An index outside 0..2 counts as a zero coefficient.
            Return 0
        End If
    End Function
    '\\ GetColor \\
    Public Function GetColor(ByVal tcol As Color, ByVal n As Vector, _
                             ByVal p As Vector, ByVal mtr As Material, _
                             ByVal m As Matrix, ByVal bbb As Boolean) As Color
        'input:
        'tcol = texture color
        'n=normal of a surface
        'p=posotion of object vertex in global world coord.
        '                      (affected by camera)
        'mtr=material
        'm=global coordinate matrix.
        '  =camera matrix.
        'bbb=camera is standing on the inside of the surface.       
        Dim bfr, bag, bdr As Color
        Dim kk As Double
        Dim ddist As Double
        Dim v As Vector
        Dim b As Double
        Dim bcol, pxx As Vector
        Dim k0, k1, k2 As Double

        ' A normal whose first component is zero also skips lighting and returns the texture
        ' colour as is.
        If (enable = False) Or (n.x(0) = 0) Then
            'Does not 'LightEnable'.
            'return original texture color.
            Return tcol
        Else
            'Is 'LightEnable' is true.

            'EnableされていればLight処理。
            pxx = Mat.Pos
            ' The light position is moved by the camera matrix so it is in the same space as p.
            bcol = m * pxx

            '-------------------------------
            ' ピクセル座標の求めかた
            '
            ' 「凹側から見た凹面」の場合、反射面はカメラから遠い位置にある。
            ' この場合にカメラとピクセル座標の位置関係を表現すると以下の通り。
            ' 
            '        mtr.bl==T  mtr.bl==F
            ' bbb==T    ピ→カ     ピ←カ
            ' bbb==F    ピ←カ     カ→ピ
            '
            ' また、「凸側から見た凸面」の場合、反射面はカメラから近い位置にある。
            ' この場合にカメラとピクセル座標の位置関係を表現すると以下の通り。
            ' 
            '        mtr.bl==T  mtr.bl==F
            ' bbb==T    カ→ピ     ピ→カ
            ' bbb==F    カ←ピ     ピ←カ
            '
            ' [カ]はカメラの位置座標、[ピ]はピクセルの位置座標を表す。
            ' [カ→ピ]の場合、v=(ピ - カ) になる。
            ' [カ←ピ]の場合、v=(カ - ピ) になる。
            '
            ' 本プログラムでは「凹側から見た凹面」も「凸側から見た凸面」も同じ
            ' 扱いになる。


            '------------------------------
            If bbb = True Then
                'Camera is standing on the inside of the mirror.
                If mtr.bl = False Then
                    ' Each flag reverses the direction of v, so flipping bbb or mtr.bl alone
                    ' reverses v.
                    v = p - bcol
                Else
                    v = bcol - p
                End If
            Else
                If mtr.bl = True Then
                    v = p - bcol
                Else
                    v = bcol - p
                End If
            End If

            'Spot
            b = ((v.Theta(n)) / (PI / 2))
            ' Dividing by PI/2 maps a right angle to 1. If Theta fails to NaN, or v has zero
            ' length, full intensity is used.
            If Double.IsNaN(b) = True Then b = 1
            If v.Abs = 0 Then b = 1
            'b : 照射方向による減衰。内積の値をdegreeに変換

            k0 = GetAttenuation(0)
            k1 = GetAttenuation(1)
            k2 = GetAttenuation(2)


            ddist = v.Abs
            ' Distance attenuation 1/(k0 + k1*d + k2*d*d); e.g. k0=1, k1=0.1, k2=0 at d=10 gives
            ' 1/2 = 0.5. All-zero coefficients at d=0 give infinity, which the cap below turns
            ' into 1.
            kk = 1 / (k0 + (k1 * ddist) + (k2 * ddist * ddist))
            If Double.IsNaN(kk) = True Then kk = 1
            If 1 < kk Then kk = 1


            Dim bcolr, bcolg, bcolb As Double
            '1.上部
            ' reset for next
            bfr = Color.Black
            bag = Color.Black
            bdr = Color.Black

            Dim fcC As Color = Color.Black

            'ambient
            bcolr = CInt(acol.R / 255 * (tcol.R / 255) * mtr.ka * 255)
            ' The caps keep each channel within 0..255 before it is stored in a byte channel of
            ' Color.
            If 255 < bcolr Then bcolr = 255
            bcolg = CInt(acol.G / 255 * (tcol.G / 255) * mtr.ka * 255)
            If 255 < bcolg Then bcolg = 255
            bcolb = CInt(acol.B / 255 * (tcol.B / 255) * mtr.ka * 255)
            If 255 < bcolb Then bcolb = 255

            bag.A = 255 : bag.R = bcolr : bag.G = bcolg : bag.B = bcolb


            bcolr = CInt(pcol.R / 255 * (tcol.R / 255) * mtr.kb * kk * b * 255)
            If 255 < bcolr Then bcolr = 255
            bcolg = CInt(pcol.G / 255 * (tcol.G / 255) * mtr.kb * kk * b * 255)
            If 255 < bcolg Then bcolg = 255
            bcolb = CInt(pcol.B / 255 * (tcol.B / 255) * mtr.kb * kk * b * 255)
            If 255 < bcolb Then bcolb = 255
            bfr.A = 255 : bfr.R = bcolr : bfr.G = bcolg : bfr.B = bcolb
            'Directional    
            b = ((dx.Theta(n)) / (PI / 2))
            If Double.IsNaN(b) = True Then b = 1
            If dx.Abs = 0 Then b = 1

            ' Unlike the point light, the directional term has no distance attenuation.
            bcolr = CInt(dcol.R / 255 * (tcol.R / 255) * mtr.kb * b * 255)
            If 255 < bcolr Then bcolr = 255
            bcolg = CInt(dcol.G / 255 * (tcol.G / 255) * mtr.kb * b * 255)
            If 255 < bcolg Then bcolg = 255
            bcolb = CInt(dcol.B / 255 * (tcol.B / 255) * mtr.kb * b * 255)
            If 255 < bcolb Then bcolb = 255

            bdr.A = 255 : bdr.R = bcolr : bdr.G = bcolg : bdr.B = bcolb


            ' The three terms are summed and then capped; e.g. 100+120+60 gives 280, which becomes
            ' 255.
            bcolr = CInt((bag.R / 255 + bfr.R / 255 + bdr.R / 255) * 255)
            If 255 < bcolr Then bcolr = 255
            bcolg = CInt((bag.G / 255 + bfr.G / 255 + bdr.G / 255) * 255)
            If 255 < bcolg Then bcolg = 255
            bcolb = CInt((bag.B / 255 + bfr.B / 255 + bdr.B / 255) * 255)
            If 255 < bcolb Then bcolb = 255

            fcC.A = 255 : fcC.R = bcolr : fcC.G = bcolg : fcC.B = bcolb
            Return fcC

        End If
    End Function
End Class
