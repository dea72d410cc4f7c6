Public Class SynchroPassTests

  <Fact>
  Public Sub SynchroNowRunsEveryStepInOrderAndTheWebCheckOnPass200()
    ResetDatabases(Branch:=1)
    WriteSettings()
    ' An update server holding only this SyncDM's own version: the version checks find nothing new.
    For Each f In Directory.GetFiles(UpdateFolder)
      File.Delete(f)
    Next
    File.WriteAllText(UpdateFolder & "SyncDM_1000000000.exe", "this version")
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      form.SynchroNowToolStripMenuItem.PerformClick()
      Assert.Matches("(?s)Start synchro 1\s.*LastSyncDM:.*Check new version for SyncDM\.exe\s.*This is last version SyncDM!.*Check new version for LoaderDM\.exe" &
                     ".*Check new version other files.*Start send Up!.*Start receipt!.*Start transfer!.*Start transfer closed!.*Receipt ClientsDM in Orders" &
                     ".*Receipt local ClientsDM in Orders.*Check Clients\s.*Check Clients finish!.*Finish synchro 1\s*$", LogText())
      Assert.DoesNotContain("rror", LogText())
      Assert.DoesNotContain("Check MySQL Base tables", LogText())
      Assert.True(form.RemoveOldLocalOrdersToolStripMenuItem.Available)
      Assert.True(form.RemoveOldInternetOrdersToolStripMenuItem.Available)
      Assert.False(SyncDM.IsError)

      ' Pass 200, at a branch: the web check, and the center's items hidden again.
      Local("UPDATE GlobalSettings SET Value = '2' WHERE Name = 'CurrentBranchID'")
      ' The web check looks the server's name up; the name must not carry a private port.
      SyncDM.CommonNET.SetParamINI("MyServerName", "127.0.0.1")
      SyncDM.StartCount = 199
      form.SynchroNowToolStripMenuItem.PerformClick()
      Assert.Matches("Start synchro 200\s+\S+ \S+ Check MySQL Base tables\s*OK", LogText())
      Assert.DoesNotContain("rror", LogText())
      Assert.False(form.RemoveOldLocalOrdersToolStripMenuItem.Available)
      Assert.False(form.RemoveOldInternetOrdersToolStripMenuItem.Available)
    Finally
      form.Dispose()
      File.Delete(UpdateFolder & "SyncDM_1000000000.exe")
    End Try
  End Sub

End Class
