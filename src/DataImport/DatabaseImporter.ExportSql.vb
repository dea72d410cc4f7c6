Imports MySql.Data.MySqlClient
Imports System.Xml
Imports System.Data.SqlClient
Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Builds a MySQL statement pair for the CallDeliveries row named by the LogUpdate entry whose
    ''' NN equals ID. The first statement is a DELETE matching UniqueID and SrcUniqueID, and the
    ''' second is a REPLACE INTO whose VALUES list is assembled in T-SQL. In that list every text
    ''' value has its single quotes doubled and is wrapped in quotes, dates use CONVERT style 120,
    ''' and nullable columns become the bare word NULL. The column order in the SELECT must stay
    ''' aligned with the REPLACE column list. Returns an empty string when there is nothing to send.
    ''' </summary>
    Private Function CreateCallDeliverySQL(ByVal ID As Integer) As String
        Dim CSQL As String = ""
        _Error = True
        Dim r As Object
        Try

            ' The batch reads and writes the temp table #CDEX, which must already exist in the
            ' session of SQLCommand1's connection. It compares the log ModifDate with the date
            ' stored in #CDEX for the row's UniqueID, using a sentinel date when none is stored.
            ' Only when the log is newer does it stamp #CDEX with the current time (insert for the
            ' sentinel case, update otherwise) and select the statement, so a row already handled
            ' since its last change produces no result. If no LogUpdate row matches, @ModifDateLU
            ' stays NULL, the IF is not true and nothing is selected.
            SQLCommand1.CommandText = "DECLARE @com nvarchar(MAX) " & vbCrLf & _
            "DECLARE @com1 nvarchar(MAX) " & vbCrLf & _
            "DECLARE @CurDate datetime " & vbCrLf & _
            "DECLARE @ModifDateLU datetime " & vbCrLf & _
            "DECLARE @ModifDateCDEX datetime " & vbCrLf & _
            "DECLARE @UniqueID int " & vbCrLf & _
            "DECLARE @SrcUniqueID int " & vbCrLf & _
            "SET @CurDate = getdate() " & vbCrLf & _
            "SELECT  @UniqueID = CallDeliveries.UniqueID, @ModifDateLU = LogUpdate.ModifDate, @SrcUniqueID = CallDeliveries.SrcUniqueID, @ModifDateCDEX = ISNULL(#CDEX.ModifDate, '20000101') " & vbCrLf & _
            "FROM CallDeliveries INNER JOIN LogUpdate ON CallDeliveries.ID = LogUpdate.KeyValue LEFT JOIN #CDEX ON CallDeliveries.UniqueID = #CDEX.UniqueID " & vbCrLf & _
            "WHERE LogUpdate.NN = " & ID & vbCrLf & _
            "IF @ModifDateLU > @ModifDateCDEX " & vbCrLf & _
            "BEGIN IF @ModifDateCDEX = '20000101' " & vbCrLf & _
            "INSERT INTO #CDEX (UniqueID, ModifDate) VALUES(@UniqueID, @CurDate) " & vbCrLf & _
            "ELSE " & vbCrLf & _
            "UPDATE #CDEX SET ModifDate = @CurDate WHERE UniqueID = @UniqueID " & vbCrLf & _
            "SELECT @com = CASE WHEN CallDeliveries.ClientID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.ClientID as nvarchar(50)) END + ',' +CASE WHEN CallDeliveries.CallTime IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), CallDeliveries.CallTime, 120) + '''' END + ',' +CASE WHEN CallDeliveries.StartTime IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.StartTime, 120) + '''' END + ',' +CASE WHEN CallDeliveries.ReceiveTime IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.ReceiveTime, 120) + '''' END  + ',' +CASE WHEN CallDeliveries.BackTime IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.BackTime, 120) + '''' END + ',' + CASE WHEN CallDeliveries.ValidTill IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.ValidTill, 120) + '''' END + ',' + " & _
             " CASE WHEN CallDeliveries.Receiver IS NULL THEN 'NULL' ELSE  '''' + REPLACE(CallDeliveries.Receiver, '''', '''''') + '''' END + ',' + CASE WHEN CallDeliveries.Requirements IS NULL THEN 'NULL' ELSE  '''' + REPLACE(CallDeliveries.Requirements, '''', '''''') + '''' END + ',' + " & _
             "CASE WHEN CallDeliveries.Problems IS NULL THEN 'NULL' ELSE  '''' + REPLACE(CallDeliveries.Problems, '''', '''''') + '''' END + ',' + " & _
             "CASE WHEN CallDeliveries.State IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.State as nvarchar(5)) END + ',' +" & _
             "'''' + REPLACE(CallDeliveries.Address, '''', '''''') + '''' + ',' + " & _
             "'''' + REPLACE(CallDeliveries.Quantity, '''', '''''') + '''' + ',' + " & _
             "CASE WHEN CallDeliveries.OrderID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.OrderID as nvarchar(50)) END + ',' + " & _
             "'''' + REPLACE(CallDeliveries.Comments, '''', '''''') + '''' + ',' + " & _
             "CAST(CallDeliveries.SortOrder AS nvarchar(50)) + ',' + " & _
             "CASE WHEN WayBills.UniqueID IS NULL THEN 'NULL' ELSE CAST(WayBills.UniqueID as nvarchar(50)) END + ',' +" & _
             "CAST(CallDeliveries.IsReceiverModified AS nvarchar(50)) + ',' + " & _
             "CASE WHEN CallDeliveries.UniqueID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.UniqueID as nvarchar(50)) END + ',' +" & _
             "CASE WHEN LogUpdate.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), LogUpdate.ModifDate, 120) + '''' END + ',' + " & _
             "CASE WHEN CallDeliveries.ToBranch IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.ToBranch as nvarchar(50)) END + ',' + " & _
             "CASE WHEN CallDeliveries.SrcUniqueID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.SrcUniqueID as nvarchar(50)) END  " & _
             "FROM CallDeliveries INNER JOIN LogUpdate ON CallDeliveries.ID = LogUpdate.KeyValue LEFT JOIN WayBills ON CallDeliveries.WayBillID = WayBills.ID " & _
             "WHERE LogUpdate.NN = " & ID & " AND  CAST(ROUND(CallDeliveries.UniqueID / 1000000, 0, 1) AS int) = " & Branch & vbCrLf & _
             "SET @com1 = 'DELETE FROM CallDeliveries WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + " & vbCrLf & _
             " ' AND SrcUniqueID ' " & _
             " + CASE WHEN @SrcUniqueID IS NULL THEN ' IS NULL' ELSE ' = ' + CAST(@SrcUniqueID as nvarchar(50)) END + " & vbCrLf & _
             "'; REPLACE INTO CallDeliveries (ClientID, CallTime, StartTime, ReceiveTime, BackTime, ValidTill, Receiver, Requirements, Problems, State, Address, Quantity, OrderID, Comments, SortOrder, WayBillID, IsReceiverModified, UniqueID, ModifDate, ToBranch, SrcUniqueID) ' " & _
            " + 'VALUES(' + @com + '); ' " & vbCrLf & _
            "SELECT @com1 " & vbCrLf & _
            "END "
            ' The @com query also requires UniqueID, integer-divided by 1000000 and truncated, to
            ' equal Branch, so UniqueID 3000125 passes only for Branch 3. When that filter fails,
            ' or an unguarded text column such as Address or Comments is NULL, @com is NULL and,
            ' under SQL Server's default null concatenation, @com1 becomes NULL too. #CDEX has
            ' already been stamped by then. The DELETE uses IS NULL for a null SrcUniqueID because
            ' = NULL never matches. WayBillID receives the waybill's UniqueID, not its ID.
            r = SQLCommand1.ExecuteScalar()
        Catch Ex As SqlException
            ' Failures are appended to _ErrorText with a timestamp rather than thrown; r stays
            ' Nothing, so the method falls through and returns an empty string.
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf & Ex.Message & vbCrLf & Ex.Procedure
        Catch Ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & Ex.Message & vbCrLf & Ex.StackTrace & vbCrLf & Ex.Source
        End Try
        ' ExecuteScalar yields Nothing when the batch selects no row and DBNull when it selects
        ' NULL. IsDBNull catches the second, and Len(Nothing) is 0 in Visual Basic, so both cases
        ' end with CSQL left empty.
        If Not IsDBNull(r) Then
            If Len(r) > 0 Then
                CSQL = r
                ' MySQL treats a backslash inside a quoted string as an escape character, so each
                ' one is doubled to arrive unchanged; a stored value a\b becomes a\\b in the
                ' statement. This runs over the whole text, including the parts built server-side.
                CSQL = Replace(CSQL, "\", "\\")
            End If
        End If
        Return CSQL
    End Function

    ''' <summary>
    ''' Builds one MySQL REPLACE INTO for the OrderDatas row named by the LogUpdate entry with NN
    ''' equal to ID. Only rows whose matching Orders row has BranchID equal to Branch qualify.
    ''' Returns an empty string when no row qualifies or the query fails.
    ''' </summary>
    Private Function CreateOrderDatasSQL(ByVal ID As Integer) As String
        Dim CSQL As String = ""
        _Error = True
        Dim r As Object
        Try
            ' The query concatenates the column values into a single VALUES list, quote-doubling
            ' every text field. Only ModifDate is null-guarded, so a NULL in any text column makes
            ' the whole expression NULL and the row is skipped as if absent.
            SQLCommand1.CommandText = "SELECT     CAST(OrderDatas.ID AS nvarchar(50)) + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Address, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Owner, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Telephone, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Client, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Project, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Email, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.Payment, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.PaymentAddr, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(OrderDatas.PaymentPhone, '''', '''''') + '''' + ',' + " & _
                          "CASE WHEN LogUpdate.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), LogUpdate.ModifDate, 120) + '''' END " & _
            "FROM OrderDatas INNER JOIN LogUpdate ON OrderDatas.ID = LogUpdate.KeyValue INNER JOIN Orders ON OrderDatas.ID = Orders.ID " & _
            "WHERE Orders.BranchID = " & Branch & " AND LogUpdate.NN = " & ID
            r = SQLCommand1.ExecuteScalar()
        Catch Ex As SqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf & Ex.Message & vbCrLf & Ex.Procedure
            ' Unlike CreateCallDeliverySQL, this catch also closes conCopyM_Exec.
            conCopyM_Exec.Close()
        Catch Ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & Ex.Message & vbCrLf & Ex.StackTrace & vbCrLf & Ex.Source
            conCopyM_Exec.Close()
        End Try
        If Not IsDBNull(r) Then
            If Len(r) > 0 Then
                ' The field order here must match the SELECT list above; r supplies everything
                ' between the parentheses.
                CSQL = "REPLACE INTO OrderDatas ( ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone, ModifDate) " & vbCrLf & _
                "VALUES (" & r & ") "
                CSQL = Replace(CSQL, "\", "\\")
            End If
        End If
        Return CSQL
    End Function

    ''' <summary>
    ''' Builds one MySQL REPLACE INTO for the Orders row logged under NN = ID, but only when
    ''' Orders.BranchID equals Branch, so an order of another branch returns an empty string.
    ''' </summary>
    Private Function CreateOrdersSQL(ByVal ID As Integer) As String
        Dim CSQL As String = ""
        _Error = True
        Dim r As Object
        Try
            ' Flag columns are cast to text as their numeric values, and Sent is converted with
            ' style 120 without a NULL guard. CustomerID, ArchitectID, AlternateID and ModifDate
            ' become NULL when missing. ModifDate is taken from LogUpdate, not from Orders.
            SQLCommand1.CommandText = "SELECT     CAST(Orders.ID AS nvarchar(50)) + ',' + " & _
                          "CASE WHEN Orders.CustomerID IS NULL THEN 'NULL' ELSE CAST(Orders.CustomerID as nvarchar(50)) END + ',' +" & _
                          "CASE WHEN Orders.ArchitectID IS NULL THEN 'NULL' ELSE CAST(Orders.ArchitectID as nvarchar(50)) END + ',' +" & _
                          "'''' + CONVERT(nvarchar(50), Orders.Sent, 120) + '''' + ',' +" & _
                          "CAST(Orders.ProjectID AS nvarchar(50)) + ',' + " & _
                          "CAST(Orders.IsBindedToCustomer AS nvarchar(5)) + ',' + " & _
                          "CASE WHEN Orders.AlternateID IS NULL THEN 'NULL' ELSE  '''' + REPLACE(Orders.AlternateID, '''', '''''') + '''' END + ',' + " & _
                          "CAST(Orders.IsPrinted AS nvarchar(5)) + ',' + " & _
                          "CAST(Orders.BranchID AS nvarchar(50)) + ',' +" & _
                          "CASE WHEN LogUpdate.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), LogUpdate.ModifDate, 120) + '''' END + ',' + " & _
                        "CAST(Orders.IsResent AS nvarchar(50)) " & _
            "FROM Orders INNER JOIN LogUpdate ON Orders.ID = LogUpdate.KeyValue " & _
            "WHERE Orders.BranchID = " & Branch & " AND LogUpdate.NN = " & ID
            r = SQLCommand1.ExecuteScalar()
        Catch Ex As SqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf & Ex.Message & vbCrLf & Ex.Procedure
            conCopyM_Exec.Close()
        Catch Ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & Ex.Message & vbCrLf & Ex.StackTrace & vbCrLf & Ex.Source
            conCopyM_Exec.Close()
        End Try
        If Not IsDBNull(r) Then
            If Len(r) > 0 Then
                ' Eleven columns, in the same order as the concatenated SELECT; adding a column
                ' means editing both places.
                CSQL = "REPLACE INTO Orders (  ID, CustomerID, ArchitectID, Sent, ProjectID, IsBindedToCustomer, AlternateID, IsPrinted, BranchID, ModifDate, IsResent) " & vbCrLf & _
                "VALUES (" & r & ") "
                CSQL = Replace(CSQL, "\", "\\")
            End If
        End If
        Return CSQL
    End Function

    ''' <summary>
    ''' Builds one MySQL REPLACE INTO for the WayBills row logged under NN = ID and owned by Branch.
    ''' The export carries UniqueID instead of the local ID, and copies CourierName from Couriers
    ''' along with it.
    ''' </summary>
    Private Function CreateWayBillsSQL(ByVal ID As Integer) As String
        Dim CSQL As String = ""
        _Error = True
        Dim r As Object
        Try
            ' The LEFT OUTER JOIN keeps a waybill with no courier, and ISNULL turns the missing
            ' name into an empty value. Such a row is still exported, with CourierID NULL and an
            ' empty quoted name.
            SQLCommand1.CommandText = "SELECT  CASE WHEN WayBills.CourierID IS NULL THEN 'NULL' ELSE CAST(WayBills.CourierID as nvarchar(50)) END + ',' + " & _
                          "CASE WHEN WayBills.CreateDate IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), WayBills.CreateDate, 120) + '''' END + ',' + " & _
                          "CAST(WayBills.Complete AS nvarchar(5)) + ',' + " & _
                          "CAST(WayBills.BranchID AS nvarchar(50)) + ',' + " & _
                         "CASE WHEN WayBills.UniqueID IS NULL THEN 'NULL' ELSE CAST(WayBills.UniqueID as nvarchar(50)) END + ',' + " & _
                            "'''' + REPLACE(ISNULL(Couriers.CourierName, ''), '''', '''''') + '''' + ',' + " & _
                            "CASE WHEN LogUpdate.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), LogUpdate.ModifDate, 120) + '''' END " & _
            "FROM WayBills INNER JOIN LogUpdate ON WayBills.ID = LogUpdate.KeyValue LEFT OUTER JOIN Couriers ON WayBills.CourierID = Couriers.ID " & _
            "WHERE LogUpdate.NN = " & ID & " AND  WayBills.BranchID = " & Branch
            r = SQLCommand1.ExecuteScalar()
        Catch Ex As SqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf & Ex.Message & vbCrLf & Ex.Procedure
            conCopyM_Exec.Close()
        Catch Ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & Ex.Message & vbCrLf & Ex.StackTrace & vbCrLf & Ex.Source
            conCopyM_Exec.Close()
        End Try
        If Not IsDBNull(r) Then
            If Len(r) > 0 Then
                ' Column order matches the SELECT, CourierID first and ModifDate last.
                CSQL = "REPLACE INTO WayBills ( CourierID, CreateDate, Complete, BranchID, UniqueID, CourierName, ModifDate) " & vbCrLf & _
                "VALUES (" & r & ") "
                CSQL = Replace(CSQL, "\", "\\")
            End If
        End If
        Return CSQL
    End Function

    ''' <summary>
    ''' Builds one MySQL REPLACE INTO for the Clients row logged under NN = ID. No Branch filter
    ''' applies, so every logged client is exported regardless of branch.
    ''' </summary>
    Private Function CreateClientsSQL(ByVal ID As Integer) As String
        Dim CSQL As String = ""
        _Error = True
        Dim r As Object
        Try
            ' ModifDate here comes from Clients itself rather than from LogUpdate. Only Comments
            ' and ModifDate are null-guarded. A NULL in another text column such as Fax nulls the
            ' whole expression, and the method returns an empty string.
            SQLCommand1.CommandText = "SELECT CAST(Clients.ID AS nvarchar(50)) + ',' + " & _
                          "'''' + REPLACE(Clients.ClientName, '''', '''''') + '''' + ',' + " & _
                          "CAST(Clients.ClientTypeID AS nvarchar(50)) + ',' + " & _
                          "'''' + REPLACE(Clients.ContactPerson, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.Mobile, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.Telephone, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.City, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.Street, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.IndexCode, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.Fax, '''', '''''') + '''' + ',' + " & _
                          "'''' + REPLACE(Clients.Email, '''', '''''') + '''' + ',' + " & _
                          "CAST(Clients.Locked AS nvarchar(5)) + ',' + " & _
                          "CASE WHEN Clients.Comments IS NULL THEN 'NULL' ELSE  '''' + REPLACE(Clients.Comments, '''', '''''') + '''' END + ',' + " & _
                          "CAST(Clients.ClientNum AS nvarchar(50)) + ',' + " & _
                          "CASE WHEN Clients.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), Clients.ModifDate, 120) + '''' END " & _
             "FROM Clients INNER JOIN LogUpdate ON Clients.ID = LogUpdate.KeyValue " & _
            "WHERE LogUpdate.NN = " & ID
            r = SQLCommand1.ExecuteScalar()
        Catch Ex As SqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf & Ex.Message & vbCrLf & Ex.Procedure
            conCopyM_Exec.Close()
        Catch Ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & Ex.Message & vbCrLf & Ex.StackTrace & vbCrLf & Ex.Source
            conCopyM_Exec.Close()
        End Try
        If Not IsDBNull(r) Then
            If Len(r) > 0 Then
                ' Fifteen columns; the order must stay aligned with the SELECT list, including
                ' Comments and ClientNum near the end.
                CSQL = "REPLACE INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, " & _
                "Locked, Comments, ClientNum, ModifDate) " & vbCrLf & _
                "VALUES (" & r & ") "
                CSQL = Replace(CSQL, "\", "\\")
            End If
        End If
        Return CSQL
    End Function

End Class
End Namespace
