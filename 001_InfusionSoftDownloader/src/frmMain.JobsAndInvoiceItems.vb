' Pulls InfusionSoft records through the XML-RPC TheInterface.Query call into form-level state.
' LoadJobs and LoadInvoiceItems walk month by month back from the date in txtDate, paging 1000
' rows at a time and filling parallel lists of ids and row structs. GetSubscriptionPlan reads a
' single plan row into the tab-separated SubscriptionPlanRec. GetInvoiceItems answers from the
' invoice-item lists when LoadInvoiceItems has already filled them, and only otherwise queries the
' service. Every service call is made right after ThrottlingB4, and runtime errors in the loaders
' and the plan lookup go to an ErrHand block that logs, writes a status line and calls CloseEnd.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports CookComputing.XmlRpc
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "InfusionSoft Business Specific Fields and Methods"


    ''' <summary>
    ''' Looks up one subscription plan by plan id or invoice id and returns True only when a row was
    ''' read. The raw result, its first struct and a reason string come back through the ByRef
    ''' parameters. The local Abort flag carries that success value; it does not mean a cancel.
    ''' </summary>
    Private Function GetSubscriptionPlan(Optional ByVal pId As Integer = -3333, Optional ByVal pInvoiceId As Integer = -3333, Optional ByRef pOutSubscriptionPlanObj As Object = Nothing,
       Optional ByRef pOutSubscriptionPlanStruct As XmlRpcStruct = Nothing, Optional ByRef pOutReason As String = "") As Boolean

        Dim i As Integer, j As Integer, k As Integer, cnt As Integer, CntCols As Integer
        Dim SubscriptionPlanQuery As XmlRpcStruct
        Dim tstr As String = ""
        Dim FldName As String, FldValue As String, FldType As String
        Dim SubTableValue As String = ""
        Dim SubTableName As String = ""
        Dim AccountIdStr, DeviceIdStr, AccountIdInvoice As String
        AccountIdStr = ""
        DeviceIdStr = ""
        AccountIdInvoice = ""
        Dim Abort As Boolean = False

        On Error GoTo ErrHand

        SubscriptionPlanQuery = New XmlRpcStruct
        RetB = 0
        pOutReason = ""

        Dim MsgInfo As String = "Get Subscription Plan Entered Id=" & pId & " Invoice Id=" & pInvoiceId
        fnDebug(MsgInfo, 5, False, True, True, False, False)

        ' Starts SubscriptionPlanRec as a string of tabs only, so callers still see a tab-shaped
        ' record when no plan is found; with UBound 4 it holds three tabs.
        SubscriptionPlanRec = New String(Chr(9), UBound(SubscriptionPlanRetFldsAR) - 1)

        ' At least one id must be positive; with both below 1 only the reason is set and the
        ' function returns False.
        If pId < 1 And pInvoiceId < 1 Then
            pOutReason = "Ids < 1 Id=" & pId & " Invoice Id=" & pInvoiceId
        Else
            SubscriptionPlanQuery.Clear()
            ' The plan id wins: when pId is above 1 the invoice id is not added to the filter.
            If pId > 1 Then
                SubscriptionPlanQuery.Add("Id", pId)
            ElseIf pInvoiceId > 1 Then
                SubscriptionPlanQuery.Add("InvoiceId", pInvoiceId)
            End If

            Console.WriteLine("Getting IS SubscriptionPlan info for invoiceid=" & pInvoiceId)
            ThrottlingB4("Subscription00001_1")
            ' Asks for at most one row from page 0, returning the fields listed in
            ' SubscriptionPlanRetFldsAR.
            pOutSubscriptionPlanObj = TheInterface.Query(APIKey, "SubscriptionPlan", 1, 0, SubscriptionPlanQuery, SubscriptionPlanRetFldsAR)
            ThrottlingAfter()
            cnt = 0

            If pOutSubscriptionPlanObj Is Nothing Then
                MsgInfo = "Get SubscriptionPlan object is nothing"
                fnDebug(MsgInfo, 5, False, True, True, False, False)
                pOutReason = "SubscriptionPlan Obj is nothing "
            End If
            cnt = pOutSubscriptionPlanObj.length()
            MsgInfo = "Get SubscriptionPlan Returned=" & pOutSubscriptionPlanObj.length()
            fnDebug(MsgInfo, 5, False, True, True, False, False)
            If cnt > 0 Then
                i = i
                Abort = True
                If cnt > 1 Then
                    MsgInfo = "Get SubscriptionPlan, > 1 results p Invoice Item Id=" & pInvoiceId & " count=" & cnt
                    fnDebug(MsgInfo, 5, False, True, True, False, False)
                End If
            Else
                ' No rows is not treated as an error: the reason stays empty, the tab-only record
                ' is kept and False is returned.
                If cnt = 0 Then
                    MsgInfo = "Get SubscriptionPlan, 0 results p Invoice Item Id=" & pInvoiceId
                    fnDebug(MsgInfo, 5, False, True, True, False, False)
                    Abort = False
                    GoTo ExitPoint
                End If
            End If

            ' Only the first struct is used, even when the count above was greater than one.
            pOutSubscriptionPlanStruct = pOutSubscriptionPlanObj(0)
            SubscriptionPlanRec = ""
            ' Builds the record with one cleaned value and a trailing tab per requested field, so
            ' fields Id and Name with values 12 and Gold give 12, tab, Gold, tab.
            For i = 0 To UBound(SubscriptionPlanRetFldsAR)
                SubTableValue = ""
                Msg = ""
                ' ReplaceSpecChars returns the cleaned text and reports what it changed through
                ' Msg, which is then logged for that field.
                SubTableValue = ReplaceSpecChars(pOutSubscriptionPlanStruct.Item(SubscriptionPlanRetFldsAR(i)), Msg)

                If Msg <> "" Then
                    MsgInfo = "Get SubscriptionPlan " & SubscriptionPlanRetFldsAR(i) & " Replace Spec Chars msg=" & Msg
                    fnDebug(MsgInfo, 5, False, True, True, False, False)
                End If

                i = i

                SubscriptionPlanRec = SubscriptionPlanRec & SubTableValue & Chr(9)

            Next i
            Abort = True
        End If

ExitPoint:
        ' The exit is logged only in testing mode, and only for a failed lookup or one that set a
        ' reason.
        If Abort = False Or pOutReason <> "" Then
            If MyTesting Then
                MsgInfo = "Get SubscriptionPlan Exit " & Abort & " " & pOutReason
                fnDebug(MsgInfo, 5, False, True, True, False, False)
            End If
        End If
        GetSubscriptionPlan = Abort
        Exit Function

ErrHand:
        ' The message is logged, written as a status line with code 16, and CloseEnd is called; in
        ' testing mode Stop breaks into the debugger first.
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get SubscriptionPlan " & "Err=" & Ern & " " & Erd
        If MyTesting Then Stop
        fnDebug(Msg, 5, False, True, True, False, False)
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Collects every Job row created in the months from JobMonthsBack months before the txtDate
    ''' date up to that date's month. Ids go into JobIDLO and the matching row structs into
    ''' JobRetStructLO at the same index. Both lists are replaced on every call, so earlier results
    ''' are dropped.
    ''' </summary>
    Private Function LoadJobs(ByVal pDateStr As String, Optional ByRef pOutReason As String = "")
        Dim RetCode As String = ""
        Dim UpToCntr, UpToCntr1, UpTo As Integer
        Dim cnt As Integer, CntCols As Integer
        Dim CompareDate As Date, CustInfoStr As String = "", CompareYear, ThePageNumber As Integer
        Dim CurrentDate As Date
        Dim tstr As String = "", tDate1, tDate2, tName As String
        Dim TestStr1 As String = "", FldName As String = "", TestStr As String = ""


        On Error GoTo ErrHand

        RetB = 0
        pOutReason = ""
        JobQuery.Clear()
        JobIDLO = New List(Of Integer)
        JobRetStructLO = New List(Of XmlRpcStruct)

        If pDateStr <> "" Then
            If IsDate(pDateStr) Then
                CurrentDate = CDate(pDateStr)
            Else
                fnDebug("Date invalid " & pDateStr, 5, False, True, True, False, False)
                CurrentDate = Today
            End If
        End If
        ' txtDate may carry a comparison after the date, and the text is cut at the earlier of the
        ' first < and =. For example, 2023-05-15<=x gives 2023-05-15, since < is at 10 and = is at
        ' 11. An unreadable date leaves CompareDate at Date.MinValue.
        If txtDate.Text <> "" Then
            tstr = txtDate.Text
            UpToCntr = tstr.IndexOf("<")
            UpToCntr1 = tstr.IndexOf("=")
            If UpToCntr1 < UpToCntr Then
                UpToCntr = UpToCntr1
            End If
            If UpToCntr > 0 Then
                tstr = VB.Left(tstr, UpToCntr)
            End If
            If IsDate(tstr) Then
                CompareDate = CDate(tstr)
            End If
        End If
        If CompareDate > Date.MinValue Then
            CompareYear = CompareDate.Year()
        End If

        ' Formatting and parsing back drops any time part, so CompareDate is midnight of its day;
        ' an empty or unreadable txtDate falls back to Today.
        tstr = Format(CompareDate, "yyyy-MM-dd")
        CompareDate = CDate(tstr)
        CurrentDate = CompareDate
        If CompareDate = Date.MinValue Then
            CompareDate = Today()
        End If

        ' Walks oldest month first: with JobMonthsBack 2 and a date of 2023-05-15 the filters are
        ' 2023-03%, 2023-04% and 2023-05%, each matching every DateCreated in that month through
        ' the trailing % wildcard.
        For i = JobMonthsBack To 0 Step -1
            CurrentDate = DateAdd(DateInterval.Month, -i, CompareDate)
            If CompareDate > Date.MinValue Then
                JobQuery.Clear()
                tstr = CurrentDate.Year & "-" & Format(CurrentDate.Month, "00") & "%"
                JobQuery.Add("DateCreated", tstr)
                fnDebug("Load Jobs - Changing dates " & tstr, 5, False, True, True, False, False)
            End If

            'step to the next page of 1000 each time
            For ThePageNumber = 0 To 9999
                fnDebug("Load Jobs - Page " & ThePageNumber, 5, False, True, True, False, False)
                ThrottlingB4("LoadJobs" & ThePageNumber)
                ' Fetches page ThePageNumber of up to 1000 rows; a Nothing or empty page ends the
                ' paging for the current month and moves on to the next month.
                Dim JobData = TheInterface.Query(APIKey, "Job", 1000, ThePageNumber, JobQuery, JobRetFldsAR)
                ThrottlingAfter()
                If JobData Is Nothing Then Exit For
                If JobData.length() = 0 Then Exit For

                For Each job As XmlRpcStruct In JobData
                    ' The id and its struct are added together so both lists stay index-aligned.
                    JobIDLO.Add(CInt(job("Id")))
                    JobRetStructLO.Add(job)
                Next
            Next
        Next

        LoadJobs = True  'no relating back to IS so always return true
        tstr = " none"
        If JobIDLO IsNot Nothing Then
            tstr = " count=" & JobIDLO.Count
        End If
        fnDebug("Load Jobs Exit " & LoadJobs & " " & pOutReason & tstr, 5, False, True, True, False, False)
        Exit Function
ErrHand:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get SubscriptionPlan " & "Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        fnDebug(Msg, 5, False, True, True, False, False)
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Uses the same month-by-month, 1000-row paging as LoadJobs, but over InvoiceItem rows and
    ''' InvoiceItemMonthsBack. It fills three index-aligned lists: item ids, their invoice ids and
    ''' the row structs. GetInvoiceItems reads these lists, and the last month's DateCreated filter
    ''' is left in InvoiceItemQuery.
    ''' </summary>
    Private Function LoadInvoiceItems(ByVal pDateStr As String, Optional ByRef pOutReason As String = "")
        Dim RetCode As String = ""
        Dim UpToCntr, UpToCntr1, UpTo As Integer
        Dim cnt As Integer, CntCols As Integer
        Dim CompareDate As Date, CustInfoStr As String = "", CompareYear, ThePageNumber As Integer
        Dim CurrentDate As Date
        Dim tstr As String = "", tDate1, tDate2, tName As String
        Dim TestStr1 As String = "", FldName As String = "", TestStr As String = ""


        On Error GoTo ErrHand

        RetB = 0
        pOutReason = ""
        InvoiceItemQuery.Clear()
        InvoiceItemIDLO = New List(Of Integer)
        InvoiceItemInvoiceIDLO = New List(Of Integer)
        InvoiceItemRetStructLO = New List(Of XmlRpcStruct)

        If pDateStr <> "" Then
            If IsDate(pDateStr) Then
                CurrentDate = CDate(pDateStr)
            Else
                fnDebug("Date invalid " & pDateStr, 5, False, True, True, False, False)
                CurrentDate = Today
            End If
        End If
        If txtDate.Text <> "" Then
            tstr = txtDate.Text
            UpToCntr = tstr.IndexOf("<")
            UpToCntr1 = tstr.IndexOf("=")
            If UpToCntr1 < UpToCntr Then
                UpToCntr = UpToCntr1
            End If
            If UpToCntr > 0 Then
                tstr = VB.Left(tstr, UpToCntr)
            End If
            If IsDate(tstr) Then
                CompareDate = CDate(tstr)
            End If
        End If
        If CompareDate > Date.MinValue Then
            CompareYear = CompareDate.Year()
        End If

        tstr = Format(CompareDate, "yyyy-MM-dd")
        CompareDate = CDate(tstr)
        CurrentDate = CompareDate
        If CompareDate = Date.MinValue Then
            CompareDate = Today()
        End If

        ' With InvoiceItemMonthsBack 0 only the month of the compare date is read.
        For i = InvoiceItemMonthsBack To 0 Step -1
            CurrentDate = DateAdd(DateInterval.Month, -i, CompareDate)
            If CompareDate > Date.MinValue Then
                InvoiceItemQuery.Clear()
                tstr = CurrentDate.Year & "-" & Format(CurrentDate.Month, "00") & "%"
                InvoiceItemQuery.Add("DateCreated", tstr)
                fnDebug("Load InvoiceItems - Changing dates " & tstr, 5, False, True, True, False, False)
            End If

            'step to the next page of 1000 each time
            For ThePageNumber = 0 To 9999
                fnDebug("Load InvoiceItems - Page " & ThePageNumber, 5, False, True, True, False, False)
                ThrottlingB4("LoadInvoiceItems" & ThePageNumber)
                Dim InvoiceItemData = TheInterface.Query(APIKey, "InvoiceItem", 1000, ThePageNumber, InvoiceItemQuery, InvoiceItemsRetFldsAR)
                ThrottlingAfter()
                If InvoiceItemData Is Nothing Then Exit For
                If InvoiceItemData.length() = 0 Then Exit For

                For Each InvoiceItem As XmlRpcStruct In InvoiceItemData
                    ' All three lists get one entry per row, so index n in each describes the same
                    ' invoice item; the invoice id list is the one GetInvoiceItems searches.
                    InvoiceItemIDLO.Add(CInt(InvoiceItem("Id")))
                    InvoiceItemInvoiceIDLO.Add(CInt(InvoiceItem("InvoiceId")))
                    InvoiceItemRetStructLO.Add(InvoiceItem)
                Next
            Next
        Next

        LoadInvoiceItems = True  'no relating back to IS so always return true
        tstr = " none"
        If InvoiceItemIDLO IsNot Nothing Then
            tstr = " count=" & InvoiceItemIDLO.Count
        End If
        fnDebug("Load InvoiceItems Exit " & LoadInvoiceItems & " " & pOutReason & tstr, 5, False, True, True, False, False)
        Exit Function
ErrHand:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get SubscriptionPlan " & "Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        fnDebug(Msg, 5, False, True, True, False, False)
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

#End Region

    ''' <summary>
    ''' Gathers the invoice items of one invoice into pOutInvoiceItemsObj and returns True when the
    ''' lists from LoadInvoiceItems hold at least one; otherwise it falls back to a service query.
    ''' </summary>
    Private Function GetInvoiceItems(ByVal pInvoiceId As Integer, ByRef pOutInvoiceItemsObj As Object) As Boolean


        Dim i As Integer, j As Integer, k As Integer, cnt As Integer, CntCols As Integer
        Dim tstr As String = "", Cntr1 As Integer


        ' Starts with 21 slots and grows as matches are found; the array is trimmed to the match
        ' count before returning.
        pOutInvoiceItemsObj = New Object(20) {}
        'See if already have a list to go through
        If InvoiceItemIDLO IsNot Nothing Then
            'search  the top invoice id
            Dim IdxCntr As Integer = InvoiceItemInvoiceIDLO.IndexOf(pInvoiceId)
            ' IndexOf gives the first item of this invoice, so the scan starts there; if the
            ' invoice is absent the scan starts at 0 and finds nothing. Later items of the same
            ' invoice need not be adjacent, so the scan runs to the end of the list.
            If IdxCntr > -1 Then
                IdxCntr = IdxCntr
            End If
            If IdxCntr < 0 Then
                IdxCntr = 0
            End If
            Dim IndexStart As Integer = IdxCntr
            Dim TheRec As XmlRpcStruct
            For InvoiceItemListIndex As Integer = IndexStart To InvoiceItemRetStructLO.Count - 1
                TheRec = InvoiceItemRetStructLO(InvoiceItemListIndex)
                If pInvoiceId = TheRec("InvoiceId") Then
                    ' When the next slot is past the end, 20 more are added; for example the 22nd
                    ' match, with Cntr1 at 21, grows the array to 42 slots.
                    If Cntr1 > (pOutInvoiceItemsObj.length() - 1) Then
                        ReDim Preserve pOutInvoiceItemsObj(Cntr1 + 20)
                    End If
                    pOutInvoiceItemsObj(Cntr1) = TheRec
                    Cntr1 += 1
                End If
            Next
            If Cntr1 > 0 Then
                ' Trims to exactly Cntr1 entries, so three matches leave indexes 0 to 2.
                ReDim Preserve pOutInvoiceItemsObj(Cntr1 - 1)
                GetInvoiceItems = True
                Exit Function
            End If
        End If


        ' Reached when no lists are loaded or no cached item matched.
        ThrottlingB4("InvoiceItem01000")
        ' Only an empty query gets the InvoiceId filter; a query still holding the DateCreated
        ' filter from LoadInvoiceItems is sent unchanged.
        If InvoiceItemQuery Is Nothing OrElse InvoiceItemQuery.Count = 0 Then
            InvoiceItemQuery.Clear()
            InvoiceItemQuery.Add("InvoiceId", pInvoiceId)
        End If
        'This is currently testing and only set in the load routines.
        pOutInvoiceItemsObj = TheInterface.Query(APIKey, "InvoiceItem", 1000, 0, InvoiceItemQuery, InvoiceItemsRetFldsAR)

ExitPoint:

        ' This path leaves the return value at its default False, with the query result in
        ' pOutInvoiceItemsObj.
        Exit Function
    End Function

End Class
