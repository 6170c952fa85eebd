''' <summary>
''' Declarations that the modules and forms share: the program's paths, the selected insured
''' person, the card just read, the state flags and the lists of controls that several windows use.
''' </summary>
Module mod_Global

    ''' <summary>
    ''' The program's files, all under its own folder. Paths that callers extend with a file name
    ''' end with "/"; the others are extended with "/" by their callers.
    ''' </summary>
    Public Class DataPaths
        Private ReadOnly ExePath As String = My.Application.Info.DirectoryPath & "/"
        Public FrmParMDB As String = ExePath & "data/FrmPar.mdb"
        Public VKMDB As String = FrmParMDB
        Public DataMDB As String = FrmParMDB
        Public HelpPath As String = ExePath & "help"
        Public ImgPath As String = ExePath & "img"
        Public BtnPath As String = ExePath & "btn/"
        Public IconPath As String = ExePath & "icon/"
        ''' <summary>Where the files of a card just read land.</summary>
        Public VKPath As String = ExePath & "vk/"
        ''' <summary>The card archive.</summary>
        Public DocPath As String = ExePath & "doc"
        Public RechnungPath As String = ExePath & "rechnung/"
        Public VorlagenXLS As String = ExePath & "vorlagen/Rechnung.xltx"
    End Class

    ''' <summary>
    ''' The insured person selected in the search window (frm_VkSuchen.SetPatStruktur).
    ''' </summary>
    Public Structure PatStruktur
        Dim IDVK As Long
        Dim IDPat As Long
        Dim Letzte_IDVK As Long
        Dim IDRechnung As Long
        Dim IDRezept As Integer
        Dim VKType As String
        Dim Per_Nachname As String
        Dim Per_Vorname As String
    End Structure

    ''' <summary>
    ''' The card just read: one field per card column of tbl_VK (see Create_tbl_VK).
    ''' </summary>
    Public Structure CardRecord
        Dim Ver_Versicherten_ID As String
        Dim Per_Geburtsdatum As String
        Dim Per_Vorname As String
        Dim Per_Nachname As String
        Dim Per_Geschlecht As String
        Dim Per_Vorsatzwort As String
        Dim Per_Namenszusatz As String
        Dim Per_Titel As String
        Dim Pos_Postleitzahl As String
        Dim Pos_Ort As String
        Dim Pos_Nr As String
        Dim Pos_LandPos_Wohnsitzlaendercode As String
        Dim Str_Postleitzahl As String
        Dim Str_Ort As String
        Dim Str_LandStr_Wohnsitzlaendercode As String
        Dim Str_Strasse As String
        Dim Str_Hausnummer As String
        Dim Str_Anschriftenzusatz As String
        Dim Ver_Beginn As String
        Dim Ver_Ende As String
        Dim Kos_Kostentraegerkennung As String
        Dim Kos_Kostentraegerlaendercode As String
        Dim Kos_Name As String
        Dim Zus_WOP As String
        Dim Zus_Versichertenart As String
        Dim Zus_Versichertenstatus_RSA As String
        Dim Zus_Versichertenstatus_Ergänzung As String
        Dim Zus_Gueltig_bis As String
        Dim Zus_Rechtskreis As String
        Dim Abr_Kostentraegerkennung As String
        Dim Abr_Name As String
        Dim Zus_Kostenerstattung_ambulant As String
        Dim Zus_Kostenerstattung_stationaer As String
        Dim Zus_ZusatzinfosPKVZus_PKV_Verbandstarif As String
        Dim Zus_StationaereLeistungenZus_Stationaere_Wahlleistung_Unterkunft As String
        Dim Zus_Stationaere_Wahlleistung_aerztliche_Behandlung As String
        Dim Zus_Teilnahme_ClinicCard_Verfahren As String
        Dim Zus_HoechstsatzWahlleistungUnterkunft As String
        Dim Zus_Prozentwert_Wahlleistung_Unterkunft As String
        Dim Zus_Prozentwert_Wahlleistung_aerztliche_Behandlung As String
        Dim Zus_BeihilfeberechtigungZus_Kennzeichnung As String
        Dim Zuz_Besondere_Personengruppen As String
        Dim Zuz_DMP_Kennzeichnung As String
        Dim Zuz_Status As String
        Dim Zuz_Gueltig_bis As String
        Dim Checksum As String
    End Structure

    Public Structure VKStatusStruktur
        Dim TerminalName As String
        Dim mMeldung As String
        ''' <summary>"KVK", "eGK", or "" while no card is read.</summary>
        Dim Flg_KVK_EGK As String
    End Structure

    Public Structure VKStruktur
        Dim XMLCounter As Integer
    End Structure

    ''' <summary>
    ''' Which working windows OpenForm may open; frm_InfoLic.StartMenu sets them.
    ''' </summary>
    Public Structure WFlgStruktur
        Dim flg_EGK As Boolean
        Dim flg_Details As Boolean
        Dim flg_suchen As Boolean
    End Structure

    Public m_Data As New DataPaths
    Public Pat As PatStruktur
    Public cr As CardRecord
    Public VK_Status As VKStatusStruktur
    Public VK As VKStruktur
    Public WFlg As WFlgStruktur

    Public BeepFlg As Boolean = True
    ''' <summary>
    ''' While True, moving the selection in the search list updates Pat and the details.
    ''' </summary>
    Public F3Flg As Boolean = True

    Public obj_MainMDI As Form
    Public obj_frm_MsgKarteEinstecken As Form
    Public PreViewFrm As Form
    Public obj_frmVKsuchen As frm_VkSuchen

    Public TxtBoxCol_KVK As New LinkedList(Of Control)
    Public TxtBoxCol_eGK As New LinkedList(Of Control)
    ''' <summary>
    ''' The windows that Enter in the search box opens, by control name.
    ''' </summary>
    Public KeyCol As New LinkedList(Of Control)

    ''' <summary>
    ''' The main window's progress bar, shown while cards are read.
    ''' </summary>
    Public StatusBar As New ProgressBar With {.Minimum = 1, .Step = 1, .Visible = False, .Dock = DockStyle.Bottom}

    ''' <summary>
    ''' The search list's adapter and table (frm_VkSuchen.GetData).
    ''' </summary>
    Public DataAdapter As System.Data.OleDb.OleDbDataAdapter
    Public Table1 As DataTable

    ''' <summary>
    ''' The KVK fields read, one line "Tag=Value" each, every line begun with vbLf.
    ''' </summary>
    Public DataStr As String = ""
    ''' <summary>
    ''' The bytes that the card readers hand to SaveFile.
    ''' </summary>
    Public TheByte() As Byte

    ''' <summary>
    ''' Unscaled place and size of each prescription control, index 1 to 50 (frm_Rezept.CtlCreate).
    ''' </summary>
    Public Rezept_Left(50) As Integer
    Public Rezept_Top(50) As Integer
    Public Rezept_Width(50) As Integer
    Public Rezept_Height(50) As Integer

    Public Function TxtFieldTrim(ByVal Txt As String) As String
        Return Trim(Txt)
    End Function

End Module
