' Sets up a link between a remote MySQL database and a local SQL Server database, along with an
' FTP client, and records when the branch last synchronised. Callers set both connection strings
' and then call Initialize, which opens MySQL first and then SQL Server. Each connect helper
' reports failure only by raising _Error and appending a timestamped message to _ErrorText, which
' Initialize checks after every step. When both connections are open, the two shared command
' objects are bound to them. Dispose later closes the connections and the FTP session.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports SyncDM.FtpFileManager
Imports CM.FtpWebProxy
Namespace DataImport
Partial Public Class DatabaseImporter

    Public Event PercentImport As PercentImportEventHandler

    Private objFTP As New FTP
    Private DocInfo As FieldSer
    Public FileInfo As FieldSer
    Private SendTo As FieldSer
    Private conCopyM_Exec As New SqlClient.SqlConnection
    Private conMySQL As New MySqlConnection
    Private MySQLCommand1 As MySqlCommand
    Private SQLCommand1 As New SqlClient.SqlCommand
    Private _localMaxID As Integer
    Private _localConnectionString As String
    Private _remoteMaxID As Integer
    Private _remoteConnectionString As String
    Private _terminate As Boolean
    Private _CountLoadRecords As Integer
    Private _ErrorText As String
    Private _Error As Boolean
    Private _Initialize As Boolean
    Private strPasw As String
    Private LastSendTime As String
    Private LastSendID As Integer
    Private LastReceiptTime As String
    Private LastTransferReceipt As String
    Private LastTransferSendID As Integer
    Private LastID As Integer

    Public Property remoteConnectionString() As String
        Get
            Return _remoteConnectionString
        End Get
        Set(ByVal Value As String)
            ' Value must not be Nothing, since Trim is called on it. Trimming means a
            ' whitespace-only string is stored as "", so Initialize rejects it as empty.
            _remoteConnectionString = Value.Trim
        End Set
    End Property

    Public Property localConnectionString() As String
        Get
            Return _localConnectionString
        End Get
        Set(ByVal Value As String)
            _localConnectionString = Value.Trim
        End Set
    End Property

    Public ReadOnly Property remoteMaxID() As Integer
        Get
            Return _remoteMaxID
        End Get
    End Property

    Public ReadOnly Property localMaxID() As Integer
        Get
            Return _localMaxID
        End Get
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return _ErrorText
        End Get
    End Property

    Private Sub MsgErSQL(ByVal er As SqlClient.SqlException, Optional ByVal intMsgBoxStyle As Integer = MsgBoxStyle.Exclamation)
        ' Only records the text in _ErrorText, overwriting earlier messages instead of appending.
        _ErrorText = "Error! Error N " & er.Number & vbCrLf & er.Message & vbCrLf & er.Procedure
    End Sub

    Public Sub TerminateImport()
        _terminate = True
    End Sub

    Public Function Initialize() As Boolean
        ' ReturnCode is raised here and lowered only at the very end, so any early exit leaves it
        ' raised by one.
        ReturnCode += 1
        _ErrorText = ""
        Initialize = False
        _Initialize = False
        FirstOrderID = 0
        If _remoteConnectionString = "" Then
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "remoteConnectionString is empty!"
            Exit Function
        End If
        If _localConnectionString = "" Then
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "localConnectionString is empty!"
            Exit Function
        End If

        ' _Error is cleared before each step so that each check sees only the failure of the step
        ' just run.
        _Error = False
        ConnectMySQL()
        If _Error Then
            Exit Function
        End If

        _Error = False
        ConnectMSSQL()
        If _Error Then
            Exit Function
        End If

        _Error = False
        Dim tmpID As Integer = GetParamSQL("CurrentBranchID", "-1", False, "")
        ' For example, if Branch is 3 and the lookup returns 5, Branch becomes 5 and is written
        ' back to the settings store. The lookup's default "-1" applies when no value is found.
        If tmpID <> Branch Then
            Branch = tmpID
            SetParamINI("Branch", Branch)
        End If
        strPasw = ""
        MyBaseName = GetParamINI("MyBaseName", "copier_cm")
        ' Builds a 15-character string. For position n, the code of the nth character of the fixed
        ' text is XORed with the code of the nth character from its end plus 5, because + binds
        ' tighter than Xor.
        For filecount As Integer = 1 To 15
            strPasw = strPasw & Chr(Asc(Mid("About technical support for this programm you must to address in company Example Soft Co.", filecount)) Xor Asc(Microsoft.VisualBasic.Right("About technical support for this programm you must to address in company Example Soft Co.", filecount)) + 5)
        Next

        objFTP.PassiveMode = True
        ' Any _Error raised after the reset above stops Initialize here, before the instance is
        ' marked initialized.
        If _Error Then
            Initialize = False
            _Initialize = False
            Exit Function
        End If

        Initialize = True
        _Initialize = True

        CheckIsCenter()

        ' The key carries the branch number, so branch 5 writes "LastSyncDM5". A center
        ' additionally writes the unsuffixed key below.
        SetParamWEB("LastSyncDM" & Branch, Format(Now, "yyyy-MM-dd HH:mm:ss"), "Last Activite")
        PCH("LastSyncDM" & Branch & ":" & Format(Now, "yyyy-MM-dd HH:mm:ss"), True, False)
        If IsCenter Then
            SetParamWEB("LastSyncDM", Format(Now, "yyyy-MM-dd HH:mm:ss"), "Last Activite Center")
            PCH("LastSyncDM:" & Format(Now, "yyyy-MM-dd HH:mm:ss"), True, False)
        End If
        ReturnCode -= 1
    End Function

    Private Sub ConnectMySQL()

        Try
            If Not conMySQL Is Nothing Then
                ' An open connection is closed first because ADO.NET does not allow
                ' ConnectionString to change while the connection is open.
                If conMySQL.State = ConnectionState.Open Then conMySQL.Close()
            End If
            conMySQL.ConnectionString = _remoteConnectionString
            conMySQL.Open()
        Catch ex As MySqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conMySQL.Open()" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conMySQL.Open()" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try

        ' Relies on MySQLCommand1 already existing, which the constructor ensures. This binding is
        ' skipped when the connection fails.
        MySQLCommand1.Connection = conMySQL
        MySQLCommand1.CommandType = CommandType.Text
        ' Commands on the remote connection give up after 20 seconds.
        MySQLCommand1.CommandTimeout = 20
        ' Lets the UI message loop run after a connect, which may be slow.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub ConnectMSSQL()
        Try
            If Not conCopyM_Exec Is Nothing Then
                If conCopyM_Exec.State = ConnectionState.Open Then conCopyM_Exec.Close()
            End If
            conCopyM_Exec.ConnectionString = _localConnectionString
            conCopyM_Exec.Open()
        Catch ex As SqlClient.SqlException
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            ' SqlException messages add the server's error number and procedure name instead of
            ' the stack trace.
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conCopyM_Exec.Open()" & vbCrLf & "Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            Exit Sub
        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conCopyM_Exec.Open()" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try
        SQLCommand1.Connection = conCopyM_Exec
        SQLCommand1.CommandType = CommandType.Text
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub New()
        ' Created here rather than at its declaration, but still before any ConnectMySQL call,
        ' which binds it to conMySQL.
        MySQLCommand1 = New MySqlCommand
    End Sub

    Public Sub Dispose()
        ' Resume Next lets every cleanup step below run even if an earlier one throws.
        On Error Resume Next
        MySQLCommand1.Dispose()
        SQLCommand1.Dispose()
        If Not Me.conCopyM_Exec Is Nothing Then
            If Me.conCopyM_Exec.State = ConnectionState.Open Then
                Me.conCopyM_Exec.Close()
            End If
        End If
        ' The connection fields are left as Nothing, so calling Initialize again on this instance
        ' would fail inside the connect helpers' generic catch.
        Me.conCopyM_Exec = Nothing

        If Not Me.conMySQL Is Nothing Then
            If Me.conMySQL.State = ConnectionState.Open Then
                Me.conMySQL.Close()
            End If
        End If
        Me.conMySQL = Nothing

        If Not IsNothing(objFTP) Then
            If objFTP.IsLoggedIn Then
                objFTP.CloseConnection()
            End If
            System.Windows.Forms.Application.DoEvents()
            ' Runs after a message-loop pass, and whether or not the session was logged in, before
            ' the FTP object is released.
            objFTP.CheckCloseConnection()
            objFTP = Nothing
        End If

    End Sub

End Class

End Namespace
