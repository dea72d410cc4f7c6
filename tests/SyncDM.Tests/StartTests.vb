''' <summary>
''' Checks that starting the main form runs procSetup, which builds both connection strings from the
''' settings file, logs its start and arms the synchro timer at SynchroTimeM minutes.
''' </summary>
Public Class StartTests

  <Fact>
  Public Sub StartReadsTheSettingsLogsAndArmsTheTimer()
    WriteSettings("MSServerName=dbhost", "MSLogin=branch_user", "MSBaseName=Branch7", "MyServerName=webhost", "MyLogin=web_user", "MyBaseName=web7", "SynchroTimeM=7")
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      ' Each setting appears as its own key=value piece: SQL Server style for the local string,
      ' MySQL style for the web string.
      Assert.Contains("Data Source=dbhost;", SyncDM.SQL_ConnectionString)
      Assert.Contains("User ID=branch_user;", SyncDM.SQL_ConnectionString)
      Assert.Contains("Initial Catalog=Branch7;", SyncDM.SQL_ConnectionString)
      Assert.Contains("Server=webhost;", SyncDM.MySQL_ConnectionString)
      Assert.Contains("Uid=web_user;", SyncDM.MySQL_ConnectionString)
      Assert.Contains("Initial Catalog=web7;", SyncDM.MySQL_ConnectionString)
      Assert.Contains("Start procSetup", LogText())
      Assert.True(form.TimerSynchro.Enabled)
      Assert.Equal(7 * 60000, form.TimerSynchro.Interval)
    Finally
      form.Dispose()
    End Try
  End Sub

End Class
