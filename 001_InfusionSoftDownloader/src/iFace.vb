' Declares the four remote calls the program makes through an XML-RPC proxy, each taking the API
' key as its first argument; the query returns an array of field structs, one per matching record,
' and the contact load returns a single struct.
Imports CookComputing.XmlRpc

''' <summary>The program's XML-RPC proxy interface: each member is sent as its API method.</summary>
Public Interface iFace
    Inherits IXmlRpcProxy

    <XmlRpcMethod("DataService.query")>
    Function Query(key As String, table As String, limit As Integer, page As Integer, queryData As XmlRpcStruct, selectedFields As String()) As Object()

    <XmlRpcMethod("ContactService.load")>
    Function ContactLoad(key As String, id As Integer, selectedFields As String()) As XmlRpcStruct

    <XmlRpcMethod("InvoiceService.setInvoiceSyncStatus")>
    Function SetInvoiceSyncStatus(key As String, id As Integer, syncStatus As Boolean) As Boolean

    <XmlRpcMethod("InvoiceService.setPaymentSyncStatus")>
    Function SetPaymentSyncStatus(key As String, id As Integer, syncStatus As Boolean) As Boolean

End Interface
