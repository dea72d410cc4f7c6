' Reconciles the Clients table between a remote MySQL database and the local SQL Server database
' reached through conCopyM_Exec. Remote rows (ID, ModifDate, IsVisible) are paged into
' DsDM.Clients and local rows are loaded into DsDM.ClientsLoc, and the two typed tables are
' matched by ID. When IsCenter is set, changed local rows are pushed to MySQL and the remote
' visibility flags are aligned with the local ones. Otherwise, changed remote rows are pulled into
' SQL Server and the local visibility flags are aligned with the remote ones. A center that also
' imports from the database named by CopyMasterBaseName first merges that database's clients into
' the local table. Errors are appended to _ErrorText, and the start time is stored through
' SetParamSQL after the main transfer loop.
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Net.Mail
Imports SyncDM.ModuleMain

Namespace DataImport

    Partial Public Class DatabaseImporter

        ''' <summary>
        ''' Owns conMySQLWeb for the whole call and closes it on every return that comes after the
        ''' remote read, but it shares conCopyM_Exec with the rest of the class and opens it only
        ''' when it is missing or not open.
        ''' </summary>
        Public Sub CheckClients_FULL()
            ' The value comes from the SQL Server clock before any table is read, so the mark
            ' saved later is never later than the snapshot this pass works from.
            Dim LastCheckClients_FULL As Date
            Dim MySQLAdapter As MySql.Data.MySqlClient.MySqlDataAdapter
            Dim MSSQLAdapter As System.Data.SqlClient.SqlDataAdapter
            Dim sql As String
            Dim k As Integer
            Dim obj As Object
            Dim CountRowWeb As Integer
            Dim fc As Integer
            Dim MySQLCmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim conMySQLWeb As New MySql.Data.MySqlClient.MySqlConnection
            Dim MSSQLCommand1 As New System.Data.SqlClient.SqlCommand
            Dim DsDM As New DataSetDM
            Try
                PCH("Check Clients FULL", True)
                ' A failure here is only logged: _Error is left untouched and the run goes on with
                ' the default Date value, which SetParamSQL then stores.
                LastCheckClients_FULL = GetSQLServerTime(Now)
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! LastCheckClients" & vbCrLf & vbCrLf &
                                ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            End Try
            ' Marks that the full client check is running. Each Exit Sub below returns before the
            ' matching subtraction at the end of the method, so on those paths the added amount
            ' stays in ReturnCode.
            ReturnCode += 100000


#Region " Заполняем временную таблицу клиентами "
            Try
                ' The remote connection stays open across the paging loop and both later branches,
                ' which all reuse it.
                conMySQLWeb.ConnectionString = _remoteConnectionString
                conMySQLWeb.Open()
                MySQLAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter
                MySQLAdapter.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand
                MySQLAdapter.SelectCommand.Connection = conMySQLWeb
                ' The timeout is in seconds, so each page query may run for up to 15 minutes.
                MySQLAdapter.SelectCommand.CommandTimeout = 900
                ' Fill appends to the table, so the table is cleared first to keep rows from an
                ' earlier use of DsDM out of the comparison.
                DsDM.Clients.Clear()
                Dim CountRow As Integer
                Dim CountRow2 As Integer = 0
                ' Page size for the keyset paging below.
                Dim CountRecord As Integer = 2000
                Dim ID As Integer = 0
                Do
                    ' Keyset paging: each query asks for the next 2000 IDs above the highest ID
                    ' seen so far. For example, with 4500 remote rows the queries start after ID
                    ' 0, then after the 2000th ID, then after the 4000th ID, and they return 2000,
                    ' 2000 and 500 rows.
                    MySQLAdapter.SelectCommand.CommandText = "SELECT ID, ModifDate, IsVisible FROM Clients WHERE ID > " & ID & " ORDER BY ID LIMIT " & CountRecord
                    ' Fill returns the number of rows added by this page, which decides whether
                    ' another page is needed.
                    CountRow = MySQLAdapter.Fill(DsDM.Clients)
                    CountRow2 += CountRow
                    If CountRow = CountRecord Then
                        ' Max(ID) is taken over all rows loaded so far. Because every page is
                        ' sorted by ID and starts above the previous maximum, this equals the last
                        ' ID of the page just read.
                        ID = CInt(DsDM.Clients.Compute("Max(ID)", ""))
                    End If
                Loop While CountRow = CountRecord
                PCH("Web Clients: " & CountRow2)
            Catch MySQLexc As MySqlException
                ' _Error is set only for failures in the remote read. Later failures only add to
                ' _ErrorText.
                _Error = True
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= ("Error!" & vbCrLf & vbCrLf & MySQLexc.Message & vbCrLf & MySQLexc.StackTrace & vbCrLf & MySQLexc.Source)
                PCH(_ErrorText, True)
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= ("Error!" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source)
                PCH(_ErrorText, True)
                Exit Sub
            Finally
                ' Finally also runs on the Exit Sub paths above, so the adapter is disposed
                ' whichever way the block ends.
                If MySQLAdapter IsNot Nothing Then MySQLAdapter.Dispose()
                MySQLAdapter = Nothing
            End Try
#End Region


            ' добавляем и удаляем визуальность у клиентов
            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                ' _Error is reset so that the test below reflects only the outcome of this
                ' connection attempt.
                _Error = False
                ConnectMSSQL()
                If _Error = True Then conMySQLWeb.Close() : Exit Sub
            End If
            ' The merge from the CopyMasterBaseName database runs only on a center that imports
            ' clients from it. Its errors are logged without stopping the method.
            If IsCenter = True And IsImportClientsFromCM = True Then
                Try
                    MSSQLCommand1.Connection = conCopyM_Exec
                    MSSQLCommand1.CommandType = CommandType.Text
                    MSSQLCommand1.CommandTimeout = 900
                    ' IsUpdateTrigger is not local to this method. Once it is set here, later
                    ' calls skip the trigger and column setup until something clears the flag.
                    If IsUpdateTrigger = False Then
                        ' objectproperty returns 0 while the trigger is enabled, so the trigger is
                        ' disabled only when it is currently active.
                        MSSQLCommand1.CommandText = "IF (select objectproperty(object_id('UpdateClients'), 'ExecIsTriggerDisabled')) = 0 DISABLE TRIGGER [dbo].[UpdateClients] ON [dbo].[Clients] "
                        k = MSSQLCommand1.ExecuteNonQuery
                        ' The UpdateDate column is added only when it is missing. NOT NULL with a
                        ' getdate() default gives existing rows a value, which the statements
                        ' below rely on when they set UpdateDate.
                        MSSQLCommand1.CommandText = "IF NOT EXISTS (SELECT ORDINAL_POSITION FROM INFORMATION_SCHEMA.Columns WHERE TABLE_NAME LIKE 'Clients' AND COLUMN_NAME LIKE 'UpdateDate') " & vbCrLf & _
                                                    "ALTER TABLE Clients ADD UpdateDate datetime NOT NULL DEFAULT (getdate()) "
                        k = MSSQLCommand1.ExecuteNonQuery
                        IsUpdateTrigger = True
                    End If

                    ' Обновляем клиентов, которые изменились в ЦМ
                    MSSQLCommand1.CommandText = "UPDATE Clients SET ClientName = CM.ClientName, " & _
                                                        "ClientTypeID = CASE WHEN CM.ClientType = 0 THEN 1 ELSE CM.ClientType END, " & _
                                                        "ContactPerson = CM.Boss, " & _
                                                        "Telephone = CM.Telephone, " & _
                                                        "City = CM.City, " & _
                                                        "Street = CM.Street, " & _
                                                        "IndexCode = CM.IndexCode, " & _
                                                        "Fax = CM.Fax, " & _
                                                        "Email = CM.Email, " & _
                                                        "Locked = CM.Status, " & _
                                                        "Comments = CM.CommentsStatus, " & _
                                                        "ModifDate = CM.ModifDate, " & _
                                                        "IsVisible = 1, " & _
                                                        "NeedSigning = CM.IsConfirmDelivery, " & _
                                                        "UpdateDate = getdate() " & _
                                               "FROM Clients AS DM INNER JOIN " & CopyMasterBaseName & ".dbo.Clients AS CM ON CM.ClientNum = DM.ClientNum " & _
                                               "WHERE DM.ClientNum IN (SELECT CM.ClientNum FROM " & CopyMasterBaseName & ".dbo.Clients AS CM " & _
                                                                      "INNER JOIN Clients AS DM ON CM.ClientNum = DM.ClientNum WHERE CM.ModifDate <> DM.ModifDate)"
                    ' The statement matches local and CM rows on ClientNum and rewrites only pairs
                    ' whose ModifDate differs. A ClientType of 0 is stored as 1, and every row it
                    ' updates becomes visible. k receives the number of affected rows.
                    k = MSSQLCommand1.ExecuteNonQuery
                    PCH("Update Clients from CM: " & k)
                    ' Добавляем новых клиентов (которых ещё нет у нас)
                    MSSQLCommand1.CommandText = "INSERT INTO Clients (ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, Locked, Comments, ClientNum, ModifDate, IsVisible, NeedSigning) " & _
                                                "SELECT ClientName, CASE WHEN ClientType = 0 THEN 1 ELSE ClientType END, Boss, '' as Mobile, Telephone, City, Street, IndexCode, Fax, Email, Status, CommentsStatus, ClientNum, ModifDate, 1, IsConfirmDelivery FROM " & CopyMasterBaseName & ".dbo.Clients AS CM " & _
                                                "WHERE ClientNum NOT IN (SELECT ClientNum FROM Clients) "
                    ' Adds only CM clients whose ClientNum is not yet local. ID is not in the
                    ' column list, so the local database assigns it, and Mobile is stored as an
                    ' empty string.
                    k = MSSQLCommand1.ExecuteNonQuery
                    PCH("Insert Clients from CM: " & k)

                    ' чтобы не путать, обновляем визуальность клиентов, которые есть в ЦМ, но невидимы у нас
                    MSSQLCommand1.CommandText = "UPDATE Clients SET IsVisible = 1, " & _
                                                "ModifDate =  getdate(), " & _
                                                "UpdateDate = getdate() " & _
                                                "WHERE IsVisible = 0 " & _
                                                "AND ClientNum IN (SELECT ClientNum FROM " & CopyMasterBaseName & ".dbo.Clients)"
                    ' Setting ModifDate to the current time makes these rows differ from their web
                    ' copies, so the push loop below sends them again.
                    k = MSSQLCommand1.ExecuteNonQuery
                    PCH("IsVisible Clients from CM: " & k)

                    ' чтобы не путать, обновляем визуальность клиентов, которых нет в ЦМ, но видимы у нас
                    MSSQLCommand1.CommandText = "UPDATE Clients SET IsVisible = 0, " & _
                                                "UpdateDate = getdate() " & _
                                                "WHERE IsVisible = 1 " & _
                                                "AND ClientNum NOT IN (SELECT ClientNum FROM " & CopyMasterBaseName & ".dbo.Clients)"
                    ' ModifDate is left alone here. The push loop still sends these rows when the
                    ' web copy shows IsVisible = 1, because of the visibility check in that loop.
                    k = MSSQLCommand1.ExecuteNonQuery
                    PCH("Not IsVisible Clients from CM: " & k)

                Catch mssqlexc As System.Data.SqlClient.SqlException
                    ' Unlike the remote read, a failure in the CM merge is only appended to
                    ' _ErrorText, and the local load below still runs.
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & mssqlexc.Number & vbCrLf & mssqlexc.Message & vbCrLf & mssqlexc.Procedure
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                End Try
            End If

            ' Заполняем временную таблицу всеми локальными клиентами
            Try
                MSSQLAdapter = New System.Data.SqlClient.SqlDataAdapter
                MSSQLAdapter.SelectCommand = New System.Data.SqlClient.SqlCommand
                MSSQLAdapter.SelectCommand.Connection = conCopyM_Exec
                MSSQLAdapter.SelectCommand.CommandTimeout = 900

                ' Loads only the three columns used for the comparison. Full rows are fetched
                ' later, one ID at a time, and only when a row needs sending.
                MSSQLAdapter.SelectCommand.CommandText = "SELECT ID, ModifDate, IsVisible FROM Clients ORDER BY ID"

                DsDM.ClientsLoc.Clear()
                ' Whatever the CM merge did above is already in this snapshot, because it is taken
                ' afterwards.
                k = MSSQLAdapter.Fill(DsDM.ClientsLoc)
                PCH("Local Clients: " & k)
            Catch mssqlexc As System.Data.SqlClient.SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Error N " & mssqlexc.Number & vbCrLf & mssqlexc.Message & vbCrLf & mssqlexc.Procedure
                ' A failed local load ends the method: without ClientsLoc neither branch below can
                ' compare anything.
                PCH(_ErrorText, True)
                conMySQLWeb.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                PCH(_ErrorText, True)
                conMySQLWeb.Close()
                Exit Sub
            Finally
                ' This runs on the Exit Sub paths as well.
                MSSQLAdapter.Dispose()
                MSSQLAdapter = Nothing
            End Try

            ' добавляем и обновляем клиентов
            If IsCenter = True Then
                Try
                    k = 0
                    ' Holds the last index of the local table, which the loop runs up to. With 0
                    ' local rows it is -1 and the loop body never runs.
                    CountRowWeb = DsDM.ClientsLoc.Rows.Count - 1
                    MySQLCmd.CommandTimeout = 900
                    MySQLCmd.Connection = conMySQLWeb
                    MSSQLCommand1.Connection = conCopyM_Exec
                    MSSQLCommand1.CommandType = CommandType.Text
                    ' Counts every local row examined, whether or not it is sent.
                    Dim CountRowCheck As Integer = 0
                    For j As Integer = 0 To CountRowWeb
                        Dim IsInsertRow As Boolean = False
                        Dim ID As Integer = DsDM.ClientsLoc.Rows(j)(0)
                        Dim ModifDateLoc = DsDM.ClientsLoc.Rows(j)(1)
                        ' FindByID looks the ID up in the remote snapshot loaded at the start of
                        ' the method. Nothing in the remote table is reloaded during this loop.
                        Dim row As DataRow = DsDM.Clients.FindByID(ID)
                        If row Is Nothing Then
                            IsInsertRow = True
                        Else
                            Dim ModifDateWeb = row(1)
                            If IsDBNull(ModifDateWeb) OrElse IsDBNull(ModifDateLoc) Then
                                ' A missing date differs from any date, but not from another missing one.
                                IsInsertRow = Not (IsDBNull(ModifDateWeb) AndAlso IsDBNull(ModifDateLoc))
                            Else
                                ' Dates count as different only when they are more than one second
                                ' apart. For example, 10:00:00 against 10:00:02 gives 2 and the
                                ' row is sent, while 10:00:00 against 10:00:01 gives 1 and the row
                                ' is skipped.
                                IsInsertRow = IIf((Math.Abs(DateDiff(DateInterval.Second, ModifDateWeb, ModifDateLoc))) > 1, True, False)
                            End If
                            ' Whatever the dates say, a row hidden locally (0) but visible on the
                            ' web (1) is always sent. IIf evaluates both arguments, so the
                            ' comparison runs in every case.
                            IsInsertRow = IIf(DsDM.ClientsLoc.Rows(j)(2) = 0 And row(2) = 1, True, IsInsertRow)
                        End If
                        CountRowCheck += 1
                        If IsInsertRow = True Then
                            ' только если вставляем клиента
                            sql = ""
                            ' SQL Server builds the entire MySQL VALUES list as a single string.
                            ' Text columns are wrapped in single quotes with embedded quotes
                            ' doubled, for example O'Neil becomes 'O''Neil'. Comments and
                            ' ModifDate become the bare word NULL when they are missing. ModifDate
                            ' uses style 120, which is yyyy-mm-dd hh:mi:ss.
                            sql = "SELECT CAST(Clients.ID AS nvarchar(50)) + ',' + " & _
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
                                                "CASE WHEN Clients.ModifDate IS NULL THEN 'NULL' ELSE '''' + CONVERT(nvarchar(50), Clients.ModifDate, 120) + '''' END + ',' + " & _
                                                "CAST(IsVisible AS NVARCHAR(1)) + ',' + " & _
                                                "CAST(NeedSigning AS NVARCHAR(1))" & _
                                                  " FROM Clients " & _
                                                "WHERE ID = " & ID
                            ' Any line breaks in the query text are replaced with spaces, so the
                            ' statement is sent as a single line.
                            sql = Replace(sql, vbCrLf, " ")
                            sql = Replace(sql, vbCr, " ")
                            sql = Replace(sql, vbLf, " ")
                            MSSQLCommand1.CommandText = sql
                            ' ExecuteScalar returns the first column of the first row, which is
                            ' the whole comma-joined literal list for this ID.
                            obj = MSSQLCommand1.ExecuteScalar
                            If IsDBNull(obj) = False AndAlso Len(obj) > 0 Then
                                ' MySQL REPLACE INTO deletes any existing row with the same key
                                ' and then inserts the new one, so a single statement covers both
                                ' new and changed clients and keeps the local ID.
                                sql = "REPLACE INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, Locked, Comments, ClientNum, ModifDate, IsVisible, NeedSigning) " & _
                                        vbCrLf & "VALUES (" & obj & ") "
                                ' MySQL treats a backslash inside a string literal as an escape
                                ' character, so every backslash in the statement is doubled to
                                ' keep it in the stored text.
                                sql = Replace(sql, "\", "\\")
                            End If
                            ' Errors are caught per row: a failed client is logged with its ID and
                            ' SQL, and the loop moves on. k counts only the rows that succeeded.
                            Try
                                MySQLCmd.CommandText = sql
                                MySQLCmd.ExecuteNonQuery()
                                k += 1
                            Catch MySQLexc As MySqlException
                                PCH("Error update Client. ID: " & ID & vbCrLf & MySQLexc.Message)
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText &= "MySQL Error!" & vbCrLf & MySQLexc.Message & vbCrLf & MySQLexc.StackTrace & vbCrLf & MySQLexc.Source & vbCrLf & sql
                            Catch mssqlexc As System.Data.SqlClient.SqlException
                                PCH("Error update Client. ID: " & ID & vbCrLf & mssqlexc.Message)
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText &= "Error! Error N " & mssqlexc.Number & vbCrLf & mssqlexc.Message & vbCrLf & mssqlexc.Procedure & vbCrLf & sql
                            Catch ex As Exception
                                PCH("Error update Client. ID: " & ID & vbCrLf & ex.Message)
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText &= "MySQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf & sql
                            End Try
                        End If
                    Next
                    PCH("Check records:" & CountRowCheck)

                    PCH("Send Clients:" & k)
                    ' The start time is stored as soon as the push loop ends. The visibility pass
                    ' below does not affect it, although a successful pass stores the same value
                    ' again.
                    SetParamSQL("LastCheckClients_FULL", Format(LastCheckClients_FULL, "yyyyMMdd HH:mm:ss"), "   ")

                    ' меняем Visible
                    k = 0
                    CountRowWeb = DsDM.ClientsLoc.Rows.Count - 1
                    MySQLCmd.CommandTimeout = 900
                    MySQLCmd.Connection = conMySQLWeb
                    ' Second pass over the same local rows. It compares visibility against the
                    ' remote snapshot taken before the push, so a row that was just replaced may
                    ' have the same IsVisible value written once more.
                    For j As Integer = 0 To CountRowWeb
                        Dim ID As Integer = DsDM.ClientsLoc.Rows(j)(0)
                        Dim IsInsertRow As Boolean = False
                        Dim row As DataRow = DsDM.Clients.FindByID(ID)
                        Dim ivisible As Integer
                        ' Local rows with no remote copy are skipped here. The push loop above is
                        ' what sends them.
                        If row IsNot Nothing Then
                            ' The local flag is converted to 1 or 0 so that it compares directly
                            ' with the remote value.
                            ivisible = IIf(DsDM.ClientsLoc.Rows(j)(2), 1, 0)
                            IsInsertRow = IIf(ivisible = row(2), False, True)
                        End If
                        If IsInsertRow = True Then
                            IsInsertRow = False
                            ' Only the remote IsVisible column is changed. ModifDate stays as it
                            ' was on the web side.
                            sql = "UPDATE Clients SET IsVisible = " & ivisible & " WHERE ID = " & ID
                            MySQLCmd.CommandText = sql
                            MySQLCmd.ExecuteNonQuery()
                            k += 1
                        End If
                    Next
                    PCH("Change IsVisible Clients:" & k)
                Catch MySQLexc As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL Error!" & vbCrLf & MySQLexc.Message & vbCrLf & MySQLexc.StackTrace & vbCrLf & MySQLexc.Source & vbCrLf & sql
                    conMySQLWeb.Close()
                    Exit Sub
                Catch mssqlexc As System.Data.SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & mssqlexc.Number & vbCrLf & mssqlexc.Message & vbCrLf & mssqlexc.Procedure & vbCrLf & sql
                    conMySQLWeb.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf & sql
                    conMySQLWeb.Close()
                    Exit Sub
                End Try

                ' Stores the same start time again once both passes have finished without an error
                ' escaping.
                SetParamSQL("LastCheckClients_FULL", Format(LastCheckClients_FULL, "yyyyMMdd HH:mm:ss"), "   ")
            Else
                '"""    RECEIPT     """
                Try
                    k = 0
                    ' In this branch the loop walks the remote rows, so the index bound comes from
                    ' DsDM.Clients.
                    CountRowWeb = DsDM.Clients.Rows.Count - 1
                    MSSQLCommand1.Connection = conCopyM_Exec
                    MSSQLCommand1.CommandType = CommandType.Text
                    ' Same trigger check as in the CM merge and guarded by the same flag, but this
                    ' path does not add the UpdateDate column.
                    If IsUpdateTrigger = False Then
                        MSSQLCommand1.CommandText = "IF (select objectproperty(object_id('UpdateClients'), 'ExecIsTriggerDisabled')) = 0 DISABLE TRIGGER [dbo].[UpdateClients] ON [dbo].[Clients] "
                        k = MSSQLCommand1.ExecuteNonQuery
                        IsUpdateTrigger = True
                    End If
                    MySQLCmd.CommandTimeout = 900
                    MySQLCmd.Connection = conMySQLWeb
                    Dim CountRowCheck As Integer = 0
                    For j As Integer = 0 To CountRowWeb
                        sql = ""
                        Dim IsInsertRow As Boolean = False
                        Dim ID As Integer = DsDM.Clients.Rows(j)(0)
                        Dim ModifDateWeb = DsDM.Clients.Rows(j)(1)
                        ' Each remote ID is looked up in the local snapshot loaded before this
                        ' branch.
                        Dim row As DataRow = DsDM.ClientsLoc.FindByID(ID)
                        If row Is Nothing Then
                            IsInsertRow = True
                        Else
                            Dim ModifDateLoc = row(1)
                            If IsDBNull(ModifDateWeb) OrElse IsDBNull(ModifDateLoc) Then
                                IsInsertRow = Not (IsDBNull(ModifDateWeb) AndAlso IsDBNull(ModifDateLoc))
                            Else
                                ' The same rule as in the push loop: dates more than one second
                                ' apart count as a change.
                                IsInsertRow = IIf((Math.Abs(DateDiff(DateInterval.Second, ModifDateWeb, ModifDateLoc))) > 1, True, False)
                            End If
                        End If
                        CountRowCheck += 1
                        ' Visibility is not part of the test in this branch. The pass at the end
                        ' of the branch handles it for every local row.
                        If IsInsertRow = True Then
                            ' IFNULL turns a missing comment into the text NULL, which is mapped
                            ' back to DBNull when the parameters are built. In this column list
                            ' ModifDate comes before ClientNum.
                            MySQLCommand1.CommandText = "SELECT ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode, Fax, Email, Locked, IFNULL(Comments, 'NULL') , ModifDate, ClientNum, IsVisible, NeedSigning" & _
                                      " FROM Clients WHERE ID = " & ID
                            Dim MySQLreader = MySQLCommand1.ExecuteReader

                            If MySQLreader.Read Then
                                fc = MySQLreader.FieldCount
                                ' A VB array declared with bound fc has fc + 1 slots. The loop
                                ' fills indexes 0 to fc - 1.
                                Dim line(fc) As Object
                                For i As Integer = 0 To fc - 1
                                    line(i) = MySQLreader.GetValue(i)
                                Next
                                ' An update or insert keyed on ID. IDENTITY_INSERT lets the insert
                                ' write the remote ID into the identity column, so both databases
                                ' keep the same ID for the client.
                                sql = "IF EXISTS(SELECT [ID] FROM Clients WHERE [ID] = @ID) " & vbCrLf & _
                                        "BEGIN " & vbCrLf & _
                                            "SET IDENTITY_INSERT Clients ON " & vbCrLf & _
                                            "UPDATE Clients SET ClientName = @ClientName, ClientTypeID = @ClientTypeID, ContactPerson = @ContactPerson, Mobile = @Mobile, Telephone = @Telephone, City = @City, Street = @Street, " & _
                                            "IndexCode = @IndexCode, Fax = @Fax, Email = @Email, Locked = @Locked, " & _
                                            "Comments = @Comments " & _
                                            ", ClientNum = @ClientNum, ModifDate = @ModifDate " & _
                                            ", IsVisible = @IsVisible, NeedSigning = @NeedSigning " & _
                                            "WHERE [ID] = @ID " & vbCrLf & _
                                            "SET IDENTITY_INSERT Clients OFF " & _
                                        "END " & vbCrLf & _
                                        "ELSE " & vbCrLf & _
                                        "BEGIN " & vbCrLf & _
                                            "SET IDENTITY_INSERT Clients ON " & vbCrLf & _
                                            "INSERT INTO Clients([ID], ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, " & _
                                                    "City, Street, IndexCode, Fax, Email, Locked, Comments, ClientNum, ModifDate, IsVisible, NeedSigning) " & vbCrLf & _
                                            "VALUES(@ID, @ClientName, @ClientTypeID, @ContactPerson, @Mobile, @Telephone, @City, " & _
                                            "@Street, @IndexCode, @Fax, @Email, @Locked, " & _
                                            "@Comments, @ClientNum, @ModifDate," & _
                                            "@IsVisible,@NeedSigning) " & vbCrLf & _
                                            "SET IDENTITY_INSERT Clients OFF " & _
                                        "END "
                                ' The reader is closed before the SQL Server command runs. The
                                ' Close call after the If also covers the case where Read finds no
                                ' row.
                                MySQLreader.Close()

                                MSSQLCommand1.CommandText = sql
                                ' The command object is reused for every row, so the parameters
                                ' from the previous client must be removed first.
                                MSSQLCommand1.Parameters.Clear()
                                MSSQLCommand1.Parameters.AddWithValue("@ID", line(0))
                                MSSQLCommand1.Parameters.AddWithValue("@ClientName", line(1))
                                MSSQLCommand1.Parameters.AddWithValue("@ClientTypeID", line(2))
                                MSSQLCommand1.Parameters.AddWithValue("@ContactPerson", line(3))
                                MSSQLCommand1.Parameters.AddWithValue("@Mobile", line(4))
                                MSSQLCommand1.Parameters.AddWithValue("@Telephone", line(5))
                                MSSQLCommand1.Parameters.AddWithValue("@City", line(6))
                                MSSQLCommand1.Parameters.AddWithValue("@Street", line(7))
                                MSSQLCommand1.Parameters.AddWithValue("@IndexCode", line(8))
                                MSSQLCommand1.Parameters.AddWithValue("@Fax", line(9))
                                MSSQLCommand1.Parameters.AddWithValue("@Email", line(10))
                                MSSQLCommand1.Parameters.AddWithValue("@Locked", line(11))
                                ' Converts the IFNULL marker back to DBNull. A comment whose
                                ' actual text is NULL is stored as DBNull as well.
                                MSSQLCommand1.Parameters.AddWithValue("@Comments", IIf(line(12) = "NULL", DBNull.Value, line(12)))
                                ' The indexes follow the SELECT order above: 13 is ModifDate and
                                ' 14 is ClientNum.
                                MSSQLCommand1.Parameters.AddWithValue("@ModifDate", line(13))
                                MSSQLCommand1.Parameters.AddWithValue("@ClientNum", line(14))
                                MSSQLCommand1.Parameters.AddWithValue("@IsVisible", line(15))
                                MSSQLCommand1.Parameters.AddWithValue("@NeedSigning", line(16))
                                ' Per-row errors are logged with the client ID, and the loop
                                ' continues. k counts the rows written successfully.
                                Try
                                    MSSQLCommand1.ExecuteNonQuery()
                                    k += 1
                                Catch MySQLexc As MySqlException
                                    PCH("Error update Client. ID: " & ID & vbCrLf & MySQLexc.Message)
                                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                    _ErrorText &= "Error!" & vbCrLf & "conMySQL ExecuteReader" & vbCrLf & MySQLexc.Message & vbCrLf & MySQLexc.StackTrace & vbCrLf & MySQLexc.Source
                                Catch mssqlexc As System.Data.SqlClient.SqlException
                                    PCH("Error update Client. ID: " & ID & vbCrLf & mssqlexc.Message)
                                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                    _ErrorText &= "MS SQL Error! Error N " & mssqlexc.Number & vbCrLf & mssqlexc.Message & vbCrLf & mssqlexc.Procedure & vbCrLf & MSSQLCommand1.CommandText
                                Catch ex As Exception
                                    PCH("Error update Client. ID: " & ID & vbCrLf & ex.Message)
                                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                    _ErrorText &= "MS SQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                                End Try
                            End If
                            MySQLreader.Close()
                        End If
                    Next
                    PCH("Check records:" & CountRowCheck)

                    PCH("Receipt Clients:" & k)
                    ' In this branch the start time is stored once, right after the receipt loop,
                    ' and is not stored again after the visibility pass.
                    SetParamSQL("LastCheckClients_FULL", Format(LastCheckClients_FULL, "yyyyMMdd HH:mm:ss"), "   ")

                    ' меняем Visible у клиентов
                    k = 0
                    CountRowWeb = DsDM.ClientsLoc.Rows.Count - 1
                    MSSQLCommand1.Connection = conCopyM_Exec
                    MSSQLCommand1.CommandType = CommandType.Text
                    ' The visibility updates below build their values into the SQL text, so the
                    ' parameters left from the last upsert are removed.
                    MSSQLCommand1.Parameters.Clear()
                    For j As Integer = 0 To CountRowWeb
                        Dim IsInsertRow As Boolean = False
                        Dim ID As Integer = DsDM.ClientsLoc.Rows(j)(0)
                        ' The local flag is converted to 1 or 0 so that it compares with the
                        ' remote value.
                        Dim ivisible As Integer = IIf(DsDM.ClientsLoc.Rows(j)(2), 1, 0)
                        Dim row As DataRow = DsDM.Clients.FindByID(ID)
                        If row Is Nothing Then
                            IsInsertRow = True
                            ' A local client with no remote ID is always hidden, and it is counted
                            ' on every run, even when it is already 0. For example, local ID 7
                            ' with no remote row gets UPDATE ... SET IsVisible = 0 WHERE ID = 7.
                            ivisible = 0
                        Else
                            ' When both sides have the row, an update is issued only if the flags
                            ' differ, and the remote value is the one written locally.
                            IsInsertRow = IIf(ivisible <> row(2), True, IsInsertRow)
                            ivisible = row(2)
                        End If
                        If IsInsertRow = True Then
                            MSSQLCommand1.CommandText = "UPDATE Clients SET IsVisible = " & ivisible & " WHERE ID = " & ID
                            MSSQLCommand1.ExecuteNonQuery()
                            k += 1
                        End If
                    Next
                    PCH("Not IsVisible Clients:" & k)
                Catch MySQLexc As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & "conMySQL ExecuteReader" & vbCrLf & MySQLexc.Message & vbCrLf & MySQLexc.StackTrace & vbCrLf & MySQLexc.Source
                    conMySQLWeb.Close()
                    Exit Sub
                Catch mssqlexc As System.Data.SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error! Error N " & mssqlexc.Number & vbCrLf & mssqlexc.Message & vbCrLf & mssqlexc.Procedure & vbCrLf & MSSQLCommand1.CommandText
                    ' Closing the shared conCopyM_Exec here means the next call reopens it through
                    ' the state check before ConnectMSSQL.
                    conCopyM_Exec.Close()
                    conMySQLWeb.Close()
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    conCopyM_Exec.Close()
                    conMySQLWeb.Close()
                    Exit Sub
                End Try

                ' Only the receipt branch shows the log window. The DoEvents calls let the UI
                ' process pending messages around it.
                Application.DoEvents()
                ShowLog()
                Application.DoEvents()
            End If
            ' Reached only when no branch exited early, and it reverses the amount added at the
            ' start.
            ReturnCode -= 100000
            DsDM.Clients.Clear()
            DsDM.ClientsLoc.Clear()
            ' The typed tables are cleared and the DataSet is disposed, so the snapshots last only
            ' for this call.
            DsDM.Dispose()
            conMySQLWeb.Close()
            ' Only the remote connection is closed. conCopyM_Exec is shared and stays open for
            ' later work.
            conMySQLWeb.Dispose()
            PCH("Check Clients FULL finish!", True)
            Application.DoEvents()
        End Sub

    End Class

End Namespace
