''' <summary>
''' The settings procSetup reads, each shown under its own name with procSetup's default. Save
''' writes them back and runs procSetup, so the program takes them at once.
''' </summary>
Public Class frmSettings
  ' Name and default of each text setting.
  Private ReadOnly TextSettings(,) As String = {{"MSServerName", ""}, {"MSLogin", "dm_user"}, {"MSPassword", "<password>"}, {"MSBaseName", "DeliveryMaster"}, _
    {"MyServerName", ""}, {"MyLogin", ""}, {"MyPassword", ""}, {"MyBaseName", ""}, {"Branch", "0"}, {"SynchroTimeM", "1"}, {"CheckNewVersionM", "60"}, _
    {"FTP_Server", "dm-web.example"}, {"FTP_Dir", ""}, {"CopyMasterBaseName", "CopyMaster"}, {"PathSynchroCM", "*"}}
  ' Name and default of each flag; "1" is on, "0" off.
  Private ReadOnly FlagSettings(,) As String = {{"IsIntegratedSecurity", "0"}, {"FullMessage", "0"}, {"IsUpdateSynchronizationStatusWEB", "1"}, _
    {"IsDownloadOtherBranchFiles", "0"}, {"IsNoChangeImage", "0"}, {"IsImportClientsFromCM", "0"}, {"IsExportArchitectToWeb", "0"}, {"IsRestartSynchroCM", "0"}}

  ''' <summary>
  ''' Builds a label and text box for each text setting, then a check box for each flag, stacked
  ''' down the panel; every box is named after its setting so btnSave_Click can write it back by
  ''' that name.
  ''' </summary>
  Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim i As Integer
    Dim y As Integer = 8
    ' Text rows sit 24 pixels apart from y = 8, so the 15 text settings bring y to 368 before the
    ' flags begin.
    For i = 0 To TextSettings.GetUpperBound(0)
      PanelSettings.Controls.Add(New Label With {.Text = TextSettings(i, 0), .Location = New Point(8, y + 3), .AutoSize = True})
      PanelSettings.Controls.Add(New TextBox With {.Name = TextSettings(i, 0), .Text = CommonNET.GetParamINI(TextSettings(i, 0), TextSettings(i, 1)), .Location = New Point(200, y), .Width = 260})
      y += 24
    Next
    For i = 0 To FlagSettings.GetUpperBound(0)
      PanelSettings.Controls.Add(New CheckBox With {.Name = FlagSettings(i, 0), .Text = FlagSettings(i, 0), .Checked = (CommonNET.GetParamINI(FlagSettings(i, 0), FlagSettings(i, 1)) = "1"), .Location = New Point(8, y), .AutoSize = True})
      y += 22
    Next
    ' The 8 flags at 22 pixels take y to 544, so the client area becomes 584 high, leaving 40
    ' pixels below the last row.
    Me.ClientSize = New Size(Me.ClientSize.Width, y + 40)
  End Sub

  Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
    For Each c As Control In PanelSettings.Controls
      ' Labels are neither type and are skipped; a box's Name is its setting key.
      If TypeOf c Is TextBox Then CommonNET.SetParamINI(c.Name, c.Text)
      If TypeOf c Is CheckBox Then CommonNET.SetParamINI(c.Name, IIf(CType(c, CheckBox).Checked, "1", "0"))
    Next
    procSetup()
    ' Set after procSetup so it uses the new SynchroTimeM; minutes become milliseconds, 1 giving
    ' 60000.
    frmMain.TimerSynchro.Interval = SynchroTimeM * 60000
    Me.Close()
  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    Me.Close()
  End Sub
End Class
