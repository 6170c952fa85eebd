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
        Meldungen.Clear()
        Antwort = DialogResult.OK
        Beantworter = New Timer With {.Interval = 100, .Enabled = True}
        Main.Show()
        Pump()
    End Sub

    ''' <summary>Ends the program without asking, keeping the shared progress bar for the next start.</summary>
    Public Sub Ende()
        Beantworter.Enabled = False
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
