' Stand-in for the System.Data.OleDb classes that the library uses. Mono has no OLE DB and the
' Jet provider that reads Access files does not exist off Windows. Declared with the framework's
' full names, these classes take precedence over the framework's and hand the work to
' System.Data.SQLite: the file named by the connection string's Data Source is opened as an SQLite
' database (an Access file is, here, an SQLite file holding the same tables), keyed with the Jet
' OLEDB:Database Password. Only the members that the library calls.
Imports System.Data.SQLite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Public ConnectionString As String = ""
        Friend conn As SQLiteConnection

        ''' <summary>
        ''' A missing file fails to open, as with Jet.
        ''' </summary>
        Public Sub Open()
            Dim percorso As String = "", psw As String = ""
            For Each parte As String In ConnectionString.Split(";"c)
                Dim pos As Integer = parte.IndexOf("="c)
                If pos < 0 Then Continue For
                Select Case parte.Substring(0, pos).Trim().ToLowerInvariant()
                    Case "data source"
                        percorso = parte.Substring(pos + 1).Trim()
                    Case "jet oledb:database password"
                        psw = parte.Substring(pos + 1)
                End Select
            Next
            Dim csb As New SQLiteConnectionStringBuilder()
            csb.DataSource = percorso
            csb.FailIfMissing = True
            If psw <> "" Then csb.Password = psw
            conn = New SQLiteConnection(csb.ConnectionString)
            conn.Open()
        End Sub

        Public Sub Close()
            If conn IsNot Nothing Then conn.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If conn IsNot Nothing Then conn.Dispose()
            conn = Nothing
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend valori As New Collections.Generic.List(Of Object)

        ''' <summary>
        ''' OLE DB parameters are positional: the name is not used, and the n-th value added goes
        ''' to the n-th ?.
        ''' </summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            valori.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Public Connection As OleDbConnection
        Public CommandText As String = ""
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim cmd As New SQLiteCommand(CommandText, Connection.conn)
            ' SQLite binds unnamed parameters to the ? placeholders in order.
            For Each v As Object In Parameters.valori
                cmd.Parameters.Add(New SQLiteParameter With {.Value = v})
            Next
            Return New OleDbDataReader(cmd.ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly rec As SQLiteDataReader

        Friend Sub New(ByVal reader As SQLiteDataReader)
            rec = reader
        End Sub

        Public Function Read() As Boolean
            Return rec.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return rec(name)
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return rec.HasRows
            End Get
        End Property

        Public Sub Close()
            rec.Close()
        End Sub
    End Class

End Namespace
