Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms

Namespace DataImport
    Partial Public Class DatabaseImporter


        ''' <summary>
        ''' Sets IsCenter from the MySQL branch table, opening conMySQL first if needed. With Branch
        ''' &gt; 0 it reads that branch's IsCentral flag. With Branch = 0 it counts the branch rows.
        ''' The flag is logged only when the query succeeds; on any exception the text is appended
        ''' to _ErrorText, conMySQL is closed and the method returns with IsCenter still False.
        ''' </summary>
        Private Sub CheckIsCenter()
            Dim ValReturn As Object

            ' Reset before any work so that every early exit, including a failed connect or an
            ' exception, leaves IsCenter False.
            IsCenter = False
            Try
                If (conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open) Then
                    ' _Error is cleared so that only a failure inside ConnectMySQL makes the
                    ' method return here.
                    Me._Error = False
                    Me.ConnectMySQL()
                    If (Me._Error) Then
                        Exit Sub
                    End If
                End If

                If Branch > 0 Then
                    MySQLCommand1.CommandText = "SELECT IsCentral FROM TblBranches WHERE Id = " & Branch
                Else
                    MySQLCommand1.CommandText = "SELECT COUNT(*) FROM TblBranches "
                End If

                ValReturn = MySQLCommand1.ExecuteScalar()

                ' A missing branch row or a NULL flag gives a non-numeric result, which leaves
                ' IsCenter False.
                If IsNumeric(ValReturn) Then
                    ' Worked cases: Branch 3 with IsCentral 1 gives True, and with 0 gives False.
                    ' Branch 0 with a count of 0 or 1 gives True, and with a count of 2 gives
                    ' False. A lone row or an empty table is therefore treated as the center.
                    If Val(ValReturn) = 1 OrElse (Val(ValReturn) = 0 And Branch = 0) Then
                        IsCenter = True
                    End If
                End If
            Catch ex As OleDb.OleDbException
                Me._ErrorText = Me._ErrorText & Format(Now, ("dd/MM/yy HH:mm:ss "))
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                ' The connection is closed on failure, so the next call fails the Open check above
                ' and reconnects.
                Call conMySQL.Close()
                Exit Sub
            Catch ex As Exception
                Me._ErrorText = Me._ErrorText & Format(Now, ("dd/MM/yy HH:mm:ss "))
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Call conMySQL.Close()
                Exit Sub
            End Try
            PCH("Center is " & IIf(IsCenter, "True", "False"), True, False)

        End Sub

        ''' <summary>
        ''' Skips the server check and reloads at once when SyncDM_new.exe already sits in the
        ''' application folder. Otherwise it raises ReturnCode by 10 while working, publishes the
        ''' running version and downloads any newer SyncDM_&lt;number&gt;.exe from FTP, then
        ''' reloads. ReturnCode is lowered again only on the success paths, so an exception leaves
        ''' it 10 higher and LastCheckNewVersion unchanged.
        ''' </summary>
        Sub CheckNewVersionSyncDM()
            Dim appDir = My.Application.Info.DirectoryPath
            Dim FN As String
            Dim I As Integer
            Dim SyncVersion As Long

            PCH("Check new version for SyncDM.exe", True, False)

            If File.Exists(appDir & "\SyncDM_new.exe") Then
                LastCheckNewVersion = Now

                PCH("It is necessary to reload a SyncDM!", True, False)

                ' ReloadSyncDM ends the process when it can start the loader. If it returns, this
                ' method simply exits.
                Me.ReloadSyncDM()

                Exit Sub
            End If

            ReturnCode += 10

            ' The version is compared as a Long, matching the numeric part of the server file
            ' names.
            SyncVersion = VersionToLong(My.Application.Info.Version)

            If IsUpdateSynchronizationStatusWEB Then

                If Branch = 0 Then
                    SetParamWEB("SyncVersion", SyncVersion, "Version SyncDM")
                Else
                    ' The key carries the branch number as three digits, so Branch 7 writes
                    ' SyncVersion007.
                    SetParamWEB("SyncVersion" & Format(Branch, "000"), SyncVersion, "Version SyncDM")
                End If

            End If

            Try
                objFTP.RemoteHostFTPServer = "updates.example"
                objFTP.RemotePassword = FTP_Password
                objFTP.RemoteUser = FTP_Login
                objFTP.RemotePath = "../synchrocm_ftp2/updates.example/htdocs/software/SyncDM"
                objFTP.RemotePort = 21
                objFTP.FilesFTP = objFTP.GetFtpFileList("SyncDM_*.exe")

                ' Only names longer than 20 characters are considered. For SyncDM_1000000005.exe
                ' the prefix is removed and the text is cut before the first dot, giving
                ' 1000000005.
                For I = 0 To objFTP.FilesFTP.Length - 1
                    If objFTP.FilesFTP(I).Length > 20 Then
                        FN = Replace(objFTP.FilesFTP(I), "SyncDM_", "")
                        FN = Left(FN, InStr(FN, ".") - 1)

                        If IsNumeric(FN) Then
                            If CLng(FN) > SyncVersion Then
                                ' Every server file newer than the running version is downloaded
                                ' to the same SyncDM_new.exe name. A reload that does not end the
                                ' process lets the loop continue and overwrite it with a later
                                ' match.
                                objFTP.DownloadFile(objFTP.FilesFTP(I), appDir & "\SyncDM_new.exe")
                                If File.Exists(appDir & "\SyncDM_new.exe") Then
                                    PCH("New version SyncDM download complete!" & vbNewLine & _
                                        "It is necessary to reload a SyncDM!", True, False)
                                    ReturnCode -= 10
                                    Me.ReloadSyncDM()
                                End If
                            Else
                                ' Written once for each listed file that is not newer, so it can
                                ' appear several times in one check.
                                PCH("This is last version SyncDM!", True, False)
                            End If
                        End If
                    End If
                Next

            Catch ex As Exception
                ' Leaves ReturnCode 10 higher than on entry and does not update
                ' LastCheckNewVersion.
                _Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, ("dd/MM/yy HH:mm:ss "))
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                PCH(Me._ErrorText, True, False)
                Exit Sub
            End Try
            ReturnCode -= 10
            LastCheckNewVersion = Now

        End Sub

        ''' <summary>
        ''' Waits about six seconds, and optionally until no process named after the file is
        ''' running, then starts the program. It captures its standard output and blocks until the
        ''' program exits. An empty or missing path returns silently.
        ''' </summary>
        Sub StartProgramm(ByVal PathProgram As String, Optional IsCheckLoadProgramm As Boolean = True)
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim prcMarker As New Process
            Dim Response As String

            PathProgram = PathProgram.Trim
            If PathProgram.Length = 0 OrElse Not File.Exists(PathProgram) Then
                Exit Sub
            End If

            Response = GetFileNameOnly(PathProgram)

            k = 5
            Try
                ' j runs from 0 to k, so with k = 5 there are six one-second pauses, although the
                ' message says five.
                For j = 0 To k
                    Console.WriteLine("Start " & Response)
                    Console.WriteLine("Wait! " & k & " sec.")
                    Threading.Thread.Sleep(1000)
                    Console.Clear()
                Next

                ' Если это программа CopyMaster или SynchroCM, то ожидаем пока она закроется

                i = 0
                If IsCheckLoadProgramm Then
                    ' Each round waits about six more seconds. After 21 rounds (i reaches 21) the
                    ' method gives up without starting the program, which caps the wait near two
                    ' minutes.
                    While CheckLoadProgramm(Response)
                        Console.WriteLine("The " & Response & " is loaded!")
                        k = IIf(k < 5, 5, k)
                        For j = 0 To k
                            Console.WriteLine("Start " & Response)
                            Console.WriteLine("Wait! " & k & " sec.")
                            Threading.Thread.Sleep(1000)
                            Console.Clear()
                        Next
                        i += 1
                        If i > 20 Then
                            Console.WriteLine("Error! The " & Response & " is loaded!")
                            Exit Sub
                        End If
                    End While
                End If

            Catch ex As Exception
                ' An exception during the wait is only shown. Execution still falls through to
                ' start the program.
                MsgBoxEx("Error start " & Response & "!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "", 10, False)
            End Try

            PCH("Start: " & PathProgram, True, False)

            Try

                ' The file is checked again because it may have been removed during the wait.
                If File.Exists(PathProgram) Then

                    Response = ""
                    ' UseShellExecute must be False for RedirectStandardOutput to be allowed.
                    prcMarker.StartInfo.UseShellExecute = False
                    prcMarker.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    prcMarker.StartInfo.RedirectStandardOutput = True 'вывод можно будет читать
                    prcMarker.StartInfo.FileName = PathProgram
                    prcMarker.Start()
                    ' Output is read to the end before WaitForExit. Waiting first could block
                    ' forever once the child fills the pipe buffer.
                    Response = prcMarker.StandardOutput.ReadToEnd 'читаем вывод
                    prcMarker.WaitForExit() 'ожидаем окончания программы
                    PCH(Response, True, False)
                Else
                    MsgBoxEx("File " & PathProgram & " is not found!", MsgBoxStyle.Critical, "", 10, False)
                End If

            Catch ex As Exception
                MsgBoxEx("Error start " & Response & "!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "", 10, False)
            End Try

            prcMarker.Dispose()

        End Sub

        ''' <summary>
        ''' True when at least one running process has exactly this name. GetProcessesByName matches
        ''' process names without the .exe extension.
        ''' </summary>
        Function CheckLoadProgramm(ByVal ProgrammName As String) As Boolean

            '' Получаем список запущенных процессов
            Dim processList() As Process = System.Diagnostics.Process.GetProcessesByName(ProgrammName)

            Select Case processList.Length
                Case 0
                    Return False
                Case Else
                    Return True
            End Select

        End Function

        ''' <summary>
        ''' Hands control to LoaderDM.exe and terminates this process. It returns without doing
        ''' anything when the loader is missing or its file version, read as a Long, is below
        ''' 1000000001. Callers therefore continue only in that case.
        ''' </summary>
        Sub ReloadSyncDM()
            Dim appDir = My.Application.Info.DirectoryPath
            Dim ps As Process
            Dim VersionLoaderDM As Long

            If Not File.Exists(appDir & "\LoaderDM.exe") Then
                Exit Sub
            End If

            VersionLoaderDM = GetFileVersionToLong(appDir & "\LoaderDM.exe")

            If VersionLoaderDM < 1000000001 Then
                Exit Sub
            End If

            ' Written to the INI before the loader starts, so the value is already in place when
            ' the loader runs.
            SetParamINI("DelayStartS", "10")

            Application.DoEvents()
            PCH("*** Reload a SyncDM! ***", True, False)

            Try
                ' Close errors, including a connection that was never created, are ignored so that
                ' the loader still starts.
                conCopyM_Exec.Close()
                conMySQL.Close()
            Catch ex As Exception

            End Try

            Application.DoEvents()
            ps = New Process
            ps.StartInfo.FileName = appDir & "\LoaderDM.exe"
            ps.Start()

            Application.DoEvents()
            ' Disposes only the Process object, not the started loader. The End statement that
            ' follows stops this whole application immediately.
            ps.Dispose()
            End

        End Sub

        ''' <summary>
        ''' Keeps LoaderDM.exe current in two stages. A LoaderDM_new.exe left by an earlier run is
        ''' swapped in and the method returns without contacting the server. Otherwise the local
        ''' version is read, published and compared with each LoaderDM_&lt;number&gt;.exe on FTP. A
        ''' newer file is downloaded and swapped in at once. ReturnCode is raised by 10 during the
        ''' check and lowered only on success.
        ''' </summary>
        Sub CheckNewVersionLoaderDM()
            Dim appDir = My.Application.Info.DirectoryPath
            Dim I As Integer
            Dim VersionLoaderDM As Long
            Dim VersionLoaderDMStr As String
            Dim VersionLoaderDM_ServerStr As String
            Dim VersionLoaderDM_Server As Long

            Try

                'Проверка на наличие новой версии обновляльщика
                PCH("Check new version for LoaderDM.exe", True, False)

                If File.Exists(appDir & "\LoaderDM_new.exe") Then
                    'Переименуем текущий обновляльщик. И новый переименуем в текущий
                    If File.Exists(appDir & "\LoaderDM.exe") Then
                        ' The swap keeps one backup: an older LoaderDM_old.exe is deleted so that
                        ' File.Move does not fail on an existing target.
                        If File.Exists(appDir & "\LoaderDM_old.exe") Then
                            File.Delete(appDir & "\LoaderDM_old.exe")
                        End If
                        File.Move(appDir & "\LoaderDM.exe", appDir & "\LoaderDM_old.exe") 'Текущий обновляльщик переименуем в LoaderDM_old.exe
                    End If
                    File.Move(appDir & "\LoaderDM_new.exe", appDir & "\LoaderDM.exe") 'Новый обновляльщик переименуем в текущий
                    Exit Sub
                End If

                ReturnCode += 10

                VersionLoaderDMStr = GetParamINI("VersionLoaderDM", "0")

                ' An INI value of 0 means the version is taken from the file itself. A non-numeric
                ' INI value yields 0, so any server version counts as newer.
                If VersionLoaderDMStr = "0" Then
                    VersionLoaderDM = GetFileVersionToLong(appDir & "\LoaderDM.exe")
                Else
                    VersionLoaderDM = If(IsNumeric(VersionLoaderDMStr), CLng(VersionLoaderDMStr), 0)
                End If

                VersionLoaderDM_ServerStr = ""

                If IsUpdateSynchronizationStatusWEB Then

                    If Branch = 0 Then
                        SetParamWEB("LoaderVersion", VersionLoaderDM, "Version LoaderDM")
                    Else
                        SetParamWEB("LoaderVersion" & Format(Branch, "000"), VersionLoaderDM, "Version LoaderDM")
                    End If

                End If

                Try
                    ' A login and close probe whose errors are ignored. The FTP settings are
                    ' applied only after it.
                    If objFTP.Login() Then
                        objFTP.CloseConnection()
                    End If
                Catch ex As Exception

                End Try

                objFTP.RemoteHostFTPServer = "updates.example"
                objFTP.RemotePassword = FTP_Password
                objFTP.RemoteUser = FTP_Login
                objFTP.RemotePath = "../synchrocm_ftp2/updates.example/htdocs/software/SyncDM"
                objFTP.RemotePort = 21

                objFTP.FilesFTP = objFTP.GetFtpFileList("LoaderDM_*.exe")

                For I = 0 To objFTP.FilesFTP.Length - 1
                    If objFTP.FilesFTP(I).Length > 20 Then
                        VersionLoaderDM_ServerStr = Replace(objFTP.FilesFTP(I), "LoaderDM_", "")
                        VersionLoaderDM_ServerStr = Left(VersionLoaderDM_ServerStr, InStr(VersionLoaderDM_ServerStr, ".") - 1)

                        If IsNumeric(VersionLoaderDM_ServerStr) Then
                            VersionLoaderDM_Server = CLng(VersionLoaderDM_ServerStr)

                            ' VersionLoaderDM is raised after each download, so later entries must
                            ' be newer still. With local 4 and a server list of 5, 7, 6, the
                            ' method downloads 5, then 7, and skips 6.
                            If VersionLoaderDM_Server > VersionLoaderDM Then
                                objFTP.DownloadFile(objFTP.FilesFTP(I), appDir & "\LoaderDM_new.exe")
                                VersionLoaderDM = VersionLoaderDM_Server
                                PCH("New version LoaderDM download complete!", True, False)
                            Else
                                PCH("This is last version LoaderDM!", True, False)
                            End If
                        End If
                    End If
                Next

                'LoaderDM_new.exe download file?
                If File.Exists(appDir & "\LoaderDM_new.exe") Then
                    'Переименуем текущий обновляльщик. И новый переименуем в текущий
                    If File.Exists(appDir & "\LoaderDM_old.exe") Then
                        ' Same rename sequence as at the start, applied to a file downloaded in
                        ' this run. Here the current loader is moved only if it exists.
                        File.Delete(appDir & "\LoaderDM_old.exe")
                    End If
                    If File.Exists(appDir & "\LoaderDM.exe") Then File.Move(appDir & "\LoaderDM.exe", appDir & "\LoaderDM_old.exe") 'Текущий обновляльщик переименуем в LoaderDM_old.exe
                    File.Move(appDir & "\LoaderDM_new.exe", appDir & "\LoaderDM.exe") 'Новый обновляльщик переименуем в текущий
                End If

                ReturnCode -= 10
            Catch ex As Exception
                ' ReturnCode stays 10 higher on this path.
                _Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, ("dd/MM/yy HH:mm:ss "))
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                PCH(Me._ErrorText, True, False)
                Exit Sub
            End Try

        End Sub

        ''' <summary>
        ''' Downloads newer copies of other versioned files named
        ''' &lt;name&gt;_&lt;digits&gt;.&lt;ext&gt; from FTP into the Temp subfolder. Each verified
        ''' file is moved to &lt;name&gt;_new.&lt;ext&gt; in the application folder and
        ''' IsReloadSyncDM is set. It does nothing for the databases copydata and tadmit_cm,
        ''' compared case-insensitively.
        ''' </summary>
        Sub CheckNewVersionOther()
            Dim appPath = My.Application.Info.DirectoryPath
            Dim FN As String
            Dim FileNameNew As String
            Dim FN_New, FN_Version As String
            Dim I, K As Integer
            Dim FileCM_Is As Boolean
            Dim FileSize As Long

            If LCase(MyBaseName) = "copydata" Or LCase(MyBaseName) = "tadmit_cm" Then
                Exit Sub
            End If

            Try

                PCH("Check new version other files for version 2015", True, False)

                Try
                    If objFTP.Login() Then
                        objFTP.CloseConnection()
                    End If
                Catch ex As Exception

                End Try

                objFTP.RemoteHostFTPServer = "updates.example"
                objFTP.RemotePassword = FTP_Password
                objFTP.RemoteUser = FTP_Login
                objFTP.RemotePath = "../synchrocm_ftp2/updates.example/htdocs/software/SyncDM"
                objFTP.RemotePort = 21

                objFTP.FilesFTP = objFTP.GetFtpFileList("*_*.*")

                FileCM_Is = False
                K = 0

                For I = 0 To objFTP.FilesFTP.Length - 1
                    ' Filters the list: more than 13 characters, a dot and an underscore after the
                    ' first character, and no path separators.
                    If objFTP.FilesFTP(I).Length > 13 AndAlso _
                        InStr(objFTP.FilesFTP(I), ".") > 1 AndAlso _
                        InStr(objFTP.FilesFTP(I), "_") > 1 AndAlso _
                        InStr(objFTP.FilesFTP(I), "/") = 0 AndAlso InStr(objFTP.FilesFTP(I), "\") = 0 Then


                        ' For Tool_1000000003.dll this gives FN_Version Tool_1000000003, K = 5, FN
                        ' 1000000003 and FN_New Tool.dll. Only names whose suffix after the last
                        ' underscore is numeric go further.
                        FN_Version = Left(objFTP.FilesFTP(I), InStrRev(objFTP.FilesFTP(I), ".") - 1)
                        K = InStrRev(FN_Version, "_")
                        If K > 0 And K < FN_Version.Length Then
                            FN = Mid(FN_Version, K + 1)
                        Else
                            FN = Right(FN_Version, 12)
                        End If
                        '' Проверяем, чтобы в конце оствались только цифры (значит это файл с версией)
                        If IsNumeric(FN) AndAlso K > 0 Then
                            FN_New = Left(FN_Version, K - 1) & Mid(objFTP.FilesFTP(I), InStrRev(objFTP.FilesFTP(I), "."))
                            ' Names starting with CopyMaster, SynchroCM or LoaderCM, in any case,
                            ' are skipped.
                            If Not UCase(FN_Version) Like UCase("CopyMaster*") AndAlso _
                               Not UCase(FN_Version) Like UCase("SynchroCM*") AndAlso _
                               Not UCase(FN_Version) Like UCase("LoaderCM*") Then

                                PCH("Check: " & objFTP.FilesFTP(I), True, False)

                                FN_Version = AppDir() & FN_New
                                Try

                                    If File.Exists(FN_Version) Then
                                        ' A download follows when no local file exists or when
                                        ' CompareVersion returns 2 for the local and server
                                        ' versions.
                                        FileCM_Is = CompareVersion(GetFileVersion(FN_Version), GetFileVersionFromString(FN)) = 2
                                    Else
                                        FileCM_Is = True
                                    End If

                                    If FileCM_Is Then
                                        FileCM_Is = False

                                        ' A stale copy in Temp is removed first so that the
                                        ' download writes a fresh file.
                                        If File.Exists(appPath & "\Temp\" & objFTP.FilesFTP(I)) Then ' Delete Old File
                                            File.Delete(appPath & "\Temp\" & objFTP.FilesFTP(I))
                                            DoWait()
                                            PCH("Deleted file: " & appPath & "\Temp\" & objFTP.FilesFTP(I), True, False)
                                        End If

                                        objFTP.DownloadFile(objFTP.FilesFTP(I), appPath & "\Temp\" & objFTP.FilesFTP(I))

                                        FileSize = objFTP.GetFtpFileSize(objFTP.FilesFTP(I))
                                        DoWait() 'Pause to copy the files?

                                        ' A download whose local size differs from the FTP size is
                                        ' deleted and not renamed.
                                        If GetFileSize(appPath & "\Temp\" & objFTP.FilesFTP(I)) <> FileSize Then
                                            File.Delete(appPath & "\Temp\" & objFTP.FilesFTP(I))
                                            PCH("Download: " & appPath & "\Temp\" & objFTP.FilesFTP(I) & " is not complete! Error size!", True, False)
                                        Else

                                            Application.DoEvents()

                                            FileCM_Is = True
                                            If File.Exists(appPath & "\Temp\" & objFTP.FilesFTP(I)) Then
                                                PCH("New version " & objFTP.FilesFTP(I) & " download complete!", True, False)
                                            End If

                                            ' Only the first occurrence of the digits is replaced,
                                            ' so Tool_1000000003.dll becomes Tool_new.dll.
                                            FileNameNew = appPath & "\" & Replace(objFTP.FilesFTP(I), FN, "new", 1, 1)

                                            If File.Exists(FileNameNew) Then
                                                ' An existing pending file is deleted between two
                                                ' three-second pauses before the move.
                                                Threading.Thread.Sleep(3000)
                                                Console.WriteLine("Delete " & FileNameNew)
                                                File.Delete(FileNameNew)
                                                Threading.Thread.Sleep(3000)
                                            End If

                                            File.Move(appPath & "\Temp\" & objFTP.FilesFTP(I), FileNameNew)
                                            IsReloadSyncDM = True

                                            PCH("Rename: " & objFTP.FilesFTP(I) & " to " & Replace(objFTP.FilesFTP(I), FN, "new", 1, 1), True, False)

                                        End If
                                    End If
                                Catch ex As Exception
                                    ' A failure on one file stops the whole check, so the
                                    ' remaining files in the list are not processed.
                                    _Error = True
                                    Me._ErrorText = Me._ErrorText & Format(Now, ("dd/MM/yy HH:mm:ss "))
                                    Me._ErrorText = Me._ErrorText & "Error! Download: " & objFTP.FilesFTP(I) & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                                    PCH(Me._ErrorText, True, False)
                                    Exit Sub
                                End Try
                            End If

                        End If
                    End If

                Next

            Catch ex As Exception
                _Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, ("dd/MM/yy HH:mm:ss "))
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                PCH(Me._ErrorText, True, False)
                Exit Sub
            End Try


        End Sub

    End Class

End Namespace
