Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace FtpFileManager

  ''' <summary>
  ''' The program's FTP client for the update server: one control connection (RFC 959) kept open
  ''' between calls, and a passive data connection for each listing or download. An empty
  ''' RemoteUser logs in anonymously.
  ''' </summary>
  Public Class FTP
    Public PassiveMode As Boolean = True   ' transfers are always passive, the only mode the callers set
    Public RemoteHostFTPServer As String = ""
    Public RemoteUser As String = ""
    Public RemotePassword As String = ""
    Public RemotePath As String = ""
    Public RemotePort As Integer = 21
    Public FilesFTP() As String = New String() {}
    Public IsLoggedIn As Boolean

    Private clientSocket As TcpClient
    Private controlStream As NetworkStream
    Private controlReader As StreamReader
    Private replyCode As Integer
    Private replyText As String

    ''' <summary>
    ''' Drops any open connection, connects, logs in and changes to RemotePath. False when the server
    ''' refuses the login or the folder.
    ''' </summary>
    Public Function Login() As Boolean
      CheckCloseConnection()
      clientSocket = New TcpClient(RemoteHostFTPServer, RemotePort)
      controlStream = clientSocket.GetStream()
      controlReader = New StreamReader(controlStream, Encoding.UTF8)
      ReadReply()
      If replyCode <> 220 Then
        CheckCloseConnection()
        Return False
      End If

      SendCommand("USER " & If(RemoteUser = "", "anonymous", RemoteUser))
      If replyCode = 331 Then SendCommand("PASS " & If(RemoteUser = "" AndAlso RemotePassword = "", "anonymous@", RemotePassword))
      If replyCode <> 230 Then
        CheckCloseConnection()
        Return False
      End If

      If RemotePath <> "" Then
        SendCommand("CWD " & RemotePath)
        If replyCode <> 250 Then
          CheckCloseConnection()
          Return False
        End If
      End If

      SendCommand("TYPE I")
      IsLoggedIn = True
      Return True
    End Function

    ''' <summary>
    ''' The names in RemotePath that fit the mask (Like: "*" and "?"), newest version first.
    ''' </summary>
    Public Function GetFtpFileList(ByVal mask As String) As String()
      Dim Files As New List(Of String)

      CheckLogin()
      Using dataSocket As TcpClient = OpenDataConnection()
        SendCommand("NLST")
        If replyCode = 450 OrElse replyCode = 550 Then Return Files.ToArray() ' no files
        CheckReply(replyCode = 125 OrElse replyCode = 150)
        Using reader As New StreamReader(dataSocket.GetStream(), Encoding.UTF8)
          For Each Line As String In reader.ReadToEnd().Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If Line Like mask Then Files.Add(Line)
          Next
        End Using
      End Using
      ReadReply()
      CheckReply(replyCode = 226 OrElse replyCode = 250)

      Files.Sort()
      Files.Reverse()
      Return Files.ToArray()
    End Function

    ''' <summary>
    ''' Saves the remote file from RemotePath as localPath, creating its folder when missing.
    ''' </summary>
    Public Sub DownloadFile(ByVal remoteName As String, ByVal localPath As String)
      localPath = localPath.Replace("\"c, Path.DirectorySeparatorChar)
      CheckLogin()
      Using dataSocket As TcpClient = OpenDataConnection()
        SendCommand("RETR " & remoteName)
        CheckReply(replyCode = 125 OrElse replyCode = 150)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(localPath)))
        Using output As New FileStream(localPath, FileMode.Create)
          dataSocket.GetStream().CopyTo(output)
        End Using
      End Using
      ReadReply()
      CheckReply(replyCode = 226 OrElse replyCode = 250)
    End Sub

    Public Function GetFtpFileSize(ByVal remoteName As String) As Long
      CheckLogin()
      SendCommand("SIZE " & remoteName)
      CheckReply(replyCode = 213)
      Return CLng(replyText.Substring(4).Trim())
    End Function

    ''' <summary>
    ''' Says goodbye to the server and closes the connection.
    ''' </summary>
    Public Sub CloseConnection()
      If IsLoggedIn Then
        Try
          SendCommand("QUIT")
        Catch ex As Exception
        End Try
      End If
      CheckCloseConnection()
    End Sub

    ''' <summary>
    ''' Releases the socket if one is left, without a word to the server.
    ''' </summary>
    Public Sub CheckCloseConnection()
      IsLoggedIn = False
      If clientSocket IsNot Nothing Then clientSocket.Close()
      clientSocket = Nothing
      controlStream = Nothing
      controlReader = Nothing
    End Sub

    Private Sub CheckLogin()
      If Not IsLoggedIn AndAlso Not Login() Then
        Throw New IOException("FTP login to " & RemoteHostFTPServer & " failed: " & replyText)
      End If
    End Sub

    Private Sub CheckReply(ByVal IsOk As Boolean)
      If Not IsOk Then Throw New IOException("FTP: " & replyText)
    End Sub

    Private Sub SendCommand(ByVal Command As String)
      Dim Buffer() As Byte = Encoding.UTF8.GetBytes(Command & vbCrLf)
      controlStream.Write(Buffer, 0, Buffer.Length)
      ReadReply()
    End Sub

    ''' <summary>
    ''' Reads one reply, skipping the lines of a multi-line one ("123-" up to "123 ").
    ''' </summary>
    Private Sub ReadReply()
      Dim Line As String = controlReader.ReadLine()
      If Line Is Nothing Then Throw New IOException("FTP: the server closed the connection")
      Do While Line.Length < 4 OrElse Line.Chars(3) <> " "c OrElse Not IsNumeric(Left(Line, 3))
        Line = controlReader.ReadLine()
        If Line Is Nothing Then Throw New IOException("FTP: the server closed the connection")
      Loop
      replyText = Line
      replyCode = CInt(Left(Line, 3))
    End Sub

    ''' <summary>
    ''' PASV, then a connection to the address of its reply "227 ... (h1,h2,h3,h4,p1,p2)".
    ''' </summary>
    Private Function OpenDataConnection() As TcpClient
      SendCommand("PASV")
      CheckReply(replyCode = 227)
      Dim Parts() As String = replyText.Substring(replyText.IndexOf("("c) + 1).Split(")"c)(0).Split(","c)
      Return New TcpClient(String.Join(".", Parts, 0, 4), CInt(Parts(4)) * 256 + CInt(Parts(5)))
    End Function

  End Class

End Namespace
