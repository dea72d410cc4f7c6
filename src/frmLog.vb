''' <summary>
''' The log window: the text PCH keeps in TextMessage, scrolled to its end.
''' </summary>
Public Class frmLog

  Public Sub ShowMess()
    txtLog.Text = TextMessage
    txtLog.SelectionStart = txtLog.TextLength
    txtLog.ScrollToCaret()
  End Sub

  Private Sub frmLog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ShowMess()
  End Sub
End Class
