' Command-line front end that takes an argument array whose first element names a command and
' whose other elements are key/value pairs, and routes it from Main through DoMainFunction to one
' handler. The handlers download reports, fetch settlement reports, update a price or quantity,
' add products or confirm shipments. Each handler parses its own pairs, turning "~" in path values
' into spaces, and hands the values to AmazonService or AmazonUpdate. Each reports back through a
' Boolean result plus ByRef reason and status strings. Module-level fields carry state between
' calls: DoMainFunction's flags steer DoDownload, TheFFn keeps the last file name, and TransIDAR,
' TransSKUsAR and TransNdx collect the ids recorded by DoAddProduct so that a later
' "addproductwaits" call can poll them. Every handler except Check_Carrier_Code traps runtime
' errors with On Error GoTo, and all of them but GetDateStrFromUTC copy the error text into the
' reason.
Imports System.IO
Imports MarketplaceWebService.Model
Module AmazonSupport

    Public ArgsAR() As String
    Public AmazonClass As AmazonClass
    ''' <summary>
    ''' Ids returned by AmazonUpdate.UpdateProduct, appended by DoAddProduct and read back by
    ''' DoAddProductWaits; only entries 0 to TransNdx-1 are filled, and entry n belongs with
    ''' TransSKUsAR(n).
    ''' </summary>
    Public TransIDAR() As String
    ''' <summary>
    ''' Kept parallel to TransIDAR: it holds the SKU recorded for the same id, used to label the
    ''' status lines that DoAddProductWaits prints.
    ''' </summary>
    Public TransSKUsAR() As String
    ''' <summary>
    ''' Set from a "wait" pair in DoAddProduct; as a module field it keeps that value for later
    ''' calls in the same process, so a "wait false" given once stays in force until another "wait"
    ''' pair arrives.
    ''' </summary>
    Public WaitFor As Boolean = True
    ''' <summary>
    ''' Set only by DoAddProduct from "DelayTimeSecs" and "DelayTimeOutSecs" pairs through
    ''' CShort(Val()), so non-numeric text gives 0 and a value above 32767 raises an overflow that
    ''' DoAddProduct's error handler reports.
    ''' </summary>
    Public DelayTimeSecs As Int16 = 40
    Public DelayTimeOutSecs As Int16 = 240
    Public TheFn As String = ""
    ''' <summary>
    ''' Shared file name: DoAddProduct, DoDownload and GetSettlementReport set it from a "file" pair
    ''' and otherwise use whatever an earlier call left. DoDownload briefly points it at the ini
    ''' file and restores it afterwards.
    ''' </summary>
    Public TheFFn As String = ""

    ''' <summary>
    ''' Number of filled entries in TransIDAR/TransSKUsAR, and so the index of the next free slot;
    ''' it is reset to 0 only when DoAddProduct first allocates the arrays.
    ''' </summary>
    Public TransNdx As Integer = 0


    ''' <summary>
    ''' DoFBAFromByDate is not among the flags reset at the start of DoMainFunction, so for
    ''' "download", "downloadlast" and "DownloadOrdersAndByDateAndFBA" it keeps whatever an earlier
    ''' command or DoDownload's ini file set.
    ''' </summary>
    Private DoFBAFromByDate As Boolean = False
    'Should I download the FBA data that was based on the earliest Orders and Shipments download??
    Private DoFBAShipments As Boolean = False
    'Should I download the FBA data that was based on the settlement report date
    Private DoOrdAndByDateAndFBAShips As Boolean = False
    '       30[Order + By date]	If you want to download Orders() then one Set xls with shipments to match
    '       31[+Shipping By Ship Date]	If you want to download the shipments for that may have been based on the order run
    '       32[By Last Update date]	If you want to download all orders (even though some would have been down loaded in the first steps)
    '	34[By Last Update date]	If you want to download all orders (even though some would have been down loaded in the first steps)
    '				plus shipments for that order
    '       40 Inventory
    Private DoOrdAndByDate As Boolean = True
    Private DoOrdAndByDateAndOtherNotUsed As Boolean = False
    'The settlements are reconcilliations done by countries, USA, EUSA, is used to pay the bank acoounts
    'This is the settlement report function

    Public Sub Main(ByVal Args() As String)
        Dim i As Int16 = 0
        Dim ShipsGetRepFN As String = ""
        Dim ShipsNotes As String = ""

        Dim MsgText As String = ""
        FnDebug("Sub Main Entered ")
        DoMainFunction(Args, MsgText)
        FnDebug("Sub Main exit " & MsgText)
    End Sub

    ''' <summary>
    ''' Dispatches on the lower-cased first argument and returns the chosen handler's result. An
    ''' unrecognised command leaves the result at its default False with "Invalid Function" in the
    ''' reason. pOutReason is cleared first, so a handler that appends to it, such as
    ''' DoAddProductWaits, starts from empty.
    ''' </summary>
    Public Function DoMainFunction(ByVal pArgsAR() As String,
      Optional ByRef pOutReason As String = "",
      Optional ByRef pOutOnGoingStatus As String = "") As Boolean

        Dim i As Int16 = 0
        Dim ii As Int16 = 0
        Dim ArgsAR() As String
        Dim TempStr As String = ""

        ' The local ArgsAR shadows the module field of the same name; it refers to the same array
        ' as pArgsAR, and the two add-product commands receive it.
        ArgsAR = pArgsAR

        Dim ob As New AmazonService

        pOutReason = ""
        ' The report flags are reset on every call and then overridden per command in the Select
        ' Case below, so the values passed to DoDownload depend only on the current command plus
        ' the ini file.
        DoOrdAndByDate = True
        DoOrdAndByDateAndOtherNotUsed = False
        DoFBAShipments = False
        DoOrdAndByDateAndFBAShips = False

        FnDebug("Do Main Function Entered " & My.Application.Info.AssemblyName.ToString() & " " _
                & My.Application.Info.Version.ToString() & " " & My.Application.Info.DirectoryPath _
                & " Do Both=" & DoOrdAndByDate & " Do Three=" & DoOrdAndByDateAndOtherNotUsed _
                & " Do Shipments=" & DoFBAShipments & " Do Ord And ByDate And FBA Ships" & DoOrdAndByDateAndFBAShips)

        ' The scan runs only while ProdPath is empty, so a path set by an earlier call in the same
        ' process is kept. It checks every element from index 1, not only key positions, so a
        ' value that happens to read "path" is also taken as the key.
        If ProdPath = "" Then
            For i = 1 To UBound(pArgsAR)
                If pArgsAR(i).ToLower() = "path" Then
                    ' Every "~" becomes a space, e.g. "C:\My~Shop" gives "C:\My Shop", which lets
                    ' one argument carry a directory with spaces.
                    ProdPath = Replace(pArgsAR(i + 1), "~", " ")
                    If My.Computer.FileSystem.DirectoryExists(ProdPath) = False Then
                        pOutReason = "Directory does not exist " & ProdPath
                        MsgBox(pOutReason)
                        Return False
                    End If
                    ProdPath = SlashAdd(ProdPath)
                    Exit For
                End If
            Next i
        End If

        FnDebug("Do Main Function " & Join(pArgsAR, " "))

        ' A command plus at least one more element is needed, except for a lone "addproductwaits"
        ' or "doaddproduct". An empty array has UBound -1 and fails here too.
        If UBound(pArgsAR) < 1 Then
            If UBound(pArgsAR) = 0 AndAlso pArgsAR(0).ToLower() = "addproductwaits" Then
                i = i
            Else
                If UBound(pArgsAR) = 0 AndAlso pArgsAR(0).ToLower() = "doaddproduct" Then
                    i = i
                Else
                    pOutReason = "Insufficient parameters " & Join(pArgsAR, " ")
                    FnDebug("Do Main Function " & pOutReason)
                    Return False
                End If
            End If
        End If


        ' Labels written as mixed-case literals with .ToLower() are lowered at run time, so each
        ' matches the lowered command however the caller cased it. "download" and "downloadlast"
        ' keep the flags as reset above and pass True for pDoOrderMerge. Every branch from
        ' "downloadFBA_IA" onward switches all four flags off, names a fixed report type and
        ' passes False.
        Select Case pArgsAR(0).ToLower()
            Case "download"
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "", True, pOutReason)
            Case "downloadfba".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = True
                DoOrdAndByDateAndFBAShips = False
                ' Ordinary order downloads are turned off and FBA shipments on, while True is
                ' still passed for pDoOrderMerge.
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_AMAZON_FULFILLED_SHIPMENTS_DATA_", True, pOutReason)
            ' Combined run: orders by date, FBA shipments and the matching-shipments flag are all
            ' on, with no fixed report type.
            Case "DownloadOrdersAndByDateAndFBA".ToLower()
                DoOrdAndByDate = True
                DoFBAFromByDate = False
                DoFBAShipments = True
                DoOrdAndByDateAndFBAShips = True
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "", True, pOutReason)
            Case "downloadlast"
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FLAT_FILE_ALL_ORDERS_DATA_BY_LAST_UPDATE_", True, pOutReason)
            Case ("getsettlementreport").ToLower()
                DoMainFunction = GetSettlementReport(pArgsAR, TheFFn, pOutOnGoingStatus, pOutReason)
                i = i
            Case "updateinventory",
                 "updateqty"
                DoMainFunction = DoUpdateInventory(pArgsAR, pOutReason, pOutOnGoingStatus)
            Case "updateprice"
                DoMainFunction = DoUpdatePrice(pArgsAR, pOutReason, pOutOnGoingStatus)
            Case "doaddproduct"
                DoMainFunction = DoAddProduct(ArgsAR, pOutReason, pOutOnGoingStatus)
            Case "addproductwaits"
                DoMainFunction = DoAddProductWaits(ArgsAR, pOutReason, pOutOnGoingStatus)
            Case "shiporder"
                DoMainFunction = DoShip(pArgsAR, pOutReason, pOutOnGoingStatus)
            Case "downloadFBA_IA".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                ' "downloadFBA_IA" and "downloadfba_fiad" request the same report type with the
                ' same flags, so they behave alike.
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_INVENTORY_ADJUSTMENTS_DATA_", False, pOutReason)
            Case "downloadAFN_IA".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_AFN_INVENTORY_DATA_", False, pOutReason)
            Case "downloadfba_CID".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_CURRENT_INVENTORY_DATA_", False, pOutReason)
            Case "download_OLD".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FLAT_FILE_OPEN_LISTINGS_DATA_", False, pOutReason)
            Case "downloadfba_CSSD".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_CUSTOMER_SHIPMENT_SALES_DATA_", False, pOutReason)
            Case "downloadfba_fiad".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_INVENTORY_ADJUSTMENTS_DATA_", False, pOutReason)
            Case "downloadfba_FISD".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_INVENTORY_SUMMARY_DATA_", False, pOutReason)
            Case "downloadfba_MUID".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_MYI_UNSUPPRESSED_INVENTORY_DATA_", False, pOutReason)
            Case "downloadfba_fird".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_INVENTORY_RECEIPTS_DATA_", False, pOutReason)
            Case "downloadfba_find".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_INBOUND_NONCOMPLIANCE_DATA_", False, pOutReason)
            Case "downloadfba_fcrd".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_CUSTOMER_RETURNS_DATA_", False, pOutReason)
            Case "downloadfba_fcsrd".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_FULFILLMENT_CUSTOMER_SHIPMENT_REPLACEMENT_DATA_", False, pOutReason)
            Case "downloadfba_rd".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_REIMBURSEMENTS_DATA_", False, pOutReason)
            Case "downloadfba_efftd".ToLower()
                DoOrdAndByDate = False
                DoFBAFromByDate = False
                DoFBAShipments = False
                DoOrdAndByDateAndFBAShips = False
                DoMainFunction = DoDownload(pArgsAR, TheFFn, pOutOnGoingStatus, "_GET_FBA_ESTIMATED_FBA_FEES_TXT_DATA_", False, pOutReason)
            Case Else
                pOutReason = "Invalid Function " & pArgsAR(0)
                FnDebug(pOutReason)
        End Select
        If DoMainFunction = False Then
            i = i
        End If
        FnDebug("Do Main Function exit " & DoMainFunction & " " & pOutReason)
    End Function

    ''' <summary>
    ''' Sends one quantity update for a SKU through AmazonUpdate.UpdateInventory. "qty" and "sku"
    ''' are required, "wait" chooses between polling GetUpdateCallStatus and judging by the returned
    ''' id, and "path" resets ProdPath. The result is True when waiting and the status text is
    ''' non-empty, or when not waiting and Val of the id is above 0; e.g. "50012" gives True and ""
    ''' gives False.
    ''' </summary>
    Private Function DoUpdateInventory(ByVal pArgsAR() As String,
       Optional ByRef pOutReason As String = "",
       Optional ByRef pOutOnGoingStatus As String = "") As Boolean

        Dim i As Int16 = 0
        Dim tid As String
        Dim Message As String
        Dim SKU As String
        Dim Qty As String
        Dim OK As Boolean

        Dim Key As String = ""

        Dim ob As New AmazonService

        Dim tid2 As String
        Dim AmazonUpdate As New AmazonUpdate
        tid2 = ""

        On Error GoTo ErrorHandler

        FnDebug("Do Update Inventory Entered " & Join(pArgsAR, " "))

        Qty = ""
        SKU = ""
        ' Keys sit at odd indexes 1, 3, 5... with each value at the next index, and keys are
        ' compared trimmed and lower-cased. A trailing key without a value is read only if it is a
        ' known key, and its missing value then raises an error that the handler reports.
        For i = 1 To pArgsAR.Length Step 2
            If i >= pArgsAR.Length Then Exit For
            Key = pArgsAR(i).ToLower.Trim
            Select Case (Key)
                Case "qty"
                    Qty = pArgsAR(i + 1)
                Case "sku"
                    SKU = pArgsAR(i + 1)
                Case "wait"
                    ' The "wait" text is converted to Boolean implicitly: "true" or "false" in any
                    ' case, or a number, is accepted, and anything else raises an error caught by
                    ' ErrorHandler.
                    OK = pArgsAR(i + 1)
                Case "path"
                    ProdPath = SlashAdd(Replace(pArgsAR(i + 1), "~", " "))
            End Select
        Next i

        ' Either value missing ends the call here with False and this reason, before any update is
        ' sent.
        If SKU = "" Or Qty = "" Then
            pOutReason = "SKU or qty missing " & Join(pArgsAR, " ")
            GoTo Finish
        End If

        FnDebug("Do Update SKU=" & SKU & " Q=" & Qty)
        tid2 = AmazonUpdate.UpdateInventory(SKU, Qty)
        ' A Nothing id is logged and put in the reason, but execution goes on to the result step
        ' below.
        If tid2 Is Nothing Then
            pOutReason = "tid is nothing"
            FnDebug(pOutReason)
        Else
            FnDebug("tid=" & tid2)
        End If
        If OK Then
            FnDebug("Update Inventory Waiting ")
            Message = AmazonUpdate.GetUpdateCallStatus(tid2)
            FnDebug("message=" & Message)
            ConsoleWriteLine(Message)
            ' (Message = "") = False is the same test as Message <> "", so any non-empty status
            ' text counts as success.
            DoUpdateInventory = (Message = "") = False
        Else
            DoUpdateInventory = Val(tid2) > 0
        End If

Finish:
        FnDebug("Do Update Inventory Exit " & DoUpdateInventory & " " & pOutReason)
        Exit Function

' When MyTesting is set, Stop breaks into the debugger and Resume retries the failing line.
' Otherwise the error number and text become the reason, and Resume Finish leaves through the exit
' log with the result still False unless it was set before the error.
ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Update Inventory Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        pOutReason = Msg
        Resume Finish
    End Function

    ''' <summary>
    ''' Counterpart of DoUpdateInventory for prices, through AmazonUpdate.UpdatePrice, with the same
    ''' pair layout and "price" in place of "qty". When waiting it returns True once
    ''' GetUpdateCallStatus returns; otherwise Val of the returned id must be above 0.
    ''' </summary>
    Private Function DoUpdatePrice(ByVal pArgsAR() As String,
       Optional ByRef pOutReason As String = "",
       Optional ByRef pOutOnGoingStatus As String = "") As Boolean

        Dim i As Int16 = 0
        Dim tid As String
        Dim Message As String
        Dim SKU As String
        Dim Price As String
        Dim OK As Boolean
        Dim Key As String = ""

        Dim ob As New AmazonService
        Dim tid2 As String
        Dim AmazonUpdate As New AmazonUpdate

        tid2 = ""

        On Error GoTo ErrorHandler

        FnDebug("Do Update Price Entered ")

        Price = ""
        SKU = ""
        ' With the five-element ParmsAR built by DoAddProduct, i takes 1 and 3 ("SKU" and
        ' "price"), and at 5 the guard ends the loop.
        For i = 1 To pArgsAR.Length Step 2
            If i >= pArgsAR.Length Then Exit For
            Key = pArgsAR(i).ToLower.Trim
            Select Case (Key)
                Case "price"
                    Price = pArgsAR(i + 1)
                Case "sku"
                    SKU = pArgsAR(i + 1)
                Case "wait"
                    OK = pArgsAR(i + 1)
                Case "path"
                    ProdPath = SlashAdd(Replace(pArgsAR(i + 1), "~", " "))
            End Select
        Next i

        If SKU = "" Or Price = "" Then
            pOutReason = "SKU or price missing " & Join(pArgsAR, " ")
            GoTo Finish
        End If
        ' The SKU and price are logged before the update is sent.
        FnDebug("Do Update Price SKU=" & SKU & " Price=" & Price)
        tid2 = AmazonUpdate.UpdatePrice(SKU, Price)
        If tid2 Is Nothing Then
            pOutReason = "tid is nothing"
            FnDebug(pOutReason)
        Else
            FnDebug("tid=" & tid2)
        End If
        If OK Then
            Message = AmazonUpdate.GetUpdateCallStatus(tid2)
            FnDebug("message=" & Message)
            ConsoleWriteLine(Message)
            ' Unlike DoUpdateInventory, the status text does not affect the result here.
            DoUpdatePrice = True
        Else
            DoUpdatePrice = Val(tid2) > 0
        End If

Finish:
        FnDebug("Do Update Price Exit " & DoUpdatePrice & " " & pOutReason)
        Exit Function

ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Update Price Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        pOutReason = Msg
        Resume Finish
    End Function

    ''' <summary>
    ''' Polls GetUpdateCallStatus for each id recorded by earlier DoAddProduct calls, indexes 0 to
    ''' TransNdx-1, and prints each status with its SKU. Status texts starting with "failed" in any
    ''' case, or containing "XML Parsing Error", are appended to pOutReason, each followed by a
    ''' space, so the reason lists every failure in order. The result is True whatever the statuses;
    ''' only a runtime error leaves it False. The recorded ids stay in place, so a second call polls
    ''' them again.
    ''' </summary>
    Private Function DoAddProductWaits(ByVal pArgsAR() As String,
       Optional ByRef pOutReason As String = "",
       Optional ByRef pOutOnGoingStatus As String = "") As Boolean
        Dim i As Int16 = 0
        Dim tid As String
        Dim ii As Integer
        Dim Message As String = ""
        Dim ob As AmazonService
        Dim ret As String = ""
        Dim ret2 As String
        Dim ret3 As String = ""

        ret2 = ""
        ii = 0
        ob = New AmazonService
        Dim AmazonUpdate As New AmazonUpdate

        On Error GoTo ErrorHandler
        FnDebug("Do Add Product Waits Entered ")

        ' With TransNdx at 0 the loop body never runs, so TransIDAR may still be Nothing without
        ' error.
        For ii = 0 To TransNdx - 1
            tid = TransIDAR(ii)
            ' An empty id gets no poll.
            If tid <> "" Then
                ret2 = AmazonUpdate.GetUpdateCallStatus(tid)
                FnDebug("message=" & ret2)
                ret = "Doing SKU=" & TransSKUsAR(ii) & " " & ret2
                ConsoleWriteLine(ret)
                If ret2.ToLower.StartsWith("failed") Then
                    pOutReason &= ret2 & " "
                ElseIf ret2.Contains("XML Parsing Error") Then
                    pOutReason &= ret2 & " "
                Else
                    i = i
                End If
                FnDebug(ret2)
            Else
                DoAddProductWaits = True
            End If
        Next ii

        DoAddProductWaits = True
Finish:
        FnDebug("Do Add Product Exit " & DoAddProductWaits & " " & pOutReason)
        Exit Function

ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Add Product Waits Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        pOutReason = Msg
        Resume Finish
    End Function

    ''' <summary>
    ''' Submits the product file named by "file" through AmazonUpdate.UpdateProduct and records the
    ''' returned id and SKU for DoAddProductWaits. It may then wait for that id's status, and
    ''' finally reuses DoUpdatePrice and DoUpdateInventory for any "price" and "qty" given. The
    ''' result starts False and each stage that runs replaces it, so the last stage decides the
    ''' outcome.
    ''' </summary>
    Private Function DoAddProduct(ByVal pArgsAR() As String,
       Optional ByRef pOutReason As String = "",
       Optional ByRef pOutOnGoingStatus As String = "") As Boolean

        Dim i As Int16 = 0
        Dim j As Int16 = 0
        Dim Message As String
        Dim Price As String
        Dim Qty As String
        Dim ParmsAR() As String

        Dim TempStr As String = ""
        Dim SKU As String

        Dim ob2 As New AmazonService
        Dim tid2 As String
        Dim AmazonUpdate As New AmazonUpdate

        tid2 = ""


        On Error GoTo ErrorHandler
        FnDebug("Do add product Entered ")

        ' Only an empty array stops here; a lone "doaddproduct" passes and then depends on a file
        ' name left in TheFFn by an earlier call.
        If pArgsAR.Length < 1 Then
            pOutReason = "No args"
            Return False
        End If

        Price = ""
        Qty = ""
        SKU = ""

        ' Keys here are lower-cased but not trimmed. "wait", "DelayTimeSecs" and
        ' "DelayTimeOutSecs" write module fields that persist into later calls.
        For n As Int16 = 1 To pArgsAR.Length Step 2
            If n >= pArgsAR.Length Then Exit For
            TempStr = pArgsAR(n).ToLower
            Select Case TempStr
                Case "wait"
                    WaitFor = pArgsAR(n + 1)
                Case "DelayTimeSecs".ToLower()
                    DelayTimeSecs = CShort(Val(pArgsAR(n + 1)))
                Case "DelayTimeOutSecs".ToLower()
                    DelayTimeOutSecs = CShort(Val(pArgsAR(n + 1)))
                Case "file"
                    TheFFn = Replace(pArgsAR(n + 1), "~", " ")
                Case "sku"
                    SKU = pArgsAR(n + 1)
                Case "price"
                    Price = pArgsAR(n + 1)
                Case "qty"
                    Qty = pArgsAR(n + 1)
                Case "path"
                    ProdPath = SlashAdd(Replace(pArgsAR(n + 1), "~", " "))
            End Select
        Next n

        ' TheFFn must name an existing file. When no "file" pair was given, the check applies to
        ' whatever TheFFn held before, and a failure leaves the result False.
        If My.Computer.FileSystem.FileExists(TheFFn) = False Then
            pOutReason = "File not found " & TheFFn
            FnDebug(pOutReason)
            GoTo Finish
        End If

        FnDebug("Do Add Product file=" & TheFFn & vbTab & "SKU=" & SKU)

        B = False
        If B Then GoTo Finish
        tid2 = AmazonUpdate.UpdateProduct(TheFFn)
        If tid2 Is Nothing Then
            pOutReason = "tid is nothing "
            FnDebug(pOutReason)
        Else
            FnDebug("tid=" & tid2)

            ' The id arrays start with 21 slots (0..20). Once TransNdx passes the upper bound,
            ' ReDim Preserve grows both to TransNdx+20 and keeps the earlier entries; e.g. the
            ' 22nd add finds TransNdx 21 > 20 and grows them to 0..41.
            If TransIDAR Is Nothing Then
                TransNdx = 0
                ReDim TransIDAR(TransNdx + 20)
                ReDim TransSKUsAR(TransNdx + 20)
            ElseIf TransNdx > UBound(TransIDAR) Then
                ReDim Preserve TransIDAR(TransNdx + 20)
                ReDim Preserve TransSKUsAR(TransNdx + 20)
            End If

            TransIDAR(TransNdx) = tid2

            i = i
            ' Without a "sku" pair the SKU is read from the file: all lines are joined with line
            ' breaks and tabs removed, and the text between the first "<SKU>" and the next "<" is
            ' taken. For "<SKU>AB12</SKU>" at position 1, i is 1, the search from 7 finds "<" at
            ' 10, and Mid(TempStr, 6, 4) gives "AB12".
            If SKU = "" Then
                i = FreeFile()
                ' The file is opened read-only with OpenShare.Shared, so another process may keep
                ' it open meanwhile.
                FileOpen(i, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                TempStr = ""
                While Not EOF(i)
                    TempStr &= LineInput(i)
                End While
                FileClose(i)
                TempStr = Replace(Replace(Replace(Replace(TempStr, vbCrLf, ""), vbCr, ""), vbLf, ""), vbTab, "")
                i = InStr(TempStr, "<SKU>")
                If i > 0 Then
                    j = InStr(i + 6, TempStr, "<")
                    If j > 0 Then
                        SKU = Mid(TempStr, i + 5, (j - i) - 5)
                    End If
                End If
                ' As a fallback, the SKU is the file name from its third character up to the first
                ' dot, e.g. "C:\feeds\P_AB12.xml" gives "AB12". This needs at least one "\" in the
                ' path. A name with no dot, or a dot before position 3, gives Mid a negative
                ' length, which raises an error handled by ErrorHandler.
                If SKU = "" Then
                    sAR = Split(TheFFn, "\")
                    sarCnt = UBound(sAR)
                    If sarCnt > 0 Then
                        i = InStr(sAR(sarCnt), ".")
                        SKU = Mid(sAR(sarCnt), 3, i - 3)
                    End If
                End If
            End If
            ' The SKU is stored even when empty, which keeps TransSKUsAR aligned with TransIDAR;
            ' TransNdx then points to the next free slot.
            TransSKUsAR(TransNdx) = SKU
            TransNdx += 1

            TempStr = "Doing Add Product for File.SKU=" & TheFFn & " " & SKU & " transid=" & tid2

            ConsoleWriteLine(TempStr)


            FnDebug("Do Add Product file=" & TheFFn & vbTab & "SKU=" & SKU)
            DoAddProduct = True
        End If

        ' SKU = "" = False reads as (SKU = "") = False, i.e. SKU is not empty. The status is
        ' polled when WaitFor is on, and also whenever a SKU comes with a price or quantity, so
        ' the follow-up updates start only after this status is read. "failed..." gives False and
        ' any other non-empty text True; with no poll, Val of the id must be above 0.
        If WaitFor Or ((SKU = "" = False) AndAlso ((Price = "" = False) Or (Qty = "" = False))) Then
            Message = AmazonUpdate.GetUpdateCallStatus(tid2)
            FnDebug("message=" & Message)
            ConsoleWriteLine(Message)
            If Message.ToLower.StartsWith("failed") Then
                pOutReason = Message
                DoAddProduct = False
            Else
                DoAddProduct = Message = "" = False
            End If
        Else
            DoAddProduct = Val(tid2) > 0
        End If
        ' ParmsAR holds five elements (0..4): command, "SKU", the SKU, a key and its value. This
        ' is the command-line layout, so DoUpdatePrice and DoUpdateInventory parse it as usual; no
        ' "wait" pair is included, so both judge by the returned id.
        ReDim ParmsAR(5 - 1)

        If DoAddProduct = True And SKU = "" = False Then
            If Price = "" = False Then
                i = 0
                ParmsAR(i) = "UpdatePrice"
                i += 1
                ParmsAR(i) = "SKU"
                i += 1
                ParmsAR(i) = SKU
                i += 1
                ParmsAR(i) = "price"
                i += 1
                ParmsAR(i) = Price
                i += 1
                DoAddProduct = DoUpdatePrice(ParmsAR, pOutReason, pOutOnGoingStatus)
            End If
            ' The quantity step runs only if the earlier stages left the result True and Qty is
            ' numeric and above 0. A "qty" of 0, or text that Val reads as 0, is only logged.
            If (DoAddProduct = True) AndAlso (Qty = "" = False) AndAlso (Val(Qty) > 0) Then
                i = 0
                ParmsAR(i) = "UpdateQty"
                i += 1
                ParmsAR(i) = "SKU"
                i += 1
                ParmsAR(i) = SKU
                i += 1
                ParmsAR(i) = "qty"
                i += 1
                ParmsAR(i) = Qty
                i += 1
                DoAddProduct = DoUpdateInventory(ParmsAR, pOutReason, pOutOnGoingStatus)
            Else
                FnDebug("Do Add Product not doing quantity " & DoAddProduct & " " & Price & "||" & Qty)
            End If
        End If

Finish:
        FnDebug("Do Add Product Exit " & DoAddProduct & " " & pOutReason)
        Exit Function

ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Add Product Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        pOutReason = Msg
        Resume Finish
    End Function

    ''' <summary>
    ''' Confirms a shipment through AmazonUpdate.ShipOrder after copying the pairs into fields of a
    ''' new AmazonUpdate. It needs an order id, at least three counted pairs in j and an accepted
    ''' carrier; if any is missing, it sets both the status and the reason and returns False before
    ''' ShipOrder is called. With WaitFor set it blocks for four minutes, polls once and returns
    ''' True whatever the status; without it, Val of the id must be above 0.
    ''' </summary>
    Private Function DoShip(ByVal pArgsAR() As String,
      Optional ByRef pOutReason As String = "",
      Optional ByRef pOutOnGoingStatus As String = "") As Boolean

        Dim BuffLn As String
        Dim i As Int16 = 0
        Dim j As Int16 = 0
        Dim TempStr As String = ""
        Dim _Key As String = ""
        Dim _FulfillmentDate_S As String = ""
        Dim tid As String
        Dim ob As AmazonClass
        Dim Carrier As Boolean
        Dim rt_b As Integer
        Dim AmazonUpdate As New AmazonUpdate


        On Error GoTo ErrorHandler
        FnDebug("Do Shipment Entered ")
        ConsoleWriteLine("Starting Amazon Function Ship ")
        Carrier = False

        ' j counts amazonorderid, path, amazonitemid, Qty, fulfillmentdate and the accepted
        ' carrier. path and a non-numeric Qty count as well, so a path, an order id and a carrier
        ' already reach the minimum of three.
        j = 0
        ' The guard exits once i reaches UBound, so every handled key has a value at i+1 and a
        ' trailing key without a value is ignored; e.g. with nine elements (UBound 8) the keys at
        ' 1, 3, 5 and 7 are read.
        For i = 1 To pArgsAR.Length Step 2
            If i >= UBound(pArgsAR) Then Exit For
            _Key = pArgsAR(i).ToLower
            ' Mandatory Fields
            Select Case _Key
                Case ("amazonorderid").ToLower()
                    AmazonUpdate._AmazonOrderID = pArgsAR(i + 1)
                    j += 1
                Case "path"
                    ProdPath = SlashAdd(Replace(pArgsAR(i + 1), "~", " "))
                    j += 1
                Case ("amazonitemid").ToLower()
                    AmazonUpdate._AmazonItemID = pArgsAR(i + 1)
                    j += 1
                Case ("Qty").ToLower()
                    If IsNumeric(pArgsAR(i + 1)) Then
                        AmazonUpdate._Qty = pArgsAR(i + 1)
                    Else
                        FnDebug("Qty not numeric " & pArgsAR(i + 1))
                    End If
                    j += 1
                Case ("fulfillmentdate").ToLower()
                    ' Every "T" becomes a space and a trailing AM/PM gets a space in front, e.g.
                    ' "10:30:00PM" becomes "10:30:00 PM". DateTime.Parse then uses the current
                    ' culture, and text it rejects raises an error handled below.
                    _FulfillmentDate_S = Replace(pArgsAR(i + 1), "T", " ")
                    If _FulfillmentDate_S.ToUpper.EndsWith("AM") Or _FulfillmentDate_S.ToUpper.EndsWith("PM") Then
                        _FulfillmentDate_S = Left(_FulfillmentDate_S, Len(_FulfillmentDate_S) - 2) & " " &
                            Right(_FulfillmentDate_S, 2)
                    End If
                    AmazonUpdate._FulfillmentDate = DateTime.Parse(_FulfillmentDate_S)
                    j += 1
                    i = i
                Case ("CarrierCode").ToLower()
                    ' Only the first accepted CarrierCode or CarrierName is used. Carrier becomes
                    ' True once a CarrierName or a code in Check_Carrier_Code's list is seen.
                    ' A rejected code sets no field and is not counted in j.
                    If Carrier = False Then
                        If Check_Carrier_Code(pArgsAR(i + 1)) Then
                            AmazonUpdate._CarrierCode = pArgsAR(i + 1)
                            j += 1
                            Carrier = True
                        Else
                            Carrier = False
                        End If
                    End If
                ' A CarrierName is kept only if no carrier has been accepted yet, but Carrier
                ' turns True either way. After a rejected CarrierCode a name is still accepted;
                ' after an accepted code or an earlier name it is ignored and not counted.
                Case ("CarrierName").ToLower()
                    If Carrier = False Then
                        AmazonUpdate._CarrierName = pArgsAR(i + 1)
                        j += 1
                    End If
                    Carrier = True
                ' ShippingMethod, ShipperTrackingNumber and WaitFor are optional and are not
                ' counted in j.
                Case ("ShippingMethod").ToLower()
                    AmazonUpdate._ShippingMethod = pArgsAR(i + 1)
                Case ("ShipperTrackingNumber").ToLower()
                    AmazonUpdate._ShipperTrackingNumber = pArgsAR(i + 1)
                Case ("WaitFor").ToLower()
                    AmazonUpdate._WaitFor = pArgsAR(i + 1)
            End Select
        Next
        ' These checks exit directly and skip Finish, so their reason is not passed to FnDebug
        ' here. The order id is checked first, so a missing id is the reason reported even when j
        ' is also short.
        If AmazonUpdate._AmazonOrderID = "" Then
            pOutOnGoingStatus = "Error: OrderID Missing"
            pOutReason = "Required Parameters are missing " & j
            Exit Function
        End If
        If j < 3 Then
            pOutOnGoingStatus = "Error: Not Enough Parameters"
            pOutReason = "Required Parameters are missing " & j
            Exit Function
        End If
        If Carrier = False Then
            pOutOnGoingStatus = "Error: Missing or wrong Carrier parameter. "
            pOutReason = "Missing or wrong Carrier parameter."
            Exit Function
        End If

        pOutOnGoingStatus = "Starting Amazon Function Ship"
        ConsoleWriteLine("Starting Shipment order=" & AmazonUpdate._AmazonOrderID)
        tid = AmazonUpdate.ShipOrder()
        TempStr = ""
        If tid Is Nothing Then
            pOutReason = "tid is nothing"
            FnDebug(pOutReason)
        Else
            FnDebug("tid=" & tid)
        End If
        If AmazonUpdate._WaitFor = False Then
            FnDebug("Do Ship - not waiting for ")
            DoShip = Val(tid) > 0
        Else
            ' Eight sleeps of 30,000 ms add up to 240 seconds, the four minutes the message
            ' announces, before the single status poll below.
            pOutOnGoingStatus = "Loading...You need to wait 4 minutes."
            ConsoleWriteLine(pOutOnGoingStatus & " order ")
            For i = 1 To 4 * 2
                ConsoleWriteLine(pOutOnGoingStatus & " cnt=" & i & " order " & AmazonUpdate._AmazonOrderID)
                Threading.Thread.Sleep(30000)
            Next i
            ' The 0 To 0 loop runs once. A non-empty status becomes the ongoing status and ends
            ' the loop; an empty one adds a 10-second sleep. Either way DoShip then returns True.
            For i = 0 To 0
                ConsoleWriteLine(pOutOnGoingStatus & i)
                TempStr = AmazonUpdate.GetUpdateCallStatus(tid)
                If TempStr <> "" Then
                    FnDebug("message=" & TempStr)
                    pOutOnGoingStatus = TempStr
                    ConsoleWriteLine(pOutOnGoingStatus & " order ")
                    Exit For
                End If
                Threading.Thread.Sleep(10 * 1000)
            Next i
            DoShip = True
        End If

Finish:
        FnDebug("Do Ship Exit " & DoShip & " " & pOutReason)
        Exit Function

' Unlike the update handlers, this one ends with Exit Function rather than Resume Finish, so the
' exit log is skipped and the result keeps the value it had when the error occurred. For error 57
' a message asks the user to free the output file, and a vbYes answer retries the failing line.
ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Ship Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        If MyTesting Then
            Stop
            Resume
        End If
        If Ern = 57 Then
            rt_b = 0
            rt_b = MsgBox("Another process has the output file. Please free it" & vbCrLf & Ern & " " & Erd)
            If rt_b = vbYes Then
                Resume
            End If
        End If
        pOutReason = Msg
        FnDebug(Msg)
        Exit Function
    End Function

    ''' <summary>
    ''' Downloads reports through AmazonService.GetAllTheReports. Key/value pairs go into the
    ''' service object and the paths, then an ini file in ProdPath may override timing and FBA
    ''' settings. The output file name, the module flags, pReportType and pDoOrderMerge are then
    ''' passed to GetAllTheReports. An unknown key or a blank file name shows a message box, calls
    ''' CloseEnd and returns False.
    ''' </summary>
    Private Function DoDownload(ByVal pArgsAR() As String,
            ByVal pFFn As String,
            Optional ByRef pOutOnGoingStatus As String = "",
            Optional ByVal pReportType As String = "",
            Optional ByVal pDoOrderMerge As Boolean = True,
            Optional ByRef pOutReason As String = "") As Boolean

        Dim BuffLn As String
        Dim i As Int16 = 0
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim TempStr As String
        Dim TempStr2 As String = ""
        Dim FFnX As String = ""
        Dim FBAStr As String = ""
        Dim ReturnStr As String = ""
        Dim ReportsStr As String = ""
        Dim ob As New AmazonService
        Dim theFFNFBA As String = ""
        Dim LinesAR() As String
        Dim ii As Integer
        Dim rt_b As Integer


        On Error GoTo ErrorHandler
        FnDebug("Do Download Entered ")
        ConsoleWriteLine("Starting Amazon Function Download ")

        ' Only complete pairs are read, as the guard exits once i reaches UBound. Unlike the other
        ' handlers, any key not listed below aborts the whole call.
        For i = 1 To pArgsAR.Length Step 2
            If i >= UBound(pArgsAR) Then Exit For
            TempStr = pArgsAR(i).ToLower
            Select Case TempStr
                Case "startdate"
                    ' Start and end dates pass through GetDateStrFromUTC, which applies a trailing
                    ' offset or returns the text unchanged, then through the AM/PM spacing and
                    ' DateTime.Parse.
                    TempStr2 = GetDateStrFromUTC(pArgsAR(i + 1))
                    If TempStr2.ToUpper.EndsWith("AM") Or TempStr2.ToUpper.EndsWith("PM") Then
                        TempStr2 = Left(TempStr2, Len(TempStr2) - 2) & " " &
                        Right(TempStr2, 2)
                    End If
                    ob.StartDate = DateTime.Parse(TempStr2)
                    i = i
                Case "enddate"
                    TempStr2 = Replace(pArgsAR(i + 1), "T", " ")
                    TempStr2 = GetDateStrFromUTC(pArgsAR(i + 1))
                    If TempStr2.ToUpper.EndsWith("AM") Or TempStr2.ToUpper.EndsWith("PM") Then
                        TempStr2 = Left(TempStr2, Len(TempStr2) - 2) & " " &
                            Right(TempStr2, 2)
                    End If
                    ob.EndDate = DateTime.Parse(TempStr2)
                    i = i
                Case "sleeptime1"
                    ob.SleepTime1 = CShort(Val(pArgsAR(i + 1)))
                    i = i
                Case "sleeptime2"
                    ob.SleepTime2 = CShort(Val(pArgsAR(i + 1)))
                    i = i
                Case "timeout"
                    ob.TimeOut = CShort(Val(pArgsAR(i + 1)))
                    i = i
                Case "endtimedays"
                    ob.EndTimeDays = Val(pArgsAR(i + 1))
                    i = i
                ' The four names are synonyms and are used only while ProdPath is empty.
                ' DoMainFunction has already set ProdPath from any "path" pair, so only prodpath,
                ' logpath and debugpath can change it here, and no SlashAdd is applied on this
                ' branch.
                Case "path", "prodpath", "logpath", "debugpath"
                    If ProdPath = "" Then
                        ProdPath = Replace(pArgsAR(i + 1), "~", " ")
                    End If
                    i = i
                ' When ProdPath is still empty, it becomes the file's directory: the last
                ' "\"-separated part is blanked and the parts are rejoined, e.g.
                ' "C:\out\orders.txt" gives "C:\out\". A bare file name falls back to the program
                ' directory, and SlashAdd is then applied to any non-empty ProdPath.
                Case "file"
                    TheFFn = pArgsAR(i + 1).Replace("~", " ")
                    sAR = Split(TheFFn, "\")
                    sarCnt = UBound(sAR)
                    If sarCnt < 1 Then
                        If ProdPath = "" Then
                            ProdPath = My.Application.Info.DirectoryPath
                        End If
                    ElseIf sarCnt > 0 Then
                        sAR2 = sAR
                        sAR2(sarCnt) = ""
                        If ProdPath = "" Then
                            ProdPath = Replace(Join(sAR2, "\"), "~", " ")
                        End If
                    End If
                    If ProdPath <> "" Then
                        ProdPath = SlashAdd(ProdPath)
                    End If
                Case "filefba"
                    theFFNFBA = pArgsAR(i + 1).Replace("~", " ")

                Case "country"
                    ob.AmaCountry = pArgsAR(i + 1)
                    i = i
                Case "reporttype"
                    ob.AmaReportType = pArgsAR(i + 1)
                    i = i
                Case Else
                    Msg = "Unknown parameter " & TempStr
                    pOutReason = Msg
                    MsgBox(Msg)
                    CloseEnd()
                    Return False
            End Select
        Next i

        ' The ini lookup borrows TheFFn, so the output name is saved in FFnX and restored after
        ' the ini is read. ObvaTia.ini in ProdPath is preferred, then LorveTorSupportClass.ini.
        FFnX = TheFFn
        TheFFn = ProdPath & "ObvaTia.ini"
        If My.Computer.FileSystem.FileExists(TheFFn) = False Then
            TheFFn = ProdPath & "LorveTorSupportClass.ini"
        End If
        If My.Computer.FileSystem.FileExists(TheFFn) Then
            FnDebug("ini found " & TheFFn)
            TempStr2 = My.Computer.FileSystem.ReadAllText(TheFFn)
            ' Commas become line breaks, so several settings may share a line, e.g.
            ' "SleepTime1=5,TimeOut=60". Lines starting with ";" are skipped, and keys match
            ' case-insensitively after trimming.
            TempStr2 = Replace(TempStr2, ",", vbCrLf)
            LinesAR = Split(TempStr2, vbCrLf)
            For ii = 0 To LinesAR.Length - 1

                FnDebug(LinesAR(ii))
                If Left(LinesAR(ii), 1) <> ";" Then
                    sAR = Split(LinesAR(ii), "=")
                    For j = 0 To sAR.Length - 1
                        sAR(j) = Trim(sAR(j))
                    Next
                    ' These values are applied after the command-line pairs, so an ini setting
                    ' overrides the same argument, and the two FBA flags override what
                    ' DoMainFunction chose for the command. A recognised key without "=" has no
                    ' sAR(1) and raises an error handled below; blank lines and other keys are
                    ' ignored.
                    If sAR.Length > 0 Then
                        If UCase(sAR(0)) = UCase("DoFBAFromByDate") Then
                            ' The text is converted to Boolean, so it must read as "True"/"False"
                            ' or a number.
                            DoFBAFromByDate = sAR(1)
                        ElseIf UCase(sAR(0)) = UCase("DoFBAShipments") Then
                            DoFBAShipments = sAR(1)
                        ElseIf UCase(sAR(0)) = UCase("EndTimeDays") Then
                            ob.EndTimeDays = Val(sAR(1))
                        ElseIf UCase(sAR(0)) = UCase("SleepTime1") Then
                            ob.SleepTime1 = CShort(Val(sAR(1)))
                        ElseIf UCase(sAR(0)) = UCase("SleepTime2") Then
                            ob.SleepTime2 = CShort(Val(sAR(1)))
                        ElseIf UCase(sAR(0)) = UCase("TimeOut") Then
                            ob.TimeOut = CShort(Val(sAR(1)))
                        End If
                    End If
                End If
            Next ii
            i = i
        Else
            FnDebug("Ini NOT Found " & TheFFn)
        End If
        TheFFn = FFnX
        pOutOnGoingStatus = "Starting Amazon Function Download Getting Report "
        If TheFFn = "" Then
            Msg = "The File name is blank "
            pOutReason = Msg
            MsgBox(Msg)
            CloseEnd()
            Return False
        End If

        ' The sixth argument is always False. On failure the service's reason gets the "Error in
        ' Download " prefix and the result stays False.
        If ob.GetAllTheReports(TheFFn, DoOrdAndByDate, pReportType, DoFBAFromByDate, DoFBAShipments,
                False, DoOrdAndByDateAndFBAShips,
                theFFNFBA, pDoOrderMerge, pOutReason) Then
            FnDebug("Download Successfully")
        Else
            pOutReason = "Error in Download " & pOutReason
            FnDebug(pOutReason)
            GoTo Finish
        End If
        DoDownload = True
Finish:
        FnDebug("Do Download Exit " & DoDownload & " " & pOutReason)
        Exit Function

' Same handling as in DoShip: retry on request for error 57, otherwise the reason is set and the
' function exits without the Finish log.
ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Download Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        If MyTesting Then
            Stop
            Resume
        End If
        If Ern = 57 Then
            rt_b = 0
            rt_b = MsgBox("Another process has the output file. Please free it" & vbCrLf & Ern & " " & Erd)
            If rt_b = vbYes Then
                Resume
            End If
        End If
        pOutReason = Msg
        FnDebug(Msg)
        Exit Function
    End Function

    ''' <summary>
    ''' Case-insensitive exact match against 16 carrier names. The text is upper-cased but not
    ''' trimmed, so " UPS" or "Fed Ex" is rejected.
    ''' </summary>
    Private Function Check_Carrier_Code(ByVal _Carrier_Code As String) As Boolean
        If _Carrier_Code.ToUpper = "USPS" Or _Carrier_Code.ToUpper = "UPS" Or _Carrier_Code.ToUpper = "FEDEX" Or _Carrier_Code.ToUpper = "DHL" Or _Carrier_Code.ToUpper = "FASTWAY" Or _Carrier_Code.ToUpper = "GLS" Or _Carrier_Code.ToUpper = "GO!" Or _Carrier_Code.ToUpper = "HERMES LOGISTIK GRUPPE" Or _
        _Carrier_Code.ToUpper = "ROYAL MAIL" Or _Carrier_Code.ToUpper = "PARCELFORCE" Or _Carrier_Code.ToUpper = "CITY LINK" Or _Carrier_Code.ToUpper = "TNT" Or _Carrier_Code.ToUpper = "TARGET" Or _Carrier_Code.ToUpper = "SAGAWAEXPRESS" Or _Carrier_Code.ToUpper = "NIPPONEXPRESS" Or _Carrier_Code.ToUpper = "YAMATOTRANSPORT" Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Fetches settlement reports through AmazonService.GetSettementReport with a fixed report
    ''' type, after reading date, directory and file pairs; unknown keys are ignored here. The
    ''' outcome is also sent to StatusWrite with a leading code: 0 on success, 4 when the failure
    ''' reason ends with "No Reports available", and 16 for any other failure. pOutOnGoingStatus
    ''' finally receives the reason text.
    ''' </summary>
    Private Function GetSettlementReport(ByVal pArgsAR() As String,
      ByVal pFFn As String,
      Optional ByRef pOutOnGoingStatus As String = "",
      Optional ByRef pOutReason As String = "") As Boolean
        Dim i As Int16 = 0
        Dim TempStr As String = ""
        Dim Key As String = ""
        Dim rt_b As Integer

        Dim ob As New AmazonService
        On Error GoTo ErrorHandler
        RetB = 0
        pOutReason = ""

        FnDebug("Do Get Settement Report Entered ")
        ConsoleWriteLine("Starting Amazon Function Get Settlement Report ")

        For i = 1 To pArgsAR.Length Step 2
            If i >= UBound(pArgsAR) Then Exit For
            Key = pArgsAR(i).ToLower
            Select Case Key
                Case ("availablefromdate").ToLower(),
                    ("startdate").ToLower()
                    ' A trailing AM/PM gets a space, then " 00:00:00" is appended, so a date-only
                    ' value becomes that date at midnight when assigned to StartDate; EndDate
                    ' below is built the same way.
                    TempStr = Replace(pArgsAR(i + 1), "T", " ")
                    If TempStr.ToUpper.EndsWith("AM") Or TempStr.ToUpper.EndsWith("PM") Then
                        TempStr = Left(TempStr, Len(TempStr) - 2) & " " &
                            Right(TempStr, 2)
                    End If
                    i = i
                    ob.StartDate = TempStr & " 00:00:00"
                    i = i
                Case ("availabletodate").ToLower(),
                    ("enddate").ToLower()
                    TempStr = Replace(pArgsAR(i + 1), "T", " ")
                    If TempStr.ToUpper.EndsWith("AM") Or TempStr.ToUpper.EndsWith("PM") Then
                        TempStr = Left(TempStr, Len(TempStr) - 2) & " " &
                            Right(TempStr, 2)
                    End If
                    i = i
                    ob.EndDate = TempStr & " 00:00:00"
                    i = i
                ' Unlike "file", "directory" always overwrites ProdPath and drops the part after
                ' the last "\". So "C:\reports\" stays "C:\reports\" while "C:\reports" gives
                ' "C:\". TheFFn is set to the value too, and no SlashAdd is applied.
                Case "directory"
                    TheFFn = pArgsAR(i + 1).Replace("~", " ")
                    sAR = Split(TheFFn, "\")
                    sarCnt = UBound(sAR)
                    If sarCnt < 1 Then
                        ProdPath = My.Application.Info.DirectoryPath
                    ElseIf sarCnt > 0 Then
                        sAR2 = sAR
                        sAR2(sarCnt) = ""
                        ProdPath = Replace(Join(sAR2, "\"), "~", " ")
                    End If
                    ob.Directory = ProdPath
                ' A path sets ProdPath from its directory only while ProdPath is empty, but a bare
                ' name always resets ProdPath to the program directory.
                Case "file"
                    TheFFn = pArgsAR(i + 1).Replace("~", " ")
                    sAR = Split(TheFFn, "\")
                    sarCnt = UBound(sAR)
                    If sarCnt < 1 Then
                        ProdPath = My.Application.Info.DirectoryPath
                    ElseIf sarCnt > 0 Then
                        sAR2 = sAR
                        sAR2(sarCnt) = ""
                        If ProdPath = "" Then
                            ProdPath = Replace(Join(sAR2, "\"), "~", " ")
                        End If
                    End If
                    ob.Directory = ProdPath
            End Select
        Next i

        pOutOnGoingStatus = "Starting Amazon Function Download Settlement Report "
        FnDebug("Do Get Settement executing theffn=" & TheFFn & " ProdPath=" & ProdPath)
        ' The reason gets its prefix before the status code is chosen, so the "No Reports
        ' available" test looks at the end of the combined text.
        If ob.GetSettementReport(TheFFn, 9999, Nothing, "_GET_V2_SETTLEMENT_REPORT_DATA_FLAT_FILE_V2_", pOutReason) Then
            FnDebug("Get Settlement Report Successfully")
            StatusWrite("0, Reports(s) available " & pOutReason, OpenMode.Output, True, True, 3, False)

        Else
            pOutReason = "Error in GetSettlementReport " & pOutReason
            FnDebug(pOutReason)
            If pOutReason.EndsWith("No Reports available") Then
                StatusWrite("4, No Reports(s) available " & pOutReason, OpenMode.Output, True, True, 3, False)
                GoTo Finish
            Else
                StatusWrite("16, Report had error  " & pOutReason, OpenMode.Output, True, True, 3, False)
                GoTo Finish
            End If
        End If
        GetSettlementReport = True
Finish:
        ' Reached on both success and failure, so the ongoing status always ends up equal to the
        ' reason text.
        pOutOnGoingStatus = pOutReason
        FnDebug("Do GetSettlementReport Exit " & GetSettlementReport & " " & pOutReason)
        Exit Function

' This handler falls through to End Function without Resume, so Finish is skipped and the result
' stays False.
ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do GetSettlementReport Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        If MyTesting Then
            Stop
            Resume
        End If
        If Ern = 57 Then
            rt_b = 0
            rt_b = MsgBox("Another process has the output file. Please free it" & vbCrLf & Ern & " " & Erd)
            If rt_b = vbYes Then
                Resume
            End If
        End If
        pOutReason = Msg
        FnDebug(Msg)
    End Function

    ''' <summary>
    ''' Turns a timestamp with a trailing offset into "yyyy-MM-dd HH:mm:ss" after adding the
    ''' offset's minutes to the date and time part. Input it cannot handle is returned unchanged,
    ''' with the cause in pOutReason. The input needs a "T" or space between date and time, more
    ''' than 20 characters, and a "-" or "+" after that separator.
    ''' </summary>
    Private Function GetDateStrFromUTC(ByVal pDateStr As String,
      Optional ByRef pOutReason As String = "") As String
        Dim TheDate As Date
        Dim ErrDesc As String
        Dim ErrNum As Integer
        Dim I1 As Int16 = 0
        Dim I2 As Integer = 0
        Dim OffsetMins As Integer = 0
        Dim ErrMsg As String
        Dim TempStr As String = ""
        Dim DatePartStr As String
        Dim OffsetStr As String
        Dim TimePartStr As String
        Dim TempStr2 As String = ""
        Dim TempStr3 As String = ""

        DatePartStr = ""
        OffsetStr = ""
        TimePartStr = ""
        ' The untrimmed input is the default result, returned whenever a check below fails.
        GetDateStrFromUTC = pDateStr

        On Error GoTo ErrorHandler
        pOutReason = ""
        pDateStr = Trim(pDateStr)
        If pDateStr = "" Then
            pOutReason = "Date Blank"
        Else
            TempStr = Replace(pDateStr, "T", " ")
            I1 = InStr(TempStr, " ")
            If I1 > 0 Then
                I2 = Len(TempStr)
                ' Strings of 20 characters or fewer, counted after trimming, are returned as
                ' given.
                If Len(TempStr) > 20 Then
                    ' The search starts at the date/time separator, so the hyphens of the date
                    ' part are skipped; "-" is tried before "+".
                    I2 = InStr(I1, TempStr, "-")
                    If I2 = 0 Then
                        I2 = InStr(I1, TempStr, "+")
                    End If
                    If I2 > 0 Then
                        OffsetStr = Mid(TempStr, I2)
                        sAR = Split(OffsetStr, ":")
                        sarCnt = UBound(sAR)
                        ' "-05:30" splits into "-05" and "30": Val("-05")*60 is -300, and since
                        ' the hours are negative the minutes are negated, giving -330. "-02" has
                        ' no colon and gives -120. With two or more colons, Val reads only the
                        ' leading number, so "-05:30:00" gives -5.
                        If sarCnt = 1 Then
                            OffsetMins = CInt(Val(sAR(0)) * 60 + If(sAR(0).StartsWith("-"), -Val(sAR(1)), Val(sAR(1))))
                        ElseIf sarCnt = 0 Then
                            OffsetMins = CInt(Val(sAR(0)) * 60)
                        Else
                            OffsetMins = CInt(Val(OffsetStr))
                        End If
                        DatePartStr = Left(TempStr, I2 - 1)
                        If IsDate(DatePartStr) Then
                            TheDate = CDate(DatePartStr)
                            ' DateAdd adds OffsetMins, so "-05:30" moves the time 330 minutes
                            ' earlier and a positive offset moves it later.
                            TheDate = DateAdd(DateInterval.Minute, OffsetMins, TheDate)
                            ' HH is the 24-hour clock, so the result carries no AM/PM suffix for
                            ' the callers' AM/PM step to change.
                            GetDateStrFromUTC = Format(TheDate, "yyyy-MM-dd HH:mm:ss")
                        Else
                            pOutReason = "Not Date " & I2
                        End If
                    Else
                        pOutReason = "I2 not > 0 " & I2
                    End If
                Else
                    pOutReason = "Len > 20 " & Len(TempStr)
                End If
            Else
                pOutReason = "No Time "
            End If
        End If
        FnDebug("Get Date Str From UTC Exit " & GetDateStrFromUTC & " " & pOutReason & " datestr=" & pDateStr)
        Exit Function

' A runtime error returns an empty string, writes a status coded 16 through StatusWrite and calls
' CloseEnd, rather than only filling the reason as the other handlers do.
ErrorHandler:
        ErrNum = Err.Number
        ErrDesc = Err.Description
        ErrMsg = ""
        ErrMsg = "Get Date Str From UTC Err=" & ErrNum & " " & ErrDesc
        If MyTesting Then
            Stop
            Resume
        End If
        GetDateStrFromUTC = ""
        FnDebug(ErrMsg)
        StatusWrite("16," & ErrMsg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

End Module
