''' <summary>
''' Keeps the sound-insulation indices of one element and recomputes them as soon as an input
''' property is set. Setters for mass, stiffness, thicknesses and formula selectors store the value
''' and call calcRw, calcLnw or calcDeltaLw, which derive Rw, Lnw and DeltaLw from surface mass by
''' logarithmic formulas whose coefficients a byte selector picks. A second path builds Rw from
''' RwRif plus integer corrections switched by byte flags; both paths write mRw, so the last setter
''' run decides Rw. No setter triggers calcDeltaRw; callers run it once mass, stiffness and
''' thickness are set.
''' </summary>
Public Class clsAcu
    'indice di valutazione
    Private mRw As Double
    'indice di riduzione "senza informazioni"
    Private mDeltaRw As Double
    'indice specifico Lnw
    Private mLnw As Double
    'indice di spettro normalizzato per Lnw
    Private mDeltaLw As Double
    'Valori Rw per informazioni aggiuntive
    Public RwInt As Double
    'dato aggiuntivo salvato con la parete (categorie A*)
    Public datoAdd As Double
    Public bRwInt As Boolean = False
    'massa del materiale in kg/m2
    Private mMassaSup As Double
    'descrizione materiale da info
    Public descrMatRes As String = ""
    'rigidita del materiale in N/m3
    Private mRigDin As Double
    'termini C0 e C1 per indice di valutazione a mmin=100 e mmax=400
    Private mc0 As Double
    ''' <summary>
    ''' Intercept and slope of the default Rw formula, Rw = mc1 * log10(massaSup) + mc0; formRw
    ''' overwrites both together with mMmin and mMmax.
    ''' </summary>
    Private mc1 As Double
    'termini Mmin e Mmax per campo validita indice di valutazione
    Private mMmin As Double
    Private mMmax As Double
    'spessore in m (lastra e spessore fra 2 pannelli)
    Private mSpessD As Double
    ''' <summary>
    ''' Added to Rw as a plain term only by formulas 18 and 19 in calcRw.
    ''' </summary>
    Private mSpessE As Double
    'Tipo massaLnw
    Private mTipoMass As Byte
    'Formulazione Rw
    Private mFormRw As Byte
    'Formulazione Lnw
    Private mFormLnw As Byte
    Private mBgessoDopp As Byte
    'Valore Rw di riferimento
    Private mRwRif As Double
    'termini di adattamento
    Public Kra As Integer
    Public Kds As Integer
    Public Kfg As Integer
    Public Kf15 As Integer
    Public Kgb As Integer
    ''' <summary>
    ''' Always added by calcRwFin: -2 by default, -5 while Bp is 1.
    ''' </summary>
    Private mKp As Integer = -2
    ''' <summary>
    ''' No code here changes this weight, so the Bf3 flag always contributes -2 per unit.
    ''' </summary>
    Private mKf3 As Integer = -2

    '----proprietà inserimento-----------
    Private mBp As Byte
    Private mBra As Byte
    Private mBds As Byte
    Private mBfg As Byte
    Private mBf15 As Byte
    Private mBgb As Byte
    Private mBf3 As Byte

    Public Property RwRif() As Double
        Get
            RwRif = mRwRif
        End Get
        Set(ByVal Value As Double)
            mRwRif = Value
            ' Rebuilds mRw from the reference and corrections, replacing any value calcRw wrote
            ' earlier.
            calcRwFin()
        End Set
    End Property
    Public Property Bp() As Byte
        Get
            Bp = mBp
        End Get
        Set(ByVal Value As Byte)
            mBp = Value
            ' Bp does not enter the sum as a multiplier; it only switches the fixed term mKp
            ' between -5 and -2.
            If mBp = 1 Then
                mKp = -5
            Else
                mKp = -2
            End If
            calcRwFin()
        End Set
    End Property
    Public Property Bra() As Byte
        Get
            Bra = mBra
        End Get
        Set(ByVal Value As Byte)
            mBra = Value
            calcRwFin()
        End Set
    End Property
    Public Property Bds() As Byte
        Get
            Bds = mBds
        End Get
        Set(ByVal Value As Byte)
            mBds = Value
            calcRwFin()
        End Set
    End Property
    Public Property Bfg() As Byte
        Get
            Bfg = mBfg
        End Get
        Set(ByVal Value As Byte)
            mBfg = Value
            calcRwFin()
        End Set
    End Property
    Public Property Bf15() As Byte
        Get
            Bf15 = mBf15
        End Get
        Set(ByVal Value As Byte)
            mBf15 = Value
            calcRwFin()
        End Set
    End Property
    Public Property Bgb() As Byte
        Get
            Bgb = mBgb
        End Get
        Set(ByVal Value As Byte)
            mBgb = Value
            calcRwFin()
        End Set
    End Property
    Public Property Bf3() As Byte
        Get
            Bf3 = mBf3
        End Get
        Set(ByVal Value As Byte)
            mBf3 = Value
            calcRwFin()
        End Set
    End Property
    Public Property tipoMass() As Byte
        Get
            tipoMass = mTipoMass
        End Get
        Set(ByVal Value As Byte)
            mTipoMass = Value
            ' Only DeltaLw is refreshed; a selector of 0 leaves the previous DeltaLw in place.
            calcDeltaLw()
        End Set
    End Property
    Public Property rigDin() As Double
        Get
            rigDin = mRigDin
        End Get
        Set(ByVal Value As Double)
            mRigDin = Value
            ' calcDeltaRw also reads the stiffness but is not rerun here.
            calcDeltaLw()
        End Set
    End Property
    ''' <summary>
    ''' Stores a value without recalculation; a later change of tipoMass, rigDin or massaSup may
    ''' overwrite it.
    ''' </summary>
    Public Property DeltaLw() As Double
        Get
            DeltaLw = mDeltaLw
        End Get
        Set(ByVal Value As Double)
            mDeltaLw = Value
        End Set
    End Property
    Public Property formLnw() As Byte
        Get
            formLnw = mFormLnw
        End Get
        Set(ByVal Value As Byte)
            mFormLnw = Value
            calcLnw()
        End Set
    End Property
    Public Property formRw() As Byte
        Get
            formRw = mFormRw
        End Get
        Set(ByVal Value As Byte)
            mFormRw = Value
            ' Selector values not listed below leave the previous coefficients unchanged.
            Select Case mFormRw
                ' Manual entry zeroes the coefficients, and calcRw then leaves mRw as the user set
                ' it.
                Case 0 'Inserimento manuale
                    mc0 = 0
                    mc1 = 0
                    mMmin = 0
                    mMmax = 0
                Case 1 'calcestruzzo armato
                    mc0 = 0
                    mc1 = 20
                    mMmin = 80
                    mMmax = 0
                Case 2 'calcestruzzo armato completato con intonaco
                    mc0 = -2
                    mc1 = 20
                    mMmin = 80
                    mMmax = 0
                Case 3 'laterizio pieno
                    mc0 = -42
                    mc1 = 37.5
                    mMmin = 150
                    mMmax = 0
                Case 4 'laterizio pieno con intonaco su un lato
                    mc0 = -44
                    mc1 = 37.5
                    mMmin = 150
                    mMmax = 0
                Case 5 'laterizio pieno con intonaco di gesso su un lato
                    mc0 = -28.5
                    mc1 = 32.1
                    mMmin = 150
                    mMmax = 0
                Case 6 'laterizio pieno con intonaco su entrambi i lati
                    mc0 = -26
                    mc1 = 32.4
                    mMmin = 150
                    mMmax = 0
                Case 7 'laterizio pieno con intonaco di gesso su tutti i lati
                    mc0 = -45
                    mc1 = 40
                    mMmin = 150
                    mMmax = 0
                Case 8 ' blocchi forati in argilla espansa
                    mc0 = 12
                    mc1 = 13.3
                    mMmin = 0
                    mMmax = 150
                Case 9 ' intonaco minerale monostrato su lastra di cartongesso
                    mc0 = -2.3
                    mc1 = 21.6
                    mMmin = 100
                    mMmax = 0
                Case 10 ' intonaco minerale monostrato su lastra di perlifix con isolante granulare (perlite)
                    mc0 = 3.6
                    mc1 = 16.9
                    mMmin = 100
                    mMmax = 0
                Case 11 ' calcestruzzo armato completato con intonaco (nessun dato sperimentale)
                    mc0 = 7
                    mc1 = 16
                    mMmin = 80
                    mMmax = 400
                Case 12 ' blocchi in calcestruzzo
                    mc0 = -11
                    mc1 = 26
                    mMmin = 115
                    mMmax = 400
                Case 13 ' laterizio pieno intonacato su un solo lato
                    mc0 = -22.5
                    mc1 = 32.6
                    mMmin = 0
                    mMmax = 150
                Case 14
                    mc0 = -10
                    mc1 = 20
                    mMmin = 0
                    mMmax = 40000
                Case 15 ' calcestruz con intonaco o cartongesso
                    mc0 = 10
                    mc1 = 16
                    mMmin = 80
                    mMmax = 400
                Case 16 ' calc con intonaco o cartongesso
                    mc0 = -11
                    mc1 = 26
                    mMmin = 115
                    mMmax = 400
                Case 17 ' calc pannelli con interruzione
                    mc0 = -8.4
                    mc1 = 26.1
                    mMmin = 150
                    mMmax = 0
                Case 18 ' gas arm o lega intonaco gesso
                    mc0 = 5
                    mc1 = 20
                    mMmin = 0
                    mMmax = 0
                Case 19 ' gas arm o lega con ond e malta
                    mc0 = 10
                    mc1 = 20
                    mMmin = 0
                    mMmax = 0
                Case 20 ' stati viaggianti 
                    mc0 = -8
                    mc1 = 23
                    mMmin = 250
                    mMmax = 500
            End Select
            calcRw()
        End Set
    End Property

    Public Property massaSup() As Double
        Get
            massaSup = mMassaSup
        End Get
        Set(ByVal Value As Double)
            ' Mass feeds all three derived indices, so each is recomputed; the three routines
            ' write separate fields and can run in any order. calcRwFin and calcDeltaRw are not
            ' rerun.
            mMassaSup = Value
            calcDeltaLw()
            calcLnw()
            calcRw()
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property: the index is only a flag, so obj(1) = x stores and recomputes Rw
    ''' while obj(0) = x only stores; the getter ignores it.
    ''' </summary>
    Default Public Property spessD(ByVal bcalc As Byte) As Double
        Get
            spessD = mSpessD
        End Get
        Set(ByVal Value As Double)
            mSpessD = Value
            If bcalc = 1 Then calcRw()
        End Set
    End Property
    Public Property spessE() As Double
        Get
            spessE = mSpessE
        End Get
        Set(ByVal Value As Double)
            mSpessE = Value
            calcRw()
        End Set
    End Property
    ''' <summary>
    ''' Setting a limit recomputes Rw, and the next formRw assignment replaces the limit.
    ''' </summary>
    Public Property Mmin() As Double
        Get
            Mmin = mMmin
        End Get
        Set(ByVal Value As Double)
            mMmin = Value
            calcRw()
        End Set
    End Property
    Public Property Mmax() As Double
        Get
            Mmax = mMmax
        End Get
        Set(ByVal Value As Double)
            mMmax = Value
            calcRw()
        End Set
    End Property
    ''' <summary>
    ''' Like DeltaLw, a value set here stays until formLnw or massaSup triggers calcLnw with a
    ''' nonzero selector.
    ''' </summary>
    Public Property Lnw() As Double
        Get
            Lnw = mLnw
        End Get
        Set(ByVal Value As Double)
            mLnw = Value
        End Set
    End Property
    ''' <summary>
    ''' Direct assignment; later mass, thickness or formula changes recompute and replace it, as
    ''' does any RwRif or flag change.
    ''' </summary>
    Public Property Rw() As Double
        Get
            Rw = mRw
        End Get
        Set(ByVal Value As Double)
            mRw = Value
        End Set
    End Property
    Public ReadOnly Property DeltaRw() As Double
        Get
            DeltaRw = mDeltaRw
        End Get
    End Property
    ''' <summary>
    ''' Example: RwRif 50, Bp 1 (mKp -5), Bra 1 with Kra 2 and all other flags 0 gives 50 - 5 + 2 =
    ''' 47.
    ''' </summary>
    Private Sub calcRwFin()
        mRw = mRwRif + mKp + mBra * Kra + mBds * Kds + mBfg * Kfg + mBf15 * Kf15 + mBgb * Kgb + mBf3 * mKf3
    End Sub

    Private Sub calcDeltaLw()
        '
        'calcola l'indice spettro normalizzato per Lnw
        '
        Dim frec0 As Double = 500
        Dim fr As Double
        'clr=non di calpestio
        If mTipoMass = 0 Then
            Exit Sub
        End If
        ' A mass of 0 or less also leaves the previous value, which avoids dividing by zero below.
        If mMassaSup > 0 Then
            ' Example: rigDin 20 and massaSup 80 give 160 * sqrt(0.25) = 80.
            fr = 160 * Math.Sqrt(mRigDin / mMassaSup)
            ' Zero stiffness gives fr 0, and the log of 500 / 0 would be infinite, so the index is
            ' forced to 0.
            If fr <= 0 Then
                mDeltaLw = 0
                Exit Sub
            End If
            Select Case mTipoMass
                Case 2 'pavimenti galleggianti
                    ' With fr 80 this gives -3 + 40 * log10(6.25) ≈ 28.8.
                    mDeltaLw = -3 + 40 * Math.Log10(frec0 / fr)
                Case 10 'nuova formula pavimenti gallegianti
                    ' Here the index depends on log10 of mass and stiffness directly, and fr is
                    ' used only to reject zero stiffness.
                    Dim k1 As Double = 11.13556802
                    Dim k2 As Double = -16.15885582
                    Dim k3 As Double = -11.70949988
                    Dim k4 As Double = 34.92774956
                    Dim kws As Double = k1 + Math.Log10(mMassaSup) * k2
                    Dim knst As Double = k3 + Math.Log10(mMassaSup) * k4
                    mDeltaLw = knst + kws * Math.Log10(mRigDin)
                ' Any other nonzero selector uses slope 30 and offset +3, e.g. fr 80 gives 3 + 30
                ' * 0.796 ≈ 26.9.
                Case Else
                    mDeltaLw = 3 + 30 * Math.Log10(frec0 / fr)
            End Select
        End If
    End Sub
    Private Sub calcLnw()
        'calcolo Lnw
        Dim a, b As Double
        ' Selector 0 keeps a manually entered Lnw.
        If mFormLnw = 0 Then Exit Sub
        ' Guards log10(0); a zero mass reports Lnw 0 rather than an infinite value.
        If mMassaSup = 0 Then
            mLnw = 0
            Exit Sub
        End If
        Select Case mFormLnw
            Case 1
                a = 164
                b = 35
            Case 2
                a = 160
                b = 30
            ' Unlisted selectors give a = b = 0, so Lnw becomes 0.
            Case Else
                a = 0
                b = 0
        End Select
        ' Example: selector 1 with 400 kg/m2 gives 164 - 35 * 2.602 ≈ 72.9.
        mLnw = a - b * Math.Log10(mMassaSup)
    End Sub
    ''' <summary>
    ''' ms is a second surface mass combined with massaSup in the resonance formula; the Rw
    ''' parameter, not the property, is used throughout. tipoCalc picks both the resonance formula
    ''' and the table.
    ''' </summary>
    Public Sub calcDeltaRw(ByVal ms As Double, ByVal Rw As Double, ByVal tipoCalc As Byte)
        'calcolo indice riduzione senza informazioni
        Dim fr0 As Double
        Dim deltaR1 As Double, deltaR2 As Double
        'calcolo indice riduzione
        If ms = 0 Or mMassaSup = 0 Then
            mDeltaRw = 0
            Exit Sub
        End If
        ' Selectors 1 and 11 take the resonance from dynamic stiffness: rigDin 10 with both masses
        ' 100 gives 160 * sqrt(10 * 0.02) ≈ 71.6.
        If tipoCalc = 1 Or tipoCalc = 11 Then
            fr0 = 160 * Math.Sqrt(mRigDin * (1 / ms + 1 / mMassaSup))
        Else
            ' The thickness path divides by mSpessD, so a zero thickness reports 0 instead.
            If mSpessD = 0 Then
                mDeltaRw = 0
                Exit Sub
            End If
            fr0 = 160 * Math.Sqrt(0.111 * (1 / ms + 1 / mMassaSup) / mSpessD)
        End If

        ' Selectors above 2, including 11, use the interpolated table; 1, 2 and lower use the
        ' stepped table further down.
        If tipoCalc > 2 Then
            '
            '#### iso 717/1 ####
            '
            'interpolazione
            Select Case fr0
                ' Bands share their edges and Select Case takes the first match, so fr0 exactly 80
                ' falls in this band, not the next. The interpolated results depend on interp,
                ' which receives fr0, the band edges and the values at both edges.
                Case 0 To 80
                    mDeltaRw = 35 - Rw / 2
                Case 80 To 100
                    deltaR1 = 35 - Rw / 2
                    deltaR2 = 32 - Rw / 2
                    mDeltaRw = interp(fr0, 80, 100, deltaR1, deltaR2)
                Case 100 To 125
                    deltaR1 = 32 - Rw / 2
                    deltaR2 = 30 - Rw / 2
                    mDeltaRw = interp(fr0, 100, 125, deltaR1, deltaR2)
                Case 125 To 160
                    deltaR1 = 30 - Rw / 2
                    deltaR2 = 28 - Rw / 2
                    mDeltaRw = interp(fr0, 125, 160, deltaR1, deltaR2)
                Case 160 To 200
                    deltaR1 = 28 - Rw / 2
                    deltaR2 = -1
                    mDeltaRw = interp(fr0, 160, 200, deltaR1, deltaR2)
                Case 200 To 250
                    mDeltaRw = interp(fr0, 200, 250, -1, -3)
                Case 250 To 315
                    mDeltaRw = interp(fr0, 250, 315, -3, -5)
                Case 315 To 400
                    mDeltaRw = interp(fr0, 315, 400, -5, -7)
                Case 400 To 500
                    mDeltaRw = interp(fr0, 400, 500, -7, -9)
                Case 500 To 630
                    mDeltaRw = interp(fr0, 500, 630, -9, -10)
                Case 630 To 1600
                    mDeltaRw = -10
                ' Above 1600 the index is a fixed -5.
                Case Else
                    mDeltaRw = -5
            End Select
            ' Below 200 a reduction that came out negative is raised to 0; from 200 up negative
            ' values stand.
            If fr0 < 200 Then
                If mDeltaRw < 0 Then mDeltaRw = 0
            End If
        Else
            '
            '#### ISO 717/2
            '
            Select Case fr0
                ' Example: fr0 71.6 with Rw 40 gives 35 - 20 = 15; fr0 100 lands in the next band
                ' and gives 32 - 20 = 12.
                Case 0 To 80
                    mDeltaRw = 35 - Rw / 2
                Case 80 To 125
                    mDeltaRw = 32 - Rw / 2
                Case 125 To 200
                    mDeltaRw = 28 - Rw / 2
                Case 200 To 250
                    mDeltaRw = -2
                Case 250 To 315
                    mDeltaRw = -4
                Case 315 To 400
                    mDeltaRw = -6
                Case 400 To 500
                    mDeltaRw = -8
                Case 500 To 1600
                    mDeltaRw = -10
                Case Else
                    mDeltaRw = -5
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Produces Rw from mass with the coefficients set by formRw.
    ''' </summary>
    Private Sub calcRw()
        ' Without mass a calculated Rw is cleared, while a manual one (selector 0) is kept.
        If mMassaSup = 0 Then
            If mFormRw > 0 Then
                mRw = 0
            End If
            Exit Sub
        End If

        Select Case mFormRw
            ' Manual entry: mRw is left as assigned.
            Case 0

            ' Example: mc1 20, mc0 -10, 200 kg/m2 and thickness 0.5 give 20 * log10(100) - 10 =
            ' 30. A zero thickness reports 0 rather than a log of 0.
            Case 14
                If mSpessD = 0 Then
                    mRw = 0
                Else
                    mRw = mc1 * Math.Log10(mMassaSup * mSpessD) + mc0
                End If
            Case 18, 19
                ' spessE is added to Rw as it stands, not through a logarithm. A thickness of 0
                ' is reported as Rw 0, as in type 14.
                If mSpessD = 0 Then
                    mRw = 0
                Else
                    ' Example for 18: 100 kg/m2, spessD 0.1, spessE 2 give 40 - 10 + 2 + 5 = 37.
                    mRw = mc1 * Math.Log10(mMassaSup) + 10 * Math.Log10(mSpessD) + mSpessE + mc0
                End If
            Case Else
                ' Example for selector 3: 37.5 * log10(200) - 42 ≈ 44.3 with 200 kg/m2.
                mRw = mc1 * Math.Log10(mMassaSup) + mc0
        End Select

    End Sub
End Class
