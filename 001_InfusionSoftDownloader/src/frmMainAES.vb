' Handles tab-separated command files and downloads invoices and payments through an XML-RPC
' interface. DoIt resets the shared tracking arrays and collections and, when DoPayments is set,
' gathers payments with their invoice payments. It then runs the range download and passes the
' gathered invoice payments through DoItGetOldInvoices, logging which invoice and payment IDs were
' written. DoInFileProcess reads one command file, pauses Timer1, calls a sync-status method
' between the throttling calls and reports the result with StatusWrite. The methods share
' form-level state such as InvoicePaymentCollection, PaymentCollection, InvoicePaymentInvoiceIDAR,
' PayPtr, Msg and sAR, so the order of resets and calls in DoIt matters.
Imports System.Reflection
Imports System.ComponentModel

Imports System.Threading
Imports CookComputing.XmlRpc
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the whole file named by pFFn, splits it on tabs into the shared sAR array and acts on
    ''' the first field. At least four fields are needed, because sarCnt is the upper bound, so 3
    ''' means four items. It returns True only when a sync call succeeded, while CLOSE and
    ''' unrecognised commands return False.
    ''' </summary>
    Public Function DoInFileProcess(ByVal pFFn As String) As Boolean
        Dim OutCnt As Int32 = 0
        Dim RetB As Boolean = False
        Dim FileStr As TextReader = New StreamReader(pFFn)
        Dim InpStr As String
        Dim CommandE As String
        On Error Resume Next    'a sync call that faults leaves RetB False, so its status is written as a failure

        Timer1.Enabled = False    'stop the timer so it does not come in while processing

        InpStr = FileStr.ReadToEnd()
        FileStr.Close()

        ' For example, four tab-separated fields give sAR(0) to sAR(3) and a sarCnt of 3. The sync
        ' calls use sAR(2) and sAR(3), and sAR(1) is not read.
        sAR = Split(InpStr, vbTab)
        sarCnt = UBound(sAR)
        If (sarCnt >= 3) Then
            If sAR(0) = "InvoiceSync" Then
                Call ThrottlingB4("SyncI00001_1 ")
                RetB = TheInterface.SetInvoiceSyncStatus(APIKey, sAR(2), sAR(3))
                Call ThrottlingAfter()
                ' Writes status 0 when the call returned True and 8 otherwise, followed by the raw
                ' file text.
                Call StatusWrite(If(RetB, "0", "8") & ", " & InpStr)
            ElseIf sAR(0) = "PaymentSync" Then
                Call ThrottlingB4("SyncP00001_1 ")
                RetB = TheInterface.SetPaymentSyncStatus(APIKey, sAR(2), sAR(3))
                Call ThrottlingAfter()
                Call StatusWrite(If(RetB, "0", "8") & ", " & InpStr)

            ElseIf sAR(0) = "CLOSE" Then
                ' CLOSE writes a 0 status and calls CloseEnd, leaving RetB False.
                Call StatusWrite("0," & InpStr)
                Call CloseEnd()
            End If
        End If
        ' TimeToEndRunning is reset from TimeToEnd after every file that gets this far, whatever
        ' its command was.
        TimeToEndRunning = TimeToEnd

        ' Under On Error Resume Next, a faulting call still falls through to here, so the timer is
        ' switched back on after any command that returns.
        Timer1.Enabled = True

        Return RetB

    End Function

    ''' <summary>
    ''' Runs the full download and returns True when every stage gets through; pOutReason carries
    ''' the reason from the stage that stopped it. On an unexpected error, the handler writes a 16
    ''' status and calls CloseEnd instead of returning normally.
    ''' </summary>
    Public Function DoIt(Optional ByRef pOutReason As String = "") As Boolean

        Dim RetOK As Boolean
        Dim Ndx, Ndx2 As Int16
        Dim Cnt As Int16
        Dim InvoicePaymentRetID, MonthAmt As String
        Dim sgs, InvoicePayRetInvId As String
        Dim ContactIDRet As String
        Dim PayDetRecID, PayDetUserName, PayDetPassword As String
        Dim PayDetRec As String
        Dim InvoiceUserName As String

        PayDetRecID = "" : PayDetUserName = "" : PayDetPassword = ""


        On Error GoTo ErrorHandler
        RetB = False   'assume a failure
        pOutReason = ""

        Msg = "Do It Entered "
        Call fnDebug(Msg)

        Call PrintHdr()

        ' Sizes the tracking arrays to indices 0 to 1000 before any counts are known.
        Ndx = 1000

        SaveDetRec = ""    '	set saved record to nothing

        ReDim PayDetAR(4)
        PayDetNdx = 0

        ' Resets the counter, arrays and collections so entries from an earlier run are not mixed
        ' into this one; the later stages fill them again.
        InvoicePaymentNdx = 0  ' clear the counter
        ReDim InvoicePaymentInvoiceIDAR(Ndx)  'clear the array
        ReDim InvoicePaymentIDAR(Ndx) 'clear the array
        ReDim TrackPaymentIDAR(Ndx) 'clear the array
        ReDim PaymentInvoiceIDAR(Ndx)
        ReDim PaymentIDWasWrittenAR(Ndx)
        ReDim TrackPaymentInvoiceIdAR(Ndx)


        CollectionClear(InvoicePaymentCollection)
        CollectionClear(PaymentCollection)

        OutCnt = 0
        ListBox1.Items.Clear()
        Results.Text = ""
        TheContactRespStruct = Nothing
        CreditCardObj = Nothing

        OutCnt = 0
        ListBox1.Items.Clear()
        Results.Text = ""


        DownloadResult = DownloadResultNormalCon

        JobFilterFun = ""

        ' A missing API key writes status 16 and calls CloseEnd before any download is attempted.
        If (APIKey = "") Then
            Msg = "API Key is missing (1)"
            Call fnDebug(Msg)
            Call StatusWrite("16," & Msg)
            Call CloseEnd()
        End If


        If DoPayments Then
            If DoGetPaymentsWithInvoicePayments(pOutReason) = False Then
                Return False
            End If
        End If

        Msg = "Do It After Do Get Payments With Invoice Payments "
        Call fnDebug(Msg)

        ' Trims both invoice-payment arrays to an upper bound of InvoicePaymentNdx; for example,
        ' with InvoicePaymentNdx at 5, indices 0 to 5 remain. DoItGetOldInvoices loops over
        ' exactly these slots and skips the empty ones.
        ReDim Preserve InvoicePaymentInvoiceIDAR(InvoicePaymentNdx)
        ReDim Preserve InvoicePaymentIDAR(InvoicePaymentNdx)

        If DoSetupAndDoInvoicesAndPaymentForRange(pOutReason) = False Then
            Return False
        End If

        Msg = "Do It After Do Setup And Do Invoices And Payment For Range "
        Call fnDebug(Msg)

        Dim InvDetStr As String
        Dim MyDLM As String
        MyDLM = vbTab
        PayPtr = -1
        PaymentRec = ""

        ' Builds an empty invoice section of InvoiceCols tab characters, which is appended to
        ' payment rows written without an invoice.
        InvDetStr = New String(vbTab, InvoiceCols)

        DownloadResult = OldInvoiceCon

        Dim InvPayCnt As Int64 = 0

        ' When an order range start is set, the old-invoice pass is skipped and control goes
        ' straight to the tracking log.
        If OrderStartLng > 0 Then
            'allows get by invoice id from invoice,order was not downloaded ten most up to date
            Msg = "Do it - using Order range - skipping OldInvoice checks"
            Call fnDebug(Msg)
        ElseIf DoItGetOldInvoices(MyDLM, InvPayCnt, InvDetStr, pOutReason) = False Then
            If RetB = 2 Then  'begin date too early
                GoTo FinalExit
            End If
        End If


        ' Writes each tracked invoice ID with its written flag to the debug log, skipping empty
        ' slots.
        Msg = "Invoice ID      Was Written      "
        Call fnDebug(Msg)
        If TrackInvoiceIDAR IsNot Nothing Then
            For Ndx = 0 To TrackInvoiceNdx - 1
                sgs = TrackInvoiceIDAR(Ndx)
                If (sgs <> "") Then
                    Msg = sgs & "        " & CStr(TrackInvoiceIDWasWrittenAR(Ndx)) & "     "
                    Call fnDebug(Msg)
                    If (TrackInvoiceIDWasWrittenAR(Ndx) = False) Then
                        Ndx = Ndx
                    End If
                End If
            Next
        End If

        Msg = "Payment ID      Was Written      Invoice/PayNote/PayTpe      "
        Call fnDebug(Msg)
        If TrackPaymentIDAR IsNot Nothing Then
            ' Lists payment IDs up to one below the array's upper bound, with their written flag
            ' and tracked invoice ID, skipping empty IDs.
            For Ndx = 0 To UBound(TrackPaymentIDAR) - 1
                sgs = TrackPaymentIDAR(Ndx)
                If (sgs <> "") Then
                    Msg = sgs & "        " & CStr(PaymentIDWasWrittenAR(Ndx)) & "      " & TrackPaymentInvoiceIdAR(Ndx) & "                 "
                    Call fnDebug(Msg)
                    If (PaymentIDWasWrittenAR(Ndx) = False) Then
                        Ndx = Ndx
                    End If
                End If
            Next
        End If


        RetOK = True  'worked
' Reached both after normal completion and from the early-exit branch above; in the early-exit
' case RetOK is still False.
FinalExit:
        Msg = "Do It Exit " & RetOK & " " & pOutReason & "  Invoice Payment Collection cnt=" & InvPayCnt
        Call fnDebug(Msg)
        Return RetOK

' In test mode, Stop breaks into the debugger and Resume retries the faulting line; otherwise the
' run ends with a 16 status.
ErrorHandler:
        Ern = Err.Number() : Erd = Err.Description()
        Msg = "Do It Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop : Resume
        End If
        Call StatusWrite("16, " & Msg)
        Call CloseEnd()
        Exit Function

    End Function


    ''' <summary>
    ''' Walks InvoicePaymentInvoiceIDAR in step with InvoicePaymentCollection, whose items are
    ''' 1-based, so slot PayPtr matches item PayPtr + 1. For each usable entry it looks the payment
    ''' up by PaymentId in PaymentCollection, then calls DoInvoiceQueryAndMatchPaymentandPRINT for
    ''' the invoice. MyInvPayRetCnt is passed by value, so its count serves only this method's
    ''' messages.
    ''' </summary>
    Private Function DoItGetOldInvoices(ByVal MyDLM As String, ByVal MyInvPayRetCnt As Int64, ByRef InvDetStr As String, Optional ByRef pOutReason As String = "") As Boolean

        Dim Ndx2 As Int32 = 0
        Dim MyInvoiceID, MyPaymentId As String
        Dim InvoicePaymentRetID, InvoicePayRetInvId As String
        Dim MyInvoiceIdSt As String
        Dim TrackPaymentInvoiceId As String
        Dim MyInvoiceRecord As String
        Dim PayType As String
        Dim PayTpeS As String = ""
        Dim IvcId As Int32 = 0
        Dim IvcUsr As String = ""
        Dim IvcPwd As String = ""
        Dim Ct, MyInvoiceCnt As Int64
        Dim InvoiceIdLkp, CommaPos As Int32
        Dim InvoicePaymentHold As CookComputing.XmlRpc.XmlRpcStruct
        Dim PaymentHold As CookComputing.XmlRpc.XmlRpcStruct
        Dim InvoiceHold As CookComputing.XmlRpc.XmlRpcStruct
        Dim sgs As String

        On Error GoTo ErrorHandler

        If InvoicePaymentCollection Is Nothing Then
            Ndx2 = 0
        End If
        If InvoicePaymentCollection.Count = 0 Then
            Ndx2 = 0
        End If


        If InvoicePaymentCollection IsNot Nothing Then
            Msg = "Do It B4 Invoice Payment Ret Struct In Invoice Payment Collection cnt=" & InvoicePaymentCollection.Count
            Call fnDebug(Msg)
        End If


        MyInvoiceID = ""
        TrackPaymentInvoiceId = ""
        PayPtr = -1

        For PayPtr = 0 To InvoicePaymentInvoiceIDAR.Length - 1
            If PayPtr = 9 Then
                Ndx2 = PayPtr
            End If
            ' Empty slots and slots marked with a leading ~ are skipped, but PayPtr still
            ' advances, so the array and the collection stay aligned.
            If InvoicePaymentInvoiceIDAR(PayPtr) = "" Then
                Continue For
            End If

            If InvoicePaymentInvoiceIDAR(PayPtr).StartsWith("~") Then
                'payment wasn't downloaded for some reason, so it has been skipped - the marker was added to keep the invoice and payment order in sync
                Continue For
            End If

            InvoicePaymentRetStruct = InvoicePaymentCollection.Item(PayPtr + 1)
            InvoicePaymentRetID = CStr(InvoicePaymentRetStruct.Item("PaymentId"))

            InvoicePayRetInvId = CStr(InvoicePaymentRetStruct.Item("InvoiceId"))

            MyInvPayRetCnt += 1

            DownloadResult = OldInvoiceCon

            TheContactRespStruct = Nothing

            PaymentRec = ""
            MyInvoiceIdSt = InvoicePaymentInvoiceIDAR(PayPtr)
            If (InvoicePaymentRetID = "30806") Then
                InvoiceIdLkp = InvoicePaymentRetID
            End If

            If (InvoicePayRetInvId = "31466") Then    'hold mass published
                InvoiceIdLkp = InvoicePayRetInvId
            End If
            ' When the collection's InvoiceId matches neither the array entry nor the entry
            ' without its first character, the array is searched from PayPtr onward. The search
            ' gives the slot index at or after PayPtr, or -1 if the ID is absent.
            If (InvoicePayRetInvId <> MyInvoiceIdSt) Then    '28-Dec-2013
                If (InvoicePayRetInvId <> Mid(MyInvoiceIdSt, 2)) Then    '28-Dec-2013
                    InvoiceIdLkp = Array.IndexOf(InvoicePaymentInvoiceIDAR, InvoicePayRetInvId, PayPtr)
                    If (InvoiceIdLkp > PayPtr) Then
                    End If
                End If
            End If

            If (InvoicePaymentRetID = "") Then
                InvoiceIdLkp = InvoiceIdLkp
            Else

                ' Runs the PaymentCollection lookup under Resume Next so that a missing key only
                ' sets Ern instead of jumping to ErrorHandler. The handler is restored on the next
                ' line.
                On Error Resume Next
                PaymentHold = PaymentCollection.Item(InvoicePaymentRetID)
                Ern = Err.Number() : Erd = Err.Description()
                On Error GoTo ErrorHandler
                If (InvoicePaymentRetID = "30806") Then
                    Ndx2 = Ndx2
                End If
                If (Ern <> 0) Then
                    Ndx2 = Ndx2   'add line to save blowup on error
                ElseIf PaymentHold Is Nothing Then
                    Ndx2 = Ndx2   'add line to save blowup on error
                Else
                    ' PayType is read only after a lookup with no error and a non-Nothing result.
                    PayTpeS = CStr(PaymentHold.Item("PayType"))
                    If (PayTpeS <> "Credit Card") AndAlso (PayTpeS <> "Refund") Then
                        Ndx2 = Ndx2
                    End If
                End If

            End If
            If MyInvoiceIdSt.Contains("23146") Then
                Ndx2 = Ndx2
            End If
            MyInvoiceID = ""
            If (MyInvoiceIdSt = "") OrElse (MyInvoiceIdSt.StartsWith("~") = False) Then

                If DownloadResult = OldPaymentInvoiceCon Then
                    Ndx2 = 0
                End If

                MyInvoiceID = CStr(InvoicePaymentRetStruct.Item("InvoiceId"))
                MyPaymentId = ""
                '-- multiple invoices per payment gives one 
                If PayPtr + 1 > PaymentCollection.Count Then
                    Msg = " Payment counter + 1 > Payment Collection Count " & PayPtr + 1 & ">" & PaymentCollection.Count
                    Msg = "4,WARNING: There may be a problem with some orders. This Invoice Id=" & MyInvoiceID & " Invoice Payment Id=" & InvoicePaymentRetID & " LoopCnt=" & MyInvPayRetCnt & " " & Msg
                    sgs = "Do It " & Msg
                    Call fnDebug(sgs)
                End If


                ' InvoiceHold and InvoicePaymentHold take the same collection item, which is
                ' passed to the query twice.
                InvoiceHold = InvoicePaymentCollection.Item(PayPtr + 1)

                If PayPtr + 1 > InvoicePaymentCollection.Count Then
                    Msg = " DoIt PayPtr + 1 > Invoice Payment Collection.Count .Count " & PayPtr + 1 & ">" & InvoicePaymentCollection.Count
                    Msg = "8,WARNING: There may be a problem with order=" & InvoicePaymentInvoiceIDAR(PayPtr) & Msg
                    sgs = "Do It " & Msg
                    Call fnDebug(sgs)
                Else
                    InvoicePaymentHold = InvoicePaymentCollection.Item(PayPtr + 1)

                    If (MyInvoiceID = "4126") Then
                        Ndx2 = Ndx2
                    End If
                    Msg = "Doing Do Invoice Query And Match Payment and PRINT 111"
                    Call fnDebug(Msg)
                    ' A False return means the invoice could not be obtained, so the payment row
                    ' is built here instead.
                    If DoInvoiceQueryAndMatchPaymentandPRINT(MyInvoiceID, "", "", False, False, True, MyPaymentId, InvoiceHold, InvoicePaymentHold, "", pOutReason) = False Then
                        'could not get invoice, so just write the payment record with Missing in the invoice position
                        For Ndx2 = 0 To PaymentRetFldsAR.Length - 1
                            ' Appends each payment field named in PaymentRetFldsAR followed by a
                            ' tab. A value longer than MaxFldSize is replaced by a length note
                            ' only when MaxFldSize is above 10, so a limit of 10 or less turns the
                            ' check off. For example, with MaxFldSize 50, a 60-character value
                            ' becomes "** Fld len 60  exceeded max size of 50".
                            sgs = CStr(PaymentRetStruct.Item(PaymentRetFldsAR(Ndx2)))
                            If (Len(sgs) > MaxFldSize) And (MaxFldSize > 10) Then
                                sgs = "** Fld len " & Len(sgs) & "  exceeded max size of " & MaxFldSize
                            End If
                            PaymentRec = PaymentRec & sgs & MyDLM
                        Next

                        PaymentRec = PaymentRec & PaymentRetStruct.Item("LorveTorInvoicePayingList") & MyDLM & PaymentRetStruct.Item("LorveTorInvoicePaymentAmtList") & MyDLM

                        For Ndx2 = 0 To InvoicePaymentRetFldsAR.Length - 1
                            sgs = CStr(InvoicePaymentRetStruct.Item(InvoicePaymentRetFldsAR(Ndx2)))
                            If (Len(sgs) > MaxFldSize) AndAlso (MaxFldSize > 10) Then
                                sgs = "** Fld len " & Len(sgs) & "  exceeded max size of " & MaxFldSize
                            End If
                            PaymentRec = PaymentRec & sgs & MyDLM
                        Next

                        sAR = Split(PaymentRec, TheDlm)
                        sarCnt = UBound(sAR)
                        ' Writes one row to file number 2: the payment fields, the two list
                        ' fields, the invoice-payment fields, the blank invoice section and then
                        ' MissingInvoice.
                        PrintLine(2, PaymentRec & InvDetStr & "MissingInvoice")
                        OutCnt += 1
                    Else

                        ' When the invoice was found, an ID listed in InvoiceIDsToIgnoreAR moves
                        ' straight on to the next entry. A zero result from Val only logs a
                        ' message.
                        IvcId = Val(MyInvoiceID)
                        If (IvcId <> 0) Then
                            CommaPos = Array.IndexOf(InvoiceIDsToIgnoreAR, IvcId)

                            If CommaPos > -1 Then
                                Continue For
                            End If
                        Else : Msg = "DoIt, Invoice ID from Invoice Id is invalid " & MyInvoiceID
                            Call fnDebug(Msg)
                        End If
                    End If
                End If
            Else    'only write the payment record if the invoice record wasn't previously downloaded
                IvcId = Val(MyInvoiceID)
                Msg = "DoIt - Payment has marker - invoice not queried - PaymentId=" & InvoicePaymentRetID & " invoiceId=" & InvoicePayRetInvId
                Call fnDebug(Msg)
            End If
        Next

        ' Assigning to the function name sets the return value before the normal exit.
        DoItGetOldInvoices = True
        Msg = "Do It Do Get Old Invoices Exit " & DoItGetOldInvoices & " " & pOutReason
        Call fnDebug(Msg)
        Exit Function
ErrorHandler:
        ' Same handling as in DoIt: debugger retry in test mode, otherwise a debug line, a 16
        ' status and CloseEnd, returning False.
        Ern = Err.Number() : Erd = Err.Description()
        Msg = "Do It Do Get Old Invoices Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop : Resume
        End If
        Call fnDebug(Msg)
        Call StatusWrite("16," & Msg)
        Call CloseEnd()
        Exit Function
    End Function


End Class
