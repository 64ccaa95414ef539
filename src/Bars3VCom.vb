''' <summary>
''' The model data, the settings and the working arrays that Bars3VCal3 shares, the reader of the
''' model data file, and the start of the program.
''' </summary>
Module Bars3VCom

    '入力データ
    Public Title As String
    Public Ntype, Npoint, Nelem, Nbound, Nspring, Ndamp As Integer
    Public Xdata(), Ydata(), Zdata() As Single
    Public NNelem(,), NumMat(), KindElem() As Integer
    Public CosYBar(,), DataMat(,), RouMat() As Single
    Public Nrest(), Jdirect(,), KPspring(,), KPdamp(,) As Integer
    Public Cspring(,), Fspring(,), DataDamp(,), RMmatrix(), Cmatrix() As Single
    '計算条件
    Public KindEigen, KindVEqua, KindCalc, KindOrder, Mset, KindAuto, KindBalance, NBalance As Integer
    Public Kmax, NumLmax, KaddBalance, KindDamp As Integer
    Public RateEps, RateExe, EpsT, CoeffM, CoeffK As Double
    'データ読込みで設定
    Public Ndim, Norder As Integer
    Public Fm, Fy, DirOpen As String
    '計算作業用
    Public Nvar, Nall As Integer
    Public Kcomp(), KRcomp(), Nodemb(), Kdispmb(), NPrefer(), LrD(), NvarPD(), KdrawElem() As Integer
    Public Axismax(3), Axismin(3) As Single
    Public CalcRes As String
    Public Cr As String = vbCrLf

    Private StartTime As Date

    ''' <summary>
    ''' Bars3Vib.exe model-data-file results-file
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        DataRead(args(0), args(1))
        Application.Run(New Bars3VCal3())
    End Sub

    ''' <summary>
    ''' Reads the model data file fpath into the module; the results go to ypath. Values are
    ''' separated by commas or line ends, in the order the README gives.
    ''' </summary>
    Public Sub DataRead(ByVal fpath As String, ByVal ypath As String)
        Dim u, i, j, mdf, nmat As Integer

        Fm = fpath
        Fy = ypath
        DirOpen = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fpath))
        u = FreeFile()
        FileOpen(u, Fm, OpenMode.Input)
        Title = LineInput(u)
        Input(u, Ntype) : Input(u, Npoint) : Input(u, Nelem) : Input(u, nmat)
        Input(u, Nbound) : Input(u, Nspring) : Input(u, Ndamp)
        Input(u, KindEigen) : Input(u, KindVEqua) : Input(u, KindCalc) : Input(u, KindOrder)
        Input(u, Mset) : Input(u, KindAuto) : Input(u, KindBalance) : Input(u, NBalance)
        Input(u, Kmax) : Input(u, RateEps) : Input(u, RateExe) : Input(u, NumLmax)
        Input(u, KaddBalance) : Input(u, EpsT)
        Input(u, KindDamp) : Input(u, CoeffM) : Input(u, CoeffK)

        ReDim Xdata(Npoint), Ydata(Npoint), Zdata(Npoint)
        For i = 1 To Npoint
            Input(u, Xdata(i)) : Input(u, Ydata(i)) : Input(u, Zdata(i))
        Next i
        ReDim DataMat(nmat, 7), RouMat(nmat)
        For i = 1 To nmat
            For j = 1 To 7
                Input(u, DataMat(i, j))
            Next j
            Input(u, RouMat(i))
        Next i
        ReDim NNelem(Nelem, 2), NumMat(Nelem), KindElem(Nelem), CosYBar(Nelem, 3), KdrawElem(Nelem)
        For i = 1 To Nelem
            Input(u, NNelem(i, 1)) : Input(u, NNelem(i, 2)) : Input(u, NumMat(i)) : Input(u, KindElem(i))
            For j = 1 To 3
                Input(u, CosYBar(i, j))
            Next j
        Next i

        ' Ndim as InitialSet sets it. Norder counts the free freedoms: for Ntype 3 a node has
        ' NvarPD freedoms.
        If Ntype = 1 Then Ndim = 3 Else Ndim = 6
        If Ntype < 3 Then
            Norder = Ndim * Npoint
        Else
            ReDim LrD(Npoint), NvarPD(Npoint), Nodemb(Ndim * Npoint)
            NvarPDSet()
            Norder = LrD(Npoint) - 1 + NvarPD(Npoint)
        End If
        ReDim Nrest(Nbound), Jdirect(Nbound, 6)
        For i = 1 To Nbound
            Input(u, Nrest(i))
            If Ntype < 3 Then mdf = Ndim Else mdf = NvarPD(Nrest(i))
            For j = 1 To 6
                Input(u, Jdirect(i, j))
                If j <= mdf And Jdirect(i, j) > 0 Then Norder = Norder - 1
            Next j
        Next i

        ReDim KPspring(Nspring, 2), Cspring(Nspring, 3), Fspring(Nspring, 1)
        For i = 1 To Nspring
            Input(u, KPspring(i, 1)) : Input(u, KPspring(i, 2))
            For j = 1 To 3
                Input(u, Cspring(i, j))
            Next j
            Input(u, Fspring(i, 1))
        Next i
        ReDim KPdamp(Ndamp, 2), DataDamp(Ndamp, 4)
        For i = 1 To Ndamp
            Input(u, KPdamp(i, 1)) : Input(u, KPdamp(i, 2))
            For j = 1 To 4
                Input(u, DataDamp(i, j))
            Next j
        Next i

        ReDim RMmatrix(Norder), Cmatrix(Norder)
        For i = 1 To Norder
            Input(u, RMmatrix(i))
        Next i
        If KindDamp <> 0 Then
            For i = 1 To Norder
                Input(u, Cmatrix(i))
            Next i
        End If
        FileClose(u)
    End Sub

    ''' <summary>
    ''' k = 0 starts the clock and returns the start time in s; k = 1 returns the time elapsed
    ''' since then.
    ''' </summary>
    Public Sub TimCal(ByVal k As Integer, ByRef s As String)
        If k = 0 Then
            StartTime = Now
            s = Format(StartTime, "HH:mm:ss")
        Else
            s = Format((Now - StartTime).TotalSeconds, "0.00") & " 秒"
        End If
    End Sub

    ''' <summary>
    ''' Fills the node coordinate buffers that the node renumbering sorts by.
    ''' </summary>
    Public Sub AxisValueTreat(ByVal xbuf() As Single, ByVal ybuf() As Single, ByVal zbuf() As Single)
        Dim i As Integer
        For i = 1 To Npoint
            xbuf(i) = Xdata(i) : ybuf(i) = Ydata(i) : zbuf(i) = Zdata(i)
        Next i
    End Sub

    ''' <summary>
    ''' Axismin/Axismax(1..3) take the coordinate range of the end nodes of elements n1..n2 whose
    ''' KdrawElem is 1, and minp the smallest of the three spans.
    ''' </summary>
    Public Sub AxisCheck(ByVal n1 As Integer, ByVal n2 As Integer, ByRef minp As Single,
                         ByVal xbuf() As Single, ByVal ybuf() As Single, ByVal zbuf() As Single)
        Dim i, j, k, kp As Integer
        Dim c(3) As Single
        For j = 1 To 3
            Axismin(j) = Single.MaxValue : Axismax(j) = -Single.MaxValue
        Next j
        For i = n1 To n2
            If KdrawElem(i) = 1 Then
                For k = 1 To 2
                    kp = NNelem(i, k)
                    c(1) = xbuf(kp) : c(2) = ybuf(kp) : c(3) = zbuf(kp)
                    For j = 1 To 3
                        If c(j) < Axismin(j) Then Axismin(j) = c(j)
                        If c(j) > Axismax(j) Then Axismax(j) = c(j)
                    Next j
                Next k
            End If
        Next i
        minp = Axismax(1) - Axismin(1)
        For j = 2 To 3
            If Axismax(j) - Axismin(j) < minp Then minp = Axismax(j) - Axismin(j)
        Next j
    End Sub

    ''' <summary>
    ''' For Ntype 3, in the data file's node numbering: NvarPD(kp) is 6 for an end of a member with
    ''' KindElem above 1, else 3; LrD(kp) is the node's first freedom, and Nodemb maps each of the
    ''' node's freedoms to kp.
    ''' </summary>
    Public Sub NvarPDSet()
        Dim i, j, k, kp As Integer
        For kp = 1 To Npoint
            NvarPD(kp) = 3
        Next kp
        For i = 1 To Nelem
            If KindElem(i) > 1 Then
                NvarPD(NNelem(i, 1)) = 6 : NvarPD(NNelem(i, 2)) = 6
            End If
        Next i
        j = 0
        For kp = 1 To Npoint
            LrD(kp) = j + 1
            For k = 1 To NvarPD(kp)
                j = j + 1
                Nodemb(j) = kp
            Next k
        Next kp
    End Sub

End Module
