' Two xUnit classes check the zenvozoIO database layer. They cover opening the main and user
' databases, moving the user database, saving and reading materials, walls, ground data and
' windows, creating project tables, and importing from Access-style files. Both classes join the
' "DB" collection because they share zenvozoIO's static connections and paths. Most tests write
' rows under distinct IDs into the user database through connUte, then check them by raw SQL or by
' the matching apri method. ImportMdbTests must call Apri before reading through connImport and
' Chiudi afterwards, which closes the connection and deletes the file.
Imports System.Data
Imports System.Data.SQLite
Imports it.zenvozo.base
Imports Xunit

''' <summary>
''' xUnit runs tests of one collection one at a time, so none of these races another over conn,
''' connUte, connImport or percorsoDb.
''' </summary>
<Collection("DB")>
Public Class IOTests

    <Fact>
    Public Sub ApreDatabasePrincipaleEUtente()
        ' ApriDB must run before any assertion: it opens both connections and sets the user
        ' folder, which the database folder starts out equal to.
        ApriDB()
        Assert.Equal(ConnectionState.Open, zenvozoIO.conn.State)
        Assert.Equal(ConnectionState.Open, zenvozoIO.connUte.State)
        Assert.Equal(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Software ZENVOZO", zenvozoIO.percorsoUte)
        Assert.Equal(zenvozoIO.percorsoUte, zenvozoIO.percorsoDb)
        ' The main database is keyed: without its password it can't be read.
        Using c As New SQLiteConnection("Data Source=" & zenvozoIO.percorsoAppl & "/DATI/zenvozo.db")
            ' Open alone is expected to succeed without a password; the failure is asserted only
            ' on the first read.
            c.Open()
            Assert.ThrowsAny(Of Exception)(Function() New SQLiteCommand("SELECT count(*) FROM prov", c).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub SpostaIlDatabaseUtenteERestituisceLaCopia()
        ApriDB()
        ' The original folder is kept so Finally can move the database back, since later tests in
        ' the collection reuse connUte and percorsoDb.
        Dim origine As String = zenvozoIO.percorsoDb
        ' A fresh GUID folder under temp gives an empty, unique target for each run.
        Dim nuova As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(nuova)
        ' chiudiConnServer is expected to copy this temp-folder file back over the moved database;
        ' Finally deletes it.
        Dim copiaLocale As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "zenvozoU.db")
        Try
            ' Only the folder of the given path is used: the file arrives as zenvozoU.db whatever
            ' name is passed, and the folder becomes the first line of percorsoDb.txt.
            zenvozoIO.spostaDb(nuova & "/qualsiasi.db")
            Assert.Equal(nuova, zenvozoIO.percorsoDb)
            Assert.True(IO.File.Exists(nuova & "/zenvozoU.db"))
            Assert.Equal(nuova, IO.File.ReadAllLines(zenvozoIO.percorsoUte & "/percorsoDb.txt")(0))
            Assert.Equal(ConnectionState.Open, zenvozoIO.connUte.State)
            ' A working copy taken to the temp folder goes back, and the busy marker goes away.
            IO.File.WriteAllText(nuova & "/zenvozoU.temp", "")
            IO.File.WriteAllText(copiaLocale, "copia")
            ' Setting bDatiServer makes chiudiConnServer take the path that copies the local copy
            ' back and removes zenvozoU.temp.
            zenvozoIO.bDatiServer = True
            zenvozoIO.chiudiConnServer()
            Assert.Equal("copia", IO.File.ReadAllText(nuova & "/zenvozoU.db"))
            Assert.False(IO.File.Exists(nuova & "/zenvozoU.temp"))
        Finally
            IO.File.Delete(copiaLocale)
            ' Moving back runs in Finally so that a failed assertion cannot leave later tests
            ' pointing at the temp folder, which is deleted next.
            zenvozoIO.spostaDb(origine & "/zenvozoU.db")
            IO.Directory.Delete(nuova, True)
        End Try
        Assert.Equal(origine, zenvozoIO.percorsoDb)
        ' After the move back, bDatiServer is expected to be False again.
        Assert.False(zenvozoIO.bDatiServer)
    End Sub

    <Fact>
    Public Sub SalvaERileggeMaterialiMultistratoETabelleSd()
        Dim mat = Strato("ISO", "Pannello", 0.1, 0.035, 30, 1450)
        mat.azienda = "Ditta"
        mat.mu = -1
        mat.ur = {0.3, 0.9}
        ' Two points of the sd table, sd 20 at 30 % and sd 5 at 90 %, checked by interpolation
        ' below.
        mat.sd = {20, 5}
        mat.convLambda.lambdaD = 0.034
        Dim comp = Strato("INT", "Rasatura", 0.005, 0.9, 1400, 1000)
        comp.azienda = "Ditta"
        comp.mu = 20
        zenvozoIO.salvaMateriale(zenvozoIO.connUte, mat, 700)
        ' The trailing 1 stores comp under the same ID 700 as a component of mat; read back, it
        ' carries mat's description in descrMulti.
        zenvozoIO.salvaMateriale(zenvozoIO.connUte, comp, 700, 1)
        ' Filtered by company with no category, ID 700 yields mat first and then its component.
        Dim letti = zenvozoIO.apriMateriale("", 700, zenvozoIO.connUte, , "Ditta")
        Assert.Equal(2, letti.Length)
        Assert.Equal("Pannello", letti(0).descr)
        Assert.Equal(0.035, letti(0).lambda, 12)
        Assert.Equal(1450, letti(0).C, 9)
        ' massaSup is spess times rho: 0.1 × 30 = 3.
        Assert.Equal(3, letti(0).massaSup, 9)
        Assert.Equal(0.034, letti(0).convLambda.lambdaD, 12)
        ' Linear between the points: 20 + (0.6 − 0.3)/(0.9 − 0.3) × (5 − 20) = 12.5.
        Assert.Equal(12.5, letti(0).SdVar(0.6), 9)
        Assert.Equal("INT", letti(1).cat)
        Assert.Equal("Pannello", letti(1).descrMulti)
        Assert.Equal(20, letti(1).mu)
        ' Read by category, the component is a material of its own.
        Dim soloComp = zenvozoIO.apriMateriale("INT", 700, zenvozoIO.connUte)
        Assert.Equal("Rasatura", soloComp(soloComp.Length - 1).descr)
        ' A new sd table replaces the old one.
        mat.ur = {0.5}
        mat.sd = {8}
        zenvozoIO.salvaMuVar(zenvozoIO.connUte, mat, 700)
        ' With a single point, SdVar gives 8 at any humidity, here 0.9.
        Assert.Equal(8, zenvozoIO.apriMateriale("", 700, zenvozoIO.connUte, , "Ditta")(0).SdVar(0.9))
        ' A table without the moisture columns gets them and keeps the declared lambdas.
        Dim cnn = zenvozoIO.connUte
        ' Dropping the five moisture columns makes an older-style table, which salvaMateriale is
        ' expected to extend.
        For Each col In {"W100", "URrif", "Wrif", "fw", "URprog"}
            Sql(cnn, "ALTER TABLE materiali DROP COLUMN " & col)
        Next
        ' Row 702 is written directly so that its lambdaD can show that existing rows survive the
        ' schema change.
        Sql(cnn, "INSERT INTO materiali (ID, cat, lambdaD) VALUES (702, 'ISO', 0.05)")
        mat.convLambda.urProg = 0.8
        zenvozoIO.salvaMateriale(cnn, mat, 701)
        Assert.Equal(0.034, CDbl(Valore(cnn, "SELECT lambdaD FROM materiali WHERE ID = 701")), 12)
        Assert.Equal(0.05, CDbl(Valore(cnn, "SELECT lambdaD FROM materiali WHERE ID = 702")), 12)
        Assert.Equal(0.8, CDbl(Valore(cnn, "SELECT URprog FROM materiali WHERE ID = 701")), 12)
    End Sub

    <Fact>
    Public Sub SalvaPareteStratiEControterra()
        Dim par = Parete(Nothing)
        par.bSupE = 2
        par.calcF()
        With par.condSup.controTerra
            .P = 40
            .z = 1.5
            .tipoScherm = 2
        End With
        zenvozoIO.salvaParete(zenvozoIO.connUte, par, 800)
        Dim cnn = zenvozoIO.connUte
        Assert.Equal(par.U, CDbl(Valore(cnn, "SELECT U FROM pareti WHERE IDpar = 800")), 9)
        Assert.Equal(par.Yie, CDbl(Valore(cnn, "SELECT YieH FROM pareti WHERE IDpar = 800")), 9)
        Assert.Equal("TPU", Valore(cnn, "SELECT cat FROM pareti WHERE IDpar = 800"))
        ' Layers are numbered from 1, so nr = 2 is the second layer, the insulation.
        Assert.Equal("Polistirene", Valore(cnn, "SELECT descr FROM paretiMat WHERE IDpar = 800 AND nr = 2"))
        Dim ct As New clsControTerra
        zenvozoIO.apriControTerra(ct, cnn, 800)
        Assert.Equal(40, ct.P)
        Assert.Equal(1.5, ct.z)
        ' The ground data takes its thickness from the wall, 0.33 m.
        Assert.Equal(0.33, ct.spess, 12)
        Assert.Equal(0.1, ct.fw)
        ' Saving again replaces the layers.
        par.materiali.RemoveAt(1)
        ' salvaParMat clears the wall's old layers before writing, so one layer remains rather
        ' than three.
        zenvozoIO.salvaParMat(cnn, par, 800)
        Assert.Equal(1L, Valore(cnn, "SELECT count(*) FROM paretiMat WHERE IDpar = 800"))
        ' A ground configuration writes its floor with P and its wall with z.
        Dim t As New clsTerra(Nothing)
        t.pavimento.area(0) = 100
        t.P = 40
        t.z = 1.5
        zenvozoIO.salvaTerra(cnn, t, 800)
        Assert.Equal(40.0, Valore(cnn, "SELECT lungh FROM terra WHERE ID = 800 AND tipoPar = 1"))
        Assert.Equal(1.5, Valore(cnn, "SELECT lungh FROM terra WHERE ID = 800 AND tipoPar = 2"))
        Assert.Equal(100.0, Valore(cnn, "SELECT area FROM terra WHERE ID = 800 AND tipoPar = 1"))
    End Sub

    <Fact>
    Public Sub DatoAcusticoAggiuntivoDellaParete()
        Dim par = Parete(Nothing)
        par.cat = "APA"
        par.acu.datoAdd = 12.5
        par.acu.rigDin = 30
        zenvozoIO.salvaParete(zenvozoIO.connUte, par, 801)
        Assert.Equal(12.5, Valore(zenvozoIO.connUte, "SELECT datoAdd FROM pareti WHERE IDpar = 801"))
        ' Without one, and for AM* categories, the dynamic stiffness is stored.
        par.acu.datoAdd = 0
        zenvozoIO.salvaParete(zenvozoIO.connUte, par, 802)
        Assert.Equal(30.0, Valore(zenvozoIO.connUte, "SELECT datoAdd FROM pareti WHERE IDpar = 802"))
        ' AMU starts with AM, so the 12.5 is ignored and rigDin 30 is written.
        par.cat = "AMU"
        par.acu.datoAdd = 12.5
        zenvozoIO.salvaParete(zenvozoIO.connUte, par, 803)
        Assert.Equal(30.0, Valore(zenvozoIO.connUte, "SELECT datoAdd FROM pareti WHERE IDpar = 803"))
    End Sub

    <Fact>
    Public Sub SalvaERileggeLaFinestraConPannello()
        Dim clima As New clsClima(zenvozoIO.conn)
        Dim fin As New clsFinestra(clima)
        fin.descr = "Portafinestra"
        fin.tipoDato = 1
        fin.telaio.indMat = 5
        fin.telaio.tipoMat = 2
        fin.trasp.nrVetri = 2
        ' Panes and gaps are indexed from 1; gap 1 lies between panes 1 and 2.
        fin.trasp(1).spess = 0.004
        fin.trasp(2).spess = 0.004
        fin.trasp.intGas(1).IDgas = 2
        fin.trasp.intGas(1).spess = 0.016
        ' calcU must run before saving so the glazing U is set when it is stored.
        fin.trasp.calcU()
        fin.giuntoTrasp.psi = 0.06
        fin.giuntoPann.psi = 0.02
        fin.pann.descr = "Pannello"
        fin.pann.materiali.Add(Strato("LEG", "Legno", 0.02, 0.13, 500, 1600))
        Dim aria As New clsMateriale With {.cat = "INA", .descr = "Aria"}
        aria.spess = 0.02
        fin.pann.materiali.Add(aria)
        ' calcTot sets the panel U that is saved and compared after reading.
        fin.pann.calcTot()
        fin.oscur.tipoTapp = 1
        fin.oscur.perm = 2
        fin.tipo = 2
        fin.bOpa = 1
        fin.Lw = 1.2
        fin.Hw = 2.2
        fin.Lg = 0.45
        fin.Hg = 1.5
        fin.Hg2 = 0.4
        zenvozoIO.salvaFinestra(zenvozoIO.connUte, fin, 900)

        ' Reading into a window with its own climate keeps it from sharing state with fin.
        Dim letta As New clsFinestra(New clsClima(zenvozoIO.conn))
        zenvozoIO.apriFinestra(letta, 900, zenvozoIO.connUte)
        Assert.Equal("Portafinestra", letta.descr)
        Assert.Equal(fin.U, letta.U, 9)
        Assert.Equal(fin.Ucorr, letta.Ucorr, 9)
        Assert.Equal(fin.telaio.U, letta.telaio.U, 9)
        Assert.Equal(fin.trasp.U, letta.trasp.U, 9)
        Assert.Equal(fin.trasp.area, letta.trasp.area, 9)
        Assert.Equal(2, letta.trasp.intGas(1).IDgas)
        Assert.Equal(fin.giuntoPann.lungh, letta.giuntoPann.lungh, 9)
        Assert.Equal(0.02, letta.giuntoPann.psi)
        ' The panel: its U, area and layers, rho and lambda from massaSup and res.
        Assert.Equal("Pannello", letta.pann.descr)
        Assert.Equal(fin.pann.U, letta.pann.U, 9)
        ' The expected panel area is 2 × Lg × Hg2 = 2 × 0.45 × 0.4 = 0.36.
        Assert.Equal(2 * 0.45 * 0.4, letta.pann.area(0), 9)
        Assert.Equal(2, letta.pann.materiali.Count)
        ' lambda comes back as spess/Res = 0.02/(0.02/0.13) = 0.13, and rho as massaSup/spess =
        ' (0.02 × 500)/0.02 = 500.
        Assert.Equal(0.13, letta.pann.materiali(0).lambda, 9)
        Assert.Equal(500, letta.pann.materiali(0).rho, 9)
        Assert.Equal(aria.Res, letta.pann.materiali(1).Res, 9)
        ' Recomputing from the layers read back gives the saved U, so the layers round-trip.
        letta.pann.calcTot()
        Assert.Equal(fin.pann.U, letta.pann.U, 9)
    End Sub

    <Fact>
    Public Sub CreaLeTabelleDelProgetto()
        ' A project file of its own: each table is made on the connection given.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Dim cnn As New SQLiteConnection("Data Source=" & file)
        cnn.Open()
        zenvozoIO.creaTabAnagr(cnn)
        zenvozoIO.creaTabProg(cnn)
        zenvozoIO.creaTabCondInt(cnn)
        zenvozoIO.creaTabVetri(cnn)
        zenvozoIO.creaTabSdVar(cnn)
        ' Each insert sets one column only, so the reads that follow see the defaults declared by
        ' the create statements.
        Sql(cnn, "INSERT INTO prog (descr) VALUES ('p')")
        Assert.Equal(20.0, Valore(cnn, "SELECT Tint FROM prog"))
        Sql(cnn, "INSERT INTO condint (IDpar) VALUES (1)")
        Assert.Equal(0.3, Valore(cnn, "SELECT ricAria FROM condint"))
        Sql(cnn, "INSERT INTO vetri (ID) VALUES (1)")
        Assert.Equal("ute", Valore(cnn, "SELECT provDato FROM vetri"))
        Assert.Equal(0.837, Valore(cnn, "SELECT epsInt FROM vetri"))
        Sql(cnn, "INSERT INTO anagr (committente) VALUES ('Rossi')")
        ' The project tables can't be created twice; the others ignore it.
        Assert.ThrowsAny(Of Exception)(Sub() zenvozoIO.creaTabAnagr(cnn))
        Assert.ThrowsAny(Of Exception)(Sub() zenvozoIO.creaTabProg(cnn))
        zenvozoIO.creaTabVetri(cnn)
        Assert.Equal(1L, Valore(cnn, "SELECT count(*) FROM vetri"))
        cnn.Close()
        ' Pooled handles would keep the file open, so they are released before the file is
        ' deleted.
        SQLiteConnection.ClearAllPools()
        IO.File.Delete(file)
    End Sub
End Class

<Collection("DB")>
Public Class ImportMdbTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GUID path.
    ''' </summary>
    Private ReadOnly file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".mdb")

    ''' <summary>
    ''' The file is written and closed through SQLite, and connImport then opens the same path with
    ''' a Jet connection string.
    ''' </summary>
    Private Sub Apri(ByVal ParamArray sql() As String)
        Using c As New SQLiteConnection("Data Source=" & file)
            c.Open()
            For Each s In sql
                Helpers.Sql(c, s)
            Next
        End Using
        zenvozoIO.connImport.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file & ";"
        zenvozoIO.connImport.Open()
    End Sub

    ''' <summary>
    ''' Dispose after Close and a pool clear let File.Delete remove the file; this must follow Apri.
    ''' </summary>
    Private Sub Chiudi()
        zenvozoIO.connImport.Close()
        zenvozoIO.connImport.Dispose()
        SQLiteConnection.ClearAllPools()
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub MaterialeDaFileAccessConCategoria()
        ' Both rows share ID 1, so the category preset on mat, ISO, picks Lana.
        Apri("CREATE TABLE materiali (ID INT, cat TEXT, descr TEXT, rho DOUBLE, C DOUBLE, mu DOUBLE, lambda DOUBLE)",
             "INSERT INTO materiali VALUES (1, 'MUR', 'Mattone', 1800, 0.2, 9, 0.72), (1, 'ISO', 'Lana', 40, 0.24, 1, 0.04)")
        Try
            Dim mat As New clsMateriale With {.cat = "ISO"}
            mat.spess = 0.1
            zenvozoIO.apriMaterialeMdb(mat, 1, zenvozoIO.connImport)
            Assert.Equal("Lana", mat.descr)
            Assert.Equal(40, mat.rho)
            ' The stored C is converted with CalToJ.
            Assert.Equal(0.24 * zenvozoUtil.CalToJ, mat.C, 9)
            ' Res = spess/lambda = 0.1/0.04 = 2.5.
            Assert.Equal(2.5, mat.Res, 12)
        Finally
            Chiudi()
        End Try
    End Sub

    <Fact>
    Public Sub MaterialeDaFileAccessVecchio()
        ' Older files key by ind and name the description nome; missing columns are skipped.
        Apri("CREATE TABLE materiali (ind INT, cat TEXT, nome TEXT, rho DOUBLE)",
             "INSERT INTO materiali VALUES (2, 'MUR', 'Tufo', 1500)")
        Try
            ' The table has no C column, so the preset 840 must survive the import.
            Dim mat As New clsMateriale With {.cat = "MUR", .C = 840}
            zenvozoIO.apriMaterialeMdb(mat, 2, zenvozoIO.connImport)
            Assert.Equal("Tufo", mat.descr)
            Assert.Equal(1500, mat.rho)
            Assert.Equal(840, mat.C)
        Finally
            Chiudi()
        End Try
        ' A missing file does not open, as with Jet.
        zenvozoIO.connImport.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file & ";"
        Assert.ThrowsAny(Of Exception)(Sub() zenvozoIO.connImport.Open())
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub FinestraDaFileAccess()
        Apri("CREATE TABLE finestre (ID INT, descr TEXT, tipo INT, opa INT, Lw DOUBLE, Hw DOUBLE, Lg DOUBLE, Hg DOUBLE, Hg2 DOUBLE, Aw DOUBLE, U DOUBLE)",
             "INSERT INTO finestre VALUES (3, 'Vecchia', 1, 0, 1, 1.5, 0.8, 1.3, 0, 1.5, 2.4)",
             "CREATE TABLE finTelai (ID INT, mat INT, tipoMat INT, spess DOUBLE, AprE DOUBLE, AprI DOUBLE, AsvE DOUBLE, AsvI DOUBLE, Uf DOUBLE)",
             "INSERT INTO finTelai VALUES (3, 5, 0, 0.07, 0.46, 0.46, 0.46, 0.46, 1.8)",
             "CREATE TABLE finVetri (ID INT, nr INT, descr TEXT, spess DOUBLE, lambda DOUBLE, eps DOUBLE, tau DOUBLE, rho DOUBLE)",
             "INSERT INTO finVetri VALUES (3, 1, 'Float', 0.006, 1, 0.837, 0.8, 0.07)",
             "CREATE TABLE finInterc (ID INT, nr INT, gas INT, spess DOUBLE, R DOUBLE)",
             "CREATE TABLE finTrasp (ID INT, nrVetri INT, incl DOUBLE, Ug DOUBLE)",
             "CREATE TABLE finGiunti (ID INT, tipo INT, psi DOUBLE, lungh DOUBLE, bMiglio INT)",
             "INSERT INTO finGiunti VALUES (3, 1, 0.06, 4.2, 1)",
             "CREATE TABLE pannelli (ID INT, descr TEXT, U DOUBLE)",
             "CREATE TABLE pannMat (ID INT, nr INT, cat TEXT, nome TEXT, spess DOUBLE, massaSup DOUBLE, Res DOUBLE, Vent INT, epsEst DOUBLE, epsInt DOUBLE, bUte INT)",
             "INSERT INTO pannMat VALUES (3, 1, 'LEG', 'Doga', 0.05, 20, 1.25, 0, 0, 0, 0)")
        Try
            ' Import needs no climate, so Nothing is passed.
            Dim fin As New clsFinestra(Nothing)
            zenvozoIO.apriFinestraMdb(fin, 3, zenvozoIO.connImport)
            Assert.Equal("Vecchia", fin.descr)
            Assert.Equal(1.5, fin.area)
            Assert.Equal(2.4, fin.U)
            Assert.Equal(1.3, fin.Hg)
            Assert.Equal(1.8, fin.telaio.U)
            Assert.Equal(0.006, fin.trasp(1).spess)
            ' The pane's eps is read into epsEst.
            Assert.Equal(0.837, fin.trasp(1).epsEst)
            Assert.Equal(4.2, fin.giuntoTrasp.lungh)
            Assert.Equal(1, fin.giuntoTrasp.bMiglio)
            ' rho = massaSup/spess = 20/0.05 = 400, and lambda = spess/Res = 0.05/1.25 = 0.04.
            Assert.Equal(400, fin.pann.materiali(0).rho, 9)
            Assert.Equal(0.04, fin.pann.materiali(0).lambda, 9)
        Finally
            Chiudi()
        End Try
    End Sub
End Class
