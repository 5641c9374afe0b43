' The code walks each invoice in the shared InvoiceObj. For each one it gathers the contact,
' credit card, job, recurring order and invoice items, sorts each item into shipping, tax or
' product, and calls DoThePaymentsFromDoTheInvoices to match and write payment rows. Much of the
' state lives in form-level fields that the helper routines read and set, such as InvoiceId,
' JobStruct, OrderItemStruct, OrderItemRec, ProductProgram, DetRec and PayCnt, so the order of
' steps within the loop matters. After each invoice, its entries in InvoicePaymentInvoiceIDAR are
' prefixed with "~". One error handler counts not-found records and resumes, and sends other
' failures to StatusWrite and CloseEnd.
Option Strict Off
Option Explicit On
Imports CookComputing.XmlRpc
Partial Public Class frmMain
	Inherits System.Windows.Forms.Form
#Region "Functions"
	''' <summary>
	''' The function returns True only when the loop over InvoiceObj finishes. A RetB of 2 from the
	''' payment step jumps to FoundOpp, and the function returns False. The handler adds 1 to
	''' pNotFndCnt for each [RecordNotFound] error it resumes past.
	''' </summary>
	Private Function DoTheInvoicesByProcessingObj(ByVal pID As String, ByVal pDate As String, ByVal pOpen As Boolean, ByVal pClose As Boolean, ByVal pWrite As Boolean, ByVal pSyncedStr As String, ByVal pPaymentRetStruct As XmlRpcStruct, ByRef pNotFndCnt As Integer, ByVal pInvoicePaymentRetStruct As XmlRpcStruct, Optional ByRef pOutReason As String = "") As Boolean
		DoTheInvoicesByProcessingObj = False
		Dim DisplayAnswerBol As Boolean = True
		Dim ContactId As String = ""
		Dim ProdId As String = ""
		Dim InvoiceAmt As String = ""
        Dim OrderItemArray(0) As XmlRpcStruct

		Dim Feeds As Integer = 0
		Dim FeedNdx As Integer = 0
		Dim Lesson As Integer = 0

		On Error GoTo ErrorFilterPass
		Dim ProductSearch As String

		Dim k As Short
		Dim IPDeposits As Short
		Dim DoInvoices As Boolean
		Dim ii As Short
		Dim JobRecurringId As String = ""
		DoTheInvoicesByProcessingObj = False
        Dim i As Integer
		Dim ValidInvoicesBol As Boolean
		Dim OrderItemNdx As Integer = 0
		Dim OrderItemCnt As Integer = 0
		Dim OrderItemInvoiceStruct As XmlRpcStruct
		Dim FoundOI As Boolean = False
		Dim InvoiceIdStr As String = ""
		Dim WeAreDoneWithOIId As Boolean
		Dim ProductPos As Integer
		Dim NdxOrderItemIds As Short
		Dim ProductSoldNew As String
		Dim OrderItemCounter As Short
		Dim Products As New Collection
		Dim OrderItem1 As String
		Dim LookForProductAlso As Boolean
		Dim LineItm As Integer
		Dim dd As Object
		Dim Date1 As String
		Dim OrderItemNdxTmp As Object
		Dim OrderItemIdNumOrig As String
		Dim PayDt As String
		Dim LineItmTmp As Integer
		Dim Pd3 As String
		Dim ProdName As String

        Dim ContactRespStruct As XmlRpcStruct
		Dim Invoice09Card As String
		Dim SaveDetRecTmp As Object
        Dim PaymentRetStruct As XmlRpcStruct
		Dim NdxPInner As Short
        Dim InvoiceRetStructTmp As XmlRpcStruct
		Dim Retain As Boolean
		Dim CrCardStr As String = ""
		Dim ValRet As Integer = 0
		Dim LookCnt As Short = 0
		Dim OrderItemStr As String
		Dim OrderItemAR() As String
		Dim OrderItemCntr As Integer
		Dim TempOrderItemsFnd As String
		Dim ProductNmeNew2 As String = ""
		Dim Msg1 As String = ""
		Dim LazyInvoiceItemsAR As Object
		Dim FeedsTotal As Object
		Dim TempNum2 As Object
		Dim TempNum1 As Object
		Dim TempNum3 As Object
		Dim QtyPdNew As String = ""
		Dim DetRecB4Pay As String = ""
		Dim PayRetStruct As XmlRpcStruct
		Dim InvoicePayment1Ndx As Integer
		Dim BasePrice As String = ""
		Dim FirstDueDate As String
		Dim NdxAFSCF2 As Integer
		Dim ii2netStr1 As String
		Dim ii2netStr2 As String
		Dim Date2 As String
		Dim JobIdIS As String
		Dim Pd2 As String
		Dim ContactStatusStr As String = ""
		Dim ContactEmailStr As String = ""
		Dim TheDupIdAR() As String
		Dim ps As Integer
		Dim FoundDone As Boolean
		Dim NdxOrderItemPayId As Integer
		Dim PriceOfferID As String
		Dim GoodPayment As Boolean
		Dim RecurCnt As Short
		Dim RecurringOrderSourceStr As String
		Dim DeferredUnits As String = ""
		Dim DeferredDate As String = ""
		Dim TmpQBPayStatus As String = ""
		Dim PayStatusTemp As String
		Dim DetRecAfterPay As String = ""
		Dim j As Integer
		Dim NdxToTrackUnits As Integer
		Dim UnitsPurchNow As String
		Dim Mth1 As Short
		Dim Pos1 As Integer = 0
		Dim Pos2 As Integer = 0
		Dim Pos3 As Integer = 0
		Dim Pos4 As Integer = 0
		Dim NdxF3 As Integer
		Dim FndProdId As Boolean
		Dim GrossWages As String = ""
		Dim IsProdAQuantifier As Boolean
		Dim UnitsFromProd As String = ""
		Dim TmpStr As String
		Dim InvoiceInvDate As String
		Dim PayId As String
		Dim DupPayAmtAR() As String
		Dim DupIPAmtAR() As String
		Dim DupPayRecAR() As String
		Dim IPobj As Object
		Dim IPStruct As Object
        Dim DoPaymentStatus As Boolean
        Dim WasProductCategory As Object
        Dim ProductCategory As Object
        Dim ProductSoldCategoryBol As Object
        Dim WasProductSoldCategoryBol As Object
        Dim JobFindMatchAccuracy As Object
        Dim ProdCategory As String = ""

        'DIQAMP Do Invoice Query And Match Payment

        Dim DoTilde As Boolean
		Dim ValStr As String

		Dim JobThingy
		Dim JobThingy2
		Dim AddThingy

		Dim myQBSynCode As String = ""

		Dim PayIdOfInvoices As String = ""

		Dim ee3 As Integer

		Dim ProductQuantity As String = ""
		Dim UnitOfMeasure As String = ""

		Dim PayAmount As String

		Dim z As String = "Do The Invoices entered - Invoices Returned=" & InvoiceObj.length
		fnDebug(z, 5, False, True, True, False, False)
        ' InvCnt is form-level and counts invoices across the loop; it is not reset at the start
        ' of this function.
        For Each InvoiceRetStruct In InvoiceObj
			JobFilterFun = ""
			InvCnt = InvCnt + 1

			InvoiceId = InvoiceRetStruct("Id")

			' On first use, the tracking arrays get UBound(InvoiceObj)+2 slots, so 10 invoices
			' give 11. After that, both arrays grow to 100 slots past the index when it nears the
			' end, which keeps their indices aligned.
			If TrackInvoiceIDAR Is Nothing Then
				TrackInvoiceNdx = 0
				ReDim TrackInvoiceIDAR(UBound(InvoiceObj) + 1)
				ReDim TrackInvoiceIDWasWrittenAR(UBound(InvoiceObj) + 1)
			Else
				If TrackInvoiceNdx >= TrackInvoiceIDAR.Length - 1 Then
                    ReDim Preserve TrackInvoiceIDAR(TrackInvoiceNdx + 100)
                    ReDim Preserve TrackInvoiceIDWasWrittenAR(TrackInvoiceNdx + 100)
                End If
			End If
			TrackInvoiceIDAR(TrackInvoiceNdx) = InvoiceId

			TrackInvoiceNdx = TrackInvoiceNdx + 1

			If InvoiceId = "23146" Then
				i = i
			End If
			RefundStatus = InvoiceRetStruct("RefundStatus")
			JobId = InvoiceRetStruct("JobId")

			TheContactRespStruct = Nothing

			' The duplicate-payment arrays are reset to five slots for each invoice, so duplicates
			' are tracked per invoice only.
			ReDim DupPayIdsAR(4)
			ReDim DupPayRecs2bWrittenAR(4)
			ReDim DupDonePayIdsAR(4)

			If DoJob Then
				' When job lookup is on, an invoice whose job cannot be found is skipped entirely
				' if SkipIfNoJobBol is set.
				If GetJob(InvoiceId, JobId, JobObj, JobStruct, JobFilterTag, JobFilterVal, pOutReason) = False Then
					If SkipIfNoJobBol = True Then
						Continue For
					End If
				End If
			End If

			ContactId = InvoiceRetStruct("ContactId")
            InvoiceInvDate = InvoiceRetStruct("DateCreated")
            Ern = 0
			WhereAt = "DTI, Contact "
			' Val of a blank or non-numeric ContactId is 0, so such invoices skip both the contact
			' load and the credit-card lookup. They are only logged.
			If Val(ContactId) <> 0 Then
                ThrottlingB4("ContactLoad1_2")
                TheContactRespStruct = TheInterface.ContactLoad(APIKey, ContactId, ContactRetFldsAR)
				ThrottlingAfter()
				If TheContactRespStruct Is Nothing Then
                    i = i
					pOutReason = "Do the invoices The Contact Resp struct is nothing Id=" & ContactId & " for Invoice Id=" & InvoiceId
					fnDebug(pOutReason, 5, False, True, True, False, False)
				End If
				If GetCreditCardSub(ContactId, TheDlm, pOutReason, "", "", "") = False Then
					i = i
				End If
			Else
				z = "Do The Invoices Contact Id is not valid Val=" & ContactId

				fnDebug(z, 5, False, True, True, False, False)
			End If

            ProductProgram = ""
			Dim ShippingNdx As Short = -3
			Dim TaxNdx As Short = -3

			Dim ProductSold As String = InvoiceRetStruct("ProductSold")

			WhereAt = "DIQAMP, InvoiceRetStruct(ProductSold)=" & ProductSold

			' ProductSold is split on commas, and its entries line up with the invoice items by
			' position. "A,B" gives two entries with UBound 1.
			ProductsSoldAR = Split(ProductSold, ",")

			NdxOrderItemIds = UBound(ProductsSoldAR)
            ii = 0

            Products = New Collection

            ProdName = ""
			TmpStr = ""
			ProductID = ""

			Dim pi4 As Integer

			If InvoiceId = "31446" OrElse
			 InvoiceId = "14945" Then
				i = i
			End If

			' ProdName is in parentheses, so a copy is passed and any change the helper makes to
			' it does not come back here.
			If DoTheInvoicesProductsSold(ii, TmpStr, (ProdName), Products, pNotFndCnt, pOutReason) = False Then
				i = i
			End If

			ProductID = ""
			OrderItem1 = ""
			ProductProgram = ""

			fnDebug("Do Invoice Query And Match Payment InvCnt=" & InvCnt, 5, False, True, True, False, False)

			InvoiceItemQuery.Clear()
			InvoiceItemQuery.Add("InvoiceId", InvoiceId)
			Msg1 &= "Getting IS Invoice Items "
			Console.WriteLine("Getting IS invoice items item for " & Msg1)
			If GetInvoiceItems(CInt(InvoiceId), InvoiceItemsObj) = False Then
				i = i
			End If
			ThrottlingAfter()
			' Starting at -1 makes the first invoice item index 0, in line with ProductsSoldAR.
			OrderItemNdx = -1
			WhereAt = "DIQAMP, IIRS Loop"
			If InvoiceItemsObj Is Nothing Then
				z = "Do Invoice Query InvoiceItemsObj is nothing " & pID & " inv id=" & InvoiceId & " / " & pDate & pOpen & pClose
				fnDebug(z, 5, False, True, True, False, False)
			Else
				z = "Do The Invoices ItemObj InvoiceItems Returned=" & InvoiceItemsObj.length
				fnDebug(z, 5, False, True, True, False, False)
			End If

			PayCnt = 0
			DupPayCnt = 0
			Dim InvoiceIdOf As String
            InvoiceInvoiceId = InvoiceRetStruct("Id")
            If InvoiceId <> "" AndAlso DoJob Then
                JobIdIS = InvoiceRetStruct("JobId")

                ' The job is fetched again, this time with the JobId field read into JobIdIS. A
                ' failure here also skips the invoice when SkipIfNoJobBol is set.
                If GetJob(InvoiceId, JobIdIS, JobObj, JobStruct, JobFilterTag, JobFilterVal, pOutReason) = False Then
                    i = i
                    If SkipIfNoJobBol = True Then
                        Continue For
                    ElseIf MyTesting Then
                        i = i
                    End If
                End If

            End If

            If doTheInvoicesDoPaymentCol(DoPaymentStatus, pOutReason) = False Then
				i = i

            End If

            ' -6 means no shipping or tax item has been seen for this invoice yet; a match sets
            ' the index to that item's position.
            ShippingNdx = -6
			TaxNdx = -6

            If DoRecurringOrder AndAlso Not JobStruct Is Nothing Then
                JobRecurringId = JobStruct("JobRecurringId")
                ' The recurring-order record starts as one tab per return field, so the columns
                ' stay aligned when no order is found. Five fields give five tabs.
                RecurringOrderRec = New String(vbTab, UBound(RecurringOrderRetFldsAR) + 1)
                If Val(JobRecurringId) > 0 Then
                    If GetSubscriptionRecurringOrder("", "", "", RecurringOrderObj, RecurringOrderStruct, JobRecurringId, "", "") = False Then
                        i = i
                        fnDebug("Do The Invoices, Get Subscription Recurring Order Failed for " & pID, 5, False, True, True, False, False)
                    End If

                Else
                    i = i

                End If
            ElseIf JobStruct Is Nothing Then
                fnDebug("Do The Invoices Job Struct is nothing for Invoice id=" & InvoiceInvoiceId, 5, False, True, True, False, False)
            End If

            If InvoiceItemsObj IsNot Nothing Then
            For Each InvoiceItemsRetStruct In InvoiceItemsObj

				OrderItemNdx += 1
				ProductFullPrice = ""
				If InvoiceId = "31446" Then
					i = i
				End If

				TmpStr = ProductProgram

				ProductProgram = ""

				If InvoiceItemNdx > 0 Then
					ReDim Preserve InvoiceItemLineAR(InvoiceItemNdx + 100)
				End If
				Dim InvoiceItemId As String = InvoiceItemsRetStruct("Id")
				Dim DoComplete As Boolean = True
				Dim JobStruct3Prog As String
				Dim FirstName As String = ""
                Dim LastName As String = ""
                ' Resume Next lets a missing contact struct leave the first and last names blank
                ' instead of raising to the handler.
                On Error Resume Next
                LastName = TheContactRespStruct("LastName")
                FirstName = TheContactRespStruct("FirstName")
                On Error GoTo ErrorFilterPass
                Dim InvoiceItemsInvoiceItemId As Integer = InvoiceItemsRetStruct("Id")
				Dim OrderItemOrderItemId As Integer = InvoiceItemsRetStruct("OrderItemId")
				OrderItemStruct = Nothing
				RecurringOrderStruct = Nothing
                ' The order item is looked up by the invoice's JobId and the item's OrderItemId.
                ' When it is not found, ProductID is cleared and ProdName keeps its previous
                ' value.
                If GetOrderItem(CInt(Val(JobId)), OrderItemObj, OrderItemStruct, -4, OrderItemOrderItemId, "") = False Then
					i = i
					fnDebug("Do The Invoices, Get Prod Order Item Failed for " & InvoiceItemsInvoiceItemId, 5, False, True, True, False, False)
                    ProductID = ""
                Else
                    ProductID = OrderItemStruct("ProductId")
                    ProdName = OrderItemStruct("ItemType")
                End If
				i = i
				TempOrderItemsFnd = Replace(OrderItemRec, vbTab, "").Trim
                ' An OrderItemRec holding only tabs counts as empty. It is then either kept as
                ' blank tab columns or rebuilt from a matching subscription.
                If TempOrderItemsFnd = "" Then
                    If NoDontGetSubscriptions = True Then
                        OrderItemRec = New String(vbTab, UBound(OrderItemRetFldsAR) + 1)
                    Else
                        If GetSubscriptionRecurringOrder(InvoiceItemId, ContactId, ProductID, RecurringOrderObj, RecurringOrderStruct, "", InvoiceInvDate, "") = False Then
                            i = i
                            fnDebug("Do The Invoices, Get Prod Order Item Failed for " & InvoiceItemsInvoiceItemId, 5, False, True, True, False, False)
                            ProductID = ""
                        Else
                            ProductID = RecurringOrderStruct("ProgramId")

                            ' The subscription row follows the order-item columns: order Id,
                            ' InvoiceId, ProductID, "c"+ProductID, Qty, an empty field,
                            ' BillingAmt, "subcript"+ProductID, InvoiceItemId, "S", and an empty
                            ' field.
                            OrderItemRec = RecurringOrderStruct("Id").ToString & vbTab
                            OrderItemRec = OrderItemRec & InvoiceId & vbTab
                            OrderItemRec = OrderItemRec & ProductID & vbTab
                            OrderItemRec = OrderItemRec & "c" & ProductID & vbTab
                            OrderItemRec = OrderItemRec & RecurringOrderStruct("Qty").ToString & vbTab
                            OrderItemRec = OrderItemRec & vbTab
                            OrderItemRec = OrderItemRec & RecurringOrderStruct("BillingAmt").ToString & vbTab
                            OrderItemRec = OrderItemRec & "subcript" & ProductID & vbTab
                            OrderItemRec = OrderItemRec & InvoiceItemId & vbTab
                            OrderItemRec = OrderItemRec & "S" & vbTab & vbTab
                        End If
                    End If
                Else
                    i = i
                End If
                If ProductID = "0" Then
                    i = i
                End If

                ListBox1.Items.Add(InvoiceRetStruct.Item("Id") & TheDlm & FirstName & TheDlm & LastName & TheDlm & InvoiceItemsRetStruct("InvoiceAmt") & TheDlm & InvoiceItemsRetStruct("Description") & " " & InvoiceRetStruct("DateCreated"))

				DoTilde = True

				Dim ProdDescStripped As String = CleanFldSub(InvoiceItemsRetStruct("Description"))
				IsShipping = False
				IsTax = False

				If InvoiceId = "23756" Then
					i = i
				End If

				' Keywords are matched against the lowercased, cleaned description, and the first
				' match wins. The tax scan runs next and can overwrite ProductProgram, so an item
				' matching both lists is labelled sales tax while IsShipping also stays True.
				For i = 0 To UBound(ShippingWordsAR)
					If InStr(LCase(ProdDescStripped), ShippingWordsAR(i)) > 0 Then
						IsShipping = True
						ShippingNdx = OrderItemNdx
						DoTilde = False
						ProductProgram = ProdDescStripped & TheDlm & "Shipping" & TheDlm & "Shipping" & TheDlm
						Exit For
					End If
				Next

				For i = 0 To UBound(TaxWordsAR)
					If InStr(LCase(ProdDescStripped), TaxWordsAR(i)) > 0 Then
						IsTax = True
						TaxNdx = OrderItemNdx
						DoTilde = False
						ProductProgram = ProdDescStripped & TheDlm & "sales tax" & TheDlm & "sales tax" & TheDlm
						Exit For
					End If
				Next

                ' The order item's ItemType is checked only for items that no keyword has already
                ' marked. Shipping wins here, because the tax test requires IsShipping to be
                ' False.
                If DoOrderItem Then
                    On Error Resume Next
                    Msg = ""
                    Dim ProductItemType As String = ""
                    If IsNothing(OrderItemStruct) = False Then
                        ProductItemType = ReplaceSpecChars(OrderItemStruct("ItemType"), Msg)
                    End If

                    If Msg <> "" Then
                        fnDebug("Get The Invoices ItemType Replace Spec Chars msg=" & Msg, 5, False, True, True, False, False)
                    End If
                    If InvoiceId = "23756" Then
						i = i
					End If

                    On Error GoTo ErrorFilterPass

                    If IsShipping = False AndAlso ProductItemType = ItemTypeShipping Then
                        IsShipping = True
                        ShippingNdx = OrderItemNdx
                        ProductProgram = ProdDescStripped & TheDlm & "Shipping" & TheDlm & "Shipping" & TheDlm

                    End If

                    If IsTax = False AndAlso IsShipping = False AndAlso ProductItemType = ItemTypeTax Then
                        IsTax = True
                        TaxNdx = OrderItemNdx
                        ProductProgram = ProdDescStripped & TheDlm & "Sales Tax" & TheDlm & "Sales Tax" & TheDlm

                    End If
                End If

                If IsShipping OrElse IsTax Then
                    DoTilde = False
                Else
                    DoTilde = True
                End If

                ProdCategory = ""

                ' An item past the end of ProductsSoldAR takes the last entry only when a shipping
                ' or tax item sat at index 0. With ProductSold "A,B" and three items, items 0 and
                ' 1 get "a" and "b", and item 2 gets "b" only in that case. Otherwise an item
                ' takes its own entry, replaced by the order item's ProductId when one exists.
                If OrderItemNdx > UBound(ProductsSoldAR) Then
                    i = i
                    If ShippingNdx = 0 OrElse TaxNdx = 0 Then

                        ProdCategory = LCase(ProductsSoldAR(UBound(ProductsSoldAR)))
                    Else
                        i = i
                    End If
                ElseIf OrderItemNdx < 0 Then
                    DoTilde = False
                    i = i
                Else
                    ProdCategory = LCase(ProductsSoldAR(OrderItemNdx))

                    If IsNothing(OrderItemStruct) Then
                        i = i

                    Else
                        ProdCategory = OrderItemStruct("ProductId")
                    End If
                End If
                Dim PI1 As String = ProductID
                ProductSku = ""
                If InvoiceId = "18450" Or
                 InvoiceId = "13056" Then
                    i = i


                End If
                ' The product lookup runs only for items that are neither shipping nor tax.
                If DoTilde = True Then
                    If DoTheInvoicesGetProduct(ProdCategory, Products, pOutReason) = False Then
                        i = i


                    End If

                End If
                If InvoiceId = "23756" Then
                    i = i


                End If
                If ProductProgram = "" Then
                    ' The fallback keeps ProductProgram at five fields once ProductNameNew is
                    ' added, with the description first and three empty fields. This matches the
                    ' ProductProgram to ProductName header columns, just as the shipping and tax
                    ' forms do.
                    ProductProgram = CleanFldSub(InvoiceItemsRetStruct("Description")) & TheDlm & TheDlm & TheDlm
                End If

                ProductProgram = ProductProgram & TheDlm & ProductNameNew

                If ProductFullPrice = "" Then
                    i = i
                    ' When no price was set earlier, the order item's PPU is used if order items
                    ' are enabled, and tax lines fall back to their InvoiceAmt.
                    If IsNothing(OrderItemStruct) = False _
                     AndAlso DoOrderItem = True Then
                        ProductFullPrice = OrderItemStruct("PPU")
                    ElseIf IsTax = True Then
                        ProductFullPrice = InvoiceItemsRetStruct("InvoiceAmt")
                    End If
                End If
                ' The per-item record buffers and PayFnd are cleared before payment matching so
                ' that nothing from the previous item carries over.
                ProdCategory = ""
                DetRec = ""
                SaveDetRecB4Pay = ""
                SaveDetRecAfterPay = ""
                PayFnd = False

                InvoiceInvoiceId = InvoiceRetStruct("Id")

                If InvoiceInvoiceId = "31446" Then
                    i = i

                End If


                WhereAt = "DIQAMP, IPRS loop Cnt=" & InvoicePaymentCollection.Count
                ' The payment step writes the rows for this item. A RetB of 2 after a failure ends
                ' the whole function through FoundOpp.
                If DoThePaymentsFromDoTheInvoices(PayIdOfInvoices, pNotFndCnt, True, "") = False Then
					If RetB = 2 Then
						GoTo FoundOpp
					End If

				End If
				ProductProgram = ""

            Next
            End If

            If DoTheInvoicesDoDupCnt(pOutReason) = False Then
				i = i
			End If
			PayCnt = PayCnt
			'Do Invoice Query And Match Payment Again After Print
			fnDebug("DIQAMPAP, InvCnt=" & InvCnt, 5, False, True, True, False, False)
			' InvCnt was raised at the top of this loop, so it is zero here only if a routine
			' called in between reset it. DoInvoicePaymentQuery is one routine that resets and
			' recounts it.
			If InvCnt = 0 Then
				'No payments were matched in the Do the Invoices loop
                If DoTheInvoicesInvCnt(pSyncedStr, pPaymentRetStruct, pID, pInvoicePaymentRetStruct, pOutReason) = False Then
                    i = i
                End If

            End If
			i = i

            Dim loInvoiceId As String = InvoiceRetStruct("Id")
            Dim ProdCatOld As String = ""
            Dim InvoicePaymentInvoiceIDStr As String = ""
			WhereAt = "DIQAMP, InvoiceRetStruct InvoicePaymentNdx=" & InvoicePaymentNdx & "/" & loInvoiceId
			PayIdOfInvoices = ""

			'This code marks the first invoice record it finds with the invoice id with tilde

			pi4 = Array.IndexOf(InvoicePaymentInvoiceIDAR, loInvoiceId)
			If pi4 < 0 Then
				pi4 = 0
			End If

			For j = pi4 To InvoicePaymentNdx - 1
				InvoicePaymentInvoiceIDStr = InvoicePaymentInvoiceIDAR(j)
				ProdCatOld = InvoicePaymentInvoiceIDStr
                If ProdCategory <> "" Then
                    If ProdCategory.StartsWith("~") Then
                    End If
                End If

                If InvoicePaymentInvoiceIDStr = loInvoiceId Then
                    ' This lookup only decides whether to log that the id is about to be marked.
                    ' The marking happens either way.
                    ValRet = Array.IndexOf(InvoicePaymentInvoiceIDAR, "~" & InvoicePaymentInvoiceIDAR(j))
                    If ValRet < 0 Then
                        fnDebug("DIQAMPAP, myInvoiceIdStr=myInvoiceIdStr found " & loInvoiceId & " will be marked ", 5, False, True, True, False, False)
                    End If
                    If InvoicePaymentInvoiceIDAR(j) = "31446" Then
                        i = i


                    End If
                    InvoicePaymentInvoiceIDAR(j) = "~" & InvoicePaymentInvoiceIDAR(j)

                End If
            Next
            fnDebug("Do Invoice And Match Payment InvoicePaymentNdx i=" & j & ", PayCnt=" & PayCnt & ", InvCnt=" & InvCnt, 5, False, True, True, False, False)

            If PayCnt > 1 Then
				i = i
				fnDebug("Do Invoice Query And Match Payment And Print ===== PayCnt > 1 " & PayCnt, 5, False, True, True, False, False)
			ElseIf PayCnt = 0 Then
				fnDebug("Do Invoice Query And Match Payment And Print Payment not found ===== PayCnt = 0 " & pID, 5, False, True, True, False, False)
			End If

        Next

		DoTheInvoicesByProcessingObj = True
FoundOpp:
		fnDebug("Do The Invoices Exit " & DoTheInvoicesByProcessingObj & " " & pOutReason, 5, False, True, True, False, False)
		Exit Function
ErrorFilterPass:
        Ern = Err.Number
		Erd = Err.Description
		Msg = "Do the Invoices Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
		' Under MyTesting, a not-found error falls through to the counting below, and any other
		' error stops in the debugger and retries the failing statement.
		If MyTesting = True Then
			If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
				i = i
			Else
				Stop
				Resume
			End If
        End If

        ' An invalid API key writes status 16 and calls CloseEnd.
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()

        End If

        ' DisplayAnswerBol is True for the whole function, so this branch runs. It logs the
        ' message, counts [RecordNotFound] in pNotFndCnt and resumes at the next statement.
        If DisplayAnswerBol = True _
		 Or MyTesting = True Then
			fnDebug(Msg, 5, False, True, True, False, False)

			If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
				pNotFndCnt = pNotFndCnt + 1
                Resume Next

            End If
			If MyTesting = True Then
				Stop
				Resume
			End If

		Else
			If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                pNotFndCnt = pNotFndCnt + 1
                Resume Next
            End If

        End If

        ' Any other error is logged, written as status 16, and passed to CloseEnd.
        fnDebug(Msg, 5, False, True, True, False, False)
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()

    End Function
#End Region
End Class
