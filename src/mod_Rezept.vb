' Fills a form's controls from an Access database through ADODB. Person data comes from tbl_VK.
' When a prescription is current, the fields of one tbl_Rezept row are loaded too, along with the
' selected state of a row of picture buttons. FindRezept looks up a person's newest prescription
' and stores its ID in Pat.IDRezept; LoadDataRezept and LoadDataEGK read that same Pat.IDRezept
' and skip the prescription part when it is zero or less. Each method opens its own connection
' from Provider, m_Data.FrmParMDB and Kennwort, and closes it before returning, while controls are
' matched to columns by their Name.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Module mod_Rezept

    ''' <summary>
    ''' Loads the person row for IDVK into StammCollection. If Pat.IDRezept is positive, it then
    ''' loads the prescription row into RezeptCollection and applies the BtnWert bit mask to
    ''' BtnCollection, whose items must all be PictureBox controls in bit order.
    ''' </summary>
    Public Sub LoadDataRezept(ByVal IDVK As Long, _
                         ByVal StammCollection As Collections.Generic.LinkedList(Of System.Windows.Forms.Control), _
                       ByVal RezeptCollection As Collections.Generic.LinkedList(Of System.Windows.Forms.Control), _
                           ByVal BtnCollection As Collections.Generic.LinkedList(Of System.Windows.Forms.Control))

        Dim ConnectionString As String
        Dim C_Ctrl As System.Windows.Forms.Control
        Dim Connection As New Connection
        Dim Recordset As Recordset
        Dim Val As String
        Dim BtnWert As String
        Dim z As Integer
        Dim Ctrl As Control
        Dim PBox As PictureBox

        ConnectionString = Provider & "Data Source=" & _
            m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & _
            Kennwort & ";" 'Verbindungszeichenkette

        Connection.Open(ConnectionString) 'Verbindung öffnen

        Recordset = New ADODB.Recordset 'Recordset-Objekt

        With Recordset
            .ActiveConnection = Connection 'Recordset mit Verbindungsobjekt
            ' A client-side cursor makes RecordCount report the real row count, which the checks
            ' below rely on; with a server cursor it can be -1.
            .CursorLocation = CursorLocationEnum.adUseClient 'Beispiel:  adUseClient = 3
            .CursorType = CursorTypeEnum.adOpenKeyset 'Cursortyp festlegen. z.B.: adOpenKeyset = 1
            .LockType = LockTypeEnum.adLockOptimistic 'Lock-Typ festlegen. z.B.: adLockOptimistic = 3
            .Source = "SELECT * FROM tbl_VK WHERE tbl_VK.IDVK=" & IDVK & "; " 'Sql-Text
            .Open() 'Recordset öffnen
        End With
        With Recordset 'Daten füllen
            ' With no matching row nothing is written, so the controls keep whatever they showed
            ' before.
            If Recordset.RecordCount > 0 Then 'Datensätze vorhanden
                For Each C_Ctrl In StammCollection
                    Select Case C_Ctrl.Name
                        Case "Per_Geburtsdatum"
                            ' Concatenating with an empty string turns a DBNull value into an
                            ' empty string, so a missing birth date is caught here and that
                            ' control is left unchanged.
                            Val = "" & Recordset.Fields(C_Ctrl.Name).Value
                            If Val = "" Then
                                Continue For
                            Else
                                ' The date is shown as two-digit day, month and year separated by
                                ' dots.
                                C_Ctrl.Text = Format(CDate(Recordset.Fields(C_Ctrl.Name).Value.ToString), "dd.MM.yy")
                            End If
                        Case "Str_Strasse"
                            ' The street control shows street and house number joined by one
                            ' space, so Str_Hausnummer needs no control of its own.
                            C_Ctrl.Text = "" & Recordset.Fields(C_Ctrl.Name).Value & " " & _
                                Recordset.Fields("Str_Hausnummer").Value
                        Case "Zus_Versichertenstatus_RSA"
                            ' Three columns are joined with no separator into the one status
                            ' control.
                            C_Ctrl.Text = "" & Recordset.Fields("Zus_Versichertenart").Value & _
                                Recordset.Fields("Zus_Versichertenstatus_RSA").Value & _
                                Recordset.Fields("Zus_Versichertenstatus_Ergänzung").Value
                        Case Else
                            ' Any other control name must be a column of tbl_VK, or the field
                            ' lookup fails.
                            C_Ctrl.Text = "" & Recordset.Fields(C_Ctrl.Name).Value
                    End Select


                Next
            End If
        End With
        If (Pat.IDRezept > 0) Then

            Recordset = New ADODB.Recordset 'Recordset-Objekt

            With Recordset
                .ActiveConnection = Connection 'Recordset mit Verbindungsobjekt
                .CursorLocation = CursorLocationEnum.adUseClient 'Beispiel:  adUseClient = 3
                .CursorType = CursorTypeEnum.adOpenKeyset 'Cursortyp festlegen. z.B.: adOpenKeyset = 1
                .LockType = LockTypeEnum.adLockOptimistic 'Lock-Typ festlegen. z.B.: adLockOptimistic = 3
                .Source = "SELECT * FROM tbl_Rezept WHERE tbl_Rezept.IDRezept=" & Pat.IDRezept & "; " 'Sql-Text
                .Open() 'Recordset öffnen
            End With
            With Recordset 'Daten füllen
                If Recordset.RecordCount > 0 Then 'Datensätze vorhanden
                    For Each Ctrl In RezeptCollection
                        Select Case Ctrl.Name
                            Case "TS"
                                ' The prescription timestamp is shown in the same dd.MM.yy form as
                                ' the birth date.
                                Ctrl.Text = Format(CDate("" & Recordset.Fields(Ctrl.Name).Value), "dd.MM.yy")
                            Case Else
                                Ctrl.Text = "" & Recordset.Fields(Ctrl.Name).Value
                        End Select
                    Next
                End If
                ' z starts at -1 so the first button gets bit 0; the order of BtnCollection
                ' decides which bit belongs to which button.
                z = -1
                For Each PBox In BtnCollection

                    z = z + 1
                    ' A null BtnWert, or no prescription found, counts as 0, so no button is
                    ' selected.
                    If Recordset.RecordCount = 0 OrElse IsDBNull(Recordset.Fields("BtnWert").Value) Then
                        BtnWert = 0
                    Else
                        BtnWert = Recordset.Fields("BtnWert").Value
                    End If
                    ' Bit z of BtnWert selects button z. With BtnWert 5 (binary 101), z = 0 and z
                    ' = 2 pass, since 5 And 1 = 1 and 5 And 4 = 4, while z = 1 gives 5 And 2 = 0.
                    ' Buttons whose bit is clear are not touched, so they keep their current image
                    ' and name.
                    If (CLng(BtnWert) And 2 ^ z) <> 0 Then
                        Dim Bild As Image = PBox.Image
                        PBox.Image = Image.FromFile(m_Data.ImgPath & "/" & _
                            PBox.Name.Split("_"c).GetValue(0).ToString & "_01.png")
                        ' The picture replaced is released.
                        Bild.Dispose()
                        ' The name carries the selected state. A button named "Btn3_00" loads
                        ' ImgPath/Btn3_01.png and is renamed "Btn3_01". Only the part before the
                        ' first underscore is kept.
                        PBox.Name = PBox.Name.Split("_"c).GetValue(0).ToString & "_01"
                    End If

                Next PBox
            End With
        End If

        ' The connection is closed only after both recordsets have been read.
        Connection.Close() 'Verbindung schließen

        Recordset = Nothing
        Connection = Nothing

    End Sub

    ''' <summary>
    ''' Returns the IDRezept of the prescription with the latest TS for IDVK and also stores it in
    ''' Pat.IDRezept; when the person has none, both get 0.
    ''' </summary>
    Public Function FindRezept(ByVal IDVK As Integer) As Integer

        Dim Connection As New Connection
        Dim ConnectionString As String
        Dim Recordset As Recordset

        ConnectionString = Provider & "Data Source=" & _
            m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & _
            Kennwort & ";" 'Verbindungszeichenkette

        Connection.Open(ConnectionString) 'Verbindung öffnen

        Recordset = New ADODB.Recordset 'Recordset-Objekt

        With Recordset
            .ActiveConnection = Connection 'Recordset mit Verbindungsobjekt
            .CursorLocation = CursorLocationEnum.adUseClient 'Beispiel:  adUseClient = 3
            .CursorType = CursorTypeEnum.adOpenKeyset 'Cursortyp festlegen. z.B.: adOpenKeyset = 1
            .LockType = LockTypeEnum.adLockOptimistic 'Lock-Typ festlegen. z.B.: adLockOptimistic = 3
            ' The subquery finds the largest TS for this person, and the outer IDVK filter keeps
            ' out other persons' rows that share that timestamp. If several of this person's rows
            ' share the maximum, the first one returned is used.
            .Source = "SELECT tbl_Rezept.IDRezept FROM tbl_Rezept WHERE tbl_Rezept.TS " & _
                "In (SELECT Max(tbl_Rezept.TS) AS MaxvonTS " & _
                "FROM tbl_Rezept WHERE tbl_Rezept.IDVK=" & IDVK & ") AND tbl_Rezept.IDVK=" & IDVK & " " 'Sql-Text
            .Open() 'Recordset öffnen
        End With
        With Recordset 'Daten füllen
            If Recordset.RecordCount > 0 Then 'Datensätze vorhanden

                ' The field value is converted to the Integer return type, which Option Strict Off
                ' allows implicitly.
                FindRezept = Recordset.Fields("IDRezept").Value
                Pat.IDRezept = FindRezept
            Else

                ' When nothing matches, a message is shown and 0 is returned, and there is no
                ' current prescription.
                MsgBox("Keine Daten gefunden!", MsgBoxStyle.Exclamation)
                FindRezept = 0
                Pat.IDRezept = 0
            End If
        End With

        Connection.Close() 'Verbindung schließen
        Recordset = Nothing
        Connection = Nothing
    End Function

    ''' <summary>
    ''' Follows the same flow as LoadDataRezept, reading the same tables and the same Pat.IDRezept,
    ''' but with fewer special cases for the person controls.
    ''' </summary>
    Public Sub LoadDataEGK(ByVal IDVK As Long, _
                         ByVal StammCollection As Collections.Generic.LinkedList(Of System.Windows.Forms.Control), _
                       ByVal RezeptCollection As Collections.Generic.LinkedList(Of System.Windows.Forms.Control), _
                           ByVal BtnCollection As Collections.Generic.LinkedList(Of System.Windows.Forms.Control))

        Dim ConnectionString As String
        Dim C_Ctrl As System.Windows.Forms.Control
        Dim Connection As New Connection
        Dim Recordset As Recordset
        Dim Val As String
        Dim BtnWert As String
        Dim z As Integer
        Dim Ctrl As Control
        Dim PBox As PictureBox

        ConnectionString = Provider & "Data Source=" & _
            m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & _
            Kennwort & ";" 'Verbindungszeichenkette

        Connection.Open(ConnectionString) 'Verbindung öffnen

        Recordset = New ADODB.Recordset 'Recordset-Objekt

        With Recordset
            .ActiveConnection = Connection 'Recordset mit Verbindungsobjekt
            .CursorLocation = CursorLocationEnum.adUseClient 'Beispiel:  adUseClient = 3
            .CursorType = CursorTypeEnum.adOpenKeyset 'Cursortyp festlegen. z.B.: adOpenKeyset = 1
            .LockType = LockTypeEnum.adLockOptimistic 'Lock-Typ festlegen. z.B.: adLockOptimistic = 3
            .Source = "SELECT * FROM tbl_VK WHERE tbl_VK.IDVK=" & IDVK & "; " 'Sql-Text
            .Open() 'Recordset öffnen
        End With
        With Recordset 'Daten füllen
            If Recordset.RecordCount > 0 Then 'Datensätze vorhanden
                For Each C_Ctrl In StammCollection
                    Select Case C_Ctrl.Name
                        Case "Per_Geburtsdatum"
                            Val = "" & Recordset.Fields(C_Ctrl.Name).Value
                            If Val = "" Then
                                Continue For
                            Else
                                C_Ctrl.Text = Format(CDate(Recordset.Fields(C_Ctrl.Name).Value.ToString), "dd.MM.yy")
                            End If
                        ' Street and insurance status columns are not combined here; every
                        ' control, Str_Strasse included, shows its own column alone.
                        Case Else
                            C_Ctrl.Text = "" & Recordset.Fields(C_Ctrl.Name).Value
                    End Select


                Next
            End If
        End With
        ' Without a current prescription, the prescription controls and buttons stay unchanged.
        If (Pat.IDRezept > 0) Then

            Recordset = New ADODB.Recordset 'Recordset-Objekt

            With Recordset
                .ActiveConnection = Connection 'Recordset mit Verbindungsobjekt
                .CursorLocation = CursorLocationEnum.adUseClient 'Beispiel:  adUseClient = 3
                .CursorType = CursorTypeEnum.adOpenKeyset 'Cursortyp festlegen. z.B.: adOpenKeyset = 1
                .LockType = LockTypeEnum.adLockOptimistic 'Lock-Typ festlegen. z.B.: adLockOptimistic = 3
                .Source = "SELECT * FROM tbl_Rezept WHERE tbl_Rezept.IDRezept=" & Pat.IDRezept & "; " 'Sql-Text
                .Open() 'Recordset öffnen
            End With
            With Recordset 'Daten füllen
                If Recordset.RecordCount > 0 Then 'Datensätze vorhanden
                    For Each Ctrl In RezeptCollection
                        Select Case Ctrl.Name
                            Case "TS"
                                Ctrl.Text = Format(CDate("" & Recordset.Fields(Ctrl.Name).Value), "dd.MM.yy")
                            Case Else
                                Ctrl.Text = "" & Recordset.Fields(Ctrl.Name).Value
                        End Select
                    Next
                End If
                z = -1
                For Each PBox In BtnCollection

                    z = z + 1
                    ' As in LoadDataRezept, a missing row or a null BtnWert counts as 0 and
                    ' selects no button.
                    If Recordset.RecordCount = 0 OrElse IsDBNull(Recordset.Fields("BtnWert").Value) Then
                        BtnWert = 0
                    Else
                        BtnWert = Recordset.Fields("BtnWert").Value
                    End If
                    If (CLng(BtnWert) And 2 ^ z) <> 0 Then
                        ' The selected image is loaded from ImgPath, using the name part before
                        ' the first underscore followed by _01.png.
                        PBox.Image = Image.FromFile(m_Data.ImgPath & "/" & _
                            PBox.Name.Split("_"c).GetValue(0).ToString & "_01.png")
                        ' Renaming to the _01 form marks the button as selected, matching the
                        ' image just loaded.
                        PBox.Name = PBox.Name.Split("_"c).GetValue(0).ToString & "_01"
                    End If

                Next PBox
            End With
        End If

        ' Both recordsets were opened on this connection, so it is closed only here, after all
        ' reading is done, and the references are then dropped.
        Connection.Close() 'Verbindung schließen

        Recordset = Nothing
        Connection = Nothing

    End Sub

End Module
