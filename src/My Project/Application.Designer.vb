Namespace My
  Partial Friend Class MyApplication
    Protected Overrides Sub OnCreateMainForm()
      Me.MainForm = Global.SyncDM.frmMain
    End Sub
  End Class
End Namespace
