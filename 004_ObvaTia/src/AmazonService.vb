' Requests marketplace web service reports, waits until they finish and streams them into local
' files; for orders it can merge the flat orders report with the by-date status report into one
' output file. A run goes request, poll, look up the report ID, download: GetAReport sends the
' request, CheckForResponse polls, CheckTheResponseWriteReport downloads or writes a header-only
' file, and MergeOrdersWithByDate builds the result. GetAllTheReports and GetFBAShipmentsReports
' drive that order, while GetReport does it inline. The shared TheService client and
' TheReportStatus are read by the helper classes, so both must be set before a download.
Imports MarketplaceWebService
Imports MarketplaceWebService.Model

Public Class AmazonService

    ''' <summary>
    ''' Start mark for the elapsed-time checks. CheckForResponse, CheckTheResponseWriteReport and
    ''' GetReport each reset it when they begin waiting, and the timeout prompts reset it again when
    ''' the user chooses to keep waiting, so only the latest wait is measured.
    ''' </summary>
    Private DoStartTime As DateTime = Now
    ''' <summary>
    ''' Column names of the flat orders report, separated by commas. GetAllTheReports and GetReport
    ''' turn the commas into tabs and store the result in contents, which becomes the only line of
    ''' the output file when the report comes back without data.
    ''' </summary>
    Private Const ContentsOrder As String = "order-id,order-item-id,purchase-date,payments-date,buyer-email,buyer-name,buyer-phone-number,sku,product-name,quantity-purchased,currency,item-price,item-tax,shipping-price,shipping-tax,ship-service-level,recipient-name,ship-address-1,ship-address-2,ship-address-3,ship-city,ship-state,ship-postal-code,ship-country,ship-phone-number,delivery-start-date,delivery-end-date,delivery-time-zone,delivery-Instructions"
    ''' <summary>
    ''' Column names of the FBA shipments report. GetFBAShipmentsReports uses this list as the
    ''' header, and so do GetAllTheReports and GetReport when FBA shipments are asked for.
    ''' </summary>
    Private Const ContentsFBA As String = "amazon-order-id,merchant-order-id,shipment-id,shipment-item-id,amazon-order-item-id,merchant-order-item-id,purchase-date,payments-date,shipment-date,reporting-date,buyer-email,buyer-name,buyer-phone-number,sku,product-name,quantity-shipped,currency,item-price,item-tax,shipping-price,shipping-tax,gift-wrap-price,gift-wrap-tax,ship-service-level,recipient-name,ship-address-1,ship-address-2,ship-address-3,ship-city,ship-state,ship-postal-code,ship-country,ship-phone-number,bill-address-1,bill-address-2,bill-address-3,bill-city,bill-state,bill-postal-code,bill-country,item-promotion-discount,ship-promotion-discount,carrier,tracking-number,estimated-arrival-date,fulfillment-center-id,fulfillment-channel,sales-channel"
    ''' <summary>
    ''' One client shared by every instance. GetAReport creates it only when it is Nothing.
    ''' GetAllTheReports, GetFBAShipmentsReports, GetReport and GetSettementReport replace it on
    ''' each call with one built for the current GetUrl result, so a run started from any of those
    ''' uses the latest country setting.
    ''' </summary>
    Public Shared TheService As MarketplaceWebService.MarketplaceWebService
    ''' <summary>
    ''' Tab-separated header that CheckTheResponseWriteReport and GetReport write as the whole file
    ''' when a report status is not Found. It is Nothing until one of the run methods assigns it, so
    ''' it must be set before CheckTheResponseWriteReport is called directly.
    ''' </summary>
    Private contents As String
    ''' <summary>
    ''' Column map used by FBAStat2Order. Each position is a column of the generated orders-style
    ''' row, and each value is the index of the by-date status field to copy there; -1 means the
    ''' column stays empty. The number of entries fixes how many columns the generated row has. For
    ''' example, an entry of 5 at position 2 would copy status field 5 into output column 2.
    ''' </summary>
    Public Const Stat2Ord4FBAOffetsStr As String = "0,-1,2,-1,-1,-1,-1,11,-1,14,-1,16,17,18,-1,-1,-1,-1,-1,-1,24,25,26,27,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,-1,22,-1,23,-1,-1,-1,-1,-1,-1,-1,-1,-1"
    ''' <summary>
    ''' Split when the instance is created. Its upper bound sizes the row that
    ''' GetFBARecordFromStatusRec builds, so it must have exactly as many entries as the integer
    ''' form.
    ''' </summary>
    Public Stat2Ord4FBAStrAR() As String = Split(Stat2Ord4FBAOffetsStr, ",")
    ''' <summary>
    ''' Integer form of the map, filled on the first FBAStat2Order call and then reused for the life
    ''' of the instance.
    ''' </summary>
    Public Stat2Ord4FBAIntAR() As Integer
    ''' <summary>
    ''' Index of the order-id column in the orders report, taken from that report's header line
    ''' during a merge; 0 is used until a header sets it.
    ''' </summary>
    Private OrderRepIdEn As Short = 0
    ''' <summary>
    ''' Index of the recipient-name column, kept as a string and turned back with CInt where it is
    ''' used. The default 6 applies until an orders header sets it. FBAStat2Order writes AmazonFBA
    ''' into that column of generated rows when it is empty.
    ''' </summary>
    Private OrderRepNameEn As String = CStr(6)
    ''' <summary>
    ''' Counts orders-report lines read by the merges on this instance and carries over from one
    ''' merge to the next. Only the line at which it equals 1 is taken as the header: that line sets
    ''' OrderRepIdEn and OrderRepNameEn and is copied to the output.
    ''' </summary>
    Private RepDateInCnt As Integer = 0
    ''' <summary>
    ''' GetReport copies this into pOutReason when it times out or a status is not Found. This class
    ''' only gives it its empty starting value.
    ''' </summary>
    Public AmazonClassAmazonOngoingStatus As String = ""
    Private applicationName As String = My.MySettings.Default.applicationName
    Private applicationVersion As String = "1.0"
    ''' <summary>
    ''' Seconds GetReport sleeps before its first status poll.
    ''' </summary>
    Public SleepTimeSecs1 As Short = 60
    ''' <summary>
    ''' Seconds GetReport sleeps before each later orders poll, and between by-date and FBA status
    ''' polls.
    ''' </summary>
    Public SleepTimeSecs2 As Short = 40
    ''' <summary>
    ''' Limit in seconds on a single wait before the user is asked whether to keep waiting. The
    ''' report methods overwrite it from TimeOut before they start waiting, and
    ''' CheckTheResponseWriteReport gives up its report-ID search once the limit is passed.
    ''' </summary>
    Public SleepMaxTimeSecs As Short = 360
    ''' <summary>
    ''' Days added to the start when GetAllTheReports replaces an end date older than a year; copied
    ''' from EndTimeDays at the start of each run.
    ''' </summary>
    Public EndTimeDaysDbl As Double = 2
    Private Const downloadOrderHeader As String = "<OrderReports></OrderReports>"
    Private getCallStatus As String = Status.Failed.ToString()
    Private getCallStatusMessage As String = String.Empty
    Private getEventsPerPage As UInteger = 200
    Private getOrderPerPage As UInteger = 1000
    Private getOrderStatus As String = Status.Failed.ToString()
    Private getOrderStatusMessage As String
    Private morePagesExist As Boolean
    Private ordersDoc As System.Xml.XmlDocument
    Private ordersRoot As System.Xml.XmlNode
    Private pageNumber As String = String.Empty
    ''' <summary>
    ''' Prefix put straight in front of each settlement file name with no separator added. A value
    ''' of C:\out would give C:\outNAME, so it needs its trailing backslash for files to land inside
    ''' the folder.
    ''' </summary>
    Private _Directory As String = ""
    ''' <summary>
    ''' Defaults to one day before the instance was created, in local time.
    ''' </summary>
    Private _startDate As DateTime = DateTime.Now.AddDays(-Convert.ToInt64(1))
    ''' <summary>
    ''' Left at DateTime's default until set. GetAllTheReports turns that default into the current
    ''' UTC time. GetFBAShipmentsReports and GetReport treat it like any end older than a year and
    ''' use the start plus 29 days.
    ''' </summary>
    Private _endDate As DateTime
    Private Const invMessageType As String = "_POST_INVENTORY_AVAILABILITY_DATA_"
    ''' <summary>
    ''' Seconds CheckForResponse sleeps before its first status poll.
    ''' </summary>
    Private _SleepTime1 As Short = 90
    ''' <summary>
    ''' Seconds between later polls in CheckForResponse, and between report-ID searches in
    ''' CheckTheResponseWriteReport.
    ''' </summary>
    Private _SleepTime2 As Short = 60
    ''' <summary>
    ''' Each report run copies this into SleepMaxTimeSecs before waiting starts, so it is the
    ''' effective wait limit for those runs.
    ''' </summary>
    Private _TimeOut As Short = 600
    Private _EndTimeDays As Double = 2
    ''' <summary>
    ''' Orders report type that GetAllTheReports requests when the by-date merge is used, and that
    ''' GetReport requests whenever it merges.
    ''' </summary>
    Public RepTypeGetOrderFlagFIleOrdersCon As String = "_GET_FLAT_FILE_ORDERS_DATA_"
    Private Const RepTypeGetOrdersDataActionalCon As String = "_GET_FLAT_FILE_ACTIONABLE_ORDER_DATA_"
    Private Const RepTypeGetOrdersDataCon As String = "_GET_ORDERS_DATA_"
    Public Const RepTypeGetOrdersDataFlatCon As String = "_GET_FLAT_FILE_ORDER_REPORT_DATA_"
    ''' <summary>
    ''' The by-date orders report, whose header the merges scan for amazon-order-id, order-status
    ''' and fulfillment-channel. It is requested alongside the orders report for merges and is the
    ''' default single report type. InvokeGetReportRequestList matches request entries against it.
    ''' </summary>
    Public Const RepTypeGetOrdersDataFlatByDateCon As String = "_GET_FLAT_FILE_ALL_ORDERS_DATA_BY_ORDER_DATE_"
    Public Const RepTypeGetOrdersDateFlagLastUpdate As String = "_GET_FLAT_FILE_ALL_ORDERS_DATA_BY_LAST_UPDATE_"
    ''' <summary>
    ''' FBA shipments report type. GetFBAShipmentsReports requests it, GetReport uses it for FBA
    ''' runs, and a three-report merge requests it as the third report.
    ''' </summary>
    Public Const RepTypeGetFulFilledShipmentsData As String = "_GET_AMAZON_FULFILLED_SHIPMENTS_DATA_"
    Public Const RepType_GET_FBA_FULFILLMENT_INVENTORY_ADJUSTMENTS_DATA As String = "_GET_FBA_FULFILLMENT_INVENTORY_ADJUSTMENTS_DATA_"
    Public Const RepKW_FBA_FIAD As String = "downloadfba_fiad"
    Public Const RepType_GET_AFN_INVENTORY_DATA As String = "_GET_AFN_INVENTORY_DATA_"
    Public Const RepType_GET_FBA_FULFILLMENT_CURRENT_INVENTORY_DATA As String = "_GET_FBA_FULFILLMENT_CURRENT_INVENTORY_DATA_"
    Public Const RepType_GET_FLAT_FILE_OPEN_LISTINGS_DATA As String = "_GET_FLAT_FILE_OPEN_LISTINGS_DATA_"
    Public Const RepType_GET_FBA_FULFILLMENT_CUSTOMER_SHIPMENT_SALES_DATA As String = "_GET_FBA_FULFILLMENT_CUSTOMER_SHIPMENT_SALES_DATA_"
    Public Const RepType_GET_FBA_FULFILLMENT_INVENTORY_RECEIPTS_DATA As String = "_GET_FBA_FULFILLMENT_INVENTORY_RECEIPTS_DATA_"
    Public Const RepKW_FBA_FIRD As String = "downloadfba_fird"
    Public Const RepType_GET_FBA_FULFILLMENT_INVENTORY_SUMMARY_DATA As String = "_GET_FBA_FULFILLMENT_INVENTORY_SUMMARY_DATA_"
    Public Const RepKW_FBA_FISD As String = "downloadfba_fisd"
    Public Const RepType_GET_FBA_MYI_UNSUPPRESSED_INVENTORY_DATA As String = "_GET_FBA_MYI_UNSUPPRESSED_INVENTORY_DATA_"
    Public Const RepKW_FBA_MUID As String = "downloadfba_muid"
    Public Const RepType_GET_FBA_FULFILLMENT_INBOUND_NONCOMPLIANCE_DATA As String = "_GET_FBA_FULFILLMENT_INBOUND_NONCOMPLIANCE_DATA_"
    Public Const RepKW_FBA_FIND As String = "downloadfba_find"
    Public Const RepType_GET_FBA_FULFILLMENT_CUSTOMER_RETURNS_DATA As String = "_GET_FBA_FULFILLMENT_CUSTOMER_RETURNS_DATA_"
    Public Const RepKW_FBA_FCRD As String = "downloadfba_fcrd"
    Public Const RepType_GET_FBA_FULFILLMENT_CUSTOMER_SHIPMENT_REPLACEMENT_DATA As String = "_GET_FBA_FULFILLMENT_CUSTOMER_SHIPMENT_REPLACEMENT_DATA_"
    Public Const RepKW_FBA_FCSRD As String = "downloadfba_fcsrd"
    Public Const RepType_GET_FBA_REIMBURSEMENTS_DATA As String = "_GET_FBA_REIMBURSEMENTS_DATA_"
    Public Const RepKW_FBA_RD As String = "downloadfba_rd"
    Public Const RepType_GET_FBA_ESTIMATED_FBA_FEES_TXT_DATA As String = "_GET_FBA_ESTIMATED_FBA_FEES_TXT_DATA_"
    Public Const RepKW_FBA_EFFTD As String = "downloadfba_efftd"
    Public Const OrdersAPIListOrdersURLXXXCon As String = "https://mws.amazonservices.com/Orders/2011-01-01?AWSAccessKeyId=YOUR_AWS_ACCESS_KEY_ID&Action=ListOrders&MarketplaceId.Id.1=ATVPDKIKX0DER&MarketplaceId.Id.2=A1F83G8C2ARO7P&FulfillmentChannel.Channel.1=MFN&PaymentMethod.1=COD&PaymentMethod.2=CVS&OrderStatus.Status.1=Unshipped&OrderStatus.Status.2=PartiallyShipped&OrderStatus.Status.3=Shipped&OrderStatus.Status.4=Pending&SellerId=YOUR_SELLER_ID&Signature=YOUR_SIGNATURE&SignatureVersion=2&SignatureMethod=HmacSHA256&LastUpdatedAfter=2010-10-04T18:12:21&Timestamp=2010-10-05T18:12:21.687Z&Version=2011-01-01"
    ''' <summary>
    ''' Each of these %name% tokens matches one placeholder in OrdersAPIListOrdersURLCon.
    ''' </summary>
    Public Const KWAccessKey As String = "%accesskey%"
    Public Const kwFunc As String = "%func%"
    Public Const kwMarketPlaceID As String = "%marketplaceid%"
    Public Const KWlastUpdateAfter As String = "%datetimelastupdate%"
    Public Const kwTimeStamp As String = "%timestamp%"
    Public Const OrdersAPIListOrdersURLCon As String = "https://mws.amazonservices.com/Orders/2011-01-01?AWSAccessKeyId=%accesskey%&Action=%func%&MarketplaceId.Id.1=%marketplaceid%&FulfillmentChannel.Channel.1=MFN&OrderStatus.Status.1=shipped&SellerId=YOUR_SELLER_ID&Signature=YOUR_SIGNATURE&SignatureVersion=2&SignatureMethod=HmacSHA256&LastUpdatedAfter=%datetimelastupdate%&Timestamp=%timestamp%&Version=2011-01-01"
    ''' <summary>
    ''' Country code read by GetUrl to pick the endpoint.
    ''' </summary>
    Private _AmaCountry As String = "US"
    ''' <summary>
    ''' Report type GetReport requests when it neither merges nor fetches FBA shipments.
    ''' </summary>
    Private _AmaReportType As String = RepTypeGetOrdersDataFlatByDateCon
    Private Const strOrderDownload As String = "ssn"
    Private Const X509CertificateSubjectName As String = "CN=AWS Certificate,"
    ''' <summary>
    ''' Shared status of the report about to be downloaded. GetReportSample.InvokeGetReport sleeps
    ''' in 10-second steps for as long as it equals Processing. GetAllTheReports and GetReport
    ''' therefore copy the finished order status into it before downloading.
    ''' </summary>
    Public Shared TheReportStatus As String = ""

    Public Property Directory() As String
        Get
            Return _Directory
        End Get
        Set(ByVal value As String)
            _Directory = value
        End Set
    End Property

    ''' <summary>
    ''' Start of the report window for every report method; GetSettementReport uses it as the
    ''' earliest availability date instead.
    ''' </summary>
    Public Property StartDate() As DateTime
        Get
            Return _startDate
        End Get
        Set(ByVal value As DateTime)
            _startDate = value
        End Set
    End Property

    ''' <summary>
    ''' The report methods may write a computed end back here, so reading it after a run shows the
    ''' window actually requested.
    ''' </summary>
    Public Property EndDate() As DateTime
        Get
            Return _endDate
        End Get
        Set(ByVal value As DateTime)
            _endDate = value
        End Set
    End Property

    Public Property SleepTime1() As Short
        Get
            Return _SleepTime1
        End Get
        Set(ByVal value As Short)
            _SleepTime1 = value
        End Set
    End Property

    Public Property SleepTime2() As Short
        Get
            Return _SleepTime2
        End Get
        Set(ByVal value As Short)
            _SleepTime2 = value
        End Set
    End Property

    Public Property TimeOut() As Short
        Get
            Return _TimeOut
        End Get
        Set(ByVal value As Short)
            _TimeOut = value
        End Set
    End Property

    Public Property EndTimeDays() As Double
        Get
            Return _EndTimeDays
        End Get
        Set(ByVal value As Double)
            _EndTimeDays = value
        End Set
    End Property

    Public Property AmaCountry() As String
        Get
            Return _AmaCountry
        End Get
        Set(ByVal value As String)
            _AmaCountry = value
        End Set
    End Property

    Public Property AmaReportType() As String
        Get
            Return _AmaReportType
        End Get
        Set(ByVal value As String)
            _AmaReportType = value
        End Set
    End Property

    ''' <summary>
    ''' Maps AmaCountry to the service endpoint. UK, DE and FR share one endpoint. The match is
    ''' case-sensitive, and any other code, lower case included, falls back to the US endpoint.
    ''' A non-empty serviceURL setting replaces them all.
    ''' </summary>
    Private Function GetUrl() As String
        If My.Settings.serviceURL <> "" Then Return My.Settings.serviceURL
        Select Case AmaCountry
            Case "US"
                Return "https://mws.amazonservices.com"
            Case "CA"
                Return "https://mws.amazonservices.ca"
            Case "UK"
                Return "https://mws-eu.amazonservices.com"
            Case "DE"
                Return "https://mws-eu.amazonservices.com"
            Case "FR"
                Return "https://mws-eu.amazonservices.com"
            Case "JP"
                Return "https://mws.amazonservices.jp"
            Case "CN"
                Return "https://mws.amazonservices.com.cn"
            Case "IT"
                Return "https://mws.amazonservices.com.it"
            Case "IN"
                Return "https://mws.amazonservices.com.in"
        End Select
        Return "https://mws.amazonservices.com"
    End Function

    ''' <summary>
    ''' Sends one report request of type pReportStr for the window pStartDateTime to pEndDateTime
    ''' and hands back the request ID in pOutRequestID. It neither waits for the report nor
    ''' downloads it, so the caller passes that ID on to CheckForResponse and
    ''' CheckTheResponseWriteReport. Returns True once the request call succeeds, whatever
    ''' pWaitForRequestToComplete says. Returns False, with the reason in pOutReason, when the call
    ''' fails or raises an error.
    ''' </summary>
    Private Function GetAReport(ByVal pReportStr As String, ByVal pFFn As String, ByVal pStartDateTime As DateTime, ByVal pEndDateTime As DateTime, _
                                ByRef pOutRequestID As String, Optional ByRef pOutResponseID As String = "", _
                                Optional ByRef pOutRequest As RequestReportRequest = Nothing, _
                                Optional ByVal pDoOrdAndByDate As Boolean = True, Optional ByVal pDoFBAFromByDate As Boolean = False, _
                                Optional ByVal pDoFBAShipments As Boolean = False, Optional ByVal pDoOrdAndByDateAndOtherNotUsed As Boolean = False, _
                                Optional ByVal pWaitForRequestToComplete As Boolean = True, Optional ByRef pOutReason As String = "") As Boolean
        Dim config As MarketplaceWebServiceConfig
        On Error GoTo L2
        CommonSCl.RetB = 0
        pOutReason = ""
        ' The ID outputs are cleared first so a failed request never leaves the caller holding an
        ' ID from an earlier report.
        pOutRequestID = ""
        pOutResponseID = ""
        ' A new request object replaces whatever the caller passed, so pOutRequest returns exactly
        ' what was sent.
        pOutRequest = New RequestReportRequest()
        config = New MarketplaceWebServiceConfig()
        config.ServiceURL = GetUrl()
        config.SetUserAgentHeader(applicationName, applicationVersion, "VB", "<Parameter 1>", "<Parameter 2>")
        ' The client is only built when none exists. One left by an earlier call keeps the
        ' endpoint it was built with, even if AmaCountry has changed since.
        If TheService Is Nothing Then
            TheService = New MarketplaceWebServiceClient("YOUR_AWS_ACCESS_KEY_ID", "YOUR_AWS_SECRET_ACCESS_KEY", config)
        End If
        pOutRequest.Merchant = My.MySettings.Default.merchantId
        pOutRequest.Marketplace = My.MySettings.Default.marketplaceId
        pOutRequest.StartDate = pStartDateTime
        pOutRequest.EndDate = pEndDateTime
        CommonSCl.FnDebug("Get A Report Start=" & pStartDateTime & " end=" & pEndDateTime)
        pOutRequest.ReportType = pReportStr
        If CommonSCl.MyTesting AndAlso pOutRequestID <> "" Then
            GetAReport = True
        ElseIf Not RequestReportSample.InvokeRequestReport(TheService, pOutRequest, pOutRequestID, pOutReason) Then
            ' the request failed, the reason is in pOutReason
        ElseIf Not pWaitForRequestToComplete Then
            GetAReport = True
        Else
            GetAReport = True
        End If
' Common exit, reached normally and, through Resume L1, from the error handler, so the outcome and
' CommonSCl.WhereAt are logged on both paths.
L1:
        CommonSCl.FnDebug("Get A Report Exit " & GetAReport & " " & pOutReason & " where at=" & CommonSCl.WhereAt & " ReqID=" & pOutRequestID)
        Exit Function
' The error is kept in CommonSCl.Ern, Erd and Msg. Under MyTesting, execution halts at Stop so a
' debugger can step into Resume and rerun the failing statement. Error number 57 brings up the
' file-in-use prompt, where Yes reruns the failing statement. Otherwise the message becomes
' pOutReason, and the method leaves through its exit label with its result still False; the
' handlers below follow the same pattern.
L2:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Get A Report Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt
        If CommonSCl.MyTesting Then
            Stop
            Resume
            Resume
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L1
    End Function

    ''' <summary>
    ''' Polls the status of request pRequestID until it leaves Processing, is cancelled, or the user
    ''' gives up at the timeout prompt. pOutReportStatus ends as Found, NoData, a cancelled status,
    ''' TimeOut, or whatever InvokeGetReportRequestList returned. The boxed Boolean result is True
    ''' only for Found or NoData; pID only labels the log lines and reasons.
    ''' </summary>
    Public Function CheckForResponse(ByVal pID As String, ByVal pRequestID As String, ByRef pOutReportStatus As String, _
                                     Optional ByVal pReportType As String = "", Optional ByVal pByReportDateStr As String = "", _
                                     Optional ByRef pOutReason As String = "") As Object
        Dim IsOk As Boolean
        Dim SleepSecs As Short
        Dim ListRequest As GetReportRequestListRequest
        Dim ActualStatus As String = ""
        Dim SecsWaited As Long
        ListRequest = New GetReportRequestListRequest()
        ' Starting at Processing makes the loop run at least once.
        pOutReportStatus = "Processing"
        ListRequest.Merchant = My.MySettings.Default.merchantId
        ListRequest.Marketplace = My.MySettings.Default.marketplaceId
        ' The clock starts here, before the first sleep. With SleepTime1 90, SleepTime2 60 and
        ' SleepMaxTimeSecs 600, polls happen near 90, 150 and so on up to 570 seconds. The prompt
        ' first appears after the poll near 630 seconds.
        DoStartTime = Now
        SleepSecs = SleepTime1
        CommonSCl.FnDebug(pID & " Check For Response Sleeping " & pOutReportStatus & " ReqID=" & pRequestID & " Sleep secs=" & SleepSecs)
        ' SleepSecs only feeds the log; the first sleep reads SleepTime1 directly.
        Threading.Thread.Sleep(SleepTime1 * 1000)
        While pOutReportStatus = "Processing"
            CommonSCl.FnDebug(pID & " Check For Response 1 " & pOutReportStatus)
            ' The same ListRequest is reused on every poll. InvokeGetReportRequestList receives it
            ' by reference and narrows it to pRequestID, and ActualStatus receives the raw
            ' processing status.
            pOutReportStatus = GetReportRequestListSample.InvokeGetReportRequestList(TheService, ListRequest, pRequestID, ActualStatus, "", "", "", "", pOutReason)
            ' A cancelled request ends the wait at once, before any timeout check.
            If ActualStatus <> "" AndAlso ActualStatus.Contains("_CANCELLED_") Then
                pOutReason = "Amazon Cancelled request " & pOutReason & " Status=" & ActualStatus
                Exit While
            End If
            ' Either the mapped status or the raw in-progress status keeps the wait going.
            If pOutReportStatus = "Processing" OrElse (ActualStatus <> "" AndAlso ActualStatus.Contains("_IN_PROGRESS")) Then
                CommonSCl.FnDebug(pID & " Check For Response 2 " & pOutReportStatus & " ReqID=" & pRequestID & " Sleep=" & SleepSecs & " Actual Status=" & ActualStatus)
                SecsWaited = DateDiff(DateInterval.Second, DoStartTime, Now)
                ' Math.Abs makes a negative difference, as from a clock set back, also count
                ' toward the limit.
                If Math.Abs(SecsWaited) > SleepMaxTimeSecs Then
                    CommonSCl.FnDebug("Time out " & SecsWaited & " " & SleepMaxTimeSecs)
                    ' The prompt blocks the thread until answered. Yes restarts the clock; No ends
                    ' the wait with status TimeOut and keeps the last status in pOutReason.
                    CommonSCl.RetB = MsgBox("Time out waiting for Amazon. Click YES to continue waiting or No to terminate", MsgBoxStyle.YesNo)
                    If CommonSCl.RetB = MsgBoxResult.Yes Then
                        DoStartTime = Now
                        CommonSCl.FnDebug("Time out continue " & pID)
                    Else
                        CommonSCl.ConsoleWriteLine("Amazon Timed out Max time=" & SleepMaxTimeSecs & " Time waiting=" & SecsWaited & " seconds ")
                        pOutReason = pOutReportStatus
                        pOutReportStatus = "TimeOut"
                        CommonSCl.FnDebug("Time out error out " & pID & " " & pOutReportStatus)
                        Exit While
                    End If
                End If
                SleepSecs = SleepTime2
                CommonSCl.FnDebug(pID & " Check For Response Sleeping " & pOutReportStatus & " ReqID=" & pRequestID & " Sleep secs=" & SleepSecs)
                Threading.Thread.Sleep(SleepSecs * 1000)
                CommonSCl.FnDebug(pID & " Check For Response WAKEUP retry " & pOutReportStatus & " ReqID=" & pRequestID & " Sleep secs=" & SleepSecs)
            Else
                CommonSCl.FnDebug(pID & " Check For Response break processing " & pOutReportStatus)
            End If
        End While
        ' NoData counts as success, so an empty report still produces a header-only file
        ' downstream. Every other status that is not Found fails with a reason naming that status.
        If pOutReportStatus <> "Found" Then
            If pOutReportStatus <> "" AndAlso pOutReportStatus.ToUpper().Contains("_CANCELLED_") Then
                pOutReason = pID & " Amazon CANCELLED - may have been a duplicate report and must wait up to 4 hours " & pOutReason
            Else
                pOutReason = pID & " 'Amazon did not return 'Found' Amazon Code=(" & pOutReportStatus & ") " & pOutReason
            End If
            IsOk = pOutReportStatus = "NoData"
        Else
            IsOk = True
        End If
L0:
        CommonSCl.FnDebug("Check For Response " & IsOk & " " & pOutReason & " where at=" & CommonSCl.WhereAt & "ID=" & pID & " ReqID=" & pRequestID & " Status=" & pOutReportStatus)
        Return IsOk

        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Check For Response Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt
        If CommonSCl.MyTesting Then
            Stop
            Resume
            Resume
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L0
    End Function

    ''' <summary>
    ''' When pReportStatus is Found, looks up the report ID for pRequestID with GetReportList and
    ''' downloads the finished report into pFFn. Any other status deletes pFFn and writes contents
    ''' as its only line. The boxed Boolean result is True after a successful download.
    ''' pOutReportID, and the two request objects when passed, come back to the caller.
    ''' </summary>
    Public Function CheckTheResponseWriteReport(ByVal pID As String, ByVal pFFn As String, ByVal pRequestID As String, ByVal pReportStatus As String, _
                                                Optional ByRef pOutReportID As String = "", _
                                                Optional ByRef pOutGetReportListRequest As GetReportListRequest = Nothing, _
                                                Optional ByRef pOutGetReportRequest As GetReportRequest = Nothing, _
                                                Optional ByRef pOutReason As String = "") As Object
        Dim IsOk As Boolean
        Dim FileSize As Double
        Dim Writer As IO.StreamWriter
        On Error GoTo L1
        CommonSCl.FnDebug("Check The Response Write Report Entry " & pID & " FFn=" & pFFn & " ReqID=" & pRequestID)
        Select Case pReportStatus
            Case "Found"
                pOutGetReportListRequest = New GetReportListRequest()
                pOutGetReportListRequest.Merchant = My.MySettings.Default.merchantId
                pOutGetReportListRequest.Marketplace = My.MySettings.Default.marketplaceId
                pOutGetReportRequest = New GetReportRequest()
                pOutGetReportRequest.Merchant = My.MySettings.Default.merchantId
                pOutGetReportRequest.Marketplace = My.MySettings.Default.marketplaceId
                ' Repeats the list call until it returns True, SleepTime2 seconds apart, and gives
                ' up once SleepMaxTimeSecs have passed. pOutReportID then holds the report ID found
                ' for pRequestID.
                DoStartTime = Now
                Do While Not GetReportListSample.InvokeGetReportList(TheService, pOutGetReportListRequest, pRequestID, pOutReportID, "", "", pOutReason)
                    If DateDiff(DateInterval.Second, DoStartTime, Now) > SleepMaxTimeSecs Then GoTo L0
                    Threading.Thread.Sleep(SleepTime2 * 1000)
                Loop
                ' FileMode.Create empties an existing pFFn. The stream belongs to the request and
                ' is closed after the download, or at L0 when it is still set there.
                pOutGetReportRequest.Report = IO.File.Open(pFFn, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                ' A report ID of "0" leaves the created file empty and the result False.
                If pOutReportID = "0" Then
                    pOutReason = "ID = 0"
                Else
                    pOutGetReportRequest.ReportId = pOutReportID
                    ' InvokeGetReport first waits while the shared TheReportStatus is Processing,
                    ' so a caller must have set it to the finished status before this point.
                    If GetReportSample.InvokeGetReport(TheService, pOutGetReportRequest, pOutReason) Then
                        pOutGetReportRequest.Report.Close()
                        ' The size is read after Close so that all buffered bytes are on disk.
                        FileSize = My.Computer.FileSystem.GetFileInfo(pFFn).Length
                        CommonSCl.FnDebug("Check The Response Write Report, File size=" & Format(FileSize, "#,###,##0") & " Name=" & pFFn)
                        IsOk = True
                    End If
                End If
            Case Else
                ' The file is deleted and written fresh rather than appended to, so pFFn holds
                ' only the header line afterwards.
                CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report but " & pReportStatus & " " & pID)
                pOutReason = "Status not good " & pReportStatus
                If IO.File.Exists(pFFn) Then
                    IO.File.Delete(pFFn)
                End If
                Writer = New IO.StreamWriter(pFFn)
                Writer.WriteLine(contents)
                Writer.Close()
                IsOk = pReportStatus = "NoData"
                IsOk = True
        End Select
L0:
        CommonSCl.FnDebug("Check The Response Exit " & IsOk & " " & pOutReason & " where at=" & CommonSCl.WhereAt & " resp=" & pReportStatus & " ID=" & pID & " Out FileSize=" & FileSize & " ReqID=" & pRequestID)
        ' Errors while closing are ignored from here on, so a failure in the final close cannot
        ' re-enter the handler.
        On Error Resume Next
        If pOutGetReportRequest IsNot Nothing AndAlso pOutGetReportRequest.Report IsNot Nothing Then
            pOutGetReportRequest.Report.Close()
        End If
        Return IsOk
' Same pattern as GetAReport's handler; the file-in-use prompt also names pFFn so the user knows
' which file to release.
L1:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Check The Response  Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt & " ID=" & pID
        If CommonSCl.MyTesting Then
            Stop
            Resume
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & pFFn & vbCrLf & vbCrLf & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L0
    End Function

    ''' <summary>
    ''' Builds pFFn from two files already downloaded beside it: the by-date status report (base
    ''' name plus ByDate) and the orders report (base name plus OrdersData). Status rows are held in
    ''' memory, and the orders rows are copied with their header. Rows whose order has a status
    ''' starting with Cancel are dropped. When pDoFBAFromByDate is set without pDoFBAShipments, each
    ''' status row that no order matched becomes an orders-style row and is appended.
    ''' </summary>
    Private Function MergeOrdersWithByDate(ByVal pFFn As String, Optional ByVal pDoFBAFromByDate As Boolean = False, _
                                           Optional ByVal pDoFBAShipments As Boolean = False, _
                                           Optional ByVal pDoOrdAndByDateAndOtherNotUsed As Boolean = False, _
                                           Optional ByRef pOutReason As String = "") As Boolean
        Dim FulfillChannelEn As Short
        Dim ChannelAR() As String
        Dim OrderIdAR() As String
        Dim AmazonOrderIdEn As Short
        Dim StatCnt As Integer
        Dim StatRecAR() As String
        Dim UsedAR() As Boolean
        Dim StatusAR() As String
        Dim OrderStatusEn As Short
        Dim ByDateFFn As String, FBAFFn As String, OrdersFFn As String
        Dim I As Integer = 0
        Dim LineCnt As Integer
        Dim TheLine As String = ""
        OrdersFFn = ""
        ByDateFFn = ""
        FBAFFn = ""
        On Error GoTo L1
        CommonSCl.RetB = 0
        pOutReason = ""
        Dim IsCancelled As Boolean
        Dim OrderId As String
        CommonSCl.FnDebug("Merget Orders with By Date Entry " & pFFn & " By Date=" & pDoFBAFromByDate & " Do FBA=" & pDoFBAShipments)
        StatCnt = 0
        AmazonOrderIdEn = 0
        ' Defaults for the status and channel columns, kept when the header does not name them.
        OrderStatusEn = 4
        FulfillChannelEn = 6
        LineCnt = 0
        ' Arrays start with 501 slots and grow by 500 as rows arrive.
        ReDim OrderIdAR(500)
        ReDim StatusAR(500)
        ReDim StatRecAR(StatCnt + 500)
        ReDim UsedAR(StatCnt + 500)
        ReDim ChannelAR(StatCnt + 500)
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "OrdersData"
        OrdersFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "ByDate"
        ByDateFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "FBA"
        FBAFFn = Join(CommonSCl.sAR, ".")
        ' Fixed file numbers 1, 2, 3 and 5 are used, so none of them may be open elsewhere in the
        ' program while the merge runs.
        FileOpen(1, OrdersFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        FileOpen(3, ByDateFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        If pDoOrdAndByDateAndOtherNotUsed Then
            FileOpen(5, FBAFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        End If
        ' OpenMode.Output empties pFFn before writing.
        FileOpen(2, pFFn, OpenMode.Output)
        Do While Not EOF(3)
            TheLine = LineInput(3)
            LineCnt = LineCnt + 1
            CommonSCl.sAR = Split(TheLine, vbTab)
            CommonSCl.sarCnt = UBound(CommonSCl.sAR)
            If CommonSCl.sarCnt < 1 Then
                pOutReason = "Get All Data=" & TheLine
                CommonSCl.FnDebug(pOutReason)
                CommonSCl.ConsoleWriteLine(pOutReason)
            End If
            ' The first line is the header; it only sets the column indexes and is not stored as a
            ' status row.
            If LineCnt = 1 Then
                For I = 0 To CommonSCl.sarCnt - 1
                    If CommonSCl.sAR(I) = "amazon-order-id" Then
                        AmazonOrderIdEn = I
                    ElseIf CommonSCl.sAR(I) = "order-status" Then
                        OrderStatusEn = I
                    ElseIf CommonSCl.sAR(I) = "fulfillment-channel" Then
                        FulfillChannelEn = I
                    End If
                Next
            Else
                ' After 501 rows (indexes 0 to 500), StatCnt is 501 and above the bound of 500, so
                ' all the arrays grow together to 1001 slots and stay parallel.
                If StatCnt > UBound(OrderIdAR) Then
                    ReDim Preserve OrderIdAR(StatCnt + 500)
                    ReDim Preserve StatusAR(StatCnt + 500)
                    ReDim Preserve StatRecAR(StatCnt + 500)
                    ReDim Preserve UsedAR(StatCnt + 500)
                    ReDim Preserve ChannelAR(StatCnt + 500)
                End If
                ' The whole line is kept so that GetFBARecordFromStatusRec can rebuild an FBA row
                ' from it later.
                StatRecAR(StatCnt) = TheLine
                OrderIdAR(StatCnt) = CommonSCl.sAR(AmazonOrderIdEn)
                StatusAR(StatCnt) = CommonSCl.sAR(OrderStatusEn)
                ChannelAR(StatCnt) = CommonSCl.sAR(FulfillChannelEn)
                StatCnt = StatCnt + 1
            End If
        Loop
        ' The arrays are trimmed to the rows read. With no data rows, StatCnt - 1 is -1, which
        ' gives empty arrays, and the lookup loops below then do nothing.
        ReDim Preserve OrderIdAR(StatCnt - 1)
        ReDim Preserve StatusAR(StatCnt - 1)
        ReDim Preserve StatRecAR(StatCnt - 1)
        ReDim Preserve UsedAR(StatCnt - 1)
        FileClose(3)
        ' Orders rows are streamed rather than stored, so memory grows only with the status
        ' report.
        Do While Not EOF(1)
            TheLine = LineInput(1)
            RepDateInCnt = RepDateInCnt + 1
            CommonSCl.sAR = Split(TheLine, vbTab)
            CommonSCl.sarCnt = UBound(CommonSCl.sAR)
            ' The orders header is copied unchanged, so the output keeps the orders column layout,
            ' and any FBA rows appended later follow the map's layout.
            If RepDateInCnt = 1 Then
                PrintLine(2, TheLine)
                For I = 0 To CommonSCl.sarCnt - 1
                    If CommonSCl.sAR(I) = "order-id" Then
                        OrderRepIdEn = I
                    ElseIf CommonSCl.sAR(I) = "recipient-name" Then
                        OrderRepNameEn = CStr(I)
                    End If
                Next
            Else
                OrderId = CommonSCl.sAR(OrderRepIdEn)
                IsCancelled = False
                ' Linear search: each orders row scans the status rows from the start and stops at
                ' the first match. With 2,000 orders and 3,000 status rows, up to 6,000,000
                ' comparisons are made. When an order ID appears twice in the status report, only
                ' the first status counts.
                For I = 0 To StatCnt - 1
                    If OrderId = OrderIdAR(I) Then
                        UsedAR(I) = True
                        ' StartsWith is case-sensitive and matches Cancelled or any other status
                        ' beginning with Cancel.
                        IsCancelled = StatusAR(I).StartsWith("Cancel")
                        Exit For
                    End If
                Next
                ' Orders without any status row are kept.
                If Not IsCancelled Then
                    PrintLine(2, TheLine)
                Else
                    CommonSCl.FnDebug("Skipping Cancelled order " & OrderId)
                End If
            End If
        Loop
        ' And evaluates both flags. The rows marked used are the ones some order matched, so only
        ' the others are turned into FBA rows.
        If pDoFBAFromByDate And Not pDoFBAShipments Then
            For I = 0 To StatCnt - 1
                If Not UsedAR(I) Then
                    ' An empty string comes back when the mapping fails, and such rows are left
                    ' out.
                    TheLine = GetFBARecordFromStatusRec(StatRecAR(I), "")
                    If TheLine <> "" Then
                        PrintLine(2, TheLine)
                    End If
                End If
            Next
        End If
        FileClose(1, 2)
        If Not CommonSCl.MyTesting And Not CommonSCl.MyComputer Then
            AmazonSupport.TheFFn = OrdersFFn
            If Not My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
            AmazonSupport.TheFFn = ByDateFFn
            If Not My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
        End If
        MergeOrdersWithByDate = True
L0:
        ' Every file the merge opened is closed here, also after an error or a three-report run.
        FileClose(1, 2, 3, 5)
        ' Deleting comes after the closes above, since files still open under these numbers could
        ' not be removed.
        If Not CommonSCl.MyTesting And Not CommonSCl.MyComputer Then
            CommonSCl.FnDebug("Merge Orders With ByDate Deleting ByDate and Order Files ")
            AmazonSupport.TheFFn = OrdersFFn
            If AmazonSupport.TheFFn <> "" AndAlso My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
            AmazonSupport.TheFFn = ByDateFFn
            If AmazonSupport.TheFFn <> "" AndAlso My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
        End If
        CommonSCl.FnDebug("Merge Orders With ByDate Exit " & MergeOrdersWithByDate & " " & pOutReason & " where at=" & CommonSCl.WhereAt)
        Exit Function
' Same pattern as GetAReport's handler, except that under MyTesting it returns False without
' offering Resume.
L1:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Merge Orders With ByDate  Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt
        If CommonSCl.MyTesting Then
            Stop
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L0
    End Function

    ''' <summary>
    ''' Runs a whole orders download and returns True once the final file is written. With
    ''' pDoFBAShipments alone, it only fetches the FBA shipments report. Otherwise it requests the
    ''' by-date report, plus the FBA report for three-report runs, then the orders report. It waits
    ''' for the orders report, waits for and downloads the others, downloads the orders report, and
    ''' merges into pFFn when pDoOrderMerge is set. pDoOrdAndByDateAndFBAShips adds an FBA shipments
    ''' download, to its own file.
    ''' </summary>
    Public Function GetAllTheReports(ByVal pFFn As String, Optional ByVal pDoOrdAndByDate As Boolean = True, _
                                     Optional ByVal pReportType As String = "", Optional ByVal pDoFBAFromByDate As Boolean = False, _
                                     Optional ByVal pDoFBAShipments As Boolean = False, Optional ByVal pDoOrdAndByDateAndOtherNotUsed As Boolean = False, _
                                     Optional ByVal pDoOrdAndByDateAndFBAShips As Boolean = False, Optional ByRef pFFnFBA As String = "", _
                                     Optional ByVal pDoOrderMerge As Boolean = True, Optional ByRef pOutReason As String = "") As Boolean
        Dim NoDate As DateTime
        Dim config As MarketplaceWebServiceConfig
        Dim ByDateFFn As String, FBAFFn As String, OrdersFFn As String
        Dim EndDT As DateTime
        Dim FBAFFnToUse As String, ReportTypeStr As String
        Dim ByDateStatus As String, FBAStatus As String, OrderStatus As String
        Dim ByDateReqID As String, FBAReqID As String, OrderReqID As String
        Dim StartDT As DateTime
        Dim ListRequest As GetReportRequestListRequest
        Dim TmpStr As String = ""
        OrdersFFn = ""
        ByDateFFn = ""
        FBAFFn = ""
        OrderReqID = ""
        ByDateReqID = ""
        FBAReqID = ""
        On Error GoTo L2
        ' The FBA shipments file defaults to pFFn itself.
        FBAFFnToUse = pFFnFBA
        If FBAFFnToUse = "" Then
            FBAFFnToUse = pFFn
        End If
        OrderStatus = ""
        ByDateStatus = ""
        FBAStatus = ""
        CommonSCl.FnDebug("Get All The Reports Entry " & pFFn & " Both=" & pDoOrdAndByDate & " FBAFrom=" & pDoFBAFromByDate & " FBAShips=" & pDoFBAShipments & " ThreeReps=" & pDoOrdAndByDateAndOtherNotUsed)
        CommonSCl.WhereAt = "GR Entry"
        If pDoFBAShipments Then
            ' For a combined run without its own FBA name, ___FBA is added before the first dot of
            ' the file name, so C:\out\orders.txt becomes C:\out\orders___FBA.txt. A name with no
            ' folder part, or no dot in the file name, is used unchanged.
            If pDoOrdAndByDateAndFBAShips AndAlso pFFnFBA = "" Then
                CommonSCl.sAR = Split(FBAFFnToUse, "\")
                CommonSCl.sarCnt = UBound(CommonSCl.sAR)
                If CommonSCl.sarCnt > 0 Then
                    CommonSCl.sAR2 = Split(CommonSCl.sAR(CommonSCl.sarCnt), ".")
                    CommonSCl.sar2Cnt = UBound(CommonSCl.sAR2)
                    If CommonSCl.sar2Cnt > 0 Then
                        CommonSCl.sAR2(0) &= "___FBA"
                        CommonSCl.sAR(CommonSCl.sarCnt) = Join(CommonSCl.sAR2, ".")
                    End If
                    FBAFFnToUse = Join(CommonSCl.sAR, "\")
                End If
            End If
            ' In a combined run, the FBA report is only requested here, without waiting. FBAReqID
            ' keeps its ID, so the call after the merge makes no second request and just waits and
            ' downloads. When run alone, the call waits and downloads at once, and the method then
            ' ends.
            GetAllTheReports = GetFBAShipmentsReports(FBAFFnToUse, Not pDoOrdAndByDateAndFBAShips, True, FBAReqID, "", pOutReason)
            If Not pDoOrdAndByDateAndFBAShips Then
                GoTo L1
            End If
        End If
        config = New MarketplaceWebServiceConfig()
        config.ServiceURL = GetUrl()
        config.SetUserAgentHeader(applicationName, applicationVersion, "VB", "<Parameter 1>", "<Parameter 2>")
        ' Same naming as in MergeOrdersWithByDate, so both methods work on the same intermediate
        ' files.
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "OrdersData"
        OrdersFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "ByDate"
        ByDateFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "FBA"
        FBAFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.WhereAt = "GR MWS SERVICE"
        ' A new client is built on every run so that it uses the current GetUrl result.
        TheService = New MarketplaceWebServiceClient("YOUR_AWS_ACCESS_KEY_ID", "YOUR_AWS_SECRET_ACCESS_KEY", config)
        StartDT = StartDate
        EndDT = EndDate
        EndTimeDaysDbl = EndTimeDays
        ' NoDate is DateTime's default, so an unset EndDate means now in UTC, while StartDate
        ' defaults to local time.
        If EndDT <= NoDate Then
            EndDT = Now.ToUniversalTime()
        End If
        ' An end more than a year before today is replaced by the start plus EndTimeDays days and
        ' written back to EndDate. With EndTimeDays 2, a start of 08:00 on one day gives an end of
        ' 08:00 two days later.
        If EndDT < DateAdd(DateInterval.Year, -1, Today) Then
            EndDT = DateAdd(DateInterval.Day, EndTimeDaysDbl, StartDT)
            EndDate = EndDT
        End If
        CommonSCl.WhereAt = "GR TOPST"
        TmpStr = Format(StartDT, "HH:ss:mm")
        If TmpStr <> "00:00:00" Then
            ToPST(StartDT, True)
        End If
        TmpStr = Format(EndDT, "HH:ss:mm")
        If TmpStr <> "00:00:00" Then
            ToPST(EndDT, False)
        End If
        ' A reversed window makes no requests and returns False with the reason, but still passes
        ' the cleanup at L1.
        If StartDT > EndDT Then
            pOutReason = "Start Date/Time > End Date/Time " & StartDT & " > " & EndDT
            CommonSCl.FnDebug("Get Report " & pOutReason)
        Else
            ' TimeOut becomes the wait limit used by CheckForResponse and
            ' CheckTheResponseWriteReport.
            SleepMaxTimeSecs = TimeOut
            EndTimeDaysDbl = EndTimeDays
            ReportTypeStr = RepTypeGetOrderFlagFIleOrdersCon
            ' The by-date report is requested before the orders report. Each request ID starts
            ' empty, so every report is requested once per run.
            If pDoOrdAndByDate OrElse pDoOrdAndByDateAndOtherNotUsed Then
                If ByDateReqID = "" Then
                    If Not GetAReport(RepTypeGetOrdersDataFlatByDateCon, ByDateFFn, StartDT, EndDT, ByDateReqID, "", Nothing, True, False, False, False, True, pOutReason) Then
                        pOutReason = "By Date Failed " & pOutReason
                        GoTo L1
                    End If
                End If
                If pDoOrdAndByDateAndOtherNotUsed Then
                    If FBAReqID = "" Then
                        If Not GetAReport(RepTypeGetFulFilledShipmentsData, FBAFFn, StartDT, EndDT, FBAReqID, "", Nothing, True, False, False, False, True, pOutReason) Then
                            pOutReason = "FBA FulFill Failed " & pOutReason
                            GoTo L1
                        End If
                    End If
                End If
            Else
                ' Without the merge, the orders report goes to ProdPath & type & ".valbevo", for
                ' example ProdPath & "_GET_FLAT_FILE_ALL_ORDERS_DATA_BY_ORDER_DATE_.valbevo",
                ' rather than to pFFn.
                If pReportType = "" Then
                    TmpStr = RepTypeGetOrdersDataFlatByDateCon
                Else
                    TmpStr = pReportType
                End If
                OrdersFFn = CommonSCl.ProdPath & TmpStr & ".valbevo"
                ReportTypeStr = TmpStr
            End If
            If OrderReqID = "" Then
                ' The orders report is requested with the flat orders type for a merge, or with
                ' the single-report type otherwise.
                If Not GetAReport(ReportTypeStr, OrdersFFn, StartDT, EndDT, OrderReqID, "", Nothing, True, False, False, False, True, pOutReason) Then
                    pOutReason = "Get Order Failed " & pOutReason
                    GoTo L1
                End If
            End If
            CommonSCl.WhereAt = "GR BOTH "
            ListRequest = New GetReportRequestListRequest()
            ListRequest.Merchant = My.MySettings.Default.merchantId
            ListRequest.Marketplace = My.MySettings.Default.marketplaceId
            ' The orders status is polled first. If that fails, the method falls through to L1 and
            ' returns False, as a GoTo would.
            If Not CheckForResponse("OrderData", OrderReqID, OrderStatus, pReportType, "", pOutReason) Then
                pOutReason = "Order Data Check for Status failed " & pOutReason
            Else
                If pDoOrdAndByDate OrElse pDoOrdAndByDateAndOtherNotUsed Then
                    CommonSCl.WhereAt = "GR Both or 3 "
                    ' The by-date report is waited for and downloaded before the orders report, so
                    ' the merge finds ByDateFFn on disk.
                    If Not CheckForResponse("ByDate", ByDateReqID, ByDateStatus, "", "", pOutReason) Then
                        pOutReason = "By Date Check for Status failed " & pOutReason
                        GoTo L1
                    End If
                    If Not CheckTheResponseWriteReport("BD", ByDateFFn, ByDateReqID, ByDateStatus, "", Nothing, Nothing, pOutReason) Then
                        pOutReason = "FBA for Status failed " & pOutReason
                        GoTo L1
                    End If
                    If pDoOrdAndByDateAndOtherNotUsed Then
                        CommonSCl.WhereAt = "GR  3 "
                        If Not CheckForResponse("FBA", FBAReqID, FBAStatus, "", "", pOutReason) Then
                            pOutReason = "FBA for Status failed " & pOutReason
                            GoTo L1
                        End If
                        If Not CheckTheResponseWriteReport("FBA", FBAFFn, FBAReqID, FBAStatus, "", Nothing, Nothing, pOutReason) Then
                            pOutReason = "FBA for Status failed " & pOutReason
                            GoTo L1
                        End If
                    End If
                End If
                DoStartTime = Now
                CommonSCl.WhereAt = "GR waiting "
                CommonSCl.ConsoleWriteLine("Waiting for Amazon Report ")
                ' InvokeGetReport waits while TheReportStatus is Processing, so the finished order
                ' status is stored here before the downloads below.
                TheReportStatus = OrderStatus
                If Not pDoFBAShipments Then
                    ' The header chosen here is what a header-only file will contain if the orders
                    ' report has no data.
                    contents = Replace(ContentsOrder, ",", vbTab)
                Else
                    contents = Replace(ContentsFBA, ",", vbTab)
                End If
                CommonSCl.WhereAt = "GR STatus  " & OrderStatus
                ' The old output is deleted first so that a failed run leaves no stale file
                ' behind.
                If IO.File.Exists(pFFn) Then
                    IO.File.Delete(pFFn)
                End If
                ' A NoData status leaves a header-only OrdersFFn, and the merge then copies just
                ' that header.
                If Not CheckTheResponseWriteReport("OD", OrdersFFn, OrderReqID, OrderStatus, "", Nothing, Nothing, pOutReason) Then
                    pOutReason = "Check The Response failed " & pOutReason
                Else
                    If pDoOrderMerge Then
                        If Not MergeOrdersWithByDate(pFFn, pDoFBAFromByDate, pDoFBAShipments, pDoOrdAndByDateAndOtherNotUsed, pOutReason) Then
                            pOutReason = "Merge Failed " & pOutReason
                            GoTo L1
                        End If
                    End If
                    GetAllTheReports = True
                    CommonSCl.WhereAt = "GR exit   "
                    If pDoFBAShipments Then
                        If pDoOrdAndByDateAndFBAShips Then
                            ' The combined FBA download runs last, and its result replaces the
                            ' merge result as the return value.
                            GetAllTheReports = GetFBAShipmentsReports(FBAFFnToUse, True, pDoOrdAndByDateAndFBAShips, FBAReqID, "", pOutReason)
                        End If
                    End If
                End If
            End If
        End If
L1:
        ' Removes a merge's intermediate OrdersData and ByDate files on every exit unless
        ' MyTesting or MyComputer is set. The FBA file and a single report are kept.
        If Not CommonSCl.MyTesting AndAlso Not CommonSCl.MyComputer AndAlso pDoOrderMerge Then
            CommonSCl.FnDebug("Get All The Report Deleting ByDate and Order Files ")
            AmazonSupport.TheFFn = OrdersFFn
            If AmazonSupport.TheFFn <> "" AndAlso My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
            AmazonSupport.TheFFn = ByDateFFn
            If AmazonSupport.TheFFn <> "" AndAlso My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
        End If
        CommonSCl.FnDebug("Get All The Report Exit " & GetAllTheReports & " " & pOutReason & " where at=" & CommonSCl.WhereAt)
        Exit Function
' Same pattern as GetAReport's handler; it leaves through L1 so the intermediate files are still
' cleaned up.
L2:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Get Report Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt
        If CommonSCl.MyTesting Then
            Stop
            Resume
            Resume
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L1
    End Function

    ''' <summary>
    ''' Requests the FBA shipments report for the window, unless pDoRequest is False or
    ''' pRequestFBAID already holds an ID. When pWaitFor is set, it waits for the report and
    ''' downloads it into pFFn. With pWaitFor False, it returns True right after the request and
    ''' leaves the ID in pRequestFBAID for a later call that waits and downloads.
    ''' </summary>
    Public Function GetFBAShipmentsReports(ByVal pFFn As String, Optional ByVal pWaitFor As Boolean = True, _
                                           Optional ByVal pDoRequest As Boolean = True, Optional ByRef pRequestFBAID As String = "", _
                                           Optional ByVal pReportStatusFBA As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim config As MarketplaceWebServiceConfig
        Dim FBAFFn As String
        Dim EndDT As DateTime
        Dim StartDT As DateTime
        Dim TmpStr As String = ""
        FBAFFn = ""
        On Error GoTo L2
        CommonSCl.FnDebug("Get FBA Shipments Reports " & pFFn)
        CommonSCl.WhereAt = "GFBAR Entry"
        ' The FBA header is set first, so a no-data status writes the FBA column names.
        contents = Replace(ContentsFBA, ",", vbTab)
        config = New MarketplaceWebServiceConfig()
        config.ServiceURL = GetUrl()
        config.SetUserAgentHeader(applicationName, applicationVersion, "VB", "<Parameter 1>", "<Parameter 2>")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "FBA"
        FBAFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.WhereAt = "GR FBA MWS SERVICE"
        TheService = New MarketplaceWebServiceClient("YOUR_AWS_ACCESS_KEY_ID", "YOUR_AWS_SECRET_ACCESS_KEY", config)
        StartDT = StartDate
        EndDT = EndDate
        ' There is no separate unset-end case here. The default EndDate is older than a year, so
        ' the window becomes the start plus 29 days, and that end is written back to EndDate.
        If EndDT < DateAdd(DateInterval.Year, -1, Today) Then
            EndDT = DateAdd(DateInterval.Day, 29, StartDT)
            EndDate = EndDT
        End If
        CommonSCl.WhereAt = "GR FBA TOPST"
        TmpStr = Format(StartDT, "HH:ss:mm")
        If TmpStr <> "00:00:00" Then
            ToPST(StartDT, True)
        End If
        TmpStr = Format(EndDT, "HH:ss:mm")
        If TmpStr <> "00:00:00" Then
            ToPST(EndDT, False)
        End If
        If StartDT > EndDT Then
            pOutReason = "Start Date/Time > End Date/Time " & StartDT & " > " & EndDT
            CommonSCl.FnDebug("Get FBA Report " & pOutReason)
        Else
            ' TimeOut is copied into SleepMaxTimeSecs here as well, since this method can run
            ' without GetAllTheReports.
            SleepMaxTimeSecs = TimeOut
            EndTimeDaysDbl = EndTimeDays
            If pDoRequest Then
                If pRequestFBAID = "" Then
                    If Not GetAReport(RepTypeGetFulFilledShipmentsData, pFFn, StartDT, EndDT, pRequestFBAID, "", Nothing, True, False, False, False, True, pOutReason) Then
                        pOutReason = "FBA FulFill Failed " & pOutReason
                        GoTo L1
                    End If
                End If
            End If
            CommonSCl.WhereAt = "GR FBA BOTH "
            CommonSCl.WhereAt = "GR  3 "
            If pWaitFor Then
                ' pReportStatusFBA is passed by value, so the status found here does not return to
                ' the caller.
                If Not CheckForResponse("FBA", pRequestFBAID, pReportStatusFBA, "", "", pOutReason) Then
                    pOutReason = "FBA failed " & pOutReason
                    GoTo L1
                End If
                ' TheReportStatus is not set in this method, so InvokeGetReport uses whatever
                ' value an earlier run left; that value must not be Processing.
                If Not CheckTheResponseWriteReport("FBA", pFFn, pRequestFBAID, pReportStatusFBA, "", Nothing, Nothing, pOutReason) Then
                    pOutReason = "FBA for Status failed " & pOutReason
                    GoTo L1
                End If
            End If
            GetFBAShipmentsReports = True
            CommonSCl.WhereAt = "GR FBA exit   "
        End If
L1:
        CommonSCl.FnDebug("Get Report Exit " & GetFBAShipmentsReports & " " & pOutReason & " where at=" & CommonSCl.WhereAt)
        Exit Function
L2:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Get Report Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt
        If CommonSCl.MyTesting Then
            Stop
            Resume
            Resume
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L1
    End Function

    ''' <summary>
    ''' Does a full orders download in one method, with its own polling instead of CheckForResponse.
    ''' With pDoOrdAndByDate and no FBA, it requests the by-date report, the FBA report for
    ''' three-report runs, and the flat orders report. It downloads the orders report to OrdersFFn,
    ''' then polls for and downloads the by-date report and merges the two into pFFn. Otherwise it
    ''' fetches a single report, FBA shipments or AmaReportType, which goes to pFFn when
    ''' pDoOrdAndByDate is False.
    ''' </summary>
    Public Function GetReport(ByVal pFFn As String, Optional ByVal pDoOrdAndByDate As Boolean = True, _
                              Optional ByVal pReportType As String = "", Optional ByVal pDoFBAFromByDate As Boolean = False, _
                              Optional ByVal pDoFBAShipments As Boolean = False, Optional ByVal pDoOrdAndByDateAndOtherNotUsed As Boolean = False, _
                              Optional ByRef pOutReason As String = "") As Boolean
        Dim DoDebug As Boolean = False
        Dim config As MarketplaceWebServiceConfig
        Dim ByDateFFn As String, FBAFFn As String, OrdersFFn As String
        Dim ByDateFileNo As Integer, FBAFileNo As Integer, OrdersFileNo As Integer, OutFileNo As Integer
        Dim I As Integer = 0
        Dim EndDT As DateTime
        Dim ByDateReqID As String
        Dim FBARequest As RequestReportRequest
        Dim FBAReqID As String
        Dim ByDateRequest As RequestReportRequest, OrderRequest As RequestReportRequest
        Dim OrderReqID As String
        Dim StartDT As DateTime
        Dim TheLine As String = ""
        OrdersFFn = ""
        ByDateFFn = ""
        FBAFFn = ""
        OrdersFileNo = 1
        ByDateFileNo = 3
        OutFileNo = 2
        FBAFileNo = 5
        On Error GoTo L7
        Dim Writer As IO.StreamWriter
        Dim ByDateStatus As String, FBAStatus As String, OrderStatus As String
        Dim ListRequest As GetReportRequestListRequest
        Dim TheAmazonClass As Object
        Dim SecsWaited As Long
        Dim ByDateReportID As String, OrderReportID As String
        Dim ReportRequest As GetReportRequest
        Dim ReportListRequest As GetReportListRequest
        Dim NameAR() As String
        Dim NameCnt As Short, FulfillChannelEn As Short
        Dim ChannelAR() As String, OrderIdAR() As String
        Dim AmazonOrderIdEn As Short
        Dim StatCnt As Integer
        Dim StatRecAR() As String
        Dim UsedAR() As Boolean
        Dim StatusAR() As String
        Dim OrderStatusEn As Short
        Dim LineCnt As Integer
        Dim IsCancelled As Boolean
        Dim OrderId As String
        CommonSCl.FnDebug("Get Report Entry " & pFFn & " ByDate=" & pDoOrdAndByDate & " FBA by Date" & pDoFBAFromByDate & " DoFBA=" & pDoFBAShipments & " Type=" & pReportType)
        CommonSCl.WhereAt = "GR Entry"
        config = New MarketplaceWebServiceConfig()
        config.ServiceURL = GetUrl()
        config.SetUserAgentHeader(applicationName, applicationVersion, "VB", "<Parameter 1>", "<Parameter 2>")
        ' Same naming as in MergeOrdersWithByDate, so the intermediate files have the same names
        ' in both paths.
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "OrdersData"
        OrdersFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "ByDate"
        ByDateFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.sAR = Split(pFFn, ".")
        CommonSCl.sarCnt = UBound(CommonSCl.sAR)
        CommonSCl.sAR(0) = CommonSCl.sAR(0) & "FBA"
        FBAFFn = Join(CommonSCl.sAR, ".")
        CommonSCl.WhereAt = "GR MWS SERVICE"
        TheService = New MarketplaceWebServiceClient("YOUR_AWS_ACCESS_KEY_ID", "YOUR_AWS_SECRET_ACCESS_KEY", config)
        OrderRequest = New RequestReportRequest()
        ByDateRequest = New RequestReportRequest()
        FBARequest = New RequestReportRequest()
        OrderRequest.Merchant = My.MySettings.Default.merchantId
        OrderRequest.Marketplace = My.MySettings.Default.marketplaceId
        FBARequest.Merchant = My.MySettings.Default.merchantId
        FBARequest.Marketplace = My.MySettings.Default.marketplaceId
        If DoDebug Or CommonSCl.MyComputer Then
            CommonSCl.FnDebug("Get Report ME=" & My.MySettings.Default.merchantId)
            CommonSCl.FnDebug("Get Report MA=" & My.MySettings.Default.marketplaceId)
        End If
        StartDT = StartDate
        EndDT = EndDate
        ' As in GetFBAShipmentsReports, an end older than a year, the default included, becomes
        ' the start plus 29 days.
        If EndDT < DateAdd(DateInterval.Year, -1, Today) Then
            EndDT = DateAdd(DateInterval.Day, 29, StartDT)
            EndDate = EndDT
        End If
        CommonSCl.WhereAt = "GR TOPST"
        TheLine = Format(StartDT, "HH:ss:mm")
        If TheLine <> "00:00:00" Then
            ToPST(StartDT, True)
        End If
        TheLine = Format(EndDT, "HH:ss:mm")
        If TheLine <> "00:00:00" Then
            ToPST(EndDT, False)
        End If
        If StartDT > EndDT Then
            pOutReason = "Start Date/Time > End Date/Time " & StartDT & " > " & EndDT
            CommonSCl.FnDebug("Get Report " & pOutReason)
        Else
            OrderRequest.StartDate = StartDT
            OrderRequest.EndDate = EndDT
            FBARequest.StartDate = StartDT
            FBARequest.EndDate = EndDT
            SleepMaxTimeSecs = TimeOut
            EndTimeDaysDbl = EndTimeDays
            OrderReqID = ""
            ByDateReqID = ""
            FBAReqID = ""
            CommonSCl.WhereAt = "GR BOTH "
            If pDoOrdAndByDate And Not pDoFBAShipments Then
                ByDateRequest.Merchant = My.MySettings.Default.merchantId
                ByDateRequest.Marketplace = My.MySettings.Default.marketplaceId
                If DoDebug And CommonSCl.MyComputer Then
                    CommonSCl.FnDebug("Get Report2 ME=" & ByDateRequest.Merchant)
                    CommonSCl.FnDebug("Get Report2 MA=" & ByDateRequest.Marketplace)
                End If
                ByDateRequest.StartDate = StartDT
                ByDateRequest.EndDate = EndDT
                ' pReportType replaces the by-date report type, not the orders type.
                If pReportType = "" Then
                    ByDateRequest.ReportType = RepTypeGetOrdersDataFlatByDateCon
                Else
                    ByDateRequest.ReportType = pReportType
                End If
                CommonSCl.WhereAt = "GR BOTH 2222 "
                CommonSCl.FnDebug(vbCrLf & "my Request Start Date=" & OrderRequest.StartDate & " End Date=" & OrderRequest.EndDate)
                ' A failed request jumps to L6 and returns False with the reason from the request.
                If Not RequestReportSample.InvokeRequestReport(TheService, ByDateRequest, ByDateReqID, pOutReason) Then
                    GoTo L6
                End If
                If pDoOrdAndByDateAndOtherNotUsed Then
                    If Not RequestReportSample.InvokeRequestReport(TheService, FBARequest, FBAReqID, pOutReason) Then
                        GoTo L6
                    End If
                End If
                OrderRequest.ReportType = RepTypeGetOrderFlagFIleOrdersCon
            ElseIf pDoFBAShipments Then
                OrderRequest.ReportType = RepTypeGetFulFilledShipmentsData
            Else
                OrderRequest.ReportType = AmaReportType
            End If
            CommonSCl.WhereAt = "GR BOTH AFTER  "
            ' The orders report is requested last in every branch, so its ID is the one polled
            ' below.
            If RequestReportSample.InvokeRequestReport(TheService, OrderRequest, OrderReqID, pOutReason) Then
                OrderStatus = ""
                ByDateStatus = ""
                FBAStatus = ""
                ListRequest = New GetReportRequestListRequest()
                ListRequest.Merchant = My.MySettings.Default.merchantId
                ListRequest.Marketplace = My.MySettings.Default.marketplaceId
                OrderStatus = "Processing"
                TheAmazonClass = New AmazonClass()
                CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report Waiting for Amazon to respond 1 ")
                CommonSCl.FnDebug("Get Report Sleep 1 start ")
                ' The clock starts before the first sleep. With SleepTimeSecs1 60, SleepTimeSecs2
                ' 40 and a wait limit of 600, polls fall near 100, 140 and so on up to 580
                ' seconds. The prompt first appears after the poll near 620 seconds.
                DoStartTime = Now
                CommonSCl.WhereAt = "GR waiting "
                CommonSCl.ConsoleWriteLine("Waiting for Amazon Report ")
                Threading.Thread.Sleep(SleepTimeSecs1 * 1000)
                Do While OrderStatus = "Processing" And Not OrderStatus.ToUpper().StartsWith("ERROR")
                    CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report Waiting for Amazon to respond 2 ")
                    Threading.Thread.Sleep(SleepTimeSecs2 * 1000)
                    ' Literal empty strings are passed for the raw status and reason, so neither
                    ' comes back here. A cancelled status, returned as it is, ends the loop and is
                    ' then handled as not Found.
                    OrderStatus = GetReportRequestListSample.InvokeGetReportRequestList(TheService, ListRequest, OrderReqID, "", "", "", "", "", "")
                    CommonSCl.FnDebug("Get Report Sleep 1 " & OrderStatus)
                    SecsWaited = DateDiff(DateInterval.Second, DoStartTime, Now)
                    If Math.Abs(SecsWaited) > SleepMaxTimeSecs Then
                        CommonSCl.FnDebug("Time out " & SecsWaited & " " & SleepMaxTimeSecs)
                        CommonSCl.RetB = MsgBox("Time out waiting for Amazon. Click YES to continue waiting or No to terminate", MsgBoxStyle.YesNo)
                        If CommonSCl.RetB = MsgBoxResult.Yes Then
                            DoStartTime = Now
                            CommonSCl.FnDebug("Time out continue ")
                        Else
                            CommonSCl.ConsoleWriteLine("Amazon Timed out Max time=" & SleepMaxTimeSecs & " Time waiting=" & SecsWaited & " seconds ")
                            pOutReason = AmazonClassAmazonOngoingStatus
                            OrderStatus = "TimeOut"
                            Exit Do
                        End If
                    End If
                    CommonSCl.ConsoleWriteLine("Waiting for Amazon Report " & SecsWaited)
                    CommonSCl.FnDebug("Waiting for Amazon Report " & SecsWaited)
                Loop
                ' Stored for InvokeGetReport, which waits while this is Processing.
                TheReportStatus = OrderStatus
                If Not pDoFBAShipments Then
                    contents = Replace(ContentsOrder, ",", vbTab)
                Else
                    contents = Replace(ContentsFBA, ",", vbTab)
                End If
                CommonSCl.WhereAt = "GR STatus  " & OrderStatus
                ' A status other than Found writes the header as the whole of pFFn and returns
                ' True only for NoData.
                If OrderStatus <> "Found" Then
                    CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report but " & OrderStatus)
                    pOutReason = AmazonClassAmazonOngoingStatus
                    If IO.File.Exists(pFFn) Then
                        IO.File.Delete(pFFn)
                    End If
                    Writer = New IO.StreamWriter(pFFn)
                    Writer.WriteLine(contents)
                    Writer.Close()
                    GetReport = OrderStatus = "NoData"
                Else
                    If OrderStatus = "Found" Then
                        CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report Found Data ")
                        ReportListRequest = New GetReportListRequest()
                        ReportListRequest.Merchant = My.MySettings.Default.merchantId
                        ReportListRequest.Marketplace = My.MySettings.Default.marketplaceId
                        OrderReportID = ""
                        ByDateReportID = ""
                        CommonSCl.WhereAt = "GR Found "
                        ' This lookup repeats at once, with no pause and no time limit, until
                        ' GetReportList returns True.
                        Do While Not GetReportListSample.InvokeGetReportList(TheService, ReportListRequest, OrderReqID, OrderReportID, "", "", pOutReason)
                        Loop
                        CommonSCl.WhereAt = "After GR Found "
                        ReportRequest = New GetReportRequest()
                        ReportRequest.Merchant = My.MySettings.Default.merchantId
                        ReportRequest.Marketplace = My.MySettings.Default.marketplaceId
                        ReportRequest.ReportId = OrderReportID
                        ' The orders file, or pFFn itself without the merge, is created before
                        ' the ID check and before the by-date request is polled.
                        ReportRequest.Report = IO.File.Open(If(pDoOrdAndByDate, OrdersFFn, pFFn), IO.FileMode.Create, IO.FileAccess.ReadWrite)
                        ' A report ID of "0" skips both downloads and the merge and reaches the
                        ' success exit below.
                        If OrderReportID <> "0" Then
                            If GetReportSample.InvokeGetReport(TheService, ReportRequest, "") Then
                                If ReportRequest.Report.Length <= 0 Then
                                    ReportRequest.Report.Close()
                                Else
                                    ReportRequest.Report.Close()
                                End If
                                If pDoOrdAndByDate Then
                                    NameCnt = 0
                                    ListRequest = New GetReportRequestListRequest()
                                    ListRequest.Merchant = My.MySettings.Default.merchantId
                                    ListRequest.Marketplace = My.MySettings.Default.marketplaceId
                                    CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report Getting Status ")
                                    ' The by-date status is polled only after the orders report is
                                    ' on disk. This loop sleeps SleepTimeSecs2 between polls and
                                    ' has no time limit.
                                    ByDateStatus = GetReportRequestListSample.InvokeGetReportRequestList(TheService, ListRequest, ByDateReqID, "", "", "", "", "", "")
                                    CommonSCl.FnDebug("Get Report 2 status=" & ByDateStatus)
                                    Do While ByDateStatus = "Processing"
                                        CommonSCl.FnDebug("Get Report Sleep 2 " & OrderStatus)
                                        ByDateStatus = GetReportRequestListSample.InvokeGetReportRequestList(TheService, ListRequest, ByDateReqID, "", "", "", "", "", "")
                                        If ByDateStatus = "Processing" Then
                                            Threading.Thread.Sleep(SleepTimeSecs2 * 1000)
                                        End If
                                    Loop
                                    ' Any status but Found, NoData included, ends the run here
                                    ' with GetReport still False.
                                    If ByDateStatus <> "Found" Then
                                        pOutReason = "By Date not found Amazon Code=(" & OrderStatus & ")"
                                        GoTo L6
                                    End If
                                    If pDoOrdAndByDateAndOtherNotUsed Then
                                        CommonSCl.FnDebug("Starting Amazon Function Download Getting Report Getting Status FBA ")
                                        CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report Getting Status FBA ")
                                        FBAStatus = GetReportRequestListSample.InvokeGetReportRequestList(TheService, ListRequest, FBAReqID, "", "", "", "", "", "")
                                        CommonSCl.FnDebug("Get Report 3 status=" & FBAReqID)
                                        Do While FBAStatus = "Processing"
                                            CommonSCl.FnDebug("Get Report Sleep 2 " & OrderStatus)
                                            FBAStatus = GetReportRequestListSample.InvokeGetReportRequestList(TheService, ListRequest, FBAReqID, "", "", "", "", "", "")
                                            If FBAStatus = "Processing" Then
                                                Threading.Thread.Sleep(SleepTimeSecs2 * 1000)
                                            End If
                                        Loop
                                        If FBAStatus <> "Found" Then
                                            pOutReason = "FBA not found Amazon Code=(" & FBAStatus & ")"
                                            GoTo L6
                                        End If
                                    End If
                                    CommonSCl.WhereAt = "GR Sample   " & OrderStatus
                                    ' Finds the by-date report ID with the same lookup, which
                                    ' repeats at once.
                                    Do While Not GetReportListSample.InvokeGetReportList(TheService, ReportListRequest, ByDateReqID, ByDateReportID, "", "", pOutReason)
                                    Loop
                                    NameAR = Split(pFFn, ".")
                                    NameCnt = UBound(CommonSCl.sAR)
                                    NameAR(0) = NameAR(0) & "ByDate"
                                    ByDateFFn = Join(NameAR, ".")
                                    ' The one GetReportRequest is reused: its earlier stream was
                                    ' closed above, and the new ReportId and stream replace the
                                    ' old ones.
                                    ReportRequest.ReportId = ByDateReportID
                                    ReportRequest.Report = IO.File.Open(ByDateFFn, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                                    CommonSCl.WhereAt = "GR invoke   " & OrderStatus
                                    If Not GetReportSample.InvokeGetReport(TheService, ReportRequest, pOutReason) Then
                                        CommonSCl.FnDebug("Get Report failure - By Date " & pOutReason)
                                        GoTo L6
                                    ElseIf ReportRequest.Report.Length <= 0 Then
                                        ReportRequest.Report.Close()
                                    Else
                                        ReportRequest.Report.Close()
                                        ' Same fixed file numbers as MergeOrdersWithByDate, held
                                        ' in local variables.
                                        FileOpen(OrdersFileNo, OrdersFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                                        FileOpen(ByDateFileNo, ByDateFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                                        If pDoOrdAndByDateAndOtherNotUsed Then
                                            FileOpen(FBAFileNo, FBAFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                                        End If
                                        FileOpen(OutFileNo, pFFn, OpenMode.Output)
                                        ' From here to the closes, the steps match
                                        ' MergeOrdersWithByDate line for line, so a change to the
                                        ' merge rules has to be made in both places.
                                        StatCnt = 0
                                        ReDim OrderIdAR(500)
                                        ReDim StatusAR(500)
                                        AmazonOrderIdEn = 0
                                        OrderStatusEn = 4
                                        FulfillChannelEn = 6
                                        LineCnt = 0
                                        ReDim StatRecAR(StatCnt + 500)
                                        ReDim UsedAR(StatCnt + 500)
                                        ReDim ChannelAR(StatCnt + 500)
                                        Do While Not EOF(ByDateFileNo)
                                            TheLine = LineInput(ByDateFileNo)
                                            LineCnt = LineCnt + 1
                                            CommonSCl.sAR = Split(TheLine, vbTab)
                                            CommonSCl.sarCnt = UBound(CommonSCl.sAR)
                                            If CommonSCl.sarCnt < 1 Then
                                                pOutReason = "Get All Data=" & TheLine
                                                CommonSCl.FnDebug(pOutReason)
                                                CommonSCl.ConsoleWriteLine(pOutReason)
                                            End If
                                            If LineCnt = 1 Then
                                                For I = 0 To CommonSCl.sarCnt - 1
                                                    If CommonSCl.sAR(I) = "amazon-order-id" Then
                                                        AmazonOrderIdEn = I
                                                    ElseIf CommonSCl.sAR(I) = "order-status" Then
                                                        OrderStatusEn = I
                                                    ElseIf CommonSCl.sAR(I) = "fulfillment-channel" Then
                                                        FulfillChannelEn = I
                                                    End If
                                                Next
                                            Else
                                                If StatCnt > UBound(OrderIdAR) Then
                                                    ReDim Preserve OrderIdAR(StatCnt + 500)
                                                    ReDim Preserve StatusAR(StatCnt + 500)
                                                    ReDim Preserve StatRecAR(StatCnt + 500)
                                                    ReDim Preserve UsedAR(StatCnt + 500)
                                                    ReDim Preserve ChannelAR(StatCnt + 500)
                                                End If
                                                StatRecAR(StatCnt) = TheLine
                                                OrderIdAR(StatCnt) = CommonSCl.sAR(AmazonOrderIdEn)
                                                StatusAR(StatCnt) = CommonSCl.sAR(OrderStatusEn)
                                                ChannelAR(StatCnt) = CommonSCl.sAR(FulfillChannelEn)
                                                StatCnt = StatCnt + 1
                                            End If
                                        Loop
                                        ReDim Preserve OrderIdAR(StatCnt - 1)
                                        ReDim Preserve StatusAR(StatCnt - 1)
                                        ReDim Preserve StatRecAR(StatCnt - 1)
                                        ReDim Preserve UsedAR(StatCnt - 1)
                                        FileClose(ByDateFileNo)
                                        Do While Not EOF(OrdersFileNo)
                                            TheLine = LineInput(OrdersFileNo)
                                            RepDateInCnt = RepDateInCnt + 1
                                            CommonSCl.sAR = Split(TheLine, vbTab)
                                            CommonSCl.sarCnt = UBound(CommonSCl.sAR)
                                            If RepDateInCnt = 1 Then
                                                PrintLine(OutFileNo, TheLine)
                                                For I = 0 To CommonSCl.sarCnt - 1
                                                    If CommonSCl.sAR(I) = "order-id" Then
                                                        OrderRepIdEn = I
                                                    ElseIf CommonSCl.sAR(I) = "recipient-name" Then
                                                        OrderRepNameEn = CStr(I)
                                                    End If
                                                Next
                                            Else
                                                OrderId = CommonSCl.sAR(OrderRepIdEn)
                                                IsCancelled = False
                                                For I = 0 To StatCnt - 1
                                                    If OrderId = OrderIdAR(I) Then
                                                        UsedAR(I) = True
                                                        IsCancelled = StatusAR(I).StartsWith("Cancel")
                                                        Exit For
                                                    End If
                                                Next
                                                If Not IsCancelled Then
                                                    PrintLine(OutFileNo, TheLine)
                                                Else
                                                    CommonSCl.FnDebug("Skipping Cancelled order " & OrderId)
                                                End If
                                            End If
                                        Loop
                                        If pDoFBAFromByDate And Not pDoFBAShipments Then
                                            For I = 0 To StatCnt - 1
                                                If Not UsedAR(I) Then
                                                    TheLine = GetFBARecordFromStatusRec(StatRecAR(I), "")
                                                    If TheLine <> "" Then
                                                        PrintLine(OutFileNo, TheLine)
                                                    End If
                                                End If
                                            Next
                                        End If
                                        FileClose(OrdersFileNo, OutFileNo)
                                    End If
                                End If
                                CommonSCl.WhereAt = "GR 4444   "
                                CommonSCl.ConsoleWriteLine("Starting Amazon Function Download Getting Report Complete ")
                                CommonSCl.FnDebug(AmazonClassAmazonOngoingStatus)
                                GetReport = True
                                GoTo L6
                            End If
                            CommonSCl.FnDebug("Get Report Failed ")
                            GetReport = False
                            GoTo L6
                        End If
                        GetReport = True
                        GoTo L6
                    End If
                    pOutReason = AmazonClassAmazonOngoingStatus
                    CommonSCl.FnDebug("Get Report Cannot Get here status " & AmazonClassAmazonOngoingStatus)
                    Writer = New IO.StreamWriter(pFFn)
                    Writer.WriteLine(contents)
                    Writer.Close()
                    GoTo L6
                End If
            End If
            CommonSCl.WhereAt = "GR exit   "
        End If
' As in GetAllTheReports, the intermediate files are deleted unless MyTesting or MyComputer is
' set. A report stream still open is closed first, so the delete can take its file.
L6:
        If ReportRequest IsNot Nothing AndAlso ReportRequest.Report IsNot Nothing Then
            ReportRequest.Report.Close()
        End If
        If Not CommonSCl.MyTesting And Not CommonSCl.MyComputer Then
            CommonSCl.FnDebug("Get Report Deleting ByDate and Order Files ")
            AmazonSupport.TheFFn = OrdersFFn
            If AmazonSupport.TheFFn <> "" AndAlso My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
            AmazonSupport.TheFFn = ByDateFFn
            If AmazonSupport.TheFFn <> "" AndAlso My.Computer.FileSystem.FileExists(AmazonSupport.TheFFn) Then
                Kill(AmazonSupport.TheFFn)
            End If
        End If
        CommonSCl.FnDebug("Get Report Exit " & GetReport & " " & pOutReason & " where at=" & CommonSCl.WhereAt)
        Exit Function
' Same pattern as GetAReport's handler; it resumes at L6 so the open stream is closed and the
' intermediate files are cleaned up.
L7:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Get Report Err=" & CommonSCl.Ern & " " & CommonSCl.Erd & " where at=" & CommonSCl.WhereAt
        If CommonSCl.MyTesting Then
            Stop
            Resume
            Resume
            Return False
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        Resume L6
    End Function

    ''' <summary>
    ''' Fills pToFlds, which the caller sizes to the map length, from the status-row fields in
    ''' pFromFlds using Stat2Ord4FBAIntAR. It then puts AmazonFBA in the recipient-name column when
    ''' that column is empty. Returns True on success. On an error, it logs through
    ''' CommonSCl.StatusWrite, calls CommonSCl.CloseEnd and returns False.
    ''' </summary>
    Private Function FBAStat2Order(ByRef pToFlds() As String, ByVal pFromFlds() As String, Optional ByRef pOutReason As String = "") As Boolean
        Dim RetStr As String
        Dim I As Integer = 0
        RetStr = ""
        CommonSCl.RetB = 0
        pOutReason = ""
        On Error GoTo L0
        ' Val turns each entry into a number and CInt into an Integer, so "-1" stays -1.
        If Stat2Ord4FBAIntAR Is Nothing Then
            ReDim Stat2Ord4FBAIntAR(Stat2Ord4FBAStrAR.Length - 1)
            For I = 0 To UBound(Stat2Ord4FBAStrAR)
                Stat2Ord4FBAIntAR(I) = CInt(Val(Stat2Ord4FBAStrAR(I)))
            Next
        End If
        If pToFlds Is Nothing OrElse pToFlds.Length = 0 Then
            pOutReason = "To flds is nothing)"
        Else
            For I = 0 To Stat2Ord4FBAIntAR.Length - 1
                ' Entries of -1 leave the slot as it was, which for a new array is Nothing.
                If Stat2Ord4FBAIntAR(I) > -1 Then
                    ' A status row with fewer fields than an entry asks for raises an index error
                    ' and lands in the handler below.
                    pToFlds(I) = pFromFlds(Stat2Ord4FBAIntAR(I))
                End If
            Next
            ' The index comes from the orders header read during the merge, so the orders report
            ' must have been read first for the name to land in the right column; until then index
            ' 6 is used.
            If pToFlds(CInt(OrderRepNameEn)) = "" Then
                pToFlds(CInt(OrderRepNameEn)) = "AmazonFBA"
            End If
            RetStr = CStr(True)
        End If
        Return CBool(RetStr)
L0:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "FBA Stat 2 Order Err=" & CommonSCl.Ern & " " & CommonSCl.Erd
        If CommonSCl.MyTesting Then
            Stop
            Resume
        End If
        CommonSCl.StatusWrite("24," & CommonSCl.Msg, OpenMode.Output, True, True, 3, False)
        CommonSCl.CloseEnd()
        Exit Function
    End Function

    ''' <summary>
    ''' Turns one tab-separated status row into an orders-style row with one column per map entry,
    ''' joined with tabs. Returns an empty string when the mapping fails, which the merges use to
    ''' skip the row.
    ''' </summary>
    Private Function GetFBARecordFromStatusRec(ByVal pStatFldsStr As String, Optional ByRef pOutReason As String = "") As String
        Dim FromFlds() As String
        GetFBARecordFromStatusRec = ""
        ' Sized from the map, so it has exactly one slot per entry. Unmapped slots are Nothing,
        ' and Join writes them as empty text: a map of 5, -1, 2 would give field 5, an empty
        ' column, then field 2.
        Dim ToFlds(UBound(Stat2Ord4FBAStrAR)) As String
        FromFlds = Split(pStatFldsStr, vbTab)
        If FBAStat2Order(ToFlds, FromFlds, pOutReason) Then
            GetFBARecordFromStatusRec = Join(ToFlds, vbTab)
        End If
        CommonSCl.FnDebug("Get FBA Record From Status Rec Exit " & GetFBARecordFromStatusRec & " " & pOutReason)
        Exit Function

        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Get FBA Record From Status Rec Err=" & CommonSCl.Ern & " " & CommonSCl.Erd
        If CommonSCl.MyTesting Then
            Stop
            Resume
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return CStr(False)
            Resume
        End If
        pOutReason = CommonSCl.Msg
        CommonSCl.FnDebug(CommonSCl.Msg)
        Return CStr(False)
    End Function

    ''' <summary>
    ''' Lists reports of type pReport that became available between StartDate and EndDate and
    ''' downloads each into Directory, naming files from pFFn, the report ID and the availability
    ''' date. When pDatesAR is given, only reports whose availability date matches one of its
    ''' entries exactly are downloaded. pOutReason returns the count and the tab-separated paths
    ''' written. The result is True once the list was read, even when a single download fails.
    ''' </summary>
    Public Function GetSettementReport(ByVal pFFn As String, Optional ByVal pHowManyFiles As Short = 9999, _
                                       Optional ByVal pDatesAR() As DateTime = Nothing, _
                                       Optional ByVal pReport As String = "_GET_V2_SETTLEMENT_REPORT_DATA_FLAT_FILE_V2_", _
                                       Optional ByRef pOutReason As String = "") As Boolean
        Dim TheTypeList As TypeList
        Dim config As MarketplaceWebServiceConfig
        Dim FileCnt As Short
        Dim I As Integer = 0
        Dim DoThisOne As Boolean
        Dim EndDT As DateTime
        Dim ListRequest As GetReportListRequest
        Dim PathAR() As String, NameAR() As String
        Dim NameCnt As Short, PathCnt As Short
        Dim StartDT As DateTime
        Dim OutName As String
        Dim ListResponse As GetReportListResponse
        FileCnt = 0
        On Error GoTo L1
        config = New MarketplaceWebServiceConfig()
        CommonSCl.RetB = 0
        pOutReason = ""
        config.ServiceURL = GetUrl()
        Dim ListResult As GetReportListResult
        Dim LoopCnt As Integer
        Dim ReportList As List(Of ReportInfo)
        Dim Info As ReportInfo
        Dim ReportRequest As GetReportRequest
        config.SetUserAgentHeader(applicationName, applicationVersion, "VB", "<Parameter 1>", "<Parameter 2>")
        TheService = New MarketplaceWebServiceClient("YOUR_AWS_ACCESS_KEY_ID", "YOUR_AWS_SECRET_ACCESS_KEY", config)
        ListRequest = New GetReportListRequest()
        ListRequest.Merchant = My.MySettings.Default.merchantId
        ListRequest.Marketplace = My.MySettings.Default.marketplaceId
        TheTypeList = New TypeList()
        TheTypeList.Type.Add(pReport)
        ' The type list restricts the listing to pReport.
        ListRequest.ReportTypeList = TheTypeList
        StartDT = StartDate
        EndDT = EndDate
        ToPST(StartDT, True)
        ToPST(EndDT, False)
        If StartDT > EndDT Then
            pOutReason = "Start Date/Time > End Date/Time " & StartDT & " > " & EndDT
            CommonSCl.FnDebug("Get Report " & pOutReason)
        Else
            ' The window filters by the date a report became available, not by the period it
            ' covers.
            ListRequest.AvailableFromDate = StartDT
            ListRequest.AvailableToDate = EndDT
            CommonSCl.ConsoleWriteLine("Service: Get Settlement Report - Starting Amazon Function Download Get Settement Report Complete " & StartDT & " " & EndDT)
            CommonSCl.FnDebug("Service: Get Settlement Report - Starting Amazon Function Download Get Settement Report Complete " & StartDT & " " & EndDT & " ffn=" & pFFn)
            OutName = ""
            DoThisOne = True
            ListResponse = TheService.GetReportList(ListRequest)
            FileCnt = 0
            ' A response without a result returns True with nothing downloaded.
            If ListResponse.IsSetGetReportListResult() Then
                ListResult = ListResponse.GetReportListResult
                ReportList = ListResult.ReportInfo
                ' An empty list returns False with that reason.
                If ReportList.Count = 0 Then
                    pOutReason = "No Reports available"
                    GoTo L0
                End If
                pOutReason = "Report Count=" & ReportList.Count & vbTab
                LoopCnt = 0
                For Each Info In ReportList
                    CommonSCl.FnDebug("Get Settlement Report loop=" & LoopCnt)
                    ' Entries missing a request ID or a report ID are skipped without being
                    ' counted.
                    If Info.IsSetReportRequestId() Then
                        If Info.IsSetReportId() Then
                            If FileCnt > pHowManyFiles Then
                                Exit For
                            End If
                            ' FileCnt counts reports with an ID before the date filter, so reports
                            ' that the filter skips still count toward pHowManyFiles.
                            FileCnt = FileCnt + 1
                            If pDatesAR IsNot Nothing Then
                                DoThisOne = False
                                For I = 0 To UBound(pDatesAR)
                                    ' The match compares full DateTime values, time of day
                                    ' included.
                                    If Info.AvailableDate = pDatesAR(I) Then
                                        DoThisOne = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If DoThisOne Then
                                PathAR = Split(pFFn, "\")
                                PathCnt = UBound(PathAR)
                                ' When pFFn has a folder part, only its file name is used.
                                ' C:\out\settle.txt with report 123 gives
                                ' settle_123_<yyyy><MM><dd>.txt, where the year formatted with
                                ' "00" still shows all four digits.
                                If PathCnt > 0 AndAlso PathAR(1) <> "" Then
                                    NameAR = Split(PathAR(PathCnt), ".")
                                    NameCnt = UBound(NameAR)
                                    NameAR(0) &= "_" & Info.ReportId & "_" & Format(Info.AvailableDate.Year, "00") & Format(Info.AvailableDate.Month, "00") & Format(Info.AvailableDate.Day, "00")
                                    PathAR(PathCnt) = Join(NameAR, ".")
                                    ' The folder part of pFFn is dropped; Directory supplies the
                                    ' folder when the file is opened.
                                    OutName = Join(NameAR, ".")
                                    CommonSCl.FnDebug("Get Settlement Report outname normal=" & OutName & PathCnt & " LoopCnt=" & LoopCnt)
                                Else
                                    ' With no folder in pFFn, the name is
                                    ' "<ReportId>_<yyyyMMdd>.valbevo".
                                    OutName = Info.ReportId & "_" & Format(Info.AvailableDate.Year, "00") & Format(Info.AvailableDate.Month, "00") & Format(Info.AvailableDate.Day, "00") & ".valbevo"
                                    CommonSCl.FnDebug("Get Settlement Report outname short=" & OutName & PathCnt & " LoopCnt=" & LoopCnt)
                                End If
                                ReportRequest = New GetReportRequest()
                                ReportRequest.Merchant = My.MySettings.Default.merchantId
                                ReportRequest.Marketplace = My.MySettings.Default.marketplaceId
                                ReportRequest.ReportId = Info.ReportId
                                ReportRequest.Report = IO.File.Open(Directory & OutName, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite)
                                ' InvokeGetReport waits while the shared TheReportStatus is
                                ' Processing, so it must hold another value when settlements are
                                ' fetched.
                                GetReportSample.InvokeGetReport(TheService, ReportRequest, "")
                                ReportRequest.Report.Close()
                                pOutReason = pOutReason & Directory & OutName & vbTab
                            Else
                                CommonSCl.FnDebug("Get Settlement Report not do my report " & LoopCnt)
                            End If
                        End If
                    End If
                    LoopCnt = LoopCnt + 1
                Next
            End If
            GetSettementReport = True
        End If
L0:
        CommonSCl.FnDebug("Service: Get Settlement report Exit " & GetSettementReport & " " & pOutReason)
        Exit Function
' Same pattern as GetAReport's handler, except that it logs the message and returns False
' directly.
L1:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Get Report Err=" & CommonSCl.Ern & " " & CommonSCl.Erd
        If CommonSCl.MyTesting Then
            Stop
            Resume
        End If
        If CommonSCl.Ern = 57 Then
            CommonSCl.RetB = MsgBox("Another process has the output file. Please release it. Yes to retry, NO TO TERMINATE. " & CommonSCl.Msg, MsgBoxStyle.YesNo)
            If CommonSCl.RetB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        If CommonSCl.MyTesting Then
            Stop
            Return False
            Resume
        End If
        pOutReason = CommonSCl.Msg
        CommonSCl.FnDebug(CommonSCl.Msg)
        Return False
    End Function

    Public Shared Sub ToPST(ByRef _dateTime As DateTime, ByVal startFlag As Boolean)
    End Sub

    Private Function ToAmazonTime(ByVal pDateTime As DateTime, ByVal startFlag As Boolean, Optional ByRef pOutReason As String = "") As DateTime
        On Error GoTo L2
        Return pDateTime
L2:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "To Amazon Time Err=" & CommonSCl.Ern & " " & CommonSCl.Erd
        If CommonSCl.MyTesting Then
            Stop
            Resume
        End If
        CommonSCl.FnDebug(CommonSCl.Msg)
        pOutReason = CommonSCl.Msg
        Exit Function
    End Function

    Public Function SendHTML() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Posts form data to pURL, or to a built-in address when pURL is empty, and returns the raw
    ''' response text. The response must be XML with ErrorCode and Description elements, whose first
    ''' values come back in pOutErrorCode and pOutDesc. There is no error handler, so network, XML
    ''' and missing-element errors reach the caller.
    ''' </summary>
    Public Function NewHTTPCode(ByVal pURL As String, Optional ByVal pRequest As String = "", Optional ByRef pOutErrorCode As Integer = 0, Optional ByRef pOutDesc As String = "") As String
        Dim Desc As String
        Dim ErrCode As Integer
        Dim Result As String = ""
        Dim PostData As String
        Dim Reader As IO.StreamReader
        Dim WebReq As Net.HttpWebRequest
        Dim WebResp As Net.HttpWebResponse
        Dim TheResponse As Net.WebResponse
        Dim TheURL As String = "http://dev.postresponder.example/post/post_responder_v2.php"
        If pURL <> "" Then
            TheURL = pURL
        End If
        ' The default body asks for SystemStatus with merchant values from constants; a non-empty
        ' pRequest replaces it whole.
        PostData = "MerchKey=YOUR_MERCHANT_KEY"
        PostData &= "&MerchUserName=YOUR_MERCHANT_USER_NAME"
        PostData &= "&MerchPassword=YOUR_MERCHANT_PASSWORD"
        PostData &= "&Action=SystemStatus"
        pOutErrorCode = 0
        pOutDesc = ""
        If pRequest <> "" Then
            PostData = pRequest
        End If
        WebReq = Net.WebRequest.Create(TheURL)
        WebReq.Method = "POST"
        WebReq.ContentLength = PostData.Length
        WebReq.ContentType = "application/x-www-form-Urlencoded"
        Dim Writer As New IO.StreamWriter(WebReq.GetRequestStream())
        Writer.Write(PostData)
        Writer.Flush()
        Writer.Close()
        Console.WriteLine("Posting to: " & TheURL)
        ' GetResponse raises a WebException for HTTP error statuses, so only successful responses
        ' reach the parsing below.
        TheResponse = WebReq.GetResponse()
        WebResp = TheResponse
        Reader = New IO.StreamReader(WebResp.GetResponseStream())
        Dim XmlDoc As Xml.XmlDocument
        Dim ResponseText As String = Reader.ReadToEnd()
        Reader.Close()
        WebResp.Close()
        Result = ResponseText
        XmlDoc = New Xml.XmlDocument()
        ' With no resolver, external resources referenced from the response are not fetched while
        ' it loads.
        XmlDoc.XmlResolver = Nothing
        XmlDoc.LoadXml(ResponseText)
        ErrCode = Convert.ToInt32(XmlDoc.GetElementsByTagName("ErrorCode")(0).InnerText)
        Desc = XmlDoc.GetElementsByTagName("Description")(0).InnerText
        pOutErrorCode = ErrCode
        pOutDesc = Desc
        ' A non-zero code is only logged; the response text is returned either way.
        If ErrCode <> 0 Then
            CommonSCl.FnDebug("Failed " & ErrCode & " " & Desc)
        End If
        Return Result
    End Function

End Class
