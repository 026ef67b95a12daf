Imports System.Net
Imports System.Reflection
Imports it.zenvozo.base
Imports Xunit

<Collection("DB")>
Public Class AttivTests

    <Fact>
    Public Sub LaDemoParteAllaPrimaVerificaEScade()
        ApriDB()
        Sql(zenvozoIO.connUte, "DROP TABLE IF EXISTS tc")
        Dim giorni As Integer = zenvozoAttiv.verifAttiv()
        Assert.Equal(zenvozoAttiv.giorniDemo, giorni)
        Assert.Equal(2, zenvozoAttiv.bTipoAttiv)
        Assert.Equal(giorni, zenvozoAttiv.verifAttiv())
        Assert.Equal(2, zenvozoAttiv.bTipoAttiv)
        ' No suite code is stored for this drive.
        Dim pw As Integer = 1
        Assert.True(zenvozoAttiv.verificaCod(pw, zenvozoAttiv.SN, 1) <= 0)
        Assert.Equal(0, pw)
        ' Forty days after the first check the demo has run out.
        Sql(zenvozoIO.connUte, "UPDATE tc SET dataAtt = @p0", Now.AddDays(-40).ToString("yyyy-MM-dd"))
        Assert.Equal(0, zenvozoAttiv.verifAttiv())
    End Sub
End Class

Public Class AggiornamentoTests
    ''' <summary>
    ''' Answers the version server's https address with a file of the test's own, without the network.
    ''' </summary>
    Private Class DaFile
        Implements IWebRequestCreate
        Public Shared testo As String = ""

        Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            Dim f As String = IO.Path.GetTempFileName()
            IO.File.WriteAllText(f, testo)
            Return WebRequest.Create(New Uri(f))
        End Function
    End Class

    Shared Sub New()
        WebRequest.RegisterPrefix("https://www.associazione.example/", New DaFile)
    End Sub

    <Fact>
    Public Sub VersionePiuRecenteELink()
        Dim ass As Assembly = GetType(zenvozoAttiv).Assembly
        Dim titolo As String = ass.GetCustomAttribute(Of AssemblyTitleAttribute)().Title
        Dim v As Version = ass.GetName().Version
        DaFile.testo = "Altro 99.0.0.0" & vbLf & titolo & " " & v.Major & "." & (v.Minor + 1) & ".0.0" & vbLf & "lnk" & titolo & ":http://www.associazione.example/scarica" & vbLf
        Dim esito = zenvozoAttiv.verificaAggiorn()
        Assert.Equal(v.Major & "." & (v.Minor + 1) & ".0.0", esito(0))
        Assert.Equal("http://www.associazione.example/scarica", esito(1))
        ' The same version is no update.
        DaFile.testo = titolo & " " & v.ToString() & vbLf
        Assert.Equal("", zenvozoAttiv.verificaAggiorn()(0))
    End Sub
End Class

<Collection("DB")>
Public Class ProgettoTests
    <Fact>
    Public Sub ProgettoConClimaCondizioniEComponenti()
        ApriDB()
        Dim prog As New clsProgInvolucro
        prog.anagr.committente = "Rossi"
        prog.clima.indNorma = 0
        prog.clima.sigla = "ZA"
        ' The conditions follow the project's climate: 20 °C while heating, else the outside
        ' temperature but not below 18 °C.
        prog.condInt.Tint = 20
        Assert.Equal(20, prog.condInt.Ti(1))
        Assert.Equal(18, prog.condInt.Ti(5))
        Assert.Equal(24, prog.condInt.Ti(7))
        prog.pareti.Add(Parete(prog.clima))
        prog.finestre.Add(New clsFinestra(prog.clima))
        prog.ponti.Add(New clsGiunto With {.lungh = 5, .psi = 0.1})
        Assert.Equal(DatiClima.TeZA(0), prog.pareti(0).condSup.Te(1) + 0, 9)
        ' Towards a heated room the vapour excess still follows the outdoor temperature: class 3
        ' adds 810 - 710·2/20 Pa in January, at 2 °C outside.
        prog.pareti(0).condSup.bSupE = 0
        Assert.Equal(prog.clima.press(1) + 810 - 710 * 2 / 20, prog.pareti(0).condSup.Pi(1), 9)
        Assert.Equal("", prog.anagr.email)
    End Sub
End Class

Public Class NodoTests
    ' A layer's copy reads the conductivity tables, so the databases are open, as in the host.
    Public Sub New()
        ApriDB()
    End Sub

    <Fact>
    Public Sub GrigliaCheTieneLeCelle()
        Dim nodo As New clsNodo
        nodo.m = 2
        Assert.Null(nodo.mat)
        nodo.n = 3
        nodo.mat(1, 1).descr = "corpo"
        nodo.mat(6, 7).descr = "coda"
        ' Two more rows: the body keeps its rows, the five trailing rows move down.
        nodo.m = 4
        Assert.Equal("corpo", nodo.mat(1, 1).descr)
        Assert.Equal("", nodo.mat(2, 1).descr)
        Assert.Equal("coda", nodo.mat(8, 7).descr)
        nodo.n = 5
        Assert.Equal("coda", nodo.mat(8, 9).descr)
        Dim copia = nodo.clone()
        copia.mat(1, 1).descr = "altro"
        Assert.Equal("corpo", nodo.mat(1, 1).descr)
        Assert.Equal("coda", copia.mat(8, 9).descr)
        ' Fewer rows move the trailing rows up.
        nodo.m = 1
        Assert.Equal("coda", nodo.mat(5, 9).descr)
        Assert.Equal(6, nodo.mat.GetLength(0))
        ' A grid without columns yet has nothing to copy.
        Dim vuoto As New clsNodo
        vuoto.m = 2
        Assert.Equal(2, vuoto.clone().m)
    End Sub
End Class
