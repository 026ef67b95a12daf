' Models one wall layer from its thickness, conductivity, density, specific heat and vapour
' resistance factor. Each setter stores its input, refreshes the values derived from it (areal
' mass, thermal resistance, mu·thickness, dynamic stiffness), and calls CalcMatr to rebuild the
' layer's complex 2×2 transfer matrix. Air layers (cat INA or LZR) instead get interior and
' exterior resistances from resInterc, which also writes an equivalent conductivity, and
' pure-resistance matrices. PCM layers load a temperature–capacity table from SQLite through
' caricaCp. SdVar reads sd against relative humidity from the ur and sd arrays.
Imports System.Data.SQLite

Public Class clsMateriale
    'Class per la gestione dei materiali
    Public cat As String = ""
    Public descr As String = ""
    Public descrMulti As String = ""
    Public bUte As Byte
    Public azienda As String
    'dichiariamo le proprietà dei materiali
    Protected mSpess As Double
    Private mMassaSup As Double
    Private mRes As Double
    Private mC As Double
    Private mSpEq As Double
    Private mLambda As Double
    Private mRho As Double
    Private mMu As Double
    Private mDiff As Double
    Private P As Double
    'dichiariamo le propietà della classe clsMateriale estesa
    Public mMatr As New clsMatrCompl
    ''' <summary>
    ''' Only CalcMatr's air-layer branch writes this matrix.
    ''' </summary>
    Private mMatrEst As New clsMatrCompl
    Private mOrient As Integer = 1
    Private mVent As Byte
    Private mEpsEst As Double = 0.9
    Private mEpsInt As Double = 0.9
    Private Const rho_a As Double = 1.139
    Private Const c_a As Double = 1008
    Private Const periodo As Long = 86400
    Private mRigDin As Double
    Private mRigDin2 As Double
    Public tipoIso As Byte
    Public ur() As Double
    Public sd() As Double
    Public areaVent As Double
    Private mResEst As Double
    Public resDebVent As Double
    Public resDebVentEst As Double
    Public convLambda As New clsConvLambda
    Public ID As Integer
    Public nX As Integer
    Public nY As Integer
    Public deltaX As Double
    Public deltaY As Double
    Public Property rigDin2 As Double
        Get
            rigDin2 = mRigDin2
        End Get
        Set(ByVal Value As Double)
            mRigDin2 = Value

            ' Like matches a pattern, so any descr containing PS gives tipoIso 2. Every assignment
            ' overwrites tipoIso.
            If (Me.descr Like "*PS*") Then
                tipoIso = 2
            Else
                tipoIso = 1
            End If
            ' For example, rigDin2 30 with spess 0.02 gives rigDin 1500. A zero thickness or
            ' rigDin2 leaves rigDin unchanged.
            If (mSpess > 0 And mRigDin2 > 0) Then mRigDin = mRigDin2 / mSpess

        End Set
    End Property

    ''' <summary>
    ''' With no ur table nothing is returned, so the result is 0. Below ur(0) the first sd is used.
    ''' Otherwise interp gets the bracket ur(i−1) ≤ urel &lt; ur(i), and urel at or above the last
    ''' ur takes the last sd. ur must be ascending, with sd at least as long.
    ''' </summary>
    Public Function SdVar(ByVal urel As Double) As Double
        Dim mSd As Double = 0
        If (ur Is Nothing) Then
        ElseIf (urel < ur(0)) Then
            Return sd(0)
        Else
            For i = 1 To ur.GetLength(0) - 1
                If (urel >= ur(i - 1) And urel < ur(i)) Then
                    mSd = interp(urel, ur(i - 1), ur(i), sd(i - 1), sd(i))
                End If
            Next

            ' A zero from interp is also replaced by the last sd, because 0 stands for no bracket
            ' found.
            If (mSd = 0) Then
                mSd = sd(ur.GetLength(0) - 1)
            End If

            Return mSd

        End If
    End Function

    Public ReadOnly Property resEst As Double
        Get
            resEst = mResEst
        End Get
    End Property

    'Tabella della tcp
    Private mTcp() As Double
    ''' <summary>
    ''' caricaCp fills indices 1 to dimVett and leaves index 0 unused.
    ''' </summary>
    Default Public Property Tcp(ByVal Index As Integer) As Double
        Get
            Tcp = mTcp(Index)
        End Get
        Set(ByVal Value As Double)
            mTcp(Index) = Value
        End Set
    End Property
    'Tabella del vettore capacità termica
    Private mCp() As Double
    Public Property Cp(ByVal Index As Integer) As Double
        Get
            Cp = mCp(Index)
        End Get
        Set(ByVal Value As Double)
            mCp(Index) = Value
        End Set
    End Property
    'Tabella del vettore CpDec
    Private mCpDec() As Double
    Public Property CpDec(ByVal Index As Integer) As Double
        Get
            CpDec = mCpDec(Index)
        End Get
        Set(ByVal Value As Double)
            mCpDec(Index) = Value
        End Set
    End Property

    Private mDimVett As Integer
    Public ReadOnly Property dimVett As Integer
        Get
            dimVett = mDimVett
        End Get
    End Property
    'Metodo che carica il vettore della Cp

    Public Sub caricaCp()
        Dim dbComm As New SQLiteCommand

        If (cat = "PCM" And ID > 0) Then
            'controllo se la tabella è vuota
            If (bUte = 1) Then
                dbComm.Connection = connUte
            Else
                dbComm.Connection = conn
            End If

            dbComm.CommandText = "SELECT T FROM Cp WHERE IDcurva = @IDcurva ORDER BY T"
            dbComm.Parameters.AddWithValue("@IDcurva", ID)
            Dim dbReader As SQLiteDataReader = dbComm.ExecuteReader()

            mDimVett = 0
            Do While dbReader.Read
                mDimVett += 1
            Loop
            dbReader.Close()
            ReDim mTcp(mDimVett)
            ReDim mCp(mDimVett)
            ReDim mCpDec(mDimVett)

            dbComm.CommandText = "SELECT * FROM Cp WHERE IDcurva = @IDcurva ORDER BY T"
            dbReader = dbComm.ExecuteReader()

            Dim i As Integer = 0
            Do While dbReader.Read
                i += 1
                mTcp(i) = dbReader.Item("T")
                ' Table values are scaled by 1000. A zero CpDec falls back to that row's scaled
                ' Cp.
                mCp(i) = CDbl(dbReader.Item("Cp")) * 1000.0
                mCpDec(i) = CDbl(dbReader.Item("CpDec")) * 1000.0
                If (mCpDec(i) = 0) Then
                    mCpDec(i) = mCp(i)
                End If
            Loop
            dbReader.Close()
        End If

    End Sub
    'funzione che esegue un clone della classe clsMateriale

    Public Function clone() As clsMateriale
        ' cat is set first because the spess, eps and vent setters branch on it, and orient
        ' follows so that they take the copied one. spess comes
        ' before lambda, rho, C and mu so those setters see the copied thickness. The setters
        ' rebuild the matrices. The PCM curves are not copied, so caricaCp must run on the
        ' clone.
        Dim retValue As New clsMateriale

        With retValue
            .cat = cat
            .orient = mOrient
            .descr = descr
            .descrMulti = descrMulti
            .spess = mSpess
            .lambda = mLambda
            .rho = mRho
            .C = mC
            .mu = mMu
            .epsEst = mEpsEst
            .epsInt = mEpsInt
            .vent = mVent
            .areaVent = Me.areaVent
            .bUte = bUte
            ' rigDin is copied before rigDin2, whose setter recomputes rigDin when spess and
            ' rigDin2 are both positive. tipoIso follows because that setter overwrites it from
            ' descr.
            .rigDin = mRigDin
            .rigDin2 = mRigDin2
            .tipoIso = tipoIso
            .ID = ID
            .convLambda = convLambda.clone
            ' ur and sd are copied element by element only when mu is −1, so the clone does not
            ' share the source arrays. massaSup is not copied; the spess and rho setters rebuild
            ' it as rho·spess.
            If (mMu = -1 AndAlso Not ur Is Nothing) Then
                ReDim .ur(ur.GetLength(0) - 1)
                ReDim .sd(ur.GetLength(0) - 1)

                For i = 0 To ur.GetLength(0) - 1
                    .ur(i) = ur(i)
                    .sd(i) = sd(i)
                Next

            End If

        End With

        Return retValue
    End Function

    Public ReadOnly Property matr As clsMatrCompl
        Get
            matr = mMatr
        End Get
    End Property
    Public ReadOnly Property matrEst As clsMatrCompl
        Get
            matrEst = mMatrEst
        End Get
    End Property
    ''' <summary>
    ''' Air layers get [[1, −R], [0, 1]] for the interior matrix and the same form with resEst for
    ''' the exterior one. Other layers exit early while lambda, spess, C or rho is 0, keeping the
    ''' previous matrix. P equals spess·√(π/(periodo·diff)); for example, spess 0.2, rho 2000, C
    ''' 1000 and lambda 1 give P ≈ 1.706.
    ''' </summary>
    Private Sub CalcMatr()

        If (cat = "INA" Or cat = "LZR") Then

            Me.mMatr.Z11.Re = 1
            Me.mMatr.Z11.Im = 0
            Me.mMatr.Z12.Re = -mRes
            Me.mMatr.Z12.Im = 0
            Me.mMatr.Z21.Re = 0
            Me.mMatr.Z21.Im = 0
            Me.mMatr.Z22.Re = 1
            Me.mMatr.Z22.Im = 0

            mMatrEst.Z11.Re = 1
            mMatrEst.Z11.Im = 0
            mMatrEst.Z12.Re = -mResEst
            mMatrEst.Z12.Im = 0
            mMatrEst.Z21.Re = 0
            mMatrEst.Z21.Im = 0
            mMatrEst.Z22.Re = 1
            mMatrEst.Z22.Im = 0

            Exit Sub
        End If
        'se la diffusività è nulla allora usciamo restituendo solo l'oggetto Me
        If (mLambda = 0) Or (mSpess = 0) Or (mC = 0) Or mRho = 0 Then Exit Sub
        'Calcolo la diffusività del materiale
        mDiff = mLambda / (mRho * mC)
        'Calcolo l'argomento "P"
        P = Math.Sqrt((Math.PI * mSpess * mSpess * mRho * mC) / (periodo * mLambda))

        'Calcolo gli elementi della matrice per materiale singolo
        mMatr.Z11.Re = Math.Cos(P) * Ch(P)
        ' Z11 is cosh(P(1+i)) split into real and imaginary parts: cosh P·cos P + i·sinh P·sin P.
        mMatr.Z11.Im = Math.Sin(P) * Sh(P)

        ' As P approaches 0, Z12.Re tends to −spess/lambda = −Res and Z12.Im to 0, which matches
        ' the air-layer form.
        mMatr.Z12.Re = -mSpess * (Ch(P) * Math.Sin(P) + Sh(P) * Math.Cos(P)) / (2 * P * mLambda)
        mMatr.Z12.Im = -mSpess * (Ch(P) * Math.Sin(P) - Sh(P) * Math.Cos(P)) / (2 * P * mLambda)

        ' For small P both parts tend to 0, so a thin layer approaches [[1, −R], [0, 1]].
        mMatr.Z21.Re = -mLambda * P * (Sh(P) * Math.Cos(P) - Ch(P) * Math.Sin(P)) / mSpess
        mMatr.Z21.Im = -mLambda * P * (Sh(P) * Math.Cos(P) + Ch(P) * Math.Sin(P)) / mSpess

        ' The layer is symmetric, so Z22 equals Z11.
        mMatr.Z22.Re = mMatr.Z11.Re
        mMatr.Z22.Im = mMatr.Z11.Im

    End Sub

    Private Function Ch(ByVal x As Double) As Double
        Ch = (Math.Exp(x) + Math.Exp(-x)) / 2
    End Function
    Private Function Sh(ByVal x As Double) As Double
        Sh = (Math.Exp(x) - Math.Exp(-x)) / 2
    End Function

    'proprietà relative al vapore
    '-------------------------------------------------------------------
    Public Property mu As Double
        Get
            mu = mMu
        End Get
        Set(ByVal Value As Double)
            mMu = Value
            mSpEq = mMu * mSpess
        End Set
    End Property
    Public ReadOnly Property diff As Double
        Get
            diff = mDiff
        End Get
    End Property

    ''' <summary>
    ''' Returns 1/(espCorr + eCorr) at T in °C. eCorr is the radiative term from both emissivities.
    ''' espCorr is the larger of 0.025/spess and the floor for flow direction fl (0: 1.95, 1: 1.25,
    ''' −1: 0.12·spess^−0.44); other fl values have no floor. For example, spess 0.05 with fl −1
    ''' gives 0.5 against a floor of about 0.448, so 0.5 stays.
    ''' </summary>
    Public Function resInterc(ByVal T As Double, ByVal fl As Integer, ByVal v As Byte) As Double
        Dim eCorr As Double
        Dim espCorr As Double
        Dim esp0 As Double

        eCorr = 4 * zenvozoUtil.sigma * (T + 273) ^ 3 / (1 / mEpsEst + 1 / mEpsInt - 1)

        espCorr = 0.025 / mSpess

        Select Case fl
            Case 0
                esp0 = 1.95
            Case 1
                esp0 = 1.25
            Case -1
                esp0 = 0.12 * Math.Exp(-0.44 * Math.Log(mSpess))
        End Select

        If (espCorr < esp0) Then espCorr = esp0
        ' v = 2 uses epsInt alone and fixed convective values. An fl outside 0, 1 and −1 keeps the
        ' earlier espCorr.
        If (v = 2) Then
            eCorr = mEpsInt * 4 * zenvozoUtil.sigma * (T + 273) ^ 3
            Select Case fl
                Case 0
                    espCorr = 5
                Case 1
                    espCorr = 2.5
                Case -1
                    espCorr = 0.7
            End Select

        End If

        Dim reInt As Double = 1 / (espCorr + eCorr)
        ' Below 15 °C the equivalent conductivity spess/reInt is written to lambda. That is why
        ' callers evaluating 27 °C and then 10 °C keep the 10 °C value. A zero spess makes espCorr
        ' infinite and reInt 0, which leaves lambda unchanged.
        If (reInt > 0 And T < 15) Then
            mLambda = mSpess / reInt
        End If

        Return reInt

    End Function

    Public Sub New()
        MyBase.New()
    End Sub


    '-------------------------------------------------------------------

    Public Overridable Property spess As Double
        Get
            spess = Me.mSpess
        End Get
        Set(ByVal Value As Double)
            mSpess = Value
            'aggiorno direttamente la massa superficiale, la resistenza termica
            'ed il mu x spess
            mMassaSup = mRho * mSpess
            mSpEq = mMu * mSpess

            If (cat = "INA" Or cat = "LZR") Then
                Dim mOr As Integer = Me.mOrient
                ' The exterior call remaps orientation: orient 0 gives −1, orient −1 gives 0, and
                ' 1 stays 1. The interior call uses orient as it is.
                If (mOr < 1) Then mOr = -1 - Me.mOrient
                mResEst = resInterc(27, mOr, mVent)
                mRes = resInterc(10, Me.mOrient, mVent)
            Else

                ' A zero lambda keeps the previous Res.
                If (mLambda > 0) Then mRes = mSpess / mLambda

                If (mSpess > 0 And mRigDin2 > 0) Then mRigDin = mRigDin2 / mSpess

            End If
            'Aggiorno la matrice
            CalcMatr()

        End Set
    End Property
    Public Property lambda As Double
        Get
            lambda = mLambda
        End Get
        Set(ByVal Value As Double)
            mLambda = Value
            ' A non-positive lambda sets Res to 0 and skips CalcMatr, so the old matrix stays.
            If (lambda > 0) Then
                mRes = mSpess / mLambda
                CalcMatr()
            Else
                mRes = 0
            End If

        End Set
    End Property
    Public Property rho As Double
        Get
            rho = mRho
        End Get
        Set(ByVal Value As Double)
            mRho = Value
            mMassaSup = mRho * mSpess
            CalcMatr()
        End Set
    End Property
    Public Property C As Double
        Get
            C = mC
        End Get
        Set(ByVal Value As Double)
            mC = Value
            CalcMatr()
        End Set
    End Property

    Public Property epsEst As Double
        Get
            epsEst = mEpsEst
        End Get
        Set(ByVal Value As Double)
            mEpsEst = Value
            ' For air layers, the emissivities, vent and orient all feed resInterc, so each change
            ' recomputes both resistances before the matrix is rebuilt.
            If (cat = "INA" Or cat = "LZR") Then
                Dim mOr As Integer = Me.mOrient
                If (mOr < 1) Then mOr = -1 - Me.mOrient
                mResEst = resInterc(27, mOr, mVent)
                mRes = resInterc(10, Me.mOrient, mVent)

            End If

            CalcMatr()
        End Set
    End Property
    Public Property epsInt As Double
        Get
            epsInt = mEpsInt
        End Get
        Set(ByVal Value As Double)
            mEpsInt = Value
            If (cat = "INA" Or cat = "LZR") Then
                Dim mOr As Integer = Me.mOrient
                If (mOr < 1) Then mOr = -1 - Me.mOrient
                mResEst = resInterc(27, mOr, mVent)
                mRes = resInterc(10, Me.mOrient, mVent)
            End If

            CalcMatr()
        End Set
    End Property
    Public Property vent As Byte
        Get
            vent = mVent
        End Get
        Set(ByVal Value As Byte)
            mVent = Value
            If (cat = "INA" Or cat = "LZR") Then
                Dim mOr As Integer = Me.mOrient
                If (mOr < 1) Then mOr = -1 - Me.mOrient
                mResEst = resInterc(27, mOr, mVent)
                mRes = resInterc(10, Me.mOrient, mVent)
            End If
            CalcMatr()
        End Set
    End Property
    Public Property orient As Integer
        Get
            orient = mOrient
        End Get
        Set(ByVal Value As Integer)
            mOrient = Value
            If (cat = "INA" Or cat = "LZR") Then
                Dim mOr As Integer = Me.mOrient
                If (mOr < 1) Then mOr = -1 - Me.mOrient
                mResEst = resInterc(27, mOr, mVent)
                mRes = resInterc(10, Me.mOrient, mVent)
            End If
            CalcMatr()
        End Set
    End Property

    Public Property massaSup As Double
        Get
            massaSup = mMassaSup
        End Get
        Set(ByVal Value As Double)
            ' A directly set value holds until the next spess or rho assignment recomputes
            ' rho·spess.
            mMassaSup = Value
        End Set
    End Property

    Public ReadOnly Property Res As Double
        Get
            Res = mRes
        End Get
    End Property


    Public ReadOnly Property spEq As Double
        Get
            spEq = mSpEq
        End Get
    End Property
    Public Property rigDin As Double
        Get
            rigDin = mRigDin
        End Get
        Set(ByVal Value As Double)
            ' The rigDin2 and spess setters overwrite this value whenever spess and rigDin2 are
            ' both positive.
            mRigDin = Value
        End Set
    End Property

End Class
