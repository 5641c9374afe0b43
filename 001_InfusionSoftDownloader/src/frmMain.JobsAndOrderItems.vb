' Fetches Job, OrderItem and JobRecurringInstance rows from the XML-RPC DataService through the
' shared TheInterface proxy and APIKey. Job and OrderItem results are flattened into tab-separated
' records in the class fields JobRec and OrderItemRec. Before querying, each function clears its
' shared query table, refills it, and brackets the Query call with ThrottlingB4 and
' ThrottlingAfter, reporting through fnDebug and an optional pOutReason. GetJob keeps a cache in
' the parallel lists JobIDLO and JobRetStructLO, so a job id seen before skips the service. Errors
' that are not retried write status code 16 and call CloseEnd.
#Region "Imports"


Imports CookComputing.XmlRpc

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Declares - General"


#End Region

#Region "Get Order Job Order Item"

    ''' <summary>
    ''' Returns True when a job row is found, or when DoJob is off, and leaves its fields in JobRec.
    ''' Returns False when the cache filter, the query or the skip rule rejects it. pFilterTag and
    ''' pFilterVal are parallel comma lists, so "Status,Title" with "Open,X" demands that both
    ''' fields match.
    ''' </summary>
    Private Function GetJob(ByVal pInvoiceId As String, ByVal pJobId As String, ByRef pJobObj As Object, ByRef pJobStruct As CookComputing.XmlRpc.XmlRpcStruct, Optional ByVal pFilterTag As String = "", Optional ByVal pFilterVal As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim i As Integer = 0
        Dim II As Integer = 0
        Dim rectot As Integer = 0
        Dim TotRet As Integer = 0
        Dim ChkCol As Integer = 0
        Dim ErrMsg As String = ""
        Dim CheckBack As String
        Dim EventIdC As String
        Dim ActionSetIdC As String
        CheckBack = ""
        EventIdC = ""
        ActionSetIdC = ""
        GetJob = False
        On Error GoTo ErrorHandler
        RetB = 0
        pOutReason = ""
        ' Start with one empty column per returned field, so three fields give three tabs and
        ' callers get a record of the right shape even on early exits.
        JobRec = StrDup(UBound(JobRetFldsAR) + 1, Chr(9))

        ' With jobs disabled the call counts as success and JobRec stays all empty columns.
        If DoJob = False Then
            GetJob = True
            GoTo LR
        End If

        ' JobIDLO and JobRetStructLO are parallel lists, so the index found among the ids
        ' addresses the matching cached struct.
        If (Not JobIDLO Is Nothing) AndAlso pJobId <> "" Then
            i = Val(pJobId)
            II = JobIDLO.IndexOf(i)
            If II > -1 Then

                '''If the filter doesn't apply then don't use this row

                If pFilterTag <> "" AndAlso pFilterVal <> "" Then

                    sAR = Split(pFilterTag, ",")
                    sAR2 = Split(pFilterVal, ",")
                    ' Unequal list lengths reject the cached job here, while the query path below
                    ' only logs and pairs up to the shorter list.
                    If sAR.Length <> sAR2.Length Then
                        fnDebug("Get job filters lengths not same " & pFilterTag & "/" & pFilterVal, 5, False, True, True, False, False)
                        GoTo LR
                    Else
                        For i = 0 To sAR.Length - 1
                            If i > sAR2.Length - 1 Then Exit For
                            If sAR(i) <> "" AndAlso sAR2(i) <> "" Then
                                ' Every non-empty tag must equal its value in the cached struct;
                                ' the first mismatch returns False with a reason.
                                If (JobRetStructLO(II).Item(sAR(i)) <> sAR2(i)) Then
                                    pOutReason = "Get Job Filter from cache not found "
                                    GoTo LR
                                End If
                                Call fnDebug("Get job filtering job " & pJobId & " " & sAR(i) & "=" & sAR2(i), 5, False, True, True, False, False)
                            End If
                        Next
                    End If

                End If

                pJobStruct = JobRetStructLO(II)
                pOutReason = "Job found in cache id=" & pJobId & " index=" & II
                GetJob = True

                ' Skip the service query and go straight to building JobRec from the cached
                ' struct.
                GoTo LFnd
            End If
        End If

        ' JobQuery is shared across calls, so clearing it keeps fields from an earlier call out of
        ' this query.
        JobQuery.Clear()


        '''use id or invoiceid to filter
        If pJobId <> "" Then

            JobQuery.Add("Id", pJobId)

        ElseIf pInvoiceId <> "" Then
            '''this isn't possible, there's no invoiceid in job

        End If

        '''apply the instance field filters
        If pFilterTag = "" AndAlso pFilterVal = "" Then
            i = i
        ElseIf pFilterTag <> "" AndAlso pFilterVal <> "" Then

            sAR = Split(pFilterTag, ",")
            sAR2 = Split(pFilterVal, ",")
            If sAR.Length <> sAR2.Length Then

                fnDebug("Get job filters lengths not same " & pFilterTag & "/" & pFilterVal, 5, False, True, True, False, False)
            End If
            For i = 0 To sAR.Length - 1
                If i > sAR2.Length - 1 Then Exit For
                'Examples of querying custom fields are available at http://developer.infusionsoft.com/doco/xml-rpc/tag/DataService-Query.html and http://www.infusionsoft.com/userguide/ug.htm#web_forms/form_fields.htm
                If sAR(i) <> "" AndAlso sAR2(i) <> "" Then
                    ' Each non-empty tag/value pair becomes an equality term of the service query.
                    JobQuery.Add(sAR(i), sAR2(i))
                End If
                fnDebug("Get job filtering job " & pJobId & " " & sAR(i) & "=" & sAR2(i), 5, False, True, True, False, False)
            Next
        Else
            fnDebug("Get job filtering invalid" & pFilterTag & "=" & pFilterVal, 5, False, True, True, False, False)
        End If

        Console.WriteLine("Getting IS Job info for invoiceid=" & pInvoiceId)
        ThrottlingB4("GetJob00001")

        ' Ask for at most one Job row, page 0, returning only the fields named in JobRetFldsAR.
        pJobObj = TheInterface.Query(APIKey, "Job", 1, 0, JobQuery, JobRetFldsAR)
        ThrottlingAfter()
        rectot = 0

        If pJobObj Is Nothing Then
            Call fnDebug("Get Job object is nothing", 5, False, True, True, False, False)

            pOutReason = "Job Obj is nothing "

            If SkipIfNoJobBol Then GoTo LR


            GoTo LR
        End If
        ' Only the first returned row is cached, keyed by its Id converted to Integer, and both
        ' lists grow together so their indexes stay aligned.
        If Not JobIDLO Is Nothing AndAlso pJobObj.length > 0 Then
            JobIDLO.Add(CInt(CType(pJobObj(0), XmlRpcStruct).Item("Id")))
            JobRetStructLO.Add(CType(pJobObj(0), XmlRpcStruct))
        End If

LeaveJo:

        TotRet = pJobObj.length
        Call fnDebug("Get JOb Returned=" & pJobObj.length, 5, False, True, True, False, False)
        If TotRet = 0 Then

            If SkipIfNoJobBol = True Then
                pOutReason = "No job record and skip if no job "
                GoTo LR
            End If

        End If
        ' Assigns each row to the ByRef pJobStruct. Outside testing the loop stops after the first
        ' row, so rectot is 0 or 1 and pJobStruct holds that first row.
        For Each pJobStruct In pJobObj
            WhereAt = "Get JobP, P-pInvoiceId=" & pInvoiceId
            rectot = rectot + 1
            If MyTesting = False Then Exit For
        Next

        If rectot > 0 Then
            i = i
            GetJob = True

            If rectot > 1 Then
                Call fnDebug("Get Job, > 1 results p Invoice Item Id=" & pInvoiceId & " count=" & rectot, 5, False, True, True, False, False)
            End If
        ElseIf rectot = 0 Then
            Call fnDebug("Get Job, 0 results p Invoice Item Id=" & pInvoiceId, 5, False, True, True, False, False)
            GetJob = False
            GoTo LR
        End If

LFnd:

        JobRec = ""

        ' Rebuild JobRec column by column: each value passes through ReplaceSpecChars and is
        ' followed by a tab, so fields a, b, c give a<tab>b<tab>c<tab>. A column is filled only
        ' while the class field JobStruct is not Nothing; the value itself is read from
        ' pJobStruct.
        For i = 0 To UBound(JobRetFldsAR)
            CheckBack = ""

            If Not JobStruct Is Nothing Then

                Msg = ""
                CheckBack = ReplaceSpecChars(pJobStruct.Item(JobRetFldsAR(i)), Msg)
                If Msg <> "" Then
                    fnDebug("Get Job " & JobRetFldsAR(i) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If
                i = i

            Else
                i = i
            End If

            JobRec = JobRec & CheckBack & Chr(9)
        Next

        GoTo LR

LR:

        If GetJob = False OrElse pOutReason <> "" Then
            If MyTesting Then
                Call fnDebug("Get Job Exit " & GetJob & " " & pOutReason, 5, False, True, True, False, False)

            End If
        End If


        ' JobFilterFun records the outcome for later use: N when the job was found, Y when it was
        ' not.
        If GetJob = True Then
            JobFilterFun = "N"
        Else
            JobFilterFun = "Y"
        End If
        Exit Function

ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Job Err=" & Ern & " " & Erd
        ' In testing, Stop breaks into the debugger and Resume reruns the failing statement.
        ' Otherwise the error is logged, status code 16 is written and the program is closed
        ' through CloseEnd.
        If MyTesting = True Then Stop : Resume
        Call fnDebug(Msg, 5, False, True, True, False, False)
        Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        Call CloseEnd()
        Exit Function
    End Function

    ''' <summary>
    ''' Queries OrderItem rows by pOrderItemId when it is positive, otherwise by OrderId, and leaves
    ''' the tab-separated fields in OrderItemRec. Returns True when at least one row comes back;
    ''' more than one still succeeds but sets pOutReason with the count. pInvoiceIdNotUsed only
    ''' enters the id checks and never supplies a query value.
    ''' </summary>
    Private Function GetOrderItem(ByVal pJobId As Integer, ByRef pOrderItemObj As Object, ByRef pOrderItemStruct As CookComputing.XmlRpc.XmlRpcStruct, Optional ByVal pInvoiceIdNotUsed As Integer = -4, Optional ByVal pOrderItemId As Integer = -4, Optional ByRef pOutReason As String = "") As Boolean
        Dim i As Short = 0
        Dim TotRet As Short = 0
        Dim ChkCol As Short = 0

        Dim ErrMsg As String = ""
        Dim CheckBack As String
        Dim j As Short = 0
        ''''DIGTAL--OrderItem--DNLADIOI--Download Infusionsoft Order Item
        Dim QTY As String = ""
        Dim CurVal As String = ""
        Dim EventIdC As String
        Dim ActionSetIdC As String
        CheckBack = ""
        EventIdC = ""
        ActionSetIdC = ""
        GetOrderItem = False

        On Error GoTo ErrorHandler


        OrderItemRec = ""
        ' Disabled order items count as success, with OrderItemRec left empty rather than
        ' tab-padded.
        If DoOrderItem = False Then
            Return True
        End If

        OrderItemRec = StrDup(UBound(OrderItemRetFldsAR) + 1, Chr(9))


        OrderItemQuery.Clear()


        ' With every id at 0 or below, the -4 defaults included, there is nothing to query, so
        ' return False with a reason.
        If pInvoiceIdNotUsed <= 0 And pJobId <= 0 And pOrderItemId <= 0 Then
            pOutReason = "Ids are <= 0"
            GoTo LR
        End If

        '''use id  to filter
        If pOrderItemId > 0 Then

            OrderItemQuery.Add("Id", pOrderItemId)

        Else

            If pInvoiceIdNotUsed > 0 AndAlso pJobId <= 0 Then
                OrderItemQuery.Add("OrderId", pJobId)
                Console.WriteLine("Getting IS Order Item for job Id=" & pJobId)
            End If
            If pJobId > 0 Then
                OrderItemQuery.Add("OrderId", pJobId)
                Console.WriteLine("Getting IS Order Item for job Id=" & pJobId)
            End If

        End If
        ThrottlingB4("OrderItem01000")
        ' Up to 1000 rows, page 0, limited to the fields in OrderItemRetFldsAR.
        pOrderItemObj = TheInterface.Query(APIKey, "OrderItem", 1000, 0, OrderItemQuery, OrderItemRetFldsAR)
        ThrottlingAfter()

        TotRet = 0
        Call fnDebug("Get Order Item Returned=" & pOrderItemObj.length, 5, False, True, True, False, False)
        ' Outside testing the loop stops after the first row, so TotRet is at most 1 there, and j
        ' carries the real row count into the message.
        For Each pOrderItemStruct In pOrderItemObj
            WhereAt = "DIOIQAMP, P-pInvoiceItemId="
            TotRet = TotRet + 1
            If MyTesting = False Then Exit For
        Next

        j = pOrderItemObj.length

        If TotRet > 0 Then
            i = i
            GetOrderItem = True

            If TotRet > 1 Then
                pOutReason = "Get Prod Order Item, > 1 results p Invoice Item Id=" & pOrderItemId & " count=" & j
                Call fnDebug(pOutReason, 5, False, True, True, False, False)
            End If
        ElseIf TotRet = 0 Then
            pOutReason = "Get Prod Order Item, 0 results p Invoice Item Id=" & pOrderItemId
            Call fnDebug(pOutReason, 5, False, True, True, False, False)
            ' No rows leaves OrderItemRec as the empty tab-padded record set above.
            GoTo LR
        End If

        OrderItemRec = ""

        '''This is just for testing, leave in anyway.
        If MyTesting And Not OrderItemStruct Is Nothing Then
            QTY = OrderItemStruct.Item("Qty")
            i = i
        End If

        ' Each column is read from the class field OrderItemStruct, cleaned by ReplaceSpecChars
        ' and tab-terminated. When that field is Nothing every column is empty, so n fields give n
        ' tabs.
        For i = 0 To UBound(OrderItemRetFldsAR)
            CheckBack = ""

            If Not OrderItemStruct Is Nothing Then

                Msg = ""
                CheckBack = ReplaceSpecChars(OrderItemStruct.Item(OrderItemRetFldsAR(i)), Msg)
                If Msg <> "" Then
                    fnDebug("Get Prod Order Item " & OrderItemRetFldsAR(i) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If
                i = i
            Else
                i = i
            End If

            OrderItemRec = OrderItemRec & CheckBack & Chr(9)


        Next
        i = i

LR:

        If GetOrderItem = False Then
            i = i
        End If


        Exit Function

ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Prod Order Item Err=" & Ern & " " & Erd

        If MyTesting = True Then Stop : Resume

        ' When ThrottleErr returns True for this error, Resume reruns the statement that raised it
        ' instead of closing the program.
        If ThrottleErr(Ern, Erd, pOutReason) = True Then Resume

        pOutReason = Msg

        Call fnDebug(Msg, 5, False, True, True, False, False)
        Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        Call CloseEnd()
        Exit Function
    End Function

    ''' <summary>
    ''' Finds a JobRecurringInstance by pId, or else by InvoiceItemId plus StartDate and EndDate
    ''' when those strings parse as dates; dates that do not parse are left out of the filter.
    ''' Returns True when a row is found, and that row is left in pJobRecurringInstanceStruct.
    ''' </summary>
    Private Function GetJobrecurringInstance(ByVal pInvoiceItemId As String, ByRef pJobRecurringInstanceObj As Object, ByRef pJobRecurringInstanceStruct As CookComputing.XmlRpc.XmlRpcStruct, Optional ByVal pId As String = "", Optional ByVal pStartDateStr As String = "", Optional ByVal pEndDateStr As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim i As Short = 0
        Dim TotRet As Short = 0
        Dim ChkCol As Short = 0
        Dim ErrMsg As String = ""
        Dim CheckBack As String
        Dim j As Short


        Dim JobRecurringInstanceId As String = ""

        Dim EventIdC As String
        Dim ActionSetIdC As String
        CheckBack = ""
        EventIdC = ""
        ActionSetIdC = ""
        GetJobrecurringInstance = False
        On Error GoTo ErrorHandler
        Call fnDebug("Get Subscription Recurring Enter " & pInvoiceItemId, 5, False, True, True, False, False)

        Console.WriteLine("Getting IS Recurring Orders  Invoice Item Id=" & pInvoiceItemId & " Id=" & pId)


        JobRecurringInstanceQuery.Clear()
        '''optionally id
        If pId <> "" Then
            JobRecurringInstanceQuery.Add("Id", pId)
        Else
            '''use invoiceitemid   to filter
            If pInvoiceItemId <> "" Then
                JobRecurringInstanceQuery.Add("InvoiceItemId", pInvoiceItemId)
            End If

            '''this returns a huge array, so try including a date as well
            If IsDate(pStartDateStr) Then
                ' CDate makes the filter value a Date rather than text.
                JobRecurringInstanceQuery.Add("StartDate", CDate(pStartDateStr))
            End If

            If IsDate(pEndDateStr) Then
                JobRecurringInstanceQuery.Add("EndDate", CDate(pEndDateStr))
            End If

        End If

        ThrottlingB4("JobRecurringInstance00001")
        ' Limit 1, page 0, so at most one instance comes back.
        pJobRecurringInstanceObj = TheInterface.Query(APIKey, "JobRecurringInstance", 1, 0, JobRecurringInstanceQuery, JobRecurringInstanceRetFldsAR)

        ThrottlingAfter()

        TotRet = 0
        If Not pJobRecurringInstanceObj Is Nothing Then Call fnDebug("Get Job Recurring  Returned=" & pJobRecurringInstanceObj.length, 5, False, True, True, False, False)
        JobRecurringInstanceId = ""
        ' Cleared first so that an empty result leaves the ByRef struct Nothing alongside the
        ' False return.
        pJobRecurringInstanceStruct = Nothing

        Dim RecurringId As String
        ' Each row sets the result to True, and outside testing the first row ends the loop.
        ' JobRecurringInstanceId and RecurringId are read into locals only.
        For Each pJobRecurringInstanceStruct In pJobRecurringInstanceObj
            JobRecurringInstanceId = CStr(pJobRecurringInstanceStruct("Id"))

            WhereAt = "GSRO, P-pInvoiceItemId="
            TotRet = TotRet + 1
            RecurringId = CStr(pJobRecurringInstanceStruct("RecurringId"))
            GetJobrecurringInstance = True
            If MyTesting = False Then Exit For
        Next

        Call fnDebug("Get Subscription Recurring Order " & GetJobrecurringInstance & " " & pOutReason, 5, False, True, True, False, False)
        Exit Function

ErrorHandler:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Job Recurring Instance Err=" & Ern & " " & Erd

        If MyTesting = True Then Stop : Resume

        ' As in GetOrderItem, a True from ThrottleErr retries the failed statement before any
        ' logging or closing.
        If ThrottleErr(Ern, Erd, pOutReason) = True Then Resume

        Call fnDebug(Msg, 5, False, True, True, False, False)
        Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        Call CloseEnd()
        Exit Function
    End Function

#End Region

End Class
