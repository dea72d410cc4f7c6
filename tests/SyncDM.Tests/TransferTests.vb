Public Class TransferTests

  ''' <summary>A web delivery addressed to ToBranch, changed on the web at ModifDate, for order 501.</summary>
  Private Shared Sub WebDelivery(ByVal SrcUniqueID As Integer, ByVal ToBranch As Integer, ByVal ModifDate As Date)
    Web("INSERT INTO CallDeliveries (CallTime, Receiver, State, Address, Quantity, OrderID, Comments, SortOrder, WayBillID, UniqueID, ModifDate, ToBranch, SrcUniqueID) " &
        "VALUES (@p0, 'Dana', 1, 'web street', '2', 501, '', 0, 77, @p1, @p2, @p3, @p1)", Now.Date, SrcUniqueID, ModifDate, ToBranch)
  End Sub

  ''' <summary>A local waybill (the trigger logs it, TableID 5); gives its ID.</summary>
  Private Shared Function LocalWayBill(ByVal UniqueID As Integer) As Integer
    Local("INSERT INTO WayBills (CourierID, CreateDate, BranchID, UniqueID, CourierName) VALUES (3, @p0, 2, @p1, 'O''Neil')", Now.Date, UniqueID)
    Return CInt(Scalar(LocalBase, "SELECT ID FROM WayBills WHERE UniqueID = @p0", UniqueID))
  End Function

  ''' <summary>
  ''' A local delivery on that waybill, then passed to ToBranch by an edit (the trigger logs OperationID 3)
  ''' and, for OperationID 4, marked as sent on in LogUpdate; gives the last log row's NN.
  ''' </summary>
  Private Shared Function LocalDelivery(ByVal UniqueID As Integer, ByVal SrcUniqueID As Integer, ByVal ToBranch As Integer, ByVal WayBillID As Integer, ByVal OrderID As Object, ByVal OperationID As Integer) As Integer
    Local("INSERT INTO CallDeliveries (CallTime, Address, Quantity, OrderID, Comments, WayBillID, UniqueID, SrcUniqueID) VALUES (@p0, 'local street', '1', @p1, '', @p2, @p3, @p4)",
          Now.Date, OrderID, WayBillID, UniqueID, SrcUniqueID)
    Local("UPDATE CallDeliveries SET ToBranch = @p0 WHERE UniqueID = @p1", ToBranch, UniqueID)
    If OperationID = 4 Then Local("INSERT INTO LogUpdate (TableID, KeyValue, OperationID) SELECT 1, ID, 4 FROM CallDeliveries WHERE UniqueID = @p0", UniqueID)
    Return CInt(Scalar(LocalBase, "SELECT MAX(NN) FROM LogUpdate"))
  End Function

  <Fact>
  Public Sub StartTransferTakesDeliveriesForThisBranchWithTheirOrderAndSendsLocalTransfersUp()
    ResetDatabases(Branch:=2)
    UseSettings()
    Web("INSERT INTO TblBlanks (Id, BranchId, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone, RequestType, Sent, AlternateID) " &
        "VALUES (501, 1, 'a', 'blank owner', 't', 'c', 'p', 'e', 'pay', 'pa', 'pp', 'urgent', @p0, 'A-501')", Now.Date)
    ' The web order has no AlternateID: the local one, first taken from TblBlanks, follows it to NULL.
    Web("INSERT INTO Orders (ID, Sent, ProjectID, AlternateID, BranchID) VALUES (501, @p0, 0, NULL, 1)", Now.Date)
    Web("INSERT INTO OrderDatas (ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone) VALUES (501, 'order street', 'web owner', '', '', '', '', '', '', '')")
    WebDelivery(9001, 2, Now.AddHours(-1))
    WebDelivery(9002, 2, Now.AddHours(-1))
    WebDelivery(9003, 3, Now.AddHours(-1))
    ' Older web copies of what goes up: they give way.
    WebDelivery(8001, 3, Now.AddHours(-1))
    Web("INSERT INTO WayBills (UniqueID, CourierName, ModifDate, BranchID) VALUES (7001, 'old', @p0, 2)", Now.AddHours(-1))
    ' Up: deliveries this branch passes to branch 3, on their waybill, for order 601; the first is before the mark.
    Local("INSERT INTO Orders (ID, Sent, AlternateID, BranchID) VALUES (601, @p0, 'B-601', 2)", Now.Date)
    Local("INSERT INTO OrderDatas (ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone) VALUES (601, 'x', 'local owner', 't', 'c', 'p', 'e', 'pay', 'pa', 'pp')")
    Dim before As Integer = LocalDelivery(8000, 8000, 3, LocalWayBill(7000), 601, 4)
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastTransferSendID', @p0)", before.ToString)
    Dim nn As Integer = LocalDelivery(8001, 8001, 3, LocalWayBill(7001), 601, 4)

    Dim dm = InitializedImporter()
    dm.StartTransfer()
    Assert.True(dm.ErrorText = "", dm.ErrorText)
    Dim down = Query(LocalBase, "SELECT ID, SrcUniqueID, ToBranch, Address, WayBillID FROM CallDeliveries WHERE OrderID = 501 ORDER BY SrcUniqueID")
    Assert.Equal({9001, 9002}, down.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("SrcUniqueID"))))
    Assert.Equal(DBNull.Value, down.Rows(0)("WayBillID"))
    Assert.Equal("urgent", Scalar(LocalBase, "SELECT RequestType FROM OrderDatas WHERE ID = 501"))
    Assert.Equal("web owner", Scalar(LocalBase, "SELECT Owner FROM OrderDatas WHERE ID = 501"))
    Assert.Equal(DBNull.Value, Scalar(LocalBase, "SELECT AlternateID FROM Orders WHERE ID = 501 AND IsResent = 1"))
    Assert.InRange(Date.ParseExact(LocalParam("LastTransferReceipt"), "yyyyMMdd HH:mm:ss", Nothing), Now.AddMinutes(-11), Now.AddMinutes(-9))

    Dim up = Query(WebBase, "SELECT ToBranch, SrcUniqueID, WayBillID, Address FROM CallDeliveries WHERE UniqueID IN (8000, 8001)")
    Assert.Equal(1, up.Rows.Count)
    Assert.Equal(3, up.Rows(0)("ToBranch"))
    Assert.Equal(7001, up.Rows(0)("WayBillID"))
    Assert.Equal("local street", up.Rows(0)("Address"))
    Assert.Equal("O'Neil", Scalar(WebBase, "SELECT CourierName FROM WayBills WHERE UniqueID = 7001"))
    Assert.Equal("B-601", Scalar(WebBase, "SELECT AlternateID FROM Orders WHERE ID = 601"))
    Assert.Equal("local owner", Scalar(WebBase, "SELECT Owner FROM OrderDatas WHERE ID = 601"))
    Assert.Equal(nn.ToString, LocalParam("LastTransferSendID"))

    ' The web changes both after they were taken, then the office edits 9001: its edit is newer than the
    ' web's change, 9002's take is not, so only 9002 follows the web. (The log keeps seconds.)
    Threading.Thread.Sleep(1100)
    Web("UPDATE CallDeliveries SET Address = 'changed on the web', ModifDate = NOW() WHERE SrcUniqueID IN (9001, 9002)")
    Threading.Thread.Sleep(1100)
    Local("UPDATE CallDeliveries SET Receiver = 'office' WHERE SrcUniqueID = 9001")
    dm.StartTransfer()
    Assert.True(dm.ErrorText = "", dm.ErrorText)
    Assert.Equal({"web street", "changed on the web"}, Query(LocalBase, "SELECT Address FROM CallDeliveries WHERE OrderID = 501 ORDER BY SrcUniqueID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    dm.Dispose()
  End Sub

  <Fact>
  Public Sub ClosedTransferForwardsDeliveriesPassedToBranchOneWithTheirWayBillsAfterItsMark()
    ResetDatabases(Branch:=2)
    UseSettings()
    Dim before As Integer = LocalDelivery(8101, 8100, 1, LocalWayBill(7101), DBNull.Value, 3)
    LocalDelivery(8201, 8200, 2, LocalWayBill(7201), DBNull.Value, 3)
    ' The branch's own delivery (SrcUniqueID = UniqueID) stays.
    LocalDelivery(8401, 8401, 1, LocalWayBill(7401), DBNull.Value, 3)
    Dim nn As Integer = LocalDelivery(8301, 8300, 1, LocalWayBill(7301), DBNull.Value, 3)
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('LastTransferClosedID', @p0)", before.ToString)

    Dim dm = InitializedImporter()
    dm.ClosedTransfer()
    Assert.True(dm.ErrorText = "", dm.ErrorText)
    Assert.Equal({7301}, Query(WebBase, "SELECT UniqueID FROM WayBills").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    Assert.Equal({"8301 1 8300 7301 local street"}, Query(WebBase, "SELECT CONCAT_WS(' ', UniqueID, ToBranch, SrcUniqueID, WayBillID, Address) FROM CallDeliveries").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    Assert.Equal(nn.ToString, LocalParam("LastTransferClosedID"))
    ' A pass that finds nothing new keeps the mark.
    dm.ClosedTransfer()
    Assert.Equal(nn.ToString, LocalParam("LastTransferClosedID"))
    dm.Dispose()
  End Sub

  <Fact>
  Public Sub ADeliveryTakenDownOnOnePassIsNotTakenAgainOnTheNext()
    ResetDatabases(Branch:=2)
    UseSettings()
    WebDelivery(9001, 2, Now.AddHours(-1))
    Dim dm = InitializedImporter()
    dm.StartTransfer()
    ' The next pass reads it again (it looks 10 minutes back); the log of its insert marks it as taken.
    dm.StartTransfer()
    Assert.True(dm.ErrorText = "", dm.ErrorText)
    Assert.Equal(1L, Scalar(LocalBase, "SELECT COUNT(*) FROM CallDeliveries WHERE SrcUniqueID = 9001"))
    dm.Dispose()
  End Sub

End Class
