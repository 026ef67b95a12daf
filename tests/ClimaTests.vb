Imports it.zenvozo.base
Imports Xunit

<Collection("DB")>
Public Class ClimaTests

    Private Shared Function ClimaZA() As clsClima
        Dim clima As New clsClima(zenvozoIO.conn)
        clima.indNorma = 0
        clima.sigla = "ZA"
        Return clima
    End Function

    <Fact>
    Public Sub ProvinciaNorma0DalDatabase()
        Dim clima = ClimaZA()
        Assert.Equal("Provincia A", clima.prov)
        For m As Integer = 1 To 12
            Assert.Equal(DatiClima.TeZA(m - 1), clima.Te(m), 9)
        Next
        Assert.Equal(2300, clima.GG, 9)
        Assert.Equal("E", clima.zc)
        Assert.Equal(44.5, clima.lat, 9)
    End Sub

    <Fact>
    Public Sub ComuneEAltitudineCorreggonoGradiGiornoETemperature()
        Dim clima = ClimaZA()
        clima.IDcomune = 9001
        Assert.Equal("Borgo", clima.comune)
        Assert.Equal(2500, clima.GG, 9)
        Assert.Equal(2 - 300 / 178, clima.Te(1), 9)
        Assert.Equal(-5 - 300 / 178, clima.Tprog, 9)
        ' 1.82 degree-days per metre above the town.
        clima.alt = 500
        Assert.Equal(2500 + 182, clima.GG, 9)
        Assert.Equal(2 - 400 / 178, clima.Te(1), 9)
        ' The reference province supplies the temperatures for norm 0, corrected for the altitude.
        clima.siglaRif = "ZB"
        Assert.Equal(DatiClima.TeZB(6) - 400 / 178, clima.Te(7), 9)
    End Sub

    <Fact>
    Public Sub RisultatiDelClima()
        Dim clima = ClimaZA()
        clima.alt = 100
        Assert.Equal(15, clima.risc(4))
        Assert.Equal(17, clima.risc(10))
        Assert.Equal(183, clima.dRisc, 9)
        ' Heating-season mean 1126/183, design temperature -5.
        Assert.Equal((20 - 1126 / 183) / 25, clima.FC, 9)
        Assert.Equal(18 - 51.6 * Math.Exp(-0.6), clima.Tsky(1), 9)
        ' IrrMese gives orientation i a value of i + 1; the horizontal adds the diffuse column 6.
        Assert.Equal(8, clima.irr(7, 0), 9)
        Assert.Equal(2, clima.irr(7, 1), 9)
        Assert.Equal(5, clima.irr(7, 6), 9)
        Assert.Equal(2, clima.irrDay(7, 10, 1), 9)
        ' Hourly irradiance between 44° (10·h) and 46° (20·h).
        Assert.Equal(12.5 * 13, clima.irrOra(13, 1), 9)
        Assert.Equal(0, clima.irrOra(13, -1))
        ' February's value sits at its midpoint, day 14.
        Assert.Equal(4, clima.TeDay(2, 14), 9)
        Assert.Equal(2 + 15.5 * 2 / 29.5, clima.TeDay(2, 0), 9)
        ' With no daily swing, half of the hours fall outside 9 to 20.
        Assert.Equal(0.5, clima.fshut(1), 9)
        Dim oreGen, oreApr As Double
        For b As Integer = 0 To clima.binMax - clima.binMin
            oreGen += clima.tBinW(1, b)
            oreApr += clima.tBinH(4, b)
        Next
        Assert.Equal(24 * 31, oreGen, 6)
        Assert.Equal(24 * 15, oreApr, 6)
    End Sub

    ''' <summary>
    ''' Reaches the hourly irradiance on a tilted surface, which the climate keeps for its heirs.
    ''' </summary>
    Private Class ClimaOrario
        Inherits clsClima
        Public Sub New()
            MyBase.New(zenvozoIO.conn)
        End Sub
        Public Function Orario(ByVal beta As Double, ByVal gamma As Double, ByVal giorno As Integer, ByVal ora As Integer) As Double
            Return irradianza(100, 0, beta, gamma, giorno, ora)
        End Function
    End Class

    <Fact>
    Public Sub SoleANordNelleMattineEstive()
        Dim clima As New ClimaOrario
        clima.indNorma = 0
        clima.sigla = "ZA"
        ' At 6 on 21 June the sun at 44.5° stands north of east: the north wall gets the beam
        ' (rising to the horizontal value), the south wall only the ground's 0.2·0.5 of it.
        Assert.Equal(100 + 10, clima.Orario(Math.PI / 2, Math.PI, 172, 6), 9)
        Assert.Equal(10, clima.Orario(Math.PI / 2, 0, 172, 6), 9)
    End Sub

    <Fact>
    Public Sub bRiscContaIGiorniDellAnno()
        Dim clima = ClimaZA()
        ' Zone E heats 1 to 15 April and 15 to 31 October.
        Assert.Equal(1, clima.bRisc(40))
        Assert.Equal(1, clima.bRisc(100))
        Assert.Equal(0, clima.bRisc(110))
        Assert.Equal(0, clima.bRisc(200))
        Assert.Equal(0, clima.bRisc(285))
        Assert.Equal(1, clima.bRisc(300))
    End Sub

    <Fact>
    Public Sub PrimaSelezioneInNorma0ValeQuantoUnaRipetuta()
        Dim clima = ClimaZA()
        Dim tMax As Double = clima.Tmax
        Dim fc As Double = clima.FC
        Dim tSky As Double = clima.Tsky(1)
        Dim tProg As Double = clima.Tprog
        clima.indNorma = 0
        Assert.Equal(clima.Tmax, tMax, 9)
        Assert.Equal(clima.FC, fc, 9)
        Assert.Equal(clima.Tsky(1), tSky, 9)
        Assert.Equal(clima.Tprog, tProg, 9)
    End Sub

    <Fact>
    Public Sub RiferimentoInNorma0ValeQuantoUnaQuotaRipetuta()
        Dim clima = ClimaZA()
        clima.IDcomune = 9001
        clima.siglaRif = "ZB"
        Dim te As Double = clima.Te(1)
        Dim tme As Double = clima.Tme
        Dim fc As Double = clima.FC
        Dim tSky As Double = clima.Tsky(1)
        clima.alt = clima.alt
        Assert.Equal(clima.Te(1), te, 9)
        Assert.Equal(clima.Tme, tme, 9)
        Assert.Equal(clima.FC, fc, 9)
        Assert.Equal(clima.Tsky(1), tSky, 9)
    End Sub

    <Fact>
    Public Sub GradiGiornoContatiDaiDatiOrari()
        Dim clima As New clsClima(zenvozoIO.conn)
        clima.sigla = "ZB"
        ' The town's tabulated 3050 degree-days are zone F; counted, they fall in zone E.
        clima.IDcomune = 9002
        Assert.Equal("F", clima.zc)
        clima.indGG = 1
        Assert.Equal("E", clima.zc)
        ' The bins follow the new heating period.
        For m As Integer = 1 To 12
            Dim ore As Double = 0
            For b As Integer = 0 To clima.binMax - clima.binMin
                ore += clima.tBinH(m, b)
            Next
            Assert.Equal(24 * clima.risc(m), ore, 6)
        Next
        ' 20 °C minus each hour from 1 January to 14 April and from 15 October, over 24.
        Dim gg As Double
        For m As Integer = 1 To 12
            Dim giorni As Integer = If(m = 4, 14, If(m = 10, 17, If(m < 4 Or m > 10, zenvozoUtil.giorniMese(m), 0)))
            gg += giorni * (20 - DatiClima.TeZB(m - 1))
        Next
        Assert.Equal(gg, clima.GG, 6)
    End Sub

    <Fact>
    Public Sub AnnoOrarioDellaStazioneDaLeMedieMensili()
        Dim clima As New clsClima(zenvozoIO.conn)
        clima.sigla = "ZB"
        For m As Integer = 1 To 12
            Assert.Equal(DatiClima.TeZB(m - 1), clima.TeRif(m), 9)
            Assert.Equal(800 + 50 * m, clima.pressRif(m), 9)
            Assert.Equal(2, clima.vVent(m), 9)
            Assert.Equal(2.9, clima.irr(m, 0), 9)
        Next
    End Sub

    <Fact>
    Public Sub UnaSelezioneDiProvinciaValeQuantoUnaRipetuta()
        Dim clima As New clsClima(zenvozoIO.conn)
        clima.sigla = "ZB"
        Dim te(12), irrSud(12), irrEst(12) As Double
        For m As Integer = 1 To 12
            te(m) = clima.Te(m)
            irrSud(m) = clima.irr(m, 1)
            irrEst(m) = clima.irr(m, 7)
        Next
        Dim tProg As Double = clima.Tprog
        Assert.True(clima.irr(7, 1) > 0)
        Assert.Equal(0.4, clima.Te(1), 9)
        clima.indNorma = 1
        For m As Integer = 1 To 12
            Assert.Equal(clima.Te(m), te(m), 9)
            Assert.Equal(clima.irr(m, 1), irrSud(m), 9)
            Assert.Equal(clima.irr(m, 7), irrEst(m), 9)
        Next
        Assert.Equal(clima.Tprog, tProg, 9)
    End Sub

    <Fact>
    Public Sub IrradianzaMensileDelComune()
        Dim clima As New clsClima(zenvozoIO.conn)
        clima.sigla = "ZB"
        clima.IDcomune = 9002
        Dim irrSud As Double = clima.irr(7, 1)
        Dim irrEst As Double = clima.irr(1, 3)
        clima.indNorma = 1
        Assert.Equal(clima.irr(7, 1), irrSud, 9)
        Assert.Equal(clima.irr(1, 3), irrEst, 9)
    End Sub

    <Fact>
    Public Sub OmbreDaOrizzonteAggettiEAlette()
        Dim clima = ClimaZA()
        Dim ombre As New clsOmbre(clima)
        ' At 44°30' the horizon factor falls by 0.1125 per step; 15° lies between steps 1 and 2.
        ombre.ang(0, 1) = 15
        Assert.Equal(1 - 1.5 * 0.1125, ombre.Fhor(1, 7), 9)
        Assert.Equal(1 - 1.5 * 0.1125, ombre.FshAnno(1), 9)
        Assert.Equal(0.85, ombre.FshD(1), 9)
        ' The overhang at 40° lies two thirds of the way from 30° to 45°: it becomes the smaller one.
        ombre.ang(1, 1) = 40
        Assert.Equal(1 - (1 + 2 / 3) * 0.1125, ombre.Fov(1, 7), 9)
        Assert.Equal(ombre.Fhor(1, 7) * ombre.Fov(1, 7), ombre.Fsh(1, 7), 9)
        ' A shade with rid 0.3 on the 60 % of the glass that fshwith marks as shaded.
        ombre.calcFshGl(0.3, 1, 7)
        Assert.Equal(0.58, ombre.FshGl(1, 7), 9)
    End Sub
End Class
