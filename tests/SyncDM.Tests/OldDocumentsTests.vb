''' <summary>
''' Checks the removal of orders older than KeepMonthDoc months, locally and on the web. Orders,
''' order data, waybills and deliveries are seeded either three months back or one month back. The
''' tests check which rows each delete takes, how it falls back when the setting is out of range,
''' and that the menu items show and act only at the center. A synchro pass is needed before the
''' items become available.
''' </summary>
Public Class OldDocumentsTests

  ''' <summary>
  ''' Three months back is older than the default keep of two months; one month back is within it.
  ''' </summary>
  Private Shared ReadOnly Old As Date = Now.AddMonths(-3)
  Private Shared ReadOnly Recent As Date = Now.AddMonths(-1)

  ''' <summary>An order sent at Sent, locally and on the web.</summary>
  Private Shared Sub Order(ByVal ID As Integer, ByVal Sent As Date)
    Local("INSERT INTO Orders (ID, Sent, BranchID) VALUES (@p0, @p1, 1)", ID, Sent)
    Web("INSERT INTO Orders (ID, Sent, BranchID, ProjectID) VALUES (@p0, @p1, 1, 0)", ID, Sent)
  End Sub

  ''' <summary>The order data of orders 1 and 2, with empty texts.</summary>
  Private Shared Sub OrderData(ByVal Database As String)
    Query(Database, "INSERT INTO OrderDatas (ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone) VALUES (1, '', '', '', '', '', '', '', '', ''), (2, '', '', '', '', '', '', '', '', '')")
  End Sub

  ''' <summary>
  ''' ToList reads the rows at once, before the assertion compares them.
  ''' </summary>
  Private Shared Function Ids(ByVal Database As String, ByVal Sql As String) As IEnumerable(Of Integer)
    Return Query(Database, Sql).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList
  End Function

  <Fact>
  Public Sub TheDeletesRemoveWhatIsOlderThanKeepMonthDocAndKeepTheRest()
    ResetDatabases(Branch:=1)
    UseSettings()
    Order(1, Old) : Order(2, Recent)
    OrderData(LocalBase) : OrderData(WebBase)
    Local("INSERT INTO WayBills (ID, CreateDate, BranchID) VALUES (1, @p0, 1), (2, @p1, 1)", Old, Recent)
    ' By its order, by its waybill, and neither.
    Local("INSERT INTO CallDeliveries (ID, OrderID, WayBillID) VALUES (1, 1, 2), (2, 2, 1), (3, 2, 2)")
    Web("INSERT INTO WayBills (UniqueID, CreateDate, BranchID) VALUES (11, @p0, 1), (12, @p1, 1), (13, @p1, 1)", Old, Recent)
    ' Web deliveries point at waybills by UniqueID (11, 12, 13), not by ID.
    Web("INSERT INTO CallDeliveries (ID, CallTime, WayBillID, SortOrder) VALUES (1, @p0, 13, 0), (2, @p1, 11, 0), (3, @p1, 12, 0)", Old, Recent)

    Dim dm = InitializedImporter()
    dm.DeleteOldLocalDoc()
    ' Delivery 1 goes with its old order 1, delivery 2 goes with its old waybill 1, and delivery 3
    ' points at neither, so it stays.
    Assert.Equal({3}, Ids(LocalBase, "SELECT ID FROM CallDeliveries"))
    Assert.Equal({2}, Ids(LocalBase, "SELECT ID FROM Orders"))
    Assert.Equal({2}, Ids(LocalBase, "SELECT ID FROM OrderDatas"))
    Assert.Equal({2}, Ids(LocalBase, "SELECT ID FROM WayBills"))
    ' The local delete writes the default 2 into GlobalSettings when the setting is absent.
    Assert.Equal("2", LocalParam("KeepMonthDoc"))

    dm.DeleteOldInternetDoc()
    Assert.True(dm.ErrorText = "", dm.ErrorText)
    ' Delivery 1 is old by CallTime and goes, while 2 and 3 are recent and stay.
    Assert.Equal({2, 3}, Ids(WebBase, "SELECT ID FROM CallDeliveries ORDER BY ID"))
    Assert.Equal({2}, Ids(WebBase, "SELECT ID FROM Orders"))
    Assert.Equal({2}, Ids(WebBase, "SELECT ID FROM OrderDatas"))
    ' 11 is old, though a delivery points to it; 13 is recent, but its only delivery went.
    Assert.Equal({12}, Ids(WebBase, "SELECT UniqueID FROM WayBills"))
    dm.Dispose()
  End Sub

  <Fact>
  Public Sub AKeepMonthDocOutOfRangeFallsBackToTwo()
    ResetDatabases(Branch:=1)
    UseSettings()
    Order(1, Old) : Order(2, Recent)
    Dim dm = InitializedImporter()
    ' 13, and later 0, lie outside the accepted range, so each run still takes only order 1, just
    ' as with 2.
    Local("INSERT INTO GlobalSettings (Name, Value) VALUES ('KeepMonthDoc', '13')")
    dm.DeleteOldLocalDoc()
    Assert.Equal({2}, Ids(LocalBase, "SELECT ID FROM Orders"))
    Local("UPDATE GlobalSettings SET Value = '0' WHERE Name = 'KeepMonthDoc'")
    dm.DeleteOldInternetDoc()
    Assert.Equal({2}, Ids(WebBase, "SELECT ID FROM Orders"))
    dm.Dispose()
  End Sub

  <Fact>
  Public Sub TheRemoveOrdersMenuItemsShowAndWorkAtTheCenterOnly()
    For Each branch In {1, 2}
      ResetDatabases(branch)
      WriteSettings()
      Dim form As SyncDM.frmMain = StartMainForm()
      Try
        Assert.False(form.RemoveOldLocalOrdersToolStripMenuItem.Available)
        ' As pass 2, the pass leaves out the first pass's version check on the update server.
        SyncDM.StartCount = 1
        form.SynchroNowToolStripMenuItem.PerformClick()
        Assert.Equal(branch = 1, form.RemoveOldLocalOrdersToolStripMenuItem.Available)
        Assert.Equal(branch = 1, form.RemoveOldInternetOrdersToolStripMenuItem.Available)

        Order(1, Old) : Order(2, Recent)
        form.RemoveOldLocalOrdersToolStripMenuItem.PerformClick()
        form.RemoveOldInternetOrdersToolStripMenuItem.PerformClick()
        ' At branch 2 both clicks only log and delete nothing.
        Dim kept = If(branch = 1, {2}, {1, 2})
        Assert.Equal(kept, Ids(LocalBase, "SELECT ID FROM Orders ORDER BY ID"))
        Assert.Equal(kept, Ids(WebBase, "SELECT ID FROM Orders ORDER BY ID"))
        If branch = 2 Then
          Assert.Contains("Remove old orders on Local Server. IsCenter = False", LogText())
          Assert.Contains("Remove old orders on Internet Server. IsCenter = False", LogText())
        End If
      Finally
        form.Dispose()
      End Try
    Next
  End Sub

End Class
