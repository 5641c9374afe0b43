' Reads "Name=Value" arguments into form controls and shared settings. Names are matched
' case-insensitively, and a later argument overwrites an earlier one. Order matters in several
' places. Pth is taken from OutFFN or statusFFN only while it is still empty. TODATE appends to
' the date text left by an earlier DATES or FROMDate. ORDER and Payment check LoadsNo and
' DontChangeLoads as set so far. The DATA argument derives APIKey from character positions, and
' any error stops the whole program.
Imports System.Data.OleDb
Imports CookComputing.XmlRpc
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pArgsCnt is the last index and is included in the loop. Branches that read sAR(1) raise an
    ''' error when the argument has no "=", which ends the program through ErrHand.
    ''' </summary>
    Private Sub SetArgs(ByVal pArgsAR As String(), ByVal pArgsCnt As Short)
        'Args
        'Pth=
        'LastDate=
        Dim DK1 As Integer = 0
        Dim ddk As Integer = 0
        Dim ddj As Integer = 0
        Dim ddl As Integer = 0
        Dim dkj As Integer = 0
        Dim GStr As String = ""
        Dim ddbol As String = ""
        On Error GoTo ErrHand
        Dim FromDate, ToDate, ThisDay As Date
        Dim dde, ddb, ddc, ddd, ddn, ddf, ddg, ddh As Long
        Dim KeyVer, RevKey, StrK1 As String

        ' With no array at all, every setting keeps its current value.
        If pArgsAR Is Nothing Then
            Call fnDebug("Set Args - Args is Nothing ")
            Exit Sub
        End If

        For ArgsPtr = 0 To pArgsCnt
            ' Splits on every "=", so a value that contains "=" keeps only the text up to the next
            ' "=".
            sAR = Split(pArgsAR(ArgsPtr), "=")
            sarCnt = UBound(sAR)
            If UCase(sAR(0)) = UCase("SYNCED") Then
                If sarCnt > 0 Then
                    SyncedStr = sAR(1)
                Else
                    SyncedStr = CStr(True)
                End If
            ElseIf UCase(sAR(0)) = UCase("PayPlan") Then
                DoPayPlan = True
            ElseIf UCase(sAR(0)) = UCase("debuglevel") Then
                Debuglevel = Val(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("DebugSleepSecs".ToUpper) Then
                DebugSleepSecs = Val(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("DebugMaxRetries".ToUpper) Then
                DebugMaxRetries = Val(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("DebugCloseAfterCnt".ToUpper) Then
                DebugCloseAfterCnt = Val(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("MAXFLDSIZE") Then
                MaxFldSize = CShort(Val(sAR(1)))
            ElseIf UCase(sAR(0)) = UCase("MONITOR") Then
                ' Only the first character of the value is checked; "Y" turns monitoring on and
                ' keeps the form open after the run.
                If Strings.Left(sAR(1), 1) = "Y" Then
                    chkMonitor.Checked = True
                    StayOpenAfterRun = True
                Else
                    chkMonitor.Checked = False
                    StayOpenAfterRun = False
                End If
            ElseIf UCase(sAR(0)) = UCase("TIMEOUT") Then
                txtInactiveCloseTime.Text = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("pth") Then
                Pth = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("OutFFN") Then
                txtOutFFn.Text = sAR(1)
                ' For "C:\out\a.txt", the parts are C:, out and a.txt. Blanking the last part and
                ' rejoining gives "C:\out\", which SlashAdd then passes on.
                sAR3 = Split(txtOutFFn.Text, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then
                        Pth = SlashAdd(Join(sAR3, "\"))
                    End If
                End If
            ElseIf UCase(sAR(0)) = UCase("statusFFN") Then
                StatusFFn = sAR(1)
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then
                        Pth = SlashAdd(Join(sAR3, "\"))
                    End If
                End If
            ElseIf UCase(sAR(0)) = UCase("FROMLastDate") Then
                ' The date text becomes the value, then "<=", then today's date formatted as
                ' year-month-day.
                ThisDay = CDate(Today)
                GStr = Format(Year(Today), "0000") & "-" & Format(Month(Today), "00") & "-" & Format(Day(Today), "00")
                txtDate.Text = sAR(1) & "<=" & GStr
            ElseIf UCase(sAR(0)) = UCase("DATES") Then
                txtDate.Text = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("FROMDate") Then
                FromDate = CDate(Today)
                GStr = Format(Year(Today), "0000") & "-" & Format(Month(Today), "00") & "-" & Format(Day(Today), "00")
                ' Only txtDate.Text changes here, replaced by the value.
                txtDate.Text = sAR(1)
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DontChangeLoads".ToUpper) Then
                If sAR.Length = 1 Then
                    DontChangeLoads = True
                ElseIf sAR.Length = 2 Then
                    DontChangeLoads = CBool(sAR(1))
                End If
            ElseIf UCase(sAR(0)) = UCase("TODATE") Then
                ' The end date is capped at seven days after today, and a later date is replaced
                ' by that cap. The result is appended to the existing txtDate text. A value that
                ' is not a date leaves the text unchanged.
                ToDate = DateAdd(DateInterval.Day, 7, CDate(Today))
                GStr = Format(Year(Today), "0000") & "-" & Format(Month(Today), "00") & "-" & Format(Day(Today), "00")
                If IsDate(sAR(1)) Then
                    If CDate(sAR(1)) < ToDate Then
                        ToDate = CDate(sAR(1))
                    Else
                        Call fnDebug("Set Args - date exceeded max changing to max " & CStr(ToDate))
                    End If
                    txtDate.Text = txtDate.Text & "<=" & Format(ToDate, "MM/dd/yyyy")
                    DK1 = DK1
                End If
            ElseIf UCase(sAR(0)) = UCase("LoadsNo".ToUpper) Then
                LoadsNo = CInt(Val(sAR(1)))
                ' Zero, negative or non-numeric values fall back to 10.
                If LoadsNo <= 0 Then
                    LoadsNo = 10
                End If
            ElseIf UCase(sAR(0)) = UCase("ORDER") Then
                DoingOrderBol = True
                txtGeneralId.Text = sAR(1)
                ' "100-105" fills indexes 0..5 with 100..105. The array's upper bound is the end
                ' number, 105, not the span. A range shorter than LoadsNo turns off category, job
                ' and invoice-item loading unless DontChangeLoads was set earlier. A single ID
                ' without a dash only sets the text and DoingOrderBol.
                OrderIDNosAR = Split(sAR(1), "-")
                If OrderIDNosAR.Length = 2 Then
                    ddb = Val(OrderIDNosAR(0))
                    ddc = Val(OrderIDNosAR(1))
                    ddd = ddc - ddb - 1L
                    ReDim OrderIDAllNosLngAR(ddc)
                    For dde = ddb To ddc
                        OrderIDAllNosLngAR(dde - ddb) = dde
                    Next
                    If ddc - ddb < LoadsNo AndAlso Not DontChangeLoads Then
                        LoadProductCategoriesBol = False
                        LoadJobsBol = False
                        LoadInvoiceItemsBol = False
                    End If
                End If
            ElseIf UCase(sAR(0)) = UCase("Payment") Then
                DoingPaymentBol = True
                txtGeneralId.Text = sAR(1)
                ' Builds the payment ID range with the same rules as ORDER.
                PaymentIDNosAR = Split(sAR(1), "-")
                If PaymentIDNosAR.Length = 2 Then
                    ddf = Val(PaymentIDNosAR(0))
                    ddg = Val(PaymentIDNosAR(1))
                    ddh = ddg - ddf - 1L
                    ReDim PaymentIDAllNosLngAR(ddg)
                    For ddn = ddf To ddg
                        PaymentIDAllNosLngAR(ddn - ddf) = ddn
                    Next
                    If ddg - ddf < LoadsNo AndAlso Not DontChangeLoads Then
                        LoadProductCategoriesBol = False
                        LoadJobsBol = False
                        LoadInvoiceItemsBol = False
                    End If
                End If
            ElseIf UCase(sAR(0)) = UCase("Run") Then
                DoRun = True
            ElseIf UCase(sAR(0)) = UCase("SETSYNC") Then
                ' SETSYNC cancels any earlier Run, and SyncedStr defaults to "True" when no value
                ' is given.
                DoRun = False
                DoSetSyncBol = True
                If sAR.Length > 1 Then
                    SyncedStr = sAR(1)
                End If
                If SyncedStr = "" Then
                    SyncedStr = "True"
                End If

            ElseIf UCase(sAR(0)) = UCase("StayOpenAfterRun") Then
                StayOpenAfterRun = True
            ElseIf UCase(sAR(0)) = UCase("CO") Then
                txtCompany.Text = sAR(1)
                TheCo = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("ONLYCC") Then
                DoOnlyCCBol = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("PaymentTypesAccepted".ToUpper) Then
                PaymentTypesAcceptedAR = Split(sAR(1), ",", -1)
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DOPAIDONLY") Then
                If sAR.Length < 2 Then
                    DoPaidOnly = True
                Else
                    DoPaidOnly = CBool(sAR(1))
                End If
                ' The paid-status filter is filled only when no InvoicePayStatus came earlier; a
                ' later InvoicePayStatus argument overwrites it.
                If DoPaidOnly AndAlso DoInvoicePayStatus = "" Then
                    DoInvoicePayStatus = InvoicePayStatus1PaidCon
                End If
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoPaidOnlyIfCategoryNot".ToUpper) Then
                If sAR.Length < 2 Then
                    DoPaidOnlyIfCategoryNot = True
                Else
                    DoPaidOnlyIfCategoryNot = CBool(sAR(1))
                End If
                ' This forces product categories to load, but a later GetProductCategories=False
                ' still turns loading off again.
                If DoPaidOnlyIfCategoryNot Then
                    LoadProductCategoriesBol = True
                End If
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("LoadJobs".ToUpper) Then
                If sAR.Length < 2 Then
                    LoadJobsBol = True
                Else
                    LoadJobsBol = CBool(sAR(1))
                End If
            ElseIf UCase(sAR(0)) = UCase("LoadInvoiceItems".ToUpper) Then
                If sAR.Length < 2 Then
                    LoadInvoiceItemsBol = True
                Else
                    LoadInvoiceItemsBol = CBool(sAR(1))
                End If
            ElseIf UCase(sAR(0)) = UCase("CategoryNot".ToUpper) Then
                If sAR.Length > 1 Then
                    If sAR(1) <> "" Then
                        CategoryNot = sAR(1)
                        CategoryNotUC = CategoryNot.ToUpper
                        LoadProductCategoriesBol = True
                    End If
                End If
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DOORDERITEM") Then
                DoOrderItem = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DORECURRINGORDER") Then
                DoRecurringOrder = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DOJOB") Then
                DoJob = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DOPAYMENTS") Then
                DoPayments = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DOINVOICES") Then
                doInvoices = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoInvoiceSync") Then
                DoInvoiceSync = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoPaymentRefundsWithOrder".ToUpper) Then
                DoPaymentRefundsWithOrder = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoOnlyEvenNumbers".ToUpper) Then
                DoOnlyEvenNumbers = CBool(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("DoPaymentCredits".ToUpper) Then
                DoPaymentCredits = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoPaymentRefunds".ToUpper) Then
                DoPaymentRefunds = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoCreditCard") Then
                DoCreditCard = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoCCharge") Then
                DoCCharge = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoPaymentsHdr") Then
                DoPaymentsHdr = CBool(sAR(1))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("InvoicePayStatus") Then
                DoInvoicePayStatus = sAR(1)
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("AddToJobRetFlds") Then
                AddToJobRetFlds = sAR(1)
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("AddToContactRetFlds") Then
                AddToContactRetFlds = sAR(1)
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("JobFilterTag") Then
                JobFilterTag = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("JobFilterVal") Then
                JobFilterVal = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("AddToRecurringOrderRetFlds") Then
                AddToRecurringOrderRetFlds = sAR(1)
                ' Adding recurring-order fields also turns recurring orders on.
                DoRecurringOrder = True
            ElseIf UCase(sAR(0)) = UCase("AddToJobRecurringInstanceRetFlds") Then
                AddToJobRecurringInstanceRetFlds = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("SkipIfNoJob") Then
                SkipIfNoJobBol = CBool(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("SkipPaymentIfNoJob") Then
                SkipPaymentIfNoJob = CBool(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("NoDontGetSubscriptions") Then
                NoDontGetSubscriptions = CBool(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("LoadProducts") Then
                If sAR.Length < 2 Then
                    LoadProductsBol = True
                Else
                    LoadProductsBol = CBool(sAR(1))
                End If
            ElseIf UCase(sAR(0)) = UCase("GetProductCategories") Then
                If sAR.Length < 2 Then
                    LoadProductCategoriesBol = True
                Else
                    LoadProductCategoriesBol = CBool(sAR(1))
                End If
            ElseIf UCase(sAR(0)) = UCase("CategorySepStr") Then
                CatSepStr = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("PayNoteInvoicesString") Then
                PayNoteInvoicesString = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("PayNoteInvoicesDLM") Then
                PayNoteInvoicesDLM = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("PayNoteInvoicesStopAt") Then
                PayNoteInvoicesStopAt = sAR(1)
            ElseIf UCase(sAR(0)) = UCase("ThrottleDelayInMS") Then
                ThrottleDelayInMS = CInt(Val(sAR(1)))
                ' Values 1..499 are raised to 550, negatives become 0, and 0 or 500 and up are
                ' kept as given.
                If ThrottleDelayInMS < 500 AndAlso ThrottleDelayInMS > 0 Then
                    ThrottleDelayInMS = 550
                End If
                If ThrottleDelayInMS < 0 Then
                    ThrottleDelayInMS = 0
                End If
            ElseIf UCase(sAR(0)) = UCase("LongTimeSecs") Then
                LongTimeSecs = CInt(Val(sAR(1)))
                ' Only negatives are replaced, by 7; 0 is kept.
                If LongTimeSecs < 0 Then LongTimeSecs = 7
            ElseIf UCase(sAR(0)) = UCase("DoThrottleAdvanced".ToUpper) Then
                DoThrottleAdvanced = CBool(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("DoingProductLookUPs") Then
                ' No value, or a value starting with "T", gives True; any other value goes through
                ' CBool.
                If sAR.Length = 1 OrElse sAR(1) Is Nothing OrElse sAR(1).ToUpper.StartsWith("T") Then
                    DoingProductLookUPs = True
                Else
                    DoingProductLookUPs = CBool(sAR(1))
                End If
            ElseIf UCase(sAR(0)) = UCase("JobMonthsBack") Then
                JobMonthsBack = CInt(Val(sAR(1)))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("InvoiceItemMonthsBack") Then
                InvoiceItemMonthsBack = CInt(Val(sAR(1)))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DoInvoicePaymentsWithPaymentsBol") Then
                ' Empty, or starting with T, Y or 1, gives True. Any other text gives False
                ' instead of raising a conversion error.
                DoInvoicePaymentsWithPaymentsBol =
                    CBool(If(sAR(1) = "" OrElse sAR(1).ToUpper.StartsWith("T") OrElse sAR(1).ToUpper.StartsWith("Y") OrElse
                        sAR(1).StartsWith("1"), 1, 0))
                DK1 = DK1
            ElseIf UCase(sAR(0)) = UCase("DATA") Then

                StrK1 = sAR(1)
                ' Character 4 selects the layout. Characters 11, 13, 8 and 16, read as a number
                ' and divided by 3, must equal Month * 32 + Day + 1 for today, unless MyTesting is
                ' set.
                KeyVer = Mid(StrK1, 4, 1)
                If KeyVer = "0" OrElse KeyVer = "1" Then
                    RevKey = Mid(StrK1, 11, 1) & Mid(StrK1, 13, 1) & Mid(StrK1, 8, 1) & Mid(StrK1, 16, 1)
                    ddj = Val(RevKey)
                    ddj = ddj / 3
                    DK1 = Month(Today) * 32 + Day(Today) + 1
                    If ddj = DK1 OrElse MyTesting Then
                        If KeyVer = "0" Then
                            ddbol = Mid(StrK1, 63, 1) & Mid(StrK1, 61, 1)
                        ElseIf KeyVer = "1" Then
                            ddbol = Mid(StrK1, 15, 1) & Mid(StrK1, 10, 1) & Mid(StrK1, 5, 1)
                        Else
                            ddbol = "33"
                        End If
                        ' The two or three selected characters give the key length ddk. The key is
                        ' read backwards from position ddk + 19 down to 20; for example, ddk = 3
                        ' takes characters 22, 21 and 20 in that order.
                        ddk = Val(ddbol)
                        APIKey = ""
                        For DK1 = ddk To 1 Step -1
                            GStr = Mid(StrK1, DK1 + 19, 1)
                            APIKey = APIKey & GStr
                        Next DK1
                        DK1 = DK1
                        If MyTesting Then
                            GStr = "YOUR_API_KEY"
                            For DK1 = 1 To Len(GStr)
                                If Mid$(GStr, DK1, 1) <> Mid$(APIKey, DK1, 1) Then DK1 = DK1
                            Next DK1
                        End If
                        ' Both the raw argument and the derived key are shown on the form.
                        txtKeyRaw.Text = StrK1
                        txtKey.Text = APIKey
                    Else
                        ' When the check fails, only a log line is written and APIKey keeps its
                        ' earlier value.
                        Call fnDebug("From Load i3 " & ddj & "/" & CStr(DK1))
                    End If
                Else
                    Call fnDebug("From Load wrong VersionK")
                End If
            End If
        Next ArgsPtr
        Exit Sub
' Any error shows a message box and ends the whole application, so no later arguments are
' processed. In MyTesting it stops and retries the failing line instead.
ErrHand:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Set Args Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        MsgBox(Msg, , MsgBoxInfo)
        End
    End Sub
End Class
