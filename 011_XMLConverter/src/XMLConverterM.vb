Imports System.Xml
Imports System.Xml.Xsl

''' <summary>
''' Module holds the entry point, the code that picks a stylesheet, and the transform. Its Public
''' fields are settings for the whole process, and Main, SetArgs and DoXSLT all read and change
''' them.
''' </summary>
Module XMLConverterM
    ''' <summary>
    ''' Product also sets the starting value of StatusBaseFn below, so renaming it renames the
    ''' default status file name as well.
    ''' </summary>
    Public Const Product As String = "AaaTeXXMLConverter"
    Public Const Program As String = "XMLConverter"

    ''' <summary>
    ''' StatusBaseFn starts as "AaaTeXXMLConverter", copied from Product when the module's fields
    ''' are initialised.
    ''' </summary>
    Public StatusBaseFn As String = Product
    ''' <summary>
    ''' StatusFn is worked out only once, from StatusBaseFn's starting value: "AaaTeXXMLConverter"
    ''' &amp; ".log" gives "AaaTeXXMLConverter.log". Assigning StatusBaseFn later leaves StatusFn
    ''' unchanged.
    ''' </summary>
    Public StatusFn As String = StatusBaseFn & ".log"

    ''' <summary>
    ''' XSLTFFn stays empty until an XSLTFILE argument fills it. Main looks at it only when no
    ''' XSLTName is set, and always passes it to DoXSLT as the stylesheet path.
    ''' </summary>
    Public XSLTFFn As String = ""
    ''' <summary>
    ''' RemoveNonSoapNS defaults to True, so DoXSLT removes one namespace declaration from input
    ''' read from a file. A RemoveNonSoapNS argument whose value starts with anything other than T,
    ''' 1 or Y sets it to False.
    ''' </summary>
    Public RemoveNonSoapNS As Boolean = True

    ''' <summary>
    ''' Main runs one conversion from start to end. It reads the command-line arguments into the
    ''' module settings, runs the XSLT housekeeping and gets the stylesheet text by name or by file.
    ''' It then hands that text, the input file and the output path to DoXSLT. It writes a status
    ''' line that begins with a numeric code: "0, OK" on success, and 16, 18 or 24 on the failures
    ''' it detects.
    ''' </summary>
    Sub Main()
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim n3 As Integer
        Dim Xrsn As String
        Dim XMLName As String
        Dim TheXMLString As String
        Dim TheXSLTString As String
        '=================================================

        Dim htm As String
        ' The strings start empty so the emptiness checks on TheXSLTString and the later
        ' concatenations begin from a known value. n3 at 0 means no stylesheet file is open.
        TheXMLString = ""
        XMLName = ""
        Xrsn = ""
        TheXSLTString = ""
        n3 = 0

        ' A runtime error here, or in a called procedure that has no handler of its own, jumps to
        ' MainErr. MainErr reports it as a code 24 status line.
        On Error GoTo MainErr

        ' MyTesting is turned on only when the executable's folder path, upper-cased, contains
        ' \ACCNT\CODE\ or \ACCNTCODE. For example, C:\Work\AccntCode\bin upper-cases to
        ' C:\WORK\ACCNTCODE\BIN and matches. In testing mode the error handlers execute Stop and
        ' Resume, and DoXSLT keeps its temporary stylesheet file.
        If InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNT\CODE\") > 0 Or InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNTCODE") > 0 Then
            MyTesting = True
        End If

        ' ArgsCnt is preset to -3 before the call. If the count is still below zero afterwards,
        ' SetArgs is skipped and every setting keeps its starting value for the rest of the run.
        ArgsCnt = -3
        'embedded the Pth in the args string for backward compatability
        htm = GetArgs(ArgsAR, Args, ArgsCnt, False, "/")
        ' Only a count of zero or more goes on to SetArgs. A rejected parameter on the command line
        ' ends the run, with the status line that SetArgs writes.
        If ArgsCnt < 0 Then
        Else
            If Not SetArgs(ArgsAR, ArgsCnt) And ArgsCnt > 0 Then CloseEnd()
        End If

        ' XSLTHouseKeeper must succeed before any stylesheet is chosen. If it fails, the reason it
        ' leaves in Xrsn is appended to a code 16 status line and nothing is converted.
        If Not XSLTs.XSLTHouseKeeper(Xrsn) Then
            StatusWriteBadEnd("16,XSLT HouseKeeper Failed " & Xrsn)
        Else
            ' A stylesheet name wins over a stylesheet file: XSLTFFn is consulted only when
            ' XSLTName is empty. For a name, three sources are tried in order: a .xslt file of
            ' that name in ProdPath, then XSLTs.XSLTGetIt, then the stylesheets built into this
            ' method.
            If XSLTName <> "" Then     'get the xslt from the hard code from XSLTs
                ' ProdPath is joined to the name with no separator, so it must end with a
                ' backslash. The paths that SetArgs derives from file names keep one. For example,
                ' ProdPath C:\Prod\ and the name Shopify give C:\Prod\Shopify.xslt. A file placed
                ' there takes precedence over both the stored and the built-in stylesheet of that
                ' name.
                TheFFn = ProdPath & XSLTName & ".xslt"
                ' The named file is checked for with FileExists before it is opened, so a missing
                ' file simply falls through to the stored and built-in sources and raises no
                ' error.
                If My.Computer.FileSystem.FileExists(TheFFn) Then
                    FnDebug("Main - xslt file found by name in prodpath " & TheFFn)
                    ' FreeFile supplies a file number not currently in use, and n3 holds it while
                    ' the stylesheet file is open.
                    n3 = FreeFile()
                    FileOpen(n3, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                    TheXSLTString = ""
                    ' LineInput drops each line's terminator, so the stylesheet's lines are joined
                    ' end to end with nothing between them. Text split over two lines, such as
                    ' attributes placed on separate lines, ends up directly adjacent in
                    ' TheXSLTString.
                    Do While Not (EOF(n3))
                        TheXSLTString = TheXSLTString & LineInput(n3)
                    Loop
                    FileClose(n3)
                    ' After the file is closed, n3 is set to a negative marker. The "If n3 > 0"
                    ' check near the end of Main therefore does not close the same number a second
                    ' time.
                    n3 = -334
                Else
                    ' XSLTGetIt is asked only when no file of that name exists in ProdPath. An
                    ' empty result is what lets the built-in stylesheets below be used.
                    TheXSLTString = XSLTs.XSLTGetIt(XSLTName)
                    ' The built-in stylesheets are the last resort, picked by comparing the name
                    ' with Shopify, BigCommerceAPI or BigCommerce{API}, BigCommerce, and
                    ' FreshBooksAPI or FreshBooks(API}. Any other name leaves the string empty and
                    ' reaches the code 18 status below.
                    If TheXSLTString = "" And XSLTName <> "" Then
                        If XSLTName = "Shopify" Then
                            ' The Shopify layout starts with a header row: each column name ends
                            ' in a tab, and the last one adds CR LF. It then writes one row per
                            ' line-item found at //orders/order/line-items/line-item. Order values
                            ' are read through ../../, which climbs from line-item to line-items
                            ' to order. Each product row therefore repeats its order's number,
                            ' totals, addresses and customer, and a missing element gives an empty
                            ' field between its tabs.
                            TheXSLTString = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                                "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
                                "<xsl:template match=""/"">" &
                                "<xsl:text>number&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>created-at&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total-discounts&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>cancel-reason&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>updated-at&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total-price&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>taxes-included&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total-tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>cancelled-at&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total-line-items-price&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>note&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>gateway&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>fulfillment-status&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>financial-status&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipcompany&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipcity&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipaddress1&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipzip&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipaddress2&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipcountry&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipphone&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shiplast-name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipprovince&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipfirst-name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipcountry-code&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Shipprovince-code&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billcompany&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billcity&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billaddress1&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billzip&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billaddress2&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billcountry&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billphone&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billlast-name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billprovince&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billfirst-name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billcountry-code&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Billprovince-code&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>credit-card-number&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>credit-card-company&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ShippingPrice&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ShippingCode&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ShippingTitle&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>customerID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>email&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>price&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>product-id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>title&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>quantity&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>requires-shipping&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>grams&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>sku&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>fulfillment-status&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>variant-title&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>vendor&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>fulfillment-service&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>variant-id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>name&#x9;&#xD;&#xA;</xsl:text>" & vbNewLine &
                                "<xsl:for-each select=""//orders/order/line-items/line-item"">" & vbNewLine &
                                "<xsl:value-of select=""../../number""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../created-at""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total-discounts""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../cancel-reason""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../updated-at""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total-price""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes-included""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total-tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../cancelled-at""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total-line-items-price""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../note""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../gateway""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../fulfillment-status""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../financial-status""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/company""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/city""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/address1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/zip""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/address2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/country""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/phone""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/last-name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/province""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/first-name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/country-code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-address/province-code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/company""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/city""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/address1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/zip""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/address2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/country""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/phone""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/last-name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/province""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/first-name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/country-code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../billing-address/province-code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../payment-details/credit-card-number""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../payment-details/credit-card-company""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-lines/shipping-line/price""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-lines/shipping-line/code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping-lines/shipping-line/title""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../customer/id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../customer/email""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""price""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""product-id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""title""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""quantity""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""requires-shipping""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""grams""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""sku""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""fulfillment-status""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""variant-title""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""vendor""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""fulfillment-service""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""variant-id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>&#xD;&#xA;</xsl:text>" & vbNewLine &
                                "</xsl:for-each>" &
                                "</xsl:template>" &
                                "</xsl:stylesheet>"
                        ElseIf XSLTName = "BigCommerceAPI" Or XSLTName = "BigCommerce{API}" Then
                            ' The BigCommerceAPI layout writes one row per
                            ' //Framing/response/data/items/item, and reads the order's own fields
                            ' two levels up, from data, the element that holds items.
                            ' order_addresses/item and taxes/item can repeat, but xsl:value-of on
                            ' a node-set gives only the string value of its first node. Each row
                            ' therefore carries just the first address and the first tax line: an
                            ' order with two tax items shows only the first one's rate and
                            ' amounts.
                            TheXSLTString = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                                "<xsl:stylesheet version=""1.0"" " & vbNewLine &
                                "xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
                                "<xsl:template match=""/"">" & vbNewLine &
                                "<xsl:text>orderid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordtoken&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordcustid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orddate&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordlastmodified&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ebay_order_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>subtotal_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>subtotal_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>subtotal_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_shipping_cost&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>shipping_cost_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>shipping_cost_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>shipping_cost_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>shipping_cost_tax_class_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_handling_cost&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>handling_cost_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>handling_cost_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>handling_cost_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>handling_cost_tax_class_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_wrapping_cost&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_tax_class_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordstatus&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordtotalqty&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordtotalshipped&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orderpaymentmethod&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orderpaymentmodule&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordpayproviderid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordpaymentstatus&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordrefundedamount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillfirstname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbilllastname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillcompany&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillstreet1&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillstreet2&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillsuburb&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillstate&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillzip&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillcountry&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillcountrycode&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillcountryid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillstateid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillphone&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordbillemail&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordisdigital&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordtrackingno&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orddateshipped&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordstorecreditamount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordgiftcertificateamount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordinventoryupdated&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordonlygiftcerts&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordipaddress&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordgeoipcountry&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordgeoipcountrycode&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordcurrencyid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orddefaultcurrencyid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordcurrencyexchangerate&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordnotes&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordcustmessage&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordvendorid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordformsessionid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orddiscountamount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>shipping_address_count&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>coupon_discount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>deleted&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordstatusname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orderprodid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodsku&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodtype&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_price&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>price_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>price_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>price_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_total&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>total_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodweight&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodqty&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>orderorderid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_cost_price&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>cost_price_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>cost_price_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>cost_price_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordoriginalprice&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodrefunded&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodrefundamount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodreturnid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodoptions&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodvariationid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodwrapid&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodwrapname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>base_wrapping_cost&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_ex_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_inc_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>wrapping_cost_tax&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodwrapmessage&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodqtyshipped&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodeventname&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodeventdate&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodfixedshippingcost&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>order_address_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ebay_item_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>applied_discounts&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ebay_transaction_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>product_type_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>parent_order_product_id&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>is_bundled_product&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>attributes_hash&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>ordprodbin&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>SID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Sfirst_name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Slast_name&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Scompany&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Saddress_1&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Saddress_2&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Scity&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Szip&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Scountry&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Scountry_iso2&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Sstate&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Semail&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Sphone&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Method&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>Module&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxOrderID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxOrder_addrID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxRateID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxClassID&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxName&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxClass&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxRate&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxPriority&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxPriority_amount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>TaxLine_amount&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:text>&#xD;&#xA;</xsl:text>" &
                                "<xsl:for-each select=""//Framing/response/data/items/item"">" & vbNewLine &
                                "<xsl:value-of select=""../../orderid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordtoken""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordcustid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../orddate""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordlastmodified""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ebay_order_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../subtotal_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../subtotal_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../subtotal_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../base_shipping_cost""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../base_handling_cost""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../handling_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../handling_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../handling_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../handling_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../base_wrapping_cost""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../wrapping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../wrapping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../wrapping_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../wrapping_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../total_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordstatus""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordtotalqty""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordtotalshipped""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../orderpaymentmethod""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../orderpaymentmodule""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordpayproviderid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordpaymentstatus""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordrefundedamount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillfirstname""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbilllastname""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillcompany""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillstreet1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillstreet2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillsuburb""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillstate""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillzip""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillcountry""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillcountrycode""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillcountryid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillstateid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillphone""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordbillemail""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordisdigital""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordtrackingno""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../orddateshipped""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordstorecreditamount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordgiftcertificateamount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordinventoryupdated""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordonlygiftcerts""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordipaddress""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordgeoipcountry""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordgeoipcountrycode""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordcurrencyid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../orddefaultcurrencyid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordcurrencyexchangerate""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordnotes""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordcustmessage""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordvendorid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordformsessionid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../orddiscountamount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../shipping_address_count""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../coupon_discount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../deleted""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../ordstatusname""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""orderprodid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodsku""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodname""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodtype""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""base_price""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""price_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""price_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""price_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""base_total""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""total_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""total_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""total_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodweight""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodqty""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""orderorderid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""base_cost_price""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""cost_price_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""cost_price_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""cost_price_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordoriginalprice""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodrefunded""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodrefundamount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodreturnid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodoptions""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodvariationid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodwrapid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodwrapname""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""base_wrapping_cost""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""wrapping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""wrapping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""wrapping_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodwrapmessage""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodqtyshipped""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodeventname""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodeventdate""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodfixedshippingcost""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""order_address_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ebay_item_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""applied_discounts""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ebay_transaction_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""product_type_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""parent_order_product_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""is_bundled_product""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""attributes_hash""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""ordprodbin""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/first_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/last_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/company""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/address_1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/address_2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/city""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/zip""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/country""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/country_iso2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/state""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/email""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/phone""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/method""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../order_addresses/item/module""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../taxes/item/id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/order_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/order_address_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/tax_rate_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/class""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/rate""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/priority""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/priority_amount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../taxes/item/line_amount""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:text>&#xD;&#xA;</xsl:text>" & vbNewLine &
                                "</xsl:for-each>" & vbNewLine &
                                "</xsl:template>" & vbNewLine &
                                "</xsl:stylesheet>"
                        ElseIf XSLTName = "BigCommerce" Then
                            ' The BigCommerce layout takes its rows from
                            ' //orders/order/Product_Details/item, and ../../ climbs from item to
                            ' Product_Details to order. Several header pieces end in two spaces
                            ' plus vbNewLine. Like every vbNewLine between elements in these
                            ' stylesheets, that text is whitespace only and is stripped when the
                            ' stylesheet is compiled. Only text inside xsl:text and the selected
                            ' values reach the tab-separated output.
                            TheXSLTString = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                                "<xsl:stylesheet version=""1.0"" " & vbNewLine &
                                          "xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
                                "<xsl:template match=""/"">" & vbNewLine &
                                "<xsl:text>Order_ID&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Customer_ID&#x9;</xsl:text>" &
                                "<xsl:text>Customer_Name&#x9;</xsl:text>" &
                                "<xsl:text>Customer_Email&#x9;</xsl:text>" &
                                "<xsl:text>Customer_Phone&#x9;</xsl:text>" &
                                "<xsl:text>Order_Date&#x9;</xsl:text>" &
                                "<xsl:text>Order_Status&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Subtotal&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Tax_Total&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Cost&#x9;</xsl:text>" &
                                "<xsl:text>Ship_Method&#x9;</xsl:text>" &
                                "<xsl:text>Handling_Cost&#x9;</xsl:text>" &
                                "<xsl:text>Order_Total&#x9;</xsl:text>" &
                                "<xsl:text>Payment_Method&#x9;</xsl:text>" &
                                "<xsl:text>Total_Quantity&#x9;</xsl:text>" &
                                "<xsl:text>Total_Shipped&#x9;</xsl:text>" &
                                "<xsl:text>Date_Shipped&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Order_Currency_Code&#x9;</xsl:text>" &
                                "<xsl:text>Exchange_Rate&#x9;</xsl:text>" &
                                "<xsl:text>Order_Notes&#x9;</xsl:text>" &
                                "<xsl:text>Customer_Message&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Billing_First_Name&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Last_Name&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Company&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Street_1&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Billing_Street_2&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Billing_Suburb&#x9;</xsl:text>" &
                                "<xsl:text>Billing_State&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Zip&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Country&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Phone&#x9;</xsl:text>" &
                                "<xsl:text>Billing_Email&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_First_Name&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Last_Name&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Company&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Shipping_Street_1&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Street_2&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Suburb&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_State&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Zip&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Shipping_Country&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Shipping_Phone&#x9;</xsl:text>" &
                                "<xsl:text>Shipping_Email&#x9;</xsl:text>" &
                                "<xsl:text>Product_ID&#x9;</xsl:text>" &
                                "<xsl:text>Product_Qty&#x9;</xsl:text>" &
                                "<xsl:text>Product_SKU&#x9;</xsl:text>" &
                                "<xsl:text>Product_Name&#x9;</xsl:text>  " & vbNewLine &
                                "<xsl:text>Product_Weight&#x9;</xsl:text>" &
                                "<xsl:text>Product_Variation_Details&#x9;</xsl:text>" &
                                "<xsl:text>Product_Unit_Price&#x9;</xsl:text>" &
                                "<xsl:text>Product_Total_Price&#x9;</xsl:text>" &
                                "<xsl:text>&#xD;&#xA;</xsl:text>" &
                                "<xsl:for-each select=""//orders/order/Product_Details/item"">" &
                                "<xsl:value-of select=""../../Order_ID""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Customer_ID""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Customer_Name""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Customer_Email""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Customer_Phone""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Order_Date""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Order_Status""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Subtotal""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Tax_Total""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Shipping_Cost""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Ship_Method""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Handling_Cost""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Order_Total""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Payment_Method""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Total_Quantity""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Total_Shipped""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Date_Shipped""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Order_Currency_Code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Exchange_Rate""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Order_Notes""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Customer_Message""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Billing_First_Name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Billing_Last_Name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Billing_Company""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Billing_Street_1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Billing_Street_2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Billing_Suburb""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Billing_State""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Billing_Zip""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Billing_Country""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Billing_Phone""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Billing_Email""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Shipping_First_Name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Shipping_Last_Name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Shipping_Company""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Shipping_Street_1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Shipping_Street_2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Shipping_Suburb""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Shipping_State""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Shipping_Zip""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Shipping_Country""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""../../Shipping_Phone""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""../../Shipping_Email""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_ID""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_Qty""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_SKU""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_Name""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_Weight""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_Variation_Details""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                                "<xsl:value-of select=""Product_Unit_Price""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:value-of select=""Product_Total_Price""/><xsl:text>&#x9;</xsl:text>" &
                                "<xsl:text>&#xD;&#xA;</xsl:text>" &
                                "</xsl:for-each>" &
                                "</xsl:template>" &
                                "</xsl:stylesheet>"
                        ElseIf XSLTName = "FreshBooksAPI" Or XSLTName = "FreshBooks(API}" Then
                            ' The FreshBooksAPI layout writes one row per invoice line at
                            ' //response/invoice/lines/line. Invoice values are read through
                            ' ../../, which climbs from line to lines to invoice. Line values such
                            ' as unit_cost, quantity and the tax names come from the line element
                            ' itself. An invoice with no lines produces only the header row.
                            TheXSLTString = "<?xml version=""1.0"" encoding=""ISO-8859-1"" ?>" & vbNewLine &
                            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & vbNewLine &
                                "<xsl:template match=""/"">" & " " & vbNewLine &
                            "<xsl:text>invoice_id&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>number&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>client_id&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>contacts&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>contact&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>contact_id&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>recurring_id&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>organization&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>first_name&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>last_name&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>p_street1&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>p_street2&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>p_city&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>p_state&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>p_country&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>p_code&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>po_number&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>status&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>amount&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>amount_outstanding&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>paid&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>date&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>notes&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>terms&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>discount&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>links&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>client_view&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>view&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>edit&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>return_uri&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>updated&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>currency_code&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>language&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>vat_name&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>vat_number&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>folder&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>staff_id&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>line_id&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>name&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>description&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>unit_cost&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>quantity&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>amount&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>tax1_name&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>tax2_name&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>tax1_percent&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>tax2_percent&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>compound_tax&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>type&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>&#xD;&#xA;</xsl:text>" & vbNewLine &
                            "<xsl:for-each select=""//response/invoice/lines/line"">" & vbNewLine &
                            "<xsl:value-of select=""../../invoice_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../number""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../client_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../contacts""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../contacts/contact""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../contact_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../recurring_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../organization""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../first_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../last_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../p_street1""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../p_street2""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../p_city""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../p_state""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../p_country""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../p_code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../po_number""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../status""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../amount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../amount_outstanding""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../paid""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../date""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../notes""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../terms""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../discount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../links""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../client_view""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../view""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../edit""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../return_uri""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../updated""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../currency_code""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../language""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../vat_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../vat_number""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../folder""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""../../staff_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""line_id""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""description""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""unit_cost""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""quantity""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""amount""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""tax1_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""tax2_name""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""tax1_percent""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""tax2_percent""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""compound_tax""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:value-of select=""type""/><xsl:text>&#x9;</xsl:text>" & vbNewLine &
                            "<xsl:text>&#xD;&#xA;</xsl:text>" & vbNewLine &
                            "</xsl:for-each>" & vbNewLine &
                            "</xsl:template>" & vbNewLine &
                            "</xsl:stylesheet>"
                        End If
                        ' This is reached only when neither the ProdPath file, XSLTGetIt nor a
                        ' built-in stylesheet supplied text for the name. The status line gets
                        ' code 18.
                        If TheXSLTString = "" Then
                            Msg = "XSLT Name not found "
                            StatusWriteBadEnd("18," & Msg)
                            CloseEnd()
                        End If
                    End If
                End If
            Else
                ' In the file route, XSLTFFn comes from the XSLTFILE argument, which already had
                ' .XSLT appended if it had no dot. Its contents are read into TheXSLTString the
                ' same way as a named file, so DoXSLT still receives the stylesheet as text.
                If XSLTFFn <> "" Then
                    TheFFn = XSLTFFn
                    If My.Computer.FileSystem.FileExists(TheFFn) Then
                        FnDebug("Main - xslt file found by file " & TheFFn)
                        n3 = FreeFile()
                        FileOpen(n3, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                        TheXSLTString = ""
                        Do While Not (EOF(n3))
                            TheXSLTString = TheXSLTString & LineInput(n3)
                        Loop
                        FileClose(n3)
                        ' Each read route uses its own negative marker, -334 after the named file
                        ' and -335 after the given file. Both keep the final close check false.
                        n3 = -335
                    Else
                        ' A missing stylesheet file gives a code 24 status line whose message
                        ' includes the path that was tried.
                        Msg = "XSLT File Name not found " & TheFFn
                        StatusWrite("24," & Msg, OpenMode.Output, True, True, 3, False, False)
                        CloseEnd()
                    End If
                Else
                    ' With neither XSLTNAME nor XSLTFILE given there is no stylesheet to transform
                    ' with, so a code 24 status line is written.
                    StatusWrite("24,no XSLT name or file provided ", OpenMode.Output, True, True, 3, True, False)
                    CloseEnd()
                End If
            End If
            ' DoXSLT gets the stylesheet text, XSLTFFn as the stylesheet path and ConvertFFn as
            ' the XML file. The XML string argument is left out, so Main's input reaches DoXSLT
            ' only through the file path. Xrsn is reused to carry DoXSLT's reason, which DoXSLT
            ' sets only when no stylesheet file exists. Exception text goes to theStatus instead.
            If Not DoXSLT(OutFFn, TheXSLTString, , XSLTFFn, ConvertFFn, Xrsn) Then
                StatusWriteBadEnd("XSLT Failed " & Xrsn)
            Else
                ' "0, OK" is written only after DoXSLT returns True, that is, after the transform
                ' finished and DoXSLT closed the output writer.
                StatusWrite("0, OK", OpenMode.Output, True, True, 3, False, False)
                CloseEnd()
            End If
        End If
        ' This closes a stylesheet file number still marked as open. Both read routes make n3
        ' negative after closing, so on the normal path this does nothing.
        If n3 > 0 Then FileClose(n3)

        CloseEnd()

' MainErr copies the error number and description into the shared Ern and Erd and writes them in a
' code 24 status line. In testing mode, Stop breaks into the debugger and Resume retries the
' statement that failed.
MainErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "XML Converter Main err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("24," & Msg, OpenMode.Output, True, True, 3, True, False)
        CloseEnd()

    End Sub

    ''' <summary>
    ''' DoXSLT loads the XML into an XmlDocument, gets the stylesheet onto disk, compiles it with
    ''' XslCompiledTransform and writes the result to pOutFFn. pXSLT text takes precedence over
    ''' pXSLTFFn: when text is given, it is saved to a temporary file and that file is compiled
    ''' instead. The function returns True only when its last assignment is reached, and every
    ''' failure path leaves it False.
    ''' </summary>
    Function DoXSLT(pOutFFn As String, Optional pXSLT As String = "", Optional pXML As String = "", Optional pXSLTFFn As String = "",
                                          Optional pXMLFFn As String = "", Optional ByRef pOutReason As String = "") As Boolean

        ' tnum serves first as the file number for reading the XML and later as a search position
        ' in the text. n2 marks the closing > of the tag whose namespace is removed.
        Dim tnum As Integer, n2 As Integer

        Dim oXSLTransform As System.Xml.Xsl.XslCompiledTransform
        Dim oXMLFile As String
        Dim oOutFFn As String
        Dim TheXMLString As String
        Dim TheLine As String
        Dim TheXML As String
        ' The XmlDocument is created at declaration so that the resolver can be cleared before
        ' anything is loaded into it.
        Dim oXMLDOMDoc = New System.Xml.XmlDocument
        ' Setting XmlResolver to Nothing stops LoadXml from fetching external DTDs or entities
        ' named in the input, so the document is built from the text alone.
        oXMLDOMDoc.XmlResolver = Nothing
        '=================================================

        TheLine = ""
        TheXML = ""
        TheXMLString = ""
        TheFFn = pOutFFn                                     'dest file
        oOutFFn = pOutFFn
        ' The error handler is installed before the writer is created, so a failure to open the
        ' output file also goes to DoXSLTErr.
        On Error GoTo DoXSLTErr
        ' Creating the XmlTextWriter opens the output file at once, replacing any existing file,
        ' before the input is read. A run that fails later can leave an empty or partial output
        ' file. The writer is closed at DoXSLTEnd on every path.
        Dim oWriter As XmlTextWriter = New TextOutWriter(oOutFFn)
        oXSLTransform = New System.Xml.Xsl.XslCompiledTransform()

        oXMLFile = pXMLFFn

        ' theStatus stays "Processing" after a success or a missing stylesheet. Both branches of
        ' the error handler overwrite it with their own message.
        theStatus = "Processing"
        TheFFn = pXMLFFn

        FnDebug("Do XSLT, loading XML string ")
        ' FreeFile is called before the branch, but the number is used only when reading from a
        ' file.
        tnum = FreeFile()
        ' DoReadXMLFile chooses the source. True reads pXMLFFn from disk and may strip a
        ' namespace. False parses pXML directly, which Main leaves empty, and LoadXml on an empty
        ' string throws, which ends in DoXSLTErr.
        If DoReadXMLFile Then
            FileOpen(tnum, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            TheXML = ""
            ' As with the stylesheet, LineInput removes the line breaks, so the XML is rebuilt as
            ' one line. Text content that ran across lines loses the break between its parts.
            Do While Not (EOF(tnum))
                TheLine = LineInput(tnum)
                TheXML = TheXML & TheLine
            Loop
            FileClose(tnum)

            ' Decimal character references for CR, LF and tab become backslash sequences before
            ' parsing, so these appear in the output as visible text rather than control
            ' characters. The CR LF pair is replaced first: "a&#13;&#10;b" becomes "a\nb". A lone
            ' "&#13;" becomes "\r", a lone "&#10;" becomes "\l", and "&#9;" becomes "\t".
            TheXML = Replace(Replace(Replace(Replace(TheXML, "&#13;&#10;", "\n"), "&#13;", "\r"), "&#10;", "\l"), "&#9;", "\t")

            ' Unprefixed XPath 1.0 steps such as orders/order match only elements in no namespace.
            ' A default namespace on the data would make the built-in stylesheets select nothing,
            ' and removing the declaration avoids that.
            If RemoveNonSoapNS Then
                'strip out non-soap namespace or the following xslt - becomes the response header
                tnum = InStr(UCase(Left(TheXML, 3000)), "<SOAP:BODY")
                If tnum = 0 Then tnum = 1
                ' UCase keeps the length of the text, so a position found in the upper-cased copy
                ' is used directly on the original TheXML.
                tnum = InStr(tnum, UCase(Left(TheXML, 3000)), "XMLNS")
                If tnum > 0 Then
                    ' The search for > starts at the xmlns hit, so it finds the end of the tag
                    ' that holds the declaration.
                    n2 = InStr(tnum, TheXML, ">")
                    ' Everything from the first xmlns up to the next > is dropped, together with
                    ' the whitespace trimmed on each side: <orders xmlns="urn:x"> becomes
                    ' <orders>. Any attribute written after xmlns in the same tag goes with it,
                    ' and only this one declaration is removed.
                    TheLine = Trim(Left(TheXML, tnum - 1)) & Trim(Mid(TheXML, n2))
                    TheXML = TheLine
                End If
            End If
            ' Parsing happens after all the replacements, so malformed text raises an error here
            ' and ends in DoXSLTErr with DoXSLT still False.
            oXMLDOMDoc.LoadXml(TheXML)
        Else
            oXMLDOMDoc.LoadXml(pXML)
        End If

        ' When stylesheet text is given, it is written to ~~~xx.xslt in ProdPath, overwriting any
        ' earlier copy, and pXSLTFFn is pointed at that file. The stylesheet compiled below then
        ' comes from this temporary file, not from the path the caller gave.
        If pXSLT <> "" Then
            ' ProdPath must be writable and end with a backslash, because the temporary name is
            ' added to it directly.
            TheFFn = ProdPath & "~~~xx.xslt"
            FnDebug("Do XSLT, creating XSLT " & TheFFn)
            FileOpen(111, TheFFn, OpenMode.Output) 'open as output - write string to this file
            ' Print writes the string without adding a line break. Opening in Output mode has
            ' already emptied any earlier file of this name.
            Print(111, pXSLT)
            FileClose(111)
            pXSLTFFn = TheFFn
        End If

        ' The existence check covers both routes. An empty or missing path ends the call with
        ' pOutReason set, the result False, and the output file left as it was created.
        TheFFn = pXSLTFFn
        If Not My.Computer.FileSystem.FileExists(TheFFn) Then
            pOutReason = "XML not found " & TheFFn
            FnDebug("Do XSLT,  " & pOutReason)
            GoTo DoXSLTEnd
        End If

        ' Load compiles the stylesheet from the file. A syntax error in it raises an error here
        ' and is reported through DoXSLTErr.
        oXSLTransform.Load(pXSLTFFn)
        'transform from the loaded xmldoc, no params, the writer obj
        FnDebug("Do XSLT, doing transform to=" & oOutFFn)

        If MyTesting Then
            TheLine = oXMLDOMDoc.InnerXml
            tnum = InStr(TheLine, "<response")
            If tnum > 0 Then
                tnum = InStr(tnum, TheLine, "<invoice")
                If tnum > 0 Then
                    tnum = InStr(tnum, TheLine, "<lines")
                    If tnum > 0 Then
                        tnum = InStr(tnum, TheLine, "<line>")
                        If tnum > 0 Then
                            tnum = tnum
                        End If
                    End If
                End If
            End If
        End If

        ' The transform runs with no parameters and streams into oWriter, which writes the text as
        ' it is, so characters such as & and < appear unescaped in the tab-separated output.
        oXSLTransform.Transform(oXMLDOMDoc, Nothing, oWriter) 'the xslt should only produce a tsv file that is the out ffn 

        ' Outside testing mode, the temporary stylesheet is deleted after a successful transform.
        ' The suffix test limits deletion to names ending in ~~~xx.xslt, so a given stylesheet
        ' whose name ends the same way would also be removed. After an error the temporary file
        ' stays in place.
        If Not MyTesting Then
            If pXSLTFFn.EndsWith("~~~xx.xslt") Then
                Kill(pXSLTFFn)
            End If
        End If

        If MyTesting Then
            L = My.Computer.FileSystem.GetFileInfo(pOutFFn).Length
            If L > 4 Then
                tnum = tnum
            Else
                tnum = tnum
            End If
        End If
        ' This is the only assignment that makes the result True, and it is reached only after the
        ' transform returned without error.
        DoXSLT = True                             'record was loaded/transformed

DoXSLTEnd:
        ' Resume Next stops a failure while closing the writer from re-entering the error handler.
        ' oWriter is Nothing when its constructor failed, which is why it is checked.
        On Error Resume Next
        If oWriter IsNot Nothing Then
            oWriter.Close()
        End If
        Exit Function

' DoXSLTErr copies the error number and text into the shared Ern and Erd and into theStatus. It
' then resumes at DoXSLTEnd, so the writer is closed and False is returned.
DoXSLTErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Convert To Text Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        ' Error 57 gets its own message saying the output file is locked, and that message is
        ' stored in theStatus in place of the generic one.
        If Ern = 57 Then
            Msg = "Out file is locked by another process. Please free the file then depress Yes otherwise No to Cancel."
            theStatus = Msg
            If MyTesting Then Stop
            Resume DoXSLTEnd
        End If
        theStatus = Msg
        Resume DoXSLTEnd
    End Function

    ''' <summary>
    ''' The output is tab-separated text, not XML: the text is written as it is (&amp; &lt; &gt; not escaped).
    ''' </summary>
    Private Class TextOutWriter
        Inherits XmlTextWriter
        Sub New(pFFn As String)
            MyBase.New(pFFn, Nothing)
        End Sub
        Public Overrides Sub WriteString(text As String)
            WriteRaw(text)
        End Sub
    End Class

    ''' <summary>
    ''' SetArgs turns name=value entries into module settings. pArgsCnt is the index of the last
    ''' entry, since the loop runs 0 To pArgsCnt. Names match whatever their case because both sides
    ''' go through UCase. The first unknown name stops parsing with a code 12 status and False,
    ''' after the earlier entries have already been applied. After the loop, missing paths are
    ''' derived and the required ones are checked.
    ''' </summary>
    Private Function SetArgs(ByVal pArgsAR() As String, ByVal pArgsCnt As Short) As Boolean
        Dim i As Integer
        Dim sAR2 As String()
        Dim sAR2Cnt As Short
        Dim sVal As String = ""
        Dim sData As String
        Dim sFld As String = ""
        Dim sOutFFn As String = ""

        sAR2Cnt = 0
        On Error GoTo SetArgsErr

        ' A count below 1 is refused before any entry is read, so pArgsCnt 0 gives "12,No
        ' Parameters" and False.
        If pArgsCnt < 1 Then
            StatusWrite("12,No Parameters", OpenMode.Output, True, True, 3, False, False)
            Return False
        End If

        For ArgsPtr = 0 To pArgsCnt
            ' Splitting on = cuts a value at its first =: DATA=ab=cd yields ab. An entry with no =
            ' has no element 1, so reading its value raises an index error that goes to
            ' SetArgsErr.
            sAR2 = Split(pArgsAR(ArgsPtr), "=")
            sAR2Cnt = CShort(UBound(sAR2))
            sFld = sAR2(0)
            ' Empty names, such as those from a blank entry, are skipped.
            If sFld = "" Then
                i = i
            ElseIf UCase(sFld) = "PTH" Then
                ' Path values turn ~ into spaces, so C:\My~Files means C:\My Files. PTH always
                ' overwrites Pth, wherever it appears. It fills ProdPath only while ProdPath is
                ' empty, so an earlier PRODPATH keeps its value.
                Pth = Replace(sAR2(1), "~", " ")
                If ProdPath = "" Then ProdPath = Pth
            ElseIf UCase(sFld) = "XSLTFILE" Then
                XSLTFFn = Replace(sAR2(1), "~", " ")
                ' A stylesheet file name without any dot gets .XSLT appended: "orders" becomes
                ' "orders.XSLT". A dot anywhere in the path, even in a folder name, prevents this.
                If Not XSLTFFn.Contains(".") Then XSLTFFn = XSLTFFn & ".XSLT"
            ElseIf UCase(sFld) = "XSLTNAME" Then
                ' The stylesheet name is kept exactly as given, with no ~ replacement, because
                ' Main compares it with fixed names and builds ProdPath & name & ".xslt" from it.
                XSLTName = sAR2(1)
            ElseIf UCase(sFld) = "FILENAMES" Then
                NamesFFn = Replace(sAR2(1), "~", " ")
            ElseIf UCase(sFld) = "FILE" Then
                ' ConvertFFn is the XML input that DoXSLT reads, and the only input file whose
                ' existence is checked after the loop.
                ConvertFFn = Replace(sAR2(1), "~", " ")
                ' The folder of the input file becomes Pth only if Pth is still empty.
                ' "C:\Data\in.xml" splits into three parts, the last one is blanked, and the join
                ' gives "C:\Data\" before SlashAdd. A bare file name with no backslash leaves Pth
                ' alone.
                sAR3 = Split(ConvertFFn, "\")
                sar3Cnt = CShort(UBound(sAR3))
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
            ElseIf UCase(sFld) = "XMLPATH" Then
                XMLPath = Replace(sAR2(1), "~", " ")
            ElseIf UCase(sFld) = "PRODPATH" Then
                ProdPath = Replace(sAR2(1), "~", " ")
            ElseIf UCase(sFld) = "OUTFFN" Then
                ' OUTFFN uses the same folder rule to fill an empty Pth, and its value becomes
                ' OutFFn, the path DoXSLT writes the result to.
                sOutFFn = Replace(sAR2(1), "~", " ")
                sAR3 = Split(sOutFFn, "\")
                sar3Cnt = CShort(UBound(sAR3))
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
                OutFFn = sOutFFn
            ElseIf UCase(sFld) = "STATUSFFN" Then
                ' STATUSFFN fills an empty ProdPath, not Pth, from its folder. LOGFFN sets the
                ' same StatusFFn but fills Pth instead. Whichever of the two comes last decides
                ' StatusFFn.
                StatusFFn = Replace(sAR2(1), "~", " ")
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = CShort(UBound(sAR3))
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If ProdPath = "" Then ProdPath = SlashAdd(Join(sAR3, "\"))
                End If
            ElseIf UCase(sFld) = "LOGFFN" Then
                StatusFFn = Replace(sAR2(1), "~", " ")
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = CShort(UBound(sAR3))
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
            ElseIf UCase(sFld) = "DATA" Then
                ' DATA's value is not ~-replaced. It becomes TokenID through GetKeyFromData.
                sData = sAR2(1)
                TokenID = GetKeyFromData(sData)
                i = i
            ElseIf UCase(sFld) = UCase("RemoveNonSoapNS") Then
                ' Only the first character of the value counts, upper-cased: T, 1 or Y give True
                ' and anything else gives False. So "RemoveNonSoapNS=yes" turns stripping on and
                ' "RemoveNonSoapNS=0" turns it off. i is only ever assigned to itself and stays 0,
                ' so this reads element 1, the value.
                sVal = Left(UCase(sAR2(i + 1)), 1)
                RemoveNonSoapNS = CBool(If(sVal = "T" OrElse sVal = "1" OrElse sVal = "Y", 1, 0))
            Else
                ' An unknown name gets a code 12 status naming it and a False result, and no later
                ' entries are read.
                StatusWrite("12,Set Args Load wrong parameter " & sFld, OpenMode.Output, True, True, 3, False, False)
                Return False
            End If
        Next

        ' If no entry set ProdPath, it is taken from the folder of StatusFFn, then of ConvertFFn,
        ' keeping the trailing backslash that Join leaves: "D:\Jobs\in.xml" gives "D:\Jobs\". A
        ' value with no backslash leaves ProdPath empty.
        If ProdPath = "" Then
            If StatusFFn <> "" Then
                sAR = Split(StatusFFn, "\")
                sarCnt = CShort(UBound(sAR))
                If sarCnt > 0 Then
                    sAR(sarCnt) = ""
                    ProdPath = Join(sAR, "\")
                End If
            End If
            If ProdPath = "" Then
                If ConvertFFn <> "" Then
                    sAR = Split(ConvertFFn, "\")
                    sarCnt = CShort(UBound(sAR))
                    If sarCnt > 0 Then
                        sAR(sarCnt) = ""
                        ProdPath = Join(sAR, "\")
                    End If
                End If
            End If
        End If
        ' The checks run in this order, each with its own StatusWriteBadEnd message. A FILENAMES
        ' entry alone passes the second check.
        If ProdPath = "" Then StatusWriteBadEnd("Prod Path blank ")
        If ConvertFFn = "" And NamesFFn = "" Then StatusWriteBadEnd("No files to convert - blank names ")
        If OutFFn = "" Then StatusWriteBadEnd("Out FFN blank " & sFld)

        If ConvertFFn <> "" Then
            ' Only ConvertFFn is tested for existence. The NamesFFn and OutFFn paths are not
            ' checked here.
            If Not My.Computer.FileSystem.FileExists(ConvertFFn) Then StatusWriteBadEnd("Input file not found " & ConvertFFn)
        End If

        ' XMLPath defaults to ProdPath when no XMLPATH entry was given.
        If XMLPath = "" Then XMLPath = ProdPath

        FnDebug("ConvertFFn=" & ConvertFFn)

        FnDebug("outffn=" & OutFFn)

        FnDebug("StatusFFn=" & StatusFFn)

        Return True

' SetArgsErr shows the error in a message box and waits for it to be dismissed. It then writes a
' code 16 status, and End stops the process at once, so Main does not continue.
SetArgsErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Set Args Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        MsgBox(Msg)
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False, False)
        End

    End Function

    ''' <summary>
    ''' GetKeyFromData gives TokenID its value from the DATA argument.
    ''' </summary>
    Public Function GetKeyFromData(TheKey As Object) As String
        Dim i As Short, i2 As Short, i3 As Short
        Dim s As String = "", s2 As String = "", s3 As String

        ' Every call returns here with the text form of TheKey, so DATA=abc123 sets TokenID to
        ' "abc123".
        Return CStr(TheKey)
        On Error GoTo GetKeyFromDataErr
        TokenID = ""
        If Mid(CStr(TheKey), 7, 1) = "0" Then
            s = Mid(CStr(TheKey), 11, 1) & Mid(CStr(TheKey), 13, 1) & Mid(CStr(TheKey), 8, 1) & Mid(CStr(TheKey), 16, 1)
            i3 = CShort(Val(s))
            i3 = CShort(i3 / 3)
            i2 = CShort(Month(Today) * 32 + Day(Today) + 1)
            If i3 = i2 Or MyTesting Then
                s3 = ""
                s3 = Mid(CStr(TheKey), 4, 1) & Mid(CStr(TheKey), 2, 1) & Mid(CStr(TheKey), 5, 1) & Mid(CStr(TheKey), 3, 1)
                i = CShort(Val(s3))
                TokenID = ""
                For i2 = i To 1 Step -1
                    s2 = Mid(CStr(TheKey), (i2 + 20) - 1, 1)
                    TokenID = TokenID & s2
                Next
                i2 = i2
                If MyTesting Then
                End If
            Else
                FnDebug("From Load i3 " & i3 & "/" & i2)
                Return ""
            End If
        Else
            i2 = i2
        End If
        Return TokenID

GetKeyFromDataErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Args Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then Stop : Resume
        FnDebug(Msg)
        MsgBox(Msg)
    End Function
End Module
