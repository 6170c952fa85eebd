' Stand-in for ADOX (Jet/ADO via COM, not on this machine), over SQLite: the catalog members
' mod_AccessMDB calls to create the database file and its tables.
Imports System.Collections.Generic
Imports JetSqlite

Namespace Global.ADOX
    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adVarWChar = 202
    End Enum

    Public Class Catalog
        Public Property ActiveConnection As ADODB.Connection
        Public ReadOnly Property Tables As New Tables(Me)

        ''' <summary>Creates the database file with the password of the connection string, and opens it.</summary>
        Public Sub Create(ConnectString As String)
            Jet.Create(ConnectString)
            ActiveConnection = New ADODB.Connection
            ActiveConnection.Open(ConnectString)
        End Sub
    End Class

    Public Class Tables
        Private ReadOnly owner As Catalog

        Friend Sub New(Owner As Catalog)
            Me.owner = Owner
        End Sub

        ''' <summary>Creates the table in the catalog's database.</summary>
        Public Sub Append(Item As Table)
            Item.ParentCatalog = owner
            Dim definitions As New List(Of String)
            For Each c In Item.Columns.List
                definitions.Add("[" & c.Name & "] " & c.Definition())
            Next
            Jet.Execute(owner.ActiveConnection.Db, "CREATE TABLE [" & Item.Name & "] (" & String.Join(", ", definitions) & ")")
        End Sub
    End Class

    Public Class Table
        Public Property Name As String
        Public Property ParentCatalog As Catalog
        Public ReadOnly Property Columns As New Columns
        Public ReadOnly Property Indexes As New Indexes(Me)
    End Class

    Public Class Columns
        Friend ReadOnly List As New List(Of Column)

        Public Sub Append(Item As String, Optional Type As DataTypeEnum = DataTypeEnum.adVarWChar, Optional DefinedSize As Integer = 0)
            List.Add(New Column With {.Name = Item, .Type = Type, .DefinedSize = DefinedSize})
        End Sub

        Default Public ReadOnly Property Item(Name As String) As Column
            Get
                Return List.Find(Function(c) String.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class Column
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property DefinedSize As Integer
        Private ReadOnly values As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Description, Nullable and "Jet OLEDB:Allow Zero Length" are kept but change
        ''' nothing (SQLite columns take Null and "" anyway); Autoincrement makes the column the key.</summary>
        Public ReadOnly Property Properties(Name As String) As [Property]
            Get
                If Not values.ContainsKey(Name) Then values(Name) = New [Property]
                Return values(Name)
            End Get
        End Property

        Friend ReadOnly Property IsAutoincrement As Boolean
            Get
                Return values.ContainsKey("Autoincrement") AndAlso CBool(values("Autoincrement").Value)
            End Get
        End Property

        ''' <summary>The SQLite column type; a Jet Yes/No column is never Null.</summary>
        Friend Function Definition() As String
            If IsAutoincrement Then Return "INTEGER PRIMARY KEY AUTOINCREMENT"
            Select Case Type
                Case DataTypeEnum.adInteger : Return "INTEGER"
                Case DataTypeEnum.adDouble : Return "DOUBLE"
                Case DataTypeEnum.adDate : Return "DATETIME"
                Case DataTypeEnum.adBoolean : Return "BIT NOT NULL DEFAULT 0"
                Case Else : Return "VARCHAR(" & DefinedSize & ")"
            End Select
        End Function
    End Class

    Public Class [Property]
        Public Property Value As Object
    End Class

    Public Class Index
        Public Property Name As String
        Public Property PrimaryKey As Boolean
        Public Property Unique As Boolean
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Indexes
        Private ReadOnly owner As Table

        Friend Sub New(Owner As Table)
            Me.owner = Owner
        End Sub

        ''' <summary>Creates the index on the table, which must already be in the catalog. A primary key
        ''' on the autoincrement column exists already. SQLite index names are global, so the index is
        ''' named after its table too.</summary>
        Public Sub Append(Item As Index)
            Dim names As New List(Of String)
            For Each c In Item.Columns.List
                names.Add("[" & c.Name & "]")
            Next
            Dim key = owner.Columns.List.Find(Function(c) c.IsAutoincrement)
            If Item.PrimaryKey AndAlso key IsNot Nothing AndAlso names.Count = 1 AndAlso Item.Columns(key.Name) IsNot Nothing Then Return
            Jet.Execute(owner.ParentCatalog.ActiveConnection.Db, "CREATE " & If(Item.Unique OrElse Item.PrimaryKey, "UNIQUE ", "") &
                        "INDEX [" & owner.Name & "_" & Item.Name & "] ON [" & owner.Name & "] (" & String.Join(", ", names) & ")")
        End Sub
    End Class
End Namespace
