''' <summary>
''' Shows the program's title and version.
''' </summary>
Public Class frm_InfoKontakt
    Inherits frm_Orgin

    Public Sub New(ByRef MdiParent As Form, ByVal DataPath As String)
        MyBase.New(MdiParent)
        Me.Text = "  Info / Kontakt"
        ' The user cannot shrink the window below 350 by 150 pixels, though its label sizes
        ' itself.
        Me.MinimumSize = New Size(350, 150)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        Dim Lbl_Info As New Label()
        With Lbl_Info
            .AutoSize = True
            .Left = 20
            .Top = 20
            .Font = New Font("Arial", 11, FontStyle.Regular)
            ' My.Application.Info reads the title and version from the assembly attributes;
            ' Version.ToString gives all four parts, major.minor.build.revision, below a blank
            ' line.
            .Text = My.Application.Info.Title & vbCrLf & vbCrLf & "Version " & My.Application.Info.Version.ToString
        End With
        Me.Controls.Add(Lbl_Info)
    End Sub

End Class
