Imports System.Text
Imports System.Net
Imports System.IO

''' <summary>
''' Shared state and functions for licence activation. The drive serial and the typed code are
''' compared against codes derived from the serial. Licence rows live in table tc on
''' zenvozoIO.connUte, and days left are computed from each row's dataAtt. The class also checks an
''' online version list and activates a membership through a token service.
''' </summary>
Public NotInheritable Class zenvozoAttiv
    ''' <summary>
    ''' numero di giorni di validità della Suite
    ''' </summary>
    Public Shared giorniSuite As Integer = 365
    ''' <summary>
    ''' Trial length used by verificaCod for type 0, where days left are giorniDemo minus the
    ''' elapsed days, plus one.
    ''' </summary>
    Public Shared giorniDemo As Integer = 30
    ''' <summary>
    ''' password per sbloccare il software
    ''' </summary>
    Public Shared PW As Integer 'password da digitare
    ''' <summary>
    ''' Numero seriale del drive
    ''' </summary>
    Public Shared SN As String
    ''' <summary>
    ''' 0 per software completo
    ''' 1 per Suite
    ''' 2 per Demo
    ''' 3 per Suite dell'anno precedente
    ''' 4 per associazione
    ''' </summary>
    Public Shared bTipoAttiv As Byte
    ''' <summary>
    ''' Reads the serial of the drive holding the application folder into SN, sets bTipoAttiv and
    ''' returns the days left, never below 0. Each verificaCod call overwrites PW before the
    ''' comparison that follows it, so the order of calls decides which stored code is tested.
    ''' </summary>
    Public Shared Function verifAttiv() As Integer
        Dim file As Scripting.FileSystemObject
        Dim drive As Scripting.Drive
        Dim num As Integer

        file = New Scripting.FileSystemObject
        drive = file.GetDrive(file.GetDriveName(My.Application.Info.DirectoryPath))
        SN = drive.SerialNumber.ToString
        ' Loads the code stored for this title and version, inserting a trial row dated now if
        ' none exists; num keeps the day count from that row's date.
        num = verificaCod(PW, SN, 0)
        If PW = password(SN) Then
            bTipoAttiv = 0
        Else
            ' Reloads PW from this year's Suite row, or from last year's row when this year has
            ' none; num becomes the Suite days left counted from that row's date.
            num = verificaCod(PW, SN, 1)
            If PW = passSuite(SN, Now.Year) Then
                bTipoAttiv = 1
            Else
                ' A code read from last year's Suite row by the fallback in verificaCod matches
                ' here only against last year's derived code.
                If PW = passSuite(SN, Now.Year - 1) Then
                    bTipoAttiv = 3
                Else

                    ' No Suite code matched, so the software row is read again, leaving num as the
                    ' trial days left.
                    num = verificaCod(PW, SN, 0)
                    bTipoAttiv = 2
                End If
            End If
            Dim Associaz As Integer
            ' Membership days are the stored expiry minus now. They replace demo or Suite whenever
            ' larger: for example, Suite with 40 days and a membership with 120 give num 120 and
            ' type 4.
            Associaz = verificaCod(0, SN, 2)
            If Associaz > num Then
                num = Associaz
                bTipoAttiv = 4
            End If
        End If

        ' Expired periods produce negative counts, so callers see 0 once any period has run out.
        If num < 0 Then
            num = 0
        End If
        Return num
    End Function
    ''' <summary>
    ''' Builds year-MM-dd with zero-padded month and day, e.g. month 3 and day 5 end in "-03-05",
    ''' the text form written to dataAtt.
    ''' </summary>
    Private Shared Function dataSql(ByVal dataVB As Date) As String
        Dim data As String
        data = dataVB.Year & "-"
        If dataVB.Month < 10 Then data = data & "0"
        data = data & dataVB.Month & "-"
        If dataVB.Day < 10 Then data = data & "0"
        data = data & dataVB.Day
        Return data
    End Function
    ''' <summary>
    ''' Stores the code typed into PW and returns True when it is accepted. A full-licence code
    ''' updates the row for this title and version that verificaCod created earlier. A current-year
    ''' Suite code inserts a Suite row unless bTipoAttiv already says Suite. Any other code is
    ''' rejected.
    ''' </summary>
    Public Shared Function memCod() As Boolean
        Dim comm As SQLite.SQLiteCommand

        If PW = password(SN) Then
            'Software completo
            comm = New SQLite.SQLiteCommand("UPDATE tc SET PW=" & PW & " WHERE SN=@SN AND software=@software AND versMa=" & My.Application.Info.Version.Major & " AND versMi=" & My.Application.Info.Version.Minor, zenvozoIO.connUte)
            comm.Parameters.AddWithValue("@SN", SN)
            comm.Parameters.AddWithValue("@software", My.Application.Info.Title)
            comm.ExecuteNonQuery()
            MsgBox("Codice memorizzato", vbOKOnly, "Attivazione")
            bTipoAttiv = 0
            Return True
        ElseIf PW = passSuite(SN, Now.Year) Then
            'Suite
            If bTipoAttiv = 1 Then
                MsgBox("SUITE ZENVOZO " & Now.Year & " già attivata", vbOKOnly, "Attivazione")
                ' Already active, so success depends on the stored Suite row still having days
                ' left; this call also reloads PW from that row.
                If verificaCod(PW, SN, 1) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else

                Dim dataStr As String

                dataStr = dataSql(Now)

                ' The row is keyed by year, so verificaCod type 1 finds it this year and, through
                ' its fallback query, again next year.
                comm = New SQLite.SQLiteCommand("INSERT INTO tc (software, anno, SN, PW, dataATT) VALUES ('Suite', " & Now.Year & ", @SN, " & PW & ", '" & dataStr & "')", zenvozoIO.connUte)
                comm.Parameters.AddWithValue("@SN", SN)
                comm.ExecuteNonQuery()
                MsgBox("Attivata la SUITE ZENVOZO " & Now.Year, vbOKOnly, "Attivazione")
                ' Only demo, last-year Suite and membership are raised to Suite; a full licence
                ' (0) keeps its type.
                If bTipoAttiv > 1 Then
                    bTipoAttiv = 1
                End If
                Return True
            End If
        Else
            MsgBox("Codice errato", vbOKOnly, "Attivazione")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks up the tc row for the type and SN, copies its PW into the ByRef PW and returns days
    ''' left from its dataAtt. With no row, type 0 inserts a trial row dated now, type 1 tries last
    ''' year's Suite row and type 2 uses now, giving 0. If no Suite row exists for either year,
    ''' dataAttDem keeps its default date and the count is strongly negative.
    ''' </summary>
    Public Shared Function verificaCod(ByRef PW As Integer, ByVal SN As String, ByVal bTipo As Byte) As Integer
        'bTipo è: 0 per software
        '         1 per suite
        '         2 per associazione

        Dim tc As SQLite.SQLiteCommand
        Dim trc As SQLite.SQLiteDataReader
        Dim rimGg As Integer
        Dim dataAttDem As Date

        tc = New SQLite.SQLiteCommand("", zenvozoIO.connUte)
        tc.Parameters.AddWithValue("@SN", SN)
        tc.Parameters.AddWithValue("@software", My.Application.Info.Title)

        Select Case bTipo
            Case 0
                tc.CommandText = "SELECT * FROM tc WHERE software=@software AND versMa=" & My.Application.Info.Version.Major & " AND versMi=" & My.Application.Info.Version.Minor & " AND SN = @SN"
            Case 1
                tc.CommandText = "SELECT * FROM tc WHERE software='Suite' AND anno=" & Now.Year & " AND SN = @SN"
            Case 2
                tc.CommandText = "SELECT * FROM tc WHERE software='Associazione' AND SN = @SN"
        End Select

        rimGg = 0
        ' PW is cleared first so that a missing row leaves 0 in the caller's variable.
        PW = 0

        Try
            trc = tc.ExecuteReader
            If trc.HasRows Then
                trc.Read()
                Try
                    ' A missing or unreadable dataAtt is ignored, leaving dataAttDem at its
                    ' default date and therefore a large negative count.
                    dataAttDem = trc("dataAtt")
                Catch ex As Exception
                End Try


                PW = trc("PW")
                trc.Close()
            Else
                trc.Close()
                Select Case bTipo
                    Case 0
                        dataAttDem = Now
                        ' The trial starts now, so giorniDemo days are counted from this date.
                        tc.CommandText = "INSERT INTO tc (software, versMa, versMi, SN, dataAtt) VALUES (@software, " & My.Application.Info.Version.Major & ", " & My.Application.Info.Version.Minor & ", @SN, '" & dataSql(dataAttDem) & "')"
                        tc.ExecuteNonQuery()
                    Case 1
                        tc.CommandText = "SELECT * FROM tc WHERE software='Suite' AND anno=" & Now.Year - 1 & " AND SN = @SN"
                        trc = tc.ExecuteReader
                        If trc.HasRows Then
                            trc.Read()
                            Try
                                dataAttDem = trc("dataAtt")
                            Catch ex As Exception
                            End Try
                            PW = trc("PW")
                            trc.Close()
                        End If
                    Case 2
                        dataAttDem = Now
                End Select
            End If

        Catch ex As Exception
            ' A new user database has no licence table yet: create it and read again.
            If ex.Message Like "*no such table*" Then
                creaTabTc()
                ' The retry runs on the new, empty table, so for type 0 it inserts the first trial
                ' row.
                Return verificaCod(PW, SN, bTipo)
            End If
            Try
                ' Other errors are treated as an older table layout. The anno and dataAtt columns
                ' are added, and an error is ignored when a column already exists. When dataAtt is
                ' newly added, every row is stamped with today, so all counts restart from now.
                tc.CommandText = "ALTER TABLE tc ADD 'anno' INTEGER DEFAULT (0)"
                tc.ExecuteNonQuery()

            Catch ex1 As Exception

            End Try
            Try
                tc.CommandText = "ALTER TABLE tc ADD 'dataAtt' DATE"
                tc.ExecuteNonQuery()
                Dim dataStr As String
                dataStr = dataSql(Now)

                tc.CommandText = "UPDATE tc SET 'dataAtt' = '" & dataStr & "'"
                tc.ExecuteNonQuery()
            Catch ex1 As Exception

            End Try
            ' For the software type a trial row is still attempted, dated from dataAttDem.
            If bTipo = 0 Then
                Try
                    tc.CommandText = "INSERT INTO tc (software, versMa, versMi, SN, dataAtt) VALUES (@software, " & My.Application.Info.Version.Major & ", " & My.Application.Info.Version.Minor & ", @SN, '" & dataSql(dataAttDem) & "')"
                    tc.ExecuteNonQuery()
                Catch ex1 As Exception

                End Try
            End If
        End Try

        Try
            Select Case bTipo
                Case 0
                    ' Example: a trial started 10 days and some hours ago gives 30 d minus 10.x d
                    ' = 19.x d; .Days truncates this to 19, and adding 1 gives 20.
                    rimGg = (New TimeSpan(giorniDemo, 0, 0, 0) - (Now - dataAttDem)).Days + 1
                Case 1
                    rimGg = (New TimeSpan(giorniSuite, 0, 0, 0) - (Now - dataAttDem)).Days + 1
                Case 2
                    ' Membership rows hold the expiry date in dataAtt (written by verifSocio from
                    ' the server reply), so the count is expiry minus now.
                    rimGg = (dataAttDem - Now).Days
            End Select

        Catch ex As Exception
            ' Any failure in the date arithmetic counts as no days left.
            rimGg = 0
        End Try

        Return rimGg
    End Function
    ''' <summary>
    ''' Sums two-character chunks of SN, each multiplied by (anno − 2000) raised to the chunk's
    ''' start index (0, 2, 4, …). An odd final character is skipped. Example: SN "1234" with anno −
    ''' 2000 = 3 gives 12·1 + 34·3² = 318. On Error Resume Next skips any step whose sum overflows
    ''' Integer.
    ''' </summary>
    Public Shared Function passSuite(ByVal SN As String, ByVal anno As Integer) As Integer
        On Error Resume Next
        Dim a As Integer
        For a = 0 To Len(SN) - 2 Step 2
            passSuite = passSuite + (Val(SN.Substring(a, 2)) * (anno - 2000) ^ (a))
        Next
    End Function
    ''' <summary>
    ''' Treats each character of SN as a digit (Val gives 0 for a non-digit such as a leading '-')
    ''' weighted by a title-specific base raised to its position. Example with base 16 and SN "21":
    ''' 2 + 1·16 = 18. Unknown titles return -1, and steps that overflow are skipped.
    ''' </summary>
    Public Shared Function password(ByVal SN As String) As Integer
        On Error Resume Next
        Dim a As Integer
        Select Case My.Application.Info.Title
            Case "Pan"   'pan
                ' For Pan, major version 6 uses a different base from other majors, so the same
                ' serial yields different codes per major.
                If My.Application.Info.Version.Major = 6 Then
                    For a = 1 To Len(SN)
                        password = password + Val(Mid(SN, a, 1)) * 18 ^ (a - 1)
                    Next
                Else
                    For a = 1 To Len(SN)
                        password = password + Val(Mid(SN, a, 1)) * 24 ^ (a - 1)
                    Next
                End If
            Case "Echo" 'vocale
                For a = 1 To Len(SN)
                    password = password + Val(Mid(SN, a, 1)) * 15 ^ (a - 1)
                Next
            Case "Leto"
                For a = 1 To Len(SN)
                    password = password + Val(Mid(SN, a, 1)) * 16 ^ (a - 1)
                Next
            Case "Iris"  'utility
                For a = 1 To Len(SN)
                    password = password + Val(Mid(SN, a, 1)) * 23 ^ (a - 1)
                Next
            Case Else
                password = -1
        End Select
    End Function
    ''' <summary>
    ''' Creates tc with every column the queries use; one table holds software/version rows,
    ''' per-year Suite rows and the membership row.
    ''' </summary>
    Private Shared Sub creaTabTc()
        Dim comm As SQLite.SQLiteCommand
        Dim sql As String
        sql = "CREATE TABLE tc ("
        sql = sql & "SN VARCHAR(255), "
        sql = sql & "PW BIGINT DEFAULT 0, "
        sql = sql & "minuti INT DEFAULT 0, "
        sql = sql & "software VARCHAR(255), "
        sql = sql & "versMa INT DEFAULT 0,"
        sql = sql & "versMi INT DEFAULT 0,"
        sql = sql & "anno INTEGER DEFAULT (0),"
        sql = sql & "dataAtt DATE)"
        comm = New SQLite.SQLiteCommand(sql, zenvozoIO.connUte)
        comm.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Downloads a text list and returns two strings. Element 0 holds the listed version for this
    ''' title when it is newer than the running one, otherwise "". Element 1 holds the text after
    ''' the colon on the line starting "lnk" plus the title. Reading stops at the link line, so a
    ''' version line after it is never seen.
    ''' </summary>
    Public Shared Function verificaAggiorn() As String()
        Dim WebReq As WebRequest
        Dim WebRsp As WebResponse
        Dim URIagg As String
        Dim Sr As StreamReader

        Dim startVer As String
        Dim vers As String
        Dim intVers As Integer

        Dim outStr() As String
        ReDim outStr(1)
        outStr(0) = ""
        outStr(1) = ""
        Try

            URIagg = "https://www.associazione.example/docs/software/versioni.txt"
            WebReq = WebRequest.Create(URIagg)
            WebRsp = WebReq.GetResponse()
            ' A reply with no declared length (ContentLength -1) is handled like an empty one, and
            ' both elements stay "".
            If WebRsp.ContentLength > 0 Then
                Sr = New StreamReader(WebRsp.GetResponseStream())
                startVer = ""

                Do While Not Sr.EndOfStream
                    vers = Sr.ReadLine

                    If vers.StartsWith(My.Application.Info.Title) Then
                        'trovata versione corrispondente
                        startVer = vers.Substring(My.Application.Info.Title.Length + 1)
                        vers = startVer

                        intVers = CInt(startVer.Substring(0, startVer.IndexOf(".")))
                        If intVers > My.Application.Info.Version.Major Then
                            'major successiva
                            outStr(0) = vers
                        Else
                            If intVers < My.Application.Info.Version.Major Then
                                'major precedente
                                outStr(0) = ""
                            Else
                                'stessa major
                                startVer = startVer.Substring(startVer.IndexOf(".") + 1)
                                intVers = CInt(startVer.Substring(0, startVer.IndexOf(".")))
                                If intVers > My.Application.Info.Version.Minor Then
                                    'minor successiva
                                    outStr(0) = vers
                                Else
                                    If intVers < My.Application.Info.Version.Minor Then
                                        'minor precedente
                                        outStr(0) = ""
                                    Else
                                        'stessa minor
                                        startVer = startVer.Substring(startVer.IndexOf(".") + 1)
                                        intVers = CInt(startVer.Substring(0, startVer.IndexOf(".")))
                                        If intVers > My.Application.Info.Version.Build Then
                                            'build successiva
                                            outStr(0) = vers
                                        Else
                                            If intVers < My.Application.Info.Version.Build Then
                                                'build precedente
                                                outStr(0) = ""
                                            Else
                                                'stessa build
                                                startVer = startVer.Substring(startVer.IndexOf(".") + 1)
                                                intVers = CInt(startVer)
                                                If intVers > My.Application.Info.Version.Revision Then
                                                    'revision successiva
                                                    outStr(0) = vers
                                                Else
                                                    'stessa versione
                                                    outStr(0) = ""
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' vers was replaced by the version text on a title line, so only a separate
                    ' line beginning with "lnk" plus the title matches here.
                    If vers.StartsWith("lnk" & My.Application.Info.Title) Then
                        'trovato link corrispondente
                        'se versione corretta esce restituendo il link
                        outStr(1) = vers.Substring(vers.IndexOf(":") + 1)
                        'esce fuori dal ciclo
                        Exit Do
                    End If
                Loop
            End If
            WebRsp.Close()
        Catch
            ' On failure only the version is cleared, and a link already read is kept.
            outStr(0) = ""
            If WebRsp IsNot Nothing Then WebRsp.Close()
        End Try
        Return outStr
    End Function
    ''' <summary>
    ''' Codici restituiti:
    ''' 1 se associazione corretta
    ''' -1 Se nome utente o password errati
    ''' -2 Se data di scadenza associazione superata
    ''' -3 Se il numero di durb disponibili è superiore a quelli a disposizione
    ''' -4 Se non è socio individuale
    ''' </summary>
    Public Shared Function verifSocio(ByVal user As String, ByVal pass As String) As Integer
        ' Gets a token with the credentials, then asks the server for this SN's membership status.
        ' On code 1 it replaces the membership row with one whose dataAtt is the first value of
        ' the reply. It returns the server's code, or -1 when no token was obtained.
        Dim tkn As String
        Dim comm As SQLite.SQLiteCommand

        tkn = creaToken(user, pass)
        If tkn = "" Then
            'errore generico nella creazione del token
            verifSocio = -1
            MessageBox.Show("Nome utente o password non validi." & vbCrLf & "Verifica i tuoi dati effettuando l’accesso al sito www.associazione.example.")
        Else
            Dim vettDati() As String
            vettDati = leggiData(tkn)
            ' Element 1 of the reply is the status code and element 0 is the expiry stored as
            ' dataAtt.
            Select Case CInt(vettDati(1))
                Case 1
                    ' Deleting before inserting keeps a single membership row per SN, so
                    ' verificaCod type 2 reads only the latest expiry.
                    comm = New SQLite.SQLiteCommand("DELETE FROM tc  WHERE software='Associazione' AND SN=@SN", zenvozoIO.connUte)
                    comm.Parameters.AddWithValue("@SN", SN)
                    comm.ExecuteNonQuery()
                    comm.CommandText = "INSERT INTO tc (software, anno, SN, dataATT) VALUES ('Associazione', " & Now().Year & ", @SN, @dataAtt)"
                    comm.Parameters.AddWithValue("@dataAtt", vettDati(0))
                    comm.ExecuteNonQuery()
                    bTipoAttiv = 4
                    MessageBox.Show("Attivazione avvenuta con successo")
                Case -2
                    MessageBox.Show("Data di associazione scaduta" & vbCrLf & "Verifica la tua qualifica effettuando l’accesso su www.associazione.example.")
                Case -3
                    MessageBox.Show("Hai superato il numero di installazioni a tua disposizione." & vbCrLf & "Verifica le installazioni già attivate effettuando l’accesso al sito www.associazione.example.")
                Case -4
                    MessageBox.Show("L’utente non è SOCIO INDIVIDUALE ZENVOZO" & vbCrLf & "Verifica la tua qualifica effettuando l’accesso al sito www.associazione.example.")
                Case Else
                    MessageBox.Show("Errore sconosciuto")
            End Select
            Return CInt(vettDati(1))
        End If
    End Function
    ''' <summary>
    ''' Posts SN as the note field with the bearer token and cuts the reply by position. Element 0
    ''' is the first value after its colon, with the opening quote skipped and the character before
    ''' the comma dropped. Element 1 is the text after the next colon up to the next comma. Errors
    ''' are swallowed, leaving both elements "".
    ''' </summary>
    Private Shared Function leggiData(ByVal tkn As String) As String()
        Dim esito As String
        Dim dataScad As String
        Dim WebReq As WebRequest
        Dim WebRsp As WebResponse
        Dim Sw As StreamWriter
        Dim URI As String
        Dim Sr As StreamReader
        Dim rGet() As String
        Dim value As String

        esito = ""
        dataScad = ""
        Try
            URI = "https://www.associazione.example/oauth/me"
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            WebReq = WebRequest.Create(URI)
            WebReq.Method = "POST"
            WebReq.ContentType = "application/x-www-form-urlencoded"
            value = "Bearer " & tkn
            WebReq.Headers.Add("Authorization", value)
            value = "note=" & SN
            ' The length is the character count, which equals the byte count because the writer
            ' below encodes ASCII.
            WebReq.ContentLength = value.Length
            Sw = New StreamWriter(WebReq.GetRequestStream(), Encoding.ASCII)
            Sw.Write(value)
            Sw.Close()
            WebRsp = WebReq.GetResponse()
            If WebRsp.ContentLength > 0 Then
                Sr = New StreamReader(WebRsp.GetResponseStream())
                dataScad = Sr.ReadToEnd
                dataScad = dataScad.Substring(dataScad.IndexOf(":") + 2)
                esito = dataScad.Substring(0, dataScad.IndexOf(",") - 1)
                dataScad = dataScad.Substring(dataScad.IndexOf(":") + 1)
                dataScad = dataScad.Substring(0, dataScad.IndexOf(","))
                Console.WriteLine($"{esito} - {dataScad}")
                Sr.Close()
            End If
            WebRsp.Close()
        Catch ex As Exception
        End Try
        Dim vett(1) As String
        vett(0) = esito
        vett(1) = dataScad
        rGet = vett
        Return rGet
    End Function
    ''' <summary>
    ''' Posts a password grant with the client credentials and the user's login, then takes the
    ''' first quoted value of the reply as the token by the same positional slicing. Only '@' is
    ''' percent-encoded in the username and password. On error it shows the message and returns "",
    ''' which verifSocio reports as invalid credentials.
    ''' </summary>
    Private Shared Function creaToken(ByVal user As String, ByVal pass As String) As String
        Dim WebReq As WebRequest
        Dim WebRsp As WebResponse
        Dim Sw As StreamWriter
        Dim Sr As StreamReader
        Dim value As String
        Dim URI As String
        Dim secret As String
        Dim clientId As String
        Dim tkn As String

        tkn = ""
        Try
            URI = "https://www.associazione.example/oauth/token"
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            WebReq = WebRequest.Create(URI)
            WebReq.Method = "POST"
            WebReq.ContentType = "application/x-www-form-urlencoded"
            clientId = "<CLIENT_ID>"
            secret = "<CLIENT_SECRET>"
            value = "client_id=" & clientId & "&client_secret=" & secret & "&grant_type=password&username=" & Replace(user, "@", "%40") & "&password=" & Replace(pass, "@", "%40")
            ' ASCII encoding keeps this character count equal to the bytes sent.
            WebReq.ContentLength = value.Length
            Sw = New StreamWriter(WebReq.GetRequestStream(), Encoding.ASCII)
            Sw.Write(value)
            Sw.Close()
            WebRsp = WebReq.GetResponse()
            If WebRsp.ContentLength > 0 Then
                Sr = New StreamReader(WebRsp.GetResponseStream())
                tkn = Sr.ReadToEnd
                tkn = tkn.Substring(tkn.IndexOf(":") + 2)
                tkn = tkn.Substring(0, tkn.IndexOf(",") - 1)
                Sr.Close()
            End If
            WebRsp.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return tkn
    End Function
End Class
