' STAND-IN for AI_SERV.EXE, the program that 002_WindowsService1 runs with a whole schedule line
' ("iawacsddp=f0|f1|...|f15") before packing. It writes each file that field 15 names
' (tilde-separated) into the folder of field 13, each holding the line's period (fields 1 to 0).
Module AiServ
    Function Main(args As String()) As Integer
        Dim line As String = String.Join(" ", args)
        If line.IndexOf("="c) < 0 Then Console.Error.WriteLine("usage: AI_SERV.EXE name=f0|f1|...|f15") : Return 1
        Dim parts As String() = line.Substring(line.IndexOf("="c) + 1).Split("|"c)
        If parts.Length < 16 Then Console.Error.WriteLine("the line has fewer than 16 fields") : Return 1
        For Each name As String In parts(15).Trim().Split("~"c)
            File.WriteAllText(parts(13).Trim() & name, name & " for " & parts(10).Trim() & "/" & parts(11).Trim() & ", period " & parts(1) & " to " & parts(0) & Environment.NewLine)
        Next
        Return 0
    End Function
End Module
