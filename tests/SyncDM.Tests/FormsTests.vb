''' <summary>
''' Drives frmMain's menu items from the tests. The modal password dialog is answered through
''' AnswerDialogs, queued before the click that opens it. The tests check that settings open only
''' for the right password, that Save feeds SynchroTimeM and the timer, and that About shows the
''' assembly version.
''' </summary>
Public Class FormsTests

  ''' <summary>
  ''' Fills the password box and clicks OK on the dialog handed over by AnswerDialogs.
  ''' </summary>
  Private Shared Sub EnterPassword(ByVal Dialog As Form, ByVal Password As String)
    Dim input As SyncDM.frmInputPassword = CType(Dialog, SyncDM.frmInputPassword)
    input.txtPassword.Text = Password
    input.btnOK.PerformClick()
  End Sub

  <Fact>
  Public Sub SettingsOpenOnlyForTheSettingsPasswordAndSaveWhatProcSetupReads()
    WriteSettings("SynchroTimeM=5")
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      ' Queued before the click, because the click blocks inside the dialog's modal loop: the
      ' wrong password first, then closing the next modal form.
      AnswerDialogs(Sub(f) EnterPassword(f, "wrong"), Sub(f) f.Close())
      form.SettingsToolStripMenuItem.PerformClick()
      Assert.Empty(Application.OpenForms.OfType(Of SyncDM.frmSettings)())
      Assert.Contains("Settings password not correct!", LogText())

      AnswerDialogs(Sub(f) EnterPassword(f, "<settings-password>"))
      form.SettingsToolStripMenuItem.PerformClick()
      Dim settings As SyncDM.frmSettings = SyncDM.frmSettings1
      Assert.True(settings.Visible)
      settings.PanelSettings.Controls("SynchroTimeM").Text = "9"
      settings.btnSave.PerformClick()
      Assert.Equal(9, SyncDM.SynchroTimeM)
      ' Nine minutes in milliseconds is 540000: the saved value reaches both SynchroTimeM and the
      ' timer's interval.
      Assert.Equal(9 * 60000, form.TimerSynchro.Interval)
      Assert.True(settings.IsDisposed)
    Finally
      form.Dispose()
    End Try
  End Sub

  <Fact>
  Public Sub AboutShowsTheVersion()
    WriteSettings()
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      form.AboutToolStripMenuItem.PerformClick()
      Assert.True(SyncDM.frmAbout1.Visible)
      Assert.Equal("Version " & GetType(SyncDM.frmMain).Assembly.GetName().Version.ToString, SyncDM.frmAbout1.lblVersion.Text)
    Finally
      SyncDM.frmAbout1?.Dispose()
      form.Dispose()
    End Try
  End Sub

End Class
