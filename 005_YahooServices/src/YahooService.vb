Imports System.Net
Imports System.Xml
Imports System.Xml.Xsl
''' <summary>
''' Downloads one order at a time from the store's order web service and appends its XML to a file;
''' it can also convert downloaded orders to tab-separated text. DownloadOrder builds the connection
''' settings and request, GetStatusWriteXML posts the request and writes the reply, and
''' ConvertToText turns a document of such orders into text. Results are passed back through shared
''' module state (retB, isMoreOrderExists, TotalOrderCnt) as well as return values.
''' </summary>
Public Class YahooService

    ''' <summary>
    ''' Settings for the latest DownloadOrder call; each call replaces it with a new PreRequsites
    ''' object.
    ''' </summary>
    Dim preq As PreRequsites

#Region "Status"

    ''' <summary>
    ''' Renders ordersDoc as text, one header line followed by one line per order item. It returns
    ''' True on success; on a runtime error it logs and shows the message and reaches End Function
    ''' with no Return, so the result is False.
    ''' </summary>
    Public Function ConvertToText(ByVal ordersDoc As XmlDocument, ByVal fileName As String) As Boolean
        Dim retVal As Short = 0
        Dim fn As String = ""
        ' Any runtime error from here on jumps to LocalError, including a failure to create the
        ' stylesheet file or a load or transform error.
        On Error GoTo LocalError
        Dim trans As New XslTransform
        ' Pth is used as a directory prefix, so it must end with a path separator for the
        ' stylesheet to land inside that folder.
        fn = Pth & "Yahoo.xslt"
        ' The stylesheet is written only when the file is missing. An existing Yahoo.xslt is used
        ' as it stands, so changes to the text below take effect only after that file is deleted.
        If My.Computer.FileSystem.FileExists(fn) <> True Then
            ' File number 11 is a VB runtime file handle and must not already be open elsewhere
            ' when this runs; it is released by FileClose below.
            FileOpen(11, fn, OpenMode.Output)
            ' The whole stylesheet is written as a single line. The first part writes 51 column
            ' names separated by tabs and then CRLF. The for-each then emits one line per Item
            ' under Order/ItemList, and the ../../ paths repeat the parent order's fields on every
            ' item line. For example, an order with three items gives three lines that share the
            ' same OrderID and totals but have different LineNumber and ItemCode values. When an
            ' order has several OrderStatus entries, value-of outputs only the first StatusID.
            PrintLine(11, "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
            "<xsl:template match=""/"">" & _
              "<xsl:text>OrderID&#x9;</xsl:text>" & _
            "<xsl:text>CreationTime&#x9;</xsl:text>" & _
            "<xsl:text>StatusID&#x9;</xsl:text>" & _
            "<xsl:text>ShipMethod&#x9;</xsl:text>" & _
            "<xsl:text>ShipState&#x9;</xsl:text>" & _
            "<xsl:text>TrackingNumber&#x9;</xsl:text>" & _
            "<xsl:text>Shipper&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-FirstName&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-LastName&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-PhoneNumber&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-Company&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-Email&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-Address1&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-Address2&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-City&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-Country&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-State&#x9;</xsl:text>" & _
            "<xsl:text>ShipToInfo-Zip&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-FirstName&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-LastName&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-PhoneNumber&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-Company&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-Email&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-Address1&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-Address2&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-City&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-Country&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-State&#x9;</xsl:text>" & _
            "<xsl:text>BillToInfo-Zip&#x9;</xsl:text>" & _
            "<xsl:text>BuyerEmail&#x9;</xsl:text>" & _
            "<xsl:text>LineNumber&#x9;</xsl:text>" & _
            "<xsl:text>ItemID&#x9;</xsl:text>" & _
            "<xsl:text>ItemCode&#x9;</xsl:text>" & _
            "<xsl:text>Quantity&#x9;</xsl:text>" & _
            "<xsl:text>UnitPrice&#x9;</xsl:text>" & _
            "<xsl:text>Description&#x9;</xsl:text>" & _
            "<xsl:text>URL&#x9;</xsl:text>" & _
            "<xsl:text>Taxable&#x9;</xsl:text>" & _
            "<xsl:text>ThumbnailURL&#x9;</xsl:text>" & _
            "<xsl:text>Subtotal&#x9;</xsl:text>" & _
            "<xsl:text>Shipping&#x9;</xsl:text>" & _
            "<xsl:text>Tax&#x9;</xsl:text>" & _
            "<xsl:text>Total&#x9;</xsl:text>" & _
            "<xsl:text>EntryPoint&#x9;</xsl:text>" & _
            "<xsl:text>BuyerComments&#x9;</xsl:text>" & _
            "<xsl:text>PaymentProcessor&#x9;</xsl:text>" & _
            "<xsl:text>Currency&#x9;</xsl:text>" & _
            "<xsl:text>MerchantNotes</xsl:text>" & _
              "<xsl:text>&#xD;&#xA;</xsl:text>" & _
            "<xsl:for-each select=""//Order/ItemList/Item"">" & _
             "<xsl:value-of select=""../../OrderID""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../CreationTime""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../StatusList/OrderStatus/StatusID""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipMethod""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../CartShipmentInfo/ShipState""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../CartShipmentInfo/TrackingNumber""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../CartShipmentInfo/Shipper""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/GeneralInfo/FirstName""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/GeneralInfo/LastName""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/GeneralInfo/PhoneNumber""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/GeneralInfo/Company""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/GeneralInfo/Email""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
            "<xsl:value-of select=""../../ShipToInfo/AddressInfo/Address1""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/AddressInfo/Address2""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/AddressInfo/City""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/AddressInfo/Country""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/AddressInfo/State""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../ShipToInfo/AddressInfo/Zip""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
            "<xsl:value-of select=""../../BillToInfo/GeneralInfo/FirstName""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/GeneralInfo/LastName""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/GeneralInfo/PhoneNumber""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/GeneralInfo/Company""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/GeneralInfo/Email""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
            "<xsl:value-of select=""../../BillToInfo/AddressInfo/Address1""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/AddressInfo/Address2""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/AddressInfo/City""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/AddressInfo/Country""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/AddressInfo/State""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BillToInfo/AddressInfo/Zip""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BuyerEmail""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
            "<xsl:value-of select=""LineNumber""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""ItemID""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""ItemCode""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""Quantity""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""UnitPrice""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""Description""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""URL""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""Taxable""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""ThumbnailURL""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../OrderTotals/Subtotal""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../OrderTotals/Shipping""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../OrderTotals/Tax""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../OrderTotals/Total""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../EntryPoint""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../BuyerComments""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../PaymentProcessor""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
            "<xsl:value-of select=""../../Currency""/>" & _
             "<xsl:text>&#x9;</xsl:text>" & _
             "<xsl:value-of select=""../../MerchantNotes""/>" & _
             "<xsl:text>&#xD;&#xA;</xsl:text>" & _
            "</xsl:for-each>" & _
            "</xsl:template></xsl:stylesheet>")
            ' The handle must be closed before trans.Load reads the same file, or the just-written
            ' text may not yet be on disk.
            FileClose(11)
        End If
        ' Loading here means a stylesheet with a syntax error surfaces as a runtime error and goes
        ' to LocalError.
        trans.Load(fn)
        ' The output goes to the shared writer TheXMLTextWriter, which must be open before this
        ' call; the column values appear exactly as the stylesheet produces them.
        trans.Transform(ordersDoc, Nothing, TheXMLTextWriter)

        Return True
' Ern, Erd and Msg are shared variables, so they keep the values from the last error handled
' anywhere that uses them.
LocalError:
        Ern = Err.Number : Erd = Err.Description
        Msg = "ConvertToText Err=" & Ern & " " & Erd
        ' In testing mode, Stop breaks into the debugger and Resume retries the statement that
        ' failed.
        If MyTesting = True Then Stop : Resume
        FnDebug(Msg)
        MsgBox(Msg)
    End Function
    ''' <summary>
    ''' Builds the order query request by filling placeholders in a fixed XML template. With store
    ''' ID S, token T and order ID 1234 it produces StoreID S, token T, Version 1.0, Verb get,
    ''' Include all and OrderID 1234.
    ''' </summary>
    Private Function BuildStatusXml(ByVal PreReq As PreRequsites) As String
        Dim strBuildStatusXml As String = String.Empty
        On Error GoTo LocalError

        ' The angle-bracket words SID, TOKEN, VERSION, VERB, IID and ID are placeholders, not
        ' elements; each is removed by a plain text Replace below.
        strBuildStatusXml = "<?xml version=""1.0"" encoding=""utf-8""?><ystorewsRequest><StoreID><SID></StoreID><SecurityHeader><PartnerStoreContractToken><TOKEN></PartnerStoreContractToken></SecurityHeader><Version><VERSION></Version><Verb><VERB></Verb><ResourceList><OrderListQuery><Filter><Include><IID></Include></Filter><QueryParams><OrderID><ID></OrderID></QueryParams></OrderListQuery></ResourceList></ystorewsRequest>"

        ' With no settings the template comes back with its placeholders still in it, which is not
        ' well-formed XML.
        If PreReq Is Nothing Then Return strBuildStatusXml

        If strBuildStatusXml.Length > 0 Then

            ' Values are inserted as raw text without escaping, so they must already be valid XML
            ' element content.
            strBuildStatusXml = strBuildStatusXml.Replace("<SID>", PreReq.StoreId)
            strBuildStatusXml = strBuildStatusXml.Replace("<TOKEN>", PreReq.TokenId)
            strBuildStatusXml = strBuildStatusXml.Replace("<VERSION>", "1.0")
            strBuildStatusXml = strBuildStatusXml.Replace("<VERB>", "get")
            strBuildStatusXml = strBuildStatusXml.Replace("<IID>", "all")
            ' The OrderID query parameter takes its value from NumberofDays, which DownloadOrder
            ' fills with the requested order ID.
            strBuildStatusXml = strBuildStatusXml.Replace("<ID>", PreReq.NumberofDays)

        End If

        Return strBuildStatusXml
LocalError:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Build Status Xml Err=" & Ern & " " & Erd
        If MyTesting = True Then Stop : Resume
        FnDebug(Msg)
        MsgBox(Msg)
    End Function
    ''' <summary>
    ''' Downloads order pOrderID for store pStoreID and appends it to the file pXMLFFn. It returns
    ''' False only when the download fails while isMoreOrderExists is still True and retB is 2 or 7;
    ''' a runtime error inside this method also returns False after reporting with status code 16.
    ''' Every other outcome returns True.
    ''' </summary>
    Public Function DownloadOrder(ByVal pXMLFFn As String, ByVal pStoreID As String, ByVal pTokenId As String, ByVal pOrderID As Integer, Optional ByRef pOutReason As String = "") As Boolean
        On Error GoTo LocalError
        preq = New PreRequsites
        ' The service address is built from the store ID, so that ID must be valid as part of a
        ' host name. The YahooOrderURL setting in the .config, if present, replaces the address.
        preq.BaseAddress = String.Format(If(System.Configuration.ConfigurationManager.AppSettings("YahooOrderURL"), "https://{0}.order.store.yahooapis.com/V1/order"), pStoreID.ToString)
        preq.StoreId = pStoreID
        preq.TokenId = pTokenId
        ' The same order ID string goes into NumberofDays, which BuildStatusXml puts in the
        ' request, and into Limit, which is not read in this file.
        preq.NumberofDays = Convert.ToString(pOrderID)
        preq.Limit = Convert.ToString(pOrderID)
        ' The request must be built after StoreId, TokenId and NumberofDays are set, because
        ' BuildStatusXml reads them.
        Dim sStatusXml As String = BuildStatusXml(preq)
        FnDebug("Download Order Entered " & pOrderID)
        ' pOutReason is passed by reference, so any failure text set by GetStatusWriteXML reaches
        ' this method's caller.
        If GetStatusWriteXML(pXMLFFn, sStatusXml, preq, pOutReason) = False Then ' MAIN ORDER DOWNLOADER
            FnDebug("Download Order - get status failed  " & pOutReason)
            ' When no more orders are flagged, the failure is treated as the end of the run and
            ' reported as True.
            If isMoreOrderExists = True Then
                ' retB is reset to 0 by GetStatusWriteXML and set to 7 there once the retry limit
                ' is passed; value 2 is not set in this file.
                If retB = 2 Then
                    Return False
                ElseIf retB = 7 Then
                    Return False
                End If
            Else : Return True
            End If
        End If
        Return True
LocalError:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Download Orders Err=" & Ern & " " & Erd
        If MyTesting = True Then Stop : Resume
        FnDebug(Msg)
        MsgBox(Msg)
        ' The leading 16 is the status code passed to StatusWrite for this failure.
        StatusWrite("16," & Msg, 2, True, True)
        Return False

    End Function
    ''' <summary>
    ''' Posts pRequestXML to PreReq.BaseAddress, parses the reply and appends its
    ''' ResponseResourceList content to pXMLFFn when the order's StatusID is blank or is listed in
    ''' StatusIDOKAR. It returns True on success, when nothing is received, and on server 500 errors
    ''' until the retry limit is passed. Each non-empty reply increments TotalOrderCnt and clears
    ''' retB first.
    ''' </summary>
    Public Function GetStatusWriteXML(ByVal pXMLFFn As String, ByVal pRequestXML As String, ByVal PreReq As PreRequsites, Optional ByRef pOutReason As String = "") As Boolean
        Dim WebClientObj As WebClient
        Dim bResult As Boolean
        Dim OrderCount As Integer = 0
        Dim xCnt As Integer = 0
        Dim resposeData As String
        ' Static, so the count of server 500 errors carries over between calls on the same
        ' instance and is not reset in this method.
        Static retries_attempts As Integer = 0
        Dim doc As System.Xml.XmlDocument
        Dim RequestResourceList As String = ""
        Dim ResponseResourceList As String = ""
        resposeData = Nothing
        doc = Nothing

        On Error GoTo LocalError
        ' WhereAt records the last step reached and is added to the error message, so a failure
        ' can be traced to one of these steps.
        WhereAt = "Get Status"
        FnDebug("Get Status Write XML Entered ")
        WhereAt = "Get Status111"
        WebClientObj = New WebClient()
        WebClientObj.BaseAddress = PreReq.BaseAddress
        Dim ValCollection As New Specialized.NameValueCollection(30)
        ' retB is cleared on every call, so callers see 7 only from this call's retry limit.
        retB = 0
        WhereAt = "Get Status222"
        ' When IsHtAccess is True nothing is sent, resposeData stays Nothing, and the method
        ' returns True with isMoreOrderExists cleared.
        If PreReq.IsHtAccess = False Then
            ValCollection.Add("request", pRequestXML)
            WhereAt = "Get Status333"
            RequestResourceList = pRequestXML.ToString()
            ' ASCII encoding turns any character outside ASCII into a question mark in the request
            ' here; the reply below is decoded as UTF-8.
            Dim strData As Byte() = System.Text.Encoding.ASCII.GetBytes(RequestResourceList)

            FnDebug("Get Status Write XML Upload Data ")
            ' The XML goes as the raw request body, not as a form field. An HTTP error status
            ' raises a runtime error that is handled at LocalError.
            Dim resp As Byte() = WebClientObj.UploadData(WebClientObj.BaseAddress, "Post", strData)
            FnDebug("Get Status Write XML Back fromUpload Data ")

            resposeData = System.Text.Encoding.UTF8.GetString(resp)

        End If

#Region "Start of XMLData"
        ' An empty or missing reply is taken to mean there are no more orders.
        If resposeData Is Nothing Then
            YahooServicesMainM.isMoreOrderExists = False
        ElseIf resposeData.Length > 0 Then
            FnDebug("Get Status Write XML response length > 0 ")
            doc = New System.Xml.XmlDocument()
            ' With no resolver, external DTDs and entities in the reply are not fetched while it
            ' is parsed.
            doc.XmlResolver = Nothing
            doc.LoadXml(resposeData)

            ' The file is opened in append mode and created if missing, so each call adds an order
            ' fragment after the existing content without a shared root element.
            Dim fileW As System.IO.StreamWriter = System.IO.File.AppendText(pXMLFFn)

            ' If the reply has no ResponseResourceList element, Item(0) is Nothing and reading
            ' InnerXml fails into LocalError. Despite its name, this variable holds the reply's
            ' content from here on.
            RequestResourceList = doc.GetElementsByTagName("ResponseResourceList").Item(0).InnerXml
            ' Replace works on the literal two-character texts backslash-n, backslash-r,
            ' backslash-l and backslash-t, turning each into a space.
            RequestResourceList = Replace(Replace(Replace(Replace(RequestResourceList, "\n", " "), "\r", " "), "\l", " "), "\t", " ")
            ' The StatusID text that GetTagData returns is what decides below whether the order is
            ' written.
            ResponseResourceList = GetTagData(RequestResourceList, "<StatusID>", 1, "<", ">")
            If ResponseResourceList = "" Then
                FnDebug("Status ID BLANK ")
            Else
                ' Blank entries in StatusIDOKAR are skipped. On a match Exit For leaves OrderCount
                ' at the matching index; with no match the loop ends with OrderCount at UBound
                ' plus one.
                For OrderCount = 0 To UBound(StatusIDOKAR)
                    If StatusIDOKAR(OrderCount) <> "" Then
                        If ResponseResourceList = StatusIDOKAR(OrderCount) Then Exit For
                    End If
                Next
            End If
            ' For example, with StatusIDOKAR holding 1, blank and 3, status 3 stops at index 2 and
            ' is written, while status 2 ends at 3, above the upper bound 2, and is skipped. A
            ' blank status always reaches the write.
            If ResponseResourceList <> "" AndAlso Not OrderCount <= UBound(StatusIDOKAR) Then
                FnDebug("Status ID not accepted ")
            Else
                FnDebug("Get Status Write XML writing response  ")

                ' ReplaceSpecChars is applied only to the text being written, after the status
                ' check has used the unmodified text; it leaves &amp; as it is, so the file stays XML.
                RequestResourceList = ReplaceSpecChars(RequestResourceList, , , False)
                fileW.Write(RequestResourceList)
            End If

            ' The file is closed and the counter advanced whether or not the order was written.
            fileW.Flush()
            fileW.Close()
            FnDebug("Get Status Write XML next order " & TotalOrderCnt)
            TotalOrderCnt = TotalOrderCnt + 1
        Else
            ' A reply that is present but has zero length also ends the run.
            YahooServicesMainM.isMoreOrderExists = False
        End If

#End Region
' The normal path falls through this label; the 500 retry branch also resumes here, so both return
' True.
GetStatusWriteDone:
        bResult = True
' Only the retry-limit branch resumes here directly, keeping the False it set in bResult.
GetStatusWriteEnd:
        FnDebug("Get Status Write XML exit " & bResult & " " & pOutReason & " count=" & TotalOrderCnt)
        Return bResult

' Errors from both the posting and the parsing steps arrive here, and the message includes the
' last WhereAt step.
LocalError:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Get Status Err=" & Ern & " " & Erd & " " & WhereAt
        FnDebug(Msg & retries_attempts & " order=" & YahooServicesMainM.OrderWorkingOn)
        If MyTesting = True Then Stop
        ' Runtime error 5 whose text contains (500) is treated as the server returning status 500.
        If Ern = 5 And InStr(Erd, "(500)") > 0 Then
            retries_attempts = retries_attempts + 1
            ' The eleventh such error over the instance's life sets retB to 7 and returns False;
            ' earlier ones return True with the error text in pOutReason.
            If retries_attempts > 10 Then
                retB = 7
                pOutReason = "Max not founds " & retries_attempts
                FnDebug(pOutReason)
                bResult = False
                YahooServicesMainM.isMoreOrderExists = False
                Resume GetStatusWriteEnd
            Else : pOutReason = Msg
                YahooServicesMainM.isMoreOrderExists = False
                Resume GetStatusWriteDone
            End If
        End If
        ' Every other error ends the run: it reports a status, calls CloseEnd, and reaches End
        ' Function without Return, so the result is False.
        If MyTesting = True Then Stop : Resume
        YahooServicesMainM.isMoreOrderExists = False
        ' The variable is reused here to hold the status code prefix passed to StatusWrite.
        ResponseResourceList = "16,"
        ' Errors whose text mentions an internal server error are reported with code 4 instead of
        ' 16.
        If InStr(LCase(Erd), "internal server error") > 0 Then ResponseResourceList = "4, No Data?? " & Msg
        StatusWrite(ResponseResourceList & Msg, 2, True, True)
        CloseEnd()
    End Function
    ''' <summary>
    ''' Returns a node's InnerText, or an empty string when the node is Nothing, so callers need no
    ''' null check.
    ''' </summary>
    Private Function GetXmlNodeValue(ByVal node As XmlNode) As String
        On Error GoTo LocalError
        If Not node Is Nothing Then
            Return node.InnerText
        End If
        Return String.Empty
LocalError:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Get Xml Node Value Err=" & Ern & " " & Erd
        If MyTesting = True Then Stop : Resume
        FnDebug(Msg)
        MsgBox(Msg)

        Return String.Empty
    End Function
#End Region


    ''' <summary>
    ''' Holds the connection and query settings for one request. DownloadOrder fills BaseAddress,
    ''' StoreId, TokenId, NumberofDays and Limit; IsHtAccess is left at its default of False.
    ''' </summary>
    Public Class PreRequsites
        Dim mAddCategory As String
        Dim mAddManufacturer As String
        Dim mBaseAddress As String
        Dim mCommand As String
        Dim mExcludeOrders As String
        Dim mIsHtAccess As Boolean
        Dim mLimit As String
        Dim mNumberofDays As String
        Dim mPassword As String
        Dim mProvider As String
        Dim mReqestID As String
        Dim mSourceKey As String
        Dim mStartNo As String
        Dim mStatus As String
        Dim mStoreId As String
        Dim mTokenId As String
        Dim mUserID As String

        Public Property AddCategory() As String
            Get
                Return mAddCategory
            End Get
            Set(ByVal value As String)
                mAddCategory = value
            End Set
        End Property
        Public Property AddManufacturer() As String
            Get
                Return mAddManufacturer
            End Get
            Set(ByVal value As String)
                mAddManufacturer = value
            End Set
        End Property
        Public Property BaseAddress() As String
            Get
                Return mBaseAddress
            End Get
            Set(ByVal value As String)
                mBaseAddress = value
            End Set
        End Property
        Public Property Command() As String
            Get
                Return mCommand
            End Get
            Set(ByVal value As String)
                mCommand = value
            End Set
        End Property
        Public Property ExcludeOrders() As String
            Get
                Return mExcludeOrders
            End Get
            Set(ByVal value As String)
                mExcludeOrders = value
            End Set
        End Property
        ''' <summary>
        ''' False, the default, makes GetStatusWriteXML post the request; True makes it skip the
        ''' post and report that no more orders exist.
        ''' </summary>
        Public Property IsHtAccess() As Boolean
            Get
                Return mIsHtAccess
            End Get
            Set(ByVal value As Boolean)
                If Convert.IsDBNull(value) = False Then   '  not dbnull
                    mIsHtAccess = value
                Else : mIsHtAccess = False
                End If
            End Set
        End Property
        Public Property Limit() As String
            Get
                Return mLimit
            End Get
            Set(ByVal value As String)
                mLimit = value
            End Set
        End Property
        ''' <summary>
        ''' Despite its name, DownloadOrder stores the order ID here, and BuildStatusXml sends it as
        ''' the OrderID parameter.
        ''' </summary>
        Public Property NumberofDays() As String
            Get
                Return mNumberofDays
            End Get
            Set(ByVal value As String)
                mNumberofDays = value
            End Set
        End Property
        Public Property Password() As String
            Get
                Return mPassword
            End Get
            Set(ByVal value As String)
                mPassword = value
            End Set
        End Property
        Public Property Provider() As String
            Get
                Return mProvider
            End Get
            Set(ByVal value As String)
                mProvider = value
            End Set
        End Property
        Public Property ReqestID() As String
            Get
                Return mReqestID
            End Get
            Set(ByVal value As String)
                mReqestID = value
            End Set
        End Property
        Public Property SourceKey() As String
            Get
                Return mSourceKey
            End Get
            Set(ByVal value As String)
                mSourceKey = value
            End Set
        End Property
        Public Property StartNo() As String
            Get
                Return mStartNo
            End Get
            Set(ByVal value As String)
                mStartNo = value
            End Set
        End Property
        Public Property Status() As String
            Get
                Return mStatus
            End Get
            Set(ByVal value As String)
                mStatus = value
            End Set
        End Property
        ''' <summary>
        ''' Used both in the service host name and in the request's StoreID element.
        ''' </summary>
        Public Property StoreId() As String
            Get
                Return mStoreId
            End Get
            Set(ByVal value As String)
                mStoreId = value
            End Set
        End Property
        ''' <summary>
        ''' Sent in the request's PartnerStoreContractToken element.
        ''' </summary>
        Public Property TokenId() As String
            Get
                Return mTokenId
            End Get
            Set(ByVal value As String)
                mTokenId = value
            End Set
        End Property
        Public Property UserID() As String
            Get
                Return mUserID
            End Get
            Set(ByVal value As String)
                mUserID = value
            End Set
        End Property
    End Class
End Class
