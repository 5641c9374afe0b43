' This code builds the header row of the tab-separated output file, adds the collected
' invoice-payment lists to a payment struct, and reads InvoicePayment rows. PrintHdr joins each
' enabled table's return-field names in a fixed order, using an alias when one is set. It opens
' file #2 at TempFFn, writes the header, and records where the download-result and PayType columns
' sit. DoInvoicePaymentQuery fills ThePayingList and ThePayAmtList and fetches the payments,
' optionally writing them to the same file #2. It stores each payment's invoice Id and Id in the
' shared arrays and collection, and on pCLose closes the file and moves it to the output name. So
' PrintHdr must run before any write.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports Scripting
Imports CookComputing.XmlRpc

Partial Public Class frmMain
	Inherits System.Windows.Forms.Form




    ''' <summary>
    ''' The header is built in Hdr and then written as the first line of TempFFn. Its column order
    ''' must match the order in which data rows are later assembled.
    ''' </summary>
    Private Sub PrintHdr()
        Dim I, J, K As Short
        Dim FldN As String = ""
        Dim SFN As String, SFnVal As String
        Dim Rec As String = ""
        Dim SvFnm As String = ""
        Dim PayPlanFlds As String
        Dim FN As String = ""
        Dim Tab As String = vbTab
        Hdr = ""
        Call fnDebug("Print Hdr Entered ", 5, False, True, True, False, False)

        ' Payment columns lead only when DoPaymentsHdr is set. The two fixed LorveTor columns
        ' between them and the invoice-payment fields are the same keys that
        ' AddFldsToPaymentStruct adds to a payment struct.
        If DoPaymentsHdr Then
            For I = 0 To UBound(PaymentRetFldsAR)
                FldN = PaymentRetFldsAR(I)
                If PaymentRetFldsAliasAR(I) <> "" Then FldN = PaymentRetFldsAliasAR(I)
                Hdr &= FldN & TheDlm
            Next I
            Hdr &= "LorveTorInvoicePayingList" & TheDlm & "LorveTorInvoicePaymentAmtList" & TheDlm
            For I = 0 To UBound(InvoicePaymentRetFldsAR)
                FldN = InvoicePaymentRetFldsAR(I)
                If InvoicePaymentRetFldsAliasAR(I) <> "" Then FldN = InvoicePaymentRetFldsAliasAR(I)
                Hdr &= FldN & TheDlm
            Next I
        End If
        FN = "Contact"
 
        For I = 0 To UBound(ContactRetFldsAR)
            FldN = ContactRetFldsAR(I)
            If ContactRetFldsAliasAR(I) <> "" Then
                ' A one-character contact alias acts as a joiner rather than a replacement. An
                ' alias of "_" on FirstName gives "Contact_FirstName", while a longer alias
                ' replaces the field name outright.
                If Len(ContactRetFldsAliasAR(I)) = 1 Then
                    FldN = FN & ContactRetFldsAliasAR(I) & ContactRetFldsAR(I)
                Else
                    FldN = ContactRetFldsAliasAR(I)
                End If
            End If
            ' Some sections separate names with Tab and others with TheDlm. Every TheDlm is turned
            ' into a Tab before the header is written or split, so the mix does not change the
            ' columns.
            Hdr &= FldN & Tab
        Next I

        FN = "CreditCard"
        For I = 0 To UBound(CreditCardRetFldsAR)
            FldN = CreditCardRetFldsAR(I)
            If CreditCardRetFldsAliasAR(I) <> "" Then FldN = CreditCardRetFldsAliasAR(I)
            Hdr &= FldN & Tab
        Next I

        FN = "CCharge"
        For I = 0 To UBound(CChargeRetFldsAR)

            FldN = CChargeRetFldsAR(I)
            If CChargeRetFldsAliasAR(I) <> "" Then FldN = CChargeRetFldsAliasAR(I)
            Hdr &= FldN & Tab
        Next I


        If DoJob Then
            FN = "Job"

            For I = 0 To UBound(JobRetFldsAR)

                FldN = JobRetFldsAR(I)
                If JobRetFldsAliasAR(I) <> "" Then FldN = JobRetFldsAliasAR(I)
                Hdr &= FldN & Tab
            Next I
        End If

        FN = "Invoice"

        For I = 0 To UBound(InvoiceRetFldsAR)
            FldN = InvoiceRetFldsAR(I)
            If InvoiceRetFldsAliasAR(I) <> "" Then FldN = InvoiceRetFldsAliasAR(I)
            Hdr &= FldN & Tab
        Next I

        FN = "InvoiceItems"

        For I = 0 To UBound(InvoiceItemsRetFldsAR)
            FldN = InvoiceItemsRetFldsAR(I)
            ' Invoice-item aliases pass through CleanFldSub, unlike the aliases of the other
            ' tables.
            If InvoiceItemsRetFldsAliasAR(I) <> "" Then FldN = CleanFldSub(InvoiceItemsRetFldsAliasAR(I))
            ' A Description field takes four header columns, followed by ItemName, DescPrice and
            ' DescQty, so data rows must supply those three extra values after the description.
            If InvoiceItemsRetFldsAR(I) = "Description" Then
                FldN = FldN & Tab & "ItemName" & Tab & "DescPrice" & Tab & "DescQty"
            End If

            Hdr &= FldN & TheDlm
        Next I


        PayPlanFlds = "IsPayPlan" & Tab
        If DoPayPlan Then
            ' The loop stops one short of UBound, so the last pay-plan return field gets no header
            ' column. With DoPayPlan off, the whole block, including IsPayPlan, is left out.
            For I = 0 To UBound(PayPlanRetFldsAR) - 1
                FldN = PayPlanRetFldsAR(I)
                If PayPlanRetFldsAliasAR(I) <> "" Then FldN = PayPlanRetFldsAliasAR(I)
                PayPlanFlds &= FldN & Tab
            Next I
        Else
            PayPlanFlds = ""
        End If
        ' These are the fixed product columns, then the download-result column, then an unnamed
        ' column, then the pay-plan block, then one more empty column.
        Hdr = Hdr & "ProductProgram" & Tab & "ProductProgramID" & Tab & "Sku" & Tab & "ProductCategory" & Tab & "ProductName" & Tab & "ProductFullPrice" & Tab & _
            LorveTorDownloadResultCon & Tab & Tab & PayPlanFlds & Tab
        If DoOrderItem Then
            FN = "OrderItem"
            For I = 0 To UBound(OrderItemRetFldsAR)

                FldN = OrderItemRetFldsAR(I)
                If OrderItemsRetFldsAliasAR(I) <> "" Then FldN = OrderItemsRetFldsAliasAR(I)
                Hdr &= FldN & Tab
            Next I
            I = I
        End If

        If DoRecurringOrder Then
            FN = "RecurringOrder"

            For I = 0 To UBound(RecurringOrderRetFldsAR)

                FldN = RecurringOrderRetFldsAR(I)
                If RecurringOrdersRetFldsAliasAR(I) <> "" Then FldN = RecurringOrdersRetFldsAliasAR(I)
                Hdr &= FldN & Tab
            Next I
        End If


        Call fnDebug("Print Hdr Entered - open temp file " & TempFFn, 5, False, True, True, False, False)
        ' File number 2 is opened for Output, which replaces any file already at TempFFn. It stays
        ' open for DoInvoicePaymentQuery and the other writers until a pCLose call closes it.
        FileOpen(2, TempFFn, OpenMode.Output)
        PrintLine(2, Replace(Hdr, TheDlm, Tab))
        ' OutCnt counts every line written to file #2, the header included.
        OutCnt += 1


        HdrAR = Split(Replace(Hdr, TheDlm, Tab), Tab)
        ' -23 marks a column that was not found. The scan overwrites it with the index of the last
        ' matching header name, so if the download-result name is the 41st field,
        ' LorveTorStatusCol becomes 40.
        LorveTorStatusCol = -23
        LorveTorPayTypeCol = -23
        FldN = Replace(Hdr, TheDlm, Tab)
        ' sAR holds the same split as HdrAR, and sarCnt keeps its upper bound for later column
        ' lookups.
        sAR = Split(FldN, Tab)
        sarCnt = UBound(sAR)
        For I = 0 To sarCnt
            If sAR(I) = LorveTorDownloadResultCon Then

                LorveTorStatusCol = I
            End If
            If sAR(I) = "PayType" Then
                LorveTorPayTypeCol = I
            End If
        Next I
        I = I

    End Sub


    ''' <summary>
    ''' This adds the two comma-joined lists built by DoInvoicePaymentQuery to a payment struct,
    ''' with Nothing lists sent as empty strings. XmlRpcStruct.Add throws when the key already
    ''' exists, so a second call on the same struct ends in L1. The function then returns False with
    ''' the reason in pOutReason.
    ''' </summary>
    Public Function AddFldsToPaymentStruct(ByRef pPaymentRetStruct As XmlRpcStruct, Optional ByRef pOutReason As String = "") As Boolean
        Dim I As Short
        On Error GoTo L1
        pOutReason = ""
        If ThePayingList Is Nothing Then ThePayingList = ""
        If ThePayAmtList Is Nothing Then ThePayAmtList = ""

        pPaymentRetStruct.Add("LorveTorInvoicePayingList", ThePayingList)
        pPaymentRetStruct.Add("LorveTorInvoicePaymentAmtList", ThePayAmtList)
        AddFldsToPaymentStruct = True
L0:
        Exit Function
L1:
        Ern = Err.Number
        Erd = Err.Description
        pOutReason = "Add Flds to Payment Struct err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        ' Resuming at L0 leaves without setting the result, so outside MyTesting any error returns
        ' False.
        Resume L0

    End Function
    ''' <summary>
    ''' Do Invoice Payment Query 
    ''' This is used to find further information on a given Pay ID
    ''' </summary>
    Private Function DoInvoicePaymentQuery(Optional ByVal pID As String = "", Optional ByVal pDate As String = "", Optional ByVal pContactId As String = "", _
    Optional ByVal pOpen As Boolean = False, Optional ByVal pCLose As Boolean = False, Optional ByVal pWrite As Boolean = False, _
    Optional ByVal pInvoiceId As String = "", Optional ByVal pAmtStr As String = "", Optional ByVal pPaymentId As String = "", Optional ByRef pOutReason As String = "") As Boolean

        Dim I As Short
        Dim SFN As String
        Dim SFnVal As String
        Dim PaymentRet As XmlRpcStruct
        Dim LclQuery As New XmlRpcStruct
        Dim TP() As String, TA() As String
        Dim ReasonN As Integer
        Dim Pmt As String = ""
        Dim SvFnm As String = ""
        Dim SaverInvoicePaymentId As String
        Dim TestInvoicePaymentNdx As String
        Dim TestInvoicePaymentNdx2 As String = ""
        Dim tInvoicePaymentInvoiceId As String = ""
        Dim tInvoicePaymentId As String = ""
        Dim InvoicePaymentId As String = ""
        Dim Sp As String = vbTab
        Dim ContactId As String = ""
        Dim Amt As String = ""
        Dim AmtD As Double
        Dim Dt As Date

        Dim tAmt As String = ""
        Dim Amt2 As String = ""
        Dim AmtD2 As Double
        Dim Dt2 As Date
        Dim I1 As Integer = 0
        Dim Tnum As String = ""

        ' Errors go to L3, which can resume past database and not-found errors, retry throttled
        ' calls, or hand back the message as pOutReason.
        On Error GoTo L3
        pOutReason = ""
        ' Without an earlier PrintHdr, the temp file name is derived as TempID followed by the
        ' output file name.
        If TempFFn = "" Then TempFFn = TempID & txtOutFFn.Text
        Call SetCtls(False)

        Call fnDebug("Do Invoice Payment Query Entered pid=" & pID & ", Contact=" & pContactId & ", InvoiceId=" & pInvoiceId, 5, False, True, True, False, False)
        LclQuery.Clear()
        If pPaymentId = "31777" Then
            I = I
        End If
        ' No pID means the Id filter becomes the wildcard "%", so the other filters decide which
        ' rows come back.
        If pID <> "" Then
            LclQuery.Add("Id", pID)
        Else
            LclQuery.Add("Id", "%")
        End If
        If pDate <> "" Then
            Pmt = pDate
            ' The pay date matches by prefix, so "12" is sent as "12%".
            If InStr(Pmt, "%") = 0 Then Pmt += "%"
            LclQuery.Add("PayDate", Pmt)
        End If

        If pInvoiceId <> "" Then
            ' A non-numeric invoice id stops the query before any call and returns False with the
            ' reason set.
            If Not IsNumeric(pInvoiceId) Then
                pOutReason = "Invoice Id is not numeric"
                Call fnDebug("Do Invoice Payment Query - " & pOutReason, 5, False, True, True, False, False)
                GoTo L2
            End If
        End If
        If pInvoiceId <> "" Then LclQuery.Add("InvoiceId", pInvoiceId)
        If pInvoiceId = "31446" Then
            I = I
        End If
        ' TP and TA are erased so that GetInvoicePaymentsFromArray starts with Nothing arrays. Its
        ' results are joined with commas, so TP {"7","9"} gives ThePayingList "7,9".
        Erase TP
        Erase TA
        ThePayAmtList = ""
        ThePayingList = ""
        InvoicePaymentObj = GetInvoicePaymentsFromArray(pInvoiceId, pPaymentId, TP, TA, pOutReason)
        If TP IsNot Nothing Then ThePayingList = Join(TP, ",")
        If TA IsNot Nothing Then ThePayAmtList = Join(TA, ",")
        ' The remote InvoicePayment query runs only when the local lookup returned Nothing. It
        ' reads at most 1000 rows from page 0, and each returned field follows the order of
        ' InvoicePaymentRetFldsAR.
        If InvoicePaymentObj Is Nothing Then
            ThrottlingB4("InvoicePayment01000_1 ")
            InvoicePaymentObj = TheInterface.Query(APIKey, "InvoicePayment", 1000, 0, LclQuery, _
                                            InvoicePaymentRetFldsAR)
            ThrottlingAfter()
        End If
        Results.Text &= "Invoice Payment Success  ID: " & vbCrLf
        If InvoicePaymentObj IsNot Nothing Then I = InvoicePaymentObj.length
        ' Finding no payments is not a failure: a status line with code 4 is appended to
        ' TheStatusWriteMsg and the function still returns True.
        If InvoicePaymentObj Is Nothing OrElse InvoicePaymentObj.length = 0 Then
            I = I
            pOutReason = "No Invoice Payments found for invoice=" & pInvoiceId & " Date=" & pDate & " Amt=" & pAmtStr & " contactId=" & _
            pContactId & " payment may not be written "
            TheStatusWriteMsg &= vbCrLf & "4," & pOutReason
        End If
        If InvoicePaymentObj IsNot Nothing Then Call fnDebug("Do Invoice Payment Query Returned=" & InvoicePaymentObj.length, 5, False, True, True, False, False)

        If pInvoiceId = "31446" Then
            I = I
        End If
        InvCnt = 0
        If InvoicePaymentObj IsNot Nothing Then
        For Each InvoicePaymentRetStruct In InvoicePaymentObj
            ' The two parallel arrays grow together to 500 slots past the current index, so one
            ' index always names the same payment in both.
            If InvoicePaymentNdx > UBound(InvoicePaymentIDAR) Then
                ReDim Preserve InvoicePaymentInvoiceIDAR(InvoicePaymentNdx + 500)
                ReDim Preserve InvoicePaymentIDAR(InvoicePaymentNdx + 500)
            End If
            InvCnt += 1
            TestInvoicePaymentNdx = InvoicePaymentRetStruct("Id")
            I = I
            ' The list box is cleared once it holds over 1000 entries, which keeps its size
            ' bounded during long runs.
            If ListBox1.Items.Count > 1000 Then
                ListBox1.Items.Clear()
            End If

            ListBox1.Items.Add(InvoicePaymentRetStruct("Id") & TheDlm & _
                                    InvoicePaymentRetStruct("InvoiceId") & TheDlm & _
                                    InvoicePaymentRetStruct("PayDate") & TheDlm & _
                                    InvoicePaymentRetStruct("Amt") & TheDlm & _
                                    InvoicePaymentRetStruct("PayStatus") & " " & _
                                    InvoicePaymentRetStruct("SkipCommissions"))
            SvFnm = ""
            ' The row holds every return field in the order of InvoicePaymentRetFldsAR, each
            ' followed by TheDlm. ProductProgram and DownloadResult are appended, and at write
            ' time every TheDlm becomes a Tab.
            For I = 0 To UBound(InvoicePaymentRetFldsAR)
                SFN = InvoicePaymentRetFldsAR(I)
                SFnVal = InvoicePaymentRetStruct(SFN)
                SvFnm &= SFnVal & TheDlm
            Next I
            If InvoiceId = "33070" Then
                I = I
            End If
            SvFnm &= ProductProgram & vbTab & DownloadResult
            If pWrite Then
                ' The ignore test and MarkWritten use the form-level InvoiceId and DetRec, not
                ' values from this payment row.
                If Not IsToIgnore(InvoiceId) Then
                    PrintLine(2, Replace(SvFnm, TheDlm, vbTab))
                    OutCnt += 1
                    If Not MarkWritten(DetRec, pOutReason) Then
                        ' When marking fails with RetB set to 2, the function leaves through L2
                        ' without setting its result, so it returns False.
                        If RetB = 2 Then GoTo L2
                    End If
                End If
            End If
            If pAmtStr <> "" Then
                tAmt = InvoicePaymentRetStruct("Amt")
                AmtD2 = Val(tAmt)
                If Val(pAmtStr) <> Val(tAmt) Then

                End If
            End If
            If InvoicePaymentRetStruct("InvoiceId") = "31446" Then
                I = I
            End If
            If InvoicePaymentRetStruct("InvoiceId") = "30970" Then
                I = I
            End If
            InvoicePaymentInvoiceIDAR(InvoicePaymentNdx) = InvoicePaymentRetStruct("InvoiceId")
            InvoicePaymentIDAR(InvoicePaymentNdx) = InvoicePaymentRetStruct("Id")
            SvFnm = InvoicePaymentIDAR(InvoicePaymentNdx)

            ' Resume Next covers the two key reads, so a row missing PaymentId or InvoiceId keeps
            ' the previous values instead of reaching L3.
            On Error Resume Next

            InvoicePaymentId = InvoicePaymentRetStruct("PaymentId")
            tInvoicePaymentInvoiceId = InvoicePaymentRetStruct("InvoiceId")
            On Error GoTo L3
            If InvoicePaymentId = "30806" Then
                If tInvoicePaymentInvoiceId = "31446" Then
                    I = I
                End If
                If pInvoiceId = "31446" Then
                    I = I
                End If
            End If

            If pInvoiceId = "31446" Then
                I = I
            End If
            ' InvoicePaymentNdx is form-level and is not reset here, so payments gather across
            ' calls. DoTheInvoicesByProcessingObj later scans these entries and marks them with
            ' "~".
            InvoicePaymentCollection.Add(InvoicePaymentRetStruct)
            InvoicePaymentNdx += 1

        Next InvoicePaymentRetStruct
        End If
        Call fnDebug("Do Invoice Payment Query 111 InvoicePaymentNdx=" & InvoicePaymentNdx & ", InvCnt=" & InvCnt, 5, False, True, True, False, False)
        If pCLose Then
            FileClose(2)
            ' The file is moved only when the temp name differs from the output name. The
            ' Scripting MoveFile call raises an error if the destination file already exists.
            If TempFFn <> txtOutFFn.Text Then SysFileObj.MoveFile(TempFFn, txtOutFFn.Text)
        End If

        DoInvoicePaymentQuery = True
L2:

        Call fnDebug("Do Invoice Payment Query Exit " & DoInvoicePaymentQuery & " " & pOutReason & " id=" & pID & " InvoiceId=" & pInvoiceId, 5, False, True, True, False, False)
        Exit Function
L3:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do InvoicePayment Query Err=" & Ern & _
                        " hex(" & Hex(Ern) & ") " & Erd

        ' Database and not-found errors resume at the next statement, so one bad row does not end
        ' the query.
        If Ern = 5 And InStr(Erd, "[DatabaseError]") > 0 Then
            Msg = "An error has occurred in accessing the Infusionsoft database. " & vbCrLf & Msg
            Resume Next
        End If



        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            I1 = I1 + 1
            Resume Next
        End If

        ' An invalid API key writes status 16 and calls CloseEnd.
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()

        End If


        If MyTesting Then
            If Ern = 5 AndAlso InStr(Erd, "[InvalidKey]") > 0 Then
                Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
                CloseEnd()
            End If

            Stop
            Resume
        End If

        ' When ThrottleErr reports a throttling error, Resume repeats the failing call. Any other
        ' error ends the function with the message in pOutReason and a False result.
        If ThrottleErr(Ern, Erd, "") Then Resume
        pOutReason = Msg

    End Function

End Class
