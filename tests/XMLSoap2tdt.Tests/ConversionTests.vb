' Each test writes a template and an input into its own temporary folder, builds the comma-joined
' command line with Args, and passes it to Convert, which runs RunBehindKeyCheck in a fresh
' AppDomain. The outcome is then read back through Rows and Status. App holds the template
' (directly or in an XMLs subfolder) and the status log, and Data holds the inputs and
' out.valbevo. These are the same folders named in arguments 1, 2 and 17. Files must be in place
' before Convert is called, and a test may call Convert more than once, because each call starts
' from clean module state.
Imports System.IO
Imports Xunit

''' <summary>
''' XMLSoap2tdt's job from behind its key check: each run sets the state Main holds once the check
''' has passed and calls DoTheConversion, which Main calls next. The module keeps its state for one
''' run a process, so each run gets an AppDomain of its own. The program splits paths on "\", so the
''' tests give backslash paths and run with MONO_IOMAP=all.
''' </summary>
Public Class ConversionTests
    Implements IDisposable

    ''' <summary>
    ''' The expected first row of the SOAP tests. The envelope and body levels do not appear, each
    ''' column is an element path joined with "|", the OrderLineItemItem element has a column of its
    ''' own before its children, and the row ends with the LorveTorEndHdr column.
    ''' </summary>
    Private Const Header As String = "Order" & vbTab & "Order|OrderID" & vbTab & "Order|City" & vbTab _
        & "Order|OrderLineItemItem" & vbTab & "Order|OrderLineItemItem|SKU" & vbTab _
        & "Order|OrderLineItemItem|Qty" & vbTab & "LorveTorEndHdr"

    ''' <summary>
    ''' xUnit builds one instance per test, so a GUID-named folder keeps tests from sharing files.
    ''' The trailing slash lets the other paths be built by plain concatenation.
    ''' </summary>
    Private ReadOnly App As String = Path.Combine(Path.GetTempPath(), "XMLSoap2tdt" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly Data As String = App & "Data/"

    ''' <summary>
    ''' Creating Data also creates App above it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Data)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the status log, the ~ copies and any numbered outputs.
        Directory.Delete(App, True)
    End Sub

    ' Arguments 0-17; argument 0 is the caller's key, of which the program takes the middle.
    Private Function Args(itemsTag As String, nodeMode As String, nodeName As String) As String
        ' Only itemsTag (argument 5), nodeMode (15) and nodeName (16) vary. Argument 3 is empty
        ' and 4 is "F", so a run reads only the one input. SeparateFiles rewrites those two by
        ' matching the text ",,F,Order".
        Return String.Join(",", "key-arg", Win(Data & "in"), Win(Data & "out"), "", "F", itemsTag, "F", "F", "q", "|",
                           "F", "F", "F", "Tmpl.XML", "", nodeMode, nodeName, Win(Data))
    End Function

    Private Shared Function Win(p As String) As String
        ' The test's own file calls keep "/" paths. Only the paths handed to the program are
        ' converted.
        Return p.Replace("/", "\")
    End Function

    Private Shared Sub Convert(cmd As String)
        ' The new domain reuses the current setup information so that it resolves the same
        ' assemblies.
        Dim d As AppDomain = AppDomain.CreateDomain("XMLSoap2tdt", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' DoCallBack takes no arguments, so the command line travels through the domain's data
            ' slot.
            d.SetData("cmd", cmd)
            d.DoCallBack(AddressOf RunBehindKeyCheck)
        Finally
            ' Unloading in Finally throws away the module's state even when the conversion throws,
            ' so the next Convert starts fresh.
            AppDomain.Unload(d)
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside the new domain, so the module fields set here belong to that domain alone.
    ''' </summary>
    Private Shared Sub RunBehindKeyCheck()
        ReDim Global.XMLSoap2tdt.XMLSoap2VALBEVO.ErrAR(0)
        ReDim Global.XMLSoap2tdt.XMLSoap2VALBEVO.ErrNoAR(0)
        ' Split keeps empty fields, so the blank arguments 3 and 14 stay in place and ArgsMax
        ' comes out as 17.
        Global.XMLSoap2tdt.XMLSoap2VALBEVO.ArgsAR = Split(CStr(AppDomain.CurrentDomain.GetData("cmd")), ",")
        Global.XMLSoap2tdt.XMLSoap2VALBEVO.ArgsMax = UBound(Global.XMLSoap2tdt.XMLSoap2VALBEVO.ArgsAR)
        Global.XMLSoap2tdt.XMLSoap2VALBEVO.ArgsPtr = 0
        Global.XMLSoap2tdt.XMLSoap2VALBEVO.ExKey = Global.XMLSoap2tdt.XMLSoap2VALBEVO.ArgsAR(0)
        Global.XMLSoap2tdt.XMLSoap2VALBEVO.DoTheConversion()
    End Sub

    ''' <summary>
    ''' Orders are joined one per line inside the body. The declaration names utf-8, which
    ''' Utf8Text_IsCleanedAndRewritten removes to reach the plain read.
    ''' </summary>
    Private Shared Function Soap(ParamArray orders() As String) As String
        Return "<?xml version='1.0' encoding='utf-8'?>" & vbCrLf & "<soap:Envelope xmlns:soap='urn:s'><soap:Body>" _
            & String.Join(vbCrLf, orders) & "</soap:Body></soap:Envelope>"
    End Function

    ' An order under prefix p, with one OrderLineItemItem for each "SKU:Qty".
    Private Shared Function Order(p As String, id As String, city As String, ParamArray items() As String) As String
        ' Each order declares its own prefix and namespace, so orders under q0 and q1 show that
        ' the prefix does not reach the column names. For example, Order("q0", "1001", "Koln",
        ' "A1:2") yields one OrderLineItemItem with SKU A1 and Qty 2.
        Dim s As String = $"<{p}:Order xmlns:{p}='urn:o'><{p}:OrderID>{id}</{p}:OrderID><{p}:City>{city}</{p}:City>"
        For Each it As String In items
            Dim v() As String = it.Split(":"c)
            s &= $"<{p}:OrderLineItemItem><{p}:SKU>{v(0)}</{p}:SKU><{p}:Qty>{v(1)}</{p}:Qty></{p}:OrderLineItemItem>"
        Next
        Return s & $"</{p}:Order>"
    End Function

    Private Function Rows() As String()
        ' Trailing tabs are trimmed, so expected rows need not spell out empty columns at the end.
        Return File.ReadAllLines(Data & "out.valbevo").Select(Function(r) r.TrimEnd(ChrW(9))).ToArray()
    End Function

    Private Function Status() As String
        ' The log sits in App, one level above Data. Trim drops the line ending.
        Return File.ReadAllText(App & "XMLSoap2tdtout.log").Trim()
    End Function

    Private Function Row(ParamArray cols() As String) As String
        ' The leading tab stands for the empty first column under the root element.
        Return vbTab & String.Join(vbTab, cols)
    End Function

    <Fact>
    Public Sub Job_SoapOrdersBecomeOneRowPerLineItem()
        ' XMLs is the first place the template is looked for.
        Directory.CreateDirectory(App & "XMLs")
        File.WriteAllText(App & "XMLs/Tmpl.XML", Soap(Order("q0", "T", "T", "T:T")))
        File.WriteAllText(Data & "in.xml", Soap(Order("q0", "1001", "Köln", "A1:2", "A2:1"), Order("q1", "1002", "Paris", "B1:5")))

        Convert(Args("OrderLineItemItem", "F", ""))

        ' Köln comes out as Koln because a utf-8 input is cleaned before it is read. The empty
        ' third column belongs to OrderLineItemItem itself.
        Assert.Equal({Header, Row("1001", "Koln", "", "A1", "2"), Row("1001", "Koln", "", "A2", "1"),
                      Row("1002", "Paris", "", "B1", "5")}, Rows())
        Assert.Equal("0,OK", Status())
    End Sub

    <Fact>
    Public Sub EmptySoapHeader_LeavesTheOrdersAsTheyAre()
        File.WriteAllText(App & "Tmpl.XML", Soap(Order("q0", "T", "T", "T:T")))
        ' An empty soap:Header placed before the body must give the same rows as an input without
        ' it.
        File.WriteAllText(Data & "in.xml", Soap(Order("q0", "1001", "Koln", "A1:2")).Replace("<soap:Body>", "<soap:Header/><soap:Body>"))

        Convert(Args("OrderLineItemItem", "F", ""))

        Assert.Equal({Header, Row("1001", "Koln", "", "A1", "2")}, Rows())
        Assert.Equal("0,OK", Status())
    End Sub

    <Fact>
    Public Sub OrdersSplitByOrderNodeName_LaterOrdersKeepTheTemplateColumns()
        Const Tmpl As String = "<?xml version='1.0'?><Orders><Order><OrderID>T</OrderID><City>T</City><Item><SKU>T</SKU><Qty>T</Qty></Item></Order></Orders>"
        File.WriteAllText(App & "Tmpl.XML", Tmpl)
        File.WriteAllText(Data & "in.xml", "<?xml version='1.0'?><Orders>" _
            & "<Order><OrderID>1</OrderID><City>Rome</City><Item><SKU>A</SKU><Qty>2</Qty></Item><Item><SKU>B</SKU><Qty>3</Qty></Item></Order>" _
            & "<Order><OrderID>2</OrderID><City>Oslo</City><Item><SKU>C</SKU><Qty>4</Qty></Item></Order></Orders>")

        ' Item is the line-item tag, and the input is cut into orders at each Order element.
        Convert(Args("Item", "T", "Order"))

        Dim r() As String = Rows()
        Assert.Equal("Orders" & vbTab & "Orders|Order" & vbTab & "Orders|Order|OrderID", String.Join(vbTab, r(0).Split(ChrW(9)).Take(3)))
        ' The data rows are taken from the end of the output. Each row starts with two empty
        ' columns, for Orders and Order.
        Assert.Equal({Row("", "1", "Rome", "", "A", "2"), Row("", "1", "Rome", "", "B", "3"), Row("", "2", "Oslo", "", "C", "4")},
                     r.Skip(r.Length - 3))
        ' None of the template's placeholder T values may reach any row.
        Assert.DoesNotContain(r, Function(x) x.Split(ChrW(9)).Contains("T"))
        Assert.Equal("0,OK", Status())
    End Sub

    <Fact>
    Public Sub Template_ComesFromProdPathXMLs_ElseFromProdPath()
        Directory.CreateDirectory(App & "XMLs")
        File.WriteAllText(App & "XMLs/Tmpl.XML", Soap(Order("q0", "T", "T", "T:T")))
        ' The second template has a different shape (Sale), so the header shows which template was
        ' used.
        File.WriteAllText(App & "Tmpl.XML", Soap("<q0:Sale xmlns:q0='urn:o'><q0:OrderLineItemItem><q0:SKU>T</q0:SKU></q0:OrderLineItemItem></q0:Sale>"))
        File.WriteAllText(Data & "in.xml", Soap(Order("q0", "7", "Lyon", "C3:1")))

        Convert(Args("OrderLineItemItem", "F", ""))
        Assert.Equal(Header, Rows()(0))

        ' With XMLs gone, the Sale template in App supplies the header.
        Directory.Delete(App & "XMLs", True)
        Convert(Args("OrderLineItemItem", "F", ""))
        Assert.Equal("Sale" & vbTab & "Sale|OrderLineItemItem" & vbTab & "Sale|OrderLineItemItem|SKU" & vbTab & "LorveTorEndHdr", Rows()(0))
    End Sub

    <Fact>
    Public Sub Utf8Text_IsCleanedAndRewritten_WithTheOriginalKeptAsTilde()
        File.WriteAllText(App & "Tmpl.XML", Soap(Order("q0", "T", "T", "T:T")))
        Dim original As String = Soap(Order("q0", "5", "Zürich", "D4:1"))
        File.WriteAllText(Data & "in.xml", original)

        Convert(Args("OrderLineItemItem", "F", ""))

        Assert.Equal(Row("5", "Zurich", "", "D4", "1"), Rows()(1))
        ' The untouched input is kept as ~in.xml. in.xml is rewritten without line breaks and with
        ' ü made plain.
        Assert.Equal(original, File.ReadAllText(Data & "~in.xml"))
        Assert.Equal(original.Replace(vbCrLf, "").Replace("ü", "u"), File.ReadAllText(Data & "in.xml"))

        ' Without "UTF-8" in the text the file is read as it stands.
        Dim plain As String = original.Replace(" encoding='utf-8'", "")
        ' ~in.xml is removed so the final check can show that a run without utf-8 makes no copy.
        File.Delete(Data & "~in.xml")
        File.WriteAllText(Data & "in.xml", plain)
        Convert(Args("OrderLineItemItem", "F", ""))
        Assert.Equal(Row("5", "Zürich", "", "D4", "1"), Rows()(1))
        Assert.Equal(plain, File.ReadAllText(Data & "in.xml"))
        Assert.False(File.Exists(Data & "~in.xml"))
    End Sub

    <Fact>
    Public Sub MissingInput_GivesStatus8AndNoOutput()
        ' No in.xml is written, so the status names the full backslash path and no output file
        ' appears.
        Convert(Args("OrderLineItemItem", "F", ""))

        Assert.Equal("8, Not Found " & Win(Data) & "in.xml", Status())
        Assert.False(File.Exists(Data & "out.valbevo"))
    End Sub

    ' Separate files (arguments 3-4): each input of the names file gets its own output, the later ones numbered.
    <Fact>
    Public Sub SeparateFiles_EachListedInputGetsItsOwnOutput()
        File.WriteAllText(App & "Tmpl.XML", Soap(Order("q0", "T", "T", "T:T")))
        File.WriteAllText(Data & "in.xml", Soap(Order("q0", "1001", "Paris", "A1:2")))
        File.WriteAllText(Data & "b.xml", Soap(Order("q0", "2001", "Rome", "B1:5")))
        File.WriteAllText(Data & "c.xml", Soap(Order("q0", "3001", "Oslo", "C1:1")))
        File.WriteAllText(Data & "names.txt", String.Join(vbCrLf, Win(Data & "in.xml"), Win(Data & "b.xml"), Win(Data & "c.xml")))

        ' Argument 3 becomes the names file and argument 4 becomes T. The first listed input
        ' writes out.valbevo, the second out1.valbevo and the third out2.valbevo.
        Convert(Args("OrderLineItemItem", "F", "").Replace(",,F,Order", "," & Win(Data & "names.txt") & ",T,Order"))

        Assert.Equal(Row("1001", "Paris", "", "A1", "2"), Rows()(1))
        Assert.Equal(Row("2001", "Rome", "", "B1", "5"), File.ReadAllLines(Data & "out1.valbevo")(1).TrimEnd(ChrW(9)))
        Assert.Equal(Row("3001", "Oslo", "", "C1", "1"), File.ReadAllLines(Data & "out2.valbevo")(1).TrimEnd(ChrW(9)))
        Assert.Equal("0,OK", Status())
    End Sub

End Class
