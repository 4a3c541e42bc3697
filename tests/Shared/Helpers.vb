' Helpers shared by the test projects: child processes (with message boxes dismissed as a user
' pressing Enter would), the stand-in server, and calls to members the programs keep private.

Public Module Helpers
    Public ReadOnly Property BinDir As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function NewWorkDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "t" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Runs a managed exe under mono; presses Enter on each message box until it exits, and
    ''' returns stdout, where each message box's text is traced. A locale such as de_DE.UTF-8 sets
    ''' the child's culture.</summary>
    Public Function RunExe(exe As String, args As String, workDir As String, Optional timeoutMs As Integer = 60000, Optional locale As String = Nothing) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(BinDir, exe) & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = workDir}
        info.EnvironmentVariables("MONO_ENV_OPTIONS") = "--trace=M:Microsoft.VisualBasic.Interaction:MsgBox" ' message box texts in stdout
        If locale IsNot Nothing Then info.EnvironmentVariables("LC_ALL") = locale
        Using p As Process = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEndAsync()
            Dim waited As Integer = 0
            While Not p.WaitForExit(500)
                Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False}).WaitForExit()
                waited += 500
                If waited > timeoutMs Then p.Kill() : Throw New TimeoutException(exe & " did not finish")
            End While
            Return output.Result
        End Using
    End Function

    ''' <summary>Runs action while the stand-in server listens on port, and stops the server after it.</summary>
    Public Sub WithStubServer(port As Integer, user As String, password As String, store As String, action As Action)
        Using server As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(BinDir, "StubServer.exe") & """ " & port & " " & user & " " & password & " """ & store & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
            server.StandardOutput.ReadLine() ' the "listening" line
            Try
                action()
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>Makes a working folder with the stand-ins linked in the current directory, where a
    ''' service's c:\cntr_dir\ files then lie.</summary>
    Public Function EnterServiceWorkDir() As String
        Dim dir As String = NewWorkDir()
        LinkStubs(dir)
        Directory.SetCurrentDirectory(dir)
        Return dir
    End Function

    ''' <summary>Starts a service in-process as its host would (OnStart), then runs one timer tick.</summary>
    Public Sub StartAndTick(service As Object)
        CallPrivate(service, "OnStart", New Object() {New String() {}})
        CallPrivate(service, "myTimer_Elapsed", Nothing, Nothing)
    End Sub

    ''' <summary>Starts a service in the working folder on a schedule whose pass throws and runs one
    ''' tick; then, with the good schedule in place, lets the service's own timer tick every 50 ms
    ''' until a pass reaches its end (the log's "exit myprocess"), for at most five seconds, and
    ''' stops the timer. Returns whether a pass did.</summary>
    Public Function PassesRunAfterAThrowingTick(service As Object, schedule As String, throwingLine As String, goodLine As String, logFile As String) As Boolean
        File.WriteAllLines(schedule, {throwingLine})
        CallPrivate(service, "OnStart", New Object() {New String() {}})
        Assert.Throws(Of TargetInvocationException)(Sub() CallPrivate(service, "myTimer_Elapsed", Nothing, Nothing))
        File.WriteAllLines(schedule, {goodLine})
        Dim timer As Timers.Timer = service.GetType().GetField("myTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(service)
        timer.Interval = 50
        Dim passed As Func(Of Boolean) = Function()
                                             Using reader As New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                                                 Return reader.ReadToEnd().Contains("exit myprocess")
                                             End Using
                                         End Function
        Dim until As DateTime = Now.AddSeconds(5)
        While Now < until AndAlso Not passed()
            Threading.Thread.Sleep(50)
        End While
        timer.Stop()
        Return passed()
    End Function

    ''' <summary>Links the stand-ins installed in /cntr_dir under the names Mono looks up in the working folder.</summary>
    Public Sub LinkStubs(workDir As String)
        For Each name As String In {"rar.exe", "AI_SERV.EXE", "CloudBackup.exe"}
            Process.Start(New ProcessStartInfo("ln", "-sf /cntr_dir/" & name & " ""c:\cntr_dir\" & name & """") With {.UseShellExecute = False, .WorkingDirectory = workDir}).WaitForExit()
        Next
    End Sub

    Public Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim t As Type = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Dim m As MethodInfo = t.GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Return m.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function
End Module
