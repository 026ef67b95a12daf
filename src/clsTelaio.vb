''' <summary>
''' Computes a frame's U from its material index indMat, a sub-type tipoMat, the data source
''' tipoDato, a thickness and four sub-areas. With tipoDato 2, U is either a fixed value per
''' material or a quadratic-in-thickness fit, whose coefficients calcBeta builds in the constructor
''' from tabulated points. The metal formula also combines surface resistances weighted by the area
''' ratios. With any other tipoDato, U comes from tables keyed by indMat and tipoMat. Almost every
''' setter calls calcU, so U tracks the inputs; area and U store only, and setting U by hand keeps
''' that value only until the next recomputation.
''' </summary>
Public Class clsTelaio
    Public descr As String = ""
    Private mArea As Double
    Private mAfi As Double
    Private mAfe As Double
    Private mAfdi As Double
    Private mAfde As Double

    Private mU As Double
    ''' <summary>
    ''' Surface resistances read only by calcUmet. Nothing in the class changes them, so every metal
    ''' formula uses these defaults.
    ''' </summary>
    Private mRsi As Double = 0.13
    Private mRse As Double = 0.04
    ''' <summary>
    ''' Coefficients of the three quadratic fits built by calcBeta. Row 1 serves indMat 4, row 2
    ''' serves indMat 5 and row 3 serves the metal formula; row 0 is never filled.
    ''' </summary>
    Private be(3, 2) As Double
    ''' <summary>
    ''' Indexed 1..7 by indMat. Slot 0 stays Nothing, so indMat 0 leaves nomeMat Nothing.
    ''' </summary>
    Private nomiMat(7) As String
    Public nomeMat As String

    Private mIndMat As Byte
    Private mTipoMat As Byte

    Private mSpess As Double 'spessore x taglio termico ( solo x calcolo)
    Private mTipoDato As Byte

    Public Function clone() As clsTelaio
        Dim res As clsTelaio
        res = New clsTelaio
        With res
            .descr = Me.descr
            ' indMat, tipoMat, tipoDato and spess each trigger a recomputation, and the area
            ' setter fills the still-zero sub-areas. The four explicit sub-areas then overwrite
            ' those, and U is copied last so the copy keeps the source's U even if it was set by
            ' hand.
            .indMat = Me.mIndMat
            .tipoMat = Me.mTipoMat
            .tipoDato = Me.mTipoDato
            .spess = Me.mSpess
            .area = Me.mArea
            .Afe = Me.mAfe
            .Afi = Me.mAfi
            .Afde = Me.mAfde
            .Afdi = Me.mAfdi
            .U = Me.mU
        End With
        clone = res
    End Function
    Public Property tipoMat() As Byte
        Get
            Return Me.mTipoMat
        End Get
        Set(ByVal Value As Byte)
            Me.mTipoMat = Value
            Me.calcU()
        End Set
    End Property
    Public Property U() As Double
        Get
            Return Me.mU
        End Get
        Set(ByVal Value As Double)
            Me.mU = Value
        End Set
    End Property
    Public Property indMat() As Byte
        Get
            Return Me.mIndMat
        End Get
        Set(ByVal Value As Byte)
            Me.mIndMat = Value
            ' An indMat above 7 throws on this lookup before U is recomputed.
            Me.nomeMat = Me.nomiMat(Me.mIndMat)
            Me.calcU()
        End Set
    End Property

    Public ReadOnly Property nome() As String
        Get
            Return Me.nomeMat
        End Get
    End Property

    Public Property spess() As Double
        Get
            Return Me.mSpess
        End Get
        Set(ByVal Value As Double)
            ' Only indMat 4, 5 and 7 recompute U when the thickness changes, from the fits of
            ' tipoDato 2; tabulated values don't depend on it.
            Me.mSpess = Value
            If Me.mTipoDato = 2 Then
                Select Case Me.mIndMat
                    Case 4, 5
                        Call calcUleg()
                    Case 7
                        Call calcUmet()
                End Select
            End If
        End Set
    End Property

    Private Sub calcUleg()
        Select Case Me.mIndMat
            Case 4
                ' Quadratic in thickness, using row 1 for indMat 4 or row 2 for indMat 5. Writing
                ' through U only stores the value.
                Me.U = Me.be(1, 0) + Me.be(1, 1) * Me.mSpess + Me.be(1, 2) * Me.mSpess * Me.mSpess
            Case 5
                Me.U = Me.be(2, 0) + Me.be(2, 1) * Me.mSpess + Me.be(2, 2) * Me.mSpess * Me.mSpess
        End Select
    End Sub

    Public Property area() As Double
        Get
            Return Me.mArea
        End Get
        Set(ByVal Value As Double)
            Me.mArea = Value
            ' Only sub-areas still at 0 take the total, so a later change of area does not move
            ' them. For example, area 2 on a fresh frame sets all four to 2, and area 3 afterwards
            ' leaves them at 2. U is not recomputed here.
            If Me.mAfe = 0 Then Me.mAfe = Me.mArea
            If Me.mAfi = 0 Then Me.mAfi = Me.mArea
            If Me.mAfde = 0 Then Me.mAfde = Me.mArea
            If Me.mAfdi = 0 Then Me.mAfdi = Me.mArea
        End Set
    End Property

    Public Property Afe() As Double
        Get
            Return Me.mAfe
        End Get
        Set(ByVal Value As Double)
            ' Each of the four area setters recomputes U from the frame's own data source, which
            ' for metal with tipoDato 2 is the formula that uses these areas.
            Me.mAfe = Value
            Me.calcU()
        End Set
    End Property

    Public Property Afi() As Double
        Get
            Return Me.mAfi
        End Get
        Set(ByVal Value As Double)
            Me.mAfi = Value
            Call Me.calcU()
        End Set
    End Property

    Public Property Afde() As Double
        Get
            Return Me.mAfde
        End Get
        Set(ByVal Value As Double)
            Me.mAfde = Value
            Me.calcU()
        End Set
    End Property

    Public Property Afdi() As Double
        Get
            Return Me.mAfdi
        End Get
        Set(ByVal Value As Double)
            Me.mAfdi = Value
            Me.calcU()
        End Set
    End Property

    Public Property tipoDato() As Byte
        Get
            Return Me.mTipoDato
        End Get
        Set(ByVal Value As Byte)
            Me.mTipoDato = Value
            Me.calcU()
        End Set
    End Property

    Private Sub calcU()
        ' Cleared first, so an unlisted indMat or tipoMat leaves U at 0.
        Me.mU = 0
        If Me.mTipoDato = 2 Then
            Select Case Me.mIndMat
                Case 1 'poliuretano
                    Me.mU = 2.8
                Case 2 ' pvc 2 camere
                    Me.mU = 2.2
                Case 3 ' pvc 3 camere
                    Me.mU = 2
                Case 4, 5
                    Call Me.calcUleg()
                Case 6
                    ' Metal without a thermal break is evaluated at zero thickness, and the stored
                    ' thickness is cleared too, so a later read of spess returns 0.
                    Me.mSpess = 0
                    Call Me.calcUmet()
                Case 7
                    Call calcUmet()

            End Select
        Else
            Select Case Me.mIndMat
                Case 1 'poliuretano
                    Me.mU = 2.8
                Case 2, 3 ' pvc 
                    Select Case Me.mTipoMat
                        Case 1
                            Me.mU = 2.2
                        Case 2
                            Me.mU = 2
                        Case 3
                            Me.mU = 1.2
                        Case 4
                            Me.mU = 1
                        Case Else
                            Me.mU = 0
                    End Select
                Case 4 ' legno duro 
                    Select Case Me.mTipoMat
                        Case 1
                            Me.mU = 2.2
                        Case 2
                            Me.mU = 2
                        Case 3
                            Me.mU = 1.9
                        Case 4
                            Me.mU = 1.6
                        Case Else
                            Me.mU = 0
                    End Select
                Case 5 'legno tenero
                    Select Case Me.mTipoMat
                        Case 1
                            Me.mU = 2
                        Case 2
                            Me.mU = 1.8
                        Case 3
                            Me.mU = 1.6
                        Case 4
                            Me.mU = 1.3
                        Case Else
                            Me.mU = 0
                    End Select
                Case 6 'metallo senza taglio termico
                    Me.mU = 7
                Case 7
                    Select Case Me.mTipoMat
                        Case 1 'con interruzione termica
                            Me.mU = 2.8
                        Case 2
                            Me.mU = 2.5
                        Case 3
                            Me.mU = 2.2
                        Case 4
                            Me.mU = 1.6
                        Case 5
                            Me.mU = 1.1
                        Case Else
                            Me.mU = 0
                    End Select
            End Select
        End If
    End Sub

    Private Sub calcUmet()
        Dim Ut As Double, Rit As Double, Rset As Double
        ' Ut comes from the row 3 fit. Each surface resistance is scaled by the ratio of its two
        ' areas, and a zero denominator area falls back to the unscaled value. With Afi = Afdi and
        ' Afe = Afde the surfaces add 0.13 + 0.04 = 0.17, so Ut 0.2 gives U = 1 / 0.37, about
        ' 2.70.
        Ut = Me.be(3, 0) + Me.be(3, 1) * Me.mSpess + Me.be(3, 2) * Me.mSpess * Me.mSpess

        If Me.mAfdi = 0 Then
            Rit = Me.mRsi
        Else : Rit = Me.mRsi * Me.mAfi / Me.mAfdi
        End If

        If Me.mAfde = 0 Then
            Rset = Me.mRse
        Else : Rset = Me.mRse * Me.mAfe / Me.mAfde
        End If

        Me.U = 1 / (Rit + Ut + Rset)
    End Sub

    Public Sub New()
        Me.nomiMat(1) = "Poliuretano"
        Me.nomiMat(2) = "PVC con due camere"
        Me.nomiMat(3) = "PVC con tre camere"
        Me.nomiMat(4) = "Legno duro"
        Me.nomiMat(5) = "Legno tenero"
        Me.nomiMat(6) = "Metallo senza taglio termico"
        Me.nomiMat(7) = "Metallo con taglio termico"
        ' Must run here, before any setter can reach a fit. nomiMat is filled first because the
        ' indMat setter reads it.
        Call calcBeta()
    End Sub
    ''' <summary>
    ''' Each table is fitted with zenvozoUtil.regr against the columns 1, thk and thk². delta(1..3)
    ''' is stored as be(row, 0..2).
    ''' </summary>
    Private Sub calcBeta()
        ' Arrays are used from index 1. Slot 0 of thk and the seqRes arrays, column 0 of seqA and
        ' delta(0) are never read.
        Dim delta(3) As Double, i As Integer, iMax As Integer, thk() As Double
        Dim seqRes() As Double, seqRes2() As Double, seqA(,) As Double
        Dim j As Integer, k As Integer

        iMax = 15
        ReDim thk(iMax)
        ReDim seqRes(iMax)
        ReDim seqRes2(iMax)
        ReDim seqA(iMax, 3)

        thk(1) = 0.03
        thk(2) = 0.04
        thk(3) = 0.05
        thk(4) = 0.06
        thk(5) = 0.07
        thk(6) = 0.08
        thk(7) = 0.09
        thk(8) = 0.1
        thk(9) = 0.11
        thk(10) = 0.12
        thk(11) = 0.13
        thk(12) = 0.14
        thk(13) = 0.15
        thk(14) = 0.16
        thk(15) = 0.17


        seqRes(1) = 2.32
        seqRes(2) = 2.159
        seqRes(3) = 2.021
        seqRes(4) = 1.894
        seqRes(5) = 1.777
        seqRes(6) = 1.667
        seqRes(7) = 1.568
        seqRes(8) = 1.475
        seqRes(9) = 1.39
        seqRes(10) = 1.309
        seqRes(11) = 1.234
        seqRes(12) = 1.166
        seqRes(13) = 1.103
        seqRes(14) = 1.045
        seqRes(15) = 1.0

        seqRes2(1) = 2.708
        seqRes2(2) = 2.531
        seqRes2(3) = 2.375
        seqRes2(4) = 2.23
        seqRes2(5) = 2.095
        seqRes2(6) = 1.97
        seqRes2(7) = 1.853
        seqRes2(8) = 1.746
        seqRes2(9) = 1.646
        seqRes2(10) = 1.551
        seqRes2(11) = 1.464
        seqRes2(12) = 1.384
        seqRes2(13) = 1.314
        seqRes2(14) = 1.247
        seqRes2(15) = 1.2

        For i = 1 To iMax
            seqA(i, 1) = 1
            seqA(i, 2) = thk(i)
            seqA(i, 3) = thk(i) * thk(i)
        Next

        ' seqRes2 feeds row 1 and seqRes feeds row 2, matching calcUleg, which uses row 1 for
        ' indMat 4 and row 2 for indMat 5.
        Call zenvozoUtil.regr(seqRes2, seqA, delta)

        For j = 0 To 2
            be(1, j) = delta(j + 1)
        Next

        Call zenvozoUtil.regr(seqRes, seqA, delta)

        For j = 0 To 2
            be(2, j) = delta(j + 1)
        Next


        ' Second data set of ten points, with thickness running from 0 to 0.036. ReDim without
        ' Preserve clears thk, seqRes and seqA before they are refilled, and the fit goes into row
        ' 3 for calcUmet.
        iMax = 10
        ReDim thk(iMax)
        ReDim seqRes(iMax)
        ReDim seqA(iMax, 3)

        thk(1) = 0
        thk(2) = 0.004
        thk(3) = 0.008
        thk(4) = 0.012
        thk(5) = 0.016
        thk(6) = 0.02
        thk(7) = 0.024
        thk(8) = 0.028
        thk(9) = 0.032
        thk(10) = 0.036


        seqRes(1) = 0.0
        seqRes(2) = 0.06
        seqRes(3) = 0.106
        seqRes(4) = 0.142
        seqRes(5) = 0.169
        seqRes(6) = 0.191
        seqRes(7) = 0.208
        seqRes(8) = 0.219
        seqRes(9) = 0.227
        seqRes(10) = 0.231

        For i = 1 To iMax
            seqA(i, 1) = 1
            seqA(i, 2) = thk(i)
            seqA(i, 3) = thk(i) * thk(i)
        Next

        Call zenvozoUtil.regr(seqRes, seqA, delta)

        For k = 0 To 2
            be(3, k) = delta(k + 1)
        Next
    End Sub

End Class
