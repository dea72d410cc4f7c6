''' <summary>
''' Integration tests for the importer's center jobs at branch 1: linking web and local orders to
''' CopyMaster clients in ClientsDM, filling the local CRM tables from CopyMaster, exporting those
''' tables to a web CRM database, and skipping each job when its setting is off. Each test resets
''' the databases, writes settings and seeds rows with literal SQL through Query and Local. It then
''' runs one or more jobs on a fresh InitializedImporter, checks that ErrorText stayed empty and
''' disposes the importer before reading any results. Results are compared as lines built by Rows,
''' so the expected strings follow MySQL's CONCAT_WS and datetime formatting. Dispose runs after
''' each test, as xUnit does for IDisposable test classes, and drops the two web CRM databases that
''' the tests set up under their MyBaseName.
''' </summary>
Public Class CenterTests
  Implements IDisposable

  ''' <summary>The web databases that the CRM jobs are named for go after each test.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' IF EXISTS keeps Dispose from failing after tests that never set up one or both of these
    ' databases.
    Query(WebBase, "DROP DATABASE IF EXISTS cyrovik_cm")
    Query(WebBase, "DROP DATABASE IF EXISTS hhaifa_cm")
  End Sub

  ''' <summary>The rows of a table as lines of their values joined by spaces, in the order given.</summary>
  Private Function Rows(ByVal Db As String, ByVal Columns As String, ByVal Table As String, ByVal Order As String) As String()
    ' Columns, Table and Order are pasted into the SQL as text, so callers may pass expressions,
    ' as the first test does with IF(ABS(TIMESTAMPDIFF(...))). CONCAT_WS skips NULLs but keeps
    ' empty strings, so empty columns show up as runs of spaces, as in "31 1 Gone    2".
    Return Query(Db, "SELECT CONCAT_WS(' ', " & Columns & ") FROM " & Table & " ORDER BY " & Order).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray
  End Function

  ''' <summary>
  ''' Web orders 10, 11 and 13 changed now and 12 before the last check, of web clients 7 and 8
  ''' (ClientNum 500 and 501); local orders 20 and 21 of local client 7, 21 deleted since (the
  ''' triggers log both); CopyMaster clients 70 and 80 with those numbers.
  ''' </summary>
  Private Sub SeedOrders(ByVal WebDb As String)
    Query(WebDb, "INSERT INTO Clients (ID, ClientNum, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email) VALUES (7, 500, '', 1, '', '', '', '', '', '', '', ''), (8, 501, '', 1, '', '', '', '', '', '', '', '')")
    ' Order 12's UpdateDate of 2022-12-31 falls before the 2023-01-01 last check that the tests
    ' store, so the jobs leave it out.
    Query(WebDb, "INSERT INTO Orders (ID, CustomerID, UpdateDate, Sent, ProjectID, BranchID) VALUES (10, 7, NOW(), NOW(), 0, 1), (11, 8, NOW(), NOW(), 0, 1), (12, 7, '2022-12-31', NOW(), 0, 1), (13, 8, NOW(), NOW(), 0, 1)")
    Local("INSERT INTO Clients (ID, ClientNum, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email) VALUES (7, 500, '', 1, '', '', '', '', '', '', '', '')")
    Local("INSERT INTO Orders (ID, CustomerID, Sent, BranchID) VALUES (20, 7, NOW(), 1), (21, 7, NOW(), 1)")
    Local("DELETE FROM Orders WHERE ID = 21")
    ' Clients are matched across databases by ClientNum: web client 7 (500) pairs with CopyMaster
    ' 70 and web client 8 (501) with 80, which gives the expected "10 70" and "11 80".
    Query(CopyMasterBase, "INSERT INTO Clients (ClientID, ClientNum, ClientName, Boss, Telephone, City, Street, IndexCode, Fax, Email, IdentityNumber, IdentityNumberAdd, StartDate) VALUES (70, 500, '', '', '', '', '', '', '', '', 0, 0, NOW()), (80, 501, '', '', '', '', '', '', '', '', 0, 0, NOW())")
  End Sub

  <Fact>
  Public Sub ReceiptClientsDMLinksWebAndLocalOrdersToTheCopyMasterClients()
    ResetDatabases(Branch:=1)
    UseSettings("IsImportClientsFromCM=1")
    ' Both checkpoints use the 'yyyyMMdd HH:mm:ss' text form, and only rows changed after them
    ' count.
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastCheckClientsDM', '20230101 00:00:00'), ('LastCheckLocClientsDM', '20230101 00:00:00')")
    SeedOrders(WebBase)
    Query(CopyMasterBase, "INSERT INTO ClientsDM (ID, ClientID, UpdateDate) VALUES (11, 99, '2000-01-01'), (13, 99, '2100-01-01')")
    Dim dm = InitializedImporter()
    dm.ReceiptClientsDM()
    dm.ReceiptLocClientsDM()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    ' A new link takes its order's date; 11 is older and follows, 13 is newer and stays; 12 and 21 are left out.
    Assert.Equal({"10 70 now", "11 80 now", "13 99 2100-01-01 00:00:00", "20 70 now"},
                 Rows(CopyMasterBase, "ID, ClientID, IF(ABS(TIMESTAMPDIFF(MINUTE, UpdateDate, NOW())) < 5, 'now', UpdateDate)", "ClientsDM", "ID"))
    ' LocalParam gives the stored text, so these two asserts show only that each job rewrote its
    ' checkpoint, not what it wrote.
    Assert.NotEqual("20230101 00:00:00", LocalParam("LastCheckClientsDM"))
    Assert.NotEqual("20230101 00:00:00", LocalParam("LastCheckLocClientsDM"))
  End Sub

  <Fact>
  Public Sub SynchroFromCMFillsTheCRMTablesFromCopyMaster()
    ResetDatabases(Branch:=1)
    ' The CRM web database named by MyBaseName is reset here; Dispose drops it afterwards.
    ResetWebDatabase("cyrovik_cm")
    UseSettings("MyBaseName=cyrovik_cm", "IsExportArchitectToWeb=1")
    Query(CopyMasterBase, "INSERT INTO Clients (ClientID, ClientNum, ClientType, IdentityNumber, IdentityNumberAdd, StartDate, ClientName, Boss, Telephone, City, Street, IndexCode, Fax, Email) VALUES (1, 11, 1, 111, 1, '2022-03-01', '', '', '', '', '', '', '', ''), (2, 12, 2, 222, 2, '2022-03-01', '', '', '', '', '', '', '', '')")
    Query(CopyMasterBase, "INSERT INTO Projects (ProjectID, ProjectName) VALUES (5, 'Tower')")
    ' Order 901 names project 6, which has no Projects row; the expected ProjectsCM row still
    ' lists it, under the fixed name shown there. Order 900's ConsultantID 2 and TblBlanks row 900
    ' feed the ConsultantsArch row.
    Query(CopyMasterBase, "INSERT INTO Orders (OrderNum, ProjectID, ClientID, ConsultantID, OrderDate) VALUES (900, 5, 1, 2, '2023-05-10'), (901, 6, 1, NULL, '2023-06-01'), (902, 5, 2, NULL, '2023-07-01')")
    Query(CopyMasterBase, "INSERT INTO TblBlanks (ID, ArchitectID, Client, Telephone, Email) VALUES (900, 2, 'Dana', '03', 'd@x')")
    Query(CopyMasterBase, "INSERT INTO Contacts (ContactID, ClientID, ContactName, Telephone, Mobile, EMail) VALUES (30, 1, 'Ann', '1', '2', 'a@x'), (32, 2, 'Bob', '3', '4', 'b@x')")
    ' Rows from an earlier run: project 5 and client 1 with an older LastDate, contact 30 renamed since, 31 gone.
    Local("INSERT INTO ProjectsCM (ProjectID, ProjectName, ClientID, LastDate) VALUES (5, 'Tower', 1, '2023-01-01'), (5, 'Tower', 2, '2023-01-01')")
    ' Local client 1 has IdentityNumber 100 where CopyMaster has 111; the expected 111 shows that
    ' the sync overwrites existing rows rather than adding new ones.
    Local("INSERT INTO ClientsCM (ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate) VALUES (1, 11, 100, 1, '2023-01-01')")
    Local("INSERT INTO ContactsCM (ContactID, ClientID, ContactName, Telephone, Mobile, EMail) VALUES (30, 1, 'Anne', '1', '2', 'a@x'), (31, 1, 'Gone', '', '', '')")
    Dim dm = InitializedImporter()
    dm.SynchroFromCM()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    ' Each project and client pair takes the date of its own orders.
    Assert.Equal({"5 Tower 1 2023-05-10 00:00:00", "5 Tower 2 2023-07-01 00:00:00", "6 כללי 1 2023-06-01 00:00:00"}, Rows(LocalBase, "ProjectID, ProjectName, ClientID, LastDate", "ProjectsCM", "ProjectID, ClientID"))
    Assert.Equal({"1 11 111 1 2023-06-01 00:00:00", "2 12 222 2 2023-05-10 00:00:00"}, Rows(LocalBase, "ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate", "ClientsCM", "ClientID"))
    ' Contact 30's name returns to Ann, 32 is added, and both have State 1. Contact 31, which is
    ' gone from CopyMaster, stays with State 2; its three empty texts make the run of spaces
    ' before the 2.
    Assert.Equal({"30 1 Ann 1 2 a@x 1", "31 1 Gone    2", "32 2 Bob 3 4 b@x 1"}, Rows(LocalBase, "ContactID, ClientID, ContactName, Telephone, Mobile, EMail, State", "ContactsCM", "ContactID"))
    Assert.Equal({"5 1 2 0 Dana 03 d@x 2023-05-10 00:00:00"}, Rows(LocalBase, "ProjectID, ClientID, ArchitectID, ContactID, ContactName, Telephone, EMail, LastDate", "ConsultantsArch", "ConsultantID"))
    Assert.NotNull(LocalParam("LastImportArchitect"))
  End Sub

  <Fact>
  Public Sub ExportArchitectToWebSendsTheCRMRowsUpdatedSinceTheLastExport()
    ResetDatabases(Branch:=1)
    ResetWebDatabase("hhaifa_cm")
    UseSettings("MyBaseName=hhaifa_cm", "IsExportArchitectToWeb=1")
    ' Rows updated up to two hours before the last export go again.
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastExportArchitect', '20230101 00:00:00')")
    ' Client 2's UpdateDate of 21:59:59 is one second before the edge, so client 2 is not sent and
    ' the web ends up with client 1 only.
    Local("INSERT INTO ClientsCM (ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate, UpdateDate) VALUES (1, 11, 111, 1, '2023-06-01', NOW()), (2, 12, 222, 2, '2023-05-10', '2022-12-31 21:59:59')")
    ' Contact 30's UpdateDate of 22:00:01 is inside the window. The doubled quote is SQL escaping,
    ' and the expected O'Neil on the web shows that the quote survives the export.
    Local("INSERT INTO ContactsCM (ContactID, ClientID, ContactName, Telephone, Mobile, EMail, LastDate, UpdateDate) VALUES (30, 1, 'O''Neil', '1', '2', 'a@x', '2023-01-01', '2022-12-31 22:00:01')")
    Local("INSERT INTO ConsultantsArch (ConsultantID, ProjectID, ClientID, ArchitectID, ContactID, ContactName, Telephone, EMail, LastDate) VALUES (7, 5, 1, 2, 0, 'Dana', '03', 'd@x', '2023-05-10')")
    Local("INSERT INTO ProjectsCM (NN, ProjectID, ProjectName, ClientID, LastDate) VALUES (3, 5, 'Tower', 1, '2023-05-10')")
    ' A stale web copy of client 1 (IdentityNumber 100) must end up as one row holding the local
    ' values, not as a duplicate.
    Query("hhaifa_cm", "INSERT INTO ClientsCM (ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate) VALUES (1, 11, 100, 1, '2023-01-01')")
    Dim dm = InitializedImporter()
    dm.ExportArchitectToWeb()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    Assert.Equal({"1 11 111 1 2023-06-01 00:00:00"}, Rows("hhaifa_cm", "ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate", "ClientsCM", "ClientID"))
    Assert.Equal({"30 1 O'Neil 1 2 a@x 2023-01-01 00:00:00"}, Rows("hhaifa_cm", "ContactID, ClientID, ContactName, Telephone, Mobile, EMail, LastDate", "ContactsCM", "ContactID"))
    Assert.Equal({"7 5 1 2 0 Dana 03 d@x 2023-05-10 00:00:00"}, Rows("hhaifa_cm", "ConsultantID, ProjectID, ClientID, ArchitectID, ContactID, ContactName, Telephone, EMail, LastDate", "ConsultantsArch", "ConsultantID"))
    Assert.Equal({"3 5 Tower 1 2023-05-10 00:00:00"}, Rows("hhaifa_cm", "NN, ProjectID, ProjectName, ClientID, LastDate", "ProjectsCM", "NN"))
    Assert.NotEqual("20230101 00:00:00", LocalParam("LastExportArchitect"))
  End Sub

  <Fact>
  Public Sub WithItsFlagOffEachCenterJobLogsWhyAndWritesNothing()
    ResetDatabases(Branch:=1)
    ResetWebDatabase("cyrovik_cm")
    UseSettings("MyBaseName=cyrovik_cm", "IsImportClientsFromCM=0", "IsExportArchitectToWeb=0")
    ' Deleting the log makes LogText hold only this test's lines. The name is added to PathAppData
    ' by plain concatenation.
    File.Delete(SyncDM.PathAppData & "SyncDM_LogNum1.txt")
    SeedOrders("cyrovik_cm")
    ' This CopyMaster order would give SynchroFromCM something to copy, so the empty ProjectsCM
    ' below shows that the job was skipped.
    Query(CopyMasterBase, "INSERT INTO Orders (OrderNum, ProjectID, ClientID, OrderDate) VALUES (900, 5, 70, NOW())")
    Dim dm = InitializedImporter()
    dm.ReceiptClientsDM()
    dm.ReceiptLocClientsDM()
    dm.SynchroFromCM()
    Assert.Equal("", dm.ErrorText)
    dm.Dispose()
    Assert.Contains("ReceiptClientsDM IsCenter:1 IsImportClientsFromCM:0", LogText())
    Assert.Contains("ReceiptLocClientsDM IsCenter:1 IsImportClientsFromCM:0", LogText())
    Assert.Contains("Skip ExportArchitectToWeb IsCenter:1 ExportArchitectToWeb:0", LogText())
    Assert.Equal(0L, Scalar(CopyMasterBase, "SELECT COUNT(*) FROM ClientsDM"))
    Assert.Equal(0L, Scalar(LocalBase, "SELECT COUNT(*) FROM ProjectsCM"))
    ' With the flag off, the job must stop before it writes its checkpoint, so the setting stays
    ' absent.
    Assert.Null(LocalParam("LastCheckClientsDM"))
  End Sub

End Class
