Imports MySql.Data.MySqlClient
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports CM.FtpWebProxy
Imports System.IO.Compression

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Exchanges clients between the local SQL Server database and the web MySQL database, using
    ''' LastCheckClients as the lower bound on UpdateDate. At the center, it can first import from
    ''' the CM database and then push changed local clients to the web. Elsewhere, it pulls changed
    ''' web clients into the local table. The center's successful path jumps straight to Finish, so
    ''' only non-center runs reach the download section.
    ''' </summary>
    Sub CheckClients()
        Dim cmdMySQL As New MySqlCommand
        Dim conMySQLMain As New MySqlConnection
        Dim drMySQL As MySqlDataReader
        Dim cmdCopyM As New SqlCommand ' MSSQL command
        Dim rowN As Integer
        Dim SQLText As String
        Dim dsDM As New DataSetDM
        Dim LastCheckClients As String
        Dim cmdMsSQLUpd As New SqlCommand
        Dim drMsSQL As SqlDataReader
        Dim updDate As DateTime
        Dim newValue As Object
        Dim newValues() As Object
        Dim vCount As Integer
        Dim i As Integer
        Dim sysDate As DateTime
        Dim sdate As String

        ' Raised for the whole run and lowered only at Finish. Every GoTo EndSub and the terminate
        ' Exit Sub leave it raised.
        ModuleMain.ReturnCode += 100000

        Try
            ModuleMain.PCH("Check Clients", True, False)

            ' The default picks up every client changed since the start of 2000, so a first run
            ' behaves as a full send or receive.
            LastCheckClients = _
                GetParamSQL("LastCheckClients", "20000101 00:00:00", False, "")
            updDate = GetSQLServerTime(Now)
        Catch exp As Exception
            ' A failure while reading the parameter or the server time is only logged, and the run
            ' goes on.
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! LastCheckClients" & vbCrLf & vbCrLf _
                                    & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                    & exp.Source
        End Try

        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            ' Reset so that the test below reflects only the outcome of ConnectMSSQL.
            _Error = False
            ConnectMSSQL()
            If _Error Then
                GoTo EndSub
            End If
        End If

        ' CopyMasterBaseName is used in three-part names, so that database must be reachable from
        ' the conCopyM_Exec connection. Errors in this block are logged but do not stop the send
        ' or receive that follows.
        If (ModuleMain.IsCenter And ModuleMain.IsImportClientsFromCM) Then
            Try
                cmdCopyM.Connection = conCopyM_Exec
                cmdCopyM.CommandType = CommandType.Text
                cmdCopyM.CommandTimeout = 900

                ' Once IsUpdateTrigger is set, later calls skip the trigger check.
                If IsUpdateTrigger = False Then
                    cmdCopyM.CommandText = _
                            "IF (select objectproperty(object_id('UpdateClients'), 'ExecIsTriggerDisabled')) = 0 " & _
                            " DISABLE TRIGGER [dbo].[UpdateClients] ON [dbo].[Clients] "
                    rowN = cmdCopyM.ExecuteNonQuery()
                    IsUpdateTrigger = True
                End If

                ' Copies every CM field onto local clients matched by ClientNum whose ModifDate
                ' differs from CM. A CM ClientType of 0 is stored as type 1. UpdateDate is stamped
                ' so that the send pass below picks these rows up.
                cmdCopyM.CommandText = _
                    "UPDATE Clients " & _
                    "SET ClientName = CM.ClientName, " & _
                    "ClientTypeID = CASE WHEN CM.ClientType = 0 THEN 1 ELSE CM.ClientType END, " & _
                    "ContactPerson = CM.Boss, " & _
                    "Telephone = CM.Telephone, City = CM.City, " & _
                    "Street = CM.Street, IndexCode = CM.IndexCode, " & _
                    "Fax = CM.Fax, " & _
                    "Email = CM.Email, Locked = CM.Status, " & _
                    "Comments = CM.CommentsStatus, ModifDate = CM.ModifDate, " & _
                    "IsVisible = 1, NeedSigning = CM.IsConfirmDelivery, " & _
                    "UpdateDate = getdate() " & _
                    "FROM Clients AS DM " & _
                    "INNER JOIN " & CopyMasterBaseName & ".dbo.Clients AS CM " & _
                    "ON CM.ClientNum = DM.ClientNum " & _
                    "WHERE DM.ClientNum IN (SELECT CM.ClientNum " & _
                    "FROM " & CopyMasterBaseName & ".dbo.Clients AS CM " & _
                    "INNER JOIN Clients AS DM " & _
                    "ON CM.ClientNum = DM.ClientNum " & _
                    "WHERE CM.ModifDate <> DM.ModifDate)"

                rowN = cmdCopyM.ExecuteNonQuery()
                ModuleMain.PCH("Update Clients from CM: " & rowN, True, False)

                ' Adds CM clients whose ClientNum is not yet local. Mobile is set to an empty
                ' string because CM supplies no such field.
                cmdCopyM.CommandText = _
                    "INSERT INTO Clients (ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street, IndexCode," & _
                    " Fax, Email, Locked, Comments, ClientNum, ModifDate, IsVisible, NeedSigning) " & _
                    "SELECT ClientName, CASE WHEN ClientType = 0 THEN 1 ELSE ClientType END, Boss, '' as Mobile, Telephone, City, Street, IndexCode, Fax, Email, Status," & _
                    " CommentsStatus, ClientNum, ModifDate, 1, IsConfirmDelivery " & _
                    "FROM " & CopyMasterBaseName & ".dbo.Clients AS CM " & _
                    "WHERE ClientNum NOT IN (SELECT ClientNum FROM Clients) "
                rowN = cmdCopyM.ExecuteNonQuery()
                ModuleMain.PCH("Insert Clients from CM: " & rowN, True, False)

                ' Shows local clients that exist in CM but are hidden. Stamping ModifDate and
                ' UpdateDate marks them as changed for the send pass.
                cmdCopyM.CommandText = "UPDATE Clients SET IsVisible = 1, ModifDate =  getdate(), UpdateDate = getdate() " & _
                    "WHERE IsVisible = 0 AND ClientNum IN (SELECT ClientNum FROM " & _
                    CopyMasterBaseName & ".dbo.Clients)"
                rowN = cmdCopyM.ExecuteNonQuery()
                ModuleMain.PCH("IsVisible Clients from CM: " & rowN, True, False)

                ' Hides local clients whose ClientNum is no longer in CM, again stamping both
                ' dates.
                cmdCopyM.CommandText = "UPDATE Clients SET IsVisible = 0, ModifDate =  getdate(), UpdateDate = getdate()" & _
                    " WHERE IsVisible = 1 AND ClientNum NOT IN (SELECT ClientNum FROM " & _
                    CopyMasterBaseName & ".dbo.Clients)"
                rowN = cmdCopyM.ExecuteNonQuery()
                ModuleMain.PCH("Not IsVisible Clients from CM: " & rowN, True, False)

            Catch exp As SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Error N " & exp.Number & vbCrLf _
                             & exp.Message & vbCrLf & exp.Procedure
            Catch exp As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf _
                                        & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                        & exp.Source
            End Try
        End If

        If ModuleMain.IsCenter Then
            ' A second connection carries the reader over changed IDs. Without MARS, SqlClient
            ' allows only one open reader per connection, and the per-row SELECT runs on
            ' conCopyM_Exec while this reader is still open.
            Dim conCopyM1 As New SqlConnection
            Dim cmdCopyM1 As New SqlCommand
            Try
                rowN = 0
                conMySQLMain.ConnectionString = _remoteConnectionString
                conMySQLMain.Open()
                cmdMySQL.CommandTimeout = 900
                cmdMySQL.Connection = conMySQLMain

                cmdCopyM.Connection = conCopyM_Exec
                cmdCopyM.CommandType = CommandType.Text

                conCopyM1.ConnectionString = conCopyM_Exec.ConnectionString
                _Error = False
                conCopyM1.Open()

                cmdCopyM1.Connection = conCopyM1
                cmdCopyM1.CommandType = CommandType.Text

                ModuleMain.PCH("Start send Up!", True, False)
                Application.DoEvents()
                ShowLog()

                ' Taken before the changed rows are read and saved only after the whole loop. A
                ' row changed during the pass has UpdateDate at or after this time, so the >= test
                ' catches it again next run.
                updDate = GetSQLServerTime(Now)
                ' Local UpdateDate is compared with the stored "yyyyMMdd HH:mm:ss" text, a form
                ' SQL Server reads the same under any language setting.
                cmdCopyM1.CommandText = _
                    "SELECT ID, UpdateDate FROM Clients " & _
                    "WHERE UpdateDate >= '" & LastCheckClients & "' ORDER BY ID "
                drMsSQL = cmdCopyM1.ExecuteReader()
                rowN = 0
                While drMsSQL.Read()
                    ' Stopping here skips saving LastCheckClients, so the next run resends the
                    ' same rows. It also leaves ReturnCode raised. Setting conCopyM1 and drMsSQL
                    ' to Nothing keeps the Finally block from closing them again.
                    If _terminate Then
                        _terminate = False
                        drMsSQL.Close()
                        drMsSQL = Nothing
                        conCopyM1.Close()
                        conCopyM1 = Nothing
                        cmdCopyM1.Cancel()
                        _ErrorText &= "Terminate!"
                        conMySQLMain.Close()
                        Exit Sub
                    End If

                    i = drMsSQL.GetValue(0)

                    SQLText = ""

                    ' Builds the whole VALUES list for the MySQL REPLACE as one string on SQL
                    ' Server, doubling single quotes inside text fields. The field order must
                    ' match the column list at the REPLACE. Only Comments and ModifDate map NULL
                    ' to the NULL keyword. A NULL in any other concatenated column makes the whole
                    ' result NULL.
                    SQLText = "SELECT CAST(Clients.ID AS nvarchar(50)) + ',' + " & _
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
                        "CASE WHEN Clients.Comments IS NULL THEN 'NULL' ELSE " & _
                        " '''' + REPLACE(Clients.Comments, '''', '''''') + '''' END + ',' + " & _
                        "CAST(Clients.ClientNum AS nvarchar(50)) + ',' + " & _
                        "CASE WHEN Clients.ModifDate IS NULL THEN 'NULL' ELSE " & _
                        "'''' + CONVERT(nvarchar(50), Clients.ModifDate, 120) + '''' END + ',' + " & _
                           "CAST(IsVisible AS NVARCHAR(1)) + ',' + " & _
                        "CAST(NeedSigning AS NVARCHAR(1)) " & _
                        "FROM Clients " & _
                        "WHERE ID = " & i

                    cmdCopyM.CommandText = SQLText
                    newValue = cmdCopyM.ExecuteScalar()

                    ' The REPLACE is built only when a non-empty string came back.
                    If Not IsDBNull(newValue) AndAlso Len(newValue) > 0 Then
                        ' REPLACE INTO deletes any web row with the same key and inserts the new
                        ' one, so new and changed clients take the same path. Resending a row on a
                        ' later run is therefore repeatable.
                        SQLText = "REPLACE INTO Clients (ID, ClientName, ClientTypeID, ContactPerson, Mobile," & _
                                  " Telephone, City, Street, IndexCode," & _
                                  " Fax, Email, Locked, Comments, ClientNum, ModifDate, IsVisible, NeedSigning) " & vbCrLf & _
                                  "VALUES (" & newValue & ") "

                        ' MySQL treats backslash as an escape in string literals by default.
                        ' Doubling it keeps backslashes in the data as literal characters.
                        SQLText = Replace(SQLText, "\", "\\")
                    End If

                    cmdMySQL.CommandText = SQLText
                    ' There is no per-row catch. One MySQL failure ends the whole pass through the
                    ' MySqlException handler, and LastCheckClients is left unchanged.
                    cmdMySQL.ExecuteNonQuery()

                    rowN += 1
                    Application.DoEvents()
                End While

                ModuleMain.PCH("Add/Update Clients:" & rowN, True, False)

                ' Saves SQL Server time as the new bound for the send direction.
                SetParamSQL("LastCheckClients", Format(updDate, "yyyyMMdd HH:mm:ss"), "   ")
                ' Leaving through GoTo still runs the Finally block, which closes the second
                ' connection and its reader.
                GoTo Finish
            Catch exp As SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! Error N " & exp.Number & vbCrLf _
                                        & exp.Message & vbCrLf & exp.Procedure
                ModuleMain.PCH(_ErrorText, True, False)
                GoTo EndSub
            Catch exp As MySqlException
                _Error = True
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & vbCrLf _
                                        & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                        & exp.Source
                ModuleMain.PCH(_ErrorText, True, False)
                GoTo EndSub
            Catch exp As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbCrLf _
                                        & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                        & exp.Source
                ModuleMain.PCH(_ErrorText, True, False)
                GoTo EndSub
            Finally
                If conCopyM1 IsNot Nothing Then
                    conCopyM1.Close()
                End If
                If drMsSQL IsNot Nothing Then
                    drMsSQL.Close()
                End If
            End Try
        End If

        ' Reached only when IsCenter is false, because every center path leaves through Finish,
        ' EndSub or Exit Sub.
        Try
            conMySQLMain.ConnectionString = _remoteConnectionString
            conMySQLMain.Open()
            cmdMySQL.Connection = conMySQLMain
            ' Start lines for checking external server
            cmdMySQL.CommandText = "SELECT now()"
            sysDate = cmdMySQL.ExecuteScalar()
            ' end


        Catch exp As MySqlException
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf _
                                    & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                    & exp.Source
            GoTo EndSub
        Catch exp As Exception
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf _
                                    & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                    & exp.Source
            GoTo EndSub
        End Try

        ' Clients download
        Try
            rowN = 0
            vCount = dsDM.Clients.Rows.Count - 1
            cmdCopyM.Connection = conCopyM_Exec
            cmdCopyM.CommandType = CommandType.Text
            cmdMySQL.CommandTimeout = 900
            cmdMySQL.Connection = conMySQLMain
            ' Converts the stored "yyyyMMdd HH:mm:ss" text to MySQL's dashed form. For example,
            ' the default "20000101 00:00:00" becomes "2000-01-01 00:00:00".
            sdate = Left(LastCheckClients, 4) + "-" + Mid(LastCheckClients, 5, 2) + "-" + Mid(LastCheckClients, 7)
            ' IFNULL turns a NULL comment into the text NULL. ModifDate is field 13 and ClientNum
            ' is field 14, the reverse of the INSERT column order below.
            cmdMySQL.CommandText = _
                 "SELECT ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, City, Street," & _
                 " IndexCode, Fax, Email, " & _
                 "Locked, IFNULL(Comments, 'NULL') , ModifDate, ClientNum, IsVisible, NeedSigning " & _
                 "FROM Clients WHERE UpdateDate >= '" & sdate & "' "
            drMySQL = cmdMySQL.ExecuteReader()
            While drMySQL.Read()
                Dim iCount = drMySQL.FieldCount
                ' ReDim with iCount allocates iCount + 1 slots, so the last slot stays empty.
                ReDim newValues(iCount)
                For i = 0 To iCount - 1
                    newValues(i) = drMySQL.GetValue(i)
                Next

                ' IDENTITY_INSERT lets the web ID be written into the identity column, so local
                ' IDs stay equal to web IDs. SQL Server allows it ON for only one table per
                ' session, so both branches switch it OFF again.
                SQLText = "IF EXISTS(SELECT [ID] FROM Clients WHERE [ID] = @ID) " & vbCrLf _
                            & "BEGIN " & vbCrLf _
                            & "SET IDENTITY_INSERT Clients ON " & vbCrLf _
                            & "UPDATE Clients SET " _
                            & "ClientName = @ClientName, " _
                            & "ClientTypeID = @ClientTypeID, " _
                            & "ContactPerson = @ContactPerson, " _
                            & "Mobile = @Mobile, " _
                            & "Telephone = @Telephone, " _
                            & "City = @City, " _
                            & "Street = @Street, " _
                            & "IndexCode = @IndexCode, " _
                            & "Fax = @Fax, " _
                            & "Email = @Email, " _
                            & "Locked = @Locked, " _
                            & "Comments = @Comments, " _
                            & "ClientNum = @ClientNum, " _
                            & "ModifDate = @ModifDate, " _
                            & "IsVisible = @IsVisible, " _
                            & "NeedSigning = @NeedSigning " _
                            & "WHERE [ID] = @ID " & vbCrLf _
                            & "SET IDENTITY_INSERT Clients OFF " & "END " & vbCrLf _
                            & "ELSE " & vbCrLf _
                            & "BEGIN " & vbCrLf _
                            & "SET IDENTITY_INSERT Clients ON " & vbCrLf _
                            & "INSERT INTO Clients([ID], ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, " _
                            & "City, Street, IndexCode, Fax, Email, Locked, Comments, ClientNum, ModifDate, IsVisible, NeedSigning) " & vbCrLf _
                            & "VALUES(@ID, @ClientName, @ClientTypeID, " _
                            & "@ContactPerson, @Mobile, @Telephone, " _
                            & "@City, @Street, @IndexCode, " _
                            & "@Fax, @Email, @Locked, " _
                            & "@Comments, " _
                            & "@ClientNum, " _
                            & "@ModifDate, @IsVisible, @NeedSigning) " & vbCrLf _
                            & "SET IDENTITY_INSERT Clients OFF " & "END "
                cmdCopyM.CommandText = SQLText
                cmdCopyM.Parameters.Clear()
                cmdCopyM.Parameters.AddWithValue("@ID", newValues(0))
                cmdCopyM.Parameters.AddWithValue("@ClientName", CStr(newValues(1)))
                cmdCopyM.Parameters.AddWithValue("@ClientTypeID", newValues(2))
                cmdCopyM.Parameters.AddWithValue("@ContactPerson", CStr(newValues(3)))
                cmdCopyM.Parameters.AddWithValue("@Mobile", CStr(newValues(4)))
                cmdCopyM.Parameters.AddWithValue("@Telephone", CStr(newValues(5)))
                cmdCopyM.Parameters.AddWithValue("@City", CStr(newValues(6)))
                cmdCopyM.Parameters.AddWithValue("@Street", CStr(newValues(7)))
                cmdCopyM.Parameters.AddWithValue("@IndexCode", CStr(newValues(8)))
                cmdCopyM.Parameters.AddWithValue("@Fax", CStr(newValues(9)))
                cmdCopyM.Parameters.AddWithValue("@Email", CStr(newValues(10)))
                cmdCopyM.Parameters.AddWithValue("@Locked", newValues(11))
                ' Turns the literal NULL text back into DBNull. A comment whose stored text is
                ' exactly NULL also arrives as DBNull.
                cmdCopyM.Parameters.AddWithValue("@Comments", IIf(newValues(12) = "NULL", DBNull.Value, CStr(newValues(12))))
                ' The indexes follow the SELECT order, so ClientNum takes field 14 and ModifDate
                ' takes field 13. Any reordering of the SELECT must move these indexes with it.
                cmdCopyM.Parameters.AddWithValue("@ClientNum", newValues(14))
                ' ModifDate is passed as "yyyyMMdd HH:mm:ss" text, the same unambiguous form used
                ' for LastCheckClients.
                cmdCopyM.Parameters.AddWithValue("@ModifDate", Format(newValues(13), "yyyyMMdd HH:mm:ss"))
                cmdCopyM.Parameters.AddWithValue("@IsVisible", newValues(15))
                cmdCopyM.Parameters.AddWithValue("@NeedSigning", newValues(16))
                ' Unlike the send loop, a failing row here aborts the entire receive. The handlers
                ' below close conCopyM_Exec and skip saving LastCheckClients.
                cmdCopyM.ExecuteNonQuery()
                rowN += 1
            End While
            drMySQL.Close()
            ModuleMain.PCH("Receipt (Add/Update) Clients:" & rowN, True, False)
            ' Advances the receive bound to the MySQL time read before the download started.
            SetParamSQL("LastCheckClients", Format(sysDate, "yyyyMMdd HH:mm:ss"), "   ")
        Catch exp As MySqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & "conMySQL ExecuteReader" & vbCrLf _
                                    & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                    & exp.Source
            GoTo EndSub

        Catch exp As SqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error! Error N " & exp.Number & vbCrLf _
                                    & exp.Message & vbCrLf & exp.Procedure & vbCrLf & cmdCopyM.CommandText
            ' Closing the shared connection makes the state check on the next call reconnect
            ' through ConnectMSSQL.
            conCopyM_Exec.Close()
            GoTo EndSub

        Catch exp As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbCrLf _
                                    & exp.Message & vbCrLf & exp.StackTrace & vbCrLf _
                                    & exp.Source
            conCopyM_Exec.Close()
            GoTo EndSub
        End Try

        Application.DoEvents()
        ShowLog()
        Application.DoEvents()

' Reached after a successful send at the center or a successful receive elsewhere.
Finish:
        ModuleMain.ReturnCode -= 100000

        ' The connection is closed again at EndSub. The center's send path, which opened it, also
        ' ends here.
        conMySQLMain.Close()
        conMySQLMain.Dispose()
        ModuleMain.PCH("Check Clients finish!", True, False)
        Application.DoEvents()

EndSub:
        ' Error paths jump here directly and skip the ReturnCode decrease and the finish message.
        conMySQLMain.Close()
    End Sub

End Class
End Namespace
