Imports it.zenvozo.base
Imports Xunit

Public Class MaterialeTests
    ' A layer's copy reads the conductivity tables, so the databases are open, as in the host.
    Public Sub New()
        ApriDB()
    End Sub

    <Fact>
    Public Sub ProprietaDelloStratoEClone()
        Dim mat = Strato("MUR", "Laterizio", 0.2, 0.9, 1800, 1000)
        mat.mu = 10
        Assert.Equal(0.2 / 0.9, mat.Res, 12)
        Assert.Equal(360, mat.massaSup, 9)
        Assert.Equal(2, mat.spEq, 12)
        ' Periodic matrix of a uniform layer: Z11 = cos P·cosh P + i·sin P·sinh P, Z22 = Z11.
        Dim P As Double = Math.Sqrt(Math.PI * 0.04 * 1800 * 1000 / (86400 * 0.9))
        Assert.Equal(Math.Cos(P) * Math.Cosh(P), mat.matr.Z11.Re, 9)
        Assert.Equal(Math.Sin(P) * Math.Sinh(P), mat.matr.Z22.Im, 9)
        Assert.Equal(-0.2 * (Math.Cosh(P) * Math.Sin(P) + Math.Sinh(P) * Math.Cos(P)) / (2 * P * 0.9), mat.matr.Z12.Re, 9)
        mat.convLambda.lambdaD = 0.7
        Dim copia = mat.clone()
        Assert.Equal(mat.matr.Z12.Im, copia.matr.Z12.Im, 12)
        Assert.Equal(0.7, copia.convLambda.lambdaD)
        copia.spess = 0.3
        Assert.Equal(0.2, mat.spess)
        Assert.Equal(0.3 / 0.9, copia.Res, 12)
    End Sub

    <Fact>
    Public Sub IntercapedineDAria()
        ' 25 mm of still air, horizontal heat flow (orient 1): the conduction term 1 is floored at
        ' 1.25, the radiative one is 4σT³/(1/0.9 + 1/0.9 − 1) at 10 °C.
        Dim aria As New clsMateriale With {.cat = "INA"}
        aria.spess = 0.025
        Dim hr As Double = 4 * zenvozoUtil.sigma * 283 ^ 3 / (2 / 0.9 - 1)
        Assert.Equal(1 / (1.25 + hr), aria.Res, 9)
        Assert.Equal(0.025 * (1.25 + hr), aria.lambda, 9)
        ' Upward flow (fl 0) floors it at 1.95; a strongly ventilated gap (v 2) counts the inner
        ' face alone with a fixed convective part.
        Assert.Equal(1 / (1.95 + hr), aria.resInterc(10, 0, 0), 9)
        Assert.Equal(1 / (2.5 + 0.9 * 4 * zenvozoUtil.sigma * 283 ^ 3), aria.resInterc(10, 1, 2), 9)
        ' Its matrix is a pure resistance.
        Assert.Equal(-aria.Res, aria.matr.Z12.Re, 12)
        Assert.Equal(0, aria.matr.Z21.Im)
        ' A copy keeps the direction of the heat flow.
        aria.orient = 0
        Assert.Equal(aria.Res, aria.clone().Res, 12)
    End Sub

    <Fact>
    Public Sub SdDalleUmidita()
        Dim mat As New clsMateriale
        Assert.Equal(0, mat.SdVar(0.5))
        mat.ur = {0.3, 0.6, 0.9}
        mat.sd = {10, 5, 2}
        Assert.Equal(10, mat.SdVar(0.2))
        Assert.Equal(7.5, mat.SdVar(0.45), 9)
        Assert.Equal(3, mat.SdVar(0.8), 9)
        Assert.Equal(2, mat.SdVar(0.95))
    End Sub

    <Fact>
    Public Sub RigiditaDinamicaDelResiliente()
        Dim mat = Strato("RES", "EPS elasticizzato", 0.02, 0.035, 15, 1450)
        mat.rigDin2 = 0.4
        Assert.Equal(2, mat.tipoIso)
        Assert.Equal(20, mat.rigDin, 9)
        mat.descr = "Fibra"
        mat.rigDin2 = 0
        Assert.Equal(1, mat.tipoIso)
        Assert.Equal(20, mat.rigDin, 9)
    End Sub
End Class

<Collection("DB")>
Public Class MaterialeDBTests

    <Fact>
    Public Sub CurvaCpDelPCM()
        Sql(zenvozoIO.conn, "INSERT INTO Cp VALUES (9001, 20, 2, 0), (9001, 10, 1, 1.5)")
        Try
            Dim pcm As New clsMateriale With {.cat = "PCM", .ID = 9001}
            pcm.caricaCp()
            Assert.Equal(2, pcm.dimVett)
            Assert.Equal(10, pcm(1))
            Assert.Equal(1000, pcm.Cp(1), 9)
            Assert.Equal(1500, pcm.CpDec(1), 9)
            ' A zero CpDec takes Cp at the same temperature.
            Assert.Equal(2000, pcm.CpDec(2), 9)
            ' Only PCM materials load a curve.
            Dim altro As New clsMateriale With {.cat = "ISO", .ID = 9001}
            altro.caricaCp()
            Assert.Equal(0, altro.dimVett)
            ' A user material reads the user database, which holds no curve for it.
            Dim ute As New clsMateriale With {.cat = "PCM", .ID = 9001, .bUte = 1}
            ute.caricaCp()
            Assert.Equal(0, ute.dimVett)
        Finally
            Sql(zenvozoIO.conn, "DELETE FROM Cp WHERE IDcurva = 9001")
        End Try
    End Sub

    <Fact>
    Public Sub LambdaDiProgetto()
        Sql(zenvozoIO.conn, "INSERT INTO ft VALUES (1, 9001, 0.03, 0.004, 0, 0, 0, 0, 0), (2, 9001, 0.05, 0.002, 1, 2, 4, 10, 0.5)")
        Try
            Dim cl As New clsConvLambda
            cl.lambdaD = 0.04
            cl.tipo = 9001
            ' fT between the two rows; the moisture row sets w(0.5) = W50 = 2 and w100 = 10.
            Assert.Equal(0.003, cl.fT, 12)
            Assert.Equal(1, cl.tipoUmid)
            cl.Tprog = 30
            cl.urProg = 0.8
            ' b = 4/3 gives w(0.8) = 5, so the moisture factor is exp(0.5·(5 − 2)).
            Assert.Equal(0.04 * Math.Exp(0.003 * 20) * Math.Exp(0.5 * 3), cl.lambdaP, 9)
            ' Outside the table the nearest end is used.
            cl.lambdaD = 0.08
            cl.tipo = 9001
            Assert.Equal(0.002, cl.fT, 12)
            Dim copia = cl.clone()
            Assert.Equal(cl.lambdaP, copia.lambdaP, 12)
            ' Type 13 has two slopes, up to 20 °C and above, and no moisture data: the previous
            ' type's moisture factor goes, and the setters keep both slopes.
            Sql(zenvozoIO.conn, "INSERT INTO ft VALUES (1, 13, 0.03, 0.003, 0, 0, 0, 0, 0), (2, 13, 0.05, 0.005, 0, 0, 0, 0, 0)")
            cl.lambdaD = 0.04
            cl.tipo = 13
            Assert.Equal(0, cl.tipoUmid)
            cl.Tprog = 30
            Assert.Equal(0.04 * Math.Exp(0.003 * 10) * Math.Exp(0.005 * 10), cl.lambdaP, 12)
        Finally
            Sql(zenvozoIO.conn, "DELETE FROM ft WHERE IDmat IN (9001, 13)")
        End Try
    End Sub
End Class
