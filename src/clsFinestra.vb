' Models one window type for heat-loss and solar-gain calculations. Geometry and counts per
' orientation give the glazed, panel and frame areas. SQLite tables supply the glazing U and g and
' the monthly Fw factors, and calcU combines these with joint psi values into the window U.
' Setters cascade: glazing inputs call calcUg or calcPsi, and area inputs call calcU when tipoDato
' is at least 1. calcU always ends in calcUcorr, which folds in the shutter resistance from oscur.
' The SQLite connection and ombre exist only when a climate is passed to the constructor, so
' calcFw, calcUg and Asol need one.
Partial Public Class clsFinestra
    Public descr As String
    ''' <summary>
    ''' At 1 or more, area, Ff and geometry changes recompute U. Only at exactly 1 does a pane-count
    ''' change also reload Ug and g.
    ''' </summary>
    Dim mTipoDato As Byte
    Dim mArea As Double
    ''' <summary>
    ''' Window counts per orientation index 0..8. mAreaTot is mArea times their sum and mNrTot is
    ''' their plain sum.
    ''' </summary>
    Dim mNr(8) As Integer
    Dim mNrTot As Integer
    Dim mAreaTot As Double
    ''' <summary>
    ''' Frame fraction of the unit area. It starts at 0.2, and calcArea overwrites it with 1 minus
    ''' glass area over window area once Lw and Hw are both set.
    ''' </summary>
    Dim mFf As Double = 0.2
    Dim mU As Double
    Dim mIndEps As Byte
    Dim mIndSpess As Byte
    Dim mIndGas As Byte
    Dim clima As clsClima
    Dim conn As SQLite.SQLiteConnection
    Public ombre As clsOmbre
    ''' <summary>
    ''' Frame and solar factor by orientation 0..8 and month column 1..12. The constructor fills it
    ''' with 1, and calcFw overwrites only the months that have database rows.
    ''' </summary>
    Dim mFw(8, 12) As Double
    Dim mUshut As Double
    Dim mUcorr As Double
    ''' <summary>
    ''' Weight of the shuttered U in calcUcorr; the unshuttered U gets the remaining 0.4.
    ''' </summary>
    Dim mFshut As Double = 0.6
    Public phiSol(12), phiEx(12), phiSolRif(12) As Double
    Public oscur As New clsOscur
    Public scherm As New clsScherm
    Dim mGglSh As Double
    Public telaio As clsTelaio
    Public trasp As New clsTrasp
    Public pann As clsParete
    Public giuntoTrasp As New clsGiunto
    Public giuntoPann As New clsGiunto
    Dim mTipo As Byte
    Dim mBopa As Byte
    Dim mNrAnte As Byte
    Dim mLw, mHw, mLg, mHg, mHg2 As Double

    ''' <summary>
    ''' Every geometry setter reruns calcArea, which does nothing until both Lw and Hw are non-zero,
    ''' so the dimensions can be set in any order.
    ''' </summary>
    Property Lw As Double
        Get
            Lw = mLw
        End Get
        Set(ByVal value As Double)
            mLw = value
            calcArea()
        End Set
    End Property
    Property Hw As Double
        Get
            Hw = mHw
        End Get
        Set(ByVal value As Double)
            mHw = value
            calcArea()
        End Set
    End Property
    Property Lg As Double
        Get
            Lg = mLg
        End Get
        Set(ByVal value As Double)
            mLg = value
            calcArea()
        End Set
    End Property
    Property Hg As Double
        Get
            Hg = mHg
        End Get
        Set(ByVal value As Double)
            mHg = value
            calcArea()
        End Set
    End Property
    Property Hg2 As Double
        Get
            Hg2 = mHg2
        End Get
        Set(ByVal value As Double)
            mHg2 = value
            calcArea()
        End Set
    End Property
    ReadOnly Property nrAnte As Integer
        Get
            nrAnte = mNrAnte

        End Get
    End Property
    Property tipo As Byte
        Get
            tipo = mTipo
        End Get
        Set(value As Byte)
            mTipo = value
            ' Maps tipo to the sash count: 1..4 map to themselves, 5..8 subtract 4, and 9 and
            ' above subtract 8. For example, tipo 6 gives 2 sashes and tipo 11 gives 3.
            If mTipo < 5 Then
                mNrAnte = mTipo
            ElseIf mTipo < 9 Then
                mNrAnte = mTipo - 4
            Else
                mNrAnte = mTipo - 8
            End If
            calcArea()

        End Set
    End Property


    Property bOpa As Byte
        Get
            bOpa = mBopa
        End Get
        Set(value As Byte)
            mBopa = value
            calcArea()
        End Set
    End Property
    ''' <summary>
    ''' Sets the glazing g with the screen in place. Mode 0 keeps trasp.g, mode 1 scales it by
    ''' scherm.rid, and mode 2 derives it from the screen's tau, alpha and rho and a series
    ''' conductance Ul. Mode 2 then writes the ratio back into scherm.rid, which AsolEst and Asol
    ''' use.
    ''' </summary>
    Public Sub calcGglsh()
        Dim Ul, Uout, Uin As Double
        Select Case scherm.tipoCalc
            Case 0
                mGglSh = trasp.g
            Case 1
                mGglSh = trasp.g * scherm.rid
            Case 2
                Select Case scherm.bEsterna
                    Case 1
                        Uout = 5
                        Uin = 10
                        ' calcUg leaves trasp.U at 0 when no table row matches. The glass term is
                        ' then dropped instead of dividing by zero. With U = 0, Ul = 1/(1/5 +
                        ' 1/10) ≈ 3.33.
                        If trasp.U = 0 Then
                            Ul = 1 / (1 / Uout + 1 / Uin)
                        Else
                            Ul = 1 / (1 / trasp.U + 1 / Uout + 1 / Uin)
                        End If
                        mGglSh = scherm.tau * trasp.g + scherm.alpha * Ul / Uin + scherm.tau * (1 - trasp.g) * Ul / Uout
                    Case 0
                        Uout = 30
                        If trasp.U = 0 Then
                            Ul = Uout
                        Else
                            Ul = 1 / (1 / trasp.U + 1 / Uout)
                        End If
                        mGglSh = trasp.g * (1 - trasp.g * scherm.rho - scherm.alpha * Ul / Uout)


                    Case 2
                        Uout = 3 'differenza con tipo 0
                        If trasp.U = 0 Then
                            Ul = Uout
                        Else
                            Ul = 1 / (1 / trasp.U + 1 / Uout)
                        End If
                        mGglSh = trasp.g * scherm.tau + trasp.g * (scherm.alpha + (1 - trasp.g) * scherm.rho) * Ul / Uout

                End Select
                ' A bEsterna outside 0..2 leaves mGglSh as it was, but rid is still recomputed
                ' from it. When g is 0, rid falls back to 1 to avoid dividing by zero.
                If trasp.g = 0 Then
                    scherm.rid = 1
                Else
                    scherm.rid = mGglSh / trasp.g
                End If
        End Select
    End Sub
    ReadOnly Property gGlSh As Double
        Get
            gGlSh = mGglSh
        End Get
    End Property
    ''' <summary>
    ''' Changing the pane count always reloads the Fw factors. It re-reads Ug and g only when
    ''' tipoDato is 1.
    ''' </summary>
    Property nrVetri As Byte
        Get
            nrVetri = trasp.nrVetri
        End Get
        Set(ByVal value As Byte)
            trasp.nrVetri = value
            calcFw()
            If mTipoDato = 1 Then
                calcUg()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each row for the pane count carries a month in "mese" and nine factors in columns 3..11, one
    ''' per orientation. When there are no rows, mFw keeps its earlier values.
    ''' </summary>
    Public Sub calcFw()
        Dim readData As SQLite.SQLiteDataReader
        Dim i As Integer
        Dim cmdDB As New SQLite.SQLiteCommand("SELECT * FROM Fw WHERE vetri=@vetri ORDER BY ID", conn)
        cmdDB.Parameters.AddWithValue("@vetri", trasp.nrVetri)
        readData = cmdDB.ExecuteReader()
        If readData.HasRows Then
            While readData.Read()
                For i = 0 To 8
                    mFw(i, readData("mese")) = readData(i + 3)

                Next
            End While
        End If
        readData.Close()
    End Sub
    ''' <summary>
    ''' Solar area for one orientation using month column 7. For example, rid 1, g 0.6, Fw 0.9, Ff
    ''' 0.2, area 2 and nr 3 give 1×0.6×0.9×0.8×2×3 = 2.592.
    ''' </summary>
    Public Function AsolEst(ByVal indOrient As Integer) As Double
        AsolEst = scherm.rid * trasp.g * mFw(indOrient, 7) * (1 - mFf) * mArea * mNr(indOrient)
    End Function
    ''' <summary>
    ''' ombre must recompute the shading factor for the current screen reduction before FshGl is
    ''' read. Otherwise the product uses a stale value.
    ''' </summary>
    Public Function Asol(ByVal indOrient As Integer, ByVal indMese As Integer) As Double
        ombre.calcFshGl(scherm.rid, indOrient, indMese)
        Asol = ombre.FshGl(indOrient, indMese) * trasp.g * mFw(indOrient, indMese) * (1 - mFf) * mArea * mNr(indOrient)
    End Function
    ''' <summary>
    ''' Same product as Asol, but with the screen's reference reduction and the reference shading
    ''' table.
    ''' </summary>
    Public Function AsolRif(ByVal indOrient As Integer, ByVal indMese As Integer) As Double
        ombre.calcFshGlRif(scherm.ridRif, indOrient, indMese)
        AsolRif = ombre.FshGlRif(indOrient, indMese) * trasp.g * mFw(indOrient, indMese) * (1 - mFf) * mArea * mNr(indOrient)
    End Function
    Property eps As Double
        Get
            eps = trasp.epsEst
        End Get
        Set(ByVal value As Double)
            trasp.epsEst = value
        End Set
    End Property


    ''' <summary>
    ''' Setting one count rebuilds both totals across all nine orientations. An index outside 0..8
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Default Property nr(ByVal Index As Integer) As Integer
        Get
            nr = mNr(Index)
        End Get
        Set(ByVal value As Integer)
            Dim i As Integer
            mNr(Index) = value
            mAreaTot = 0
            mNrTot = 0
            For i = 0 To 8
                mAreaTot += mArea * mNr(i)
                mNrTot += mNr(i)
            Next
        End Set
    End Property
    ''' <summary>
    ''' Direct area entry splits the area into frame and glass by the current Ff instead of by
    ''' dimensions. calcArea is not run here, and it returns early while Lw or Hw is 0, so this area
    ''' is kept.
    ''' </summary>
    Property area As Double
        Get
            area = mArea
        End Get
        Set(ByVal value As Double)
            Dim i As Integer
            mArea = value
            mAreaTot = 0
            For i = 0 To 8
                mAreaTot += mArea * mNr(i)
            Next
            telaio.area = mFf * mArea
            trasp.area = (1 - Ff) * area
            If mTipoDato >= 1 Then
                calcU()
            End If
        End Set
    End Property
    ReadOnly Property areaTot() As Double
        Get
            areaTot = mAreaTot
        End Get
    End Property
    ReadOnly Property nrTot As Integer
        Get
            nrTot = mNrTot
        End Get
    End Property
    ''' <summary>
    ''' With bSempl 1, psi comes from the emissivity index and frame material, and U is recomputed.
    ''' Otherwise psi depends on how many panes have a face with emissivity ≤ 0.8, on material and
    ''' on bMiglio, and U is not recomputed. A single pane always gives psi 0.
    ''' </summary>
    Public Sub calcPsi(ByVal bSempl As Byte)
        Dim numVetriTratt, j As Integer
        If bSempl = 1 Then
            If trasp.nrVetri < 2 Then
                giuntoTrasp.psi = 0
            Else
                If mIndEps = 0 Then
                    ' A material index outside 1..7 leaves psi unchanged.
                    Select Case telaio.indMat
                        Case 1, 2, 3, 4, 5
                            giuntoTrasp.psi = 0.04
                        Case 7
                            giuntoTrasp.psi = 0.06
                        Case 6
                            giuntoTrasp.psi = 0
                    End Select
                Else
                    Select Case telaio.indMat
                        Case 1, 2, 3, 4, 5
                            giuntoTrasp.psi = 0.06
                        Case 7
                            giuntoTrasp.psi = 0.08
                        Case 6
                            giuntoTrasp.psi = 0.02
                    End Select
                End If
            End If
            calcU()
        Else
            If trasp.nrVetri < 2 Then
                giuntoTrasp.psi = 0
            Else
                ' Only the inner face of pane 1 and the outer face of the last pane count; middle
                ' panes count if either face qualifies. For example, 3 panes with only pane 1
                ' treated give 3 − 1 = 2 > 1, so material 7 without bMiglio gets 0.08.
                numVetriTratt = 0
                If trasp(1).epsInt <= 0.8 Then
                    numVetriTratt += 1
                End If
                For j = 2 To trasp.nrVetri
                    If j = trasp.nrVetri Then
                        If trasp(j).epsEst <= 0.8 Then
                            numVetriTratt += 1
                        End If
                    Else
                        If trasp(j).epsInt <= 0.8 Or trasp(j).epsEst <= 0.8 Then
                            numVetriTratt += 1
                        End If
                    End If
                Next
                If trasp.nrVetri - numVetriTratt > 1 Then
                    Select Case telaio.indMat
                        Case 6
                            If giuntoTrasp.bMiglio = 1 Then
                                giuntoTrasp.psi = 0.01
                            Else
                                giuntoTrasp.psi = 0.02
                            End If
                        Case 7
                            If giuntoTrasp.bMiglio = 1 Then
                                giuntoTrasp.psi = 0.06
                            Else
                                giuntoTrasp.psi = 0.08
                            End If
                        Case Else
                            If giuntoTrasp.bMiglio = 1 Then
                                giuntoTrasp.psi = 0.05
                            Else
                                giuntoTrasp.psi = 0.06
                            End If
                    End Select
                Else
                    Select Case telaio.indMat
                        Case 6
                            If giuntoTrasp.bMiglio = 1 Then
                                giuntoTrasp.psi = 0.04
                            Else
                                giuntoTrasp.psi = 0.05
                            End If
                        Case 7
                            If giuntoTrasp.bMiglio = 1 Then
                                giuntoTrasp.psi = 0.08
                            Else
                                giuntoTrasp.psi = 0.11
                            End If
                        Case Else
                            If giuntoTrasp.bMiglio = 1 Then
                                giuntoTrasp.psi = 0.06
                            Else
                                giuntoTrasp.psi = 0.08
                            End If

                    End Select

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Area-weighted U plus joint losses. For example, glass 1.6 m² at 1.1, frame 0.4 at 2.0, no
    ''' panel and a 5.2 m joint at psi 0.06 give (1.76 + 0.8 + 0.312)/2 ≈ 1.436.
    ''' </summary>
    Public Sub calcU()
        If mArea = 0 Then
            mU = 0
        Else
            mU = (trasp.area * trasp.U + pann.areaTot * pann.U + telaio.area * telaio.U +
            giuntoTrasp.lungh * giuntoTrasp.psi + giuntoPann.lungh * giuntoPann.psi) / mArea
        End If
        calcUcorr()
    End Sub
    Property Ff As Double
        Get
            Ff = mFf
        End Get
        Set(ByVal value As Double)
            ' Re-splits the current area by the new fraction; the dimensions are not consulted.
            mFf = value
            trasp.area = (1 - mFf) * mArea
            telaio.area = mFf * mArea
            If mTipoDato >= 1 Then
                calcU()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Lets U be entered directly; only Ucorr is recomputed from it.
    ''' </summary>
    Property U As Double
        Get
            U = mU
        End Get
        Set(ByVal value As Double)
            mU = value
            calcUcorr()
        End Set
    End Property
    Property indEps As Byte
        Get
            indEps = mIndEps
        End Get
        Set(ByVal value As Byte)
            mIndEps = value
            ' An index outside 0..4 keeps the previous emissivity but still reloads Ug and reruns
            ' calcPsi(1), which recomputes U.
            Select Case mIndEps
                Case 0
                    trasp.epsEst = 0.837
                Case 1
                    trasp.epsEst = 0.2
                Case 2
                    trasp.epsEst = 0.15
                Case 3
                    trasp.epsEst = 0.1
                Case 4
                    trasp.epsEst = 0.05
            End Select
            calcUg()
            calcPsi(1)
        End Set
    End Property
    Property indSpess As Byte
        Get
            indSpess = mIndSpess
        End Get
        Set(ByVal value As Byte)
            mIndSpess = value
            calcUg()
        End Set
    End Property
    Property indGas As Byte
        Get
            indGas = mIndGas
        End Get
        Set(ByVal value As Byte)
            mIndGas = value
            calcUg()
        End Set
    End Property
    ''' <summary>
    ''' Looks up the row for pane count, emissivity index and thickness index. The U column is
    ''' offset 4 by the gas index, and g is read from "G". Only the first matching row is read, and
    ''' no match sets both U and g to 0.
    ''' </summary>
    Private Sub calcUg()
        Dim cmdDB As New SQLite.SQLiteCommand
        Dim readData As SQLite.SQLiteDataReader
        With cmdDB
            .Connection = conn
            .CommandText = "SELECT * FROM Ug WHERE nrVetri = @nrVetri AND emiss = @emiss AND spess = @spess"
            .Parameters.AddWithValue("@nrVetri", trasp.nrVetri)
            .Parameters.AddWithValue("@emiss", mIndEps)
            .Parameters.AddWithValue("@spess", mIndSpess)
            readData = cmdDB.ExecuteReader()
        End With
        If readData.HasRows Then
            readData.Read()
            trasp.U = readData(mIndGas + 4)
            trasp.g = readData("G")
        Else
            trasp.U = 0
            trasp.g = 0
        End If
        readData.Close()
    End Sub
    ''' <summary>
    ''' Adds the shutter resistance in series and blends the result with the open U. For example, U
    ''' 2 and DeltaR 0.16 give Ushut = 1/(0.5 + 0.16) ≈ 1.515, so Ucorr = 0.6×1.515 + 0.4×2 ≈ 1.709.
    ''' When U is 0, Ucorr is 0 and Ushut is left unchanged.
    ''' </summary>
    Public Sub calcUcorr()
        If mU = 0 Then
            mUcorr = 0
        Else
            mUshut = 1 / (1 / mU + oscur.DeltaR)
            mUcorr = mFshut * mUshut + (1 - mFshut) * mU
        End If
    End Sub
    ReadOnly Property fshut As Double
        Get
            fshut = mFshut
        End Get
    End Property
    ReadOnly Property Ushut As Double
        Get
            Ushut = mUshut
        End Get
    End Property

    ReadOnly Property Ucorr As Double
        Get
            Ucorr = mUcorr
        End Get
    End Property
    Public Sub New(ByRef cli As clsClima)
        Dim nr, nCol As Integer
        ' Without a climate only the panel is created. conn, clima and ombre stay Nothing.
        If cli Is Nothing Then pann = New clsParete(Nothing) Else clima = cli : conn = clima.conn : ombre = New clsOmbre(clima) : pann = New clsParete(clima)
        telaio = New clsTelaio
        For nCol = 1 To 12
            For nr = 0 To 8
                mFw(nr, nCol) = 1
            Next
        Next
    End Sub
    ''' <summary>
    ''' The frame shares the same data mode, so its own calculations follow this setting.
    ''' </summary>
    Property tipoDato As Byte
        Get
            tipoDato = mTipoDato
        End Get
        Set(value As Byte)
            mTipoDato = value
            telaio.tipoDato = mTipoDato
        End Set
    End Property
End Class
