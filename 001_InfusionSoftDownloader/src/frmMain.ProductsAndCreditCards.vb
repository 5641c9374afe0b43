' Looks up product and credit-card data for the main form, either from preloaded lists or through
' throttled queries on TheInterface, and hands the results back through ByRef arguments and shared
' form fields. The two product functions take an Id and find the matching XmlRpcStruct in the
' parallel lists ProductIdListOf and ProductRetStructListOf when DoingProductLookUPs is set;
' otherwise they query the Product table, and in both cases they store the struct in the caller's
' collection under the caller's key. GetCreditCardSub finds the card through the charge
' (GetCCharge), the card lists or a CreditCard query, and builds one delimited record of card
' fields followed by charge fields in CreditCardRec. Every query sits between ThrottlingB4 and
' ThrottlingAfter. Each error handler retries the failing statement with Resume when ThrottleErr
' returns True, and otherwise reports through StatusWrite and calls CloseEnd. Timer1 counts
' TimeToEndRunning down and calls CloseEnd when it runs out.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports System.Threading
Imports CookComputing.XmlRpc
Imports Microsoft.Win32
Imports vb = Microsoft.VisualBasic


Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

	
	''' <summary>
	''' The button only starts the payments-with-invoice-payments run; all the work is in
	''' DoGetPaymentsWithInvoicePayments.
	''' </summary>
	Private Sub cmdGetInvoicePayments_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGetInvoicePayments.Click
		Call DoGetPaymentsWithInvoicePayments()
    End Sub


	Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
		' Interval is in milliseconds, so each tick removes Interval/1000 seconds; with
		' TimeToEndRunning = 5 and Interval = 500 the tenth tick reaches 0 and closes the run.
		TimeToEndRunning = TimeToEndRunning - (Timer1.Interval / 1000)
		If TimeToEndRunning <= 0 Then
			CloseEnd()
		End If
    End Sub
	''UPGRADE_NOTE: pOutItemCol Was upgraded from ByVal to ByRef. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FAE78A8D-8978-4FD4-8208-5B7324A8F795"'
	''UPGRADE_NOTE: pProductProgramObj Was upgraded from ByVal to ByRef. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FAE78A8D-8978-4FD4-8208-5B7324A8F795"'
	Private Function GetProductJust1Sub(ByVal pProdKeyInCol As String, ByVal pProductId As String, ByRef pProductProgramObj As Object, ByRef pProductProgramStruct As CookComputing.XmlRpc.XmlRpcStruct, Optional ByRef pOutItemCol As Collection = Nothing, Optional ByRef pProdTable As String = "", Optional ByRef pOutReason As String = "") As Boolean
        ' Returns True when exactly one product came back (after adding it to pOutItemCol) or when
        ' several came back (reason "Multiple", nothing added); it returns False for no result or
        ' an empty result, with the reason in pOutReason.
        Dim i As Short
        Dim RetB As Boolean
        Dim tempItemCol As Collection
        Dim WhereAtVb6 As Short
        Dim TheProdId As String
        Dim TName As String
        Dim TempObj As Object
        Dim tempString As String
        Dim j As Short
        Dim DoQuery As Boolean
        TheProdId = ""

        On Error GoTo ErrorHandler
        ' ProductQuery is a shared struct, so it is cleared first to drop any filter left by an
        ' earlier call before the Id filter is set.
        ProductQuery.Clear()

        ProductQuery.Add("Id", pProductId)
        ' ProductIdListOf and ProductRetStructListOf are parallel lists: the index found for the
        ' Id in the first picks the struct at the same index in the second.
        If DoingProductLookUPs AndAlso ProductIdListOf IsNot Nothing Then
            If ProductIdListOf.Count > 0 Then
                i = ProductIdListOf.IndexOf(pProductId)
                If i >= 0 Then
                    pProductProgramStruct = CType(ProductRetStructListOf.Item(i), CookComputing.XmlRpc.XmlRpcStruct)
                    'UPGRADE_WARNING: Couldn't resolve default property of object pProductProgramObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    pProductProgramObj = New Object() {Nothing}
                    ' A cache hit is wrapped in a one-element array so the code below handles it
                    ' exactly like a query result of length 1.
                    pProductProgramObj(0) = pProductProgramStruct
                Else
                    Call fnDebug("Product Not found in list " & pProductId)
                    DoQuery = True
                End If
            Else
                DoQuery = True
            End If
        Else
            DoQuery = True
        End If
        If DoQuery Then
            ' Reached on any cache miss, including when lookups are off or the list is empty.
            ThrottlingB4("Product00001_x")
            'get by only it's Id
            pProductProgramObj = TheInterface.Query(APIKey, "Product", 1, 0, ProductQuery, ProductsRetFldsAR)
            ThrottlingAfter()
            If pProductProgramObj IsNot Nothing Then Call fnDebug("Get Product Just 1 Sub Returned=" & pProductProgramObj.length)
        End If
        If pOutItemCol Is Nothing Then
            Call CollectionClear(pOutItemCol)
        End If

        ' With more than one row the "Multiple" branch returns True but leaves pOutItemCol and
        ' ProductProgram untouched, so callers must not assume an item was stored.
        If pProductProgramObj Is Nothing Then
            pOutReason = "Not found - obj is nothing " & pProductId
        ElseIf pProductProgramObj.length = 1 Then
            For Each pProductProgramStruct In pProductProgramObj
                ' ProductProgram is a form-level field, so the name of the found product outlives
                ' this call.
                ProductProgram = CStr(pProductProgramStruct.Item("ProductName"))
                WhereAt = "DIQAMP, P-pProdKey=" & pProdKeyInCol
                'UPGRADE_WARNING: Couldn't resolve default property of object pOutItemCol.Add(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                On Error Resume Next
                ' Errors from Add are captured into Ern/Erd instead of reaching the handler; a key
                ' already in the collection (error 457) leaves the earlier entry in place.
                pOutItemCol.Add(pProductProgramStruct, pProdKeyInCol)
                Ern = Err.Number
                Erd = Err.Description
                On Error GoTo ErrorHandler
                If Ern = 0 OrElse Ern = 457 Then
                Else
                    i = i
                End If
                ' Only the first element is used; the length check above already guarantees there
                ' is just one.
                Exit For
            Next pProductProgramStruct
            GetProductJust1Sub = True

        ElseIf pProductProgramObj.length = 0 Then
            pOutReason = "Not found Length = 0 " & pProductId
        Else
            pOutReason = "Multiple " & pProductId
            GetProductJust1Sub = True
        End If
		Call fnDebug("Get Product Just 1 Sub Exit " & CStr(GetProductJust1Sub) & " " & pOutReason & " " & pProductId & "/" & pProdKeyInCol)
        Exit Function

' After CloseEnd the function falls out and returns whatever value it had reached, normally False.
ErrorHandler:
		Ern = Err.Number
		Erd = Err.Description
		Msg = "Get Prod Just1 Sub Err=" & CStr(Ern) & " " & Erd
		If MyTesting Then Stop : Resume
		Call fnDebug(Msg)
		' ThrottleErr decides whether the error is a throttling case; if so, Resume re-runs the
		' statement that failed, such as the Query call.
		If ThrottleErr(Ern, Erd) Then Resume
		Call StatusWrite("16," & Msg)

		Call CloseEnd()
    End Function

	Private Function GetProductOrProgramSub(ByVal pProdKeyInCol As String, ByVal pProductId As String, ByRef pProdTable As String, ByRef pProductProgramObj As Object, ByRef pProductProgramStruct As CookComputing.XmlRpc.XmlRpcStruct, ByRef pOutItemCol As Collection, Optional ByRef pOutReason As String = "") As Boolean
        Dim tempItemCol As Collection
        Dim WhereAtVb6 As Short
        Dim TheProdId As String
        Dim TName As String
        Dim TempObj As Object
        Dim tempString As String
        Dim i As Short
        Dim j As Short
        Dim DoQuery As Boolean
        TheProdId = ""

        On Error GoTo ErrorHandler
        ' Same lookup as GetProductJust1Sub, but it rejects a blank Id up front and stores every
        ' returned row without checking the count.
        RetB = False

        pOutReason = ""
        ' A blank Id returns False before ProductQuery or any list is touched.
        If pProductId = "" Then
            pOutReason = "Product Id is blank"
        Else
            ProductQuery.Clear()
            ProductQuery.Add("Id", pProductId)
            If DoingProductLookUPs AndAlso ProductIdListOf IsNot Nothing Then
                If ProductIdListOf.Count > 0 Then
                    i = ProductIdListOf.IndexOf(pProductId)
                    If i >= 0 Then
                        pProductProgramStruct = CType(ProductRetStructListOf.Item(i), CookComputing.XmlRpc.XmlRpcStruct)
                        'UPGRADE_WARNING: Couldn't resolve default property of object pProductProgramObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        pProductProgramObj = New Object() {Nothing}
                        pProductProgramObj(0) = pProductProgramStruct
                    Else
                        Call fnDebug("Product Not found in list " & pProductId)
                        DoQuery = True
                    End If

                Else
                    DoQuery = True
                End If
            Else
                DoQuery = True
            End If
            If DoQuery Then
                ThrottlingB4("Product00001_2 (orSub)")
                'get by only it's Id - or program id
                'UPGRADE_WARNING: Couldn't resolve default property of object pProductProgramObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                pProductProgramObj = TheInterface.Query(APIKey, "Product", 1, 0, ProductQuery, ProductsRetFldsAR)

                ThrottlingAfter()
            End If
            If Not pProductProgramObj Is Nothing Then Call fnDebug("Get Product Of Program Sub Returned=" & pProductProgramObj.length & " Product Id=" & pProductId)
            If pProductProgramObj Is Nothing Then
                pOutReason = "Not found - obj is nothing " & pProductId
            Else
            ' An empty result array skips the loop, so the function returns False with pOutReason
            ' still empty.
            For Each pProductProgramStruct In pProductProgramObj
                ProductProgram = CStr(pProductProgramStruct.Item("ProductName"))
                WhereAt = "DIQAMP, P-pProdKey=" & pProdKeyInCol
                'UPGRADE_WARNING: Couldn't resolve default property of object pOutItemCol.Add(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                On Error Resume Next
                ' Every row uses the same key pProdKeyInCol, so Contains keeps only the first row
                ' in the collection; with several rows ProductProgram still ends up holding the
                ' last row's name.
                If pOutItemCol.Contains(pProdKeyInCol) = False Then
                    pOutItemCol.Add(pProductProgramStruct, pProdKeyInCol)
                End If
                Ern = Err.Number
                Erd = Err.Description
                On Error GoTo ErrorHandler
                If Ern = 0 OrElse Ern = 457 Then
                Else
                    i = i
                End If
                ' True means at least one row came back, not that a new item was added; a key
                ' already in the collection still counts as success.
                GetProductOrProgramSub = True
            Next pProductProgramStruct
            End If
            i = i

        End If
		Call fnDebug("Get Product Or Program Sub Exit " & CStr(GetProductOrProgramSub) & " " & pOutReason)
        Exit Function

ErrorHandler:
		Ern = Err.Number
		Erd = Err.Description
		Msg = "Get Product Or Program Sub Err=" & CStr(Ern) & " " & Erd
		If MyTesting Then Stop : Resume
		Call fnDebug(Msg)
		If ThrottleErr(Ern, Erd) Then Resume
		Call StatusWrite("16," & Msg)

		Call CloseEnd()
    End Function

	Public Function GetCreditCardSub(ByVal pContactId As String, Optional ByVal pDLM As String = vbTab, Optional ByRef pOutReason As String = "", Optional ByRef pOutString As String = "", Optional ByVal pCreditCardId As String = "", Optional ByVal pCChargeId As String = "") As Boolean
        Dim RetB As Boolean
        Dim TheContactId As String
        Dim TName As String
        Dim TempObj As Object
        Dim tempString As String
        Dim WhereAtVb6 As Short
        Dim j As Integer
        Dim G As Integer
        Dim k As Integer
        Dim m As Short
        Dim CCObj As Object
        Dim DoQuery As Boolean
        Dim pLast4 As String
        Dim CreditCardQuery As CookComputing.XmlRpc.XmlRpcStruct
		On Error GoTo ErrorHandler

        Dim tempItemCol As Collection
        TheContactId = ""
        WhereAt = "CGCS, 0000 "
        Call fnDebug("Get Credit Card Sub Enter " & pCreditCardId & "///" & pCChargeId & "///" & pContactId)


        ' Fills CreditCardRec with one delimiter (the first character of pDLM) per card and charge
        ' field, so the early exits below leave a record of blank columns of the right width; with
        ' 5 card and 3 charge fields and a tab, that is 8 tabs.
        CreditCardRec = New String(pDLM, CreditCardRetFldsAR.Length + CChargeRetFldsAR.Length)

        ' These guard exits return True with only a reason, and they leave pOutString unchanged.
        If Not DoCreditCard Then
            pOutReason = "Not to do"
            GetCreditCardSub = True
            GoTo SubExit
        End If

        If Not DoPayments Then
            pOutReason = "Not Doing Payments "
            GetCreditCardSub = True
            GoTo SubExit
        End If

        CreditCardObj = Nothing

        If CChargeRetFldsAR Is Nothing Then
            pOutReason = "Not CC Return Flds "
            GetCreditCardSub = True
            GoTo SubExit
        End If

        ' TName starts as the contact id and is reused below for the charge's card id and for
        ' field values.
        TName = pContactId
        CreditCardQuery = New CookComputing.XmlRpc.XmlRpcStruct
        CreditCardQuery.Clear()
        If pContactId = "" AndAlso pCChargeId = "" AndAlso pCreditCardId = "" Then
            pOutReason = "Ids are blank"
            GetCreditCardSub = True
            GoTo SubExit
        End If

        If PaymentRetStruct Is Nothing Then
            pOutReason = "Payment Ret Struct is nothing "
            GetCreditCardSub = True
            GoTo SubExit
        End If

        If pCChargeId = "" OrElse Val(pCChargeId) = 0 Then
            G = G
        End If
        If pContactId = "65472" Then
            G = G
        End If

        ' The query filters on the card Id and/or the ContactId, whichever were given.
        If pCreditCardId <> "" Then
            CreditCardQuery.Add("Id", pCreditCardId)
        End If

        If pContactId <> "" Then
            CreditCardQuery.Add("ContactId", pContactId)
        End If

        ' Val turns a blank or non-numeric charge id into 0; then the current payment's ChargeId
        ' is used instead, e.g. pCChargeId "" with a payment ChargeId of 812 gives CChargeId =
        ' 812.
        CChargeId = CInt(Val(pCChargeId))
        WhereAt = "CGCS, 1111 "

        If CChargeId = 0 Then
            CChargeId = CInt(PaymentRetStruct.Item("ChargeId"))
        End If

        If CChargeId = 0 Then pOutReason = "C ChargeId is zero  "

        ' The charge is only looked up when no card id was passed; its CCId then becomes the card
        ' Id filter, and a failed GetCCharge ends the call with False.
        If DoCCharge AndAlso (pCreditCardId = "" OrElse Val(pCreditCardId) = 0) Then
            If CChargeId > 0 Then
                If Not GetCCharge(CChargeId, TName, CChargeRetStruct, CChargeRec, pOutReason) Then
                    G = G
                    GoTo SubExit
                Else
                    If CChargeRetStruct Is Nothing Then
                        pOutReason = "CCharge Ret Struct is nothing "
                        GetCreditCardSub = True
                        GoTo SubExit
                    Else
                        G = G
                        TName = CStr(CChargeRetStruct.Item("CCId"))
                        If TName <> "" Then
                            CreditCardQuery.Add("Id", TName)
                        End If
                    End If
                End If
            Else
                ' Without a charge id, the charge part becomes blank columns built from TheDlm
                ' (not pDLM), one per charge field.
                TempObj = New String(TheDlm, CChargeRetFldsAR.Length)
                CChargeRec = CStr(TempObj)

                TName = CStr(TName & TempObj)
            End If
        Else
            G = G
            ' A card id was given or charge lookups are off, so the charge columns are left blank.
            CChargeRec = New String(TheDlm, CChargeRetFldsAR.Length)
            Call fnDebug("Get Credit Card Sub had credit card id " & CChargeId & "///" & pCreditCardId)
        End If

        ' G = -3 marks "no card id given", which switches the cache search from card Id to
        ' ContactId.
        If DoingCreditCardLookUPs AndAlso CreditCardIdListOf IsNot Nothing AndAlso CreditCardIdListOf.Count > 0 Then
            G = -3
            If pCreditCardId <> "" Then
                G = CreditCardIdListOf.IndexOf(pCreditCardId)
            End If
            If G >= 0 Then
                G = G

                'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                CreditCardObj = New Object() {Nothing}
                'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                CreditCardObj(0) = CreditCardRetStructListOf.Item(G)

            ElseIf G = -3 Then
                'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                CreditCardObj = New Object(100) {}
                ' CreditCardContactIdListOf is assumed parallel to CreditCardRetStructListOf; the
                ' first matching index is taken, and later entries are checked through each
                ' struct's own ContactId.
                G = CreditCardContactIdListOf.IndexOf(pContactId)
                If G >= 0 Then
                    k = 1
                    'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    CreditCardObj(0) = CreditCardRetStructListOf.Item(G)
                    ' The scan relies on CreditCardIdListOf having the same length as
                    ' CreditCardRetStructListOf; e.g. matches at indexes 4, 7 and 9 give k = 3.
                    For j = G + 1 To CreditCardIdListOf.Count - 1
                        CreditCardRetStruct = CreditCardRetStructListOf.Item(j)
                        'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardRetStruct(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        If CreditCardRetStruct("ContactId") = pContactId Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            If k >= CreditCardObj.Length Then
                                ' Grows the array by 100 slots when full instead of one slot per
                                ' match.
                                ReDim Preserve CreditCardObj(k + 100)
                            End If
                            'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            CreditCardObj(k) = CreditCardRetStructListOf.Item(j)
                            k = k + 1
                        End If
                    Next j
                    ' Trims the array to exactly k entries so that the loop below sees no empty
                    ' slots.
                    ReDim Preserve CreditCardObj(k - 1)
                Else
                    Call fnDebug("CreditCard Not found in list contact=" & pContactId)
                    DoQuery = True
                End If


            Else
                Call fnDebug("CreditCard Not found in list " & pCreditCardId)
                DoQuery = True
            End If

        Else
            DoQuery = True
        End If

        ' On Error Resume Next keeps a failed query out of the handler: ThrottlingAfter still
        ' runs, and the call returns False with the error number and text in pOutReason.
        If DoQuery Then
			Call ThrottlingB4("CreditCard01000_1")
			On Error Resume Next
			'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardObj. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			CreditCardObj = TheInterface.Query(APIKey, "CreditCard", 1000, 0, CreditCardQuery, CreditCardRetFldsAR)
			Ern = Err.Number
			Erd = Err.Description
			On Error GoTo ErrorHandler
			Call ThrottlingAfter()
			If Ern <> 0 Then
				G = G
				pOutReason = CStr(Ern) & " " & Erd
				Call fnDebug("CreditCard Err " & pOutReason)
				GoTo SubExit
			End If
        End If

        If CreditCardObj Is Nothing Then
            pOutReason = "Credit Cart obj is nothing "
            GetCreditCardSub = True
            GoTo SubExit
        End If

        Call fnDebug("Get Credit Card Sub Returned=" & CreditCardObj.length)
        m = 0
        tempString = ""
        ' Cards with a blank Last4 are skipped. CreditCardRec is rebuilt for each counted card, so
        ' only the last one survives, unless a card with Status "3" stops the loop first.
        For Each CreditCardRetStruct In CreditCardObj
            tempString = CStr(CreditCardRetStruct.Item("Status"))
            pLast4 = CStr(CreditCardRetStruct.Item("CardType"))
            pLast4 = CStr(CreditCardRetStruct.Item("Last4"))
            If pLast4 <> "" Then  ''active credit Cards
                CreditCardRec = ""
                For G = 0 To UBound(CreditCardRetFldsAR)
                    'UPGRADE_WARNING: Couldn't resolve default property of object CreditCardRetStruct(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    TName = CStr(CreditCardRetStruct.Item(CreditCardRetFldsAR(G)))
                    ' A value longer than MaxFldSize is replaced by a size message, but only when
                    ' MaxFldSize is above 10; otherwise it is kept as is.
                    If Len(TName) > MaxFldSize Then
                        If MaxFldSize > 10 Then
                            TName = "** Fld len " & Len(TName) & "  exceeded max size of " & MaxFldSize
                        End If
                    End If
                    ' Each field is followed by pDLM, so the card part always ends with a
                    ' delimiter and the charge columns join on cleanly.
                    CreditCardRec = CreditCardRec & TName & pDLM
                Next G
                m = m + 1
                If tempString = "3" Then  ''If Declined
                    Exit For
                Else
                    G = G
                End If
            End If
        Next CreditCardRetStruct
        ' Several counted cards still return True with a "Multiple" reason; none returns False.
        If m > 1 Then
            pOutReason = "Multiple CC records " & pContactId & ", cnt=" & CStr(m)
            Call fnDebug(pOutReason)
        ElseIf m = 0 Then
            pOutReason = "No valid CC records - contact id=" & pContactId
            Call fnDebug(pOutReason)
            GetCreditCardSub = False
            GoTo SubExit
        End If
		' The charge columns are appended after the card columns, giving one row of card fields
		' followed by charge fields.
		CreditCardRec = CreditCardRec & CChargeRec

		' pOutString is set only on this full success path.
		pOutString = CreditCardRec
		GetCreditCardSub = True
SubExit:
        Call fnDebug("Get Credit Card Sub Exit " & CStr(GetCreditCardSub) & " " & pOutReason)
        Exit Function

ErrorHandler:
		Ern = Err.Number
		Erd = Err.Description
		Msg = "Get Credit Card Sub Err=" & CStr(Ern) & " " & Erd
		If MyTesting Then Stop : Resume
		Call fnDebug(Msg)
		' As in the product functions, a throttling error retries the failing statement; any other
		' error reports status 16 and calls CloseEnd.
		If ThrottleErr(Ern, Erd) Then Resume
		Call StatusWrite("16," & Msg)

		Call CloseEnd()
    End Function
End Class
