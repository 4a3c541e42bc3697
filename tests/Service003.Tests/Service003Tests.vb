''' <summary>
''' Checks a backup service's scheduled pass and its private helpers. The tick test writes one due
''' and one not-due schedule line, runs OnStart and one timer tick while the helper server listens,
''' then checks the archive, the uploaded copy, the rewritten schedule and the log; the other tests
''' call NextDateByPeriod and MaskPassword through reflection.
''' </summary>
Public Class Service003Tests
    ''' <summary>
    ''' Next in the date field marks this line as due on the first tick.
    ''' </summary>
    Private Const DueLine As String = "ibackup=Next|never|c:\cntr_dir|c:\cntr_dir\data|c:\cntr_dir\data|db|daily|1|1|c:\cntr_dir\backup|CLIENT01|secret|customers|orders"
    ''' <summary>
    ''' A date in 2099 keeps this line from running, so the tick must leave it unchanged.
    ''' </summary>
    Private Const NotDueLine As String = "ibackup=20991231000000|never|c:\cntr_dir|c:\cntr_dir\data|c:\cntr_dir\data|db|daily|1|1|c:\cntr_dir\backup|CLIENT02|secret|customers|orders"

    <Fact>
    Public Sub DueLineIsArchivedSentToTheCloudAndRescheduledOnATick()
        Dim dir As String = EnterServiceWorkDir()
        File.WriteAllLines("c:\cntr_dir\hybservice.txt", {DueLine, NotDueLine})
        File.WriteAllText("c:\cntr_dir\data\customers.dbf", "customer rows")
        File.WriteAllText("c:\cntr_dir\data\orders.dbf", "order rows")
        Dim before As DateTime = Now
        WithStubServer(80, "u", "p", dir, Sub() StartAndTick(New WindowsService1.Service1())) ' the server answers CheckInternetConnection
        ' Backslash paths are plain file names here, so the archive sits in the working folder
        ' with its whole Windows path as its name.
        Dim archive As String = Directory.GetFiles(dir).Single(Function(f) Path.GetFileName(f).StartsWith("c:\cntr_dir\backup\db_"))
        Using zip As New IO.Compression.ZipArchive(File.OpenRead(archive))
            Assert.Equal({"customers.dbf", "orders.dbf"}, zip.Entries.Select(Function(e) e.Name).ToArray())
        End Using
        ' The server files the upload under the line's client code, named by the archive's text
        ' after its last backslash.
        Assert.True(File.Exists(Path.Combine(dir, "DorlavanBackupFolder", "CLIENT01", archive.Substring(archive.LastIndexOf("\") + 1))))
        Dim lines As String() = File.ReadAllLines("c:\cntr_dir\hybservice.txt")
        ' Skips the eight characters of ibackup= and reads the fourteen-digit next-run stamp.
        Dim nextRun As DateTime = DateTime.ParseExact(lines(0).Substring(8, 14), "yyyyMMddHHmmss", Nothing)
        ' Stamps drop milliseconds, so a run set one minute after the tick can read up to a second
        ' below before plus one minute.
        Assert.InRange(nextRun, before.AddMinutes(1).AddSeconds(-1), Now.AddMinutes(1))
        ' Only the first two fields may change; all later fields must survive the rewrite.
        Assert.EndsWith("|c:\cntr_dir|c:\cntr_dir\data|c:\cntr_dir\data|db|daily|1|1|c:\cntr_dir\backup|CLIENT01|secret|customers|orders", lines(0))
        Assert.Equal(NotDueLine, lines(1))
        Assert.Contains("cloud backup stored", File.ReadAllText("C:\cntr_dir\ServiceLogfile.txt"))
    End Sub

    <Fact>
    Public Sub ATickThatThrowsLeavesTheTimerRunningLaterPasses()
        EnterServiceWorkDir()
        ' The date 2099123x makes the first tick throw, after which the good line must still
        ' complete a pass.
        Assert.True(PassesRunAfterAThrowingTick(New WindowsService1.Service1(), "c:\cntr_dir\hybservice.txt",
            NotDueLine.Replace("=20991231000000|", "=2099123x|"), NotDueLine, "C:\cntr_dir\ServiceLogfile.txt")) ' a date that does not parse
    End Sub

    <Theory>
    <InlineData("0", "20260410000000", "20260430000000")>
    <InlineData("0", "20260430000000", "20260531000000")>
    <InlineData("1", "20260430000000", "20260515000000")>
    <InlineData("1", "20260420000000", "20260430000000")>
    <InlineData("1", "20260410000000", "20260415000000")>
    <InlineData("2", "20260430000000", "20260507000000")>
    <InlineData("2", "20260423000000", "20260430000000")>
    <InlineData("2", "20260415000000", "20260422000000")>
    <InlineData("2", "20260407000000", "20260415000000")>
    <InlineData("2", "20260403000000", "20260407000000")>
    <InlineData("3", "20261231000000", "20270101000000")>
    <InlineData("7", "20261231000000", "")>
    Public Sub NextDateByPeriodFollowsThePeriodCode(period As String, lastdate As String, expected As String)
        ' Code 2, for example, moves the 3rd to the 7th, the 7th to the 15th and the 23rd to the
        ' 30th, while code 7 yields an empty string.
        Assert.Equal(expected, CallPrivate(New WindowsService1.Service1(), "NextDateByPeriod", period, lastdate, 0))
    End Sub

    <Theory>
    <InlineData("4", 0, 1440, "yyyyMMdd000000")>
    <InlineData("5", 3, 4320, "yyyyMMdd000000")>
    <InlineData("6", 90, 90, "yyyyMMddHHmm00")>
    Public Sub NextDateByPeriodCountsFromNow(period As String, repeat As Integer, minutes As Integer, format As String)
        ' Taking the expected text both before and after the call lets a minute or midnight
        ' passing during it still match.
        Dim before As String = Now.AddMinutes(minutes).ToString(format)
        Dim result As String = CallPrivate(New WindowsService1.Service1(), "NextDateByPeriod", period, "20200101000000", repeat)
        Assert.Contains(result, {before, Now.AddMinutes(minutes).ToString(format)})
    End Sub

    <Theory>
    <InlineData("ibackup=0|1|2|3|4|5|6|7|8|9|10|pw|12", "ibackup=0|1|2|3|4|5|6|7|8|9|10|****|12")>
    <InlineData("ibackup=0|1|2|3|4|5|6|7|8|9|10", "ibackup=0|1|2|3|4|5|6|7|8|9|10")>
    <InlineData("no equals sign|1|2|3|4|5|6|7|8|9|10|pw", "no equals sign|1|2|3|4|5|6|7|8|9|10|pw")>
    Public Sub MaskPasswordHidesFieldEleven(line As String, expected As String)
        Assert.Equal(expected, CallPrivate(New WindowsService1.Service1(), "MaskPassword", line))
    End Sub
End Class
