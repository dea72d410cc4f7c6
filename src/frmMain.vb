' Runs a synchronisation loop from the tray: the form keeps itself minimised, drives a
' DatabaseImporter on a timer, and reports through a tray icon, balloon tips and the log helpers
' PCH and ShowLog. Each run, timed or manual, builds a fresh importer in dm1 from the two
' connection strings and calls Initialize. Only if that succeeds does it carry out its steps,
' logging ErrorText after each. Shared flags such as IsWork, IsError, PauseWork and NotifyMessage
' are reset at the start of a run and read at its end to choose the tray image and any balloon.
' The timer is switched off at the start of a run and on again at its end.
Imports System.Data.SqlClient
Imports System.Drawing.Bitmap

Imports SyncDM.CommonNET
Imports CM.FtpWebProxy


Public Class frmMain
  ''' <summary>
  ''' Each run assigns a new instance here, and all handlers share this one field, so it holds the
  ''' importer of whichever run started last.
  ''' </summary>
  Dim dm1 As SyncDM.DataImport.DatabaseImporter

  Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    ' Keeps the form minimised whenever it is activated, so only the tray icon stays in view;
    ' GotFocus and SizeChanged do the same.
    If Me.WindowState <> FormWindowState.Minimized Then
      Me.WindowState = FormWindowState.Minimized
    End If
  End Sub

  Private Sub frmMain_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    ' Hides the tray icon and pumps pending messages before the form goes, so the icon is taken
    ' out of the notification area rather than left behind.
    NotifyIconMain.Visible = False
    Application.DoEvents()
  End Sub

  Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    NotifyIconMain.Visible = False
    Application.DoEvents()
  End Sub

  Private Sub frmMain_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
    If Me.WindowState <> FormWindowState.Minimized Then
      Me.WindowState = FormWindowState.Minimized
    End If
  End Sub

  Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Try
      ' If procSetup throws, the message is logged and Exit Sub skips the timer setup below, so no
      ' timed run ever starts.
      Call procSetup()

      ' The two removal items stay hidden until a run's Initialize succeeds and IsCenter turns
      ' them on.
      RemoveOldLocalOrdersToolStripMenuItem.Visible = False
      RemoveOldInternetOrdersToolStripMenuItem.Visible = False
    Catch ex As Exception
      PCH(ex.Message, True, False)
      Exit Sub
    End Try

    StartTime = Now
    StartCount = 0

    ' SynchroTimeM is in minutes and the timer in milliseconds: 5 minutes gives 5 * 60000 = 300000
    ' ms. The first timed run comes one interval after load, not at once.
    TimerSynchro.Interval = SynchroTimeM * 60000
    TimerSynchro.Enabled = True
  End Sub

  Private Sub LogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LogToolStripMenuItem.Click
    ' Reuses the log window while it is alive and creates a new one only when none exists or the
    ' old one was closed; a double-click on the tray icon takes the same path.
    If frmLog1 Is Nothing OrElse frmLog1.IsDisposed Then
      frmLog1 = New frmLog
    Else
      frmLog1.Activate()
    End If
    frmLog1.Show()
    frmLog1.WindowState = Windows.Forms.FormWindowState.Normal
    frmLog1.Focus()
    frmLog1.Activate()
  End Sub

  Private Sub SettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsToolStripMenuItem.Click
    Dim frmInputPassword1 As New frmInputPassword
    Dim strPassword As String

    strPassword = ""

    Application.DoEvents()
    ' The dialog's text is read only on OK; cancelling leaves strPassword empty, which then fails
    ' the check below.
    If frmInputPassword1.ShowDialog = Windows.Forms.DialogResult.OK Then
      strPassword = frmInputPassword1.txtPassword.Text
    End If
    frmInputPassword1.Dispose()

    Application.DoEvents()

    ' Any text other than the fixed string is logged and refused, and the settings window is not
    ' opened.
    If strPassword <> "<settings-password>" Then
      PCH("Settings password not correct!", True, False)
      MsgBox("Password not correct!", MsgBoxStyle.Exclamation)
      Exit Sub
    End If

    Application.DoEvents()
    If frmSettings1 Is Nothing OrElse frmSettings1.IsDisposed Then
      frmSettings1 = New frmSettings
    Else
      frmSettings1.Activate()
    End If
    Application.DoEvents()
    frmSettings1.Show()
    frmSettings1.Activate()
  End Sub

  Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
    If frmAbout1 Is Nothing OrElse frmAbout1.IsDisposed Then
      frmAbout1 = New frmAbout
    Else
      frmAbout1.Activate()
    End If
    frmAbout1.Show()
    frmAbout1.Activate()
  End Sub

  Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
    NotifyIconMain.Visible = False

    PauseWork = True

    PCH("Exit programm!", True, False)
    PCH("____________________________________________________________", True, False)
    Application.DoEvents()

    ImageListMain.Dispose()
    Application.DoEvents()

    ' Disposing the form also raises frmMain_Disposed, which hides the tray icon again;
    ' Application.Exit then ends the message loop before procExit is called.
    Me.Dispose()
    Application.DoEvents()

    Application.Exit()
    procExit()
  End Sub

  Private Sub SynchroNowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SynchroNowToolStripMenuItem.Click
    ' A manual run while paused first un-pauses: it clears the flag and the check mark and
    ' restores the idle icon, so the run ends with the idle image rather than the paused one.
    If PauseWork Then
      PauseWork = False
      ChangeImage(0)
      Me.PauseToolStripMenuItem.Checked = False

      TimerSynchro.Enabled = True
    End If

    Synchro()
  End Sub

  Private Sub Synchro()
    ' NotifyMessage is emptied here and, if it is non-empty when the run ends, shown as a balloon.
    NotifyMessage = ""
    TimerSynchro.Enabled = False

    IsWork = True
    Try
      ' A new importer is built for every run and given both connection strings before any call on
      ' it.
      dm1 = New SyncDM.DataImport.DatabaseImporter
      dm1.remoteConnectionString = MySQL_ConnectionString
      dm1.localConnectionString = SQL_ConnectionString

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      ' StartCount numbers the runs from 1, and every periodic task below is chosen by remainder:
      ' run 203 has 203 Mod 100 = 3, so it gets the full client check.
      StartCount += 1

      PCH("*********************************", True, False)

      PCH(PathAppData, True, False)
      PCH("SyncDM v." & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision, True, False)

      PCH("Start synchro " & StartCount, True, False)
      Application.DoEvents()
      ShowLog()

      ReturnCode = 0
      ' The base check runs on multiples of 200: runs 200, 400, 600 and so on.
      If StartCount = 0 OrElse StartCount Mod 200 = 0 Then
        dm1.CheckMySqlBase()
        ShowLog()
      End If

      ' Every synchronisation step depends on Initialize succeeding; if it fails, only the error
      ' text is logged and IsError selects the error icon at the end.
      If dm1.Initialize Then

        If IsCenter Then
          Me.RemoveOldLocalOrdersToolStripMenuItem.Visible = True
          Me.RemoveOldInternetOrdersToolStripMenuItem.Visible = True
        Else
          Me.RemoveOldLocalOrdersToolStripMenuItem.Visible = False
          Me.RemoveOldInternetOrdersToolStripMenuItem.Visible = False
        End If

        ' Version checks run on the first run and then whenever more than CheckNewVersionM minutes
        ' have passed since LastCheckNewVersion; Math.Abs makes a clock set backwards count the
        ' same as one set forward.
        If StartCount = 1 OrElse Math.Abs(DateDiff(DateInterval.Minute, LastCheckNewVersion, Now)) > CheckNewVersionM Then
          dm1.CheckNewVersionSyncDM()
          dm1.CheckNewVersionLoaderDM()
          dm1.CheckNewVersionOther()
        End If

        ' Steps run in a fixed order: export, import, transfer, ClosedTransfer, then the
        ' center-only steps. An exception skips the rest of this block for this run, but it is
        ' caught here, so the client check below still runs.
        Try
          PCH(dm1.ErrorText, True, False)

          'Expot Client back
          dm1.StartExport()
          PCH(dm1.ErrorText, True, False)

          'Import from all Clients
          dm1.StartImport()
          PCH(dm1.ErrorText, True, False)

          'Import from center
          dm1.StartTransfer()
          PCH(dm1.ErrorText, True, False)

          dm1.ClosedTransfer()
          PCH(dm1.ErrorText, True, False)

          'Export Clients
          If IsCenter Then
            dm1.ReceiptClientsDM()
            PCH(dm1.ErrorText, True, False)
            dm1.ReceiptLocClientsDM()
            PCH(dm1.ErrorText, True, False)

            ' And evaluates both sides, so the run test is made even when the flag is off. The
            ' export runs on runs 2, 12, 22 and so on.
            If IsExportArchitectToWeb And (StartCount = 2 OrElse StartCount Mod 10 = 2) Then
              dm1.SynchroFromCM()
              dm1.ExportArchitectToWeb()
            End If
          End If
        Catch ex As SqlClient.SqlException
          ' SQL errors are logged with their server error number and procedure name; other errors
          ' with their stack trace and source.
          PCH(Format(Now, "dd/MM/yy HH:mm:ss ") & "Main SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure, True, False)
        Catch ex As Exception
          PCH(Format(Now, "dd/MM/yy HH:mm:ss ") & "Main error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False)
        End Try

        Try
          'Check client base
          If StartCount Mod 100 = 3 Then
            dm1.CheckClients_FULL()
          Else
            dm1.CheckClients()
          End If
          PCH(dm1.ErrorText, True, False)
        Catch ex As Exception
          PCH(Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False)
        End Try

        ' Old documents are deleted on run 10, on every hundredth run, and on every run whose hour
        ' is 19 to 23 or 0 to 4. A run at 18:30 has Hour 18, which fails both hour tests.
        If StartCount = 10 OrElse StartCount Mod 100 = 0 OrElse (Hour(Now) > 18 Or Hour(Now) < 5) Then
          Try
            dm1.DeleteOldLocalDoc()
            PCH(dm1.ErrorText, True, False)

            dm1.DeleteOldInternetDoc()
            PCH(dm1.ErrorText, True, False)
          Catch ex As Exception
            PCH(Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False)
          End Try
        End If


        ' The backup-file check runs on runs 20, 1020, 2020 and so on; the ErrorText logged after
        ' it is whatever the importer last held.
        If StartCount = 20 OrElse StartCount Mod 1000 = 20 Then
          Try
            CheckBackupFileXML_INI()
            PCH(dm1.ErrorText, True, False)
          Catch ex As Exception
            PCH(Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False)
          End Try
        End If

      Else
        IsError = True
        PCH(dm1.ErrorText, True, False)
        PCH("Error!", True, False)
      End If

      ' This runs whether or not Initialize succeeded. If CheckLoadProgramm reports the program at
      ' PathSynchroCM as not running, it is started; disposing the Process object right after
      ' Start frees only this handle and leaves the started program running.
      If IsRestartSynchroCM Then
        Try
          PCH("Check start SynchroCM!", True, False)
          If CheckLoadProgramm(PathSynchroCM) = False Then
            PCH("Start SynchroCM!", True, False)
            Dim myProcess As New Process
            myProcess.StartInfo.FileName = PathSynchroCM
            myProcess.Start()
            Application.DoEvents()
            myProcess.Dispose()
            PCH("Start SynchroCM - Ok!", True, False)
          Else
            PCH("SynchroCM - Ok!", True, False)
          End If
        Catch ex As Exception
          PCH("Error start SynchroCM! " & vbNewLine & ex.Message, True, False)
        End Try
      End If

      dm1.Dispose()
      ShowLog()
    Catch ex As Exception
      PCH("Synchro. " & ex.Message, True, False)
    End Try

    ' Only a failed Initialize sets IsError; exceptions caught during the steps are logged, yet
    ' the run still ends with the idle or paused image.
    If IsError Then
      ChangeImage(3)
    Else
      If PauseWork = False Then
        ChangeImage(0)
      Else
        ChangeImage(1)
      End If
    End If

    PCH("Finish synchro " & StartCount, True, False)
    If NotifyMessage.Length > 0 Then
      NotifyIconMain.ShowBalloonTip(3000, "SyncDM", NotifyMessage, ToolTipIcon.Info)
    End If

    Application.DoEvents()
    ' IsWork is cleared and the timer restarted last, so the next interval is counted from the end
    ' of this run.
    IsWork = False
    TimerSynchro.Enabled = True
  End Sub

  Private Sub ShowProgress(ByVal PercentImport As Single)
    Application.DoEvents()
  End Sub


  Private Sub TimerSynchro_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSynchro.Tick
    Try
      ' Synchro handles most errors itself; this catch logs anything that still escapes, so the
      ' tick handler does not throw into the message loop.
      Synchro()
    Catch ex As Exception
      PCH("TimerSynchro. " & ex.Message, True, False)
    End Try
  End Sub

  ''' <summary>
  ''' Holds one cached icon per image index from 0 to 6, seven slots in all. The calls here use 0
  ''' for idle, 1 for paused, 2 for working and 3 for error.
  ''' </summary>
  Private TrayIcons(6) As Icon
  Private Sub ChangeImage(ByVal ImageN As Byte)
    ' Once any icon change has failed, IsNoChangeImage is set and every later call returns here at
    ' once, so the tray keeps its last icon.
    If IsNoChangeImage Then Exit Sub

    Try
      Dim OpenIcon As Bitmap
      ' Each image's icon is made once: Icon.FromHandle never frees the handle GetHicon makes.
      If TrayIcons(ImageN) Is Nothing Then
        OpenIcon = CType(ImageListMain.Images(ImageN), Bitmap)
        TrayIcons(ImageN) = System.Drawing.Icon.FromHandle(OpenIcon.GetHicon)
      End If
      NotifyIconMain.Icon = TrayIcons(ImageN)
    Catch ex As Exception
      PCH("ChangeImage. " & ex.Message, True, False)

      IsNoChangeImage = True
      PCH("IsNoChangeImage = " & IsNoChangeImage, True, False)
    End Try
  End Sub


  Private Sub PauseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PauseToolStripMenuItem.Click
    ' Toggles pause. Pausing shows image 1, ticks the item and stops the timer; resuming does the
    ' reverse. A run already in progress is not stopped, and its end re-enables the timer.
    If PauseWork Then
      PauseWork = False
      ChangeImage(0)
      Me.PauseToolStripMenuItem.Checked = False

      TimerSynchro.Enabled = True
    Else
      PauseWork = True
      ChangeImage(1)
      Me.PauseToolStripMenuItem.Checked = True

      TimerSynchro.Enabled = False
    End If
  End Sub

  Private Sub frmMain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    ' Any resize, including a restore from the taskbar, puts the form back to minimised.
    Me.WindowState = FormWindowState.Minimized
  End Sub

  ''' <summary>
  ''' A manual version check. The timer is held off during it and re-enabled at the end, unless
  ''' the program is paused.
  ''' </summary>
  Private Sub CheckNewVersionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckNewVersionToolStripMenuItem.Click
    TimerSynchro.Enabled = False

    IsWork = True
    NotifyMessage = ""

    Try
      IsError = False

      ChangeImage(2)

      PCH_Clear()
      PCH("Check new version", True, False)
      Application.DoEvents()
      ShowLog()

      dm1 = New SyncDM.DataImport.DatabaseImporter
      dm1.remoteConnectionString = MySQL_ConnectionString
      dm1.localConnectionString = SQL_ConnectionString

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      If dm1.Initialize Then
        ' IsReloadSyncDM is cleared before the checks and read after them, so only a value set
        ' during the checks leads to the reload branch, which first hides the tray icon.
        IsReloadSyncDM = False

        dm1.CheckNewVersionSyncDM()
        dm1.CheckNewVersionLoaderDM()
        dm1.CheckNewVersionOther()

        dm1.Dispose()

        If IsReloadSyncDM Then
          NotifyIconMain.Visible = False
          Application.DoEvents()

          dm1.ReloadSyncDM()
        End If
      Else
        IsError = True
        PCH(dm1.ErrorText, True, False)
        PCH("Error!", True, False)
      End If
    Catch ex As Exception
      PCH(ex.Message, True, False)
    End Try

    If IsError Then
      ChangeImage(3)
    Else
      If PauseWork = False Then
        ChangeImage(0)
      Else
        ChangeImage(1)
      End If
    End If

    IsWork = False
    If NotifyMessage.Length > 0 Then
      NotifyIconMain.ShowBalloonTip(5000, "SyncDM", NotifyMessage, ToolTipIcon.Info)
    End If

    Application.DoEvents()
    ShowLog()
    TimerSynchro.Enabled = Not PauseWork
  End Sub

  Private Sub NotifyIconMain_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIconMain.MouseDoubleClick
    If frmLog1 Is Nothing OrElse frmLog1.IsDisposed Then
      frmLog1 = New frmLog
    Else
      frmLog1.Activate()
    End If

    frmLog1.Show()
    frmLog1.WindowState = Windows.Forms.FormWindowState.Normal
    frmLog1.Focus()
    frmLog1.Activate()
  End Sub

  ''' <summary>
  ''' Center-only task: on a center machine it initialises an importer, shows the log and disposes
  ''' the importer, with the same start and finish steps as the manual handlers below.
  ''' </summary>
  Private Sub AutoRemoveOldOrders()
    TimerSynchro.Enabled = False

    IsWork = True
    NotifyMessage = ""

    If IsCenter = False Then
      PCH("AutoRemoveOldOrders. IsCenter = " & IIf(IsCenter, "True", "False"), True, False)
      Exit Sub
    End If

    Try
      ' Running a manual task un-pauses the program, so the task ends with the idle image and the
      ' timer resumes afterwards.
      If PauseWork Then
        PauseWork = False
        ChangeImage(0)
        Me.PauseToolStripMenuItem.Checked = False

        TimerSynchro.Enabled = True
      End If

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      PCH("Delete old orders on server.", True, False)
      Application.DoEvents()
      ShowLog()

      dm1 = New SyncDM.DataImport.DatabaseImporter
      dm1.remoteConnectionString = MySQL_ConnectionString
      dm1.localConnectionString = SQL_ConnectionString

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      If dm1.Initialize Then
        ShowLog()
        dm1.Dispose()
      Else
        IsError = True
        PCH(dm1.ErrorText, True, False)
        PCH("Error!", True, False)
      End If
    Catch ex As Exception
      PCH(ex.Message, True, False)
    End Try

    If IsError Then
      ChangeImage(3)
    Else
      If PauseWork = False Then
        ChangeImage(0)
      Else
        ChangeImage(1)
      End If
    End If

    IsWork = False
    If NotifyMessage.Length > 0 Then
      NotifyIconMain.ShowBalloonTip(5000, "SyncDM", NotifyMessage, ToolTipIcon.Info)
    End If

    Application.DoEvents()
    ShowLog()
    TimerSynchro.Enabled = True
  End Sub

  ''' <summary>
  ''' Center-only manual deletion of old internet documents; on other machines it logs IsCenter and
  ''' returns before building an importer.
  ''' </summary>
  Private Sub RemoveOldInternetOrdersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveOldInternetOrdersToolStripMenuItem.Click
    TimerSynchro.Enabled = False

    IsWork = True
    NotifyMessage = ""

    If IsCenter = False Then
      PCH("Remove old orders on Internet Server. IsCenter = " & IIf(IsCenter, "True", "False"), True, False)
      Exit Sub
    End If

    Try
      If PauseWork Then
        PauseWork = False
        ChangeImage(0)
        Me.PauseToolStripMenuItem.Checked = False

        TimerSynchro.Enabled = True
      End If

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      PCH("Remove old orders on Internet Server.", True, False)
      Application.DoEvents()
      ShowLog()

      dm1 = New SyncDM.DataImport.DatabaseImporter
      dm1.remoteConnectionString = MySQL_ConnectionString
      dm1.localConnectionString = SQL_ConnectionString

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      If dm1.Initialize Then
        dm1.DeleteOldInternetDoc()
        ShowLog()
        dm1.Dispose()
      Else
        IsError = True
        PCH(dm1.ErrorText, True, False)
        PCH("Error!", True, False)
      End If
    Catch ex As Exception
      PCH(ex.Message, True, False)
    End Try

    If IsError Then
      ChangeImage(3)
    Else
      If PauseWork = False Then
        ChangeImage(0)
      Else
        ChangeImage(1)
      End If
    End If

    IsWork = False
    If NotifyMessage.Length > 0 Then
      NotifyIconMain.ShowBalloonTip(5000, "SyncDM", NotifyMessage, ToolTipIcon.Info)
    End If

    Application.DoEvents()
    ShowLog()
    TimerSynchro.Enabled = True
  End Sub

  ''' <summary>
  ''' Center-only manual deletion of old local documents; on other machines it logs IsCenter and
  ''' returns before building an importer.
  ''' </summary>
  Private Sub RemoveOldLocalOrdersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveOldLocalOrdersToolStripMenuItem.Click
    TimerSynchro.Enabled = False

    IsWork = True
    NotifyMessage = ""

    If IsCenter = False Then
      PCH("Remove old orders on Local Server. IsCenter = " & IIf(IsCenter, "True", "False"), True, False)
      Exit Sub
    End If

    Try
      If PauseWork Then
        PauseWork = False
        ChangeImage(0)
        Me.PauseToolStripMenuItem.Checked = False

        TimerSynchro.Enabled = True
      End If

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      PCH("Remove old orders on Local Server.", True, False)
      Application.DoEvents()
      ShowLog()

      dm1 = New SyncDM.DataImport.DatabaseImporter
      dm1.remoteConnectionString = MySQL_ConnectionString
      dm1.localConnectionString = SQL_ConnectionString

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      If dm1.Initialize Then
        dm1.DeleteOldLocalDoc()
        ShowLog()

        dm1.Dispose()
      Else
        IsError = True
        PCH(dm1.ErrorText, True, False)
        PCH("Error!", True, False)
      End If
    Catch ex As Exception
      PCH(ex.Message, True, False)
    End Try

    If IsError Then
      ChangeImage(3)
    Else
      If PauseWork = False Then
        ChangeImage(0)
      Else
        ChangeImage(1)
      End If
    End If

    IsWork = False
    If NotifyMessage.Length > 0 Then
      NotifyIconMain.ShowBalloonTip(5000, "SyncDM", NotifyMessage, ToolTipIcon.Info)
    End If

    Application.DoEvents()
    ShowLog()
    TimerSynchro.Enabled = True
  End Sub

  ''' <summary>
  ''' Runs the full client check on demand, which the timed loop otherwise does only on runs 3, 103,
  ''' 203 and so on; unlike the removal items, it is not limited to IsCenter.
  ''' </summary>
  Private Sub SynchroClientsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SynchroClientsToolStripMenuItem.Click
    TimerSynchro.Enabled = False

    IsWork = True
    NotifyMessage = ""

    Try
      If PauseWork Then
        PauseWork = False
        ChangeImage(0)
        Me.PauseToolStripMenuItem.Checked = False

        TimerSynchro.Enabled = True
      End If

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      PCH("Synchro Clients FULL.", True, False)
      Application.DoEvents()
      ShowLog()

      dm1 = New SyncDM.DataImport.DatabaseImporter
      dm1.remoteConnectionString = MySQL_ConnectionString
      dm1.localConnectionString = SQL_ConnectionString

      IsError = False

      ChangeImage(2)

      PCH_Clear()
      If dm1.Initialize Then
        dm1.CheckClients_FULL()
        ShowLog()

        dm1.Dispose()
      Else
        IsError = True
        PCH(dm1.ErrorText, True, False)
        PCH("Error!", True, False)
      End If
    Catch ex As Exception
      PCH(ex.Message, True, False)
    End Try

    If IsError Then
      ChangeImage(3)
    Else
      If PauseWork = False Then
        ChangeImage(0)
      Else
        ChangeImage(1)
      End If
    End If

    IsWork = False
    If NotifyMessage.Length > 0 Then
      NotifyIconMain.ShowBalloonTip(5000, "SyncDM", NotifyMessage, ToolTipIcon.Info)
    End If

    Application.DoEvents()
    ShowLog()
    TimerSynchro.Enabled = True
  End Sub
End Class
