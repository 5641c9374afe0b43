' XML templates for an Amazon order-fulfillment feed: an envelope with header, message type and
' one message, plus an item fragment holding an order item ID and quantity. The elements are left
' empty for callers to fill.
Option Strict Off
Option Explicit On

Module Constants
Public Const ShippingFeedItemCon As String = "<Item>" & _
"<MerchantOrderItemID></MerchantOrderItemID>" & _
"<Quantity></Quantity>" & _
"</Item>"

Public Const ShippingFeedCon As String = "<?xml version=""1.0""?>" & _
"<AmazonEnvelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:noNamespaceSchemaLocation=""amzn-envelope.xsd"">" & _
"<Header><DocumentVersion>1.01</DocumentVersion>" & _
"<MerchantIdentifier></MerchantIdentifier></Header>" & _
"<MessageType>OrderFulfillment</MessageType><Message><MessageID>1</MessageID>" & _
"<OrderFulfillment><AmazonOrderID></AmazonOrderID>" & _
"<FulfillmentDate></FulfillmentDate><FulfillmentData>" & _
"</FulfillmentData></OrderFulfillment></Message></AmazonEnvelope> "
End Module
