Option Explicit On
Imports System.IO
Imports System.Xml
''' <summary>
''' Holds all state for the run in module fields shared by Main, DoTheOrderFile, DoTheAttributes,
''' DoStuff and WriteRecs. A single forward-only XmlTextReader walks each file, a stack of open
''' element names gives every value a path, each path is matched to a column, and WriteRecs writes
''' one tab-separated row per order item.
''' </summary>
Module XMLSoap2VALBEVO
    '''<summary>
    ''' This program extracts "soap" order files
    ''' and outputs them as a valbevo file.  Unlike similar programs
    ''' this program attempts to detect file changes and makes obvious
    ''' changes to the xml if necessary.
    ''' </summary>
    ''' <remarks>
    ''' The essence is that each order node has a "Prefix".  This prefix increments
    ''' for each sub-level.  Therefore, the test is whether the prefix starts with the
    ''' order prefix.  Some orders have no prefix.  In this case,
    ''' use the node name like "Orderitem".
    ''' </remarks>
    Public Const Copyright As String = "Copyright 2007-2009 by LorveTor Corp., Sampletown, ZZ USA. All Rights Reserved"
    ''' <summary>
    ''' ErrAR and ErrNoAR are parallel arrays: a message and its severity share an index.
    ''' DoTheOrderFile's handler fills the current last slot and then grows both by one, so the last
    ''' slot is normally the free one. Main reports the highest severity found in ErrNoAR.
    ''' </summary>
    Public ErrAR() As String
    Public ErrNoAR() As Int16
    Public Const Comma As String = ","
    Dim FileNmPtr As Int16
    ''' <summary>
    ''' Field separator that WriteRecs passes to Join. Main and LoadReplaceCharsDat each declare a
    ''' local Integer named t, which hides this constant inside them.
    ''' </summary>
    Public Const t As String = vbTab
    Public Const TS2 As String = vbTab & vbTab
    Public Const TS5 As String = vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const TS10 As String = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const NIL As String = ""
    Public Const SP As String = " "
    Public Const NL As String = vbCrLf
    Public Const DQ As String = """"
    Public Const DDQ As String = """"""
    Public Const BackSlash = "\"
    ''' <summary>
    ''' Filled in Main by splitting DontUseTheseTagsForLookup on semicolons; DoTheOrderFile reads it
    ''' only from the second order onward.
    ''' </summary>
    Public DontUseTheseTagsForLookupAR() As String
    Public Const Soap = "soap"
    ''' <summary>
    ''' The command line split on commas and read by position through ArgsPtr, so no single argument
    ''' can contain a comma.
    ''' </summary>
    Public ArgsAR() As String
    ''' <summary>
    ''' First index is the column, second is the item number within the current order. A slot left
    ''' as Nothing tells WriteRecs to keep the order-level value from RecAR for that column.
    ''' </summary>
    Dim ItemsRecAR(,) As String
    ''' <summary>
    ''' Input file paths, one for each non-blank line of the list file; holds only the single input
    ''' name when no list file is given.
    ''' </summary>
    Dim InFFnAR() As String
    Public Ern As String
    Public Erd As String
    Public Msg As String
    ''' <summary>
    ''' Set to vbYes by DoTheOrderFile's handler when an XML error is recoverable. Main checks it
    ''' after a False result to choose between logging only and recording severity 12; it also
    ''' receives message-box answers.
    ''' </summary>
    Public retB As Object
    Dim DataPath As String
    Dim HdrWrittenBol As Boolean
    Dim XRsave As XmlTextReader
    Dim XRLast As XmlTextReader
    ''' <summary>
    ''' XR is reassigned for every file and shared by DoTheOrderFile, DoTheAttributes and DoStuff,
    ''' which all move or read the same reader position.
    ''' </summary>
    Dim XR As XmlTextReader
    Dim Atr As XmlAttribute
    Dim i, i2, i3, i4 As Integer
    Dim s, Ss, Sss, S1, S2, S3 As String
    Dim iHdr As UInteger
    Dim iRec As UInteger
    ''' <summary>
    ''' Header path for each column index; WriteRecs joins it with tabs to produce the header line.
    ''' </summary>
    Dim TagLastPerFileAR() As String
    Dim sAR() As String
    ''' <summary>
    ''' Values of the current order, one per column; emptied by ReDim whenever a new order begins.
    ''' </summary>
    Dim RecAR() As String
    ''' <summary>
    ''' Next column to fill. Element, text and attribute handling advance it, and a match against a
    ''' known path can move it forward to that path's column.
    ''' </summary>
    Dim ThePtr As Int32
    Dim Node As XmlNode
    Dim VT As ValueType
    Dim InstanceId As String
    Dim Instance1Done As Boolean
    Dim iET As UInteger
    ''' <summary>
    ''' Set by DoTheOrderFile to tell DoStuff to store Rec and advance ThePtr; DoStuff clears it as
    ''' soon as it acts on it.
    ''' </summary>
    Dim DoBumpBol As Boolean
    ''' <summary>
    ''' Stack of open element names, with iNmLastPerFile as its depth. Start tags push, end tags and
    ''' empty elements pop, and joining the first iNmLastPerFile names gives a path such as
    ''' "Orders|Order|ShipTo".
    ''' </summary>
    Dim NnmsLastTagPerFileAR() As String
    Dim iNmLastPerFile As UInteger
    ''' <summary>
    ''' Stack depth at the time each column was assigned, indexed by column.
    ''' </summary>
    Dim iNmsPerFileAR() As Integer
    ''' <summary>
    ''' Element paths seen in the current file; scans stop at the first empty entry.
    ''' </summary>
    Dim NmsAllPerFileAR() As String
    Dim ThisNmsNdx As Integer
    ''' <summary>
    ''' The "All" tables receive the per-file tables right after the template pass. DoTheOrderFile
    ''' allocates fresh per-file arrays with ReDim, so these keep the template's paths for every
    ''' later input file.
    ''' </summary>
    Dim NmsAllAR() As String
    Dim NmsLastPerFileAR() As String
    Dim NnmsLastTagAllAR() As String
    Dim iNmsAllAR() As Integer
    Dim iNmLastAll As Integer
    ''' <summary>
    ''' OutFFn is the temporary "~" output path, OutFFnDone the final path, and StatusFFn the status
    ''' file that the calling tool reads.
    ''' </summary>
    Dim OutFFn, StatusFFn, OutFFnNoExt As String
    Dim sAR2(), sAR3() As String
    ''' <summary>
    ''' First command-line argument; Main ends with a message when it is empty, unless MyTesting is
    ''' set.
    ''' </summary>
    Dim ExKey As String
    Public TheCmd As String
#Region "Declare Variables"
    Private BinZero As String = vbNullChar
    ''' <summary>
    ''' Search and replacement entries in alternating slots; LoadReplaceCharsDat replaces this whole
    ''' array before any input file is cleaned.
    ''' </summary>
    Public ReplaceCharsAR() As String = Split("ä,oa", ",")
    ''' <summary>
    ''' Kernel32 Sleep pauses the thread for the given number of milliseconds; Main's handler uses
    ''' it between retries on a locked file.
    ''' </summary>
    Public Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)
    Public D, D1, D2, D3, D4, D5 As Double
    ''' <summary>
    ''' Non-fatal problems such as undersized input files raise MaxErrRet and append text to
    ''' MaxErrStr; the per-file status line reports them.
    ''' </summary>
    Public MaxErrRet As Int16 = 0
    Public MaxErrStr As String = ""
    Public RunningSilentBol As Boolean = True
    Public L, L1, L2 As Long
    ''' <summary>
    ''' DebugFFn holds the input file being parsed, for error messages. FnDebug declares its own
    ''' Static of the same name, which hides this field inside that function.
    ''' </summary>
    Private DebugFilesCnt As Int64 = 0
    Private DebugFFn As String = ""

    '''<summary>
    ''' Windows directory
    ''' </summary>
    ''' <remarks></remarks>
    Public WinDir As String = ""
    Public ProgramFiles As String = ""
    ''' <summary>
    ''' Default semicolon list of tag names. From the second order on, a path containing any of them
    ''' does not pull ThePtr to its matching column. A non-empty argument replaces this list.
    ''' </summary>
    Public DontUseTheseTagsForLookup As String = "OrderLineItemInvoice;LineItemType"
    ''' <summary>
    ''' True switches order detection from namespace prefixes to elements named OrderNodeName.
    ''' </summary>
    Dim DontUsePrefixBol As Boolean = False
    ''' <summary>
    ''' Counts order boundaries across the whole run; DoTheOrderFile never resets it, so it keeps
    ''' rising from one file to the next.
    ''' </summary>
    Dim OrderCnt As Int16 = 0
    Dim OrderNodeName As String = ""

    ''' <summary>
    ''' Keeps output channel 2 opened once, unless each file is written and renamed separately.
    ''' </summary>
    Public OutputFileOpened As Boolean = False

    '''<summary>
    ''' Name of the XML template, used as a starting point
    ''' This template must contain all the data positions for 
    ''' the valbevo file.
    ''' </summary>
    ''' <remarks></remarks>
    Public TemplateName As String = ""
    ''' <summary>
    ''' DataPath with its "Data" folder removed. It holds the status and debug logs,
    ''' ReplaceChars.dat and the XMLs template folder.
    ''' </summary>
    Public ProdPath As String = ""
    'Filler string made of repeated copyright notices
    Public FillIt As String = Copyright & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright & Copyright
    Public fillit2 As String = Space(10001)
    Public ArgsPtr As Int16 = 0
    Public ArgsMax As Int16 = 0
    ''' <summary>
    ''' COM FileSystemObject from the Scripting runtime, used for existence checks, file size and
    ''' the final move; Main replaces it with a CreateObject instance.
    ''' </summary>
    Public SysFileObj As New Scripting.FileSystemObject '  Create NEW object
    ''' <summary>
    ''' Namespace prefix that marks order elements. With "q", prefixes such as "q1" and "q2" each
    ''' mark a different order.
    ''' </summary>
    Public OrderPrefix As String = "q"
    ''' <summary>
    ''' Progress label appended to debug lines and error messages, so a failure shows which step was
    ''' running.
    ''' </summary>
    Public WhereAt As String = "Just Started"
    Public TheFn As String = ""
    Public TheFFn As String = ""
    Public StopOnErr As Boolean = False
    ''' <summary>
    ''' Set only by DoTheOrderFile's handler. Together with a severity above 4, it makes Main stop
    ''' before renaming the temporary output.
    ''' </summary>
    Public AnyErrors As Boolean = False
    ''' <summary>
    ''' Element name suffix that marks one line item; each occurrence starts a new item row in
    ''' ItemsRecAR.
    ''' </summary>
    Dim ItemsTag As String = "OrderLineItemItem"
    Dim InItemsBol As Boolean = False
    ''' <summary>
    ''' Index of the current item in ItemsRecAR; -1 means the current order has no item yet, and
    ''' WriteRecs then writes no row.
    ''' </summary>
    Dim ItemsCnt As Int32 = 0
    Dim InFFnFFns As String = ""
    Dim InFFnCnt As Int16 = 0
    ''' <summary>
    ''' Column where the first item's fields began in this file; each later item restarts at it, so
    ''' the same item field always lands in the same column.
    ''' </summary>
    Public ItemRecPtr As Int32 = 0
    Public DoEachFileSeparatelyBol As Boolean = False
    Dim iNodeCnt As Int32 = 0
    Dim XMLPath As String = ""

    Dim WriteMTCols As Boolean = False        'True to write columns for MT0x
    Dim DoAttribs As Boolean = False          'True to write the attributes as columns

    Dim InFFNNoExt As String = "", InFnNoExt As String = ""
    Dim FirstTag As String = "", MyPref As String = "", FirstPref As String = "", Rec As String = ""
    Dim TagLast As String = "", HdrLast As String = "", ThisPrefix As String = "", SavePrefix As String = "", InstanceNo As String = ""
    'EndTagAR - Array of End Tags (levels)
    Dim EndTagAR(200) As String
    ''' <summary>
    ''' Joins path parts in header names; some path joins in DoTheOrderFile use a literal "|"
    ''' regardless of this value.
    ''' </summary>
    Dim NameSep As String = "|"
    ''' <summary>
    ''' Negative values are sentinels meaning no column matched the current path.
    ''' </summary>
    Dim ThisHdrNdx As Integer = -4
    Dim OutFn As String = "X", OutFnExt As String = "valbevo", OutFFnDone As String = "", OutFnNoExt As String = ""
    Dim sarCnt As Int16 = 0, sAR2Cnt As Int16 = 0, sAR3Cnt As Int16 = 0
    Dim AttrNmCnt As UInt32 = 0
    Dim InElementBol As Boolean = False
    Dim hSar(10) As String
    Dim XMLNS As String = "xmlns"
    ''' <summary>
    ''' Set for an empty element such as &lt;X a="1"/&gt;. XmlReader gives no EndElement for it, so
    ''' the next node pops its name from the stack instead.
    ''' </summary>
    Dim PseudoEndTagBol As Boolean = False
#End Region

    ''' <summary>
    ''' The testing flags are set only when the program's folder path contains "\ACCNT\CODE\";
    ''' ReportErr controls whether message boxes appear.
    ''' </summary>
    Public AppPath As String = My.Application.Info.DirectoryPath
    Public MyTesting As Boolean = False
    Public MyTesting2 As Boolean = False
    Public MyComputer As Boolean = False
    Public DoHdrNameChk As Boolean = False
    Public ReportErr As Boolean = True
    ''' <summary>
    ''' Reads the comma-separated arguments and works out the data, production and template paths,
    ''' then loads the character table. It runs the template and then each input through
    ''' DoTheOrderFile into a "~" temporary file. Finally it renames that file and writes a
    ''' "severity,text" status line.
    ''' </summary>
    Sub Main()
        Dim DateFound As Boolean = False
        Dim iD, iMth, iYr As Int32
        Dim k As Int16
        Dim kVal3 As Int32
        Dim iHash As Int32
        Dim j, t As Integer
        Dim tt As String
        Dim z As Int16
        Dim kPtr As Int16 = 0
        Dim ExKeyMid As String
        Dim FixedTxt As String
        ' Any unhandled error jumps to ErrX, which retries a locked file and otherwise writes
        ' severity 16 and ends.
        On Error GoTo ErrX
        WinDir = System.Environment.GetEnvironmentVariable("WINDIR")
        ProgramFiles = System.Environment.GetEnvironmentVariable("ProgramFiles")
        ReDim ErrAR(0)
        ReDim ErrNoAR(0)
        WhereAt = "Entry "
        'Set a default datapath, this will include the backslash 
        DataPath = ""
        ' Command() returns the command-line text that follows the program name.
        TheCmd = Command()
        Dim MyCmd As String = TheCmd
        SysFileObj = CreateObject("Scripting.FileSystemObject")
        If InStr(UCase(AppPath), "\ACCNT\CODE\") > 0 Then
            MyComputer = True
            MyTesting = True
            MyTesting2 = True
        End If
        WhereAt = "Main 1111"
        ' Ends at once, writing no status, unless a product folder exists under one of the Program
        ' Files locations.
        If Not SysFileObj.FolderExists("C:\Program Files\LorveTor") _
                    And Not SysFileObj.FolderExists("C:\Program Files (X86)\LorveTor") _
                    And Not SysFileObj.FolderExists(ProgramFiles & "\LorveTor") Then
            Exit Sub   'terminate program
        End If
        ' Arguments by position: 0 key, 1 input path without extension, 2 output path without
        ' extension, 3 list file, 4 separate-files flag, 5 items tag, 6 MT columns, 7 attributes,
        ' 8 order prefix, 9 name separator, 10 header check, 11 report errors, 12 stop on error,
        ' 13 template, 14 excluded tags, 15 no-prefix flag, 16 order node name, 17 data path.
        ' Missing trailing arguments keep their defaults.
        ArgsAR = Split(TheCmd, Comma)
        ArgsMax = UBound(ArgsAR)
        ArgsPtr = -1
        If (ArgsMax > ArgsPtr) Then
            ExKey = ArgsAR(ArgsPtr + 1) : ArgsPtr += 1
        End If
        If ExKey = "" And Not MyTesting Then
            Msg = "XMLSoap2tdt.exe Key Missing "
            MsgBox(Msg)
            End    ' terminate program
        End If
        '===============================================================
        'process rest of arguments
        '===============================================================
        'Argument 1, file name of the input file
        InFnNoExt = ""
        InFFNNoExt = ""
        If ArgsMax > ArgsPtr Then
            ' Example: "C:\Acc\Data\orders" splits into four parts; blanking the last and joining
            ' again gives DataPath "C:\Acc\Data\". A bare name with no backslash leaves DataPath
            ' empty.
            InFFNNoExt = ArgsAR(ArgsPtr + 1) : ArgsPtr += 1
            sAR2 = Split(InFFNNoExt, BackSlash)
            i3 = UBound(sAR2)
            If i3 > 0 Then
                If i3 <= UBound(ArgsAR) Then
                    InFnNoExt = ArgsAR(i3)
                    sAR2(i3) = ""
                    DataPath = Join(sAR2, BackSlash)
                    If Right(DataPath, 1) <> BackSlash Then DataPath &= BackSlash
                End If
            End If
        End If
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : OutFFnNoExt = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : InFFnFFns = ArgsAR(ArgsPtr)
        ' These flags are True when the argument's first letter is T or t, so "True" and "t" both
        ' count but "Yes" does not.
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : DoEachFileSeparatelyBol = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : If ArgsAR(ArgsPtr) <> "" Then ItemsTag = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : WriteMTCols = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : DoAttribs = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : OrderPrefix = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : NameSep = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : DoHdrNameChk = UCase(Left(ArgsAR(ArgsPtr), 1)) = ("T")
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : ReportErr = UCase(Left(ArgsAR(ArgsPtr), 1)) = ("T")
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : StopOnErr = UCase(Left(ArgsAR(ArgsPtr), 1)) = ("T")
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : TemplateName = ArgsAR(ArgsPtr)
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : If ArgsAR(ArgsPtr) <> "" Then DontUseTheseTagsForLookup = ArgsAR(ArgsPtr)
        ' Unlike the other flags, this one needs the whole argument to be "T" or "t"; "True"
        ' leaves it False.
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : DontUsePrefixBol = UCase(ArgsAR(ArgsPtr)) = "T"
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : OrderNodeName = ArgsAR(ArgsPtr)
        'get the data path
        If ArgsMax > ArgsPtr Then ArgsPtr += 1 : DataPath = ArgsAR(ArgsPtr)
        WhereAt = "Main After Args "
        '---------------------------------------------------
        If DontUseTheseTagsForLookup <> "" Then
            DontUseTheseTagsForLookupAR = Split(DontUseTheseTagsForLookup, ";")
        End If
        ' Keeps only the last path part, so "C:\Acc\Data\out" gives "out". That base names the
        ' temporary and final output, the status file and the debug log.
        If OutFFnNoExt <> "" Then
            OutFnNoExt = OutFFnNoExt
            sAR = Split(OutFFnNoExt, BackSlash)
            i = UBound(sAR)
            If i > 0 Then OutFnNoExt = sAR(i)
        End If
        '
        ' Get the data path from the input or the output file name
        '
        If DataPath = "" Then
            tt = InFFNNoExt
            If InFFNNoExt <> "" Then tt = InFFNNoExt Else If OutFFnNoExt <> "" Then tt = OutFFnNoExt
            sAR = Split(tt, BackSlash)
            i = UBound(sAR)
            If i > 0 Then
                sAR(i) = ("")
                DataPath = Join(sAR, BackSlash)
            End If
        End If
        'Get the production path by removing the \data\ subdirectory
        ProdPath = DataPath
        sAR3 = Split(DataPath, BackSlash)
        sAR3Cnt = UBound(sAR3)
        If sAR3Cnt > 0 Then
            sAR3Cnt = sAR3Cnt
            Do While (1 <= sAR3Cnt)
                If UCase(sAR3(sAR3Cnt)) = "DATA" Then
                    sAR3(sAR3Cnt) = ""
                    ProdPath = Join(sAR3, BackSlash)
                    If Right(ProdPath, 1) <> BackSlash Then ProdPath &= BackSlash
                    If Right(ProdPath, 2) = BackSlash & BackSlash Then
                        ProdPath = Left(ProdPath, Len(ProdPath) - 1)
                    End If
                    Exit Do
                End If
                sAR3Cnt = sAR3Cnt - 1
            Loop
        End If
        ' Reached only when DataPath is empty; ProdPath ends up empty too, so FnDebug shows its
        ' path message instead of logging.
        If ProdPath = "" Then
            sAR = Split(DataPath, BackSlash)
            sarCnt = UBound(sAR)
            If sarCnt > 0 Then
                If UCase(sAR(sarCnt)) = "DATA" Then
                    sAR(sarCnt) = ""
                    ProdPath = Join(sAR, BackSlash)
                    ProdPath = SlashAdd(ProdPath)
                End If
            End If
            ProdPath = DataPath
        End If
        ' The template is looked for in an XMLs folder under ProdPath, or in ProdPath itself when
        ' that folder does not exist.
        If XMLPath = "" Then XMLPath = ProdPath & "XMLs" & BackSlash
        If Not My.Computer.FileSystem.DirectoryExists(XMLPath) Then XMLPath = ProdPath
        ' An empty template argument falls back to a fixed default template file name.
        If TemplateName = "" Then
            FnDebug("Template name was blank, using ChannelAdvisors")
            TemplateName = "ChannelAdvisorsTemplate.XML"
        End If
        iD = Day(Today)
        iMth = Month(Today)
        iYr = Year(Today)
        iHash = (iD * 3) + ((iMth + 1) * 4) + (iYr - 9)
        ExKeyMid = Mid(ExKey, 3, Len(ExKey) - 4)
        FnDebug("Enter ")
        If 0 And Not MyTesting Then
            If Left(ExKey, 1) <> "3" Then
                If MyTesting2 Then MsgBox("1111")
                Exit Sub  'terminate program
            End If
            If Right(ExKey, 1) <> "7" Then
                If MyTesting2 Then MsgBox("222")
                Exit Sub  'terminate program
            End If
            If Left(ExKey, 1) <> Left(Right(ExKey, 2), 1) Then
                If MyTesting2 Then MsgBox("333311")
                Exit Sub  'terminate program
            End If
            kVal3 = CInt(Val(ExKeyMid))
            If iHash <> kVal3 And Not MyTesting Then
                If MyTesting2 Then MsgBox("111 " & iHash & " " & kVal3 & " " & ExKeyMid)
                Exit Sub  'terminate program
            End If

            'make sure the LorveTor is active
            On Error Resume Next
            AppActivate("LorveTor")
            Ern = Err.Number
            Erd = Err.Description
            On Error GoTo 0   'Resume Normal error handling
            If Ern = 5 And Not MyTesting Then
                MsgBox("No LorveTor")
                t = iD / 0
            End If
        End If  'No Hash value check at this time 
        WhereAt = "Main 3333 " & ProdPath
        ' Every StatusWrite opens this file in Output mode, so each call replaces its content and
        ' the calling tool sees only the last status line written.
        StatusFFn = ProdPath & My.Application.Info.ProductName & OutFnNoExt & ".log"
        FnDebug("Status FFn=" & StatusFFn)
        ' Single-file mode only: the input must exist with ".xml" appended, or severity 8 is
        ' written and the run stops.
        If InFFNNoExt <> "" And InFFnFFns = "" Then
            If (Not My.Computer.FileSystem.FileExists(InFFNNoExt & ".xml")) Then
                StatusWrite("8, Not Found " & InFFNNoExt & ".xml", OpenMode.Output, True, True, 3)
                If ReportErr Then MsgBox("File does not exists (12A)" & InFFNNoExt & ", status in " & StatusFFn)
                Exit Sub
            End If
        End If
        WhereAt = "Main 4444 " & InFFnFFns
        If InFFnFFns <> "" Then
            WhereAt = "Main 4444AAAA " & InFFnFFns
            If (Not SysFileObj.FileExists(InFFnFFns)) Then
                StatusWrite("8, Not Found In File Name Files " & InFFnFFns, OpenMode.Output, True, True, 3)
                Exit Sub
            End If
            WhereAt = "Main 4444BBB " & InFFnFFns
            ' Channel 5 is used only while reading the list of input file names.
            FileOpen(5, InFFnFFns, OpenMode.Input)
            InFFnCnt = 0
            'InFFnFFns is the name of a file on disk which holds the file names
            'of the *xml files to be processed
            ReDim InFFnAR(InFFnCnt + 30)

            Do Until EOF(5)
                If InFFnCnt > UBound(InFFnAR) Then ReDim Preserve InFFnAR(InFFnCnt + 20)
                InFFnAR(InFFnCnt) = LineInput(5)
                ' Blank lines are not counted, so the next line overwrites the same slot; the
                ' lines "a.xml", "", "b.xml" give InFFnCnt = 2.
                If InFFnAR(InFFnCnt) <> "" Then InFFnCnt += 1
            Loop
            WhereAt = "Main 4444CCCC " & InFFnFFns
            FileClose(5)
            ' Leaves one spare slot beyond the count; the file loop stops at InFFnCnt - 1, so that
            ' slot is never read.
            ReDim Preserve InFFnAR(InFFnCnt)
            WhereAt = "Main 4444DDDD " & InFFnFFns
            FnDebug("File Names " & InFFnCnt)
        End If
        WhereAt = "Main 4444ZZZZ " & InFFnFFns
        s = InFnNoExt
        ' OutFn is "X" and is never reassigned, so the output names always come from OutFnNoExt.
        If OutFn <> "" Then s = OutFnNoExt
        ' With DataPath "C:\Acc\Data\" and base "out", rows go to "C:\Acc\Data\~out.valbevo" and are
        ' moved to "C:\Acc\Data\out.valbevo" only after success, so the final name never holds a
        ' half-written file.
        OutFFn = DataPath & "~" & s & "." & OutFnExt  'Temporary output file name
        OutFFnDone = DataPath & s & "." & OutFnExt    'Completed output file name
        FnDebug("Kill " & OutFFnDone)
        ' Deletes any previous result first, so a failed run cannot leave an old file under the
        ' final name.
        If SysFileObj.FileExists(OutFFnDone) Then
            WhereAt = "Main 545454 Try to delete old " & OutFFnDone
            Kill(OutFFnDone)
            WhereAt = "Main 545454 B" & OutFFnDone
            If SysFileObj.FileExists(OutFFnDone) Then
                FnDebug("Still there " & OutFFnDone)
            Else
                FnDebug("Main Deleted " & OutFFnDone)
            End If
        End If
        If InFFnCnt = 0 Then
            'Only one input file
            ReDim InFFnAR(0)
            InFFnAR(0) = InFFNNoExt & ".xml"
            If InFFNNoExt <> "" And InFFnFFns = "" Then InFFnCnt = 1
        End If
        Static ErrSaveBol As Boolean = False
        ' Must run before the loop, because the file cleaning reads ReplaceCharsAR; it also needs
        ' ProdPath already set to find ReplaceChars.dat.
        Call LoadReplaceCharsDat()

        ' Clears the template-wide tables before the template pass fills them.
        ReDim NnmsLastTagAllAR(200)
        ReDim iNmsAllAR(200)
        ReDim NmsAllAR(200)
        iNmLastAll = 0
        HdrWrittenBol = False
        ' k = -1 reads the template, whose element paths become the header columns; k = 0 and
        ' above read the input files from InFFnAR.
        For k = -1 To CShort(InFFnCnt - 1)
            WhereAt = "Main Template Name " & k
            'k=-1   is used to process the template file, used to create the header record.
            'k>=0   is used to process the input file(s) to be read.
            If k = -1 Then
                FnDebug("Doing " & k)
                TheFFn = XMLPath & TemplateName
                ' A missing template skips straight to ExSetPath, so no template paths are
                ' collected for the header or for later lookups.
                If (Not SysFileObj.FileExists(TheFFn)) Then
                    FnDebug("Template file not found " & TheFFn)
                    GoTo ExSetPath
                End If
                FnDebug("Template full name=" & TheFFn)
            Else
                TheFFn = InFFnAR(k)
            End If
            WhereAt = "Main File from FileNm " & k
            FnDebug("Doing " & TheFFn)
            'Process the input file
            If (Not SysFileObj.FileExists(TheFFn)) Then
                Msg = ("File not found from FileNames File=" & TheFFn)
                StatusWrite("8," & Msg, OpenMode.Output, True, True, 3)
                End  'terminate program
            End If
            L2 = (SysFileObj.GetFile(TheFFn).Size)
            ' Files under 60 bytes are skipped. With ReportErr, answering No writes severity 12
            ' and ends; otherwise MaxErrRet becomes at least 1 and the size note is kept for the
            ' status.
            If L2 < 60 Then
                Msg = "File size is too small/empty size=" & L2 & " File=" & TheFFn
                FnDebug(Msg)
                If ReportErr Then
                    retB = MsgBox(Msg & vbNewLine & "Continue?", vbYesNo)
                    If retB = vbNo Then
                        StatusWrite("12, " & Msg, OpenMode.Output, True, True, 3)
                        End         'terminate program
                    End If
                End If
                If 1 > MaxErrRet Then MaxErrRet = 1
                MaxErrStr = MaxErrStr & Msg & " "
            Else
                WhereAt = "Main XmlTextReader " & TheFFn
                DebugFFn = TheFFn
                Dim FStream As FileStream = New FileStream(TheFFn, FileMode.Open, FileAccess.Read)
                Dim StreamR As StreamReader = New StreamReader(FStream)
                s = StreamR.ReadToEnd()
                StreamR.Close()
                FStream.Close()
                'We cannot have URLs with embedded linefeeds in the valbevo file, remove them.
                Ss = Replace(Replace(Replace(Replace(s, vbNewLine, ""), vbCr, ""), vbLf, ""), vbTab, " ")
                s = Ss
                If s <> Ss Then i = i
                FixedTxt = s
                FixedTxt = Replace(FixedTxt, BinZero, "")  'remove nulls
                s = FixedTxt
                'Some files hold characters that are invalid in the given encoding,
                'which makes the program fail with
                'Error -2146232000 - Data at the root level is invalid. Line 1, position 1.
                If InStr(UCase(s), "UTF-8") > 0 Then
                    FixedTxt = ReplaceBadChars(FixedTxt)
                    '
                    If s <> FixedTxt Then
                        If DateFound And MyTesting Then
                            For j = 1 To Len(s)
                                If Mid(s, j, 1) <> Mid(FixedTxt, j, 1) Then j = j
                            Next
                        End If
                        'Save a copy of the original file with a tilde on front
                        sAR = Split(TheFFn, BackSlash)
                        sarCnt = UBound(sAR)
                        If sarCnt > -1 Then sAR(sarCnt) = "~" & sAR(sarCnt)
                        Dim t1 As String = Join(sAR, BackSlash)  ' New file name
                        FnDebug("Rename changed file " & t1)  'New file name
                        If My.Computer.FileSystem.FileExists(t1) Then Kill(t1)
                        My.Computer.FileSystem.CopyFile(TheFFn, t1)
                        Dim enc As String = "", fnum As Integer
                        ' The encoding is found by a case-sensitive search for "utf-" and read up
                        ' to the next double quote, so encoding="utf-8" gives "8". Upper-case
                        ' "UTF-8" gives an empty result and takes the other branch.
                        j = InStr(s, "utf-")
                        If j > 0 Then
                            j += Len("utf-")
                            t = InStr(j, s, """")
                            If t > 0 Then
                                enc = Mid(s, j, t - j)
                            End If
                        End If
                        '   Redo the file without the invalid characters
                        If enc = "8" Then
                            Dim TextFileWriter As New IO.FileStream(TheFFn, IO.FileMode.Create, IO.FileAccess.Write)
                            Dim s2 As New IO.StreamWriter(TextFileWriter)
                            'Now rewrite the original file without the bad characters
                            s2.Write(FixedTxt)
                            s2.Close()
                            TextFileWriter.Close()
                        Else
                            fnum = FreeFile()
                            FileOpen(fnum, TheFFn, OpenMode.Output)
                            PrintLine(fnum, FixedTxt)
                            FileClose(fnum)
                        End If
                        s = FixedTxt
                    End If ' Replace bad characters
                End If  '   UTF-8 encoding
                ' The reader opens the file path, not the cleaned string in memory, so cleaned
                ' text reaches the parser only by being written back to disk.
                XR = New XmlTextReader(TheFFn)
                ' With no resolver, external DTDs and entities are not fetched while parsing.
                XR.XmlResolver = Nothing
                If MyTesting Then
                End If
                ' Only significant whitespace is returned, so indentation between tags never
                ' reaches the node loop.
                XR.WhitespaceHandling = WhitespaceHandling.Significant
                ' Output channel 2 is opened once per output file. Resetting HdrWrittenBol makes
                ' WriteRecs put the header first in that file.
                If OutputFileOpened = False Then
                    WhereAt = "Main FileOpen 2 " & OutFFn
                    FileOpen(2, OutFFn, OpenMode.Output)
                    OutputFileOpened = True
                    HdrWrittenBol = False
                End If
                If DoTheOrderFile() Then
                    FnDebug("Orders Done OK ")
                    DebugFilesCnt += 1
                    ' In separate mode, the output is closed and renamed after each file whose
                    ' list index is 0 or above, and the status line is written for that file.
                    If DoEachFileSeparatelyBol And k >= 0 Then
                        FileClose(2)
                        OutputFileOpened = False
                        ' Each input after the first gets its own numbered name, e.g. "out1.valbevo".
                        If k > 0 Then OutFFnDone = DataPath & OutFnNoExt & k & "." & OutFnExt
                        If k > 0 And My.Computer.FileSystem.FileExists(OutFFnDone) Then Kill(OutFFnDone)
                        On Error Resume Next
                        SysFileObj.MoveFile(OutFFn, OutFFnDone)
                        Ern = Err.Number : Erd = Err.Description
                        On Error GoTo ErrX   'Resume Normal error handling
                        FnDebug("Renaming " & OutFFnDone & Ern & " " & Erd)
                        If Ern = 0 Then
                            If MaxErrRet = 0 Then
                                StatusWrite("0,OK ", OpenMode.Output, True, True, 3)
                            Else
                                'If any orders or items are skipped, produce the file and status file,
                                'but report the error
                                StatusWrite(MaxErrRet & ", " & MaxErrStr, OpenMode.Output, True, True, 3)
                            End If
                        Else
                            StatusWrite("20, Rename failed " & OutFFnDone & " " & Ern & " " & Erd, OpenMode.Output, True, True, 3)
                        End If
                    End If ' Else do SingleFile(s) processing
                Else
                    'Bad File from DoTheOrderFile(), do the next file
                    If retB = vbYes Then
                        FnDebug("Failed on " & TheFFn & " " & Erd)
                    Else
                        WhereAt = "Main Failure " & Msg
                        FnDebug("Do the Order Failed" & Msg)
                        StatusWrite("12,Failure " & Msg, OpenMode.Output, True, True, 3)
                        ' Records severity 12 in the current last error slot, which the end-of-run
                        ' scan reads.
                        ErrAR(UBound(ErrAR)) = Msg & " " & TheFFn
                        ErrNoAR(UBound(ErrAR)) = 12
                        If StopOnErr Then Exit Sub   ' Stop on errors
                    End If
                End If
                XR.Close()
            End If
' Execution lands here after every file, and also straight from a missing template.
ExSetPath:
            'save the Hdr info from the -1 file only, -1 is always first
            If k = -1 Then
                WhereAt = "FileNmPtr "
                ' Array assignment shares the same array object. DoTheOrderFile's ReDim gives the
                ' next file new per-file arrays, so the "All" tables keep the template's data.
                NmsAllAR = NmsAllPerFileAR
                NmsLastPerFileAR = NmsLastPerFileAR
                NnmsLastTagAllAR = NnmsLastTagPerFileAR
                iNmLastAll = iNmLastPerFile
                iNmsAllAR = iNmsPerFileAR
            End If
        Next   'k  next input file
        WhereAt = "FileNmPtr Done "
        z = 0
        'Find the largest Error and return that value
        ' 0 is OK
        ' 4 is OK with an exception
        ' 8 is a Warning, program does not produce correct results
        '12 is a presumed Error, Results of program unknown
        '16 is a Severe Error
        '20 is Terminate completely
        For k = 0 To UBound(ErrAR)
            If ErrNoAR(k) > z Then z = ErrNoAR(k)
        Next
        Msg = ""

        ' With AnyErrors and a severity above 4, Main reports and ends before the rename, so only
        ' the "~" temporary file remains and the final name is absent.
        If AnyErrors And z > 4 Then
            Dim Go1sbol, LastsBol As Boolean
            Go1sbol = True : LastsBol = True
            For k = 0 To UBound(ErrAR)
                If k > 0 Then Go1sbol = False
                If k = UBound(ErrAR) - 1 Then LastsBol = True
                Msg = Msg & ErrNoAR(k) & " " & ErrAR(k) & " "
                WhereAt = "StatusWrite " & Go1sbol & " " & LastsBol
            Next
            If Msg <> "" Then
                FnDebug(Msg)
                If ReportErr Then MsgBox(Msg)
                ' t here is Main's local Integer, which CStr then turns back into text for the
                ' status line.
                t = CStr(z)
                If z = 0 Then t = "20"
                StatusWrite(t & "," & Msg, OpenMode.Output, True, True, 3)
            End If
            WhereAt = "ErrAR "
            FnDebug("Complete AnyErrors=" & AnyErrors & " " & UBound(ErrAR) & " Max Err=" & z)
            End
        End If
        WhereAt = "FileNmPtr DoEachFileSeparatelyBol "
        ' In single-output mode, the output is closed and renamed once, after every file is done.
        If Not DoEachFileSeparatelyBol Then
            FileClose(2)
            OutputFileOpened = False
            WhereAt = "FileNmPtr MoveFile " & OutFFn & " " & OutFFnDone
            ' Resume Next around the move lets a failed move be reported as severity 20 instead of
            ' entering ErrX.
            On Error Resume Next
            SysFileObj.MoveFile(OutFFn, OutFFnDone)
            Ern = Err.Number : Erd = Err.Description
            On Error GoTo ErrX   'Resume Normal error handling

            'Now get the errors
            For k = 0 To UBound(ErrAR)
                Msg = Msg & ErrNoAR(k) & " " & ErrAR(k) & " "
            Next
            FnDebug("Renaming (2) " & OutFFnDone & " " & Ern & " " & Erd)
            Dim w As String = ",OK"
            ' Severity 4 writes "4,WARNING" followed by the collected messages; any other severity
            ' reached here writes the number followed by ",OK".
            If Ern = 0 Then
                If z = 4 Then w = ",WARNING " & Msg
                StatusWrite(CStr(z) & w, OpenMode.Output, True, True, 3)
            Else
                StatusWrite("20, Rename (2) failed " & OutFFnDone & " " & Ern & " " & Erd & Msg, OpenMode.Output, True, True, 3)
            End If
        End If
        FnDebug("Complete (2) AnyErrors=" & AnyErrors & " " & UBound(ErrAR) & " Max Err=" & z)
        WhereAt = "Complete AnyErrors "
        Exit Sub
' Handler for Main: shows the error, then retries, asks the user or ends with severity 16.
ErrX:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Main Err=" & Ern & " " & Erd & " " & WhereAt
        MsgBox(Msg)
        FnDebug("ErrX " & Msg)
        If MyTesting Then Stop : Resume
        ' kPtr counts retries over the whole run, not per file.
        kPtr += 1
        ' Error 55 (file already open) is retried up to three times, 2 seconds apart. After that
        ' the user is asked: Yes retries the same statement again, No falls through to severity
        ' 16.
        If Ern = 55 Then
            '   Retry if file is locked, some other process has the file open or locked
            If kPtr < 4 Then
                FnDebug(Msg & " retry " & kPtr)
                Call Sleep(2000)   'wait for the busy file to be processed, then try again
                Resume
            End If
            Msg = "A file is being locked by another process. Continue?" & vbNewLine & "Please free file then click on YES, No will terminate" & vbNewLine & Msg
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = vbYes Then Resume
        End If
        StatusWrite("16,Error " & Msg, OpenMode.Output, True, True, 3)    'Severe error
        End         '       terminate program
    End Sub
    ''' <summary>
    ''' Reads the current XR to the end. Each node changes the name stack, the column pointer or
    ''' Rec, DoStuff stores values, and WriteRecs writes rows at each order boundary and once at the
    ''' end. Returns True on reaching the end, and False (the default result) after a handled error,
    ''' with retB telling Main whether it was recoverable.
    ''' </summary>
    Private Function DoTheOrderFile() As Boolean
        Dim i As Int32
        On Error GoTo ErrX
        ' Resets per-file state. OrderCnt, SavePrefix, FirstPref and FirstTag are not reset, so
        ' they carry over from the previous file.
        retB = 0
        InItemsBol = False
        ThePtr = 0
        iET = 0
        InstanceId = "q"
        Instance1Done = False
        DoBumpBol = False
        ' Starts with 101 columns; DoStuff grows the column arrays by 20 as ThePtr reaches the
        ' end.
        ReDim TagLastPerFileAR(100)
        ReDim RecAR(UBound(TagLastPerFileAR))
        ItemRecPtr = 0
        iNodeCnt = 0
        '
        ItemsCnt = -1 'reset so first time thru will be OK
        ' 101 columns by 11 items; DoStuff grows the item dimension by 30 when needed.
        ReDim ItemsRecAR(100, 10)
        Dim Checkedbol As Boolean = False
        ReDim NnmsLastTagPerFileAR(200)
        ReDim iNmsPerFileAR(200)
        ReDim NmsAllPerFileAR(200)
        iNmLastPerFile = 0
        ThisNmsNdx = -333
        ThisHdrNdx = -333
        '
        InElementBol = False
        iNodeCnt = 0
        Dim L As Int64 = 0
        ' Read moves forward one node per call and returns False at the end of the document.
        Do While XR.Read()
            'XR.Read() always moves forward
            L += 1
            If iNodeCnt >= 51 Then i = i
            If InStr(XR.Value, "4048034") > 0 Then i = i
            XRLast = XR
            iNodeCnt += 1
            ThisPrefix = XR.Prefix
            'ThisPrefix starts with OrderPrefix for orders
            If Not DontUsePrefixBol And ThisPrefix <> "" And Left(ThisPrefix, Len(OrderPrefix)) = OrderPrefix _
                    Or DontUsePrefixBol And XR.Name = OrderNodeName Then
                MyPref = ThisPrefix
                If FirstPref = "" And MyPref <> "" Then FirstPref = MyPref
                'Test for a change in prefix from the last one
                If Not DontUsePrefixBol And (ThisPrefix <> SavePrefix) _
                        Or DontUsePrefixBol And XR.Name = OrderNodeName Then 'Order changed
                    OrderCnt += 1
                End If
            End If
            Dim XrName As String = XR.Name
            If XrName = "BillingInfo" Then i = i
            If Right(XrName, Len(ItemsTag)) = ItemsTag And XR.NodeType <> Xml.XmlNodeType.EndElement Then
                i = i
            End If
            Dim NdType As Microsoft.VisualBasic.VariantType = XR.NodeType
            Dim SS2 As String = "", SS1 As String = "", SS3 As String = ""  ' "SS3" is the full Hier
            ' A local name ending in ItemsTag starts a new item index. ThePtr then goes back to
            ' ItemRecPtr, so this item's fields reuse the first item's columns.
            If Right(XR.LocalName, Len(ItemsTag)) = ItemsTag And XR.NodeType <> Xml.XmlNodeType.EndElement Then
                'All the Element Tags from here on will be in 1 or more "Items" recs
                ItemsCnt += 1
                If ItemRecPtr <> 0 Then ThePtr = ItemRecPtr
            End If
            If ThisPrefix = "q20" Then i = i
            ' A new order starts when the last saved prefix was an order prefix and a different
            ' non-empty prefix appears, or when the order element is met in name mode. WriteRecs
            ' must write the previous order before its values are cleared.
            If "" <> SavePrefix Or DontUsePrefixBol Then
                If Not DontUsePrefixBol And (ThisPrefix <> SavePrefix) _
                        And ThisPrefix <> "" _
                        And Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix _
                        Or DontUsePrefixBol And XR.Name = OrderNodeName Then
                    '   A new order starts, write the last one
                    Call WriteRecs()
                    ' ReDim without Preserve empties both arrays but keeps their sizes.
                    ReDim RecAR(UBound(RecAR))
                    ReDim ItemsRecAR(UBound(ItemsRecAR, 1), UBound(ItemsRecAR, 2))
                    ItemsCnt = -1
                    ThePtr = 6
                    '===============================================================================
                    'Logic to merge multiple items into one using OrderLineItemItem
                ElseIf Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix And XrName <> "" And InItemsBol And XR.NodeType <> Xml.XmlNodeType.EndElement Then
                    'We are in an Items Reading SubKey
                    sAR3 = NnmsLastTagPerFileAR
                    ReDim Preserve sAR3(iNmLastPerFile - 1)
                    SS2 = Join(sAR3, "|")
                    SS1 = XR.LocalName
                    For i = 0 To UBound(NmsAllPerFileAR)
                        If NmsAllPerFileAR(i) = "" Then Exit For
                        SS3 = NmsAllPerFileAR(i)
                        If SS2 = SS3 And Right(SS1, Len(ItemsTag)) = ItemsTag Then    '   First time
                            Exit For
                        End If
                    Next
                End If
                '
            End If
            ' Only non-empty prefixes are saved, so unprefixed nodes inside an order do not look
            ' like an order change.
            If ThisPrefix <> "" Then SavePrefix = ThisPrefix
            If XR.HasAttributes Then

            End If
            'reset the attribute counter
            If XR.NodeType <> Xml.XmlNodeType.Attribute And AttrNmCnt > 0 Then AttrNmCnt = 0
            ' Pops the name pushed by the previous node, which was an empty element with no end
            ' tag of its own.
            If PseudoEndTagBol Then
                ' <Header Attr=1234  /> a pseudo end tag, no data will follow
                iNmLastPerFile -= 1
                NnmsLastTagPerFileAR(iNmLastPerFile) = ""
            End If
            PseudoEndTagBol = False
            XrName = UCase(XR.Name)
            ' The case-insensitive match sets InItemsBol; ItemRecPtr is captured only for the
            ' first item in the file.
            If InStr(XrName, UCase(ItemsTag)) > 0 And XR.NodeType = Xml.XmlNodeType.Element Then
                If InItemsBol = False And ItemRecPtr = 0 Then ItemRecPtr = ThePtr
                InItemsBol = True
            End If
            If TagLast <> NIL Then
                HdrLast = TagLast
            End If

            Select Case XR.NodeType
                Case Xml.XmlNodeType.Attribute
                    're-Parse the node name if it contains :Prefix:
                    'https://msdn.microsoft.com/en-us/library/system.xml.xmlnodetype(v=vs.110).aspx
                    AttrNmCnt += 1
                    sAR = Split(TagLast, ":")
                    iHdr = UBound(sAR)
                    If iHdr > 0 Then
                        If sAR(0) = XMLNS And sAR(1) <> Soap Then
                            MyPref = sAR(1)
                            TagLast = sAR(0)
                        End If
                    End If
                Case Xml.XmlNodeType.Element
                    InElementBol = True
                    TagLast = XR.Name
                    Rec = NIL
                    If InItemsBol Then i = i
                    If InStr(XR.Name, ItemsTag) > 0 Then i = i
                    Dim SMyPref2 As String = TagLast
                    'DO ATTRIBUTES IF ANY
                    If XR.HasAttributes Then
                        ' DoTheAttributes moves the reader over the attributes and back and
                        ' overwrites TagLast, so the element name is saved beforehand and restored
                        ' afterward.
                        DoTheAttributes()
                    End If
                    TagLast = SMyPref2
                    ' Example: "q1:Total" with prefix "q1" becomes "Total".
                    If ThisPrefix <> "" And ThisPrefix = MyPref Then
                        'Remove the prefix
                        TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
                    End If
                    ' Soap envelope elements are not pushed, so paths begin below the envelope.
                    If XR.Name <> Soap And XR.LocalName <> Soap _
                        And XR.Prefix <> Soap Then
                        If iNmLastPerFile > UBound(NnmsLastTagPerFileAR) Then ReDim Preserve NnmsLastTagPerFileAR(iNmLastPerFile + 10)
                        If ThePtr > UBound(iNmsPerFileAR) Then ReDim Preserve iNmsPerFileAR(ThePtr + 10)
                        iNmsPerFileAR(ThePtr) = iNmLastPerFile
                        If MyTesting Then
                            If InStr(TagLast, "SKU") > 0 Then i = i
                        End If
                        NnmsLastTagPerFileAR(iNmLastPerFile) = TagLast
                        iNmLastPerFile += 1
                    End If
                    ThisNmsNdx = -355
                    ThisHdrNdx = -355
                    sAR3 = NnmsLastTagPerFileAR
                    ' ReDim Preserve creates a new array, so trimming sAR3 to the current depth
                    ' leaves the stack itself untouched; at depth 0 the result is an empty array.
                    ReDim Preserve sAR3(iNmLastPerFile - 1)
                    SS3 = Join(sAR3, "|")
                    If InStr(SS3, UCase(ItemsTag)) > 0 Or InStr(SS3, UCase("OrderLineItemItem")) > 0 Then i = i
                    If MyTesting Then
                        If InStr(SS3, "BillingInfo") > 0 Then i = i
                    End If
                    If OrderCnt = 2 Then i = i
                    i2 = 0
                    '   get the last instance of the name in case it repeats in the item
                    For i2 = 0 To UBound(TagLastPerFileAR)
                        If TagLastPerFileAR(i2) = NIL Then Exit For
                        Ss = TagLastPerFileAR(i2)
                        If MyTesting Then
                            If InStr(UCase(SS3), UCase(ItemsTag)) > 0 Then i = i
                        End If
                        If SS3 = Ss And TagLast = ItemsTag Then
                            Continue For
                        ElseIf SS3 = Ss Then
                            If MyTesting And OrderCnt = 2 Then
                                If InStr(UCase(TagLast), "TITLE") > 0 Then i = i
                            End If
                            Dim AvailOK As Boolean = True
                            'test for some tags that are unique to the order items - skip them if
                            'one has been processed
                            If OrderCnt > 1 And DontUseTheseTagsForLookup = "" Then
                            ElseIf OrderCnt > 1 Then
                                For i = 0 To UBound(DontUseTheseTagsForLookupAR)
                                    If InStr(SS3, DontUseTheseTagsForLookupAR(i)) > 0 Then AvailOK = False : Exit For
                                Next
                            End If
                            ThisNmsNdx = i2
                            ThisHdrNdx = i2
                            If AvailOK And i2 > ThePtr Then     '   Use the highest matching column
                                i = i
                                i = i2
                                ThePtr = i2
                            End If
                        End If
                    Next
                    ' From the second order on, the template's paths are also checked, so later
                    ' orders line up with the template's columns.
                    If OrderCnt > 1 Then
                        For i2 = 0 To UBound(NmsAllAR)
                            If NmsAllAR(i2) = NIL Then Exit For
                            Ss = NmsAllAR(i2)
                            If MyTesting Then
                                If InStr(UCase(SS3), UCase(ItemsTag)) > 0 Then i = i
                            End If
                            If SS3 = Ss And TagLast = ItemsTag Then
                                i = i
                            ElseIf SS3 = Ss Then
                                If MyTesting And OrderCnt = 2 Then
                                    If InStr(UCase(TagLast), "TITLE") > 0 Then i = i
                                End If
                                Dim AvailOK2 As Boolean = True
                                'test for some tags that are unique to the order items - skip them if
                                'one has been processed
                                If OrderCnt > 1 And DontUseTheseTagsForLookup = "" Then
                                ElseIf OrderCnt > 1 Then
                                    For i = 0 To UBound(DontUseTheseTagsForLookupAR)
                                        If InStr(SS3, DontUseTheseTagsForLookupAR(i)) > 0 _
                                            Then AvailOK2 = False : Exit For
                                    Next
                                End If
                                ThisNmsNdx = i2
                                ThisHdrNdx = i2
                                If AvailOK2 And i2 > ThePtr Then  '   Use the highest matching column
                                    i = i
                                    i = i2
                                    ThePtr = i2
                                End If
                            End If
                        Next
                    End If
                    ' No match (a negative sentinel) or a match only at column 0 adds the path to
                    ' NmsAllPerFileAR at index i2, where the last scan ended.
                    If ThisNmsNdx <= 0 Then     'The name was not found, add it
                        If i2 > UBound(NmsAllPerFileAR) Then ReDim Preserve NmsAllPerFileAR(i2 + 100)
                        NmsAllPerFileAR(i2) = Join(sAR3, "|")
                        s = NmsAllPerFileAR(i2)
                        ThisNmsNdx = i2 + 1
                        ThisHdrNdx = ThisNmsNdx
                    End If
                    If FirstTag = "" Then FirstTag = XR.Name
                    If XR.HasValue Then
                        Rec = XR.Value
                        DoBumpBol = True
                    Else
                        ' Every branch sets DoBumpBol, so each element takes one column in
                        ' DoStuff; an empty element outside the soap envelope also marks itself
                        ' for popping; soap elements are never pushed.
                        If XR.IsEmptyElement Then
                            DoBumpBol = True	'it can be an entire level with an attribute in a pseudo end tag
                            PseudoEndTagBol = (XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap)
                        Else
                            DoBumpBol = True
                        End If
                    End If
                ' Pops the closed element's name; closing an items element ends item mode, so the
                ' following fields are order-level again.
                Case Xml.XmlNodeType.EndElement
                    'reduce the current level and take the tags back,
                    'but not the attributes 
                    XrName = XR.Name
                    If XR.Name <> Soap And XR.LocalName <> Soap _
                            And XR.Prefix <> Soap Then
                        iNmLastPerFile -= 1
                        NnmsLastTagPerFileAR(iNmLastPerFile) = ""
                        If InStr(UCase(XR.Name), UCase(ItemsTag)) > 0 Then InItemsBol = False
                    End If
                    InElementBol = False
                ' The text value goes to DoStuff, which stores it in the column that its element
                ' just took.
                Case Xml.XmlNodeType.Text
                    Rec = XR.Value
                    InElementBol = False
                    DoBumpBol = True
                    For i = 0 To UBound(TagLastPerFileAR)
                        If TagLastPerFileAR(i) = "" Then i = i
                        If i > UBound(TagLastPerFileAR) Then i = i
                    Next
                    i = i
                Case Xml.XmlNodeType.CDATA
                    'Named node with Cdata as content
                    Rec = XR.Value
                Case Xml.XmlNodeType.ProcessingInstruction
                    'ProcessingInstruction  <?...?>
                    TagLast = XR.Name
                    Rec = XR.Value
                Case Xml.XmlNodeType.Comment
                    Rec = XR.Value
                Case Xml.XmlNodeType.XmlDeclaration
                    i = i
                Case Xml.XmlNodeType.Document
                    '   Document root
                    i = i
                Case Xml.XmlNodeType.DocumentType
                    '   DOCTYPE declaration (for example, <!DOCTYPE...>).
                    TagLast = XR.Name
                    Rec = XR.Value
                Case Xml.XmlNodeType.EntityReference
                    'Entity reference (for example, &name;).
                    TagLast = XR.Name
            End Select
            ' DoStuff runs after every node and acts on DoBumpBol, Rec and TagLast as set above.
            If Not DoStuff() Then i = i
        Loop  'End Do While XR.Read() - Go to the next record.
        If SavePrefix = "" Then
            If Not Instance1Done Then
                If Not HdrWrittenBol Then
                    s = Join(TagLastPerFileAR, t) & vbNewLine
                    If Left(s, 1) = NameSep Then s = Mid(s, 2)
                    Instance1Done = True
                End If
                ThePtr = 0
            End If 'Instance 1
        End If
        ' Writes the last order, which has no following boundary to trigger it.
        If Not WriteRecs() Then i = i
        DoTheOrderFile = True
        FnDebug("Do The Order File Exit " & DoTheOrderFile)
        Exit Function
' Sorts the error: truncated or unreadable XML becomes severity 4 and retB = vbYes; anything else
' becomes severity 12 with retB 0.
ErrX:
        retB = 0
        Ern = Err.Number : Erd = Err.Description
        Msg = "Do the Order File Err=" & Ern & " " & Erd & " doing file " & DebugFFn
        FnDebug("Do the order file ErrX " & Msg)
        If Ern = 9 And InStr(Erd, "cannot be null") > 0 Then
            Msg = "The Template XML might be missing" & vbNewLine & Msg
        End If
        If MyTesting Then Stop
        AnyErrors = True
        ' An unexpected end of file or a missing byte-order mark counts as recoverable. Rows
        ' already written stay in the output.
        If Ern = 5 And (InStr(Erd, "Unexpected end of file") > 0 Or InStr(Erd, "There is no Unicode byte order mark") > 0) Then
            Msg = "Orders in this block cannot be processed" & vbNewLine & Msg
            If MyTesting Then Stop
            If InStr(Erd, "There is no Unicode byte order mark") > 0 Then
            End If
            retB = vbYes
            ErrAR(UBound(ErrAR)) = Msg
            ErrNoAR(UBound(ErrAR)) = 4
            ReDim Preserve ErrAR(UBound(ErrAR) + 1)
            ReDim Preserve ErrNoAR(UBound(ErrNoAR) + 1)
            Return False
        End If
        ' An invalid character also clears the partial current order, so it is not written with
        ' the next one, and resets ThePtr to 0.
        If Ern = 5 And InStr(Erd, "Invalid character in the given encoding") > 0 Then
            '   Allow to extract up to this point
            Msg = "Orders in this block cannot be processed due to error " & vbNewLine & Msg & vbNewLine & TheFFn
            If MyTesting Then Stop
            retB = vbYes
            ErrAR(UBound(ErrAR)) = Msg
            ErrNoAR(UBound(ErrAR)) = 4
            ReDim Preserve ErrAR(UBound(ErrAR) + 1)
            ReDim Preserve ErrNoAR(UBound(ErrNoAR) + 1)
            ReDim RecAR(UBound(RecAR))
            ReDim ItemsRecAR(UBound(ItemsRecAR, 1), UBound(ItemsRecAR, 2))
            ItemsCnt = -1
            ThePtr = 0
            Return False
        End If

        ' Other errors are stored as severity 12. The function then returns its default False with
        ' retB 0, so Main records a failure.
        ErrAR(UBound(ErrAR)) = Msg
        ErrNoAR(UBound(ErrAR)) = 12
        ReDim Preserve ErrAR(UBound(ErrAR) + 1)
        ReDim Preserve ErrNoAR(UBound(ErrNoAR) + 1)
        If MyTesting Then Stop : Resume
        If Ern = 5 And InStr(Erd, "Unexpected end of file") > 0 Then
            retB = vbYes
            DoTheOrderFile = False    '   Failure, continue with the next file
        End If
    End Function

    ''' <summary>
    ''' Writes one row for each item of the current order: a copy of the order-level values in RecAR
    ''' with that item's values laid over it. The first call for an output file writes the header
    ''' first. An order with ItemsCnt = -1 writes no row.
    ''' </summary>
    Private Function WriteRecs() As Boolean
        Dim i, iX, k As Integer
        i = 0
        On Error GoTo ErrX
        Dim iLen, iEnd As Integer
        Dim Rec14AR(), Rec04AR() As String
        Static LastRecStr As String
        'do this for all the records
        For i = 0 To ItemsCnt
            ReDim Rec14AR(UBound(ItemsRecAR, 1))
            ReDim Rec04AR(UBound(RecAR))
            For k = 0 To UBound(ItemsRecAR, 1)
                Rec14AR(k) = ItemsRecAR(k, i)
            Next
            k = UBound(ItemsRecAR, 1)
            'get a copy of the last record and put the item values over it
            For k = 0 To UBound(ItemsRecAR, 1)
                If k = 59 Then
                    iX = iX
                End If
                iLen = UBound(Rec04AR)
                iEnd = UBound(RecAR)
                Rec04AR(k) = RecAR(k)
                'If there is an Item in the record then replace it
                If ItemsRecAR(k, i) Is Nothing Then
                Else
                    S1 = ItemsRecAR(k, i)
                    Ss = Rec04AR(k)
                    Rec04AR(k) = ItemsRecAR(k, i)
                End If
            Next
            sAR2 = Split(Join(RecAR, t) & Join(Rec04AR, t), t)
            ' The first call per output file writes the header. For the first output this happens
            ' during the template pass, so the template's paths name the columns. sAR refers to
            ' the same array as TagLastPerFileAR, so the end-of-header marker at ThePtr also stays
            ' in that array. A leading NameSep is removed.
            If Not HdrWrittenBol Then
                sAR = TagLastPerFileAR
                S1 = sAR(ThePtr)
                sAR(ThePtr) = "LorveTorEndHdr"
                S1 = Join(sAR, t)
                If Left(S1, 1) = NameSep Then S1 = Mid(S1, 2)
                Instance1Done = True
                PrintLine(2, S1)
                HdrWrittenBol = True
            End If
            '   Write the current record to the output file
            S1 = Join(Rec04AR, t)
            If Replace(S1, t, NIL) <> NIL Then
                If (1 Or S1 <> LastRecStr) Then
                    iX = InStr(S1, vbLf)
                    If iX > 0 Then iX = iX
                    ' In prefix mode, with OrderCnt 1 and last prefix "q0", the row is not
                    ' printed. Every other case prints it.
                    If MyTesting Or OrderCnt <> 1 _
                            Or Not DontUsePrefixBol And SavePrefix <> "q0" _
                            Or DontUsePrefixBol And TemplateName <> "" And OrderCnt <> 1 Then
                        PrintLine(2, S1)
                    End If
                Else
                    FnDebug("Dup Rec " & vbNewLine & S1)
                End If
            End If
            LastRecStr = S1
        Next
        Return True
' Any write error writes severity 16 and ends the program, leaving the "~" temporary file.
ErrX:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Write Recs Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)    'Severe error
        End         '       terminate program
    End Function
    ''' <summary>
    ''' When DoAttribs is set, writes each attribute of the current element as its own column: the
    ''' element path plus the attribute name as header, the value in RecAR (and in ItemsRecAR inside
    ''' an item), with ThePtr advancing by one each. It returns the reader to the element so
    ''' DoTheOrderFile can go on.
    ''' </summary>
    Private Function DoTheAttributes() As Boolean
        Dim TSPtr As UInt16
        Dim i As Int16 = 0, iii As Int32
        Dim St As String = ""
        If DoAttribs = False Then Return True
        On Error GoTo ErrX
        St = XR.Name
        TagLast = XR.Name
        If ThisPrefix <> "" And ThisPrefix = MyPref Then
            'Remove the prefix
            TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
        End If
        If InStr(TagLast, "OrderLineItemItem") > 0 Then i = i
        ' The caller runs this only when HasAttributes is true, so the count is at least 1 and
        ' TSPtr - 1 cannot go below zero.
        XR.MoveToFirstAttribute()
        TSPtr = CType(XR.AttributeCount, System.UInt16)
        ' Saves the stack depth so the names written below can be cleared afterward.
        iii = iNmLastPerFile
        For i = 0 To TSPtr - 1
            GrowColumnArrays()
            Rec = XR.Value
            Rec = Replace(Replace(Replace(Rec, vbLf, ""), vbCr, ""), vbTab, "")

            'Add the field to the RecAR
            TagLast = XR.Name
            sAR3 = Split(TagLast, ":")
            i3 = UBound(sAR3)
            If i3 > 0 Then
                ' For a declaration such as xmlns:q1, the local name "q1" becomes MyPref, which
                ' later prefix stripping compares against.
                If sAR3(0) = XMLNS And XR.LocalName <> Soap Then
                    'gets the prefix for this attribute
                    MyPref = XR.LocalName
                    TagLast = sAR3(0)
                End If
                If ThisPrefix <> "" And ThisPrefix = MyPref Then

                End If
            End If
            sAR3 = NnmsLastTagPerFileAR
            ReDim Preserve sAR3(iNmLastPerFile - 1)
            ' Example: stack "Orders|Order" and attribute "id" give the header "Orders|Order|id".
            s = Join(sAR3, NameSep)
            If Left(s, 1) = NameSep Then s = Mid(s, 2)   ' remove first "|"
            ' Attributes on nodes whose prefix is not FirstPref (the first order prefix seen) set
            ' no header, so headers follow the first order's layout; their values are still
            ' stored.
            If Not DontUsePrefixBol And ThisPrefix <> FirstPref And ThisPrefix <> "" _
                    Or DontUsePrefixBol And XR.Name = OrderNodeName Then
                i = i
            Else
                TagLastPerFileAR(ThePtr) = s & NameSep & TagLast
                ' Writes the name one place above the stack top without raising the depth; the
                ' loop below clears it.
                NnmsLastTagPerFileAR(iNmLastPerFile) = TagLast
                If ThePtr > UBound(iNmsPerFileAR) Then ReDim Preserve iNmsPerFileAR(ThePtr + 10)
                iNmsPerFileAR(ThePtr) = iNmLastPerFile
                If Left(TagLastPerFileAR(ThePtr), 1) = NameSep Then TagLastPerFileAR(ThePtr) = Mid(TagLastPerFileAR(ThePtr), 2)
            End If
            If InItemsBol Then ItemsRecAR(ThePtr, ItemsCnt) = Rec
            If Rec = "" Then i = i
            RecAR(ThePtr) = Rec
            ThePtr += 1
            XR.MoveToNextAttribute()
        Next
        '   Restore the tag names stack
        For i = iii To iNmLastPerFile
            NnmsLastTagPerFileAR(i) = ""
        Next
        If iNmLastPerFile <> iii Then i = i
        iNmLastPerFile = iii
        ' Moves the reader from the attribute back to its element.
        XR.MoveToContent()
        Return True
ErrX:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Do The Attributes Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)    'Severe error
        End         '       terminate program

    End Function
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
    ''
    Private Function DoStuff() As Boolean
        On Error GoTo ErrX

        Dim k As Int32 = UBound(TagLastPerFileAR)
        Dim HdrTag As String
        Dim FullTag As String

        '   Grow the arrays when needed
        GrowColumnArrays()
        ' Removes LF, CR and tabs so a value cannot break the tab-separated row.
        Rec = Replace(Replace(Replace(Rec, vbLf, ""), vbCr, ""), vbTab, "")
        If ThePtr >= 11 Then k = k
        hSar = Split(TagLast, ":")
        iHdr = UBound(hSar)
        ' Example: tag "q1:Name" becomes "Name" when the node's prefix is MyPref.
        If iHdr <> 0 And ThisPrefix = MyPref And Not MyPref = ("") Then
            TagLast = hSar(1)
        End If
        sAR = Split(Rec, ":")
        iRec = UBound(sAR)
        ' A value starting with the prefix loses it: "q1:Shipped" becomes "Shipped". Only the
        ' second part is kept, so "q1:a:b" becomes "a".
        If iRec <> 0 And Left(Rec, Len(ThisPrefix)) = ThisPrefix And Not ThisPrefix = ("") Then
            Rec = sAR(1)
        End If
        If TagLastPerFileAR(ThePtr) = NIL Then
            sAR3 = NnmsLastTagPerFileAR
            ReDim Preserve sAR3(iNmLastPerFile - 1)
            HdrTag = Join(sAR3, NameSep)
            k = k
        Else
            k = k
        End If
        '----------------------------------------------------------------
        'If end of a row then increment the field pointer
        '----------------------------------------------------------------
        If DoBumpBol Then
            DoBumpBol = False
            If XR.Name <> Soap And XR.LocalName <> Soap _
                And XR.Prefix <> Soap _
                And (MyPref <> "" Or MyPref = "") _
                Or XR.NodeType = Xml.XmlNodeType.Text Then
                ' For an element carrying the first order's prefix, the column header is the full
                ' stack path; column 0 gets only the short tag.
                If XR.NodeType <> Xml.XmlNodeType.Text And ThisPrefix = FirstPref Then
                    sAR3 = NnmsLastTagPerFileAR
                    ReDim Preserve sAR3(iNmLastPerFile - 1)
                    If ThisPrefix <> "" Then
                        sAR = Split(TagLast, ":")
                        i = UBound(sAR)
                        If i > 0 And ThisPrefix = MyPref And Not MyPref = ("") Then
                            TagLast = sAR(1)
                        End If
                    End If
                    HdrTag = Join(sAR3, NameSep)
                    i = UBound(sAR3)
                    If i > 0 And Left(TagLast, Len(MyPref)) = MyPref And Not MyPref = ("") Then
                        TagLast = Mid(TagLast, Len(MyPref) + 2) ' Remove the prefix
                    End If
                    If ThePtr > 0 Then
                        TagLastPerFileAR(ThePtr) = HdrTag       '   full path of the tag
                    Else
                        TagLastPerFileAR(ThePtr) = TagLast
                    End If
                Else
                    FullTag = Join(sAR3, NameSep) & NameSep & TagLast
                End If
                Dim InFFns As Int32 = 0
                ' Text belongs to the column its element already took. For <City>Paris</City> at
                ' column 12, the element stores "" in 12 and moves ThePtr to 13; the text writes
                ' "Paris" into 12 and ThePtr stays at 13.
                If XR.NodeType = Xml.XmlNodeType.Text Then
                    InFFns = -1   'Write the text record on previous record
                End If
                If InItemsBol Then
                    'NOTE: Some tags have multiple values in an order,
                    'write each of the items to the VALBEVO file.
                    If ItemsCnt > UBound(ItemsRecAR, 2) Then
                        ReDim Preserve ItemsRecAR(UBound(ItemsRecAR, 1), ItemsCnt + 30)
                    End If
                    ' Before the first item (ItemsCnt -1), or past the last column, the item copy
                    ' is skipped.
                    If ItemsCnt > -1 And ItemsCnt <= UBound(ItemsRecAR, 2) And ThePtr + InFFns <= UBound(ItemsRecAR, 1) Then
                        ItemsRecAR(ThePtr + InFFns, ItemsCnt) = Rec
                    End If
                End If
                Dim ItemPtr As Int16 = ThePtr + InFFns
                If OrderCnt > 1 Then k = k  'test for duplicate Items records in the item fields
                Dim Checkedbol As Boolean = True  'test for adding the TagName or setting the corresponding fld
                If 0 And DontUseTheseTagsForLookup <> "" And OrderCnt > 1 Then
                    For k = 0 To UBound(DontUseTheseTagsForLookupAR)
                        If InStr(TagLast, DontUseTheseTagsForLookupAR(k)) > 0 Then Checkedbol = False : Exit For
                    Next
                End If
                If Checkedbol = True Then
                    k = k
                End If
                RecAR(ItemPtr) = Rec
                ' Elements advance ThePtr by one, text nodes by zero.
                ThePtr = ThePtr + (1 + InFFns)  'This is the field pointer and not necessarily the current column to be written
                TagLast = ""
                Rec = NIL
            Else   'not a hdr record
                k = k
            End If
            ' Reads the instance number from the prefix: "q3:Name" with InstanceId "q" gives
            ' InstanceNo "3".
            If iHdr > 0 And Left(hSar(0), 1) = InstanceId Then
                i = CInt(Val(Mid(hSar(0), 2)))
                HdrTag = TagLast
                InstanceNo = Mid(hSar(0), 2)                'Do this last
            End If
        End If
        Return True
ErrX:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Do Stuff Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)    'Severe error
        End         '       terminate program
    End Function
    ''' <summary>
    ''' Appends a timestamped line, with the seconds elapsed since the previous line, to the debug
    ''' log. The file is opened and closed on every call, so lines already written survive End and
    ''' crashes.
    ''' </summary>
    Public Function FnDebug(ByVal pID) As Boolean
        Dim k As Int16 = 0
        Dim Month As String = ""
        Dim cnt As String = ""
        Dim Elapsed As Double = 0
        On Error GoTo ErrX
        ' This Static hides the module field of the same name and stays empty until the first
        ' successful open.
        Static DebugFFn As String = ""
        Static DebugFileNum As Int32 = 95
        Static Dbug_Timr As Double
        If Not MyTesting Then
            cnt = "_" & GetDateTimeString(, , Sss)
            Sss = "_" & Replace(Sss, "-", "")

        End If
        ' Timer counts seconds since midnight, so Elapsed is the time since the previous line, for
        ' example "3.5000".
        Elapsed = (Timer - Dbug_Timr)
        Sss = Today & " " & TimeOfDay & " " & Format(Elapsed, "###0.0000") & " "
        ' The first call creates or truncates the log and writes a version line; later calls
        ' append.
        If DebugFFn = "" Then
            Elapsed = 0

            Month = OutFnNoExt
            ' With ProdPath empty, a message box appears and nothing is logged; the next call
            ' tries again.
            If ProdPath = "" Then
                MsgBox("Path not set but have a debug log entry Entry" & vbNewLine & pID)
                Return True
            End If
            DebugFFn = ProdPath & "XMLSoap2tdtDebug" & Month & ".log"

            FileOpen(DebugFileNum, DebugFFn, OpenMode.Output)
            Month = CStr(My.Application.Info.Version.Major) & "." & CStr(My.Application.Info.Version.Minor) & "." & CStr(My.Application.Info.Version.MajorRevision) & "." & CStr(My.Application.Info.Version.MinorRevision)
            PrintLine(DebugFileNum, Sss & Month)
        Else
            FileOpen(DebugFileNum, DebugFFn, OpenMode.Append)
        End If
        PrintLine(DebugFileNum, Sss & pID & " " & WhereAt)
        FileClose(DebugFileNum)
        Dbug_Timr = Timer
        Return True
' Shows the error only; it does not call StatusWrite, which itself calls FnDebug.
ErrX:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Fn Debug Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume
        MsgBox(Msg)
    End Function
    ''' <summary>
    ''' Writes one "severity,text" line to the status file after logging it. With the defaults,
    ''' channel 3 is opened in Output mode, so every call replaces the file and the last call wins.
    ''' </summary>
    Public Function StatusWrite(pMsg As String, Optional pMode As OpenMode = OpenMode.Output, Optional pOpen As Boolean = True, Optional pClose As Boolean = True, Optional pFno As Int16 = 3) As Boolean
        Dim k As Int32 = 0, k2 As Int32 = 0
        Dim NumStr As String = ""
        Dim SortStr05 As String = ""
        FnDebug(pMsg)
        ' With no status file name, only a message box appears and True is returned.
        If StatusFFn = "" Then MsgBox("Status File Name not set Msg=" & pMsg) : Return True
        On Error Resume Next
        ' Reads the leading severity under Resume Next: "12,Failure" gives 12.
        k2 = InStr(pMsg, Comma)
        If k2 > 0 Then
            NumStr = Trim(Left(pMsg, k2 - 1))
            If IsNumeric(NumStr) Then
                k = Val(NumStr)
                If k > 4 Then

                End If
            End If
        End If
        On Error GoTo 0   'Resume Normal error handling
        ' pOpen and pClose allow several lines under one open; every call shown uses the defaults.
        If pOpen Then FileOpen(CInt(pFno), StatusFFn, pMode)
        PrintLine(CShort(pFno), pMsg)
        If pClose Then FileClose(CInt(pFno))
        Return True
    End Function
    ''' <summary>
    ''' ByRef, so the caller's variable changes too: "C:\A" becomes "C:\A\", and "" stays "".
    ''' </summary>
    Public Function SlashAdd(ByRef pS As String) As String
        If pS <> "" And Right(pS, 1) <> BackSlash Then pS = pS & BackSlash
        Return pS
    End Function
    ''' <summary>
    ''' Returns "yyyymmdd_hhmmss" for today and now, or for the given date and time. A non-date
    ''' argument returns "" with both outputs cleared. The outputs receive the date with dashes and
    ''' the time with colons.
    ''' </summary>
    Public Function GetDateTimeString(Optional ByRef pDt As Object = Nothing, _
        Optional ByRef pTm As Object = Nothing, Optional ByRef pOutDate As String = "", Optional ByRef pOutTime As String = "") As Object
        On Error GoTo ErrX
        Dim dti5 As Date, tmi5 As Date, dti As Object = "", tmi As Object = "", dt As String, tm As String
        ' Outputs are cleared first, so a failed check leaves them empty.
        If Not IsNothing(pOutDate) Then pOutDate = ""
        If Not IsNothing(pOutTime) Then pOutTime = ""
        If Not IsNothing(pDt) Then
            If IsDate(pDt) Then
            Else
                Return ""
            End If
        End If
        If Not IsNothing(pTm) Then
            If IsDate(pTm) Then
            Else
                Return ""
            End If
        End If
        dti5 = Today
        If Not IsNothing(pDt) Then dti5 = pDt
        tmi5 = TimeOfDay
        If Not IsNothing(pTm) Then tmi5 = pTm
        Dim IVY As Int16
        Dim TmAR() As String
        Dim iTm As Int32
        tmi = tmi5
        dt = Format(Val(Year(dti5)), "0000") & Format(Val(Month(dti5)), "00") & Format(Val(Day(dti5)), "00")
        TmAR = Split(tmi, ":")   ' get the "seconds"
        iTm = UBound(TmAR)
        IVY = 0
        Dim Hr As Int16 = CShort(Hour(tmi5))
        Dim Mn As Int16 = CShort(Minute(tmi5))
        Dim Sc As Int16 = CShort(Second(tmi5))
        ' Example: 9:05:03 gives "090503", and pOutTime receives "09:05:03".
        tm = Format(Hr, "00") & Format(Mn, "00") & Format(Sc, "00")
        tmi = dt & "_" & tm
        If Not IsNothing(pOutDate) Then pOutDate = Left(dt, 4) & "-" & Mid(dt, 5, 2) & "-" & Right(dt, 2)
        If Not IsNothing(pOutTime) Then pOutTime = Left(tm, 2) & ":" & Mid(tm, 3, 2) & ":" & Right(tm, 2)
        Return tmi
' Shows the error and returns an empty string.
ErrX:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Return "" : Resume
        MsgBox(Msg)
        Return ""
    End Function
    ''' <summary>
    ''' Builds ReplaceCharsAR as search and replacement pairs, from ReplaceChars.dat in ProdPath or
    ''' from the built-in table. It then appends pairs that delete the characters Chr returns for
    ''' codes 128 and up.
    ''' </summary>
    Function LoadReplaceCharsDat() As Boolean
        'The Replacement Characters are put into an array to be replaced when the file is loaded.
        Dim j, t As Integer
        Dim NOCR As Boolean
        Dim sT As String = "", sNbr As String = ""
        WhereAt = "Load Replace Chars Date Enter "
        If My.Computer.FileSystem.FileExists(ProdPath & "ReplaceChars.dat") Then
            FnDebug("Pre Do It - have Replace Char Table")
            Dim FStream As FileStream = New FileStream(ProdPath & "ReplaceChars.dat", FileMode.Open, FileAccess.Read)
            Dim StreamR As StreamReader = New StreamReader(FStream)
            sT = StreamR.ReadToEnd()
            StreamR.Close()
            FStream.Close()
        Else
            'Default table: a character followed by its replacement
            sT = "†,+,‡,+,‰,%,™,tm,~,s,–,-,—,-,¡,i,¢,c,£,e,¤,c,¥,y,¦,l,§,s,¨,.,©,c,ª,a,«,',¬,]," & ChrW(173) & ",-,®,c,¯,-,°,o,±,+,²,2,³,3,´,',µ,u,¶,p,·,.,¸,.,¹,1,º,0,»,),¼,4,½,2,¾,3,¿,?,À,A,Á,A,Â,A,Ã,A,Ä,A,Å,A,Æ,E,Ç,C,È,E,É,E,Ê,E,Ë,E,Ì,I,Í,I,Î,I,Ï,I,Ð,D,Ñ,N,Ò,O,Ó,O,Ô,O,Õ,O,Ö,O,×,x,Ø,O,Ù,U,Ú,u,Û,u,Ü,u,Ý,y,Þ,t,ß,b,à,a,á,a,â,a,ã,a,ä,a,å,a,æ,e,ç,c,è,e,é,e,ê,e,ë,e,ì,i,í,i,î,i,ï,i,ð,o,ñ,n,ò,o,ó,o,ô,o,õ,o,ö,o,÷,/,ø,o,ù,u,ú,u,û,u,ü,u,ý,y,þ,p,ÿ,y"
        End If
        ' Each line break becomes a comma, so the file may hold one "é,e" pair per line; a
        ' trailing line break adds an empty last entry and makes the count odd.
        ReplaceCharsAR = Split(Replace(sT, vbNewLine, Comma, 1, -1), Comma)   '1 is the Start Position
        j = UBound(ReplaceCharsAR)
        ' An even entry count gives an odd upper bound: 4 entries have bound 3 and 3 Mod 2 = 1, so
        ' nothing is logged.
        t = j Mod 2
        If t = 0 Then
            FnDebug("Main - Odd number of replacements entries.  Should be even " & j)
        End If
        'Entries like A160 are converted to the character with that number
        For j = 0 To UBound(ReplaceCharsAR) Step 2
            sT = UCase(ReplaceCharsAR(j))
            If Len(sT) > 1 Then
                If Left(sT, 1) = "A" Then      'convert the string version of the number to a character
                    sNbr = Mid(sT, 2)
                    t = Val(sNbr)
                    sT = Chr(t)
                    ReplaceCharsAR(j) = sT  'Use the Ascii number for the lookup table
                End If
            End If
        Next
        ' Adds 256 slots. With an even entry count and t = 3, slots 4, 6, ... 258 get Chr(128) to
        ' Chr(255), each paired with an unset slot that Replace treats as empty, so those
        ' characters are deleted. They come after the table, so the table's own mappings apply
        ' first.
        t = UBound(ReplaceCharsAR)
        ReDim Preserve ReplaceCharsAR(t + 256)
        i3 = UBound(ReplaceCharsAR)
        i4 = 128
        For j = t + 1 To i3 Step 2
            ReplaceCharsAR(j) = Chr(i4)
            i4 += 1
        Next
        If MyTesting Then
            For j = 0 To UBound(ReplaceCharsAR) Step 2
                If ReplaceCharsAR(j) = " " Then
                    j = j
                End If
            Next
        End If
        WhereAt = "Load Replace Chars Date Exit "
        Return NOCR
    End Function
    ''' <summary>
    ''' Applies each pair in order over the whole text with a case-sensitive Replace, so later pairs
    ''' see the result of earlier ones. Example: "Café ½" becomes "Cafe 2".
    ''' </summary>
    Public Function ReplaceBadChars(pS As String) As String
        Dim j, k As Int32
        Dim Ss As String = pS, S1, S2, S3 As String
        Dim WhtNew As String = pS, WhtOld As String = ""
        S1 = "" : S2 = "" : S3 = ""
        For j = 0 To UBound(ReplaceCharsAR) Step 2
            ' An unpaired last entry is ignored.
            If j + 1 > UBound(ReplaceCharsAR) Then Exit For
            If MyTesting Then
                k = InStr(Ss, ReplaceCharsAR(j))
                S1 = ReplaceCharsAR(j)
                S2 = ReplaceCharsAR(j + 1)
                If k > 0 Then
                    j = j
                End If
            End If
            Ss = Replace(Ss, ReplaceCharsAR(j), ReplaceCharsAR(j + 1))
        Next
        If InStr(Ss, "®") > 0 Then j = j
        If Ss <> WhtNew Then j = j
        Return Ss
    End Function

End Module
