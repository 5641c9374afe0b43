Imports Xunit
Imports M = XMLSoap2TDTNP.XMLSoap2TDTNP

' The conversion, begun behind the key check in Main: each test sets the module state that Main
' sets from the arguments after the check and calls DoTheFiles, the rest of Main. Each test works
' in its own folder <root>\<name>\Data; the program splits paths on \ (MONO_IOMAP=all). Folders
' stay until the run ends, as FnDebug keeps the first log path.
Public Class XMLSoap2TDTNPTests
    Private Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "XMLSoap2TDTNPTests" & Process.GetCurrentProcess().Id)
    Private Dir As String

    Private Const Template As String = "<GetOrdersResponse xmlns:q0=""urn:o""><q0:Order><q0:OrderID>1</q0:OrderID><q0:City>T</q0:City><q0:Items>" &
        "<OrderLineItemItem><q0:SKU>T</q0:SKU><q0:Qty>1</q0:Qty></OrderLineItemItem></q0:Items></q0:Order></GetOrdersResponse>"
    Private Const Orders As String = "<GetOrdersResponse xmlns:q0=""urn:o"" xmlns:q1=""urn:o"">" & vbCrLf &
        "<q0:Order><q0:OrderID>1001</q0:OrderID><q0:City>Leeds</q0:City><q0:Items>" & vbCrLf &
        "<OrderLineItemItem><q0:SKU>A1</q0:SKU><q0:Qty>2</q0:Qty></OrderLineItemItem>" & vbCrLf &
        "<OrderLineItemItem><q0:SKU>B2</q0:SKU><q0:Qty>1</q0:Qty></OrderLineItemItem></q0:Items></q0:Order>" & vbCrLf &
        "<q1:Order><q1:OrderID>1002</q1:OrderID><q1:City>York</q1:City><q1:Items>" & vbCrLf &
        "<OrderLineItemItem><q1:SKU>C3</q1:SKU><q1:Qty>5</q1:Qty></OrderLineItemItem></q1:Items></q1:Order></GetOrdersResponse>"

    ' Main after the check, for the arguments key,<Data>\orders,<Data>\out,<names>,... with the options
    ' given; the program runs once a process, so what it never resets starts fresh here
    Private Sub SetArgs(name As String, Optional names As String = "", Optional nodeName As String = "", Optional extraTag As String = "", Optional template As String = "")
        Dir = IO.Path.Combine(Root, name, "Data") & "/"
        IO.Directory.CreateDirectory(Dir)
        M.Pth = Win(Dir) : M.PthNotData = Win(IO.Path.Combine(Root, name) & "/")
        M.InFFNNoExt = M.Pth & "orders" : M.InFnNoExt = "orders" : M.OutFnNoExt = "out"
        M.InFFnFFns = If(names = "", "", M.Pth & names)
        M.ReportErr = False : M.StopOnErr = False : M.DoEachFileSeparatelyBol = False
        M.DontUseTheseTagsForLookupAR = Split(M.DontUseTheseTagsForLookup, ";")
        M.DontUsePrefixBol = (nodeName <> "") : M.OrderNodeName = nodeName
        M.ExtraTag = extraTag : M.ExtraTagSets = 2 : M.ExtraTagTags = 5
        M.TemplateFFn = M.Pth & If(template = "", "ChannelAdvisorsTemplate.XML", template)
        M.StatusFFn = M.PthNotData & "XMLSoap2TDTNP" & M.OutFnNoExt & ".log"
        M.StartPtr = 0 : M.OrderCnt = 0 : M.SavePrefix = "" : M.FirstPref = "" : M.InFFnCnt = 0
        M.OutputFileOpened = False : M.AnyErrors = False : ReDim M.ErrAR(0)
        M.ExtraTagHdrAR = Nothing : M.ExtraTagDataAR = Nothing
    End Sub

    Private Shared Function Win(p As String) As String
        Return p.Replace("/", "\")
    End Function

    Private Sub Write(name As String, text As String)
        IO.File.WriteAllText(Dir & name, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & text)
    End Sub

    Private Function Run() As String()()
        M.DoTheFiles()
        Dim text = IO.File.ReadAllText(Dir & "out.valbevo")
        Return text.Substring(0, text.Length - 2).Split(New String() {vbCrLf}, StringSplitOptions.None).Select(Function(r) r.Split(ChrW(9))).ToArray()
    End Function

    Private Function Status() As String
        Return IO.File.ReadAllText(M.StatusFFn.Replace("\", "/")).TrimEnd()
    End Function

    Private Shared Function Cells(row As String(), ParamArray cols() As Integer) As String()
        Return cols.Select(Function(c) row(c)).ToArray()
    End Function

    <Fact>
    Public Sub OrderFileBecomesOneRowPerLineItemAndStatusOK()
        SetArgs("job")
        IO.File.WriteAllText(Dir & "ChannelAdvisorsTemplate.XML", Template)
        Write("orders.xml", Orders)
        Dim rows = Run()

        Assert.Equal(4, rows.Length)
        Dim hdr = rows(0)
        Assert.Equal({"GetOrdersResponse|Order|OrderID", "GetOrdersResponse|Order|City", "GetOrdersResponse|Order|Items|OrderLineItemItem|SKU", "GetOrdersResponse|Order|Items|OrderLineItemItem|Qty", "LorveTorEndHdr"}, Cells(hdr, 2, 3, 6, 7, 8))
        Assert.Equal({"1001", "Leeds", "A1", "2"}, Cells(rows(1), 2, 3, 6, 7))
        Assert.Equal({"1001", "Leeds", "B2", "1"}, Cells(rows(2), 2, 3, 6, 7))
        Assert.Equal({"1002", "York", "C3", "5"}, Cells(rows(3), 2, 3, 6, 7))
        Assert.Equal("0,OK", Status())
    End Sub

    ' Prefix mode splits orders where the prefix changes (q0, q1); node mode at each OrderNodeName,
    ' so the same orders without prefixes give the same rows only in node mode.
    <Fact>
    Public Sub OrdersSplitByPrefixOrByOrderNode()
        Dim plain = Orders.Replace("q0:", "").Replace("q1:", "").Replace(" xmlns:q0=""urn:o"" xmlns:q1=""urn:o""", "")
        SetArgs("node", nodeName:="Order", template:="t.xml")
        Write("t.xml", Template.Replace("q0:", "").Replace(" xmlns:q0=""urn:o""", ""))
        Write("orders.xml", plain)
        Dim rows = Run()
        Assert.Equal(4, rows.Length)
        Assert.Equal("GetOrdersResponse|Order|OrderID", rows(0)(2))
        Assert.Equal({"1001", "1001", "1002"}, rows.Skip(1).Select(Function(r) r(2)))
        Assert.Equal({"A1", "B2", "C3"}, rows.Skip(1).Select(Function(r) r(6)))

        SetArgs("prefix", template:="t.xml")
        Write("t.xml", Template)
        Write("orders.xml", plain)
        Assert.Single(Run()) ' no q-prefix: no order, the header only
    End Sub

    ' names-file mode: every listed file goes into the one output under the template's header,
    ' so the second file's orders line up with the first's; in per-file mode each file gets its
    ' own output, the later ones numbered
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ListedFilesShareOneOutputOrGetOneEach(eachFile As Boolean)
        SetArgs("names" & eachFile, "names.txt")
        M.DoEachFileSeparatelyBol = eachFile
        IO.File.WriteAllText(Dir & "ChannelAdvisorsTemplate.XML", Template)
        Write("a.xml", Orders)
        Write("b.xml", Orders.Replace("1001", "2001").Replace("1002", "2002"))
        IO.File.WriteAllText(Dir & "names.txt", M.Pth & "a.xml" & vbCrLf & vbCrLf & M.Pth & "b.xml" & vbCrLf)
        Dim rows = Run()
        If eachFile Then
            Assert.Equal({"1001", "1001", "1002"}, rows.Skip(1).Select(Function(r) r(2)))
            Assert.Equal(4, IO.File.ReadAllLines(Dir & "out1.valbevo").Length)
            Assert.Equal("2001", IO.File.ReadAllLines(Dir & "out1.valbevo")(1).Split(vbTab)(2))
            Assert.False(IO.File.Exists(Dir & "~out.valbevo"))
        Else
            Assert.Equal(7, rows.Length)
            Assert.Equal({"1001", "1001", "1002", "2001", "2001", "2002"}, rows.Skip(1).Select(Function(r) r(2)))
            Assert.Equal({"York", "C3"}, Cells(rows(6), 3, 6))
        End If
        Assert.Equal("0,OK", Status())
    End Sub

    ' ExtraTag mode (arguments 18-21): the CheckoutQuestions block becomes ExtraTagSets x
    ' ExtraTagTags cells put in front of the item column, header and rows alike
    <Fact>
    Public Sub ExtraTagBlockBecomesColumnsBeforeTheItem()
        SetArgs("extra", nodeName:="Order", extraTag:="CheckoutQuestions", template:="t.xml")
        Write("t.xml", Template.Replace("q0:", "").Replace(" xmlns:q0=""urn:o""", ""))
        Write("orders.xml", Orders.Replace("q0:", "").Replace("q1:", "").Replace(" xmlns:q0=""urn:o"" xmlns:q1=""urn:o""", "").Replace("<City>Leeds</City>",
            "<City>Leeds</City><CheckoutQuestions><Question><Question>Gift</Question><Answer>Yes</Answer></Question>" &
            "<Question><Question>Note</Question><Answer>Hi</Answer></Question>" & vbCrLf & "  </CheckoutQuestions>"))
        Dim rows = Run()

        Assert.Equal(4, rows.Length)
        Dim hdr = rows(0)
        Dim item = Array.IndexOf(hdr, "GetOrdersResponse|Order|Items|OrderLineItemItem")
        Assert.Equal(16, item) ' 5 order columns, 2 sets x 5 extra cells, one empty
        Assert.Equal({"CheckoutQuestions!", "CheckoutQuestions!Question!Question!Answer!", "CheckoutQuestions!", "CheckoutQuestions!Question!Question!Answer!"}, Cells(hdr, 5, 9, 10, 14))
        Assert.Equal({"1001", "Gift", "Yes", "Note", "Hi", "A1", "2"}, Cells(rows(1), 2, 7, 8, 13, 14, item + 1, item + 2))
        Assert.Equal({"1001", "B2"}, Cells(rows(2), 2, item + 1))
        Assert.Equal("0,OK", Status())
    End Sub

    ' with 0 extra sets (the sets argument left blank) the block is empty: header and rows are
    ' written as they are, without extra cells
    <Fact>
    Public Sub NoExtraSetsKeepsEachRow()
        SetArgs("nosets", nodeName:="Order", extraTag:="CheckoutQuestions", template:="t.xml")
        M.ExtraTagSets = 0
        Write("t.xml", Template.Replace("q0:", "").Replace(" xmlns:q0=""urn:o""", ""))
        Write("orders.xml", Orders.Replace("q0:", "").Replace("q1:", "").Replace(" xmlns:q0=""urn:o"" xmlns:q1=""urn:o""", "").Replace("<City>Leeds</City>",
            "<City>Leeds</City><CheckoutQuestions><Question><Question>Gift</Question><Answer>Yes</Answer></Question></CheckoutQuestions>"))
        Dim rows = Run()
        Assert.Equal(4, rows.Length)
        Assert.Equal({"GetOrdersResponse|Order|OrderID", "GetOrdersResponse|Order|Items|OrderLineItemItem|SKU"}, Cells(rows(0), 2, 6))
        Assert.Equal({"1001 A1", "1001 B2", "1002 C3"}, rows.Skip(1).Select(Function(r) r(2) & " " & r(6)))
    End Sub

    ' an order without items writes no row, and its values do not carry into the next order's row
    <Fact>
    Public Sub AnOrderWithoutItemsLeavesNothingInTheNext()
        SetArgs("itemless", nodeName:="Order", template:="t.xml")
        Write("t.xml", Template.Replace("q0:", "").Replace(" xmlns:q0=""urn:o""", ""))
        Write("orders.xml", "<GetOrdersResponse><Order><OrderID>1001</OrderID><City>Leeds</City></Order>" &
            "<Order><OrderID>1002</OrderID><Items><OrderLineItemItem><SKU>C3</SKU><Qty>5</Qty></OrderLineItemItem></Items></Order></GetOrdersResponse>")
        Dim rows = Run()
        Assert.Equal(2, rows.Length)
        Assert.Equal({"1002", "", "C3"}, Cells(rows(1), 2, 3, 6))
    End Sub

    ' the replacement table cleans the input, which is kept beside it under a ~ name; per-file mode
    ' closes and renames the output after the one input file
    <Fact>
    Public Sub InputIsCleanedAndEachFileGetsItsOutput()
        SetArgs("clean")
        M.DoEachFileSeparatelyBol = True
        IO.File.WriteAllText(Dir & "ChannelAdvisorsTemplate.XML", Template)
        Write("orders.xml", Orders.Replace("Leeds", "Zürich"))
        Dim rows = Run()
        Assert.Equal(4, rows.Length)
        Assert.Equal("Zurich", rows(1)(3))
        Assert.True(IO.File.Exists(Dir & "~orders.xml"))
        Assert.Equal("0,OK", Status())
    End Sub

    <Fact>
    Public Sub MissingInputGivesStatus8()
        SetArgs("missing")
        IO.File.WriteAllText(Dir & "ChannelAdvisorsTemplate.XML", Template)
        M.DoTheFiles()
        Assert.Equal("8, Not Found " & M.Pth & "orders.xml", Status())
        Assert.False(IO.File.Exists(Dir & "~out.valbevo"))
    End Sub
End Class
