Imports SyncDM.DataImport

Public Class InitializeTests

  <Fact>
  Public Sub InitializeTakesTheBranchDecidesTheCenterAndMarksTheWeb()
    ResetDatabases(Branch:=3)
    ' Branch=0 in the settings, so the branch has to come from the local CurrentBranchID, which
    ' ResetDatabases set to 3.
    UseSettings("Branch=0")
    InitializedImporter().Dispose()
    Assert.Equal(3, SyncDM.Branch)
    Assert.Equal("3", SyncDM.CommonNET.GetParamINI("Branch", ""))
    Assert.False(SyncDM.IsCenter)
    ' A branch writes the web Param LastSyncDM followed by its number, and the bare name stays
    ' unset.
    Assert.NotNull(Scalar(WebBase, "SELECT ParamValue FROM Param WHERE ParamName = 'LastSyncDM3'"))
    Assert.Null(Scalar(WebBase, "SELECT ParamValue FROM Param WHERE ParamName = 'LastSyncDM'"))

    ResetDatabases(Branch:=1)
    ' Branch 1 is central in TblBranches, so IsCenter turns on and the bare LastSyncDM is written.
    InitializedImporter().Dispose()
    Assert.True(SyncDM.IsCenter)
    Assert.NotNull(Scalar(WebBase, "SELECT ParamValue FROM Param WHERE ParamName = 'LastSyncDM'"))
  End Sub

  <Fact>
  Public Sub AConnectionThatFailsFailsInitializeAndAStepWithoutItThrows()
    ResetDatabases()
    ' A wrong web password makes the remote open fail, and ErrorText then names the call that
    ' failed.
    UseSettings("MyPassword=wrong")
    Dim dm As New DatabaseImporter
    dm.remoteConnectionString = SyncDM.MySQL_ConnectionString
    dm.localConnectionString = SyncDM.SQL_ConnectionString
    Assert.False(dm.Initialize())
    Assert.Contains("conMySQL.Open()", dm.ErrorText)
    ' Once Initialize has failed, each step throws instead of running.
    Assert.Equal("Initialization failed!", Assert.Throws(Of Exception)(Sub() dm.StartExport()).Message)
    Assert.Equal("Initialization failed!", Assert.Throws(Of Exception)(Sub() dm.StartTransfer()).Message)

    ' A local connection string that does not parse fails it the same way.
    UseSettings()
    dm = New DatabaseImporter
    dm.remoteConnectionString = SyncDM.MySQL_ConnectionString
    ' The web string is valid here, so this failure comes from the local open alone.
    dm.localConnectionString = "not a connection string"
    Assert.False(dm.Initialize())
    Assert.Contains("conCopyM_Exec.Open()", dm.ErrorText)
    dm.Dispose()
  End Sub

End Class
