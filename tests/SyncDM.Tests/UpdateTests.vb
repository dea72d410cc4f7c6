Imports SyncDM.DataImport

Public Class UpdateTests
  Implements IDisposable

  ''' <summary>
  ''' Paths are built by plain concatenation, so this folder string is used with a trailing
  ''' separator.
  ''' </summary>
  Private ReadOnly AppFolder As String = SyncDM.CommonNET.AppDir()
  ''' <summary>
  ''' These are the server file names this test wrote, kept so Dispose can delete them.
  ''' </summary>
  Private ReadOnly LaidOut As New List(Of String)

  ''' <summary>The files a test put on the server go after it.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' xUnit disposes the class instance after each test, so the server folder is cleaned even when
    ' an assertion fails.
    For Each f In LaidOut
      File.Delete(UpdateFolder & f)
    Next
  End Sub

  ''' <summary>Files on the server, named Name_version.ext; the local ones beside the program.</summary>
  Private Sub LayOut(ByVal ServerFiles As String(), ByVal LocalCopiesOfSyncDM As String())
    ' Clearing the server folder and any earlier *_new files keeps leftovers from one run from
    ' passing or failing the next.
    For Each f In Directory.GetFiles(UpdateFolder)
      File.Delete(f)
    Next
    For Each f In Directory.GetFiles(AppFolder, "*_new.*")
      File.Delete(f)
    Next
    For Each f In ServerFiles
      File.WriteAllText(UpdateFolder & f, "content of " & f)
    Next
    LaidOut.AddRange(ServerFiles)
    For Each f In LocalCopiesOfSyncDM
      File.Copy(AppFolder & "SyncDM.exe", AppFolder & f, True)
    Next
  End Sub

  <Fact>
  Public Sub CheckNewVersionOtherTakesOnlyNewerFilesWithTheServersSize()
    UseSettings()
    ' SyncDM.exe is version 1.0.0.0; its copies carry that version.
    LayOut({"Missing_1000000002.dll", "Newer_1000000001.exe", "Equal_1000000000.exe", "Older_0000000001.exe", "Broken_1000000003.dll", "SynchroCM_1000000009.exe"},
           {"Newer.exe", "Equal.exe", "Older.exe"})
    ' The server writes "content of Broken_1000000003.dll", which is 32 bytes. While the download
    ' in Temp is under 40 bytes, this timer appends to it. One append takes it past 40, so its
    ' size no longer matches the server's and the file must be rejected.
    Dim Damage As New Timer With {.Interval = 10}
    AddHandler Damage.Tick, Sub()
                              Dim f As String = AppFolder & "Temp/Broken_1000000003.dll"
                              If File.Exists(f) AndAlso New FileInfo(f).Length < 40 Then File.AppendAllText(f, "more bytes than the server sent")
                            End Sub
    Damage.Start()
    Dim dm As New DatabaseImporter
    ' The importer is built directly, so it gets the connection strings from the loaded settings
    ' by hand.
    dm.remoteConnectionString = SyncDM.MySQL_ConnectionString
    dm.localConnectionString = SyncDM.SQL_ConnectionString
    dm.CheckNewVersionOther()
    Damage.Dispose()

    Assert.Equal("content of Missing_1000000002.dll", File.ReadAllText(AppFolder & "Missing_new.dll"))
    Assert.Equal("content of Newer_1000000001.exe", File.ReadAllText(AppFolder & "Newer_new.exe"))
    Assert.False(File.Exists(AppFolder & "Equal_new.exe"))
    Assert.False(File.Exists(AppFolder & "Older_new.exe"))
    Assert.False(File.Exists(AppFolder & "SynchroCM_new.exe"))
    Assert.False(File.Exists(AppFolder & "Broken_new.dll"))
    ' The rejected download is removed from Temp as well, not just kept from being renamed.
    Assert.False(File.Exists(AppFolder & "Temp/Broken_1000000003.dll"))
    Assert.Contains("is not complete! Error size!", LogText())
    Assert.True(SyncDM.IsReloadSyncDM)
    ' The local copies and the accepted downloads are removed, so later tests see the folder
    ' without them.
    For Each f In {"Newer.exe", "Equal.exe", "Older.exe", "Missing_new.dll", "Newer_new.exe"}
      File.Delete(AppFolder & f)
    Next
  End Sub

  <Fact>
  Public Sub CheckNewVersionFromTheMenuReportsTheVersionAndFetchesANewerSyncDM()
    ResetDatabases(Branch:=2)
    ' The program's folder has no LoaderDM.exe; the server lists an older LoaderDM before a newer one.
    WriteSettings("VersionLoaderDM=1000000000")
    LayOut({"SyncDM_1000000001.exe", "LoaderDM_999999999.exe", "LoaderDM_1000000002.exe"}, {})
    ' The Temp folder is deleted afterwards only if this test created it.
    Dim hadTemp As Boolean = Directory.Exists(AppFolder & "Temp")
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      form.CheckNewVersionToolStripMenuItem.PerformClick()
      ' The program's version is written to the web Param table under a name that carries branch
      ' 2.
      Assert.Equal("1000000000", Scalar(WebBase, "SELECT ParamValue FROM Param WHERE ParamName = 'SyncVersion002'"))
      Assert.Equal("content of SyncDM_1000000001.exe", File.ReadAllText(AppFolder & "SyncDM_new.exe"))
      ' With no LoaderDM.exe in the folder, the newer one is saved under its final name, not as
      ' LoaderDM_new.exe.
      Assert.Equal("content of LoaderDM_1000000002.exe", File.ReadAllText(AppFolder & "LoaderDM.exe"))
      Assert.Matches("(?s)Check new version for SyncDM\.exe\s.*New version SyncDM download complete!.*Check new version for LoaderDM\.exe.*Check new version other files", LogText())
      ' "rror" matches both "Error" and "error", so neither spelling may appear anywhere in the
      ' log.
      Assert.DoesNotContain("rror", LogText())
      Assert.False(SyncDM.IsError)
    Finally
      form.Dispose()
      For Each f In {"SyncDM_new.exe", "LoaderDM.exe", "LoaderDM_new.exe"}
        File.Delete(AppFolder & f)
      Next
      If Not hadTemp Then Directory.Delete(AppFolder & "Temp")
    End Try
  End Sub

End Class
