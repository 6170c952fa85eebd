Imports System.IO

''' <summary>
''' Runs the program in the test's process as its application framework starts it, on a fresh
''' program folder (no database, no card files), and answers the message boxes it shows.
''' </summary>
Module Programm

    ''' <summary>The texts of the message boxes shown since Start, in order.</summary>
    Public Meldungen As New List(Of String)
    ''' <summary>The button that the next message boxes are answered with.</summary>
    Public Antwort As DialogResult = DialogResult.OK
    Private WithEvents Beantworter As Timer

    Public ReadOnly Property Main As frm_MainMDI
        Get
            Return Global.WinAppEGK.My.MyProject.Forms.frm_MainMDI
        End Get
    End Property

    Public Sub Start()
        For Each Ordner As String In {Path.GetDirectoryName(m_Data.FrmParMDB), m_Data.VKPath, m_Data.DocPath, m_Data.RechnungPath}
            If Directory.Exists(Ordner) Then Directory.Delete(Ordner, True)
        Next
        Pat = Nothing
        cr = Nothing
        WFlg = Nothing
        VK_Status = Nothing
        obj_frmVKsuchen = Nothing
        LetzteKarte = Nothing
        F3Flg = True
        Meldungen.Clear()
        Antwort = DialogResult.OK
        Beantworter = New Timer With {.Interval = 100, .Enabled = True}
        Main.Show()
        Pump()
    End Sub

    ''' <summary>Ends the program without asking, keeping the shared progress bar for the next start.</summary>
    Public Sub Ende()
        Beantworter.Enabled = False
        ' Closing the windows with the main window opens no others.
        F3Flg = False
        WFlg = Nothing
        Main.Controls.Remove(StatusBar)
        Global.WinAppEGK.My.MyProject.Forms.frm_MainMDI = Nothing
        Pump()
    End Sub

    ''' <summary>Lets the program handle its pending messages for a while.</summary>
    Public Sub Pump(Optional ByVal Millisekunden As Integer = 300)
        Dim Bis As Date = Now.AddMilliseconds(Millisekunden)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop Until Now > Bis
    End Sub

    ''' <summary>The open MDI child of that name, or Nothing.</summary>
    Public Function Child(ByVal Name As String) As Form
        Return Main.MdiChildren.FirstOrDefault(Function(f) f.Name = Name AndAlso Not f.IsDisposed)
    End Function

    ''' <summary>The rows that the program's data layer gives for a query.</summary>
    Public Function Zeilen(ByVal Sql As String) As ADODB.Recordset
        Dim cn As New ADODB.Connection
        cn.Open(Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";")
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = cn
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Source = Sql
        rs.Open()
        Return rs
    End Function

    Private Sub Beantworter_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Beantworter.Tick
        For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
            Dim Text As String = Box.GetType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(Box))).FirstOrDefault(Function(s) s <> "" AndAlso s <> Box.Text)
            Meldungen.Add(Text)
            Box.DialogResult = Antwort
        Next
    End Sub

End Module

''' <summary>
''' What the tests of the working windows share: a card folder for the terminals, cards stored
''' through the program's own Save_VKRcc, and keys and clicks given to a window's controls.
''' </summary>
Module Bedienung

    Public ReadOnly KartenOrdner As String = Path.Combine(Path.GetTempPath(), "WinAppEGK-Karte")

    ''' <summary>Starts the program with an empty card folder and answers the licence with Ja.</summary>
    Public Sub StartMitLizenz()
        If Directory.Exists(KartenOrdner) Then Directory.Delete(KartenOrdner, True)
        Directory.CreateDirectory(KartenOrdner)
        Environment.SetEnvironmentVariable("CTAPI_CARD", KartenOrdner)
        ' The Orga 920 M answers only at its own port, here one of two digits.
        Environment.SetEnvironmentVariable("WMI_SERIALPORTS", "COM1;ORGA 900 USB (COM12)")
        Programm.Start()
        CType(Child("WinAppEGK.frm_InfoLic_0").Controls("Btn_Ja"), Button).PerformClick()
        Pump()
    End Sub

    ''' <summary>Stores a card as a terminal would after reading it; returns its IDVK.</summary>
    Public Function KarteSpeichern(ByVal Typ As String, ByVal Nr As String, ByVal Nachname As String, ByVal Vorname As String) As Long
        CrDelete()
        cr.Ver_Versicherten_ID = Nr
        cr.Per_Nachname = Nachname
        cr.Per_Vorname = Vorname
        cr.Per_Geburtsdatum = "07.03.1975"
        cr.Kos_Name = "AOK Bayern"
        cr.Kos_Kostentraegerkennung = "108310400"
        cr.Str_Strasse = "Hauptstraße"
        cr.Str_Hausnummer = "1"
        cr.Str_Postleitzahl = "80331"
        cr.Str_Ort = "München"
        cr.Zus_Versichertenart = "1"
        cr.Zus_Versichertenstatus_RSA = "000"
        VK_Status.Flg_KVK_EGK = Typ
        If Typ = "eGK" Then
            File.WriteAllText(m_Data.VKPath & "EF_PD.xml", "<PD><Versicherter><Versicherten_ID>" & Nr & "</Versicherten_ID><Person><Vorname>" & Vorname & "</Vorname><Nachname>" & Nachname & "</Nachname><Geburtsdatum>19750307</Geburtsdatum></Person></Versicherter></PD>")
            File.WriteAllText(m_Data.VKPath & "EF_VD.xml", "<VD><Kostentraeger><Name>AOK Bayern</Name><Kostentraegerkennung>108310400</Kostentraegerkennung></Kostentraeger></VD>")
        End If
        Save_VKRcc()
        Return Pat.Letzte_IDVK
    End Function

    ''' <summary>Calls a control's protected On... method, as a key or click of the user does.</summary>
    Public Sub Ereignis(ByVal Ctl As Control, ByVal Methode As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(Methode, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType}, Nothing).Invoke(Ctl, {e})
        Pump(100)
    End Sub

    ''' <summary>Types the text into the box key by key.</summary>
    Public Sub Tippen(ByVal Box As TextBox, ByVal Text As String)
        For Each Zeichen As Char In Text
            Ereignis(Box, "OnKeyPress", New KeyPressEventArgs(Zeichen))
            Box.Text &= Zeichen
        Next
        Pump()
    End Sub

    Public Sub Taste(ByVal Ctl As Control, ByVal Key As Keys)
        Ereignis(Ctl, "OnKeyDown", New KeyEventArgs(Key))
    End Sub

    ''' <summary>The menu item under a top menu, by their texts with access keys.</summary>
    Public Sub Menue(ByVal Oben As String, Optional ByVal Punkt As String = "")
        Dim Item As ToolStripMenuItem = Main.MainMenuStrip.Items.Cast(Of ToolStripMenuItem).Single(Function(i) i.Text = Oben)
        If Punkt <> "" Then Item = Item.DropDownItems.Cast(Of ToolStripMenuItem).Single(Function(i) i.Text = Punkt)
        Item.PerformClick()
        Pump()
    End Sub

End Module
