' Converts one or more XML input files into a single tab-separated text file by running an XSLT
' stylesheet over each of them. Main reads '/'-separated settings, first from the command line and
' then from an ini file in ProdPath, and passes both through SetArgs, which fills the shared path,
' file-name and flag variables. DoTheConversion then picks the stylesheet: built-in text chosen by
' XSLTName, a .xslt file in ProdPath, or an explicit XSLTFILE path. It converts each input through
' DoXSLT into its own numbered file, and finally merges those files into OutFFn or renames the
' single one to that name. DoXSLT cleans the raw XML text, writes the stylesheet to a scratch
' file, and transforms through TextOutWriter so that text reaches the output unescaped. Results
' are reported as status lines made of a number, a comma and a message, and the run is finished by
' CloseEnd.
Option Explicit On

Imports System.Xml.Xsl
Imports System.Xml
Imports System.Text
Imports System.IO
Imports Microsoft.VisualBasic

''' <summary>
''' State flows through module-level and project-wide variables rather than through parameters:
''' SetArgs writes them, and DoTheConversion and DoXSLT read them. The order in which Main calls
''' these routines therefore matters. The remaining functions are string and debug-dump helpers for
''' SOAP text, counting and XML files.
''' </summary>
Module XMLConverterM

    Public Const Product As String = "AaaTeXXMLConverter"
    Public Const Program As String = "XMLConverter"

    Private InFno As Integer

    Public StatusBaseFn As String = "AaaTeXXMLConverter"
    ''' <summary>
    ''' Evaluated once, when the module is initialized, from the value StatusBaseFn has at that
    ''' moment, giving that name with '.log' appended. Later assignments to StatusBaseFn do not
    ''' update it.
    ''' </summary>
    Public StatusFn As String = StatusBaseFn & ".log"

    ''' <summary>
    ''' Set by the XSLTFILE argument. DoTheConversion uses it as the stylesheet source only when
    ''' XSLTName is blank, and it also passes it on to DoXSLT as the stylesheet file argument.
    ''' </summary>
    Public XSLTFFn As String = "" 'Quite Often the Xslt is hard coded but we still have this just in case
    'other uses (another program or object) to convert some other XML
    'The Names file lists several input files that are each converted and then combined into one output file.
    Public RemoveNonSoapNS As Boolean = True 'Some XML has a bunch of namespaces that is HUGE and can be removed

    ''' <summary>
    ''' Entry point: decides whether this is a test run, applies the command-line settings, then the
    ''' ini settings, and hands over to DoTheConversion. Command-line settings come first because
    ''' the ini path is built from ProdPath, which those settings supply. Ini settings are applied
    ''' afterwards, so any key that SetArgs assigns outright, such as XSLTNAME or OUTFFN, ends up
    ''' with the ini's value when both sources give one.
    ''' </summary>
    Sub Main()

        Dim m As Integer
        Dim Arg As String = ""
        Dim cos As System.IO.TextReader

        ' Any runtime error in Main jumps to Err_Renamed at the end of the Sub, which either
        ' retries in test mode or writes a status line and ends the run.
        On Error GoTo Err_Renamed
        ' Test mode turns on only when the upper-cased folder path of the running executable
        ' contains one of the two fixed folder markers. In test mode every error handler in this
        ' module suspends with Stop instead of reporting, and most of them then retry the failing
        ' statement.
        If InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNT\CODE\") > 0 Or
            InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNTCODE") > 0 Then
            MyTesting = True
        End If

        ' ArgsCnt is seeded with -3 so the test below can tell whether GetArgs produced anything:
        ' SetArgs is only called when ArgsCnt comes back 0 or higher.
        ArgsCnt = -3
        Arg = GetArgs(ArgsAR, Args, ArgsCnt, False, "/") 'arguments are seperated by the "/" Not a space. Just in case some filename has a space in it
        If ArgsCnt >= 0 Then
            ' And does not short-circuit, so SetArgs always runs here. The run stops only when
            ' SetArgs returns False and ArgsCnt is above 0. With a single element, SetArgs returns
            ' False for 'No Parameters', but the program still goes on to the ini file.
            If Not SetArgs(ArgsAR, ArgsCnt) And ArgsCnt > 0 Then CloseEnd()
        End If

        ' The ini file is looked for in ProdPath, so ProdPath must already have been set from the
        ' command line (PRODPATH, or indirectly PTH or STATUSFFN) for the right file to be found.
        iniFFn = ProdPath & iniFn
        FnDebug("Main Load check ini " & iniFFn)
        ' A missing ProdPath folder is only logged here; it does not stop the run at this point.
        If My.Computer.FileSystem.DirectoryExists(ProdPath) = False Then
            FnDebug("ProdPath not found " & ProdPath)
        End If
        ' Without an ini file the run continues on the command-line settings alone, and the miss
        ' is only logged.
        If My.Computer.FileSystem.FileExists(iniFFn) Then
            'read Ini
            cos = New StreamReader(iniFFn)
            Dim theIni As String = ""
            Dim iniAR() As String = Nothing
            Dim iniCnt As Short = 0
            ' The whole ini is read and the reader closed before any parsing, so the file is not
            ' held open while SetArgs runs.
            theIni = cos.ReadToEnd
            cos.Close()
            ' Reshapes the ini into the same form as a command line. Each CRLF line break becomes
            ' a '/' separator, stray CR or LF characters become spaces, and a leading '/' is
            ' added. For example, the lines 'XSLTNAME=Shopify' and 'OUTFFN=C:\o.txt' become
            ' '/XSLTNAME=Shopify/OUTFFN=C:\o.txt/'.
            theIni = Trim("/" & Replace(Replace(Replace(theIni, vbCrLf, "/"), vbCr, " "), vbLf, " "))
            ' A file that ends in a line break leaves a trailing '/' after the step above; it is
            ' cut off so the text ends with the last setting.
            If Right(theIni, 1) = "/" Then theIni = Trim(Left(theIni, Len(theIni) - 1))
            ' A '//' comes from a blank line (two line breaks in a row) or from a '//' inside a
            ' value. It is swapped for '$$' before the split so it is not taken as two separators.
            theIni = Replace(theIni, "//", "$$")
            GetArgs(iniAR, theIni, iniCnt, False, "/") 'arguments are separated by the "/" Not a space. Just in case some input has a space in it
            theIni = Replace(theIni, "$$", "//")

            ' Ini settings pass through the same SetArgs as the command line, so the same keys,
            ' the '~'-for-space rule and the value checks all apply. Its result is not checked
            ' here.
            SetArgs(iniAR, iniCnt)
            For m = 0 To iniCnt
                FnDebug("Ini " & iniAR(m))
            Next

        Else
            FnDebug("INI FILE NOT FOUND " & iniFFn)
        End If
        ' DoTheConversion reads everything it needs from the shared settings filled above, which
        ' is why it takes no arguments. It runs even when no ini file was found.
        DoTheConversion()
        Exit Sub
' In test mode Stop suspends and Resume retries the failing statement. Otherwise the error number
' and description are written as a status line with code 24, and CloseEnd is called.
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "XML Converter Main err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("24," & Msg, OpenMode.Output, True, True, 3, True, False)
        CloseEnd()
    End Sub

    ' The rest of Main, once the launch code is checked and the arguments and the ini are read:
    ' the stylesheet, each input converted, the outputs merged or renamed, and the status.
    Friend Sub DoTheConversion()
        Dim m As Integer, n As Integer, o As Integer, p As Integer, q As Integer
        Dim Arg As String = "", S1 As String = "", S As String = ""
        Dim TheXSLT As String, InFld As String
        Dim ISAR() As String
        Dim XSLTNo As Integer, NamesNo As Integer, OutNo As Integer, InNo As Integer
        Dim NamesNdx As Short, NamesNdxMax As Short, NamesAR() As String
        ' InCnt2 counts every line read during the merge and OutCnt every line written. The two
        ' are compared after the merge to confirm that only the expected header lines were
        ' dropped.
        Dim InCnt As Integer, InCnt2 As Long = 0, OutCnt As Long

        ' Every handle variable starts at 0, so the final '> 0' checks close only handles this Sub
        ' actually opened and has not yet marked as closed.
        TheXSLT = ""
        XSLTNo = 0
        NamesNo = 0
        OutNo = 0
        InNo = 0
        OutCnt = 0

        ' Errors from here on, including a FileOpen on a stylesheet file that does not exist, land
        ' in the handler at the end of this Sub.
        On Error GoTo Err_Renamed

        ' XSLT Converting begins here

        If Not XSLTHouseKeeper(S1) Then
            ' S1 is filled by XSLTHouseKeeper and is carried into the failure status text.
            StatusWriteBadEnd("16,XSLT HouseKeeper Failed " & S1)
        Else

            FnDebug("Main XSLT Name=" & XSLTName)

            ' Stylesheet choice, in this order: XSLTName (built-in text, or ProdPath plus the name
            ' plus '.xslt'), else the XSLTFILE path, else the run ends with a status line saying
            ' neither was given.
            If XSLTName <> "" Then
                ' Default file path for a named stylesheet. The same path is checked again below,
                ' and a file that exists there replaces any built-in text for that name.
                TheFFn = ProdPath & XSLTName & ".xslt"
                FnDebug("Main - XSLTName=" & XSLTName & " file=" & TheFFn)

                TheXSLT = XSLTGetIt(XSLTName) 'if blank then not found within this program so assume there is a file
                ' Built-in stylesheets are matched by exact name, except CoreCommerce, which is
                ' matched as a prefix. Each one writes a header row of column names and then one
                ' tab-separated row per line item, repeating the order-level fields on every row.
                If TheXSLT = "" AndAlso XSLTName <> "" Then
                    If XSLTName = "Shopify" Then
                        ' Rows come from every line-item under orders/order, and '../../' climbs
                        ' from the line item to its order, so order, address, payment and customer
                        ' values repeat on each row. Each cell ends in a tab and each row in CR
                        ' LF. Whitespace-only text between xsl elements is stripped by XSLT, so
                        ' the vbCrLf pieces never reach the output. A missing element gives an
                        ' empty cell, but its tab is still written, keeping the columns aligned.
                        ' Where a path matches several nodes, such as several shipping-line
                        ' elements, xsl:value-of writes only the first.
                        TheXSLT = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" _
                            & "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" _
                            & "<xsl:template match=""/"">" _
                            & "<xsl:text>number&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>name&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>created-at&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>total-discounts&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>cancel-reason&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>updated-at&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>total-price&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>taxes-included&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>total-tax&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>cancelled-at&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>id&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>total-line-items-price&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>note&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>gateway&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>fulfillment-status&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>financial-status&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipcompany&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipcity&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipaddress1&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipzip&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipaddress2&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipcountry&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipphone&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shiplast-name&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipprovince&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipfirst-name&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipname&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipcountry-code&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Shipprovince-code&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billcompany&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billcity&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billaddress1&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billzip&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billaddress2&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billcountry&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billphone&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billlast-name&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billprovince&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billfirst-name&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billname&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billcountry-code&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>Billprovince-code&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>credit-card-number&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>credit-card-company&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>ShippingPrice&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>ShippingCode&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>ShippingTitle&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>customerID&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>email&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>price&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>product-id&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>title&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>quantity&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>requires-shipping&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>id&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>grams&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>sku&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>fulfillment-status&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>variant-title&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>vendor&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>fulfillment-service&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>variant-id&#x9;</xsl:text>" & vbCrLf _
                            & "<xsl:text>name&#x9;&#xD;&#xA;</xsl:text>" _
                            & vbCrLf & "<xsl:for-each select=""//LorveTorFrame/orders/order/line-items/line-item"">" _
                            & vbCrLf & "<xsl:value-of select=""../../number""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../created-at""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../total-discounts""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../cancel-reason""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../updated-at""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../total-price""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../taxes-included""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../total-tax""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../cancelled-at""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../id""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../total-line-items-price""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../note""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../gateway""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../fulfillment-status""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../financial-status""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/company""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/city""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/address1""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/zip""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/address2""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/country""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/phone""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/last-name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/province""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/first-name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/country-code""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-address/province-code""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/company""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/city""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/address1""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/zip""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/address2""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/country""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/phone""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/last-name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/province""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/first-name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/name""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/country-code""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../billing-address/province-code""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../payment-details/credit-card-number""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../payment-details/credit-card-company""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-lines/shipping-line/price""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-lines/shipping-line/code""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../shipping-lines/shipping-line/title""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../customer/id""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""../../customer/email""/><xsl:text>&#x9;</xsl:text>" _
                            & "<xsl:value-of select=""price""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""product-id""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""title""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""quantity""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""requires-shipping""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""id""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""grams""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""sku""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""fulfillment-status""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""variant-title""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""vendor""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""fulfillment-service""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:value-of select=""variant-id""/><xsl:text>&#x9;</xsl:text>" _
                            & vbCrLf & "<xsl:text>&#xD;&#xA;</xsl:text>" _
                            & vbCrLf & "</xsl:for-each></xsl:template></xsl:stylesheet>"
                    ElseIf XSLTName = "BigCommerceAPI" Or XSLTName = "BigCommerce{API}" Then
                        ' Rows come from each items/item under Framing/response/data, and '../../'
                        ' climbs to the data element for the order fields. Address and tax columns
                        ' read order_addresses/item and taxes/item. Because xsl:value-of uses only
                        ' the first matching node, an order with two tax lines shows just the
                        ' first tax's values on every row. Header names and value-of selects are
                        ' matched purely by position, so adding or moving a column means changing
                        ' both lists at the same index.
                        TheXSLT = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" _
                        & "<xsl:stylesheet version=""1.0"" " _
                        & vbCrLf & "xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" _
                        & "<xsl:template match=""/"">" _
                        & vbCrLf & "<xsl:text>orderid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordtoken&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordcustid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orddate&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordlastmodified&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ebay_order_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>subtotal_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>subtotal_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>subtotal_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>total_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_shipping_cost&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>shipping_cost_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>shipping_cost_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>shipping_cost_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>shipping_cost_tax_class_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_handling_cost&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>handling_cost_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>handling_cost_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>handling_cost_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>handling_cost_tax_class_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_wrapping_cost&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_tax_class_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>total_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>total_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordstatus&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordtotalqty&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordtotalshipped&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orderpaymentmethod&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orderpaymentmodule&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordpayproviderid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordpaymentstatus&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordrefundedamount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillfirstname&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbilllastname&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillcompany&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillstreet1&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillstreet2&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillsuburb&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillstate&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillzip&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillcountry&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillcountrycode&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillcountryid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillstateid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillphone&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordbillemail&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordisdigital&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordtrackingno&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orddateshipped&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordstorecreditamount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordgiftcertificateamount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordinventoryupdated&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordonlygiftcerts&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordipaddress&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordgeoipcountry&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordgeoipcountrycode&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordcurrencyid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orddefaultcurrencyid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordcurrencyexchangerate&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordnotes&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordcustmessage&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordvendorid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordformsessionid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orddiscountamount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>shipping_address_count&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>coupon_discount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>deleted&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordstatusname&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orderprodid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodsku&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodname&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodtype&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_price&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>price_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>price_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>price_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_total&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>total_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>total_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>total_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodweight&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodqty&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>orderorderid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_cost_price&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>cost_price_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>cost_price_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>cost_price_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordoriginalprice&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodrefunded&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodrefundamount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodreturnid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodoptions&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodvariationid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodwrapid&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodwrapname&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>base_wrapping_cost&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_ex_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_inc_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>wrapping_cost_tax&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodwrapmessage&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodqtyshipped&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodeventname&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodeventdate&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodfixedshippingcost&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>order_address_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ebay_item_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>applied_discounts&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ebay_transaction_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>product_type_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>parent_order_product_id&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>is_bundled_product&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>attributes_hash&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>ordprodbin&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>SID&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Sfirst_name&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Slast_name&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Scompany&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Saddress_1&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Saddress_2&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Scity&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Szip&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Scountry&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Scountry_iso2&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Sstate&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Semail&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Sphone&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Method&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>Module&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxID&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxOrderID&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxOrder_addrID&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxRateID&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxClassID&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxName&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxClass&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxRate&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxPriority&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxPriority_amount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>TaxLine_amount&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:text>&#xD;&#xA;</xsl:text>" _
                        & "<xsl:for-each select=""//Framing/response/data/items/item"">" _
                        & vbCrLf & "<xsl:value-of select=""../../orderid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordtoken""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordcustid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../orddate""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordlastmodified""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ebay_order_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../subtotal_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../subtotal_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../subtotal_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../total_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../base_shipping_cost""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../shipping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../shipping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../shipping_cost_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../shipping_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../base_handling_cost""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../handling_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../handling_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../handling_cost_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../handling_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../base_wrapping_cost""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../wrapping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../wrapping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../wrapping_cost_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../wrapping_cost_tax_class_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../total_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../total_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordstatus""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordtotalqty""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordtotalshipped""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../orderpaymentmethod""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../orderpaymentmodule""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordpayproviderid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordpaymentstatus""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordrefundedamount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillfirstname""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbilllastname""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillcompany""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillstreet1""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillstreet2""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillsuburb""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillstate""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillzip""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillcountry""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillcountrycode""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillcountryid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillstateid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillphone""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordbillemail""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordisdigital""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordtrackingno""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../orddateshipped""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordstorecreditamount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordgiftcertificateamount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordinventoryupdated""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordonlygiftcerts""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordipaddress""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordgeoipcountry""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordgeoipcountrycode""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordcurrencyid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../orddefaultcurrencyid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordcurrencyexchangerate""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordnotes""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordcustmessage""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordvendorid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordformsessionid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../orddiscountamount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../shipping_address_count""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../coupon_discount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../deleted""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../ordstatusname""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""orderprodid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodsku""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodname""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodtype""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""base_price""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""price_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""price_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""price_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""base_total""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""total_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""total_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""total_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodweight""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodqty""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""orderorderid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""base_cost_price""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""cost_price_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""cost_price_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""cost_price_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordoriginalprice""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodrefunded""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodrefundamount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodreturnid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodoptions""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodvariationid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodwrapid""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodwrapname""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""base_wrapping_cost""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""wrapping_cost_ex_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""wrapping_cost_inc_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""wrapping_cost_tax""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodwrapmessage""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodqtyshipped""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodeventname""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodeventdate""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodfixedshippingcost""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""order_address_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ebay_item_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""applied_discounts""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ebay_transaction_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""product_type_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""parent_order_product_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""is_bundled_product""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""attributes_hash""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""ordprodbin""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/first_name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/last_name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/company""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/address_1""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/address_2""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/city""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/zip""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/country""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/country_iso2""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/state""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/email""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/phone""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/method""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../order_addresses/item/module""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../taxes/item/id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/order_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/order_address_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/tax_rate_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/tax_class_id""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/class""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/rate""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/priority""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/priority_amount""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../taxes/item/line_amount""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:text>&#xD;&#xA;</xsl:text>" _
                        & vbCrLf & "</xsl:for-each>" _
                        & vbCrLf & "</xsl:template>" _
                        & vbCrLf & "</xsl:stylesheet>"

                    ElseIf XSLTName = "BigCommerce" Then

                        ' Same layout for orders/order/Product_Details/item: order fields are read
                        ' two levels up on the order element, and the Product_ fields come from
                        ' the item itself. Several header cells are followed by spaces after the
                        ' closing xsl:text tag. Those spaces sit outside xsl:text and form
                        ' whitespace-only text, so they are stripped and are not written.
                        TheXSLT = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" _
                        & "<xsl:stylesheet version=""1.0"" " _
                        & vbCrLf & "xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" _
                        & "<xsl:template match=""/"">" _
                        & vbCrLf & "<xsl:text>Order_ID&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Customer_ID&#x9;</xsl:text>" _
                        & "<xsl:text>Customer_Name&#x9;</xsl:text>" _
                        & "<xsl:text>Customer_Email&#x9;</xsl:text>" _
                        & "<xsl:text>Customer_Phone&#x9;</xsl:text>" _
                        & "<xsl:text>Order_Date&#x9;</xsl:text>" _
                        & "<xsl:text>Order_Status&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Subtotal&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Tax_Total&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Cost&#x9;</xsl:text>" _
                        & "<xsl:text>Ship_Method&#x9;</xsl:text>" _
                        & "<xsl:text>Handling_Cost&#x9;</xsl:text>" _
                        & "<xsl:text>Order_Total&#x9;</xsl:text>" _
                        & "<xsl:text>Payment_Method&#x9;</xsl:text>" _
                        & "<xsl:text>Total_Quantity&#x9;</xsl:text>" _
                        & "<xsl:text>Total_Shipped&#x9;</xsl:text>" _
                        & "<xsl:text>Date_Shipped&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Order_Currency_Code&#x9;</xsl:text>" _
                        & "<xsl:text>Exchange_Rate&#x9;</xsl:text>" _
                        & "<xsl:text>Order_Notes&#x9;</xsl:text>" _
                        & "<xsl:text>Customer_Message&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Billing_First_Name&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Last_Name&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Company&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Street_1&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Billing_Street_2&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Billing_Suburb&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_State&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Zip&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Country&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Phone&#x9;</xsl:text>" _
                        & "<xsl:text>Billing_Email&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_First_Name&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Last_Name&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Company&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Shipping_Street_1&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Street_2&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Suburb&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_State&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Zip&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Shipping_Country&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Shipping_Phone&#x9;</xsl:text>" _
                        & "<xsl:text>Shipping_Email&#x9;</xsl:text>" _
                        & "<xsl:text>Product_ID&#x9;</xsl:text>" _
                        & "<xsl:text>Product_Qty&#x9;</xsl:text>" _
                        & "<xsl:text>Product_SKU&#x9;</xsl:text>" _
                        & "<xsl:text>Product_Name&#x9;</xsl:text>  " _
                        & vbCrLf & "<xsl:text>Product_Weight&#x9;</xsl:text>" _
                        & "<xsl:text>Product_Variation_Details&#x9;</xsl:text>" _
                        & "<xsl:text>Product_Unit_Price&#x9;</xsl:text>" _
                        & "<xsl:text>Product_Total_Price&#x9;</xsl:text>" _
                        & "<xsl:text>&#xD;&#xA;</xsl:text>" _
                        & "<xsl:for-each select=""//orders/order/Product_Details/item"">" _
                        & "<xsl:value-of select=""../../Order_ID""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Customer_ID""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Customer_Name""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Customer_Email""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Customer_Phone""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Order_Date""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Order_Status""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Subtotal""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Tax_Total""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Shipping_Cost""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Ship_Method""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Handling_Cost""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Order_Total""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Payment_Method""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Total_Quantity""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Total_Shipped""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Date_Shipped""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Order_Currency_Code""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Exchange_Rate""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Order_Notes""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Customer_Message""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Billing_First_Name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Billing_Last_Name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Billing_Company""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Billing_Street_1""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Billing_Street_2""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Billing_Suburb""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Billing_State""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Billing_Zip""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Billing_Country""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Billing_Phone""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Billing_Email""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Shipping_First_Name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Shipping_Last_Name""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Shipping_Company""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Shipping_Street_1""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Shipping_Street_2""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Shipping_Suburb""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Shipping_State""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Shipping_Zip""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Shipping_Country""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""../../Shipping_Phone""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""../../Shipping_Email""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_ID""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_Qty""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_SKU""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_Name""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_Weight""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_Variation_Details""/><xsl:text>&#x9;</xsl:text>" _
                        & vbCrLf & "<xsl:value-of select=""Product_Unit_Price""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:value-of select=""Product_Total_Price""/><xsl:text>&#x9;</xsl:text>" _
                        & "<xsl:text>&#xD;&#xA;</xsl:text>" _
                        & "</xsl:for-each>" _
                        & "</xsl:template>" _
                        & "</xsl:stylesheet>"
                    ElseIf XSLTName = "FreshBooksAPI" Or XSLTName = "FreshBooks(API}" Then
                        ' Rows come from response/invoice/lines/line, with invoice fields taken
                        ' two levels up. The invoice and each line both have an amount element, so
                        ' 'amount' appears twice in the header: first the invoice's value, then
                        ' the line's.
                        TheXSLT = "<?xml version=""1.0"" encoding=""ISO-8859-1"" ?>" & vbCrLf _
                        & "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & vbCrLf _
                        & "<xsl:template match=""/""> " & vbCrLf _
                        & "<xsl:text>invoice_id&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>number&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>client_id&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>contacts&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>contact_id&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>recurring_id&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>organization&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>first_name&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>last_name&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>p_street1&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>p_street2&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>p_city&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>p_state&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>p_country&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>p_code&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>po_number&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>status&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>amount&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>amount_outstanding&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>paid&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>date&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>notes&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>terms&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>discount&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>links&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>client_view&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>view&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>edit&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>return_uri&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>updated&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>currency_code&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>language&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>vat_name&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>vat_number&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>folder&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>staff_id&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>line_id&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>name&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>description&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>unit_cost&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>quantity&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>amount&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>tax1_name&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>tax2_name&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>tax1_percent&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>tax2_percent&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>compound_tax&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>type&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf _
                        & "<xsl:for-each select=""//response/invoice/lines/line"">" & vbCrLf _
                        & "<xsl:value-of select=""../../invoice_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../client_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../contacts""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../contact_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../recurring_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../organization""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../first_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../last_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../p_street1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../p_street2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../p_city""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../p_state""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../p_country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../p_code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../po_number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../amount_outstanding""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../paid""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../date""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../notes""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../terms""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../discount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../links""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../client_view""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../view""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../edit""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../return_uri""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../updated""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../currency_code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../language""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../vat_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../vat_number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../folder""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""../../staff_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""line_id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""description""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""unit_cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""quantity""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""tax1_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""tax2_name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""tax1_percent""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""tax2_percent""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""compound_tax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:value-of select=""type""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                        & "<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf _
                        & "</xsl:for-each>" & vbCrLf _
                        & "</xsl:template>" & vbCrLf _
                        & "</xsl:stylesheet>"
                    ElseIf XSLTName.StartsWith("CoreCommerce") Then
                        ' Rows come from Response/List/Order/Items/Item. '../../../../' climbs
                        ' four levels to Response for Action, Status, Code and Message, and
                        ' '../../' reaches the Order. The repeating groups (CustomFields,
                        ' TrackingElements, Options, Variants) write at most five entries through
                        ' position() < 6, then pad with empty cells chosen by the group's length
                        ' attribute, so each row has five slots per group. For example, two custom
                        ' fields write 2 x 4 cells and the @length = 2 branch adds 3 x 4 tabs,
                        ' filling all 20 columns. A group without a length attribute gets no
                        ' padding. Options use three cells per slot, the other groups four.
                        TheXSLT = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & vbCrLf _
                    & "<xsl:stylesheet version=""2.0"" " & vbCrLf _
                    & "xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" & vbCrLf _
                    & "<xsl:template match=""/""> " & vbCrLf _
                    & "<!-- Version 2012-12-16 -->" & vbCrLf _
                    & "<xsl:text>Action&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Status&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Code&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Message&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Order id&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Number&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomerId&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>FirstName__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>LastName__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Address1__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Address2__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>City__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>State__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Zip__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Email__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Company__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>County__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Country__Billing&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>FirstName__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>LastName__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Address1__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Address2__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>City__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>State__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Zip__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Email__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Company__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>County__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Country__Shipping&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Phone&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Fax&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>IpAddress&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField@id1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Name1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Value1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/DisplayOn1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField@id2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Name2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Value2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/DisplayOn2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField@id3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Name3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Value3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/DisplayOn3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField@id4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Name4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Value4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/DisplayOn4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField@id5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Name5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/Value5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CustomField/DisplayOn5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TransactionId&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingService&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingMethod&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TotalWeight&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Units&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingWeight&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Units&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Number&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ExpirationUnixTimeStamp&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Day&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Month&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Year&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Hour&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Minute&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Second&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ExpirationDate&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>PaymentMethodType&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Name&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>UnixTimeStamp&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Day&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Month&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Year&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Hour&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Minute&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Second&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>StartDate&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>IssueNumber&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>RoutingNumber&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CheckNumber&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>AccountNumber&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>BankName&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>NameOnAccount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>AccountType&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Discount/Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingAndHandling/Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>GrandTotal/Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Memo&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Note&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>NoteToCustomer&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/UnixTimeStamp&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/Day&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/Month&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/Year&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/Hour&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/Minute&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/Second&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingDate/ShippingDate&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>CouponCode&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>GiftCertificateCode&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>GiftCertificateAmountPaid&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippingInstructions&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement@length&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Number1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Service1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Cost1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Method1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Number2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Service2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Cost2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Method2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Number3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Service3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Cost3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Method3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Number4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Service4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Cost4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Method4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Number5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Service5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Cost5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TrackingElements/TrackingElement/Method5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Status&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShippedAmount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Price&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Extra/PriceAmount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Weight/Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Units&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Taxable&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ProductCost&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>OptionCost&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>AddedToCartUnixTimeStamp&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Day&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Month&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Year&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Hour&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Minute&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Second&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Date&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ShipExempt&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>SubscriptionEligible&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TaxRates@length&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TaxRates/Tax/Type&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>TaxRates/Tax/Amount&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Quantity&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Sku&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Vendor@id&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Vendor&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>ProductId&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Name&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option@id1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Name1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Value1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option@id2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Name2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Value2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option@id3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Name3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Value3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option@id4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Name4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Value4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option@id5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Name5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Option/Value5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@id1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@type1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Name1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Value1&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@id2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@type2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Name2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Value2&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@id3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@type3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Name3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Value3&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@id4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@type4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Name4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Value4&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@id5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant@type5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Name5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>Variant/Value5&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf _
                    & "<xsl:for-each select=""//Response/List/Order/Items/Item"">" & vbCrLf _
                    & "<xsl:value-of select=""../../../../Action""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../../../Status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../../../Code""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../../../Message""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../@id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../CustomerId""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/FirstName""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/LastName""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/Address1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/Address2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/City""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/State""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/Zip""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/Email""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/Company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/County""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../BillingAddress/Country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/FirstName""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/LastName""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Address1""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Address2""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/City""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/State""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Zip""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Email""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Company""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/County""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Country""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Phone""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAddress/Fax""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../IpAddress""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:for-each select=""../../CustomFields/CustomField"">" & vbCrLf _
                    & "	<xsl:if test=""position() &lt; 6"">  " & vbCrLf _
                    & "		<xsl:value-of select=""@id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:value-of select=""Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:value-of select=""Value""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:value-of select=""DisplayOn""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:if> " & vbCrLf _
                    & "</xsl:for-each> <!-- CustomFields -->" & vbCrLf _
                    & "<xsl:choose>" & vbCrLf _
                    & "	<xsl:when test = ""../../CustomFields/@length = 0"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../CustomFields/@length = 1"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../CustomFields/@length = 2"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../CustomFields/@length = 3"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../CustomFields/@length= 4"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "</xsl:choose>" & vbCrLf _
                    & "<!-- CustomFields -->" & vbCrLf _
                    & "<xsl:value-of select=""../../TransactionId""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingService""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingMethod""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../TotalWeight""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Units""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingWeight""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Units""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/UnixTimeStamp""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Day""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Month""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Year""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Hour""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Minute""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Year""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Month""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Expiration/Day""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Type""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/UnixTimeStamp""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Day""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Month""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Year""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Hour""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Minute""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Year""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Month""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Day""/><xsl:text> </xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Hour""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Minute""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/Start/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/IssueNumber""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/RoutingNumber""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/CheckNumber""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/AccountNumber""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/BankName""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/NameOnAccount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Payment/AccountType""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Discount/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingAndHandling/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../GrandTotal/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Memo""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../Note""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../NoteToCustomer""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/UnixTimeStamp""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Day""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Month""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Year""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Hour""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Minute""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Year""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Month""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Day""/><xsl:text> </xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Hour""/><xsl:text>:</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Minute""/><xsl:text>:</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingDate/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../CouponCode""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../GiftCertificateCode""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../GiftCertificateAmountPaid/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../ShippingInstructions""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../TrackingElements/@length""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:for-each select=""../../TrackingElements/TrackingElement"">" & vbCrLf _
                    & "	<xsl:if test=""position() &lt; 6"">" & vbCrLf _
                    & "		<xsl:value-of select=""Number""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:value-of select=""Service""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:value-of select=""Cost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:value-of select=""Method""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:if>" & vbCrLf _
                    & "</xsl:for-each>" & vbCrLf _
                    & "<xsl:choose>" & vbCrLf _
                    & "	<xsl:when test = ""../../TrackingElements/@length = 0"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../TrackingElements/@length = 1"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../TrackingElements/@length = 2"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../TrackingElements/@length = 3"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "	<xsl:when test = ""../../TrackingElements/@length= 4"">" & vbCrLf _
                    & "		<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>" & vbCrLf _
                    & "	</xsl:when>" & vbCrLf _
                    & "</xsl:choose>" & vbCrLf _
                    & "<xsl:value-of select=""Status""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""ShippedAmount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Price""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""ExtraPrice/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Weight/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Units""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Taxable""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""ProductCost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""OptionCost""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/UnixTimeStamp""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Day""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Month""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Year""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Hour""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Minute""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Year""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Month""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Day""/><xsl:text> </xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Hour""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Minute""/><xsl:text>-</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""AddedToCart/Second""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""ShipExempt""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""SubscriptionEligible""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../TaxRates/@length""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../TaxRates/Tax/Type""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""../../TaxRates/Tax/Amount""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Quantity""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Sku""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Vendor/@id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Vendor""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""ProductId""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:value-of select=""Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "<xsl:for-each select=""Options/Option"">" & vbCrLf _
                    & "    <xsl:if test=""position() &lt; 6""> " & vbCrLf _
                    & "	<xsl:value-of select=""@id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	<xsl:value-of select=""Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	<xsl:value-of select=""Value""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "    </xsl:if>  " & vbCrLf _
                    & "</xsl:for-each>" & vbCrLf _
                    & "<xsl:if test=""Options/@length=0""> " & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Options/@length=1""> " & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Options/@length=2"">" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Options/@length=3"">" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Options/@length=4"">" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<!-- Options -->" & vbCrLf _
                    & "<xsl:for-each select=""Variants/Variant"">" & vbCrLf _
                    & "    <xsl:if test=""position() &lt; 6""> " & vbCrLf _
                    & "	<xsl:value-of select=""@id""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	<xsl:value-of select=""@type""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	<xsl:value-of select=""Name""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "	<xsl:value-of select=""Value""/><xsl:text>&#x9;</xsl:text>" & vbCrLf _
                    & "    </xsl:if> " & vbCrLf _
                    & "</xsl:for-each>  <!-- Variants -->" & vbCrLf _
                    & "<xsl:if test=""Variants/@length=0""> " & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Variants/@length=1""> " & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Variants/@length=2"">" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Variants/@length=3"">" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:if test=""Variants/@length=4"">" & vbCrLf _
                    & "	<xsl:text>&#x9;&#x9;&#x9;&#x9;</xsl:text>	" & vbCrLf _
                    & "</xsl:if>" & vbCrLf _
                    & "<xsl:text>&#xD;&#xA;</xsl:text>" & vbCrLf _
                    & "</xsl:for-each>  <!-- Response/List/Order/Items/Item -->" & vbCrLf _
                    & "</xsl:template>" & vbCrLf _
                    & "</xsl:stylesheet>"
                    End If
                    ' Still blank means no built-in text exists for this name, so the file path in
                    ' TheFFn is the only source left.
                    If TheXSLT = "" Then
                        TheFFn = ProdPath & XSLTName & ".xslt"
                        FnDebug("Name (" & XSLTName & ")  not found trying file " & TheFFn)
                    Else
                        FnDebug("Main myXSLT is blank name=" & XSLTName)
                    End If
                End If

                ' A file at TheFFn replaces built-in text whenever it exists. Blank text forces
                ' this branch even without a file; FileOpen then raises and the handler ends the
                ' run. LineInput drops line breaks, so the stylesheet's lines are joined end to
                ' end with nothing between them.
                If TheXSLT = "" OrElse My.Computer.FileSystem.FileExists(TheFFn) Then
                    FnDebug("Main - xslt file found by name in prodpath " & TheFFn)
                    XSLTNo = FreeFile()
                    FileOpen(XSLTNo, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                    TheXSLT = ""
                    Do While Not EOF(XSLTNo)
                        TheXSLT = TheXSLT & LineInput(XSLTNo)
                    Loop
                    FileClose(XSLTNo)
                    ' A negative value marks the handle as closed, so the cleanup that checks
                    ' XSLTNo > 0 does not close it a second time.
                    XSLTNo = -334
                Else
                    ' Reached only with built-in text and no file at TheFFn, so the built-in
                    ' stylesheet is kept.
                    FnDebug("Main - XSLTName=" & XSLTName & " found name file=" & TheFFn)
                    If TheXSLT = "" Then
                        Msg = "XSLT Name not found "
                        StatusWriteBadEnd("18," & Msg)
                        CloseEnd()
                    End If
                End If
            ElseIf XSLTFFn <> "" Then 'if both blank then we kill the app
                ' XSLTFFn is the XSLTFILE argument, to which SetArgs has already added '.XSLT'
                ' when the value contained no dot.
                TheFFn = XSLTFFn
                FnDebug("Main - XSLTName=" & XSLTName & " XSLT FFn=" & XSLTFFn & " file=" & TheFFn)
                If My.Computer.FileSystem.FileExists(TheFFn) Then 'they provided a filename
                    FnDebug("Main - xslt file found by file " & TheFFn)
                    XSLTNo = FreeFile()
                    FileOpen(XSLTNo, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                    TheXSLT = ""
                    Do While Not EOF(XSLTNo)
                        TheXSLT = TheXSLT & LineInput(XSLTNo)
                    Loop
                    FileClose(XSLTNo)
                    XSLTNo = -335
                Else
                    'file name not found
                    Msg = "XSLT File Name not found " & TheFFn
                    StatusWrite("24," & Msg, OpenMode.Output, True, True, 3, False, False)
                    CloseEnd()
                End If
            Else
                ' Neither XSLTNAME nor XSLTFILE was given, so there is no stylesheet to transform
                ' with.
                StatusWrite("24,no XSLT name or file provided ", OpenMode.Output, True, True, 3, True, False)
                CloseEnd()
            End If

            ' Default input list: the single FILE argument at index 0, with NamesNdxMax holding
            ' the count. A names file replaces this list entirely.
            ReDim NamesAR(0)
            NamesNdxMax = 1
            NamesAR(0) = ConvertFFn
            ' A names file switches to batch mode, with one input per listed path.
            If NamesFFn <> "" Then
                ' Reset to 0 so that it counts only the names file's entries. It ends as the
                ' number of existing files listed, one per non-blank line.
                NamesNdxMax = 0
                FnDebug("Main - doing names file " & NamesFFn)
                'Determine the number of names in the names file
                NamesNo = FreeFile()
                FileOpen(NamesNo, NamesFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                ' The array grows in blocks of 100 so that a long names file does not resize on
                ' every line.
                ReDim NamesAR(NamesNdxMax + 100)
                ' Blank lines are skipped, and every other line must be a full path to an existing
                ' file.
                Do While Not EOF(NamesNo)
                    Arg = LineInput(NamesNo)  'get a Names file name
                    If Arg <> "" Then
                        ' The array is grown before the write whenever the next index is past the
                        ' end. After the first ReDim the upper bound is 100, so the 102nd name
                        ' (index 101) triggers a resize to an upper bound of 201.
                        If NamesNdxMax > UBound(NamesAR) Then ReDim Preserve NamesAR(NamesNdxMax + 100)
                        ' One missing entry reports a bad end and calls CloseEnd; the entry is not
                        ' simply skipped.
                        If My.Computer.FileSystem.FileExists(Arg) Then
                            NamesAR(NamesNdxMax) = Arg
                            NamesNdxMax = NamesNdxMax + 1
                        Else
                            Msg = "File name in names file does not exist " & Arg
                            StatusWriteBadEnd(Msg)
                            CloseEnd()
                        End If
                    End If
                Loop
                FileClose(NamesNo)
                ' Marks the names handle as closed for the cleanup checks at the end.
                NamesNo = -3
                ' Trims the array to NamesNdxMax + 1 elements. The loop below uses only indices 0
                ' to NamesNdxMax - 1.
                ReDim Preserve NamesAR(NamesNdxMax)
            Else
                FnDebug("Main - doing names file but name is blank ")
            End If

            InFld = OutFFn
            'Each converted file gets its own name; we can not use the same name.
            ReDim ISAR(NamesNdxMax)
            FnDebug("Doing files. Count=" & NamesNdxMax)
            ' Each input is converted into its own file, named after OutFFn with '~_' and the
            ' index added to the part before the first dot. C:\out\orders.txt becomes
            ' C:\out\orders~_0.txt, orders~_1.txt and so on, and a.b.txt becomes a~_0.b.txt. An
            ' OutFFn without a backslash keeps its plain name for every index.
            For NamesNdx = 0 To NamesNdxMax - 1
                ' ConvertFFn is overwritten with each entry in turn, so after the loop it holds
                ' the last input converted.
                ConvertFFn = NamesAR(NamesNdx)
                FnDebug("Main - doing file name=" & ConvertFFn & " Ptr=" & NamesNdx)
                S = OutFFn
                sAR = Split(S, "\")
                If sAR.Length > 1 Then
                    S1 = sAR(sAR.Length - 1)
                    sAR2 = Split(S1, ".")
                    sAR2(0) = sAR2(0) & "~_" & NamesNdx
                    m = m
                    S1 = Join(sAR2, ".")
                    sAR(sAR.Length - 1) = S1
                    S = Join(sAR, "\")

                End If
                ' The per-file name is saved before DoXSLT runs, because S is also passed ByRef as
                ' the reason argument and holds the failure text if that conversion fails.
                ISAR(NamesNdx) = S
                ' A blank entry is only logged, and no converted file is produced for that index.
                If ConvertFFn <> "" Then

                    ' When TheXSLT is not blank, DoXSLT writes it to its scratch stylesheet file
                    ' and loads that file instead of XSLTFFn. A False result puts the reason, now
                    ' in S, into the bad-end status.
                    If Not DoXSLT(S, TheXSLT, , XSLTFFn, ConvertFFn, S) Then StatusWriteBadEnd("XSLT Failed " & S)

                Else
                    FnDebug("Main - doing file ConvertFFn is blank  Ptr=" & NamesNdx)
                End If
            Next
            FnDebug("Main - doing names file Done NamesNdx=" & NamesNdxMax)

            ' Several converted files are merged into OutFFn in list order. The numbered files are
            ' read but not deleted, so they stay on disk after the merge.
            If NamesNdxMax > 1 Then
                'Names were found in the names file and now we have done them all we
                'will add them all together into the orginal out file
                'The first file is copied whole; the first record of each additional file is skipped.
                m = m
                OutNo = FreeFile()
                ' OpenMode.Output creates OutFFn, or empties an existing one, before the merge
                ' writes to it.
                FileOpen(OutNo, OutFFn, OpenMode.Output)
                ' Files are read back in list order from the names saved in ISAR.
                For NamesNdx = 0 To NamesNdxMax - 1
                    InNo = FreeFile()
                    S = ISAR(NamesNdx)
                    FileOpen(InNo, S, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                    InCnt = 0
                    InCnt = 0
                    ' LineInput strips each line ending and PrintLine adds CR LF back, so merged
                    ' lines end in CR LF whatever endings the converted files used.
                    Do While Not EOF(InNo)

                        Arg = LineInput(InNo)
                        InCnt = InCnt + 1
                        InCnt2 = InCnt2 + 1
                        ' With the built-in stylesheets, the first line of every converted file is
                        ' the header row, so skipping it in later files leaves a single header at
                        ' the top of OutFFn.
                        If NamesNdx = 0 Then
                            PrintLine(OutNo, Arg)
                            OutCnt = OutCnt + 1
                        ElseIf NamesNdx > 0 Then 'we dont store the first record of any except the first file
                            If InCnt > 1 Then
                                PrintLine(OutNo, Arg)
                                OutCnt = OutCnt + 1
                            Else
                                'skip it Already have one record with some NS
                            End If
                        End If
                    Loop
                    FileClose(InNo)
                    ' Marks InNo as closed so the cleanup below does not close it again.
                    InNo = -5
                    FnDebug("File " & NamesNdxMax & " done cnt=" & InCnt & " name=" & ISAR(NamesNdx))
                    m = m
                Next
                FnDebug("End Names Ndx=" & NamesNdxMax & "Total Incnt=" & InCnt2 & " Total OutCnt=" & OutCnt)

            Else
                'Not a Name file just a XSLT file one input one output
                'so the single converted file is renamed to the output file name
                m = m

                'Get the ending of the name and dir
                sAR = Split(OutFFn, "\")
                ' Only the file-name part of OutFFn is kept, because RenameFile takes a new name
                ' rather than a path. The converted file ISAR(0) was named inside OutFFn's folder,
                ' so the renamed file ends up at OutFFn.
                S = sAR(sAR.Length - 1)
                TheFFn = OutFFn
                ' An existing OutFFn is deleted first, because RenameFile raises when the new name
                ' is already taken.
                If My.Computer.FileSystem.FileExists(TheFFn) Then
                    Kill(TheFFn)
                End If
                ' The converted file is moved, not copied, so in this single-file case no numbered
                ' file remains.
                My.Computer.FileSystem.RenameFile(ISAR(0), S)
                m = m
            End If
            If InNo > 0 Then FileClose(InNo)
            If OutNo > 0 Then FileClose(OutNo)
            FnDebug("End Names Ndx=" & NamesNdxMax & " Total Incnt=" & InCnt2 & " Total OutCnt=" & OutCnt)
            ' The expected input count is every line written plus one skipped header per file
            ' after the first. For three files of 10 lines each, InCnt2 = 30 and OutCnt = 10 + 9 +
            ' 9 = 28, so L = 28 + 3 - 1 = 30. In the single-file branch both counters stay 0, and
            ' L = 0 + 1 - 1 = 0.
            L = OutCnt + NamesNdxMax - 1
            ' A mismatch is only logged; the run still reports OK.
            If InCnt2 <> L Then
                m = m
                FnDebug("Total In CNT <> Total Out Cnt ")
            End If

            ' Success is written as a status line with code 0, followed by CloseEnd.
            StatusWrite("0, OK", OpenMode.Output, True, True, 3, False, False)
            CloseEnd()
        End If
        ' Cleanup for handles that may still be open, reached after the XSLTHouseKeeper failure
        ' branch. The '> 0' checks rely on the negative markers set after each close.
        If OutNo > 0 Then FileClose(OutNo)
        If XSLTNo > 0 Then FileClose(XSLTNo)
        If NamesNo > 0 Then FileClose(NamesNo)
        CloseEnd()
' Same handling as Main's handler: test mode suspends and retries the failing statement, otherwise
' a status line with code 24 is written and CloseEnd is called.
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "XML Converter Main err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("24," & Msg, OpenMode.Output, True, True, 3, True, False)
        CloseEnd()

    End Sub

    ''' <summary>
    ''' Transforms one XML input into pOutFFn using a stylesheet given as text (pXSLT) or as a file
    ''' (pXSLTFFn). The XML comes from the file pXMLFFn when the shared flag DoReadXMLFile is set,
    ''' and from the string pXML otherwise. Returns True only after a completed transform. On a
    ''' handled failure it returns False, usually with pOutReason holding the message, and the
    ''' output writer opened at the start is closed on every exit.
    ''' </summary>
    Public Function DoXSLT(pOutFFn As String, Optional pXSLT As String = "", Optional pXML As String = "",
        Optional pXSLTFFn As String = "", Optional pXMLFFn As String = "", Optional ByRef pOutReason As String = "") As Boolean 'Set up for converting from any file to any file

        Dim n As Boolean
        Dim i As Integer, k As Integer
        Dim ErrFFn As String
        Dim xsLt As XslCompiledTransform
        Dim xsltFFN As String
        Dim xmlDoc As XmlDocument
        Dim tempstr As String = "", tmpString As String = ""
        Dim NoUtf16 As String = ""

        xmlDoc = New XmlDocument
        ' With no resolver, the document does not fetch external resources such as DTDs while it
        ' loads.
        xmlDoc.XmlResolver = Nothing

        ' ErrFFn keeps the output path for the log lines, while TheFFn is reused below for the
        ' input, scratch and stylesheet paths in turn.
        TheFFn = pOutFFn
        ErrFFn = pOutFFn

        On Error GoTo Err_Renamed
        ' The writer creates pOutFFn at once, before any input is read, so even a failed
        ' conversion leaves an output file, possibly empty. The Err_2 exit closes it on every
        ' path.
        Dim outStream As XmlTextWriter = New TextOutWriter(ErrFFn)

        xsLt = New XslCompiledTransform
        xsltFFN = pXMLFFn
        theStatus = "Processing"
        TheFFn = pXMLFFn

        FnDebug("Do XSLT, loading XML string DoReadXMLFile=" & DoReadXMLFile)
        ' FreeFile is taken up front for the line-by-line read path below.
        i = FreeFile()
        ' DoReadXMLFile is a shared flag, not a parameter. When it is False, pXMLFFn is not read
        ' and pXML is loaded instead.
        If DoReadXMLFile Then
            FnDebug("Do XSLT, Do Read XML File " & TheFFn & " Reading Old=" & DontUseNewRead & " Replace=" & DontUseNewRead)
            ' Default read path: the whole file is read as UTF-8 in one call. Unless
            ' DontReplaceNewCtls is set, CRLF, CR, LF and tab each become a space, which keeps raw
            ' tabs and line breaks out of the cell values of the tab-separated output.
            If Not DontUseNewRead Then
                tmpString = My.Computer.FileSystem.ReadAllText(TheFFn, System.Text.Encoding.UTF8)
                If tmpString <> "" Then
                    tmpString.StartsWith("<")
                End If
                If Not DontReplaceNewCtls Then
                    tmpString = Replace(Replace(Replace(Replace(tmpString, vbCrLf, " "), vbCr, " "), vbLf, " "), vbTab, " ")
                End If
            Else
                ' Line-by-line read path: LineInput strips line endings and the lines are joined
                ' with nothing between them, so 'a' then a new line then 'b' becomes 'ab'.
                FileOpen(i, TheFFn, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

                tmpString = ""
                Do While Not EOF(i)
                    tempstr = LineInput(i)
                    tmpString = tmpString & tempstr
                Loop

                FileClose(i)
            End If
            'Carriage control should be converted with escape sequences. They get held by XML 1.0 but not 1.1
            tmpString = Replace(Replace(Replace(Replace(tmpString, "&#13;&#10;", "\n"), "&#13;", "\r"), "&#10;", "\l"), "&#9;", "\t")
            ' RemoveNonSoapNS is True by default and can be turned off with the RemoveNonSoapNS
            ' argument.
            If RemoveNonSoapNS Then
                FnDebug("Do XSLT,  Remove NonSoap NS")
                ' Searches only the first 3000 characters, upper-cased, for the SOAP body tag,
                ' then for the first xmlns after it, or from the start when there is no body tag.
                ' Everything from that xmlns up to the end of its tag is cut, so '<root a="1"
                ' xmlns="u" b="2">' becomes '<root a="1">', and attributes after the first
                ' namespace declaration go too. Positions found in the upper-cased copy work on
                ' the original text because upper-casing keeps the length.
                i = InStr(UCase(Left(tmpString, 3000)), "<SOAP:BODY")
                ' InStr needs a start of at least 1, so a missing body tag means searching from
                ' the beginning.
                If i = 0 Then i = 1
                i = InStr(i, UCase(Left(tmpString, 3000)), "XMLNS")
                If i > 0 Then
                    ' The closing '>' is searched in the full original text from the xmlns
                    ' position, so the cut can end past the 3000-character window.
                    k = InStr(i, tmpString, ">")
                    tempstr = Trim(Left(tmpString, (i - 1))) & Trim(Mid(tmpString, k))
                    tmpString = tempstr
                End If
            End If

            ' The text before the first '>' is the XML declaration when one is present. IndexOf is
            ' zero-based, so Mid with that count stops just before the '>'. A text with no '>'
            ' gives -1, Mid raises, and DoXSLT returns False through the handler.
            i = tmpString.IndexOf(">")
            tempstr = Mid(tmpString, 1, i)
            ' Unless the declaration names utf-16, bare ampersands are escaped so LoadXml accepts
            ' them. Existing '&amp;' is parked under a placeholder, every '&' becomes '&amp;',
            ' '&lt;' and '&gt;' are restored, and the placeholder goes back to '&amp;'. So 'A & B
            ' &amp; C &lt;' becomes 'A &amp; B &amp; C &lt;'. Any other reference, such as &quot;
            ' or &#160;, ends up as literal text, for example '&amp;quot;'.
            If Not tempstr.ToLower.Contains("utf-16") Then
                NoUtf16 = tmpString
                tmpString = Replace(tmpString, "&amp;", "!_!\\>>")
                tmpString = Replace(tmpString, "&", "&amp;")
                tmpString = Replace(Replace(tmpString, "&amp;lt;", "&lt;"), "&amp;gt;", "&gt;") 'keep &lt; &gt; as they came
                tmpString = Replace(tmpString, "!_!\\>>", "&amp;")
            End If
            ' LoadXml raises on text that is still not well-formed; that goes to the handler and
            ' the function returns False.
            xmlDoc.LoadXml(tmpString)

        Else
            ' String input skips all the cleanup above and is loaded exactly as given.
            xmlDoc.LoadXml(pXML)
        End If
        FnDebug("Do XSLT, Continue ")

        ' Stylesheet text is written to the fixed scratch name '~~~xx.xslt' in ProdPath and loaded
        ' from there, and this scratch path replaces whatever pXSLTFFn held.
        If pXSLT <> "" Then
            TheFFn = ProdPath & "~~~xx.xslt"
            FnDebug("Do XSLT, creating XSLT " & TheFFn)
            ' File number 111 is used directly instead of one from FreeFile, so that number must
            ' not already be open elsewhere in the program when this runs.
            FileOpen(111, TheFFn, OpenMode.Output)
            Print(111, pXSLT)
            FileClose(111)
            pXSLTFFn = TheFFn
        End If

        TheFFn = pXSLTFFn
        ' Without a stylesheet file no transform runs, and the function returns False with a
        ' reason naming the path it looked for.
        If Not My.Computer.FileSystem.FileExists(TheFFn) Then
            pOutReason = "XML not found " & TheFFn
            FnDebug("Do XSLT,  " & pOutReason)
        Else
            FnDebug("Do XSLT, Load  XML for Transfor ")
            ' The stylesheet is compiled from the file here, and an error in the stylesheet raises
            ' into the handler.
            xsLt.Load(pXSLTFFn)
            FnDebug("Do XSLT, doing transform to=" & ErrFFn)
            If MyTesting Then
                tempstr = xmlDoc.InnerXml
                i = InStr(tempstr, "<response")
                If i > 0 Then
                    i = InStr(i, tempstr, "<invoice")
                    If i > 0 Then
                        i = InStr(i, tempstr, "<lines")
                        If i > 0 Then
                            i = InStr(i, tempstr, "<line>")
                            If i > 0 Then
                                i = i
                            End If
                        End If
                    End If

                End If
            End If
            ' Every text node goes through TextOutWriter.WriteString, so characters such as '&'
            ' reach the output unescaped. No stylesheet parameters are passed, because the
            ' argument list is Nothing.
            xsLt.Transform(xmlDoc, Nothing, outStream)
            FnDebug("Do XSLT, Transform done outfn=" & ErrFFn)

            If Not MyTesting Then
                ' Outside test mode the scratch stylesheet is deleted only after a successful
                ' transform. In test mode, or after a failure, it stays in ProdPath.
                If pXSLTFFn.EndsWith("~~~xx.xslt") Then Kill(pXSLTFFn)
            End If
            If MyTesting Then
                L = My.Computer.FileSystem.GetFileInfo(pOutFFn).Length
                If L > 4 Then
                    i = i
                Else
                    i = i
                End If
            End If

            ' n stays False on every other path, so only reaching this line yields True.
            n = True
        End If
' Normal and error exits both meet here. On Error Resume Next makes a failing Close harmless, so
' the result is still returned.
Err_2:
        FnDebug("Do XSLT, exit " & n & " " & pOutReason)
        On Error Resume Next
        If Not outStream Is Nothing Then
            outStream.Close()
        End If
        Return n
' Test mode suspends and then ends the program outright with End. Otherwise, error 57 gets a
' locked-file message in theStatus. Every other error is logged and copied into both theStatus and
' pOutReason. Both cases leave through Err_2 with a False result.
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do XSLT Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            End
            Resume
        End If
        If Ern = 57 Then
            Msg = "Out file is locked by another process. Please free the file then depress Yes otherwise No to Cancel."
            theStatus = Msg
            Stop
            Resume Err_2
        End If
        FnDebug(Msg)
        theStatus = Msg
        pOutReason = Msg
        Resume Err_2
    End Function

    'The output is tab-separated text, not XML: the text is written as it is (& < > not escaped)
    Private Class TextOutWriter
        Inherits XmlTextWriter
        ''' <summary>
        ''' Passing Nothing as the encoding makes XmlTextWriter write UTF-8 and leave out any
        ''' encoding attribute. The file is created, or emptied, at this point.
        ''' </summary>
        Sub New(pFFn As String)
            MyBase.New(pFFn, Nothing)
        End Sub
        ''' <summary>
        ''' The transform hands text content to WriteString, and sending it to WriteRaw skips the
        ''' escaping XmlTextWriter would apply, so 'A&amp;B' is written as 'A&amp;B' rather than
        ''' 'A&amp;amp;B'.
        ''' </summary>
        Public Overrides Sub WriteString(text As String)
            WriteRaw(text)
        End Sub
    End Class


    ''' <summary>
    ''' Applies the 'KEY=value' elements at indices 0 to pArgsCnt to the shared settings. Keys match
    ''' without regard to case, and '~' in most values becomes a space so that paths with spaces
    ''' survive the '/' splitting. Returns False at the first unknown key, or without reading
    ''' anything when pArgsCnt is below 1. After the loop it fills a blank ProdPath from the status
    ''' or input file's folder and reports missing essentials. An exception ends the whole process
    ''' through End.
    ''' </summary>
    Private Function SetArgs(pArgsAR() As String, pArgsCnt As Short) As Boolean

        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer
        Dim ISAR() As String, S As String, i1AR() As String
        Dim ElementWid As Short
        Dim FirstLetter As String = ""
        Dim InFld As String = ""
        Dim OutFld As String = ""

        ElementWid = 0

        On Error GoTo Err_Renamed

        TheFFn = ""

        ' pArgsCnt is the last index, so a single element (index 0) counts as no parameters and is
        ' never applied.
        If pArgsCnt < 1 Then
            StatusWrite("12,No Parameters", OpenMode.Output, True, True, 3, False, False)
            Return False
        End If
        ReDim ISAR(0)

        ReDim i1AR(0)

        S = ""


        For ArgsPtr = 0 To pArgsCnt
            ' Each element is split at every '=', and only parts 0 and 1 are used, so a value
            ' containing '=' is cut there: 'FILE=a=b' keeps only 'a'. A recognized key with no '='
            ' has no part 1, and reading its value raises into the handler.
            i1AR = Split(pArgsAR(ArgsPtr), "=")
            ElementWid = UBound(i1AR)
            S = i1AR(0)
            ' An empty key is skipped.
            If S = "" Then
                i = i
            ElseIf UCase(S) = "PTH" Then
                ' PTH also seeds ProdPath when ProdPath is still blank.
                Pth = SlashAdd(Replace(i1AR(1), "~", " "))
                If ProdPath = "" Then ProdPath = Pth
            ElseIf UCase(S) = "XSLTFILE" Then
                XSLTFFn = Replace(i1AR(1), "~", " ")
                ' '.XSLT' is added only when the value contains no dot at all, so a dot in a
                ' folder name (C:\my.dir\style) counts as an extension and nothing is added.
                If Not XSLTFFn.Contains(".") Then XSLTFFn = XSLTFFn & ".XSLT"
            ElseIf UCase(S) = "XSLTNAME" Then
                ' The stylesheet name is kept as given, without the '~' replacement, and must
                ' equal a built-in name or the name of a .xslt file in ProdPath.
                XSLTName = i1AR(1)
            ElseIf UCase(S) = "FILENAMES" Then
                NamesFFn = Replace(i1AR(1), "~", " ")
                ' The names file must already exist when it is parsed. Its entries are checked
                ' later, in DoTheConversion.
                If Not My.Computer.FileSystem.FileExists(NamesFFn) Then
                    Msg = "Names file not found " & NamesFFn
                    StatusWriteBadEnd(Msg)
                    CloseEnd()
                End If
            ElseIf UCase(S) = "FILE" Then
                ConvertFFn = Replace(i1AR(1), "~", " ")
                ' The input's folder becomes Pth when Pth is still blank: 'C:\in\a.xml' gives
                ' 'C:\in\', since the blanked last part leaves a trailing backslash. A bare file
                ' name with no backslash sets nothing.
                sAR3 = Split(ConvertFFn, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
            ElseIf UCase(S) = "XMLPATH" Then
                XMLPath = Replace(i1AR(1), "~", " ")
            ElseIf UCase(S) = "PRODPATH" Then
                ProdPath = Replace(i1AR(1), "~", " ")
            ElseIf UCase(S) = "OUTFFN" Then
                OutFld = Replace(i1AR(1), "~", " ")
                sAR3 = Split(OutFld, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
                'if this exists delete it
                TheFFn = OutFld
                OutFFn = OutFld
                ' Any old output is deleted as soon as OUTFFN is parsed, before any conversion
                ' starts, so nothing from an earlier run remains under that name.
                If My.Computer.FileSystem.FileExists(TheFFn) Then
                    Kill(TheFFn)
                End If
            ElseIf UCase(S) = "STATUSFFN" Then
                ' STATUSFFN sets StatusPath to its folder and, when ProdPath is blank, ProdPath
                ' too.
                StatusFFn = Replace(i1AR(1), "~", " ")
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    StatusPath = SlashAdd(Join(sAR3, "\"))
                    If ProdPath = "" Then ProdPath = SlashAdd(Join(sAR3, "\"))
                    i = i
                End If
            ElseIf UCase(S) = "LOGFFN" Then
                ' LOGFFN fills the same StatusFFn but feeds Pth instead of ProdPath, so whichever
                ' of STATUSFFN and LOGFFN comes last decides the status file.
                StatusFFn = Replace(i1AR(1), "~", " ")
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
            ElseIf UCase(S) = "DATA" Then
                ' GetKeyFromData returns the value as text, and that text becomes TokenID.
                TokenID = GetKeyFromData(i1AR(1))
                i = i
                'The return value in tokenID
            ElseIf UCase(S) = UCase("RemoveNonSoapNS") Then
                ' Boolean switch: a value whose first letter is T, Y or 1, in any case, gives True
                ' and anything else gives False, so 'yes', 'True' and '1' all turn it on. i is not
                ' changed anywhere in this loop and stays 0, so i + 1 picks the part after '='.
                FirstLetter = Left(UCase(i1AR(i + 1)), 1)
                RemoveNonSoapNS = CBool(If(FirstLetter = "T" OrElse FirstLetter = "1" OrElse FirstLetter = "Y", 1, 0))
            ElseIf UCase(S) = UCase("DontReplaceNewCtls") Then
                FirstLetter = Left(UCase(i1AR(i + 1)), 1)
                DontReplaceNewCtls = CBool(If(FirstLetter = "T" OrElse FirstLetter = "1" OrElse FirstLetter = "Y", 1, 0))
            ElseIf UCase(S) = UCase("DontUseNewRead") Then
                FirstLetter = Left(UCase(i1AR(i + 1)), 1)
                DontUseNewRead = CBool(If(FirstLetter = "T" OrElse FirstLetter = "1" OrElse FirstLetter = "Y", 1, 0))
            Else
                ' An unknown key ends parsing at once, and later elements, including valid ones,
                ' are not applied.
                StatusWrite("12,Set Args Load wrong parameter " & S, OpenMode.Output, True, True, 3, False, False)
                Return False
            End If
        Next
        ' Fallback for ProdPath: the status file's folder first, then the input file's folder.
        ' Both keep a trailing backslash, because the blanked last part still produces one in the
        ' Join.
        If ProdPath = "" Then
            If StatusFFn <> "" Then
                sAR = Split(StatusFFn, "\")
                sarCnt = UBound(sAR)
                ' In a single-line If, the statements after the colon also belong to Then, so
                ' ProdPath is set only when the path had a folder part.
                If sarCnt > 0 Then sAR(sarCnt) = "" : ProdPath = Join(sAR, "\")
            End If
            If ProdPath = "" Then
                If ConvertFFn <> "" Then
                    sAR = Split(ConvertFFn, "\")
                    sarCnt = UBound(sAR)
                    If sarCnt > 0 Then sAR(sarCnt) = "" : ProdPath = Join(sAR, "\")
                End If
            End If
        End If
        ' None of these checks returns False itself; each one only reports through
        ' StatusWriteBadEnd.
        If ProdPath = "" Then StatusWriteBadEnd("Prod Path blank ")
        ' A run needs at least one input source: FILE or FILENAMES.
        If ConvertFFn = "" And NamesFFn = "" Then StatusWriteBadEnd("No files to convert - blank names ")
        If OutFFn = "" Then StatusWriteBadEnd("Out FFN blank " & S)
        If ConvertFFn <> "" Then
            ' Only the single FILE input is checked here. Names-file entries are checked when
            ' DoTheConversion reads them.
            If Not My.Computer.FileSystem.FileExists(ConvertFFn) Then
                StatusWriteBadEnd("Input file not found " & ConvertFFn)
            End If
        End If


        ' XMLPath defaults to ProdPath when it was not given.
        If XMLPath = "" Then XMLPath = ProdPath

        FnDebug("Args=" & Args)
        FnDebug("ConvertFFn=" & ConvertFFn)
        FnDebug("Names FFN=" & NamesFFn)
        FnDebug("outffn=" & OutFFn)
        FnDebug("StatusFFn=" & StatusFFn)
        Return True
' Error numbers 70 to 79 are treated as file access problems and offer a Yes/No retry that resumes
' the failing statement; any other error just shows its text. Both wait on a message box, then a
' status line with code 16 is written and End stops the process.
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description

        Msg = "Set Args Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        If Ern >= 70 AndAlso Ern < 80 Then
            Msg = "File access problem. Retry?" & vbCrLf & TheFFn
            FnDebug(Msg)

            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
        Else
            MsgBox(Msg)
        End If

        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3, False, False)
        End
    End Function

    ''' <summary>
    ''' Returns TheKey converted to text with CStr; SetArgs stores the result as TokenID for the
    ''' DATA key.
    ''' </summary>
    Public Function GetKeyFromData(ByVal TheKey As Object) As String

        Dim i As Short, j As Short, k As Short, l As Short, m As Short
        Dim FirstLetter As String = ""
        Dim MidStr As String = ""
        Dim tempN As String = ""
        Return CStr(TheKey)

        On Error GoTo Err_Renamed
        TokenID = ""
        If Mid(CStr(TheKey), 7, 1) = "0" Then
            tempN = Mid(CStr(TheKey), 11, 1) & Mid(CStr(TheKey), 13, 1) & Mid(CStr(TheKey), 8, 1) & Mid(CStr(TheKey), 16, 1)
            k = Val(tempN)
            k = k / 3
            i = Month(Today()) * 32 + Day(Today()) + 1
            If k = i Or MyTesting Then
                tempN = Mid(CStr(TheKey), 4, 1) & Mid(CStr(TheKey), 2, 1) & Mid(CStr(TheKey), 5, 1) & Mid(CStr(TheKey), 3, 1)
                j = Val(tempN)
                TokenID = ""
                For i = j To 1 Step -1
                    MidStr = Mid(CStr(TheKey), (i + 20 - 1), 1)
                    TokenID = TokenID & MidStr
                Next
                i = i
            Else
                FnDebug("From Load i3 " & k & "/" & i)
                Return ""
            End If
        Else
            i = i
        End If
        Return TokenID

Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description

        Msg = "Get Args Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then
            Stop
            Resume
        End If
        FnDebug(Msg)
        MsgBox(Msg)
    End Function

    ''' <summary>
    ''' Adds a CRLF after every '&gt;' to spread XML over lines, so '&lt;a&gt;&lt;b/&gt;&lt;/a&gt;'
    ''' becomes three lines, each ending in a line break. The argument itself is not changed.
    ''' </summary>
    Public Function RepWNL(ByRef pStr As Object) As String
        RepWNL = Replace(pStr, ">", ">" & vbCrLf)
    End Function

    ''' <summary>
    ''' Dumps an XML string for debugging by choosing a path and passing the text to XMLWriteToFile
    ''' with the utf-16 switch on. Outside test mode the text goes to the FnDebug log rather than to
    ''' a file; in test mode it is written to the chosen path. It always returns False, even after a
    ''' successful write.
    ''' </summary>
    Public Function XMLDeb(ByRef pS As String, Optional ByRef pNL As Boolean = False, Optional ByRef pEnding As String = "",
                           Optional ByRef pFFN As String = "", Optional ByRef pPth As String = "Z:\Temp\",
                            Optional ByRef pFn As String = "", Optional ByRef pUTF16 As Boolean = False) As Object

        On Error GoTo Err_Renamed
        Dim j As Short
        Dim theFFN As String, theFn As String, sAR() As String, sarCnt As Short
        Dim NextJ As Short

        Dim pathFn As String = pPth & pFn

        theFFN = pFFN
        If theFFN = "" Then theFFN = "Z:\Temp\XMLDebug.xml"
        theFn = pFn
        If theFn = "" Then theFn = "XMLDebug.xml"
        If pathFn <> theFFN Then
            j = j
        End If
        sAR = Split(theFn, ".")
        sarCnt = UBound(sAR)
        ' A name without a dot gets '.XML' added, so 'dump' becomes 'dump.XML', and sarCnt is set
        ' to 1 to match.
        If sarCnt = 0 Then theFn = theFn & ".XML" : sarCnt = 1

        ' Path precedence: an explicit pFFN, else pPth joined with the file name, else the fixed
        ' name XMLDEB.XML in pPth.
        If pFFN <> "" Then
            pathFn = pFFN
        ElseIf pFn <> "" Then
            If sarCnt = 0 Then
                pathFn = pPth & theFn & ".xml"
            Else
                pathFn = pPth & theFn
            End If
        Else
            pathFn = pPth & "XMLDEB.XML"
        End If

        ' The last argument chooses logging (True) or writing the file (False); pUnicode is True
        ' in both calls.
        If Not MyTesting Then
            Call XMLWriteToFile(pS, pNL, pEnding, pathFn, True, True)
        Else
            Call XMLWriteToFile(pS, pNL, pEnding, pathFn, True, False)
        End If


Exit_Renamed:
        Return False
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "XML Debug Err=" & Ern & " " & Erd
        ' NextJ limits test-mode retries. After two failed retries the error is logged and the
        ' function leaves through Exit_Renamed with False.
        NextJ += 1
        If MyTesting And NextJ < 3 Then
            Stop
            Resume
        End If
        FnDebug(Msg)
        Resume Exit_Renamed
    End Function

    ''' <summary>
    ''' Writes pS to pFFN, or with pFnDebug sends it to the FnDebug log, after switching the first
    ''' 'utf-8' to 'utf-16' when pUnicode is set. Returns True when done and False on any error. The
    ''' default pFFN is a fixed debug path, so callers that pass no path write there.
    ''' </summary>
    Public Function XMLWriteToFile(ByRef pS As String, Optional ByRef pNL As Boolean = False,
        Optional ByRef pEnding As String = "", Optional ByRef pFFN As String = "Z:\Temp\XMLDebug",
        Optional ByRef pUnicode As Boolean = True, Optional ByRef pFnDebug As Boolean = False) As Boolean
        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer
        On Error GoTo Err_Renamed
        retB = 0

        Const utfReplace As String = "utf-16"
        Dim theCheckStr As String

        Dim theFFN As String, theS As String
        If pS <> "" Then theS = pS

        theCheckStr = LCase(theS)

        ' In test mode the file name starts as a fixed debug path containing pEnding, but any
        ' non-empty pFFN, including the default one, replaces it.
        If MyTesting Then
            theFFN = "Z:\temp\" & "XMLDebug" & pEnding & ".xml"
        End If
        If pFFN <> "" Then
            theFFN = pFFN
        End If
        On Error GoTo Err_Renamed
        ' theS is reset to pS here, so the utf-16 switch and the pNL line breaks below always
        ' start from the caller's text.
        theS = pS
        j = InStr(theS, "<q4:Title>")
        If j > 0 Then j = j

        'Only the first utf-8 declaration is replaced with utf-16
        j = InStr(theCheckStr, "utf-8")
        ' The position comes from the lower-cased copy and is applied to pS, which has the same
        ' length, so 'encoding="UTF-8"' becomes 'encoding="utf-16"' whatever the original case.
        If j > 0 And pUnicode Then
            theS = Left(pS, j - 1) & utfReplace & Mid(pS, j + Len("utf-8"))
        End If

        ' With pFnDebug the text is only logged, with a line break after every '>', and no file is
        ' written whatever pNL says.
        If pFnDebug Then
            'UTF16 caracters may give you the willys on display outputs.
            FnDebug("XML WRite to File " & theFFN & vbCrLf & RepWNL(theS))
        Else
            If pNL Then 'For debugging only really. If looking for errors close together is altered by an added NL its a problem
                theS = RepWNL(theS)
            End If
            ' Append is False, so each call replaces the file's whole content.
            My.Computer.FileSystem.WriteAllText(theFFN, theS, False)

        End If
        Return True
Err_Renamed:
        Ern = Err.Number
        Erd = Err.Description

        Msg = "XML WRite to File Err=" & Ern & " " & Erd

        If MyTesting Then
            Stop
            Return False
            Resume
        End If
        Return False
    End Function

    ''' <summary>
    ''' Counts occurrences of pFnd in pS, ignoring case unless pCaps is False. The search restarts
    ''' one character after each match, so overlapping matches count: 'aaaa' holds 'aa' three times,
    ''' at positions 1, 2 and 3.
    ''' </summary>
    Public Function HowMany(ByVal pS As String, ByVal pFnd As String, Optional ByRef pWhere As String = "", Optional pCaps As Boolean = True) As Short
        Dim j As Object, k As Object
        j = 1
        k = 0
        pWhere = ""
        Dim pS1 As String
        pS1 = pS
        Dim pFnd1 As String
        pFnd1 = pFnd

        If pCaps Then
            pS1 = UCase(pS1)
            pFnd1 = UCase(pFnd1)
        End If
        ' j starts at 1 and becomes 0 when InStr finds nothing more, which ends the loop.
        Do While j <> 0
            j = InStr(j, pS1, pFnd1)
            If j > 0 Then
                If pWhere <> "" Then pWhere = pWhere & CStr(j) & ","
                k = k + 1
                j = j + 1
            End If
        Loop
        HowMany = k
    End Function

    ''' <summary>
    ''' Cuts one element out of SOAP text. It strips every pNs prefix, keeps the text from
    ''' '&lt;pTagStart' through the end of the matching closing tag, removes the first namespace
    ''' declaration after the start, and drops bare soap:Body and soap:Envelope tags. Any step that
    ''' fails returns pS unchanged, with pOutReason set to 'no Start', 'No xmlns' or 'no ending'.
    ''' </summary>
    Public Function UnSoap(ByVal pS As String, ByVal pTagStart As String, Optional ByVal pNs As String = "ns2", Optional ByRef pOutReason As String = "") As String
        Dim rpt As String, i As Integer, j As Integer

        UnSoap = pS

        ' Removes 'ns2:' (or pNs) everywhere, in tag names and in text alike, so '<ns2:Order>'
        ' becomes '<Order>'.
        rpt = Replace(pS, pNs & ":", "")
        ' find the beginning
        i = rpt.IndexOf("<" & pTagStart)
        ' IndexOf is zero-based, so a tag at the very first character (index 0) is treated like a
        ' missing one. The match is a prefix: pTagStart 'Order' also matches '<OrderList'.
        If i <= 0 Then
            pOutReason = "no Start"
            Exit Function
        End If
        ' Mid is one-based, so starting at i + 1 keeps the '<' of the start tag.
        rpt = Trim(Mid(rpt, i + 1))
        ' Only the first 'xmlns:' after the start is removed, from its first letter up to the next
        ' '>': '<Order xmlns:a="u">' becomes '<Order >'.
        i = rpt.IndexOf("xmlns:")
        If i <= 0 Then
            pOutReason = "No xmlns"
            Exit Function
        End If
        j = rpt.IndexOf(">", i)
        rpt = Trim(Left(rpt, i) & Mid(rpt, j + 1))
        ' end at end
        i = rpt.IndexOf("</" & pTagStart)
        ' A closing tag found at index 0 counts as missing, like the start-tag check.
        If i <= 0 Then
            pOutReason = "no ending"
            Exit Function
        End If
        ' i moves from the start of '</' to just past the closing '>'. '</' plus the name plus '>'
        ' is the name's length plus 3, so for 'Order' all eight characters of '</Order>' are kept.
        i += Len(pTagStart) + 3 '</</>
        rpt = Trim(Left(rpt, i))
        ' Only bare soap:Body and soap:Envelope tags, without attributes, are removed by these
        ' replacements.
        rpt = Replace(Replace(rpt, "<soap:Body>", ""), "<soap:Envelope>", "")
        rpt = Replace(Replace(rpt, "</soap:Body>", ""), "</soap:Envelope>", "")

        ' Returned only when the start tag, an xmlns declaration and the closing tag were all
        ' found.
        UnSoap = rpt

    End Function

End Module
