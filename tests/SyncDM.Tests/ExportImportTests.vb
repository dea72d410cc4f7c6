''' <summary>
''' Checks DatabaseImporter's export and import against seeded local and web databases. The export
''' test logs branch 2's changes through the local triggers and runs StartExport twice. It checks
''' that rows and deletes reach the web once and that the send marks move, then resets to the center
''' and checks that only clients go up. The import test seeds web deletions and clients on both
''' sides of the LastReceiptTime and LastDeleteTime marks, runs StartImport at a branch and then at
''' the center, and checks which local rows are left. Each run needs ResetDatabases and UseSettings
''' before InitializedImporter, because the importer takes the connection strings that procSetup
''' built.
''' </summary>
Public Class ExportImportTests

  ''' <summary>
  ''' Writes a LogUpdate row by hand, dated DaysAgo days before NOW() with MySQL interval
  ''' arithmetic, for entries the triggers do not make.
  ''' </summary>
  Private Sub LogLocal(ByVal TableID As Integer, ByVal KeyValue As Integer, ByVal OperationID As Integer, Optional ByVal DaysAgo As Integer = 0)
    Local("INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) VALUES (@p0, @p1, @p2, NOW() - INTERVAL @p3 DAY)", TableID, KeyValue, OperationID, DaysAgo)
  End Sub

  <Fact>
  Public Sub StartExportSendsTheBranchsRowsAndDeletesThenTheCentersClientsAndNothingTwice()
    ResetDatabases(Branch:=2)
    UseSettings()
    ' An entry dated ten days back, so the local log holds an entry older than every change that
    ' follows.
    LogLocal(4, 1, 4, DaysAgo:=10)
    ' The office's inserts, an edit and deletes: the triggers log them (OperationID 1, 3, 2).
    Local("INSERT INTO Orders (ID, Sent, BranchID) VALUES (1, NOW(), 2), (9, NOW(), 2)")
    Local("INSERT INTO OrderDatas (ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone) VALUES (1, 'Main St', 'o', 't', 'c', 'p', 'e', 'pay', 'pa', 'pp')")
    Local("INSERT INTO Couriers (ID, CourierName) VALUES (4, 'Bob')")
    Local("INSERT INTO WayBills (ID, CourierID, CreateDate, BranchID, UniqueID) VALUES (3, 4, NOW(), 2, 2000003), (8, 4, NOW(), 2, 2000008)")
    Local("INSERT INTO CallDeliveries (ID, CallTime, Receiver, Address, Quantity, OrderID, Comments, WayBillID, UniqueID) VALUES (5, NOW(), 'Ann', 'Main St', '2', 1, '', 3, 2000005), (7, NOW(), 'Al', 'x', '1', 1, '', 3, 2000007)")
    ' The doubled quote is SQL escaping for A'1, and the web must read A'1 back, so the export has
    ' to carry the quote through.
    Local("UPDATE Orders SET AlternateID = 'A''1' WHERE ID = 1")
    Local("DELETE FROM CallDeliveries WHERE ID = 7") : Local("DELETE FROM WayBills WHERE ID = 8") : Local("DELETE FROM Orders WHERE ID = 9")
    LogLocal(1, 5, 4)
    ' Counted after all the local seeding, this is the baseline for the count check after the
    ' export.
    Dim logged As Long = CLng(Scalar(LocalBase, "SELECT COUNT(*) FROM LogUpdate"))
    ' Its OperationID 2 makes it look like a delete, so the final list of web delete rows shows
    ' whether it survived.
    Web("INSERT INTO LogUpdate (TableID, KeyValue, OperationID, UpdateDate) VALUES (4, 1, 2, NOW() - INTERVAL 40 DAY)")

    Dim dm = InitializedImporter()
    dm.StartExport()
    Assert.Equal("", dm.ErrorText)
    Assert.Equal("A'1", Scalar(WebBase, "SELECT AlternateID FROM Orders WHERE ID = 1 AND BranchID = 2"))
    Assert.Equal("Main St", Scalar(WebBase, "SELECT Address FROM OrderDatas WHERE ID = 1"))
    ' Locally a waybill holds only CourierID, yet the web row must carry the name Bob, so the
    ' export brings the courier's name across.
    Assert.Equal("Bob", Scalar(WebBase, "SELECT CourierName FROM WayBills WHERE UniqueID = 2000003 AND BranchID = 2"))
    ' WayBillID on the web is 2000003, the waybill's UniqueID, not its local ID 3, so the export
    ' maps the delivery's key.
    Assert.Equal("Ann", Scalar(WebBase, "SELECT Receiver FROM CallDeliveries WHERE UniqueID = 2000005 AND WayBillID = 2000003 AND OrderID = 1"))
    ' The deletes, with the branch's offset on CallDeliveries and WayBills keys, each once (the transfer
    ' row after them sends nothing); the 40-day-old row is gone.
    Assert.Equal({"1 2000007", "4 9", "5 2000008"}, Query(WebBase, "SELECT CONCAT(TableID, ' ', KeyValue) FROM LogUpdate WHERE OperationID = 2 ORDER BY TableID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    ' LastSendID must equal the highest local NN, and that is what lets the second export find
    ' nothing.
    Assert.Equal(CStr(Scalar(LocalBase, "SELECT MAX(NN) FROM LogUpdate")), LocalParam("LastSendID"))
    ' LastSendTime is kept as text in yyyyMMdd HH:mm:ss and must fall within the two minutes
    ' before this check.
    Assert.InRange(Date.ParseExact(LocalParam("LastSendTime"), "yyyyMMdd HH:mm:ss", Nothing), Now.AddMinutes(-2), Now)
    Assert.Equal(logged - 1, Scalar(LocalBase, "SELECT COUNT(*) FROM LogUpdate"))

    ' With no new log entries, the second export only logs this message, so the web still holds
    ' just the three delete rows.
    dm.StartExport()
    Assert.EndsWith("Not found new updates!", LogText().TrimEnd())
    Assert.Equal(3L, Scalar(WebBase, "SELECT COUNT(*) FROM LogUpdate"))
    dm.Dispose()

    ' The center sends its clients, and only them.
    ResetDatabases(Branch:=1)
    Local("INSERT INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, ClientNum, ModifDate) VALUES (6, 'Acme', 1, 'cp', 'm', 't', 'city', 's', 'i', 'f', 'e', 66, NOW())")
    ' A center order, seeded so that the check below can show that orders are not exported from
    ' the center.
    Local("INSERT INTO Orders (ID, Sent, BranchID) VALUES (1, NOW(), 1)")
    dm = InitializedImporter()
    dm.StartExport()
    dm.Dispose()
    Assert.Equal("Acme", Scalar(WebBase, "SELECT ClientName FROM Clients WHERE ID = 6 AND ClientNum = 66"))
    Assert.Equal(0L, Scalar(WebBase, "SELECT COUNT(*) FROM Orders"))
  End Sub

  <Fact>
  Public Sub StartImportTakesWebDeletesAndAtABranchTheChangedClients()
    ResetDatabases(Branch:=2)
    UseSettings()
    ' A day back: web rows updated since then count as new, and rows dated two days back do not.
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastReceiptTime', @p0)", Format(Now.AddDays(-1), "yyyyMMdd HH:mm:ss"))
    Local("INSERT INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, ClientNum) VALUES (5, 'Old', 1, '', '', '', '', '', '', '', '', 5), (6, 'Old', 1, '', '', '', '', '', '', '', '', 6), (8, 'Old', 1, '', '', '', '', '', '', '', '', 8)")
    Local("INSERT INTO Orders (ID, Sent, BranchID) VALUES (9, NOW(), 1)")
    Local("INSERT INTO OrderDatas (ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone) VALUES (9, '', '', '', '', '', '', '', '', '')")
    ' These rows carry the center's UniqueIDs, which is how the web deletions name deliveries and
    ' waybills.
    Local("INSERT INTO CallDeliveries (UniqueID) VALUES (1000007)")
    Local("INSERT INTO WayBills (BranchID, UniqueID) VALUES (1, 1000008)")
    ' Deletions: client 5, client 6 before LastDeleteTime, and the center's order, delivery and waybill.
    Web("INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate, UpdateDate) VALUES (2, 5, 2, NOW(), NOW()), (2, 6, 2, NOW(), NOW() - INTERVAL 2 DAY), (4, 9, 2, NOW(), NOW()), (1, 1000007, 2, NOW(), NOW()), (5, 1000008, 2, NOW(), NOW())")
    ' Client 7 is new, 8 replaces the local Old row, and 10 was updated two days back, before
    ' LastReceiptTime.
    Web("INSERT INTO Clients (ID, ClientName, ClientTypeID, Locked, Comments, ClientNum, ModifDate, UpdateDate, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email) VALUES " &
        "(7, 'New', 1, 0, NULL, 77, NOW(), NOW(), '', '', '', '', '', '', '', ''), (8, 'Renamed', 1, 1, 'note', 88, NOW(), NOW(), '', '', '', '', '', '', '', ''), (10, 'Stale', 1, 0, NULL, 10, NOW(), NOW() - INTERVAL 2 DAY, '', '', '', '', '', '', '', '')")

    Dim dm = InitializedImporter()
    dm.StartImport()
    dm.Dispose()
    Assert.Equal("", dm.ErrorText)
    ' Client 5 goes, 6 stays because its deletion predates the mark, 7 arrives, 8 takes Renamed,
    ' 88 and note, and 10 never arrives.
    Assert.Equal({"6 Old 6 -", "7 New 77 -", "8 Renamed 88 note"}, Query(LocalBase, "SELECT CONCAT_WS(' ', ID, ClientName, ClientNum, IFNULL(Comments, '-')) FROM Clients ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    Assert.Equal(1L, Scalar(LocalBase, "SELECT COUNT(*) FROM Orders"))
    For Each name In {"LastDeleteTime", "LastReceiptTime"}
      ' Both marks must land between two and three minutes back, not at Now.
      Assert.InRange(Date.ParseExact(LocalParam(name), "yyyyMMdd HH:mm:ss", Nothing), Now.AddMinutes(-3), Now.AddMinutes(-2))
    Next

    ' The center takes every deletion but the clients', and no clients.
    Local("UPDATE GlobalSettings SET Value = '1' WHERE Name = 'CurrentBranchID'")
    ' Client 6 is deleted again with default timestamps, and the center must still keep it.
    Web("INSERT INTO LogUpdate (TableID, KeyValue, OperationID) VALUES (2, 6, 2)")
    Web("INSERT INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, ClientNum) VALUES (11, 'Newer', 1, '', '', '', '', '', '', '', '', 11)")
    ' An OrderDatas row (TableID 3, which no case takes) after an order's deletes nothing.
    Local("INSERT INTO Orders (ID, Sent, BranchID) VALUES (12, NOW(), 1), (13, NOW(), 1)")
    ' Dated one and two seconds ahead, so both rows come after the marks the first run set.
    Web("INSERT INTO LogUpdate (TableID, KeyValue, OperationID, UpdateDate) VALUES (4, 12, 2, NOW() + INTERVAL 1 SECOND), (3, 13, 2, NOW() + INTERVAL 2 SECOND)")
    dm = InitializedImporter()
    dm.StartImport()
    dm.Dispose()
    Assert.Equal("", dm.ErrorText)
    ' Only order 13 is left: order 12 went by its delete, and the TableID 3 row left 13 alone.
    Assert.Equal(13, Scalar(LocalBase, "SELECT GROUP_CONCAT(ID) FROM Orders"))
    For Each table In {"OrderDatas", "CallDeliveries", "WayBills"}
      Assert.Equal(0L, Scalar(LocalBase, "SELECT COUNT(*) FROM " & table))
    Next
    ' Clients 6, 7 and 8 are unchanged, and the web client 11 is not taken.
    Assert.Equal("6,7,8", Scalar(LocalBase, "SELECT GROUP_CONCAT(ID ORDER BY ID) FROM Clients"))
  End Sub

End Class
