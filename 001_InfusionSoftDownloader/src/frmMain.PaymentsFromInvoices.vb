' Turns the downloaded payments for the current invoice into tab-separated detail lines written to
' file number 2. Each payment in PaymentCollection whose comma-separated InvoiceId list contains
' InvoiceInvoiceId contributes its cleaned fields, then either the fields of the first matching
' invoice payment or padding. Customer, invoice item, product, result and order columns follow,
' and the line is then printed or queued as a duplicate. The code depends on state set before the
' call: the collections, InvoiceInvoiceId, InvoiceId, the Ret structs, TheDlm, PayCnt, PayDetNdx,
' the Dup arrays and InvoiceItemNdx, which it advances in place. Every printed line is also passed
' to MarkWritten.
Option Strict Off
Option Explicit On

Imports CookComputing.XmlRpc

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
#Region "Vars"

#End Region


    ''' <summary>
    ''' Returns True when all lines are produced, and False when MarkWritten fails with RetB 2.
    ''' pNotFndCnt counts '[RecordNotFound]' errors skipped by the handler. pOutSs receives the
    ''' padding used for a payment without a matching invoice payment.
    ''' </summary>
    Private Function DoThePaymentsFromDoTheInvoices(ByRef pOutSs As String, ByRef pNotFndCnt As Integer, Optional ByVal pWrite As Boolean = True, Optional ByRef pOutReason As String = "") As Boolean
        Dim Str As String
        Dim R As Boolean
        Dim InvCollectCnt As Integer
        Dim PCnt As Integer
        Dim IPCnt As Integer
        Dim sPayToFld As String
        Dim sInvoiceInvoiceId As String
        Dim iPayCnt As Short
        Dim sRefundId As String
        Dim sPayType As String
        Dim t As Boolean
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim sInvoiceId As String
        Dim sInvoicePaymentInvoiceID As String
        Dim PaymentInvoiceId As String
        Dim Dups As Boolean

        s1 = ""
        s2 = ""
        s3 = ""
        Str = ""
        sPayToFld = ""
        sInvoicePaymentInvoiceID = ""

        On Error GoTo L1
        RetB = 0
        pOutReason = ""
        pOutSs = ""
        iPayCnt = 0
        sInvoiceId = ""
        sInvoiceInvoiceId = ""

        PCnt = PaymentCollection.Count
        InvCollectCnt = InvoicePaymentCollection.Count
        If PCnt <> InvCollectCnt Then
            PCnt = PCnt
        End If

        PaymentInvoiceId = ""
        ' PaymentRetStruct is shared state reassigned by this loop. iPayCnt counts every payment
        ' examined, whether it matches or not.
        For Each PaymentRetStruct In PaymentCollection
            iPayCnt = iPayCnt + 1
            sInvoiceId = PaymentRetStruct.Item("InvoiceId")
            PaymentInvoiceId = PaymentRetStruct.Item("Id")
            If PaymentInvoiceId = "33201" OrElse PaymentInvoiceId = "0" Then
                PCnt = PCnt
            End If

            Str = ""
            ' DetRec starts empty for each payment, so each line holds only this payment's
            ' columns.
            DetRec = ""
            'If it has the selected invoice id
            '		parse  invoiceids{"invoiceids":["12599,12328,12654,12823", "13085,13104,13100,12890,13068,13107,13041", "12433", "12461,12707", "12476,13084,12888,12993", "13065", "", "", "", "13076", "12847", "12855", "13121", "13008,13138", "12965", "13188", "13086,13229", "12885", "", "", "12930", "13156"]}	XmlRpcStruct

            Dim arInvIds() As String
            ' Array.IndexOf needs an exact element match. With an InvoiceId of '12599,12328' and
            ' an InvoiceInvoiceId of '12328' the index is 1 and the payment is used, whereas
            ' '1232' would not match. PCnt is reused for this index and later as a loop counter.
            arInvIds = Split(sInvoiceId, ",")
            PCnt = Array.IndexOf(arInvIds, InvoiceInvoiceId)
            If PCnt >= 0 Then
                sRefundId = PaymentRetStruct.Item("RefundId")
                sPayType = PaymentRetStruct.Item("PayType")
                fnDebug("DIQAMPAP, Invoice ID found " & InvoiceInvoiceId, 5, False, True, True, False, False)
                'do pay totals
                If PayCnt > 0 Then
                    PCnt = PCnt
                    ' From the second matching payment onward, a PayDetAR slot is filled. The
                    ' array is grown to upper bound PayDetNdx + 4 when the index passes its end.
                    If PayDetNdx > UBound(PayDetAR) Then
                        'UPGRADE_WARNING: Couldn't resolve default property of object PayDetAR(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        ReDim Preserve PayDetAR(PayDetNdx + 4)
                    End If
                    PayDetAR(PayDetNdx) = Str
                    PayDetNdx = PayDetNdx + 1
                End If
                PayCnt = PayCnt + 1

                PayFnd = True
                Str = ""
                ' Each configured payment field is passed through ReplaceSpecChars, and any
                ' non-empty Msg it returns is logged. When MaxFldSize is above 10, a longer value
                ' is replaced by a length notice; a MaxFldSize of 10 or less disables the cap.
                For PCnt = 0 To UBound(PaymentRetFldsAR)
                    Msg = ""
                    s1 = ReplaceSpecChars(PaymentRetStruct.Item(PaymentRetFldsAR(PCnt)), Msg)
                    If Msg <> "" Then
                        fnDebug("Do the Payments From Do The Invoices  " & PaymentRetFldsAR(PCnt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                    End If
                    If Len(s1) > MaxFldSize And MaxFldSize > 10 Then
                        fnDebug("Do the Payments From Do The Invoices B " & PaymentRetFldsAR(PCnt), 5, False, True, True, False, False)
                        s1 = "** Fld len " & Len(s1) & "  exceeded max size of " & MaxFldSize
                    End If
                    Str = Str & s1 & TheDlm
                Next PCnt
                ' The two list fields are always appended after the configured payment fields,
                ' each followed by a delimiter.
                Str = Str & PaymentRetStruct.Item("LorveTorInvoicePayingList") & TheDlm & PaymentRetStruct.Item("LorveTorInvoicePaymentAmtList") & TheDlm

                If iPayCnt > InvoicePaymentCollection.Count Then
                    fnDebug("DIQAMPAP, Pay Ptr > IPCount " & CStr(iPayCnt) & " " & CStr(InvoicePaymentCollection.Count), 5, False, True, True, False, False)
                End If

                R = False
                sInvoicePaymentInvoiceID = ""
                ' Only the first invoice payment whose InvoiceId equals InvoiceInvoiceId is used.
                ' Exit For stops the search, and R records whether a match was found.
                For Each InvoicePaymentRetStruct In InvoicePaymentCollection
                    sInvoicePaymentInvoiceID = InvoicePaymentRetStruct.Item("InvoiceId")
                    If sInvoicePaymentInvoiceID = "13056" Then
                        PCnt = PCnt
                    End If
                    If sInvoicePaymentInvoiceID = InvoiceInvoiceId Then
                        If sInvoicePaymentInvoiceID = "13056" Then
                            PCnt = PCnt
                        End If
                        R = True
                        PayFnd = True

                        fnDebug("DIQAMPAP, Invoice Payment Invoice ID found " & sInvoicePaymentInvoiceID, 5, False, True, True, False, False)
                        For PCnt = 0 To UBound(InvoicePaymentRetFldsAR)
                            'UPGRADE_WARNING: Couldn't resolve default property of object InvoicePaymentRetStruct(InvoicePaymentRetFldsAR(PCnt)). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            Msg = ""
                            s1 = ReplaceSpecChars(InvoicePaymentRetStruct.Item(InvoicePaymentRetFldsAR(PCnt)), Msg)
                            If Msg <> "" Then
                                fnDebug("Do the Payments From Do The Invoices 2 " & InvoicePaymentRetFldsAR(PCnt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                            End If

                            Str = Str & s1 & TheDlm
                        Next PCnt
                        Exit For
                    End If
                Next InvoicePaymentRetStruct
                sAR = Split(Str, TheDlm)
                sarCnt = UBound(sAR)
                If Not R Then
                    fnDebug("Do Invoice And Match Payment No MATCH Payment / Invoice Payment InvoicePaymentInvoiceID=" & sInvoicePaymentInvoiceID & ",InvoiceInvoiceId=" & InvoiceInvoiceId, 5, False, True, True, False, False)
                    ' Without a match, pOutSs is UBound(InvoicePaymentRetFldsAR) + 2 copies of the
                    ' first character of TheDlm, and one more delimiter follows it. With five
                    ' invoice-payment fields (UBound 4), that is six delimiters plus one, seven in
                    ' all.
                    pOutSs = New String(CChar(TheDlm), UBound(InvoicePaymentRetFldsAR) + 2)
                    Str = Str & pOutSs & TheDlm
                End If
                fnDebug("Do Invoice And Match Payment PayPtr=" & CStr(iPayCnt) & ",PayCnt=" & CStr(PayCnt), 5, False, True, True, False, False)

                SaveDetRecB4Pay = DetRec

                DetRec = DetRec & Str

                ' The customer and invoice item helpers receive DetRec and SaveDetRecAfterPay
                ' along with the contact, invoice and item structs; the strings they return are
                ' not kept.
                s2 = GetCustDetailsFromRetFlds(DetRec, SaveDetRecAfterPay, TheContactRespStruct, InvoiceRetStruct, "")
                PCnt = PCnt

                s1 = ""
                s1 = GetInvoiceItemsRetFlds(DetRec, SaveDetRecAfterPay, InvoiceRetStruct, InvoiceItemsRetStruct)
                ' s2 is emptied before the pay-plan lookup, and the column appended after
                ' DownloadResult is s2, not the lookup's return value in s3. IsPayPlan is reset
                ' for each line.
                s2 = ""
                s3 = ""
                IsPayPlan = False
                If DoPayPlan Then
                    If InvoiceId <> "" Then
                        s3 = GetPayPlanDet(s2, InvoiceId)
                    End If
                End If

                If InvoiceId = "31446" Then
                    PCnt = PCnt
                End If

                ' The row continues with the product program, full price, download result and s2,
                ' then one extra delimiter and OrderItemRec.
                DetRec = DetRec & ProductProgram & TheDlm & ProductFullPrice & TheDlm & DownloadResult & TheDlm & s2 & TheDlm
                DetRec = DetRec & TheDlm & OrderItemRec

                SaveDetRecAfterPay = SaveDetRecAfterPay & ProductProgram & TheDlm & ProductFullPrice & TheDlm & DownloadResult & TheDlm & s2 & TheDlm
                ' Every TheDlm becomes a tab here, so RecurringOrderRec, appended later in the
                ' write branch, keeps its own characters.
                DetRec = Replace(DetRec, TheDlm, vbTab)

                ' The id of the first written payment is stored in DupDonePayIdsAR(0). A later
                ' matching payment with a different id is not printed: if its id is not yet
                ' listed, the id is recorded and its line is queued in DupPayRecs2bWrittenAR.
                ' Empty entries never count as a match. DupDonePayIdsAR must already hold at least
                ' one slot, because element 0 is read.
                Dups = False
                If PayCnt > 1 AndAlso PaymentInvoiceId <> DupDonePayIdsAR(0) Then
                    For PCnt = 0 To DupDOnePayIdsNdx - 1
                        If PaymentInvoiceId = DupDonePayIdsAR(PCnt) Then
                            If DupDonePayIdsAR(PCnt) <> "" Then
                                Dups = True
                                Exit For
                            End If
                        End If
                    Next PCnt
                    If Not Dups Then
                        'Add to saved returned pay id array
                        If DupPayRecsNdx > UBound(DupPayIdsAR) Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object DupPayIdsAR(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            ReDim Preserve DupPayIdsAR(DupPayRecsNdx + 4)
                            'UPGRADE_WARNING: Couldn't resolve default property of object DupPayRecs2bWrittenAR(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            ReDim Preserve DupPayRecs2bWrittenAR(DupPayRecsNdx + 4)
                            'UPGRADE_WARNING: Couldn't resolve default property of object DupDonePayIdsAR(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            ReDim Preserve DupDonePayIdsAR(DupPayRecsNdx + 4)
                        End If
                        ' The three Dup arrays grow together, keyed on DupPayRecsNdx, while the
                        ' ids are stored at DupDOnePayIdsNdx.
                        DupDonePayIdsAR(DupDOnePayIdsNdx) = PaymentInvoiceId
                        DupDOnePayIdsNdx = DupDOnePayIdsNdx + 1

                        DupPayRecs2bWrittenAR(DupPayRecsNdx) = DetRec
                        DupPayRecsNdx = DupPayRecsNdx + 1
                    End If
                Else
                    ' This branch runs when PayCnt is 1 or the payment repeats the first stored
                    ' id. It records the first id if slot 0 is empty and appends
                    ' RecurringOrderRec. The line then goes to file 2, InvoiceItemLineAR and
                    ' MarkWritten unless IsToIgnore excludes the invoice.
                    If DupDonePayIdsAR(0) = "" Then
                        DupDonePayIdsAR(0) = PaymentInvoiceId
                        DupDOnePayIdsNdx = 1
                    End If
                    DetRec = DetRec & RecurringOrderRec
                    If DetRec = SaveDetRec Then
                        PCnt = PCnt
                    End If

                    InvoiceId = InvoiceId
                    If InvoiceId = "31446" Then
                        PCnt = PCnt
                    End If

                    If Not IsToIgnore(InvoiceId) Then
                        'write the line
                        PrintLine(2, DetRec)
                        OutCnt = OutCnt + 1
                        InvoiceItemLineAR(InvoiceItemNdx) = DetRec
                        InvoiceItemNdx = InvoiceItemNdx + 1
                        If Not MarkWritten(DetRec, pOutReason) Then
                            ' RetB 2 from MarkWritten aborts through ExitPoint with t still False.
                            If RetB = 2 Then
                                GoTo ExitPoint
                            End If
                        End If
                    Else
                        fnDebug("DTPFDTI, write Ignoring invoice id " & InvoiceId, 5, False, True, True, False, False)
                    End If
                End If
                ' SaveDetRec keeps the last line built, for the duplicate comparison in the
                ' no-payment branch.
                SaveDetRec = DetRec
                sAR = Split(Str, TheDlm)
                sarCnt = UBound(sAR)

                PCnt = PCnt

                sAR = Split(CreditCardRec, TheDlm)
                sarCnt = UBound(sAR)
                PCnt = PCnt

            End If
        Next PaymentRetStruct
        ' With no invoice payments at all, one extra line is built after the loop. It is padded
        ' with PaymentRetFldsAR.Length + InvoicePaymentRetFldsAR.Length + 2 delimiters, so 10 and
        ' 5 fields give 17. The padding is appended to whatever Str and DetRec still hold from the
        ' last payment examined.
        If InvoicePaymentCollection.Count = 0 Then
            Str = Str & New String(CChar(TheDlm), PaymentRetFldsAR.Length + InvoicePaymentRetFldsAR.Length + 2)

            DetRec = DetRec & Str

            s2 = GetCustDetailsFromRetFlds(DetRec, SaveDetRecAfterPay, TheContactRespStruct, InvoiceRetStruct, "")
            PCnt = PCnt
            s1 = ""
            s1 = GetInvoiceItemsRetFlds(DetRec, SaveDetRecAfterPay, InvoiceRetStruct, InvoiceItemsRetStruct)
            s2 = ""
            s3 = ""
            IsPayPlan = False
            If DoPayPlan Then
                If InvoiceId <> "" Then
                    s3 = GetPayPlanDet(s2, InvoiceId)
                End If
            End If

            If InvoiceId = "31446" Then
                PCnt = PCnt
            End If

            DetRec = DetRec & ProductProgram & TheDlm & ProductFullPrice & TheDlm & DownloadResult & TheDlm & s2 & TheDlm

            ' Here OrderItemRec follows a tab rather than TheDlm, and RecurringOrderRec is
            ' appended before the tab replacement.
            DetRec = DetRec & vbTab & OrderItemRec

            SaveDetRecAfterPay = SaveDetRecAfterPay & ProductProgram & TheDlm & ProductFullPrice & TheDlm & DownloadResult & TheDlm & s2 & TheDlm

            DetRec = DetRec & RecurringOrderRec
            DetRec = Replace(DetRec, TheDlm, vbTab)
            If DetRec = SaveDetRec Then
                ' if this is a dup
                PCnt = PCnt
            End If
            ' The printed copy is skipped for ignored invoices, but the line still goes into
            ' InvoiceItemLineAR and is passed to MarkWritten below.
            If Not IsToIgnore(InvoiceId) Then
                PrintLine(2, DetRec)
                OutCnt = OutCnt + 1
                If Not MarkWritten(DetRec, pOutReason) Then
                    If RetB = 2 Then
                        GoTo ExitPoint
                    End If
                End If
            End If
            InvoiceItemLineAR(InvoiceItemNdx) = DetRec
            InvoiceItemNdx = InvoiceItemNdx + 1
            If Not MarkWritten(DetRec, pOutReason) Then
                If RetB = 2 Then
                    GoTo ExitPoint
                End If
            End If
            SaveDetRec = DetRec

            sAR = Split(Str, TheDlm)
            sarCnt = UBound(sAR)

            PCnt = PCnt

            sAR = Split(CreditCardRec, TheDlm)
            sarCnt = UBound(sAR)
            PCnt = PCnt
            DetRec = ""
        End If
        PayCnt = PayCnt
        ' Within this method PayCnt advances only for matching payments, so this branch builds the
        ' line for an invoice that none of them paid. The padding count, the sum of the two
        ' UBounds + 4, equals the combined field count + 2. The padding is dropped when neither
        ' DoPayments nor DoPaymentsHdr is set.
        If PayCnt = 0 Then
            'with no payments just use the orderitem
            Str = New String(CChar(TheDlm), UBound(PaymentRetFldsAR) + UBound(InvoicePaymentRetFldsAR) + 4)

            SaveDetRecB4Pay = DetRec
            If Not DoPayments AndAlso Not DoPaymentsHdr Then
                Str = ""
            Else
                DetRec = DetRec & Str
            End If
            s2 = GetCustDetailsFromRetFlds(DetRec, SaveDetRecAfterPay, TheContactRespStruct, InvoiceRetStruct, "")
            PCnt = PCnt

            s1 = ""
            s1 = GetInvoiceItemsRetFlds(DetRec, SaveDetRecAfterPay, InvoiceRetStruct, InvoiceItemsRetStruct)

            s2 = ""
            s3 = ""
            IsPayPlan = False
            If DoPayPlan Then
                If InvoiceId <> "" Then
                    s3 = GetPayPlanDet(s2, InvoiceId)
                End If
            End If
            If MyTesting Then
            End If
            If InvoiceId = "31446" Then
                PCnt = PCnt
            End If

            DetRec = DetRec & ProductProgram & TheDlm & ProductFullPrice & TheDlm & DownloadResult & TheDlm & s2 & TheDlm
            If MyTesting Then
            End If
            DetRec = DetRec & TheDlm & OrderItemRec
            If MyTesting Then
            End If
            SaveDetRecAfterPay = SaveDetRecAfterPay & ProductProgram & TheDlm & ProductFullPrice & TheDlm & DownloadResult & TheDlm & s2 & TheDlm

            DetRec = DetRec & RecurringOrderRec
            DetRec = Replace(DetRec, TheDlm, vbTab)

            ' A line identical to the previous SaveDetRec is not printed again.
            If DetRec = SaveDetRec Then
                ' if this is a dup
                PCnt = PCnt
            Else
                If Not IsToIgnore(InvoiceId) Then
                    PrintLine(2, DetRec)
                    OutCnt = OutCnt + 1
                    If Not MarkWritten(DetRec, pOutReason) Then
                        If RetB = 2 Then
                            GoTo ExitPoint
                        End If
                    End If
                End If

            End If
            SaveDetRec = DetRec
            DetRec = ""
            InvoiceItemLineAR(InvoiceItemNdx) = DetRec
            InvoiceItemNdx = InvoiceItemNdx + 1
        End If
        t = True
' ExitPoint is reached normally with t True, or after a MarkWritten failure with t False. The
' result is logged together with the item index and PayCnt.
ExitPoint:
        fnDebug("Do the Payments From Do The Invoices Exit " & t & " " & pOutReason & " InvoiceItemNdx=" & CStr(InvoiceItemNdx) & " PayCnt=" & CStr(PayCnt), 5, False, True, True, False, False)
        'UPGRADE_WARNING: Couldn't resolve default property of object DoThePaymentsFromDoTheInvoices. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'

        DoThePaymentsFromDoTheInvoices = t

        Exit Function
L1:
        ' Error 5 whose description contains '[InvalidKey]' writes a '16,' status and calls
        ' CloseEnd. '[RecordNotFound]' increments pNotFndCnt, and Resume Next continues after the
        ' failing statement. Under MyTesting any other error stops in the debugger and retries.
        ' Otherwise it is logged, written as a '16,' status, and CloseEnd is called.
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do The Payments From Invoice Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                pNotFndCnt = pNotFndCnt + 1
                Resume Next
            End If
            Stop
            Resume
        Else
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                pNotFndCnt = pNotFndCnt + 1
                Resume Next
            End If

        End If
        fnDebug(Msg, 5, False, True, True, False, False)
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
        Exit Function
    End Function



End Class
