' Copies a single order from MySQL into SQL Server. ReceiptTransfer opens its own MySQL connection
' and reads the Orders row with the given ID. It writes that row through SQLCommand1 as one
' update-or-insert batch, then repeats the read and write for the OrderDatas row with the same ID.
' Progress and failures flow through the shared _ErrorText and _Error fields and are handed to
' PCH, and any failure appends details and leaves early. Between rows the code yields to the
' Windows Forms message pump, and a _terminate flag set at that point stops the transfer before
' the next row.
Imports MySql.Data.MySqlClient

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Requires _Initialize to be True, otherwise it records the failure and throws, the only path
    ''' that raises to the caller. Every other failure returns quietly with _Error True and
    ''' timestamped details in _ErrorText. A terminate request returns with "Terminate!" appended
    ''' and _Error still False. A normal run ends with _Error False.
    ''' </summary>
    Sub ReceiptTransfer(OrderID As Integer)

        Dim conMySqlDet As New MySql.Data.MySqlClient.MySqlConnection
        Dim cmdMySQL As New MySql.Data.MySqlClient.MySqlCommand
        Dim rdMySQL As MySql.Data.MySqlClient.MySqlDataReader
        Dim FieldCount As Integer
        ' i counts rows written for the current table, and j indexes the columns of the current
        ' row.
        Dim i, j As Long
        ' Holds one reader row and is resized after each query to match that query's column count.
        Dim Data() As Object
        ' Keeps the T-SQL batch text so it can be appended to _ErrorText when the write fails.
        Dim n As String

        ' Cleared first so the final check at the end reports only messages raised during this
        ' call.
        _ErrorText = ""

        If _Initialize = False Then
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Initialization failed!"
            Throw New Exception("Initialization failed!")
        End If

        n = ""
        ' Cleared so that each later check of _Error reflects only this call.
        _Error = False

        PCH("Start transfer!", True, False)
        ' Lets the form process pending messages so the start message can appear before the
        ' blocking connect.
        System.Windows.Forms.Application.DoEvents()
        ShowLog()

        ' The second argument uses the same yyyyMMdd HH:mm:ss layout that @Sent is formatted with
        ' below.
        LastTransferReceipt = GetParamSQL("LastTransferReceipt", "20000101 00:00:00", False, "")


        ' Holds the number of rows written for the table being copied and is updated after each
        ' row.
        _CountLoadRecords = 0

        'Документы
        Try
            conMySqlDet.ConnectionString = MySQL_ConnectionString
            conMySqlDet.Open()
            cmdMySQL.Connection = conMySqlDet
            cmdMySQL.CommandType = CommandType.Text


        Catch ex As MySql.Data.MySqlClient.MySqlException

            ' A failed open records the details and returns without throwing.
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbNewLine
            _ErrorText = _ErrorText & "conMySqlDet.Open" & vbNewLine
            _ErrorText = _ErrorText & ex.Message & vbNewLine
            _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
            _ErrorText = _ErrorText & ex.Source
            Exit Sub

        Catch ex As Exception

            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "MS SQL Error!" & vbNewLine
            _ErrorText = _ErrorText & ex.Message & vbNewLine
            _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
            _ErrorText = _ErrorText & ex.Source
            conCopyM_Exec.Close()
            Exit Sub
        End Try

        ' Falls back to ConnectMySQL when the first open did not leave the connection open. _Error
        ' is cleared first, so only a failure reported by ConnectMySQL ends the method here.
        If conMySqlDet Is Nothing OrElse conMySqlDet.State <> ConnectionState.Open Then
            _Error = False
            ConnectMySQL()
            If _Error Then
                Exit Sub
            End If
        End If

        ' IFNULL turns missing CustomerID, ArchitectID and AlternateID values into the text
        ' 'NULL', and the two IDs are cast to char, so all three arrive as strings. NullIfText
        ' reverses this before the write. Column positions become Data indexes 0 to 10.
        cmdMySQL.CommandText = "SELECT ID, CAST(IFNULL(CustomerID, 'NULL') AS char(20))," & _
                " CAST(IFNULL(ArchitectID, 'NULL') AS char(20)), Sent, ProjectID," & _
                " IsBindedToCustomer,IFNULL(AlternateID, 'NULL'), IsPrinted, BranchID, ModifDate, IsResent" & _
                " FROM Orders" & _
                " WHERE ID = " & OrderID

        Try

            rdMySQL = cmdMySQL.ExecuteReader()

            FieldCount = rdMySQL.FieldCount
            ' ReDim takes the upper bound, so 11 columns give slots 0 to 11 and the copy loop
            ' fills 0 to 10.
            ReDim Data(FieldCount)

        Catch ex As MySql.Data.MySqlClient.MySqlException

            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbNewLine
            _ErrorText = _ErrorText & "conMySQL ExecuteReader" & vbNewLine
            _ErrorText = _ErrorText & ex.Message & vbNewLine
            _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
            _ErrorText = _ErrorText & ex.Source

            conMySqlDet.Close()

            conCopyM_Exec.Close()

            Exit Sub

        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "MS SQL Error!" & vbNewLine
            _ErrorText = _ErrorText & ex.Message & vbNewLine
            _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
            _ErrorText = _ErrorText & ex.Source

            conMySqlDet.Close()

            conCopyM_Exec.Close()

            Exit Sub

        End Try

        i = 0
        ' Runs once per row matching the ID. With no match, nothing is written and i stays 0.
        Do While rdMySQL.Read

            ' Checked before each row, so rows already written stay written. The flag is reset so
            ' the next call starts clean.
            If _terminate = True Then
                _terminate = False
                rdMySQL.Close()
                rdMySQL = Nothing

                conMySqlDet.Close()

                conCopyM_Exec.Close()

                cmdMySQL.Cancel()

                _ErrorText = _ErrorText & "Terminate!"

                Exit Sub

            End If

            ' Copies values by position. Database nulls stay as DBNull in Data.
            For j = 0 To FieldCount - 1
                Data(j) = rdMySQL.GetValue(j)
            Next


            Try

                ' One batch either updates the existing ID or inserts it. The insert keeps the
                ' MySQL ID, which needs IDENTITY_INSERT switched on around it and off again
                ' afterwards. IsResent is set to 1 in both branches instead of being copied.
                n = "IF EXISTS(SELECT [ID] FROM Orders WHERE [ID] = @ID) " & vbNewLine
                n = n & "UPDATE Orders SET CustomerID = @CustomerID" & _
                    ", ArchitectID = @ArchitectID" & _
                    ", Sent = @Sent, ProjectID = @ProjectID" & _
                    ", IsBindedToCustomer = @IsBindedToCustomer" & _
                    ", AlternateID = @AlternateID" & _
                    ", IsPrinted = @IsPrinted" & _
                    ", BranchID = @BranchID" & _
                    ", IsResent = 1" & _
                    " WHERE [ID] = @ID " & vbNewLine & _
                    "ELSE " & vbNewLine & _
                    "BEGIN " & vbNewLine & _
                    "SET IDENTITY_INSERT Orders ON " & _
                    "INSERT INTO Orders(ID, CustomerID, ArchitectID, Sent, ProjectID, IsBindedToCustomer," & _
                    "AlternateID, IsPrinted, BranchID, IsResent) " & vbNewLine & _
                    "VALUES(@ID, @CustomerID, @ArchitectID, @Sent" & _
                        ", @ProjectID, @IsBindedToCustomer, @AlternateID, @IsPrinted" & _
                        ", @BranchID, 1)" & vbNewLine & _
                    "SET IDENTITY_INSERT Orders OFF " & vbNewLine & _
                    "END "

                SQLCommand1.CommandText = n
                SQLCommand1.Parameters.Clear()
                ' For example, a CustomerID read as 'NULL' is bound as DBNull, and one read as '
                ' 42 ' is bound as '42'.
                SQLCommand1.Parameters.AddWithValue("@ID", Data(0))
                SQLCommand1.Parameters.AddWithValue("@CustomerID", NullIfText(Data(1)))
                SQLCommand1.Parameters.AddWithValue("@ArchitectID", NullIfText(Data(2)))
                ' Sent is passed as text in yyyyMMdd HH:mm:ss layout rather than as a date value.
                SQLCommand1.Parameters.AddWithValue("@Sent", Format(Data(3), "yyyyMMdd HH:mm:ss"))
                SQLCommand1.Parameters.AddWithValue("@ProjectID", Data(4))
                SQLCommand1.Parameters.AddWithValue("@IsBindedToCustomer", Data(5))
                SQLCommand1.Parameters.AddWithValue("@AlternateID", NullIfText(Data(6)))
                SQLCommand1.Parameters.AddWithValue("@IsPrinted", Data(7))
                SQLCommand1.Parameters.AddWithValue("@BranchID", Data(8))
                ' Runs the whole batch. The scalar result is not used.
                SQLCommand1.ExecuteScalar()
                SQLCommand1.Parameters.Clear()

            Catch ex As SqlClient.SqlException

                ' Records the SQL Server error number and procedure, plus the batch text n, so the
                ' failing statement appears in the log.
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MS SQL Error! Error N " & ex.Number & vbNewLine
                _ErrorText = _ErrorText & ex.Message & vbNewLine
                _ErrorText = _ErrorText & ex.Procedure & vbNewLine
                _ErrorText = _ErrorText & n

                rdMySQL.Close()

                conMySqlDet.Close()

                conCopyM_Exec.Close()

                Exit Sub

            Catch ex As Exception

                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MS SQL Error!" & vbNewLine
                _ErrorText = _ErrorText & ex.Message & vbNewLine
                _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
                _ErrorText = _ErrorText & ex.Source & vbNewLine
                _ErrorText = _ErrorText & n

                rdMySQL.Close()

                conMySqlDet.Close()

                conCopyM_Exec.Close()

                Exit Sub

            End Try

            ' Passes any error text collected for this row to PCH.
            If _Error = True Then
                PCH(_ErrorText, True, False)
            End If

            i = i + 1
            _CountLoadRecords = i
            ' Yielding here gives code on the UI thread a chance to set _terminate before the next
            ' row.
            System.Windows.Forms.Application.DoEvents()

        Loop

        ' Closed before cmdMySQL is reused on the same connection, because a MySQL connection
        ' cannot run a new command while a reader is open.
        rdMySQL.Close()

        PCH("Transfert Orders (Down) " & _CountLoadRecords & " records!", True, False)
        System.Windows.Forms.Application.DoEvents()
        ShowLog()

        System.Windows.Forms.Application.DoEvents()

        ' === Table OrderDatas

        cmdMySQL.CommandText = "SELECT ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr," & _
            " PaymentPhone, ModifDate" & _
            " FROM OrderDatas" & _
            " WHERE ID = " & OrderID

        ' The OrderDatas query set just above reuses cmdMySQL and conMySqlDet. It has no IFNULL,
        ' so nulls arrive as DBNull.
        Try

            rdMySQL = cmdMySQL.ExecuteReader()

            FieldCount = rdMySQL.FieldCount
            ' Resized for this query's columns, for example 11 columns give slots 0 to 11.
            ReDim Data(FieldCount)

        Catch ex As MySql.Data.MySqlClient.MySqlException

            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbNewLine
            _ErrorText = _ErrorText & "conMySQL ExecuteReader" & vbNewLine
            _ErrorText = _ErrorText & ex.Message & vbNewLine
            _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
            _ErrorText = _ErrorText & ex.Source

            rdMySQL.Close()

            conMySqlDet.Close()

            conCopyM_Exec.Close()

            Exit Sub

        Catch ex As Exception

            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "MS SQL Error!" & vbNewLine
            _ErrorText = _ErrorText & ex.Message & vbNewLine
            _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
            _ErrorText = _ErrorText & ex.Source

            rdMySQL.Close()

            conMySqlDet.Close()

            conCopyM_Exec.Close()

            Exit Sub

        End Try


        i = 0
        ' Same per-row pattern as the Orders loop: check for termination, copy the row, write it,
        ' then count it.
        Do While rdMySQL.Read

            If _terminate = True Then
                _terminate = False
                rdMySQL.Close()
                rdMySQL = Nothing

                conMySqlDet.Close()

                conCopyM_Exec.Close()

                cmdMySQL.Cancel()

                _ErrorText = _ErrorText & "Terminate!"

                Exit Sub

            End If

            ' Fills Data from position 0, matching the SELECT order from ID through ModifDate.
            For j = 0 To FieldCount - 1
                Data(j) = rdMySQL.GetValue(j)
            Next

            ' Same update-or-insert shape as Orders, but the insert has no IDENTITY_INSERT around
            ' it.
            n = "IF EXISTS(SELECT [ID] FROM OrderDatas WHERE [ID] = @ID) " & vbNewLine
            n = n & "UPDATE OrderDatas SET Address = @Address" & _
            ", Owner = @Owner" & _
            ", Telephone = @Telephone" & _
            ", Client = @Client" & _
            ", Project = @Project" & _
            ", Email = @Email" & _
            ", Payment = @Payment" & _
            ", PaymentAddr = @PaymentAddr" & _
            ", PaymentPhone = @PaymentPhone" & _
            " WHERE [ID] = @ID " & vbNewLine & _
            "ELSE " & vbNewLine & _
            "BEGIN " & vbNewLine & _
            "INSERT INTO OrderDatas(ID, Address, Owner, Telephone, Client, Project, Email, Payment," & _
            "PaymentAddr, PaymentPhone) " & vbNewLine & _
            "VALUES(@ID, @Address, @Owner, @Telephone, @Client, @Project, @Email, @Payment, @PaymentAddr, @PaymentPhone)" & vbNewLine & _
            "END "
            SQLCommand1.CommandText = n
            SQLCommand1.Parameters.Clear()
            ' Values are bound as read, without NullIfText, so text keeps its spaces and DBNull
            ' stays DBNull.
            SQLCommand1.Parameters.AddWithValue("@ID", Data(0))
            SQLCommand1.Parameters.AddWithValue("@Address", Data(1))
            SQLCommand1.Parameters.AddWithValue("@Owner", Data(2))
            SQLCommand1.Parameters.AddWithValue("@Telephone", Data(3))
            SQLCommand1.Parameters.AddWithValue("@Client", Data(4))
            SQLCommand1.Parameters.AddWithValue("@Project", Data(5))
            SQLCommand1.Parameters.AddWithValue("@Email", Data(6))
            SQLCommand1.Parameters.AddWithValue("@Payment", Data(7))
            SQLCommand1.Parameters.AddWithValue("@PaymentAddr", Data(8))
            SQLCommand1.Parameters.AddWithValue("@PaymentPhone", Data(9))
            ' Unlike the Orders loop, only the execution and the parameter clearing sit inside
            ' this Try.
            Try
                SQLCommand1.ExecuteScalar()
                SQLCommand1.Parameters.Clear()
            Catch ex As SqlClient.SqlException
                ' Records the error number, the procedure and the batch text, then closes
                ' everything and returns.
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MS SSL Error! Error N " & ex.Number & vbNewLine
                _ErrorText = _ErrorText & ex.Message & vbNewLine
                _ErrorText = _ErrorText & ex.Procedure & vbNewLine
                _ErrorText = _ErrorText & n

                rdMySQL.Close()

                conMySqlDet.Close()

                conCopyM_Exec.Close()

                Exit Sub

            Catch ex As Exception
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MS SQL Error!" & vbNewLine
                _ErrorText = _ErrorText & ex.Message & vbNewLine
                _ErrorText = _ErrorText & ex.StackTrace & vbNewLine
                _ErrorText = _ErrorText & ex.Source & vbNewLine
                _ErrorText = _ErrorText & n

                rdMySQL.Close()

                conMySqlDet.Close()

                conCopyM_Exec.Close()

                Exit Sub

            End Try

            If _Error = True Then
                PCH(_ErrorText, True, False)
            End If

            i = i + 1
            ' Updated after each successful write, so the log line below reports the rows copied
            ' for this table.
            _CountLoadRecords = i
            System.Windows.Forms.Application.DoEvents()

        Loop

        rdMySQL.Close()

        PCH("Transfert OrderDatas (Down) " & _CountLoadRecords & " records!", True, False)
        System.Windows.Forms.Application.DoEvents()
        ShowLog()

        System.Windows.Forms.Application.DoEvents()
        ' On the normal path the connection is closed and released here. Each early exit above
        ' closes it itself.
        conMySqlDet.Close()
        conMySqlDet = Nothing
        cmdMySQL.Dispose()
        rdMySQL = Nothing

        System.Windows.Forms.Application.DoEvents()
        ShowLog()

        ' Passes everything collected in _ErrorText to PCH once more before returning.
        If _ErrorText <> "" Then
            PCH(_ErrorText, True, False)
        End If

        ' Cleared so a run that reaches this point leaves _Error False.
        _Error = False


    End Sub

    ''' <summary>
    ''' Returns DBNull.Value for Nothing, for DBNull, or for text that trims to exactly "NULL"; the
    ''' check is case-sensitive, so "null" is kept. Anything else comes back as a trimmed string,
    ''' for example " 42 " becomes "42" and "NULL " becomes DBNull. Numbers are also returned as
    ''' strings because of CStr.
    ''' </summary>
    Private Shared Function NullIfText(value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value).Trim() = "NULL" Then
            Return DBNull.Value
        End If
        Return CStr(value).Trim()
    End Function

End Class
End Namespace
