''' <summary>
''' Builds the Jet database file and its tables through ADOX, and changes its password through
''' ADODB. The connection, catalog, table and index objects are module fields shared by every
''' Create_tbl_ method. Only one build may run at a time, and the tables are made only through
''' CreateTable, which sets ws first.
''' </summary>
Module mod_AccessMDB
    ''' <summary>
    ''' Provider ends with a semicolon because callers append "Data Source=" right after it. Without
    ''' it, two connection-string keys would run together into one.
    ''' </summary>
    Public Provider As String = "Provider=Microsoft.Jet.OLEDB.4.0;"
    ''' <summary>
    ''' Only CreateTable assigns, opens and closes this connection, and ws works through it while
    ''' the tables are built. setPW opens its own local connection instead and never touches this
    ''' field.
    ''' </summary>
    Dim db As ADODB.Connection
    ''' <summary>
    ''' Holds the password the file currently has, from the setting Kennwort in the program's
    ''' .config. setPW reads it to open the file and replaces it only after a successful change.
    ''' </summary>
    Public Kennwort As String = Configuration.ConfigurationManager.AppSettings("Kennwort")
    ''' <summary>
    ''' In CreateTable this holds a connection string, not an SQL statement.
    ''' </summary>
    Dim Sql As String
    ''' <summary>
    ''' ws, Td and oIndex are shared by all Create_tbl_ methods. Each method replaces Td and oIndex,
    ''' so they describe the current table only until the next method starts.
    ''' </summary>
    Dim ws As ADOX.Catalog
    ''' <summary>
    ''' Td refers to the table object of the Create_tbl_ method that ran last. Once CreateTable
    ''' clears it, it stays Nothing until the next build starts.
    ''' </summary>
    Dim Td As ADOX.Table
    ''' <summary>
    ''' Every Create_tbl_ method sets oIndex back to Nothing as its last step. Outside a build it is
    ''' therefore Nothing, unless an exception left a method before that step.
    ''' </summary>
    Dim oIndex As ADOX.Index
    ''' <summary>
    ''' Changes the file's password and then sets Kennwort to the new value. Later connections built
    ''' from Kennwort can then still open the file.
    ''' </summary>
    Public Sub setPW()
        'Kennpasswort setzen
        Dim NewDB As ADODB.Connection
        ' The new value is read only after Open has succeeded. A wrong current password or a file
        ' held open elsewhere stops setPW before the NeuesKennwort setting is looked at.
        Dim NewPW As String
        ' A local connection is used so that setPW neither replaces nor closes a connection that
        ' CreateTable may be holding in the module field db.
        NewDB = New ADODB.Connection
        ' The connection has to carry the password the file has now. With any other value Open
        ' throws, and neither the file nor Kennwort changes.
        NewDB.ConnectionString = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort
        ' Jet changes a database password only on an exclusive connection. If any other connection
        ' has the file open, Open fails here and nothing is changed.
        NewDB.Mode = ADODB.ConnectModeEnum.adModeShareExclusive
        ' ConnectionString and Mode are both set before this call because ADO reads them when the
        ' connection opens. Mode cannot be changed on a connection that is already open.
        NewDB.Open()
        ' The new password comes from the setting NeuesKennwort in the program's .config.
        NewPW = Configuration.ConfigurationManager.AppSettings("NeuesKennwort")
        ' Jet takes the new password first and the old one second, so swapping them makes the
        ' statement fail because the old value would not match the file. Both are spliced in as
        ' bare words, so each must be one token with no spaces.
        NewDB.Execute("ALTER Database Password " & NewPW & " " & Kennwort)
        ' Close releases the exclusive hold on the file, so connections opened later with the new
        ' password can reach it. An exception from Open or Execute leaves setPW before this point.
        NewDB.Close()
        ' NewDB is local, so clearing it only drops this method's reference to the closed
        ' connection object before the method ends.
        NewDB = Nothing
        ' Kennwort is updated only after Execute has returned. A failed change therefore leaves
        ' Kennwort equal to the password the file still has.
        Kennwort = NewPW

    End Sub
    ''' <summary>
    ''' Creates a new, empty database file at MDB, protected by KennWort. ADOX Catalog.Create fails
    ''' if a file already exists at that path, so this cannot overwrite or re-key an existing
    ''' database. Visual Basic names ignore case, so the parameter KennWort hides the module field
    ''' Kennwort inside this method; the field is neither read nor changed here. Both parameters are
    ''' ByRef but never assigned, so the caller's variables keep their values.
    ''' </summary>
    Public Sub CreateFrmMDB(ByRef MDB As String, ByRef KennWort As String)
        ' The catalog is local and separate from the module field ws. Creating the file and
        ' building its tables are two separate steps, and the file must exist before CreateTable
        ' can open it.
        Dim cat As New ADOX.Catalog
        ' For example, MDB "Frm.mdb" and KennWort "abc" give
        ' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=Frm.mdb;Jet OLEDB:Database Password=abc;".
        ' The values are inserted unquoted, so a semicolon inside either one would start a new
        ' key.
        Dim ConnStr As String

        ' The password given here becomes the new file's database password. CreateTable must later
        ' be passed the same value or its Open fails.
        ConnStr = Provider & "Data Source=" & MDB & ";Jet OLEDB:Database " & _
                      "Password=" & KennWort & ";"
        ' The file has no tables yet; CreateTable adds them over its own connection.
        cat.Create(ConnStr)
        ' Catalog.Create leaves the catalog holding an open connection to the new file. Closing it
        ' here releases the file so that CreateTable, or setPW with its exclusive mode, can open
        ' it afterwards.
        cat.ActiveConnection.Close()
    End Sub
    ''' <summary>
    ''' Opens the file with the given password and appends all nine tables to it. Each table can be
    ''' created only once: a name that already exists makes ws.Tables.Append throw. The exception
    ''' leaves this method at that point, the tables made so far stay in the file, and the clean-up
    ''' steps below are skipped. As in CreateFrmMDB, the parameter KennWort hides the module field
    ''' Kennwort.
    ''' </summary>
    Public Sub CreateTable(ByRef MDB As String, ByRef KennWort As String)
        ' Assigning the module field replaces whatever connection object a previous CreateTable
        ' run left there. After a completed run that field is already Nothing.
        db = New ADODB.Connection
        ' Same connection-string layout as in CreateFrmMDB, using the password the file was
        ' created with.
        Sql = Provider & "Data Source=" & MDB & ";Jet OLEDB:Database Password=" & KennWort & ";"
        ' Open throws if MDB names no existing file or KennWort does not match the file's
        ' password. In either case CreateTable stops before ws exists, and no table is made. No
        ' Mode is set, so the connection opens in ADO's default sharing mode. While it is open,
        ' setPW's exclusive Open on the same file fails.
        db.Open(Sql)
        'ADOX verbindung aufbauen
        ws = New ADOX.Catalog
        ' The catalog works through this open connection. Every Create_tbl_ method uses ws, so it
        ' must be set before the first of them runs.
        ws.ActiveConnection = db
        ' These calls can run in any order. No relationship is created between the tables, so none
        ' needs another to exist first. tbl_Rechnung, tbl_Rezept and tbl_VKTS carry an IDVK column
        ' that matches tbl_VK by name only.
        Create_tbl_ArztST()
        Create_tbl_Errlog()
        Create_tbl_FrmSetting()
        Create_tbl_LicOK()
        ' For example, if Create_tbl_Menu throws, tbl_ArztST, tbl_Errlog, tbl_FrmSetting and
        ' tbl_LicOK are already in the file. Running CreateTable again on that file then stops at
        ' its first call, because tbl_ArztST exists.
        Create_tbl_Menu()
        Create_tbl_Rechnung()
        Create_tbl_Rezept()
        Create_tbl_VK()
        ' After this last call, Td still refers to tbl_VKTS and oIndex is already Nothing, because
        ' each Create_tbl_ method clears oIndex but leaves Td set.
        Create_tbl_VKTS()

        ' The module fields are cleared so that no reference to this run's catalog or table is
        ' left behind for the next run.
        Td = Nothing
        ' The catalog is released while its connection is still open. Only then is that connection
        ' closed, so the catalog never holds a reference to a closed connection.
        ws = Nothing
        ' Closing the connection ends this module's hold on the file. setPW can then open it
        ' exclusively, as long as no other connection to the file is open.
        db.Close()
        ' Clearing the field means db is Nothing again between builds, matching ws and Td above.
        db = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_ArztST, which holds practice stamp data per machine and user. As in every
    ''' Create_tbl_ method, ParentCatalog is set before any column property. Jet-specific properties
    ''' such as Autoincrement and "Jet OLEDB:Allow Zero Length" exist on a column only once its
    ''' table is bound to a catalog. All column properties are set before ws.Tables.Append, so they
    ''' are part of the table when Jet creates it.
    ''' </summary>
    Private Sub Create_tbl_ArztST()
        ' A new Table object is made for each table, so no column from the previous table carries
        ' over. The table built earlier stays in the file, and only this field stops referring to
        ' it.
        Td = New ADOX.Table
        With Td
            ' ws.Tables.Append checks this name against the tables already in the file. Jet
            ' compares table names without regard to case, so a name that differs only in case
            ' also counts as existing.
            .Name = "tbl_ArztST"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDtbl_ArztST", ADOX.DataTypeEnum.adInteger)
            ' Description is stored with the column as text. It changes nothing about which values
            ' the column accepts.
            .Columns("IDtbl_ArztST").Properties("Description").Value = "PrimärSchlüssel"
            ' Jet fills this key from its own counter, so inserts leave the column out.
            .Columns("IDtbl_ArztST").Properties("Autoincrement").Value = True
            '----------------------------------------------------------------------------------------------
            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' The column is looked up by the name just appended. A spelling that differs from the
            ' Append call throws at run time, after the earlier columns have already been added to
            ' Td.
            With .Columns("ComputerName")
                ' The description text is kept in the file as column metadata and is not read
                ' anywhere in this module.
                .Properties("Description").Value = "NetzwerkName des Computers"
                ' Allow Zero Length together with Nullable lets the field hold either an empty
                ' string or Null. Readers must treat both as "no value". The same pair is set on
                ' almost every optional column in this module.
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                ' With Nullable set, an insert may leave this column out, and the row then holds
                ' Null instead of failing.
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' ComputerName and UserName are both adVarWChar with size 50 in every table here that
            ' has them, so a value stored in one of these tables fits the same column in the
            ' others.
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("TS", ADOX.DataTypeEnum.adDate)
            ' adDate becomes a Jet Date/Time column, which keeps the date and the time of day in
            ' one value.
            With .Columns("TS")
                .Properties("Description").Value = "ZeitStempel"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("BetrNr", ADOX.DataTypeEnum.adVarWChar, 15)
            ' BetrNr is kept as text of up to 15 characters. A value such as 0123 keeps its
            ' leading zero, and comparisons work on strings, not numbers.
            With .Columns("BetrNr")
                .Properties("Description").Value = "Betriebsnummer des Finanzamtes"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ArztNr", ADOX.DataTypeEnum.adVarWChar, 15)
            ' ArztNr has the same type and size as BetrNr, and the same columns appear in
            ' tbl_Rezept. Values copied between the two tables therefore fit.
            With .Columns("ArztNr")
                .Properties("Description").Value = "Arzt Nummer der KV oder KZV"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ArztSt", ADOX.DataTypeEnum.adVarWChar, 255)
            ' 255 is the largest size a Jet Text column allows. Longer text has to be cut before
            ' it is written here.
            With .Columns("ArztSt")
                .Properties("Description").Value = "Arzt Stempel"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("KZVNr", ADOX.DataTypeEnum.adVarWChar, 2)
            ' KZVNr holds at most two characters. Each character is one position, whatever its
            ' code.
            With .Columns("KZVNr")
                .Properties("Description").Value = "Kv oder KZV Nummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '------------------------------------------------------------------------------------------------
            .Columns.Append("Titel", ADOX.DataTypeEnum.adVarWChar, 45)
            ' Titel, NachName and VorName are each limited to 45 characters. tbl_VK keeps its own
            ' name columns, where only Per_Vorname and Per_Nachname are also 45.
            With .Columns("Titel")
                .Properties("Description").Value = "Titel"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("NachName", ADOX.DataTypeEnum.adVarWChar, 45)
            With .Columns("NachName")
                .Properties("Description").Value = "Nachname"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '------------------------------------------------------------------------------------------
            .Columns.Append("VorName", ADOX.DataTypeEnum.adVarWChar, 45)
            With .Columns("VorName")
                .Properties("Description").Value = "Vorname"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '---------------------------------------------------------------------------------------------------------
            .Columns.Append("ProgStandKZ", ADOX.DataTypeEnum.adVarWChar, 15)
            ' ProgStandKZ is free text of up to 15 characters. The schema puts no rule on its
            ' layout.
            With .Columns("ProgStandKZ")
                .Properties("Description").Value = "AAA.11 Programmstandskennzeichen der KV oder KZV"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '---------------------------------------------------------------------------------------------------------
            .Columns.Append("AbrSchalter", ADOX.DataTypeEnum.adVarWChar, 1)
            ' AbrSchalter holds a single character. The schema does not limit it to the characters
            ' listed in its description.
            With .Columns("AbrSchalter")
                ' Inside a Visual Basic string literal, two quote characters stand for one, so the
                ' stored description contains single quote characters at those places.
                .Properties("Description").Value = "KCH-Abrechnungsmodul Schalterzeichen _(""""," & " "" + "", "" - "")"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '----------------------------------------------------------------------------------------------------------
        End With

        ' Appending to ws.Tables creates the table in the file. The key index is added afterwards
        ' and is written to the file as soon as it is appended to the table.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        ' The index is built only after ws.Tables.Append has put the table into the catalog.
        ' Appending the index then creates it in the file straight away.
        With oIndex
            ' The index name is stored exactly as written here. Code that looks the index up by
            ' name must use this spelling. Jet index names need to be unique only within one
            ' table, so all nine tables can share this name.
            .Name = "PrimarayKey"
            ' This must be the name of the autoincrement column appended above. A name matching no
            ' column makes the index append fail after the table already exists.
            .Columns.Append("IDtbl_ArztST")
            ' A primary key column may not hold Null, and a table has at most one primary key.
            .PrimaryKey = True
            ' Unique rejects a second row with the same ID. The autoincrement counter already
            ' supplies distinct values for normal inserts.
            .Unique = True
        End With
        ' If this append fails, tbl_ArztST stays in the file without a primary key, and the
        ' exception leaves CreateTable before the next table is made.
        Td.Indexes.Append(oIndex)
        ' Clearing oIndex here means the next Create_tbl_ method starts with no index from this
        ' table.
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_Errlog, one row per logged error with machine, user, form and time. ErrNr is
    ''' text, so error numbers sort as strings: "10" comes before "9".
    ''' </summary>
    Private Sub Create_tbl_Errlog()
        ' Td is replaced here, so from now on it refers to tbl_Errlog and no longer to tbl_ArztST,
        ' which is already in the file.
        Td = New ADOX.Table
        With Td
            ' tbl_Errlog gets its own autoincrement counter. Its IDs start independently of
            ' tbl_ArztST, so the same number can appear in both tables.
            .Name = "tbl_Errlog"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDtbl_Errlog", ADOX.DataTypeEnum.adInteger)
            .Columns("IDtbl_Errlog").Properties("Description").Value = "PrimärSchlüssel"
            ' The error log key is filled by Jet like the other keys. Rows are numbered in insert
            ' order, but deleted numbers are not reused.
            .Columns("IDtbl_Errlog").Properties("Autoincrement").Value = True
            '----------------------------------------------------------------------------------------------
            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("ComputerName")
                .Properties("Description").Value = "NetzwerkName des Computers"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("FrmName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' FrmName allows up to 50 characters, the same as in tbl_FrmSetting and tbl_Menu, so a
            ' form name stored in one table fits the others.
            With .Columns("FrmName")
                .Properties("Description").Value = "Name des Formulars"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ErrNr", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("ErrNr")
                .Properties("Description").Value = "Erro Number"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ErrDescription", ADOX.DataTypeEnum.adVarWChar, 255)
            ' ErrDescription uses the 255-character maximum of a Jet Text column. Longer error
            ' messages must be shortened before insert.
            With .Columns("ErrDescription")
                .Properties("Description").Value = "Beschreibung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ErrTs", ADOX.DataTypeEnum.adDate)
            ' ErrTs is a true Date/Time column, so log rows sort by time correctly, unlike the
            ' text date columns in tbl_VK.
            With .Columns("ErrTs")
                .Properties("Description").Value = "ZeitStempel"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------

        End With

        ' The error log table is created in the file only at this point. Before this call no part
        ' of it exists there.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDtbl_Errlog")
            .PrimaryKey = True
            .Unique = True
        End With
        ' The key index on IDtbl_Errlog is written as soon as it is appended, because the table is
        ' already in the file.
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_FrmSetting, one stored value per control, tied to a machine, user, form and
    ''' control name. No unique index covers these four columns, so the same control can end up with
    ''' several rows and readers must pick one.
    ''' </summary>
    Private Sub Create_tbl_FrmSetting()
        ' The settings table is built on a new Table object. Td no longer refers to tbl_Errlog
        ' from here on.
        Td = New ADOX.Table
        With Td
            .Name = "tbl_FrmSetting"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDFrmSetting", ADOX.DataTypeEnum.adInteger)
            .Columns("IDFrmSetting").Properties("Description").Value = "PrimärSchlüssel"
            ' The autoincrement key here is the only column that tells one setting row from
            ' another.
            .Columns("IDFrmSetting").Properties("Autoincrement").Value = True
            '----------------------------------------------------------------------------------------------
            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("ComputerName")
                .Properties("Description").Value = "NetzwerkName des Computers"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("FrmName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("FrmName")
                .Properties("Description").Value = "Name des Formulars"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("CtlName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' CtlName is the fourth part of the machine, user, form and control combination that
            ' identifies a setting. All four columns may be Null or empty.
            With .Columns("CtlName")
                .Properties("Description").Value = "Name des Controls"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------

            .Columns.Append("Setting", ADOX.DataTypeEnum.adVarWChar, 255)
            ' Setting holds one value as text of up to 255 characters. Numbers, flags and other
            ' values must be turned into text before they are stored and parsed when read.
            With .Columns("Setting")
                .Properties("Description").Value = ""
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------

        End With

        ' tbl_FrmSetting enters the file only here. An error in a column definition above leaves
        ' nothing of it in the file.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDFrmSetting")
            .PrimaryKey = True
            .Unique = True
        End With
        ' Only the ID column is indexed. Lookups by form or control name read the whole table.
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_LicOK, the licence state per machine and user. LicOK is a single character;
    ''' nothing in the schema limits it to the two letters named in its description.
    ''' </summary>
    Private Sub Create_tbl_LicOK()
        ' Td now refers to tbl_LicOK. The settings table is already in the file.
        Td = New ADOX.Table
        With Td
            .Name = "tbl_LicOK"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDLicOK", ADOX.DataTypeEnum.adInteger)
            .Columns("IDLicOK").Properties("Description").Value = "PrimärSchlüssel"
            .Columns("IDLicOK").Properties("Autoincrement").Value = True
            '----------------------------------------------------------------------------------------------
            .Columns.Append("LicOK", ADOX.DataTypeEnum.adVarWChar, 1)
            ' LicOK allows a single character. Nothing restricts which character is stored.
            With .Columns("LicOK")
                .Properties("Description").Value = "'J' wenn Lic anerkannt, 'N' wenn nicht"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                ' Because LicOK is Nullable and allows zero length, a row can hold Null, an empty
                ' string or a letter. Readers must decide how to treat the first two.
                .Properties("Nullable").Value = True
            End With
            '----------------------------------------------------------------------------------------------
            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' This table has no unique index on ComputerName and UserName, so the same machine and
            ' user can appear in several rows.
            With .Columns("ComputerName")
                .Properties("Description").Value = "NetzwerkName des Computers"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("TS", ADOX.DataTypeEnum.adDate)
            ' TS is a Date/Time column with date and time, so the newest row for a machine and
            ' user can be found by sorting on it.
            With .Columns("TS")
                .Properties("Description").Value = "Timestamps"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------

        End With

        ' tbl_LicOK is created in the file at this point, with all four data columns defined
        ' above.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDLicOK")
            .PrimaryKey = True
            .Unique = True
        End With
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_Menu, the menu entry state per machine, user and form.
    ''' </summary>
    Private Sub Create_tbl_Menu()
        ' Td now refers to tbl_Menu, which has the only Double and Boolean columns of this module
        ' except for DeleteFlg in tbl_VK.
        Td = New ADOX.Table
        With Td
            .Name = "tbl_Menu"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDMenu", ADOX.DataTypeEnum.adInteger)
            .Columns("IDMenu").Properties("Description").Value = "PrimärSchlüssel"
            .Columns("IDMenu").Properties("Autoincrement").Value = True
            '----------------------------------------------------------------------------------------------
            .Columns.Append("MenuIndex", ADOX.DataTypeEnum.adDouble)
            ' MenuIndex is a Double, so it sorts numerically. A value such as 1.5 fits between 1
            ' and 2.
            With .Columns("MenuIndex")
                .Properties("Description").Value = "HauptMenü erste Zeile"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '----------------------------------------------------------------------------------------------
            .Columns.Append("MenuCtlName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' MenuCtlName allows up to 50 characters, like the other name columns in this module.
            With .Columns("MenuCtlName")
                .Properties("Description").Value = ""
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Enabled", ADOX.DataTypeEnum.adBoolean)
            ' Enabled is a Jet Yes/No column. Such a column holds True or False and cannot hold
            ' Null, so no Nullable or zero-length setting is made for it.
            With .Columns("Enabled")
                .Properties("Description").Value = "Enable Eigenschaft"
            End With
            '-----------------------------------------------------------------------------------------------------

            .Columns.Append("Visible", ADOX.DataTypeEnum.adBoolean)
            ' Visible is another Yes/No column with only a description set, like Enabled.
            With .Columns("Visible")
                .Properties("Description").Value = "Visible Eigenschaft"
            End With
            '-----------------------------------------------------------------------------------------------------

            .Columns.Append("Checked", ADOX.DataTypeEnum.adBoolean)
            ' Checked completes the three Yes/No columns that hold a menu entry's state.
            With .Columns("Checked")
                .Properties("Description").Value = "Checked Eigenschaft"
            End With
            '-----------------------------------------------------------------------------------------------------

            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            ' The machine, user and form columns here have the same sizes as in the other tables.
            ' They are not indexed, so lookups by them read the whole table.
            With .Columns("ComputerName")
                .Properties("Description").Value = "NetzwerkName des Computers"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("FrmName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("FrmName")
                .Properties("Description").Value = "Name des Formulars"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With


        End With

        ' tbl_Menu is created in the file here, with its three Yes/No columns included.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDMenu")
            .PrimaryKey = True
            .Unique = True
        End With
        ' The primary key is the only index on tbl_Menu.
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_Rechnung, the bill rows, each linked to a card record through IDVK. No relation
    ''' or index is created on IDVK. Nothing keeps it pointing at an existing tbl_VK row, and
    ''' lookups by IDVK scan the whole table.
    ''' </summary>
    Private Sub Create_tbl_Rechnung()
        'tbl_Rechnung
        Td = New ADOX.Table
        ' Td now refers to tbl_Rechnung, which holds only a key, IDVK, machine, user and time
        ' stamp.
        With Td
            .Name = "tbl_Rechnung"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDRechnung", ADOX.DataTypeEnum.adInteger)
            .Columns("IDRechnung").Properties("Description").Value = "PrimärSchlüssel"
            .Columns("IDRechnung").Properties("Autoincrement").Value = True
            '--------------------------------------------------------------------------------------

            .Columns.Append("IDVK", ADOX.DataTypeEnum.adInteger)
            ' IDVK is a Long like the tbl_VK key, so any value that key takes fits here. Nullable
            ' allows a bill row with no card at all.
            With .Columns("IDVK")
                .Properties("Description").Value = "ID der Versichertenkarte"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("ComputerName")
                .Properties("Description").Value = "NetzwerkName des Computers"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("TS", ADOX.DataTypeEnum.adDate)
            ' TS records date and time together, as in the other tables.
            With .Columns("TS")
                .Properties("Description").Value = "Timestamps"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------

        End With

        ' tbl_Rechnung is created before tbl_VK. This works because IDVK here is an ordinary
        ' column with no relation to tbl_VK.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDRechnung")
            .PrimaryKey = True
            .Unique = True
        End With
        ' Only IDRechnung is indexed, as the summary above notes for IDVK.
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_Rezept, the prescription rows with up to three lines each, linked to tbl_VK
    ''' through IDVK by name only. No relation or index is created on IDVK.
    ''' </summary>
    Private Sub Create_tbl_Rezept()
        'tbl_Rezept
        Td = New ADOX.Table
        ' Td now refers to tbl_Rezept, the table with the most columns after tbl_VK.
        With Td
            .Name = "tbl_Rezept"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDRezept", ADOX.DataTypeEnum.adInteger)
            .Columns("IDRezept").Properties("Description").Value = "PrimärSchlüssel"
            .Columns("IDRezept").Properties("Autoincrement").Value = True
            '--------------------------------------------------------------------------------------

            .Columns.Append("IDVK", ADOX.DataTypeEnum.adInteger)
            ' IDVK has the same Long type as the key of tbl_VK and may be Null.
            With .Columns("IDVK")
                .Properties("Description").Value = "ID der Versichertenkarte"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ComputerName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("ComputerName")
                .Properties("Description").Value = "NetzwerkName des Computers"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("UserName", ADOX.DataTypeEnum.adVarWChar, 50)
            With .Columns("UserName")
                .Properties("Description").Value = "BenutzerName"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("TS", ADOX.DataTypeEnum.adDate)
            With .Columns("TS")
                .Properties("Description").Value = "Timestamps"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------

            .Columns.Append("BetrNr", ADOX.DataTypeEnum.adVarWChar, 15)
            ' BetrNr and ArztNr have the same type and size as in tbl_ArztST, so values taken from
            ' there fit unchanged.
            With .Columns("BetrNr")
                .Properties("Description").Value = "Betriebs Nummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("ArztNr", ADOX.DataTypeEnum.adVarWChar, 15)
            With .Columns("ArztNr")
                .Properties("Description").Value = "Arzt Nummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("UnfallTag", ADOX.DataTypeEnum.adDate)
            ' UnfallTag is a Date/Time column, so it stores a time of day as well as the date.
            With .Columns("UnfallTag")
                .Properties("Description").Value = "Unfalltag"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-------------------------------------------------------------------------------------
            .Columns.Append("UnfallBetrieb", ADOX.DataTypeEnum.adVarWChar, 45)
            ' UnfallBetrieb allows up to 45 characters.
            With .Columns("UnfallBetrieb")
                .Properties("Description").Value = "UnBetrieb"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("Rezept1", ADOX.DataTypeEnum.adVarWChar, 54)
            ' Rezept1, Rezept2 and Rezept3 each allow up to 54 characters. Longer lines must be
            ' split or cut before they are stored.
            With .Columns("Rezept1")
                .Properties("Description").Value = "erste Verschreibung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True

            End With
            '--------------------------------------------------------------------------------------
            .Columns.Append("Rezept2", ADOX.DataTypeEnum.adVarWChar, 54)
            With .Columns("Rezept2")
                .Properties("Description").Value = "zweite Verschreibung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-------------------------------------------------------------------------------------
            .Columns.Append("Rezept3", ADOX.DataTypeEnum.adVarWChar, 54)
            With .Columns("Rezept3")
                .Properties("Description").Value = "dritte Verschreibung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-------------------------------------------------------------------------------------
            .Columns.Append("BtnWert", ADOX.DataTypeEnum.adInteger)
            ' BtnWert is a Long integer. The schema gives no rule for which values are allowed.
            With .Columns("BtnWert")
                .Properties("Description").Value = "repräsentiert die gesetzten Kreuze im Formular"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With


        End With

        ' tbl_Rezept is created in the file here, together with all its columns.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDRezept")
            .PrimaryKey = True
            .Unique = True
        End With
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_VK, the insured-person card data. Per_Geburtsdatum, Ver_Beginn, Ver_Ende and the
    ''' Gueltig_bis columns are text, not adDate. Comparing or sorting them works character by
    ''' character, which matches date order only if every value uses the same layout.
    ''' </summary>
    Private Sub Create_tbl_VK()
        ' Td now refers to tbl_VK, whose key IDVK is the value that the other tables store in
        ' their IDVK columns.
        Td = New ADOX.Table
        With Td
            .Name = "tbl_VK"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDVK", ADOX.DataTypeEnum.adInteger)
            .Columns("IDVK").Properties("Description").Value = "PrimärSchlüssel"
            ' IDVK is filled by Jet's counter. Other tables only copy its value and are not linked
            ' to it by the schema.
            .Columns("IDVK").Properties("Autoincrement").Value = True
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDPat", ADOX.DataTypeEnum.adInteger)
            ' Because IDPat is Nullable, a card row can hold Null, -1 or a patient ID, and readers
            ' must handle all three.
            With .Columns("IDPat")
                .Properties("Description").Value = "Patienten-ID, bei Karten in Rücklage (= noch nicht zugeordnet) = -1"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '----------------------------------------------------------------------------------------------
            .Columns.Append("KartenTyp", ADOX.DataTypeEnum.adVarWChar, 3)
            ' Three characters are enough for each of the values listed in the description.
            ' Nothing in the schema restricts the column to them.
            With .Columns("KartenTyp")
                .Properties("Description").Value = "KVK; eGK; unb;"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Ver_Versicherten_ID", ADOX.DataTypeEnum.adVarWChar, 13)
            ' Ver_Versicherten_ID allows up to 13 characters and is stored as text, so leading
            ' zeros are kept.
            With .Columns("Ver_Versicherten_ID")
                .Properties("Description").Value = "Versichertennummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Geburtsdatum", ADOX.DataTypeEnum.adVarWChar, 11)
            ' Per_Geburtsdatum is text of up to 11 characters, one more than Ver_Beginn, Ver_Ende
            ' and the Gueltig_bis columns.
            With .Columns("Per_Geburtsdatum")
                .Properties("Description").Value = "Geburtsdatum"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Vorname", ADOX.DataTypeEnum.adVarWChar, 45)
            With .Columns("Per_Vorname")
                .Properties("Description").Value = "Vorname"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Nachname", ADOX.DataTypeEnum.adVarWChar, 45)
            With .Columns("Per_Nachname")
                .Properties("Description").Value = "Nachnamen"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Geschlecht", ADOX.DataTypeEnum.adVarWChar, 1)
            ' Per_Geschlecht holds one character. The schema does not limit it to the two letters
            ' named in the description.
            With .Columns("Per_Geschlecht")
                .Properties("Description").Value = "M oder W"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Vorsatzwort", ADOX.DataTypeEnum.adVarWChar, 20)
            With .Columns("Per_Vorsatzwort")
                .Properties("Description").Value = "Vorsatzwort"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Namenszusatz", ADOX.DataTypeEnum.adVarWChar, 20)
            With .Columns("Per_Namenszusatz")
                .Properties("Description").Value = "Namenszusatz"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Per_Titel", ADOX.DataTypeEnum.adVarWChar, 30)
            With .Columns("Per_Titel")
                .Properties("Description").Value = "Title"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Pos_Postleitzahl", ADOX.DataTypeEnum.adVarWChar, 5)
            ' The box postcode allows 5 characters, while Str_Postleitzahl allows 10. Values
            ' copied between the two must fit 5.
            With .Columns("Pos_Postleitzahl")
                .Properties("Description").Value = "Postfach Postleitzahl"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Pos_Ort", ADOX.DataTypeEnum.adVarWChar, 40)
            With .Columns("Pos_Ort")
                .Properties("Description").Value = "Postfach Ort"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Pos_Nr", ADOX.DataTypeEnum.adVarWChar, 15)
            With .Columns("Pos_Nr")
                .Properties("Description").Value = "Postfach Nummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Pos_LandPos_Wohnsitzlaendercode", ADOX.DataTypeEnum.adVarWChar, 5)
            ' Column names are used exactly as written here. Queries have to spell this combined
            ' name out in full.
            With .Columns("Pos_LandPos_Wohnsitzlaendercode")
                .Properties("Description").Value = "Postfach Wohnsitzlaendercode"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Str_Postleitzahl", ADOX.DataTypeEnum.adVarWChar, 10)
            With .Columns("Str_Postleitzahl")
                .Properties("Description").Value = "Postleitzahl"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Str_Ort", ADOX.DataTypeEnum.adVarWChar, 40)
            With .Columns("Str_Ort")
                .Properties("Description").Value = "Ort"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Str_LandStr_Wohnsitzlaendercode", ADOX.DataTypeEnum.adVarWChar, 5)
            With .Columns("Str_LandStr_Wohnsitzlaendercode")
                .Properties("Description").Value = "Ländercode"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Str_Strasse", ADOX.DataTypeEnum.adVarWChar, 46)
            ' Str_Strasse allows up to 46 characters. Str_Hausnummer is a separate text column of
            ' up to 10.
            With .Columns("Str_Strasse")
                .Properties("Description").Value = "Straße"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Str_Hausnummer", ADOX.DataTypeEnum.adVarWChar, 10)
            With .Columns("Str_Hausnummer")
                .Properties("Description").Value = "Hausnummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Str_Anschriftenzusatz", ADOX.DataTypeEnum.adVarWChar, 40)
            With .Columns("Str_Anschriftenzusatz")
                .Properties("Description").Value = "Anschriftenzusatz"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Ver_Beginn", ADOX.DataTypeEnum.adVarWChar, 10)
            With .Columns("Ver_Beginn")
                .Properties("Description").Value = "eGK Beginn des Versicherungsschutzes"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Ver_Ende", ADOX.DataTypeEnum.adVarWChar, 10)
            With .Columns("Ver_Ende")
                .Properties("Description").Value = "eGK Ende des Versicherungsschutzes"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Kos_Kostentraegerkennung", ADOX.DataTypeEnum.adVarWChar, 9)
            ' Kos_Kostentraegerkennung and Abr_Kostentraegerkennung are both text of up to 9
            ' characters, so one value fits either column.
            With .Columns("Kos_Kostentraegerkennung")
                .Properties("Description").Value = "Krankenkassennummer"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Kos_Kostentraegerlaendercode", ADOX.DataTypeEnum.adVarWChar, 5)
            With .Columns("Kos_Kostentraegerlaendercode")
                .Properties("Description").Value = "Kostenträgerländercode"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Kos_Name", ADOX.DataTypeEnum.adVarWChar, 45)
            With .Columns("Kos_Name")
                .Properties("Description").Value = "Krankenkassenname"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_WOP", ADOX.DataTypeEnum.adVarWChar, 6)
            With .Columns("Zus_WOP")
                .Properties("Description").Value = "VKNR oder WOB"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Versichertenart", ADOX.DataTypeEnum.adVarWChar, 1)
            With .Columns("Zus_Versichertenart")
                .Properties("Description").Value = "1 Stelle des Versichertenstatus"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Versichertenstatus_RSA", ADOX.DataTypeEnum.adVarWChar, 5)
            With .Columns("Zus_Versichertenstatus_RSA")
                .Properties("Description").Value = "Versichertenstatus"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Versichertenstatus_Ergänzung", ADOX.DataTypeEnum.adVarWChar, 4)
            ' This column name contains a non-ASCII letter. Jet stores names as Unicode, so code
            ' that builds SQL must use that same character.
            With .Columns("Zus_Versichertenstatus_Ergänzung")
                .Properties("Description").Value = "Versichertenstatus-Ergänzung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Gueltig_bis", ADOX.DataTypeEnum.adVarWChar, 10)
            With .Columns("Zus_Gueltig_bis")
                .Properties("Description").Value = "Gültigkeitsdatum"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Rechtskreis", ADOX.DataTypeEnum.adVarWChar, 1)
            With .Columns("Zus_Rechtskreis")
                .Properties("Description").Value = "eGK Rechtskreis"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Abr_Kostentraegerkennung", ADOX.DataTypeEnum.adVarWChar, 9)
            With .Columns("Abr_Kostentraegerkennung")
                .Properties("Description").Value = "eGK Abrechnender Kostentraegerkennung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Abr_Name", ADOX.DataTypeEnum.adVarWChar, 45)
            With .Columns("Abr_Name")
                .Properties("Description").Value = "eGK Abrechnender Kostentraeger Name"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Kostenerstattung_ambulant", ADOX.DataTypeEnum.adVarWChar, 2)
            With .Columns("Zus_Kostenerstattung_ambulant")
                .Properties("Description").Value = "eGK hat Versicherte die Kostenerstattung für ambulante Behandlung gewählt?"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Kostenerstattung_stationaer", ADOX.DataTypeEnum.adVarWChar, 2)
            ' No validation rule is set, so the dependency on Zus_Kostenerstattung_ambulant named
            ' in the description is not checked by Jet.
            With .Columns("Zus_Kostenerstattung_stationaer")
                .Properties("Description").Value = "eGK kann den Wert = 1 nur annehmen, wenn Kostenerstattung ambulant = 1."
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_ZusatzinfosPKVZus_PKV_Verbandstarif", ADOX.DataTypeEnum.adVarWChar, 2)
            With .Columns("Zus_ZusatzinfosPKVZus_PKV_Verbandstarif")
                ' The parts are joined with & and line continuations into one description string,
                ' with one space between the listed codes.
                .Properties("Description").Value = "eGK 01 = Tarif ST (Standardtarif)" & _
                                                   " " & "02 = Tarif PSKV (Private studentische Krankenvers.)" _
                                                  & " " & "03 = Basistarif" & " " & "04 = Individualtarif" _
                                                  & " " & "Der Individualtarif (04)"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_StationaereLeistungenZus_Stationaere_Wahlleistung_Unterkunft", ADOX.DataTypeEnum.adVarWChar, 2)
            ' This name is 64 characters long (4+21+4+12+13+10), which is the longest name Jet
            ' allows. Even one more character would make the column append fail.
            With .Columns("Zus_StationaereLeistungenZus_Stationaere_Wahlleistung_Unterkunft")
                .Properties("Description").Value = "eGK 0 = keine Angabe" & " " & "1 = Einbett-Zimmer" & _
                    " " & "2 = Zweibett-Zimmer" & " " & "3 = Mehrbett-Zimmer" _
                    & " " & "4 = Differenz Zwei- und Einbettzimmerzuschlag"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Stationaere_Wahlleistung_aerztliche_Behandlung", ADOX.DataTypeEnum.adVarWChar, 2)
            With .Columns("Zus_Stationaere_Wahlleistung_aerztliche_Behandlung")
                .Properties("Description").Value = "eGK 01 = Gesondert berechenbare Leistungen (Chefarztbehandlung)" & " " & _
                     "02 = Allgemeine ärztliche Krankenhausleistung"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Teilnahme_ClinicCard_Verfahren", ADOX.DataTypeEnum.adVarWChar, 2)
            With .Columns("Zus_Teilnahme_ClinicCard_Verfahren")
                .Properties("Description").Value = "eGK 0 = nein" & " " & "1 = ja"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_HoechstsatzWahlleistungUnterkunft", ADOX.DataTypeEnum.adVarWChar, 10)
            ' The maximum amount is stored as text of up to 10 characters, so it sorts and
            ' compares as a string, not a number.
            With .Columns("Zus_HoechstsatzWahlleistungUnterkunft")
                .Properties("Description").Value = "eGK Hoechstsatz Wahlleistung Unterkunft in €"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Prozentwert_Wahlleistung_Unterkunft", ADOX.DataTypeEnum.adVarWChar, 3)
            ' The percentage columns allow three characters, enough for values up to 100 written
            ' without a sign.
            With .Columns("Zus_Prozentwert_Wahlleistung_Unterkunft")
                .Properties("Description").Value = "eGK Hoechstsatz Wahlleistung Unterkunft in %"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_Prozentwert_Wahlleistung_aerztliche_Behandlung", ADOX.DataTypeEnum.adVarWChar, 3)
            With .Columns("Zus_Prozentwert_Wahlleistung_aerztliche_Behandlung")
                .Properties("Description").Value = "eGK Hoechstsatz Wahlleistung aerztliche Behandlung in €"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zus_BeihilfeberechtigungZus_Kennzeichnung", ADOX.DataTypeEnum.adVarWChar, 45)
            ' This column allows 45 characters, far more than the one-digit codes listed in its
            ' description.
            With .Columns("Zus_BeihilfeberechtigungZus_Kennzeichnung")
                .Properties("Description").Value = "eGK 1 = Beihilfe" & " " & "2 = Postbeamtenkrankenkasse (PBeaKK)" _
                & " " & "3 = Krankenversorgung der Bundesbahnbeamten (KVB)"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zuz_Besondere_Personengruppen", ADOX.DataTypeEnum.adVarWChar, 2)
            With .Columns("Zuz_Besondere_Personengruppen")
                .Properties("Description").Value = "eGK 1 "
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zuz_DMP_Kennzeichnung", ADOX.DataTypeEnum.adVarWChar, 2)
            With .Columns("Zuz_DMP_Kennzeichnung")
                .Properties("Description").Value = "eGK 1 "
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zuz_Status", ADOX.DataTypeEnum.adVarWChar, 1)
            ' The description gives Null its own meaning, so Nullable is needed here. An empty
            ' string is allowed as well and must be told apart from Null.
            With .Columns("Zuz_Status")
                .Properties("Description").Value = "0 = Standardwert, 1 = von Zahlung befreit, Null ohne eGK"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Zuz_Gueltig_bis", ADOX.DataTypeEnum.adVarWChar, 10)
            With .Columns("Zuz_Gueltig_bis")
                .Properties("Description").Value = "eGK befreit von der Zuzahlung bis"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '-----------------------------------------------------------------------------------------------------
            .Columns.Append("Checksum", ADOX.DataTypeEnum.adInteger)
            ' Checksum is a Long integer. Nothing in this module computes or checks it.
            With .Columns("Checksum")
                .Properties("Description").Value = "Prüfsumme"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '----------------------------------------------------------------------------------------------
            .Columns.Append("DeleteFlg", ADOX.DataTypeEnum.adBoolean)
            ' DeleteFlg is a Yes/No column, so it holds True or False and cannot be Null, like the
            ' Boolean columns of tbl_Menu.
            With .Columns("DeleteFlg")
                .Properties("Description").Value = "="
            End With
            '----------------------------------------------------------------------------------------------------------
        End With

        ' tbl_VK is created in the file only here, with every column defined above. A failure in
        ' any of them leaves no part of tbl_VK in the file.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDVK")
            .PrimaryKey = True
            .Unique = True
        End With
        ' Only IDVK is indexed in tbl_VK. Searches by card number, name or cost carrier read the
        ' whole table.
        Td.Indexes.Append(oIndex)
        oIndex = Nothing
    End Sub
    ''' <summary>
    ''' Builds tbl_VKTS, one timestamp row per card record event. It is joined to tbl_VK by IDVK by
    ''' convention only, with no relation or index on IDVK.
    ''' </summary>
    Private Sub Create_tbl_VKTS()
        ' Td now refers to tbl_VKTS, the last table CreateTable builds.
        Td = New ADOX.Table
        With Td
            .Name = "tbl_VKTS"
            .ParentCatalog = ws
            '----------------------------------------------------------------------------------------------
            .Columns.Append("IDVKTS", ADOX.DataTypeEnum.adInteger)
            .Columns("IDVKTS").Properties("Description").Value = "PrimärSchlüssel"
            .Columns("IDVKTS").Properties("Autoincrement").Value = True
            '--------------------------------------------------------------------------------------
            .Columns.Append("IDVK", ADOX.DataTypeEnum.adInteger)
            ' IDVK is a Long that may be Null. Several rows may share one IDVK value, since
            ' nothing here makes it unique.
            With .Columns("IDVK")
                .Properties("Description").Value = "Kartendatensatz"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------

            .Columns.Append("TS", ADOX.DataTypeEnum.adDate)
            ' TS keeps date and time, so the events of one card can be ordered by it.
            With .Columns("TS")
                .Properties("Description").Value = "Timestamps"
                .Properties("Jet OLEDB:Allow Zero Length").Value = True
                .Properties("Nullable").Value = True
            End With
            '--------------------------------------------------------------------------------------

        End With

        ' tbl_VKTS is created in the file here. It is the last Tables.Append of a CreateTable run.
        ws.Tables.Append(Td)

        'Primary Key anfügen
        oIndex = New ADOX.Index
        With oIndex
            .Name = "PrimarayKey"
            .Columns.Append("IDVKTS")
            .PrimaryKey = True
            .Unique = True
        End With
        ' After this index is written, every table this module creates has its primary key in
        ' place.
        Td.Indexes.Append(oIndex)
        ' With oIndex cleared here, CreateTable only has to clear Td and ws itself.
        oIndex = Nothing

    End Sub
End Module
