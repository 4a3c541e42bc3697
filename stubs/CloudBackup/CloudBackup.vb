' STAND-IN for CloudBackup.exe, which 003_WindowsService1 runs with one pipe-joined argument:
' "<archive>|<cloud folder>|<client id>|<password>|<log file>|<temp file>". In place of a cloud
' store it copies the archive into the local folder <cloud folder>/<client id>/ and appends a line
' to the log file.
Module CloudBackup
    Function Main(args As String()) As Integer
        Dim fields As String() = String.Join(" ", args).Split("|"c)
        If fields.Length < 5 Then Console.Error.WriteLine("usage: CloudBackup.exe archive|folder|client|password|logfile|tempfile") : Return 1
        Dim archive As String = fields(0), logFile As String = fields(4)
        If fields(2).Trim() = "" OrElse fields(3).Trim() = "" OrElse Not File.Exists(archive) Then
            File.AppendAllText(logFile, "cloud backup refused: missing client, password or archive " & archive & Environment.NewLine)
            Return 2
        End If
        Dim target As String = Path.Combine(fields(1), fields(2).Trim())
        Directory.CreateDirectory(target)
        Dim stored As String = Path.Combine(target, archive.Substring(archive.LastIndexOfAny({"\"c, "/"c}) + 1))
        File.Copy(archive, stored, True)
        File.AppendAllText(logFile, "cloud backup stored " & stored & " (" & New FileInfo(stored).Length & " bytes) " & Now.ToString() & Environment.NewLine)
        Return 0
    End Function
End Module
