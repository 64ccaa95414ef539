' Turns system matrices into eigenvalues, frequencies and mode shapes. DoubleQR deflates Amatrix
' through QRCalc, taking either a real 1x1 value or a 2x2 block solved by EigenSolve, and sorts
' the results by modulus into Rmyu1 (real part) and Rmyu2 (imaginary part). EigenSet instead picks
' Mset values from the diagonal that the Jacobi method leaves in Amatrix. EigenOut writes these
' values to SwK and fills Efreq. EVecCalc rebuilds a singular matrix for each eigenvalue from the
' skyline arrays indexed by Idiag, fixes component 1 at 1 and solves, passing complex values to
' EvecCalc2. Amatrix, Evector and the Rmyu arrays are shared, and each step overwrites them.
Partial Public Class Bars3VCal3

    '  外部ファイル書き込みのための変数の設定
    '整合質量用マトリックスのバンド幅(片側),最大過程数,固有値の自由度数
    'ダブルQR法用に要素数,ヤコビ法用に要素数(1本梁の場合)
    'ダウンベクトル格納配列,逆ベクトル格納配列
    '固有ベクトル,複素固有値配列,複素固有ベクトル配列
    '調和次数法・ベクトル反復法計算用配列

    Private Sub DoubleQR()
        ' Finds the eigenvalues of the NumLA-square Amatrix by deflation. Each outer pass
        ' snapshots the active J×J block and lets QRCalc work on it. It then peels off either one
        ' real value into position J or a 2x2 block into positions J-1 and J. Rmyu1 and Rmyu2
        ' therefore fill from the bottom up, and Amatrix serves as working storage throughout.
        Dim L, NumLA, K0, KA, KB, I, J, L0, K1, L1, Eji As Integer
        Dim EK2, EK1, Ap, Bp As Double
        Dim Silval1, Silval2 As Double
        Dim CK1(), CK2() As Double, Dimata(,) As Double

        If KindCalc = 2 Then NumLA = NN Else NumLA = NumL
        ReDim Qmatrix(NumLA, NumLA), CK1(NumLA), CK2(NumLA), Dimata(NumLA, NumLA)
        EK2 = 0.0#
        For K0 = 1 To NumLA
            For KA = 1 To NumLA
                EK1 = Math.Abs(Amatrix(K0, KA))
                If EK1 > EK2 Then EK2 = EK1
            Next KA
        Next K0
        ' Epsa is the fraction RateEps of the largest absolute entry, so the tolerance scales with
        ' the matrix. ElimCalc also reads Epsa. An all-zero matrix gives Epsa = 0.
        Epsa = EK2 * RateEps

        '振動数計算に関する部分
        If KindCalc = 2 Then
            ' L is the number of values the deflation loop must produce. For KindCalc 2 it is
            ' capped at NN-2 and NumMax is lowered to match, e.g. NN = 10 with NumMax = 12 gives L
            ' = 8. Otherwise L = NumLA-2, and the last one or two values are handled after the
            ' loop.
            If NumMax < NN - 1 Then
                L = NumMax
            Else : L = NN - 2 : NumMax = L
            End If
        Else : L = NumLA - 2
        End If

        K0 = 1
        Do
            '引き下げ後の行列の要素を求める 
            J = NumLA - K0 + 1 : Eji = J - 1
            ' J is the size of the still-active leading block. Dimata keeps a copy of it, so an
            ' attempt that QRCalc rejects can be undone by copying the copy back.
            For KA = 1 To J
                For KB = 1 To J
                    Dimata(KA, KB) = Amatrix(KA, KB)
                Next KB
            Next KA
            I = 0
            Do
                '係数を求める
                QRCalc(L0, I, J, Ap, Bp, Silval2)
                If L0 = 0 Then
                    If I = 0 Then
                        Silval1 = Silval2
                        For KA = 1 To J
                            For KB = 1 To J
                                Amatrix(KA, KB) = Dimata(KA, KB)
                            Next KB
                        Next KA
                    Else
                        If Silval2 > Silval1 Then
                            For KA = 1 To J
                                For KB = 1 To J
                                    Amatrix(KA, KB) = Dimata(KA, KB)
                                Next KB
                            Next KA
                            QRCalc(L0, 0, J, Ap, Bp, Silval2)
                            K1 = 0
                        Else : K1 = 1
                        End If
                        L0 = 1
                    End If
                Else : K1 = I
                End If

                ' K1 = 0 takes the trailing 2x2 block: CoeffCalc yields Ap and Bp, and EigenSolve
                ' stores the two roots at Eji = J-1 and J, e.g. J = 6 fills entries 5 and 6. K0
                ' then advances by 2, so the next pass shrinks J by 2.
                If L0 = 1 Then
                    If K1 = 0 Then
                        CoeffCalc(Ap, Bp, Eji)
                        '変数の値を求める
                        EigenSolve(Ap, Bp, Eji)
                        K0 = K0 + 2
                        Exit Do
                        '2次式のとき
                    Else
                        ' A single value is read from the bottom diagonal entry of the active
                        ' block with a zero imaginary part, and K0 advances by 1.
                        Rmyu1(J) = Amatrix(J, J)    '固有値
                        Rmyu2(J) = 0.0#
                        K0 = K0 + 1
                    End If
                End If
                I = I + 1
            Loop Until I > 1
        Loop Until K0 > L

        '（行列次数＝ステージ数　＋　分布定数系の梁のとき）
        If KindCalc = 3 Or Mset = Norder Then
            If K0 < NumLA Then
                CoeffCalc(Ap, Bp, 1)
                EigenSolve(Ap, Bp, 1)
            Else : Rmyu1(1) = Amatrix(1, 1) : Rmyu2(1) = 0.0#
            End If
        End If

        '固有振動数の並べ替え

        Dim ism() As Integer, Silval3(), Silval4() As Double, Kof As Integer
        ' ism marks the window positions already placed. Silval3 and Silval4 collect the sorted
        ' real and imaginary parts before they are written back.
        ReDim ism(L), Silval3(L), Silval4(L)
        ' This is a selection sort by squared modulus, largest first: (3, 4) gives 25 and sorts
        ' ahead of (0, 4) at 16. ism(KA) = 0 releases the previous tentative pick, with ism(0) as
        ' a spare slot. If no remaining value has a positive modulus, KA stays 0 and element Kof is
        ' copied. KindCalc 2 deflated its values into the last L entries, so Kof shifts the window
        ' there.
        If KindCalc = 2 Then Kof = NumLA - L Else Kof = 0
        For K0 = 1 To L
            KA = 0 : EK2 = 0.0#
            For L1 = 1 To L
                If ism(L1) = 0 Then
                    EK1 = Rmyu1(Kof + L1) ^ 2 + Rmyu2(Kof + L1) ^ 2
                    ' The strict > keeps the earliest of equal moduli, so tied values stay in
                    ' deflation order.
                    If EK1 > EK2 Then ism(KA) = 0 : ism(L1) = 1 : KA = L1 : EK2 = EK1
                End If
            Next L1
            Silval3(K0) = Rmyu1(Kof + KA) : Silval4(K0) = Rmyu2(Kof + KA)
        Next K0

        ' Only the L entries of the window are replaced; the others keep their deflation order.
        For K0 = 1 To L
            Rmyu1(Kof + K0) = Silval3(K0) : Rmyu2(Kof + K0) = Silval4(K0)

        Next K0

        Dim istart As Integer

        ' For KindCalc 2, the 2*Mset entries at the end of the window are copied in reverse to the
        ' front; when 2*Mset ≤ L, these are where the sort left the smallest moduli. With NumLA =
        ' 10 and Mset = 2, entries 10, 9, 8 and 7 become 1 to 4. CK1 and CK2 buffer the copy
        ' because the two ranges can overlap. L is reused as an index here.
        If KindCalc = 2 Then
            '中空円管の場合
            istart = 2 * Mset
            For K0 = 1 To istart
                L = NumLA - K0 + 1
                CK1(K0) = Rmyu1(L)
                CK2(K0) = Rmyu2(L)
            Next K0
            For K0 = 1 To istart
                Rmyu1(K0) = CK1(K0) : Rmyu2(K0) = CK2(K0)
            Next K0
        End If

        '一般行列の舞台作成
        ReDim Qmatrix(0, 0)
    End Sub

    '-------------------------------------------------------------------------------
    '　　軸方向または横方向固有値のファイル記録
    '-------------------------------------------------------------------------------
    Private Sub EigenOut()
        ' Writes the eigenvalue table to SwK in the layout chosen by KindEigen and stores each
        ' mode's frequency in Efreq. Values pass through Single, so they are printed and kept in
        ' single precision. Columns are aligned by padding each line to widths 10, 25, 40 and 55.
        Dim Sa As String
        Dim Ig As Integer, MR0 As Integer, La As Integer
        Dim K0 As Integer
        Dim Ek0 As Single, EK1 As Single, ES1 As Single
        Dim Eji As Single, Eji1 As Single, Bc As Single, Bc1 As Single

        ' Each real eigenvalue λ gives the frequency sqrt(λ)/2π, e.g. λ = 39.478 gives about 1.0.
        ' A zero or negative λ gives frequency 0.
        If KindEigen <= 0 Then
            '<固有値のフォーマットの部分>
            Sa = "No.、" + "      固有値、" + Space(7) + "固有振動数"
            SwK.WriteLine("＜固有値＞")
            SwK.WriteLine(Sa)
            For Ig = 1 To Mset
                Ek0 = Rmyu1(Ig)
                If Ek0 > 0.0 Then
                    Eji = CSng(Math.Sqrt(Ek0) / 6.283185!)
                Else : Eji = 0.0#
                End If
                Efreq(Ig) = Eji
                '<出力フォーマットの部分>=>sAへ
                Sa = Str(Ig) + ","
                Sa = Sa + Space(10 - Len(Sa)) + Str(Ek0) + ","
                Sa = Sa + Space(25 - Len(Sa)) + Str(Eji)
                SwK.WriteLine(Sa)
            Next Ig
            Exit Sub

        ElseIf KindEigen = 2 Then
            '固有値が実数部虚数部となっている場合
            '<固有値のフォーマットの部分>
            Sa = "No.、" + "      実数部、" + Space(7) + "虚数部、"
            Sa = Sa + Space(7) + "大きさ、" + Space(7) + "固有振動数"
            SwK.WriteLine("＜固有値＞")
            SwK.WriteLine(Sa)

            ' Here Rmyu1 and Rmyu2 already hold 2*Mset complex values. The magnitude is |re| for a
            ' real value and the modulus otherwise, and the frequency is |im|/2π. For example,
            ' (-0.5, 6.283185) gives magnitude ≈ 6.303 and frequency 1.0, while a purely real
            ' value gets frequency 0.
            MR0 = 2 * Mset
            For La = 1 To MR0
                EK1 = CSng(Rmyu1(La))
                ES1 = CSng(Rmyu2(La))
                If ES1 = 0.0# Then
                    Eji1 = Math.Abs(EK1)
                Else : Eji1 = CSng(Math.Sqrt(EK1 * EK1 + ES1 * ES1))
                End If
                Bc1 = Math.Abs(ES1) / 6.283185!
                Efreq(La) = Bc1
                '<出力フォーマットの部分>=>sAへ
                Sa = Str(La) + ","
                Sa = Sa + Space(10 - Len(Sa)) + Str(EK1) + ","
                Sa = Sa + Space(25 - Len(Sa)) + Str(ES1) + ","
                Sa = Sa + Space(40 - Len(Sa)) + Str(Eji1) + ","
                Sa = Sa + Space(55 - Len(Sa)) + Str(Bc1)
                SwK.WriteLine(Sa)
            Next La
            Exit Sub

            '<複素数で求まった固有値をpm*iとして出力>
        Else
            ' Each real λ yields the roots of s² + Bc·s + λ = 0 with Bc = CoeffM + CoeffK·λ, that
            ' is s = -Bc/2 ± sqrt(Bc²/4 - λ), and EK1 is that quarter-discriminant. For example, λ
            ' = 100 and Bc = 2 give EK1 = -99, s = -1 ± 9.95i, magnitude 10 and frequency ≈ 1.584.
            Sa = "No.、" + "      実数部、" + Space(7) + "虚数部、"
            Sa = Sa + Space(7) + "大きさ、" + Space(7) + "固有振動数"
            SwK.WriteLine("＜固有値＞")
            SwK.WriteLine(Sa)
            For Ig = 1 To Mset
                Bc = CSng(CoeffM + CoeffK * Rmyu1(Ig))
                EK1 = CSng(0.25 * (Bc * Bc - 4.0 * Rmyu1(Ig)))
                ES1 = CSng(-0.5 * Bc)
                ' When EK1 ≥ 0, only the root -Bc/2 + sqrt(EK1) is kept with a zero imaginary
                ' part, so both rows of the pair print the same real value.
                If EK1 >= 0.0 Then
                    ES1 = CSng(ES1 + Math.Sqrt(EK1)) : Eji = 0.0#
                Else
                    Eji = CSng(Math.Sqrt(-EK1))
                End If
                If Eji = 0.0# Then
                    Eji1 = Math.Abs(ES1)
                Else : Eji1 = CSng(Math.Sqrt(ES1 * ES1 + Eji * Eji))
                End If
                Bc1 = Math.Abs(Eji) / 6.283185!
                Efreq(Ig) = Bc1
                ' The rows are numbered 2Ig-1 and 2Ig. The second row prints the conjugate
                ' imaginary part; magnitude and frequency are shared between the two.
                K0 = 2 * Ig - 2
                For La = 1 To 2
                    If La = 2 Then Eji = -Eji
                    K0 = K0 + 1
                    '<出力フォーマットの部分>=>sAへ
                    Sa = Str(K0) + ","
                    Sa = Sa + Space(10 - Len(Sa)) + Str(ES1) + ","
                    Sa = Sa + Space(25 - Len(Sa)) + Str(Eji) + ","
                    Sa = Sa + Space(40 - Len(Sa)) + Str(Eji1) + ","
                    Sa = Sa + Space(55 - Len(Sa)) + Str(Bc1)
                    SwK.WriteLine(Sa)

                Next La
            Next Ig
            Exit Sub
        End If

    End Sub

    '------------------------------------------------------------------------------
    '　　ヤコビ法を利用した場合の固有値決定部分
    '------------------------------------------------------------------------------
    Private Sub EigenSet(ByVal nx As Integer)

        ' Fills Rmyu1(1..Mset) from the diagonal of Amatrix by repeated selection and leaves
        ' Amatrix unchanged. Is2 marks the entries already taken, and, as in DoubleQR, Is2(KA) = 0
        ' with KA = 0 only clears the spare slot 0.
        Dim Em1(), Silval2 As Double, Is2() As Integer, K0, L, L1, KA As Integer
        ' The Jacobi method picks from the whole converged diagonal 1..nx.
        L = NumMax
        If KindCalc = 0 Then L = nx
        ReDim Em1(L), Is2(L)
        If KindCalc = 0 Then
            ' For KindCalc 0, NumEJacobi records which diagonal index each chosen value came from.
            ' EVecCalc uses it to pick the matching column of Vmatrix.
            ReDim NumEJacobi(Mset)
            '<行列詳細型の計算>
            If KindOrder > 0 Then
                '固有値を小さい順に並べる
                For L1 = 1 To L
                    ' This branch takes the largest positive values first, and only values above 0
                    ' can be picked. Once none remain, KA stays 0, so both NumEJacobi and Rmyu1
                    ' receive 0.
                    Em1(L1) = Amatrix(L1, L1)
                Next L1
                For K0 = 1 To Mset
                    KA = 0 : Silval2 = 0.0#
                    For L1 = 1 To L
                        If Is2(L1) = 0 AndAlso Em1(L1) > Silval2 Then
                            Is2(KA) = 0 : Is2(L1) = 1 : KA = L1 : Silval2 = Em1(L1)
                        End If
                    Next L1
                    NumEJacobi(K0) = KA
                    Rmyu1(K0) = Silval2
                Next K0

                '振動数の大きい順に並べる。
            Else
                ' Here the diagonal is read bottom-up into Em1 and the smallest values are taken
                ' first, starting from a ceiling of 1.0E+16; no value at or above the ceiling is
                ' ever picked. NumEJacobi converts the position back, e.g. nx = 5 and KA = 2 give
                ' diagonal index 4.
                For L1 = 1 To L
                    KA = nx - L1 + 1
                    Em1(L1) = Amatrix(KA, KA)
                Next L1
                For K0 = 1 To Mset
                    KA = 0 : Silval2 = 1.0E+16
                    For L1 = 1 To L
                        If Is2(L1) = 0 AndAlso Em1(L1) < Silval2 Then
                            Is2(KA) = 0 : Is2(L1) = 1 : KA = L1 : Silval2 = Em1(L1)
                        End If
                    Next L1
                    NumEJacobi(K0) = nx - KA + 1
                    Rmyu1(K0) = Silval2
                Next K0
            End If

            '<一般行列、上ﾎﾚｽﾃｨｰ行列の計算>

        Else
            ' For KindCalc other than 0, only the first NumMax diagonal entries are searched,
            ' largest positive first, and no index map is kept.
            For L1 = 1 To L
                Em1(L1) = Amatrix(L1, L1)
            Next L1
            For K0 = 1 To Mset
                KA = 0 : Silval2 = 0.0#
                For L1 = 1 To L
                    If Is2(L1) = 0 AndAlso Em1(L1) > Silval2 Then
                        Is2(KA) = 0 : Is2(L1) = 1 : KA = L1 : Silval2 = Em1(L1)
                    End If
                Next L1
                Rmyu1(K0) = Silval2
            Next K0
        End If

    End Sub
    '------------------------------------------------------------------------------
    '　　一般２次代数方程式の因数分解の型決定
    '------------------------------------------------------------------------------
    Private Sub EigenSolve(ByVal bsum As Double, ByVal bpro As Double, _
                                 ByVal i1 As Integer)

        '複素数解の場合
        '実数解の場合
        Dim Ip1 As Integer, Dek As Double, Delta As Double, bs2 As Double
        ' Stores the two roots of μ² - bsum·μ + bpro = 0 at i1 and i1+1, so bsum is their sum and
        ' bpro their product. With real roots, the one of larger magnitude comes first: bsum = 5
        ' and bpro = 6 give 3 then 2, while bsum = -5 gives -3 then -2. A negative discriminant
        ' gives a conjugate pair, positive imaginary part first, e.g. bsum = 2 and bpro = 5 give
        ' 1+2i and 1-2i.
        Ip1 = i1 + 1
        bs2 = bsum / 2.0
        Delta = bsum * bsum - 4.0 * bpro
        If Delta >= 0.0 Then Dek = Math.Sqrt(Delta) Else Dek = Math.Sqrt(-Delta)
        Dek = Dek / 2.0 : Rmyu2(i1) = 0.0 : Rmyu2(Ip1) = 0.0
        If Delta >= 0.0 Then
            If bs2 >= 0.0 Then
                Rmyu1(i1) = bs2 + Dek  ' mu1
                Rmyu1(Ip1) = bs2 - Dek
            Else
                Rmyu1(i1) = bs2 - Dek
                Rmyu1(Ip1) = bs2 + Dek
            End If
        Else
            Rmyu1(i1) = bs2  '    mu1
            Rmyu1(Ip1) = bs2
            Rmyu2(i1) = Dek
            Rmyu2(Ip1) = -Dek
        End If

    End Sub

    '------------------------------------------------------------------------------
    '　　特性マトリックスの計算して，伝達マトリックスの計算をする
    '------------------------------------------------------------------------------
    Private Sub ElemMatrix(ByVal ie As Integer, ByVal istage As Integer)
        ' Builds NPrefer, which maps the element's local positions, counted by Mjo across both
        ' nodes, to global equation numbers. It then zeroes Ek, Em and Trans before TransMatrix
        ' and the CoeffMatrix routine are called, so no values from the previous element remain.
        Dim Mjo As Integer, L1 As Integer, NumA As Integer, L2 As Integer
        Dim KA As Integer, L0 As Integer

        '節点は横に並ぶ。  NN2(L,mo)テーブル:節点の順番 と節点の種類　 
        Mjo = 0
        For L1 = 1 To 2
            NumA = NNelem(ie, L1)
            'L2行の要素のとき
            If Ntype < 3 Then
                'L1番目の節点のとき
                L2 = Ndim * (Kcomp(NumA) - 1)
                ' For Ntype below 3, each node owns Ndim consecutive numbers, e.g. Ndim = 3 and
                ' Kcomp = 4 give 10, 11 and 12.
                For KA = 1 To Ndim
                    Mjo = Mjo + 1 : L2 = L2 + 1 : NPrefer(Mjo) = L2
                Next KA
            Else
                ' For Ntype 3 and above, each node takes six local slots numbered from Lr(node).
                ' Slots beyond NvarP of the node's Kcomp map to 0, e.g. NvarP = 4 leaves slots 5
                ' and 6 at 0, so the local positions stay fixed.
                L2 = Lr(NumA) - 1
                For L0 = 1 To 6
                    Mjo = Mjo + 1
                    L2 = L2 + 1
                    If L0 > NvarP(Kcomp(NumA)) Then NPrefer(Mjo) = 0 Else NPrefer(Mjo) = L2
                Next L0
            End If
        Next L1

        '要素マトリックスの初期化  Ek(N,N),Em(N,N)
        For NumA = 1 To Nvar
            For KA = 1 To Nvar
                Ek(NumA, KA) = 0.0!
                Em(NumA, KA) = 0.0!
                Trans(NumA, KA) = 0.0!
            Next KA
        Next NumA

        'subrt12 (トランスマトリックスを求める) Trans(N,N)を求める
        TransMatrix(ie)
        'subrt3  (要素特性マトリックスを求める) Ek(N,N),Em(N,N)を求める
        If Ntype >= 3 Then CoeffMatrix2(istage, ie) Else CoeffMatrix(istage, ie)

    End Sub

    '------------------------------------------------------------------------------
    '　　行列の掃き出し計算(Jacobi法と同じ計算をしている)
    '------------------------------------------------------------------------------
    Private Sub ElimCalc(ByVal k1 As Integer, ByVal k2 As Integer, ByVal nmatp As Integer)

        Dim K0 As Integer
        Dim Bkk As Double, bik As Double, Vjjvii As Double, cso As Double, sio As Double
        Dim Eam As Double
        ' Rotates rows k2 and k1 so that Bmatrix(k1,k2) becomes zero against the pivot
        ' Bmatrix(k2,k2). The rotation is skipped when that entry is already within Eam, which is
        ' the RateExe share of Epsa.
        Eam = Epsa * RateExe
        Bkk = Bmatrix(k2, k2) : bik = Bmatrix(k1, k2)
        If Math.Abs(bik) > Eam Then
            Vjjvii = Math.Sqrt(Bkk * Bkk + bik * bik)
            ' With pivot 3 and entry 4, r = 5, cos = 0.6 and sin = 0.8, so the pivot becomes 5 and
            ' the entry becomes -0.8·3 + 0.6·4 = 0.
            cso = Bkk / Vjjvii : sio = bik / Vjjvii
            ' Bmatrix is rotated only from column k2 to nmatp; columns before k2 are left as they
            ' are.
            For K0 = k2 To nmatp
                Bkk = Bmatrix(k2, K0) : bik = Bmatrix(k1, K0)
                Bmatrix(k2, K0) = cso * Bkk + sio * bik
                Bmatrix(k1, K0) = -sio * Bkk + cso * bik
            Next K0

            ' The Qmatrix rows receive the same rotation across all columns, so Qmatrix
            ' accumulates the product of the rotations applied.
            For K0 = 1 To nmatp
                Bkk = Qmatrix(k2, K0) : bik = Qmatrix(k1, K0)
                Qmatrix(k2, K0) = cso * Bkk + sio * bik
                Qmatrix(k1, K0) = -sio * Bkk + cso * bik
            Next K0
        End If

    End Sub

    '------------------------------------------------------------------------------
    '　　固有ベクトルを求める。
    '------------------------------------------------------------------------------
    Private Sub EVecCalc(ByVal n As Integer)

        ' For each selected eigenvalue, builds Amatrix, finds a vector in Evector, normalises it,
        ' measures its error with Verification and passes it to EVecOut. The two picture boxes
        ' show progress while this runs.
        Dim Sa, tim As String, L, n0, K0, L1, Kod, n2, NumVec As Integer
        Dim bc1, bc2, bc3, bc4 As Double, Mgna As Single
        Dim Grap1 As Graphics = PictureBox1.CreateGraphics()
        Dim Grap2 As Graphics = PictureBox2.CreateGraphics()
        Dim Font As Font = New Font("ＭＳ ゴシック", 9)
        Dim Fcolor As Brush = New SolidBrush(Color.Black)

        Sa = "" : tim = "固有ﾍﾞｸﾄﾙ計算中"
        Grap1.Clear(Color.White)
        Grap1.DrawString(tim, Font, Fcolor, 1, 1)
        Call TimCal(1, Sa) : tim = "経過時間" + Sa
        Grap2.Clear(Color.White)
        Grap2.DrawString(tim, Font, Fcolor, 1, 1)

        '<固有ベクトル計算>
        If KindEigen >= 2 Then
            NumVec = 2 * Mset
        Else
            NumVec = Mset : n0 = n
        End If
        ' Kod tracks complex pairs: 0 for a new value and 1 after EvecCalc2 has solved one. The
        ' partner value gets Kod = 2 and has no solve, normalisation or Verification; Kod is reset
        ' to 0 after output.
        Kod = 0
        For L = 1 To NumVec
            If L = 1 Then
                ReDim Evector(n)
            Else
                For L1 = 1 To n
                    Evector(L1) = 0.0#
                Next L1
            End If
            '<一般の場合(Kod) = 0>
            If KindEigen < 2 Then
                Kod = 0 : bc1 = Rmyu1(L)
                For K0 = 1 To Norder
                    For L1 = 1 To Norder
                        Amatrix(K0, L1) = 0.0#
                    Next L1
                Next K0

                ' Rebuilds RKmatb - λ·RMmatb as a dense matrix. Column L1 holds the packed entries
                ' Idiag(L1-1)+1..Idiag(L1), the last of which is the diagonal, so entry n2 sits at
                ' row L1 - (Idiag(L1) - n2). For example, Idiag(2) = 3 and Idiag(3) = 6 put
                ' entries 4, 5 and 6 at rows 1, 2 and 3 of column 3. Each entry is mirrored below
                ' the diagonal.
                For L1 = 1 To Norder
                    For n2 = Idiag(L1 - 1) + 1 To Idiag(L1)
                        K0 = L1 - (Idiag(L1) - n2)
                        bc2 = RKmatb(n2) - bc1 * RMmatb(n2)
                        Amatrix(K0, L1) = bc2
                        If L1 > K0 Then Amatrix(L1, K0) = bc2
                    Next n2
                Next L1

                ' With KindCalc 0 and KindBalance 0, the vector is Qmatrix times column
                ' NumEJacobi(L) of Vmatrix, and no elimination follows.
                If KindCalc = 0 And KindBalance = 0 Then
                    L1 = NumEJacobi(L)
                    For K0 = 1 To Norder
                        bc4 = 0.0#
                        For n2 = 1 To Norder
                            bc4 = bc4 + Qmatrix(K0, n2) * Vmatrix(n2, L1)
                        Next n2
                        Evector(K0) = bc4
                    Next K0
                End If
                '<複素固有ベクトルの計算>1. 反復ベクトル初期化
            Else
                If Kod = 0 Then
                    bc1 = Rmyu1(L) : bc2 = Rmyu2(L)
                    ' A real value λ in a complex run uses λ·Cmatb + RKmatb + λ²·RMmatb over
                    ' Norder rows. A value with a nonzero imaginary part goes to EvecCalc2 instead
                    ' and is handled over length n.
                    If bc2 = 0.0# Then
                        Kod = 0 : bc3 = bc1 * bc1
                        For K0 = 1 To Norder
                            For L1 = 1 To Norder
                                Amatrix(K0, L1) = 0.0#
                            Next L1
                        Next K0

                        For L1 = 1 To Norder
                            For n2 = Idiag(L1 - 1) + 1 To Idiag(L1)
                                K0 = L1 - (Idiag(L1) - n2)
                                bc4 = bc1 * Cmatb(n2) + RKmatb(n2) + bc3 * RMmatb(n2)
                                Amatrix(K0, L1) = bc4
                                If L1 > K0 Then Amatrix(L1, K0) = bc4
                            Next n2
                        Next L1
                        n0 = Norder
                    Else
                        Kod = 1 : EvecCalc2(bc1, bc2) : n0 = n
                    End If
                    '<複素固有ベクトルの計算>２．変数の値の代入
                ElseIf Kod = 1 Then
                    Kod = 2
                End If
            End If

            ' K0 is reused here as a flag that is set when Evector still has to be found by
            ' elimination.
            If Kod < 2 Then
                K0 = 0
                Select Case KindEigen
                    Case 2
                        If bc2 = 0.0# Then K0 = 1
                    Case Else
                        If KindCalc > 0 Or KindBalance > 0 Then K0 = 1
                End Select

                ' Fixing component 1 at 1 removes the free scale of the singular system. Column 1
                ' then moves to the right-hand side as -Amatrix(K0,1) for rows 2..n0 and is
                ' cleared. If Amatrix(1,1) is nonzero and Amatrix(2,1) is zero, rows 1 and 2 are
                ' swapped first, so the right-hand side in row 2 is not zero.
                If K0 > 0 Then
                    Evector(1) = 1.0#
                    If (Amatrix(1, 1) <> 0.0# And Amatrix(2, 1) = 0.0#) Then
                        For L1 = 1 To n0
                            bc4 = Amatrix(2, L1)
                            Amatrix(2, L1) = Amatrix(1, L1) : Amatrix(1, L1) = bc4
                        Next L1

                    End If
                    For K0 = 2 To n0
                        Evector(K0) = -Amatrix(K0, 1)
                        Amatrix(K0, 1) = 0.0#
                    Next K0
                    GausCalc(n0)
                End If
                EVecNormal(n0)
                '規準化誤差計算 Sub_ERROR()(ほとんど計算時間を消費しない)
                Verification(L, n0, Mgna)
            End If

            '<規準化誤差を出力>
            ZError(L) = Mgna
            ' When Kod = 2, Mgna carries over from the previous mode, so the partner of a complex
            ' pair records the same ZError.
            Application.DoEvents()
            'Ubs_EVCOUT(３つの要素をファイルに出力する)　　固有ベクトルを出力
            EVecOut(Kod, L)
            If Kod = 2 Then Kod = 0

        Next L

        Grap1.Dispose()
        Grap2.Dispose()
        Font.Dispose()
        Fcolor.Dispose()

    End Sub


    '------------------------------------------------------------------------------
    '　　複素数固有ベクトルを計算する
    '------------------------------------------------------------------------------
    Private Sub EvecCalc2(ByVal alp As Double, ByVal bet As Double)

        'alfa, beta <- bc1, bc2
        Dim Sa, tim As String, Gwk2() As Double, n0, K0, L1, L2, Nb As Integer
        ' Finds the eigenvector for λ = alp + i·bet in real arithmetic, storing x in
        ' Evector(1..Norder) and y in Evector(Norder+1..2·Norder). bc1 and bc2 are the real and
        ' imaginary parts of λ². The real part R goes to TKmatb for Solver1, and the imaginary
        ' part B = bet·Cmatb + bc2·RMmatb is built densely.
        Dim Kstart, Kend, Klast As Integer, bc1, bc2, bc3, bc4 As Double
        Dim Grap1 As Graphics = PictureBox1.CreateGraphics()
        Dim Grap2 As Graphics = PictureBox2.CreateGraphics()
        Dim Font As Font = New Font("ＭＳ ゴシック", 9)
        Dim Fcolor As Brush = New SolidBrush(Color.Black)
        ReDim Gwk2(Norder)

        Sa = "" : tim = "複素数固有ﾍﾞｸﾄﾙ計算中"
        Grap1.Clear(Color.White)
        Grap1.DrawString(tim, Font, Fcolor, 1, 1)
        Call TimCal(1, Sa) : tim = "経過時間" + Sa
        Grap2.Clear(Color.White)
        Grap2.DrawString(tim, Font, Fcolor, 1, 1) : Sa = ""
        n0 = 2 * Norder
        bc1 = alp * alp - bet * bet : bc2 = 2.0 * alp * bet
        Dim n5 As Integer
        For n5 = 1 To NumEff
            TKmatb(n5) = bc1 * RMmatb(n5) + alp * Cmatb(n5) + RKmatb(n5)
        Next n5
        Solver1(Norder)
        '２. 計算する
        '連立方程式の行列表示のための部分
        For L1 = 1 To Norder
            For L2 = 1 To n0
                Amatrix(L1, L2) = 0.0#
            Next L2
        Next L1

        ' In the band assembly, Nb = Idiag(K0) - (K0 - L1) is the packed index of (L1,K0), and it
        ' is used only if it lies within column K0's stored height. For example, Idiag(3) = 6 and
        ' Idiag(4) = 9 give Nb = 7 for (2,4), which is kept, and 6 for (1,4), which stays 0.
        For L1 = 1 To Norder
            Kend = L1 + Mband - 1
            If Kend > Norder Then Kend = Norder
            For K0 = L1 To Kend
                Nb = Idiag(K0) - (K0 - L1)
                If Nb > Idiag(K0 - 1) Then
                    bc3 = bet * Cmatb(Nb) + bc2 * RMmatb(Nb)
                    Amatrix(L1, K0) = bc3
                    If K0 > L1 Then Amatrix(K0, L1) = bc3
                End If
            Next K0
        Next L1

        ' Each column of B passes through Solver2, and the result W is stored in the right half,
        ' so the left half can then be replaced by B·W.
        For K0 = 1 To Norder
            For L1 = 1 To Norder
                Gwk2(L1) = Amatrix(L1, K0)
            Next L1
            Solver2(Mband, Norder, Gwk2)
            For L1 = 1 To Norder
                Amatrix(L1, Norder + K0) = Gwk2(L1)
            Next L1
        Next K0
        For L1 = 1 To Norder
            tim = "行列掛け算  i=" + LTrim(Str(L1)) + "  "
            Call TimCal(1, Sa) : tim = tim + Sa
            Grap2.Clear(Color.White) : Grap2.DrawString(tim, Font, Fcolor, 1, 1)
            Application.DoEvents()

            For K0 = 1 To Norder
                Gwk2(K0) = Amatrix(L1, K0)
            Next K0
            ' Kstart and Klast bound the nonzero part of row L1 to shorten the product. An
            ' all-zero row still sums to 0 because every term is skipped.
            For K0 = 1 To Norder
                If Gwk2(K0) <> 0.0# Then Kstart = K0 : Exit For
            Next K0
            For K0 = Norder To 1 Step -1
                If Gwk2(K0) <> 0.0# Then Klast = K0 : Exit For
            Next K0
            For K0 = 1 To Norder
                bc3 = 0.0#
                For L2 = Kstart To Klast
                    If Gwk2(L2) <> 0.0# Then bc3 = bc3 + Gwk2(L2) * Amatrix(L2, Norder + K0)
                Next L2
                Amatrix(L1, K0) = bc3
            Next K0
        Next L1

        For L1 = 1 To Norder
            For K0 = 1 To Norder
                Amatrix(L1, Norder + K0) = 0.0#
            Next K0
        Next L1

        For L1 = 1 To Norder
            Kend = L1 + Mband - 1
            If Kend > Norder Then Kend = Norder
            For K0 = L1 To Kend
                Nb = Idiag(K0) - (K0 - L1)
                If Nb > Idiag(K0 - 1) Then
                    bc3 = alp * Cmatb(Nb) + RKmatb(Nb) + bc1 * RMmatb(Nb)
                    Amatrix(L1, Norder + K0) = bc3
                    If K0 > L1 Then Amatrix(K0, Norder + L1) = bc3
                End If
            Next K0
        Next L1

        ' The left block now holds B·W + R. For (R + iB)(x + iy) = 0, substituting y = -R⁻¹Bx
        ' gives (R + BR⁻¹B)x = 0, which has the same form; x is solved below with x1 = 1.
        For L1 = 1 To Norder
            For K0 = 1 To Norder
                Amatrix(L1, K0) = Amatrix(L1, K0) + Amatrix(L1, Norder + K0)
            Next K0
        Next L1

        Evector(1) = 1.0#
        If (Amatrix(1, 1) <> 0.0# And Amatrix(2, 1) = 0.0#) Then
            For K0 = 1 To Norder
                bc3 = Amatrix(2, K0)
                Amatrix(2, K0) = Amatrix(1, K0) : Amatrix(1, K0) = bc3
            Next K0
        End If

        For L1 = 2 To Norder
            Evector(L1) = -Amatrix(L1, 1)
            Amatrix(L1, 1) = 0.0#
        Next L1

        GausCalc(Norder)
        '２. 第一段の掃き出し計算
        For L1 = 1 To Norder
            For K0 = 1 To n0
                Amatrix(L1, K0) = 0.0#
            Next K0
        Next L1

        For L1 = 1 To Norder
            Kend = L1 + Mband - 1
            If Kend > Norder Then Kend = Norder
            For K0 = L1 To Kend
                Nb = Idiag(K0) - (K0 - L1)
                If Nb > Idiag(K0 - 1) Then
                    bc3 = bet * Cmatb(Nb) + bc2 * RMmatb(Nb)
                    Amatrix(L1, K0) = bc3
                    If K0 > L1 Then Amatrix(K0, L1) = bc3
                End If
            Next K0
        Next L1

        ' B is rebuilt and passed through Solver2 again because the left half was overwritten. y
        ' is then -W·x.
        For K0 = 1 To Norder
            For L1 = 1 To Norder
                Gwk2(L1) = Amatrix(L1, K0)
            Next L1
            Solver2(Mband, Norder, Gwk2)
            For L1 = 1 To Norder
                Amatrix(L1, Norder + K0) = Gwk2(L1)
            Next L1
        Next K0
        For L1 = 1 To Norder
            bc4 = 0.0#
            For K0 = 1 To Norder
                bc4 = bc4 + Amatrix(L1, Norder + K0) * Evector(K0)
            Next K0
            Evector(Norder + L1) = -bc4
        Next L1

        '３. LU法を実施
        For L1 = 1 To 2
            For K0 = 1 To n0
                Amatrix(L1, K0) = 0.0#
            Next K0
            Kend = L1 + Mband - 1
            If Kend > Norder Then Kend = Norder
            For K0 = L1 To Kend
                Nb = Idiag(K0) - (K0 - L1)
                If Nb > Idiag(K0 - 1) Then
                    Amatrix(L1, K0) = alp * Cmatb(Nb) + RKmatb(Nb) + bc1 * RMmatb(Nb)
                    Amatrix(L1, Norder + K0) = -bet * Cmatb(Nb) - bc2 * RMmatb(Nb)
                End If
            Next K0
        Next L1

        Amatrix(2, 1) = Amatrix(1, 2) : Amatrix(2, Norder + 1) = Amatrix(1, Norder + 2)
        If (Amatrix(1, 1) <> 0.0# And Amatrix(2, 1) = 0.0#) Then
            For K0 = 1 To n0
                Amatrix(1, K0) = Amatrix(2, K0)
            Next K0
        End If

        Grap1.Dispose() : Grap2.Dispose()
        Font.Dispose() : Fcolor.Dispose()
    End Sub

    '------------------------------------------------------------------------------
    '　　規準化部分
    '------------------------------------------------------------------------------
    Private Sub EVecNormal(ByVal n As Integer)

        ' Scales Evector(1..n) to unit Euclidean length and keeps its sign, e.g. (3, 4) becomes
        ' (0.6, 0.8). An all-zero vector gives 0/0, which is NaN in Double arithmetic.
        Dim sum, sum1 As Double, L As Integer
        sum = 0.0#
        For L = 1 To n
            sum = sum + Evector(L) * Evector(L)
        Next L
        sum1 = Math.Sqrt(sum)
        For L = 1 To n
            Evector(L) = Evector(L) / sum1
        Next L

    End Sub

End Class
