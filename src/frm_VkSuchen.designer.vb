Partial Class frm_VkSuchen
    Inherits WinAppEGK.frm_Orgin

    Private WithEvents Txt_Suchen As New WinAppEGK.frm_Orgin.TextBox
    Private Txt_IDPat As WinAppEGK.frm_Orgin.TextBox
    Private WithEvents Txt_IDVK As WinAppEGK.frm_Orgin.TextBox
    Private Txt_VK_Type As WinAppEGK.frm_Orgin.TextBox
    Private WithEvents Dat_Grid As New System.Windows.Forms.DataGridView
    Private BindingSource As New System.Windows.Forms.BindingSource

End Class
