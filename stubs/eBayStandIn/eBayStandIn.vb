' Stand-in for the eBay Trading API (https://api.ebay.com/ws/api.dll) that 007_eBayServices posts to.
' It is not eBay: a small HttpListener server on 127.0.0.1 that reads sales from an XML data file at
' start and answers GetSellingManagerSoldListings, GetSellingManagerSaleRecord, GetItemTransactions,
' GetOrders and CompleteSale in the urn:ebay:apis:eBLBaseComponents namespace. CompleteSale records
' the shipment in the sale and writes the data file back. Sales that share an OrderID are one combined
' order: one sale record holding a transaction per sale. GetItemTransactions, as eBay does, can no
' longer read an item sold more than 90 days ago.
' Start: mono eBayStandIn.exe <sales.xml> <token> [port, default 18007]
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Module StandInMain
    Sub Main(ByVal args() As String)
        Dim Port As Integer = If(args.Length > 2, CInt(args(2)), 18007)
        Call New StandIn(args(0), args(1), Port).Start()
        Console.WriteLine("eBay stand-in on http://127.0.0.1:" & Port & "/ws/api.dll")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

Public Class StandIn
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Data As New XmlDocument
    Private ReadOnly DataFile As String, Token As String

    Public Sub New(ByVal pDataFile As String, ByVal pToken As String, Optional ByVal pPort As Integer = 18007)
        DataFile = pDataFile : Token = pToken
        Data.Load(DataFile)
        Listener.Prefixes.Add("http://127.0.0.1:" & pPort & "/")
    End Sub

    Public Sub Start()
        Listener.Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        Do While Listener.IsListening
            Dim Ctx As HttpListenerContext
            Try
                Ctx = Listener.GetContext()
            Catch
                Exit Do
            End Try
            Dim Req As New XmlDocument, Body As String
            Dim CallName As String = Ctx.Request.Headers("X-EBAY-API-CALL-NAME")
            Try
                Req.Load(Ctx.Request.InputStream)
                Body = Answer(CallName, Req)
            Catch ex As Exception
                Body = Failure("The request could not be read: " & ex.Message)
            End Try
            Dim Bytes() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?><" & CallName & "Response xmlns=""urn:ebay:apis:eBLBaseComponents""><Timestamp>" & Now8601() & "</Timestamp>" & Body & "<Version>631</Version></" & CallName & "Response>")
            Ctx.Response.ContentType = "text/xml; charset=utf-8"
            Ctx.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal CallName As String, ByVal Req As XmlDocument) As String
        If Req.DocumentElement.LocalName <> CallName & "Request" Then Return Failure("The call " & CallName & " does not fit the request " & Req.DocumentElement.LocalName & ".")
        If V(Req, "eBayAuthToken") <> Token Then Return Failure("The auth token is invalid.")
        Dim Found As New List(Of XmlElement), Xml As New StringBuilder
        For Each Sale As XmlElement In Data.DocumentElement.SelectNodes("Sale")
            If Matches(CallName, Req, Sale) Then Found.Add(Sale)
        Next
        Select Case CallName
            Case "GetSellingManagerSoldListings"
                For Each F As XmlNode In Req.GetElementsByTagName("Filter")
                    If Array.IndexOf({"PaidShipped", "PaidNotShipped", "Shipped", "Unshipped"}, F.InnerText) < 0 Then Return Failure("The filter " & F.InnerText & " is not valid.")
                    Found.RemoveAll(Function(Sale) Not Passes(F.InnerText, Sale))
                Next
                For Each Rec In Page(Req, Found.GroupBy(AddressOf OrderOf).ToList(), 200, "", Xml)
                    Xml.Append("<SaleRecord>" & String.Concat(Rec.Select(AddressOf Trans)) & Copy(Rec.First, "CreationTime", "BuyerID") & "</SaleRecord>")
                Next
            Case "GetSellingManagerSaleRecord"
                If Found.Count = 0 Then Return Failure("Item " & V(Req, "ItemID") & " transaction " & V(Req, "TransactionID") & " was not found.")
                Xml.Append(SoldOrder(Data.DocumentElement.SelectNodes("Sale").Cast(Of XmlElement).Where(Function(Sale) OrderOf(Sale) = OrderOf(Found(0))).ToList()))
            Case "CompleteSale"
                If Found.Count = 0 Then Return Failure("Item " & V(Req, "ItemID") & " transaction " & V(Req, "TransactionID") & " was not found.")
                For Each N In {"ShipmentTrackingNumber", "ShippingCarrierUsed", "ShippedTime"}
                    Dim E As XmlElement = If(Found(0)(N), Found(0).AppendChild(Data.CreateElement(N)))
                    E.InnerText = If(N = "ShippedTime" AndAlso V(Req, N) = "", Now8601(), V(Req, N))
                Next
                Data.Save(DataFile)
                Console.WriteLine("CompleteSale " & V(Req, "ItemID") & " " & V(Req, "TransactionID") & " shipped " & V(Req, "ShippingCarrierUsed") & " " & V(Req, "ShipmentTrackingNumber"))
            Case "GetItemTransactions"
                If Found.Count = 0 Then Return Failure("Item " & V(Req, "ItemID") & " was not found.")
                If UtcDate(V(Found(0), "CreationTime")) < DateTime.UtcNow.AddDays(-90) Then Return Failure("This item cannot be accessed because the listing has been deleted, is a Half.com listing, or you are not the seller.")
                Xml.Append("<Item>" & Copy(Found(0), "ItemID") & "<SKU>" & V(Found(0), "CustomLabel") & "</SKU><Title>" & Esc(V(Found(0), "ItemTitle")) & "</Title><ShippingDetails>" & Copy(Found(0), "SalesTax") & "</ShippingDetails></Item>")
                Dim Txs As List(Of XmlElement) = Page(Req, Found, 100, "HasMoreTransactions", Xml)
                Xml.Append("<TransactionArray>")
                For Each Sale In Txs
                    Xml.Append("<Transaction>" & Tx(Sale) & Copy(Sale, "PaidTime", "ShippedTime") & "</Transaction>")
                Next
                Xml.Append("</TransactionArray>")
            Case "GetOrders"
                Dim Orders As List(Of XmlElement) = Page(Req, Found, 100, "HasMoreOrders", Xml)
                Xml.Append("<OrderArray>")
                For Each Sale In Orders
                    ' Here GetOrders gives one Order for each sale, with the OrderID built from
                    ' ItemID and TransactionID even when sales share an OrderID, whereas eBay
                    ' returns a combined order as one Order holding all of its transactions.
                    Xml.Append("<Order><OrderID>" & V(Sale, "ItemID") & "-" & V(Sale, "TransactionID") & "</OrderID><OrderStatus>" & If(V(Sale, "ShippedTime") = "", "Active", "Completed") & "</OrderStatus>" &
                        Amount("Subtotal", Subtotal(Sale)) & Amount("Total", Total(Sale)) & Copy(Sale, "CreationTime").Replace("CreationTime>", "CreatedTime>") & Copy(Sale, "PaidTime", "ShippedTime", "ShippingAddress") &
                        "<ShippingServiceSelected>" & Copy(Sale, "ShippingService", "ShippingServiceCost") & "</ShippingServiceSelected><BuyerUserID>" & V(Sale, "BuyerID") & "</BuyerUserID>" &
                        "<TransactionArray><Transaction><Item>" & Copy(Sale, "ItemID") & "<SKU>" & V(Sale, "CustomLabel") & "</SKU><Title>" & Esc(V(Sale, "ItemTitle")) & "</Title></Item>" & Tx(Sale) & "</Transaction></TransactionArray></Order>")
                Next
                Xml.Append("</OrderArray>")
            Case Else
                Return Failure("The call " & CallName & " is not served here.")
        End Select
        Return "<Ack>Success</Ack>" & Xml.ToString
    End Function

    ' Which sales a call is about: the date range (and order status), else the item and transaction.
    Private Function Matches(ByVal CallName As String, ByVal Req As XmlDocument, ByVal Sale As XmlElement) As Boolean
        Select Case CallName
            Case "GetSellingManagerSoldListings"
                Return InRange(Sale, V(Req, "TimeFrom"), V(Req, "TimeTo"))
            Case "GetOrders"
                Dim St As String = V(Req, "OrderStatus")
                Return InRange(Sale, V(Req, "CreateTimeFrom"), V(Req, "CreateTimeTo")) AndAlso (St = "" OrElse St = "All" OrElse St = If(V(Sale, "ShippedTime") = "", "Active", "Completed"))
            Case Else
                Return V(Sale, "ItemID") = V(Req, "ItemID") AndAlso (V(Req, "TransactionID") = "" OrElse V(Sale, "TransactionID") = V(Req, "TransactionID"))
        End Select
    End Function

    Private Shared Function Passes(ByVal Filter As String, ByVal Sale As XmlElement) As Boolean
        Dim Paid As Boolean = V(Sale, "PaidTime") <> "", Shipped As Boolean = V(Sale, "ShippedTime") <> ""
        Select Case Filter
            Case "PaidShipped" : Return Paid AndAlso Shipped
            Case "PaidNotShipped" : Return Paid AndAlso Not Shipped
            Case "Shipped" : Return Shipped
            Case Else : Return Not Shipped
        End Select
    End Function

    Private Shared Function InRange(ByVal Sale As XmlElement, ByVal pFrom As String, ByVal pTo As String) As Boolean
        Dim D As DateTime = UtcDate(V(Sale, "CreationTime"))
        Return (pFrom = "" OrElse D >= UtcDate(pFrom)) AndAlso (pTo = "" OrElse D <= UtcDate(pTo))
    End Function

    ' Appends PaginationResult (and HasMore... when named) and returns the entries (sales or sale records) of the page asked for.
    Private Shared Function Page(Of T)(ByVal Req As XmlDocument, ByVal Found As List(Of T), ByVal DefaultPer As Integer, ByVal HasMore As String, ByVal Xml As StringBuilder) As List(Of T)
        Dim Per As Integer = If(V(Req, "EntriesPerPage") = "", DefaultPer, CInt(V(Req, "EntriesPerPage")))
        Dim No As Integer = If(V(Req, "PageNumber") = "", 1, CInt(V(Req, "PageNumber")))
        Dim Pages As Integer = (Found.Count + Per - 1) \ Per
        Xml.Append("<PaginationResult><TotalNumberOfPages>" & Pages & "</TotalNumberOfPages><TotalNumberOfEntries>" & Found.Count & "</TotalNumberOfEntries></PaginationResult>")
        If HasMore <> "" Then Xml.Append("<" & HasMore & ">" & (No < Pages).ToString.ToLower & "</" & HasMore & "><PageNumber>" & No & "</PageNumber>")
        Return Found.Skip((No - 1) * Per).Take(Per).ToList()
    End Function

    Private Shared Function Trans(ByVal Sale As XmlElement) As String
        Return "<SellingManagerSoldTransaction>" & Copy(Sale, "TransactionID", "SaleRecordID", "ItemID", "QuantitySold", "ItemPrice", "ItemTitle", "CustomLabel") & "</SellingManagerSoldTransaction>"
    End Function

    Private Shared Function Tx(ByVal Sale As XmlElement) As String
        Return "<Buyer><Email>" & V(Sale, "BuyerEmail") & "</Email><UserID>" & V(Sale, "BuyerID") & "</UserID></Buyer>" & Copy(Sale, "CreationTime").Replace("CreationTime>", "CreatedDate>") &
            Copy(Sale, "QuantitySold").Replace("QuantitySold>", "QuantityPurchased>") & Copy(Sale, "TransactionID") & Copy(Sale, "ItemPrice").Replace("ItemPrice", "TransactionPrice")
    End Function

    ' The order's address, shipping, status and buyer come from its first sale.
    Private Shared Function SoldOrder(ByVal Sales As List(Of XmlElement)) As String
        Dim Sale As XmlElement = Sales(0)
        Return "<SellingManagerSoldOrder>" & String.Concat(Sales.Select(AddressOf Trans)) & Copy(Sale, "ShippingAddress") & "<ShippingDetails><ShippingServiceOptions>" & Copy(Sale, "ShippingService", "ShippingServiceCost") & "</ShippingServiceOptions></ShippingDetails>" &
            Amount("SubtotalAmount", Sales.Sum(Function(S) Subtotal(S))) & Amount("TotalAmount", Sales.Sum(Function(S) Total(S))) & Amount("AdjustmentAmount", 0) &
            "<OrderStatus><CheckoutStatus>" & If(V(Sale, "PaidTime") = "", "CheckoutIncomplete", "CheckoutComplete") & "</CheckoutStatus>" & Copy(Sale, "PaymentMethodUsed") & "<PaymentHoldStatus>None</PaymentHoldStatus>" & Copy(Sale, "PaidTime", "ShippedTime") & "</OrderStatus>" &
            Copy(Sale, "CreationTime", "EmailsSent", "BuyerID", "BuyerEmail") & "</SellingManagerSoldOrder>"
    End Function

    Private Shared Function OrderOf(ByVal Sale As XmlElement) As String
        Return If(V(Sale, "OrderID") = "", V(Sale, "ItemID") & "-" & V(Sale, "TransactionID"), V(Sale, "OrderID"))
    End Function

    Private Shared Function Subtotal(ByVal Sale As XmlElement) As Decimal
        Return Num(V(Sale, "ItemPrice")) * Num(V(Sale, "QuantitySold"))
    End Function

    Private Shared Function Total(ByVal Sale As XmlElement) As Decimal
        Return Subtotal(Sale) + Num(V(Sale, "ShippingServiceCost")) + Num(V(Sale, "SalesTaxAmount"))
    End Function

    Private Shared Function Amount(ByVal Name As String, ByVal D As Decimal) As String
        ' Every amount is tagged USD here, whereas eBay tags an amount with the currency of its
        ' listing or site.
        Return "<" & Name & " currencyID=""USD"">" & D.ToString("0.00", CultureInfo.InvariantCulture) & "</" & Name & ">"
    End Function

    Private Shared Function Failure(ByVal Message As String) As String
        ' Every failure carries error code 10007 and RequestError here, whereas eBay sends a code
        ' and classification that depend on the error, such as a code of its own for an invalid
        ' token.
        Return "<Ack>Failure</Ack><Errors><ShortMessage>" & Esc(Message) & "</ShortMessage><LongMessage>" & Esc(Message) & "</LongMessage><ErrorCode>10007</ErrorCode><SeverityCode>Error</SeverityCode><ErrorClassification>RequestError</ErrorClassification></Errors>"
    End Function

    ' The copies of the named children of a sale, in the order named.
    Private Shared Function Copy(ByVal Sale As XmlElement, ParamArray Names() As String) As String
        Return String.Concat(Names.Select(Function(N) If(Sale(N) Is Nothing, "", Sale(N).OuterXml)))
    End Function

    Private Shared Function V(ByVal Node As XmlNode, ByVal Name As String) As String
        Dim E As XmlNodeList = If(TypeOf Node Is XmlDocument, DirectCast(Node, XmlDocument).GetElementsByTagName(Name), DirectCast(Node, XmlElement).GetElementsByTagName(Name))
        Return If(E.Count = 0, "", E(0).InnerText.Trim)
    End Function

    Private Shared Function Num(ByVal S As String) As Decimal
        Return If(S = "", 0D, Decimal.Parse(S, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function UtcDate(ByVal S As String) As DateTime
        Return XmlConvert.ToDateTime(S, XmlDateTimeSerializationMode.Utc)
    End Function

    Private Shared Function Now8601() As String
        Return DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) & "Z"
    End Function

    Private Shared Function Esc(ByVal S As String) As String
        Return System.Security.SecurityElement.Escape(S)
    End Function
End Class
