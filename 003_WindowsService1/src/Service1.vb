' Runs a Windows service that backs up database tables on a schedule read from a pipe-delimited
' parameter file. OnStart collects each line's interval in minutes and hands them to
' SchedulerProcess, which sets a repeating timer to their greatest common divisor. Each tick calls
' myProcess, which rereads the file and, for every due "ibackup" line, runs rar.exe once per table
' into one timestamped archive. It can then launch CloudBackup.exe when a TCP probe succeeds, and
' it writes the next-run time back into the file. The timer handler is detached for the length of
' each pass, and every step is logged through StringWriteLine.
Imports System.Net.Sockets
Imports System.IO
Imports System.Timers

Public Class Service1

    Public Class UploadDDPList
        Public DeveloperID As String
        Public UserID As String
        Public Password As String

        Public Content As Byte()
    End Class
    Dim Logfile As String = ""
    Dim ServiceType As String = ""
    Dim myTimer As New Timer()
    ''' <summary>
    ''' Filled once in OnStart from field 8 of each parameter line, in minutes; GetHCF sorts this
    ''' list in place.
    ''' </summary>
    Dim IntervalList As New List(Of Integer)

    Dim paramfile As String = "c:\cntr_dir\hybservice.txt"

    ''' <summary>
    ''' Each parameter line has the form "name=f0|f1|...|f13". Every line must contain "=" and at
    ''' least nine fields with an integer in field 8, or the exception leaves OnStart and the
    ''' service does not start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Logfile = "C:\cntr_dir\ServiceLogfile.txt"

        StringWriteLine(Logfile, "onstart " & Now.ToLocalTime.ToString, True)
        paramfile = "c:\cntr_dir\hybservice.txt"
        Dim mlines() As String = File.ReadAllLines(paramfile)

        For flno As Integer = 0 To mlines.Count - 1
            Dim mline() As String = mlines(flno).Split("=")

            Dim marr() As String = mline(1).Split("|")
            Dim mInterval As Integer = CInt(marr(8))
            IntervalList.Add(mInterval)
        Next

        StringWriteLine(Logfile, mlines.Count.ToString & " " & Now.ToLocalTime.ToString, True)

        ' Called last so that IntervalList is complete before the timer period is computed.
        SchedulerProcess()
    End Sub

    Public Sub SchedulerProcess()
        Try
            StringWriteLine(Logfile, "SchedulerProcess start", True)

            ' Example: intervals 60 and 90 give 30, so the timer fires every 30 minutes and each
            ' schedule is checked at least as often as its own interval. An empty list makes
            ' GetHCF throw, which lands in the Catch below.
            Dim mIntervalCommon As Integer = GetHCF(IntervalList)

            ' Interval is in milliseconds and the schedule values are in minutes, so 30 becomes
            ' 1,800,000 ms.
            myTimer.Interval = 60000 * mIntervalCommon

            myTimer.Start()
            ' Use autoReset = true to loop continuously.
            myTimer.AutoReset = True
            ' Hook up the Elapsed event for the timer.
            AddHandler myTimer.Elapsed, AddressOf myTimer_Elapsed

            myTimer.Enabled = True
        Catch ex As Exception
            StringWriteLine(Logfile, ex.Message & "  in SchedulerProcess " & Now.ToLocalTime.ToString, True)
            ' On a startup failure, stops the service registered under this name through the
            ' Service Control Manager.
            Using service As New System.ServiceProcess.ServiceController("DASerice")
                service.Stop()
            End Using

        End Try

        StringWriteLine(Logfile, "SchedulerProcess ending  " & Now.ToLocalTime.ToString, True)

    End Sub
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so this runs apart from the
    ''' service's control thread.
    ''' </summary>
    Private Sub myTimer_Elapsed(ByVal obj As Object, ByVal e As EventArgs)
        StringWriteLine(Logfile, "timer starts  " & Now.ToLocalTime.ToString, True)
        myProcess()
        StringWriteLine(Logfile, "timer ends  " & Now.ToLocalTime.ToString, True)

    End Sub
    Private Sub myProcess()
        Dim paramfile As String = "c:\cntr_dir\hybservice.txt"
        StringWriteLine(Logfile, "myProcess starts  " & Now.ToLocalTime.ToString, True)

        Dim mlines() As String = File.ReadAllLines(paramfile)

        ' With the handler detached, ticks that arrive during a long backup have no subscriber and
        ' are dropped rather than starting an overlapping pass. The Finally at the end reattaches
        ' it, also when the pass throws.
        RemoveHandler myTimer.Elapsed, AddressOf myTimer_Elapsed
        Try
        Dim IsParamChanged As Boolean = False
        For flno As Integer = 0 To mlines.Count - 1
            Dim mline() As String = mlines(flno).Split("=")
            Dim mProcess As String = mline(0)

            Dim marr() As String = mline(1).Split("|")
            Dim mkey As String = mProcess.Trim.ToLower
            ' Defaults to one minute and is replaced by field 8 once the line turns out to be due.
            Dim mInterval As TimeSpan = TimeSpan.FromMinutes(1)
            Dim mCurrentDate As Date = Now.ToLocalTime

            ' Set one minute in the past so that a line whose field 0 starts with "Next" counts as
            ' due on the first pass.
            Dim mParamDate As Date = Now.ToLocalTime - mInterval

            If marr(0).StartsWith("Next") = False Then
                ' Field 0 is padded with zeros to 14 digits, so an eight-digit yyyyMMdd value
                ' means midnight of that day. Longer values are cut to 14 characters.
                mParamDate = Date.ParseExact(Left(marr(0) & "000000", 14), "yyyyMMddHHmmss", Nothing)
            End If
            ' Field 2 is the folder expected to hold CloudBackup.exe.
            Dim mSentToPath = marr(2)
            ' Only "ibackup" lines do any work; all other lines are only logged at the end of the
            ' loop.
            Select Case mkey.ToLower

                Case "ibackup"
                    ' MaskPassword replaces field 11 before the line reaches the log.
                    StringWriteLine(Logfile, "case  param " & MaskPassword(mlines(flno)) & " " & Now.ToLocalTime.ToString, True)

                    Dim BackupFolderTxt = marr(3)
                    Dim BackupFolderDBF = marr(4)
                    Dim BackupName = marr(5)


                    ' Due when the stored next-run time is at or before now; otherwise the line is
                    ' left untouched.
                    If (mCurrentDate >= mParamDate) Then
                        StringWriteLine(Logfile, "entering  param " & MaskPassword(mlines(flno)) & " " & Now.ToLocalTime.ToString, True)

                        mInterval = TimeSpan.FromMinutes(CInt(marr(8)))
                        Dim mConvert As String = marr(7)
                        ' Field 9 is the directory the archive is written into.
                        Dim ArchiveFolder As String = marr(9)

                        Dim ClientID As String = marr(10)
                        Dim Password As String = marr(11)
                        ' Both lists are comma-separated. An empty field yields one empty name, so
                        ' rar is still called with a path ending in "\.dbf".
                        Dim TableNamesTxt() As String = marr(12).Split(",")
                        Dim TableNamesDBF() As String = marr(13).Split(",")

                        ' Example: ArchiveFolder "D:\bk", BackupName "db" and a time of 14:30:05 give
                        ' "D:\bk\db_<yyyyMMdd>_143005.rar". The seconds keep archives from
                        ' separate runs on the same day apart.
                        Dim backupfilenameRar = ArchiveFolder.Trim & "\" & BackupName & "_" & Left(mCurrentDate.ToString("yyyyMMddHHmmss"), 8) & "_" & Right(mCurrentDate.ToString("yyyyMMddHHmmss"), 6) & ".rar"

                        StringWriteLine(Logfile, "start backup " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)
                        Dim IsBackup As Boolean = False
                        Try

                            ' Names from field 12 are read from the field-4 folder and names from
                            ' field 13 from the field-3 folder. Each table is a separate rar "a"
                            ' run adding to the same archive, with -ep dropping folder paths and
                            ' -dh opening files that are held open elsewhere.
                            For i As Integer = 0 To TableNamesTxt.Count - 1
                                Dim filename As String = "c:\cntr_dir\rar.exe"
                                Dim tablefile = BackupFolderDBF & "\" & TableNamesTxt(i) & ".dbf"

                                Dim args As String = " a -ep -dh """ & backupfilenameRar & """ """ & tablefile & """"

                                Dim proc As Process = Process.Start(New ProcessStartInfo With {.FileName = filename, .Arguments = args,
            .WindowStyle = ProcessWindowStyle.Hidden})
                                ' Waiting keeps the rar runs strictly one after another. The exit
                                ' code is not read, so IsBackup becomes True unless starting a
                                ' process throws, for example when rar.exe is absent.
                                proc.WaitForExit()
                                proc.Close()
                                proc.Dispose()

                            Next

                            For i As Integer = 0 To TableNamesDBF.Count - 1
                                Dim filename As String = "c:\cntr_dir\rar.exe"
                                Dim tablefile = BackupFolderTxt & "\" & TableNamesDBF(i) & ".dbf"

                                Dim args As String = " a -ep -dh """ & backupfilenameRar & """ """ & tablefile & """"

                                Dim proc As Process = Process.Start(New ProcessStartInfo With {.FileName = filename, .Arguments = args,
            .WindowStyle = ProcessWindowStyle.Hidden})
                                proc.WaitForExit()
                                proc.Close()
                                proc.Dispose()

                            Next

                            StringWriteLine(Logfile, "end backup " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)
                            IsBackup = True
                        Catch ex As Exception

                            StringWriteLine(Logfile, ex.Message & " error in making rar files " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)
                        End Try

                        StringWriteLine(Logfile, "end  backup " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)

                        ' The cloud step depends only on field 7 being "1" and runs whether or not
                        ' the archive step succeeded.
                        If mConvert = "1" Then
                            'INternet connection check
                            StringWriteLine(Logfile, "CheckInternetConnection()=" & CheckInternetConnection(), True)

                            ' This is a second, separate probe; its result can differ from the one
                            ' just logged.
                            If CheckInternetConnection() = "Y" Then


                                StringWriteLine(Logfile, " backup sending to cloud " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)
                                Try
                                    Dim mfname = mSentToPath & "\CloudBackup.exe"
                                    ' Passed as one pipe-joined argument: archive path, a fixed
                                    ' folder label, client ID, password, log file and a temp file
                                    ' path, quoted so that its backslashes reach the program as they are.
                                    Dim mparam = backupfilenameRar & "|DorlavanBackupFolder|" & ClientID & "|" & Password & "|" & Logfile & "|C:\cntr_dir\ServiceTemp.txt"
                                    StringWriteLine(Logfile, "tfname=" & mfname, True)
                                    ' Same string as mparam, with the password replaced by
                                    ' asterisks for the log.
                                    StringWriteLine(Logfile, "mparam=" & backupfilenameRar & "|DorlavanBackupFolder|" & ClientID & "|****|" & Logfile & "|C:\cntr_dir\ServiceTemp.txt", True)

                                    Dim proc As Process = Process.Start(New ProcessStartInfo With {.FileName = mfname, .Arguments = """" & mparam & """",
            .WindowStyle = ProcessWindowStyle.Hidden})
                                    proc.WaitForExit()
                                    proc.Close()
                                    proc.Dispose()
                                Catch ex As Exception

                                    StringWriteLine(Logfile, ex.Message & " error in sending to cloud " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)
                                End Try
                                ' Logged after the Try block, so it also appears when launching
                                ' the uploader failed.
                                StringWriteLine(Logfile, "backup completed to cloud " & backupfilenameRar & " " & Now.ToLocalTime.ToString, True)

                            End If
                        End If
                        'next time for backup
                        If IsBackup = True Then


                            ' The next run is measured from when this pass finished, not from the
                            ' scheduled time. With 1440 minutes and a finish at 02:07, the next
                            ' run is 02:07 the following day.
                            mCurrentDate = Now.ToLocalTime

                            Dim mnewdate As Date = mCurrentDate + mInterval
                            Dim mNextDateStr As String = mnewdate.ToString("yyyyMMddHHmmss")
                            ' Field 1 gets the finish time in the culture's general date format,
                            ' and field 0 the 14-digit next-run time. Because field 0 no longer
                            ' starts with "Next", later passes parse it as a date.
                            marr(1) = CStr(mCurrentDate)

                            marr(0) = mNextDateStr

                            Dim mline1 As String = Join(marr, "|")
                            mline(1) = mline1
                            ' Joining with "=" restores any further "=" that the earlier Split had
                            ' broken apart.
                            mlines(flno) = Join(mline, "=")

                            IsParamChanged = True
                            StringWriteLine(Logfile, "setting next backup time " & Now.ToLocalTime.ToString, True)
                        End If


                    End If

            End Select

            StringWriteLine(Logfile, flno.ToString & " process last " & MaskPassword(mlines(flno)) & " " & Now.ToLocalTime.ToString, True)

        Next

        ' The whole file is rewritten, and only when at least one line was rescheduled in this
        ' pass.
        If IsParamChanged = True Then

            File.WriteAllLines(paramfile, mlines)
        End If

        StringWriteLine(Logfile, "exit myprocess", True)

        Finally
        AddHandler myTimer.Elapsed, AddressOf myTimer_Elapsed
        End Try
    End Sub
    ''' <summary>
    ''' Example: in "ibackup=f0|...|f11|...", field 11 becomes "****". Lines without "=" or with 11
    ''' or fewer fields come back unchanged.
    ''' </summary>
    Private Function MaskPassword(ByVal ParamLine As String) As String
        Dim mparts() As String = ParamLine.Split("=")
        If mparts.Length < 2 Then Return ParamLine
        Dim mfields() As String = mparts(1).Split("|")
        If mfields.Length > 11 Then mfields(11) = "****"
        mparts(1) = Join(mfields, "|")
        Return Join(mparts, "=")
    End Function
    ''' <summary>
    ''' Returns "Y" when a TCP connection to the given port of a public web host opens, and "N" on
    ''' any exception, including a failed name lookup.
    ''' </summary>
    Public Function CheckInternetConnection(Optional mPortNo As Int16 = 80) As String
        Dim mConnected As String
        Try
            Dim tcpclnt As New Net.Sockets.TcpClient(If(System.Configuration.ConfigurationManager.AppSettings("ProbeHost"), "www.google.com"), mPortNo)
            tcpclnt.Close()

            mConnected = "Y"
        Catch ex As Exception
            mConnected = "N"

        End Try

        Return mConnected

    End Function

    ''' <summary>
    ''' Does no cleanup; the timer is not stopped here.
    ''' </summary>
    Protected Overrides Sub OnStop()
    End Sub
    ''' <summary>
    ''' Appends when AddLast is True and the file exists; otherwise it creates or truncates the
    ''' file. Each call opens and closes the file, and any failure, such as a locked file, is
    ''' swallowed, so logging never throws.
    ''' </summary>
    Public Sub StringWriteLine(TxtFile As String, TxtString As String, Optional AddLast As Boolean = True)
        Try

            Dim Fs As FileStream
            Dim FlMode As FileMode
            FlMode = FileMode.Create
            If AddLast And File.Exists(TxtFile) Then
                FlMode = FileMode.Append
                Fs = New FileStream(TxtFile, FlMode, FileAccess.Write)
            Else
                Fs = New FileStream(TxtFile, FlMode, FileAccess.ReadWrite)
            End If
            Dim myWriter As New StreamWriter(Fs)
            myWriter.WriteLine(TxtString)
            myWriter.Flush()
            myWriter.Close()
            Fs.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Example: [90, 60, 45] sorts to [45, 60, 90], and counting down from 45 the first value
    ''' dividing all three is 15. If the smallest value is 0 or negative the loop does not run and 1
    ''' is returned. An empty list throws on NosList(0).
    ''' </summary>
    Private Function GetHCF(ByVal NosList As List(Of Integer)) As Integer
        ' WE GET THE HCF
        ' WE TAKE THE SMALLEST NO AND SET THE NO AS HCF
        ' CHECK OTHER NOS PASSED LIST. IF ALL NOS ARE NOT DIEVISIBLE BY THE NO, NO IS DECREMENTED BY ONE UNTIL 
        ' IT BECOMES ONE
        Dim HCF As Integer = 1
        NosList.Sort()

        For fno As Integer = NosList(0) To 1 Step -1
            Dim AllNosDivided As Boolean = True
            For ino As Integer = 0 To NosList.Count - 1
                Dim mno = NosList(ino)
                Dim RmDR As Integer = 0
                ' Only the remainder is used; the quotient is ignored.
                Math.DivRem(mno, fno, RmDR)
                If RmDR <> 0 Then
                    AllNosDivided = False
                    Exit For
                End If
            Next
            If AllNosDivided Then
                HCF = fno
                Exit For
            End If
        Next

        Return HCF
    End Function
    ''' <summary>
    ''' Turns a period code and a yyyyMMddHHmmss start value into the next date string. Codes 0 to 3
    ''' work from lastdate, while 4 to 6 work from the current time and mRepeat. Any other code
    ''' returns an empty string.
    ''' </summary>
    Private Function NextDateByPeriod(ByVal UploadPeriod As String, lastdate As String, Optional mRepeat As Integer = 0) As String
        Dim nextdate1 As Date
        Dim ReturnDate As New Date

        Dim NextTIme As String = ""

        If UploadPeriod = "0" Then  'MONTHLY
            nextdate1 = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            ' The 15th of lastdate's month plus 30 days always lands in the next month. Its first
            ' day minus one day is then the last day of lastdate's month: April gives May 1 minus
            ' one day, which is April 30. Right(Month + 100, 2) turns month 4 into "04".
            Dim mdate1 As Date = Date.ParseExact(nextdate1.Year & Right(nextdate1.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            Dim mdate2 As Date = mdate1 + TimeSpan.FromDays(30)
            ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            ReturnDate = ReturnDate - TimeSpan.FromDays(1)
            ' The comparison includes the time, so it only matches when lastdate is already that
            ' month end at 00:00:00. The result then moves on to the end of the following month.
            If ReturnDate = nextdate1 Then
                mdate2 = mdate2 + TimeSpan.FromDays(30)
                ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
                ReturnDate = ReturnDate - TimeSpan.FromDays(1)
            End If
            ' The date is kept with the time forced to midnight.
            NextTIme = Left(ReturnDate.ToString("yyyyMMddHHmmss"), 8) & "000000"
        End If

        If UploadPeriod = "1" Then  'Monthly twice

            nextdate1 = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim mdate1 As Date = Date.ParseExact(nextdate1.Year & Right(nextdate1.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            Dim mdate2 As Date = mdate1 + TimeSpan.FromDays(30)

            ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            ReturnDate = ReturnDate - TimeSpan.FromDays(1)
            Dim mday As Integer = ReturnDate.Day
            ' Twice a month the checkpoints are the 15th and the month end. From a month end the
            ' next date is the 15th of the next month. Day 20 of April gives April 30, and day 10
            ' gives the 15th.
            If ReturnDate = nextdate1 Then
                ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)

            Else


                mdate2 = Date.ParseExact(nextdate1.Year & Right(nextdate1.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)

                If nextdate1.Day >= 15 Then


                    ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & mday & "000000", "yyyyMMddHHmmss", Nothing)

                Else

                    ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)

                End If

            End If

            NextTIme = Left(ReturnDate.ToString("yyyyMMddHHmmss"), 8) & "000000"
        End If

        If UploadPeriod = "2" Then ' weekly

            nextdate1 = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim mdate1 As Date = Date.ParseExact(nextdate1.Year & Right(nextdate1.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            Dim mdate2 As Date = mdate1 + TimeSpan.FromDays(30)

            ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            ReturnDate = ReturnDate - TimeSpan.FromDays(1)
            Dim mday As Integer = ReturnDate.Day
            If ReturnDate = nextdate1 Then
                ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "07000000", "yyyyMMddHHmmss", Nothing)

            Else

                mdate2 = Date.ParseExact(nextdate1.Year & Right(nextdate1.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
                ' The weekly checkpoints are the 7th, 15th, 22nd and month end: day 10 gives the
                ' 15th, day 22 the month end, and a month end the 7th of the next month.
                If nextdate1.Day > 21 Then


                    ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & mday & "000000", "yyyyMMddHHmmss", Nothing)
                ElseIf nextdate1.Day > 14 Then

                    ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "22000000", "yyyyMMddHHmmss", Nothing)
                ElseIf nextdate1.Day > 6 Then

                    ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
                Else

                    ReturnDate = Date.ParseExact(mdate2.Year & Right(mdate2.Month + 100, 2) & "07000000", "yyyyMMddHHmmss", Nothing)

                End If

            End If

            NextTIme = Left(ReturnDate.ToString("yyyyMMddHHmmss"), 8) & "000000"

        End If

        If UploadPeriod = "3" Then ' DAILY


            ' Daily: the day after lastdate at midnight.
            nextdate1 = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing) + TimeSpan.FromDays(1)

            NextTIme = Left(nextdate1.ToString("yyyyMMddHHmmss"), 8) & "000000"

        End If

        If UploadPeriod = "4" Then

            ' Ignores lastdate and returns tomorrow at midnight.
            Dim mNextDAte As Date = Now.ToLocalTime + TimeSpan.FromDays(1)
            NextTIme = Left(mNextDAte.ToString("yyyyMMddHHmmss"), 8) & "000000"
        End If

        If UploadPeriod = "6" Then


            ' Example: mRepeat 90 at 10:15:40 gives 11:45 with the seconds set to 00.
            Dim mNextDAte As Date = Now.ToLocalTime + TimeSpan.FromMinutes(mRepeat)
            NextTIme = Left(mNextDAte.ToString("yyyyMMddHHmmss"), 12) & "00"
        End If

        If UploadPeriod = "5" Then

            ' The current time plus mRepeat days, returned at midnight.
            Dim mNextDAte As Date = Now.ToLocalTime + TimeSpan.FromDays(mRepeat)
            NextTIme = Left(mNextDAte.ToString("yyyyMMddHHmmss"), 8) & "000000"
        End If

        Return NextTIme


    End Function
End Class
