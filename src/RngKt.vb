''' <summary>
''' Advances a set of MassPoint bodies by one time step with a fourth-order Runge-Kutta scheme,
''' where speeds are fractions of CNST_C. Init sizes the shared pairwise and per-body arrays and
''' must run before UpdateFrame. UpdateFrame writes trial positions x1 and velocities v1, then calls
''' accel four times. Each accel call turns that trial state into per-body accelerations a, summing
''' four switch-gated terms: pairwise central forces (law chosen per pair by ap, scaled by aa), a
''' velocity term, a speed-squared term and a constant force. Stage velocity increments come from
''' VelocityAccl2D/3D, and the weighted sum joins the old velocity through VelocityAdd2D/3D, which
''' use DoubleCeil and the byte helpers to bring a speed of 1 or more to just under 1.
''' </summary>
Public Class RngKt

    '定数類
    '初期設定値は日本語版及英語版Wikipediaより。
    '他のページ・サイト・文献には初期設定値よりも精度の高い数値が載せられている場合もあるが、
    'サイエンスの方面を主としていない当サイトでは、初期設定値がそのまま使われている場合もある。
    Public CNST_G As Double = 0.00000000006673              '万有引力定数(初期設定値)           (m^3kg^-1s^-2)
    ''' <summary>
    ''' Velocities in this class are fractions of this value: UpdateFrame advances positions by
    ''' v·dt·CNST_C and GetA divides by it, so a speed of 1 means CNST_C. Init replaces it with a
    ''' nonzero cc.
    ''' </summary>
    Public CNST_C As Double = 299792458                     '真空中の光速(自由空間中で光速不変) (m/s)

    '変数・配列
    Public dms As Integer                       '処理の対象の周囲の次元数  (通常は空間の次元数)
    ''' <summary>
    ''' Last index of mp (count minus 1); body loops run 0 To n inclusive.
    ''' </summary>
    Public n As Integer                         '処理を行う物体の個数
    Public mp() As MassPoint                    '物体配列
    Public dt As Double                         '時間刻み幅
    Public rdx(,) As Double                     '物体間距離(ルート成分を含めscalar)
    ''' <summary>
    ''' accel fills only entries with i &lt; j, as mp(i).x1 - mp(j).x1, so the vector points from
    ''' body j toward body i.
    ''' </summary>
    Public dx(,) As Vector                      '物体間相対位置
    ''' <summary>
    ''' dx(i, j) divided by its length; the central-force step adds it for body i and subtracts it
    ''' for body j.
    ''' </summary>
    Public nrm(,) As Vector                     '物体間相対位置Vectorの単位ベクトル
    ''' <summary>
    ''' pow(i, j) is the signed force factor on body i from body j; accel divides it by mp(i).mass,
    ''' so with aa at its default of -mass it becomes an acceleration size toward j.
    ''' </summary>
    Public pow(,) As Double                     '相互作用の大きさ
    ''' <summary>
    ''' ik(stage, i) holds body i's position increment v1·dt·CNST_C for Runge-Kutta stages 0 to 3.
    ''' </summary>
    Public ik(,) As Vector                      '1次関数の傾きとみた質量bの変化量w(あるいは1/M)
    ''' <summary>
    ''' im(stage, i) holds body i's velocity increment a·dt for stages 0 to 3.
    ''' </summary>
    Public im(,) As Vector                      '1次関数の傾きとみた速度constant

    '以下、自由自在に動作を拡張・変更するために設けた大域変数
    Public r(,) As Double                       '物体間距離の配列
    ''' <summary>
    ''' Multiplied into pow after the force law is applied. Init sets aa(i, j) = -mp(i).mass, so
    ''' after accel divides by the same mass the factor reduces to a pull toward the other body.
    ''' </summary>
    Public aa(,) As Double                      '物体に係る中心力の係数   (互いが他の物体に及ぼす力の大きさを見出すために用いる)
    Public al(,) As Double                      '物体に係るrの補正値      (部分系に関係する運動を追跡する時に必要に応じて使用する)
    ''' <summary>
    ''' Force-law code per ordered pair, read in accel: 0 gives a constant 1, -2 gives 1/r², -1
    ''' gives GetA, 1 gives r itself.
    ''' </summary>
    Public ap(,) As Integer                     '物体間の関係性           (ある2つの物体の距離に応じた力の法則を表現する)
    ''' <summary>
    ''' When its switch is on, b(i) scales body i's velocity v1 into an acceleration term, c(i)
    ''' scales a term of size va² along vn, and d(i) is a force divided by the mass. Init sets all
    ''' three to zero.
    ''' </summary>
    Public b() As Double                        '物体にかかる測地効果の定数
    Public c() As Double                        '物体にかかるLense-Thrring効果の定数
    Public d() As Vector                        '物体に常に加えられる力

    ''' <summary>
    ''' At stage x the trial state is the base plus the increment divided by coef(x + 1) (half,
    ''' half, whole), and the running sum gains the increment times coef(x) (1, 2, 2). The last
    ''' stage adds with weight 1 and the total is divided by 6.
    ''' </summary>
    Public coef() As Double = New Double() {1, 2, 2, 1} '4次精度Runge-Kuttaの係数

    '物体に係るスイッチ
    Public swa As Boolean = True                        '物体に係る中心力             OnOff
    Public swb As Boolean = True                        '物体に係る測地効果           OnOff
    Public swc As Boolean = True                        '物体に係るLense-Thrring効果  OnOff
    Public swd As Boolean = True                        '物体に常に加えられる力       OnOff



    '指数部及び浮動小数点部下位47bit導出関数
    '63bit列のbytes、指数部及び浮動小数点部4bitのbytesからbytes導出
    Public Function AndExponent(ByVal db() As Byte, ByVal ee() As Byte) As Byte()
        Dim b(7) As Byte
        For i = 0 To 5
            b(i) = db(i)
        Next

        b(6) = db(6) And &HF 'and演算を用い、7byte目の下位4bitのみを取り出す
        ' A Byte shift drops bits moved past bit 7, so only the low four bits of ee(0) survive. A
        ' value of 16 becomes 0 here, and DoubleCeil adds that carry to byte 7 itself.
        b(6) = b(6) Or (ee(0) << 4)
        b(7) = db(7)
        Return b
    End Function

    'use to the Shift Operaion of Exponent
    '指数部シフト用関数
    '引数登録用の指数部のbytes導出
    Public Function Exponent2Bytes(ByVal i As Long) As Byte()
        Dim b As Byte()
        b = BitConverter.GetBytes(i)
        Return b
    End Function

    '変換関数
    '指数部からbytes導出
    Public Function Bytes2Exponent(ByVal b() As Byte) As Long
        Dim b8(7) As Byte
        b8(0) = (b(6) And &HF0) >> 4
        Return BitConverter.ToInt64(b8, 0)
    End Function

    '指数部及び浮動小数点部下位47bit導出関数
    '指数部のbytes、63bit列のbytesからbytes導出
    Public Function AndFraction(ByVal db() As Byte, ByVal df() As Byte) As Byte()
        Dim b(7) As Byte
        For i = 0 To 5 '0,1,2,3,4,5
            b(i) = df(i)
        Next
        b(6) = df(6) And &HF    'and演算を用い、6byte目の下位4bitのみを取り出す
        b(6) = b(6) Or (db(6) And &HF0) 'and演算を用い、6byte目の上位4bitを取り出し、論理和をとる
        b(7) = db(7)
        Return b
    End Function

    'use to the Shift Operaion of Fraction
    '63bit列シフト用関数
    '引数登録用の指数部のbytes導出
    Public Function Fraction2Bytes(ByVal i As Long) As Byte()
        Dim b As Byte()
        b = BitConverter.GetBytes(i)
        Return b
    End Function

    '変換関数
    '63bit列からbytes導出
    Public Function Bytes2Fraction(ByVal b() As Byte) As Long
        Dim b8(7) As Byte
        For i = 0 To 5
            b8(i) = b(i)
        Next
        b8(6) = b(6) And &HF
        b8(7) = 0
        Return BitConverter.ToInt64(b8, 0)
    End Function

    '変換関数
    'bytesからdouble導出
    Public Function Bytes2Double(ByVal b() As Byte) As Double
        Return BitConverter.ToDouble(b, 0)
    End Function

    '変換関数
    'doubleからbytes導出
    Public Function Double2Bytes(ByVal d As Double) As Byte()
        Dim b() As Byte
        b = BitConverter.GetBytes(d)
        Return b
    End Function

    '特定の精度及び桁数に切り上げるための関数(厳密性を求めないのであればMath.Ceilingで事足りる)
    '基数2の場合について
    Public Function DoubleCeil(ByVal d As Double, ByVal n As Integer) As Double
        Dim b As Byte() = Double2Bytes(d)
        Dim b2() As Byte
        Dim ll As Long = Bytes2Fraction(b)
        Dim rv As Long = 1
        ' rv ends as 2^(n-1): 1 for n = 1, 4 for n = 3; an n of 0 or less also leaves 1.
        For i = 1 To n - 1
            rv = rv * 2
        Next

        ll = ll + rv


        b2 = Fraction2Bytes(ll)

        ' Bit 4 of byte 6 is bit 52 of ll. It is set only when the add overflowed the 52-bit
        ' mantissa, and then the exponent must rise by one while the kept mantissa bits are all
        ' zero.
        If (b2(6) And &H10) <> 0 Then
            Dim lll As Long
            Dim bb() As Byte
            ' Only the low four exponent bits, held in the high nibble of byte 6, are read and
            ' written back here; when they wrap, the carry goes into byte 7's exponent bits.
            lll = Bytes2Exponent(b)
            lll = lll + 1

            '引数bを処理し変換する
            bb = Exponent2Bytes(lll)
            b = AndExponent(b, bb)
            If lll > 15 Then b(7) += CByte(1)
        End If

        ' The mantissa comes from b2 and the sign and exponent from b, which after a carry already
        ' holds the raised exponent.
        b = AndFraction(b, b2)

        Dim dd As Double = Bytes2Double(b)
        Return dd
    End Function

    '2次元空間において、無限遠から始まる物体が一定の加速度で運動した場合の、時間経過後の速度を求める関数
    '常にスカラ速1未満であるという条件のもとにはなり立つようなdt長を任意にとりたいため、速度の大きさの直接的演算は加速の都度時間刻みを小さくすることにつながっている。
    '最後に行う判定処理が最も大きな誤判定をもたらす瞬間であり、それより以降のコードでは、それまでに刻まれている時間刻みに従った時間の経過に伴う数値の変 化を、分子展開されたTacn関数の力をもって，直接的演算とそれ以前の負荷軽減目的の処理において各数値に一定の偏りをもたらすことよっても 誤差を生むこととなる。
    '厳密性を求めるならば、3段目の判定処理の直後に判定内容のdoubleに対してMath.Ceiling(doubleで行う場合は 1d となる)を行い、1未満のスカラ速度を1に変換する。
    '逆に、本処理において速度ベクトルに対する加速の演算において、「速度の大きさが判定する数値未満(1未満)である」となる最後の過程に到達すれ ばよく、そこまでの誤判定回避の為の前段処理は本来必要のないものであるということになり、またそれを放棄するならば、時間刻みの小ささに対して計算回数及び 処理数を増やすことによって精度が比例するとは言い難きことも多い為、総充足性を検証しつつdtを調整することによって、前段処理の誤差を無意味にする選択の うちのひとつは適当であろうと思われる。
    Public Function VelocityAccl2D(ByVal v As Vector, ByVal a As Vector, ByVal dt As Double) As Vector
        If a.Abs = 0 Then Return v
        If 1D < v.Abs Then  '異常値が紛れこむのを避ける為、v.Absが1を越えた時点でも判定して異常値がある場合修正する
            ' An over-limit v is pulled back to unit length first: the component that is larger by
            ' signed value is kept, and the other becomes sqrt(1 - kept²). Example: (0.9, 0.6),
            ' length 1.08, becomes (0.9, 0.436), length 1.
            If v.x(1) <= v.x(0) Then v.x(1) = Math.Sqrt(1 - v.x(0) * v.x(0))
            If v.x(0) < v.x(1) Then v.x(0) = Math.Sqrt(1 - v.x(1) * v.x(1))
        End If
        Dim vd As Double = v.Abs
        Dim ad As Double = a.Abs
        Dim xd As Double = Math.Tanh(ad * dt)
        Dim cd As Double = (vd + xd) / (vd * xd + 1)
        Dim Accl As Vector
        Accl = v + a * dt
        If 1D < cd Then Accl = Accl / cd 'v.Absが1を越えたら判定して修正する(処理終了時誤差の影響を受けていなくても、ほとんど 計算負荷はかからない為)
        Return Accl
    End Function

    '3次元空間において、無限遠から始まる物体が一定の加速度で運動した場合の、時間経過後の速度を求める関数
    '常にスカラ速1未満であるという条件のもとにはなり立つようなdt長を任意にとりたいため、速度の大きさの直接的演算は加速の都度時間刻みを小さくすることにつながっている。
    '最後に行う判定処理が最も大きな誤判定をもたらす瞬間であり、それより以降のコードでは、それまでに刻まれている時間刻みに従った時間の経過に伴う数値の変 化を、分子展開されたTacn関数の力をもって，直接的演算とそれ以前の負荷軽減目的の処理において各数値に一定の偏りをもたらすことよっても 誤差を生むこととなる。
    '厳密性を求めるならば、3段目の判定処理の直後に判定内容のdoubleに対してMath.Ceiling(doubleで行う場合は 1d となる)を行い、1未満のスカラ速度を1に変換する。
    '逆に、本処理において速度ベクトルに対する加速の演算において、「速度の大きさが判定する数値未満(1未満)である」となる最後の過程に到達すれ ばよく、そこまでの誤判定回避の為の前段処理は本来必要のないものであるということになり、またそれを放棄するならば、時間刻みの小ささに対して計算回数及び 処理数を増やすことによって精度が比例するとは言い難きことも多い為、総充足性を検証しつつdtを調整することによって、前段処理の誤差を無意味にする選択の うちのひとつは適当であろうと思われる。
    Public Function VelocityAccl3D(ByVal v As Vector, ByVal a As Vector, ByVal dt As Double) As Vector
        If a.Abs = 0 Then Return v
        If 1D < v.Abs Then
            ' Example: (0.8, 0.5, 0.5) has length 1.068. x(0) is largest, so x(1) and x(2) become
            ' sqrt(0.18) = 0.424 and the length is 1. The later tests read the updated components.
            If v.x(1) <= v.x(0) And v.x(2) <= v.x(0) Then
                v.x(1) = Math.Sqrt(((1 - v.x(0) * v.x(0)) / 2))
                v.x(2) = Math.Sqrt(((1 - v.x(0) * v.x(0)) / 2))
            End If
            If v.x(2) <= v.x(1) And v.x(0) < v.x(1) Then
                v.x(2) = Math.Sqrt(((1 - v.x(1) * v.x(1)) / 2))
                v.x(0) = Math.Sqrt(((1 - v.x(1) * v.x(1)) / 2))
            End If
            If v.x(0) < v.x(2) And v.x(1) < v.x(2) Then
                v.x(0) = Math.Sqrt(((1 - v.x(2) * v.x(2)) / 2))
                v.x(1) = Math.Sqrt(((1 - v.x(2) * v.x(2)) / 2))
            End If
        End If
        Dim vd As Double = v.Abs
        Dim ad As Double = a.Abs
        Dim xd As Double = Math.Tanh(ad * dt)
        Dim cd As Double = (vd + xd) / (vd * xd + 1)
        Dim Accl As Vector
        Accl = v + a * dt
        If 1D < cd Then Accl = Accl / cd
        Return Accl
    End Function

    '特殊演算(微細な軌道修正を要する研究の為のプロトタイプです)
    '速度同士を合成した時の速度を求める関数
    Public Function VelocityAdd2D(ByVal v0 As Vector, ByVal v1 As Vector) As Vector
        Dim i As Integer
        Dim Addition As New Vector(v0.x.Length)
        Dim dv1 As Double = v1.Abs
        Dim fdv1 As Double

        ' DoubleCeil moves the speed up one unit in the last place. For finite speeds, 1 < fdv1
        ' therefore holds exactly when dv1 is 1 or more, and dividing by fdv1 leaves a length just
        ' below 1.
        fdv1 = DoubleCeil(dv1, 1)

        ' A zero v0 returns v1 itself, or a scaled copy when its speed is 1 or more; a zero v1
        ' below returns v0 the same way.
        If v0.Abs = 0 Then
            If 1D < fdv1 Then
                For i = 0 To v0.x.Length - 1
                    Addition.x(i) = v1.x(i) / fdv1
                Next
            Else
                Addition = v1
            End If
            Return Addition
        End If

        Dim dv0 As Double = v0.Abs
        Dim fdv0 As Double

        fdv0 = DoubleCeil(dv0, 1)

        If v1.Abs = 0 Then
            If 1D < fdv0 Then
                For i = 0 To v0.x.Length - 1
                    Addition.x(i) = v0.x(i) / fdv0
                Next
            Else
                Addition = v0
            End If
            Return Addition
        End If

        Dim Addition3d As New Vector(3)
        Dim dv As Double = v0.Abs
        Dim pv0 As New Vector(3) '3次元に補正されたv0
        Dim pv1 As New Vector(3) '3次元に補正されたv1
        ' pv0 takes v1 and pv1 takes v0, so below pv0 is the velocity being added and dv = |v0| is
        ' the frame speed.
        For i = 0 To v0.x.Length - 1
            pv0.x(i) = v1.x(i)
            pv1.x(i) = v0.x(i)
        Next
        ' After the loop i equals v0.x.Length, 2 for planar input, so these lines clear the third
        ' component.
        pv0.x(i) = 0
        pv1.x(i) = 0
        ' rv from UnitVec(0), axis ax and angle th define one rotation applied to both vectors,
        ' and the formula below treats x(0) as the direction of v0. If Theta gives NaN, th comes
        ' from pv0 (v1) instead, or falls to 0.
        Dim rv As Vector = Addition3d.UnitVec(0) 'v0方向を向く単位ベクトル
        Dim ax As Vector = pv1.Cross(rv)
        Dim th As Double = pv1.Theta(rv)
        If Double.IsNaN(th) Then
            th = pv0.Theta(rv)
            If Double.IsNaN(th) Then
                th = 0
            Else
                pv1 = pv0.RotAxis(ax, th)
            End If
        Else
            pv1 = pv1.RotAxis(ax, th)
        End If
        pv0 = pv0.RotAxis(ax, th)
        '相対論的速度
        If pv0.x(0) * dv = -1 Then pv0.x(0) = -0.9999999999999999
        ' Velocity addition: the part along v0 becomes (u∥ + dv)/(1 + u∥·dv), and each part across
        ' it is scaled by sqrt(1 - dv²)/(1 + u∥·dv). Rotating by -th then undoes the earlier turn.
        ' Example: dv = 0.5 with u = (0.5, 0) gives 0.8, and with u = (0, 0.5) gives (0.5, 0.433).
        Addition3d.x(0) = (pv0.x(0) + dv) / (pv0.x(0) * dv + 1)
        Addition3d.x(1) = pv0.x(1) / (pv0.x(0) * dv + 1) * Math.Sqrt(1 - dv * dv)
        Addition3d.x(2) = pv0.x(2) / (pv0.x(0) * dv + 1) * Math.Sqrt(1 - dv * dv)
        Addition3d = Addition3d.RotAxis(ax, th * -1)

        Dim dAddition As Double = Addition3d.Abs
        Dim fdAddition As Double

        fdAddition = DoubleCeil(dAddition, 1)

        ' Only v0's component count is copied back, so the padded third component is dropped for
        ' planar input.
        If 1D < fdAddition Then
            For i = 0 To v0.x.Length - 1
                Addition.x(i) = Addition3d.x(i) / fdAddition
            Next
        Else
            For i = 0 To v0.x.Length - 1
                Addition.x(i) = Addition3d.x(i)
            Next
        End If

        Return Addition
    End Function

    '特殊演算(微細な軌道修正を要する研究の為のプロトタイプです)
    '速度同士を合成した時の速度を求める関数
    Public Function VelocityAdd3D(ByVal v0 As Vector, ByVal v1 As Vector) As Vector
        Dim Addition As New Vector(v0.x.Length)
        Dim dv1 As Double = v1.Abs
        Dim fdv1 As Double

        fdv1 = DoubleCeil(dv1, 1)

        If v0.Abs = 0 Then
            If 1D < fdv1 Then
                For i = 0 To v0.x.Length - 1
                    Addition.x(i) = v1.x(i) / fdv1
                Next
            Else
                Addition = v1
            End If
            Return Addition
        End If

        Dim dv0 As Double = v0.Abs
        Dim fdv0 As Double

        fdv0 = DoubleCeil(dv0, 1)

        If v1.Abs = 0 Then
            If 1D < fdv0 Then
                For i = 0 To v0.x.Length - 1
                    Addition.x(i) = v0.x(i) / fdv0
                Next
            Else
                Addition = v0
            End If
            Return Addition
        End If

        Dim Addition3d As New Vector(3)
        Dim dv As Double = v0.Abs
        Dim pv0 As New Vector(3)
        Dim pv1 As New Vector(3)
        For i = 0 To v0.x.Length - 1
            pv0.x(i) = v1.x(i)
            pv1.x(i) = v0.x(i)
        Next
        Dim rv As Vector = Addition3d.UnitVec(0)
        Dim ax As Vector = pv1.Cross(rv)
        Dim th As Double = pv1.Theta(rv)
        If Double.IsNaN(th) Then
            th = pv0.Theta(rv)
            If Double.IsNaN(th) Then
                th = 0
            Else
                pv1 = pv0.RotAxis(ax, th)
            End If
        Else
            pv1 = pv1.RotAxis(ax, th)
        End If
        pv0 = pv0.RotAxis(ax, th)
        '相対論的速度
        Addition3d.x(0) = (pv0.x(0) + dv) / (pv0.x(0) * dv + 1)
        Addition3d.x(1) = pv0.x(1) / (pv0.x(0) * dv + 1) * Math.Sqrt(1 - dv * dv)
        Addition3d.x(2) = pv0.x(2) / (pv0.x(0) * dv + 1) * Math.Sqrt(1 - dv * dv)
        Addition3d = Addition3d.RotAxis(ax, th * -1)

        Dim dAddition As Double = Addition3d.Abs
        Dim fdAddition As Double

        fdAddition = DoubleCeil(dAddition, 1)

        If 1D < fdAddition Then
            For i = 0 To v0.x.Length - 1
                Addition.x(i) = Addition3d.x(i) / fdAddition
            Next
        Else
            For i = 0 To v0.x.Length - 1
                Addition.x(i) = Addition3d.x(i)
            Next
        End If

        Return Addition
    End Function

    '球対象質量物に関する関数
    Public Function GetSRadius(ByVal mass As Double, ByVal cc As Double, ByVal cg As Double) As Double
        Return (2 * cg * mass) / (cc * cc)
    End Function
    ''' <summary>
    ''' Returns 3v², which GetA adds to 1 to raise its acceleration with speed v.
    ''' </summary>
    Public Function ToSchwartz(ByVal v As Double) As Double
        Return 3 * v * v
    End Function
    ''' <summary>
    ''' Central acceleration from a body of mass m and radius mr at distance r, divided by CNST_C to
    ''' match the speed units. Outside the radius it is G·m/r². Inside, mr is kept and rate = r/mr
    ''' gives G·m·r/mr³, growing linearly from zero. Both cases are multiplied by 1 + 3v². Example:
    ''' with mr = 1, r = 2 gives G·m/4 and r = 0.5 gives G·m/2.
    ''' </summary>
    Public Function GetA(ByVal r As Double, ByVal m As Double, ByVal mr As Double, ByVal v As Double) As Double
        'rの分布において0で特異点が発生するのは避けられない為、プログラム内ではmrに従って再定義した場合0になる事象についても処理する
        If r = 0 Then Return 0
        Dim rate As Double = 1
        If mr <= r Then mr = r Else rate = r / mr
        Dim a As Double = CNST_G * (m / mr / mr) * rate
        a = a * (1 + ToSchwartz(v))
        ' A negative distance left by the al correction, with a positive radius, makes rate
        ' negative and returns 0; so do a negative mass and a NaN.
        If a < 0 Or Double.IsNaN(a) Then Return 0
        Return a / CNST_C
    End Function

    ''' <summary>
    ''' Rebuilds mp(i).a for every body from the trial positions x1 and velocities v1, overwriting
    ''' the shared dx, nrm, r and pow arrays, so UpdateFrame must set x1 and v1 before each call.
    ''' Pair data is built only for i &lt; j and applied to both bodies, so each pair is visited
    ''' once.
    ''' </summary>
    Public Sub accel()
        Dim a As Double
        Dim tmp As Double

        ' swa needs the pair data and swc needs the speed va and direction vn, so this pass runs
        ' if either switch is on.
        If swa Or swc Then
            For i = 0 To n
                If swa Then
                    For j = (i + 1) To n
                        a = 0
                        ' Reads trial positions x1, so each Runge-Kutta stage sees the positions
                        ' written just before the call.
                        dx(i, j) = mp(i).x1 - mp(j).x1
                        For k = 0 To dms
                            a = a + (dx(i, j).x(k) * dx(i, j).x(k))
                        Next
                        r(i, j) = Math.Sqrt(a)
                        For k = 0 To dms
                            If r(i, j) <> 0 Then
                                nrm(i, j).x(k) = dx(i, j).x(k) / r(i, j)
                            Else
                                nrm(i, j).x(0) = 1 'rが小さくなっていく過程のr=0は、常にニュートン力学とニュートン重力常数を用いる(つまりf=m1*a2=m2*a1=G*(m1*m2)/r^2で計算する)
                            End If
                        Next
                        ' Subtracted after nrm is formed, so al changes the distance the force law
                        ' sees but not the direction.
                        r(i, j) = r(i, j) - al(i, j) 'rの補正値を加える(al(i,j)の正負については呼び出し元の仕様によってかわる)
                        ' ap(i, j) picks the law for body i's factor and ap(j, i) for body j's,
                        ' both taken at the same corrected distance.
                        If ap(i, j) = 0 Then pow(i, j) = 1
                        If ap(i, j) = -2 Then
                            If r(i, j) <> 0 Then
                                pow(i, j) = (1 / r(i, j)) / r(i, j)
                            Else
                                pow(i, j) = 0
                            End If
                        End If
                        If ap(j, i) = 0 Then pow(j, i) = 1
                        If ap(j, i) = -2 Then
                            If r(i, j) <> 0 Then
                                pow(j, i) = (1 / r(i, j)) / r(i, j)
                            Else
                                pow(j, i) = 0
                            End If
                        End If
                        'powはa*massに等しい
                        If ap(i, j) = -1 Then
                            ' For GetA the speed term uses only the part of body i's velocity
                            ' along cw = bw × n, where n = bw × velocity. When bw equals the
                            ' velocity, a unit vector from UnitVec replaces the velocity in the
                            ' first product. A zero bw leaves blv at zero length.
                            Dim blv As New Vector(3)
                            Dim cw As New Vector(3)
                            Dim n As New Vector(3)
                            Dim bw As New Vector(3)
                            Dim cwn As New Vector(3)
                            For k = 0 To dx(i, j).x.Length - 1  'dxの負方向への値をとる(bwの加速を求める為)
                                bw.x(k) = dx(i, j).x(k)
                                cwn.x(k) = mp(i).v1.x(k)
                            Next
                            If bw.Abs <> 0 Then
                                If bw = cwn Then
                                    If bw = n.UnitVec(0) Then
                                        n = bw.Cross(n.UnitVec(1))
                                    Else
                                        n = bw.Cross(n.UnitVec(0))
                                    End If
                                Else
                                    n = bw.Cross(cwn)
                                End If
                                If bw = n Then cw = bw Else cw = bw.Cross(n)
                                blv = cwn.ProjectAxis(cw)
                            End If
                            ' Body i's acceleration uses body j's mass and radius.
                            tmp = GetA(r(i, j), mp(j).mass, mp(j).r, blv.Abs)
                            pow(i, j) = tmp
                        End If
                        ' Mirror case for body j: the separation is negated, and body j's velocity
                        ' is used with body i's mass and radius.
                        If ap(j, i) = -1 Then
                            Dim blv As New Vector(3)
                            Dim cw As New Vector(3)
                            Dim n As New Vector(3)
                            Dim bw As New Vector(3)
                            Dim cwn As New Vector(3)
                            For k = 0 To dx(i, j).x.Length - 1
                                bw.x(k) = dx(i, j).x(k) * -1
                                cwn.x(k) = mp(j).v1.x(k)
                            Next
                            If bw.Abs <> 0 Then
                                If bw = cwn Then
                                    If bw = n.UnitVec(0) Then
                                        n = bw.Cross(n.UnitVec(1))
                                    Else
                                        n = bw.Cross(n.UnitVec(0))
                                    End If
                                Else
                                    n = bw.Cross(cwn)
                                End If
                                If bw = n Then cw = bw Else cw = bw.Cross(n)
                                blv = cwn.ProjectAxis(cw)
                            End If
                            tmp = GetA(r(i, j), mp(i).mass, mp(i).r, blv.Abs)
                            pow(j, i) = tmp
                        End If
                        ' Code 1 uses the corrected distance itself, so the factor grows linearly
                        ' with separation.
                        If ap(i, j) = 1 Then pow(i, j) = r(i, j)
                        If ap(j, i) = 1 Then pow(j, i) = r(i, j)
                        'このような、ベルヌーイ分布などのランダムな変数をpowに対して乗じることをした場合、係数aにはどのような数値を設定すればよいのか。
                        pow(i, j) = pow(i, j) * aa(i, j)
                        pow(j, i) = pow(j, i) * aa(j, i)
                    Next
                End If
                ' Speed and unit direction of each body's v1, used by the swc term; a zero speed
                ' leaves vn as it was.
                Dim av As Double = 0
                For k = 0 To dms
                    av = av + mp(i).v1.x(k) * mp(i).v1.x(k)
                Next
                mp(i).va = Math.Sqrt(av)
                For k = 0 To dms
                    If mp(i).va <> 0 Then
                        mp(i).vn.x(k) = mp(i).v1.x(k) / mp(i).va
                    End If
                Next
            Next
        End If

        ' Accelerations are rebuilt from zero on each call.
        For i = 0 To n
            For k = 0 To dms
                mp(i).a.x(k) = 0
            Next
        Next

        For i = 0 To n
            If swa Then
                If i <> n Then
                    For j = (i + 1) To n
                        ' Both bodies of a pair use the same nrm: body i gets +nrm·pow(i,
                        ' j)/mass_i and body j gets -nrm·pow(j, i)/mass_j.
                        Dim centralAcc As New Vector(dms + 1)
                        For k = 0 To dms
                            centralAcc.x(k) = nrm(i, j).x(k) * pow(i, j) / mp(i).mass
                            mp(i).a.x(k) = mp(i).a.x(k) + centralAcc.x(k)
                            centralAcc.x(k) = (nrm(i, j).x(k) * -1) * pow(j, i) / mp(j).mass
                            mp(j).a.x(k) = mp(j).a.x(k) + centralAcc.x(k)
                        Next
                    Next
                End If
            End If
            ' Per-body terms follow, each added only when its switch is on: v1·b(i)/mass (its sign
            ' set by b(i)), then va²·c(i)/mass along vn, then d(i)/mass.
            If swb Then
                Dim geodeticAcc As New Vector(dms + 1)
                For k = 0 To dms
                    geodeticAcc.x(k) = mp(i).v1.x(k) * b(i) / mp(i).mass
                    mp(i).a.x(k) = mp(i).a.x(k) + geodeticAcc.x(k)
                Next
            End If
            If swc Then
                Dim lenseAcc As New Vector(dms + 1)
                For k = 0 To dms
                    lenseAcc.x(k) = mp(i).vn.x(k) * mp(i).va * mp(i).va * c(i) / mp(i).mass
                    mp(i).a.x(k) = mp(i).a.x(k) + lenseAcc.x(k)
                Next
            End If
            If swd Then
                Dim constAcc As New Vector(dms + 1)
                For k = 0 To dms
                    constAcc.x(k) = d(i).x(k) / mp(i).mass
                    mp(i).a.x(k) = mp(i).a.x(k) + constAcc.x(k)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Advances every body one step dt with classical RK4, moving positions and velocities
    ''' together. x and v hold the committed state, x1 and v1 the stage state accel reads, and w and
    ''' w1 the weighted position and velocity sums. Four accel calls give the stage accelerations,
    ''' and nothing is committed until the end, so all bodies step from the same frame.
    ''' </summary>
    Public Sub UpdateFrame()

        ' Reset the stage state to the committed state and clear both sums before the first
        ' evaluation.
        For i = 0 To n
            For k = 0 To dms
                mp(i).x1.x(k) = mp(i).x.x(k)
                mp(i).x0.x(k) = mp(i).x.x(k)
                mp(i).v1.x(k) = mp(i).v.x(k)
                mp(i).w.x(k) = 0
                mp(i).w1.x(k) = 0
            Next
        Next
        accel()
        For x = 0 To 2
            For i = 0 To n
                Dim blv As New Vector(dms + 1)
                Dim av As New Vector(dms + 1)
                Dim bwv As New Vector(dms + 1)
                Dim wv As New Vector(dms + 1)
                ' Position increment for this stage; velocities are fractions of CNST_C, so the
                ' product is a distance.
                ik(x, i) = mp(i).v1 * dt * CNST_C
                ' Trace with coef {1, 2, 2, 1}: stage 0 gives x + k1/2 and w = k1; stage 1 gives x
                ' + k2/2 and w = k1 + 2k2; stage 2 gives x + k3 and w = k1 + 2k2 + 2k3.
                mp(i).x1 = mp(i).x + ik(x, i) / coef(x + 1)
                mp(i).x0 = mp(i).x1
                mp(i).w = mp(i).w + ik(x, i) * coef(x)
                Dim v As New Vector(0)
                If dms = 2 Then
                    ' Starting from a zero velocity keeps cd = tanh(a·dt) < 1, so the increment is
                    ' exactly a·dt. The speed limit is applied only when the increments are
                    ' combined at the end. Along a line (dms 0) the increment is a·dt itself.
                    v = VelocityAccl3D(New Vector(3), mp(i).a, dt)
                ElseIf dms = 1 Then
                    v = VelocityAccl2D(New Vector(2), mp(i).a, dt)
                ElseIf dms = 0 Then
                    v = mp(i).a * dt
                End If
                For k = 0 To dms
                    im(x, i).x(k) = v.x(k)
                Next
                ' The same weights apply to velocity: v1 becomes v plus half or all of the
                ' increment by plain addition, and w1 collects m1 + 2m2 + 2m3.
                bwv = im(x, i) / coef(x + 1)
                wv = im(x, i) * coef(x)
                For k = 0 To dms
                    mp(i).v1.x(k) = mp(i).v.x(k) + bwv.x(k)
                    mp(i).w1.x(k) = mp(i).w1.x(k) + wv.x(k)
                Next
            Next
            ' Runs once per stage after every body is updated, so each acceleration sees all the
            ' new trial positions together.
            accel()
        Next
        For i = 0 To n
            Dim wv As New Vector(dms + 1)
            Dim av As New Vector(dms + 1)
            Dim bwv As New Vector(dms + 1)
            Dim Swv As New Vector(dms + 1)
            ' Fourth stage from the last accel; the position becomes x + (k1 + 2k2 + 2k3 + k4)/6.
            ik(3, i) = mp(i).v1 * dt * CNST_C
            mp(i).x1 = mp(i).x + (mp(i).w + ik(3, i)) / 6
            Dim v As New Vector(0)
            If dms = 2 Then
                v = VelocityAccl3D(New Vector(3), mp(i).a, dt)
            ElseIf dms = 1 Then
                v = VelocityAccl2D(New Vector(2), mp(i).a, dt)
            ElseIf dms = 0 Then
                v = mp(i).a * dt
            End If
            For k = 0 To dms
                im(3, i).x(k) = v.x(k)
            Next
            wv = im(3, i)
            For k = 0 To dms
                av.x(k) = mp(i).w1.x(k)
                bwv.x(k) = mp(i).v.x(k)
            Next
            ' The weighted increment (m1 + 2m2 + 2m3 + m4)/6 joins the committed v by relativistic
            ' addition, through VelocityAdd3D or VelocityAdd2D.
            If dms = 2 Then
                For k = 0 To dms
                    Swv.x(k) = (av.x(k) + wv.x(k)) / 6
                Next
                mp(i).v1 = VelocityAdd3D(bwv, Swv)
            ElseIf dms = 1 Then
                For k = 0 To dms
                    Swv.x(k) = (av.x(k) + wv.x(k)) / 6
                Next
                mp(i).v1 = VelocityAdd2D(bwv, Swv)
            ElseIf dms = 0 Then
                Swv.x(0) = (av.x(0) + wv.x(0)) / 6
                ' Along a line the relativistic sum is (u + w)/(1 + uw).
                mp(i).v1 = (bwv + Swv) / (1 + bwv.x(0) * Swv.x(0))
            End If
        Next
        For i = 0 To n
            If 1 < mp(i).v1.Abs Then i = i
            For k = 0 To dms
                ' The final x1 and v1 are copied into x and v component by component, becoming the
                ' base for the next call.
                mp(i).x.x(k) = mp(i).x1.x(k)
                mp(i).v.x(k) = mp(i).v1.x(k)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Binds the bodies and step, and replaces CNST_C and CNST_G when cc or cg is nonzero. It sizes
    ''' every shared array from the body count and the first body's dimension. Defaults: aa = -mass,
    ''' ap = -1 (GetA), al, b, c and d zero, and only swa on. Must run before UpdateFrame or accel.
    ''' </summary>
    Public Sub Init(ByVal pmp() As MassPoint, ByVal pdt As Double, ByVal cc As Double, ByVal cg As Double)
        mp = pmp
        dt = pdt
        If cc <> 0 Then CNST_C = cc
        If cg <> 0 Then CNST_G = cg
        Dim l As Integer
        ' Every body's vectors must have this same length, since all loops run to dms for every
        ' body.
        dms = pmp(0).x.x.Length - 1
        n = pmp.Length - 1
        ReDim dx(n, n)
        ReDim nrm(n, n)
        ReDim pow(n, n)
        ReDim ik(3, n)
        ReDim im(3, n)
        ReDim r(n, n)
        ReDim aa(n, n)
        ReDim al(n, n)
        ReDim ap(n, n)
        ReDim b(n)
        ReDim c(n)
        ReDim d(n)
        l = pmp(0).x.x.Length
        ' j starts at i, so each pass fills both (i, j) and (j, i), and the diagonal once; every
        ' entry gets a new Vector.
        For i = 0 To n
            For j = i To n
                dx(i, j) = New Vector(l)
                nrm(i, j) = New Vector(l)
                pow(i, j) = 0 '求値したものを入れる為、初期化
                r(i, j) = 0
                aa(i, j) = -mp(i).mass          'powの元なので馴染み有る加速度と逆の符号
                al(i, j) = 0
                ap(i, j) = -1 '初期設定では、物体間が球対象で中心力のみを発生させることとする。
                dx(j, i) = New Vector(l)
                nrm(j, i) = New Vector(l)
                pow(j, i) = 0 '求値したものを入れる為、初期化
                r(j, i) = 0
                aa(j, i) = -mp(j).mass          'powの元なので馴染み有る加速度と逆の符号
                al(j, i) = 0
                ap(j, i) = -1 '初期設定では、物体間が球対象で中心力のみを発生させることとする。
            Next
        Next
        ' Four rows, one per Runge-Kutta stage.
        For i = 0 To 3
            For j = 0 To n
                ik(i, j) = New Vector(l)
                im(i, j) = New Vector(l)
            Next
        Next
        For i = 0 To n
            b(i) = 0
            c(i) = 0
            d(i) = New Vector(l)
        Next

        swa = True
        swb = False
        swc = False
        swd = False
    End Sub

    ''' <summary>
    ''' Passing zeros keeps the current CNST_C and CNST_G.
    ''' </summary>
    Public Sub Init(ByVal pmp() As MassPoint, ByVal pdt As Double)
        Init(pmp, pdt, 0, 0)
    End Sub

End Class
