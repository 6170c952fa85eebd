' Shows the card records of table tbl_VK in a grid inside an MDI child form, narrows them with a
' LIKE filter as the user types into the search box, and can mark selected records as deleted.
' Typing digits filters on the Nr column and other characters on Nachname; KeyPress chooses the
' mode and TextChanged applies it. Each activation, click or enabled selection change copies the
' current row into the shared Pat structure through SetPatStruktur and then loads its card data
' through SetCaptionText. A double click opens a frm_VK detail form. Column widths and order are
' read from tbl_FrmSetting when the form is shown, and written back on closing if the user changed
' them.
Imports System.Data.OleDb
Imports system.IO.Directory

Public Partial Class frm_VkSuchen : Inherits WinAppEGK.frm_Orgin

    Private Old_Txt_Suchen As String
    Private TableName As String
    Private Sql As String
    ''' <summary>
    ''' Column names used to build the BindingSource filters: Where1 for numeric search input,
    ''' Where2 for text input.
    ''' </summary>
    Private Where1 As String = "Nr"
    Private Where2 As String = "Nachname"
    Private Filter As String = ""
    Private Sort As String = ""
    ''' <summary>
    ''' Set in KeyPress and read in TextChanged: True means the search text is treated as a number
    ''' and filtered on Where1.
    ''' </summary>
    Private KeyCharAnalyser As Boolean
    ''' <summary>
    ''' Search text actually used in the filter; it stays empty until at least two characters are
    ''' typed, so one character still shows every row.
    ''' </summary>
    Private Tmp_Suchen As String
    ''' <summary>
    ''' Column layout as pairs of width and display index, each followed by a semicolon, built by
    ''' SaveGridParameter and written by SaveGridColWidth.
    ''' </summary>
    Private strColWidth As String = ""
    Private IniFlg As Boolean = False
    Private Z1 As Int32 = 0
    ''' <summary>
    ''' Set by any column width change; reset at the end of Shown so that the widths applied there
    ''' do not count as a user change.
    ''' </summary>
    Private ColumnSaveFlg As Boolean = False

    Public Sub New(ByRef MdiParent As Form, ByVal DataPath As String)
        MyBase.New(MdiParent)
        Me.Text = "  Versichertenkarte suchen"

        ' Maximieren und Minimieren deaktivieren
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        TableName = "tbl_VK"
        ' Loads only rows whose IDPat and DeleteFlg both equal -1, so setting DeleteFlg to False
        ' in the delete handler drops a record from this list on the next load.
        Sql = "SELECT Ver_Versicherten_ID AS Nr, Per_Nachname AS Nachname, Per_Vorname As Vorname, " & _
                     "KartenTyp, IDPat, IDVK FROM " & TableName & " Where " & TableName & ".IDPat =-1  AND " & TableName & ".DeleteFlg =-1 ;"

        Dim Ypos As Int32 = 13
        Dim Xpos As Int32 = 13

        Txt_Suchen = New TextBox
        With Txt_Suchen
            .Font = New Font("MS Sans Serif", 10, FontStyle.Bold)
            .Width = 280
            .Top = Ypos
            .Left = Xpos
        End With
        Me.Controls.Add(Txt_Suchen)

        Dim fontT = New Font("Arial", 8, FontStyle.Bold)
        Dim Lbl_IDPat As Label
        Lbl_IDPat = New Label()
        With Lbl_IDPat
            .Left = Txt_Suchen.Left + Txt_Suchen.Width + 50
            .Top = Txt_Suchen.Top + 5
            .Width = 55
            ' The label is four fifths of the search box height; for example, 25 pixels gives 20.
            .Height = Txt_Suchen.Height / 5 * 4
            .Font = fontT
            .Text = "IDPat ="
            .Visible = False
        End With
        Me.Controls.Add(Lbl_IDPat)

        ' Txt_IDPat and its label stay invisible; the box only mirrors the IDPat column of the
        ' current row through its binding.
        Txt_IDPat = New TextBox
        With Txt_IDPat
            .Left = Lbl_IDPat.Left + Lbl_IDPat.Width
            .Top = Txt_Suchen.Top + 2
            .Width = 65
            .Height = Lbl_IDPat.Height
            .Font = fontT
            .Enabled = True
            ' Property DataBinding
            .DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.BindingSource, "IDPat", True))
            .Visible = False
        End With
        Me.Controls.Add(Txt_IDPat)

        Dim Lbl_Nr As New frm_Orgin.Label()
        With Lbl_Nr
            .Left = Txt_IDPat.Left + Txt_IDPat.Width + 20
            .Top = Lbl_IDPat.Top
            .Width = Lbl_IDPat.Width
            .Height = Lbl_IDPat.Height
            .Font = fontT
            .Text = "IDVK ="
            .Visible = True
        End With
        Me.Controls.Add(Lbl_Nr)

        ' Shows the IDVK of the current row read-only; it follows BindingSource.Position, so
        ' moving through the list updates it without further code.
        Txt_IDVK = New TextBox
        With Txt_IDVK
            .Left = Lbl_Nr.Left + Lbl_Nr.Width
            .Top = Txt_IDPat.Top + 3
            .Width = Txt_IDPat.Width
            .Height = Txt_IDPat.Height
            .Font = fontT
            .Enabled = False
            ' Property DataBinding
            .DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.BindingSource, "IDVK", True))
            .Visible = True
            .BorderStyle = System.Windows.Forms.BorderStyle.None
        End With
        Me.Controls.Add(Txt_IDVK)

        ' Invisible box bound to KartenTyp; it holds the card type of the current row.
        Txt_VK_Type = New TextBox
        With Txt_VK_Type
            .Visible = False
            .Enabled = False
            ' Property DataBinding
            .DataBindings.Add(New System.Windows.Forms.Binding("Text", BindingSource, "KartenTyp", True))
        End With
        Me.Controls.Add(Txt_VK_Type)


        ' The grid starts editable; Shown switches it to read-only after the columns are laid out.
        Dat_Grid = New DataGridView
        With Dat_Grid
            .MultiSelect = True
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AllowUserToOrderColumns = True
            .ColumnHeadersVisible = True
            .ReadOnly = False
            .RowHeadersVisible = False
            .Dock = DockStyle.Bottom
            .TabStop = False
            ' Konstanten setzen
            .Name = Me.Name & ".Dat_Grid"

            ' The grid is bound to BindingSource, not to the table directly, so Filter, Sort,
            ' Position and Find below all act on the view the grid shows.
            BindingSource.DataSource = GetData(Sql, m_Data.FrmParMDB)
            Dat_Grid.DataSource = BindingSource
            BindingSource.Sort = Where1

        End With
        Me.Controls.Add(Dat_Grid)

        With Dat_Grid.DefaultCellStyle
            .SelectionBackColor = Color.LightGoldenrodYellow
            .SelectionForeColor = Color.Blue
        End With
        ' ruft z. B. die  CellFormating- oder Cellpainting- Methode nicht erst beim rausfallen aus der Zelle auf
        Dat_Grid.CausesValidation = False
        With Dat_Grid
            .ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .ForeColor = Color.Black
            .BackgroundColor = Color.White
        End With

        ' Starts in text mode and replaces the sort by Nr set above with Nachname, Vorname.
        ' Tmp_Suchen is still Nothing here, which VB concatenates as an empty string, so the
        ' filter is Nachname LIKE '%'.
        Filter = Where2
        Sort = Where2 & ", Vorname"

        BindingSource.Filter = Filter & " LIKE '" & Tmp_Suchen & "%' "
        BindingSource.Sort = Sort

        ' Publishes this instance through the shared obj_frmVKsuchen reference.
        obj_frmVKsuchen = Me

        Txt_Suchen.Focus()
        Me.Focus()

    End Sub

    ' Liefert DataTable für SourceBindung der Data/GridView)
    Private Function GetData(ByVal Sql As String, ByVal DataPath As String) As DataTable
        ' Builds a Jet connection string from Provider, the file path and Kennwort. It keeps the
        ' adapter and table in the DataAdapter and Table1 fields, so the delete handler can refill
        ' the same table later.
        Dim PathMDB = Provider & ";Data Source=" & DataPath & ";Jet OLEDB:Database Password=" & Kennwort & ";"
        DataAdapter = New System.Data.OleDb.OleDbDataAdapter(Sql, PathMDB)
        Table1 = New DataTable()
        DataAdapter.Fill(Table1)
        Return Table1
    End Function


    ''' <summary>
    ''' Does nothing while a child named WinAppEGK.frm_VK_0 is open. Otherwise it copies the current
    ''' row into Pat, opens a detail form when WFlg.flg_Details is set, and loads the card data.
    ''' </summary>
    Private Sub frm_VkSuchen_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        For i = frm_MainMDI.MdiChildren.Length - 1 To 0 Step -1
            If frm_MainMDI.MdiChildren(i).Name = "WinAppEGK.frm_VK_0" Then Exit Sub
        Next

        SetPatStruktur()

        ' Prefixing "" turns Nothing into an empty string, so an unset card type also stops here.
        If "" & Pat.VKType = "" Then Exit Sub

        ' Formular mit den Details  öffnen
        If WFlg.flg_Details = True Then
            Dim Form_VK As New frm_VK(Me, Pat.IDVK, Pat.VKType)
            Form_VK.MdiParent = frm_MainMDI
            Form_VK.Show()
        End If

        If IsNothing(Dat_Grid.CurrentCell) Then Exit Sub
        Dim index As Integer = Dat_Grid.CurrentCell.RowIndex
        SetCaptionText(index)

    End Sub

    ''' <summary>
    ''' The column layout is written only if ColumnSaveFlg shows a width change since the form was
    ''' shown; any open frm_VK_0 child is then closed with this form.
    ''' </summary>
    Private Sub frm_VkSuchen_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If ColumnSaveFlg = True Then SaveGridParameter()

        For i = frm_MainMDI.MdiChildren.Length - 1 To 0 Step -1
            If frm_MainMDI.MdiChildren(i).Name = "WinAppEGK.frm_VK_0" Then frm_MainMDI.MdiChildren(i).Close()

        Next

    End Sub


    ''' <summary>
    ''' Copies IDPat, IDVK, KartenTyp and the names of the grid's current row into the shared Pat
    ''' structure and puts number and name into the caption. It does nothing when the grid has no
    ''' current cell, for example when the filter matches no rows.
    ''' </summary>
    Public Sub SetPatStruktur()

        If IsNothing(Dat_Grid.CurrentCell) Then
            Exit Sub
        End If
        Dim index As Int32 = Dat_Grid.CurrentCell.RowIndex

        ' ID der selektierten Pat aus Patientenstruktur
        Pat.IDPat = (Dat_Grid.Rows(index).Cells("IDPat").Value.ToString)
        Pat.IDVK = (Dat_Grid.Rows(index).Cells("IDVK").Value.ToString)
        Pat.VKType = Dat_Grid.Rows(index).Cells("KartenTyp").Value.ToString
        Pat.Per_Nachname = Dat_Grid.Rows(index).Cells("Nachname").Value.ToString
        Pat.Per_Vorname = Dat_Grid.Rows(index).Cells("Vorname").Value.ToString
        Me.Text = "   " & TxtFieldTrim(Dat_Grid.Rows(index).Cells("Nr").Value.ToString) & "   " & TxtFieldTrim(Dat_Grid.Rows(index).Cells("Nachname").Value.ToString) & ", " & TxtFieldTrim(Dat_Grid.Rows(index).Cells("Vorname").Value.ToString) & "   ist ausgewählt"
        ' Mono paints an MDI child's new caption only when its frame style is set.
        Me.FormBorderStyle = Me.FormBorderStyle

    End Sub

    Private Sub frm_VkSuchen_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.Modifiers
            Case Keys.None
            Case Else
                Select Case e.KeyCode
                    Case Keys.Up, Keys.Down
                        With Dat_Grid
                        End With
                End Select
        End Select

        ' Delete acts on every selected row after a Yes/No prompt. It does not remove rows from
        ' tbl_VK but sets DeleteFlg to False on each one, which the list query then excludes.
        Select Case True
            Case e.KeyCode = Keys.Delete
                If Dat_Grid.Rows.Count <= 0 Then Exit Select
                If MsgBox("Sollen die markierten Datensätze wirklich" & Chr(13) & "gelöscht werden?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo, "") = MsgBoxResult.No Then Exit Select

                ' Opened once and shared by all per-row recordsets and by the remaining-row check
                ' below.
                Dim Connect As New ADODB.Connection
                Dim PathMDB = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"
                Connect.Open(PathMDB)

                Dim obj As Object
                Dim Zeile As Int32
                Dim VKID As String
                Dim r As Int32

                With Dat_Grid
                    For Each obj In .SelectedRows
                        ' Each entry of SelectedRows is a DataGridViewRow, and its Index is the
                        ' grid row index.
                        Zeile = obj.Index

                        ' Each row is located again in the database by its IDVK; the value goes
                        ' into the SQL text without quotes, so it must be numeric.
                        VKID = Dat_Grid.Rows(Zeile).Cells("IDVK").Value.ToString
                        Dim rec As New ADODB.Recordset
                        rec.ActiveConnection = Connect
                        ' A client-side cursor gives a real RecordCount, which the check below
                        ' depends on.
                        rec.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        rec.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                        rec.LockType = ADODB.LockTypeEnum.adLockOptimistic
                        rec.Source = "SELECT * FROM tbl_VK WHERE tbl_VK.IDVK=" & VKID & "; "
                        rec.Open()
                        ' False takes the record out of the -1 condition of the list query.
                        rec("DeleteFlg").Value = False
                        rec.Update()
                        rec.Close()
                    Next
                End With

                'Pat betroffen?
                Dim Rec2 As New ADODB.Recordset
                Rec2.ActiveConnection = Connect
                Rec2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Rec2.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                Rec2.LockType = ADODB.LockTypeEnum.adLockOptimistic
                ' Counts records still flagged True. Zero means the list would be empty, so the
                ' detail child and this form are closed instead of being reloaded.
                Rec2.Source = "SELECT * FROM tbl_VK WHERE DeleteFlg=True"
                Rec2.Open()

                If Rec2.RecordCount = 0 Then
                    For r = obj_MainMDI.MdiChildren.Length - 1 To 0 Step -1
                        Select Case obj_MainMDI.MdiChildren(r).Name
                            Case "WinAppEGK.frm_VK_0"
                                obj_MainMDI.MdiChildren(r).Close()
                        End Select
                    Next
                    Connect.Close()
                    Me.Close()
                    Exit Select
                End If

                Connect.Close()
                Rec2 = Nothing
                Connect = Nothing

                ' neu einlesen
                If Pat.IDVK > 0 Then
                    ' Table1 is emptied and refilled through the adapter kept by GetData, using
                    ' the same SELECT, so the deleted rows disappear from the grid.
                    With Table1
                        .Clear()
                        .GetChanges()
                    End With
                    If IsNothing(DataAdapter.SelectCommand) = False Then DataAdapter.Fill(Table1)
                End If

                StatusBar.Visible = False
                OpenForm("frm_VkSuchen", "")
        End Select
    End Sub

    Private Sub frm_VkSuchen_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        With Dat_Grid
            ' The grid is docked to the bottom, so its height alone decides the space left above
            ' it; it fills the form below the search box minus 40 pixels.
            .Height = Size.Height - Txt_Suchen.Height - Txt_Suchen.Top - 40
        End With

    End Sub


    ''' <summary>
    ''' Lets the search box drive the grid. Arrow and paging keys move BindingSource.Position, which
    ''' the grid and bound boxes follow, so focus can stay in the search box while browsing.
    ''' </summary>
    Private Sub Txt_Suchen_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Txt_Suchen.KeyDown

        Select Case e.KeyCode
            Case Keys.F3
                'F3 gedrückt , suche den zuletzt aufgerufneen Datensatz
                FindCell(Pat.Letzte_IDVK)
                Exit Sub
            Case Keys.Up
                BindingSource.MovePrevious()
            Case Keys.Down
                BindingSource.MoveNext()
            Case Keys.PageUp
                ' 0 To 9 is ten steps. MovePrevious and MoveNext stop at the ends of the list, so
                ' PageUp near the top lands on the first row.
                For i As Int32 = 0 To 9
                    BindingSource.MovePrevious()
                Next
            Case Keys.PageDown
                For i As Int32 = 0 To 9
                    BindingSource.MoveNext()
                Next
            Case Keys.End
                BindingSource.MoveLast()
            Case Keys.Home
                BindingSource.MoveFirst()
            Case Keys.Enter
                Dim ctl As Control
                ' Opens, by name, each control held in KeyCol.
                For Each ctl In KeyCol
                    OpenForm(ctl.Name, "")
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Runs before TextChanged, so the mode it sets applies to the text that is about to change. A
    ''' digit switches to number mode and any other key to text mode.
    ''' </summary>
    Private Sub Txt_Suchen_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Suchen.KeyPress
        If IsNumeric(e.KeyChar.ToString) = True Then KeyCharAnalyser = True Else KeyCharAnalyser = False
        If Txt_Suchen.Text.Length > 1 Then
            ' For Backspace (code 8), the mode follows the character that will be last after
            ' deletion. With text 12a, Mid(text, 2, 1) is 2, so number mode is kept.
            If Asc(e.KeyChar.ToString) = 8 Then
                If IsNumeric(Mid(Txt_Suchen.Text, Txt_Suchen.Text.Length - 1, 1)) = True Then
                    KeyCharAnalyser = True
                Else
                    KeyCharAnalyser = False
                End If
            End If
        End If
    End Sub

    Private Sub Txt_Suchen_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Txt_Suchen.KeyUp
        Old_Txt_Suchen = Tmp_Suchen
    End Sub

    Private Sub Txt_Suchen_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Txt_Suchen.TextChanged
        ' Below two characters the filter becomes LIKE '%', so a single typed letter does not
        ' narrow the list yet.
        If Txt_Suchen.Text.Length < 2 Then
            Tmp_Suchen = ""
        Else
            Tmp_Suchen = Txt_Suchen.Text
        End If

        ' Number mode filters and sorts by Nr. Text mode filters by Nachname and sorts by
        ' Nachname, then Vorname; typing Mü gives the filter Nachname LIKE 'Mü%'.
        If KeyCharAnalyser = True Then
            Filter = Where1
            Sort = Where1
        Else
            Filter = Where2
            Sort = Where2 & ", Vorname"
        End If

        ' A new filter starts from the first row: under Mono a selected row past the end of the
        ' filtered list leaves the grid showing the old rows.
        If BindingSource.Filter <> Filter & " LIKE '" & SqlText(Tmp_Suchen) & "%' " Then BindingSource.Position = 0
        ' Escaping the quotes keeps a search text with an apostrophe inside the filter literal.
        BindingSource.Filter = Filter & " LIKE '" & SqlText(Tmp_Suchen) & "%' "
        BindingSource.Sort = Sort

    End Sub

    ''' <summary>
    ''' Serialises every column as width;displayindex; in column order. For example, widths 100 and
    ''' 360 at positions 0 and 1 give 100;0;360;1;, the format Shown parses back.
    ''' </summary>
    Private Sub SaveGridParameter()

        Dim Index As Int32
        strColWidth = ""
        With Dat_Grid
            For Index = 0 To .ColumnCount - 1
                strColWidth = strColWidth & .Columns(Index).Width & ";" & .Columns(Index).DisplayIndex & ";"
            Next

            SaveGridColWidth()
        End With

    End Sub

    Private Sub Dat_Grid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Dat_Grid.Click

        SetPatStruktur()
        If IsNothing(Dat_Grid.CurrentCell) Then Exit Sub
        Dim index As Integer = Dat_Grid.CurrentCell.RowIndex
        SetCaptionText(index)

    End Sub

    Private Sub Dat_Grid_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles Dat_Grid.ColumnWidthChanged
        ColumnSaveFlg = True
    End Sub

    ''' <summary>
    ''' Refreshes Pat and the card data, then opens a frm_VK detail form unless a WinAppEGK.frm_VK_0
    ''' child is already open.
    ''' </summary>
    Private Sub Dat_Grid_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Dat_Grid.DoubleClick

        SetPatStruktur()
        If IsNothing(Dat_Grid.CurrentCell) Then Exit Sub
        Dim index As Integer = Dat_Grid.CurrentCell.RowIndex
        SetCaptionText(index)

        For i = frm_MainMDI.MdiChildren.Length - 1 To 0 Step -1
            If frm_MainMDI.MdiChildren(i).Name = "WinAppEGK.frm_VK_0" Then Exit Sub
        Next

        Dim Form_VK As New frm_VK(Me, Pat.IDVK, Pat.VKType)
        Form_VK.MdiParent = frm_MainMDI
        Form_VK.Show()
        SetCaptionText(index)

    End Sub


    ''' <summary>
    ''' Returns focus to the search box after a mouse click, so the navigation keys in
    ''' Txt_Suchen_KeyDown keep working.
    ''' </summary>
    Private Sub Dat_Grid_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Dat_Grid.MouseUp
        Txt_Suchen.Focus()
    End Sub

    ''' <summary>
    ''' Loads the card data of the given grid row into the text box collection that matches its
    ''' KartenTyp: eGK rows use TxtBoxCol_eGK and KVK rows use TxtBoxCol_KVK. Any other type loads
    ''' nothing. Focus then returns to the search box.
    ''' </summary>
    Private Sub SetCaptionText(ByVal Index As Int32)

        Select Case Dat_Grid.Rows(Index).Cells("KartenTyp").Value.ToString
            Case "eGK"
                LoadDataVK(Dat_Grid.Rows(Index).Cells("KartenTyp").Value.ToString, Dat_Grid.Rows(Index).Cells("IDVK").Value.ToString, TxtBoxCol_eGK)
            Case "KVK"
                LoadDataVK(Dat_Grid.Rows(Index).Cells("KartenTyp").Value.ToString, Dat_Grid.Rows(Index).Cells("IDVK").Value.ToString, TxtBoxCol_KVK)
        End Select
        Txt_Suchen.Focus()
        Me.Focus()

    End Sub

    Private Sub Dat_Grid_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Dat_Grid.SelectionChanged

        If IsNothing(Dat_Grid.CurrentCell) Then
            Exit Sub
        End If
        ' Selection changes load data only while F3Flg is True; otherwise only Click, DoubleClick
        ' and Activated do it.
        If F3Flg = False Then Exit Sub

        ' Processes pending window messages before the current row is read.
        Application.DoEvents()

        SetPatStruktur()

        Dim index As Integer = Dat_Grid.CurrentCell.RowIndex
        SetCaptionText(index)

    End Sub

    ' Hochkommas für SQL- und Filter-Ausdrücke verdoppeln
    Private Function SqlText(ByVal Value As String) As String
        ' For example, d'Or becomes d''Or.
        Return Replace(Value, "'", "''")
    End Function

    ''' <summary>
    ''' Stores strColWidth in tbl_FrmSetting under the key of computer name, network user and form
    ''' name plus _Grid. An existing row is changed with an UPDATE; otherwise a new row is added.
    ''' The Sql field is reused for the connection string and the queries, so it no longer holds the
    ''' grid query afterwards.
    ''' </summary>
    Private Sub SaveGridColWidth()

        Dim Connect As New ADODB.Connection
        Sql = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"
        Connect.Open(Sql)
        ' Feld size, höhe abfragen
        Dim RS As New ADODB.Recordset
        With RS
            .ActiveConnection = Connect
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            Sql = "SELECT tbl_FrmSetting.Setting FROM tbl_FrmSetting WHERE tbl_FrmSetting.ComputerName='" & SqlText(ComputerName()) & "' AND tbl_FrmSetting.UserName='" & SqlText(NetworkUserID()) & "' AND tbl_FrmSetting.FrmName='" & Me.Name & "_Grid" & "';"
            .Source = Sql
            .Open()
            If .RecordCount <> 0 Then
                .Close()
                ' The UPDATE is run through Recordset.Open, so the recordset only carries the
                ' statement and returns no rows.
                Sql = "UPDATE tbl_FrmSetting SET tbl_FrmSetting.Setting = '" & Me.strColWidth & "' WHERE tbl_FrmSetting.ComputerName='" & SqlText(ComputerName()) & "' AND tbl_FrmSetting.UserName='" & SqlText(NetworkUserID()) & "' AND tbl_FrmSetting.FrmName='" & Me.Name & "_Grid" & "';"
                .Source = Sql
                .Open()
            Else
                .Close()
                ' A fresh recordset over the whole table is opened only to append the new row with
                ' AddNew and Update.
                RS = New ADODB.Recordset
                With RS
                    .ActiveConnection = Connect
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                    .LockType = ADODB.LockTypeEnum.adLockOptimistic
                    .Source = "SELECT * FROM tbl_FrmSetting "
                    .Open()
                    .AddNew()
                    .Fields("ComputerName").Value = ComputerName()
                    .Fields("UserName").Value = NetworkUserID()
                    .Fields("frmName").Value = Me.Name & "_Grid"
                    .Fields("Setting").Value = strColWidth
                    .Update()
                    .Close()
                End With
            End If
        End With
        Connect.Close()
        RS = Nothing
        Connect = Nothing

    End Sub

    ''' <summary>
    ''' Reads the saved layout string for this computer, user and form, or returns an empty string
    ''' when none exists. The key is built from Me.Name, the same key SaveGridColWidth writes.
    ''' </summary>
    Public Function LoadGridColWidth(ByVal frmName As String, ByVal ctlName As String) As String

        Dim Connect As New ADODB.Connection
        Dim strSetting As String
        Sql = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"
        Connect.Open(Sql)
        ' Feld size, höhe abfragen
        Dim RS As New ADODB.Recordset
        With RS
            .ActiveConnection = Connect
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .Source = "SELECT tbl_FrmSetting.Setting FROM tbl_FrmSetting WHERE tbl_FrmSetting.ComputerName='" & SqlText(ComputerName()) & "' AND tbl_FrmSetting.UserName='" & SqlText(NetworkUserID()) & "' AND tbl_FrmSetting.FrmName='" & Me.Name & "_Grid" & "';"
            .Open()
            If .RecordCount <> 0 Then
                strSetting = .Fields("Setting").Value
            Else
                strSetting = ""
            End If
        End With
        Connect.Close()
        RS = Nothing
        Connect = Nothing

        Return strSetting

    End Function

    ''' <summary>
    ''' BindingSource.Find returns -1 when the IDVK is not in the current view; in that case the
    ''' current row is left unchanged.
    ''' </summary>
    Public Sub FindCell(ByVal IDVK As Int32)
        Dim index As Int32 = BindingSource.Find("IDVK", IDVK)

        If index >= 0 Then BindingSource.Position = index

    End Sub

    ''' <summary>
    ''' Applies the saved or default column layout once the grid has its columns, switches the grid
    ''' to read-only row selection, and jumps to the last used card.
    ''' </summary>
    Private Sub frm_VkSuchen_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim Column As Int32
        Dim Pos1 As Int32
        Dim Pos2 As Int32
        ' This local variable shadows the field of the same name; the field is only filled on
        ' closing.
        Dim strColWidth As String

        With Dat_Grid
            strColWidth = LoadGridColWidth(Me.Name, .Name)
            If strColWidth & "" = "" Then
                ' Default layout for the six columns of the query, in query order.
                strColWidth = "100;0;360;1;360;2;100;3;100;4;100;5;"
            End If
            If strColWidth & "" <> "" Then
                Pos1 = 0
                ' Pos1 is the position of the semicolon before a value, and Pos2 is the position
                ' just before the next one. With the default string, the first pass reads Mid(s,
                ' 1, 3) = 100 as the width and Mid(s, 5, 1) = 0 as the display index, then leaves
                ' Pos1 at 6 for the next column.
                Pos2 = InStr(Pos1 + 1, strColWidth, ";") - 1
                For Column = 0 To .ColumnCount - 1
                    .Columns(Column).Width = Mid(strColWidth, Pos1 + 1, (Pos2 - Pos1))
                    Pos1 = InStr(Pos1 + 1, strColWidth, ";")
                    Pos2 = InStr(Pos1 + 1, strColWidth, ";") - 1

                    ' Width and DisplayIndex are numeric, so the substrings are converted
                    ' implicitly.
                    .Columns(Column).DisplayIndex = Mid(strColWidth, Pos1 + 1, (Pos2 - Pos1))
                    ' TypFeld nicht anzeigen
                    Dim p1 = InStr(.Columns(Column).Name, "ID") Or InStr(.Columns(Column).Name, "Typ")
                    If p1 > 0 Then .Columns(Column).Visible = False
                    Pos1 = InStr(Pos1 + 1, strColWidth, ";")
                    Pos2 = InStr(Pos1 + 1, strColWidth, ";") - 1

                Next

                .ReadOnly = True
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .AllowUserToResizeColumns = True
                .AllowUserToResizeRows = False
                'reselektieren der Zeile deaktivieren
                .DefaultCellStyle.SelectionForeColor = Color.Blue
                .DefaultCellStyle.SelectionBackColor = Color.LemonChiffon
            End If
        End With

        ' Lets the grid process pending messages before FindCell moves the position to
        ' Pat.Letzte_IDVK.
        My.Application.DoEvents()
        FindCell(Pat.Letzte_IDVK)
        ' Setting the widths above raised ColumnWidthChanged, so the flag is cleared here; only
        ' later user changes make FormClosing save the layout.
        ColumnSaveFlg = False

    End Sub

End Class
