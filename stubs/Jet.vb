' Stand-in for the Jet database engine behind ADODB, ADOX and System.Data.OleDb (Jet/ADO via COM,
' not on this machine), over SQLite: the helper those three stand-ins share. The .mdb path is the
' SQLite file itself; its database password is kept in the file, in the table jet_password.
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.JetSqlite
    Friend Module Jet
        ''' <summary>The value of one key of a connection string; keys ignore case, parts are trimmed, empty parts (";;") are skipped.</summary>
        Function Part(ConnectionString As String, Key As String) As String
            For Each item In ConnectionString.Split(";"c)
                Dim i = item.IndexOf("="c)
                If i > 0 AndAlso String.Equals(item.Substring(0, i).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then
                    Return item.Substring(i + 1).Trim()
                End If
            Next
            Return ""
        End Function

        Private Function Connect(Path As String) As SqliteConnection
            Dim db As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = Path}.ConnectionString)
            db.Open()
            Return db
        End Function

        ''' <summary>Opens an existing database file and checks its password, as Jet does.</summary>
        Function Open(ConnectionString As String) As SqliteConnection
            Dim path = Part(ConnectionString, "Data Source")
            If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("Could not find file '" & path & "'.", path)
            Dim db = Connect(path)
            If CStr(Scalar(db, "SELECT Password FROM jet_password")) <> Part(ConnectionString, "Jet OLEDB:Database Password") Then
                db.Close()
                Throw New UnauthorizedAccessException("Not a valid password.")
            End If
            Return db
        End Function

        ''' <summary>Creates a new database file holding only its password; an existing file is not touched.</summary>
        Sub Create(ConnectionString As String)
            Dim path = Part(ConnectionString, "Data Source")
            If IO.File.Exists(path) Then Throw New IO.IOException("Database already exists: " & path)
            Using db = Connect(path)
                Execute(db, "CREATE TABLE jet_password (Password TEXT)")
                Execute(db, "INSERT INTO jet_password (Password) VALUES (@p0)", Part(ConnectionString, "Jet OLEDB:Database Password"))
            End Using
        End Sub

        ''' <summary>ALTER DATABASE PASSWORD: the old password must be the one the file has.</summary>
        Sub SetPassword(Db As SqliteConnection, NewPassword As String, OldPassword As String)
            If CStr(Scalar(Db, "SELECT Password FROM jet_password")) <> OldPassword Then Throw New UnauthorizedAccessException("Not a valid password.")
            Execute(Db, "UPDATE jet_password SET Password = @p0", NewPassword)
        End Sub

        ''' <summary>A command for SQL this stand-in builds itself, with Values bound to @p0, @p1, ...</summary>
        Private Function Command(Db As SqliteConnection, Sql As String, Values As Object()) As SqliteCommand
            Dim cmd As New SqliteCommand(Sql, Db)
            For i = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(Values(i)))
            Next
            Return cmd
        End Function

        Sub Execute(Db As SqliteConnection, Sql As String, ParamArray Values As Object())
            Using cmd = Command(Db, Sql, Values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Function Scalar(Db As SqliteConnection, Sql As String, ParamArray Values As Object()) As Object
            Using cmd = Command(Db, Sql, Values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Function IsSelect(JetSql As String) As Boolean
            Return Regex.IsMatch(JetSql, "^\s*SELECT\b", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>Runs a statement of the program's own (Jet) SQL.</summary>
        Sub Run(Db As SqliteConnection, JetSql As String)
            Execute(Db, Translate(JetSql))
        End Sub

        ''' <summary>Reads the whole result of the program's own (Jet) SQL, with Jet's types: integer
        ''' columns as Integer, Yes/No as Boolean, dates as Date, text as String, Null as DBNull.</summary>
        Function Query(Db As SqliteConnection, JetSql As String) As DataTable
            Dim table As New DataTable
            Using cmd = Command(Db, Translate(JetSql), {}), reader = cmd.ExecuteReader()
                For i = 0 To reader.FieldCount - 1
                    Dim type = reader.GetFieldType(i)
                    table.Columns.Add(reader.GetName(i), If(type Is GetType(Long), GetType(Integer), type))
                Next
                Dim values(reader.FieldCount - 1) As Object
                While reader.Read()
                    reader.GetValues(values)
                    table.Rows.Add(values)
                End While
            End Using
            table.AcceptChanges()
            Return table
        End Function

        ''' <summary>Jet SQL as SQLite takes it: no trailing ";", True/False outside string literals
        ''' as -1/0, and "UPDATE t SET t.col = ..." without the table name in front of the columns set.</summary>
        Function Translate(JetSql As String) As String
            Dim sql = JetSql.Trim().TrimEnd(";"c, " "c)
            Dim updated = Regex.Match(sql, "^UPDATE\s+\[?(\w+)", RegexOptions.IgnoreCase)
            Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")   ' the odd parts are the string literals
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = Regex.Replace(parts(i), "\bTrue\b", "-1", RegexOptions.IgnoreCase)
                parts(i) = Regex.Replace(parts(i), "\bFalse\b", "0", RegexOptions.IgnoreCase)
                If updated.Success Then
                    parts(i) = Regex.Replace(parts(i), "(\bSET\s+|,\s*)\[?" & Regex.Escape(updated.Groups(1).Value) & "\]?\.", "$1", RegexOptions.IgnoreCase)
                End If
            Next
            Return String.Concat(parts)
        End Function

        ''' <summary>A value as stored: dates as ISO text (so that Max() and ordering work), Booleans as -1/0.</summary>
        Function ToDb(Value As Object) As Object
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf Value Is Boolean Then Return If(CBool(Value), -1, 0)
            Return If(Value, DBNull.Value)
        End Function

        ''' <summary>A value written to a field, converted to the field's type as Jet does (a String to a
        ''' date column is read as a date in the current culture).</summary>
        Function ToType(Value As Object, Type As Type) As Object
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DBNull.Value
            If Type Is GetType(Date) Then Return CDate(Value)
            If Type Is GetType(Boolean) Then Return CBool(Value)
            If Type Is GetType(Integer) Then Return CInt(Value)
            If Type Is GetType(Double) Then Return CDbl(Value)
            If Type Is GetType(String) Then Return CStr(Value)
            Return Value
        End Function
    End Module
End Namespace
