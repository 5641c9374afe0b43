' Most tests go through Run, which starts the program with a status-log key followed by the test's
' own keys, waits up to a minute, and returns the log's text. RunJob wraps Run for download jobs:
' it starts a StandIn on the bundled Orders.xml, stops it in Finally even when the run fails, and
' returns the exported file's lines. Dir is a GUID-named folder per test instance, removed in
' Dispose. The last test calls the program's modules in-process instead, after loading the
' replacement table.
Imports System.IO
Imports Xunit

' Runs YahooServices.exe as its own process (Main ends the process on most paths), with
' MONO_IOMAP=all, backslash paths (single-quoted: Mono splits Arguments like a shell) and no
' display, so a message box would fail the run instead of waiting. The job tests start
' stubs/YahooStoreStandIn on the port of the program's .config.
Public Class YahooServicesTests
    Implements IDisposable
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "YahooServices" & Guid.NewGuid().ToString("N"))
    Private ReadOnly WinDir As String = Dir.Replace("/", "\") & "\"

    Private Function Run(ByVal args As String) As String
        Directory.CreateDirectory(Dir)
        ' All keys after the exe path form one quoted word of /KEY=value pairs run together, and
        ' LOGFFN always comes first.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "YahooServices.exe") & """ '/LOGFFN=" & WinDir & "status.log" & args & "'")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables.Remove("DISPLAY")
        Using p = Process.Start(psi)
            ' A run that hangs is killed and reported with its arguments, instead of blocking the
            ' suite.
            If Not p.WaitForExit(60000) Then p.Kill() : Throw New TimeoutException(args)
        End Using
        Return File.ReadAllText(Path.Combine(Dir, "status.log")).TrimEnd()
    End Function

    Private Function RunJob(ByVal extra As String) As String()
        Dim standIn As New YahooStoreStandIn.StandIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Orders.xml"), 18005)
        Try
            ' The status is expected to be the same for every job, including the one filtered by
            ' StatusOK.
            Assert.Equal("0,OK, Count=3", Run("/FROM=1001/TO=1009/STOREID=yhst-standin/DATA=standin-token/PTH=" & WinDir & "/OUTFFN=" & WinDir & "orders.txt" & extra))
        Finally
            standIn.Stop()
        End Try
        Return File.ReadAllLines(Path.Combine(Dir, "orders.txt"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub DownloadsTheRangeAndExportsTheOkOrdersItemRows()
        RunJob("")
        ' A second run in the same folder exports the same rows, not the first run's again.
        Dim rows = RunJob("")
        ' The header plus three item rows, two for order 1001 and one for 1003. Order 1002 is
        ' absent under the default status choice, and every row has 48 tab-separated columns.
        Assert.Equal(4, rows.Length)
        Assert.All(rows, Sub(r) Assert.Equal(48, r.Split(ChrW(9)).Length))
        Dim cols = rows(1).Split(ChrW(9))
        ' The ampersand in column 10 stays escaped in the export.
        Assert.Equal({"1001", "0", "Jose", "Ruiz &amp; Sons", "1", "mug-01", "27.73"}, {cols(0), cols(2), cols(7), cols(10), cols(30), cols(31), cols(42)})
        Assert.Equal({"1001", "2", "tea-02"}, {rows(2).Split(ChrW(9))(0), rows(2).Split(ChrW(9))(30), rows(2).Split(ChrW(9))(31)})
        Assert.Equal({"1003", "cup-04"}, {rows(3).Split(ChrW(9))(0), rows(3).Split(ChrW(9))(31)})
    End Sub

    <Fact>
    Public Sub StatusOKListChoosesTheOrdersTaken()
        ' Only order 1002 remains, the one the default run leaves out.
        Dim rows = RunJob("/StatusOK=2/StatusNG=0")
        Assert.Equal(2, rows.Length)
        Assert.StartsWith("1002" & ChrW(9), rows(1))
    End Sub

    <Fact>
    Public Sub UnknownKeyWrites12AndEndsTheRun()
        ' The same status 12 line is also written to a DebugObmeLia log in Dir.
        Assert.Equal("12,Set Args Load wrong parameter NOSUCHKEY", Run("/PTH=" & WinDir & "/NOSUCHKEY=1/FROM=1001"))
        Assert.Contains("Status Write - 12,Set Args Load wrong parameter NOSUCHKEY", File.ReadAllText(Directory.GetFiles(Dir, "DebugObmeLia*.log")(0)))
    End Sub

    <Fact>
    Public Sub WithoutPthTheProgramsFolderIsUsed()
        Dim standIn As New YahooStoreStandIn.StandIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Orders.xml"), 18005)
        Try
            ' No PTH is given, but OUTFFN still puts the export in Dir.
            Assert.Equal("0,OK, Count=3", Run("/FROM=1001/TO=1009/STOREID=yhst-standin/DATA=standin-token/OUTFFN=" & WinDir & "orders.txt"))
        Finally
            standIn.Stop()
        End Try
        Assert.Equal(4, File.ReadAllLines(Path.Combine(Dir, "orders.txt")).Length)
    End Sub

    ''' <summary>
    ''' A non-numeric FROM is treated as zero. Both messages are matched exactly.
    ''' </summary>
    <Theory>
    <InlineData("/FROM=1010/TO=1005", "8, From order > To Order From=1010>1005")>
    <InlineData("/FROM=abc", "8, From / start order is zeror From=abc to=abc")>
    Public Sub BadRangeGives8(ByVal range As String, ByVal status As String)
        Assert.Equal(status, Run("/PTH=" & WinDir & range))
    End Sub

    <Fact>
    Public Sub ReplaceSpecCharsPlainsAccentsAndUnescapesAmpersandsUnlessTold()
        ' The replacement table must be loaded before ReplaceSpecChars is called. Accents are made
        ' plain, ½ and ™ become spaced text, and &amp; becomes & unless the fourth argument is
        ' False.
        Global.YahooServices.ReplaceCharsM.LoadReplaceCharsDat()
        Assert.Equal("Creme & Brulee  1/2  tm", Global.YahooServices.SpecialCharReplacmentsM.ReplaceSpecChars("Crème &amp; Brûlée ½ ™"))
        Assert.Equal("A &amp; B", Global.YahooServices.SpecialCharReplacmentsM.ReplaceSpecChars("A &amp; B", , , False))
    End Sub
End Class
