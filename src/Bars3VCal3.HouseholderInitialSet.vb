' Builds the eigen-analysis working setup for a bar/shell model and runs dense in-place matrix
' kernels on the shared arrays Amatrix and Evector: a Gaussian solve, a Householder reduction to
' upper Hessenberg form, and a Gauss-Jordan inverse. InitialSet must run before InitialSet1,
' because InitialSet1 needs Ndim to size Nall and Nodemb. InitialSet1 prepares the per-node
' degree-of-freedom layout that InitialSet2 and EVecOut read. InitialSet2 sizes the banded
' stiffness and mass storage and records in Idiag where each diagonal entry sits. The long kernels
' draw their progress and elapsed time into PictureBox1 and PictureBox2 and call DoEvents so the
' form stays responsive.
Option Strict Off
Option Explicit On
Partial Public Class Bars3VCal3
	
	
	
	'大域変数

	
	Private Sub EVecOut(ByVal icc As Integer, ByVal kk As Integer)
		
		' Writes eigenvector kk to SwK. icc selects the layout: 0 for real values, 1 for real,
		' imaginary and magnitude, and 2 or more for a header only. Each block ends with the
		' separator line.
		Dim j, k, jh As Integer
		Dim i12, i14, i15 As Integer
		Dim E1, Em1, Em2 As Single
        Dim EvectorS(Ndim) As Single
		Dim strLine As String, st1 As String, Separator As String
		
		'固有ベクトルを出力

		strLine = ""

        Separator = "-------------------------------------------------------"
        ' From icc 2 up, only a header is written, stating that this vector is the previous one
        ' with the sign of its imaginary part reversed, so no values are printed.
        If icc >= 2 Then
            strLine = "＜固有ベクトル＞  No.," & Str(kk)
            SwK.WriteLine(strLine)
            SwK.WriteLine("  前記ベクトルの虚数部の符号を反転させたもの")

        Else
            ' KindEigen 2 prints one line per degree of freedom with a label. The other kinds
            ' print one line per node with all of its values.
            If KindEigen = 2 Then
                st1 = "節点No.、変位種類、"
                Select Case icc
                    Case 0
                        strLine = st1 & "変数値"
                    Case 1
                        strLine = st1 & "実数部、" & Space(7) & "虚数部、"
                        strLine = strLine & Space(7) & "大きさ"

                End Select
                SwK.WriteLine(strLine)
                For k = 1 To Npoint
                    ' For bar types every node has Ndim slots at offset Ndim*(k-1). Shell nodes
                    ' start at LrD(k) and have NvarPD(k) slots.
                    If Ntype < 3 Then
                        i12 = Ndim * (k - 1)
                        i14 = Ndim
                    Else
                        i12 = LrD(k) - 1
                        i14 = NvarPD(k)
                    End If
                    For j = 1 To i14
                        ' Lcomp maps a node slot to its equation index. Zero marks a slot with no
                        ' unknown, which is printed as 0.
                        i15 = Lcomp(i12 + j)
                        strLine = Str(k) & ","
                        Select Case j
                            Case 1
                                st1 = "δX"
                            Case 2
                                st1 = "δY"
                            Case 3
                                st1 = "δZ"
                            Case 4
                                st1 = "θx"
                            Case 5
                                st1 = "θy"
                            Case 6
                                st1 = "θz"
                        End Select
                        ' Pads the text to fixed columns (10, then 20, 35 and 50) so the values
                        ' line up. Len of the text so far must stay below each column width.
                        strLine = strLine & Space(10 - Len(strLine)) & st1 & ","
                        If i15 = 0 Then
                            E1 = 0.0!
                            Em1 = 0.0!
                            Em2 = 0.0!
                        Else
                            E1 = CSng(Evector(i15))
                            Select Case icc
                                Case 0
                                    Em1 = 0.0!
                                    Em2 = 0.0!
                                Case 1
                                    ' The imaginary parts are stored after the Norder real parts,
                                    ' so equation i15 has its imaginary part at Norder+i15. The
                                    ' magnitude is the modulus of the two.
                                    Em1 = CSng(Evector(Norder + i15))
                                    Em2 = CSng(Math.Sqrt(E1 * E1 + Em1 * Em1))
                            End Select
                        End If
                        Select Case icc
                            Case 0
                                strLine = strLine & Space(20 - Len(strLine)) & Str(E1)
                            Case 1
                                strLine = strLine & Space(20 - Len(strLine)) & Str(E1) & ","
                                strLine = strLine & Space(35 - Len(strLine)) & Str(Em1) & ","
                                strLine = strLine & Space(50 - Len(strLine)) & Str(Em2)
                        End Select
                        SwK.WriteLine(strLine)
                    Next j
                Next k

            Else
                If Ntype = 1 Then
                    SwK.WriteLine("＜節点番号，δX、δY、δZ＞")
                Else
                    SwK.WriteLine("＜節点番号，δX、δY、δZ、θx、θy、θz＞")
                End If
                For k = 1 To Npoint
                    If Ntype < 3 Then
                        i12 = Ndim * (k - 1)
                        i14 = Ndim
                    Else
                        i12 = LrD(k) - 1
                        i14 = NvarPD(k)
                    End If
                    ' ＭＳゴシックでは空白が一桁多く挿入されるためその分はずしている
                    strLine = Str(k)
                    For j = 1 To i14
                        i15 = Lcomp(i12 + j)
                        If i15 = 0 Then
                            E1 = 0.0!
                        Else
                            E1 = CSng(Evector(i15))
                        End If
                        strLine = strLine & ",  " & Str(E1)
                    Next j
                    SwK.WriteLine(strLine)
                Next k
            End If

        End If

        SwK.WriteLine(Separator)
		
		'逆対称ベクトルの存在を書く
		If KindEigen = 1 Then
			' For KindEigen 1, writes an entry for vector number 2*kk stating it equals the one
			' just printed; for example, kk=3 gives No. 6.
			jh = 2 * kk
			strLine = "＜固有ベクトル＞  No.," & Str(jh)
			SwK.WriteLine(strLine)
			SwK.WriteLine("  前記ベクトルと同じ")
			SwK.WriteLine(Separator)
		End If
	End Sub
	
	
	''' <summary>
	''' Solves Amatrix·x = Evector for rows and columns 2 to n only, so row 1 is left as it is. The
	''' solution replaces Evector.
	''' </summary>
	Private Sub GausCalc(ByVal n As Integer)
		'ガウス消去法にて連立方程式を解く
		
		Dim i, j, ij, k, m As Integer
		Dim ii, jj, kk As Integer
		Dim aij, zz, ai, t() As Double
		Dim d1 As String, st1 As String
		
		Dim g1 As Graphics = Me.PictureBox1.CreateGraphics()
		Dim g2 As Graphics = Me.PictureBox2.CreateGraphics()
		Dim f1 As New Font("ＭＳ ゴシック", 9)
		Dim b1 As Brush = New SolidBrush(Color.Black)
		st1 = ""
		
		ReDim t(n)
		
		' ii refreshes the progress text once every 10 columns and kk calls DoEvents once every
		' 100 columns.
		ii = 9
		System.Windows.Forms.Application.DoEvents()
		kk = 0
		For jj = 2 To n
			
			If ii = 9 Then
				d1 = "GaussCalc  k=" & Str(jj)
				g1.Clear(Color.White)
				g1.DrawString(d1, f1, b1, 1, 1)
				
				Call Bars3VCom.TimCal(1, st1)
				d1 = "経過時間" & st1
				g2.Clear(Color.White)
				g2.DrawString(d1, f1, b1, 1, 1)
				ii = 0
			Else
				ii = ii + 1
			End If
			
			
			m = 0
			zz = 0.0#
			' Takes the first nonzero entry as pivot, replaces it when a larger one appears, and
			' stops as soon as the pivot reaches 1. For the values 0.3, 0.5, 2.0, 3.0 the pivot is
			' 2.0, not 3.0.
			For i = jj To n
				aij = Math.Abs(Amatrix(i, jj))
				If aij > 0.0# Then
					If m = 0 Then
						m = 1
						k = i
						zz = aij
					ElseIf aij > zz Then 
						k = i
						zz = aij
					End If
					If zz >= 1.0# Then Exit For
				End If
			Next i
			' If every entry in the column from jj down is zero, the system has no unique solution
			' and End stops the whole program.
			If m = 0 Then
				d1 = "解は定まりません。計算を中止します。"
				MsgBox(d1, , "方程式エラー")
				End
			End If
			
			' Swaps the pivot row into place while dividing it by the pivot, so Amatrix(jj,jj)
			' becomes 1. t keeps the scaled row, and its zero entries let the elimination below
			' skip columns.
			aij = Amatrix(k, jj)
			For j = jj To n
				zz = Amatrix(k, j)
				Amatrix(k, j) = Amatrix(jj, j)
				t(j) = zz / aij
				Amatrix(jj, j) = t(j)
			Next j
			zz = Evector(k)
			Evector(k) = Evector(jj)
			Evector(jj) = zz / aij
			For i = jj + 1 To n
				ai = Amatrix(i, jj)
				If ai = 0.0# Then GoTo EndLoop
				For j = jj To n
					If t(j) <> 0.0# Then
						Amatrix(i, j) = Amatrix(i, j) - ai * Amatrix(jj, j)
					End If
				Next j
				Evector(i) = Evector(i) - ai * Evector(jj)
EndLoop: 
			Next i
			If kk < 99 Then
				kk = kk + 1
			Else
				System.Windows.Forms.Application.DoEvents()
				kk = 0
			End If
		Next jj
		
		'-------------------後退代入部分-------------------------------
		
		Evector(n) = Evector(n) / Amatrix(n, n)
		' Every diagonal entry is 1 after elimination, so back substitution subtracts and never
		' divides. It stops at row 2.
		For ij = n - 1 To 2 Step -1
			zz = 0.0#
			For j = ij + 1 To n
				zz = zz + Amatrix(ij, j) * Evector(j)
			Next j
			Evector(ij) = Evector(ij) - zz
		Next ij
		
		g1.Dispose()
		g2.Dispose()
		f1.Dispose()
		b1.Dispose()
		
	End Sub
	
	''' <summary>
	''' Reduces Amatrix in place by similarity transforms P·A·P, one reflector P for each column jj,
	''' which leaves zeros below the first subdiagonal. The eigenvalues are unchanged.
	''' </summary>
	Private Sub Householder(ByVal nx As Integer)
		'Householder法にてAmatrix行列をＱＲ変換する
		
		Dim i, j, k, kk As Integer
		Dim ii, jj As Integer
		Dim VV, V1, sigx, usq, UV As Double
		
		Dim Amat2(,) As Double, P(,) As Double
		Dim UU() As Double
		Dim d1 As String, st1 As String
		
		ReDim Amat2(nx, nx), UU(nx)
		
		Dim g1 As Graphics = Me.PictureBox1.CreateGraphics()
		Dim g2 As Graphics = Me.PictureBox2.CreateGraphics()
		Dim f1 As New Font("ＭＳ ゴシック", 9)
		Dim b1 As Brush = New SolidBrush(Color.Black)
		st1 = ""
		
        For jj = 1 To nx - 2
            d1 = "Householder法  k=" & Str(jj)
            VV = 0.0#
            For i = jj + 1 To nx
                VV = VV + Amatrix(i, jj) ^ 2
            Next i
            sigx = Math.Sqrt(VV)
            V1 = Amatrix(jj + 1, jj)
            ' Giving usq the sign of V1 makes V1+usq an addition, which avoids cancellation when
            ' the reflector vector is formed.
            If V1 >= 0.0# Then
                usq = sigx
            Else
                usq = -sigx
            End If
            UU(jj + 1) = V1 + usq
            ' UV equals half of u·u, because u·u = 2·usq·(usq+V1). So P = I − u·uᵀ/UV is the
            ' reflector I − 2uuᵀ/(uᵀu).
            UV = usq * UU(jj + 1)
            UU(jj) = 0.0#
            For i = jj + 2 To nx
                UU(i) = Amatrix(i, jj)
            Next i
            ' P is rebuilt each step. It acts only on indices jj to nx, and since UU(jj) is 0, row
            ' and column jj pass through unchanged.
            ReDim P(nx, nx)
            For i = jj To nx
                P(i, i) = 1.0#
            Next i
            For i = jj To nx
                For j = jj To nx
                    P(i, j) = P(i, j) - UU(i) * UU(j) / UV
                Next j
            Next i
            ' Rows 1 to jj are copied unchanged into Amat2, and the rows below receive the product
            ' P·A.
            For k = 1 To jj
                For j = jj To nx
                    Amat2(k, j) = Amatrix(k, j)
                Next j
            Next k
            ii = 9
            For i = jj + 1 To nx
                If ii = 9 Then
                    System.Windows.Forms.Application.DoEvents()
                    st1 = d1 & "  i=" & Str(i)
                    g1.Clear(Color.White)
                    g1.DrawString(st1, f1, b1, 1, 1)
                    
                    Call Bars3VCom.TimCal(1, st1)
                    st1 = "経過時間" & st1
                    g2.Clear(Color.White)
                    g2.DrawString(st1, f1, b1, 1, 1)
                    ii = 0
                Else
                    ii = ii + 1
                End If
                For j = jj To nx
                    V1 = 0.0#
                    For k = jj To nx
                        V1 = V1 + P(i, k) * Amatrix(k, j)
                    Next k
                    Amat2(i, j) = V1
                Next j
            Next i
            For j = 1 To jj
                For i = jj To nx
                    Amatrix(i, j) = Amat2(i, j)
                Next i
            Next j
            ii = 9
            ' Right-multiplies by P. Only columns jj+1 to nx change, and the result overwrites
            ' Amatrix for every row.
            For j = jj + 1 To nx
                If ii = 9 Then
                    st1 = d1 & "  j=" & Str(j)
                    g1.Clear(Color.White)
                    g1.DrawString(st1, f1, b1, 1, 1)
                    
                    Call Bars3VCom.TimCal(1, st1)
                    st1 = "経過時間" & st1
                    g2.Clear(Color.White)
                    g2.DrawString(st1, f1, b1, 1, 1)
                    ii = 0
                Else
                    ii = ii + 1
                End If
                For i = 1 To nx
                    V1 = 0.0#
                    For kk = jj To nx
                        V1 = V1 + Amat2(i, kk) * P(kk, j)
                    Next kk
                    Amatrix(i, j) = V1
                Next i
            Next j
        Next jj

        ' Sets everything below the first subdiagonal to exactly zero, removing rounding residue
        ' left by the reflections.
        For i = 3 To nx
            For j = 1 To i - 2
                Amatrix(i, j) = 0.0#
            Next j
        Next i
        g1.Dispose()
        g2.Dispose()
        f1.Dispose()
        b1.Dispose()
	End Sub
	
	''' <summary>
	''' Sets the node dimension, sizes the eigenvalue arrays, and derives the step count and the
	''' sort-order flag from the chosen method.
	''' </summary>
	Private Sub InitialSet()
		'初期設定
		
		Dim jb As Integer
		
		If Ntype = 1 Then
			Ndim = 3
		Else
			Ndim = 6
		End If
		
		' Complex eigenproblems store real and imaginary parts together, so NN and the Rmyu arrays
		' use twice Norder.
		If KindEigen = 2 Then
            NN = 2 * Norder
            jb = NN
		Else
            jb = Norder
		End If
        ReDim Rmyu1(jb), Rmyu2(jb)
		
		'DoubleQR法の場合
		If KindCalc = 1 Or KindCalc = 3 Then
			NumL = NumLmax
			If KindCalc = 1 Then
				ReDim Alpha(NumL), Beta(NumL - 1)
			Else
				' Method 3 needs an even step count. For example, NumLmax 7 gives NumL 6.
				jb = NumL Mod 2
				If jb > 0 Then NumL = NumL - 1
			End If
		End If
		
		' KOrder is -1 when KindOrder is negative for methods 1 and 3, or positive for method 2.
		' Otherwise it is 0.
		KOrder = 0
		Select Case KindCalc
			Case 1, 3
				If KindOrder < 0 Then KOrder = -1
			Case 2
				If KindOrder > 0 Then KOrder = -1
		End Select
	End Sub
	
	''' <summary>
	''' Sizes the element matrices and the global degree-of-freedom maps for the local coordinate
	''' system.
	''' </summary>
	Private Sub InitialSet1()
		'ローカル座標系におけるマトリックスの初期設定
		
		Dim i, j, k, jx As Integer
		
		' Nvar is two element ends times Ndim, which gives 6 or 12.
		If Ntype = 1 Then
			Nvar = 6
		Else
			Nvar = 12
		End If
		Nall = Ndim * Npoint
		ReDim Ek(Nvar, Nvar), Ekb(Nvar, Nvar), Trans(Nvar, Nvar), Em(Nvar, Nvar), Emb(Nvar, Nvar), NPrefer(Nvar), Kdispmb(Nall), Nodemb(Nall)
		
		If Ntype < 3 Then
			
			' Nodemb maps each global degree of freedom to its node. With Ndim 3, entries 1–3 map
			' to node 1 and entries 4–6 to node 2.
			For i = 1 To Npoint
				j = Ndim * (i - 1)
				For k = 1 To Ndim
					j = j + 1
					Nodemb(j) = i
				Next k
			Next i
			
		Else
			
			' 3Dｼｪﾙﾓﾃﾞﾙの節点数・節点自由度設定
            ReDim LrD(Npoint), NvarPD(Npoint)
			Call NvarPDSet()
			' For shells, Nall is the start of the last node's slots plus its count minus 1. With
			' LrD(Npoint)=55 and NvarPD=6 this gives 60.
			Nall = LrD(Npoint) - 1 + NvarPD(Npoint)
            ReDim Lr(Npoint)
			
			jx = 0
			' Goes through the ordered positions i, finds the node j whose Kcomp equals i, and
			' gives it the next free start. The running total grows by NvarP of position i.
			For i = 1 To Npoint
				For j = 1 To Npoint
					If Kcomp(j) = i Then
						Lr(j) = jx + 1
						jx = jx + NvarP(i)
						Exit For
					End If
				Next j
			Next i
			
		End If
		
	End Sub
	
	''' <summary>
	''' Makes two identical scans of node connectivity. The first totals the lower-profile entries
	''' to size RKmatb and RMmatb. The second fills Idiag with the storage index of each diagonal
	''' term.
	''' </summary>
	Private Sub InitialSet2(ByVal mb As Integer)
		'要素剛性行列を作成に伴う作業
		
        Dim i, j, k, m, n, ijk, jk, kk, ip, ip1, jmin, jx, jy, jz, num As Integer
        Dim NN1() As Integer
		
		ReDim NN1(Npoint)
		num = 0
		' Counts the entries of a node's own block that lie above the diagonal, Ndim(Ndim−1)/2.
		' This is 3 when Ndim is 3 and 15 when it is 6.
		ijk = CInt(Ndim * (Ndim - 1) / 2.0#)
		For i = 1 To Npoint
			' Only the mb nodes ending at node i are cleared and later searched for the first
			' coupled column.
			ip = i - mb + 1
			If ip < 0 Then ip = 1
			For j = ip To i
				NN1(j) = 0
			Next j
			jk = KRcomp(i)
			For jx = 1 To Nelem
				kk = 0
				For jy = 1 To 2
					' Renumbered node i is coupled to every node at the other end of an element
					' that touches original node KRcomp(i). Only nodes numbered at or below i are
					' marked.
					If NNelem(jx, jy) = jk Then
						kk = 1
						Exit For
					End If
				Next jy
				If kk > 0 Then
					For jy = 1 To 2
						m = Kcomp(NNelem(jx, jy))
						If m <= i Then NN1(m) = 1
					Next jy
				End If
			Next jx
			' Springs and dampers mark the node itself. Their other end is marked only when it is
			' a real node, meaning the spring has jz greater than 0.
			If Nspring > 0 Then
				For j = 1 To Nspring
					ip1 = KPspring(j, 1)
					jz = KPspring(j, 2)
					If ip1 = jk Or jz = jk Then NN1(i) = 1
					If ip1 = jk Then
						If jz > 0 Then
							m = Kcomp(jz)
							If m <= i Then NN1(m) = 1
						End If
					ElseIf jz = jk Then 
						m = Kcomp(ip1)
						If m <= i Then NN1(m) = 1
					End If
				Next j
			End If
			If Ndamp > 0 Then
				For j = 1 To Ndamp
					ip1 = KPdamp(j, 1)
					jz = KPdamp(j, 2)
					If ip1 = jk Or jz = jk Then NN1(i) = 1
					If ip1 = jk Then
						If jz > 0 Then
							m = Kcomp(jz)
							If m <= i Then NN1(m) = 1
						End If
					ElseIf jz = jk Then 
						m = Kcomp(ip1)
						If m <= i Then NN1(m) = 1
					End If
				Next j
			End If
			' jmin is the lowest coupled node in the window. If none is found, the program stops.
			jmin = 0
			For j = ip To i
				If NN1(j) > 0 Then
					jmin = j
					Exit For
				End If
			Next j
			If jmin = 0 Then
				MsgBox("対象列が見当たらないエラーが発生しました！", , "計算エラー")
				End
			End If
			' For example, with Ndim 3 and jmin=i−1, the count is 2·9−3=15. Its three rows store
			' 4, 5 and 6 entries.
			If Ntype < 3 Then
				jy = i - jmin + 1
				num = num + jy * Ndim * Ndim - ijk
			Else
				jy = 0
				For k = 1 To NvarP(i)
					ijk = ijk + 1
					For m = jmin To i
						If m < i Then
							jy = jy + NvarP(m)
						Else
							jy = jy + k
						End If
					Next m
				Next k
				num = num + jy
			End If
		Next i
		
		'行列格納の最大数決定
		NumEff = num
		' Both coefficient arrays share one layout. Row storage runs from the first coupled node
		' through the diagonal.
		ReDim RKmatb(NumEff), RMmatb(NumEff)
		ReDim Idiag(Nall)
		
		num = 0
		ijk = 0
		For i = 1 To Npoint
			ip = i - mb + 1
			If ip < 0 Then ip = 1
			For j = ip To i
                NN1(j) = 0     ' ※ 0ｸﾘｱ注意
			Next j
			jk = KRcomp(i)
			For jx = 1 To Nelem
				kk = 0
				For jy = 1 To 2
					If NNelem(jx, jy) = jk Then
						kk = 1
						Exit For
					End If
				Next jy
				If kk > 0 Then
					For jy = 1 To 2
						m = Kcomp(NNelem(jx, jy))
						If m <= i Then NN1(m) = 1
					Next jy
				End If
			Next jx
			If Nspring > 0 Then
				For j = 1 To Nspring
					ip1 = KPspring(j, 1)
					jz = KPspring(j, 2)
					If ip1 = jk Or jz = jk Then NN1(i) = 1
					If ip1 = jk Then
						If jz > 0 Then
							m = Kcomp(jz)
							If m <= i Then NN1(m) = 1
						End If
					ElseIf jz = jk Then 
						m = Kcomp(ip1)
						If m <= i Then NN1(m) = 1
					End If
				Next j
			End If
			If Ndamp > 0 Then
				For j = 1 To Ndamp
					ip1 = KPdamp(j, 1)
					jz = KPdamp(j, 2)
					If ip1 = jk Or jz = jk Then NN1(i) = 1
					If ip1 = jk Then
						If jz > 0 Then
							m = Kcomp(jz)
							If m <= i Then NN1(m) = 1
						End If
					ElseIf jz = jk Then 
						m = Kcomp(ip1)
						If m <= i Then NN1(m) = 1
					End If
				Next j
			End If
			
			jmin = 0
			For j = ip To i
				If NN1(j) > 0 Then
					jmin = j
					Exit For
				End If
			Next j
			
			' Each row adds Ndim entries for every earlier node and k entries for its own node.
			' The running total num is therefore the index of diagonal entry ijk.
			If Ntype < 3 Then
				For k = 1 To Ndim
					ijk = ijk + 1
					For m = jmin To i
						If m = i Then
							n = k
						Else
							n = Ndim
						End If
						For kk = 1 To n
							num = num + 1
						Next kk
					Next m
					Idiag(ijk) = num
				Next k
			Else
				For k = 1 To NvarP(i)
					ijk = ijk + 1
					For m = jmin To i
						If m < i Then
							num = num + NvarP(m)
						Else
							num = num + k
						End If
					Next m
					Idiag(ijk) = num
				Next k
			End If
		Next i
	End Sub
	
	''' <summary>
	''' Inverts Amatrix in place by Gauss-Jordan sweeps without row exchange. Each step uses the
	''' diagonal entry as pivot.
	''' </summary>
	Private Sub InvMatCalc(ByVal nx As Integer)
		'逆行列を求める
		
		Dim i, j, k, ii, kk As Integer
		Dim crMax, pivote, c1, cx As Double
		Dim st1 As String
		
		Dim g1 As Graphics = Me.PictureBox1.CreateGraphics()
		Dim g2 As Graphics = Me.PictureBox2.CreateGraphics()
		Dim f1 As New Font("ＭＳ ゴシック", 9)
		Dim b1 As Brush = New SolidBrush(Color.Black)
		st1 = ""
		
		
		' 桁落ちエラーチェック用に行の絶対値最大を求める
		crMax = 0.0
		For i = 1 To nx
			For j = 1 To nx
				cx = Math.Abs(Amatrix(i, j))
				If cx > crMax Then crMax = cx
			Next j
		Next i
		' A pivot smaller than RateEps times the largest absolute entry counts as precision loss
		' and stops the program.
		c1 = crMax * RateEps
		
		i = 1
		
		ii = 9
		System.Windows.Forms.Application.DoEvents()
		kk = 0
		Do 
			If ii = 9 Then
				st1 = "逆行列の計算  k=" & Str(i)
				g1.Clear(Color.White)
				g1.DrawString(st1, f1, b1, 1, 1)
				
				Call Bars3VCom.TimCal(1, st1)
				st1 = "経過時間" & st1
				g2.Clear(Color.White)
				g2.DrawString(st1, f1, b1, 1, 1)
				ii = 0
			Else
				ii = ii + 1
			End If
			
			' ピボット要素を求める
			pivote = Amatrix(i, i)
			
			' 桁落ちチェック
			If Math.Abs(pivote) < c1 Then
				st1 = "桁落ちによるエラーの恐れがあります。計算を中止します。"
				MsgBox(st1, , "逆行列計算エラー")
				End
			End If
			
			' ピボット行をピボット要素で割る
			For j = 1 To nx
				Amatrix(i, j) = Amatrix(i, j) / pivote
			Next j
			
			' ピボット「行」以外の行（ｊ）について
			' ｊ行－Ａｊｋ・ｉ行 （ｊ行：ピボット行以外の行，
			' ｉ行：ピボット行） の計算を実行する．
			For j = 1 To nx
				' Column i is skipped here because its old values are the multipliers cx. They
				' must stay intact until each row has used them.
				If j <> i Then
					cx = Amatrix(j, i)
					If cx <> 0 Then
						For k = 1 To nx
							If k <> i Then
								Amatrix(j, k) = Amatrix(j, k) - cx * Amatrix(i, k)
							End If
						Next k
					End If
				End If
			Next j
			
			' 列ベクトル部分の作成（ピボット列の操作）
			For j = 1 To nx
				' The pivot column becomes −a(j,i)/pivot, and then the pivot itself becomes
				' 1/pivot. For a 1×1 matrix [4] the result is 0.25.
				Amatrix(j, i) = -Amatrix(j, i) / pivote
			Next j
			
			' ピボット要素そのものを1／ピボットにする．
			Amatrix(i, i) = 1.0# / pivote
			
			' Progress is redrawn every 10 pivots, and DoEvents is called every 100.
			i = i + 1
			If kk < 99 Then
				kk = kk + 1
			Else
				System.Windows.Forms.Application.DoEvents()
				kk = 0
			End If
			
		Loop Until i > nx
		
		g1.Dispose()
		g2.Dispose()
		f1.Dispose()
		b1.Dispose()
		
	End Sub
	
End Class
