' The SQL Server stand-in: a TDS listener whose connections run T-SQL on MariaDB, or --exec to load a T-SQL file.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
  ''' <summary>
  ''' mono SqlServerStandIn.exe [--listen 127.0.0.1:1433] [--mariadb 127.0.0.1:3306]
  ''' mono SqlServerStandIn.exe --exec FILE --user U --password P --database D [--mariadb host:port]
  ''' </summary>
  Function Main(ByVal args As String()) As Integer
    Dim opt As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    opt("--listen") = "127.0.0.1:1433" : opt("--mariadb") = "127.0.0.1:3306"
    For i = 0 To args.Length - 2 Step 2
      opt(args(i)) = args(i + 1)
    Next
    Dim maria = opt("--mariadb").Split(":"c)
    If opt.ContainsKey("--exec") Then
      Return Exec(opt("--exec"), maria(0), CInt(maria(1)), opt("--user"), opt("--password"), opt("--database"))
    End If

    Dim listen = opt("--listen").Split(":"c)
    Dim listener As New TcpListener(IPAddress.Parse(listen(0)), CInt(listen(1)))
    listener.Start()
    Console.WriteLine("SQL Server stand-in listening on " & opt("--listen") & ", MariaDB at " & opt("--mariadb"))
    Do
      Dim conn As New TdsConnection(listener.AcceptTcpClient(), maria(0), CInt(maria(1)))
      Dim t As New Thread(AddressOf conn.Serve)
      t.IsBackground = True
      t.Start()
    Loop
  End Function

  ''' <summary>Runs a T-SQL file batch by batch (batches end at lines holding only GO); stops at the first error.</summary>
  Function Exec(ByVal File As String, ByVal Server As String, ByVal Port As Integer, ByVal User As String, ByVal Password As String, ByVal Database As String) As Integer
    Dim batches = Regex.Split(IO.File.ReadAllText(File), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
    Try
      Using session As New TSqlSession(Server, Port, User, Password, Database)
        For i = 0 To batches.Length - 1
          If batches(i).Trim() = "" Then Continue For
          Try
            session.Run(batches(i), New List(Of TSqlParameter))
          Catch ex As Exception
            Dim number = If(TypeOf ex Is TSqlError, CType(ex, TSqlError).Number, 50000)
            Console.Error.WriteLine(File & ", batch " & (i + 1) & ": error " & number & ": " & ex.Message)
            Console.Error.WriteLine(Left(batches(i).Trim(), 500))
            Return 1
          End Try
        Next
      End Using
    Catch ex As Exception
      Console.Error.WriteLine(File & ": " & ex.Message)
      Return 1
    End Try
    Return 0
  End Function
End Module
