' Temporary: replaced by the real FTP client.
Namespace FtpFileManager
  Public Class FTP
    Public PassiveMode As Boolean
    Public RemoteHostFTPServer, RemoteUser, RemotePassword, RemotePath As String
    Public RemotePort As Integer
    Public FilesFTP() As String
    Public flag_bool As Boolean
    Public Function Login() As Boolean
      Return False
    End Function
    Public Function GetFtpFileList(ByVal mask As String) As String()
      Return New String() {}
    End Function
    Public Sub DownloadFile(ByVal a As String, ByVal b As String)
    End Sub
    Public Function GetFtpFileSize(ByVal a As String) As Long
      Return 0
    End Function
    Public Sub CloseConnection()
    End Sub
    Public Sub CheckCloseConnection()
    End Sub
  End Class
End Namespace
