' Purges old documents from the local SQL Server database and from the web MySQL database, reads
' the current time from either server, and pings an update script for the configured web base.
' Both purge routines compute a cutoff from the KeepMonthDoc setting and delete in
' child-before-parent order, because the child deletes select their rows through the parent table.
' They share the class connections conCopyM_Exec and conMySQL, reopened on demand through
' ConnectMSSQL or ConnectMySQL. Failures are either reported through PCH or appended to _ErrorText
' with _Error set, and a failed reconnect ends the routine early.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports CM.DataAccessLayer
Imports MySql.Data.MySqlClient
Imports CM.FtpWebProxy
Imports System.Net
Imports System.Xml
Imports System.IO

Namespace DataImport

Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Returns the MySQL server's NOW(), or DefaultDate when the result is null or any exception
    ''' occurs. Unlike GetSQLServerTime it does not check or reopen conMySQL, so the connection must
    ''' already be usable. Errors are appended to _ErrorText with a timestamp, the message, the
    ''' stack trace and the source, and _Error is set to True.
    ''' </summary>
    Private Function GetMySQLServerTime(ByVal DefaultDate As DateTime) As DateTime
        Dim sql As New MySqlCommand
        Dim ResultDate As Object
        Dim Ret As Date
        Ret = DefaultDate
        Try
            sql.Connection = conMySQL
            sql.CommandType = CommandType.Text
            sql.CommandText = "SELECT NOW() "
            ResultDate = sql.ExecuteScalar()
            If IsDBNull(ResultDate) OrElse ResultDate Is Nothing Then
                ResultDate = DefaultDate
            End If
            Ret = CDate(ResultDate)
        Catch myerror As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        Catch myerror As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns SQL Server's getdate() through conCopyM_Exec, or DefaultDate when the connection
    ''' cannot be opened or the query throws.
    ''' </summary>
    Private Function GetSQLServerTime(ByVal DefaultDate As DateTime) As DateTime
        Dim sql As New SqlCommand
        Dim Ret As Date
        Ret = DefaultDate
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            ' _Error is cleared first, so a True value afterwards can only come from this
            ' ConnectMSSQL call.
            _Error = False
            ConnectMSSQL()
            If _Error Then Return Ret
        End If
        sql.Connection = conCopyM_Exec
        sql.CommandText = "SELECT getdate()"
        Try
            Ret = CDate(sql.ExecuteScalar())
        Catch myerror As SqlException
            PCH(myerror.Message, True, False)
        Catch myerror As Exception
            PCH(myerror.Message, True, False)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Reads the web server name and base name from the INI settings, stores the base name in
    ''' ModuleMain.MyBaseName, and sends one HTTP GET to the update script for that base. Only the
    ''' response's status description is reported. The response is closed right after.
    ''' </summary>
    Public Sub CheckMySqlBase()
        PCH("Check MySQL Base tables", True, False)
        Dim url As String = "http://"


        Dim ServerName As String = CommonNET.GetParamINI("MyServerName", "")
        ModuleMain.MyBaseName = CommonNET.GetParamINI("MyBaseName", "")


        ' The host prefix of the request URL is chosen by comparing the first DNS address of the
        ' configured server with two fixed addresses; any other address falls through to the third
        ' prefix.
        Dim ipHost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(ServerName)
        Dim httpServerIP = ipHost.AddressList(0)

        If httpServerIP.ToString = "203.0.113.86" Then
            url += "srv1"
        Else
            If httpServerIP.ToString = "203.0.113.85" Then
                url += "srv2"
            Else
                url += "srv3"
            End If
        End If
        url += ".sync-updates.example/update.php?clientDB="
        ' The base name is read from the INI again and appended without URL encoding, followed by
        ' the fixed dm=1 argument.
        url += CommonNET.GetParamINI("MyBaseName", "") + "&dm=1"
        Try
            ' Create a WebRequest object with the specified url
            Dim myWebRequest = WebRequest.Create(url)
            ' Sends the current process credentials, in case the web server asks for Windows
            ' authentication.
            myWebRequest.Credentials = CredentialCache.DefaultCredentials
            ' Send the WebRequest and wait for response
            Dim myWebResponse As HttpWebResponse = myWebRequest.GetResponse()
            PCH(myWebResponse.StatusDescription, False, True)
            myWebResponse.Close()

        Catch e2 As UriFormatException
            PCH(e2.Message, True, False)
        Catch e As WebException
            PCH(e.Message, True, False)

        Catch e As IOException
            PCH(e.Message, True, False)

        End Try
    End Sub

    ''' <summary>
    ''' Deletes local rows older than KeepMonthDoc months in five stages: CallDeliveries by order,
    ''' OrderDatas, Orders, CallDeliveries by waybill, then WayBills. Each stage has its own Try, so
    ''' a failing stage is logged and the next one still runs. A failed reconnect ends the whole
    ''' Sub.
    ''' </summary>
    Public Sub DeleteOldLocalDoc()
        Dim sql As SqlCommand
        Dim rowDel As Integer
        Dim KeepDate As String
        Dim StartTime As DateTime
        Dim AllDelete As Integer
        Dim Param As Object
        Try
            Param = GetParamSQL("KeepMonthDoc", 2, True, "")
            ' Only a numeric setting from 1 to 12 is accepted. For example, 6 keeps six months,
            ' while 0, 13 or non-numeric text fall back to 2.
            If (IsNumeric(Param) AndAlso Param > 0) AndAlso Param < 13 Then
                KeepMonthDoc = CInt(Param)
            Else
                KeepMonthDoc = 2
            End If
            ' The cutoff is a yyyyMMdd string, KeepMonthDoc months before now, and it is sent to
            ' SQL Server as a string parameter. The web routine uses yyyy-MM-dd instead.
            KeepDate = Format(DateAdd(DateInterval.Month, -KeepMonthDoc, Now()), "yyyyMMdd")
            PCH("Delete old documents. Keep date: " & KeepDate, True, False)
            sql = New SqlCommand
            ' One command object and its @KeepDate parameter are reused by every stage below; only
            ' the connection and command text change.
            sql.Parameters.AddWithValue("@KeepDate", KeepDate)
            AllDelete = 0
            StartTime = Now()
            Do
                ' The connection is checked on every batch, so a connection dropped between
                ' batches is reopened instead of failing the stage.
                If (conCopyM_Exec Is Nothing) OrElse (conCopyM_Exec.State <> ConnectionState.Open) Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If
                sql.Connection = conCopyM_Exec
                ' A 600-second timeout per statement allows for a slow delete of a full batch.
                sql.CommandTimeout = 600
                ' CallDeliveries are removed before Orders, because their subquery finds old
                ' orders through the Orders table; once the orders are deleted, these rows could
                ' no longer be matched by date.
                sql.CommandText = "DELETE TOP (100000) FROM CallDeliveries WHERE OrderID IN (SELECT ID FROM Orders WHERE Sent< @KeepDate) "
                rowDel = sql.ExecuteNonQuery()
                AllDelete = AllDelete + rowDel
                PCH("Delete old CallDeliveries: " & rowDel, True, False)
            Loop While rowDel = 100000 AndAlso (DateDiff(DateInterval.Second, StartTime, Now()) < 60)
        Catch myerror As SqlException
            PCH(myerror.Message, True, False)
        Catch myerror As Exception
            PCH(myerror.Message, True, False)
        End Try

        ' OrderDatas
        AllDelete = 0
        ' The 60-second budget restarts for each stage, so one slow stage does not shorten the
        ' next.
        StartTime = Now()
        Try
            Do

                If (conCopyM_Exec Is Nothing) OrElse (conCopyM_Exec.State <> ConnectionState.Open) Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If
                sql.Connection = conCopyM_Exec
                sql.CommandTimeout = 600
                ' OrderDatas rows are matched on their own ID against old Orders IDs, so this
                ' stage also has to run before the Orders stage.
                sql.CommandText = "DELETE  TOP (100000) FROM OrderDatas WHERE ID IN (SELECT ID FROM Orders WHERE Sent < @KeepDate) "
                rowDel = sql.ExecuteNonQuery()
                PCH("Delete old OrderDatas: " & rowDel, True, False)
            Loop While rowDel = 100000 AndAlso (DateDiff(DateInterval.Second, StartTime, Now()) < 60)
        Catch myerror As SqlException
            PCH(myerror.Message, True, False)
        Catch myerror As Exception
            PCH(myerror.Message, True, False)
        End Try

        ' Orders
        AllDelete = 0
        StartTime = Now()
        Try
            Do
                If (conCopyM_Exec Is Nothing) OrElse (conCopyM_Exec.State <> ConnectionState.Open) Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If
                sql.Connection = conCopyM_Exec
                sql.CommandTimeout = 600
                ' Orders go only after both child stages above have had their chance to run.
                sql.CommandText = "DELETE TOP (100000)  FROM Orders WHERE Sent < @KeepDate"
                rowDel = sql.ExecuteNonQuery()
                AllDelete = AllDelete + rowDel
                PCH("Delete old Orders: " & rowDel, True, False)
            Loop While rowDel = 100000 AndAlso (DateDiff(DateInterval.Second, StartTime, Now()) < 60)
        Catch myerror As SqlException
            PCH(myerror.Message, True, False)
        Catch myerror As Exception
            PCH(myerror.Message, True, False)
        End Try

        '  WayBills
        AllDelete = 0
        StartTime = Now()
        Try
            Do
                If (conCopyM_Exec Is Nothing) OrElse (conCopyM_Exec.State <> ConnectionState.Open) Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If
                sql.Connection = conCopyM_Exec
                sql.CommandTimeout = 600
                ' Deliveries linked to old waybills are removed before the waybills themselves,
                ' for the same reason as the order-based stage.
                sql.CommandText = "DELETE TOP (100000)  FROM CallDeliveries WHERE WayBillID IN (SELECT ID FROM WayBills WHERE CreateDate< @KeepDate) "
                rowDel = sql.ExecuteNonQuery()
                AllDelete = AllDelete + rowDel
                PCH("Delete old CallDeliveries: " & rowDel, True, False)
            Loop While rowDel = 100000 AndAlso (DateDiff(DateInterval.Second, StartTime, Now()) < 60)
        Catch myerror As SqlException
            PCH(myerror.Message, True, False)
        Catch myerror As Exception
            PCH(myerror.Message, True, False)
        End Try
        AllDelete = 0
        StartTime = Now()
        Try
            Do

                If (conCopyM_Exec Is Nothing) OrElse (conCopyM_Exec.State <> ConnectionState.Open) Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If
                sql.Connection = conCopyM_Exec
                sql.CommandTimeout = 600
                ' WayBills use CreateDate rather than Sent as their age column.
                sql.CommandText = "DELETE TOP (100000) FROM WayBills WHERE CreateDate< @KeepDate "
                rowDel = sql.ExecuteNonQuery()
                PCH("Delete old WayBills: " & rowDel, True, False)
            Loop While rowDel = 100000 AndAlso (DateDiff(DateInterval.Second, StartTime, Now()) < 60)
        Catch myerror As SqlException
            PCH(myerror.Message, True, False)
        Catch myerror As Exception
            PCH(myerror.Message, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Purges the web MySQL database with single unbatched statements: old CallDeliveries, old
    ''' Orders, OrderDatas without an order, old WayBills, and WayBills that no delivery refers to.
    ''' Each statement has its own Try, and errors go to _ErrorText with _Error set, so one failure
    ''' does not stop the later statements. The order matters, because the orphan cleanups only see
    ''' what the earlier deletes removed.
    ''' </summary>
    Public Sub DeleteOldInternetDoc()
        Dim sql As MySqlCommand
        Dim Param As Object
        Dim KeepMyDate As String

        ' ---------------  количество месяцев храненя ----------------------
        Try
            ' The last argument passed here is a "1-12, def:2" text, while the local routine
            ' passes an empty string; the same 1 to 12 range and default of 2 is then enforced.
            Param = GetParamSQL("KeepMonthDoc", 2, True, "1-12, def:2")
            If (IsNumeric(Param) AndAlso Param > 0) AndAlso Param < 13 Then
                ModuleMain.KeepMonthDoc = CInt(Param)
            Else
                ModuleMain.KeepMonthDoc = 2
            End If

            ' The cutoff is a yyyy-MM-dd string, so it compares directly with MySQL date and
            ' datetime values.
            KeepMyDate = Format(DateAdd(DateInterval.Month, -ModuleMain.KeepMonthDoc, Now()), "yyyy-MM-dd")
            PCH("Delete old documents (WEB). Keep date: " & KeepMyDate, True, False)
            sql = New MySqlCommand
            ' @KeepMyDate is added once and stays on the command for every statement below,
            ' including the two that do not use it.
            sql.Parameters.AddWithValue("@KeepMyDate", KeepMyDate)
            If (conMySQL Is Nothing) OrElse (conMySQL.State <> ConnectionState.Open) Then
                _Error = False
                ConnectMySQL()
                If _Error Then Exit Sub
            End If
            sql.Connection = conMySQL
            sql.CommandType = CommandType.Text
            sql.CommandText = "DELETE FROM CallDeliveries WHERE CallTime < @KeepMyDate"
            ' ExecuteScalar only runs the DELETE here; its result is ignored.
            sql.ExecuteScalar()
            PCH("Delete old CallDeliveries(WEB)", True, False)
        Catch myerror As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        Catch myerror As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        End Try

        Try
            If (conMySQL Is Nothing) OrElse (conMySQL.State <> ConnectionState.Open) Then
                _Error = False
                ConnectMySQL()
                If _Error Then Exit Sub
            End If
            sql.Connection = conMySQL
            sql.CommandType = CommandType.Text
            sql.CommandText = "DELETE FROM Orders WHERE Sent < @KeepMyDate"
            sql.ExecuteScalar()
            PCH("Delete old Orders(WEB) ", True, False)
        Catch myerror As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        Catch myerror As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        End Try

        Try
            If (conMySQL Is Nothing) OrElse (conMySQL.State <> ConnectionState.Open) Then
                _Error = False
                ConnectMySQL()
                If _Error Then Exit Sub
            End If
            sql.Connection = conMySQL
            sql.CommandType = CommandType.Text
            ' Runs after the Orders delete, so it removes the order data of orders deleted just
            ' above, together with any other OrderDatas row whose ID has no matching order.
            sql.CommandText = "DELETE FROM OrderDatas WHERE ID NOT IN (SELECT ID FROM Orders)"
            sql.ExecuteScalar()
            PCH("Delete old OrderDatas(WEB) ", True, False)
        Catch myerror As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        Catch myerror As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        End Try
        ' Way Bills
        Try
            If (conMySQL Is Nothing) OrElse (conMySQL.State <> ConnectionState.Open) Then
                _Error = False
                ConnectMySQL()
                If _Error Then Exit Sub
            End If
            sql.Connection = conMySQL
            sql.CommandType = CommandType.Text
            sql.CommandText = "DELETE FROM WayBills WHERE CreateDate < @KeepMyDate"
            sql.ExecuteScalar()
            PCH("Delete old WayBills(WEB) ", True, False)
        Catch myerror As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        Catch myerror As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        End Try
        ' Lost Way Bills
        Try
            If (conMySQL Is Nothing) OrElse (conMySQL.State <> ConnectionState.Open) Then
                _Error = False
                ConnectMySQL()
                If _Error Then Exit Sub
            End If
            sql.Connection = conMySQL
            sql.CommandType = CommandType.Text
            ' Removes waybills that no remaining delivery refers to, which covers waybills whose
            ' deliveries were deleted above. NULL WayBillIDs are filtered out because NOT IN
            ' against a list that contains NULL matches no rows, and then nothing would be
            ' deleted.
            sql.CommandText = "DELETE FROM WayBills WHERE UniqueID NOT IN (SELECT WayBillID FROM CallDeliveries WHERE NOT WayBillID IS NULL) "
            sql.ExecuteScalar()
            PCH("Delete LOST WayBills(WEB) ", True, False)
        Catch myerror As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        Catch myerror As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
        End Try

        ' Log
        PCH("Delete old documents (WEB) is successful! ", True, False)

        sql.Dispose()
    End Sub

End Class

End Namespace
