Imports MySql.Data.MySqlClient
Imports SyncDM.DataImport

''' <summary>
''' What the tests share: a settings file that points SyncDM at this machine's servers, and rows
''' seeded and read straight on MariaDB, which holds the tests' own web database and the databases
''' behind the SQL Server stand-in, apart from the ones a user's run works on.
''' </summary>
Public Module TestEnv

  ''' <summary>The tests' databases, made and loaded with the schemas by scripts/test.sh.</summary>
  Public Const WebBase As String = "dm_web_test", LocalBase As String = "DeliveryMasterTest", CopyMasterBase As String = "CopyMasterTest"

  ''' <summary>The folder the update server's stand-in serves as the code's update path.</summary>
  Public Const UpdateFolder As String = "/tmp/syncdm-ftp/synchrocm_ftp2/updates.example/htdocs/software/SyncDM/"

  ''' <summary>MariaDB's and the SQL Server stand-in's ports, when not 3306 and 1433.</summary>
  Private ReadOnly MariaPort As String = Environment.GetEnvironmentVariable("SYNCDM_MARIADB_PORT")
  Private ReadOnly SqlPort As String = Environment.GetEnvironmentVariable("SYNCDM_SQL_PORT")

  Public ReadOnly BaseSettings As String() = {
    "MSServerName=127.0.0.1" & If(SqlPort Is Nothing, "", "," & SqlPort), "MSLogin=dm_user", "MSPassword=dm_pass", "MSBaseName=" & LocalBase, "CopyMasterBaseName=" & CopyMasterBase,
    "MyServerName=127.0.0.1" & If(MariaPort Is Nothing, "", ";Port=" & MariaPort), "MyLogin=dm_web", "MyPassword=dm_web_pass", "MyBaseName=" & WebBase,
    "SynchroTimeM=5", "PathSynchroCM=", "IsRestartSynchroCM=0", "IsUpdateSynchronizationStatusWEB=1"}

  ''' <summary>
  ''' A fresh settings file holding BaseSettings, then each "Name=Value" given.
  ''' </summary>
  Public Sub WriteSettings(ParamArray Values As String())
    SyncDM.PathAppData = Nothing
    Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SyncDM")
    Directory.CreateDirectory(dir)
    File.Delete(Path.Combine(dir, "SyncDM.xml"))
    For Each pair In BaseSettings.Concat(Values)
      Dim i As Integer = pair.IndexOf("="c)
      SyncDM.CommonNET.SetParamINI(pair.Substring(0, i), pair.Substring(i + 1))
    Next
  End Sub

  ''' <summary>WriteSettings, then procSetup run on them as the start runs it.</summary>
  Public Sub UseSettings(ParamArray Values As String())
    WriteSettings(Values)
    SyncDM.procSetup()
  End Sub

  Public Function Query(ByVal Database As String, ByVal Sql As String, ParamArray Args As Object()) As DataTable
    Using con As New MySqlConnection("Server=127.0.0.1;Port=" & If(MariaPort, "3306") & ";Uid=dm_user;Pwd=dm_pass;SslMode=None;Database=" & Database)
      con.Open()
      Using cmd As New MySqlCommand(Sql, con)
        For i As Integer = 0 To Args.Length - 1
          cmd.Parameters.AddWithValue("@p" & i, Args(i))
        Next
        Dim t As New DataTable
        t.Load(cmd.ExecuteReader())
        Return t
      End Using
    End Using
  End Function

  Public Function Scalar(ByVal Database As String, ByVal Sql As String, ParamArray Args As Object()) As Object
    Dim t As DataTable = Query(Database, Sql, Args)
    Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
  End Function

  Public Sub Web(ByVal Sql As String, ParamArray Args As Object())
    Query(WebBase, Sql, Args)
  End Sub

  Public Sub Local(ByVal Sql As String, ParamArray Args As Object())
    Query(LocalBase, Sql, Args)
  End Sub

  ''' <summary>A value of the local GlobalSettings, where SyncDM keeps its marks.</summary>
  Public Function LocalParam(ByVal Name As String) As String
    Return CStr(Scalar(LocalBase, "SELECT Value FROM GlobalSettings WHERE Name = @p0", Name))
  End Function

  ''' <summary>
  ''' Empties every table of the three databases and makes again, through the SQL Server stand-in, the
  ''' schema's local triggers that a DISABLE TRIGGER dropped; then makes this installation the given
  ''' branch (its CurrentBranchID in GlobalSettings), with branch 1 as the center in TblBranches.
  ''' </summary>
  Public Sub ResetDatabases(Optional ByVal Branch As Integer = 2)
    For Each db In {WebBase, LocalBase, CopyMasterBase}
      For Each r As DataRow In Query(db, "SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = @p0 AND TABLE_TYPE = 'BASE TABLE'", db).Rows
        Query(db, "TRUNCATE TABLE `" & CStr(r(0)) & "`")
      Next
    Next
    Dim schema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../src/Schema/LocalDatabases.sql"))
    For Each batch In Regex.Split(schema, "^GO\r?$", RegexOptions.Multiline)
      Dim m As Match = Regex.Match(batch, "CREATE TRIGGER (\w+)")
      If m.Success AndAlso CLng(Scalar(LocalBase, "SELECT COUNT(*) FROM information_schema.TRIGGERS WHERE TRIGGER_SCHEMA = @p0 AND TRIGGER_NAME = @p1", LocalBase, m.Groups(1).Value)) = 0 Then
        Using con As New SqlClient.SqlConnection("Data Source=127.0.0.1," & If(SqlPort, "1433") & ";Initial Catalog=" & LocalBase & ";User ID=dm_user;Password=dm_pass")
          con.Open()
          Call New SqlClient.SqlCommand(batch, con).ExecuteNonQuery()
        End Using
      End If
    Next
    Web("INSERT INTO TblBranches (Id, IsCentral) VALUES (1, 1), (2, 0), (3, 0)")
    Local("INSERT INTO GlobalSettings (Name, Value, Modified) VALUES ('CurrentBranchID', @p0, NOW())", Branch.ToString)
  End Sub

  ''' <summary>
  ''' A DatabaseImporter joined as frmMain.Synchro joins it, with the connection strings procSetup
  ''' built, and initialised.
  ''' </summary>
  Public Function InitializedImporter() As DatabaseImporter
    Dim dm As New DatabaseImporter
    dm.remoteConnectionString = SyncDM.MySQL_ConnectionString
    dm.localConnectionString = SyncDM.SQL_ConnectionString
    Assert.True(dm.Initialize(), dm.ErrorText)
    Return dm
  End Function

  Public Function LogText() As String
    Return File.ReadAllText(SyncDM.PathAppData & "SyncDM_LogNum1.txt")
  End Function

  Private Class StartProbe
    Inherits SyncDM.My.MyApplication
    Public Function CreateMainForm() As SyncDM.frmMain
      OnCreateMainForm()
      Return CType(MainForm, SyncDM.frmMain)
    End Function
  End Class

  ''' <summary>
  ''' The main form made as the start makes it (My.Application's OnCreateMainForm) and shown, so
  ''' frmMain_Load has run; log file 1 is emptied first, so LogText holds only this test's lines.
  ''' </summary>
  Public Function StartMainForm() As SyncDM.frmMain
    File.Delete(SyncDM.PathAppData & "SyncDM_LogNum1.txt")
    Dim form As SyncDM.frmMain = New StartProbe().CreateMainForm()
    form.Show()
    Return form
  End Function

  ''' <summary>
  ''' Answers the next modal dialogs in turn: a timer started before the click that opens them ticks
  ''' inside their modal loops and hands each new one (an open form with Modal set) to its answer.
  ''' </summary>
  Public Sub AnswerDialogs(ParamArray Answers As Action(Of Form)())
    Dim pending As New Queue(Of Action(Of Form))(Answers)
    Dim answered As New List(Of Form)
    Dim t As New System.Windows.Forms.Timer With {.Interval = 50}
    AddHandler t.Tick, Sub()
                         Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal AndAlso Not answered.Contains(x))
                         If f Is Nothing Then Return
                         answered.Add(f)
                         If pending.Count = 1 Then t.Dispose()
                         pending.Dequeue()(f)
                       End Sub
    t.Start()
  End Sub

  ''' <summary>
  ''' A web database named as MyBaseName names it (such as cyrovik_cm), made from
  ''' src/Schema/WebDatabase.sql when missing, then emptied, with the branches of ResetDatabases.
  ''' </summary>
  Public Sub ResetWebDatabase(ByVal Name As String)
    Query(WebBase, "CREATE DATABASE IF NOT EXISTS `" & Name & "`")
    Query(Name, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../src/Schema/WebDatabase.sql")))
    For Each r As DataRow In Query(Name, "SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = @p0", Name).Rows
      Query(Name, "TRUNCATE TABLE `" & CStr(r(0)) & "`")
    Next
    Query(Name, "INSERT INTO TblBranches (Id, IsCentral) VALUES (1, 1), (2, 0), (3, 0)")
  End Sub

End Module
