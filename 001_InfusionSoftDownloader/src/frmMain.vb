' Declares the main window's controls and the state shared across the form, along with its
' constructor and disposal. The controls are declared WithEvents so that Handles clauses can
' attach event handlers to them. Most fields are working state read and written across calls:
' XML-RPC query and result structs from CookComputing.XmlRpc, string arrays of field names paired
' with alias arrays, counters, indexes and Boolean flags with their starting values. The
' constructor must call InitializeComponent before any control is touched. Dispose releases the
' component container and then the base form.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Permissions

Imports CookComputing.XmlRpc
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents fields stay Nothing until InitializeComponent assigns them. Assigning a new
    ''' instance later moves any Handles-based handlers onto it automatically.
    ''' </summary>
    Friend WithEvents txtCompany As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPth As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetInvoicePayments As System.Windows.Forms.Button
    Friend WithEvents txtSynced As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkMonitor As System.Windows.Forms.CheckBox
    Friend WithEvents txtInactiveCloseTime As System.Windows.Forms.TextBox
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents cboSort As System.Windows.Forms.ComboBox

    ''' <summary>
    ''' These lists have no initializer, so each is Nothing until assigned. Calling Add or Count on
    ''' one before that throws NullReferenceException.
    ''' </summary>
    Public JobIDLO As List(Of Int32)
    Public JobRetStructLO As List(Of XmlRpcStruct)
    Public InvoiceItemIDLO As List(Of Int32)
    Public InvoiceItemInvoiceIDLO As List(Of Int32)
    Public InvoiceItemRetStructLO As List(Of XmlRpcStruct)

    ''' <summary>
    ''' Pay status values are kept as strings, so comparisons against them are text comparisons and
    ''' not numeric ones.
    ''' </summary>
    Public InvoicePayStatusNotPaidCon As String = "0"
    Public InvoicePayStatus1PaidCon As String = "1"
    Public MaxErrLevel As Int16 = 0

    Public KeyAlignMed As String =
      "YOUR_API_KEY_HERE"

    Public InvoicePaymentObj As Object
    Public InvoicePaymentObjListOf As List(Of Object)
    Dim DoInvoicePayStatus As String = ""

    Private Const OldInvoiceCon As String = "OldInvoice"
    Private Const LorveTorDownloadResultCon As String = "LorveTorDownloadResult"
    Private Const OldPayment3Con As String = "OldPayment3"
    Private Const OldPaymentInvoiceCon As String = "OldPaymentInvoice"
    Private Const OldPaymentCon As String = "OldPayment"
    Private Const OldPayment2Con As String = "OldPayment2"

    ''' <summary>
    ''' Both start at -4, which no zero-based array index can equal. A column that has not been set
    ''' can therefore be told apart from a real column number.
    ''' </summary>
    Dim LorveTorStatusCol As Int16 = -4
    Dim LorveTorPayTypeCol As Int16 = -4
    Dim DupPayCnt As Integer = 0
    Dim DupPayIdsAR As String()
    Dim DupDonePayIdsAR As String()
    ''' <summary>
    ''' Int16 holds at most 32767. Under Visual Basic's default overflow checking, one more
    ''' increment raises an OverflowException instead of wrapping.
    ''' </summary>
    Dim DupDOnePayIdsNdx As Int16 = 0
    Dim DupPayRecs2bWrittenAR As String()
    Dim DupPayRecsNdx As Int16 = 0

    Dim PayPtr As Int16 = -1
    Dim PaymentRec As String = ""
    Dim InvoiceRetStruct As XmlRpcStruct
    Dim InvoiceItemsRetStruct As XmlRpcStruct
    Dim TheContactRespStruct As XmlRpcStruct
    Dim SubscriptionPlanStruct As XmlRpcStruct
    Dim SaveDetRecB4Pay As String = ""
    Dim SaveDetRecAfterPay As String = ""
    Dim DetRec As String = ""
    Dim PayFnd As Boolean = False
    Dim InvoiceInvoiceId As String = ""
    Dim PayCnt As Int16 = 0
    Dim InvCnt As Integer = 0
    Dim ItemTypeShipping As String = "1"
    Dim ItemTypeTax As String = "2"
    Dim ItemTypeClass As String = "3"
    Dim ItemTypeDiscount As String = "7"
    Dim ItemTypeSubscription As String = "9"
    Dim TestName As String = "sampleaccount"
    Dim TestKey As String = "YOUR_TEST_API_KEY_HERE"
    Dim DoOrderItem As Boolean = True
    Dim DoRecurringOrder As Boolean = False
    ''' <summary>
    ''' Split with a comma separator on text that contains no comma returns a one-element array.
    ''' Here that array is {"shipping"}, and TaxWordsAR below is likewise {"sales tax"}. More words
    ''' can be added by separating them with commas in the literal.
    ''' </summary>
    Dim ShippingWordsAR As String() = Split("shipping", ",")
    Dim IsShipping As Boolean = False
    Dim TaxWordsAR As String() = Split("sales tax", ",")
    Dim IsTax As Boolean = False
    Dim DoRun As Boolean = False
    Dim StayOpenAfterRun As Boolean = False
    Dim DoSetSyncBol As Boolean = False
    Dim OrderIDNosAR As String()
    Dim PaymentIDNosAR As String()
    Dim OrderStartLng As Long
    Dim OrderEndLng As Long
    Dim OrderIDAllNosLngAR As Long()
    Dim PaymentIDAllNosLngAR As Long()
    Dim ArgsPtr As Int16 = 0
    Dim SaveDetRec As String = ""

    Dim DoingOrderBol As Boolean
    Dim DoingPaymentBol As Boolean
    Dim DontChangeLoads As Boolean
    Dim LoadsNo As Int32 = 10

    Private Const DownloadResultFindMe As String = ""
    Public DownloadResultNormalCon As String = ""
    Dim DownloadResult As String = ""
    ''' <summary>
    ''' TempID below starts out holding this marker, so its initial value is "~" and not empty.
    ''' </summary>
    Private Const FndMarker As String = "~"
    ''' <summary>
    ''' Starts at -3, outside the valid range of any zero-based index, in the same way as the -4
    ''' column fields above.
    ''' </summary>
    Dim InvoiceCols As Int16 = -3
    Dim InvoicePaymentRetStruct As XmlRpcStruct
    Dim PayPlanRetStruct As XmlRpcStruct
    Dim PaymentRetStruct As XmlRpcStruct
    Dim PaymentRetStruct4Credit As XmlRpcStruct
    Dim PaymentRetStruct4Refund As XmlRpcStruct
    Dim CreditCardRetStruct As XmlRpcStruct
    Dim CreditCardRec As String = ""
    Dim CreditCardObj As Object = Nothing
    Dim DoCreditCard As Boolean = True

    Dim DoCCharge As Boolean = True
    Dim CChargeRetStruct As XmlRpcStruct
    Dim CChargeRec As String = ""
    Dim CChargeRetObj As Object
    Dim CChargeId As Integer = 0

    Dim DoPaidOnly As Boolean = False
    Dim DoPayments As Boolean = True
    Dim DoPaymentsHdr As Boolean = True
    Dim doInvoices As Boolean = True
    Dim JobMonthsBack As Integer = 3
    Dim InvoiceItemMonthsBack As Integer = 3
    Dim DoPaidOnlyIfCategoryNot As Boolean = False
    Dim CategoryNot As String = ""
    Dim CategoryNotUC As String = ""
    Dim DoInvoiceSync As Boolean = False
    Dim DoPaymentRefundsWithOrder As Boolean = False
    Dim DoPaymentCredits As Boolean = False
    Dim DoPaymentRefunds As Boolean = True
    Dim DoOnlyEvenNumbers As Boolean = True
    Dim PayInvIDPtr As Int32
    Dim InvIDPtr As Int32

    ''' <summary>
    ''' Int64, unlike the Int32 and Int16 indexes around it, so it does not overflow within any
    ''' range an array index can reach.
    ''' </summary>
    Dim InvIDsInPNdx As Int64

    Dim InvIDsInPymntsAR As String()
    Dim InvID2BRetrievedAR As String()

    Public InvoicePaymentRetFldsAR As String()
    Public InvoicePaymentRetFldsAliasAR As String()

    ''' <summary>
    ''' A single comma-separated string of 14 names. The first entry, "ProductOption Id", contains a
    ''' space, so splitting on commas keeps it as one element.
    ''' </summary>
    Private Const ProductOptionCon As String =
    "ProductOption Id,ProductId,Label,IsRequired,Order,Name,MaxChars,CanEndWith,MinChars,AllowSpaces,TextMessage,OptionType,CanContain,CanStartWith"
    Dim ProductOptionRetFldsAR As String()
    Dim ProductOptionRetAliasFldsAR As String()
    Dim ProgramOPtionsQueryStruct As XmlRpcStruct
    Dim ProductOptValuesQueryStruct As XmlRpcStruct
    Dim ProductOptValuesRetFldsAR As String()
    Dim ProductOptValuesRetAliasFldsAR As String()
    ''' <summary>
    ''' Holds 8 comma-separated names, and the first, "ProductOptValue Id", again includes a space.
    ''' </summary>
    Private Const ProductOptValCon As String =
  "ProductOptValue Id,ProductOptionId,Label,Sku,IsDefault,Name,OptionIndex,PriceAdjustment"
    Dim OrderItemRetFldsAR As String()
    Dim OrderItemsRetFldsAliasAR As String()
    Dim OrderItemRec As String = ""
    Dim OrderItemObj As Object = Nothing
    Dim OrderItemObjListOf As List(Of Object)

    Dim OrderItemStruct As XmlRpcStruct
    Dim RecurringOrderRetFldsAR As String()
    Dim RecurringOrdersRetFldsAliasAR As String()
    Dim RecurringOrderRec As String = ""
    Dim RecurringOrderObj As Object = Nothing

    Dim RecurringOrderStruct As XmlRpcStruct
    Dim JobRecurringInstanceRetFldsAR As String()
    Dim JobRecurringInstancesRetFldsAliasAR As String()
    Dim JobRecurringInstanceRec As String = ""
    Dim JobRecurringInstanceObj As Object = Nothing
    Dim JobRecurringInstanceStruct As XmlRpcStruct
    ''' <summary>
    ''' Created at construction, so unlike the struct fields declared without New, this query struct
    ''' is never Nothing when first read.
    ''' </summary>
    Dim JobRecurringInstanceQuery As New XmlRpcStruct
    ''' <summary>
    ''' Holds 8 comma-separated names with no spaces: Id, Active, Cycle, Frequency, PlanPrice,
    ''' PreAuthorizeAmount, ProductId, Prorate.
    ''' </summary>
    Private Const SubscriptionPlanCon As String = "Id,Active,Cycle,Frequency,PlanPrice,PreAuthorizeAmount,ProductId,Prorate"
    Dim SubscriptionPlanRetFldsAR As String()
    Dim SubscriptionPlanRetFldsAliasAR As String()
    Dim SubscriptionPlanRec As String
    Dim DoJob As Boolean = True
    Dim AddToJobRetFlds As String = ""
    Dim AddToContactRetFlds As String = ""
    Dim JobFilterTag As String = ""
    Dim JobFilterVal As String = ""
    Dim SkipIfNoJobBol As Boolean
    Dim JobFilterFun As String = ""
    ''' <summary>
    ''' These three constants are distinct values of JobFilterFun, so an equality test on that field
    ''' picks exactly one of them.
    ''' </summary>
    Private Const JobFilterFunNone As String = ""
    Private Const JobFilterFunJobThere As String = "N"
    Private Const JobFilterFunNotThere As String = "Y"
    Dim AddToRecurringOrderRetFlds As String = ""
    ''' <summary>
    ''' Declared As Object but initialized with a string, so the variable's static type is Object
    ''' and not String.
    ''' </summary>
    Dim AddToJobRecurringInstanceRetFlds As Object = ""
    Dim SkipPaymentIfNoJob As Boolean = True
    Dim JobRetFldsAR As String()
    Dim JobRetFldsAliasAR As String()
    Dim JobRec As String = ""
    Dim JobHdr As String
    Dim JobObj As Object = Nothing
    Dim JobStruct As XmlRpcStruct
    Dim JobQuery As New XmlRpcStruct
    Dim PaymentRetFldsAR As String()
    Dim PaymentRetFldsAliasAR As String()
    Dim InvoiceItemLineAR As String()
    Dim InvoiceItemNdx As Int16
    Dim ProductsSoldAR As String() = Nothing

    Dim ProgramRetFldsAR As String()
    Dim ProgramRetFldsAliasAR As String()

    Dim OrderItemQuery As New XmlRpcStruct
    Dim RecurringOrderQuery As New XmlRpcStruct

    Dim ProductProgram As String = ""
    Dim ProductFullPrice As String = ""
    Dim ProductNameNew As String = ""
    Dim ProductSku As String = ""
    Dim InvoicePaymentInvoiceIDAR As String()
    Dim InvoicePaymentIDAR As String()
    Dim InvoicePaymentCollection As Collection

    Dim InvoicePaymentNdx As Integer

    Dim CChargeRetFldsAR As String()
    Dim CChargeRetFldsAliasAR As String()
    ''' <summary>
    ''' [Object] is the bracket-escaped keyword and means the same type as Object.
    ''' </summary>
    Dim ProductCategoryRetFldsAR As [Object]()
    Dim ProductCategoryRetFkdsAliasAR As [Object]()
    ''' <summary>
    ''' Holds 8 comma-separated names with no spaces.
    ''' </summary>
    Private Const CChargeRetFldsCon As String = "Id,CCId,PaymentId,MerchantId,OrderNum,RefNum,ApprCode,Amt"
    Dim TempID As String = FndMarker
    Dim TempFFn As String = ""
    ''' <summary>
    ''' Pipe character used as the field delimiter. Values containing "|" would not be separable
    ''' after joining.
    ''' </summary>
    Dim TheDlm As String = "|"
    Dim OutCnt As Integer = 0
    Dim InvoiceRetFldsAR As String()
    Dim InvoiceRetFldsAliasAR As String()
    Dim InvoiceItemsRetFldsAR As String()
    Dim InvoiceItemsRetFldsAliasAR As String()

    Dim ContactRetFldsAR As String()
    Dim ContactRetFldsAliasAR As String()
    ''' <summary>
    ''' Like the other New XmlRpcStruct fields, this one is a single instance that lives as long as
    ''' the form. Any keys added to it remain until they are removed.
    ''' </summary>
    Dim Query As New XmlRpcStruct
    Dim InvoiceItemQuery As New XmlRpcStruct
    ''' <summary>
    ''' In Visual Basic the number in parentheses is the upper bound, so (1) creates two elements,
    ''' indexes 0 and 1, both Nothing at first.
    ''' </summary>
    Dim RetFieldsSecAR(1) As String
    Dim RetFieldsAR(1) As String
    Dim Hdr As String = ""
    Dim PayPlanRetFldsAR As String()
    Dim PayPlanRetFldsAliasAR As String()

    ''' <summary>
    ''' InitializeComponent must run first, because it creates and assigns every WithEvents control.
    ''' Code placed before it would see those controls as Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure MyBase.Dispose runs even if releasing the components throws.
        Try
            ' disposing is False when the call comes from the finalizer. In that case other
            ' managed objects may already be finalized, so components is left untouched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
