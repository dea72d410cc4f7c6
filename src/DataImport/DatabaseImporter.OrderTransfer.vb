Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Copies one order from SQL Server to MySQL: first the Orders row, then the OrderDatas row.
    ''' Each row is read as one ready-made VALUES list and written with REPLACE INTO. Only the
    ''' initialization check throws. Every later failure sets _Error, appends a timestamped entry to
    ''' _ErrorText, closes the connections opened so far and returns early.
    ''' </summary>
    Public Sub SendTransfer(ByVal OrderID As Integer, ByVal ModifDate As Date)
        Dim conMySqlDet As New MySqlConnection
        Dim mCommand As New MySqlCommand
        Dim oRecId As Object
        ' _ErrorText is cleared at entry, so it holds only this call's messages; _Error is cleared
        ' only after the initialization check has passed.
        _ErrorText = ""
        If _Initialize = False Then
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Initialization failed!"
            Throw New Exception("Initialization failed!")
        End If

        _Error = False

        PCH("Start send transfer!", True)
        ' DoEvents lets the form repaint the log line before the blocking database work starts.
        Windows.Forms.Application.DoEvents()
        ShowLog()

        ' The counter is zeroed here and not changed again in this method.
        _CountLoadRecords = 0

        Try
            ' The MySQL target is opened first, so if it cannot be reached nothing has been read
            ' from SQL Server yet.
            conMySqlDet.ConnectionString = MySQL_ConnectionString
            conMySqlDet.Open()
            mCommand.Connection = conMySqlDet
            mCommand.CommandType = CommandType.Text
        Catch myerror As MySqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conMySqlDet.Open" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source

            Exit Sub
        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbNewLine _
                    & myerror.Message & vbNewLine _
                    & myerror.StackTrace & vbNewLine _
                    & myerror.Source
            conCopyM_Exec.Close()
            Exit Sub
        End Try

        Dim myCommand As New SqlCommand
        Dim conDM_DR As New SqlConnection
        ' Reads go through their own connection built from conCopyM_Exec's connection string, so
        ' the commands below never run on the shared connection itself.
        conDM_DR.ConnectionString = conCopyM_Exec.ConnectionString
        _Error = False
        Try
            If conDM_DR IsNot Nothing Then If conDM_DR.State = ConnectionState.Open Then conDM_DR.Close()
            conDM_DR.Open()
        Catch myerror As SqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conDM_DR.Open()" & vbNewLine _
                & "Error N " & myerror.Number & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.Procedure
            conMySqlDet.Close()
            Exit Sub

        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conDM_DR.Open()" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conMySqlDet.Close()
            Exit Sub

        End Try

        If _Error Then Exit Sub

        myCommand.Connection = conDM_DR
        myCommand.CommandType = CommandType.Text

        Try
            ' SQL Server builds the whole MySQL VALUES list as a single string. Numbers become
            ' text, and NULL CustomerID, ArchitectID or AlternateID become the bare word NULL.
            ' Sent is converted with style 120 (yyyy-mm-dd hh:mi:ss) and quoted. AlternateID is
            ' quoted with its single quotes doubled. Bit columns come out as 1 or 0, and the
            ' caller's ModifDate is appended quoted. For example, ID 7 with no customer and
            ' architect 3 starts as 7,NULL,3, and so on. The order must match the REPLACE INTO
            ' column list below.
            myCommand.CommandText = "SELECT     CAST(Orders.ID AS nvarchar(50)) + ',' + CASE WHEN Orders.CustomerID IS NULL THEN 'NULL' ELSE CAST(Orders.CustomerID as nvarchar(50)) END + ',' +CASE WHEN Orders.ArchitectID IS NULL THEN 'NULL' ELSE CAST(Orders.ArchitectID as nvarchar(50)) END + ',' +'''' + CONVERT(nvarchar(50), Orders.Sent, 120) + '''' + ',' +CAST(Orders.ProjectID AS nvarchar(50)) + ',' + CAST(Orders.IsBindedToCustomer AS nvarchar(5)) + ',' + CASE WHEN Orders.AlternateID IS NULL THEN 'NULL' ELSE  '''' + REPLACE(Orders.AlternateID, '''', '''''') + '''' END + ',' + CAST(Orders.IsPrinted AS nvarchar(5)) + ',' + CAST(Orders.BranchID AS nvarchar(50)) + ',' + '''" & Format(ModifDate, "yyyy-MM-dd HH:mm:ss") & "''' + ',' + CAST(Orders.IsResent AS nvarchar(50)) FROM Orders WHERE Orders.ID = " & OrderID
            ' ExecuteScalar returns the first column of the first row, which is that single
            ' concatenated string.
            oRecId = myCommand.ExecuteScalar
        Catch myerror As SqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & myerror.Number & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.Procedure
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub

        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub

        End Try

        Try
            ' REPLACE INTO deletes any row with the same key before inserting, so sending the same
            ' order again overwrites it instead of failing on a duplicate key.
            mCommand.CommandText = "REPLACE INTO Orders (  ID, CustomerID, ArchitectID, Sent, ProjectID, IsBindedToCustomer, AlternateID, IsPrinted, BranchID, ModifDate, IsResent) " & vbNewLine & _
                                   "VALUES (" & oRecId & ") "
            ' MySQL string literals treat backslash as an escape by default, so every backslash in
            ' the statement is doubled. For example, a stored C:\x is sent as 'C:\\x' and saved as
            ' C:\x. Quotes were already doubled on the SQL Server side, so this is the only
            ' escaping added here.
            mCommand.CommandText = Replace(mCommand.CommandText, "\", "\\")
            mCommand.ExecuteNonQuery()
        Catch myerror As MySqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conMySqlDet.Open" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub
        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbNewLine _
                    & myerror.Message & vbNewLine _
                    & myerror.StackTrace & vbNewLine _
                    & myerror.Source
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub

        End Try
        Try

            ' Same technique for OrderDatas: ID is left bare, each text column is quoted with its
            ' single quotes doubled, and ModifDate comes last. The order matches the REPLACE INTO
            ' column list below. oRecId is reused for this second row.
            myCommand.CommandText = "SELECT CAST(OrderDatas.ID AS nvarchar(50)) + ',' + '''' + REPLACE(OrderDatas.Address, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.Owner, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.Telephone, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.Client, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.Project, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.Email, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.Payment, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.PaymentAddr, '''', '''''') + '''' + ',' + '''' + REPLACE(OrderDatas.PaymentPhone, '''', '''''') + '''' + ',' + '''" & Format(ModifDate, "yyyy-MM-dd HH:mm:ss") & "'''  FROM OrderDatas WHERE OrderDatas.ID =" & OrderID
            oRecId = myCommand.ExecuteScalar
        Catch myerror As SqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & myerror.Number & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.Procedure
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub

        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub

        End Try

        Try
            ' This runs only after the Orders row was written, because every earlier failure has
            ' already exited.
            mCommand.CommandText = "REPLACE INTO OrderDatas (ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone, ModifDate) " & vbNewLine & _
                                   "VALUES (" & oRecId & ") "
            mCommand.CommandText = Replace(mCommand.CommandText, "\", "\\")
            mCommand.ExecuteNonQuery()
        Catch myerror As MySqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conMySqlDet.Open" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub
        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbNewLine _
                    & myerror.Message & vbNewLine _
                    & myerror.StackTrace & vbNewLine _
                    & myerror.Source
            conDM_DR.Close()
            conMySqlDet.Close()
            Exit Sub

        End Try
        ' On the normal path both private connections are closed; the shared conCopyM_Exec is left
        ' as it was.
        conDM_DR.Close()
        conDM_DR = Nothing
        conMySqlDet.Close()
        If _ErrorText <> "" Then PCH(_ErrorText, True)
        Windows.Forms.Application.DoEvents()
        ShowLog()

    End Sub

    ''' <summary>
    ''' Copies one order from the MySQL table TblBlanks into the SQL Server tables Orders and
    ''' OrderDatas, unless SQL Server already has an Orders row with that ID. Failures set _Error
    ''' and append to _ErrorText instead of throwing.
    ''' </summary>
    Private Function ImportOrder(ByVal OrderID As Integer) As Boolean
        Dim conMySqlDet As New MySqlConnection
        Dim mCommand As New MySqlCommand
        Dim myRead As MySqlDataReader
        ImportOrder = False

        Dim myCommand As New SqlCommand
        Dim conDM_DR As New SqlConnection
        conDM_DR.ConnectionString = conCopyM_Exec.ConnectionString
        _Error = False
        Try
            If conDM_DR IsNot Nothing Then If conDM_DR.State = ConnectionState.Open Then conDM_DR.Close()
            conDM_DR.Open()

            myCommand.Connection = conDM_DR
            myCommand.CommandType = CommandType.Text
            ' The existence check runs before MySQL is opened, so an order already present on SQL
            ' Server costs no MySQL round trip; the function returns at once.
            myCommand.CommandText = "IF EXISTS (SELECT ID FROM Orders WHERE ID = " & OrderID & ") SELECT 1 ELSE SELECT 0"
            If CInt(myCommand.ExecuteScalar) = 1 Then
                conDM_DR.Close()
                Exit Function
            End If
        Catch myerror As SqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conDM_DR.Open()" & vbNewLine _
                & "Error N " & myerror.Number & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.Procedure
            conDM_DR.Close()
            Exit Function

        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conDM_DR.Open()" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conDM_DR.Close()
            Exit Function

        End Try

        If _Error Then Exit Function

        Try
            conMySqlDet.ConnectionString = MySQL_ConnectionString
            conMySqlDet.Open()
            mCommand.Connection = conMySqlDet
            mCommand.CommandType = CommandType.Text
            ' Columns are read by ordinal below, so this order must stay fixed: 0 Id, 1 BranchId,
            ' 2 to 11 the text fields ending with RequestType, 12 Sent and 13 AlternateID.
            mCommand.CommandText = "SELECT Id, BranchId, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone, RequestType, Sent, AlternateID, IsAlternate FROM TblBlanks WHERE ID = " & OrderID


            myRead = mCommand.ExecuteReader


            ' Only the first matching row is used. If there is none, the order is only logged as
            ' not found and nothing is written.
            If myRead.Read Then
                ' IDENTITY_INSERT is switched on around the insert so the MySQL ID is kept as
                ' Orders.ID, and it is switched off again in the same batch. Sent uses the
                ' unseparated yyyyMMdd form, which SQL Server parses the same under any language
                ' setting. ProjectID and the flag columns all start at 0. AlternateID passes
                ' through ConvertHebToUni before its quotes are doubled.
                Dim sqlOrder As String = "IF NOT EXISTS (SELECT * FROM Orders WHERE ID=" & myRead.GetValue(0) & ") " & _
                                         "SET IDENTITY_INSERT Orders ON " & _
                                         "INSERT INTO Orders (ID, Sent, ProjectID, IsBindedToCustomer, AlternateID, IsPrinted, BranchID, IsResent, ShowAlways) " & _
                                         "VALUES(" & myRead.GetValue(0) & ", " & _
                                         "'" & Format(myRead.GetValue(12), "yyyyMMdd HH:mm:ss") & "', " & _
                                         "0" & ", " & _
                                         "0" & ", " & _
                                         "'" & Replace(ConvertHebToUni(myRead.GetValue(13)), "'", "''") & "', " & _
                                         "0" & ", " & _
                                         "" & myRead.GetValue(1) & ", " & _
                                         "0" & ", " & _
                                         "0) " & _
                                         "SET IDENTITY_INSERT Orders OFF "

                ' OrderDatas gets the same ID plus the ten text fields, each passed through
                ' ConvertHebToUni and quoted with single quotes doubled. The IF NOT EXISTS guards
                ' this single INSERT.
                Dim sqlOrderData As String = "IF NOT EXISTS (SELECT * FROM OrderDatas WHERE ID=" & OrderID & ") " & _
                                 "INSERT INTO OrderDatas(ID, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone, RequestType) " & _
                                 "VALUES(" & myRead.GetValue(0) & ", " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(2)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(3)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(4)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(5)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(6)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(7)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(8)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(9)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(10)), "'", "''") & "', " & _
                                 "'" & Replace(ConvertHebToUni(myRead.GetValue(11)), "'", "''") & "') "

                myCommand.CommandText = sqlOrder
                ' The Orders batch runs before OrderDatas. ExecuteScalar is used only to execute
                ' the batch; its result is ignored.
                myCommand.ExecuteScalar()

                myCommand.CommandText = sqlOrderData
                myCommand.ExecuteScalar()

                PCH("Add OrderID:" & OrderID, True)
            Else
                PCH("Not found on Web OrderID:" & OrderID, True)

            End If

            myRead.Close()
            conMySqlDet.Close()
            conDM_DR.Close()
            Windows.Forms.Application.DoEvents()

        Catch myerror As MySqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine _
                & "conMySqlDet.Open" & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.StackTrace & vbNewLine _
                & myerror.Source
            conMySqlDet.Close()
            conDM_DR.Close()

        Catch myerror As SqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            ' The SqlException entry includes myCommand.CommandText, so the log shows which
            ' statement failed: the existence check, the Orders batch or the OrderDatas insert.
            _ErrorText &= "Error! Error N " & myerror.Number & vbNewLine _
                & myerror.Message & vbNewLine _
                & myerror.Procedure & vbNewLine _
                & myCommand.CommandText
            conMySqlDet.Close()
            conDM_DR.Close()

        Catch myerror As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MS SQL Error!" & vbNewLine _
                    & myerror.Message & vbNewLine _
                    & myerror.StackTrace & vbNewLine _
                    & myerror.Source
            conMySqlDet.Close()
            conDM_DR.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the string one character at a time. Every code from 129 through 255 is raised by
    ''' 1264; all other codes pass through unchanged. For example, code 200 becomes 1464, while 65,
    ''' 128 and 256 stay as they are. An empty string returns empty.
    ''' </summary>
    Private Function ConvertHebToUni(ByVal Heb As String) As String
        Dim i As Integer, Char_Number As Integer
        ConvertHebToUni = ""
        For i = 1 To Len(Heb)
            Char_Number = AscW(Mid(Heb, i, 1))
            ConvertHebToUni = ConvertHebToUni & ChrW(IIf(Char_Number > 128 And Char_Number < 256, Char_Number + 1264, Char_Number))
        Next i
    End Function

End Class
End Namespace
