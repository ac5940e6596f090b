Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.BPShell_Admin.frmSplashAdm
        End Sub
    End Class
End Namespace
