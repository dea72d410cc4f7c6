' The SQL Server stand-in: one TDS 7.4 client connection (packets, PRELOGIN, LOGIN7, SQLBatch, RPC), served on its own thread.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class TdsConnection
  Private Shared LastSpid As Integer = 50
  Private ReadOnly client As TcpClient
  Private ReadOnly stream As NetworkStream
  Private ReadOnly mariaServer As String
  Private ReadOnly mariaPort As Integer
  Private ReadOnly spid As Integer
  Private session As TSqlSession
  Private database As String
  Private packetSize As Integer = 4096

  Public Sub New(ByVal Client As TcpClient, ByVal MariaServer As String, ByVal MariaPort As Integer)
    Me.client = Client
    stream = Client.GetStream()
    Me.mariaServer = MariaServer
    Me.mariaPort = MariaPort
    spid = Threading.Interlocked.Increment(LastSpid)
  End Sub

  ''' <summary>Answers the client's messages until it closes the socket.</summary>
  Public Sub Serve()
    Try
      Do
        Dim type, status As Integer
        Dim data = ReadMessage(type, status)
        If data Is Nothing Then Exit Do
        If (status And &H18) <> 0 AndAlso session IsNot Nothing Then session.Reset() ' RESETCONNECTION(_SKIPTRAN)
        Select Case type
          Case &H12 ' PRELOGIN
            Send(PreloginAnswer())
          Case &H10 ' LOGIN7
            If Not Login(data) Then Exit Do
          Case 1 ' SQLBatch: ALL_HEADERS, then the text
            Dim skip = BitConverter.ToInt32(data, 0)
            Execute(Encoding.Unicode.GetString(data, skip, data.Length - skip), New List(Of TSqlParameter), False)
          Case 3 ' RPC: sp_executesql with its parameters
            Dim parameters As New List(Of TSqlParameter)
            Dim text As String = Nothing, failure As Exception = Nothing
            Try
              text = TdsTokens.ReadRpc(data, parameters)
            Catch ex As Exception
              failure = ex
            End Try
            Execute(text, parameters, True, failure)
          Case 6 ' attention: the answers are sent whole, so there is nothing left to cancel
            Send(Tokens(Sub(w) TdsTokens.Done(w, &HFD, &H20, 0, 0)))
          Case Else ' transaction manager requests (14) and the rest: plain DONE
            Send(Tokens(Sub(w) TdsTokens.Done(w, &HFD, 0, 0, 0)))
        End Select
      Loop
    Catch ex As IOException ' the client went away
    Catch ex As Exception
      Console.Error.WriteLine("connection " & spid & ": " & ex.ToString())
    Finally
      If session IsNot Nothing Then session.Dispose()
      client.Close()
    End Try
  End Sub

  ''' <summary>Reads the packets of one message; Nothing when the socket closed.</summary>
  Private Function ReadMessage(ByRef Type As Integer, ByRef Status As Integer) As Byte()
    Dim message As New MemoryStream
    Dim header(7) As Byte
    Do
      If Not ReadFully(header, 8) Then Return Nothing
      Type = header(0)
      If message.Length = 0 Then Status = header(1)
      Dim body((header(2) * 256 + header(3)) - 9) As Byte
      If Not ReadFully(body, body.Length) Then Return Nothing
      message.Write(body, 0, body.Length)
    Loop Until (header(1) And 1) = 1 ' EOM
    Return message.ToArray()
  End Function

  Private Function ReadFully(ByVal Buffer As Byte(), ByVal Count As Integer) As Boolean
    Dim got = 0
    While got < Count
      Dim n = stream.Read(Buffer, got, Count - got)
      If n = 0 Then Return False
      got += n
    End While
    Return True
  End Function

  ''' <summary>Sends a tabular result (type 4) in packets of the negotiated size, the last one with EOM.</summary>
  Private Sub Send(ByVal Payload As Byte())
    Dim pos = 0, id = 1
    Do
      Dim n = Math.Min(packetSize - 8, Payload.Length - pos)
      Dim packet(n + 7) As Byte
      packet(0) = 4
      packet(1) = If(pos + n >= Payload.Length, 1, 0)
      packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And 255)
      packet(4) = CByte(spid >> 8) : packet(5) = CByte(spid And 255)
      packet(6) = CByte(id And 255)
      Buffer.BlockCopy(Payload, pos, packet, 8, n)
      stream.Write(packet, 0, packet.Length)
      pos += n : id += 1
    Loop While pos < Payload.Length
  End Sub

  Private Shared Function Tokens(ByVal Write As Action(Of BinaryWriter)) As Byte()
    Dim ms As New MemoryStream
    Using w As New BinaryWriter(ms)
      Write(w)
    End Using
    Return ms.ToArray()
  End Function

  ''' <summary>VERSION, ENCRYPTION = not supported, INSTOPT, THREADID (empty), MARS off.</summary>
  Private Shared Function PreloginAnswer() As Byte()
    Dim options = {New Byte() {0, 13, 0, 15, &HA0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
    Dim ms As New MemoryStream
    Dim offset = options.Length * 5 + 1
    For Each o In options
      ms.Write({o(0), CByte(offset >> 8), CByte(offset And 255), 0, CByte(o.Length - 1)}, 0, 5)
      offset += o.Length - 1
    Next
    ms.WriteByte(&HFF)
    For Each o In options
      ms.Write(o, 1, o.Length - 1)
    Next
    Return ms.ToArray()
  End Function

  ''' <summary>Opens the session with LOGIN7's user, password and database; False (after an ERROR) on a failed login.</summary>
  Private Function Login(ByVal Data As Byte()) As Boolean
    Dim text = Function(at As Integer) Encoding.Unicode.GetString(Data, BitConverter.ToUInt16(Data, at), 2 * BitConverter.ToUInt16(Data, at + 2))
    Dim pw = Data.Skip(BitConverter.ToUInt16(Data, 44)).Take(2 * BitConverter.ToUInt16(Data, 46)).Select(Function(b) CByte((((b Xor &HA5) << 4) And &HF0) Or ((b Xor &HA5) >> 4))).ToArray()
    Dim user = text(40)
    Try
      session = New TSqlSession(mariaServer, mariaPort, user, Encoding.Unicode.GetString(pw), text(68))
    Catch ex As Exception
      Dim number = If(TypeOf ex Is TSqlError, CType(ex, TSqlError).Number, 18456)
      Send(Tokens(Sub(w)
                    TdsTokens.ErrorToken(w, number, 14, ex.Message)
                    TdsTokens.Done(w, &HFD, 2, 0, 0)
                  End Sub))
      Return False
    End Try
    Dim requested = BitConverter.ToInt32(Data, 8)
    Dim oldSize = packetSize
    If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
    database = session.Database
    Send(Tokens(Sub(w)
                  TdsTokens.EnvChange(w, 1, database, "master")
                  TdsTokens.EnvCollation(w)
                  TdsTokens.LoginAck(w)
                  TdsTokens.EnvChange(w, 4, CStr(packetSize), CStr(oldSize))
                  TdsTokens.Done(w, &HFD, 0, 0, 0)
                End Sub))
    Return True
  End Function

  ''' <summary>Runs a batch on the session and sends its answers; an error (or a Failure in reading the request) ends them.</summary>
  Private Sub Execute(ByVal Text As String, ByVal Parameters As List(Of TSqlParameter), ByVal Rpc As Boolean, Optional ByVal Failure As Exception = Nothing)
    Dim results As New List(Of TSqlResult)
    If Failure Is Nothing Then
      Try
        results = session.Run(Text, Parameters)
      Catch ex As TSqlError
        results = ex.Results
        Failure = ex
      Catch ex As Exception
        Failure = ex
      End Try
    End If
    Send(Tokens(Sub(w)
                  If session.Database <> database Then
                    TdsTokens.EnvChange(w, 1, session.Database, database)
                    database = session.Database
                  End If
                  TdsTokens.Results(w, results, Rpc, Failure)
                End Sub))
  End Sub
End Class
