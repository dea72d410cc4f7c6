Imports SyncDM.CommonNET

Public Class SettingsTests

  <Fact>
  Public Sub ProcSetupHoldsTheStoredSettingsAndSavesBackWhatItCorrects()
    ' Branch 1500 and SynchroTimeM 250 are out of range: the branch is reset to 0 and saved back,
    ' and the timer is capped at 100.
    UseSettings("Branch=1500", "SynchroTimeM=250", "CheckNewVersionM=30", "IsImportClientsFromCM=1", "CopyMasterBaseName=CM2")
    Assert.Equal(0, SyncDM.Branch)
    Assert.Equal("0", GetParamINI("Branch", ""))
    Assert.Equal(100, SyncDM.SynchroTimeM)
    Assert.Equal(30, SyncDM.CheckNewVersionM)
    Assert.True(SyncDM.IsImportClientsFromCM)
    Assert.Equal("CM2", SyncDM.CopyMasterBaseName)
    ' DelayStartS was not given, and it is saved as 0.
    Assert.Equal("0", GetParamINI("DelayStartS", ""))
  End Sub

  <Fact>
  Public Sub CheckBackupFileXML_INIRestoresADamagedSettingsFile()
    UseSettings("Branch=7")
    Dim FileName As String = SyncDM.PathAppData & "SyncDM.xml"
    ' This first call keeps a backup of the sound file, which the second call restores, so the 9
    ' written to the damaged file is lost and Branch reads 7 again.
    CheckBackupFileXML_INI()
    File.WriteAllText(FileName, "<Settings><Bran")
    Assert.Equal("none", GetParamINI("Branch", "none"))
    SetParamINI("Branch", "9")
    CheckBackupFileXML_INI()
    Assert.Equal("7", GetParamINI("Branch", "none"))
  End Sub

End Class
