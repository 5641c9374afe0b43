Imports System.IO
Imports MarketplaceWebService.Model
Imports MarketplaceWebService

''' <summary>
''' Get Report Request List Sample
'''
''' Demonstrates how to get the list of queued report requests, or get the status
''' of a particular report ID or request ID. Pass only one request ID or report ID
''' in this case, otherwise the service will throw an InvalidParameterValue error.
'''
''' If you pass only a ReportProcessingStatusList, the service will return the first
''' n ReportRequestInfo elements corresponding to reports in that status that were
''' submitted in reverse chronological order.
'''
''' Use the helper method CheckReportProcessingStatus() to check the status of a
''' report that you know that you've generated.
''' 
''' </summary>
Partial Public Class GetReportRequestListSample

    ''' <summary>
    ''' Run this sample
    ''' </summary>
    Public Shared Sub Main()
        Dim service As MarketplaceWebService.MarketplaceWebService = GetReportRequestListSample.GetService()

        ' Exercise the functionality
        '
        ' Get the first set of report requests, for all types
        ' of reports, in any status and submitted in any time frame.
        ' DO NOT specify another other parameter (like the
        ' ReportProcessingStatusList parameters).
        Dim request = New GetReportRequestListRequest()

        request.Merchant = My.MySettings.Default.merchantId
        request.Marketplace = My.MySettings.Default.marketplaceId
    End Sub


    ''' <summary>
    ''' Check the status of a single report - True when its processing status is _DONE_; the status itself comes back in pOutReportStatus
    ''' Possible statuses are: _SUBMITTED_, _IN_PROGRESS_, _CANCELLED_, _DONE_, _DONE_NO_DATA_
    ''' Standard Service Throttling restrictions apply - this method hits the GetReportRequestListMethod
    ''' only once.
    ''' If you have created a report, you will always have a report ID, and that is guaranteed to be unique to you.
    ''' You do not need to store the report request ID. You just need to use a report ID to check
    ''' </summary>
    ''' <param name="pService">MarketplaceWebService Service instance</param>
    ''' <param name="pRequest">GetReportRequestList Request instance</param>
    ''' <param name="pReportID"></param>
    ''' <param name="pOutReportStatus"></param>
    ''' <param name="pOutReason"></param>
    ''' <returns>
    ''' True when the report's status is _DONE_.
    ''' </returns>
    Public Shared Function CheckReportProcessingStatus(ByVal pService As MarketplaceWebService.MarketplaceWebService, ByVal pRequest As GetReportRequestListRequest _
                                                       , ByVal pReportID As String, ByRef pOutReportStatus As String, ByRef pOutReason As String) As Boolean

        ' For one report type: "_GET_FLAT_FILE_ORDERS_DATA_" (Flat File Order),
        ' we will check to see that it's completed generation by seeing if it is in
        ' _DONE_ status.

        ' GetReportRequestListRepeated() uses the NextToken if available. If the list is
        ' very long, this will happen automatically.
        Dim resp As List(Of ReportRequestInfo)
        CheckReportProcessingStatus = ascrValFalse
        ' Starts as "Processing", so an empty or absent list reports the request as still
        ' processing.
        pOutReportStatus = "Processing"
        pOutReason = ""
        resp = GetReportRequestListRepeated(pService, pRequest, pReportID, pOutReportStatus)

        'Process the returned list. if ReportProcessingStatus = ascrDone return true
        If resp IsNot Nothing AndAlso resp.Count > 0 Then

            ' For each ReportRequestInfo entity, look to make sure ReportProcessingStatus 
            ' is _DONE_ 
            pOutReportStatus = "Processing"
            ' Entries are read in order, and each recognised status overwrites the previous one,
            ' so the last recognised entry wins. An unrecognised status leaves the value
            ' unchanged.
            For Each reportRequestInfo In resp

                If reportRequestInfo.IsSetReportProcessingStatus AndAlso reportRequestInfo.ReportProcessingStatus.Equals(ascrRepDone) Then
                    pOutReportStatus = ascrRepDone
                ElseIf reportRequestInfo.IsSetReportProcessingStatus AndAlso reportRequestInfo.ReportProcessingStatus.Equals(ascrRepNoData) Then
                    pOutReportStatus = reportRequestInfo.ReportProcessingStatus
                ElseIf reportRequestInfo.IsSetReportProcessingStatus AndAlso _
                    reportRequestInfo.ReportProcessingStatus.Equals("_SUBMITTED_") OrElse _
                    reportRequestInfo.ReportProcessingStatus.Equals("_IN_PROGRESS_") Then
                    pOutReportStatus = "Processing"
                ElseIf reportRequestInfo.IsSetReportProcessingStatus AndAlso reportRequestInfo.ReportProcessingStatus.EndsWith("_CANCELLED_") Then
                    pOutReportStatus = reportRequestInfo.ReportProcessingStatus
                    pOutReason = pOutReason & "Amazon cancelled status=" & reportRequestInfo.ReportProcessingStatus
                End If
            Next

        End If
        CheckReportProcessingStatus = (pOutReportStatus = ascrRepDone)
    End Function

    ''' <summary>
    ''' Get Report Request List returns an object made up of 
    ''' multiple response objects (GetReportRequestListResult + NextToken).
    ''' 
    ''' Check for the NextToken 
    ''' 1. If NextToken is returned, Get Report Request List is called again with the NextToken
    ''' 2. Otherwise process all available report requests.
    ''' 
    ''' </summary>
    ''' <seealso cref="https://mws.amazonservices.com/Orders/2011-01-01"/>
    ''' <param name="pService">MarketplaceWebService service</param>
    ''' <param name="pRequest">GetReportRequestListRequest</param>
    ''' <param name="pReportID"></param>
    ''' <param name="pOutReportStatus"></param>
    ''' <returns>
    ''' List of ReportRequestInfo
    ''' </returns>
    Public Shared Function GetReportRequestListRepeated(ByVal pService As MarketplaceWebService.MarketplaceWebService, ByVal pRequest As GetReportRequestListRequest, ByVal pReportID As String, ByVal pOutReportStatus As String) As List(Of ReportRequestInfo)

        ' *
        ' *  Main returned list of Pending Report Requests, which is passed on to 
        ' CheckReportProcessingStatus
        ' *
        Dim pending As New List(Of ReportRequestInfo)

        ' Follows NextToken until the service stops returning one. The token is written into
        ' pRequest, so the same request object carries it afterwards, and a caller reusing it
        ' continues from that page.
        Dim done As Boolean = False

        While Not done

            ' create a response object.
            Dim response As GetReportRequestListResponse = pService.GetReportRequestList(pRequest)
            Dim HasNextToken As Boolean = False

            If response.IsSetGetReportRequestListResult() Then

                Dim resultList As GetReportRequestListResult = response.GetReportRequestListResult
                Dim resultReportRequestInfoList As List(Of ReportRequestInfo) = resultList.ReportRequestInfo

                For Each reportrequestinfo As ReportRequestInfo In resultReportRequestInfoList
                    Msg = "GetReportRequestListRepeate Entry =" & pReportID & ascrTab & reportrequestinfo.ReportRequestId & ascrTab _
               & reportrequestinfo.ReportProcessingStatus & ascrTab & reportrequestinfo.CompletedDate & ascrTab _
               & reportrequestinfo.SubmittedDate & ascrTab & reportrequestinfo.StartDate
                    CommonSCl.FnDebug(Msg)
                Next

                ' When a report ID is given and the status passed in does not end in "Data", as
                ' "NoData" does, each page waits AmazonSupport.AmazonClass.AmazonSleepTimeSecs2 seconds before the next
                ' call.
                If Not String.IsNullOrEmpty(pReportID) AndAlso Not (pOutReportStatus.EndsWith("Data")) Then
                    ' Wait just if your repeating to get all pending? 
                    System.Threading.Thread.Sleep(AmazonSupport.AmazonClass.AmazonSleepTimeSecs2 * 1000)
                End If

                pending.AddRange(resultReportRequestInfoList)

                ' Checks for next token
                HasNextToken = resultList.IsSetNextToken

                If HasNextToken Then
                    pRequest.NextToken = resultList.NextToken

                    CommonSCl.FnDebug("Get Report Request List by Repeate retrieving next set of results...")
                    CommonSCl.ConsoleWriteLine("Get Report Request List by Repeate retrieving next set of results...")

                    ' Back into the loop if true
                    done = Not HasNextToken
                    Continue While
                End If
            End If
            ' A response without a result ends the loop.
            done = Not HasNextToken

        End While
        GetReportRequestListRepeated = pending

    End Function

    ''' <summary>
    ''' Invoke Sample. Get ALL the report requests for a particular request ID,
    ''' for a particular report ID, or filtered by a list of processing statuses.
    ''' After invoking Get Report Request List, Amazon MWS returns an object made up of 
    ''' multiple response objects (GetReportRequestListResult + NextToken).
    ''' </summary>
    ''' <param name="service">Marketplace Web Service client.</param>
    ''' <param name="request">Get Report Request List Request to be invoked.</param>
    ''' <param name="pReportRequestIDStr"></param>
    ''' <param name="pOutReportProcessingStatusStr"></param>
    ''' <param name="pOutReportIDStr"></param>
    ''' <param name="pReportTypeStr"></param>
    ''' <param name="pReportStartDateStr"></param>
    ''' <param name="pReportSubmittedDateStr"></param>
    ''' <param name="pOutReason"></param>
    ''' <returns></returns>
    Public Shared Function InvokeGetReportRequestList(ByVal service As MarketplaceWebService.MarketplaceWebService, _
                                                      ByRef request As GetReportRequestListRequest, _
                                                      ByVal pReportRequestIDStr As String, _
                                                      ByRef pOutReportProcessingStatusStr As String, _
                                                      ByRef pOutReportIDStr As String, _
                                                      ByVal pReportTypeStr As String, _
                                                      ByVal pReportStartDateStr As String, _
                                                      ByVal pReportSubmittedDateStr As String, _
                                                      ByRef pOutReason As String) As String

        ' create a response object.
        Dim response As GetReportRequestListResponse = Nothing
        Dim result As GetReportRequestListResult = Nothing
        Dim ReportCompletedDateStr As String = ""

        Dim hasNext As Boolean

        ' ReportRequestInfo contains the first result
        Dim reportRequestInfos As List(Of ReportRequestInfo) = Nothing

        ' Returns the processing status of the last entry in this response. It returns ascrValTrue
        ' at once when the first entry's generated report ID equals pOutReportIDStr. When its
        ' request ID equals pReportRequestIDStr, it returns that request's status as
        ' CheckForResponse reads it: Found, NoData, a cancelled status as it is, else Processing.
        ' On an exception it returns ascrValFalse with the details in pOutReason.
        Try
            pOutReason = ""
            ' With a request ID only that request is listed, so it is the first entry below.
            If pReportRequestIDStr <> ascrEmptyString Then request.ReportRequestIdList = New IdList With {.Id = New List(Of String) From {pReportRequestIDStr}}
            response = service.GetReportRequestList(request)
            CommonSCl.FnDebug("Get Report Request List invoked ")

            'is response set?
            If response.IsSetGetReportRequestListResult Then
                result = response.GetReportRequestListResult
                hasNext = result.IsSetNextToken
                ' grab the list of all result data
                reportRequestInfos = result.ReportRequestInfo

                'Keep note of the first response report ID
                If reportRequestInfos.Count >= 1 Then
                    ' Only the first entry is compared, so a match further down the list is not
                    ' found here.
                    If reportRequestInfos.Item(0).IsSetGeneratedReportId AndAlso _
                      pOutReportIDStr <> ascrEmptyString AndAlso pOutReportIDStr = reportRequestInfos.Item(0).GeneratedReportId Then
                        Return ascrValTrue
                    End If
                End If

                'Keep note of the first response report request ID
                If reportRequestInfos.Count >= 1 Then
                    If reportRequestInfos.Item(0).IsSetReportRequestId AndAlso _
                      pReportRequestIDStr <> ascrEmptyString AndAlso pReportRequestIDStr = reportRequestInfos.Item(0).ReportRequestId Then
                        pOutReportProcessingStatusStr = reportRequestInfos.Item(0).ReportProcessingStatus
                        Return If(pOutReportProcessingStatusStr = ascrRepDone, "Found", If(pOutReportProcessingStatusStr = ascrRepNoData, "NoData", If(pOutReportProcessingStatusStr.Contains("_CANCELLED_"), pOutReportProcessingStatusStr, "Processing")))
                    End If
                End If

                ' Now iterate thru all requestInfo's retrieved

                CommonSCl.FnDebug("Report Request Info Count=" & reportRequestInfos.Count)
                For Each requestInfo As ReportRequestInfo In reportRequestInfos

                    ' Overwritten for every entry, so after the loop it holds the status of the
                    ' last entry, not necessarily that of the wanted request.
                    pOutReportProcessingStatusStr = requestInfo.ReportProcessingStatus
                    pReportStartDateStr = requestInfo.StartDate
                    pReportSubmittedDateStr = requestInfo.SubmittedDate

                    'If its a flat file order report
                    If AmazonService.RepTypeGetOrdersDataFlatByDateCon.Equals(requestInfo.ReportType) Then
                        If requestInfo.IsSetGeneratedReportId Then
                            pOutReportIDStr = requestInfo.GeneratedReportId
                        End If
                        ' Flat file Order
                        If requestInfo.IsSetReportRequestId Then
                            pReportRequestIDStr = requestInfo.ReportRequestId
                        End If
                    End If
                Next

            End If
            ' The helper logs each entry and may overwrite the status with that of the last entry
            ' whose status is set. Its other parameters are ByVal, so their changes stay local.
            GetReportRequestListSampleHelper(response, pReportRequestIDStr, pOutReportIDStr, pReportTypeStr, pOutReportProcessingStatusStr, _
                                             pReportStartDateStr, pReportSubmittedDateStr, ReportCompletedDateStr, pOutReason)
            Return pOutReportProcessingStatusStr
        Catch ex As Exception
            If MyTesting Then Stop
            ' Exception properties are important for diagnostics.
            Dim excpMsg As String
            excpMsg = "Get Report Request List exception was thrown: "
            If TypeOf ex Is MarketplaceWebServiceException Then
                Dim rex As MarketplaceWebServiceException = ex
                excpMsg &= vbCrLf & "Caught Exception: " & rex.Message
                excpMsg &= vbCrLf & "Response Status Code: " & rex.StatusCode
                excpMsg &= vbCrLf & "Error Code: " & rex.ErrorCode
                excpMsg &= vbCrLf & "Error Type: " & rex.ErrorType.ToString
                excpMsg &= vbCrLf & "Request ID: " & rex.RequestId
                excpMsg &= vbCrLf & "XML: " & rex.XML
                CommonSCl.FnDebug("GetReportRequestList MarketplaceWebServiceException occured")
            Else
                excpMsg &= vbCrLf & (ex.Message)
                CommonSCl.FnDebug("GetReportRequestList non MarketplaceWebServiceException occured")
            End If
            Console.WriteLine(excpMsg)
            pOutReason = excpMsg

            Return ascrValFalse
        End Try

    End Function

    ''' <summary>
    ''' Helper method that pretty prints the information
    ''' </summary>
    ''' <param name="response">The response object</param>
    ''' <param name="pReportRequestID">The request ID we want information on.</param>
    ''' <param name="pReportIDStr">The report ID we want information on.</param>
    ''' <param name="pReportTypeStr"></param>
    ''' <param name="pOutReportProcessingStatusStr"></param>
    ''' <param name="pReportStartDateStr"></param>
    ''' <param name="pReportSubmittedDateStr"></param>
    ''' <param name="pOutReportCompletedDateStr"></param>
    ''' <param name="pOutReason"></param>
    Private Shared Sub GetReportRequestListSampleHelper(ByVal response As GetReportRequestListResponse, ByVal pReportRequestID As String, _
                                                        ByVal pReportIDStr As String, ByVal pReportTypeStr As String, _
                                                        ByRef pOutReportProcessingStatusStr As String, _
                                                        ByVal pReportStartDateStr As String, _
                                                        ByVal pReportSubmittedDateStr As String, _
                                                        ByRef pOutReportCompletedDateStr As String, ByRef pOutReason As String)

        If response.IsSetGetReportRequestListResult Then
            Dim GetReportRequestListResult As GetReportRequestListResult = response.GetReportRequestListResult
            Dim ReportRequestInfoList As List(Of ReportRequestInfo) = GetReportRequestListResult.ReportRequestInfo
            CommonSCl.FnDebug("GetReportRequestListHelper Report Request Info Count=" & ReportRequestInfoList.Count)

            For Each ReportRequestInfo As ReportRequestInfo In ReportRequestInfoList

                If ReportRequestInfo.IsSetReportRequestId Then
                    pReportRequestID = ReportRequestInfo.ReportRequestId
                    CommonSCl.FnDebug("GetReportRequestListHelper loop start1 " & pReportRequestID)
                End If

                If ReportRequestInfo.IsSetReportId Then
                    pReportIDStr = ReportRequestInfo.ReportId
                    CommonSCl.FnDebug("GetReportRequestListHelper loop start2 " & pReportIDStr)
                End If

                If ReportRequestInfo.IsSetReportType Then
                    pReportTypeStr = ReportRequestInfo.ReportType
                    CommonSCl.FnDebug("GetReportRequestListHelper loop start3 " & pReportTypeStr)
                End If

                If ReportRequestInfo.IsSetReportProcessingStatus Then
                    pOutReportProcessingStatusStr = ReportRequestInfo.ReportProcessingStatus
                    CommonSCl.FnDebug("GetReportRequestListHelper loop start4 " & pOutReportProcessingStatusStr)
                End If

                ' Overwritten for every entry, so only the last entry's completed date reaches the
                ' caller.
                pOutReportCompletedDateStr = ReportRequestInfo.CompletedDate
                CommonSCl.FnDebug(" pOutReportCompletedDateStr=" & pOutReportCompletedDateStr)
                ' The full response XML is logged once per entry, so a long list repeats it many
                ' times in the debug log.
                CommonSCl.FnDebug(" response to xml=" & response.ToXML)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Get MarketplaceWebService service.
    ''' </summary>
    ''' <returns>MarketplaceWebService client instance.</returns>
    Friend Shared Function GetService() As MarketplaceWebService.MarketplaceWebService
        ' ************************************************************************
        ' Instantiate Http Client Implementation of MarketplaceWebService
        ' *                                                                      *
        ' * Access Key ID(AWSAccessKeyID) & Secret Access Key ID are obtained from:                    *
        ' https://aws-portal.amazon.com/gp/aws/developer/account/index.html     *
        ' * AWS Debug Panel: https://aws-portal.amazon.com/gp/aws/developer/developer.html
        ' AWSAccessKeyID=API_Key=YOUR_AWS_ACCESS_KEY_ID
        ' Algorithm information on using hash func
        ' http://docs.aws.amazon.com/AmazonSCommon/latest/aag-mws/HMACSignatureComplexExamples.html

        ' MWS Developer Guide (PDF) 
        '        https://images-na.ssl-images-amazon.com/images/G/01/mwsportal/doc/en_US/bde/MWSDeveloperGuide._V357736853_.pdf

        ' AWS Security Credentials : authentication
        ' http://aws.amazon.com/articles/Developer/Using_Secret_Keys_in_Java
        ' http://aws.amazon.com/articles/Developer/Using_Secret_Keys_in_C_or_VB.NET
        ' http://aws.amazon.com/articles/Developer/Using_Secret_Keys_in_JS

        ' *                                                                      *
        ' * Marketplace ID,Seller ID, obtained from Seller Central                 *
        ' *                                                                      *
        ' * Report Types: All Orders (Amazon Flat File Orders Report)
        ' _GET_FLAT_FILE_ALL_ORDERS_DATA_BY_ORDER_DATE_ 
        '  aka: [All Listings Report] _GET_MERCHANT_LISTINGS_DATA or _GET_MERCHANT_LISTINGS_DATA_ 
        ' aka [All Orders Report] _GET_ORDERS_DATA_ 
        ' ************************************************************************
        Dim config = New MarketplaceWebServiceConfig()
        config.serviceURL = GetUrl()

        ' The client applicationName and applicationversion is used to validate 
        ' compatibility with Amazon.  These values are used as informational, 
        ' and will not likely affect your application unless incompatibility is
        ' detected.

        ' Optional settings
        ' set other configuration settings.
        config.SetUserAgentHeader(applicationName, applicationVersion, Client, _
            "<Parameter 1>", "<Parameter 2>")

        ' create the service.
        Dim service = New MarketplaceWebServiceClient(awsAccessKeyIdScr, awsSecretAscessKeyStr, config)

        ' return the service.
        Return service

    End Function

End Class
