<?xml version="1.0" encoding="UTF-8"?>
<!-- FUNCTION=O: GetOrders replies (gathered under OrderReports, namespace removed) to tab-separated text, a row per order transaction.
     ConvertToText loads it as XMLPath\eBayGetSellingManagerSoldListingsRequest.xslt, so put it in the XMLPATH folder of the orders run only. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text"/>
  <xsl:template match="/">
    <xsl:text>OrderID&#x9;OrderStatus&#x9;CreatedTime&#x9;PaidTime&#x9;ShippedTime&#x9;BuyerUserID&#x9;BuyerEmail&#x9;ItemID&#x9;SKU&#x9;Title&#x9;TransactionID&#x9;QuantityPurchased&#x9;TransactionPrice&#x9;Subtotal&#x9;Total&#x9;ShippingService&#x9;ShippingServiceCost&#x9;ShippingAddress-Name&#x9;ShippingAddress-Street1&#x9;ShippingAddress-Street2&#x9;ShippingAddress-CityName&#x9;ShippingAddress-StateOrProvince&#x9;ShippingAddress-Country&#x9;ShippingAddress-PostalCode&#xD;&#xA;</xsl:text>
    <xsl:for-each select="//OrderArray/Order/TransactionArray/Transaction">
      <xsl:value-of select="../../OrderID"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../OrderStatus"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../CreatedTime"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../PaidTime"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippedTime"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../BuyerUserID"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="Buyer/Email"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="Item/ItemID"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="Item/SKU"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="Item/Title"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="TransactionID"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="QuantityPurchased"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="TransactionPrice"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../Subtotal"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../Total"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingServiceSelected/ShippingService"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingServiceSelected/ShippingServiceCost"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/Name"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/Street1"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/Street2"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/CityName"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/StateOrProvince"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/Country"/><xsl:text>&#x9;</xsl:text>
      <xsl:value-of select="../../ShippingAddress/PostalCode"/><xsl:text>&#xD;&#xA;</xsl:text>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
