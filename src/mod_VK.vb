Imports System.IO
Imports System.Xml

''' <summary>
''' The card just read: its fields are gathered in cr, its files are unpacked into m_Data.VKPath,
''' and Save_VKRcc stores it in tbl_VK and tbl_VKTS and archives its files. The card terminal
''' modules call these in this order: CrDelete, SetRecordKVK or DeleteXML and SaveFile, Save_VKRcc.
''' </summary>
Module mod_VK

    ''' <summary>The card stored last, which the card window shows.</summary>
    Public LetzteKarte As CardRecord

    Public Sub CrDelete()
        cr = New CardRecord
        VK_Status.Flg_KVK_EGK = ""
        DataStr = ""
    End Sub

    ''' <summary>
    ''' Stores one KVK field by its tag (hex) in cr and adds "Tag=Value" as a line to DataStr.
    ''' Tags that are not card fields are ignored.
    ''' </summary>
    Public Sub SetRecordKVK(ByVal Tag As String, ByVal Value As String)
        Select Case Tag
            Case "80" : cr.Kos_Name = Value
            Case "81" : cr.Kos_Kostentraegerkennung = Value
            Case "8F" : cr.Zus_WOP = Value
            Case "82" : cr.Ver_Versicherten_ID = Value
            Case "83" : cr.Zus_Versichertenstatus_RSA = Value
            Case "90" : cr.Zus_Versichertenstatus_Ergänzung = Value
            Case "84" : cr.Per_Titel = Value
            Case "85" : cr.Per_Vorname = Value
            Case "86" : cr.Per_Namenszusatz = Value
            Case "87" : cr.Per_Nachname = Value
            ' The card holds ddMMyyyy, the database dd.MM.yyyy.
            Case "88" : cr.Per_Geburtsdatum = Mid(Value, 1, 2) & "." & Mid(Value, 3, 2) & "." & Mid(Value, 5)
            Case "89" : cr.Str_Strasse = Value
            Case "8A" : cr.Str_LandStr_Wohnsitzlaendercode = Value
            Case "8B" : cr.Str_Postleitzahl = Value
            Case "8C" : cr.Str_Ort = Value
            ' Kept as on the card, MMyy.
            Case "8D" : cr.Zus_Gueltig_bis = Value
            Case "8E" : cr.Checksum = Value
            Case Else : Exit Sub
        End Select
        DataStr = DataStr & vbLf & Tag & "=" & Value
    End Sub

    ''' <summary>
    ''' Removes an eGK file of an earlier card, packed and unpacked.
    ''' </summary>
    Public Sub DeleteXML(ByVal Name As String)
        For Each FileName As String In {m_Data.VKPath & Name & ".xml", m_Data.VKPath & Name & ".xml.gz"}
            If File.Exists(FileName) Then File.Delete(FileName)
        Next
    End Sub

    ''' <summary>
    ''' Writes TheByte to Path &amp; FileName; a ".gz" file is also unpacked beside it without
    ''' ".gz". TheByte may end in zero bytes after the gzip data.
    ''' </summary>
    Public Sub SaveFile(ByVal Path As String, ByVal Counter As String, ByVal FileName As String)
        File.WriteAllBytes(Path & FileName, TheByte)
        If FileName.EndsWith(".gz") Then
            Using Zip As New Compression.GZipStream(New MemoryStream(TheByte), Compression.CompressionMode.Decompress),
                  Xml As FileStream = File.Create(Path & FileName.Remove(FileName.Length - 3))
                Zip.CopyTo(Xml)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Stores the card just read as a new, not yet assigned card (IDPat -1) with its read time,
    ''' and archives its files under its IDVK.
    ''' </summary>
    Public Sub Save_VKRcc()
        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim IDVK, IDVKTS As Long

        Select Case VK_Status.Flg_KVK_EGK
            Case ""
                Exit Sub
            Case "eGK"
                LoadXmlEGK()
        End Select

        cn.Open(Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";")

        rs = New ADODB.Recordset
        rs.ActiveConnection = cn
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.Source = "SELECT * FROM tbl_VK "
        rs.Open()
        rs.AddNew()
        ' Each card field goes into the column of its name; empty fields stay Null.
        For Each Feld As Reflection.FieldInfo In GetType(CardRecord).GetFields()
            If "" & Feld.GetValue(cr) <> "" Then rs.Fields(Feld.Name).Value = Feld.GetValue(cr)
        Next
        rs.Fields("KartenTyp").Value = VK_Status.Flg_KVK_EGK
        rs.Fields("IDPat").Value = -1
        rs.Fields("DeleteFlg").Value = True
        rs.Update()
        IDVK = CLng(rs.Fields("IDVK").Value)
        rs.Close()

        rs = New ADODB.Recordset
        rs.ActiveConnection = cn
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.Source = "SELECT * FROM tbl_VKTS "
        rs.Open()
        rs.AddNew()
        rs.Fields("IDVK").Value = IDVK
        rs.Fields("TS").Value = Now
        rs.Update()
        IDVKTS = CLng(rs.Fields("IDVKTS").Value)
        rs.Close()
        cn.Close()

        ' A new card has no patient yet, so its own IDVK numbers its archive folder.
        SaveDoc(IDVKTS, VK_Status.Flg_KVK_EGK, IDVK, cr.Ver_Versicherten_ID, cr.Per_Vorname, cr.Per_Nachname, cr.Kos_Kostentraegerkennung)
        Pat.Letzte_IDVK = IDVK
        LetzteKarte = cr
    End Sub

    ''' <summary>
    ''' Fills cr from the unpacked eGK files EF_PD.xml, EF_VD.xml and, where present, EF_GVD.xml.
    ''' </summary>
    Private Sub LoadXmlEGK()
        Dim PD As XmlDocument = LoadXml("EF_PD")
        Dim VD As XmlDocument = LoadXml("EF_VD")
        Dim GVD As XmlDocument = LoadXml("EF_GVD")

        cr.Ver_Versicherten_ID = XmlWert(PD, "Versicherter/Versicherten_ID")
        cr.Per_Geburtsdatum = Datum(XmlWert(PD, "Person/Geburtsdatum"))
        cr.Per_Vorname = XmlWert(PD, "Person/Vorname")
        cr.Per_Nachname = XmlWert(PD, "Person/Nachname")
        cr.Per_Geschlecht = XmlWert(PD, "Person/Geschlecht")
        cr.Per_Vorsatzwort = XmlWert(PD, "Person/Vorsatzwort")
        cr.Per_Namenszusatz = XmlWert(PD, "Person/Namenszusatz")
        cr.Per_Titel = XmlWert(PD, "Person/Titel")
        cr.Pos_Postleitzahl = XmlWert(PD, "PostfachAdresse/Postleitzahl")
        cr.Pos_Ort = XmlWert(PD, "PostfachAdresse/Ort")
        cr.Pos_Nr = XmlWert(PD, "PostfachAdresse/Postfach")
        cr.Pos_LandPos_Wohnsitzlaendercode = XmlWert(PD, "PostfachAdresse/Land/Wohnsitzlaendercode")
        cr.Str_Postleitzahl = XmlWert(PD, "StrassenAdresse/Postleitzahl")
        cr.Str_Ort = XmlWert(PD, "StrassenAdresse/Ort")
        cr.Str_Strasse = XmlWert(PD, "StrassenAdresse/Strasse")
        cr.Str_Hausnummer = XmlWert(PD, "StrassenAdresse/Hausnummer")
        cr.Str_Anschriftenzusatz = XmlWert(PD, "StrassenAdresse/Anschriftenzusatz")
        cr.Str_LandStr_Wohnsitzlaendercode = XmlWert(PD, "StrassenAdresse/Land/Wohnsitzlaendercode")

        cr.Ver_Beginn = Datum(XmlWert(VD, "Versicherungsschutz/Beginn"))
        cr.Ver_Ende = Datum(XmlWert(VD, "Versicherungsschutz/Ende"))
        cr.Kos_Kostentraegerkennung = XmlWert(VD, "Kostentraeger/Kostentraegerkennung")
        cr.Kos_Kostentraegerlaendercode = XmlWert(VD, "Kostentraeger/Kostentraegerlaendercode")
        cr.Kos_Name = XmlWert(VD, "Kostentraeger/Name")
        cr.Abr_Kostentraegerkennung = XmlWert(VD, "AbrechnenderKostentraeger/Kostentraegerkennung")
        cr.Abr_Name = XmlWert(VD, "AbrechnenderKostentraeger/Name")
        cr.Zus_Versichertenart = XmlWert(VD, "ZusatzinfosGKV/Versichertenart")
        cr.Zus_Versichertenstatus_RSA = XmlWert(VD, "ZusatzinfosGKV/Versichertenstatus_RSA")
        cr.Zus_Rechtskreis = XmlWert(VD, "ZusatzinfosGKV/Rechtskreis")
        cr.Zus_WOP = XmlWert(VD, "ZusatzinfosGKV/WOP")
        cr.Zus_Kostenerstattung_ambulant = XmlWert(VD, "ZusatzinfosGKV/Kostenerstattung_ambulant")
        cr.Zus_Kostenerstattung_stationaer = XmlWert(VD, "ZusatzinfosGKV/Kostenerstattung_stationaer")
        cr.Zus_ZusatzinfosPKVZus_PKV_Verbandstarif = XmlWert(VD, "ZusatzinfosPKV/PKV_Verbandstarif")
        cr.Zus_BeihilfeberechtigungZus_Kennzeichnung = XmlWert(VD, "Beihilfeberechtigung/Kennzeichnung")
        cr.Zus_StationaereLeistungenZus_Stationaere_Wahlleistung_Unterkunft = XmlWert(VD, "StationaereLeistungen/Stationaere_Wahlleistung_Unterkunft")
        cr.Zus_Stationaere_Wahlleistung_aerztliche_Behandlung = XmlWert(VD, "StationaereLeistungen/Stationaere_Wahlleistung_aerztliche_Behandlung")
        cr.Zus_HoechstsatzWahlleistungUnterkunft = XmlWert(VD, "StationaereLeistungen/HoechstsatzWahlleistungUnterkunft")
        cr.Zus_Prozentwert_Wahlleistung_Unterkunft = XmlWert(VD, "StationaereLeistungen/Prozentwert_Wahlleistung_Unterkunft")
        cr.Zus_Prozentwert_Wahlleistung_aerztliche_Behandlung = XmlWert(VD, "StationaereLeistungen/Prozentwert_Wahlleistung_aerztliche_Behandlung")
        cr.Zus_Teilnahme_ClinicCard_Verfahren = XmlWert(VD, "ZusatzinfosPKV/Teilnahme_ClinicCard_Verfahren")

        cr.Zuz_Status = XmlWert(GVD, "Zuzahlungsstatus/Status")
        cr.Zuz_Gueltig_bis = Datum(XmlWert(GVD, "Zuzahlungsstatus/Gueltig_bis"))
        cr.Zuz_Besondere_Personengruppen = XmlWert(GVD, "Besondere_Personengruppe")
        cr.Zuz_DMP_Kennzeichnung = XmlWert(GVD, "DMP_Kennzeichnung")
    End Sub

    Private Function LoadXml(ByVal Name As String) As XmlDocument
        If Not File.Exists(m_Data.VKPath & Name & ".xml") Then Return Nothing
        Dim Doc As New XmlDocument
        Doc.Load(m_Data.VKPath & Name & ".xml")
        Return Doc
    End Function

    ''' <summary>
    ''' The text of the element that Pfad names ("Parent/Element", each under the one before it),
    ''' by local name, so namespaces are ignored; "" when the file or the element is missing.
    ''' </summary>
    Private Function XmlWert(ByVal Doc As XmlDocument, ByVal Pfad As String) As String
        If Doc Is Nothing Then Return ""
        Dim Node As XmlNode = Doc.SelectSingleNode("//*[local-name()='" & Pfad.Replace("/", "']//*[local-name()='") & "']")
        If Node Is Nothing Then Return ""
        Return Node.InnerText
    End Function

    ''' <summary>
    ''' An eGK date yyyyMMdd as dd.MM.yyyy, e.g. 19750307 as 07.03.1975.
    ''' </summary>
    Private Function Datum(ByVal Wert As String) As String
        If Wert.Length <> 8 Then Return Wert
        Return Wert.Substring(6, 2) & "." & Wert.Substring(4, 2) & "." & Wert.Substring(0, 4)
    End Function

    ''' <summary>
    ''' Fills the text boxes of frm_VK from the tbl_VK row IDVK by their names and shows the tab
    ''' control of the card type.
    ''' </summary>
    Public Sub LoadDataVK(ByVal KartenTyp As String, ByVal IDVK As Long, ByVal TxtBoxCol As LinkedList(Of Control))
        ' The lists end with the two TabControls (named "KVK" and "eGK"), which are not columns.
        For Each Karte As TabControl In TxtBoxCol.OfType(Of TabControl)
            Karte.Visible = (Karte.Name = KartenTyp)
        Next
        Dim TxtBoxen As New LinkedList(Of Control)(TxtBoxCol.OfType(Of TextBox))
        LoadDataEGK(IDVK, TxtBoxen, New LinkedList(Of Control), New LinkedList(Of Control))
    End Sub

End Module
