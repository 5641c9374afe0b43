Imports Xunit

' The conversion, begun behind the launch-code check in GetArgs: each test sets the
' module state through SetArgs (as Main does after the check) and calls the routines
' Main calls: XSLTHouseKeeper, XSLTGetIt, DoXSLT; or, in a child process (Run), the rest of
' Main, DoTheConversion, which ends the process.
Public Class XMLConverterTests
    Private Shared ReadOnly UnixDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "XMLConverterTests") & "/"
    Private Shared ReadOnly Dir As String = UnixDir.Replace("/", "\") ' the program splits paths on \ (MONO_IOMAP=all)

    Shared Sub New()
        System.IO.Directory.CreateDirectory(UnixDir)
    End Sub

    Private Shared Sub Write(name As String, text As String)
        System.IO.File.WriteAllText(UnixDir & name, text)
    End Sub

    Private Shared Sub Reset()
        Common.ConvertFFn = "" : Common.NamesFFn = "" : Common.OutFFn = "" : Common.XSLTName = ""
        Common.StatusFFn = "" : Common.XMLPath = "" : Common.ProdPath = "" : Common.Pth = ""
        XMLConverterM.XSLTFFn = ""
    End Sub

    ' Main after the check: SetArgs(ArgsAR, ArgsCnt), where ArgsAR(0) held the launch code and is blanked
    Friend Shared Function SetArgs(ParamArray args() As String) As Boolean
        Dim a = New String() {""}.Concat(args).ToArray()
        Dim m = GetType(XMLConverterM).GetMethod("SetArgs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Return m.Invoke(Nothing, New Object() {a, CShort(a.Length - 1)})
    End Function

    ' converts FILE to OUTFFN with the stylesheet Main takes for XSLTNAME or XSLTFILE
    Private Shared Function Convert(xml As String, ParamArray args() As String) As String()()
        Write("in.xml", xml)
        Reset()
        Assert.True(SetArgs({"PTH=" & Dir, "FILE=" & Dir & "in.xml", "OUTFFN=" & Dir & "out.txt"}.Concat(args).ToArray()))
        Return Transform(Common.ConvertFFn, "out.txt")
    End Function

    Private Shared Function Transform(inFFn As String, outFn As String) As String()()
        Assert.True(XSLTs.XSLTHouseKeeper())
        Dim reason = ""
        Assert.True(XMLConverterM.DoXSLT(Dir & outFn, XSLTs.XSLTGetIt(Common.XSLTName), , XMLConverterM.XSLTFFn, inFFn, reason), reason)
        Return Rows(outFn)
    End Function

    Private Shared Function Rows(name As String) As String()()
        Dim text = System.IO.File.ReadAllText(UnixDir & name)
        Assert.EndsWith(vbCrLf, text)
        Return text.Substring(0, text.Length - 2).Split(New String() {vbCrLf}, StringSplitOptions.None).Select(Function(r) r.Split(ChrW(9))).ToArray()
    End Function

    Private Shared Function Cell(rows As String()(), row As Integer, label As String) As String
        Return rows(row)(Array.IndexOf(rows(0), label))
    End Function

    Private Shared Function Status() As String
        Return System.IO.File.ReadAllText(UnixDir & "XMLConverterStatus.txt").TrimEnd()
    End Function

    ' a fresh folder for one run, as the program writes its path
    Private Shared Function Folder(run As String) As String
        If System.IO.Directory.Exists(UnixDir & run) Then System.IO.Directory.Delete(UnixDir & run, True)
        System.IO.Directory.CreateDirectory(UnixDir & run)
        Return Dir & run & "\"
    End Function

    ' Main past the check with PTH=folder and args: Child in its own process with no display (a
    ' message box fails there instead of waiting); gives the status line. Mono splits the command
    ' line as a shell does, so each \ is doubled.
    Private Shared Function Run(folder As String, ParamArray args() As String) As String
        Dim self = New Uri(GetType(Child).Assembly.CodeBase).LocalPath
        Dim psi = New ProcessStartInfo("mono", $"""{self}"" " & String.Join(" ", {"PTH=" & folder}.Concat(args)).Replace("\", "\\")) With {.UseShellExecute = False}
        psi.EnvironmentVariables.Remove("DISPLAY")
        Using p = Process.Start(psi)
            Assert.True(p.WaitForExit(60000))
        End Using
        Return System.IO.File.ReadAllText(folder.Replace("\", "/") & "XMLConverterStatus.txt").TrimEnd()
    End Function

    Private Const BigCommerceOrder As String = "<orders><order><Order_ID>{0}</Order_ID><Product_Details><item><Product_SKU>S1</Product_SKU></item><item><Product_SKU>S2</Product_SKU></item></Product_Details></order></orders>"

    <Fact>
    Public Sub ShopifyOrderBecomesOneRowPerLineItemAndStatusOK()
        Dim d = Folder("shopify")
        Write("shopify/in.xml", "<AaaTeXFrame><orders><order><number>1001</number><shipping-address><city>Leeds</city></shipping-address>" &
            "<customer><email>a@b.c</email></customer><line-items><line-item><title>Mug</title><quantity>2</quantity><sku>M1</sku></line-item>" &
            "<line-item><title>Cap</title><quantity>1</quantity><sku>C1</sku></line-item></line-items></order></orders></AaaTeXFrame>")
        Assert.Equal("0, OK", Run(d, "FILE=" & d & "in.xml", "OUTFFN=" & d & "out.txt", "XSLTNAME=Shopify")) ' default status file: XMLPath (= ProdPath = PTH) \XMLConverterStatus.txt
        Assert.False(System.IO.File.Exists(UnixDir & "shopify/out~_0.txt")) ' renamed to OUTFFN
        Dim rows = XMLConverterTests.Rows("shopify/out.txt")

        Assert.Equal(3, rows.Length)
        Assert.Equal("number", rows(0)(0))
        Assert.Equal({"1001", "Leeds", "a@b.c", "Mug", "2", "M1"}, {"number", "Shipcity", "email", "title", "quantity", "sku"}.Select(Function(c) Cell(rows, 1, c)))
        Assert.Equal({"1001", "Cap", "1", "C1"}, {"number", "title", "quantity", "sku"}.Select(Function(c) Cell(rows, 2, c)))
    End Sub

    <Fact>
    Public Sub TextOutsideAsciiKeepsItsLetters()
        Dim rows = Convert("<?xml version=""1.0"" encoding=""UTF-8""?><orders><order><Customer_Name>Zoë Brontë</Customer_Name><Product_Details><item><Product_SKU>S1</Product_SKU></item></Product_Details></order></orders>", "XSLTNAME=BigCommerce")
        Assert.Equal("Zoë Brontë", Cell(rows, 1, "Customer_Name"))
    End Sub

    ' the output is tab-separated text, not XML: & < > in a value come out as they are
    <Fact>
    Public Sub AmpersandAndAngleBracketsInTextComeOutUnescaped()
        Dim rows = Convert("<orders><order><Customer_Name>Smith &amp; Sons &lt;UK&gt;</Customer_Name><Product_Details><item><Product_SKU>S1</Product_SKU></item></Product_Details></order></orders>", "XSLTNAME=BigCommerce")
        Assert.Equal("Smith & Sons <UK>", Cell(rows, 1, "Customer_Name"))
    End Sub

    ' each built-in stylesheet: its row path, one cell from the order and one from the item, under their labels
    <Theory>
    <InlineData("BigCommerce", "<orders><order><Order_ID>7</Order_ID><Product_Details><item><Product_SKU>S9</Product_SKU></item></Product_Details></order></orders>", "Order_ID", "7", "Product_SKU", "S9")>
    <InlineData("bigcommerce{api}", "<Framing><response><data><orderid>5</orderid><items><item><ordprodsku>S5</ordprodsku></item></items></data></response></Framing>", "orderid", "5", "ordprodsku", "S5")>
    <InlineData("FreshBooks{API}", "<response><invoice><invoice_id>11</invoice_id><number>N1</number><lines><line><line_id>1</line_id><description>Widget</description></line></lines></invoice></response>", "invoice_id", "11", "description", "Widget")>
    <InlineData("eMonsho", "<OrderDetails><orderId>O5</orderId><products><Product><productCode>P1</productCode></Product></products></OrderDetails>", "orderId", "O5", "productCode", "P1")>
    <InlineData("Adobe", "<OrderDetails><orderId>O6</orderId><products><Product><productCode>P2</productCode></Product></products></OrderDetails>", "orderId", "O6", "productCode", "P2")>
    <InlineData("BusinessCatalyst", "<OrderDetails><orderId>O7</orderId><products><Product><productCode>P3</productCode></Product></products></OrderDetails>", "orderId", "O7", "productCode", "P3")>
    <InlineData("CoreCommerce", "<Response><Action>get</Action><List><Order id=""9""><Number>N9</Number><Items><Item><Sku>K1</Sku></Item></Items></Order></List></Response>", "Order id", "9", "Number", "N9")>
    Public Sub EachBuiltInStylesheetGivesItsColumns(name As String, xml As String, orderLabel As String, orderValue As String, itemLabel As String, itemValue As String)
        Dim rows = Convert(xml, "XSLTNAME=" & name)
        Assert.Equal(2, rows.Length)
        Assert.Equal(orderValue, Cell(rows, 1, orderLabel))
        Assert.Equal(itemValue, Cell(rows, 1, itemLabel))
    End Sub

    ' cells after a repeated group stay under their labels: eMonsho with one address, Shopify's line-item name
    <Fact>
    Public Sub CellsAfterTheRepeatedGroupsStayUnderTheirLabels()
        Dim rows = Convert("<OrderDetails><orderId>O8</orderId><products><Product><productCode>P8</productCode></Product></products><addresses><Address><city>Leeds</city></Address></addresses>" &
            "<Contact_RetrieveByEntityIDResult><phoneNos><PhoneNo><phoneNo>555</phoneNo></PhoneNo></phoneNos></Contact_RetrieveByEntityIDResult></OrderDetails>", "XSLTNAME=eMonsho")
        Assert.Equal({"Leeds", "", "555"}, {"City", "City_2", "phoneNo_1"}.Select(Function(c) Cell(rows, 1, c)))
        rows = Convert("<AaaTeXFrame><orders><order><number>1001</number><line-items><line-item><name>Mug - Red</name><sku>M1</sku></line-item></line-items></order></orders></AaaTeXFrame>", "XSLTNAME=Shopify")
        Assert.Equal("Mug - Red", rows(1)(Array.LastIndexOf(rows(0), "name")))
    End Sub

    ' CoreCommerce, from XSLTs or (any other CoreCommerce* name) from Main: two orders, the second with two
    ' tracking elements; each row has its own order's id and each tracking element its own cells
    <Theory>
    <InlineData("CoreCommerce")>
    <InlineData("CoreCommerceAPI")>
    Public Sub CoreCommerceRowsTakeTheirOwnOrderAndTrackingElements(name As String)
        Dim d = Folder("corecommerce")
        Write("corecommerce/in.xml", "<Response><List>" & String.Concat({"1", "2"}.Select(Function(o) $"<Order id=""{o}""><CustomFields length=""0""/><TrackingElements length=""{o}"">" &
            String.Concat(Enumerable.Range(1, CInt(o)).Select(Function(t) $"<TrackingElement><Number>T{o}{t}</Number><Service>S{o}{t}</Service></TrackingElement>")) &
            $"</TrackingElements><Items><Item><Sku>K{o}</Sku><Options length=""0""/><Variants length=""0""/></Item></Items></Order>")) & "</List></Response>")
        Assert.Equal("0, OK", Run(d, "FILE=" & d & "in.xml", "OUTFFN=" & d & "out.txt", "XSLTNAME=" & name))
        Dim rows = XMLConverterTests.Rows("corecommerce/out.txt")
        Dim labels = {"Order id", "Sku"}.Concat({"Number1", "Service1", "Number2", "Service2"}.Select(Function(c) "TrackingElements/TrackingElement/" & c))
        Assert.Equal({"1", "K1", "T11", "S11", "", ""}, labels.Select(Function(c) Cell(rows, 1, c)))
        Assert.Equal({"2", "K2", "T21", "S21", "T22", "S22"}, labels.Select(Function(c) Cell(rows, 2, c)))
    End Sub

    <Fact>
    Public Sub XsltFileWithoutExtensionGetsDotXslt()
        Write("mine.XSLT", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/"">" &
            "<xsl:text>sku&#x9;&#xD;&#xA;</xsl:text><xsl:for-each select=""//item""><xsl:value-of select=""Product_SKU""/><xsl:text>&#x9;&#xD;&#xA;</xsl:text></xsl:for-each></xsl:template></xsl:stylesheet>")
        Dim rows = Convert(String.Format(BigCommerceOrder, 1), "XSLTFILE=" & Dir & "mine")
        Assert.Equal(Dir & "mine.XSLT", XMLConverterM.XSLTFFn)
        Assert.Equal({"sku|", "S1|", "S2|"}, rows.Select(Function(r) String.Join("|", r)))
    End Sub

    ' each listed file is converted to OUTFFN's name + "~_N"; then the first is copied whole and the rest without their header
    <Fact>
    Public Sub FileNamesMergesTheInputsUnderOneHeader()
        Dim d = Folder("merge")
        For Each c In "ABC" : Write("merge/" & c & ".xml", String.Format(BigCommerceOrder, c)) : Next
        Write("merge/names.txt", String.Join(vbCrLf, "ABC".Select(Function(c) d & c & ".xml")))
        Assert.Equal("0, OK", Run(d, "FILENAMES=" & d & "names.txt", "OUTFFN=" & d & "out.txt", "XSLTNAME=BigCommerce"))
        Dim rows = XMLConverterTests.Rows("merge/out.txt")
        Assert.Equal("AABBCC", String.Concat(rows.Skip(1).Select(Function(r) r(Array.IndexOf(rows(0), "Order_ID")))))
        Assert.Equal("S1S2S1S2S1S2", String.Concat(rows.Skip(1).Select(Function(r) r(Array.IndexOf(rows(0), "Product_SKU")))))
    End Sub

    ' a name neither built in nor in ProdPath: the missing ProdPath\<name>.xslt is opened
    <Fact>
    Public Sub UnknownXsltNameGivesStatus24()
        Dim d = Folder("unknown")
        Write("unknown/in.xml", String.Format(BigCommerceOrder, 1))
        Assert.StartsWith("24,XML Converter Main err=53 ", Run(d, "FILE=" & d & "in.xml", "OUTFFN=" & d & "out.txt", "XSLTNAME=Volusion"))
    End Sub

    <Fact>
    Public Sub IniInProdPathSetsArgumentsAfterTheCommandLine()
        Write("XMLConverter.ini", "; first line, blanked by GetArgs" & vbCrLf & "XSLTNAME=BigCommerce" & vbCrLf)
        Write("in.xml", String.Format(BigCommerceOrder, 3))
        Reset()
        Assert.True(SetArgs("PTH=" & Dir, "PRODPATH=" & Dir, "FILE=" & Dir & "in.xml", "OUTFFN=" & Dir & "out.txt", "XSLTNAME=Shopify"))
        Dim ini = System.IO.File.ReadAllLines((Common.ProdPath & Common.iniFn).Replace("\", "/"))
        Assert.True(SetArgs(ini.Skip(1).ToArray()))
        Assert.Equal("3", Cell(Transform(Common.ConvertFFn, "out.txt"), 1, "Order_ID"))
    End Sub

    <Fact>
    Public Sub UnknownArgumentNameOrMissingFileIsRefused()
        Write("in.xml", String.Format(BigCommerceOrder, 1))
        Reset()
        Assert.False(SetArgs("PTH=" & Dir, "XMLPATH=" & Dir, "FILE=" & Dir & "in.xml", "FORMAT=csv", "OUTFFN=" & Dir & "out.txt"))
        Assert.Equal("12,Set Args Load wrong parameter FORMAT", Status())
        XSLTs.XSLTHouseKeeper()
        Dim reason = ""
        Assert.False(XMLConverterM.DoXSLT(Dir & "out.txt", XSLTs.XSLTGetIt("BigCommerce"), , , Dir & "missing.xml", reason))
        Assert.StartsWith("Do XSLT Err=53", reason)
    End Sub
End Class

' The child process of Run: the arguments after the launch code, then the rest of Main.
Module Child
    Sub Main(args() As String)
        XMLConverterTests.SetArgs(args)
        XMLConverterM.DoTheConversion()
    End Sub
End Module
