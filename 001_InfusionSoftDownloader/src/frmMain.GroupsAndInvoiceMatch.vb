' Two form routines query the remote XML-RPC service and fill the form. The group button fetches
' up to 1000 ContactGroup rows and then loads each row's contact by itself. It lists the group Id
' with the contact's name, or with a note when the contact is gone or fails to load. The invoice
' routine builds an Invoice query from its optional filters and loads the matching invoices into
' the shared InvoiceObj. It then hands those invoices to DoTheInvoicesByProcessingObj, which
' matches payments and writes output; the direct proxy calls here are wrapped in ThrottlingB4 and
' ThrottlingAfter.
Imports System.IO

Imports CookComputing.XmlRpc



Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



    Private Sub cmdGetGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetGroup.Click
        Dim FieldCnt As Short = 0
        Dim GroupQuery As New XmlRpcStruct
        Dim ContactFields(1) As String
        ' The proxy is generated at run time from the iFace interface, so each call on it becomes
        ' one XML-RPC request.
        Dim Proxy As iFace = CType(XmlRpcProxyGen.Create(GetType(iFace)), iFace)
        ContactFields(0) = "FirstName"
        ContactFields(1) = "LastName"

        Dim Groups As Object
        Dim RetFields As String()
        Dim RowCnt As Integer
        Dim GroupRow As XmlRpcStruct
        Dim ContactRow As XmlRpcStruct

        ' The query runs only when lName holds text, but the filter it sends is the wildcard "%"
        ' on LastName, not the typed value.
        If lName.Text <> Nothing Then
            GroupQuery.Add("LastName", "%")
            RowCnt = 0

            ' RetFields is sized for two entries and then trimmed to FieldCnt entries; with two
            ' names added, it stays as Id and ContactId.
            ReDim RetFields(1)
            FieldCnt = 0
            RetFields(FieldCnt) = "Id"
            FieldCnt = FieldCnt + 1
            RetFields(FieldCnt) = "ContactId"
            FieldCnt = FieldCnt + 1
            ReDim Preserve RetFields(FieldCnt - 1)

            Groups = Nothing
            Try
                ThrottlingB4("GetGroup01000")
                ' The arguments are the table, a limit of 1000 rows and page 0, so only the first
                ' page of groups is read.
                Groups = Proxy.Query(APIKey, "ContactGroup", 1000, 0, GroupQuery, RetFields)
                ThrottlingAfter()

                Results.Text &= "Invoices Success  ID: " & RowCnt & vbCrLf
                Call fnDebug("cmd Get Group Returned=" & Groups.length, 5, False, True, True, False, False)
            Catch ex As Exception
                ' Any failure of the group query shows the message and then ends the whole
                ' application.
                MsgBox("Error Getting Invoices." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Error")
                End
            End Try

            For Each GroupRow In Groups
                Try
                    ThrottlingB4("ContactLoad1_1")
                    ' Each group row costs one throttled ContactLoad call, so 300 groups mean 300
                    ' extra requests.
                    ContactRow = Proxy.ContactLoad(APIKey, CInt(GroupRow("ContactId")), ContactFields)
                    ThrottlingAfter()
                    ListBox1.Items.Add(GroupRow("Id") & " : " & ContactRow("FirstName") & " " & ContactRow("LastName"))
                Catch ex2 As Exception
                    ' Errors whose text carries [RecordNotFound] are listed as missing contacts,
                    ' and any other error is listed with its message. Either way the loop moves on
                    ' to the next group.
                    If InStr(ex2.Message, "[RecordNotFound]") > 0 Then
                        ListBox1.Items.Add(GroupRow("Id") & " : Contact no longer exists")
                    Else
                        ListBox1.Items.Add(GroupRow("Id") & " : Error loading contact: " & ex2.Message)
                    End If
                End Try
            Next
        End If
    End Sub

    Private Sub xxxx()


    End Sub
    ''' <summary>
    ''' This builds the invoice query, fetches the invoices and passes all payment arguments through
    ''' to DoTheInvoicesByProcessingObj. It returns True only when that call succeeds. Errors go to
    ''' L1, which may resume past [RecordNotFound] errors or call CloseEnd.
    ''' </summary>
    Private Function DoInvoiceQueryAndMatchPaymentandPRINT(Optional ByVal pInvoiceId As String = "", Optional ByVal pDate As String = "", Optional ByVal pContactId As String = "", Optional ByVal pOpen As Boolean = False, Optional ByVal pClose As Boolean = False, Optional ByVal pWrite As Boolean = False, Optional ByVal pSyncedStr As String = "", Optional ByVal pPaymentRetStruct As XmlRpcStruct = Nothing, Optional ByVal pInvoicePaymentRetStruct As XmlRpcStruct = Nothing, Optional ByVal pInvoicePayStatus As String = "", Optional ByRef pOutReason As String = "") As Boolean

        Dim i As Short
        Dim j As Short
        Dim k As Short

        Dim h As Short
        Dim CC As Short

        Dim PMsg As String = ""
        Dim PMsg2 As String = ""

        Dim PMsg3 As String = ""

        Dim PMsg4 As String = ""
        Dim PMsg5 As String = ""

        Dim InvCnt As Integer
        Dim BadInvoiceCnt As Integer = 0

        Dim Query As New XmlRpcStruct
        Dim ArgsStruct As New XmlRpcStruct

        Dim ThisJobInvoices As String = ""

        Dim PayStatus As String = ""

        On Error GoTo L1

        ' RetB is reset here because the payment routines set it to 2 to make the invoice loop
        ' stop early.
        RetB = 0

        pOutReason = ""

        ' The contact struct is cleared so a contact loaded in an earlier run cannot be written
        ' against these invoices.
        TheContactRespStruct = Nothing

        Call fnDebug("Do Invoice Query And Match Payment and PRINT Entered " & pInvoiceId & " / " & pDate & " open=" & CStr(pOpen) & " close=" & CStr(pClose), 5, False, True, True, False, False)

        ProductProgram = ""

        txtOutFFn.Text = Trim(txtOutFFn.Text)

        ' With no output file name, the function exits at once and returns False without querying
        ' anything.
        If txtOutFFn.Text = "" Then
            GoTo Do_Invoice_Query_And_Match_Payment_and_PRINT_Exit

        End If

        SetCtls(False)

        Query.Clear()
        ArgsStruct.Clear()

        If pContactId <> "" Then
            Query.Add("ContactID", pContactId)
            ThisJobInvoices = ThisJobInvoices & "Contact " & pContactId & " "
        End If

        ' Any non-empty pSyncedStr adds the filter Synced = 0; the text of the string itself is
        ' not sent.
        If pSyncedStr <> "" Then
            Query.Add("Synced", 0)
        End If

        ' The form-wide DoInvoicePayStatus is the default pay status, and a non-empty
        ' pInvoicePayStatus overrides it.
        PayStatus = DoInvoicePayStatus

        If pInvoicePayStatus <> "" Then
            PayStatus = pInvoicePayStatus
        End If


        If PayStatus <> "" Then
            ThisJobInvoices = ThisJobInvoices & "Paid Status " & PayStatus & " "
            Call fnDebug("DIQAMPAP, Setting PayStatus to " & PayStatus, 5, False, True, True, False, False)
            Query.Add("PayStatus", PayStatus)
        End If

        If pDate <> "" Then
            ' PayStatus is reused to hold the date pattern, after the pay status has already gone
            ' into the query. A missing "%" is appended so the value matches by prefix: pDate "12"
            ' becomes "12%".
            PayStatus = pDate
            If InStr(PayStatus, "%") = 0 Then
                PayStatus = PayStatus & "%"
            End If
            ThisJobInvoices = ThisJobInvoices & "Date Created " & PayStatus & " "
            Query.Add("DateCreated", PayStatus)
        End If

        If pInvoiceId <> "" Then
            Query.Add("Id", pInvoiceId)
        End If

        Call fnDebug("DIQMPaP Get Invoices id=" & pInvoiceId, 5, False, True, True, False, False)

        If pInvoiceId = "32512" Then
            i = i
        End If

        ' The result goes into the form-level InvoiceObj, which DoTheInvoicesByProcessingObj
        ' iterates instead of taking it as a parameter.
        InvoiceObj = GetInvoicesFromIS(Query, InvoiceRetFldsAR, "Invoice", 1000, 0, True)

        If JobFilterTag <> "" And JobFilterVal <> "" Then
            i = i
        End If


        Results.Text = Results.Text & "Invoices Success  ID: " & vbNewLine

        InvCnt = 0
        InvCnt = 0
        WhereAt = "DIQAMP, IRS Loop"


        If InvoiceObj Is Nothing Then
            i = i
        End If

        If pInvoiceId = "32512" Then
            i = i
        End If


        ' A False result skips the success assignment, so this function also returns False.
        If DoTheInvoicesByProcessingObj(pInvoiceId, pDate, pOpen, pClose, pWrite, pSyncedStr, pPaymentRetStruct, BadInvoiceCnt, pInvoicePaymentRetStruct, pOutReason) = False Then


            GoTo Do_Invoice_Query_And_Match_Payment_and_PRINT_Exit

        End If


        Call fnDebug("DIQAMPAP,  nnnnn InvCnt=" & CStr(InvCnt), 5, False, True, True, False, False)
        If InvCnt = 0 Then
            i = i
        End If

        If pClose = True Then
            If DoPayments = True Then
            Else
                i = i
            End If
        End If

        DoInvoiceQueryAndMatchPaymentandPRINT = True

Do_Invoice_Query_And_Match_Payment_and_PRINT_Exit:

        Call fnDebug("Do Invoice Query And Match Payment And Print Exit " & CStr(DoInvoiceQueryAndMatchPaymentandPRINT) & " " & pOutReason & "///" & pInvoiceId & " / " & pDate & CStr(pOpen) & CStr(pClose), 5, False, True, True, False, False)

        If DoInvoiceQueryAndMatchPaymentandPRINT = False Then

            i = i
        End If

        Exit Function

L1:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Invoice Query And Match Payment And Print Err=" & Ern & " hex(" & Hex(Ern) & ") " & Erd & " " & WhereAt

        ' While MyTesting is on, the debugger stops and Resume runs the failing statement again.
        If MyTesting Then
            Stop
            Resume
        End If

        ' Error 5 with [InvalidKey] writes status code 16 and calls CloseEnd.
        If Ern = 5 And InStr(Erd, "[InvalidKey]") > 0 Then
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If

        If MyTesting Then
            If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
                BadInvoiceCnt = BadInvoiceCnt + 1
                Resume Next
            End If
            Stop
            Return False
            Resume
        End If

        ' A [RecordNotFound] error is counted, and execution continues with the statement after
        ' the one that failed.
        If Ern = 5 And InStr(Erd, "[RecordNotFound]") > 0 Then
            BadInvoiceCnt = BadInvoiceCnt + 1
            Resume Next
        End If

        ' Any other error is logged, written as status 16, and passed to CloseEnd.
        Call fnDebug(Msg, 5, False, True, True, False, False)

        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False)
        CloseEnd()

    End Function

End Class
