' Tests that run the downloader's jobs against an in-process server built from StandInData.txt and
' then check the output file, the status line in EldeLix.log and the sync calls the server
' recorded. Every test gets a fresh server and a fresh temp folder. LoadForm resets the shared
' static state in CommonStub, BaseMod and InfusionSoftDownloaderM, runs HouseKeeper on the built
' argument string, and then shows the default frmMain. Two tests start the real executable under
' mono instead, so that no key is set. Parallel runs are turned off because all tests share that
' static state and the one default form.
Imports System.IO
Imports Xunit
Imports InfusionSoftStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs against the stand-in server; Form1_Load runs them as Main starts them.</summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test reads the data file into its own
    ''' server, and any table edits it makes stay in that test.
    ''' </summary>
    Private ReadOnly Server As New StandInServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInData.txt"))
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "InfusionSoftDownloaderTests", Guid.NewGuid().ToString("N")) & "/"
    ''' <summary>
    ''' The argument string separates its entries with "/", so the folder passed in /pth= uses
    ''' backslashes, while Dir keeps "/" for file access from the tests.
    ''' </summary>
    Private ReadOnly Pth As String = Dir.Replace("/", "\")

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setting the My.Forms default instance to Nothing disposes it, so the next LoadForm gets
        ' a new frmMain rather than the closed one.
        Global.InfusionSoftDownloader.My.MyProject.Forms.frmMain = Nothing
        Server.Stop()
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Main's HouseKeeper with these arguments, then the form, behind the key check:
    ''' the key set where the DATA= argument puts it.</summary>
    Private Function LoadForm(args As String) As frmMain
        ' The values left over from the previous test are cleared before HouseKeeper reads the
        ' arguments; StayOpenAfterRun keeps the form from closing itself after its job.
        CommonStub.Args = "/pth=" & Pth & "/StayOpenAfterRun/" & args
        CommonStub.ErrsNdx = 0
        CommonStub.StatusFFn = ""
        InfusionSoftDownloaderM.TheStatusWriteMsg = ""
        InfusionSoftDownloaderM.HouseKeeper()
        ' The key is set after HouseKeeper and before Show, so the job that runs when the form
        ' loads finds it.
        BaseMod.APIKey = Server.Key
        Dim Form As frmMain = Global.InfusionSoftDownloader.My.MyProject.Forms.frmMain
        Form.txtKey.Text = Server.Key
        Form.Show()
        Return Form
    End Function

    Private Function Status() As String
        Return File.ReadAllText(Dir & "EldeLix.log").Trim()
    End Function

    ''' <summary>Runs the program itself with no key; returns its status line.</summary>
    Private Function RunProgram(args As String) As String
        Dim Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InfusionSoftDownloader.exe")
        ' The path and all the arguments go to the program as one quoted argument, and the test
        ' fails if the program has not exited within 60 seconds.
        Using Proc As Process = Process.Start(New ProcessStartInfo("mono", """" & Exe & """ ""/pth=" & Pth & "/" & args & """") With {.UseShellExecute = False})
            Assert.True(Proc.WaitForExit(60000))
        End Using
        Return Status()
    End Function

    <Fact>
    Public Sub Run_DateRange_WritesARowPerLineItem()
        LoadForm("Run/OutFFN=" & Pth & "out.txt/FROMDate=2026-12-01/TODATE=2026-12-02")

        Dim Lines = File.ReadAllLines(Dir & "out.txt")
        Dim Header = Lines(0).Split(vbTab)
        ' The header has 182 columns, and 4 lines means the header plus one row for each of the
        ' three line items in the date range.
        Assert.Equal(182, Header.Length)
        Assert.Equal(4, Lines.Length)
        Assert.All(Lines, Sub(Line) Assert.Equal(Header.Length, Line.Split(vbTab).Length))
        Dim Col = Function(row As Integer, name As String) Lines(row).Split(vbTab)(Array.IndexOf(Header, name))
        Assert.Equal({"1", "2", "3"}, {Col(1, "PaymentId"), Col(2, "PaymentId"), Col(3, "PaymentId")})
        Assert.Equal("Credit Card", Col(1, "PayType"))
        Assert.Equal("Lee", Col(1, "LastName"))
        Assert.Equal("4242", Col(1, "CreditCardLast4"))
        Assert.Equal("Widget", Col(1, "ProductName"))
        Assert.Equal("Gadget", Col(3, "ProductName"))
        Assert.Equal("0,OK", Status())
    End Sub

    <Fact>
    Public Sub Run_DescriptionQuantityWithoutItsBracketKeepsTheColumns()
        ' Changing the first invoice item's description before the run means the quantity in it
        ' lacks its closing bracket, so DescQty must come out empty without shifting any column.
        Server.Tables("InvoiceItem")(0)("Description") = "Widget - $5 each (Qty 2"
        LoadForm("Run/OutFFN=" & Pth & "out.txt/FROMDate=2026-12-01/TODATE=2026-12-02")

        Dim Lines = File.ReadAllLines(Dir & "out.txt")
        Dim Header = Lines(0).Split(vbTab)
        Assert.All(Lines, Sub(Line) Assert.Equal(Header.Length, Line.Split(vbTab).Length))
        Assert.Equal("", Lines(1).Split(vbTab)(Array.IndexOf(Header, "DescQty")))
    End Sub

    <Fact>
    Public Sub Run_WithoutCreditCardChargesKeepsTheColumns()
        LoadForm("Run/OutFFN=" & Pth & "out.txt/FROMDate=2026-12-01/TODATE=2026-12-02/DoCCharge=False")

        Dim Lines = File.ReadAllLines(Dir & "out.txt")
        Dim Header = Lines(0).Split(vbTab)
        Assert.All(Lines, Sub(Line) Assert.Equal(Header.Length, Line.Split(vbTab).Length))
        Assert.Equal("4242", Lines(1).Split(vbTab)(Array.IndexOf(Header, "CreditCardLast4")))
    End Sub

    <Fact>
    Public Sub Run_RefundAndAutoChargeWithoutInvoiceIdFindTheirOwn()
        ' contact 11 on 12/02: a credit of part of a refund, the refund (no invoice id), an auto-charge naming two invoices
        Dim Payment = Function(Id As Integer, Amt As Double, Type As String, Note As String, Inv As Integer) New CookComputing.XmlRpc.XmlRpcStruct From {
            {"Id", Id}, {"PayDate", New Date(2026, 12, 2, 12, 0, 0)}, {"UserId", 1}, {"PayAmt", Amt}, {"PayType", Type}, {"ContactId", 11},
            {"PayNote", Note}, {"InvoiceId", Inv}, {"RefundId", 0}, {"ChargeId", 0}, {"Commission", 0}, {"Synced", 0}}
        ' Inserting at index 2 puts the three payments after the first two rows of the Payment
        ' table.
        Server.Tables("Payment").InsertRange(2, {Payment(4, 3.0, "Credit", "Store credit", 2), Payment(5, -5.0, "Refund", "Refund", 0),
                                                 Payment(6, 7.0, "Credit Card", "Auto-charge for Invoice #2, Invoice #3", 0)})
        LoadForm("Run/OutFFN=" & Pth & "out.txt/FROMDate=2026-12-01/TODATE=2026-12-02")

        Dim Lines = File.ReadAllLines(Dir & "out.txt")
        Dim Header = Lines(0).Split(vbTab)
        ' Single fails unless exactly one line starts with payment id 5, which is the first
        ' column. The refund has no invoice id of its own and must come out with invoice 2.
        Dim Refund = Lines.Single(Function(Line) Line.StartsWith("5" & vbTab)).Split(vbTab)
        Assert.Equal("2", Refund(Array.IndexOf(Header, "InvoiceId")))
        Assert.Contains("Auto-charge paymentId=6 using first 2 ", Status())
    End Sub

    <Fact>
    Public Sub SetSync_MarksTheUnsyncedPaymentsAndInvoices()
        LoadForm("SETSYNC/FROMDate=2026-12-01/TODATE=2026-12-02/DoInvoiceSync=True")

        Assert.Equal({"Payment 1 True", "Invoice 1 True", "Payment 2 True", "Invoice 2 True"}, Server.SyncLog)
        Assert.Equal("0,OK", Status())
    End Sub

    <Fact>
    Public Sub Monitor_AidFilesSetTheSyncStatus()
        Dim WatchDir As String = Configuration.ConfigurationManager.AppSettings("WatchFolder")
        Directory.CreateDirectory(WatchDir)
        Dim Form = LoadForm("MONITOR=Y/TIMEOUT=3600/LoadJobs=False/LoadInvoiceItems=False")

        ' each line and the status it leaves: 0 when the flag is set, 8 when the call fails (an unknown id),
        ' nothing new for a line short of its status field; after each the idle countdown runs again
        For Each LineAndStatus In {({"InvoiceSync" & vbTab & "x" & vbTab & "2" & vbTab & "True", "0, InvoiceSync"}),
                                   ({"PaymentSync" & vbTab & "x" & vbTab & "1" & vbTab & "True", "0, PaymentSync"}),
                                   ({"InvoiceSync" & vbTab & "x" & vbTab & "3", "0, PaymentSync"}),
                                   ({"InvoiceSync" & vbTab & "x" & vbTab & "99" & vbTab & "True", "8, InvoiceSync"})}
            Dim AidFile As String = Path.Combine(WatchDir, Guid.NewGuid().ToString("N") & ".AID")
            ' The countdown is set to 60 and the loop waits up to 100 × 100 ms = 10 s for it to go
            ' above 60, which is the sign that the line was handled and the idle countdown
            ' restarted. DoEvents lets the form's events run on this thread meanwhile.
            BaseMod.TimeToEndRunning = 60
            File.WriteAllText(AidFile, LineAndStatus(0))
            For Wait = 1 To 100
                If BaseMod.TimeToEndRunning > 60 Then Exit For
                Threading.Thread.Sleep(100)
                Windows.Forms.Application.DoEvents()
            Next
            File.Delete(AidFile)
            Assert.True(Form.Timer1.Enabled)
            Assert.StartsWith(LineAndStatus(1), Status())
        Next
        ' The watcher is stopped before the check, so the only sync calls logged are the two that
        ' succeeded; the short line and the unknown id add none.
        CommonStub.WatchFolder.EnableRaisingEvents = False
        Assert.Equal({"Invoice 2 True", "Payment 1 True"}, Server.SyncLog)
    End Sub

    <Fact>
    Public Sub Arguments_FromCommandLineAndIniFile()
        ' The line that starts with ";" is ignored, so the company comes from the first CO line.
        File.WriteAllText(Dir & "EldeLix.ini", "CO=Acme" & vbCrLf & ";CO=Commented" & vbCrLf & "JobMonthsBack=1")
        Dim Form = LoadForm("ORDER=1-4/FROMDate=2026-12-01/TODATE=2031-01-01")

        Assert.Equal("Acme", Form.txtCompany.Text)
        Assert.Equal("1-4", Form.txtGeneralId.Text)
        Assert.False(InfusionSoftDownloaderM.LoadJobsBol)
        ' The far TODATE is shown as seven days after today.
        Assert.Equal("2026-12-01<=" & Format(Today.AddDays(7), "MM/dd/yyyy"), Form.txtDate.Text)
    End Sub

    <Fact>
    Public Sub NoKey_RunStopsWithItsStatus()
        ' With no key the program stops before it loads anything and writes status 16 with the
        ' reason.
        Assert.Equal("16,API Key is missing (1)", RunProgram("Run/OutFFN=" & Pth & "out.txt/ORDER=1-2/DoingProductLookUPs=False/DoCreditCard=False"))
    End Sub

    <Fact>
    Public Sub InvalidKeyFault_StopsTheLoadWithItsStatus()
        Assert.Equal("16,Load Product Recs Exit Err=5 [InvalidKey]Invalid Key", RunProgram("Run/OutFFN=" & Pth & "out.txt/ORDER=1-2"))
    End Sub
End Class
