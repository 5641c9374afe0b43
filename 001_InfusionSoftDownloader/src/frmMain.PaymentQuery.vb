' Downloads payment records from the remote API over XML-RPC and turns each one into a tracked,
' enriched row for the rest of the export. The query criteria come from the optional filters. The
' returned rows are walked twice. The first pass records every row that carries a RefundId in
' static arrays that last across calls. The second pass filters each row by type, links refunds to
' the payment and Credit row they reverse, loads card and contact data, and runs the per-invoice
' query. Each surviving row is added to PaymentCollection keyed by its Id and written into the
' form-level tracking arrays at PaymentNdx. Runtime errors go to one handler that either resumes
' or writes a status line and calls CloseEnd.
Imports Scripting
Imports System.Runtime.InteropServices.Marshal

Imports CookComputing.XmlRpc

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the second pass runs to the end; early exits through PROC_EXIT return
    ''' False. pOutReason is cleared on entry and carries the reason back to the caller. pSyncedStr
    ''' is ByVal, so upper-casing it below stays local.
    ''' </summary>
    Private Function DoPaymentQueryWithInvoicePayment(Optional ByVal pID As String = "", Optional ByVal pDate As String = "", Optional ByVal pContactId As String = "", Optional ByVal pOpen As Boolean = False, Optional ByVal pCLose As Boolean = False, Optional ByVal pWrite As Boolean = False, Optional ByVal pSyncedStr As String = "", Optional ByVal pInvoiceId As String = "", Optional ByVal pOnlyCC As Boolean = True, Optional ByVal pPayTypes As String = "", Optional ByRef pOutReason As String = "") As Boolean
        ' LoadCnt is scratch storage reused throughout: it holds the row count, an index from
        ' Array.IndexOf, an invoice id and a loop counter, so read each use in its own context.
        Dim InvCnt As Int32, LoadCnt As Int32 = 0, PayID2InvoiceId As Int32 = 0, PaymentID1RefundId As Int32 = 0
        Dim PaymentID1ChargeId As String, PayContId As String, RefundPayType As String, PayOld As Boolean, RefundPayAmt As Double, PayDate As Date
        Dim PaymentRetStruct6Refund As XmlRpcStruct, ConInvoiceId As String, ContactId As String, TempPayAmt As Double, TempContId As String, TempPayDate As Date
        Dim CurPaymentId As String, Cnt As Int32, TempPayType As String, PayPayType As String
        Dim TempPayAR() As String
        Dim CountOfNoCont As Int32, PaymentObj As Object, PaymentCriteriaStruct As XmlRpcStruct
        Dim PaymentID1 As String = ""
        Dim PaymentID1InvoiceId As String, OnlyOnePayType As String, CreditPayType As String
        Dim PayID As String = ""
        Dim CCNumberORef As String = ""
        Dim LoadStr As String, PaymentRefundQueryObj As Object
        Dim PaymentForRefundStruct As XmlRpcStruct, PaymentRefundSearchStruct As XmlRpcStruct

        PaymentID1InvoiceId = ""
        OnlyOnePayType = ""
        CreditPayType = ""
        CountOfNoCont = 0
        PaymentCriteriaStruct = New XmlRpcStruct
        TempPayAR = Nothing
        PayPayType = ""
        ContactId = pContactId
        ConInvoiceId = ""
        CurPaymentId = ""
        pOutReason = ""
        ' From here on every runtime error jumps to PROC_ERR, including XML-RPC faults that
        ' surface as error 5 with a tagged description.
        On Error GoTo PROC_ERR

        fnDebug("Do Payment Query WIth Invoice Payment Entered " & pID & " date=" & pDate & " c=" & pContactId, 5, False, True, True, False, False)
        ' The temporary output name is built only once, from TempID plus the chosen output file
        ' name; it is moved to the real name when pCLose is set.
        If TempFFn = "" Then TempFFn = TempID & txtOutFFn.Text

        SetCtls(False)

        ' Clearing this means the contact is loaded at most once per call: the load below runs
        ' only while it is Nothing, so the first contact reached is reused for later rows.
        TheContactRespStruct = Nothing
        PaymentCriteriaStruct.Clear()
        If MyTesting Then

        End If

        ' pOnlyCC is not counted as a criterion here, so a call with only its default True still
        ' exits with False and this reason.
        If pID = "" And pInvoiceId = "" And pContactId = "" And pDate = "" And pPayTypes = "" Then
            pOutReason = "Do Payment Query with Invoice Payment - No criteria for payments query. All blank "
            GoTo PROC_EXIT
        End If

        If pContactId <> "" Then
            PaymentCriteriaStruct.Add("ContactID", pContactId)
        End If

        'docs say need % at end of date to query 
        If pDate <> "" Then
            PaymentID1 = pDate
            ' The wildcard is added only when the value has none, so a plain day becomes a prefix
            ' match and a caller-supplied pattern is left alone.
            If InStr(PaymentID1, "%") = 0 Then PaymentID1 = PaymentID1 & "%"
            PaymentCriteriaStruct.Add("PayDate", PaymentID1)
        End If

        ' Id is always put in the criteria; "%" matches every Id when no single payment is asked
        ' for.
        If pID <> "" Then
            PaymentCriteriaStruct.Add("Id", pID)
        Else
            PaymentCriteriaStruct.Add("Id", "%")
        End If

        If pInvoiceId <> "" Then
            PaymentCriteriaStruct.Add("InvoiceId", pInvoiceId)
        End If

        pSyncedStr = UCase(pSyncedStr)
        ' Values starting with T, Y or 1 after upper-casing add Synced = 0; any other non-empty
        ' text adds Synced = 1, and blank adds nothing.
        If pSyncedStr <> "" Then
            If pSyncedStr.StartsWith("T") = True Then
                PaymentCriteriaStruct.Add("Synced", 0)
            ElseIf pSyncedStr.StartsWith("Y") = True Then
                PaymentCriteriaStruct.Add("Synced", 0)
            ElseIf pSyncedStr.StartsWith("1") = True Then
                PaymentCriteriaStruct.Add("Synced", 0)
            Else
                PaymentCriteriaStruct.Add("Synced", 1)
            End If
        End If

        ' pOnlyCC takes precedence, so pPayTypes is ignored whenever it is True.
        If pOnlyCC = True Then
            'We changed the api and added the % to the end of the next line 2/2/2011
            PaymentCriteriaStruct.Add("PayType", "Credit Card%")
        ElseIf pPayTypes <> "" Then
            ' A single type such as "Check" goes to the server as criteria. A list such as
            ' "Check,Refund" splits into two entries, is not sent, and is filtered row by row in
            ' the second pass through TempPayAR.
            TempPayAR = Split(pPayTypes, ",")
            sarCnt = UBound(TempPayAR)
            If TempPayAR.Length <= 1 Then
                PaymentCriteriaStruct.Add("PayType", pPayTypes)
            End If
        End If

        PayContId = ""
        PaymentID1ChargeId = ""

        ' A missing key writes status code 16 and calls CloseEnd before any remote query is
        ' attempted.
        If APIKey = "" Then
            Msg = "API Key is missing (2)"
            fnDebug(Msg, 5, False, True, True, False, False)
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If

        PaymentObj = GetPaymentsFromIS(PaymentCriteriaStruct, PaymentRetFldsAR, "Payment", 1000, 0, True, DoInvoicePaymentsWithPaymentsBol, True, pOutReason)
        ' No result object ends the call with False; pOutReason is whatever GetPaymentsFromIS set.
        If PaymentObj Is Nothing = True Then
            fnDebug("Do Payment Query With Invoice Payment - Payment Obj is nothing invoiceId=" & pInvoiceId, 5, False, True, True, False, False)
            GoTo PROC_EXIT
        End If
        ' LoadCnt now holds the row count. The first pass never changes it, so the record
        ' templates below are sized from it.
        LoadCnt = PaymentObj.length

        Results.Text &= " Payment Success  ID: " & vbCrLf

        InvCnt = 0
        TempPayType = ""
        RefundPayType = ""
        TempPayAmt = 0
        RefundPayAmt = 0
        Cnt = 0

        ' These are Static, so they are allocated only on the first call and PayCnt1 keeps growing
        ' across calls. Refund lookups can therefore match rows recorded by earlier queries.
        Static PayRefInvoiceIdAR() As String = Nothing
        Static PaymentRefundIdAR(), PaymentIdAR(), PaymentChargeIdAR() As Integer
        Static PayCnt1 As Integer

        If PayRefInvoiceIdAR Is Nothing = True Then
            PayCnt1 = 0
            ' Each array starts with 21 slots, indexes 0 to 20, and all four share the PayCnt1
            ' index.
            ReDim PaymentRefundIdAR(PayCnt1 + 20)
            ReDim PayRefInvoiceIdAR(PayCnt1 + 20)
            ReDim PaymentIdAR(PayCnt1 + 20)
            ReDim PaymentChargeIdAR(PayCnt1 + 20)
        End If

        ' First pass: rows with a non-zero RefundId record their RefundId, Id, InvoiceId and
        ' ChargeId. The second pass finds the payment a refund reversed by searching
        ' PaymentRefundIdAR for the refund row's own Id.
        For Each PaymentRetStruct In PaymentObj
            If PaymentRetStruct Is Nothing = True Then
                fnDebug("Do Payment Query With Invoice Payment - Payment Ret Struct is nothing. Obj len=" & PaymentObj.length, 5, False, True, True, False, False)
            Else
                PaymentID1 = CStr(PaymentRetStruct("RefundId"))
                CurPaymentId = CStr(PaymentRetStruct("Id"))
                If CurPaymentId = "31777" Then LoadCnt = LoadCnt
                If Val(PaymentID1) <> 0 Then

                    ' When PayCnt1 reaches the current length, for example 21, all four arrays are
                    ' grown together to PayCnt1 + 20, keeping existing entries, so the shared
                    ' index stays valid.
                    If PayCnt1 >= PaymentRefundIdAR.Length Then
                        ReDim Preserve PaymentRefundIdAR(PayCnt1 + 20)
                        ReDim Preserve PayRefInvoiceIdAR(PayCnt1 + 20)
                        ReDim Preserve PaymentIdAR(PayCnt1 + 20)
                        ReDim Preserve PaymentChargeIdAR(PayCnt1 + 20)
                    End If

                    PaymentRefundIdAR(PayCnt1) = PaymentRetStruct("RefundId")
                    PaymentIdAR(PayCnt1) = PaymentRetStruct("Id")
                    PayRefInvoiceIdAR(PayCnt1) = PaymentRetStruct("InvoiceId")
                    PaymentChargeIdAR(PayCnt1) = PaymentRetStruct("ChargeId")
                    If PaymentChargeIdAR(PayCnt1) = "30134" Then LoadCnt = LoadCnt
                    ' An invoice id of "0" is replaced by the one found from the payment's note,
                    ' so later refund lookups get a usable invoice.
                    If PayRefInvoiceIdAR(PayCnt1) = "0" Then
                        ConInvoiceId = GetInvoiceIdFromPayNote(CurPaymentId, , pOutReason)
                        TheInvoiceId = ConInvoiceId
                        PayRefInvoiceIdAR(PayCnt1) = ConInvoiceId
                    End If
                    PayCnt1 += 1
                End If
            End If
        Next

        LoadCnt = LoadCnt
        If DoRecurringOrder Then RecurringOrderRec = New String(CChar(vbTab), UBound(RecurringOrderRetFldsAR) + 1) ': This is to hold the related Recurring Order info.
        ' The templates are strings of delimiter characters, one per field slot. With 10 payment
        ' fields and 5 invoice-payment fields, PaymentRec gets 9 + 4 + 4 = 17 delimiters.
        PaymentRec = New String(CChar(TheDlm), UBound(PaymentRetFldsAR) + UBound(InvoicePaymentRetFldsAR) + 4)
        ' The card template also grows with the row count: 5 card fields and 3 rows give 4 + 1 + 3
        ' + 1 = 9 delimiters, followed by CChargeRec.
        CreditCardRec = New String(CChar(TheDlm), UBound(CreditCardRetFldsAR) + 1 + LoadCnt + 1)
        CreditCardRec &= CChargeRec
        ' Second pass: each non-Nothing row increments Cnt before any filtering, so skipped rows
        ' still advance it.
        For Each PaymentRetStruct In PaymentObj

            CurPaymentId = ""
            If PaymentRetStruct Is Nothing = True Then
                fnDebug("Do Payment Query With Invoice Payment - Ret Struct is nothing, cnt=" & PaymentObj.length, 5, False, True, True, False, False)

            Else
                PayOld = False
                Cnt += 1
                ' Per-row state is reset so that a refund's OldPaymentCon marking and a previous
                ' row's card object do not carry over.
                DownloadResult = DownloadResultNormalCon
                CreditCardObj = Nothing

                JobFilterFun = ""
                PayContId = PaymentRetStruct("ContactId")

                CurPaymentId = PaymentRetStruct("Id")
                If CurPaymentId = "31777" Then LoadCnt = LoadCnt
                ThePaymentId = CurPaymentId
                LoadCnt = LoadCnt

                If PaymentRetStruct("Id") = "30406" Then LoadCnt = LoadCnt

                If JobFilterTag <> "" AndAlso JobFilterVal <> "" Then
                    If SkipPaymentIfNoJob = True Then
                        'This function will add the skipped to FAILURE STATUS!. It is so we only check once per payment. 
                        If IsPaymentFilteredOut(pOutReason) Then GoTo ContinueNextPaymentRet
                    End If
                End If

                PayPayType = PaymentRetStruct("PayType")

                ' The server already limited rows to card payments, so the type filter below is
                ' bypassed.
                If pOnlyCC = True Then
                    GoTo DoPaymentProcess
                End If

                ' The filter applies only to a multi-type list. The first listed type goes
                ' straight to processing, and any other listed type falls through to
                ' DoPaymentProcess as well. A type not in the list is skipped. For example, with
                ' "Credit Card,Refund", a "Check" row gives IndexOf -1 and is skipped.
                If TempPayAR Is Nothing = True Then
                ElseIf TempPayAR.Length > 1 Then
                    If PayPayType = TempPayAR(0) Then
                        GoTo DoPaymentProcess
                    End If
                    PayID2InvoiceId = PayCnt1
                    LoadCnt = Array.IndexOf(TempPayAR, PayPayType)

                    If LoadCnt > -1 Then
                        If PayPayType <> "Refund" Then
                            LoadCnt = LoadCnt
                        End If

                    ElseIf PayPayType <> "Credit" AndAlso PayPayType <> "Adjustment" AndAlso PayContId = "1787765" Then
                        LoadCnt = LoadCnt
                        GoTo ContinueNextPaymentRet
                    Else
                        GoTo ContinueNextPaymentRet
                    End If

                End If
' The 1900 dates act as sentinels, so a refund/credit date comparison never matches on values left
' from the previous row.
DoPaymentProcess:
                TempContId = ""
                TempPayType = ""
                TempPayDate = #1/1/1900#
                PayDate = #1/1/1900#
                RefundPayType = ""
                TempPayAmt = 0
                RefundPayAmt = 0

                PaymentID1ChargeId = PaymentRetStruct("ChargeId")
                ' A zero or non-numeric ChargeId becomes blank, so the card lookup below runs
                ' without a charge filter.
                If Val(PaymentID1ChargeId) = 0 Then PaymentID1ChargeId = ""

                LoadStr = ""
                PayOld = False
                PaymentRetStruct6Refund = Nothing
                ' A refund with no invoice of its own is given the invoice and charge of the
                ' payment it reversed. That payment is found first among the rows recorded in the
                ' first pass whose RefundId equals this refund's Id, and otherwise by a second
                ' remote query on RefundId.
                If PayPayType = "Refund" AndAlso DoPaymentRefunds = True Then
                    LoadStr = PaymentRetStruct("ContactId")
                    If PayID2InvoiceId = 64958 Then LoadCnt = LoadCnt
                    PaymentID1RefundId = PaymentRetStruct("Id")
                    PaymentID1InvoiceId = PaymentRetStruct("InvoiceId")
                    If Val(PaymentID1InvoiceId) = 0 Then
                        LoadCnt = Array.IndexOf(PaymentRefundIdAR, PaymentID1RefundId)
                        If LoadCnt < 0 Then

                            LoadCnt = LoadCnt

                            PaymentRefundSearchStruct = New XmlRpcStruct
                            PaymentRefundSearchStruct.Add("RefundId", PaymentID1RefundId)

                            If DoInvoicePaymentsWithPaymentsBol = True Then
                                fnDebug("DO Payment Query With Invoice Payment, Doing get payment for refund id=" & PaymentID1RefundId & " Payment id=" & PaymentRetStruct("Id") & " Doing IS query", 5, False, True, True, False, False)
                            End If
                            ' Only the first returned row is used. Its InvoiceId and ChargeId
                            ' overwrite the refund row's values, and more than one result is only
                            ' logged.
                            PaymentRefundQueryObj = GetPaymentsFromIS(PaymentRefundSearchStruct, PaymentRetFldsAR, "Payment", 1000, 0, True, DoInvoicePaymentsWithPaymentsBol, False, pOutReason)

                            If PaymentRefundQueryObj IsNot Nothing AndAlso PaymentRefundQueryObj.length > 0 Then
                                LoadCnt = PaymentRefundQueryObj.length
                                If LoadCnt > 0 Then
                                    PaymentForRefundStruct = PaymentRefundQueryObj(0)
                                    If PaymentForRefundStruct Is Nothing = True Then
                                        pOutReason = "Do Payment Query With Invoice Payment - Payment For Refund Struct is nothing even though the object has a count=" & LoadCnt & " RefundId=" & PaymentID1RefundId & " Payment id=" & PaymentRetStruct("Id")
                                        TheStatusWriteMsg &= vbCrLf & "4," & pOutReason
                                        fnDebug(pOutReason, 5, False, True, True, False, False)

                                    Else

                                        'We need to reset the PaymentInvoice to original payment invoice for the delete to work later.
                                        LoadCnt = PaymentForRefundStruct("InvoiceId")
                                        PayID2InvoiceId = PaymentForRefundStruct("ChargeId")
                                        PaymentID1InvoiceId = PaymentForRefundStruct("PayDate")
                                        PayID = PaymentForRefundStruct("PayAmt")

                                        PaymentRetStruct("InvoiceId") = LoadCnt
                                        PaymentRetStruct("ChargeId") = PayID2InvoiceId

                                        If PaymentRefundQueryObj.length > 1 Then
                                            fnDebug("DPQWIP, multiple payments refund using first id=" & PaymentID1RefundId, 5, False, True, True, False, False)
                                        End If
                                    End If

                                    'Must set type so that it doesn't skip the refund that uses this to find the payment that was refunded.
                                    DownloadResult = OldPaymentCon
                                Else
                                    fnDebug("DO Payment Query With Invoice Payment, payments not found for refund id=" & PaymentID1RefundId, 5, False, True, True, False, False)
                                End If
                            Else
                                fnDebug("DO Payment Query With Invoice Payment, did not get payment id for refund id=" & PaymentID1RefundId, 5, False, True, True, False, False)
                            End If

                        ElseIf PayRefInvoiceIdAR(LoadCnt) <> "" AndAlso PayRefInvoiceIdAR(LoadCnt).Contains(",") Then
                            fnDebug("**** WARNING *****  multiple invoices for refund. Using first InvoiceId only " & PayRefInvoiceIdAR(LoadCnt) & " Payment Id=" & CurPaymentId, 5, False, True, True, False, False)
                            sAR = Split(PayRefInvoiceIdAR(LoadCnt), ",")
                            PayID2InvoiceId = CInt(Val(sAR(0)))
                            PaymentRetStruct("InvoiceId") = PayID2InvoiceId
                            PaymentRetStruct("ChargeId") = PaymentChargeIdAR(LoadCnt)

                        Else
                            ' Val of a blank entry gives 0, so the refund row keeps a zero invoice
                            ' and may take the credit's invoice further down.
                            PayID2InvoiceId = CInt(Val(PayRefInvoiceIdAR(LoadCnt)))
                            PaymentRetStruct("InvoiceId") = PayID2InvoiceId
                            PaymentRetStruct("ChargeId") = PaymentChargeIdAR(LoadCnt)
                        End If
                    End If

                    TempContId = PaymentRetStruct("ContactId")
                    TempPayAmt = Val(PaymentRetStruct("PayAmt"))
                    PaymentID1 = PaymentRetStruct("PayDate")
                    ' Only the text before the first space is kept, dropping any time part, so a
                    ' refund and a credit on the same day compare equal as dates.
                    sAR = Split(PaymentID1, " ")
                    TempPayDate = sAR(0)
                    If TempContId = "64958" Then LoadCnt = LoadCnt

                    ' Cnt was already incremented, so when no earlier row was Nothing,
                    ' PaymentObj(Cnt) is the row just after this refund. With 5 rows, the refund
                    ' at index 2 (Cnt 3) checks index 3. The refund at index 3 (Cnt 4) fails 5 < 5
                    ' and falls to the full scan.
                    If Cnt + 1 < PaymentObj.Length Then
                        PaymentRetStruct6Refund = PaymentObj(Cnt)
                        CreditPayType = PaymentRetStruct6Refund("PayType")
                        If PaymentRetStruct6Refund("PayType") = "Credit" Then
                            RefundPayType = PaymentRetStruct6Refund("ContactId")
                            RefundPayAmt = Val(PaymentRetStruct6Refund("PayAmt"))
                            PaymentID1 = PaymentRetStruct6Refund("PayDate")
                            sAR = Split(PaymentID1, " ")
                            PayDate = sAR(0)

                            ' A following Credit row for the same contact on the same day is
                            ' accepted without comparing amounts, and the full scan is skipped.
                            If TempContId = RefundPayType Then
                                LoadCnt = LoadCnt
                                If TempPayDate <> PayDate Then
                                    LoadCnt = LoadCnt
                                    fnDebug("Do Payment QUery WIth Invoice Payment - (next) Refund date <> credit Payment Id=" & PaymentRetStruct("Id") & " Credit date=" & PayDate & " refund=" & TempPayDate & " ContactId=" & TempContId, 5, False, True, True, False, False)
                                Else
                                    PayOld = True
                                    LoadCnt = LoadCnt
                                    GoTo CheckPayOtherProcess
                                End If
                            End If

                        End If

                    End If

                    ' Full scan: every Credit row for the same contact on the same day sets PayOld
                    ' and becomes the candidate. A later match replaces an earlier one unless a
                    ' credit whose amount is the exact negation, such as 25 against -25, ends the
                    ' scan first.
                    If PayOld = False Then
                        For Each PaymentRetStruct6Refund In PaymentObj
                            CreditPayType = PaymentRetStruct6Refund("PayType")
                            If PaymentRetStruct6Refund("PayType") = "Credit" Then
                                RefundPayType = PaymentRetStruct6Refund("ContactId")
                                If RefundPayType = "1787765" Then LoadCnt = LoadCnt

                                RefundPayAmt = Val(PaymentRetStruct6Refund("PayAmt"))
                                PaymentID1 = PaymentRetStruct6Refund("PayDate")
                                sAR = Split(PaymentID1, " ")
                                PayDate = sAR(0)

                                If TempContId = RefundPayType Then
                                    LoadCnt = LoadCnt
                                    If RefundPayType = "1787765" Then LoadCnt = LoadCnt
                                    If TempPayDate <> PayDate Then
                                        LoadCnt = LoadCnt
                                        fnDebug("Do Payment QUery WIth Invoice Payment - Refund date <> credit Payment Id=" & PaymentRetStruct("Id") & " Credit date=" & PayDate & " refund=" & TempPayDate & " ContactId=" & TempContId, 5, False, True, True, False, False)
                                    Else

                                        PayOld = True
                                        PaymentRetStruct4Credit = PaymentRetStruct6Refund

                                        If TempPayAmt = -RefundPayAmt Then
                                            LoadCnt = LoadCnt
                                            Exit For
                                        End If

                                        fnDebug("Do Payment QUery WIth Invoice Payment - Refund amt <> credit Payment Id=" & PaymentRetStruct("Id") & " Credit amt=" & RefundPayAmt & " refund=" & TempPayAmt & " ContactId=" & TempContId, 5, False, True, True, False, False)

                                    End If
                                End If
                                LoadCnt = LoadCnt

                            End If
                            LoadCnt = LoadCnt
                        Next
                        If PayOld Then PaymentRetStruct6Refund = PaymentRetStruct4Credit 'the credit matched, not the loop's last payment

                    End If

' An unmatched refund is only reported through TheStatusWriteMsg and still goes on to be processed
' and collected.
CheckPayOtherProcess:
                    If PayOld = False Then
                        LoadCnt = LoadCnt
                        Msg = "Refund not found in this Payment collection Id=" & PaymentRetStruct("Id")
                        fnDebug("Do Payment Query WIth Invoice Payment - " & Msg, 5, False, True, True, False, False)
                        TheStatusWriteMsg &= vbCrLf & Msg
                    Else
                        If PaymentRetStruct("InvoiceId") <> 0 Then
                            fnDebug("Do Payment QUery WIth Invoice Payment - Refund Invoice not 0 " & PaymentRetStruct("InvoiceId"), 5, False, True, True, False, False)
                        End If
                        ' A refund that still has invoice 0 takes the matched credit's invoice. On
                        ' the next-row path that credit is the following row; on the scan path it
                        ' is the restored PaymentRetStruct4Credit.
                        If PaymentRetStruct("InvoiceId") = 0 Then
                            'If 0 it doesn't have an invoice then use the credit invoice ID.
                            PaymentRetStruct("InvoiceId") = PaymentRetStruct6Refund("InvoiceId")
                        End If

                    End If
                End If

                ' A failed card lookup is logged only for card payments with a positive charge id;
                ' the row is processed either way.
                If GetCreditCardSub(PayContId, TheDlm, CCNumberORef, "", "", PaymentID1ChargeId) = False Then
                    LoadCnt = LoadCnt

                    If PaymentRetStruct("PayType").ToString.StartsWith("Credit Card") = True Then
                        If Val(PaymentID1ChargeId) > 0 Then
                            fnDebug("DPQWIP, Credit Card info not found " & CCNumberORef & "PaymentId=" & CurPaymentId & " ContactId=" & PayContId, 5, False, True, True, False, False)
                        End If
                    End If
                End If

                ' The four tracking arrays share PaymentNdx and grow together by 500 slots once
                ' PaymentNdx passes the upper bound.
                If PaymentNdx > UBound(TrackPaymentIDAR) Then
                    ReDim Preserve TrackPaymentIDAR(PaymentNdx + 500)
                    ReDim Preserve PaymentInvoiceIDAR(PaymentNdx + 500)
                    ReDim Preserve PaymentIDWasWrittenAR(PaymentNdx + 500)
                    ReDim Preserve TrackPaymentInvoiceIdAR(PaymentNdx + 500)
                End If

                InvCnt += 1

                CurPaymentId = PaymentRetStruct("Id")
                ThePaymentId = CurPaymentId
                LoadCnt = LoadCnt

                ContactId = pContactId
                ConInvoiceId = ""

                ConInvoiceId = PaymentRetStruct("InvoiceId")
                TheInvoiceId = ConInvoiceId
                If CurPaymentId = "30806" Then LoadCnt = LoadCnt
                ' Val treats blank and non-numeric text as 0, so those cases also fall back to the
                ' invoice id read from the payment note.
                If Val(ConInvoiceId) = 0 Then
                    ConInvoiceId = GetInvoiceIdFromPayNote(CurPaymentId, , pOutReason)
                    TheInvoiceId = ConInvoiceId
                End If
                ContactId = pContactId

                If ContactId = "" Then
                    ContactId = PaymentRetStruct("ContactId")
                End If

                ' CCNumberORef now holds the payment amount text. A zero amount skips the rest of
                ' the row, so it is neither queried nor collected, although InvCnt has already
                ' counted it.
                CCNumberORef = PaymentRetStruct("PayAmt")

                If Val(CCNumberORef) = 0 Then
                    GoTo ContinueNextPayment
                End If
                If TheContactRespStruct Is Nothing = True Then
                    If ContactId <> "" Then
                        ' The contact load is wrapped in the throttling calls. When no card was
                        ' found for this row, the card is looked up again by contact alone, with
                        ' no charge id.
                        ThrottlingB4("ContactLoad2_4 ")
                        TheContactRespStruct = TheInterface.ContactLoad(APIKey, ContactId, ContactRetFldsAR)
                        ThrottlingAfter()
                        If CreditCardObj Is Nothing = True Then
                            If GetCreditCardSub(ContactId, TheDlm, CCNumberORef, "", "", "") = False Then
                                LoadCnt = LoadCnt
                            End If

                        End If

                    End If

                End If

                If ConInvoiceId = "31446" Then LoadCnt = LoadCnt

                If ConInvoiceId <> "" Then
                    ' A payment spread over several invoices is handled as the one invoice the
                    ' caller asked for; this is blank when pInvoiceId was not given.
                    If ConInvoiceId.Contains(",") = True Then
                        'Do only 1 invoice even though the payment has multiple invoices.
                        ConInvoiceId = pInvoiceId
                    End If
                End If

                ' A RetB of 2 left by either helper aborts the whole call with False; any other
                ' failure lets the row continue.
                If DoInvoicePaymentQuery(pID, pDate, ContactId, pOpen, pCLose, pWrite, ConInvoiceId, CCNumberORef, CurPaymentId, pOutReason) = False Then
                    If RetB = 2 Then GoTo PROC_EXIT
                End If

                If AddFldsToPaymentStruct(PaymentRetStruct, pOutReason) = False Then
                    If RetB = 2 Then GoTo PROC_EXIT
                End If

                PaymentID1 = ""

                ' Each field value is followed by the invoice-paying list and the amount list, and
                ' both lists are appended once more at the end. With two fields this gives v1, L,
                ' A, v2, L, A, L, A, each followed by the delimiter.
                For LoadCnt = 0 To UBound(PaymentRetFldsAR)
                    PayID = PaymentRetStruct(PaymentRetFldsAR(LoadCnt))
                    PaymentID1 = PaymentID1 & PayID & TheDlm & PaymentRetStruct("LorveTorInvoicePayingList") & TheDlm & PaymentRetStruct("LorveTorInvoicePaymentAmtList") & TheDlm
                Next

                PaymentID1 &= PaymentRetStruct("LorveTorInvoicePayingList") & TheDlm & PaymentRetStruct("LorveTorInvoicePaymentAmtList") & TheDlm

                ' A comma-separated invoice id is tracked under the caller's pInvoiceId instead of
                ' the list.
                If CStr(PaymentRetStruct("InvoiceId")).contains(",") Then
                    PaymentInvoiceIDAR(PaymentNdx) = pInvoiceId
                Else
                    PaymentInvoiceIDAR(PaymentNdx) = PaymentRetStruct("InvoiceId")
                End If
                TrackPaymentIDAR(PaymentNdx) = PaymentRetStruct("Id")

                TrackPaymentInvoiceIdAR(PaymentNdx) = PaymentRetStruct("InvoiceId") & "/" & PaymentRetStruct("PayNote") & "/" & PaymentRetStruct("PayType")

                If TrackPaymentIDAR(PaymentNdx) = "30806" Then LoadCnt = LoadCnt

                ' PaymentRetStruct4Credit is cleared so the next refund's scan does not reuse this
                ' row's matched credit.
                PaymentRetStruct4Credit = Nothing
                RefundID = PaymentRetStruct("RefundId")

                ' PaymentNdx advances only for a new Id. A duplicate is logged, and its tracking
                ' slots are overwritten by the next collected row.
                If PaymentCollection.Contains(TrackPaymentIDAR(PaymentNdx)) = False Then

                    PaymentCollection.Add(PaymentRetStruct, TrackPaymentIDAR(PaymentNdx), Nothing, Nothing)

                    PaymentNdx = PaymentNdx + 1
                Else
                    fnDebug("Do Payment Query with Invoice Payment has duplicate key=" & TrackPaymentIDAR(PaymentNdx), 5, False, True, True, False, False)

                End If
            End If

' Both labels mark the end of a row; jumps to either skip the rest of that row and move on to the
' next one.
ContinueNextPayment:
ContinueNextPaymentRet:
        Next

        ' True is set only here, after the second pass completes without an early exit.
        DoPaymentQueryWithInvoicePayment = True
PROC_EXIT:

        fnDebug("Do Payment Query with Invoice Payment Exit " & DoPaymentQueryWithInvoicePayment & " " & pOutReason & " Ndx=" & PaymentNdx & ", InvCnt=" & InvCnt, 5, False, True, True, False, False)

        ' File number 2 is closed, and the temporary output is moved to the chosen output name
        ' when the two differ. In testing the debugger breaks and the call returns False instead.
        If pCLose = True Then
            FileClose(2)

            If MyTesting = True Then
                Debugger.Break()
                Return False

            ElseIf TempFFn <> txtOutFFn.Text Then
                SysFileObj.MoveFile(TempFFn, txtOutFFn.Text)

            End If

        End If
        Return DoPaymentQueryWithInvoicePayment

' Error 5 with [RecordNotFound] is counted and skipped by resuming at the next statement.
' [InvalidKey] and an unresolved host name write status code 16 and call CloseEnd. ThrottleErr
' returning True retries the failing statement. Any other error writes status 16 and calls
' CloseEnd.
PROC_ERR:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Payment Query Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        fnDebug(Msg, 5, False, True, True, False, False)

        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            CountOfNoCont += 1
            Resume Next

        End If

        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            ' In testing, [InvalidKey] breaks into the debugger and Resume retries the same
            ' statement instead of writing the status.
            If MyTesting = True Then
                Debugger.Break()
                Resume
            End If

            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()

        End If

        If Ern = 5 AndAlso InStr(Erd, "remote name could not be resolved") > 0 Then
            Msg = "It appears that the host name is invalid " & Msg
            StatusWrite("16, " & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()

        End If

        If MyTesting = True Then

            If Ern = 5 AndAlso InStr(Erd, "[InvalidKey]") > 0 Then
                StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
                CloseEnd()
            End If
            Debugger.Break()
            Resume
            Resume Next
        End If
        fnDebug(Msg, 5, False, True, True, False, False)

        ' Resume re-runs the statement that failed, so a throttled remote call is retried in
        ' place.
        If ThrottleErr(Ern, Erd, "") = True Then Resume

        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()

    End Function
End Class
