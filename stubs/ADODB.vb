' Stand-in for ADODB (Jet/ADO via COM, not on this machine), over SQLite: the Connection and
' Recordset members WinAppEGK calls. A Recordset always works as a client-side cursor.
Imports System.Collections.Generic
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports JetSqlite

Namespace Global.ADODB
    Public Enum ConnectModeEnum
        adModeShareExclusive = 12
    End Enum

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenKeyset = 1
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Class Connection
        Public Property ConnectionString As String
        Public Property Mode As ConnectModeEnum
        Friend Db As SqliteConnection

        Public Sub Open(Optional ConnectionString As String = "")
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Db = Jet.Open(Me.ConnectionString)
        End Sub

        ''' <summary>Runs a statement. "ALTER DATABASE PASSWORD new old" changes the file's password,
        ''' only on a connection opened with Mode = adModeShareExclusive.</summary>
        Public Sub Execute(CommandText As String)
            ' Execute returns nothing in this stub, whereas ADO's Execute returns a Recordset.
            Dim password = Regex.Match(CommandText, "^\s*ALTER\s+DATABASE\s+PASSWORD\s+(\S+)\s+(\S+)\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not password.Success Then
                Jet.Run(Db, CommandText)
            ElseIf Mode <> ConnectModeEnum.adModeShareExclusive Then
                Throw New InvalidOperationException("The database password can only be changed on a connection opened exclusively.")
            Else
                Jet.SetPassword(Db, password.Groups(1).Value, password.Groups(2).Value)
            End If
        End Sub

        Public Sub Close()
            Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class Recordset
        Public Property ActiveConnection As Connection
        Public Property CursorLocation As CursorLocationEnum
        Public Property CursorType As CursorTypeEnum
        Public Property LockType As LockTypeEnum
        Public Property Source As String
        Private rows As DataTable
        Private current As DataRow
        Private position As Integer

        ''' <summary>A SELECT loads all its rows and makes the first one current; any other statement is run.</summary>
        Public Sub Open()
            ' CursorLocation, CursorType and LockType are ignored in this stub, and every
            ' recordset holds a loaded copy of all its rows; in ADO these properties choose the
            ' cursor and the locking.
            If Jet.IsSelect(Source) Then
                rows = Jet.Query(ActiveConnection.Db, Source)
                position = 0
                current = If(rows.Rows.Count > 0, rows.Rows(0), Nothing)
            Else
                Jet.Run(ActiveConnection.Db, Source)
            End If
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return rows.Rows.Count
            End Get
        End Property

        ''' <summary>True once MoveNext has passed the last record, and at once for no records.</summary>
        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= rows.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            ' In this stub, MoveNext past the end only raises position; ADO raises an error when
            ' EOF is already True.
            position += 1
            current = If(EOF, Nothing, rows.Rows(position))
        End Sub

        Public ReadOnly Property Fields(Name As String) As Field
            Get
                Dim column = rows.Columns(Name)   ' found whatever the case of Name
                If column Is Nothing Then Throw New IndexOutOfRangeException("The recordset has no field '" & Name & "'.")
                Return New Field(Me, column)
            End Get
        End Property

        Default Public ReadOnly Property Item(Name As String) As Field
            Get
                Return Fields(Name)
            End Get
        End Property

        Friend ReadOnly Property CurrentRow As DataRow
            Get
                If current Is Nothing Then Throw New InvalidOperationException("The recordset has no current record.")
                Return current
            End Get
        End Property

        Public Sub AddNew()
            current = rows.NewRow()
            rows.Rows.Add(current)
        End Sub

        ''' <summary>Writes the current record: a new one is INSERTed into the table named in FROM and
        ''' gets its autoincrement key back; a changed one is UPDATEd by the table's primary key.</summary>
        Public Sub Update()
            Dim db = ActiveConnection.Db
            Dim table = Regex.Match(Source, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim key = CStr(Jet.Scalar(db, "SELECT name FROM pragma_table_info(@p0) WHERE pk > 0", table))
            Dim names As New List(Of String), parameters As New List(Of String), values As New List(Of Object)
            If current.RowState = DataRowState.Added Then
                For Each column As DataColumn In rows.Columns
                    If Not IsDBNull(current(column)) Then
                        names.Add("[" & column.ColumnName & "]") : parameters.Add("@p" & values.Count) : values.Add(current(column))
                    End If
                Next
                Jet.Execute(db, "INSERT INTO [" & table & "] (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", parameters) & ")", values.ToArray())
                If rows.Columns.Contains(key) Then current(key) = Jet.Scalar(db, "SELECT last_insert_rowid()")
            ElseIf current.RowState = DataRowState.Modified Then
                For Each column As DataColumn In rows.Columns
                    If Not Equals(current(column), current(column, DataRowVersion.Original)) Then
                        names.Add("[" & column.ColumnName & "] = @p" & values.Count) : values.Add(current(column))
                    End If
                Next
                values.Add(current(key, DataRowVersion.Original))
                If names.Count > 0 Then Jet.Execute(db, "UPDATE [" & table & "] SET " & String.Join(", ", names) & " WHERE [" & key & "] = @p" & names.Count, values.ToArray())
            End If
            current.AcceptChanges()
        End Sub

        Public Sub Close()
            rows = Nothing
            current = Nothing
        End Sub
    End Class

    Public Class Field
        Private ReadOnly owner As Recordset
        Private ReadOnly column As DataColumn

        Friend Sub New(Owner As Recordset, Column As DataColumn)
            Me.owner = Owner
            Me.column = Column
        End Sub

        Public Property Value As Object
            Get
                Return owner.CurrentRow(column)
            End Get
            Set(Value As Object)
                owner.CurrentRow(column) = Jet.ToType(Value, column.DataType)
            End Set
        End Property
    End Class
End Namespace
