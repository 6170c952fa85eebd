Partial Class frm_InfoLic
    Inherits frm_Orgin

    Private WithEvents TB As New RichTextBox
    Private WithEvents Btn_Ja As frm_Orgin.Button
    Private WithEvents Btn_Nein As frm_Orgin.Button

End Class
