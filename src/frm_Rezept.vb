''' <summary>
''' Shows a prescription form as a stretched background picture with labels, text boxes, a date
''' picker and fourteen clickable check pictures on it, and saves the entries to tbl_Rezept when the
''' form closes. The constructor fills the practice and doctor numbers from the tbl_ArztSt row of
''' the current computer and user. CtlIni builds the layout once, on the first GotFocus, at base
''' coordinates that CtlCreate records per control. Edited boxes are queued through SetRcc and check
''' clicks set rcc; FormClosing writes only when either holds, packing the checked pictures into one
''' bit mask. ResizeEnd keeps the form at 4:3 and moves each control to its recorded position times
''' Width / 580.
''' </summary>
Public Class frm_Rezept
    Inherits frm_Orgin
    ''' <summary>
    ''' Used by every label and text box built in CtlIni; nothing here rescales it with Zoom.
    ''' </summary>
    Private Txt_Font As New System.Drawing.Font("Times New Roman", 10, FontStyle.Regular)
    ''' <summary>
    ''' Cleared by the first CtlIni, so the controls are built only once however often the form gets
    ''' focus.
    ''' </summary>
    Private FlgIni As Boolean = True
    ''' <summary>
    ''' L, T, W and H, with T1, H1 and W1, are a layout cursor shared by CtlIni and the Set helpers;
    ''' SetLb, SetTxt and SetMaskedTxt add H + 1 to T when their ZS is 0.
    ''' </summary>
    Private L As Integer
    Private T As Integer
    Private T1 As Integer
    Private H As Integer
    Private H1 As Integer
    Private W As Integer
    Private W1 As Integer
    ''' <summary>
    ''' Left margin of the text column, set to 35 in CtlIni.
    ''' </summary>
    Private Off As Integer
    ''' <summary>
    ''' Stays 1 while CtlIni places the controls, so the recorded positions are unscaled; it is then
    ''' set to Width / Std_Width.
    ''' </summary>
    Private Zoom As Decimal = 1
    ''' <summary>
    ''' False between ResizeBegin and the end of ResizeEnd, so DTP_LostFocus does not swap the
    ''' picker back while controls are hidden and moved.
    ''' </summary>
    Private DTPFlg As Boolean = True
    Dim Kalender_Handler As EventHandler
    ''' <summary>
    ''' Holds the labels made by SetLb.
    ''' </summary>
    Private CtlColStamm As New LinkedList(Of Control)
    ''' <summary>
    ''' Size after the last ResizeEnd; both start at 0, so on the first call the differences are the
    ''' full width and height, and the width, the larger side at 4:3, leads.
    ''' </summary>
    Dim OldWidth As Integer
    Dim OldHeight As Integer
    ''' <summary>
    ''' Bit mask of checked pictures, rebuilt in FormClosing.
    ''' </summary>
    Dim BtnWert As Integer = 0
    ''' <summary>
    ''' Set by Ankreuzen on any check click; with a non-empty TextBoxCollection_Save it decides
    ''' whether FormClosing writes.
    ''' </summary>
    Dim rcc As Boolean = False
    ''' <summary>
    ''' Name of the control that had focus when a resize began, so ResizeEnd can give focus back.
    ''' </summary>
    Dim CtlNameFocused As String = ""
    ''' <summary>
    ''' Reference width: Zoom is the form width divided by this, and all base coordinates are in
    ''' these units.
    ''' </summary>
    Dim Std_Width As Integer = 580
    Public Sub New(ByRef MdiParent As Form, ByVal DataPath As String)
        MyBase.New(MdiParent)

        rcc = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' With Std_Width = 580 the form stays between 696 x 522 and 870 x 652, both about 4:3, so
        ' Zoom ranges from 1.2 to 1.5.
        Me.MinimumSize = New System.Drawing.Size(1.2 * Std_Width, 0.9 * Std_Width)
        Me.MaximumSize = New System.Drawing.Size(1.5 * Std_Width, 1.125 * Std_Width)

        Dim cnArzt As New ADODB.Connection


        cnArzt.Open(mod_AccessMDB.Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & mod_AccessMDB.Kennwort & ";")  ' Zugriff via OLE DB-Provider von MS
        Dim rsArzt As New ADODB.Recordset
        rsArzt.ActiveConnection = cnArzt
        rsArzt.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rsArzt.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rsArzt.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rsArzt.Source = "SELECT * FROM tbl_ArztSt"
        rsArzt.Open()

        ' Each computer and user has a row of its own (SetArztStempel); the rows of the others are
        ' passed over.
        Do Until rsArzt.EOF
            If "" & rsArzt.Fields("ComputerName").Value = mod_NetWork.ComputerName And "" & rsArzt.Fields("UserName").Value = mod_NetWork.NetworkUserID Then Exit Do
            rsArzt.MoveNext()
        Loop
        ' No row for this computer and user: both numbers are left unset.
        If rsArzt.EOF Then
            rsArzt.Close()
            cnArzt.Close()
            Exit Sub
        End If

        ' Setting these texts raises TextChanged, which queues both boxes in
        ' TextBoxCollection_Save. Closing the form then writes a record whenever tbl_ArztSt has a
        ' row of this computer and user. Without one both numbers stay blank.
        Me.BetrNr.Text = CStr(rsArzt.Fields("BetrNr").Value)
        Me.ArztNr.Text = CStr(rsArzt.Fields("ArztNr").Value)
        rsArzt.Close()
        cnArzt.Close()

    End Sub

    Private Sub frm_Rezept_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' Each activation puts the cursor in the first prescription line.
        Me.Rezept1.Focus()
    End Sub

    Private Sub frm_Rezept_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' If the date picker has focus, moving focus away raises DTP_LostFocus, which copies its
        ' date into Unfalltag before the boxes are read below.
        Me.UnfallBetrieb.Focus()
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset

        ' Nothing is written when no picture was clicked and no box was edited.
        If (rcc = True) Or (TextBoxCollection_Save.Count > 0) Then

            cn = New ADODB.Connection
            cn.Open(mod_AccessMDB.Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & mod_AccessMDB.Kennwort & ";")  ' Zugriff via OLE DB-Provider von MS
            rs = New ADODB.Recordset
            rs.ActiveConnection = cn
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' An IDRezept of 0 starts a new row tagged with the patient's IDVK and the current
            ' computer and user; otherwise the existing row is opened by its key.
            If Pat.IDRezept = 0 Then
                rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.Source = "SELECT * FROM tbl_Rezept "
                rs.Open()
                rs.AddNew()
                rs.Fields("IDVK").Value = Pat.IDVK.ToString
                rs.Fields("ComputerName").Value = mod_NetWork.ComputerName
                rs.Fields("UserName").Value = mod_NetWork.NetworkUserID
            Else
                rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.Source = "SELECT * FROM tbl_Rezept WHERE tbl_Rezept.IDRezept=" & Pat.IDRezept & "; "
                rs.Open()

            End If

            ' Only queued controls are copied, each into the field of the same name as the
            ' control.
            For Each ctl As Control In Me.TextBoxCollection_Save

                If Not IsDBNull(ctl.Text) Then
                    Select Case ctl.Name
                        ' A changed number also updates this computer and user's default row in
                        ' tbl_ArztSt, which the constructor reads on the next opening; BetrNr
                        ' itself is written after the loop.
                        Case "BetrNr"
                            SetArztStempel()
                        Case "ArztNr"
                            SetArztStempel()
                            rs.Fields(ctl.Name).Value = ctl.Text
                        Case "Unfalltag"
                            ' Unfalltag holds dd.MM.yy text from the picker; it is stored as a
                            ' date only when it parses, otherwise the field keeps its value.
                            If IsDate(ctl.Text) Then
                                rs.Fields(ctl.Name).Value = CDate(ctl.Text)
                            End If
                        Case Else
                            rs.Fields(ctl.Name).Value = ctl.Text
                    End Select
                End If

            Next ctl

            ' Both numbers are written whether edited or not, so each saved row carries them.
            rs.Fields("ArztNr").Value = Me.ArztNr.Text
            rs.Fields("BetrNr").Value = Me.BetrNr.Text
            BtnWert = 0
            ' Each picture named with suffix other than 00 adds bit N - 1 for its number N; with
            ' rz1_01 and rz3_01 checked and the rest at 00, BtnWert is 1 + 4 = 5.
            For Each ctl As Control In Me.BtnCollection_load
                Dim Nr As Integer
                Select Case ctl.Name.Split("_").GetValue(1).ToString
                    Case "00"
                    Case Else
                        ' For rz12_01 the first part is rz12, the digits after the two letters
                        ' give 12, so 2 ^ 11 = 2048 is added.
                        Nr = CInt(ctl.Name.Split("_").GetValue(0).ToString.Substring(2, ctl.Name.Split("_").GetValue(0).ToString.Length - 2)) - 1
                        BtnWert = BtnWert + (2 ^ Nr)
                End Select

            Next ctl
            ' After a click on a box the value is written even when no box is left checked.
            If BtnWert > 0 Or rcc Then
                rs.Fields("BtnWert").Value = BtnWert
            End If

            ' Stored as text in day.month.year order with a trailing space.
            rs.Fields("TS").Value = Format(Now, "dd.MM.yyyy HH:mm:ss ")

            rs.Update()
            rs.Close()
            rs = Nothing
            cn.Close()
        End If
        rs = Nothing
        cn = Nothing

        rcc = False

    End Sub

    ''' <summary>
    ''' Inserts or updates the tbl_ArztSt row keyed by computer name and network user with the
    ''' current ArztNr and BetrNr texts; quotes in the key values are doubled for the SQL literal.
    ''' </summary>
    Public Sub SetArztStempel()
        Dim cn As New ADODB.Connection
        cn.Open(mod_AccessMDB.Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & mod_AccessMDB.Kennwort & ";")  ' Zugriff via OLE DB-Provider von MS
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = cn
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        With rs
            .Source = "SELECT * FROM tbl_ArztSt WHERE tbl_ArztSt.ComputerName='" & Replace(mod_NetWork.ComputerName, "'", "''") & "' AND tbl_ArztSt.UserName='" & Replace(mod_NetWork.NetworkUserID, "'", "''") & "' ;"
            .Open()
            ' No row yet: one is added with both key columns, so the constructor finds it next
            ' time.
            If rs.RecordCount = 0 Then
                .AddNew()
                .Fields("ComputerName").Value = mod_NetWork.ComputerName
                .Fields("UserName").Value = mod_NetWork.NetworkUserID
            End If
            .Fields("ArztNr").Value = Me.ArztNr.Text
            .Fields("BetrNr").Value = Me.BetrNr.Text
            .Update()
        End With
        rs.Close()
        cn.Close()
        rs = Nothing
        cn = Nothing
    End Sub

    Private Sub frm_Rezept_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' The controls are built on first focus rather than in the constructor; FlgIni keeps this
        ' to one run.
        If FlgIni Then CtlIni()
    End Sub
    ''' <summary>
    ''' Places every control on the background picture through the Set helpers, which record each
    ''' base position via CtlCreate, then scales them once to the current width and attaches the
    ''' resize handler.
    ''' </summary>
    Private Sub CtlIni()

        FlgIni = False

        ' The picture fills the form and stretches its image, so the drawn form scales with the
        ' window while the controls are moved by Zoom.
        With Me.PictureBox
            .Dock = DockStyle.Fill
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Image = System.Drawing.Bitmap.FromFile(m_Data.ImgPath & "/Rezept.png")
            .Name = "IMG"
        End With
        Me.Controls.Add(PictureBox)
        Off = 35

        H = 16 ' linie(Höhe)

        L = Off
        T = 25
        W = 295
        ' übergebene verschiebung
        '--------------------------------------------------------------------------------------
        SetLb("Kos_Name", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W, H), 0)


        ' Kos_Name sat at T 25 and its ZS 0 moved T to 42; the extra 16 puts the name rows at 58,
        ' 75 and 92, each ZS 0 call dropping the next by 17.
        T = T + 16
        W1 = W * 0.8
        ' übergebene verschiebung
        '--------------------------------------------------------------------------------
        SetLb("Per_Nachname", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W1, H), 0)

        SetLb("Per_Vorname", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W1, H), 0)

        ' ZS 1 leaves T at 92, so the birth date label goes on the street's row.
        SetLb("Str_Strasse", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W1, H), 1)

        '-----------------------------------------------------------------------
        L = Off + (W1 + 10)
        W1 = W * 0.26

        SetLb("Per_Geburtsdatum", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W1, H), 0)
        ' verschiebung
        '--------------------------------------------------------------------------
        L = Off
        W1 = W * 0.2
        SetLb("Str_Postleitzahl", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W1, H), 1)

        L = Off + W1
        W1 = W * 0.8
        ' verschiebung
        '--------------------------------------------------------------------------
        SetLb("Str_Ort", New System.Drawing.Point(L, T) _
                                  , New System.Drawing.Size(W1, H), 0)

        '' verschiebung
        '--------------------------------------------------------------------------
        L = Off
        ' T1 places this row while T still advances through the ZS 0 labels, from 126 to 160, so
        ' the number boxes below sit at T + 17 = 177.
        T1 = T + 20
        W1 = W * 0.3
        SetLb("Kos_Kostentraegerkennung", New System.Drawing.Point(L, T1) _
                                  , New System.Drawing.Size(W1, H), 1)

        L = Off + 20 + W1
        SetLb("Ver_Versicherten_ID", New System.Drawing.Point(L, T1) _
                                  , New System.Drawing.Size(W1, H), 0)

        L = Off + 60 + 2 * W1
        SetLb("Zus_Versichertenstatus_RSA", New System.Drawing.Point(L, T1) _
                                  , New System.Drawing.Size(W1, H), 0)

        L = Off
        T1 = T + 17
        SetTxt(BetrNr, "BetrNr" _
                                   , New System.Drawing.Point(L, T1) _
                                   , New System.Drawing.Size(W1 + 15, H), 0, 15)

        L = Off + 30 + W1

        SetTxt(ArztNr, "ArztNr" _
                                   , New System.Drawing.Point(L, T1) _
                                   , New System.Drawing.Size(W1 + 15, H), 0, 15)

        L = Off + 60 + 2 * W1

        SetTxt(TS, "TS" _
                                   , New System.Drawing.Point(L, T1) _
                                   , New System.Drawing.Size(W1, H), 0, 45)

        L = Off
        ' T is 211 after the three number boxes; each Rezept box is H1 = 32 tall but starts only
        ' 33 below the one before, H + 1 from SetTxt plus H here.
        T = T + 5
        W1 = W * 1.25
        H1 = H * 2


        SetTxt(Rezept1, "Rezept1" _
                                   , New System.Drawing.Point(L, T) _
                                   , New System.Drawing.Size(W1, H1), 0, 54)

        T = T + H
        SetTxt(Rezept2, "Rezept2" _
                                    , New System.Drawing.Point(L, T) _
                                    , New System.Drawing.Size(W1, H1), 0, 54)

        T = T + H
        SetTxt(Rezept3, "Rezept3" _
                                    , New System.Drawing.Point(L, T) _
                                    , New System.Drawing.Size(W1, H1), 0, 54)

        ' The stamp picture is placed by fixed numbers, 130 wide and three quarters as tall at
        ' Zoom 1; CtlIni and ResizeEnd recompute its size by name.
        With ArztStempel
            .Name = "ArztStempel"

            .Top = 215
            .Left = L + 380
            .Width = 130 * Zoom
            .Height = .Width * 3 / 4
            .SizeMode = PictureBoxSizeMode.StretchImage
            .BackColor = Color.Transparent
            ' If Stempel.png cannot be loaded, img.png is shown instead.
            Try
                .Image = System.Drawing.Bitmap.FromFile(m_Data.ImgPath & "/Stempel.png")

            Catch ex As Exception
                .Image = System.Drawing.Bitmap.FromFile(m_Data.ImgPath & "/img.png")
            End Try
            .Visible = True
        End With
        CtlCreate(ArztStempel)

        T = T + H + 10
        T = T + H

        ToolTip = New ToolTip
        ToolTip.SetToolTip(ArztStempel, "hier können Sie ein Bild mit Ihrem Stempel einfügen")
        '' verschiebung
        '--------------------------------------------------------------------------
        L = Off - 20
        ' The accident row sits 35 below the cursor; the picker is laid one pixel up and left over
        ' Unfalltag and 20 wider.
        T1 = T + 35
        W1 = W * 0.2

        ' Single line, at most 10 characters, enough for a dd.MM.yy date.
        SetTxt(Unfalltag, "Unfalltag" _
                                    , New System.Drawing.Point(L, T1) _
                                    , New System.Drawing.Size(W1, H), 0, 10, False)
        ' verschiebung
        '--------------------------------------------------------------------------
        SetDTP(DTP, "DTP" _
                                    , New System.Drawing.Point(L - 1, T1 - 1) _
                                    , New System.Drawing.Size(W1 + 20, H))


        ' verschiebung
        '--------------------------------------------------------------------------
        L = Off + W1 - 5

        '' verschiebung
        '--------------------------------------------------------------------------
        W1 = W * 0.6

        SetTxt(UnfallBetrieb, "UnfallBetrieb" _
                                    , New System.Drawing.Point(L, T1) _
                                    , New System.Drawing.Size(W1, H), 0, 45)

        ' The check pictures take size and place from H, W, L and T at Zoom 1: nine go down the
        ' left edge with the row gaps below, then five across the top from X 354.
        H = 22 * Zoom
        L = 4 * Zoom
        T = 21 * Zoom
        W = 21 * Zoom

        SetAnkreuzImg(PicBox1, 1)

        T = T + 27 * Zoom
        SetAnkreuzImg(PicBox2, 2)

        T = T + 26 * Zoom
        SetAnkreuzImg(PicBox3, 3)

        T = T + 35 * Zoom
        SetAnkreuzImg(PicBox4, 4)

        T = T + 35 * Zoom
        SetAnkreuzImg(PicBox5, 5)

        T = T + 34 * Zoom
        SetAnkreuzImg(PicBox6, 6)

        T = T + 53 * Zoom
        SetAnkreuzImg(PicBox7, 7)

        T = T + 35 * Zoom
        SetAnkreuzImg(PicBox8, 8)

        T = T + 36 * Zoom
        SetAnkreuzImg(PicBox9, 9)

        H = 25 * Zoom
        L = 354 * Zoom
        T = 23 * Zoom
        W = 21 * Zoom

        SetAnkreuzImg(PicBox10, 10)

        L = L + 20 * Zoom
        SetAnkreuzImg(PicBox11, 11)

        L = L + 20 * Zoom
        SetAnkreuzImg(PicBox12, 12)

        L = L + 20 * Zoom
        SetAnkreuzImg(PicBox13, 13)

        L = L + 27 * Zoom
        SetAnkreuzImg(PicBox14, 14)


        '' Skallierung bestimmen
        Zoom = Me.Width / Std_Width

        ' At Zoom 1 or less the controls keep their base positions; the jump still attaches the
        ' resize handler.
        If Zoom <= 1 Then
            GoTo Ende
        End If
        Dim I As Integer = 0
        For Each ctl As Control In Me.PictureBox.Controls

            I = I + 1
            ctl.Location = New Point(Rezept_Left(I) * Zoom, Rezept_Top(I) * Zoom)
            ' Check pictures get a fresh size from their base 21 x 22; other controls keep their
            ' size and only move.
            If ctl.Name.Substring(0, 2) = "rz" Then
                ctl.Size = New System.Drawing.Size(21 * Zoom, 22 * Zoom)
            End If
            Select Case ctl.Name
                Case "ArztStempel"
                    Dim x As Integer = 130
                    ctl.Size = New System.Drawing.Size(x * Zoom, x / 4 * 3 * Zoom)
                    ctl.Visible = True

                ' The picker stays hidden until Unfalltag gets focus.
                Case "DTP"
                    ctl.Visible = False
                Case Else
                    ctl.Visible = True

            End Select
        Next ctl

Ende:
        ' Mono raises no ResizeEnd for an MDI child the user resizes, only Resize when the drag ends.
        AddHandler Me.Resize, AddressOf frm_Rezept_ResizeEnd

    End Sub

    ''' <summary>
    ''' Creates an unchecked check picture: its state lives in the name suffix, 00 or 01, which also
    ''' selects the image file rz&lt;index&gt;_&lt;suffix&gt;.png.
    ''' </summary>
    Private Sub SetAnkreuzImg(ByVal obj As PictureBox, ByVal index As Integer)
        With obj
            .Name = "rz" & index & "_" & "00"
            .Image = Image.FromFile(m_Data.ImgPath & "/" & .Name & ".png")
            .Height = H
            .Width = W
            .Left = L
            .Top = T
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Visible = True
        End With
        CtlCreate(obj)
        Me.BtnCollection_load.AddLast(obj)
    End Sub

    ''' <summary>
    ''' The picker starts hidden and outside the tab order; Unfalltag_GotFocus shows it in place of
    ''' the Unfalltag box.
    ''' </summary>
    Private Sub SetDTP(ByVal obj As DateTimePicker, ByVal txt As String _
                       , ByVal P As System.Drawing.Point _
                       , ByVal S As System.Drawing.Size _
                       , Optional ByVal ZS As Integer = 0)

        Select Case ZS
            Case 0
        End Select

        With obj
            .TabStop = False
            .Visible = False
            .Name = txt
            .Size = S
            .Location = P
        End With
        CtlCreate(obj)
    End Sub

    ''' <summary>
    ''' Like SetTxt but for a box with mask 00/00/00, two digits in each of three parts.
    ''' </summary>
    Private Sub SetMaskedTxt(ByVal obj As MaskedTextBox, ByVal txt As String _
                              , ByVal P As System.Drawing.Point _
                              , ByVal S As System.Drawing.Size _
                              , Optional ByVal ZS As Integer = 0 _
                              , Optional ByVal StrLen As Integer = 45)
        Select Case ZS
            Case 0
                T = T + H + 1
        End Select
        With obj
            .Mask = "00/00/00"
            .Name = txt
            .Size = S
            .Location = P
            .Font = Txt_Font
            .BorderStyle = BorderStyle.None
            .ForeColor = Color.Black
            .BackColor = Color.WhiteSmoke
        End With
        CtlCreate(obj)
        Me.TextBoxCollection_Load.AddLast(obj)
    End Sub
    ''' <summary>
    ''' P is computed by the caller before the call, so ZS 0 moves only the next control down, by H
    ''' + 1; the box also joins TextBoxCollection_Load.
    ''' </summary>
    Private Sub SetTxt(ByVal obj As TextBox, ByVal txt As String _
                               , ByVal P As System.Drawing.Point _
                               , ByVal S As System.Drawing.Size _
                               , Optional ByVal ZS As Integer = 0 _
                               , Optional ByVal StrLen As Integer = 45 _
                               , Optional ByVal MLine As Boolean = True)
        Select Case ZS
            Case 0
                T = T + H + 1
        End Select
        With obj
            .MaxLength = StrLen
            .Multiline = MLine
            .Name = txt
            .Size = S
            .Location = P
            .Font = Txt_Font
            .BorderStyle = BorderStyle.None
            .ForeColor = Color.Black
            .BackColor = Color.WhiteSmoke
        End With
        CtlCreate(obj)
        Me.TextBoxCollection_Load.AddLast(obj)
    End Sub
    ''' <summary>
    ''' Builds a label for the given name and adds it to CtlColStamm and StammdatenCollection_load;
    ''' ZS works as in SetTxt.
    ''' </summary>
    Private Sub SetLb(ByVal txt As String _
                              , ByVal P As System.Drawing.Point _
                              , ByVal S As System.Drawing.Size _
                              , Optional ByVal ZS As Integer = 0)


        Select Case ZS
            Case 0
                T = T + H + 1
        End Select
        Dim lb As New Label
        With lb
            .Name = txt
            .Size = S
            .Location = P
            .Font = Txt_Font
            .TabStop = False
            .BorderStyle = BorderStyle.None
            .ForeColor = Color.Black
            .BackColor = Color.White
        End With
        CtlCreate(lb)
        CtlColStamm.AddLast(lb)
        StammdatenCollection_load.AddLast(lb)

    End Sub

    ''' <summary>
    ''' Adds the control to the background picture and stores its base geometry under the 1-based
    ''' count after adding, which is the index the scaling loops rebuild by counting.
    ''' </summary>
    Public Sub CtlCreate(ByVal ctl As Control)
        PictureBox.Controls.Add(ctl)
        Dim Pos As Integer = PictureBox.Controls.Count()
        Rezept_Left(Pos) = ctl.Location.X
        Rezept_Top(Pos) = ctl.Location.Y
        Rezept_Height(Pos) = ctl.Size.Height
        Rezept_Width(Pos) = ctl.Size.Width
    End Sub

    ''' <summary>
    ''' Toggles a check picture between suffix 00 and 01, loading the matching image and marking the
    ''' form as changed.
    ''' </summary>
    Private Sub Ankreuzen(ByVal PB As Object)
        If BeepFlg Then Beep()
        '' Marker das etw verändert wurde
        rcc = True

        Dim Bild As Image = PB.Image
        With PB
            ' The second part of the name is the state: 00 becomes 01 and any other value becomes
            ' 00.
            If .Name.Split("_").GetValue(1).ToString = "00" Then
                .Image = System.Drawing.Bitmap.FromFile(m_Data.ImgPath & "/" & .Name.Split("_").GetValue(0).ToString & "_" & "01.png")
                .Name = .Name.Split("_").GetValue(0).ToString & "_" & "01"
            Else
                .Image = System.Drawing.Bitmap.FromFile(m_Data.ImgPath & "/" & .Name.Split("_").GetValue(0).ToString & "_" & "00.png")
                .Name = .Name.Split("_").GetValue(0).ToString & "_" & "00"

            End If
        End With
        ' The picture replaced is released.
        Bild.Dispose()

    End Sub

    Private Sub ArztStempel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ArztStempel.Click
    End Sub

    Private Sub PicBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox1.Click
        Ankreuzen(PicBox1)
    End Sub

    Private Sub PicBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox2.Click
        Ankreuzen(PicBox2)
    End Sub

    Private Sub PicBox3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox3.Click
        Ankreuzen(PicBox3)
    End Sub

    Private Sub PicBox4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox4.Click
        Ankreuzen(PicBox4)
    End Sub

    Private Sub PicBox5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox5.Click
        Ankreuzen(PicBox5)
    End Sub

    Private Sub PicBox6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox6.Click
        Ankreuzen(PicBox6)
    End Sub

    Private Sub PicBox7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox7.Click
        Ankreuzen(PicBox7)
    End Sub

    Private Sub PicBox8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox8.Click
        Ankreuzen(PicBox8)
    End Sub

    Private Sub PicBox9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox9.Click
        Ankreuzen(PicBox9)
    End Sub

    Private Sub PicBox10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox10.Click
        Ankreuzen(PicBox10)
    End Sub

    Private Sub PicBox11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox11.Click
        Ankreuzen(PicBox11)
    End Sub

    Private Sub PicBox12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox12.Click
        Ankreuzen(PicBox12)
    End Sub

    Private Sub PicBox13_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox13.Click
        Ankreuzen(PicBox13)
    End Sub

    Private Sub PicBox14_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicBox14.Click
        Ankreuzen(PicBox14)
    End Sub

    ''' <summary>
    ''' Remembers the focused control and hides all controls until ResizeEnd shows them again.
    ''' </summary>
    Private Sub frm_Rezept_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin
        DTPFlg = False
        For Each ctl As Control In Me.PictureBox.Controls
            If ctl.Focused Then
                CtlNameFocused = ctl.Name
                Exit For
            End If
        Next

        For Each ctl As Control In Me.PictureBox.Controls
            ctl.Visible = False
        Next ctl
    End Sub
    Private Sub frm_Rezept_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        ' From 696 x 522, a drag to 760 x 530 differs by 64 and 8, so the width leads and the form
        ' becomes 760 x 570; a drag to 700 x 600 differs by 4 and 78, so the height leads and it
        ' becomes 800 x 600, all within MinimumSize and MaximumSize.
        If Math.Abs(Me.OldWidth - Me.Width) - Math.Abs(Me.OldHeight - Me.Height) > 0 Then
            Dim dx As Integer = Me.Width
            Me.Size = New Size(dx, 0.75 * dx)
        Else
            Dim dy As Integer = Me.Height
            Me.Size = New Size(dy * 4 / 3, dy)
        End If

        ' At 760 wide Zoom is 760 / 580, about 1.31, so a control recorded at X 35 moves to 46.
        Zoom = Me.Width / Std_Width

        Dim CtlCount As Integer = 0
        For Each ctl As Control In Me.PictureBox.Controls

            CtlCount = CtlCount + 1
            ctl.Location = New Point(Rezept_Left(CtlCount) * Zoom, Rezept_Top(CtlCount) * Zoom)
            If ctl.Name.Substring(0, 2) = "rz" Then
                ctl.Size = New System.Drawing.Size(21 * Zoom, 22 * Zoom)
            End If

            Select Case ctl.Name
                Case "ArztStempel"
                    Dim x As Integer = 130
                    ctl.Size = New System.Drawing.Size(x * Zoom, x / 4 * 3 * Zoom)
                    ctl.Visible = True
                ' The picker keeps whatever visibility it had.
                Case "DTP"
                Case Else
                    ctl.Visible = True
            End Select
        Next ctl

        OldWidth = Me.Width
        OldHeight = Me.Height

        ' Focus goes back by name to the control that had it at ResizeBegin.
        For Each ctl As Control In Me.PictureBox.Controls
            If ctl.Name = CtlNameFocused Then
                ctl.Focus()
                Exit For
            End If
        Next

        ' From here DTP_LostFocus may again copy the date and swap the picker out.
        DTPFlg = True
    End Sub

    Private Sub ArztNr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ArztNr.TextChanged
        ' Each edited box is queued for saving through SetRcc.
        Me.SetRcc(ArztNr)
    End Sub

    Private Sub BetrNr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BetrNr.TextChanged
        Me.SetRcc(BetrNr)
    End Sub

    Private Sub Rezept1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Rezept1.TextChanged
        Me.SetRcc(Rezept1)
    End Sub

    Private Sub Rezept2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Rezept2.TextChanged
        Me.SetRcc(Rezept2)
    End Sub

    Private Sub Rezept3_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Rezept3.TextChanged
        Me.SetRcc(Rezept3)
    End Sub

    Private Sub UnfallBetrieb_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UnfallBetrieb.TextChanged
        Me.SetRcc(UnfallBetrieb)
    End Sub

    ''' <summary>
    ''' Swaps the text box for the date picker at the same place and hands it focus.
    ''' </summary>
    Private Sub Unfalltag_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Unfalltag.GotFocus

        DTP.Visible = True
        DTP.Format = DateTimePickerFormat.Short
        DTP.Focus()
        Unfalltag.Visible = False

    End Sub
    ''' <summary>
    ''' Queues a control for FormClosing unless one with the same name is already queued, so each
    ''' field is written at most once.
    ''' </summary>
    Private Sub SetRcc(ByVal obj As Control)


        For Each ctl As Control In Me.TextBoxCollection_Save
            If obj.Name = ctl.Name Then Exit Sub
        Next ctl
        TextBoxCollection_Save.AddLast(obj)

    End Sub

    ''' <summary>
    ''' Commits the picked date as dd.MM.yy text and shows the text box again, except while a resize
    ''' is under way.
    ''' </summary>
    Private Sub DTP_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DTP.LostFocus
        If Me.DTPFlg Then
            Unfalltag.Text = Format(DTP.Value, "dd.MM.yy")

            DTP.Visible = False
            Unfalltag.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' A changed date queues Unfalltag, not the picker, so its text is saved under the Unfalltag
    ''' field.
    ''' </summary>
    Private Sub DTP_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DTP.TextChanged, DTP.ValueChanged
        SetRcc(Unfalltag)
    End Sub

End Class
