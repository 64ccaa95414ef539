' The module holds one model at a time, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test reads a model from tests/data through the module's reader, runs the form as Sub Main
''' does and checks the eigenvalue table of the results file. The expected values come from a hand
''' calculation or from Debian's python3-numpy run by hand on the same model: textbook truss and
''' beam element matrices (pinned ends condensed), assembled, reduced by the supports, and solved
''' by scipy.linalg.eigh(K, M), or by numpy.linalg.eigvals of [[0, I], [-M⁻¹K, -M⁻¹C]].
''' </summary>
Public Class AnalysisTests

    ''' <summary>
    ''' Runs the model data/name.dat, with change applied to the settings after reading, and
    ''' returns the rows of the eigenvalue table without their numbers.
    ''' </summary>
    Private Shared Function Run(name As String, Optional change As Action = Nothing) As Double()()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim resultFile As String = IO.Path.Combine(IO.Path.GetTempPath(), name & ".out")
        ' The summary box at the end is modal; the timer closes it so that Application.Run returns.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If Not TypeOf f Is Bars3VCal3 Then f.Close()
                Next
            End Sub
        Bars3VCom.DataRead(IO.Path.Combine(dir, "data", name & ".dat"), resultFile)
        If change IsNot Nothing Then change()
        closer.Start()
        Application.Run(New Bars3VCal3())
        closer.Stop()

        Dim lines As String() = IO.File.ReadAllLines(resultFile)
        Assert.StartsWith("END", lines.Last())
        Dim first As Integer = Array.IndexOf(lines, "＜固有値＞") + 2
        Return lines.Skip(first).TakeWhile(Function(l) Not l.StartsWith("---")).
            Select(Function(l) l.Split(","c).Skip(1).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()).ToArray()
    End Function

    ''' <summary>Eigenvalues (first column) against expected, to Single precision.</summary>
    Private Shared Sub CheckReal(rows As Double()(), ParamArray expected As Double())
        Assert.Equal(expected.Length, rows.Length)
        For i = 0 To expected.Length - 1
            Assert.InRange(rows(i)(0), expected(i) * (1 - 0.00001), expected(i) * (1 + 0.00001))
        Next
    End Sub

    ''' <summary>
    ''' Complex roots, one conjugate pair per expected (real, imaginary) couple, to Single precision
    ''' of the root's size.
    ''' </summary>
    Private Shared Sub CheckComplex(rows As Double()(), ParamArray expected As Double())
        Assert.Equal(expected.Length, rows.Length)
        For i = 0 To rows.Length - 1
            Dim re As Double = expected(2 * (i \ 2)), im As Double = expected(2 * (i \ 2) + 1)
            Dim tol As Double = 0.00001 * Math.Sqrt(re * re + im * im)
            Assert.InRange(rows(i)(0), re - tol, re + tol)
            Assert.InRange(Math.Abs(rows(i)(1)), im - tol, im + tol)
        Next
        ' Each pair is a root and its conjugate.
        For i = 0 To rows.Length - 1 Step 2
            Assert.Equal(-rows(i)(1), rows(i + 1)(1))
        Next
    End Sub

    ''' <summary>Roots of μ² + (a + bλ)μ + λ = 0 for Rayleigh damping C = aM + bK.</summary>
    Private Shared Function RayleighRoots(a As Double, b As Double, ParamArray lambda As Double()) As Double()
        Return lambda.SelectMany(Function(l) {-(a + b * l) / 2, Math.Sqrt(l - (a + b * l) ^ 2 / 4)}).ToArray()
    End Function

    ' The example frame: eigh(K, M).
    <Fact>
    Public Sub JacobiGivesTheSmallestFrequenciesOfTheFrame()
        CheckReal(Run("frame3d"), 5520.96335, 8831.50165, 10184.39874, 14260.02968, 84247.76263)
    End Sub

    <Fact>
    Public Sub LanczosGivesTheSmallestEigenvaluesOfTheTruss()
        CheckReal(Run("lanczos"), 21495.1556, 48679.03608, 55017.58218)
    End Sub

    ' Members of kinds 1 to 4 (pinned ends blended with Crate 0.001, as the form sets it) and a node
    ' held by truss members alone.
    <Fact>
    Public Sub MixedModelWithPinnedEndsAndTrussMembers()
        CheckReal(Run("mixed"), 4244.62179, 8763.1463, 16667.95908, 77756.25341, 151095.24505)
    End Sub

    ' The undamped eigenvalues of the frame, eigh(K, M): 5845.68018, 7824.40765, 9345.8689.
    <Fact>
    Public Sub ProportionalDampingGivesTheRootsOfEachMode()
        CheckComplex(Run("proportional"), RayleighRoots(0.5, 0.0002, 5845.68018, 7824.40765, 9345.8689))
    End Sub

    ' The same frame and Rayleigh damping, solved through the state matrix by Arnoldi.
    <Fact>
    Public Sub ArnoldiGivesTheComplexRootsOfTheFrame()
        CheckComplex(Run("arnoldi"), RayleighRoots(0.5, 0.0002, 5845.68018, 7824.40765, 9345.8689))
    End Sub

    ' Rayleigh damping plus a damper joining nodes 5 and 8 and a damper from node 6 to a point:
    ' eigvals of the state matrix. No passive damper may give a root a positive real part.
    <Fact>
    Public Sub HouseholderQRGivesStableRootsWithDampers()
        Dim rows As Double()() = Run("dampers")
        CheckComplex(rows, -1.88640054, 76.57249084, -4.69895825, 88.97059228, -2.87449361, 96.66360996)
        Assert.All(rows, Sub(r) Assert.True(r(0) < 0))
    End Sub

    ' Three bars along the axes from the free node, lengths 2, 3 and 4 m, EA = 2.05e8 N: the
    ' stiffness is EA/L in each direction and the mass the added 100 kg plus a third of each bar.
    <Fact>
    Public Sub JacobiOnAModelSmallerThanItsBand()
        Dim m As Double = 100 + 7850 * 0.001 * (2 + 3 + 4) / 3
        CheckReal(Run("tripod"), 205000000.0 / 4 / m, 205000000.0 / 3 / m)
        CheckReal(Run("tripod", Sub() Bars3VCom.KindOrder = 1), 205000000.0 / 2 / m, 205000000.0 / 3 / m)
    End Sub

    ' A roller node and diagonal damping values read from the file: eigvals of the state matrix.
    <Fact>
    Public Sub HouseholderQROnASmallModelWithARoller()
        CheckComplex(Run("roller"), -1.04061086, 440.66378786, -0.93239809, 648.08058233)
    End Sub

    ' Ground springs on node 4 and a spring joining nodes 5 and 6, all with positive constants:
    ' eigh(K, M). Node 7, held by ground springs alone, adds k/m in each direction.
    <Fact>
    Public Sub SpringsStiffenTheTruss()
        CheckReal(Run("springs"), 23198.18349, 1500000.0 / 60, 2500000.0 / 70, 3500000.0 / 80)
    End Sub

End Class
