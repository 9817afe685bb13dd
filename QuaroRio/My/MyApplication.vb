' Hooks application lifetime events, so shutdown disposes the process manager's packages and a
' repeated launch brings the updater window forward.
Namespace My
    Partial Class MyApplication
        Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
            ProcessManager.Packages.Dispose()
        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As EventArgs) Handles Me.StartupNextInstance
            ShowForm(FormUpdater)
        End Sub
    End Class
End Namespace
