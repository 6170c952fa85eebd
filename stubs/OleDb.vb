' Stand-in for System.Data.OleDb with the Jet provider (Jet/ADO via COM, not on this machine), over
' SQLite. Compiled into the program, these types take the place of Mono's unimplemented ones.
Imports Mono.Data.Sqlite
Imports JetSqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Db As SqliteConnection

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public Sub Open()
            Db = Jet.Open(ConnectionString)
        End Sub

        Public Sub Close()
            Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection

        Public Sub New(CommandText As String, Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        ''' <summary>Reads the whole result, with Jet's column types, on the open connection.</summary>
        Public Function ExecuteReader() As DataTableReader
            Return Jet.Query(Connection.Db, CommandText).CreateDataReader()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Sub New(SelectCommandText As String, SelectConnectionString As String)
            SelectCommand = New OleDbCommand(SelectCommandText, New OleDbConnection(SelectConnectionString))
        End Sub

        ''' <summary>Adds the rows of the SELECT to the table (and its columns, if it has none yet),
        ''' opening and closing the connection unless it is open already.</summary>
        Public Sub Fill(DataTable As DataTable)
            Dim connection = SelectCommand.Connection
            Dim opened = connection.Db Is Nothing
            If opened Then connection.Open()
            DataTable.Load(SelectCommand.ExecuteReader())
            If opened Then connection.Close()
        End Sub
    End Class
End Namespace
