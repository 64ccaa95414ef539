' Builds and solves the eigenproblem of a bar model. MatrixMake first renumbers the nodes by
' coordinate sorts to shrink the band, and the renumbering is kept only when its bandwidth beats
' the input numbering. It then assembles the element matrices into skyline arrays (RKmatb, RMmatb,
' indexed through Idiag), marks the Dirichlet freedoms in Nodemb, squeezes those freedoms out in
' MatrixReduct, and adds the mass values through the Lcomp map that MatrixReduct leaves. The
' solvers share Amatrix and the fields Epsa, Kiter and Kmax: JacobiCalc diagonalises it in place,
' Lanczos replaces it with an Alpha/Beta tridiagonal matrix, and QRCalc iterates on it with
' shifts. Reciprocal turns the stored eigenvalues into their inverses, and the long loops draw
' progress text on PictureBox1/PictureBox2 and call DoEvents.
Option Strict Off
Option Explicit On

Partial Public Class Bars3VCal3
	'固有値計算
	Private Sub JacobiCalc(ByVal nx As Integer)
		'---------------------------------------------------------
		'   FUNCTION : ヤコビ法による固有値問題の計算         
		'   PARAMETER : NX---配列要素のサイズ(I)
		'      ARAMTRIX は固有値問題の実対象行列　(B)
		'      入力として与えられ, 
		'      出力として固有値が, ARAMTRIX の対角項
		'      に求められる.
		'      固有ベクトルの要素は VMATRIX に求められる.
		'       副対角項 (下三角部分) の情報は消失する. 
		'-------------------------------------------------------------------
		Dim Phead, Pcondi, Stitle, Ptime As String
		Dim ip, jp, ix, ixp As Integer
		Dim jx, kx, l, m As Integer
		Dim alfa, betw As Double
		Dim gama, delta As Double
		Dim cosin, sinus As Double
		Dim azero As Double
		Dim bz0, be0, bzz As Double
		Dim wx As Double
		Dim nitem As Integer
		Dim grp1 As Graphics
		Dim grp2 As Graphics
		Dim fnt As New Font("ＭＳ ゴシック", 9)
		Dim brs As Brush = New SolidBrush(Color.Black)
		'
		grp1 = PictureBox1.CreateGraphics
		grp2 = PictureBox2.CreateGraphics
		Ptime = ""
		' ReDim zero-fills the array, so setting the diagonal gives the identity. Each rotation
		' below then mixes two columns, so column k ends as the eigenvector that pairs with the
		' final Amatrix(k,k).
		ReDim Vmatrix(nx, nx)
		'初期値設定--------------------------
		For ix = 1 To nx
			Vmatrix(ix, ix) = 1.0
		Next
		'初期閾値計算-------------------
		azero = 0.0
		' The threshold comes from the largest upper-triangle entry, compared by signed value from
		' a start of 0. It is scaled by RateEps into the shared Epsa, which QRCalc also reads as
		' its tolerance.
		For jx = 1 To nx
			For kx = jx To nx
				bzz = Amatrix(jx, kx)
				If bzz > azero Then
					azero = bzz
				End If
			Next kx
		Next jx
		Epsa = azero * RateEps
		'反復計算-------------------
		nitem = Int(nx / 10)
		If nx - 10 * nitem = 0 Then
			nitem = nitem - 1
		End If
		Phead = "Jacobi 繰返し回数"
		Pcondi = "経過時間"
		Kiter = 0
		' Starting m at 9 redraws the progress text on the first pass and then on every tenth
		' iteration (Kiter 1, 11, 21, ...).
		m = 9
		Do
			Kiter = Kiter + 1
			If m = 9 Then
				System.Windows.Forms.Application.DoEvents()
				Stitle = Phead & Str(Kiter)
				grp1.Clear(Color.White)
				grp1.DrawString(Stitle, fnt, brs, 1.0!, 1.0!)
				TimCal(1, Ptime)
				Stitle = Pcondi & Ptime
				grp2.Clear(Color.White)
				grp2.DrawString(Stitle, fnt, brs, 1.0!, 1.0!)
				m = 0
			Else
				m = m + 1
			End If
			' l stays 0 when no block found a pivot above Epsa in this sweep, and that ends the Do
			' loop.
			l = 0
			For ix = 0 To nitem
				ip = 10 * ix + 1
				If ix = nitem Then
					' The last block stops at nx-1 because row nx has no entry to the right of its
					' diagonal.
					ixp = nx - 1
				Else
					ixp = ip + 9
				End If
				azero = 0.0
				' The For bounds are fixed on entry, so reassigning ip inside does not change the
				' scan range. Afterwards ip and jp (jp>ip) name the block's largest off-diagonal
				' magnitude.
				For jx = ip To ixp
					For kx = jx + 1 To nx
						bzz = Amatrix(jx, kx)
						wx = Math.Abs(bzz)
						If wx > azero Then
							ip = jx
							jp = kx
							azero = wx
						End If
					Next kx
				Next jx
				If azero > Epsa Then
					l = 1
					'前処理
					bz0 = Amatrix(ip, ip)
					be0 = Amatrix(jp, jp)
					bzz = bz0 - be0
					betw = Amatrix(ip, jp)
					' alfa/(2*beta) is the tangent of the rotation angle that zeroes A(ip,jp). For
					' A(ip,ip)=A(jp,jp)=0 and A(ip,jp)=1: alfa=2, gama=1 and
					' cosin=sinus=1/sqrt(2).
					alfa = -bzz + Math.Sqrt(bzz * bzz + 4.0# * azero * azero)
					delta = 2.0# * betw
					gama = alfa / delta
					cosin = 1.0# / Math.Sqrt(1.0# + gama * gama)
					sinus = cosin * gama
					'ベクトルの基本回転
					For jx = 1 To nx
						bzz = Vmatrix(jx, ip)
						Vmatrix(jx, ip) = cosin * bzz + sinus * Vmatrix(jx, jp)
						Vmatrix(jx, jp) = cosin * Vmatrix(jx, jp) - sinus * bzz
					Next jx
					'行列の基本回転
					For jx = 1 To ip - 1
						bzz = Amatrix(jx, ip)
						Amatrix(jx, ip) = cosin * bzz + sinus * Amatrix(jx, jp)
						Amatrix(jx, jp) = cosin * Amatrix(jx, jp) - sinus * bzz
					Next jx
					For jx = ip + 1 To jp - 1
						bzz = Amatrix(ip, jx)
						Amatrix(ip, jx) = cosin * bzz + sinus * Amatrix(jx, jp)
						Amatrix(jx, jp) = cosin * Amatrix(jx, jp) - sinus * bzz
					Next jx
					For jx = jp + 1 To nx
						bzz = Amatrix(ip, jx)
						Amatrix(ip, jx) = cosin * bzz + sinus * Amatrix(jp, jx)
						Amatrix(jp, jx) = cosin * Amatrix(jp, jx) - sinus * bzz
					Next jx
					'後処理
					bzz = Amatrix(ip, ip)
					be0 = 2.0# * cosin * sinus * Amatrix(ip, jp)
					bz0 = cosin * cosin * bzz + be0
					Amatrix(ip, ip) = bz0 + sinus * sinus * Amatrix(jp, jp)
					bz0 = cosin * cosin * Amatrix(jp, jp) + sinus * sinus * bzz
					Amatrix(jp, jp) = bz0 - be0
					Amatrix(ip, jp) = 0.0
				End If
			Next ix
		Loop Until Kiter >= Kmax Or l = 0
		grp1.Dispose()
		grp2.Dispose()
		fnt.Dispose()
		brs.Dispose()
	End Sub
	Private Sub Lanczos(ByVal nx As Integer)
		'--------------------------------------------------------------
		'   FUNCTION : ランチョス法による三重対角行列の計算   
		'   PARAMETER : NX--- 行列の大きさ(I)
		'      AMATRIX は実対象行列　(B)
		'      入力として与えられ, 出力として用いられる. 
		'      CBETA の情報は消失する. 
		'      MSET は求める三重対角行列の大きさ (I)
		'          ALPHA() は得られる対角要素  (O)
		'          BETA() は三重対角行列の副対角要素. 
		'---------------------------------------------------------------------------
		Dim Stitle, Pcondi As String
		Dim kx, jx As Integer
		Dim ikz, ikz1 As Integer
		Dim ikflg As Integer
		Dim alfa, bz0, bz1, ph0 As Double
		Dim bzz As Double
		Dim wk1 As Double
		Dim vectp() As Double
		Dim vect0() As Double
		Dim vectz() As Double
		Dim vectt() As Double
		Dim Smatrix(,) As Double
		Dim grp1 As Graphics
		Dim grp2 As Graphics
		Dim fnt As New Font("ＭＳ ゴシック", 9)
		Dim brs As Brush = New SolidBrush(Color.Black)
		'
		ReDim vectp(nx)
		ReDim vect0(nx)
		ReDim vectz(nx)
		ReDim vectt(nx)
		' Row k of Smatrix keeps the k-th Lanczos vector so that later vectors can be
		' re-orthogonalised against it.
		ReDim Smatrix(NumL, nx)
		grp1 = PictureBox1.CreateGraphics
		grp2 = PictureBox2.CreateGraphics
		Pcondi = ""
		'初期ベクトルの設定-------------------------------------
		wk1 = 1.0# / Math.Sqrt(nx)
		For kx = 1 To nx
			vect0(kx) = wk1
		Next kx
		Beta(0) = 0.0
		ikflg = 0
		For ikz = 1 To NumL
			Try
				'===============前処理===============================
				'---------ベクトルｐとαの計算---------------------
				Stitle = "Lnaczos法  k=" & Str(ikz)
				grp1.Clear(Color.White)
				grp1.DrawString(Stitle, fnt, brs, 1.0!, 1.0!)
				TimCal(1, Pcondi)
				Stitle = "経過時間" & Pcondi
				grp2.Clear(Color.White)
				grp2.DrawString(Stitle, fnt, brs, 1.0!, 1.0!)
				'
				For kx = 1 To nx
					bzz = 0.0
					For jx = 1 To nx
						bzz = bzz + Amatrix(kx, jx) * vect0(jx)
					Next jx
					vectp(kx) = bzz
				Next kx
				bzz = 0.0
				For kx = 1 To nx
					bzz = bzz + vect0(kx) * vectp(kx)
				Next kx
				' A Rayleigh quotient this close to zero stops the run, just as a thrown exception
				' does.
				If Math.Abs(bzz) < 1.0E-32 Then
					ikflg = 1
				Else
					Alpha(ikz) = bzz
					'--------------ベクトルｚの計算----------------------------
					bz0 = 0.0
					For kx = 1 To nx
						' Three-term recurrence: z = A*v - Alpha(k)*v - Beta(k-1)*v_prev, with bz0
						' collecting |z|^2.
						ph0 = vectp(kx) - Alpha(ikz) * vect0(kx)
						vectz(kx) = ph0 - Beta(ikz - 1) * vectt(kx)
						bzz = vectz(kx)
						bz0 = bz0 + bzz * bzz
					Next kx
					' On the last step Beta(NumL) and the next vector are not formed, because the
					' NumL-sized tridiagonal matrix does not use them.
					If ikz < NumL Then
						'----------------βの計算---------------------------
						bz1 = Math.Sqrt(bz0)
						Beta(ikz) = bz1
						'----------------ベクトルtの計算-----------------------------
						bz1 = 1.0# / Beta(ikz)
						For kx = 1 To nx
							vectt(kx) = vect0(kx)
							Smatrix(ikz, kx) = vectt(kx)
							vect0(kx) = bz1 * vectz(kx)
						Next kx
					End If
					If ikz > 1 Then
						'===============再直交化の処理==================
						For ikz1 = 1 To ikz - 1
							'----------ikz1<ikzとのtベクトル1の内積をとる--------
							alfa = 0.0
							For kx = 1 To nx
								alfa = alfa + vect0(kx) * Smatrix(ikz1, kx)
							Next kx
							wk1 = alfa
							If Math.Abs(wk1) < EpsT Then
								wk1 = 0.0
							End If
							vectp(ikz1) = wk1
						Next ikz1
						'--------------ikz1が1からikz-1までのt(ikz1)に対してt(h-1)の補正を行う----------
						For ikz1 = 1 To ikz - 1
							wk1 = vectp(ikz1)
							If wk1 <> 0.0 Then
								For kx = 1 To nx
									vect0(kx) = vect0(kx) - wk1 * Smatrix(ikz1, kx)
								Next kx
							End If
						Next ikz1
					End If
				End If
			Catch
				ikflg = 1
			End Try
			If ikflg > 0 Then
				' NumL shrinks to the number of completed steps, and Mset is capped to it so that
				' no more eigenvalues are requested than the matrix has.
				NumL = ikz - 1
				If NumL < Mset Then
					Mset = NumL
				End If
				Exit For
			End If
			System.Windows.Forms.Application.DoEvents()
		Next ikz
		'---------------------------------------------------------------------
		'对角化の処理   ---------------------
		'---------------------------------------------------------------------
		For kx = 1 To NumL
			For jx = 1 To NumL
				Amatrix(kx, jx) = 0.0
			Next jx
		Next kx
		For kx = 1 To NumL
			Amatrix(kx, kx) = Alpha(kx)
			If kx < NumL Then
				Amatrix(kx, kx + 1) = Beta(kx)
			End If
			' For kx=1 this writes Amatrix(1,0), which gets Beta(0)=0.
			Amatrix(kx, kx - 1) = Beta(kx - 1)
		Next kx
		grp1.Dispose()
		grp2.Dispose()
		fnt.Dispose()
		brs.Dispose()
	End Sub
	Private Sub MatMaxCalc()
		'-------------------------------------------------------------
		'  FUNCTION : 行列の最大要素を求める　　
		'-------------------------------------------------------------
		Dim ikz, kp As Integer
		'-----------------------------
		For ikz = 1 To Norder
			' Idiag(ikz) is the skyline position of column ikz's diagonal, so only diagonal terms
			' are compared. The maxima are not reset here, so earlier values of RMmax, RKmax and
			' Cmax take part.
			kp = Idiag(ikz)
			If RMmatb(kp) > RMmax Then
				RMmax = RMmatb(kp)
			End If
			If RKmatb(kp) > RKmax Then
				RKmax = RKmatb(kp)
			End If
			If KindVEqua > 0 Then
				If Cmatb(kp) > Cmax Then
					Cmax = Cmatb(kp)
				End If
			End If
		Next ikz
	End Sub
	Private Sub MatrixMake()
		Dim Stitle, Phead, Pcondi As String
		Dim ikz, ikz1 As Integer
		Dim ier1, ier, knum, mbd, nelp As Integer
		Dim mdf As Integer
		Dim xbuf() As Single
		Dim ybuf() As Single
		Dim zbuf() As Single
		Dim grp1 As Graphics
		Dim grp2 As Graphics
		Dim fnt As New Font("ＭＳ ゴシック", 9)
		Dim brs As Brush = New SolidBrush(Color.Black)
		'
		grp1 = PictureBox1.CreateGraphics
		grp2 = PictureBox2.CreateGraphics
		Stitle = ""
		ReDim xbuf(Npoint)
		ReDim ybuf(Npoint)
		ReDim zbuf(Npoint)
		' The coordinates are copied into buffers for the renumbering sort and erased as soon as
		' PnumImproveNew has set Kcomp and the half-bandwidth mbd.
		AxisValueTreat(xbuf, ybuf, zbuf)
		'節点番号の改善
		PnumImproveNew(mbd, xbuf, ybuf, zbuf)
		'
		Erase xbuf
		Erase ybuf
		Erase zbuf
		System.Windows.Forms.Application.DoEvents()
		'バンド幅の計算
		Mband = mbd
		'frontの初期設定
		InitialSet1()
		InitialSet2(mbd)
		'要素のスタティックマトリックス組みたて
		Phead = "要素計算中  "
		grp1.Clear(Color.White)
		grp1.DrawString(Phead, fnt, brs, 1.0!, 1.0!)
		TimCal(1, Stitle)
		Pcondi = "経過時間" & Stitle
		grp2.Clear(Color.White)
		grp2.DrawString(Pcondi, fnt, brs, 1.0!, 1.0!)
		System.Windows.Forms.Application.DoEvents()
		knum = 0
		' Each element's matrix is built and stored in turn. knum counts 0..99, so DoEvents runs
		' once per hundred elements.
		For ikz = 1 To Nelem
			ElemMatrix(ikz, 0)
			StoreS()
			If knum < 99 Then
				knum = knum + 1
			Else
				System.Windows.Forms.Application.DoEvents()
				knum = 0
			End If
		Next ikz
		If Nspring > 0 Then
			SpringSet()
		End If
		'Dirichlet境界条件---------------------------------------
		For ikz1 = 1 To Nbound
			' Global freedom address: with Ndim=3, node 4 gives ier1=9 and freedoms 10-12. For
			' Ntype 3 each node has NvarPD freedoms starting at LrD.
			If Ntype < 3 Then
				ier1 = Ndim * (Nrest(ikz1) - 1)
				mdf = Ndim
			Else
				ier1 = LrD(Nrest(ikz1)) - 1
				mdf = NvarPD(Nrest(ikz1))
			End If
			For ier = 1 To mdf
				If Jdirect(ikz1, ier) > 0 Then
					nelp = ier1 + ier
					' Nodemb=0 marks a constrained freedom. MatrixReduct removes it from the
					' skyline, and MmatSet skips it.
					Nodemb(nelp) = 0
				End If
			Next ier
		Next ikz1
		' The order that follows matters, because MmatSet and CmatSet rely on the Lcomp and Idiag
		' that MatrixReduct leaves behind.
		System.Windows.Forms.Application.DoEvents()
		'対称行列の縮小--------------------------------
		MatrixReduct()
		'-- 質量マトリックス値をセット
		MmatSet()
		'-- 減衰マトリックス値をセット 
		If KindVEqua > 0 Then
			CmatSet()
		End If
		System.Windows.Forms.Application.DoEvents()
		'------最大要素の計算
		MatMaxCalc()
		grp1.Dispose()
		grp2.Dispose()
		fnt.Dispose()
		brs.Dispose()
	End Sub
	Private Sub MatrixReduct()
		' Lcomp maps each original freedom to its position in the renumbered system. Removed
		' freedoms get 0, and later ones slide down by one each time a freedom is removed.
		Dim NALL2 As Integer
		Dim NP As Integer
		Dim NM As Integer
		Dim NP1 As Integer
		Dim NP2 As Integer
		Dim NP2W As Integer
		Dim NDG As Integer
		Dim k As Integer
		Dim ADDR1, ADDR2, SBNDH As Integer
		Dim SBNDE, SBNDD As Integer
		Dim NUM As Integer
		Dim IX, IXN, KNUM As Integer
		Dim nadd1, lr2 As Integer
		'-----------------------------------
		ReDim Lcomp(Nall)
		'ノード番号の設定
		If Ntype < 3 Then
			' With fixed Ndim: Ndim=3 and Kcomp(2)=5 map freedoms 4-6 to 13-15.
			For NP = 1 To Npoint
				ADDR1 = Ndim * (NP - 1)
				ADDR2 = Ndim * (Kcomp(NP) - 1)
				For k = 1 To Ndim
					ADDR1 = ADDR1 + 1
					ADDR2 = ADDR2 + 1
					Lcomp(ADDR1) = ADDR2
				Next k
			Next NP
		Else
			' With variable freedoms the original addresses run on as a total of NvarPD, while the
			' new addresses start at Lr(NP).
			NP2W = 0
			For NP = 1 To Npoint
				ADDR1 = NP2W
				ADDR2 = Lr(NP) - 1
				NDG = NvarPD(NP)
				For k = 1 To NDG
					ADDR1 = ADDR1 + 1
					ADDR2 = ADDR2 + 1
					Lcomp(ADDR1) = ADDR2
				Next k
				NP2W = NP2W + NDG
			Next NP
		End If
		' NALL2 is the current order of the shrinking matrix, while Nall still counts the original
		' freedoms.
		NALL2 = Nall
		System.Windows.Forms.Application.DoEvents()
		'------------------------------
		'行列の縮小と全体剛性マトリックスの圧縮
		'------------------------------
		KNUM = 0
		For NP = 1 To Nall
			If Nodemb(NP) = 0 Then
				'---------全体剛性マトリックスの圧縮---------
				NM = Lcomp(NP)
				For NP1 = 1 To Nall
					If Lcomp(NP1) > NM Then
						Lcomp(NP1) = Lcomp(NP1) - 1
					End If
				Next NP1
				Lcomp(NP) = 0
				'--行列の縮小-------
				If NM < NALL2 Then
					' Column j of the skyline occupies Idiag(j-1)+1..Idiag(j), and its last entry
					' is the diagonal. Row NM of column NP1 sits at Idiag(NP1)-(NP1-NM), and it is
					' stored only if that address is above Idiag(NP1-1).
					SBNDE = NM + Mband - 1
					If SBNDE > NALL2 Then
						SBNDE = NALL2
					End If
					' Columns are handled from right to left, so shifting a higher column's data
					' never moves the addresses still to be computed for lower columns.
					For NP1 = SBNDE To NM + 1 Step -1
						SBNDH = NP1 - NM
						SBNDD = Idiag(NP1) - SBNDH
						If SBNDD > Idiag(NP1 - 1) Then
							For NP2 = SBNDD + 1 To NumEff
								NP2W = NP2 - 1
								RKmatb(NP2W) = RKmatb(NP2)
								RMmatb(NP2W) = RMmatb(NP2)
							Next NP2
							RKmatb(NumEff) = 0.0!
							RMmatb(NumEff) = 0.0!
							NumEff = NumEff - 1
							For nadd1 = NP1 To NALL2
								Idiag(nadd1) = Idiag(nadd1) - 1
							Next nadd1
						End If
					Next NP1
				End If
				' Column NM (NUM entries) is then cut out. With Idiag=1,3,6 and NM=2, Mband=2: the
				' row pass gives Idiag=1,3,5, then NUM=2 and the result is Idiag=1,3 with
				' NumEff=3.
				NUM = Idiag(NM) - Idiag(NM - 1)
				If NM < NALL2 Then
					For IX = Idiag(NM) + 1 To NumEff
						IXN = IX - NUM
						RKmatb(IXN) = RKmatb(IX)
						RMmatb(IXN) = RMmatb(IX)
					Next IX
					For nadd1 = NM + 1 To NALL2
						Idiag(nadd1 - 1) = Idiag(nadd1) - NUM
					Next nadd1
				End If
				'-----行列の最後部を０セット---------
				For lr2 = 1 To NUM
					RKmatb(NumEff - lr2 + 1) = 0.0
					RMmatb(NumEff - lr2 + 1) = 0.0
				Next lr2
				NALL2 = NALL2 - 1
				NumEff = NumEff - NUM
			End If

			If KNUM < 99 Then
				KNUM = KNUM + 1
			Else
				System.Windows.Forms.Application.DoEvents()
				KNUM = 0
			End If
		Next NP
	End Sub
	''' <summary>
	''' nsort is already ordered by the primary key in work. Each run of equal keys is reordered by
	''' the coordinate chosen by kbuf(2), and ties in that coordinate by the one chosen by kbuf(3).
	''' </summary>
	Private Sub MiniSort2(ByVal kbuf() As Integer, ByRef nsort() As Integer, ByVal work() As Single, ByVal xbuf() As Single, ByVal ybuf() As Single, ByVal zbuf() As Single)
		'----------------------------------------------------------------------
		' データ列の整列(データ列が同一値であった時)
		' NSIZEだけ配置されているNUMBER内の
		' 　  NSIZEだけ配置されているDATAの小さい順とする。NUMBERはデータの番号
		'  NSIZEは配列要素数
		'ただし対称行列の要素を選択している。
		'-----------------------------------------------------------------------
		Dim kz, k, i, mdg1, ike, ikz, mdg5, mtmp As Integer
		Dim mdg2, mdg3, mp1, mp2 As Integer
		Dim asave As Single
		Dim nbuf3(10) As Integer
		Dim NSUB1(10) As Integer
		Dim NSUB2(10) As Integer
		Dim ELMUL(10) As Single
		Dim FITEM(10) As Single
		'-------------------------------------
		kz = 1
		Do
			' kz stays below Npoint, so work(kz+1) never passes Npoint.
			If work(kz) <> work(kz + 1) Then
				'同一項目なし
				kz = kz + 1
			Else
				'同一項目であた，配列をメモリー
				asave = work(kz)
				mdg1 = kz
				For k = kz + 1 To Npoint
					If asave <> work(k) Then
						Exit For
					End If
					mdg2 = k
				Next k
				' i is the run length (at least 2), and mdg1..mdg2 are its positions in nsort.
				i = mdg2 - mdg1 + 1
				ReDim NSUB1(i)
				ReDim ELMUL(i)

				mdg3 = 0
				For k = mdg1 To mdg2
					mdg3 = mdg3 + 1
					' NSUB1 starts as 1..i and is read afterwards as positions within the run.
					NSUB1(mdg3) = mdg3
					ike = nsort(k)
					Select Case kbuf(2)
						Case 1
							ELMUL(mdg3) = xbuf(ike)
						Case 2
							ELMUL(mdg3) = ybuf(ike)
						Case 3
							ELMUL(mdg3) = zbuf(ike)
					End Select
				Next k
				'新しく得たデータの整列
				ShellSortStd(i, NSUB1, ELMUL)
				'第三段階のデータソーティング
				ikz = 1
				Do
					' Equal secondary values form a sub-run mp1..mp2, which is sorted again by the
					' third coordinate.
					If ELMUL(ikz) = ELMUL(ikz + 1) Then
						asave = ELMUL(ikz)
						mp1 = ikz
						For k = ikz + 1 To i
							If asave <> ELMUL(k) Then
								Exit For
							End If
							mp2 = k
						Next k
						'新しい配列の要素数
						mtmp = mp2 - mp1 + 1
						ReDim nbuf3(mtmp)
						ReDim NSUB2(mtmp)
						ReDim FITEM(mtmp)
						mdg3 = 0
						For k = mp1 To mp2
							mdg3 = mdg3 + 1
							nbuf3(mdg3) = NSUB1(k)
							NSUB2(mdg3) = mdg3
							' NSUB1(k) is a position in the run, so adding mdg1-1 gives back the
							' node in nsort.
							ike = nsort(mdg1 + (NSUB1(k) - 1))
							Select Case kbuf(3)
								Case 1
									FITEM(mdg3) = xbuf(ike)
								Case 2
									FITEM(mdg3) = ybuf(ike)
								Case 3
									FITEM(mdg3) = zbuf(ike)
							End Select
						Next k
						'第3段階で得たデータの整列
						ShellSortStd(mtmp, NSUB2, FITEM)
						'新しい配列の並び替え
						For k = 1 To mtmp
							mdg3 = mp1 + k - 1
							' nbuf3 holds the sub-run's positions before sorting, and NSUB2 gives
							' their new order.
							NSUB1(mdg3) = nbuf3(NSUB2(k))
						Next k

						ikz = mp2 + 1
					Else
						ikz = ikz + 1
					End If
				Loop Until ikz >= i
				'新しいデータの第1段階の再配置
				For k = 1 To i
					mdg3 = mdg1 + NSUB1(k) - 1
					NSUB1(k) = nsort(mdg3)
				Next k
				'第１段階のデータのソート
				For k = 1 To i
					mdg5 = mdg1 + k - 1
					nsort(mdg5) = NSUB1(k)
				Next k
				kz = mdg2 + 1
			End If
		Loop Until kz >= Npoint
	End Sub
	Private Sub MmatSet()
		Dim ikz, ikz1, kp As Integer
		'-----------------------------
		ikz = 0
		' RMmatrix is indexed by the count of free freedoms in original order, and each value is
		' added to the diagonal of its compact column.
		For ikz1 = 1 To Nall
			' The Lcomp and Idiag used here come from MatrixReduct, so this must run after it.
			If Nodemb(ikz1) > 0 Then
				ikz = ikz + 1
				kp = Lcomp(ikz1)
				RMmatb(Idiag(kp)) = RMmatb(Idiag(kp)) + RMmatrix(ikz)
			End If
		Next ikz1
	End Sub
	Private Sub NvarPSet()
		'------------------------------------------------------------------------
		' 目的:      節点の可動自由度を定義する
		'	NVARP(kp)  ... 全体節点番号kpの自由度
		'-------------------------------------------------------------------------
		Dim kp As Integer
		Dim lk, ike, ikz As Integer
		'-----------------------------------
		'節点の節点自由度の設定
		For kp = 1 To Npoint
			' Every node defaults to 3 freedoms. The first two nodes of each element with
			' KindElem>1 get 6, and a shared node keeps 6 once set. Slots are indexed by the
			' renumbered node.
			NvarP(Kcomp(kp)) = 3
		Next kp
		'要素の節点数増分の設定
		For ikz = 1 To Nelem
			If KindElem(ikz) > 1 Then
				For lk = 1 To 2
					ike = NNelem(ikz, lk)
					NvarP(Kcomp(ike)) = 6
				Next lk
			End If
		Next ikz
	End Sub
	Private Sub NvarPSet2(ByVal kcbuf() As Integer, ByRef nvarb() As Integer)
		'------------------------------------------------------------------------
		' 目的:      節点の可動自由度を定義する
		'	NVARP(kp)  ... 全体節点番号kpの自由度
		'-------------------------------------------------------------------------
		Dim kp As Integer
		Dim lk, ike, ikz As Integer
		'-----------------------------------
		'節点の節点自由度の設定
		For kp = 1 To Npoint
			' The same rule is applied through the caller's numbering kcbuf and written into
			' nvarb, so trial orderings do not touch NvarP.
			nvarb(kcbuf(kp)) = 3
		Next kp
		'要素の節点数増分の設定
		For ikz = 1 To Nelem
			If KindElem(ikz) > 1 Then
				For lk = 1 To 2
					ike = NNelem(ikz, lk)
					nvarb(kcbuf(ike)) = 6
				Next lk
			End If
		Next ikz
	End Sub
	Private Sub PnumImproveNew(ByRef mb As Integer, ByVal xbuf() As Single, ByVal ybuf() As Single, ByVal zbuf() As Single)
		'----------------------------------------------------------------------------
		'   FUNCTION NPRNUMNEW  
		'   PARAMETER MB....半帯域幅
		'-----------------------------------------------------------------------------
		Dim i, k, ncase, kp As Integer
		Dim maxp As Integer
		Dim minp As Single
		Dim mb2, nc, ns, mw As Integer
		Dim kaxis(3) As Integer
		Dim kcomw(3) As Integer
		Dim NSORT(Npoint) As Integer
		Dim kcomq(Npoint) As Integer
		Dim dsp(3) As Single
		'------------------------------------------------
		ReDim Kcomp(Npoint)
		ReDim KRcomp(Npoint)
		ReDim NvarP(Npoint)
		' The input numbering is the baseline, and maxp is its bandwidth.
		For i = 1 To Npoint
			Kcomp(i) = i
		Next i
		If Ntype = 3 Then
			NvarPSet2(Kcomp, NvarP)
		End If
		'--バンド幅の生成-------
		If Ntype < 3 Then
			BandWidth2(maxp, Kcomp)
		Else
			BandWidth3(maxp, Kcomp, NvarP)
		End If
		'初期座標値
		For k = 1 To Nelem
			KdrawElem(k) = 1
		Next k
		' The Axismax/Axismin extents read below are taken after this call.
		AxisCheck(1, Nelem, minp, xbuf, ybuf, zbuf)
		mb2 = 0
		' Each axis in turn is the primary sort key. Of the other two, the one with the larger
		' extent comes second. With extents x=10, y=2, z=5, case 1 sorts by x, then z, then y.
		For ncase = 1 To 3
			kaxis(1) = ncase
			Select Case ncase
				Case 1
					ns = 2
					mw = 3       'x --> y --> z
				Case 2
					ns = 3
					mw = 1       'y --> z --x
				Case 3
					ns = 1
					mw = 2       'z ---x ---y
			End Select
			dsp(ns) = Axismax(ns) - Axismin(ns)
			dsp(mw) = Axismax(mw) - Axismin(mw)
			If dsp(ns) > dsp(mw) Then
				kaxis(2) = ns
				kaxis(3) = mw
			Else
				kaxis(2) = mw
				kaxis(3) = ns
			End If
			ShellSort2(kaxis, NSORT, xbuf, ybuf, zbuf)
			If Ntype = 3 Then
				NvarPSet2(NSORT, kcomq)
			End If
			If Ntype < 3 Then
				BandWidth2(mb, NSORT)
			Else
				BandWidth3(mb, NSORT, kcomq)
			End If
			nc = 0
			' Case 1 is always kept. Later cases replace it only with a strictly smaller band, so
			' ties keep the earlier case.
			If ncase = 1 Or mb < mb2 Then
				nc = 1
			End If
			If nc > 0 Then
				For i = 1 To 3
					kcomw(i) = kaxis(i)
				Next i
				mb2 = mb
			End If
		Next ncase
		' The best ordering is sorted again because mb and NSORT still hold the case 3 results. It
		' is adopted only if it beats the input numbering.
		If mb2 < maxp Then
			For i = 1 To 3
				kaxis(i) = kcomw(i)
			Next i
			ShellSort2(kaxis, NSORT, xbuf, ybuf, zbuf)
			If Ntype = 3 Then
				NvarPSet2(NSORT, kcomq)
			End If
			If Ntype < 3 Then
				BandWidth2(mb, NSORT)
			Else
				BandWidth3(mb, NSORT, kcomq)
			End If
			For i = 1 To Npoint
				Kcomp(i) = NSORT(i)
			Next i
			If Ntype = 3 Then
				For i = 1 To Npoint
					NvarP(i) = kcomq(i)
				Next i
			End If
		Else
			' Otherwise the identity numbering stays and mb reports its bandwidth.
			mb = maxp
		End If
		'KRcomp()のセット
		For i = 1 To Npoint
			kp = Kcomp(i)
			KRcomp(kp) = i
		Next i
	End Sub
	''' <summary>
	''' ic is set to 1 once emax is at most Epsa after the first iteration. If Kmax iterations pass
	''' without that, ic stays 0.
	''' </summary>
	Private Sub QRCalc(ByRef ic As Integer, ByVal istage As Integer, ByVal nmatp As Integer, ByRef bsum As Double, ByRef bpro As Double, ByRef emax As Double)
		'-----------------------------------------------------------------
		'   FUNCTION : 三重対角行列をシングルQR法によって解く.
		'    
		'   PARAMETER : IC---状態コード (O)
		'        0....正常終了   1....反復回数増し過ぎ.
		'          ISTAGE.....状態番号(I)
		'                0...ダブルQRの時. 1..シングルQRの時.
		'          NMATP....問題の次数.
		'         ALPHA() ... 対角要素 (ISTAGE = 1の時 入力値)
		'                　　 (ISTAGE = 0の時　利用されない)
		'          BETA() ....副対角要素 (ISTAGE=1の時入力値)
		'        　 (ISTAGE=0の時は最終的にシフト値βとして出力). 
		'          BSUM, BPRO....ダブルQR用付加配列 (I/O)
		'                ISTAGE=1の時は利用されない.
		'          EMAX ....最終出力時は相殺項. 
		'---------------------------------------------------------------------
		Dim Stitle, Phead, Pcondi As String
		Dim kp, jp, ncnt As Integer
		Dim ibnd, nmtp2 As Integer
		Dim bz As Double
		Dim grp1 As Graphics
		Dim grp2 As Graphics
		Dim fnt As New Font("ＭＳ ゴシック", 9)
		Dim brs As Brush = New SolidBrush(Color.Black)
		'
		grp1 = PictureBox1.CreateGraphics
		grp2 = PictureBox2.CreateGraphics
		Phead = ""
		Pcondi = ""
		Select Case istage
			Case 0
				Phead = "ﾀﾞﾌﾞﾙ"
			Case 1
				Phead = "ｼﾝｸﾞﾙ"
		End Select
		Phead = Phead & "QR  n=" & Str(nmatp)
		nmtp2 = nmatp - 1
		Kiter = 0
		ic = 0
		Do
			Kiter = Kiter + 1
			Stitle = Phead & "  k=" & Str(Kiter)
			grp1.Clear(Color.White)
			grp1.DrawString(Stitle, fnt, brs, 1.0!, 1.0!)
			TimCal(1, Pcondi)
			Stitle = "経過時間" & Pcondi
			grp2.Clear(Color.White)
			grp2.DrawString(Stitle, fnt, brs, 1.0!, 1.0!)
			If istage = 0 Then
				If Kiter = 1 Then 'nfrag=0の時のみ実行
					bsum = 0.0
					bpro = 0.0
				Else
					CoeffCalc(bsum, bpro, nmtp2)
				End If
				BmatSet(bsum, bpro, nmatp)
			Else
				' Single shift: the first pass uses 0, and later passes use the current last
				' diagonal entry, which is removed from B and added back after the step.
				If Kiter = 1 Then
					bpro = 0.0
				Else
					bpro = Amatrix(nmatp, nmatp)
				End If
				For kp = 1 To nmatp
					For jp = 1 To nmatp
						Bmatrix(kp, jp) = Amatrix(kp, jp)
					Next jp
				Next kp
				For kp = 1 To nmatp
					Bmatrix(kp, kp) = Bmatrix(kp, kp) - bpro
				Next kp
			End If
			For kp = 1 To nmatp
				For jp = 1 To nmatp
					Qmatrix(kp, jp) = 0.0
				Next jp
			Next kp
			For kp = 1 To nmatp
				Qmatrix(kp, kp) = 1.0
			Next kp
			' Single mode calls ElimCalc only for the subdiagonal (jp=kp-1). Double mode also
			' includes kp-2, and jp=0 is skipped.
			For kp = 2 To nmatp
				' .......seq1 
				If istage = 0 Then ' double
					ncnt = kp - 2
				Else  ' .....single
					ncnt = kp - 1
				End If
				For jp = ncnt To kp - 1
					If jp > 0 Then
						ElimCalc(kp, jp, nmatp)
					End If
				Next jp
			Next kp
			If istage = 0 Then
				AmatCalc(nmatp)
				emax = Math.Abs(Amatrix(nmtp2, nmatp - 2))
			Else  ' single
				' A = B*Q transposed, a full triple loop, so each iteration costs on the order of
				' nmatp^3.
				For kp = 1 To nmatp
					For jp = 1 To nmatp
						bz = 0.0
						For ibnd = 1 To nmatp
							bz = bz + Bmatrix(kp, ibnd) * Qmatrix(jp, ibnd)
						Next ibnd
						Amatrix(kp, jp) = bz
					Next jp
				Next kp
				For kp = 1 To nmatp
					Amatrix(kp, kp) = Amatrix(kp, kp) + bpro
				Next kp
				emax = Math.Abs(Amatrix(nmatp, nmatp - 1))  '-- 最大相殺項の計算
			End If
			' The first iteration only sets things up and is never taken as converged.
			If Kiter > 1 Then                '-- 収束の場合 -----------
				If emax <= Epsa Then
					ic = 1
				End If
			End If
			System.Windows.Forms.Application.DoEvents()
		Loop Until Kiter >= Kmax Or ic > 0
		grp1.Dispose()
		grp2.Dispose()
		fnt.Dispose()
		brs.Dispose()
	End Sub
	Private Sub Reciprocal()
		'------------------------------------
		'　固有値の逆数を求める
		'          MYU1() ... 固有値の実数値  
		'          MYU2() ... 固有値の虚数値  
		'------------------------------------------------------------
		Dim i, nmyu As Integer
		Dim bz, bh, bc As Double
		'----------------------------
		If KindEigen > 0 Then
			nmyu = 2 * Mset
		Else
			nmyu = Mset
		End If
		For i = 1 To nmyu
			If Rmyu2(i) = 0.0 Then
				' A zero real eigenvalue gives an infinite Double here rather than an exception.
				Rmyu1(i) = 1.0# / Rmyu1(i)
			Else
				' 1/(a+bi) = (a-bi)/(a^2+b^2). For example 3+4i gives 0.12-0.16i.
				bz = Rmyu1(i)
				bh = Rmyu2(i)
				bc = bz * bz + bh * bh
				Rmyu1(i) = bz / bc
				Rmyu2(i) = -bh / bc
			End If
		Next i
	End Sub
End Class
