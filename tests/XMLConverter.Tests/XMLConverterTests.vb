Imports Xunit

' Job 3 of issue 2, begun behind the launch-code check in GetArgs: each test sets the
' module state through SetArgs (as Main does after the check) and calls the routines
' Main calls: XSLTHouseKeeper, XSLTGetIt, DoXSLT, StatusWrite.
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
    Private Shared Function SetArgs(ParamArray args() As String) As Boolean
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

    Private Const BigCommerceOrder As String = "<orders><order><Order_ID>{0}</Order_ID><Product_Details><item><Product_SKU>S1</Product_SKU></item><item><Product_SKU>S2</Product_SKU></item></Product_Details></order></orders>"

    <Fact>
    Public Sub ShopifyOrderBecomesOneRowPerLineItemAndStatusOK()
        Dim rows = Convert("<AaaTeXFrame><orders><order><number>1001</number><shipping-address><city>Leeds</city></shipping-address>" &
            "<customer><email>a@b.c</email></customer><line-items><line-item><title>Mug</title><quantity>2</quantity><sku>M1</sku></line-item>" &
            "<line-item><title>Cap</title><quantity>1</quantity><sku>C1</sku></line-item></line-items></order></orders></AaaTeXFrame>", "XSLTNAME=Shopify")
        Common.StatusWrite("0, OK", OpenMode.Output, True, True, 3, False, False) ' Main's last step

        Assert.Equal(3, rows.Length)
        Assert.Equal("number", rows(0)(0))
        Assert.Equal({"1001", "Leeds", "a@b.c", "Mug", "2", "M1"}, {"number", "Shipcity", "email", "title", "quantity", "sku"}.Select(Function(c) Cell(rows, 1, c)))
        Assert.Equal({"1001", "Cap", "1", "C1"}, {"number", "title", "quantity", "sku"}.Select(Function(c) Cell(rows, 2, c)))
        Assert.Equal("0, OK", Status()) ' default status file: XMLPath (= ProdPath = PTH) \XMLConverterStatus.txt
    End Sub

    <Fact>
    Public Sub TextOutsideAsciiKeepsItsLetters()
        Dim rows = Convert("<?xml version=""1.0"" encoding=""UTF-8""?><orders><order><Customer_Name>Zoë Brontë</Customer_Name><Product_Details><item><Product_SKU>S1</Product_SKU></item></Product_Details></order></orders>", "XSLTNAME=BigCommerce")
        Assert.Equal("Zoë Brontë", Cell(rows, 1, "Customer_Name"))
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

    <Fact>
    Public Sub XsltFileWithoutExtensionGetsDotXslt()
        Write("mine.XSLT", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/"">" &
            "<xsl:text>sku&#x9;&#xD;&#xA;</xsl:text><xsl:for-each select=""//item""><xsl:value-of select=""Product_SKU""/><xsl:text>&#x9;&#xD;&#xA;</xsl:text></xsl:for-each></xsl:template></xsl:stylesheet>")
        Dim rows = Convert(String.Format(BigCommerceOrder, 1), "XSLTFILE=" & Dir & "mine")
        Assert.Equal(Dir & "mine.XSLT", XMLConverterM.XSLTFFn)
        Assert.Equal({"sku|", "S1|", "S2|"}, rows.Select(Function(r) String.Join("|", r)))
    End Sub

    <Fact>
    Public Sub FileNamesListsTheInputsInsteadOfFile()
        Write("a.xml", String.Format(BigCommerceOrder, "A"))
        Write("b.xml", String.Format(BigCommerceOrder, "B"))
        Write("names.txt", Dir & "a.xml" & vbCrLf & Dir & "b.xml" & vbCrLf)
        Reset()
        Assert.True(SetArgs("PTH=" & Dir, "FILENAMES=" & Dir & "names.txt", "OUTFFN=" & Dir & "out.txt", "XSLTNAME=BigCommerce"))
        Assert.Equal("", Common.ConvertFFn)
        ' Main converts each listed file to OUTFFN's name + "~_N", then merges them (inline in Main, which ends the process)
        Dim names = System.IO.File.ReadAllLines(UnixDir & "names.txt")
        For n = 0 To 1
            Dim rows = Transform(names(n), "out~_" & n & ".txt")
            Assert.Equal(3, rows.Length)
            Assert.Equal("AB"(n).ToString(), Cell(rows, 2, "Order_ID"))
        Next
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
        Assert.Equal("", XSLTs.XSLTGetIt("Volusion"))
        Dim reason = ""
        Assert.False(XMLConverterM.DoXSLT(Dir & "out.txt", XSLTs.XSLTGetIt("BigCommerce"), , , Dir & "missing.xml", reason))
        Assert.StartsWith("Do XSLT Err=53", reason)
    End Sub
End Class
