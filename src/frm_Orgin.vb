' Provides a base form for MDI child windows and helper controls that place themselves. The
' constructor names each instance after its type and a running count, then attaches it to the MDI
' parent. Load applies fixed form settings, reattaches the form to frm_MainMDI, calls
' RetrieveFormSettings and picks an icon from the name. FormClosing calls SaveFormSettings, and
' Activated records the form in PreViewFrm. The nested controls add themselves to a container at
' given coordinates and can move a ByRef x or y cursor past themselves for the next control. Table
' fills a list of controls from one database row whose columns are named by those controls.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class frm_Orgin
    ''' <summary>
    ''' These lists are created empty in the constructor, and nothing in this class adds to them.
    ''' </summary>
    Protected Friend TextBoxCollection_Load As LinkedList(Of Control)
    Protected Friend TextBoxCollection_Save As LinkedList(Of Control)
    Protected Friend StammdatenCollection_load As LinkedList(Of Control)
    Protected Friend ImgCollection_load As LinkedList(Of Control)
    Protected Friend BtnCollection_load As LinkedList(Of Control)

    ''' <summary>
    ''' Counts the parent's MDI children whose Name contains this type's full name, so the instance
    ''' number rises with each open window of the type. For example, with one open child named
    ''' "App.frm_Kunde_0", the new one becomes "App.frm_Kunde_1". MdiParent is only assigned if the
    ''' passed form is an MDI container.
    ''' </summary>
    Sub New(ByRef MdiParent As System.Windows.Forms.Form)
        Dim iCount As Integer = 0
        For i = 0 To MdiParent.MdiChildren.Length - 1
            If MdiParent.MdiChildren(i).Name.Contains(Me.GetType.ToString) Then iCount = iCount + 1
        Next
        If MdiParent.IsMdiContainer Then
            Me.MdiParent = MdiParent
        End If
        ' Load depends on this format when it splits the name. The type name must contain a "."
        ' and the part after it an "_", or GetValue(1) throws there.
        Me.Name = Me.GetType.ToString & "_" & iCount.ToString

        TextBoxCollection_Load = New LinkedList(Of Control)
        TextBoxCollection_Save = New LinkedList(Of Control)
        StammdatenCollection_load = New LinkedList(Of Control)
        ImgCollection_load = New LinkedList(Of Control)
        BtnCollection_load = New LinkedList(Of Control)
    End Sub

    Protected Function LoadDataInControls(ByRef TextBoxCollection As LinkedList(Of Control), DatabaseName As String, Sql As String, Optional colorize As Boolean = False, Optional lockstate As Boolean = False) As Boolean
    End Function

    ''' <summary>
    ''' Only keys pressed with Alt are handled here. Alt+C closes frm if one of its direct controls
    ''' is named Btn_Schliessen, which is the name the text Button gets for MeName "Schliessen". Any
    ''' Alt combination, whether C or another key, is marked handled.
    ''' </summary>
    Protected Sub TastaturSteuerung(frm As Form, sender As Object, e As KeyEventArgs)
        If e.Alt Then
            Select Case e.KeyCode
                Case Keys.C
                    For Each c As Control In frm.Controls
                        If c.Name = "Btn_Schliessen" Then
                            e.Handled = True
                            frm.Close()
                        End If
                    Next
            End Select
            e.Handled = True
        End If
    End Sub

    Private Sub frm_Orgin_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Each activation overwrites PreViewFrm, so it holds the form that was activated last.
        PreViewFrm = Me
    End Sub

    Private Sub frm_Orgin_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs on every close, including Escape and Alt+C. FormClosing, since Mono has already
        ' disposed an MDI child when FormClosed comes.
        SaveFormSettings(Me)
    End Sub

    Private Sub Frm_Orgin_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                ' Escape closes only a form that has no MDI children of its own. KeyPreview, set
                ' in Load, lets the form see the key before the focused control does.
                If Me.MdiChildren.Length = 0 Then Me.Close()
        End Select
    End Sub

    Private Sub Frm_Orgin_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Starting at 1x1 leaves the size to RetrieveFormSettings or to a subclass's MinimumSize,
        ' which WinForms enforces. The message form, for example, ends up at least 400x130.
        Me.Width = 1
        Me.Height = 1
        Me.KeyPreview = True
        Me.AutoScroll = True
        Me.CausesValidation = False
        Me.IsMdiContainer = False
        Me.DoubleBuffered = True
        ' Whatever parent the constructor received, the form is now attached to the frm_MainMDI
        ' default instance.
        Me.MdiParent = My.Forms.frm_MainMDI
        Dim IconFile As IO.FileInfo
        Dim FormName As String
        ' Runs after the defaults above, so anything it sets takes precedence over them. It pairs
        ' with SaveFormSettings in FormClosing.
        RetrieveFormSettings(Me)
        ' For example, "App.frm_Kunde_1" is first split at "." to give "frm_Kunde_1", then split
        ' at "_" to give "Kunde", so the icon file sought is IconPath & "frm_Kunde.ico". A type
        ' named with a further underscore yields only the first segment.
        FormName = Me.Name.Split("."c).GetValue(1).ToString.Split("_"c).GetValue(1).ToString
        IconFile = New IO.FileInfo(m_Data.IconPath & "frm_" & FormName & ".ico")
        ' If the icon file is absent, ShowIcon is set to False, so no icon is drawn in the title
        ' bar.
        If IconFile.Exists Then
            Me.Icon = New System.Drawing.Icon(m_Data.IconPath & "frm_" & FormName & ".ico", 32, 32)
        Else
            Me.ShowIcon = False
        End If
    End Sub

    ''' <summary>
    ''' Holds font, fore color, border style and back color for the nested controls. Colors default
    ''' to black on white and the border to Fixed3D unless a constructor overload supplies them.
    ''' Label uses only Font and ForeColor, Button only Font, ComboBox everything except the border,
    ''' and TextBox all four.
    ''' </summary>
    Protected Class ControlStyle
        Private sForeColor As Color
        Private sFont As Font
        Private sBorderStyle As BorderStyle
        Private sBackColor As Color
        Sub New(F As Font)
            Me.Font = F
            Me.ForeColor = Color.Black
            Me.sBorderStyle = BorderStyle.Fixed3D
            Me.sBackColor = Color.White
        End Sub
        Sub New(F As Font, Fore As Color)
            Me.Font = F
            Me.ForeColor = Fore
            Me.sBorderStyle = BorderStyle.Fixed3D
            Me.sBackColor = Color.White
        End Sub
        Sub New(F As Font, Fore As Color, Back As Color)
            Me.Font = F
            Me.ForeColor = Fore
            Me.sBorderStyle = BorderStyle.Fixed3D
            Me.sBackColor = Back
        End Sub
        Sub New(F As Font, Fore As Color, Back As Color, Border As BorderStyle)
            Me.Font = F
            Me.ForeColor = Fore
            Me.sBorderStyle = Border
            Me.sBackColor = Back
        End Sub

        Public Property Font As Font
            Get
                Return Me.sFont
            End Get
            Set(value As Font)
                Me.sFont = value
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return Me.sForeColor
            End Get
            Set(value As Color)
                Me.sForeColor = value
            End Set
        End Property
        Public Property BorderStyle As BorderStyle
            Get
                Return Me.sBorderStyle
            End Get
            Set(value As BorderStyle)
                Me.sBorderStyle = value
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return Me.sBackColor
            End Get
            Set(value As Color)
                Me.sBackColor = value
            End Set
        End Property
    End Class

    Protected Class Label
        Inherits System.Windows.Forms.Label
        Sub New()
        End Sub
        ''' <summary>
        ''' The name gets the prefix "Lbl_", whereas TextBox and ComboBox names are used as given.
        ''' </summary>
        Sub New(N As String, Style As ControlStyle, x As Integer, y As Integer, ByRef Box As Control)
            Me.AutoSize = True
            Me.Location = New Point(x, y)
            Me.Text = N
            Me.Name = "Lbl_" & N
            Me.Font = Style.Font
            Me.ForeColor = Style.ForeColor
            Box.Controls.Add(Me)
        End Sub
        ''' <summary>
        ''' The ByRef cursor is what chains the layout. With "right", x becomes the right edge plus
        ''' 3; for example, Left 10 and Width 50 give x = 63. With "down", y moves 3 below the
        ''' bottom edge. Any other ref leaves both values unchanged.
        ''' </summary>
        Sub New(N As String, Style As ControlStyle, ByRef x As Integer, ByRef y As Integer, ByVal ref As String, ByRef Box As Control)
            Me.New(N, Style, x, y, Box)
            Select Case ref
                Case "right" : x = Me.Left + Me.Width + 3
                Case "down" : y = Me.Top + Me.Height + 3
            End Select
        End Sub
    End Class
    ''' <summary>
    ''' The constructors with only a width create a single-line box, and those with a height or a
    ''' Size create a multiline one.
    ''' </summary>
    Protected Class TextBox
        Inherits System.Windows.Forms.TextBox
        Sub New()

        End Sub
        ''' <summary>
        ''' Forwards to the width-and-height overload, so a box created with a Size is always
        ''' multiline.
        ''' </summary>
        Sub New(N As String, Style As ControlStyle, x As Integer, y As Integer, size As Size, ByRef Box As Control)
            Me.New(N, Style, x, y, size.Width, size.Height, Box)
        End Sub
        Sub New(N As String, Style As ControlStyle, ByRef x As Integer, ByRef y As Integer, ByVal ref As String, W As Integer, ByRef Box As Control)
            Me.New(N, Style, x, y, W, Box)
            Select Case ref
                Case "right" : x = Me.Left + Me.Width + 3
                Case "down" : y = Me.Top + Me.Height + 3
            End Select
        End Sub
        Sub New(N As String, Style As ControlStyle, x As Integer, y As Integer, W As Integer, ByRef Box As Control)
            Me.Location = New Point(x, y)
            ' A height of 0 is accepted because a single-line TextBox takes its height from the
            ' font while AutoSize is left at its default.
            Me.Size = New Size(W, 0)
            ' Table uses control names as column names, so a TextBox meant for Table must be named
            ' exactly like its column.
            Me.Name = N
            Me.Font = Style.Font
            Me.ForeColor = Style.ForeColor
            Me.BorderStyle = Style.BorderStyle
            Me.BackColor = Style.BackColor
            Me.Multiline = False
            Box.Controls.Add(Me)
        End Sub

        Sub New(N As String, Style As ControlStyle, ByRef x As Integer, ByRef y As Integer, ByVal ref As String, W As Integer, H As Integer, ByRef Box As Control)
            Me.New(N, Style, x, y, W, H, Box)
            Select Case ref
                Case "right" : x = Me.Left + Me.Width + 3
                Case "down" : y = Me.Top + Me.Height + 3
            End Select
        End Sub
        Sub New(N As String, Style As ControlStyle, x As Integer, y As Integer, W As Integer, H As Integer, ByRef Box As Control)
            Me.Location = New Point(x, y)
            Me.Size = New Size(W, H)
            Me.Name = N
            Me.Font = Style.Font
            Me.ForeColor = Style.ForeColor
            Me.BorderStyle = Style.BorderStyle
            Me.BackColor = Style.BackColor
            Me.Multiline = True
            Box.Controls.Add(Me)
        End Sub
    End Class
    Protected Class ComboBox
        Inherits System.Windows.Forms.ComboBox
        Sub New()

        End Sub
        Sub New(N As String, style As ControlStyle, ByRef x As Integer, ByRef y As Integer, ByVal ref As String, W As Integer, ByRef Box As Control)
            Me.New(N, style, x, y, W, Box)
            Select Case ref
                Case "right" : x = Me.Left + Me.Width + 3
                ' Moving down adds a gap of 6 here, compared with 3 for Label and TextBox.
                Case "down" : y = Me.Top + Me.Height + 6
            End Select
        End Sub
        Sub New(N As String, style As ControlStyle, x As Integer, y As Integer, W As Integer, ByRef Box As Control)
            Me.Location = New Point(x, y)
            ' A ComboBox takes its height from the font, so 0 is only a placeholder. The drop-down
            ' list is set to the same width as the box.
            Me.Size = New Size(W, 0)
            Me.Name = N
            Me.DropDownWidth = W
            Me.Font = style.Font
            Me.ForeColor = style.ForeColor
            Me.BackColor = style.BackColor
            Box.Controls.Add(Me)
        End Sub
    End Class
    Protected Class Button
        Inherits System.Windows.Forms.Button
        Sub New()

        End Sub
        Dim Image_1 As Image
        Dim Image_2 As Image
        ''' <summary>
        ''' The name gets the prefix "Btn_", and only the font is taken from Style.
        ''' </summary>
        Sub New(MeName As String, Titel As String, Style As ControlStyle, x As Integer, y As Integer, z As Size, ByRef Box As Control)
            Me.Name = "Btn_" & MeName
            Me.Text = Titel
            Me.Location = New Point(x, y)
            Me.Size = z
            Me.Font = Style.Font
            Box.Controls.Add(Me)
        End Sub
        ''' <summary>
        ''' The normal image is read from MePfad &amp; "/Btn" &amp; MeName &amp; "00.jpg" and the
        ''' focused one from "01.jpg", e.g. "img/BtnOK00.jpg". The button takes its size from the
        ''' normal image. A missing file throws.
        ''' </summary>
        Sub New(MeName As String, MePfad As String, x As Integer, y As Integer, ByRef Box As Control)
            Me.Location = New Point(x, y)
            Me.Name = "Btn_" & MeName
            MePfad = MePfad & "/Btn"
            Me.Image_1 = Bitmap.FromFile(MePfad & MeName & "00.jpg")
            Me.Image_2 = Bitmap.FromFile(MePfad & MeName & "01.jpg")
            Me.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
            Me.Size = Me.Image_1.Size
            Me.Image = Me.Image_1

            ' Receiving focus switches to the "01" image, and losing focus switches back to "00".
            AddHandler Me.LostFocus, AddressOf Button_LostFocus
            AddHandler Me.GotFocus, AddressOf Button_GotFocus
            Box.Controls.Add(Me)
        End Sub
        Private Sub Button_GotFocus(Sender As Object, e As EventArgs)
            Me.Image = Me.Image_2
        End Sub
        Private Sub Button_LostFocus(Sender As Object, e As EventArgs)
            ' Keeps the focus image if the button reports itself focused again by the time the
            ' event is handled.
            If Me.Focused Then Exit Sub
            Me.Image = Me.Image_1
        End Sub
        ''' <summary>
        ''' The two images read from file are released with the button.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            ' Only the image constructor sets Image_1 and Image_2, and it sets both, so testing
            ' Image_1 covers both. Buttons created with a text skip this step.
            If disposing AndAlso Not IsNothing(Me.Image_1) Then
                Me.Image_1.Dispose()
                Me.Image_2.Dispose()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Reads from the database file m_Data.DataMDB through OleDb using the shared Provider string.
    ''' It selects the columns named by the controls for one IDVK value and copies the first row
    ''' into the controls' Text.
    ''' </summary>
    Protected Class Table
        Private Connection As OleDb.OleDbConnection
        Private Sql As String
        Private sList As LinkedList(Of Control)
        Private sTAB As DataTable
        Private sMULTILINE As Boolean
        Sub New(TableName As String, List As LinkedList(Of Control), IDVK As Long)
            Dim DataFile As New IO.FileInfo(m_Data.DataMDB)
            ' If the file does not exist, no connection is attempted and a plain Exception is
            ' thrown.
            If DataFile.Exists Then
                Me.Connection = New OleDb.OleDbConnection(Provider & " Data Source=" & m_Data.DataMDB)
                Me.sList = List
                Me.sTAB = New DataTable
                Me.Sql = ""

                For Each c As Control In List
                    Sql = Sql & c.Name & ", "
                Next

                ' Strips the trailing ", " from the column list. An empty control list gives a
                ' length of 0, so Remove(-2) throws.
                Me.Sql = Sql.Remove(Sql.Length - 2)
                ' For example, controls named Name and Ort, table Kunden and IDVK 5 give "SELECT
                ' Name, Ort From Kunden WHERE IDVK = 5".
                Me.Sql = "SELECT " & Sql & " From " & TableName & " WHERE IDVK = " & IDVK
                Dim SelectCommand As New OleDb.OleDbCommand(Me.Sql, Me.Connection)
                Me.Connection.Open()
                ' DataTable.Load copies all matching rows, so the connection can be closed right
                ' afterwards.
                Me.sTAB.Load(SelectCommand.ExecuteReader)
                Me.Connection.Close()

                ' Only the first row is shown. If no row matches IDVK, Rows(0) throws.
                Me.Controls_füllen(0)

            Else
                Throw New Exception("Datenbank wurde nicht gefunden")
            End If
        End Sub
        Private Sub Controls_füllen(i As Integer)
            For Each c As Control In Me.sList
                ' The column is looked up by the control's Name, and a DBNull value becomes an
                ' empty Text through ToString.
                c.Text = Me.sTAB.Rows(i).Item(c.Name).ToString
            Next
        End Sub
        ''' <summary>
        ''' Joins the names of the collection's controls with ", " in the same way as the
        ''' constructor, and throws on an empty collection.
        ''' </summary>
        Private Function SelectString(Collection As LinkedList(Of Control)) As String
            Dim Output As String = ""
            For Each c As Control In Collection
                Output = Output & c.Name & ", "
            Next
            Output = Output.Remove(Output.Length - 2)
            Return Output
        End Function

    End Class
End Class
