' Sends the change log kept in the local SQL Server LogUpdate table to a MySQL server, then trims
' old log rows on both servers. StartExport reads the highest local log number and the stored
' checkpoints LastSendID and LastSendTime, then reads the newer log rows in NN order. For each row
' it builds one MySQL statement, either through a table-specific Create*SQL helper or as a
' LogUpdate insert, runs it, and saves the checkpoint after each success. Failures are mostly
' appended to _ErrorText and end the run early; only a failed initialization throws. ReturnCode,
' _Error, _terminate, conMySQL and the two command objects are state shared with the rest of
' DatabaseImporter.
Imports SyncDM.ModuleMain
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Net.Mail
Imports CM.FtpWebProxy


Namespace DataImport
Partial Public Class DatabaseImporter


    ''' <summary>
    ''' ReturnCode is raised by 100 here and lowered by 100 only after the SQL Server part finishes
    ''' near the end. Every early Exit Sub therefore leaves it raised by 100, and that marks the run
    ''' as incomplete.
    ''' </summary>
    Public Sub StartExport()
        _ErrorText = ""
        ReturnCode += 100
        If Not _Initialize Then
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Initialization failed!"
            Throw New Exception("Initialization failed!")
        End If

        Dim t As Int64, Cmd As Int64, c As Object
        Dim s As String = ""
        Dim dLastSend As Date
        Dim iLogUpdateNN As Integer
        Dim iTableID As TablesDM
        Dim iKeyValue As Integer
        Dim iOperationID As Byte
        Dim dModifDate As Date
        Dim reader As SqlDataReader

        Dim SQLCommand2 As New SqlCommand
        Dim conCopyM_Exec2 As New SqlConnection
        ' The reader opened below gets its own connection with the same connection string. This
        ' lets it stay open while SQLCommand1 and the helper calls in the loop issue their own
        ' commands.
        conCopyM_Exec2.ConnectionString = conCopyM_Exec.ConnectionString
        _Error = False

        Try
            If conCopyM_Exec2 IsNot Nothing AndAlso conCopyM_Exec2.State = ConnectionState.Open Then conCopyM_Exec2.Close()
            conCopyM_Exec2.Open()
        Catch ex1 As SqlException
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & "conDM_DR.Open()" & vbNewLine & "Error N " & ex1.Number & vbNewLine & ex1.Message & vbNewLine & ex1.Procedure
            Exit Sub
        Catch ex As Exception
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & "conDM_DR.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        End Try

        'Choose Command - Obtaining data from Table
        If _Error = False Then
            SQLCommand2.Connection = conCopyM_Exec2
            SQLCommand2.CommandType = CommandType.Text
            PCH("Start send Up!", True, False)
            Application.DoEvents()
            ShowLog()

            dLastSend = Now

            Try
                ' Makes sure an empty #CDEX temp table exists in SQLCommand1's session: it is
                ' truncated if it is already there, otherwise created with a clustered UniqueID
                ' key.
                SQLCommand1.CommandText = "IF object_id ('tempdb..#CDEX') is not null    TRUNCATE TABLE #CDEX ELSE    BEGIN CREATE TABLE [dbo].[#CDEX]( [UniqueID] [int] NOT NULL DEFAULT (0) PRIMARY KEY CLUSTERED, [ModifDate] [datetime] NULL)    END"
                SQLCommand1.ExecuteNonQuery()
                SQLCommand1.CommandText = "SELECT MAX(NN) FROM LogUpdate"
                c = SQLCommand1.ExecuteScalar()
            Catch ex1 As SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! Error N " & ex1.Number & vbNewLine & ex1.Message & vbNewLine & ex1.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try


            ' MAX(NN) on an empty LogUpdate returns DBNull, which is not numeric, so the local
            ' maximum becomes 0.
            If IsNumeric(c) Then
                t = CType(c, Int64)
            Else
                t = 0
            End If
            _localMaxID = t
            LastID = t

            ' The defaults apply when a parameter has never been stored, so a first run sends
            ' every row with NN above 0.
            LastSendTime = GetParamSQL("LastSendTime", "20000101 00:00:00", False, "")
            LastSendID = CInt(GetParamSQL("LastSendID", "0", False, ""))

            ' A stored checkpoint above the current local maximum cannot be matched against the
            ' present log. Sending restarts from the highest NN older than 10 days. For example,
            ' with LastSendID 5000 and a maximum of 1200, it resets to the last row older than 10
            ' days, or to 0 if there is none, which resends everything.
            If LastSendID > _localMaxID Then
                Try
                    LastSendID = 0
                    SQLCommand1.CommandText = "SELECT MAX(NN) FROM LogUpdate WHERE ModifDate < '" & Format(DateAdd(DateInterval.Day, -10, Now), "yyyyMMdd") & "' "
                    c = SQLCommand1.ExecuteScalar()
                    If IsNumeric(c) Then
                        LastSendID = CType(c, Int64)
                    End If
                Catch ex1 As SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error! Error N " & ex1.Number & vbNewLine & ex1.Message & vbNewLine & ex1.Procedure
                    conCopyM_Exec.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                    conCopyM_Exec.Close()
                    Exit Sub
                End Try
            End If


            ' When nothing is newer than the checkpoint, the run ends here. No MySQL connection is
            ' made, and LastSendTime, ReturnCode and the trimming below are left untouched.
            If LastSendID >= _localMaxID Then
                PCH("Not found new updates!", True, False)
                conCopyM_Exec2.Close()
                Exit Sub
            End If

            _CountLoadRecords = 0
            MySQLCommand1.Connection = conMySQL
            MySQLCommand1.CommandType = CommandType.Text


            'Open connection to MySQL
            If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                ' ConnectMySQL reports failure only through _Error, so the flag is cleared first
                ' to keep a stale value from being read.
                _Error = False
                ConnectMySQL()
                If _Error Then
                    Exit Sub
                End If
            End If

            ' This count uses the same filter as the reader below and is shown in the log.
            ' IsCenter selects only rows with TableID 2; otherwise every row except TableID 2 is
            ' selected. Cmd is reset afterward and reused as the row counter.
            SQLCommand2.CommandText = "SELECT COUNT(*) FROM LogUpdate WHERE NN > " & LastSendID & IIf(IsCenter, " AND TableID = 2 ", " AND TableID <> 2 ")
            Cmd = CType(SQLCommand2.ExecuteScalar(), Int64)

            PCH("Rows for update: " & Cmd, True, False) : Application.DoEvents() : ShowLog()
            Cmd = 0

            ' Ascending NN order keeps the checkpoint rising monotonically, so an interrupted run
            ' resumes just after the last row that was handled.
            SQLCommand2.CommandText = ("SELECT NN,TableID,KeyValue,OperationID,ModifDate" & _
                                 " FROM LogUpdate WHERE NN > " & LastSendID & IIf(IsCenter, " AND TableID = 2 ", " AND TableID <> 2 ") & _
                                 " ORDER BY NN")

            Try
                reader = SQLCommand2.ExecuteReader()
                Application.DoEvents()
            Catch ex1 As SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! Error N " & ex1.Number & vbNewLine & ex1.Message & vbNewLine & ex1.Procedure
                conCopyM_Exec2.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conCopyM_Exec2.Close()
                Exit Sub
            End Try

            Dim QueryMySQL As String = ""

            Cmd = 0
            Do While reader.Read
                'Terminate running if needed
                If _terminate Then
                    _terminate = False
                    reader.Close()
                    reader = Nothing
                    conCopyM_Exec2.Close()
                    conCopyM_Exec2 = Nothing
                    SQLCommand2.Cancel()
                    _ErrorText &= "Terminate!"
                    Exit Sub
                End If

                ' The column indexes follow the SELECT list order: NN, TableID, KeyValue,
                ' OperationID, ModifDate.
                iLogUpdateNN = CInt(reader.GetValue(0))
                iTableID = CType(reader.GetValue(1), TablesDM)
                iKeyValue = CInt(reader.GetValue(2))
                iOperationID = CByte(reader.GetValue(3))
                dModifDate = CDate(reader.GetValue(4))
                PCH("Check LogUpdate NN: " & iLogUpdateNN, True, False) : Application.DoEvents() : ShowLog()

                QueryMySQL = ""
                ' Operations 1 and 3 hand the log number to a builder for the row's table, and
                ' Clients is built only when IsCenter is set. Operation 2 copies the log row
                ' itself to MySQL. Operations 4 and 5 produce no statement, and any other value is
                ' only logged.
                Select Case iOperationID
                    Case 1, 3
                        Select Case iTableID
                            Case TablesDM.CallDeliveries
                                QueryMySQL = CreateCallDeliverySQL(iLogUpdateNN)
                            Case TablesDM.OrderDatas
                                QueryMySQL = CreateOrderDatasSQL(iLogUpdateNN)
                            Case TablesDM.Orders
                                QueryMySQL = CreateOrdersSQL(iLogUpdateNN)
                            Case TablesDM.WayBills
                                QueryMySQL = CreateWayBillsSQL(iLogUpdateNN)
                            Case TablesDM.Clients       '28.11.2020
                                If IsCenter Then
                                    QueryMySQL = CreateClientsSQL(iLogUpdateNN)
                                Else
                                    PCH("Error! IsCenter = FALSE! Change Clients not correct!", True, False)
                                End If
                            Case Else
                                PCH("Error! TableID = " & iTableID & " not correct!", True, False)
                        End Select
                    Case 2
                        ' For CallDeliveries and WayBills the key is offset by Branch times one
                        ' million; for example, Branch 3 and key 42 give 3042000+0 = 3000042. Keys
                        ' of all other tables are sent unchanged.
                        QueryMySQL = ("INSERT INTO LogUpdate(TableID,KeyValue,OperationID,ModifDate) VALUES(" & iTableID & _
                                      ", " & IIf(iTableID = TablesDM.CallDeliveries Or iTableID = TablesDM.WayBills, Branch * 1000000, 0) + iKeyValue & _
                                      ", " & iOperationID & _
                                      ", '" & Format(dModifDate, "yyyy-MM-dd HH:mm:ss") & "') ")
                    Case 4
                    Case 5
                    Case Else
                        PCH("Error! Incorrect OperationID.  LogUpdate Row:" & iLogUpdateNN & " OperationID:" & iOperationID, True, False)
                End Select

                ' Routing depends on the trimmed length. With no statement at all, the checkpoint
                ' still advances, so skipped or unrecognised rows are never retried. A
                ' one-character result neither runs nor advances. Anything longer is executed on
                ' MySQL.
                Select Case QueryMySQL.Trim.Length
                    Case 0
                        LastSendID = iLogUpdateNN
                        SetParamSQL("LastSendID", iLogUpdateNN, "   ")
                    Case 1
                    Case Else
                        MySQLCommand1.CommandText = QueryMySQL

                        Try
                            'Open connection to MySQL
                            If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                                _Error = False
                                ConnectMySQL()
                                If _Error Then
                                    ' Leaving here keeps the checkpoint at the previous row, so
                                    ' this row is sent again on the next run.
                                    Exit Sub
                                End If
                            End If

                            MySQLCommand1.CommandTimeout = 900
                            MySQLCommand1.ExecuteNonQuery()
                            Application.DoEvents()
                            LastSendID = iLogUpdateNN
                            ' The checkpoint is saved after every successful statement. If row N
                            ' fails, the next run restarts at N rather than resending earlier
                            ' rows.
                            SetParamSQL("LastSendID", iLogUpdateNN, "   ")
                        Catch ex1 As MySql.Data.MySqlClient.MySqlException
                            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                            ' The failing statement text is appended to the error log, both
                            ' connections are closed and the rest of the batch is abandoned.
                            _ErrorText &= "MySQL Error!" & vbNewLine & ex1.Message & vbNewLine & ex1.StackTrace & vbNewLine & ex1.Source & vbNewLine & QueryMySQL
                            conMySQL.Close()
                            conCopyM_Exec2.Close()
                            Exit Sub

                        Catch ex As Exception
                            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText &= "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & QueryMySQL
                            conMySQL.Close()
                            conCopyM_Exec2.Close()
                            Exit Sub
                        End Try
                End Select
                If _Error Then PCH(_ErrorText, True, False)

                ' The counter includes rows that produced no statement, so the reported total is
                ' rows read, not statements executed.
                Cmd += 1
                _CountLoadRecords = CType(Cmd, Int32)
                Application.DoEvents()
            Loop
            reader.Close()


            ' The time saved is the moment the send began (dLastSend), not when it finished.
            SetParamSQL("LastSendTime", Format(dLastSend, "yyyyMMdd HH:mm:ss"), "   ")

            PCH("Send " & _CountLoadRecords & " records!", True, False)
            Application.DoEvents() : ShowLog()


            ' Delete old records from Temp LogUpdate
            Try
                PCH("Clear LogUpdate MS SQL", True, False)
                ' Cmd is reused to hold the original timeout, which is restored after the
                ' trimming.
                Cmd = SQLCommand1.CommandTimeout
                SQLCommand1.CommandTimeout = 300
                ' Only rows below the checkpoint and older than 4 days qualify, so rows not yet
                ' sent are never deleted.
                SQLCommand1.CommandText = "SELECT COUNT(NN) FROM LogUpdate WHERE NN < " & LastSendID & " AND ModifDate <'" & Format(DateAdd(DateInterval.Day, -4, Now), "yyyyMMdd") & "'"
                c = SQLCommand1.ExecuteScalar()
                PCH("Count: " & c & "  (" & Format(DateAdd(DateInterval.Day, -4, Now), "dd/MM/yy") & ")", True, False)
                Application.DoEvents()
                If c > 100000 Then
                    ' For large backlogs the deletion runs in chunks of 100000 rows with NN below
                    ' @N, the highest qualifying NN, so the row numbered @N survives. The loop
                    ' stops when nothing is left below @N or after the pass limit: 11 passes (up
                    ' to 1.1 million rows) from 19:00 to 05:59, otherwise 4 passes. It returns the
                    ' starting count minus the rows that remain.
                    SQLCommand1.CommandText = "DECLARE @N int, @i int, @c int, @j int " & vbNewLine & _
                        "SELECT @N = max (NN) FROM LogUpdate WHERE NN < " & LastSendID & " AND ModifDate < DATEADD(dd,-4,getdate()) " & vbNewLine & _
                        "SET @i = 1 " & vbNewLine & _
                        "SET @c = 0 " & vbNewLine & _
                        "SET @j = 0 " & vbNewLine & _
                        "WHILE @i > 0 " & vbNewLine & _
                        "BEGIN " & vbNewLine & _
                        "DELETE TOP (100000) FROM LogUpdate WHERE NN < @N " & " " & vbNewLine & _
                        "SELECT @i = COUNT(NN) FROM LogUpdate WHERE NN < @N " & " " & vbNewLine & _
                        "SET @j = " & c & " - @i " & vbNewLine & _
                        "SET @c = @C + 1 " & vbNewLine & _
                        "IF @c > " & IIf((Hour(Now) > 18 Or Hour(Now) < 6), 10, 3) & vbNewLine & _
                        "SET @i = 0 " & vbNewLine & _
                        "END " & vbNewLine & _
                        "SELECT @j "
                Else
                    ' A plain DELETE returns no result set, so ExecuteScalar yields nothing
                    ' numeric here and no deletion count is logged.
                    SQLCommand1.CommandText = "DELETE FROM LogUpdate WHERE NN < " & LastSendID & " AND ModifDate <'" & Format(DateAdd(DateInterval.Day, -4, Now), "yyyyMMdd") & "'"
                End If

                c = SQLCommand1.ExecuteScalar()
                Application.DoEvents()
            Catch ex1 As SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! Error N " & ex1.Number & vbNewLine & ex1.Message & vbNewLine & ex1.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try

            SQLCommand1.CommandTimeout = CInt(Cmd)
            If IsNumeric(c) Then
                PCH("Delete old records in LogUpdate = " & c, True, False)
            End If
            Application.DoEvents()


            'Close connextions
            conCopyM_Exec2.Close()
            Application.DoEvents()
            reader = Nothing
            conCopyM_Exec2 = Nothing

            ' ReturnCode goes back down only on this path, which marks the SQL Server side as
            ' complete.
            ReturnCode -= 100
            PCH("Updated " & _CountLoadRecords & " records!", True, False)
            Application.DoEvents() : ShowLog()
            ' Errors collected along the way, such as MySQL connection messages, are written to
            ' the log once here.
            If _ErrorText <> "" Then PCH(_ErrorText, True, False)

            _Error = False
            'Open connection to MySQL
            If _Error Then
                ConnectMySQL()
            End If

            'Delete old records from LogUpdate
            Try
                PCH("Clear LogUpdate MySQL", True, False)
                ' On MySQL, LogUpdate rows older than 30 days are removed, at most 5000 per run. A
                ' large backlog therefore shrinks over several runs.
                s = Format(DateAdd(DateInterval.Day, -30, Now), "yyyy-MM-dd")
                MySQLCommand1.CommandText = "DELETE FROM LogUpdate WHERE UpdateDate < '" & s & "' LIMIT 5000 "

                'Open connection to MySQL
                If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                    _Error = False
                    ConnectMySQL()
                    If _Error Then
                        Exit Sub
                    End If
                End If

                MySQLCommand1.CommandTimeout = 900
                MySQLCommand1.ExecuteNonQuery()

            Catch ex1 As MySql.Data.MySqlClient.MySqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                ' Failures in this final trim are only recorded, not rethrown; the cutoff date in
                ' s is added for context, and the send results above stay in place.
                _ErrorText &= "MySQL Error!" & vbNewLine & ex1.Message & vbNewLine & ex1.StackTrace & vbNewLine & ex1.Source & vbNewLine & s
                conMySQL.Close()
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & s
                conMySQL.Close()
            End Try
        End If
    End Sub


End Class
End Namespace
