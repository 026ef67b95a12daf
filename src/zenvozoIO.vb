' Stores and loads the program's materials, walls and windows in SQLite. impostaDB must run first:
' it opens conn on the database in the program's DATI folder and, through apriConnUte, connUte on
' the per-user zenvozoU.db, whose folder is kept in percorsoDb.txt and changed by spostaDb. Each
' salva method inserts a base row and then sets further columns by UPDATE; in most cases a failed
' UPDATE adds the column, resets it on every row and retries, so tables gain columns as they are
' written. The apri methods read rows back into the model objects, and two Mdb variants do the
' same over OleDb. Some creaTab methods empty an existing table.
Imports System.Data.SQLite
Imports System.Data.OleDb
Imports System.Windows.Forms

''' <summary>
''' Every member is Shared and the class is NotInheritable, so it is used only through its static
''' members, and the program has a single set of these connections and folder paths.
''' </summary>
Public NotInheritable Class zenvozoIO

    ''' <summary>
    ''' percorsoAppl is the program folder, percorsoUte is the per-user folder under Documents, and
    ''' percorsoDb is the folder that holds zenvozoU.db.
    ''' </summary>
    Public Shared percorsoAppl, percorsoUte, percorsoDb As String
    ''' <summary>
    ''' True while connUte is open on the copy moved into the local temp folder rather than on
    ''' zenvozoU.db in percorsoDb; apriConnUte sets it, and chiudiConnServer copies the file back
    ''' only when it is True.
    ''' </summary>
    Public Shared bDatiServer As Boolean = False
    ''' <summary>
    ''' Connection to zenvozo.db in the DATI folder beside the program; impostaDB replaces it with a
    ''' new object and opens it.
    ''' </summary>
    Public Shared conn As New SQLiteConnection
    ''' <summary>
    ''' Connection to the per-user zenvozoU.db. apriConnUte closes and replaces it on every call, so
    ''' a command built on an earlier instance is left holding a closed connection. salvaMateriale
    ''' also passes it directly to aggLamdaDmat.
    ''' </summary>
    Public Shared connUte As New SQLiteConnection
    Public Shared connImport As New OleDb.OleDbConnection
    ''' <summary>
    ''' Placed as the Password key of conn's connection string in impostaDB; the connection string
    ''' of connUte carries no password key.
    ''' </summary>
    Public Shared psswd As String = "DB_PASSWORD_PLACEHOLDER"

#Region "base"
    ''' <summary>
    ''' Sets the three folders and opens both connections in an order that matters: percorsoUte must
    ''' exist before percorsoDb.txt can be written there, and percorsoDb must be read from that file
    ''' before apriConnUte looks for zenvozoU.db. Each step reports its own failure in a numbered
    ''' message box and then carries on, so a later step can run with an empty or default folder.
    ''' </summary>
    Public Shared Sub impostaDB()
        'apre la connessione ai database principale e utente
        Try
            ' Folder of the running program; its DATI subfolder holds zenvozo.db and the
            ' zenvozoU.db template that apriConnUte copies into a new user folder.
            percorsoAppl = My.Application.Info.DirectoryPath
        Catch ex As Exception
            MessageBox.Show("impostaDB 1 " & ex.Message)
        End Try

        Try
            percorsoUte = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Software ZENVOZO"
        Catch ex As Exception
            ' Like with no wildcard compares the whole message, so the folder picker opens only
            ' when the message is exactly that word; any other failure just shows a message box
            ' and leaves percorsoUte unset.
            If ex.Message Like "Documenti" Then
                Dim openFile As New System.Windows.Forms.FolderBrowserDialog
                openFile.Description = "Selezionare la cartella contenente il database utente"
                openFile.ShowDialog()
                percorsoUte = openFile.SelectedPath
            Else
                MessageBox.Show("impostaDB 2 " & ex.Message)
            End If
        End Try
        ' Default until percorsoDb.txt is read below, so percorsoDb already names the user folder
        ' if that read fails.
        percorsoDb = percorsoUte

        ' A new object replaces whatever conn held, so each call starts from a fresh, unconfigured
        ' connection before the string is set.
        conn = New SQLiteConnection
        ' The main database always comes from the DATI folder beside the program, never from
        ' percorsoDb.
        conn.ConnectionString = "Data Source=" & percorsoAppl & "\DATI\zenvozo.db;Version=3;Password=" & psswd & ";"

        Try
            conn.Open()
        Catch ex As Exception
            MessageBox.Show("impostaDB 3 " & ex.Message)
        End Try

        ' Created after conn is opened but before percorsoDb.txt is touched, because that text
        ' file lives in this folder.
        If Not My.Computer.FileSystem.DirectoryExists(percorsoUte) Then
            Try
                My.Computer.FileSystem.CreateDirectory(percorsoUte)
            Catch ex As Exception
                MessageBox.Show("impostaDB 4 " & ex.Message)
            End Try
        End If

        ' Written only when absent, with the user folder as its single line. Because an existing
        ' file is never rewritten here, a folder chosen through spostaDb survives restarts.
        If Not My.Computer.FileSystem.FileExists(percorsoUte & "\percorsoDb.txt") Then
            Try
                Dim stFile As IO.StreamWriter
                stFile = My.Computer.FileSystem.OpenTextFileWriter(percorsoUte & "\percorsoDb.txt", False)
                stFile.WriteLine(percorsoUte)
                stFile.Close()
            Catch ex As Exception
                MessageBox.Show("impostaDB 5 " & ex.Message)
            End Try
        End If

        Dim stFileR As IO.StreamReader
        stFileR = My.Computer.FileSystem.OpenTextFileReader(percorsoUte & "\percorsoDb.txt")
        Try
            ' Only the first line is used; the file holds one folder path, written either by this
            ' method or by spostaDb.
            percorsoDb = stFileR.ReadLine
            stFileR.Close()
        Catch ex As Exception
            MessageBox.Show("impostaDB 6 " & ex.Message)
        End Try

        ' Runs last because it needs percorsoAppl for the template copy and percorsoDb for the
        ' file to open.
        apriConnUte()

    End Sub
    ''' <summary>
    ''' Opens zenvozoU.db in the percorsoDb folder. The file also acts as a lock. A user who cannot
    ''' open it in place moves it to the local temp folder and leaves zenvozoU.temp behind. So a
    ''' missing .db with a .temp present means another user holds the database. chiudiConnServer
    ''' reverses the move.
    ''' </summary>
    Public Shared Sub apriConnUte()
        'apre connessione a zenvozoU.db
        If Not My.Computer.FileSystem.FileExists(percorsoDb & "\zenvozoU.db") Then
            ' A .temp with no .db means the database has been moved away by someone else; connUte
            ' is closed and left closed, so callers find its State not Open.
            If My.Computer.FileSystem.FileExists(percorsoDb & "\zenvozoU.temp") Then
                MessageBox.Show("Il database è in uso da altro utente. Impossibile proseguire.", "Database condiviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                If connUte.State = ConnectionState.Open Then connUte.Close()
                Exit Sub
            End If
            Try
                ' First use of a folder: the template from the program's DATI folder is copied in.
                ' If the copy fails, the message is shown and the open below still runs.
                My.Computer.FileSystem.CopyFile(percorsoAppl & "\DATI\zenvozoU.db", percorsoDb & "\zenvozoU.db")
            Catch ex As Exception
                MessageBox.Show("apri conn 1 " & ex.Message)
            End Try
        End If
        ' The old connection is closed before a new object replaces it, so its file handle is
        ' released before the file may be moved below.
        connUte.Close()
        connUte = New SQLiteConnection
        connUte.ConnectionString = "Data Source=" & percorsoDb & "\zenvozoU.db;Version=3;"
        ' Reset on every call, so it stays True only when the fallback path below is taken.
        bDatiServer = False
        Try
            connUte.Open()
        Catch ex As Exception
            Try
                bDatiServer = True
                ' A copy left in temp earlier is removed first, because MoveFile throws when the
                ' target already exists, and chiudiConnServer copies rather than moves, so such a
                ' copy remains after each session that used this path.
                If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.SpecialDirectories.Temp & "\zenvozoU.db") Then
                    My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.SpecialDirectories.Temp & "\zenvozoU.db")
                End If
                Try
                    ' The .temp copy is the marker other users see; it is written before the move
                    ' so percorsoDb is never left with neither file.
                    My.Computer.FileSystem.CopyFile(percorsoDb & "\zenvozoU.db", percorsoDb & "\zenvozoU.temp")
                Catch exB As Exception
                    MessageBox.Show("apri conn 2 " & exB.Message)
                End Try
                ' Not in its own Try: if the move fails, the outer catch shows its message and
                ' connUte keeps the in-place connection string without being open.
                My.Computer.FileSystem.MoveFile(percorsoDb & "\zenvozoU.db", My.Computer.FileSystem.SpecialDirectories.Temp & "\zenvozoU.db")
                Try
                    ' The connection string now points at the temp copy; bDatiServer, already
                    ' True, tells chiudiConnServer to copy it back.
                    connUte.ConnectionString = "Data Source=" & My.Computer.FileSystem.SpecialDirectories.Temp & "\zenvozoU.db;Version=3;"
                    connUte.Open()
                Catch exB As Exception
                    MessageBox.Show("apri conn 4 " & exB.Message)
                End Try
            Catch exA As Exception
                MessageBox.Show("apri conn 3 " & exA.Message)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Puts the temp copy back into percorsoDb and removes the .temp marker, but only when
    ''' bDatiServer says the temp copy was in use; otherwise it does nothing. The temp file is
    ''' copied, not moved, so it stays in the temp folder until the next apriConnUte deletes it.
    ''' </summary>
    Public Shared Sub chiudiConnServer()
        If bDatiServer Then
            Try
                ' The existing .db is deleted first because CopyFile without an overwrite flag
                ' throws when the target exists.
                If My.Computer.FileSystem.FileExists(percorsoDb & "\zenvozoU.db") Then
                    My.Computer.FileSystem.DeleteFile(percorsoDb & "\zenvozoU.db")
                End If
                My.Computer.FileSystem.CopyFile(My.Computer.FileSystem.SpecialDirectories.Temp & "\zenvozoU.db", percorsoDb & "\zenvozoU.db")
                ' The marker goes only after the database is back in place, so percorsoDb never
                ' holds neither file.
                If My.Computer.FileSystem.FileExists(percorsoDb & "\zenvozoU.temp") Then
                    My.Computer.FileSystem.DeleteFile(percorsoDb & "\zenvozoU.temp")
                End If
            Catch ex As Exception
                MessageBox.Show("chiudi conn " & ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' sPath is a file path. Only its folder is kept, written to percorsoDb.txt and used from then
    ''' on, and zenvozoU.db is always the file opened there. For example, "D:\Dati\x.db" gives
    ''' percorsoDb "D:\Dati". With no "\" or "/" in sPath, pos stays 0 and percorsoDb becomes empty.
    ''' An empty sPath throws on the first line.
    ''' </summary>
    Public Shared Sub spostaDb(ByVal sPath As String)
        Dim car As Char = sPath(sPath.Length - 1)
        Dim pos As Integer
        ' Scans backwards so pos ends at the last separator; for "C:\a\b\x.db" the loop stops at
        ' index 6 and Substring(0, 6) gives "C:\a\b".
        For i As Integer = sPath.Length - 1 To 0 Step -1
            car = sPath(i)
            If car = "\" Or car = "/" Then
                pos = i : Exit For
            End If

        Next
        percorsoDb = sPath.Substring(0, pos)
        Dim stFile As IO.StreamWriter
        ' False overwrites the file, so it holds only the new folder, which impostaDB reads as its
        ' first line at the next start.
        stFile = My.Computer.FileSystem.OpenTextFileWriter(percorsoUte & "\percorsoDb.txt", False)
        stFile.WriteLine(percorsoDb)
        stFile.Close()
        ' Reopens at the new location. If that folder has no zenvozoU.db, the template is copied
        ' in.
        apriConnUte()
    End Sub

#End Region

#Region "materiali"
    ''' <summary>
    ''' Fills mat from the first matching row of an OleDb materiali table; mat.cat must already be
    ''' set because it is bound to the ? placeholder. If the query on the ID column throws, the same
    ''' command is rerun filtering on ind, keeping the cat parameter because Parameters is not
    ''' cleared. Columns that may be absent (C, mu, lambda, the INA ID check) sit in empty Try
    ''' blocks, so an absent one leaves the previous value in mat.
    ''' </summary>
    Public Shared Sub apriMaterialeMdb(ByRef mat As clsMateriale, ByVal ID As Integer, ByRef cnn As OleDb.OleDbConnection)
        Dim cmd As New OleDbCommand
        Dim strSql As String = "SELECT * FROM materiali WHERE cat = ? AND ID = " & ID
        Dim rec As OleDb.OleDbDataReader

        cmd.Connection = cnn
        cmd.CommandText = strSql
        ' OleDb placeholders are positional, so the name "@cat" is only a label; this value fills
        ' the single ?.
        cmd.Parameters.AddWithValue("@cat", mat.cat)
        Try
            rec = cmd.ExecuteReader()
        Catch ex As Exception
            strSql = "SELECT * FROM materiali WHERE cat = ? AND ind = " & ID
            cmd.CommandText = strSql
            rec = cmd.ExecuteReader()
        End Try


        rec.Read()
        Try
            ' The description is read from descr, or from nome when descr is not a column of the
            ' row.
            mat.descr = rec("descr").ToString
        Catch ex As Exception
            mat.descr = rec("nome").ToString
        End Try

        mat.rho = rec("rho")
        Try
            ' The stored C is multiplied by CalToJ, the same factor apriMateriale applies when
            ' reading and salvaMateriale divides by when writing.
            mat.C = CDbl(rec("C")) * CalToJ
        Catch ex As Exception

        End Try
        Try
            mat.mu = rec("mu")
        Catch ex As Exception

        End Try

        ' For INA rows only vent is set, from the row's ID: ID 2 gives 1 and any other ID gives 0.
        ' lambda is read only for the other categories.
        If mat.cat = "INA" Then
            Try
                If CInt(rec("ID")) = 2 Then
                    mat.vent = 1
                Else
                    mat.vent = 0
                End If
            Catch ex As Exception

            End Try
        Else
            Try
                mat.lambda = rec("lambda")
            Catch ex As Exception

            End Try
        End If


        rec.Close()

    End Sub

    ''' <summary>
    ''' Builds materiali with every column the save and open methods use, including those
    ''' aggLamdaDmat adds to an existing table. Any error, including an existing table, is
    ''' swallowed, so a call on a populated file leaves its rows untouched.
    ''' </summary>
    Public Shared Sub creaTabMateriali(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE materiali("
        strSql = strSql & "ID int DEFAULT 0,"
        strSql = strSql & "nr int DEFAULT 0,"
        strSql = strSql & "cat varchar(3),"
        strSql = strSql & "descr varchar(255),"
        strSql = strSql & "spess double DEFAULT 0,"
        strSql = strSql & "rho double DEFAULT 0,"
        strSql = strSql & "lambda double DEFAULT 0,"
        strSql = strSql & "c double DEFAULT 0,"
        strSql = strSql & "mu double DEFAULT 0,"
        strSql = strSql & "lambdaD Double DEFAULT 0,"
        strSql = strSql & "tipo Integer DEFAULT 0,"
        strSql = strSql & "Tprog Double DEFAULT 0,"
        strSql = strSql & "fT Double DEFAULT 0,"
        strSql = strSql & "W100 Double DEFAULT 0,"
        strSql = strSql & "URrif Double DEFAULT 0,"
        strSql = strSql & "Wrif Double DEFAULT 0,"
        strSql = strSql & "fw Double DEFAULT 0,"
        strSql = strSql & "URprog Double DEFAULT 0,"
        strSql = strSql & "rigDin Double DEFAULT 0)"

        Try
            Dim cmd As SQLiteCommand = New SQLiteCommand(strSql, cnn)
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Adds to an existing materiali table the lambdaD, tipo, Tprog, fT, W100, URrif, Wrif, fw and
    ''' URprog columns declared by creaTabMateriali. Each ALTER runs in its own Try, so a column
    ''' that already exists only makes its own statement fail and the rest still run; a second call
    ''' adds nothing.
    ''' </summary>
    Public Shared Sub aggLamdaDmat(ByRef cnn As SQLiteConnection)
        Dim cmd As New SQLiteCommand(cnn)
        cmd.CommandText = "ALTER TABLE materiali ADD lambdaD Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cmd.CommandText = "ALTER TABLE materiali ADD tipo Integer DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        cmd.CommandText = "ALTER TABLE materiali ADD Tprog Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        cmd.CommandText = "ALTER TABLE materiali ADD fT Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        ' The same five columns are also added one by one below, so any the combined statement did
        ' not create are still added, and those it did create only make their own ALTER fail.
        cmd.CommandText = "ALTER TABLE materiali ADD W100 Double DEFAULT 0, URrif Double DEFAULT 0, Wrif Double DEFAULT 0, fw Double DEFAULT 0, URprog Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cmd.CommandText = "ALTER TABLE materiali ADD W100 Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cmd.CommandText = "ALTER TABLE materiali ADD URrif Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cmd.CommandText = "ALTER TABLE materiali ADD Wrif Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cmd.CommandText = "ALTER TABLE materiali ADD fw Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cmd.CommandText = "ALTER TABLE materiali ADD URprog Double DEFAULT 0"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        ' These two UPDATEs set to 0 the fields that hold no value, and keep the others.
        cmd.CommandText = "UPDATE materiali SET lambdaD=IFNULL(lambdaD,0), tipo=IFNULL(tipo,0), Tprog=IFNULL(Tprog,0), fT=IFNULL(fT,0)"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        cmd.CommandText = "UPDATE materiali SET W100=IFNULL(W100,0), URrif=IFNULL(URrif,0), Wrif=IFNULL(Wrif,0), fw=IFNULL(fw,0), URprog=IFNULL(URprog,0)"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "pareti"

    ''' <summary>
    ''' Creates pareti, or deletes all its rows if it already exists, then does the same for
    ''' paretiMat, so a call on a populated file removes every stored wall and layer. salvaParete
    ''' calls it only after its INSERT fails with "no such table".
    ''' </summary>
    Public Shared Sub creaTabPareti(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE pareti ("
        strSql = strSql & "IDpar INT DEFAULT 0,"
        strSql = strSql & "cat varChar(6),"
        strSql = strSql & "tipoDato TINYINT DEFAULT 0,"
        strSql = strSql & "tipo INT DEFAULT 0,"
        strSql = strSql & "indDB INT DEFAULT 0,"
        strSql = strSql & "indSpess INT DEFAULT 0,"
        strSql = strSql & "descr TEXT,"
        strSql = strSql & "descrDett TEXT,"
        strSql = strSql & "orient INT DEFAULT 0,"
        ' bSupE is the one pareti column whose default is 4 rather than 0; salvaParete resets
        ' existing walls to 4 as well when it has to add the column.
        strSql = strSql & "bSupE TINYINT DEFAULT 4,"
        strSql = strSql & "bSupI TINYINT DEFAULT 0,"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "massaSup DOUBLE DEFAULT 0,"
        strSql = strSql & "U DOUBLE DEFAULT 0,"
        strSql = strSql & "indPte TINYINT DEFAULT 0,"
        strSql = strSql & "areaTot DOUBLE DEFAULT 0,"
        strSql = strSql & "chiInt DOUBLE DEFAULT 0,"
        strSql = strSql & "chiEst DOUBLE DEFAULT 0,"
        strSql = strSql & "indCol TINYINT DEFAULT 0,"
        strSql = strSql & "alpha DOUBLE DEFAULT 0,"
        strSql = strSql & "eps DOUBLE DEFAULT 0,"
        strSql = strSql & "incl DOUBLE DEFAULT 0,"
        strSql = strSql & "Rw DOUBLE DEFAULT 0,"
        strSql = strSql & "Lnw DOUBLE DEFAULT 0,"
        strSql = strSql & "datoAdd DOUBLE DEFAULT 0,"
        strSql = strSql & "tipoMass TINYINT DEFAULT 0,"
        strSql = strSql & "file varChar(255))"


        Dim cmd As New SQLiteCommand(strSql, cnn)


        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Only the "already exists" message empties the table; any other CREATE error is
            ' dropped and creaTabParetiMat still runs.
            If ex.Message Like "*already exists*" Then
                cmd.CommandText = "DELETE FROM pareti"
                cmd.ExecuteNonQuery()
            End If
        End Try
        creaTabParetiMat(cnn)

    End Sub

    ''' <summary>
    ''' Creates paretiMat or, when it exists, deletes all its rows; other CREATE errors are ignored.
    ''' </summary>
    Public Shared Sub creaTabParetiMat(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE paretiMat("
        strSql = strSql & "IDPar int DEFAULT 0,"
        strSql = strSql & "nr int DEFAULT 0,"
        strSql = strSql & "IDmat int DEFAULT 0,"
        strSql = strSql & "cat varchar(3),"
        strSql = strSql & "descr text DEFAULT '',"
        strSql = strSql & "descrMulti text DEFAULT '',"
        strSql = strSql & "spess double DEFAULT 0,"
        strSql = strSql & "lambda double DEFAULT 0,"
        strSql = strSql & "rho double DEFAULT 0,"
        strSql = strSql & "c double DEFAULT 0,"
        strSql = strSql & "mu double DEFAULT 0,"
        strSql = strSql & "epsInt double DEFAULT 0,"
        strSql = strSql & "epsEst double DEFAULT 0,"
        strSql = strSql & "vent tinyint DEFAULT 0,"
        strSql = strSql & "areaVent double DEFAULT 0,"
        strSql = strSql & "bUte tinyint DEFAULT 0)"
        Dim cmd As New SQLiteCommand(strSql, cnn)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*already exists*" Then
                cmd.CommandText = "DELETE FROM paretiMat"
                cmd.ExecuteNonQuery()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Writes one wall under IDpar: an INSERT with the core fields, then one UPDATE per group of
    ''' further columns, then its layers through salvaParMat and its ground-contact data through
    ''' salvaControTerra. Every UPDATE matches on IDpar. For most groups a failing UPDATE is
    ''' answered by adding the column, setting it on every row to a default and repeating the UPDATE
    ''' for this wall.
    ''' </summary>
    Public Shared Sub salvaParete(ByRef cnn As SQLiteConnection, ByRef pa As clsParete, ByVal IDpar As Integer)
        Dim cmd As New SQLiteCommand(cnn)
        Dim cat As String

        With pa
            Try
                cmd.CommandText = "INSERT INTO pareti (IDpar,tipoDato,descr,orient,spess,massaSup,U,indPte,areaTot,chiInt,chiEst,indCol,alpha,eps) VALUES (" & IDpar & "," & .tipoDato & ",'" & Apo2(.descr) & "'," & .orient & "," & VirgPunto(.spess.ToString) & "," & VirgPunto(.massaSup.ToString) & "," & VirgPunto(.U.ToString) & "," & .indPte & "," & VirgPunto(.areaTot.ToString) & "," & VirgPunto(.chiInt.ToString) & "," & VirgPunto(.chiEst.ToString) & "," & .indCol & "," & VirgPunto(.alpha.ToString) & "," & VirgPunto(.eps.ToString) & ")"
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Only a missing table is handled; any other INSERT error is dropped and the
                ' UPDATEs below run against whatever rows exist for IDpar.
                If ex.Message Like "*no such table*" Then
                    creaTabPareti(cnn)
                    cmd.CommandText = "INSERT INTO pareti (IDpar,tipoDato,descr,orient,spess,massaSup,U,indPte,areaTot,chiInt,chiEst,indCol,alpha,eps) VALUES (" & IDpar & "," & .tipoDato & ",'" & Apo2(.descr) & "'," & .orient & "," & VirgPunto(.spess.ToString) & "," & VirgPunto(.massaSup.ToString) & "," & VirgPunto(.U.ToString) & "," & .indPte & "," & VirgPunto(.areaTot.ToString) & "," & VirgPunto(.chiInt.ToString) & "," & VirgPunto(.chiEst.ToString) & "," & .indCol & "," & VirgPunto(.alpha.ToString) & "," & VirgPunto(.eps.ToString) & ")"
                    cmd.ExecuteNonQuery()
                End If
            End Try

            Try
                cmd.CommandText = "UPDATE pareti SET azienda='" & Apo2(.azienda) & "' WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' The column is added only when the message names azienda; any other error leaves
                ' this value unsaved.
                If ex.Message Like "*azienda*" Then
                    cmd.CommandText = "ALTER TABLE pareti ADD azienda TEXT DEFAULT ''"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE pareti SET azienda=''"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE pareti SET azienda='" & Apo2(.azienda) & "' WHERE IDpar=" & IDpar
                    cmd.ExecuteNonQuery()
                End If

            End Try

            Try
                cmd.CommandText = "UPDATE pareti SET YieH=" & VirgPunto(.Yie.ToString) & ", YieC=" & VirgPunto(.YieEst.ToString) & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                ' YieH and YieC are added in separate Try blocks, so if one already exists the
                ' other is still created; then every row gets 0 and this wall its own values, with
                ' any error there ignored.
                Try
                    cmd.CommandText = "ALTER TABLE pareti ADD YieH DOUBLE DEFAULT 0"
                    cmd.ExecuteNonQuery()

                Catch

                End Try
                Try
                    cmd.CommandText = "ALTER TABLE pareti ADD YieC DOUBLE DEFAULT 0"
                    cmd.ExecuteNonQuery()
                Catch ex2 As Exception

                End Try
                Try

                    cmd.CommandText = "UPDATE pareti SET YieH=0, YieC=0"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE pareti SET YieH=" & VirgPunto(.Yie.ToString) & ", YieC=" & VirgPunto(.YieEst.ToString) & " WHERE IDpar=" & IDpar
                    cmd.ExecuteNonQuery()
                Catch ex1 As Exception

                End Try
            End Try

            Try
                cmd.CommandText = "UPDATE pareti SET bIrr=" & .bIrr & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' bIrr is set to 1 on every existing wall when the column is first added, unlike
                ' most columns here, which reset to 0.
                cmd.CommandText = "ALTER TABLE pareti ADD bIrr TINYINT DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE pareti SET bIrr=1"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "UPDATE pareti SET bIrr=" & .bIrr & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()
            End Try

            Try
                cmd.CommandText = "UPDATE pareti SET bChius=" & .bChius & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' bChius is reset to 0 on every existing wall when the column is added, then set
                ' for this wall.
                cmd.CommandText = "ALTER TABLE pareti ADD bChius TINYINT DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE pareti SET bChius=0"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "UPDATE pareti SET bChius=" & .bChius & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()
            End Try

            Try
                cmd.CommandText = "UPDATE pareti SET bSupE=" & .bSupE & ", bSupI=" & .bSupI & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE pareti ADD bSupE TINYINT DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE pareti ADD bSupI TINYINT DEFAULT 0"
                cmd.ExecuteNonQuery()
                ' Existing walls get bSupE 4 and bSupI 0, matching the defaults creaTabPareti
                ' declares, even though these ALTERs declare 0.
                cmd.CommandText = "UPDATE pareti SET bSupE=4, bSupI=0"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "UPDATE pareti SET bSupE=" & .bSupE & ", bSupI=" & .bSupI & " WHERE IDpar=" & IDpar
                cmd.ExecuteNonQuery()

            End Try

            ' No fallback: indDB, indSpess and indCol are in the CREATE statement, so a failure
            ' here reaches the caller.
            cmd.CommandText = "UPDATE pareti SET indDB=" & .indDB & ", indSpess=" & .indSpess & ", indCol=" & .indCol & " WHERE IDpar=" & IDpar
            cmd.ExecuteNonQuery()

            cat = .cat
            ' Only the stored category is mapped; pa.cat keeps its value, and the checks further
            ' down test pa.cat. Parete becomes TPU and Solaio TSU; an empty or Nothing category,
            ' which VB's string comparison treats alike, becomes TPU when orient is above 0 and
            ' TSU otherwise, so orient 0 gives TSU. Any other value passes through unchanged.
            Select Case cat
                Case "Parete"
                    cat = "TPU"

                Case "Solaio"
                    cat = "TSU"

                Case ""
                    If .orient > 0 Then
                        cat = "TPU"
                    Else
                        cat = "TSU"
                    End If

            End Select
            cmd.Parameters.AddWithValue("@cat", If(cat, String.Empty))
            cmd.CommandText = "UPDATE pareti SET cat=@cat WHERE IDpar=" & IDpar
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' The column is added only when the message contains "cat"; the UPDATE is then run
                ' once more whatever the message, and an error there reaches the caller.
                If ex.Message Like "*cat*" Then
                    Try
                        ' A separate command runs the ALTER, so cmd keeps its UPDATE text and @cat
                        ' parameter for the rerun that follows.
                        Dim cmdAlter As New SQLiteCommand("ALTER TABLE pareti ADD cat VARCHAR(6)", cnn)
                        cmdAlter.ExecuteNonQuery()

                        cmdAlter.CommandText = "UPDATE pareti SET cat=''"
                        cmdAlter.ExecuteNonQuery()
                    Catch

                    End Try

                End If

                cmd.ExecuteNonQuery()
            End Try

            ' Written only when non-empty, so an empty descrDett leaves the column as it is, NULL
            ' on a new row since the column has no default.
            If .descrDett <> "" Then
                cmd.CommandText = "UPDATE pareti SET descrDett='" & Apo2(.descrDett) & "' WHERE IDpar=" & IDpar
                Try
                    cmd.ExecuteNonQuery()
                Catch exB As Exception

                    Try
                        ' As with cat, a separate command leaves cmd's UPDATE in place to rerun
                        ' once the column is added; every failure in this block is ignored.
                        Dim cmdAlter As New SQLiteCommand("ALTER TABLE pareti ADD descrDett TEXT", cnn)
                        cmdAlter.ExecuteNonQuery()
                        cmdAlter.CommandText = "UPDATE pareti SET descrDett=''"
                        cmdAlter.ExecuteNonQuery()

                        cmd.ExecuteNonQuery()

                    Catch

                    End Try


                End Try
            End If

            ' Rw is written only when nonzero; a zero leaves the new row at the column default 0.
            If .acu.Rw <> 0 Then
                cmd.CommandText = "UPDATE pareti SET Rw = " & VirgPunto(.acu.Rw.ToString) & " WHERE IDpar=" & IDpar
                Try
                    cmd.ExecuteNonQuery()
                Catch exR As Exception

                    Try
                        Dim cmdAlter As New SQLiteCommand("ALTER TABLE pareti ADD Rw DOUBLE DEFAULT 0", cnn)
                        cmdAlter.ExecuteNonQuery()
                        cmdAlter.CommandText = "UPDATE pareti SET Rw = 0"
                        cmdAlter.ExecuteNonQuery()

                        cmd.ExecuteNonQuery()

                    Catch ex As Exception

                    End Try

                End Try

            End If


            ' For TSU and PU, Lnw holds acu.Lnw; for AMU the same column holds acu.DeltaLw, so
            ' what a stored Lnw means depends on cat.
            If .cat = "TSU" Or .cat = "PU" Then
                cmd.CommandText = "UPDATE pareti SET Lnw=" & VirgPunto(.acu.Lnw.ToString) & " WHERE IDpar=" & IDpar
                Try
                    cmd.ExecuteNonQuery()
                Catch exL As Exception
                    Try
                        Dim cmdAlter As New SQLiteCommand("ALTER TABLE pareti ADD Lnw DOUBLE DEFAULT 0", cnn)
                        cmdAlter.ExecuteNonQuery()
                        cmdAlter.CommandText = "UPDATE pareti SET Lnw = 0"
                        cmdAlter.ExecuteNonQuery()

                        cmd.ExecuteNonQuery()

                    Catch

                    End Try

                End Try

            End If

            If .cat = "AMU" Then
                cmd.CommandText = "UPDATE pareti SET Lnw=" & VirgPunto(.acu.DeltaLw.ToString) & " WHERE IDPar=" & IDpar
                Try
                    cmd.ExecuteNonQuery()
                Catch exL As Exception
                    Try
                        Dim cmdAlter As New SQLiteCommand("ALTER TABLE pareti ADD Lnw DOUBLE DEFAULT 0", cnn)
                        cmdAlter.ExecuteNonQuery()

                        cmdAlter.CommandText = "UPDATE pareti SET Lnw = 0"
                        cmdAlter.ExecuteNonQuery()

                        cmd.ExecuteNonQuery()
                    Catch

                    End Try

                End Try

            End If

            ' Only categories starting with A store datoAdd, tipoMass and descrMatRes. Categories
            ' starting with AM always store rigDin in datoAdd; the others store acu.datoAdd when
            ' positive and rigDin otherwise. For example, AMU ends up with rigDin in datoAdd and
            ' DeltaLw in Lnw.
            If .cat Like "A*" Then
                If .cat Like "AM*" Then
                    cmd.CommandText = "UPDATE pareti SET datoAdd=" & VirgPunto(.acu.rigDin.ToString) & " WHERE IDpar=" & IDpar
                Else
                    If .acu.datoAdd > 0 Then
                        cmd.CommandText = "UPDATE pareti SET datoAdd=" & VirgPunto(.acu.datoAdd.ToString) & " WHERE IDpar=" & IDpar
                    Else
                        cmd.CommandText = "UPDATE pareti SET datoAdd=" & VirgPunto(.acu.rigDin.ToString) & " WHERE IDpar=" & IDpar
                    End If

                End If

                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Try
                        Dim cmdAlter As New SQLiteCommand("ALTER TABLE pareti ADD datoAdd DOUBLE DEFAULT 0", cnn)
                        cmdAlter.ExecuteNonQuery()
                        cmdAlter.CommandText = "UPDATE pareti SET datoAdd = 0"
                        cmdAlter.ExecuteNonQuery()

                        cmd.ExecuteNonQuery()

                    Catch

                    End Try
                End Try

                Try
                    cmd.CommandText = "UPDATE pareti SET tipoMass=" & .acu.tipoMass & " WHERE IDpar=" & IDpar
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Try
                        cmd.CommandText = "ALTER TABLE pareti ADD tipoMass TINYINT DEFAULT 0"
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = "UPDATE pareti SET tipoMass = 0"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE pareti SET tipoMass=" & .acu.tipoMass & " WHERE IDpar=" & IDpar
                        cmd.ExecuteNonQuery()

                    Catch

                    End Try
                End Try

                ' descrMatRes is added without a default and not reset, so other walls keep NULL
                ' there.
                Try
                    cmd.CommandText = "UPDATE pareti SET descrMatRes='" & Apo2(.acu.descrMatRes) & "' WHERE IDpar=" & IDpar
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Try
                        cmd.CommandText = "ALTER TABLE pareti ADD descrMatRes TEXT"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE pareti SET descrMatRes='" & Apo2(.acu.descrMatRes) & "' WHERE IDpar=" & IDpar
                        cmd.ExecuteNonQuery()
                    Catch e2 As Exception

                    End Try


                End Try

            End If


        End With

        ' Layers and ground data are saved after the wall row under the same IDpar; both first
        ' delete their previous rows for that IDpar.
        salvaParMat(cnn, pa, IDpar)
        salvaControTerra(cnn, pa.condSup.controTerra, IDpar)


    End Sub
    ''' <summary>
    ''' Replaces the layers of wall IDpar: deletes its paretiMat rows, then inserts pa.materiali in
    ''' list order numbered nr 1, 2, ..., so (IDpar, nr) identifies each layer for the UPDATEs that
    ''' follow. A missing paretiMat table makes the DELETE throw to the caller; the table is created
    ''' only through creaTabPareti.
    ''' </summary>
    Public Shared Sub salvaParMat(ByRef cnn As SQLiteConnection, ByRef pa As clsParete, ByVal IDpar As Integer)
        Dim cmd As New SQLiteCommand("DELETE FROM paretiMat WHERE IDpar=" & IDpar, cnn)

        cmd.ExecuteNonQuery()

        Dim nr As Integer
        With pa
            For Each mat As clsMateriale In .materiali
                nr += 1

                With mat
                    ' Parameters are cleared and @cat rebound for each layer, so every INSERT
                    ' carries its own category.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@cat", If(.cat, String.Empty))
                    ' Only cat is a parameter; descr goes through Apo2 and each number through
                    ' VirgPunto before being spliced into the SQL text.
                    cmd.CommandText = "INSERT INTO paretiMat (IDpar,nr,cat,descr,spess,lambda,rho,C,mu,vent,epsInt,epsEst,bUte) VALUES (" & IDpar & "," & nr & ",@cat,'" & Apo2(.descr) & "'," & VirgPunto(.spess.ToString) & "," & VirgPunto(.lambda.ToString) & "," & VirgPunto(.rho.ToString) & "," & VirgPunto(.C.ToString) & "," & VirgPunto(.mu.ToString) & "," & .vent & "," & VirgPunto(.epsInt.ToString) & "," & VirgPunto(.epsEst.ToString) & "," & .bUte & ")"
                    cmd.ExecuteNonQuery()
                    Try
                        cmd.CommandText = "UPDATE paretiMat SET descrMulti='" & Apo2(mat.descrMulti) & "' WHERE IDpar=" & IDpar & " AND nr=" & nr
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        ' On the first failure the column is added and reset on all rows, so later
                        ' layers succeed on the first try; the same holds for areaVent and IDmat
                        ' below.
                        cmd.CommandText = "ALTER TABLE paretiMat ADD descrMulti TEXT DEFAULT ''"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE paretiMat SET descrMulti=''"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE paretiMat SET descrMulti='" & Apo2(mat.descrMulti) & "' WHERE IDpar=" & IDpar & " AND nr=" & nr
                        cmd.ExecuteNonQuery()
                    End Try

                    Try
                        cmd.CommandText = "UPDATE paretiMat SET areavent = " & VirgPunto(mat.areaVent.ToString) & " WHERE IDpar = " & IDpar & " AND nr=" & nr
                        cmd.ExecuteNonQuery()
                    Catch e As Exception
                        cmd.CommandText = "ALTER TABLE paretiMat ADD areaVent DOUBLE DEFAULT 0"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE paretiMat SET areavent = 0"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE paretiMat SET areavent = " & VirgPunto(mat.areaVent.ToString) & " WHERE IDpar = " & IDpar & " AND nr=" & nr
                        cmd.ExecuteNonQuery()

                    End Try

                    Try
                        cmd.CommandText = "UPDATE paretiMat SET IDmat = " & mat.ID & " WHERE IDpar = " & IDpar & " AND nr=" & nr
                        cmd.ExecuteNonQuery()
                    Catch exM As Exception
                        cmd.CommandText = "ALTER TABLE paretiMat ADD IDmat INT DEFAULT 0"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE paretiMat SET IDmat = 0"
                        cmd.ExecuteNonQuery()

                        cmd.CommandText = "UPDATE paretiMat SET IDmat = " & mat.ID & " WHERE IDpar = " & IDpar & " AND nr=" & nr
                        cmd.ExecuteNonQuery()

                    End Try

                End With
            Next

        End With

    End Sub

    ''' <summary>
    ''' Returns the rows of one material as an array indexed by each row's nr: a single-row material
    ''' comes back in element 0, a layered one fills elements 1..n from rows with nr 1..n. Element 0
    ''' always exists, freshly created, even when no row matches. The filter depends on the optional
    ''' arguments, and the convLambda fields are read only when norma is empty or "ute". Any element
    ''' whose mu is -1 then gets its ur and sd arrays from sdvar.
    ''' </summary>
    Public Shared Function apriMateriale(ByVal cat As String, ByVal ID As Integer, ByRef cnn As SQLiteConnection, Optional ByVal norma As String = "", Optional ByVal azienda As String = "") As clsMateriale()
        Dim cmd As New SQLiteCommand
        Dim strSql As String
        ' No norma and no azienda: match on cat and ID. An azienda: match on azienda and ID only,
        ' ignoring cat, ordered by nr. Only a norma: match on cat, norma and ID.
        If norma = "" And azienda = "" Then
            strSql = "SELECT * FROM materiali WHERE cat = @cat AND ID = " & ID
            cmd.Parameters.AddWithValue("@cat", cat)
        Else
            If azienda <> "" Then
                strSql = "SELECT * FROM materiali WHERE  azienda=@azienda AND ID = " & ID & " ORDER BY nr"
                cmd.Parameters.AddWithValue("@azienda", azienda)
            Else
                strSql = "SELECT * FROM materiali WHERE cat = @cat AND norma=@norma AND ID = " & ID
                cmd.Parameters.AddWithValue("@cat", cat)
                cmd.Parameters.AddWithValue("@norma", norma)
            End If

        End If

        Dim rec As SQLiteDataReader

        cmd.Connection = cnn
        cmd.CommandText = strSql
        Try
            rec = cmd.ExecuteReader()
        Catch ex As Exception
            ' Any reader error leads to one retry; the table is created first only when the
            ' message says it is missing.
            If ex.Message Like "*no such table*" Then creaTabMateriali(cmd.Connection)
            rec = cmd.ExecuteReader()

        End Try
        Dim mat(0) As clsMateriale
        mat(0) = New clsMateriale
        Dim nr As Integer

        Do While rec.Read

            ' A row without an nr column or with a NULL nr counts as nr 0.
            Try
                nr = CInt(rec("nr"))
            Catch exNr As Exception
                nr = 0
            End Try

            ' ReDim Preserve keeps the earlier elements and sizes the array to nr + 1, so rows
            ' numbered 1, 2 and 3 give four elements, with element 0 still the object created
            ' above.
            If nr > 0 Then
                ReDim Preserve mat(nr)
                mat(nr) = New clsMateriale
            End If

            ' nr -1 is stored in element 0 as well.
            If nr = -1 Then nr = 0

            mat(nr).cat = rec("cat").ToString
            mat(nr).descr = rec("descr").ToString

            ' A layer takes element 0's descr, as it stands when the layer row is read, as its
            ' descrMulti.
            If nr > 0 Then mat(nr).descrMulti = mat(0).descr
            Try
                mat(nr).azienda = rec("azienda").ToString
            Catch ex As Exception

            End Try

            Try
                ' A missing or NULL spess becomes 0.0 instead of ending the read.
                mat(nr).spess = rec("spess")
            Catch exsp As Exception
                mat(nr).spess = 0.0#
            End Try

            mat(nr).rho = rec("rho")
            ' C and mu go through CDbl without a Try, so a NULL there throws to the caller, unlike
            ' spess.
            mat(nr).C = CDbl(rec("C")) * CalToJ
            mat(nr).mu = CDbl(rec("mu"))

            ' INA rows get vent from their description text: "fortemente" gives 2, "debolmente" 1,
            ' anything else 0; they never read lambda.
            If mat(nr).cat = "INA" Then
                If mat(nr).descr Like "*fortemente*" Then
                    mat(nr).vent = 2
                ElseIf mat(nr).descr Like "*debolmente*" Then
                    mat(nr).vent = 1
                Else
                    mat(nr).vent = 0
                End If
            Else

                mat(nr).lambda = rec("lambda")
            End If

            If mat(nr).cat = "RES" Then
                Try
                    ' rigDin is read only for RES rows and may be absent.
                    mat(nr).rigDin = rec("rigDin")
                Catch ex As Exception

                End Try
            End If

            ' Read without a Try, so for norma "" or "ute" an absent or NULL column throws to the
            ' caller.
            If norma = "" Or norma = "ute" Then
                With mat(nr).convLambda
                    .lambdaD = CDbl(rec("lambdaD"))
                    .Tprog = CDbl(rec("Tprog"))
                    .tipo = CInt(rec("tipo"))
                    .fT = rec("fT")
                    .w100 = rec("w100")
                    .urRif = rec("URrif")
                    .wRif = rec("Wrif")
                    .fw = rec("fw")
                    .urProg = rec("URprog")
                End With

            End If
        Loop

        rec.Close()

        ' sdvar is read only after the main reader is closed; every element with mu -1 is filled
        ' from rows with IDmat equal to ID, the material's ID, not from a per-layer key.
        For i As Integer = 0 To mat.Length - 1

            If mat(i).mu = -1.0 Then
                apriSdVar(mat(i), ID, cnn)
            End If
        Next

        Return mat
    End Function

    ''' <summary>
    ''' Fills mat.ur and mat.sd as parallel arrays, one entry per sdvar row for IDmat, in ascending
    ''' ur order. The arrays grow by one per row with ReDim Preserve from index 0. A missing table
    ''' or no rows leaves both arrays as they were.
    ''' </summary>
    Private Shared Sub apriSdVar(ByRef mat As clsMateriale, ByVal ID As Integer, ByRef cnn As SQLiteConnection)
        Dim cmd As New SQLiteCommand("SELECT * FROM sdvar WHERE IDmat=" & ID & " ORDER BY ur", cnn)

        Dim rec As SQLiteDataReader
        Try
            rec = cmd.ExecuteReader()
        Catch ex As Exception
            Exit Sub
        End Try


        Dim contUrVar As Integer
        Do While rec.Read
            ReDim Preserve mat.ur(contUrVar)
            ReDim Preserve mat.sd(contUrVar)
            mat.ur(contUrVar) = CDbl(rec("ur"))
            mat.sd(contUrVar) = CDbl(rec("sd"))
            contUrVar += 1
        Loop
        rec.Close()
    End Sub
    Public Shared Sub salvaMateriale(ByRef cnn As SQLiteConnection, ByRef mat As clsMateriale, ByVal ID As Integer, Optional ByVal nr As Integer = 0)
        Dim cmd As New SQLiteCommand(cnn)
        cmd.Parameters.AddWithValue("@cat", If(mat.cat, String.Empty))
        With mat
            Try


                ' C is divided by CalToJ before storing, undoing the multiplication apriMateriale
                ' applies on load.
                cmd.CommandText = "INSERT INTO materiali (ID,cat,descr,spess,rho,lambda,mu,C) VALUES (" & ID & ",@cat, '" & Apo2(.descr) & "'," & VirgPunto(.spess.ToString) & "," & VirgPunto(.rho.ToString) & "," & VirgPunto(.lambda.ToString) & "," & VirgPunto(.mu.ToString) & "," & VirgPunto((.C / CalToJ).ToString) & ")"
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                If ex.Message Like "*no such table*" Then
                    creaTabMateriali(cnn)
                    cmd.CommandText = "INSERT INTO materiali (ID,cat,descr,spess,rho,lambda,mu,C) VALUES (" & ID & ",@cat, '" & Apo2(.descr) & "'," & VirgPunto(.spess.ToString) & "," & VirgPunto(.rho.ToString) & "," & VirgPunto(.lambda.ToString) & "," & VirgPunto(.mu.ToString) & "," & VirgPunto((.C / CalToJ).ToString) & ")"
                    cmd.ExecuteNonQuery()
                End If

            End Try

            If .azienda <> "" Then
                Try
                    cmd.CommandText = "UPDATE materiali SET azienda='" & Apo2(.azienda) & "' WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()
                Catch exAz As Exception
                    ' A new azienda column gets 'UTE' as its default, and this row is set to 'UTE'
                    ' before its real value; all other rows keep 'UTE'.
                    cmd.CommandText = "ALTER TABLE materiali ADD azienda VARCHAR(255) DEFAULT 'UTE'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE materiali SET azienda='UTE' WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()


                    cmd.CommandText = "UPDATE materiali SET azienda='" & Apo2(.azienda) & "' WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()
                End Try
            End If

            If nr <> 0 Then
                Try
                    ' The nr=0 filter numbers only rows not yet numbered, so when layers are saved
                    ' one after another under the same ID and cat, only the row just inserted
                    ' receives nr. For example, saving layer 2 leaves the row already set to 1
                    ' untouched.
                    cmd.CommandText = "UPDATE materiali SET nr=" & nr & " WHERE ID=" & ID & " AND cat=@cat AND nr=0"
                    cmd.ExecuteNonQuery()

                Catch exNr As Exception

                    cmd.CommandText = "ALTER TABLE materiali ADD nr INTEGER DEFAULT 0"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE materiali SET nr=0"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE materiali SET nr=" & nr & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()

                End Try
            End If

            With .convLambda

                Try
                    cmd.CommandText = "UPDATE materiali SET lambdaD=" & VirgPunto(.lambdaD.ToString) & ",tipo=" & .tipo & ",Tprog=" & VirgPunto(.Tprog.ToString) & ",fT=" & VirgPunto(.fT.ToString) & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' The columns are added on connUte whatever cnn is, and the UPDATE is then
                    ' retried on cmd's own connection.
                    aggLamdaDmat(connUte)
                    cmd.CommandText = "UPDATE materiali SET lambdaD=" & VirgPunto(.lambdaD.ToString) & ",tipo=" & .tipo & ",Tprog=" & VirgPunto(.Tprog.ToString) & ",fT=" & VirgPunto(.fT.ToString) & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()
                End Try


                Try
                    cmd.CommandText = "UPDATE materiali SET W100=" & VirgPunto(.w100.ToString) & ", URrif=" & VirgPunto(.urRif.ToString) & ", Wrif=" & VirgPunto(.wRif.ToString) & ", fw=" & VirgPunto(.fw.ToString) & ", URprog=" & VirgPunto(.urProg.ToString) & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    aggLamdaDmat(connUte)
                    cmd.CommandText = "UPDATE materiali SET W100=" & VirgPunto(.w100.ToString) & ", URrif=" & VirgPunto(.urRif.ToString) & ", Wrif=" & VirgPunto(.wRif.ToString) & ", fw=" & VirgPunto(.fw.ToString) & ", URprog=" & VirgPunto(.urProg.ToString) & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()
                End Try


            End With

            ' rigDin is saved only for RES materials, matching apriMateriale, which reads it only
            ' for RES rows.
            If mat.cat = "RES" Then
                Try
                    cmd.CommandText = "UPDATE materiali SET rigDin=" & VirgPunto(mat.rigDin.ToString) & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    cmd.CommandText = "ALTER TABLE materiali ADD rigDin DOUBLE DEFAULT 0"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE materiali SET rigDin=0"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE materiali SET rigDin=" & VirgPunto(mat.rigDin.ToString) & " WHERE ID=" & ID & " AND cat=@cat"
                    cmd.ExecuteNonQuery()

                End Try
            End If

            ' mu -1 marks a material whose sd comes from the sdvar table; apriMateriale uses the
            ' same marker to load it back.
            If mat.mu = -1.0 Then
                salvaMuVar(cnn, mat, ID)
            End If

        End With

    End Sub
    ''' <summary>
    ''' Replaces the sd-versus-ur table of material ID: deletes its sdvar rows, creating the table
    ''' when missing, and inserts one row per index of mat.ur paired with mat.sd at the same index.
    ''' mat.sd must be at least as long as mat.ur; any error during the inserts ends the loop
    ''' silently and keeps the rows already written.
    ''' </summary>
    Public Shared Sub salvaMuVar(ByRef cnn As SQLiteConnection, ByRef mat As clsMateriale, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand(cnn)
        Try
            cmd.CommandText = "DELETE FROM sdvar WHERE IDmat=" & ID
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabSdVar(cnn)
                cmd.CommandText = "DELETE FROM sdvar WHERE IDmat=" & ID
                cmd.ExecuteNonQuery()
            End If
        End Try


        Try
            For i As Integer = 0 To mat.ur.Length - 1
                cmd.CommandText = "INSERT INTO sdvar (IDmat,ur,sd) VALUES (" & ID & "," & VirgPunto(mat.ur(i).ToString) & "," & VirgPunto(mat.sd(i).ToString) & ")"
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Creates sdvar; any error, including an existing table, is ignored and existing rows stay.
    ''' </summary>
    Public Shared Sub creaTabSdVar(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE sdvar ("
        strSql = strSql & "IDmat INTEGER DEFAULT (0),"
        strSql = strSql & "ur DOUBLE DEFAULT (0),"
        strSql = strSql & "sd DOUBLE DEFAULT (0))"

        Dim cmd As New SQLiteCommand(strSql, cnn)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the controterra row for wall ID into ct. A missing table returns before anything is
    ''' set, and with several rows only the first is read. All reads share one Try, so the first
    ''' NULL or absent column stops the filling and leaves the later fields unchanged.
    ''' </summary>
    Public Shared Sub apriControTerra(ByRef ct As clsControTerra, ByRef cnn As SQLiteConnection, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand("", cnn)
        cmd.CommandText = "SELECT * FROM controterra WHERE IDpar=" & ID
        Dim rec As SQLiteDataReader
        Try
            rec = cmd.ExecuteReader()
        Catch ex As Exception
            Exit Sub
        End Try

        If rec.HasRows Then
            Try
                rec.Read()
                ct.bVesp = CByte(rec("bVesp"))
                ct.P = CDbl(rec("P"))
                ct.z = CDbl(rec("z"))
                ct.h = CDbl(rec("h"))
                ct.spess = CDbl(rec("spess"))
                ct.area = CDbl(rec("area"))
                ct.Upav = CDbl(rec("Upav"))
                ct.tipoTerr = CByte(rec("tipoTerr"))
                ct.lambda = CDbl(rec("lambda"))
                ct.tipoScherm = CByte(rec("tipoScherm"))
                ct.fw = CDbl(rec("fw"))
                ct.eps = CDbl(rec("eps"))
                ct.vVent = CDbl(rec("vVent"))
            Catch ex As Exception

            End Try

        End If
        rec.Close()
    End Sub

    ''' <summary>
    ''' Replaces the ground rows for ID and configuration su.ambConf. The floor is written with
    ''' tipoPar 1 and the wall with tipoPar 2; configuration 1 adds tipoPar 3 for su.pavSosp. The
    ''' lungh column holds a different quantity per tipoPar: su.P for 1, su.z for 2, su.h for 3.
    ''' </summary>
    Public Shared Sub salvaTerra(ByRef cnn As SQLiteConnection, ByRef su As clsTerra, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand(cnn)
        cmd.CommandText = "DELETE FROM terra WHERE ID=" & ID & " AND tipo=" & su.ambConf
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The DELETE is rerun after creating the table; creaTabTerra empties an existing
            ' table, so it is called only on the missing-table message.
            If ex.Message Like "*no such table*" Then
                creaTabTerra(cnn)
                cmd.ExecuteNonQuery()

            End If

        End Try
        Dim par As clsParete = su.pavimento
        ' tipo holds su.ambConf, so all rows of one configuration share (ID, tipo), which is
        ' exactly what the DELETE above removes.
        cmd.CommandText = "INSERT INTO terra (ID,tipo,tipoPar,tipoDato,descr,spess,chi,U,area,lungh,tipoTerr,lambda) VALUES (" & ID & "," & su.ambConf & ",1," & par.tipoDato & ",'" & Apo2(par.descr) & "'," & VirgPunto(par.spess.ToString) & "," & VirgPunto(par.chiInt.ToString) & "," & VirgPunto(par.U.ToString) & "," & VirgPunto(par.areaTot.ToString) & "," & VirgPunto(su.P.ToString) & "," & su.tipoTerr & "," & VirgPunto(su.lambda.ToString) & ")"

        cmd.ExecuteNonQuery()

        par = su.muro
        cmd.CommandText = "INSERT INTO terra (ID,tipo,tipoPar,tipoDato,descr,spess,chi,U,area,lungh) VALUES (" & ID & "," & su.ambConf & ",2," & par.tipoDato & ",'" & Apo2(par.descr) & "'," & VirgPunto(par.spess.ToString) & "," & VirgPunto(par.chiInt.ToString) & "," & VirgPunto(par.U.ToString) & "," & VirgPunto(par.areaTot.ToString) & "," & VirgPunto(su.z.ToString) & ")"

        cmd.ExecuteNonQuery()

        If su.ambConf = 1 Then
            par = su.pavSosp
            ' For tipoPar 3 columns are reused: tipoTerr carries su.tipoScherm, lambda carries
            ' su.fw, V carries su.vVent and eps carries su.eps.
            cmd.CommandText = "INSERT INTO terra (ID,tipo,tipoPar,tipoDato,descr,spess,chi,U,area,lungh,tipoTerr,lambda,V,eps) VALUES (" & ID & "," & su.ambConf & ",3," & par.tipoDato & ",'" & Apo2(par.descr) & "'," & VirgPunto(par.spess.ToString) & "," & VirgPunto(par.chiInt.ToString) & "," & VirgPunto(par.U.ToString) & "," & VirgPunto(par.areaTot.ToString) & "," & VirgPunto(su.h.ToString) & "," & su.tipoScherm & "," & VirgPunto(su.fw.ToString) & "," & VirgPunto(su.vVent.ToString) & "," & VirgPunto(su.eps.ToString) & ")"
            cmd.ExecuteNonQuery()
        End If

    End Sub

    ''' <summary>
    ''' Replaces the controterra row for wall ID: a DELETE, creating the table and repeating the
    ''' DELETE when missing, an INSERT of the base fields, then an UPDATE for tipoScherm, fw, eps
    ''' and Vvent. There is no fallback for those four columns, so a table lacking them makes the
    ''' UPDATE throw to the caller.
    ''' </summary>
    Public Shared Sub salvaControTerra(ByRef cnn As SQLiteConnection, ByRef ct As clsControTerra, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand(cnn)
        cmd.CommandText = "DELETE FROM controterra WHERE IDpar=" & ID
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabControterra(cnn)
                cmd.ExecuteNonQuery()
            End If
        End Try

        With ct
            cmd.CommandText = "INSERT INTO controterra (IDpar,bVesp,P,z,h,spess,area,Upav,tipoTerr,lambda) VALUES (" & ID & "," & .bVesp & "," & VirgPunto(.P.ToString) & "," & VirgPunto(.z.ToString) & "," & VirgPunto(.h.ToString) & "," & VirgPunto(.spess.ToString) & "," & VirgPunto(.area.ToString) & "," & VirgPunto(.Upav.ToString) & "," & .tipoTerr & "," & VirgPunto(.lambda.ToString) & ")"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "UPDATE controterra SET tipoScherm=" & .tipoScherm & ", fw=" & VirgPunto(.fw.ToString) & ", eps=" & VirgPunto(.eps.ToString) & ", Vvent=" & VirgPunto(.vVent.ToString) & " WHERE IDpar=" & ID
            cmd.ExecuteNonQuery()

        End With
    End Sub

    ''' <summary>
    ''' Runs on cnn. Any error is ignored.
    ''' </summary>
    Public Shared Sub creaTabCondInt(ByRef cnn As SQLiteConnection)
        ' The defaults fill anything an INSERT leaves out: a row given only IDpar gets bDefault 1,
        ' indClass 3, Tint 20, PhiI 65, prodVap 0.25, ricAria 0.3 and btr 1.
        Dim strSql As String = "CREATE TABLE condint ("
        strSql = strSql & "IDpar INTEGER DEFAULT (0),"
        strSql = strSql & "bDefault TINYINT DEFAULT (1),"
        strSql = strSql & "tipoCondInt TINYINT DEFAULT (0),"
        strSql = strSql & "indClass TINYINT DEFAULT (3),"
        strSql = strSql & "Tint DOUBLE DEFAULT (20),"
        strSql = strSql & "PhiI DOUBLE DEFAULT (65),"
        strSql = strSql & "prodVap DOUBLE DEFAULT (0.25),"
        strSql = strSql & "vol DOUBLE DEFAULT (0),"
        strSql = strSql & "nCost TINYINT DEFAULT (1),"
        strSql = strSql & "ricAria DOUBLE DEFAULT (0.3),"
        strSql = strSql & "ricAria0 DOUBLE DEFAULT (0.2),"
        strSql = strSql & "ricAria1 DOUBLE DEFAULT (0.4),"
        strSql = strSql & "tipoAmbNrisc TINYINT DEFAULT (0),"
        strSql = strSql & "btr DOUBLE DEFAULT (1))"

        Dim cmd As New SQLiteCommand(strSql, cnn)

        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Creates controterra with every column salvaControTerra and apriControTerra use; any error,
    ''' including an existing table, is ignored.
    ''' </summary>
    Public Shared Sub creaTabControterra(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE controterra ("
        strSql = strSql & "IDpar INTEGER DEFAULT (0),"
        strSql = strSql & "bVesp TINYINT DEFAULT (0),"
        strSql = strSql & "P DOUBLE DEFAULT (0),"
        strSql = strSql & "z DOUBLE DEFAULT (0),"
        strSql = strSql & "h DOUBLE DEFAULT (0),"
        strSql = strSql & "spess DOUBLE DEFAULT (0),"
        strSql = strSql & "area DOUBLE DEFAULT (0),"
        strSql = strSql & "Upav DOUBLE DEFAULT (0),"
        strSql = strSql & "tipoTerr TINYINT DEFAULT (0),"
        strSql = strSql & "lambda DOUBLE DEFAULT (0),"
        strSql = strSql & "tipoScherm TINYINT DEFAULT (0),"
        strSql = strSql & "fw DOUBLE DEFAULT (0),"
        strSql = strSql & "eps DOUBLE DEFAULT (0),"
        strSql = strSql & "Vvent DOUBLE DEFAULT (0))"

        Dim cmd As New SQLiteCommand(strSql, cnn)

        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Creates terra, or deletes all its rows when it already exists. descr is declared without a
    ''' type, which SQLite accepts.
    ''' </summary>
    Public Shared Sub creaTabTerra(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE terra ("
        strSql = strSql & "ID INT DEFAULT 0,"
        strSql = strSql & "tipo TINYINT DEFAULT 0,"
        strSql = strSql & "tipoPar TINYINT DEFAULT 0,"
        strSql = strSql & "tipoDato TINYINT DEFAULT 0,"
        strSql = strSql & "descr,"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "chi DOUBLE DEFAULT 0,"
        strSql = strSql & "U DOUBLE DEFAULT 0,"
        strSql = strSql & "area DOUBLE DEFAULT 0,"
        strSql = strSql & "lungh DOUBLE DEFAULT 0,"
        strSql = strSql & "tipoTerr TINYINT DEFAULT 0,"
        strSql = strSql & "lambda DOUBLE DEFAULT 0,"
        strSql = strSql & "V DOUBLE DEFAULT 0,"
        strSql = strSql & "eps DOUBLE DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*already exists*" Then
                cmd.CommandText = "DELETE FROM terra"
                cmd.ExecuteNonQuery()
            End If

        End Try

    End Sub
#End Region
#Region "finestre"

    ''' <summary>
    ''' Adds the window geometry columns to a finestre table that lacks them, each ALTER in its own
    ''' Try so existing columns are skipped, then sets all seven to 0 on every row. The final UPDATE
    ''' has no Try, so it throws if a column could not be added. salvaFinestra calls it when its
    ''' geometry UPDATE fails and then repeats that UPDATE.
    ''' </summary>
    Private Shared Sub aggGeomFin(ByRef cnn As SQLiteConnection)
        'geometria di un infisso opaco
        Dim strSql As String = "ALTER TABLE finestre ADD tipo TINYINT DEFAULT 0"
        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try

        strSql = "ALTER TABLE finestre ADD opa  TINYINT DEFAULT 0"
        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try
        strSql = "ALTER TABLE finestre ADD Lw DOUBLE DEFAULT 0"
        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try
        strSql = "ALTER TABLE finestre ADD Hw DOUBLE DEFAULT 0"
        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try
        strSql = "ALTER TABLE finestre ADD Lg DOUBLE DEFAULT 0"
        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try
        strSql = "ALTER TABLE finestre ADD Hg DOUBLE DEFAULT 0"
        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try

        strSql = "ALTER TABLE finestre ADD Hg2 DOUBLE DEFAULT 0"
        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch


        End Try

        cmd.CommandText = "UPDATE finestre SET tipo=0, opa=0, Lw=0, Hw=0, Lg=0, Hg=0, Hg2=0"
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Creates finestre and finOrient; either one that already exists is emptied instead, so a call
    ''' removes all stored windows and orientations. salvaFinestra calls it only when its INSERT
    ''' reports a missing table.
    ''' </summary>
    Public Shared Sub creaTabFinestre(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE finestre ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "descr VARCHAR(255),"
        strSql = strSql & "area DOUBLE DEFAULT 0,"
        strSql = strSql & "Ff DOUBLE DEFAULT 0,"
        strSql = strSql & "per DOUBLE DEFAULT 0,"
        strSql = strSql & "U DOUBLE DEFAULT 0,"
        strSql = strSql & "g DOUBLE DEFAULT 0,"
        strSql = strSql & "eps DOUBLE DEFAULT 0,"
        strSql = strSql & "tipoDato TINYINT DEFAULT 0,"

        strSql = strSql & "indSpess TINYINT DEFAULT 0,"
        strSql = strSql & "indEps TINYINT DEFAULT 0,"
        strSql = strSql & "indGas TINYINT DEFAULT 0,"
        strSql = strSql & "tipo TINYINT DEFAULT 0,"
        strSql = strSql & "opa  TINYINT DEFAULT 0,"
        strSql = strSql & "Lw DOUBLE DEFAULT 0,"
        strSql = strSql & "Hw DOUBLE DEFAULT 0,"
        strSql = strSql & "Lg DOUBLE DEFAULT 0,"
        strSql = strSql & "Hg DOUBLE DEFAULT 0,"
        strSql = strSql & "Hg2 DOUBLE DEFAULT 0,"
        strSql = strSql & "tipoCalcScherm TINYINT DEFAULT 0,"
        strSql = strSql & "tau DOUBLE DEFAULT 0,"
        strSql = strSql & "rho DOUBLE DEFAULT 0,"

        strSql = strSql & "tipoTapp TINYINT DEFAULT 0,"
        strSql = strSql & "perm TINYINT DEFAULT 0,"
        strSql = strSql & "deltaR DOUBLE DEFAULT 0,"
        strSql = strSql & "tipoTenda TINYINT DEFAULT 0,"
        strSql = strSql & "trasm TINYINT DEFAULT 0,"
        strSql = strSql & "bEsterna TINYINT DEFAULT 0,"
        strSql = strSql & "rid DOUBLE DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Only the "already exists" message empties the table; the finOrient step below runs
            ' in either case.
            If ex.Message Like "*already exists*" Then
                cmd.CommandText = "DELETE FROM finestre"
                cmd.ExecuteNonQuery()
            End If
        End Try

        strSql = "CREATE TABLE finOrient ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "orient INT DEFAULT 0,"
        strSql = strSql & "nr INT DEFAULT 0,"
        strSql = strSql & "angOstrEst DOUBLE DEFAULT 0,"
        strSql = strSql & "angAggOrizz DOUBLE DEFAULT 0,"
        strSql = strSql & "angAggVert DOUBLE DEFAULT 0)"

        cmd.CommandText = strSql
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*already exists*" Then
                cmd.CommandText = "DELETE FROM finOrient"
                cmd.ExecuteNonQuery()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Creates finTelai and ignores any error. The other window child tables below follow the same
    ''' pattern: create, and swallow any error, so existing tables keep their rows.
    ''' </summary>
    Private Shared Sub creaTabFinTelai(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE finTelai ("
        strSql = strSql & "IDfin INT DEFAULT 0, "
        strSql = strSql & "descr TEXT DEFAULT '', "
        strSql = strSql & "tipoDato TINYINT DEFAULT 0, "
        strSql = strSql & "mat TINYINT DEFAULT 0, "
        strSql = strSql & "tipoMat TINYINT DEFAULT 0, "
        strSql = strSql & "spess DOUBLE DEFAULT 0, "
        strSql = strSql & "AprE DOUBLE DEFAULT 0, "
        strSql = strSql & "AprI DOUBLE DEFAULT 0, "
        strSql = strSql & "AsvE DOUBLE DEFAULT 0, "
        strSql = strSql & "AsvI DOUBLE DEFAULT 0, "
        strSql = strSql & "Af DOUBLE DEFAULT 0, "
        strSql = strSql & "Uf DOUBLE DEFAULT 0)"


        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub
    Private Shared Sub creaTabFinTrasp(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE finTrasp ("
        strSql = strSql & "descr TEXT DEFAULT '',"
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "nrVetri TINYINT DEFAULT 0,"
        strSql = strSql & "incl DOUBLE DEFAULT 0,"
        strSql = strSql & "g DOUBLE DEFAULT 0,"
        strSql = strSql & "Ag DOUBLE DEFAULT 0,"
        strSql = strSql & "Ug DOUBLE DEFAULT 0,"
        strSql = strSql & "bCalcU TINYINT DEFAULT 1,"
        strSql = strSql & "bCalcG TINYINT DEFAULT 1)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub
    Private Shared Sub creaTabFinVetri(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE finVetri ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "nr INT DEFAULT 0,"
        strSql = strSql & "descr VARCHAR(255),"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "lambda DOUBLE DEFAULT 0,"
        strSql = strSql & "eps DOUBLE DEFAULT 0,"
        strSql = strSql & "tau DOUBLE DEFAULT 0,"
        strSql = strSql & "rho DOUBLE DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' The emissivities default to 0.837, the value salvaFinTrasp also uses when it adds epsEst and
    ''' epsInt to finVetri.
    ''' </summary>
    Public Shared Sub creaTabVetri(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE vetri ("
        strSql = strSql & "ID INT DEFAULT 0,"
        strSql = strSql & "provDato VARCHAR(10) DEFAULT 'ute',"
        strSql = strSql & "azienda VARCHAR(255) DEFAULT '',"
        strSql = strSql & "descr VARCHAR(255),"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "lambda DOUBLE DEFAULT 0,"
        strSql = strSql & "epsEst DOUBLE DEFAULT 0.837,"
        strSql = strSql & "epsInt DOUBLE DEFAULT 0.837,"
        strSql = strSql & "tau DOUBLE DEFAULT 0,"
        strSql = strSql & "rho DOUBLE DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub
    Private Shared Sub creaTabFinInterc(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE finInterc ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "nr INT DEFAULT 0,"
        strSql = strSql & "IDgas TINYINT DEFAULT 0,"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "R DOUBLE DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub
    Private Shared Sub creaTabFinGiunti(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE finGiunti ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "tipo TINYINT DEFAULT 0,"
        strSql = strSql & "psi DOUBLE DEFAULT 0,"
        strSql = strSql & "lungh DOUBLE DEFAULT 0,"
        strSql = strSql & "bMiglio TINYINT DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub
    Private Shared Sub creaTabPannelli(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE pannelli ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "descr VARCHAR(255),"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "massaSup DOUBLE DEFAULT 0,"
        strSql = strSql & "area DOUBLE DEFAULT 0,"
        strSql = strSql & "U DOUBLE DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try
    End Sub
    Private Shared Sub creaTabPannMat(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE pannMat ("
        strSql = strSql & "IDfin INT DEFAULT 0,"
        strSql = strSql & "nr INT DEFAULT 0,"
        strSql = strSql & "cat VARCHAR(10),"
        strSql = strSql & "descr VARCHAR(255),"
        strSql = strSql & "spess DOUBLE DEFAULT 0,"
        strSql = strSql & "massaSup DOUBLE DEFAULT 0,"
        strSql = strSql & "res DOUBLE DEFAULT 0,"
        strSql = strSql & "vent TINYINT DEFAULT 0,"
        strSql = strSql & "epsInt DOUBLE DEFAULT 0,"
        strSql = strSql & "epsEst DOUBLE DEFAULT 0,"
        strSql = strSql & "bUte TINYINT DEFAULT 0)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Writes window IDfin: an INSERT of the base values, then UPDATEs for the type indices, the
    ''' oscur and scherm values, the shading calculation fields and the geometry, and finally frame,
    ''' glazing, joints and panel through their own save methods, each of which deletes its previous
    ''' rows for IDfin first.
    ''' </summary>
    Public Shared Sub salvaFinestra(ByRef cnn As SQLiteConnection, ByRef fi As clsFinestra, ByVal IDfin As Integer)
        Dim cmd As New SQLiteCommand(cnn)

        With fi
            ' trasp.g is stored here in finestre.g as well as in finTrasp.g, which salvaFinTrasp
            ' writes.
            cmd.CommandText = "INSERT INTO finestre (IDfin,descr,area,Ff,U,eps,g) VALUES (" & IDfin & ",'" & Apo2(.descr) & "'," & VirgPunto(.area.ToString) & "," & VirgPunto(.Ff.ToString) & "," & VirgPunto(.U.ToString) & "," & VirgPunto(.eps.ToString) & "," & VirgPunto(.trasp.g.ToString) & ")"
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                If ex.Message Like "*no such table*" Then
                    creaTabFinestre(cnn)
                    cmd.ExecuteNonQuery()
                End If
            End Try

            ' When the tipoDato UPDATE fails the value goes into bCalcU instead; apriFinestra
            ' reads bCalcU when tipoDato cannot be read, so the two fall back in step.
            cmd.CommandText = "UPDATE finestre SET tipoDato=" & fi.tipoDato & " WHERE IDfin=" & IDfin
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "UPDATE finestre SET bCalcU=" & fi.tipoDato & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            End Try
            ' indSpess, indEps, indGas and the oscur and scherm columns come from the CREATE
            ' statement and have no fallback; a failure reaches the caller.
            cmd.CommandText = "UPDATE finestre SET indSpess=" & .indSpess & ", indEps=" & .indEps & ", indGas=" & .indGas & " WHERE IDfin=" & IDfin
            cmd.ExecuteNonQuery()

            cmd.CommandText = "UPDATE finestre SET tipoTapp=" & .oscur.tipoTapp & ", perm=" & .oscur.perm & ", deltaR=" & VirgPunto(.oscur.DeltaR.ToString) & ", tipoTenda=" & .scherm.tipo & ", trasm=" & .scherm.bTrasm & ", bEsterna=" & .scherm.bEsterna & ", rid=" & VirgPunto(.scherm.rid.ToString) & " WHERE IDfin=" & IDfin
            cmd.ExecuteNonQuery()

            Try
                cmd.CommandText = "UPDATE finestre SET tipoCalcScherm=" & .scherm.tipoCalc & ", tau=" & VirgPunto(.scherm.tau.ToString) & ", rho=" & VirgPunto(.scherm.rho.ToString) & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE finestre ADD tipoCalcScherm TINYINT DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE finestre ADD tau DOUBLE DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE finestre ADD rho DOUBLE DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finestre SET tipoCalcScherm=0, tau=0, rho=0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finestre SET tipoCalcScherm=" & .scherm.tipoCalc & ", tau=" & VirgPunto(.scherm.tau.ToString) & ", rho=" & VirgPunto(.scherm.rho.ToString) & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            End Try

        End With
        With fi
            cmd.CommandText = "UPDATE finestre SET tipo=" & .tipo & ",opa=" & .bOpa & ",Lw=" & VirgPunto(.Lw.ToString) & ",Hw=" & VirgPunto(.Hw.ToString) & ",Lg=" & VirgPunto(.Lg.ToString) & ",Hg=" & VirgPunto(.Hg.ToString) & ",Hg2=" & VirgPunto(.Hg2.ToString) & " WHERE IDfin=" & IDfin
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' aggGeomFin adds the columns and zeros them on all rows; the same geometry
                ' UPDATE, still in cmd, is then rerun.
                aggGeomFin(cnn)
                cmd.ExecuteNonQuery()
            End Try
        End With


        ' Frame and glazing first, then joints, whose rows depend on fi.bOpa, then the panel.
        salvaFinTelaio(cnn, fi.telaio, IDfin)
        salvaFinTrasp(cnn, fi.trasp, IDfin)

        salvaFinGiunti(cnn, fi, IDfin)

        salvaFinPann(cnn, fi.pann, IDfin)

    End Sub

    ''' <summary>
    ''' Replaces the panel of window IDfin: its pannelli row and its pannMat layers, numbered from 1
    ''' in list order. Each layer stores massaSup and Res, from which apriFinPann derives rho and
    ''' lambda.
    ''' </summary>
    Private Shared Sub salvaFinPann(ByRef cnn As SQLiteConnection, ByRef pann As clsParete, ByVal IDfin As Integer)
        Dim cmd As New SQLiteCommand("DELETE FROM pannelli WHERE IDfin = " & IDfin, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                ' The DELETE is not rerun, because a freshly created table holds no rows for
                ' IDfin.
                creaTabPannelli(cnn)
            End If

        End Try

        With pann
            cmd.CommandText = "INSERT INTO pannelli (IDfin,descr,spess,massaSup,U) VALUES (" & IDfin & ",'" & Apo2(.descr) & "'," & VirgPunto(.spess.ToString) & "," & VirgPunto(.massaSup.ToString) & "," & VirgPunto(.U.ToString) & ")"
            cmd.ExecuteNonQuery()

            Try
                cmd.CommandText = "UPDATE pannelli SET area=" & VirgPunto(.areaTot.ToString) & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE pannelli ADD area DOUBLE DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE pannelli SET area=0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE pannelli SET area=" & VirgPunto(.areaTot.ToString) & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            End Try

        End With

        cmd.CommandText = "DELETE FROM pannMat WHERE IDfin = " & IDfin
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabPannMat(cnn)

            End If

        End Try

        Dim mat As clsMateriale
        ' Layers are numbered 1..Count from the list's 0-based positions, so nr is index + 1.
        For nr As Integer = 1 To pann.materiali.Count
            mat = pann.materiali(nr - 1)
            With mat
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@cat", If(.cat, String.Empty))
                cmd.CommandText = "INSERT INTO pannMat (IDfin,nr,cat,descr,spess,massaSup,res,vent,epsInt,epsEst,bUte) VALUES (" & IDfin & "," & nr & ",@cat,'" & Apo2(.descr) & "'," & VirgPunto(.spess.ToString) & "," & VirgPunto(.massaSup.ToString) & "," & VirgPunto(.Res.ToString) & "," & .vent & "," & VirgPunto(.epsInt.ToString) & "," & VirgPunto(.epsEst.ToString) & "," & .bUte & ")"
                cmd.ExecuteNonQuery()
            End With

        Next


    End Sub

    ''' <summary>
    ''' Replaces the joint rows for IDfin according to fi.bOpa: below 2 the transparent joint is
    ''' written with tipo 1 and its bMiglio, above 0 the panel joint with tipo 2. So bOpa 0 writes
    ''' only tipo 1, 1 writes both, and 2 writes only tipo 2.
    ''' </summary>
    Private Shared Sub salvaFinGiunti(ByRef cnn As SQLiteConnection, ByRef fi As clsFinestra, ByVal IDfin As Integer)
        Dim cmd As New SQLiteCommand("DELETE FROM finGiunti WHERE IDfin = " & IDfin, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabFinGiunti(cnn)

            End If

        End Try
        Dim gi As clsGiunto
        If fi.bOpa < 2 Then
            gi = fi.giuntoTrasp
            With gi
                cmd.CommandText = "INSERT INTO finGiunti (IDfin,tipo,psi,lungh,bMiglio) VALUES (" & IDfin & ",1," & VirgPunto(.psi.ToString) & "," & VirgPunto(.lungh.ToString) & "," & .bMiglio & ")"
                gi = Nothing
                cmd.ExecuteNonQuery()
            End With

        End If

        If fi.bOpa > 0 Then
            gi = fi.giuntoPann
            With gi
                cmd.CommandText = "INSERT INTO finGiunti (IDfin,tipo,psi,lungh) VALUES (" & IDfin & ",2," & VirgPunto(.psi.ToString) & "," & VirgPunto(.lungh.ToString) & ")"
                gi = Nothing
                cmd.ExecuteNonQuery()
            End With

        End If

    End Sub

    ''' <summary>
    ''' Replaces the glazing of IDfin across three tables: one finTrasp row, one finVetri row per
    ''' pane and one finInterc row per gap. Panes come from trasp.vetro(1..nrVetri) and gaps from
    ''' trasp.intGas(1..nrVetri-1), both 1-based; triple glazing writes panes 1-3 and gaps 1-2, and
    ''' nrVetri 1 writes no gap.
    ''' </summary>
    Private Shared Sub salvaFinTrasp(ByRef cnn As SQLiteConnection, ByRef trasp As clsTrasp, ByVal IDfin As Integer)
        Dim cmd As New SQLiteCommand("DELETE FROM finTrasp WHERE IDfin = " & IDfin, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabFinTrasp(cnn)

            End If

        End Try

        With trasp

            ' Ag holds trasp.area and Ug holds trasp.U; apriFinTrasp maps them back the same way.
            cmd.CommandText = "INSERT INTO finTrasp (IDfin,nrVetri,incl,Ag,Ug) VALUES (" & IDfin & "," & .nrVetri & "," & VirgPunto(.incl.ToString) & "," & VirgPunto(.area.ToString) & "," & VirgPunto(.U.ToString) & ")"
            cmd.ExecuteNonQuery()

            Try
                cmd.CommandText = "UPDATE finTrasp SET descr='" & Apo2(.descr) & "' WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            Catch exd As Exception
                cmd.CommandText = "ALTER TABLE finTrasp ADD descr TEXT DEFAULT ''"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTrasp SET descr=''"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTrasp SET descr='" & Apo2(.descr) & "' WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            End Try

            Try
                cmd.CommandText = "UPDATE finTrasp SET g=" & VirgPunto(.g.ToString) & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE finTrasp ADD g DOUBLE DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTrasp SET g=" & VirgPunto(.g.ToString) & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            End Try

            Try
                cmd.CommandText = "UPDATE finTrasp SET bCalcU=" & .bCalcU.ToString & ", bCalcG=" & .bCalcG.ToString & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE finTrasp ADD bCalcU TINYINT DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE finTrasp ADD bCalcG TINYINT DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTrasp SET bCalcU=1, bCalcG=1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTrasp SET bCalcU=" & .bCalcU.ToString & ", bCalcG=" & .bCalcG.ToString & " WHERE IDfin=" & IDfin
                cmd.ExecuteNonQuery()

            End Try

        End With

        cmd.CommandText = "DELETE FROM finVetri WHERE IDfin = " & IDfin
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabFinVetri(cnn)

            End If

        End Try

        Dim v As clsVetro
        With trasp
            For i As Integer = 1 To .nrVetri
                v = .vetro(i)
                cmd.CommandText = "INSERT INTO finVetri (IDfin,nr,descr,spess,lambda,tau,rho) VALUES (" & IDfin & "," & i & ",'" & Apo2(v.descr) & "'," & VirgPunto(v.spess.ToString) & "," & VirgPunto(v.lambda.ToString) & "," & VirgPunto(v.tau.ToString) & "," & VirgPunto(v.rho.ToString) & ")"
                cmd.ExecuteNonQuery()

                Try
                    cmd.CommandText = "UPDATE finVetri SET epsEst=" & VirgPunto(v.epsEst.ToString) & ",epsInt=" & VirgPunto(v.epsInt.ToString) & " WHERE IDfin=" & IDfin & " AND nr=" & i
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' epsEst and epsInt are added separately so an existing one does not block the
                    ' other; all rows then get 0.837 before this pane gets its own values.
                    Try
                        cmd.CommandText = "ALTER TABLE finVetri ADD epsEst DOUBLE DEFAULT 0.837"
                        cmd.ExecuteNonQuery()
                    Catch

                    End Try
                    Try
                        cmd.CommandText = "ALTER TABLE finVetri ADD epsInt DOUBLE DEFAULT 0.837"
                        cmd.ExecuteNonQuery()
                    Catch

                    End Try
                    cmd.CommandText = "UPDATE finVetri SET epsEst=0.837,epsInt=0.837"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE finVetri SET epsEst=" & VirgPunto(v.epsEst.ToString) & ",epsInt=" & VirgPunto(v.epsInt.ToString) & " WHERE IDfin=" & IDfin & " AND nr=" & i
                    cmd.ExecuteNonQuery()

                End Try

            Next

        End With

        cmd.CommandText = "DELETE FROM finInterc WHERE IDfin = " & IDfin
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabFinInterc(cnn)
                ' Here the DELETE is rerun after creating the table; for the other child tables it
                ' is not.
                cmd.ExecuteNonQuery()
            End If
        End Try

        With trasp
            For i As Integer = 1 To .nrVetri - 1
                Dim gas = .intGas(i)
                cmd.CommandText = "INSERT INTO finInterc (IDfin,nr,IDgas,spess,R) VALUES (" & IDfin & "," & i & "," & gas.IDgas & "," & VirgPunto(gas.spess.ToString) & "," & VirgPunto(gas.R.ToString) & ")"
                gas = Nothing
                cmd.ExecuteNonQuery()


            Next
        End With


    End Sub


    ''' <summary>
    ''' Replaces the frame row for IDfin: inserts a row holding only IDfin, then fills it with
    ''' UPDATEs so that each further column can be added on demand. Column names differ from the
    ''' class: AprE and AprI hold Afe and Afi, AsvE and AsvI hold Afde and Afdi, Af holds area, Uf
    ''' holds U and mat holds indMat.
    ''' </summary>
    Private Shared Sub salvaFinTelaio(ByRef cnn As SQLiteConnection, ByRef tel As clsTelaio, ByVal IDfin As Integer)
        Dim cmd As New SQLiteCommand("DELETE FROM finTelai WHERE IDfin = " & IDfin, cnn)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message Like "*no such table*" Then
                creaTabFinTelai(cnn)

            End If
        End Try
        cmd.CommandText = "INSERT INTO finTelai (IDfin) VALUES (" & IDfin & ")"
        cmd.ExecuteNonQuery()

        Try
            cmd.CommandText = "UPDATE finTelai SET descr='" & Apo2(tel.descr) & "' WHERE IDfin=" & IDfin
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            cmd.CommandText = "ALTER TABLE finTelai ADD descr TEXT DEFAULT ''"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "UPDATE finTelai SET descr='' "
            cmd.ExecuteNonQuery()

            cmd.CommandText = "UPDATE finTelai SET descr='" & Apo2(tel.descr) & "' WHERE IDfin=" & IDfin
            cmd.ExecuteNonQuery()

        End Try

        With tel
            ' These columns are in the CREATE statement and have no fallback; a failure reaches
            ' the caller.
            cmd.CommandText = "UPDATE finTelai SET mat = " & .indMat & ", spess = " & VirgPunto(.spess.ToString) & ", AprE = " & VirgPunto(.Afe.ToString) & ", AprI = " & VirgPunto(.Afi.ToString) & ", AsvE = " & VirgPunto(.Afde.ToString) & ", AsvI = " & VirgPunto(.Afdi.ToString) & ", Af= " & VirgPunto(.area.ToString) & ", Uf = " & VirgPunto(.U.ToString) & " WHERE IDfin = " & IDfin
            cmd.ExecuteNonQuery()

            Try
                cmd.CommandText = "UPDATE finTelai SET tipoMat = " & .tipoMat & " WHERE IDfin = " & IDfin
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE finTelai ADD tipoMat TINYINT DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTelai SET tipoMat = 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTelai SET tipoMat = " & .tipoMat & " WHERE IDfin = " & IDfin
                cmd.ExecuteNonQuery()

            End Try

            Try
                cmd.CommandText = "UPDATE finTelai SET tipoDato = " & .tipoDato & " WHERE IDfin = " & IDfin
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                cmd.CommandText = "ALTER TABLE finTelai ADD tipoDato TINYINT DEFAULT 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTelai SET tipoDato = 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE finTelai SET tipoDato = " & .tipoDato & " WHERE IDfin = " & IDfin
                cmd.ExecuteNonQuery()
            End Try

        End With

    End Sub

    ''' <summary>
    ''' Loads a window over OleDb from tables keyed on ID rather than IDfin, with different column
    ''' names: Aw for area, gas for the gap gas, nome for layer descriptions. The child tables are
    ''' read one after another on the same command, and optional columns are skipped by empty Try
    ''' blocks. Panel layers are appended to fin.pann.materiali, so they add to any layers it
    ''' already held.
    ''' </summary>
    Public Shared Sub apriFinestraMdb(ByRef fin As clsFinestra, ByVal ID As Integer, ByRef cnn As OleDb.OleDbConnection)
        Dim cmd As New OleDbCommand("SELECT * FROM finestre WHERE ID = " & ID, cnn)
        Dim rec As OleDbDataReader = cmd.ExecuteReader
        rec.Read()
        With fin
            .descr = rec("descr").ToString

            ' Geometry shares one Try: the first absent column stops the rest, leaving the later
            ' geometry fields unchanged.
            Try
                .tipo = rec("tipo")
                .bOpa = rec("opa")

                .Lw = rec("Lw")
                .Hw = rec("Hw")
                .Lg = rec("Lg")
                .Hg = rec("Hg")
                .Hg2 = rec("Hg2")


            Catch ex As Exception

            End Try

            .area = rec("Aw")
            .U = rec("U")

        End With

        rec.Close()

        ' The same command is reused for each table, and each reader is closed before the next
        ' ExecuteReader because the connection serves one open reader at a time.
        cmd.CommandText = "SELECT * FROM finTelai WHERE ID = " & ID
        rec = cmd.ExecuteReader
        If rec.HasRows Then
            rec.Read()
            With fin.telaio
                .indMat = rec("mat")
                Try
                    .tipoDato = rec("tipoMat")
                Catch ex As Exception

                End Try

                .spess = rec("spess")
                .Afe = rec("AprE")
                .Afi = rec("AprI")
                .Afde = rec("AsvE")
                .Afdi = rec("AsvI")
                .U = rec("Uf")
            End With
        End If
        rec.Close()

        cmd.CommandText = "SELECT * FROM finVetri WHERE ID = " & ID & " ORDER BY nr"
        rec = cmd.ExecuteReader
        Dim vetr As clsVetro
        Do While rec.Read
            With fin.trasp

                ' Panes are placed by their nr into trasp.vetro, so the stored numbering decides
                ' the slot.
                vetr = .vetro(rec("nr"))
                vetr.descr = rec("descr").ToString
                vetr.spess = rec("spess")
                vetr.lambda = rec("lambda")
                Try
                    vetr.epsInt = rec("epsInt")
                    vetr.epsEst = rec("epsEst")
                Catch ex As Exception
                    ' A table with a single eps column gives the same value to both faces.
                    vetr.epsInt = rec("eps")
                    vetr.epsEst = rec("eps")
                End Try

                vetr.tau = rec("tau")
                vetr.rho = rec("rho")

            End With

        Loop
        rec.Close()

        cmd.CommandText = "SELECT * FROM finInterc WHERE ID = " & ID & " ORDER BY nr"
        rec = cmd.ExecuteReader
        Dim intGas As clsIntercGas
        Do While rec.Read
            intGas = fin.trasp.intGas(rec("nr"))
            intGas.IDgas = rec("gas")
            intGas.spess = rec("spess")
            intGas.R = rec("R")

        Loop
        rec.Close()


        cmd.CommandText = "SELECT * FROM finTrasp WHERE ID = " & ID
        rec = cmd.ExecuteReader
        If rec.HasRows Then
            rec.Read()
            With fin.trasp
                .nrVetri = rec("nrVetri")
                .incl = rec("incl")
                .U = rec("Ug")
            End With

        End If

        rec.Close()


        cmd.CommandText = "SELECT * FROM finGiunti WHERE ID = " & ID
        rec = cmd.ExecuteReader

        Dim gi As clsGiunto
        Do While rec.Read

            ' tipo 2 rows go to the panel joint and any other value to the transparent joint; only
            ' tipo 1 carries bMiglio.
            If CInt(rec("tipo")) = 2 Then
                gi = fin.giuntoPann
            Else
                gi = fin.giuntoTrasp
            End If

            With gi

                If CInt(rec("tipo")) = 1 Then .bMiglio = rec("bMiglio")
                .psi = rec("psi")
                .lungh = rec("lungh")
            End With

        Loop

        rec.Close()

        cmd.CommandText = "SELECT * FROM pannelli WHERE ID = " & ID
        rec = cmd.ExecuteReader
        If rec.HasRows Then
            rec.Read()
            With fin.pann
                .descr = rec("descr").ToString
                .U = rec("U")
            End With
        End If

        rec.Close()

        cmd.CommandText = "SELECT * FROM pannMat WHERE ID = " & ID & " ORDER BY nr"
        rec = cmd.ExecuteReader
        Dim mat As clsMateriale
        Do While rec.Read
            mat = New clsMateriale
            mat.cat = rec("cat").ToString
            mat.descr = rec("nome").ToString
            mat.spess = rec("spess")
            ' rho is rebuilt as massaSup / spess and, for non-INA layers, lambda as spess / Res;
            ' spess 0.05, massaSup 20 and Res 1.25 give rho 400 and lambda 0.04. These are Double
            ' divisions, so a zero divisor gives an infinite or NaN value rather than an error.
            mat.rho = CDbl(rec("massaSup")) / CDbl(rec("spess"))
            If mat.cat = "INA" Then
                mat.vent = rec("Vent")
                mat.epsEst = rec("epsEst")
                mat.epsInt = rec("epsInt")
            Else
                mat.lambda = CDbl(rec("spess")) / CDbl(rec("Res"))
            End If
            mat.bUte = rec("bUte")

            fin.pann.materiali.Add(mat)
        Loop

        rec.Close()

    End Sub

    ''' <summary>
    ''' Loads window ID from the tables salvaFinestra writes: the finestre row first, then frame and
    ''' glazing, then fin.calcFw, then joints and panel, and fin.calcUcorr once every part is
    ''' loaded. ID must exist in finestre, because the row is read without checking the reader and
    ''' the first column read throws on an empty result.
    ''' </summary>
    Public Shared Sub apriFinestra(ByRef fin As clsFinestra, ByVal ID As Integer, ByRef cnn As SQLiteConnection)
        Dim cmd As New SQLiteCommand("SELECT * FROM finestre WHERE IDfin = " & ID, cnn)
        Dim rec As SQLiteDataReader = cmd.ExecuteReader
        rec.Read()
        With fin
            .descr = rec("descr").ToString

            ' Geometry shares one Try, so on a table without these columns the rest of the
            ' geometry keeps its previous values.
            Try
                .tipo = CByte(rec("tipo"))
                .bOpa = CByte(rec("opa"))
                .Lw = CDbl(rec("Lw"))
                .Hw = CDbl(rec("Hw"))
                .Lg = CDbl(rec("Lg"))
                .Hg = CDbl(rec("Hg"))
                .Hg2 = CDbl(rec("Hg2"))

            Catch ex As Exception

            End Try


            ' area, the index fields, Ff, U, eps and the oscur and scherm columns are read without
            ' a Try; an absent or NULL one throws to the caller.
            .area = CDbl(rec("area"))
            Try
                ' Mirrors salvaFinestra: where tipoDato could not be written, the value is in
                ' bCalcU.
                .tipoDato = CByte(rec("tipoDato"))
            Catch exM As Exception
                .tipoDato = CByte(rec("bCalcU"))
            End Try

            .indSpess = CByte(rec("indSpess"))
            .indEps = CByte(rec("indEps"))
            .indGas = CByte(rec("indGas"))

            .Ff = CDbl(rec("Ff"))
            .U = CDbl(rec("U"))
            .eps = CDbl(rec("eps"))

            .oscur.tipoTapp = CByte(rec("tipoTapp"))
            .oscur.perm = CByte(rec("perm"))
            .oscur.DeltaR = CDbl(rec("deltaR"))
            ' tipo and bTrasm recompute tau and rho in tipoCalc 2, so the stored ones come after.
            .scherm.tipo = CByte(rec("tipoTenda"))
            .scherm.bTrasm = CByte(rec("trasm"))
            .scherm.bEsterna = CByte(rec("bEsterna"))
            ' On a table without these columns, tipoCalc, tau and rho keep what they had after the
            ' lines above.
            Try
                .scherm.tipoCalc = CByte(rec("tipoCalcScherm"))
                .scherm.tau = CDbl(rec("tau"))
                .scherm.rho = CDbl(rec("rho"))
            Catch

            End Try

            .scherm.rid = CDbl(rec("rid"))

        End With

        rec.Close()

        apriFinTelai(cnn, fin.telaio, ID)
        apriFinTrasp(cnn, fin.trasp, ID)
        ' calcFw runs once frame and glazing are loaded and before joints and panel; calcUcorr at
        ' the end therefore sees every part.
        fin.calcFw()

        apriFinGiunti(cnn, fin, ID)
        apriFinPann(cnn, fin.pann, ID)


        fin.calcUcorr()

    End Sub

    ''' <summary>
    ''' Reads the joint rows for ID into fin's two joints, as apriFinestraMdb does: tipo 2 into
    ''' giuntoPann, other values into giuntoTrasp, bMiglio only for tipo 1. Any error, including a
    ''' missing table, ends the read silently and keeps what was already set.
    ''' </summary>
    Private Shared Sub apriFinGiunti(ByRef cnn As SQLiteConnection, ByRef fin As clsFinestra, ByVal ID As Integer)
        Try
            Dim cmd As New SQLiteCommand("SELECT * FROM finGiunti WHERE IDfin = " & ID, cnn)
            Dim rec As SQLiteDataReader = cmd.ExecuteReader()
            Dim gi As clsGiunto
            Do While rec.Read

                If CInt(rec("tipo")) = 2 Then
                    gi = fin.giuntoPann
                Else
                    gi = fin.giuntoTrasp
                End If

                With gi
                    If CInt(rec("tipo")) = 1 Then .bMiglio = CByte(rec("bMiglio"))
                    .psi = CDbl(rec("psi"))
                    .lungh = CDbl(rec("lungh"))
                End With
            Loop

            rec.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reads panes, gaps and the finTrasp row in three independent Try blocks, so a failure in one
    ''' still lets the others load. Panes and gaps are placed by their nr into trasp.vetro and
    ''' trasp.intGas, the same 1-based positions salvaFinTrasp wrote.
    ''' </summary>
    Private Shared Sub apriFinTrasp(ByRef cnn As SQLiteConnection, ByRef trasp As clsTrasp, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand("", cnn)

        Try
            cmd.CommandText = "SELECT * FROM finVetri WHERE IDfin = " & ID & " ORDER BY nr"
            Dim rec As SQLiteDataReader = cmd.ExecuteReader
            Dim vetr As clsVetro
            Do While rec.Read
                ' rec("nr") is the index, so each stored pane number must fall within
                ' trasp.vetro's range; otherwise the Try ends the pane read.
                vetr = trasp.vetro(rec("nr"))
                vetr.descr = rec("descr").ToString
                vetr.spess = rec("spess")
                vetr.lambda = rec("lambda")
                Try
                    vetr.epsInt = rec("epsInt")
                    vetr.epsEst = rec("epsEst")
                Catch ex As Exception
                    vetr.epsInt = rec("eps")
                    vetr.epsEst = rec("eps")
                End Try
                vetr.tau = rec("tau")
                vetr.rho = rec("rho")
            Loop
            rec.Close()
        Catch ex As Exception

        End Try

        Try
            cmd.CommandText = "SELECT * FROM finInterc WHERE IDfin = " & ID & " ORDER BY nr"
            Dim rec As SQLiteDataReader = cmd.ExecuteReader
            Dim intGas As clsIntercGas
            Do While rec.Read
                intGas = trasp.intGas(rec("nr"))
                intGas.IDgas = rec("IDgas")
                intGas.spess = rec("spess")
                intGas.R = rec("R")
            Loop
            rec.Close()
        Catch ex As Exception

        End Try


        Try
            cmd.CommandText = "SELECT * FROM finTrasp WHERE IDfin = " & ID
            Dim rec As SQLiteDataReader = cmd.ExecuteReader
            If rec.HasRows Then
                rec.Read()
                With trasp
                    Try
                        .descr = rec("descr").ToString
                    Catch ex As Exception

                    End Try

                    Try
                        ' bCalcG and bCalcU share a Try: if bCalcG is absent, bCalcU is not read
                        ' either.
                        .bCalcG = rec("bCalcG")
                        .bCalcU = rec("bCalcU")
                    Catch ex As Exception

                    End Try
                    .nrVetri = rec("nrVetri")
                    .incl = rec("incl")
                    .g = rec("g")
                    .U = rec("Ug")
                    ' The stored Ag replaces trasp.area only when positive, so a stored 0 keeps
                    ' the area already held.
                    If CDbl(rec("Ag")) > 0 Then .area = rec("Ag")

                End With
            End If

            rec.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the frame row for ID into tel. descr, tipoMat and tipoDato are optional; a failure on
    ''' any other column ends the read silently and keeps the fields set so far.
    ''' </summary>
    Private Shared Sub apriFinTelai(ByRef cnn As SQLiteConnection, ByRef tel As clsTelaio, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand("SELECT * FROM finTelai WHERE IDfin = " & ID, cnn)
        Dim rec As SQLiteDataReader
        Try
            rec = cmd.ExecuteReader
            If rec.HasRows Then
                rec.Read()
                With tel
                    Try
                        .descr = rec("descr").ToString
                    Catch ex As Exception
                    End Try

                    .indMat = rec("mat")
                    Try
                        .tipoMat = rec("tipoMat")
                    Catch
                    End Try

                    Try
                        .tipoDato = rec("tipoDato")
                    Catch

                    End Try
                    ' Column names map back to the class as salvaFinTelaio wrote them: Af to area,
                    ' AprE and AprI to Afe and Afi, AsvE and AsvI to Afde and Afdi, Uf to U.
                    .spess = rec("spess")
                    .area = rec("Af")
                    .Afe = rec("AprE")
                    .Afi = rec("AprI")
                    .Afde = rec("AsvE")
                    .Afdi = rec("AsvI")



                    .U = rec("Uf")

                End With
            End If

            rec.Close()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Reads back what salvaFinPann wrote: the pannelli row and the pannMat layers in nr order,
    ''' with rho and lambda derived from massaSup and res as in apriFinestraMdb. A missing table
    ''' or row leaves pann as it was.
    ''' </summary>
    Private Shared Sub apriFinPann(ByRef cnn As SQLiteConnection, ByRef pann As clsParete, ByVal ID As Integer)
        Dim cmd As New SQLiteCommand("SELECT * FROM pannelli WHERE IDfin = @IDfin", cnn)
        Dim rec As SQLiteDataReader
        ' The @IDfin parameter stays bound when the command text switches to pannMat below, so
        ' both queries use the same ID.
        cmd.Parameters.AddWithValue("@IDfin", ID)
        Try
            rec = cmd.ExecuteReader
            If rec.HasRows Then
                rec.Read()
                With pann
                    .descr = rec("descr").ToString
                    .spess = CDbl(rec("spess"))
                    .massaSup = CDbl(rec("massaSup"))
                    .U = CDbl(rec("U"))
                    ' The stored area, written from areaTot by salvaFinPann, is read into area(0).
                    .area(0) = CDbl(rec("area"))
                End With
            End If
            rec.Close()

            cmd.CommandText = "SELECT * FROM pannMat WHERE IDfin = @IDfin ORDER BY nr"
            rec = cmd.ExecuteReader
            Dim mat As clsMateriale
            Do While rec.Read
                mat = New clsMateriale
                mat.cat = rec("cat").ToString
                mat.descr = rec("descr").ToString
                mat.spess = CDbl(rec("spess"))
                ' Both operands are Double, so a zero spess or res yields an infinite or NaN value
                ' here rather than an exception.
                mat.rho = CDbl(rec("massaSup")) / CDbl(rec("spess"))
                If mat.cat = "INA" Then
                    mat.vent = CByte(rec("vent"))
                    mat.epsEst = CDbl(rec("epsEst"))
                    mat.epsInt = CDbl(rec("epsInt"))
                Else
                    mat.lambda = CDbl(rec("spess")) / CDbl(rec("res"))
                End If
                mat.bUte = CByte(rec("bUte"))
                ' Layers are appended, so pann.materiali keeps any layers it already held.
                pann.materiali.Add(mat)
            Loop
            rec.Close()
        Catch

        End Try

    End Sub
#End Region

#Region "anagrafica e PROGETTAZIONE"

    ''' <summary>
    ''' Creates anagr. There is no Try, so unlike most creaTab methods an error, such as the table
    ''' already existing, reaches the caller.
    ''' </summary>
    Public Shared Sub creaTabAnagr(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE anagr ("
        strSql = strSql & "ID INTEGER DEFAULT (0),"
        strSql = strSql & "committente TEXT,"
        strSql = strSql & "indirizzo TEXT,"
        strSql = strSql & "telefono TEXT,"
        strSql = strSql & "email TEXT,"
        strSql = strSql & "esecutore TEXT,"
        strSql = strSql & "commento TEXT)"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        cmd.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Creates prog, again without a Try. A row given only descr gets tipoCondInt 1, Tint 20, PhiI
    ''' 65, prodVap 0.25 and ricAria 0.3 from the defaults.
    ''' </summary>
    Public Shared Sub creaTabProg(ByRef cnn As SQLiteConnection)
        Dim strSql As String = "CREATE TABLE prog ("
        strSql = strSql & "descr TEXT,"
        strSql = strSql & "IDprov INTEGER DEFAULT (0),"
        strSql = strSql & "IDcom INTEGER DEFAULT (0),"
        strSql = strSql & "alt DOUBLE DEFAULT (0),"
        strSql = strSql & "tipoCondInt TINYINT DEFAULT (1),"
        strSql = strSql & "indClass TINYINT DEFAULT (0),"
        strSql = strSql & "Tint DOUBLE DEFAULT (20),"
        strSql = strSql & "PhiI DOUBLE DEFAULT (65),"
        strSql = strSql & "prodVap DOUBLE DEFAULT (0.25),"
        strSql = strSql & "ricAria DOUBLE DEFAULT (0.3),"
        strSql = strSql & "vol DOUBLE DEFAULT (0))"

        Dim cmd As New SQLiteCommand(strSql, cnn)
        cmd.ExecuteNonQuery()

    End Sub

#End Region

End Class
