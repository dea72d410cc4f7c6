Imports System.IO
Imports System.Xml

''' <summary>
''' The program's settings file and its file and version helpers. The settings are kept as
''' elements of one XML file, SyncDM.xml in PathAppData, with a backup copy beside it.
''' </summary>
Public Module CommonNET

  Private Function SettingsFile() As String
    If String.IsNullOrEmpty(PathAppData) Then
      PathAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & Path.DirectorySeparatorChar & Application.ProductName & Path.DirectorySeparatorChar
      Directory.CreateDirectory(PathAppData)
    End If
    Return PathAppData & "SyncDM.xml"
  End Function

  ''' <summary>
  ''' Nothing when the file is missing or cannot be read as XML.
  ''' </summary>
  Private Function LoadSettings(ByVal FileName As String) As XmlDocument
    Try
      Dim doc As New XmlDocument
      doc.Load(FileName)
      If doc.DocumentElement Is Nothing Then Return Nothing
      Return doc
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Function GetParamINI(ByVal ParamName As String, ByVal DefaultValue As String) As String
    Dim doc As XmlDocument = LoadSettings(SettingsFile())
    If doc Is Nothing Then Return DefaultValue
    Dim node As XmlNode = doc.DocumentElement.Item(ParamName)
    If node Is Nothing Then Return DefaultValue
    Return node.InnerText
  End Function

  ''' <summary>
  ''' A settings file that exists but cannot be read is left as it is, for CheckBackupFileXML_INI
  ''' to restore.
  ''' </summary>
  Public Sub SetParamINI(ByVal ParamName As String, ByVal ParamValue As String)
    Dim FileName As String = SettingsFile()
    Dim doc As XmlDocument = LoadSettings(FileName)
    If doc Is Nothing Then
      If File.Exists(FileName) Then Exit Sub
      doc = New XmlDocument
      doc.AppendChild(doc.CreateElement("Settings"))
    End If
    Dim node As XmlNode = doc.DocumentElement.Item(ParamName)
    If node Is Nothing Then node = doc.DocumentElement.AppendChild(doc.CreateElement(ParamName))
    node.InnerText = ParamValue
    Try
      doc.Save(FileName)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Copies a readable settings file to SyncDM.xml.bak, or puts the backup in place of a settings
  ''' file that is missing or cannot be read.
  ''' </summary>
  Public Sub CheckBackupFileXML_INI()
    Dim FileName As String = SettingsFile()
    Dim BackupName As String = FileName & ".bak"
    If LoadSettings(FileName) IsNot Nothing Then
      File.Copy(FileName, BackupName, True)
      PCH("Backup settings file: " & BackupName, True, False)
    ElseIf LoadSettings(BackupName) IsNot Nothing Then
      File.Copy(BackupName, FileName, True)
      PCH("Settings file restored from " & BackupName, True, False)
    End If
  End Sub

  Public Function GetFileVersion(ByVal FileName As String) As Version
    If Not File.Exists(FileName) Then Return New Version(0, 0, 0, 0)
    Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName)
    Return New Version(info.FileMajorPart, info.FileMinorPart, info.FileBuildPart, info.FilePrivatePart)
  End Function

  ''' <summary>
  ''' The number VersionToLong gives, so 1.0.0.1 is 1000000001; a missing file gives 0.
  ''' </summary>
  Public Function GetFileVersionToLong(ByVal FileName As String) As Long
    Return VersionToLong(GetFileVersion(FileName))
  End Function

  ''' <summary>
  ''' The inverse of VersionToLong: "1000000002" and "001000000002" give 1.0.0.2.
  ''' </summary>
  Public Function GetFileVersionFromString(ByVal VersionText As String) As Version
    Dim n As Long = CLng(VersionText)
    Return New Version(CInt(n \ 1000000000L), CInt((n \ 1000000L) Mod 1000), CInt((n \ 1000L) Mod 1000), CInt(n Mod 1000))
  End Function

  ''' <summary>
  ''' 0 when both are equal, 1 when the first is newer, 2 when the second is newer.
  ''' </summary>
  Public Function CompareVersion(ByVal Version1 As Version, ByVal Version2 As Version) As Integer
    Select Case Version1.CompareTo(Version2)
      Case Is > 0
        Return 1
      Case Is < 0
        Return 2
      Case Else
        Return 0
    End Select
  End Function

  Public Function GetFileSize(ByVal FileName As String) As Long
    If Not File.Exists(FileName) Then Return 0
    Return New FileInfo(FileName).Length
  End Function

  ''' <summary>
  ''' The name without folder and extension; the folder may be written with "\" or "/".
  ''' </summary>
  Public Function GetFileNameOnly(ByVal FileName As String) As String
    Dim Name As String = Mid(FileName, Math.Max(InStrRev(FileName, "\"), InStrRev(FileName, "/")) + 1)
    If InStrRev(Name, ".") > 0 Then Name = Left(Name, InStrRev(Name, ".") - 1)
    Return Name
  End Function

  Public Function AppDir() As String
    Return My.Application.Info.DirectoryPath & Path.DirectorySeparatorChar
  End Function

  ''' <summary>
  ''' About half a second, with the form's messages pumped meanwhile.
  ''' </summary>
  Public Sub DoWait()
    For i As Integer = 1 To 10
      Application.DoEvents()
      Threading.Thread.Sleep(50)
    Next
  End Sub

End Module
