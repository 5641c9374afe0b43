Imports System.IO
Imports Xunit

Public Class DownloadTests
    Inherits StandInRun
    ''' <summary>
    ''' Appended after the other keys, this sets both sleep times low and ends with "file " so that
    ''' the output path can follow directly; its leading space keeps it apart from the last key.
    ''' </summary>
    Private Const Quick As String = " sleeptime1 0 sleeptime2 1 file "

    <Fact>
    Public Sub Download_MergesOrdersDataWithByDate()
        Run("download startdate 2026-12-01 enddate 2026-12-10" & Quick & WinDir & "orders.txt")
        Dim merged = Rows("orders.txt")
        Assert.StartsWith("order-id" & vbTab, merged(0))
        Assert.Equal({"111-0000001-0000001"}, merged.Skip(1).Select(Function(r) r.Split(vbTab)(0)))
        ' The two part files are named from the output's base name ("orders" plus OrdersData or
        ' ByDate), and the merge must leave neither behind.
        Assert.False(File.Exists(Dir & "ordersOrdersData.txt") OrElse File.Exists(Dir & "ordersByDate.txt"))
    End Sub

    <Fact>
    Public Sub Download_TakesThePathKey()
        ' The path key is given without its trailing backslash, and the result must match the test
        ' above.
        Run("download startdate 2026-12-01 enddate 2026-12-10 path " & WinDir.TrimEnd("\"c) & Quick & WinDir & "orders.txt")
        Assert.Equal({"111-0000001-0000001"}, Rows("orders.txt").Skip(1).Select(Function(r) r.Split(vbTab)(0)))
    End Sub

    <Fact>
    Public Sub DownloadOrdersAndByDateAndFBA_WritesOrdersAndShipments()
        Run("DownloadOrdersAndByDateAndFBA startdate 2026-12-01 enddate 2026-12-10" & Quick & WinDir & "all.txt")
        ' The file holds the header and one order row.
        Assert.Equal(2, Rows("all.txt").Length)
        ' Shipments go to a second file, named by adding "___FBA" to the output's base name.
        Dim shipments = Rows("all___FBA.txt")
        Assert.StartsWith("amazon-order-id" & vbTab, shipments(0))
        Assert.StartsWith("111-0000003-0000003" & vbTab & vbTab & "DkKp1", shipments(1))
    End Sub

    <Fact>
    Public Sub SingleReport_StaysInProdPath()
        ' The file key is given, but the report is read back from a file named after its report
        ' type in the work folder.
        Run("downloadAFN_IA" & Quick & WinDir & "x.txt")
        Assert.Equal({"sku" & vbTab & "asin" & vbTab & "price" & vbTab & "quantity", "SKU-A" & vbTab & "B000000001" & vbTab & "9.99" & vbTab & "10",
                      "SKU-B" & vbTab & "B000000002" & vbTab & "12.50" & vbTab & "4"}, Rows("_GET_AFN_INVENTORY_DATA_.valbevo"))
        Run("downloadfba_FISD" & Quick & WinDir & "x.txt")
        Assert.Equal(Rows("_GET_AFN_INVENTORY_DATA_.valbevo"), Rows("_GET_FBA_FULFILLMENT_INVENTORY_SUMMARY_DATA_.valbevo"))
    End Sub

    ''' <summary>GetReport without the merge leaves the report in the file it is given.</summary>
    <Fact>
    Public Sub GetReport_WithoutMergeWritesTheFile()
        ' The sleep times are set on the object, since no argument string is parsed on this path.
        Dim service As New Global.ObvaTia.AmazonService With {.StartDate = #12/1/2026#, .EndDate = #12/10/2026#, .SleepTimeSecs1 = 0, .SleepTimeSecs2 = 1}
        Dim reason As String = ""
        ' False asks for no merge; the reason filled through pOutReason becomes the assertion
        ' message if the call fails.
        Assert.True(service.GetReport(WinDir & "single.txt", False, pOutReason:=reason), reason)
        Assert.Equal({"111-0000001-0000001", "111-0000002-0000002", "111-0000003-0000003"}, Rows("single.txt").Skip(1).Select(Function(r) r.Split(vbTab)(0)))
    End Sub

    <Fact>
    Public Sub GetSettlementReport_WritesEachReportByIdAndDate()
        ' Without Quick, this run uses the program's own sleep settings.
        Run("getsettlementreport startdate 2026-12-01 enddate 2026-12-15 file " & WinDir & "settle.txt")
        ' The name is built from the base name, the report id and the date as yyyyMMdd, so
        ' settle.txt becomes settle_5001_20261209.txt.
        Dim settlement = Rows("settle_5001_20261209.txt")
        Assert.Equal(3, settlement.Length)
        Assert.StartsWith("5001" & vbTab, settlement(1))
        ' Only the reports that became available on a listed date.
        Dim service As New Global.ObvaTia.AmazonService With {.StartDate = #12/1/2026#, .EndDate = #12/15/2026#, .Directory = WinDir}
        Assert.True(service.GetSettementReport(WinDir & "dated.txt", 9999, {#12/9/2026#}))
        Assert.True(File.Exists(Dir & "dated_5001_20261209.txt"))
    End Sub

    ''' <summary>By-date rows that match no order come in as FBA rows; a cancelled order stays out.</summary>
    <Fact>
    Public Sub Merge_AddsFBARowsFromByDateWhenTheIniAsks()
        ' The ini in the work folder replaces the sleep keys, which the run below leaves out.
        File.WriteAllText(Dir & "ObvaTia.ini", "DoFBAFromByDate=True,SleepTime1=0,SleepTime2=1")
        Run("download startdate 2026-12-01 enddate 2026-12-10 file " & WinDir & "orders.txt")
        Dim merged = Rows("orders.txt")
        Assert.Equal({"111-0000001-0000001", "111-0000003-0000003"}, merged.Skip(1).Select(Function(r) r.Split(vbTab)(0)))
        ' Column 16 of the added by-date row carries the FBA marker.
        Assert.Equal("AmazonFBA", merged(2).Split(vbTab)(16))
    End Sub

    <Fact>
    Public Sub Polling_NoDataGivesHeaderAndARepeatedRequestIsCancelled()
        Dim reason As String = ""
        Assert.True(RunCom("downloadfba_rd" & Quick & WinDir & "x.txt", reason), reason)
        ' A report with no data still gets its header line.
        Assert.Single(Rows("_GET_FBA_REIMBURSEMENTS_DATA_.valbevo"))
        Dim args = "downloadfba startdate 2026-12-01 enddate 2026-12-10" & Quick & WinDir & "fba.txt"
        Assert.True(RunCom(args, reason), reason)
        Assert.Equal(2, Rows("fba.txt").Length)
        ' The same request a second time fails, and the reason tells why.
        Assert.False(RunCom(args, reason))
        Assert.Contains("Amazon CANCELLED", reason)
    End Sub

    <Fact>
    Public Sub Com_UnknownCommandAndMissingEndDateFail()
        Dim reason As String = ""
        Assert.False(RunCom("uploadall sku A", reason))
        Assert.Equal("Invalid Function uploadall", reason)
        ' With no enddate, the start date comes after the end date and the call is refused.
        Assert.False(RunCom("getsettlementreport startdate 2026-12-01 file " & WinDir & "settle.txt", reason))
        Assert.StartsWith("Error in GetSettlementReport Start Date/Time > End Date/Time", reason)
    End Sub
End Class

Public Class FeedTests
    Inherits StandInRun

    <Fact>
    Public Sub UpdateInventory_ChangesQuantityAndLogsResult()
        Run("updateinventory sku SKU-A qty 7 wait true path " & WinDir.TrimEnd("\"c))
        Assert.Equal("7", Held("Product", "sku", "SKU-A").@quantity)
        Assert.Contains("Successful SKU=" & vbTab & "?? Unknown ??", File.ReadAllLines(TransLog))
    End Sub

    ''' <summary>The price feed as updateprice sends it, and the command itself, which runs unattended.</summary>
    <Fact>
    Public Sub PriceFeed_ChangesPrice()
        Dim update As New Global.ObvaTia.AmazonUpdate()
        ' The result of UpdatePrice is turned into a status line by GetUpdateCallStatus.
        Assert.Equal("SKU=?? Unknown ?? Successful", update.GetUpdateCallStatus(update.UpdatePrice("SKU-B", "11.00")))
        Assert.Equal("11.00", Held("Product", "sku", "SKU-B").@price)
        Run("updateprice sku SKU-B price 13.00 path " & WinDir.TrimEnd("\"c))
        Assert.Equal("13.00", Held("Product", "sku", "SKU-B").@price)
    End Sub

    <Fact>
    Public Sub Com_AddProductThenWaitsForItsResult()
        File.WriteAllText(Dir & "P_NEW1.xml", "<Message><MessageID>1</MessageID><Product><SKU>NEW-1</SKU></Product></Message>")
        Dim reason As String = ""
        Assert.True(RunCom("doaddproduct file " & WinDir & "P_NEW1.xml wait false path " & WinDir & ";addproductwaits", reason), reason)
        Assert.NotNull(Held("Product", "sku", "NEW-1"))
        Assert.Contains("Successful SKU=" & vbTab & "NEW-1", File.ReadAllLines(TransLog))
    End Sub

    ''' <summary>With a carrier code, or with a carrier name when no code is given.</summary>
    <Fact>
    Public Sub ShipOrder_MarksTheOrderShipped()
        ' The shared part ends with "path " so that the work folder comes next, followed by each
        ' order's own keys.
        Const Ship = "shiporder amazonitemid 1 qty 1 fulfillmentdate 2026-12-05T10:00:00 shippertrackingnumber 1Z1 waitfor false path "
        Run(Ship & WinDir & " amazonorderid 111-0000001-0000001 carriercode UPS")
        Run(Ship & WinDir & " amazonorderid 111-0000002-0000002 carriername Acme")
        Dim orders = {"111-0000001-0000001", "111-0000002-0000002"}.Select(Function(id) Held("Order", "amazon-order-id", id))
        ' Hyphenated attribute names need the bracketed XML axis form.
        Assert.Equal({"Shipped UPS 1Z1", "Shipped Acme 1Z1"}, orders.Select(Function(o) o.@<order-status> & " " & o.@carrier & " " & o.@<tracking-number>))
    End Sub
End Class
