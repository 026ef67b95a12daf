' Runs condensation checks and shading calculations for a building envelope. clsCondSup takes
' monthly climate data from a shared clsClima and works out indoor and boundary temperatures,
' vapour pressures and relative humidities. From these it finds, for each month, the minimum
' surface temperatures and temperature factors, and then the minimum surface resistance; every
' property setter reruns that whole chain. clsNodo holds a resizable grid of clsMateriale cells,
' and clsOmbre interpolates monthly shading factors from angle bands in climate tables and from a
' database table. clsProgInvolucro gathers a project's climate, condensation settings, walls,
' windows and joints.
Imports System.Collections.ObjectModel
Imports System.Data.SQLite

''' <summary>
''' Monthly arrays use indices 1 to 12; slot 0 is never written. Neither the field defaults nor the
''' constructor start a calculation, so every result reads as zero until the first property is
''' assigned.
''' </summary>
Public Class clsCondSup

    Dim clima As clsClima
    Public bDefault As Byte = 1
    ''' <summary>
    ''' calcPress has branches only for values 0, 1 and 2. With any other value it writes no indoor
    ''' pressure, and mPi keeps its earlier contents.
    ''' </summary>
    Private mTipoCalcSup As Byte = 0     ' 0 normale 1 autoclave 2 cantina ventil con aria nuova(Catasto) 3 cantina senza ventil
    ''' <summary>
    ''' Numerator of both minimum resistances computed at the end of calcFattTemp.
    ''' </summary>
    Private mResInt As Double = 0.25

    ''' <summary>
    ''' Lower and upper bounds of the indoor vapour-pressure excess used by calcPress type 0. The
    ''' indClass setter replaces them; the defaults are the pair for class 3.
    ''' </summary>
    Private mDpMin As Double = 100
    Private mDpMax As Double = 810
    Private mIndClass As Byte = 3    'A
    Private mPhiI As Double = 65  'UR media
    Private mG As Double = 0.25 'massa specifica del vapor acqueo. in kg/m3
    Private mRicAria As Double = 0.3 'numero ricambi aria clima UNI 10339
    Private mVol As Double = 0
    ''' <summary>
    ''' Used only when nConst is 0: the air-change rate then becomes ricAria0 + ricAria1 × the
    ''' month's boundary temperature.
    ''' </summary>
    Private mRicAria0 As Double = 0.2
    Private mRicAria1 As Double = 0.04
    Private mNconst As Byte = 1
    ''' <summary>
    ''' Monthly indoor and boundary vapour pressures and temperatures, filled by calcTemp and
    ''' calcPress in that order.
    ''' </summary>
    Private mPi(12) As Double
    Private mPe(12) As Double
    Private mTi(12) As Double
    Private mTe(12) As Double
    Private mTint As Double = 20

    Private mURi(12) As Double
    Private mURe(12) As Double
    Private mPsat80(12) As Double
    Private mTsupMin80(12) As Double
    Private mTsupMin100(12) As Double
    Private mFattTemp80(12) As Double
    Private mFattTemp100(12) As Double
    ''' <summary>
    ''' Month that gave the largest factor. It stays 0 when no heated month in the scanned range
    ''' gave a positive factor.
    ''' </summary>
    Private mIndMese80 As Integer
    Private mFrsiMax80 As Double
    Private mResMin80 As Double
    Private mIndMese100 As Integer
    Private mFrsiMax100 As Double
    Private mResMin100 As Double


    ''' <summary>
    ''' Scales the inside-outside temperature difference when a side faces an unheated space.
    ''' Assigning tipoAmbNrisc overwrites it.
    ''' </summary>
    Private mBtr As Double
    Private mTipoAmbNrisc As Byte
    Private mBsupI As Byte = 0
    Private mBsupE As Byte = 4
    Private mOrient As Integer = 1

    ''' <summary>
    ''' Its lambda sets the ground resistance in calcTemp, and the bSupE setter drives its bVesp
    ''' flag.
    ''' </summary>
    Public controTerra As New clsControTerra
    Private mUp As Double
    ''' <summary>
    ''' Each assignment goes through a setter, so the copy recalculates repeatedly. It shares the
    ''' same clima object, while controTerra is cloned. btr comes after tipoAmbNrisc, whose setter
    ''' overwrites it.
    ''' </summary>
    Public Function clone() As clsCondSup
        Dim out As New clsCondSup(clima)
        With out
            .tipoCalcSup = mTipoCalcSup
            .indClass = mIndClass
            .Tint = mTint
            .PhiI = mPhiI
            .G = mG
            .vol = mVol
            .nConst = mNconst
            .ricAria = mRicAria
            .ricAria0 = mRicAria0
            .ricAria1 = mRicAria1
            .bSupI = mBsupI
            .bSupE = mBsupE
            .orient = mOrient
            .Up = mUp
            .tipoAmbNrisc = mTipoAmbNrisc
            .btr = mBtr
            .controTerra = controTerra.clone
        End With
        Return out
    End Function
    Public Property Up As Double
        Get
            Return mUp
        End Get
        Set(ByVal value As Double)
            mUp = value
            calcFattTemp()
        End Set
    End Property
    ''' <summary>
    ''' Looks btr up from the space type. Codes outside 1 to 11 leave btr unchanged, but the chain
    ''' is still recalculated.
    ''' </summary>
    Public Property tipoAmbNrisc As Byte
        Get
            Return mTipoAmbNrisc
        End Get
        Set(value As Byte)
            mTipoAmbNrisc = value
            Select Case mTipoAmbNrisc
                Case 1
                    mBtr = 1
                Case 2 'residenziale
                    mBtr = 0.9
                Case 3
                    mBtr = 0.7
                Case 4
                    mBtr = 0.4
                Case 5
                    mBtr = 0.5
                Case 6
                    mBtr = 0.6 'non residenziale 6 puo essere anche 0.5 se 4 metri
                Case 7
                    mBtr = 0.8
                Case 8
                    mBtr = 0.5
                Case 9
                    mBtr = 0.8
                Case 10
                    mBtr = 0
                Case 11
                    mBtr = 1
            End Select
            calcFattTemp()
        End Set
    End Property
    Public Property btr As Double
        Get
            Return mBtr
        End Get
        Set(value As Double)
            mBtr = value
            calcFattTemp()
        End Set
    End Property
    Public Property bSupI As Byte
        Get
            Return mBsupI
        End Get
        Set(ByVal value As Byte)
            mBsupI = value
            calcFattTemp()
        End Set
    End Property
    Public Property bSupE As Byte
        Get
            Return mBsupE
        End Get
        Set(ByVal value As Byte)
            ' bVesp is updated before calcFattTemp, so the recalculation already sees the new
            ' flag.
            mBsupE = value
            If mBsupE = 3 Then
                controTerra.bVesp = 1
            Else
                controTerra.bVesp = 0
            End If
            calcFattTemp()
        End Set
    End Property
    Public Property orient As Integer
        Get
            Return mOrient
        End Get
        Set(ByVal value As Integer)
            mOrient = value
            calcFattTemp()
        End Set
    End Property
    Public Property Tint As Double
        Get
            Return mTint
        End Get
        Set(ByVal value As Double)
            mTint = value
            calcFattTemp()
        End Set
    End Property

    ''' <summary>
    ''' Any class outside 1 to 5 sets both bounds to 0. The type-0 pressure excess then becomes 0,
    ''' and the indoor pressure equals the climate pressure.
    ''' </summary>
    Public Property indClass As Byte
        Get
            Return mIndClass
        End Get
        Set(ByVal value As Byte)
            mIndClass = value
            Select Case mIndClass
                Case 1
                    mDpMin = 100
                    mDpMax = 270
                Case 2
                    mDpMin = 100
                    mDpMax = 640
                Case 3
                    mDpMin = 100
                    mDpMax = 810
                Case 4
                    mDpMin = 100
                    mDpMax = 1080
                Case 5
                    mDpMin = 200
                    mDpMax = 1360
                Case Else
                    mDpMin = 0
                    mDpMax = 0
            End Select
            calcFattTemp()
        End Set
    End Property
    Public Property G As Double
        Get
            Return mG
        End Get
        Set(ByVal value As Double)
            mG = value
            calcFattTemp()
        End Set
    End Property
    Public Property ricAria As Double
        Get
            Return mRicAria
        End Get
        Set(ByVal value As Double)
            mRicAria = value
            calcFattTemp()
        End Set
    End Property

    Public Property tipoCalcSup As Byte
        ' 0       Formula del tredicesimo mese ( da condensazione superficiale verificata)
        ' 1 autoclave
        'E.2 VERIFICA MEDIANTE CALCOLO DELL'UMIDITÀ INTERSTIZIALE
        '
        '1 gennaio 
        ' 10 ottobre
        ' 11 novembre
        ' 12 dicembre
        ' 1)			Calcolare  Tsup
        ' 2)			calcolare Pint = Psat (Tint)
        '3)			Pmin = Psat (Tsup)
        'if  presenza degli impianti

        '	 Pint	= Psat(Tint)*U	 U 	= min (PhiI/PhiE ,1)
        '	 Pcli 	= Psat(Tcli)*PhiE	(=//= Phie*U )
        '	Pmin 	= Psat (Tsup)

        ' else
        'Tint  =Tcli + (Tcli -Tsup) *Bctr 
        '	Pint 	= Pcli + temp

        '	Pt 	= pressione normale
        '	Pav 	= pressione dovuta al vapore acqueo

        'autoclave
        Get
            Return mTipoCalcSup
        End Get
        Set(ByVal value As Byte)
            mTipoCalcSup = value
            calcFattTemp()
        End Set
    End Property
    ''' <summary>
    ''' When the volume is 0 the ventilated-cellar excess falls back to 0 instead of dividing by
    ''' zero.
    ''' </summary>
    Public Property vol As Double
        Get
            Return mVol
        End Get
        Set(ByVal value As Double)

            mVol = value
            calcFattTemp()
        End Set
    End Property

    Public Property PhiI As Double
        Get
            Return mPhiI
        End Get
        Set(ByVal value As Double)
            mPhiI = value
            calcFattTemp()
        End Set
    End Property
    ''' <summary>
    ''' If cli is Nothing, clima stays unset, and each later recalculation exits at its first line
    ''' with all results left as they were.
    ''' </summary>
    Sub New(ByRef cli As clsClima)
        If Not cli Is Nothing Then
            clima = cli
        End If
    End Sub
    ReadOnly Property fRsiMax80 As Double
        Get
            Return mFrsiMax80
        End Get
    End Property
    ReadOnly Property fRsiMax100 As Double
        Get
            Return mFrsiMax100
        End Get
    End Property
    ReadOnly Property IndMese80 As Integer
        Get
            Return mIndMese80
        End Get
    End Property
    ReadOnly Property IndMese100 As Integer
        Get
            Return mIndMese100
        End Get
    End Property
    ReadOnly Property ResMin80 As Double
        Get
            Return mResMin80
        End Get
    End Property
    ReadOnly Property ResMin100 As Double
        Get
            Return mResMin100
        End Get
    End Property
    ''' <summary>
    ''' Default indexer. The indoor vapour pressure for month Index (1 to 12) as of the last
    ''' recalculation.
    ''' </summary>
    Default ReadOnly Property Pi(ByVal Index As Integer) As Double
        Get
            Return mPi(Index)
        End Get
    End Property
    ReadOnly Property Pe(ByVal Index As Integer) As Double
        Get
            Return mPe(Index)
        End Get
    End Property
    ReadOnly Property URi(ByVal Index As Integer) As Double
        Get
            Return mURi(Index)
        End Get
    End Property
    ReadOnly Property URe(ByVal Index As Integer) As Double
        Get
            Return mURe(Index)
        End Get
    End Property

    ReadOnly Property pSat80(ByVal Index As Integer) As Double
        Get
            Return mPsat80(Index)
        End Get
    End Property
    ReadOnly Property Ti(ByVal Index As Integer) As Double
        Get
            Return mTi(Index)
        End Get
    End Property
    ReadOnly Property Te(ByVal Index As Integer) As Double
        Get
            Return mTe(Index)
        End Get
    End Property
    ReadOnly Property TsupMin80(ByVal Index As Integer) As Double
        Get
            Return mTsupMin80(Index)
        End Get
    End Property
    ReadOnly Property TsupMin100(ByVal Index As Integer) As Double
        Get
            Return mTsupMin100(Index)
        End Get
    End Property
    ReadOnly Property FattTemp80(ByVal Index As Integer) As Double
        Get
            Return mFattTemp80(Index)
        End Get
    End Property
    ReadOnly Property FattTemp100(ByVal Index As Integer) As Double
        Get
            Return mFattTemp100(Index)
        End Get
    End Property
    ''' <summary>
    ''' Fills mTi and mTe for every month. calcPress and calcUr read both arrays, so this must run
    ''' first.
    ''' </summary>
    Private Sub calcTemp()
        ' temperature di calcolo interne ed esterne
        Dim i As Integer

        If mTipoCalcSup = 1 Then
            'caso autoclave -- tutto a temperatura interna
            For i = 1 To 12
                mTi(i) = mTint
            Next
        Else
            For i = 1 To 12
                ' A month with heating gets 20 °C. Otherwise the indoor temperature follows
                ' outdoors but never drops below 18, so Te 10 gives 18 and Te 22 gives 22.
                If clima.risc(i) > 0 Then
                    mTi(i) = 20
                Else
                    If clima.Te(i) < 18 Then
                        mTi(i) = 18
                    Else
                        mTi(i) = clima.Te(i)
                    End If
                End If
            Next
        End If
        ' Pulls the indoor temperature toward outdoors by btr. With btr 0.4, Te 5 and Ti 20, Ti
        ' becomes 5 + 0.6 × 15 = 14.
        If mBsupI = 1 Then
            For i = 1 To 12
                mTi(i) = clima.Te(i) + (1 - mBtr) * (mTi(i) - clima.Te(i))
            Next
        End If
        ' Chooses the temperature on the far side of the element. Type 0 copies the indoor value,
        ' so the difference is zero and calcFattTemp later forces the factors to 0.
        Select Case mBsupE
            Case 0
                For i = 1 To 12
                    mTe(i) = mTi(i)
                Next
            Case 1
                For i = 1 To 12
                    mTe(i) = clima.Te(i) + (1 - mBtr) * (mTi(i) - clima.Te(i))
                Next
            Case 2 'terreno
                Dim tsuoloK(12) As Double
                Dim RsuoloK As Double
                'controterra resistiva
                tsuoloK(1) = (clima.Tme + clima.Te(12)) / 2
                For i = 2 To 12
                    tsuoloK(i) = (clima.Tme + clima.Te(i - 1)) / 2
                Next
                ' The boundary temperature is a weighted mean of indoor and ground temperatures,
                ' using mUp and lambda/2 as weights. With Ti 20, ground 10, mUp 0.5 and RsuoloK 1,
                ' Te = (10 + 10) / 1.5 ≈ 13.3.
                RsuoloK = controTerra.lambda / 2
                For i = 1 To 12
                    ' If both weights sum to zero, the ground temperature is used directly so the
                    ' division is never reached.
                    If (mUp + RsuoloK) = 0 Then
                        mTe(i) = tsuoloK(i)
                    Else
                        mTe(i) = (mTi(i) * mUp + tsuoloK(i) * RsuoloK) / (mUp + RsuoloK)
                    End If
                Next

            Case 3
                For i = 1 To 12
                    mTe(i) = clima.Te(i)
                Next
            Case 4 'ambiente esterno
                ' Orientation 0 takes 2 degrees off the outdoor temperature; every other
                ' orientation uses it unchanged.
                If mOrient = 0 Then
                    For i = 1 To 12
                        mTe(i) = clima.Te(i) - 2
                    Next
                Else
                    For i = 1 To 12
                        mTe(i) = clima.Te(i)
                    Next
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Sets the indoor pressure by the method chosen in tipoCalcSup, then sets the boundary
    ''' pressure by bSupE. It needs the mTi and mTe just filled by calcTemp.
    ''' </summary>
    Private Sub calcPress()
        ' calcolo delle pressioni parziali improto il metodo rigoroso si plicato in tre modi diversi
        ' tipo di calcolo Tsup
        ' -1 condensazione superficiale
        ' 0 ponti termici
        ' 1 normale 
        ' 2 autoclave
        'Pi=Pe+R   
        'Delta p = Delta Pe (0,813 % densita´ mediamente umido +
        '+ 0,23 densita molto umido + 0,362*abs(5 pi +85 *pe +80*ps)*(Pressione vanto - pressione controvento)
        Dim Ds As Double
        Dim Psat As Double
        Dim i As Integer
        Select Case mTipoCalcSup
            Case 0
                ' nr 1
                For i = 1 To 12
                    ' Outdoor temperatures at or below 0 take the full upper excess, and those
                    ' above 20 take the lower one. The branch at exactly 0 gives DpMax, which
                    ' matches the interpolation at that end.
                    If clima.Te(i) > 0 Then
                        ' 1)			Calcolare  Tsup
                        If clima.Te(i) > 20 Then
                            Ds = mDpMin
                        Else
                            ' This interpolates linearly on the outdoor temperature from DpMax at
                            ' 0 °C down to DpMin at 20 °C. With 100 and 810 and Te = 10, Ds = 100
                            ' + 710 × 0.5 = 455 Pa.
                            Ds = mDpMin + (mDpMax - mDpMin) * (20 - clima.Te(i)) / (20 - 0)
                        End If
                    Else
                        Ds = mDpMax
                    End If

                    ' The indoor pressure is the month's outdoor vapour pressure plus the excess
                    ' Ds.
                    mPi(i) = clima.press(i) + Ds
                Next


            Case 1
                'Nr 2 autoclave
                'E.2 VERIFICA MEDIANTE CALCOLO DELL'UMIDITÀ INTERSTIZIALE
                '
                '1 gennaio 
                ' 10 ottobre
                ' 11 novembre
                ' 12 dicembre
                ' autoclave
                ' if  presenza degli impianti
                '	 Pint	= Psat(Tint)*U	 U 	= min (PhiI/PhiE ,1)

                For i = 1 To 12
                    ' Indoor pressure is saturation at the indoor temperature times PhiI percent,
                    ' so PhiI 65 gives 65% of saturation.
                    Psat = zenvozoUtil.pressSat(mTi(i))
                    mPi(i) = Psat * mPhiI / 100
                Next
            Case 2

                Dim V As Double
                V = mRicAria
                '	 nr 3
                For i = 1 To 12
                    '2)Dalla condizione generale dell’equazione di stato dei gas in regime stazionario: 
                    '3) DELTA Pcantinaventilata = I T1 /T2 H (Tint - Tcli )dt 
                    ' DELTA Pcantinaventilata = V Rv G (Ti,surf + Te ) /T2    per T2= 1000 per T1 = 0    
                    'Pi  =   Pe          +  DELTA Pcantina
                    If mNconst = 0 Then
                        ' The air-change rate depends on the boundary temperature in mTe, not on
                        ' the climate value. With 0.2, 0.04 and Te 5, V = 0.4.
                        V = mRicAria0 + mRicAria1 * mTe(i)
                    End If
                    If V * mVol > 0 Then
                        ' 462 stands for Rv in the commented formula. With Ti 18, Te 6, G 0.25, V
                        ' 0.3 and vol 100: 462 × 285 × 0.25 / 30 ≈ 1097.
                        Ds = 462 * ((mTi(i) + clima.Te(i)) / 2 + 273) * mG / (V * mVol)
                    Else
                        Ds = 0
                    End If



                    mPi(i) = clima.press(i) + Ds
                Next
        End Select
        ' Boundary pressure follows bSupE. Type 0 mirrors the indoor value, types 1 and 3 use the
        ' climate pressure, and type 2 uses saturation at the ground-side temperature.
        Select Case mBsupE
            Case 0 '1
                For i = 1 To 12
                    mPe(i) = mPi(i)
                Next
            Case 1
                For i = 1 To 12
                    mPe(i) = clima.press(i)
                Next
            Case 2

                For i = 1 To 12
                    mPe(i) = zenvozoUtil.pressSat(mTe(i))
                Next
            Case 3
                For i = 1 To 12
                    mPe(i) = clima.press(i)
                Next
            Case 4
                If mOrient = 0 Then
                    For i = 1 To 12
                        ' For orientation 0 the pressure is rebuilt from the climate's relative
                        ' humidity and saturation at the lowered temperature, not taken from
                        ' clima.press.
                        mPe(i) = clima.Urel(i) * zenvozoUtil.pressSat(mTe(i))
                    Next
                Else
                    For i = 1 To 12
                        mPe(i) = clima.press(i)
                    Next

                End If


        End Select
    End Sub
    ''' <summary>
    ''' Relative humidity on each side is the vapour pressure over saturation at that side's
    ''' temperature, capped at 1.
    ''' </summary>
    Private Sub calcUr()
        Dim i As Integer
        For i = 1 To 12
            mURi(i) = mPi(i) / zenvozoUtil.pressSat(mTi(i))
            If mURi(i) > 1 Then mURi(i) = 1
            mURe(i) = mPe(i) / zenvozoUtil.pressSat(mTe(i))
            If mURe(i) > 1 Then mURe(i) = 1
        Next
    End Sub
    Public Property nConst As Byte
        Get
            Return mNconst
        End Get
        Set(ByVal value As Byte)
            mNconst = value
            calcFattTemp()
        End Set
    End Property
    Public Property ricAria0 As Double
        Get
            Return mRicAria0
        End Get
        Set(ByVal value As Double)
            mRicAria0 = value
            calcFattTemp()
        End Set
    End Property
    Public Property ricAria1 As Double
        Get
            Return mRicAria1
        End Get
        Set(ByVal value As Double)
            mRicAria1 = value
            calcFattTemp()
        End Set
    End Property
    ''' <summary>
    ''' Central recalculation behind every setter. The steps run in order: temperatures, then
    ''' pressures, then humidities, then the per-month surface limits, then the heating-season
    ''' maxima.
    ''' </summary>
    Private Sub calcFattTemp()
        ' fatt_temp
        Dim i As Integer
        ' A clsCondSup built without a climate never computes anything.
        If clima Is Nothing Then Exit Sub
        calcTemp()
        calcPress()
        calcUr()

        For i = 1 To 12
            ' The saturation pressure at which the indoor vapour would sit at 80% relative
            ' humidity. Its inverse gives the lowest surface temperature that keeps humidity at or
            ' below 80%, next to the 100% limit.
            mPsat80(i) = mPi(i) / 0.8
            mTsupMin80(i) = zenvozoUtil.invPressSat(mPsat80(i))
            mTsupMin100(i) = zenvozoUtil.invPressSat(mPi(i))
            ' A difference below 0.1, including cases where the boundary side is warmer, yields
            ' factors of 0 instead of dividing by a tiny or negative value.
            If mTi(i) - mTe(i) < 0.1 Then
                mFattTemp80(i) = 0
                mFattTemp100(i) = 0
            Else
                ' The factor places the minimum surface temperature between the boundary and
                ' indoor temperatures. With Ti 20, Te 0 and TsupMin80 12, the factor is 0.6.
                mFattTemp80(i) = (mTsupMin80(i) - mTe(i)) / (mTi(i) - mTe(i))
                mFattTemp100(i) = (mTsupMin100(i) - mTe(i)) / (mTi(i) - mTe(i))
            End If
        Next
        mFrsiMax80 = 0
        mFrsiMax100 = 0
        mIndMese80 = 0
        mIndMese100 = 0

        ' aggiunto per funzionamento  continuo
        For i = 1 To 4
            If clima.risc(i) > 0 Then
                If mFrsiMax80 < mFattTemp80(i) Then
                    mFrsiMax80 = mFattTemp80(i)
                    mIndMese80 = i
                End If
                If mFrsiMax100 < mFattTemp100(i) Then
                    mFrsiMax100 = mFattTemp100(i)
                    mIndMese100 = i
                End If
            End If
        Next
        For i = 10 To 12
            If clima.risc(i) > 0 Then
                If mFrsiMax80 < mFattTemp80(i) Then
                    mFrsiMax80 = mFattTemp80(i)
                    mIndMese80 = i
                End If
                If mFrsiMax100 < mFattTemp100(i) Then
                    mFrsiMax100 = mFattTemp100(i)
                    mIndMese100 = i
                End If
            End If
        Next

        ' With the maximum factor at 0.6, the minimum resistance is 0.25 / 0.4 = 0.625. With no
        ' qualifying month the maximum stays 0, and the result equals mResInt.
        mResMin80 = mResInt / (1 - mFrsiMax80)
        mResMin100 = mResInt / (1 - mFrsiMax100)
    End Sub


End Class
''' <summary>
''' A material grid holding m + 5 rows by n + 5 columns. Its last five rows and last five columns
''' are kept as a trailing block whenever the size changes.
''' </summary>
Public Class clsNodo
    Public mat(,) As clsMateriale
    Private mM As Integer
    Private mN As Integer
    ''' <summary>
    ''' Setting m while n is still 0 only stores it; setting n then builds a fresh grid, into which
    ''' every source cell is cloned.
    ''' </summary>
    Public Function clone() As clsNodo
        Dim nout As New clsNodo
        Dim i As Integer
        Dim j As Integer
        nout.m = mM
        nout.n = mN
        ' With a size still 0 there is no grid to copy.
        If nout.mat Is Nothing Then Return nout
        For i = 0 To mM + 4
            For j = 0 To mN + 4
                nout.mat(i, j) = mat(i, j).clone
            Next
        Next
        Return nout
    End Function
    ''' <summary>
    ''' Rows 0 to m−1 are the resizable part, and rows m to m+4 travel with the end of the grid.
    ''' </summary>
    Public Property m As Integer
        Get
            Return mM
        End Get
        Set(ByVal value As Integer)
            Dim oldM As Integer = mM
            Dim i As Integer
            Dim j As Integer
            Dim temp(,) As clsMateriale
            mM = value
            ' While either size is zero or negative, the grid is neither created nor touched.
            If mM * mN <= 0 Then Exit Property
            If mat Is Nothing Then
                ReDim mat(mM + 4, mN + 4)
                For i = 0 To mM + 4
                    For j = 0 To mN + 4
                        mat(i, j) = New clsMateriale()
                    Next
                Next
            Else
                ' Deep-copies the old grid first, because the ReDim below discards it.
                ReDim temp(oldM + 4, mN + 4)
                For i = 0 To oldM + 4
                    For j = 0 To mN + 4
                        temp(i, j) = mat(i, j).clone
                    Next
                Next
                ReDim mat(mM + 4, mN + 4)
                ' Rows below the smaller row count keep their contents. On shrinking, old rows
                ' between the new and old m are dropped.
                For i = 0 To Math.Min(oldM, mM) - 1
                    For j = 0 To mN + 4
                        mat(i, j) = temp(i, j).clone
                    Next
                Next
                ' Growing inserts fresh cells before the tail. Going from 3 to 5 rows copies rows
                ' 0–2, creates rows 3–4 and moves old rows 3–7 to rows 5–9.
                If mM > oldM Then
                    For i = oldM To mM - 1
                        For j = 0 To mN + 4
                            mat(i, j) = New clsMateriale()
                        Next
                    Next
                    For i = mM To mM + 4
                        For j = 0 To mN + 4
                            mat(i, j) = temp(i - (mM - oldM), j).clone
                        Next
                    Next
                Else
                    ' Shrinking moves the tail up. Going from 5 to 3 rows fills rows 3–7 from old
                    ' rows 5–9.
                    For i = mM To mM + 4
                        For j = 0 To mN + 4
                            mat(i, j) = temp(i + (oldM - mM), j).clone
                        Next
                    Next

                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Works like m but on columns, keeping the five trailing columns at the new end.
    ''' </summary>
    Public Property n As Integer
        Get
            Return mN
        End Get
        Set(ByVal value As Integer)
            Dim oldN As Integer = mN
            Dim i As Integer
            Dim j As Integer
            Dim temp(,) As clsMateriale
            mN = value
            If mM * mN <= 0 Then Exit Property
            If mat Is Nothing Then
                ReDim mat(mM + 4, mN + 4)
                For i = 0 To mM + 4
                    For j = 0 To mN + 4
                        mat(i, j) = New clsMateriale()
                    Next
                Next
            Else
                ReDim temp(mM + 4, oldN + 4)
                For i = 0 To mM + 4
                    For j = 0 To oldN + 4
                        temp(i, j) = mat(i, j).clone
                    Next
                Next
                ' Preserve is possible here because only the last dimension changes. The earlier
                ' columns survive, and the loops below overwrite every column from oldN onward.
                ReDim Preserve mat(mM + 4, mN + 4)
                For i = 0 To mM + 4
                    If mN > oldN Then
                        For j = oldN To mN - 1
                            mat(i, j) = New clsMateriale
                        Next
                        For j = mN To mN + 4
                            mat(i, j) = temp(i, j - (mN - oldN)).clone
                        Next
                    Else
                        For j = mN To mN + 4
                            mat(i, j) = temp(i, j + (oldN - mN)).clone
                        Next
                    End If

                Next
            End If
        End Set
    End Property
    Public Sub New()


    End Sub


End Class
''' <summary>
''' Shading factors per orientation 0 to 8 and month 1 to 12. They start at 1 and are rebuilt
''' whenever an angle is set.
''' </summary>
Public Class clsOmbre
    Private mFhor(8, 12) As Double
    Private mFov(8, 12) As Double
    Private mFfin(8, 12) As Double
    Private mFsh(8, 12) As Double
    Private mFshAnno(8) As Double
    Private mFhorD(8) As Double
    Private mFovD(8) As Double
    Private mFfinD(8) As Double
    Private mFshD(8) As Double
    ''' <summary>
    ''' Angles by type: 0 feeds Fhor, 1 feeds Fov and 2 feeds Ffin.
    ''' </summary>
    Private mAng(2, 8) As Double
    Private mFshWith(8, 12) As Double
    Private mFshGl(8, 12) As Double
    Private mFshGlRif(8, 12) As Double
    Private clima As clsClima


    Default ReadOnly Property FshD(ByVal indOrient As Integer) As Double
        Get
            Return mFshD(indOrient)
        End Get
    End Property
    ''' <summary>
    ''' Storing an angle immediately recomputes the factors for that type and orientation, and the
    ''' combined factor for that orientation.
    ''' </summary>
    Public Property ang(ByVal indTipo As Integer, ByVal indOrient As Integer) As Double
        Get
            Return mAng(indTipo, indOrient)
        End Get
        Set(ByVal value As Double)
            mAng(indTipo, indOrient) = value
            calcOmbre(indTipo, indOrient)
        End Set
    End Property
    ''' <summary>
    ''' Finds the angle band, interpolates the climate table between the band's two columns for each
    ''' month and for the D value, and clamps negatives to 0.
    ''' </summary>
    Private Sub calcOmbre(ByVal indTipo As Integer, ByVal indOrient As Integer)
        Dim angMin As Integer
        Dim angMax As Integer
        Dim indAng As Integer
        Dim k As Integer
        If indTipo = 0 Then
            ' Cases are tested in order, so a boundary value such as 10 falls into the lower band.
            ' Values matching no range, negatives included, take the Case Else band.
            Select Case mAng(indTipo, indOrient)
                Case 0 To 10
                    angMin = 0
                    angMax = 10
                    indAng = 1
                Case 10 To 20
                    angMin = 10
                    angMax = 20
                    indAng = 2
                Case 20 To 30
                    angMin = 20
                    angMax = 30
                    indAng = 3
                Case Else
                    angMin = 30
                    angMax = 40
                    indAng = 4
            End Select
        Else
            ' Types 1 and 2 share the bands 0–30, 30–45 and 45–60.
            Select Case mAng(indTipo, indOrient)
                Case 0 To 30
                    angMin = 0
                    angMax = 30
                    indAng = 1
                Case 30 To 45
                    angMin = 30
                    angMax = 45
                    indAng = 2
                Case Else
                    angMin = 45
                    angMax = 60
                    indAng = 3
            End Select
        End If
        Select Case indTipo
            Case 0
                For k = 1 To 12
                    mFhor(indOrient, k) = zenvozoUtil.interp(mAng(indTipo, indOrient), angMin, angMax, clima.Fhor(k, indOrient, indAng - 1), clima.Fhor(k, indOrient, indAng))
                    If mFhor(indOrient, k) < 0 Then mFhor(indOrient, k) = 0
                Next

                mFhorD(indOrient) = zenvozoUtil.interp(mAng(indTipo, indOrient), angMin, angMax, clima.FhorD(indAng - 1), clima.FhorD(indAng))
                If mFhorD(indOrient) < 0 Then mFhorD(indOrient) = 0
            Case 1
                For k = 1 To 12
                    mFov(indOrient, k) = zenvozoUtil.interp(mAng(indTipo, indOrient), angMin, angMax, clima.Fov(k, indOrient, indAng - 1), clima.Fov(k, indOrient, indAng))
                    If mFov(indOrient, k) < 0 Then mFov(indOrient, k) = 0
                Next
                mFovD(indOrient) = zenvozoUtil.interp(mAng(indTipo, indOrient), angMin, angMax, clima.FovD(indAng - 1), clima.FovD(indAng))
                If mFovD(indOrient) < 0 Then mFovD(indOrient) = 0
            Case 2
                For k = 1 To 12
                    mFfin(indOrient, k) = zenvozoUtil.interp(mAng(indTipo, indOrient), angMin, angMax, clima.Ffin(k, indOrient, indAng - 1), clima.Ffin(k, indOrient, indAng))
                    If mFfin(indOrient, k) < 0 Then mFfin(indOrient, k) = 0
                Next

                mFfinD(indOrient) = zenvozoUtil.interp(mAng(indTipo, indOrient), angMin, angMax, clima.FfinD(indAng - 1), clima.FfinD(indAng))
                If mFfinD(indOrient) < 0 Then mFfinD(indOrient) = 0
        End Select
        ' Recomputes the whole year for this orientation, using whatever the other two factor
        ' types currently hold.
        mFshAnno(indOrient) = 0
        For k = 1 To 12
            ' Uses the horizon factor times the smaller of the other two. With 0.8, 0.9 and 0.7,
            ' Fsh is 0.56; while a factor is unset it stays 1 and does not reduce the product.
            mFsh(indOrient, k) = mFhor(indOrient, k) * Math.Min(mFov(indOrient, k), mFfin(indOrient, k))
            mFshAnno(indOrient) += mFsh(indOrient, k) * zenvozoUtil.giorniMese(k)
        Next
        ' Day-weighted monthly factors averaged over 365 days. The yearly value reads 0 until an
        ' angle has been set for the orientation.
        mFshAnno(indOrient) /= 365
        mFshD(indOrient) = mFhorD(indOrient) * Math.Min(mFovD(indOrient), mFfinD(indOrient))
    End Sub
    ReadOnly Property Fhor(ByVal indOrient As Integer, ByVal IndMese As Integer) As Double
        Get
            Return mFhor(indOrient, IndMese)
        End Get
    End Property

    ReadOnly Property Fov(ByVal indOrient As Integer, ByVal IndMese As Integer) As Double
        Get
            Return mFov(indOrient, IndMese)
        End Get
    End Property

    ReadOnly Property Ffin(ByVal indOrient As Integer, ByVal IndMese As Integer) As Double
        Get
            Return mFfin(indOrient, IndMese)
        End Get
    End Property
    ReadOnly Property Fsh(ByVal indOrient As Integer, ByVal IndMese As Integer) As Double
        Get
            Return mFsh(indOrient, IndMese)
        End Get
    End Property
    ReadOnly Property FshAnno(ByVal indOrient As Integer) As Double
        Get
            Return mFshAnno(indOrient)
        End Get
    End Property

    ReadOnly Property FshGl(ByVal indOrient As Integer, ByVal IndMese As Integer) As Double
        Get
            Return mFshGl(indOrient, IndMese)
        End Get
    End Property

    ReadOnly Property FshGlRif(ByVal indOrient As Integer, ByVal IndMese As Integer) As Double
        Get
            Return mFshGlRif(indOrient, IndMese)
        End Get
    End Property

    ''' <summary>
    ''' Starts every factor at 1, then loads mFshWith from the fshwith table.
    ''' </summary>
    Public Sub New(ByRef cli As clsClima)
        clima = cli

        Dim cmd As New SQLiteCommand
        Dim rs As SQLiteDataReader
        Dim i As Integer
        Dim j As Integer
        For i = 0 To 8
            For j = 1 To 12
                mFhor(i, j) = 1
                mFov(i, j) = 1
                mFfin(i, j) = 1
                mFsh(i, j) = 1
                mFshWith(i, j) = 1
                mFshGl(i, j) = 1
            Next
            mFhorD(i) = 1
            mFovD(i) = 1
            mFfinD(i) = 1
            mFshD(i) = 1
        Next
        Try
            cmd.Connection = clima.conn
            cmd.CommandText = "SELECT * FROM fshwith ORDER BY mese"
            rs = cmd.ExecuteReader
            i = 0
            ' Row i fills month i in query order, and columns 1 to 8 fill orientations 1 to 8.
            ' Column 0 and orientation 0 are not loaded, so orientation 0 keeps 1.
            While rs.Read
                i += 1
                For j = 1 To 8
                    mFshWith(j, i) = CDbl(rs(j))
                Next

            End While
            rs.Close()

        Catch
            If rs IsNot Nothing Then rs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Blends full exposure with the reduction rid, weighted by mFshWith. With mFshWith 0.6 and rid
    ''' 0.3 the result is 1 − 0.6 + 0.18 = 0.58.
    ''' </summary>
    Public Sub calcFshGl(ByVal rid As Double, ByVal indOr As Integer, ByVal indMese As Integer)
        mFshGl(indOr, indMese) = 1 - mFshWith(indOr, indMese) + rid * mFshWith(indOr, indMese)
    End Sub
    ''' <summary>
    ''' Same formula as calcFshGl but stored separately. mFshGlRif reads 0 for any slot not yet
    ''' computed, since the constructor does not initialise it.
    ''' </summary>
    Public Sub calcFshGlRif(ByVal rid As Double, ByVal indOr As Integer, ByVal indMese As Integer)
        mFshGlRif(indOr, indMese) = 1 - mFshWith(indOr, indMese) + rid * mFshWith(indOr, indMese)
    End Sub
End Class
''' <summary>
''' Container for one envelope project. Its fields are created in declaration order, so clima exists
''' before condInt receives it.
''' </summary>
Public Class clsProgInvolucro
    Public descr As String
    Public anagr As New clsAnagr
    Public clima As New clsClima(zenvozoIO.conn)
    ''' <summary>
    ''' condInt shares this project's clima object, so a later change to clima is seen at condInt's
    ''' next recalculation.
    ''' </summary>
    Public condInt As New clsCondSup(clima)
    Public pareti As New Collection(Of clsParete)
    Public finestre As New Collection(Of clsFinestra)
    Public ponti As New Collection(Of clsGiunto)

End Class
