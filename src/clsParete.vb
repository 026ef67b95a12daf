' Models a wall as an ordered list of material layers with surface resistances, and derives its
' thermal values from them. calcTot sums the layer resistances into a winter total and a summer
' total, handles ventilated cavity layers, and derives U, Uest, thickness and surface mass. It
' also pushes values into condSup and, for ground contact, into condSup.controTerra. calcRs picks
' the surface resistances from condSup.orient and bSupE and then reruns calcTot when layers exist;
' the orient and bSupE setters call it. calcF chains complex layer matrices and reads mU, mUest
' and the surface resistances, so it gives current results only after calcTot. verCondSup compares
' the winter total with the thresholds in condSup.
Imports System.Collections.ObjectModel
Imports System.Math

Public Class clsParete
    Public indTipo, indDB, indSpess As Integer
    Public tipoInv, posIso As Byte
    Public spessIso As Double
    Public UanteOp As Double
    Public isolante As String = ""
    Public descr As String = ""
    Public descrDett As String = ""
    Public azienda As String = ""
    ''' <summary>
    ''' mIndPte, mMaggPte and mFpte change together only in the indPte setter; mFpte starts at 1,
    ''' which is a zero percent increase.
    ''' </summary>
    Private mIndPte As Byte
    Private mMaggPte As Double
    Private mFpte As Double = 1
    Public tipoDato As Byte
    Public bInt As Byte
    Public bChius As Byte
    ''' <summary>
    ''' Nine slots, 0 to 8; mAreaTot is kept equal to their sum only through the area setter.
    ''' </summary>
    Private mArea(8) As Double
    Private mAreaTot As Double
    Private mIndCol As Byte
    ''' <summary>
    ''' The default 0.6 matches indCol 2; the indCol setter overwrites it for values 1 to 3 and
    ''' leaves it unchanged otherwise.
    ''' </summary>
    Private mAlpha As Double = 0.6
    Private mEps As Double = 0.9
    Public bIrr As Byte = 1
    Private clima As clsClima
    Public ombre As clsOmbre
    Public cat As String = ""
    Public cod As String = ""
    Public acu As New clsAcu
    Public phiSol(12), phiEx(12), phiSolRif(12) As Double
    Public condSup As clsCondSup
    Private mBmuffaSup, mBcondSup As Byte
    Public bCond As Boolean
    Public bGrafMese(12) As Byte
    Public bSelGrafMese As Byte
    Public indBagnato As Byte
    Public tipoBordo As Byte = 2
    Public TeMax As Double = 65
    Public TeMin As Double = 20
    Public TiMax As Double = 26
    Public TiMin As Double = 26
    ''' <summary>
    ''' Holds the 1-based index of the layer where calcTot restarts its totals, or 0 when no layer
    ''' does.
    ''' </summary>
    Private mBvent As Byte = 0
    ''' <summary>
    ''' mRes is the winter total and mResEst the summer total; both include the two surface
    ''' resistances.
    ''' </summary>
    Private mRes, mResEst As Double
    Private mSpessFuoriInterc, mMassaSupInt As Double
    ''' <summary>
    ''' These are the defaults until calcRs replaces them according to orientation and bSupE.
    ''' </summary>
    Private mRsi As Double = 0.13
    Private mRse As Double = 0.04
    Private mRsiEst As Double = 0.074
    Private mRseEst As Double = 0.125
    Private mU, mUest As Double
    Private mSpess As Double
    ''' <summary>
    ''' A flag is 0 only when mRes exceeds a positive threshold; a zero or negative threshold always
    ''' gives 1. mRes must already be current from calcTot.
    ''' </summary>
    Public Sub verCondSup()
        If mRes > condSup.ResMin80 And condSup.ResMin80 > 0 Then
            mBmuffaSup = 0
        Else
            mBmuffaSup = 1
        End If
        If mRes > condSup.ResMin100 And condSup.ResMin100 > 0 Then
            mBcondSup = 0
        Else
            mBcondSup = 1
        End If
    End Sub
    Public ReadOnly Property bMuffaSup() As Byte
        Get
            Return mBmuffaSup
        End Get
    End Property
    Public ReadOnly Property bCondSup() As Byte
        Get
            Return mBcondSup
        End Get
    End Property
    ''' <summary>
    ''' Example: alpha 0.6, area 10, U 0.5 and Rse 0.04 give 0.6 * 10 * 0.5 * 0.04 = 0.12.
    ''' </summary>
    Public Function Asol(ByVal Index As Integer) As Double
        Asol = mAlpha * mArea(Index) * mU * mRse
    End Function
    ''' <summary>
    ''' The reference U replaces the wall's own U; orient 0 reads column 0, -1 reads column 2, and
    ''' any other orientation reads column 1, with bAnno as the first argument.
    ''' </summary>
    Public Function AsolRif(ByVal Index As Integer, ByVal bAnno As Byte) As Double
        Dim Urf As Double
        Select Case condSup.orient
            Case 0
                Urf = zenvozoRif.Urif(bAnno, 0)
            Case -1
                Urf = zenvozoRif.Urif(bAnno, 2)
            Case Else
                Urf = zenvozoRif.Urif(bAnno, 1)
        End Select
        AsolRif = mAlpha * mArea(Index) * Urf * mRse
    End Function
    ''' <summary>
    ''' Same as AsolRif, with the first argument of Urif fixed at 1.
    ''' </summary>
    Public Function AsolClass(ByVal Index As Integer) As Double
        Dim Urf As Double
        Select Case condSup.orient
            Case 0
                Urf = zenvozoRif.Urif(1, 0)
            Case -1
                Urf = zenvozoRif.Urif(1, 2)
            Case Else
                Urf = zenvozoRif.Urif(1, 1)
        End Select
        AsolClass = mAlpha * mArea(Index) * Urf * mRse
    End Function
    Public Property alpha() As Double
        Get
            Return mAlpha
        End Get
        Set(ByVal value As Double)
            mAlpha = value
        End Set
    End Property
    Public Property eps() As Double
        Get
            Return mEps
        End Get
        Set(ByVal value As Double)
            mEps = value
        End Set
    End Property
    Public Property indCol() As Byte
        Get
            Return mIndCol
        End Get
        Set(ByVal value As Byte)
            ' Only codes 1, 2 and 3 change alpha; to keep a custom alpha, it must be set after
            ' indCol, as clone does.
            mIndCol = value
            Select Case mIndCol
                Case 1
                    mAlpha = 0.3
                Case 2
                    mAlpha = 0.6
                Case 3
                    mAlpha = 0.9
            End Select
        End Set
    End Property
    Public Property indPte() As Byte
        Get
            Return mIndPte
        End Get
        Set(ByVal Value As Byte)
            ' Example: code 2 gives an increase of 15, so fPte is 1 + 15/100 = 1.15; any code
            ' outside 1 to 7 gives 0 and 1.
            mIndPte = Value
            Select Case mIndPte
                Case 1, 3
                    mMaggPte = 5
                Case 2
                    mMaggPte = 15
                Case 4, 5
                    mMaggPte = 10
                Case 6
                    mMaggPte = 20
                Case 7
                    mMaggPte = 30
                Case Else
                    mMaggPte = 0
            End Select
            mFpte = 1 + mMaggPte / 100
        End Set
    End Property
    Public ReadOnly Property fPte() As Double
        Get
            Return mFpte
        End Get
    End Property
    Public ReadOnly Property maggPte() As Double
        Get
            Return mMaggPte
        End Get
    End Property
    Default Public Property area(ByVal Index As Integer) As Double
        Get
            Return mArea(Index)
        End Get
        Set(ByVal value As Double)
            ' An Index outside 0 to 8 raises IndexOutOfRangeException; the total is then re-added
            ' over all nine slots.
            mArea(Index) = value
            mAreaTot = 0
            For i As Integer = 0 To 8
                mAreaTot += mArea(i)
            Next
        End Set
    End Property
    Public ReadOnly Property areaTot() As Double
        Get
            Return mAreaTot
        End Get
    End Property
    Public Sub calcTot()
        Dim mat As clsMateriale
        Dim RsiInt, RseInt As Double
        ' RsiInt and RseInt start at the Rse-side surface resistances and grow with each layer
        ' before the cut point; a ventilated layer receives them as resS and resSest.
        RsiInt = mRse
        RseInt = mRseEst
        mRes = mRse + mRsi
        mResEst = mRseEst + mRsiEst
        mSpess = 0
        acu.massaSup = 0
        mMassaSupInt = 0
        mBvent = 0
        ' Layer index 0 sits on the Rse side, matching the order in which calcF chains the
        ' matrices.
        For i As Integer = 1 To materiali.Count
            mat = materiali(i - 1)
            mRes += mat.Res
            If mat.cat = "INA" Or mat.cat = "LZR" Then
                ' Ventilation 1 is reclassified here, and the change stays on the layer: below 500
                ' it becomes closed (0) and above 1500 open (2), so only areas from 500 to 1500
                ' are interpolated.
                If mat.vent = 1 Then
                    If mat.areaVent < 500 Then
                        mat.vent = 0
                    End If
                    If mat.areaVent > 1500 Then
                        mat.vent = 2
                    End If
                End If
                Select Case mat.vent
                    Case 0
                        ' The winter resistance of a closed cavity was already added above; only
                        ' the summer value is added here.
                        mResEst += mat.resEst
                    Case 1
                        ' A True result means the interpolated value needed the retry that keeps
                        ' the outer resistance. This layer then becomes the cut point, and the
                        ' totals restart from Rsi and its value, the resistance from outside to it.
                        If calcIntDebVent(RsiInt, RseInt, mat) Then mBvent = i
                        If mBvent = i Then
                            mRes = mRsi + mat.resDebVent
                            mResEst = mRsiEst + mat.resDebVentEst
                        Else
                            If mBvent < i Then
                                mRes += (mat.resDebVent - mat.Res)
                                mResEst += mat.resDebVentEst
                            End If
                        End If
                    ' An open cavity drops everything on its Rse side. The totals restart from the
                    ' inside surface plus this layer, and RsiInt and RseInt restart at this layer
                    ' for later ventilated layers.
                    Case 2
                        mBvent = i
                        mRes = mRsi + mat.Res
                        mResEst = mRsiEst + mat.resEst
                        RsiInt = mat.Res
                        RseInt = mat.resEst
                End Select
            Else
                ' Layers that are not cavities count their winter resistance in the summer total
                ' too.
                mResEst += mat.Res
            End If
            ' The cut layer itself is not added again, because RsiInt and RseInt already restart
            ' at its value.
            If mBvent < i Then
                RsiInt += mat.Res
                If mat.cat = "INA" Or mat.cat = "LZR" Then RseInt += mat.resEst Else RseInt += mat.Res
            End If
            mSpess += mat.spess
            acu.massaSup += mat.massaSup
            ' Layers of category INT or VPT count in the total surface mass but not in
            ' massaSupInt.
            If Not (mat.cat = "INT" Or mat.cat = "VPT") Then mMassaSupInt += mat.massaSup
        Next
        ' A zero total gives U 0 instead of dividing by zero.
        If mRes = 0 Then
            mU = 0
        Else
            mU = 1 / mRes
        End If
        ' Up is U without the outer surface resistance. Example: U 0.5 and Rse 0.04 give 1/(2 -
        ' 0.04), about 0.510. With U 0, the Double division yields Infinity, so Up becomes 0.
        condSup.Up = 1 / (1 / mU - mRse)
        If mResEst = 0 Then
            mUest = 0
        Else
            mUest = 1 / mResEst
        End If
        mSpessFuoriInterc = 0
        ' Adds the thickness of layers 1 through mBvent in 1-based terms, so the cut layer is
        ' included; with no cut the sum stays 0.
        For i As Integer = 0 To mBvent - 1
            mSpessFuoriInterc += materiali(i).spess
        Next
        ' Ground-contact values are refreshed only for bSupE 2 or 3, and only after U and the
        ' thickness are final.
        If condSup.bSupE = 2 Or condSup.bSupE = 3 Then aggControterra()
        ' Any recalculation marks the wall as not saved.
        bSalvato = False
    End Sub
    ''' <summary>
    ''' Blends the layer's resistance linearly between the 500 and 1500 ventilation-area limits,
    ''' with weight w = (1500 - areaVent)/1000 on the closed value and 1 - w on the open one. The
    ''' first form also removes (1 - w) of the resistance on the outer side, resS. Example: areaVent
    ''' 1000 gives w 0.5; with resS 0.5 and table values 0.18 and 0.1 that is -0.25 + 0.09 + 0.05 =
    ''' -0.11. That is negative, so the retry keeps w of resS, with the same table values: 0.25 +
    ''' 0.09 + 0.05 = 0.39.
    ''' The summer value takes the form that the winter value took, which the return value gives.
    ''' </summary>
    Private Function calcIntDebVent(ByVal resS As Double, ByVal resSest As Double, ByRef mat As clsMateriale) As Boolean
        Dim bloc As Boolean = False
        Dim [or] As Integer
        Dim res, resA, resB As Double
        resA = mat.resInterc(10, condSup.orient, 0)
        resB = mat.resInterc(10, condSup.orient, 2)
        res = resS * ((1500 - mat.areaVent) / 1000 - 1) + resA * (1500 - mat.areaVent) / 1000 + resB * (mat.areaVent - 500) / 1000
        If res < 0 Then
            res = resS * (1500 - mat.areaVent) / 1000 + resA * (1500 - mat.areaVent) / 1000 + resB * (mat.areaVent - 500) / 1000
            bloc = True
        End If
        mat.resDebVent = res
        [or] = condSup.orient
        ' For the summer table, an orientation below 1 is mirrored: 0 becomes -1, -1 becomes 0 and
        ' -2 becomes 1; positive orientations pass unchanged.
        If [or] < 1 Then [or] = -1 - condSup.orient
        resA = mat.resInterc(27, [or], 0)
        resB = mat.resInterc(27, [or], 2)
        res = resSest * ((1500 - mat.areaVent) / 1000 - 1) + resA * (1500 - mat.areaVent) / 1000 + resB * (mat.areaVent - 500) / 1000
        ' The summer value follows the form the winter value chose, not its own sign.
        If bloc Then
            res = resSest * (1500 - mat.areaVent) / 1000 + resA * (1500 - mat.areaVent) / 1000 + resB * (mat.areaVent - 500) / 1000
        End If
        mat.resDebVentEst = res
        Return bloc
    End Function
    Public ReadOnly Property spessFuoriInterc() As Double
        Get
            Return mSpessFuoriInterc
        End Get
    End Property
    Public ReadOnly Property bVent As Byte
        Get
            Return mBvent
        End Get
    End Property
    ''' <summary>
    ''' mf and mPhi, like the Y and chi values below, are written by calcF; Yie and YieEst can also
    ''' be set directly, as clone does.
    ''' </summary>
    Private mf As Double
    Private mPhi, mYie As Double
    Public Property Yie() As Double
        Get
            Return mYie
        End Get
        Set(ByVal value As Double)
            mYie = value
        End Set
    End Property
    Public ReadOnly Property f() As Double
        Get
            Return mf
        End Get
    End Property
    Public ReadOnly Property phi() As Double
        Get
            Return mPhi
        End Get
    End Property
    Private mYee, mYii, mYieEst, mYiiEst, mYeeEst As Double
    Public ReadOnly Property Yee() As Double
        Get
            Return mYee
        End Get
    End Property
    Public ReadOnly Property Yii() As Double
        Get
            Return mYii
        End Get
    End Property
    Public Property YieEst() As Double
        Get
            Return mYieEst
        End Get
        Set(ByVal value As Double)
            mYieEst = value
        End Set
    End Property
    Public ReadOnly Property YiiEst() As Double
        Get
            Return mYiiEst
        End Get
    End Property
    Public ReadOnly Property YeeEst() As Double
        Get
            Return mYeeEst
        End Get
    End Property
    Private mChiInt, mChiEst As Double
    Private mChiIntEst, mChiEstEst As Double
    Private mfEst, mPhiEst As Double
    Public bSalvato As Boolean = True
    ''' <summary>
    ''' Both calcTot and calcF treat index 0 as the layer on the Rse side and the last index as the
    ''' one on the Rsi side.
    ''' </summary>
    Public materiali As New Collection(Of clsMateriale)
    Public Function nrPareti() As Integer
        nrPareti = materiali.Count
    End Function
    Public Sub New(ByRef cli As clsClima)
        ' condSup is always created, even for a Nothing climate; clima and ombre are set only when
        ' a climate is given.
        condSup = New clsCondSup(cli)
        If Not cli Is Nothing Then
            clima = cli
            ombre = New clsOmbre(clima)
        End If
    End Sub
    ''' <summary>
    ''' Copy on the same climate. The layers and the surface conditions are cloned. The surface
    ''' resistances go before U, whose setter reads Rse, and the values of a wall entered by value
    ''' come last, so the copy keeps the source's U and results without a calcTot.
    ''' </summary>
    Public Function clone() As clsParete
        Dim retValue As New clsParete(clima)
        With retValue
            .indTipo = indTipo
            .indDB = indDB
            .indSpess = indSpess
            .tipoInv = tipoInv
            .posIso = posIso
            .spessIso = spessIso
            .UanteOp = UanteOp
            .isolante = isolante
            .descr = descr
            .descrDett = descrDett
            .azienda = azienda
            .tipoDato = tipoDato
            .bInt = bInt
            .bChius = bChius
            .bIrr = bIrr
            .cat = cat
            .cod = cod
            For Each mat As clsMateriale In materiali
                .materiali.Add(mat.clone)
            Next
            For i As Integer = 0 To 8
                ' Each assignment goes through the area setter, so the copy's total is rebuilt as
                ' well.
                .area(i) = mArea(i)
            Next
            .condSup = condSup.clone
            .mRsi = mRsi
            .mRse = mRse
            .mRsiEst = mRsiEst
            .mRseEst = mRseEst
            .indPte = mIndPte
            .indCol = mIndCol
            .alpha = mAlpha
            .eps = mEps
            .U = mU
            .spess = mSpess
            .massaSup = massaSup
            .chiInt = mChiInt
            .chiEst = mChiEst
            .Yie = mYie
            .YieEst = mYieEst
        End With
        Return retValue
    End Function
    Public Property orient() As Integer
        Get
            Return condSup.orient
        End Get
        Set(ByVal Value As Integer)
            ' Changing orientation on ground contact clears the stored ground values. The calcTot
            ' that calcRs runs refills them through aggControterra when layers exist.
            If (condSup.bSupE = 2 Or condSup.bSupE = 3) And condSup.orient <> Value Then
                With condSup.controTerra
                    .spess = 0
                    .Umuro = 0
                    .Upav = 0
                    .UpavSosp = 0
                End With
            End If
            condSup.orient = Value
            calcRs()
        End Set
    End Property
    Public Property Rsi() As Double
        Get
            Return mRsi
        End Get
        Set(ByVal value As Double)
            ' Setting Rsi recalculates nothing; mRes keeps the old value until calcTot runs.
            mRsi = value
        End Set
    End Property
    Public Property Rse() As Double
        Get
            Return mRse
        End Get
        Set(ByVal value As Double)
            mRse = value
            ' Only Up is refreshed, from the current mU; mRes and mU still hold the old Rse until
            ' calcTot runs.
            condSup.Up = 1 / (1 / mU - mRse)
        End Set
    End Property
    Public Property massaSup() As Double
        Get
            Return acu.massaSup
        End Get
        Set(ByVal value As Double)
            acu.massaSup = value
        End Set
    End Property
    Public ReadOnly Property massaSupInt() As Double
        Get
            Return mMassaSupInt
        End Get
    End Property
    Public Property spess() As Double
        Get
            Return mSpess
        End Get
        Set(ByVal value As Double)
            mSpess = value
        End Set
    End Property
    Public Property U() As Double
        Get
            Return mU
        End Get
        Set(ByVal value As Double)
            mU = value
            condSup.Up = 1 / (1 / mU - mRse)
        End Set
    End Property
    Public ReadOnly Property Uest() As Double
        Get
            Return mUest
        End Get
    End Property
    Public Property bSupI() As Byte
        Get
            Return condSup.bSupI
        End Get
        Set(ByVal value As Byte)
            condSup.bSupI = value
        End Set
    End Property
    Public Property bSupE() As Byte
        Get
            Return condSup.bSupE
        End Get
        Set(ByVal value As Byte)
            ' The new surface type changes which Rse calcRs picks, so the resistances are
            ' recalculated right away.
            condSup.bSupE = value
            calcRs()
        End Set
    End Property
    Private Sub aggControterra()
        ' Type 2 stores U as the wall value together with the thickness when orient is above 0,
        ' and as the floor value otherwise; type 3 stores it as the suspended-floor value.
        If condSup.bSupE = 2 Then
            With condSup.controTerra
                If condSup.orient > 0 Then
                    .Umuro = mU
                    .spess = mSpess
                Else
                    .Upav = mU
                End If
            End With
        End If
        If condSup.bSupE = 3 Then
            With condSup.controTerra
                .UpavSosp = mU
            End With
        End If
    End Sub
    ''' <summary>
    ''' Orientation -2 sets all four resistances directly and skips the bSupE selection. For other
    ''' orientations, bSupE 0, 1 and 3 copy the inside values outward, 2 and 4 use 0.04 and 0.074,
    ''' and any other bSupE keeps the previous Rse.
    ''' </summary>
    Private Sub calcRs()
        Select Case condSup.orient
            Case 0
                mRsi = 0.1
                mRsiEst = 0.161
            Case -1
                mRsi = 0.17
                mRsiEst = 0.095
            Case -2
                mRsi = 0.1
                mRsiEst = 0.161
                mRse = 0.17
                mRseEst = 0.095
            Case Else
                mRsi = 0.13
                mRsiEst = 0.125
        End Select
        If condSup.orient <= -2 Then GoTo r
        Select Case condSup.bSupE
            Case 0, 1, 3
                mRse = mRsi
                mRseEst = mRsiEst
            Case 2, 4
                mRse = 0.04
                mRseEst = 0.074
        End Select
r:
        ' Without layers, calcTot is skipped, and the totals keep their old surface resistances.
        If materiali.Count > 0 Then calcTot()
    End Sub
    ''' <summary>
    ''' Each pass starts with the Rsi matrix, left-multiplies the layers from the last down to index
    ''' 0, and ends with the Rse matrix. The winter pass uses matr for every layer. The summer pass
    ''' uses matrEst for INA and LZR layers and the summer surface resistances.
    ''' </summary>
    Public Sub calcF()
        Dim cc As clsCompl
        Dim Mn, Mp As clsMatrCompl
        Mn = New clsMatrCompl
        Mp = New clsMatrCompl
        cc = New clsCompl
        Dim mat As clsMateriale
        ' With U 0, every dynamic result is zeroed and no matrix is built.
        If mU = 0 Then
            mYie = 0
            mYieEst = 0
            mYii = 0
            mYiiEst = 0
            mYee = 0
            mYeeEst = 0
            mf = 0
            mfEst = 0
            mPhi = 0
            mPhiEst = 0
            mChiEst = 0
            mChiEstEst = 0
            mChiInt = 0
            mChiIntEst = 0
        Else
            Mp.Z11.Re = 1
            Mp.Z11.Im = 0
            Mp.Z12.Re = -mRsi
            Mp.Z12.Im = 0
            Mp.Z21.Re = 0
            Mp.Z21.Im = 0
            Mp.Z22.Re = 1
            Mp.Z22.Im = 0
            For iMat As Integer = materiali.Count To 1 Step -1
                mat = materiali(iMat - 1)
                Mn = mat.matr.clone
                Mp = zenvozoUtil.ProdMat(Mn, Mp)
            Next
            Mn.Z11.Re = 1
            Mn.Z11.Im = 0
            Mn.Z12.Re = -mRse
            Mn.Z12.Im = 0
            Mn.Z21.Re = 0
            Mn.Z21.Im = 0
            Mn.Z22.Re = 1
            Mn.Z22.Im = 0
            Mp = zenvozoUtil.ProdMat(Mn, Mp)
            If Mp.Z12.modulo = 0 Then
                mYii = 0
                mYee = 0
                mChiInt = 0
                mChiEst = 0
                mYie = 0
                mf = 0
                mPhi = 0
            Else
                ' Each admittance is a modulus ratio over |Z12|, and Yie is 1/|Z12|.
                mYii = Mp.Z11.modulo / Mp.Z12.modulo()
                mYee = Mp.Z22.modulo() / Mp.Z12.modulo()
                cc.Re = Mp.Z11.Re - 1
                cc.Im = Mp.Z11.Im
                ' 8 * Atan(1) is 2π, so chi is 86.4 * |Z11 - 1| / |Z12| / 2π; chiEst uses Z22 in
                ' the same way.
                mChiInt = 86.4 * cc.modulo() / Mp.Z12.modulo / (8 * Atan(1))
                cc.Re = Mp.Z22.Re - 1
                cc.Im = Mp.Z22.Im
                mChiEst = 86.4 * cc.modulo() / Mp.Z12.modulo / (8 * Atan(1))
                mYie = 1 / Mp.Z12.modulo
                ' f is Yie divided by U; example: |Z12| 10 and U 0.5 give 1/(10 * 0.5) = 0.2.
                mf = 1 / (Mp.Z12.modulo() * mU)
                ' 3 / Atan(1) is 12/π, which turns the angle into hours with π equal to 12.
                ' Example: Im/Re = -1 gives -3; if Re is positive that becomes 9. For Re -1 and Im
                ' 1 it becomes 24 - 3 = 21.
                mPhi = 3 * Atan(Mp.Z12.Im / Mp.Z12.Re) / Atan(1)
                If Mp.Z12.Re > 0 Then
                    mPhi = 12 + mPhi
                End If
                If Mp.Z12.Re < 0 And Mp.Z12.Im > 0 Then
                    mPhi = 24 + mPhi
                End If
            End If
            Mp.Z11.Re = 1
            Mp.Z11.Im = 0
            Mp.Z12.Re = -mRsiEst
            Mp.Z12.Im = 0
            Mp.Z21.Re = 0
            Mp.Z21.Im = 0
            Mp.Z22.Re = 1
            Mp.Z22.Im = 0
            For iMat As Integer = materiali.Count To 1 Step -1
                mat = materiali(iMat - 1)
                If mat.cat = "INA" Or mat.cat = "LZR" Then
                    Mn = mat.matrEst.clone
                Else
                    Mn = mat.matr.clone
                End If
                Mp = zenvozoUtil.ProdMat(Mn, Mp)
            Next
            Mn.Z11.Re = 1
            Mn.Z11.Im = 0
            Mn.Z12.Re = -mRseEst
            Mn.Z12.Im = 0
            Mn.Z21.Re = 0
            Mn.Z21.Im = 0
            Mn.Z22.Re = 1
            Mn.Z22.Im = 0
            Mp = zenvozoUtil.ProdMat(Mn, Mp)
            If Mp.Z12.modulo = 0 Then
                mYiiEst = 0
                mYeeEst = 0
                mChiIntEst = 0
                mChiEstEst = 0
                mYieEst = 0
                mfEst = 0
                mPhiEst = 0
            Else
                mYiiEst = Mp.Z11.modulo / Mp.Z12.modulo()
                mYeeEst = Mp.Z22.modulo() / Mp.Z12.modulo()
                cc.Re = Mp.Z11.Re - 1
                cc.Im = Mp.Z11.Im
                mChiIntEst = 86.4 * cc.modulo() / Mp.Z12.modulo / (8 * Atan(1))
                cc.Re = Mp.Z22.Re - 1
                cc.Im = Mp.Z22.Im
                mChiEstEst = 86.4 * cc.modulo() / Mp.Z12.modulo / (8 * Atan(1))
                mYieEst = 1 / Mp.Z12.modulo
                ' The summer decrement divides by Uest, not U.
                mfEst = 1 / (Mp.Z12.modulo() * mUest)
                mPhiEst = 3 * Atan(Mp.Z12.Im / Mp.Z12.Re) / Atan(1)
                If Mp.Z12.Re > 0 Then
                    mPhiEst = 12 + mPhiEst
                End If
                If Mp.Z12.Re < 0 And Mp.Z12.Im > 0 Then
                    mPhiEst = 24 + mPhiEst
                End If
            End If
        End If
    End Sub
    Public ReadOnly Property phiEst() As Double
        Get
            Return mPhiEst
        End Get
    End Property
    Public ReadOnly Property Fest() As Double
        Get
            Return mfEst
        End Get
    End Property
    ''' <summary>
    ''' chiInt and chiEst are writable, and clone copies them; their summer counterparts are written
    ''' only by calcF.
    ''' </summary>
    Public Property chiInt() As Double
        Get
            Return mChiInt
        End Get
        Set(ByVal value As Double)
            mChiInt = value
        End Set
    End Property
    Public Property chiEst() As Double
        Get
            Return mChiEst
        End Get
        Set(ByVal value As Double)
            mChiEst = value
        End Set
    End Property
    Public ReadOnly Property chiIntEst() As Double
        Get
            Return mChiIntEst
        End Get
    End Property
    Public ReadOnly Property chiEstEst() As Double
        Get
            Return mChiEstEst
        End Get
    End Property
End Class
