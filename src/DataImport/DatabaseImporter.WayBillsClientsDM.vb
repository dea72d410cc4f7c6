' Moves order and waybill data between a remote MySQL server and the SQL Server copy database
' reached through conCopyM_Exec, and keeps the copy's ClientsDM table in step with MySQL orders.
' AddLostOrder pulls one missing order from MySQL into SQL Server, and SendWayBills goes the other
' way: SQL Server builds a MySQL statement from a WayBills row, which is then run remotely.
' ReceiptClientsDM walks MySQL orders changed since a stored checkpoint, upserts a ClientsDM row
' for each, and advances the checkpoint "LastCheckClientsDM". Each method calls ConnectMSSQL when
' conCopyM_Exec is not open and stops if that sets _Error. Failures are appended to the shared
' _ErrorText with a timestamp.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Returns at once for IDs below 1, and also when the copy database already has the order.
    ''' Otherwise it reads that order from MySQL and upserts it into SQL Server, keeping the MySQL
    ''' ID as the key.
    ''' </summary>
    Private Sub AddLostOrder(ByVal OrderID As Integer)
        Dim MySQLCmd As New MySqlCommand
        Dim MySQLConn As New MySqlConnection
        Dim MyReader As MySql.Data.MySqlClient.MySqlDataReader
        Dim oRes() As Object, Query As String
        Dim ColumnCount As Integer
        Dim Chek As Integer
        Dim SQLCmd1 As New SqlCommand
        If OrderID < 1 Then
            Exit Sub
        End If
        Try
            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            SQLCmd1.Connection = conCopyM_Exec
            SQLCmd1.CommandTimeout = 600
            SQLCmd1.CommandText = "SELECT ID FROM Orders WHERE ID =" & OrderID
            ' ExecuteScalar gives Nothing when no row matches, which converts to 0 in the Integer,
            ' so a missing order falls through to the import.
            Chek = SQLCmd1.ExecuteScalar()
            If IsNumeric(Chek) AndAlso Chek > 0 Then
                Exit Sub
            End If

            MySQLConn.ConnectionString = _remoteConnectionString
            MySQLConn.Open()
            MySQLCmd.Connection = MySQLConn
            MySQLCmd.CommandType = CommandType.Text
            MySQLCmd.CommandTimeout = 900
            ' IFNULL turns a missing CustomerID or ArchitectID into the text 'NULL', and
            ' ToSqlIdValue maps that text back to DBNull. Column 9 (ModifDate) is read but never
            ' sent.
            Query = "SELECT ID, CAST(IFNULL(CustomerID, 'NULL') AS char(20)), CAST(IFNULL(ArchitectID, 'NULL') AS char(20)), Sent, ProjectID, IsBindedToCustomer," & _
                "IFNULL(AlternateID, 'NULL'), IsPrinted, BranchID, ModifDate, IsResent FROM Orders WHERE ID = " & OrderID
            MySQLCmd.CommandText = Query
            MyReader = MySQLCmd.ExecuteReader
            ColumnCount = MyReader.FieldCount()
            ' ReDim gives ColumnCount + 1 slots, one more than the loop fills; with 11 columns the
            ' indexes 0 to 10 are used.
            ReDim oRes(ColumnCount)
            Do While MyReader.Read = True
                For i = 0 To ColumnCount - 1
                    oRes(i) = MyReader.GetValue(i)
                Next
                ' Any customer or architect ID with no matching Clients row is replaced by NULL,
                ' so the stored IDs always point at an existing client. The batch then updates the
                ' existing order, or inserts under IDENTITY_INSERT so the explicit ID is accepted
                ' and the table setting is switched back off afterwards.
                Query = "DECLARE @ArchitectID as int " & _
                "DECLARE @CustomerID as int " & _
                " SET @CustomerID = @pCustomerID SET @ArchitectID = @pArchitectID " & _
                "IF NOT EXISTS(SELECT [ID] FROM Clients WHERE [ID] = @CustomerID) " & vbCrLf & _
                " SET @CustomerID = NULL " & _
                "IF NOT EXISTS(SELECT [ID] FROM Clients WHERE [ID] = @ArchitectID) " & vbCrLf & _
                " SET @ArchitectID = NULL " & _
                "IF EXISTS(SELECT [ID] FROM Orders WHERE [ID] = @pID) " & vbCrLf & _
                "UPDATE Orders SET CustomerID = @CustomerID " & _
                ", ArchitectID = @ArchitectID " & _
                ", Sent = @pSent" & _
                ", ProjectID = @pProjectID" & _
                ", IsBindedToCustomer = @pIsBindedToCustomer" & _
                ", AlternateID = @pAlternateID, IsPrinted = " & _
                "@pIsPrinted, BranchID = @pBranchID, IsResent = @pIsResent WHERE [ID] = @pID " & vbCrLf & _
                "ELSE " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "SET IDENTITY_INSERT Orders ON " & _
                "INSERT INTO Orders(ID, CustomerID, ArchitectID, Sent, ProjectID, IsBindedToCustomer," & _
                "AlternateID, IsPrinted, BranchID, IsResent) " & vbCrLf & _
                "VALUES(@pID, @CustomerID, @ArchitectID, " & _
                "@pSent, @pProjectID, @pIsBindedToCustomer" & _
                ", @pAlternateID, @pIsPrinted, @pBranchID, @pIsResent)" & vbCrLf & _
                "SET IDENTITY_INSERT Orders OFF " & vbCrLf & _
                "END "

                ' SQLCommand1 is a shared command, so its text and parameters are replaced for
                ' each row read.
                SQLCommand1.CommandText = Query
                SQLCommand1.Parameters.Clear()
                SQLCommand1.Parameters.AddWithValue("@pID", ToSqlParamValue(oRes(0)))
                SQLCommand1.Parameters.AddWithValue("@pCustomerID", ToSqlIdValue(oRes(1)))
                SQLCommand1.Parameters.AddWithValue("@pArchitectID", ToSqlIdValue(oRes(2)))
                ' Sent is passed as text in the yyyyMMdd HH:mm:ss form rather than as a date
                ' value.
                SQLCommand1.Parameters.AddWithValue("@pSent", Format(oRes(3), "yyyyMMdd HH:mm:ss"))
                SQLCommand1.Parameters.AddWithValue("@pProjectID", ToSqlParamValue(oRes(4)))
                SQLCommand1.Parameters.AddWithValue("@pIsBindedToCustomer", ToSqlParamValue(oRes(5)))
                SQLCommand1.Parameters.AddWithValue("@pAlternateID", ToSqlParamValue(oRes(6)))
                SQLCommand1.Parameters.AddWithValue("@pIsPrinted", ToSqlParamValue(oRes(7)))
                SQLCommand1.Parameters.AddWithValue("@pBranchID", ToSqlParamValue(oRes(8)))
                ' IsResent sits at index 10 because index 9 holds the skipped ModifDate.
                SQLCommand1.Parameters.AddWithValue("@pIsResent", ToSqlParamValue(oRes(10)))
                Try
                    SQLCommand1.ExecuteScalar()
                Finally
                    ' Clearing in Finally keeps the shared command from carrying this order's
                    ' parameters into its next use, even when the write throws.
                    SQLCommand1.Parameters.Clear()
                End Try
            Loop

        Catch SqlexError As SqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error! Error N " & SqlexError.Number & vbCrLf & _
                SqlexError.Message & vbCrLf & SqlexError.Procedure & vbCrLf & Query
            conCopyM_Exec.Close()
            Call PCH(_ErrorText, True, False)
        Catch exError As MySql.Data.MySqlClient.MySqlException
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & _
                exError.Message & vbCrLf & Query & vbCrLf & vbCrLf & _
                exError.StackTrace & vbCrLf & exError.Source
            Call PCH(_ErrorText, True, False)

        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbCrLf & ex.Message & vbCrLf & _
                ex.StackTrace & vbCrLf & ex.Source & vbCrLf & Query
            conCopyM_Exec.Close()
            Call PCH(_ErrorText, True, False)
        Finally
            ' Also runs on the early Exit Sub taken when the order already exists, because Exit
            ' Sub inside Try still passes through Finally.
            If MySQLConn IsNot Nothing AndAlso MySQLConn.State = ConnectionState.Open Then
                MySQLConn.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Nothing and DBNull become DBNull.Value, and anything else is sent as its string form,
    ''' leaving SQL Server to convert it to the column type.
    ''' </summary>
    Private Shared Function ToSqlParamValue(ByVal value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
        Return Convert.ToString(value)
    End Function

    ''' <summary>
    ''' Also treats the text "NULL" as DBNull, ignoring case and surrounding spaces; " null " gives
    ''' DBNull and "42" stays "42".
    ''' </summary>
    Private Shared Function ToSqlIdValue(ByVal value As Object) As Object
        Dim result As Object = ToSqlParamValue(value)
        If Not IsDBNull(result) AndAlso String.Equals(CStr(result).Trim(), "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return DBNull.Value
        End If
        Return result
    End Function

    ''' <summary>
    ''' _Error starts True and is cleared only once every step has succeeded, so callers can read it
    ''' as the result.
    ''' </summary>
    Private Sub SendWayBills(ByVal ID As Integer)
        Dim MySQLCmd As New MySqlCommand
        Dim MySQLConn As New MySqlConnection
        Dim SQLCmd1 As New SqlCommand
        Dim str1 As Object
        Dim CommandText As String
        _Error = True
        Try
            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            SQLCmd1.Connection = conCopyM_Exec
            SQLCmd1.CommandTimeout = 600

            ' SQL Server writes the MySQL statement as text. It deletes the remote waybill with
            ' the same UniqueID whose ModifDate is older than the latest LogUpdate date for this
            ' ID (TableID 5). It then inserts this row's values as literals, but only when that
            ' date is newer than the largest remote ModifDate for the UniqueID, or newer than
            ' 2000-01-01 when none exists. Dates use style 120, and quotes in CourierName are
            ' doubled. The IFNULL runs on MySQL, not here. With no matching waybill or LogUpdate
            ' row, the concatenation returns NULL.
            SQLCmd1.CommandText = "DECLARE @com nvarchar(MAX) " & vbCrLf & _
            "DECLARE @com1 nvarchar(MAX) " & vbCrLf & _
            "DECLARE @CurDate datetime " & vbCrLf & _
            "DECLARE @ModifDate datetime " & vbCrLf & _
            "DECLARE @UniqueID int " & vbCrLf & _
            "SELECT @ModifDate = MAX(ModifDate) FROM LogUpdate WHERE KeyValue = " & ID & " AND TableID = 5 " & vbCrLf & _
            "SELECT @UniqueID = UniqueID FROM WayBills WHERE ID = " & ID & vbCrLf & _
            "SET @com1 = 'DELETE FROM WayBills WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + " & vbCrLf & _
            "+ ' AND ModifDate < ' + '''' + CONVERT(nvarchar(50), @ModifDate, 120) + '''' + '; " & _
            "INSERT INTO WayBills (CourierID, CreateDate, Complete, BranchID, UniqueID, CourierName, ModifDate)' " & _
            "SELECT @com = CASE WHEN WayBills.CourierID IS NULL THEN 'NULL' ELSE CAST(WayBills.CourierID as nvarchar(50)) END + ' as CourierID,'" & _
                           " + CASE WHEN WayBills.CreateDate IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), WayBills.CreateDate, 120) + '''' END" & _
                           " + ' as CreateDate,' + CAST(WayBills.Complete AS nvarchar(5)) + ' as Complete,'" & _
                           " + CAST(WayBills.BranchID AS nvarchar(50)) + ' as BranchID,'" & _
                           " + CASE WHEN WayBills.UniqueID IS NULL THEN 'NULL' ELSE CAST(WayBills.UniqueID as nvarchar(50)) END" & _
                           " + ' as UniqueID,' + '''' + REPLACE(ISNULL(CourierName, ''), '''', '''''') + ''''" & _
                           " + ' as CourierName,' +  '''' + CONVERT(nvarchar(50), @ModifDate, 120) + ''''" & _
                           " + ' as ModifDate ' " & _
                           " FROM WayBills WHERE WayBills.ID = " & ID & vbCrLf & _
                           " SELECT @com1 + ' SELECT * FROM (SELECT ' + @com + ') as T WHERE " & _
                           " T.ModifDate > (SELECT IFNULL(MAX(ModifDate), ''2000-01-01'') FROM" & _
                           " WayBills WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + " & vbCrLf & _
                           " + ' )' " & vbCrLf
            str1 = SQLCmd1.ExecuteScalar

            ' An empty result means there is nothing to send, and the remote connection is never
            ' opened.
            If Len(str1) > 0 Then
                CommandText = str1
                ' MySQL treats a backslash as an escape inside string literals, so doubling it
                ' lets a CourierName containing one arrive unchanged.
                CommandText = Replace(CommandText, "\", "\\")
                MySQLConn.ConnectionString = _remoteConnectionString

                MySQLConn.Open()
                MySQLCmd.Connection = MySQLConn
                MySQLCmd.CommandType = CommandType.Text
                MySQLCmd.CommandTimeout = 900
                MySQLCmd.CommandText = CommandText
                MySQLCmd.ExecuteNonQuery()
            End If
            ' Reached only when the statement ran or was not needed; every Catch below sets _Error
            ' back to True.
            _Error = False
        Catch SqlexError As SqlException
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & SqlexError.Number & vbCrLf & _
                SqlexError.Message & vbCrLf & SqlexError.Procedure
            conCopyM_Exec.Close()
            Call PCH(_ErrorText, True, False)
        Catch exError As MySql.Data.MySqlClient.MySqlException
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & _
                exError.Message & vbCrLf & CommandText & vbCrLf & vbCrLf & _
                exError.StackTrace & vbCrLf & exError.Source
            Call PCH(_ErrorText, True, False)

        Catch ex As Exception
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & _
                ex.StackTrace & vbCrLf & ex.Source
            conCopyM_Exec.Close()
            Call PCH(_ErrorText, True, False)
        Finally
            If MySQLConn IsNot Nothing AndAlso MySQLConn.State = ConnectionState.Open Then
                MySQLConn.Close()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Public entry point. It reads the checkpoint, defaulting to 60 days ago in yyyyMMdd HH:mm:ss
    ''' form, and only does work when both IsCenter and IsImportClientsFromCM are set.
    ''' </summary>
    Public Sub ReceiptClientsDM()
        Dim MySQLCmd As New MySqlCommand
        Dim MySQLConn As New MySqlConnection
        Dim MyReader As MySqlDataReader
        Dim SqlCmdWrite As New SqlCommand
        Dim ID, ClientNum As Integer
        Dim CurDate, ModifDate, LastCheckDate As Date
        Dim CommandText, LastCheck, strModifDate As String
        Try
            Call PCH("Receipt ClientsDM in Orders", True, False)
            LastCheck = GetParamSQL("LastCheckClientsDM", Format(DateAdd(DateInterval.Day, -60, Now), "yyyyMMdd HH:mm:ss"), False, "")
            ' Server time is taken before any rows are read. Saving it at the end means orders
            ' changed while this runs still fall after the new checkpoint and are picked up next
            ' time.
            CurDate = GetMySQLServerTime(Now)

            If Not IsCenter OrElse Not IsImportClientsFromCM Then
                PCH("ReceiptClientsDM IsCenter:" & IIf(IsCenter, "1", "0") & " IsImportClientsFromCM:" & IIf(IsImportClientsFromCM, "1", "0"), True, False)
                Exit Sub
            End If
            LastCheckDate = GetDateTimeFromString(LastCheck, DateAdd(DateInterval.Day, -60, Now))
        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! ReceiptClientsDM" & vbCrLf & vbCrLf & _
                ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try

        ' Failures before this point exit without touching the checkpoint or calling PCH.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL()
            If _Error Then Exit Sub
        End If

        Try
            Dim CountRecords As Integer = 0
            SqlCmdWrite.Connection = conCopyM_Exec
            SqlCmdWrite.CommandType = CommandType.Text

            MySQLConn.ConnectionString = MySQL_ConnectionString
            MySQLConn.Open()
            MySQLCmd.CommandTimeout = 900
            MySQLCmd.Connection = MySQLConn

            MySQLCmd.CommandText = "SELECT Orders.ID , ClientNum, Orders.UpdateDate" & _
                                 " FROM Orders INNER JOIN Clients ON Clients.ID = Orders.CustomerID" & _
                                 " WHERE Orders.UpdateDate > @LastCheck" & _
                                 " ORDER BY Orders.UpdateDate "
            ' Rebuilds the stored yyyyMMdd HH:mm:ss text as yyyy-MM-dd HH:mm:ss for MySQL; Mid
            ' from position 7 keeps the day and the whole time part.
            MySQLCmd.Parameters.AddWithValue("@LastCheck", Left(LastCheck, 4) & "-" & Mid(LastCheck, 5, 2) & "-" & Mid(LastCheck, 7))
            MyReader = MySQLCmd.ExecuteReader
            Do While MyReader.Read = True
                ID = MyReader.GetValue(0)
                ClientNum = MyReader.GetValue(1)
                ModifDate = MyReader.GetValue(2)
                strModifDate = Format(ModifDate, "yyyyMMdd HH:mm:ss")
                ' If ClientsDM already has this order ID, ClientID is refreshed from the copy's
                ' Clients row with the same ClientNum, and only when the stored UpdateDate is
                ' older. Otherwise the first matching client is inserted. When no client has that
                ' ClientNum, nothing is written.
                CommandText = "IF EXISTS(SELECT [ID] FROM " & CopyMasterBaseName & ".dbo.ClientsDM WHERE [ID] = " & ID & ") " & _
                                        "UPDATE " & CopyMasterBaseName & ".dbo.ClientsDM SET ClientID = CM.ClientID, UpdateDate = '" & strModifDate & "' " & _
                                        "FROM " & CopyMasterBaseName & ".dbo.Clients AS CM WHERE CM.ClientNum = " & ClientNum & _
                                        " AND ClientsDM.ID = " & ID & " AND ClientsDM.UpdateDate < '" & strModifDate & "' " & _
                                        "ELSE " & _
                                        "INSERT INTO " & CopyMasterBaseName & ".dbo.ClientsDM (ID, ClientID, UpdateDate) " & _
                        "SELECT TOP 1 " & ID & " AS ID, ClientID, '" & strModifDate & "' FROM " & CopyMasterBaseName & ".dbo.Clients WHERE ClientNum = " & ClientNum

                SqlCmdWrite.CommandText = CommandText
                SqlCmdWrite.ExecuteNonQuery()
                CountRecords += 1
                ' Every 200 rows the checkpoint is saved 60 seconds behind the current row, and
                ' only when that moves it forward. For example, row 200 at 12:00:30 saves
                ' 11:59:30. Rows come in UpdateDate order, so a later failure resumes near this
                ' point. Replaying the overlap changes nothing, because updates need a strictly
                ' older UpdateDate.
                If CountRecords Mod 200 = 0 Then
                    If DateAdd(DateInterval.Second, -60, ModifDate) > LastCheckDate Then
                        SetParamSQL("LastCheckClientsDM", Format(DateAdd(DateInterval.Second, -60, ModifDate), "yyyyMMdd HH:mm:ss"), "   ")
                    End If
                End If
            Loop
            PCH("Check records:" & CountRecords, True, False)
            ' Reached only when every row succeeded.
            SetParamSQL("LastCheckClientsDM", Format(CurDate, "yyyyMMdd HH:mm:ss"), "   ")
        Catch SqlexError As SqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error! Error N " & SqlexError.Number & vbCrLf & _
                SqlexError.Message & vbCrLf & SqlexError.Procedure & vbCrLf & SqlCmdWrite.CommandText
            conCopyM_Exec.Close()
            Exit Sub
        Catch exError As MySqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & "conMySQL ExecuteReader" & vbCrLf & _
                exError.Message & vbCrLf & _
                exError.StackTrace & vbCrLf & exError.Source
            Exit Sub
        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbCrLf & ex.Message & vbCrLf & _
                ex.StackTrace & vbCrLf & ex.Source
            conCopyM_Exec.Close()
            Exit Sub
        Finally
            ' Runs on every exit from the Try, including the Exit Sub in each Catch.
            MySQLConn.Close()
            MySQLConn.Dispose()
        End Try
        ' Lets the UI process pending messages so the log display updates between steps.
        Application.DoEvents()
        ShowLog()
        Application.DoEvents()
        PCH("Receipt ClientsDM finish!", True, False)
        Application.DoEvents()
    End Sub

End Class
End Namespace
