Imports Xunit
Imports N = XMLSoap2TDTNP.XMLSoap2TDTNP
Imports D3 = XMLSoap2VALBEVO3D.XMLSoap2VALBEVO3D

' The conversion, begun behind the key check in Main: SetArgs sets the module state that Main sets from
' the arguments after the check (most of it in 009's module, which 010 shares) and DoTheFiles, the
' rest of Main, follows. The program runs once a process (Static locals, End on errors), so each
' run is the child process Child, this assembly run by mono. Paths are split on \ (MONO_IOMAP=all).
Public Class XMLSoap2VALBEVO3DTests
    Private Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "XMLSoap2VALBEVO3DTests" & Process.GetCurrentProcess().Id)

    Private Const Template As String = "<GetOrdersResponse><Order><OrderID>1</OrderID><City>T</City>" &
        "<CheckoutQuestions><Question><Question>Q</Question><Answer>A</Answer></Question></CheckoutQuestions>" &
        "<Items><OrderLineItemItem><SKU>T</SKU><Qty>1</Qty></OrderLineItemItem></Items></Order></GetOrdersResponse>"
    Private Const Orders As String = "<Order><OrderID>1001</OrderID><City>Leeds</City>" & vbCrLf &
        "<CheckoutQuestions><Question><Question>Gift</Question><Answer>Yes</Answer></Question>" &
        "<Question><Question>Note</Question><Answer>Hi</Answer></Question></CheckoutQuestions>" & vbCrLf &
        "<Items><OrderLineItemItem><SKU>A1</SKU><Qty>2</Qty></OrderLineItemItem>" & vbCrLf &
        "<OrderLineItemItem><SKU>B2</SKU><Qty>1</Qty></OrderLineItemItem></Items></Order>" & vbCrLf &
        "<Order><OrderID>1002</OrderID><City>York</City>" & vbCrLf &
        "<CheckoutQuestions><Question><Question>Wrap</Question><Answer>No</Answer></Question>" & vbCrLf & "  </CheckoutQuestions>" & vbCrLf &
        "<Items><OrderLineItemItem><SKU>C3</SKU><Qty>5</Qty></OrderLineItemItem></Items></Order>"

    ' Main after the check, for key,<dir>\Data\orders,<dir>\Data\out,,F,,,,,,,F,,t.xml,,T,<nodeName>,,
    ' CheckoutQuestions,,<sets>,4, on the two Orders repeated copies times, copy i's
    ' OrderIDs beginning with i, each order (and the template) with fields more elements F1..F<fields>
    ' after City. Returns the Data folder.
    Friend Shared Function SetArgs(dir As String, nodeName As String, copies As Integer, Optional sets As Short = 2, Optional fields As Integer = 0) As String
        Dim data = IO.Path.Combine(dir, "Data") & "/"
        IO.Directory.CreateDirectory(data)
        Dim more = "</City>" & String.Concat(Enumerable.Range(1, fields).Select(Function(f) $"<F{f}>{f}</F{f}>"))
        IO.File.WriteAllText(data & "t.xml", Template.Replace("</City>", more))
        IO.File.WriteAllText(data & "orders.xml", "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<GetOrdersResponse>" & vbCrLf &
                              String.Join(vbCrLf, Enumerable.Range(1, copies).Select(Function(i) Orders.Replace("<OrderID>1", "<OrderID>" & i).Replace("</City>", more))) & "</GetOrdersResponse>")
        N.Pth = data.Replace("/", "\") : N.PthNotData = (dir & "/").Replace("/", "\")
        N.InFFNNoExt = N.Pth & "orders" : N.InFnNoExt = "orders" : N.OutFnNoExt = "out" : N.InFFnFFns = ""
        N.ReportErr = False : N.StopOnErr = False : N.DoEachFileSeparatelyBol = False
        N.DontUseTheseTagsForLookupAR = Split(N.DontUseTheseTagsForLookup, ";")
        N.DontUsePrefixBol = True : N.OrderNodeName = nodeName
        N.ExtraTag = "CheckoutQuestions" : N.ExtraTagSets = sets : N.ExtraTagTags = 4
        N.TemplateName = "t.xml" : N.TemplateFFn = N.Pth & "t.xml"
        N.StatusFFn = N.PthNotData & "XMLSoap2VALBEVO3D" & N.OutFnNoExt & ".log"
        ReDim N.ErrAR(0)
        Return data
    End Function

    Private Shared Function Rows(data As String) As String()()
        Dim text = IO.File.ReadAllText(IO.Path.Combine(data, "out.valbevo"))
        Return text.Substring(0, text.Length - 2).Split(New String() {vbCrLf}, StringSplitOptions.None).Select(Function(r) r.Split(ChrW(9))).ToArray()
    End Function

    ' a run of key,<dir>\Data\orders,... in its own process; gives the status line
    Private Shared Function Run(dir As String, nodeName As String, Optional copies As Integer = 1, Optional sets As Short = 2, Optional fields As Integer = 0) As String
        Dim self = New Uri(GetType(Child).Assembly.CodeBase).LocalPath
        Dim p = Process.Start(New ProcessStartInfo("mono", $"""{self}"" ""{dir}"" {copies} {sets} {fields} {nodeName}") With {.UseShellExecute = False})
        Assert.True(p.WaitForExit(60000))
        Return IO.File.ReadAllText(IO.Path.Combine(dir, "XMLSoap2VALBEVO3Dout.log")).TrimEnd()
    End Function

    ' Each order's extra block is kept by its OrderID, so each order's rows carry its own answers.
    <Fact>
    Public Sub EachOrderCarriesItsOwnExtraColumns()
        Dim dir = IO.Path.Combine(Root, "job")
        Assert.Equal("0,OK", Run(dir, "Order"))
        Dim r = Rows(IO.Path.Combine(dir, "Data"))

        Assert.Equal(4, r.Length)
        Dim h = r(0).ToList()
        Dim q = "CheckoutQuestions!Question!Question!", a = "CheckoutQuestions!!Question!Answer!"
        Dim cols = {h.IndexOf("GetOrdersResponse|Order|OrderID"), h.IndexOf(q), h.IndexOf(a), h.LastIndexOf(q), h.LastIndexOf(a), h.IndexOf("GetOrdersResponse|Order|Items|OrderLineItemItem|SKU")}
        Assert.Equal({2, 8, 9, 12, 13, 16}, cols) ' 2 sets of 4 extra columns in front of the item
        Assert.Equal({"1001", "Gift", "Yes", "Note", "Hi", "A1"}, cols.Select(Function(c) r(1)(c)))
        Assert.Equal({"1001", "Gift", "Yes", "Note", "Hi", "B2"}, cols.Select(Function(c) r(2)(c)))
        Assert.Equal({"1002", "Wrap", "No", "", "", "C3"}, cols.Select(Function(c) r(3)(c)))
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "Data", "orders.xml_x2.xml")))
    End Sub

    ' The leftover _x2 files beside the inputs are deleted before the next run writes them anew.
    <Fact>
    Public Sub SecondRunInTheSameDataFolder()
        Dim dir = IO.Path.Combine(Root, "again")
        Assert.Equal("0,OK", Run(dir, "Order"))
        Assert.Equal("0,OK", Run(dir, "Order"))
        Assert.Equal({"1002", "York", "Wrap", "No", "C3"}, Rows(IO.Path.Combine(dir, "Data"))(3).Where(Function(c) c <> "").Take(5))
    End Sub

    ' An input over 32,767 characters: the orders' character positions still fit.
    <Fact>
    Public Sub LargeInputGivesOneRowPerLineItem()
        Dim dir = IO.Path.Combine(Root, "large")
        Assert.Equal("0,OK", Run(dir, "Order", 60))
        Assert.True(New IO.FileInfo(IO.Path.Combine(dir, "Data", "orders.xml")).Length > 32767)
        Assert.Equal(1 + 60 * 3, Rows(IO.Path.Combine(dir, "Data")).Length)
    End Sub

    ' With 0 extra sets (the sets argument left blank) the extra string is empty: header and rows
    ' are written as they are, without extra columns.
    <Fact>
    Public Sub NoExtraSetsKeepsEachRow()
        Dim dir = IO.Path.Combine(Root, "nosets")
        Assert.Equal("0,OK", Run(dir, "Order", sets:=0))
        Dim r = Rows(IO.Path.Combine(dir, "Data"))
        Assert.Equal(4, r.Length)
        Dim sku = Array.IndexOf(r(0), "GetOrdersResponse|Order|Items|OrderLineItemItem|SKU")
        Assert.Equal({"GetOrdersResponse|Order|OrderID", "GetOrdersResponse|Order|City"}, r(0).Skip(2).Take(2))
        Assert.Equal({"1001 Leeds A1", "1001 Leeds B2", "1002 York C3"}, r.Skip(1).Select(Function(x) $"{x(2)} {x(3)} {x(sku)}"))
    End Sub

    ' A template and orders of over 201 columns, more than the header array TagsFnAR starts with:
    ' each row is written.
    <Fact>
    Public Sub OrdersWiderThanTheTemplate()
        Dim dir = IO.Path.Combine(Root, "wide")
        Assert.Equal("0,OK", Run(dir, "Order", fields:=210))
        Dim r = Rows(IO.Path.Combine(dir, "Data"))
        Assert.Equal(4, r.Length)
        Dim f210 = Array.IndexOf(r(0), "GetOrdersResponse|Order|F210")
        Assert.True(f210 > 201)
        Assert.Equal({"1001 210", "1001 210", "1002 210"}, r.Skip(1).Select(Function(x) $"{x(2)} {x(f210)}"))
    End Sub

    ' Extra-tag mode cuts the orders at <OrderNodeName>: without one it ends with status 16.
    <Fact>
    Public Sub ExtraTagWithoutOrderNodeNameGivesStatus16()
        Assert.Equal("16,Bad XML, End Of Header not found", Run(IO.Path.Combine(Root, "nonode"), ""))
    End Sub
End Class

' The child process of each test: one run in the folder args(0) on args(1) copies with args(2) extra
' sets, args(3) more fields and OrderNodeName args(4).
Module Child
    Sub Main(args() As String)
        XMLSoap2VALBEVO3DTests.SetArgs(args(0), If(args.Length > 4, args(4), ""), CInt(args(1)), CShort(args(2)), CInt(args(3)))
        D3.DoTheFiles()
    End Sub
End Module
