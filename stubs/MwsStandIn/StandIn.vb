' Stand-in for the Amazon Marketplace Web Service (reports and feeds), which cannot be reached
' here. It listens on 127.0.0.1 only (port 18004 unless another prefix is given) and holds the
' orders, FBA shipments, products and settlements of a data file read at start. RequestReport
' queues a request; each GetReportRequestList that lists it moves it on (_SUBMITTED_,
' _IN_PROGRESS_, then _DONE_ or _DONE_NO_DATA_), building the tab-delimited report from the data
' for its type and date window; a request repeating an earlier one's type and window is
' _CANCELLED_. SubmitFeed applies inventory, price, product and order-fulfillment messages to the
' data, saves the data file and keeps the processing report for GetFeedSubmissionResult.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Public Module Program
    Public Sub Main(args() As String)
        Dim server As New StandIn(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mws-data.xml")))
        server.Start(If(args.Length > 1, args(1), StandIn.DefaultPrefix))
        Console.WriteLine("MWS stand-in listening on " & If(args.Length > 1, args(1), StandIn.DefaultPrefix))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Class StandIn
    Public Const DefaultPrefix As String = "http://127.0.0.1:18004/"
    Private Shared ReadOnly Ns As XNamespace = "http://mws.amazonaws.com/doc/2009-01-01/"
    Private Const ByDateCols = "amazon-order-id,merchant-order-id,purchase-date,last-updated-date,order-status,fulfillment-channel,sales-channel,order-channel,url,ship-service-level,product-name,sku,asin,item-status,quantity,currency,item-price,item-tax,shipping-price,shipping-tax,gift-wrap-price,gift-wrap-tax,item-promotion-discount,ship-promotion-discount,ship-city,ship-state,ship-postal-code,ship-country"
    Private Const OrderCols = "order-id,order-item-id,purchase-date,payments-date,buyer-email,buyer-name,buyer-phone-number,sku,product-name,quantity-purchased,currency,item-price,item-tax,shipping-price,shipping-tax,ship-service-level,recipient-name,ship-address-1,ship-address-2,ship-address-3,ship-city,ship-state,ship-postal-code,ship-country,ship-phone-number,delivery-start-date,delivery-end-date,delivery-time-zone,delivery-Instructions"
    Private Const FBACols = "amazon-order-id,merchant-order-id,shipment-id,shipment-item-id,amazon-order-item-id,merchant-order-item-id,purchase-date,payments-date,shipment-date,reporting-date,buyer-email,buyer-name,buyer-phone-number,sku,product-name,quantity-shipped,currency,item-price,item-tax,shipping-price,shipping-tax,gift-wrap-price,gift-wrap-tax,ship-service-level,recipient-name,ship-address-1,ship-address-2,ship-address-3,ship-city,ship-state,ship-postal-code,ship-country,ship-phone-number,bill-address-1,bill-address-2,bill-address-3,bill-city,bill-state,bill-postal-code,bill-country,item-promotion-discount,ship-promotion-discount,carrier,tracking-number,estimated-arrival-date,fulfillment-center-id,fulfillment-channel,sales-channel"
    Private Const InventoryCols = "sku,asin,price,quantity"
    Private Const SettlementCols = "settlement-id,settlement-start-date,settlement-end-date,deposit-date,order-id,sku,quantity-purchased,item-price"
    ' Report columns whose value is held under another attribute name.
    Private Shared ReadOnly Aliases As New Dictionary(Of String, String) From {
        {"order-id", "amazon-order-id"}, {"quantity-purchased", "quantity"}, {"quantity-shipped", "quantity"}}

    Private Class Request
        Public Id, Type, Status, ReportId As String
        Public StartDate, EndDate, Submitted As Date
    End Class
    Private Class Report
        Public Id, Type, RequestId, Body As String
        Public Available As Date
    End Class

    Private ReadOnly dataFile As String
    Private ReadOnly data As XElement
    Private ReadOnly requests As New List(Of Request)
    Private ReadOnly reports As New List(Of Report)
    Private ReadOnly feedResults As New Dictionary(Of String, String)
    Private nextId As Long = 50001
    Private listener As HttpListener

    Public Sub New(dataFile As String)
        Me.dataFile = dataFile
        data = XElement.Load(dataFile)
        For Each s In data.Elements("Settlement")
            Dim id = s.@<settlement-id>
            reports.Add(New Report With {.Id = id, .RequestId = "R" & id, .Type = "_GET_V2_SETTLEMENT_REPORT_DATA_FLAT_FILE_V2_",
                        .Available = ParseDate(s.@<deposit-date>), .Body = Settlement(s)})
        Next
    End Sub

    Public Sub Start(prefix As String)
        listener = New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Exit Do ' closed
            End Try
            Dim status = 200, body As String, type = "text/xml"
            Try
                ' No access key, signature, timestamp or Content-MD5 is checked and no throttling
                ' is applied; the real service rejects unsigned or stale requests and throttles by
                ' quota.
                Dim p = Params(ctx.Request)
                Select Case p("Action")
                    Case "RequestReport" : body = RequestReport(p)
                    Case "GetReportRequestList" : body = GetReportRequestList(p)
                    Case "GetReportList" : body = GetReportList(p)
                    ' The report body goes out without the Content-MD5 header that the real
                    ' service sends with a report.
                    Case "GetReport" : body = ReportBody(p("ReportId")) : type = "text/plain"
                    Case "SubmitFeed" : body = SubmitFeed(p, ctx.Request)
                    Case "GetFeedSubmissionResult" : body = FeedResult(p("FeedSubmissionId"))
                    Case Else : Throw New ArgumentException("Unknown Action " & p("Action"))
                End Select
            Catch ex As Exception
                ' Every failure, including an unknown action or a fault of this server, becomes a
                ' 400 Sender InvalidParameterValue error; the real service uses distinct codes and
                ' types, and 5xx replies for its own faults.
                status = 400
                body = New XElement(Ns + "ErrorResponse", New XElement(Ns + "Error", New XElement(Ns + "Type", "Sender"),
                    New XElement(Ns + "Code", "InvalidParameterValue"), New XElement(Ns + "Message", ex.Message)), New XElement(Ns + "RequestId", Guid.NewGuid())).ToString()
            End Try
            Dim bytes = New UTF8Encoding(False).GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = type
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ' Fields of the form body and of the query string; a feed's body is left to SubmitFeed.
    Private Shared Function Params(r As HttpListenerRequest) As Dictionary(Of String, String)
        Dim text = r.Url.Query.TrimStart("?"c)
        If r.ContentType IsNot Nothing AndAlso r.ContentType.StartsWith("application/x-www-form-urlencoded") Then
            Using sr As New StreamReader(r.InputStream) : text &= "&" & sr.ReadToEnd() : End Using
        End If
        Dim p As New Dictionary(Of String, String)
        For Each pair In text.Split("&"c).Where(Function(x) x.Contains("="))
            Dim kv = pair.Split({"="c}, 2)
            p(Uri.UnescapeDataString(kv(0))) = Uri.UnescapeDataString(kv(1).Replace("+", " "))
        Next
        Return p
    End Function

    Private Shared Function ParseDate(s As String) As Date
        Return Date.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
    End Function

    Private Shared Function Iso(d As Date) As String
        Return d.ToString("yyyy-MM-dd'T'HH:mm:ss'+00:00'")
    End Function

    Private Shared Function Listed(p As Dictionary(Of String, String), prefix As String) As List(Of String)
        Return p.Where(Function(kv) kv.Key.StartsWith(prefix)).Select(Function(kv) kv.Value).ToList()
    End Function

    Private Function Reply(action As String, ParamArray content() As Object) As String
        Return New XElement(Ns + (action & "Response"), New XElement(Ns + (action & "Result"), content),
            New XElement(Ns + "ResponseMetadata", New XElement(Ns + "RequestId", Guid.NewGuid()))).ToString()
    End Function

    Private Function RequestReport(p As Dictionary(Of String, String)) As String
        Dim r As New Request With {.Id = CStr(nextId), .Type = p("ReportType"), .Status = "_SUBMITTED_", .Submitted = Date.UtcNow,
            .StartDate = If(p.ContainsKey("StartDate"), ParseDate(p("StartDate")), Date.UtcNow.AddDays(-1)),
            .EndDate = If(p.ContainsKey("EndDate"), ParseDate(p("EndDate")), Date.UtcNow)}
        nextId += 1
        If requests.Any(Function(o) o.Type = r.Type AndAlso o.StartDate = r.StartDate AndAlso o.EndDate = r.EndDate) Then r.Status = "_CANCELLED_"
        requests.Add(r)
        Return Reply("RequestReport", Info(r))
    End Function

    Private Function Info(r As Request) As XElement
        Return New XElement(Ns + "ReportRequestInfo", New XElement(Ns + "ReportRequestId", r.Id), New XElement(Ns + "ReportType", r.Type),
            New XElement(Ns + "StartDate", Iso(r.StartDate)), New XElement(Ns + "EndDate", Iso(r.EndDate)),
            New XElement(Ns + "SubmittedDate", Iso(r.Submitted)), New XElement(Ns + "ReportProcessingStatus", r.Status),
            If(r.ReportId Is Nothing, Nothing, New XElement(Ns + "GeneratedReportId", r.ReportId)))
    End Function

    ' Lists the requests asked for (all when none is named), newest first, and moves each on.
    Private Function GetReportRequestList(p As Dictionary(Of String, String)) As String
        Dim ids = Listed(p, "ReportRequestIdList.Id.")
        Dim chosen = requests.Where(Function(r) ids.Count = 0 OrElse ids.Contains(r.Id)).Reverse().ToList()
        ' A request moves one step per listing that includes it, so two listings after
        ' RequestReport are needed before it is done; the real service advances requests on its
        ' own schedule, whether or not they are listed.
        For Each r In chosen
            If r.Status = "_SUBMITTED_" Then
                r.Status = "_IN_PROGRESS_"
            ElseIf r.Status = "_IN_PROGRESS_" Then
                Dim body = Build(r)
                If body Is Nothing Then
                    r.Status = "_DONE_NO_DATA_"
                Else
                    r.Status = "_DONE_"
                    r.ReportId = CStr(nextId) : nextId += 1
                    reports.Add(New Report With {.Id = r.ReportId, .Type = r.Type, .RequestId = r.Id, .Available = Date.UtcNow, .Body = body})
                End If
            End If
        Next
        ' HasNext is always false and every chosen request goes in one reply with no NextToken,
        ' where the real service returns at most MaxCount (ten by default) per page.
        Return Reply("GetReportRequestList", New XElement(Ns + "HasNext", "false"), chosen.Select(Function(r) Info(r)))
    End Function

    Private Function GetReportList(p As Dictionary(Of String, String)) As String
        Dim types = Listed(p, "ReportTypeList.Type.")
        Dim from = If(p.ContainsKey("AvailableFromDate"), ParseDate(p("AvailableFromDate")), Date.MinValue)
        Dim until = If(p.ContainsKey("AvailableToDate"), ParseDate(p("AvailableToDate")), Date.MaxValue)
        Dim chosen = reports.Where(Function(r) (types.Count = 0 OrElse types.Contains(r.Type)) AndAlso r.Available >= from AndAlso r.Available <= until).Reverse()
        ' As with request lists, every matching report is returned at once and HasNext is false,
        ' with no paging by MaxCount.
        Return Reply("GetReportList", New XElement(Ns + "HasNext", "false"), chosen.Select(Function(r) New XElement(Ns + "ReportInfo",
            New XElement(Ns + "ReportId", r.Id), New XElement(Ns + "ReportType", r.Type), New XElement(Ns + "ReportRequestId", r.RequestId),
            New XElement(Ns + "AvailableDate", Iso(r.Available)), New XElement(Ns + "Acknowledged", "false"))))
    End Function

    Private Function ReportBody(id As String) As String
        Dim r = reports.FirstOrDefault(Function(x) x.Id = id)
        If r Is Nothing Then Throw New ArgumentException("No report " & id)
        Return r.Body
    End Function

    ' The report for a request from the data, or Nothing when no row falls in it.
    Private Function Build(r As Request) As String
        Dim inWindow = Function(e As XElement, dateName As String) ParseDate(e.Attribute(dateName).Value) >= r.StartDate AndAlso ParseDate(e.Attribute(dateName).Value) <= r.EndDate
        Select Case True
            Case r.Type.StartsWith("_GET_FLAT_FILE_ALL_ORDERS_DATA_")
                Return Table(ByDateCols, data.Elements("Order").Where(Function(e) inWindow(e, "purchase-date")))
            Case r.Type = "_GET_FLAT_FILE_ORDERS_DATA_"
                Return Table(OrderCols, data.Elements("Order").Where(Function(e) e.@<fulfillment-channel> = "Merchant" AndAlso inWindow(e, "purchase-date")))
            Case r.Type = "_GET_AMAZON_FULFILLED_SHIPMENTS_DATA_"
                Return Table(FBACols, data.Elements("Shipment").Where(Function(e) inWindow(e, "shipment-date")))
            Case r.Type.Contains("INVENTORY") OrElse r.Type.Contains("LISTINGS")
                Return Table(InventoryCols, data.Elements("Product"))
        End Select
        Return Nothing
    End Function

    Private Function Settlement(s As XElement) As String
        Dim from = ParseDate(s.@<settlement-start-date>), until = ParseDate(s.@<settlement-end-date>)
        Dim rows = data.Elements("Order").Where(Function(o) Not o.@<order-status>.StartsWith("Cancel") AndAlso
            ParseDate(o.@<purchase-date>) >= from AndAlso ParseDate(o.@<purchase-date>) < until).Select(Function(o) New XElement(o)).ToList()
        For Each o In rows
            o.Add(s.Attributes())
        Next
        Return If(Table(SettlementCols, rows), Table(SettlementCols, {s}))
    End Function

    ' Header plus one tab-delimited line per element, each column read from its attribute.
    Private Shared Function Table(columns As String, rows As IEnumerable(Of XElement)) As String
        If Not rows.Any() Then Return Nothing
        Dim cols = columns.Split(","c)
        Dim sb As New StringBuilder(String.Join(vbTab, cols) & vbCrLf)
        For Each e In rows
            sb.Append(String.Join(vbTab, cols.Select(Function(c) If(e.Attribute(c), e.Attribute(If(Aliases.ContainsKey(c), Aliases(c), c)))?.Value)) & vbCrLf)
        Next
        Return sb.ToString()
    End Function

    Private Function SubmitFeed(p As Dictionary(Of String, String), r As HttpListenerRequest) As String
        Dim feed As XElement
        Using sr As New StreamReader(r.InputStream) : feed = XElement.Parse(sr.ReadToEnd()) : End Using
        Dim id = CStr(nextId) : nextId += 1
        Dim errors As New List(Of XElement)
        Dim count = 0
        For Each m In feed.Elements("Message")
            count += 1
            Dim problem = Apply(m)
            If problem IsNot Nothing Then errors.Add(New XElement("Result", New XElement("MessageID", m.Element("MessageID")?.Value),
                New XElement("ResultCode", "Error"), New XElement("ResultDescription", problem)))
        Next
        feedResults(id) = New XElement("AmazonEnvelope", New XElement("Header", New XElement("DocumentVersion", "1.02"),
            New XElement("MerchantIdentifier", feed.Element("Header")?.Element("MerchantIdentifier")?.Value)),
            New XElement("MessageType", "ProcessingReport"), New XElement("Message", New XElement("MessageID", "1"),
            New XElement("ProcessingReport", New XElement("DocumentTransactionID", id), New XElement("StatusCode", "Complete"),
            New XElement("ProcessingSummary", New XElement("MessagesProcessed", count), New XElement("MessagesSuccessful", count - errors.Count),
            New XElement("MessagesWithError", errors.Count), New XElement("MessagesWithWarning", 0)), errors))).ToString()
        data.Add(New XElement("Feed", New XAttribute("id", id), New XAttribute("type", p("FeedType")),
            New XAttribute("successful", count - errors.Count), New XAttribute("errors", errors.Count), feed))
        data.Save(dataFile)
        ' The reply says _SUBMITTED_, yet the feed is already applied and its processing report
        ' stored, so GetFeedSubmissionResult succeeds at once; the real service processes feeds
        ' later and refuses the result until then.
        Return Reply("SubmitFeed", New XElement(Ns + "FeedSubmissionInfo", New XElement(Ns + "FeedSubmissionId", id),
            New XElement(Ns + "FeedType", p("FeedType")), New XElement(Ns + "SubmittedDate", Iso(Date.UtcNow)),
            New XElement(Ns + "FeedProcessingStatus", "_SUBMITTED_")))
    End Function

    ' Applies one feed message to the data; the reason when it cannot.
    Private Function Apply(m As XElement) As String
        Dim body = m.Elements().FirstOrDefault(Function(e) e.Name.LocalName <> "MessageID" AndAlso e.Name.LocalName <> "OperationType")
        If body Is Nothing Then Return "Empty message"
        Dim sku = body.Element("SKU")?.Value
        Dim product = data.Elements("Product").FirstOrDefault(Function(e) e.@sku = sku)
        Select Case body.Name.LocalName
            Case "Inventory", "Price"
                If product Is Nothing Then Return "SKU " & sku & " not found"
                If body.Name.LocalName = "Inventory" Then product.SetAttributeValue("quantity", body.Element("Quantity").Value) _
                    Else product.SetAttributeValue("price", body.Element("StandardPrice").Value)
            Case "Product"
                If String.IsNullOrEmpty(sku) Then Return "Product without SKU"
                If product Is Nothing Then data.Add(New XElement("Product", New XAttribute("sku", sku), New XAttribute("quantity", "0"),
                    New XAttribute("title", If(body.Descendants("Title").FirstOrDefault()?.Value, ""))))
            Case "OrderFulfillment"
                Dim orderId = body.Element("AmazonOrderID")?.Value
                Dim order = data.Elements("Order").FirstOrDefault(Function(e) e.@<amazon-order-id> = orderId)
                If order Is Nothing Then Return "Order " & orderId & " not found"
                Dim fd = body.Element("FulfillmentData")
                order.SetAttributeValue("order-status", "Shipped")
                order.SetAttributeValue("ship-date", body.Element("FulfillmentDate")?.Value)
                order.SetAttributeValue("carrier", If(fd?.Element("CarrierCode")?.Value, fd?.Element("CarrierName")?.Value))
                order.SetAttributeValue("tracking-number", fd?.Element("ShipperTrackingNumber")?.Value)
            Case Else
                Return "Message type " & body.Name.LocalName & " not handled"
        End Select
        Return Nothing
    End Function

    Private Function FeedResult(id As String) As String
        If Not feedResults.ContainsKey(id) Then Throw New ArgumentException("No feed submission " & id)
        Return feedResults(id)
    End Function
End Class
