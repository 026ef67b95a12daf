Imports it.zenvozo.base
Imports Xunit

''' <summary>
''' Checks the shared helpers of zenvozoRif and zenvozoUtil against hand-worked values: zone
''' reference and limit tables, psychrometric formulas, least-squares fitting, interpolation,
''' complex 2×2 products, and name and text conversions. zenvozoRif keeps its tables as shared
''' state, so the Urif and Ulim checks first load a zone with defUrif or defUlim.
''' </summary>
Public Class UtilTests

    <Fact>
    Public Sub ValoriDiRiferimentoPerZona()
        zenvozoRif.defUrif("E")
        Assert.Equal(0.3, zenvozoRif.Urif(0, 1))
        Assert.Equal(1.4, zenvozoRif.Urif(1, 3))
        ' An unknown zone leaves the table as it was.
        zenvozoRif.defUrif("X")
        Assert.Equal(1.4, zenvozoRif.Urif(1, 3))
        zenvozoRif.defUlim("E", "LOMBARDIA")
        Assert.Equal(1.8, zenvozoRif.Ulim(0, 3))
        zenvozoRif.defUlim("E", "VENETO")
        ' Same zone, another region, another limit, so defUlim reads the region too.
        Assert.Equal(1.9, zenvozoRif.Ulim(0, 3))
        Assert.Equal(0.55, zenvozoRif.H1Tlim(0, "E", 0.5))
        ' Lowering the third argument from 0.5 to 0.4 raises the limit from 0.55 to 0.75.
        Assert.Equal(0.75, zenvozoRif.H1Tlim(0, "E", 0.4))
        Assert.Equal(0.65, zenvozoRif.H1Tlim(1, "E", 0.5))
        Assert.Equal(50, zenvozoRif.Kfv(1))
        Assert.Equal(0.04, zenvozoRif.AsolLim(2))
    End Sub

    <Fact>
    Public Sub PsicrometriaRegressioneEMatrici()
        Assert.Equal(610.5 * Math.Exp(17.269 * 20 / 257.3), zenvozoUtil.pressSat(20), 9)
        Assert.Equal(20, zenvozoUtil.invPressSat(zenvozoUtil.pressSat(20)), 9)
        ' Below 0 °C both use the coefficients over ice.
        Assert.Equal(610.5 * Math.Exp(21.875 * -5 / 260.5), zenvozoUtil.pressSat(-5), 9)
        Assert.Equal(-5, zenvozoUtil.invPressSat(zenvozoUtil.pressSat(-5)), 9)
        ' pressSat(20) is about 2337 Pa, so this is the mixing ratio near saturation at 20 °C and
        ' 101325 Pa.
        Assert.Equal(622 * 2337 / (101325 - 2337), zenvozoUtil.umidAss(2337), 12)
        ' y = 1 + 2x + 3x² is fitted exactly.
        Dim y(5), x(5, 3), be(3) As Double
        ' Arrays start at index 1: five points, and columns for 1, x and x².
        For i As Integer = 1 To 5
            x(i, 1) = 1
            x(i, 2) = i
            x(i, 3) = i * i
            y(i) = 1 + 2 * i + 3 * i * i
        Next
        zenvozoUtil.regr(y, x, be)
        Assert.Equal(1, be(1), 6)
        Assert.Equal(2, be(2), 6)
        Assert.Equal(3, be(3), 6)
        Assert.Equal(15, zenvozoUtil.interp(5, 0, 10, 10, 20))
        ' With equal ends the first value, 10, comes back.
        Assert.Equal(10, zenvozoUtil.interp(5, 3, 3, 10, 20))
        ' (1 + i)·(2 − i) = 3 + i in the product of two complex matrices.
        Dim a As New clsMatrCompl, b As New clsMatrCompl
        a.Z11.Re = 1 : a.Z11.Im = 1
        b.Z11.Re = 2 : b.Z11.Im = -1
        b.Z12.Re = 1
        a.Z22.Re = 1
        ' Z11 = a11·b11 + a12·b21 = (1+i)(2−i), and Z12 = a11·b12 = (1+i)·1, since a.Z12 is zero.
        Dim p = zenvozoUtil.ProdMat(a, b)
        Assert.Equal(3, p.Z11.Re)
        Assert.Equal(1, p.Z11.Im)
        Assert.Equal(1, p.Z12.Re)
        Assert.Equal(1, p.Z12.Im)
        Assert.Equal(Math.Sqrt(10), p.Z11.modulo(), 12)
        Assert.Equal(5, zenvozoUtil.modulo(3, 4))
    End Sub

    <Fact>
    Public Sub NomiNumeriETesti()
        Assert.Equal("gennaio", zenvozoUtil.mese(1))
        Assert.Equal("", zenvozoUtil.mese(13))
        Assert.Equal("SE", zenvozoUtil.orient(2, 1))
        Assert.Equal("Nord-Ovest", zenvozoUtil.orient(6, 0))
        Assert.Equal("", zenvozoUtil.orient(9, 1))
        Assert.Equal("Serramento", zenvozoUtil.nomeCatPonti("W"))
        Assert.Equal("", zenvozoUtil.nomeCatPonti("w"))
        ' February always gives 28, and index 0 gives 31.
        Assert.Equal(28, zenvozoUtil.giorniMese(2))
        Assert.Equal(30, zenvozoUtil.giorniMese(11))
        Assert.Equal(31, zenvozoUtil.giorniMese(0))
        Assert.Equal("1.5", zenvozoUtil.VirgPunto("1,5"))
        Assert.Equal("", zenvozoUtil.VirgPunto(Nothing))
        ' A single apostrophe becomes two.
        Assert.Equal("l''aria", zenvozoUtil.Apo2("l'aria"))
        Assert.Equal("7"c, zenvozoUtil.interi("7"c))
        ' A comma becomes a point and a minus sign is kept.
        Assert.Equal("."c, zenvozoUtil.Reali(","c))
        Assert.Equal("-"c, zenvozoUtil.Reali("-"c))
    End Sub
End Class
