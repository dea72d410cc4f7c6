''' <summary>
''' Tests of client synchronization between the web database, the local DeliveryMaster and
''' CopyMaster. They cover CheckClients at a branch (2) and at the center (1), CheckClients_FULL at
''' the center, and the full sync that a branch starts from the main form's menu. The helpers insert
''' client rows through parameterized Query calls and read them back as space-joined lines ordered
''' by ID. The branch tests check the local table, while the center tests check what reached the
''' web. Each test seeds both sides, runs the job, checks that ErrorText stayed empty where it has
''' an importer, and then compares rows and the stored checkpoint.
''' </summary>
Public Class ClientTests

  ''' <summary>A client row on the web (dm_web) or the local DeliveryMaster, with empty texts.</summary>
  Private Sub Client(ByVal Db As String, ByVal ID As Integer, ByVal Name As String, ByVal ClientNum As Integer, ByVal ModifDate As String, ByVal Visible As Integer, Optional ByVal UpdateDate As String = Nothing)
    ' The arguments fill @p0 to @p5 in order. A Nothing UpdateDate becomes NOW(), which counts as
    ' changed after any past checkpoint; passing an earlier date, as for web client 3 below, keeps
    ' the row out of CheckClients.
    Query(Db, "INSERT INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, ClientNum, ModifDate, IsVisible, UpdateDate) " &
              "VALUES (@p0, @p1, 1, '', '', '', '', '', '', '', '', @p2, @p3, @p4, IFNULL(@p5, NOW()))", ID, Name, ClientNum, ModifDate, Visible, UpdateDate)
  End Sub

  ''' <summary>A client of the CopyMaster database.</summary>
  Private Sub CMClient(ByVal ClientNum As Integer, ByVal Name As String, ByVal ModifDate As String)
    ' @p2 is used twice, so each CopyMaster client's StartDate equals its ModifDate.
    Query(CopyMasterBase, "INSERT INTO Clients (ClientNum, ClientName, Boss, Telephone, City, Street, IndexCode, Fax, Email, ModifDate, IdentityNumber, IdentityNumberAdd, StartDate) VALUES (@p0, @p1, '', '', '', '', '', '', '', @p2, 0, 0, @p2)", ClientNum, Name, ModifDate)
  End Sub

  ''' <summary>ID, name, ModifDate and IsVisible of each client, as "1 name 2024-01-01 10:00:00 1", by ID.</summary>
  Private Function Clients(ByVal Db As String) As String()
    ' A NULL ModifDate is skipped by CONCAT_WS, which is why client 7 reads "7 local 7 1".
    Return Query(Db, "SELECT CONCAT_WS(' ', ID, ClientName, ModifDate, IsVisible) FROM Clients ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray
  End Function

  <Fact>
  Public Sub CheckClientsAtABranchTakesTheWebClientsChangedSinceTheLastCheck()
    ResetDatabases(Branch:=2)
    UseSettings()
    ' Web clients 1 and 2 carry NOW() as UpdateDate and are taken; client 3's 2022-12-31 is before
    ' this checkpoint, so it never reaches the local table.
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastCheckClients', '20230101 00:00:00')")
    Client(LocalBase, 1, "old", 100, "2024-01-01 10:00:00", 1)
    Client(WebBase, 1, "changed", 100, "2024-02-01 10:00:00", 0)
    Client(WebBase, 2, "new", 101, "2024-02-01 11:00:00", 1)
    Client(WebBase, 3, "before the check", 102, "2024-02-01 12:00:00", 1, "2022-12-31 00:00:00")
    Dim dm = InitializedImporter()
    dm.CheckClients()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    Assert.Equal({"1 changed 2024-02-01 10:00:00 0", "2 new 2024-02-01 11:00:00 1"}, Clients(LocalBase))
    Assert.NotEqual("20230101 00:00:00", LocalParam("LastCheckClients"))
  End Sub

  <Fact>
  Public Sub CheckClientsAtTheCenterFollowsCopyMasterThenSendsTheChangedClients()
    ResetDatabases(Branch:=1)
    UseSettings("IsImportClientsFromCM=1")
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastCheckClients', '20230101 00:00:00')")
    Client(LocalBase, 1, "old", 100, "2024-01-01 10:00:00", 1)
    ' Client 3 has no CopyMaster client with ClientNum 102, so the web copy gets IsVisible 0.
    ' Hidden client 4 does exist in CopyMaster (103), so it comes back with IsVisible 1.
    Client(LocalBase, 3, "gone from CM", 102, "2024-01-01 10:00:00", 1)
    Client(LocalBase, 4, "hidden", 103, "2024-01-01 10:00:00", 0)
    ' Client 5's 2022 UpdateDate predates the checkpoint, so it is not sent, and the web ends up
    ' with 4 rows.
    Client(LocalBase, 5, "unchanged", 104, "2024-01-01 10:00:00", 1, "2022-01-01 00:00:00")
    CMClient(100, "renamed in CM", "2024-03-01 10:00:00")
    CMClient(101, "new in CM", "2024-03-01 11:00:00")
    Query(CopyMasterBase, "UPDATE Clients SET ClientType = 0 WHERE ClientNum = 101")
    CMClient(103, "hidden", "2024-01-01 10:00:00")
    CMClient(104, "unchanged", "2024-01-01 10:00:00")
    Dim dm = InitializedImporter()
    dm.CheckClients()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    Dim web As String() = Clients(WebBase)
    Assert.Equal(4, web.Length)
    Assert.Equal("1 renamed in CM 2024-03-01 10:00:00 1", web(0))
    Assert.Matches("^3 gone from CM \S+ \S+ 0$", web(1))
    Assert.Matches("^4 hidden \S+ \S+ 1$", web(2))
    Assert.Equal("6 new in CM 2024-03-01 11:00:00 1", web(3))
    ' The string sort matches ORDER BY ID only because every ID here is one digit.
    Assert.Equal(web.Concat({"5 unchanged 2024-01-01 10:00:00 1"}).OrderBy(Function(s) s), Clients(LocalBase))
    ' A new CopyMaster client of type 0 comes in as type 1, as an update would make it.
    Assert.Equal(1, Scalar(LocalBase, "SELECT ClientTypeID FROM Clients WHERE ClientNum = 101"))
    Assert.NotEqual("20230101 00:00:00", LocalParam("LastCheckClients"))
  End Sub

  ''' <summary>
  ''' Clients 1-5 locally and 1, 2, 4, 5, 6 on the web, named "local N" and "web N", changed
  ''' on 2024-01-01 at 10:00:00 and the seconds given; IsVisible as given.
  ''' </summary>
  Private Sub SeedBothSides()
    ' Each entry is "ID localSeconds localVisible webSeconds webVisible", and "-" means no row on
    ' that side. The seconds are appended to "10:00:0", so only 0-9 fit: "2 0 1 2 1" gives a local
    ' row at 10:00:00 and a web row at 10:00:02, both visible.
    For Each c In {"1 0 1 1 1", "2 0 1 2 1", "3 0 1 - -", "4 0 0 0 1", "5 0 1 0 0", "6 - - 0 1"}
      Dim f As String() = c.Split(" "c)
      Dim id As Integer = CInt(f(0))
      If f(1) <> "-" Then Client(LocalBase, id, "local " & id, id, "2024-01-01 10:00:0" & f(1), CInt(f(2)))
      If f(3) <> "-" Then Client(WebBase, id, "web " & id, id, "2024-01-01 10:00:0" & f(3), CInt(f(4)))
    Next
  End Sub

  <Fact>
  Public Sub CheckClients_FULLAtTheCenterSendsClientsMoreThanASecondApartOrHiddenLocally()
    ResetDatabases(Branch:=1)
    UseSettings()
    SeedBothSides()
    ' A local client without a date differs from the web's dated copy.
    Client(LocalBase, 7, "local 7", 7, Nothing, 1)
    Client(WebBase, 7, "web 7", 7, "2024-01-01 10:00:00", 1)
    Dim dm = InitializedImporter()
    dm.CheckClients_FULL()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    ' Client 1 (one second apart) keeps its web copy, while client 2 (two seconds apart) is
    ' overwritten by the local copy. Client 3, which is only local, is sent, and client 4 is sent
    ' because it is hidden locally. Client 5 keeps its web name but becomes visible, and client 6,
    ' which is only on the web, stays.
    Assert.Equal({"1 web 1 2024-01-01 10:00:01 1", "2 local 2 2024-01-01 10:00:00 1", "3 local 3 2024-01-01 10:00:00 1",
                  "4 local 4 2024-01-01 10:00:00 0", "5 web 5 2024-01-01 10:00:00 1", "6 web 6 2024-01-01 10:00:00 1", "7 local 7 1"}, Clients(WebBase))
    Assert.NotNull(LocalParam("LastCheckClients_FULL"))

    ' Taking CopyMaster's clients in, a new one of type 0 comes in as type 1.
    SyncDM.IsImportClientsFromCM = True
    CMClient(8, "type 0", "2024-01-01 10:00:00")
    ' With no WHERE, this sets type 0 on every CopyMaster client.
    Query(CopyMasterBase, "UPDATE Clients SET ClientType = 0")
    dm = InitializedImporter()
    dm.CheckClients_FULL()
    dm.Dispose()
    Assert.Equal(1, Scalar(LocalBase, "SELECT ClientTypeID FROM Clients WHERE ClientNum = 8"))
  End Sub

  <Fact>
  Public Sub SynchroClientsAtABranchTakesClientsMoreThanASecondApartAndTheWebVisibility()
    ResetDatabases(Branch:=2)
    WriteSettings()
    SeedBothSides()
    ' A web client the office cannot store (a name longer than its column) is skipped, and the rest go on.
    Web("UPDATE Clients SET ClientName = REPEAT('x', 150) WHERE ID = 2")
    Dim form As SyncDM.frmMain = StartMainForm()
    Try
      form.SynchroClientsToolStripMenuItem.PerformClick()
    Finally
      form.Dispose()
    End Try
    Assert.Contains("Check Clients FULL finish!", LogText())
    ' At a branch, client 1 (one second apart) keeps its local copy and client 2 is skipped
    ' because of its long name. Client 3, missing from the web, becomes hidden. Clients 4 and 5
    ' take the web's visibility, and client 6 is added from the web.
    Assert.Equal({"1 local 1 2024-01-01 10:00:00 1", "2 local 2 2024-01-01 10:00:00 1", "3 local 3 2024-01-01 10:00:00 0",
                  "4 local 4 2024-01-01 10:00:00 1", "5 local 5 2024-01-01 10:00:00 0", "6 web 6 2024-01-01 10:00:00 1"}, Clients(LocalBase))
    Assert.NotNull(LocalParam("LastCheckClients_FULL"))
  End Sub

End Class
