''' <summary>
''' The main window: the MDI container of all other windows, with the program's menu. It creates
''' the folders and the database at the first start and asks for the licence answer, whose answer
''' opens the working windows.
''' </summary>
Public Class frm_MainMDI
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Name = "frm_MainMDI"
        Me.Text = "WinAppEGK"
        Me.IsMdiContainer = True

        Dim Menu As New MenuStrip
        Dim Karte As ToolStripMenuItem = Menu.Items.Add("&Karte")
        Karte.DropDownItems.Add("&Orga 920 M lesen", Nothing, AddressOf Orga920M_Click)
        Karte.DropDownItems.Add("&SDIO 11 lesen", Nothing, AddressOf SDIO11_Click)
        Karte.DropDownItems.Add("S&uchen", Nothing, Sub() OpenForm("frm_VkSuchen"))
        Karte.DropDownItems.Add("&Beenden", Nothing, Sub() Me.Close())
        Dim Rezept As ToolStripMenuItem = Menu.Items.Add("&Rezept")
        Rezept.DropDownItems.Add("&Letztes Rezept", Nothing, AddressOf LetztesRezept_Click)
        Rezept.DropDownItems.Add("&Drucken", Nothing, Sub() PrintRezept())
        Menu.Items.Add("R&echnung", Nothing, Sub() Xls_Start())
        Dim Fenster As ToolStripMenuItem = Menu.Items.Add("&Fenster")
        Fenster.DropDownItems.Add("&Überlappend", Nothing, Sub() SetWindowBegin(Me))
        Dim Hilfe As ToolStripMenuItem = Menu.Items.Add("&?")
        Hilfe.DropDownItems.Add("&Info / Kontakt", Nothing, Sub() OpenForm("frm_InfoKontakt"))
        Me.MainMenuStrip = Menu
        Me.Controls.Add(Menu)
    End Sub

    Private Sub frm_MainMDI_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' CreateDirectory leaves an existing folder as it is.
        For Each Ordner As String In {m_Data.VKPath, m_Data.DocPath, m_Data.RechnungPath, IO.Path.GetDirectoryName(m_Data.FrmParMDB)}
            IO.Directory.CreateDirectory(Ordner)
        Next
        If Not IO.File.Exists(m_Data.FrmParMDB) Then
            CreateFrmMDB(m_Data.FrmParMDB, Kennwort)
            CreateTable(m_Data.FrmParMDB, Kennwort)
        End If

        RetrieveFormSettings(Me)
        ScreenBorderMax(Me)
        Me.Controls.Add(StatusBar)

        OpenForm("frm_InfoLic")
    End Sub

    Private Sub frm_MainMDI_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        SaveFormSettings(Me)
    End Sub

    Private Sub Orga920M_Click(ByVal sender As Object, ByVal e As EventArgs)
        Read_VK_Orga920M()
        ShowCardRead()
    End Sub

    Private Sub SDIO11_Click(ByVal sender As Object, ByVal e As EventArgs)
        Read_VK_SDIO11()
        ShowCardRead()
    End Sub

    ''' <summary>
    ''' Shows the card just read in the card window and selects it in the search list.
    ''' </summary>
    Private Sub ShowCardRead()
        For Each Child As Form In Me.MdiChildren
            If Child.Name = "WinAppEGK.frm_VkSuchen_0" Then
                Table1.Clear()
                DataAdapter.Fill(Table1)
            End If
        Next
        ' The Orga 920 M reads on until no card is left, which empties cr.
        cr = LetzteKarte
        OpenForm("frm_EGK")
        OpenForm("frm_VkSuchen")
        If Not IsNothing(obj_frmVKsuchen) Then obj_frmVKsuchen.FindCell(Pat.Letzte_IDVK)
    End Sub

    Private Sub LetztesRezept_Click(ByVal sender As Object, ByVal e As EventArgs)
        Pat.IDRezept = 0
        If FindRezept(Pat.IDVK) > 0 Then OpenForm("frm_Rezept")
    End Sub

End Class
