' Temporary: replaced by the real forms.
Public Class frmLog
  Inherits Form
  Public Sub ShowMess()
  End Sub
End Class
Public Class frmSettings
  Inherits Form
End Class
Public Class frmAbout
  Inherits Form
End Class
Public Class frmInputPassword
  Inherits Form
  Public txtPassword As New TextBox
End Class
