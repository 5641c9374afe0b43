' Stand-in for the XML-RPC client library CookComputing.XmlRpc, which no package registry serves.
' It holds only the members the programs call: XmlRpcStruct, IXmlRpcProxy, the method attribute,
' XmlRpcFaultException and XmlRpcProxyGen.Create, whose proxy really sends each call as an XML-RPC
' methodCall over HTTP and parses the methodResponse or fault.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml

Namespace CookComputing.XmlRpc

    Public Class XmlRpcStruct
        Inherits Hashtable
    End Class

    ''' <summary>
    ''' Only Url and ResponseHeaders are declared here, while the library's proxy interface also
    ''' carries settings such as Timeout and Credentials.
    ''' </summary>
    Public Interface IXmlRpcProxy
        Property Url As String
        ReadOnly Property ResponseHeaders As WebHeaderCollection
    End Interface

    <AttributeUsage(AttributeTargets.Method)>
    Public Class XmlRpcMethodAttribute
        Inherits Attribute
        Public ReadOnly Method As String
        Public Sub New(method As String)
            Me.Method = method
        End Sub
    End Class

    ' A fault reply; Message holds the server's fault string. Serializable: the remoting proxy passes it on.
    <Serializable>
    Public Class XmlRpcFaultException
        Inherits Exception
        Public Sub New(faultCode As Integer, faultString As String)
            MyBase.New(faultString)
            HResult = faultCode
        End Sub
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub
        Public ReadOnly Property FaultCode As Integer
            Get
                Return HResult
            End Get
        End Property
        Public ReadOnly Property FaultString As String
            Get
                Return Message
            End Get
        End Property
    End Class

    Public Class XmlRpcProxyGen
        Public Shared Function Create(itf As Type) As Object
            Return New XmlRpcClientProxy(itf).GetTransparentProxy()
        End Function
    End Class

    Friend Class XmlRpcClientProxy
        Inherits RealProxy

        Private Url As String
        Private ResponseHeaders As New WebHeaderCollection

        Public Sub New(itf As Type)
            MyBase.New(itf)
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim CallMsg As IMethodCallMessage = msg
            Dim Method As MethodInfo = CallMsg.MethodBase
            Dim Result As Object
            Try
                Select Case Method.Name
                    Case "get_Url" : Result = Url
                    Case "set_Url" : Url = CallMsg.Args(0) : Result = Nothing
                    Case "get_ResponseHeaders" : Result = ResponseHeaders
                    Case Else
                        Dim MethodAttr As XmlRpcMethodAttribute = Attribute.GetCustomAttribute(Method, GetType(XmlRpcMethodAttribute))
                        Result = CallServer(If(MethodAttr Is Nothing, Method.Name, MethodAttr.Method), CallMsg.Args)
                End Select
            Catch ex As Exception
                Return New ReturnMessage(ex, CallMsg)
            End Try
            Return New ReturnMessage(Result, Nothing, 0, CallMsg.LogicalCallContext, CallMsg)
        End Function

        Private Function CallServer(methodName As String, args As Object()) As Object
            ' Url must be set through the proxy before the first call: unlike the library, this
            ' proxy reads no URL attribute from the interface, and an unset Url makes
            ' WebRequest.Create throw.
            Dim Request As HttpWebRequest = WebRequest.Create(Url)
            Request.Method = "POST"
            Request.ContentType = "text/xml"
            Dim Body As Byte() = Encoding.UTF8.GetBytes(XmlRpcSerializer.WriteCall(methodName, args))
            Request.ContentLength = Body.Length
            Using ReqStream As Stream = Request.GetRequestStream()
                ReqStream.Write(Body, 0, Body.Length)
            End Using
            Using Response As HttpWebResponse = Request.GetResponse()
                ResponseHeaders = Response.Headers
                Using Reader As New StreamReader(Response.GetResponseStream(), Encoding.UTF8)
                    Return XmlRpcSerializer.ReadResponse(Reader.ReadToEnd())
                End Using
            End Using
        End Function
    End Class

    ''' <summary>XML-RPC encoding of calls, responses and values (also used by the stand-in server).</summary>
    Friend Module XmlRpcSerializer
        Private Const DateFormat As String = "yyyyMMdd\THH:mm:ss"

        Public Function WriteCall(methodName As String, args As Object()) As String
            Dim Sb As New StringBuilder("<?xml version=""1.0""?><methodCall><methodName>")
            Sb.Append(SecurityElement(methodName)).Append("</methodName><params>")
            For Each Arg In args
                Sb.Append("<param>") : WriteValue(Sb, Arg) : Sb.Append("</param>")
            Next
            Return Sb.Append("</params></methodCall>").ToString()
        End Function

        Public Function WriteResponse(value As Object) As String
            Dim Sb As New StringBuilder("<?xml version=""1.0""?><methodResponse><params><param>")
            WriteValue(Sb, value)
            Return Sb.Append("</param></params></methodResponse>").ToString()
        End Function

        Public Function WriteFault(code As Integer, text As String) As String
            Dim Fault As New XmlRpcStruct From {{"faultCode", code}, {"faultString", text}}
            Dim Sb As New StringBuilder("<?xml version=""1.0""?><methodResponse><fault>")
            WriteValue(Sb, Fault)
            Return Sb.Append("</fault></methodResponse>").ToString()
        End Function

        Private Function SecurityElement(s As String) As String
            Return System.Security.SecurityElement.Escape(s)
        End Function

        Public Sub WriteValue(sb As StringBuilder, value As Object)
            sb.Append("<value>")
            Select Case True
                Case value Is Nothing : sb.Append("<nil/>")
                Case TypeOf value Is String : sb.Append("<string>").Append(SecurityElement(value)).Append("</string>")
                Case TypeOf value Is Boolean : sb.Append("<boolean>").Append(If(value, "1", "0")).Append("</boolean>")
                Case TypeOf value Is Integer, TypeOf value Is Short, TypeOf value Is Byte
                    sb.Append("<int>").Append(CInt(value).ToString(CultureInfo.InvariantCulture)).Append("</int>")
                Case TypeOf value Is Long : sb.Append("<i8>").Append(CLng(value).ToString(CultureInfo.InvariantCulture)).Append("</i8>")
                Case TypeOf value Is Double, TypeOf value Is Single, TypeOf value Is Decimal
                    sb.Append("<double>").Append(CDbl(value).ToString("R", CultureInfo.InvariantCulture)).Append("</double>")
                Case TypeOf value Is Date
                    sb.Append("<dateTime.iso8601>").Append(CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)).Append("</dateTime.iso8601>")
                Case TypeOf value Is IDictionary
                    sb.Append("<struct>")
                    For Each Entry As DictionaryEntry In CType(value, IDictionary)
                        sb.Append("<member><name>").Append(SecurityElement(CStr(Entry.Key))).Append("</name>")
                        WriteValue(sb, Entry.Value)
                        sb.Append("</member>")
                    Next
                    sb.Append("</struct>")
                Case TypeOf value Is IEnumerable
                    sb.Append("<array><data>")
                    For Each Item In CType(value, IEnumerable)
                        WriteValue(sb, Item)
                    Next
                    sb.Append("</data></array>")
                ' A value of any other type is sent as its ToString text, where the library
                ' rejects a type it cannot map to XML-RPC.
                Case Else : sb.Append("<string>").Append(SecurityElement(value.ToString())).Append("</string>")
            End Select
            sb.Append("</value>")
        End Sub

        ''' <summary>Parses a methodCall: returns the method name and fills args.</summary>
        Public Function ReadCall(xml As String, ByRef args As Object()) As String
            Dim Doc As New XmlDocument
            Doc.LoadXml(xml)
            Dim Params As XmlNodeList = Doc.SelectNodes("/methodCall/params/param/value")
            ReDim args(Params.Count - 1)
            For I = 0 To Params.Count - 1
                args(I) = ReadValue(Params(I))
            Next
            Return Doc.SelectSingleNode("/methodCall/methodName").InnerText.Trim()
        End Function

        Public Function ReadResponse(xml As String) As Object
            Dim Doc As New XmlDocument
            Doc.LoadXml(xml)
            Dim FaultNode As XmlNode = Doc.SelectSingleNode("/methodResponse/fault/value")
            If FaultNode IsNot Nothing Then
                Dim Fault As XmlRpcStruct = ReadValue(FaultNode)
                Throw New XmlRpcFaultException(CInt(Fault("faultCode")), CStr(Fault("faultString")))
            End If
            Return ReadValue(Doc.SelectSingleNode("/methodResponse/params/param/value"))
        End Function

        Public Function ReadValue(valueNode As XmlNode) As Object
            Dim TypeNode As XmlElement = Nothing
            For Each Child As XmlNode In valueNode.ChildNodes
                If TypeOf Child Is XmlElement Then TypeNode = Child : Exit For
            Next
            If TypeNode Is Nothing Then Return valueNode.InnerText
            Dim Text As String = TypeNode.InnerText
            Select Case TypeNode.Name
                Case "string" : Return Text
                Case "int", "i4" : Return Integer.Parse(Text.Trim(), CultureInfo.InvariantCulture)
                Case "i8" : Return Long.Parse(Text.Trim(), CultureInfo.InvariantCulture)
                Case "boolean" : Return Text.Trim() = "1"
                Case "double" : Return Double.Parse(Text.Trim(), CultureInfo.InvariantCulture)
                Case "dateTime.iso8601"
                    Return Date.ParseExact(Text.Trim(), {DateFormat, "yyyy-MM-dd\THH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
                Case "nil" : Return Nothing
                Case "struct"
                    Dim Struct As New XmlRpcStruct
                    For Each Member As XmlNode In TypeNode.SelectNodes("member")
                        Struct(Member.SelectSingleNode("name").InnerText) = ReadValue(Member.SelectSingleNode("value"))
                    Next
                    Return Struct
                Case "array"
                    Dim Items As XmlNodeList = TypeNode.SelectNodes("data/value")
                    Dim Values(Items.Count - 1) As Object
                    For I = 0 To Items.Count - 1
                        Values(I) = ReadValue(Items(I))
                    Next
                    Return Values
                Case Else : Throw New XmlException("Unknown XML-RPC type " & TypeNode.Name)
            End Select
        End Function
    End Module

End Namespace
