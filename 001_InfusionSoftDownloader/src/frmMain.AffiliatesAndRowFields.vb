' Downloads affiliate rows and builds delimited detail records from XML-RPC query results.
' DoGetAffiliates creates the shared TheInterface proxy, which the other query methods also call,
' so it must exist before they run. Every field is joined with TheDlm, and a missing source still
' adds its delimiters so that columns stay aligned across records. Detail methods append to ByRef
' record strings and also return their own part. Each API call is wrapped in
' ThrottlingB4/ThrottlingAfter, and error handlers either retry through ThrottleErr or log and
' end.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Queries the Affiliate table for rows whose Id equals pID, asking for up to 1000 rows from
    ''' page 0. It writes a tab-separated header and then one line per row to a file under TempID
    ''' &amp; Pth, and moves that file to Pth once all rows are done. It returns True on reaching
    ''' the end; on an error that is not retried, it closes channel 2 and returns the default False.
    ''' </summary>
    Private Function DoGetAffiliates(ByVal pID As String) As Boolean
        On Error GoTo Error_Handler
        '  Download Affiliates 

        Dim DefSt As Short = 0
        Dim Cnt As Short
        Dim DefFld As String = ""
        Dim RetRec As String = ""
        Dim TempS As String = ""
        Dim RetFldsAR() As String = Nothing
        Dim ReturnedStruct As CookComputing.XmlRpc.XmlRpcStruct
        Dim ReturnedObj As Object
        Dim DefFldsAR() As String = Nothing

        ReturnedStruct = New CookComputing.XmlRpc.XmlRpcStruct
        ' Hdr and OutCnt are shared fields, and OutCnt = 0 means the header and output file have
        ' not been written yet. Resetting them here makes the first returned row open a fresh
        ' file.
        Hdr = ""
        OutCnt = 0

        ReturnedStruct.Clear()
        ReturnedStruct.Add("Id", pID)  'Get to much stuff.  Got email from them.

        ' The arrays get 31 slots so that names can be added with DefSt as a running index; they
        ' are trimmed to the real count afterwards.
        DefSt = 30
        ReDim RetFldsAR(DefSt)
        ReDim DefFldsAR(DefSt)

        DefSt = 0
        RetFldsAR(DefSt) = "Id"
        DefSt += 1
        RetFldsAR(DefSt) = "ContactId"
        DefSt += 1
        RetFldsAR(DefSt) = "ParentId"
        DefSt += 1
        RetFldsAR(DefSt) = "LeadAmt"
        DefSt += 1
        RetFldsAR(DefSt) = "LeadPercent"
        DefSt += 1
        RetFldsAR(DefSt) = "SaleAmt"
        DefSt += 1
        RetFldsAR(DefSt) = "SalePercent"
        DefSt += 1
        RetFldsAR(DefSt) = "PayoutType"
        DefSt += 1
        RetFldsAR(DefSt) = "DefCommissionType"
        DefSt += 1
        RetFldsAR(DefSt) = "Status"
        DefSt += 1
        RetFldsAR(DefSt) = "AffName"
        DefSt += 1
        RetFldsAR(DefSt) = "Password"
        DefSt += 1
        RetFldsAR(DefSt) = "AffCode"
        DefSt += 1
        RetFldsAR(DefSt) = "NotifyLead"
        DefSt += 1
        RetFldsAR(DefSt) = "LeadCookieFor"
        DefSt += 1

        ' After the last name, DefSt points one slot past it. With 15 names DefSt is 15, becomes
        ' 14, and both arrays end up as 0..14. DefFldsAR keeps the same length so each entry lines
        ' up with RetFldsAR as an optional header override; all of its entries are empty here.
        DefSt = DefSt - 1
        ReDim Preserve RetFldsAR(DefSt)
        ReDim Preserve DefFldsAR(DefSt)

        ListBox1.Items.Clear()
        Results.Text = ""
        ' TheInterface is set here. GetPayPlanDet and GetCCharge call TheInterface.Query and rely
        ' on it already being created.
        TheInterface = CookComputing.XmlRpc.XmlRpcProxyGen.Create(GetType(iFace))
ResetQ01000:
        ThrottlingB4("Affiliate01000")
        ReturnedObj = TheInterface.Query(APIKey, "Affiliate", 1000, 0, ReturnedStruct, RetFldsAR)
        ThrottlingAfter()
        If Not ReturnedObj Is Nothing Then
            fnDebug("Do Get AffiliatesReturned=" & ReturnedObj.length, 5, False, True, True, False, False)
        End If
        ' ReturnedStruct, which held the filter, is reassigned to each returned row struct.
        For Each ReturnedStruct In ReturnedObj  'for each row returned
            RetRec = ""
            ' This first pass builds the list-box record. On the very first field of the first
            ' row, it also writes the header, because OutCnt is 1 from then on.
            For Cnt = 0 To UBound(RetFldsAR)  'Header
                Msg = ""
                DefFld = ReplaceSpecChars(ReturnedStruct.Item(RetFldsAR(Cnt)), Msg)  'remove crlf tab
                If Msg <> "" Then
                    fnDebug("Do Get Afficiates " & RetFldsAR(Cnt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If
                RetRec = RetRec & DefFld & TheDlm
                If OutCnt = 0 Then  'start building header
                    For DefSt = 0 To UBound(RetFldsAR)
                        DefFld = RetFldsAR(DefSt)
                        ' A non-empty DefFldsAR entry replaces the API field name in the header.
                        If DefFldsAR(DefSt) <> "" Then DefFld = DefFldsAR(DefSt)
                        Hdr = Hdr & DefFld & TheDlm
                    Next
                    TempS = TempID & Pth & "Affiliates.valbevo"
                    FileOpen(2, TempS, OpenMode.Output)
                    ' Channel 2 stays open until the rows are done. TheDlm becomes a tab, so each
                    ' header name, and later each data value, ends with a trailing tab.
                    PrintLine(2, Replace(Hdr, TheDlm, Chr(9)))
                    OutCnt += 1
                    ' Because every name is followed by TheDlm, HdrAR gets one extra empty element
                    ' at the end.
                    HdrAR = Split(Hdr, TheDlm)
                End If '39 do rec entry once
            Next
            ListBox1.Items.Add(RetRec)
            RetRec = ""
            ' The second pass reads and cleans the same fields again to build the file line for
            ' this row.
            For DefSt = 0 To UBound(RetFldsAR)  'Data
                Msg = "" 'remove crlf tab
                DefFld = ReplaceSpecChars(ReturnedStruct.Item(RetFldsAR(DefSt)), Msg)
                If Msg <> "" Then
                    fnDebug("Do Get Afficiates 2 " & RetFldsAR(DefSt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If
                RetRec = RetRec & DefFld & TheDlm
            Next
            PrintLine(2, Replace(RetRec, TheDlm, Chr(9)))
            OutCnt += 1
        Next  'each struct returned
        ' The file is opened only when the first row arrives. With zero rows nothing is closed or
        ' moved, and no Affiliates file is produced.
        If OutCnt > 0 Then
            FileClose(2)
            SysFileObj.MoveFile(TempID & Pth & "Affiliates.valbevo", Pth & "Affiliates.valbevo")
        End If
        Return True
' Reached only through On Error. In MyTesting it breaks into the debugger and retries the failing
' line. If ThrottleErr returns True, the same line is retried.
Error_Handler:  '40
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Get Affiliates Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        If ThrottleErr(Ern, Erd, "") Then
            Resume
        End If
        FileClose(2)
    End Function

    ''' <summary>
    ''' Appends every invoice field and then every invoice-item field, each followed by TheDlm, to
    ''' both pOutDetRec and pOutSaveDetRecAfterPay. It returns only the item values joined by
    ''' TheDlm. The Description item is split into extra columns, and the two pay-plan columns go
    ''' only into the ByRef records.
    ''' </summary>
    Private Function GetInvoiceItemsRetFlds(ByRef pOutDetRec As String, ByRef pOutSaveDetRecAfterPay As String, ByVal InvoiceRetStruct As CookComputing.XmlRpc.XmlRpcStruct, ByVal pInvoiceItemsRetStruct As CookComputing.XmlRpc.XmlRpcStruct) As String
        Dim Cnt As Short

        Dim DefSt As Short
        Dim DefAt As Short
        Dim StatAddon As String = ""
        Dim Desc As String = ""
        Dim Desc2 As String = ""
        Dim DetQty As String = ""
        Dim PayPlanQty As String = ""
        Dim RetRec As String = ""
        On Error GoTo Error_Handler
        '39 add to data rec

        '38 only need to use this routine once
        BaseMod.WhereAt = "DIQAMP, InvoiceRetFldsAR Cnt=" & UBound(InvoiceRetFldsAR)
        For DefSt = 0 To UBound(InvoiceRetFldsAR)
            Msg = "" 'remove crlf tab
            ' Invoice fields are cleaned with ReplaceSpecChars and logged when something was
            ' replaced. Item fields below use CleanFldSub instead.
            StatAddon = ReplaceSpecChars(InvoiceRetStruct.Item(InvoiceRetFldsAR(DefSt)), Msg)
            If Msg <> "" Then
                fnDebug("Get Invoice Items Ret Flds " & InvoiceRetFldsAR(DefSt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
            End If
            pOutDetRec = pOutDetRec & StatAddon & TheDlm  'part of 39
            pOutSaveDetRecAfterPay = pOutSaveDetRecAfterPay & StatAddon & TheDlm  'part of 39
        Next DefSt

        ''''Use the following for the rows beyond the header and return the details returned'''''
        'I do not need to check to make sure they are in $ amounts since infusionsoft does not do multi currency
        '38 'Not 39 repeat code
        BaseMod.WhereAt = "DIQAMP, InvoiceItemsRetFldsAR Cnt=" & UBound(InvoiceItemsRetFldsAR)
        PayPlanQty = ""
        For Cnt = 0 To UBound(InvoiceItemsRetFldsAR)
            StatAddon = CleanFldSub(pInvoiceItemsRetStruct.Item(InvoiceItemsRetFldsAR(Cnt)))
            ' Description "A - $5 per trial (Qty 1)" splits into "A" and "$5 per trial (Qty 1)".
            ' StatAddon becomes "$5 per trial (Qty 1)" & TheDlm & "A". "(Qty " sits at 14 in the
            ' second part, so Desc2 = "$5 per trial". In Desc, "(Qty " starts at 18, so DefSt =
            ' 23, ")" is found at 24, and DetQty = "1".
            If InvoiceItemsRetFldsAR(Cnt) = "Description" Then  'Subscription Payments2.00 Trial - $5 per trial (Qty 1)"
                Desc = StatAddon
                sAR = Split(StatAddon, " - ")
                sarCnt = UBound(sAR)
                ' When Split yields no elements, StatAddon keeps the Description unchanged and
                ' PayPlanQty stays empty, so no extra columns are added.
                If sarCnt > -1 Then
                    DefSt = InStr(Desc, "(Qty ")  'stops at
                    StatAddon = sAR(sarCnt) & TheDlm & sAR(0)  'the field
                    Desc2 = ""  'Clear
                    If sarCnt > 0 Then  'stop at the first - so there may be a qty stop at there
                        DefAt = InStr(sAR(1), "(Qty ")
                        If DefAt > 0 Then
                            Desc2 = Trim(Strings.Left(sAR(1), DefAt - 1))
                        Else
                            Desc2 = sAR(1)
                        End If
                    End If
                    '$5 per trial
                    DefSt = DefSt  'there is a $ at the begining to get the $ at the begining of the string
                    ' The "$" is removed, giving "5 per trial" in the example.
                    PayPlanQty = Replace(Desc2, "$", "") & TheDlm  'Product1 = Trial then Product2 = paying qty
                    ' Without "(Qty " an empty quantity column is still added, so a split
                    ' Description always adds exactly two PayPlanQty columns.
                    If DefSt > 0 Then  '38'the front of the string used to get the - qty, sometimes the str is not found
                        DefSt += Len("(Qty ")
                        DefAt = InStr(DefSt, Desc, ")")
                        ' If no ")" follows, the Mid length becomes 0, DetQty is "", and the
                        ' column is left empty.
                        If DefAt = 0 Then DefAt = DefSt
                        DetQty = Trim(Mid(Desc, DefSt, DefAt - DefSt))
                        If IsNumeric(DetQty) Then
                            DefSt = DefSt  'capture the qty from the description
                            PayPlanQty = PayPlanQty & DetQty & TheDlm  'product3 = ProductQty3
                        Else
                            PayPlanQty = PayPlanQty & TheDlm  'Add null fields
                        End If
                    Else
                        PayPlanQty = PayPlanQty & TheDlm  'Add null fields
                    End If
                End If  'Split did not return ""
                DefSt = DefSt  '39'Not return just used for possible stop
            End If  'the description
            ' PayPlanQty is non-empty only right after the Description field, and it is cleared
            ' for every other field.
            pOutDetRec = pOutDetRec & StatAddon & TheDlm & PayPlanQty  ' 39'Not explicit
            pOutSaveDetRecAfterPay = pOutSaveDetRecAfterPay & StatAddon & TheDlm & PayPlanQty
            PayPlanQty = ""
            RetRec = RetRec & StatAddon & TheDlm
        Next Cnt
        Return RetRec
' Without MyTesting, the function ends returning Nothing. The ByRef records keep whatever was
' appended before the error.
Error_Handler:  '40
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Invoice Item Ret Flds Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
    End Function

    ''' <summary>
    ''' Looks up the PayPlan row for pInvoiceId, taking at most one row. It returns that row's
    ''' values joined by TheDlm. pPayPlanData is set to "true" &amp; TheDlm followed by the same
    ''' values. BaseMod.IsPayPlan tells callers whether a row came back. With no row, the return is
    ''' "" and pPayPlanData is left as passed in.
    ''' </summary>
    Private Function GetPayPlanDet(ByRef pPayPlanData As String, ByVal pInvoiceId As String) As String
        Dim bMyReturn As Object
        Dim ReturnedStruct As CookComputing.XmlRpc.XmlRpcStruct
        Dim RetRec As String = ""
        Dim DefSt As Short
        Dim DefRow As Short
        Dim ReturnedStructPP As CookComputing.XmlRpc.XmlRpcStruct
        Dim DefFld As String = ""
        ReturnedStructPP = New CookComputing.XmlRpc.XmlRpcStruct
        On Error GoTo Error_Handler
        ReturnedStructPP.Clear()
        ReturnedStructPP.Add("InvoiceId", pInvoiceId)
        BaseMod.IsPayPlan = False
ResetQPP00001:
        ThrottlingB4("PayPlan00001")
        bMyReturn = TheInterface.Query(APIKey, "PayPlan", 1, 0, ReturnedStructPP, PayPlanRetFldsAR)
        ThrottlingAfter()
        If Not bMyReturn Is Nothing Then
            fnDebug("Get Pay Plan Det Returned=" & bMyReturn.length, 5, False, True, True, False, False)
        End If
        DefRow = 0
        For Each ReturnedStruct In bMyReturn
            BaseMod.IsPayPlan = True
            pPayPlanData = "true" & TheDlm
            DefRow += 1
            ' Stops at UBound - 1, so the last name in PayPlanRetFldsAR is requested from the API
            ' but not copied into either output.
            For DefSt = 0 To UBound(PayPlanRetFldsAR) - 1
                pPayPlanData = pPayPlanData & ReturnedStruct.Item(PayPlanRetFldsAR(DefSt)) & TheDlm
                RetRec = RetRec & ReturnedStruct.Item(PayPlanRetFldsAR(DefSt)) & TheDlm
            Next
            ' Only the first row is used.
            Exit For
        Next

        Return RetRec
Error_Handler:  '40
        Ern = Err.Number
        Erd = Err.Description
        Msg = ", Get Pay Plan Get Err=" & Ern & " Hex(" & Hex(Ern) & ") " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        ' Errors that are not throttling errors write status code 16 and call CloseEnd.
        If ThrottleErr(Ern, Erd, "") Then
            Resume
        End If
        CommonStub.StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CommonStub.CloseEnd()
    End Function


    ''' <summary>
    ''' Appends each contact field to pDetRec, pOutSaveDetRecAfterPay and the return value. When
    ''' pContactRespStruct is Nothing, empty values are still followed by TheDlm so the column count
    ''' does not change. It then appends CreditCardRec, and JobRec when DoJob is set, but only to
    ''' pDetRec and the return value. If ContactRetFldsAR is Nothing, nothing is appended,
    ''' pOutReason explains why, and "" is returned.
    ''' </summary>
    Private Function GetCustDetailsFromRetFlds(ByRef pDetRec As String, ByRef pOutSaveDetRecAfterPay As String, ByVal pContactRespStruct As CookComputing.XmlRpc.XmlRpcStruct, ByVal pInvoiceRetStruct As CookComputing.XmlRpc.XmlRpcStruct, Optional ByRef pOutReason As String = "") As String
        Dim DefSt As Short
        Dim AttemptSStat As String
        Dim StatAddon As String = ""
        Dim DefFld As String = ""
        Dim RetRec As String = ""
        On Error GoTo Error_Handler

        If Not ContactRetFldsAR Is Nothing Then BaseMod.WhereAt = "DIQAMP, contract Cnt=" & UBound(ContactRetFldsAR)
        If ContactRetFldsAR Is Nothing Then
            pOutReason = "Contract Ret Flds AR is nothing "
        Else
            For DefSt = 0 To UBound(ContactRetFldsAR)
                DefFld = ""
                Msg = "" 'remove crlf tab
                If Not pContactRespStruct Is Nothing Then DefFld = ReplaceSpecChars(pContactRespStruct.Item(ContactRetFldsAR(DefSt)), Msg)
                If Msg <> "" Then
                    fnDebug("Get Customer Details " & ContactRetFldsAR(DefSt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                End If
                pDetRec = pDetRec & DefFld & TheDlm
                pOutSaveDetRecAfterPay = pOutSaveDetRecAfterPay & DefFld & TheDlm
                RetRec = RetRec & DefFld & TheDlm
            Next DefSt


            ''''########CC Records############'''''
            ' Added DIQAMP Since the Credit card is only used to create the invoice
            '   maybe there will more since the contact should have to many, but the invoice can only have one.  
            BaseMod.WhereAt = "GCD, check CC contact Cnt=" & UBound(ContactRetFldsAR)
            AttemptSStat = " no Invoice Ret Struct "  'default status
            ' AttemptSStat only adds context to log and reason messages.
            If Not pInvoiceRetStruct Is Nothing Then AttemptSStat = " ContactId=" & pInvoiceRetStruct.Item("ContactId")

            If CreditCardRec <> "" Then  '######added DIQAMP.  add these blank fields so nothing gets out of alignment.  

                ' Only this branch does work. It runs when CreditCardRec begins with two
                ' delimiters, PaymentRetStruct exists and the contact struct exists. It stores the
                ' payment's ChargeId in the shared CChargeId and passes the contact Id to
                ' GetCreditCardSub. The other branches leave all state unchanged.
                If CreditCardRec.StartsWith(TheDlm & TheDlm) AndAlso Not PaymentRetStruct Is Nothing Then  'We are using the invoice structure which has most of the data
                    If Not pContactRespStruct Is Nothing Then
                        DefFld = pContactRespStruct.Item("Id")

                        ''''####CCharge may need to create parent recs for creditcard and product and return the id's to the csv file.  
                        CChargeId = PaymentRetStruct.Item("ChargeId")
                        If Not GetCreditCardSub(DefFld, TheDlm, pOutReason, "", "", CChargeId) Then DefSt = DefSt
                    Else
                        pOutReason = "pContactRespStruct is nothing " & AttemptSStat
                    End If
                    DefSt = DefSt
                ElseIf CreditCardRec.StartsWith(TheDlm & TheDlm) AndAlso CChargeId > 0 AndAlso CChargeRetStruct Is Nothing Then  'We are using the CCharge table to get the CCArd Ret Flds
                    DefSt = DefSt

                ElseIf CreditCardRec.StartsWith(TheDlm & TheDlm) AndAlso CChargeId = 0 Then  'No record in CC or CharGE Table
                    DefSt = DefSt
                ElseIf CreditCardRec.StartsWith(TheDlm & TheDlm) Then
                    DefSt = DefSt
                Else
                    DefSt = DefSt  'Future non CCharge??
                End If 'EX empty

            Else
                fnDebug("Get Cust Detail - Credit Card Rec is blank " & AttemptSStat, 5, False, True, True, False, False)
            End If
            ' CreditCardRec is appended without an added TheDlm, so its fields must already carry
            ' their own delimiters.
            RetRec = RetRec & CreditCardRec
            pDetRec = pDetRec & CreditCardRec

            If DoJob Then
                RetRec = RetRec & JobRec
                pDetRec = pDetRec & JobRec
            Else
                DefSt = DefSt
            End If
        End If

        fnDebug("Get Cust Details Exit " & RetRec & " " & pOutReason, 5, False, True, True, False, False)
        Return RetRec
Error_Handler:  '40
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Cust Details Err=" & Ern & " Hex(" & Hex(Ern) & ") " & Erd
        ' In MyTesting, after Stop the function returns False, which becomes the string "False".
        ' Otherwise it writes status 16 and calls CloseEnd.
        If MyTesting Then
            Stop
            Return False
            Resume
        End If
        CommonStub.StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CommonStub.CloseEnd()
    End Function

    ''' <summary>
    ''' Fetches the CCharge row whose Id is pID, asking for up to 2 rows but using the first. That
    ''' row is kept in the shared CChargeRetStruct, and each cleaned field is appended with TheDlm
    ''' to pDetRec and pOutRec. It returns True only when a row struct was read, and returns False
    ''' at once when DoCCharge is off.
    ''' </summary>
    Private Function GetCCharge(ByVal pID As Integer, ByRef pDetRec As String, ByVal pCChargeRespStruct As CookComputing.XmlRpc.XmlRpcStruct, Optional ByRef pOutRec As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim DefSt As Short
        Dim RowID As Integer
        Dim Tmp As Object
        Dim DefFld As String = ""

        RowID = pID
        On Error GoTo Error_Handler
        BaseMod.WhereAt = "DIQAMP, CCharge Cnt=" & UBound(CChargeRetFldsAR)
        pOutRec = ""
        pOutReason = ""
        ' Cleared before the DoCCharge check, so an earlier result is not left behind when the
        ' option is off.
        CChargeRetObj = Nothing  'clear
        If Not DoCCharge Then Exit Function  'make sure option is still selected


        ''''####CCharge may need to create parent recs for creditcard and product and return the id's to the csv file.  
        Tmp = New String(TheDlm, CChargeRetFldsAR.Length)
        Query.Clear()
        Query.Add("Id", pID)
ResetQCCharge:  '41 Statistics success added
        ThrottlingB4("CCharge00002 ")
        CChargeRetObj = TheInterface.Query(APIKey, "CCharge", 2, 0, Query, CChargeRetFldsAR)
        ThrottlingAfter()
        If CChargeRetObj Is Nothing Then
            pOutReason = "no return"
            ' When no result comes back, the blank delimiters keep later columns aligned. In the
            ' "no return struct" case nothing is appended.
            pDetRec = pDetRec & Tmp
            pOutRec = pOutRec & Tmp
        Else
            fnDebug("Get C Charge Returned=" & CChargeRetObj.length, 5, False, True, True, False, False)
            CChargeRetStruct = CChargeRetObj(0)
            If CChargeRetStruct Is Nothing Then
                pOutReason = "no return struct"
            Else
                If Not CChargeRetObj Is Nothing Then
                    fnDebug("Get C Charge 2 Returned=" & CChargeRetObj.length, 5, False, True, True, False, False)
                End If
                For DefSt = 0 To UBound(CChargeRetFldsAR)
                    DefFld = ""
                    Msg = "" 'remove crlf tab
                    DefFld = ReplaceSpecChars(CChargeRetStruct.Item(CChargeRetFldsAR(DefSt)), Msg)
                    If Msg <> "" Then
                        fnDebug("Get CC Charge " & CChargeRetFldsAR(DefSt) & " Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                    End If
                    pDetRec = pDetRec & DefFld & TheDlm
                    pOutRec = pOutRec & DefFld & TheDlm
                Next
                If UBound(CChargeRetObj) > 9 Then DefSt = DefSt
                GetCCharge = True
            End If
        End If
' Both the normal path and the error path end here. The exit is logged only when the result is
' False.
Error_Handler_Exit:
        If Not GetCCharge Then
            fnDebug("Get C Charge exit " & GetCCharge & " " & pOutReason, 5, False, True, True, False, False)
        End If
        Exit Function
' In MyTesting the function returns True. Otherwise it writes status 24 and resumes at the exit,
' returning False.
Error_Handler:  '40
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get C Charge Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Return True
            Resume
        End If
        CommonStub.StatusWrite("24," & Msg, OpenMode.Output, True, True, 3, False)
        Resume Error_Handler_Exit
    End Function

    ''' <summary>
    ''' Has no body, so it always returns False.
    ''' </summary>
    Private Function DoGetAffliatesMelnovel(ByVal pID As String) As Boolean
    End Function

End Class
