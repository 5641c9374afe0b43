Imports System.IO
Imports MarketplaceWebService.Model
Imports MarketplaceWebService

''' <summary>
''' Get Report  Sample
'''
''' Demonstrates how to get a report triggered by a previous
''' RequestReport call.
'''
''' The GetReport operation returns the contents of a report. Reports can potentially be
''' very large (>100MB) which is why we only return one report at a time, and in a streaming
''' fashion.
'''
''' Note that depending on the size of the report that is downloaded, these operations
''' can take some time.
'''
''' IMPORTANT: For GetReport, it is vital to read this document:
''' https://images-na.ssl-images-amazon.com/images/G/01/sellerforums/whitepapers/Reports_guide._V176016938_.pdf
'''
''' </summary>

Partial Public Class GetReportSample

    ''' <summary>
    ''' Run this sample
    ''' </summary>
    Public Shared Sub Main(ByVal args() As [String])

        Dim service As MarketplaceWebService.MarketplaceWebService = GetReportSample.GetService()
        Dim request = New GetReportRequest()

        request.Merchant = My.MySettings.Default.merchantId
        request.Marketplace = My.MySettings.Default.marketplaceId

        ' Exercise the functionality
        InvokeGetReport(service, request)
    End Sub

    ''' <summary>
    ''' Invoke GetReportRequest. Exercises the service and writes the response to the console.
    ''' </summary>
    ''' <param name="service">Amazon MWS Client instance</param>
    ''' <param name="request">A request to get a report file</param>
    ''' <param name="pOutReason"></param>
    ''' <returns></returns>
    Public Shared Function InvokeGetReport(ByVal service As MarketplaceWebService.MarketplaceWebService, ByVal request As GetReportRequest, Optional ByRef pOutReason As String = "") As Boolean
        Dim ServiceStatusComp As Boolean = False
        pOutReason = ""
        Dim ss = "in get report wait 1 = " & AmazonService.TheReportStatus
        System.Diagnostics.Debug.Print(ss)
        ss = "in get report wait 2 = " & AmazonService.TheReportStatus
        System.Diagnostics.Debug.Print(ss)
        ' Blocks in 10-second steps while TheReportStatus is "Processing", with no limit.
        ' TheReportStatus must already be off "Processing" before this call for it to return.
        Do Until AmazonService.TheReportStatus <> "Processing"
            System.Threading.Thread.Sleep(10000)
            Msg = "in get report wait 2 processing " & AmazonService.TheReportStatus
            CommonSCl.FnDebug(Msg)
            CommonSCl.ConsoleWriteLine(" in get report wait 2 ")
        Loop

        'then the report is ready and we can proceed

        Try

            ' The client writes the report into request.Report. The caller opens that stream
            ' before the call and closes it afterwards. Success here only means a response object
            ' came back.
            ServiceStatusComp = service.GetReport(request) IsNot Nothing

            Msg = "in get report got past wait 3 =" & ServiceStatusComp

        Catch ex As Exception
            ' Any exception gives False with the details in pOutReason, and nothing is rethrown.
            ' Retrying after an intermittent status 500 is left to callers.
            If MyTesting Then Stop
            Dim excpMsg As String
            excpMsg = "Get Report exception was thrown: "
            If TypeOf ex Is MarketplaceWebServiceException Then
                Dim rex As MarketplaceWebServiceException = ex
                excpMsg &= vbCrLf & "Caught Exception: " & rex.Message
                excpMsg &= vbCrLf & "Response Status Code: " & rex.StatusCode
                excpMsg &= vbCrLf & "Error Code: " & rex.ErrorCode
                excpMsg &= vbCrLf & "Error Type: " & rex.ErrorType.ToString
                excpMsg &= vbCrLf & "Request ID: " & rex.RequestId
                excpMsg &= vbCrLf & "XML: " & rex.XML
            Else
                excpMsg &= vbCrLf & (ex.Message)
            End If
            Console.WriteLine(excpMsg)
            CommonSCl.FnDebug("Get Report exception was thrown")
            CommonSCl.FnDebug(excpMsg)
            pOutReason = excpMsg
            Return False
            ' Looking for StatusCode 500?
            ' This is likely an intermittent service error emitted sometimes by
            ' Amazon MWS. Consider using an exponential retry policy.

        End Try
        Return ServiceStatusComp

    End Function

    ''' <summary>
    ''' Get MarketplaceWebService sample
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetService() As MarketplaceWebService.MarketplaceWebService
        ' ************************************************************************
        ' Instantiate Http Client Implementation of MarketplaceWebService
        ' *                                                                      *
        ' Access Key ID & Secret Acess Key ID, obtained from:                    *
        ' https://aws-portal.amazon.com/gp/aws/developer/account/index.html     *
        ' *                                                                      *
        ' Marketplace ID,Seller ID, obtained from Seller Central                 *
        ' *                                                                      *
        ' IMPORTANT : Operation can take upwards of 2 minutes to complete        *
        ' depending on the size of the report, causing Get report to fail.       *
        ' It is important to not call Get report before it is available (thus    *
        ' returning into Amazon internal error).
        'NOTE: For GetReport, it is vital to read this document:
        'https://images-na.ssl-images-amazon.com/images/G/01/sellerforums/whitepapers/Reports_guide._V176016938_.pdf
        'For more freque report invocation pipelines using messaging techniques,
        'contact MWS developer support.
        ' ************************************************************************
        IsEvServer = True
        Dim config = New MarketplaceWebServiceConfig()
        config.serviceURL = GetUrl()   ' US 

        ' The client applicationName and AApplicationversion is used to validate 
        ' compatibility with Amazon.  These values are used as informational, 
        ' and will not likely affect your application unless incompatibility is
        ' detected.
        ' Caution - the (necessary to set) Client Connection timeout 
        ' can be done on the config. in app.config.

        ' set other configuration settings.
        config.SetUserAgentHeader(applicationName, applicationVersion, Client, _
            "<Parameter 1>", "<Parameter 2>")

        ' create the service.
        Dim service = New MarketplaceWebServiceClient(awsAccessKeyIdScr, awsSecretAscessKeyStr, config)

        ' return the service.
        Return service

    End Function

End Class
