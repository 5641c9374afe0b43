Imports MarketplaceWebService.Model
Imports MarketplaceWebService

''' <summary>
''' Get Report List Sample
'''
''' Demonstrates how to retrieve the top 100 available report requests
''' and iterate through them, keeping track of the details of each report.
'''
''' The most common errors seen in, and not limited to, this section are related to the
''' validation performed on the destination email address. Each email account that you wish
''' to use as a destination (i.e. all values in the Report Email List) must be registered in Seller Central
''' such the RegisteredDestinations list contains them and their validation status displays as SUCCESS.
'''
''' </summary>
Partial Public Class GetReportListSample
    ''' <summary>
    ''' Run this sample
    ''' </summary>
    Public Shared Sub Main()
        Dim service As MarketplaceWebService.MarketplaceWebService = GetReportListSample.GetService()

        ' Exercise the functionality
        '
        ' Get the first 10 report requests set. DO NOT specify
        ' another other parameter (like the ReportTypeList or
        ' ReportProcessingStatusList parameters).
        Dim request = New GetReportListRequest()

        request.Merchant = My.MySettings.Default.merchantId
        request.Marketplace = My.MySettings.Default.marketplaceId
        request.MaxCount = 1
        Dim pOutReason = ""
        InvokeGetReportList(service, request, "", "", "", "", pOutReason)

    End Sub

    ''' <summary>
    ''' Invoke Sample. Get a report list.
    ''' </summary>
    ''' <param name="service">Marketplace Web Service client.</param>
    ''' <param name="request">Get Report List Request to be invoked.</param>
    ''' <param name="pWantReportRequestID"></param>
    ''' <param name="pOutReportID"></param>
    ''' <param name="pWantReportID"></param>
    ''' <param name="pOutReportRequestID"></param>
    ''' <param name="pOutReason"></param>
    ''' <returns></returns>
    Public Shared Function InvokeGetReportList(ByVal service As MarketplaceWebService.MarketplaceWebService, ByRef request As GetReportListRequest _
                                               , ByVal pWantReportRequestID As String _
                                               , ByRef pOutReportID As String _
                                               , ByVal pWantReportID As String _
                                               , ByRef pOutReportRequestID As String _
                                               , ByRef pOutReason As String) As Boolean

        ' create a response object.
        Dim response As GetReportListResponse
        Dim GetReportListResult As GetReportListResult
        Dim hasNext As Boolean
        Dim ReportList As List(Of ReportInfo)
        Dim ReportInfo As ReportInfo

        ' Returns True once the list call succeeds. With pWantReportID or pWantReportRequestID
        ' set, it returns at the first report matching both. If nothing matches or the list is
        ' empty, it still returns True, and pOutReportID holds the ID of the last report read.
        ' Only an exception gives False.
        pOutReason = ascrValFalse
        Try
            System.Diagnostics.Debug.Print("IRL Started at" & CStr(Now))

            ' Only the reports in this one response are examined.
            response = service.GetReportList(request)
            Msg = "Invoke GRL Got Past get report list"
            CommonSCl.FnDebug(Msg)
            System.Diagnostics.Debug.Print(Msg)
            System.Diagnostics.Debug.Print(response.ToXML)

            'is response set?
            If response.IsSetGetReportListResult Then

                GetReportListResult = response.GetReportListResult
                hasNext = GetReportListResult.IsSetNextToken
                ReportList = GetReportListResult.ReportInfo

                'anything returned?
                If ReportList.Count = Cnt0 Then

                    pOutReason = "No Reports available"

                Else

                    pOutReason = "Report Count=" & ReportList.Count & ascrTab

                    'iterate over returned reports
                    Dim i As Integer = Cnt0

                    For Each ReportInfo In ReportList
                        System.Diagnostics.Debug.Print("Invoke GL Count=" & i)

                        ' The out IDs are updated before the filters run, so they reflect the last
                        ' report read whether or not it matched.
                        If ReportInfo.IsSetReportRequestId Then
                            pOutReportRequestID = ReportInfo.ReportRequestId
                        End If
                        If ReportInfo.IsSetReportId Then
                            pOutReportID = ReportInfo.ReportId
                        End If

                        ' i only feeds the debug print.
                        i = i + Cnt1

                        ' An empty filter value matches every report, and both filters must pass.
                        If pWantReportID <> ascrEmptyString AndAlso pWantReportID <> pOutReportID Then
                            Continue For
                        End If
                        If pWantReportRequestID <> ascrEmptyString AndAlso pWantReportRequestID <> pOutReportRequestID Then
                            Continue For
                        End If
                        Return ascrValTrue

                    Next

                End If

            End If
            InvokeGetReportList = ascrValTrue

        Catch ex As Exception
            ' The exception is not rethrown; its details go to pOutReason and the result is False.
            If MyTesting Then Stop
            ' Exception properties are important for diagnostics.
            Dim excpMsg As String
            excpMsg = "Invoke GRL exception was thrown: "
            If TypeOf ex Is MarketplaceWebServiceException Then
                Dim rex As MarketplaceWebServiceException = ex
                excpMsg &= vbCrLf & "Invoke GRL Caught Exception: " & rex.Message
                excpMsg &= vbCrLf & "Invoke GRL Response Status Code: " & rex.StatusCode
                excpMsg &= vbCrLf & "Invoke GRL Error Code: " & rex.ErrorCode
                excpMsg &= vbCrLf & "Invoke GRL Error Type: " & rex.ErrorType.ToString
                excpMsg &= vbCrLf & "Invoke GRL Request ID: " & rex.RequestId
                excpMsg &= vbCrLf & "Invoke GRL XML: " & rex.XML
            Else
                excpMsg &= vbCrLf & (ex.Message)
            End If
            Console.WriteLine(excpMsg)
            CommonSCl.FnDebug("Invoke GetReportList exception was thrown")
            pOutReason = excpMsg
            CommonSCl.FnDebug(excpMsg)
            Return ascrValFalse

        End Try

    End Function

    ''' <summary>
    ''' Get MarketplaceWebService service.
    ''' </summary>
    ''' <returns>MarketplaceWebService client instance.</returns>
    Friend Shared Function GetService() As MarketplaceWebService.MarketplaceWebService
        ' ************************************************************************
        ' Instantiate Http Client Implementation of MarketplaceWebService
        ' *                                                                      *
        ' Access Key ID & Secret Acess Key ID, obtained from:                    *
        ' https://aws-portal.amazon.com/gp/aws/developer/account/index.html     *
        ' *                                                                      *
        ' Marketplace ID,Seller ID, obtained from Seller Central                 *
        ' *                                                                      *
        ' ************************************************************************
        IsEvServer = True
        Dim config = New MarketplaceWebServiceConfig()
        config.serviceURL = GetUrl()   ' US 

        ' set other configuration settings.
        config.SetUserAgentHeader(applicationName, applicationVersion, Client, _
            "<Parameter 1>", "<Parameter 2>")

        ' create the service.
        Dim service = New MarketplaceWebServiceClient(awsAccessKeyIdScr, awsSecretAscessKeyStr, config)

        ' return the service.
        Return service

    End Function

End Class
