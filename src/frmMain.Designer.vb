<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
  Inherits System.Windows.Forms.Form

  'Форма переопределяет dispose для очистки списка компонентов.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Является обязательной для конструктора форм Windows Forms
  Private components As System.ComponentModel.IContainer

  'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
  'Для ее изменения используйте конструктор форм Windows Form.  
  'Не изменяйте ее в редакторе исходного кода.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
    Me.ContextMenuStripMain = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.LogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.SynchroNowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.CheckNewVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.RemoveOldLocalOrdersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.RemoveOldInternetOrdersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.SynchroClientsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.PauseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.NotifyIconMain = New System.Windows.Forms.NotifyIcon(Me.components)
    Me.ImageListMain = New System.Windows.Forms.ImageList(Me.components)
    Me.TimerSynchro = New System.Windows.Forms.Timer(Me.components)
    Me.ContextMenuStripMain.SuspendLayout()
    Me.SuspendLayout()
    '
    'ContextMenuStripMain
    '
    Me.ContextMenuStripMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LogToolStripMenuItem, Me.SynchroNowToolStripMenuItem, Me.CheckNewVersionToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.RemoveOldLocalOrdersToolStripMenuItem, Me.RemoveOldInternetOrdersToolStripMenuItem, Me.SynchroClientsToolStripMenuItem, Me.AboutToolStripMenuItem, Me.PauseToolStripMenuItem, Me.ExitToolStripMenuItem})
    Me.ContextMenuStripMain.Name = "ContextMenuStripMain"
    Me.ContextMenuStripMain.Size = New System.Drawing.Size(250, 224)
    '
    'LogToolStripMenuItem
    '
    Me.LogToolStripMenuItem.Name = "LogToolStripMenuItem"
    Me.LogToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.LogToolStripMenuItem.Text = "Log"
    '
    'SynchroNowToolStripMenuItem
    '
    Me.SynchroNowToolStripMenuItem.Name = "SynchroNowToolStripMenuItem"
    Me.SynchroNowToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.SynchroNowToolStripMenuItem.Text = "Synchro Now"
    '
    'CheckNewVersionToolStripMenuItem
    '
    Me.CheckNewVersionToolStripMenuItem.Name = "CheckNewVersionToolStripMenuItem"
    Me.CheckNewVersionToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.CheckNewVersionToolStripMenuItem.Text = "Check new version"
    '
    'SettingsToolStripMenuItem
    '
    Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
    Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.SettingsToolStripMenuItem.Text = "Settings"
    '
    'RemoveOldLocalOrdersToolStripMenuItem
    '
    Me.RemoveOldLocalOrdersToolStripMenuItem.Name = "RemoveOldLocalOrdersToolStripMenuItem"
    Me.RemoveOldLocalOrdersToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.RemoveOldLocalOrdersToolStripMenuItem.Text = "Remove orders on Local Server"
    '
    'RemoveOldInternetOrdersToolStripMenuItem
    '
    Me.RemoveOldInternetOrdersToolStripMenuItem.Name = "RemoveOldInternetOrdersToolStripMenuItem"
    Me.RemoveOldInternetOrdersToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.RemoveOldInternetOrdersToolStripMenuItem.Text = "Remove orders on Internet Server"
    '
    'SynchroClientsToolStripMenuItem
    '
    Me.SynchroClientsToolStripMenuItem.Name = "SynchroClientsToolStripMenuItem"
    Me.SynchroClientsToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.SynchroClientsToolStripMenuItem.Text = "Synchro Clients"
    '
    'AboutToolStripMenuItem
    '
    Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
    Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.AboutToolStripMenuItem.Text = "About"
    '
    'PauseToolStripMenuItem
    '
    Me.PauseToolStripMenuItem.CheckOnClick = True
    Me.PauseToolStripMenuItem.Name = "PauseToolStripMenuItem"
    Me.PauseToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.PauseToolStripMenuItem.Text = "Pause"
    '
    'ExitToolStripMenuItem
    '
    Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
    Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(249, 22)
    Me.ExitToolStripMenuItem.Text = "Exit"
    '
    'NotifyIconMain
    '
    Me.NotifyIconMain.BalloonTipText = "SyncDM is running"
    Me.NotifyIconMain.BalloonTipTitle = "SyncDM"
    Me.NotifyIconMain.ContextMenuStrip = Me.ContextMenuStripMain
    Me.NotifyIconMain.Icon = CType(resources.GetObject("NotifyIconMain.Icon"), System.Drawing.Icon)
    Me.NotifyIconMain.Text = "SyncDM is running"
    Me.NotifyIconMain.Visible = True
    '
    'ImageListMain
    '
    Me.ImageListMain.ImageStream = CType(resources.GetObject("ImageListMain.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageListMain.TransparentColor = System.Drawing.Color.Transparent
    Me.ImageListMain.Images.SetKeyName(0, "_a1.ico")
    Me.ImageListMain.Images.SetKeyName(1, "_w.ico")
    Me.ImageListMain.Images.SetKeyName(2, "_r.ico")
    Me.ImageListMain.Images.SetKeyName(3, "_No.ico")
    Me.ImageListMain.Images.SetKeyName(4, "_a1.ico")
    Me.ImageListMain.Images.SetKeyName(5, "_a.ico")
    Me.ImageListMain.Images.SetKeyName(6, "_a.ico")
    '
    'TimerSynchro
    '
    Me.TimerSynchro.Interval = 60000
    '
    'frmMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(257, 135)
    Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MaximizeBox = False
    Me.Name = "frmMain"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.Text = "SyncDM"
    Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
    Me.ContextMenuStripMain.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents ContextMenuStripMain As System.Windows.Forms.ContextMenuStrip
  Friend WithEvents NotifyIconMain As System.Windows.Forms.NotifyIcon
  Friend WithEvents ImageListMain As System.Windows.Forms.ImageList
  Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents LogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents SynchroNowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents TimerSynchro As System.Windows.Forms.Timer
  Friend WithEvents PauseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents CheckNewVersionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents RemoveOldInternetOrdersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents RemoveOldLocalOrdersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents SynchroClientsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
