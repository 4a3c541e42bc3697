' Runs as a Windows service that wakes every five minutes and rereads the schedule file, where
' each line is a name, an equals sign, then pipe-separated fields. For each due line named
' iawacsddp, it runs an external program, packs the listed output files into a RAR archive with
' rar.exe, and posts the archive with the line's credentials as JSON. After at least one upload
' succeeds, it advances the date and file-name fields of the uploaded entries and rewrites the
' schedule file. OnStart must run first, because it sets Logfile and attaches the timer that
' drives myProcess.
Imports System.ServiceProcess
Imports Newtonsoft.Json.JsonConvert
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Stays empty until OnStart assigns it; StringWriteLine swallows the failure of opening an
    ''' empty path, so anything logged earlier is lost.
    ''' </summary>
    Private Logfile As String = ""
    Private ServiceType As String = ""
    ''' <summary>
    ''' A System.Timers.Timer with no synchronizing object raises Elapsed on a thread-pool thread,
    ''' so myProcess runs off the service's main thread.
    ''' </summary>
    Private myTimer As New System.Timers.Timer()
    ''' <summary>
    ''' Holds field 8 of every schedule line, collected in OnStart; GetHCF later sorts this list in
    ''' place.
    ''' </summary>
    Private IntervalList As New List(Of Integer)()
    ''' <summary>
    ''' myProcess declares its own local with the same name, so changing this field does not
    ''' redirect that method.
    ''' </summary>
    Private paramfile As String = "c:\cntr_dir\calrovel.txt"

    Protected Overrides Sub OnStart(ByVal args() As String)
        Logfile = ("C:\cntr_dir\FenmebexLogfile.txt")
        StringWriteLine(Logfile, "onstart " & Now.ToLocalTime.ToString(), True)
        paramfile = "c:\cntr_dir\calrovel.txt"
        Dim lines As List(Of String)
        ' A missing or unreadable schedule file throws here, so OnStart fails and the service does
        ' not start.
        lines = File.ReadAllLines(paramfile).ToList
        For i As Integer = 0 To lines.Count - 1
            ' Each line needs an equals sign and at least nine pipe fields after it; otherwise
            ' indexing words(1) or parts(8) throws and startup fails.
            Dim words As String() = lines(i).Split(New Char() {"="c})
            Dim parts() As String = words(1).Split(New Char() {"|"c})

            ' Field 8 is converted implicitly from text, so a non-numeric value throws
            ' InvalidCastException.
            Dim Interval As Integer = parts(8)
            IntervalList.Add(Interval)
        Next
        ' lines(0) needs at least one line, so an empty schedule file makes OnStart throw at this
        ' point.
        StringWriteLine(Logfile, MaskSecrets(lines(0)) & " " & Now.ToLocalTime.ToString(), True)
        SchedulerProcess()
    End Sub
    Sub SchedulerProcess()
        Try
            StringWriteLine(Logfile, "SchedulerProcess start", True)
            Dim commontimer As Integer = GetHCF(IntervalList)
            ' The timer period is fixed: 60000 ms times 5 gives 300000 ms, five minutes, whatever
            ' values the intervals hold.
            commontimer = 5
            myTimer.Interval = 60000 * commontimer
            myTimer.Start()
            myTimer.AutoReset = True
            ' The handler is attached once here; myProcess detaches it and reattaches it around
            ' each run.
            AddHandler myTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf myTimer_Elapsed)
            myTimer.Enabled = True
        Catch ex As System.Exception
            StringWriteLine(Logfile, ex.Message & "  in SchedulerProcess " & Now.ToLocalTime.ToString(), True)
            ' On any setup failure, this stops a service by that name through the service control
            ' manager.
            Using ctrl As New ServiceController("DASerice")
                ctrl.[Stop]()
            End Using

        End Try

        StringWriteLine(Logfile, "SchedulerProcess ending  " & Now.ToLocalTime.ToString(), True)

    End Sub

    Private Sub myTimer_Elapsed(obj As Object, e As EventArgs)
        StringWriteLine(Logfile, "timer starts  " & Now.ToLocalTime.ToString(), True)
        myProcess()
        StringWriteLine(Logfile, "timer ends  " & Now.ToLocalTime.ToString(), True)
    End Sub

    Private Sub myProcess()
        Dim paramfile As String = "c:\cntr_dir\calrovel.txt"
        StringWriteLine(Logfile, "myProcess starts  " & Now.ToLocalTime.ToString(), True)
        ' Detaching the handler means ticks that fire during a long run call nothing, so runs
        ' never overlap. The AddHandler in the Finally at the end of this method restores it, also
        ' when an exception escapes.
        RemoveHandler myTimer.Elapsed, AddressOf myTimer_Elapsed
        Try
        ' Set by any successful upload and never reset inside the loop; it gates the rewrite of
        ' the schedule file after the loop.
        Dim pUpload As Boolean = False

        Dim lines As List(Of String)
        ' The file is reread on every tick, so manual edits take effect on the next run.
        lines = File.ReadAllLines(paramfile).ToList
        For i As Integer = 0 To lines.Count - 1
            Dim words As String() = lines(i).Split(New Char() {"="c})
            Dim parts() As String = words(1).Split(New Char() {"|"c})

            Dim work As String = words(0).Trim().ToLower()
            Dim dt As String = Now.ToLocalTime.ToString("yyyyMMddHHmmss")
            Dim dt0 As String = Now.ToLocalTime.ToString("yyyyMMddHHmmss")
            ' Field 0 is the due date, padded to 14 digits; a value starting with "Next" leaves
            ' dt0 equal to now, so that entry is never due.
            If Not parts(0).StartsWith("Next") Then dt0 = Strings.Left(parts(0) & "000000", 14)
            StringWriteLine(Logfile, "process second line" & MaskSecrets(lines(i)) & " " & Now.ToLocalTime.ToString(), True)

            Dim CmdLocation As String
            CmdLocation = parts(2)

            ' work is already trimmed and lower-cased, so any casing of the name matches; lines
            ' with other names pass through unchanged.
            Select Case work.ToLower
                Case "iawacsddp"
                    ' Folder and archive name are joined without a separator, so field 13 must end
                    ' with its own backslash; the same holds for each file in field 15.
                    Dim archivePath As String = parts(13).Trim() & parts(14).Trim()
                    Dim srcFolder As String = parts(13).Trim()
                    Dim Files() As String = parts(15).Trim().Split(New Char() {"~"c})
                    Dim mrarpath As String = "c:\cntr_dir\rar.exe"
                    ' This is an ordinal-style compare of fixed-width yyyyMMdd digits. The entry
                    ' runs only once today's date is later than the due date, so a due date of
                    ' today waits until tomorrow.
                    If Strings.Left(dt, 8) > Strings.Left(dt0, 8) Then
                        StringWriteLine(Logfile, "case  param " & MaskSecrets(lines(i)) & " " & Now.ToLocalTime.ToString(), True)
                        Dim mfilepath As String = CmdLocation & "\AI_SERV.EXE"
                        ' The whole raw schedule line, credential fields included, becomes the
                        ' program's argument string, quoted so that its backslashes reach the program as they are.
                        Dim mfileparam As String = lines(i)
                        Dim utype As String = parts(6)
                        Dim mRepeat As Integer = parts(8)
                        Dim mProcessExecute As Boolean = False
                        StringWriteLine(Logfile, "old mparam " & MaskSecrets(mfileparam), True)
                        Try


                            Dim mstart As New ProcessStartInfo()
                            mstart.FileName = mfilepath
                            mstart.Arguments = """" & mfileparam & """"
                            mstart.WindowStyle = ProcessWindowStyle.Hidden
                            StringWriteLine(Logfile, "process ai_serv starts " & Now.ToLocalTime.ToString(), True)
                            Dim proc As Process = Process.Start(mstart)

                            ' This blocks the tick without a timeout until the program exits.
                            proc.WaitForExit()
                            proc.Close()
                            proc.Dispose()
                            StringWriteLine(Logfile, vbCrLf & "process ai_serv ends " & Now.ToLocalTime.ToString(), True)
                            ' Reached only when the program both started and exited without an
                            ' exception.
                            mProcessExecute = True


                        Catch ex As System.Exception
                            StringWriteLine(Logfile, ex.Message & " error in processing awacs  module " & work & " " & Now.ToLocalTime.ToString(), True)

                        End Try
                        If mProcessExecute Then
                            StringWriteLine(Logfile, archivePath & " " & Now.ToLocalTime.ToString(), True)
                            For j As Integer = 0 To Files.Count - 1
                                StringWriteLine(Logfile, "zip file " & archivePath & " adding " & Now.ToLocalTime.ToString(), True)
                                Dim zfilename As String = srcFolder & Files(j)
                                ' Each listed file that exists gets its own rar.exe run. The
                                ' switch "a" adds to the archive, -ep drops stored paths, and -dh
                                ' opens files that are in use; missing files are skipped.
                                If File.Exists(zfilename) Then
                                    StringWriteLine(Logfile, "adding " & zfilename & " adding " & Now.ToLocalTime.ToString(), True)
                                    Dim rarArguments As String = " a -ep -dh """ & archivePath & """ """ & zfilename & """"
                                    Dim p As Process = Process.Start(New ProcessStartInfo() With {.FileName = mrarpath, .Arguments = rarArguments, .WindowStyle = ProcessWindowStyle.Hidden})
                                    p.WaitForExit()
                                    p.Close()
                                    p.Dispose()
                                End If
                            Next

                            ' The upload is attempted only if rar produced the archive.
                            If File.Exists(archivePath) Then
                                StringWriteLine(Logfile, "zip file " & archivePath & " processed " & Now.ToLocalTime.ToString(), True)

                                Dim DeveloperID As String
                                Dim UserID As String
                                Dim Password As String

                                DeveloperID = parts(10).Trim()
                                UserID = parts(11).Trim()
                                Password = parts(12).Trim()

                                StringWriteLine(Logfile, "file uploading " & archivePath & " Starts " & Now.ToLocalTime.ToString(), True)
                                ' Set only by this entry's own upload; it gates this entry's date advance.
                                Dim mUploaded As Boolean = False
                                Try

                                    Using WSclient As New System.Net.WebClient
                                    Dim Msg As String = ""
                                    Dim uploadUrl As String = If(System.Configuration.ConfigurationManager.AppSettings("UploadUrl"), "https://files.example/api/FileUpload/DDPFileUpload")
                                    ' This ORs TLS 1.2 into a process-wide setting, which affects
                                    ' every later connection made by the service.
                                    System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
                                    Dim _FileStream As FileStream = File.OpenRead(archivePath)
                                    ' The array has Length elements because VB bounds are
                                    ' inclusive. A zero-byte archive gives ufile(-1), an empty
                                    ' array.
                                    Dim ufile(CInt(_FileStream.Length - 1)) As Byte
                                    _FileStream.Read(ufile, 0, ufile.Length)
                                    ' The body is a JSON array holding one object; Newtonsoft.Json
                                    ' writes the byte array as a base64 string.
                                    Dim parameters As New List(Of UploadDDPList)
                                    Dim data As New UploadDDPList

                                    data.DeveloperID = DeveloperID
                                    data.UserID = UserID
                                    data.Password = Password
                                    data.Content = ufile
                                    parameters.Add(data)

                                    _FileStream.Close()

                                    WSclient.Headers("content-type") = "application/json"
                                    ' WebClient throws a WebException on a failed HTTP status,
                                    ' which lands in the Catch below and leaves pUpload and mUploaded unchanged.
                                    Msg = WSclient.UploadString(uploadUrl, "post", SerializeObject(parameters))

                                    StringWriteLine(Logfile, "uploading result " & Msg & "  " & Now.ToLocalTime.ToString(), True)
                                    pUpload = True
                                    mUploaded = True
                                    End Using
                                Catch ex As System.Exception
                                    StringWriteLine(Logfile, ex.Message & " error in uploading  module " & work & " " & Now.ToLocalTime.ToString(), True)
                                End Try
                                If (mUploaded) Then
                                    Try
                                        StringWriteLine(Logfile, "start setting next iawacsddp time " & Now.ToLocalTime.ToString(), True)

                                        ' Fields 0 and 1 are padded and cut to 14 characters. An
                                        ' 8-digit yyyyMMdd field becomes yyyyMMdd000000, which
                                        ' ParseExact needs.
                                        Dim PrevTime As String = Strings.Left(parts(1) + "00000000", 14)
                                        Dim TransTime As String = Strings.Left(parts(1) + "00000000", 14)
                                        Dim DueDate As String = Strings.Left(parts(0) + "000000", 14)
                                        StringWriteLine(Logfile, "line no 147 " & Now.ToLocalTime.ToString(), True)
                                        StringWriteLine(Logfile, "line no 149 " & Now.ToLocalTime.ToString(), True)
                                        ' PrevTime and TransTime are passed ByRef and come back
                                        ' reset to the first day of the new period's month.
                                        Dim LastDate As String = NextDateByPeriod(PrevTime, TransTime, DueDate, utype, mRepeat)
                                        ' The new archive name is S, then the PrevTime day, then
                                        ' the LastDate day, month and two-digit year. For example,
                                        ' PrevTime day 01 with LastDate day 30, month 06 and year
                                        ' YY gives S013006YY.rar.
                                        Dim nrarFile As String = "S" & Mid(PrevTime, 7, 2) & Mid(LastDate, 7, 2) & Mid(LastDate, 5, 2) & Mid(LastDate, 3, 2) & ".rar"
                                        StringWriteLine(Logfile, "line no 151 " & Now.ToLocalTime.ToString(), True)
                                        parts(1) = PrevTime
                                        parts(0) = LastDate
                                        ' archivePath was built from the old field 14, so this run's
                                        ' archive keeps the old name and the new name is used at
                                        ' the next due run.
                                        parts(14) = nrarFile
                                        StringWriteLine(Logfile, "line no 155 " & PrevTime & " " & LastDate & " " & nrarFile & " " & Now.ToLocalTime.ToString(), True)
                                        Dim amplist() As String = {"S", "C", "P", "PC"}
                                        Dim plist As String = ""
                                        For j As Integer = 0 To amplist.Count - 1
                                            ' This builds four tilde-separated names (S, C, P, PC)
                                            ' with the same date suffix and a .txt extension; they
                                            ' become the files packed on the next run.
                                            Dim nextFile As String = amplist(j) & Mid(PrevTime, 7, 2) & Mid(LastDate, 7, 2) & Mid(LastDate, 5, 2) & Mid(LastDate, 3, 2) & ".txt"
                                            StringWriteLine(Logfile, "mop2b(y) " & amplist(j) & " " & nextFile & " " & Now.ToLocalTime.ToString(), True)
                                            plist = plist + IIf(plist.Length = 0, "", "~") + nextFile
                                        Next
                                        parts(15) = plist
                                        StringWriteLine(Logfile, "line no 162 " & Now.ToLocalTime.ToString(), True)
                                        ' Rejoining words keeps any text after a second equals
                                        ' sign, because only words(1) is replaced.
                                        Dim jstring As String = Strings.Join(parts, "|")
                                        words(1) = jstring
                                        lines(i) = Strings.Join(words, "=")
                                        StringWriteLine(Logfile, "ending next iawacsddp time " & Now.ToLocalTime.ToString(), True)

                                    Catch ex As System.Exception
                                        StringWriteLine(Logfile, ex.Message & " error in setting next date " & work & " " & Now.ToLocalTime.ToString(), True)
                                    End Try

                                End If
                            End If
                        End If
                    End If

            End Select
            StringWriteLine(Logfile, i.ToString & " process last " & MaskSecrets(lines(i)) & " " & Now.ToLocalTime.ToString(), True)
        Next
        Try
            ' Lines that were not due or failed are written back unchanged; the file is rewritten
            ' only when some upload succeeded.
            If pUpload Then
                StringWriteLine(Logfile, MaskSecrets(lines(0)) & " " & Now.ToLocalTime.ToString(), True)
                File.WriteAllLines(paramfile, lines.ToArray())
                StringWriteLine(Logfile, " writing new lines to calrovel " & Now.ToLocalTime.ToString(), True)
            End If
        Catch ex As System.Exception
            StringWriteLine(Logfile, ex.Message & " error in writing next txt file " & ServiceType & " " & Now.ToLocalTime.ToString(), True)
        End Try
        StringWriteLine(Logfile, "exit myprocess", True)
        Finally
        AddHandler myTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf myTimer_Elapsed)
        End Try
    End Sub

    ''' <summary>
    ''' This opens and closes a TCP connection to a public web host on the given port (default 80).
    ''' It returns "Y" if the connection succeeds and "N" on any exception.
    ''' </summary>
    Function CheckInternetConnection(Optional ByVal mPortNo As Int16 = 80) As String
        Dim mstatus As String
        Try
            Dim client As New Net.Sockets.TcpClient("www.google.com", mPortNo)
            client.Close()
            mstatus = "Y"
        Catch ex As Exception
            mstatus = "N"
        End Try
        Return mstatus
    End Function
    Protected Overrides Sub OnStop()
    End Sub
    ''' <summary>
    ''' Appends when AddLast is set and the file exists; otherwise FileMode.Create truncates or
    ''' creates the file. Every exception is swallowed, so logging problems never interrupt
    ''' processing.
    ''' </summary>
    Sub StringWriteLine(ByVal TxtFile As String, ByVal TxtString As String, Optional ByVal AddLast As Boolean = True)
        Try
            Dim fs As FileStream
            Dim msmode As FileMode = IO.FileMode.Create
            If (AddLast And File.Exists(TxtFile)) Then
                msmode = IO.FileMode.Append
                fs = New FileStream(TxtFile, msmode, IO.FileAccess.Write)
            Else
                fs = New FileStream(TxtFile, msmode, IO.FileAccess.ReadWrite)
            End If
            Dim sr As New StreamWriter(fs)
            sr.WriteLine(TxtString)
            sr.Flush()
            sr.Close()
            fs.Close()

        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces field 12, the password, with **** before logging. This applies only when the line
    ''' has an equals sign and at least 13 fields; anything else is returned as given.
    ''' </summary>
    Private Function MaskSecrets(ByVal line As String) As String
        Dim words As String() = line.Split(New Char() {"="c})
        If words.Length < 2 Then Return line
        Dim parts() As String = words(1).Split(New Char() {"|"c})
        If parts.Length > 12 Then parts(12) = "****"
        words(1) = Strings.Join(parts, "|")
        Return Strings.Join(words, "=")
    End Function

    ''' <summary>
    ''' Sorts the list in place, then tries each candidate from the smallest value down to 1; the
    ''' first one that divides every entry is the greatest common divisor. For example, [10, 15]
    ''' fails at 10 through 6 and returns 5. If the smallest value is 0 or below, the loop does not
    ''' run and the result is 1; an empty list throws at NosList(0).
    ''' </summary>
    Private Function GetHCF(ByVal NosList As List(Of Integer)) As Integer
        Dim HCF As Integer = 1

        NosList.Sort()
        For i As Integer = NosList(0) To 1 Step -1
            Dim flaghcf As Boolean = True
            For j As Integer = 0 To NosList.Count - 1
                Dim Remainder As Integer = 0
                Math.DivRem(NosList(j), i, Remainder)
                If Remainder <> 0 Then
                    flaghcf = False
                    Exit For
                End If
            Next
            If flaghcf Then
                HCF = i
                Exit For
            End If
        Next
        Return HCF
    End Function
    ''' <summary>
    ''' Computes the next due date from lastdate according to the period code and returns it as
    ''' yyyyMMdd000000. Any code other than "0", "1" or "2" returns an empty string and leaves the
    ''' ByRef arguments as passed.
    ''' </summary>
    Private Function NextDateByPeriod(ByRef PrevTime As String, ByRef TransTime As String, ByRef lastdate As String, ByVal UploadPeriod As String, ByVal mRepeat As Integer) As String
        Dim NewDateTime As String = ""
        ' Monthly: the 15th plus 30 days always lands in the next month, and that month's 1st
        ' minus one day is the end of lastdate's month. If lastdate already is that month end at
        ' midnight, a second 30-day step yields the end of the next month.
        If UploadPeriod = "0" Then
            Dim lastDateTime As DateTime = DateTime.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim nextMidDate As DateTime = DateTime.ParseExact(lastDateTime.Year & Right(lastDateTime.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            nextMidDate = nextMidDate + System.TimeSpan.FromDays(30)
            Dim nextLastDate As DateTime = DateTime.ParseExact(nextMidDate.Year & Right(nextMidDate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            nextLastDate = nextLastDate - System.TimeSpan.FromDays(1)
            If nextLastDate = lastDateTime Then
                nextMidDate = nextMidDate + System.TimeSpan.FromDays(30)
                nextLastDate = DateTime.ParseExact(nextMidDate.Year & Right(nextMidDate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
                nextLastDate = nextLastDate - System.TimeSpan.FromDays(1)
            End If

            NewDateTime = Left(nextLastDate.ToString("yyyyMMddHHmmss"), 8) & "000000"
            PrevTime = Left(NewDateTime, 6) & "01000000"
            TransTime = Left(NewDateTime, 6) & "01000000"
        End If
        ' Half-monthly: a month-end lastdate moves to the 15th of the next month with trans day
        ' 01. A day of 15 or later moves to this month's end with trans day 16, and an earlier day
        ' moves to this month's 15th.
        If UploadPeriod = "1" Then
            Dim lastDateTime As DateTime = DateTime.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim nextMidDate As DateTime = DateTime.ParseExact(lastDateTime.Year & Right(lastDateTime.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            nextMidDate = nextMidDate + System.TimeSpan.FromDays(30)
            Dim nextLastDate As DateTime = DateTime.ParseExact(nextMidDate.Year & Right(nextMidDate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            nextLastDate = nextLastDate - System.TimeSpan.FromDays(1)
            Dim LastDay As Integer = nextLastDate.Day
            Dim nextTransDay As String = "01"
            If nextLastDate = lastDateTime Then
                nextLastDate = DateTime.ParseExact(nextMidDate.Year & Right(nextMidDate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            Else
                nextMidDate = DateTime.ParseExact(lastDateTime.Year & Right(lastDateTime.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
                If lastDateTime.Day >= 15 Then
                    nextTransDay = "16"
                    ' LastDay is always 28 to 31, so concatenating it gives two digits.
                    nextLastDate = DateTime.ParseExact(nextMidDate.Year & Right(nextMidDate.Month + 100, 2) & LastDay & "000000", "yyyyMMddHHmmss", Nothing)
                Else
                    nextLastDate = DateTime.ParseExact(nextMidDate.Year & Right(nextMidDate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
                End If
            End If
            NewDateTime = Left(nextLastDate.ToString("yyyyMMddHHmmss"), 8) & "000000"
            PrevTime = Left(NewDateTime, 6) & "01000000"
            TransTime = Left(NewDateTime, 6) & nextTransDay & "000000"
        End If
        ' Daily: the result is the day after lastdate, and both ByRef values become the first of
        ' that day's month.
        If UploadPeriod = "2" Then
            Dim lastDateTime As DateTime = DateTime.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim nextDate As DateTime = lastDateTime + System.TimeSpan.FromDays(1)
            NewDateTime = Left(nextDate.ToString("yyyyMMddHHmmss"), 8) & "000000"
            PrevTime = Left(NewDateTime, 6) & "01000000"
            TransTime = PrevTime
        End If
        Return NewDateTime
    End Function

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Frees the designer container before the base class disposes the service.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1()}

        ' This hands the service to the service control manager and blocks until it stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ' 
        ' Service1
        ' 
        Me.ServiceName = "Service1"

    End Sub
    ''' <summary>
    ''' The public field names become the JSON property names the upload endpoint receives.
    ''' </summary>
    Public Class UploadDDPList
        Public DeveloperID As String
        Public UserID As String
        Public Password As String
        Public Content As Byte()
    End Class

End Class
