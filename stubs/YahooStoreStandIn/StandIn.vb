' Stand-in for the Yahoo Store order web service (V1/order) that 005_YahooServices calls, for runs
' and tests on this machine. It listens on http://127.0.0.1:<port>/ (18005 unless given), holds the
' orders of a data file read at start, and answers each ystorewsRequest POST (StoreID,
' PartnerStoreContractToken, OrderID) with that order in ystorewsResponse/ResponseResourceList/
' OrderList, HTTP 500 for an order it does not hold, and 401 for a wrong store or token.
' Start: mono YahooStoreStandIn.exe Orders.xml [port]
' The data file: <Store StoreID="..." Token="..."><Order><OrderID>n</OrderID>...</Order>...</Store>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class StandIn
    Private ReadOnly Orders As New Dictionary(Of String, String)
    Private ReadOnly StoreID As String, Token As String
    Private ReadOnly Listener As New HttpListener

    Public Shared Sub Main(ByVal args() As String)
        Dim s As New StandIn(args(0), If(args.Length > 1, CInt(args(1)), 18005))
        Console.WriteLine("Yahoo store stand-in: " & s.Orders.Count & " orders, port " & If(args.Length > 1, args(1), "18005"))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Reads the data file and starts listening.</summary>
    Public Sub New(ByVal dataFile As String, ByVal port As Integer)
        Dim doc As New XmlDocument
        doc.Load(dataFile)
        StoreID = doc.DocumentElement.GetAttribute("StoreID")
        Token = doc.DocumentElement.GetAttribute("Token")
        For Each o As XmlElement In doc.DocumentElement.SelectNodes("Order")
            Orders(o.SelectSingleNode("OrderID").InnerText) = o.OuterXml
        Next
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Listener.Start()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        While Listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim code As Integer = 200, body As String
            Try
                Dim req As New XmlDocument
                Using r As New StreamReader(ctx.Request.InputStream)
                    req.LoadXml(r.ReadToEnd())
                End Using
                Dim store = req.SelectSingleNode("/ystorewsRequest/StoreID").InnerText
                Dim tok = req.SelectSingleNode("/ystorewsRequest/SecurityHeader/PartnerStoreContractToken").InnerText
                Dim id = req.SelectSingleNode("/ystorewsRequest/ResourceList/OrderListQuery/QueryParams/OrderID").InnerText
                If store <> StoreID Or tok <> Token Or Not ctx.Request.Url.AbsolutePath.StartsWith("/" & store & "/") Then
                    code = 401
                    body = "<ystorewsResponse><Error><Message>Invalid store or token</Message></Error></ystorewsResponse>"
                ElseIf Orders.ContainsKey(id) Then
                    body = "<ystorewsResponse><Version>1.0</Version><ResponseResourceList><OrderList>" & Orders(id) & "</OrderList></ResponseResourceList></ystorewsResponse>"
                Else
                    code = 500
                    body = "<ystorewsResponse><Error><Message>Order " & id & " not found</Message></Error></ystorewsResponse>"
                End If
            Catch ex As Exception
                code = 400
                body = "<ystorewsResponse><Error><Message>Bad request</Message></Error></ystorewsResponse>"
            End Try
            Dim b = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & body)
            ctx.Response.StatusCode = code
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        End While
    End Sub
End Class
