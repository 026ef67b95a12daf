''' <summary>
''' Plays the host program's part: opens the databases, computes a two-layer wall and a window,
''' saves both in the user database, reloads the window and prints what it got.
''' </summary>
Module Program
    ''' <summary>
    ''' Fills a new clsMateriale field by field, so each layer of the wall below is added with one
    ''' Add call.
    ''' </summary>
    Function Strato(ByVal cat As String, ByVal descr As String, ByVal spess As Double, ByVal lambda As Double, ByVal rho As Double, ByVal C As Double) As clsMateriale
        Dim mat As New clsMateriale
        mat.cat = cat
        mat.descr = descr
        mat.spess = spess
        mat.lambda = lambda
        mat.rho = rho
        mat.C = C
        Return mat
    End Function

    Sub Main()
        ' The databases are opened first because every clsClima built afterwards takes
        ' zenvozoIO.conn.
        zenvozoIO.impostaDB()
        Dim clima As New clsClima(zenvozoIO.conn)

        Dim par As New clsParete(clima)
        par.descr = "Muratura isolata"
        par.materiali.Add(Strato("MUR", "Laterizio", 0.25, 0.25, 800, 840))
        par.materiali.Add(Strato("ISO", "Polistirene", 0.08, 0.035, 30, 1450))
        par.calcTot()
        par.calcF()
        Console.WriteLine("Parete: U = {0:0.000} W/m2K, Yie = {1:0.000} W/m2K", par.U, par.Yie)

        Dim fin As New clsFinestra(clima)
        fin.descr = "Finestra a due ante"
        fin.tipoDato = 1
        fin.telaio.indMat = 5
        fin.telaio.tipoMat = 2
        fin.trasp.U = 1.1
        fin.trasp.g = 0.6
        fin.giuntoTrasp.psi = 0.06
        fin.tipo = 2
        fin.Lw = 1.2
        fin.Hw = 1.5
        fin.Lg = 0.45
        fin.Hg = 1.25
        ' With these inputs the area is 1.2·1.5 = 1.8, the glass 2·0.45·1.25 = 1.125, the frame
        ' 0.675, Ff 0.375 and Uw = (1.125·1.1 + 0.675·1.8 + 6.8·0.06)/1.8 ≈ 1.589.
        Console.WriteLine("Finestra: area = {0:0.00} m2, Ff = {1:0.000}, Uw = {2:0.000} W/m2K", fin.area, fin.Ff, fin.U)

        ' Both go to the user database under ID 1, the ID that apriFinestra reads back below.
        zenvozoIO.salvaParete(zenvozoIO.connUte, par, 1)
        zenvozoIO.salvaFinestra(zenvozoIO.connUte, fin, 1)

        ' A fresh window with its own climate, so the printed values come from what was stored,
        ' not from fin.
        Dim letta As New clsFinestra(New clsClima(zenvozoIO.conn))
        zenvozoIO.apriFinestra(letta, 1, zenvozoIO.connUte)
        Console.WriteLine("Finestra riletta: {0}, area = {1:0.00} m2, Uw = {2:0.000} W/m2K", letta.descr, letta.area, letta.U)
    End Sub
End Module
