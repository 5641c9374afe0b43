' Builds, for each record type the program downloads, an array of field names to request from the
' service and a parallel array of output aliases. These are stored in form-level fields that the
' query methods pass as their return-field lists. Most lists are hard-coded, some come from
' comma-separated constants, and the AddTo strings can extend the Job, RecurringOrder,
' JobRecurringInstance and Contact lists. Optional files replace defaults: a comma-separated
' name/alias file for Job, and tab-separated .dfs files for Payment, Contact and CCharge. Each
' hard-coded list is over-sized, filled with an incrementing Cnt, then trimmed to Cnt - 1, so Cnt
' always points at the next free slot.
Imports System.IO
Imports System.Windows.Forms
Imports System.Math
Imports Microsoft.Win32
Imports Microsoft.VisualBasic

Imports System
Imports System.Security.Permissions
Imports CookComputing.XmlRpc


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' An error anywhere stops the build outside testing, so every list after the failing section
    ''' keeps whatever it held before.
    ''' </summary>
    Private Sub PopulateRetFields()
        Dim Cnt As Short = 0
        Dim Indx As Short = 0
        Dim CCtr As Short = 0
        Dim i As Short
        Dim Delim As String
        Dim fname As String
        Dim ptr As String
        Dim Line As String = ""
        Dim Buff As String = ""
        Dim LineAr() As String
        Dim LineArUB As Short = 0
        Dim LineCnt As Short = 0
        Dim CntStr As String = 0
        Dim reader As System.IO.TextReader
        On Error GoTo ErrH

        Ptr = "Job"
        Cnt = 25
        CCtr = 0
        ' When ProdPath's EldeLixJobRetFlds.dat exists, it replaces the Job defaults. Its lines
        ' and commas are flattened into one list that is read as name, alias, name, alias.
        Fname = ProdPath & "EldeLixJobRetFlds.dat"
        If My.Computer.FileSystem.FileExists(Fname) = True Then
            reader = My.Computer.FileSystem.OpenTextFileReader(Fname)
            Buff = reader.ReadToEnd()
            reader.Close()
            Buff = Buff.Replace(vbCrLf, ",")

            sAR = Split(Buff, ",")
            sarCnt = UBound(sAR)

            For i = 0 To UBound(sAR)
                sAR(i) = Trim(sAR(i))
            Next
            ' CCtr is 0 when the last index is even, that is, when the item count is odd. A blank
            ' slot is then added so every name has an alias partner. Example: Id,JobId,JobTitle
            ' has upper index 2, so a slot is added, sarCnt becomes 3, and i = 3 / 2 = 1.5 rounds
            ' to 2 in a Short, giving three slots.
            ccTr = sarCnt Mod 2

            If CCtr = 0 Then
                sarCnt = sarCnt + 1
                ReDim Preserve sAR(UBound(sAR) + 1)
            End If
            i = sarCnt / 2
            ReDim JobRetFldsAR(i)
            ReDim JobRetFldsAliasAR(i)
            CCtr = 0
            ' A blank name leaves its slot empty but still advances CCtr. Cnt therefore becomes
            ' the slot count (2 in the example), and the trim below keeps indexes 0 and 1.
            For i = 0 To sarCnt Step 2
                If sAR(i) <> "" Then
                    JobRetFldsAR(CCtr) = sAR(i)
                    JobRetFldsAliasAR(CCtr) = sAr((i) + 1)
                End If
                CCtr = CCtr + 1
            Next
            Cnt = CCtr
        Else
            ' Default Job names; only Id, ContactId, ProductId and DateCreated get aliases, and
            ' the rest keep an empty alias.
            ReDim JobRetFldsAR(Cnt)
            ReDim JobRetFldsAliasAR(Cnt)

            Cnt = 0
            JobRetFldsAR(Cnt) = "Id"
            JobRetFldsAliasAR(Cnt) = "JobId"

            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "JobTitle"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ContactId"
            JobRetFldsAliasAR(Cnt) = "JobContactId"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "StartDate"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "DueDate"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "JobNotes"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ProductId"
            JobRetFldsAliasAR(Cnt) = "JobProductId"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "JobStatus"

            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "JobRecurringId"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "DateCreated"
            JobRetFldsAliasAR(Cnt) = "JobDateCreated"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "OrderType"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "OrderStatus"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipFirstName"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipMiddleName"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipLastName"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipCompany"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipPhone"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipStreet1"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipStreet2"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipCity"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipState"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipZip"
            Cnt = Cnt + 1
            JobRetFldsAR(Cnt) = "ShipCountry"
            Cnt = Cnt + 1

            ' Pairs from AddToJobRetFlds are appended after the defaults. CCtr is still 0 here, so
            ' one blank slot is always added. For Foo,FooAlias, the upper index 1 becomes 2, i =
            ' 1, and both arrays grow by one slot before the pair lands at Cnt.
            sAR = Split(AddToJobRetFlds, ",")
            sarCnt = UBound(sAR)

            If CCtr = 0 Then
                sarCnt = sarCnt + 1
                ReDim Preserve sAR(UBound(sAR) + 1)
            End If
            i = sarCnt / 2
            ReDim Preserve JobRetFldsAR(Cnt + i)
            ReDim Preserve JobRetFldsAliasAR(Cnt + i)
            CCtr = 0
            For i = 0 To UBound(sAr) Step 2
                ' Names that are blank before or after trimming use no slot. An empty add-on
                ' string yields one blank entry and adds nothing.
                If sAR((i)) <> "" Then
                    sAR((I)) = Trim(sAR((i)))
                    If sAR((i)) <> "" Then
                        JobRetFldsAR(Cnt) = sAR((i))
                        JobRetFldsAliasAR(Cnt) = sAr((i) + 1)
                        Cnt = Cnt + 1
                        CCtr = CCtr + 1
                    End If
                End If
            Next
        End If

        ' Shared trim for both Job paths: Cnt is one past the last filled slot.
        Cnt = Cnt - 1
        ReDim Preserve JobRetFldsAR(Cnt)
        ReDim Preserve JobRetFldsAliasAR(Cnt)

        Ptr = "OrderItem"
        ' OrderItem uses 11 names, and its alias array stays blank.
        Cnt = 15
        ReDim OrderItemRetFldsAR(Cnt)
        ReDim OrderItemsRetFldsAliasAR(Cnt)
        Cnt = 0
        OrderItemRetFldsAR(Cnt) = "Id"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "OrderId"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "ProductId"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "SubscriptionPlanId"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "ItemName"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "Qty"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "CPU"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "PPU"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "ItemDescription"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "ItemType"
        Cnt = Cnt + 1
        OrderItemRetFldsAR(Cnt) = "Notes"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve OrderItemRetFldsAR(Cnt)
        ReDim Preserve OrderItemsRetFldsAliasAR(Cnt)

        Ptr = "RecurringOrder"
        Cnt = 15
        Delim = ""
        ' The comma is added only when extra names exist, so an empty AddTo string does not create
        ' a blank final name.
        If AddToRecurringOrderRetFlds <> "" Then
            Delim = ","
        End If
        RecurringOrderRetFldsAR = Split("Id,ContactId,ProgramId,StartDate,EndDate,LastBillDate,NextBillDate,PaidThruDate,BillingCycle,Frequency,BillingAmt,Status,ReasonStopped,AutoCharge,CC1,CC2,NumDaysBetweenRetry,MaxRetry,MerchantAccountId,AffiliateId,PromoCode,LeadAffiliateId,Qty" & Delim & AddToRecurringOrderRetFlds, ",")
        ' Only the first two aliases are set, by prefixing Ptr (RecurringOrderId and
        ' RecurringOrderContactId); the rest stay blank.
        ReDim RecurringOrdersRetFldsAliasAR(UBound(RecurringOrderRetFldsAR))
        Cnt = 0
        RecurringOrdersRetFldsAliasAR(cnt) = Ptr & RecurringOrderRetFldsAR(cnt)
        Cnt = Cnt + 1
        RecurringOrdersRetFldsAliasAR(Cnt) = Ptr & RecurringOrderRetFldsAR(Cnt)
        Cnt = Cnt + 1

        Ptr = "JobRecurringInstance"
        Cnt = 15
        Delim = ""
        If AddToJobRecurringInstanceRetFlds <> "" Then
            Delim = ","
        End If
        JobRecurringInstanceRetFldsAR = Split("Id,RecurringId,InvoiceItemId,Status,AutoCharge,StartDate,EndDate,DateCreated,Description" & Delim & AddToJobRecurringInstanceRetFlds, ",")
        ' As with RecurringOrder, only the first two aliases get the Ptr prefix:
        ' JobRecurringInstanceId and JobRecurringInstanceRecurringId.
        ReDim JobRecurringInstancesRetFldsAliasAR(UBound(JobRecurringInstanceRetFldsAR))
        Cnt = 0
        JobRecurringInstancesRetFldsAliasAR(Cnt) = Ptr & JobRecurringInstanceRetFldsAR(Cnt)
        Cnt = Cnt + 1
        JobRecurringInstancesRetFldsAliasAR(Cnt) = Ptr & JobRecurringInstanceRetFldsAR(Cnt)
        Cnt = Cnt + 1

        Ptr = "InvoicePayment"
        Cnt = 10
        ' InvoicePayment has 7 names; only Id is aliased, to InvoicePaymentId.
        ReDim InvoicePaymentRetFldsAR(Cnt)
        ReDim InvoicePaymentRetFldsAliasAR(Cnt)
        Cnt = 0
        InvoicePaymentRetFldsAR(Cnt) = "Id"
        InvoicePaymentRetFldsAliasAR(Cnt) = "InvoicePaymentId"
        Cnt = Cnt + 1
        InvoicePaymentRetFldsAR(Cnt) = "InvoiceId"
        Cnt = Cnt + 1
        InvoicePaymentRetFldsAR(Cnt) = "Amt"
        Cnt = Cnt + 1
        InvoicePaymentRetFldsAR(Cnt) = "PayDate"
        Cnt = Cnt + 1
        InvoicePaymentRetFldsAR(Cnt) = "PayStatus"
        Cnt = Cnt + 1
        InvoicePaymentRetFldsAR(Cnt) = "PaymentId"
        Cnt = Cnt + 1
        InvoicePaymentRetFldsAR(Cnt) = "SkipCommission"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve InvoicePaymentRetFldsAR(Cnt)
        ReDim Preserve InvoicePaymentRetFldsAliasAR(Cnt)

        Ptr = "Payment"
        Cnt = 18
        ' Payment has 12 default names, with Id aliased to PaymentId.
        ReDim PaymentRetFldsAR(Cnt)
        ReDim PaymentRetFldsAliasAR(Cnt)
        Cnt = 0
        PaymentRetFldsAR(Cnt) = "Id"
        PaymentRetFldsAliasAR(Cnt) = "PaymentId"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "PayDate"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "UserId"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "PayAmt"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "PayType"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "ContactId"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "PayNote"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "InvoiceId"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "RefundId"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "ChargeId"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "Commission"
        Cnt = Cnt + 1
        PaymentRetFldsAR(Cnt) = "Synced"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve PaymentRetFldsAR(Cnt)
        ReDim Preserve PaymentRetFldsAliasAR(Cnt)
        ' Payment.dfs, when present, replaces the defaults with up to 301 entries. A line counts
        ' only if it does not start with ;, is longer than 5 characters and is not a lone tab.
        ' Text before the first tab is the name, and text after it, when present, is the alias. A
        ' bare name of 5 characters or fewer with no alias, such as Id alone, fails the length
        ' test.
        fname = Pth & "Payment.dfs"
        If My.Computer.FileSystem.FileExists(fname) = True Then
            Cnt = 300
            ReDim PaymentRetFldsAR(Cnt)
            ReDim PaymentRetFldsAliasAR(Cnt)
            CntStr = 0
            Dim sr As StreamReader = New StreamReader(fname)
            Line = sr.ReadToEnd()
            sr.Close()
            LineAr = Split(Line, vbCrLf)
            LineArUB = UBound(LineAr)
            For LineCnt = 0 To LineArUB
                Buff = LineAr(LineCnt)
                If Strings.Left(Buff, 1) <> ";" And Len(Buff) > 5 And Buff <> vbTab Then
                    sAR = Split(Buff, vbTab)
                    sarCnt = UBound(sAR)
                    PaymentRetFldsAR(CntStr) = sAR(0)
                    If sarCnt > 0 Then
                        PaymentRetFldsAliasAR(CntStr) = sAR(1)
                    End If
                    CntStr = CntStr + 1
                End If
            Next
            ' CntStr is one past the last entry read, so stepping back gives the final upper
            ' bound.
            CntStr = CntStr - 1
            ReDim Preserve PaymentRetFldsAR(CntStr)
            ReDim Preserve PaymentRetFldsAliasAR(CntStr)
        End If

        Cnt = 35
        ' Products has 4 names, and its alias array stays blank.
        ReDim ProductsRetFldsAR(Cnt)
        ReDim ProductsRetFldsAliasAR(Cnt)
        Ptr = "Product"
        Cnt = 0
        ProductsRetFldsAR(Cnt) = "Id"
        Cnt = Cnt + 1
        ProductsRetFldsAR(Cnt) = "ProductName"
        Cnt = Cnt + 1
        ProductsRetFldsAR(Cnt) = "ProductPrice"
        Cnt = Cnt + 1
        ProductsRetFldsAR(Cnt) = "Sku"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve ProductsRetFldsAR(Cnt)
        ReDim Preserve ProductsRetFldsAliasAR(Cnt)

        Ptr = "ProductOption"
        Cnt = 30
        Cnt = 0
        ' Names come from the ProductOptionCon constant. Each alias is Ptr plus the name, except
        ' the last entry, which the UBound - 1 loop bound leaves blank. For names A,B the aliases
        ' are ProductOptionA and blank.
        ProductOptionRetFldsAR = Split(ProductOptionCon, ",")
        ReDim ProductOptionRetAliasFldsAR(UBound(ProductOptionRetFldsAR))
        For Indx = 0 To UBound(ProductOptionRetFldsAR) - 1
            ProductOptionRetAliasFldsAR(Indx) = Ptr & ProductOptionRetFldsAR(Indx)
        Next

        Ptr = "ProductOptValue"
        Cnt = 30
        Cnt = 0
        ' Same rule for ProductOptValCon: Ptr-prefixed aliases for every name except the last.
        ProductOptValuesRetFldsAR = Split(ProductOptValCon, ",")
        ReDim ProductOptValuesRetAliasFldsAR(UBound(ProductOptValuesRetFldsAR))
        For Indx = 0 To UBound(ProductOptValuesRetFldsAR) - 1
            ProductOptValuesRetAliasFldsAR(Indx) = Ptr & ProductOptValuesRetFldsAR(Indx)
        Next

        Cnt = 10
        ' Program has 6 names, and its alias array stays blank.
        ReDim ProgramRetFldsAR(Cnt)
        ReDim ProgramRetFldsAliasAR(Cnt)
        Ptr = "CProgram"
        Cnt = 0
        ProgramRetFldsAR(Cnt) = "Id"
        Cnt = Cnt + 1
        ProgramRetFldsAR(Cnt) = "ProgramName"
        Cnt = Cnt + 1
        ProgramRetFldsAR(Cnt) = "DefaultPrice"
        Cnt = Cnt + 1
        ProgramRetFldsAR(Cnt) = "DefaultCycle"
        Cnt = Cnt + 1
        ProgramRetFldsAR(Cnt) = "DefaultFrequency"
        Cnt = Cnt + 1
        ProgramRetFldsAR(Cnt) = "Sku"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve ProgramRetFldsAR(Cnt)
        ReDim Preserve ProgramRetFldsAliasAR(Cnt)

        Cnt = 150
        ReDim ContactRetFldsAR(Cnt)
        ReDim ContactRetFldsAliasAR(Cnt)
        Ptr = "Contact"
        Cnt = 0
        CCtr = 0
        ' The alias Contact_Id uses an underscore, unlike the bare Ptr prefix used for the
        ' RecurringOrder aliases.
        ContactRetFldsAR(Cnt) = "Id"
        ContactRetFldsAliasAR(Cnt) = Ptr & "_" & ContactRetFldsAR(Cnt)

        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "LastName"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "FirstName"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "MiddleName"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Nickname"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Company"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "AccountId"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "CompanyID"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address1Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address2Street1"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address2Street2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address2Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address3Street1"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address3Street2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Address3Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Anniversary"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "AssistantName"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "AssistantPhone"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "BillingInformation"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Birthday"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "City"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "City2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "City3"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "ContactNotes"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "ContactType"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Country"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Country2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Country3"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "CreatedBy"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "DateCreated"
        ' DateCreated and JobTitle get Contact-prefixed aliases, giving names distinct from the
        ' Job list's aliases and names for the same fields.
        ContactRetFldsAliasAR(Cnt) = "ContactDateCreated"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Email"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "EmailAddress2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "EmailAddress3"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Fax1"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Fax1Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Fax2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Fax2Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Groups"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "JobTitle"
        ContactRetFldsAliasAR(Cnt) = "ContactJobTitle"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "LastUpdated"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "LastUpdatedBy"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "OwnerID"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Password"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone1"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone1Ext"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone1Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone2Ext"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone2Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone3"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone3Ext"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone3Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone4"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone4Ext"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone4Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone5"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone5Ext"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Phone5Type"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "PostalCode"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "PostalCode2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "PostalCode3"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "ReferralCode"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "SpouseName"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "State"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "State2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "State3"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "StreetAddress1"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "StreetAddress2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Suffix"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Title"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Username"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "Website"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "ZipFour1"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "ZipFour2"
        Cnt = Cnt + 1
        ContactRetFldsAR(Cnt) = "ZipFour3"
        Cnt = Cnt + 1

        ' The arrays grow by the upper index of AddToContactRetFlds, one less than its item count
        ' (4 items give 3 slots). That leaves enough room, since each name/alias pair takes one
        ' slot.
        sAR = Split(AddToContactRetFlds, ",")
        sarCnt = UBound(sAR)
        i = sarCnt
        ReDim Preserve ContactRetFldsAR(Cnt + i)
        ReDim Preserve ContactRetFldsAliasAR(Cnt + i)
        ' CCtr was set to 0 above, so the add-on list is always padded by one blank entry, keeping
        ' sAr(i + 1) in range for an odd item count.
        If CCtr = 0 Then
            sarCnt = sarCnt + 1
            ReDim Preserve sAR(UBound(sAR) + 1)
        End If
        i = sarCnt / 2
        For i = 0 To UBound(sAr) Step 2
            If sAR(i) <> "" Then
                sAR(i) = Trim(sAR(i))
                If sAR(i) <> "" Then
                    ContactRetFldsAR(Cnt) = sAR(i)
                    ContactRetFldsAliasAR(Cnt) = sAr(i + 1)
                    Cnt = Cnt + 1
                    CCtr = CCtr + 1
                End If
            End If
        Next

        ' Trims the Contact lists to the filled slots before the optional file replaces them.
        Cnt = Cnt - 1
        ReDim Preserve ContactRetFldsAR(Cnt)
        ReDim Preserve ContactRetFldsAliasAR(Cnt)
        ' Contact.dfs replaces the contact list using the same line rules and 301-entry capacity
        ' as Payment.dfs.
        Fname = Pth & "Contact.dfs"
        If My.Computer.FileSystem.FileExists(Fname) = True Then
            Cnt = 300
            ReDim ContactRetFldsAR(Cnt)
            ReDim ContactRetFldsAliasAR(Cnt)
            CntStr = 0
            Dim sr As StreamReader = New StreamReader(fname)
            Line = sr.ReadToEnd()
            sr.Close()
            LineAr = Split(Line, vbCrLf)
            LineArUB = UBound(LineAr)
            For LineCnt = 0 To LineArUB
                Buff = LineAr(LineCnt)
                If Strings.Left(Buff, 1) <> ";" And Len(Buff) > 5 And Buff <> vbTab Then
                    sAR = Split(Buff, vbTab)
                    sarCnt = UBound(sAR)
                    ContactRetFldsAR(CntStr) = sAR(0)
                    If sarCnt > 0 Then
                        ContactRetFldsAliasAR(CntStr) = sAR(1)
                    End If
                    CntStr = CntStr + 1
                End If
            Next
            CntStr = CntStr - 1
            ReDim Preserve ContactRetFldsAR(CntStr)
            ReDim Preserve ContactRetFldsAliasAR(CntStr)
        End If

        Cnt = 30
        Ptr = "Invoice"
        ' Invoice has 18 names, and its alias array stays blank.
        ReDim InvoiceRetFldsAR(Cnt)
        ReDim InvoiceRetFldsAliasAR(Cnt)
        Cnt = 0
        InvoiceRetFldsAR(Cnt) = "Id"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "ContactId"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "JobId"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "DateCreated"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "InvoiceTotal"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "TotalPaid"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "TotalDue"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "PayStatus"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "CreditStatus"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "RefundStatus"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "PayPlanStatus"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "AffiliateId"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "LeadAffiliateId"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "PromoCode"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "InvoiceType"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "Description"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "ProductSold"
        Cnt = Cnt + 1
        InvoiceRetFldsAR(Cnt) = "Synced"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve InvoiceRetFldsAR(Cnt)
        ReDim Preserve InvoiceRetFldsAliasAR(Cnt)

        Cnt = 10
        Ptr = "InvoiceItems"
        ReDim InvoiceItemsRetFldsAR(Cnt)
        ReDim InvoiceItemsRetFldsAliasAR(Cnt)
        Cnt = 0
        InvoiceItemsRetFldsAR(Cnt) = "InvoiceId"
        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "Id"
        ' The item Id is aliased InvoiceItems_Id.
        InvoiceItemsRetFldsAliasAR(Cnt) = Ptr & "_" & InvoiceItemsRetFldsAR(Cnt)

        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "OrderItemId"
        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "InvoiceAmt"
        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "Discount"
        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "DateCreated"
        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "Description"
        Cnt = Cnt + 1
        InvoiceItemsRetFldsAR(Cnt) = "CommissionStatus"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve InvoiceItemsRetFldsAR(Cnt)
        ReDim Preserve InvoiceItemsRetFldsAliasAR(Cnt)

        ' The sum of three upper bounds plus 7 equals the total name count of the three lists plus
        ' 4. With 18 invoice names, 8 item names and C contact names it is 17 + 7 + (C - 1) + 7 =
        ' C + 30. Because it is computed after Contact.dfs is read, it reflects that file.
        InvoiceCols = UBound(InvoiceRetFldsAR) + UBound(InvoiceItemsRetFldsAR) + UBound(ContactRetFldsAR) + 7

        Ptr = "PayPlan"
        Cnt = 20
        ' PayPlan has 8 names, with Id aliased to PayPlanId.
        ReDim PayPlanRetFldsAR(Cnt)
        ReDim PayPlanRetFldsAliasAR(Cnt)
        Cnt = 0
        PayPlanRetFldsAR(Cnt) = "Id"
        PayPlanRetFldsAliasAR(Cnt) = "PayPlanId"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "InvoiceId"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "DateDue"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "AmtDue"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "Type"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "InitDate"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "StartDate"
        Cnt = Cnt + 1
        PayPlanRetFldsAR(Cnt) = "FirstPayAmt"
        Cnt = Cnt + 1


        Cnt = Cnt - 1
        ReDim Preserve PayPlanRetFldsAR(Cnt)
        ReDim Preserve PayPlanRetFldsAliasAR(Cnt)

        Cnt = 5
        ' All 5 credit-card names get CreditCard-prefixed aliases.
        ReDim CreditCardRetFldsAR(Cnt)
        ReDim CreditCardRetFldsAliasAR(cnt)
        Cnt = 0
        CreditCardRetFldsAR(Cnt) = "Id"
        CreditCardRetFldsAliasAR(Cnt) = "CreditCardId"
        Cnt = Cnt + 1
        CreditCardRetFldsAR(Cnt) = "CardType"
        CreditCardRetFldsAliasAR(Cnt) = "CreditCardTypeOnFile"
        Cnt = Cnt + 1
        CreditCardRetFldsAR(Cnt) = "Status"
        CreditCardRetFldsAliasAR(Cnt) = "CreditCardStatus"
        Cnt = Cnt + 1
        CreditCardRetFldsAR(Cnt) = "Last4"
        CreditCardRetFldsAliasAR(Cnt) = "CreditCardLast4"
        Cnt = Cnt + 1
        CreditCardRetFldsAR(Cnt) = "ContactId"
        CreditCardRetFldsAliasAR(Cnt) = "CreditCardContactId"
        Cnt = Cnt + 1

        Cnt = Cnt - 1
        ReDim Preserve CreditCardRetFldsAR(Cnt)
        ReDim Preserve CreditCardRetFldsAliasAR(Cnt)

        Ptr = "CCharge"
        Cnt = 18
        ReDim CChargeRetFldsAR(Cnt)
        ReDim CChargeRetFldsAliasAR(Cnt)
        Cnt = 0
        ' Cnt drops to -1, so ReDim Preserve empties both arrays. The names are then replaced by
        ' the CChargeRetFldsCon list, and only alias 0 is set, to CChargeId.
        Cnt = Cnt - 1
        ReDim Preserve CChargeRetFldsAR(Cnt)
        ReDim Preserve CChargeRetFldsAliasAR(Cnt)
        CChargeRetFldsAR = Split(CChargeRetFldsCon, ",")
        ReDim CChargeRetFldsAliasAR(UBound(CChargeRetFldsAR))
        CChargeRetFldsAliasAR(0) = "CChargeId"

        Cnt = Cnt + 1

        ' CCharge.dfs replaces the charge list using the same line rules and 301-entry capacity as
        ' Payment.dfs.
        fname = Pth & "CCharge.dfs"
        If My.Computer.FileSystem.FileExists(fname) = True Then
            Cnt = 300
            ReDim CChargeRetFldsAR(Cnt)
            ReDim CChargeRetFldsAliasAR(cnt)
            CntStr = 0
            Dim sr As StreamReader = New StreamReader(fname)
            Line = sr.ReadToEnd()
            sr.Close()
            LineAr = Split(Line, vbCrLf)
            LineArUB = UBound(LineAr)
            For LineCnt = 0 To LineArUB
                Buff = LineAr(LineCnt)
                If Strings.Left(Buff, 1) <> ";" And Len(Buff) > 5 And Buff <> vbTab Then
                    sAr = Split(Buff, vbTab)
                    sarCnt = UBound(sAR)
                    CChargeRetFldsAR(CntStr) = sAR(0)
                    If sarCnt > 0 Then
                        CChargeRetFldsAliasAR(CntStr) = sAR(1)
                    End If
                    CntStr = CntStr + 1
                End If
            Next
            CntStr = CntStr - 1
            ReDim Preserve CChargeRetFldsAR(CntStr)
            ReDim Preserve CChargeRetFldsAliasAR(CntStr)
        End If

        ' The product-category and category-assignment names are fixed; their alias arrays are
        ' sized to match but left blank.
        ProductCategoryRetFldsAR = Split("Id,CategoryDisplayName,CategoryOrder,ParentId", ",")
        ReDim ProductCategoryRetFkdsAliasAR(UBound(ProductCategoryRetFldsAR))
        ProductCategoryAssignRetFldsAR = Split("Id,ProductId,ProductCategoryId", ",")
        ReDim ProductCategoryAssignAliasRetFldsAR(UBound(ProductCategoryAssignRetFldsAR))

        Ptr = "SubscriptionPlan"
        Cnt = 30
        Cnt = 0
        ' SubscriptionPlanCon is split like ProductOptionCon, so its last alias is left blank.
        SubscriptionPlanRetFldsAR = Split(SubscriptionPlanCon, ",")
        ReDim SubscriptionPlanRetFldsAliasAR(UBound(SubscriptionPlanRetFldsAR))
        For Indx = 0 To UBound(SubscriptionPlanRetFldsAR) - 1
            SubscriptionPlanRetFldsAliasAR(Indx) = Ptr & SubscriptionPlanRetFldsAR(Indx)
        Next

        Exit Sub

' Under MyTesting, Stop then Resume re-runs the failed statement. Otherwise the error is logged
' and shown in a message box, and the sub ends without building the remaining lists.
ErrH:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Populate Ret Fields Err=" & Ern & " " & Erd
        If MyTesting = True Then
            Stop
            Resume
        End If
        fnDebug(Msg, 5, False, True, True, False, False)
        MsgBox(Msg, MsgBoxStyle.OkOnly, MsgBoxInfo)
    End Sub


End Class
