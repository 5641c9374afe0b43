Imports System.IO
Imports System.Xml
Imports Xunit

' Each test runs eBayServices.exe under mono as a user would (MONO_IOMAP=all, backslash paths) against
' the eBay stand-in on 127.0.0.1:18007, the address the program's .config names.
Public Class eBayServicesJobs
    Implements IDisposable
    Private Const Token As String = "TOK123"
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "eBay007_" & Guid.NewGuid().ToString("N")) & "/"
    ''' <summary>
    ''' It ends with a dash, so Replace can swap it for the sample's month prefix and appending "01"
    ''' gives the first of that month.
    ''' </summary>
    Private ReadOnly LastMonth As String = DateTime.Today.AddMonths(-1).ToString("yyyy-MM-")
    Private Server As Global.eBayStandIn.StandIn

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' The sample sales are dated 2026-11; moved to last month they stay inside GetOrders' 150 days.
        File.WriteAllText(Dir & "sales.xml", File.ReadAllText(Path.Combine(Bin, "sales.xml")).Replace("2026-11-", LastMonth))
        Server = New Global.eBayStandIn.StandIn(Dir & "sales.xml", Token)
        Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        Directory.Delete(Dir, True)
    End Sub

    ' Restarts the stand-in on the sales as Edit changes them.
    Private Sub Serve(ByVal Edit As Action(Of XmlDocument))
        ' The old server is stopped before the file is rewritten, and a new StandIn is built on
        ' the saved file.
        Server.Stop()
        Dim D As New XmlDocument
        D.Load(Dir & "sales.xml")
        Edit(D)
        D.Save(Dir & "sales.xml")
        Server = New Global.eBayStandIn.StandIn(Dir & "sales.xml", Token)
        Server.Start()
    End Sub

    Private Function Win(ByVal p As String) As String
        Return p.Replace("/", "\")
    End Function

    ' Runs the program with the arguments given (each "/KEY=value" run is one argv word) and returns the status lines.
    Private Function Run(ParamArray Args() As String) As String()
        ' Mono splits this line as a shell would, so each word is single-quoted to keep its backslashes.
        Dim Psi As New ProcessStartInfo("mono", "'" & Path.Combine(Bin, "eBayServices.exe") & "' '" & String.Join("' '", Args) & "'") With {.UseShellExecute = False, .WorkingDirectory = Dir}
        ' The child runs with backslash paths, which this maps onto the temporary folder.
        Psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using P As Process = Process.Start(Psi)
            ' A run that hangs is killed after 30 seconds and fails the test.
            If Not P.WaitForExit(30000) Then P.Kill() : Assert.Fail("eBayServices did not end")
        End Using
        ' Every line is returned, because CompleteSale appends to a log that already holds lines.
        Return File.ReadAllLines(Dir & "status.log")
    End Function

    Private Function Common() As String
        ' One argv word holding PTH, LOGFFN and OUTFFN, all in Dir. Tests append further
        ' /KEY=value pairs straight onto it.
        Return "/PTH=" & Win(Dir) & "/LOGFFN=" & Win(Dir) & "status.log/OUTFFN=" & Win(Dir) & "out.txt"
    End Function

    Private Function Rows(Optional ByVal Name As String = "out.txt") As String()()
        ' No trimming is done, so the column counts (33, 24) include empty trailing columns.
        Return File.ReadAllLines(Dir & Name).Select(Function(L) L.Split(ControlChars.Tab)).ToArray()
    End Function

    Private Function Sale(ByVal ItemID As String) As XmlElement
        Dim D As New XmlDocument
        D.Load(Dir & "sales.xml")
        ' The file is loaded fresh on each call, so after a CompleteSale run it shows the shipping
        ' fields that run caused to be written.
        Return D.SelectSingleNode("/Sales/Sale[ItemID='" & ItemID & "']")
    End Function

    <Fact>
    Public Sub SoldItems_PagesListingsWithSaleRecordAndTax()
        ' With two entries a page, the three transactions in range span more than one page.
        Dim Status = Run(Common() & "/FROMDATE=" & LastMonth & "01/TODATE=" & DateTime.Today.ToString("yyyy-MM-dd") & "/ENTRIESPERPAGE=2", "/DATA=" & Token)
        Assert.Equal("0,OK,Tranaction Count=3", Status.Single())
        Dim R = Rows()
        ' The header plus one row per transaction, each of 33 columns, with the transaction ID
        ' first.
        Assert.Equal(4, R.Length)
        Assert.All(R, Sub(Row) Assert.Equal(33, Row.Length))
        Assert.Equal({"2000000101", "2000000102", "2000000104"}, R.Skip(1).Select(Function(Row) Row(0)))
        Assert.Equal({"6.0", "PA", "false", "2.40", "501"}, R(1).Skip(1).Take(5))
        Assert.Equal({"Ann Tiller", "12 Oak St", "Apt 3", "Erie", "PA", "US", "16501", "UPSGround", "8.50", "50.90"}, R(1).Skip(13).Take(10))
        Assert.Equal({"25.00", "Cotton napkins, set of 4", "NAP-04"}, R(2).Skip(10).Take(3))
        ' The buyer's email is the last column, at index 32.
        Assert.Equal("ann@example.com", R(1)(32))
    End Sub

    <Fact>
    Public Sub SoldItems_AnItemThatCannotBeReadIsABadItemAndTheLastPageEndsTheRun()
        ' Sale 102 is 100 days old: its listing is gone, so GetItemTransactions fails for it.
        Serve(Sub(D) D.SelectSingleNode("/Sales/Sale[ItemID='110000000102']/CreationTime").InnerText = DateTime.Today.AddDays(-100).ToString("yyyy-MM-dd") & "T09:00:00.000Z")
        ' The range starts 110 days back, so the 100-day-old sale 102 lies inside it.
        Dim Status = Run(Common() & "/FROMDATE=" & DateTime.Today.AddDays(-110).ToString("yyyy-MM-dd") & "/TODATE=" & DateTime.Today.ToString("yyyy-MM-dd") & "/ENTRIESPERPAGE=2", "/DATA=" & Token)
        ' Status 4 still counts the two good transactions, and the unreadable item's IDs follow
        ' Bad Items=.
        Assert.StartsWith("4,OK,,Tranaction Count=2,Bad Items=1110000000102" & vbTab & "2000000102" & vbTab, Status.Single())
        ' The bad item is left out of the output, and the rest still come in order.
        Assert.Equal({"2000000101", "2000000104"}, Rows().Skip(1).Select(Function(Row) Row(0)))
    End Sub

    <Fact>
    Public Sub CombinedOrder_ARowPerTransactionWithItsOwnPrice()
        ' Ann's order also holds item 105 at 9.00: one sale record with two transactions.
        Serve(Sub(D)
                  ' Sale 101 gets an OrderID, and its clone becomes item 105 in the same order at
                  ' 9.00. The two rows of the combined order come next to each other, each with
                  ' its own price in column 9.
                  Dim S As XmlElement = D.SelectSingleNode("/Sales/Sale[ItemID='110000000101']")
                  S.PrependChild(D.CreateElement("OrderID")).InnerText = "9001"
                  Dim S2 As XmlElement = S.ParentNode.InsertAfter(S.CloneNode(True), S)
                  S2("ItemID").InnerText = "110000000105" : S2("TransactionID").InnerText = "2000000105" : S2("SaleRecordID").InnerText = "505" : S2("ItemPrice").InnerText = "9.00"
              End Sub)
        Dim Status = Run(Common() & "/FROMDATE=" & LastMonth & "01/TODATE=" & DateTime.Today.ToString("yyyy-MM-dd") & "/ENTRIESPERPAGE=2", "/DATA=" & Token)
        Assert.Equal("0,OK,Tranaction Count=4", Status.Single())
        Dim R = Rows()
        Assert.Equal({"2000000101", "2000000105", "2000000102", "2000000104"}, R.Skip(1).Select(Function(Row) Row(0)))
        Assert.Equal({"40.00", "9.00"}, {R(1)(9), R(2)(9)})
        ' For one item, only its own transaction of the order.
        Run("/FUNCTION=IT" & Common() & "/ITEMID=110000000105/TRANSID=2000000105", "/DATA=" & Token)
        ' The IT run on item 105 writes only that transaction's row.
        R = Rows()
        Assert.Equal(2, R.Length)
        Assert.Equal({"2000000105", "9.00"}, {R(1)(0), R(1)(9)})
    End Sub

    <Fact>
    Public Sub Orders_WritesTheActiveOrdersOfTheLastDays()
        ' Function O needs this stylesheet in Dir. The default and IT runs do without it.
        File.Copy(Path.Combine(Bin, "eBayGetSellingManagerSoldListingsRequest.xslt"), Dir & "eBayGetSellingManagerSoldListingsRequest.xslt")
        Dim Status = Run("/FUNCTION=O" & Common(), "/DATA=" & Token)
        Assert.Equal("0,OK,Tranaction Count=0", Status.Single())
        Dim R = Rows()
        ' One active order with 24 columns. Its first column joins the item ID and the transaction
        ' ID with a dash.
        Assert.Equal(2, R.Length)
        Assert.Equal(24, R(1).Length)
        Assert.Equal({"110000000103-2000000103", "Active"}, R(1).Take(2))
        Assert.Equal({"110000000103", "BRD-11", "Walnut cutting board", "2000000103", "1", "35.00", "35.00", "44.38"}, R(1).Skip(7).Take(8))
    End Sub

    <Fact>
    Public Sub Orders_ReadsEveryPage()
        ' A GetOrdersRequest.xml template asks for one order a page.
        File.Copy(Path.Combine(Bin, "eBayGetSellingManagerSoldListingsRequest.xslt"), Dir & "eBayGetSellingManagerSoldListingsRequest.xslt")
        File.WriteAllText(Dir & "GetOrdersRequest.xml", "<GetOrdersRequest xmlns=""urn:ebay:apis:eBLBaseComponents""><RequesterCredentials><eBayAuthToken/></RequesterCredentials><CreateTimeFrom/><CreateTimeTo/><OrderRole/><OrderStatus/><Pagination><EntriesPerPage>1</EntriesPerPage></Pagination></GetOrdersRequest>")
        ' With ORDERSTATUS=All and one order a page, all four sales are read across four pages.
        Run("/FUNCTION=O" & Common() & "/ORDERSTATUS=All", "/DATA=" & Token)
        Assert.Equal({"110000000101-2000000101", "110000000102-2000000102", "110000000103-2000000103", "110000000104-2000000104"}, Rows().Skip(1).Select(Function(Row) Row(0)))
    End Sub

    <Fact>
    Public Sub ItemTrans_WritesThatItemsTransaction()
        ' An IT run writes a single empty status line.
        Dim Status = Run("/FUNCTION=IT" & Common() & "/ITEMID=110000000102/TRANSID=2000000102", "/DATA=" & Token)
        Assert.Equal("", Status.Single())
        Dim R = Rows()
        Assert.Equal(2, R.Length)
        Assert.Equal(33, R(1).Length)
        ' For an IT run, columns 1 to 4 stay empty, and the sale record ID follows them.
        Assert.Equal({"2000000102", "", "", "", "", "502"}, R(1).Take(6))
        Assert.Equal({"110000000102", "2", "12.50", "25.00", "Cotton napkins, set of 4", "NAP-04", "Bo Reyes"}, R(1).Skip(7).Take(7))
        Assert.Equal({"boreyes", "bo@example.com"}, R(1).Skip(31))
    End Sub

    <Fact>
    Public Sub CompleteSale_MarksTheSaleShippedAndAppendsStatus()
        ' The log is seeded first to show that CS appends to it rather than overwriting it.
        File.WriteAllText(Dir & "status.log", "earlier line" & vbCrLf)
        Dim Status = Run("/FUNCTION=CS" & Common() & "/ITEMID=110000000103/TRANSID=2000000103/TRACKNO=1Z999AA10123456784/CARRIER=UPS/SHIPDATE=2026-12-17T10:00:00Z", "/DATA=" & Token)
        ' Two lines are added: a timestamped result line and a line with the transaction and item
        ' IDs.
        Assert.Equal(3, Status.Length)
        Assert.Equal("earlier line", Status(0))
        Assert.EndsWith(" 0,Success 2000000103 110000000103 TransID=2000000103 ItemID=110000000103", Status(1))
        Assert.True(Date.TryParse(Status(1).Substring(0, Status(1).IndexOf(" 0,Success")), Nothing))
        Assert.EndsWith("  TransID=2000000103 ItemID=110000000103", Status(2))
        Dim S = Sale("110000000103")
        Assert.Equal("1Z999AA10123456784", S("ShipmentTrackingNumber").InnerText)
        Assert.Equal("UPS", S("ShippingCarrierUsed").InnerText)
        Assert.Equal("2026-12-17T10:00:00Z", S("ShippedTime").InnerText)
        ' A sale that was not named keeps no tracking number.
        Assert.Null(Sale("110000000102")("ShipmentTrackingNumber"))
    End Sub

    <Fact>
    Public Sub BadToken_Status16AndNoOutput()
        File.Copy(Path.Combine(Bin, "eBayGetSellingManagerSoldListingsRequest.xslt"), Dir & "eBayGetSellingManagerSoldListingsRequest.xslt")
        ' With a wrong token the run ends with status 16 and Err=91, before any output file is
        ' created.
        Dim Status = Run("/FUNCTION=O" & Common(), "/DATA=WRONG")
        Assert.StartsWith("16,ObreRen Err=91 ", Status.Single())
        Assert.False(File.Exists(Dir & "out.txt"))
    End Sub

    <Fact>
    Public Sub UnknownKey_Status12AndTheRunEnds()
        ' The run ends at the unknown key; the sale stays unshipped.
        Dim Status = Run("/FUNCTION=CS" & Common() & "/ITEMID=110000000103/TRANSID=2000000103/COLOR=red/TRACKNO=1Z9", "/DATA=" & Token)
        ' The unknown key stops the run with status 12 before the sale is completed. The IDs read
        ' before it still appear in the line.
        Assert.EndsWith(" 12,Set Args Load wrong parameter COLOR TransID=2000000103 ItemID=110000000103", Status.Single())
        Assert.Null(Sale("110000000103")("ShipmentTrackingNumber"))
    End Sub

    <Fact>
    Public Sub Args_FilterReplacesTheDefaultAndDataStopsAtASpace()
        ' DATA sits between other keys; its value ends at the space and is cut from the logged arguments.
        Dim Status = Run(Common() & "/FROMDATE=" & LastMonth & "01", "/DATA=" & Token, "/TODATE=" & DateTime.Today.ToString("yyyy-MM-dd") & "/FILTER=PaidNotShipped")
        ' Only the paid, unshipped sale is exported, so FILTER has replaced the default filter.
        Assert.Equal("0,OK,Tranaction Count=1", Status.Single())
        Assert.Equal("2000000103", Rows()(1)(0))
        ' The debug log of the arguments must not contain the token.
        Assert.DoesNotContain(Token, File.ReadAllText(Directory.GetFiles(Dir, "DebugObreRen*.log").Single()))
    End Sub

    <Fact>
    Public Sub Ini_InProdPathOverridesTheCommandLine()
        Directory.CreateDirectory(Dir & "prod")
        ' Each line of the ini is one /KEY=value pair.
        File.WriteAllText(Dir & "prod/ObreRen.ini", "/OUTFFN=" & Win(Dir) & "ini.txt" & vbCrLf & "/FUNCTION=IT" & vbCrLf & "/ITEMID=110000000101" & vbCrLf & "/TRANSID=2000000101" & vbCrLf)
        Dim Status = Run("/PRODPATH=" & Win(Dir) & "prod\" & Common() & "/FUNCTION=O", "/DATA=" & Token)
        ' The ini's FUNCTION=IT and OUTFFN win over FUNCTION=O and OUTFFN on the command line.
        Assert.False(File.Exists(Dir & "out.txt"))
        Assert.Equal("2000000101", Rows("ini.txt")(1)(0))
    End Sub

    <Fact>
    Public Sub SoldItems_NoFromDate_Status16()
        ' Without FROMDATE the sold-items run ends with status 16 and Err=13.
        Dim Status = Run(Common() & "/TODATE=" & DateTime.Today.ToString("yyyy-MM-dd"), "/DATA=" & Token)
        Assert.StartsWith("16,ObreRen Err=13 ", Status.Single())
    End Sub
End Class
