' Converts XML order files into one tab-delimited text file: a header row of element paths, then
' one row per line item, with each row carrying the order's own fields as well as the item's. Main
' parses a comma-separated command line and strips NUL and listed characters from each input file.
' It then runs DoTheOrderFile over an XmlTextReader; that routine keeps a stack of open element
' names, maps each element path to a column index held in ThePtr, and passes values to DoStuff and
' DoTheAttributes, which store them in RecAR and ItemsRecAR. WriteRecs flushes those arrays at
' every order boundary and once more at the end of each file. When a template file exists it is
' read first, and its header array becomes the column lookup for later orders. Output goes to a
' ~-prefixed file that is renamed when done, and StatusWrite and FnDebug report progress to log
' files.
Imports System.IO
Imports System.Xml

Module XMLSoap2TDTNP

    ''' <summary>
    ''' Column index to full attribute path (open-tag stack joined by NameSep, then the attribute
    ''' name), filled by DoTheAttributes; DoTheOrderFile scans it up to its first empty entry to
    ''' find the column for an element path.
    ''' </summary>
    Dim TagFNLastPerFileAR() As String
    ''' <summary>
    ''' Paths of elements that no scan placed, stored at the index just past the last scanned entry;
    ''' empty slots below it get BlankAAA_ placeholders, so a scan that stops at the first empty
    ''' entry still reaches them.
    ''' </summary>
    Dim TagFNPerFileAR() As String
    ''' <summary>
    ''' After the template pass this refers to the template's header array, and orders after the
    ''' first take their columns from it.
    ''' </summary>
    Dim TagsFnAR() As String
    ''' <summary>
    ''' Header text for each column index, built by DoStuff and written as the header row by
    ''' WriteRecs.
    ''' </summary>
    Dim TagLastPerFileAR() As String
    Dim TagLastPerFileARNdx As Short
    ''' <summary>
    ''' Set negative before each element's scans; DoTheOrderFile records a new path only while it is
    ''' still zero or below afterwards.
    ''' </summary>
    Dim ThisTagNdx As Integer
    ''' <summary>
    ''' Stack of open element names; TagsCurrPerFileNdx is its depth and always points at the next
    ''' free slot.
    ''' </summary>
    Dim TagsCurrPerFileAR() As String
    Dim TagsCurrPerFileNdx As UInt32
    Dim WorkNnsAllPerFileAR() As String
    ''' <summary>
    ''' Stack depth recorded for each column when an element or attribute was assigned to it.
    ''' </summary>
    Dim PtrsPerFileAR() As Integer
    ''' <summary>
    ''' Values of the current order indexed by column; emptied at each order boundary and partly
    ''' cleared at each new item.
    ''' </summary>
    Dim RecAR() As String   'Array to hold last record
    ''' <summary>
    ''' Current column; DoStuff advances it after each stored value, and the scans in DoTheOrderFile
    ''' move it to a known column.
    ''' </summary>
    Dim ThePtr As Integer
    Dim DebLastTagPtr As Short = -4
    Dim Node As XmlNode
    Dim VT As System.ValueType
    Dim TheLastName As String = ""
    Dim NoOfAttribs As Short = 0
    Dim FileNmPtr As Short
    Dim InstanceId As String
    Dim Instance1Done As Boolean

    ''' <summary>
    ''' Filled by splitting DontUseTheseTagsForLookup on ";"; any element path containing one of
    ''' these substrings keeps its running column instead of taking a looked-up one.
    ''' </summary>
    Public DontUseTheseTagsForLookupAR() As String  'Names of tags row had is to only contain one each, not two',delineated

    Public Const Comma As String = ","
    Public Const Tab As String = vbTab
    Public Const TS2 As String = vbTab & vbTab
    Public Const TS5 As String = vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const TS10 As String = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const NIL As String = ""
    Public Const SP As String = " "
    Public Const NL As String = vbNewLine
    Public Const Copyright As String = "Copyright 2007-2009 by LorveTor Corp., Anytown. All Rights Reserved"

    ''' <summary>
    ''' Replaced by LoadReplaceCharsDat before any file is read; entries go in pairs, with the text
    ''' to find at even indexes and its replacement at the following odd index.
    ''' </summary>
    Public ReplaceCharsAR() As String = Split("ä,oa", ",")

    Public ErrAR() As String

    Public WinDir As String = ""
    Public ProgramFiles As String = ""

    Public Const BackSlash As String = "\"

    Public ArgsAR() As String
    ''' <summary>
    ''' Elements whose name, local name or prefix equals this value are neither pushed onto nor
    ''' popped from the tag stack, and an xmlns declaration for it does not change MyPref.
    ''' </summary>
    Public Const Soap As String = "sXXoap"
    ''' <summary>
    ''' Per-item values: first index is the column, second is the item number ItemsCnt within the
    ''' current order.
    ''' </summary>
    Dim ItemsRecAR(,) As String
    Dim ThisPrefix As String = ""
    Dim SavePrefix As String = ""
    Dim InstanceNo As String = ""
    ''' <summary>
    ''' Semicolon-separated substrings; the command line can replace this default with any non-blank
    ''' value.
    ''' </summary>
    Public DontUseTheseTagsForLookup As String = "OrderLineItemInvoice;LineItemType"
    Dim DontUsePrefixBol As Boolean = False
    Dim StartPtr As Short = 0
    Dim OrderCnt As Short = 0
    Dim OrderNodeName As String = ""


    ''' <summary>
    ''' Joins element names into header paths; a blank value from the command line falls back to
    ''' "|".
    ''' </summary>
    Dim NameSep As String = "|"
    Public OutputFileOpened As Boolean = False

    Public TemplateName As String = ""
    Public TemplateFFn As String = ""
    Public ProdPath As String = ""

    Public FillIt As String = Copyright & Copyright & Copyright & Copyright & Copyright & Copyright _
        & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright
    Public fillit2 As String = Space(10001)
    Public ArgsPtr As Short = 0 ' 'ExecKey,'FFn,'arg2,Out-File-Name,arg4,'
    Public ArgsMax As Short = 0
    ''' <summary>
    ''' In prefix mode, a node whose namespace prefix begins with this value carries order data, and
    ''' each change to a different such prefix, e.g. q1 to q2, counts as a new order.
    ''' </summary>
    Public OrderPrefix As String = "q"
    ''' <summary>
    ''' Any element whose local name ends with this value starts a new item row within the current
    ''' order.
    ''' </summary>
    Dim ItemsTag As String = "OrderLineItemItem"
    ''' <summary>
    ''' When set, every node before the first element with this name (any case) is skipped, and
    ''' reading stops at that element's end tag.
    ''' </summary>
    Dim StartTag As String = ""
    Dim InItemsBol As Boolean = False
    Dim ItemsCnt As Integer = 0
    Public WhereAt As String = "Just Started"
    Dim RecNodeVal As String = ""
    Dim TagLast As String = ""
    Dim InFFnFFns As String = ""
    Dim InFFnAR() As String
    Dim InFFnCnt As Short = 0
    Public TheFn As String = ""
    Public TheFFn As String = ""
    Dim HdrLast As String = ""

    Public StopOnErr As Boolean = False
    Public AnyErrors As Boolean = False
    Public ItemRecPtr As Short = 0
    Public ItemsEndPtrNotUSed As Short = 0
    Public DoEachFileSeparatelyBol As Boolean = False
    Dim iNodeCnt As Integer = 0

    Public Ern As Integer = 0
    Public Erd As String = ""
    Public Msg As String = ""

    Dim hSar(10) As String
    Dim EndTagAR(200) As String
    Dim OutFn As String = "X"
    ''' <summary>
    ''' Extension for both the ~ working file and the final output file.
    ''' </summary>
    Dim OutFnExt As String = "valbevo"
    Dim OutFFnDone As String = ""   'ignore ~ in name, slap EXT on end
    Dim OutFnNoExt As String = ""
    Dim Pth As String = ""
    Dim PthNotData As String = ""
    Dim InFFNNoExt As String = ""
    Dim InFnNoExt As String = ""
    Dim AttrNmCnt As UInt32 = 0
    Dim sAR3Cnt As Short = 0
    Dim InElementBol As Boolean = False
    Dim sAR4Cnt As Short = 0
    Dim FirstTag As String = ""
    Dim XMLNS As String = "xmlns"
    ''' <summary>
    ''' Namespace prefix taken from the order node or from the latest xmlns declaration not for
    ''' Soap; tags carrying this prefix have it stripped before use.
    ''' </summary>
    Dim MyPref As String = ""
    ''' <summary>
    ''' First non-empty MyPref seen; only elements and attributes under this prefix name header
    ''' columns in DoStuff.
    ''' </summary>
    Dim FirstPref As String = ""
    ''' <summary>
    ''' Set after an empty element such as &lt;a/&gt;; it has no EndElement node, so the next loop
    ''' pass pops its name off the tag stack instead.
    ''' </summary>
    Dim PseudoEndTagBol As Boolean = False
    ''' <summary>
    ''' Attributes are read into columns only when this flag is set from the command line.
    ''' </summary>
    Dim DoAttribs As Boolean = False
    Dim WriteMTCols As Boolean = False

    Public AppPath As String = My.Application.Info.DirectoryPath

    ''' <summary>
    ''' Set when the program runs from a development folder; error handlers then Stop and Resume,
    ''' the debug log name has no date, and WriteRecs writes every row.
    ''' </summary>
    Public MyTesting As Boolean = False   'Testing on this computer
    Public MyTesting2 As Boolean = False   ' the special case been through every character
    Public MyComputer As Boolean = False
    Public DoHdrNameChk As Boolean = False
    Public ReportErr As Boolean = True 'Report errors
    ''' <summary>
    ''' NUL characters are removed from every input file before parsing.
    ''' </summary>
    Dim BinZero As String = Chr(0)

    Public retB As Object
    ''' <summary>
    ''' False until the header row has been written to the currently open output file.
    ''' </summary>
    Dim HdrWrittenBol As Boolean

    Dim XRsave As XmlTextReader, XRLast As XmlTextReader
    Dim XR As XmlTextReader
    Dim XRx As XmlReader
    Dim Atr As System.Xml.XmlAttribute
    Dim i, i2, i3, i4 As Integer, s As String, Ss As String, Sss As String, S1 As String, S2 As String, S3 As String
    Dim iHdr As UInt32, iRec As UInt32
    Dim sAR() As String
    Dim sarCnt As Integer
    Dim iET As UInt32
    Dim DoBumpBol As Boolean
    Dim OutFFn As String
    Dim StatusFFn As String
    Dim OutFFnNoExt As String
    Dim sAR2() As String
    Dim sAR3() As String
    Dim sAR4() As String
    Dim ExKey As String
    Public TheCmd As String

    Sub Main()
        Dim i, i2 As Integer, s As String

        ' Any untrapped error in Main jumps to TerminalErr, which can Resume at the failing
        ' statement.
        On Error GoTo TerminalErr
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ReDim ErrAR(0)
        WinDir = Environment.GetEnvironmentVariable("WINDIR")
        ProgramFiles = Environment.GetEnvironmentVariable("ProgramFiles")

        Pth = ""

        TheCmd = Command()

        Dim DebTheCmd As String = TheCmd
        ProdPath = My.Application.Info.DirectoryPath
        If Right(ProdPath, 1) <> BackSlash Then ProdPath = ProdPath & BackSlash
        ' A development folder in the program path turns on the testing flags.
        If InStr(UCase(AppPath), BackSlash & "ACCNT" & BackSlash & "CODE" & BackSlash) > 0 Then
            'we are testing
            MyComputer = True
            MyTesting = True
            MyTesting2 = True
        End If
        If MyTesting Then MyTesting = True
        If MyTesting2 Then MyTesting2 = True

        ' The run stops here without writing any status or log unless an install folder exists in
        ' one of the three Program Files locations.
        If Not My.Computer.FileSystem.DirectoryExists("C:\Program Files\LorveTor") And Not My.Computer.FileSystem.DirectoryExists("C:\Program Files (X86)\LorveTor") And Not My.Computer.FileSystem.DirectoryExists(ProgramFiles & "\LorveTor") Then
            Exit Sub
        End If


        ' Fields are positional: key, input path without .xml, output path without extension, file
        ' of input names, separate-output flag, items tag, empty-columns flag, attributes flag,
        ' order prefix, name separator, header-check flag, report-errors flag, stop-on-error flag,
        ' template, lookup exclusions, no-prefix flag, order node name and start tag. Each field
        ' is read only while more remain, so a short command line keeps the defaults. A flag is on
        ' when its first letter is T or t.
        ArgsAR = Split(TheCmd, Comma)
        ArgsMax = UBound(ArgsAR)
        ArgsPtr = -1
        If ArgsMax > ArgsPtr Then ExKey = ArgsAR(ArgsPtr + 1) : ArgsPtr = ArgsPtr + 1
        ' Without a key, any run outside testing ends here with a message box.
        If ExKey = NIL And Not MyTesting Then
            Msg = "XMLSoap2tdtNO.exe Key Missing "
            MsgBox(Msg)
            End
            Exit Sub
        End If
        InFnNoExt = ""
        InFFNNoExt = ""
        ' Example: C:\Shop\Data\in gives Pth C:\Shop\Data\, because the last path segment is
        ' blanked and the rest rejoined with a trailing backslash.
        If ArgsMax > ArgsPtr Then
            InFFNNoExt = ArgsAR(ArgsPtr + 1) : ArgsPtr = ArgsPtr + 1
            sAR2 = Split(InFFNNoExt, BackSlash)
            i2 = UBound(sAR2)
            If i2 > 0 Then
                If i2 <= UBound(ArgsAR) Then
                    InFnNoExt = ArgsAR(i2)
                    sAR2(i2) = NIL
                    Pth = Join(sAR2, BackSlash)
                    sAR3 = Split(Pth, BackSlash)
                    sAR3Cnt = UBound(sAR3)
                    If Right(Pth, 1) <> BackSlash Then Pth = Pth & BackSlash
                End If
            End If
        End If

        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : OutFFnNoExt = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : InFFnFFns = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : DoEachFileSeparatelyBol = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : If ArgsAR(ArgsPtr) <> NIL Then ItemsTag = Trim(ArgsAR(ArgsPtr))   'Tag Items are under example OrderLineItemItem   but trim, see below for defaukt
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : WriteMTCols = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : DoAttribs = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : OrderPrefix = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : NameSep = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : DoHdrNameChk = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : ReportErr = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : StopOnErr = UCase(Left(ArgsAR(ArgsPtr), 1)) = "T"   'Stop Processing On Errors
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : TemplateName = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : If ArgsAR(ArgsPtr) <> NIL Then DontUseTheseTagsForLookup = ArgsAR(ArgsPtr)
        ' This flag compares the whole field, so only "T" or "t" switches to order-node-name mode.
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : DontUsePrefixBol = UCase(ArgsAR(ArgsPtr)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : OrderNodeName = ArgsAR(ArgsPtr)   'If not given then ItemsTag () is used (commonly 'Order')
        If ArgsMax > ArgsPtr Then ArgsPtr = ArgsPtr + 1 : StartTag = ArgsAR(ArgsPtr)   ' Starts after this Tag 

        If NameSep = NIL Then NameSep = "|"


        If DontUseTheseTagsForLookup <> NIL Then DontUseTheseTagsForLookupAR = Split(DontUseTheseTagsForLookup, ";")
        ' OutFnNoExt keeps only the last segment of the output path, with colons removed, and is
        ' used in every output and log file name.
        If OutFFnNoExt <> NIL Then
            OutFnNoExt = OutFFnNoExt
            sAR = Split(OutFFnNoExt, BackSlash)
            i = UBound(sAR)
            If i > 0 Then
                OutFnNoExt = Replace(sAR(i), ":", "")
            End If
            If InFFNNoExt <> NIL Then
            End If
        End If

        ' With no path from the input, the folder of the input or output path is used; a bare name
        ' leaves Pth empty, i.e. the current directory.
        If Pth = NIL Then
            'If we don't get a path it is assumed we are part of production and will use current directory
            s = InFFNNoExt
            If InFFNNoExt <> NIL Then
                s = InFFNNoExt
            ElseIf OutFFnNoExt <> NIL Then
                s = OutFFnNoExt
            End If

            sAR = Split(s, BackSlash)
            i = UBound(sAR)
            If i > 0 Then
                sAR(i) = NIL
                Pth = Join(sAR, BackSlash)
            End If
        End If
        ' PthNotData is Pth with its last Data segment removed. Example: C:\x\Data\ splits to C:,
        ' x, Data and an empty segment; the Data entry is blanked, the rejoin gives C:\x\\, and
        ' the doubled backslash is trimmed to C:\x\. The loop stops at index 1, so the drive
        ' segment is never checked.
        PthNotData = Pth
        sAR3 = Split(Pth, BackSlash)
        sAR3Cnt = UBound(sAR3)
        If sAR3Cnt > 0 Then
            sAR3Cnt = sAR3Cnt
            While sAR3Cnt >= 1
                If UCase(sAR3(sAR3Cnt)) = "DATA" Then
                    sAR3(sAR3Cnt) = NIL
                    PthNotData = Join(sAR3, BackSlash)
                    If Right(PthNotData, 1) <> BackSlash Then PthNotData = PthNotData & BackSlash
                    If Right(PthNotData, 2) = BackSlash & BackSlash Then
                        PthNotData = Left(PthNotData, Len(PthNotData) - 1)
                        Exit While
                    End If
                    Exit While
                End If
                sAR3Cnt = sAR3Cnt - 1
            End While

        End If

        FnDebug("Main Enter " & TheCmd)
        ' A blank template name falls back to a built-in default; a name without a backslash is
        ' taken relative to Pth.
        If TemplateName = NIL Then
            TemplateName = "ChannelAdvisorsTemplate.XML"
            FnDebug("Template name was blank, using " & TemplateName)
        End If
        If InStr(TemplateName, "\") > 0 Then
            TemplateFFn = TemplateName
        Else
            TemplateFFn = Pth & TemplateName
        End If

        Dim cnt, c1, c2, c3 As Integer
        Dim SS2 As String
        c1 = DateAndTime.Day(Today)
        c2 = DateAndTime.Month(Today)
        c3 = DateAndTime.Year(Today)
        cnt = c1 * 3 + (c2 + 1) * 4 + (c3 - 9)
        SS2 = Mid(ExKey, 3, Len(ExKey) - 4)   'Good Test
        FnDebug("Enter ")
        s = My.Application.Info.ProductName
        ' The status file lives beside the logs in PthNotData and is named after the product and
        ' output name.
        StatusFFn = PthNotData & My.Application.Info.ProductName & OutFnNoExt & ".log"
        FnDebug("Status FFn=" & StatusFFn)


        ' In single-file mode a missing input ends the run with status 8 before any output file is
        ' touched.
        If InFFNNoExt <> NIL And InFFnFFns = NIL Then
            If Not My.Computer.FileSystem.FileExists(InFFNNoExt & ".xml") Then
                StatusWrite("8, Not Found " & InFFNNoExt & ".xml")
                If ReportErr Then MsgBox("File does not exists (12A)" & InFFNNoExt & ", status in " & StatusFFn)
                Exit Sub
            End If
        End If

        ' The names file lists one input path per line and is read through file number 5.
        If InFFnFFns <> NIL Then
            If Not My.Computer.FileSystem.FileExists(InFFnFFns) Then
                StatusWrite("8, File of Names was not found, File=" & InFFnFFns)
                Exit Sub
            End If
            FileOpen(5, InFFnFFns, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            InFFnCnt = 0
            ReDim InFFnAR(InFFnCnt + 30)
            Do Until EOF(5)
                ' The array grows by 20 slots once the count passes the end of the array.
                If InFFnCnt > UBound(InFFnAR) Then ReDim Preserve InFFnAR(InFFnCnt + 20)
                InFFnAR(InFFnCnt) = LineInput(5)
                ' Blank lines are not counted, so the next line overwrites their slot.
                If InFFnAR(InFFnCnt) <> NIL Then InFFnCnt = InFFnCnt + 1
            Loop
            FileClose(5)
            ReDim Preserve InFFnAR(InFFnCnt)
            FnDebug("File Names " & CStr(InFFnCnt))
        End If
        ' Output goes to "~name.valbevo" and is renamed to "name.valbevo" only when done. The old final
        ' file is deleted first, so any failed run leaves no final file.
        OutFFn = Pth & "~" & OutFnNoExt & "." & OutFnExt
        OutFFnDone = Pth & OutFnNoExt & "." & OutFnExt

        FnDebug("Kill " & OutFFnDone)

        ' The previous final output is deleted first, so a run that ends early leaves no stale
        ' result under the final name.
        If My.Computer.FileSystem.FileExists(OutFFnDone) Then
            Kill(OutFFnDone)
            If My.Computer.FileSystem.FileExists(OutFFnDone) Then
                FnDebug("Still there " & OutFFnDone)
            End If
        End If

        ' With no names file, the single input path becomes the only entry.
        If InFFnCnt = 0 Then
            ReDim InFFnAR(0)
            InFFnAR(0) = InFFNNoExt
        End If

        Static DoPadColsBOOL As Boolean = False
        Dim j As Short

        ' TagsFnAR starts as 201 empty entries, so the second-order lookup finds nothing until a
        ' template pass has filled it.
        TagsFnAR = New String(200) {}
        Dim TagCurrNdx As Integer
        TagCurrNdx = 0
        HdrWrittenBol = False

        ' The replacement table must be loaded before ReplaceBadChars runs on the first file.
        LoadReplaceCharsDat()
        ' Pass -1 handles the template and passes 0 onward handle the listed inputs; all passes
        ' share OrderCnt, StartPtr and the open output file.
        For j = -1 To (InFFnCnt - 1)
            If j = -1 Then

                FnDebug("Doing " & j)
                TheFFn = TemplateFFn
                If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                    Msg = "Template File not found " & NL & NL & TheFFn & NL & NL & "Continue anyway?"
                    FnDebug(Msg)
                    retB = MsgBox(Msg, MsgBoxStyle.YesNo)
                    ' No ends the program; Yes skips the template and continues with the inputs.
                    If retB = MsgBoxResult.No Then
                        'Abort
                        Msg = Msg & " No Entered "
                        StatusWrite("20," & Msg)
                        CloseEnd()
                    End If
                    GoTo SkipTemplate
                End If
            Else
                TheFFn = InFFnAR(j)
            End If
            FnDebug("Doing " & TheFFn)
            ' A listed file that is missing writes status 8 and ends at once, leaving the ~
            ' working file unrenamed.
            If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                Msg = "File not found from FileNames File=" & TheFFn
                StatusWrite("8," & Msg)
                End
                Exit Sub
            End If
            s = My.Computer.FileSystem.ReadAllText(TheFFn)
            Dim SSWork As String = ""
            SSWork = s
            i = 1
            i = InStr(i, s, BinZero)
            If i > 0 Then i = i
            SSWork = Replace(SSWork, BinZero, NIL)
            s = SSWork
            ' ReplaceBadChars applies the character table to the NUL-free text; the file is
            ' rewritten only if the text changed.
            SSWork = ReplaceBadChars(SSWork)
            If s <> SSWork Then
                Dim f As FileStream
                Dim x As StreamWriter
                For i = 1 To Len(s)
                    If Mid(s, i, 1) <> Mid(SSWork, i, 1) Then
                        i = i
                    End If
                Next

                ' The original is copied to "~" plus its name in the same folder, then overwritten
                ' with the cleaned text, so the reader below parses the cleaned version.
                sAR = Split(TheFFn, BackSlash)
                sarCnt = UBound(sAR)
                If sarCnt > -1 Then
                    sAR(sarCnt) = "~" & sAR(sarCnt)
                    Dim TheFFnNew As String = Join(sAR, BackSlash)

                    FnDebug("Rename changed file " & TheFFnNew)
                    My.Computer.FileSystem.CopyFile(TheFFn, TheFFnNew)
                End If
                f = New FileStream(TheFFn, FileMode.Create, FileAccess.Write)

                x = New StreamWriter(f)
                x.Write(SSWork)
                x.Close()
                f.Close()
                s = SSWork
            End If
            ' Setting XmlResolver to Nothing stops external DTDs and entities from being fetched;
            ' Significant whitespace handling drops whitespace-only nodes between elements.
            XR = New XmlTextReader(TheFFn)
            XR.XmlResolver = Nothing
            XR.WhitespaceHandling = WhitespaceHandling.Significant

            ' The output is opened on file number 2 only when closed, so in combined mode every
            ' file appends to the same output and only the first gets a header.
            If OutputFileOpened = False Then
                FileOpen(2, OutFFn, OpenMode.Output)
                OutputFileOpened = True
                HdrWrittenBol = False   'per file do the Header
            End If
            TagCurrNdx = TagCurrNdx + 1
            ' DoTheOrderFile returns True only when it reaches its end; its error path returns
            ' False unless the user chose to resume.
            Dim DebFnBol As Boolean = DoTheOrderFile()
            If DebFnBol = True Then
                FnDebug("Orders Done OK ")
                ' Separate mode closes and renames after each input file. The next file
                ' reopens the ~ name and writes a fresh header.
                If DoEachFileSeparatelyBol = True And j >= 0 Then
                    FileClose(2)
                    OutputFileOpened = False
                    ' Each input after the first gets its own numbered name, e.g. "out1.valbevo".
                    If j > 0 Then OutFFnDone = Pth & OutFnNoExt & j & "." & OutFnExt
                    If j > 0 And My.Computer.FileSystem.FileExists(OutFFnDone) Then Kill(OutFFnDone)
                    'rename the file I put a ~ in front of the OutFnXXX
                    On Error Resume Next
                    My.Computer.FileSystem.MoveFile(OutFFn, OutFFnDone)
                    Ern = Err.Number
                    Erd = Err.Description
                    On Error GoTo TerminalErr
                    FnDebug("Renaming " & OutFFnDone & Ern & " " & Erd)
                    If Ern = 0 Then
                        StatusWrite("0,OK ")
                    Else
                        StatusWrite("20, Rename failed " & OutFFnDone & " " & Ern & " " & Erd)
                    End If
                End If
            Else
                'Abort
                FnDebug("Do the Order Failed")
                ' ErrAR always keeps an empty last slot; this fills it without growing the array.
                ' StopOnErr leaves the ~ file in place.
                StatusWrite("12,Failure " & Msg)
                ErrAR(UBound(ErrAR)) = Msg & " " & TheFFn
                If StopOnErr Then Exit Sub
            End If
SkipTemplate:
            If XR IsNot Nothing Then XR.Close()
            ' Hands the template's column headers to later orders. DoTheOrderFile re-creates
            ' TagLastPerFileAR with ReDim for the next file, so TagsFnAR keeps the template's
            ' array.
            If j = -1 And TagLastPerFileAR IsNot Nothing Then    'This was a dummy run thru the CHannnel Adv Template.xmls which started with the first record of the first file 
                i = ThePtr
                TagsFnAR = TagLastPerFileAR
            End If
        Next

        ' Any recorded error ends the run here with status 16, before either rename, so the output
        ' stays under its ~ name.
        If AnyErrors Then
            Dim FirstTimeBol As Boolean = True
            Dim LastTimeBol As Boolean = True
            Msg = ""
            For i = 0 To UBound(ErrAR)
                If i > 0 Then FirstTimeBol = False
                If i = UBound(ErrAR) - 1 Then LastTimeBol = True
                Msg = Msg & ErrAR(i) & " "
                WhereAt = "StatusWrite " & FirstTimeBol & " " & LastTimeBol
            Next
            If Msg <> NIL Then
                FnDebug(Msg)
                MsgBox(Msg)
                StatusWrite("16," & Msg)
            End If
            WhereAt = "ErrAR "
            End
        End If
        ' In combined mode the single output is closed and renamed only after every file has been
        ' processed.
        If DoEachFileSeparatelyBol = False Then
            FileClose(2)   'only close when all files done and dispensed with including errors.
            OutputFileOpened = False
            'rename the file I put a ~ in front of the OutFnXXX
            On Error Resume Next
            My.Computer.FileSystem.MoveFile(OutFFn, OutFFnDone)
            Ern = Err.Number
            Erd = Err.Description
            On Error GoTo TerminalErr
            FnDebug("Renaming (2) " & OutFFnDone & " " & Ern & " " & Erd)
            If Ern = 0 Then
                StatusWrite("0,OK ")
            Else
                StatusWrite("20, Rename (2) failed " & OutFFnDone & " " & Ern & " " & Erd)
            End If
        End If

        FnDebug("Complete AnyErrors=" & AnyErrors & " " & UBound(ErrAR))
        Exit Sub
' Error 55 or 75 offers a retry of the failing statement; any other error writes status 16 and
' ends the program.
TerminalErr:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Err=" & Ern & " " & Erd
        FnDebug("ErrX " & Msg)
        ' During testing the debugger breaks, then the failing statement runs again.
        If MyTesting Then Stop : Resume
        If Ern = 55 Or Ern = 75 Then
            Msg = "File in Use: A file is being locked by another process. Continue?" & NL & "Please free file then click on YES, No will terminate" & NL & Msg
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If

        End If

        StatusWrite("16,Error " & Msg)
        End
        Exit Sub
OutFileErr:
        Ern = Err.Number : Erd = Err.Description
        Msg = "File out " & OutFFn & " Could not be openned " & Ern & " " & Erd & NL & NL & "Fix problem then hit retry"
        retB = MsgBox(Msg, MsgBoxStyle.RetryCancel)

    End Sub
    ''' <summary>
    ''' Writes the current order as one row per item: RecAR supplies the order's columns and
    ''' ItemsRecAR overlays each item's own values. It also writes the header row once per output
    ''' file, and it is called at each order boundary and once at the end of each file.
    ''' </summary>
    Private Function WriteRecs() As Boolean
        Dim i As Integer, i2 As Integer, TheRec As String
        Dim LfPos As Integer
        Static LastTheRec As String

        On Error GoTo Err

        ' The loop runs from item 0 to ItemsCnt; with ItemsCnt at -1 (no items) it writes nothing,
        ' not even the header.
        For i = 0 To ItemsCnt
            Dim ItemsSubRecAR(UBound(ItemsRecAR)) As String
            Dim FullRec As String
            Dim RecX(UBound(RecAR)) As String
            ' RecX starts as a copy of RecAR; any column this item set in ItemsRecAR replaces the
            ' copied value.
            For i2 = 0 To UBound(ItemsRecAR)
                ItemsSubRecAR(i2) = ItemsRecAR(i2, i)
            Next
            i2 = UBound(ItemsRecAR)
            Dim MDcnt As Integer, MDcntQ As Integer
            For i2 = 0 To UBound(ItemsRecAR)
                MDcnt = UBound(RecX)
                MDcntQ = UBound(RecAR)
                RecX(i2) = RecAR(i2)
                If ItemsRecAR(i2, i) IsNot Nothing Then
                    TheRec = ItemsRecAR(i2, i)
                    Ss = RecX(i2)
                    RecX(i2) = ItemsRecAR(i2, i)
                End If
            Next
            FullRec = Join(RecAR, Tab) & Join(RecX, Tab)
            sAR2 = Split(FullRec, Tab)
            ' The header is the per-column path array joined by tabs; the current column ThePtr
            ' receives an end-of-header marker.
            If HdrWrittenBol = False Then
                sAR4 = TagLastPerFileAR
                sAR3 = TagsFnAR
                sAR2 = TagFNPerFileAR
                sAR = TagFNLastPerFileAR
                sAR = TagLastPerFileAR
                TheRec = sAR(ThePtr)
                ' sAR refers to the same array as TagLastPerFileAR, so the marker stays in that
                ' array and also reaches TagsFnAR after the template pass.
                sAR(ThePtr) = "LorveTorEndHdr"
                TheRec = Join(sAR, Tab)
                If Left(TheRec, 1) = NameSep Then TheRec = Mid(TheRec, 2)
                Instance1Done = True    'Stop Orders, lineItems after a Return to this Instance

                PrintLine(2, TheRec)
                HdrWrittenBol = True
            End If

            TheRec = Join(RecX, Tab)
            ' A row made only of tabs is not written.
            If Replace(TheRec, Tab, NIL) <> NIL Then
                If 1 Or TheRec <> LastTheRec Then
                    LfPos = InStr(TheRec, vbLf)
                    If LfPos > 0 Then LfPos = LfPos    '' Being Passed Commas in data
                    ' And binds tighter than Or here. While OrderCnt is 1, i.e. the first order of
                    ' the whole run, the row is written only in testing or, in prefix mode, when
                    ' the last prefix is not q0; in name mode that order's rows are dropped.
                    If MyTesting Or OrderCnt <> 1 Or DontUsePrefixBol = False And SavePrefix <> "q0" Or DontUsePrefixBol = True And TemplateName <> NIL And OrderCnt <> 1 Then
                        PrintLine(2, TheRec)
                    End If
                Else
                    FnDebug("Dup RecNodeVal " & NL & TheRec)
                End If
            End If
            WriteRecs = True
            LastTheRec = TheRec
        Next
        Exit Function
Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Write Recs Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg) : End

    End Function

    ''' <summary>
    ''' Reads one file through the module reader XR node by node: it tracks the open-tag path, finds
    ''' or assigns a column for each element, stores values through DoStuff and DoTheAttributes, and
    ''' calls WriteRecs at each order boundary and once at the end. Per-file arrays are re-created
    ''' here; OrderCnt, SavePrefix, FirstPref and StartPtr carry over between files.
    ''' </summary>
    Private Function DoTheOrderFile() As Boolean
        Dim ii As Integer
        Dim i2, j As Integer
        Dim i3 As Integer
        Dim TheLine As String
        Dim s As String
        Dim TagFn As String = ""
        Dim TagXX As String
        Dim PtrT As Integer
        Dim iLastArr As Short

        On Error GoTo Err

        InItemsBol = False
        ThePtr = 0
        iET = 0
        InstanceId = "q"    'The node delineated by the Prefix and NameSpace  such as Order
        Instance1Done = False
        DoBumpBol = False
        ' Column arrays start with 201 slots; DoStuff grows them when ThePtr gets near the end.
        ReDim TagFNLastPerFileAR(200)
        ReDim TagLastPerFileAR(200)
        ReDim RecAR(200)
        ItemRecPtr = 0
        Dim RecType As XmlNodeType
        iNodeCnt = 0
        ItemsCnt = -1
        ' ItemsRecAR starts with 201 columns by 11 items; DoStuff grows either dimension as
        ' needed.
        ReDim ItemsRecAR(200, 10)

        'Main Data Structures


        ReDim TagsCurrPerFileAR(200)
        ReDim PtrsPerFileAR(200)
        ReDim TagFNPerFileAR(200)

        TagsCurrPerFileNdx = 0
        ThisTagNdx = -333
        Dim NameIN As String, FullName As String
        InElementBol = False
        iNodeCnt = 0
        Dim NotInventingBol As Boolean

        ' With a StartTag, nodes are skipped until it appears; without one, every node is
        ' processed.
        NotInventingBol = StartTag = NIL

        Do While XR.Read
            If iNodeCnt >= 51 Then i3 = i3
            If NotInventingBol = False Then

                If UCase(XR.Name) = UCase(StartTag) Then
                    NotInventingBol = True
                Else
                    GoTo Whats
                End If
            End If

            If InStr(XR.Value, "4048034") > 0 Then i3 = i3
            XRLast = XR
            iNodeCnt = iNodeCnt + 1
            ThisPrefix = XR.Prefix
            ' And binds before Or. Prefix mode starts order data on a non-empty prefix beginning
            ' with OrderPrefix; name mode starts it on any non-end node named OrderNodeName.
            If DontUsePrefixBol = False And ThisPrefix <> NIL And Left(ThisPrefix, Len(OrderPrefix)) = OrderPrefix Or DontUsePrefixBol = True And XR.Name = OrderNodeName And XR.NodeType <> XmlNodeType.EndElement Then   'Must start accumulating data
                MyPref = ThisPrefix   'This is Namespace
                If FirstPref = NIL And MyPref <> NIL Then FirstPref = MyPref
                ' Example: with prefixes q1, q1, q2 in a row, the count rises at the first q1 (if
                ' it differs from the last saved prefix) and again at q2.
                If DontUsePrefixBol = False And ThisPrefix <> SavePrefix Or DontUsePrefixBol = True And XR.Name = OrderNodeName Then
                    OrderCnt = OrderCnt + 1
                    If OrderCnt = 2 Then i3 = i3
                End If
            End If
            s = XR.Name
            If s = "BillingInfo" Then i3 = i3
            If Right(s, Len(ItemsTag)) = ItemsTag And XR.NodeType <> XmlNodeType.EndElement Then i3 = i3
            RecType = XR.NodeType
            Dim LocalNameX As String = ""
            Dim FullName1 As String = ""
            Dim TheName As String = ""

            '' If we get something like Order Items or Lines or something line this amd we are not in Items, then lets have put the contents in Items.ItemsTag e.g. OrderLineItemItem
            If Right(XR.LocalName, Len(ItemsTag)) = ItemsTag And XR.NodeType <> XmlNodeType.EndElement Then   'cases like "OrderLineItemItem" which should all go into "Item"  
                ItemsCnt = ItemsCnt + 1
                If ItemsEndPtrNotUSed = 0 And ThePtr <> 0 Then ItemsEndPtrNotUSed = ThePtr
                If ItemRecPtr <> 0 Then
                    ThePtr = ItemRecPtr
                    For i3 = ThePtr To UBound(RecAR) - 1
                        RecAR(i3) = NIL
                    Next
                    i3 = i3
                End If
            End If
            If ThisPrefix = "q20" Then i3 = i3
            If XR.Name = "AdminNotes" Then i3 = i3
            If XR.Name = "Archived" And OrderCnt = 2 Then i3 = i3
            If SavePrefix <> NIL Or DontUsePrefixBol = True Then
                ' Order boundary. In prefix mode the saved prefix was an order prefix and a
                ' different non-empty prefix appears; in name mode it is any node named
                ' OrderNodeName, start or end tag. The previous order is flushed first.
                If DontUsePrefixBol = False And ThisPrefix <> SavePrefix And ThisPrefix <> NIL And Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix Or DontUsePrefixBol = True And XR.Name = OrderNodeName Then
                    WriteRecs()
                    ' ReDim without Preserve empties both arrays, so values from one order
                    ' never carry into the next. Each boundary grows them by one.
                    ReDim RecAR(UBound(RecAR) + 1)
                    ReDim ItemsRecAR(UBound(ItemsRecAR, 1) + 1, UBound(ItemsRecAR, 2) + 1)
                    ItemsCnt = -1
                    ' StartPtr returns the next order's fields to the columns where the first
                    ' order's fields began.
                    If StartPtr > 0 Then ThePtr = StartPtr

                ElseIf Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix And s <> NIL And InItemsBol = True And XR.NodeType <> XmlNodeType.EndElement Then
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    FullName = Join(sAR3, "|")  'These are the ones get right, they really expand
                    TheName = XR.LocalName
                    'Find TagFnNdx in
                    For ii = 0 To UBound(TagFNPerFileAR)
                        If TagFNPerFileAR(ii) = NIL Then Exit For
                        TagFn = TagFNPerFileAR(ii)
                        If FullName = TagFn And Right(TheName, Len(ItemsTag)) = ItemsTag Then Exit For
                    Next

                End If
            End If

            ' Nodes without a prefix, such as text, leave the saved prefix unchanged.
            If ThisPrefix <> NIL Then SavePrefix = ThisPrefix    ' Save Last Prefic

            If XR.HasAttributes Then i3 = i3
            If XR.NodeType <> XmlNodeType.Attribute And AttrNmCnt > 0 Then AttrNmCnt = 0

            ' Pops the name that the previous empty element pushed, since that element has no
            ' EndElement node.
            If PseudoEndTagBol Then
                If TagsCurrPerFileNdx = 0 Then
                    i3 = i3
                Else
                    TagsCurrPerFileNdx = TagsCurrPerFileNdx - 1
                End If
                TagsCurrPerFileAR(TagsCurrPerFileNdx) = NIL
            End If
            PseudoEndTagBol = False 'This is for the case where we got an isempty which put in an endtag whic is now processed and getting here
            Dim CmdWd As String = UCase(XR.Name())
            If CmdWd = "WEIGHT" Then i3 = i3
            ' ItemRecPtr is set once per file, at the first element named exactly ItemsTag (any
            ' case); later items rewind to it.
            If UCase(XR.Name) = UCase(ItemsTag) And XR.NodeType = XmlNodeType.Element Then
                If InItemsBol = False And ItemRecPtr = 0 Then ItemRecPtr = ThePtr
                InItemsBol = True
            End If

            If TagLast <> NIL Then HdrLast = TagLast 'Does nothin
            If XR.Name = "OrderNumber" Then i3 = i3
            If XR.Name = "Product" Then i3 = i3
            If XR.Name = "SKU" Then i3 = i3
            If MyTesting And UBound(RecAR) > 163 Then
                If RecAR(162) = NIL Or RecAR(163) = NIL Then i3 = i3
            End If
            Select Case XR.NodeType

                Case XmlNodeType.Attribute
                    AttrNmCnt = AttrNmCnt + 1
                    sAR = Split(TagLast, ":")
                    i2 = UBound(sAR)
                    If i2 > 0 Then   ' This tests for an internal prefix not the XML Namespace
                        If sAR(0) = XMLNS And sAR(1) <> Soap Then
                            MyPref = sAR(1)
                            TagLast = sAR(0)
                        End If
                    End If
                ' An element pushes its name onto the tag stack and looks up its column using the
                ' path of all open elements.
                Case XmlNodeType.Element
                    InElementBol = True
                    TagLast = XR.Name
                    RecNodeVal = NIL

                    If InItemsBol Then i3 = i3
                    If InStr(XR.Name, ItemsTag) > 0 Then i3 = i3    'Any begin Item
                    Dim SS2 As String = TagLast
                    NoOfAttribs = 0
                    If XR.HasAttributes Then

                    End If
                    TagLast = SS2


                    ' Example: with MyPref q1, q1:Order becomes Order.
                    If ThisPrefix <> NIL And ThisPrefix = MyPref Then TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
                    If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap Then
                        If TagsCurrPerFileNdx > UBound(TagsCurrPerFileAR) Then

                            ReDim Preserve TagsCurrPerFileAR(TagsCurrPerFileNdx + 10)

                        End If

                        If ThePtr > UBound(PtrsPerFileAR) Then ReDim Preserve PtrsPerFileAR(ThePtr + 10)
                        ' PtrsPerFileAR(ThePtr) records the stack depth before this element's
                        ' push.
                        PtrsPerFileAR(ThePtr) = TagsCurrPerFileNdx
                        If MyTesting Then
                            If InStr(TagLast, "SKU") > 0 Then i3 = i3
                        End If
                        TagsCurrPerFileAR(TagsCurrPerFileNdx) = TagLast
                        TagsCurrPerFileNdx = TagsCurrPerFileNdx + 1
                    End If
                    ThisTagNdx = -355   'This is to recognize the next tag (iteration) from a tag in the 1rst iteration being repeated as a new tag, keeps from checking older tags
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    ' FullName is the open path, e.g. Order|Items|SKU; it is joined with |, so it
                    ' matches entries built with NameSep only while NameSep is |.
                    FullName = Join(WorkNnsAllPerFileAR, "|")
                    If FullName <> NIL Then i3 = i3
                    If XR.Name = "SizesText" Then i3 = i3
                    If InStr(FullName, UCase(ItemsTag)) > 0 Or InStr(FullName, UCase("OrderLineItemItem")) > 0 Then i3 = i3
                    If MyTesting Then If InStr(FullName, "BillingInfo") > 0 Then i3 = i3
                    Dim j6 As Integer = 0
                    If OrderCnt = 2 Then i3 = i3
                    ' First scan: an exact path match moves ThePtr to that column. Each
                    ' non-matching entry at a higher index, unless excluded, pushes ThePtr up to
                    ' it, so without a match ThePtr ends at the highest such index.
                    For iLastArr = 0 To UBound(TagFNLastPerFileAR)
                        TagFn = TagFNLastPerFileAR(iLastArr)
                        If TagFn = NIL Then Exit For
                        If MyTesting Then If InStr(UCase(FullName), UCase(ItemsTag)) > 0 Then i3 = i3
                        If FullName <> NIL Then
                            i3 = i3
                        End If

                        If FullName = TagFn Then

                            'Just In Case
                            If TagLast = ItemsTag Then GoTo FoundRecPtr
                            sAR2 = Split(FullName, "|")
                            PtrT = UBound(sAR2)
                            NameIN = sAR2(PtrT)
                            ThisTagNdx = iLastArr   'This will reset the IsThisFirstTimeBol which ensures we have found the first sub item, we now either add to list or get first tag of next sub item
                            j = PtrsPerFileAR(iLastArr)

                            If j6 < 0 Then Stop

                            If iLastArr <= j6 Or j6 = 0 Then
                            Else
                                i3 = i3
                            End If
                            ThePtr = iLastArr
                            j6 = iLastArr


                            Exit For
FoundRecPtr:
                            i3 = i3
                        Else
                            If MyTesting And OrderCnt = 2 Then If UCase(TagLast) Like "*TITLE*" Then i3 = i3
                            Dim Keeper As Boolean = True
                            ' Exclusions apply only from the second order on, so the first order
                            ' always places its columns freely.
                            If OrderCnt > 1 Then
                                If DontUseTheseTagsForLookup <> NIL Then
                                    For i3 = 0 To UBound(DontUseTheseTagsForLookupAR)
                                        If InStr(FullName, DontUseTheseTagsForLookupAR(i3)) > 0 Then Keeper = False : Exit For
                                    Next
                                End If
                            End If
                            ThisTagNdx = iLastArr
                            If Keeper And iLastArr > ThePtr Then
                                i3 = i3
                                i3 = iLastArr   'Gets down to the last last array and then we do the work below
                                ThePtr = iLastArr   'This is it
                            End If
                        End If

                    Next
                    If OrderCnt = 0 Then i3 = i3 Else If OrderCnt = 1 Then i3 = i3

                    ' From the second order on, a path found in the template's header array takes
                    ' that column unless an exclusion substring occurs in the path; the items tag
                    ' element itself is never moved.
                    If OrderCnt > 1 Then
                        For iLastArr = 0 To UBound(TagsFnAR)
                            TagFn = TagsFnAR(iLastArr)
                            If TagFn = NIL Then Exit For
                            If MyTesting Then If InStr(UCase(FullName), UCase(ItemsTag)) > 0 Then i3 = i3
                            If FullName = TagFn And TagLast = ItemsTag Then Exit For
                            If FullName = TagFn Then
                                If MyTesting And OrderCnt = 2 Then If UCase(TagLast) Like "*TITLE*" Then i3 = i3
                                Dim Keeper As Boolean = True
                                If DontUseTheseTagsForLookup <> NIL Then
                                    For i3 = 0 To UBound(DontUseTheseTagsForLookupAR)
                                        If InStr(FullName, DontUseTheseTagsForLookupAR(i3)) > 0 Then Keeper = False : Exit For
                                    Next
                                End If
                                ThisTagNdx = iLastArr
                                If Keeper = True Then
                                    i3 = i3
                                    i3 = iLastArr   'Gets down to the last last array and then we do the work below
                                    If XR.Name = "LineItemList" Then i3 = i3
                                    ThePtr = iLastArr   'This is it
                                    Exit For
                                Else
                                    Exit For
                                End If

                            End If
                        Next
                        i3 = i3
                    End If

                    ' Reached when neither scan set ThisTagNdx above zero; the path is recorded at
                    ' iLastArr, and empty slots below it get placeholders.
                    If ThisTagNdx <= 0 Then
                        If iLastArr > UBound(TagFNPerFileAR) Then ReDim Preserve TagFNPerFileAR(iLastArr + 100)
                        TagXX = Join(WorkNnsAllPerFileAR, "|")
                        TagFNPerFileAR(iLastArr) = TagXX
                        If TagFNPerFileAR(iLastArr) = NIL Then TagFNPerFileAR(iLastArr) = "BlankAAA_" & iLastArr   'just so it is not blank
                        For ii = 0 To iLastArr - 1
                            If TagFNPerFileAR(ii) = NIL Then   'will cause bad repeat the same fullname, never to be seen again
                                TagFNPerFileAR(ii) = "BlankAAA_" & ii
                            End If
                        Next
                        Dim TagFNdxTest As String = TagFNPerFileAR(iLastArr)
                        ThisTagNdx = iLastArr + 1   'Means that we have the TagNum as we may have not bothered to move the array up for found itmes
                    End If

                    If FirstTag = NIL Then FirstTag = XR.Name
                    ' Every element sets DoBumpBol, so DoStuff gives it a column even without a
                    ' value; an empty element also schedules the pop for the next pass.
                    If XR.HasValue Then
                        RecNodeVal = XR.Value
                        DoBumpBol = True
                    ElseIf XR.IsEmptyElement Then
                        'we have the element and are done, need to roll back tags
                        DoBumpBol = True
                        PseudoEndTagBol = True
                    Else
                        DoBumpBol = True
                    End If

                ' An end tag pops the stack, except for Soap elements, which were never pushed.
                Case XmlNodeType.EndElement
                    s = XR.Name
                    If XR.Name = "SizesText" Then i3 = i3
                    If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap Then
                        TagsCurrPerFileNdx = TagsCurrPerFileNdx - 1
                        TagsCurrPerFileAR(TagsCurrPerFileNdx) = NIL
                        ' Leaving any element whose name contains ItemsTag (any case) ends item
                        ' mode.
                        If InStr(UCase(XR.Name), UCase(ItemsTag)) > 0 Then InItemsBol = False
                    End If
                    InElementBol = False

                ' Element text arrives as its own node; DoStuff writes it back into the element's
                ' column (see DoTheAttributes).
                Case XmlNodeType.Text
                    RecNodeVal = XR.Value
                    InElementBol = False
                    DoBumpBol = True
                    i3 = i3
                Case XmlNodeType.CDATA
                    RecNodeVal = XR.Value

                Case XmlNodeType.ProcessingInstruction
                    TagLast = XR.Name
                    RecNodeVal = XR.Value

                Case XmlNodeType.Comment
                    RecNodeVal = XR.Value

                Case XmlNodeType.XmlDeclaration
                    i3 = i3
                Case XmlNodeType.Document
                    i3 = i3

                Case XmlNodeType.DocumentType
                    TagLast = XR.Name
                    RecNodeVal = XR.Value
                Case XmlNodeType.EntityReference
                    TagLast = XR.Name


            End Select


            If ThePtr < DebLastTagPtr Then i3 = i3
            ' DoStuff runs for every processed node and stores a value only when DoBumpBol is set.
            If DoStuff() = False Then i3 = i3
            DebLastTagPtr = ThePtr
            NoOfAttribs = 0
            ' Attributes are handled after the element itself, so their columns follow the
            ' element's column.
            If XR.HasAttributes = True And XR.NodeType = XmlNodeType.Element Then
                If OrderCnt > 0 And XR.Name = "LineItemList" Then i3 = i3
                If DoTheAttributes() = False Then i3 = i3
                If Right(XR.LocalName, Len(ItemsTag)) = ItemsTag And XR.NodeType <> XmlNodeType.EndElement Then   'cases like "OrderLineItemItem" which should all go into "Item"  
                    If ThePtr <> 0 Then ItemsEndPtrNotUSed = ThePtr
                End If
            End If
            ' Reading stops at the StartTag end tag; later content in the file is ignored.
            If StartTag <> NIL And UCase(XR.Name) = UCase(StartTag) And XR.NodeType = XmlNodeType.EndElement Then Exit Do
Whats:
            ' The first order node sets StartPtr to the column just before ThePtr, i.e. the order
            ' element's own column; it is module level and is not reset between files.
            If StartPtr = 0 And XR.Name = OrderNodeName Then StartPtr = ThePtr - 1 'Next Data record Reads this record
            If XR.Name <> NIL Then TheLastName = XR.Name
            s = XR.ToString
        Loop

        If SavePrefix = NIL Then    'Verifying it has gone all the way through
            If Instance1Done = False Then
                If HdrWrittenBol = False Then
                    If Left(TheLine, 1) = NameSep Then TheLine = Mid(TheLine, 2)
                    Instance1Done = True
                End If
                ThePtr = 0

            End If
        End If
        ' The last order of the file has no following boundary, so it is flushed here.
        WriteRecs()
        DoTheOrderFile = True
        Exit Function

' Each error is added to ErrAR, which then grows so its last slot stays empty, and AnyErrors makes
' Main stop before renaming.
Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Err=" & Ern & " " & Erd
        FnDebug("ErrX " & Msg)
        ErrAR(UBound(ErrAR)) = Msg
        ReDim Preserve ErrAR(UBound(ErrAR) + 1)
        AnyErrors = True    ' I think this is for the Tags parts of data are not begin lost
        If MyTesting Then Stop : Resume
        ' For an XML parse error the user may resume, which repeats the failing Read; No writes
        ' status 16 and ends the program.
        If Ern = 5 And InStr(Erd, "occurred while parsing") > 0 Then
            Msg = "Problem with file " & NL & TheFFn & NL & "some orders may be missing " & NL & NL & Msg
            FnDebug(Msg)
            retB = MsgBox(Msg & NL & "Attempt to Continue?", MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then Resume
            StatusWrite("16," & Msg)
            CloseEnd()
        End If
    End Function
    ''' <summary>
    ''' Turns each attribute of the current element into its own column by calling DoStuff once per
    ''' attribute, then puts the reader back on the element. On return NoOfAttribs holds the
    ''' attribute count, which the next node's DoStuff subtracts so that the element's text lands
    ''' back in the element's column.
    ''' </summary>
    Private Function DoTheAttributes(Optional ByVal pBackToContent As Boolean = True) As Boolean
        NoOfAttribs = 0
        ' When attributes are off, NoOfAttribs is 0, so the following text node uses the normal
        ' offset of one.
        If DoAttribs = False Then Return True   'We will just not do attributes
        On Error GoTo Err

        Dim kkk As Integer

        Dim AttrName As String

        Dim shortNodeType As Short = 0

        Dim iTagsCurrPerAttrs As Integer
        Dim iAttrCnt As UInt16

        AttrName = XR.Name
        TagLast = XR.Name

        shortNodeType = XR.NodeType
        If shortNodeType = 1 Then
            shortNodeType = shortNodeType
        End If

        ' If the order node has attributes, StartPtr is set here to the column after the element,
        ' before Main's loop can set it.
        If StartPtr = 0 And XR.Name = OrderNodeName Then
            StartPtr = ThePtr
        End If


        If ThisPrefix <> NIL And ThisPrefix = MyPref Then TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
        If InStr(TagLast, "OrderLineItemItem") > 0 Then i3 = i3
        XR.MoveToFirstAttribute()

        iAttrCnt = XR.AttributeCount
        ' Saves the stack depth so the attribute names pushed below can be removed after the loop.
        iTagsCurrPerAttrs = TagsCurrPerFileNdx
        For shortNodeType = 0 To iAttrCnt - 1
            AttrName = XR.Name
            RecNodeVal = XR.Value
            ' Line feeds, carriage returns and tabs are removed so a value cannot split a row or
            ' shift a column.
            RecNodeVal = Replace(Replace(Replace(RecNodeVal, vbLf, NIL), vbCr, NIL), vbTab, NIL)
            If AttrName = "UnitOfMeasure" Then i3 = i3
            If MyTesting Then
                If InStr(RecNodeVal, "12.8") > 0 Then
                    i3 = i3
                End If
            End If
            TagLast = XR.Name
            sAR3 = Split(TagLast, ":")
            i3 = UBound(sAR3)
            ' An xmlns:name declaration, other than the Soap one, sets MyPref to the declared
            ' prefix.
            If i3 > 0 Then   ' Means we have a Prefix
                If sAR3(0) = XMLNS And XR.LocalName <> Soap Then
                    MyPref = XR.LocalName
                End If
                Dim ThisPfX As Boolean = (ThisPrefix <> NIL And ThisPrefix = MyPref)
            End If


            sAR3 = TagsCurrPerFileAR
            ReDim Preserve sAR3(TagsCurrPerFileNdx - 1)
            s = Join(sAR3, NameSep)
            If Left(s, 1) = NameSep Then s = Mid(s, 2)
            ' Attributes under a prefix other than FirstPref, or on the order node in name mode,
            ' get no column name; the rest get path plus attribute name and are pushed onto the
            ' stack.
            If DontUsePrefixBol = False And ThisPrefix <> FirstPref And ThisPrefix <> NIL Or DontUsePrefixBol = True And XR.Name = OrderNodeName Then
                i3 = i3
            Else
                Dim tn As String = NIL
                If s <> NIL Then tn = NameSep
                If TagLast = "UnitPrice" Then i3 = i3
                TagFNLastPerFileAR(ThePtr) = s & tn & TagLast
                TagsCurrPerFileAR(TagsCurrPerFileNdx) = TagLast
                TagsCurrPerFileNdx = TagsCurrPerFileNdx + 1
                If ThePtr > UBound(PtrsPerFileAR) Then ReDim Preserve PtrsPerFileAR(ThePtr + 10)
                PtrsPerFileAR(ThePtr) = TagsCurrPerFileNdx
                If Left(TagFNLastPerFileAR(ThePtr), 1) = NameSep Then TagFNLastPerFileAR(ThePtr) = Mid(TagFNLastPerFileAR(ThePtr), 2)
            End If
            If TagFNLastPerFileAR(ThePtr) = NIL Then TagFNLastPerFileAR(ThePtr) = "BlankAAA__" & ThePtr   'fillin

            If RecNodeVal = "3061" Then i3 = i3

            ' Inside an item the raw value is also stored per item at the current column.
            If InItemsBol Then
                ItemsRecAR(ThePtr, ItemsCnt) = RecNodeVal
            End If

            If RecNodeVal = NIL Then i3 = i3

            DoBumpBol = True                ' This is actaully and IsTheFirstTimeBol

            If AttrName = "LineItemId" Then i3 = i3
            If RecNodeVal = "3061" Then i3 = i3
            Ss = RecNodeVal
            ' DoStuff places the value at ThePtr and advances it by one.
            If DoStuff() = False Then i3 = i3

            XR.MoveToNextAttribute()

        Next


        RecNodeVal = NIL
        ' Clears the pushed attribute names and restores the saved depth.
        For kkk = iTagsCurrPerAttrs To TagsCurrPerFileNdx
            TagsCurrPerFileAR(kkk) = NIL
        Next
        If TagsCurrPerFileNdx <> iTagsCurrPerAttrs Then i3 = i3
        TagsCurrPerFileNdx = iTagsCurrPerAttrs
        ' MoveToContent returns the reader from the attribute to the owning element, so the next
        ' Read continues after the element.
        If pBackToContent Then
            XR.MoveToContent()
        Else
            i3 = i3   ' Keep cursor at first Attribute
        End If
        ' Example: element in column 10 moves ThePtr to 11; two attributes fill 11 and 12 and
        ' leave ThePtr at 13; the text node uses 13 + (-1) - 2 = 10 and leaves ThePtr at 13.
        NoOfAttribs = iAttrCnt

        Return True

Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Do The Attributes Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg) : End
    End Function

    ''' <summary>
    ''' Stores RecNodeVal at the current column of RecAR, and per item in ItemsRecAR, when DoBumpBol
    ''' is set. It then advances ThePtr, names the column's header from the open-tag path, and grows
    ''' the column arrays before ThePtr can pass their end.
    ''' </summary>
    Private Function DoStuff() As Boolean
        Dim i4, m, m2 As Integer
        Dim i, i3 As Integer
        Dim TheTag As String
        Dim TheLine As String

        On Error GoTo Err

        If MyTesting Then       'bug only figuring out how to stop when get to it.
            Dim pt As Integer
            pt = InStr(RecNodeVal, "12.8")   'Does this column have the bug w/ for a reason not clear
            If pt > 0 Then i4 = i4 'some place to put a break point
        End If

        i4 = UBound(TagFNLastPerFileAR)
        ' Grows all column arrays by 20 slots past ThePtr once ThePtr reaches the last index.
        If ThePtr >= UBound(TagFNLastPerFileAR) Then    ' This is a lead pointer which is supposed to be bigger than the lowest level
            ReDim Preserve TagFNLastPerFileAR(ThePtr + 20)
            ReDim Preserve RecAR(ThePtr + 20)
            ReDim Preserve TagLastPerFileAR(ThePtr + 20)
            ' ReDim Preserve can change only the last dimension of a two-dimensional array, so the
            ' column dimension is grown by copying into a new array.
            Dim TempArray(,) As String = ItemsRecAR
            ReDim ItemsRecAR(UBound(ItemsRecAR, 1) + 20, UBound(ItemsRecAR, 2))

            For m2 = 0 To UBound(TempArray, 1)
                For m = 0 To UBound(TempArray, 2)
                    ItemsRecAR(m2, m) = TempArray(m2, m)
                Next
            Next

        End If

        If MyTesting Then
            Dim pt As Integer
            pt = InStr(RecNodeVal, "3061")
            If pt > 0 Then i4 = i4
        End If
        ' Line feeds, carriage returns and tabs are removed so a value stays in one tab-separated
        ' cell.
        RecNodeVal = Replace(Replace(Replace(RecNodeVal, vbLf, NIL), vbCr, NIL), vbTab, NIL)
        hSar = Split(TagLast, ":")
        iHdr = UBound(hSar)

        If iHdr <> 0 And ThisPrefix = MyPref And MyPref <> NIL Then
            TagLast = hSar(1)
        End If

        ' A value that begins with the current prefix loses it: with prefix q1, q1:Shipped becomes
        ' Shipped, and q1:a:b becomes a.
        sAR = Split(RecNodeVal, ":")

        iRec = UBound(sAR)
        If iRec <> 0 And Left(RecNodeVal, Len(ThisPrefix)) = ThisPrefix And ThisPrefix <> NIL Then
            RecNodeVal = sAR(1)
        End If

        If TagFNLastPerFileAR(ThePtr) = NIL Then   'generate blank name, we had no data for this element
            WorkNnsAllPerFileAR = TagsCurrPerFileAR
            ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
            TheTag = Join(WorkNnsAllPerFileAR, NameSep)
            i4 = i4
        Else
            i4 = i4
        End If

        ' DoBumpBol is cleared here, so each value is placed at most once.
        If DoBumpBol = True Then
            DoBumpBol = False
            ' Values are placed for every node not named after Soap, and for every text node.
            If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap And (MyPref <> NIL Or MyPref = NIL) Or XR.NodeType = XmlNodeType.Text Then
                ' Only elements and attributes under FirstPref name their column; text nodes never
                ' rename a header.
                If XR.NodeType <> XmlNodeType.Text And ThisPrefix = FirstPref Then
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    If ThisPrefix <> NIL Then
                        sAR = Split(TagLast, ":")
                        i = UBound(sAR)
                        If i > 0 And ThisPrefix = MyPref And MyPref <> NIL Then
                            TagLast = sAR(1)
                        End If

                    End If

                    TheTag = Join(WorkNnsAllPerFileAR, NameSep)
                    m = UBound(WorkNnsAllPerFileAR)
                    If m > 0 And Left(TagLast, Len(MyPref)) = MyPref And MyPref <> NIL Then
                        TagLast = Mid(TagLast, Len(MyPref) + 2)
                    End If
                    If TheTag = "AdminNotes" Or TagLast = "AdminNotes" Then
                        i4 = i4
                    End If
                    ' Column 0 takes the bare tag name; every later column takes the full path
                    ' joined with NameSep.
                    If ThePtr > 0 Then
                        TagLastPerFileAR(ThePtr) = TheTag
                        i4 = i4
                    Else
                        TagLastPerFileAR(ThePtr) = TagLast
                    End If
                Else
                    Dim g As String = Join(WorkNnsAllPerFileAR, NameSep) & NameSep & TagLast
                End If
                ' Columns still without a header get a BlankAAA____ placeholder, so the header row
                ' keeps its positions.
                If TagLastPerFileAR(ThePtr) = NIL Then TagLastPerFileAR(ThePtr) = "BlankAAA____" & ThePtr   'add name to blank
                Dim Attrs As Short = 0
                ' A text node belongs to the element before it, so it writes one column back and
                ' does not advance ThePtr.
                If XR.NodeType = XmlNodeType.Text Then Attrs = -1
                If InItemsBol = True Then i3 = i3
                ' More items than columns in the second dimension grows that dimension by 30.
                If ItemsCnt > UBound(ItemsRecAR, 2) Then ReDim Preserve ItemsRecAR(UBound(ItemsRecAR, 1), ItemsCnt + 30)
                If ItemsCnt > -1 And ItemsCnt <= UBound(ItemsRecAR, 2) And ThePtr + Attrs <= UBound(ItemsRecAR, 1) Then ItemsRecAR(ThePtr + Attrs - NoOfAttribs, ItemsCnt) = RecNodeVal
                ' Target column is ThePtr + Attrs - NoOfAttribs: 0 offset for elements and
                ' attributes, -1 for plain text, and -1 minus the attribute count for text after
                ' attributes.
                Dim iDEBUG As Short = ThePtr + Attrs - NoOfAttribs
                If OrderCnt > 1 Then i4 = i4   ' kludge so I can put a break point

                Dim HaveDont As Boolean = True
                If 0 And DontUseTheseTagsForLookup <> NIL And OrderCnt > 1 Then
                    For i3 = 0 To UBound(DontUseTheseTagsForLookupAR)
                        If InStr(TagLast, DontUseTheseTagsForLookupAR(i3)) > 0 Then HaveDont = False : Exit For
                    Next
                End If
                If HaveDont = True Then
                End If

                If iDEBUG = 162 Then
                    i3 = i3
                End If
                If MyTesting Then If InStr(RecNodeVal, "12.8") > 0 Then i3 = i3
                RecAR(iDEBUG) = RecNodeVal

                ' Elements and attributes advance ThePtr by one; text leaves it unchanged.
                ThePtr = ThePtr + 1 + Attrs
                TagLast = NIL
                RecNodeVal = NIL
            Else
                i3 = i3
            End If
            ' A tag prefix beginning with InstanceId sets InstanceNo to the rest of the prefix,
            ' e.g. q3 gives 3.
            If iHdr > 0 And Left(hSar(0), 1) = InstanceId Then
                i3 = CInt(Val(Mid(hSar(0), 2)))
                TheLine = TagLast
                InstanceNo = Mid(hSar(0), 2)
            End If
        End If
        ' Resetting NoOfAttribs means only the first node after an attributed element gets the
        ' attribute offset.
        NoOfAttribs = 0                 'Shutdown on Attrs
        Return True

Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Do Stuff Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg)
        End
    End Function

    ''' <summary>
    ''' Appends one timestamped line to the debug log. The log sits in PthNotData, is named from
    ''' OutFnNoExt plus a date suffix outside testing, and is opened and closed on every call
    ''' through file number 95.
    ''' </summary>
    Function FnDebug(ByVal pID As String) As Boolean
        Static DebugFnBol As Boolean
        Dim DebFn As String = ""
        Dim D1 As String = ""
        Dim d2 As Double = 0

        On Error GoTo Err
        Static DebFFn As String = ""
        Static DebugFileNum As Integer = 95
        Static LastTimer As Double
        ' After the user chose to continue without logging, every later call returns at once.
        If DebugFnBol = True Then Exit Function
        If MyTesting = False Then D1 = "_" & Format(Today.Date, "yyyyMMdd")
        ' The logged number is the seconds since the previous call; the first call gets 0.
        d2 = Timer - LastTimer
        Sss = My.Application.Info.AssemblyName & " " & Today & " " & TimeOfDay & " " & Format(d2, "###0.0000") & " "
        ' The log name is fixed on the first call, when OutFnNoExt and PthNotData have already
        ' been set; that call also writes the assembly version line.
        If DebFFn = NIL Then
            d2 = 0
            DebFn = Replace(OutFnNoExt, ":", "")   'Best name strategy was to use OutFileNoExt
            ' Without a log folder the message is shown in a box instead, and nothing is written.
            If PthNotData = NIL Then MsgBox("Path not set but have a debug log entry Entry" & NL & pID) : Return True
            DebFFn = PthNotData & "DebugXMLSoap2tdtNP" & DebFn & D1 & ".log"    'Default Order File Name is Year Month Day
            FileOpen(DebugFileNum, DebFFn, OpenMode.Append)
            DebFn = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.MajorRevision & "." & My.Application.Info.Version.MinorRevision
            PrintLine(DebugFileNum, Sss & DebFn)
        Else
            FileOpen(DebugFileNum, DebFFn, OpenMode.Append)
        End If
        PrintLine(DebugFileNum, Sss & pID & " " & WhereAt)
        FileClose(DebugFileNum)
        LastTimer = Timer
        Return True
' Yes turns off logging for the rest of the run, No writes status 99 and ends, and Cancel keeps
' logging on so the next call tries again.
Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Fn Debug Err=" & Ern & " " & Erd & NL & "File=" & DebFFn & NL & NL & "Hit Yes to continue without Debug log, No to terminate, Cancel to continue "
        retB = MsgBox(Msg, MsgBoxStyle.YesNoCancel)
        If retB = MsgBoxResult.Yes Then
            DebugFnBol = True
        ElseIf retB = MsgBoxResult.No Then
            StatusWrite("99,Terminated by user " & Msg)
            CloseEnd()
        End If
    End Function
    ''' <summary>
    ''' Returns the given date and time, or today and now when omitted, as yyyyMMdd_HHmmss. An
    ''' invalid date or time returns an empty string at once. Example: a time of 9:05:03 gives a
    ''' result ending in _090503 and a pOutTime of 09:05:03.
    ''' </summary>
    Function GetDateTimeString(Optional ByRef pDt As Object = Nothing, Optional ByRef pTm As Object = Nothing, Optional ByRef pOutDate As String = NIL, Optional ByRef pOutTime As String = NIL) As Object

        On Error GoTo Err
        Dim TimeParts As Object
        Dim yyyymmdd As Object
        Dim hhmmss As Object
        Dim dteTime As Object
        GetDateTimeString = NIL
        If IsNothing(pOutDate) = False Then pOutDate = NIL
        If IsNothing(pOutTime) = False Then pOutTime = NIL
        If IsNothing(pDt) = False Then If IsDate(pDt) = False Then Exit Function
        If IsNothing(pTm) = False Then If IsDate(pTm) = False Then Exit Function
        Dim dte As Date = Today
        If IsNothing(pDt) = False Then dte = pDt
        Dim tme As Date = TimeOfDay
        If IsNothing(pTm) = False Then tme = pTm
        dteTime = tme

        ' Each part is zero-padded, so the date part always has eight digits.
        yyyymmdd = Format(Val(Year(dte)), "0000") & Format(Val(Month(dte)), "00") & Format(Val(Day(dte)), "00")
        TimeParts = Split(dteTime, ":")
        Dim max As Object = UBound(TimeParts)
        Dim hh As Short = Hour(dteTime)
        Dim mm As Short = Minute(dteTime)
        Dim secs As Short = Second(dteTime)

        hhmmss = Format(hh, "00") & Format(mm, "00") & Format(secs, "00")

        dteTime = yyyymmdd & "_" & hhmmss
        ' pOutDate and pOutTime are rebuilt from the padded parts with dashes and colons.
        If IsNothing(pOutDate) = False Then pOutDate = Left(yyyymmdd, 4) & "-" & Mid(yyyymmdd, 5, 2) & "-" & Right(yyyymmdd, 2)
        If IsNothing(pOutTime) = False Then pOutTime = Left(hhmmss, 2) & ":" & Mid(hhmmss, 3, 2) & ":" & Right(hhmmss, 2)


        GetDateTimeString = dteTime
        Exit Function
Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Exit Function
            Resume
        Else
            MsgBox(Msg)
        End If

        Exit Function


    End Function

    ''' <summary>
    ''' Writes one status line in the form code,text (0 OK, 8 not found, 12 failure, 16 error, 20
    ''' abort or rename failure, 99 user stop). With the default Output mode each call replaces the
    ''' file, so it holds only the latest status. Every message is also sent to the debug log.
    ''' </summary>
    Function StatusWrite(ByVal pMsg As String, Optional ByVal pMode As OpenMode = OpenMode.Output, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Short = 3, Optional ByVal pEnd As Boolean = False) As Boolean
        FnDebug(pMsg)

        ' Before the status file name is known, the message is shown in a box and not written.
        If StatusFFn = NIL Then MsgBox("Status File Name not set Msg=" & pMsg) : Return True
        If pOpen Then FileOpen(pFno, StatusFFn, pMode)
        PrintLine(pFno, pMsg)
        If pClose Then
            FileClose(pFno)
        End If
        If pEnd Then
            CloseEnd()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Applies each find/replace pair of ReplaceCharsAR to the whole text in table order, so a
    ''' later pair also sees what earlier pairs produced. After an error it writes status 16 and
    ''' returns the input unchanged.
    ''' </summary>
    Public Function ReplaceBadChars(ByVal pS As String) As String
        Dim qt As Integer = 0
        Dim qt2 As Integer = 0
        Dim SaveS As String = pS
        ReplaceBadChars = pS
        Dim SaveS1 As String = pS

        On Error GoTo Err

        For qt = 0 To UBound(ReplaceCharsAR) Step 2

            ' A trailing entry without a replacement partner is skipped.
            If qt + 1 > UBound(ReplaceCharsAR) Then Exit For
            'THIS SECTION IS SO I CAN PUT A BREAK POINT ON THE FIRST OCCURANCE OF aN OCCURANCE OF A DEFINITELY BAD CHARACTERr
            If MyTesting = True Then
                qt2 = InStr(pS, ReplaceCharsAR(qt))
                If qt2 > 0 Then qt = qt
                qt = qt
            End If
            pS = Replace(pS, ReplaceCharsAR(qt), ReplaceCharsAR(qt + 1))
        Next
        If InStr(pS, "®") > 0 Then qt = qt
        For qt = 1 To Len(pS)
            qt2 = Asc(Mid(pS, qt, 1))

        Next
        If pS <> SaveS1 Then qt = qt


        ReplaceBadChars = pS
        Exit Function
Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Replace Bad Chars Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg)

    End Function
    ''' <summary>
    ''' Returns the index of the first entry equal to pTag, searching up to pNdx when that is 0 or
    ''' more and to the array's end otherwise; returns -90 when nothing matches.
    ''' </summary>
    Private Function FindTagFNinArray(ByVal pTag As String, ByVal pAR() As String, Optional ByVal pNdx As Short = -9) As Short
        Dim ii As Short = 0
        Dim ixMax As Short = 0

        On Error GoTo Err

        ixMax = UBound(pAR)
        If pNdx > -1 Then ixMax = pNdx

        For ii = 0 To ixMax
            If pTag = pAR(ii) Then Return ii
        Next


        Return -90
Err:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Find Tag Fn in Array Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg)

    End Function
    ''' <summary>
    ''' Builds ReplaceCharsAR from ReplaceChars.dat in Pth, or from the built-in list when that file
    ''' is missing. Entries are comma-separated, and line breaks also count as separators. A source
    ''' entry of A followed by a number becomes that character code, e.g. A9 becomes a tab.
    ''' </summary>
    Public Function LoadReplaceCharsDat() As Boolean
        Dim max As Integer = 0
        Dim cnt As Integer = 0
        Dim sData As String = ""
        Dim i As Integer
        Dim s As String

        If My.Computer.FileSystem.FileExists(Pth & "ReplaceChars.dat") = True Then
            FnDebug("Pre Do It - have Replace Char Table")
            Dim f As FileStream
            f = New FileStream(Pth & "ReplaceChars.dat", FileMode.Open, FileAccess.Read)
            Dim x As StreamReader
            x = New StreamReader(f)
            sData = x.ReadToEnd()
            x.Close()
            f.Close()
        Else 'Static replacements
            sData = "†,+,‡,+,‰,%,™,tm,~,s,–,-," & _
                "—,-,¡,i,¢,c,£,e,¤,c,¥,y,¦,l,§,s,¨,.,©,c,ª,a,«,',¬,]," & ChrW(173) & ",-,®,c," & _
                "¯,-,°,o,±,+,²,2,³,3,´,',µ,u,¶,p,·,.,¸,.,¹,1,º,0,»,),¼,4,½,2,¾,3,¿,?,À,A,Á," & _
                "A,Â,A,Ã,A,Ä,A,Å,A,Æ,E,Ç,C,È,E,É,E,Ê,E,Ë,E,Ì,I,Í,I,Î,I,Ï,I,Ð,D,Ñ,N,Ò,O,Ó,O," & _
                "Ô,O,Õ,O,Ö,O,×,x,Ø,O,Ù,U,Ú,u,Û,u,Ü,u,Ý,y,Þ,t,ß,b,à,a,á,a,â,a,ã,a,ä,a,å,a,æ,e," & _
                "ç,c,è,e,é,e,ê,e,ë,e,ì,i,í,i,î,i,ï,i,ð,o,ñ,n,ò,o,ó,o,ô,o,õ,o,ö,o,÷,/,ø,o,ù,u," & _
                "ú,u,û,u,ü,u,ý,y,þ,p,ÿ,y,…, ,…, "
        End If
        ReplaceCharsAR = Split(Replace(sData, NL, Comma), Comma)
        max = UBound(ReplaceCharsAR)
        ' An even last index means an odd entry count, i.e. one entry has no partner; it is only
        ' logged.
        cnt = max Mod 2
        If cnt = 0 Then
            FnDebug("Main - Odd number of replacements entries.  Should be even " & max)
        End If
        For i = 0 To UBound(ReplaceCharsAR) Step 2
            s = UCase(ReplaceCharsAR(i))
            If Len(s) > 1 Then
                If Left(s, 1) = "A" Then
                    Dim CharCode As Integer = CInt(Val(Mid(s, 2)))
                    s = Chr(CharCode)
                    ReplaceCharsAR(i) = s
                End If

            End If
        Next
        ' Appends 256 slots and puts character codes from 128 upward in every second one, starting
        ' just past the loaded entries.
        cnt = UBound(ReplaceCharsAR)
        ReDim Preserve ReplaceCharsAR(cnt + 256)
        i3 = UBound(ReplaceCharsAR)
        i4 = 128
        For i = cnt + 1 To i3 Step 2
            ReplaceCharsAR(i) = Chr(i4)
            i4 = i4 + 1
        Next
        If MyTesting = True Then
            For i = 0 To UBound(ReplaceCharsAR) Step 2
                If ReplaceCharsAR(i) = " " Then i = i
            Next
        End If
    End Function
    ''' <summary>
    ''' Ends the process at once; no code after the call in the caller runs.
    ''' </summary>
    Public Sub CloseEnd()
        End
    End Sub

End Module
