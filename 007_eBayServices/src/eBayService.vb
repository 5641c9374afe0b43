' Talks to the eBay XML API over HTTP POST and turns the responses into tab-separated text files
' through XSLT. Most request builders load an XML template from a file when one exists, or else
' use a built-in string. They fill in the token, ids, dates and paging, encode the text as UTF-8
' and send it through setRequestHeaders, which adds the credential and call-name headers from the
' fields the constructor sets. DownloadSoldItems and DownloadGetItemTrans combine sold listings,
' sale records and transaction details into LorveTorRecord elements, and DownLoadOrders gathers
' GetOrders pages; ConvertToText2 or ConvertToText then writes the file. Most methods have an On
' Error handler that stores Err in the shared Ern, Erd and Msg, stops and retries the failing line
' when MyTesting is set, and otherwise reports the message. Module-level values such as TokenID,
' XMLPath, TransactionCount and retB carry settings and progress between these calls.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl


''' <summary>
''' One instance holds the API server address and the credential fields, and every request made
''' through it posts to that one server.
''' </summary>
Public Class eBayService
    ''' <summary>
    ''' Picks the stylesheet ConvertToText loads, as XMLPath &amp; "eBay" &amp; DoingMainTag &amp;
    ''' ".xslt"; with this default it is the same file ConvertToText2 looks for first.
    ''' </summary>
    Public DoingMainTag As String = "GetSellingManagerSoldListingsRequest"
    ''' <summary>
    ''' Holds the request template path last looked up by seteBayCompleteSaleRequest,
    ''' seteBaySoldItemsRequest or SeteBayOrdersRequest; the first two put it into their error
    ''' messages.
    ''' </summary>
    Public TheFFn As String = ""
    ''' <summary>
    ''' Current application Id for eBay Dev Center
    ''' </summary>
    Private _AppID As String
    ''' <summary>
    ''' Current certification Id to make the calls to eBay
    ''' </summary>
    Private _AuthCert As String
    ''' <summary>
    ''' This is the current token that opens up one eBay user for the API to manipulate.
    ''' </summary>
    Private _AuthToken As String
    ''' <summary>
    ''' Developer account ID for making calls to eBay
    ''' </summary>
    Private _DevID As String
    ''' <summary>
    '''  POST calls to eBay need to go to this web service address
    ''' </summary>
    Private _APISERVER As String
    ''' <summary>
    '''   Construct the eBay service class used to make calls and hides all the low level communication
    '''   from you. Create this object first, then use the object to make calls.
    ''' </summary>
    ''' <param name="token">pass in a token that has previously been created by an eBay user (live or sandbox)</param>
    ''' <param name="ServerURL">address of the eBay API server</param>
    Public Sub New(ByVal token As String, ByVal ServerURL As String)

        ' Outside testing, any error here goes to StatusWriteBadEnd, and the End statement then
        ' stops the whole program, so a failed construction does not hand back an object.
        On Error GoTo E1

        ' setRequestHeaders sends these credential fields as headers on every call; the request
        ' bodies take their token from TokenID, not from _AuthToken.
        _AppID = "<EBAY_APP_ID>"
        _DevID = "<EBAY_DEV_ID>"
        _AuthCert = "<EBAY_CERT_ID>"

        _AuthToken = token
        ' WebRequest.Create in setRequestHeaders uses this address for every call, whatever the
        ' call name.
        _APISERVER = ServerURL

        _DevID = "<EBAY_DEV_ID>"
        _AppID = "<EBAY_APP_ID>"
        _AuthCert = "<EBAY_CERT_ID>"
        _AuthToken = "<EBAY_AUTH_TOKEN>"
        _AuthToken = "<EBAY_AUTH_TOKEN>"
        Exit Sub
E1:
        ' Shared handler pattern: Stop followed by Resume breaks into the debugger and then
        ' re-runs the statement that failed.
        Ern = Err.Number : Erd = Err.Description
        Msg = "New   Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWriteBadEnd(Msg)
        End

    End Sub

    ''' <summary>
    ''' Writes fileName by applying the stylesheet chosen through DoingMainTag to ordersDoc. Returns
    ''' True when the transform completes, and False after an error has been shown in a message box.
    ''' </summary>
    Function ConvertToText(ByVal ordersDoc As XmlDocument, ByVal fileName As String) As Boolean
        ' scan the incoming document for information about the orders!

        Dim f As Short = 0
        Dim s As String = ""
        On Error GoTo E1

        ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8; the output file is
        ' created or overwritten here, before the stylesheet is loaded.
        Dim output As XmlTextWriter = _
            New XmlTextWriter(fileName, Nothing)


        Dim eBayStyleSheet As XslTransform = New XslTransform()

        Dim ffn As String

        ffn = XMLPath & "eBay" & DoingMainTag & ".xslt"

        eBayStyleSheet.Load(ffn)
        ' Removing the default eBay namespace declaration by plain text replace and then reparsing
        ' puts the elements in no namespace, and unprefixed XPath in an XSLT 1.0 stylesheet
        ' matches only such elements. The caller's document is changed in place.
        ordersDoc.LoadXml(ordersDoc.InnerXml.Replace("xmlns=""urn:ebay:apis:eBLBaseComponents""", ""))
        ' Nothing as the argument list means the stylesheet receives no parameters.
        eBayStyleSheet.Transform(ordersDoc, Nothing, output)
        ' Closing flushes the written text and releases the output file.
        output.Close()

        Return True

' Errors from the steps above land here; outside testing the message is shown in a box and the
' function returns False.
E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "Convert To Text Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        If Ern = 57 Then
            Msg = "Out file is locked by another process. Please free the file then depress Yes otherwise No to Cancel."
            MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = 6 Then Resume

        Else
            MsgBox(Msg)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Writes pFileName from pOrdersDoc with XMLPath's
    ''' eBayGetSellingManagerSoldListingsRequest.xslt when that file exists. Otherwise it writes a
    ''' built-in stylesheet to a file of the same name prefixed with "~~", uses it, and deletes it
    ''' afterwards unless testing. Each SellingManagerSoldTransaction directly under a
    ''' LorveTorRecord becomes one tab-separated line after a header row.
    ''' </summary>
    Function ConvertToText2(ByVal pOrdersDoc As XmlDocument, ByVal pFileName As String) As Boolean
        ' scan the incoming document for information about the orders!

        Dim FnRequired As Boolean
        Dim f As Short = 0
        Dim output As XmlTextWriter
        Dim Stag As String = ""
        Dim ffn As String
        On Error GoTo E1

        output = New XmlTextWriter(pFileName, Nothing)

        Dim eBayStyleSheet As XslTransform = New XslTransform()
        Dim LorveTorStyleSheet As String

        ' A stylesheet placed here overrides the built-in one without any code change.
        LorveTorStyleSheet = XMLPath & "eBayGetSellingManagerSoldListingsRequest.xslt"
        ffn = XMLPath & "~~eBayGetSellingManagerSoldListingsRequest.xslt"
        If Not My.Computer.FileSystem.FileExists(LorveTorStyleSheet) Then
            FnDebug("Convert to Text 2 - Write XSLT ")
            ' FreeFile returns an unused file number; Output mode creates or truncates the
            ' temporary file, so a leftover from an earlier run is replaced.
            f = FreeFile() : FileOpen(f, ffn, OpenMode.Output)
            ' Header and data rows list the same 33 columns in the same order, tab-separated and
            ' ending in CR LF, and must stay aligned. Fields come from the transaction itself or,
            ' through "../", from its LorveTorRecord. ItemPrice is the price of the sale record's
            ' transaction with this ItemID and TransactionID.
            ' CreationTime is written twice, as CreationTime and SoldDate.
            Stag = "<?xml version=""1.0"" encoding=""UTF-8"" ?><xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/""><xsl:text>TransactionID&#x9;</xsl:text><xsl:text>SalesTaxPercent&#x9;</xsl:text><xsl:text>SalesTaxState&#x9;</xsl:text><xsl:text>SalesTaxIncludedInSthipping&#x9;</xsl:text><xsl:text>SalesTaxAmount&#x9;</xsl:text><xsl:text>SaleRecordID&#x9;</xsl:text><xsl:text>CreationTime&#x9;</xsl:text><xsl:text>ItemID&#x9;</xsl:text><xsl:text>QuantitySold&#x9;</xsl:text><xsl:text>ItemPrice&#x9;</xsl:text><xsl:text>SubtotalAmount&#x9;</xsl:text><xsl:text>ItemTitle&#x9;</xsl:text><xsl:text>CustomLabel&#x9;</xsl:text><xsl:text>ShippingAddress-Name&#x9;</xsl:text><xsl:text>ShippingAddress-Street1&#x9;</xsl:text><xsl:text>ShippingAddress-Street2&#x9;</xsl:text><xsl:text>ShippingAddress-CityName&#x9;</xsl:text><xsl:text>ShippingAddress-StateOrProvince&#x9;</xsl:text><xsl:text>ShippingAddress-Country&#x9;</xsl:text><xsl:text>ShippingAddress-PostalCode&#x9;</xsl:text><xsl:text>ShippingService&#x9;</xsl:text><xsl:text>ShippingServiceCost&#x9;</xsl:text><xsl:text>TotalAmount&#x9;</xsl:text><xsl:text>AdjustmentAmount&#x9;</xsl:text><xsl:text>CheckoutStatus&#x9;</xsl:text><xsl:text>PaymentMethodUsed&#x9;</xsl:text><xsl:text>PaymentHoldStatus&#x9;</xsl:text><xsl:text>ShippedTime&#x9;</xsl:text><xsl:text>PaidTime&#x9;</xsl:text><xsl:text>SoldDate&#x9;</xsl:text><xsl:text>EmailsSent&#x9;</xsl:text><xsl:text>BuyerID&#x9;</xsl:text><xsl:text>BuyerEmail</xsl:text><xsl:text>&#xD;&#xA;</xsl:text><xsl:for-each select=""//LorveTorRecord/SellingManagerSoldTransaction""><xsl:value-of select=""TransactionID""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""SalesTaxPercent""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""SalesTaxState""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""ShippingIncludedInTax""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""SalesTaxAmount""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""SaleRecordID""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""ItemID""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""QuantitySold""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/SellingManagerSoldTransaction[ItemID=current()/ItemID and TransactionID=current()/TransactionID]/ItemPrice""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/SubtotalAmount""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""ItemTitle""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""CustomLabel""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Name""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Street1""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Street2""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/CityName""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/StateOrProvince""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Country""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/PostalCode""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingDetails/ShippingServiceOptions/ShippingService""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/ShippingDetails/ShippingServiceOptions/ShippingServiceCost""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/TotalAmount""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/AdjustmentAmount""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/CheckoutStatus""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaymentMethodUsed""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaymentHoldStatus""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/ShippedTime""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaidTime""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/EmailsSent""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/BuyerID""/><xsl:text>&#x9;</xsl:text><xsl:value-of select=""../SellingManagerSoldOrder/BuyerEmail""/><xsl:text>&#xD;&#xA;</xsl:text></xsl:for-each></xsl:template></xsl:stylesheet>"
            ' PrintLine adds a line break after the stylesheet text, which the XSLT loader
            ' ignores.
            PrintLine(f, Stag)
            FileClose(f)
            ' From here the temporary file is the stylesheet that gets loaded.
            LorveTorStyleSheet = ffn
            FnRequired = True
        Else
            FnDebug("Convert to Text 2 - using existing XSLT ")
        End If

        eBayStyleSheet.Load(LorveTorStyleSheet)
        ' Same text-level namespace strip as in ConvertToText. It removes the declaration wherever
        ' it appears, including copies carried in with spliced fragments, so tax fields added to
        ' transactions also match the stylesheet's unprefixed paths.
        pOrdersDoc.LoadXml(pOrdersDoc.InnerXml.Replace("xmlns=""urn:ebay:apis:eBLBaseComponents""", ""))
        eBayStyleSheet.Transform(pOrdersDoc, Nothing, output)
        output.Close()
        ' From here errors are ignored, so a failure to delete the temporary stylesheet does not
        ' reach E1 and the method still returns True.
        On Error Resume Next
        If FnRequired Then
            If My.Computer.FileSystem.FileExists(ffn) Then
                ' When testing, the generated stylesheet stays on disk beside the expected
                ' stylesheet path.
                If MyTesting = False Then Kill(ffn)
            End If
        End If
        Return True

' Outside testing, the message is shown in a box and the function returns False.
E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "Convert To Text2 Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        If Ern = 57 Then
            Msg = "Out file is locked by another process. Please free the file then depress Yes otherwise No to Cancel."
            MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = 6 Then Resume

        Else
            MsgBox(Msg)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Requests GetOrders pages 1, 2, 3 and so on for the last ordersFrom days until a response's
    ''' HasMoreOrders is not "true". It joins the children of every response's root under one
    ''' OrderReports root and passes the result to ConvertToText, which uses the stylesheet named by
    ''' DoingMainTag. Exceptions are rethrown to the caller.
    ''' </summary>
    Sub DownLoadOrders(ByVal fileName As String, ByVal ordersFrom As Integer)
        ' loop until ALL orders have been retrieved from eBay
        ' these will be returned in XML format which we may convert to text if needed.


        Dim ordersDoc As XmlDocument = New XmlDocument()
        Dim ordersDL As String = ""
        Dim itemNo As Integer

        Dim tmpDoc As XmlDocument = Nothing
        itemNo = 1
        Try
            Do

                ' itemNo is the page number sent in Pagination/PageNumber, and it goes up by one
                ' for each response.
                tmpDoc = SeteBayOrdersRequest(ordersFrom, itemNo)
                ' Only the root's inner XML is kept, so each page adds its Ack, paging fields and
                ' orders as siblings under the later OrderReports root.
                ordersDL += tmpDoc.DocumentElement.InnerXml
                itemNo += 1
                ' A non-Success Ack only prints LongMessage to the console; on its own it does not
                ' end the loop.
                If tmpDoc.GetElementsByTagName("Ack").Item(0).InnerText <> "Success" Then
                    Console.WriteLine(tmpDoc.GetElementsByTagName("LongMessage").Item(0).InnerText)
                End If

                ' When the response has no GetOrdersResponse root, the method returns without
                ' writing any file.
                If tmpDoc("GetOrdersResponse") Is Nothing Then
                    Exit Sub
                End If
            Loop While (tmpDoc("GetOrdersResponse")("HasMoreOrders").InnerText = "true")

            ' Wrapping is needed because the joined pages have many top-level elements and LoadXml
            ' accepts only a single root.
            ordersDoc.LoadXml("<OrderReports>" + ordersDL + "</OrderReports>")

            ConvertToText(ordersDoc, fileName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds and posts a CompleteSale request that marks one transaction as shipped, optionally
    ''' with the tracking number, carrier and ship time from eBayTrackNo, eBayCarrier and
    ''' eBayShipDate. Returns eBay's response with its namespace kept. The template is XMLPath &amp;
    ''' "eBaycompleteSale.xml" when that file exists, or else the built-in string; either one
    ''' carries the %itemid%, %transid%, %shipdate%, %trackno%, %shipcarrier%, %ebver% and %token%
    ''' placeholders.
    ''' </summary>
    Function seteBayCompleteSaleRequest(ByVal pTransID As String, ByVal pItemID As String, Optional ByVal pOutReason As String = "") As XmlDocument
        Dim utf8Bytes() As Byte
        Dim myIR As XmlDocument
        Dim utf8Encoder As UTF8Encoding
        Dim streamOut As System.IO.Stream
        Dim apiRequest As HttpWebRequest
        Dim f As Short = 0
        Dim requestString, s As String
        Dim streamIn As Stream
        Dim myStreamReader As StreamReader
        Dim ffn As String = ""
        myIR = New XmlDocument
        On Error GoTo E1
        ffn = XMLPath & "eBaycompleteSale.xml"
        ' TheFFn lets the error handler name the template in its message.
        TheFFn = ffn
        s = "<?xml version=""1.0"" encoding=""utf-8""?><CompleteSaleRequest xmlns=""urn:ebay:apis:eBLBaseComponents""><RequesterCredentials><eBayAuthToken>%token%</eBayAuthToken>" & vbCrLf &
                "</RequesterCredentials><Version>%ebver%</Version><ItemID>%itemid%</ItemID>" &
                "<Shipment><ShipmentTrackingDetails><ShipmentTrackingNumber>%trackno%</ShipmentTrackingNumber>" &
                "<ShippingCarrierUsed>%shipcarrier%</ShippingCarrierUsed></ShipmentTrackingDetails>" &
                "<ShippedTime>%shipdate%</ShippedTime></Shipment><Shipped>true</Shipped><TransactionID>%transid%</TransactionID></CompleteSaleRequest>"

        If My.Computer.FileSystem.FileExists(TheFFn) Then
            s = My.Computer.FileSystem.ReadAllText(TheFFn)
            FnDebug("SetEBay Complete Sale Request using file")
        Else
            FnDebug("SetEBay Complete Sale Request using const")
        End If

        ' With neither a tracking number nor a ship date, the whole Shipment block is removed,
        ' even when eBayCarrier is set. The match is exact text, so it only hits a template whose
        ' Shipment block is written without spaces or breaks between tags, as in the built-in
        ' string.
        If eBayTrackNo = "" And eBayShipDate = "" Then
            f = f
            s = Replace(s, "<Shipment><ShipmentTrackingDetails><ShipmentTrackingNumber>%trackno%</ShipmentTrackingNumber><ShippingCarrierUsed>%shipcarrier%</ShippingCarrierUsed></ShipmentTrackingDetails><ShippedTime>%shipdate%</ShippedTime></Shipment>", "")

            f = f
        End If
        f = f
        ' Placeholders are filled innermost first. Values go in as raw text without XML escaping,
        ' so ids, tracking number and carrier must not contain "<" or "&", or LoadXml below
        ' raises.
        s = Replace(Replace(Replace(Replace(Replace(Replace(Replace(s, "%itemid%", pItemID), "%transid%", pTransID), "%shipdate%", eBayShipDate), "%trackno%", eBayTrackNo), "%shipcarrier%", eBayCarrier), "%ebver%", eBayVer), "%token%", TokenID)
        ' Each of these removals drops an element left empty by a blank value: Version when
        ' eBayVer is blank, and the carrier, ship time and tracking number when their values are
        ' blank.
        s = Replace(s, "<Version></Version>", "")
        s = Replace(s, "<ShippingCarrierUsed></ShippingCarrierUsed>", "")
        s = Replace(s, Replace("<ShippingCarrierUsed>%shipcarrier%</ShippingCarrierUsed>", "%shipcarrier%", ""), "")
        s = Replace(s, Replace("<ShippedTime>%shipdate%</ShippedTime>", "%shipdate%", ""), "")
        s = Replace(s, Replace("<ShipmentTrackingNumber>%trackno%</ShipmentTrackingNumber>", "%trackno%", ""), "")
        ' Drops the Shipment wrapper once everything inside it has been removed, which covers
        ' templates whose layout differs from the exact block matched above.
        s = Replace(s, "<Shipment><ShipmentTrackingDetails></ShipmentTrackingDetails></Shipment>", "")

        If MyTesting Then
            XMLDeb(s, "", "", "z:\CS.xml", False)
            XMLDeb(s, "", "", "z:\CS.txt", True)
        End If

        ' Parsing checks that the filled template is well-formed, and InnerXml then gives the
        ' exact text that is sent.
        myIR.LoadXml(s)
        Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
        f = f
        requestString = myIR.InnerXml
        utf8Encoder = New UTF8Encoding()

        ' The upper bound is the UTF-8 byte count minus one, so the array length equals the byte
        ' count and ContentLength matches the body. A non-ASCII character needs more bytes than
        ' characters: "é" is 1 character but 2 bytes.
        ReDim utf8Bytes(utf8Encoder.GetByteCount(requestString) - 1)

        enc.GetBytes(requestString, 0, requestString.Length, utf8Bytes, 0)
        If MyTesting Then
            ffn = ""
            ffn = Format(TransactionCount, "0000")
            ' write out the original information to XML
            XMLDeb(requestString, "eBayCompleteSaleReq" & ffn & ".xml", "", "Z:\XMLdeb.xml", False)

        End If
        ' setRequestHeaders takes the byte array before the body is written because it fixes
        ' ContentLength from its length; the call name matches the request's root element.
        apiRequest = setRequestHeaders(utf8Bytes, "CompleteSale")

        streamOut = Nothing
        ' GetRequestStream opens the connection, and the bytes written to it must equal the
        ' ContentLength already set.
        streamOut = apiRequest.GetRequestStream()

        streamOut.Write(utf8Bytes, 0, utf8Bytes.Length)
        streamOut.Close()


        ' GetResponse waits for eBay's reply up to the timeout set in setRequestHeaders; a timeout
        ' or an HTTP error status raises and goes to E1.
        streamIn = apiRequest.GetResponse().GetResponseStream()

        myStreamReader = New StreamReader(streamIn)

        myIR = New XmlDocument
        myIR.LoadXml(myStreamReader.ReadToEnd())
        myStreamReader.Close()

        streamIn.Close()
        Return myIR


' Outside testing the message goes to StatusWriteBadEnd, and if that returns, the function returns
' Nothing.
E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "set eBay CompleteSaleRequest Err=" & Ern & " " & Erd & " doing file & " & TheFFn
        If MyTesting Then Stop : Resume

        StatusWriteBadEnd(Msg)

    End Function

    ''' <summary>
    ''' Sends one CompleteSale through seteBayCompleteSaleRequest and checks its Ack. On "Failure"
    ''' the LongMessage goes to StatusWriteBadEnd and CloseEnd is called; the success path writes a
    ''' status line and returns True.
    ''' </summary>
    Function DoCompleteSale(ByVal pFileName As String, ByVal pTransID As String, ByVal pItemID As String, Optional ByVal pOutReason As String = "") As Boolean
        ' Mark the sale complete on eBay for the given transaction and item.

        Dim f As Short = 0
        Dim myExit As Boolean
        Dim t1 As String = ""
        Dim badreason As String = ""
        Dim myIR As XmlDocument = New XmlDocument
        Dim s As String

        Dim itemNo As Integer
        Dim PageCnt As Short
        Dim CompleteSaleDoc As XmlDocument
        s = ""

        myExit = False
        CompleteSaleDoc = Nothing
        itemNo = 1
        PageCnt = 0

        On Error GoTo E1

        f = TransactionCount

        PageCnt += 1
        CompleteSaleDoc = seteBayCompleteSaleRequest(pTransID, pItemID, pOutReason)

        If MyTesting Then XMLDeb(CompleteSaleDoc.InnerXml, "eBayCompleteSaleRespResDoc.xml", "", "Z:\XMLdeb.xml", True)

        ' Only an Ack of exactly "Failure" counts as failure here; "Warning" or "PartialFailure"
        ' pass as success.
        If CompleteSaleDoc.GetElementsByTagName("Ack").Item(0).InnerText = "Failure" Then

            badreason = CompleteSaleDoc.GetElementsByTagName("LongMessage").Item(0).InnerText

            f = f

            ' The ids appended to the reason come from the module-level TransID, ItemID and RefNo.
            badreason = badreason & " TransID=" & TransID & " ItemID=" & ItemID & " RefNo=" & RefNo

            StatusWriteBadEnd(badreason)
            CloseEnd()

        End If

        ' The status text is "0,Success " followed by TransID and ItemID.
        StatusWrite("0,Success " & TransID & " " & ItemID, OpenMode.Output, True, True, 3, False, False)
        myExit = True
        FnDebug("Do Complete Sale Exit " & myExit)
        Return myExit

' Outside testing the message is shown in a box, and the function then returns False, the Boolean
' default.
E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "Do Complete Sale Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        MsgBox(Msg)

    End Function

    ''' <summary>
    ''' Pages through GetSellingManagerSoldListings from page 1, eBayPerPage entries per page. For
    ''' each transaction it fetches the sale record and sales tax and collects one LorveTorRecord,
    ''' then writes pFileName with ConvertToText2.
    ''' </summary>
    Function DownloadSoldItems(ByVal pFileName As String, ByVal pFromDate As Date, ByVal pToDate As Date, Optional ByVal pOutReason As String = "") As Boolean
        ' Download the sold items feed page by page, fetch the sale record and
        ' sales tax for each transaction, then convert everything to text.

        Dim f As Short = 0
        Dim myExit As Boolean
        Dim t1 As String = ""
        Dim myIR As XmlDocument = New XmlDocument
        Dim s As String = ""
        Dim soldItemsDoc As XmlDocument
        Dim mynode As XmlNode
        Dim itemNo As Integer = 1
        Dim SaleRecord As XmlNode = Nothing
        Dim RecordCount As Integer = 0
        Dim SingleSaleDoc As XmlDocument = New XmlDocument
        Dim TransCount As Short = 0
        Dim doc4thisitem As XmlDocument
        Dim SalesTaxText As String = ""
        Dim BadReason As String = ""

        s = ""
        myExit = False
        soldItemsDoc = Nothing

        On Error GoTo E1

        f = TransactionCount

        ' itemNo is the page number; it starts at 1 and goes up by one after each page that is not
        ' the last.
        Do
            TransCount = TransCount + 1

            ' eBayPerPage sets EntriesPerPage, and the same date range is sent for every page.
            soldItemsDoc = seteBaySoldItemsRequest(pFromDate, pToDate, itemNo, eBayPerPage)

            If MyTesting Then XMLDeb(soldItemsDoc.InnerXml, "eBaySoldItemsRespResDoc.xml", "", "Z:\XMLdeb.xml", True)

            ' Only "Failure" Acks are reported here; warnings pass without a message.
            If soldItemsDoc.GetElementsByTagName("Ack").Item(0).InnerText = "Failure" Then

                t1 = soldItemsDoc.GetElementsByTagName("LongMessage").Item(0).InnerText & " from eBay"

                f = f

                FnDebug("Response XML " & soldItemsDoc.InnerXml)
                StatusWriteBadEnd(t1)
            End If

            mynode = soldItemsDoc.GetElementsByTagName("PaginationResult")(0)
            If Not mynode Is Nothing Then t1 = mynode.InnerText

            mynode = soldItemsDoc.GetElementsByTagName("TotalNumberOfPages")(0)
            ' Reset on every page, so a missing element cannot carry over the previous page's
            ' total.
            TotalNumberOfPagesSht = -3
            If Not mynode Is Nothing Then
                t1 = mynode.InnerText
                ' Val reads the leading number of the text, so "12" gives 12 and an empty string
                ' gives 0.
                TotalNumberOfPagesSht = Val(t1)
            End If
            mynode = soldItemsDoc.GetElementsByTagName("TotalNumberOfEntries")(0)
            TotalNumberOfEntriesSht = -3
            If Not mynode Is Nothing Then
                t1 = mynode.InnerText
                TotalNumberOfEntriesSht = Val(t1)
            End If
            FnDebug("Download Sold Items TotalNumberOfPages=" & TotalNumberOfPagesSht & " Entries=" & TotalNumberOfEntriesSht)

            ' need to get tax
            Dim RecCnt As Short = 0
            Dim cnt As Short = 0

            ' soldItemsDoc is the document we are after

            Dim PrevInNodeRefNo As String

            RecordCount = soldItemsDoc.GetElementsByTagName("SaleRecord").Count

            SaleRecord = soldItemsDoc.GetElementsByTagName("SaleRecord").Item(0)

            cnt = soldItemsDoc.GetElementsByTagName("SellingManagerSoldTransaction").Count
            If cnt <> RecordCount Then
                f = f
            End If

            ' PrevInNodeRefNo carries the last transaction number handled, across sale records and
            ' pages, for the fallback below.
            PrevInNodeRefNo = ""
            TransCount = 0
            ' Each SaleRecord is copied into its own document under a LorveTorFrameSaleRecord root.
            ' The tax splice and the ParentNode read below therefore act on this copy and leave
            ' soldItemsDoc unchanged.
            For Each SaleRecord In soldItemsDoc.GetElementsByTagName("SaleRecord")
                TransCount = 0
                ' InnerXml is used, not OuterXml, so the frame root takes the place of the
                ' SaleRecord element and its children become the frame's children.
                t1 = "<LorveTorFrameSaleRecord>" & SaleRecord.InnerXml & "</LorveTorFrameSaleRecord>"
                ' LoadXml replaces the previous sale record's content, so nodes from earlier
                ' iterations are no longer part of this document.
                SingleSaleDoc.LoadXml(t1)
                For Each mynode In SingleSaleDoc.GetElementsByTagName("SellingManagerSoldTransaction")
                    TransCount = TransCount + 1
                    Dim ItemIdNo, TransNo As String
                    ItemIdNo = "" : TransNo = ""
                    ItemIdNo = mynode("ItemID").InnerText
                    TransNo = mynode("TransactionID").InnerText
                    ' An empty or "0" number is borrowed from the previous transaction, but only
                    ' from the second transaction of a sale record onward. For example, numbers
                    ' "12" then "0" send "12" twice, while a first transaction with "0" keeps "0".
                    If TransNo = "" OrElse TransNo = "0" Then
                        If TransCount > 1 Then
                            TransNo = PrevInNodeRefNo
                        End If
                    End If
                    If TransNo = "593004190007" Then
                        f = f
                    End If
                    ' The sale record is requested for every transaction before the tax lookup,
                    ' including transactions that are later skipped as bad items.
                    doc4thisitem = seteBaySaleReportRequest(ItemIdNo, TransNo, pOutReason)
                    If TransNo = "593004190007" Then
                        f = f
                    End If

                    If MyTesting Then
                        t1 = ""
                        XMLDeb(doc4thisitem.InnerXml, "eBaySoldItemsNodeDoc" & t1 & ".xml", "", "Z:\XMLdeb.xml", True)
                    End If
                    If doc4thisitem Is Nothing Then FnDebug("Download Sold Items Failed doc is nothing " & pOutReason)

                    RecCnt = RecCnt + 1
                    ' Progress is reported once per 100 transactions: counts 1 to 99 stay silent,
                    ' and the 100th writes a status line and resets the counter.
                    If RecCnt >= 100 Then
                        RecCnt = 0
                        StatusWriteTemp("eBay Downloading Transaction Cnt=" & TransactionCount & ", ID=" & TransNo)
                    End If
                    Dim SalesTaxXML As String = ""
                    Dim ItemTransDoc As XmlDocument

                    ' A transaction whose number is still empty gets no tax lookup and no SalesTax
                    ' splice.
                    If TransNo <> "" Then
                        If Len(TransNo) < 4 And ItemIdNo = "170577646380" Then
                            f = f
                        End If

                        ' BadReason receives LongMessage when eBay reports Failure, and is cleared
                        ' otherwise.
                        ItemTransDoc = ItemTransGetSub(ItemIdNo, TransNo, BadReason)
                        If ItemTransDoc Is Nothing Then
                            ' BadItemsAR must already be allocated. When the index reaches its
                            ' length it grows to upper bound index+20; for example, a 10-slot
                            ' array at index 10 becomes 31 slots, 0 to 30.
                            If BadItemsNdx >= BadItemsAR.Length Then
                                ReDim Preserve BadItemsAR(BadItemsNdx + 20)
                            End If
                            BadItemsAR(BadItemsNdx) = ItemIdNo & vbTab & TransNo
                            BadItemsNdx = BadItemsNdx + 1
                            FnDebug("Download Sold Items Failed ItemTransDoc is nothing " & BadReason & ",Item=" & ItemIdNo & ",Trans=" & TransNo)
                            ' When retB is 2 the whole download stops at E2 and returns False
                            ' without writing the file. With any other value only this transaction
                            ' is skipped: it gets no LorveTorRecord and is not counted.
                            If retB = 2 Then GoTo E2 Else GoTo NextTrans
                        End If
                        ' Only the first SalesTax element in the response is used.
                        If Not ItemTransDoc.GetElementsByTagName("SalesTax").Item(0) Is Nothing Then
                            ' InnerXml keeps the child elements of SalesTax, which get spliced
                            ' into the transaction; InnerText joins their texts and is only
                            ' inspected when testing.
                            SalesTaxXML = ItemTransDoc.GetElementsByTagName("SalesTax").Item(0).InnerXml
                            SalesTaxText = ItemTransDoc.GetElementsByTagName("SalesTax").Item(0).InnerText

                            If MyTesting Then
                                XMLDeb(SalesTaxXML, "SalesTaxXM.xml", "", "Z:\XMLdeb.xml", True)

                                f = f

                                If SalesTaxText <> "0.0false0.0" Then
                                    f = f
                                End If

                            End If
                        End If
                    End If

                    ' The splice works on text: the tax fields go right after the closing
                    ' TransactionID tag, which makes them direct children of the transaction,
                    ' where the stylesheet reads SalesTaxPercent, SalesTaxState,
                    ' ShippingIncludedInTax and SalesTaxAmount. Replace hits every closing
                    ' TransactionID tag in the text.
                    t1 = mynode.InnerXml
                    f = HowMany(t1, "</TransactionID>", Nothing, True)
                    If TransNo <> "" And f = f And SalesTaxXML <> "" Then
                        t1 = Replace(t1, "</TransactionID>", "</TransactionID>" & SalesTaxXML)
                        If MyTesting Then XMLDeb(s, "eBayItemTransForSalesTaxRep.xml", "", "Z:\XMLdeb.xml", True)
                        ' Setting InnerXml reparses the edited text in place, so the change is
                        ' visible through mynode.ParentNode when the record is built below.
                        mynode.InnerXml = t1
                        f = f
                    Else
                        f = f
                    End If

                    ' The record holds this transaction and the sale record's other children (not
                    ' its other transactions, which get records of their own), plus the children of
                    ' the sale record response. The built-in stylesheet reads only transactions
                    ' directly under LorveTorRecord.
                    s = s & "<LorveTorRecord>" & RecordXml(mynode.ParentNode, mynode) & doc4thisitem.DocumentElement.InnerXml & "</LorveTorRecord>"

                    If MyTesting Then
                        XMLDeb("<Top>" & mynode.ParentNode.InnerXml & "</Top>", "ParentNode.XML", "", "Z:\XMLdeb.xml", True)
                        XMLDeb("<Top>" & doc4thisitem.DocumentElement.InnerXml & "</Top>", "DocNode.XML", "", "Z:\XMLdeb.xml", True)
                        XMLDeb(s, "MyOutXML.xml", "", "Z:\XMLdeb.xml", True)
                    End If

                    If TransNo = "593004190007" Then
                        f = f
                    End If

                    ' TransactionCount is module-level and is not reset in this method, so it
                    ' keeps counting across pages and calls.
                    TransactionCount = TransactionCount + 1
                    If TransactionCount >= TotalNumberOfEntriesSht Then f = f
NextTrans:
                    ' Reached both after a normal transaction and after a skipped bad item, so a
                    ' skipped transaction's number can still be borrowed by the next one in the
                    ' same sale record.
                    PrevInNodeRefNo = TransNo
                Next
            Next SaleRecord

            ' The loop ends on the last page eBay reports, whatever was counted or left out as a
            ' bad item. When TotalNumberOfPages is absent the total stays -3, and the loop ends
            ' after the first page.
            If itemNo >= TotalNumberOfPagesSht Then
                FnDebug("Download Sold items looping Count" & TransactionCount & ", total=" & TotalNumberOfEntriesSht & " page=" & itemNo)
                Exit Do
            End If

            itemNo = itemNo + 1

        Loop

        FnDebug("Download Sold items looping Complete " & TransactionCount & ", total=" & TotalNumberOfEntriesSht & " page=" & itemNo)

        ' The built-in stylesheet selects //LorveTorRecord and never reads the root name, so
        ' DownloadGetItemTrans can use a different root.
        t1 = "<OrderReports>" & s & "</OrderReports>"
        ' The joined records form one document. An empty download gives an empty OrderReports
        ' element, and with the built-in stylesheet the output holds only the header row.
        myIR.LoadXml(t1)
        If MyTesting Then XMLDeb(t1, "MyS.xml", "", "Z:\XMLdeb.xml", True)
        ConvertToText2(myIR, pFileName)

        myExit = True
' Shared exit for success and for the bad-item stop; myExit tells the two apart.
E2:     FnDebug("Download Sold Items Exit " & myExit)

        Return myExit

' Outside testing the message is shown in a box, and the function returns False.
E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "Download Sold Items Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        MsgBox(Msg)

    End Function
    ''' <summary>
    ''' The children of pParent as XML text, leaving out those named as pKeep except pKeep itself.
    ''' </summary>
    Function RecordXml(ByVal pParent As XmlNode, ByVal pKeep As XmlNode) As String
        ' Keeps the order of the children. For example, children SaleRecordID, T1, T2,
        ' CreationTime, with T1 as pKeep and both Ts named SellingManagerSoldTransaction, give
        ' SaleRecordID, T1, CreationTime. OuterXml keeps each child's own tags.
        Return String.Concat(From n As XmlNode In pParent.ChildNodes Where n Is pKeep OrElse n.Name <> pKeep.Name Select n.OuterXml)
    End Function
    ''' <summary>
    ''' Wraps seteBayGetItemTransRequest and returns eBay's GetItemTransactions response. It returns
    ''' Nothing when the Ack is "Failure", with pOutReason then holding LongMessage, or when an
    ''' error reaches E1 after a message box. retB and pOutReason are cleared before the request is
    ''' sent.
    ''' </summary>
    Function ItemTransGetSub(ByVal pItemId As String, Optional ByVal pTransId As String = "", Optional ByRef pOutReason As String = "") As XmlDocument

        Dim f As Short = 0
        Dim myitemtrans As XmlDocument
        Dim retXML As XmlDocument = New XmlDocument
        Dim s As String = ""
        Dim itemno As Integer = 1

        On Error GoTo E1

        retB = 0 : pOutReason = ""

        If MyTesting Then f = f

        myitemtrans = seteBayGetItemTransRequest(pItemId, pTransId)
        If MyTesting Then XMLDeb(myitemtrans.InnerXml, "eBayItemTransFrom.xml", "", "Z:\XMLdeb.xml", False)

        ' When the request itself failed and returned Nothing, this line raises and E1 handles it.
        If myitemtrans.GetElementsByTagName("Ack").Item(0).InnerText = "Failure" Then
            pOutReason = myitemtrans.GetElementsByTagName("LongMessage").Item(0).InnerText
            FnDebug("Item Trans Get Sub Ack Failure " & pOutReason)

            f = f
            Return Nothing
        End If

        If myitemtrans Is Nothing Then f = f

        Return myitemtrans

E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "set EBay Get ITem Trans Request Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        FnDebug(Msg)
        MsgBox(Msg)

    End Function


    ''' <summary>
    ''' Fetches GetItemTransactions for pItemId, then fetches the sale record for each Transaction
    ''' in the response. It builds one LorveTorRecord per transaction and writes pFFn through
    ''' ConvertToText2 under a LorveTorOrderReports root. An empty pTransId is sent as an empty
    ''' TransactionID element.
    ''' </summary>
    Sub DownloadGetItemTrans(ByVal pFFn As String, ByVal pFromDate As Date, ByVal pToDate As Date, ByVal pItemId As String, Optional ByVal pTransId As String = "")
        Dim f As Short = 0
        Dim mynode As XmlNode
        Dim retXML As XmlDocument = New XmlDocument
        Dim s As String = ""
        Dim itemno As Integer = 1
        Dim t1 As String = ""

        Dim derivedDoc As XmlDocument = Nothing

        On Error GoTo E1

        ' When ItemTransGetSub returns Nothing, the first member access below raises and E1 shows
        ' the message.
        derivedDoc = ItemTransGetSub(pItemId, pTransId)

        If MyTesting Then XMLDeb(derivedDoc.InnerXml, "eBayGetItemTransResp.XML", "", "Z:\XMLdeb.xml", False)

        If derivedDoc.GetElementsByTagName("Ack").Item(0).InnerText = "Failure" Then
            Console.WriteLine(derivedDoc.GetElementsByTagName("LongMessage").Item(0).InnerText)
            t1 = derivedDoc.GetElementsByTagName("LongMessage").Item(0).InnerText
            f = f
        End If

        ' GetElementsByTagName matches the unprefixed name even though this response still carries
        ' the eBay namespace, because it compares qualified names.
        For Each mynode In derivedDoc.GetElementsByTagName("Transaction")

            Dim OneDoc As XmlDocument

            ' The unprefixed SelectSingleNode path works on OneDoc because
            ' seteBaySaleReportRequest stripped the namespace. The record first holds the order's
            ' children with only the matching transaction, then every child of the response root,
            ' and the stylesheet's ../SellingManagerSoldOrder paths resolve to the full order in
            ' that second part.
            OneDoc = seteBaySaleReportRequest(pItemId, mynode("TransactionID").InnerText)
            ' Of the order's transactions, the record holds only this one.
            s = s & "<LorveTorRecord>" & RecordXml(OneDoc.DocumentElement("SellingManagerSoldOrder"), OneDoc.SelectSingleNode("//SellingManagerSoldTransaction[ItemID='" & pItemId & "' and TransactionID='" & mynode("TransactionID").InnerText & "']")) & OneDoc.DocumentElement.InnerXml & "</LorveTorRecord>"

        Next mynode
        retXML.LoadXml("<LorveTorOrderReports>" & s & "</LorveTorOrderReports>")

        ConvertToText2(retXML, pFFn)

        Exit Sub

E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "set EBay Get ITem Trans Request Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        MsgBox(Msg)

    End Sub

    ''' <summary>
    ''' Builds a GetItemTransactions request with DetailLevel ReturnAll for one item and
    ''' transaction, posts it, and returns the response with the eBay namespace kept.
    ''' </summary>
    Function seteBayGetItemTransRequest(ByVal pItemId As String, ByVal pTransID As String, Optional ByVal pNoOfDays As String = "", Optional ByVal pFromDate As Date = Nothing, Optional ByVal pToDate As Date = Nothing) As XmlDocument

        Dim orderRequest As XmlDocument = New XmlDocument()
        Dim utf8Bytes() As Byte
        Dim retDoc As XmlDocument
        Dim utf8Encoder As UTF8Encoding
        Dim requestString As String
        Dim streamOut As System.IO.Stream
        Dim apiRequest As HttpWebRequest
        Dim f As Short = 0
        Dim myStreamReader As StreamReader
        Dim s As String = ""
        Dim MyZFromDate As String = ""
        Dim myZToDate As String = ""


        On Error GoTo E1
        MyZFromDate = pFromDate.ToString("yyyy-MM-ddThh:mm:ss")
        myZToDate = pFromDate.ToString("yyyy-MM-ddThh:mm:ss")

        s = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
                "<GetItemTransactionsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & vbCrLf &
                "<RequesterCredentials><eBayAuthToken>%token%</eBayAuthToken></RequesterCredentials>" & vbCrLf &
                "<DetailLevel>ReturnAll</DetailLevel>" & vbCrLf &
                "<ItemID>%itemid%</ItemID><TransactionID>%transid%</TransactionID>" & vbCrLf &
                "</GetItemTransactionsRequest>"

        s = Replace(Replace(s, "%FromDateTime%", MyZFromDate), "%ToDateTime%", myZToDate)

        s = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
                "<GetItemTransactionsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & vbCrLf &
                "<RequesterCredentials><eBayAuthToken>%token%</eBayAuthToken></RequesterCredentials>" & vbCrLf &
                "<DetailLevel>ReturnAll</DetailLevel>" & vbCrLf &
                "<ItemID>%itemid%</ItemID><TransactionID>%transid%</TransactionID>" & vbCrLf &
                "</GetItemTransactionsRequest>"

        ' Item and transaction ids go in as raw text; eBReplacements then fills %token% from
        ' TokenID and removes any empty filter placeholder.
        s = Replace(Replace(s, "%itemid%", pItemId), "%transid%", pTransID)
        s = eBReplacements(s)
        orderRequest.LoadXml(s)

        ' Extract the XML string from the document
        ' UTF8 Encode the XML string so that it's ready for the byte stream
        requestString = orderRequest.InnerXml
        utf8Encoder = New UTF8Encoding()
        ' The array is sized to the exact UTF-8 byte count so that ContentLength matches the body.
        ReDim utf8Bytes(utf8Encoder.GetByteCount(requestString) - 1)
        Dim coding As System.Text.Encoding = System.Text.Encoding.UTF8
        coding.GetBytes(requestString, 0, requestString.Length, utf8Bytes, 0)

        If MyTesting Then XMLDeb(requestString, "eBayGetItemTransReq.XML", "", "Z:\XMLdeb.xml", False)

        ' The call name matches the GetItemTransactionsRequest root element.
        apiRequest = setRequestHeaders(utf8Bytes, "GetItemTransactions")

        streamOut = Nothing
        streamOut = apiRequest.GetRequestStream()

        ' Send the XML in the Post body
        streamOut.Write(utf8Bytes, 0, utf8Bytes.Length)
        streamOut.Close()

        ' The response body is read in full and parsed; a timeout or an HTTP error status raises
        ' into E1 instead.
        Dim myStreamWriter As Stream = apiRequest.GetResponse().GetResponseStream()
        myStreamReader = New StreamReader(myStreamWriter)

        ' return back the document that came out of eBay
        retDoc = New XmlDocument
        retDoc.LoadXml(myStreamReader.ReadToEnd())
        myStreamReader.Close()

        myStreamWriter.Close()
        Console.WriteLine("Sending Request TransId=" & pTransID & " ItemId=" & pItemId)
        If MyTesting Then XMLDeb(retDoc.InnerXml, "eBayGetItemTransRespA.XML", "", "Z:\XMLdeb.xml", False)

        Return retDoc

E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "set EBay Get ITem Trans Request Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        ' After the message box the function returns Nothing.
        MsgBox(Msg)

    End Function


    ''' <summary>
    ''' Builds one GetSellingManagerSoldListings page request: template from XMLPath when present,
    ''' one Filter element per non-empty FiltersAR entry, TokenID as the token, and pFromDate as
    ''' TimeFrom. TimeTo is pToDate, capped at the current UTC time and moved back by ToSecsBack
    ''' seconds; the page number and page size come last. Returns the response with its namespace
    ''' kept.
    ''' </summary>
    Function seteBaySoldItemsRequest(ByVal pFromDate As Date, ByVal pToDate As Date, Optional ByVal pPageNumber As String = "1", Optional ByVal pEntriesPerPage As String = "200") As XmlDocument

        Dim orderRequest As XmlDocument = New XmlDocument()
        Dim utf8Bytes() As Byte
        Dim retDoc As XmlDocument
        Dim utf8Encoder As UTF8Encoding
        Dim requestString As String
        Dim streamOut As System.IO.Stream
        Dim apiRequest As HttpWebRequest
        Dim f As Short = 0
        Dim myStreamReader As StreamReader
        Dim s As String = ""
        Dim MyZToDate As String = ""
        Dim USD As DateTime
        Dim ffn As String = ""

        On Error GoTo E1

        ffn = XMLPath & "eBayGetSellingManagerSoldListingsRequest.xml"

        TheFFn = ffn

        s = "<?xml version=""1.0"" encoding=""utf-8"" ?>" &
                "<GetSellingManagerSoldListingsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" &
                "<RequesterCredentials>" &
                "<eBayAuthToken>ABC...123</eBayAuthToken></RequesterCredentials>" &
                "<Pagination>" &
                "<EntriesPerPage>200</EntriesPerPage><PageNumber>1</PageNumber></Pagination>" &
                "<Filter>%PaidShipped%</Filter>" &
                "<SaleDateRange>" &
                "<TimeFrom>2010-01-010T00:00:00.000Z</TimeFrom><TimeTo>2011-01-010T00:00:00.000Z</TimeTo>" &
                  "</SaleDateRange></GetSellingManagerSoldListingsRequest>"

        ' A file template replaces the built-in text completely; it must contain every element set
        ' by name below, or those lines raise.
        If My.Computer.FileSystem.FileExists(TheFFn) Then
            s = My.Computer.FileSystem.ReadAllText(TheFFn)
            FnDebug("SetEBay Sold Items Request using file")
        Else
            FnDebug("SetEBay Sold Items Request using const")
        End If

        ' add a filter tag for each filter in use
        For f = 0 To UBound(FiltersAR)
            ' Each non-empty filter doubles the placeholder element and fills the first copy. For
            ' example, with FiltersAR "A", "", "B", the text becomes
            ' <Filter>A</Filter><Filter>B</Filter> followed by one placeholder, and that leftover
            ' placeholder is removed after the loop.
            If FiltersAR(f) <> "" Then
                s = Replace(s, "<Filter>%PaidShipped%</Filter>", "<Filter>%PaidShipped%</Filter><Filter>%PaidShipped%</Filter>")
                ebFilter = FiltersAR(f)
                s = Replace(s, "%PaidShipped%", ebFilter, , 1)
            End If
        Next f

        ' remove all other filter tags if present
        s = Replace(s, "<Filter>%PaidShipped%</Filter>", "")  'all others
        orderRequest.LoadXml(s)
        ' Setting InnerText escapes the token as text, unlike the plain string Replace used in the
        ' other builders.
        orderRequest("GetSellingManagerSoldListingsRequest")("RequesterCredentials")("eBayAuthToken").InnerText = TokenID

        ' HH gives a 24-hour clock, and Zulu is appended to the formatted time.
        orderRequest("GetSellingManagerSoldListingsRequest")("SaleDateRange")("TimeFrom").InnerText = pFromDate.ToString("yyyy-MM-ddTHH:mm:ss") & Zulu

        s = CStr(pToDate)

        ' gets the current date/time in UTC
        If pToDate > Now.ToUniversalTime Then
            ' A TimeTo later than the current UTC time is replaced by the current UTC time.
            USD = Now : USD = USD.ToUniversalTime
            FnDebug("Changing To date to current GMT Time from=" & pToDate & " to " & USD)
            pToDate = USD
        End If

        If ToSecsBack Then
            ' When ToSecsBack is non-zero, TimeTo moves back by that many seconds.
            pToDate = DateAdd(DateInterval.Second, -ToSecsBack, pToDate)
        End If
        orderRequest("GetSellingManagerSoldListingsRequest")("SaleDateRange")("TimeTo").InnerText = pToDate.ToString("yyyy-MM-ddTHH:mm:ss") & Zulu


        ' The page number and size overwrite whatever the template holds, so the caller controls
        ' paging.
        orderRequest("GetSellingManagerSoldListingsRequest")("Pagination")("PageNumber").InnerText = pPageNumber
        orderRequest("GetSellingManagerSoldListingsRequest")("Pagination")("EntriesPerPage").InnerText = pEntriesPerPage

        ' log the request without the token
        s = Replace(orderRequest.InnerXml, TokenID, "nnn...nnnn")
        ' The token is masked only in the logged text; the document that is sent still carries it.
        FnDebug("Set Ebay IR, xml=" & vbCrLf & s)

        ' UTF8 Encode the XML string so that it's ready for the byte stream
        requestString = orderRequest.InnerXml
        utf8Encoder = New UTF8Encoding()
        ReDim utf8Bytes(utf8Encoder.GetByteCount(requestString) - 1)
        Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
        enc.GetBytes(requestString, 0, requestString.Length, utf8Bytes, 0)
        If MyTesting Then
            s = ""
            s = Format(TransactionCount, "0000")
            ' write out the original information to XML
            XMLDeb(requestString, "eBaySoldItemsReq" & s & ".xml", "", "Z:\XMLdeb.xml", False)

        End If
        ' The call name matches the GetSellingManagerSoldListingsRequest root element.
        apiRequest = setRequestHeaders(utf8Bytes, "GetSellingManagerSoldListings")

        streamOut = Nothing
        streamOut = apiRequest.GetRequestStream()

        ' Send the XML in the Post body
        streamOut.Write(utf8Bytes, 0, utf8Bytes.Length)
        streamOut.Close()

        Dim myStreamWriter As Stream = apiRequest.GetResponse().GetResponseStream()
        myStreamReader = New StreamReader(myStreamWriter)

        ' return back the document that came out of eBay
        retDoc = New XmlDocument
        retDoc.LoadXml(myStreamReader.ReadToEnd())
        myStreamReader.Close()
        myStreamWriter.Close()
        Return retDoc


E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "set eBay SoldItemsRequest Err=" & Ern & " " & Erd & " doing file & " & TheFFn
        If MyTesting Then Stop : Resume

        ' Outside testing the message goes to StatusWriteBadEnd, and if that returns, the function
        ' returns Nothing.
        StatusWriteBadEnd(Msg)

    End Function

    ''' <summary>
    ''' Sends GetSellingManagerSaleRecord for one item and transaction. The response namespace is
    ''' stripped so its children can be spliced into LorveTorRecord and matched by the stylesheet's
    ''' unprefixed XPath.
    ''' </summary>
    Function seteBaySaleReportRequest(ByVal pItemId As String, ByVal pTransID As String, Optional ByVal pOutReason As String = "") As XmlDocument
        Dim f As Short = 0
        Dim s As String
        Dim orderRequest As XmlDocument
        Dim utf8Bytes() As Byte
        Dim utf8Encoder As UTF8Encoding
        Dim requestString As String
        Dim streamOut As System.IO.Stream
        Dim apiRequest As HttpWebRequest
        Dim myStreamReader As StreamReader
        Dim myStreamWriter As Stream


        On Error GoTo E1

        orderRequest = New XmlDocument

        ' load the file
        s = "eBayGetSellingManagerSaleRecordRequest.xml"

        ' This template name has no folder, so it is looked up relative to the current directory,
        ' unlike the other templates under XMLPath.
        If My.Computer.FileSystem.FileExists(s) Then
            orderRequest.Load(s)
        Else
            orderRequest.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
          "<GetSellingManagerSaleRecordRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & vbCrLf &
          "<RequesterCredentials>" & vbCrLf &
          "<eBayAuthToken></eBayAuthToken>" & vbCrLf &
          "</RequesterCredentials>" & vbCrLf &
          "<TransactionID>0</TransactionID>" & vbCrLf &
          "<ItemID>110045608412</ItemID>" & vbCrLf &
          "</GetSellingManagerSaleRecordRequest>")

        End If

        ' All three fields are set through the DOM, so a file template must contain them, and the
        ' token and ids are escaped as text.
        orderRequest("GetSellingManagerSaleRecordRequest")("RequesterCredentials")("eBayAuthToken").InnerText = TokenID
        orderRequest("GetSellingManagerSaleRecordRequest")("TransactionID").InnerText = pTransID
        orderRequest("GetSellingManagerSaleRecordRequest")("ItemID").InnerText = pItemId

        ' UTF8 Encode the XML string so that it's ready for the byte stream
        requestString = orderRequest.InnerXml
        utf8Encoder = New UTF8Encoding()
        ReDim utf8Bytes(utf8Encoder.GetByteCount(requestString) - 1)
        Dim RequestEnc As System.Text.Encoding = System.Text.Encoding.UTF8
        RequestEnc.GetBytes(requestString, 0, requestString.Length, utf8Bytes, 0)
        apiRequest = setRequestHeaders(utf8Bytes, "GetSellingManagerSaleRecord")

        streamOut = Nothing
        pOutReason = ""
        streamOut = apiRequest.GetRequestStream()

        ' Send the XML in the Post body
        streamOut.Write(utf8Bytes, 0, utf8Bytes.Length)
        streamOut.Close()

        ' The response is read in full before the namespace is stripped as text and the result
        ' parsed; a timeout or an HTTP error status raises into E1.
        myStreamWriter = apiRequest.GetResponse().GetResponseStream()
        myStreamReader = New StreamReader(myStreamWriter)

        ' return back the document that came out of eBay
        orderRequest = New XmlDocument()
        orderRequest.LoadXml(myStreamReader.ReadToEnd().Replace("xmlns=""urn:ebay:apis:eBLBaseComponents""", ""))
        myStreamReader.Close()
        myStreamWriter.Close()
        Return orderRequest

E1:     Ern = Err.Number : Erd = Err.Description
        Msg = "set eBay Sale Report Request Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume

        ' Outside testing the message goes to StatusWriteBadEnd, and if that returns, the function
        ' returns Nothing.
        StatusWriteBadEnd(Msg)

    End Function

    ''' <summary>
    ''' Sends GetOrders for page pPageNumber of the orders created in the last ordersFrom days with
    ''' status eBayOrderStatus. The response comes back without the eBay namespace.
    ''' </summary>
    Function SeteBayOrdersRequest(ByVal ordersFrom As Integer, Optional ByVal pPageNumber As Integer = 1) As XmlDocument
        ' create a new request xml doc based on the template doc
        ' add some dates and ebay order statuses to get relevant info between the dates specified.
        ' This is for looking at all orders

        Dim orderRequest As XmlDocument, s As String = ""

        orderRequest = New XmlDocument
        ' This method has no On Error handler, so failures other than a WebException while
        ' sending, such as a template missing an element set below, go to the caller.
        TheFFn = XMLPath & "GetOrdersRequest.xml"
        If My.Computer.FileSystem.FileExists(TheFFn) Then
            orderRequest.Load(TheFFn)
        Else
            orderRequest.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><GetOrdersRequest xmlns=""urn:ebay:apis:eBLBaseComponents""><RequesterCredentials><eBayAuthToken>ABC...123</eBayAuthToken></RequesterCredentials><CreateTimeFrom>2005-01-20T20:34:44.000Z</CreateTimeFrom><CreateTimeTo>2006-02-19T20:34:44.000Z</CreateTimeTo><OrderRole>Seller</OrderRole><OrderStatus>Active</OrderStatus></GetOrdersRequest>")
        End If

        Dim orderStatus As String

        ' The template must have RequesterCredentials/eBayAuthToken, CreateTimeFrom, CreateTimeTo,
        ' OrderRole and OrderStatus under its root, or these assignments raise.
        orderRequest("GetOrdersRequest")("RequesterCredentials")("eBayAuthToken").InnerText = TokenID

        ' insert time range for orders
        orderRequest("GetOrdersRequest")("CreateTimeFrom").InnerText = DateTime.Today.AddDays(0 - ordersFrom).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss") & Zulu
        ' The range runs from local midnight ordersFrom days ago to local midnight today, both
        ' converted to UTC. For example, ordersFrom = 7 on a Thursday covers the previous
        ' Thursday's midnight up to today's midnight, so orders created today fall outside it.
        orderRequest("GetOrdersRequest")("CreateTimeTo").InnerText = DateTime.Today.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss") & Zulu
        orderRequest("GetOrdersRequest")("OrderRole").InnerText = "Seller"

        'insert order types we want
        'Competing - Buy it now  type offer but not paid
        'Active - Current listing or awaiting payment, with payment, with shipping - have not shipped
        'Completed - finished and shipped.

        orderStatus = eBayOrderStatus
        ' The status comes from the module-level eBayOrderStatus and replaces the template's
        ' value.
        orderRequest("GetOrdersRequest")("OrderStatus").InnerText = orderStatus

        ' The page asked for; a template without Pagination or its PageNumber gets them.
        If orderRequest("GetOrdersRequest")("Pagination") Is Nothing Then orderRequest("GetOrdersRequest").AppendChild(orderRequest.CreateElement("Pagination", orderRequest.DocumentElement.NamespaceURI))
        ' New elements take the root's namespace, so they serialize without a separate declaration
        ' and sit in the same namespace as the rest of the request; they are appended as the
        ' root's last children.
        If orderRequest("GetOrdersRequest")("Pagination")("PageNumber") Is Nothing Then orderRequest("GetOrdersRequest")("Pagination").AppendChild(orderRequest.CreateElement("PageNumber", orderRequest.DocumentElement.NamespaceURI))
        orderRequest("GetOrdersRequest")("Pagination")("PageNumber").InnerText = pPageNumber

        ' UTF8 Encode the XML string so that it's ready for the byte stream
        Dim requestString As String = orderRequest.InnerXml
        Dim utf8Encoder As UTF8Encoding = New UTF8Encoding()
        Dim utf8Bytes(utf8Encoder.GetByteCount(requestString) - 1) As Byte
        Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
        enc.GetBytes(requestString, 0, requestString.Length, utf8Bytes, 0)

        ' send the request to eBay (stream style)
        Dim apiRequest As HttpWebRequest = setRequestHeaders(utf8Bytes, "GetOrders")

        Dim streamOut As IO.Stream = Nothing
        Try
            streamOut = apiRequest.GetRequestStream()

            ' Send the XML in the Post body
            streamOut.Write(utf8Bytes, 0, utf8Bytes.Length)
            streamOut.Close()

            streamOut = apiRequest.GetResponse().GetResponseStream()
        Catch ex2 As WebException
            ' A timeout or any other WebException prints a message, waits for Enter on the
            ' console, and returns an empty document with no root element.
            If ex2.Status = WebExceptionStatus.Timeout Then

                Console.WriteLine("Request Timed-Out.")
            Else
                Console.WriteLine(ex2.Message)
            End If
            Console.WriteLine("Press Enter to Continue...")
            Console.ReadLine()
            Return New XmlDocument
        End Try

        ' orderRequest is reused to hold the response, which is parsed after the namespace
        ' declaration is removed as text, so the unprefixed XPath in the stylesheet matches it.
        Dim myStreamReader As StreamReader = New StreamReader(streamOut)


        ' return back the document that came out of eBay
        orderRequest.LoadXml(myStreamReader.ReadToEnd().Replace("xmlns=""urn:ebay:apis:eBLBaseComponents""", ""))
        myStreamReader.Close()

        streamOut.Close()

        Return orderRequest
    End Function
    ''' <summary>
    ''' Creates the POST request to _APISERVER with the eBay API headers for callname. The caller
    ''' must then write exactly utf8Bytes to the request stream, since ContentLength is fixed here.
    ''' </summary>
    Function setRequestHeaders(ByVal utf8Bytes() As Byte, ByVal callname As String) As HttpWebRequest
        ' stream across the data in UTF8 format (byte array)

        Dim apiRequest As HttpWebRequest = WebRequest.Create(_APISERVER)

        apiRequest.Method = "POST"
        apiRequest.ContentType = "text/xml"
        apiRequest.ContentLength = utf8Bytes.Length

        ' add the headers eBay needs
        apiRequest.Headers.Add("X-EBAY-API-DEV-NAME: " & _DevID)
        apiRequest.Headers.Add("X-EBAY-API-APP-NAME: " & _AppID)
        apiRequest.Headers.Add("X-EBAY-API-CERT-NAME: " & _AuthCert)
        ' The compatibility level and site id are fixed values sent on every call, whatever the
        ' call name.
        apiRequest.Headers.Add("X-EBAY-API-COMPATIBILITY-LEVEL: 631")
        apiRequest.Headers.Add("X-EBAY-API-CALL-NAME: " & callname)
        apiRequest.Headers.Add("X-EBAY-API-SITEID: 0")

        ' Timeout is in milliseconds, so GetRequestStream and GetResponse each wait at most 15
        ' seconds before raising.
        apiRequest.Timeout = 15000

        Return apiRequest
    End Function
    Function eBReplacements(ByVal pS As String) As String
        Dim f As Short = 0
        Dim s As String = ""
        If MyTesting And TokenID <> "" Then
            If TokenID <> "<EBAY_TEST_AUTH_TOKEN>" Then
                f = f
            End If
        End If
        ' Replace substitutes every %token% occurrence; after that any empty Filter placeholder
        ' element is deleted, and all other text is left as it is.
        s = Replace(pS, "%token%", TokenID)
        s = Replace(s, "<Filter>%PaidShipped%</Filter>", "")
        Return s

    End Function
End Class
