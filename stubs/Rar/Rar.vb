' STAND-IN for rar.exe, which the two services start as c:\cntr_dir\rar.exe. It takes only the
' command the services give, "a -ep -dh <archive> <file>", and adds the file to the archive under
' its bare name (-ep), replacing an entry of the same name. The archive it writes is a ZIP file
' under the .rar name: the RAR format itself is not written here. -dh is accepted and ignored.
Module Rar
    Function Main(args As String()) As Integer
        If args.Length < 3 OrElse args(0).ToLower() <> "a" Then
            Console.Error.WriteLine("usage: rar a [-ep] [-dh] <archive> <file>...")
            Return 1
        End If
        Dim names As String() = args.Skip(1).Where(Function(a) Not a.StartsWith("-")).ToArray()
        Using archive As ZipArchive = ZipFile.Open(names(0), ZipArchiveMode.Update)
            For Each name As String In names.Skip(1)
                If Not File.Exists(name) Then Console.Error.WriteLine("cannot open " & name) : Return 10
                Dim entryName As String = name.Substring(name.LastIndexOfAny({"\"c, "/"c}) + 1)
                Dim old As ZipArchiveEntry = archive.GetEntry(entryName)
                If old IsNot Nothing Then old.Delete()
                archive.CreateEntryFromFile(name, entryName)
                Console.WriteLine("Adding " & name & " OK")
            Next
        End Using
        Return 0
    End Function
End Module
