Imports System.Reflection

Public Class TrayTests

  <Fact>
  Public Sub LogAndADoubleClickOnTheIconShowWhatPCHWrote()
    WriteSettings()
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      SyncDM.PCH("first line")
      form.LogToolStripMenuItem.PerformClick()
      Assert.True(SyncDM.frmLog1.Visible)
      Assert.Contains("first line", SyncDM.frmLog1.txtLog.Text)
      SyncDM.PCH("second line")
      SyncDM.ShowLog()
      Assert.Contains("second line", SyncDM.frmLog1.txtLog.Text)

      SyncDM.frmLog1.Close()
      SyncDM.PCH("third line")
      ' The icon's double-click handler is not public, so reflection calls it on the form with the
      ' tray icon as sender and a left-button event with a click count of 2, as a real double
      ' click would send.
      GetType(SyncDM.frmMain).GetMethod("NotifyIconMain_MouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form.NotifyIconMain, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
      Assert.True(SyncDM.frmLog1.Visible)
      Assert.Contains("third line", SyncDM.frmLog1.txtLog.Text)
    Finally
      ' frmLog1 can be Nothing if the test failed before the log window opened, so the
      ' null-conditional call avoids a second exception in cleanup.
      SyncDM.frmLog1?.Dispose()
      form.Dispose()
    End Try
  End Sub

  <Fact>
  Public Sub ExitLogsHidesTheIconAndEndsTheProcessWithTheLogAndAboutWindowsOpen()
    UseSettings()
    ' Removing log file 1 first means the "Exit programm!" checked after the run can only come
    ' from the probe.
    File.Delete(SyncDM.PathAppData & "SyncDM_LogNum1.txt")
    ' Exit ends the process it runs in, so the probe runs as a separate program under mono; its
    ' standard output is redirected so the test can read the icon state the probe prints.
    Dim probe As New ProcessStartInfo("mono", "ExitProbe.exe") With {.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True}
    Using p As Process = Process.Start(probe)
      ' After 30 seconds the probe is killed, so a program that ignores Exit fails the test
      ' instead of staying alive after it.
      Dim ended As Boolean = p.WaitForExit(30000)
      If Not ended Then p.Kill()
      Assert.True(ended, "the program still runs after Exit")
      Assert.Contains("Icon visible: False", p.StandardOutput.ReadToEnd())
    End Using
    Assert.Contains("Exit programm!", LogText())
  End Sub

  <Fact>
  Public Sub PCH_SaveGoesOnFromAFullFileFiveToAFreshFileOne()
    WriteSettings("SyncDM_LogNum=5")
    Dim five As String = SyncDM.PathAppData & "SyncDM_LogNum5.txt"
    File.WriteAllText(SyncDM.PathAppData & "SyncDM_LogNum1.txt", "oldest log")
    ' 2,000,000 zero bytes put file 5 right at its size limit: the next line still fits in it, and
    ' the one after must move on.
    File.WriteAllBytes(five, New Byte(1999999) {})
    Try
      SyncDM.PCH("at the limit")
      Assert.Contains("at the limit", File.ReadAllText(five))
      SyncDM.PCH("past the limit")
      ' After file 5 the number wraps to 1, and file 1's old text is replaced rather than appended
      ' to.
      Assert.Equal("1", SyncDM.CommonNET.GetParamINI("SyncDM_LogNum", ""))
      Assert.DoesNotContain("oldest log", LogText())
      Assert.Contains("past the limit", LogText())
      Assert.DoesNotContain("past the limit", File.ReadAllText(five))
      ' An index too large for a byte falls back to file 1 as well.
      SyncDM.CommonNET.SetParamINI("SyncDM_LogNum", "300")
      SyncDM.PCH("index out of range")
      Assert.Contains("index out of range", LogText())
    Finally
      ' Only file 5 is removed; file 1 keeps the lines this test wrote.
      File.Delete(five)
    End Try
  End Sub

  <Fact>
  Public Sub SynchroNowLiftsAPauseAndAFailedPassStillStartsTheCompanionOnce()
    ' The companion under a name of the test's own: a user's running SynchroCM is neither counted nor stopped.
    Dim companion As String = Path.Combine(Path.GetTempPath(), "TestCM.exe")
    ' The stub is copied from its build output, and the True overwrites a copy left by an earlier
    ' run.
    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/SynchroCM/bin/Debug/net48/SynchroCM.exe"), companion, True)
    ' Each call queries the running processes again, so the count is current at every check.
    Dim Started = Function() Process.GetProcessesByName("TestCM")
    Assert.Empty(Started())
    ' The wrong password makes the pass fail, and the other two settings make it start the copied
    ' stub as the companion.
    WriteSettings("MyPassword=wrong", "IsRestartSynchroCM=1", "PathSynchroCM=" & companion)
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      form.PauseToolStripMenuItem.PerformClick()
      Assert.True(form.PauseToolStripMenuItem.Checked)
      Assert.False(form.TimerSynchro.Enabled)
      form.PauseToolStripMenuItem.PerformClick()
      Assert.False(form.PauseToolStripMenuItem.Checked)
      Assert.True(form.TimerSynchro.Enabled)

      ' Check new version while paused leaves the pause, and the timer off.
      form.PauseToolStripMenuItem.PerformClick()
      form.CheckNewVersionToolStripMenuItem.PerformClick()
      Assert.True(form.PauseToolStripMenuItem.Checked)
      Assert.False(form.TimerSynchro.Enabled)

      ' Synchro now clears the pause and turns the timer back on before it runs a pass at once.
      form.SynchroNowToolStripMenuItem.PerformClick()
      Assert.False(SyncDM.PauseWork)
      Assert.False(form.PauseToolStripMenuItem.Checked)
      Assert.True(form.TimerSynchro.Enabled)
      Assert.True(SyncDM.IsError)
      ' The ErrorText of the failed Initialize, then "Error!", then the companion step.
      Assert.Matches("(?s)conMySQL\.Open\(\)\s+[^\n]*Access denied.*\d Error!\s+\S+ \S+ Check start SynchroCM!", LogText())
      Assert.Contains("Start SynchroCM - Ok!", LogText())
      Assert.Single(Started())

      ' The timer's next pass finds it running and starts no second one.
      form.TimerSynchro.Interval = 10
      Dim until As Date = Now.AddSeconds(30)
      ' The timer only fires while messages are pumped, hence DoEvents; the loop gives up after 30
      ' seconds.
      Do Until LogText().Contains("Finish synchro 2") OrElse Now > until
        Application.DoEvents()
        Threading.Thread.Sleep(10)
      Loop
      ' Stopping the timer before the checks keeps a third pass from running while they read the
      ' log.
      form.TimerSynchro.Enabled = False
      Assert.Matches("\d SynchroCM - Ok!", LogText())
      Assert.Single(Started())
    Finally
      form.Dispose()
      For Each p As Process In Started()
        p.Kill()
      Next
      File.Delete(companion)
    End Try
  End Sub

End Class
