''' <summary>
''' Shows a message window with a fixed exclamation-mark image at the top left and the passed text
''' in a black Arial 11 label to its right, starting at x 60. The constructor hands the parent to
''' the base form, stores this instance in obj_frm_MsgKarteEinstecken, and turns off maximize and
''' minimize. MinimumSize 400x130 decides the size, because the base Load shrinks the form to 1x1. A
''' missing Ausrufungszeichen.gif under m_Data.ImgPath makes the constructor throw.
''' </summary>
Public Class frm_MsgKarteEinstecken
    Inherits frm_Orgin
    Friend WithEvents PictureBox As New System.Windows.Forms.PictureBox
    Sub New(ByRef MdiParent As System.Windows.Forms.Form, Txt As String)
        MyBase.New(MdiParent)
        Me.MinimumSize = New System.Drawing.Size(400, 130)

        obj_frm_MsgKarteEinstecken = Me
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        With Me.PictureBox
            .Height = 32
            .Width = 32
            .Left = 15
            .Top = 15
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Image = System.Drawing.Bitmap.FromFile(m_Data.ImgPath & "/Ausrufungszeichen.gif")
        End With

        Me.Controls.Add(Me.PictureBox)

        Dim Lbl_Info As New Label()
        With Lbl_Info
            .BorderStyle = BorderStyle.None
            .BackColor = Color.Transparent
            .Left = 60
            .Top = 10
            .AutoSize = True
            .ForeColor = Color.Black
            .Font = New Font("Arial", 11, FontStyle.Regular)
            .Text = Txt
        End With
        Me.Controls.Add(Lbl_Info)
    End Sub
End Class
