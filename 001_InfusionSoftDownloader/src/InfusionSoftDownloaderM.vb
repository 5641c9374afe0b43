' Pulls payment, invoice-payment, invoice, product, product-category and credit-card records from
' a remote XML-RPC data service through TheInterface, and keeps the results in module-wide arrays
' and lists that the form and other code read. Every remote call is wrapped as ThrottlingB4, then
' the call, then ThrottlingAfter. The handler of each function that calls the service asks
' ThrottleErr whether the fault was a throttling refusal; if so it sleeps, and Resume retries the
' failing statement. Each fetch loop requests pages 0, 1, 2 and onward until a page comes back
' empty. GetPaymentsFromIS caches invoice payments in InvoicePaymentRetStructAR for
' GetInvoicePaymentsFromArray, and GetProductCategoryForItem needs both category loads done first.
Imports System.IO
Imports System.Convert
Imports CookComputing.XmlRpc

Module InfusionSoftDownloaderM
    ''' <summary>
    ''' Win32 Sleep, which blocks the calling thread for the given number of milliseconds;
    ''' ThrottlingB4 and ThrottleErr use it to pause between remote calls.
    ''' </summary>
    Public Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)

    Public Const Product = "EldeLix"
    Public Const Program = "EldeLix"
    Public Const ProdID = "ISDLR1"

    ''' <summary>
    ''' Message buffer; HouseKeeper sizes it to 11 slots, indexes 0 to 10.
    ''' </summary>
    Public MsgsAR() As String = Nothing
    Public MsgsNdx As Int16 = 0
    Public PayDetAR() As String
    Public PayDetNdx As Int16 = 0

    Public Const LorveTorInvoicePayingList = "LorveTorInvoicePayingList"
    Public Const LorveTorInvoicePaymentAmtList = "LorveTorInvoicePaymentAmtList"

    Public CreditCardRetFldsAR() As String
    Public CreditCardRetFldsAliasAR() As String
    ''' <summary>
    ''' Running call counter kept by ThrottlingB4: plus one per call, minus two per second of idle
    ''' time, never below zero; once it passes ThrottleMax, calls are delayed.
    ''' </summary>
    Public ThrottleCnt As Integer
    ''' <summary>
    ''' Timer values, in seconds since midnight, of the latest call start and end; zero means no
    ''' call yet, which makes ThrottlingB4 skip the elapsed-time credit on the first call.
    ''' </summary>
    Public LastCallStartTimer As Double
    Public LastCallEndTimer As Double
    Public TimerDiffBetweenCalls As Double
    Public TimerDiffFor1Calls As Double
    Public PaymentInvoiceIDAR() As String
    ''' <summary>
    ''' TrackPaymentIDAR and PaymentIDWasWrittenAR are parallel: the flag at index n belongs to the
    ''' payment id at index n, and MarkWritten sets it when that id appears in a written row.
    ''' </summary>
    Public TrackPaymentIDAR() As String
    Public TrackPaymentInvoiceIdAR() As String
    Public PaymentIDWasWrittenAR() As Boolean
    Public PaymentCollection As Collection
    Public PaymentNdx As Integer
    ''' <summary>
    ''' TrackInvoiceIDAR and TrackInvoiceIDWasWrittenAR are parallel in the same way for invoice
    ''' ids.
    ''' </summary>
    Public TrackInvoiceIDAR() As String
    Public TrackInvoiceIDWasWrittenAR() As Boolean
    Public TrackInvoiceNdx As Integer
    Public ThrottleMaxObtainedDT As DateTime
    Public LoadProductsBol As Boolean
    Public HdrAR() As String
    Public InvoiceIDsToIgnoreNdx As Integer
    ''' <summary>
    ''' Proxy through which every remote Query and sync call goes; it has to be assigned before any
    ''' loader here runs.
    ''' </summary>
    Public TheInterface As iFace

    Public DoThrottleAdvanced As Boolean = True
    Public DoingCallType As String = ""
    Public DoingProductLookUPs As Boolean = True
    Public DoingCreditCardLookUPs As Boolean = True
    Public InvoiceId As String = ""
    Public RefundID As String = ""
    Public RefundStatus As String = ""
    Public ThePaymentId As String = ""
    Public TheInvoiceId As String = ""
    Public JobId As String = ""
    ''' <summary>
    ''' Invoice-payment rows cached by GetPaymentsFromIS and searched by
    ''' GetInvoicePaymentsFromArray; they stay as the last payment fetch left them until the next
    ''' fetch replaces them.
    ''' </summary>
    Public InvoicePaymentRetStructAR As Object() = Nothing
    Public TheStatusWriteMsg As String = ""
    ''' <summary>
    ''' Column index of the invoice id in HdrAR for MarkWritten; a negative value means not yet
    ''' found, and MarkWritten looks it up on first use.
    ''' </summary>
    Public TheInvoiceIdHdrPtr As Integer = -5
    Public PayNoteInvoicesString As String = ""
    Public PayNoteInvoicesDLM As String = ""
    Public PayNoteInvoicesStopAt As String = ""
    Public DoInvoicePaymentsWithPaymentsBol As Boolean = True
    ''' <summary>
    ''' Pause applied to each call once ThrottleCnt exceeds ThrottleMax; ThrottlingB4 also docks
    ''' ThrottleDelayInMS / 500 from the counter, which is 1 for the default 550.
    ''' </summary>
    Public ThrottleDelayInMS As Integer = 550
    Public ThrottleMax As Integer = 9000
    Public ThrotteMaxObtained As Integer = 0
    Public LongTimeSecs As Integer = 7
    ''' <summary>
    ''' Cached HdrAR column indexes used by MarkWritten; they are looked up only while negative, so
    ''' they must be set negative again if the header layout changes, or stale columns are read.
    ''' </summary>
    Public ThePaymentIdHdrPtr As Integer = -5
    Public ThePaymentInvoiceIdHdrPtr As Integer = -5
    Public ThePaymentPayNoteHdrPtr As Integer = -5
    ''' <summary>
    ''' Default instance of frmMain; its InvoicePaymentRetFldsAR supplies the field list for
    ''' invoice-payment fetches.
    ''' </summary>
    Public FormMain As frmMain = My.Forms.frmMain
    Public TheCo As String = "SampleCo"

    Public DoOnlyCCBol As Boolean = False   'If true, then only Credit Card Orders will be processed.
    Public PaymentTypesAcceptedAR() As String = Nothing

    ''' <summary>
    ''' Startup entry: HouseKeeper must run first so the arguments and shared arrays exist before
    ''' frmMain is shown modally; the sub returns only when the form closes.
    ''' </summary>
    Public Sub Main()

        Call HouseKeeper()
        Dim xY As String = "4,Four" & vbCrLf & "12,Twelve" & vbCrLf
        xY = "4,Four" & vbCrLf & "4,FourB" & vbCrLf & "0,OK"


        frmMain.ShowDialog()


    End Sub
    ''' <summary>
    ''' Length limit used by ReplaceSpecChars; zero or less turns truncation off.
    ''' </summary>
    Public MaxFldSize As Short = 1000
    ''' <summary>
    ''' Message box caption carrying the assembly version.
    ''' </summary>
    Public MsgBoxInfo As String = "EldeLix " & My.Application.Info.Version.ToString
    Public AppVer As String = My.Application.Info.Version.ToString
    ''' <summary>
    ''' Replacement text for CRLF pairs, lone CR, lone LF, tab and pipe in ReplaceSpecChars; with
    ''' the single-space defaults, a cleaned value holds no line breaks, tabs or pipes.
    ''' </summary>
    Public CRReplace As String = " "
    Public LFReplace As String = " "
    Public NLReplace As String = " "
    Public TABReplace As String = " "
    Public PIPReplace As String = " "

    Public MyUser As String = My.User.Name.ToString
    ''' <summary>
    ''' Program folder with a trailing backslash, so file names can be appended directly.
    ''' </summary>
    Public ExePath As String = My.Application.Info.DirectoryPath & "\"
    Public ProdPath As String = ""
    ''' <summary>
    ''' Invoice ids that IsToIgnore checks; HouseKeeper starts it as an empty array.
    ''' </summary>
    Public InvoiceIDsToIgnoreAR As Integer() = Nothing

    ''' <summary>
    ''' Runs once at startup. It sets MyTesting when the program folder path contains \ACCNT\CODE\
    ''' (case ignored through UCase), sizes ErrsAR and MsgsAR, and empties the ignore list and its
    ''' counter. It then splits Args into ArgsAR.
    ''' </summary>
    Public Sub HouseKeeper()
        Dim xIst As Integer = InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNT\CODE\")
        If xIst > 0 Then
            MyTesting = True
            If Not MyTesting Then
                Stop
            End If
        End If
        ' ReDim without Preserve discards any earlier contents; ErrsAR gets ErrsNdx + 11 slots.
        ReDim ErrsAR(ErrsNdx + 10)
        ReDim MsgsAR(10)

        ' An upper bound of -1 gives a zero-length array rather than Nothing, so IsToIgnore's
        ' length test treats the list as empty.
        ReDim InvoiceIDsToIgnoreAR(-1)
        InvoiceIDsToIgnoreNdx = 0
        ArgsCnt = 0
        ' Fresh parse with pAppend False, so ArgsAR is replaced rather than extended.
        GetArgs(ArgsAR, Args, ArgsCnt, False)
    End Sub
    ''' <summary>
    ''' Splits a slash-separated argument string into trimmed entries; pArgsCnt receives the upper
    ''' bound, which is one less than the entry count. Example: "/a/ b/c" loses its leading slash,
    ''' splits to a, b and c, and sets pArgsCnt to 2. With pAppend True, the non-blank parts are
    ''' written into pArgsAR starting at its first empty slot.
    ''' </summary>
    Public Sub GetArgs(ByRef pArgsAR() As String, ByVal pArgs As String, ByRef pArgsCnt As Int16, Optional ByVal pAppend As Boolean = False)
        Dim I As Int16 = 0
        Dim iA As Int16 = 0
        Dim ArgsAddAR() As String = Nothing
        Dim ArgsAddCnt As Int16 = Nothing
        Dim xT As String = ""

        On Error GoTo L0
        If pAppend Then
            ArgsAddAR = Split(pArgs, "/")
            ArgsAddCnt = UBound(ArgsAddAR)

            ' Finds the first empty slot; if there is none, iA ends one past the last index.
            For iA = 0 To UBound(pArgsAR)
                If pArgsAR(iA) = "" Then Exit For
            Next
            ' Grows the array by 30 slots so appended parts have room; Preserve keeps the existing
            ' entries.
            If iA > 0 Then
                ReDim Preserve pArgsAR(UBound(pArgsAR) + 30)
            End If
        End If
        ' Input starting with ; or /; leaves pArgsAR and pArgsCnt exactly as they were.
        If Left(pArgs, 1) <> ";" AndAlso Left(pArgs, 2) <> "/;" Then 'don't process commented out lines.
            xT = pArgs
            ' Strips one leading slash so Split does not yield an empty first entry.
            If Left(xT, 1) = "/" Then
                xT = Mid(xT, 2)
            End If
            If Not (pAppend) Then
                pArgsAR = Split(xT, "/")
                pArgsCnt = UBound(pArgsAR)
            Else
                For I = 0 To UBound(ArgsAddAR)
                    xT = Trim(ArgsAddAR(I))
                    ' Blank parts are skipped, so doubled slashes add nothing in append mode;
                    ' pArgsCnt then reports the array's upper bound, which includes unused slots.
                    If xT <> "" Then
                        pArgsAR(iA) = Trim(ArgsAddAR(I))
                        iA = iA + 1
                    End If
                Next
                pArgsCnt = UBound(pArgsAR)
            End If
            ' Trims each entry up to pArgsCnt; in fresh mode that covers every entry.
            For I = 0 To pArgsCnt
                pArgsAR(I) = Trim(pArgsAR(I))
            Next
        End If
        Exit Sub
L0:
        ' In testing the debugger stops and Resume retries the failing line; otherwise the error
        ' is logged and shown in a message box, and the sub returns.
        Ern = Err.Number : Erd = Err.Description
        Msg = "Get Args Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        MsgBox(Msg,, MsgBoxInfo)
    End Sub
    ''' <summary>
    ''' Appends a backslash unless the path is empty or already ends with one: C:\Data becomes
    ''' C:\Data\, and an empty path stays empty.
    ''' </summary>
    Public Function SlashAdd(ByVal ps) As String
        Dim xS As String = ps
        If ps <> "" Then
            If Right(ps, 1) <> "\" Then
                xS = xS & "\"
            End If
        End If
        Return xS
    End Function
#Region "Utilfunctions"
    ''' <summary>
    ''' Flattens a field value for one-line output. CRLF pairs, then lone CR, lone LF, tab and pipe
    ''' are replaced by their module replacement strings, and values longer than MaxFldSize are cut.
    ''' Example with the default spaces: a, CRLF, b|c becomes "a b c".
    ''' </summary>
    Public Function ReplaceSpecChars(ByVal pS As String, Optional ByRef pOutReason As String = "") As String
        Dim iL As Integer = 0
        ' CRLF is replaced before lone CR and LF, so a pair becomes one NLReplace instead of a
        ' CRReplace followed by an LFReplace.
        Dim xRS As String = Replace(Replace(Replace(Replace(Replace(pS, vbCrLf, NLReplace), vbCr, CRReplace), vbLf, LFReplace), vbTab, TABReplace), "|", PIPReplace)
        ' A truncated value keeps its first MaxFldSize characters and gains a marker naming the
        ' limit and assembly, so the result is longer than MaxFldSize; pOutReason records the
        ' original length. Example: 1200 characters with the default 1000 keeps 1000 characters
        ' plus the marker.
        If MaxFldSize > 0 And Len(xRS) > MaxFldSize Then
            iL = iL : pOutReason = "Max Field size hit len = " & Len(xRS) & " TRUNCATING"
            xRS = Left(xRS, MaxFldSize) & " ***** & len > " & MaxFldSize & " chars TRUNCATED to " & MaxFldSize & " chars by " & My.Application.Info.AssemblyName
        End If

        Return xRS
    End Function
#End Region
    Public ProductID As String = ""
    Public ProdTable As String = ""

    Public ProductProgramStruct As XmlRpcStruct = Nothing 'Structure Collection for each Product Program
    Public ProductQuery As New XmlRpcStruct() 'so can reuse query
    Public ProgramQuery As New XmlRpcStruct() 'so can reuse query
    Public InvoicePageCnt As Integer = 0 'So can reset on each file
    Public ThePayingList As String = ""
    Public ThePayAmtList As String = ""

    ''' <summary>
    ''' Pages through pTable with pQuery, pPerCall rows per request, until a page comes back empty,
    ''' and returns the rows as an array of XmlRpcStruct. When no row comes back, the result has one
    ''' element that is Nothing, so callers test element 0. With pDoInvoicePayments it also fetches
    ''' invoice payments into InvoicePaymentRetStructAR. With pDoPaymentLookupFromInvoicePayments it
    ''' first turns an InvoiceId filter into an Id filter.
    ''' </summary>
    Public Function GetPaymentsFromIS(ByVal pQuery As XmlRpcStruct _
                                      , ByVal pRetFldsAR() As String _
                                      , Optional ByVal pTable As String = "Payment" _
                                      , Optional ByVal pPerCall As Integer = 1000 _
                                      , Optional ByRef pOutInPage As Integer = 0 _
                                      , Optional ByVal pNew As Boolean = True _
                                      , Optional ByVal pDoInvoicePayments As Boolean = True _
                                      , Optional ByVal pDoPaymentLookupFromInvoicePayments As Boolean = False _
                                      , Optional ByRef pOutReason As String = "") As Array

        Dim ICnt As Integer = 0

        Dim OrderDetailRecs As XmlRpcStruct
        Dim MyObjAsArray As Object
        Dim QueryRetAR As Array
        Dim xq() As String
        Dim PaymentIdsAR As String()
        Dim PaymentObjAr As XmlRpcStruct()
        Dim ReadThisPaymentIdAllTheWayThru As String = ""
        Dim ReadThisInvoiceAllTheWayThru As String = ""
        Dim xJunk As String = ""
        Dim xC As Boolean
        Dim x As Integer
        Dim xCallCnt As Integer

        MyObjAsArray = Nothing : xC = False
        xCallCnt = 0 : x = 0
        On Error GoTo L1
        ' A fresh run is triggered by pNew, by a zero page, or when InvoiceObjListOf has not been
        ' created yet (only GetInvoicesFromIS creates it); a fresh run restarts at page 0 and is
        ' passed on to the invoice-payment fetch.
        Dim xNewDoingInvoicePayments As Boolean = pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing

        Dim InvoiceIdFilter As String = ""
        ' The InvoiceId filter is swapped for the payment id found in the InvoicePayment rows.
        ' XmlRpcStruct is a reference type, so clearing pQuery also changes the caller's query
        ' object. If no payment id is found, the original InvoiceId query is kept.
        If pDoPaymentLookupFromInvoicePayments Then
            If pQuery IsNot Nothing AndAlso pQuery.Count > 0 Then
                InvoiceIdFilter = pQuery("InvoiceId")
                If InvoiceIdFilter <> "" Then
                    ReadThisPaymentIdAllTheWayThru = GetPaymentIdFromInvoicePayments(InvoiceIdFilter, pOutReason)
                    If ReadThisPaymentIdAllTheWayThru <> "" Then
                        pQuery.Clear()
                        pQuery.Add("Id", ReadThisPaymentIdAllTheWayThru)
                    Else
                        Call fnDebug("Get Payment From IS - Getting Payment ID from Invoice Payments - blank PaymentId invoiceId=" & InvoiceIdFilter)
                    End If
                Else
                    ICnt = ICnt 'test stub
                End If

            End If
        End If

        If xNewDoingInvoicePayments Then
            pOutInPage = 0
        End If

        ' Parallel buffers start with pPerCall + 1 slots and grow by pPerCall; x is the next free
        ' index in all three.
        ReDim PaymentIdsAR(pPerCall), xq(pPerCall), PaymentObjAr(pPerCall)
        Do
            xC = False
            ThrottlingB4("GetPaymentsFromIS0" & pPerCall & "_2")
            ' pOutInPage is a zero-based page number; because it is ByRef, the caller receives the
            ' index of the first empty page.
            QueryRetAR = TheInterface.Query(APIKey, pTable, pPerCall, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()

            ICnt = -3
            If QueryRetAR IsNot Nothing Then ICnt = QueryRetAR.Length
            xJunk = "None"
            If pQuery IsNot Nothing Then
                If pQuery("PayDate") IsNot Nothing Then xJunk = pQuery("PayDate").ToString
                xJunk = "PayDate=" & xJunk
            End If

            Call fnDebug("Get Payment From IS count=0 " & xJunk)

            ' Only a Nothing or empty page ends paging, so one extra request is always made after
            ' the last rows.
            If QueryRetAR Is Nothing OrElse QueryRetAR.Length = 0 Then Exit Do
            ICnt = QueryRetAR.Length
            Call fnDebug("Get Payments from IS Loop " & pOutInPage & " " & x & " returned=" & ICnt & " query=" & xJunk)

            For Each OrderDetailRecs In QueryRetAR
                ' Grows all three buffers together once x reaches the last slot.
                If (x >= PaymentObjAr.Length - 1) Then
                    ReDim Preserve PaymentObjAr(x + pPerCall), PaymentIdsAR(x + pPerCall), xq(x + pPerCall)
                End If
                WhereAt = ("GPFI, MyOAR ")
                PaymentObjAr(x) = OrderDetailRecs

                xJunk = OrderDetailRecs("Id") : If xJunk = "72236" Then ICnt = ICnt
                WhereAt = ("GPFI, MyPaymentIdsAR ")
                PaymentIdsAR(x) = xJunk

                WhereAt = ("GPFI, MyInvoiceIdsAR ")
                ReadThisInvoiceAllTheWayThru = OrderDetailRecs("InvoiceId")
                ' An InvoiceId containing a comma is replaced by the invoice id from the filter,
                ' which is an empty string when no lookup was done.
                If ReadThisInvoiceAllTheWayThru <> "" AndAlso ReadThisInvoiceAllTheWayThru.Contains(",") Then
                    xq(x) = InvoiceIdFilter
                Else
                    xq(x) = OrderDetailRecs("InvoiceId")
                End If
                If xJunk = "30406" Then ICnt = ICnt
                xJunk = OrderDetailRecs("Synced")   'in case doing paying
                If xJunk = "True" Then ICnt = ICnt

                x = x + 1
            Next
            pOutInPage = pOutInPage + 1
        Loop
        ' With no rows, x is forced to 1, so the trimmed result is a single Nothing element rather
        ' than an empty array.
        If x = 0 Then x = 1

        ' Trims the buffers to exactly x elements.
        ReDim Preserve PaymentObjAr(x - 1), PaymentIdsAR(x - 1), xq(x - 1)
        MyObjAsArray = PaymentObjAr
        OrderDetailRecs = Nothing : xJunk = " Nothing "
        If MyObjAsArray IsNot Nothing Then
            If pDoInvoicePayments Then
                ' The invoice-payment query carries only PayDate, when one was given, so it
                ' selects by date rather than by the payment rows above; without a PayDate the
                ' query is left empty.
                Dim xQuery As New XmlRpcStruct : xQuery.Clear() : xJunk = pQuery("PayDate")
                If xJunk <> "" Then
                    xQuery.Add("PayDate", xJunk)
                    If xJunk.StartsWith("2014-06-21") Then ICnt = ICnt
                    xJunk = "PayDate=" & xJunk
                End If
                Call fnDebug("Get Payments From IS Now doing Invoice Payments query=" & xJunk)
                ' The result replaces InvoicePaymentRetStructAR, which GetInvoicePaymentsFromArray
                ' reads later.
                InvoicePaymentRetStructAR = GetInvoicePaymentsFromIS(xQuery, FormMain.InvoicePaymentRetFldsAR, "InvoicePayment", , , xNewDoingInvoicePayments, pOutReason) 'For each Load HUGE BUT CAN repeat Some have less than thousand repeat on each call
                ' Element 0 is tested because an empty fetch comes back as one Nothing element.
                If InvoicePaymentRetStructAR IsNot Nothing AndAlso InvoicePaymentRetStructAR.Length > 0 AndAlso InvoicePaymentRetStructAR(0) IsNot Nothing Then
                    For ICnt = 0 To PaymentIdsAR.Length - 1
                        xJunk = PaymentIdsAR(ICnt)
                        For Each MyIPRS As XmlRpcStruct In InvoicePaymentRetStructAR
                            If MyIPRS Is Nothing Then
                                CommonStub.Msg = "Invoice Payment Structure is not nothing and a length but the contents is nothing "
                                TheStatusWriteMsg = TheStatusWriteMsg & "4," & CommonStub.Msg
                                Continue For
                            End If
                            ReadThisPaymentIdAllTheWayThru = MyIPRS("PaymentId") : If ReadThisPaymentIdAllTheWayThru = "31777" Then ICnt = ICnt
                            If xJunk = ReadThisPaymentIdAllTheWayThru Then PaymentIdsAR(ICnt) = "~" & PaymentIdsAR(ICnt) : Exit For
                        Next
                    Next
                    ReadThisPaymentIdAllTheWayThru = "" : ICnt = ICnt 'test stub
                Else
                    ICnt = ICnt : xJunk = "" : pOutReason = pOutReason & " Is nothing or empty " & xJunk
                End If
            End If
            xJunk = MyObjAsArray.length
        End If
        Call fnDebug("Get Payments from IS Exit len=" & xJunk)
        Return MyObjAsArray
L1:
        Ern = Err.Number : Erd = Err.Description : ICnt = ICnt
        ' ThrottleErr sleeps and returns True for the service's throttling fault, and Resume
        ' reruns the failing statement; any other error is logged, written with status 24, and
        ' followed by CloseEnd.
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Get Payments from IS Err=" & Ern & " " & Erd & " MyObj Len=" & ICnt & " MyRetCnt=" & x & " myCnt Of Calls=" & xCallCnt
        ' In testing the debugger stops and Resume retries the same statement.
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("24," & Msg) : CloseEnd()
    End Function

    ''' <summary>
    ''' Searches the cached InvoicePaymentRetStructAR without a remote call. With only pInvoiceId it
    ''' returns the first row for that invoice. With pPaymentId it returns every row for that
    ''' payment and fills pOutInvoiceIdsAR and pOutPayAmtsAR with each row's InvoiceId and Amt at
    ''' matching indexes. Example: rows for invoices 10 and 11 with amounts 5 and 7 give ids 10, 11,
    ''' amounts 5, 7 and two structs. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetInvoicePaymentsFromArray(ByVal pInvoiceId As String _
                                               , Optional ByVal pPaymentId As String = "" _
                                               , Optional ByRef pOutInvoiceIdsAR() As String = Nothing _
                                               , Optional ByRef pOutPayAmtsAR() As String = Nothing _
                                               , Optional ByRef pOutReason As String = "") As Object

        Dim xCnt As Integer = 0

        Dim MyObjAsArray As XmlRpcStruct()

        Dim ReadThisPaymentIdAllTheWayThru As String
        Dim ReadThisInvoiceIdAllTheWayThru As String
        Dim xRetCnt As Integer
        Dim x As Integer
        Dim xC As Integer
        Dim xS As String = ""

        MyObjAsArray = Nothing
        ReadThisPaymentIdAllTheWayThru = "" : ReadThisInvoiceIdAllTheWayThru = "" : xRetCnt = 0
        On Error GoTo L1
        ' The out arrays are replaced with 21 empty slots, so their incoming contents are lost;
        ' they keep that size when nothing matches or the invoice id is rejected.
        ReDim pOutInvoiceIdsAR(xRetCnt + 20) : ReDim pOutPayAmtsAR(xRetCnt + 20)

        ' Val gives 0 for a non-numeric id, so the invoice id must be a positive number even when
        ' matching by payment.
        If Val(pInvoiceId) <= 0 Then
            pOutReason = "Invalid Id " & pInvoiceId
        Else
            If pPaymentId = "31080" Then xCnt = xCnt
            xC = 0 : x = 0
            If InvoicePaymentRetStructAR IsNot Nothing Then
                For xC = 0 To InvoicePaymentRetStructAR.Length - 1
                    ReadThisInvoiceIdAllTheWayThru = InvoicePaymentRetStructAR(xC)("InvoiceId")
                    ReadThisPaymentIdAllTheWayThru = InvoicePaymentRetStructAR(xC)("PaymentId")
                    ' Invoice mode stops at the first match, so only one row is returned even when
                    ' the invoice has several payments.
                    If pInvoiceId <> "" AndAlso pPaymentId = "" Then
                        If ReadThisInvoiceIdAllTheWayThru = pInvoiceId Then
                            pOutInvoiceIdsAR(0) = pInvoiceId
                            pOutPayAmtsAR(0) = InvoicePaymentRetStructAR(xC)("Amt")
                            MyObjAsArray = New XmlRpcStruct() {InvoicePaymentRetStructAR(xC)}
                            xRetCnt = xRetCnt + 1

                            Exit For
                        Else
                            Continue For
                        End If
                    End If

                    ' Payment mode grows the out arrays and the result together by 20 slots, so
                    ' index xRetCnt is valid in all three.
                    If pPaymentId <> "" AndAlso pPaymentId = ReadThisPaymentIdAllTheWayThru Then
                        If MyObjAsArray Is Nothing Then ReDim MyObjAsArray(20)
                        If xRetCnt >= MyObjAsArray.Length Then
                            ReDim Preserve MyObjAsArray(xRetCnt + 20), pOutInvoiceIdsAR(xRetCnt + 20), pOutPayAmtsAR(xRetCnt + 20)
                        End If
                        pOutInvoiceIdsAR(xRetCnt) = InvoicePaymentRetStructAR(xC)("InvoiceId")
                        pOutPayAmtsAR(xRetCnt) = InvoicePaymentRetStructAR(xC)("Amt")
                        If Val(pOutPayAmtsAR(xRetCnt)) <= 0 Then xCnt = xCnt
                        MyObjAsArray(xRetCnt) = InvoicePaymentRetStructAR(xC)
                        If MyObjAsArray(xRetCnt) Is Nothing Then xCnt = xCnt
                        xRetCnt = xRetCnt + 1
                    End If
                Next
            Else
                pOutReason = "Ret Struct is nothing "
            End If
            ' Trims to xRetCnt elements, whose upper bound is xRetCnt - 1.
            xCnt = xRetCnt - 1
            If MyObjAsArray Is Nothing Then
                xCnt = xCnt : pOutReason = "Get Invoice Payments from Array - Funrc is nothing " & pOutReason
            Else
                ReDim Preserve MyObjAsArray(xCnt)
                ReDim Preserve pOutInvoiceIdsAR(xCnt), pOutPayAmtsAR(xCnt)
            End If
        End If
        xS = ""
        Call fnDebug("Get Invoice Payments from Array Exit " & xS & " " & pOutReason & " Cnt=" & xRetCnt & " " & Join(pOutInvoiceIdsAR, " ") & " InvoiceId=" & pInvoiceId & " PaymentId=" & pPaymentId)
        If MyTesting Then
            If MyObjAsArray IsNot Nothing Then
                For xCnt = 0 To MyObjAsArray.Length - 1
                    If MyObjAsArray(xCnt) Is Nothing Then
                        xCnt = xCnt
                    End If
                Next
            End If
        End If
        Return MyObjAsArray
L1:
        ' No throttle retry here because the function makes no remote call; errors are written
        ' with status 24 and followed by CloseEnd.
        Ern = Err.Number : Erd = Err.Description : xCnt = xCnt
        Msg = "Get Invoice Payment From Array Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("24," & Msg) : CloseEnd()

    End Function
    ''' <summary>
    ''' Fetches every InvoicePayment row for one invoice, starting from page 0, and returns the
    ''' PaymentId of the last row read, or an empty string when there is none. pOutReason is cleared
    ''' on entry and then passed on to the fetch.
    ''' </summary>
    Public Function GetPaymentIdFromInvoicePayments(ByVal pInvoiceId As String _
                                                    , Optional ByRef pOutReason As String = "") As String
        Dim xSkip As Boolean
        Dim xCnt As Integer = 0

        Dim MyObjAsArray As Object
        Dim xS As String = ""
        Dim xQuery As XmlRpcStruct
        Dim MyObjAsArr As Object
        Dim xPaymentId As String = ""

        pOutReason = ""
        On Error GoTo L1
        xQuery = New XmlRpcStruct()
        If Not xSkip Then
            xQuery.Add("InvoiceId", pInvoiceId)
            MyObjAsArray = Nothing : MyObjAsArr = Nothing
            ' pNew True resets paging, so the lookup starts at page 0 whatever state earlier
            ' fetches left.
            MyObjAsArr = GetInvoicePaymentsFromIS(xQuery, FormMain.InvoicePaymentRetFldsAR, "InvoicePayment", , , True, pOutReason) 'For each Load HUGE BUT CAN repeat Some have less than thousand repeat on each call
            Dim xPaymentRecord As XmlRpcStruct = Nothing
            If MyObjAsArr IsNot Nothing AndAlso MyObjAsArr.Length > 0 Then
                ' Element 0 being Nothing is how GetInvoicePaymentsFromIS signals that no rows
                ' came back.
                If MyObjAsArr(0) IsNot Nothing Then
                    ' Each row overwrites xPaymentId, so when an invoice has several payments, the
                    ' last row read wins.
                    For Each xPaymentRecord In MyObjAsArr
                        xPaymentId = xPaymentRecord("PaymentId")
                    Next
                End If
            End If
            If MyObjAsArr IsNot Nothing AndAlso MyObjAsArr.Length > 0 Then
                If MyObjAsArr(0) Is Nothing Then
                    Call fnDebug("Getting nothing in the Invoide Payments for InvoiceId=" & pInvoiceId)
                End If
            End If
        Else
            xCnt = xCnt
        End If

        Call fnDebug("Get PaymentId From Invoice Payments Exit " & xPaymentId & " reason=" & pOutReason & " InvoiceIds=" & pInvoiceId)
        Return xPaymentId
L1:
        Ern = Err.Number : Erd = Err.Description : xCnt = xCnt

        Msg = "Get PaymentId From Invoice Payments y Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("24," & Msg) : CloseEnd()
    End Function
    ''' <summary>
    ''' Pages through the InvoicePayment table until a page comes back empty and returns the
    ''' non-Nothing rows in order as an object array; with no rows it returns one Nothing element,
    ''' which callers check for.
    ''' </summary>
    Public Function GetInvoicePaymentsFromIS(ByVal pQuery As XmlRpcStruct _
                                      , ByVal pRetFldsAR() As String _
                                      , Optional ByVal pTable As String = "InvoicePayment" _
                                      , Optional ByVal pPerCall As Integer = 1000 _
                                      , Optional ByRef pOutInPage As Integer = 0 _
                                      , Optional ByVal pNew As Boolean = True _
                                      , Optional ByRef pOutReason As String = "") As Array

        Dim ICnt As Integer = 0

        Dim MyObjAsArray As Object
        Dim QueryRetAR As Array
        Dim xE As Boolean
        Dim xCallCnt As Integer
        Dim PaymentIdsAR As String()
        Dim PaymentObjAr() As Object
        Dim x As Integer
        Dim ReadThisPaymentIdAllTheWayThru As String = ""

        MyObjAsArray = Nothing : xE = False : PaymentIdsAR = Nothing
        xCallCnt = 0 : PaymentObjAr = Nothing : x = 0
        On Error GoTo L1

        If pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing Then
            pOutInPage = 0
        End If

        Do
            xE = False
            ThrottlingB4("GetInvoices0" & pPerCall & "_A ")
            QueryRetAR = TheInterface.Query(APIKey, pTable, pPerCall, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()
            ICnt = -3 : If QueryRetAR IsNot Nothing Then ICnt = QueryRetAR.Length
            If QueryRetAR Is Nothing OrElse QueryRetAR.Length = 0 Then Exit Do
            ICnt = QueryRetAR.Length
            Call fnDebug("Get InvoicePayments from IS Loop " & pOutInPage & " " & x & " returned=" & ICnt)

            ' The buffer is created on the first non-empty page and grown by pPerCall once x
            ' reaches its last slot; this check runs once per page.
            If PaymentObjAr Is Nothing Then
                ReDim PaymentObjAr(pPerCall)
            ElseIf x >= PaymentObjAr.Length - 1 Then
                ReDim Preserve PaymentObjAr(x + pPerCall)
            End If
            For Each OrderDetailRec As XmlRpcStruct In QueryRetAR
                ' Nothing rows are skipped and take no slot.
                If OrderDetailRec Is Nothing Then
                    ICnt = ICnt
                    Continue For
                End If
                PaymentObjAr(x) = OrderDetailRec
                ReadThisPaymentIdAllTheWayThru = OrderDetailRec("Id") : If ReadThisPaymentIdAllTheWayThru = "30406" Then ICnt = ICnt
                x = x + 1
            Next

            pOutInPage = pOutInPage + 1
        Loop
        If PaymentObjAr Is Nothing OrElse PaymentObjAr.Length = 0 Then ICnt = ICnt
        If x = 0 Then x = 1
        ' Trims to x elements; x was raised to 1 when nothing was read.
        ReDim Preserve PaymentObjAr(x - 1)
        MyObjAsArray = PaymentObjAr
        Call fnDebug("Get InvoicePayments from IS Exit len=" & MyObjAsArray.length)
        If MyTesting Then
            If MyObjAsArray IsNot Nothing Then
                For ICnt = 0 To MyObjAsArray.Length - 1
                    If MyObjAsArray(ICnt) Is Nothing Then
                        ICnt = ICnt
                    End If
                Next
            End If
        End If

        Return MyObjAsArray
L1:
        Ern = Err.Number : Erd = Err.Description
        ' Throttle faults sleep and retry the failing statement; other errors are logged with
        ' status 24 and followed by CloseEnd.
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        ICnt = -1 : If QueryRetAR IsNot Nothing Then ICnt = QueryRetAR.Length
        Msg = "Get InvoicePayments from IS Err=" & Ern & " " & Erd & " MyObj Len=" & ICnt & " MyRetCnt=" & x & " myCnt Of Calls=" & xCallCnt
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("24," & Msg) : CloseEnd()
    End Function
    ''' <summary>
    ''' Pages through the Invoice table and returns all rows. Unlike the payment fetches, an empty
    ''' result is a zero-length array, because x stays 0 and ReDim Preserve to -1 leaves no
    ''' elements.
    ''' </summary>
    Public Function GetInvoicesFromIS(ByVal pQuery As XmlRpcStruct _
                                                   , ByVal pRetFldsAR() As String _
                                                   , Optional ByVal pTable As String = "Invoice" _
                                                   , Optional ByVal pPerCall As Integer = 1000 _
                                                   , Optional ByRef pOutInPage As Integer = 0 _
                                                   , Optional ByVal pNew As Boolean = True _
                                                   , Optional ByRef pOutReason As String = "") As Array
        Static TestingFlagged As Boolean
        Dim ICnt As Integer = 0

        Dim InvoiceRecs As XmlRpcStruct
        Dim MyObjAsArray As Array
        Dim xq() As Object
        Dim MyInvoiceArrayTemp As Object
        Dim x As Integer
        Dim InvoiceIdsAR() As String = Nothing

        On Error GoTo L0
        If MyTesting Then
            If Not TestingFlagged Then
                TestingFlagged = True
            End If
        End If
        ' A fresh run replaces InvoiceObjListOf with a new empty list. Once it exists, the other
        ' loaders no longer reset their page for that reason alone.
        If pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing Then
            InvoiceObjListOf = New List(Of Object)
            pOutInPage = 0
        End If

        x = 0
        ReDim xq(pPerCall)
        Do While True
            Dim DoPageAgain As Boolean = False
            ' Grows xq by pPerCall before a request once x has reached the last slot.
            If x >= xq.Length - 1 Then
                ReDim Preserve xq(x + pPerCall)
            End If

            ThrottlingB4("GetPaymentsFromIS0" & pPerCall & "_D")
            MyInvoiceArrayTemp = TheInterface.Query(APIKey, pTable, pPerCall, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()
            ' Paging stops on a Nothing or empty page.
            If MyInvoiceArrayTemp Is Nothing Then Exit Do
            If MyInvoiceArrayTemp.Length = 0 Then Exit Do
            ICnt = MyInvoiceArrayTemp.Length
            Call fnDebug("Get Invoices from IS Loop " & pOutInPage & " " & x & " returned=" & ICnt)

            For Each InvoiceRecs In MyInvoiceArrayTemp
                xq(x) = InvoiceRecs
                x = x + 1
            Next
            pOutInPage = pOutInPage + 1
        Loop

        ReDim Preserve xq(x - 1)
        MyObjAsArray = xq

        Call fnDebug("Get Invoices from IS Exit len=" & MyObjAsArray.Length)

        Return MyObjAsArray
L0:
        Ern = Err.Number : Erd = Err.Description
        ' Throttle faults retry; any other error is written with status 20 and followed by
        ' CloseEnd.
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Get Invoices From IS err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("20," & Msg) : CloseEnd()
    End Function

    ''' <summary>
    ''' Sets the remote sync flag of one Invoice or Payment record to pSynced and returns True,
    ''' putting the response header values, each preceded by a tab, in pOutReason. Any other pTable
    ''' value makes no remote call but still returns True. A RecordNotFound fault with number 5
    ''' returns False with reason Record Not Found, and other non-throttle errors also return False.
    ''' </summary>
    Public Function DoSynced(ByVal pTable As String, ByVal pTransID As String, Optional ByVal pSynced As Boolean = True, Optional ByRef pOutReason As String = "") As Boolean
        Dim ICnt As Int16 = 0
        Dim ICntA As Int16 = 0
        Dim xCnt As Integer
        Dim xRetInfo As String
        Dim xErrToTest As Boolean
        Dim PostDLDataLen As Integer
        Dim xPayRetAny As Object
        Dim xStr As String = ""
        Dim xJunk As String = ""
        Dim xS As String = ""

        xPayRetAny = Nothing : xCnt = 0 : PostDLDataLen = 0 : xRetInfo = ""
        On Error GoTo L0
        Call fnDebug("Do Synced " & pTable & " " & pTransID)
        ThrottlingB4("DoSync" & pTable & "00001_A ")

        If pTable = "Invoice" Then
            Call fnDebug("Do SYnced Invoice " & pTransID & " " & pSynced)
            xPayRetAny = TheInterface.SetInvoiceSyncStatus(APIKey, pTransID, pSynced)
            ThrottlingAfter()
        ElseIf pTable = "Payment" Then
            Call fnDebug("Do SYnced Payment " & pTransID & " " & pSynced)
            xPayRetAny = (TheInterface.SetPaymentSyncStatus(APIKey, pTransID, pSynced))
        End If
        ThrottlingAfter()

        ' Joins the header values of the latest response into pOutReason for the debug log and the
        ' caller.
        ICnt = TheInterface.ResponseHeaders.Count
        xJunk = ""
        For ICntA = 0 To TheInterface.ResponseHeaders.Count - 1
            xJunk = xJunk & vbTab & TheInterface.ResponseHeaders(ICntA).ToString
        Next
        pOutReason = xJunk
        Call fnDebug("Do SYnced return " & pTransID & " " & xJunk)

        Return True
L0:
        Ern = Err.Number : Erd = Err.Description
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Do Get Synced Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        xErrToTest = True
        Call fnDebug("Do Synced ErrX=" & Msg)
        ' Reached only after the throttle check: an unknown id is reported as False with a fixed
        ' reason instead of ending the run.
        If Ern = 5 And InStr(Erd, "RecordNotFound") > 0 Then
            pOutReason = "Record Not Found"
            Return False
        End If
        If MyTesting Then
            Stop : Resume
            If Not (Ern = 5) And InStr(Erd, "InvalidKey") = 0 Then
                Resume
            End If
        End If
        Return False
    End Function

#Region "Product categories"
    Public ProductCategoryDisplayNameAR() As String
    Public ProductCategoryIDAR() As Integer
    Public ProductCategoryParentIDAR() As Integer

    Public LoadProductCategoriesBol As Boolean

    Public ProductCategoryAssignIdAR() As Integer
    Public ProductCategoryAssignProductIDAR() As Integer
    Public ProductCategoryAssignCategoryId() As Integer


    Public Const ProductCategoryRetFldsCon As String = "Id,CategoryDisplayName,CategoryOrder,ParentId"
    ''' <summary>
    ''' Comma list split into the array of field names passed to the service.
    ''' </summary>
    Public ProductCategoryRetFldsAR() As String = Split(ProductCategoryRetFldsCon, ",")
    Public Const ProductCategoryAssignRetFldsCon As String = "Id,ProductId,ProductCategoryId"
    Public ProductCategoryAssignRetFldsAR() As String
    Public ProductCategoryAssignAliasRetFldsAR() As String

    ''' <summary>
    ''' Separator GetProductCategoryForItem puts between category names.
    ''' </summary>
    Public CatSepStr As String = ";"
    ''' <summary>
    ''' Result of the last GetProductCategoryForItem call; cleared at the start of each call.
    ''' </summary>
    Public ThisProductCategories As String = ""
    Public LoadJobsBol As Boolean = True
    Public LoadInvoiceItemsBol As Boolean = True


    ''' <summary>
    ''' Loads every product-to-category assignment into three parallel arrays, where index n holds
    ''' one assignment's Id, ProductId and ProductCategoryId; GetProductCategoryForItem searches
    ''' them. Returns True when at least one row was loaded, and the arrays are rebuilt on each
    ''' call.
    ''' </summary>
    Public Function LoadProductCategoryAssignRecs(Optional ByVal pQuery As XmlRpcStruct = Nothing _
                                        , Optional ByVal pRetFldsAR() As String = Nothing _
                                        , Optional ByVal pTable As String = "ProductCategoryAssign" _
                                        , Optional ByVal pPerCall As Integer = 1000 _
                                        , Optional ByRef pOutInPage As Integer = 0 _
                                        , Optional ByVal pNew As Boolean = True _
                                        , Optional ByRef pOutReason As String = "") As Boolean
        Dim IDsAR() As String
        Dim ICnt, r, rMax As Integer : Dim xOutC As Boolean : Dim xQRet As Object : Dim ConRet As XmlRpcStruct : Dim xRetInfo As String = ""
        Dim xRetCnt As Integer
        Dim xq() As Object
        On Error GoTo L0
        IDsAR = Nothing : r = 0 : xRetCnt = 0 : rMax = 0
        ' The default query filters Id with '%', and the default fields come from
        ' ProductCategoryAssignRetFldsAR.
        If pQuery Is Nothing Then pQuery = New XmlRpcStruct() : pQuery.Add("Id", "%")
        If pRetFldsAR Is Nothing Then pRetFldsAR = ProductCategoryAssignRetFldsAR

        If pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing Then
            pOutInPage = 0
        End If
        ReDim xq(pPerCall)

        Do While True
            xOutC = False

            ThrottlingB4("LoadProductCats0" & 1000 & "_1")
            ' Each request asks for 1000 rows whatever pPerCall is, while the buffer grows by
            ' pPerCall.
            xQRet = TheInterface.Query(APIKey, pTable, 1000, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()
            ICnt = -3 : If xQRet IsNot Nothing Then ICnt = xQRet.Length
            If xQRet Is Nothing Then Exit Do
            If xQRet.Length = 0 Then Exit Do
            ICnt = xQRet.Length
            Call fnDebug("et Product Category Assign Rec Loop " & pOutInPage & " " & rMax & " returned=" & ICnt)
            If rMax >= xq.Length - 1 Then
                ReDim Preserve xq(rMax + pPerCall)
            End If
            For Each ConRet In xQRet : xq(rMax) = ConRet : rMax = rMax + 1 : Next
            pOutInPage = pOutInPage + 1
        Loop  'FillRSEnd
        ' Forces one slot when nothing came back, so the arrays below get a valid upper bound.
        If rMax = 0 Then rMax = 1
        ReDim Preserve xq(rMax - 1)
        ICnt = rMax - 1
        ' ReDim without Preserve discards the previous load.
        ReDim ProductCategoryAssignIdAR(ICnt), ProductCategoryAssignProductIDAR(ICnt), ProductCategoryAssignCategoryId(ICnt)
        ICnt = 0 : For Each ConRet In xq
            ProductCategoryAssignIdAR(ICnt) = ConRet("Id") : ProductCategoryAssignProductIDAR(ICnt) = ConRet("ProductId") : ProductCategoryAssignCategoryId(ICnt) = ConRet("ProductCategoryId") : ICnt = ICnt + 1
        Next
        xOutC = (ICnt > 0)
        xRetInfo = "nothing" : If ProductCategoryAssignIdAR IsNot Nothing Then xRetInfo = " " & ProductCategoryAssignIdAR.Length
        Call fnDebug("Get Product Category Assign Rec Exit " & xOutC & " " & pOutReason & " cnt=" & xRetInfo)

        Return xOutC
L0:
        Ern = Err.Number : Erd = Err.Description
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Get Product Category Assign Rec Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        Call fnDebug(Msg)
        ' Number 5 with RecordNotFound returns False with the error text in pOutReason.
        If Ern = 5 AndAlso InStr(Erd, "RecordNotFound") > 0 Then
            pOutReason = "Record Not Found " & Erd
            Return False
        End If
        If MyTesting Then
            Stop : Resume
            If Ern <> 5 AndAlso InStr(Erd, "InvalidKey") = 0 Then
                Resume
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Loads every product category into parallel arrays holding Id, CategoryDisplayName and
    ''' ParentId at the same index; GetProductCategoryForItem maps category ids to names through
    ''' them. Paging, defaults and error handling follow LoadProductCategoryAssignRecs.
    ''' </summary>
    Public Function LoadProductCategoryRecs(Optional ByVal pQuery As XmlRpcStruct = Nothing _
                                    , Optional ByVal pRetFldsAR() As String = Nothing _
                                    , Optional ByVal pTable As String = "ProductCategory" _
                                    , Optional ByVal pPerCall As Integer = 1000 _
                                    , Optional ByRef pOutInPage As Integer = 0 _
                                    , Optional ByVal pNew As Boolean = True _
                                    , Optional ByRef pOutReason As String = "") As Boolean
        Dim IDsAR() As String
        Dim ICnt, r, rMax As Integer : Dim xOutC As Boolean : Dim xQRet As Object : Dim ConRet As XmlRpcStruct : Dim xRetInfo As String = ""
        Dim xRetCnt As Integer
        Dim xq() As Object
        On Error GoTo L0
        IDsAR = Nothing : r = 0 : xRetCnt = 0 : rMax = 0
        If pQuery Is Nothing Then pQuery = New XmlRpcStruct() : pQuery.Add("Id", "%")
        If pRetFldsAR Is Nothing Then pRetFldsAR = ProductCategoryRetFldsAR

        If pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing Then
            pOutInPage = 0
        End If
        ReDim xq(pPerCall)

        Do While True
            xOutC = False

            ThrottlingB4("LoadProductCats0" & 1000 & "_2")
            xQRet = TheInterface.Query(APIKey, pTable, 1000, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()
            ICnt = -3 : If xQRet IsNot Nothing Then ICnt = xQRet.Length
            If xQRet Is Nothing Then Exit Do
            If xQRet.Length = 0 Then Exit Do
            ICnt = xQRet.Length
            Call fnDebug("Load Product Category Recs Loop " & pOutInPage & " " & rMax & " returned=" & ICnt)
            If rMax >= xq.Length - 1 Then
                ReDim Preserve xq(rMax + pPerCall)
            End If
            For Each ConRet In xQRet : xq(rMax) = ConRet : rMax = rMax + 1 : Next
            pOutInPage = pOutInPage + 1
        Loop  'FillRSEnd
        If rMax = 0 Then rMax = 1
        ReDim Preserve xq(rMax - 1)
        ICnt = rMax - 1
        ReDim ProductCategoryIDAR(ICnt), ProductCategoryDisplayNameAR(ICnt), ProductCategoryParentIDAR(ICnt)
        ICnt = 0
        For Each ConRet In xq
            ProductCategoryIDAR(ICnt) = ConRet("Id") : ProductCategoryDisplayNameAR(ICnt) = ConRet("CategoryDisplayName") : ProductCategoryParentIDAR(ICnt) = ConRet("ParentId") : ICnt = ICnt + 1
        Next
        ICnt = ICnt
        xOutC = (ICnt > 0)
        xRetInfo = "nothing" : If ProductCategoryIDAR IsNot Nothing Then xRetInfo = " " & ProductCategoryIDAR.Length
        Call fnDebug("Load Product Category Rec Exit " & xOutC & " " & pOutReason & " cnt=" & xRetInfo)

        Return xOutC
L0:
        Ern = Err.Number : Erd = Err.Description
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Load Product Category Recs Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        ' pOutReason holds the error text for every non-throttle error, not only for
        ' RecordNotFound.
        pOutReason = Msg
        Call fnDebug(Msg)
        If Ern = 5 AndAlso InStr(Erd, "RecordNotFound") > 0 Then
            pOutReason = "Record Not Found " & Erd
            Return False
        End If
        If MyTesting Then
            Stop : Resume
            If Ern <> 5 AndAlso InStr(Erd, "InvalidKey") = 0 Then
                Resume
            End If
        End If
        Return False
    End Function

#End Region 'Category

#Region "Products"
    Public ProductIdAR() As Integer
    Public ProductNameAR() As String
    Public ProductSKUAR() As String
    Public ProductPriceAR() As Double

    ''' <summary>
    ''' Lists appended in step by LoadProductRecs, so index n of each refers to the same product.
    ''' </summary>
    Public ProductRetStructListOf As List(Of XmlRpcStruct)
    Public ProductIdListOf As List(Of String)
    Public ProductsRetFldsAR() As String
    Public ProductsRetFldsAliasAR() As String
    Public ProductCollection As Collection
    Public InvoiceObj As Object
    Public InvoiceItemsObj As Object
    ''' <summary>
    ''' While InvoiceObjListOf is Nothing, every paged loader restarts at page 0; only
    ''' GetInvoicesFromIS creates it.
    ''' </summary>
    Public InvoiceObjListOf As List(Of Object)
    Public InvoiceItemsObjListOf As List(Of Object)

    ''' <summary>
    ''' Loads products, appending each row and its Id to ProductRetStructListOf and ProductIdListOf;
    ''' these lists are created once and never cleared here, so repeated calls add to them.
    ''' ProductIdAR, ProductNameAR, ProductSKUAR and ProductPriceAR are rebuilt as parallel arrays
    ''' for this call's rows. Returns True when at least one row was loaded; other errors are
    ''' written with status 16 and followed by CloseEnd.
    ''' </summary>
    Public Function LoadProductRecs(Optional ByVal pQuery As XmlRpcStruct = Nothing _
                                  , Optional ByVal pRetFldsAR() As String = Nothing _
                                  , Optional ByVal pTable As String = "Product" _
                                  , Optional ByVal pPerCall As Integer = 1000 _
                                  , Optional ByRef pOutInPage As Integer = 0 _
                                  , Optional ByVal pNew As Boolean = True _
                                  , Optional ByRef pOutReason As String = "") As Boolean

        Dim r As Int16 = 0 : Dim rMax As Integer : Dim xOutC As Boolean : Dim xQRet As Object : Dim ConRet, xRetF As XmlRpcStruct : Dim xRetInfo As String = ""
        Dim IDsAR() As String : Dim xRetCnt As Integer : Dim xPrICnt As Integer
        Dim xq() As Object
        On Error GoTo L0
        IDsAR = Nothing : xRetCnt = 0 : xPrICnt = 0 : rMax = 0
        If ProductIdListOf Is Nothing Then ProductIdListOf = New List(Of String)
        If ProductRetStructListOf Is Nothing Then ProductRetStructListOf = New List(Of XmlRpcStruct)

        If pQuery Is Nothing Then pQuery = New XmlRpcStruct() : pQuery.Add("Id", "%")
        If pRetFldsAR Is Nothing Then pRetFldsAR = ProductsRetFldsAR

        If pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing Then
            pOutInPage = 0
        End If
        ReDim xq(pPerCall)

        Do While True
            xOutC = False

            ThrottlingB4("LoadProducts0" & 1000 & "_A ")
            xQRet = TheInterface.Query(APIKey, pTable, 1000, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()
            r = -3 : If xQRet IsNot Nothing Then r = xQRet.Length
            If xQRet Is Nothing Then Exit Do
            If xQRet.Length = 0 Then Exit Do
            r = xQRet.Length
            Call fnDebug("Load Product Recs Loop " & pOutInPage & " " & rMax & " returned=" & r)
            If rMax >= xq.Length - 1 Then
                ReDim Preserve xq(rMax + pPerCall)
            End If

            For Each ConRet In xQRet
                xq(rMax) = ConRet
                ' ToString keeps the id list as strings, while ProductIdAR holds integers.
                ProductRetStructListOf.Add(ConRet) : ProductIdListOf.Add(ConRet("Id").ToString)
                rMax = rMax + 1
            Next
            pOutInPage = pOutInPage + 1
        Loop  'FillRSEnd
        If rMax = 0 Then rMax = 1
        ReDim Preserve xq(rMax - 1) : r = rMax - 1
        ReDim ProductIdAR(r), ProductSKUAR(r), ProductPriceAR(r), ProductNameAR(r)
        r = 0
        For Each xRetF In xq
            ' Skips the Nothing slot left when no rows came back, so the empty case returns False.
            If xRetF Is Nothing Then Continue For
            ' Val reads the leading number of ProductPrice, so 12.50 gives 12.5 and text without a
            ' leading number gives 0.
            ProductIdAR(r) = xRetF("Id") : ProductNameAR(r) = xRetF("ProductName") : ProductSKUAR(r) = xRetF("Sku") : ProductPriceAR(r) = Val(xRetF("ProductPrice")) : r = r + 1
        Next
        r = r : xOutC = (r > 0)
        xRetInfo = "nothing" : If ProductIdAR IsNot Nothing Then xRetInfo = " " & ProductIdAR.Length
        Call fnDebug("Load Product Recs Exit " & xOutC & " " & pOutReason & " cnt=" & xRetInfo)

        Return xOutC
L0:
        Ern = Err.Number : Erd = Err.Description
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Load Product Recs Exit Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("16," & Msg) : CloseEnd()
    End Function

#End Region 'Products

#Region "Credit Card"

    Public CreditCardRetStructListOf As List(Of XmlRpcStruct)
    Public CreditCardIdListOf As List(Of String)
    Public CreditCardContactIdListOf As List(Of String)

    ''' <summary>
    ''' Loads credit-card rows into three lists kept aligned by index: the struct, its Id and its
    ''' ContactId. The lists persist across calls, so True means they hold entries, possibly from an
    ''' earlier call.
    ''' </summary>
    Public Function LoadCreditCardRecs(Optional ByVal pQuery As XmlRpcStruct = Nothing _
                                  , Optional ByVal pRetFldsAR() As String = Nothing _
                                  , Optional ByVal pTable As String = "CreditCard" _
                                  , Optional ByVal pPerCall As Integer = 1000 _
                                  , Optional ByRef pOutInPage As Integer = 0 _
                                  , Optional ByVal pNew As Boolean = True _
                                  , Optional ByRef pOutReason As String = "") As Boolean

        Dim r As Int16 = 0 : Dim rMax As Integer : Dim xOutC As Boolean : Dim xQRet As Object : Dim ConRet As XmlRpcStruct : Dim xRetInfo As String = ""
        Dim IDsAR() As String : Dim xRetCnt As Integer : Dim xPrICnt As Integer
        Dim xq() As Object
        On Error GoTo L0
        IDsAR = Nothing : xRetCnt = 0 : xPrICnt = 0 : rMax = 0
        If CreditCardIdListOf Is Nothing Then CreditCardIdListOf = New List(Of String)
        If CreditCardRetStructListOf Is Nothing Then CreditCardRetStructListOf = New List(Of XmlRpcStruct)
        If CreditCardContactIdListOf Is Nothing Then CreditCardContactIdListOf = New List(Of String)

        If pQuery Is Nothing Then pQuery = New XmlRpcStruct() : pQuery.Add("Id", "%")
        If pRetFldsAR Is Nothing Then pRetFldsAR = CreditCardRetFldsAR
        If pNew OrElse pOutInPage = 0 OrElse InvoiceObjListOf Is Nothing Then
            pOutInPage = 0
        End If
        ReDim xq(pPerCall)

        Do While True
            xOutC = False

            ThrottlingB4("LoadCreditCards0" & 1000 & "_A ")
            xQRet = TheInterface.Query(APIKey, pTable, 1000, pOutInPage, pQuery, pRetFldsAR) : ThrottlingAfter()
            r = -3 : If xQRet IsNot Nothing Then r = xQRet.Length
            If xQRet Is Nothing Then Exit Do
            If xQRet.Length = 0 Then Exit Do
            r = xQRet.Length
            Call fnDebug("Load CreditCard Recs Loop " & pOutInPage & " " & rMax & " returned=" & r)
            If rMax >= xq.Length - 1 Then
                ReDim Preserve xq(rMax + pPerCall)
            End If
            For Each ConRet In xQRet
                xq(rMax) = ConRet
                CreditCardRetStructListOf.Add(ConRet) : CreditCardIdListOf.Add(ConRet("Id").ToString) : CreditCardContactIdListOf.Add(ConRet("ContactId").ToString)
                rMax = rMax + 1
            Next
            pOutInPage = pOutInPage + 1
        Loop  'FillRSEnd
        If rMax = 0 Then rMax = 1
        ReDim Preserve xq(rMax - 1) : r = rMax - 1
        If CreditCardRetStructListOf IsNot Nothing AndAlso CreditCardRetStructListOf.Count > 0 Then
            xOutC = True
        Else
            xOutC = False
        End If
        xRetInfo = "nothing" : If CreditCardRetStructListOf IsNot Nothing Then xRetInfo = " " & CreditCardRetStructListOf.Count
        Call fnDebug("Load CreditCard Recs Exit " & xOutC & " " & pOutReason & " cnt=" & xRetInfo)

        Return xOutC
L0:
        Ern = Err.Number : Erd = Err.Description
        If ThrottleErr(Ern, Erd, pOutReason) Then  'Always run you will be thrrown
            Resume
        End If
        Msg = "Load CreditCard Recs Exit Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("16," & Msg) : CloseEnd()
    End Function

#End Region 'CreditCard

    ''' <summary>
    ''' Builds ThisProductCategories from the display names of every category assigned to the
    ''' product, joined with CatSepStr, and returns True. It needs LoadProductCategoriesBol set and
    ''' both category loads done; otherwise it returns False with reason Not Loaded. Example:
    ''' product 7 assigned to categories 3 and 5, named Tea and Gifts, gives Tea;Gifts.
    ''' </summary>
    Public Function GetProductCategoryForItem(ByVal pProductId As String _
                                                    , Optional ByRef pOutReason As String = "") As Boolean
        Dim xOutC As Boolean
        Dim xTotLen As Integer
        Dim xOutI As Integer = 0
        Dim xCatId As Integer = 0
        Dim xProdCatNdx As Integer = 0
        Dim ProductCategoryOutNameAR() As String
        Dim xProd As Integer
        Dim ProductCategorysOutName As String = ""
        Dim xName As String = ""
        Dim xRealName As String = ""

        On Error GoTo L0
        ' Val turns a non-numeric id into 0.
        xProd = Val(pProductId)

        Dim xCnt As Integer = 0
        pOutReason = "" : ThisProductCategories = ""
        If Not LoadProductCategoriesBol Then
            pOutReason = "Not Loaded"
        Else
            ReDim ProductCategoryOutNameAR(5)
            While xCnt >= 0 AndAlso xCnt < ProductCategoryAssignProductIDAR.Length
                ' Looks for the next assignment of this product from index xCnt onward; xCnt moves
                ' past each hit, so each assignment is visited once, in array order.
                xOutI = Array.IndexOf(Of Integer)(ProductCategoryAssignProductIDAR, xProd, xCnt)
                If xOutI < 0 Then
                    Exit While 'since next program should not be found
                End If
                xCatId = ProductCategoryAssignCategoryId(xOutI)

                xProdCatNdx = Array.IndexOf(Of Integer)(ProductCategoryIDAR, xCatId)
                If xProdCatNdx < 0 Then
                    xCnt = xOutI + 1 : Continue While 'category not in list, go on to the next assignment
                End If
                ' The name buffer starts at 6 slots and grows by 5.
                If xTotLen >= ProductCategoryOutNameAR.Length Then
                    ReDim Preserve ProductCategoryOutNameAR(xTotLen + 5)
                End If

                ProductCategoryOutNameAR(xTotLen) = ProductCategoryDisplayNameAR(xProdCatNdx)
                xTotLen = xTotLen + 1
                xCnt = xOutI + 1 : If xCnt > ProductCategoryAssignProductIDAR.Length Then Exit While
            End While
            ' With no names, xTotLen is 0 and ReDim to -1 leaves an empty array, so the joined
            ' string is empty.
            ReDim Preserve ProductCategoryOutNameAR(xTotLen - 1)
            ThisProductCategories = Join(ProductCategoryOutNameAR, CatSepStr)

            xOutI = xOutI
            xOutC = True
        End If
        Call fnDebug("Get Product Category For Item Exit " & xOutC & " " & pOutReason & "Prod=" & pProductId & " cat=" & ThisProductCategories)
        Return xOutC
L0:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Load Product Recs Exit Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        Call fnDebug(Msg)
        StatusWrite("16," & Msg) : CloseEnd()
    End Function

    ''' <summary>
    ''' True when the id, read as a number by Val, is non-zero and present in InvoiceIDsToIgnoreAR;
    ''' zero, non-numeric text and an empty list give False. Val reads leading digits, so 123x is
    ''' checked as 123.
    ''' </summary>
    Public Function IsToIgnore(ByVal pId As String) As Boolean
        Dim xInvNdx As Integer = 0 : Dim xInv As Integer = 0
        xInv = Val(pId)
        If xInv <> 0 Then
            If InvoiceIDsToIgnoreAR IsNot Nothing AndAlso InvoiceIDsToIgnoreAR.Length > 0 Then
                xInvNdx = Array.IndexOf(InvoiceIDsToIgnoreAR, xInv)
                IsToIgnore = xInvNdx > -1
                If IsToIgnore Then xInvNdx = xInvNdx
            End If
        End If
    End Function
    ''' <summary>
    ''' Records that one tab-separated output row was written. The row's PaymentId and InvoiceId
    ''' columns, located through HdrAR, are looked up in the tracking arrays, and the matching
    ''' WasWritten flag is set; ids not being tracked are ignored. A blank row or an error returns
    ''' False with pOutReason set, and only a failure or a set reason is logged.
    ''' </summary>
    Public Function MarkWritten(ByVal pS As String, Optional ByRef pOutReason As String = "") As Boolean
        Dim N As Integer = 0
        Dim ar() As String
        Dim xS As String = Trim(pS)
        Dim xPaymentId As String = ""
        Dim xInvoiceId As String = ""

        On Error GoTo L1
        pOutReason = ""
        If pS = "" Then pOutReason = "is blank)'" : GoTo L0

        WhereAt = "Mark Written Entry "
        ' The tracking arrays are created with 101 slots if nothing has set them up yet.
        If TrackPaymentIDAR Is Nothing Then
            ReDim TrackPaymentIDAR(100), PaymentIDWasWrittenAR(100), TrackPaymentInvoiceIdAR(100)
        End If
        If TrackInvoiceIDAR Is Nothing Then
            TrackInvoiceNdx = 0
            ReDim TrackInvoiceIDAR(TrackInvoiceNdx + 100), TrackInvoiceIDWasWrittenAR(TrackInvoiceNdx + 100)
        End If
        ' Column pointers are resolved once and cached in module fields; a header that is absent
        ' stays -1 and is searched for again on the next call.
        If ThePaymentIdHdrPtr < 0 Then ThePaymentIdHdrPtr = Array.IndexOf(HdrAR, "PaymentId")
        If ThePaymentInvoiceIdHdrPtr < 0 Then ThePaymentInvoiceIdHdrPtr = Array.IndexOf(HdrAR, "InvoiceId")
        If ThePaymentPayNoteHdrPtr < 0 Then ThePaymentPayNoteHdrPtr = Array.IndexOf(HdrAR, "PayNote")
        ' Scans from the end and compares without regard to case, so when the header has more than
        ' one InvoiceId column, the last one is used for invoices.
        If TheInvoiceIdHdrPtr < 0 Then
            For N = HdrAR.Length - 1 To 0 Step -1
                If UCase(HdrAR(N)) = "InvoiceId".ToUpper Then
                    TheInvoiceIdHdrPtr = N : Exit For
                End If
            Next

        End If

        ' Example: with HdrAR PaymentId, Amt, InvoiceId and the row 501 tab 9.99 tab 77, payment
        ' 501 and invoice 77 are flagged if they are tracked.
        ar = Split(pS, vbTab)
        If ThePaymentInvoiceIdHdrPtr > -1 AndAlso ThePaymentInvoiceIdHdrPtr < ar.Length Then xInvoiceId = Trim(ar(ThePaymentInvoiceIdHdrPtr))

        If ThePaymentIdHdrPtr > -1 Then
            ar = Split(pS, vbTab)
            ' A row with fewer fields than the PaymentId index raises an error, which the handler
            ' turns into a False result with the error text.
            xPaymentId = Trim(ar(ThePaymentIdHdrPtr))
            If xPaymentId <> "" Then
                ' Array.IndexOf compares strings exactly, so a tracked id must equal the trimmed
                ' text.
                N = Array.IndexOf(TrackPaymentIDAR, xPaymentId)
                If N > -1 Then
                    PaymentIDWasWrittenAR(N) = True
                    If TheInvoiceIdHdrPtr > -1 Then
                        If Val(ar(ThePaymentInvoiceIdHdrPtr)) > 0 Then
                        ElseIf ThePaymentPayNoteHdrPtr > -1 Then

                        Else
                            N = N
                        End If
                    End If

                Else
                    N = N
                End If
            End If
        Else
            pOutReason = "The Paymemnt Id Hdr Ptr < 0 " & ThePaymentIdHdrPtr
        End If
        WhereAt = "Mark Written Invoices "
        If TheInvoiceIdHdrPtr > -1 Then
            ar = Split(pS, vbTab)
            xInvoiceId = Trim(ar(TheInvoiceIdHdrPtr))
            If xInvoiceId <> "" Then
                N = Array.IndexOf(TrackInvoiceIDAR, xInvoiceId)
                If N > -1 Then
                    TrackInvoiceIDWasWrittenAR(N) = True
                Else
                    N = N
                End If
            End If

        Else
            pOutReason = "The Invoice Id Hdr Ptr < 0 " & TheInvoiceIdHdrPtr
        End If
        MarkWritten = True
L0:
        If Not MarkWritten OrElse pOutReason <> "" Then Call fnDebug("Mark Written Exit " & MarkWritten & " " & pOutReason & " Id=" & pS)
        Exit Function
L1:
        Ern = Err.Number : Erd = Err.Description
        pOutReason = "Mark Written Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        ' Resume L0 clears the error and moves to the exit logging with MarkWritten still False.
        Resume L0

    End Function
    ''' <summary>
    ''' Call-rate limiter run before each remote call. ThrottleCnt rises by one per call and, with
    ''' DoThrottleAdvanced, falls by two for each second since the previous call started; it never
    ''' goes below zero. Above ThrottleMax, each call sleeps ThrottleDelayInMS. Example: a call 1.3
    ''' seconds after the last one earns Int(2.6) = 2 credits, a net change of -1.
    ''' </summary>
    Public Sub ThrottlingB4(ByVal pCallType As String)
        Static Throttle5MinCnt As Integer = -1
        Static MidnightTodayOrig As DateTime
        Dim r As Integer
        Dim SCnt As Long
        Dim xSecs As Long
        Dim xNow As Double = Microsoft.VisualBasic.Timer
        DoingCallType = pCallType
        ' Timer counts seconds since midnight, so the difference turns negative across midnight;
        ' the advanced branch clamps it to zero.
        If LastCallStartTimer > 0 Then TimerDiffBetweenCalls = xNow - LastCallStartTimer

        If DoThrottleAdvanced Then
            If MidnightTodayOrig > Today() Then
                xSecs = DateDiff(DateInterval.Second, MidnightTodayOrig, Now)
            End If
            If TimerDiffBetweenCalls < 0 Then TimerDiffBetweenCalls = 0
            If TimerDiffBetweenCalls > 0.5 Then r = r
            ' Two credits per elapsed second, rounded down by Int, so a gap under half a second
            ' earns none.
            MidnightTodayOrig = Now() : SCnt = Int(TimerDiffBetweenCalls * 2)
            If SCnt < 0 Then SCnt = 0
            If SCnt > 0 Then r = r
            ThrottleCnt = ThrottleCnt - SCnt
        End If
        LastCallStartTimer = xNow : ThrottleCnt = ThrottleCnt + 1 : If ThrottleCnt < 0 Then ThrottleCnt = 0
        ' Keeps the peak count and its time for the log line below.
        If ThrottleCnt > ThrotteMaxObtained Then ThrotteMaxObtained = ThrottleCnt : ThrottleMaxObtainedDT = Now()
        If ThrottleCnt > ThrottleMax Then
            ' The assignment to an Integer rounds, so the default 550 ms gives 550 / 500 = 1.1,
            ' stored as 1.
            r = ThrottleDelayInMS / 500 'the number to dock for calls made during sleep
            Throttle5MinCnt = Throttle5MinCnt + 1
            ' The static counter starts at -1, so the first throttled call is logged and then
            ' every 100th one after it.
            If Throttle5MinCnt >= 100 OrElse Throttle5MinCnt = 0 Then
                Throttle5MinCnt = 0 : CommonStub.fnDebug("throttling B4 Sleeping " & ThrottleDelayInMS & " cnt=" & ThrottleCnt & " Max=" & ThrottleMax & " Reduce=" & r & " MaxCntObtained=" & ThrotteMaxObtained & " at " & ThrottleMaxObtainedDT)
            End If
            If ThrottleDelayInMS > 0 Then Sleep(ThrottleDelayInMS)
            ' Restarting the interval at the time before the sleep means the sleep counts as
            ' elapsed time on the next call.
            LastCallStartTimer = xNow
            ' The docking by r applies only when this call earned no elapsed-time credit.
            If SCnt = 0 Then ThrottleCnt = ThrottleCnt - r
        End If
        If ThrottleCnt < 0 Then r = r
    End Sub

    ''' <summary>
    ''' Runs after each remote call: stores the call's duration in TimerDiffFor1Calls, measured from
    ''' the LastCallStartTimer set by ThrottlingB4, and stamps LastCallEndTimer. ThrottlingB4 must
    ''' run before the request, or the duration is measured from the wrong start.
    ''' </summary>
    Public Sub ThrottlingAfter()
        Static Throttle5MinCnt As Integer = -1
        Static MidnightTodayOrig As DateTime
        Dim TimerLastCallDiff As Double
        Dim xSCnt As Long
        Dim xNow As Double = Microsoft.VisualBasic.Timer
        If MidnightTodayOrig > Today() Then xSCnt = DateDiff(DateInterval.Second, MidnightTodayOrig, Now)
        If LastCallEndTimer > 0 Then TimerLastCallDiff = xNow - LastCallStartTimer
        If TimerLastCallDiff < 0 Then TimerLastCallDiff = 0
        TimerDiffFor1Calls = xNow - LastCallStartTimer : MidnightTodayOrig = Now()
        If Debuglevel >= 5 Then

        End If
        LastCallEndTimer = xNow
    End Sub
    ''' <summary>
    ''' Recognises the service's throttling fault as number 5 with this message text, matched
    ''' exactly, case included. On a match it sleeps five seconds and returns True, so the caller's
    ''' handler resumes and retries the statement, without limit while the fault persists; otherwise
    ''' it returns False. It tests the module-level Ern and Erd, which each handler sets just before
    ''' calling, rather than its parameters.
    ''' </summary>
    Public Function ThrottleErr(ByVal pErn As Integer, ByVal pErd As String, Optional ByRef pOutReason As String = "") As Boolean
        If Ern = 5 AndAlso Erd.Contains("Maxumum number of threads throttled") Then
            Call fnDebug("Throttling Error " & Msg)
            Sleep(5000)
            Return True
        End If
    End Function
End Module
