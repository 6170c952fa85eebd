' Stores and restores the position and size of the application's forms for each computer and
' network user, and opens the MDI child forms of frm_MainMDI. Placements are kept in
' tbl_FrmSetting as a "left;top;width;height" text in twips. SaveFormSettings measures the window
' through GetFormDimensions and writes the text with SaveSetting. RetrieveFormSettings reads it
' back through RetrieveSetting, which falls back to built-in defaults, and converts it to pixels
' for SetBounds. OpenForm creates each child form and, depending on the form, replaces, keeps or
' refreshes an instance that is already open.
Imports ADODB

Module mod_Form

    ''' <summary>
    ''' Win32 imports take handles as 32-bit Integer, so window handles are narrowed with ToInt32
    ''' before every call.
    ''' </summary>
    Private Declare Function apiGetWindowRect Lib "user32" _
    Alias "GetWindowRect" _
    (ByVal hWnd As Integer, _
    ByRef lpRect As RECT_Type) As Integer

    Private Declare Function apiGetParent Lib "user32" _
    Alias "GetParent" _
    (ByVal hWnd As Integer) As Integer

    Private Declare Function apiGetDC Lib "user32" _
    Alias "GetDC" _
    (ByVal hWnd As Integer) As Integer

    Private Declare Function apiGetDeviceCaps Lib "gdi32" _
    Alias "GetDeviceCaps" _
    (ByVal hdc As Integer, _
    ByVal nIndex As Integer) As Integer

    Private Declare Function apiReleaseDC Lib "user32" _
    Alias "ReleaseDC" _
    (ByVal hWnd As Integer, _
    ByVal hdc As Integer) As Integer

    Private Declare Function apiGetClassName Lib "user32" Alias _
    "GetClassNameA" (ByVal hWnd As Integer, _
    ByVal lpClassName As String, _
    ByVal nMaxCount As Integer) As Integer

    ''' <summary>
    ''' The conversions below scale by this against two device-capability values read from the
    ''' screen.
    ''' </summary>
    Public Const TWIPSPERINCH As Short = 1440

    ''' <summary>
    ''' Module-level coordinates used by ScreenBorderMax. They keep their values between calls, and
    ''' flg is only ever set to True in this module.
    ''' </summary>
    Dim w As Integer
    Dim l As Integer
    Dim t As Integer
    Dim H As Integer
    Dim x, y As Integer
    Dim flg As Boolean = False


    ''' <summary>
    ''' The field order must match the Win32 RECT that GetWindowRect fills: left, top, right,
    ''' bottom, each an Integer.
    ''' </summary>
    Private Structure RECT_Type
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim bottom As Integer
    End Structure

    ''' <summary>
    ''' Converts in place. It reads two capabilities of the screen device context (window 0), uses
    ''' them as horizontal and vertical divisors, and multiplies by 1440. With a factor of 96, 120
    ''' pixels becomes 120 / 96 * 1440 = 1800 twips. The division is late-bound on Object values,
    ''' and the result is rounded when it is assigned back to Integer.
    ''' </summary>
    Public Sub ConvertPIXELSToTWIPS(ByRef X As Integer, ByRef Y As Integer)
        Dim hdc As Integer
        Dim sFactorX, sFactorY As Object

        hdc = apiGetDC(0)
        sFactorX = apiGetDeviceCaps(hdc, 88)
        sFactorY = apiGetDeviceCaps(hdc, 90)
        ' Each GetDC in this module is paired with one ReleaseDC as soon as both values have been
        ' read.
        apiReleaseDC(0, hdc)

        X = (X / sFactorX) * TWIPSPERINCH
        Y = (Y / sFactorY) * TWIPSPERINCH
    End Sub

    ''' <summary>
    ''' Inverse of ConvertPIXELSToTWIPS with the same factors. With a factor of 96, 1800 twips gives
    ''' 1800 / 1440 * 96 = 120 pixels. Each direction rounds to Integer, so a round trip can drift
    ''' by one unit.
    ''' </summary>
    Public Sub ConvertTWIPSToPIXELS(ByRef X As Integer, ByRef Y As Integer)
        Dim hdc As Integer
        Dim sFactorX, sFactorY As Object

        hdc = apiGetDC(0)
        sFactorX = apiGetDeviceCaps(hdc, 88)
        sFactorY = apiGetDeviceCaps(hdc, 90)
        apiReleaseDC(0, hdc)

        X = (X / TWIPSPERINCH) * sFactorX
        Y = (Y / TWIPSPERINCH) * sFactorY
    End Sub

    ''' <summary>
    ''' Returns the stored placement text for a form name, matched also on this computer's name and
    ''' the network user. When no row matches, a fixed per-form default is returned. A default width
    ''' and height of 0 leaves the size to MinimumSize in RetrieveFormSettings. A connection is
    ''' opened and closed on each call.
    ''' </summary>
    Private Function RetrieveSetting(ByRef fName As String) As String

        Dim cn As Connection = New Connection
        Dim rs As Recordset

        Dim strPath As String

        ' This connection string must stay identical to the one built in SaveSetting.
        strPath = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"

        cn.Open(strPath) 'Connect to the database

        rs = New Recordset
        With rs
            .ActiveConnection = cn
            .CursorLocation = CursorLocationEnum.adUseClient
            .CursorType = CursorTypeEnum.adOpenKeyset
            .LockType = LockTypeEnum.adLockOptimistic
            ' SqlText doubles any quotes in the three values before they are placed in the SQL
            ' text.
            .Source = "SELECT tbl_FrmSetting.Setting FROM tbl_FrmSetting " & _
                      "WHERE tbl_FrmSetting.ComputerName='" & SqlText(ComputerName()) & _
                      "' AND tbl_FrmSetting.UserName='" & SqlText(NetworkUserID()) & _
                      "' AND tbl_FrmSetting.FrmName='" & SqlText(fName) & "';"


            .Open()
        End With

        'Return a value if found otherwise return a default
        If rs.RecordCount <> 0 Then
            RetrieveSetting = rs.Fields("Setting").Value
        Else
            Select Case fName
                Case "frm_MainMDI"
                    RetrieveSetting = "1000;1000;14000;12000"
                Case "WinAppEGK.frm_VkSuchen_0"
                    RetrieveSetting = "10;10;12500;4600"
                Case "WinAppEGK.frm_VK_0"
                    RetrieveSetting = "10;4600;11900;4500"
                    RetrieveSetting = "10;4600;0;0"
                Case "WinAppEGK.frm_InfoLic_0"
                    RetrieveSetting = "1500;500;0;0"
                Case "WinAppEGK.frm_InfoKontakt_0"
                    RetrieveSetting = "2500;1500;0;0"
                Case "WinAppEGK.frm_Hilfe_0"
                    RetrieveSetting = "2000;1000;0;0"
                Case "WinAppEGK.frm_Rezept_0"
                    RetrieveSetting = "2000;1000;0;0"
                Case "WinAppEGK.frm_EGK_0"
                    RetrieveSetting = "15;15;10440;6960"
                Case Else
                    RetrieveSetting = "10;10;11900;4500"

            End Select
        End If

        rs.Close()
        cn.Close()
        rs = Nothing
        cn = Nothing

    End Function

    ''' <summary>
    ''' Applies a form's saved placement. It splits the text into four twip values, converts them to
    ''' pixels, clamps the position to non-negative and raises the size to at least MinimumSize. The
    ''' outer Select has only Case Else, so every form takes this same path. Returns True whenever
    ''' it completes.
    ''' </summary>
    Function RetrieveFormSettings(ByRef f As System.Windows.Forms.Form) As Boolean

        Dim FormFields(3) As Integer
        Dim Position As Short
        Dim CurrentField As Short
        Dim Counter As Short
        Dim FrmSetting As String

        ' hole die Einstellungen
        Select Case f.Name
            Case Else
                FrmSetting = RetrieveSetting(f.Name)
                Select Case FrmSetting
                    ' An empty stored setting skips parsing, so all four fields stay 0 and the
                    ' form is placed at 0,0 at its minimum size.
                    Case ""
                    Case Else

                        ' und gebe die Werte auf die Variablen
                        Position = 1
                        CurrentField = 0
                        Do
                            Counter = InStr(Position, FrmSetting, ";")
                            If Counter > Position Then
                                FormFields(CurrentField) = Mid(FrmSetting, Position, Counter - Position)
                            Else
                                FormFields(CurrentField) = Mid(FrmSetting, Position)
                            End If
                            Position = Counter + 1
                            CurrentField = CurrentField + 1
                        Loop Until CurrentField > 3
                End Select
        End Select
        ConvertTWIPSToPIXELS(FormFields(0), FormFields(1))
        ConvertTWIPSToPIXELS(FormFields(2), FormFields(3))

        ' Only the position is clamped; the size is adjusted against MinimumSize in SetBounds
        ' below.
        If FormFields(0) < 0 Then FormFields(0) = 0
        If FormFields(1) < 0 Then FormFields(1) = 0

        ' Windows holds a form to its MinimumSize here, Mono does not for an MDI child: the
        ' defaults with size 0 rely on it.
        f.SetBounds(FormFields(0), FormFields(1), Math.Max(FormFields(2), f.MinimumSize.Width), Math.Max(FormFields(3), f.MinimumSize.Height))

        Return True

    End Function

    ''' <summary>
    ''' Saves the form's current placement in twips. The main MDI window is first pulled back onto
    ''' the primary screen. For example, with a screen 28800 twips wide, Left 20000 and Width 14000
    ''' end at 34000 &gt; 28800, so Left becomes 14800. Every other form is saved 30 twips further
    ''' left and up than measured.
    ''' </summary>
    Sub SaveFormSettings(ByRef f As System.Windows.Forms.Form)


        Dim Top, Left, Width, Height As Integer
        Dim DesktopWidth, DesktopHeight As Integer

        GetFormDimensions(f, Left, Top, Width, Height)

        Select Case f.Name

            Case "frm_MainMDI"
                If Top < 0 Then Top = 0
                If Left < 0 Then Left = 0
                DesktopWidth = Screen.PrimaryScreen.Bounds.Width
                DesktopHeight = Screen.PrimaryScreen.Bounds.Height
                ConvertPIXELSToTWIPS(DesktopWidth, DesktopHeight)

                If (Left + Width) > DesktopWidth Then Left = DesktopWidth - Width

                If (Top + Height) > DesktopHeight Then Top = DesktopHeight - Height

                SaveSetting(f.Name, Left & ";" & Top & ";" & Width & ";" & Height)

            Case Else
                SaveSetting(f.Name, (Left - 30) & ";" & (Top - 30) & ";" & Width & ";" & Height)

        End Select

    End Sub

    ''' <summary>
    ''' Returns the window's outer rectangle in twips, border included. GetWindowRect reports screen
    ''' pixels, so for any window whose class is not "OFormPopup" the parent's screen origin is
    ''' subtracted. This makes Left and Top relative to the parent's outer rectangle.
    ''' </summary>
    Private Sub GetFormDimensions(ByRef f As System.Windows.Forms.Form, ByRef FLeft As Integer, ByRef FTop As Integer, ByRef FWidth As Integer, ByRef FHeight As Integer)

        Dim pRECT As RECT_Type
        Dim MDILeft, MDITop As Integer
        Dim MDIprect As RECT_Type

        apiGetWindowRect(f.Handle.ToInt32, pRECT)

        ' RECT enthält die Daten in Pixels
        FLeft = pRECT.Left
        FTop = pRECT.Top
        FWidth = pRECT.Right - pRECT.Left
        FHeight = pRECT.bottom - pRECT.Top

        ' Umrechnen in Twips
        ConvertPIXELSToTWIPS(FLeft, FTop)
        ConvertPIXELSToTWIPS(FWidth, FHeight)

        ' nur wenn nicht POPUP

        If GetWindowClass(f.Handle.ToInt32) <> "OFormPopup" Then
            ' denn bei POPUP gibt es kein Parent

            ' hole die Parent-Koordinaten
            apiGetWindowRect(apiGetParent(f.Handle.ToInt32), MDIprect)

            ' RECT enthält die Daten in Pixels
            MDILeft = MDIprect.Left
            MDITop = MDIprect.Top

            ' Umrechnen in Twips
            ConvertPIXELSToTWIPS(MDILeft, MDITop)

            ' und abziehen
            FLeft = FLeft - MDILeft
            FTop = FTop - MDITop
        End If
    End Sub

    ''' <summary>
    ''' Fills a 255-character buffer with the class name and keeps only as many characters as the
    ''' call reports. A result of 0 gives an empty string.
    ''' </summary>
    Private Function GetWindowClass(ByRef hWnd As Integer) As String

        Dim Temp As String
        Dim StrLen As Short

        Temp = New String(Chr(32), 255)
        StrLen = apiGetClassName(hWnd, Temp, 255)
        GetWindowClass = Left(Temp, StrLen)

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value stays inside a quoted SQL string literal. Every value
    ''' this module writes into SQL text goes through here.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function


    ''' <summary>
    ''' Inserts or updates one row keyed by computer name, network user and form name. A SELECT
    ''' first checks whether the row exists. If it does, an UPDATE statement is run through the
    ''' recordset; otherwise the whole table is opened and a new row is added. The connection string
    ''' must match RetrieveSetting so that both read and write the same database.
    ''' </summary>
    Private Sub SaveSetting(ByRef fName As String, ByRef Setting As String)


        Dim rs As Recordset
        Dim cn As Connection = New Connection
        Dim Auswahl As String
        Dim strPath As String

        strPath = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"


        cn.Open(strPath)

        rs = New Recordset
        With rs
            .ActiveConnection = cn
            .CursorLocation = CursorLocationEnum.adUseClient
            .CursorType = CursorTypeEnum.adOpenKeyset
            .LockType = LockTypeEnum.adLockOptimistic

            .Source = "SELECT Setting FROM tbl_FrmSetting WHERE " & _
                      "(ComputerName='" & SqlText(ComputerName()) & _
                      "' AND UserName='" & SqlText(NetworkUserID()) & _
                      "' AND FrmName='" & SqlText(fName) & "')"

            .Open()
        End With


        If rs.RecordCount <> 0 Then

            rs.Close()

            Auswahl = "UPDATE tbl_FrmSetting SET tbl_FrmSetting.Setting = '" & SqlText(Setting) & "' " & _
                "WHERE tbl_FrmSetting.ComputerName='" & SqlText(ComputerName()) & _
                "' AND tbl_FrmSetting.UserName='" & SqlText(NetworkUserID()) & _
                "' AND tbl_FrmSetting.FrmName='" & SqlText(fName) & "';"

            rs.Source = Auswahl

            ' Opening a recordset whose source is an UPDATE statement executes it, and no rows are
            ' returned.
            rs.Open()
        Else

            rs.Close()
            rs = New Recordset
            With rs
                .ActiveConnection = cn
                .CursorLocation = CursorLocationEnum.adUseClient
                .CursorType = CursorTypeEnum.adOpenKeyset
                .LockType = LockTypeEnum.adLockOptimistic

                ' All rows are fetched so that AddNew has an updatable recordset on this table.
                .Source = "SELECT * FROM tbl_FrmSetting "

                .Open()
            End With
            With rs
                .AddNew()
                .Fields("ComputerName").Value = ComputerName()
                .Fields("UserName").Value = NetworkUserID()
                .Fields("frmName").Value = fName
                .Fields("Setting").Value = Setting
                .Update()
                .Close()
            End With
        End If

        cn.Close()
        'Connection und Recordset schließen
        rs = Nothing
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Acts only on the main MDI window. It measures the window in twips into the module-level
    ''' fields. If the top is less than 390 twips above the bottom of the primary screen, the window
    ''' is moved up so that exactly 390 remain. With a screen height of 16200 twips, a top of 16000
    ''' becomes 15810. Once flg is True it stays True, so later calls reapply the measured bounds
    ''' even when no move is needed.
    ''' </summary>
    Sub ScreenBorderMax(ByRef f As System.Windows.Forms.Form)

        Select Case f.Name

            Case "frm_MainMDI"
                GetFormDimensions(f, l, t, w, H)
                x = Screen.PrimaryScreen.Bounds.Width
                y = Screen.PrimaryScreen.Bounds.Height
                ConvertPIXELSToTWIPS(x, y)
                If (y - t) < 390 Then
                    t = y - 390
                    flg = True
                End If
                If flg Then
                    ConvertTWIPSToPIXELS(l, t)
                    ConvertTWIPSToPIXELS(w, H)
                    f.SetBounds(l, t, w, H)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Running offset for SetWindowBegin, reset at the start of each call.
    ''' </summary>
    Private SetWindowBeginCoord As Integer = 0

    ''' <summary>
    ''' Cascades the MDI children of f in MdiChildren order. Each child gets Top and Left equal to
    ''' 30, 60, 90 … pixels.
    ''' </summary>
    Sub SetWindowBegin(ByRef f As Form)
        SetWindowBeginCoord = 0
        For i As Integer = 0 To f.MdiChildren.Length - 1
            With f.MdiChildren(i)
                SetWindowBeginCoord = SetWindowBeginCoord + 30
                .Top = SetWindowBeginCoord
                .Left = .Top
                If (.Top + .Height) > (frm_MainMDI.Height / 2) Then
                End If
                If (.Left + .Width) > (frm_MainMDI.Width / 2) Then
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Opens a child of frm_MainMDI by a short name. Existing children are matched by adding
    ''' "WinAppEGK." before the name and "_0" after it. A new form is made an MDI child only if the
    ''' main window already has at least one child. Txt is passed on only to frm_MsgKarteEinstecken.
    ''' </summary>
    Sub OpenForm(ByVal Name As String, Optional ByVal Txt As String = "")

        Dim f As Form = frm_MainMDI
        obj_MainMDI = f
        Select Case Name
            Case "frm_EGK"
                ' Nothing opens while WFlg.flg_EGK is False.
                If WFlg.flg_EGK = False Then Exit Sub
                ' wenn Instanz bereits vorhanden, dann schließen und neu öffnen
                Dim i As Integer
                With f
                    ' These loops run from the last index down, so closing a child does not shift
                    ' the indexes still to be visited.
                    For i = .MdiChildren.Length - 1 To 0 Step -1
                        If .MdiChildren(i).Name = "WinAppEGK." & Name & "_0" Then
                            .MdiChildren(i).Close()
                        End If
                    Next i
                End With
                Dim frmEGK As New frm_EGK(f, m_Data.VKMDB)
                If f.MdiChildren.Length > 0 Then
                    frmEGK.MdiParent = f
                End If
                frmEGK.Show()

                ' Prefixing "" turns a Nothing value into an empty string, so the card data is
                ' filled in only when a first name is present.
                If "" & cr.Per_Vorname <> "" Then
                    For Each ctrl As Control In frmEGK.StammdatenCollection_load

                        Select Case ctrl.Name
                            Case "Per_Data_01"
                                ' Lines in this text are separated by vbLf followed by vbCr.
                                ctrl.Text = cr.Per_Titel & " " & cr.Per_Vorname & " " & cr.Per_Nachname & vbLf & vbCr & vbLf & vbCr & _
                                            cr.Str_Strasse & " " & cr.Str_Hausnummer & vbLf & vbCr & _
                                            cr.Str_Postleitzahl & " " & cr.Str_Ort & vbLf & vbCr & vbLf & vbCr & _
                                            cr.Kos_Name & vbLf & vbCr & cr.Kos_Kostentraegerkennung & "                                     " & cr.Ver_Versicherten_ID
                            Case "Per_Data_02"
                                Dim geb As String
                                ' CDate throws if the stored birth date is not a valid date; an empty
                                ' one stays empty. For example, 7 March 1980 is shown as "07.03.80".
                                If cr.Per_Geburtsdatum <> "" Then geb = Format(CDate(cr.Per_Geburtsdatum), "dd.MM.yy")
                                ctrl.Text = "geb:          " & geb & vbLf & vbCr & vbLf & vbCr & _
                                            "gültig bis: " & cr.Zus_Gueltig_bis
                        End Select

                    Next
                End If

            Case "frm_InfoKontakt"
                Dim i As Integer
                With f
                    For i = .MdiChildren.Length - 1 To 0 Step -1
                        If .MdiChildren(i).Name = "WinAppEGK." & Name & "_0" Then Exit Sub
                    Next i
                End With
                Dim frmInfo As New frm_InfoKontakt(f, m_Data.VKMDB)
                If f.MdiChildren.Length > 0 Then
                    frmInfo.MdiParent = f
                End If
                frmInfo.Show()
            Case "frm_InfoLic"
                Dim i As Integer
                With f
                    For i = .MdiChildren.Length - 1 To 0 Step -1
                        If .MdiChildren(i).Name = "WinAppEGK." & Name & "_0" Then Exit Sub
                    Next i
                End With
                Dim frmLic As New frm_InfoLic(f, m_Data.VKMDB)
                If f.MdiChildren.Length > 0 Then
                    frmLic.MdiParent = f
                End If
                frmLic.Show()
            Case "frm_Rezept"
                Dim i As Integer
                With f
                    For i = .MdiChildren.Length - 1 To 0 Step -1
                        If .MdiChildren(i).Name = "WinAppEGK." & Name & "_0" Then Exit Sub
                    Next i
                End With
                Dim frmRezept As New frm_Rezept(f, m_Data.VKMDB)
                If f.MdiChildren.Length > 0 Then
                    frmRezept.MdiParent = f
                End If
                ' With IDVK 0, the new recipe form is never shown. Instead, the open children
                ' named frm_Rezept_0, frm_VkSuchen_0 and frm_Vk_0 are closed, at most one of each.
                If Pat.IDVK = 0 Then
                    With f
                        For i = .MdiChildren.Length - 1 To 0 Step -1
                            If .MdiChildren(i).Name = "WinAppEGK.frm_Rezept_0" Then
                                .MdiChildren(i).Close()
                                Exit For
                            End If
                        Next i
                        For i = .MdiChildren.Length - 1 To 0 Step -1
                            If .MdiChildren(i).Name = "WinAppEGK.frm_VkSuchen_0" Then
                                .MdiChildren(i).Close()
                                Exit For
                            End If
                        Next i
                        For i = .MdiChildren.Length - 1 To 0 Step -1
                            If .MdiChildren(i).Name = "WinAppEGK.frm_Vk_0" Then
                                .MdiChildren(i).Close()
                                Exit For
                            End If
                        Next i
                    End With
                Else
                    frmRezept.Show()
                    ' Data is loaded into the form's controls after Show, and then
                    ' TextBoxCollection_Save is cleared.
                    LoadDataRezept(Pat.IDVK, frmRezept.StammdatenCollection_load, frmRezept.TextBoxCollection_Load, frmRezept.BtnCollection_load)
                    frmRezept.TextBoxCollection_Save.Clear()
                End If
            Case "frm_VkSuchen"
                If WFlg.flg_suchen = False Then Exit Sub
                Dim i As Integer
                With f
                    For i = .MdiChildren.Length - 1 To 0 Step -1
                        If .MdiChildren(i).Name = "WinAppEGK." & Name & "_0" Then
                            ' An open search window is refreshed through obj_frmVKsuchen instead
                            ' of opening a second one.
                            obj_frmVKsuchen.Update()
                            Exit Sub
                        End If
                    Next i
                End With
                Dim frmVkSuchen As New frm_VkSuchen(f, m_Data.VKMDB)
                If f.MdiChildren.Length > 0 Then
                    frmVkSuchen.MdiParent = f
                End If
                frmVkSuchen.Show()

                ' wenn Message-Box aufgerufen wird, diese aber durch Mausklick geschlossen wird, dann VK loschen
                If "" & Pat.VKType = "" Then
                    With f
                        For i = .MdiChildren.Length - 1 To 0 Step -1
                            If .MdiChildren(i).Name = "WinAppEGK.frm_VkSuchen_0" Then .MdiChildren(i).Close()
                        Next i
                    End With
                    Exit Sub
                End If

            Case "frm_MsgKarteEinstecken"

                Dim i As Integer
                With f
                    For i = .MdiChildren.Length - 1 To 0 Step -1
                        If .MdiChildren(i).Name = "WinAppEGK." & Name & "_0" Then
                            ' An open card message is refreshed through
                            ' obj_frm_MsgKarteEinstecken, and the new Txt is not applied to it.
                            obj_frm_MsgKarteEinstecken.Update()
                            Exit Sub
                        End If
                    Next i
                End With
                ' Txt is handed to the constructor of the card message form.
                Dim frmCARD As New frm_MsgKarteEinstecken(f, Txt)
                If f.MdiChildren.Length > 0 Then
                    frmCARD.MdiParent = f

                End If
                frmCARD.Show()

        End Select
    End Sub

End Module
