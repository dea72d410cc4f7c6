Imports SyncDM.Win32API
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Data.SqlClient

Namespace DataImport
Partial Public Class DatabaseImporter

#Region "Везколько устаревшая функция для устаревшего веб сервера на 2013 год "
    ''' <summary>
    ''' Brings files in the application folder up to the versions on an FTP server. It records the
    ''' version of every local file, then lists remote files matching *_*.*. A remote file is
    ''' downloaded when no local file shares its name and extension, or when its version number is
    ''' higher. The check is skipped entirely for the base names copydata and braleren_cm, and files
    ''' named SyncDM or LoaderDM are never downloaded.
    ''' </summary>
    Public Sub CheckNewVersionOther_old()
        If LCase(MyBaseName) = "copydata" Or LCase(MyBaseName) = "braleren_cm" Then Exit Sub
        Dim currdir As String = My.Application.Info.DirectoryPath
        Try
            PCH("Check new version for other files!")
            ' ReturnCode carries an extra 10 while the check runs. It is taken back only after the
            ' loop completes, so an exception leaves it raised.
            ReturnCode += 10


            Dim i, j, Ctrl As Integer
            Dim FoundOldVers As Boolean
            Dim FilesDisk As String() = System.IO.Directory.GetFiles(currdir, "*.*")
            Array.Sort(FilesDisk)
            ' Index 0 stays empty and entries start at 1, which is why the comparison loop below
            ' runs j from 1 to UBound.
            Dim FilesDiskInfo(0) As FI

            For i = 0 To FilesDisk.Length - 1
                ReDim Preserve FilesDiskInfo(i + 1)
                FilesDiskInfo(i + 1) = GetFileVersionInfo(FilesDisk(i))
                System.Windows.Forms.Application.DoEvents()

                ' Local exe and dll files without a parsed version fall back to
                ' CommonNET.GetFileVersionToLong as text, so the CLng comparison below has a
                ' number to work with.
                If Not (FilesDiskInfo(i + 1).Name Like "SyncDM" Or FilesDiskInfo(i + 1).Name Like "LoaderDM") Then
                    If FilesDiskInfo(i + 1).Extension = "exe" Or FilesDiskInfo(i + 1).Extension = "dll" Then
                        If FilesDiskInfo(i + 1).Version = "" Then
                            FilesDiskInfo(i + 1).Version = CommonNET.GetFileVersionToLong(FilesDisk(i)).ToString
                        End If
                    End If
                End If
            Next

            Try
                ' A login-then-close with every exception swallowed, so an earlier session cannot
                ' stop the check before the connection settings below are applied.
                If objFTP.Login() Then objFTP.CloseConnection()
            Catch ex As Exception
            End Try
            objFTP.RemoteHostFTPServer = "updates.example"
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePath = "../sync_ftp2/updates.example/htdocs/software/SyncDM"
            objFTP.RemotePort = 21

            ' Remote names are parsed by GetFileVersionInfo the same way as the local paths.
            objFTP.FilesFTP = objFTP.GetFtpFileList("*_*.*")

            '' сравниваем файлы машины с фалами сайте, файла дожны быть одной версии
            Ctrl = 0
            Dim FilesDiskInfo_Copy(0) As FI

            For i = 0 To objFTP.FilesFTP.Length - 1
                ' Only names longer than 13 characters without path separators are considered. A
                ' name that already exists locally under that exact remote name is skipped, so a
                ' file fetched on one run is not fetched again on the next.
                If objFTP.FilesFTP(i).Length > 13 AndAlso InStr(objFTP.FilesFTP(i), "/") = 0 AndAlso InStr(objFTP.FilesFTP(i), "\") = 0 Then
                    If Not System.IO.File.Exists(currdir & "\" & objFTP.FilesFTP(i)) Then
                        Ctrl += 1
                        ReDim Preserve FilesDiskInfo_Copy(Ctrl)
                        FilesDiskInfo_Copy(Ctrl) = GetFileVersionInfo(objFTP.FilesFTP(i))
                        ' Ctrl is undone and the array shrunk, dropping the entry just added.
                        If FilesDiskInfo_Copy(Ctrl).Name Like "SyncDM" OrElse FilesDiskInfo_Copy(Ctrl).Name Like "LoaderDM" Then
                            Ctrl -= 1
                            ReDim Preserve FilesDiskInfo_Copy(Ctrl)
                        Else
                            FoundOldVers = False
                            For j = 1 To UBound(FilesDiskInfo)
                                ' Every local file with the same name and extension is compared.
                                ' CLng needs both versions to be numeric; a non-numeric version
                                ' throws, and the catch below ends the whole check.
                                If FilesDiskInfo_Copy(Ctrl).Name Like FilesDiskInfo(j).Name And FilesDiskInfo_Copy(Ctrl).Extension Like FilesDiskInfo(j).Extension Then
                                    FoundOldVers = True
                                    ''' файл есть на случае надо сравнить
                                    If CLng(FilesDiskInfo_Copy(Ctrl).Version) > CLng(FilesDiskInfo(j).Version) Then
                                        PCH("Start download: " & objFTP.FilesFTP(i))
                                        objFTP.DownloadFile(objFTP.FilesFTP(i), currdir & "\" & objFTP.FilesFTP(i))
                                        System.Windows.Forms.Application.DoEvents()
                                        If System.IO.File.Exists(currdir & "\" & objFTP.FilesFTP(i)) Then
                                            PCH("New version " & objFTP.FilesFTP(i) & " download complete!")
                                        End If
                                    End If
                                End If
                            Next
                            If Not FoundOldVers Then
                                PCH("Start download: " & objFTP.FilesFTP(i))
                                ' A file with no local counterpart is saved as Name.Extension from
                                ' the parsed info, not under its remote name.
                                objFTP.DownloadFile(objFTP.FilesFTP(i), currdir & "\" & FilesDiskInfo_Copy(Ctrl).Name & "." & FilesDiskInfo_Copy(Ctrl).Extension)
                                System.Windows.Forms.Application.DoEvents()
                                If System.IO.File.Exists(currdir & "\" & FilesDiskInfo_Copy(Ctrl).Name & "." & FilesDiskInfo_Copy(Ctrl).Extension) Then
                                    PCH("New file " & objFTP.FilesFTP(i) & " download complete!")
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ReturnCode -= 10

        Catch ex As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source

            ' The message is logged immediately as well as kept in _ErrorText.
            PCH(_ErrorText)

        End Try
    End Sub

#End Region


#Region "Params WEB, SQL Module"

    ''' <summary>
    ''' Writes one parameter to the MySQL Param table over conMySQL, which must already be open. It
    ''' inserts the row if it is missing, then updates the value only when it differs. Errors set
    ''' _Error and append to _ErrorText.
    ''' </summary>
    Private Sub SetParamWEB(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal Comment As String = "")
        Dim comGetData As New MySqlCommand
        Try
            comGetData.Connection = conMySQL
            comGetData.CommandType = CommandType.Text
            comGetData.Parameters.AddWithValue("@ParamName", If(ParamName, ""))
            comGetData.Parameters.AddWithValue("@ParamValue", If(ParamValue, ""))
            comGetData.Parameters.AddWithValue("@Comment", If(Comment, ""))
            comGetData.Parameters.AddWithValue("@BaseName", If(MyBaseName, ""))

            ' ModifDateInWebParamFound caches a schema probe: 0 means not checked, 1 means Param
            ' has a ModifDate column in the schema named MyBaseName, 2 means it does not. The
            ' probe runs only while the field is 0.
            If ModifDateInWebParamFound = 0 Then
                comGetData.CommandText = "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_NAME LIKE 'Param' AND COLUMN_NAME LIKE 'ModifDate' AND TABLE_SCHEMA LIKE @BaseName"

                ModifDateInWebParamFound = IIf(CInt(comGetData.ExecuteScalar) = 0, 2, 1)
            End If

            ' INSERT IGNORE turns a duplicate-key error into a skip, so an existing row is left
            ' for the UPDATE below. Comment is written only by this insert.
            comGetData.CommandText = "INSERT IGNORE INTO Param(ParamName, ParamValue, Comment) VALUES (@ParamName, @ParamValue, @Comment) "
            comGetData.ExecuteNonQuery()

            ' The ParamValue <> @ParamValue condition leaves equal rows untouched, so ModifDate,
            ' when the column exists, changes only on a real change. For example, setting 5 over 5
            ' updates nothing.
            comGetData.CommandText = "UPDATE Param SET ParamValue = @ParamValue " &
                                     IIf(ModifDateInWebParamFound = 1, ", ModifDate = now() ", "") &
                                     "WHERE ParamName = @ParamName AND ParamValue <> @ParamValue "
            comGetData.ExecuteNonQuery()


        Catch ye As MySqlException
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & vbNewLine &
                ye.Message & vbNewLine &
                ye.StackTrace & vbNewLine &
                ye.Source

        Catch ex As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & vbNewLine &
                        ex.Message & vbNewLine &
                        ex.StackTrace & vbNewLine &
                        ex.Source

        End Try
    End Sub
    '' Get Parameters from WEB SQL Param
    Private Function GetParamWEB(ByVal ParamName As String, ByVal DefaultValue As String, Optional ByVal CreateIsNotFound As Boolean = False, Optional ByVal Comment As String = "") As String
        ' Looks up ParamValue by name. A missing row or a NULL value yields DefaultValue, and with
        ' CreateIsNotFound also inserts DefaultValue with Comment. On any error DefaultValue is
        ' returned and _Error is set.
        Dim comGetData As New MySqlCommand
        Dim ParamRead As String = DefaultValue
        Try
            comGetData.Connection = conMySQL
            comGetData.CommandType = CommandType.Text
            comGetData.Parameters.AddWithValue("@ParamName", If(ParamName, ""))
            comGetData.Parameters.AddWithValue("@ParamValue", If(DefaultValue, ""))
            comGetData.Parameters.AddWithValue("@Comment", If(Comment, ""))
            comGetData.CommandText = "SELECT ParamValue FROM Param WHERE ParamName = @ParamName "
            Dim Params = comGetData.ExecuteScalar
            ' ExecuteScalar returns Nothing when no row matches and DBNull when the value is NULL;
            ' both cases fall back to the default.
            If IsDBNull(Params) OrElse Params Is Nothing Then
                Params = DefaultValue
                If CreateIsNotFound Then
                    comGetData.CommandText = "INSERT IGNORE INTO Param( ParamName, ParamValue, Comment) VALUES (@ParamName, @ParamValue, @Comment) "
                    comGetData.ExecuteNonQuery()
                End If
            Else
                Params = Params.ToString
            End If
            ParamRead = Params
        Catch ye As MySqlException
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & vbNewLine &
                ye.Message & vbNewLine &
                ye.StackTrace & vbNewLine &
                ye.Source

        Catch ex As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & vbNewLine &
                        ex.Message & vbNewLine &
                        ex.StackTrace & vbNewLine &
                        ex.Source

        End Try
        Return ParamRead
    End Function

    '' Get Parameters from SQL Center
    Private Function GetParamSQL(ByVal ParamName As String, ByVal DefaultValue As String, Optional ByVal Create As Boolean = False, Optional ByVal Comment As String = "") As String
        ' Reads a GlobalSettings value on conCopyM_Exec, calling ConnectMSSQL first when that
        ' connection is missing or not open.
        Dim cmd As SqlCommand = New SqlCommand
        Dim ParamRead As String = DefaultValue
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL()
            ' _Error is cleared before ConnectMSSQL, so a set flag here comes from this connect
            ' attempt; the untouched default is then returned without a query.
            If _Error Then Return ParamRead
        End If

        DefaultValue = DefaultValue.Trim

        If DefaultValue Is Nothing Then DefaultValue = ""
        cmd.Connection = conCopyM_Exec
        cmd.Parameters.AddWithValue("@Name", If(ParamName, ""))
        cmd.Parameters.AddWithValue("@Value", DefaultValue)
        If Create Then
            ' With Create, a missing row is inserted with the trimmed default, and the same batch
            ' then selects the stored value. Without Create, the ELSE branch selects @Value back.
            ' Either way, a missing name yields the trimmed default: a call with name X and
            ' default " a " and no X row returns "a".
            cmd.CommandText = "IF NOT EXISTS(SELECT [ID] FROM GlobalSettings WHERE [Name] = @Name) INSERT INTO GlobalSettings ([Name], [Value], Modified) VALUES (@Name, @Value, getdate()) " &
                              "SELECT [Value] FROM GlobalSettings WHERE [Name] = @Name"
        Else
            cmd.CommandText = "IF EXISTS(SELECT [ID] FROM GlobalSettings WHERE [Name] = @Name) " &
                              "SELECT [Value] FROM GlobalSettings WHERE [Name] = @Name " &
                              "ELSE " &
                              "SELECT @Value "
        End If

        Try
            Dim Params = cmd.ExecuteScalar
            ' Every doubled quote in the stored text collapses to one. A DBNull result keeps
            ' ParamRead, which was captured before the trim, so that path returns the default
            ' untrimmed.
            ParamRead = If(IsDBNull(Params), ParamRead, Replace(CStr(Params), "''", "'"))
        Catch ye As SqlException
            _Error = True
            ' Failures are logged through PCH rather than _ErrorText. _Error is still set so
            ' callers such as CheckSynchroParamFromCenter can detect the failed read.
            PCH(ye.Message, , False)
        Catch ex As Exception
            _Error = True
            PCH(ex.Message, , False)
        End Try

        Return ParamRead
    End Function

    ''' <summary>
    ''' Upserts one GlobalSettings row with the name and value trimmed; Modified is set to getdate()
    ''' on both the update and insert paths. Query errors are only logged through PCH, and _Error is
    ''' set only by a failed connect.
    ''' </summary>
    Private Sub SetParamSQL(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal Comment As String = "   ")
        Dim cmd As SqlCommand = New SqlCommand
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL()
            If _Error Then Exit Sub
        End If

        ParamName = ParamName.Trim
        ParamValue = ParamValue.Trim
        cmd.Connection = conCopyM_Exec
        cmd.Parameters.AddWithValue("@Name", ParamName)
        cmd.Parameters.AddWithValue("@Value", ParamValue)

        cmd.CommandText = "IF EXISTS(SELECT [ID] FROM GlobalSettings WHERE [Name] = @Name) UPDATE GlobalSettings SET [Value] = @Value, Modified = getdate() WHERE  [Name] = @Name Else INSERT INTO GlobalSettings ([Name], [Value], Modified) VALUES (@Name, @Value, getdate()) "

        Try
            cmd.ExecuteNonQuery()
        Catch ye As SqlException
            PCH(ye.Message, , False)
        Catch ex As Exception
            PCH(ex.Message, , False)
        End Try
    End Sub

    '' Synchro Parameters from center to otherly
    Private Sub CheckSynchroParamFromCenter(ByVal ParamName As String, Optional ByVal Comment As String = "")
        Try
            ' _Error is cleared here so the check after the two reads sees only their failures.
            _Error = False
            Dim WEB As String = GetParamWEB(ParamName, "").Trim
            Dim SQL As String = GetParamSQL(ParamName, "").Trim
            ' A failed read leaves its empty default, which must not overwrite the other side.
            If _Error Then Exit Sub

            ' At the center, the SQL Server value wins and is pushed to the web Param table; every
            ' other site copies the web value into its SQL Server. Both values are trimmed before
            ' comparing, so whitespace alone triggers nothing. For example, web 10 against SQL 12
            ' at the center sets the web value to 12.
            If ModuleMain.IsCenter Then
                If WEB <> SQL Then
                    SetParamWEB(ParamName, SQL, Comment)
                    PCH("SetParamWEB " & ParamName & " = " & SQL)
                End If
            Else
                If WEB <> SQL Then
                    SetParamSQL(ParamName, WEB, Comment)
                    PCH("SetParamSQL " & ParamName & " = " & WEB & " from server")
                End If
            End If
        Catch ye As SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! Error N " & ye.Number & vbNewLine &
                ye.Message & vbNewLine &
                ye.Procedure

        Catch dbex As OleDb.OleDbException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine &
                dbex.Message & vbNewLine &
                dbex.StackTrace & vbNewLine &
                dbex.Source

        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine &
                ex.Message & vbNewLine &
                ex.StackTrace & vbNewLine &
                ex.Source

        End Try
    End Sub

#End Region

End Class
End Namespace
