' Copies client-related data between the database that conCopyM_Exec connects to and the database
' named by CopyMasterBaseName, through two independent entry points. Each one reads a text
' checkpoint parameter, returns early unless this site's flags allow the job, makes sure
' conCopyM_Exec is open and then runs its SQL. ReceiptLocClientsDM streams changed orders from the
' local change log and upserts one ClientsDM row per order in the other database, saving
' intermediate checkpoints as it goes. SynchroFromCM runs six set-based batches that fill and
' refresh the local ProjectsCM, ClientsCM, ContactsCM and ConsultantsArch tables from the other
' database. Both append failures to _ErrorText and return instead of throwing, and both save the
' server time read before the work as the next checkpoint only once everything has succeeded.
Imports System.Data.SqlClient

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Runs in two guarded phases. The first reads settings and may exit with nothing changed; the
    ''' second does the copy. A failure in the second phase keeps the last intermediate checkpoint,
    ''' so the next call resumes near where this one stopped rather than at the start.
    ''' </summary>
    Public Sub ReceiptLocClientsDM()
        Dim i As Integer
        Dim cmdMS As New SqlCommand, sSQL As String, LastCheck As String
        Dim OrderID As Integer, OrderDate As Date, ClientNum As Integer, CheckString As String
        Dim conMS As New SqlConnection, drMS As SqlDataReader, cmdMSI As New SqlCommand, dtNewLastCheck As Date
        Dim newCheck As Date
        _Error = False
        Try
            PCH("Receipt local ClientsDM in Orders", True, False)
            ' The checkpoint is stored as text in yyyyMMdd HH:mm:ss form. When it has never been
            ' saved, it defaults to 60 days before the local clock.
            LastCheck = GetParamSQL("LastCheckLocClientsDM", Format(DateAdd(DateInterval.Day, -60, Now), "yyyyMMdd HH:mm:ss"), False, "")
            ' Taken before the change log is read, so a change stamped while the scan runs is
            ' newer than the checkpoint saved at the end and is read on the next call.
            newCheck = GetSQLServerTime(Now)
            ' This check comes after the parameter and server-time reads, so those calls run even
            ' when the job is switched off.
            If Not IsCenter OrElse Not IsImportClientsFromCM Then
                PCH("ReceiptLocClientsDM IsCenter:" & IIf(IsCenter, "1", "0") & " IsImportClientsFromCM:" & IIf(IsImportClientsFromCM, "1", "0"), True, False)
                Exit Sub
            End If
            ' Parsed copy of the starting checkpoint, used only as a lower bound for the
            ' intermediate checkpoints saved in the loop.
            dtNewLastCheck = GetDateTimeFromString(LastCheck, DateAdd(DateInterval.Day, -60, Now))
        Catch exMS As SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MS SQL Error! Error N " & exMS.Number & vbNewLine _
                + exMS.Message & vbNewLine _
                + exMS.Procedure & vbNewLine _
                + cmdMS.CommandText
            conCopyM_Exec.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! ReceiptClientsDM" & vbNewLine & vbNewLine _
                + ex.Message & vbNewLine _
                + ex.StackTrace & vbNewLine _
                + ex.Source
            Exit Sub
        End Try
        ' _Error is cleared first so that only a failure inside ConnectMSSQL jumps to the end.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL()
            If _Error Then GoTo lblEndSub
        End If
        Try
            i = 0
            ' A second connection to the same database carries the reader. conCopyM_Exec has to
            ' stay free for the upserts, and a SqlConnection without MARS cannot run a command
            ' while a reader is open on it.
            conMS.ConnectionString = conCopyM_Exec.ConnectionString
            conMS.Open()
            cmdMS.Connection = conMS
            cmdMS.CommandType = CommandType.Text
            cmdMSI.Connection = conCopyM_Exec
            ' Selects orders with LogUpdate entries for TableID 4 and OperationID 1 or 3, one row
            ' per order and client number carrying the latest such change, newer than the
            ' checkpoint and sorted oldest first. That ascending order is what makes the
            ' intermediate checkpoints in the loop valid.
            cmdMS.CommandText = "SELECT Orders.ID, Clients.ClientNum, MAX(LogUpdate.ModifDate) AS ModifDate FROM LogUpdate INNER JOIN Orders ON LogUpdate.KeyValue = Orders.ID INNER JOIN Clients ON Orders.CustomerID = Clients.ID " _
                                & "WHERE (LogUpdate.TableID = 4) And (LogUpdate.OperationID = 1 Or LogUpdate.OperationID = 3) " _
                                & "GROUP BY Clients.ClientNum, Orders.ID HAVING (MAX(LogUpdate.ModifDate) > @LastCheck) ORDER BY MAX(LogUpdate.ModifDate)"
            ' The checkpoint goes in as a string for SQL Server to convert. The unseparated
            ' yyyyMMdd HH:mm:ss form converts the same way under any server language setting.
            cmdMS.Parameters.AddWithValue("@LastCheck", LastCheck)
            drMS = cmdMS.ExecuteReader
            Do While drMS.Read
                OrderID = CInt(drMS.GetValue(0))
                ClientNum = CInt(drMS.GetValue(1))
                ' Despite its name, this holds the latest LogUpdate.ModifDate for the order, which
                ' is also the value the rows are sorted by.
                OrderDate = CDate(drMS.GetValue(2))
                CheckString = Format(OrderDate, "yyyyMMdd HH:mm:ss")
                ' This is an upsert keyed by order ID. The UPDATE branch runs only when the stored
                ' UpdateDate is older than this change, so re-reading overlapping rows never
                ' rewinds it. It also needs a Clients row with the same ClientNum, or nothing
                ' changes. The INSERT takes one client when ClientNum repeats, none when it is
                ' missing, and stamps this change's date. OrderID and ClientNum come from
                ' CInt, so only integers are concatenated.
                sSQL = "IF EXISTS(SELECT [ID] FROM " & CopyMasterBaseName & ".dbo.ClientsDM WHERE [ID] = " & OrderID & ") " _
                                & "UPDATE " & CopyMasterBaseName & ".dbo.ClientsDM SET ClientID = CM.ClientID, UpdateDate = '" & CheckString & "' FROM " & CopyMasterBaseName & ".dbo.Clients AS CM " _
                                        & "WHERE CM.ClientNum = " & ClientNum & " AND ClientsDM.ID = " & OrderID & " AND ClientsDM.UpdateDate < '" & CheckString & "' " _
                                & "ELSE INSERT INTO " & CopyMasterBaseName & ".dbo.ClientsDM (ID, ClientID, UpdateDate) SELECT TOP 1 " & OrderID & " AS ID, ClientID, '" & CheckString & "' FROM " & CopyMasterBaseName & ".dbo.Clients WHERE ClientNum = " & ClientNum
                cmdMSI.CommandText = sSQL
                cmdMSI.ExecuteNonQuery()
                i += 1
                ' Every 200 rows the checkpoint moves to the current change date minus 60 seconds.
                ' Rows arrive in ascending date order, so every earlier row is already written,
                ' and the UpdateDate guard absorbs the minute of overlap that is re-read next
                ' time. Example: with a start of 10:00:00, a 200th row at 10:05:30 saves 10:04:30;
                ' a 200th row at 10:00:40 gives 09:59:40, which is not after the start, so nothing
                ' is saved.
                If i Mod 200 = 0 Then
                    If DateTime.Compare(DateAdd(DateInterval.Second, -60, OrderDate), dtNewLastCheck) > 0 Then SetParamSQL("LastCheckLocClientsDM", Format(DateAdd(DateInterval.Second, -60, OrderDate), "yyyyMMdd HH:mm:ss"), "   ")
                End If
            Loop
            PCH("Check records:" & i, True, False)
            ' Reached only when every row was written. It replaces any intermediate checkpoint
            ' with the server time captured before the scan.
            SetParamSQL("LastCheckLocClientsDM", Format(newCheck, "yyyyMMdd HH:mm:ss"), "   ")
        Catch exMS As SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MS SQL Error! Error N " & exMS.Number & vbNewLine _
                + exMS.Message & vbNewLine _
                + exMS.Procedure & vbNewLine _
                + cmdMS.CommandText
            ' Closing conCopyM_Exec here means the open-state check on the next call fails and
            ' ConnectMSSQL reconnects.
            conCopyM_Exec.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MS SQL Error!" & vbNewLine _
                + ex.Message & vbNewLine _
                + ex.StackTrace & vbNewLine _
                + ex.Source
            conCopyM_Exec.Close()
            Exit Sub
        Finally
            ' Runs on success and on both error paths; closing conMS also ends the reader opened
            ' on it.
            conMS.Close()
            conMS.Dispose()
        End Try
        ' DoEvents lets the UI handle pending messages around the log refresh after the long
        ' database work.
        Application.DoEvents()
        ShowLog()
        Application.DoEvents()
        PCH("Receipt local ClientsDM finish!", True, False)
        Application.DoEvents()
' Target for a failed ConnectMSSQL; the log is not shown on that path.
lblEndSub:
    End Sub

    ''' <summary>
    ''' Only the ProjectsCM batch is limited by the stored checkpoint. The client, contact and
    ''' architect batches compare against fixed dates or whole source tables on every run, so their
    ''' work does not shrink between runs.
    ''' </summary>
    Public Sub SynchroFromCM()
        Dim i As Integer
        Dim cmdMSI As New SqlCommand
        Dim newCheck As Date
        _Error = False
        Dim LastCheck As Date
        Try
            PCH("Synchro Clients, Projects, Architects(CRM) with CopyMaster.", True, False)

            ' Like with a pattern that holds no wildcard characters is a whole-string match, so
            ' only a database with exactly this name (case handled per Option Compare) runs the
            ' sync.
            If Not MyBaseName Like "cyrovik_cm" Then
                PCH("Skip MyBaseName: " & MyBaseName, True, False)
                Exit Sub
            End If

            If Not IsCenter OrElse Not IsExportArchitectToWeb Then
                PCH("Skip ExportArchitectToWeb IsCenter:" & IIf(IsCenter, "1", "0") & " ExportArchitectToWeb:" & IIf(IsExportArchitectToWeb, "1", "0"), True, False)
                Exit Sub
            End If

            ' Defaults to the start of 1970 when the parameter was never saved.
            Dim LastArch As String = GetParamSQL("LastImportArchitect", "19700101", False, "")
            newCheck = GetSQLServerTime(Now)
            Application.DoEvents()

            LastCheck = GetDateTimeFromString(LastArch, DateAdd(DateInterval.Day, -60, Now))
            ' The window starts two hours before the stored checkpoint, so orders dated shortly
            ' before the last run are read again. Example: a checkpoint of 20240501 08:00:00 reads
            ' orders after 06:00:00. The insert-if-absent and update-if-newer statements make that
            ' re-read add nothing for rows already current.
            LastCheck = DateAdd(DateInterval.Hour, -2, LastCheck)

        Catch exMS As SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MS SQL Error! Error N " & exMS.Number & vbNewLine _
                + exMS.Message & vbNewLine _
                + exMS.Procedure & vbNewLine _
                + cmdMSI.CommandText
            conCopyM_Exec.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! ReceiptClientsDM" & vbNewLine & vbNewLine _
                + ex.Message & vbNewLine _
                + ex.StackTrace & vbNewLine _
                + ex.Source
            Exit Sub
        End Try
        ' Same reconnect rule as in ReceiptLocClientsDM: _Error is cleared so only ConnectMSSQL
        ' can trigger the jump.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL()
            If _Error Then GoTo lblEndSub
        End If

        Try
            cmdMSI.Connection = conCopyM_Exec
            ' Allows ten minutes per batch, since each batch scans tables in the other database.
            cmdMSI.CommandTimeout = 600

            ' Adds a ProjectsCM row for each project and client pair with orders in the window
            ' that has no row yet, naming projects missing from Projects with a fixed Hebrew
            ' default. It then raises LastDate on existing pairs whose newest order in the window
            ' is later. ExecuteNonQuery returns the rows affected by both statements together.
            cmdMSI.CommandText = "INSERT INTO ProjectsCM(Orders.ProjectID, Projects.ProjectName, ClientID, LastDate) " & vbNewLine _
                                & "SELECT Orders.ProjectID, ISNULL(Projects.ProjectName, N'כללי') As ProjectName, Orders.ClientID, MAX(Orders.OrderDate) As LastDate FROM " & CopyMasterBaseName & ".dbo.Orders LEFT JOIN " & CopyMasterBaseName & ".dbo.Projects ON Orders.ProjectID = Projects.ProjectID " _
                                & "   LEFT JOIN ProjectsCM ON Orders.ProjectID = ProjectsCM.ProjectID AND Orders.ClientID = ProjectsCM.ClientID WHERE (Orders.OrderDate > '" & Format(LastCheck, "yyyyMMdd HH:mm:ss") & "') AND ProjectsCM.ProjectID IS NULL " _
                                & " GROUP BY Orders.ProjectID, Projects.ProjectName, Orders.ClientID ORDER BY Orders.ProjectID; " _
                                & " " & vbNewLine _
                & "UPDATE ProjectsCM SET LastDate = CM.LastDate, UpdateDate = GETDATE() " & vbNewLine _
                                & "FROM ProjectsCM INNER JOIN (SELECT Orders.ProjectID, ISNULL(Projects.ProjectName, N'כללי') AS ProjectName, Orders.ClientID, MAX(Orders.OrderDate) AS LastDate FROM " & CopyMasterBaseName & ".dbo.Orders LEFT JOIN " & CopyMasterBaseName & ".dbo.Projects ON Orders.ProjectID = Projects.ProjectID WHERE (Orders.OrderDate > '" & Format(LastCheck, "yyyyMMdd HH:mm:ss") & "') GROUP BY Orders.ProjectID, Projects.ProjectName, Orders.ClientID ) AS CM ON ProjectsCM.ProjectID = CM.ProjectID AND ProjectsCM.ClientID = CM.ClientID WHERE ProjectsCM.LastDate < CM.LastDate"
            i = cmdMSI.ExecuteNonQuery()
            PCH("ProjectsCM updated! - " & i, True, False)

            ' Handles ClientType 1 clients. New ones get LastDate as the later of their newest
            ' order since 2021-01-01 and their StartDate, with 1970-01-01 standing in when there
            ' are no orders; so a client with no orders and StartDate 2022-03-01 gets 2022-03-01.
            ' Existing ones only ever move LastDate forward.
            cmdMSI.CommandText = "INSERT INTO ClientsCM(ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate) " & vbNewLine _
                                & "SELECT Clients.ClientID, Clients.ClientNum, Clients.IdentityNumber, Clients.IdentityNumberAdd, CASE WHEN ISNULL(O.LastDate, '19700101') > Clients.StartDate THEN ISNULL(O.LastDate, '19700101') ELSE Clients.StartDate END FROM " & CopyMasterBaseName & ".dbo.Clients " _
                                                & "LEFT JOIN (SELECT  Orders.ClientID, MAX(Orders.OrderDate) AS LastDate FROM " & CopyMasterBaseName & ".dbo.Orders WHERE Orders.OrderDate > '20210101' GROUP BY Orders.ClientID) AS O ON O.ClientID = Clients.ClientID " _
                                                & "WHERE Clients.ClientID NOT IN (SELECT ClientID FROM ClientsCM) AND Clients.ClientType = 1; " & vbNewLine _
                                & "----------------------" & vbNewLine _
                & "UPDATE ClientsCM SET LastDate = O.LastDate, UpdateDate = GETDATE() FROM ClientsCM " _
                                & "INNER JOIN (SELECT Orders.ClientID, MAX(Orders.OrderDate) AS LastDate FROM " & CopyMasterBaseName & ".dbo.Orders WHERE Orders.OrderDate > '20210101' GROUP BY Orders.ClientID) AS O ON O.ClientID = ClientsCM.ClientID " _
                                                & "INNER JOIN " & CopyMasterBaseName & ".dbo.Clients ON ClientsCM.ClientID = Clients.ClientID " _
                                                & "WHERE ClientsCM.LastDate < O.LastDate AND Clients.ClientType = 1 "
            i = cmdMSI.ExecuteNonQuery()
            PCH("ClientsCM(ClientType = 1) updated! - " & i, True, False)

            ' Same as the ClientType 1 batch, except that a ClientType 2 client's orders are those
            ' naming it as ConsultantID.
            cmdMSI.CommandText = "INSERT INTO ClientsCM(ClientID, ClientNum, IdentityNumber, IdentityNumberAdd, LastDate) " & vbNewLine _
                                & "SELECT Clients.ClientID, Clients.ClientNum, Clients.IdentityNumber, Clients.IdentityNumberAdd, CASE WHEN ISNULL(O.LastDate, '19700101') > Clients.StartDate THEN ISNULL(O.LastDate, '19700101') ELSE Clients.StartDate END FROM " & CopyMasterBaseName & ".dbo.Clients " _
                                                & "LEFT JOIN (SELECT  Orders.ConsultantID, MAX(Orders.OrderDate) AS LastDate FROM " & CopyMasterBaseName & ".dbo.Orders WHERE Orders.OrderDate > '20210101' GROUP BY Orders.ConsultantID) AS O ON O.ConsultantID = Clients.ClientID " _
                                                & "WHERE Clients.ClientID NOT IN (SELECT ClientID FROM ClientsCM) AND Clients.ClientType = 2; " & vbNewLine _
                                & "--------------------------" & vbNewLine _
                & "UPDATE ClientsCM SET LastDate = O.LastDate, UpdateDate = GETDATE() FROM ClientsCM " _
                                & "INNER JOIN (SELECT Orders.ConsultantID, MAX(Orders.OrderDate) AS LastDate FROM " & CopyMasterBaseName & ".dbo.Orders WHERE Orders.OrderDate > '20210101' GROUP BY Orders.ConsultantID) AS O ON O.ConsultantID = ClientsCM.ClientID " _
                                                & "INNER JOIN " & CopyMasterBaseName & ".dbo.Clients ON ClientsCM.ClientID = Clients.ClientID " _
                                                & "WHERE ClientsCM.LastDate < O.LastDate AND Clients.ClientType = 2 "
            i = cmdMSI.ExecuteNonQuery()
            PCH("ClientsCM(ClientType = 2) updated! - " & i, True, False)

            ' Copies identity numbers that differ. A NULL on either side makes <> unknown, so
            ' those rows are left as they are.
            cmdMSI.CommandText = "UPDATE ClientsCM SET IdentityNumber = Clients.IdentityNumber, IdentityNumberAdd = Clients.IdentityNumberAdd, UpdateDate = GETDATE() FROM ClientsCM " _
                                    & "INNER JOIN " & CopyMasterBaseName & ".dbo.Clients ON ClientsCM.ClientID = Clients.ClientID " _
                                    & "WHERE ClientsCM.IdentityNumber <> Clients.IdentityNumber OR ClientsCM.IdentityNumberAdd <> Clients.IdentityNumberAdd "
            i = cmdMSI.ExecuteNonQuery()
            PCH("ClientsCM(IdentityNumber) updated! - " & i, True, False)

            ' Three steps in one batch. New contacts are added with State 1; contacts gone from
            ' the source are set to State 2 instead of being deleted; the remaining contacts are
            ' refreshed when any field differs. Text compares under Hebrew_CI_AI, so a change only
            ' in letter case or accents does not count.
            cmdMSI.CommandText = "INSERT INTO ContactsCM (ContactID, ClientID, ContactName, Telephone, Mobile, EMail, State) " & vbNewLine _
                & "SELECT ContactID, ClientID, ContactName, Telephone, Mobile, EMail, 1 AS State FROM " & CopyMasterBaseName & ".dbo.Contacts " _
                & "WHERE (ContactID NOT IN (SELECT ContactID FROM ContactsCM)); " _
                & " " & vbNewLine _
                & "UPDATE ContactsCM SET [State] = 2, UpdateDate = GETDATE() FROM ContactsCM WHERE (ContactID Not IN (SELECT ContactID FROM " & CopyMasterBaseName & ".dbo.Contacts)); " _
                & vbNewLine _
                & "UPDATE ContactsCM SET ClientID = C.ClientID, ContactName = C.ContactName, Telephone = C.Telephone, Mobile = C.Mobile, EMail = C.EMail, UpdateDate = GETDATE() " _
                & " FROM " & CopyMasterBaseName & ".dbo.Contacts AS C INNER JOIN ContactsCM ON C.ContactID = ContactsCM.ContactID " _
                & "WHERE ContactsCM.ClientID <> C.ClientID OR ContactsCM.ContactName COLLATE Hebrew_CI_AI <> C.ContactName " _
                & "    OR ContactsCM.Telephone COLLATE Hebrew_CI_AI <> C.Telephone OR ContactsCM.Mobile COLLATE Hebrew_CI_AI <> C.Mobile " _
                & "    OR ContactsCM.EMail COLLATE Hebrew_CI_AI <> C.EMail; "
            i = cmdMSI.ExecuteNonQuery
            PCH("ProjectsCM updated! - " & i, True, False)

            ' Architect contacts come from TblBlanks rows matched to orders by order number and
            ' consultant, for orders from 2021-11-01 whose consultant is a ClientType 2 client.
            ' They are grouped by project, client, architect, contact name, phone and email. The
            ' RIGHT JOIN keeps groups with no ConsultantsArch row on all six keys; the
            ' ConsultantID IS NULL test inserts those with ContactID 0, and the UPDATE then raises
            ' LastDate on matched rows.
            cmdMSI.CommandText = "INSERT INTO ConsultantsArch(ProjectID, ClientID, ArchitectID, ContactID, ContactName, Telephone, EMail, LastDate) " _
                & "SELECT O.ProjectID, O.ClientID, O.ArchitectID, 0 AS ContactID, O.Client, O.Telephone, O.Email, O.LastDate FROM ConsultantsArch AS C " _
                & "RIGHT JOIN (SELECT Orders.ProjectID, Orders.ClientID, TblBlanks.ArchitectID, 0 AS ContactID, TblBlanks.Client, TblBlanks.Telephone, TblBlanks.Email, " _
                & " MAX(Orders.OrderDate) AS LastDate FROM " & CopyMasterBaseName & ".dbo.TblBlanks INNER JOIN " & CopyMasterBaseName & ".dbo.Orders ON TblBlanks.ID = Orders.OrderNum AND TblBlanks.ArchitectID = Orders.ConsultantID " _
                & "WHERE (" & CopyMasterBaseName & ".dbo.Orders.OrderDate >= '20211101')  " _
                & vbTab & "AND (" & CopyMasterBaseName & ".dbo.Orders.ConsultantID IN (SELECT ClientID FROM " & CopyMasterBaseName & ".dbo.Clients WHERE (ClientType = 2))) " _
                & "GROUP BY Orders.ProjectID, Orders.ClientID, TblBlanks.ArchitectID, TblBlanks.Telephone, TblBlanks.Client, TblBlanks.Email) AS O " _
                & "    ON O.ProjectID = C.ProjectID AND O.ClientID = C.ClientID AND O.ArchitectID = C.ArchitectID " _
                & "   AND O.Client = C.ContactName COLLATE Hebrew_CI_AI AND O.Telephone = C.Telephone COLLATE Hebrew_CI_AI AND O.Email = C.Email COLLATE Hebrew_CI_AI WHERE C.ConsultantID IS NULL; " _
                & vbNewLine _
                & "UPDATE ConsultantsArch SET LastDate = O.LastDate From ConsultantsArch As C INNER Join " _
                & "(SELECT Orders.ProjectID, Orders.ClientID, TblBlanks.ArchitectID, 0 As ContactID, TblBlanks.Client, TblBlanks.Telephone, TblBlanks.Email, " _
                & " MAX(Orders.OrderDate) As LastDate FROM " & CopyMasterBaseName & ".dbo.TblBlanks INNER Join " & CopyMasterBaseName & ".dbo.Orders  ON TblBlanks.ID = Orders.OrderNum And TblBlanks.ArchitectID = Orders.ConsultantID " _
                & "WHERE(" & CopyMasterBaseName & ".dbo.Orders.OrderDate >= '20211101')  " _
                & "   And (" & CopyMasterBaseName & ".dbo.Orders.ConsultantID IN (SELECT ClientID FROM " & CopyMasterBaseName & ".dbo.Clients WHERE (ClientType = 2))) " _
                & "GROUP BY Orders.ProjectID, Orders.ClientID, TblBlanks.ArchitectID, TblBlanks.Telephone, TblBlanks.Client, TblBlanks.Email ) AS O " _
                & "ON O.ProjectID = C.ProjectID And O.ClientID = C.ClientID And O.ArchitectID = C.ArchitectID " _
                & "   And O.Client = C.ContactName COLLATE Hebrew_CI_AI And O.Telephone = C.Telephone COLLATE Hebrew_CI_AI And O.Email = C.Email COLLATE Hebrew_CI_AI WHERE O.LastDate > c.LastDate   "
            i = cmdMSI.ExecuteNonQuery
            PCH("ConsultantsArch updated! - " & i, True, False)

            ' Saved only after all six batches succeed. An error keeps the old checkpoint, so the
            ' whole window is processed again on the next call.
            SetParamSQL("LastImportArchitect", Format(newCheck, "yyyyMMdd HH:mm:ss"), "   ")
            PCH("Synchro Clients, Projects, Architects(CRM) with CopyMaster - finish!", True, False)

        Catch exMS As SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MS SQL Error! Error N " & exMS.Number & vbNewLine _
                + exMS.Message & vbNewLine _
                + exMS.Procedure & vbNewLine _
                + cmdMSI.CommandText
            conCopyM_Exec.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MS SQL Error!" & vbNewLine _
                + ex.Message & vbNewLine _
                + ex.StackTrace & vbNewLine _
                + ex.Source
            conCopyM_Exec.Close()
            Exit Sub
        End Try
        Application.DoEvents()
        ShowLog()
        Application.DoEvents()
        Application.DoEvents()
' Target for a failed ConnectMSSQL; the log is not shown on that path.
lblEndSub:
    End Sub

End Class
End Namespace
