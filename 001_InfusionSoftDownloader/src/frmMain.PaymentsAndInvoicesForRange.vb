' Runs payment and invoice downloads over whatever the user typed into the id or date box. Each
' method reads txtGeneralId first and uses txtDate only when the id box is empty. It recognizes a
' comma list, a dash range of numbers, a '<=' range of days or a single value, and issues one
' query call per item. The payment methods feed DoPaymentQueryWithInvoicePayment, while the
' invoice method resets the shared InvoiceItemLineAR buffer and feeds
' DoInvoiceQueryAndMatchPaymentandPRINT. Every method disables the form's controls with
' SetCtls(False) before querying and re-enables them on its exit paths, including its On Error
' handler.
Option Strict Off
Option Explicit On

Imports CookComputing.XmlRpc
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Downloads payments together with their invoice payments for the ids or dates on the form. In
    ''' comma lists the first and last flags mark the two ends of the batch. In id ranges and for a
    ''' single id, the id is passed as the eighth argument rather than the first. Returns True once
    ''' a branch finishes. A failing day in a '&lt;=' date range jumps to LupSkip and skips the True
    ''' assignment, so the result is False, while the label and controls are still restored.
    ''' </summary>
    Private Function DoGetPaymentsWithInvoicePayments(Optional ByRef pOutReason As String = "") As Boolean
        On Error GoTo L1

        Dim i As Short
        Dim I2 As Short
        Dim fp As Short
        Dim RunDiff As Short
        Dim SDate As Date
        Dim CDate_Renamed As Date
        Dim SearchDate As Date
        Dim DateFirst As String
        Dim DateSecond As String
        Dim DateTemp As String
        Dim p As Short
        Dim Join_Renamed As String

        Dim RangeAR() As String
        Dim DateRASt As Short
        Dim OrderMinusLng As Long
        Dim OrderMinus As String = ""
        Dim OrderDateSt As String = ""
        Dim OrderNumLng As Long

        Dim RangeStartLng As Integer
        Dim RangeEndLng As Long

        ' The shared range bounds and the RetB status are reset at the start of every run.
        OrderStartLng = 0
        OrderEndLng = 0
        RetB = 0
        pOutReason = ""

        ' When refunds are not included, the accepted payment types array is cleared, so the
        ' comma-joined type filter passed to every query carries no accepted types. Otherwise it
        ' joins PaymentTypesAcceptedAR with commas.
        If DoPaymentRefunds = False Then Join_Renamed = "" : PaymentTypesAcceptedAR = New String(-1) {} : PaymentTypesAcceptedAR = Nothing
        Join_Renamed = Join(PaymentTypesAcceptedAR, ",")

        lblMsg.Text = "Getting Payments "

        SetCtls(False)

        TheContactRespStruct = Nothing
        JobFilterFun = ""

        ' An id entry takes precedence; the date box is consulted only when txtGeneralId is empty.
        If txtGeneralId.Text <> "" Then
            fnDebug("Do Get Payments With Invoice Payments by id=" & txtGeneralId.Text, 5, False, True, True, False, False)

            ' For example, '10,20,30' splits with UBound 2, so three queries run: the first flag
            ' is True only for '10' and the last flag is True only for '30'.
            If InStr(txtGeneralId.Text, ",") > 0 Then
                RangeAR = Split(txtGeneralId.Text, ",")
                DateRASt = UBound(RangeAR)

                If DateRASt > -1 Then
                    For p = 0 To DateRASt
                        If Not DoPaymentQueryWithInvoicePayment(RangeAR(p), "", "", p = 0, p = DateRASt, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then p = p
                    Next
                End If

            ElseIf InStr(txtGeneralId.Text, "-") <> Nothing Then
                ' InStr returns 0 when there is no dash, and 0 compares equal to Nothing, so this
                ' branch runs only when a dash is present.
                fnDebug("Do Get Payments With Invoice Payments by id range " & txtGeneralId.Text, 5, False, True, True, False, False)

                RangeAR = Split(txtGeneralId.Text, "-")
                DateRASt = UBound(RangeAR)

                ' Only a two-part range is processed; '5-9-12' splits into three parts and runs no
                ' queries. Val reads the leading number of each part, so a non-numeric part
                ' becomes 0.
                If DateRASt = 1 Then

                    OrderStartLng = Val(RangeAR(0))
                    OrderEndLng = Val(RangeAR(1))

                    ' The loop step is 2 only when even-only mode is on and the start number is
                    ' even; an odd start forces step 1. With even-only on, '100-106' queries 100,
                    ' 102, 104 and 106, while '101-106' queries all six numbers.
                    RangeStartLng = 2
                    If DoOnlyEvenNumbers = False Then RangeStartLng = 1

                    If OrderStartLng Mod 2 <> 0 Then
                        RangeStartLng = 1
                    End If

                    For OrderNumLng = OrderStartLng To OrderEndLng Step RangeStartLng

                        OrderDateSt = CStr(OrderNumLng)

                        ' The first flag is True only on the starting number, and the last flag is
                        ' always False in this loop.
                        If Not DoPaymentQueryWithInvoicePayment("", "", "", OrderNumLng = OrderStartLng, False, False, SyncedStr, OrderDateSt, DoOnlyCCBol, Join_Renamed, pOutReason) Then
                            p = p
                        End If
                    Next

                End If

            Else
                ' A value with neither a comma nor a dash is sent as one id in the eighth
                ' argument.
                fnDebug("Do Get Payments With Invoice Payments by id else " & txtGeneralId.Text, 5, False, True, True, False, False)
                If Not DoPaymentQueryWithInvoicePayment("", "", "", False, False, False, SyncedStr, txtGeneralId.Text, DoOnlyCCBol, Join_Renamed, pOutReason) Then
                    p = p
                End If

            End If


        ElseIf txtDate.Text <> "" Then

            fnDebug("Do Get Payments With Invoice Payments by date" & txtDate.Text, 5, False, True, True, False, False)

            ' A comma list of dates is passed item by item, as is, with no format check.
            If InStr(txtDate.Text, ",") > 0 Then
                RangeAR = Split(txtDate.Text, ",")
                DateRASt = UBound(RangeAR)

                If DateRASt > -1 Then
                    For p = 0 To DateRASt
                        If Not DoPaymentQueryWithInvoicePayment("", RangeAR(p), "", p = 0, p = DateRASt, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then p = p
                    Next p
                End If

            ElseIf InStr(txtDate.Text, "<=") <> Nothing Then

                ' Both ends must parse with CDate; an unparseable end raises an error that is
                ' handled at L1. RunDiff is the whole-day difference, so a start and end three
                ' days apart give RunDiff 3 and four daily queries, both ends included. An end
                ' before the start gives a negative RunDiff and no queries.
                RangeAR = Split(txtDate.Text, "<=")
                DateRASt = UBound(RangeAR)

                If DateRASt = 1 Then
                    SDate = CDate(RangeAR(0))
                    CDate_Renamed = CDate(RangeAR(1))
                    RunDiff = DateDiff(Microsoft.VisualBasic.DateInterval.Day, SDate, CDate_Renamed)

                    OrderDateSt = RangeAR(0)

                    For p = 0 To RunDiff
                        SearchDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, p, SDate)

                        ' Format 'u' produces the universal sortable 'yyyy-MM-dd HH:mm:ssZ' text.
                        ' Cutting at the first space leaves only the 'yyyy-MM-dd' day part, which
                        ' is passed as the date filter.
                        DateTemp = Format(SearchDate, "u")

                        fp = InStr(DateTemp, " ")
                        If fp > 0 Then
                            DateTemp = Trim(Microsoft.VisualBasic.Left(DateTemp, fp - 1))
                        End If

                        ' A failed day stops the whole range here and makes the method return
                        ' False through LupSkip.
                        If Not DoPaymentQueryWithInvoicePayment("", DateTemp, "", False, False, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then GoTo LupSkip

                    Next

                End If

            Else

                ' A single date value that is neither a list nor a range is passed through
                ' unchanged.
                fnDebug("Do Get Payments With Invoice Payments else ", 5, False, True, True, False, False)
                If Not DoPaymentQueryWithInvoicePayment("", txtDate.Text, "", False, False, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then
                    p = p
                End If

            End If

        Else

            ' With both boxes empty, one query runs with no id or date filter.
            If Not DoPaymentQueryWithInvoicePayment("", "", "", False, False, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then
                p = p
            End If
        End If
        DoGetPaymentsWithInvoicePayments = True

' LupSkip is reached after normal completion and also from a failed day, so the label, exit log
' and control re-enable run in both cases.
LupSkip:
        lblMsg.Text = "Getting Payments Complete"

        fnDebug("Do Get Payments With Invoice Payments Exit " & DoGetPaymentsWithInvoicePayments & " " & pOutReason, 5, False, True, True, False, False)

        SetCtls(True)

        Return DoGetPaymentsWithInvoicePayments
L1:
        ' Any runtime error lands here, and the number and description go into the shared Ern, Erd
        ' and Msg. Under MyTesting the debugger breaks and Resume retries the failing statement.
        ' Otherwise the message is logged, the controls are re-enabled and the function exits with
        ' its default False.
        Ern = Err.Number : Erd = Err.Description : Msg = "cmd Get Payments Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd

        If MyTesting Then Debugger.Break() : Resume
        fnDebug(Msg, 5, False, True, True, False, False)
        SetCtls(True)
        Exit Function
    End Function

    ''' <summary>
    ''' Uses the same input dispatch as DoGetPaymentsWithInvoicePayments, but with an empty
    ''' payment-type filter and no refund handling. It has no even-number step, and in dash ranges
    ''' and single ids the id is passed as the first argument. Query failures are ignored, so it
    ''' returns True whenever no runtime error occurs.
    ''' </summary>
    Private Function DoCmdGetPaymentsNotUsed(Optional ByRef pOutReason As String = "") As Boolean
        On Error GoTo L1
        Dim i As Short
        Dim fp As Short
        Dim RunDiff As Short
        Dim SDate As Date
        Dim CDate_Renamed As Date
        Dim SearchDate As Date
        Dim DateFirst As String
        Dim DateSecond As String
        Dim DateTemp As String
        Dim p As Short
        Dim Join_Renamed As String = ""

        Dim RangeAR() As String
        Dim DateRASt As Short
        Dim OrderMinusLng As Long
        Dim OrderMinus As String = ""
        Dim OrderDateSt As String = ""
        Dim OrderNumLng As Long

        Dim RangeStartLng As Long
        Dim RangeEndLng As Long

        pOutReason = ""

        lblMsg.Text = "Getting Payments "

        SetCtls(False)

        If txtGeneralId.Text <> "" Then

            If InStr(txtGeneralId.Text, ",") > 0 Then
                RangeAR = Split(txtGeneralId.Text, ",")
                DateRASt = UBound(RangeAR)

                If DateRASt > -1 Then
                    For p = 0 To DateRASt
                        If Not DoPaymentQueryWithInvoicePayment(RangeAR(p), "", "", p = 0, p = DateRASt, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then p = p
                    Next
                End If

            ElseIf InStr(txtGeneralId.Text, "-") <> Nothing Then

                RangeAR = Split(txtGeneralId.Text, "-")
                DateRASt = UBound(RangeAR)

                If DateRASt = 1 Then

                    RangeStartLng = Val(RangeAR(0))
                    RangeEndLng = Val(RangeAR(1))

                    ' Here '7-9' queries 7, 8 and 9, with 7 flagged as first and 9 as last.
                    For OrderNumLng = RangeStartLng To RangeEndLng

                        OrderDateSt = CStr(OrderNumLng)

                        If Not DoPaymentQueryWithInvoicePayment(OrderDateSt, "", "", OrderNumLng = RangeStartLng, OrderNumLng = RangeEndLng, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then
                            p = p
                        End If
                    Next OrderNumLng
                End If

            Else
                If Not DoPaymentQueryWithInvoicePayment(txtGeneralId.Text, "", "", False, False, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then
                    p = p
                End If
            End If
        ElseIf txtDate.Text <> "" Then

            If InStr(txtDate.Text, ",") > 0 Then
                RangeAR = Split(txtDate.Text, ",")
                DateRASt = UBound(RangeAR)

                If DateRASt > -1 Then
                    For p = 0 To DateRASt
                        If Not DoPaymentQueryWithInvoicePayment("", RangeAR(p), "", p = 0, p = DateRASt, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then p = p
                    Next p
                End If

            ElseIf InStr(txtDate.Text, "<=") <> Nothing Then

                RangeAR = Split(txtDate.Text, "<=")
                DateRASt = UBound(RangeAR)

                If DateRASt = 1 Then
                    SDate = CDate(RangeAR(0))
                    CDate_Renamed = CDate(RangeAR(1))
                    RunDiff = DateDiff(Microsoft.VisualBasic.DateInterval.Day, SDate, CDate_Renamed)

                    OrderDateSt = RangeAR(0)

                    For p = 0 To RunDiff
                        SearchDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, p, SDate)

                        DateTemp = Format(SearchDate, "u")

                        fp = InStr(DateTemp, " ")
                        If fp > 0 Then
                            DateTemp = Trim(Microsoft.VisualBasic.Left(DateTemp, fp - 1))
                        End If

                        ' Unlike DoGetPaymentsWithInvoicePayments, a failed day here does not stop
                        ' the range.
                        If Not DoPaymentQueryWithInvoicePayment("", DateTemp, "", False, False, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then p = p
                    Next

                End If

            Else

                If Not DoPaymentQueryWithInvoicePayment("", txtDate.Text, "", False, False, False, SyncedStr, "", DoOnlyCCBol, Join_Renamed, pOutReason) Then p = p
            End If

        End If
        DoCmdGetPaymentsNotUsed = True
        lblMsg.Text = "Getting Payments Complete"
        SetCtls(True)

        Exit Function
' Same handling as the other error handlers, returning the default False.
L1:
        Ern = Err.Number : Erd = Err.Description : Msg = "cmd Get Payments Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd

        If MyTesting Then Debugger.Break() : Resume
        fnDebug(Msg, 5, False, True, True, False, False)
        SetCtls(True)
        Exit Function
    End Function

    Private Sub addCon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addCon.Click

    End Sub

    ''' <summary>
    ''' The orders button runs the invoice download, and its result and reason are not used.
    ''' </summary>
    Private Sub cmdGetOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetOrders.Click

        DoSetupAndDoInvoicesAndPaymentForRange()

    End Sub

    ''' <summary>
    ''' Downloads invoices for the ids or dates on the form. Each call to
    ''' DoInvoiceQueryAndMatchPaymentandPRINT is given one id, one day or the whole filter, while
    ''' rows collect in InvoiceItemLineAR. Returns False when a date-list entry is invalid or a
    ''' runtime error occurs. Otherwise it returns True, including when a single-date failure with
    ''' RetB 2 jumps to LupSkip.
    ''' </summary>
    Private Function DoSetupAndDoInvoicesAndPaymentForRange(Optional ByRef pOutReason As String = "") As Boolean
        On Error GoTo L1

        Dim i As Short
        Dim fp As Short
        Dim RunDiff As Short
        Dim SDate As Date
        Dim CDate_Renamed As Date
        Dim SearchDate As Date
        Dim DateFirst As String
        Dim DateSecond As String
        Dim DateTemp As String
        Dim p As Short

        Dim RangeAR() As String
        Dim DateRASt As Short
        Dim OrderMinusLng As Long
        Dim OrderMinus As String = ""
        Dim OrderDateSt As String = ""
        Dim OrderNumLng As Long

        Dim RangeStartLng As Long
        Dim RangeEndLng As Long

        RetB = 0

        pOutReason = ""

        lblMsg.Text = "Getting Invoices "
        fnDebug("Do Setup Invoices And Payment For Range Entered ", 5, False, True, True, False, False)
        SetCtls(False)

        ' The API key is read from txtKey before any query runs.
        APIKey = txtKey.Text
        ' The item buffer restarts with 1001 slots at index 0. The trim after the branches shrinks
        ' it to the number of rows used.
        InvoiceItemNdx = 0
        ReDim InvoiceItemLineAR(1000)

        ' DownloadResult becomes one column of each detail row built in
        ' DoThePaymentsFromDoTheInvoices; it starts as DownloadResultNormalCon for this run.
        DownloadResult = DownloadResultNormalCon

        If txtGeneralId.Text <> "" Then

            If InStr(txtGeneralId.Text, ",") > 0 Then

                RangeAR = Split(txtGeneralId.Text, ",")
                DateRASt = UBound(RangeAR)

                If DateRASt > -1 Then
                    For p = 0 To DateRASt

                        fnDebug("Doing Do Invoice Query And Match Payment and PRINT 222 ", 5, False, True, True, False, False)
                        If RangeAR(p) = "32512" Then
                            p = p
                        End If
                        If Not DoInvoiceQueryAndMatchPaymentandPRINT(RangeAR(p), "", "", p = 0, p = DateRASt, False, SyncedStr, Nothing, Nothing, "", pOutReason) Then p = p


                    Next p
                End If

            ElseIf InStr(txtGeneralId.Text, "-") <> Nothing Then

                RangeAR = Split(txtGeneralId.Text, "-")
                DateRASt = UBound(RangeAR)

                If DateRASt = 1 Then

                    RangeStartLng = Val(RangeAR(0))
                    RangeEndLng = Val(RangeAR(1))

                    For OrderNumLng = RangeStartLng To RangeEndLng

                        OrderDateSt = CStr(OrderNumLng)

                        fnDebug("Doing Do Invoice Query And Match Payment and PRINT 333 ", 5, False, True, True, False, False)
                        If Not DoInvoiceQueryAndMatchPaymentandPRINT(OrderDateSt, "", "", OrderNumLng = RangeStartLng, OrderNumLng = RangeEndLng, False, SyncedStr, Nothing, Nothing, "", pOutReason) Then
                            p = p
                        End If
                    Next
                End If
            Else 'just one ID

                fnDebug("Doing Do Invoice Query And Match Payment and PRINT 444 ", 5, False, True, True, False, False)
                ' A single id passes a literal empty reason, so pOutReason is not updated by this
                ' call.
                If Not DoInvoiceQueryAndMatchPaymentandPRINT(txtGeneralId.Text, "", "", False, False, False, SyncedStr, Nothing, Nothing, "", "") Then
                    p = p
                End If

            End If

        ElseIf txtDate.Text <> "" Then

            If InStr(txtDate.Text, ",") > 0 Then
                RangeAR = Split(txtDate.Text, ",")
                DateRASt = UBound(RangeAR)

                ' All entries are validated before any query runs, so one bad entry aborts the
                ' whole list with an '8,' status line and a False result. An entry that is not
                ' already a date must be exactly eight digits. It is rewritten as 4-2-2 parts, so
                ' '12345678' becomes '1234-56-78', which IsDate then rejects.
                For p = 0 To DateRASt
                    If Microsoft.VisualBasic.IsDate(RangeAR(p)) = False Then
                        If IsNumeric(RangeAR(p)) = False Or Len(RangeAR(p)) <> 8 Then
                            Msg = "Invalid Date format " & CStr(p) & " " & RangeAR(p)
                            StatusWrite("8," & Msg, Microsoft.VisualBasic.OpenMode.Output, True, True, 3, False)
                            SetCtls(True)
                            Return False
                        End If
                        RangeAR(p) = Microsoft.VisualBasic.Left(RangeAR(p), 4) & "-" & Mid(RangeAR(p), 5, 2) & "-" & Mid(RangeAR(p), 7, 2)

                        If Microsoft.VisualBasic.IsDate(RangeAR(p)) = False Then
                            Msg = "Invalid Date format " & CStr(p) & " " & RangeAR(p)
                            StatusWrite("8," & Msg, Microsoft.VisualBasic.OpenMode.Output, True, True, 3, False)
                            SetCtls(True)
                            Return False
                        End If
                    End If
                Next p

                If DateRASt > -1 Then
                    For p = 0 To DateRASt
                        fnDebug("Doing Do Invoice Query And Match Payment and PRINT 555 ", 5, False, True, True, False, False)

                        ' The results of the list queries are not checked.
                        DoInvoiceQueryAndMatchPaymentandPRINT(RangeAR(p), "", "", p = 0, p = DateRASt, False, SyncedStr, Nothing, Nothing, "", "")

                    Next p
                End If

            ElseIf InStr(txtDate.Text, "<=") <> Nothing Then

                RangeAR = Split(txtDate.Text, "<=")
                DateRASt = UBound(RangeAR)

                If DateRASt = 1 Then
                    SDate = CDate(RangeAR(0))
                    CDate_Renamed = CDate(RangeAR(1))
                    RunDiff = DateDiff(Microsoft.VisualBasic.DateInterval.Day, SDate, CDate_Renamed)

                    OrderDateSt = RangeAR(0)

                    For p = 0 To RunDiff
                        SearchDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, p, SDate)

                        DateTemp = Format(SearchDate, "u")

                        fp = InStr(DateTemp, " ")
                        If fp > 0 Then
                            DateTemp = Trim(Microsoft.VisualBasic.Left(DateTemp, fp - 1))
                        End If

                        fnDebug("Doing Do Invoice Query And Match Payment and PRINT 666 ", 5, False, True, True, False, False)
                        ' Here the first and last flags mark the first day (p = 0) and the last
                        ' day (p = RunDiff), and a failed day is only logged.
                        If Not DoInvoiceQueryAndMatchPaymentandPRINT("", DateTemp, "", p = 0, p = RunDiff, False, SyncedStr, Nothing, Nothing, "", pOutReason) Then
                            p = p
                            fnDebug("Doing Do Invoice Query And Match Payment and PRINT 666 FAILED ", 5, False, True, True, False, False)
                        End If

                    Next

                End If

            Else
                fnDebug("Doing Do Invoice Query And Match Payment and PRINT 777  ", 5, False, True, True, False, False)
                If Not DoInvoiceQueryAndMatchPaymentandPRINT("", txtDate.Text, "", False, False, False, SyncedStr, Nothing, Nothing, "", pOutReason) Then

                    ' RetB 2 from the query ends the run at LupSkip, which skips the buffer trim.
                    If RetB = 2 Then
                        GoTo LupSkip
                    End If
                End If
            End If

        Else
            p = p
            fnDebug("Doing Do Invoice Query And Match Payment and PRINT 888 ", 5, False, True, True, False, False)
            ' With no id or date, '%' is sent as the id, with both batch-end flags True.
            If Not DoInvoiceQueryAndMatchPaymentandPRINT("%", "", "", True, True, False, SyncedStr, Nothing, Nothing, "", pOutReason) Then

            End If

        End If

        ' ReDim Preserve to InvoiceItemNdx leaves the upper bound equal to the count. For example,
        ' 37 rows give indexes 0 to 37.
        ReDim Preserve InvoiceItemLineAR(InvoiceItemNdx)

LupSkip:

        fnDebug("Do Setup Invoices And Payment For Range Exit Invoice Item Ndx=" & CStr(InvoiceItemNdx) & " " & pOutReason, 5, False, True, True, False, False)

        lblMsg.Text = "Getting Invoices Complete "
        SetCtls(True)

        Return True
L1:
        ' Same as the other handlers, except that it returns False explicitly after re-enabling
        ' the controls.
        Ern = Err.Number : Erd = Err.Description : Msg = "cmd Get Invoices Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If MyTesting Then Debugger.Break() : Resume

        fnDebug(Msg, 5, False, True, True, False, False)
        SetCtls(True)
        Return False
    End Function

End Class
