' Runs one eigenvalue analysis when the form loads and writes the results to a file.
' Bars3VCal3_Load builds the matrices, reduces the problem to a standard matrix, can balance it,
' and picks a solver by KindCalc. It then calls ResFileU and EVecCalc, closes the SwK writer and
' shows up to ten frequencies. ResFileU opens SwK on Fy, and Verification also writes to it, so
' SwK must stay open until the END line. The skyline routines share TKmatb, RKmatb and RMmatb,
' where Idiag(k) is the position of diagonal k and entry (i, k), i ≤ k, sits at Idiag(k) − k + i.
Option Strict Off
Option Explicit On
Partial Public Class Bars3VCal3

    '  固有円振動数の求解及び結果の出力
    '  ＜＜ＭＫ型固有値解析の結果＞＞

    Private Sub ResFileU()

        Dim Separator, NewRecord As String
        Dim ss, ss1 As String

        ' Opens Fy with an overwriting StreamWriter and leaves it open, because EigenOut and later
        ' output follow and Bars3VCal3_Load closes it after the END line.
        SwK = New System.IO.StreamWriter(Fy)

        ' KindEigen 0 is labelled MK; any other value is labelled MCK, with the wanted count given
        ' as pairs.
        If KindEigen = 0 Then
            ss = "ＭＫ型"
            ss1 = "数"
        Else
            ss = "ＭＣＫ型"
            ss1 = "対の数"
        End If

        NewRecord = "＜＜" & ss & "固有値解析の結果＞＞"
        SwK.WriteLine(NewRecord)
        SwK.WriteLine(Title)

        NewRecord = "［入力データファイル］," & Fm
        SwK.WriteLine(NewRecord)


        Select Case KindCalc
            Case 0 : NewRecord = "ヤコビ法"
            Case 1 : NewRecord = "ランチョス法"
            Case 2 : NewRecord = "ハウスホルダー法"
            Case 3 : NewRecord = "アーノルディ法"
            Case 4
        End Select
        NewRecord = "計算方法：" & NewRecord
        SwK.WriteLine(NewRecord)

        If KindOrder > 0 Then
            NewRecord = "固有値の大きい順の" & ss1
        Else
            NewRecord = "固有値の小さい順の" & ss1

        End If
        NewRecord = NewRecord & "," & Str(Mset)
        SwK.WriteLine(NewRecord)

        NewRecord = "＜パラメーター条件＞"
        If KindAuto > 0 Then
            NewRecord = NewRecord & "自動設定"
        Else
            NewRecord = NewRecord & "ユーザー指定"
        End If
        SwK.WriteLine(NewRecord)

        NewRecord = "バランス処理１回当りのループ回数," & Str(NBalance)
        SwK.WriteLine(NewRecord)

        NewRecord = "初期のバランス処理の有無," & Str(KindBalance)
        SwK.WriteLine(NewRecord)

        ' Kmax is left out for Lanczos because Bars3VCal3_Load overwrites it with 2·NumL² before
        ' the Jacobi pass.
        If KindCalc <> 1 Then
            NewRecord = "繰り返し計算の最大回数," & Str(Kmax)
            SwK.WriteLine(NewRecord)
        End If

        NewRecord = "要素のゼロ消去の打切り誤差率," & Str(RateEps)
        SwK.WriteLine(NewRecord)

        If KindEigen = 2 Then
            NewRecord = "消去計算実施の基準比率（対打切り誤差率）"
            NewRecord = NewRecord & "," & Str(RateExe)
            SwK.WriteLine(NewRecord)
        End If

        ' NumLmax is written for Lanczos and Arnoldi only, KaddBalance for Arnoldi only, and EpsT
        ' for Lanczos only.
        If KindCalc = 1 Or KindCalc = 3 Then
            NewRecord = "小行列の最大次数," & Str(NumLmax)
            SwK.WriteLine(NewRecord)
        End If

        If KindCalc = 3 Then
            NewRecord = "小行列のバランス処理回数," & Str(KaddBalance)
            SwK.WriteLine(NewRecord)
        End If

        If KindCalc = 1 Then
            NewRecord = "ベクトル再直交化の基準比率," & Str(EpsT)
            SwK.WriteLine(NewRecord)
        End If

        Separator = "-------------------------------------------------------"
        SwK.WriteLine(Separator)

        NewRecord = "Ｍ行列要素の最大値," & Str(RMmax)
        SwK.WriteLine(NewRecord)

        If KindEigen > 0 Then
            NewRecord = "Ｃ行列要素の最大値," & Str(Cmax)
            SwK.WriteLine(NewRecord)
        End If
        NewRecord = "Ｋ行列要素の最大値," & Str(RKmax)
        SwK.WriteLine(NewRecord)
        SwK.WriteLine(Separator)

        ' EigenOut reports the computed values, so ResFileU must run after the solver.
        EigenOut()

        SwK.WriteLine(Separator)

    End Sub


    ''' <summary>
    ''' Ranks the Npoint nodes by the coordinate chosen in kbuf(1) (1 = X, 2 = Y, 3 = Z). After
    ''' sorting, ncbuf(r) holds the node at rank r, MiniSort2 then refines that order, and the last
    ''' loop inverts it into kcbuf. For example, if node 3 has the smallest key, ncbuf(1) = 3 and
    ''' kcbuf(3) = 1.
    ''' </summary>
    Private Sub ShellSort2(ByVal kbuf() As Integer, ByRef kcbuf() As Integer, _
          ByVal xbuf() As Single, ByVal ybuf() As Single, ByVal zbuf() As Single)

        Dim ni, i, kcod As Integer
        Dim ncbuf() As Integer
        ReDim ncbuf(Npoint)
        Dim work() As Single
        ReDim work(Npoint)

        kcod = kbuf(1)
        Select Case kcod
            Case 1
                For i = 1 To Npoint
                    ncbuf(i) = i
                    work(i) = Xdata(i)
                Next i
            Case 2
                For i = 1 To Npoint
                    ncbuf(i) = i
                    work(i) = Ydata(i)
                Next i
            Case 3
                For i = 1 To Npoint
                    ncbuf(i) = i
                    work(i) = Zdata(i)
                Next i
        End Select

        Call ShellSortStd(Npoint, ncbuf, work)
        Call MiniSort2(kbuf, ncbuf, work, xbuf, ybuf, zbuf)

        For i = 1 To Npoint
            ni = ncbuf(i)
            kcbuf(ni) = i
        Next i

    End Sub


    ''' <summary>
    ''' Sorts work(1..nx) ascending in place by Shell's method and applies each move to nsort as
    ''' well. The gap halves each pass, so nx = 5 uses gaps 2 then 1. Because equal keys are also
    ''' shifted (&gt;=), ties can be reordered. With nx ≤ 1 nothing happens.
    ''' </summary>
    Private Sub ShellSortStd(ByVal nx As Integer, ByRef nsort() As Integer, ByRef work() As Single)

        Dim j, k, m, n As Integer

        n = nx
        Do While n > 1
            n = n \ 2

            For j = n + 1 To nx
                Dim wk As Single
                wk = work(j)
                m = nsort(j)
                k = j - n
                Do While work(k) >= wk
                    work(k + n) = work(k)
                    nsort(k + n) = nsort(k)
                    k = k - n
                    ' Stops at the front of the gap chain, so wk lands at k + n, the first slot of
                    ' that chain.
                    If k <= 0 Then Exit Do
                Loop
                work(k + n) = wk
                nsort(k + n) = m
            Next j
        Loop

    End Sub


    ''' <summary>
    ''' Factors the symmetric skyline matrix TKmatb in place into Uᵀ·D·U. Off-diagonal entries
    ''' become U(i, k) and diagonals become D(k). For each row kj of column k, it sums U(m,
    ''' k)·D(m)·U(m, kj) over the rows the two columns share, below kj. Column 1 needs no work. A
    ''' zero D(kj) causes Double division by zero, which gives infinities rather than an error.
    ''' </summary>
    Private Sub Solver1(ByVal nx As Integer)

        Dim k, kii, m, mi, kj, kk, k1, mj, mk, kb, k0, ki As Integer
        Dim mc, ml As Integer
        Dim ZK As Double
        Dim time1 As String
        Dim timeN As String

        Dim gh As Graphics = Me.PictureBox2.CreateGraphics
        Dim f As New Font("ＭＳ ゴシック", 9)
        Dim b As Brush = New SolidBrush(Color.Black)

        time1 = ""
        TimCal(1, time1)
        timeN = "ｿﾙﾊﾞｰ1 計算中   " & time1
        gh.Clear(Color.White)
        gh.DrawString(timeN, f, b, 1.0!, 1.0!)

        Dim n10, n10m As Single
        ' Progress is redrawn about every tenth column; for example, nx = 100 gives n10 = 9.999,
        ' and the counter falls below zero after ten columns.
        n10 = nx / 10 - 0.001
        n10m = n10

        Application.DoEvents()

        mc = 0
        For k = 2 To nx
            mi = Idiag(k) - k
            ' k0 is the first stored row of column k, whose height is Idiag(k) − Idiag(k − 1).
            k0 = Idiag(k - 1) - mi + 1
            For kj = k0 To k
                ZK = 0.0
                kk = Idiag(kj) - kj
                mj = 1
                If kj > 1 Then
                    ' mj is the first stored row of column kj; only rows present in both columns
                    ' contribute.
                    mj = Idiag(kj - 1) - kk + 1
                End If
                mk = k0
                If mj > k0 Then
                    mk = mj
                End If
                kb = mi + kj
                ml = kj - 1
                For m = mk To ml
                    If mk <= ml Then
                        kii = mi + m
                        ki = Idiag(m)
                        k1 = kk + m
                        ZK = ZK + TKmatb(kii) * TKmatb(ki) * TKmatb(k1)
                    End If
                Next m
                ' The diagonal becomes D(k). Off-diagonals are divided by D(kj), which is already
                ' final because column kj < k was finished earlier.
                If kj = k Then
                    k1 = mi + k
                    TKmatb(k1) = TKmatb(k1) - ZK
                Else
                    mj = Idiag(kj)
                    TKmatb(kb) = (TKmatb(kb) - ZK) / TKmatb(mj)
                End If
            Next kj

            n10m = n10m - 1.0!
            If n10m <= 0 Then
                timeN = "ｿﾙﾊﾞｰ1  k=" & Str(m) & "  "
                TimCal(1, time1)
                timeN = timeN & time1
                gh.Clear(Color.White)
                gh.DrawString(timeN, f, b, 1.0!, 1.0!)
                n10m = n10
            End If

            ' Lets the window process messages once every 1000 columns during long factorizations.
            If mc < 999 Then
                mc = mc + 1
            Else
                Application.DoEvents()
                mc = 0
            End If
        Next k

        gh.Dispose()
        f.Dispose()
        b.Dispose()

    End Sub


    ''' <summary>
    ''' Solves TKmatb·x = buf in place with Solver1's factors, in three steps: forward substitution
    ''' with unit Uᵀ, division by each D(k), then back substitution with U. The back step scans only
    ''' columns k+1 to k+mh, so mh must be at least the largest column height minus one.
    ''' </summary>
    Private Sub Solver2(ByVal mh As Integer, ByVal nx As Integer, ByRef buf() As Double)

        Dim kd, mdi, kj, km, kik, k1, k As Integer
        Dim ZK As Double
        Dim time1 As String
        Dim timeN As String

        Dim gh As Graphics = Me.PictureBox2.CreateGraphics
        Dim f As New Font("ＭＳ ゴシック", 9)
        Dim b As Brush = New SolidBrush(Color.Black)

        time1 = ""
        TimCal(1, time1)
        timeN = "ｿﾙﾊﾞｰ2 計算中   " & time1
        gh.Clear(Color.White)
        gh.DrawString(timeN, f, b, 1.0!, 1.0!)

        Application.DoEvents()

        For k1 = 2 To nx
            ZK = 0.0
            kd = Idiag(k1) - k1
            mdi = Idiag(k1 - 1) - kd + 1
            kik = k1 - 1
            If mdi <> k1 Then
                For kj = mdi To kik
                    km = kd + kj
                    ZK = ZK + TKmatb(km) * buf(kj)
                Next kj
            End If
            buf(k1) = buf(k1) - ZK
        Next k1

        For k1 = 1 To nx
            km = Idiag(k1)
            buf(k1) = buf(k1) / TKmatb(km)
        Next k1

        For k = nx - 1 To 1 Step -1
            mdi = k + 1
            kik = mdi + mh - 1
            If kik > nx Then kik = nx
            ZK = 0.0
            For kj = mdi To kik
                ' k1 is the first stored row of column kj. For example, Idiag(kj−1) = 10,
                ' Idiag(kj) = 13 and kj = 6 give k1 = 4, and row k = 5 is then read at Idiag(6) −
                ' 6 + 5 = 12.
                k1 = Idiag(kj - 1) - Idiag(kj) + kj + 1
                If k1 <= k Then
                    km = Idiag(kj) - kj + k
                    ZK = ZK + TKmatb(km) * buf(kj)
                End If
            Next kj
            buf(k) = buf(k) - ZK
        Next k

        gh.Dispose()
        f.Dispose()
        b.Dispose()

    End Sub


    ''' <summary>
    ''' Adds each spring to RKmatb. A spring with second node 0 adds Cspring(kt, 1..3) to its node's
    ''' three diagonals. Any other spring acts along the line between its nodes, with cosines c from
    ''' CosCalc2 and stiffness k = Cspring(kt, 1). It adds k·ci·cj to each node's own block and
    ''' subtracts it from the coupling block. A node's three equations are taken as consecutive,
    ''' starting after Ndim·(Kcomp − 1) when Ntype &lt; 3 and after Lr − 1 otherwise.
    ''' </summary>
    Private Sub SpringSet()

        Dim PQ1() As Single, PQ2() As Single
        Dim Cos() As Single, p1() As Single, p2() As Single

        ReDim Cos(3)
        ReDim p1(3), p2(3), PQ1(3), PQ2(3)

        Dim ie, je, kt, ne, my As Integer
        Dim k, kr, kp, ME1, ND1, N11 As Integer
        For kt = 1 To Nspring
            If KPspring(kt, 2) = 0 Then
                If Ntype < 3 Then
                    ND1 = Ndim * (Kcomp(KPspring(kt, 1)) - 1)
                Else
                    ND1 = Lr(KPspring(kt, 1)) - 1
                End If

                For ie = 1 To 3
                    ' A spring with no second node adds Cspring per direction to the diagonal
                    ' only.
                    ND1 = ND1 + 1
                    N11 = Idiag(ND1)
                    RKmatb(N11) = RKmatb(N11) + Cspring(kt, ie)
                Next ie
            Else
                ' ﾊﾞﾈ要素
                ne = KPspring(kt, 1)
                my = KPspring(kt, 2)
                p1(1) = Xdata(ne)
                p1(2) = Ydata(ne)
                p1(3) = Zdata(ne)
                p2(1) = Xdata(my)
                p2(2) = Ydata(my)
                p2(3) = Zdata(my)

                CosCalc2(p1, p2, Cos)

                For ie = 1 To 3
                    PQ1(ie) = Cspring(kt, 1) * Cos(ie)
                    PQ2(ie) = Fspring(kt, 1) * Cos(ie)
                Next ie

                If Ntype < 3 Then
                    ne = Ndim * (Kcomp(ne) - 1)
                    my = Ndim * (Kcomp(my) - 1)
                Else
                    ne = Lr(ne) - 1
                    my = Lr(my) - 1
                End If

                For ME1 = 1 To 2
                    If ME1 = 1 Then ND1 = ne Else ND1 = my
                    For ie = 1 To 3
                        ND1 = ND1 + 1
                        N11 = Idiag(ND1)
                        RKmatb(N11) = RKmatb(N11) + PQ1(ie) * Cos(ie)
                        If ie < 3 Then
                            For je = ie + 1 To 3
                                ' kp is the equation for direction je on the same node; only je >
                                ' ie is written because the lower half is not stored.
                                kp = ND1 + je - ie
                                k = Idiag(kp) - kp + ND1
                                RKmatb(k) = RKmatb(k) + PQ1(ie) * Cos(je)
                            Next je
                        End If

                        ' Only the upper triangle is stored, so the cross-node block is written
                        ' once, from the lower-numbered node, and subtracted, where the same-node
                        ' terms are added.
                        If ME1 = 1 And ne < my Then
                            For je = 1 To 3
                                kr = my + je
                                ' Entry (ND1, my + je) lies above the diagonal of column my + je;
                                ' for example, ne = 0 and my = 6 put the coupling terms in rows
                                ' 1–3 of columns 7–9.
                                kp = Idiag(kr) - kr + ND1
                                RKmatb(kp) = RKmatb(kp) -
                                                PQ1(ie) * Cos(je)
                            Next je
                        ElseIf ME1 = 2 And my < ne Then
                            For je = 1 To 3
                                kr = ne + je
                                kp = Idiag(kr) - kr + ND1
                                RKmatb(kp) = RKmatb(kp) -
                                                PQ1(ie) * Cos(je)
                            Next je
                        End If
                    Next ie
                Next ME1
            End If
        Next kt

    End Sub


    ''' <summary>
    ''' Adds the element matrices Ek and Em into RKmatb and RMmatb. NPrefer maps each of the Nvar
    ''' local variables to a global equation, and values ≤ 0 are skipped. Only mdi ≥ m1 is read, so
    ''' the element matrices are taken as symmetric. The smaller global number becomes the row; for
    ''' example, NPrefer values 5 and 3 store at Idiag(5) − 2.
    ''' </summary>
    Private Sub StoreS()

        Dim kd, mdi As Integer
        Dim k1, k2 As Integer
        Dim m1 As Integer
        Dim kc As Integer
        Dim N11 As Integer
        For m1 = 1 To Nvar
            kd = NPrefer(m1)
            If kd > 0 Then
                For mdi = m1 To Nvar
                    k2 = NPrefer(mdi)
                    If k2 > 0 Then
                        If kd <= k2 Then
                            k1 = kd
                            kc = k2
                        Else
                            k1 = k2
                            kc = kd
                        End If
                        N11 = Idiag(kc) - kc + k1
                        RKmatb(N11) = RKmatb(N11) + Ek(m1, mdi)
                        RMmatb(N11) = RMmatb(N11) + Em(m1, mdi)
                    End If
                Next mdi
            End If
        Next m1

    End Sub


    ''' <summary>
    ''' Builds Trans for bar ie from a 3×3 block whose rows come from CosXBar, CosYBar and CosZBar.
    ''' The block is copied down the diagonal twice, or four times when Ntype &gt; 1. Off-diagonal
    ''' blocks of Trans keep their earlier values.
    ''' </summary>
    Private Sub TransMatrix(ByVal ie As Integer)

        Dim i, j As Integer
        Dim c As Single
        Dim TR(3, 3) As Single

        ' 配列Transの値を設定する

        For i = 1 To 3
            For j = 1 To 3
                Select Case i
                    Case 1
                        c = CosXBar(ie, j)
                    Case 2
                        c = CosYBar(ie, j)
                    Case 3
                        c = CosZBar(ie, j)
                End Select
                TR(i, j) = c
            Next j
        Next i

        For i = 1 To 3
            For j = 1 To 3
                c = TR(i, j)
                Trans(i, j) = c
                Trans(i + 3, j + 3) = c
                If Ntype > 1 Then
                    Trans(i + 6, j + 6) = c
                    Trans(i + 9, j + 9) = c
                End If
            Next j
        Next i

    End Sub


    ''' <summary>
    ''' Divides the first row of Amatrix times Evector by that row's largest absolute element,
    ''' returns the ratio in z4 and writes it with the divisor to SwK, which must be open. For
    ''' KindEigen 1 the vector number is 2·kk − 1, matching the paired list. An all-zero row gives a
    ''' Single NaN rather than an error.
    ''' </summary>
    Private Sub Verification(ByVal kk As Integer,
                                     ByVal nx As Integer,
                                         ByRef z4 As Single)

        Dim ns, i As Integer
        Dim CZS1, CZS2, ZEL2 As Single
        Dim e6 As String
        Dim NewRecord As String

        CZS1 = 0.0
        CZS2 = 0.0
        For i = 1 To nx
            ZEL2 = Amatrix(1, i)
            CZS1 = CZS1 + ZEL2 * Evector(i)
            ZEL2 = Math.Abs(ZEL2)
            If ZEL2 > CZS2 Then CZS2 = ZEL2
        Next i

        If KindEigen = 1 Then
            ns = 2 * kk - 1
        Else
            ns = kk
        End If

        z4 = CZS1 / CZS2
        e6 = Str(z4) & ","
        ' Pads the ratio to 15 characters so the divisor lines up as a second column.
        e6 = e6 & Space(15 - Len(e6)) & Str(CZS2)
        NewRecord = "＜固有ベクトル＞  No.," & Str(ns)
        SwK.WriteLine(NewRecord)
        SwK.WriteLine("検証誤差比、基準要素絶対値")
        SwK.WriteLine(e6)

    End Sub


    ''' <summary>
    ''' Shows the form first so progress can be drawn on PictureBox2, then runs the analysis and
    ''' closes the form once the summary box is dismissed.
    ''' </summary>
    Private Sub Bars3VCal3_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim NewRecord As String
        Dim Record1 As String
        Dim Record2 As String
        Dim Time1 As String
        Dim i, n1, n10 As Integer
        Dim Mf, Mh As Integer

        Dim gr As Graphics = Me.PictureBox1.CreateGraphics
        Dim gh As Graphics = Me.PictureBox2.CreateGraphics
        Dim f As New Font("ＭＳ ゴシック", 9)
        Dim br As Brush = New SolidBrush(Color.Black)

        Me.Show()
        CalcRes = ""

        Crate = 1.0E-03

        Time1 = ""
        TimCal(0, Time1)
        Record2 = "計算開始   " & Time1
        gh.Clear(Color.White)
        gh.DrawString(Record2, f, br, 1.0!, 1.0!)

        Label1.Text = "計算実施中！"
        Label2.Text = "しばらくお待ちください。"
        Refresh()

        ReDim CosXBar(Nelem, 3), CosZBar(Nelem, 3)
        ReDim RlenBar(Nelem)
        CosCalc()
        MatrixMake()
        InitialSet()

        ' KindEigen 0 and 1 work at order Norder with Mset wanted values; KindEigen 2 works at
        ' order NN with 2·Mset values.
        If KindEigen < 2 Then
            Mf = Norder
            Mh = Mset
            Call Cholesky()
            Call AmatSet()
        Else
            Mf = NN
            Mh = 2 * Mset
            Call AmatSet2()
        End If

        ' The working size is twice the wanted count but is capped at NumL for Lanczos and
        ' Arnoldi; for example, Mh = 20 and NumL = 30 give 30.
        NumMax = 2 * Mh

        If KindCalc = 1 Or KindCalc = 3 Then
            If NumMax > NumL Then
                NumMax = NumL
            End If
        End If

        ReDim Efreq(Mh)       ' 固有円振動数の格納エリア

        If KindBalance > 0 Then
            If KindCalc < 2 Then
                Call BalanceS(Mf)              ' 対角化
            ElseIf KindCalc = 2 Then
                Call Balance2H(Mf)             ' 対角化
            Else
                Call Balance2(Mf)              ' 対角化
            End If
        End If

        Application.DoEvents()

        Select Case KindCalc
            Case 0
                Call JacobiCalc(Mf)
                Call EigenSet(Mf)
            Case 1
                Call Lanczos(Mf)
                ' Kmax is reset for the Jacobi pass at order NumL, which is why ResFileU leaves
                ' Kmax out for this method.
                Kmax = 2 * NumL * NumL
                Call JacobiCalc(NumL)
                Call EigenSet(NumL)
            Case 2
                Call Householder(Mf)
                Call DoubleQR()
            Case 3
                Call Arnoldi2(Mf)
                ' Runs KaddBalance−1 more balance-and-Arnoldi rounds, then a final balance and
                ' Householder reduction. With KaddBalance = 0, DoubleQR works on Arnoldi2's result
                ' directly.
                For i = 1 To KaddBalance - 1
                    Call Balance(NumL)
                    Call Arnoldi(NumL)
                Next i
                If KaddBalance > 0 Then
                    Call Balance(NumL)
                    Call Householder(NumL)
                End If
                Call DoubleQR()
        End Select

        ' 実対称３重対角行列の固有値の計算 ヤコビ法,二分法,
        ' ハウスホルダー法,アーノルデイ法 対 原点移動QR法

        If KOrder < 0 Then
            ' Reciprocal runs before ResFileU and EVecCalc, so both use its result.
            Call Reciprocal()
        End If

        Call ResFileU()

        ' ZError is sized before EVecCalc, and the summary below reads it.
        ReDim ZError(Mh)
        Call EVecCalc(Mf)

        Call TimCal(1, Time1)
        NewRecord = "END   " & Time1
        SwK.WriteLine(NewRecord)
        SwK.Close()

        gr.Clear(Color.White)
        gh.Clear(Color.White)
        gh.DrawString(NewRecord, f, br, 1.0!, 1.0!)
        Label1.Text = "計算終了！"
        Label2.Text = "計算結果をファイルへ出力しました。"

        Record2 = "計算が終了しました。"
        NewRecord = "No.、固有振動数、検証誤差比"

        Record2 = Record2 & Cr & NewRecord
        CalcRes = NewRecord
        ' The summary shows Mset rows for KindEigen 0 and 2·Mset otherwise, up to ten rows.
        If KindEigen = 0 Then
            Mh = Mset
        Else
            Mh = 2 * Mset
        End If

        If Mh <= 10 Then
            n10 = Mh
        Else
            n10 = 10
        End If

        For n1 = 1 To n10
            Record1 = Str(n1)
            If KindEigen = 1 Then
                ' For KindEigen 1 the rows come in pairs: rows 1 and 2 both show index 1 because
                ' Int((2 + 1) / 2) = Int(1.5) = 1.
                i = Int((n1 + 1) / 2)
                Record1 = Record1 & ",   " & Str(Efreq(i))
                Record1 = Record1 & ",   " & Str(ZError(i))
            Else
                Record1 = Record1 & ",   " & Str(Efreq(n1))
                Record1 = Record1 & ",   " & Str(ZError(n1))
            End If
            Record2 = Record2 & Cr & Record1
            CalcRes = CalcRes & Cr & Record1
        Next n1

        Me.BringToFront()
        MsgBox(Record2, , "計算確認")
        gr.Dispose()
        gh.Dispose()
        f.Dispose()
        br.Dispose()
        Me.Close()

    End Sub

End Class
