Partial Class frm_VK
    Inherits frm_Orgin

    Public WithEvents Ctl_KVK As New System.Windows.Forms.TabControl
    Public WithEvents Ctl_eGK As New System.Windows.Forms.TabControl
    Public TabPage1 As System.Windows.Forms.TabPage
    Public TabPage2 As System.Windows.Forms.TabPage
    Public TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

End Class
