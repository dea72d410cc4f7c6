Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient

Namespace DataImport
    Partial Public Class DatabaseImporter

#Region " - Transfer "

#Region "   - Convert "

        ''' <summary>
        ''' Runs two passes over CallDeliveries. The down pass copies rows for this branch from
        ''' MySQL into SQL Server. The up pass replays local LogUpdate entries (TableID 1,
        ''' OperationID 4) into MySQL as generated DELETE and INSERT text. Progress is kept in two
        ''' parameters: LastTransferReceipt is a time mark and LastTransferSendID is a log number.
        ''' Every failure appends a timestamped block to _ErrorText and returns early. Only
        ''' initialization failure throws.
        ''' </summary>
        Public Sub StartTransfer()

            _ErrorText = ""

            ' The 10000 added here is taken off again only where the up pass finishes its loop.
            ' Every early return leaves it added, so a caller starting at 0 sees 10000 after any
            ' failure or stop.
            ReturnCode += 10000

            ' The text is filled before the throw, so whoever catches the exception can still read
            ' it.
            If Not _Initialize Then
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Initialization failed!"
                Throw New Exception("Initialization failed!")
            End If

            Dim index As Long
            Dim size As Long
            Dim lngVar As Long
            Dim value As Object
            Dim values() As Object
            Dim Com As String = ""

            Dim transfDate As DateTime
            Dim OrderID As Integer
            Dim WayBillID As Integer
            Dim MyDataReader As MySqlDataReader
            Dim MSSQLDataReader As SqlDataReader
            Dim MSSQLCmd As SqlCommand
            Dim conSQLCopyMS As SqlConnection

            ' _Error is cleared here. Some failure paths below only append to _ErrorText and
            ' return, so _ErrorText is the more complete record of what went wrong.
            _Error = False     ' Clear global error

            PCH("Start transfer!", True, False)

            ' DoEvents keeps the form painting and lets a stop request set _terminate while this
            ' method runs on the UI thread.
            Application.DoEvents()

            ShowLog()

            ' Get the new ending time

            transfDate = DateAdd(DateInterval.Minute, -10, Now())

            ' Read params

            LastTransferReceipt = GetParamSQL("LastTransferReceipt", "20000101 00:00:00", False, "")

            ' ConnectMSSQL is only called when the shared SQL Server connection is missing or not
            ' open. The transfer ends only if that call sets _Error.
            If (conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open) Then
                _Error = False     ' Clear global error
                ConnectMSSQL()
                If _Error Then
                    Exit Sub
                End If
            End If

            Try
                ' #CDEX is a session temp table. It holds each UniqueID with the time it was sent
                ' during the up pass. Truncating it when it already exists makes each run start
                ' with no UniqueIDs marked as sent.
                SQLCommand1.CommandText = "IF object_id ('tempdb..#CDEX') is not null " & _
                    "   TRUNCATE TABLE #CDEX " & _
                    "ELSE " & _
                    "   BEGIN " & _
                    "CREATE TABLE [dbo].[#CDEX]( [UniqueID] [int] NOT NULL DEFAULT (0) PRIMARY KEY CLUSTERED, [ModifDate] [datetime] NULL) " & _
                    "   END"
                SQLCommand1.ExecuteNonQuery()
            Catch ex As SqlException
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try

            ' The count is read by other code while DoEvents runs. It is reset so it shows only
            ' this pass.
            _CountLoadRecords = 0

            ' Set new MySQL connection

            MySQLCommand1.Connection = conMySQL
            MySQLCommand1.CommandType = CommandType.Text

            ' The command is bound to conMySQL before this check, and ConnectMySQL is called only
            ' when that connection is missing or closed.
            If (conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open) Then

                _Error = False     ' Clear global error

                ' Open connection

                ConnectMySQL()
                If _Error Then
                    Exit Sub
                End If
            End If

            PCH("Start transfer Down!", True, False)

            ' Only rows with a positive SrcUniqueID and WayBillID, addressed to this Branch, and
            ' updated after the stored mark are read. They come back in ModifDate order. The mark
            ' is stored as yyyyMMdd HH:mm:ss and rebuilt here with dashes, so the default
            ' "20000101 00:00:00" becomes "2000-01-01 00:00:00". NULL ids and texts come back as
            ' the word NULL. Dates come back wrapped in single quotes. A NULL State comes back as
            ' -1. The 22 columns are read by position below.
            MySQLCommand1.CommandText = "SELECT ID, CAST(IFNULL(ClientID, 'NULL') AS char(20)), IFNULL( DATE_FORMAT( CallTime,'''%Y%m%d %H:%i:%S''') ,'NULL'), " & _
                "IFNULL( DATE_FORMAT( StartTime,'''%Y%m%d %H:%i:%S''') ,'NULL'), IFNULL( DATE_FORMAT( ReceiveTime,'''%Y%m%d %H:%i:%S''') ,'NULL'), " & _
                "IFNULL( DATE_FORMAT( BackTime,'''%Y%m%d %H:%i:%S''') ,'NULL'), IFNULL( DATE_FORMAT( ValidTill,'''%Y%m%d %H:%i:%S''') ,'NULL'), " & _
                "IFNULL(Receiver, 'NULL'), IFNULL(Requirements, 'NULL'), IFNULL(Problems, 'NULL'), CAST(IFNULL(State, -1) AS SIGNED), " & _
                "Address, Quantity, CAST(IFNULL(OrderID, 'NULL') AS char(20)), Comments, SortOrder, CAST(IFNULL(WayBillID, 'NULL') AS char(20)), " & _
                "IsReceiverModified, UniqueID, ModifDate, CAST(IFNULL(ToBranch, 'NULL') AS char(20)), CAST(IFNULL(SrcUniqueID, 'NULL') AS char(20)) " & _
                "FROM CallDeliveries WHERE IFNULL(SrcUniqueID, 0) > 0 AND IFNULL(WayBillID, 0) > 0 AND " & _
                "IFNULL(ToBranch, 0) = " & Branch & " AND UpdateDate > '" & Left(LastTransferReceipt, 4) & "-" & _
                Mid(LastTransferReceipt, 5, 2) & "-" & Mid(LastTransferReceipt, 7) & "' ORDER BY ModifDate"
            Try
                MyDataReader = MySQLCommand1.ExecuteReader
                size = MyDataReader.FieldCount
                ' The upper bound gives FieldCount + 1 slots. Only 0 to FieldCount - 1 are filled.
                ReDim values(size)
            Catch ex As OleDb.OleDbException
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & _
                               ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            Catch ex As SqlException
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try

            lngVar = 0

            Do While MyDataReader.Read()

                ' Stop is checked between rows, so rows already written stay written. The time
                ' mark is not saved on this path, so the next run reads the same range again. The
                ' flag is reset so the next call does not stop at once.
                If _terminate = True Then
                    _terminate = False
                    MyDataReader.Close()
                    MyDataReader = Nothing
                    MySQLCommand1.Cancel()
                    _ErrorText &= "Terminate!"
                    Exit Sub
                End If

                Try
                    index = 0
                    While (index <= size - 1)
                        values(index) = MyDataReader.GetValue(index)
                        index = index + 1
                    End While

                    ' State was read as -1 when NULL. It is turned back into the word NULL here so
                    ' that TransferValue sends DBNull for it.
                    values(10) = IIf(values(10) = -1, "NULL", values(10))

                    ' The latest LogUpdate date is looked up for local rows sharing this
                    ' SrcUniqueID, and '20000101' is used when there is none. The MySQL row is
                    ' written only if its ModifDate is newer than that date. On the default date
                    ' it is inserted. Otherwise every row with that SrcUniqueID is updated.
                    ' Because the branch is chosen by the log date alone, a local row without log
                    ' entries still takes the insert path. WayBillID, IsReceiverModified and
                    ' UniqueID are always reset to NULL, 0 and 0. The source ModifDate is put into
                    ' the text in yyyyMMdd form.
                    Com = "DECLARE @ModifDate datetime " & vbNewLine & _
                        "SELECT  @ModifDate = ISNULL(MAX(ModifDate), '20000101') FROM LogUpdate WHERE  (TableID = 1) AND  (KeyValue IN (SELECT ID FROM CallDeliveries " & _
                        "WHERE SrcUniqueID = @SrcUniqueID)) " & vbNewLine & _
                    "If @ModifDate < '" & Format(values(19), "yyyyMMdd HH:mm:ss") & "' " & vbNewLine & _
                    "BEGIN " & vbNewLine & _
                    "IF @ModifDate =  '20000101' " & vbNewLine & _
                    "INSERT INTO CallDeliveries(ClientID, CallTime, StartTime, ReceiveTime, " & _
                    "BackTime, ValidTill, Receiver, Requirements, Problems, " & _
                    "State, Address, Quantity, OrderID, Comments, " & _
                    "SortOrder, WayBillID, IsReceiverModified, UniqueID, ToBranch, SrcUniqueID ) " & vbNewLine & _
                    "VALUES(@ClientID, @CallTime, @StartTime, @ReceiveTime, @BackTime, @ValidTill, @Receiver, " & _
                    "@Requirements, @Problems, @State, @Address, @Quantity, @OrderID, @Comments, " & _
                    "@SortOrder, NULL, 0, 0, @ToBranch, @SrcUniqueID) " & vbNewLine & _
                    "ELSE " & vbNewLine & _
                    "UPDATE CallDeliveries SET ClientID = @ClientID, CallTime =  @CallTime, StartTime = @StartTime, ReceiveTime = @ReceiveTime, " & _
                    "BackTime = @BackTime, ValidTill = @ValidTill, Receiver = @Receiver, Requirements = @Requirements, Problems = @Problems, " & _
                    "State = @State, Address = @Address, Quantity = @Quantity, OrderID = @OrderID, Comments = @Comments, " & _
                    "SortOrder = @SortOrder, WayBillID = NULL, IsReceiverModified = 0, UniqueID = 0, ToBranch = @ToBranch WHERE SrcUniqueID = @SrcUniqueID " & vbNewLine & _
                    "END "

                    ' A missing OrderID arrives as the word NULL, which is not numeric, so the
                    ' order calls are skipped for it. ReceiptTransfer empties _ErrorText at its
                    ' start, so text gathered earlier in this run is lost. It also uses
                    ' SQLCommand1 and clears its parameters. That is why the command text and
                    ' parameters for this row are set only after it returns.
                    If IsNumeric(values(13)) Then
                        ImportOrder(CInt(values(13)))
                        ReceiptTransfer(CInt(values(13)))
                    End If

                    SQLCommand1.CommandText = Com
                    SQLCommand1.Parameters.Clear()
                    ' Values are bound by reader position. ID (0), WayBillID (16),
                    ' IsReceiverModified (17), UniqueID (18) and ModifDate (19) are not passed as
                    ' parameters, because the SQL text matches rows by SrcUniqueID and fixes or
                    ' inlines those fields.
                    SQLCommand1.Parameters.AddWithValue("@ClientID", TransferValue(values(1)))
                    ' The date columns arrive as quoted text such as 'yyyyMMdd HH:mm:ss'.
                    ' TransferDateValue strips the quotes, and the unquoted word NULL becomes
                    ' DBNull.
                    SQLCommand1.Parameters.AddWithValue("@CallTime", TransferDateValue(values(2)))
                    SQLCommand1.Parameters.AddWithValue("@StartTime", TransferDateValue(values(3)))
                    SQLCommand1.Parameters.AddWithValue("@ReceiveTime", TransferDateValue(values(4)))
                    SQLCommand1.Parameters.AddWithValue("@BackTime", TransferDateValue(values(5)))
                    SQLCommand1.Parameters.AddWithValue("@ValidTill", TransferDateValue(values(6)))
                    SQLCommand1.Parameters.AddWithValue("@Receiver", TransferValue(values(7)))
                    SQLCommand1.Parameters.AddWithValue("@Requirements", TransferValue(values(8)))
                    SQLCommand1.Parameters.AddWithValue("@Problems", TransferValue(values(9)))
                    SQLCommand1.Parameters.AddWithValue("@State", TransferValue(values(10)))
                    ' Address, Quantity and Comments are not wrapped in IFNULL in the query. For
                    ' them a NULL becomes an empty string instead of DBNull.
                    SQLCommand1.Parameters.AddWithValue("@Address", TransferTextValue(values(11)))
                    SQLCommand1.Parameters.AddWithValue("@Quantity", TransferTextValue(values(12)))
                    SQLCommand1.Parameters.AddWithValue("@OrderID", TransferValue(values(13)))
                    SQLCommand1.Parameters.AddWithValue("@Comments", TransferTextValue(values(14)))
                    SQLCommand1.Parameters.AddWithValue("@SortOrder", TransferValue(values(15)))
                    SQLCommand1.Parameters.AddWithValue("@ToBranch", TransferValue(values(20)))
                    SQLCommand1.Parameters.AddWithValue("@SrcUniqueID", TransferValue(values(21)))
                    ' The Finally clears the parameters even when the statement fails, so the next
                    ' user of the shared command does not see leftover names.
                    Try
                        SQLCommand1.ExecuteNonQuery()
                    Finally
                        SQLCommand1.Parameters.Clear()
                    End Try

                    ' The logged value is the source UniqueID (column 18), not the local ID.
                    PCH("CallDeliveries: " & values(18), True, False)
                Catch ex As SqlException
                    _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure & vbNewLine & Com
                    MyDataReader.Close()
                    conCopyM_Exec.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & Com
                    MyDataReader.Close()
                    conCopyM_Exec.Close()
                    Exit Sub
                End Try

                ' ReceiptTransfer sets _Error when it fails. Stopping here skips saving the time
                ' mark, so the range is read again next time.
                If _Error Then
                    PCH(_ErrorText, True, False)
                    Exit Do
                End If
                lngVar = lngVar + 1
                _CountLoadRecords = CInt(lngVar)

                Application.DoEvents()
            Loop

            ' Close readers

            MyDataReader.Close()
            ' The mark saved next is transfDate, taken ten minutes before the run began. A run at
            ' 12:00 stores 11:50, so rows updated just before the start are read again by the next
            ' run. They are still only written if their ModifDate is newer than the local log
            ' date.
            MyDataReader = Nothing

            ' Write the new ending time into the params table, unless a row stopped the loop

            If Not _Error Then SetParamSQL("LastTransferReceipt", Format(transfDate, "yyyyMMdd HH:mm:ss"), "   ")
            ' The logged count is the number of rows processed, including rows whose SQL skipped
            ' the write because the local log was newer.
            PCH("Receipt CallDeliveries " & _CountLoadRecords & " records!", True, False)

            Application.DoEvents()
            ShowLog()

            ' ____________________________________________________________________________________________
            ' UpTransfer

            Application.DoEvents()

            ' A separate command and connection are made for the up pass, using conCopyM_Exec's
            ' connection string. This gives the LogUpdate reader its own connection while
            ' SQLCommand1 runs other statements inside the loop.
            MSSQLCmd = New SqlCommand
            conSQLCopyMS = New SqlConnection

            PCH("Start transfert Up!", True, False)

            Application.DoEvents()
            ShowLog()

            conSQLCopyMS.ConnectionString = conCopyM_Exec.ConnectionString
            _Error = False     ' Clear global error

            Try
                If (conSQLCopyMS IsNot Nothing AndAlso conSQLCopyMS.State = ConnectionState.Open) Then
                    conSQLCopyMS.Close()
                End If

                conSQLCopyMS.Open()
            Catch ex As SqlException
                _Error = True
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbNewLine & "conDM_DR.Open()" & vbNewLine & "Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbNewLine & "conDM_DR.Open()" & vbNewLine & ex.Message & vbNewLine & _
                               ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try

            ' This is reached only after the open succeeded, because both catch blocks return.
            If Not _Error Then

                MSSQLCmd.Connection = conSQLCopyMS

                MSSQLCmd.CommandType = CommandType.Text

                Try
                    ' #CDEX is emptied again. During this pass it records each UniqueID as it is
                    ' sent, and any later log entry for the same UniqueID is then skipped.
                    SQLCommand1.CommandText = "IF object_id ('tempdb..#CDEX') is not null " & _
                        "   TRUNCATE TABLE #CDEX " & _
                        "ELSE " & _
                        "   BEGIN " & _
                        "CREATE TABLE [dbo].[#CDEX]( [UniqueID] [int] NOT NULL DEFAULT (0) PRIMARY KEY CLUSTERED, [ModifDate] [datetime] NULL) " & _
                        "   END"
                    SQLCommand1.ExecuteNonQuery()

                    ' The current highest log number for these entries becomes _localMaxID and
                    ' LastID. When the table has no such entries, MAX returns NULL and both become
                    ' 0.
                    SQLCommand1.CommandText = "SELECT MAX(NN) FROM LogUpdate WHERE OperationID = 4 AND TableID = 1"
                    value = SQLCommand1.ExecuteScalar()
                Catch ex As SqlException
                    _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                    conCopyM_Exec.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                    conCopyM_Exec.Close()
                    Exit Sub
                End Try

                If IsNumeric(value) Then
                    lngVar = CLng(value)
                Else
                    lngVar = 0
                End If

                _localMaxID = CInt(lngVar)

                LastID = CInt(lngVar)

                LastTransferSendID = GetParamSQL("LastTransferSendID", "0", False, "")

                ' A stored mark above the current maximum means no entry that high exists any
                ' more. The mark then restarts from the highest entry older than ten days, or 0 if
                ' there is none. For example, with a stored 5000 and a maximum of 1200, the mark
                ' becomes the newest number older than ten days.
                If LastTransferSendID > _localMaxID Then
                    Try
                        LastTransferSendID = 0
                        SQLCommand1.CommandText = "SELECT MAX(NN) FROM LogUpdate WHERE OperationID = 4 AND TableID = 1 AND ModifDate < '" & Format(DateAdd(DateInterval.Day, -10, Now()), "yyyyMMdd") & "' "
                        value = SQLCommand1.ExecuteScalar()
                        If IsNumeric(value) Then
                            LastTransferSendID = CInt(value)
                        End If
                    Catch ex As SqlException
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                        conCopyM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                        conCopyM_Exec.Close()
                        Exit Sub
                    End Try
                End If

                ' This only logs. The loop still runs, and its query returns no rows because NN
                ' must exceed a mark that is at least the maximum.
                If LastTransferSendID >= _localMaxID Then
                    PCH("Not found new transfert for send!", True, False)
                End If

                _CountLoadRecords = 0

                ' Set new MySQL connection

                MySQLCommand1.Connection = conMySQL
                MySQLCommand1.CommandType = CommandType.Text

                If (conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open) Then

                    _Error = False     ' Clear global error

                    ' Open connection

                    ConnectMySQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If

                ' Entries are read in NN order, so the mark can advance one entry at a time. The
                ' mark is put into the text as a number.
                MSSQLCmd.CommandText = "SELECT NN,TableID,KeyValue,OperationID,ModifDate " & _
                                       "FROM LogUpdate WHERE NN > " & LastTransferSendID & " AND OperationID = 4 AND TableID = 1 ORDER BY NN"

                Try
                    MSSQLDataReader = MSSQLCmd.ExecuteReader()
                Catch ex As SqlException
                    _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                    conCopyM_Exec.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                    conCopyM_Exec.Close()
                    Exit Sub
                End Try

                lngVar = 0
                Do While MSSQLDataReader.Read()

                    ' The mark is saved after each row that was sent, so a stop keeps the progress
                    ' made up to the last sent row.
                    If _terminate = True Then
                        _terminate = False
                        MSSQLDataReader.Close()
                        MSSQLDataReader = Nothing
                        conSQLCopyMS.Close()
                        conSQLCopyMS = Nothing
                        MSSQLCmd.Cancel()
                        _ErrorText &= "Terminate!"
                        Exit Sub
                    End If

                    Dim LogNN As Integer = MSSQLDataReader.GetValue(0)
                    Dim TableID As Integer = MSSQLDataReader.GetValue(1)
                    ' KeyValue is the local CallDeliveries ID of the logged row. The two lookups
                    ' below use it.
                    Dim RecordID As Integer = MSSQLDataReader.GetValue(2)
                    Dim OperationID As Byte = MSSQLDataReader.GetValue(3)
                    Dim ModifDate As Date = MSSQLDataReader.GetValue(4)

                    Try
                        ' The batch runs only when this log entry is newer than the UniqueID's
                        ' #CDEX stamp, which is '20000101' when the UniqueID has not been seen
                        ' yet. It then stamps #CDEX with getdate(), so older entries for the same
                        ' UniqueID in this pass are skipped. It returns MySQL text with these
                        ' parts: an optional DELETE of unbranched copies, a DELETE of older copies
                        ' with this UniqueID and SrcUniqueID, and an INSERT from a literal row.
                        ' The INSERT applies only if that row is newer than MySQL's latest
                        ' ModifDate for the UniqueID.
                        SQLCommand1.CommandText = "DECLARE @com nvarchar(MAX) " & vbNewLine & _
                            "DECLARE @com1 nvarchar(MAX) " & vbNewLine & _
                            "DECLARE @CurDate datetime " & vbNewLine & _
                            "DECLARE @ModifDateLU datetime " & vbNewLine & _
                            "DECLARE @ModifDateCDEX datetime " & vbNewLine & _
                            "DECLARE @UniqueID int " & vbNewLine & _
                            "DECLARE @ToBranch int " & vbNewLine & _
                            "DECLARE @SrcUniqueID int " & vbNewLine & _
                            "SET @CurDate = getdate() " & vbNewLine & _
                            "SELECT  @UniqueID = CallDeliveries.UniqueID, @ModifDateLU = LogUpdate.ModifDate, @ModifDateCDEX = ISNULL(#CDEX.ModifDate, '20000101'), " & _
                            "@ToBranch = ToBranch, @SrcUniqueID = SrcUniqueID " & vbNewLine & _
                            "FROM CallDeliveries INNER JOIN LogUpdate ON CallDeliveries.ID = LogUpdate.KeyValue LEFT JOIN #CDEX ON " & _
                            "CallDeliveries.UniqueID = #CDEX.UniqueID " & vbNewLine & _
                            "WHERE LogUpdate.NN = " & LogNN & vbNewLine & _
                            " IF @ModifDateLU > @ModifDateCDEX " & vbNewLine & _
                            "BEGIN " & _
                            "IF @ModifDateCDEX = '20000101' " & vbNewLine & _
                            "INSERT INTO #CDEX (UniqueID, ModifDate) VALUES(@UniqueID, @CurDate) " & vbNewLine & _
                            "ELSE " & vbNewLine & _
                            "UPDATE #CDEX SET ModifDate = @CurDate WHERE UniqueID = @UniqueID " & vbNewLine & _
                            "IF ISNULL(@ToBranch, 0) > 0 AND ISNULL(@SrcUniqueID, 0) > 0 " & vbNewLine & _
                            "SET @com1 = 'DELETE FROM CallDeliveries WHERE ToBranch IS NULL AND NOT SrcUniqueID IS NULL AND UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + '; ' " & vbNewLine & _
                            "ELSE " & vbNewLine & _
                            "SET @com1 = '' " & vbNewLine & _
                            "SET @com1 = @com1 + 'DELETE FROM CallDeliveries WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + " & vbNewLine & _
                            "+ ' AND ModifDate < ' + '''' + CONVERT(nvarchar(50), @ModifDateLU, 120) + '''' + ' AND SrcUniqueID = ' + CONVERT(nvarchar(12), @SrcUniqueID) + " & vbNewLine & _
                            "'; INSERT INTO CallDeliveries (ClientID, CallTime, StartTime, ReceiveTime, BackTime, ValidTill, Receiver, Requirements, Problems, State, Address, Quantity, " & _
                            "OrderID, Comments, SortOrder, WayBillID, IsReceiverModified, UniqueID, ModifDate, ToBranch, SrcUniqueID) ' " & vbNewLine & _
                            "SELECT @com = CASE WHEN CallDeliveries.ClientID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.ClientID as nvarchar(50)) END + ' as ClientID,' +" & _
                            "CASE WHEN CallDeliveries.CallTime IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), CallDeliveries.CallTime, 120) + '''' END + ' as CallTime,' +" & _
                            "CASE WHEN CallDeliveries.StartTime IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.StartTime, 120) + '''' END + ' as StartTime,' +" & _
                            "CASE WHEN CallDeliveries.ReceiveTime IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.ReceiveTime, 120) + '''' " & _
                            "END  + ' as ReceiveTime,' +" & _
                            "CASE WHEN CallDeliveries.BackTime IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.BackTime, 120) + '''' END + " & _
                            " ' as BackTime,' + " & _
                            "CASE WHEN CallDeliveries.ValidTill IS NULL THEN 'NULL' ELSE  '''' + CONVERT(nvarchar(50), CallDeliveries.ValidTill, 120) + '''' END + ' as ValidTill,' + " & _
                            " " & _
                            "CASE WHEN CallDeliveries.Receiver IS NULL THEN 'NULL' ELSE  '''' + REPLACE(CallDeliveries.Receiver, '''', '''''') + '''' END + ' as Receiver,' + " & _
                            "CASE WHEN CallDeliveries.Requirements IS NULL THEN 'NULL' ELSE  '''' + REPLACE(CallDeliveries.Requirements, '''', '''''') + '''' END + " & _
                            "' as Requirements,' + " & _
                            "CASE WHEN CallDeliveries.Problems IS NULL THEN 'NULL' ELSE  '''' + REPLACE(CallDeliveries.Problems, '''', '''''') + '''' END + " & _
                            "' as Problems,' + " & _
                            "CASE WHEN CallDeliveries.State IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.State as nvarchar(5)) END + " & _
                            "' as State,' +" & _
                            "'''' + REPLACE(CallDeliveries.Address, '''', '''''') + '''' + " & _
                            "' as Address,' + " & _
                            "'''' + REPLACE(CallDeliveries.Quantity, '''', '''''') + '''' + ' as Quantity,' + " & _
                            "CASE WHEN CallDeliveries.OrderID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.OrderID as nvarchar(50)) END + ' as OrderID,' + " & _
                            "'''' + REPLACE(CallDeliveries.Comments, '''', '''''') + '''' + ' as Comments,' + " & _
                            "CAST(CallDeliveries.SortOrder AS nvarchar(50)) + ' as SortOrder,' + " & _
                            "CASE WHEN WayBills.UniqueID IS NULL THEN 'NULL' ELSE CAST(WayBills.UniqueID as nvarchar(50)) END + ' as WayBillID,' +" & _
                            "CAST(CallDeliveries.IsReceiverModified AS nvarchar(50)) + ' as IsReceiverModified,' + " & _
                            "CASE WHEN CallDeliveries.UniqueID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.UniqueID as nvarchar(50)) END + ' as UniqueID,' +" & _
                            "CASE WHEN LogUpdate.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), LogUpdate.ModifDate, 120) + '''' END + ' as ModifDate,' + " & _
                            "CASE WHEN CallDeliveries.ToBranch IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.ToBranch as nvarchar(50)) END + ' as ToBranch,' +" & _
                            "CASE WHEN CallDeliveries.SrcUniqueID IS NULL THEN 'NULL' ELSE CAST(CallDeliveries.SrcUniqueID as nvarchar(50)) END + ' as SrcUniqueID ' " & _
                            "FROM CallDeliveries INNER JOIN LogUpdate ON CallDeliveries.ID = LogUpdate.KeyValue LEFT JOIN WayBills ON CallDeliveries.WayBillID = " & _
                            "WayBills.ID WHERE ISNULL(CallDeliveries.WayBillID, 0) > 0 AND LogUpdate.NN = " & LogNN & " AND " & _
                            " ISNULL(CallDeliveries.ToBranch, 0) > 0 " & _
                            " AND " & _
                            " ISNULL(CallDeliveries.ToBranch, 0) <> " & Branch & vbNewLine & _
                            vbTab & "SELECT ISNULL(@com1 + ' SELECT * FROM (SELECT ' + @com + ') as T WHERE  T.ModifDate > (SELECT IFNULL(MAX(ModifDate), ''2000-01-01'') " & _
                            "FROM CallDeliveries WHERE UniqueID = ' + CONVERT(nvarchar(12), @UniqueID) + ' )', '*') " & vbNewLine & _
                            "END "
                        ' ExecuteScalar returns the generated MySQL text, the string '*', or
                        ' Nothing.
                        value = SQLCommand1.ExecuteScalar()
                    Catch ex As SqlException
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                        conCopyM_Exec.Close()
                        conSQLCopyMS.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                        conCopyM_Exec.Close()
                        conSQLCopyMS.Close()
                        Exit Sub
                    End Try

                    If IsNothing(value) Then
                        value = ""
                    End If

                    ' The length test separates a generated statement from the '*' or empty
                    ' results. Backslashes are doubled because MySQL reads a backslash inside a
                    ' quoted literal as an escape, so a\b is written as a\\b and stored as a\b.
                    If Len(value) > 10 Then
                        Com = value
                        Com = Replace(Com, "\", "\\")
                    Else
                        Com = ""
                    End If

                    ' Transfer WayBills

                    Try
                        ' The waybill is sent whenever the logged row has a positive WayBillID,
                        ' even if the statement for this row is skipped.
                        SQLCommand1.CommandText = "SELECT WayBillID FROM CallDeliveries WHERE ID = " & RecordID
                        value = SQLCommand1.ExecuteScalar()
                        If IsNumeric(value) Then
                            WayBillID = CInt(value)
                            If WayBillID > 0 Then
                                SendWayBills(WayBillID)
                            End If
                        End If
                    Catch ex As SqlException
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                        conCopyM_Exec.Close()
                        conSQLCopyMS.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                        conCopyM_Exec.Close()
                        conSQLCopyMS.Close()
                        Exit Sub
                    End Try

                    ' UpTransfet orders

                    Try
                        ' A NULL OrderID is not numeric and becomes 0, which skips SendTransfer
                        ' below.
                        SQLCommand1.CommandText = "SELECT OrderID FROM CallDeliveries WHERE ID = " & RecordID
                        value = SQLCommand1.ExecuteScalar()
                        If IsNumeric(value) Then
                            OrderID = CInt(value)
                        Else
                            OrderID = 0
                        End If
                    Catch ex As SqlException
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                        conCopyM_Exec.Close()
                        conSQLCopyMS.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                        conCopyM_Exec.Close()
                        conSQLCopyMS.Close()
                        Exit Sub
                    End Try

                    Try
                        ' The order is sent before the row's statement, with the log entry's
                        ' ModifDate. The statement then runs on MySQL only while _Error is clear,
                        ' with a 900-second timeout. After it runs, the mark moves to this entry
                        ' and is saved at once. Skipped entries do not move the mark. If entries
                        ' 101, 102 and 103 arrive and only 101 is sent, 102 and 103 are read again
                        ' next run.
                        If Com.Length > 0 Then
                            If OrderID > 0 Then
                                SendTransfer(OrderID, ModifDate)
                            End If
                            MySQLCommand1.CommandText = Com
                            If Not _Error Then
                                MySQLCommand1.CommandTimeout = 900
                                MySQLCommand1.ExecuteScalar()
                                LastTransferSendID = LogNN
                                SetParamSQL("LastTransferSendID", LogNN, "   ")
                            End If
                            PCH("CallDeliveries: " & RecordID, True, False)
                        Else
                            PCH("CallDeliveries: " & RecordID & " - skip!", True, False)
                        End If
                    Catch ex As MySqlException
                        ' A MySQL failure ends the method. The mark stays at the last entry that
                        ' was sent.
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & Com
                        MSSQLDataReader.Close()
                        conSQLCopyMS.Close()
                        conMySQL.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & Com
                        MSSQLDataReader.Close()
                        conSQLCopyMS.Close()
                        conMySQL.Close()
                        Exit Sub
                    End Try

                    ' Stopping on _Error still runs the closing steps after the loop. Those steps
                    ' save the mark and clear _Error, so afterwards the failure is visible only
                    ' through _ErrorText and the log.
                    If _Error Then
                        PCH(_ErrorText, True, False)
                        Exit Do
                    End If

                    lngVar = lngVar + 1
                    _CountLoadRecords = CInt(lngVar)

                    Application.DoEvents()
                Loop

                MSSQLDataReader.Close()
                MSSQLDataReader = Nothing
                conSQLCopyMS.Close()

                ' This is the only place that takes back the 10000 added at the start.
                ReturnCode -= 10000

                ' The mark is saved again here. This also covers a pass that sent nothing,
                ' including a mark that was reset above.
                SetParamSQL("LastTransferSendID", LastTransferSendID, "   ")
                PCH("LastTransferSendID " & LastTransferSendID, True, False)

                Application.DoEvents()
                ShowLog()

                _Error = False     ' Clear global error

            End If

        End Sub

        ''' <summary>
        ''' The word NULL, Nothing and DBNull all become DBNull. Any other value, including a string
        ''' with spaces around NULL, is returned unchanged.
        ''' </summary>
        Private Shared Function TransferValue(ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If TypeOf value Is String AndAlso CStr(value) = "NULL" Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>
        ''' Stripping the apostrophes turns the quoted output of DATE_FORMAT into plain yyyyMMdd
        ''' HH:mm:ss text. The unquoted word NULL has already become DBNull through TransferValue.
        ''' </summary>
        Private Shared Function TransferDateValue(ByVal value As Object) As Object
            Dim result As Object = TransferValue(value)
            If TypeOf result Is String Then Return CStr(result).Trim("'"c)
            Return result
        End Function

        ''' <summary>
        ''' Missing text becomes an empty string, so these three parameters are never sent as NULL.
        ''' </summary>
        Private Shared Function TransferTextValue(ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CStr(value)
        End Function


#End Region
#End Region


    End Class
End Namespace
