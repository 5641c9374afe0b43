' Reads recurring-order, product, product-option and option-value records from the remote XML-RPC
' service through the shared TheInterface proxy, and turns each record into a delimited text row.
' Every query is wrapped in ThrottlingB4 and ThrottlingAfter. Each method's On Error handler asks
' ThrottleErr whether to retry the failed statement with Resume. GetSubscriptionRecurringOrder
' first resolves the recurring id through GetJobrecurringInstance. It then fills the form-level
' RecurringOrderRec with one tab-terminated value per name in RecurringOrderRetFldsAR, so those
' return-field arrays must be populated before any of these queries run. The two button handlers
' pass the txtGeneralId text straight to the fetch routines.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns True when a recurring-order row was produced; the row itself goes to the shared
    ''' RecurringOrderRec. The lookup order is: an explicit pId, answered from the cache when it
    ''' repeats the previous one; otherwise the RecurringId of the job recurring instance for
    ''' pInvoiceItemId; and, when that id is blank, ContactId and ProgramId filters. If those are
    ''' blank too, the query runs with no filter. pOutReason receives a short cause on the early
    ''' exits.
    ''' </summary>
    Private Function GetSubscriptionRecurringOrder(ByVal pInvoiceItemId As String, _
                                       ByVal pContactId As String, _
                                       ByVal pProgramId As String, _
                                       ByRef pOutRecurringOrderObj As Object, _
                                       ByRef pOutRecurringOrderStruct As CookComputing.XmlRpc.XmlRpcStruct, _
                                       Optional ByVal pId As String = "", _
                                       Optional ByVal pDateStr As String = "", _
                                       Optional ByRef pOutReason As String = "") As Boolean
        ' retrieve the Recurring Order Subscription for the Invoice Item Id
        Static LastId As String = ""
        Static LastRec As String = ""
        Dim Ctr As Short = 0
        Dim Results As Short = 0
        Dim Wraps As Short = 0
        Dim ErrorFlg As Boolean = False
        Dim RecurringId As String = ""
        Dim Fld As String = ""
        Dim ThisStr As String = ""
        Dim SubFld As String = ""
        Dim SubStr As String = ""
        Dim SubId As String = ""
        Dim ThisId As String = ""
        Dim Desc As String = ""
        Dim Price As String = ""
        Dim NextBillDate As String = ""
        Dim BillingAmount As String = ""
        Dim Frequency As String = ""
        Dim StartDate As String = ""
        GetSubscriptionRecurringOrder = False
        On Error GoTo MyEr
        CommonStub.fnDebug("Get Subscription Recurring Order Entry id=" & pId & " Invoice Item Id=" & pInvoiceItemId & " ContactId=" & pContactId & " DateStr=" & pDateStr)
        ' Cleared first so the "Not On" exit leaves an empty string, while the later exits leave
        ' the tab placeholder built below.
        RecurringOrderRec = ""

        If (DoRecurringOrder = False) Then
            pOutReason = "Not On"
            GoTo Leave
        End If
        ' Pre-fills the row with one tab per return field, so a failed lookup after this point
        ' still gives callers the expected column count. For example, with no extra fields
        ' configured, the 23 default names give 23 tabs.
        RecurringOrderRec = New String(vbTab, UBound(RecurringOrderRetFldsAR) + 1)
        Dim RecId As String = ""
        ' RecurringOrder query --> step through recurringOrder, to check recurringInstanceId 
        RecurringOrderQuery.Clear()
        If (pId <> "") Then
            ' A cache hit returns before any network call and without touching
            ' pOutRecurringOrderObj.
            If pId = LastId Then
                RecurringOrderRec = LastRec
                GetSubscriptionRecurringOrder = True
                GoTo Leave
            Else
                RecurringOrderQuery.Add("Id", pId)
            End If
        Else
            CommonStub.fnDebug("Get Subscription Recurring Order Getting Recurring Instance id=" & pId & " Invoice Item Id=" & pInvoiceItemId & " ContactId=" & pContactId & " DateStr=" & pDateStr)
            If pInvoiceItemId = "" Then
                pOutReason = "InvoiceItemId is blank"
                GoTo Leave
            End If
            ' GetJobrecurringInstance fills the shared JobRecurringInstanceStruct; a False result
            ' exits with whatever reason it set.
            If (GetJobrecurringInstance(pInvoiceItemId, JobRecurringInstanceObj, JobRecurringInstanceStruct, , , , pOutReason) = False) Then GoTo Leave

            ' The instance's RecurringId becomes the exact Id filter. The query is cleared again
            ' first so nothing from the earlier branch leaks into it.
            RecId = JobRecurringInstanceStruct("RecurringId").ToString
            RecurringOrderQuery.Clear()
            If (RecId <> "") Then
                RecurringOrderQuery.Add("Id", RecId)
            Else

                If pContactId <> "" Then
                    RecurringOrderQuery.Add("ContactId", pContactId)
                End If
                If pProgramId <> "" Then
                    RecurringOrderQuery.Add("ProgramId", pProgramId)
                End If
            End If

        End If
        CommonStub.fnDebug("Getting IS Recurring Orders  ContactId=" & pContactId)
        ThrottlingB4("RecurringOrder00001")
        ' Requests one record (limit 1, page 0), so even a broad contact or program filter yields
        ' at most one order.
        pOutRecurringOrderObj = TheInterface.Query(APIKey, "RecurringOrder", 1, 0, RecurringOrderQuery, RecurringOrderRetFldsAR)
        ThrottlingAfter()

        If pOutRecurringOrderObj Is Nothing Then
            pOutReason = "Return RO Obj is nothing "
            GoTo Leave
        End If
        CommonStub.fnDebug("Get Job Recurring Order Returned=" & pOutRecurringOrderObj.length)
        Dim FoundId As String = ""
        Dim Ctr2 As Short = 0
        ' Counts the returned structs and keeps the last Id for logging; outside testing the loop
        ' stops after the first struct.
        For Each pOutRecurringOrderStruct In pOutRecurringOrderObj
            FoundId = pOutRecurringOrderStruct("Id")
            WhereAt = "GSRO, P-pInvoiceItemId="
            Ctr2 = Ctr2 + 1
            If (MyTesting = False) Then Exit For
        Next
        If (Ctr2 > 0) Then
            Results = Ctr2
            GetSubscriptionRecurringOrder = True
            If (Ctr2 > 1) Then
                CommonStub.fnDebug("Get Sub Recurring ORder, > 1 results Id=" & FoundId & " count=" & Results)
            End If
        ElseIf (Ctr2 = 0) Then
            ' No rows exits with False, and RecurringOrderRec keeps the all-tab placeholder.
            CommonStub.fnDebug("Get Sub Recurring ORder, 0 results  Id=" & FoundId)
            GoTo Leave
        End If
        ' Rebuilds the row from the form-level RecurringOrderStruct, with each value passed
        ' through ReplaceSpecChars and followed by a tab. If that struct is Nothing, every column
        ' is blank but the tab count stays the same.
        RecurringOrderRec = ""
        If (MyTesting And RecurringOrderStruct Is Nothing = False) Then
            ThisId = RecurringOrderStruct("Qty")
            Results = Results
        End If
        For Ctr = 0 To UBound(RecurringOrderRetFldsAR)
            ThisStr = ""
            If (RecurringOrderStruct Is Nothing = False) Then
                ' Msg is cleared per field so only a message produced for this field gets logged.
                CommonStub.Msg = ""
                ThisStr = ReplaceSpecChars(RecurringOrderStruct.Item(RecurringOrderRetFldsAR(Ctr)), CommonStub.Msg)
                If (CommonStub.Msg <> "") Then
                    CommonStub.fnDebug("Get Subscription Recurring Order " & RecurringOrderRetFldsAR(Ctr) & " Replace Spec Chars msg=" & CommonStub.Msg)
                End If
                Results = Results
            Else
                Results = Results
            End If
            RecurringOrderRec = RecurringOrderRec & ThisStr & vbTab
        Next
        ' The cache is updated only on success, so a failed call never replaces a good cached row.
        If (GetSubscriptionRecurringOrder = False) Then
            Results = Results
        Else
            LastId = pId
            LastRec = RecurringOrderRec
        End If
' Shared exit for success and every early failure; logs the result and reason.
Leave:
        CommonStub.fnDebug("Get Subscription Recurring Order " & GetSubscriptionRecurringOrder & " " & pOutReason)
        Exit Function
' Under MyTesting, Stop then Resume re-runs the failed statement in the debugger. Otherwise
' ThrottleErr decides whether to retry with Resume. If it does not, the error is logged, written
' to status with a 16 prefix, CloseEnd is called, and the function returns False.
MyEr:
        Ern = Err.Number
        Erd = Err.Description
        CommonStub.Msg = "Get Sub Recurring ORder Err=" & Ern & " " & Erd
        If (MyTesting = True) Then
            Stop
            Resume
        End If
        If (ThrottleErr(Ern, Erd, pOutReason) = True) Then Resume
        CommonStub.fnDebug(CommonStub.Msg)
        CommonStub.StatusWrite("16," & CommonStub.Msg)
        CommonStub.CloseEnd()
        Exit Function
    End Function


    ''' <summary>
    ''' Lists the products matching pID in ListBox1, one row per product made of Id, ProductName and
    ''' ProductPrice, each followed by TheDlm. Returns True after listing. An error that ThrottleErr
    ''' does not retry falls out of MyEr with the default False.
    ''' </summary>
    Private Function DoGetProducts(ByVal pID As String) As Boolean
        On Error GoTo MyEr
        Dim Ctr As Short = 0
        Dim Item As Object
        Dim Query As CookComputing.XmlRpc.XmlRpcStruct
        Dim EachStruct As CookComputing.XmlRpc.XmlRpcStruct
        Dim Fld As String = ""
        Dim FldVal As String = ""
        Dim FldChose() As String
        Dim RetFld() As String
        FldVal = ""
        Fld = ""
        FldChose = Nothing
        RetFld = Nothing
        Query = New CookComputing.XmlRpc.XmlRpcStruct()
        Query.Clear()
        Query.Add("Id", pID)
        ' The arrays are sized for 7 names and filled with 3. Ctr is then stepped back from 3 to
        ' 2, so ReDim Preserve trims both arrays to exactly the used slots. Adding a field means
        ' adding another assign-and-increment pair before the trim.
        Ctr = 6
        ReDim FldChose(Ctr)
        ReDim RetFld(Ctr)
        Ctr = 0
        FldChose(Ctr) = "Id"
        Ctr = Ctr + 1
        FldChose(Ctr) = "ProductName"
        Ctr = Ctr + 1
        FldChose(Ctr) = "ProductPrice"
        Ctr = Ctr + 1

        Ctr = Ctr - 1
        ReDim Preserve FldChose(Ctr)
        ReDim Preserve RetFld(Ctr)

        ListBox1.Items.Clear()
        Results.Text = ""
        ' Recreates the shared TheInterface proxy from iFace with XmlRpcProxyGen before querying,
        ' replacing the proxy the other methods use.
        TheInterface = CookComputing.XmlRpc.XmlRpcProxyGen.Create(GetType(iFace) _
                    )
        Console.WriteLine("Getting IS Product for Id=" & pID)
        ThrottlingB4("Product01000_1")
        ' Only page 0 with up to 1000 rows is read; further matches are not fetched.
        Item = TheInterface.Query(APIKey, "Product", 1000, 0, Query, FldChose)
        ThrottlingAfter()
        ' A Nothing result skips this log, but the For Each below then raises on it and control
        ' lands in MyEr.
        If (Item Is Nothing = False) Then
            CommonStub.fnDebug("Do Get Products Returned=" & Item.length)
        End If
        Dim ThisStr As String = ""
        For Each EachStruct In Item
            FldVal = ""
            For Ctr = 0 To UBound(FldChose)
                CommonStub.Msg = ""
                ThisStr = ReplaceSpecChars(EachStruct.Item(FldChose(Ctr)), CommonStub.Msg)
                If (CommonStub.Msg <> "") Then
                    CommonStub.fnDebug("Do Get Products " & FldChose(Ctr) & " Replace Spec Chars msg=" & CommonStub.Msg)
                End If
                FldVal = FldVal & ThisStr & TheDlm
            Next
            ListBox1.Items.Add(FldVal)
        Next
        Return True
MyEr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Get Products Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If (MyTesting = True) Then
            Stop
            Resume
        End If
        If (ThrottleErr(Ern, Erd, "") = True) Then Resume
    End Function
    ''' <summary>
    ''' Collects ProductOption rows into pOutOptionAR, each row built from the
    ''' ProductOptionRetFldsAR values with a trailing TheDlm after each. A positive pID filters by
    ''' Id; otherwise a positive pProductId filters by ProductId. The -8888 defaults fail both
    ''' tests, which leaves the query unfiltered.
    ''' </summary>
    Private Function GetProductOptionsNotUsed(Optional ByVal pID As Integer = -8888, _
                                 Optional ByVal pProductId As Integer = -8888, _
                                 Optional ByRef pOutProductOptionObj As Object = Nothing, _
                                 Optional ByRef pOutProductOptionStruct As CookComputing.XmlRpc.XmlRpcStruct = Nothing, _
                                 Optional ByRef pOutOptionAR() As String = Nothing, _
                                 Optional ByRef pOutReason As String = "") As Boolean

        Dim Ctr As Short = 0
        Dim Query As CookComputing.XmlRpc.XmlRpcStruct
        Dim EachStruct As CookComputing.XmlRpc.XmlRpcStruct
        Dim Fld As String = ""
        Dim FldVal As String = ""
        On Error GoTo MyEr
        Query = New CookComputing.XmlRpc.XmlRpcStruct()
        Query.Clear()
        If (pID > 0) Then
            Query.Add("Id", pID)
        ElseIf (pProductId > 0) Then
            Query.Add("ProductId", pProductId)
        End If
        Console.WriteLine("Getting IS Product for Id=" & pID)
        Dim Start As Integer = 0
        Dim Row As Integer = 0
        ' Starts with 1000 slots; the array grows and is trimmed below.
        ReDim pOutOptionAR(999)
        ' Start is the page number, with 1000 rows per page. The loop ends only when the service
        ' returns Nothing or after page 999.
        For Start = 0 To 999
            ThrottlingB4("InvoiceItem01000_2")
            pOutProductOptionObj = TheInterface.Query(APIKey, "ProductOption", 1000, Start, Query, ProductOptionRetFldsAR)
            ThrottlingAfter()
            If (pOutProductOptionObj Is Nothing) Then Exit For
            CommonStub.fnDebug("Do Get ProductOptions Returned=" & pOutProductOptionObj.length)
            Dim ThisStr As String = ""
            For Each EachStruct In pOutProductOptionObj
                FldVal = ""
                For Ctr = 0 To UBound(ProductOptionRetFldsAR)
                    CommonStub.Msg = ""
                    ThisStr = ReplaceSpecChars(EachStruct.Item(ProductOptionRetFldsAR(Ctr)), CommonStub.Msg)
                    If (CommonStub.Msg <> "") Then
                        CommonStub.fnDebug("Do Get ProductOptions " & ProductOptionRetFldsAR(Ctr) & " Replace Spec Chars msg=" & CommonStub.Msg)
                    End If
                    FldVal = FldVal & ThisStr & TheDlm
                Next
                ' Grows the buffer when Row passes its upper bound. For example, Row 1000 gives a
                ' new upper bound of 1999.
                If (Row > UBound(pOutOptionAR)) Then ReDim Preserve pOutOptionAR(Row + 999)
                pOutOptionAR(Row) = FldVal
                Row = Row + 1
            Next
        Next

        ' Trims to the filled rows. With no rows, Row - 1 is -1, which leaves an empty array
        ' rather than raising.
        ReDim Preserve pOutOptionAR(Row - 1)

        Return True
MyEr:
        Ern = Err.Number
        Erd = Err.Description
        CommonStub.Msg = "Do Get Product Options Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If (MyTesting = True) Then
            Stop
            Resume
        End If
        If (ThrottleErr(Ern, Erd, pOutReason) = True) Then Resume
    End Function
    ''' <summary>
    ''' Uses the same filter choice, paging and row building as GetProductOptionsNotUsed, but
    ''' against ProductOptValue with ProductOptValuesRetFldsAR, filling pOutValueAR.
    ''' </summary>
    Private Function GetProductOptValuesNotUsed(Optional ByVal pID As Integer = -8888, _
                                         Optional ByVal pProductId As Integer = -8888, _
                                         Optional ByRef pOutProductOptionObj As Object = Nothing, _
                                         Optional ByRef pOutProductOptValuestruct As CookComputing.XmlRpc.XmlRpcStruct = Nothing, _
                                         Optional ByRef pOutValueAR() As String = Nothing, _
                                         Optional ByRef pOutReason As String = "") As Boolean

        Dim Ctr As Short = 0
        Dim Query As CookComputing.XmlRpc.XmlRpcStruct
        Dim EachStruct As CookComputing.XmlRpc.XmlRpcStruct
        Dim Fld As String = ""
        Dim FldVal As String = ""
        On Error GoTo MyEr
        Query = New CookComputing.XmlRpc.XmlRpcStruct()
        Query.Clear()
        If (pID > 0) Then
            Query.Add("Id", pID)
        ElseIf (pProductId > 0) Then
            Query.Add("ProductId", pProductId)
        End If
        Console.WriteLine("Getting IS Product for Id=" & pID)
        Dim Start As Integer = 0
        Dim Row As Integer = 0
        ReDim pOutValueAR(999)
        For Start = 0 To 999
            ThrottlingB4("InvoiceItem01000_2")
            pOutProductOptionObj = TheInterface.Query(APIKey, "ProductOptValue", 1000, Start, Query, ProductOptValuesRetFldsAR)
            ThrottlingAfter()
            If (pOutProductOptionObj Is Nothing) Then Exit For
            CommonStub.fnDebug("Do Get ProductOptValues Returned=" & pOutProductOptionObj.length)
            Dim ThisStr As String = ""
            For Each EachStruct In pOutProductOptionObj
                FldVal = ""
                For Ctr = 0 To UBound(ProductOptValuesRetFldsAR)
                    CommonStub.Msg = ""
                    ThisStr = ReplaceSpecChars(EachStruct.Item(ProductOptValuesRetFldsAR(Ctr)), CommonStub.Msg)
                    If (CommonStub.Msg <> "") Then
                        CommonStub.fnDebug("Do Get ProductOptValues " & ProductOptValuesRetFldsAR(Ctr) & " Replace Spec Chars msg=" & CommonStub.Msg)
                    End If
                    FldVal = FldVal & ThisStr & TheDlm
                Next
                ' Same growth rule as the option list: the buffer is extended by 999 beyond Row
                ' when Row passes the upper bound.
                If (Row > UBound(pOutValueAR)) Then ReDim Preserve pOutValueAR(Row + 999)
                pOutValueAR(Row) = FldVal
                Row = Row + 1
            Next
        Next

        ReDim Preserve pOutValueAR(Row - 1)

        Return True
MyEr:
        Ern = Err.Number
        Erd = Err.Description
        CommonStub.Msg = "Do Get Product OptValues Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If (MyTesting = True) Then
            Stop
            Resume
        End If
        If (ThrottleErr(Ern, Erd, pOutReason) = True) Then Resume
    End Function
    Private Sub cmdGetProducts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetProducts.Click
        ' Passes the box text unchecked, so an empty box becomes an empty Id filter value.
        DoGetProducts(txtGeneralId.Text)
    End Sub

    Private Sub cmdGetAffiliates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetAffiliates.Click
        DoGetAffiliates(txtGeneralId.Text)
    End Sub
End Class
