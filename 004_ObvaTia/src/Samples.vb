Imports MarketplaceWebService
Imports MarketplaceWebService.Model

''' <summary>
''' Values shared by the Sample classes: the results they hand back, the report statuses they
''' compare with, and what their GetService members build a client from.
''' </summary>
Module SampleCommon
    Public Const ascrValTrue As Boolean = True
    Public Const ascrValFalse As Boolean = False
    Public Const ascrRepDone As String = "_DONE_"
    Public Const ascrRepNoData As String = "_DONE_NO_DATA_"
    Public Const ascrTab As String = vbTab
    Public Const ascrEmptyString As String = ""
    Public Const Cnt0 As Integer = 0
    Public Const Cnt1 As Integer = 1
    Public Const Client As String = "VB"
    Public Const applicationVersion As String = "1.0"
    Public ReadOnly applicationName As String = My.Settings.applicationName
    Public ReadOnly awsAccessKeyIdScr As String = My.Settings.accessKeyId
    Public ReadOnly awsSecretAscessKeyStr As String = My.Settings.secretAccessKey
    Public IsEvServer As Boolean

    ''' <summary>
    ''' The serviceURL setting, or the US endpoint when it is empty.
    ''' </summary>
    Public Function GetUrl() As String
        If My.Settings.serviceURL <> "" Then Return My.Settings.serviceURL
        Return "https://mws.amazonservices.com"
    End Function

    ''' <summary>
    ''' The exception's details for the log and the caller's reason.
    ''' </summary>
    Public Function ExceptionText(ByVal ex As Exception) As String
        If TypeOf ex Is MarketplaceWebServiceException Then
            Dim rex As MarketplaceWebServiceException = ex
            Return rex.Message & " Status Code: " & rex.StatusCode & " Error Code: " & rex.ErrorCode & " Request ID: " & rex.RequestId
        End If
        Return ex.Message
    End Function
End Module

''' <summary>
''' Request Report Sample: submits one report request. True with the request ID, or False with
''' the reason.
''' </summary>
Public Class RequestReportSample
    Public Shared Function InvokeRequestReport(ByVal service As MarketplaceWebService.MarketplaceWebService, ByVal request As RequestReportRequest, _
                                               ByRef pOutReportRequestID As String, ByRef pOutReason As String) As Boolean
        pOutReason = ""
        Try
            Dim response As RequestReportResponse = service.RequestReport(request)
            pOutReportRequestID = response.RequestReportResult.ReportRequestInfo.ReportRequestId
            CommonSCl.FnDebug("Invoke Request Report " & request.ReportType & " ReqID=" & pOutReportRequestID)
            Return ascrValTrue
        Catch ex As Exception
            pOutReason = "Request Report exception was thrown: " & ExceptionText(ex)
            CommonSCl.FnDebug(pOutReason)
            Return ascrValFalse
        End Try
    End Function
End Class

''' <summary>
''' Submit Feed Sample: uploads request.FeedContent. Returns the feed submission ID, or 0 with
''' the reason.
''' </summary>
Public Class SubmitFeedSample
    Public Shared Function InvokeSubmitFeed(ByVal service As MarketplaceWebService.MarketplaceWebService, ByVal request As SubmitFeedRequest, _
                                            ByRef pOutReason As String) As Long
        pOutReason = ""
        Try
            Dim response As SubmitFeedResponse = service.SubmitFeed(request)
            CommonSCl.FnDebug("Invoke Submit Feed " & request.FeedType & " id=" & response.SubmitFeedResult.FeedSubmissionInfo.FeedSubmissionId)
            Return CLng(response.SubmitFeedResult.FeedSubmissionInfo.FeedSubmissionId)
        Catch ex As Exception
            pOutReason = "Submit Feed exception was thrown: " & ExceptionText(ex)
            CommonSCl.FnDebug(pOutReason)
            Return 0
        End Try
    End Function
End Class

''' <summary>
''' Get Feed Submission Result Sample: the processing report is written into
''' request.FeedSubmissionResult. False with the reason when the call fails.
''' </summary>
Public Class GetFeedSubmissionResultSample
    Public Shared Function InvokeGetFeedSubmissionResult(ByVal service As MarketplaceWebService.MarketplaceWebService, ByVal request As GetFeedSubmissionResultRequest, _
                                                         ByRef pOutReason As String) As Boolean
        pOutReason = ""
        Try
            service.GetFeedSubmissionResult(request)
            Return ascrValTrue
        Catch ex As Exception
            pOutReason = "Get Feed Submission Result exception was thrown: " & ExceptionText(ex)
            CommonSCl.FnDebug(pOutReason)
            Return ascrValFalse
        End Try
    End Function
End Class
