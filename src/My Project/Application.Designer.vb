Namespace My

    ' The application framework (MyType WindowsForms) starts the program with the main window.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WinAppEGK.frm_MainMDI
        End Sub

    End Class

End Namespace
