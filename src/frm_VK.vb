''' <summary>
''' Builds a form that shows card data in text boxes named after data fields, on two tab controls: a
''' one-page layout for the KVK type and a three-page layout for the eGK type. The constructor
''' always builds both layouts in full and then makes only the one matching VK_Type visible. Three
''' helpers share form state to do the layout. SetFrame creates a group box on a tab page and makes
''' it the current target, and SetLbl and SetTxt add a label or text box to that target and then
''' move the shared L/T cursor for the next call. The field sVK_Type decides which tab control and
''' which text box list (TxtBoxCol_KVK or TxtBoxCol_eGK) receive new controls, so it must be
''' switched before the second layout starts.
''' </summary>
Public Class frm_VK

#Region "Declarations"
    ''' <summary>
    ''' The group box that SetLbl and SetTxt add to. SetFrame replaces it with each new frame, so
    ''' every label and text box lands in the frame created most recently before it.
    ''' </summary>
    Dim GroupBox As New System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Layout cursor shared by the constructor and SetLbl/SetTxt. L and T are the left and top of
    ''' the next control inside the current frame, W and H are the steps used to advance it, and Off
    ''' is the left margin a row returns to when ZS is 2.
    ''' </summary>
    Dim L, T, H, W, Off As Integer
    Const colorNotChgd As Integer = 16378841
    Dim lbl_Font As New System.Drawing.Font("MS Sans Serif", 8, System.Drawing.FontStyle.Regular)
    Dim Txt_Font As New System.Drawing.Font("MS Sans Serif", 10, System.Drawing.FontStyle.Regular)
    ''' <summary>
    ''' FromOle reads the integer as an OLE colour, whose byte order is blue-green-red rather than
    ''' the RGB order of Color.FromArgb. The result is the background of every tab page.
    ''' </summary>
    Dim BColor As Color = ColorTranslator.FromOle(colorNotChgd)
    Dim TableName As String = "tblVKXML"
    ''' <summary>
    ''' For each IDPat, picks the row of tblVKXML whose TS equals that patient's largest TS. The
    ''' subquery Sqry groups by IDPat and takes Max(TS), and the inner join on both TS and IDPat
    ''' drops every older row. Example: rows (IDPat 5, TS 1) and (IDPat 5, TS 3) give only the TS 3
    ''' row. Two rows of one patient that share the latest TS both survive.
    ''' </summary>
    Dim Sql As String = _
    "SELECT " & _
    "VSNr AS VersNr, " & _
    "Per_Nachname AS Nachname, " & _
    "Per_Vorname As Vorname, " & _
    "Per_Geburtsdatum AS geboren, " & _
    " Kos_Name AS Kassenname, " & _
    "TS AS Einlesedatum, " & _
    "Zus_Gueltig_bis ,IDVKXML, " & _
    TableName & ".IDPat, " & _
    TableName & ".TS " & _
    "FROM [" & TableName & "] INNER JOIN " & _
    "(SELECT Max(" & TableName & ".TS) AS TSMax, " & _
    TableName & ".IDPat AS PatID FROM [" & TableName & "] " & _
    "GROUP BY " & TableName & ".IDPat) as Sqry ON " & _
    "(" & TableName & ".TS = Sqry.TSMax) AND (" & TableName & ".IDPat = Sqry.PatID) "
    ''' <summary>
    ''' Decides where SetFrame and SetTxt put new controls. It starts as KVK for the first layout,
    ''' and the constructor sets it to eGK before the second.
    ''' </summary>
    Dim sVK_Type As String = "KVK"
    ''' <summary>
    ''' Records every group box, label and text box the helpers create, plus both tab controls at
    ''' the end of the constructor. The divider PictureBox is not added.
    ''' </summary>
    Dim CtlFrmBoxCol As New LinkedList(Of Control)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Both layouts are always built; VK_Type only chooses which tab control is shown at the end.
    ''' Statements must keep their order, because each SetFrame call redirects all following
    ''' SetLbl/SetTxt calls, and each block sets L, T, W and Off before the helpers read them.
    ''' </summary>
    Public Sub New(ByRef MdiParent As Form, ByVal IDVK As Long, ByVal VK_Type As String)
        MyBase.New(MdiParent)

        ' Emptied before any SetTxt call adds to them, so after the constructor they list the text
        ' boxes created here followed by the two tab controls.
        TxtBoxCol_eGK.Clear()
        TxtBoxCol_KVK.Clear()

        Me.Text = "  Inhalt"
        ' The Size set below is only a starting size; with AutoSize on, the form grows to fit the
        ' 820 by 380 tab controls.
        Me.AutoSize = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        'Button
        ImageList1 = New ImageList
        ' Every tab image is shown at 150 by 24 pixels. The tab pages set no text, so these images
        ' are their only captions. Indexes 0 to 2 go to the eGK pages and index 3 to the single
        ' KVK page.
        ImageList1.ImageSize = New Size(150, 24)
        ' Image.FromFile throws if a file under m_Data.BtnPath is missing, and then the form is
        ' not created.
        ImageList1.Images.Add(System.Drawing.Image.FromFile(m_Data.BtnPath & "TabCtlVersicherter00.jpg"))
        ImageList1.Images.Add(System.Drawing.Image.FromFile(m_Data.BtnPath & "TabCtlKrankenkasse00.jpg"))
        ImageList1.Images.Add(System.Drawing.Image.FromFile(m_Data.BtnPath & "TabCtlStatus00.jpg"))
        ImageList1.Images.Add(System.Drawing.Image.FromFile(m_Data.BtnPath & "TabCtlVersichertenkarte00.jpg"))

#Region "KVK"
        ' Built hidden; only the final Select Case makes it visible.
        Ctl_KVK = New System.Windows.Forms.TabControl
        Ctl_KVK.Name = "KVK"
        TabPage1 = New System.Windows.Forms.TabPage
        With Ctl_KVK
            .Multiline = True
            .Controls.AddRange(New System.Windows.Forms.Control() {TabPage1})
            .Location = New System.Drawing.Point(3, 3)
            .Size = New System.Drawing.Size(820, 380)
            .Padding = New System.Drawing.Point(1, 1)
            .ImageList = ImageList1
            .Visible = False
        End With
        Me.Size = New Size(300, 600)
        Me.Controls.Add(Ctl_KVK)
        'Tab Pages
        With TabPage1
            .BackColor = BColor
            .ImageIndex = 3
        End With
        ' The frame width follows the tab control: 820 - 15 = 805.
        SetFrame(0, "Person", New System.Drawing.Point(5, 10), _
                 New System.Drawing.Size(Ctl_KVK.Width - 15, 165))
        ' Trace of the first row: the VS-Nr. label at (6,20) moves L to 96, its box at (99,20)
        ' moves L to 186, and the Status label at 186 moves L to 276. The last box uses ZS 2, so L
        ' returns to Off (6) and T becomes 20 + 24 + 2 = 46.
        Off = 6 : L = Off : T = 20 : W = 90 : H = 24
        SetLbl("VS-Nr.", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Ver_Versicherten_ID", New System.Drawing.Point(L + 3, T), New System.Drawing.Size(W, H), 1)
        SetLbl("Status", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Zus_Versichertenstatus_RSA", New System.Drawing.Point(L + 3, T), New System.Drawing.Size(W - 50, H), 1)
        SetLbl("Statusergänzung", New System.Drawing.Point(L, T), New System.Drawing.Size(W + 3, H), 1)
        SetTxt("Zus_Versichertenstatus_Ergänzung", New System.Drawing.Point(L + 6, T), New System.Drawing.Size(W - 50, H), 2)
        'Finie(Linie)
        Dim PictureBox As New PictureBox
        With PictureBox
            .Width = Ctl_KVK.Width - 15
            .Visible = True
            .BackColor = Color.LightBlue
            .Height = 1
            .Top = T + 5
        End With
        GroupBox.Controls.Add(PictureBox)
        ' Pushes the name rows 13 pixels down to clear the rule, so Titel lands at T 59, followed
        ' by 85, 111 and 137.
        T = T + 13
        SetLbl("Titel", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Vorname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Zusatz", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Nachname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        ' The name boxes start right of the labels at L = 90 + 6 + 3 = 99, with T reset to 58 so
        ' each box lines up with its label row.
        L = W + Off + 3 : T = 58 : W = 315
        SetTxt("Per_Titel", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Vorname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Namenszusatz", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Nachname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        ' Second column: L = 315 + 70 = 385 for the address labels, using the text box width just
        ' set.
        Off = 70 : L = W + Off : T = 58 : W = 90
        SetLbl("PLZ", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Ort", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Straße", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Geboren", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        ' L = 90 + 389 = 479, so the 320-wide boxes end at 799, inside the 805-wide frame.
        Off = 389 : L = W + Off : T = 58 : W = 320
        SetTxt("Str_Postleitzahl", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Str_Ort", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Str_Strasse", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Geburtsdatum", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        ' The cursor is reset before the next SetFrame because SetFrame never touches L, T, W or
        ' Off.
        Off = 6 : L = Off : T = 20 : W = 90 : H = 24
        SetFrame(0, "Krankenkasse", New Point(5, 180), New Size(Ctl_KVK.Width - 15, 165))
        SetLbl("Name", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Nr:", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("VK-Nr.", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("gültig bis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        Off = 10 : L = W + Off : T = 20 : W = 315
        SetTxt("Kos_Name", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Kos_Kostentraegerkennung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_WOP", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_Gueltig_bis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
#End Region

#Region "eGK"
        ' Must change before the first eGK SetFrame; otherwise the eGK frames and text boxes would
        ' be added to the KVK tab control and list.
        sVK_Type = "eGK"
        Ctl_eGK = New System.Windows.Forms.TabControl
        Ctl_eGK.Name = "eGK"
        ' TabPage1 is reused for the first eGK page. The KVK page stays in Ctl_KVK.TabPages, which
        ' is what SetFrame indexes, so the reassignment does not detach it.
        TabPage1 = New System.Windows.Forms.TabPage
        TabPage2 = New System.Windows.Forms.TabPage
        TabPage3 = New System.Windows.Forms.TabPage
        With Ctl_eGK
            .Visible = False
            .Multiline = True
            .Controls.AddRange(New System.Windows.Forms.Control() {TabPage1, TabPage2, TabPage3})
            .Location = New System.Drawing.Point(3, 3)
            .Size = New System.Drawing.Size(820, 380)
            .Padding = New System.Drawing.Point(1, 1)
            .ImageList = ImageList1
        End With
        Me.Size = New Size(300, 600)
        Me.Controls.Add(Ctl_eGK)
        'Tab Pages
        With TabPage1
            .BackColor = BColor
            .ImageIndex = 0
        End With
        With TabPage2
            .BackColor = BColor
            .ImageIndex = 1
        End With
        With TabPage3
            .BackColor = BColor
            .ImageIndex = 2
        End With

        ' Eight label rows run from T 20 to 202 in 26-pixel steps and end at 226, inside the
        ' 232-high frame.
        SetFrame(0, "Person", New System.Drawing.Point(5, 10), _
                 New System.Drawing.Size(410, 232))
        Off = 6 : L = Off : T = 20 : W = 90 : H = 24
        SetLbl("VS-Nr.", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Titel", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Vorname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Vorsatz", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Nachname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Zusatz", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Per_Geschlecht", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("geboren", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + Off : T = 20 : W = 310
        SetTxt("Ver_Versicherten_ID", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Titel", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Vorname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Vorsatzwort", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Nachname", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Namenszusatz", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Geschlecht", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Per_Geburtsdatum", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))

        SetFrame(0, "Postfach", New System.Drawing.Point(420, 10), _
                 New System.Drawing.Size(390, 100))
        ' Rows here are built in pairs: the label uses ZS 1 and the text box ends the row with ZS
        ' 2. The cursor advances by the field W, not by the size passed in, so W is changed
        ' between calls to place the next control.
        L = Off : T = 15 : W = 70
        SetLbl("Land", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Pos_LandPos_Wohnsitzlaendercode", New System.Drawing.Point(L, T), New System.Drawing.Size(310, H), 2)
        SetLbl("PLZ", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        ' PLZ row trace: the label at (6,41) moves L to 76, and the 50-wide box at (76,41) moves L
        ' to 126. The 35-wide Ort label at 126 moves L to 161, and Pos_Ort at 161 ends the row
        ' with T at 67.
        W = 50
        SetTxt("Pos_Postleitzahl", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        W = 35
        SetLbl("Ort", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Pos_Ort", New System.Drawing.Point(L, T), New System.Drawing.Size(225, H), 2)
        W = 70
        SetLbl("Postfach", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Pos_Nr", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))

        SetFrame(0, "Adresse", New Point(420, 118), _
                 New Size(390, 124))
        L = Off : T = 15 : W = 70
        SetLbl("Land", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Str_LandStr_Wohnsitzlaendercode", New System.Drawing.Point(L, T), New System.Drawing.Size(310, H), 2)
        SetLbl("PLZ", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        W = 50
        SetTxt("Str_Postleitzahl", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        W = 35
        SetLbl("Ort", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Str_Ort", New System.Drawing.Point(L, T), New System.Drawing.Size(225, H), 2)
        W = 70
        SetLbl("Strasse", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        ' With W at 70, ZS 1 only moves L from 76 to 146. The house number box therefore adds 160
        ' to reach 306 and clear the 220-wide street box, which ends at 296.
        SetTxt("Str_Strasse", New System.Drawing.Point(L, T), New System.Drawing.Size(220, H), 1)
        SetTxt("Str_Hausnummer", New System.Drawing.Point(L + 160, T), New System.Drawing.Size(80, H), 2)
        SetLbl("Zusatz", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Str_Anschriftenzusatz", New System.Drawing.Point(L, T), New System.Drawing.Size(310, H))

        ' Frames on the second and third eGK pages are 820 - 15 = 805 pixels wide.
        Dim WidthOff As Integer = 15
        SetFrame(1, "Versicherungsschutz", New System.Drawing.Point(5, 10), _
                 New System.Drawing.Size(Ctl_eGK.Width - WidthOff, 102))
        Off = 6 : L = Off : T = 20 : W = 135
        SetLbl("Versichert ab", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Versichert bis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + 2 * Off : T = 20 : W = 75
        SetTxt("Ver_Beginn", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Ver_Ende", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        Off = 320 : L = Off : T = 20 : W = 100
        SetLbl("Kennung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Name", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Land", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + Off + 6 : T = 20 : W = 375
        SetTxt("Kos_Kostentraegerkennung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Kos_Name", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Kos_Kostentraegerlaendercode", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))

        SetFrame(1, "Gesetzliche Krankenversicherung", New System.Drawing.Point(5, 115), _
                 New System.Drawing.Size(Ctl_eGK.Width - WidthOff, 102))
        Off = 6 : L = Off : T = 20 : W = 135
        SetLbl("Vesichertenart", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Rechtskreis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Kennung abrechnender Kostenträger", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + 2 * Off : T = 20 : W = 120
        SetTxt("Zus_Versichertenart", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_Rechtskreis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Abr_Kostentraegerkennung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        ' The right half of this frame is placed with hand-set W values. The Status label runs
        ' from 300 to 420, its box sits at 426 with width 200, the WOB label is at 540 and Zus_WOP
        ' at 681. ZS 2 then returns L to 300 and T to 46.
        Off = 300 : L = Off : T = 20 : W = 120
        SetLbl("Status", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        W = 120
        SetTxt("Zus_Versichertenstatus_RSA", New System.Drawing.Point(L + 6, T), New System.Drawing.Size(W + 80, H), 1)
        W = 135
        SetLbl("WOB", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        W = 40
        SetTxt("Zus_WOP", New System.Drawing.Point(L + 6, T), New System.Drawing.Size(W, H), 2)
        ' L starts 30 left of Off, at 270, for the wider second-row labels. After the ambulant box
        ' moves L to 570, the stationär label uses L - 30 = 540.
        W = 150 : L = Off - 30
        SetLbl("Kostenerstattung ambulant", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Zus_Kostenerstattung_ambulant", New System.Drawing.Point(L + 6, T), New System.Drawing.Size(W - 30, H), 1)
        SetLbl("Kostenerstattung stationär", New System.Drawing.Point(L - 30, T), New System.Drawing.Size(W, H), 1)
        SetTxt("Zus_Kostenerstattung_stationaer", New System.Drawing.Point(L - 30, T), New System.Drawing.Size(W - 39, H), 2)
        W = 150
        SetLbl("Abrechnender Kostenträger", New System.Drawing.Point(L - 30, T), New System.Drawing.Size(W, H), 1)
        ' A second Kos_Name box; the Versicherungsschutz frame already has one, so TxtBoxCol_eGK
        ' holds two text boxes with this name.
        SetTxt("Kos_Name", New System.Drawing.Point(L - 24, T), New System.Drawing.Size(W + 225, H))

        SetFrame(1, "Private Krankenversicherung", New System.Drawing.Point(5, 220), _
                 New System.Drawing.Size(Ctl_eGK.Width - WidthOff, 126))
        Off = 6 : L = Off : T = 20 : W = 135
        SetLbl("Tarifkennzeichen", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Wahlleistung Unterkunft", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Wahlleistung Behandlung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Beihilfeberechtigung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + 2 * Off : T = 20 : W = 300
        SetTxt("Zus_ZusatzinfosPKVZus_PKV_Verbandstarif", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_StationaereLeistungenZus_Stationaere_Wahlleistung_Unterkunft", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_Stationaere_Wahlleistung_aerztliche_Behandlung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_BeihilfeberechtigungZus_Kennzeichnung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))

        Off = 355 : L = Off : T = 20 : W = 240
        SetLbl("Höchstsatz Unterkunft", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Prozentwert Unterkunft", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Prozentwert Behandlung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Teilnahme ClinicCard", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + Off + 6 : T = 20 : W = 200
        SetTxt("Zus_HoechstsatzWahlleistungUnterkunft", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_Prozentwert_Wahlleistung_Unterkunft", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_Prozentwert_Wahlleistung_aerztliche_Behandlung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zus_Teilnahme_ClinicCard_Verfahren", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))

        SetFrame(2, "Geschützte Daten", New System.Drawing.Point(5, 10), _
                 New System.Drawing.Size(Ctl_eGK.Width - WidthOff, 102))
        Off = 6 : L = Off : T = 20 : W = 155
        SetLbl("Besondere Personengruppen", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("DMP_Kennzeichnung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = W + Off + 6 : T = 20 : W = 260
        SetTxt("Zuz_Besondere_Personengruppen", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zuz_DMP_Kennzeichnung", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        L = 320 : T = 20 : W = 260
        SetLbl("Zuzahlungsstatus", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetLbl("Gültig bis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        ' L = 260 + 326 = 586, so the 215-wide boxes end at 801, within the 805-wide frame.
        L = W + 326 : T = 20 : W = 215
        SetTxt("Zuz_Status", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))
        SetTxt("Zuz_Gueltig_bis", New System.Drawing.Point(L, T), New System.Drawing.Size(W, H))

#End Region

        ' Both tab controls are appended to both text box lists after all text boxes, whatever the
        ' card type.
        TxtBoxCol_KVK.AddLast(Ctl_KVK)
        TxtBoxCol_KVK.AddLast(Ctl_eGK)
        TxtBoxCol_eGK.AddLast(Ctl_KVK)
        TxtBoxCol_eGK.AddLast(Ctl_eGK)
        CtlFrmBoxCol.AddLast(Ctl_KVK)
        CtlFrmBoxCol.AddLast(Ctl_eGK)

        ' Only the matching tab control becomes visible; for any other VK_Type both stay hidden
        ' after the message box.
        Select Case VK_Type
            Case "KVK"
                Ctl_KVK.Visible = True
            Case "eGK"
                Ctl_eGK.Visible = True
            Case Else
                MsgBox("Fehler Kartentyp ist unbekannt", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")

        End Select

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Creates a blue-captioned group box on page TabPageIndex of the tab control chosen by
    ''' sVK_Type and makes it the current GroupBox for the following SetLbl/SetTxt calls.
    ''' TabPageIndex must exist on that control: KVK has only page 0 and eGK has pages 0 to 2, and
    ''' any other index throws. For an unknown sVK_Type the box goes on no page but is still
    ''' recorded in CtlFrmBoxCol.
    ''' </summary>
    Private Sub SetFrame(ByVal TabPageIndex As Integer, _
                         ByVal Txt As String, _
                         ByVal P As Point, _
                         ByVal S As Size)
        Me.GroupBox = New System.Windows.Forms.GroupBox
        With Me.GroupBox
            .Text = Txt
            .Size = S
            .Location = P
            .ForeColor = Color.Blue
        End With
        Select Case Me.sVK_Type
            Case "KVK"
                Me.Ctl_KVK.TabPages(TabPageIndex).Controls.Add(GroupBox)
            Case "eGK"
                Me.Ctl_eGK.TabPages(TabPageIndex).Controls.Add(GroupBox)
            Case Else
                MsgBox("Fehler diesen Kartentyp gibt es nicht", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        End Select
        CtlFrmBoxCol.AddLast(GroupBox)
    End Sub

    ''' <summary>
    ''' Adds a right-aligned label with " :" appended to the current GroupBox, then moves the shared
    ''' cursor. The caller builds P from L and T before the call, so the move only affects the next
    ''' control. ZS 0 steps T down by H + 2 (26 with H at 24), ZS 1 moves L right by W, and ZS 2
    ''' starts a new row at Off.
    ''' </summary>
    Private Sub SetLbl(ByVal Txt As String, ByVal P As Point, ByVal S As Size, ByVal Optional ZS As Integer = 0)
        Select Case ZS
            Case (2)
                L = Off : T = T + H + 2
            Case (1)
                L = L + W
            Case Else
                T = T + H + 2
        End Select
        Dim Label As New Label
        With Label
            .Text = Txt & " :"
            .Size = S
            .Location = P
            .Font = lbl_Font
            .TextAlign = ContentAlignment.MiddleRight
            .ForeColor = Color.Black
            GroupBox.Controls.Add(Label)
        End With
        CtlFrmBoxCol.AddLast(Label)
    End Sub

    ''' <summary>
    ''' Follows the same cursor rules as SetLbl. The text box keeps the field name in Name and is
    ''' added to the current GroupBox, to CtlFrmBoxCol and to the list picked by sVK_Type.
    ''' </summary>
    Private Sub SetTxt(ByVal Txt As String, ByVal P As Point, ByVal S As Size, ByVal Optional ZS As Integer = 0)
        Select Case ZS
            Case (2)
                L = Off : T = T + H + 2
            Case (1)
                L = L + W
            Case Else
                T = T + H + 2
        End Select
        Dim TextBox As New TextBox
        With TextBox
            .Name = Txt
            .Size = S
            .Location = P
            .Font = Txt_Font
            ' Multiline lets the box take the 24-pixel height given in S; a single-line TextBox
            ' sizes its height from the font instead.
            .Multiline = True
            .BorderStyle = BorderStyle.Fixed3D
            .ForeColor = Color.Black
        End With
        GroupBox.Controls.Add(TextBox)
        CtlFrmBoxCol.AddLast(TextBox)
        Select Case Me.sVK_Type
            Case "KVK"
                TxtBoxCol_KVK.AddLast(TextBox)
            Case "eGK"
                TxtBoxCol_eGK.AddLast(TextBox)
            Case Else
                ' An unknown sVK_Type leaves the box in the frame and in CtlFrmBoxCol but in
                ' neither text box list.
                MsgBox("Fehler TxtBoxCol_KVK/TxtBoxCol_eGK ", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        End Select
    End Sub

#End Region

End Class
