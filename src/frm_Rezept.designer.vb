Partial Class frm_Rezept
    Inherits frm_Orgin

    Private ToolTip As New ToolTip
    Friend WithEvents PictureBox As New System.Windows.Forms.PictureBox
    Friend WithEvents ArztStempel As New System.Windows.Forms.PictureBox
    Private TS As New frm_Orgin.TextBox
    Private WithEvents BetrNr As New frm_Orgin.TextBox
    Private WithEvents ArztNr As New frm_Orgin.TextBox
    Private WithEvents Unfalltag As New frm_Orgin.TextBox
    Private WithEvents DTP As New System.Windows.Forms.DateTimePicker
    Private WithEvents UnfallBetrieb As New frm_Orgin.TextBox
    Private WithEvents Rezept1 As New frm_Orgin.TextBox
    Private WithEvents Rezept2 As New frm_Orgin.TextBox
    Private WithEvents Rezept3 As New frm_Orgin.TextBox
    Friend WithEvents PicBox1 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox2 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox3 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox4 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox5 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox6 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox7 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox8 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox9 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox10 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox11 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox12 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox13 As New System.Windows.Forms.PictureBox
    Friend WithEvents PicBox14 As New System.Windows.Forms.PictureBox

End Class
