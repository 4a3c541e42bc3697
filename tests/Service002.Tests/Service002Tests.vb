''' <summary>
''' Tests the packing and upload service, WindowsService1.Service1, and two of its private helpers.
''' The tick test fills calrovel.txt with three schedule lines and runs one timer tick against the
''' stub server. It then checks that only the due line with a password was packed, stored and moved
''' on to the next period. The remaining tests call NextDateByPeriod and GetHCF by reflection with
''' traced inputs and outputs.
''' </summary>
Public Class Service002Tests
    ''' <summary>
    ''' Field 0 is the period end and field 1 the start. Field 12 is the password, field 13 the
    ''' folder, field 14 the archive name and field 15 the tilde-separated files to pack.
    ''' </summary>
    Private Const DueLine As String = "iawacsddp=20261130|20261101|c:\cntr_dir|x|x|x|0|x|5|x|DEV01|user01|secret|c:\cntr_dir\|S013011.rar|S013011.txt~C013011.txt"
    Private Const NotDueLine As String = "iawacsddp=20991231|20991201|c:\cntr_dir|x|x|x|0|x|5|x|DEV01|user02|secret|c:\cntr_dir\|S019912.rar|S019912.txt"
    Private Const RefusedLine As String = "iawacsddp=20261130|20261101|c:\cntr_dir|x|x|x|0|x|5|x|DEV01|user03||c:\cntr_dir\|S033011.rar|S033011.txt" ' no password: the server refuses it

    <Fact>
    Public Sub DueLineIsPackedUploadedAndAdvancedOnATick()
        Dim dir As String = EnterServiceWorkDir()
        File.WriteAllLines("c:\cntr_dir\calrovel.txt", {DueLine, NotDueLine, RefusedLine})
        ' The stub's store folder is the work folder, so the uploaded archive lands there as
        ' user01_<time>.rar.
        WithStubServer(18291, "u", "p", dir, Sub() StartAndTick(New WindowsService1.Service1()))
        Dim stored As String = Directory.GetFiles(dir, "user01_*.rar").Single()
        Using archive As New IO.Compression.ZipArchive(File.OpenRead(stored))
            Assert.Equal({"S013011.txt", "C013011.txt"}, archive.Entries.Select(Function(e) e.Name).ToArray())
        End Using
        Dim lines As String() = File.ReadAllLines("c:\cntr_dir\calrovel.txt")
        ' After upload both dates move one month and gain a time part, the names get the next
        ' month's stamp, and two more file names join field 15.
        Assert.Equal("iawacsddp=20261231000000|20261201000000|c:\cntr_dir|x|x|x|0|x|5|x|DEV01|user01|secret|c:\cntr_dir\|S01311226.rar|S01311226.txt~C01311226.txt~P01311226.txt~PC01311226.txt", lines(0))
        Assert.Equal(NotDueLine, lines(1))
        Assert.Equal(RefusedLine, lines(2))
        ' The line with no password is refused by the stub, so nothing is stored for user03 and
        ' its line is left unchanged.
        Assert.Empty(Directory.GetFiles(dir, "user03_*.rar"))
        Assert.Contains("uploading result", File.ReadAllText("C:\cntr_dir\FenmebexLogfile.txt"))
    End Sub

    <Fact>
    Public Sub ATickThatThrowsLeavesTheTimerRunningLaterPasses()
        EnterServiceWorkDir()
        Assert.True(PassesRunAfterAThrowingTick(New WindowsService1.Service1(), "c:\cntr_dir\calrovel.txt",
            "iawacsddp=20261130|20261101|c:\cntr_dir|x|x|x|0|x|5", NotDueLine, "C:\cntr_dir\FenmebexLogfile.txt")) ' due, and too short for the run
    End Sub

    Private Shared Function NextDate(period As String, lastdate As String) As String
        Dim prev As String = "", trans As String = ""
        ' The arguments go in an array so that the values NextDateByPeriod writes to its ByRef
        ' prev and trans come back in args(0) and args(1).
        Dim args As Object() = {prev, trans, lastdate, period, 1}
        Dim result As String = CallPrivate(New WindowsService1.Service1(), "NextDateByPeriod", args)
        Return result & "|" & args(0) & "|" & args(1)
    End Function

    ''' <summary>
    ''' Period 0 gives the month's end and first day. Period 1 gives the half of the month after
    ''' lastdate: 20260420 is followed by 16 to 30 April. Period 2 gives the next day. Code 9 leaves
    ''' all three values empty.
    ''' </summary>
    <Theory>
    <InlineData("0", "20260410000000", "20260430000000|20260401000000|20260401000000")>
    <InlineData("0", "20260228000000", "20260331000000|20260301000000|20260301000000")>
    <InlineData("1", "20260430000000", "20260515000000|20260501000000|20260501000000")>
    <InlineData("1", "20260420000000", "20260430000000|20260401000000|20260416000000")>
    <InlineData("1", "20260410000000", "20260415000000|20260401000000|20260401000000")>
    <InlineData("2", "20261231000000", "20270101000000|20270101000000|20270101000000")>
    <InlineData("9", "20261231000000", "||")>
    Public Sub NextDateByPeriodFollowsThePeriodCode(period As String, lastdate As String, expected As String)
        Assert.Equal(expected, NextDate(period, lastdate))
    End Sub

    <Theory>
    <InlineData("10,15", 5)>
    <InlineData("90,60,45", 15)>
    <InlineData("7,5", 1)>
    <InlineData("0,5", 1)>
    Public Sub GetHCFGivesTheGreatestCommonDivisor(numbers As String, expected As Integer)
        Dim list As List(Of Integer) = numbers.Split(","c).Select(Function(n) CInt(n)).ToList()
        Assert.Equal(expected, CallPrivate(New WindowsService1.Service1(), "GetHCF", list))
    End Sub
End Class
