#Region "imports"
Imports System.Data.SQLite

#End Region


Public Class clsClima

    Private mIndNorma As Byte = 1
    'RTBUE_2010 VINE PDP PREC_2005
    Private mIndGG As Byte      'GG MODIFICABILI=0 o NO=1
    Private mIrrMediaRoma As Double = 180.84

    Private mIDcomune As Integer
    Private mSigla As String
    ''' <summary>
    ''' sigla della provincia utile per la selezione delle temperature
    ''' </summary>
    ''' <remarks></remarks>
    Private mSiglaRif As String
    Private mProv As String
    Private mComune As String
    Private mRegione As String

    Private mZc As String
    Private mLatGr As Integer
    Private mLatMin As Integer
    Protected mLat As Double
    Private mLongGr As Integer
    Private mLongMin As Integer
    Private mLong As Double

    'temperature (°C)
    Private mTprog As Double
    Private mTprogRif As Double
    Private mTme As Double
    Private mTmeRisc As Double

    'Curve di carico
    Private mFC As Double
    'altitudini (m slm)
    Private mAlt As Double
    Private mAltRif As Double
    Private mAltRifProg As Double
    Private mAltCom As Double
    'Coefficente per variazioni adiabatiche della temperatura esterna con la quota (°C/m)
    Private mDelta As Double
    'irradianza annua media esposizione sud [kWh/(mq*a)]
    Private mIms As Double

    'PERIODO Di RISCALDAMENTO
    'vettore di interi contenete il numero di giorni di riscaldamento di ogni mese
    Private mRisc() As Integer
    'giorni totali di riscaldamento nell'anno
    Private mDrisc As Integer
    Private mRiscGiornoIni As Integer
    Private mRiscGiornoFin As Integer
    Private mRiscMeseIni As Integer
    Private mRiscMeseFin As Integer

    'temperatura esterna (°C)
    Private mTe() As Double     'medie mensili  aggiustate in quota
    Private mTeRif() As Double  'medie mensili
    'irradianza media esterna [kWh/(mq*g)]
    Private mIrr(,) As Double   'medie mensili sup por+or+oc piano
    Private mIrrDir() As Double ' medie mensili orizz
    Private mIrrDiff() As Double ' medie mensili piano

    'temperatura del terreno
    Private mTeTerra() As Double    'medie mensili
    Private mPressTerra() As Double 'medi mensili

    'Extra FLUSSO
    Private mTsky() As Double 'medie mensili
    Private mHr() As Double 'medie mensili

    'temperature orarie per mese
    Private mTempOraCG(,) As Double
    Private mDeltaT() As Double
    Private mPh(,) As Double
    Private mPw() As Double
    Private mZonaR As String

    'gradi giorno
    Private mGG As Double
    Private mGGrif As Double
    Private mFAmin As Double
    Private mFAmax As Double
    Private mFVmin As Double
    Private mFVmax As Double

    'VENTO [m/s]
    Private mVvent() As Double  'medie mensili
    Private mVventM As Double   'medie annuali

    'pressione (Pa)
    Private mPressRif() As Double   'medie mensili (in kPa)
    Private mPress() As Double      'medie mensili  aggiustate in quota
    Private mUrel() As Double
    Private mH() As Double

    Private mDeltaSol() As Double
    Private mOmegaSol() As Double

    'indOrient=1 Sud-H
    'indOrient=2 Sud-O
    'indOrient=3 Ovest-H
    'indOrient=4 Nord-O
    'indOrient=5 Nord-H
    'indOrient=6 Nord-E
    'indOrient=7 Est-H
    'indOrient=8 Sud-E
    'indOrient=0 oriz
    '--------------------------------------------------------------------------------------------------------------
    Protected mTempOra() As Double
    ''' <summary>
    ''' vettore umidità relativa orarie
    ''' </summary>
    ''' <remarks>dimension umorar</remarks>
    Protected mUrOra() As Double
    ''' <summary>
    ''' vettore delle pressioni orarie
    ''' </summary>
    ''' <remarks>dimension pressorar</remarks>
    Protected mPressOra() As Double
    ''' <summary>
    ''' vettore della velocita' del vento
    ''' </summary>
    ''' <remarks>dimensio  vventora</remarks>
    Protected mVventOra() As Double
    ''' <summary>
    ''' vettore della radiazione diretta media oraria sul piano orizzontale [Wh/mq]
    ''' </summary>
    ''' <remarks>dimension radDirHora</remarks>
    Protected mRadDirHora() As Double
    ''' <summary>
    ''' radiazione  media oraria diffusa sul piano orizzontale [Wh/mq]
    ''' </summary>
    ''' <remarks>dimension radDiffHora</remarks>
    Protected mRadDiffHora() As Double


    Private mLatGrProv1 As Integer
    Private mLatGrProv2 As Integer
    Private mLatMinProv1 As Integer
    Private mLatMinProv2 As Integer
    Private mLatProv1 As Double
    Private mLatProv2 As Double
    Private mImsProv1 As Double
    Private mImsProv2 As Double
    Private mIrrProv1(,) As Double
    Private mIrrProv2(,) As Double
    Private mTmaxRif As Double
    Private mTmax As Double
    Private mDeltaEst As Double
    ' Array estate
    'tempOraEst = temperature orarie estive prog per oravene
    Private F() As Double
    Private mTempOraEst() As Double

    Private mRho As Double
    Private mIrrOra(,) As Double

    Public conn As SQLiteConnection

    Private mTbinH(,) As Double
    Private mTbinW(,) As Double
    Private mBinMin As Integer
    Private mBinMax As Integer

    Private mFhor(,,) As Double
    Private mFov(,,) As Double
    Private mFfin(,,) As Double
    Private mFhorD() As Double
    Private mFovD() As Double
    Private mFfinD() As Double


    ''' <summary>
    ''' calcola la temperatura esterna oraria a partire da quella mensile media utilizzando la formula proveniente dalle norme:
    ''' tOraria=Tmese+DeltaT(mese)*Ph(ora,mese)
    ''' e la temperatura esterna oraria estiva di progetto
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcTora()
        'I=ora J=mese
        For i = 1 To 24 'ora
            For j = 1 To 12 'mese

                ' Hourly winter profile: the monthly mean plus the Ph fraction of that month's
                ' swing mDeltaT. mPh is loaded by the sigla setter.
                mTempOraCG(i, j) = mTe(j) + mPh(i, j) * mDeltaT(j)

            Next
        Next

        'calcolo la temperatura esterna giornaliera in estate (progetto)

        For j = 1 To 24 'ora
            ' Summer design day. F = 0 at hour 15 gives mTmax, and F = 1 at hour 5 gives mTmax −
            ' mDeltaEst. Example: Tmax 32 with a swing of 10 gives 22 °C at hour 5 and 23.3 °C at
            ' hour 1.
            mTempOraEst(j) = mTmax - F(j) * mDeltaEst


        Next
        ' Index 0 repeats hour 24, the hour before hour 1.
        mTempOraEst(0) = mTempOraEst(24)
        ' calcFshut reads mTempOraCG, so it must come after the loop above.
        calcFshut()

    End Sub


    ''' <summary>
    ''' calcola la matrice bidimensionale della radiazione solare oraria incidente
    ''' interpolando tra le latitudini tabellate
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcIrrOra()

        'i=ora indexOrient; latP,latv=latitudini di riferimento

        Dim comm As SQLiteCommand
        Dim RS As SQLiteDataReader
        Dim irrLatV(8), irrLatP(8) As Double
        Dim latP, latV, k As Integer

        ' The bands share their limits. An exact 40, 42 or 44 takes the lower band, and every
        ' latitude above 44 uses 44–46.
        If mLat >= 0 And mLat <= 40 Then
            latP = 38
            latV = 40
        ElseIf mLat >= 40 And mLat <= 42 Then
            latP = 40
            latV = 42
        ElseIf mLat >= 42 And mLat <= 44 Then
            latP = 42
            latV = 44
        Else
            latP = 44
            latV = 46
        End If

        comm = New SQLiteCommand
        comm.Connection = conn
        ' Rows come sorted by hour and then latitude, so each hour gives the latP row followed by
        ' the latV row. The loop reads them in pairs, so both latitudes must be present for every
        ' hour.
        comm.CommandText = "SELECT * FROM IrrOra WHERE latit=" & latP & " OR latit=" & latV & " ORDER BY ora,latit"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 0 To 8
                ' Columns 2 to 10 hold orientations 0 to 8 in the order of the indOrient list.
                irrLatP(k) = RS(k + 2)
            Next

            RS.Read()
            For k = 0 To 8
                irrLatV(k) = RS(k + 2)
                ' Interpolated values below zero are clamped to 0.
                mIrrOra(RS("ora"), k) = zenvozoUtil.interp(mLat, latP, latV, irrLatP(k), irrLatV(k))
                If mIrrOra(RS("ora"), k) < 0 Then
                    mIrrOra(RS("ora"), k) = 0
                End If
            Next
        Loop

        RS.Close()

    End Sub

    ''' <summary>
    ''' seleziona ed estrae i dati orari registrati necessari al calcolo della medie mensili del comune selezionato
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub leggiDati(ByVal sig As String)

        ' This local conn hides the SQLite field of the same name.
        Dim conn As New OleDb.OleDbConnection
        conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & zenvozoIO.percorsoAppl & "\DATI\datiOrari.mdb;Jet OLEDB:Database Password=" & zenvozoIO.psswd & ";"

        Try
            conn.Open()
        Catch e As Exception
            ' If the open fails, the message is shown and the earlier hourly data and averages
            ' stay as they were.
            MessageBox.Show(e.Message)
            Exit Sub
        End Try


        ' Sorting by month, day and hour gives the index layout that calcMedie and calcGG walk
        ' through.
        Dim comm As New OleDb.OleDbCommand("SELECT * FROM datiOrari WHERE sigla=? ORDER BY mese,giorno,ora", conn)
        comm.Parameters.AddWithValue("@sigla", If(sig, ""))
        Dim RS As OleDb.OleDbDataReader
        Dim i As Integer
        RS = comm.ExecuteReader
        Do While RS.Read

            ' The index starts at 1 and the arrays hold 8760 hours, so the station must supply one
            ' non-leap year.
            i += 1

            mTempOra(i) = RS("temp")
            mRadDirHora(i) = RS("radDir")
            mRadDiffHora(i) = RS("radDif")
            mPressOra(i) = RS("press")
            mVventOra(i) = RS("vVent")
            ' Relative humidity is the vapour pressure divided by the saturation pressure at that
            ' hour's temperature.
            mUrOra(i) = mPressOra(i) / zenvozoUtil.pressSat(mTempOra(i))

        Loop

        conn.Close()
        conn.Dispose()

        calcMedie()
        calcGG()

    End Sub

    ''' <summary>
    ''' calcola le medie delle temperature, della umidita' relativa, del vento e della radiazione diretta e difffusa
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcMedie()
        Dim i As Integer

        Dim tempM, pressSat As Double

        Dim vventMedio, radDirMedio, radDiffMedio, irrTotMax As Double


        Dim j, k, l As Integer

        'inizializzo a zero la velocita media annuale del vento
        mVventM = 0

        ' i keeps running across months, so the hour index follows the month/day/hour order of
        ' leggiDati. This assumes the giorniMese values add up to 8760 hours.
        For j = 1 To 12

            'calcolo dati rif. medie mensili
            tempM = 0
            pressSat = 0
            vventMedio = 0
            radDirMedio = 0
            radDiffMedio = 0
            '--------------------------------------------------------------

            For k = 1 To zenvozoUtil.giorniMese(j)

                For l = 1 To 24

                    i = i + 1

                    tempM = tempM + mTempOra(i)
                    pressSat = pressSat + mPressOra(i)
                    vventMedio = vventMedio + mVventOra(i)
                    radDirMedio = radDirMedio + mRadDirHora(i)
                    radDiffMedio = radDiffMedio + mRadDiffHora(i)

                Next

            Next

            'scrivo i valori mensili RIFERIMENTO
            mTeRif(j) = tempM / (24 * zenvozoUtil.giorniMese(j))
            mPressRif(j) = pressSat / (24 * zenvozoUtil.giorniMese(j))
            mVvent(j) = vventMedio / (24 * zenvozoUtil.giorniMese(j))
            mUrel(j) = mPressRif(j) / zenvozoUtil.pressSat(mTeRif(j))

            ' Hourly Wh are summed over the month and divided by 1000 and by the number of days,
            ' giving kWh/(m²·day).
            mIrrDir(j) = radDirMedio / (1000 * zenvozoUtil.giorniMese(j))
            mIrrDiff(j) = radDiffMedio / (1000 * zenvozoUtil.giorniMese(j))

            ' Orientation 0, the horizontal, holds direct plus diffuse.
            mIrr(j, 0) = mIrrDir(j) + mIrrDiff(j)

            'trovo l irradiazione max
            If irrTotMax < mIrr(j, 0) Then irrTotMax = mIrr(j, 0)


            mVventM = mVventM + mVvent(j)


        Next

        mVventM = mVventM / 12

        ' The eight vertical orientations of the indOrient list. They need mIrrDir and mIrrDiff
        ' for every month, so this loop must follow the monthly loop.
        For j = 1 To 8
            Dim gamma As Double
            Select Case j
                Case 1
                    gamma = 0
                Case 2
                    gamma = Math.PI / 4
                Case 3
                    gamma = Math.PI / 2
                Case 4
                    gamma = 3 * Math.PI / 4
                Case 5
                    gamma = Math.PI
                Case 6
                    gamma = -3 * Math.PI / 4
                Case 7
                    gamma = -Math.PI / 2
                Case 8
                    gamma = -Math.PI / 4
            End Select
            ' calcolo le componenti della irradiazione
            Dim irradVet() As Double = irradiazioneGiorno(Math.PI / 2, gamma)
            For k = 1 To 12
                mIrr(k, j) = irradVet(k)
            Next
        Next

        ' The highest monthly horizontal mean, as W/m²: 7.2 kWh/(m²·day) × 1000 / 24 = 300.
        mIms = irrTotMax * 1000 / 24

        calcT()
        calcUrel()
    End Sub

    ''' <summary>
    ''' calcolo le mIrr(,) rispetto all'indOrient e mese(indMese) della superficie considerati
    ''' le mIrr(indMese,0) in condizioni previste dal PDP
    ''' interpolando in latitudine i valori delle due province di riferimento
    ''' </summary>
    ''' <param name="indMese"></param>
    ''' <param name="indOrient"></param>
    ''' <remarks></remarks>
    Private Sub calcIrr(Optional ByVal indMese As Integer = 0, Optional ByVal indOrient As Integer = 0)

        ' Each value is taken between the two provinces by latitude, using mLatProv1 and
        ' mLatProv2.
        mIms = zenvozoUtil.interp(mLat, mLatProv1, mLatProv2, mImsProv1, mImsProv2)

        'caso default
        If indMese = 0 Then

            For indMese = 1 To 12
                For indOrient = 0 To 5
                    mIrr(indMese, indOrient) = zenvozoUtil.interp(mLat, mLatProv1, mLatProv2, mIrrProv1(indMese, indOrient), mIrrProv2(indMese, indOrient))
                Next

                ' The east-side orientations reuse the west-side columns: 6 takes 4, 7 takes 3 and
                ' 8 takes 2.
                For indOrient = 6 To 8
                    mIrr(indMese, indOrient) = zenvozoUtil.interp(mLat, mLatProv1, mLatProv2, mIrrProv1(indMese, 10 - indOrient), mIrrProv2(indMese, 10 - indOrient))
                Next

                ' Column 6 of the provincial tables holds the diffuse part.
                mIrrDiff(indMese) = zenvozoUtil.interp(mLat, mLatProv1, mLatProv2, mIrrProv1(indMese, 6), mIrrProv2(indMese, 6))
            Next
            'caso di modifica di irradianza al variare della latitudine
        Else
            ' Updates a single cell; mIrrDiff is left unchanged.
            If indOrient < 6 Then
                mIrr(indMese, indOrient) = zenvozoUtil.interp(mLat, mLatProv1, mLatProv2, mIrrProv1(indMese, indOrient), mIrrProv2(indMese, indOrient))
            Else
                mIrr(indMese, indOrient) = zenvozoUtil.interp(mLat, mLatProv1, mLatProv2, mIrrProv1(indMese, 10 - indOrient), mIrrProv2(indMese, 10 - indOrient))
            End If

        End If
    End Sub

    ''' <summary>
    ''' return the oraria irradiation value in a specific hour idexed by the first parameter
    ''' considering the orientation idexed by the second parameter; if the second idex is less than 0
    ''' value 0 is returned; hours are idexed from 1 to 24 and orientation from 0 to 8
    ''' </summary>
    ''' <param name="indOra"></param>
    ''' <param name="indOrient"></param>
    ''' <value></value>
    Default Public ReadOnly Property irrOra(ByVal indOra As Integer, ByVal indOrient As Integer) As Double
        Get
            ' A negative orientation returns 0.
            If indOrient < 0 Then
                irrOra = 0
            Else
                irrOra = mIrrOra(indOra, indOrient)
            End If
        End Get

    End Property

    ''' <summary>
    ''' return the maximum temperature value for the current place
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Tmax() As Double
        Get
            Tmax = mTmax
        End Get

    End Property

    ''' <summary>
    ''' ritorna il valore del bin minimo
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property binMin() As Integer
        Get
            binMin = mBinMin

        End Get

    End Property

    ''' <summary>
    ''' ritorna il valore del bin massimo
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property binMax() As Integer
        Get
            binMax = mBinMax

        End Get
    End Property


    ''' <summary>
    ''' ritorna un valore della matrice di ore di funzionamento mensile in ogni bin (temperatura) per il periodo di riscaldamento 
    ''' </summary>
    ''' <param name="indMese"></param>
    ''' <param name="bin"></param>
    ''' <value></value>
    Public ReadOnly Property tBinH(ByVal indMese As Integer, ByVal bin As Integer) As Double
        Get
            tBinH = mTbinH(indMese, bin)

        End Get

    End Property

    ''' <summary>
    ''' ritorna un valore della matrice di ore di funzionamento mensile in ogni bin (temperatura)
    '''(copre tutti i mesi)
    ''' </summary>
    ''' <param name="indMese"></param>
    ''' <param name="bin"></param>
    Public ReadOnly Property tBinW(ByVal indMese As Integer, ByVal bin As Integer) As Double
        Get
            tBinW = mTbinW(indMese, bin)

        End Get
    End Property

    ''' <summary>
    ''' Builds monthly temperature bins from a normal distribution around each month's mean mTe,
    ''' with one column per whole degree from mBinMin to mBinMax.
    ''' </summary>
    Private Sub calcBin()

        '---Costanti ed indici---
        Dim Tcar As Double      'temp limite
        Dim k As Integer
        Dim sommat As Double
        Dim densita As Double
        Dim sigma(12) As Double        'dev std. di ogni d.d.p.
        Dim K0 As Double

        'DevStd sui gruppi di termometria # Lis006
        Tcar = -0.502 - 0.15825 * (mTe(1) - mTprog) + 0.06375 * (mTe(1) - mTprog) ^ 2 - 0.16 * mIrr(1, 0) * 3.6
        For k = 1 To 12
            ' The spread grows with horizontal irradiation as 1.8 + 0.576·mIrr(k,0); 2
            ' kWh/(m²·day) gives sigma = 2.95 °C. January gets the full Tcar, and February and
            ' December get half of it.
            sigma(k) = 1.8 + mIrr(k, 0) * 3.6 * 0.16
            If k = 1 Then sigma(k) = sigma(k) + Tcar
            If k = 2 Or k = 12 Then sigma(k) = sigma(k) + 0.5 * Tcar
        Next

        'individuazione limiti
        K0 = 0.015
        ' Assigning the Double mean to an Integer rounds it to a whole degree. The loop moves one
        ' degree at a time until the density drops below K0 and then steps back one. Example: a
        ' mean of 5 °C with sigma 3 peaks at 0.133, and the density stays above 0.015 up to 6 °C
        ' away, so mBinMin = -1.
        mBinMin = mTe(1)
        densita = KbinMese(mBinMin, 1, sigma(1))
        Do While densita > K0
            mBinMin = mBinMin - 1
            densita = KbinMese(mBinMin, 1, sigma(1))
            If densita < K0 Then mBinMin = mBinMin + 1
        Loop

        ' The same search, going up from the July mean, sets the highest bin.
        mBinMax = mTe(7)
        densita = KbinMese(mBinMax, 7, sigma(7))
        Do While densita > K0
            mBinMax = mBinMax + 1
            densita = KbinMese(mBinMax, 7, sigma(7))
            If densita < K0 Then mBinMax = mBinMax - 1
        Loop

        ' ReDim without Preserve clears both matrices on every call. Column i - mBinMin holds the
        ' bin at i °C.
        ReDim mTbinH(12, mBinMax - mBinMin)
        ReDim mTbinW(12, mBinMax - mBinMin)

        ' Calcolo delle ore di funzionamento Matrice
        For k = 1 To 12
            sommat = 0
            For i = mBinMin To mBinMax
                densita = KbinMese(i, k, sigma(k))
                ' Bins whose density is not above K0 keep zero hours and are left out of sommat.
                If densita > K0 Then
                    sommat = sommat + densita
                    ' risc(k) is set by calcGG, so the heating days must be known before this
                    ' runs.
                    mTbinH(k, i - mBinMin) = densita * 24 * risc(k)
                    mTbinW(k, i - mBinMin) = densita * 24 * zenvozoUtil.giorniMese(k)
                End If
            Next

            For i = mBinMin To mBinMax
                ' Dividing by sommat rescales each month so that its row sums to 24·days (tBinW)
                ' or 24·heating days (tBinH). For example, 31 days give 744 hours.
                mTbinH(k, i - mBinMin) = mTbinH(k, i - mBinMin) / sommat
                mTbinW(k, i - mBinMin) = mTbinW(k, i - mBinMin) / sommat
            Next i
        Next

    End Sub

    ''' <summary>
    ''' densita' di probabilita' normale del bin per il mese indicato
    ''' </summary>
    ''' <param name="bin"></param>
    ''' <param name="mese"></param>
    ''' <param name="sigma"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function KbinMese(ByVal bin As Integer, ByVal mese As Integer, ByVal sigma As Double) As Double
        ' Normal density at the integer bin. At the mean itself it equals 1/(sigma·√(2π)), which
        ' is 0.133 for sigma 3.
        KbinMese = Math.Exp(-0.5 * ((bin - mTe(mese)) ^ 2) / ((sigma) ^ 2)) / (sigma * Math.Sqrt(2 * Math.PI))
    End Function

    ''' <summary>
    ''' calcola il coefficente di ombreggiamento  differenziato per mese ed orientmento ricavando i valori dalle tabelle
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcolaOmbre()

        Dim fLatP(12, 8, 4), fLatV(12, 8, 4) As Double
        Dim comm As New SQLiteCommand
        Dim RS As SQLiteDataReader
        Dim latP, latV, j, k, m As Integer

        ' The bands start at 36 here, while calcIrrOra starts at 38.
        If mLat >= 0 And mLat <= 38 Then
            latP = 36
            latV = 38
        ElseIf mLat >= 38 And mLat <= 40 Then
            latP = 38
            latV = 40
        ElseIf mLat >= 40 And mLat <= 42 Then
            latP = 40
            latV = 42
        ElseIf mLat >= 42 And mLat <= 44 Then
            latP = 42
            latV = 44
        Else
            latP = 44
            latV = 46
        End If

        comm.Connection = conn

        comm.CommandText = "SELECT * FROM Fhor WHERE lat=" & latP & " ORDER BY mese,angolo"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 1 To 8
                ' Columns 4 to 11 are the eight orientations; Mese and angolo select the cell.
                fLatP(RS("Mese"), k, RS("angolo")) = RS(k + 3)
            Next
        Loop

        RS.Close()

        comm.CommandText = "SELECT * FROM Fhor WHERE lat=" & latV & " ORDER BY mese,angolo"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 1 To 8
                fLatV(RS("Mese"), k, RS("angolo")) = RS(k + 3)
            Next
        Loop

        RS.Close()

        For j = 1 To 12
            For k = 1 To 8
                ' Fhor has five angle steps (0–4), while Fov and Ffin have four.
                For m = 0 To 4
                    mFhor(j, k, m) = zenvozoUtil.interp(mLat, latP, latV, fLatP(j, k, m), fLatV(j, k, m))
                Next
            Next
        Next

        comm.CommandText = "SELECT * FROM Fov WHERE lat=" & latP & " ORDER BY mese,angolo"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 1 To 8
                fLatP(RS("Mese"), k, RS("angolo")) = RS(k + 3)
            Next
        Loop

        RS.Close()

        comm.CommandText = "SELECT * FROM Fov WHERE lat=" & latV & " ORDER BY mese,angolo"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 1 To 8
                fLatV(RS("Mese"), k, RS("angolo")) = RS(k + 3)
            Next
        Loop

        RS.Close()

        For j = 1 To 12
            For k = 1 To 8
                For m = 0 To 3
                    mFov(j, k, m) = zenvozoUtil.interp(mLat, latP, latV, fLatP(j, k, m), fLatV(j, k, m))
                Next
            Next

        Next


        comm.CommandText = "SELECT * FROM Ffin WHERE lat=" & latP & " ORDER BY mese,angolo"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 1 To 8
                fLatP(RS("Mese"), k, RS("angolo")) = RS(k + 3)
            Next
        Loop

        RS.Close()

        comm.CommandText = "SELECT * FROM Ffin WHERE lat=" & latV & " ORDER BY mese,angolo"
        RS = comm.ExecuteReader

        Do While RS.Read
            For k = 1 To 8
                fLatV(RS("Mese"), k, RS("angolo")) = RS(k + 3)
            Next
        Loop

        RS.Close()

        For j = 1 To 12
            For k = 1 To 8
                For m = 0 To 3
                    mFfin(j, k, m) = zenvozoUtil.interp(mLat, latP, latV, fLatP(j, k, m), fLatV(j, k, m))
                Next
            Next
        Next

        comm.CommandText = "SELECT * FROM Fdiff ORDER BY ID"
        RS = comm.ExecuteReader

        Do While RS.Read
            ' tipo 0, 1 and 2 fill the diffuse factors of Fhor, Fov and Ffin by angle.
            Select Case CByte(RS("tipo"))
                Case 0
                    mFhorD(RS("angolo")) = RS("F")
                Case 1
                    mFovD(RS("angolo")) = RS("F")
                Case 2
                    mFfinD(RS("angolo")) = RS("F")
            End Select
        Loop
        RS.Close()


    End Sub

    Public ReadOnly Property Fov(ByVal index1 As Integer, ByVal index2 As Integer, ByVal index3 As Integer) As Double
        Get
            Fov = mFov(index1, index2, index3)
        End Get
    End Property
    Public ReadOnly Property Fhor(ByVal index1 As Integer, ByVal index2 As Integer, ByVal index3 As Integer) As Double
        Get
            Fhor = mFhor(index1, index2, index3)
        End Get
    End Property
    Public ReadOnly Property Ffin(ByVal index1 As Integer, ByVal index2 As Integer, ByVal index3 As Integer) As Double
        Get
            Ffin = mFfin(index1, index2, index3)
        End Get
    End Property
    Public ReadOnly Property FovD(ByVal Index As Integer) As Double
        Get
            FovD = mFovD(Index)
        End Get
    End Property
    Public ReadOnly Property FhorD(ByVal Index As Integer) As Double
        Get
            FhorD = mFhorD(Index)
        End Get
    End Property
    Public ReadOnly Property FfinD(ByVal Index As Integer) As Double
        Get
            FfinD = mFfinD(Index)
        End Get
    End Property


    ''' <summary>
    ''' indicatore della norma utilizzata:
    ''' 0=RTBUE,PDP,VINE_95,PREC_2005
    ''' 1=DEFAULT=DATI CLIMA 2005
    ''' </summary>
    ''' <value></value>
    Public Property indNorma() As Byte
        Get
            indNorma = mIndNorma
        End Get
        Set(ByVal vNewValue As Byte)

            mIndNorma = vNewValue

            ' Norm 0 forces tabulated degree-days.
            If mIndNorma = 0 Then
                mIndGG = 0
            End If

            ' Reloads the province data, then recomputes humidity, hourly temperatures,
            ' degree-days and altitude-corrected values.
            selSigla()
            selSiglaRif()
            selComune()
            calcUrel()
            calcTora()
            calcGG()
            calcT()

            If mIndNorma = 0 Then
                mIrrMediaRoma = 184.05
            Else
                mIrrMediaRoma = 180.84
            End If
        End Set
    End Property

    ''' <summary>
    ''' indicatore del tipo di gradi giorno utilizzati:
    ''' 0=GG_non_modificabili
    ''' 1=GG_modificabili
    ''' </summary>
    ''' <value></value>
    Public Property indGG() As Byte
        Get
            indGG = mIndGG
        End Get
        Set(ByVal vNewValue As Byte)
            mIndGG = vNewValue
            ' Recomputes degree-days and the heating period, then the temperatures and bins.
            calcGG()
            calcT()
        End Set
    End Property

    Public ReadOnly Property irrMediaRoma() As Double
        Get
            irrMediaRoma = mIrrMediaRoma
        End Get
    End Property


    Public ReadOnly Property Tint() As Double
        Get
            Tint = mTint
        End Get
    End Property
    Public ReadOnly Property TintE() As Double
        Get
            TintE = mTintE
        End Get
    End Property

    Private mFshut() As Double
    Private mTint As Double
    Private mTintE As Double

    ''' <summary>
    ''' Share of the daily degree-hours that fall outside hours 9 to 20. Heating months count every
    ''' hour against mTint, including negative amounts when outdoors is above mTint. Other months
    ''' count only the hours below mTintE.
    ''' </summary>
    Private Sub calcFshut()
        Dim Qtotcons, tempo As Double

        For j = 1 To 12
            tempo = 0
            Qtotcons = 0
            For i = 1 To 24

                If mRisc(j) > 0 Then
                    Qtotcons = Qtotcons + (mTint - mTempOraCG(i, j))
                ElseIf mTintE > mTempOraCG(i, j) Then
                    Qtotcons = Qtotcons + (mTintE - mTempOraCG(i, j))
                End If

                If i < 9 Or i > 20 Then
                    If mRisc(j) > 0 Then
                        tempo = tempo + (mTint - mTempOraCG(i, j))
                    ElseIf mTintE > mTempOraCG(i, j) Then
                        tempo = tempo + (mTintE - mTempOraCG(i, j))
                    End If
                End If
                ' Written every hour, so only the value after hour 24 remains. A month with no
                ' counted hour gives 0/0, which is NaN for Double.
                mFshut(j) = tempo / Qtotcons
            Next
        Next
    End Sub
    Public ReadOnly Property fshut(ByVal Index As Integer) As Double
        Get
            fshut = mFshut(Index)
        End Get
    End Property

    ''' <summary>
    ''' calcola la latitudine e aggiorna angoli orari, ombreggiamenti e irradiazione oraria
    ''' </summary>
    Private Sub calcLat()

        ' Degrees plus minutes divided by 60, so 41°54′ gives 41.9. Each change queries the
        ' database again.
        mLat = mLatGr + mLatMin / 60

        calcOmega(mLat)

        calcolaOmbre()

        calcIrrOra()

    End Sub

    ''' <summary>
    ''' selezione localita'
    ''' </summary>
    ''' <value></value>
    Public Property IDcomune() As Integer
        Get
            IDcomune = mIDcomune
        End Get
        Set(ByVal vNewValue As Integer)
            mIDcomune = vNewValue
            selComune()
        End Set
    End Property

    Private Sub selComune()

        Dim comm As New SQLiteCommand
        Dim RS As SQLiteDataReader

        comm.Connection = conn

        comm.CommandText = "SELECT * FROM comuni WHERE sigla LIKE @sigla AND ID = " & mIDcomune
        comm.Parameters.AddWithValue("@sigla", mSigla)

        RS = comm.ExecuteReader

        ' When no row matches, every value stays unchanged.
        If RS.HasRows Then
            RS.Read()

            mComune = RS("comune").ToString
            mGGrif = RS("gg")
            mAltCom = RS("alt")
            mAlt = mAltCom

            ' Degree-days and temperatures are updated before latitude, so calcT uses the new
            ' altitude.
            calcGG()
            calcT()

            mLatGr = RS("latGr")
            mLatMin = RS("latPr")
            calcLat()
            ' The monthly irradiance follows the town's latitude, as in the sigla setter.
            If indNorma = 0 Then
                calcIrr()
            Else
                calcMedie()
            End If

            mLongGr = RS("longGr")
            mLongMin = RS("longPr")
            mLong = mLongGr + mLongMin / 60

        End If
        RS.Close()

    End Sub


    ''' <summary>
    ''' comune della localita' per la quale sono salvati i dati
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property comune() As String
        Get
            comune = mComune
        End Get
    End Property

    ''' <summary>
    ''' provincia della localita' selezionata
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property prov() As String
        Get
            prov = mProv
        End Get

    End Property

    Public ReadOnly Property regione() As String
        Get
            regione = mRegione
        End Get
    End Property

    ''' <summary>
    ''' ritorna il valore calcolato della irradianza
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Ims() As Double
        Get
            Ims = mIms
        End Get
    End Property

    ''' <summary>
    ''' sigla della provincia di riferimento
    ''' </summary>
    ''' <value></value>
    Public Property siglaRif() As String
        Get
            siglaRif = mSiglaRif

        End Get
        Set(ByVal vNewValue As String)
            mSiglaRif = vNewValue
            selSiglaRif()
        End Set
    End Property


    Private Sub selSiglaRif()


        ' This tests mSigla, not mSiglaRif, so nothing happens before a province has been chosen.
        If mSigla = "" Then
            Exit Sub
        End If

        Dim comm As New SQLiteCommand("SELECT * FROM prov WHERE sigla = @sigla", conn)
        comm.Parameters.AddWithValue("@sigla", mSiglaRif)
        Dim RS As SQLiteDataReader

        RS = comm.ExecuteReader()
        RS.Read()

        ' For norm 1 the reference province supplies altitude, lapse rate, design temperatures and
        ' hourly records. For norm 0 it supplies the second latitude point, its monthly
        ' temperatures and pressures and its irradiation for calcIrr, then calcT corrects them.
        If mIndNorma = 1 Then

            'calcola la quota dell aeroporto meteorologico
            mAltRif = RS("quota")

            'Coefficente per variazioni adiabatiche della temperatura esterna con la quota (°C/m)
            mDelta = 1 / CDbl(RS("delta"))


            'temperatura (°C)
            mTprogRif = RS("Tprog")
            mTmaxRif = RS("Tmax")
            mDeltaEst = RS("DeltaT")

            leggiDati(mSiglaRif)
            calcTora()
            RS.Close()

        Else

            mLatGrProv2 = RS("latGr")
            mLatMinProv2 = RS("latPr")
            mLatProv2 = mLatGrProv2 + mLatMinProv2 / 60

            mImsProv2 = RS("irradianza")

            Dim IDp As Integer = RS("ID")

            RS.Close()

            leggiTempPressV(IDp)

            comm.Parameters.Clear()
            comm.CommandText = "SELECT * FROM irrMese WHERE ID = " & IDp & " ORDER BY orient"

            RS = comm.ExecuteReader
            Dim i As Integer = 0
            Dim k As Integer
            Do While RS.Read

                For k = 1 To 12
                    'divido per avere le irradianze  [kWh/(mq*g)] 
                    mIrrProv2(k, i) = CDbl(RS(k + 1)) / 3.6
                Next
                i = i + 1
            Loop

            RS.Close()

            For k = 1 To 12
                mIrrProv2(k, 0) = mIrrProv2(k, 0) + mIrrProv2(k, 6)
            Next

            calcIrr()
            calcT()


        End If
        comm.Dispose()

    End Sub

    ''' <summary>
    ''' calcola l'angolo orario del tramonto per ogni mese interpolando in latitudine
    ''' </summary>
    ''' <param name="latit">latitudine</param>
    ''' <remarks></remarks>
    Private Sub calcOmega(ByVal latit As Double)

        ' These queries use zenvozoIO.conn, not the conn field. While it is closed, mOmegaSol
        ' keeps its earlier values, which are all zero before the first successful call.
        If zenvozoIO.conn.State = ConnectionState.Closed Then
            Exit Sub
        End If

        Dim comm1, comm2 As SQLiteCommand
        Dim RS1, RS2 As SQLiteDataReader
        Dim latP, latV As Integer
        ' Latitude is bracketed by whole degrees. 41.3 rounds to 41 and uses 41–42; 41.7 rounds to
        ' 42, lies below it, and also uses 41–42. The pairs are clamped to 37–38 and 46–47.
        Dim latArr As Integer = CInt(Math.Round(latit, 0))

        If latit < latArr Then
            latP = latArr - 1
            latV = latArr
        Else
            latP = latArr
            latV = latArr + 1
        End If

        If latP < 37 Then
            latP = 37
            latV = 38
        End If
        If latV > 47 Then
            latV = 47
            latP = 46
        End If

        comm1 = New SQLiteCommand("SELECT * FROM omegaS WHERE lat = " & latP, zenvozoIO.conn)
        RS1 = comm1.ExecuteReader
        RS1.Read()

        comm2 = New SQLiteCommand("SELECT * FROM omegaS WHERE lat = " & latV, zenvozoIO.conn)
        RS2 = comm2.ExecuteReader
        RS2.Read()

        Dim omegaP, omegaV As Double
        For k As Integer = 1 To 12
            omegaP = RS1(k)
            omegaV = RS2(k)
            ' Table columns 1 to 12 are months in degrees; the result is stored in radians.
            mOmegaSol(k) = zenvozoUtil.interp(latit, latP, latV, omegaP, omegaV) * Math.PI / 180
        Next

        RS1.Close()
        RS2.Close()

    End Sub

    ''' <summary>
    ''' calcola l'irradiazione media giornaliera mensile su una superficie inclinata
    ''' </summary>
    ''' <param name="beta">inclinazione della superficie (rad)</param>
    ''' <param name="gamma">orientamento della superficie (rad)</param>
    ''' <returns>vettore delle irradiazioni mensili (indici da 1 a 12)</returns>
    ''' <remarks></remarks>
    Public Function irradiazioneGiorno(ByVal beta As Double, ByVal gamma As Double) As Double()
        Dim num, den As Double
        Dim omega, omegaSorge, omegaTram, omegaFin, omegaFin2, omegaIni, omegaIni2 As Double
        Dim latRad As Double = mLat * Math.PI / 180
        Dim rapp As Double
        ' Index 0 is never written; months 1 to 12 hold the result. mIrrDir and mIrrDiff must
        ' already be filled.
        Dim irrVet(12) As Double

        ' mOmegaSol stays all zero until calcOmega has read its tables, and until then every month
        ' returns 0.
        If mOmegaSol(1) = 0 Then
            irradiazioneGiorno = irrVet
        Else
            Dim rb, coefA As Double
            ' The incidence cosine is written as A + B·cos ω + C·sin ω. termA, termB and termC
            ' hold the latitude and surface parts, and each month's declination is applied in the
            ' loop. gamma = 0 faces south and positive gamma turns west.
            Dim termA As Double = Math.Sin(latRad) * Math.Cos(beta) - Math.Cos(latRad) * Math.Sin(beta) * Math.Cos(gamma)
            Dim sinProd, coefB As Double
            Dim termB As Double = Math.Cos(latRad) * Math.Cos(beta) + Math.Sin(latRad) * Math.Sin(beta) * Math.Cos(gamma)
            Dim cosProd, coefC As Double
            Dim termC As Double = Math.Sin(beta) * Math.Sin(gamma)
            Dim discr As Double

            For mese As Integer = 1 To 12
                sinProd = Math.Sin(mDeltaSol(mese)) * Math.Sin(latRad)
                cosProd = Math.Cos(mDeltaSol(mese)) * Math.Cos(latRad)
                ' den is twice the daily integral of the zenith cosine on the horizontal, taken
                ' from noon to sunset ωs.
                den = 2 * (sinProd * mOmegaSol(mese) + cosProd * Math.Sin(mOmegaSol(mese)))

                coefA = Math.Sin(mDeltaSol(mese)) * termA
                coefB = Math.Cos(mDeltaSol(mese)) * termB
                coefC = Math.Cos(mDeltaSol(mese)) * termC

                discr = coefB * coefB + coefC * coefC - coefA * coefA

                ' With a negative discriminant the incidence cosine never crosses zero. Its value
                ' at solar noon, A + B, then decides whether the surface is lit all day or never.
                If discr < 0 Then
                    If coefA + coefB <= 0 Then
                        omegaIni = 0
                        omegaFin = 0
                    Else
                        omegaIni = -mOmegaSol(mese)
                        omegaFin = mOmegaSol(mese)
                    End If
                ElseIf coefA = coefB Then
                    omegaIni = -mOmegaSol(mese)
                    omegaFin = mOmegaSol(mese)
                Else
                    ' The roots of A + B·cos ω + C·sin ω = 0 come from the half-angle substitution
                    ' t = tan(ω/2). This turns the equation into (A − B)·t² + 2C·t + (A + B) = 0,
                    ' and each root is turned back into an angle with ω = 2·atan(t).
                    omega = 2 * Math.Atan((-coefC - Math.Sqrt(discr)) / (coefA - coefB))
                    ' At a root where the derivative C·cos ω − B·sin ω is positive, the sun rises
                    ' on the surface. Otherwise the surface passes into shade there.
                    If coefC * Math.Cos(omega) > coefB * Math.Sin(omega) Then
                        omegaSorge = omega
                    Else
                        omegaTram = omega
                    End If

                    omega = 2 * Math.Atan((-coefC + Math.Sqrt(discr)) / (coefA - coefB))
                    If coefC * Math.Cos(omega) > coefB * Math.Sin(omega) Then
                        omegaSorge = omega
                    Else
                        omegaTram = omega
                    End If

                    ' Zero on both ends means there is no second interval, and the second integral
                    ' below is then skipped.
                    omegaIni2 = 0
                    omegaFin2 = 0

                    ' The lit interval of the surface is clipped to the horizontal day [-ωs, ωs].
                    ' When the surface sunrise comes after its sunset, the lit time splits into an
                    ' early and a late part, held in omegaIni/omegaFin and omegaIni2/omegaFin2.
                    If omegaSorge <= -mOmegaSol(mese) Then
                        If omegaTram > mOmegaSol(mese) Then
                            omegaIni = -mOmegaSol(mese)
                            omegaFin = mOmegaSol(mese)
                        Else
                            omegaIni = -mOmegaSol(mese)
                            omegaFin = omegaTram
                        End If
                    ElseIf omegaTram > mOmegaSol(mese) Then
                        omegaIni = omegaSorge
                        omegaFin = mOmegaSol(mese)
                    ElseIf omegaSorge < omegaTram Then
                        omegaIni = omegaSorge
                        omegaFin = omegaTram
                    ElseIf omegaSorge < mOmegaSol(mese) Then
                        If omegaTram > -mOmegaSol(mese) Then
                            omegaIni = -mOmegaSol(mese)
                            omegaFin = omegaTram
                            omegaIni2 = omegaSorge
                            omegaFin2 = mOmegaSol(mese)
                        Else
                            omegaIni = omegaSorge
                            omegaFin = mOmegaSol(mese)
                        End If
                    ElseIf omegaTram > -mOmegaSol(mese) Then
                        omegaIni = -mOmegaSol(mese)
                        omegaFin = omegaTram
                    Else
                        omegaIni = 0
                        omegaFin = 0
                    End If
                End If

                ' This is the integral of the incidence cosine over the lit interval. Dividing it
                ' by den, the same integral for the horizontal plane, gives the beam ratio rb.
                num = coefA * (omegaFin - omegaIni) + coefB * (Math.Sin(omegaFin) - Math.Sin(omegaIni)) - coefC * (Math.Cos(omegaFin) - Math.Cos(omegaIni))
                If Not (omegaIni2 = 0 And omegaFin2 = 0) Then
                    num = num + coefA * (omegaFin2 - omegaIni2) + coefB * (Math.Sin(omegaFin2) - Math.Sin(omegaIni2)) - coefC * (Math.Cos(omegaFin2) - Math.Cos(omegaIni2))
                End If

                rb = num / den

                ' Isotropic-sky transposition: the beam share is multiplied by rb, the diffuse
                ' share by (1 + cos β)/2, and ground reflection is mRho·(1 − cos β)/2. For a
                ' vertical surface the last two factors are 0.5 and 0.1 with mRho = 0.2.
                rapp = (1 - mIrrDiff(mese) / (mIrrDiff(mese) + mIrrDir(mese))) * rb + (1 + Math.Cos(beta)) * mIrrDiff(mese) / (2 * (mIrrDiff(mese) + mIrrDir(mese))) + mRho * (1 - Math.Cos(beta)) / 2
                irrVet(mese) = rapp * (mIrrDiff(mese) + mIrrDir(mese))
            Next

            irradiazioneGiorno = irrVet
        End If

    End Function

    ''' <summary>
    ''' calcola l'irradianza oraria su una superficie inclinata a partire dalla radiazione diretta e diffusa orizzontale
    ''' </summary>
    ''' <param name="radDir">radiazione diretta sul piano orizzontale</param>
    ''' <param name="radDiff">radiazione diffusa sul piano orizzontale</param>
    ''' <param name="beta">inclinazione della superficie (rad)</param>
    ''' <param name="gamma">orientamento della superficie (rad)</param>
    ''' <param name="giorno">giorno dell'anno</param>
    ''' <param name="ora">ora del giorno</param>
    ''' <returns>irradianza sulla superficie</returns>
    ''' <remarks></remarks>
    Protected Function irradianza(ByVal radDir As Double, ByVal radDiff As Double, ByVal beta As Double, ByVal gamma As Double, ByVal giorno As Integer, ByVal ora As Integer) As Double

        'coefficienti della declinazione solare
        Dim dec0, dec1, dec2, dec3, dec4, dec5, dec6 As Double
        'coefficienti dell'equazione del tempo
        Dim eq0 As Double = 0.000075
        Dim eq1 As Double = 0.001868
        Dim eq2 As Double = 0.032077
        Dim eq3 As Double = 0.014615
        Dim eq4 As Double = 0.04089

        dec0 = 0.006918
        dec1 = -0.399912
        dec2 = 0.070257
        dec3 = -0.006758
        dec4 = 0.000907
        dec5 = -0.002697
        dec6 = 0.00148

        Dim altSol, cosInc, decl, eqTempo, fattRifl, fattDiff, azSol, angGiorno, angOrario As Double
        Dim latRad As Double = mLat * Math.PI / 180

        ' Sky and ground view factors of the tilted surface.
        fattDiff = (1 + Math.Cos(beta)) / 2
        fattRifl = (1 - Math.Cos(beta)) / 2

        ' Day angle in radians; it is 0 on day 1.
        angGiorno = 2 * Math.PI * (giorno - 1) / 365

        ' Equation of time as a Fourier series in the day angle, turned from radians into hours
        ' with 24/(2π).
        eqTempo = (eq0 + eq1 * Math.Cos(angGiorno) - eq2 * Math.Sin(angGiorno) - eq3 * Math.Cos(2 * angGiorno) - eq4 * Math.Sin(2 * angGiorno)) * 24 / (2 * Math.PI)

        decl = dec0 + dec1 * Math.Cos(angGiorno) + dec2 * Math.Sin(angGiorno) + dec3 * Math.Cos(2 * angGiorno) + dec4 * Math.Sin(2 * angGiorno) + dec5 * Math.Cos(3 * angGiorno) + dec6 * Math.Sin(3 * angGiorno)

        Dim rapp As Double
        ' Converts to solar time by adding the equation of time and one hour per 15° of longitude
        ' east of 15°E. A longitude of 12.5° moves solar time back by 0.17 h.
        Dim oraSol As Double = ora + eqTempo + (mLong - 15) / 15

        ' The hour angle changes by 15° per hour from solar noon and is negative in the morning.
        angOrario = 15 * (oraSol - 12) * Math.PI / 180

        altSol = Math.Asin(Math.Cos(latRad) * Math.Cos(decl) * Math.Cos(angOrario) + Math.Sin(latRad) * Math.Sin(decl))

        ' With the sun below the horizon the hour gets nothing, diffuse and reflected parts
        ' included.
        If altSol > 0 Then
            ' Asin only returns -90° to 90°. The sign is then made to follow the hour angle, so
            ' afternoon azimuths are positive, on the same side as positive gamma. With the sun
            ' north of the east-west line, cos(azimuth) < 0, it lies beyond ±90°.
            azSol = Math.Asin(Math.Cos(decl) * Math.Sin(angOrario) / Math.Cos(altSol))
            If angOrario * azSol < 0 Then
                azSol = -azSol
            End If
            If Math.Sin(altSol) * Math.Sin(latRad) < Math.Sin(decl) Then
                azSol = Math.Sign(azSol) * Math.PI - azSol
            End If

            cosInc = Math.Sin(altSol) * Math.Cos(beta) + Math.Cos(altSol) * Math.Cos(azSol - gamma) * Math.Sin(beta)

            ' Ratio of beam on the surface to beam on the horizontal, clamped to 0..1.
            rapp = cosInc / Math.Sin(altSol)
            If rapp < 0 Then
                rapp = 0
            End If
            If rapp > 1 Then
                rapp = 1
            End If

            irradianza = radDir * rapp + radDiff * fattDiff + (radDiff + radDir) * mRho * fattRifl
        Else
            irradianza = 0
        End If

    End Function

    ''' <summary>
    ''' sigla della provincia selezionata
    ''' </summary>
    ''' <value></value>
    Public Property sigla() As String
        Get
            sigla = mSigla
        End Get
        Set(ByVal vNewValue As String)
            mSigla = vNewValue
            ' The reference province follows the selected one; set siglaRif afterwards to change
            ' it.
            mSiglaRif = mSigla
            selSigla()

            ' Until a town is selected, latitude and altitude are those of the province.
            mLatGr = mLatGrProv1
            mLatMin = mLatMinProv1
            calcLat()

            mAltCom = mAltRif
            mAlt = mAltRif
            calcGG()

            ' The province name is used as the town name until selComune runs.
            mComune = mProv

            Dim comm As SQLiteCommand
            Dim RS As SQLiteDataReader

            For k As Integer = 1 To 12
                mPress(k) = mPressRif(k)
                calcUrel(k)
            Next

            If indNorma = 0 Then
                calcIrr()
            Else
                ' The hourly year was read before latitude and altitude were set.
                calcMedie()
            End If

            comm = New SQLiteCommand("SELECT * FROM ph ORDER BY ora", conn)
            RS = comm.ExecuteReader

            For i As Integer = 1 To 24
                RS.Read()
                ' Zone B shifts the profile by one month: month j reads column j + 1, and December
                ' reads column 1.
                If mZonaR = "B" Then
                    For j As Integer = 1 To 11
                        mPh(i, j) = RS(j + 1)
                    Next
                    mPh(i, 12) = RS(1)
                Else
                    For j As Integer = 1 To 12
                        mPh(i, j) = RS(j)
                    Next
                End If
            Next

            RS.Close()

            ' calcTora runs last because it needs mPh; in norm 0 calcT runs it, with the pressures
            ' set above (in norm 1 calcMedie ran calcT).
            If indNorma = 0 Then
                calcT()
            Else
                calcTora()
            End If
        End Set
    End Property

    ''' <summary>
    ''' legge per la provincia selezionata i valori di altitudine, latitudine, longitudine, delta,
    ''' gradi giorno, irradianza, temperature e pressioni medie mensili
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub selSigla()

        If mSigla = "" Then
            Exit Sub
        End If

        Dim comm As New SQLiteCommand

        comm.Connection = conn

        'setta provincia e regione
        comm.CommandText = "SELECT * FROM prov WHERE sigla = @sigla"
        comm.Parameters.AddWithValue("@sigla", mSigla)
        Dim RS As SQLiteDataReader
        RS = comm.ExecuteReader()
        RS.Read()

        mProv = RS("prov").ToString
        mRegione = RS("reg").ToString

        Dim IDp As Integer
        IDp = RS("ID")

        '--------------------------------------------------------------------------------------------------
        'calcola la quota dell aeroporto meteorologico
        mAltRifProg = RS("alt")
        'calcola la quota dell aeroporto meteorologico
        mAltRif = RS("quota")

        'Coefficente per variazioni adiabatiche della temperatura esterna con la quota (°C/m)
        mDelta = 1 / CDbl(RS("delta"))

        mGGrif = RS("GG")



        'calcola latitudine strumentale debolmente diversa da latitudine geografica
        mLatGrProv1 = RS("latGr")
        mLatMinProv1 = RS("latPr")
        mLatProv1 = mLatGrProv1 + mLatMinProv1 / 60
        ' The second latitude equals the first until selSiglaRif reads another province.
        mLatProv2 = mLatProv1


        mLongGr = RS("longGr")
        mLongMin = RS("longPr")
        mLong = mLongGr + mLongMin / 60
        'temperatura (°C)
        mTprogRif = RS("Tprog")
        mTprog = mTprogRif
        'Irradianza annuale media su sup a Sud in condizioni PDP
        If mIndNorma = 0 Then
            mImsProv1 = RS("irradianza")
            mIms = RS("irradianza")
            mVventM = RS("vento")
        End If
        mZonaR = RS("ZR").ToString
        mTmaxRif = RS("Tmax")
        mDeltaEst = RS("DeltaT")

        RS.Close()

        If mIndNorma = 1 Then
            'mVventM letta su leggiDati
            leggiDati(mSiglaRif)
        End If

        If mIndNorma = 0 Then

            leggiTempPressV(IDp)

            comm.Parameters.Clear()
            comm.CommandText = "SELECT * FROM deltaT WHERE ID = " & IDp

            RS = comm.ExecuteReader

            RS.Read()

            Dim i As Integer
            Dim k As Integer

            For k = 1 To 12
                mDeltaT(k) = RS(k + 1)
            Next

            RS.Close()

            comm.CommandText = "SELECT * FROM IrrMese WHERE ID = " & IDp & " ORDER BY orient"

            RS = comm.ExecuteReader
            i = 0
            Do While RS.Read

                For k = 1 To 12
                    'divido per avere le irradianze  [kWh/(mq*g)] 
                    mIrrProv1(k, i) = CDbl(RS(k + 1)) / 3.6
                Next
                i = i + 1
            Loop

            For k = 1 To 12
                ' Column 0 becomes the horizontal total by adding the diffuse column 6, so this
                ' must run after all rows have been read.
                mIrrProv1(k, 0) = mIrrProv1(k, 0) + mIrrProv1(k, 6)
            Next

            RS.Close()

        End If
        calcExtraFlusso()

    End Sub

    ''' <summary>
    ''' legge temperature e pressioni medie mensili della provincia
    ''' </summary>
    ''' <param name="IDp">CODICEP</param>
    ''' <remarks></remarks>
    Private Sub leggiTempPressV(ByVal IDp As Integer)

        'temperatura esterna media mensile
        Dim comm As New SQLiteCommand("SELECT * FROM temper WHERE ID = " & IDp, conn)

        Dim RS As SQLiteDataReader

        RS = comm.ExecuteReader
        RS.Read()

        Dim k As Integer

        For k = 1 To 12
            mTeRif(k) = RS(k)
            mTe(k) = mTeRif(k)
        Next

        RS.Close()


        comm.CommandText = "SELECT * FROM pressioni WHERE ID = " & IDp
        RS = comm.ExecuteReader
        RS.Read()

        For k = 1 To 12
            mPressRif(k) = RS(k)
        Next

        RS.Close()
    End Sub

    Public ReadOnly Property vVent(ByVal Index As Integer) As Double
        Get
            vVent = mVvent(Index)
        End Get
    End Property

    Public ReadOnly Property vVentM() As Double
        Get
            vVentM = mVventM
        End Get
    End Property

    ''' <summary>
    ''' calcola l'umidita' relativa e la pressione di vapore mensili
    ''' per Index=0 tutti i mesi, altrimenti solo il mese indicato
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcUrel(Optional ByVal Index As Integer = 0)

        Dim pressSatRif As Double
        Dim pressSat As Double

        If Index = 0 Then
            For k = 1 To 12

                'calcolo la pressione di saturazione alla termperatura di riferimento
                pressSatRif = zenvozoUtil.pressSat(mTeRif(k))
                'calcolo e sistemo umidita' relativa default
                mUrel(k) = mPressRif(k) / pressSatRif

                'calcolo umidita' assoluta
                pressSat = zenvozoUtil.pressSat(mTe(k))
                ' Relative humidity is taken at the reference temperature, then applied to the
                ' saturation pressure at the altitude-corrected temperature to give the vapour
                ' pressure.
                mPress(k) = mUrel(k) * pressSat

            Next
        Else

            pressSatRif = zenvozoUtil.pressSat(mTeRif(Index))
            mUrel(Index) = mPressRif(Index) / pressSatRif

            'calcolo umidita' assoluta
            pressSat = zenvozoUtil.pressSat(mTe(Index))
            mPress(Index) = mUrel(Index) * pressSat
        End If


        calcEntalpia()

    End Sub

    Private Sub calcEntalpia()

        Dim umidAss As Double

        For k = 1 To 12
            'calcolo entalpia

            umidAss = zenvozoUtil.umidAss(mPress(k))

            ' Moist-air enthalpy: 1.004·t for the dry air plus the humidity times (2500 + 1.9·t).
            mH(k) = 1.004 * mTe(k) + umidAss * (2500 + 1.9 * mTe(k)) / 1000

        Next
    End Sub


    ''' <summary>
    ''' altitudine della localita' di riferimento (valore da selezionare)
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property altRif() As Double
        Get
            altRif = mAltRif
        End Get
    End Property
    ''' <summary>
    ''' altitudine della localita' (valore di default)
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property altCom() As Double
        Get
            altCom = mAltCom
        End Get
    End Property

    ''' <summary>
    ''' altitudine della localita' (valore selezionato)
    ''' </summary>
    ''' <value></value>
    Public Property alt() As Double
        Get
            alt = mAlt
        End Get
        Set(ByVal vNewValue As Double)
            ' Degree-days use mAlt − mAltCom, while temperatures use mAlt against the reference
            ' altitudes.
            mAlt = vNewValue
            calcGG()
            calcT()
        End Set
    End Property

    ''' <summary>
    ''' T IN FUNZIONE della quota
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcT()
        ' Lapse-rate correction. With mDelta = 0.0056, being 300 m above the reference lowers the
        ' temperature by 1.7 °C.
        mTprog = mTprogRif - (mAlt - mAltRifProg) * mDelta
        mTmax = mTmaxRif - (mAlt - mAltRifProg) * mDelta
        For k = 1 To 12
            mTe(k) = mTeRif(k) - (mAlt - mAltRif) * mDelta
        Next

        ' Order matters here. calcTme must come before calcTerra, which uses mTme, and calcUrel
        ' before calcExtraFlusso, which uses mPress. calcBin relies on risc already set by calcGG.
        calcTme()

        calcTerra()
        calcUrel()
        calcBin()
        calcTora()
        calcExtraFlusso()
        calcEntalpia()
    End Sub

    ''' <summary>
    ''' calcola la temperatura e la pressione di saturazione medie mensili del terreno
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcTerra()

        'calcoliamo la temperatura media dei mesi terreno
        mTeTerra(1) = (mTe(12) + mTme) / 2
        For k = 2 To 12
            mTeTerra(k) = (mTe(k - 1) + mTme) / 2
        Next

        'inizio a calcolare le pressioni a terra

        For k = 1 To 12
            mPressTerra(k) = zenvozoUtil.pressSat(mTeTerra(k))
        Next

    End Sub

    Private Sub calcExtraFlusso()
        For k = 1 To 12

            mTsky(k) = 18 - 51.6 * Math.Exp(-mPress(k) / 1000)
            ' Temperatures in °C are shifted by 273 to absolute values before taking fourth
            ' powers. This must be recomputed after mPress or mTe change.
            mHr(k) = zenvozoUtil.sigma * ((mTe(k) + 273) ^ 4 - (mTsky(k) + 273) ^ 4)

        Next
    End Sub

    Public ReadOnly Property Tsky(ByVal Index As Integer) As Double
        Get
            Tsky = mTsky(Index)

        End Get
    End Property

    Public ReadOnly Property hr(ByVal Index As Integer) As Double
        Get
            hr = mHr(Index)

        End Get
    End Property

    Public ReadOnly Property tempOraEst(ByVal IndOra As Integer) As Double
        Get
            tempOraEst = mTempOraEst(IndOra)
        End Get

    End Property

    Public ReadOnly Property tempOraCG(ByVal IndOra As Integer, ByVal IndMese As Integer) As Double
        Get
            tempOraCG = mTempOraCG(IndOra, IndMese)
        End Get

    End Property
    Public ReadOnly Property H(ByVal Index As Integer) As Double
        Get
            H = mH(Index)
        End Get
    End Property

    Public ReadOnly Property press(ByVal Index As Integer) As Double
        Get
            press = mPress(Index)
        End Get
    End Property
    Public ReadOnly Property pressRif(ByVal Index As Integer) As Double
        Get
            pressRif = mPressRif(Index)
        End Get
    End Property
    Public ReadOnly Property Urel(ByVal Index As Integer) As Double
        Get
            Urel = mUrel(Index)
        End Get
    End Property



    ''' <summary>
    ''' giorno di inizio del periodo di riscaldamento
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property RiscGiornoIni() As Integer
        Get
            RiscGiornoIni = mRiscGiornoIni
        End Get
    End Property
    ''' <summary>
    ''' giorno di fine del periodo di riscaldamento
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property RiscGiornoFin() As Integer
        Get
            RiscGiornoFin = mRiscGiornoFin
        End Get
    End Property
    ''' <summary>
    ''' mese di inizio del periodo di riscaldamento
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property RiscMeseIni() As Integer
        Get
            RiscMeseIni = mRiscMeseIni
        End Get
    End Property

    Public ReadOnly Property RiscMeseFin() As Integer
        Get
            RiscMeseFin = mRiscMeseFin
        End Get
    End Property

    ''' <summary>
    ''' grado di latitudine della località selezionata 
    ''' </summary>
    ''' <value></value>
    Public Property latGr() As Integer
        Get
            latGr = mLatGr
        End Get
        Set(ByVal vNewValue As Integer)
            mLatGr = vNewValue
            calcLat()
        End Set
    End Property

    ''' <summary>
    ''' primi di latitudine della località selezionata 
    ''' </summary>
    ''' <value></value>
    Public Property latMin() As Integer
        Get
            latMin = mLatMin
        End Get
        Set(ByVal vNewValue As Integer)
            mLatMin = vNewValue
            calcLat()
        End Set
    End Property


    Public ReadOnly Property lat() As Double
        Get
            lat = mLat
        End Get
    End Property


    Public Property longGr() As Integer
        Get
            longGr = mLongGr
        End Get
        Set(ByVal vNewValue As Integer)
            mLongGr = vNewValue
            ' Only mLong changes; irradiation and shading are not recomputed.
            mLong = mLongGr + mLongMin / 60

        End Set
    End Property

    Public Property longMin() As Integer
        Get
            longMin = mLongMin
        End Get
        Set(ByVal vNewValue As Integer)
            mLongMin = vNewValue
            mLong = mLongGr + mLongMin / 60
        End Set
    End Property


    Public ReadOnly Property longitudine() As Double
        Get
            longitudine = mLong
        End Get
    End Property

    Public ReadOnly Property irr(ByVal indMese As Integer, ByVal indOr As Integer) As Double
        Get
            irr = mIrr(indMese, indOr)
        End Get
    End Property
    Public ReadOnly Property irrDiff(ByVal indMese As Integer) As Double
        Get
            irrDiff = mIrrDiff(indMese)
        End Get
    End Property

    Public ReadOnly Property Te(ByVal Index As Integer) As Double
        Get
            Te = mTe(Index)
        End Get
    End Property

    Public ReadOnly Property TeRif(ByVal Index As Integer) As Double
        Get
            TeRif = mTeRif(Index)
        End Get
    End Property

    Public ReadOnly Property TeTerra(ByVal Index As Integer) As Double
        Get
            TeTerra = mTeTerra(Index)
        End Get
    End Property


    Public ReadOnly Property PressTerra(ByVal Index As Integer) As Double
        Get
            PressTerra = mPressTerra(Index)
        End Get
    End Property

    Private Sub calcTme()
        mTme = 0
        For k = 1 To 12
            mTme = mTme + mTe(k)
        Next
        mTme = mTme / 12
        mTmeRisc = 0

        For k = 1 To 12
            ' The heating-season mean is weighted by each month's heating days. It is 0 when there
            ' are no heating days.
            mTmeRisc = mTmeRisc + mRisc(k) * mTe(k)
        Next

        If mDrisc > 0 Then
            mTmeRisc = mTmeRisc / mDrisc
        Else
            mTmeRisc = 0
        End If

        calcFC()

    End Sub

    ''' <summary>
    ''' indica se il riscaldamento e' attivo nel giorno indicato
    ''' </summary>
    ''' <param name="Index">il giorno dell'anno</param>
    ''' <returns>
    ''' indica se il riscaldamento è stato attivato quel giorno o no 
    ''' </returns>
    ''' <remarks></remarks>
    Public Function bRisc(ByVal Index As Integer) As Byte

        Dim giorniCumulati, giornoMese, mese As Integer

        Do While giorniCumulati < Index
            mese = mese + 1
            giorniCumulati = giorniCumulati + zenvozoUtil.giorniMese(mese)
        Loop

        If mRisc(mese) = 0 Then
            bRisc = 0
        Else

            If mRisc(mese) = zenvozoUtil.giorniMese(mese) Then
                bRisc = 1
            Else

                giornoMese = Index - (giorniCumulati - zenvozoUtil.giorniMese(mese))

                ' In months before June the heated days are the first mRisc days of the month;
                ' from June on they are the last ones.
                If mese < 6 Then
                    'caso anno iniziale riscaldamento
                    If giornoMese <= mRisc(mese) Then
                        bRisc = 1
                    Else
                        bRisc = 0
                    End If
                Else
                    'caso anno finale riscaldamento
                    If giornoMese <= zenvozoUtil.giorniMese(mese) - mRisc(mese) Then
                        bRisc = 0
                    Else
                        bRisc = 1
                    End If

                End If
            End If
        End If

    End Function

    Public ReadOnly Property Tme() As Double
        Get
            Tme = mTme

        End Get
    End Property
    ''' <summary>
    ''' Zona Climatica della localita selezionata 
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property zc() As String
        Get
            zc = mZc
        End Get
    End Property

    ''' <summary>
    ''' giorni di riscaldamento del mese
    ''' </summary>
    ''' <param name="Index">il mese dell'anno</param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property risc(ByVal Index As Integer) As Integer
        Get
            risc = mRisc(Index)
        End Get
    End Property
    ''' <summary>
    ''' gradi giorno di riscaldamento della localita' di riferimento selezionata 
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property GG() As Double
        Get
            GG = mGG
        End Get
    End Property
    ''' <summary>
    ''' temperatura esterna di progetto della localita' di riferimento
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property TprogRif() As Double
        Get
            TprogRif = mTprogRif
        End Get
    End Property
    ''' <summary>
    ''' calcola gradi giorno, zona climatica e periodo di riscaldamento
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub calcGG()

        Dim tebin(1, 1) As Double
        Dim tinbin(1, 1) As Double
        Dim confrontoMax, confrontoMin, j As Integer
        Dim giornoIniRisc, giornoFinRisc As Integer
        Dim GGtmp As Double

        If mIndGG = 0 Then
            ' Tabulated mode adds 1.82 degree-days per metre above the town altitude, so 2000 GG
            ' at +100 m gives 2182.
            mGG = mGGrif + 1.82 * (mAlt - mAltCom)

        Else

            Dim Y As Integer
            ' Counted mode sums 20 °C minus the altitude-corrected hourly temperature over 1
            ' Jan–14 Apr and 15 Oct–31 Dec. Y still steps over every hour that is skipped, so it
            ' stays aligned with the month/day/hour order of mTempOra.
            For j = 1 To 12
                If j < 5 Or j > 9 Then
                    If j = 4 Then
                        giornoIniRisc = 1
                        giornoFinRisc = 14
                    ElseIf j = 10 Then
                        giornoIniRisc = 15
                        giornoFinRisc = 31
                    Else
                        giornoIniRisc = 1
                        giornoFinRisc = zenvozoUtil.giorniMese(j)
                    End If

                    For i = 1 To giornoIniRisc - 1
                        For k = 1 To 24
                            Y = Y + 1
                        Next
                    Next
                    For i = giornoIniRisc To giornoFinRisc
                        For k = 1 To 24
                            Y = Y + 1
                            If mTempOra(Y) - (mAlt - mAltRif) * mDelta < 20 Then
                                GGtmp = GGtmp + 20 - (mTempOra(Y) - (mAlt - mAltRif) * mDelta)
                            End If
                        Next
                    Next
                    For i = giornoFinRisc + 1 To zenvozoUtil.giorniMese(j)
                        For k = 1 To 24
                            Y = Y + 1
                        Next
                    Next
                Else
                    For i = 1 To zenvozoUtil.giorniMese(j)
                        For k = 1 To 24
                            Y = Y + 1
                        Next
                    Next
                End If
            Next


            ' Degree-hours become degree-days here: a whole day at 8 °C adds 24 × 12 = 288, which
            ' is 12 GG.
            mGG = GGtmp / 24
        End If


        'VALORI ATTESI SECONDO NORMA UNI10200:95
        Select Case mGG
            Case 0 To 600
                mZc = "A"  '"A: <= 600 GG",
            Case 600 To 900
                mZc = "B"       '"B: 601 - 900 GG",
            Case 900 To 1400
                mZc = "C"       '"C: 901 - 1400 GG",
            Case 1400 To 2100
                mZc = "D"         '"D: 1401 - 2100 GG ",
            Case 2100 To 3000
                mZc = "E"               '"E: 2101 - 3000 GG",
            Case Else
                mZc = "F"       '"F:> 3000 GG",
        End Select
        ' In this region the zone is E whatever the degree-days, and F only above 3000.
        If mRegione = "LOMBARDIA" Then
            mZc = "E"
            If mGG > 3000 Then mZc = "F"
        End If


        ' Only March, April, October and November are set here. January, February and December
        ' keep their full months from the constructor, and May to September keep zero. Each count
        ' matches its start and end dates, e.g. zone C 15–30 Nov is 16 days and zone F 5–31 Oct is
        ' 27.
        Select Case mZc
            Case "A"
                mRisc(3) = 15  ' '"A: <= 600 GG"
                mRisc(4) = 0
                mRisc(10) = 0
                mRisc(11) = 0
                mRiscGiornoIni = 1
                mRiscMeseIni = 12
                mRiscGiornoFin = 15
                mRiscMeseFin = 3

                confrontoMin = 601
                confrontoMax = 900
                'Numero di ore giorno
                tebin(0, 0) = 8.5
                tebin(0, 1) = 12.8
                'Numero di ore nella settimana
                tebin(1, 0) = 36
                tebin(1, 1) = 48
                'Numero di ore giorno
                tinbin(0, 0) = 2    'Numero di ore giorno
                tinbin(0, 1) = 3.6
                'Numero di ore nella settimana
                tinbin(1, 0) = 8.2
                tinbin(1, 1) = 12.8

            Case "B"
                mRisc(3) = 31 '"B: 601 - 900 GG",
                mRisc(4) = 0
                mRisc(10) = 0
                mRisc(11) = 0
                mRiscGiornoIni = 1
                mRiscMeseIni = 12
                mRiscGiornoFin = 31
                mRiscMeseFin = 3

                confrontoMin = 601
                confrontoMax = 900
                'Numero di ore giorno
                tebin(0, 0) = 8.5
                tebin(0, 1) = 12.8
                'Numero di ore nella settimana
                tebin(1, 0) = 36
                tebin(1, 1) = 48
                'Numero di ore giorno
                tinbin(0, 0) = 2    'Numero di ore giorno
                tinbin(0, 1) = 3.6
                'Numero di ore nella settimana
                tinbin(1, 0) = 8.2
                tinbin(1, 1) = 12.8


            Case "C"
                mRisc(3) = 31       '"C: 901 - 1400 GG",
                mRisc(4) = 0
                mRisc(10) = 0
                mRisc(11) = 16
                mRiscGiornoIni = 15
                mRiscMeseIni = 11
                mRiscGiornoFin = 31
                mRiscMeseFin = 3

                confrontoMin = 901
                confrontoMax = 1400
                'Numero di ore giorno
                tebin(0, 0) = 12.8
                tebin(0, 1) = 21.3
                'Numero di ore nella settimana
                tebin(1, 0) = 48
                tebin(1, 1) = 68
                'Numero di ore giorno
                tinbin(0, 0) = 3.6  'Numero di ore giorno
                tinbin(0, 1) = 6
                'Numero di ore nella settimana
                tinbin(1, 0) = 12.8
                tinbin(1, 1) = 17.3

            Case "D"
                mRisc(3) = 31   '     "D: 1401 - 2100 GG ",
                mRisc(4) = 15
                mRisc(10) = 0
                mRisc(11) = 30
                mRiscGiornoIni = 1
                mRiscMeseIni = 11
                mRiscGiornoFin = 15
                mRiscMeseFin = 4

                confrontoMin = 1401
                confrontoMax = 2100
                'Numero di ore giorno
                tebin(0, 0) = 21.3
                tebin(0, 1) = 34
                'Numero di ore nella settimana
                tebin(1, 0) = 68
                tebin(1, 1) = 88
                'Numero di ore giorno
                tinbin(0, 0) = 6    'Numero di ore giorno
                tinbin(0, 1) = 9.6
                'Numero di ore nella settimana
                tinbin(1, 0) = 17.3
                tinbin(1, 1) = 22.5

            Case "E"
                mRisc(3) = 31       '"E: 2101 - 3000 GG",
                mRisc(4) = 15
                mRisc(10) = 17
                mRisc(11) = 30
                mRiscGiornoIni = 15
                mRiscMeseIni = 10
                mRiscGiornoFin = 15
                mRiscMeseFin = 4

                confrontoMin = 2101
                confrontoMax = 3000
                'Numero di ore giorno
                tebin(0, 0) = 34
                tebin(0, 1) = 46.8
                'Numero di ore nella settimana
                tebin(1, 0) = 88
                tebin(1, 1) = 116
                'Numero di ore giorno
                tinbin(0, 0) = 9.6  'Numero di ore giorno
                tinbin(0, 1) = 12.7
                'Numero di ore nella settimana
                tinbin(1, 0) = 22.5
                tinbin(1, 1) = 31
            Case "F"
                mRisc(3) = 31   '"F:> 3000 GG",
                mRisc(4) = 22
                mRisc(10) = 27
                mRisc(11) = 30
                mRiscGiornoIni = 5
                mRiscMeseIni = 10
                mRiscGiornoFin = 22
                mRiscMeseFin = 4

                ' Zone F uses the same GG limits and coefficients as zone E.
                confrontoMin = 2101
                confrontoMax = 3000
                'Numero di ore giorno
                tebin(0, 0) = 34
                tebin(0, 1) = 46.8
                'Numero di ore nella settimana
                tebin(1, 0) = 88
                tebin(1, 1) = 116
                'Numero di ore giorno
                tinbin(0, 0) = 9.6  'Numero di ore giorno
                tinbin(0, 1) = 12.7
                'Numero di ore nella settimana
                tinbin(1, 0) = 22.5
                tinbin(1, 1) = 31
        End Select
        'numeri di ore giorno e di ore settimana utilizzati per determinare il ritardo di accensione
        'e l'accumulo delle camere (deprecati)


        'faccio l'interpolazione lineare rispetto alle gg per determinare il rapp di accumulo
        mFAmin = zenvozoUtil.interp(mGG, confrontoMin, confrontoMax, tebin(0, 0), tebin(0, 1))
        mFAmax = zenvozoUtil.interp(mGG, confrontoMin, confrontoMax, tebin(1, 0), tebin(1, 1))
        mFVmin = zenvozoUtil.interp(mGG, confrontoMin, confrontoMax, tinbin(0, 0), tinbin(0, 1))
        mFVmax = zenvozoUtil.interp(mGG, confrontoMin, confrontoMax, tinbin(1, 0), tinbin(1, 1))

        ' Annual heating days. Zone E with a 28-day February gives 31+28+31+15+17+30+31 = 183.
        mDrisc = 0

        For k = 1 To 12
            mDrisc = mDrisc + mRisc(k)
        Next

    End Sub

    Public ReadOnly Property dRisc() As Double
        Get
            dRisc = mDrisc
        End Get
    End Property

    Public ReadOnly Property FAmin() As Double
        Get
            FAmin = mFAmin
        End Get
    End Property

    Public ReadOnly Property FAmax() As Double
        Get
            FAmax = mFAmax
        End Get
    End Property

    Public ReadOnly Property FVmin() As Double
        Get
            FVmin = mFVmin
        End Get
    End Property

    Public ReadOnly Property FVmax() As Double
        Get
            FVmax = mFVmax
        End Get
    End Property
    ''' <summary>
    ''' CALCOLO FC PER LE CURVE DI CARICO
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub calcFC()
        ' Example: TmeRisc 8 and Tprog -5 give 12/25 = 0.48.
        mFC = (20 - mTmeRisc) / (20 - mTprog)
    End Sub

    Public ReadOnly Property FC() As Double
        Get
            FC = mFC
        End Get
    End Property

    ''' <summary>
    ''' temperatura media durante il periodo di riscaldamento
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property TmeRisc() As Double
        Get
            TmeRisc = mTmeRisc
        End Get
    End Property
    ''' <summary>
    ''' Temperatura esterna progetto
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Tprog() As Double
        Get
            Tprog = mTprog
        End Get
        Set(ByVal newValue As Double)
            ' Affects only FC. The next calcT resets mTprog from altitude.
            mTprog = newValue
            calcFC()
        End Set
    End Property
    ''' <summary>
    ''' calcola la temperatura esterna attuale in un giorno selezionato
    ''' </summary>
    ''' <param name="indMese">mese selezionato</param>
    ''' <param name="indGiorno">giorno del mese selezionato</param>
    ''' <returns>temperatura media del giorno selezionato</returns>
    ''' <remarks></remarks>
    Public Function TeDay(ByVal indMese As Integer, ByVal indGiorno As Integer) As Double

        ' indMese 0 returns 0.
        If indMese = 0 Then

        Else
            Dim tempM As Double = mTe(indMese)

            If indGiorno <= 15 Then
                If indMese = 1 Then
                    ' Linear interpolation between month midpoints. For days up to 15 it runs
                    ' between the previous month's midpoint at -prevDays/2 and this month's
                    ' midpoint at days/2; 1 March after a 28-day February lies between -14 and
                    ' 15.5.
                    TeDay = zenvozoUtil.interp(indGiorno, -zenvozoUtil.giorniMese(12) / 2, zenvozoUtil.giorniMese(indMese) / 2, mTe(12), tempM)
                Else
                    TeDay = zenvozoUtil.interp(indGiorno, -zenvozoUtil.giorniMese(indMese - 1) / 2, zenvozoUtil.giorniMese(indMese) / 2, mTe(indMese - 1), tempM)
                End If
            Else
                If indMese = 12 Then
                    TeDay = zenvozoUtil.interp(indGiorno, zenvozoUtil.giorniMese(indMese) / 2, zenvozoUtil.giorniMese(indMese) + zenvozoUtil.giorniMese(1) / 2, tempM, mTe(1))
                Else
                    TeDay = zenvozoUtil.interp(indGiorno, zenvozoUtil.giorniMese(indMese) / 2, zenvozoUtil.giorniMese(indMese) + zenvozoUtil.giorniMese(indMese + 1) / 2, tempM, mTe(indMese + 1))
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' calcola l'irradianza attuale in un giorno selezionato
    ''' </summary>
    ''' <param name="indOrient">orientamento</param>
    ''' <param name="indMese">mese selezionato</param>
    ''' <param name="indGiorno">giorno del mese selezionato</param>
    ''' <returns>irradianza media del giorno selezionato</returns>
    ''' <remarks></remarks>
    Public Function irrDay(ByVal indMese As Integer, ByVal indGiorno As Integer, ByVal indOrient As Integer) As Double

        If indMese = 0 Then

        Else

            ' Same midpoint interpolation as TeDay, applied to irradiation for the given
            ' orientation.
            If indGiorno <= 15 Then
                If indMese = 1 Then
                    irrDay = zenvozoUtil.interp(indGiorno, -zenvozoUtil.giorniMese(12) / 2, zenvozoUtil.giorniMese(indMese) / 2, mIrr(12, indOrient), mIrr(indMese, indOrient))
                Else
                    irrDay = zenvozoUtil.interp(indGiorno, -zenvozoUtil.giorniMese(indMese - 1) / 2, zenvozoUtil.giorniMese(indMese) / 2, mIrr(indMese - 1, indOrient), mIrr(indMese, indOrient))
                End If
            Else
                If indMese = 12 Then
                    irrDay = zenvozoUtil.interp(indGiorno, zenvozoUtil.giorniMese(indMese) / 2, zenvozoUtil.giorniMese(indMese) + zenvozoUtil.giorniMese(1) / 2, mIrr(indMese, indOrient), mIrr(1, indOrient))
                Else
                    irrDay = zenvozoUtil.interp(indGiorno, zenvozoUtil.giorniMese(indMese) / 2, zenvozoUtil.giorniMese(indMese) + zenvozoUtil.giorniMese(indMese + 1) / 2, mIrr(indMese, indOrient), mIrr(indMese + 1, indOrient))
                End If
            End If

        End If

    End Function


    Sub New(ByRef cnn As SQLiteConnection)


        'creo l'array Risc
        ReDim mRisc(12)
        ReDim mTe(12)
        ReDim mTeRif(12)
        ReDim mIrr(12, 8)
        ReDim mIrrDir(12)
        ReDim mIrrDiff(12)
        ReDim mTeTerra(12)
        ReDim mPressTerra(12)
        ReDim mTsky(12)
        ReDim mHr(12)
        ReDim mTempOraCG(24, 12)
        ReDim mDeltaT(12)
        ReDim mPh(24, 12)
        ReDim mPw(24)
        mZonaR = "A"
        ReDim mFshut(12)
        mTint = 20
        mTintE = 26
        ReDim mVvent(12)
        ReDim mPressRif(12)
        ReDim mPress(12)
        ReDim mUrel(12)
        ReDim mH(12)
        ReDim mDeltaSol(12)
        ReDim mOmegaSol(12)

        'per le centraline tipo 3 Arget 2000
        ReDim mTempOra(8760)
        ReDim mUrOra(8760)
        ReDim mPressOra(8760)
        ReDim mVventOra(8760)
        ReDim mRadDirHora(8760)
        ReDim mRadDiffHora(8760)

        ReDim mIrrProv1(12, 8)
        ReDim mIrrProv2(12, 8)

        ReDim F(0 To 24)
        ReDim mTempOraEst(0 To 24)

        ReDim mIrrOra(0 To 24, 0 To 8)

        ReDim mFhor(12, 8, 4)
        ReDim mFov(12, 8, 3)
        ReDim mFfin(12, 8, 3)
        ReDim mFhorD(0 To 4)
        ReDim mFovD(0 To 3)
        ReDim mFfinD(0 To 3)

        ' Ground reflectance used by both irradiation methods.
        mRho = 0.2

        conn = cnn

        ' Shading factors start at 1, meaning no reduction, until calcolaOmbre loads the tables.
        For mese As Integer = 0 To 12
            For orient As Integer = 0 To 8
                For ost As Integer = 0 To 3
                    mFhor(mese, orient, ost) = 1
                    mFov(mese, orient, ost) = 1
                    mFfin(mese, orient, ost) = 1
                Next
            Next
        Next
        For mese As Integer = 0 To 12
            For orient As Integer = 0 To 8
                mFhor(mese, orient, 4) = 1
            Next
        Next

        For i As Integer = 0 To 3
            mFhorD(i) = 1
            mFovD(i) = 1
            mFfinD(i) = 1
        Next
        mFhorD(4) = 1

        ' The default heating months are January, February and December; calcGG later sets March,
        ' April, October and November.
        For k As Integer = 1 To 12
            mRisc(k) = zenvozoUtil.giorniMese(k)
        Next

        For k As Integer = 3 To 11
            mRisc(k) = 0
        Next
        mZc = " "

        mPw(1) = 0.025
        mPw(2) = 0.028
        mPw(3) = 0.028
        mPw(7) = 0.139
        mPw(8) = 0.139
        mPw(9) = 0.139
        mPw(10) = 0.028
        mPw(11) = 0.028
        mPw(12) = 0.028
        mPw(13) = 0.028
        mPw(14) = 0.007
        mPw(15) = 0.007
        mPw(16) = 0.007
        mPw(17) = 0.007
        mPw(18) = 0.139
        mPw(19) = 0.139
        mPw(20) = 0.028
        mPw(21) = 0.028
        mPw(22) = 0.028

        'frazioni orarie della escursione termica giornaliera estiva
        F(1) = 0.87
        F(2) = 0.92
        F(3) = 0.96
        F(4) = 0.99
        F(5) = 1
        F(6) = 0.98
        F(7) = 0.93
        F(8) = 0.84
        F(9) = 0.71
        F(10) = 0.56
        F(11) = 0.39
        F(12) = 0.23
        F(13) = 0.11
        F(14) = 0.03
        F(15) = 0
        F(16) = 0.03
        F(17) = 0.1
        F(18) = 0.21
        F(19) = 0.34
        F(20) = 0.47
        F(21) = 0.58
        F(22) = 0.68
        F(23) = 0.76
        F(24) = 0.82

        'declinazione solare media mensile (rad)
        mDeltaSol(1) = -20.9 * Math.PI / 180
        mDeltaSol(2) = -12.61 * Math.PI / 180
        mDeltaSol(3) = -2.04 * Math.PI / 180
        mDeltaSol(4) = 9.48 * Math.PI / 180
        mDeltaSol(5) = 18.67 * Math.PI / 180
        mDeltaSol(6) = 23.04 * Math.PI / 180
        mDeltaSol(7) = 21.35 * Math.PI / 180
        mDeltaSol(8) = 13.99 * Math.PI / 180
        mDeltaSol(9) = 3.34 * Math.PI / 180
        mDeltaSol(10) = -8.22 * Math.PI / 180
        mDeltaSol(11) = -18.04 * Math.PI / 180
        mDeltaSol(12) = -22.84 * Math.PI / 180

    End Sub

End Class
