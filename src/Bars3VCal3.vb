' Runs an eigenvalue calculation in a window. It builds a system matrix from skyline-stored band
' matrices, then reduces it by an Arnoldi iteration to a small upper Hessenberg matrix, and shows
' a progress message and the elapsed time in two picture boxes. AmatSet forms a square matrix of
' order Norder from Umatrix with the Solver1 and Solver2 routines, while AmatSet2 forms a
' first-order matrix of order 2*Norder from RKmatb, RMmatb and Cmatb. Arnoldi works on a full
' square Amatrix and Arnoldi2 on the compact layout of AmatSet2; both overwrite the leading NumL x
' NumL corner of Amatrix. All steps share Amatrix, Idiag, Mband and KOrder, so a set routine must
' run before its matching Arnoldi routine.
Partial Public Class Bars3VCal3
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    ''' <summary>
    ''' The calculation routines draw on PictureBox1 and PictureBox2, so InitializeComponent must
    ''' have run before any of them is called.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Child components are released only on an explicit Dispose, while the base form is
        ' released in both cases.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(120, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(200, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "固有値計算の実行"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(24, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(256, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Label2"
        '
        'PictureBox2
        '
        Me.PictureBox2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox2.Location = New System.Drawing.Point(112, 168)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(176, 24)
        Me.PictureBox2.TabIndex = 3
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox1.Location = New System.Drawing.Point(112, 112)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(224, 24)
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'Bars3VCal3
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(440, 246)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Bars3VCal3"
        Me.Text = "Bars3VCal3"
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Dim SwK As System.IO.StreamWriter 'システムにて追加
#End Region
    ''' <summary>
    ''' NN is set by AmatSet2 to 2*Norder. KOrder picks the block layout shared by AmatSet2 and
    ''' Arnoldi2. Mband caps how far past the diagonal the band is read. NumL is the Arnoldi step
    ''' count and is lowered when the iteration stops early.
    ''' </summary>
    Private Kiter As Integer, KOrder As Integer, Mband As Integer, NN As Integer
    Private NumEff As Integer, NumL As Integer, NumMax As Integer

    ''' <summary>
    ''' Idiag(J) is the position of the diagonal of column J in the skyline arrays, so column J
    ''' occupies positions Idiag(J-1)+1 to Idiag(J); Idiag(0) is read for the first column and must
    ''' hold the start offset.
    ''' </summary>
    Dim Idiag() As Integer, Lcomp() As Integer, Lr() As Integer, NumEJacobi() As Integer, NvarP() As Integer
    ''' <summary>
    ''' Amatrix is reused: it first holds the system matrix and is then overwritten by the
    ''' Hessenberg matrix from Arnoldi or Arnoldi2.
    ''' </summary>
    Dim Alpha() As Double, Amatrix(,) As Double, Beta() As Double, Bmatrix(,) As Double
    Dim Cmatb() As Single, CosXBar(,) As Single, CosZBar(,) As Single
    Dim Dstd() As Single
    Dim Efreq() As Single, Ek(,) As Single, Ekb(,) As Single, Em(,) As Single, Emb(,) As Single
    Dim Evector() As Double 'この行を追加
    Dim Qmatrix(,) As Double
    Dim RKmatb() As Single, RlenBar() As Double, RMmatb() As Single, Rmyu1() As Double, Rmyu2() As Double
    ''' <summary>
    ''' Receives a Double copy of RKmatb or RMmatb right before every Solver1 call here, so it is
    ''' resized to NumEff first.
    ''' </summary>
    Dim TKmatb() As Double 'この行を追加
    Dim Tmatrix(,) As Double, Trans(,) As Single
    Dim Umatrix() As Double, Vmatrix(,) As Double
    Dim ZError() As Single
    Private Cmax, Crate As Single, Epsa As Double 'Double型に変更 H19.04月
    Private RKmax, RMmax As Single
    ''' <summary>
    ''' Replaces the leading nmatp block of Amatrix with Qmatrix times Amatrix times the transpose
    ''' of Qmatrix, because the first pass sums Amatrix(i,K)*Qmatrix(J,K). The separate Amat is
    ''' needed because Amatrix is still read while the second product is formed.
    ''' </summary>
    Private Sub AmatCalc(ByVal nmatp As Integer)

        Dim i, J, K As Integer, Temp As Double

        Dim Amat(nmatp, nmatp) As Double
        For i = 1 To nmatp
            For J = 1 To nmatp
                Temp = 0
                For K = 1 To nmatp
                    Temp = Temp + Amatrix(i, K) * Qmatrix(J, K)
                Next K
                Amat(i, J) = Temp
            Next J
        Next i
        '
        For i = 1 To nmatp
            For J = 1 To nmatp
                Temp = 0
                For K = 1 To nmatp
                    Temp = Temp + Qmatrix(i, K) * Amat(K, J)
                Next K
                ' The final product is written back into Amatrix only after Amat holds the whole
                ' intermediate result.
                Amatrix(i, J) = Temp
            Next J
        Next i
        '
    End Sub

    ''' <summary>
    ''' Builds a dense Norder matrix. Rows of the upper band of Umatrix go through Solver2 after
    ''' Solver1 gets TKmatb from RKmatb, and the results become columns. The matrix is then
    ''' multiplied on the left by that upper band, and with KOrder 0 InvMatCalc is applied last.
    ''' </summary>
    Private Sub AmatSet()

        Dim CL, S As String, I, J, K As Integer, L, LL As Integer, X As Double
        Dim Pgra As Graphics = PictureBox1.CreateGraphics
        Dim Pgra2 As Graphics = PictureBox2.CreateGraphics
        Dim Font As New Font("ＭＳ ゴシック", 9)
        Dim Bru As Brush = New SolidBrush(Color.Black)
        '
        Dim Bs(Bars3VCom.Norder) As Double
        ' ReDim zeroes Amatrix, so entries outside the band stay 0 in the first branch.
        ReDim Amatrix(Bars3VCom.Norder, Bars3VCom.Norder)
        ReDim TKmatb(NumEff)
        CL = ""
        S = "Ａ行列設定開始"
        Pgra.Clear(Color.White)
        Pgra.DrawString(S, Font, Bru, 1, 1)
        '
        '****     時間計算
        '
        Call Bars3VCom.TimCal(1, CL)
        S = "経過時間" + CL
        Pgra2.Clear(Color.White)
        Pgra2.DrawString(S, Font, Bru, 1, 1)
        '
        If Bars3VCom.KindCalc = 0 And Bars3VCom.KindBalance = 0 Then
            ' Qmatrix is rebuilt only when KindCalc and KindBalance are both 0; otherwise it keeps
            ' its earlier contents.
            ReDim Qmatrix(Bars3VCom.Norder, Bars3VCom.Norder)
            For J = 1 To Bars3VCom.Norder
                K = J + Mband - 1
                If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
                For I = J To K
                    L = Idiag(I) - (I - J)
                    If L > Idiag(I - 1) Then
                        Amatrix(J, I) = Umatrix(L)
                    End If
                Next I
            Next J
            '
            Call InvMatCalc(Bars3VCom.Norder)
            ' Qmatrix takes a copy of what InvMatCalc leaves in Amatrix, before Amatrix is rebuilt
            ' below.
            For i = 1 To Bars3VCom.Norder
                For J = 1 To Bars3VCom.Norder
                    Qmatrix(i, J) = Amatrix(i, J)
                Next J
            Next i
        End If
        '
        For K = 1 To NumEff
            ' The Single values are widened to Double in TKmatb for Solver1.
            TKmatb(K) = RKmatb(K)
        Next K
        Call Solver1(Bars3VCom.Norder)
        '
        For I = 1 To Bars3VCom.Norder
            For J = 1 To Bars3VCom.Norder
                ' Bs is cleared for each row so entries past the band or outside the skyline are
                ' zero.
                Bs(J) = 0.0
            Next J
            K = I + Mband - 1
            If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
            For J = I To K
                L = Idiag(J) - (J - I)
                If L > Idiag(J - 1) Then
                    Bs(J) = Umatrix(L)
                End If
            Next J
            Call Solver2(Mband, Bars3VCom.Norder, Bs)
            '
            For J = 1 To Bars3VCom.Norder
                Amatrix(J, I) = Bs(J)
            Next J
            '
        Next I
        '
        For I = 1 To Bars3VCom.Norder
            For J = 1 To Bars3VCom.Norder
                Bs(J) = Amatrix(J, I)
            Next J
            For J = 1 To Bars3VCom.Norder
                K = J + Mband - 1
                If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
                X = 0#
                For L = J To K
                    LL = Idiag(L) - (L - J)
                    If LL > Idiag(L - 1) Then
                        X = X + Umatrix(LL) * Bs(L)
                    End If
                Next L
                Amatrix(J, I) = X
            Next J
        Next I
        '
        If KOrder = 0 Then
            ' Only with KOrder 0 is InvMatCalc applied to the finished matrix.
            Call InvMatCalc(Bars3VCom.Norder)
        End If
        '
        Pgra.Dispose()
        Pgra2.Dispose()
        Font.Dispose()
        Bru.Dispose()
        '
    End Sub

    ''' <summary>
    ''' Builds the first-order system matrix of order NN = 2*Norder for the Arnoldi step. With
    ''' KindCalc 2 the whole NN x NN matrix is stored. Otherwise only the Norder rows that are not
    ''' an identity block are kept, and Arnoldi2 supplies the identity half through Dstd.
    ''' </summary>
    Private Sub AmatSet2()

        Dim CL, S As String, I, J, K As Integer, L As Integer
        Dim Pgra As Graphics = PictureBox1.CreateGraphics
        Dim Pgra2 As Graphics = PictureBox2.CreateGraphics
        Dim Font As New Font("ＭＳ ゴシック", 9)
        Dim Bru As Brush = New SolidBrush(Color.Black)
        Dim Bs(Bars3VCom.Norder) As Double
        ReDim TKmatb(NumEff)
        CL = ""
        ' The first-order system has twice as many unknowns; for example, Norder 50 gives NN 100,
        ' which is the vector length Arnoldi2 must be called with.
        NN = 2 * Bars3VCom.Norder
        If Bars3VCom.KindCalc = 2 Then
            ReDim Amatrix(NN, NN)
        Else
            ReDim Amatrix(Bars3VCom.Norder, NN)
            ReDim Dstd(Bars3VCom.Norder)
            ' Dstd is the diagonal of the identity block that the compact form leaves out;
            ' Arnoldi2 multiplies by it.
            For I = 1 To Bars3VCom.Norder
                Dstd(I) = 1.0
            Next I
        End If
        CL = ""
        S = "Ａ行列設定開始"
        Pgra.Clear(Color.White)
        Pgra.DrawString(S, Font, Bru, 1, 1)
        '
        '****     時間計算
        '
        Call Bars3VCom.TimCal(1, CL)
        S = "経過時間" + CL
        Pgra2.Clear(Color.White)
        Pgra2.DrawString(S, Font, Bru, 1, 1)
        ' Lets the window process pending messages after the progress text is drawn, before the
        ' solve loops start.
        Application.DoEvents()
        '
        If KOrder = 0 Then
            '
            For K = 1 To NumEff
                ' With KOrder 0, RMmatb goes to Solver1, and the negated results from RKmatb and
                ' Cmatb fill the first and second column halves.
                TKmatb(K) = RMmatb(K)
            Next K
            Call Solver1(Bars3VCom.Norder)
            For J = 1 To Bars3VCom.Norder
                For I = 1 To Bars3VCom.Norder
                    Bs(I) = 0.0
                Next I
                ' The upper part of column J runs from the top of the skyline down to the diagonal
                ' at K=Idiag(J). Example: Idiag(J-1)=7, Idiag(J)=10, J=5 gives K=8, 9, 10 for rows
                ' 3, 4, 5.
                For K = Idiag(J - 1) + 1 To Idiag(J)
                    I = J - (Idiag(J) - K)
                    Bs(I) = RKmatb(K)
                Next K
                If J < Bars3VCom.Norder Then
                    K = J + Mband - 1
                    If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
                    For I = J + 1 To K
                        L = Idiag(I) - (I - J)
                        If L > Idiag(I - 1) Then
                            Bs(I) = RKmatb(L)
                        End If
                    Next I
                End If
                ' The negated Solver2 result is column J of the lower-left block in the full form,
                ' or of the stored rows in the compact form.
                Call Solver2(Mband, Bars3VCom.Norder, Bs)
                If Bars3VCom.KindCalc = 2 Then
                    For I = 1 To Bars3VCom.Norder
                        Amatrix(Bars3VCom.Norder + I, J) = -Bs(I)
                    Next I
                Else
                    For I = 1 To Bars3VCom.Norder
                        Amatrix(I, J) = -Bs(I)
                    Next I
                End If
                '
                For I = 1 To Bars3VCom.Norder
                    Bs(I) = 0.0
                Next I
                For K = Idiag(J - 1) + 1 To Idiag(J)
                    I = J - (Idiag(J) - K)
                    Bs(I) = Cmatb(K)
                Next K
                If J < Bars3VCom.Norder Then
                    K = J + Mband - 1
                    If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
                    For I = J + 1 To K
                        L = Idiag(I) - (I - J)
                        If L > Idiag(I - 1) Then
                            Bs(I) = Cmatb(L)
                        End If
                    Next I
                End If
                Call Solver2(Mband, Bars3VCom.Norder, Bs)
                If Bars3VCom.KindCalc = 2 Then
                    For I = 1 To Bars3VCom.Norder
                        Amatrix(Bars3VCom.Norder + I, Bars3VCom.Norder + J) = -Bs(I)
                    Next I
                Else
                    For I = 1 To Bars3VCom.Norder
                        Amatrix(I, Bars3VCom.Norder + J) = -Bs(I)
                    Next I
                End If
                '
            Next J
            '
            If Bars3VCom.KindCalc = 2 Then
                For I = 1 To Bars3VCom.Norder
                    ' In the full form the upper-right block is the identity, which Arnoldi2
                    ' reproduces through Dstd in the compact form.
                    Amatrix(I, Bars3VCom.Norder + I) = 1.0
                Next I
            End If
            '
        Else
            '
            For K = 1 To NumEff
                ' In this branch RKmatb goes to Solver1. Cmatb fills columns 1..Norder, RMmatb
                ' fills columns Norder+1..NN, and the identity sits lower-left. This layout must
                ' match the KOrder test in Arnoldi2.
                TKmatb(K) = RKmatb(K)
            Next K
            Call Solver1(Bars3VCom.Norder)
            '
            For J = 1 To Bars3VCom.Norder
                '
                For I = 1 To Bars3VCom.Norder
                    Bs(I) = 0.0
                Next I
                For K = Idiag(J - 1) + 1 To Idiag(J)
                    I = J - (Idiag(J) - K)
                    Bs(I) = Cmatb(K)
                Next K
                If J < Bars3VCom.Norder Then
                    K = J + Mband - 1
                    If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
                    For I = J + 1 To K
                        L = Idiag(I) - (I - J)
                        If L > Idiag(I - 1) Then
                            Bs(I) = Cmatb(L)
                        End If
                    Next I
                End If
                Call Solver2(Mband, Bars3VCom.Norder, Bs)
                '
                For I = 1 To Bars3VCom.Norder
                    Amatrix(I, J) = -Bs(I)
                Next I
                '
                For I = 1 To Bars3VCom.Norder
                    Bs(I) = 0.0
                Next I
                For K = Idiag(J - 1) + 1 To Idiag(J)
                    I = J - (Idiag(J) - K)
                    Bs(I) = RMmatb(K)
                Next K
                If J < Bars3VCom.Norder Then
                    K = J + Mband - 1
                    If K > Bars3VCom.Norder Then K = Bars3VCom.Norder
                    For I = J + 1 To K
                        L = Idiag(I) - (I - J)
                        If L > Idiag(I - 1) Then
                            Bs(I) = RMmatb(L)
                        End If
                    Next I
                End If
                Call Solver2(Mband, Bars3VCom.Norder, Bs)
                '
                For I = 1 To Bars3VCom.Norder
                    Amatrix(I, Bars3VCom.Norder + J) = -Bs(I)
                Next I
                '
            Next J
            '
            If Bars3VCom.KindCalc = 2 Then
                For I = 1 To Bars3VCom.Norder
                    ' In this layout the identity is the lower-left block.
                    Amatrix(Bars3VCom.Norder + I, I) = 1.0
                Next I
            End If
            '
        End If
        '
        Pgra.Dispose()
        Pgra2.Dispose()
        Font.Dispose()
        Bru.Dispose()
        '
    End Sub

    ''' <summary>
    ''' Reduces the nx x nx Amatrix by up to NumL Arnoldi steps with modified Gram-Schmidt. The
    ''' projections collect in OM as an upper Hessenberg matrix, and the basis vectors are stored as
    ''' rows of Q.
    ''' </summary>
    Private Sub Arnoldi(ByVal nx As Integer)
        Dim CL, S As String, I, Ie, Ierror, J, K As Integer, Nhand As Integer
        Dim W(nx) As Double, OM(NumL, NumL) As Double, Q(NumL, nx) As Double
        Dim Pgra As Graphics = PictureBox1.CreateGraphics
        Dim Pgra2 As Graphics = PictureBox2.CreateGraphics
        Dim Font As New Font("ＭＳ ゴシック", 9)
        Dim Bru As Brush = New SolidBrush(Color.Black)
        Dim X As Double
        CL = ""
        '
        X = 1.0 / Math.Sqrt(nx)
        For I = 1 To nx
            Q(1, I) = X
        Next I
        '
        Ierror = 0
        For Ie = 1 To NumL
            Try
                S = "Arnoldi法  k=" + Str(Ie)
                Pgra.Clear(Color.White)
                Pgra.DrawString(S, Font, Bru, 1, 1)
                Call Bars3VCom.TimCal(1, CL)
                S = "経過時間" + CL
                Pgra2.Clear(Color.White)
                Pgra2.DrawString(S, Font, Bru, 1, 1)
                ' W is Amatrix times basis vector Ie, which requires Amatrix to be at least nx by
                ' nx.
                For I = 1 To nx
                    X = 0.0
                    For K = 1 To nx
                        X = X + Amatrix(I, K) * Q(Ie, K)
                    Next K
                    W(I) = X
                Next I
                '
                For I = 1 To Ie
                    ' Each earlier basis vector's component is removed from W right after it is
                    ' measured, so later dot products see the updated W; the coefficients fill
                    ' column Ie of OM.
                    X = 0.0
                    For K = 1 To nx
                        X = X + W(K) * Q(I, K)
                    Next K
                    OM(I, Ie) = X
                    For K = 1 To nx
                        W(K) = W(K) - X * Q(I, K)
                    Next K
                Next I
                X = 0
                For I = 1 To nx
                    X = X + W(I) * W(I)
                Next I
                X = Math.Sqrt(X)
                ' A norm below 1e-32 means W lies in the span already built, and the iteration
                ' stops.
                If X < 1.0E-32 Then
                    Ierror = 1
                Else
                    ' On the last step OM and Q have no row NumL+1, so neither the subdiagonal
                    ' entry nor a next vector is stored.
                    If Ie < NumL Then
                        Nhand = Ie + 1
                        OM(Nhand, Ie) = X
                        For K = 1 To nx
                            Q(Nhand, K) = W(K) / X
                        Next K
                    End If
                End If
            Catch
                ' Any exception during a step ends the iteration the same way as a vanishing norm.
                Ierror = 1
            End Try
            '
            If Ierror > 0 Then
                ' Step Ie is dropped, NumL is rounded down to even, and Mset is capped at half of
                ' it. Example: failure at Ie 8 gives 7, then 6; with Mset 4, 6 < 8 so Mset becomes
                ' 3.
                NumL = Ie - 1
                If (NumL Mod 2 > 0) Then
                    NumL = NumL - 1
                End If
                If NumL < 2 * Bars3VCom.Mset Then
                    Bars3VCom.Mset = CInt(NumL / 2)
                End If
                Exit For
            End If

            Application.DoEvents()
        Next Ie
        ' The leading NumL corner of Amatrix is overwritten with the Hessenberg matrix, so the
        ' system matrix is no longer available afterwards.
        For I = 1 To NumL
            For J = 1 To NumL
                Amatrix(I, J) = OM(I, J)
            Next J
        Next I
        Pgra.Dispose()
        Pgra2.Dispose()
        Font.Dispose()
        Bru.Dispose()
        '
    End Sub
    ''' <summary>
    ''' Same reduction as Arnoldi, but for the compact Norder-row Amatrix from AmatSet2. The
    ''' identity half of each product is Dstd(I) times the matching half of the vector, and KOrder
    ''' picks which half of W that is.
    ''' </summary>
    Private Sub Arnoldi2(ByVal nx As Integer)
        Dim CL, S As String, I, Ie, Ierror, J, K As Integer, Nhand As Integer
        Dim W(nx) As Double, OM(NumL, NumL) As Double, Q(NumL, nx) As Double
        Dim Pgra As Graphics = PictureBox1.CreateGraphics
        Dim Pgra2 As Graphics = PictureBox2.CreateGraphics
        Dim Font As New Font("ＭＳ ゴシック", 9)
        Dim Bru As Brush = New SolidBrush(Color.Black)
        Dim X As Double
        CL = ""
        '
        X = 1.0 / Math.Sqrt(nx)
        For I = 1 To nx
            Q(1, I) = X
        Next I
        '
        Ierror = 0
        For Ie = 1 To NumL
            Try
                S = "Arnoldi法  k=" + Str(Ie)
                Pgra.Clear(Color.White)
                Pgra.DrawString(S, Font, Bru, 1, 1)
                Call Bars3VCom.TimCal(1, CL)
                S = "経過時間" + CL
                Pgra2.Clear(Color.White)
                Pgra2.DrawString(S, Font, Bru, 1, 1)
                ' With KOrder 0 the identity block is upper-right, so the first half of W is Dstd
                ' times the second half of the basis vector, and the stored rows give the second
                ' half.
                If KOrder = 0 Then
                    For I = 1 To Bars3VCom.Norder
                        W(I) = Dstd(I) * Q(Ie, Bars3VCom.Norder + I)
                    Next I
                    For I = 1 To Bars3VCom.Norder
                        X = 0.0
                        For K = 1 To nx
                            X = X + Amatrix(I, K) * Q(Ie, K)
                        Next K
                        W(Bars3VCom.Norder + I) = X
                    Next I
                Else
                    ' Otherwise the stored rows give the first half, and the identity copies the
                    ' first half of the vector into the second.
                    For I = 1 To Bars3VCom.Norder
                        X = 0.0
                        For K = 1 To nx
                            X = X + Amatrix(I, K) * Q(Ie, K)
                        Next K
                        W(I) = X
                    Next I
                    For I = 1 To Bars3VCom.Norder
                        W(Bars3VCom.Norder + I) = Dstd(I) * Q(Ie, I)
                    Next I
                End If
                ' From here the orthogonalization, breakdown test and truncation match Arnoldi.
                For I = 1 To Ie
                    X = 0.0
                    For K = 1 To nx
                        X = X + W(K) * Q(I, K)
                    Next K
                    OM(I, Ie) = X
                    For K = 1 To nx
                        W(K) = W(K) - X * Q(I, K)
                    Next K
                Next I
                X = 0
                For I = 1 To nx
                    X = X + W(I) * W(I)
                Next I
                X = Math.Sqrt(X)
                If X < 1.0E-32 Then
                    Ierror = 1
                Else
                    If Ie < NumL Then
                        Nhand = Ie + 1
                        OM(Nhand, Ie) = X
                        For K = 1 To nx
                            Q(Nhand, K) = W(K) / X
                        Next K
                    End If
                End If
            Catch
                Ierror = 1
            End Try
            '
            If Ierror > 0 Then
                NumL = Ie - 1
                If (NumL Mod 2 > 0) Then
                    NumL = NumL - 1
                End If
                If NumL < 2 * Bars3VCom.Mset Then
                    Bars3VCom.Mset = CInt(NumL / 2)
                End If
                Exit For
                '
            End If

            Application.DoEvents()
        Next Ie
        ' This copy writes NumL rows, so NumL must not exceed the row count of Amatrix, which is
        ' Norder in the compact form.
        For I = 1 To NumL
            For J = 1 To NumL
                Amatrix(I, J) = OM(I, J)
            Next J
        Next I

        Pgra.Dispose()
        Pgra2.Dispose()
        Font.Dispose()
        Bru.Dispose()
        '
    End Sub
End Class
