' These helpers of the invoice step share form-level state instead of passing results back.
' doTheInvoicesDoPaymentCol scans PaymentCollection for payments on the current invoice. For each
' counted payment it stores the Id in DupPayIdsAR and raises DupPayCnt. DoTheInvoicesDoDupCnt
' reads DupPayCnt and writes the pending lines in DupPayRecs2bWrittenAR to file 2.
' DoTheInvoicesInvCnt writes a "MissingInvoice" row for a payment whose invoice was not found, and
' DoTheInvoicesGetProduct fills the Product* fields for one item key. Each ends in the same
' handler, which logs, writes a "16," status and calls CloseEnd.
Imports CookComputing.XmlRpc

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the pass finishes. If MarkWritten fails with RetB = 2, the jump to
    ''' FuncExit skips the assignment, so the result stays False.
    ''' </summary>
    Private Function DoTheInvoicesDoDupCnt(Optional ByRef pOutReason As String = "") As Boolean
        Dim Cnt, FoundAt, CntCnt As Int32
        Dim Alin As String = ""
        Dim myerr, Message As String
        Dim mystr, mystr2, mystr3 As String
        Dim mystr4 As String = ""
        Dim mystr5 As String = ""
        mystr = ""
        mystr2 = ""
        mystr3 = ""
        On Error GoTo LocalError
        pOutReason = ""
        ' Only more than one counted payment triggers writing here. A count of 0 or 1 writes
        ' nothing in this method.
        If DupPayCnt > 1 Then 'same invoice more than 1 payment
            CommonStub.fnDebug("Do The Invoices, duplicate pay cnt " & DupPayCnt, 5, False, True, True, False, False)
            For FoundAt = 0 To UBound(DupPayRecs2bWrittenAR)
                ' An empty slot counts as already written and is skipped.
                If Not DupPayRecs2bWrittenAR(FoundAt) = "" Then
                    Alin = DupPayRecs2bWrittenAR(FoundAt)
                    ' The status column is filled only when LorveTorStatusCol is set (above -1)
                    ' and lies within the split line. With LorveTorStatusCol 7 and a six-field
                    ' line (sarCnt 5), the line is written unchanged.
                    If LorveTorStatusCol > -1 Then
                        sAR = Split(Alin, vbTab)
                        sarCnt = UBound(sAR)
                        If LorveTorStatusCol <= sarCnt Then
                            If sAR(LorveTorStatusCol) = "" Then
                                ' Field 4 of the tab-split line holds the pay type. A "Refund"
                                ' line gets OldPayment3Con in the status column, and any other
                                ' line gets OldInvoiceCon.
                                If sAR(4) = "Refund" Then
                                    sAR(LorveTorStatusCol) = OldPayment3Con
                                Else
                                    sAR(LorveTorStatusCol) = OldInvoiceCon
                                End If
                                ' The rejoined line is stored back in the array, so the filled
                                ' status stays there as well as in Alin.
                                DupPayRecs2bWrittenAR(FoundAt) = Join(sAR, vbTab)
                                Alin = DupPayRecs2bWrittenAR(FoundAt)
                            Else
                                FoundAt = FoundAt
                            End If
                        Else
                            FoundAt = FoundAt
                        End If
                    Else
                        FoundAt = FoundAt
                    End If
                    ' RecurringOrderRec is added only to the local copy being printed, never to
                    ' the stored array entry.
                    Alin &= RecurringOrderRec
                    ' The ignore check uses the form-level InvoiceId, so every line in the loop is
                    ' kept or skipped together.
                    If Not IsToIgnore(InvoiceId) Then
                        ' File number 2 must already be open for PrintLine to succeed.
                        PrintLine(2, Alin)
                        OutCnt += 1
                        ' Only a MarkWritten failure with RetB = 2 stops the loop. Any other
                        ' failure moves on to the next line.
                        If Not MarkWritten(Alin, pOutReason) Then
                            If RetB = 2 Then
                                '2=eof
                                GoTo FuncExit
                            End If
                        End If
                    End If
                Else
                    FoundAt = FoundAt 'already done
                End If
            Next
        ElseIf DupPayCnt = 0 Then
            'no payments, have it in the invoice loop
            FoundAt = FoundAt
        ElseIf DupPayCnt = 1 Then
            '  Paymenttype is not refund but there is the problem that sometimes only one payment of several is loaded by other payment end of time which makes 2 write
            '  had a backout invoice with 3 write, 2 without prod cat.
            mystr3 = CStr(PaymentRetStruct("PayType"))
            ' With exactly one payment, PayType and ContactId are read from PaymentRetStruct,
            ' which holds whatever payment the last scan left in it. Nothing is written for this
            ' case.
            mystr2 = CStr(PaymentRetStruct("ContactId"))
            If mystr3 = "Refund" Then
                FoundAt = FoundAt 'paystatus, paytype is reason.
            End If
            FoundAt = FoundAt
        End If
        DoTheInvoicesDoDupCnt = True

FuncExit:
        ' Runs on both the normal path and the RetB = 2 early exit, logging the result and the
        ' reason.
        CommonStub.fnDebug("Do The Invoices Do Dup Cnt Exit " & DoTheInvoicesDoDupCnt & " " & pOutReason, 5, False, True, True, False, False)
        Exit Function


' The handler keeps the error in the form-level Ern/Erd and builds Msg with WhereAt. In MyTesting
' mode, a RecordNotFound error (Err 5 with "[RecordNotFound]") skips the break. Any other error
' stops in the debugger, and Resume retries the failing line. Outside testing, control goes
' straight to RNF.
LocalError:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do the Invoices Do Dup Cnt Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                GoTo RNF
            End If
            Stop
            Resume
        End If
RNF:
        CommonStub.fnDebug(Msg, 5, False, True, True, False, False)
        ' The "16," prefix marks this as a failure status. CloseEnd is called after the status is
        ' written.
        CommonStub.StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Acts only when pSyncedStr is empty, meaning the payment has no matching invoice. It builds a
    ''' row of the payment fields, then the two invoice lists, then the invoice-payment fields, each
    ''' followed by TheDlm. After them come empty invoice columns and a "MissingInvoice" tag.
    ''' </summary>
    Private Function DoTheInvoicesInvCnt(ByRef pSyncedStr As String, ByRef pPaymentRetStruct As XmlRpcStruct, _
         ByRef pid As String, ByRef pInvoicePaymentRetStruct As XmlRpcStruct, Optional ByRef pOutReason As String = "") As Boolean
        Dim Cnt, FoundAt, CntCnt As Int32
        Dim Alin As String = ""
        Dim myerr As String, Message As Object
        Dim mystr, mystr2, mystr3 As String
        Dim mystr4 As String = ""
        Dim mystr5 As String = ""
        mystr = ""
        mystr2 = ""
        mystr3 = ""
        On Error GoTo LocalError
        If pSyncedStr = "" Then
            CommonStub.fnDebug("Do Invoice Query And Match Payment and PRINT - Invoice not found " & pid, 5, False, True, True, False, False)
            Message = New String(TheDlm, UBound(PaymentRetFldsAR) + UBound(InvoicePaymentRetFldsAR) + 4)
            Dim FndTotPaidCol As Int16 = 0 'displayed totalpaid and want to work with it
            PayFnd = False
            Message = ""
            'note: Payment needs (paid) total amt to be compared to total invoice amount
            For FoundAt = 0 To UBound(PaymentRetFldsAR)

                Msg = ""
                ' ReplaceSpecChars returns the cleaned value and puts a note in Msg when it
                ' changed something, which is why Msg is cleared first.
                mystr = ReplaceSpecChars(CStr(pPaymentRetStruct(PaymentRetFldsAR(FoundAt))), Msg)
                If Not Msg = "" Then
                    CommonStub.fnDebug("Do the Invoices  " & PaymentRetFldsAR(FoundAt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If

                ' Length capping applies only when MaxFldSize is above 10. With MaxFldSize 50, an
                ' 80-character value becomes "** Fld len 80  exceeded max size of 50". With
                ' MaxFldSize 10 or less, values pass unchanged.
                If Len(mystr) > MaxFldSize And MaxFldSize > 10 Then
                    CommonStub.fnDebug("Do the Invoices max size hit in payments " & PaymentRetFldsAR(FoundAt) & " len=" & Len(mystr), 5, False, True, True, False, False)
                    mystr = "** Fld len " & Len(mystr) & "  exceeded max size of " & CStr(MaxFldSize)
                End If
                Message = Message & mystr & TheDlm

            Next
            ' These two list fields come from the form-level PaymentRetStruct, not from the
            ' pPaymentRetStruct argument.
            Message = Message & PaymentRetStruct("LorveTorInvoicePayingList") & TheDlm & PaymentRetStruct("LorveTorInvoicePaymentAmtList") & TheDlm
            For FoundAt = 0 To UBound(InvoicePaymentRetFldsAR) 'note: no check for duplicate payments because we are using process.
                Msg = ""
                mystr = ReplaceSpecChars(CStr(pInvoicePaymentRetStruct(InvoicePaymentRetFldsAR(FoundAt))), Msg)
                If Not Msg = "" Then
                    CommonStub.fnDebug("Do the Invoices 2 " & InvoicePaymentRetFldsAR(FoundAt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If

                If Len(mystr) > MaxFldSize And MaxFldSize > 10 Then
                    CommonStub.fnDebug("Do the Invoices  2B " & InvoicePaymentRetFldsAR(FoundAt) & " Len=" & Len(mystr), 5, False, True, True, False, False)
                    mystr = "** Fld len " & Len(mystr) & "  exceeded max size of " & CStr(MaxFldSize)
                End If
                Message = Message & mystr & TheDlm
            Next
            ' Sets the shared sAR/sarCnt from the built row, overwriting whatever a caller left in
            ' them.
            sAR = Split(CStr(Message), TheDlm)
            sarCnt = UBound(sAR)
            ' InvoiceCols tabs stand in for the missing invoice columns, so the tag lands in the
            ' column after them. With InvoiceCols 3, the row ends
            ' "…<tab><tab><tab>MissingInvoice".
            Alin = New String(ControlChars.Tab, InvoiceCols)
            ' Only logs. The row is still printed below.
            If Not DoPayments Or Not DoPaymentsHdr Then
                CommonStub.fnDebug("Do The invoices, Payment with no invoice but not doing payments " & vbCrLf & Message, 5, False, True, True, False, False)
            End If
            If Not IsToIgnore(InvoiceId) Then
                ' Every field ends with TheDlm, so after each delimiter becomes a tab the payment
                ' part ends in a tab before the blank invoice columns.
                PrintLine(2, Replace(CStr(Message), TheDlm, CStr(vbTab)) & Alin & "MissingInvoice")
                OutCnt += 1
            End If
        End If
        DoTheInvoicesInvCnt = True


        CommonStub.fnDebug("Do The Invoices Inv Cnt Exit " & DoTheInvoicesInvCnt & " " & pOutReason, 5, False, True, True, False, False)
        Exit Function


LocalError:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do the Invoices Inv Cnt Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                GoTo RNF
            End If
            Stop
            Resume
        End If
RNF:
        CommonStub.fnDebug(Msg, 5, False, True, True, False, False)
        CommonStub.StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Looks up ProdKey in ItemCol and, if the key is absent, retries with "c" plus
    ''' OrderItemStruct("ProductId"). Because ProdKey is ByRef, the caller sees the replaced key.
    ''' </summary>
    Private Function DoTheInvoicesGetProduct(ByRef ProdKey As String, ByRef ItemCol As Collection, Optional ByRef pOutReason As String = "") As Boolean
        Dim Cnt, FoundAt, CntCnt As Int32
        Dim Alin As String = ""
        Dim myerr, Message As String
        Dim mystr, mystr2, mystr3 As String
        Dim mystr4 As String = ""
        Dim mystr5 As String = ""
        mystr = ""
        mystr2 = ""
        mystr3 = ""
        On Error GoTo LocalError
        If ProdKey = "" Then
            FoundAt = FoundAt
        End If
        ProdTable = "p"
        ProductID = ProdKey
        WhereAt = "DIQAMP, IIRS Loop ProdKey=" & ProdKey
        ProductNameNew = "" 'save over the years
        If InvoiceId = "23146" Then
            FoundAt = FoundAt
        End If
        If ItemCol.Count > 0 AndAlso ProdKey <> "" Then
            ' Resume Next makes a missing key set Err instead of jumping to LocalError, so the
            ' lookup can be retried.
            On Error Resume Next
            ProductProgramStruct = ItemCol(ProdKey)
            Ern = Err.Number
            Erd = Err.Description
            On Error GoTo LocalError
            If Ern Then
                CommonStub.fnDebug("DTI, Cannot find item col key " & ProdKey & " trying c err=" & Ern & " " & Erd, 5, False, True, True, False, False)
                ' Ern from this second lookup decides, further down, whether the product fields
                ' are read.
                ProdKey = "c" & OrderItemStruct("ProductId")
                On Error Resume Next
                ProductProgramStruct = ItemCol(ProdKey)
                Ern = Err.Number
                Erd = Err.Description
            End If
            On Error GoTo LocalError
            Dim Prodid As String
            Dim callfunc As Object = Nothing
            Dim DisplayNameCol As Collection = Nothing
            Dim ErrField, Rv As String
            Dim Query As XmlRpcStruct = Nothing
            Prodid = ProdKey
            ' Drops a leading "c" or "p", so "c123" becomes "123" for the product query.
            If Strings.Left(Prodid, 1) = "c" OrElse Strings.Left(Prodid, 1) = "p" Then Prodid = Mid(Prodid, 2)
            If Prodid = "0" Then
                FoundAt = FoundAt 'a subscription unpaid sendlink, no price and no shipping cost.
            End If
            ' If this query fails, ProductNameNew stays empty.
            If Not GetProductJust1Sub(Prodid, Prodid, callfunc, Query, DisplayNameCol, "Product", "") Then
                'see if the stock was added, if so add the price total and calc S&H for that product, 0 for shipping might be a problem
                FoundAt = FoundAt
            Else
                ProductNameNew = CStr(Query("ProductName"))
            End If
            If InvoiceId = "18450" Then
                FoundAt = FoundAt 'had new product name
            ElseIf InvoiceId = "13056" Then
                FoundAt = FoundAt
            End If
            If LoadProductCategoriesBol Then
                ' A failed category lookup is tolerated, and processing continues.
                If Not GetProductCategoryForItem(Prodid, pOutReason) Then
                    FoundAt = FoundAt 'CARenew has no category but product is subscription renewal-charter
                End If
            End If

            ' Cleared so a failed lookup leaves the price empty instead of the previous item's
            ' price.
            ProductFullPrice = ""
            If Ern Then
                FoundAt = FoundAt
            Else
                ProductSku = CStr(ProductProgramStruct("Sku"))
                FoundAt = FoundAt
                ProductProgram = CStr(ProductProgramStruct("ProductName"))
                ProductFullPrice = CStr(ProductProgramStruct("ProductPrice"))
                FoundAt = FoundAt
GotOp:
                ' IsShipping is set True when the lowercased product name contains any entry of
                ' ShippingWordsAR. It is never set False in this method.
                For FoundAt = 0 To UBound(ShippingWordsAR)
                    If InStr(LCase(ProductProgram), CStr(ShippingWordsAR(FoundAt))) > 0 Then
                        IsShipping = True
                        Exit For
                    End If
                Next
                ' A product with no Sku uses its name as the Sku.
                If ProductSku = "" Then
                    ProductSku = ProductProgram
                End If
                If InvoiceId = "23756" Then 'had new product name of da do 4
                    FoundAt = FoundAt
                End If
                ' Packs four TheDlm-separated fields: name, key, Sku and ThisProductCategories.
                ' For example, "Kit", "p12", "K1" and "A" become "Kit" & TheDlm & "p12" & TheDlm &
                ' "K1" & TheDlm & "A".
                ProductProgram = ProductProgram & TheDlm & ProdKey & TheDlm & ProductSku & TheDlm & ThisProductCategories

            End If
        Else
            FoundAt = FoundAt
        End If
        DoTheInvoicesGetProduct = True

        CommonStub.fnDebug("Do The Invoices Get Product Exit " & DoTheInvoicesGetProduct & " " & pOutReason, 5, False, True, True, False, False)
        Exit Function


LocalError:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do the Invoices Get Product Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                GoTo RNF
            End If
            Stop
            Resume
        End If
RNF:
        CommonStub.fnDebug(Msg, 5, False, True, True, False, False)
        CommonStub.StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Counts the payments in PaymentCollection whose InvoiceId equals InvoiceInvoiceId.
    ''' HasRefundBol is only ever set True here, so the caller must clear it beforehand.
    ''' </summary>
    Private Function doTheInvoicesDoPaymentCol(ByRef HasRefundBol As Boolean, Optional ByRef pOutReason As String = "") As Boolean
        Dim Cnt, FoundAt, CntCnt As Int32
        Dim Alin As String = ""
        Dim myerr, Message As String
        Dim mystr, mystr2, mystr3 As String
        Dim mystr4 As String = ""
        Dim mystr5 As String = ""
        mystr = ""
        mystr2 = ""
        mystr3 = ""
        On Error GoTo LocalError
        ' The loop variable is the form field PaymentRetStruct, so afterwards it holds the last
        ' payment in the collection.
        For Each PaymentRetStruct In PaymentCollection
            Message = CStr(PaymentRetStruct("InvoiceId"))
            mystr = CStr(PaymentRetStruct("PayType"))
            If Message = InvoiceInvoiceId Then
                If InvoiceInvoiceId = "137035" Then
                    FoundAt = FoundAt
                End If
                If mystr <> "Credit Card" Then 'paystatus, paytype is reason.
                    FoundAt = FoundAt
                    If mystr = "Refund" Then
                        HasRefundBol = True
                    End If
                End If
                FoundAt = FoundAt
                ' With the paid-only filter on and a category given, a payment is dropped when the
                ' product lacks that category and the invoice PayStatus is "0". The invoice id is
                ' then added once to InvoiceIDsToIgnoreAR.
                If DoPaidOnlyIfCategoryNot AndAlso CategoryNotUC <> "" Then
                    If ThisProductCategories = "" OrElse Not ThisProductCategories.ToUpper.Contains(CategoryNotUC) Then
                        If InvoiceRetStruct("PayStatus").ToString() = "0" Then
                            FoundAt = Array.IndexOf(InvoiceIDsToIgnoreAR, CInt(InvoiceId))
                            If FoundAt < 0 Then
                                ' The ignore array grows by 100 when full. With index 5 and Length
                                ' 5, it is resized to upper bound 105.
                                If InvoiceIDsToIgnoreNdx >= InvoiceIDsToIgnoreAR.Length Then
                                    ReDim Preserve InvoiceIDsToIgnoreAR(InvoiceIDsToIgnoreNdx + 100)
                                End If
                                InvoiceIDsToIgnoreAR(InvoiceIDsToIgnoreNdx) = CInt(InvoiceId)
                                InvoiceIDsToIgnoreNdx += 1
                            End If
                            ' A filtered payment is not counted in DupPayCnt.
                            Continue For
                        End If
                    End If
                End If
                ' The three parallel arrays are grown together to upper bound DupPayCnt + 4, so
                ' the same index matches across all of them.
                If DupPayCnt > UBound(DupPayIdsAR) Then
                    ReDim Preserve DupPayIdsAR(DupPayCnt + 4)
                    ReDim Preserve DupPayRecs2bWrittenAR(DupPayCnt + 4)
                    ReDim Preserve DupDonePayIdsAR(DupPayCnt + 4)
                End If
                DupPayIdsAR(DupPayCnt) = CStr(PaymentRetStruct("Id"))
                If DupPayIdsAR(DupPayCnt) = "4226" Then
                    FoundAt = FoundAt
                End If
                DupPayCnt += 1
            End If
        Next
        doTheInvoicesDoPaymentCol = True

        CommonStub.fnDebug("Do The Invoices Do Payment Col Exit " & doTheInvoicesDoPaymentCol & " " & pOutReason, 5, False, True, True, False, False)
        Exit Function


LocalError:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do the Invoices Do Payment Col Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                GoTo RNF
            End If
            Stop
            Resume
        End If
RNF:
        CommonStub.fnDebug(Msg, 5, False, True, True, False, False)
        CommonStub.StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()
    End Function
End Class
