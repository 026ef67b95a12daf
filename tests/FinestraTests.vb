Imports it.zenvozo.base
Imports Xunit

Public Class FinestraTests

    Private Shared Function Vetro(ByVal spess As Double) As clsVetro
        Dim v As New clsVetro With {.tau = 0.8, .rho = 0.1}
        v.spess = spess
        Return v
    End Function

    <Fact>
    Public Sub VetrocameraUgEG()
        ' 4-16-4 with air: the gap conducts 1.035·λ/s by convection and radiates 4σT³/(2/0.837 − 1),
        ' so R gap 0.1882 and Ug = 1/(0.1882 + 0.04 + 0.13 + 0.008).
        Dim tr As New clsTrasp
        tr.nrVetri = 2
        tr(1) = Vetro(0.004)
        tr(2) = Vetro(0.004)
        tr.intGas(1).IDgas = 1
        tr.intGas(1).spess = 0.016
        tr.calcU()
        Assert.Equal(0.1882, tr.intGas(1).R, 4)
        Assert.Equal(2.731, tr.U, 3)
        ' τ = 0.64/0.99, plus the share of the absorbed light that flows inwards.
        Assert.Equal(0.64 / 0.99, tr.tau, 9)
        Assert.Equal(0.7104, tr.g, 4)
        Assert.Equal("Intercapedine con aria", tr.intGas(1).descr)
        ' Argon conducts less.
        Dim uAria As Double = tr.U
        tr.intGas(1).IDgas = 2
        tr.calcU()
        Assert.True(tr.U < uAria)
    End Sub

    <Fact>
    Public Sub VetroSingoloEUgDatoDaFuori()
        Dim tr As New clsTrasp
        tr(1) = Vetro(0.004)
        tr.calcU()
        Assert.Equal(1 / (0.04 + 0.13 + 0.004), tr.U, 9)
        Assert.Equal(0.8 + 0.1 * 0.04 / 0.17, tr.g, 9)
        ' With bCalcU 0 the U set from outside is kept.
        tr.bCalcU = 0
        tr.U = 3
        tr.incl = 0
        Assert.Equal(3, tr.U)
        Assert.Equal(0.1, tr.Rsi)
    End Sub

    <Fact>
    Public Sub TelaioTabellatoEMetallico()
        Dim tel As New clsTelaio
        tel.indMat = 5
        tel.tipoMat = 2
        Assert.Equal(1.8, tel.U)
        Assert.Equal("Legno tenero", tel.nome)
        ' Tabulated values don't follow the thickness or the areas.
        tel.spess = 0.07
        Assert.Equal(1.8, tel.U)
        tel.Afe = 1
        Assert.Equal(1.8, tel.U)
        ' Metal with a 20 mm thermal break: the quadratic fit of the table (0.191 m²K/W) in series
        ' with the surface resistances.
        tel.tipoDato = 2
        tel.indMat = 7
        tel.spess = 0.02
        Assert.InRange(tel.U, 2.74, 2.78)
        Dim Ut As Double = 1 / tel.U - 0.17
        ' A developed inner area twice the projected one halves the inner surface resistance.
        tel.area = 1
        tel.Afdi = 2
        Assert.Equal(1 / (0.13 / 2 + Ut + 0.04), tel.U, 9)
        tel.descr = "Alluminio"
        Dim copia = tel.clone()
        Assert.Equal(tel.U, copia.U)
        ' The copy keeps the fits and the description.
        copia.Afdi = 2
        Assert.Equal(tel.U, copia.U, 9)
        Assert.Equal("Alluminio", copia.descr)
    End Sub

    <Fact>
    Public Sub GeometriaDaDimensioniEAnte()
        Dim fin As New clsFinestra(Nothing)
        fin.tipoDato = 1
        fin.telaio.indMat = 5
        fin.telaio.tipoMat = 2
        fin.trasp.U = 1.1
        fin.giuntoTrasp.psi = 0.06
        fin.tipo = 2
        fin.Lw = 1.2
        fin.Hw = 1.5
        fin.Lg = 0.45
        fin.Hg = 1.25
        Assert.Equal(2, fin.nrAnte)
        Assert.Equal(1.8, fin.area, 9)
        Assert.Equal(1.125, fin.trasp.area, 9)
        Assert.Equal(0.675, fin.telaio.area, 9)
        Assert.Equal(0.375, fin.Ff, 9)
        Assert.Equal(6.8, fin.giuntoTrasp.lungh, 9)
        Assert.Equal((1.125 * 1.1 + 0.675 * 1.8 + 6.8 * 0.06) / 1.8, fin.U, 9)
        ' With a panel under the glass of each sash (bOpa 1).
        fin.Hg2 = 0.2
        fin.bOpa = 1
        Assert.Equal(0.18, fin.pann.area(0), 9)
        Assert.Equal(1.8 - 1.125 - 0.18, fin.telaio.area, 9)
        Assert.Equal(2 * 2 * (0.45 + 0.2), fin.giuntoPann.lungh, 9)
        ' Ff is the share that isn't glass, so the solar gains count the glass alone.
        Assert.Equal(1.125, (1 - fin.Ff) * fin.area, 9)
        fin.trasp.g = 0.6
        fin.nr(1) = 1
        Assert.Equal(0.6 * 1.125, fin.AsolEst(1), 9)
        ' A window entered by its area keeps it while Lw or Hw is 0.
        Dim perArea As New clsFinestra(Nothing)
        perArea.area = 2
        perArea.tipo = 1
        perArea.Lg = 1
        Assert.Equal(2, perArea.area)
        Assert.Equal(1.6, perArea.trasp.area, 9)
    End Sub

    <Fact>
    Public Sub UwPsiEChiusura()
        Dim fin As New clsFinestra(Nothing)
        fin.tipoDato = 1
        fin.area = 2
        fin.trasp.U = 1.1
        fin.telaio.indMat = 5
        fin.telaio.tipoMat = 2
        fin.giuntoTrasp.lungh = 6
        fin.trasp.nrVetri = 2
        fin.calcPsi(1)
        Assert.Equal(0.04, fin.giuntoTrasp.psi)
        Assert.Equal((1.6 * 1.1 + 0.4 * 1.8 + 6 * 0.04) / 2, fin.U, 9)
        ' A shutter of type 2 with high permeability adds 0.22 m²K/W for 60 % of the time.
        fin.oscur.tipoTapp = 2
        fin.oscur.perm = 3
        fin.calcUcorr()
        Dim uShut As Double = 1 / (1 / fin.U + 0.22)
        Assert.Equal(uShut, fin.Ushut, 9)
        Assert.Equal(0.6 * uShut + 0.4 * fin.U, fin.Ucorr, 9)
        Assert.Equal(0.22, fin.oscur.clone().DeltaR)
    End Sub

    <Fact>
    Public Sub PsiDalleEmissivitaDeiVetri()
        Dim fin As New clsFinestra(Nothing)
        fin.telaio.indMat = 5
        fin.trasp.nrVetri = 2
        ' Uncoated double glazing takes the lower value.
        fin.calcPsi(0)
        Assert.Equal(0.06, fin.giuntoTrasp.psi)
        ' A low-e coating on the inner pane's face towards the gap takes the higher one.
        fin.trasp(2).epsEst = 0.1
        fin.calcPsi(0)
        Assert.Equal(0.08, fin.giuntoTrasp.psi)
        fin.giuntoTrasp.bMiglio = 1
        fin.calcPsi(0)
        Assert.Equal(0.06, fin.giuntoTrasp.psi)
        fin.trasp.nrVetri = 1
        fin.calcPsi(0)
        Assert.Equal(0, fin.giuntoTrasp.psi)
    End Sub

    <Fact>
    Public Sub GSchermatoDalleTende()
        Dim fin As New clsFinestra(Nothing)
        fin.trasp.U = 1.1
        fin.trasp.g = 0.6
        ' An external roller shutter, opaque: rid 0.1 from the table.
        fin.scherm.tipo = 1
        fin.scherm.bTrasm = 1
        fin.scherm.bEsterna = 1
        fin.calcGglsh()
        Assert.Equal(0.06, fin.gGlSh, 9)
        ' From the optics of an external aluminium screen (tau 0.2, rho 0.6).
        fin.scherm.tipoCalc = 2
        fin.scherm.tipo = 0
        fin.scherm.bTrasm = 2
        fin.calcGglsh()
        Assert.Equal(0.2, fin.scherm.alpha, 9)
        Dim Ul As Double = 1 / (1 / 1.1 + 1 / 5 + 1 / 10)
        Assert.Equal(0.2 * 0.6 + 0.2 * Ul / 10 + 0.2 * 0.4 * Ul / 5, fin.gGlSh, 9)
        Assert.Equal(fin.gGlSh / 0.6, fin.scherm.rid, 9)
        ' Integrated in the glazing, with no glazing U: the surface term alone, Ul = 3.
        fin.scherm.bEsterna = 2
        fin.trasp.U = 0
        fin.calcGglsh()
        Assert.Equal(0.6 * 0.2 + 0.6 * (0.2 + 0.4 * 0.6), fin.gGlSh, 9)
        ' tipoCalc 0 means no shading.
        fin.scherm.tipoCalc = 0
        fin.calcGglsh()
        Assert.Equal(0.6, fin.gGlSh)
        Assert.Equal(1, fin.scherm.rid)
        ' A copy keeps the method chosen after the type, and the reference reduction.
        fin.scherm.tipo = 1
        fin.scherm.tipoCalc = 0
        fin.scherm.ridRif = 0.5
        Dim copia = fin.scherm.clone()
        Assert.Equal(0, copia.tipoCalc)
        Assert.Equal(0.5, copia.ridRif)
    End Sub
End Class

<Collection("DB")>
Public Class FinestraDBTests

    <Fact>
    Public Sub UgEGTabellatiEFattoriFw()
        Dim fin As New clsFinestra(New clsClima(zenvozoIO.conn))
        fin.tipoDato = 1
        fin.area = 2
        fin.nr(1) = 3
        fin.nrVetri = 2
        fin.indSpess = 2
        fin.indGas = 1
        fin.indEps = 1
        ' Row (2 panes, emissivity 1, thickness 2): argon is the column after air.
        Assert.Equal(0.2, fin.eps)
        Assert.Equal(1.4, fin.trasp.U)
        Assert.Equal(0.6, fin.trasp.g)
        Assert.Equal(3, fin.nrTot)
        ' July factor 0.9 for two panes.
        Assert.Equal(0.6 * 0.9 * 0.8 * 2 * 3, fin.AsolEst(1), 9)
        ' No matching row gives U and g 0.
        fin.indSpess = 3
        Assert.Equal(0, fin.trasp.U)
        Assert.Equal(0, fin.trasp.g)
    End Sub

    <Fact>
    Public Sub ApportiSolariDellaFinestra()
        Dim fin As New clsFinestra(New clsClima(zenvozoIO.conn))
        fin.area = 2
        fin.nr(1) = 1
        fin.trasp.g = 0.6
        fin.scherm.rid = 0.3
        ' 60 % of the glass shaded with rid 0.3 (fshwith), Fw 1 until calcFw reads the table.
        Assert.Equal(0.58 * 0.6 * 0.8 * 2, fin.Asol(1, 7), 9)
        Assert.Equal(0.6 * 0.8 * 2, fin.AsolRif(1, 7), 9)
        Assert.Equal(0.3 * 0.6 * 0.8 * 2, fin.AsolEst(1), 9)
    End Sub

    <Fact>
    Public Sub PortaCiecaConTendaSalvataERiletta()
        Dim fin As New clsFinestra(New clsClima(zenvozoIO.conn))
        fin.descr = "Porta cieca"
        fin.trasp.g = 0.6
        fin.nr(1) = 1
        fin.tipo = 1
        fin.bOpa = 2
        fin.Lw = 1
        fin.Hw = 2.2
        fin.Lg = 0.8
        fin.Hg2 = 1.9
        ' No glass, so no solar gain.
        Assert.Equal(0, fin.Asol(1, 7), 9)
        ' tipo and bTrasm set the shade's optics, then tau and rho set by hand.
        fin.scherm.tipoCalc = 2
        fin.scherm.bEsterna = 1
        fin.scherm.tipo = 1
        fin.scherm.bTrasm = 2
        fin.scherm.tau = 0.15
        fin.scherm.rho = 0.55
        zenvozoIO.salvaFinestra(zenvozoIO.connUte, fin, 901)
        Dim letta As New clsFinestra(New clsClima(zenvozoIO.conn))
        zenvozoIO.apriFinestra(letta, 901, zenvozoIO.connUte)
        Assert.Equal(0, letta.trasp.area, 9)
        Assert.Equal(0.15, letta.scherm.tau, 9)
        Assert.Equal(0.55, letta.scherm.rho, 9)
    End Sub
End Class
