' Copies delivery changes from a SQL Server change log into a MySQL copy of CallDeliveries,
' resuming from a stored log number. ClosedTransfer reads qualifying LogUpdate rows on a second
' SqlConnection. For each row, a batch on SQLCommand1 has SQL Server build MySQL script text,
' using a session temp table #CDEX so that a UniqueID already handled in this run is skipped
' unless its log entry is newer. A script longer than 10 characters runs through MySQLCommand1,
' after any linked waybill is passed to SendWayBills. Progress goes to the LastTransferClosedID
' parameter every 10 rows and at the end, and failures become timestamped text in _ErrorText; only
' failed initialization throws.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports SyncDM.ModuleMain

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Runs one transfer pass. It needs _Initialize set and reports most failures by appending to
    ''' _ErrorText and returning early. Both the #CDEX setup and every per-row batch go through
    ''' SQLCommand1, so the temp table stays visible to them on that command's session.
    ''' </summary>
    Public Sub ClosedTransfer()

        ' Starts at the resume point and then follows the NN of the latest row read; this is the
        ' value stored as progress.
        Dim LogUpdateNN As Integer
        Dim LogUpdateModifDate As DateTime
        Dim WayBillID As Integer

        ' Cleared first, so _ErrorText holds only this run's messages; every later failure path
        ' appends to it.
        _ErrorText = ""

        ' Added before the initialization check, so the increase happens even when the method then
        ' throws.
        ReturnCode += 10000

        If _Initialize = False Then
            ' Error entries are prefixed with a dd/MM/yy HH:mm:ss timestamp, the same format every
            ' catch below uses.
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Initialization failed!"
            Throw New Exception("Initialization failed!")
        End If

        _Error = False

        PCH("Start transfer closed!", True, False)

        ' Lets pending window messages be processed so the log shown by ShowLog can repaint during
        ' the pass.
        Application.DoEvents()
        ShowLog()

        ' Saved resume point: only LogUpdate rows with a larger NN are read below, and a value
        ' under 1 is treated as no usable point.
        Dim LastTransferClosedID As Integer = GetParamSQL("LastTransferClosedID", 0, False, "")

        ' Reconnects when the SQL Server connection is missing or not open; ConnectMSSQL reports
        ' failure through _Error, which is cleared first so a stale value cannot abort the run.
        If ((conCopyM_Exec Is Nothing) OrElse conCopyM_Exec.State <> ConnectionState.Open) Then
            _Error = False
            ConnectMSSQL()
            If _Error Then Exit Sub
        End If

        Dim Number As Object

        Try

            If LastTransferClosedID < 1 Then
                ' With no resume point, starts from the smallest NN changed in the last seven
                ' days, with the date written as yyyyMMdd so SQL Server reads it regardless of
                ' language settings. If no such row exists, ISNULL yields 0 and every NN above 0
                ' qualifies.
                SQLCommand1.CommandText = "SELECT  ISNULL(MIN(NN), 0)  FROM LogUpdate WHERE ModifDate >  '" & Format(DateAdd(DateInterval.Day, -7, Now()), "yyyyMMdd") & "' "
                Number = SQLCommand1.ExecuteScalar()
                LastTransferClosedID = Number
            End If
            ' #CDEX is a session temp table, so it is created once per session and only emptied on
            ' later runs. It records, per UniqueID, the time that delivery was handled in this
            ' pass, and the per-row batch joins it.
            SQLCommand1.CommandText = "IF object_id ('tempdb..#CDEX') is not null    TRUNCATE TABLE #CDEX ELSE    BEGIN CREATE TABLE [dbo].[#CDEX]( [UniqueID] [int] NOT NULL DEFAULT (0) PRIMARY KEY CLUSTERED, [ModifDate] [datetime] NULL)    END"
            SQLCommand1.ExecuteNonQuery()
        Catch ex As SqlException
            _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(ex.Number) + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.Procedure
            ' Closing here means the open-state check above reconnects on the next call.
            conCopyM_Exec.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "MS SQL Error!" + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.StackTrace + ControlChars.CrLf + ex.Source
            conCopyM_Exec.Close()
            Exit Sub
        End Try

        ' Count exposed through _CountLoadRecords; it is reset here and again once the reader
        ' connection is open.
        _CountLoadRecords = 0

        MySQLCommand1.Connection = conMySQL
        MySQLCommand1.CommandType = CommandType.Text

        ' Same reconnect pattern as for SQL Server, using ConnectMySQL and _Error.
        If ((conMySQL Is Nothing) OrElse conMySQL.State <> ConnectionState.Open) Then
            _Error = False
            ConnectMySQL()
            If _Error Then Exit Sub
        End If

        Dim ConnectionDR As SqlConnection = Nothing
        Dim CommandDR As SqlCommand
        Dim DataReaderDR As SqlDataReader
        Dim iUpdateLog As Long
        Dim CallDeliveryID As Integer

        CommandDR = New SqlCommand()
        ConnectionDR = New SqlConnection()

        Application.DoEvents()
        ShowLog()

        ' The reader gets its own connection with the same connection string, because a
        ' SqlConnection busy with an open data reader cannot run other commands, such as the
        ' per-row SQLCommand1 batches, unless multiple active result sets are enabled.
        ConnectionDR.ConnectionString = conCopyM_Exec.ConnectionString

        _Error = False

        Try
            If (ConnectionDR IsNot Nothing AndAlso ConnectionDR.State = ConnectionState.Open) Then
                ConnectionDR.Close()
            End If
            ConnectionDR.Open()
        Catch Ex As SqlException
            _Error = True
            _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" + ControlChars.CrLf + "conDM_DR.Open()" + ControlChars.CrLf + "Error N " + CStr(Ex.Number) + ControlChars.CrLf + Ex.Message + ControlChars.CrLf + Ex.Procedure
            Exit Sub
        Catch Ex As Exception
            _Error = True
            _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" + ControlChars.CrLf + "conDM_DR.Open()" + ControlChars.CrLf + Ex.Message + ControlChars.CrLf + Ex.StackTrace + ControlChars.CrLf + Ex.Source
            Exit Sub
        End Try

        If _Error = False Then

            CommandDR.Connection = ConnectionDR
            CommandDR.CommandType = CommandType.Text

            _CountLoadRecords = 0

            If ((conMySQL Is Nothing) OrElse conMySQL.State <> ConnectionState.Open) Then
                _Error = False
                ConnectMySQL()
                If _Error Then Exit Sub
            End If

            ' Selects log entries with NN past the resume point, OperationID 3 and TableID 1,
            ' whose delivery has ToBranch = 1 and a SrcUniqueID different from its own UniqueID.
            ' The resume point is concatenated into the SQL as an integer.
            CommandDR.CommandText = "SELECT NN,TableID,KeyValue,OperationID,ModifDate FROM LogUpdate INNER JOIN CallDeliveries ON LogUpdate.KeyValue = CallDeliveries.ID WHERE " & " (LogUpdate.NN > " & LastTransferClosedID & ") AND (LogUpdate.OperationID = 3) AND (LogUpdate.TableID = 1) AND (CallDeliveries.ToBranch = 1) " & "AND (CallDeliveries.SrcUniqueID <> CallDeliveries.UniqueID)"

            Try
                DataReaderDR = CommandDR.ExecuteReader
            Catch ex As SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(ex.Number) + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error!" + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.StackTrace + ControlChars.CrLf + ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try

            ' iUpdateLog counts rows completed in this pass and drives the save made every 10
            ' rows.
            iUpdateLog = 0
            LogUpdateNN = LastTransferClosedID

            Do While DataReaderDR.Read

                'глобальное прерывание
                If _terminate Then

                    ' The flag is reset so the next call is not stopped at once. Rows finished
                    ' since the last every-10 save are not stored, so the next run starts from the
                    ' older saved NN.
                    _terminate = False

                    DataReaderDR.Close()
                    DataReaderDR = Nothing

                    ConnectionDR.Close()
                    ConnectionDR = Nothing

                    CommandDR.Cancel()

                    _ErrorText += "Terminate!"

                    Exit Sub

                End If

                ' LogUpdateNN is both the batch parameter and the saved progress value.
                LogUpdateNN = DataReaderDR.GetValue(0)
                ' Column 2 is KeyValue, which is CallDeliveries.ID through the join.
                CallDeliveryID = DataReaderDR.GetValue(2)
                LogUpdateModifDate = DataReaderDR.GetValue(4)

                '*************************************Начало константной части "Процедура переноса транзакций"
                'Процедура переноса транзакций 
                'входной параметр - NN, идентификатор транзакции в таблице LogUpdate

                Try

                    'открываем датасет, должна быть 1 запись

                    SQLCommand1.CommandText =
                    "DECLARE @com nvarchar(MAX) " & vbCrLf &
                    "DECLARE @com1 nvarchar(MAX) " & vbCrLf &
                    "DECLARE @CurDate datetime " & vbCrLf &
                    "DECLARE @ModifDateLU datetime " & vbCrLf &
                    "DECLARE @ModifDateCDEX datetime " & vbCrLf &
                    "DECLARE @UniqueID int " & vbCrLf &
                    "DECLARE @ToBranch int " & vbCrLf &
                    "DECLARE @SrcUniqueID int " & vbCrLf &
                    "DECLARE @WayBillID int " & vbCrLf &
                    "SET @CurDate = getdate() " & vbCrLf &
                    "SELECT " &
                    " @UniqueID = CallDeliveries.UniqueID," &
                    " @ModifDateLU = LogUpdate.ModifDate," &
                    " @ModifDateCDEX = ISNULL(#CDEX.ModifDate, '20000101')," &
                    " @ToBranch = ToBranch," &
                    " @SrcUniqueID = SrcUniqueID," &
                    " @WayBillID = WayBillID " & vbCrLf &
                    "FROM CallDeliveries INNER JOIN LogUpdate ON CallDeliveries.ID = LogUpdate.KeyValue LEFT JOIN #CDEX ON CallDeliveries.UniqueID = #CDEX.UniqueID " & vbCrLf &
                    "WHERE LogUpdate.NN = " & LogUpdateNN & vbCrLf &
                    " IF @ModifDateLU > @ModifDateCDEX " & vbCrLf &
                    "BEGIN " &
                    "IF @ModifDateCDEX = '20000101' " & vbCrLf &
                    "INSERT INTO #CDEX (UniqueID, ModifDate) VALUES(@UniqueID, @CurDate) " & vbCrLf &
                    "ELSE " & vbCrLf &
                    "UPDATE #CDEX SET ModifDate = @CurDate WHERE UniqueID = @UniqueID " & vbCrLf &
                    "IF ISNULL(@ToBranch, 0) > 0 AND ISNULL(@SrcUniqueID, 0) > 0 " & vbCrLf &
                    "SET @com1 = 'DELETE FROM CallDeliveries WHERE ToBranch IS NULL AND NOT SrcUniqueID IS NULL AND UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + '; ' " & vbCrLf &
                    "ELSE " & vbCrLf &
                    "SET @com1 = '' " & vbCrLf &
                    "IF ISNULL(@WayBillID, 0) > 0 " & vbCrLf &
                    "BEGIN " & vbCrLf &
                    "SET @com1 = @com1 + 'DELETE FROM CallDeliveries WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + " & vbCrLf &
                    "+ ' AND ModifDate < ' + '''' + CONVERT(nvarchar(50), @ModifDateLU, 120) + '''' + ' AND SrcUniqueID = ' + CONVERT(nvarchar(12), @SrcUniqueID) + " & vbCrLf &
                    "'; INSERT INTO CallDeliveries (ClientID, CallTime, StartTime, ReceiveTime, BackTime, ValidTill, Receiver, Requirements, Problems, State, Address, Quantity, OrderID, Comments, SortOrder, WayBillID, IsReceiverModified, UniqueID, ModifDate, ToBranch, SrcUniqueID) ' " & vbCrLf &
                    "SELECT @com = " &
                    "CASE WHEN CallDeliveries.ClientID IS NULL THEN 'NULL' " &
                    "ELSE " &
                    "CAST(CallDeliveries.ClientID as nvarchar(50)) " &
                    "END + ' as ClientID,' +" &
                    "CASE WHEN CallDeliveries.CallTime IS NULL THEN 'NULL' " &
                    "ELSE " &
                    "'''' + CONVERT(nvarchar(50), CallDeliveries.CallTime, 120) + '''' " &
                    "END + ' as CallTime,' +" &
                    "CASE WHEN CallDeliveries.StartTime IS NULL THEN 'NULL' " &
                    "ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.StartTime, 120) + '''' " &
                    "END + ' as StartTime,' +" &
                    "CASE WHEN CallDeliveries.ReceiveTime IS NULL THEN 'NULL' " &
                    "ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.ReceiveTime, 120) + '''' " &
                    "END " &
                    " + ' as ReceiveTime,' +" &
                    "CASE WHEN CallDeliveries.BackTime IS NULL THEN 'NULL' " &
                    "ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.BackTime, 120) + '''' " &
                    "END + " &
                    " ' as BackTime,' + " &
                    "CASE WHEN CallDeliveries.ValidTill IS NULL THEN 'NULL' " &
                    "ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.ValidTill, 120) + '''' " &
                    "END + " &
                    "' as ValidTill,' + " &
                    " CASE WHEN CallDeliveries.Receiver IS NULL THEN 'NULL' " &
                    "ELSE  '''' + REPLACE(CallDeliveries.Receiver, '''', '''''') + '''' " &
                    "END + ' as Receiver,' + " &
                    "CASE WHEN CallDeliveries.Requirements IS NULL THEN 'NULL' " &
                    "ELSE  '''' + REPLACE(CallDeliveries.Requirements, '''', '''''') + '''' " &
                    "END + ' as Requirements,' + " &
                    "CASE WHEN CallDeliveries.Problems IS NULL THEN 'NULL' " &
                    "ELSE  '''' + REPLACE(CallDeliveries.Problems, '''', '''''') + '''' " &
                    "END + " &
                    "' as Problems,' + " &
                    "CASE WHEN CallDeliveries.State IS NULL THEN 'NULL' " &
                    "ELSE CAST(CallDeliveries.State as nvarchar(5)) " &
                    "END + " &
                    "' as State,' +" &
                    "'''' + REPLACE(CallDeliveries.Address, '''', '''''') + '''' + " &
                    "' as Address,' + " &
                    "'''' + REPLACE(CallDeliveries.Quantity, '''', '''''') + '''' + " &
                    "' as Quantity,' + " &
                    "CASE WHEN CallDeliveries.OrderID IS NULL THEN 'NULL' " &
                    "ELSE CAST(CallDeliveries.OrderID as nvarchar(50)) " &
                    "END + " &
                    "' as OrderID,' + " &
                    "'''' + REPLACE(CallDeliveries.Comments, '''', '''''') + '''' + " &
                    "' as Comments,' + " &
                    "CAST(CallDeliveries.SortOrder AS nvarchar(50)) + ' as SortOrder,' + " &
                    "CASE WHEN WayBills.UniqueID IS NULL THEN 'NULL' " &
                    "ELSE CAST(WayBills.UniqueID as nvarchar(50)) " &
                    "END + " &
                    "' as WayBillID,' +" &
                    "CAST(CallDeliveries.IsReceiverModified AS nvarchar(50)) + ' as IsReceiverModified,' + " &
                    "CASE WHEN CallDeliveries.UniqueID IS NULL THEN 'NULL' " &
                    "ELSE CAST(CallDeliveries.UniqueID as nvarchar(50)) " &
                    "END + " &
                    "' as UniqueID,' +" &
                    "CASE WHEN LogUpdate.ModifDate IS NULL THEN 'NULL' " &
                    "ELSE '''' + CONVERT(nvarchar(50), LogUpdate.ModifDate, 120) + '''' " &
                    "END + " &
                    "' as ModifDate,' + " &
                    "CASE WHEN CallDeliveries.ToBranch IS NULL THEN 'NULL' " &
                    "ELSE CAST(CallDeliveries.ToBranch as nvarchar(50)) " &
                    "END + " &
                    "' as ToBranch,' +" &
                    "CASE WHEN CallDeliveries.SrcUniqueID IS NULL THEN 'NULL' " &
                    "ELSE CAST(CallDeliveries.SrcUniqueID as nvarchar(50)) " &
                    "END + " &
                    "' as SrcUniqueID '" &
                    " FROM CallDeliveries INNER JOIN LogUpdate ON CallDeliveries.ID = LogUpdate.KeyValue LEFT JOIN WayBills ON CallDeliveries.WayBillID = WayBills.ID WHERE ISNULL(CallDeliveries.WayBillID, 0) > 0 AND LogUpdate.NN = " & LogUpdateNN & vbTab & "SELECT ISNULL(@com1 + ' SELECT * FROM (SELECT ' + @com + ') as T WHERE  T.ModifDate > (SELECT IFNULL(MAX(ModifDate), ''2000-01-01'') FROM CallDeliveries WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + ' )', '*') " & vbCrLf &
                    "END " & vbCrLf &
                    "ELSE " & vbCrLf &
                    "SELECT  @com1 + " &
                    "'DELETE FROM CallDeliveries WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) +  " & vbCrLf &
                    "+ ' AND ModifDate < ' + '''' + CONVERT(nvarchar(50), @ModifDateLU, 120) + '''' + ' AND SrcUniqueID = ' + CONVERT(nvarchar(12), @SrcUniqueID) " & vbCrLf &
                    "END "

                    ' The batch returns one value or nothing. If the log ModifDate is not later
                    ' than the #CDEX time for its UniqueID, no result set is produced and
                    ' ExecuteScalar returns Nothing. Otherwise #CDEX gets the current time and the
                    ' text becomes MySQL statements: a delete of that UniqueID's rows with
                    ' ToBranch null (only when ToBranch and SrcUniqueID are positive), a delete of
                    ' older rows with the same UniqueID and SrcUniqueID, and, when a waybill is
                    ' set, an INSERT of the row's values as literals, with WayBillID mapped to
                    ' WayBills.UniqueID and limited to values newer than MySQL's latest ModifDate
                    ' for that UniqueID.
                    Number = SQLCommand1.ExecuteScalar()

                Catch ex As SqlException
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "Error! Error N " + CStr(ex.Number) + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.Procedure
                    conCopyM_Exec.Close()
                    ConnectionDR.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "Error!" + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.StackTrace + ControlChars.CrLf + ex.Source
                    conCopyM_Exec.Close()
                    ConnectionDR.Close()
                    Exit Sub
                End Try

                ' Nothing means no result set, that is, the UniqueID was already handled in this
                ' run; the empty string keeps the Len test below working.
                If Number Is Nothing Then
                    Number = ""
                End If

                Dim Com As String = ""
                ' Text of 10 characters or fewer counts as no script. For example, a NULL Address,
                ' which has no CASE guard, makes the whole waybill script NULL, ISNULL turns it
                ' into '*', and its length of 1 leads to a skip. Backslashes are doubled because
                ' MySQL treats them as escapes inside string literals, while the batch doubled
                ' only quotes.
                If Len(Number) > 10 Then
                    Com = Replace(Number, "\", "\\")
                End If

                'Проверяем накладную на связанные с ней сообщения
                Try
                    ' Reads the delivery's waybill separately from the batch and sends it before
                    ' the MySQL script runs, whether or not the script is skipped. CallDeliveryID
                    ' is concatenated as an integer.
                    SQLCommand1.CommandText = "SELECT WayBillID FROM CallDeliveries WHERE ID = " & CallDeliveryID
                    Number = SQLCommand1.ExecuteScalar()
                    ' IsNumeric is False for a NULL WayBillID or a missing row, so nothing is sent
                    ' in those cases.
                    If IsNumeric(Number) Then
                        WayBillID = CInt(Number)
                        If WayBillID > 0 Then SendWayBills(WayBillID)
                    End If
                Catch ex As SqlException
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "Error! Error N " + CStr(ex.Number) + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.Procedure
                    conCopyM_Exec.Close()
                    ConnectionDR.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "Error!" + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.StackTrace + ControlChars.CrLf + ex.Source
                    conCopyM_Exec.Close()
                    ConnectionDR.Close()
                    Exit Sub
                End Try

                Try
                    ' A script runs only when one was built; "- skip!" in the log marks rows where
                    ' nothing went to MySQL.
                    If Com.Length > 0 Then
                        MySQLCommand1.CommandText = Com
                        If Not _Error Then
                            ' The multi-statement script gets a 900-second timeout. Its result is
                            ' ignored, so only an exception counts as failure.
                            MySQLCommand1.CommandTimeout = 900
                            MySQLCommand1.ExecuteScalar()
                        End If
                        PCH("CallDeliveries: " & CallDeliveryID, True, False)
                    Else
                        PCH("CallDeliveries: " & CallDeliveryID & " - skip!", True, False)
                    End If
                Catch ex As Exception
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MySQL Error!" + ControlChars.CrLf + ex.Message + ControlChars.CrLf + ex.StackTrace + ControlChars.CrLf + ex.Source + ControlChars.CrLf + Com
                    ' A MySQL failure closes both connections and returns without saving progress
                    ' for this row. The script text is appended so the failing statements appear
                    ' with the error.
                    conMySQL.Close()
                    ConnectionDR.Close()
                    Exit Sub
                End Try

                '*************************************Конец константной части "Процедура переноса транзакций"

                If _Error Then
                    ' If _Error was set during this row, the collected text is logged and the loop
                    ' ends without counting the row.
                    PCH(_ErrorText, True, False)
                    Exit Do
                Else
                    iUpdateLog += 1
                    _CountLoadRecords = iUpdateLog
                    ' Progress is saved every 10 rows rather than after every row. Example: if a
                    ' run fails on its 15th row, the stored value is the NN of the 10th row, and
                    ' the next run starts after that NN.
                    If iUpdateLog Mod 10 = 0 Then
                        SetParamSQL("LastTransferClosedID", LogUpdateNN, "   ")
                    End If
                    Application.DoEvents()
                End If

            Loop

            ' The reader is closed before its connection, which also frees ConnectionDR from the
            ' open reader.
            DataReaderDR.Close()
            DataReaderDR = Nothing
            ConnectionDR.Close()

            ' This stores the last NN read. If the reader returned no rows, LogUpdateNN still
            ' holds the resume point it started from, so that is stored again.
            SetParamSQL("LastTransferClosedID", LogUpdateNN, "   ")

            ' Logs the value just stored as the resume point.
            PCH("LastTransferClosedID " + CStr(LogUpdateNN), True, False)

            Application.DoEvents()
            ShowLog()

            ' The pass ends with _Error cleared, while any messages stay in _ErrorText.
            _Error = False

        End If

    End Sub

End Class
End Namespace
