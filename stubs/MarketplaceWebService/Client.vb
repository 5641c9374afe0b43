' Stand-in for the Amazon Marketplace Web Service client library (namespace MarketplaceWebService),
' which no package registry serves. It holds only the members 004_ObvaTia calls. Each call is
' posted form-encoded to ServiceURL and the XML reply is parsed; report and feed-result bodies are
' streamed into the caller's Stream. An error reply becomes a MarketplaceWebServiceException.
Imports System.IO
Imports System.Net
Imports MarketplaceWebService.Model

Namespace MarketplaceWebService

    Public Interface MarketplaceWebService
        Function GetReportRequestList(request As GetReportRequestListRequest) As GetReportRequestListResponse
        Function GetReportList(request As GetReportListRequest) As GetReportListResponse
        Function GetReport(request As GetReportRequest) As GetReportResponse
        Function RequestReport(request As RequestReportRequest) As RequestReportResponse
        Function SubmitFeed(request As SubmitFeedRequest) As SubmitFeedResponse
        Function GetFeedSubmissionResult(request As GetFeedSubmissionResultRequest) As GetFeedSubmissionResultResponse
    End Interface

    Public Class MarketplaceWebServiceConfig
        Public Property ServiceURL As String = "https://mws.amazonservices.com"
        Friend UserAgent As String = "MarketplaceWebService"

        ''' <summary>
        ''' The additional name-value pairs are ignored here, while the library appends them inside
        ''' the parentheses of the user agent, after the language.
        ''' </summary>
        Public Sub SetUserAgentHeader(applicationName As String, applicationVersion As String, programmingLanguage As String, ParamArray additionalNameValuePairs() As String)
            UserAgent = applicationName & "/" & applicationVersion & " (Language=" & programmingLanguage & ")"
        End Sub
    End Class

    Public Class MarketplaceWebServiceException
        Inherits Exception
        Public ReadOnly StatusCode As HttpStatusCode
        Public ReadOnly ErrorCode As String
        Public ReadOnly ErrorType As String
        Public ReadOnly RequestId As String
        Public ReadOnly XML As String

        Friend Sub New(response As HttpWebResponse, text As String)
            MyBase.New(Reply.Value(Reply.Find(text, "Message"), response.StatusDescription))
            StatusCode = response.StatusCode
            ErrorCode = Reply.Value(Reply.Find(text, "Code"), "")
            ErrorType = Reply.Value(Reply.Find(text, "Type"), "")
            RequestId = Reply.Value(Reply.Find(text, "RequestId"), "")
            XML = text
        End Sub
    End Class

    Public Class MarketplaceWebServiceClient
        Implements MarketplaceWebService
        Private ReadOnly accessKeyId As String
        Private ReadOnly config As MarketplaceWebServiceConfig

        ''' <summary>
        ''' The secret key is dropped and Post adds no Signature, SignatureMethod or
        ''' SignatureVersion field, so requests go unsigned, unlike the library's client, which
        ''' signs each request with that key.
        ''' </summary>
        Public Sub New(awsAccessKeyId As String, awsSecretAccessKey As String, config As MarketplaceWebServiceConfig)
            accessKeyId = awsAccessKeyId
            Me.config = config
        End Sub

        ''' <summary>Base64 MD5 of the stream from its position to its end.</summary>
        Public Shared Function CalculateContentMD5(content As Stream) As String
            Return Convert.ToBase64String(System.Security.Cryptography.MD5.Create().ComputeHash(content))
        End Function

        Public Function GetReportRequestList(request As GetReportRequestListRequest) As GetReportRequestListResponse Implements MarketplaceWebService.GetReportRequestList
            Dim f = Fields(request)
            f("NextToken") = request.NextToken
            If request.ReportRequestIdList IsNot Nothing Then List(f, "ReportRequestIdList.Id.", request.ReportRequestIdList.Id)
            Return New GetReportRequestListResponse(ReadXml(Post("GetReportRequestList", f)))
        End Function

        Public Function GetReportList(request As GetReportListRequest) As GetReportListResponse Implements MarketplaceWebService.GetReportList
            Dim f = Fields(request)
            If request.MaxCount > 0 Then f("MaxCount") = request.MaxCount.ToString()
            If request.ReportTypeList IsNot Nothing Then List(f, "ReportTypeList.Type.", request.ReportTypeList.Type)
            If request.AvailableFromDate > Date.MinValue Then f("AvailableFromDate") = Iso(request.AvailableFromDate)
            If request.AvailableToDate > Date.MinValue Then f("AvailableToDate") = Iso(request.AvailableToDate)
            Return New GetReportListResponse(ReadXml(Post("GetReportList", f)))
        End Function

        Public Function RequestReport(request As RequestReportRequest) As RequestReportResponse Implements MarketplaceWebService.RequestReport
            Dim f = Fields(request)
            f("ReportType") = request.ReportType
            If request.StartDate > Date.MinValue Then f("StartDate") = Iso(request.StartDate)
            If request.EndDate > Date.MinValue Then f("EndDate") = Iso(request.EndDate)
            Return New RequestReportResponse(ReadXml(Post("RequestReport", f)))
        End Function

        ''' <summary>
        ''' An empty response is returned here, while the library returns a GetReportResult holding
        ''' the reply's Content-MD5 for the report body.
        ''' </summary>
        Public Function GetReport(request As GetReportRequest) As GetReportResponse Implements MarketplaceWebService.GetReport
            Dim f = Fields(request)
            f("ReportId") = request.ReportId
            CopyBody(Post("GetReport", f), request.Report)
            Return New GetReportResponse()
        End Function

        Public Function SubmitFeed(request As SubmitFeedRequest) As SubmitFeedResponse Implements MarketplaceWebService.SubmitFeed
            Dim f = Fields(request)
            f("FeedType") = request.FeedType
            Return New SubmitFeedResponse(ReadXml(Post("SubmitFeed", f, request.FeedContent, request.ContentMD5)))
        End Function

        ''' <summary>
        ''' An empty response is returned here, while the library returns a
        ''' GetFeedSubmissionResultResult holding the reply's Content-MD5 for the processing report.
        ''' </summary>
        Public Function GetFeedSubmissionResult(request As GetFeedSubmissionResultRequest) As GetFeedSubmissionResultResponse Implements MarketplaceWebService.GetFeedSubmissionResult
            Dim f = Fields(request)
            f("FeedSubmissionId") = request.FeedSubmissionId
            CopyBody(Post("GetFeedSubmissionResult", f), request.FeedSubmissionResult)
            Return New GetFeedSubmissionResultResponse()
        End Function

        Private Function Fields(request As MwsRequest) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"Merchant", request.Merchant}, {"Marketplace", request.Marketplace}}
        End Function

        Private Shared Sub List(f As Dictionary(Of String, String), prefix As String, values As List(Of String))
            For i = 0 To values.Count - 1
                f(prefix & (i + 1)) = values(i)
            Next
        End Sub

        Private Shared Function Iso(d As Date) As String
            Return d.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")
        End Function

        ' A feed goes as the body with its fields in the query string; every other call sends
        ' its fields as the form-encoded body.
        Private Function Post(action As String, f As Dictionary(Of String, String), Optional body As Stream = Nothing, Optional md5 As String = Nothing) As HttpWebResponse
            ' A failed call is made once only, with no retry on a 500 or 503 reply, unlike the
            ' library's client, which retries with backoff up to its config's MaxErrorRetry.
            f("Action") = action
            f("AWSAccessKeyId") = accessKeyId
            f("Version") = "2009-01-01"
            f("Timestamp") = Iso(Date.Now)
            Dim form = String.Join("&", f.Where(Function(p) p.Value IsNot Nothing).Select(Function(p) p.Key & "=" & Uri.EscapeDataString(p.Value)))
            Dim req = CType(WebRequest.Create(config.ServiceURL.TrimEnd("/"c) & "/" & If(body Is Nothing, "", "?" & form)), HttpWebRequest)
            req.Method = "POST"
            req.UserAgent = config.UserAgent
            req.ContentType = If(body Is Nothing, "application/x-www-form-urlencoded; charset=utf-8", "text/xml")
            If md5 IsNot Nothing Then req.Headers("Content-MD5") = md5
            Using s = req.GetRequestStream()
                If body Is Nothing Then
                    Dim bytes = Text.Encoding.UTF8.GetBytes(form)
                    s.Write(bytes, 0, bytes.Length)
                Else
                    body.CopyTo(s)
                End If
            End Using
            Try
                Return CType(req.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                Dim resp = CType(ex.Response, HttpWebResponse)
                Using r As New StreamReader(resp.GetResponseStream())
                    Throw New MarketplaceWebServiceException(resp, r.ReadToEnd())
                End Using
            End Try
        End Function

        Private Shared Function ReadXml(resp As HttpWebResponse) As String
            Using r As New StreamReader(resp.GetResponseStream())
                Return r.ReadToEnd()
            End Using
        End Function

        Private Shared Sub CopyBody(resp As HttpWebResponse, target As Stream)
            Using s = resp.GetResponseStream()
                s.CopyTo(target)
            End Using
            target.Flush()
        End Sub
    End Class

    ''' <summary>Reads the reply elements by local name, whatever their namespace.</summary>
    Friend Module Reply
        Function Find(xml As String, name As String) As XElement
            Try
                Return XElement.Parse(xml).DescendantsAndSelf().FirstOrDefault(Function(e) e.Name.LocalName = name)
            Catch ex As Xml.XmlException
                Return Nothing
            End Try
        End Function

        Function Child(e As XElement, name As String) As XElement
            Return e?.Elements().FirstOrDefault(Function(c) c.Name.LocalName = name)
        End Function

        Function Children(e As XElement, name As String) As List(Of XElement)
            Return e.Elements().Where(Function(c) c.Name.LocalName = name).ToList()
        End Function

        Function Value(e As XElement, Optional missing As String = Nothing) As String
            Return If(e Is Nothing, missing, e.Value)
        End Function

        Function DateOf(e As XElement) As Date
            Return If(e Is Nothing OrElse e.Value = "", Date.MinValue, Xml.XmlConvert.ToDateTime(e.Value, Xml.XmlDateTimeSerializationMode.Local))
        End Function
    End Module

End Namespace
