' Test helper for the Exit test: runs SyncDM's own start (My.MyApplication) in this process and,
' once the log shows "Start procSetup", opens the Log and About windows and clicks Exit on the form's
' thread. When the process ends it prints whether the tray icon was still visible.
Module Program
  Private ReadOnly Log As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SyncDM", "SyncDM_LogNum1.txt")

  Sub Main()
    AddHandler Application.Idle, AddressOf ClickExit
    SyncDM.My.MyApplication.Main({})
  End Sub

  Private Sub ClickExit(ByVal sender As Object, ByVal e As EventArgs)
    If Not File.Exists(Log) OrElse Not File.ReadAllText(Log).Contains("Start procSetup") Then Return
    RemoveHandler Application.Idle, AddressOf ClickExit
    Dim form As SyncDM.frmMain = Application.OpenForms.OfType(Of SyncDM.frmMain)().Single()
    AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Console.WriteLine("Icon visible: " & form.NotifyIconMain.Visible)
    form.LogToolStripMenuItem.PerformClick()
    form.AboutToolStripMenuItem.PerformClick()
    form.ExitToolStripMenuItem.PerformClick()
  End Sub
End Module
