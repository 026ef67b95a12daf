Imports it.zenvozo.base
Imports Xunit

Public Class TerraTests
    ' A layer's copy reads the conductivity tables, so the databases are open, as in the host.
    Public Sub New()
        ApriDB()
    End Sub

    ' Floor of 100 m² and 40 m of perimeter on clay (λ 2): B' = 5, dt = 0.3 + 2/0.5 = 4.3.
    Private Shared ReadOnly UbfPiano As Double = 4 * Math.Log(Math.PI * 5 / 4.3 + 1) / (Math.PI * 5 + 4.3)
    ' Buried 1.5 m: dt + z/2 = 5.05 is past B', so the linear form; dw = 2/0.5 = 4 is below dt.
    Private Shared ReadOnly UbfInterrato As Double = 2 / (0.457 * 5 + 4.3 + 0.75)
    Private Shared ReadOnly UbwInterrato As Double = 4 / (Math.PI * 1.5) * (1 + 0.5 * 4 / 5.5) * Math.Log(1.5 / 4 + 1)

    Private Shared Function Pavimento() As clsControTerra
        Dim ct As New clsControTerra
        ct.tipoTerr = 2
        ct.area = 100
        ct.P = 40
        ct.spess = 0.3
        ct.Upav = 0.5
        Return ct
    End Function

    <Fact>
    Public Sub PavimentoControterraEVespaio()
        Dim ct = Pavimento()
        Assert.Equal(5, ct.B, 12)
        Assert.Equal(4.3, ct.dt, 12)
        Assert.Equal(100 * UbfPiano, ct.Ls, 9)
        Assert.Equal(UbfPiano, ct.U(0), 12)
        ' Over a ventilated crawl space the floor is in series with the ground, the exposed wall
        ' h·P·Umuro and the ventilation Hv = 725·4·40·0.003·0.05.
        ct.bVesp = 1
        ct.UpavSosp = 1
        ct.Umuro = 1
        ct.h = 0.5
        ct.tipoScherm = 1
        ct.eps = 0.003
        ct.vVent = 4
        Assert.Equal(17.4, ct.Hv, 9)
        Dim Udi As Double = 100 * UbfPiano + 0.5 * 40 * 1 + 17.4
        Assert.Equal(100 * Udi / (100 + Udi), ct.Ls, 9)
        Assert.Equal(ct.Ls / 100, ct.U(1), 12)
        ' The screen type and the exposed height count at once when set last.
        ct.tipoScherm = 2
        Assert.Equal(34.8, ct.Hv, 9)
        ct.h = 1
        Udi = 100 * UbfPiano + 1 * 40 * 1 + 34.8
        Assert.Equal(100 * Udi / (100 + Udi), ct.Ls, 9)
        Dim copia = ct.clone()
        Assert.Equal(ct.Hv, copia.Hv, 12)
    End Sub

    <Fact>
    Public Sub PareteInterrata()
        Dim ct = Pavimento()
        ct.Umuro = 0.5
        ct.z = 1.5
        Assert.Equal(UbfInterrato, ct.Ubf, 12)
        Assert.Equal(UbwInterrato, ct.U(1), 12)
        Assert.Equal(100 * UbfInterrato + 1.5 * 40 * UbwInterrato, ct.Ls, 9)
    End Sub

    Private Shared Function Terra() As clsTerra
        Dim t As New clsTerra(Nothing)
        t.pavimento.area(0) = 100
        t.pavimento.U = 0.5
        t.muro.spess = 0.3
        t.muro.U = 0.5
        t.tipoTerr = 2
        t.P = 40
        t.z = 1.5
        Return t
    End Function

    <Fact>
    Public Sub TerraConParetiPontiERiferimenti()
        Dim t = Terra()
        Dim Ls As Double = 100 * UbfInterrato + 1.5 * 40 * UbwInterrato
        Assert.Equal(Ls, t.Ls, 9)
        Assert.Equal(UbwInterrato, t(1), 12)
        t.ponti.Add(New clsGiunto With {.lungh = 10, .psi = 0.1})
        t.calcHg()
        Assert.Equal(Ls + 1, t.Hg, 9)
        zenvozoRif.defUrif("E")
        t.calcLsRif(0)
        Assert.Equal(100 * 0.3 + 1.5 * 40 * 0.3, t.HgRif, 9)
        t.calcLsClass()
        Assert.Equal(100 * 0.26 + 1.5 * 40 * 0.26, t.HgClass, 9)
        ' A floor without U is taken at 1/0.21.
        Dim senzaU As New clsTerra(Nothing)
        Assert.Equal(1 / 0.21, senzaU.pavimento.U, 9)
    End Sub

    <Fact>
    Public Sub CopiaDellaConfigurazione()
        Dim t = Terra()
        Dim copia = t.clone()
        Assert.Equal(t.Ls, copia.Ls, 12)
        Assert.Equal(t.Hg, copia.Hg, 12)
        copia.pavimento.U = 0.3
        copia.calcLs()
        Assert.NotEqual(t.Ls, copia.Ls)
        Assert.Equal(0.5, t.pavimento.U)
        Assert.Equal(100 * UbfInterrato + 1.5 * 40 * UbwInterrato, t.Ls, 9)
    End Sub

    Private Shared Function Vespaio(ByVal Upav As Double) As clsControTerra
        Dim ct As New clsControTerra
        With ct
            .bVesp = 1
            .h = 0.6
            .tipoTerr = 2
            .area = 60
            .P = 32
            .spess = 0.3
            .Upav = Upav
            .UpavSosp = 0.6
            .Umuro = 1.2
            .z = 0.3
            .tipoScherm = 2
            .eps = 0.002
            .vVent = 3.5
        End With
        Return ct
    End Function

    <Fact>
    Public Sub VespaioSuTerrenoNudoESolaioSospeso()
        ' Bare ground (Upav 0) has R = Rsi + Rse = 0.21 in place of 1/Upav.
        Dim ct = Vespaio(0)
        Assert.Equal(Vespaio(1 / 0.21).Ls, ct.Ls, 9)
        Assert.Equal(ct.Ls, ct.clone().Ls, 12)
        ' The same crawl space as a suspended floor, with one bridge, and its copy.
        Dim t As New clsTerra(Nothing)
        t.ambConf = 1
        t.pavimento.area(0) = 60
        t.pavSosp.area(0) = 60
        t.pavSosp.U = 0.6
        t.muro.U = 1.2
        t.muro.spess = 0.3
        t.h = 0.6
        t.tipoScherm = 2
        t.tipoTerr = 2
        t.P = 32
        t.z = 0.3
        t.eps = 0.002
        t.ponti.Add(New clsGiunto With {.lungh = 10, .psi = 0.2})
        t.vVent = 3.5
        Assert.Equal(ct.Ls, t.Ls, 9)
        Assert.Equal(26.41, t.Ls, 2)
        Assert.Equal(t.Ls + 2, t.Hg, 9)
        Dim copia = t.clone()
        Assert.Equal(t.Ls, copia.Ls, 12)
        Assert.Equal(t.Hg, copia.Hg, 12)
        ' The screen type and the height count at once when set last, as in a new copy.
        t.tipoScherm = 1
        t.h = 1
        Assert.Equal(t.clone().Ls, t.Ls, 9)
        Assert.NotEqual(copia.Ls, t.Ls)
    End Sub

    <Fact>
    Public Sub CopiaDellaParete()
        Dim par = Parete(Nothing)
        par.calcF()
        ' Next to an unheated space, with btr set by hand after the space's type.
        par.condSup.tipoAmbNrisc = 3
        par.condSup.btr = 0.65
        par(2) = 7
        par.indPte = 4
        par.indCol = 1
        par.bSupE = 2
        Dim copia = par.clone()
        Assert.Equal(par.U, copia.U, 12)
        Assert.Equal(par.Yie, copia.Yie, 12)
        Assert.Equal(par.massaSup, copia.massaSup, 12)
        Assert.Equal(7, copia(2))
        Assert.Equal(2, copia.bSupE)
        Assert.Equal(3, copia.condSup.tipoAmbNrisc)
        Assert.Equal(0.65, copia.condSup.btr)
        Assert.Equal(0.3, copia.alpha)
        Assert.Equal(1.1, copia.fPte, 12)
        ' The copy's layers are its own.
        copia.materiali(1).spess = 0.2
        copia.calcTot()
        Assert.Equal(0.08, par.materiali(1).spess)
        Assert.NotEqual(par.U, copia.U)
        Assert.Equal(copia.U, copia.condSup.controTerra.Umuro, 12)
        Assert.Equal(par.U, par.condSup.controTerra.Umuro, 12)
    End Sub
End Class

Public Class AcuTests
    <Fact>
    Public Sub IndiciAcustici()
        Dim acu As New clsAcu
        acu.massaSup = 400
        acu.formRw = 1
        acu.formLnw = 1
        acu.tipoMass = 2
        acu.rigDin = 10
        ' Mass law for concrete, impact level and the floating floor's improvement.
        Assert.Equal(20 * Math.Log10(400), acu.Rw, 9)
        Assert.Equal(164 - 35 * Math.Log10(400), acu.Lnw, 9)
        Assert.Equal(-3 + 40 * Math.Log10(500 / (160 * Math.Sqrt(10 / 400))), acu.DeltaLw, 9)
        ' Lining of 20 kg/m² on a resilient layer: resonance 160·√(10·(1/20 + 1/400)) ≈ 116 Hz.
        acu.calcDeltaRw(20, 52, 1)
        Assert.Equal(32 - 26, acu.DeltaRw, 9)
        ' Type 11 interpolates between the bands.
        acu.calcDeltaRw(20, 52, 11)
        Dim fr0 As Double = 160 * Math.Sqrt(10 * (1 / 20 + 1 / 400))
        Assert.Equal(6 - 2 * (fr0 - 100) / 25, acu.DeltaRw, 9)
        ' A high Rw gives a negative improvement below 200 Hz, taken as 0.
        acu.calcDeltaRw(20, 70, 11)
        Assert.Equal(0, acu.DeltaRw)
        ' Other types take the resonance from the air layer spessD, and none without it.
        acu.calcDeltaRw(20, 52, 3)
        Assert.Equal(0, acu.DeltaRw)
        acu.spessD(0) = 0.01
        acu.calcDeltaRw(10, 52, 2)
        Assert.Equal(28 - 26, acu.DeltaRw, 9)
    End Sub

    <Fact>
    Public Sub RwDaRiferimentoETerminiDiAdattamento()
        Dim acu As New clsAcu
        acu.Kra = 2
        acu.Bra = 1
        acu.RwRif = 50
        Assert.Equal(50, acu.Rw)
        acu.Bp = 1
        Assert.Equal(47, acu.Rw)
        ' formRw 0 keeps it through mass changes; a formula with no mass gives 0.
        acu.massaSup = 100
        Assert.Equal(47, acu.Rw)
        acu.formRw = 14
        acu.spessD(1) = 0.1
        Assert.Equal(20 * Math.Log10(100 * 0.1) - 10, acu.Rw, 9)
        acu.massaSup = 0
        Assert.Equal(0, acu.Rw)
        ' Types 18 and 19 with a mass but no thickness yet give 0 as well.
        Dim gas As New clsAcu
        gas.formRw = 18
        gas.massaSup = 100
        Assert.Equal(0, gas.Rw)
    End Sub
End Class
