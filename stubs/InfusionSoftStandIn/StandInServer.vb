' Stand-in for the Infusionsoft XML-RPC API server (a hosted CRM/billing service that can't be had here).
' Listens on 127.0.0.1 only and serves DataService.query, ContactService.load and
' InvoiceService.setInvoiceSyncStatus / setPaymentSyncStatus from the tables of a data file read at start
' (StandInData.txt: "Key<TAB>key", then per table "Table<TAB>name", a header line of field names, a line
' per record, a blank line). A wrong key gets a fault holding "[InvalidKey]"; the sync flags set are kept
' in the tables and in SyncLog.
' Start: mono InfusionSoftStandIn.exe [dataFile] [port]   (default StandInData.txt beside the exe, 18001)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports CookComputing.XmlRpc

Public Class StandInServer
    Public Const DefaultPort As Integer = 18001
    Public Key As String = ""
    Public ReadOnly Tables As New Dictionary(Of String, List(Of XmlRpcStruct))(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly SyncLog As New List(Of String)
    Private ReadOnly Listener As New HttpListener

    Public Shared Sub Main(args As String())
        Dim DataFile As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInData.txt"))
        Dim Server As New StandInServer(DataFile, If(args.Length > 1, CInt(args(1)), DefaultPort))
        Console.WriteLine("Stand-in XML-RPC server on " & Server.Url & " (Ctrl+C to stop)")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return Listener.Prefixes.First() & "api/xmlrpc"
        End Get
    End Property

    Public Sub New(dataFile As String, Optional port As Integer = DefaultPort)
        Load(dataFile)
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Listener.Start()
        Dim Worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Load(dataFile As String)
        Dim Rows As List(Of XmlRpcStruct) = Nothing
        Dim Header As String() = Nothing
        For Each Line In File.ReadAllLines(dataFile)
            Dim Cells = Line.Split(ControlChars.Tab)
            If Line.Trim() = "" OrElse Line.StartsWith("#") Then
                Rows = Nothing
            ElseIf Rows Is Nothing AndAlso Cells(0) = "Key" Then
                Key = Cells(1)
            ElseIf Rows Is Nothing AndAlso Cells(0) = "Table" Then
                Rows = New List(Of XmlRpcStruct) : Header = Nothing
                Tables(Cells(1)) = Rows
            ElseIf Header Is Nothing Then
                Header = Cells
            Else
                Dim Row As New XmlRpcStruct
                For I = 0 To Math.Min(Cells.Length, Header.Length) - 1
                    If Cells(I) <> "" Then Row(Header(I)) = TypedValue(Cells(I))
                Next
                Rows.Add(Row)
            End If
        Next
    End Sub

    Private Shared Function TypedValue(text As String) As Object
        If Regex.IsMatch(text, "^-?\d{1,9}$") Then Return Integer.Parse(text, CultureInfo.InvariantCulture)
        If Regex.IsMatch(text, "^-?\d+\.\d+$") Then Return Double.Parse(text, CultureInfo.InvariantCulture)
        If Regex.IsMatch(text, "^\d{8}T\d\d:\d\d:\d\d$") Then Return Date.ParseExact(text, "yyyyMMdd\THH:mm:ss", CultureInfo.InvariantCulture)
        Return text
    End Function

    Private Sub Serve()
        Do While Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim Reply As String
            Try
                Dim Args As Object() = Nothing
                Dim Body As String = New StreamReader(Context.Request.InputStream, Encoding.UTF8).ReadToEnd()
                Dim Method As String = XmlRpcSerializer.ReadCall(Body, Args)
                SyncLock Tables
                    Reply = XmlRpcSerializer.WriteResponse(Answer(Method, Args))
                End SyncLock
            Catch ex As XmlRpcFaultException
                Reply = XmlRpcSerializer.WriteFault(ex.FaultCode, ex.FaultString)
            Catch ex As Exception
                Reply = XmlRpcSerializer.WriteFault(0, "[DatabaseError]" & ex.Message)
            End Try
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Reply)
            Context.Response.ContentType = "text/xml"
            Context.Response.ContentLength64 = Bytes.Length
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Loop
    End Sub

    Private Function Answer(method As String, args As Object()) As Object
        If CStr(args(0)) <> Key Then Throw New XmlRpcFaultException(2, "[InvalidKey]Invalid Key")
        Select Case method
            Case "DataService.query"
                ' No upper bound is put on limit here, while the hosted API returns at most 1000
                ' records for one query page.
                Dim Found = Table(args(1)).Where(Function(Row) Matches(Row, args(4))).Skip(CInt(args(3)) * CInt(args(2))).Take(CInt(args(2)))
                Return Found.Select(Function(Row) Pick(Row, args(5))).ToArray()
            Case "ContactService.load"
                Return Pick(Record("Contact", args(1)), args(2))
            Case "InvoiceService.setInvoiceSyncStatus", "InvoiceService.setPaymentSyncStatus"
                Dim Name As String = If(method.EndsWith("InvoiceSyncStatus"), "Invoice", "Payment")
                Record(Name, args(1))("Synced") = If(CBool(args(2)), 1, 0)
                SyncLog.Add(Name & " " & args(1) & " " & CBool(args(2)))
                Console.WriteLine("Sync flag set: " & SyncLog.Last())
                Return True
        End Select
        Throw New XmlRpcFaultException(0, "No such method " & method)
    End Function

    Private Function Table(name As String) As List(Of XmlRpcStruct)
        If Not Tables.ContainsKey(name) Then Throw New XmlRpcFaultException(0, "[DatabaseError]No table " & name)
        Return Tables(name)
    End Function

    Private Function Record(tableName As String, id As Object) As XmlRpcStruct
        Dim Found = Table(tableName).FirstOrDefault(Function(Row) AsText(Row("Id")) = AsText(id))
        If Found Is Nothing Then Throw New XmlRpcFaultException(0, "[RecordNotFound]Record was not found")
        Return Found
    End Function

    ''' <summary>Each query field must match: a string with % as a wildcard, any other value as equal.</summary>
    Private Shared Function Matches(row As XmlRpcStruct, query As XmlRpcStruct) As Boolean
        For Each Field As String In query.Keys
            Dim Wanted As String = AsText(query(Field))
            Dim Pattern As String = "^" & Regex.Escape(Wanted).Replace("%", ".*") & "$"
            If Not Regex.IsMatch(AsText(row(Field)), Pattern, RegexOptions.IgnoreCase) Then Return False
        Next
        Return True
    End Function

    Private Shared Function AsText(value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Pick(row As XmlRpcStruct, fields As Object()) As XmlRpcStruct
        Dim Result As New XmlRpcStruct
        For Each Field As String In fields
            If row.ContainsKey(Field) Then Result(Field) = row(Field)
        Next
        Return Result
    End Function
End Class
