' Copies changes from a MySQL database into SQL Server in one pass. It first replays delete
' records from the LogUpdate table, then, unless IsCenter is set, upserts changed Clients rows,
' then trims old LogUpdate rows. Progress is kept in two text timestamps, LastDeleteTime and
' LastReceiptTime, read with GetParamSQL and written back with SetParamSQL, so each run reads only
' rows updated after the previous one. MySQLCommand1 reads the MySQL side while SQLCommand1 runs
' parameterized statements on SQL Server, its parameter list rebuilt for every row. Errors are
' collected in _ErrorText and end the run early, leaving the timestamps at their last saved
' values.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Namespace DataImport
Partial Public Class DatabaseImporter


    ''' <summary>
    ''' Throws unless initialization has succeeded. Each stage logs through PCH and calls DoEvents
    ''' so the window keeps processing messages during long reads, and _terminate is polled once per
    ''' row to stop a loop early.
    ''' </summary>
    Public Sub StartImport()
        Dim i As Long, j As Long
        Dim SQLText As String
        _ErrorText = ""
        ' Raised by 1000 on entry; the matching decrease near the end runs only when every stage
        ' finishes, so any early Exit Sub leaves it raised.
        ModuleMain.ReturnCode += 1000
        If Not _Initialize Then
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Initialization failed!"
            ' _ErrorText already holds a timestamped message before the throw, so a caller reading
            ' it sees the cause.
            Throw New Exception("Initialization failed!")
        End If

        SQLText = ""

        _Error = False

        'Чтение посылок убрал т.к. данные не обновляются, каждое их движение является новой посылкой

        If Not _Error Then

            PCH("Start receipt!", True, False)
            System.Windows.Forms.Application.DoEvents()
            ShowLog()

            ' ReceiptTime is taken before any reading and set two minutes back; it becomes the
            ' next run's starting point for both timestamps, so rows stamped just before this run
            ' began are read again next time rather than missed. Reading them twice gives the same
            ' result because the deletes and upserts can be repeated.
            Dim ReceiptTime As DateTime = DateAdd(DateInterval.Minute, -2, Now)


            _localMaxID = 0


            LastID = 0


            ' Timestamps are stored as yyyyMMdd HH:mm:ss text, and the default makes a first run
            ' read every row. LastDeleteTime falls back to LastReceiptTime when it has never been
            ' saved.
            LastReceiptTime = GetParamSQL("LastReceiptTime", "20000101 00:00:00", False, "")
            Dim LastDeleteTime As String
            LastDeleteTime = GetParamSQL("LastDeleteTime", LastReceiptTime, False, "")
            _CountLoadRecords = 0
            Dim MySQLReader As MySqlDataReader
            Dim RecordCount As Integer
            Dim CurrentDate As Date
            Dim RecordField() As Object

            'Чтение удаленных записей Orders
            If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                ' Reconnects only when the MySQL connection is missing or not open; _Error is
                ' cleared first so the check after ConnectMySQL reflects only that attempt.
                _Error = False
                ConnectMySQL()
                If _Error Then
                    Exit Sub
                End If
            End If
            MySQLCommand1.Connection = conMySQL
            MySQLCommand1.CommandType = CommandType.Text


            ' The stored text is rebuilt into MySQL's yyyy-MM-dd form by slicing, so 20000101
            ' 00:00:00 becomes 2000-01-01 00:00:00. With IsCenter set every TableID except 2 is
            ' read, otherwise only TableID 2. Ordering by UpdateDate is what lets the loop below
            ' save a safe checkpoint.
            MySQLCommand1.CommandText = "SELECT NN, TableID, KeyValue, OperationID, ModifDate, UpdateDate" & _
                                        " FROM LogUpdate" & _
                                        " WHERE TableID " & IIf(IsCenter, " <> 2 ", " = 2 ") & _
                                        " AND UpdateDate > '" & Left(LastDeleteTime, 4) & "-" & Mid(LastDeleteTime, 5, 2) & "-" & Mid(LastDeleteTime, 7) & "'" & _
                                        " ORDER BY UpdateDate"

            Try
                MySQLReader = MySQLCommand1.ExecuteReader
                RecordCount = MySQLReader.FieldCount
                ' ReDim with the field count gives indices 0 to RecordCount, one more slot than
                ' the copy loop fills; the code below reads fixed indices 1, 2 and 5 of the six
                ' selected columns.
                ReDim RecordField(RecordCount)
            Catch ex As MySqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & _
                                "conMySQL ExecuteReader" & vbCrLf & _
                                ex.Message & vbCrLf & _
                                ex.StackTrace & vbCrLf & _
                                ex.Source
                ' A failed MySQL query ends the run with both timestamps unchanged.
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbCrLf & _
                                ex.Message & vbCrLf & _
                                ex.StackTrace & vbCrLf & _
                                ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try

            j = 0
            ' CurrentDate holds the UpdateDate of the last row fully handled; its early start
            ' value makes the first comparison true, but the j guard blocks a save then.
            CurrentDate = DateSerial(2000, 1, 1)
            Try
                Do While MySQLReader.Read
                    ' Stopping here leaves LastDeleteTime at its last checkpoint, so the next run
                    ' resumes from there.
                    If _terminate Then
                        _terminate = False
                        MySQLReader.Close()
                        MySQLReader = Nothing
                        MySQLCommand1.Cancel()
                        _ErrorText &= "Terminate!"
                        Exit Sub
                    End If
                    For i = 0 To RecordCount - 1
                        RecordField(i) = MySQLReader.GetValue(i)
                    Next i
                    ' A checkpoint is saved only when UpdateDate moves past the previous row's and
                    ' more than five rows are done, that is from the seventh row on. Example: with
                    ' dates t1, t1, t2, reading the t2 row means every t1 row is already deleted,
                    ' so t1 is saved and a later run selecting UpdateDate > t1 skips nothing
                    ' unhandled.
                    If RecordField(5) > CurrentDate AndAlso j > 5 Then
                        'Сохраняем время последней полностью прочитанной процедуры, для повторного чтения
                        SetParamSQL("LastDeleteTime", Format(CurrentDate, "yyyyMMdd HH:mm:ss"), "   ")
                    End If
                    Try
                        ' Parameters are cleared per row because SQLCommand1 is shared across all
                        ' statements; @KeyValue is the deleted row's key taken from LogUpdate.
                        SQLCommand1.Parameters.Clear()
                        SQLCommand1.Parameters.AddWithValue("@KeyValue", RecordField(2))
                        SQLText = ""
                        ' RecordField(1) is the TableID. Orders removes both the Orders and the
                        ' OrderDatas row in one batch, while an unknown TableID only logs and
                        ' leaves SQLText empty, so nothing runs for it yet the row still counts.
                        Select Case RecordField(1)
                            Case TablesDM.Orders
                                SQLText = "DELETE FROM Orders WHERE [ID] = @KeyValue" & vbCrLf & _
                                            "DELETE FROM OrderDatas WHERE [ID] = @KeyValue"
                            Case TablesDM.CallDeliveries
                                SQLText = "DELETE FROM CallDeliveries WHERE [UniqueID] = @KeyValue"
                            Case TablesDM.Clients
                                SQLText = "DELETE FROM Clients WHERE [ID] = @KeyValue"
                            Case TablesDM.WayBills
                                SQLText = "DELETE FROM WayBills WHERE [UniqueID] = @KeyValue"
                            Case Else
                                PCH("Error! Incorrect TableID :" & RecordField(1), True, False)
                        End Select
                        'SQL выполняем
                        SQLCommand1.CommandText = SQLText
                        PCH(SQLText, True, False)
                        ' ExecuteScalar is used only to run the batch; its result is ignored.
                        If SQLText <> "" Then SQLCommand1.ExecuteScalar()
                    Catch ex As SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbCrLf & _
                                        ex.Message & vbCrLf & _
                                        ex.Procedure
                        ' Any server error closes the reader and connection and ends the run,
                        ' leaving LastDeleteTime at the last checkpoint.
                        MySQLReader.Close()
                        conCopyM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        MySQLReader.Close()
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MS SQL Error!" & vbCrLf & _
                                        ex.Message & vbCrLf & _
                                        ex.StackTrace & vbCrLf & _
                                        ex.Source
                        conCopyM_Exec.Close()
                        Exit Sub
                    End Try
                    If _Error Then
                        PCH(_ErrorText, True, False)
                    End If

                    j += 1
                    ' CurrentDate advances only after the row's delete succeeded, so a saved
                    ' checkpoint never passes a row that failed.
                    CurrentDate = RecordField(5)

                    _CountLoadRecords = j
                    System.Windows.Forms.Application.DoEvents()
                Loop
            Catch ex As SqlException
                MySQLReader.Close()
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! 1 Error N " & ex.Number & vbCrLf & _
                                ex.Message & vbCrLf & _
                                ex.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                MySQLReader.Close()
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error! 2 " & vbCrLf & _
                                ex.Message & vbCrLf & _
                                ex.StackTrace & vbCrLf & _
                                ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try
            MySQLReader.Close()
            SQLCommand1.Parameters.Clear()
            ' After a complete pass the delete checkpoint moves to ReceiptTime rather than to the
            ' last row's date, so the next run starts two minutes before this one began.
            SetParamSQL("LastDeleteTime", Format(ReceiptTime, "yyyyMMdd HH:mm:ss"), "   ")
            PCH("Delete " & _CountLoadRecords & " records!", True, False)
            System.Windows.Forms.Application.DoEvents()
            ShowLog()

            PCH("Check record Status = 0", True, False)
            System.Windows.Forms.Application.DoEvents()

            'import Clients
            If Not IsCenter Then
                ' Reads Clients rows updated since LastReceiptTime, using the same date slicing as
                ' above. Comments goes through IFNULL as the text NULL and is turned back into
                ' DBNull for the SQL Server parameter below, so a comment whose text is exactly
                ' NULL ends up the same way.
                MySQLCommand1.CommandText = "SELECT ID, ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, " & _
                                            "City, Street, IndexCode, Fax, Email, Locked, " & _
                                            "IFNULL(Comments, 'NULL') , ModifDate, ClientNum" & _
                                            " FROM Clients" & _
                                            " WHERE UpdateDate > '" & Left(LastReceiptTime, 4) & "-" & Mid(LastReceiptTime, 5, 2) & "-" & Mid(LastReceiptTime, 7) & "'" & _
                                            " ORDER BY ModifDate"
                Try
                    MySQLReader = MySQLCommand1.ExecuteReader
                    RecordCount = MySQLReader.FieldCount
                    ReDim RecordField(RecordCount)
                Catch ex As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & _
                                    "conMySQL ExecuteReader" & vbCrLf & _
                                    ex.Message & vbCrLf & _
                                    ex.StackTrace & vbCrLf & _
                                    ex.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MS SQL Error!" & vbCrLf & _
                                    ex.Message & vbCrLf & _
                                    ex.StackTrace & vbCrLf & _
                                    ex.Source
                    conCopyM_Exec.Close()
                    Exit Sub
                End Try

                ' j restarts at zero, so _CountLoadRecords and the final Updated message report
                ' clients rather than deletes when this branch runs.
                j = 0
                Do While MySQLReader.Read
                    If _terminate Then
                        _terminate = False
                        MySQLReader.Close()
                        MySQLReader = Nothing
                        MySQLCommand1.Cancel()
                        _ErrorText &= "Terminate!"
                        Exit Sub
                    End If

                    For i = 0 To RecordCount - 1
                        RecordField(i) = MySQLReader.GetValue(i)
                    Next i
                    SQLCommand1.Parameters.Clear()
                    SQLCommand1.Parameters.AddWithValue("@ClientName", RecordField(1))
                    SQLCommand1.Parameters.AddWithValue("@ContactPerson", RecordField(3))
                    SQLCommand1.Parameters.AddWithValue("@Mobile", RecordField(4))
                    SQLCommand1.Parameters.AddWithValue("@Telephone", RecordField(5))
                    SQLCommand1.Parameters.AddWithValue("@City", RecordField(6))
                    SQLCommand1.Parameters.AddWithValue("@Street", RecordField(7))
                    SQLCommand1.Parameters.AddWithValue("@IndexCode", RecordField(8))
                    SQLCommand1.Parameters.AddWithValue("@Fax", RecordField(9))
                    SQLCommand1.Parameters.AddWithValue("@Email", RecordField(10))
                    ' IIf evaluates both branches, which does no harm here since both are plain
                    ' values.
                    SQLCommand1.Parameters.AddWithValue("@Comments", IIf(RecordField(12) = "NULL", DBNull.Value, RecordField(12)))
                    SQLCommand1.Parameters.AddWithValue("@ID", RecordField(0))
                    SQLCommand1.Parameters.AddWithValue("@ClientTypeID", RecordField(2))
                    SQLCommand1.Parameters.AddWithValue("@Locked", RecordField(11))
                    SQLCommand1.Parameters.AddWithValue("@ClientNum", RecordField(14))
                    ' ModifDate is sent as text in the yyyyMMdd HH:mm:ss form, which SQL Server reads
                    ' the same way under any language setting.
                    SQLCommand1.Parameters.AddWithValue("@ModifDate", Format(RecordField(13), "yyyyMMdd HH:mm:ss"))

                    ' An upsert keyed on ID: it updates the existing row or inserts one carrying
                    ' the source ID. IDENTITY_INSERT is switched on so the explicit ID can be
                    ' written, keeping client IDs equal on both sides, and switched off again
                    ' within the same batch, since SQL Server allows it on for only one table per
                    ' session.
                    SQLText = "IF EXISTS(SELECT [ID] FROM Clients WHERE [ID] = @ID) " & vbCrLf & _
                              "BEGIN " & vbCrLf & _
                              "SET IDENTITY_INSERT Clients ON " & vbCrLf & _
                              "UPDATE Clients SET ClientName = @ClientName, ClientTypeID = @ClientTypeID" & _
                              ", ContactPerson = @ContactPerson, Mobile = @Mobile" & _
                              ", Telephone = @Telephone, City = @City, Street = @Street" & _
                              ", IndexCode = @IndexCode, Fax = @Fax" & _
                              ", Email = @Email, Locked = @Locked" & _
                              ", Comments = @Comments" & _
                              " " & _
                              ", ClientNum = @ClientNum" & _
                              ", ModifDate = @ModifDate " & _
                              "WHERE [ID] = @ID " & vbCrLf & _
                              "SET IDENTITY_INSERT Clients OFF " & _
                              "END " & vbCrLf & _
                              "ELSE " & vbCrLf & _
                              "BEGIN " & vbCrLf & _
                              "SET IDENTITY_INSERT Clients ON " & vbCrLf & _
                              "INSERT INTO Clients([ID], ClientName, ClientTypeID, ContactPerson, Mobile, Telephone, " & _
                              "City, Street, IndexCode, Fax, Email, Locked, Comments, ClientNum, ModifDate) " & vbCrLf & _
                              "VALUES(@ID, @ClientName, @ClientTypeID" & _
                              ", @ContactPerson, @Mobile, @Telephone" & _
                              ", @City, @Street, @IndexCode" & _
                              ", @Fax, @Email, @Locked" & _
                              ", @Comments" & _
                              ", @ClientNum" & _
                              ", @ModifDate) " & vbCrLf & _
                              "SET IDENTITY_INSERT Clients OFF " & _
                              "END "

                    'SQL выполняем
                    SQLCommand1.CommandText = SQLText

                    Try
                        ' Any failure here closes the reader and the SQL Server connection and
                        ' ends the run; LastReceiptTime is not advanced, so these clients are read
                        ' again next time.
                        SQLCommand1.ExecuteScalar()
                    Catch ex As SqlException
                        MySQLReader.Close()
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MS SQL Error! Error N " & ex.Number & vbCrLf & _
                                        ex.Message & vbCrLf & _
                                        ex.Procedure & vbCrLf & _
                                        SQLText
                        conCopyM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        MySQLReader.Close()
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MS SQL Error!" & vbCrLf & _
                                        ex.Message & vbCrLf & _
                                        ex.StackTrace & vbCrLf & _
                                        ex.Source & vbCrLf & _
                                        SQLText
                        conCopyM_Exec.Close()
                        Exit Sub
                    End Try

                    If _Error Then
                        PCH(_ErrorText, True, False)
                    End If

                    j += 1
                    _CountLoadRecords = j
                    System.Windows.Forms.Application.DoEvents()
                Loop
                MySQLReader.Close()
                SQLCommand1.Parameters.Clear()
                PCH("Receipt Clients " & _CountLoadRecords & " records!", True, False)
                System.Windows.Forms.Application.DoEvents()
                ShowLog()

                PCH("Check record Status = 0", True, False)
                System.Windows.Forms.Application.DoEvents()
            End If

            'Delete old LogUpdate
            Try
                ' Trims LogUpdate rows older than 90 days, at most 1000 per run in ID order, using
                ' MySQL's DELETE with ORDER BY and LIMIT; a large backlog is therefore removed
                ' over several runs. RecordCount is reused to hold the affected row count.
                MySQLCommand1.CommandText = "DELETE FROM LogUpdate" & _
                                        " WHERE UpdateDate < '" & Format(DateAdd(DateInterval.Day, -90, Now), "yyyy-MM-dd HH:mm:ss") & "'" & _
                                        " ORDER BY ID LIMIT 1000"
                RecordCount = MySQLCommand1.ExecuteNonQuery()
                PCH("Delete old Web LogUpdate :" & RecordCount, True, False)
            Catch ex As MySqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & _
                                "conMySQL ExecuteReader" & vbCrLf & _
                                ex.Message & vbCrLf & _
                                ex.StackTrace & vbCrLf & _
                                ex.Source
                Exit Sub
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MS SQL Error!" & vbCrLf & _
                                ex.Message & vbCrLf & _
                                ex.StackTrace & vbCrLf & _
                                ex.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try
            ' LastReceiptTime advances only after every stage has finished, so a run that exits
            ' early reads the same client rows again next time.
            MySQLReader = Nothing

            'Запись в SET процедурную переменную ReceiptTime
            SetParamSQL("LastReceiptTime", Format(ReceiptTime, "yyyyMMdd HH:mm:ss"), "   ")
            ReturnCode -= 1000
            ' _CountLoadRecords holds the delete count when IsCenter is set and the client count
            ' otherwise.
            PCH("Updated " & _CountLoadRecords & " records!", True, False)
            System.Windows.Forms.Application.DoEvents()
            ShowLog()

            If _ErrorText <> "" Then
                PCH(_ErrorText, True, False)
            End If

            _Error = False
            If _Error Then
                ConnectMySQL()
            End If
        End If
    End Sub

End Class
End Namespace
