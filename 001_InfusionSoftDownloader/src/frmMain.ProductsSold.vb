Imports CookComputing.XmlRpc

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Form control "

#Region "DoTheInvoicesProductsSold"
    ''' <summary>
    ''' Sub to do the products sold on an invoice
    ''' </summary>
    ''' <param name="ItemPtr">The Itemptr in the items to process irrelative of array starting position</param>
    ''' <param name="ProdKey">The current Products Sold key value</param>
    ''' <param name="ProductProgramObj">Collection or structure or object to store the product or program data retreived</param>
    ''' <param name="pNotFndCnt">ByRef pNotFndCnt = Number of not found products or programs</param>
    ''' <param name="pOutReason">ByRef Empty if successful or the reason for not successful</param>
    ''' <returns>True or False and empty of pOutReason or the reason false</returns>
    Private Function DoTheInvoicesProductsSold(ByRef ItemPtr As Integer, ByRef ProdKey As String, _
                                     ByRef ProductProgramObj As Object, ByRef ItemCol As Collection, _
                                     ByRef pNotFndCnt As Integer, Optional ByRef pOutReason As String = "") As Boolean
        Dim Success As Boolean
        Dim Debugging As Boolean = True
        Dim JunkInt As Integer = 0
        Dim RequestedFields As Array
        Dim ReturnedFieldsRet As Object
        Dim ReturnedFields As XmlRpcStruct
        Dim Ndx As Integer = 0
        Dim RecitemPtr As Integer = 0
        Dim TablesAR() As String
        Dim ProductCategoriesStr As String = "" 'for the current product or program
        Dim ProdCat_Separator As String
        Dim ProdCat_PropertyNameStr As String
        Dim ProdCat_Key As String
        Dim ProdCatId As String = ""
        Dim ProdCat_ProductOrProgram As String = ""

        ProdCat_Separator = ""
        ProdCat_PropertyNameStr = ""
        ProdCat_Key = ""

        On Error GoTo Err_Renamed

        For ItemPtr = 0 To UBound(ProductsSoldAR)
            ProdKey = LCase(ProductsSoldAR(ItemPtr))
            ProdTable = Microsoft.VisualBasic.Left(ProdKey, 1) 'should be p products or g = programs
            ProductID = ProdKey
            WhereAt = "DIQAMP, ProdKey=" & ProdKey
            If ProductID = "178" Then
                JunkInt = JunkInt   'for this product key test
            End If
            ProductNameNew = ""

            Console.WriteLine("Get IS Product item ")
            If InvoiceId = "23146" Then JunkInt = JunkInt 'before broke here with no invoice items at all
            If Not GetProductOrProgramSub(ProdKey, ProductID, ProdTable, ProductProgramObj, ProductProgramStruct, ItemCol, pOutReason) Then
                JunkInt = JunkInt 'product not found can happen if Infusionsoft bug product id not correct
            Else

                If LoadProductCategoriesBol Then
                    If GetProductCategoryForItem(ProductID, pOutReason) Then
                        JunkInt = JunkInt
                        If DoPaidOnlyIfCategoryNot AndAlso CategoryNotUC <> "" Then
                            If ThisProductCategories = "" OrElse Not ThisProductCategories.ToUpper.Contains(CategoryNotUC) Then
                                If InvoiceRetStruct.Item("PayStatus") = "0" Then
                                    'not in ignore invoice list so add it
                                    JunkInt = Array.IndexOf(InvoiceIDsToIgnoreAR, InvoiceId)
                                    If JunkInt < 0 Then
                                        If InvoiceIDsToIgnoreNdx >= InvoiceIDsToIgnoreAR.Length Then
                                            ReDim Preserve InvoiceIDsToIgnoreAR(InvoiceIDsToIgnoreNdx + 500)
                                        End If
                                        InvoiceIDsToIgnoreAR(InvoiceIDsToIgnoreNdx) = InvoiceId
                                        InvoiceIDsToIgnoreNdx = InvoiceIDsToIgnoreNdx + 1
                                        Exit For 'because not paid
                                    Else
                                        Exit For 'it is already on the ignore list no need to process products or programs
                                    End If


                                Else
                                    JunkInt = JunkInt
                                End If
                            Else
                                JunkInt = JunkInt
                            End If
                        End If
                    End If
                End If

            End If
        Next
        Success = True

ExitFunction:
        Call fnDebug("Do The Invoices Products Sold Exit " & CStr(Success) & " " & pOutReason, 5, False, True, True, False, False)

        DoTheInvoicesProductsSold = Success
        Exit Function
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do the Invoices Products Sold Err=" & CStr(Ern) _
            & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt
        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                'this is only a not found item so will remove it in the add
                GoTo NextRecordNOFND
            End If
            Debugger.Break() : Resume
        End If

NextRecordNOFND:
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            Call CloseEnd()
        End If

        If Debugging Or MyTesting Then
            Call fnDebug(Msg, 5, False, True, True, False, False)
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                pNotFndCnt = pNotFndCnt + 1 'cannot find the item probably a deleted item so skipping
                Resume Next
            End If
            If MyTesting Then Debugger.Break() : Resume
        End If

        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            pNotFndCnt = pNotFndCnt + 1 'cannot find the item probably a deleted item so skipping
            Resume Next
        End If

        Call fnDebug(Msg, 5, False, True, True, False, False)
        Call StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        Call CloseEnd()
    End Function
#End Region


#End Region

End Class
