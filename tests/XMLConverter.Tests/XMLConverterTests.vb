Imports Xunit

' Job 3 of issue 2, begun behind the launch-code check in GetArgs: each test sets the
' module state through SetArgs (as Main does after the check) and calls the routines
' Main calls: XSLTHouseKeeper, XSLTGetIt, DoXSLT, StatusWrite.
Public Class XMLConverterTests
    Private Shared ReadOnly UnixDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "XMLConverter.Tests") & "/"
    Private Shared ReadOnly Dir As String = UnixDir.Replace("/", "\") ' the program splits paths on \ (MONO_IOMAP=all)

    Shared Sub New()
        System.IO.Directory.CreateDirectory(UnixDir)
    End Sub

    Private Shared Sub Write(name As String, text As String)
        System.IO.File.WriteAllText(UnixDir & name, text)
    End Sub

    ' Main after the check: SetArgs(ArgsAR, ArgsCnt), where ArgsAR(0) held the launch code and is blanked
    Private Shared Function SetArgs(ParamArray args() As String) As Boolean
        Common.ConvertFFn = "" : Common.NamesFFn = "" : Common.OutFFn = "" : Common.XSLTName = ""
        Common.StatusFFn = "" : Common.XMLPath = "" : Common.ProdPath = "" : Common.Pth = ""
        XMLConverterM.XSLTFFn = ""
        Dim a = New String() {""}.Concat(args).ToArray()
        Dim m = GetType(XMLConverterM).GetMethod("SetArgs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Return m.Invoke(Nothing, New Object() {a, CShort(a.Length - 1)})
    End Function

    ' the stylesheet Main takes for XSLTNAME, converting FILE to OUTFFN
    Private Shared Function Convert(xsltName As String, xml As String) As String()()
        Write("in.xml", xml)
        Assert.True(SetArgs("PTH=" & Dir, "FILE=" & Dir & "in.xml", "OUTFFN=" & Dir & "out.txt", "XSLTNAME=" & xsltName))
        Assert.True(XSLTs.XSLTHouseKeeper())
        Dim reason = ""
        Assert.True(XMLConverterM.DoXSLT(Common.OutFFn, XSLTs.XSLTGetIt(Common.XSLTName), , XMLConverterM.XSLTFFn, Common.ConvertFFn, reason), reason)
        Return Rows("out.txt")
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

    <Fact>
    Public Sub ShopifyOrderBecomesOneRowPerLineItemAndStatusOK()
        Dim rows = Convert("Shopify", "<AaaTeXFrame><orders><order><number>1001</number><shipping-address><city>Leeds</city></shipping-address>" &
            "<customer><email>a@b.c</email></customer><line-items><line-item><title>Mug</title><quantity>2</quantity><sku>M1</sku></line-item>" &
            "<line-item><title>Cap</title><quantity>1</quantity><sku>C1</sku></line-item></line-items></order></orders></AaaTeXFrame>")
        Common.StatusWrite("0, OK", OpenMode.Output, True, True, 3, False, False) ' Main's last step

        Assert.Equal(3, rows.Length)
        Assert.Equal("number", rows(0)(0))
        Assert.Equal({"1001", "Leeds", "a@b.c", "Mug", "2", "M1"}, {"number", "Shipcity", "email", "title", "quantity", "sku"}.Select(Function(c) Cell(rows, 1, c)))
        Assert.Equal({"1001", "Cap", "1", "C1"}, {"number", "title", "quantity", "sku"}.Select(Function(c) Cell(rows, 2, c)))
        Assert.Equal("0, OK", Status()) ' default status file: XMLPath (= ProdPath = PTH) \XMLConverterStatus.txt
    End Sub

    <Fact>
    Public Sub TextOutsideAsciiKeepsItsLetters()
        Dim rows = Convert("BigCommerce", "<?xml version=""1.0"" encoding=""UTF-8""?><orders><order><Customer_Name>Zoë Brontë</Customer_Name><Product_Details><item><Product_SKU>S1</Product_SKU></item></Product_Details></order></orders>")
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
        Dim rows = Convert(name, xml)
        Assert.Equal(2, rows.Length)
        Assert.Equal(orderValue, Cell(rows, 1, orderLabel))
        Assert.Equal(itemValue, Cell(rows, 1, itemLabel))
    End Sub
End Class
