' Prepares matrices through in-place changes to the shared Amatrix and related arrays: it
' rebalances Amatrix, computes band widths from node connectivity, factors the profile-stored
' RMmatb and assembles the profile damping array Cmatb. The balancing routines apply similarity
' transforms, so eigenvalues are kept while the sizes of the entries change. Balance, Balance2 and
' Balance2H use diagonal scaling, and BalanceS uses plane rotations. Balance2 works on a block
' matrix built from Amatrix and Dstd. CoeffCalc reads the trace and determinant of a 2×2 diagonal
' block of Amatrix, and BmatSet turns those two numbers into the matrix quadratic stored in
' Bmatrix. Cholesky and CmatSet share the skyline layout indexed by Idiag, Norder, Mband and
' NumEff, and the long loops draw progress in PictureBox1 and PictureBox2 and call
' Application.DoEvents.
Partial Public Class Bars3VCal3

    ''' <summary>
    ''' Scales Amatrix(1..nx,1..nx) by the diagonal similarity D·A·D⁻¹ with D = diag(xa), which
    ''' leaves eigenvalues unchanged. Each pass probes with a random ±1 vector s, estimating row and
    ''' column sizes of the current scaled matrix as (DAD⁻¹s)_i and ((DAD⁻¹)ᵀs)_i. It then
    ''' multiplies xa(i) by the square root of their ratio, and stops after NBalance passes or when
    ''' no entry passes the size test.
    ''' </summary>
    Private Sub Balance(nx As Integer)
        'Amatrix() Balancing

        Dim xdia(nx), xdia1(nx), d1(nx), d2(nx), xa(nx), ds(nx) As Double
        Dim g1 As Graphics = PictureBox1.CreateGraphics
        Dim g2 As Graphics = PictureBox2.CreateGraphics
        Dim dfont As New Font("ＭＳ ゴシック", 9.0)
        Dim dBrush As New SolidBrush(System.Drawing.Color.Black)
        Dim amess As String, bmess As String
        Dim nk, i, j, itr As Integer, critt, ca, sa, const1 As Double


        bmess = ""
        critt = 0.0#
        For i = 1 To nx
            For j = 1 To nx
                ca = Math.Abs(Amatrix(i, j))
                If ca > critt Then critt = ca
            Next
        Next
        ' Entries whose probed row sum is at or below 1e-8 of the largest |A| are left unscaled,
        ' so a zero or tiny row cannot produce a huge or infinite factor; an all-zero matrix gives
        ' const1 = 0 and nothing is scaled.
        const1 = critt * 0.00000001
        For j = 1 To nx
            ' xa starts at 1, so the first pass probes Amatrix as it is; the matrix itself changes
            ' only after the loop.
            xa(j) = 1.0#
        Next
        For itr = 1 To NBalance
            Application.DoEvents()
            amess = "行列のﾊﾞﾗﾝｽ処理  k=" + Str(itr)
            g1.Clear(System.Drawing.Color.White)
            g1.DrawString(amess, dfont, dBrush, 1, 1)

            ' The elapsed-time text from TimCal is drawn in the second box on every pass.
            TimCal(1, bmess)
            amess = "経過時間" & bmess
            g2.Clear(System.Drawing.Color.White)
            g2.DrawString(amess, dfont, dBrush, 1, 1)

            For i = 1 To nx
                ' Random ±1 signs keep the probe sums from depending on one fixed pattern of
                ' cancellation.
                If Rnd() < 0.5 Then
                    ds(i) = -1.0#
                Else
                    ds(i) = 1.0#
                End If
            Next

            ' d1 = D⁻¹s and d2 = D·s, so the products below yield the scaled matrix times s and
            ' its transpose times s without forming D·A·D⁻¹.
            For i = 1 To nx
                d1(i) = ds(i) / xa(i)
                d2(i) = xa(i) * ds(i)
            Next

            For i = 1 To nx
                ca = 0.0#
                sa = 0.0#
                For j = 1 To nx
                    ca = ca + Amatrix(i, j) * d1(j)
                    sa = sa + Amatrix(j, i) * d2(j)
                Next
                xdia(i) = ca
                xdia1(i) = sa
            Next
            ' Completes the scaling: d1(i) = (DAD⁻¹s)_i and d2(i) = ((DAD⁻¹)ᵀs)_i.
            For i = 1 To nx
                d1(i) = xa(i) * xdia(i)
                d2(i) = xdia1(i) / xa(i)
            Next
            nk = 0
            For i = 1 To nx
                If Math.Abs(d1(i)) > const1 And d2(i) <> 0.0# Then
                    nk = 1
                    ' Worked example: d1(i) = 4 and d2(i) = 1 give ca = 0.5, so in the final
                    ' product row i shrinks and column i grows by the same factor. Abs keeps the
                    ' root real when the two sums differ in sign.
                    ca = Math.Sqrt(Math.Abs(d2(i) / d1(i)))
                    xa(i) = xa(i) * ca
                End If
            Next
            ' Exits early when no factor changed in this pass.
            If nk = 0 Then Exit For
        Next
        ' Applies the accumulated factors: row i times xa(i), then column i divided by xa(i),
        ' giving D·A·D⁻¹ in place.
        For i = 1 To nx
            ca = xa(i)
            For j = 1 To nx
                Amatrix(i, j) = ca * Amatrix(i, j)
            Next
        Next
        For i = 1 To nx
            ca = 1.0# / xa(i)
            For j = 1 To nx
                Amatrix(j, i) = Amatrix(j, i) * ca
            Next
        Next

        g1.Dispose()
        g2.Dispose()
        dfont.Dispose()
        dBrush.Dispose()
    End Sub
    ''' <summary>
    ''' Same random-probe balancing as Balance, applied to a 2·Norder block matrix M that is never
    ''' formed. With KOrder = 0, M is [[0, diag(Dstd)], [Amatrix rows]]; otherwise it is [[Amatrix
    ''' rows], [diag(Dstd), 0]]. Amatrix supplies only rows 1..Norder across nx columns. The index
    ''' arithmetic needs nx to be at least 2·Norder, and the result is written back into Amatrix
    ''' rows and Dstd.
    ''' </summary>
    Private Sub Balance2(nx As Integer)
        'Amatrix() Balancing

        Dim xdia(nx), xdia1(nx), d1(nx), d2(nx), xa(nx), ds(nx) As Double
        Dim g1 As Graphics = PictureBox1.CreateGraphics
        Dim g2 As Graphics = PictureBox2.CreateGraphics
        Dim dfont As New Font("ＭＳ ゴシック", 9.0)
        Dim dBrush As New SolidBrush(System.Drawing.Color.Black)
        Dim amess As String, bmess As String
        Dim nk, i, j, itr As Integer, critt, ca, sa, const1 As Double


        bmess = ""
        critt = 0.0#
        For i = 1 To Norder
            For j = 1 To nx
                ca = Math.Abs(Amatrix(i, j))
                If ca > critt Then critt = ca
            Next
        Next
        ' Unlike Balance, the threshold base is at least 1, so a matrix whose entries are all
        ' below 1 still uses 1e-8 as the cut-off. Only Amatrix rows enter critt; Dstd does not.
        If critt < 1.0# Then critt = 1.0#
        const1 = critt * 0.00000001
        For j = 1 To nx
            xa(j) = 1.0#
        Next
        For itr = 1 To NBalance
            Application.DoEvents()
            amess = "行列のﾊﾞﾗﾝｽ処理  k=" + Str(itr)
            g1.Clear(System.Drawing.Color.White)
            g1.DrawString(amess, dfont, dBrush, 1, 1)

            TimCal(1, bmess)
            amess = "経過時間" & bmess
            g2.Clear(System.Drawing.Color.White)
            g2.DrawString(amess, dfont, dBrush, 1, 1)

            For i = 1 To nx
                If Rnd() < 0.5 Then
                    ds(i) = -1.0#
                Else
                    ds(i) = 1.0#
                End If
            Next

            For i = 1 To nx
                d1(i) = ds(i) / xa(i)
                d2(i) = xa(i) * ds(i)
                ' Cleared so positions that the block products below do not reach stay zero and
                ' are then left unscaled.
                xdia(i) = 0.0#
                xdia1(i) = 0.0#
            Next

            ' The top block row i holds only Dstd(i) at column Norder+i, so (M·d1)_i =
            ' Dstd(i)·d1(Norder+i). Column i of M holds Amatrix(j,i) in the lower rows Norder+j,
            ' which gives the transpose product.
            If KOrder = 0 Then
                For i = 1 To Norder
                    xdia(i) = Dstd(i) * d1(Norder + i)
                    sa = 0.0#
                    For j = 1 To Norder
                        sa += Amatrix(j, i) * d2(Norder + j)
                    Next
                    xdia1(i) = sa
                Next
                ' Lower block row Norder+i is Amatrix row i. Column Norder+i of M has Dstd(i) in
                ' row i plus Amatrix(j,Norder+i) below it.
                For i = 1 To Norder
                    ca = 0.0#
                    For j = 1 To nx
                        ca += Amatrix(i, j) * d1(j)
                    Next
                    xdia(Norder + i) = ca
                    sa = Dstd(i) * d2(i)
                    For j = 1 To Norder
                        sa += Amatrix(j, Norder + i) * d2(Norder + j)
                    Next
                    xdia1(Norder + i) = sa
                Next
            Else
                ' For KOrder ≠ 0, Amatrix rows form the top block and Dstd(i) sits at row
                ' Norder+i, column i, which is why only columns i ≤ Norder get the Dstd term in
                ' the transpose product.
                For i = 1 To Norder
                    ca = 0.0#
                    For j = 1 To nx
                        ca += Amatrix(i, j) * d1(j)
                    Next
                    xdia(i) = ca
                    xdia(Norder + i) = Dstd(i) * d1(i)
                Next
                For i = 1 To nx
                    sa = 0.0#
                    For j = 1 To Norder
                        sa += Amatrix(j, i) * d2(j)
                    Next
                    If i <= Norder Then
                        sa += Dstd(i) * d2(Norder + i)
                    End If
                    xdia1(i) = sa
                Next
            End If
            For i = 1 To nx
                d1(i) = xa(i) * xdia(i)
                d2(i) = xdia1(i) / xa(i)
            Next
            nk = 0
            For i = 1 To nx
                If Math.Abs(d1(i)) > const1 And d2(i) <> 0.0# Then
                    nk = 1
                    ca = Math.Sqrt(Math.Abs(d2(i) / d1(i)))
                    xa(i) = xa(i) * ca
                End If
            Next
            If nk = 0 Then Exit For
        Next
        ' Applies D·M·D⁻¹ block by block: each stored entry is multiplied by the factor of its
        ' block row and divided by that of its block column. For KOrder = 0, Dstd(i) at (i,
        ' Norder+i) gets xa(i) and 1/xa(Norder+i), while Amatrix row i is block row Norder+i.
        If KOrder = 0 Then
            For i = 1 To Norder
                Dstd(i) = xa(i) * Dstd(i)
            Next
            For i = 1 To Norder
                ca = xa(Norder + i)
                For j = 1 To nx
                    Amatrix(i, j) = ca * Amatrix(i, j)
                Next
            Next

            For i = 1 To Norder
                Dstd(i) = Dstd(i) / xa(Norder + i)
            Next

            For i = 1 To nx
                ca = 1.0# / xa(i)
                For j = 1 To Norder
                    Amatrix(j, i) = Amatrix(j, i) * ca
                Next
            Next
        Else
            ' For KOrder ≠ 0, Dstd(i) sits at (Norder+i, i), so it is multiplied by xa(Norder+i)
            ' and divided by xa(i).
            For i = 1 To Norder
                ca = xa(i)
                For j = 1 To nx
                    Amatrix(i, j) = ca * Amatrix(i, j)
                Next
            Next
            For i = 1 To Norder
                Dstd(i) = xa(Norder + i) * Dstd(i)
            Next
            For i = 1 To nx
                ca = 1.0# / xa(i)
                For j = 1 To Norder
                    Amatrix(j, i) = Amatrix(j, i) * ca
                Next
            Next
            For i = 1 To Norder
                Dstd(i) = Dstd(i) / xa(i)
            Next
        End If
        g1.Dispose()
        g2.Dispose()
        dfont.Dispose()
        dBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Performs exactly the steps of Balance on the full nx×nx Amatrix, without the lower bound on
    ''' the threshold that Balance2 applies.
    ''' </summary>
    Private Sub Balance2H(nx As Integer)
        'Amatrix() Balancing

        Dim xdia(nx), xdia1(nx), d1(nx), d2(nx), xa(nx), ds(nx) As Double
        Dim g1 As Graphics = PictureBox1.CreateGraphics
        Dim g2 As Graphics = PictureBox2.CreateGraphics
        Dim dfont As New Font("ＭＳ ゴシック", 9.0)
        Dim dBrush As New SolidBrush(System.Drawing.Color.Black)
        Dim amess As String, bmess As String
        Dim nk, i, j, itr As Integer, critt, ca, sa, const1 As Double


        bmess = ""
        critt = 0.0#
        For i = 1 To nx
            For j = 1 To nx
                ca = Math.Abs(Amatrix(i, j))
                If ca > critt Then critt = ca
            Next
        Next
        const1 = critt * 0.00000001
        For j = 1 To nx
            xa(j) = 1.0#
        Next
        For itr = 1 To NBalance
            Application.DoEvents()
            amess = "行列のﾊﾞﾗﾝｽ処理  k=" + Str(itr)
            g1.Clear(System.Drawing.Color.White)
            g1.DrawString(amess, dfont, dBrush, 1, 1)

            TimCal(1, bmess)
            amess = "経過時間" & bmess
            g2.Clear(System.Drawing.Color.White)
            g2.DrawString(amess, dfont, dBrush, 1, 1)

            For i = 1 To nx
                If Rnd() < 0.5 Then
                    ds(i) = -1.0#
                Else
                    ds(i) = 1.0#
                End If
            Next

            For i = 1 To nx
                d1(i) = ds(i) / xa(i)
                d2(i) = xa(i) * ds(i)
            Next

            For i = 1 To nx
                ca = 0.0#
                sa = 0.0#
                For j = 1 To nx
                    ca = ca + Amatrix(i, j) * d1(j)
                    sa = sa + Amatrix(j, i) * d2(j)
                Next
                xdia(i) = ca
                xdia1(i) = sa
            Next
            For i = 1 To nx
                d1(i) = xa(i) * xdia(i)
                d2(i) = xdia1(i) / xa(i)
            Next
            nk = 0
            For i = 1 To nx
                If Math.Abs(d1(i)) > const1 And d2(i) <> 0.0# Then
                    nk = 1
                    ca = Math.Sqrt(Math.Abs(d2(i) / d1(i)))
                    xa(i) = xa(i) * ca
                End If
            Next
            If nk = 0 Then Exit For
        Next
        For i = 1 To nx
            ca = xa(i)
            For j = 1 To nx
                Amatrix(i, j) = ca * Amatrix(i, j)
            Next
        Next
        For i = 1 To nx
            ca = 1.0# / xa(i)
            For j = 1 To nx
                Amatrix(j, i) = Amatrix(j, i) * ca
            Next
        Next

        g1.Dispose()
        g2.Dispose()
        dfont.Dispose()
        dBrush.Dispose()
    End Sub
    ''' <summary>
    ''' Applies NBalance passes of lm1 plane rotations each to Amatrix. Each rotation picks the pair
    ''' of diagonal entries with the largest difference and rotates rows and columns ilmax and jlmax
    ''' with c² + s² = 1, an orthogonal similarity of the symmetric matrix held in the upper
    ''' triangle. Only entries with row ≤ column are read or written.
    ''' </summary>
    Private Sub BalanceS(nx As Integer)
        'Ehouse Balancing
        Dim i, j, l, lm1 As Integer, nxm1, n1, itr, ilmax, jlmax As Integer
        Dim amx, ak, al, aa, c, s, t, cs, ss, su As Double
        Dim g1 As Graphics = PictureBox1.CreateGraphics
        Dim g2 As Graphics = PictureBox2.CreateGraphics
        Dim dfont As New Font("ＭＳ ゴシック", 9.0)
        Dim dBrush As New SolidBrush(System.Drawing.Color.Black)
        Dim amess As String, bmess As String

        bmess = ""
        ' The number of rotations per pass grows with size: nx = 40 gives CInt(3.0) = 3 and nx =
        ' 100 gives 6. CInt rounds halves to even, so nx = 10 gives CInt(1.5) = 2.
        lm1 = CInt(0.05 * nx + 1)
        For itr = 1 To NBalance
            amess = "行列のﾊﾞﾗﾝｽ処理  k=" + Str(itr)
            g1.Clear(System.Drawing.Color.White)
            g1.DrawString(amess, dfont, dBrush, 1, 1)

            TimCal(1, bmess)
            amess = "経過時間" & bmess
            g2.Clear(System.Drawing.Color.White)
            g2.DrawString(amess, dfont, dBrush, 1, 1)

            Application.DoEvents()
            j = 0
            For jl = 1 To lm1
                amx = 0.0#
                nxm1 = nx - 1
                For i = 1 To nxm1
                    ak = Amatrix(i, i)
                    n1 = i + 1
                    For l = n1 To nx
                        al = Math.Abs(ak - Amatrix(l, l))
                        ' The strict comparison keeps the first pair found on ties. If all
                        ' diagonals are equal, amx stays 0 and no rotation is done, so ilmax and
                        ' jlmax are not used unset.
                        If al > amx Then
                            ilmax = i
                            jlmax = l
                            amx = al
                        End If
                    Next
                Next
                ' amx > 0 also guarantees al is nonzero, so t = aa/al cannot divide by zero.
                If amx > 0.0# Then
                    al = Amatrix(ilmax, ilmax) - Amatrix(jlmax, jlmax)
                    ak = 2.0# * Amatrix(ilmax, jlmax)
                    ' t is s/c for the rotation; c = 1/√(1+t²) and s = c·t make c² + s² = 1.
                    aa = ak + Math.Sqrt(ak * ak + al * al)
                    t = aa / al
                    c = 1.0# / Math.Sqrt(1.0# + t * t)
                    s = c * t
                    ' The three loops split l so that every access stays in the upper triangle.
                    ' For l < ilmax they read column entries, for ilmax < l < jlmax they mix row
                    ' ilmax with column jlmax, and for l > jlmax they read rows.
                    i = ilmax - 1
                    For l = 1 To i
                        al = Amatrix(l, ilmax)
                        Amatrix(l, ilmax) = c * al + s * Amatrix(l, jlmax)
                        Amatrix(l, jlmax) = c * Amatrix(l, jlmax) - s * al
                    Next
                    i = ilmax + 1
                    n1 = jlmax - 1
                    For l = i To n1
                        al = Amatrix(ilmax, l)
                        Amatrix(ilmax, l) = c * al + s * Amatrix(l, jlmax)
                        Amatrix(l, jlmax) = c * Amatrix(l, jlmax) - s * al
                    Next
                    i = jlmax + 1
                    For l = i To nx
                        al = Amatrix(ilmax, l)
                        Amatrix(ilmax, l) = c * al + s * Amatrix(jlmax, l)
                        Amatrix(jlmax, l) = c * Amatrix(jlmax, l) - s * al
                    Next

                    ' The 2×2 pivot block is updated last from its saved old values; the lower
                    ' entry (jlmax, ilmax) is not maintained.
                    al = Amatrix(ilmax, ilmax)
                    ak = Amatrix(ilmax, jlmax)
                    aa = Amatrix(jlmax, jlmax)
                    ss = s * s
                    cs = c * c
                    su = c * s
                    Amatrix(ilmax, ilmax) = al * cs + 2.0# * ak * su + aa * ss
                    Amatrix(jlmax, jlmax) = al * ss - 2.0# * ak * su + aa * cs
                    Amatrix(ilmax, jlmax) = ak * (cs - ss) + (aa - al) * su
                End If
                ' Yields to the UI every 100 rotations; j serves only as this counter.
                If j < 99 Then
                    j = j + 1
                Else
                    Application.DoEvents()
                    j = 0
                End If
            Next
        Next
        ' When KindCalc = 1, the upper triangle is copied into the lower one so the matrix is held
        ' fully symmetric; diagonal entries copy onto themselves.
        If KindCalc = 1 Then
            For i = 2 To nx
                For j = 1 To i
                    Amatrix(i, j) = Amatrix(j, i)
                Next
            Next
        End If
        g1.Dispose()
        g2.Dispose()
        dfont.Dispose()
        dBrush.Dispose()
    End Sub


    ''' <summary>
    ''' Returns in mb the band width for Ndim unknowns per node. It is the largest difference of
    ''' renumbered node indices kcbuf over elements, springs and dampers, plus one, times Ndim.
    ''' Springs and dampers whose second node index is 0 or less are skipped. Example: a largest gap
    ''' of 3 with Ndim = 2 gives mb = 8.
    ''' </summary>
    Private Sub BandWidth2(ByRef mb As Integer, kcbuf() As Integer)
        Dim i As Integer, n1 As Integer, n2 As Integer, iabs As Integer, mbmax As Integer, id As Integer, nd1 As Integer, nd2 As Integer

        mbmax = 0
        For i = 1 To Nelem
            n1 = NNelem(i, 1)
            n2 = NNelem(i, 2)
            iabs = Math.Abs(kcbuf(n1) - kcbuf(n2))
            If iabs > mbmax Then mbmax = iabs
        Next
        If Nspring > 0 Then
            For i = 1 To Nspring
                nd1 = KPspring(i, 1)
                nd2 = KPspring(i, 2)
                If nd2 > 0 Then
                    iabs = Math.Abs(kcbuf(nd1) - kcbuf(nd2))
                    If iabs > mbmax Then mbmax = iabs
                End If
            Next
        End If
        If Ndamp > 0 Then
            For i = 1 To Ndamp
                id = KPdamp(i, 2)
                If id > 0 Then
                    nd2 = kcbuf(id)
                    ' Dampers are handled like springs, but nd1 and nd2 already hold the
                    ' renumbered indices here.
                    nd1 = kcbuf(KPdamp(i, 1))
                    iabs = Math.Abs(nd1 - nd2)
                    If iabs > mbmax Then mbmax = iabs
                End If
            Next
        End If
        mb = Ndim * (mbmax + 1)
    End Sub

    ''' <summary>
    ''' Variant for a variable number of unknowns per node. For each connection it sums nvarb over
    ''' every renumbered node from the lower to the higher index inclusive, and mb is the largest
    ''' such sum. Example: ends renumbered 2 and 4 with nvarb = 3, 2, 3 give 8. No +1 or Ndim factor
    ''' is applied.
    ''' </summary>
    Private Sub BandWidth3(ByRef mb As Integer, kcbuf() As Integer, nvarb() As Integer)
        Dim i As Integer, n1 As Integer, n2 As Integer, mbmax As Integer, id As Integer, nd1 As Integer, nd2 As Integer
        Dim m As Integer, ms As Integer, m1 As Integer, m2 As Integer

        mbmax = 0
        For i = 1 To Nelem
            n1 = NNelem(i, 1)
            n2 = NNelem(i, 2)
            m1 = kcbuf(n1)
            m2 = kcbuf(n2)
            ' Orders the ends so the For loop runs upward; a reversed range would sum nothing.
            If m1 > m2 Then
                m = m1 : m1 = m2 : m2 = m
            End If
            ms = 0
            For m = m1 To m2
                ms = ms + nvarb(m)
            Next
            If ms > mbmax Then mbmax = ms
        Next
        If Nspring > 0 Then
            For i = 1 To Nspring
                nd1 = KPspring(i, 1)
                nd2 = KPspring(i, 2)
                If nd2 > 0 Then
                    m1 = kcbuf(nd1)
                    m2 = kcbuf(nd2)
                    If m1 > m2 Then
                        m = m1 : m1 = m2 : m2 = m
                    End If
                    ms = 0
                    For m = m1 To m2
                        ms = ms + nvarb(m)
                    Next
                    If ms > mbmax Then mbmax = ms
                End If
            Next
        End If
        If Ndamp > 0 Then
            For i = 1 To Ndamp
                id = KPdamp(i, 2)
                If id > 0 Then
                    nd2 = kcbuf(id)
                    nd1 = kcbuf(KPdamp(i, 1))
                    If nd1 > nd2 Then
                        m = nd1 : nd1 = nd2 : nd2 = m
                    End If
                    ms = 0
                    For m = nd1 To nd2
                        ms = ms + nvarb(m)
                    Next
                    If ms > mbmax Then mbmax = ms
                End If
            Next
        End If
        mb = mbmax

    End Sub


    Private Sub BmatSet(bsum As Double, bpro As Double, nmatp As Integer)
        Dim ammatb(,) As Double
        Dim i As Integer, j As Integer, k As Integer, ck As Double

        ReDim ammatb(nmatp, nmatp), Bmatrix(nmatp, nmatp)

        For i = 1 To nmatp
            For j = 1 To nmatp
                ammatb(i, j) = bsum * Amatrix(i, j)
            Next
        Next
        For i = 1 To nmatp
            For j = 1 To nmatp
                ck = 0.0#
                For k = 1 To nmatp
                    ck += Amatrix(i, k) * Amatrix(k, j)
                Next
                If i = j Then ck = ck + bpro
                Bmatrix(i, j) = ck - ammatb(i, j)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Factors the profile-stored symmetric matrix RMmatb as UᵀU into Umatrix, using the same
    ''' layout. Column j occupies positions Idiag(j−1)+1 .. Idiag(j) with its diagonal last, so row
    ''' r of column k lies at Idiag(k) − (k − r) and is zero when that position is ≤ Idiag(k−1). Row
    ''' 1 is done first; each later row j then gets its diagonal and its entries up to Mband − 1
    ''' columns to the right. A non-positive pivot makes Math.Sqrt return NaN or zero, which spreads
    ''' through the divisions.
    ''' </summary>
    Private Sub Cholesky()
        ' Cholesky分解
        Dim i As Integer, j As Integer, imiv As Integer, ik As Integer, im As Integer, im2 As Integer, imiv2 As Integer
        Dim g1 As Graphics = PictureBox1.CreateGraphics
        Dim g2 As Graphics = PictureBox2.CreateGraphics
        Dim dfont As New Font("ＭＳ ゴシック", 9.0)
        Dim dBrush As New SolidBrush(System.Drawing.Color.Black)
        Dim nj As Integer, bmess As String, amess As String, mess As String, tmess As String
        Dim nk As Integer, wk As Double, w2 As Double

        ReDim Umatrix(NumEff)
        tmess = "" : amess = "Cholesky分解" : mess = "経過時間"
        wk = Math.Sqrt(RMmatb(1))
        Umatrix(1) = wk
        For im = 2 To Mband
            If im > Norder Then Exit For
            ' Position of row 1 in column im; a column whose profile starts below row 1 is skipped
            ' and keeps the zero from ReDim.
            imiv = Idiag(im) - im + 1
            If imiv > Idiag(im - 1) Then Umatrix(imiv) = RMmatb(imiv) / wk
        Next
        nj = 9
        Application.DoEvents()
        nk = 0
        For j = 2 To Norder
            ' Progress is redrawn at j = 2 and then every tenth row after it, since nj starts at
            ' 9.
            If nj = 9 Then
                bmess = amess + "  No." + Str(j)
                g1.Clear(System.Drawing.Color.White)
                g1.DrawString(bmess, dfont, dBrush, 1, 1)

                TimCal(1, tmess)
                bmess = mess & tmess
                g2.Clear(System.Drawing.Color.White)
                g2.DrawString(bmess, dfont, dBrush, 1, 1)

                nj = 0
            Else
                nj = nj + 1
            End If
            ' U(j,j)² equals A(j,j) minus the squares of the stored entries above the diagonal in
            ' column j.
            wk = RMmatb(Idiag(j))
            For i = Idiag(j - 1) + 1 To Idiag(j) - 1
                wk = wk - Umatrix(i) ^ 2
            Next
            w2 = Math.Sqrt(wk)
            Umatrix(Idiag(j)) = w2
            If j < Norder Then
                For im = 2 To Mband
                    ik = j + im - 1
                    If ik <= Norder Then
                        ' Worked example with Idiag(1..3) = 1, 3, 6: for j = 2 and ik = 3, imiv =
                        ' 6 − 1 = 5, which is row 2 of column 3. The inner loop's i = 2 gives
                        ' imiv2 = 1 and im2 = 4, so U(5) = (A(5) − U(2)·U(4)) / U(3).
                        imiv = Idiag(ik) - (ik - j)
                        If imiv <= Idiag(ik - 1) Then GoTo Line1
                        wk = RMmatb(imiv)
                        For i = Idiag(j - 1) + 1 To Idiag(j) - 1
                            ' imiv2 is the row of entry i in column j, and im2 is that row's
                            ' position in column ik; the term is skipped when the row lies above
                            ' column ik's profile.
                            imiv2 = j - (Idiag(j) - i)
                            im2 = Idiag(ik) - (ik - imiv2)
                            If im2 <= Idiag(ik - 1) Then GoTo Line2
                            wk = wk - Umatrix(i) * Umatrix(im2)
Line2:
                        Next
                        Umatrix(imiv) = wk / w2
                    End If
Line1:
                Next
            End If
            ' Yields to the UI every 100 rows.
            If nk < 99 Then
                nk = nk + 1
            Else
                Application.DoEvents()
                nk = 0
            End If
        Next
        g1.Dispose()
        g2.Dispose()
        dfont.Dispose()
        dBrush.Dispose()
    End Sub


    ''' <summary>
    ''' Builds the damping array Cmatb in the profile layout of RMmatb and RKmatb. KindDamp = 0 uses
    ''' CoeffM·M + CoeffK·K entry by entry. Otherwise only diagonals are set: for each j with
    ''' Nodemb(j) &gt; 0, the next Cmatrix value is placed at Idiag(Lcomp(j)). DampSet then runs
    ''' when Ndamp &gt; 0.
    ''' </summary>
    Private Sub CmatSet()
        ' 設定
        Dim ib As Integer, j As Integer, ncj As Integer, ncbm As Integer
        Dim wwcf As Single, wwc As Single, wh As Integer

        ReDim Cmatb(NumEff)

        If KindDamp = 0 Then
            For j = 1 To NumEff
                Cmatb(j) = CoeffM * RMmatb(j) + CoeffK * RKmatb(j)
            Next
        Else
            ncbm = 0
            For j = 1 To Nall
                If Nodemb(j) > 0 Then
                    ncbm = ncbm + 1
                    ncj = Lcomp(j)
                    Cmatb(Idiag(ncj)) = Cmatrix(ncbm)
                End If
            Next
        End If
        If Ndamp > 0 Then
            DampSet()
        End If
        Application.DoEvents()
        ' Zero diagonals are replaced by 1e-10 of the largest positive diagonal; for example, a
        ' largest value of 2000 gives 2e-7. Negative diagonals neither set the maximum nor count
        ' as zero.
        wh = 0
        wwcf = 0.0#
        For j = 1 To Norder
            ib = Idiag(j)
            wwc = Cmatb(ib)
            If wwc = 0.0# Then
                wh = 1
            ElseIf wwc > wwcf Then
                wwcf = wwc
            End If
        Next
        If wh > 0 Then
            If wwcf > 0.0# Then
                wwcf = wwcf * 0.0000000001
                For j = 1 To Norder
                    ib = Idiag(j)
                    If Cmatb(ib) = 0.0# Then
                        Cmatb(ib) = wwcf
                    End If
                Next
            Else
                ' With a zero diagonal and no positive one, a message box reports that the MCK
                ' type has no damping set, and End stops the whole application.
                MsgBox("ＭＣＫ型で減衰係数の設定がありません！", MsgBoxStyle.OkOnly, "データエラー")
                End
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns in bsum the trace and in bpro the determinant of the 2×2 block of Amatrix at rows
    ''' and columns i1 and i1+1, which are the sum and product of that block's two eigenvalues; i1+1
    ''' must lie within Amatrix.
    ''' </summary>
    Private Sub CoeffCalc(ByRef bsum As Double, ByRef bpro As Double, i1 As Integer)
        Dim i2 As Integer
        Dim a11 As Double, a12 As Double, a21 As Double, a22 As Double

        i2 = i1 + 1
        a11 = Amatrix(i1, i1) : a22 = Amatrix(i2, i2) : a21 = Amatrix(i2, i1) : a12 = Amatrix(i1, i2)
        bsum = a11 + a22
        bpro = a11 * a22 - a12 * a21

    End Sub
End Class
