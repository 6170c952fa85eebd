' Shows license text loaded from an RTF file, with "Nein" and "Ja" buttons placed beneath it, and
' records the user's answer. The J or N key and the two buttons all follow the same order: SaveLic
' first, then StartMenu. SaveLic appends a row to tbl_LicOK with the computer name, network user,
' answer and timestamp, then closes open MDI children named "WinAppEGK.frm_InfoLic_0". StartMenu
' then sets three WFlg flags and opens three further forms.
Imports ADODB
Imports WinAppEGK.frm_Orgin

Public Class frm_InfoLic

    Public Sub New(ByRef MdiParent As Form, ByVal DataPath As String)
        MyBase.New(MdiParent)
        With Me
            .MinimumSize = New Size(675, 630)
            .FormBorderStyle = FormBorderStyle.FixedDialog
            .MaximizeBox = False
            .MinimizeBox = False
            .BackColor = Color.White
        End With


        With Me.TB
            .BorderStyle = BorderStyle.None
            .Top = 10
            .Left = 10
            .Height = 530
            .Width = 650

            .LoadFile(m_Data.HelpPath & "/Lic.rtf")
            .TabStop = False
        End With

        Me.Controls.Add(Me.TB)

        ' Both buttons share one vertical position, Me.Top + TB.Height + 20; with Me.Top at 0 that
        ' is 0 + 530 + 20 = 550, inside the 630 minimum height.
        Me.Btn_Nein = New Button("Nein", m_Data.BtnPath, 150, Me.Top + TB.Height + 20, Me)
        Me.Btn_Ja = New Button("Ja", m_Data.BtnPath, 350, Me.Top + TB.Height + 20, Me)
    End Sub

    Private Sub frm_InfoLic_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.J
                Me.SaveLic("J")
                StartMenu()
            Case Keys.N
                Me.SaveLic("N")
                StartMenu()
        End Select
    End Sub

    Private Sub TB_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB.GotFocus
        ' Whenever TB gets focus, focus moves straight to Btn_Nein, so TB never holds it.
        Me.Btn_Nein.Focus()
    End Sub

    ''' <summary>
    ''' Each call appends a new row and never changes an existing one, so repeated answers leave
    ''' several rows; with no argument the stored answer is "N".
    ''' </summary>
    Public Sub SaveLic(Optional ByVal Ergebnis As String = "N")
        Dim Connection As New ADODB.Connection
        Dim RS As ADODB.Recordset
        Dim ConnectionSTR As String
        Dim I As Integer

        ConnectionSTR = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"
        With Connection
            .Open(ConnectionSTR)
        End With

        RS = New ADODB.Recordset

        With RS
            .ActiveConnection = Connection
            .CursorLocation = CursorLocationEnum.adUseClient
            .CursorType = CursorTypeEnum.adOpenKeyset
            .LockType = LockTypeEnum.adLockOptimistic
            .Source = "SELECT * FROM tbl_LicOK "
            .Open()
            .AddNew()
            .Fields("ComputerName").Value = mod_NetWork.ComputerName()
            .Fields("UserName").Value = mod_NetWork.NetworkUserID()
            .Fields("LicOK").Value = Ergebnis
            ' The timestamp is stored as formatted text, and the format string ends with a space.
            .Fields("TS").Value = Format(Now, "dd.MM.yyyy HH:mm:ss ")
            .Update()
            .Close()
        End With

        Connection.Close()
        RS = Nothing
        Connection = Nothing

        ' Only children whose Name exactly matches this string are closed; the loop runs from the
        ' last index down to 0.
        For I = obj_MainMDI.MdiChildren.Length - 1 To 0 Step -1
            Select Case obj_MainMDI.MdiChildren(I).Name
                Case "WinAppEGK.frm_InfoLic_0"
                    obj_MainMDI.MdiChildren(I).Close()
            End Select
        Next

    End Sub

    Private Sub Btn_Ja_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Ja.Click
        If BeepFlg Then Beep()

        Me.SaveLic("J")
        StartMenu()

    End Sub

    Private Sub Btn_Nein_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Nein.Click
        If BeepFlg Then Beep()

        Me.SaveLic("N")
        StartMenu()
    End Sub

    Private Sub StartMenu()

        ' The three flags are set before any of the forms is opened.
        WFlg.flg_EGK = True
        WFlg.flg_Details = True
        WFlg.flg_suchen = True

        OpenForm("frm_EGK", "")
        OpenForm("frm_VkSuchen", "")
        OpenForm("frm_VK", "")

    End Sub


End Class
