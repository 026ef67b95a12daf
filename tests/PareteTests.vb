Imports System.Numerics
Imports it.zenvozo.base
Imports Xunit

Public Class PareteTests
    Private Const R As Double = 0.25 / 0.25 + 0.08 / 0.035

    <Fact>
    Public Sub TrasmittanzaResistenzeSpessoreEMasse()
        Dim par = Parete(Nothing)
        Assert.Equal(1 / (0.13 + R + 0.04), par.U, 9)
        Assert.Equal(0.33, par.spess, 9)
        Assert.Equal(200 + 2.4, par.massaSup, 9)
        Assert.Equal(202.4, par.massaSupInt, 9)
        ' A floor (orient 0) takes Rsi 0.10; towards an unheated space (bSupE 0) Rse equals Rsi.
        par.orient = 0
        Assert.Equal(1 / (0.1 + R + 0.04), par.U, 9)
        par.bSupE = 0
        Assert.Equal(1 / (0.1 + R + 0.1), par.U, 9)
        par.indPte = 2
        Assert.Equal(1.15, par.fPte, 12)
        par(0) = 10
        par(3) = 5
        Assert.Equal(15, par.areaTot)
        Assert.False(par.bSalvato)
    End Sub

    <Fact>
    Public Sub StratiVentilati()
        Dim par As New clsParete(Nothing)
        Dim aria As New clsMateriale With {.cat = "INA", .areaVent = 2000, .vent = 2}
        aria.spess = 0.04
        par.materiali.Add(Strato("MUR", "Rivestimento", 0.03, 1, 2000, 1000))
        par.materiali.Add(aria)
        par.materiali.Add(Strato("ISO", "Isolante", 0.1, 0.04, 30, 1450))
        par.calcTot()
        ' A strongly ventilated gap drops the outer layers and the outer surface resistance.
        Assert.Equal(2, par.bVent)
        Assert.Equal(1 / (0.13 + aria.Res + 2.5), par.U, 9)
        ' A weakly ventilated gap under 500 mm² is taken as still air.
        aria.areaVent = 300
        aria.vent = 1
        par.calcTot()
        Assert.Equal(0, aria.vent)
        Assert.Equal(1 / (0.13 + 0.03 + aria.Res + 2.5 + 0.04), par.U, 9)
    End Sub

    Private Shared Function ParetePocoVentilata(ByVal esterno As clsMateriale, ByVal areaVent As Double) As clsParete
        Dim par As New clsParete(Nothing)
        Dim aria As New clsMateriale With {.cat = "INA", .areaVent = areaVent, .vent = 1}
        aria.spess = 0.04
        par.materiali.Add(esterno)
        par.materiali.Add(aria)
        par.materiali.Add(Strato("ISO", "Isolante", 0.08, 0.035, 30, 1450))
        par.materiali.Add(Strato("INT", "Intonaco", 0.015, 0.7, 1400, 1000))
        par.calcTot()
        Return par
    End Function

    <Fact>
    Public Sub StratoDebolmenteVentilato()
        ' Behind a thick leaf the first form is negative: the retry makes the air layer the cut,
        ' and the total is the same as the first form's, with w = (1500 − 1400)/1000.
        Dim par = ParetePocoVentilata(Strato("MUR", "Muratura", 0.12, 0.3, 1800, 840), 1400)
        Dim aria = par.materiali(1)
        Assert.Equal(2, par.bVent)
        Dim w As Double = 0.1
        Assert.Equal(1 / (0.13 + w * (0.04 + 0.4 + aria.resInterc(10, 1, 0)) + (1 - w) * aria.resInterc(10, 1, 2) + 0.08 / 0.035 + 0.015 / 0.7), par.U, 9)
        Assert.Equal(0.3808, par.U, 4)
        Assert.Equal(1 / (0.074 + w * (0.125 + 0.4 + aria.resInterc(27, 1, 0)) + (1 - w) * aria.resInterc(27, 1, 2) + 0.08 / 0.035 + 0.015 / 0.7), par.Uest, 9)
        ' Behind thin cladding there is no cut; the summer total adds the layer's summer value.
        par = ParetePocoVentilata(Strato("RIV", "Rivestimento", 0.02, 0.5, 1800, 840), 1000)
        Assert.Equal(0, par.bVent)
        Assert.Equal(0.3789, par.U, 4)
        Assert.Equal(0.3837, par.Uest, 4)
    End Sub

    <Fact>
    Public Sub EstateSegueLaFormaDellInverno()
        ' With no cut, the summer value is the first form even when it is negative.
        Dim par = ParetePocoVentilata(Strato("RIV", "Rivestimento", 0.02, 0.5, 1800, 840), 1400)
        Assert.Equal(0, par.bVent)
        Assert.Equal(0.3959, par.Uest, 4)
        ' At the winter cut, the summer value is the retry, the resistance from outside to the layer.
        par = ParetePocoVentilata(Strato("RIV", "Rivestimento", 0.02, 0.2, 1800, 840), 1400)
        par.bSupE = 2
        par.orient = 0
        Assert.Equal(2, par.bVent)
        Assert.Equal(0.3776, par.Uest, 4)
    End Sub

    <Fact>
    Public Sub ControterraRiceveUeSpessore()
        Dim par = Parete(Nothing)
        par.bSupE = 2
        Assert.Equal(par.U, par.condSup.controTerra.Umuro, 12)
        Assert.Equal(0.33, par.condSup.controTerra.spess, 12)
        ' Changing the orientation clears the stored values and stores the floor U.
        par.orient = 0
        Assert.Equal(0, par.condSup.controTerra.Umuro)
        Assert.Equal(par.U, par.condSup.controTerra.Upav, 12)
    End Sub

    ''' <summary>
    ''' Z12 of Zse·Z1·Z2·Zsi, each layer [[cosh ξ(1+i), −δ sinh ξ(1+i)/(λ(1+i))], ...] as in ISO 13786.
    ''' </summary>
    Private Shared Function Z12(ByVal strati As IEnumerable(Of Double()), ByVal Rsi As Double, ByVal Rse As Double) As Complex
        Dim m(,) As Complex = {{1, -Rse}, {0, 1}}
        For Each s In strati.Concat({New Double() {Rsi}})
            Dim l(,) As Complex
            If s.Length = 1 Then
                l = {{1, -s(0)}, {0, 1}}
            Else
                Dim delta As Double = Math.Sqrt(s(1) * 86400 / (Math.PI * s(2) * s(3)))
                Dim z As Complex = New Complex(1, 1) * (s(0) / delta)
                l = {{Complex.Cosh(z), -delta / (s(1) * New Complex(1, 1)) * Complex.Sinh(z)},
                     {-s(1) * New Complex(1, 1) / delta * Complex.Sinh(z), Complex.Cosh(z)}}
            End If
            m = {{m(0, 0) * l(0, 0) + m(0, 1) * l(1, 0), m(0, 0) * l(0, 1) + m(0, 1) * l(1, 1)},
                 {m(1, 0) * l(0, 0) + m(1, 1) * l(1, 0), m(1, 0) * l(0, 1) + m(1, 1) * l(1, 1)}}
        Next
        Return m(0, 1)
    End Function

    <Fact>
    Public Sub ProprietaPeriodiche()
        Dim par = Parete(Nothing)
        par.calcF()
        Dim z = Z12({New Double() {0.25, 0.25, 800, 840}, New Double() {0.08, 0.035, 30, 1450}}, 0.13, 0.04)
        Assert.Equal(1 / z.Magnitude, par.Yie, 9)
        Assert.Equal(1 / z.Magnitude / par.U, par.f, 9)
        ' The summer decrement factor is taken on the summer U.
        Assert.Equal(par.YieEst / par.Uest, par.Fest, 9)
        Assert.Equal(12 / Math.PI * ((Complex.Negate(z).Phase + 2 * Math.PI) Mod (2 * Math.PI)), par.phi, 9)
        Assert.True(par.chiInt > 0 And par.chiEst > 0)
        ' A wall without U has no periodic results.
        Dim vuota As New clsParete(Nothing)
        vuota.calcF()
        Assert.Equal(0, vuota.Yie)
    End Sub

    <Fact>
    Public Sub ApportiSolari()
        zenvozoRif.defUrif("E")
        Dim par = Parete(Nothing)
        par(1) = 10
        Assert.Equal(0.6 * 10 * par.U * 0.04, par.Asol(1), 12)
        Assert.Equal(0.6 * 10 * 0.3 * 0.04, par.AsolRif(1, 0), 12)
        Assert.Equal(0.6 * 10 * 0.26 * 0.04, par.AsolClass(1), 12)
        ' A dark roof reads the horizontal reference column.
        par.indCol = 3
        par.orient = 0
        Assert.Equal(0.9 * 10 * 0.25 * par.Rse, par.AsolRif(1, 0), 12)
    End Sub

    <Fact>
    Public Sub CondensazioneSuperficialeEMuffa()
        ' A climate without a place: January, February and December heated at 20 °C, outside 0 °C
        ' with no vapour, so class 3 adds 810 Pa inside.
        Dim par = Parete(New clsClima(Nothing))
        Dim cs = par.condSup
        Assert.Equal(20, cs.Ti(1))
        Assert.Equal(810, cs.Pi(1), 9)
        Dim f80 As Double = zenvozoUtil.invPressSat(810 / 0.8) / 20
        Assert.Equal(f80, cs.fRsiMax80, 9)
        Assert.Equal(1, cs.IndMese80)
        Assert.Equal(0.25 / (1 - f80), cs.ResMin80, 9)
        Assert.Equal(0.25 / (1 - zenvozoUtil.invPressSat(810) / 20), cs.ResMin100, 9)
        par.verCondSup()
        Assert.Equal(0, par.bMuffaSup)
        Assert.Equal(0, par.bCondSup)
        ' 20 cm of bare concrete (R 0.37) is at risk of mould but not of condensation.
        par.materiali.Clear()
        par.materiali.Add(Strato("CLS", "Calcestruzzo", 0.2, 1, 2400, 880))
        par.calcTot()
        par.verCondSup()
        Assert.Equal(1, par.bMuffaSup)
        Assert.Equal(0, par.bCondSup)
        ' Humidity class 5 raises the excess to 1360 Pa.
        cs.indClass = 5
        Assert.Equal(1360, cs.Pi(1), 9)
    End Sub
End Class
