' Builds the element stiffness and mass matrices of three-dimensional bar elements, turns them
' into global axes, and adds damper terms into a global damping matrix. CosCalc must run first,
' since it fills the element lengths in RlenBar and the axis cosines used elsewhere. The caller
' must also have loaded Trans with the transformation of element ie before calling CoeffMatrix or
' CoeffMatrix2. Both coefficient routines leave their results in the shared arrays Ek, Em, Ekb and
' Emb, and CoeffMatrix2 also mixes a released beam with a fully fixed one using the shared ratio
' Crate. DampSet accumulates into Cmatb through the equation numbers in Lcomp and the diagonal
' addresses in Idiag, and the two Debug routines dump arrays to a text file and stop execution.
Option Strict Off
Option Explicit On

Partial Public Class Bars3VCal3
    '
    '
    '

    Private Sub CoeffMatrix(ByVal istage As Integer, ByVal ie As Integer)

        ' マトリックス[Ek],[Em]および[Trans]の計算
        '
        ' Argument  istage : 0...全体剛性マトリックスの計算時
        '                    1...応力計算時
        '           ie : (整数) 要素番号

        Dim i, j, k, kmat As Integer
        Dim val As Single
        Dim E, Poi, Thik, Wt, Vxx, Vyy, Vxz, Area, Rou, G, Rlen, Rlen2, Rlen3 As Single
        Dim Wt1, Wt2, Wt3, Wt4, Wt5, Wt6, Wt7, Wt8, Wt9, Wt10, Wt11 As Single

        ' Columns 1, 2, 4, 5, 6 and 7 of the element's material row supply Young's modulus,
        ' Poisson's ratio, the area, the two bending moments of inertia and the torsion constant,
        ' as the formulas below use them.
        kmat = Bars3VCom.NumMat(ie)
        E = Bars3VCom.DataMat(kmat, 1)
        Poi = Bars3VCom.DataMat(kmat, 2)
        Thik = Bars3VCom.DataMat(kmat, 3)
        Area = Bars3VCom.DataMat(kmat, 4)
        Vxx = Bars3VCom.DataMat(kmat, 5)
        Vyy = Bars3VCom.DataMat(kmat, 6)
        Vxz = Bars3VCom.DataMat(kmat, 7)

        ' Shear modulus from isotropic elasticity; for example E = 2.6 and Poi = 0.3 give G = 1.0.
        G = E / (2 * (1 + Poi))
        Rou = Bars3VCom.RouMat(kmat)

        ' The length comes from RlenBar, so CosCalc must already have run; a zero length makes
        ' every coefficient below non-finite rather than raising an error, because this is Single
        ' arithmetic.
        Rlen = RlenBar(ie)
        Rlen2 = Rlen * Rlen
        Rlen3 = Rlen * Rlen2

        'マトリックス[Ek]の計算
        '  (トラス要素の場合)

        Wt = E * Area / Rlen

        ' Ntype picks one model for the whole structure: 1 fills a 6-by-6 truss matrix with only
        ' the axial terms EA/L on each node's first degree of freedom, and 2 fills a 12-by-12 beam
        ' matrix. Any other value writes nothing. Only the listed entries are written, so every
        ' other entry of Ek must already be zero on entry.
        Select Case Bars3VCom.Ntype

            Case 1
                Ek(1, 1) = Wt
                Ek(1, 4) = -Wt
                Ek(4, 1) = -Wt
                Ek(4, 4) = Wt

                '   (梁要素の場合)

            Case 2

                ' Wt1 and Wt2 (12EI/L³ and 6EI/L²) use Vyy and couple degrees of freedom 2, 6, 8
                ' and 12. Wt3 and Wt4 use Vxx and couple 3, 5, 9 and 11. Wt5 is the torsional
                ' stiffness on 4 and 10, and Wt6 and Wt7 are the 4EI/L rotational terms. For E·Vyy
                ' = 1 and L = 2, Wt1 = 1.5, Wt2 = 1.5, Wt7 = 2 and the far-end term 0.5·Wt7 = 1.
                Wt1 = 12 * E * Vyy / Rlen3
                Wt2 = 6 * E * Vyy / Rlen2
                Wt3 = 12 * E * Vxx / Rlen3
                Wt4 = 6 * E * Vxx / Rlen2
                Wt5 = G * Vxz / Rlen
                Wt6 = 4 * E * Vxx / Rlen
                Wt7 = 4 * E * Vyy / Rlen

                Ek(1, 1) = Wt
                Ek(1, 7) = -Wt
                Ek(7, 1) = -Wt

                Ek(2, 2) = Wt1
                Ek(2, 6) = Wt2
                Ek(6, 2) = Wt2
                Ek(2, 8) = -Wt1
                Ek(8, 2) = -Wt1
                Ek(2, 12) = Wt2
                Ek(12, 2) = Wt2

                Ek(3, 3) = Wt3
                ' The negative signs on the 3-5 and 3-11 couplings, where 2-6 and 2-12 are
                ' positive, follow the right-hand rule for bending in the other local plane.
                Ek(3, 5) = -Wt4
                Ek(5, 3) = -Wt4
                Ek(3, 9) = -Wt3
                Ek(9, 3) = -Wt3
                Ek(3, 11) = -Wt4
                Ek(11, 3) = -Wt4

                Ek(4, 4) = Wt5
                Ek(4, 10) = -Wt5
                Ek(10, 4) = -Wt5

                Ek(5, 5) = Wt6
                Ek(5, 9) = Wt4
                Ek(9, 5) = Wt4
                Ek(5, 11) = 0.5 * Wt6
                Ek(11, 5) = 0.5 * Wt6

                Ek(6, 6) = Wt7
                Ek(6, 8) = -Wt2
                Ek(8, 6) = -Wt2
                Ek(6, 12) = 0.5 * Wt7
                Ek(12, 6) = 0.5 * Wt7

                Ek(7, 7) = Wt

                Ek(8, 8) = Wt1
                Ek(8, 12) = -Wt2
                Ek(12, 8) = -Wt2

                Ek(9, 9) = Wt3
                Ek(9, 11) = Wt4
                Ek(11, 9) = Wt4

                Ek(10, 10) = Wt5

                Ek(11, 11) = Wt6

                Ek(12, 12) = Wt7
        End Select

        'マトリックス[Ekb]の計算

        For i = 1 To Bars3VCom.Nvar
            ' Ekb is the local stiffness times Trans, so it maps global displacements to local end
            ' forces. With istage 1 this product and the still-local Ek are what the caller
            ' receives.
            For j = 1 To Bars3VCom.Nvar
                val = 0
                For k = 1 To Bars3VCom.Nvar
                    val = val + Ek(i, k) * Trans(k, j)
                Next
                Ekb(i, j) = val
            Next
        Next

        ' Only for global assembly is Ek overwritten by the transpose of Trans times Ekb. Indexing
        ' Trans(k, i) reads the transpose without forming it.
        If istage = 0 Then

            'マトリックス[Ek](LTE(ベクトル1))の計算

            For i = 1 To Bars3VCom.Nvar
                For j = 1 To Bars3VCom.Nvar
                    val = 0
                    For k = 1 To Bars3VCom.Nvar
                        val = val + Trans(k, i) * Ekb(k, j)
                    Next
                    Ek(i, j) = val
                Next
            Next
        End If

        'マトリックス[Em]の計算
        '  (トラス要素の場合)

        Wt = Rou * Area * Rlen
        ' Consistent mass of a uniform bar: with total mass Wt = ρAL, each node's own term is Wt/3
        ' and the coupling between nodes is Wt/6. For ρ = 1, A = 2 and L = 3, Wt = 6, Wt1 = 2 and
        ' Wt2 = 1. The truss case places this on all three translations of each node.
        Wt1 = Wt / 3
        Wt2 = 0.5 * Wt1

        Select Case Bars3VCom.Ntype
            Case 1
                Em(1, 1) = Wt1
                Em(1, 4) = Wt2
                Em(2, 2) = Wt1
                Em(2, 5) = Wt2
                Em(3, 3) = Wt1
                Em(3, 6) = Wt2
                Em(4, 1) = Wt2
                Em(4, 4) = Wt1
                Em(5, 2) = Wt2
                Em(5, 5) = Wt1
                Em(6, 3) = Wt2
                Em(6, 6) = Wt1

                '  (梁要素の場合)

            Case 2

                ' These are beam consistent-mass coefficients: 13/35, 11L/210, 9/70, 13L/420,
                ' L²/105 and L²/140 times Wt. The torsional rows 4 and 10 use Wt times (Vxx +
                ' Vyy)/A, divided by 3 and 6, mirroring the axial pattern.
                Wt3 = 13 * Wt / 35
                Wt4 = 11 * Wt * Rlen / 210
                Wt5 = 9 * Wt / 70
                Wt6 = 13 * Wt * Rlen / 420
                Wt7 = (Vxx + Vyy) / Area
                Wt8 = Wt * Wt7 / 3
                Wt9 = 0.5 * Wt8
                Wt10 = Wt * Rlen2 / 105
                Wt11 = Wt * Rlen2 / 140

                Em(1, 1) = Wt1
                Em(1, 7) = Wt2
                Em(7, 1) = Wt2
                Em(2, 2) = Wt3
                Em(2, 6) = Wt4
                Em(6, 2) = Wt4
                Em(2, 8) = Wt5
                Em(8, 2) = Wt5
                Em(2, 12) = -Wt6
                Em(12, 2) = -Wt6
                Em(3, 3) = Wt3
                Em(3, 5) = -Wt4
                Em(5, 3) = -Wt4
                Em(3, 9) = Wt5
                Em(9, 3) = Wt5
                Em(3, 11) = Wt6
                Em(11, 3) = Wt6
                Em(4, 4) = Wt8
                Em(4, 10) = Wt9
                Em(10, 4) = Wt9
                Em(5, 5) = Wt10
                Em(5, 9) = -Wt6
                Em(9, 5) = -Wt6
                Em(5, 11) = -Wt11
                Em(11, 5) = -Wt11
                Em(6, 6) = Wt10
                Em(6, 8) = Wt6
                Em(8, 6) = Wt6
                Em(6, 12) = -Wt11
                Em(12, 6) = -Wt11
                Em(7, 7) = Wt1
                Em(8, 8) = Wt3
                Em(8, 12) = -Wt4
                Em(12, 8) = -Wt4
                Em(9, 9) = Wt3
                Em(9, 11) = Wt4
                Em(11, 9) = Wt4
                Em(10, 10) = Wt8
                Em(11, 11) = Wt10
                Em(12, 12) = Wt10
        End Select

        'マトリックス[Emb]の計算

        For i = 1 To Bars3VCom.Nvar
            ' Unlike the stiffness, the mass is always transformed to global axes, so Em on return
            ' is global in both stages.
            For j = 1 To Bars3VCom.Nvar
                val = 0
                For k = 1 To Bars3VCom.Nvar
                    val = val + Em(i, k) * Trans(k, j)
                Next
                Emb(i, j) = val
            Next
        Next

        'マトリックス[Em](LTM(ベクトル1))の計算

        For i = 1 To Bars3VCom.Nvar
            For j = 1 To Bars3VCom.Nvar
                val = 0
                For k = 1 To Bars3VCom.Nvar
                    val = val + Trans(k, i) * Emb(k, j)
                Next
                Em(i, j) = val
            Next
        Next

    End Sub

    '
    '-----------------------------------------------------------------------
    '
    Private Sub CoeffMatrix2(ByVal istage As Integer, ByVal ie As Integer)

        ' マトリックス[Ek],[Em]および[Trans]の計算
        '     (Capturing　をする場合)

        ' Argument  istage : 0...全体剛性マトリックスの計算時
        '                    1...応力計算時
        '           ie : (整数) 要素番号

        Dim i, j, k, kmat As Integer, kind As Integer
        ' The flow matches CoeffMatrix, but the model comes from KindElem(ie) for each element
        ' instead of the global Ntype, and the matrices are 12-by-12 for every kind. Kind 1 gets
        ' axial stiffness only and kind 2 the full beam. Kinds 3 and 4 get a beam with one end's
        ' rotations released, which is then blended with the full beam by Crate.
        Dim val As Single
        Dim E, Poi, Thik, Wt, Vxx, Vyy, Vxz, Area, Rou, G, Rlen, Rlen2, Rlen3 As Single
        Dim coe5, coe6, coeA, coeB, coeC, coeD, coE, coF As Single
        Dim Wt1, Wt7 As Single
        Dim alf1 As Single

        kind = Bars3VCom.KindElem(ie)
        kmat = Bars3VCom.NumMat(ie)
        E = Bars3VCom.DataMat(kmat, 1)
        Poi = Bars3VCom.DataMat(kmat, 2)
        Thik = Bars3VCom.DataMat(kmat, 3)
        Area = Bars3VCom.DataMat(kmat, 4)
        Vxx = Bars3VCom.DataMat(kmat, 5)
        Vyy = Bars3VCom.DataMat(kmat, 6)
        Vxz = Bars3VCom.DataMat(kmat, 7)

        'データの設定

        alf1 = 1.0 - Crate
        G = E / (2 * (1 + Poi))
        Rou = Bars3VCom.RouMat(kmat)

        Rlen = RlenBar(ie)
        Rlen2 = Rlen * Rlen
        Rlen3 = Rlen * Rlen2

        '指定要素剛性マトリックス[Ek]の計算
        '  (トラス要素の場合)

        Wt = E * Area / Rlen
        coE = G * Vxz / Rlen           ' 引張り応力で変換する場合は、G * Vxz　とする。

        '  (梁要素の場合)

        If kind = 2 Then
            ' Kind 2 uses the fully fixed coefficients. Every other kind first gets the 3EI/L³,
            ' 3EI/L² and 3EI/L coefficients of a beam with one end free to rotate.
            coeA = 12 * E * Vyy / Rlen3
            coeB = 6 * E * Vyy / Rlen2
            coeC = 12 * E * Vxx / Rlen3
            coeD = 6 * E * Vxx / Rlen2


            coe5 = 4 * E * Vxx / Rlen
            coe6 = 4 * E * Vyy / Rlen
        Else
            coeA = 3 * E * Vyy / Rlen3
            coeB = 3 * E * Vyy / Rlen2
            coeC = 3 * E * Vxx / Rlen3
            coeD = 3 * E * Vxx / Rlen2


            coe5 = 3 * E * Vxx / Rlen
            coe6 = 3 * E * Vyy / Rlen
        End If

        ' Axial terms are written for every kind, and kind 1 has no Case below, so it ends up as
        ' an axial-only bar.
        Ek(1, 1) = Wt
        Ek(1, 7) = -Wt
        Ek(7, 1) = -Wt
        Ek(7, 7) = Wt

        Select Case kind

            Case 2
                Ek(2, 2) = coeA
                Ek(2, 6) = coeB
                Ek(6, 2) = coeB
                Ek(2, 8) = -coeA
                Ek(8, 2) = -coeA
                Ek(2, 12) = coeB
                Ek(12, 2) = coeB

                Ek(3, 3) = coeC
                Ek(3, 5) = -coeD
                Ek(5, 3) = -coeD
                Ek(3, 9) = -coeC
                Ek(9, 3) = -coeC
                Ek(3, 11) = -coeD
                Ek(11, 3) = -coeD

                Ek(4, 4) = coE
                Ek(4, 10) = -coE
                Ek(10, 4) = -coE

                Ek(5, 5) = coe5
                Ek(5, 9) = coeD
                Ek(9, 5) = coeD
                Ek(5, 11) = 0.5 * coe5
                Ek(11, 5) = 0.5 * coe5

                Ek(6, 6) = coe6
                Ek(6, 8) = -coeB
                Ek(8, 6) = -coeB
                Ek(6, 12) = 0.5 * coe6
                Ek(12, 6) = 0.5 * coe6

                Ek(8, 8) = coeA
                Ek(8, 12) = -coeB
                Ek(12, 8) = -coeB

                Ek(9, 9) = coeC
                Ek(9, 11) = coeD
                Ek(11, 9) = coeD

                Ek(10, 10) = coE

                Ek(11, 11) = coe5

                Ek(12, 12) = coe6

            Case 3

                ' Kind 3 leaves out rows and columns 5 and 6, the rotations of the first node, and
                ' kind 4 leaves out 11 and 12. Torsion on 4 and 10 stays empty in both kinds.
                Ek(2, 2) = coeA
                Ek(2, 8) = -coeA
                Ek(2, 12) = coeB

                Ek(3, 3) = coeC
                Ek(3, 9) = -coeC
                Ek(3, 11) = -coeD

                Ek(8, 2) = -coeA
                Ek(8, 8) = coeA
                Ek(8, 12) = -coeB

                Ek(9, 3) = -coeC
                Ek(9, 9) = coeC
                Ek(9, 11) = coeD

                Ek(11, 3) = -coeD
                Ek(11, 9) = coeD
                Ek(11, 11) = coe5

                Ek(12, 2) = coeB
                Ek(12, 8) = -coeB
                Ek(12, 12) = coe6

            Case 4

                Ek(2, 2) = coeA
                Ek(2, 6) = coeB
                Ek(2, 8) = -coeA

                Ek(3, 3) = coeC
                Ek(3, 5) = -coeD
                Ek(3, 9) = -coeC

                Ek(5, 3) = -coeD
                Ek(5, 5) = coe5
                Ek(5, 9) = coeD

                Ek(6, 2) = coeB
                Ek(6, 6) = coe6
                Ek(6, 8) = -coeB

                Ek(8, 2) = -coeA
                Ek(8, 6) = -coeB
                Ek(8, 8) = coeA

                Ek(9, 3) = -coeC
                Ek(9, 5) = coeD
                Ek(9, 9) = coeC
        End Select

        ' For kinds 3 and 4, each term becomes alf1 times the released value plus Crate times the
        ' fixed value, and it is mirrored to keep Ek symmetric. For E·Vyy = 1, L = 1 and Crate =
        ' 0.25, Ek(2,2) = 0.75·3 + 0.25·12 = 5.25. Torsion and the 5-11 coupling take only the
        ' Crate share. The other alf1 terms read entries the Select may not have written, so those
        ' entries must be zero on entry.
        If kind > 2 Then

            coeA = 12 * E * Vyy / Rlen3
            coeB = 6 * E * Vyy / Rlen2
            coeC = 12 * E * Vxx / Rlen3
            coeD = 6 * E * Vxx / Rlen2


            coe5 = 4 * E * Vxx / Rlen
            coe6 = 4 * E * Vyy / Rlen
            Ek(2, 2) = alf1 * Ek(2, 2) + Crate * coeA
            Ek(2, 6) = alf1 * Ek(2, 6) + Crate * coeB
            Ek(6, 2) = Ek(2, 6)
            Ek(2, 8) = alf1 * Ek(2, 8) - Crate * coeA
            Ek(8, 2) = Ek(2, 8)
            Ek(2, 12) = alf1 * Ek(2, 12) + Crate * coeB
            Ek(12, 2) = Ek(2, 12)

            Ek(3, 3) = alf1 * Ek(3, 3) + Crate * coeC
            Ek(3, 5) = alf1 * Ek(3, 5) - Crate * coeD
            Ek(5, 3) = Ek(3, 5)
            Ek(3, 9) = alf1 * Ek(3, 9) - Crate * coeC
            Ek(9, 3) = Ek(3, 9)
            Ek(3, 11) = alf1 * Ek(3, 11) - Crate * coeD
            Ek(11, 3) = Ek(3, 11)

            Ek(4, 4) = Crate * coE
            Ek(4, 10) = -Crate * coE
            Ek(10, 4) = Ek(4, 10)

            Ek(5, 5) = alf1 * Ek(5, 5) + Crate * coe5
            Ek(5, 9) = alf1 * Ek(5, 9) + Crate * coeD
            Ek(9, 5) = Ek(5, 9)
            Ek(5, 11) = Crate * 0.5 * coe5
            Ek(11, 5) = Ek(5, 11)

            Ek(6, 6) = alf1 * Ek(6, 6) + Crate * coe6
            Ek(6, 8) = alf1 * Ek(6, 8) - Crate * coeB
            Ek(8, 6) = Ek(6, 8)
            Ek(6, 12) = alf1 * Ek(6, 12) + Crate * 0.5 * coe6
            Ek(12, 6) = Ek(6, 12)

            Ek(8, 8) = alf1 * Ek(8, 8) + Crate * coeA
            Ek(8, 12) = alf1 * Ek(8, 12) - Crate * coeB
            Ek(12, 8) = Ek(8, 12)

            Ek(9, 9) = alf1 * Ek(9, 9) + Crate * coeC
            Ek(9, 11) = alf1 * Ek(9, 11) + Crate * coeD
            Ek(11, 9) = Ek(9, 11)

            Ek(10, 10) = Crate * coE

            Ek(11, 11) = alf1 * Ek(11, 11) + Crate * coe5

            Ek(12, 12) = alf1 * Ek(12, 12) + Crate * coe6
        End If

        'マトリックス[Ekb]の計算

        For i = 1 To Bars3VCom.Nvar
            ' The transformation steps match CoeffMatrix: Ekb is always formed, and Ek is turned
            ' global only when istage is 0.
            For j = 1 To Bars3VCom.Nvar
                val = 0
                For k = 1 To Bars3VCom.Nvar
                    val = val + Ek(i, k) * Trans(k, j)
                Next
                Ekb(i, j) = val
            Next
        Next

        If istage = 0 Then

            'マトリックス[Ek](LTE(ベクトル1))の計算

            For i = 1 To Bars3VCom.Nvar
                For j = 1 To Bars3VCom.Nvar
                    val = 0
                    For k = 1 To Bars3VCom.Nvar
                        val = val + Trans(k, i) * Ekb(k, j)
                    Next
                    Ek(i, j) = val
                Next
            Next
        End If

        'マトリックス[Em]の計算

        Wt = Rou * Area * Rlen
        ' The axial consistent mass applies to every kind. coE is reused here as the Wt/6 coupling
        ' and reassigned to other coefficients further down.
        Wt1 = Wt / 3
        coE = 0.5 * Wt1

        Em(1, 1) = Wt1
        Em(1, 7) = coE
        Em(7, 1) = coE
        Em(7, 7) = Wt1

        Select Case kind
            'トラス要素の場合
            Case 1
                ' Kind 1 gets the same Wt/3 and Wt/6 pattern on the lateral translations 2, 3, 8
                ' and 9, so the bar carries mass in all three directions but has no rotational
                ' terms.
                Em(2, 2) = Wt1
                Em(2, 8) = coE
                Em(3, 3) = Wt1
                Em(3, 9) = coE
                Em(8, 2) = coE
                Em(8, 8) = Wt1
                Em(9, 3) = coE
                Em(9, 9) = Wt1

                '  梁要素の場合
            Case 2

                coeA = 13 * Wt / 35
                coeB = 11 * Wt * Rlen / 210
                coeC = 9 * Wt / 70
                coeD = 13 * Wt * Rlen / 420
                Wt7 = (Vxx + Vyy) / Area
                coe5 = Wt * Wt7 / 3
                coe6 = 0.5 * coe5
                coE = Wt * Rlen2 / 105
                coF = Wt * Rlen2 / 140

                Em(2, 2) = coeA
                Em(2, 6) = coeB
                Em(6, 2) = coeB
                Em(2, 8) = coeC
                Em(8, 2) = coeC
                Em(2, 12) = -coeD
                Em(12, 2) = -coeD
                Em(3, 3) = coeA
                Em(3, 5) = -coeB
                Em(5, 3) = -coeB
                Em(3, 9) = coeC
                Em(9, 3) = coeC
                Em(3, 11) = coeD
                Em(11, 3) = coeD
                Em(4, 4) = coe5
                Em(4, 10) = coe6
                Em(10, 4) = coe6
                Em(5, 5) = coE
                Em(5, 9) = -coeD
                Em(9, 5) = -coeD
                Em(5, 11) = -coF
                Em(11, 5) = -coF
                Em(6, 6) = coE
                Em(6, 8) = coeD
                Em(8, 6) = coeD
                Em(6, 12) = -coF
                Em(12, 6) = -coF
                Em(8, 8) = coeA
                Em(8, 12) = -coeB
                Em(12, 8) = -coeB
                Em(9, 9) = coeA
                Em(9, 11) = coeB
                Em(11, 9) = coeB
                Em(10, 10) = coe5
                Em(11, 11) = coE
                Em(12, 12) = coE
            Case 3

                ' Kinds 3 and 4 place released-beam mass coefficients (Wt/5, 2Wt/15, 8Wt/15,
                ' L·Wt/20, 7L·Wt/60 and L²·Wt/30) only on the degrees of freedom their stiffness
                ' uses. Kind 4 mirrors kind 3 with the two nodes swapped.
                Em(2, 2) = Wt / 5
                Em(2, 8) = 2 * Wt / 15
                Em(2, 12) = -Wt * Rlen / 20
                Em(3, 3) = Em(2, 2)
                Em(3, 9) = Em(2, 8)
                Em(3, 11) = -Em(2, 12)
                Em(8, 8) = 8 * Wt / 15
                Em(8, 12) = -7 * Wt * Rlen / 60
                Em(9, 9) = Em(8, 8)
                Em(9, 11) = -Em(8, 12)
                Em(11, 11) = Wt * Rlen2 / 30
                Em(12, 12) = Em(11, 11)
                Em(8, 2) = Em(2, 8)
                Em(9, 3) = Em(3, 9)
                Em(11, 3) = Em(3, 11)
                Em(11, 9) = Em(9, 11)
                Em(12, 2) = Em(2, 12)
                Em(12, 8) = Em(8, 12)
            Case 4

                Em(2, 2) = 8 * Wt / 15
                Em(2, 6) = 7 * Wt * Rlen / 60
                Em(2, 8) = 2 * Wt / 15
                Em(3, 3) = Em(2, 2)
                Em(3, 5) = -Em(2, 6)
                Em(3, 9) = Em(2, 8)
                Em(5, 5) = Wt * Rlen2 / 30
                Em(5, 9) = -Wt * Rlen / 20
                Em(6, 6) = Em(5, 5)
                Em(6, 8) = -Em(5, 9)
                Em(8, 8) = Wt / 5
                Em(9, 9) = Em(8, 8)
                Em(5, 3) = Em(3, 5)
                Em(6, 2) = Em(2, 6)
                Em(8, 2) = Em(2, 8)
                Em(8, 6) = Em(6, 8)
                Em(9, 3) = Em(3, 9)
                Em(9, 5) = Em(5, 9)
        End Select

        ' The mass is blended the same way as the stiffness. Torsion and the 5-11 and 6-12
        ' couplings again take only the Crate share.
        If kind > 2 Then

            coeA = 13 * Wt / 35
            coeB = 11 * Wt * Rlen / 210
            coeC = 9 * Wt / 70
            coeD = 13 * Wt * Rlen / 420
            Wt7 = (Vxx + Vyy) / Area
            coe5 = Wt * Wt7 / 3
            coe6 = 0.5 * coe5
            coE = Wt * Rlen2 / 105
            coF = Wt * Rlen2 / 140
            Em(2, 2) = alf1 * Em(2, 2) + Crate * coeA
            Em(2, 6) = alf1 * Em(2, 6) + Crate * coeB
            Em(6, 2) = Em(2, 6)
            Em(2, 8) = alf1 * Em(2, 8) + Crate * coeC
            Em(8, 2) = Em(2, 8)
            Em(2, 12) = alf1 * Em(2, 12) - Crate * coeD
            Em(12, 2) = Em(2, 12)
            Em(3, 3) = alf1 * Em(3, 3) + Crate * coeA
            Em(3, 5) = alf1 * Em(3, 5) - Crate * coeB
            Em(5, 3) = Em(3, 5)
            Em(3, 9) = alf1 * Em(3, 9) + Crate * coeC
            Em(9, 3) = Em(3, 9)
            Em(3, 11) = alf1 * Em(3, 11) + Crate * coeD
            Em(11, 3) = Em(3, 11)
            Em(4, 4) = Crate * coe5
            Em(4, 10) = Crate * coe6
            Em(10, 4) = Em(4, 10)
            Em(5, 5) = alf1 * Em(5, 5) + Crate * coE
            Em(5, 9) = alf1 * Em(5, 9) - Crate * coeD
            Em(9, 5) = Em(5, 9)
            Em(5, 11) = -Crate * coF
            Em(11, 5) = Em(5, 11)
            Em(6, 6) = alf1 * Em(6, 6) + Crate * coE
            Em(6, 8) = alf1 * Em(6, 8) + Crate * coeD
            Em(8, 6) = Em(6, 8)
            Em(6, 12) = -Crate * coF
            Em(12, 6) = Em(6, 12)
            Em(8, 8) = alf1 * Em(8, 8) + Crate * coeA
            Em(8, 12) = alf1 * Em(8, 12) - Crate * coeB
            Em(12, 8) = Em(8, 12)
            Em(9, 9) = alf1 * Em(9, 9) + Crate * coeA
            Em(9, 11) = alf1 * Em(9, 11) + Crate * coeB
            Em(11, 9) = Em(9, 11)
            Em(10, 10) = Crate * coe5
            Em(11, 11) = alf1 * Em(11, 11) + Crate * coE
            Em(12, 12) = alf1 * Em(12, 12) + Crate * coE
        End If

        'マトリックス[Emb]の計算

        For i = 1 To Bars3VCom.Nvar
            ' The mass goes to global axes in both stages, as in CoeffMatrix.
            For j = 1 To Bars3VCom.Nvar
                val = 0
                For k = 1 To Bars3VCom.Nvar
                    val = val + Em(i, k) * Trans(k, j)
                Next
                Emb(i, j) = val
            Next
        Next

        'マトリックス[Em](LTM(ベクトル1))の計算

        For i = 1 To Bars3VCom.Nvar
            For j = 1 To Bars3VCom.Nvar
                val = 0
                For k = 1 To Bars3VCom.Nvar
                    val = val + Trans(k, i) * Emb(k, j)
                Next
                Em(i, j) = val
            Next
        Next

    End Sub

    ''' <summary>
    ''' For each element, takes the vector from its first node to its second, stores its length in
    ''' RlenBar and the unit vector in CosXBar, and sets CosZBar to the cross product of CosXBar and
    ''' CosYBar. CosZBar is a unit vector only if the CosYBar row is a unit vector perpendicular to
    ''' the element axis. For example, x = (1,0,0) and y = (0,1,0) give (0,0,1).
    ''' </summary>
    Private Sub CosCalc()

        '要素の局所座標系の方向余弦[CosXBar]の計算

        Dim i, j, n1, n2 As Integer
        Dim val As Single
        Dim cosa(3) As Single

        For i = 1 To Bars3VCom.Nelem
            n1 = Bars3VCom.NNelem(i, 1)
            n2 = Bars3VCom.NNelem(i, 2)
            cosa(1) = Bars3VCom.Xdata(n2) - Bars3VCom.Xdata(n1)
            cosa(2) = Bars3VCom.Ydata(n2) - Bars3VCom.Ydata(n1)
            cosa(3) = Bars3VCom.Zdata(n2) - Bars3VCom.Zdata(n1)

            val = 0
            For j = 1 To 3
                val = val + cosa(j) * cosa(j)
            Next
            ' Coincident end nodes give length 0 here, and the divisions below then give NaN
            ' cosines instead of an error.
            RlenBar(i) = Math.Sqrt(val)
            For j = 1 To 3
                CosXBar(i, j) = cosa(j) / RlenBar(i)
            Next

            val = CosXBar(i, 2) * Bars3VCom.CosYBar(i, 3)
            CosZBar(i, 1) = val - CosXBar(i, 3) * Bars3VCom.CosYBar(i, 2)
            val = CosXBar(i, 3) * Bars3VCom.CosYBar(i, 1)
            CosZBar(i, 2) = val - CosXBar(i, 1) * Bars3VCom.CosYBar(i, 3)
            val = CosXBar(i, 1) * Bars3VCom.CosYBar(i, 2)
            CosZBar(i, 3) = val - CosXBar(i, 2) * Bars3VCom.CosYBar(i, 1)
        Next
    End Sub

    '
    '-----------------------------------------------------------------------
    '
    Private Sub CosCalc2(ByVal aval1() As Single, ByVal aval2() As Single, _
                          ByRef acos() As Single)

        '指定２点の方向余弦を求める。
        '   aval1()   :２点の座標(1点目)

        '   aval2()   :２点の座標(2点目)

        Dim j As Integer
        ' Writes into acos the unit vector pointing from aval1 to aval2, and reads all three
        ' arrays at indices 1 to 3. For (0,0,0) to (3,4,0) the length is 5 and acos = (0.6, 0.8,
        ' 0). Coincident points give 0/0, so acos becomes NaN.
        Dim val As Single
        Dim cosa(3) As Single

        For j = 1 To 3
            cosa(j) = aval2(j) - aval1(j)
        Next

        val = 0
        For j = 1 To 3
            val = val + cosa(j) * cosa(j)
        Next
        val = Math.Sqrt(val)

        For j = 1 To 3
            acos(j) = cosa(j) / val
        Next

    End Sub

    '
    '-----------------------------------------------------------------------
    '
    Private Sub DampSet()

        ' ダンパー要素の設定

        Dim ndamp, n1 As Integer, n2 As Integer
        ' For each damper, takes the direction from node n1 to either node n2 or a fixed point,
        ' and adds the dashpot block Coef·c·cᵀ into Cmatb. With a second node, the same block also
        ' goes onto n2 and is subtracted from the n1-n2 coupling. A damper along x with
        ' coefficient c therefore adds c to both x diagonals and −c between them.
        Dim i, ip, jp, kp, kx, ix, jx As Integer
        Dim Coef, val1 As Single, val2 As Single
        Dim Lx(3) As Single, Ldamp(3) As Single
        Dim cosa(3) As Single
        Dim coord(3) As Single, coord2(3) As Single

        For ndamp = 1 To Bars3VCom.Ndamp

            n1 = Bars3VCom.KPdamp(ndamp, 1)

            coord(1) = Bars3VCom.Xdata(n1)
            coord(2) = Bars3VCom.Ydata(n1)
            coord(3) = Bars3VCom.Zdata(n1)

            n2 = Bars3VCom.KPdamp(ndamp, 2)

            'n2=0の場合...座標を設定値として扱う
            ' n2>0 の場合... n1 と n2 は要素節点番号として座標を指定する
            If n2 > 0 Then

                coord2(1) = Bars3VCom.Xdata(n2)
                coord2(2) = Bars3VCom.Ydata(n2)
                coord2(3) = Bars3VCom.Zdata(n2)
            Else
                coord2(1) = Bars3VCom.DataDamp(ndamp, 1)
                coord2(2) = Bars3VCom.DataDamp(ndamp, 2)
                coord2(3) = Bars3VCom.DataDamp(ndamp, 3)
            End If

            CosCalc2(coord, coord2, cosa)

            'ダンパー係数の設定
            Coef = Bars3VCom.DataDamp(ndamp, 4)

            'マトリックス[Cmatb]の計算

            If Bars3VCom.Ntype < 3 Then
                ' kx is the offset of node n1's entries in Lcomp. For Ntype 1 and 2 it is a fixed
                ' Ndim entries per node; otherwise it is the start recorded in LrD. Only the first
                ' three entries, the translations, are used.
                kx = Bars3VCom.Ndim * (n1 - 1)
            Else
                kx = Bars3VCom.LrD(n1) - 1
            End If


            For i = 1 To 3
                Lx(i) = Lcomp(kx + i)
            Next


            For ix = 1 To 3

                ' Lx holds equation numbers; a value of zero or less means the degree of freedom
                ' has no equation, and it is skipped.
                ip = Lx(ix)
                If (ip > 0) Then

                    val1 = cosa(ix) * Coef

                    For jx = ix To 3

                        jp = Lx(jx)
                        If (jp > 0) Then

                            ' Cmatb is stored column by column, with Idiag giving the address of
                            ' each diagonal. This formula addresses the upper-triangle entry (ip,
                            ' jp), which sits jp − ip places before the diagonal of column jp.
                            kp = Idiag(jp) - jp + ip
                            Cmatb(kp) = Cmatb(kp) + val1 * cosa(jx)
                        End If

                    Next

                End If

            Next

            'n2=0の場合...相対位置を考慮
            'n2>0の場合...節点n1, n2を結ぶ相対応力を考慮

            If n2 > 0 Then

                If Bars3VCom.Ntype < 3 Then
                    kx = Bars3VCom.Ndim * (n2 - 1)
                Else
                    kx = Bars3VCom.LrD(n2) - 1
                End If

                For i = 1 To 3
                    Ldamp(i) = Lcomp(kx + i)
                Next

                For ix = 1 To 3

                    ip = Ldamp(ix)

                    If (ip > 0) Then

                        val1 = cosa(ix) * Coef

                        For jx = ix To 3

                            jp = Ldamp(jx)
                            If (jp > 0) Then


                                kp = Idiag(jp) - jp + ip
                                Cmatb(kp) = Cmatb(kp) + val1 * cosa(jx)
                            End If
                        Next

                        ' Coupling between the two nodes visits each of the nine pairs of n2 and
                        ' n1 translations once. The smaller equation number is used as the row, so
                        ' the entry lands in the stored upper triangle, and the term is subtracted
                        ' as for a spring joining two nodes.
                        For jx = 1 To 3

                            jp = Lx(jx)
                            If (jp > 0) Then


                                val2 = val1 * cosa(jx)

                                If (jp > ip) Then
                                    kp = Idiag(jp) - jp + ip
                                Else
                                    kp = Idiag(ip) - ip + jp
                                End If

                                Cmatb(kp) = Cmatb(kp) - val2
                            End If
                        Next

                    End If

                Next

            End If

        Next

    End Sub

    '
    '-----------------------------------------------------------------------
    '
    Private Sub Debug1(ByVal nx As Integer)
        ' Writes rows 1 to nx of Amatrix to a file in DirOpen, overwriting any earlier dump, with
        ' a header record before each row. Stop then suspends execution at that point.
        Dim strW As String
        Dim strV As String
        Dim I, J As Integer
        Dim iWork As Integer
        Dim Fpath As String

        'DEBUG

        Fpath = Bars3VCom.DirOpen & "\Rahm3VCal3debug.dat"
        ' FreeFile returns an unused file number for the legacy VB file functions used below.
        Dim u As Integer = FreeFile()

        FileOpen(u, Fpath, OpenMode.Output)

        strW = "Ａ行列"
        WriteLine(u, strW)
        '出力-----------------------------------------------------------------
        For I = 1 To nx
            WriteLine(u, "行", I)
            iWork = 0
            For J = 1 To nx
                iWork = iWork + 1
                strV = Str(Amatrix(I, J))
                If iWork = 1 Then
                    strW = strV
                Else
                    strW = strW & ",  " & strV
                End If
                ' A line is written after every five values and once more for any remainder, so a
                ' row of 12 values prints as lines of 5, 5 and 2.
                If iWork = 5 Then
                    PrintLine(u, strW)
                    iWork = 0
                End If
            Next J
            If iWork > 0 Then
                PrintLine(u, strW)
            End If
        Next I
        FileClose(u)
        Stop            'DEBUG

    End Sub
    '
    '-----------------------------------------------------------------------
    '
    Private Sub Debug5(ByVal nx As Integer)
        ' For node numbers 1 to nx, writes the number and the six Lcomp entries starting at
        ' Ndim·(Kcomp(I) − 1). Six entries are read whatever Ndim is, and Stop then suspends
        ' execution.
        Dim strW As String
        Dim I As Integer
        Dim k, J As Integer
        Dim Fpath As String

        'DEBUG

        Dim u As Integer = FreeFile()
        Fpath = Bars3VCom.DirOpen & "\Bars3VCal3debug5.dat"

        FileOpen(u, Fpath, OpenMode.Output)

        strW = "＜＜元節点順で変数のLcomp内容＞＞"
        WriteLine(u, strW)

        strW = "元節点No.、各変数のLcomp内容＞＞"
        WriteLine(u, strW)

        For I = 1 To nx
            strW = Str(I)

            k = Bars3VCom.Ndim * (Bars3VCom.Kcomp(I) - 1)
            For J = 1 To 6
                strW = strW & ",  " & Str(Lcomp(k + J))
            Next

            PrintLine(u, strW)

        Next

        FileClose(u)
        Stop
    End Sub
    '
    '-----------------------------------------------------------------------
    '
End Class
