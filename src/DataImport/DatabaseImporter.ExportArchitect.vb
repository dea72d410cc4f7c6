Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Namespace DataImport

    Partial Public Class DatabaseImporter

#Region "Export Data To Web"

        ''' <summary>
        ''' Copies changed rows of four tables (ClientsCM, ContactsCM, ConsultantsArch, ProjectsCM)
        ''' from the SQL Server database to MySQL. Each block selects rows whose UpdateDate is after
        ''' a saved mark and writes them one at a time. After all four blocks finish, the mark is
        ''' moved forward. Errors are recorded in _Error and _ErrorText rather than thrown.
        ''' </summary>
        Public Sub ExportArchitectToWeb()

            Dim mySqlComm As MySqlCommand
            Dim RecordCount As Integer
            Dim Count As Integer
            Dim QueryCount As Integer
            Dim Query As String = ""
            Dim QueryCount2 As Integer
            Dim LastDate As DateTime

            Dim LastUpdate As String

            Try

                Call PCH("Export Clients, Projects, Architects(CRM) from CopyMaster.", True, False)
                Application.DoEvents()

                ' The pattern has no wildcard characters (?, *, # or [ ]), so Like only accepts
                ' this one database name, subject to Option Compare. Any other database logs the
                ' skip and returns before any connection is touched.
                If MyBaseName Like "hhaifa_cm" Then
                Else
                    Call PCH("Skip MyBaseName: " & MyBaseName, True, False)
                    Exit Sub
                End If

                ' Both flags must be set. If either is false the skip is logged with each flag
                ' shown as 1 or 0, and nothing is read or written.
                If IsCenter And IsExportArchitectToWeb Then
                Else
                    Call PCH("Skip ExportArchitectToWeb IsCenter:" & IIf(IsCenter, "1", "0") _
                             & " ExportArchitectToWeb:" & IIf(IsExportArchitectToWeb, "1", "0"), True, False)
                    Exit Sub
                End If

                ' The last mark is kept as a yyyyMMdd HH:mm:ss string under the
                ' LastExportArchitect parameter, and "19700101" is passed as the fallback. That
                ' fallback makes a first run select every row.
                LastUpdate = Me.GetParamSQL("LastExportArchitect", "19700101", False, "")
                ' The mark to be saved is taken here, before any rows are read. A row updated
                ' while the export is running therefore has an UpdateDate later than the saved
                ' mark and is picked up again on the next run.
                Dim UpdateDateM As DateTime = Me.GetSQLServerTime(Now())

                Application.DoEvents()

                ' If the stored string cannot be turned into a date, the fallback passed here
                ' makes the export start 60 days back instead.
                LastDate = ModuleMain.GetDateTimeFromString(LastUpdate, DateAdd(DateInterval.Day, -60, Now))
                ' The window is widened by two hours. For example, a saved mark of 10:00 selects
                ' rows updated after 08:00. Rows sent twice do no harm, because each write is an
                ' INSERT IGNORE plus an UPDATE that only fires when LastDate differs.
                LastDate = DateAdd(DateInterval.Hour, -2, LastDate)

                ' This one command object is reused for every write in all four blocks. Only its
                ' CommandText changes, and it is disposed at the end.
                mySqlComm = New MySqlCommand
                Dim CMAdapter As New SqlDataAdapter
                Dim CMDataSet As New DataSet

                ' _Error is cleared first so that it reflects only this connection attempt. If
                ' ConnectMySQL sets it, the export stops with no mark saved.
                If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                    Me._Error = False
                    Me.ConnectMySQL()
                    If Me._Error = True Then Exit Sub
                End If

                ' The SQL Server side is also opened on demand, through ConnectMSSQL, and follows
                ' the same rule of clearing _Error and returning if it fails.
                If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                    Me._Error = False
                    Me.ConnectMSSQL()
                    If Me._Error = True Then Exit Sub
                End If

                CMAdapter.SelectCommand = New SqlCommand
                CMAdapter.SelectCommand.Connection = conCopyM_Exec
                CMAdapter.SelectCommand.CommandType = CommandType.Text
                ' 600 seconds, so each select may run for up to 10 minutes.
                CMAdapter.SelectCommand.CommandTimeout = 600

                '-------------------------------------------------------------------------------------------

                CMAdapter.SelectCommand.CommandText = "SELECT ClientID, ClientNum, " _
                    & "IdentityNumber, IdentityNumberAdd, " _
                    & "LastDate, UpdateDate " _
                    & "FROM ClientsCM " _
                    & "WHERE UpdateDate > '" & Format(LastDate, "yyyyMMdd HH:mm:ss") & "' " _
                    & "ORDER BY UpdateDate "

                ' Clear empties every table in the DataSet. Fill then returns the number of rows
                ' it added to the named table, and the loop below uses that number as its bound.
                CMDataSet.Clear()
                RecordCount = CMAdapter.Fill(CMDataSet, "Clients")

                ' The MySQL connection is checked again before each block of writes. A connection
                ' that closed since the previous block is reopened here, and the export stops if
                ' reopening fails.
                If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                    Me._Error = False
                    Me.ConnectMySQL()
                    If Me._Error = True Then Exit Sub
                End If

                mySqlComm.Connection = conMySQL

                ' QueryCount2 adds up the affected-row counts the server reports for this block
                ' only. It is reset before each table.
                QueryCount2 = 0

                ' After the loop ends, Count equals RecordCount, so the log line below reads
                ' "affected/selected". With no rows selected, both numbers are 0.
                For Count = 0 To RecordCount - 1 Step 1

                    ' Two statements are sent in one command. INSERT IGNORE adds the row when its
                    ' key is absent and does nothing when the key exists. The UPDATE then
                    ' overwrites the row only when LastDate differs. The values in this table are
                    ' written as bare numbers, without quotes or escaping.
                    Query = "INSERT IGNORE INTO ClientsCM(ClientID, ClientNum, " _
                        & "IdentityNumber, IdentityNumberAdd, " _
                        & "LastDate, UpdateDate) " _
                        & "VALUES(" & CMDataSet.Tables("Clients").Rows(Count).Item("ClientID") & ", " _
                        & CMDataSet.Tables("Clients").Rows(Count).Item("ClientNum") & ", " _
                        & CMDataSet.Tables("Clients").Rows(Count).Item("IdentityNumber") & ", " _
                        & CMDataSet.Tables("Clients").Rows(Count).Item("IdentityNumberAdd") & ", " _
                        & "'" & Format(CMDataSet.Tables("Clients").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "'" & Format(CMDataSet.Tables("Clients").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "'); " & vbCrLf _
                        & "UPDATE ClientsCM SET " _
                        & "ClientNum = " & CMDataSet.Tables("Clients").Rows(Count).Item("ClientNum") & ", " _
                        & "IdentityNumber = " & CMDataSet.Tables("Clients").Rows(Count).Item("IdentityNumber") & ", " _
                        & "IdentityNumberAdd = " & CMDataSet.Tables("Clients").Rows(Count).Item("IdentityNumberAdd") & ", " _
                        & "LastDate = '" & Format(CMDataSet.Tables("Clients").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "UpdateDate = '" & Format(CMDataSet.Tables("Clients").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "' " _
                        & "WHERE ClientID = " & CMDataSet.Tables("Clients").Rows(Count).Item("ClientID") & " And LastDate <> '" & Format(CMDataSet.Tables("Clients").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "' "

                    mySqlComm.CommandText = Query
                    ' The count returned covers both statements. A new row gives 1 from the INSERT
                    ' and 0 from the UPDATE, because its LastDate now matches.
                    QueryCount = mySqlComm.ExecuteNonQuery()
                    QueryCount2 = QueryCount2 + QueryCount

                    Application.DoEvents()
                Next


                ' This is logged once per table and shows affected rows against rows selected.
                Call PCH("Updated ClientsCM(Web): " & QueryCount2 & "/" & Count, True, False)

                '-------------------------------------------------------------------------------------------

                CMAdapter.SelectCommand.CommandText = "SELECT ContactID, ClientID, ContactName, Telephone, Mobile, EMail, LastDate, UpdateDate " _
                    & "FROM  ContactsCM " _
                    & "WHERE UpdateDate > '" & Format(LastDate, "yyyyMMdd HH:mm:ss") & "' " _
                    & "ORDER BY UpdateDate "

                ' Each block fills its own named table. Clear also removes the rows from the
                ' previous block's table, so only one table's rows are held in memory at a time.
                CMDataSet.Clear()
                RecordCount = CMAdapter.Fill(CMDataSet, "ContactsCM")

                If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                    Me._Error = False
                    Me.ConnectMySQL()
                    If Me._Error = True Then Exit Sub
                End If

                mySqlComm.Connection = conMySQL

                QueryCount2 = 0

                For Count = 0 To RecordCount - 1 Step 1

                    ' The text columns are escaped for MySQL. Backslashes are doubled first, and
                    ' only then does each quote become \'. With the opposite order, the backslash
                    ' added before a quote would itself be doubled and would end the string early.
                    ' For example, it's becomes it\'s.
                    Query = "INSERT IGNORE INTO ContactsCM(ContactID, ClientID, ContactName, Telephone, Mobile, EMail, LastDate, UpdateDate) " _
                        & "VALUES(" & CMDataSet.Tables("ContactsCM").Rows(Count).Item("ContactID") & ", " _
                        & "" & CMDataSet.Tables("ContactsCM").Rows(Count).Item("ClientID") & ", " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("ContactName")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("Telephone")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("Mobile")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("EMail")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Format(CMDataSet.Tables("ContactsCM").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "'" & Format(CMDataSet.Tables("ContactsCM").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "'); " & vbCrLf _
                        & "UPDATE ContactsCM SET " _
                        & "ClientID = " & CMDataSet.Tables("ContactsCM").Rows(Count).Item("ClientID") & ", " _
                        & "ContactName = '" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("ContactName")), "\", "\\"), "'", "\'") & "', " _
                        & "Telephone = '" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("Telephone")), "\", "\\"), "'", "\'") & "', " _
                        & "Mobile = '" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("Mobile")), "\", "\\"), "'", "\'") & "', " _
                        & "EMail = '" & Replace(Replace(CStr(CMDataSet.Tables("ContactsCM").Rows(Count).Item("EMail")), "\", "\\"), "'", "\'") & "', " _
                        & "LastDate = '" & Format(CMDataSet.Tables("ContactsCM").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "UpdateDate = '" & Format(CMDataSet.Tables("ContactsCM").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "' " _
                        & "WHERE ContactID = " & CMDataSet.Tables("ContactsCM").Rows(Count).Item("ContactID") & " And LastDate <> '" & Format(CMDataSet.Tables("ContactsCM").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "' "

                    ' The same counting applies here. A contact whose LastDate changed adds the
                    ' UPDATE's count, while an unchanged resend adds 0.
                    mySqlComm.CommandText = Query
                    QueryCount = mySqlComm.ExecuteNonQuery()
                    QueryCount2 = QueryCount2 + QueryCount

                    Application.DoEvents()
                Next


                Call PCH("Updated ContactsCM(Web): " & QueryCount2 & "/" & Count, True, False)

                '-------------------------------------------------------------------------------------------

                CMAdapter.SelectCommand.CommandText = "SELECT  ConsultantID, " _
                             & "ProjectID, ClientID, " _
                             & "ArchitectID, ContactID, ContactName, " _
                             & "Telephone, " _
                             & "EMail, " _
                             & "LastDate, UpdateDate " _
                    & "FROM ConsultantsArch " _
                    & "WHERE UpdateDate > '" & Format(LastDate, "yyyyMMdd HH:mm:ss") & "' " _
                    & "ORDER BY UpdateDate "

                CMDataSet.Clear()
                RecordCount = CMAdapter.Fill(CMDataSet, "ConsultantsArch")

                If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                    Me._Error = False
                    Me.ConnectMySQL()
                    If Me._Error = True Then Exit Sub
                End If

                mySqlComm.Connection = conMySQL

                QueryCount2 = 0

                ' ConsultantsArch rows are keyed by ConsultantID. The four ID columns are written
                ' unquoted, and the three text columns go through the same backslash-then-quote
                ' escaping.
                For Count = 0 To RecordCount - 1 Step 1

                    Query = "INSERT IGNORE INTO ConsultantsArch(ConsultantID, " _
                             & "ProjectID, ClientID, " _
                             & "ArchitectID, ContactID, ContactName, " _
                             & "Telephone, " _
                             & "EMail, " _
                             & "LastDate, UpdateDate) " _
                        & "VALUES(" & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ConsultantID") & ", " _
                        & "" & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ProjectID") & ", " _
                        & "" & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ClientID") & ", " _
                        & "" & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ArchitectID") & ", " _
                        & "" & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ContactID") & ", " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ContactName")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("Telephone")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("EMail")), "\", "\\"), "'", "\'") & "', " _
                        & "'" & Format(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "'" & Format(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "'); " & vbCrLf _
                        & "UPDATE ConsultantsArch SET " _
                        & "ProjectID = " & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ProjectID") & ", " _
                        & "ClientID = " & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ClientID") & ", " _
                        & "ArchitectID = " & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ArchitectID") & ", " _
                        & "ContactID = " & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ContactID") & ", " _
                        & "ContactName = '" & Replace(Replace(CStr(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ContactName")), "\", "\\"), "'", "\'") & "', " _
                        & "Telephone = '" & Replace(Replace(CStr(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("Telephone")), "\", "\\"), "'", "\'") & "', " _
                        & "EMail = '" & Replace(Replace(CStr(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("EMail")), "\", "\\"), "'", "\'") & "', " _
                        & " LastDate = '" & Format(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "UpdateDate = '" & Format(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "' " _
                        & "WHERE ConsultantID = " & CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("ConsultantID") & " And LastDate <> '" & Format(CMDataSet.Tables("ConsultantsArch").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "' "

                    mySqlComm.CommandText = Query
                    QueryCount = mySqlComm.ExecuteNonQuery()
                    QueryCount2 = QueryCount2 + QueryCount

                    Application.DoEvents()
                Next


                ' A failure in any block jumps to the handlers below. The mark is then left
                ' unchanged, and the next run starts the whole export again from the old mark.
                Call PCH("Updated ConsultantsArch(Web): " & QueryCount2 & "/" & Count, True, False)

                '----------------------------------------------------------------

                CMAdapter.SelectCommand.CommandText = "SELECT NN, ProjectID, ProjectName, ClientID, LastDate, UpdateDate " _
                    & "FROM ProjectsCM " _
                    & "WHERE UpdateDate > '" & Format(LastDate, "yyyyMMdd HH:mm:ss") & "' " _
                    & "ORDER BY UpdateDate "

                ' Both the ProjectsCM select and the write below use NN as the key for matching
                ' rows, rather than ProjectID.
                CMDataSet.Clear()
                RecordCount = CMAdapter.Fill(CMDataSet, "ProjectsCM")

                If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                    Me._Error = False
                    Me.ConnectMySQL()
                    If Me._Error = True Then Exit Sub
                End If

                mySqlComm.Connection = conMySQL

                QueryCount2 = 0

                For Count = 0 To RecordCount - 1 Step 1

                    ' ProjectID and ClientID are written unquoted. ProjectName is the only text
                    ' column here, and it is escaped the same way as above.
                    Query = "INSERT IGNORE INTO ProjectsCM(NN, ProjectID, ProjectName, ClientID, LastDate, UpdateDate) " _
                        & "VALUES(" & CMDataSet.Tables("ProjectsCM").Rows(Count).Item("NN") & ", " _
                        & "" & CMDataSet.Tables("ProjectsCM").Rows(Count).Item("ProjectID") & ", " _
                        & "'" & Replace(Replace(CStr(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("ProjectName")), "\", "\\"), "'", "\'") & "', " _
                        & "" & CMDataSet.Tables("ProjectsCM").Rows(Count).Item("ClientID") & ", " _
                        & "'" & Format(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "'" & Format(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "'); " & vbCrLf _
                        & "UPDATE ProjectsCM SET " _
                        & "ProjectID = " & CMDataSet.Tables("ProjectsCM").Rows(Count).Item("ProjectID") & ", " _
                        & "ProjectName = '" & Replace(Replace(CStr(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("ProjectName")), "\", "\\"), "'", "\'") & "', " _
                        & "ClientID = " & CMDataSet.Tables("ProjectsCM").Rows(Count).Item("ClientID") & ", " _
                        & "LastDate = '" & Format(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "', " _
                        & "UpdateDate = '" & Format(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("UpdateDate"), "yyyy-MM-dd HH:mm:ss") & "' " _
                        & "WHERE NN = " & CMDataSet.Tables("ProjectsCM").Rows(Count).Item("NN") & " And LastDate <> '" & Format(CMDataSet.Tables("ProjectsCM").Rows(Count).Item("LastDate"), "yyyy-MM-dd HH:mm:ss") & "' "

                    mySqlComm.CommandText = Query
                    QueryCount = mySqlComm.ExecuteNonQuery()
                    QueryCount2 = QueryCount2 + QueryCount

                    Application.DoEvents()
                Next

                Call PCH("Updated ProjectsCM(Web): " & QueryCount2 & "/" & Count, True, False)
                '-------------------------------------------------------------------------------------------

                SetParamSQL("LastExportArchitect", Format(UpdateDateM, "yyyyMMdd HH:mm:ss"), "   ")

                ' This line, and the save of the mark just before it, are reached only after all
                ' four blocks have run without an exception.
                Call PCH("Export Clients, Projects, Architects(CRM) from CopyMaster - finish!", True, False)

            Catch ex As MySql.Data.MySqlClient.MySqlException
                ' A MySQL error sets _Error and adds a timestamped message with the stack trace to
                ' _ErrorText. Control then falls through to the dispose below.
                Me._Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                Me._ErrorText = Me._ErrorText + "Error!" + vbCrLf + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
            Catch ex As SqlException
                ' A SQL Server error records its error number and procedure instead of the stack
                ' trace.
                Me._Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                Me._ErrorText = Me._ErrorText + "Error! Error N " + ex.Number.ToString + vbCrLf + ex.Message + vbCrLf + ex.Procedure
                Exit Sub
            Catch ex As Exception
                ' Any other exception is recorded in the same format as the MySQL case, and it
                ' also falls through to the dispose.
                Me._Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                Me._ErrorText = Me._ErrorText + "Error!" + vbCrLf + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
            End Try

            ' mySqlComm is still Nothing when the method returns before it is created. The test
            ' covers the paths that reach here from the catch blocks.
            If mySqlComm IsNot Nothing Then mySqlComm.Dispose()


        End Sub

#End Region

    End Class

End Namespace
