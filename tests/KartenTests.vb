Imports System.IO

''' <summary>
''' Reading cards with the Orga 920 M and the SDIO 11.
''' </summary>
Public Class KartenTests
    Implements IDisposable

    ''' <summary>
    ''' A KVK as written into KartenOrdner as KVK.txt: one tag=value line per field, each ended by
    ''' vbLf. The tests check what it turns into, e.g. 88=07031975 stored as 07.03.1975 and 8D=1228
    ''' as Zus_Gueltig_bis 1228; one test removes the 88 line whole, with its vbLf.
    ''' </summary>
    Private Const KVK As String = "80=AOK Bayern" & vbLf & "81=108310400" & vbLf & "8F=71101" & vbLf & "82=123456789" & vbLf & "83=1000" & vbLf & "90=1" & vbLf &
        "85=Jürgen" & vbLf & "87=Müller-Öß" & vbLf & "88=07031975" & vbLf & "89=Hauptstraße 1" & vbLf & "8A=D" & vbLf & "8B=80331" & vbLf & "8C=München" & vbLf & "8D=1228" & vbLf

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts the program here and ends it
    ''' in Dispose.
    ''' </summary>
    Public Sub New()
        StartMitLizenz()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Programm.Ende()
    End Sub

    Private Sub EgkEinlegen(ByVal MitGvd As Boolean)
        ' Writes EF_PD.xml and EF_VD.xml into KartenOrdner, and EF_GVD.xml only when MitGvd is
        ' True; their dates are yyyyMMdd, such as 19800515, which the tests expect stored as
        ' 15.05.1980.
        File.WriteAllText(Path.Combine(KartenOrdner, "EF_PD.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?><PD xmlns=""urn:pd""><Versicherter><Versicherten_ID>A123456780</Versicherten_ID><Person><Geburtsdatum>19800515</Geburtsdatum><Vorname>Anna</Vorname><Nachname>Schäfer</Nachname><StrassenAdresse><Postleitzahl>10115</Postleitzahl><Ort>Berlin</Ort><Land><Wohnsitzlaendercode>D</Wohnsitzlaendercode></Land><Strasse>Gartenweg</Strasse><Hausnummer>7a</Hausnummer></StrassenAdresse></Person></Versicherter></PD>")
        File.WriteAllText(Path.Combine(KartenOrdner, "EF_VD.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?><VD><Versicherungsschutz><Beginn>20200101</Beginn><Kostentraeger><Kostentraegerkennung>109500969</Kostentraegerkennung><Name>Techniker Krankenkasse</Name><AbrechnenderKostentraeger><Kostentraegerkennung>109500970</Kostentraegerkennung><Name>TK Abrechnung</Name></AbrechnenderKostentraeger></Kostentraeger></Versicherungsschutz><ZusatzinfosGKV><Versichertenart>1</Versichertenart><WOP>72</WOP></ZusatzinfosGKV></VD>")
        If MitGvd Then File.WriteAllText(Path.Combine(KartenOrdner, "EF_GVD.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?><GVD><Zuzahlungsstatus><Status>1</Status><Gueltig_bis>20261231</Gueltig_bis></Zuzahlungsstatus><DMP_Kennzeichnung>2</DMP_Kennzeichnung></GVD>")
    End Sub

    Private Function Gespeichert() As ADODB.Recordset
        ' Checks what every successful read must leave: exactly one row in tbl_VK with IDPat -1
        ' and DeleteFlg True, one matching row in tbl_VKTS, and an IDVK equal to Pat.Letzte_IDVK
        ' compared as Integer.
        Dim rs = Zeilen("SELECT * FROM tbl_VK")
        Assert.Equal(1, rs.RecordCount)
        Assert.Equal(-1, rs.Fields("IDPat").Value)
        Assert.Equal(True, rs.Fields("DeleteFlg").Value)
        Assert.Equal(1, Zeilen("SELECT * FROM tbl_VKTS WHERE IDVK=" & rs.Fields("IDVK").Value).RecordCount)
        Assert.Equal(rs.Fields("IDVK").Value, CInt(Pat.Letzte_IDVK))
        Return rs
    End Function

    <Fact>
    Public Sub OrgaReadsAKvk()
        File.WriteAllText(Path.Combine(KartenOrdner, "KVK.txt"), KVK)
        Menue("&Karte", "&Orga 920 M lesen")

        Dim rs = Gespeichert()
        Assert.Equal("KVK", rs.Fields("KartenTyp").Value)
        ' The German letters come from the card's 7-bit code.
        Assert.Equal("Müller-Öß", rs.Fields("Per_Nachname").Value)
        Assert.Equal("Hauptstraße 1", rs.Fields("Str_Strasse").Value)
        ' Stored with a four-digit year, while the card window's Per_Data_02 shows 07.03.75.
        Assert.Equal("07.03.1975", rs.Fields("Per_Geburtsdatum").Value)
        Assert.Equal("1228", rs.Fields("Zus_Gueltig_bis").Value)
        Assert.Equal("1", rs.Fields("Zus_Versichertenstatus_Ergänzung").Value)
        Assert.IsType(Of Integer)(rs.Fields("Checksum").Value)
        Assert.Contains("Jürgen Müller-Öß", Child("WinAppEGK.frm_EGK_0").Controls("Per_Data_01").Text)
        Assert.Contains("07.03.75", Child("WinAppEGK.frm_EGK_0").Controls("Per_Data_02").Text)
        Assert.Contains("123456789   Müller-Öß, Jürgen   ist ausgewählt", Child("WinAppEGK.frm_VkSuchen_0").Text)
        ' The raw card file is also kept under DocPath in 01 and a folder whose number is padded
        ' to 11 digits, 00000000001.
        Assert.Contains("87=Müller-Öß", File.ReadAllText(m_Data.DocPath & "/01/00000000001/KVK_00000000001.txt"))
    End Sub

    <Fact>
    Public Sub SdioReadsAKvk()
        File.WriteAllText(Path.Combine(KartenOrdner, "KVK.txt"), KVK)
        Menue("&Karte", "&SDIO 11 lesen")
        ' The SDIO 11 menu must store the same KVK fields; 8F=71101 ends up in Zus_WOP.
        Dim rs = Gespeichert()
        Assert.Equal("Jürgen", rs.Fields("Per_Vorname").Value)
        Assert.Equal("AOK Bayern", rs.Fields("Kos_Name").Value)
        Assert.Equal("71101", rs.Fields("Zus_WOP").Value)
    End Sub

    <Fact>
    Public Sub OrgaReadsAnEgkWithItsProtectedData()
        EgkEinlegen(True)
        Menue("&Karte", "&Orga 920 M lesen")

        Dim rs = Gespeichert()
        Assert.Equal("eGK", rs.Fields("KartenTyp").Value)
        Assert.Equal("Schäfer", rs.Fields("Per_Nachname").Value)
        Assert.Equal("15.05.1980", rs.Fields("Per_Geburtsdatum").Value)
        Assert.Equal("7a", rs.Fields("Str_Hausnummer").Value)
        Assert.Equal("01.01.2020", rs.Fields("Ver_Beginn").Value)
        ' The insurer's own name, not that of the one that bills.
        Assert.Equal("Techniker Krankenkasse", rs.Fields("Kos_Name").Value)
        ' Abr_Name takes the name of the billing insurer, which is nested inside Kostentraeger in
        ' EF_VD.
        Assert.Equal("TK Abrechnung", rs.Fields("Abr_Name").Value)
        Assert.Equal("1", rs.Fields("Zuz_Status").Value)
        Assert.Equal("31.12.2026", rs.Fields("Zuz_Gueltig_bis").Value)
        Assert.Equal("2", rs.Fields("Zuz_DMP_Kennzeichnung").Value)
        Assert.Contains("Anna Schäfer", Child("WinAppEGK.frm_EGK_0").Controls("Per_Data_01").Text)
        ' Each of the three XML files is kept unchanged under DocPath, named EGK_ plus the padded
        ' number plus the file's own name.
        For Each Datei In {"EF_PD", "EF_VD", "EF_GVD"}
            Assert.Equal(File.ReadAllText(Path.Combine(KartenOrdner, Datei & ".xml")), File.ReadAllText(m_Data.DocPath & "/01/00000000001/EGK_00000000001_" & Datei & ".xml"))
        Next
    End Sub

    <Fact>
    Public Sub SdioReadsAnEgkWithoutProtectedData()
        EgkEinlegen(False)
        Menue("&Karte", "&SDIO 11 lesen")
        Dim rs = Gespeichert()
        Assert.Equal("A123456780", rs.Fields("Ver_Versicherten_ID").Value)
        Assert.Equal("72", rs.Fields("Zus_WOP").Value)
        ' Without EF_GVD the Zuz_ fields stay Null, and the read still succeeds.
        Assert.Equal(DBNull.Value, rs.Fields("Zuz_Status").Value)
    End Sub

    <Fact>
    Public Sub AKvkWithoutBirthDateIsStoredAndShown()
        ' With the birth date line removed, the card must still be stored once and the card window
        ' must still show the name.
        File.WriteAllText(Path.Combine(KartenOrdner, "KVK.txt"), KVK.Replace("88=07031975" & vbLf, ""))
        Menue("&Karte", "&Orga 920 M lesen")
        Gespeichert()
        Assert.Contains("Jürgen Müller-Öß", Child("WinAppEGK.frm_EGK_0").Controls("Per_Data_01").Text)
    End Sub

    <Fact>
    Public Sub SdioReadsOnAfterAnEgkWithEmptyInsuranceData()
        EgkEinlegen(False)
        ' An empty EF_VD stores no card; a second read with all files written again must store the
        ' card normally, and neither read may leave a message.
        File.WriteAllText(Path.Combine(KartenOrdner, "EF_VD.xml"), "")
        Menue("&Karte", "&SDIO 11 lesen")
        Assert.Equal(0, Zeilen("SELECT * FROM tbl_VK").RecordCount)
        EgkEinlegen(False)
        Menue("&Karte", "&SDIO 11 lesen")
        Assert.Equal("Schäfer", Gespeichert().Fields("Per_Nachname").Value)
        Assert.Empty(Meldungen)
    End Sub

    <Fact>
    Public Sub CardsReadWhileTheSearchIsOpenAreSelectedAndFiltered()
        KarteSpeichern("KVK", "111111111", "Adam", "Anton")
        ' The search window is open before both reads; KVK.txt is deleted after the first read so
        ' that the second finds only the eGK files in KartenOrdner.
        Menue("&Karte", "S&uchen")
        File.WriteAllText(Path.Combine(KartenOrdner, "KVK.txt"), KVK)
        Menue("&Karte", "&Orga 920 M lesen")
        File.Delete(Path.Combine(KartenOrdner, "KVK.txt"))
        EgkEinlegen(False)
        Menue("&Karte", "&SDIO 11 lesen")
        Dim Suchen As Form = Child("WinAppEGK.frm_VkSuchen_0")
        Dim Namen = Function() Suchen.Controls.OfType(Of DataGridView).Single.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Nachname").Value)).ToArray
        ' Cards read while the search is open join the list in this order and the last one read is
        ' selected; typing Mü then filters the list and moves the selection to the one card left.
        Assert.Equal({"Adam", "Müller-Öß", "Schäfer"}, Namen())
        Assert.Equal("Schäfer", Pat.Per_Nachname)

        Tippen(Suchen.Controls.OfType(Of TextBox).First, "Mü")
        Assert.Equal({"Müller-Öß"}, Namen())
        Assert.Equal("Müller-Öß", Pat.Per_Nachname)
    End Sub

    <Fact>
    Public Sub OrgaWithoutCardAsksForOneAndGivesUpWhenTheQuestionIsClosed()
        Dim Frage As String = ""
        ' Every 500 ms the timer looks for frm_MsgKarteEinstecken_0, keeps its label text in Frage
        ' and closes it with Escape; Frage stays empty if that window never appears, which fails
        ' the StartsWith check.
        Dim Schliessen As New Timer With {.Interval = 500, .Enabled = True}
        AddHandler Schliessen.Tick, Sub()
                                        Dim Msg As Form = Child("WinAppEGK.frm_MsgKarteEinstecken_0")
                                        If Msg Is Nothing Then Exit Sub
                                        Frage = Msg.Controls.OfType(Of Label).Single.Text
                                        Taste(Msg, Keys.Escape)
                                    End Sub
        Menue("&Karte", "&Orga 920 M lesen")
        ' Disposed as soon as the menu returns, so its Tick handler runs no more.
        Schliessen.Dispose()

        Assert.StartsWith("Bitte eine Versichertenkarte ins Terminal", Frage)
        Assert.Null(Child("WinAppEGK.frm_MsgKarteEinstecken_0"))
        ' Escape gives up the read: the question window is gone and no card row is stored.
        Assert.Equal(0, Zeilen("SELECT * FROM tbl_VK").RecordCount)
    End Sub

End Class
