''' <summary>
''' Holds XML request bodies for eBay Trading API calls and XSLT text that turns sold-listing
''' records into tab-separated rows, all kept as string constants. Callers fill a template by
''' replacing its %name% placeholders with values, using the matching KW constants as search keys.
''' The shipment, carrier and version fragments appear word for word inside the CompleteSale
''' template, so a caller can swap a whole element before filling placeholders. The three Public
''' fields (eBayPerPage, FiltersAR, ebFilter) are the only values here that can change at run time,
''' and every part of the program shares them.
''' </summary>
Module Constants
    Private Const xx As String = ""

    ' If use without adding subclass levels may fail
    Public Const GetSellingManagerSoldListingsRequestXSLTCon As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
            "<xsl:template match=""/"">" & _
            "<xsl:text>TransactionID&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxPercent&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxState&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxIncludedInSthipping&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxAmount&#x9;</xsl:text>" & _
            "<xsl:text>SaleRecordID&#x9;</xsl:text>" & _
            "<xsl:text>CreationTime&#x9;</xsl:text>" & _
            "<xsl:text>ItemID&#x9;</xsl:text>" & _
            "<xsl:text>QuantitySold&#x9;</xsl:text>" & _
            "<xsl:text>ItemPrice&#x9;</xsl:text>" & _
            "<xsl:text>SubtotalAmount&#x9;</xsl:text>" & _
            "<xsl:text>ItemTitle&#x9;</xsl:text>" & _
            "<xsl:text>CustomLabel&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Name&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Street1&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Street2&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-CityName&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-StateOrProvince&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Country&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-PostalCode&#x9;</xsl:text>" & _
            "<xsl:text>ShippingService&#x9;</xsl:text>" & _
            "<xsl:text>ShippingServiceCost&#x9;</xsl:text>" & _
            "<xsl:text>TotalAmount&#x9;</xsl:text>" & _
            "<xsl:text>AdjustmentAmount&#x9;</xsl:text>" & _
            "<xsl:text>CheckoutStatus&#x9;</xsl:text>" & _
            "<xsl:text>PaymentMethodUsed&#x9;</xsl:text>" & _
            "<xsl:text>PaymentHoldStatus&#x9;</xsl:text>" & _
            "<xsl:text>ShippedTime&#x9;</xsl:text>" & _
            "<xsl:text>PaidTime&#x9;</xsl:text>" & _
            "<xsl:text>SoldDate&#x9;</xsl:text>" & _
            "<xsl:text>EmailsSent&#x9;</xsl:text>" & _
            "<xsl:text>BuyerID&#x9;</xsl:text>" & _
            "<xsl:text>BuyerEmail</xsl:text>" & _
            "<xsl:text>&#xD;&#xA;</xsl:text>" & _
            "<xsl:for-each select=""//LorveTorRecord/SellingManagerSoldTransaction"">" & _
                "<xsl:value-of select=""TransactionID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxPercent""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxState""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxIncludedInSthipping""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SaleRecordID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ItemID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""QuantitySold""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/SellingManagerSoldTransaction/ItemPrice""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/SubtotalAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ItemTitle""/><xsl:text>&#x9;</xsl:text>" & _
                 "<xsl:value-of select=""CustomLabel""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Name""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Street1""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Street2""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/CityName""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/StateOrProvince""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Country""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/PostalCode""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingDetails/ShippingServiceOptions/ShippingService""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingDetails/ShippingServiceOptions/ShippingServiceCost""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/TotalAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/AdjustmentAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/CheckoutStatus""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaymentMethodUsed""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaymentHoldStatus""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/ShippedTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaidTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/EmailsSent""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/BuyerID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/BuyerEmail""/>" & _
                "<xsl:text>&#xD;&#xA;</xsl:text>" & _
                "</xsl:for-each>" & _
                "</xsl:template></xsl:stylesheet>"
    ''' <summary>
    ''' Holds the first half of the sold-listings stylesheet: the XML declaration, the opened
    ''' stylesheet and template, and the header row of 33 tab-separated column names ending in CR
    ''' LF. It has no closing tags, so it only becomes a full stylesheet when the Lines text is
    ''' appended. Header &amp; Lines gives exactly the same string as
    ''' GetSellingManagerSoldListingsRequestXSLTCon. Being Private, it is reachable only from code
    ''' inside this module.
    ''' </summary>
    Private Const GetSellingManagerSoldListingsRequestXSLTHeaderCon As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
            "<xsl:template match=""/"">" & _
            "<xsl:text>TransactionID&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxPercent&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxState&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxIncludedInSthipping&#x9;</xsl:text>" & _
            "<xsl:text>SalesTaxAmount&#x9;</xsl:text>" & _
            "<xsl:text>SaleRecordID&#x9;</xsl:text>" & _
            "<xsl:text>CreationTime&#x9;</xsl:text>" & _
            "<xsl:text>ItemID&#x9;</xsl:text>" & _
            "<xsl:text>QuantitySold&#x9;</xsl:text>" & _
            "<xsl:text>ItemPrice&#x9;</xsl:text>" & _
            "<xsl:text>SubtotalAmount&#x9;</xsl:text>" & _
            "<xsl:text>ItemTitle&#x9;</xsl:text>" & _
            "<xsl:text>CustomLabel&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Name&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Street1&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Street2&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-CityName&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-StateOrProvince&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-Country&#x9;</xsl:text>" & _
            "<xsl:text>ShippingAddress-PostalCode&#x9;</xsl:text>" & _
            "<xsl:text>ShippingService&#x9;</xsl:text>" & _
            "<xsl:text>ShippingServiceCost&#x9;</xsl:text>" & _
            "<xsl:text>TotalAmount&#x9;</xsl:text>" & _
            "<xsl:text>AdjustmentAmount&#x9;</xsl:text>" & _
            "<xsl:text>CheckoutStatus&#x9;</xsl:text>" & _
            "<xsl:text>PaymentMethodUsed&#x9;</xsl:text>" & _
            "<xsl:text>PaymentHoldStatus&#x9;</xsl:text>" & _
            "<xsl:text>ShippedTime&#x9;</xsl:text>" & _
            "<xsl:text>PaidTime&#x9;</xsl:text>" & _
            "<xsl:text>SoldDate&#x9;</xsl:text>" & _
            "<xsl:text>EmailsSent&#x9;</xsl:text>" & _
            "<xsl:text>BuyerID&#x9;</xsl:text>" & _
            "<xsl:text>BuyerEmail</xsl:text>" & _
            "<xsl:text>&#xD;&#xA;</xsl:text>"
    ''' <summary>
    ''' Holds the second half of the stylesheet: it emits one row for each
    ''' SellingManagerSoldTransaction directly under any LorveTorRecord element. Transaction fields
    ''' are read relative to the transaction, and order fields through ../SellingManagerSoldOrder,
    ''' so the order must be a sibling inside the same record. A tab follows every field except the
    ''' last, even when the field is missing. An absent node yields empty text, so a row missing
    ''' Street2 still has 33 cells and stays aligned with the header. ItemPrice is taken from a path
    ''' under the order, and in XSLT 1.0 value-of returns only the first matching node in document
    ''' order. CreationTime fills both the CreationTime and the SoldDate columns.
    ''' </summary>
    Private Const GetSellingManagerSoldListingsRequestXSLTLinesCon As String = _
                "<xsl:for-each select=""//LorveTorRecord/SellingManagerSoldTransaction"">" & _
                "<xsl:value-of select=""TransactionID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxPercent""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxState""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxIncludedInSthipping""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SalesTaxAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SaleRecordID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ItemID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""QuantitySold""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/SellingManagerSoldTransaction/ItemPrice""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/SubtotalAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ItemTitle""/><xsl:text>&#x9;</xsl:text>" & _
                 "<xsl:value-of select=""CustomLabel""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Name""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Street1""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Street2""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/CityName""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/StateOrProvince""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/Country""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingAddress/PostalCode""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingDetails/ShippingServiceOptions/ShippingService""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/ShippingDetails/ShippingServiceOptions/ShippingServiceCost""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/TotalAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/AdjustmentAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/CheckoutStatus""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaymentMethodUsed""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaymentHoldStatus""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/ShippedTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/OrderStatus/PaidTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/EmailsSent""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/BuyerID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldOrder/BuyerEmail""/>" & _
                "<xsl:text>&#xD;&#xA;</xsl:text>" & _
                "</xsl:for-each>" & _
                "</xsl:template></xsl:stylesheet>"
    ''' <summary>
    ''' Holds another row body for the same header. Here the loop runs once for each
    ''' SellingManagerSoldOrder anywhere in the input rather than once for each transaction. Item
    ''' fields come from the order's child SellingManagerSoldTransaction, while the tax, record and
    ''' label fields come from ../SellingManagerSoldTransaction, which is a sibling of the order. It
    ''' closes the template and stylesheet, so it only works when placed after the header text. Its
    ''' 33 values line up with the 33 header names, and CreationTime again fills both date columns.
    ''' </summary>
    Private Const GetSellingManagerSoldListingsRequestXSLTLinesConOld As String = _
                "<xsl:for-each select=""//SellingManagerSoldOrder"">" & _
                "<xsl:value-of select=""../SellingManagerSoldTransaction/TransactionID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldTransaction/SalesTaxPercent""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldTransaction/SalesTaxState""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldTransaction/SalesTaxIncludedInSthipping""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldTransaction/SalesTaxAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../SellingManagerSoldTransaction/SaleRecordID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SellingManagerSoldTransaction/ItemID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SellingManagerSoldTransaction/QuantitySold""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SellingManagerSoldTransaction/ItemPrice""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SellingManagerSoldTransaction/SubtotalAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""SellingManagerSoldTransaction/ItemTitle""/><xsl:text>&#x9;</xsl:text>" & _
                 "<xsl:value-of select=""../SellingManagerSoldTransaction/CustomLabel""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/Name""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/Street1""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/Street2""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/CityName""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/StateOrProvince""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/Country""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingAddress/PostalCode""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingDetails/ShippingServiceOptions/ShippingService""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""ShippingDetails/ShippingServiceOptions/ShippingServiceCost""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""TotalAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""AdjustmentAmount""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""OrderStatus/CheckoutStatus""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""OrderStatus/PaymentMethodUsed""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""OrderStatus/PaymentHoldStatus""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""OrderStatus/ShippedTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""OrderStatus/PaidTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""../CreationTime""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""EmailsSent""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""BuyerID""/><xsl:text>&#x9;</xsl:text>" & _
                "<xsl:value-of select=""BuyerEmail""/>" & _
                "<xsl:text>&#xD;&#xA;</xsl:text>" & _
                "</xsl:for-each>" & _
                "</xsl:template></xsl:stylesheet>"

    ''' <summary>
    ''' The same text is written literally into the DetailLevel elements of GetItemTransCon and
    ''' ebGetTransCon, so changing this constant does not change those templates.
    ''' </summary>
    Public Const DetailLevelCodeTypeKW As String = "ReturnAll"
    ''' <summary>
    ''' Placeholder replaced by the real transaction ID. It appears in GetItemTransCon,
    ''' ebGetTransCon and eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayTransIDKW As String = "%transid%"
    ''' <summary>
    ''' Placeholder replaced by the item ID. It appears in GetItemTransCon, ebGetTransCon and
    ''' eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayItemIDKW As String = "%itemid%"
    ''' <summary>
    ''' Has the same text as eBayTokenKW, so replacing with either key fills the same %token% slot
    ''' in GetItemTransCon and eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayAuthTokenKW As String = "%token%"
    ''' <summary>
    ''' Search key for the start of a time range. Together with eBayToDateTimeKW, it is meant to be
    ''' found by plain string replacement, so the percent signs must stay in place.
    ''' </summary>
    Public Const eBayFromDateTimeKW As String = "%FromDateTime%"
    Public Const eBayToDateTimeKW As String = "%ToDateTime%"
    ''' <summary>
    ''' Numeric settings kept as strings so they can be spliced straight into XML text without
    ''' conversion.
    ''' </summary>
    Public Const eBayNoOfDaysKW As String = "4"
    ''' <summary>
    ''' Page size as constant text. It equals the EntriesPerPage value written literally in
    ''' eBayGetSellingManagerSoldListingRequestCon.
    ''' </summary>
    Public Const eBayPerPageKW As String = "200"
    ''' <summary>
    ''' Run-time copy of the page size. It starts at the same value as eBayPerPageKW, but unlike the
    ''' Const it can be reassigned, and every part of the program reading it sees the change.
    ''' </summary>
    Public eBayPerPage As String = "200"
    ''' <summary>
    ''' Page number as text. It equals the PageNumber value written literally in the sold-listings
    ''' request template.
    ''' </summary>
    Public Const eBayPageNoKW As String = "1"

    ' Get Item Transaction
    Public Const GetItemTransCon As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<GetItemTransactionsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & vbCrLf & _
        "<RequesterCredentials><eBayAuthToken>%token%</eBayAuthToken></RequesterCredentials>" & vbCrLf & _
        "<DetailLevel>ReturnAll</DetailLevel>" & vbCrLf & _
        "<ItemID>%itemid%</ItemID><TransactionID>%transid%</TransactionID>" & vbCrLf & _
        "</GetItemTransactionsRequest>"

    ''' <summary>
    ''' Lists every element that GetItemTransactions accepts, with the element's type name written
    ''' as its text. It holds none of the %name% placeholders, so replacing with the KW constants
    ''' leaves it unchanged. Being Private, only this module can read it.
    ''' </summary>
    Private Const GetItemTransConOrig As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<GetItemTransactionsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & vbCrLf & _
        "<!-- Standard Input Fields -->" & vbCrLf & _
        "<DetailLevel> DetailLevelCodeType</DetailLevel>" & vbCrLf & _
        "<!-- ... more DetailLevel nodes here ... -->" & vbCrLf & _
        "<ErrorLanguage> string</ErrorLanguage>" & vbCrLf & _
        "<MessageID> string</MessageID>" & vbCrLf & _
        "<OutputSelector> string</OutputSelector>" & vbCrLf & _
        "<!-- ... more OutputSelector nodes here ... -->" & vbCrLf & _
        "<Version> string</Version>" & vbCrLf & _
        "<WarningLevel> WarningLevelCodeType</WarningLevel>" & vbCrLf & _
        "<!-- Call-specific Input Fields -->" & vbCrLf & _
        "<IncludeContainingOrder> boolean</IncludeContainingOrder>" & vbCrLf & _
        "<IncludeFinalValueFee> boolean</IncludeFinalValueFee>" & vbCrLf & _
        "<IncludeVariations> boolean</IncludeVariations>" & vbCrLf & _
        "<ItemID> ItemIDType (string)</ItemID>" & vbCrLf & _
        "<ModTimeFrom> dateTime</ModTimeFrom>" & vbCrLf & _
        "<ModTimeTo> dateTime</ModTimeTo>" & vbCrLf & _
        "<NumberOfDays> int</NumberOfDays>" & vbCrLf & _
        "<Pagination> PaginationType " & vbCrLf & _
        "<EntriesPerPage> int</EntriesPerPage>" & vbCrLf & _
        "<PageNumber> int</PageNumber>" & vbCrLf & _
        "<Pagination>" & vbCrLf & _
        "<Platform> TransactionPlatformCodeType</Platform>" & vbCrLf & _
        "<TransactionID> string</TransactionID>" & vbCrLf & _
        "</GetItemTransactionsRequest>"

    ' For OrderTransaction
    Public Const ebGetTransCon = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
        "<GetOrderTransactionsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & _
        "<!-- Standard Input Fields -->" & _
        "<DetailLevel>ReturnAll</DetailLevel>" & _
        "<IncludeFinalValueFees>true</IncludeFinalValueFees>" & _
        "<ItemTransactionIDArray>" & _
        "<ItemTransactionID>" & _
        "<ItemID>%itemid%</ItemID>" & _
        "<TransactionID>%transid%</TransactionID>" & _
        "</ItemTransactionID>" & _
        "</ItemTransactionIDArray>" & _
        "</GetOrderTransactionsRequest>"

    ''' <summary>
    ''' Lists the elements accepted by GetOrderTransactions, with type names as text. Like the other
    ''' listing, it contains no placeholders for the KW constants to fill.
    ''' </summary>
    Public Const ebGetTransConOrig = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
        "<GetOrderTransactionsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & _
        "<!-- Standard Input Fields -->" & _
        "<DetailLevel> DetailLevelCodeType </DetailLevel>" & _
        "<!-- ... more DetailLevel nodes here ... -->" & _
        "<ErrorLanguage> string </ErrorLanguage>" & _
        "<MessageID> string </MessageID>" & _
        "<OutputSelector> string </OutputSelector>" & _
        "<!-- ... more OutputSelector nodes here ... -->" & _
        "<Version> string </Version>" & _
        "<WarningLevel> WarningLevelCodeType </WarningLevel>" & _
        "<!-- Call-specific Input Fields -->" & _
        "<IncludeFinalValueFees> boolean </IncludeFinalValueFees>" & _
        "<ItemTransactionIDArray> ItemTransactionIDArrayType " & _
        "<ItemTransactionID> ItemTransactionIDType " & _
        "<ItemID> ItemIDType (string) </ItemID>" & _
        "<SKU> SKUType (string) </SKU>" & _
        "<TransactionID> string </TransactionID>" & _
        "</ItemTransactionID>" & _
        "<!-- ... more ItemTransactionID nodes here ... -->" & _
        "</ItemTransactionIDArray>"


    ''' <summary>
    ''' Holds fixed element values rather than %name% placeholders: the token element is written
    ''' open and closed with nothing between, and the transaction and item IDs are literal.
    ''' Replacing with the KW constants therefore changes nothing; the values must be set some other
    ''' way. Its type comes from the string initializer because no As clause is given.
    ''' </summary>
    Public Const GetSellingManagerSalesRecordRequestCon = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<GetSellingManagerSaleRecordRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & vbCrLf & _
        "<RequesterCredentials>" & vbCrLf & "<eBayAuthToken></eBayAuthToken>" & vbCrLf & "</RequesterCredentials>" & vbCrLf & _
        "<TransactionID>0</TransactionID>" & vbCrLf & _
        "<ItemID>110045608412</ItemID>" & vbCrLf & _
        "</GetSellingManagerSaleRecordRequest>"

    ''' <summary>
    ''' The percent signs let this be found by plain string replacement. Replacing it with ebFilter
    ''' turns &lt;Filter&gt;%PaidShipped%&lt;/Filter&gt; into
    ''' &lt;Filter&gt;PaidShipped&lt;/Filter&gt;.
    ''' </summary>
    Public Const FilterKW As String = "%PaidShipped%"

    ''' <summary>
    ''' Built from FilterKW, so changing FilterKW also changes this tag and the Filter element
    ''' inside eBayGetSellingManagerSoldListingRequestCon.
    ''' </summary>
    Public Const FilterTagStrCon As String = "<Filter>" & FilterKW & "</Filter>"

    ''' <summary>
    ''' Declared without a size, so it is Nothing until some code assigns an array to it. Callers
    ''' must check for that before reading a length or an element.
    ''' </summary>
    Public FiltersAR() As String

    ''' <summary>
    ''' The Filter element is the only % placeholder in this template. The token, page size, page
    ''' number and sale date range are written as literal text, and those literals must be replaced
    ''' directly. EntriesPerPage and PageNumber match eBayPerPageKW and eBayPageNoKW as written.
    ''' </summary>
    Public Const eBayGetSellingManagerSoldListingRequestCon As String = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & _
        "<GetSellingManagerSoldListingsRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & _
        "<RequesterCredentials><eBayAuthToken>ABC...123</eBayAuthToken>" & "</RequesterCredentials>" & _
        "<Pagination><EntriesPerPage>200</EntriesPerPage><PageNumber>1</PageNumber>" & _
        "</Pagination>" & _
        "<Filter>" & FilterKW & "</Filter>" & _
        "<SaleDateRange><TimeFrom>2010-01-01T00:00:00.000Z</TimeFrom><TimeTo>2011-01-01T00:00:00.000Z</TimeTo></SaleDateRange>" & _
        "</GetSellingManagerSoldListingsRequest>"

    ''' <summary>
    ''' Public and changeable. It holds the filter value that goes into the FilterKW slot, so a
    ''' caller can pick a different filter at run time.
    ''' </summary>
    Public ebFilter As String = "PaidShipped"

    ''' <summary>
    ''' Contains no %name% placeholders. The token, creation time range, role and status are all
    ''' fixed text, so the KW replacements leave this request unchanged.
    ''' </summary>
    Public Const GetOrdersRequestXMLCon = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
         "<GetOrdersRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & _
         "<RequesterCredentials><eBayAuthToken>ABC...123</eBayAuthToken></RequesterCredentials>" & _
         "<CreateTimeFrom>2005-01-20T20:34:44.000Z</CreateTimeFrom>" & _
        "<CreateTimeTo>2006-02-19T20:34:44.000Z</CreateTimeTo>" & _
        "<OrderRole>Seller</OrderRole>" & _
        "<OrderStatus>Active</OrderStatus>" & _
        "</GetOrdersRequest>"

    ''' <summary>
    ''' Search key for the shipped time inside eBayShipDateCon, eBayTrackDetailsCon and
    ''' eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayShipDateKW As String = "%shipdate%"
    ''' <summary>
    ''' Search key for the tracking number inside eBayTrackNoCon, eBayTrackDetailsCon and
    ''' eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayTrackingNoKW As String = "%trackno%"
    ''' <summary>
    ''' Has the same text as eBayAuthTokenKW, so both keys match the same placeholder.
    ''' </summary>
    Public Const eBayTokenKW As String = "%token%"
    ''' <summary>
    ''' Search key for the carrier name inside eBayShipCarrierCon, eBayTrackDetailsCon and
    ''' eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayShipCarrierKW As String = "%shipcarrier%"

    ''' <summary>
    ''' Appears word for word in eBayCompleteSaleCon and eBayTrackDetailsCon, so replacing it with
    ''' eBayShipCarrierMTCon swaps the carrier element for one with no text. The swap must happen
    ''' before %shipcarrier% is filled; otherwise this string no longer matches.
    ''' </summary>
    Public Const eBayShipCarrierCon As String = "<ShippingCarrierUsed>%shipcarrier%</ShippingCarrierUsed>"
    ''' <summary>
    ''' Same element as eBayShipCarrierCon but with nothing between the tags; used as the
    ''' replacement text for that fragment.
    ''' </summary>
    Public Const eBayShipCarrierMTCon As String = "<ShippingCarrierUsed></ShippingCarrierUsed>"
    ''' <summary>
    ''' Appears word for word inside the Shipment block of eBayCompleteSaleCon, so it is only found
    ''' while %trackno% is still unfilled.
    ''' </summary>
    Public Const eBayTrackNoCon As String = "<ShipmentTrackingNumber>%trackno%</ShipmentTrackingNumber>"
    ''' <summary>
    ''' Matches the ShippedTime element in eBayCompleteSaleCon only before %shipdate% has been
    ''' replaced.
    ''' </summary>
    Public Const eBayShipDateCon As String = "<ShippedTime>%shipdate%</ShippedTime>"

    ''' <summary>
    ''' Is exactly the Shipment block inside eBayCompleteSaleCon. Replacing it with
    ''' eBayTrackDetailsMTCon removes the tracking number, carrier and ShippedTime in one step,
    ''' which in turn drops three placeholders from the request. Like the smaller fragments, this
    ''' swap has to run before any of its placeholders are filled.
    ''' </summary>
    Public Const eBayTrackDetailsCon As String = _
    "<Shipment><ShipmentTrackingDetails><ShipmentTrackingNumber>%trackno%</ShipmentTrackingNumber><ShippingCarrierUsed>%shipcarrier%</ShippingCarrierUsed></ShipmentTrackingDetails><ShippedTime>%shipdate%</ShippedTime></Shipment>"
    ''' <summary>
    ''' Keeps the Shipment and ShipmentTrackingDetails elements but leaves them empty, with no
    ''' ShippedTime element.
    ''' </summary>
    Public Const eBayTrackDetailsMTCon As String = _
    "<Shipment><ShipmentTrackingDetails></ShipmentTrackingDetails></Shipment>"

    ''' <summary>
    ''' Search key for the version number. It is found only in eBayVerCon and eBayCompleteSaleCon.
    ''' </summary>
    Public Const eBayVerKW As String = "%ebver%"
    ''' <summary>
    ''' Appears word for word in eBayCompleteSaleCon, so it can be swapped for eBayVerBlankCon
    ''' before %ebver% is filled.
    ''' </summary>
    Public Const eBayVerCon As String = "<Version>%ebver%</Version>"
    ''' <summary>
    ''' Same Version element with no text, used as the replacement for eBayVerCon.
    ''' </summary>
    Public Const eBayVerBlankCon As String = "<Version></Version>"

    ''' <summary>
    ''' Carries seven placeholders: %token%, %ebver%, %itemid%, %trackno%, %shipcarrier%, %shipdate%
    ''' and %transid%. Shipped is fixed to true. A CR LF follows the token element, so any fragment
    ''' searched for across that point must include it. Run the whole-element swaps (tracking,
    ''' carrier, version) first, then the placeholder replacements.
    ''' </summary>
    Public Const eBayCompleteSaleCon As String = _
    "<?xml version=""1.0"" encoding=""utf-8""?><CompleteSaleRequest xmlns=""urn:ebay:apis:eBLBaseComponents"">" & _
    "<RequesterCredentials>" & _
    "<eBayAuthToken>%token%</eBayAuthToken>" & vbCrLf & _
    "</RequesterCredentials>" & _
    "<Version>%ebver%</Version>" & _
    "<ItemID>%itemid%</ItemID>" & _
    "<Shipment><ShipmentTrackingDetails><ShipmentTrackingNumber>%trackno%</ShipmentTrackingNumber><ShippingCarrierUsed>%shipcarrier%</ShippingCarrierUsed></ShipmentTrackingDetails><ShippedTime>%shipdate%</ShippedTime></Shipment>" & _
    "<Shipped>true</Shipped>" & _
    "<TransactionID>%transid%</TransactionID></CompleteSaleRequest>"

End Module
