' Downloads refund payments from the remote service page by page and records each one in the
' shared payment tracking arrays and PaymentCollection. Along the way it can add contact,
' credit-card and invoice-payment data. DoPaymentRefundQuery builds one filter struct and then
' handles every returned refund: it resolves an invoice id, loads the contact and card when asked,
' and appends the payment's ids to parallel arrays indexed by the shared PaymentNdx.
' IsPaymentFilteredOut checks the invoice behind the current PaymentRetStruct against JobFilterTag
' and JobFilterVal through GetInvoicesFromIS and GetJob.
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Net.Mime.MediaTypeNames

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once every page is processed. Empty optional filters are left out of the query,
    ''' except Id: it becomes the pattern % when blank, so the query always carries an Id condition.
    ''' </summary>
    Private Function DoPaymentRefundQuery(Optional ByVal pID As String = "", Optional pDate As String = "",
                                          Optional ByVal pContactId As String = "", Optional ByVal pOpen As Boolean = False,
                                          Optional ByVal pCLose As Boolean = False, Optional ByVal pWrite As Boolean = False,
                                          Optional ByVal pSyncedStr As String = "", Optional ByVal pInvoiceId As String = "",
                                          Optional ByVal pOnlyCC As Boolean = True,
                                          Optional ByVal pDoContact As Boolean = False,
                                          Optional ByVal pDoCC As Boolean = False,
                                          Optional ByVal pDoInvoicePayment As Boolean = False,
                                          Optional ByRef pOutReason As String = "") As Boolean
        Dim Ndx As Short, Cnt As Integer, TmpStr As String, TempID As String, AmtPaid As Double, AmtDue As Double
        Dim TempCC, TempBal, TempPayId, InvoiceId As String, DoneFlg As Short, PaymentControlCollectionPtr As Integer
        Dim ResultAsObj As Object, InvCnt As Integer, PageNdx As Integer
        Dim TheXmlrpcStruct As CookComputing.XmlRpc.XmlRpcStruct, TestStr, TempOVal As String, tmpPymtId As String
        Dim TempContactId As String, GetResult As Object, InvoicesWhereLorveTorPayNote As Boolean, UsePayAmt As String

        TmpStr = "" : TempOVal = "" : UsePayAmt = ""
        Cnt = 0 : TheXmlrpcStruct = New CookComputing.XmlRpc.XmlRpcStruct
        On Error GoTo ErrorHappened
        ' PaymentRetStruct4Refund is reset because it doubles as the For Each variable below and
        ' keeps the last payment after the loop ends.
        pOutReason = "" : PaymentRetStruct4Refund = Nothing
        fnDebug("Do Payment Refund Query Entered " & pID & " date=" & pDate & " contact=" & pContactId & " invoice=" & pInvoiceId, 5, False, True, True, False, False)
        ' An existing TempFFn is kept. Only a blank one becomes Me.TempID prefixed to the output
        ' name; when pCLose is set, that path is later moved onto txtOutFFn.Text.
        If TempFFn = "" Then
            TempFFn = Me.TempID & txtOutFFn.Text
        End If
        SetCtls(False)
        ' Cleared only here, so the contact load further down runs for at most one contact per
        ' call.
        TheContactRespStruct = Nothing
        TheXmlrpcStruct.Clear()
        TheXmlrpcStruct.Add("PayType", "Refund")
        If pContactId <> "" Then
            TheXmlrpcStruct.Add("ContactID", pContactId)
        End If
        If pDate <> "" Then
            TmpStr = pDate
            ' A date with no % gets one appended, making the PayDate value a pattern.
            If InStr(TmpStr, "%") = 0 Then
                TmpStr = TmpStr & "%"
            End If
            TheXmlrpcStruct.Add("PayDate", TmpStr)
        End If
        If pID <> "" Then
            TheXmlrpcStruct.Add("Id", pID)
        Else
            TheXmlrpcStruct.Add("Id", "%")
        End If
        If pInvoiceId <> "" Then
            TheXmlrpcStruct.Add("InvoiceId", pInvoiceId)
        End If
UCase_pSyncedStr:
        ' The flag is upper-cased and only its first letter matters. For example, "yes" becomes
        ' "YES" and adds Synced 0, while "no" adds Synced 1; a blank string adds no Synced
        ' condition.
        pSyncedStr = UCase(pSyncedStr)
        If pSyncedStr <> "" Then
            Select Case True
                Case pSyncedStr.StartsWith("T"), pSyncedStr.StartsWith("Y"), pSyncedStr.StartsWith("1")
                    TheXmlrpcStruct.Add("Synced", 0)
                Case Else
                    TheXmlrpcStruct.Add("Synced", 1)
            End Select
        End If
' Re-entered once per page; PageNdx starts at 0.
NextRefundPage:
        ThrottlingB4("Payment01000_2 ")
        GetResult = TheInterface.Query(APIKey, "Payment", 1000, PageNdx, TheXmlrpcStruct, PaymentRetFldsAR)
        ThrottlingAfter()
        Me.Results.Text = Me.Results.Text & " Payment Success  ID: " & vbCrLf
        If GetResult IsNot Nothing Then
            fnDebug("Do Payment Refund Query Returned=" & GetResult.length, 5, False, True, True, False, False)
        Else
            ' A Nothing result becomes an empty array so the loop and the length check after it
            ' still work.
            GetResult = New Object() {}
        End If
        ' InvCnt is reset only on page 0, so it counts refunds across all pages.
        If PageNdx = 0 Then InvCnt = 0
        fnDebug("Do Payment Refund Query Returned=" & GetResult.length, 5, False, True, True, False, False)
        For Each PaymentRetStruct4Refund In GetResult
            CreditCardObj = Nothing
            TmpStr = PaymentRetStruct4Refund("ContactId")
            Ndx = Ndx
            If TmpStr = "1787765" Then
                Ndx = Ndx
            End If
            If Val(TempOVal) = 0 Then
                TempOVal = ""
            End If
            If pDoContact Then
                If pDoCC Then
                    If Not GetCreditCardSub(TmpStr, TheDlm, UsePayAmt, "", "", "") Then
                        Ndx = Ndx
                    End If
                End If
            End If
            ' The four tracking arrays stay parallel at index PaymentNdx and grow together by 500
            ' slots. For example, upper bound 499 with PaymentNdx 500 gives a new bound of 1000.
            If PaymentNdx > UBound(TrackPaymentIDAR) Then
                ReDim Preserve TrackPaymentIDAR(PaymentNdx + 500)
                ReDim Preserve PaymentInvoiceIDAR(PaymentNdx + 500)
                ReDim Preserve PaymentIDWasWrittenAR(PaymentNdx + 500)
                ReDim Preserve TrackPaymentInvoiceIdAR(PaymentNdx + 500)
            End If
            InvCnt = InvCnt + 1
            tmpPymtId = PaymentRetStruct4Refund("Id")
            Ndx = Ndx
            ThePaymentId = tmpPymtId
            TempContactId = pContactId
            TempID = ""
            TempID = PaymentRetStruct4Refund("InvoiceId")
            If TempID = "13056" Then
                Ndx = Ndx
            End If
            ' A zero or non-numeric InvoiceId (Val gives 0) is recovered from the payment's note
            ' through GetInvoiceIdFromPayNote and also stored in TheInvoiceId.
            If Val(TempID) = 0 Then
                TempID = GetInvoiceIdFromPayNote(tmpPymtId, Nothing, pOutReason)
                TheInvoiceId = TempID
            End If
            TempContactId = pContactId
            If TempContactId = "" Then
                TempContactId = PaymentRetStruct4Refund("ContactId")
            End If
            UsePayAmt = PaymentRetStruct4Refund("PayAmt")
            ' Zero-amount refunds are skipped before being tracked, though InvCnt and any array
            ' growth have already happened for them.
            If Val(UsePayAmt) = 0 Then
                Continue For
            End If
            If pDoContact Then
                ' Loads the contact only while TheContactRespStruct is still Nothing. A failed
                ' load is logged in pOutReason, and the card lookup runs either way.
                If TheContactRespStruct Is Nothing And TempContactId <> "" Then
                    ThrottlingB4("ContactLoad1_3 ")
                    TheContactRespStruct = TheInterface.ContactLoad(APIKey, CInt(TempContactId), ContactRetFldsAR)
                    ThrottlingAfter()
                    If TheContactRespStruct Is Nothing Then
                        Ndx = Ndx
                        pOutReason = "Do Payment Refund Query The Contact Resp struct is nothing Id=" & TempContactId
                        fnDebug(pOutReason, 5, False, True, True, False, False)
                    End If
                    If CreditCardObj Is Nothing Then
                        If Not GetCreditCardSub(TempContactId, TheDlm, UsePayAmt, "", "", "") Then
                            Ndx = Ndx
                        End If
                    End If
                End If
                If TempContactId = "71130" Then
                    Ndx = Ndx
                End If
            End If
            ThePayAmtList = ""
            ThePayingList = ""
            If pDoInvoicePayment Then
                ' Fills the invoice-payment data for this refund, then AddFldsToPaymentStruct
                ' merges the extra fields into the refund struct.
                If Not DoInvoicePaymentQuery(pID, pDate, TempContactId, pOpen, pCLose, pWrite, TempID, UsePayAmt, tmpPymtId, "") Then
                    Ndx = Ndx
                End If
                AddFldsToPaymentStruct(PaymentRetStruct4Refund, "")
            End If
            TmpStr = ""
            ' Each field value is followed by the two LorveTor list values from PaymentRetStruct,
            ' and the pair is appended once more at the end. With the 12 default payment fields
            ' this gives 12 × 3 + 2 = 38 delimited values.
            For Ndx = 0 To UBound(PaymentRetFldsAR)
                TempOVal = PaymentRetStruct4Refund(PaymentRetFldsAR(Ndx))
                TmpStr = TmpStr & TempOVal & TheDlm & PaymentRetStruct("LorveTorInvoicePayingList") & TheDlm & PaymentRetStruct("LorveTorInvoicePaymentAmtList") & TheDlm
            Next
            TmpStr &= PaymentRetStruct("LorveTorInvoicePayingList") & TheDlm & PaymentRetStruct("LorveTorInvoicePaymentAmtList") & TheDlm

            PaymentInvoiceIDAR(PaymentNdx) = PaymentRetStruct4Refund("InvoiceId")
            TrackPaymentIDAR(PaymentNdx) = PaymentRetStruct4Refund("Id")
            TrackPaymentInvoiceIdAR(PaymentNdx) = PaymentRetStruct4Refund("InvoiceId") & "/" & PaymentRetStruct4Refund("PayNote") & "/" & PaymentRetStruct4Refund("PayType")
            ' Keyed by payment Id. An Id already in PaymentCollection makes Add raise, which goes
            ' to ErrorHappened.
            PaymentCollection.Add(PaymentRetStruct4Refund, TrackPaymentIDAR(PaymentNdx))
            PaymentNdx += 1
        Next
        ' A page of exactly 1000 rows triggers the next page; a shorter page ends the paging.
        If GetResult.length = 1000 Then
            PageNdx += 1
            GoTo NextRefundPage
        End If
        fnDebug("Do Payment Query Refund 111 PaymentNdx=" & PaymentNdx & ", InvCnt=" & InvCnt, 5, False, True, True, False, False)
        ' pCLose closes file number 2. Outside testing it then moves the temp output onto
        ' txtOutFFn.Text when the names differ.
        If pCLose Then
            FileClose(2)
            If MyTesting Then
                Stop : Return False
            Else
                If TempFFn <> txtOutFFn.Text Then
                    SysFileObj.MoveFile(TempFFn, txtOutFFn.Text)
                End If
            End If
        End If
        DoPaymentRefundQuery = True
        fnDebug("Do Payment Refund Query Exit " & DoPaymentRefundQuery & " " & pOutReason, 5, False, True, True, False, False)
        Exit Function
ErrorHappened:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Do Payment Query Refund Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        fnDebug(Msg, 5, False, True, True, False, False)
        ' RecordNotFound errors are counted in Cnt and skipped with Resume Next, so execution
        ' continues after the failing statement.
        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            Cnt = Cnt + 1
            Resume Next
        End If
        ' An invalid key ends the run through StatusWrite and CloseEnd; under MyTesting the
        ' debugger breaks and the function returns False instead.
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            If MyTesting Then
                Debugger.Break() : Return False
                Resume
            End If
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If
        If Ern = 5 And InStr(Erd, "remote name could not be resolved") > 0 Then
            Msg = "It appears that the host name is invalid " & Msg
            StatusWrite("16, " & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
                StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
                CloseEnd()
            End If
            Debugger.Break()
            Resume
        End If
        ' Only an error that ThrottleErr accepts retries the failed statement; anything else
        ' returns the default False.
        If ThrottleErr(Ern, Erd, "") Then
            Resume
        End If
    End Function
    ''' <summary>
    ''' Returns True when no job filter is set (tag or value blank). It also returns True when
    ''' GetJob fails or finds no job matching JobFilterTag and JobFilterVal for the current
    ''' payment's invoice. It returns False when a matching job is found, when no invoice comes
    ''' back, or on an error.
    ''' </summary>
    Private Function IsPaymentFilteredOut(Optional ByRef pOutReason As String = "") As Object
        Dim rv As Boolean, Cnt As Integer, GetResult As Object, InvFld As String
        Dim TheXmlrpcStruct As CookComputing.XmlRpc.XmlRpcStruct, TheSkinnedXmlrpcStruct As CookComputing.XmlRpc.XmlRpcStruct
        Dim InvObj2 As CookComputing.XmlRpc.XmlRpcStruct, Invoice As CookComputing.XmlRpc.XmlRpcStruct
        Dim tmpPymtId As Integer, TempContactId, TextOfCode, LookForId, tmpId2 As String, InvoiceDataSavedAt0 As Boolean
        Dim TempOVal As String, ContactId As String, GroupName As String

        Cnt = 0
        TempOVal = ""
        TextOfCode = "" : LookForId = ""
        ContactId = "" : TempContactId = "" : GroupName = ""
        On Error GoTo ErrorHappened
        If JobFilterTag = "" OrElse JobFilterVal = "" Then
            rv = True
        Else
            TheSkinnedXmlrpcStruct = New CookComputing.XmlRpc.XmlRpcStruct
            TheXmlrpcStruct = New CookComputing.XmlRpc.XmlRpcStruct
            ' The invoice id is read from the shared PaymentRetStruct, so the caller must load
            ' that struct first; it is converted to Integer for the query.
            tmpPymtId = PaymentRetStruct("InvoiceId")
            TheSkinnedXmlrpcStruct.Clear()
            TheSkinnedXmlrpcStruct.Add("Id", tmpPymtId)
            InvoiceObj = GetInvoicesFromIS(TheSkinnedXmlrpcStruct, InvoiceRetFldsAR, "Invoice", 1000, 0, True, "")
            If InvoiceObj IsNot Nothing Then
                If InvoiceObj.length > 0 Then
                    ' Only the first returned invoice is checked; Exit For ends the loop after it.
                    For Each InvoiceRetStruct In InvoiceObj
                        JobFilterFun = ""
                        Dim TempJobId As Integer
                        TempJobId = InvoiceRetStruct("JobId")
                        If Not GetJob(InvoiceId, TempJobId, JobObj, JobStruct,
                                      JobFilterTag, JobFilterVal, pOutReason) Then
                            rv = True 'dont dl
                            Return rv
                        Else
                            ' An empty job result means the job did not pass the filter, so the
                            ' result is True.
                            rv = JobObj.length < 1      'dont dl
                        End If
                        Exit For
                    Next
                End If
            End If
        End If
        Return rv
ErrorHappened:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Is Payment Filtered Out  Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If MyTesting Then
            Debugger.Break()
            Resume
        End If
        ' Any error outside testing makes the result False.
        IsPaymentFilteredOut = False
    End Function
End Class
