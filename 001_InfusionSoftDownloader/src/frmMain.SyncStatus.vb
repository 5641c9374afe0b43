' Two form routines query the remote XML-RPC service for payments or invoices and mark every
' record they return as synced, and a third pulls invoice numbers out of a payment's note. The
' query routines build an XmlRpcStruct of filters, fetch the records through the module helpers,
' then call DoSynced for each positive Id. They share form-level state: TempFFn, B,
' PaymentRetStruct, InvoiceRetStruct and the Msg, Ern and Erd error fields. PaymentRetStruct is
' left holding the last payment looped over, and GetInvoiceIdFromPayNote reads its note. Errors
' jump to a DoErr label that resumes, retries, or writes a code-16 status and calls CloseEnd.
Option Strict Off
Option Explicit On

Imports CookComputing.XmlRpc
Imports InfusionSoftDownloader.InfusionSoftDownloaderM

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once the loop finishes. On an unhandled error that ThrottleErr does not retry,
    ''' control falls off the end and the Boolean default False is returned. Only pID, pDate,
    ''' pContactId, pCLose, pSyncedStr, pInvoiceId, pOnlyCC, pPayTypes and pOutReason are read.
    ''' </summary>
    Private Function DoPaymentQueryWithSetSync(Optional ByVal pID As String = "", Optional ByVal pDate As String = "", Optional ByVal pContactId As String = "", Optional ByVal pOpen As Boolean = False, Optional ByVal pCLose As Boolean = False, Optional ByVal pWrite As Boolean = False, Optional ByVal pSyncedStr As String = "", Optional ByVal pInvoiceId As String = "", Optional ByVal pOnlyCC As Boolean = False, Optional ByVal pPayTypes As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim TableOnly As Integer = Nothing
        Dim PayCnt As Integer = Nothing
        Dim OK1 As Double
        Dim i As Integer = Nothing
        Dim RetryCnt As Double
        Dim Query As XmlRpcStruct = New XmlRpcStruct
        Dim WorkStr As String = ""
        Dim n1 As String = ""
        Dim n2 As String = ""
        Dim TheObj As Object
        Dim Errnum As Integer
        Dim ErrStr As String
        Dim r As String
        Dim Err1 As String = ""
        Dim pDate1 As String = ""
        Dim pDate2 As String = ""
        Dim ThrottleCnt As Integer = 0
        Dim PayId As Integer
        Dim PayIds As String = ""
        Dim ky As String = ""
        Dim pPayTypesAR() As String = Nothing
        Dim ContactId As String = pContactId
        Dim InvCnt As Integer
        pOutReason = ""
        On Error GoTo DoErr

        fnDebug("Do Payment Query With Set Sync Entered " & pID & " date=" & pDate & " c=" & pContactId, 5, False, True, True, False, False)

        ' TempFFn is built only while it is empty, so later calls reuse the same temporary path.
        ' On close that path is moved onto txtOutFFn.Text.
        If TempFFn = "" Then TempFFn = TempID & txtOutFFn.Text

        SetCtls(False)
        TheContactRespStruct = Nothing 'initialize value
        Query.Clear()

        ' Uppercasing first makes "true" and "TRUE" both set B to True. An empty value also sets B
        ' to True.
        pSyncedStr = UCase(pSyncedStr)
        If pSyncedStr = "TRUE" OrElse pSyncedStr = "" Then
            B = True
        Else
            B = False
        End If

        If pSyncedStr <> "" Then
            ' Any non-empty value starting with T, Y or 1 queries Synced=0, and every other
            ' non-empty value queries Synced=1. For example, "yes" becomes "YES", which queries 0,
            ' while "no" queries 1. An empty value adds no Synced filter.
            If pSyncedStr.StartsWith("T") OrElse pSyncedStr.StartsWith("Y") OrElse pSyncedStr.StartsWith("1") Then
                Query.Add("Synced", 0)
            Else
                Query.Add("Synced", 1)
            End If
        End If
        If pContactId <> "" Then
            Query.Add("ContactID", pContactId)
        End If
        If pDate <> "" Then
            pDate1 = pDate
            ' A date without a "%" gets one appended, so the service matches it as a prefix. A
            ' value that already contains "%" is sent unchanged.
            If InStr(pDate1, "%") = 0 Then pDate1 += "%"
            Query.Add("PayDate", (pDate1))
        End If
        If pID <> "" Then
            Query.Add("Id", (pID))
        Else
            ' With no id given, the "%" wildcard is still sent for Id.
            Query.Add("Id", "%")
        End If
        If pInvoiceId <> "" Then
            Query.Add("InvoiceId", pInvoiceId)
        End If

        ' pOnlyCC takes precedence over pPayTypes. A single pay type goes into the query itself.
        ' Several comma-separated types are left out of the query and filtered in the loop below.
        If pOnlyCC = True Then
            Query.Add("PayType", "Credit Card%")
        ElseIf pPayTypes <> "" Then
            pPayTypesAR = Split(pPayTypes, ",")
            sarCnt = UBound(pPayTypesAR)
            If pPayTypesAR.Length > 1 Then
            Else
                Query.Add("PayType", pPayTypes)
            End If
        End If

        Err1 = ""
        pDate2 = ""
        ' A missing key is reported with status code 16 and CloseEnd before any request is made.
        If APIKey = "" Then
            Msg = "API Key is missing (2)"
            fnDebug(Msg, 5, False, True, True, False, False)
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If
        ' ThrottlingB4 and ThrottlingAfter bracket the service call.
        ThrottlingB4("Payment01000_1 ")
        TheObj = InfusionSoftDownloaderM.GetPaymentsFromIS(Query, PaymentRetFldsAR, "Payment", 1000, 0, True, DoInvoicePaymentsWithPaymentsBol, False, pOutReason)
        ThrottlingAfter()
        If TheObj Is Nothing Then
            i = i
        End If
        i = TheObj.length
        Results.Text &= " Payment Success  ID: " & vbCrLf
        InvCnt = 0
        r = ""
        ErrStr = ""
        RetryCnt = 0
        OK1 = 0
        Errnum = 0
        i = i
        PayId = 0
        ' PaymentRetStruct is not declared locally, so the form-level field is reused, and after
        ' the loop it holds the last record returned.
        For Each PaymentRetStruct In TheObj
            If PaymentRetStruct IsNot Nothing Then
                ' The match is exact and untrimmed. For pPayTypes "Credit Card,Check", a record
                ' with PayType "Cash" is skipped, and " Check" with a leading space would match
                ' nothing.
                If pPayTypesAR IsNot Nothing AndAlso pPayTypesAR.Length > 1 AndAlso Array.IndexOf(pPayTypesAR, PaymentRetStruct("PayType")) < 0 Then Continue For 'several pay types are not in the query
                PayId = PaymentRetStruct("Id")
                If PayId = "30134" Then
                    i = i
                End If
                ' A failed DoSynced call is only logged, and the loop goes on to the next record.
                ' Each call may overwrite pOutReason.
                If PayId > 0 Then 'update sync flag
                    If DoSynced("Payment", CStr(PayId), True, pOutReason) = False Then
                        fnDebug("Sync Failed for id=" & PayId, 5, False, True, True, False, False)
                    End If
                End If
            End If
        Next
        fnDebug("Do Payment Query with Invoice Payment Exit Ndx=" & PaymentNdx & ", InvCnt=" & InvCnt, 5, False, True, True, False, False)
        ' File number 2 must have been opened by earlier code. In testing mode execution stops and
        ' the function returns False. Otherwise the temporary file replaces the output file
        ' whenever the two names differ.
        If pCLose Then
            FileClose(2)
            If MyTesting Then
                Stop
                Return False
            Else
                If TempFFn <> txtOutFFn.Text Then
                    SysFileObj.MoveFile(TempFFn, txtOutFFn.Text)
                End If
            End If
        End If

        Return True
        Exit Function
' Error 5 with [RecordNotFound] skips the failing statement and counts it in ThrottleCnt.
' [InvalidKey] and an unresolved host name both write status 16 and call CloseEnd. In testing mode
' execution stops and the failing statement is retried.
DoErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Payment Query Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        fnDebug(Msg, 5, False, True, True, False, False)
        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            ThrottleCnt += 1
            Resume Next
        End If
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            If MyTesting Then Stop : Resume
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
            Stop : Resume
        End If
        fnDebug(Msg, 5, False, True, True, False, False)
        ' When ThrottleErr returns True, Resume retries the statement that raised the error.
        If ThrottleErr(Ern, Erd, "") Then Resume
    End Function

    ''' <summary>
    ''' Mirrors the payment routine, with these differences: dates filter on DateCreated, pInvoiceId
    ''' overrides the Id filter, there is no pay-type filtering and no throttling brackets, and
    ''' successful syncs are logged too. Its handler never calls ThrottleErr, so any other error
    ''' returns False.
    ''' </summary>
    Private Function DoInvoiceQueryWithSetSync(Optional ByVal pID As String = "", Optional ByVal pDate As String = "", Optional ByVal pContactId As String = "", Optional ByVal pOpen As Boolean = False, Optional ByVal pCLose As Boolean = False, Optional ByVal pWrite As Boolean = False, Optional ByVal pSyncedStr As String = "", Optional ByVal pInvoiceId As String = "", Optional ByVal pOnlyCC As Boolean = False, Optional ByVal pPayTypes As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim TableOnly As Integer = Nothing
        Dim XmlString As String = ""
        Dim PayCnt As Integer = Nothing
        Dim OK1 As Double
        Dim i As Integer = Nothing
        Dim RetryCnt As Double
        Dim Query As XmlRpcStruct = New XmlRpcStruct
        Dim WorkStr As String = ""
        Dim n1 As String = ""
        Dim n2 As String = ""
        Dim TheObj As Object
        Dim Errnum As Integer
        Dim ErrStr As String
        Dim r As String
        Dim Err1 As String = ""
        Dim InvDate As String = ""
        Dim pDate1 As String = ""
        Dim ThrottleCnt As Integer = 0
        Dim InvoiceId As Integer
        Dim InvIds As String = ""
        Dim ReturnedFields() As String = Nothing
        Dim ContactId As String = pContactId
        Dim InvCnt As Integer
        Dim InvoiceNdx As Integer = 0

        pOutReason = ""
        On Error GoTo DoErr

        fnDebug("Do Invoice Query With Set Sync Entered " & pID & " date=" & pDate & " c=" & pContactId, 5, False, True, True, False, False)

        If TempFFn = "" Then TempFFn = TempID & txtOutFFn.Text

        SetCtls(False)
        TheContactRespStruct = Nothing 'initialize value
        Query.Clear()

        ' The comparison runs before uppercasing, and its result is the inverse of the payment
        ' routine's. Exactly "True" or an empty value sets B to False, while "true" or "Yes" sets
        ' it to True.
        If pSyncedStr = "True" OrElse pSyncedStr = "" Then
            B = False
        Else
            B = True
        End If
        pSyncedStr = UCase(pSyncedStr)

        If pSyncedStr <> "" Then
            If pSyncedStr.StartsWith("T") OrElse pSyncedStr.StartsWith("Y") OrElse pSyncedStr.StartsWith("1") Then
                Query.Add("Synced", 0)
            Else
                Query.Add("Synced", 1)
            End If
        End If
        If pContactId <> "" Then
            Query.Add("ContactID", pContactId)
        End If
        If pDate <> "" Then
            pDate1 = pDate
            If InStr(pDate1, "%") = 0 Then pDate1 += "%"
            Query.Add("DateCreated", (pDate1))
        End If
        If pID <> "" Then
            Query.Add("Id", (pID))
        Else
            Query.Add("Id", "%")
        End If
        If pInvoiceId <> "" Then
            ' Assigning through the indexer replaces the Id value added just above, so pInvoiceId
            ' wins over pID.
            Query("Id") = pInvoiceId
        End If

        Err1 = ""
        InvDate = ""
        If APIKey = "" Then
            Msg = "API Key is missing (2)"
            fnDebug(Msg, 5, False, True, True, False, False)
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If
        TheObj = InfusionSoftDownloaderM.GetInvoicesFromIS(Query, InvoiceRetFldsAR, "Invoice", 1000, 0, True, "")
        If TheObj Is Nothing Then
            i = i
        End If
        i = TheObj.length
        Results.Text &= " Invoice Success  ID: " & vbCrLf
        InvCnt = 0
        r = ""
        ErrStr = ""
        RetryCnt = 0
        OK1 = 0
        Errnum = 0
        i = i
        InvoiceId = 0
        ' InvoiceRetStruct is a form-level field, so it holds the last invoice after the loop.
        For Each InvoiceRetStruct In TheObj
            If InvoiceRetStruct IsNot Nothing Then
                InvoiceId = InvoiceRetStruct("Id")
                If InvoiceId > 0 Then 'update sync flag
                    If DoSynced("Invoice", CStr(InvoiceId), True, pOutReason) = False Then
                        fnDebug("Sync Failed for id=" & vbTab & InvoiceId, 5, False, True, True, False, False)
                    Else
                        fnDebug("Sync OK for id=" & vbTab & InvoiceId, 5, False, True, True, False, False)
                    End If
                End If
            End If
        Next
        fnDebug("Do Invoice Query with Invoice Invoice Exit Ndx=" & InvoiceNdx & ", InvCnt=" & InvCnt, 5, False, True, True, False, False)
        If pCLose Then
            FileClose(2)
            If MyTesting Then
                Stop
                Return False
            Else
                If TempFFn <> txtOutFFn.Text Then
                    SysFileObj.MoveFile(TempFFn, txtOutFFn.Text)
                End If
            End If
        End If

        Return True
        Exit Function
DoErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Invoice Query Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        fnDebug(Msg, 5, False, True, True, False, False)
        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            ThrottleCnt += 1
            Resume Next
        End If
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            If MyTesting Then Stop : Resume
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
            Stop : Resume
        End If
        ' After logging, control reaches End Function and the default False is returned.
        fnDebug(Msg, 5, False, True, True, False, False)
    End Function

    ''' <summary>
    ''' Reads the note from the form-level PaymentRetStruct; pPaymentId only appears in messages.
    ''' Returns the first invoice id as text, or "" when none is found. pOutInvoiceIdsAR receives
    ''' every numeric id found.
    ''' </summary>
    Private Function GetInvoiceIdFromPayNote(ByRef pPaymentId As String, Optional ByRef pOutInvoiceIdsAR() As String = Nothing, Optional ByRef pOutReason As String = "") As String

        Dim WorkStr As String = ""
        Dim TheInvoiceIds As String = ""
        Dim TheInvoiceIdsArInvoiceIdsAR() As String

        Dim ctr As Integer
        Dim L As Integer
        Dim TheSep As String = " "
        Dim Note As String = ""
        Dim TheInvoiceId() As String = Nothing
        Dim ThePosEnd As Integer = 0
        On Error GoTo DoErr
        ' With no array passed in, one slot is allocated so a single id can be stored at index 0.
        If pOutInvoiceIdsAR IsNot Nothing Then
            CollectionClear(pOutInvoiceIdsAR)
        Else
            ReDim pOutInvoiceIdsAR(0)
        End If

        ' PayNoteInvoicesString is a comma-separated list of extra note prefixes that may come
        ' before the invoice numbers.
        If PayNoteInvoicesString <> "" Then
            TheInvoiceId = Split(PayNoteInvoicesString, ",")
        End If
        WhereAt = "Get Invoice Id From Pay Note Enter "
        Note = Trim(PaymentRetStruct("PayNote"))
        If Note = "" Then
            pOutReason = "Note is blank"
            GoTo ExitFunction
        End If
        ' Text from the first occurrence of PayNoteInvoicesStopAt onward is dropped.
        If PayNoteInvoicesStopAt <> "" Then
            ctr = Note.IndexOf(PayNoteInvoicesStopAt)
            If ctr > -1 Then
                Note = Trim(Strings.Left(Note, ctr))
            End If
        End If
        ' Worked example: "Auto-charge for Invoice #12, Invoice #15" becomes "Auto-charge for 12
        ' 15".
        Note = Replace(Replace(Replace(Note, ":", " "), "Invoice #", ""), ",", "")
        ctr = 0
        If Note = "" Then GoTo ExitFunction
        If Note.StartsWith("Auto-charge for ") Then
            ctr = Len("Auto-charge for ")
            TheSep = " "
        ElseIf Note.StartsWith("Invoice Ids ") Then
            ctr = Len("Invoice Ids ")
            TheSep = " "
        End If
        ' The built-in prefixes are tried first. A configured prefix has its colons turned into
        ' spaces to match the cleaned note. Its length is unchanged by that, so ctr still skips
        ' exactly the prefix.
        If ctr <= 0 And PayNoteInvoicesString <> "" Then
            For L = 0 To TheInvoiceId.Length - 1
                If TheInvoiceId(L) = "" Then Continue For
                If Note.StartsWith(Replace(TheInvoiceId(L), ":", " ")) Then
                    ctr = Len(TheInvoiceId(L))
                    TheSep = " "
                    Exit For
                End If
            Next
        End If
        ' ctr stays 0 when no prefix matched, and then "" is returned with the output array
        ' untouched.
        If ctr > 0 Then
            WorkStr = Trim(Mid(Note, ctr + 1))
            If Not IsNumeric(WorkStr) Then
                ' Continuing the example, WorkStr "12 15" splits into "12" and "15". The function
                ' returns "12", fills the array with both, and sets the multiple-invoices reason.
                TheInvoiceIdsArInvoiceIdsAR = Split(Replace(Replace(WorkStr, ",", ""), "Invoice #", ""), TheSep)
                If TheInvoiceIdsArInvoiceIdsAR.Length > 1 Then
                    pOutReason = "Multiple invoices being paid for Auto-charge paymentId=" & pPaymentId & " using first " & TheInvoiceIdsArInvoiceIdsAR(0) & " PayNote=" & Note
                    WorkStr = Trim(TheInvoiceIdsArInvoiceIdsAR(0))
                    ReDim pOutInvoiceIdsAR(TheInvoiceIdsArInvoiceIdsAR.Length - 1)
                    For ctr = 0 To TheInvoiceIdsArInvoiceIdsAR.Length - 1
                        ' A non-numeric token leaves its slot empty rather than shifting later ids
                        ' down.
                        If IsNumeric(TheInvoiceIdsArInvoiceIdsAR(ctr)) Then pOutInvoiceIdsAR(ctr) = TheInvoiceIdsArInvoiceIdsAR(ctr)
                    Next
                Else
                    ' A single non-numeric token is still returned as WorkStr, along with this
                    ' reason.
                    pOutReason = "Non Numeric Invoice # in PayNote for Auto-Charge paymentId=" & pPaymentId & " for Auto charge payment with PayNote=" & Note
                End If
                ' The reason is queued on TheStatusWriteMsg as a status line with code 4.
                TheStatusWriteMsg &= vbCrLf & "4," & pOutReason
            Else
                pOutInvoiceIdsAR(0) = WorkStr
            End If
        End If
ExitFunction:
        WhereAt = "Get Invoice Id From Pay Note Exit " & WorkStr
        Return WorkStr
' An error jumps here, skipping the WhereAt update. The function then ends without a Return, so
' the String default Nothing comes back.
DoErr:
    End Function

End Class 'frmMain
