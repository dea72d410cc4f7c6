' LoaderDM stand-in: after DelayStartS seconds puts each Name_new.ext of its folder in place of Name.ext and starts SyncDM.exe again.
Module Program
  Sub Main()
    ' SyncDM starts it as appDir & "\LoaderDM.exe": under Mono that "\" stays in the path, so it is made a separator here.
    Dim AppFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar))
    Dim SettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SyncDM", "SyncDM.xml")
    Dim DelayStartS As Integer = 0

    If File.Exists(SettingsFile) Then
      Dim doc As New XmlDocument
      doc.Load(SettingsFile)
      Dim node As XmlNode = doc.DocumentElement.Item("DelayStartS")
      If node IsNot Nothing AndAlso IsNumeric(node.InnerText) Then DelayStartS = CInt(node.InnerText)
    End If
    Console.WriteLine("LoaderDM: wait " & DelayStartS & " sec.")
    Threading.Thread.Sleep(DelayStartS * 1000)

    For Each NewFile As String In Directory.GetFiles(AppFolder, "*_new.*")
      Dim Name As String = Path.GetFileNameWithoutExtension(NewFile)
      If Not Name.EndsWith("_new") Then Continue For
      Dim OldFile As String = Path.Combine(AppFolder, Left(Name, Name.Length - 4) & Path.GetExtension(NewFile))
      File.Delete(OldFile)
      File.Move(NewFile, OldFile)
      Console.WriteLine("LoaderDM: " & NewFile & " -> " & OldFile)
    Next

    ' As SyncDM starts LoaderDM: Process.Start with the default UseShellExecute; Mono runs a .exe with itself.
    Process.Start(Path.Combine(AppFolder, "SyncDM.exe")).Dispose()
  End Sub
End Module
