''' <summary>
''' Asks for the settings password. ShowDialog returns OK on OK; the caller compares the text.
''' </summary>
Public Class frmInputPassword

End Class
