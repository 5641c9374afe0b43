' Runs one eBay service call per process, chosen by FUNCTION, and reports the result as one
' "code,text" status line. Main reads settings first from the command line and then from
' ObreRen.ini in ProdPath. For both, GetArgs splits the text and cuts out the /DATA= token, and
' SetArgs stores each KEY=value entry in a module field. Main then deletes the old output and temp
' status files, calls the matching eBayService method, writes the status with StatusWrite and ends
' through CloseEnd. The helpers share the module's public fields as state: FnDebug keeps a daily
' debug log, and the error handlers record Ern and Erd, and outside testing many of them end the
' run.
Imports System.Threading
Imports System.Xml

Module eBayServicesMain
#Region "New additions"
    ''' <summary>
    ''' Blocks the calling thread for the given number of milliseconds; XMLDeb waits 500 between
    ''' retries.
    ''' </summary>
    Public Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)
#End Region

#Region "Parameters"
    ''' <summary>
    ''' Holds the last file Main deleted at start, so its fatal error status can name it.
    ''' </summary>
    Public TheFFn As String = ""
    ''' <summary>
    ''' Chooses Main's branch; it starts as the sold-items download and FUNCTION replaces it.
    ''' </summary>
    Public DoingFunction As String = DoingFunctSoldItems
    Public ItemID As String = ""
    ''' <summary>
    ''' ItemIDAR and TransIDAR are the comma splits of ITEMID and TRANSID, made by SetArgs.
    ''' </summary>
    Public ItemIDAR() As String = Nothing
    Public TransID As String = ""
    Public TransIDAR() As String = Nothing
    Public RefNo As String = ""
    Public eBayVer As String = "693"
    Public Zulu As String = "Z"
    ''' <summary>
    ''' Set from TRACKNO, SHIPDATE and CARRIER; SetArgs stores SHIPDATE in UTC yyyy-MM-ddTHH:mm:ssZ
    ''' form.
    ''' </summary>
    Public eBayTrackNo As String = ""
    Public eBayShipDate As String = ""
    Public eBayCarrier As String = "UPS GROUND"
    Public TotalNumberOfPagesSht As Short = 0
    Public TotalNumberOfEntriesSht As Short = 0
    Public Const eBayMyeBayTokenId As String = "EBAY_AUTH_TOKEN_PLACEHOLDER"
    Public Const NIL As String = ""
    Public Const NL As String = vbNewLine
    Public Const SP As String = " "
    Public Const SP2 As String = SP & SP
    Public Const SP3 As String = SP2 & SP
    Public Const NLc As String = "\n"
    Public Const Tc As String = "\t"
    Public Const CRc As String = "\r"
    Public Const LFc As String = "\l"
    Public Writer As XmlTextWriter
    Public Const Product As String = "ObreRen"
    Public Const Program As String = Product
    Public Const ProdID As String = "eBYSV1"
    Public Const DoingFunctOrders As String = "O"
    Public Const DoingFunctSoldItems As String = "SoldItems"
    Public Const DoingFunctionGetItemTrans As String = "IT"
    Public Const DoingFunctionGetOrderTrans As String = "OT"
    Public Const DoingFunctCompleteSale As String = "CS"
    Public B As Boolean, B1 As Boolean, B2 As Boolean, B3 As Boolean
    Public Const OurExt As String = "AID" ' assigned to our items for ebay identification
    Public Const t As String = vbTab
    Public Const TS2 As String = t & t
    Public Const TS3 As String = t & t & t
    Public Const TS4 As String = t & t & t & t
    ''' <summary>
    ''' Scratch arrays shared across the module: SetArgs splits paths into sAR3, GetArgs may refill
    ''' sAR3 and sAR4, and GetDateTimeString overwrites sAR, so their contents last only until the
    ''' next such call.
    ''' </summary>
    Public sAR() As String, sAR2() As String, sAR3() As String, sAR4() As String
    Public sarCnt As Short, sar2Cnt As Short, sar3Cnt As Short
    Public D As Double, D1 As Double, D2 As Double, D3 As Double, D4 As Double, D5 As Double
    Public V, V1, V2, V3, V4, V5, O, O1, O2, O3, O4, O5
    Public Const TheWildCard As String = "%"
    Public TransactionCount As Integer = 0
    ''' <summary>
    ''' Main reports BadItemsNdx and the tab-joined BadItemsAR in its 4 status.
    ''' </summary>
    Public BadItemsAR() As String
    Public BadItemsNdx As Integer = 0
    ''' <summary>
    ''' Never assigned, so it keeps DateTime's default value, DateTime.MinValue.
    ''' </summary>
    Public ReadOnly DateNil As DateTime
    ''' <summary>
    ''' Error handlers store the last error number and description here, and Msg also carries the
    ''' text Main writes as its final status.
    ''' </summary>
    Public Ern As Integer = 0
    Public Erd As String = ""
    Public Msg As String = ""
    Public TotalOrderCnt As Integer = 0
    ''' <summary>
    ''' Holds MsgBox results, where 6 means Yes, in Main's error handler and in StatusWriteTemp.
    ''' </summary>
    Public retB As Integer = 0
    Private TheStore As String = ""
    ''' <summary>
    ''' Added to the end of every debug line and to the GetArgs error text.
    ''' </summary>
    Public WhereAt As String = ""
#Region "Args"
    ''' <summary>
    ''' Main sets this from the program folder; when True, error handlers stop in the debugger and
    ''' Resume instead of reporting.
    ''' </summary>
    Public MyTesting As Boolean = False
    ''' <summary>
    ''' The raw command line after the program name; GetArgs writes it back without the /DATA= part.
    ''' </summary>
    Public Args As String = Command()
    ''' <summary>
    ''' An upper bound, not a count, so any negative value means no parameters were split.
    ''' </summary>
    Public ArgsCnt As Short = -9
    Public ArgsAR() As String = Nothing
    Private ArgsPtr As Short = 0
    ''' <summary>
    ''' Set by MAXFLDSIZE through Val.
    ''' </summary>
    Private MaxFldSize As Short = 500
    Private DoRun As Boolean = True
    Private SyncedStr As String = ""
    Private TimeToEnd As Integer
    ''' <summary>
    ''' Base of the status names: "ObreRen.log" and the temp file "~ObreRen.log".
    ''' </summary>
    Public StatusBaseFn As String = Program
    ''' <summary>
    ''' Field initializers run once, so changing StatusBaseFn later does not change StatusFn.
    ''' </summary>
    Public StatusFn As String = StatusBaseFn & ".log"
    Public eBayOrderStatus As String = "Active"
    ''' <summary>
    ''' Full status file name; Main fills it first and LOGFFN replaces it.
    ''' </summary>
    Public StatusFFn As String = ""
    ''' <summary>
    ''' Folder for the debug log, always given a trailing "\" by SetArgs; PTH sets it, and OUTFFN or
    ''' LOGFFN set it from their folder when it is still empty.
    ''' </summary>
    Public Pth As String = ""
    Public ProdPath As String = ""
    ''' <summary>
    ''' Falls back to ProdPath at the end of SetArgs when no XMLPATH was given.
    ''' </summary>
    Public XMLPath As String = ""
    ''' <summary>
    ''' Output file from OUTFFN; Main deletes an existing one before the service call.
    ''' </summary>
    Private OutFFn As String = ""
    Private StoreIx As String = "STORE_ID_PLACEHOLDER_X"
    Private StoreID As String = "STORE_ID_PLACEHOLDER_1"
    Private StoreI2 As String = "STORE_ID_PLACEHOLDER_2"
    Private StoreI3 As String = "STORE_ID_PLACEHOLDER_3"
    Private OrderId As Integer = 0
    Private DummmyB3 As String = "DECOY_TOKEN_PLACEHOLDER_B3"
    Private Dddddddd As String = "DECOY_TOKEN_PLACEHOLDER_D"
    Private TokenID3 As String = "TOKEN_ID_PART3_PLACEHOLDER"
    Private DummmyA3 As String = "DECOY_TOKEN_PLACEHOLDER_A3"
    Private dummyaa1 As String = "DECOY_TOKEN_PLACEHOLDER_A1"
    Private TokenID1 As String = "TOKEN_ID_PART1_PLACEHOLDER"
    Private TokenID2 As String = "TOKEN_ID_PART2_PLACEHOLDER"
    Private DummycC2 As String = "DECOY_TOKEN_PLACEHOLDER_C2"
    ''' <summary>
    ''' Built by joining the three TokenID parts in order; a DATA value from the command line or the
    ''' ini replaces it.
    ''' </summary>
    Public TokenID As String = TokenID1 & TokenID2 & TokenID3
    Private xx As String = TokenID1 & TokenID2 & TokenID3
    ''' <summary>
    ''' Main declares locals with the same names, so the dates it sets are not these module-level
    ''' fields.
    ''' </summary>
    Private ToDate As Date, FromDate As Date, NoDate As Date
    Private ToID As String = "", FromID As String = "", ToDateStr As String = "", FromDateStr As String = ""
    ''' <summary>
    ''' Defaults to 30 and is replaced by the ToSecsBack key through Val.
    ''' </summary>
    Public ToSecsBack As Double = 30
#End Region
#End Region

#Region "Download Links"
    'https://api.ebay.com/ws/api.dll

#End Region

    ''' <summary>
    ''' Main calls this for any FUNCTION value it does not dispatch; with an empty body, the status
    ''' then written is whatever Msg holds.
    ''' </summary>
    Sub Help()


    End Sub

    Sub Main()
        Dim ToDate As Date, FromDate As Date
        Dim j As Integer = 0, i As Integer = 0
        i = i
        ' Every runtime error below jumps to L1, which can retry the failing statement with
        ' Resume.
        On Error GoTo L1
        ' FILTER replaces this one-entry default list.
        ReDim Constants.FiltersAR(0)
        Constants.FiltersAR(0) = "PaidShipped"
        BadItemsNdx = 0
        ReDim BadItemsAR(0 + BadItemsNdx + 20)

        Dim LegacyUsername As String = ""
        ' The endpoint comes from the eBayApiUrl app setting when present, otherwise from the
        ' fixed default.
        Dim eService As New eBayService(LegacyUsername, If(System.Configuration.ConfigurationManager.AppSettings("eBayApiUrl"), "https://api.ebay.com/ws/api.dll"))
        ' Running from a folder whose path holds \ACCNT\CODE\ or \ACCNTCODE turns on MyTesting.
        If InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNT\CODE\") > 0 Or InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNTCODE") > 0 Then
            MyTesting = True
        End If

        ' Set to -3 so that SetArgs is skipped when GetArgs leaves the count alone, which happens
        ' when the command line starts with ";".
        ArgsCnt = -3
        ' Pth and TheStore are still empty here, so this is "ObreRen.LOG" in the working folder
        ' unless LOGFFN replaces it.
        StatusFFn = Pth & StatusBaseFn & TheStore & ".LOG"
        GetArgs(ArgsAR, Args, ArgsCnt)
        If ArgsCnt >= 0 Then
            ' A False result comes from an unknown key, after SetArgs has written its 12 status.
            If Not SetArgs(ArgsAR, ArgsCnt) Then CloseEnd()
        End If
        ' GetArgs has already cut the /DATA= part from Args, so the token does not reach the log
        ' here.
        FnDebug("Args=" & Args)
        ' The ini is looked up in ProdPath as set by the command line through PRODPATH or PTH;
        ' with neither, the name has no folder and the working folder is used.
        Dim iniFFn As String = ProdPath & Program & ".ini"
        If Not My.Computer.FileSystem.DirectoryExists(ProdPath) Then
            FnDebug("ProdPath not found " & ProdPath)
        End If
        If My.Computer.FileSystem.FileExists(iniFFn) Then
            Dim iniReader As IO.TextReader = New IO.StreamReader(iniFFn)
            Dim iniTemp As String = ""
            Dim iniAR() As String = Nothing
            Dim iniArgsCnt As Short = 0
            iniTemp = iniReader.ReadToEnd

            iniReader.Close()
            FnDebug("ini file found " & iniFFn)
            ' Each line break becomes "/" and a leading "/" is added, so lines written as
            ' "/KEY=value" produce "//" before every entry, and that "//" marks where an entry
            ' starts.
            iniTemp = Trim("/" & Replace(Replace(Replace(iniTemp, NL, "/"), vbCr, " "), vbLf, " "))
            If Right(iniTemp, 1) = "/" Then iniTemp = Trim(Left(iniTemp, Len(iniTemp) - 1))
            ' Trace: lines "/PTH=C:\a\" and "/FUNCTION=O" give "//PTH=C:\a\//FUNCTION=O", then
            ' "$$PTH=C:\a\$$FUNCTION=O", which splits into "", "PTH=C:\a\" and "FUNCTION=O" with
            ' upper bound 2. A line without a leading "/" stays joined to the line before it.
            iniTemp = Replace(iniTemp, "//", "$$")
            GetArgs(iniAR, iniTemp, iniArgsCnt, False, "$$")
            iniTemp = Replace(iniTemp, "$$", "//")
            ' Ini entries are applied after the command line, so a key that overwrites its field
            ' ends with the ini value. The result is not checked, so an unknown ini key only skips
            ' the ini entries that follow it.
            If iniArgsCnt > 0 Then
                SetArgs(iniAR, iniArgsCnt)
                For i = 0 To iniArgsCnt
                    ' DATA= entries are left out of the debug log, so the token is not written
                    ' there.
                    If UCase(Left(iniAR(i), 5)) <> "DATA=" Then FnDebug("Ini " & iniAR(i))
                Next
            End If
        Else
            FnDebug("INI FILE NOT FOUND " & iniFFn)
        End If
        FnDebug("Prod Path=" & ProdPath)
        FnDebug("pth=" & Pth)
        FnDebug("Status FFn=" & StatusFFn)
        FnDebug("Out FFn=" & OutFFn)
        FnDebug("XML Path=" & XMLPath)


        Dim DFFn As String = OutFFn
        Dim DFFnTemp As String = ""
        Dim Timer As Integer = 150
        If DoingFunction = DoingFunctOrders Then
        ElseIf DoingFunction = DoingFunctSoldItems Then
            ' These are string-to-Date conversions: an empty or non-date FROMDATE or TODATE raises
            ' an error, and the run ends through L1 with a 16 status. Other functions leave both
            ' dates at Date's default.
            FromDate = FromDateStr
            ToDate = ToDateStr
        End If
        ' A stale output file is removed first, and its name is kept in TheFFn for the L1 message.
        If My.Computer.FileSystem.FileExists(DFFn) Then
            TheFFn = DFFn
            My.Computer.FileSystem.DeleteFile(DFFn)
        End If
        ' The temp status file "~ObreRen.log" in XMLPath is removed as well; StatusWriteTemp
        ' writes it again.
        DFFnTemp = XMLPath & "~" & StatusFn
        If My.Computer.FileSystem.FileExists(DFFnTemp) Then
            TheFFn = DFFnTemp
            My.Computer.FileSystem.DeleteFile(DFFnTemp)
        End If
        Dim Thing1 As String = ""
        Dim Thing2 As String = ""
        If DoingFunction = DoingFunctOrders Then
            eService.DownLoadOrders(DFFn, Timer)
            Msg = "0,OK,Tranaction Count=" & TransactionCount
        ElseIf DoingFunction = DoingFunctSoldItems Then
            Msg = ""
            ' Msg is cleared first, so on a False return the status holds whatever the service
            ' call put in Msg, or an empty line.
            If Not eService.DownloadSoldItems(DFFn, FromDate, ToDate, "") Then
                If retB = 2 Then
                End If
            Else
                If BadItemsNdx = 0 Then
                    Msg = "0,OK,Tranaction Count=" & TransactionCount
                Else
                    ' Code 4 means the download finished with bad items. The count is followed
                    ' directly by every slot of BadItemsAR joined with tabs, empty slots included.
                    Msg = "4,OK,,Tranaction Count=" & TransactionCount & ",Bad Items=" & BadItemsNdx & Join(BadItemsAR, vbTab)
                End If
            End If
        ElseIf DoingFunction = DoingFunctionGetItemTrans Then
            ' For IT, FromDate and ToDate still hold Date's default, because only SoldItems loads
            ' them.
            eService.DownloadGetItemTrans(DFFn, FromDate, ToDate, ItemID, TransID)
        ElseIf DoingFunction = DoingFunctCompleteSale Then
            ' UBound needs both arrays to exist, which holds once SetArgs has run, since it
            ' creates each one with at least one entry.
            i = UBound(ItemIDAR)
            j = UBound(TransIDAR)
            Dim ic As Integer = 0
            Dim CompleteFFn As String = ProdPath & "CompleteSaleOut.txt"
            ' The whole TransID and ItemID strings are passed, comma lists included; the results
            ' go to CompleteSaleOut.txt in ProdPath.
            If Not eService.DoCompleteSale(CompleteFFn, TransID, ItemID, Thing1) Then
            End If
        Else
            ' Any other FUNCTION value, OT included, lands here.
            Help()

        End If

        ' Output mode replaces the status file with this one line, except for CS, where
        ' StatusWrite appends.
        StatusWrite(Msg, OpenMode.Output, True, True, 3)

        ' CloseEnd ends the process, so L1 below is reached only through an error.
        CloseEnd()
L1:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "ObreRen Err=" & Ern & " " & Erd
        ' Error 57 is a device I/O error, shown here as a locked file. Yes (6) retries the failing
        ' statement with Resume; No leaves Main without writing a status.
        If Ern = 57 Then
            Msg = "Another process is using the file. Please close hit then click on YES, No to termrinate " & vbCrLf & OutFFn
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = 6 Then Resume
            Exit Sub
        End If

        ' Stop breaks into an attached debugger, and Resume then retries the failing statement.
        If MyTesting Then
            Stop
            Resume
        End If
        ' Code 16 marks a fatal error; TheFFn is empty unless Main deleted a file at start.
        StatusWrite("16," & Msg & " The Ffn=" & TheFFn, OpenMode.Output, True, True, 3)
        CloseEnd()
    End Sub

    ''' <summary>
    ''' Writes pXML to one file and replaces its content. With pFN the name is pPath &amp; pFN,
    ''' where pPath defaults to "Z:\"; otherwise pFFn is used as given. pNL starts each closing tag
    ''' on a new line, so "&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;" is written as
    ''' "&lt;a&gt;&lt;b&gt;1", "&lt;/b&gt;" and "&lt;/a&gt;".
    ''' </summary>
    Function XMLDeb(ByVal pXML As String, Optional ByVal pFN As String = "", Optional ByVal pPath As String = "", Optional ByVal pFFn As String = "Z:\XMLdeb.xml", Optional ByVal pNL As Boolean = False) As Boolean
        On Error GoTo L1
        Dim i As Integer = 0
        Dim fno As Integer = FreeFile()
        Dim FFn As String = pFFn
        Dim X As String = pXML
        Dim p As String = pPath
        Dim RetryCnt As Short = 0
        Dim PrgSt As String = ""
        If pPath = NIL Then p = "Z:\"
        If pFN <> NIL Then
            FFn = p & pFN
        End If
        If pNL Then
            X = Replace(X, "</", NL & "</")
        End If
        FileOpen(fno, FFn, OpenMode.Output)
        PrintLine(fno, X)
L0:
        On Error Resume Next
        FileClose(fno)
        Return True
        Exit Function
L1:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "XML Deb  Err=" & Ern & " " & Erd
        ' Outside testing, the first two errors each wait 500 ms and Resume the statement that
        ' failed. The third calls StatusWriteBadEnd, which ends the process, so at most three
        ' attempts are made.
        RetryCnt = RetryCnt + 1
        If MyTesting Then
            Stop
            Return False
            Resume
        End If

        If RetryCnt < 3 Then
            FnDebug(Msg)
            Sleep(500)
            Resume
        End If

        StatusWriteBadEnd(Msg)
        Resume L0

    End Function

    ''' <summary>
    ''' Logs pS, writes it as a 16 status, shows it in a message box and ends the process. If any of
    ''' that fails, the handler shows the error and also ends the process, so outside testing the
    ''' caller never gets control back.
    ''' </summary>
    Public Sub StatusWriteBadEnd(ByVal pS As String)

        On Error GoTo L0

        FnDebug(pS)

        StatusWrite("16," & pS, OpenMode.Output, True, True, 3)
        MsgBox("16," & pS)
        End
L0: ' StatusWriteBadEnd
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Status Write Bad End  Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        MsgBox(Msg)
        End
    End Sub

    ''' <summary>
    ''' Counts occurrences of pFnd in pS, ignoring case unless pCaps is False. Matches may overlap,
    ''' because each search restarts one character past the last hit: "AAA" searched for "AA" gives
    ''' 2. When pWhere holds something other than Nothing, it is reset and receives each 1-based
    ''' position followed by a comma, "1,2," in that example.
    ''' </summary>
    Public Function HowMany(ByRef pS As Object, _
                            ByRef pFnd As Object, _
                            Optional ByRef pWhere As Object = Nothing, _
                            Optional ByRef pCaps As Object = True) As Short
        On Error GoTo L0
        Dim X As Object = 1, OutN As Object = 0
        Dim S As String = ""
        Dim FindS As String = ""
        Dim RetryCnt As Short = 0
        Dim PrgSt As String = ""
        Dim p As String = ""
        Dim W As String = ""

        X = 1
        OutN = 0
        If Not IsNothing(pWhere) Then pWhere = ""


        S = pS
        FindS = pFnd
        If pCaps Then
            S = UCase(S)
            FindS = UCase(FindS)
        End If
        Do While X <> 0
            X = InStr(X, S, FindS)
            If X > 0 Then
                If Not IsNothing(pWhere) Then pWhere &= CStr(X) & ","
                OutN += 1
                X += 1
            End If
        Loop
        If Not IsNothing(pWhere) Then
        End If
        ' The Object count converts to Short here; a count above 32767 overflows into L0, which
        ' ends the process.
        HowMany = OutN
        Exit Function
L0: ' How Many
        Ern = Err.Number
        Erd = Err.Description
        Msg = "How Many  Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWriteBadEnd(Msg)
        End
    End Function

    ''' <summary>
    ''' Appends one line to a daily debug file, opening and closing it on every call so each line is
    ''' on disk at once. The name is fixed at the first call that finds Pth: Pth &amp;
    ''' "DebugObreRen" &amp; TheStore &amp; "_" &amp; yyyyMMdd &amp; ".log". Pth therefore needs a
    ''' trailing "\", and a run past midnight stays in the first day's file.
    ''' </summary>
    Public Function FnDebug(ByVal pID As String) As Boolean
        Dim i As Integer = 0
        Dim s As String = ""
        Dim TS As String = ""
        Dim T As String = ""
        Dim opt As String = ""
        Dim n As Double = 0
        ' Statics keep the file name, the fixed file number 5 and the time of the last write
        ' across calls; FileOpen fails if number 5 is already open elsewhere.
        Static pMyFFn As String = ""
        Static pMyFno As Integer = 5
        Static FirstOne As Boolean
        Static SerialBAL As Double = 0

        ' Messages that come before Pth is usable are kept here and written, prefixed "Held msg ",
        ' when the file is first opened.
        Static HeldMsgBALAR() As String
        Static HeldMsgBALNdx As Integer = -1
        Static Disabled As Boolean
        On Error GoTo L1

        If Disabled = True Then Return True

        If HeldMsgBALNdx < 0 Then
            HeldMsgBALNdx = 0
            ReDim HeldMsgBALAR(HeldMsgBALNdx + 10)
        End If
        If InStr(UCase(Pth), "PROGRAM FILES") > 0 Then
        End If
        TS = CStr(Format(Today(), "yyyyMMdd"))
        i = InStr(TS, "_")
        If i > 0 Then TS = Left(TS, i - 1)
        If TS <> "" Then TS = "_" & TS
        If pMyFFn = "" Then
            ' While no file name is fixed, each call holds its message, and the array grows to 10
            ' past the next index when it is full.
            If HeldMsgBALNdx > UBound(HeldMsgBALAR) Then ReDim Preserve HeldMsgBALAR(0 + HeldMsgBALNdx + 10)
            If Pth = "" Then
                Console.WriteLine(pID)
                HeldMsgBALAR(HeldMsgBALNdx) = pID
                HeldMsgBALNdx = HeldMsgBALNdx + 1
                ' A message box appears for every held message, so a run with no folder from PTH,
                ' OUTFFN or LOGFFN stops at each debug call until the box is answered.
                MsgBox("Debug Folder and Pth is blank")
                Return True
            End If
            If Not My.Computer.FileSystem.DirectoryExists(Pth) Then
                Console.WriteLine(pID)
                HeldMsgBALAR(HeldMsgBALNdx) = pID
                HeldMsgBALNdx = HeldMsgBALNdx + 1
                MsgBox("Debug Folder blank and path not found Pth=" & Pth)
                Return True
            End If
        End If

        If pMyFFn = "" Then

            s = "Started Bld=" & My.Application.Info.Version.ToString & " Path=" & Pth & " " & TheStore

            pMyFFn = Pth & "DebugObreRen" & TheStore & TS & ".log"
            FileOpen(pMyFno, pMyFFn, OpenMode.Append)
            ' The first write of a run puts the build version on its own line, before any held
            ' messages.
            PrintLine(pMyFno, My.Application.Info.Version.ToString)
        Else
            FileOpen(pMyFno, pMyFFn, OpenMode.Append)
        End If

        If FirstOne = False Then
            FirstOne = True
        Else
        End If
        If HeldMsgBALNdx > 0 Then
            For i = 0 To HeldMsgBALNdx - 1
                PrintLine(pMyFno, "Held msg " & HeldMsgBALAR(i))
            Next
            ReDim HeldMsgBALAR(0)
        End If
        HeldMsgBALNdx = 0

        n = 0
        ' The elapsed column is the number of seconds since the previous write, taken from Timer,
        ' which counts seconds since midnight. A last write at 36000.5 and a current Timer of
        ' 36002.75 print 2.2500, and the first line prints 0.0000.
        If SerialBAL > 0 Then
            n = DateAndTime.Timer - SerialBAL
        End If

        T = Today() & SP & TimeOfDay & SP & Format(n, "###0.0000") & SP
        ' Each line holds the date, the time, the elapsed seconds, the message and then WhereAt.
        PrintLine(pMyFno, T & pID & SP & WhereAt)
        If MyTesting Then

        End If
        FileClose(pMyFno)
        SerialBAL = DateAndTime.Timer
        Return True
        Exit Function


L1: ' FnDebug  err
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Fn debug Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        ' Errors whose description mentions access get no message box, only a Msg prefix naming
        ' permissions. In both cases the function returns False and the run goes on.
        If InStr(LCase(Erd), "access") = 0 Then
            MsgBox(Msg)
        Else
            Msg = "Access Error - This is a user permissions problem. " & Msg
        End If

        Return False
    End Function

    ''' <summary>
    ''' Replaces "~ObreRen.log" in XMLPath with one line, using file number 13. A missing ProdPath
    ''' only warns, and errors end the process.
    ''' </summary>
    Public Function StatusWriteTemp(ByVal pMsg As String)
        ' The name is the same one Main deletes at start.
        Dim FFn As String = XMLPath & "~" & StatusFn
        On Error GoTo L0
        If Not My.Computer.FileSystem.DirectoryExists(ProdPath) Then
            retB = MsgBox("Prodpath not found " & ProdPath)
        End If
        FnDebug("Status Write Temp - " & pMsg)
        FileOpen(13, FFn, OpenMode.Output)
        PrintLine(13, pMsg)
        FileClose(13)
        Return True
        Exit Function
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Status Write Temp  Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        ' StatusWriteBadEnd does not return, so this path sets no return value.
        StatusWriteBadEnd(Msg)

    End Function
    ''' <summary>
    ''' Writes pMsg as a line to StatusFFn and by default replaces the file. pOpen and pClose let a
    ''' caller keep file number pFno open across several calls, and pExit ends the process after the
    ''' write. When StatusFFn is empty, the name falls back to eBayServicesStatus.txt in XMLPath.
    ''' </summary>
    Public Function StatusWrite(ByVal pMsg As String, Optional ByVal pMode As OpenMode = OpenMode.Output, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Short = 3, Optional ByVal pExit As Boolean = False, Optional ByVal pAppend As Boolean = False) As Boolean
        If StatusFFn = NIL Then StatusFFn = XMLPath & "eBayServicesStatus.txt"
        Dim FFn As String = StatusFFn
        Dim Mode As OpenMode = pMode
        Dim sMsg As String = pMsg
        On Error GoTo L0
        If pAppend Then Mode = OpenMode.Append
        ' For CS the status file is a running log and is always appended to. Each line starts with
        ' the date and time. TransID and ItemID are added unless the message already names a TransID.
        If DoingFunction = DoingFunctCompleteSale Then
            Mode = OpenMode.Append
            sMsg = Now() & SP & pMsg
            ' Example: pMsg "0,OK" with TRANSID=7 and ITEMID=9 writes the current time, then "0,OK
            ' TransID=7 ItemID=9".
            If InStr(pMsg, "TransID=") = 0 Then
                sMsg = sMsg & " TransID=" & TransID & " ItemID=" & ItemID
            End If
        End If
        FnDebug("Status Write - " & sMsg & " " & FFn)
        ' With pOpen False, pFno must still be open from an earlier call that passed pClose False.
        If pOpen Then FileOpen(pFno, FFn, Mode)
        PrintLine(pFno, sMsg)
        If pClose Then FileClose(pFno)
        If MyTesting Then
        End If
        If pExit Then CloseEnd()
        Return True
        Exit Function
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Status Write err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        ' Errors are logged, printed and shown, then end the process; the handler does not call
        ' StatusWrite again.
        FnDebug(Msg)
        Console.WriteLine(Msg)
        MsgBox(Msg)
        CloseEnd()

    End Function
    ''' <summary>
    ''' Empties a late-bound collection by removing item 1 once for each item it had, then replaces
    ''' the caller's variable with a new Collection through ByRef. The first Remove error is kept in
    ''' Ern and Erd and ends the loop, and the replacement still happens.
    ''' </summary>
    Public Sub CollectionClear(ByRef pCol As Object)
        Dim I As Object
        ' Ern is cleared so that an earlier error does not stop the loop at once.
        Ern = 0
        On Error GoTo L0
        For I = 0 To pCol.count - 1
            If Ern <> 0 Then Exit For
            pCol.Remove(1)
        Next
        ' Error trapping is off from here, so a failure to create the Collection reaches the
        ' caller.
        On Error GoTo 0
        pCol = New Collection
        Exit Sub
L0:
        Ern = Err.Number
        Erd = Err.Description
        Resume Next
    End Sub

    ''' <summary>
    ''' End stops the process at once; Main's normal path finishes here, so no code after a CloseEnd
    ''' call runs.
    ''' </summary>
    Public Sub CloseEnd()
        On Error Resume Next
        End

    End Sub

    ''' <summary>
    ''' Splits pArgs on pDLM into pArgsAR, trims each entry and sets pArgsCnt to the upper bound,
    ''' not the count. Before splitting, the first "/DATA=" value goes into TokenID and the whole
    ''' /DATA= part is cut from pArgs, which is then written back. Text starting with ";" is
    ''' skipped, and the array and count keep the values they had.
    ''' </summary>
    Public Sub GetArgs(ByRef pArgsAR As String(), _
                       ByRef pArgs As String, _
                       ByRef pArgsCnt As Short, _
                       Optional ByVal pAppend As Boolean = False, _
                        Optional ByVal pDLM As String = "/")
        Dim FPF1 As String = ""
        Dim FPF2 As String = ""
        Dim Fpf3 As String = ""
        Dim FltCnt As Short = 0
        Dim ix As Integer = 0
        Dim ix1 As Integer = 0
        Dim i As Short = 0
        Dim j As Short = 0
        Dim DifCnt As Integer
        Dim ArgsTemp As Short = 0
        Dim Args As String
        Dim ArgsAR() As String = Nothing
        Dim ArgsTempAR() As String = Nothing
        Dim K As Short = 0
        Dim ArgsTempCnt As Short = 0
        Dim B As Boolean
        Dim WS As String = ""
        Dim O As String = ""
        Dim T As String = ""
        Args = pArgs
        On Error GoTo L0

        ArgsTemp = 0
        j = 0
        ' Append mode keeps existing entries: j stops at the first empty slot, the array grows by
        ' 30 when j is past 0, and new non-empty entries are copied from there on. pArgsCnt
        ' becomes the new upper bound with the empty slots counted, and SetArgs skips those.
        If pAppend Then
            ArgsTempAR = Split(pArgs, pDLM)
            ArgsTempCnt = UBound(ArgsTempAR)
            For j = 0 To UBound(pArgsAR)
                If pArgsAR(j) = NIL Then Exit For
            Next
            If j > 0 Then
                ReDim Preserve pArgsAR(UBound(pArgsAR) + 30)
            End If
        End If

        ix = 0
        ix1 = 0
        If Left(Args, 1) <> ";" Then
            WS = Args.ToUpper
            ' The search ignores case but needs the leading "/". The value runs to the next space
            ' or the end, so it cannot contain a space.
            ix = InStr(WS, "/DATA=")
            If ix > 0 Then
                ArgsTemp = ix + 6

                ix1 = InStr(ArgsTemp, WS, " ")
                If ix1 = 0 Then ix1 = Len(WS) + 1
                If ix1 > 0 Then
                    ' Trace: "/PTH=C:\x /DATA=abc /FUNCTION=O" finds "/DATA=" at 11, reads "abc"
                    ' from 17 up to the space at 20, and leaves Args as "/PTH=C:\x  /FUNCTION=O".
                    T = Trim(Mid(Args, ArgsTemp, ix1 - ArgsTemp))
                    TokenID = GetKeyFromData(T)
                    If TokenID = eBayMyeBayTokenId Then
                    Else
                        DifCnt = 0
                        If T = eBayMyeBayTokenId Then
                        Else
                            ReDim sAR3(Len(T))
                            For i = 0 To Len(T) - 1
                                sAR3(i) = Mid(T, i + 1, 1)
                            Next
                            ReDim sAR4(Len(eBayMyeBayTokenId))
                            For i = 0 To Len(eBayMyeBayTokenId) - 1
                                sAR4(i) = Mid(eBayMyeBayTokenId, i + 1, 1)
                            Next

                            If Len(T) <> Len(eBayMyeBayTokenId) Then
                            Else
                                If MyTesting Then
                                    DifCnt = 0
                                    ReDim sAR(Len(T))
                                    ReDim sAR2(Len(T))
                                    For i = 1 To Len(T) - 1
                                        If Mid(T, i, 1) <> Mid(eBayMyeBayTokenId, i, 1) Then
                                            sAR(i + 1) = Mid(T, i, 1)
                                            sAR2(i + 1) = Mid(eBayMyeBayTokenId, i, 1)
                                            DifCnt = DifCnt + 1
                                        End If
                                    Next

                                End If
                            End If
                        End If
                    End If
                    i = i

                    O = Left(WS, ix + 5) & "nnnn" & Mid(WS, ix1)
                    WS = O
                    i = i
                    ' Cutting at ix-1 and ix1 keeps the spaces on both sides, and the final Trim
                    ' removes them from the entries.
                    O = Left(Args, ix - 1) & Mid(Args, ix1)
                    Args = O

                End If
            End If
            WS = Args
            ' The leading delimiter is dropped so the first entry is not empty. In the trace, the
            ' split gives "PTH=C:\x  " and "FUNCTION=O" with count 1. With a two-character
            ' delimiter such as "$$" this test never matches, so the ini split keeps an empty
            ' first entry.
            If Left(WS, 1) = pDLM Then
                WS = Mid(WS, 2)
            End If

            If Not pAppend Then
                ' Split keeps empty pieces, so a doubled delimiter gives an empty entry, which
                ' SetArgs skips; a value that contains the delimiter is cut there.
                pArgsAR = Split(WS, pDLM)
                pArgsCnt = UBound(pArgsAR)
            Else
                For i = 0 To UBound(ArgsTempAR)
                    WS = Trim(ArgsTempAR(i))
                    If WS <> "" Then
                        pArgsAR(j) = Trim(ArgsTempAR(i))
                        j = j + 1
                    End If
                Next i
                pArgsCnt = UBound(pArgsAR)

            End If
        End If
        For i = 0 To pArgsCnt
            pArgsAR(i) = Trim(pArgsAR(i))
        Next
        pArgs = Args
        Exit Sub

L0: ' Get Args
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Args Err=" & Ern & " " & Erd & " " & WhereAt

        ' Outside testing, errors are shown and logged but the sub returns normally, so the caller
        ' gets whatever pArgsAR and pArgsCnt held at that point.
        If MyTesting Then
            Stop
            Exit Sub
            Resume
        End If
        Console.WriteLine(Msg)
        MsgBox(Msg)
        FnDebug(Msg)

    End Sub
    ''' <summary>
    ''' Applies each KEY=value entry of pArgsAR, from 0 through pArgsCnt, to module fields. Keys
    ''' ignore case, and the value is the text between the first and second "=". It returns False
    ''' with a 12 status when there are no entries or a key is unknown. An entry without "=" for a
    ''' key that needs a value raises an error, which writes a 16 status and ends the process.
    ''' </summary>
    Private Function SetArgs(ByVal pArgsAR() As String, _
                             ByVal pArgsCnt As Short) As Boolean
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim ix As Integer = 0
        Dim ix1 As Integer = 0
        Dim ix2 As Integer = 0
        Dim i2 As Short = 0
        Dim A As String = ""
        Dim ANew As String
        Dim ArgsTempAR() As String = Nothing
        Dim ArgsTemp As Short = 0
        Dim B As Boolean
        Dim WS As String = ""
        Dim S As String = ""
        Dim O As String = ""
        ArgsTemp = 0
        On Error GoTo L0
        ' pArgsCnt is the upper bound, so only a negative value means there are no parameters.
        If pArgsCnt < 0 Then
            StatusWrite("12,No Parameters", OpenMode.Output, True, True, 3)
            Return False
        End If

        ' Each call starts both arrays as one empty entry. When Main's ini pass runs, they
        ' therefore hold only what the ini gave, while ItemID and TransID keep the last value set.
        ReDim ItemIDAR(0)
        ReDim TransIDAR(0)
        A = ""
        Dim DT As DateTime
        For ArgsPtr = 0 To pArgsCnt
            ArgsTempAR = Split(pArgsAR(ArgsPtr), "=")
            ArgsTemp = UBound(ArgsTempAR)
            A = ArgsTempAR(0)
            If A = "" Then
                ix = ix
            ElseIf UCase(A) = "SYNCED" Then
                If ArgsTemp > 0 Then
                    SyncedStr = ArgsTempAR(1)
                Else
                    ' With no value, SYNCED stores the Boolean True converted to the string
                    ' "True".
                    SyncedStr = True
                End If

            ElseIf UCase(A) = "MAXFLDSIZE" Then
                ' Val reads leading digits, so "300x" gives 300; a result above 32767 overflows
                ' the Short and raises an error.
                MaxFldSize = Val(ArgsTempAR(1))
            ElseIf UCase(A) = "ZULU" Then
                ' The text is kept as given, so ZULU=Z stores "Z".
                Zulu = ArgsTempAR(1)
            ElseIf UCase(A) = "STORE" Then
                TheStore = ArgsTempAR(1)
                ix = ix
            ElseIf UCase(A) = "TIMEOUT" Then
                TimeToEnd = Val(ArgsTempAR(1))
            ElseIf UCase(A) = "FROMDATE" Then
                FromDateStr = ArgsTempAR(1)
            ElseIf UCase(A) = "TODATE" Then
                ToDateStr = ArgsTempAR(1)
            ElseIf UCase(A) = "ToSecsBack".ToUpper Then
                ToSecsBack = Val(ArgsTempAR(1))

            ElseIf UCase(A) = "PTH" Then
                ' A missing final "\" is added to PTH. It fills ProdPath only if
                ' ProdPath is still empty, while PRODPATH always overwrites it, so PRODPATH wins
                ' whatever the order.
                Pth = SlashAdd(ArgsTempAR(1))
                If ProdPath = NIL Then
                    ProdPath = Pth
                End If
            ElseIf UCase(A) = "XMLPATH" Then
                XMLPath = ArgsTempAR(1)
            ElseIf UCase(A) = "ORDERSTATUS" Then
                eBayOrderStatus = ArgsTempAR(1)
            ElseIf UCase(A) = "EntriesPerPage".ToUpper Then
                If IsNumeric(ArgsTempAR(1)) Then

                    ' IsNumeric checks the value and Val then normalises it, so " 25" is stored as
                    ' "25".
                    Constants.eBayPerPage = CStr(Val(ArgsTempAR(1)))
                Else
                    FnDebug("Set Args not numeric - using default " & Constants.eBayPerPage)
                End If

            ElseIf UCase(A) = "PRODPATH" Then
                ProdPath = ArgsTempAR(1)
            ElseIf UCase(A) = "OUTFFN" Then
                ' Trace: "C:\out\orders.xml" splits into "C:", "out" and "orders.xml"; blanking
                ' the last piece and joining gives "C:\out\", which becomes Pth if Pth is still
                ' empty. A bare file name has no "\" and leaves Pth alone.
                A = ArgsTempAR(1)
                sAR3 = Split(A, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = NIL
                    If Pth = NIL Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
                OutFFn = ArgsTempAR(1)
            ElseIf UCase(A) = "LOGFFN" Then
                ' LOGFFN names the status file and, like OUTFFN, fills Pth from its folder when
                ' Pth is still empty.
                StatusFFn = ArgsTempAR(1)
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = NIL
                    If Pth = NIL Then Pth = SlashAdd(Join(sAR3, "\"))
                End If
            ElseIf UCase(A) = "RUN" Then
                DoRun = True
            ElseIf UCase(A) = "DATA" Then
                S = ArgsTempAR(1)
                ' GetArgs cuts /DATA= from the command line before this point, so this entry
                ' normally comes from the ini.
                TokenID = GetKeyFromData(S)
                ix = ix
            ElseIf UCase(A) = "FILTER" Then
                ' Replaces Main's default PaidShipped list with the comma-separated values.
                Constants.FiltersAR = Split(ArgsTempAR(1), ",")
                ix = ix
            ElseIf UCase(A) = "FUNCTION" Then
                DoingFunction = ArgsTempAR(1)
                ix = ix
            ElseIf UCase(A) = "TRANSID" Then
                TransID = ArgsTempAR(1)
                TransIDAR = Split(TransID, ",")
                ix = ix
            ElseIf UCase(A) = "REFNO" Then
                RefNo = ArgsTempAR(1)
                ix = ix
            ElseIf UCase(A) = "VER" Then
                eBayVer = ArgsTempAR(1)
                ix = ix
            ElseIf UCase(A) = "ITEMID" Then
                ItemID = ArgsTempAR(1)
                ItemIDAR = Split(ItemID, ",")
                ix = ix
            ElseIf UCase(A) = "TRACKNO" Then
                eBayTrackNo = ArgsTempAR(1)
                ix = ix
            ElseIf UCase(A) = "SHIPDATE" Then
                WS = ArgsTempAR(1)

                ' A parseable date is read as local time and written in UTC as
                ' yyyy-MM-ddTHH:mm:ssZ. Text that already ends in "Z" and has "-" as its fifth
                ' character is kept as it is. Anything else becomes the current time in the same
                ' UTC form.
                If IsDate(WS) Then
                    DT = CDate(WS)
                    WS = Format(DT.ToUniversalTime, "yyyy-MM-ddTHH:mm:ssZ")
                Else
                    If Right(WS, 1) = "Z" And Mid(WS, 5, 1) = "-" Then
                        ix = ix
                    Else
                        DT = Now()
                        WS = Format(DT.ToUniversalTime, "yyyy-MM-ddTHH:mm:ssZ")
                    End If
                End If
                eBayShipDate = WS

                ix = ix
            ElseIf UCase(A) = "CARRIER" Then
                eBayCarrier = ArgsTempAR(1)
                ix = ix
            Else
                ' An unknown key writes a 12 status and skips the rest of the list. Main ends the
                ' run on this result for the command line.
                StatusWrite("12,Set Args Load wrong parameter " & A, OpenMode.Output, True, _
            True, 3)
                Return False
            End If

        Next
        ' Once XMLPath is filled this way it is no longer empty, so a later call that changes
        ' ProdPath leaves XMLPath as it was.
        If XMLPath = NIL Then XMLPath = ProdPath
        Return True
        Exit Function

L0: ' Set Args
        Ern = Err.Number
        Erd = Err.Description

        Msg = "Set Args Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        MsgBox(Msg)
        StatusWrite("16," & Msg, OpenMode.Output, True, _
                True, 3)
        End
    End Function
    ''' <summary>
    ''' Returns ps with one "\" added unless it already ends in one; empty text stays empty, so a
    ''' blank PTH gives a blank Pth.
    ''' </summary>
    Function SlashAdd(ByVal ps As Object) As String
        Dim s As String
        On Error GoTo L0
        s = ps

        If ps <> "" Then
            If Right(ps, 1) <> "\" Then
                s &= "\"
            End If
        End If
        Return s
        Exit Function
L0: '  Slash add
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Slash Add  Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        StatusWriteBadEnd(Msg)
    End Function

    ''' <summary>
    ''' Returns the DATA text unchanged as a String; GetArgs and SetArgs both store the result in
    ''' TokenID.
    ''' </summary>
    Private Function GetKeyFromData(ByVal TheKey As Object) As String
        Return CStr(TheKey)
    End Function
    ''' <summary>
    ''' Builds a "yyyyMMdd_HHmmss" stamp from pDt's date and pTm's time, each defaulting to now, and
    ''' also returns them as "yyyy-MM-dd" and "HH:mm:ss" through pOutDate and pOutTime. A non-empty
    ''' pDt or pTm that is not a date makes it return "" and leaves both outputs empty.
    ''' </summary>
    Public Function GetDateTimeString(ByRef pOutDate As String, ByRef pOutTime As String, _
                                      Optional ByVal pDt As String = "", _
                                      Optional ByVal pTm As String = "") As String
        Dim Tz As String = ""
        Dim Offset As Short = 0
        Dim EOD As String = ""
        Dim EOT As String = ""
        Dim D As Date
        Dim I As Integer
        Dim J As Integer
        Dim W As String
        Dim A As String

        Dim B As Boolean
        Dim i1 As Integer, i2 As Integer, i3 As Integer, i4 As Integer, i5 As Integer, i6 As Integer
        Dim j2 As Integer
        Dim wI As Integer
        Dim wS As String
        Dim X As String
        On Error GoTo L0
        Dim d1 As Date, t1 As Date
        Dim ms As String = ""
        pOutDate = ""
        pOutTime = ""
        If pDt <> NIL Then
            If Not IsDate(pDt) Then Return ""
        End If
        If pTm <> NIL Then
            If Not IsDate(pTm) Then Return ""
        End If
        d1 = Today()
        If pDt <> NIL Then d1 = pDt

        t1 = TimeOfDay
        If pTm <> NIL Then t1 = pTm

        ' The time passes through its string form and back through Hour, Minute and Second, which
        ' give 24-hour values: "9:05:07 PM" gives 21, 5 and 7, so X is "210507" and pOutTime is
        ' "21:05:07".
        W = t1
        ' Year, month and day are packed into one YYYYMMDD number, and its digits are sliced back
        ' out for pOutDate.
        I = Val(Format(Year(d1), "0000") & Format(Month(d1), "00") & Format(Day(d1), "00"))
        ' This overwrites the module's shared sAR array.
        sAR = Split(W, ":")
        wI = UBound(sAR)
        j2 = 0
        i3 = Hour(W)
        i4 = Minute(W)
        i5 = Second(W)
        X = Format(i3, "00") & Format(i4, "00") & Format(i5, "00")
        W = CStr(I) & "_" & X
        pOutDate = Left(CStr(I), 4) & "-" & Mid(CStr(I), 5, 2) & "-" & Right(CStr(I), 2)
        pOutTime = Left(X, 2) & ":" & Mid(X, 3, 2) & ":" & Right(X, 2)
        Return W

        Exit Function

L0: ' Get DateTime String
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Return ms
            Resume
        End If

        ' Outside testing, an error writes a 16 status and ends the process, so the empty return
        ' is not reached.
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        CloseEnd()
        Return ms
    End Function

End Module
