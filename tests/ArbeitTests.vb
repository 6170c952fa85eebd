Imports System.IO

''' <summary>
''' Searching the stored cards, the prescription and the invoice, on cards stored as a terminal
''' stores them.
''' </summary>
Public Class ArbeitTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of this class for every test, so each test gets its own program
    ''' start through StartMitLizenz here and its own end through Programm.Ende in Dispose.
    ''' </summary>
    Public Sub New()
        StartMitLizenz()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Programm.Ende()
    End Sub

    ''' <summary>Opens the search list with the card selected, as after reading it.</summary>
    Private Function Suche(ByVal IDVK As Long) As Form
        ' Opens the search window with the card selected by its IDVK, then looks the window up by
        ' name with the suffix _0; later tests assert with Child returning Nothing that a window
        ' is gone.
        OpenForm("frm_VkSuchen")
        obj_frmVKsuchen.FindCell(IDVK)
        Pump()
        Return Child("WinAppEGK.frm_VkSuchen_0")
    End Function

    Private Function Liste(ByVal Suchen As Form) As DataGridView
        ' Single requires exactly one grid in the search window; with none or several it throws
        ' and the test fails.
        Return Suchen.Controls.OfType(Of DataGridView).Single
    End Function

    ''' <summary>The surnames that the list shows.</summary>
    Private Function Namen(ByVal Suchen As Form) As String()
        ' Reads the Nachname cell of every row in the grid's current order, so an array compared
        ' against it checks both which cards the filter leaves and their order.
        Return Liste(Suchen).Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Nachname").Value)).ToArray
    End Function

    Private Function Feld(ByVal Rezept As Form, ByVal Name As String) As Control
        ' The prescription's fields sit inside the form's first child control, not on the form
        ' itself; a name that is not there gives Nothing, which the NotNull checks further down
        ' rely on.
        Return Rezept.Controls(0).Controls(Name)
    End Function

    ''' <summary>A new prescription for a KVK of this surname, opened by the card window's button.</summary>
    Private Function NeuesRezept(ByVal Nachname As String) As Form
        ' Stores a KVK with number 123456789, selects it and clicks the frm_Rezept button of the
        ' card window frm_EGK_0; that window must already be open, or the click fails on Nothing.
        Suche(KarteSpeichern("KVK", "123456789", Nachname, "Jürgen"))
        CType(Child("WinAppEGK.frm_EGK_0").Controls("frm_Rezept"), Button).PerformClick()
        Pump()
        Return Child("WinAppEGK.frm_Rezept_0")
    End Function

    <Fact>
    Public Sub TypingFiltersBySurnameOrNumber()
        KarteSpeichern("KVK", "111111111", "Müller", "Jürgen")
        KarteSpeichern("eGK", "A222222222", "Meier", "Eva")
        Dim Suchen As Form = Suche(KarteSpeichern("KVK", "333333333", "O'Brien", "Sean"))
        Dim Box As TextBox = Suchen.Controls.OfType(Of TextBox).First

        Tippen(Box, "Mü")
        Assert.Equal({"Müller"}, Namen(Suchen))
        ' ChrW(8) is Backspace, sent as a key press before the text is set directly to M; with M
        ' the list must show all three cards.
        Ereignis(Box, "OnKeyPress", New KeyPressEventArgs(ChrW(8)))
        Box.Text = "M"
        Assert.Equal(3, Namen(Suchen).Length)
        Box.Text = ""
        ' A surname with an apostrophe must filter like any other text and find O'Brien.
        Tippen(Box, "O'")
        Assert.Equal({"O'Brien"}, Namen(Suchen))
        Box.Text = ""
        ' Digits match the card number: 33 occurs only in 333333333, so only O'Brien remains.
        Tippen(Box, "33")
        Assert.Equal({"O'Brien"}, Namen(Suchen))
    End Sub

    <Fact>
    Public Sub KeysMoveTheSelectionAndEnterOpensThePrescription()
        Dim Erste As Long = KarteSpeichern("KVK", "111111111", "Adam", "Anton")
        KarteSpeichern("KVK", "222222222", "Bauer", "Berta")
        Dim Letzte As Long = KarteSpeichern("KVK", "333333333", "Zeller", "Zora")
        Dim Suchen As Form = Suche(Erste)
        Dim Box As TextBox = Suchen.Controls.OfType(Of TextBox).First

        ' The cards are stored as Adam, Bauer, Zeller, and the search starts on Adam; Pat follows
        ' each move: Down gives Bauer, End the last card, PageUp the first of the three, F3 the
        ' last again.
        Taste(Box, Keys.Down)
        Assert.Equal("Bauer", Pat.Per_Nachname)
        Taste(Box, Keys.End)
        Assert.Equal(Letzte, Pat.IDVK)
        Taste(Box, Keys.PageUp)
        Assert.Equal(Erste, Pat.IDVK)
        Taste(Box, Keys.F3)
        Assert.Equal(Letzte, Pat.IDVK)
        ' Enter is pressed with frm_EGK open; the prescription it opens must carry the surname of
        ' the card selected last, Zeller.
        OpenForm("frm_EGK")
        Taste(Box, Keys.Enter)
        Assert.Equal("Zeller", Feld(Child("WinAppEGK.frm_Rezept_0"), "Per_Nachname").Text)
    End Sub

    <Fact>
    Public Sub DoubleClickShowsTheCardsDetails()
        KarteSpeichern("KVK", "111111111", "Adam", "Anton")
        Dim Suchen As Form = Suche(KarteSpeichern("eGK", "A222222222", "Bauer", "Berta"))
        ' The double click is raised on the grid itself; the window title then names the selected
        ' eGK by number, surname and first name.
        Ereignis(Liste(Suchen), "OnDoubleClick", EventArgs.Empty)

        Assert.Contains("A222222222   Bauer, Berta   ist ausgewählt", Suchen.Text)
        Dim Details As Form = Child("WinAppEGK.frm_VK_0")
        Assert.True(Details.Controls("eGK").Visible)
        Assert.False(Details.Controls("KVK").Visible)
        ' The eGK fields are looked up by name in TxtBoxCol_eGK; the birth date shows with a
        ' two-digit year.
        Assert.Equal("A222222222", TxtBoxCol_eGK.Where(Function(c) c.Name = "Ver_Versicherten_ID").First.Text)
        Assert.Equal("07.03.75", TxtBoxCol_eGK.Where(Function(c) c.Name = "Per_Geburtsdatum").First.Text)

        ' Moving to a KVK while the details are open shows its tab instead.
        Taste(Suchen.Controls.OfType(Of TextBox).First, Keys.Up)
        ' After Up the selection is Adam's KVK, so the same details window swaps to its KVK tab
        ' and fills TxtBoxCol_KVK.
        Assert.True(Details.Controls("KVK").Visible)
        Assert.False(Details.Controls("eGK").Visible)
        Assert.Equal("Adam", TxtBoxCol_KVK.Where(Function(c) c.Name = "Per_Nachname").First.Text)
    End Sub

    <Fact>
    Public Sub DeleteHidesTheSelectedCardsAndTheLastClosesTheWindows()
        Dim Bleibt As Long = KarteSpeichern("KVK", "111111111", "Adam", "Anton")
        Dim Suchen As Form = Suche(KarteSpeichern("KVK", "222222222", "Bauer", "Berta"))
        ' Set once, it holds for both Delete presses below.
        Antwort = DialogResult.Yes
        Taste(Suchen, Keys.Delete)
        ' Delete hides rather than removes: Bauer's row stays in tbl_VK with DeleteFlg False,
        ' whereas a newly read card is stored with True, and the list drops the card.
        Assert.Equal(False, Zeilen("SELECT DeleteFlg FROM tbl_VK WHERE Per_Nachname='Bauer'").Fields("DeleteFlg").Value)
        Assert.Equal({"Adam"}, Namen(Suchen))

        ' Deleting the last remaining card closes both the search list and the details window.
        Taste(Suchen, Keys.Delete)
        Assert.Null(Child("WinAppEGK.frm_VkSuchen_0"))
        Assert.Null(Child("WinAppEGK.frm_VK_0"))
    End Sub

    <Fact>
    Public Sub ColumnWidthsAreKept()
        Dim Suchen As Form = Suche(KarteSpeichern("KVK", "111111111", "Adam", "Anton"))
        ' The width is set on the grid column, the window closed and a new search window opened
        ' for the same card through Pat.Letzte_IDVK; the column must come back 222 wide.
        Liste(Suchen).Columns("Nachname").Width = 222
        Suchen.Close()
        Pump()
        Suchen = Suche(Pat.Letzte_IDVK)
        Assert.Equal(222, Liste(Suchen).Columns("Nachname").Width)
    End Sub

    <Fact>
    Public Sub APrescriptionIsFilledSavedAndShownAgain()
        Dim Rezept As Form = NeuesRezept("Müller")
        ' The new prescription shows the stored card's insurer, street, birth date with a
        ' two-digit year and the status value 1000.
        Assert.Equal("AOK Bayern", Feld(Rezept, "Kos_Name").Text)
        Assert.Equal("Hauptstraße 1", Feld(Rezept, "Str_Strasse").Text)
        Assert.Equal("07.03.75", Feld(Rezept, "Per_Geburtsdatum").Text)
        Assert.Equal("1000", Feld(Rezept, "Zus_Versichertenstatus_RSA").Text)

        Feld(Rezept, "BetrNr").Text = "123456789"
        Feld(Rezept, "Rezept1").Text = "Ibuprofen 400"
        Feld(Rezept, "Rezept2").Text = "Pantoprazol 20"
        Feld(Rezept, "UnfallBetrieb").Text = "Bau GmbH"
        Dim Kalender As DateTimePicker = Feld(Rezept, "DTP")
        Kalender.Value = New Date(2026, 3, 2)
        ' OnLostFocus is raised by hand after Value is set; the UnfallTag saved must then equal
        ' this date.
        Ereignis(Kalender, "OnLostFocus", EventArgs.Empty)
        ' Ticking rz1_00 and rz3_00 must be saved as BtnWert 5 when the window closes, and
        ' unticking both later must be saved as 0.
        Ereignis(Feld(Rezept, "rz1_00"), "OnClick", EventArgs.Empty)
        Ereignis(Feld(Rezept, "rz3_00"), "OnClick", EventArgs.Empty)
        Rezept.Close()
        Pump()

        ' Closing the window saves: tbl_Rezept holds the prescription, and the BetrNr typed in is
        ' written to tbl_ArztSt.
        Dim rs = Zeilen("SELECT * FROM tbl_Rezept")
        Assert.Equal("Pantoprazol 20", rs.Fields("Rezept2").Value)
        Assert.Equal(New Date(2026, 3, 2), rs.Fields("UnfallTag").Value)
        Assert.Equal(5, rs.Fields("BtnWert").Value)
        Assert.Equal("123456789", Zeilen("SELECT * FROM tbl_ArztSt").Fields("BetrNr").Value)

        ' Reopened through the menu, the ticked boxes are found under names ending _01 while the
        ' unticked rz2 keeps _00; the NotNull checks rely on Feld returning Nothing for a missing
        ' name.
        Menue("&Rezept", "&Letztes Rezept")
        Rezept = Child("WinAppEGK.frm_Rezept_0")
        Assert.Equal("Ibuprofen 400", Feld(Rezept, "Rezept1").Text)
        Assert.Equal("Bau GmbH", Feld(Rezept, "UnfallBetrieb").Text)
        Assert.Equal("123456789", Feld(Rezept, "BetrNr").Text)
        Assert.NotNull(Feld(Rezept, "rz1_01"))
        Assert.NotNull(Feld(Rezept, "rz3_01"))
        Assert.NotNull(Feld(Rezept, "rz2_00"))

        ' Unticking every box is saved too.
        Ereignis(Feld(Rezept, "rz1_01"), "OnClick", EventArgs.Empty)
        Ereignis(Feld(Rezept, "rz3_01"), "OnClick", EventArgs.Empty)
        Rezept.Close()
        Pump()
        Assert.Equal(0, Zeilen("SELECT * FROM tbl_Rezept").Fields("BtnWert").Value)
    End Sub

    <Fact>
    Public Sub ANewPrescriptionTakesTheStampNumbersOfThisComputerAndUser()
        Dim rs = Zeilen("SELECT * FROM tbl_ArztSt")
        ' Two stamp rows, one for another computer and user and one for Environment.MachineName
        ' and UserName; the new prescription must take the BetrNr of the second, 222222222. ArztNr
        ' gets the same value in each row.
        For Each Stempel In {({"Empfang", "anna", "111111111"}), ({Environment.MachineName, Environment.UserName, "222222222"})}
            rs.AddNew()
            rs.Fields("ComputerName").Value = Stempel(0)
            rs.Fields("UserName").Value = Stempel(1)
            rs.Fields("BetrNr").Value = Stempel(2)
            rs.Fields("ArztNr").Value = Stempel(2)
            rs.Update()
        Next
        Assert.Equal("222222222", Feld(NeuesRezept("Müller"), "BetrNr").Text)
    End Sub

    <Fact>
    Public Sub ResizingKeepsFourToThreeAndMovesEveryField()
        Dim Rezept As Form = NeuesRezept("Müller")
        Dim Zeile As Control = Feld(Rezept, "Rezept1")
        ' As Mono ends a drag of the window's corner: one Resize.
        Rezept.Size = New Size(840, 600)
        Pump()
        Dim Breite As Integer = Rezept.Width
        Assert.NotEqual(696, Breite)
        Assert.InRange(Rezept.Height, Breite * 3 \ 4 - 1, Breite * 3 \ 4 + 1)
        ' Platz is the control's 1-based place among its siblings; its expected position is
        ' Rezept_Left or Rezept_Top scaled by width / 580 with integer division, e.g. a left of 58
        ' at width 840 gives 58 * 840 \ 580 = 84, allowing 83 to 85.
        Dim Platz As Integer = Zeile.Parent.Controls.IndexOf(Zeile) + 1
        Assert.InRange(Zeile.Left, Rezept_Left(Platz) * Breite \ 580 - 1, Rezept_Left(Platz) * Breite \ 580 + 1)
        Assert.InRange(Zeile.Top, Rezept_Top(Platz) * Breite \ 580 - 1, Rezept_Top(Platz) * Breite \ 580 + 1)
    End Sub

    <Fact>
    Public Sub WithoutPrescriptionTheLastOneIsNotFound()
        ' With a card but no saved prescription, the menu must give exactly the one message Keine
        ' Daten gefunden! and open no prescription window.
        Suche(KarteSpeichern("KVK", "123456789", "Müller", "Jürgen"))
        Menue("&Rezept", "&Letztes Rezept")
        Assert.Equal({"Keine Daten gefunden!"}, Meldungen)
        Assert.Null(Child("WinAppEGK.frm_Rezept_0"))
    End Sub

    <Fact>
    Public Sub APrescriptionIsPrintedToTheDefaultPrinter()
        ' PDFs land in the PDF folder under the user profile; the files already there are counted
        ' first (0 if the folder is missing), so only a new file ends the wait.
        Dim Ablage As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "/PDF"
        Dim Vorher As Integer = If(Directory.Exists(Ablage), Directory.GetFiles(Ablage, "*.pdf").Length, 0)
        Feld(NeuesRezept("Druckmann"), "Rezept1").Text = "Novaminsulfon 500"
        ' The window printed is the one last active.
        PreViewFrm = Child("WinAppEGK.frm_Rezept_0")
        Menue("&Rezept", "&Drucken")

        ' Polls for up to 30 seconds, calling Pump(500) each round, then Pump(1000) before
        ' reading; the newest PDF by write time is taken, and pdftotext with - writes its text to
        ' standard output.
        Dim Bis As Date = Now.AddSeconds(30)
        Do Until (Directory.Exists(Ablage) AndAlso Directory.GetFiles(Ablage, "*.pdf").Length > Vorher) OrElse Now > Bis
            Pump(500)
        Loop
        Pump(1000)
        Dim Pdf As String = Directory.GetFiles(Ablage, "*.pdf").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        Dim Text As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & Pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Inhalt As String = Text.StandardOutput.ReadToEnd()
        Assert.Contains("Druckmann", Inhalt)
        Assert.Contains("Novaminsulfon 500", Inhalt)
        ' Printer.log in VKPath must show the default printer section followed by PDF; CRLF is
        ' turned into LF first, so the check holds for either line ending.
        Dim Log As String = File.ReadAllText(m_Data.VKPath & "/Printer.log")
        Assert.Contains("[Namen des Standarddruckers]" & vbLf & "PDF", Log.Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub APrinterThatCannotBeUsedIsReported()
        ' printer.ini next to FrmParMDB sets Rezept_Printer to Keiner; printing twice must report
        ' twice, each message starting with Das Rezept wurde nicht gedruckt!.
        File.WriteAllText(Path.GetDirectoryName(m_Data.FrmParMDB) & "/printer.ini", "Rezept_Printer=Keiner" & vbLf)
        NeuesRezept("Druckmann")
        PreViewFrm = Child("WinAppEGK.frm_Rezept_0")
        Menue("&Rezept", "&Drucken")
        Menue("&Rezept", "&Drucken")
        Assert.Equal(2, Meldungen.Count)
        Assert.All(Meldungen, Sub(m) Assert.StartsWith("Das Rezept wurde nicht gedruckt!", m))
    End Sub

    <Fact>
    Public Sub EachInvoiceIsAWorkbookWithTheCardsHeaderAndItsOwnNumber()
        Suche(KarteSpeichern("KVK", "123456789", "Müller", "Jürgen"))
        ' Each R&echnung call writes a new workbook in RechnungPath named surname_first name_ plus
        ' a five-digit number, which also stands in I2; the name below is built as 0000 & Nr,
        ' which holds only for Nr 1 to 9, e.g. 1 gives 00001.
        Menue("R&echnung")
        Menue("R&echnung")
        For Nr As Integer = 1 To 2
            Using Mappe As New ClosedXML.Excel.XLWorkbook(m_Data.RechnungPath & "Müller_Jürgen_0000" & Nr & ".XLSX")
                Dim Blatt = Mappe.Worksheet(1)
                Assert.Equal(Nr, Blatt.Cell("I2").GetValue(Of Integer))
                Assert.Equal("AOK Bayern", Blatt.Cell("C8").GetString)
                Assert.Equal(Today, Blatt.Cell("I8").GetDateTime)
                Assert.Equal("Jürgen Müller", Blatt.Cell("C9").GetString.Trim)
                Assert.Equal(New Date(1975, 3, 7), Blatt.Cell("F9").GetDateTime)
                Assert.Equal("Hauptstraße 1", Blatt.Cell("C10").GetString)
                Assert.Equal("80331 München", Blatt.Cell("C11").GetString)
                Assert.Equal({"108310400", "123456789", "1000"}, {Blatt.Cell("C12").GetString, Blatt.Cell("D12").GetString, Blatt.Cell("E12").GetString})
            End Using
        Next

        ' A card without birth date leaves its cell empty.
        Dim rs = Zeilen("SELECT * FROM tbl_VK")
        ' The birth date of the only card row is set to an empty string; the third invoice, 00003,
        ' must then leave F9 empty rather than fail.
        rs.Fields("Per_Geburtsdatum").Value = ""
        rs.Update()
        Menue("R&echnung")
        Using Mappe As New ClosedXML.Excel.XLWorkbook(m_Data.RechnungPath & "Müller_Jürgen_00003.XLSX")
            Assert.Equal("", Mappe.Worksheet(1).Cell("F9").GetString)
        End Using
    End Sub

End Class
