' Builds XML feed documents for the marketplace web service and submits them, then later fetches
' and reads a submission's result. The constructor reads settings, fixes the temp file paths and
' calls initAmazonLib to create one client and one reusable SubmitFeedRequest. UpdateInventory,
' UpdatePrice and UpdateProduct go through SetAsXML, and ShipOrder goes through
' SetShipXMLAndSubmitFeed. Both builders write the document to finalPath, set finalMessageType,
' then call SendRequestToFeed, which submits that file and returns the submission ID. Outcomes
' come back through the shared fields getCallStatusMessage and getCallStatus. GetUpdateCallStatus
' takes a returned ID and reports success or failure for that submission.
Imports MarketplaceWebService.Model
Imports MarketplaceWebService
Imports System.Xml

Public Class AmazonUpdate

    ''' <summary>
    ''' Error number, description and message text, filled by each On Error handler before it logs,
    ''' shows or re-raises the error.
    ''' </summary>
    Private Ern As Integer = 0
    Private Erd As String = ""
    Private Msg As String = ""


#Region "## properties"

    Public accessKeyId As String
    Public secretAccessKey As String
    Public merchantId As String
    Public marketplaceId As String
    Public applicationName As String
    Public applicationVersion As String
    ''' <summary>
    ''' Submission ID from the last SendRequestToFeed call; its string form becomes
    ''' getCallStatusMessage and so the return value of the update calls.
    ''' </summary>
    Private _transactionID As Long
    Private Const ackMessageType As String = "_POST_ORDER_ACKNOWLEDGEMENT_DATA_"
    Private Const DefaultAppend As String = "34"
    Dim docStatus As Boolean
    ''' <summary>
    ''' finalMessageType and finalPath are set by SetAsXML or ShipOrder and read by
    ''' SendRequestToFeed, so they must be set before it runs.
    ''' </summary>
    Private finalMessageType As String
    Private finalPath As String
    Private Const fulMessageType As String = "_POST_ORDER_FULFILLMENT_DATA_"
    ''' <summary>
    ''' Set to Failed in the constructor and by every error handler, and cleared to empty at the
    ''' start of each feed build.
    ''' </summary>
    Public getCallStatus As String
    Public getCallStatusMessage As String
    Dim getCustomFlagsResponseXML As String
    Private Const inventory As String = "Inventory"
    Private Const invMessageType As String = "_POST_INVENTORY_AVAILABILITY_DATA_"
    Private Const orderAcknowledgement As String = "OrderAcknowledgement"
    Private Const orderFulfillment As String = "OrderFulfillment"
    Private Replaceempty As String
    Private Const ReplaceHypen As String = "-"
    Dim setAckFile As String
    Dim setFulFile As String
    Dim setInvFile As String
    Dim setfeedFile As String
    ''' <summary>
    ''' Shared, so every instance sees the msgType of the most recent SetAsXML call made by any
    ''' instance.
    ''' </summary>
    Public Shared tempmsgType As String
    Private SKU As String
    Private value As String
    Private inputFileName As String
#End Region

#Region "Shipment Confirmation and Acknowledgement Response Fields"

    Public _AmazonOrderID As String
    Public _AmazonItemID As String
    Public _Qty As String
    Public _FulfillmentDate As DateTime
    ''' <summary>
    ''' "1_Empty" marks a shipment field as unset; while _CarrierCode keeps it, the fulfillment feed
    ''' carries CarrierName instead of CarrierCode.
    ''' </summary>
    Public _CarrierCode As String = "1_Empty"
    Public _CarrierName As String
    Public _ShippingMethod As String
    Public _ShipperTrackingNumber As String
    Public _WaitFor As Boolean = True
#End Region
    Private service As MarketplaceWebService.MarketplaceWebService
    ''' <summary>
    ''' One request object is reused for every submission: Merchant and Marketplace are set once in
    ''' initAmazonLib, and FeedContent, FeedType and ContentMD5 are replaced on each send.
    ''' </summary>
    Private request As SubmitFeedRequest = New SubmitFeedRequest

    Public Sub New()
        accessKeyId = My.Settings.accessKeyId
        secretAccessKey = My.Settings.secretAccessKey
        merchantId = My.Settings.merchantId
        marketplaceId = My.Settings.marketplaceId
        applicationName = My.Settings.applicationName
        applicationVersion = "1.0"

        ' Where the Temp environment variable is not set (Mono), it is set to the temp folder.
        If Environment.GetEnvironmentVariable("Temp") Is Nothing Then Environment.SetEnvironmentVariable("Temp", IO.Path.GetTempPath.TrimEnd("/"c, "\"c))
        ' Fixed file names under Temp, so each new feed of a kind overwrites the previous file of
        ' that kind.
        setInvFile = Environment.GetEnvironmentVariable("Temp").ToString & _
            "\AmazonInventory" & ".xml"

        setFulFile = Environment.GetEnvironmentVariable("Temp").ToString & _
            "\AmazonOrderFulfillment" & ".xml"

        setAckFile = Environment.GetEnvironmentVariable("Temp").ToString & _
            "\AmazonAcknowledgement" & ".xml"

        setfeedFile = Environment.GetEnvironmentVariable("Temp").ToString & _
            "\ShipmentOrderFeed" & ".xml"

        Replaceempty = String.Empty
        getCallStatus = Status.Failed.ToString
        getCallStatusMessage = String.Empty
        getCustomFlagsResponseXML = String.Empty
        finalPath = String.Empty
        finalMessageType = ackMessageType
        docStatus = False
        _transactionID = 0
        ' These assignments replace the key values read from settings above, and initAmazonLib
        ' passes these values to the client.
        accessKeyId = "YOUR_ACCESS_KEY_ID"
        secretAccessKey = "YOUR_SECRET_ACCESS_KEY"
        ' Must come after the key, merchant and marketplace fields are assigned, because it copies
        ' them into the client and the shared request.
        initAmazonLib()
    End Sub

    ''' <summary>
    ''' Builds the service config with the URL from GetUrl and a user agent, then creates the client
    ''' from the current key fields; calling it again rebuilds the client from the fields' current
    ''' values.
    ''' </summary>
    Public Sub initAmazonLib()
        Dim config As MarketplaceWebServiceConfig = New MarketplaceWebServiceConfig
        config.ServiceURL = GetUrl()

        config.SetUserAgentHeader( _
        applicationName, _
        applicationVersion, _
        "VB", _
        New String() {"<Parameter 1>", "<Parameter 2>"})

        ' Create the client
        service = New MarketplaceWebServiceClient( _
            accessKeyId, _
            secretAccessKey, _
            config)

        ' Set the global request variables here
        request.Merchant = merchantId
        request.Marketplace = marketplaceId
    End Sub

#Region "##Update Inventory Call"

    ''' <summary>
    ''' Returns getCallStatusMessage, which after a submission holds the submission ID; e.g. if the
    ''' service returns 50012, the call returns "50012". A False from SetAsXML shows a box and
    ''' returns "". An error ends through L0 with the "" assigned at the start.
    ''' </summary>
    Public Function UpdateInventory(SKU As String, quantity As String) As String
        On Error GoTo L1

        Dim i As Integer = 0
        Dim veto As String = ""
        UpdateInventory = ""
        CommonSCl.FnDebug("Update Inv sku=" & SKU & ", qty=" & quantity)
        If Not SetAsXML(inventory, SKU, quantity) Then
            MsgBox("Update Inventory Failed")
            Return ""
        Else

        End If
        Return getCallStatusMessage
L0:
        Exit Function
L1: '#########################################################
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Update Inventory Err=" & Ern & " " & Erd
        ' Under MyTesting the debugger stops, and Resume retries the failing statement.
        If MyTesting Then
            Stop : Resume
        End If
        getCallStatusMessage = Erd
        getCallStatus = Status.Failed.ToString

        StatusWrite(Msg, OpenMode.Output, True, True, 3, False)
        Resume L0
    End Function

#End Region

#Region "##Update Price Call"

    ''' <summary>
    ''' Follows the same path as UpdateInventory with the Price template. A False from SetAsXML is
    ''' ignored here, so the last status message is returned whatever happened.
    ''' </summary>
    Public Function UpdatePrice(SKU As String, price As String) As String
        On Error GoTo L1
        Dim i As Integer = 0
        Dim veto As String = ""
        UpdatePrice = ""
        CommonSCl.FnDebug("Update Pruce sku=" & SKU & ", Price=" & price)
        If Not SetAsXML("Price", SKU, price) Then
            i = i
        Else

        End If
        Return getCallStatusMessage
L0:
        Exit Function
L1: '#########################################################
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Update Price Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop : Resume
        End If
        getCallStatusMessage = Erd
        getCallStatus = Status.Failed.ToString

        StatusWrite(Msg, OpenMode.Output, True, True, 3, False)
        Resume L0
    End Function

#End Region

    ''' <summary>
    ''' fileName is the path of a complete product message document, which SetAsXML loads whole. On
    ''' an exception, the exception message is both stored and returned.
    ''' </summary>
    Public Function UpdateProduct(fileName As String) As String
        Try
            If Not SetAsXML("Product", "", fileName) Then
                Return getCallStatusMessage
            Else
            End If

            Return getCallStatusMessage
        Catch eX As Net.WebException
            getCallStatusMessage = eX.Message
            getCallStatus = Status.Failed.ToString
            MsgBox("Update Product exception.Message" & eX.Message)
            Return eX.Message
        Catch ex As Exception
            getCallStatusMessage = ex.Message
            getCallStatus = Status.Failed.ToString
            MsgBox("Update Product exception2.Message" & ex.Message)
            Return ex.Message
        End Try
    End Function


#Region "Updated Shipped Orders Call"

    ''' <summary>
    ''' Points the shared path and message type at the shipment feed before building it.
    ''' _AmazonOrderID, _FulfillmentDate and the other shipment fields must be set before this call.
    ''' </summary>
    Public Function ShipOrder() As String
        Try
            finalPath = setfeedFile
            finalMessageType = fulMessageType

            If Not SetShipXMLAndSubmitFeed() Then
                Return getCallStatusMessage
            Else

            End If

            Return getCallStatusMessage
        Catch eX As Net.WebException
            getCallStatusMessage = eX.Message
            getCallStatus = Status.Failed.ToString
            MsgBox("Ship Order exception.Message" & eX.Message)
            Return eX.Message
        Catch ex As Exception
            getCallStatusMessage = ex.Message
            getCallStatus = Status.Failed.ToString
            MsgBox("Ship Order exception2.Message" & ex.Message)
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Get Update Call Status"

    ''' <summary>
    ''' The parameter shadows the _transactionID field. The result goes into
    ''' feedSubmissionResult_&lt;id&gt;.xml in the current directory. If MessagesSuccessful is "1",
    ''' the file is deleted and "Successful" is reported; otherwise the file is kept and the first
    ''' ResultDescription is reported. Unlike the other calls, errors are raised again to the
    ''' caller.
    ''' </summary>
    Public Function GetUpdateCallStatus(_transactionID As String) As String
        Dim i As Integer = 0
        Dim request As GetFeedSubmissionResultRequest = New GetFeedSubmissionResultRequest
        Dim REQ As String = ""
        Dim SKU As String
        On Error GoTo L0

        ' The request variables that can be set are:
        '   Merchant (required)
        '   Marketplace (required)
        '   FeedSubmissionId (required)
        '   FeedSubmissionResult (required)

        request.Merchant = merchantId
        request.Marketplace = marketplaceId
        request.FeedSubmissionId = _transactionID
        ' Removes any earlier result for this ID, so the file opened next starts empty.
        If IO.File.Exists("feedSubmissionResult_" & _transactionID & ".xml") Then
            IO.File.Delete("feedSubmissionResult_" & _transactionID & ".xml")
        End If
        request.FeedSubmissionResult = IO.File.Open("feedSubmissionResult_" & _transactionID & ".xml", IO.FileMode.Create, IO.FileAccess.ReadWrite)

        ' The Boolean result is not acted on; the file is parsed either way.
        If Not GetFeedSubmissionResultSample.InvokeGetFeedSubmissionResult(service, request, "") Then
            i = i
        Else

        End If
        ' close generated file
        request.FeedSubmissionResult.Close()
        REQ = ""
        If IO.File.Exists("feedSubmissionResult_" & _transactionID & ".xml") Then
            Dim xDoc = New XmlDocument
            xDoc.XmlResolver = Nothing

            ' load the open xml document
            xDoc.Load("feedSubmissionResult_" & _transactionID & ".xml")
            ' If the element is absent, Item(0) is Nothing and reading InnerText raises, which
            ' sends control to L0 and the error is re-raised.
            Dim ack As String = xDoc.GetElementsByTagName("MessagesSuccessful").Item(0).InnerText
            ' Only the exact text "1" counts as success; "0" or any other count gives "Failed : "
            ' plus the first ResultDescription.
            If ack = "1" Then
                getCallStatusMessage = "Successful"
                IO.File.Delete("feedSubmissionResult_" & _transactionID & ".xml")
            Else
                getCallStatusMessage = "Failed : " & xDoc.GetElementsByTagName("ResultDescription").Item(0).InnerText
            End If

            ' Searches the parallel arrays TransIDAR and TransSKUsAR from 0 to TransNdx - 1 for
            ' this ID; with no match the placeholder SKU text stays in the log and the return
            ' value.
            SKU = "?? Unknown ??"
            For i = 0 To TransNdx - 1
                If _transactionID = TransIDAR(i) Then
                    SKU = TransSKUsAR(i)
                    Exit For
                End If
            Next
            WriteLog(getCallStatusMessage & " SKU=" & vbTab & SKU, OpenMode.Append, True, True, 3, False)
            FnDebug("GUCS, " & getCallStatusMessage & " SKU=" & SKU & " transaction ID=" & _transactionID)
            If MyTesting Then
                '========= breakpoint
                Stop
            End If
        End If

        ' e.g. a match on SKU "A1" with success returns "SKU=A1 Successful".
        Return "SKU=" & SKU & " " & getCallStatusMessage
        Exit Function
L0: '#########################################################
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Update Call Status Err=" & Ern & " " & Erd
        If MyTesting Then
            '========= breakpoint
            Stop
        End If
        ' Re-raises with the original number and description, so the caller's own error handling
        ' sees the failure.
        Err.Raise(Ern, "Get Update Call Status", Erd)

    End Function

#End Region

#Region "##Set XML for Message Types"

#Region "##Set As XML"

    ''' <summary>
    ''' Inserts one typed message into the header envelope resource and submits it. msgType is
    ''' matched case-insensitively: Inventory fills SKU and Quantity, Price fills SKU and
    ''' StandardPrice, and Product loads value as a file path. Any other msgType leaves typeNode
    ''' Nothing, so the MessageID lookup raises and the function returns False. True means the file
    ''' was written and SendRequestToFeed was called, even if it returned "".
    ''' </summary>
    Private Function SetAsXML(msgType As String, ByVal SKU As String, value As String) As Boolean
        On Error GoTo L0
        Dim headerXML As XmlDocument = New XmlDocument
        Dim headerNode As XmlNode = Nothing
        Dim typeXML As XmlDocument = New XmlDocument
        Dim typeNode As XmlNode = Nothing
        Dim msgNode As XmlNode = Nothing
        Dim MessageCounter As Integer = 0
        Dim transCounter As Integer = 0
        Dim fileStream As System.IO.StreamWriter
        Dim CustomCopy As Integer
        Dim requiredXML As String = ""
        Dim ack As String = ""
        Dim msgDescription As String = ""
        getCallStatus = String.Empty
        headerXML.Load(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("ObvaTia.AmazonHeader.xml"))
        headerNode = headerXML.DocumentElement
        ' All three message types write to the same inventory file path, so each build replaces
        ' the previous file.
        finalPath = setInvFile
        ' ##############################################################
        ' ##############################################################
        If msgType.ToLower.Equals(inventory.ToLower) Then
            finalMessageType = invMessageType
            typeXML.Load(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("ObvaTia.Inventory.xml"))
            If typeXML Is Nothing Then
                MsgBox("Document for ObvaTia.Inventory.xml is nothing")
                SetAsXML = False
                Exit Function
            End If
            typeNode = typeXML.DocumentElement
            ' InnerText stores the SKU and quantity as plain text, so an & or < is escaped when
            ' written.
            typeNode(inventory)("SKU").InnerText = SKU
            typeNode(inventory)("Quantity").InnerText = value
        ElseIf msgType.ToLower.Equals("price") Then
            finalMessageType = "_POST_PRODUCT_PRICING_DATA_"
            typeXML.Load(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("ObvaTia.Price.xml"))
            If typeXML Is Nothing Then
                MsgBox("Document for ObvaTia.Price.xml is nothing")
                SetAsXML = False
                Exit Function
            End If
            typeNode = typeXML.DocumentElement
            typeNode("Price")("SKU").InnerText = SKU
            typeNode("Price")("StandardPrice").InnerText = value
        ElseIf msgType.ToLower.Equals("product") Then
            finalMessageType = "_POST_PRODUCT_DATA_"
            ' With no resolver, loading the caller's file does not fetch external DTDs or
            ' entities.
            typeXML.XmlResolver = Nothing
            typeXML.Load(value)
            typeNode = typeXML.DocumentElement
            CustomCopy = CustomCopy


            If CustomCopy = 406 Then
                CustomCopy = CustomCopy
            End If
        End If
        ' Only a MessageID that is a direct child of the message root is reset to 1.
        If Not typeNode("MessageID") Is Nothing Then
            typeNode("MessageID").InnerXml = "1"
        End If
        ' A node from another XmlDocument cannot be appended directly; ImportNode with True makes
        ' a deep copy owned by the header document.
        msgNode = headerXML.ImportNode(typeNode, True)

        headerNode.AppendChild(msgNode)
        headerNode("Header")("MerchantIdentifier").InnerXml = merchantId.ToString

        ' The msgType text is stored exactly as passed by the caller, e.g. "Price" from
        ' UpdatePrice.
        headerNode("MessageType").InnerXml = msgType
        ' The writer overwrites any existing file at finalPath.
        fileStream = New System.IO.StreamWriter(finalPath)
        Using fileStream
            fileStream.Write(headerXML.InnerXml)
        End Using
        tempmsgType = msgType
        getCallStatusMessage = SendRequestToFeed()

        Return True
        Exit Function

L0:
        '#########################################################
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Set As XML Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop : Resume Next : Resume
        End If
        getCallStatusMessage = Erd
        getCallStatus = Status.Failed.ToString

        MsgBox(Msg)
        ' SetAsXML has not been set True before any failure, so this returns False.
        Return SetAsXML
    End Function

#End Region

#Region "Send Request To Feed"

    ''' <summary>
    ''' Opens finalPath, sets FeedType, hashes the stream for ContentMD5 and submits it; on success
    ''' it returns the submission ID as text. On error it logs, calls CloseEnd and returns "", and
    ''' getCallStatusMessage then holds that "".
    ''' </summary>
    Private Function SendRequestToFeed() As String
        Dim i As Integer = 0

        docStatus = False
        On Error GoTo L0

        request.FeedContent = IO.File.Open(finalPath, IO.FileMode.Open, IO.FileAccess.Read)
        request.FeedType = finalMessageType
        request.ContentMD5 = MarketplaceWebServiceClient.CalculateContentMD5(request.FeedContent)
        ' Computing the MD5 reads the stream to its end; without this rewind, the submission would
        ' read from the end and send nothing.
        request.FeedContent.Position = 0
        _transactionID = SubmitFeedSample.InvokeSubmitFeed(service, request, "")
        request.FeedContent.Close()

        Return _transactionID.ToString
        Exit Function
L0: '#########################################################
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Send Request to Feed Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop : Resume
        End If

        FnDebug(Msg)
        StatusWrite(Msg, OpenMode.Output, True, True, 3, False)

        CloseEnd()
        Return ""
    End Function

#End Region

#End Region

#Region "##Set Ship As XML"

    ''' <summary>
    ''' Builds the order fulfillment envelope from the inline template, fills it from the underscore
    ''' shipment fields, writes it to finalPath and submits it. It returns True after a submission,
    ''' and False on error or on the testing skip.
    ''' </summary>
    Private Function SetShipXMLAndSubmitFeed() As Boolean
        On Error GoTo L1
        ' Static in an instance method keeps its value per instance across calls, so the testing
        ' stop below happens only on an instance's first call.
        Static CheckFirstRun As Boolean
        Dim fulfillmentXML As XmlDocument
        Dim fulfillmentNode As XmlNode
        Dim typeNode As XmlNode
        Dim msgNode As XmlNode
        Dim postalCode As String
        Dim fileStream As System.IO.StreamWriter
        Dim transStatus As Boolean
        Dim Dum As Integer
        Dim setRemove As Boolean = False
        Dim fileName As String = ""

        fulfillmentXML = New XmlDocument
        fulfillmentNode = Nothing
        typeNode = Nothing
        msgNode = Nothing
        getCallStatus = String.Empty
        fileName = ProdPath & "AmazonShipFeed.xml"
        If setRemove And My.Computer.FileSystem.FileExists(fileName) Then
            FnDebug("SSXASF, Using file " & fileName)
            fulfillmentXML.Load(fileName)
        Else
            FnDebug("SSXASF, Using constant <?xml version=""1.0""?>" &
                "<AmazonEnvelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:noNamespaceSchemaLocation=""amzn-envelope.xsd"">" &
                "<Header><DocumentVersion>1.01</DocumentVersion><MerchantIdentifier></MerchantIdentifier></Header>" &
                "<MessageType>OrderFulfillment</MessageType>" &
                "<Message>" &
                "<MessageID>1</MessageID>" &
                "<OrderFulfillment>" &
                "<AmazonOrderID></AmazonOrderID>" &
                "<FulfillmentDate></FulfillmentDate>" &
                "<FulfillmentData></FulfillmentData>" &
                "</OrderFulfillment>" &
                "</Message>" &
                "</AmazonEnvelope> ")
            fulfillmentXML.LoadXml("<?xml version=""1.0""?>" &
                "<AmazonEnvelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:noNamespaceSchemaLocation=""amzn-envelope.xsd"">" &
                "<Header><DocumentVersion>1.01</DocumentVersion><MerchantIdentifier></MerchantIdentifier></Header>" &
                "<MessageType>OrderFulfillment</MessageType>" &
                "<Message>" &
                "<MessageID>1</MessageID>" &
                "<OrderFulfillment>" &
                "<AmazonOrderID></AmazonOrderID>" &
                "<FulfillmentDate></FulfillmentDate>" &
                "<FulfillmentData></FulfillmentData>" &
                "</OrderFulfillment>" &
                "</Message>" &
                "</AmazonEnvelope> ")
        End If
        If fulfillmentXML Is Nothing Then
            MsgBox("Document for ObvaTia.Inventory.xml is nothing")
            SetShipXMLAndSubmitFeed = False
            Exit Function
        End If
        FnDebug("SSXASF, XML Feed=" & fulfillmentXML.InnerXml)
        fulfillmentNode = fulfillmentXML.DocumentElement
        ' Reads the merchant ID straight from settings rather than from the merchantId field.
        fulfillmentNode("Header")("MerchantIdentifier").InnerXml = My.Settings.merchantId
        fulfillmentNode("Message")("OrderFulfillment")("AmazonOrderID").InnerXml = _AmazonOrderID
        Dim dateOffset As DateTimeOffset = System.TimeZoneInfo.ConvertTimeBySystemTimeZoneId(_FulfillmentDate, If(Environment.OSVersion.Platform = PlatformID.Unix, "America/Los_Angeles", "Pacific Standard Time"))
        Dim signOffset As String = "-"
        If dateOffset.ToString.Contains("+") Then signOffset = "+"

        Dim offsetDateStr As String = dateOffset.Year.ToString("0000") & "-" & dateOffset.Month.ToString("00") & "-" & dateOffset.Day.ToString("00") & _
            "T" & dateOffset.TimeOfDay.ToString & signOffset & _
            dateOffset.Offset.Hours.ToString("00") & ":" & dateOffset.Offset.Minutes.ToString("00")
        ' formated "2022-03-16T10:14:16-00:00"

        Dim testDate As String = _FulfillmentDate.Year.ToString("0000") & "-" & _FulfillmentDate.Month.ToString("00") & "-" & _FulfillmentDate.Day.ToString("00") & _
            "T" & _FulfillmentDate.TimeOfDay.ToString
        Dum = Dum
        ' The date is written without an offset, built from the parts of _FulfillmentDate:
        ' 2022-03-16 10:14:16 gives "2022-03-16T10:14:16". TimeOfDay.ToString adds ".fffffff" when
        ' there are fractional seconds.
        fulfillmentNode("Message")("OrderFulfillment")("FulfillmentDate").InnerXml = testDate
        ' Exactly one carrier element is added: CarrierCode once _CarrierCode has been changed
        ' from its default, otherwise CarrierName.
        If _CarrierCode <> "1_Empty" Then
            typeNode = fulfillmentXML.CreateElement("CarrierCode")
            typeNode.InnerText = _CarrierCode
            fulfillmentNode("Message")("OrderFulfillment")("FulfillmentData").AppendChild(typeNode)
        Else
            typeNode = fulfillmentXML.CreateElement("CarrierName")
            typeNode.InnerText = _CarrierName
            fulfillmentNode("Message")("OrderFulfillment")("FulfillmentData").AppendChild(typeNode)
        End If
        ' ShippingMethod is skipped when empty, but the tracking number check below tests only the
        ' sentinel, so an empty or unset tracking number still writes the element.
        If _ShippingMethod <> "1_Empty" And _ShippingMethod <> "" Then
            typeNode = fulfillmentXML.CreateElement("ShippingMethod")
            typeNode.InnerText = _ShippingMethod
            fulfillmentNode("Message")("OrderFulfillment")("FulfillmentData").AppendChild(typeNode)
        End If
        If _ShipperTrackingNumber <> "1_Empty" Then
            typeNode = fulfillmentXML.CreateElement("ShipperTrackingNumber")
            typeNode.InnerText = _ShipperTrackingNumber
            fulfillmentNode("Message")("OrderFulfillment")("FulfillmentData").AppendChild(typeNode)
        End If
        ' Item is created on first need and shared, so with item ID "X9" and quantity "2" one Item
        ' holds MerchantOrderItemID X9 followed by Quantity 2.
        If _AmazonItemID <> "1_Empty" And _AmazonItemID <> "" Then
            If fulfillmentNode("Message")("OrderFulfillment")("Item") Is Nothing Then
                fulfillmentNode("Message")("OrderFulfillment").AppendChild(fulfillmentXML.CreateElement("Item"))
            End If
            typeNode = fulfillmentXML.CreateElement("MerchantOrderItemID")
            typeNode.InnerText = _AmazonItemID
            fulfillmentNode("Message")("OrderFulfillment")("Item").AppendChild(typeNode)
        End If
        FnDebug("GSXASF, XML=" & fulfillmentXML.InnerXml)

        If _Qty <> "1_Empty" And _Qty <> "" Then
            If fulfillmentNode("Message")("OrderFulfillment")("Item") Is Nothing Then
                fulfillmentNode("Message")("OrderFulfillment").AppendChild(fulfillmentXML.CreateElement("Item"))
            End If
            typeNode = fulfillmentXML.CreateElement("Quantity")
            typeNode.InnerText = _Qty
            fulfillmentNode("Message")("OrderFulfillment")("Item").AppendChild(typeNode)
        End If
        If MyTesting Then
            XMLDeb(fulfillmentXML.InnerXml, False, "", "")
        End If
        ' Deletes the old feed file so only this document is in it.
        If IO.File.Exists(finalPath) Then
            IO.File.Delete(finalPath)
        End If
        fileStream = New System.IO.StreamWriter(finalPath)
        Using fileStream
            fileStream.Write(fulfillmentXML.InnerXml)
        End Using

        ' With TestingDontUpdate, an instance's first call stops in the debugger and jumps past
        ' the submission, returning False; later calls submit normally.
        If TestingDontUpdate Then
            If Not (CheckFirstRun) Then
                CheckFirstRun = True
                Stop
                GoTo L0
            End If
        End If

        ' The submission ID stored here is what ShipOrder returns on success.
        getCallStatusMessage = SendRequestToFeed()
        SetShipXMLAndSubmitFeed = True
        GoTo L0
        '-###########################################################################
L1:
        '#########################################################
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Set As Ship XML Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop : Resume
        End If
        getCallStatusMessage = Erd
        getCallStatus = Status.Failed.ToString

        MsgBox(Msg)
        ' Returns False and leaves before L0, so the exit debug line is not written on the error
        ' path.
        Return SetShipXMLAndSubmitFeed
L0:
        ' Reached after a submission or after the testing skip, and logs the Boolean result.
        FnDebug("Set Ship XML And Submit Feed Exit " & SetShipXMLAndSubmitFeed)
    End Function

#End Region

End Class
