Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.srvsetup.frmServerInstaller
        End Sub

    End Class

End Namespace
