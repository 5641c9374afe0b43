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
End Class
