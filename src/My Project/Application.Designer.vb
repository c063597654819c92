Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TRU_Communication_Server.frmMain
        End Sub
    End Class
End Namespace
