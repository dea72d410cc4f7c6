' Loads the synchronizer's settings from the INI file through CommonNET into module-level fields
' that the rest of the program reads. It builds the SQL Server and MySQL connection strings from a
' base string plus separate per-part overrides. It also keeps a running log: PCH stamps each entry
' with the time, adds it to the shared TextMessage buffer shown by frmLog1, and appends it through
' PCH_Save to one of five rotating files. The remaining helpers edit and read "name=value;"
' strings, parse dates and versioned file names, show timed popups, and start an external program
' once no copy of it is running. procSetup sets PathAppData, the folder the log files are built
' on, before it writes its own first log line.
Option Explicit On
Imports System.IO

Imports System.Threading


Module ModuleMain

    ''' <summary>
    ''' Numbering starts at 1, so a value of 0 matches no member.
    ''' </summary>
    Public Enum TablesDM As Integer
        CallDeliveries = 1
        Clients = 2
        OrderDatas = 3
        Orders = 4
        WayBills = 5
    End Enum
    Public PauseWork As Boolean  'пауза работы

    Public frmLog1 As frmLog
    Public frmSettings1 As frmSettings
    Public frmAbout1 As frmAbout

    ''' <summary>
    ''' Shared log buffer. PCH appends to it and PCH_Clear empties it, and both set
    ''' IsChangeTextMessage to True so a reader can tell the text has changed.
    ''' </summary>
    Public TextMessage As String  'очередной текст
    Public IsChangeTextMessage As Boolean
    Public IsWork As Boolean
    Public IsError As Boolean
    Public TempDir As String
    Public SQL_ConnectionString As String
    Public MySQL_ConnectionString As String
    Public SynchroTimeM As Integer
    Private MSServerName As String
    Private MSPassword As String
    Private MSLogin As String
    Private MSBaseName As String
    Private MyServerName As String
    Private MyLogin As String
    Private MyPassword As String
    Public MyBaseName As String
    Public FTP_Login As String
    Public FTP_Password As String
    Public FTP_Server As String
    Public FTP_Dir As String
    Public Branch As Integer
    Public IsCenter As Boolean  'центральный филиал
    Public FullMessage As Boolean
    Private CurrentLogFile As Byte
    Public IsUpdateSynchronizationStatusWEB As Boolean
    Public Web_ServerPath As String
    Public CheckNewVersionM As Integer
    Public LastCheckNewVersion As Date   'время последней проверки наличия обновлений
    Public IsDownloadOtherBranchFiles As Boolean
    Public IsNoChangeImage As Boolean
    Public FirstDownloadDate As String
    ''' <summary>
    ''' Number of the active log file. PCH_Save keeps it between 1 and 5 and stores it in the INI,
    ''' so the rotation continues after a restart.
    ''' </summary>
    Private SyncDM_LogNum As Byte
    Public StartTime As Date
    Public StartCount As Integer
    Public strPasw As String
    Public RegionalTimeDelta As Byte
    Private MySQLCommand1 As MySql.Data.MySqlClient.MySqlCommand
    Private SQLCommand1 As System.Data.SqlClient.SqlCommand
    Public FirstOrderID As Integer
    Public NotifyMessage As String   'сообщение о проблемном аккаунте в Фейсбук
    Public LastCheckUpdateBase As Date
    Public UpdateBaseNum As Integer
    Public PathAppData As String
    Public IsIntegratedSecurity As Boolean
    Public IsImportClientsFromCM As Boolean
    Public CopyMasterBaseName As String
    Public KeepMonthDoc As Short
    Public IsUpdateTrigger As Boolean
    Public ReturnCode As Integer  '0 - пустое значение
    Public ModifDateInWebParamFound As Byte   'сохраняется признак обновления параметров на сайте

    ''' <summary>
    ''' Filled by GetFileVersionInfo, which splits a path into its folder, file name, extension and
    ''' an optional numeric version suffix after the last underscore.
    ''' </summary>
    Public Structure FI 'Структура для FileVersionGet
        Public FullPath As String  'Полный путь к файлу
        Public PathDir As String  'Путь к папке
        Public FullName As String  'Полное имя файла с расширением
        Public ShortName As String  'Короткое имя файла без расширения
        ''' <summary>
        ''' Either empty or a numeric suffix left-padded with zeros to 12 characters.
        ''' </summary>
        Public Version As String     'Моя версия
        Public Extension As String  'Расширение файла
        Public Name As String
    End Structure

    Public IsExportArchitectToWeb As Boolean   'признак выгрузки на WEB данных Архитектора
    Public iChangeSettings As Boolean
    Public verFtpWebProxy As String   'версия dll модуля FtpWebProxy
    Public IsReloadSyncDM As Boolean
    Public PathSynchroCM As String
    Public IsRestartSynchroCM As Boolean

    Public Sub procSetup()  'Стартовая процедура
        ' Any failing step is skipped and setup carries on, so a bad INI value leaves that field
        ' as it was before.
        On Error Resume Next
        Dim strTmp1 As String
        Dim i As Integer
        TextMessage = "" 'Into frmLog.ShowMess() - строка памяти обойдена
        ModifDateInWebParamFound = 0
        KeepMonthDoc = 0

        ' Created before the first PCH call, because PCH_Save builds the log file names from this
        ' folder.
        PathAppData = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & Application.ProductName & "\"
        If Not System.IO.Directory.Exists(PathAppData) Then
            System.IO.Directory.CreateDirectory(PathAppData)
        End If

        PCH("_____________________________________________________________________________", True)
        PCH("Start procSetup", True)

        IsChangeTextMessage = False

        ' DelayStartS is reset to "0" on every start and checked again further down.
        CommonNET.SetParamINI("DelayStartS", "0")
        ' The whole connection string comes from the INI first. The separate MS* keys read below
        ' then override single parts of it.
        SQL_ConnectionString = CommonNET.GetParamINI("SQL_ConnectionString", "Password=<password>; Persist Security Info=True;User ID=dm_user;Connection Timeout = 45;Initial Catalog =DeliveryMaster;Data Source=(local);Integrated Security=False;")
        MySQL_ConnectionString = CommonNET.GetParamINI("MySQL_ConnectionString", "Initial Catalog=dm_web;Server=dm-web.example;Uid=dm_web;Pwd=xxxxxx;Pooling=false;Connection Timeout=10;CharSet=utf8") ' ;Max Pool Size=100

        '*******************************************
        'разделяем SQL_ConnectionString
        MSServerName = CommonNET.GetParamINI("MSServerName", "")
        If MSServerName = "" Then
            CommonNET.SetParamINI("MSServerName", "(local)")
            MSServerName = "(local)"
        End If
        MSLogin = CommonNET.GetParamINI("MSLogin", "dm_user")
        MSPassword = CommonNET.GetParamINI("MSPassword", "<password>")
        MSBaseName = CommonNET.GetParamINI("MSBaseName", "DeliveryMaster")
        IsIntegratedSecurity = IIf(CommonNET.GetParamINI("IsIntegratedSecurity", "0") = 1, True, False)
        ' Each part is replaced only when it differs from its built-in default, so values edited
        ' directly inside SQL_ConnectionString survive. Integrated Security can only be switched
        ' on here, never off.
        If MSServerName <> "" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Data Source", MSServerName)
        If MSLogin <> "dm_user" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "User ID", MSLogin)
        If MSPassword <> "<password>" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Password", MSPassword)
        If MSBaseName <> "DeliveryMaster" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Initial Catalog", MSBaseName)
        If IsIntegratedSecurity Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Integrated Security", "True")

        '*******************************************
        'разделяем MySQL_ConnectionString
        MyServerName = CommonNET.GetParamINI("MyServerName", "")
        MyLogin = CommonNET.GetParamINI("MyLogin", "")
        MyPassword = CommonNET.GetParamINI("MyPassword", "")
        MyBaseName = CommonNET.GetParamINI("MyBaseName", "")

        If MyServerName <> "dm-web.example" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Server", MyServerName)
            CommonNET.SetParamINI("MyServerName", MyServerName)
        End If
        If MyLogin <> "dm_web" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Uid", MyLogin)
            CommonNET.SetParamINI("MyLogin", MyLogin)
        End If
        ' Unlike the other parts, Pwd is always replaced with the MyPassword setting, even when
        ' that setting is empty.
        MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Pwd", MyPassword)
        If MyBaseName <> "dm_web" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Initial Catalog", MyBaseName)
        End If

        '*******************************************
        CurrentLogFile = CommonNET.GetParamINI("CurrentLogFile", "0")
        FullMessage = IIf(CommonNET.GetParamINI("FullMessage", "0") = "1", True, False)
        ' Val turns leading digits into a number and gives 0 for text. A result outside 0..999
        ' becomes 0 and is written back to the INI.
        strTmp1 = Val(CommonNET.GetParamINI("Branch", "0"))
        If IsNumeric(strTmp1) Then
            Branch = strTmp1
        Else
            Branch = 0
        End If
        If Branch > 999 Or Branch < 0 Then
            Branch = 0
            CommonNET.SetParamINI("Branch", "0")
        End If
        '*******************************************
        'Проверяем dll FtpWebProxy
        strTmp1 = PathAppData & "CM.FtpWebProxy.dll"
        ' verFtpWebProxy stays empty when the dll is not present in PathAppData.
        If File.Exists(strTmp1) Then verFtpWebProxy = CommonNET.GetFileVersion(strTmp1).ToString
        '*******************************************
        strPasw = ""
        ' Builds a 15-character string from a fixed sentence, pairing the i-th character from its
        ' start with the i-th from its end. Because + binds tighter than Xor, 5 is added to the
        ' second code before the Xor.
        For i = 1 To 15
            strPasw = strPasw & Chr((Asc(Mid("About technical support for this programm you must to address in company Zallevo AT&S Ltd.", i))) Xor (Asc(Microsoft.VisualBasic.Right("About technical support for this programm you must to address in company Zallevo AT&S Ltd.", i))) + 5)
        Next
        Application.DoEvents()
        ' FTP credentials are cleared rather than read from the INI. Only the server and folder
        ' come from settings.
        FTP_Login = ""
        FTP_Password = ""
        FTP_Server = CommonNET.GetParamINI("FTP_Server", "dm-web.example")
        FTP_Dir = CommonNET.GetParamINI("FTP_Dir", "")

        ' Set one month in the past.
        LastCheckUpdateBase = DateAdd(DateInterval.Month, -1, Now)
        '*******************************************
        FirstDownloadDate = CommonNET.GetParamINI("FirstDownloadDate", Format(DateAdd(DateInterval.Day, -3, Now), "yyyyMMdd"))
        strTmp1 = CommonNET.GetParamINI("SynchroTimeM", "1")
        ' Non-numeric text gives 1. Values are capped at 100, with no lower bound.
        SynchroTimeM = If(IsNumeric(strTmp1), CInt(strTmp1), 1)
        SynchroTimeM = IIf(SynchroTimeM > 100, 100, SynchroTimeM)

        strTmp1 = CommonNET.GetParamINI("CheckNewVersionM", "60")
        CheckNewVersionM = If(IsNumeric(strTmp1), CInt(strTmp1), 60)
        CheckNewVersionM = IIf(CheckNewVersionM > 180, 180, CheckNewVersionM)
        ' Sets the time to now plus (30 − CheckNewVersionM) minutes. With the default of 60 that
        ' is 30 minutes ago; with 20 it is 10 minutes ahead.
        LastCheckNewVersion = DateAdd(DateInterval.Minute, 30 - CheckNewVersionM, Now)

        SyncDM_LogNum = CommonNET.GetParamINI("SyncDM_LogNum", "1")

        '*******************************************
        If CommonNET.GetParamINI("IsUpdateSynchronizationStatusWEB", "1") = 0 Then
            IsUpdateSynchronizationStatusWEB = False
        Else
            IsUpdateSynchronizationStatusWEB = True
        End If
        If CommonNET.GetParamINI("DelayStartS", "0") <> "0" Then CommonNET.SetParamINI("DelayStartS", "0")
        ' The flag is read here and reset to "0" in the INI a few lines below, so it applies to
        ' this run only.
        If CommonNET.GetParamINI("IsDownloadOtherBranchFiles", "0") = "1" Then
            IsDownloadOtherBranchFiles = True
        Else
            IsDownloadOtherBranchFiles = False
        End If

        If CommonNET.GetParamINI("IsNoChangeImage", "0") = "1" Then
            IsNoChangeImage = True
        Else
            IsNoChangeImage = False
        End If

        If CommonNET.GetParamINI("IsImportClientsFromCM", "0") = "1" Then
            IsImportClientsFromCM = True
        Else
            IsImportClientsFromCM = False
        End If

        If CommonNET.GetParamINI("IsDownloadOtherBranchFiles", "0") = "1" Then CommonNET.SetParamINI("IsDownloadOtherBranchFiles", "0")


        CopyMasterBaseName = CommonNET.GetParamINI("CopyMasterBaseName", "CopyMaster")

        If CommonNET.GetParamINI("IsExportArchitectToWeb", "0") = "1" Then
            IsExportArchitectToWeb = True
        Else
            IsExportArchitectToWeb = False
        End If


        'Выполняем проверки Синхронизатора CM
        PathSynchroCM = CommonNET.GetParamINI("PathSynchroCM", "*")
        If PathSynchroCM = "*" Then
            PathSynchroCM = ""
            If File.Exists("c:\Program Files (x86)\Zallevo AT&S\SynchroCM\SynchroCM.exe") Then PathSynchroCM = "c:\Program Files (x86)\Zallevo AT&S\SynchroCM\SynchroCM.exe"
            If PathSynchroCM.Length = 0 Then
                If File.Exists("c:\Program Files\Zallevo AT&S\SynchroCM\SynchroCM.exe") Then PathSynchroCM = "c:\Program Files\Zallevo AT&S\SynchroCM\SynchroCM.exe"
            End If

            If PathSynchroCM.Length = 0 Then
                ' Looks for SynchroCM.exe in the folder whose path is the application folder's with
                ' "SyncDM" replaced case-insensitively. The result must be an existing file.
                strTmp1 = Replace(CommonNET.AppDir(), "SyncDM", "SynchroCM", , , CompareMethod.Text) & "SynchroCM.exe"
                If File.Exists(strTmp1) Then PathSynchroCM = strTmp1
            End If

            ' The path and the restart flag are saved together: a found program turns restart on,
            ' and no program turns it off.
            If PathSynchroCM.Length > 0 Then
                CommonNET.SetParamINI("PathSynchroCM", PathSynchroCM)
                CommonNET.SetParamINI("IsRestartSynchroCM", "1")
            Else
                CommonNET.SetParamINI("PathSynchroCM", "")
                CommonNET.SetParamINI("IsRestartSynchroCM", "0")
            End If

        End If

        If CommonNET.GetParamINI("IsRestartSynchroCM", "0") = "1" Then
            IsRestartSynchroCM = True
        Else
            IsRestartSynchroCM = False
        End If

        ' Re-read from the INI, so the path is the stored value whether or not a search ran just
        ' now.
        PathSynchroCM = CommonNET.GetParamINI("PathSynchroCM", "")


    End Sub

    ''' <summary>
    ''' End stops the process at once, without running further code in the callers.
    ''' </summary>
    Public Sub procExit()  'процедура завершения программы
        End
    End Sub

    Public Sub MsgErSQL(er As System.Data.SqlClient.SqlException, Optional intMsgBoxStyle As Integer = MsgBoxStyle.Exclamation)  'выдача сообщения об ошибки SQL
        ' Only writes the error number, message and procedure name to the log; no dialog is shown.
        PCH("Error! Error N " & er.Number & vbNewLine & er.Message & vbNewLine & er.Procedure)
    End Sub

    Public Sub PCH(Text As String, Optional AddNewLine As Boolean = True, Optional AddToPreviusLine As Boolean = False)   'ДОЗАПИСЬ В ФАЙЛ ТЕКСТА КОНТРОЛЯ ПРОГРАММЫ
        ' Empty text is dropped completely, without even a timestamp.
        If Text = "" Then Exit Sub
        If TextMessage Is Nothing Then TextMessage = ""
        ' Once the buffer passes 30000 characters it is emptied before the new entry is added.
        If TextMessage.Length > 30000 Then PCH_Clear()
        IsChangeTextMessage = True
        ' Unless the text continues the previous line, it gets a "dd/MM/yy HH:mm:ss " prefix. For
        ' example, PCH("Start") at 14:05:03 gives that stamp, then "Start", then a line break, and
        ' any double line breaks are collapsed into one.
        Text = Replace(IIf(AddToPreviusLine = False, Format(Now, "dd/MM/yy HH:mm:ss "), "") & Text & IIf(AddNewLine = True, vbNewLine, ""), vbNewLine & vbNewLine, vbNewLine)
        ' Trim removes the trailing line break, so with AddToPreviusLine the new text continues
        ' the last line. Otherwise a line break is added back first.
        TextMessage = TextMessage.Trim
        If TextMessage.Length > 2 Then If Microsoft.VisualBasic.Right(TextMessage, 2) <> vbNewLine Then If AddToPreviusLine = False Then TextMessage = TextMessage & vbNewLine
        TextMessage = TextMessage & Text
        TextMessage = Replace(TextMessage, vbNewLine & vbNewLine, vbNewLine)
        Application.DoEvents()
        ' Only the new entry goes to the file; the whole buffer is not written.
        PCH_Save(Text)
        Application.DoEvents()
    End Sub

    Public Sub ShowLog()
        ' Does nothing when the log form was never created or has already been closed.
        If frmLog1 Is Nothing = False Then
            If frmLog1.IsDisposed = False Then
                frmLog1.ShowMess()
                frmLog1.Activate()
                Application.DoEvents()
            End If
        End If
    End Sub

    Public Sub PCH_Save(TextMes As String)  'сохраняем в файле контроля
        Dim FileName As String
        Dim Writer As StreamWriter
        Dim ReadLog As String
        Dim maxLogNum As Integer = 5
        Dim maxLogFileSize As Integer = 2000000
        Try
            ' The log number is re-read from the INI on every call. A number outside 1..5 becomes
            ' 1, and non-numeric text keeps the current value.
            ReadLog = CommonNET.GetParamINI("SyncDM_LogNum", "1")
            If IsNumeric(ReadLog) Then
                If Val(ReadLog) > maxLogNum Or Val(ReadLog) < 1 Then ReadLog = "1"
                SyncDM_LogNum = CInt(ReadLog)
            End If

            FileName = PathAppData & "SyncDM_LogNum" & Format(SyncDM_LogNum, "0") & ".txt"


            If File.Exists(FileName) Then
                ' Rotation: if file 3 is larger than 2000000, the number becomes 4, is saved, and
                ' file 4 is deleted so writing starts fresh. After file 5 the number wraps back to
                ' 1.
                If CommonNET.GetFileSize(FileName) > maxLogFileSize Then
                    SyncDM_LogNum = SyncDM_LogNum + 1
                    SyncDM_LogNum = IIf(SyncDM_LogNum > maxLogNum, 1, SyncDM_LogNum)

                    CommonNET.SetParamINI("SyncDM_LogNum", Format(SyncDM_LogNum, "0"))
                    FileName = PathAppData & "SyncDM_LogNum" & Format(SyncDM_LogNum, "0") & ".txt"
                    File.Delete(FileName)
                End If
            End If

            ' AppendText creates the file when it does not exist, and each call opens and closes
            ' it for a single line.
            Writer = File.AppendText(FileName)
            Writer.WriteLine(TextMes)
            Writer.Close()
        Catch ex As Exception
            If Writer IsNot Nothing Then Writer.Close()
            ' Shown in the log window only: PCH would call this sub again and fail the same way.
            TextMessage = TextMessage & ex.Message & vbNewLine
        End Try

    End Sub

    Public Sub PCH_Clear()   'Очищаем весь текст
        TextMessage = ""
        IsChangeTextMessage = True
    End Sub

    ''' <summary>
    ''' Replaces everything from the parameter name up to the next ";" with "name=value". For
    ''' example, ("A=1;Pwd=x;B=2", "Pwd", "y") gives "A=1;Pwd=y;B=2". When the name is absent the
    ''' string comes back unchanged; nothing is added.
    ''' </summary>
    Public Function ChangeParamString(ParamString As String, ParamName As String, NewValue As String) As String   'замена параметра в строке
        Dim i1 As Integer
        Dim i2 As Integer
        ChangeParamString = ParamString
        ' Matching is a case-insensitive substring search, so the first occurrence anywhere in the
        ' string is taken.
        i1 = InStr(ParamString, ParamName, CompareMethod.Text)
        If i1 Then
            i2 = InStr(i1, ParamString, ";", CompareMethod.Text)
            If i2 = 0 Then
                ChangeParamString = Left(ParamString, i1 - 1) & ParamName & "=" & NewValue
            Else
                ChangeParamString = Left(ParamString, i1 - 1) & ParamName & "=" & NewValue & Mid(ParamString, i2)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the trimmed text between the first "=" after the name and the next ";" (or the end
    ''' of the string). For example, ("Uid=u1 ;Pwd=p", "Uid") gives "u1". An absent name gives "".
    ''' </summary>
    Public Function GetParamString(ParamString As String, ParamName As String) As String
        Dim i1 As Integer
        Dim i2 As Integer
        Dim S1 As String
        GetParamString = ""
        i1 = InStr(ParamString, ParamName, CompareMethod.Text)
        If i1 = 0 Then Exit Function
        i1 = InStr(i1, ParamString, "=", CompareMethod.Text)
        i2 = InStr(i1, ParamString, ";", CompareMethod.Text)
        If i2 = 0 Then
            S1 = Mid(ParamString, i1 + 1)
        Else
            S1 = Mid(ParamString, i1 + 1, i2 - i1 - 1)
        End If
        GetParamString = S1.Trim
    End Function

    Public Function VersionToLong(ver As System.Version) As Long
        VersionToLong = ver.Major * 1000000000L + ver.Minor * 1000000L + ver.Build * 1000L + ver.Revision
    End Function

    Public Function GetDateTimeFromString(strDateTime As String, DefaultDateTime As Date) As Date
        GetDateTimeFromString = DefaultDateTime
        Try
            strDateTime = strDateTime.Trim
            Dim FT As Date
            ' Reads fields by fixed positions and chooses the layout by length alone: 19 is
            ' yyyy-MM-dd HH:mm:ss, 17 is yyyyMMdd HH:mm:ss, 10 is yyyy-MM-dd and 8 is yyyyMMdd.
            ' Separators are not checked, and any other length or invalid field returns
            ' DefaultDateTime.
            Select Case strDateTime.Length
                Case 19
                    FT = New DateTime(Microsoft.VisualBasic.Left(strDateTime, 4), Mid(strDateTime, 6, 2), Mid(strDateTime, 9, 2), Mid(strDateTime, 12, 2), Mid(strDateTime, 15, 2), Mid(strDateTime, 18, 2))
                Case 17
                    FT = New DateTime(Microsoft.VisualBasic.Left(strDateTime, 4), Mid(strDateTime, 5, 2), Mid(strDateTime, 7, 2), Mid(strDateTime, 10, 2), Mid(strDateTime, 13, 2), Mid(strDateTime, 16, 2))
                Case 10
                    FT = New DateTime(Microsoft.VisualBasic.Left(strDateTime, 4), Mid(strDateTime, 6, 2), Mid(strDateTime, 9, 2))
                Case 8
                    FT = New DateTime(Microsoft.VisualBasic.Left(strDateTime, 4), Mid(strDateTime, 5, 2), Mid(strDateTime, 7, 2))
                Case Else
                    Exit Function
            End Select
            GetDateTimeFromString = FT
        Catch ex As Exception
        End Try
    End Function

    Public Function GetFileVersionInfo(FullPath As String) As FI   'Функция получает расширенную версию файла из строки пути и имени файла
        GetFileVersionInfo.Extension = ""
        GetFileVersionInfo.FullName = ""
        GetFileVersionInfo.PathDir = ""
        GetFileVersionInfo.ShortName = ""
        GetFileVersionInfo.Version = ""
        GetFileVersionInfo.Name = ""

        FullPath = FullPath.Trim
        Dim iStr As String
        GetFileVersionInfo.FullPath = FullPath
        ' If the path contains any "/", it is split on "/"; otherwise it is split on "\".
        iStr = IIf(InStr(FullPath, "/") > 0, "/", "\")
        Dim inum As Integer = InStrRev(FullPath, iStr)
        If inum > 0 Then
            GetFileVersionInfo.FullName = Microsoft.VisualBasic.Mid(FullPath, inum + 1)
            GetFileVersionInfo.PathDir = Microsoft.VisualBasic.Left(FullPath, inum - 1)
        Else
            GetFileVersionInfo.FullName = FullPath
            GetFileVersionInfo.PathDir = ""
        End If
        inum = InStrRev(GetFileVersionInfo.FullName, ".")
        If inum > 0 Then
            GetFileVersionInfo.Extension = Microsoft.VisualBasic.Mid(GetFileVersionInfo.FullName, inum + 1)
            GetFileVersionInfo.ShortName = Microsoft.VisualBasic.Left(GetFileVersionInfo.FullName, inum - 1)
        Else
            GetFileVersionInfo.Extension = ""
            GetFileVersionInfo.ShortName = GetFileVersionInfo.FullName
        End If
        inum = InStrRev(GetFileVersionInfo.ShortName, "_")
        If inum > 0 Then
            GetFileVersionInfo.Version = Microsoft.VisualBasic.Mid(GetFileVersionInfo.ShortName, inum + 1)
            GetFileVersionInfo.Name = Microsoft.VisualBasic.Left(GetFileVersionInfo.ShortName, inum - 1)
        Else
            GetFileVersionInfo.Version = ""
            GetFileVersionInfo.Name = GetFileVersionInfo.ShortName
        End If
        ' A missing or non-numeric suffix leaves Version empty and makes Name the whole short
        ' name, so "my_file" keeps its underscore in Name.
        If IsNumeric(GetFileVersionInfo.Version) = False Then
            GetFileVersionInfo.Version = ""
            GetFileVersionInfo.Name = GetFileVersionInfo.ShortName
            Exit Function
        End If
        GetFileVersionInfo.Version = GetFileVersionInfo.Version.Trim
        ' Padding to 12 characters makes plain string comparison of versions match numeric order.
        ' Longer suffixes are kept unpadded.
        GetFileVersionInfo.Version = IIf(GetFileVersionInfo.Version.Length < 12, Microsoft.VisualBasic.Right("000000000000" & GetFileVersionInfo.Version, 12), GetFileVersionInfo.Version)
    End Function

    ''' <summary>
    ''' Shows a WScript.Shell popup that closes on its own after TimeSec seconds and returns the
    ''' popup's result. If the popup fails, the function returns 0.
    ''' </summary>
    Public Function MsgBoxEx(MsgText As String, Optional Type As MsgBoxStyle = MsgBoxStyle.Information, Optional Title As String = "", Optional TimeSec As Integer = 10, Optional NoPCH As Boolean = False) As MsgBoxResult
        Dim WS As Object
        Try
            Try
                If Title = "" Then
                    WS = CreateObject("WScript.Shell")
                    MsgBoxEx = WS.Popup(MsgText, TimeSec, , Type)
                Else
                    WS = CreateObject("WScript.Shell")
                    MsgBoxEx = WS.Popup(MsgText, TimeSec, Title, Type)
                End If
                ' Logged only after the popup has closed or timed out. NoPCH suppresses only the
                ' error log, not this line.
                PCH(Format(Now, "HH:mm:ss") & " MsgBoxEx! " & MsgText)
            Catch ex As Exception
                If NoPCH = False Then
                    PCH(Format(Now, "HH:mm:ss") & " MsgBoxEx! " & ex.Message)
                End If

            End Try
        Catch ex2 As Exception
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when the path is empty or the file does not exist. Otherwise it waits, starts
    ''' the program, and blocks until that program exits, then logs its console output.
    ''' </summary>
    Public Sub StartProgramm(PathProgram As String, Optional IsCheckLoadProgramm As Boolean = True)  'Стартуем заданную программу
        Dim prcProgramm As Process = New Process()
        Dim NameProgramm As String
        Dim Log As String
        PathProgram = PathProgram.Trim
        If PathProgram.Length = 0 Then Exit Sub
        If System.IO.File.Exists(PathProgram) Then
            NameProgramm = CommonNET.GetFileNameOnly(PathProgram)
            Dim WaitSeconds As Integer = 5, i1 As Integer, count1 As Integer
            Try

                ' Runs six one-second passes, so the start is delayed by about 6 seconds.
                For i1 = 0 To WaitSeconds
                    Console.WriteLine("Start " & NameProgramm)
                    Console.WriteLine("Wait! " & WaitSeconds & " sec.")
                    Thread.Sleep(1000)
                    Console.Clear()
                Next

                count1 = 0
                If IsCheckLoadProgramm Then
                    ' While a process with the same name runs, waits about 6 more seconds per
                    ' round. After 21 rounds, roughly two minutes, it gives up without starting
                    ' the program.
                    Do While CheckLoadProgramm(NameProgramm)
                        Console.WriteLine("The " & NameProgramm & " is loaded!")
                        WaitSeconds = IIf(WaitSeconds < 5, 5, WaitSeconds)
                        For i1 = 0 To WaitSeconds
                            Console.WriteLine("Start " & NameProgramm)
                            Console.WriteLine("Wait! " & WaitSeconds & " sec.")
                            Thread.Sleep(1000)
                            Console.Clear()
                        Next
                        count1 = count1 + 1
                        If count1 > 20 Then
                            Console.WriteLine("Error! The " & NameProgramm & " is loaded!")
                            Exit Sub
                        End If
                    Loop
                End If


            Catch ex As Exception
                MsgBoxEx("Error start " & NameProgramm & "!" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            End Try

            PCH("Start: " & PathProgram)
            Try

                If System.IO.File.Exists(PathProgram) Then
                    Log = ""
                    prcProgramm.StartInfo.UseShellExecute = False
                    prcProgramm.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    prcProgramm.StartInfo.RedirectStandardOutput = True
                    prcProgramm.StartInfo.FileName = PathProgram
                    prcProgramm.Start()
                    ' The whole output is read before WaitForExit, and the call does not return
                    ' until the started program has finished.
                    Log = prcProgramm.StandardOutput.ReadToEnd
                    prcProgramm.WaitForExit()
                    PCH(Log)
                Else
                    MsgBoxEx("File " & PathProgram & " is not found!", MsgBoxStyle.Critical)
                End If

            Catch ex As Exception
                MsgBoxEx("Error start " & NameProgramm & "!" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            End Try


        End If
    End Sub

    Public Function CheckLoadProgramm(ProgrammName As String) As Boolean
        CheckLoadProgramm = False
        ' Compares against running process names using the lowercase result of
        ' CommonNET.GetFileNameOnly.
        If Process.GetProcessesByName(CommonNET.GetFileNameOnly(ProgrammName).ToLower()).Length > 0 Then
            CheckLoadProgramm = True
        End If
    End Function

End Module
