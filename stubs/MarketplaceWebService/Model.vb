' Stand-in for the request, response and result types of the Amazon Marketplace Web Service
' client library (namespace MarketplaceWebService.Model): only the members 004_ObvaTia reads or
' sets. Responses are built from the XML reply, found by element name.
Imports System.IO

Namespace MarketplaceWebService.Model

    Public MustInherit Class MwsRequest
        Public Property Merchant As String
        Public Property Marketplace As String
    End Class

    Public Class IdList
        Public Property Id As New List(Of String)
    End Class

    Public Class TypeList
        Public Property Type As New List(Of String)
    End Class

    Public Class GetReportRequestListRequest
        Inherits MwsRequest
        Public Property NextToken As String
        Public Property ReportRequestIdList As IdList
    End Class

    Public Class GetReportListRequest
        Inherits MwsRequest
        Public Property MaxCount As Decimal
        Public Property ReportTypeList As TypeList
        Public Property AvailableFromDate As Date
        Public Property AvailableToDate As Date
    End Class

    Public Class RequestReportRequest
        Inherits MwsRequest
        Public Property ReportType As String
        Public Property StartDate As Date
        Public Property EndDate As Date
    End Class

    Public Class GetReportRequest
        Inherits MwsRequest
        Public Property ReportId As String
        ''' <summary>The caller's stream; the report body is written into it.</summary>
        Public Property Report As Stream
    End Class

    Public Class SubmitFeedRequest
        Inherits MwsRequest
        Public Property FeedContent As Stream
        Public Property FeedType As String
        Public Property ContentMD5 As String
    End Class

    Public Class GetFeedSubmissionResultRequest
        Inherits MwsRequest
        Public Property FeedSubmissionId As String
        ''' <summary>The caller's stream; the processing report is written into it.</summary>
        Public Property FeedSubmissionResult As Stream
    End Class

    Public MustInherit Class MwsResponse
        Private ReadOnly xml As String
        Protected ReadOnly Root As XElement
        Protected Sub New(xml As String)
            Me.xml = xml
            If xml <> "" Then Root = XElement.Parse(xml)
        End Sub
        ''' <summary>
        ''' The raw reply text kept from the server is returned, where the library's ToXML rebuilds
        ''' the XML from the response's properties.
        ''' </summary>
        Public Function ToXML() As String
            Return xml
        End Function
    End Class

    Public Class ReportRequestInfo
        Public Property ReportRequestId As String
        Public Property ReportType As String
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property SubmittedDate As Date
        Public Property CompletedDate As Date
        Public Property ReportProcessingStatus As String
        Public Property GeneratedReportId As String
        Public Property ReportId As String

        Friend Sub New(e As XElement)
            ReportRequestId = Value(Child(e, "ReportRequestId"))
            ReportType = Value(Child(e, "ReportType"))
            StartDate = DateOf(Child(e, "StartDate"))
            EndDate = DateOf(Child(e, "EndDate"))
            SubmittedDate = DateOf(Child(e, "SubmittedDate"))
            CompletedDate = DateOf(Child(e, "CompletedDate"))
            ReportProcessingStatus = Value(Child(e, "ReportProcessingStatus"))
            GeneratedReportId = Value(Child(e, "GeneratedReportId"))
            ReportId = Value(Child(e, "ReportId"))
        End Sub
        Public Function IsSetReportRequestId() As Boolean
            Return ReportRequestId IsNot Nothing
        End Function
        Public Function IsSetReportType() As Boolean
            Return ReportType IsNot Nothing
        End Function
        Public Function IsSetReportProcessingStatus() As Boolean
            Return ReportProcessingStatus IsNot Nothing
        End Function
        Public Function IsSetGeneratedReportId() As Boolean
            Return GeneratedReportId IsNot Nothing
        End Function
        Public Function IsSetReportId() As Boolean
            Return ReportId IsNot Nothing
        End Function
    End Class

    Public Class ReportInfo
        Public Property ReportId As String
        Public Property ReportType As String
        Public Property ReportRequestId As String
        Public Property AvailableDate As Date

        Friend Sub New(e As XElement)
            ReportId = Value(Child(e, "ReportId"))
            ReportType = Value(Child(e, "ReportType"))
            ReportRequestId = Value(Child(e, "ReportRequestId"))
            AvailableDate = DateOf(Child(e, "AvailableDate"))
        End Sub
        Public Function IsSetReportRequestId() As Boolean
            Return ReportRequestId IsNot Nothing
        End Function
        Public Function IsSetReportId() As Boolean
            Return ReportId IsNot Nothing
        End Function
    End Class

    ''' <summary>
    ''' The reply's HasNext element is not read here; the library's result exposes it as a HasNext
    ''' property.
    ''' </summary>
    Public Class GetReportRequestListResult
        Public Property NextToken As String
        Public Property ReportRequestInfo As List(Of ReportRequestInfo)
        Friend Sub New(e As XElement)
            NextToken = Value(Child(e, "NextToken"))
            ReportRequestInfo = Children(e, "ReportRequestInfo").Select(Function(c) New ReportRequestInfo(c)).ToList()
        End Sub
        ''' <summary>
        ''' An empty NextToken counts as unset here; the library's IsSetNextToken tests only that
        ''' the token is not null.
        ''' </summary>
        Public Function IsSetNextToken() As Boolean
            Return Not String.IsNullOrEmpty(NextToken)
        End Function
    End Class

    Public Class GetReportRequestListResponse
        Inherits MwsResponse
        Public Property GetReportRequestListResult As GetReportRequestListResult
        Friend Sub New(xml As String)
            MyBase.New(xml)
            Dim r = Child(Root, "GetReportRequestListResult")
            If r IsNot Nothing Then GetReportRequestListResult = New GetReportRequestListResult(r)
        End Sub
        Public Function IsSetGetReportRequestListResult() As Boolean
            Return GetReportRequestListResult IsNot Nothing
        End Function
    End Class

    Public Class GetReportListResult
        Public Property NextToken As String
        Public Property ReportInfo As List(Of ReportInfo)
        Friend Sub New(e As XElement)
            NextToken = Value(Child(e, "NextToken"))
            ReportInfo = Children(e, "ReportInfo").Select(Function(c) New ReportInfo(c)).ToList()
        End Sub
        ''' <summary>
        ''' As in GetReportRequestListResult, an empty token counts as unset, unlike the library's
        ''' null-only test.
        ''' </summary>
        Public Function IsSetNextToken() As Boolean
            Return Not String.IsNullOrEmpty(NextToken)
        End Function
    End Class

    Public Class GetReportListResponse
        Inherits MwsResponse
        Public Property GetReportListResult As GetReportListResult
        Friend Sub New(xml As String)
            MyBase.New(xml)
            Dim r = Child(Root, "GetReportListResult")
            If r IsNot Nothing Then GetReportListResult = New GetReportListResult(r)
        End Sub
        Public Function IsSetGetReportListResult() As Boolean
            Return GetReportListResult IsNot Nothing
        End Function
    End Class

    Public Class RequestReportResult
        Public Property ReportRequestInfo As ReportRequestInfo
    End Class

    Public Class RequestReportResponse
        Inherits MwsResponse
        Public Property RequestReportResult As RequestReportResult
        Friend Sub New(xml As String)
            MyBase.New(xml)
            Dim info = Child(Child(Root, "RequestReportResult"), "ReportRequestInfo")
            If info IsNot Nothing Then RequestReportResult = New RequestReportResult With {.ReportRequestInfo = New ReportRequestInfo(info)}
        End Sub
    End Class

    Public Class FeedSubmissionInfo
        Public Property FeedSubmissionId As String
    End Class

    Public Class SubmitFeedResult
        Public Property FeedSubmissionInfo As FeedSubmissionInfo
    End Class

    Public Class SubmitFeedResponse
        Inherits MwsResponse
        Public Property SubmitFeedResult As SubmitFeedResult
        Friend Sub New(xml As String)
            MyBase.New(xml)
            Dim info = Child(Child(Root, "SubmitFeedResult"), "FeedSubmissionInfo")
            If info IsNot Nothing Then SubmitFeedResult = New SubmitFeedResult With {.FeedSubmissionInfo = New FeedSubmissionInfo With {
                .FeedSubmissionId = Value(Child(info, "FeedSubmissionId"))}}
        End Sub
    End Class

    Public Class GetReportResponse
    End Class

    Public Class GetFeedSubmissionResultResponse
    End Class

End Namespace
