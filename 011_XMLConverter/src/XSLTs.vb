Option Explicit On

Imports System.Xml
Imports Microsoft.VisualBasic


''' <summary>
''' Holds every stylesheet as a compile-time string constant, plus a name array and a parallel list
''' of stylesheet texts that XSLTGetIt searches. The two public fields XSLTNamesAR and l stay
''' Nothing until XSLTHouseKeeper runs, so that function must be called before any lookup. Every
''' stylesheet has the same shape: literal xsl:text header cells come first, then one xsl:for-each
''' over the line elements. Its body writes order-level values through ../../ paths and line-level
''' values through bare child names, so each order value repeats on every line of that order.
''' </summary>
Module XSLTs

    ''' <summary>
    ''' Short alias for a carriage return plus line feed, used to break the eMonsho and FreshBooks
    ''' stylesheet source into readable lines. Between XSLT instructions these breaks form
    ''' whitespace-only text nodes, which an XSLT processor strips from the stylesheet, so they
    ''' never reach the output. Only the &amp;#xD;&amp;#xA; written inside an xsl:text element ends
    ''' a row. Adding or removing x anywhere between tags therefore changes the stylesheet source
    ''' but not the produced text.
    ''' </summary>
    Private Const x As String = vbCrLf
    ''' <summary>
    ''' Assembles the complete eMonsho stylesheet from eight private pieces, which VB allows to be
    ''' referenced before they are declared. Order matters. The header piece opens xsl:stylesheet,
    ''' xsl:template and the xsl:for-each, and only the end piece closes them, so a piece moved
    ''' outside that span leaves the XML unbalanced and the stylesheet fails to load. Inside the
    ''' loop, cells are written in this order: payment, contact, order, product, addresses, phones.
    ''' That is the same order as the header blocks.
    ''' </summary>
    Public Const eMonshoXSLTCon As String = _
    eMonshoXSLTHdrCon & _
    eMonshoXSLTPayCon & _
    eMonshoXSLTEntityCon & _
    eMonshoXSLTOrderCon & _
    eMonshoXSLTItemsCon & _
    eMonshoXSLTAddrCon & _
    eMonshoXSLTPhoneEmailCon & _
    eMonshoXSLTEndCon

    ''' <summary>
    ''' Header piece. It writes the XML declaration, opens the stylesheet and root template, and
    ''' emits every column name followed by a tab. It ends the header row with a carriage return and
    ''' line feed, then opens the loop over //OrderDetails/products/Product that the later pieces
    ''' fill. Because the header text sits before the loop, it is written once even when no Product
    ''' element exists; the output is then the header row alone. Header names are labels only: data
    ''' cells come from the paths in the later pieces, so renaming a label never changes which value
    ''' is written beneath it.
    ''' </summary>
    Private Const eMonshoXSLTHdrCon As String = _
    "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
    "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
    "<xsl:template match=""/""> " & x & _
    "<xsl:text>paymentMethodTypeID&#x9;</xsl:text>" & x & _
    "<xsl:text>PaymentAmount&#x9;</xsl:text>" & x & _
    "<xsl:text>paymentStatusID&#x9;</xsl:text>" & x & _
    "<xsl:text>paymentTransactionNumber&#x9;</xsl:text>" & x & _
    "<xsl:text>paymentAuthoCode&#x9;</xsl:text>" & x & _
    "<xsl:text>paymentDate&#x9;</xsl:text>" & x & _
    x & _
    "<xsl:text>fullName&#x9;</xsl:text>" & x & _
    "<xsl:text>firstName&#x9;</xsl:text>" & x & _
    "<xsl:text>lastName&#x9;</xsl:text>" & x & _
    "<xsl:text>deleted&#x9;</xsl:text>" & x & _
    "<xsl:text>username&#x9;</xsl:text>" & x & _
    "<xsl:text>customerType&#x9;</xsl:text>" & x & _
    "<xsl:text>industryType&#x9;</xsl:text>" & x & _
    "<xsl:text>leadSourceType&#x9;</xsl:text>" & x & _
    "<xsl:text>ratingType&#x9;</xsl:text>" & x & _
    "<xsl:text>entityType&#x9;</xsl:text>" & x & _
    "<xsl:text>name_2&#x9;</xsl:text>" & x & _
    x & _
    "<xsl:text>entityId&#x9;</xsl:text>" & x & _
    "<xsl:text>orderId&#x9;</xsl:text>" & x & _
    "<xsl:text>orderName&#x9;</xsl:text>" & x & _
    "<xsl:text>workflowId&#x9;</xsl:text>" & x & _
    "<xsl:text>statusTypeId&#x9;</xsl:text>" & x & _
    "<xsl:text>countryCode&#x9;</xsl:text>" & x & _
    "<xsl:text>orderType&#x9;</xsl:text>" & x & _
    "<xsl:text>invoiceNumber&#x9;</xsl:text>" & x & _
    "<xsl:text>invoiceDate&#x9;</xsl:text>" & x & _
    "<xsl:text>userID_AssignedTo&#x9;</xsl:text>" & x & _
    "<xsl:text>shippingAmount&#x9;</xsl:text>" & x & _
    "<xsl:text>shippingTaxRate&#x9;</xsl:text>" & x & _
    "<xsl:text>shippingAttention /&#x9;</xsl:text>" & x & _
    "<xsl:text>shippingInstructions /&#x9;</xsl:text>" & x & _
    "<xsl:text>shippingOptionId&#x9;</xsl:text>" & x & _
    "<xsl:text>discountCodeId&#x9;</xsl:text>" & x & _
    "<xsl:text>discountRate&#x9;</xsl:text>" & x & _
    "<xsl:text>totalOrderAmount&#x9;</xsl:text>" & x & _
    "<xsl:text>directDebitTypeId&#x9;</xsl:text>" & x & _
    "<xsl:text>directDebitDays&#x9;</xsl:text>" & x & _
    "<xsl:text>isRecur&#x9;</xsl:text>" & x & _
    "<xsl:text>nextInvoiceDate&#x9;</xsl:text>" & x & _
    "<xsl:text>endRecurDate&#x9;</xsl:text>" & x & _
    "<xsl:text>cycleTypeID&#x9;</xsl:text>" & x & _
    "<xsl:text>createDate&#x9;</xsl:text>" & x & _
    "<xsl:text>lastUpdateDate&#x9;</xsl:text>" & x & _
    "<xsl:text>deleted&#x9;</xsl:text>" & x & _
    "<xsl:text>productId&#x9;</xsl:text>" & x & _
    "<xsl:text>productCode&#x9;</xsl:text>" & x & _
    "<xsl:text>productDescription&#x9;</xsl:text>" & x & _
    "<xsl:text>units&#x9;</xsl:text>" & x & _
    "<xsl:text>unitPrice&#x9;</xsl:text>" & x & _
    "<xsl:text>unitTaxRate&#x9;</xsl:text>" & x & _
    "<xsl:text>totalProductPrice&#x9;</xsl:text>" & x & _
    "<xsl:text>productName&#x9;</xsl:text>" & x & _
    "<xsl:text>addressTypeID&#x9;</xsl:text>" & x & _
    "<xsl:text>addressLine1&#x9;</xsl:text>" & x & _
    "<xsl:text>addressLine2&#x9;</xsl:text>" & x & _
    "<xsl:text>City&#x9;</xsl:text>" & x & _
    "<xsl:text>zipcode&#x9;</xsl:text>" & x & _
    "<xsl:text>state&#x9;</xsl:text>" & x & _
    "<xsl:text>countryCode&#x9;</xsl:text>" & x & _
    "<xsl:text>addressTypeID_2&#x9;</xsl:text>" & x & _
    "<xsl:text>addressLine1_2&#x9;</xsl:text>" & x & _
    "<xsl:text>addressLine2_2&#x9;</xsl:text>" & x & _
    "<xsl:text>City_2&#x9;</xsl:text>" & x & _
    "<xsl:text>zipcode_2&#x9;</xsl:text>" & x & _
    "<xsl:text>state_2&#x9;</xsl:text>" & x & _
    "<xsl:text>countryCode_2&#x9;</xsl:text>" & x & _
    "<xsl:text>phoneNoTypeID_1&#x9;</xsl:text>" & x & _
    "<xsl:text>phoneNo_1&#x9;</xsl:text>" & _
    "<xsl:text>phoneNoTypeID_2&#x9;</xsl:text>" & x & _
    "<xsl:text>phoneNo_2&#x9;</xsl:text>" & _
    "<xsl:text>&#xD;&#xA;</xsl:text>" & x & _
    "<xsl:for-each select=""//OrderDetails/products/Product"">" & x

    ''' <summary>
    ''' Payment cells. The context node is one Product, so ../../ climbs from products to
    ''' OrderDetails and reads its payments/Payment children. Under XSLT 1.0, xsl:value-of on a path
    ''' matching several nodes returns only the first in document order. An order with two Payment
    ''' elements therefore shows the first payment's values on every product row. A missing element
    ''' yields an empty string, and the tab after it still keeps the column count.
    ''' </summary>
    Private Const eMonshoXSLTPayCon As String = _
    "<xsl:value-of select=""../../payments/Payment/paymentMethodTypeID""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../payments/Payment/amount""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../payments/Payment/paymentStatusID""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../payments/Payment/transactionNumber""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../payments/Payment/transactionAuthCode""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../payments/Payment/paymentDate""/><xsl:text>&#x9;</xsl:text>" & x

    ''' <summary>
    ''' Contact cells, read from the Contact_RetrieveByEntityIDResult element that sits beside
    ''' products under the same OrderDetails. The last two cells reach into
    ''' relationships/Relationship and, like the payment cells, take only the first Relationship
    ''' when there are several. The trailing bare x adds nothing to the output, because
    ''' whitespace-only text between instructions is stripped.
    ''' </summary>
    Private Const eMonshoXSLTEntityCon As String = _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/fullName""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/firstName""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/lastName""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/deleted""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/username""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/customerType""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/industryType""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/leadSourceType""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/ratingType""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/relationships/Relationship/entityType""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../Contact_RetrieveByEntityIDResult/relationships/Relationship/name""/><xsl:text>&#x9;</xsl:text>" & x & _
    x

    ''' <summary>
    ''' Order-level cells, each read from a direct child of OrderDetails via ../../, so every
    ''' product row of one order repeats the same 27 values. Element names in XPath are
    ''' case-sensitive: orderId and orderid are different elements. A source file that spells a name
    ''' with other casing therefore produces an empty cell rather than an error.
    ''' </summary>
    Private Const eMonshoXSLTOrderCon As String = _
    "<xsl:value-of select=""../../entityId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../orderId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../orderName""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../workflowId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../statusTypeId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../countryCode""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../orderType""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../invoiceNumber""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../invoiceDate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../userID_AssignedTo""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../shippingAmount""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../shippingTaxRate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../shippingAttention""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../shippingInstructions""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../shippingOptionId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../discountCodeId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../discountRate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../totalOrderAmount""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../directDebitTypeId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../directDebitDays""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../isRecur""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../nextInvoiceDate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../endRecurDate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../cycleTypeID""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../createDate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../lastUpdateDate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""../../deleted""/><xsl:text>&#x9;</xsl:text>" & x

    ''' <summary>
    ''' Product cells, read with bare names relative to the current Product. These are the only
    ''' eMonsho cells that change from row to row within one order. For example, an OrderDetails
    ''' with three Product elements produces three rows. Their payment, contact and order cells are
    ''' identical, while their eight product cells differ.
    ''' </summary>
    Private Const eMonshoXSLTItemsCon As String = _
    "<xsl:value-of select=""productId""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""productCode""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""productDescription""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""units""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""unitPrice""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""unitTaxRate""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""totalProductPrice""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""productName""/><xsl:text>&#x9;</xsl:text>" & x

    ''' <summary>
    ''' Address cells use a nested xsl:for-each over OrderDetails/addresses/Address in document
    ''' order. Each of the first two Address elements adds seven cells to the current row, and empty
    ''' cells stand in for a missing one, so there are always fourteen, which is the number of address labels in the header. Inside the inner
    ''' loop the context node becomes the Address, so names such as city are read from it and not
    ''' from the Product.
    ''' </summary>
    Private Const eMonshoXSLTAddrCon As String = _
    "<xsl:for-each select=""../../addresses/Address[not(position() > 2)]"">" & x & _
    "<xsl:value-of select=""addressTypeID""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""addressLine1""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""addressLine2""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""city""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""zipcode""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""state""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""countryCode""/><xsl:text>&#x9;</xsl:text>" & x & _
    "</xsl:for-each>" & x & _
    "<xsl:if test=""count(../../addresses/Address) &lt; 2""><xsl:text>&#x9;&#x9;&#x9;&#x9;&#x9;&#x9;&#x9;</xsl:text></xsl:if>" & x & _
    "<xsl:if test=""count(../../addresses/Address) = 0""><xsl:text>&#x9;&#x9;&#x9;&#x9;&#x9;&#x9;&#x9;</xsl:text></xsl:if>" & x

    ''' <summary>
    ''' Phone cells work the same way. Each PhoneNo under the contact's phoneNos adds two cells to
    ''' the current row, type and then number. None are written when the contact has no phone
    ''' entries. The header names two type-and-number pairs, four cells in all.
    ''' </summary>
    Private Const eMonshoXSLTPhoneEmailCon As String = _
    "<xsl:for-each select=""../../Contact_RetrieveByEntityIDResult/phoneNos/PhoneNo"">" & x & _
    "<xsl:value-of select=""phoneNoTypeID""/><xsl:text>&#x9;</xsl:text>" & x & _
    "<xsl:value-of select=""phoneNo""/><xsl:text>&#x9;</xsl:text>" & x & _
    "</xsl:for-each>" & x
    ''' <summary>
    ''' Ends the current product row with a carriage return and line feed. It then closes the inner
    ''' loop, template and stylesheet that the header piece opened. Every row ends in a tab followed
    ''' by the line break: the tab comes from the last phone cell, or from the last address cell
    ''' when no phone cell was written.
    ''' </summary>
    Private Const eMonshoXSLTEndCon As String = _
    "<xsl:text>&#xD;&#xA;</xsl:text>" & x & _
    "</xsl:for-each>" & _
    "</xsl:template>" & _
    "</xsl:stylesheet>"

    ''' <summary>
    ''' Invoice stylesheet held as one constant. Its loop selects //response/invoice/lines/line, so
    ''' the context node is a line. From there ../../ reaches the invoice that owns it, and bare
    ''' names such as unit_cost read the line's own children. Invoice-level cells repeat on each
    ''' line of the same invoice, and an invoice with no line elements contributes no row. Its
    ''' declaration names ISO-8859-1, whereas the others name UTF-8.
    ''' </summary>
    Public Const FreshBooksAPIXSLTCon As String = "" & _
       "<?xml version=""1.0"" encoding=""ISO-8859-1"" ?>" & x & _
    "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & x & _
    "<xsl:template match=""/""> " & vbCrLf & _
    "<xsl:text>invoice_id&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>number&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>client_id&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>contacts&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>contact&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>contact_id&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>recurring_id&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>organization&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>first_name&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>last_name&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>p_street1&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>p_street2&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>p_city&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>p_state&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>p_country&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>p_code&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>po_number&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>status&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>amount&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>amount_outstanding&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>paid&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>date&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>notes&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>terms&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>discount&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>links&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>client_view&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>view&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>edit&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>return_uri&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>updated&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>currency_code&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>language&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>vat_name&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>vat_number&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>folder&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>staff_id&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>line_id&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>name&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>description&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>unit_cost&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>quantity&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>amount&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>tax1_name&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>tax2_name&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>tax1_percent&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>tax2_percent&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>compound_tax&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>type&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>&#xD;&#xA;</xsl:text>" & x & _
    "<xsl:for-each select=""//response/invoice/lines/line"">" & vbCrLf & _
    "<xsl:value-of select=""../../invoice_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../client_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../contacts""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../contacts/contact""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../contact_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../recurring_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../organization""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../first_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../last_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../p_street1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../p_street2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../p_city""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../p_state""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../p_country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../p_code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../po_number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../amount_outstanding""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../paid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../date""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../notes""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../terms""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../discount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../links""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../client_view""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../view""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../edit""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../return_uri""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../updated""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../currency_code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../language""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../vat_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../vat_number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../folder""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""../../staff_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""line_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""description""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""unit_cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""quantity""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""tax1_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""tax2_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""tax1_percent""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""tax2_percent""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""compound_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:value-of select=""type""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
    "<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf & _
    "</xsl:for-each>" & vbCrLf & _
    "</xsl:template>" & vbCrLf & _
    "</xsl:stylesheet>"


''' <summary>
''' First of eight pieces joined into ShopifyXSLT; only the joined value is placed in the lookup
''' list. This piece opens the stylesheet and root template and writes the order-level header names.
''' The pieces after it continue the same header row, because no line break is written until the
''' closing characters in ShopifyXSLT4. Hyphenated names such as created-at are legal XML element
''' names and are copied into the header text unchanged.
''' </summary>
Const ShopifyXSLT1 As String = _
"<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
"<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
"<xsl:template match=""/"">" & _
"<xsl:text>number&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>name&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>created-at&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>total-discounts&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>cancel-reason&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>updated-at&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>total-price&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>taxes-included&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>total-tax&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>cancelled-at&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>id&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>total-line-items-price&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>note&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>gateway&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>fulfillment-status&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>financial-status&#x9;</xsl:text>" & vbCrLf

''' <summary>
''' Header names for the shipping-address block, prefixed with Ship so they stay distinct from the
''' billing names in the next piece. ShopifyXSLT6 reads the matching values from
''' ../../shipping-address in the same sequence: company, city, address1, zip, address2, country,
''' phone, last-name, province, first-name, name, country-code, province-code.
''' </summary>
Const ShopifyXSLT2 As String = _
"<xsl:text>Shipcompany&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipcity&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipaddress1&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipzip&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipaddress2&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipcountry&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipphone&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shiplast-name&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipprovince&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipfirst-name&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipname&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipcountry-code&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Shipprovince-code&#x9;</xsl:text>" & vbCrLf

''' <summary>
''' Billing header names with a Bill prefix, followed by the payment, shipping-line and customer
''' names. ShopifyXSLT7 writes the matching values in this same sequence. A label inserted here
''' needs a value inserted at the same position there, or every later column shifts by one.
''' </summary>
Const ShopifyXSLT3 As String = _
"<xsl:text>Billcompany&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billcity&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billaddress1&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billzip&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billaddress2&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billcountry&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billphone&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billlast-name&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billprovince&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billfirst-name&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billname&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billcountry-code&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>Billprovince-code&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>credit-card-number&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>credit-card-company&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>ShippingPrice&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>ShippingCode&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>ShippingTitle&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>customerID&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>email&#x9;</xsl:text>" & vbCrLf

''' <summary>
''' Line-item header names. The last xsl:text both writes the final name with its tab and ends the
''' header row with a carriage return and line feed. This piece therefore finishes the header and
''' must stay directly before ShopifyXSLT5, which opens the loop.
''' </summary>
Const ShopifyXSLT4 As String = _
"<xsl:text>price&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>product-id&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>title&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>quantity&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>requires-shipping&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>id&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>grams&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>sku&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>fulfillment-status&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>variant-title&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>vendor&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>fulfillment-service&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>variant-id&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>name&#x9;&#xD;&#xA;</xsl:text>" & vbCrLf

''' <summary>
''' Opens the loop over //orders/order/line-items/line-item and writes the order-level cells. From a
''' line-item, ../../ climbs through line-items to the order. An order with four line items
''' therefore gives four rows, all repeating its number, totals and statuses. The leading // matches
''' orders at any depth, so orders need not be the document element.
''' </summary>
Const ShopifyXSLT5 As String = _
"<xsl:for-each select=""//orders/order/line-items/line-item"">" & vbCrLf & _
"<xsl:value-of select=""../../number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../created-at""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../total-discounts""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../cancel-reason""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../updated-at""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../total-price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../taxes-included""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../total-tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../cancelled-at""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../total-line-items-price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../note""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../gateway""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../fulfillment-status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../financial-status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf

''' <summary>
''' Shipping-address cells, read from the order's shipping-address child. When an order has no
''' shipping-address element every path here is empty. The thirteen tabs are still written, so the
''' billing cells that follow stay in their columns.
''' </summary>
Const ShopifyXSLT6 As String = _
"<xsl:value-of select=""../../shipping-address/company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/city""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/address1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/zip""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/address2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/phone""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/last-name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/province""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/first-name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/country-code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-address/province-code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf

''' <summary>
''' Billing-address, payment, shipping-line and customer cells, all relative to the order.
''' shipping-lines may hold several shipping-line elements, but value-of returns only the first, so
''' price, code and title all come from the first shipping line. The last entry has no vbCrLf after
''' it; this has no effect on the output, because line breaks between instructions are stripped.
''' </summary>
Const ShopifyXSLT7 As String = _
"<xsl:value-of select=""../../billing-address/company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/city""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/address1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/zip""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/address2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/phone""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/last-name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/province""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/first-name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/country-code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../billing-address/province-code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../payment-details/credit-card-number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../payment-details/credit-card-company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-lines/shipping-line/price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-lines/shipping-line/code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../shipping-lines/shipping-line/title""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../customer/id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../customer/email""/><xsl:text>&#x9;</xsl:text>"

''' <summary>
''' Line-item cells read from the current line-item, then the row-ending carriage return and line
''' feed. Last come the closing tags for the loop opened in ShopifyXSLT5 and the template and
''' stylesheet opened in ShopifyXSLT1. The id read here is the line item's own id, distinct from the
''' order id that ShopifyXSLT5 reads through ../../id.
''' </summary>
Const ShopifyXSLT8 As String = _
"<xsl:value-of select=""price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""product-id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""title""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""quantity""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""requires-shipping""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""grams""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""sku""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""fulfillment-status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""variant-title""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""vendor""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""fulfillment-service""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""variant-id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf & _
"</xsl:for-each>" & _
"</xsl:template>" & _
"</xsl:stylesheet>"

    ''' <summary>
    ''' Joins the pieces in an order that must be kept. Pieces 1 to 4 write the header row, 5 opens
    ''' the loop, and 6 to 8 write the rest of each row and close every open tag. Reordering them
    ''' would put literal header text inside the loop, repeating it per line, or leave tags unclosed
    ''' so the stylesheet fails to load.
    ''' </summary>
    Public Const ShopifyXSLT As String = _
ShopifyXSLT1 & ShopifyXSLT2 & ShopifyXSLT3 & ShopifyXSLT4 & ShopifyXSLT5 & ShopifyXSLT6 & ShopifyXSLT7 & ShopifyXSLT8
    ''' <summary>
    ''' Stylesheet for order exports whose lines are //orders/order/Product_Details/item. From an
    ''' item, ../../ reaches the order, so the order, customer, billing and shipping cells repeat
    ''' for every item. The Product_ cells are read from the item itself. Most lines here are joined
    ''' with no line break, and the spaces after some closing tags are whitespace-only text as well.
    ''' The processor strips all of it, so none of this spacing shows in the output.
    ''' </summary>
    Public Const BigCommerceXSLTCon As String = _
"<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
"<xsl:stylesheet version=""1.0"" " & vbCrLf & _
"xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
"<xsl:template match=""/"">" & vbCrLf & _
"<xsl:text>Order_ID&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Customer_ID&#x9;</xsl:text>" & _
"<xsl:text>Customer_Name&#x9;</xsl:text>" & _
"<xsl:text>Customer_Email&#x9;</xsl:text>" & _
"<xsl:text>Customer_Phone&#x9;</xsl:text>" & _
"<xsl:text>Order_Date&#x9;</xsl:text>" & _
"<xsl:text>Order_Status&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Subtotal&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Tax_Total&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Cost&#x9;</xsl:text>" & _
"<xsl:text>Ship_Method&#x9;</xsl:text>" & _
"<xsl:text>Handling_Cost&#x9;</xsl:text>" & _
"<xsl:text>Order_Total&#x9;</xsl:text>" & _
"<xsl:text>Payment_Method&#x9;</xsl:text>" & _
"<xsl:text>Total_Quantity&#x9;</xsl:text>" & _
"<xsl:text>Total_Shipped&#x9;</xsl:text>" & _
"<xsl:text>Date_Shipped&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Order_Currency_Code&#x9;</xsl:text>" & _
"<xsl:text>Exchange_Rate&#x9;</xsl:text>" & _
"<xsl:text>Order_Notes&#x9;</xsl:text>" & _
"<xsl:text>Customer_Message&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Billing_First_Name&#x9;</xsl:text>" & _
"<xsl:text>Billing_Last_Name&#x9;</xsl:text>" & _
"<xsl:text>Billing_Company&#x9;</xsl:text>" & _
"<xsl:text>Billing_Street_1&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Billing_Street_2&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Billing_Suburb&#x9;</xsl:text>" & _
"<xsl:text>Billing_State&#x9;</xsl:text>" & _
"<xsl:text>Billing_Zip&#x9;</xsl:text>" & _
"<xsl:text>Billing_Country&#x9;</xsl:text>" & _
"<xsl:text>Billing_Phone&#x9;</xsl:text>" & _
"<xsl:text>Billing_Email&#x9;</xsl:text>" & _
"<xsl:text>Shipping_First_Name&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Last_Name&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Company&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Shipping_Street_1&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Street_2&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Suburb&#x9;</xsl:text>" & _
"<xsl:text>Shipping_State&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Zip&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Shipping_Country&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Shipping_Phone&#x9;</xsl:text>" & _
"<xsl:text>Shipping_Email&#x9;</xsl:text>" & _
"<xsl:text>Product_ID&#x9;</xsl:text>" & _
"<xsl:text>Product_Qty&#x9;</xsl:text>" & _
"<xsl:text>Product_SKU&#x9;</xsl:text>" & _
"<xsl:text>Product_Name&#x9;</xsl:text>  " & vbCrLf & _
"<xsl:text>Product_Weight&#x9;</xsl:text>" & _
"<xsl:text>Product_Variation_Details&#x9;</xsl:text>" & _
"<xsl:text>Product_Unit_Price&#x9;</xsl:text>" & _
"<xsl:text>Product_Total_Price&#x9;</xsl:text>" & _
"<xsl:text>&#xD;&#xA;</xsl:text>" & _
"<xsl:for-each select=""//orders/order/Product_Details/item"">" & _
"<xsl:value-of select=""../../Order_ID""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Customer_ID""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Customer_Name""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Customer_Email""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Customer_Phone""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Order_Date""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Order_Status""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Subtotal""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Tax_Total""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Shipping_Cost""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Ship_Method""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Handling_Cost""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Order_Total""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Payment_Method""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Total_Quantity""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Total_Shipped""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Date_Shipped""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Order_Currency_Code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Exchange_Rate""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Order_Notes""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Customer_Message""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Billing_First_Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Billing_Last_Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Billing_Company""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Billing_Street_1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Billing_Street_2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Billing_Suburb""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Billing_State""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Billing_Zip""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Billing_Country""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Billing_Phone""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Billing_Email""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Shipping_First_Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Shipping_Last_Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Shipping_Company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Shipping_Street_1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Shipping_Street_2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Shipping_Suburb""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Shipping_State""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Shipping_Zip""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Shipping_Country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""../../Shipping_Phone""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""../../Shipping_Email""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_ID""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_Qty""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_SKU""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_Name""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_Weight""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_Variation_Details""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
"<xsl:value-of select=""Product_Unit_Price""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:value-of select=""Product_Total_Price""/><xsl:text>&#x9;</xsl:text>" & _
"<xsl:text>&#xD;&#xA;</xsl:text>" & _
"</xsl:for-each>" & _
"</xsl:template>" & _
"</xsl:stylesheet>"

    ''' <summary>
    ''' Full stylesheet joined from the numbered pieces below. Pieces 1 to 3 write the header row, 4
    ''' opens the loop and writes the order cells, and 5 writes the product cells. Pieces 7 and 8
    ''' write the address and tax cells, and 9 ends the row and closes the tags. The pieces are
    ''' public, but only this joined value is a well-formed stylesheet, since the opening tags are
    ''' in piece 1 and the closing tags in piece 9.
    ''' </summary>
    Public Const BigCommerceAPIXSLTCon As String = _
     BigCommerceAPIXSLT1Con & _
     BigCommerceAPIXSLT2Con & _
     BigCommerceAPIXSLT3Con & _
     BigCommerceAPIXSLT4Con & _
     BigCommerceAPIXSLT5Con & _
     BigCommerceAPIXSLT6Con & _
     BigCommerceAPIXSLT7Con & _
     BigCommerceAPIXSLT8Con & _
     BigCommerceAPIXSLT9Con
    ''' <summary>
    ''' Opens the stylesheet and root template and writes the order and product header names.
    ''' Several labels appear twice, once in the order block and once in the product block:
    ''' total_ex_tax, total_inc_tax, total_tax, base_wrapping_cost and the wrapping costs. The loop
    ''' writes the order's value under the first and the item's own value under the second. Code
    ''' reading the output must therefore address these columns by position, not by label.
    ''' </summary>
    Public Const BigCommerceAPIXSLT1Con As String = _
   "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
   "<xsl:stylesheet version=""1.0"" " & vbCrLf & _
   "xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & _
   "<xsl:template match=""/"">" & vbCrLf & _
   "<xsl:text>orderid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordtoken&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordcustid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orddate&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordlastmodified&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ebay_order_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>subtotal_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>subtotal_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>subtotal_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>total_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_shipping_cost&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>shipping_cost_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>shipping_cost_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>shipping_cost_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>shipping_cost_tax_class_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_handling_cost&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>handling_cost_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>handling_cost_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>handling_cost_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>handling_cost_tax_class_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_wrapping_cost&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_tax_class_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>total_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>total_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordstatus&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordtotalqty&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordtotalshipped&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orderpaymentmethod&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orderpaymentmodule&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordpayproviderid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordpaymentstatus&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordrefundedamount&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillfirstname&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbilllastname&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillcompany&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillstreet1&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillstreet2&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillsuburb&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillstate&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillzip&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillcountry&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillcountrycode&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillcountryid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillstateid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillphone&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordbillemail&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordisdigital&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordtrackingno&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orddateshipped&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordstorecreditamount&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordgiftcertificateamount&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordinventoryupdated&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordonlygiftcerts&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordipaddress&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordgeoipcountry&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordgeoipcountrycode&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordcurrencyid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orddefaultcurrencyid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordcurrencyexchangerate&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordnotes&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordcustmessage&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordvendorid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordformsessionid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orddiscountamount&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>shipping_address_count&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>coupon_discount&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>deleted&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordstatusname&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orderprodid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodsku&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodname&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodtype&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_price&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>price_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>price_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>price_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_total&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>total_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>total_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>total_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodweight&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodqty&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>orderorderid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_cost_price&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>cost_price_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>cost_price_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>cost_price_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordoriginalprice&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodrefunded&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodrefundamount&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodreturnid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodoptions&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodvariationid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodwrapid&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodwrapname&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>base_wrapping_cost&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_ex_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_inc_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>wrapping_cost_tax&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodwrapmessage&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodqtyshipped&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodeventname&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodeventdate&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodfixedshippingcost&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>order_address_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ebay_item_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>applied_discounts&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ebay_transaction_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>product_type_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>parent_order_product_id&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>is_bundled_product&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>attributes_hash&#x9;</xsl:text>" & vbCrLf & _
   "<xsl:text>ordprodbin&#x9;</xsl:text>" & vbCrLf
    ''' <summary>
    ''' Shipping-address header names with an S prefix, plus Method and Module, continuing the same
    ''' header row. The matching values are read from order_addresses/item in
    ''' BigCommerceAPIXSLT7Con, in the same sequence.
    ''' </summary>
    Public Const BigCommerceAPIXSLT2Con As String = _
       "<xsl:text>SID&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Sfirst_name&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Slast_name&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Scompany&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Saddress_1&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Saddress_2&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Scity&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Szip&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Scountry&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Scountry_iso2&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Sstate&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Semail&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Sphone&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Method&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>Module&#x9;</xsl:text>" & vbCrLf
    ''' <summary>
    ''' Tax header names prefixed with Tax, matching the eleven values in BigCommerceAPIXSLT8Con,
    ''' then the carriage return and line feed that ends the header row. Because the header row ends
    ''' here, the loop opened in the next piece always starts after a complete header line.
    ''' </summary>
    Public Const BigCommerceAPIXSLT3Con As String = _
       "<xsl:text>TaxID&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxOrderID&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxOrder_addrID&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxRateID&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxClassID&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxName&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxClass&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxRate&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxPriority&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxPriority_amount&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>TaxLine_amount&#x9;</xsl:text>" & vbCrLf & _
       "<xsl:text>&#xD;&#xA;</xsl:text>"
    ''' <summary>
    ''' Opens the loop over //Framing/response/data/items/item. An item's parent is items and its
    ''' grandparent is data, so every ../../ path reads a child of data rather than of the item. All
    ''' rows produced from one data element therefore share these order cells. The trailing empty
    ''' string adds nothing to the value.
    ''' </summary>
    Public Const BigCommerceAPIXSLT4Con As String = _
 "<xsl:for-each select=""//Framing/response/data/items/item"">" & vbCrLf & _
 "<xsl:value-of select=""../../orderid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordtoken""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordcustid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../orddate""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordlastmodified""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ebay_order_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../subtotal_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../subtotal_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../subtotal_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../total_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../base_shipping_cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../shipping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../shipping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../shipping_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../shipping_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../base_handling_cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../handling_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../handling_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../handling_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../handling_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../base_wrapping_cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../wrapping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../wrapping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../wrapping_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../wrapping_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../total_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../total_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordstatus""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordtotalqty""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordtotalshipped""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../orderpaymentmethod""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../orderpaymentmodule""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordpayproviderid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordpaymentstatus""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordrefundedamount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillfirstname""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbilllastname""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillcompany""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillstreet1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillstreet2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillsuburb""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillstate""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillzip""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillcountry""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillcountrycode""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillcountryid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillstateid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillphone""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordbillemail""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordisdigital""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordtrackingno""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../orddateshipped""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordstorecreditamount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordgiftcertificateamount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordinventoryupdated""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordonlygiftcerts""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordipaddress""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordgeoipcountry""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordgeoipcountrycode""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordcurrencyid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../orddefaultcurrencyid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordcurrencyexchangerate""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordnotes""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordcustmessage""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordvendorid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordformsessionid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../orddiscountamount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../shipping_address_count""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../coupon_discount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../deleted""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../ordstatusname""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 ""
    ''' <summary>
    ''' Product cells, read from the current item with bare names. Names such as total_tax occur
    ''' both here and in the order piece, and only the ../../ prefix decides which element is read.
    ''' Dropping that prefix from an order path would make that column show the item's value
    ''' instead, with no error.
    ''' </summary>
    Public Const BigCommerceAPIXSLT5Con As String = _
 "<xsl:value-of select=""orderprodid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodsku""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodname""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodtype""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""base_price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""price_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""price_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""price_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""base_total""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""total_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""total_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""total_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodweight""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodqty""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""orderorderid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""base_cost_price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""cost_price_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""cost_price_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""cost_price_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordoriginalprice""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodrefunded""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodrefundamount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodreturnid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodoptions""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodvariationid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodwrapid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodwrapname""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""base_wrapping_cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""wrapping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""wrapping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""wrapping_cost_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodwrapmessage""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodqtyshipped""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodeventname""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodeventdate""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodfixedshippingcost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""order_address_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ebay_item_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""applied_discounts""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ebay_transaction_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""product_type_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""parent_order_product_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""is_bundled_product""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""attributes_hash""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""ordprodbin""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 ""
    Public Const BigCommerceAPIXSLT6Con As String = _
 ""
    ''' <summary>
    ''' Address cells, reached from data through order_addresses/item. value-of takes the first
    ''' match, so an order with two addresses shows only the first one here. A missing address block
    ''' still writes fifteen tabs, keeping the tax cells aligned.
    ''' </summary>
    Public Const BigCommerceAPIXSLT7Con As String = _
 "<xsl:value-of select=""../../order_addresses/item/id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/first_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/last_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/address_1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/address_2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/city""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/zip""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/country_iso2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/state""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/email""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/phone""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/method""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../order_addresses/item/module""/><xsl:text>&#x9;</xsl:text>" & _
 ""
    ''' <summary>
    ''' Tax cells, read from data/taxes/item; as with the addresses, only the first tax item is
    ''' shown when several exist. The last cell has no line break after it in the source. This does
    ''' not affect the output, and the next piece begins with the row terminator.
    ''' </summary>
    Public Const BigCommerceAPIXSLT8Con As String = _
 "<xsl:value-of select=""../../taxes/item/id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/order_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/order_address_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/tax_rate_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/tax_class_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/class""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/rate""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/priority""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/priority_amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf & _
 "<xsl:value-of select=""../../taxes/item/line_amount""/><xsl:text>&#x9;</xsl:text>" & _
 ""
    ''' <summary>
    ''' Ends each item's row with a carriage return and line feed. It then closes the loop opened in
    ''' BigCommerceAPIXSLT4Con and the template and stylesheet opened in BigCommerceAPIXSLT1Con.
    ''' </summary>
    Public Const BigCommerceAPIXSLT9Con As String = _
 "<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf & _
 "</xsl:for-each>" & vbCrLf & _
 "</xsl:template>" & vbCrLf & _
 "</xsl:stylesheet>"

    ''' <summary>
    ''' Stylesheet names in lookup order, filled by XSLTHouseKeeper from XSLTNamesCon. Index i here
    ''' must correspond to index i in l. XSLTGetIt relies on that pairing and on this field not
    ''' being Nothing.
    ''' </summary>
    Public XSLTNamesAR() As String

    ''' <summary>
    ''' Comma-separated names that are split into XSLTNamesAR. Position decides which stylesheet a
    ''' name returns, so the seven names must stay in the same order as the seven l.Add calls. No
    ''' name may contain a comma. If a name appeared twice, lookups would only ever reach the first
    ''' occurrence, because XSLTGetIt returns on the first match. Braces are part of a name, so
    ''' BigCommerce{API} must be passed with them; plain BigCommerce matches index 1 instead.
    ''' </summary>
    Const XSLTNamesCon As String = _
    "Shopify" & "," & _
    "BigCommerce" & "," & _
    "BigCommerce{API}" & "," & _
    "FreshBooks{API}" & "," & _
    "eMonsho" & "," & _
    "Adobe" & "," & _
    "BusinessCatalyst"


    ''' <summary>
    ''' Stylesheet texts parallel to XSLTNamesAR, where entry i belongs to name i. The field is
    ''' public and mutable. Inserting or removing an entry anywhere but at the end would make later
    ''' names return their neighbour's stylesheet.
    ''' </summary>
    Public l As Collections.Generic.List(Of String)

    ''' <summary>
    ''' Builds the name array and the stylesheet list, replacing whatever they held before. Calling
    ''' it again resets both to the same seven pairs. It must run before XSLTGetIt, which otherwise
    ''' fails on the Nothing array. As written, it always returns True and always leaves pOutReason
    ''' empty.
    ''' </summary>
    Public Function XSLTHouseKeeper(Optional ByRef pOutReason As String = "") As Boolean

        pOutReason = ""

        ' Splitting on the comma gives seven entries, indices 0 to 6. Names are not trimmed, so a
        ' space placed beside a comma in XSLTNamesCon would become part of a name and stop it
        ' matching.
        XSLTNamesAR = Split(XSLTNamesCon, ",")

        ' A fresh list on every call, so a repeated call does not append a second set of seven
        ' entries after the first. Appending would leave indices 0 to 6 unchanged, but l would
        ' keep growing.
        l = New System.Collections.Generic.List(Of String)()

        ' Index 0, paired with the first name in XSLTNamesCon. The adds that follow keep the same
        ' order, ending at index 6.
        l.Add(ShopifyXSLT)
        l.Add(BigCommerceXSLTCon)
        ' Index 2 holds the joined API stylesheet, not one of its public pieces. Adding a single
        ' piece here would return a fragment that is not valid XML.
        l.Add(BigCommerceAPIXSLTCon)
        l.Add(FreshBooksAPIXSLTCon)
        ' Indices 4, 5 and 6 all receive eMonshoXSLTCon. The last three names in XSLTNamesCon
        ' therefore return identical stylesheet text.
        l.Add(eMonshoXSLTCon)
        l.Add(eMonshoXSLTCon)
        l.Add(eMonshoXSLTCon)

        Return True

    End Function

    ''' <summary>
    ''' Returns the stylesheet paired with pXSLTName, or an empty string when no name matches. Both
    ''' sides are upper-cased, so shopify and SHOPIFY find the same entry. Example: bigcommerce{api}
    ''' becomes BIGCOMMERCE{API}. Index 0 (SHOPIFY) and index 1 (BIGCOMMERCE) differ from it, index
    ''' 2 matches, and l.Item(2), BigCommerceAPIXSLTCon, is returned. A Nothing argument throws on
    ''' ToUpper. A call made before XSLTHouseKeeper fails because XSLTNamesAR is still Nothing.
    ''' </summary>
    Public Function XSLTGetIt(ByVal pXSLTName As String) As String
        ' Int16 comfortably covers the index range, which is 0 to 6 after XSLTHouseKeeper.
        Dim l_i As Int16 = 0
        ' Upper-cased once, outside the loop; each stored name is upper-cased at comparison time.
        ' The match is whole-string equality, not a prefix or substring test.
        Dim l_XSLTNameU As String = pXSLTName.ToUpper
        ' Walks every index of the name array. l must have at least as many entries; that holds
        ' while both are filled together by XSLTHouseKeeper.
        For l_i = 0 To UBound(XSLTNamesAR)
            If l_XSLTNameU = XSLTNamesAR(l_i).ToUpper Then
                ' The matching index is reused on the parallel list, so the result depends only on
                ' position, not on any name stored with the stylesheet.
                Return l.Item(l_i)
            End If
        Next
        ' Reached only when no name matched. An empty pXSLTName also ends here, since no stored
        ' name is empty.
        Return ""
    End Function

End Module
