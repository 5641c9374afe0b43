' Converts SOAP or other XML order files into one tab-separated text file, with a header row of
' element paths and one row per order line item, and leaves a status log and a debug log. Main
' checks for the program folder and the key argument. DoTheConversion then reads the remaining
' comma-separated positional arguments, works out the data, product and XML folders, and passes
' first a template file and then each input through an XmlTextReader. DoTheOrderFile walks the
' nodes and keeps a stack of open element names; DoStuff, and DoTheAttributes for attributes,
' place each value in the column whose header path matches, and WriteRecs flushes an order when
' the order prefix or order node changes and at end of file. The column pointer ThePtr, the
' header, value and item arrays, and counters such as OrderCnt are module-level and carry over
' from the template pass into the inputs. Output is written under a "~" name and renamed when
' done, leaving a "code,message" line in the status file.
Imports System.Xml

Module XMLSoap2VALBEVO

    Public Const Comma As String = ","
    ''' <summary>
    ''' Split of DontUseTheseTagsForLookup on semicolons; once past the first order, a lookup path
    ''' containing any of these tags does not move the column pointer.
    ''' </summary>
    Public DontUseTheseTagsForLookupAR() As String
    Private FileNmPtr As Short
    Public Const t As String = vbTab
    Public Const TS2 As String = vbTab & vbTab
    Public Const TS5 As String = vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const TS10 As String = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const NIL As String = ""
    Public Const SP As String = " "
    Public Const NL As String = vbCrLf
    Public Const DQ As String = """"
    Public Const DDQ As String = """"""
    Public Const Copyright As String = "Copyright 2007-2009 by LorveTor Corp., Sampletown, USA. All Rights Reserved"
    ''' <summary>
    ''' ErrAR and ErrNoAR run in parallel, holding a message and its numeric code at the same index.
    ''' The last slot is the next free one: DoTheOrderFile's handler fills it and then grows both
    ''' arrays by one.
    ''' </summary>
    Public ErrAR() As String
    Public ErrNoAR() As Short
    Public Const BackSlash As String = "\"
    Public ArgsAR() As String
    Public Const Soap As String = "soap"
    ''' <summary>
    ''' Per-item values indexed (column, item). Columns grow by copying in GrowColumnArrays because
    ''' ReDim Preserve can change only the last dimension; item slots grow in DoStuff.
    ''' </summary>
    Private ItemsRecAR(,) As String
    Private InFFnAR() As String
    Public Ern As String
    Public Erd As String
    Public Msg As String
    ''' <summary>
    ''' Holds the last message box answer. DoTheOrderFile's handler also sets it to Yes to tell the
    ''' caller a failure was recoverable.
    ''' </summary>
    Public retB As Object
    Private DataPath As String
    ''' <summary>
    ''' True once the header row has been printed to output file 2. It is cleared whenever that file
    ''' is opened, so each output file gets one header.
    ''' </summary>
    Private HdrWrittenBol As Boolean
    Private XRsave As XmlTextReader
    Private XRLast As XmlTextReader
    Private XR As XmlTextReader
    Private Atr As XmlAttribute
    Private i As Integer
    Private i2 As Integer
    Private i3 As Integer
    Private i4 As Integer
    Private s As String
    Private Ss As String
    Private Sss As String
    Private S1 As String
    Private S2 As String
    Private S3 As String
    Private iHdr As UInteger
    Private iRec As UInteger
    ''' <summary>
    ''' Header path for each column, e.g. "Orders|Order|Buyer" joined with NameSep, filled as the
    ''' first order's nodes are read.
    ''' </summary>
    Private TagLastPerFileAR() As String
    ''' <summary>
    ''' Order-level value for each column, cleared at each order boundary.
    ''' </summary>
    Private RecAR() As String
    ''' <summary>
    ''' Current output column. DoStuff and DoTheAttributes advance it, path lookups move it forward,
    ''' and it is rewound to StartPtr for each order and to ItemRecPtr for each item.
    ''' </summary>
    Private ThePtr As Integer
    Private StartPtr As Integer = 0 ' column where the first order began
    Private Node As XmlNode
    Private VT As ValueType
    Private InstanceId As String
    Private Instance1Done As Boolean
    Private iET As UInteger
    ''' <summary>
    ''' Set by DoTheOrderFile for element and text nodes; tells DoStuff to store Rec in a column and
    ''' advance ThePtr.
    ''' </summary>
    Private DoBumpBol As Boolean
    ''' <summary>
    ''' Stack of open element names with the prefix stripped. iNmLastPerFile is its depth and the
    ''' index of the next free slot. Soap envelope nodes are never pushed.
    ''' </summary>
    Private NnmsLastTagPerFileAR() As String
    Private iNmLastPerFile As UInteger
    ''' <summary>
    ''' Stack depth recorded for each column when an element or attribute is placed there.
    ''' </summary>
    Private iNmsPerFileAR() As Integer
    ''' <summary>
    ''' Joined element paths seen in the current file. After the template pass the array is kept as
    ''' NmsAllAR for column lookups in later files.
    ''' </summary>
    Private NmsAllPerFileAR() As String
    Private ThisNmsNdx As Integer
    Private NmsAllAR() As String
    Private NmsLastPerFileAR() As String
    Private NnmsLastTagAllAR() As String
    Private iNmsAllAR() As Integer
    Private iNmLastAll As Integer
    Private OutFFn As String
    Private StatusFFn As String
    Private OutFFnNoExt As String
    Private sAR() As String
    Private sAR2() As String
    Private sAR3() As String
    Friend ExKey As String
    Public TheCmd As String

    ''' <summary>
    ''' Win32 Sleep, used to wait two seconds between retries on a locked file.
    ''' </summary>
    Public Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Binary zero characters are stripped from the input text before it is checked and rewritten.
    ''' </summary>
    Private BinZero As String = Chr(0)
    Public ReplaceCharsAR() As String = Split("ä,oa", Comma)
    Public D As Double = 0
    Public D1 As Double = 0
    Public D2 As Double = 0
    Public D3 As Double = 0
    Public D4 As Double = 0
    Public D5 As Double = 0
    ''' <summary>
    ''' Highest severity from skipped small files. It is reported with MaxErrStr in the per-file
    ''' status when each input has its own output.
    ''' </summary>
    Public MaxErrRet As Short = 0
    Public MaxErrStr As String = ""
    Public RunningSilentBol As Boolean = True
    Public L As Long = 0
    Public L1 As Long = 0
    Public L2 As Long = 0
    Private DebugFilesCnt As Long = 0
    Private DebugFFn As String = ""

    Public WinDir As String = "" ' System.Environment.GetEnvironmentVariable("WINDIR") has substitute path if it ever happens
    Public ProgramFiles As String = "" ' System.Environment.GetEnvironmentVariable("ProgramFiles")
    ''' <summary>
    ''' Default semicolon list for the lookup exclusion; argument 14 replaces it when not blank.
    ''' </summary>
    Public DontUseTheseTagsForLookup As String = "OrderLineItemInvoice;LineItemType"
    ''' <summary>
    ''' False finds orders by element prefix (OrderPrefix); True finds them by element name
    ''' (OrderNodeName).
    ''' </summary>
    Private DontUsePrefixBol As Boolean = False
    ''' <summary>
    ''' Counts orders over the whole run, template included, and is never reset between files, so
    ''' the template's first order is order 1.
    ''' </summary>
    Private OrderCnt As Short = 0
    Private OrderNodeName As String = ""
    Public OutputFileOpened As Boolean = False
    Public TemplateName As String = ""
    Public ProdPath As String = ""
    Public FillIt As String = Copyright & Copyright & Copyright & Copyright & Copyright & Copyright _
                            & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright
    Public fillit2 As String = Space(10001)
    Public ArgsPtr As Short = 0
    Public ArgsMax As Short = 0
    ''' <summary>
    ''' Start of the prefix that marks an order element, e.g. "q" matches "q0" and "q3".
    ''' </summary>
    Public OrderPrefix As String = "q"
    ''' <summary>
    ''' Label of the last step reached; it is appended to debug lines and error messages.
    ''' </summary>
    Public WhereAt As String = "Just Started"
    Public TheFn As String = ""
    Public TheFFn As String = ""
    Public StopOnErr As Boolean = False
    ''' <summary>
    ''' Set only by DoTheOrderFile's error handler. Together with a recorded code above 4 it ends
    ''' the run before the output is renamed.
    ''' </summary>
    Public AnyErrors As Boolean = False
    ''' <summary>
    ''' Suffix of the element name that starts one line item; each item becomes its own output row.
    ''' </summary>
    Private ItemsTag As String = "OrderLineItemItem"
    Private InItemsBol As Boolean = False
    Private ItemsCnt As Integer = 0
    Private InFFnFFns As String = ""
    Private InFFnCnt As Short = 0
    ''' <summary>
    ''' Column where the first item of the file began. Each later item start rewinds ThePtr here, so
    ''' all items share the same columns.
    ''' </summary>
    Public ItemRecPtr As Integer = 0
    Public DoEachFileSeparatelyBol As Boolean = False
    Private iNodeCnt As Integer = 0
    Private XMLPath As String = ""
    Private InFFNNoExt As String = ""
    Private InFnNoExt As String = ""
    Private FirstTag As String = ""
    Private MyPref As String = ""
    Private FirstPref As String = ""
    Private Rec As String = ""
    Private TagLast As String = ""
    Private HdrLast As String = ""
    Private ThisPrefix As String = ""
    Private SavePrefix As String = ""
    Private InstanceNo As String = ""
    Private EndTagAR(200) As String
    ''' <summary>
    ''' Separator used in header paths. Lookups in DoTheOrderFile join with a literal "|", so they
    ''' match stored paths only while this stays "|".
    ''' </summary>
    Private NameSep As String = "|"
    ''' <summary>
    ''' -333 and -355 are "no column found" markers; any value up to 0 makes DoTheOrderFile record
    ''' the path as new.
    ''' </summary>
    Private ThisHdrNdx As Integer = -4
    Private OutFn As String = "X"
    Private OutFnExt As String = "valbevo"
    Private OutFFnDone As String = ""
    Private OutFnNoExt As String = ""
    Private sarCnt As Short = 0
    Private sAR2Cnt As Short = 0
    Private sAR3Cnt As Short = 0
    Private AttrNmCnt As UInteger = 0
    Private InElementBol As Boolean = False
    Private hSar(10) As String
    Private XMLNS As String = "xmlns"
    ''' <summary>
    ''' An empty element yields no EndElement node, so this flag makes the next pass pop its name
    ''' from the stack.
    ''' </summary>
    Private PseudoEndTagBol As Boolean = False
    Private DoAttribs As Boolean = False
    Private WriteMTCols As Boolean = False
    Public AppPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Set when the program runs from a development folder (see Main). Error handlers then Stop and
    ''' Resume Next, the key becomes optional, and WriteRecs also writes the first order.
    ''' </summary>
    Public MyTesting As Boolean = False
    Public MyTesting2 As Boolean = False
    Public MyComputer As Boolean = False
    Public DoHdrNameChk As Boolean = False
    Public ReportErr As Boolean = True


    ''' <summary>
    ''' Entry point: checks for an installed program folder and the key, then hands the remaining
    ''' arguments to DoTheConversion.
    ''' </summary>
    Sub Main()
        Dim oLongOpt As String


        ' Makes any HTTPS connection in this process use TLS 1.2.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        WinDir = System.Environment.GetEnvironmentVariable("WINDIR")
        ProgramFiles = System.Environment.GetEnvironmentVariable("ProgramFiles")
        ReDim ErrAR(0)
        ReDim ErrNoAR(0)
        WhereAt = "Entry "

        DataPath = ""
        TheCmd = Command()
        oLongOpt = TheCmd
        ' A path containing \ACCNT\CODE\ switches on all three testing flags.
        If InStr(UCase(AppPath), "\ACCNT\CODE\") > 0 Then
            MyComputer = True
            MyTesting = True
            MyTesting2 = True
        End If
        WhereAt = "Main 1111"

        ' Ends quietly, without a status or log line, unless one of the three program folders
        ' exists.
        If Not My.Computer.FileSystem.DirectoryExists("C:\Program Files\LorveTor") _
          AndAlso Not My.Computer.FileSystem.DirectoryExists("C:\Program Files (X86)\LorveTor") _
          AndAlso Not My.Computer.FileSystem.DirectoryExists(ProgramFiles & "\LorveTor") _
        Then _
            Exit Sub
        ' Arguments are positional and separated by commas, not spaces. ArgsPtr starts at -1 and
        ' always points at the last argument consumed. An empty command line still yields one
        ' empty argument, so ExKey becomes "".
        ArgsAR = Split(TheCmd, Comma)
        ArgsMax = UBound(ArgsAR)
        ArgsPtr = -1
        If ArgsMax > ArgsPtr Then
            ExKey = ArgsAR(ArgsPtr + 1)
            ArgsPtr = ArgsPtr + 1
        End If

        ' check args
        If ExKey = "" And Not MyTesting Then
            Msg = "XMLSoap2tdt.exe Key Missing "
            MsgBox(Msg)
            End
            Exit Sub
        End If
        DoTheConversion()
    End Sub

    ''' <summary>
    ''' The rest of Main once the key check has passed: the arguments after the key, the paths, the
    ''' conversion of each input file and the status.
    ''' </summary>
    Friend Sub DoTheConversion()
        Dim lErrCnt As Short = 0
        Dim q As Integer
        Dim u As Integer
        Dim x As String
        Dim s As String
        Dim sRepl As String
        Dim sFix As String
        Dim sBak As String
        Dim sEnc As String
        Dim sKey As String
        Dim dd As Integer
        Dim m As Integer
        Dim y As Integer
        Dim r As Integer
        Dim i As Integer
        Dim j As Integer
        Dim ii As Short
        Dim StatusFirst As Boolean
        Dim DoWait As Boolean
        Dim DoE As String
        ' All errors go to L5, which retries locked files and otherwise writes status 16 and ends.
        On Error GoTo L5
        InFnNoExt = ""
        InFFNNoExt = ""
        ' Argument 1 is the input full path without extension. Its folder becomes DataPath with a
        ' trailing backslash, e.g. "C:\App\Data\Orders" gives "C:\App\Data\".
        If ArgsMax > ArgsPtr Then
            InFFNNoExt = ArgsAR(ArgsPtr + 1)
            ArgsPtr = ArgsPtr + 1
            sAR2 = Split(InFFNNoExt, BackSlash)
            q = UBound(sAR2)
            If q > 0 Then
                If q <= UBound(ArgsAR) Then
                    InFnNoExt = ArgsAR(q)
                    sAR2(q) = ""
                    DataPath = Join(sAR2, BackSlash)
                    If Right(DataPath, 1) <> BackSlash Then
                        DataPath = DataPath & BackSlash
                    End If
                End If
            End If
        End If
        ' Argument 2 is the output path without extension; only its last segment names the files.
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            OutFFnNoExt = ArgsAR(ArgsPtr)
        End If
        ' Argument 3 is a text file listing input full paths, one per line. When it is given,
        ' argument 1 is not checked for existence.
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            InFFnFFns = ArgsAR(ArgsPtr)
        End If
        ' Then in fixed order: 4 one output per input, 5 ItemsTag, 6 WriteMTCols, 7 attributes, 8
        ' OrderPrefix, 9 NameSep, 10 DoHdrNameChk, 11 ReportErr, 12 StopOnErr, 13 template, 14
        ' lookup exclusions, 15 name mode, 16 OrderNodeName, 17 DataPath. A flag is true when its
        ' text starts with T or t. A blank string argument sets "", except ItemsTag and the
        ' exclusion list, which keep their defaults.
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            DoEachFileSeparatelyBol = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            If ArgsAR(ArgsPtr) <> "" Then
                ItemsTag = ArgsAR(ArgsPtr)
            End If
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            WriteMTCols = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            DoAttribs = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            OrderPrefix = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            NameSep = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            DoHdrNameChk = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ReportErr = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            StopOnErr = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            TemplateName = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            If ArgsAR(ArgsPtr) <> "" Then
                DontUseTheseTagsForLookup = ArgsAR(ArgsPtr)
            End If
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ' Unlike the other flags, this compares the whole argument, so only "T" or "t" selects
            ' name mode.
            DontUsePrefixBol = UCase(ArgsAR(ArgsPtr)) = "T"
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            OrderNodeName = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ' Argument 17 overrides the folder taken from argument 1.
            DataPath = ArgsAR(ArgsPtr)
        End If
        WhereAt = "Main After Args "

        If DontUseTheseTagsForLookup <> "" Then
            DontUseTheseTagsForLookupAR = Split(DontUseTheseTagsForLookup, ";")
        End If
        ' E.g. "C:\Out\Orders" gives OutFnNoExt "Orders".
        If OutFFnNoExt <> "" Then
            OutFnNoExt = OutFFnNoExt
            sAR = Split(OutFFnNoExt, BackSlash)
            q = UBound(sAR)
            If q > 0 Then
                OutFnNoExt = sAR(q)
            End If
        End If
        ' Without a folder, it is taken from the input name, or else from the output name.
        ' Blanking the last segment before Join keeps a trailing backslash, so "C:\A\B" gives
        ' "C:\A\".
        If DataPath = "" Then
            x = InFFNNoExt
            If InFFNNoExt <> "" Then
                x = InFFNNoExt
            ElseIf OutFFnNoExt <> "" Then
                x = OutFFnNoExt
            End If
            sAR = Split(x, BackSlash)
            u = UBound(sAR)
            If u > 0 Then
                sAR(u) = ""
                DataPath = Join(sAR, BackSlash)
            End If
        End If
        ' ProdPath is DataPath with its last "Data" segment removed, searched from the end. E.g.
        ' "C:\App\Data\" splits to C:, App, Data, "" and gives "C:\App\\", and the doubled
        ' backslash is trimmed to "C:\App\". With no such segment, ProdPath stays DataPath.
        ProdPath = DataPath
        sAR3 = Split(DataPath, BackSlash)
        sAR3Cnt = UBound(sAR3)
        If sAR3Cnt > 0 Then
            sAR3Cnt = sAR3Cnt
            While Not sAR3Cnt < 1
                If UCase(sAR3(sAR3Cnt)) = "DATA" Then
                    sAR3(sAR3Cnt) = ""
                    ProdPath = Join(sAR3, BackSlash)
                    If Right(ProdPath, 1) <> BackSlash Then
                        ProdPath = ProdPath & BackSlash
                    End If
                    If Right(ProdPath, 2) = BackSlash & BackSlash Then
                        ProdPath = Left(ProdPath, Len(ProdPath) - 1)
                    End If
                    Exit While
                End If
                sAR3Cnt = sAR3Cnt - 1
            End While
        End If
        If ProdPath = "" Then
            sAR = Split(DataPath, BackSlash)
            sarCnt = UBound(sAR)
            If sarCnt > 0 Then
                If UCase(sAR(sarCnt)) = "DATA" Then
                    sAR(sarCnt) = ""
                    Dim SharedPath As String = Join(sAR, BackSlash)
                    ProdPath = SlashAdd(SharedPath)
                End If
            End If
            ProdPath = DataPath
        End If

        ' The template is loaded from ProdPath\XMLs\ when that folder exists, and otherwise from
        ' ProdPath itself.
        If XMLPath = "" Then
            XMLPath = ProdPath & "XMLs\"
        End If

        If Not My.Computer.FileSystem.DirectoryExists(XMLPath) Then
            XMLPath = ProdPath
        End If

        ' A blank template argument falls back to a fixed template file name.
        If TemplateName = "" Then
            FnDebug("Template name was blank, using ChannelAdvisors")
            TemplateName = "ChannelAdvisorsTemplate.XML"
        End If

        dd = Day(Today)
        m = Month(Today)
        y = Year(Today)


        r = dd * 3 + (m + 1) * 4 + y - 9
        sKey = Mid(ExKey, 3, Len(ExKey) - 4)
        FnDebug("Enter ")
        WhereAt = "Main 3333 " & ProdPath


        ' Status file: ProdPath plus the assembly product name, the output base name and ".log".
        ' StatusWrite opens it in Output mode by default, so each call replaces the previous line
        ' and the file ends up holding the last status.
        StatusFFn = ProdPath & My.Application.Info.ProductName & OutFnNoExt & ".log"
        FnDebug("Status FFn=" & StatusFFn)

        ' In single-input mode ".xml" is appended to argument 1; a missing file writes status 8
        ' and leaves this sub.
        If InFFNNoExt <> "" _
            AndAlso InFFnFFns = "" _
        Then
            If Not My.Computer.FileSystem.FileExists(InFFNNoExt & ".xml") Then
                StatusWrite("8, Not Found " & InFFNNoExt & ".xml")
                If ReportErr Then
                    MsgBox("File does not exists (12A)" _
                           & InFFNNoExt & ", status in " _
                           & StatusFFn)
                End If
                Exit Sub
            End If
        End If
        WhereAt = "Main 4444 " & InFFnFFns
        If InFFnFFns <> "" Then
            WhereAt = "Main 4444AAAA " & InFFnFFns
            If Not My.Computer.FileSystem.FileExists(InFFnFFns) Then
                StatusWrite("8, Not Found In File Name Files " & InFFnFFns)
                Exit Sub
            End If
            WhereAt = "Main 4444BBB " & InFFnFFns
            ' Blank lines are not counted, so the next line overwrites their slot. The array
            ' starts with 31 slots and grows to 20 past the count when full; the final ReDim
            ' leaves one empty slot after the last name.
            FileOpen(5, InFFnFFns, OpenMode.Input)
            InFFnCnt = 0
            ReDim InFFnAR(InFFnCnt + 30)
            While Not EOF(5)
                If InFFnCnt > UBound(InFFnAR) Then
                    ReDim Preserve InFFnAR(InFFnCnt + 20)
                End If
                InFFnAR(InFFnCnt) = LineInput(5)
                If InFFnAR(InFFnCnt) <> "" Then
                    InFFnCnt = InFFnCnt + 1
                End If
            End While
            WhereAt = "Main 4444CCCC " & InFFnFFns
            FileClose(5)
            ReDim Preserve InFFnAR(InFFnCnt)
            WhereAt = "Main 4444DDDD " & InFFnFFns
            FnDebug("File Names " & InFFnCnt)
        End If
        WhereAt = "Main 4444ZZZZ " & InFFnFFns

        ' OutFn is never blank in this module, so the base name comes from OutFnNoExt.
        x = InFnNoExt
        If OutFn <> "" Then
            x = OutFnNoExt
        End If
        ' Output is written under a "~" name and moved to the final name only when finished, so
        ' the caller never picks up a partial file. The old finished file is deleted first because
        ' MoveFile fails when the destination exists. For example, DataPath "C:\App\Data\" and
        ' output "Orders" give "C:\App\Data\~Orders.valbevo", then "C:\App\Data\Orders.valbevo".
        OutFFn = DataPath & "~" & x & "." & OutFnExt
        OutFFnDone = DataPath & x & "." & OutFnExt
        FnDebug("Kill " & OutFFnDone)
        ' An error from Kill goes to L5, where error 55 is retried; a file that survives the
        ' delete is only logged.
        If (My.Computer.FileSystem.FileExists(OutFFnDone)) Then
            WhereAt = "Main 545454 Try to delete old " & OutFFnDone
            Kill(OutFFnDone)
            WhereAt = "Main 545454 B" & OutFFnDone
            If (My.Computer.FileSystem.FileExists(OutFFnDone)) Then
                FnDebug("Still there " & OutFFnDone)
            Else
                FnDebug("Main Deleted " & OutFFnDone)
            End If
        End If

        ' Without a list file, the single input becomes the only list entry, e.g.
        ' "C:\App\Data\Orders.xml".
        If InFFnCnt = 0 Then
            ReDim InFFnAR(0)
            InFFnAR(0) = InFFNNoExt & ".xml"
            InFFnCnt = 1
        End If

        Static MyFirstTime As Boolean = False
        ' The replacement table must be loaded before ReplaceBadChars cleans any UTF-8 input.
        LoadReplaceCharsDat()


        ' Reset before the template pass; the L4 block replaces them with the arrays built while
        ' reading the template.
        ReDim NnmsLastTagAllAR(200)
        ReDim iNmsAllAR(200)
        ReDim NmsAllAR(200)
        iNmLastAll = 0
        HdrWrittenBol = False
        ' Pass -1 reads the template, whose first order sets up the header columns and lookup
        ' paths; passes 0 onward read the inputs. This FileNmPtr is the loop's own local.
        For FileNmPtr As Short = -1 To InFFnCnt - 1 Step 1
            WhereAt = "Main Template Name " & FileNmPtr


            If FileNmPtr = -1 Then

                FnDebug("Doing " & FileNmPtr)
                TheFFn = XMLPath & TemplateName
                ' A missing template is only logged: the pass jumps to L4 and the inputs are read
                ' without it.
                If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                    FnDebug("Template file not found " & TheFFn)
                    GoTo L4
                End If
                FnDebug("Template full name=" & TheFFn)
            Else
                TheFFn = InFFnAR(FileNmPtr)

            End If
            WhereAt = "Main File from FileNm " & FileNmPtr
            FnDebug("Doing " & TheFFn)
            ' Checked for the template as well. A missing file writes status 8, and End stops the
            ' process at once.
            If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                Msg = "File not found from FileNames File=" & TheFFn
                StatusWrite("8," & Msg)
                End
                Exit Sub
            End If
            L2 = (My.Computer.FileSystem.GetFileInfo(TheFFn).Length)
            ' Files under 60 bytes are skipped. With ReportErr the user may stop (status 12);
            ' otherwise severity 1 and the message are kept in MaxErrRet and MaxErrStr.
            If L2 < 60 Then
                Msg = "File size is too small/empty size=" & L2 & " File=" & TheFFn
                FnDebug(Msg)
                If ReportErr Then
                    retB = MsgBox(Msg & vbNewLine & "Continue?", MsgBoxStyle.YesNo)
                    If retB = MsgBoxResult.No Then
                        StatusWrite("12, " & Msg)
                        End
                    End If
                End If
                If 1 > MaxErrRet Then
                    MaxErrRet = 1
                End If
                MaxErrStr = MaxErrStr & Msg & " "
                GoTo L4
            End If
            WhereAt = "Main XmlTextReader " & TheFFn
            DebugFFn = TheFFn
            ' The whole file is read as text so it can be cleaned; the XML reader later reopens
            ' the file by name.
            Dim oFS As New IO.FileStream(TheFFn, IO.FileMode.Open, IO.FileAccess.Read)
            Dim oTR As New IO.StreamReader(oFS)
            s = oTR.ReadToEnd
            oTR.Close()
            oFS.Close()

            ' Line breaks are removed and tabs turned into spaces. This flattened text reaches
            ' disk only if the UTF-8 cleaning below changes something.
            sRepl = Replace(s, vbNewLine, "")
            sRepl = Replace(sRepl, vbCr, "")
            sRepl = Replace(sRepl, vbLf, "")
            sRepl = Replace(sRepl, vbTab, " ")
            s = sRepl
            If s <> sRepl Then
                i = i
            End If


            sFix = s

            ' remove binary zero on some files
            sFix = Replace(sFix, BinZero, "")
            s = sFix
            ' Only files mentioning UTF-8, in any case, are cleaned. If ReplaceBadChars changes
            ' anything, the original is copied to a "~" name in the same folder, e.g.
            ' "C:\In\a.xml" to "C:\In\~a.xml", and the cleaned, flattened text overwrites the
            ' input.
            If InStr(UCase(s), "UTF-8") > 0 Then
                sFix = ReplaceBadChars(sFix)
                If s <> sFix Then
                    sAR = Split(TheFFn, BackSlash)
                    sarCnt = UBound(sAR)
                    If sarCnt > -1 Then
                        sAR(sarCnt) = "~" & sAR(sarCnt)
                    End If
                    sBak = Join(sAR, BackSlash)

                    FnDebug("Rename changed file " & sBak)
                    If My.Computer.FileSystem.FileExists(sBak) Then
                        Kill(sBak)
                    End If
                    My.Computer.FileSystem.CopyFile(TheFFn, sBak)

                    sEnc = ""
                    ' The encoding suffix runs from the first lowercase "utf-" to the next double
                    ' quote, e.g. encoding="utf-8" gives "8". Both branches write the text the
                    ' same way.
                    i = InStr(s, "utf-")
                    If i > 0 _
                        Then
                        i = i + Len("utf-")
                        j = InStr(i, s, Chr(34))
                        If j > 0 Then
                            sEnc = Mid(s, i, j - i)
                        End If
                    End If
                    If sEnc = "8" Then
                        My.Computer.FileSystem.WriteAllText(TheFFn, sFix, False)
                    Else
                        Dim outStream As Integer = FreeFile()
                        My.Computer.FileSystem.WriteAllText(TheFFn, sFix, False)
                    End If
                    s = sFix
                End If
            End If
            XR = New XmlTextReader(TheFFn)
            ' With no resolver, external DTDs and entities are not fetched; only significant
            ' whitespace comes back as nodes.
            XR.XmlResolver = Nothing
            XR.WhitespaceHandling = WhitespaceHandling.Significant


            ' Output file 2 is opened under the "~" name on the first pass, template included, and
            ' stays open across inputs unless each input gets its own file.
            If Not OutputFileOpened Then
                WhereAt = "Main FileOpen 2 " & OutFFn
                FileOpen(2, OutFFn, OpenMode.Output)
                OutputFileOpened = True
                HdrWrittenBol = False
            End If

            Dim sReason As String = ""
            If DoTheOrderFile(sReason) Then
                FnDebug("Orders Done OK ")
                DebugFilesCnt = DebugFilesCnt + 1
                ' In per-input mode the file is closed only after inputs, so anything the template
                ' pass writes, such as the header, goes into the first input's file. Input 0 keeps
                ' the unnumbered name.
                If DoEachFileSeparatelyBol Then

                    If FileNmPtr >= 0 Then
                        FileClose(2)
                        OutputFileOpened = False
                        ' Each input after the first gets its own numbered name, e.g. "out1.valbevo".
                        If FileNmPtr > 0 Then OutFFnDone = DataPath & OutFnNoExt & FileNmPtr & "." & OutFnExt
                        If FileNmPtr > 0 And My.Computer.FileSystem.FileExists(OutFFnDone) Then Kill(OutFFnDone)
                        ' Resume Next turns a failed rename into status 20 instead of sending it
                        ' to L5.
                        On Error Resume Next
                        My.Computer.FileSystem.MoveFile(OutFFn, OutFFnDone)
                        Ern = Err.Number
                        Erd = Err.Description
                        On Error GoTo L5
                        FnDebug("Renaming " & OutFFnDone & Ern & " " & Erd)

                        ' Status is "0,OK " or the highest small-file severity with its messages.
                        If Ern = 0 Then
                            If MaxErrRet = 0 Then
                                StatusWrite("0,OK ")
                            Else
                                StatusWrite(MaxErrRet & ", " & MaxErrStr)
                            End If
                        Else
                            StatusWrite("20, Rename failed " & OutFFnDone & " " & Ern & " " & Erd)
                        End If
                    End If
                End If
            Else ' Not DoTheOrderFile
                ' if here then continue prompt on errors and user selected yes to continue
                If retB = MsgBoxResult.Yes Then
                    FnDebug("Failed on " & TheFFn & " " & Erd)
                Else
                    ' Otherwise status 12 is written, and the message and code go into the free
                    ' last slot of ErrAR and ErrNoAR without growing them.
                    WhereAt = "Main Failure " & Msg
                    FnDebug("Do the Order Failed" & Msg)
                    StatusWrite("12,Failure " & Msg)
                    ErrAR(UBound(ErrAR)) = Msg & " " & TheFFn
                    ErrNoAR(UBound(ErrAR)) = 12
                    If StopOnErr Then ' in case stop on err set, should not if here
                        Exit Sub
                    End If
                End If
            End If
' Reached after every pass, including passes skipped by GoTo.
L4:
            If XR IsNot Nothing Then XR.Close()
            ' After the template pass, its path list, name stack and depths become the "All"
            ' arrays. DoTheOrderFile ReDims the per-file arrays at each start, which creates new
            ' arrays, so these keep the template's contents.
            If FileNmPtr = -1 Then
                WhereAt = "FileNmPtr "
                NmsAllAR = NmsAllPerFileAR
                NmsLastPerFileAR = NmsLastPerFileAR
                NnmsLastTagAllAR = NnmsLastTagPerFileAR
                iNmLastAll = iNmLastPerFile
                iNmsAllAR = iNmsPerFileAR
            End If
        Next

        WhereAt = "FileNmPtr Done "
        ' ii becomes the highest recorded error code: 4 marks recoverable parse errors and 12
        ' failures.
        ii = 0
        For i = 0 To UBound(ErrAR)
            If ErrNoAR(i) > ii Then
                ii = ErrNoAR(i)
            End If
        Next
        Msg = ""
        ' A code above 4 after a parse error lists all errors, writes that code as the status and
        ' ends the run; the output then stays under its "~" name.
        If AnyErrors AndAlso ii > 4 Then
            StatusFirst = True
            DoWait = True
            For i = 0 To UBound(ErrAR)
                If i > 0 Then
                    StatusFirst = False
                End If
                If i = UBound(ErrAR) - 1 Then
                    DoWait = True
                End If
                Msg = Msg & ErrNoAR(i) & " " & ErrAR(i) & " "
                WhereAt = "StatusWrite " & StatusFirst & " " & DoWait
            Next
            If Msg <> "" Then
                FnDebug(Msg)
                If ReportErr Then
                    MsgBox(Msg)
                End If
                s = ii
                If ii = 0 Then
                    s = "20"
                End If
                StatusWrite(s & "," & Msg)
            End If
            WhereAt = "ErrAR "
            FnDebug("Complete AnyErrors=" & AnyErrors & " " & UBound(ErrAR) _
                    & " Max Err=" & ii)
            End
        End If
        WhereAt = "FileNmPtr DoEachFileSeparatelyBol "
        ' Combined mode closes and renames the single output here. Status is "0,OK", or
        ' "4,WARNING" with the error list when the worst code is 4, or 20 if the rename failed.
        If Not DoEachFileSeparatelyBol Then
            FileClose(2)
            OutputFileOpened = False
            WhereAt = "FileNmPtr MoveFile " & OutFFn & " " & OutFFnDone
            On Error Resume Next
            My.Computer.FileSystem.MoveFile(OutFFn, OutFFnDone)
            Ern = Err.Number
            Erd = Err.Description
            On Error GoTo L5
            For i = 0 To UBound(ErrAR)
                Msg = Msg & ErrNoAR(i) & " " & ErrAR(i) & " "
            Next
            FnDebug("Renaming (2) " & OutFFnDone & " " & Ern & " " & Erd)
            DoE = ",OK"
            If Ern = 0 Then
                If ii = 4 Then
                    DoE = "," _
                      & "WARNING " & Msg
                End If
                StatusWrite(ii & DoE)
            Else
                StatusWrite("20, Rename (2) failed " & OutFFnDone & " " & Ern & " " & Erd & Msg)
            End If

        End If
        FnDebug("Complete (2) AnyErrors=" & AnyErrors & " " & UBound(ErrAR) _
                    & " Max Err=" & ii)
        WhereAt = "Complete AnyErrors "

        Exit Sub
' L5 shows its message box even when ReportErr is off. In testing, the debugger stops and
' execution resumes after the failing line.
L5:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Main Err=" & Ern & " " & Erd & " " & WhereAt
        MsgBox(Msg)
        FnDebug("ErrX " & Msg)
        If MyTesting Then
            Stop
            Resume Next
        End If
        ' lErrCnt counts every error in this call. For error 55, the first three errors wait two
        ' seconds and Resume retries the same statement; after that the user chooses to retry or
        ' quit. Any other error writes status 16 and ends the run.
        lErrCnt = lErrCnt + 1
        If Ern = 55 Then
            If lErrCnt < 4 Then
                FnDebug(Msg & " retry " & lErrCnt)
                Sleep(2000)
                Resume
            End If
            Msg = "A file is being locked by another process. Retry/Continue?" & vbNewLine _
                    & "Please free file then click on YES, No will terminate" & vbNewLine _
                    & Msg
            retB = MsgBox(Msg, vbYesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        StatusWrite("16,Error " & Msg)
        End
        Exit Sub

    End Sub


    ''' <summary>
    ''' Reads one file through XR, placing each value in a column, and flushes an order whenever the
    ''' next begins and at end of file. Returns True on success. On a handled error it returns
    ''' False, with retB set to Yes when the caller should only log it.
    ''' </summary>
    Private Function DoTheOrderFile(Optional ByRef pOutReason As String = "") As Boolean
        Dim MUV As Integer
        On Error GoTo L5
        ' Per-file state is reset here. OrderCnt, FirstPref, MyPref, SavePrefix, StartPtr and
        ' HdrWrittenBol carry over from earlier files, the template included.
        retB = 0
        pOutReason = ""
        InItemsBol = False
        ThePtr = 0
        iET = 0
        InstanceId = "q"
        Instance1Done = False
        DoBumpBol = False
        ReDim TagLastPerFileAR(100)
        ReDim RecAR(UBound(TagLastPerFileAR))
        ItemRecPtr = 0
        iNodeCnt = 0
        ItemsCnt = -1
        ' Starts at 101 columns by 11 items; both dimensions grow as needed.
        ReDim ItemsRecAR(100, 10)
        ReDim NnmsLastTagPerFileAR(200)
        ReDim iNmsPerFileAR(200)
        ReDim NmsAllPerFileAR(200)
        iNmLastPerFile = 0
        ThisNmsNdx = -333
        ThisHdrNdx = -333
        InElementBol = False
        iNodeCnt = 0
        Dim bRet As Boolean
        Dim q As Integer
        Dim s As String
        Dim i As Short
        Dim ix As Integer
        Dim zt As XmlNodeType
        Dim myatt As Boolean
        Dim itest As Long = 0
        While XR.Read()
            itest = itest + 1
            If iNodeCnt >= 51 Then
                MUV = MUV
            End If
            If InStr(XR.Value, "4048034") > 0 Then
                MUV = MUV
            End If
            XRLast = XR
            iNodeCnt = iNodeCnt + 1
            ThisPrefix = XR.Prefix ' e.g q3,ns,soap,soapenc ect (i think xsi should not be here)

            ' In prefix mode an order is an element whose prefix starts with OrderPrefix, for
            ' example "q" matching "q3". Each change of prefix counts a new order. In name mode
            ' the start tag of the node named OrderNodeName marks it.
            If (Not DontUsePrefixBol AndAlso ThisPrefix <> "" AndAlso Left(ThisPrefix, Len(OrderPrefix)) = OrderPrefix) _
                OrElse (DontUsePrefixBol AndAlso XR.Name = OrderNodeName AndAlso XR.NodeType <> XmlNodeType.EndElement) _
            Then
                ' FirstPref records the first order prefix of the run. DoStuff builds header paths
                ' only for nodes with that prefix (DoTheAttributes also for unprefixed ones), so
                ' the headers come from the first order.
                MyPref = ThisPrefix
                If FirstPref = "" _
                    AndAlso MyPref <> "" Then
                    FirstPref = MyPref
                End If
                If (Not DontUsePrefixBol AndAlso ThisPrefix <> SavePrefix) _
                    OrElse (DontUsePrefixBol AndAlso XR.Name = OrderNodeName) _
                Then
                    ' In prefix mode the count rises when the prefix differs from the last one,
                    ' e.g. q1 then q2. In name mode it rises at each order start tag.
                    OrderCnt = OrderCnt + 1
                    If OrderCnt = 1 Then StartPtr = ThePtr
                End If
            End If

            s = XR.Name
            If s = "BillingInfo" Then
                MUV = MUV
            End If
            If Right(s, Len(ItemsTag)) = ItemsTag _
                AndAlso XR.NodeType <> XmlNodeType.EndElement Then
                MUV = MUV
            End If

            zt = XR.NodeType
            Dim sLocal As String = ""
            Dim x As String = ""
            Dim sJoin As String = ""

            ' Each item start tag adds an item slot. Once ItemRecPtr is set, it also rewinds
            ' ThePtr there: e.g. with ItemRecPtr 12, the second item's first field goes back to
            ' column 12.
            If Right(XR.LocalName, Len(ItemsTag)) = ItemsTag _
                And Not XR.NodeType = XmlNodeType.EndElement Then
                ItemsCnt = ItemsCnt + 1
                If ItemRecPtr <> 0 Then
                    ThePtr = ItemRecPtr
                End If
            End If

            If ThisPrefix = "q20" Then
                MUV = MUV
            End If
            ' Order boundary. In prefix mode it is a non-blank prefix that differs from a saved
            ' order prefix, e.g. q1 then q2 or soap; in name mode it is both the start and end tag
            ' of OrderNodeName. WriteRecs writes the finished order, then values and items are
            ' cleared and ThePtr returns to StartPtr. A second flush with nothing collected writes
            ' nothing, since ItemsCnt is -1.
            If SavePrefix <> "" Or DontUsePrefixBol Then
                If (Not DontUsePrefixBol AndAlso ThisPrefix <> SavePrefix _
                    AndAlso ThisPrefix <> "" _
                    AndAlso Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix) _
                    OrElse (DontUsePrefixBol AndAlso XR.Name = OrderNodeName) _
                Then
                    WriteRecs()
                    ReDim RecAR(UBound(RecAR))
                    ReDim ItemsRecAR(UBound(ItemsRecAR, 1), UBound(ItemsRecAR, 2))
                    ItemsCnt = -1
                    ThePtr = StartPtr

                ElseIf Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix _
                    AndAlso s <> "" _
                    AndAlso InItemsBol _
                    AndAlso XR.NodeType <> XmlNodeType.EndElement _
                Then
                    sAR3 = NnmsLastTagPerFileAR
                    ReDim Preserve sAR3(iNmLastPerFile - 1)
                    sJoin = Join(sAR3, "|")
                    sLocal = XR.LocalName
                    For ix = 0 To UBound(NmsAllPerFileAR)
                        If NmsAllPerFileAR(ix) = "" Then
                            Exit For
                        End If
                        x = NmsAllPerFileAR(ix)
                        If sJoin = x _
                            AndAlso Right(sLocal, Len(ItemsTag)) = ItemsTag Then
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Blank prefixes, such as those on text nodes, do not replace SavePrefix, so they
            ' never count as a change.
            If ThisPrefix <> "" Then
                SavePrefix = ThisPrefix
            End If

            myatt = XR.HasAttributes

            If XR.NodeType <> XmlNodeType.Attribute _
                AndAlso AttrNmCnt > 0 Then AttrNmCnt = 0
            ' Pops the empty element flagged in the previous pass; DoStuff has already used the
            ' stack with it on top.
            If PseudoEndTagBol Then
                iNmLastPerFile = iNmLastPerFile - 1
                NnmsLastTagPerFileAR(iNmLastPerFile) = ""
            End If
            PseudoEndTagBol = False

            s = UCase(XR.Name)

            ' The first item element sets ItemRecPtr to the current column. Item mode lasts until
            ' an end tag containing ItemsTag.
            If InStr(s, UCase(ItemsTag)) > 0 _
               AndAlso XR.NodeType = XmlNodeType.Element Then
                If Not InItemsBol Then
                    If ItemRecPtr = 0 Then
                        ItemRecPtr = ThePtr
                    End If
                End If

                InItemsBol = True
            End If

            If TagLast <> "" Then
                HdrLast = TagLast
            End If


            Select Case XR.NodeType
                ' Read does not stop on attribute nodes, so attribute values come through
                ' DoTheAttributes instead.
                Case XmlNodeType.Attribute
                    AttrNmCnt = AttrNmCnt + 1
                    sAR = Split(TagLast, ":")
                    q = UBound(sAR)

                    If q > 0 Then
                        If sAR(0) = XMLNS _
                            And sAR(1) <> Soap Then
                            MyPref = sAR(1)
                            TagLast = sAR(0)
                        End If
                    End If
                Case XmlNodeType.Element
                    InElementBol = True
                    TagLast = XR.Name
                    Rec = ""
                    If InItemsBol Then
                        MUV = MUV
                    End If
                    If InStr(XR.Name, ItemsTag) > 0 Then
                        MUV = MUV
                    End If
                    ' DoTheAttributes overwrites TagLast, so the element's name is saved and
                    ' restored. Attributes are handled before the element is pushed, so their
                    ' paths hang off the parent.
                    Dim sTagLast As String = TagLast
                    If XR.HasAttributes Then
                        DoTheAttributes()
                    End If
                    TagLast = sTagLast
                    ' E.g. "q3:Name" with MyPref "q3" becomes "Name".
                    If ThisPrefix <> "" And ThisPrefix = MyPref Then
                        TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
                    End If
                    ' Soap envelope nodes are neither pushed here nor popped at the end tag or as
                    ' an empty element's pseudo end tag, because all three places use the same
                    ' test. This keeps iNmLastPerFile balanced.
                    If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap Then
                        If iNmLastPerFile > UBound(NnmsLastTagPerFileAR) Then
                            ReDim Preserve NnmsLastTagPerFileAR(iNmLastPerFile + 10)
                        End If
                        If ThePtr > UBound(iNmsPerFileAR) Then
                            ReDim Preserve iNmsPerFileAR(ThePtr + 10)

                        End If
                        ' Pushes the element: its name goes on the stack, and the depth before the
                        ' push is stored for column ThePtr.
                        iNmsPerFileAR(ThePtr) = iNmLastPerFile
                        If MyTesting Then
                            If InStr(TagLast, "SKU") > 0 Then
                                MUV = MUV
                            End If
                        End If
                        NnmsLastTagPerFileAR(iNmLastPerFile) = TagLast

                        iNmLastPerFile = iNmLastPerFile + 1
                    End If
                    ThisNmsNdx = -355
                    ThisHdrNdx = -355

                    ' sAR3 starts as the same array, but ReDim Preserve makes a trimmed copy, so
                    ' the stack keeps its size. sJoin is the path of open elements including this
                    ' one, e.g. "Orders|Order|Buyer"; at depth 0 it is "".
                    sAR3 = NnmsLastTagPerFileAR
                    ReDim Preserve sAR3(iNmLastPerFile - 1)
                    sJoin = Join(sAR3, "|")
                    If InStr(sJoin, UCase(ItemsTag)) > 0 _
                        Or InStr(sJoin, UCase("OrderLineItemItem")) > 0 _
                        Then
                        MUV = MUV
                    End If
                    If MyTesting Then
                        If InStr(sJoin, "BillingInfo") > 0 Then
                            MUV = MUV
                        End If
                    End If
                    If OrderCnt = 2 Then
                        MUV = MUV
                    End If
                    ' Looks for a column whose header path equals sJoin. A match records the
                    ' column and moves ThePtr forward to it, never back, unless the path holds an
                    ' excluded tag after the first order. E.g. if Email was at column 7 and an
                    ' order lacks Phone at 6, Email jumps from 6 to 7 and column 6 stays blank.
                    ' The scan does not stop at a match, so the last matching column ahead of
                    ' ThePtr wins.
                    For i = 0 To UBound(TagLastPerFileAR)
                        If TagLastPerFileAR(i) = "" Then
                            Exit For
                        End If
                        x = TagLastPerFileAR(i)
                        If MyTesting Then
                            If InStr(UCase(sJoin), UCase(ItemsTag)) > 0 Then
                                MUV = MUV
                            End If
                        End If

                        ' The item element itself never moves the pointer; its rewind happens at
                        ' the item start above.
                        If sJoin = x And TagLast = ItemsTag Then
                            Continue For

                        ElseIf sJoin = x Then
                            If MyTesting _
                                And OrderCnt = 2 Then
                                If InStr(UCase(TagLast), "TITLE") > 0 Then
                                    MUV = MUV
                                End If
                            End If
                            Dim bDoIt As Boolean = True
                            If OrderCnt > 1 Then
                                If DontUseTheseTagsForLookup <> "" Then
                                    For ix = 0 To UBound(DontUseTheseTagsForLookupAR)
                                        If InStr(sJoin, DontUseTheseTagsForLookupAR(ix)) > 0 Then
                                            bDoIt = False
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            ThisNmsNdx = i
                            ThisHdrNdx = i
                            If bDoIt _
                                And i > ThePtr Then
                                MUV = MUV
                                MUV = i
                                ThePtr = i
                            End If

                        End If
                    Next
                    ' From the second order on, the same lookup runs against the template's paths
                    ' in NmsAllAR. There the index is the slot in which the template pass stored
                    ' the path.
                    If OrderCnt > 1 Then
                        For i = 0 To UBound(NmsAllAR)
                            If NmsAllAR(i) = "" Then
                                Exit For
                            End If
                            x = NmsAllAR(i)
                            If MyTesting Then
                                If InStr(UCase(sJoin), UCase(ItemsTag)) > 0 Then
                                    MUV = MUV
                                End If
                            End If

                            If sJoin = x And TagLast = ItemsTag Then
                                MUV = MUV
                            ElseIf sJoin = x Then
                                If MyTesting _
                                    And OrderCnt = 2 Then
                                    If InStr(UCase(TagLast), "TITLE") > 0 Then
                                        MUV = MUV
                                    End If
                                End If
                                Dim bDoIt As Boolean = True
                                If OrderCnt > 1 Then
                                    If DontUseTheseTagsForLookup <> "" Then
                                        For ix = 0 To UBound(DontUseTheseTagsForLookupAR)
                                            If InStr(sJoin, DontUseTheseTagsForLookupAR(ix)) > 0 Then
                                                bDoIt = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                ThisNmsNdx = i
                                ThisHdrNdx = i
                                If bDoIt _
                                    And i > ThePtr Then
                                    MUV = MUV
                                    MUV = i
                                    ThePtr = i
                                End If

                            End If
                        Next
                    End If
                    ' No match (a sentinel) or a match at 0: the path is stored as new in
                    ' NmsAllPerFileAR at i, the index where the last scan loop stopped, such as
                    ' the first empty slot.
                    If ThisNmsNdx <= 0 Then
                        If i > UBound(NmsAllPerFileAR) Then
                            ReDim Preserve NmsAllPerFileAR(i + 100)
                        End If
                        NmsAllPerFileAR(i) = Join(sAR3, "|")
                        x = NmsAllPerFileAR(i)
                        ThisNmsNdx = i + 1
                        ThisHdrNdx = i + 1
                    End If
                    If FirstTag = "" Then FirstTag = XR.Name

                    ' Every element sets DoBumpBol, so DoStuff gives it its own column; its text,
                    ' if any, comes next and goes into that same column.
                    If XR.HasValue Then
                        Rec = XR.Value
                        DoBumpBol = True
                    ElseIf XR.IsEmptyElement Then
                        DoBumpBol = True
                        ' Only non-soap empty elements are popped later, matching the push test
                        ' above.
                        PseudoEndTagBol = (XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap)
                    Else
                        DoBumpBol = True
                    End If


                ' Pops the stack for non-soap end tags, matching the push; no column is used.
                Case XmlNodeType.EndElement
                    s = XR.Name
                    If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap Then
                        iNmLastPerFile = iNmLastPerFile - 1
                        NnmsLastTagPerFileAR(iNmLastPerFile) = ""
                        If InStr(UCase(XR.Name), UCase(ItemsTag)) > 0 Then
                            InItemsBol = False
                        End If
                    End If

                    InElementBol = False
                ' Text fills the column of its element: DoStuff stores it one column back and does
                ' not advance ThePtr.
                Case XmlNodeType.Text
                    Rec = XR.Value
                    InElementBol = False
                    DoBumpBol = True
                    For i = 0 To UBound(TagLastPerFileAR)
                        If TagLastPerFileAR(i) = "" Then
                            Exit For
                        End If
                        x = TagLastPerFileAR(i)

                    Next
                    i = i
                ' CDATA, comments, processing instructions and the remaining node types set Rec
                ' but not DoBumpBol, so DoStuff stores no column for them.
                Case XmlNodeType.CDATA

                    Rec = XR.Value
                Case XmlNodeType.ProcessingInstruction ' eg <?PI=xx.xl ?>
                    TagLast = XR.Name
                    Rec = XR.Value
                Case XmlNodeType.Comment
                    Rec = XR.Value

                Case XmlNodeType.XmlDeclaration
                    x = x
                Case XmlNodeType.Document
                    x = x
                Case XmlNodeType.DocumentType
                    TagLast = XR.Name
                    Rec = XR.Value
                Case XmlNodeType.EntityReference
                    TagLast = XR.Name
            End Select
            ' DoStuff runs for every node and places the value only when DoBumpBol is set.
            If Not DoStuff() Then
                MUV = MUV
            End If
        End While

        ' If no prefixed node was seen in the run, ThePtr is reset before the final flush.
        If SavePrefix = "" Then
            If Instance1Done = False Then
                If HdrWrittenBol = False Then
                    s = Join(TagLastPerFileAR, vbTab) & NL
                    If Left(s, 1) = NameSep Then
                        s = Mid(s, 2)

                    End If
                    Instance1Done = True
                End If
                ThePtr = 0
            End If
        End If
        ' Flushes the file's last order, which no later boundary would write.
        If WriteRecs() = False Then
            MUV = MUV
        End If
        bRet = True


        FnDebug("Do The Order File Exit " & bRet & " " & pOutReason)
        Return bRet
' L5: in testing, stops and resumes after the failing line. Otherwise AnyErrors is set and the
' error is recorded in the free last slot of ErrAR and ErrNoAR, which then grow by one.
L5:
        retB = 0
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do the Order File Err=" & Ern & " " & Erd & " doing file " & DebugFFn
        FnDebug("Do the order file ErrX " & Msg)
        If Ern = 9 _
            AndAlso InStr(Erd, "cannot be null") > 0 _
        Then
            Msg = "The Template XML might be missing" & vbNewLine & Msg
        End If
        If MyTesting Then
            Stop
            Resume Next
        End If
        AnyErrors = True
        ' Error 5 for a truncated file or a missing byte order mark is recoverable: code 4 is
        ' recorded, retB is set to Yes and False is returned. The order being read is not written.
        If Ern = 5 Then

            If InStr(Erd, "Unexpected end of file") > 0 _
                OrElse InStr(Erd, "There is no Unicode byte order mark") > 0 _
            Then
                Msg = "Orders in this block cannot be processed" & vbNewLine _
                    & Msg & " " & Erd
                If MyTesting Then
                    Stop
                End If

                retB = MsgBoxResult.Yes
                ErrAR(UBound(ErrAR)) = Msg
                ErrNoAR(UBound(ErrAR)) = 4
                ReDim Preserve ErrAR(UBound(ErrAR) + 1)
                ReDim Preserve ErrNoAR(UBound(ErrNoAR) + 1)
                DoTheOrderFile = False
                Exit Function
            End If
        End If
        ' Error 5 for an invalid character is also code 4, and the order's partial values are
        ' cleared with ThePtr back at 0.
        If Ern = 5 _
            And InStr(Erd, "Invalid character in the given encoding") > 0 _
        Then
            Msg = "Orders in this block cannot be processed due to error " & vbNewLine _
                & Msg & NL & TheFFn
            If MyTesting Then
                Stop
            End If
            retB = MsgBoxResult.Yes
            ErrAR(UBound(ErrAR)) = Msg
            ErrNoAR(UBound(ErrAR)) = 4
            ReDim Preserve ErrAR(UBound(ErrAR) + 1)
            ReDim Preserve ErrNoAR(UBound(ErrNoAR) + 1)
            ReDim RecAR(UBound(RecAR))
            ReDim ItemsRecAR(UBound(ItemsRecAR, 1), UBound(ItemsRecAR, 2))
            ItemsCnt = -1
            ThePtr = 0
            DoTheOrderFile = False
            Exit Function
        End If
        ' Any other error gets code 12 and leaves retB at 0, so the caller writes status 12; the
        ' function ends returning False.
        ErrAR(UBound(ErrAR)) = Msg
        ErrNoAR(UBound(ErrAR)) = 12
        ReDim Preserve ErrAR(UBound(ErrAR) + 1)
        ReDim Preserve ErrNoAR(UBound(ErrNoAR) + 1)
        If MyTesting Then
            Stop
            Resume Next
        End If
        If Ern = 5 And InStr(Erd, "Unexpected end of file") > 0 Then

            retB = MsgBoxResult.Yes
            DoTheOrderFile = False
        End If
    End Function

    ''' <summary>
    ''' Writes the current order: the header row once per output file, then one row per collected
    ''' item. An order without any item element leaves ItemsCnt at -1 and writes nothing, not even
    ''' the header.
    ''' </summary>
    Private Function WriteRecs() As Boolean
        Dim i As Integer
        Dim cs As String
        Dim iip As Integer
        Dim ip As Integer
        Dim ip2 As Integer
        Dim iItem As Integer = 0
        Static xxcs As String
        On Error GoTo L0
        For iItem = 0 To ItemsCnt
            Dim Ssaar(UBound(ItemsRecAR, 1)) As String
            Dim sar4(UBound(RecAR)) As String
            ' Each column starts with the order-level value and is overridden by the item's own
            ' value when that slot was set (unset slots are Nothing). A column this item lacks
            ' keeps whatever RecAR last held, which may come from another item. E.g. buyer "Smith"
            ' at column 3 and items with SKU1 and SKU2 at column 12 give two rows, both with
            ' Smith.
            For iip = 0 To UBound(ItemsRecAR, 1)
                Ssaar(iip) = ItemsRecAR(iip, iItem)
            Next
            iip = UBound(ItemsRecAR, 1)
            For iip = 0 To UBound(ItemsRecAR, 1)
                If iip = 59 Then
                    i = i
                End If
                ip = UBound(sar4)
                ip2 = UBound(RecAR)
                sar4(iip) = RecAR(iip)
                If ItemsRecAR(iip, iItem) IsNot Nothing Then
                    cs = ItemsRecAR(iip, iItem)
                    Ss = sar4(iip)
                    sar4(iip) = ItemsRecAR(iip, iItem)
                End If
            Next
            sAR2 = Split(Join(RecAR, vbTab) & Join(sar4, vbTab), vbTab)
            ' The header is TagLastPerFileAR joined by tabs, with a fixed end-of-header marker at
            ' ThePtr. sAR is the same array, so the marker stays in TagLastPerFileAR.
            If Not HdrWrittenBol Then
                sAR = TagLastPerFileAR
                cs = sAR(ThePtr)
                sAR(ThePtr) = "LorveTorEndHdr"
                cs = Join(sAR, vbTab)
                If Left(cs, 1) = NameSep Then
                    cs = Mid(cs, 2) ' header row is only hd / hc
                End If

                Instance1Done = True
                PrintLine(2, cs)
                HdrWrittenBol = True
            End If
            cs = Join(sar4, vbTab)
            ' Rows that are entirely empty are skipped.
            If Replace(cs, vbTab, "") <> "" Then
                If True _
                    Or cs <> xxcs _
                    Then
                    i = InStr(cs, vbLf)
                    If i > 0 Then
                        i = i
                    End If

                    ' And binds tighter than Or, so a row is held back only outside testing, when
                    ' OrderCnt is 1 and either prefix mode's saved prefix is "q0" or name mode is
                    ' on. Since OrderCnt counts from the template, this keeps the template's first
                    ' order out of the output.
                    If MyTesting _
                            Or OrderCnt <> 1 _
                            Or (Not DontUsePrefixBol And SavePrefix <> "q0") _
                            Or (DontUsePrefixBol And TemplateName <> "") _
                                And OrderCnt <> 1 Then
                        PrintLine(2, cs)
                    End If

                Else
                    FnDebug("Dup Rec " & vbNewLine & cs)
                End If
            End If
            xxcs = cs
        Next
        Return True
' Outside testing, any error writes status 16 and ends the run.
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Write Recs Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume Next
        End If
        StatusWrite("16," & Msg)
        End
    End Function

    ''' <summary>
    ''' Turns each attribute of the current element into a column when argument 7 enables
    ''' attributes. It runs before the element is pushed, so a path is the parent path plus the
    ''' attribute name, e.g. "Orders|id". Afterwards the reader is put back on the element.
    ''' </summary>
    Private Function DoTheAttributes() As Boolean
        Dim i As Short = 0
        Dim r As UShort
        Dim j As Integer
        Dim x As Object
        If Not DoAttribs Then
            Return True
        End If
        On Error GoTo L0

        x = XR.Name
        TagLast = XR.Name
        If ThisPrefix <> "" And ThisPrefix = MyPref Then
            TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
        End If
        If InStr(TagLast, "OrderLineItemItem") > 0 Then
            i = i
        End If
        ' XR stays on each attribute while its name and value are read.
        XR.MoveToFirstAttribute()
        r = XR.AttributeCount
        j = iNmLastPerFile
        For i = 0 To r - 1
            GrowColumnArrays()
            Rec = XR.Value
            Rec = Replace(Replace(Replace(Rec, vbLf, ""), vbCr, ""), vbTab, "")
            TagLast = XR.Name
            sAR3 = Split(TagLast, ":")
            i3 = UBound(sAR3)
            If i3 > 0 Then
                ' A namespace declaration such as xmlns:q3 sets MyPref to "q3", unless it declares
                ' soap, and its column is headed "xmlns".
                If sAR3(0) = XMLNS _
                    And XR.LocalName <> Soap Then
                    MyPref = XR.LocalName
                    TagLast = sAR3(0)
                End If
                x = ThisPrefix <> "" And ThisPrefix = MyPref
            End If

            sAR3 = NnmsLastTagPerFileAR
            ReDim Preserve sAR3(iNmLastPerFile - 1)
            s = Join(sAR3, NameSep)
            If Left(s, 1) = NameSep _
                Then
                s = Mid(s, 2)
            End If
            ' Header paths are written only for the first order's prefix or an unprefixed element,
            ' and in name mode not on the order node itself; the value is stored either way.
            If Not DontUsePrefixBol And ThisPrefix <> FirstPref And ThisPrefix <> "" _
                Or (DontUsePrefixBol And XR.Name = OrderNodeName) _
            Then
                i = i
            Else
                TagLastPerFileAR(ThePtr) = s & NameSep & TagLast
                ' The attribute name sits in the stack slot just above the top while the path is
                ' built. The loop after the attributes clears those slots and restores the depth.
                NnmsLastTagPerFileAR(iNmLastPerFile) = TagLast
                If ThePtr > UBound(iNmsPerFileAR) Then
                    ReDim Preserve iNmsPerFileAR(ThePtr + 10)
                End If
                iNmsPerFileAR(ThePtr) = iNmLastPerFile
                If Left(TagLastPerFileAR(ThePtr), 1) = NameSep Then
                    TagLastPerFileAR(ThePtr) = Mid(TagLastPerFileAR(ThePtr), 2)

                End If

            End If
            ' Inside items the value also goes to the current item's slot; ThePtr moves one column
            ' per attribute.
            If InItemsBol Then
                ItemsRecAR(ThePtr, ItemsCnt) = Rec
            End If
            If Rec = "" Then
                i = i
            End If
            RecAR(ThePtr) = Rec
            ThePtr = ThePtr + 1
            XR.MoveToNextAttribute()
        Next
        For i = j To iNmLastPerFile
            NnmsLastTagPerFileAR(i) = ""
        Next
        If iNmLastPerFile <> j Then
            i = i
        End If
        iNmLastPerFile = j
        ' MoveToContent moves the reader from the last attribute back to its element, so the
        ' caller's HasValue and IsEmptyElement checks see the element.
        XR.MoveToContent()
        Return True
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do The Attributes Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then
            Stop
            Resume Next
        End If
        StatusWrite("16," & Msg)
        End
    End Function
    ''' <summary>
    ''' Keeps ThePtr below the header array's last index. When ThePtr reaches it, headers and values
    ''' grow to ThePtr + 20 and ItemsRecAR gains 20 columns, e.g. UBound 100 with ThePtr 100 gives
    ''' 120. The item array is copied by hand because ReDim Preserve can resize only its last
    ''' dimension.
    ''' </summary>
    Private Sub GrowColumnArrays()
        Dim a, b As Integer
        If ThePtr >= UBound(TagLastPerFileAR) Then
            ReDim Preserve TagLastPerFileAR(ThePtr + 20)
            ReDim Preserve RecAR(ThePtr + 20)
            Dim OldARR(,) As String = ItemsRecAR
            ReDim ItemsRecAR(UBound(ItemsRecAR, 1) + 20, UBound(ItemsRecAR, 2))
            For a = 0 To UBound(OldARR, 1)
                For b = 0 To UBound(OldARR, 2)
                    ItemsRecAR(a, b) = OldARR(a, b)
                Next
            Next
        End If
    End Sub

    ' good working routine, dont screw with it it just works well change warning because it works so well
    Private Function DoStuff() As Boolean
        '' this routine has a fine balance between saving old and new things
        '' update takes many special conditions that needed to be checked out i can remove some now
        '' added code for bump 8/29/07 so too has to be automatic for all templates
        On Error GoTo L0
        ' Stores the node's Rec at ThePtr when DoBumpBol is set, writes the header path for the
        ' first order's elements, and advances ThePtr. DoTheOrderFile calls it after every node.
        Dim ArCnt As Integer = UBound(TagLastPerFileAR)
        Dim i As Integer
        Dim q As Integer
        Dim ix As Integer
        Dim sJoin As String
        Dim ibump As Integer
        Dim ip As Short

        ' Makes room before ThePtr is written.
        GrowColumnArrays()
        ' Tabs and line breaks are removed because the output separates columns with tabs and puts
        ' one row on each line.
        Rec = Replace(Replace(Replace(Rec, vbLf, ""), vbCr, ""), vbTab, "")
        If ThePtr >= 11 Then
            i = i
        End If
        ' A qualified TagLast drops its prefix when the node's prefix is MyPref, e.g. "q3:Name"
        ' becomes "Name".
        hSar = Split(TagLast, ":")

        iHdr = UBound(hSar)

        If iHdr <> 0 And ThisPrefix = MyPref And MyPref <> "" Then
            TagLast = hSar(1)
        End If

        ' A value that starts with the node's prefix, such as "q3:Shipped", keeps only the part
        ' after the first colon: "Shipped".
        sAR = Split(Rec, ":")
        iRec = UBound(sAR)
        If iRec <> 0 And Left(Rec, Len(ThisPrefix)) = ThisPrefix And ThisPrefix <> "" Then
            Rec = sAR(1)
        End If


        If TagLastPerFileAR(ThePtr) = "" Then
            sAR3 = NnmsLastTagPerFileAR
            ReDim Preserve sAR3(iNmLastPerFile - 1)
            sJoin = Join(sAR3, NameSep)

            i = i
        Else
            i = i
        End If

        If DoBumpBol Then
            DoBumpBol = False

            ' The MyPref test is always true, so this runs for every non-soap node and every text
            ' node.
            If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap _
                And (MyPref <> "" Or MyPref = "") _
                Or XR.NodeType = XmlNodeType.Text _
            Then
                ' Elements with the first order's prefix set the header for ThePtr: the path of
                ' open elements joined by NameSep, or just the tag name at column 0.
                If XR.NodeType <> XmlNodeType.Text _
                    And ThisPrefix = FirstPref _
                Then

                    sAR3 = NnmsLastTagPerFileAR
                    ReDim Preserve sAR3(iNmLastPerFile - 1)
                    If ThisPrefix <> "" Then
                        sAR = Split(TagLast, ":") ' xmlns:q3
                        q = UBound(sAR)
                        If q > 0 _
                            And ThisPrefix = MyPref _
                            And MyPref <> "" Then
                            TagLast = sAR(1)
                        End If
                    End If
                    sJoin = Join(sAR3, NameSep)
                    q = UBound(sAR3)
                    If q > 0 _
                        And Left(TagLast, Len(MyPref)) = MyPref _
                        And MyPref <> "" Then
                        TagLast = Mid(TagLast, Len(MyPref) + 2)
                    End If
                    If ThePtr > 0 Then
                        TagLastPerFileAR(ThePtr) = sJoin
                    Else
                        TagLastPerFileAR(ThePtr) = TagLast
                    End If
                Else
                    sJoin = Join(sAR3, NameSep) & _
                         NameSep & _
                         TagLast
                End If

                ' ibump -1 puts text in its element's column. E.g. an element at ThePtr 7 stores
                ' "" at 7 and moves to 8; its text then stores at 8 - 1 = 7, and ThePtr stays 8.
                ibump = 0
                If XR.NodeType = XmlNodeType.Text Then
                    ibump = -1
                End If

                ' Item values also go into ItemsRecAR. The item dimension grows by 30 once
                ' ItemsCnt passes it, and out-of-range writes are skipped.
                If InItemsBol Then
                    If ItemsCnt > UBound(ItemsRecAR, 2) Then
                        ReDim Preserve ItemsRecAR(UBound(ItemsRecAR, 1), ItemsCnt + 30)
                    End If
                    If ItemsCnt > -1 And ItemsCnt <= UBound(ItemsRecAR, 2) _
                            And ThePtr + ibump <= UBound(ItemsRecAR, 1) Then
                        ItemsRecAR(ThePtr + ibump, ItemsCnt) = Rec
                    End If
                End If
                ip = ThePtr + ibump
                If OrderCnt > 1 Then
                    ip = ip
                End If
                Dim bDoIt As Boolean = True
                If 0 _
                    And DontUseTheseTagsForLookup <> "" _
                    And OrderCnt > 1 _
                    Then
                    For ix = 0 To UBound(DontUseTheseTagsForLookupAR)
                        If InStr(TagLast, DontUseTheseTagsForLookupAR(ix)) > 0 Then
                            bDoIt = False
                            Exit For
                        End If
                    Next
                End If
                If bDoIt Then
                    ip = ip
                End If
                ' RecAR also receives item values; this is what WriteRecs falls back to for
                ' columns an item did not set.
                RecAR(ip) = Rec
                ThePtr = ThePtr + 1 + ibump
                TagLast = ""
                Rec = ""

            Else
                ip = ip
            End If

            ' For a tag such as "q3:Name" with InstanceId "q", InstanceNo becomes "3".
            If iHdr > 0 _
                And Left(hSar(0), 1) = InstanceId Then
                ix = Val(Mid(hSar(0), 2))
                sJoin = TagLast
                InstanceNo = Mid(hSar(0), 2)
            End If
        End If
        Return True
' Outside testing, any error writes status 16 and ends the run.
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Stuff Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume Next
        End If
        StatusWrite("16," & Msg)
        End


    End Function

    ''' <summary>
    ''' Appends one line to a debug log in ProdPath named after the output base: date, time, seconds
    ''' since the previous call, pID and WhereAt. The file is opened and closed for each line, so
    ''' entries survive an End.
    ''' </summary>
    Public Function FnDebug(pID As Object) As Boolean
        Dim s As String = ""
        Dim tmr As Double = 0
        On Error GoTo L0
        Static sFn As String = ""
        Static itmpDebugFile As Integer = 95
        Static tm As Double


        If Not MyTesting Then
            Sss = "_" & GetDateTimeString(, , Sss)
            Sss = "_" & Replace(Sss, "-", "")
        End If
        ' tm starts at 0, so the first line shows the seconds since midnight.
        tmr = Timer - tm
        Sss = Today & " " & TimeOfDay & " " & Format(tmr, "###0.0000") & " "
        ' The first call creates or truncates the log and writes the assembly name and version;
        ' later calls append. While ProdPath is blank, it only shows a message box and stays in
        ' first-call state.
        If sFn = "" Then
            tmr = 0
            s = OutFnNoExt
            If ProdPath = "" Then
                MsgBox("Path not set but have a debug log entry Entry" & vbNewLine & pID)
                Return True
            End If

            sFn = ProdPath & "XMLSoap2tdtDebug" & s & ".log"
            FileOpen(itmpDebugFile, sFn, OpenMode.Output)
            s = My.Application.Info.AssemblyName.ToString _
                & " Bld " & My.Application.Info.Version.ToString
            PrintLine(itmpDebugFile, Sss & s)
        Else
            FileOpen(itmpDebugFile, sFn, OpenMode.Append)
        End If
        PrintLine(itmpDebugFile, Sss & pID & " " & WhereAt)
        FileClose(itmpDebugFile)
        tm = Timer
        Return True
L0:
        ' Errors here show a message box but never end the run.
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Fn Debug Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume Next
        End If
        MsgBox(Msg)
    End Function

    ''' <summary>
    ''' Writes pMsg, conventionally "code,text", as one line of the status file, after logging it to
    ''' the debug log. Default arguments open the file in Output mode and close it afterwards, so
    ''' each call replaces the file; pOpen, pClose and pMode let a caller keep file pFno open or
    ''' append.
    ''' </summary>
    Public Function StatusWrite(pMsg As String, Optional pMode As OpenMode = OpenMode.Output _
                                , Optional pOpen As Boolean = True, Optional ByVal pClose As Boolean = True _
                                , Optional ByVal pFno As Short = 3) As Boolean
        Dim icm As Integer = 0
        Dim iInErX As Integer = 0
        Dim sInEr As String = ""

        FnDebug(pMsg)

        ' Before StatusFFn is set, only a message box is shown.
        If StatusFFn = "" Then
            MsgBox("Status File Name not set Msg=" & pMsg)
            Return True
        End If

        On Error Resume Next
        icm = InStr(pMsg, Comma)

        If icm > 0 Then
            sInEr = Trim(Left(pMsg, icm - 1))
            If IsNumeric(sInEr) Then
                iInErX = Val(sInEr)
            End If
        End If
        On Error GoTo 0
        If pOpen Then
            FileOpen(pFno, StatusFFn, pMode)
        End If


        PrintLine(pFno, pMsg)
        If pClose Then
            FileClose(pFno)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Adds a trailing backslash to a non-blank path, e.g. "C:\A" becomes "C:\A\", while "" stays
    ''' "". pS is ByRef, so the caller's variable changes too.
    ''' </summary>
    Public Function SlashAdd(ByRef pS As String) As String

        If pS <> "" And _
            Right(pS, 1) <> BackSlash Then
            pS = pS & BackSlash
        End If
        Return pS
    End Function
    ''' <summary>
    ''' Returns the given or current date and time as yyyyMMdd_HHmmss, and sets pOutDate to
    ''' yyyy-MM-dd and pOutTime to HH:mm:ss. A pDt or pTm that is not a date returns "" and leaves
    ''' the outputs blank.
    ''' </summary>
    Public Function GetDateTimeString(Optional ByRef pDt As Object = Nothing _
                                        , Optional ByRef pTm As Object = Nothing _
                                        , Optional ByRef pOutDate As String = "" _
                                        , Optional ByRef pOutTime As String = "" _
                                        ) As Object
        Dim s As Object
        Dim sDate As Object
        Dim ss2 As Object
        Dim ss3 As Object
        Dim ibump As Object
        Dim theDt As Date
        Dim theTm As Date
        Dim hh As Short
        Dim mm As Short
        Dim sec As Short
        On Error GoTo L0
        GetDateTimeString = ""

        If Not IsNothing(pOutDate) Then
            pOutDate = ""
        End If
        If Not IsNothing(pOutTime) Then
            pOutTime = ""
        End If
        If Not IsNothing(pDt) _
            Then
            If Not IsDate(pDt) _
                Then
                Exit Function
            End If
        End If
        If Not IsNothing(pTm) _
            Then
            If Not IsDate(pTm) _
                Then
                Exit Function
            End If
        End If

        theDt = Today()
        If Not IsNothing(pDt) _
            Then
            theDt = pDt ' passing a date
        End If
        theTm = TimeOfDay()
        If Not IsNothing(pTm) _
            Then
            theTm = pTm
        End If
        s = theTm
        sDate = Format(Val(Year(theDt)), "0000") _
        & Format(Val(Month(theDt)), "00") _
        & Format(Val(Day(theDt)), "00")

        ss3 = Split(s, ":")
        ibump = UBound(ss3)
        hh = Hour(theTm)
        mm = Minute(theTm)
        sec = Second(theTm)
        ' E.g. 13:05:09 becomes "130509", and pOutTime becomes "13:05:09".
        ss2 = Format(hh, "00") _
            & Format(mm, "00") _
            & Format(sec, "00")
        s = sDate & "_" & ss2
        If Not IsNothing(pOutDate) Then
            pOutDate = Left(sDate, 4) & "-" & Mid(sDate, 5, 2) & "-" & Right(sDate, 2)
        End If
        If Not IsNothing(pOutTime) Then
            pOutTime = Left(ss2, 2) & ":" & Mid(ss2, 3, 2) & ":" & Right(ss2, 2)
        End If
        Return s
L0:
        ' The result was set to "" on entry, so both the testing path and the message box path
        ' return "".
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Exit Function
            Resume Next
        Else
            MsgBox(Msg)
        End If
    End Function
    ''' <summary>
    ''' Fills ReplaceCharsAR with pairs: each even index holds the text to find and the next odd
    ''' index its replacement. Pairs come from ReplaceChars.dat in ProdPath when present, or else
    ''' from a built-in table that maps non-ASCII characters to plain substitutes.
    ''' </summary>
    Public Function LoadReplaceCharsDat() As Boolean

        Dim ix As Integer = 0
        Dim iMod As Integer = 0
        Dim iCode As Integer = 0
        Dim s As String = ""

        WhereAt = "Load Replace Chars Date Enter "
        If My.Computer.FileSystem.FileExists(ProdPath & "ReplaceChars.dat") Then
            FnDebug("Pre Do It - have Replace Char Table")

            Dim prcFS As New IO.FileStream(ProdPath & "ReplaceChars.dat", IO.FileMode.Open, IO.FileAccess.Read)
            Dim prcTR As New IO.StreamReader(prcFS)
            s = prcTR.ReadToEnd
            prcTR.Close()
            prcFS.Close()
        Else
            s = "†,+,‡,+,‰,%,™,tm,~,s,–,-,—,-,¡,i,¢,c,£,e,¤,c,¥,y,¦,l,§,s,¨,.,©,c,ª,a,«,'," & _
                "¬,]," & ChrW(173) & ",-,®,c,¯,-,°,o,±,+,²,2,³,3,´,',µ,u,¶,p,·,.,¸,.,¹,1,º,0,»,),¼,4,½,2,¾,3,¿,?" & _
                "," & _
                "À,A,Á,A,Â,A,Ã,A,Ä,A,Å,A,Æ,E,Ç,C,È,E,É,E,Ê,E,Ë,E,Ì,I,Í,I,Î,I,Ï,I,Ð,D,Ñ,N,Ò,O,Ó,O,"


            s = s & _
                "Ô,O,Õ,O,Ö,O,×,x,Ø,O,Ù,U,Ú,u,Û,u,Ü,u,Ý,y,Þ,t,ß,b,à,a,á,a,â,a,ã,a,ä,a,å,a,æ,e,ç,c,è,e,é,e,ê,e,ë,e,ì,i,í,i,"

            s = s & _
                "î,i,ï,i,ð,o,ñ,n,ò,o,ó,o,ô,o,õ,o,ö,o,÷,/,ø,o,ù,u,ú,u,û,u,ü,u,ý,y,þ,p,ÿ,y"

        End If
        ' Line breaks count as commas, so the file may hold one "from,to" pair per line or several
        ' pairs on one line.
        ReplaceCharsAR = Split(Replace(s, NL, ","), Comma)
        ix = UBound(ReplaceCharsAR)
        ' An even last index means an odd number of entries; this is only logged.
        iMod = ix Mod 2
        If iMod = 0 Then
            FnDebug("Main - Odd number of replacements entries.  Should be even " & ix)
        End If
        ' A find entry of "A" followed by a number, e.g. "A150", stands for Chr(150); the check is
        ' case-insensitive.
        For ix = 0 To UBound(ReplaceCharsAR) Step 2
            s = UCase(ReplaceCharsAR(ix))
            If Len(s) > 1 _
                And Left(s, 1) = "A" Then
                iCode = Val(Mid(s, 2))
                s = Chr(iCode)
                ReplaceCharsAR(ix) = s
            End If
        Next
        ' Then 256 slots are added, and every second one from the old UBound + 1 gets Chr(128)
        ' upward: 128 entries ending at Chr(255). Their partner slots are left unset.
        iMod = UBound(ReplaceCharsAR)
        ReDim Preserve ReplaceCharsAR(iMod + 256)
        i3 = UBound(ReplaceCharsAR)
        i4 = 128
        For ix = iMod + 1 To i3 Step 2
            ReplaceCharsAR(ix) = Chr(i4)
            i4 = i4 + 1
        Next
        If MyTesting Then
            For ix = 0 To UBound(ReplaceCharsAR) Step 2
                If ReplaceCharsAR(ix) = " " Then
                    ix = ix
                End If
            Next
        End If
        WhereAt = "Load Replace Chars Date Exit "
    End Function
    ''' <summary>
    ''' Applies every pair of ReplaceCharsAR in order with Replace, so a later pair also sees
    ''' earlier replacements; e.g. a pair ("–", "-") turns "A–B" into "A-B".
    ''' </summary>
    Public Function ReplaceBadChars(ByVal pS As String) As String
        Dim ix As Integer = 0
        Dim s As String = pS
        Dim sOrig As String = pS
        For ix = 0 To UBound(ReplaceCharsAR) Step 2
            ' Stops before an unpaired last entry, which has no replacement slot.
            If ix + 1 > UBound(ReplaceCharsAR) Then
                Exit For
            End If
            If MyTesting Then
                Dim n As Integer = InStr(s, ReplaceCharsAR(ix))
                Dim a As String = ReplaceCharsAR(ix)
                Dim b As String = ReplaceCharsAR(ix + 1)
                If n > 0 Then
                    ix = ix
                End If
            End If
            s = Replace(s, ReplaceCharsAR(ix), ReplaceCharsAR(ix + 1))
        Next
        If InStr(s, "®") > 0 Then
            ix = ix
        End If

        If s <> sOrig Then ix = ix

        Return s
    End Function

End Module
