''' <summary>
''' The first start, the licence answer and the window places.
''' </summary>
Public Class StartTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test begins with Start, which deletes the
    ''' program's folders; the first start then builds the database anew and shows the licence
    ''' window.
    ''' </summary>
    Public Sub New()
        Programm.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ende drops the main window without asking, so the next test's Start gets a new one.
        Programm.Ende()
    End Sub

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseAndShowsTheLicence()
        Assert.True(IO.File.Exists(m_Data.FrmParMDB))
        For Each Tabelle As String In {"tbl_ArztST", "tbl_Errlog", "tbl_FrmSetting", "tbl_LicOK", "tbl_Menu", "tbl_Rechnung", "tbl_Rezept", "tbl_VK", "tbl_VKTS"}
            ' RecordCount is reliable here because Zeilen opens the rows with a client-side
            ' cursor.
            Assert.Equal(0, Zeilen("SELECT * FROM " & Tabelle).RecordCount)
        Next
        Dim Lic As Form = Child("WinAppEGK.frm_InfoLic_0")
        Assert.Contains("Lizenzvereinbarung", Lic.Controls.OfType(Of RichTextBox).Single.Text)
        Assert.NotNull(Lic.Controls("Btn_Ja"))
        Assert.NotNull(Lic.Controls("Btn_Nein"))
    End Sub

    <Fact>
    Public Sub KeyJRecordsTheAnswerAndOpensTheCardWindow()
        Dim Lic As Form = Child("WinAppEGK.frm_InfoLic_0")
        ' The J key goes to the licence window's own OnKeyDown, as a user's key press would,
        ' rather than through a button.
        Lic.GetType.GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Lic, {New KeyEventArgs(Keys.J)})
        Pump()

        Dim rs = Zeilen("SELECT * FROM tbl_LicOK")
        Assert.Equal(1, rs.RecordCount)
        Assert.Equal("J", rs.Fields("LicOK").Value)
        ' The single answer row also records the machine and user that answered.
        Assert.Equal(Environment.MachineName, rs.Fields("ComputerName").Value)
        Assert.Equal(Environment.UserName, rs.Fields("UserName").Value)
        Assert.Null(Child("WinAppEGK.frm_InfoLic_0"))
        Assert.NotNull(Child("WinAppEGK.frm_EGK_0"))
        ' No card is stored yet, so the search window closed again.
        Assert.Null(Child("WinAppEGK.frm_VkSuchen_0"))
    End Sub

    <Fact>
    Public Sub ButtonNeinRecordsTheRefusal()
        ' Refusing does not end the program: N is stored and the card window opens anyway.
        CType(Child("WinAppEGK.frm_InfoLic_0").Controls("Btn_Nein"), Button).PerformClick()
        Pump()
        Assert.Equal("N", Zeilen("SELECT LicOK FROM tbl_LicOK").Fields("LicOK").Value)
        Assert.NotNull(Child("WinAppEGK.frm_EGK_0"))
    End Sub

    <Fact>
    Public Sub AWindowOpensWhereItWasClosed()
        ' Two places are used so that the check shows that the second close replaced the first
        ' place, not that the first was kept.
        For Each Ort As Point In {New Point(120, 90), New Point(200, 40)}
            OpenForm("frm_InfoKontakt")
            Pump()
            Child("WinAppEGK.frm_InfoKontakt_0").Location = Ort
            Child("WinAppEGK.frm_InfoKontakt_0").Close()
            Pump()
            OpenForm("frm_InfoKontakt")
            Pump()
            Assert.Equal(Ort, Child("WinAppEGK.frm_InfoKontakt_0").Location)
            Child("WinAppEGK.frm_InfoKontakt_0").Close()
        Next
        ' The second close changed the row of the first.
        Assert.Equal(1, Zeilen("SELECT * FROM tbl_FrmSetting WHERE FrmName='WinAppEGK.frm_InfoKontakt_0'").RecordCount)
    End Sub

    <Fact>
    Public Sub AWindowNeverClosedOpensAtItsDefaultPlace()
        ' frm_EGK's default: 15;15;10440;6960 twips, at 96 dpi 1;1;696;464 pixels.
        WFlg.flg_EGK = True
        ' The database was deleted before this start, so no place is stored for frm_EGK and its
        ' default applies.
        OpenForm("frm_EGK")
        Pump()
        Assert.Equal(New Rectangle(1, 1, 696, 464), Child("WinAppEGK.frm_EGK_0").Bounds)
    End Sub

End Class
