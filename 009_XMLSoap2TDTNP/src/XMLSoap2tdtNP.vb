Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' All routines below share these module-level fields instead of passing data, so the column
''' arrays, the tag-path stack, ThePtr and the item counters only make sense while Main is driving
''' one file through DoTheOrderFile. OrderCnt, SavePrefix, FirstPref and StartPtr are never reset,
''' so they carry over from the template pass into every later file.
''' </summary>
Module XMLSoap2TDTNP

    ''' <summary>
    ''' Column full names learned from attributes, by column index: the open tag path joined with
    ''' NameSep plus the attribute name. DoTheAttributes fills it, and DoTheOrderFile compares
    ''' element paths against it to move ThePtr forward onto an existing column.
    ''' </summary>
    Friend TagFNLastPerFileAR() As String
    Friend TagFNPerFileAR() As String
    ''' <summary>
    ''' Column names kept from the template pass. From the second order on, DoTheOrderFile matches
    ''' element paths against these names to move ThePtr onto the template's column.
    ''' </summary>
    Friend TagsFnAR() As String
    ''' <summary>
    ''' Header name for each column index, built by DoStuff from the tag-path stack of first-order
    ''' nodes. WriteRecs joins it with tabs to form the header row.
    ''' </summary>
    Friend TagLastPerFileAR() As String
    Dim TagLastPerFileARNdx As Int16
    ''' <summary>
    ''' Column matched for the current element. The negative starting values mean no match, and any
    ''' value at or below zero sends DoTheOrderFile down its new-path branch.
    ''' </summary>
    Friend ThisTagNdx As Int32
    ''' <summary>
    ''' Stack of the currently open element names, with the prefix stripped. Start elements and
    ''' DoTheAttributes push onto it; end elements and self-closing elements pop it. Joined, it is
    ''' the path that names a column.
    ''' </summary>
    Friend TagsCurrPerFileAR() As String
    ''' <summary>
    ''' Depth of TagsCurrPerFileAR, which is also the index of the next free slot.
    ''' </summary>
    Friend TagsCurrPerFileNdx As UInt32
    Friend WorkNnsAllPerFileAR() As String
    Friend PtrsPerFileAR() As Int32
    ''' <summary>
    ''' Values of the current order, one per column index. Order-level fields stay here, and
    ''' WriteRecs overlays each item's own fields from ItemsRecAR when it builds that item's line.
    ''' </summary>
    Friend RecAR() As String
    ''' <summary>
    ''' Next column index to write. DoStuff advances it after each value, and DoTheOrderFile moves
    ''' it to ItemRecPtr, StartPtr or a matched column.
    ''' </summary>
    Friend ThePtr As Int32
    Dim Node As XmlNode
    Dim VT As ValueType
    Friend InstanceId As String
    Friend Instance1Done As Boolean
    ''' <summary>
    ''' Built by splitting DoontUseTheseTagsForLookup on ";". From the second order on, a path that
    ''' contains any entry does not reposition ThePtr.
    ''' </summary>
    Public DontUseTheseTagsForLookupAR() As String
    Dim FileNmPtr As Int16

    Friend DebLastTagPtr As Int16 = -4

    Friend TheLastName As String = ""
    Friend NoOfAttribs As Int16 = 0

    Public WinDir As String = ""
    Public ProgramFiles As String = ""

    ''' <summary>
    ''' From,to pairs that ReplaceBadChars reads two at a time. LoadReplaceCharsDat replaces this
    ''' list before any file is processed.
    ''' </summary>
    Public ReplaceCharsAR() As String = Split("ä,oa", ",")

    Friend ThisPrefix As String = ""
    Friend SavePrefix As String = ""
    Friend InstanceNo As String = ""
    ''' <summary>
    ''' Default exclusion list, separated by ";". The argument at index 14 overrides it when that
    ''' argument is non-empty.
    ''' </summary>
    Public DontUseTheseTagsForLookup As String = "OrderLineItemInvoice;LineItemType"
    ''' <summary>
    ''' When True, orders are split on elements named OrderNodeName instead of on changes of
    ''' namespace prefix. Argument 15 sets it, and only the exact text "T" or "t" turns it on.
    ''' </summary>
    Friend DontUsePrefixBol As Boolean = False

    ''' <summary>
    ''' Set once, from the first order node, and never reset. Every later order, in this file or a
    ''' later one, restarts writing at this column.
    ''' </summary>
    Friend StartPtr As Int32 = 0 'where to put order data
    ''' <summary>
    ''' Orders seen across the whole run, the template pass included. It goes up when a new order
    ''' starts and is never reset.
    ''' </summary>
    Friend OrderCnt As Int16 = 0
    Friend OrderNodeName As String = "" 'for prefix blank when breaks orders

    ''' <summary>
    ''' Separator placed between tag names in column paths; an empty argument falls back to "|".
    ''' Several lookups join paths with a literal "|", so those lookups only line up with
    ''' NameSep-built names while NameSep keeps that default.
    ''' </summary>
    Friend NameSep As String = "|"

    Public OutputFileOpened As Boolean = False
    Public TemplateName As String = ""
    Public TemplateFFn As String = ""
    Public ProdPath As String = ""

    Public Const Comma As String = ","
    Public Const Tab As String = vbTab
    Public Const TS2 As String = vbTab & vbTab
    Public Const TS5 As String = vbTab & vbTab & vbTab & vbTab & vbTab
    Public Const TS10 As String = TS5 & TS5
    Public Const NIL As String = ""
    Public Const SP As String = " "
    Public Const NL As String = vbCrLf
    Public Const Copyright As String = "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved"
    Friend BinZero As String = Chr(0)
    Public FillIt As String = "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved" & "Copyright 2007-2009 by LorveTor Corp., Springfield, ST USA. All Rights Reserved"
    Public fillit2 As String = Space(10001)
    Public ArgsPtr As Int16 = 0
    Public ArgsMax As Int16 = 0

    Public SysFileObj As New Scripting.FileSystemObject

    ''' <summary>
    ''' In prefix mode, a namespace prefix that begins with this text marks an order node. A change
    ''' from one such prefix to another, for example q0 to q1, starts a new order.
    ''' </summary>
    Public OrderPrefix As String = "q"

    Public WhereAt As String = "Just Started"
    Public TheFn As String = ""
    Public TheFFn As String = ""

    Public StopOnErr As Boolean = False

    Public AnyErrors As Boolean = False
    ''' <summary>
    ''' Error texts collected for the final report. DoTheOrderFile's handler writes into the last
    ''' slot and then grows the array by one, so the last slot is normally empty.
    ''' </summary>
    Public ErrAR() As String

    Public Const BackSlash As String = "\"
    Public ArgsAR() As String
    ''' <summary>
    ''' Nodes whose name, local name or prefix equal exactly this text are kept off the tag-path
    ''' stack and are not written as columns.
    ''' </summary>
    Public Const Soap As String = "sXXoap"

    Public AppPath As String = My.Application.Info.DirectoryPath

    ''' <summary>
    ''' Local-name suffix that starts a new line item, so "q0:OrderLineItemItem" also matches.
    ''' Argument 5 overrides it.
    ''' </summary>
    Friend ItemsTag As String = "OrderLineItemItem"

    Friend StartTag As String = ""
    ''' <summary>
    ''' Name of an element whose first occurrence is cut out of each input before parsing and turned
    ''' into extra columns. An empty value turns all extra-column handling off.
    ''' </summary>
    Friend ExtraTag As String = ""
    Friend ExtraTagData As String = ""
    Friend ExtraTagHdrAR() As String
    ''' <summary>
    ''' Extra-column values indexed first by tag slot and then by question chunk, as
    ''' CheckoutQuestionsToArray returned them for the latest file.
    ''' </summary>
    Friend ExtraTagDataAR(,) As String
    ''' <summary>
    ''' WriteRecs lays out ExtraTagSets × ExtraTagTags extra cells on each item line; the defaults
    ''' give 60. Arguments 20 and 21 override these numbers through Val, which turns non-numeric
    ''' text into 0.
    ''' </summary>
    Friend ExtraTagSets As Int16 = 12
    Friend ExtraTagTags As Int16 = 5
    Friend ExtraTagNdx As Int32 = 0
    Friend ExtraTagLast As String = ""

    ''' <summary>
    ''' True between the start of an ItemsTag element and the end of any element whose name contains
    ''' ItemsTag.
    ''' </summary>
    Friend InItemsBol As Boolean = False
    ''' <summary>
    ''' Index of the current item within the order. It is -1 before the first item, which is why
    ''' WriteRecs writes nothing for an order without items.
    ''' </summary>
    Friend ItemsCnt As Int32 = 0
    ''' <summary>
    ''' Per-item values: the first index is the column and the second is the item. WriteRecs lays
    ''' each item's non-Nothing cells over RecAR.
    ''' </summary>
    Friend ItemsRecAR(,) As String

    Friend InFFnFFns As String = ""
    Friend InFFnAR() As String
    Friend InFFnCnt As Int16 = 0

    Public retB

    ''' <summary>
    ''' True once the header row has been written. It is reset only when the output file is opened.
    ''' </summary>
    Friend HdrWrittenBol As Boolean
    ''' <summary>
    ''' Column where the file's first item began. Later items rewind ThePtr to it, so every item
    ''' fills the same columns.
    ''' </summary>
    Public ItemRecPtr As Int16 = 0
    Public ItemsEndPtrNotUSed As Int16 = 0

    Dim XRsave As XmlTextReader
    Dim XRLast As XmlTextReader
    ''' <summary>
    ''' Reader over the current input file. DoTheOrderFile, DoTheAttributes and DoStuff all read its
    ''' current node, so none of them may move it without restoring it.
    ''' </summary>
    Friend XR As XmlTextReader
    Dim XRx As XmlReader
    Dim Atr As XmlAttribute
    ''' <summary>
    ''' Argument 4. When True, Main closes and renames the output after each data file instead of
    ''' once at the end.
    ''' </summary>
    Public DoEachFileSeparatelyBol As Boolean = False
    Public Ern As Int32 = 0
    Public Erd As String = ""
    Public Msg As String = ""
    Friend iNodeCnt As Int32 = 0
    ''' <summary>
    ''' Set when the program runs from a path containing \ACCNT\CODE\. Error handlers then execute
    ''' Stop and Resume instead of writing a status and ending.
    ''' </summary>
    Public MyTesting As Boolean = False
    Public MyTesting2 As Boolean = False
    Public MyComputer As Boolean = False
    ''' <summary>
    ''' Folder of the input (or, failing that, the output) argument, with a trailing backslash.
    ''' Input files, the template and the output are resolved against it.
    ''' </summary>
    Friend Pth As String = ""
    ''' <summary>
    ''' Pth with its last "Data" segment removed. The debug log and the status log are written here.
    ''' </summary>
    Friend PthNotData As String = ""
    Friend InFFNNoExt As String = ""
    Friend InFnNoExt As String = ""
    Friend FirstTag As String = ""

    ''' <summary>
    ''' Namespace prefix stripped from tag names. It is set from an order prefix or from an xmlns:
    ''' attribute.
    ''' </summary>
    Friend MyPref As String = ""
    ''' <summary>
    ''' First non-empty order prefix seen in the run. Only nodes with this prefix define column
    ''' names, so the first order decides the layout.
    ''' </summary>
    Friend FirstPref As String = ""
    ''' <summary>
    ''' Value waiting for DoStuff to write. It is cleared after each write and at every start
    ''' element.
    ''' </summary>
    Friend RecNodeVal As String = ""
    Friend TagLast As String = ""
    Friend HdrLast As String = ""

    Friend hSar(10) As String
    Friend i, i2, i3 As Int32
    Friend s, Ss, Sss, S1, S2, S3 As String
    Friend iHdr, iRec As UInt32
    Friend sAR() As String
    Friend sarCnt As Int32
    Dim EndTagAR(200) As String
    Friend iET As UInt32
    ''' <summary>
    ''' Set by DoTheOrderFile or DoTheAttributes to tell the next DoStuff call to write a value and
    ''' advance ThePtr. DoStuff clears it.
    ''' </summary>
    Friend DoBumpBol As Boolean

    ''' <summary>
    ''' Temporary output path that begins with "~". After success it is renamed to OutFnDone in the
    ''' same folder.
    ''' </summary>
    Friend OutFFn As String
    Friend StatusFFn As String
    Friend OutFFnNoExt As String
    Friend OutFn As String = "X"
    Friend OutFnExt As String = "valbevo"
    Friend OutFFnDone As String = ""
    Friend OutFnDone As String = ""
    Friend OutFnNoExt As String = ""
    Friend AttrNmCnt As UInt32 = 0
    Friend sAR2(), sAR3(), sAR4() As String
    Friend sAR3Cnt As Int16 = 0
    Friend InElementBol As Boolean = False
    Dim sAR4Cnt As Int16 = 0
    Friend XMLNS As String = "xmlns"
    ''' <summary>
    ''' Set for a self-closing element so that the next node pops its name from the path stack,
    ''' because the reader reports no end element for such a tag.
    ''' </summary>
    Friend PseudoEndTagBol As Boolean = False
    ''' <summary>
    ''' Argument 7. Attribute values become columns only when this is True.
    ''' </summary>
    Friend DoAttribs As Boolean = False
    Friend WriteMTCols As Boolean = False
    Friend ExKey As String
    Public TheCmd As String
    Public DoHdrNameChk As Boolean = False
    Public ReportErr As Boolean = True
    ''' <summary>
    ''' Reads the comma-separated positional arguments and works out the paths and log names. It
    ''' then runs DoTheOrderFile first on the template file and then on each input, all writing into
    ''' one tab-delimited output, which is renamed from its "~" name when finished. Any runtime
    ''' error jumps to PrjErr.
    ''' </summary>
    Public Sub Main()
        On Error GoTo PrjErr

        Dim k, k0, k1, k2, k3, k4, k5 As Int32
        ' One empty slot, so DoTheOrderFile's handler can write at UBound(ErrAR) before it grows
        ' the array.
        ReDim ErrAR(0)
        WinDir = System.Environment.GetEnvironmentVariable("WINDIR")
        ProgramFiles = System.Environment.GetEnvironmentVariable("ProgramFiles")
        Pth = ""
        TheCmd = Command()
        Dim WorkCmd As String = TheCmd

        SysFileObj = CreateObject("Scripting.FileSystemObject")
        ProdPath = My.Application.Info.DirectoryPath
        If Right(ProdPath, 1) <> "\" Then
            ProdPath = ProdPath & "\"
        End If
        ' A development path sets all three test flags. That changes every error handler's
        ' behaviour and lets a missing key through.
        If (InStr(UCase(AppPath), "\ACCNT\CODE\") > 0) Then
            MyComputer = True
            MyTesting = True
            MyTesting2 = True
        End If
        If MyTesting Then
            WorkCmd = TheCmd
        End If

        ' Exits silently, with no log, unless a vendor folder exists under one of the Program
        ' Files locations.
        If My.Computer.FileSystem.DirectoryExists("C:\Program Files\LorveTor") = False And My.Computer.FileSystem.DirectoryExists("C:\Program Files (X86)\LorveTor") = False And My.Computer.FileSystem.DirectoryExists(ProgramFiles & "\LorveTor") = False Then
            Exit Sub
        End If

        ' Arguments are positional and split only on commas, so a path containing a comma shifts
        ' every later argument. Each block below takes the next argument only if one exists;
        ' otherwise the default stays. The order is: key, input path without extension, output
        ' path without extension, file of input names, separate-files flag, ItemsTag,
        ' empty-columns flag, attributes flag, OrderPrefix, NameSep, header-check flag, ReportErr,
        ' StopOnErr, template name, lookup exclusions, prefix-free flag, OrderNodeName, StartTag,
        ' ExtraTag, ExtraTagLast, ExtraTagSets, ExtraTagTags.
        ArgsAR = Split(TheCmd, Comma)
        ArgsMax = UBound(ArgsAR)

        ArgsPtr = -1
        If ArgsMax > ArgsPtr Then
            ExKey = ArgsAR(ArgsPtr + 1)
            ArgsPtr = ArgsPtr + 1
        End If
        ' Outside the test setup the first argument must be non-empty; otherwise the program shows
        ' a message and ends.
        If ExKey = "" And Not MyTesting Then
            Msg = "XMLSoap2tdtNO.exe Key Missing "
            MsgBox(Msg)
            End
            Exit Sub
        End If

        InFnNoExt = ""
        InFFNNoExt = ""
        If ArgsMax > ArgsPtr Then
            InFFNNoExt = ArgsAR(ArgsPtr + 1)
            ArgsPtr = ArgsPtr + 1
            ' Derives Pth as the input's folder. The last backslash-separated segment is blanked
            ' and the rest rejoined, so "C:\x\Data\orders" (four segments, k2 = 3) gives
            ' "C:\x\Data\".
            sAR2 = Split(InFFNNoExt, BackSlash)
            k2 = UBound(sAR2)
            If k2 > 0 Then
                If k2 <= UBound(ArgsAR) Then
                    InFnNoExt = ArgsAR(k2)
                    sAR2(k2) = ""
                    Pth = Join(sAR2, BackSlash)
                    sAR3 = Split(Pth, BackSlash)
                    sAR3Cnt = UBound(sAR3)
                    If Right(Pth, 1) <> BackSlash Then
                        Pth = Pth & BackSlash
                    End If
                End If
            End If
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            OutFFnNoExt = ArgsAR(ArgsPtr)
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            InFFnFFns = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            ' Flags like this one are True when the argument's first letter is T in either case,
            ' so "True", "t" and "Tx" all count.
            DoEachFileSeparatelyBol = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            If ArgsAR(ArgsPtr) <> "" Then
                ItemsTag = Trim(ArgsAR(ArgsPtr))
            End If
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            WriteMTCols = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            DoAttribs = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            OrderPrefix = ArgsAR(ArgsPtr)
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            NameSep = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            DoHdrNameChk = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            ReportErr = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            StopOnErr = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            TemplateName = ArgsAR(ArgsPtr)
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            If ArgsAR(ArgsPtr) <> "" Then
                DontUseTheseTagsForLookup = ArgsAR(ArgsPtr)
            End If
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            DontUsePrefixBol = (UCase(ArgsAR(ArgsPtr)) = "T")
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr += 1
            OrderNodeName = ArgsAR(ArgsPtr)
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            StartTag = ArgsAR(ArgsPtr)
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ExtraTag = ArgsAR(ArgsPtr)
        End If

        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ExtraTagLast = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ExtraTagSets = Val(ArgsAR(ArgsPtr))
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ExtraTagTags = Val(ArgsAR(ArgsPtr))
        End If
        If ExtraTagLast <> "" Then
            If Not ExtraTagLast.EndsWith("!") Then
                ExtraTagLast = ExtraTagLast & "!"
            End If
        End If

        ' An empty separator argument falls back to the default, because a blank NameSep would
        ' merge tag names into one word.
        If NameSep = "" Then
            NameSep = "|"
        End If

        If DontUseTheseTagsForLookup <> "" Then
            DontUseTheseTagsForLookupAR = Split(DontUseTheseTagsForLookup, ";")
        End If

        ' Keeps only the file-name part of the output argument, for example "out" from "C:\x\out".
        ' Both the log names and the output name use it.
        If OutFFnNoExt <> "" Then
            OutFnNoExt = OutFFnNoExt
            sAR = Split(OutFFnNoExt, BackSlash)
            k4 = UBound(sAR)
            If k4 > 0 Then
                OutFnNoExt = sAR(k4)
            End If
        End If

        ' When no folder came from the input argument, it is taken from the input or else the
        ' output argument. With no backslash in either, Pth stays empty and file names resolve
        ' against the current directory.
        If Pth = "" Then
            WorkCmd = InFFNNoExt
            If InFFNNoExt <> "" Then
                WorkCmd = InFFNNoExt
            ElseIf OutFFnNoExt <> "" Then
                WorkCmd = OutFFnNoExt
            End If

            sAR = Split(WorkCmd, BackSlash)
            k1 = UBound(sAR)
            If k1 > 0 Then
                sAR(k1) = ""
                Pth = Join(sAR, BackSlash)
            End If
        End If

        'Strip off any Data\ if used
        PthNotData = Pth
        ' Searches from the last segment toward the front and removes only the last segment named
        ' Data, in any case. For "C:\x\Data\" the segments are C:, x, Data and an empty one.
        ' Blanking Data gives "C:\x\\", and the trailing double backslash is cut to "C:\x\".
        ' Segment 0 is never checked.
        sAR3 = Split(Pth, BackSlash)
        sAR3Cnt = UBound(sAR3)
        If sAR3Cnt > 0 Then
            For sAR3Cnt = sAR3Cnt To 1 Step -1
                If UCase(sAR3(sAR3Cnt)) = "DATA" Then
                    sAR3(sAR3Cnt) = ""
                    PthNotData = Join(sAR3, BackSlash)
                    If Right(PthNotData, 1) <> BackSlash Then
                        PthNotData = PthNotData & BackSlash
                    End If
                    If Right(PthNotData, 2) = BackSlash & BackSlash Then
                        PthNotData = Left(PthNotData, Len(PthNotData) - 1)
                    End If
                    Exit For
                End If
            Next
        End If

        ' The first FnDebug call creates the debug log, so it must come after PthNotData is set.
        ' While PthNotData is empty, FnDebug only shows a message box.
        FnDebug("Main Enter " & TheCmd)
        ' Without a template argument, a fixed default file name is looked up in Pth.
        If TemplateName = "" Then
            TemplateName = "ChannelAdvisorsTemplate.XML"
            FnDebug("Template name was blank, using " & TemplateName)
        End If
        ' A template name containing a backslash is used as a full path; a bare name is taken from
        ' Pth.
        If InStr(TemplateName, BackSlash) > 0 Then
            TemplateFFn = TemplateName
        Else
            TemplateFFn = Pth & TemplateName
        End If
        k = Day(Today)
        k1 = Month(Today)
        k2 = Year(Today)
        k3 = k * 3 + (k1 + 1) * 4 + (k2 - 9)
        Dim PDS As String = Mid(ExKey, 3, Len(ExKey) - 4)

        FnDebug("Enter ")
        WorkCmd = My.Application.Info.ProductName
        ' The status file sits beside the debug log and is named after the product and the output
        ' name, ending in .log. StatusWrite replaces it by default, so it ends up holding the last
        ' status line. The codes written are 0 for success, 8 for a missing file, 12 for a failed
        ' file, 16 for errors, and 20 for a failed rename or an abort.
        StatusFFn = PthNotData & My.Application.Info.ProductName & OutFnNoExt & ".log"
        FnDebug("Status FFn=" & StatusFFn)
        DoTheFiles()
        Exit Sub
' An error before the files are reached writes status 16 and ends the run.
PrjErr:
        Msg = "Err=" & Err.Number & SP & Err.Description
        FnDebug("ErrX " & Msg)
        StatusWrite("16,Error " & Msg)
        End
    End Sub

    ''' <summary>
    ''' In per-file mode, each input after the first (pFileNdx above 0) gets its own numbered
    ''' output name, e.g. "out1.valbevo"; an old file of that name is removed first.
    ''' </summary>
    Friend Sub NameEachFileOutput(ByVal pFileNdx As Integer)
        If pFileNdx = 0 Then Exit Sub
        OutFnDone = OutFnNoExt & pFileNdx & "." & OutFnExt : OutFFnDone = Pth & OutFnDone
        If My.Computer.FileSystem.FileExists(OutFFnDone) Then Kill(OutFFnDone)
    End Sub

    ''' <summary>
    ''' The rest of Main, once the arguments are read: checks the input or reads the names file,
    ''' then runs the template and each input through DoTheOrderFile into the one output and writes
    ''' the status.
    ''' </summary>
    Friend Sub DoTheFiles()
        On Error GoTo PrjErr
        Dim k1, k2, k4 As Int32
        Dim WorkCmd As String = ""

        ' In single-file mode the input argument must name an existing file once ".xml" is
        ' appended.
        If InFFNNoExt <> "" Then
            If InFFnFFns = "" Then
                If Not My.Computer.FileSystem.FileExists(InFFNNoExt & ".xml") Then
                    StatusWrite("8, Not Found " & InFFNNoExt & ".xml")
                    If ReportErr Then
                        MsgBox("File does not exists (12A)" & InFFNNoExt & ", status in " & StatusFFn)
                    End If
                    Exit Sub
                End If
            End If
        End If

        Dim FileTxt, StrippedTxt, CleanTxt, CopyFFn As String
        ' The names file holds one input path per line. Blank lines are skipped because the count
        ' only advances on non-empty lines, so the next line overwrites the empty slot. The array
        ' grows 20 slots at a time and is finally trimmed to InFFnCnt + 1 entries; the last entry
        ' stays empty and the loop never reaches it.
        If InFFnFFns <> "" Then
            If Not My.Computer.FileSystem.FileExists(InFFnFFns) Then
                StatusWrite("8, File of Names was not found, File=" & InFFnFFns)
                Exit Sub
            End If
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
            FileClose(5)
            ReDim Preserve InFFnAR(InFFnCnt)
            FnDebug("File Names " & InFFnCnt)
        End If

        WorkCmd = InFnNoExt
        ' OutFn starts as "X" and is not changed anywhere here, so the output name always comes
        ' from OutFnNoExt.
        If OutFn <> "" Then
            WorkCmd = OutFnNoExt
        End If
        ' Output goes to a "~" name and is renamed to OutFnDone only when complete, so the final
        ' name never points at a half-written file. Any earlier final file is deleted first so the
        ' rename does not collide. For example, Pth "C:\x\" and OutFnNoExt "out" give
        ' "C:\x\~out.valbevo", which is renamed to "out.valbevo" in the same folder.
        OutFFn = Pth & "~" & WorkCmd & "." & OutFnExt
        OutFnDone = WorkCmd & "." & OutFnExt
        OutFFnDone = Pth & OutFnDone
        FnDebug("Kill " & OutFFnDone)
        If My.Computer.FileSystem.FileExists(OutFFnDone) Then
            Kill(OutFFnDone)
            If My.Computer.FileSystem.FileExists(OutFFnDone) Then
                FnDebug("Still there " & OutFFnDone)
            End If
        End If

        ' Without a names file, the single input argument, with the ".xml" checked above, becomes
        ' the only entry.
        If InFFnCnt = 0 Then
            ReDim InFFnAR(0)
            InFFnAR(0) = InFFNNoExt & ".xml"
            InFFnCnt = 1
        End If
        Static Bo As Boolean = False
        ReDim TagsFnAR(200)
        k4 = 0
        HdrWrittenBol = False
        ' The replacement table is loaded once, before the first file.
        LoadReplaceCharsDat()
        ' Pass -1 runs the template file through DoTheOrderFile to learn its column names. Passes
        ' 0 to InFFnCnt - 1 then process the real inputs in list order.
        For FileNdx As Int16 = -1 To InFFnCnt - 1

            If FileNdx = -1 Then
                FnDebug("Doing " & FileNdx)
                TheFFn = TemplateFFn
                ' A missing template asks the user. No writes status 20 and ends the run; Yes
                ' skips the template pass.
                If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                    Msg = "Template File not found " & NL & NL & TheFFn & NL & NL & "Continue anyway?"
                    FnDebug(Msg)
                    retB = MsgBox(Msg, MsgBoxStyle.YesNo)
                    If retB = MsgBoxResult.No Then
                        Msg = Msg & " No Entered "
                        StatusWrite("20," & Msg)
                        CloseEnd()
                    End If
                    GoTo NextFile
                End If
            Else
                TheFFn = InFFnAR(FileNdx)
            End If
            FnDebug("Doing " & TheFFn)
            ' A listed input that does not exist writes status 8 and ends the whole run at once,
            ' leaving the output under its "~" name.
            If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                Msg = "File not found from FileNames File=" & TheFFn
                StatusWrite("8," & Msg)
                End
                Exit Sub
            End If

            WorkCmd = ""
            CleanTxt = ""
            CleanTxt = WorkCmd
            ' With ExtraTag set, the file is read whole, keeping the encoding the reader detected.
            ' All CR, LF and tab characters are removed, and the first <ExtraTag>...</ExtraTag>
            ' block is cut out. The rest is saved as TheFFn & "2.xml", so "a.xml" becomes
            ' "a.xml2.xml", and that copy is what the reader parses. Only an opening tag written
            ' exactly as <ExtraTag>, with no attributes, is found.
            If ExtraTag <> "" Then
                FileTxt = ""
                Dim FS As New FileStream(TheFFn, FileMode.Open, FileAccess.Read)
                Dim SR As New StreamReader(FS)
                FileTxt = SR.ReadToEnd()
                Dim EncFFn As System.Text.Encoding = SR.CurrentEncoding
                k1 = k1
                SR.Close()
                FS.Close()
                FileTxt = Replace(Replace(Replace(Replace(FileTxt, NL, ""), vbCr, ""), vbLf, ""), vbTab, "")
                k1 = InStr(FileTxt, "<" & ExtraTag & ">")
                If k1 > 0 Then
                    WorkCmd = "</" & ExtraTag & ">"
                    k2 = InStr(k1 + Len(ExtraTag) + 2, FileTxt, WorkCmd)
                    If k2 > 0 Then
                        k2 = k2 + Len(WorkCmd)
                        ExtraTagData = Mid(FileTxt, k1, k2 - k1)
                        StrippedTxt = Left(FileTxt, k1 - 1) & Mid(FileTxt, k2)
                        k1 = k1
                        TheFFn = TheFFn & "2.xml"
                        Dim SWss As New StreamWriter(TheFFn, False, EncFFn)
                        SWss.WriteLine(StrippedTxt)
                        SWss.Close()
                        k1 = k1
                        Dim QHdrAR() As String = Nothing
                        Dim QDataAR(,) As String = Nothing
                        Dim QHdrNdx As Int32 = 0
                        ' The cut block becomes header and value arrays, with ExtraTagTags
                        ' bounding the slots. A False result writes status 12 and ends the run.
                        If Not CheckoutQuestionsToArray(ExtraTagData, QHdrAR, QDataAR, QHdrNdx, ExtraTagTags, "<", ">", "</", "/>", StrippedTxt) Then
                            k1 = k1
                            Msg = "Check out Questions failed " & StrippedTxt
                            FnDebug(Msg)
                            StatusWrite("12," & Msg)
                            CloseEnd()
                        Else
                            ' Both branches take the new arrays, so each file's extra-column data
                            ' replaces the previous file's data.
                            If ExtraTagHdrAR Is Nothing Then
                                ExtraTagHdrAR = QHdrAR
                                ExtraTagDataAR = QDataAR
                                ExtraTagNdx = QHdrNdx
                            Else
                                ExtraTagHdrAR = QHdrAR
                                ExtraTagDataAR = QDataAR
                                ExtraTagNdx = QHdrNdx
                                k1 = k1
                            End If
                        End If
                    End If
                End If
            End If
            CleanTxt = My.Computer.FileSystem.ReadAllText(TheFFn)
            WorkCmd = CleanTxt
            k1 = 1
            k1 = InStr(k1, WorkCmd, BinZero)
            If k1 > 0 Then
                k1 = k1
            End If
            CleanTxt = Replace(CleanTxt, BinZero, "")
            WorkCmd = CleanTxt
            CleanTxt = ReplaceBadChars(CleanTxt)
            If WorkCmd <> CleanTxt Then
                For k1 = 1 To Len(WorkCmd)
                    If Mid(WorkCmd, k1, 1) <> Mid(CleanTxt, k1, 1) Then
                        k1 = k1
                    End If
                Next
                sAR = Split(TheFFn, BackSlash)
                sarCnt = UBound(sAR)
                If sarCnt > -1 Then
                    sAR(sarCnt) = "~" & sAR(sarCnt)
                    CopyFFn = Join(sAR, BackSlash)
                    FnDebug("Rename changed file " & CopyFFn)
                    SysFileObj.CopyFile(TheFFn, CopyFFn)
                End If
                Dim FS As New FileStream(TheFFn, FileMode.Create, FileAccess.Write)
                Dim SW As New StreamWriter(FS)
                SW.Write(CleanTxt)
                SW.Close()
                FS.Close()
                WorkCmd = CleanTxt
            End If

            ' Only significant whitespace is reported, so indentation between elements produces no
            ' nodes. With no resolver, the reader does not fetch external DTDs or entities.
            XR = New XmlTextReader(TheFFn)
            XR.WhitespaceHandling = WhitespaceHandling.Significant
            XR.XmlResolver = Nothing

            ' The output stays open across files unless per-file mode has closed it. Normally the
            ' template pass and all inputs share one output and one header row.
            If Not OutputFileOpened Then
                FileOpen(2, OutFFn, OpenMode.Output)
                OutputFileOpened = True
                HdrWrittenBol = False
            End If
            k4 = k4 + 1
            If DoTheOrderFile() Then
                FnDebug("Orders Done OK ")
                ' In per-file mode the output is closed and renamed after each input file. The
                ' template pass therefore lands in the same output as the first input.
                If DoEachFileSeparatelyBol And FileNdx >= 0 Then
                    FileClose(2)
                    OutputFileOpened = False
                    NameEachFileOutput(FileNdx)
                    On Error Resume Next
                    ' Rename errors are caught locally, so a failed rename becomes status 20
                    ' instead of reaching PrjErr.
                    My.Computer.FileSystem.RenameFile(OutFFn, OutFnDone)
                    Ern = Err.Number
                    Erd = Err.Description
                    On Error GoTo PrjErr
                    FnDebug("Renaming " & OutFFnDone & Ern & " " & Erd)
                    If Ern = 0 Then
                        StatusWrite("0,OK ")
                    Else
                        StatusWrite("20, Rename failed " & OutFFnDone & " " & Ern & " " & Erd)
                    End If
                End If
            Else
                FnDebug("Do the Order Failed")
                ' A failed file writes status 12 and puts its message and name into the last ErrAR
                ' slot. The run stops here only when StopOnErr is set, and the output is then left
                ' under its "~" name.
                StatusWrite("12,Failure " & Msg)
                ErrAR(UBound(ErrAR)) = Msg & " " & TheFFn
                If StopOnErr Then
                    Exit Sub
                End If
            End If

NextFile:
            If XR IsNot Nothing Then XR.Close()
            ' After the template pass, its column names become TagsFnAR, the layout DoTheOrderFile
            ' aligns later orders to. The ReDim at the start of the next DoTheOrderFile gives
            ' TagLastPerFileAR a fresh array, so TagsFnAR keeps the template's names.
            If FileNdx = -1 And TagLastPerFileAR IsNot Nothing Then
                k1 = ThePtr
                TagsFnAR = TagLastPerFileAR
            End If
        Next
        ' If any file raised an error, all messages are shown together and status 16 is written.
        ' The run then ends without renaming the output.
        If AnyErrors Then
            Dim BB, BB2 As Boolean
            BB = True
            BB2 = True
            Msg = ""
            For k1 = 0 To UBound(ErrAR)
                If k1 > 0 Then
                    BB = False
                End If
                If k1 = UBound(ErrAR) - 1 Then
                    BB2 = True
                End If
                Msg = Msg & ErrAR(k1) & SP
                WhereAt = "StatusWrite " & BB & SP & BB2
            Next
            If Msg <> "" Then
                FnDebug(Msg)
                MsgBox(Msg)
                StatusWrite("16," & Msg)
            End If
            WhereAt = "ErrAR "
            End
        End If

        ' In combined mode the single output is closed and renamed once, after every file is done.
        If Not DoEachFileSeparatelyBol Then
            FileClose(2)
            OutputFileOpened = False
            On Error Resume Next
            My.Computer.FileSystem.RenameFile(OutFFn, OutFnDone)
            Ern = Err.Number
            Erd = Err.Description
            On Error GoTo PrjErr
            FnDebug("Renaming (2) " & OutFFnDone & " " & Ern & " " & Erd)
            If Ern = 0 Then
                StatusWrite("0,OK ")
            Else
                StatusWrite("20, Rename (2) failed " & OutFFnDone & " " & Ern & " " & Erd)
            End If
        End If
        FnDebug("Complete AnyErrors=" & AnyErrors & SP & UBound(ErrAR))

        Exit Sub
' In the test setup the handler stops and retries the failing statement. Errors 55 and 75 are
' treated as a locked file, and answering Yes retries the statement. Anything else writes status
' 16 and ends the run.
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Err=" & Ern & SP & Erd
        FnDebug("ErrX " & Msg)
        If MyTesting Then
            Stop
            Resume
        End If
        If Ern = 55 Or Ern = 75 Then
            Msg = "File in Use: A file is being locked by another process. Continue?" & vbCrLf & "Please free file then click on YES, No will terminate" & vbCrLf & Msg
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
                Exit Sub
            End If
        End If
        StatusWrite("16,Error " & Msg)
        End
        Exit Sub
    End Sub

    ''' <summary>
    ''' Writes the header row once, then one tab-delimited line per item of the current order, built
    ''' from RecAR with the item's own fields from ItemsRecAR laid over it. With ExtraTag set,
    ''' DoETAdds splices the extra question cells in at the item column. DoTheOrderFile calls this
    ''' at each order boundary and at end of file. The result is True only if an item line was
    ''' reached.
    ''' </summary>
    Private Function WriteRecs(Optional ByVal pOutReason As String = "") As Boolean
        Dim Ss, xSs As String
        Dim k As Int32 = 0
        Dim k0, k1, dm, k2, k3 As Int32
        Dim AR() As String = Nothing
        Dim RecFldAR() As String = Nothing
        Dim ETTCnt As Int32 = 0
        Static ETFirstCnt As Int16 = 0
        Dim ET2 As String = ""
        Ss = ""
        k = 0
        Dim ATxtFirst() As String = Nothing
        Dim ATxtFirstNdx As Int32 = 0
        Dim ET2First As String = ""
        Dim ETTx As String = ""
        Static ET_RecNodeVal As String = ""

        ' Extra-column header names joined with "|". Further down, the "|" become tabs so that
        ' each name is its own header cell.
        ET2First = Join(ExtraTagHdrAR, "|")
        ET2 = ""

        On Error GoTo PrjErr
        ' With ExtraTag set but no extra data parsed, nothing is written for this order and the
        ' result stays False.
        If ExtraTag <> "" Then
            If ExtraTagDataAR Is Nothing Then
                pOutReason = "Write Recs ET but Data AR is nothing "
                GoTo Plh
            End If
        End If
        ' ItemsCnt is -1 when the order had no item element, so the loop does not run and the
        ' order produces no line.
        For k = 0 To ItemsCnt
            ReDim ATxtFirst(UBound(ItemsRecAR))
            ReDim RecFldAR(UBound(RecAR))
            For k0 = 0 To UBound(ItemsRecAR)
                'copy all old vals in
                ATxtFirst(k0) = ItemsRecAR(k0, k)
            Next
            k0 = UBound(ItemsRecAR)

            'First save old vals for next time
            For k0 = 0 To UBound(ItemsRecAR)
                dm = UBound(RecFldAR)
                dm = UBound(RecAR)
                RecFldAR(k0) = RecAR(k0)
                If ItemsRecAR(k0, k) IsNot Nothing Then
                    xSs = ItemsRecAR(k0, k)
                    XMLSoap2TDTNP.Ss = RecFldAR(k0)

                    RecFldAR(k0) = ItemsRecAR(k0, k)
                End If
            Next
            'Now add the item specific stuff into recar
            sAR2 = Split(Join(RecAR, Tab) & Join(RecFldAR, Tab), Tab)
            If ExtraTag <> "" Then
                k2 = k2
            End If
            ' The header row is TagLastPerFileAR with the slot at ThePtr replaced by a fixed
            ' end-of-header marker. sAR refers to the same array, so the marker is written into
            ' TagLastPerFileAR itself. A leading NameSep is dropped.
            If Not HdrWrittenBol Then
                sAR4 = TagLastPerFileAR
                sAR3 = TagsFnAR
                sAR2 = TagFNPerFileAR
                sAR = TagFNLastPerFileAR
                sAR = TagLastPerFileAR
                Ss = sAR(ThePtr)
                sAR(ThePtr) = "LorveTorEndHdr"
                Ss = Join(sAR, Tab)
                If Left(Ss, 1) = NameSep Then
                    Ss = Mid(Ss, 2)
                End If
                Instance1Done = True
                If ExtraTag <> "" Then
                    AR = Split(Ss, Tab)
                    ETTCnt = UBound(AR)
                    ET2 = ""
                    AR = Split(Ss, Tab)
                    ETTCnt = UBound(AR)
                    ' ETFirstCnt is Static, so the search for the item column happens only once
                    ' per run. Example: header names "A!|B!" with
                    ' ExtraTagSets 2 give "A!|B!\tA!|B!\t", which becomes the cells A!, B!, A!, B!
                    ' once "|" is replaced by tabs.
                    For k2 = 1 To ExtraTagSets
                        ET2 = ET2 & ET2First & Tab
                    Next
                    If ETFirstCnt = 0 Then

                        ' The item column is the first header name ending in "|" followed by
                        ' ItemsTag. The extra cells are inserted in front of it.
                        For k1 = 0 To UBound(AR)
                            If AR(k1).EndsWith("|" & ItemsTag) Then
                                ETFirstCnt = k1
                                Exit For
                            End If
                        Next
                        k1 = k1
                    End If

                    ET2First = Replace(ET2, "|", Tab)

                    Ss = DoETAdds(ET2First, AR, ETTCnt, sAR, ETFirstCnt)
                    If Ss = "" Then
                        k1 = k1
                    End If
                End If

                ' File number 2 is the output opened by Main.
                PrintLine(2, Ss)

                HdrWrittenBol = True
            End If
            Ss = Join(RecFldAR, Tab)
            ' Builds ExtraTagSets × ExtraTagTags cells, each followed by a tab, from
            ' ExtraTagDataAR(tag, set). Only indexes strictly below each upper bound are read; any
            ' other position gives an empty cell.
            If ExtraTag <> "" Then
                AR = Split(Ss, Tab)
                ETTCnt = UBound(AR)
                Dim ETDataCnt As Int64
                ETDataCnt = UBound(ExtraTagDataAR, 2)
                ET2 = ""
                Dim k4, k5 As Int16
                Dim m1, m2 As Int16
                m1 = UBound(ExtraTagDataAR, 1)
                m2 = UBound(ExtraTagDataAR, 2)
                For k4 = 0 To ExtraTagSets - 1
                    For k5 = 0 To ExtraTagTags - 1
                        If k5 >= m1 Or k4 >= m2 Then
                            S2 = ""
                        Else
                            S2 = ExtraTagDataAR(k5, k4)
                        End If
                        ET2 = ET2 & S2 & Tab
                    Next
                Next
                k1 = k1
                ' If no item column was found, the line is written without extra cells and the
                ' reason is logged.
                If ETFirstCnt <= 0 Then
                    pOutReason = "Write Recs Extra Tags Item Ptr not found " & ETFirstCnt
                    FnDebug(pOutReason)
                Else
                    Ss = DoETAdds(ET2, AR, ETTCnt, sAR, ETFirstCnt)
                    sAR = Split(Ss, Tab)
                    ' The spliced line replaces RecFldAR, so the join below writes it.
                    RecFldAR = sAR

                    If Ss = "" Then
                        k1 = k1
                    End If

                End If
            End If

            HdrWrittenBol = True
            Ss = Join(RecFldAR, Tab)
            If Replace(Ss, Tab, "") <> "" Then
                If 1 = 1 Or Ss <> ET_RecNodeVal Then
                    k0 = InStr(Ss, vbLf)
                    If k0 > 0 Then
                        k0 = k0
                    End If
                    ' And binds tighter than Or. A line is therefore skipped only when MyTesting
                    ' is off, OrderCnt is 1, and either prefix-free mode is on or SavePrefix is
                    ' "q0"; every other line is printed.
                    If MyTesting Or OrderCnt <> 1 Or Not DontUsePrefixBol And SavePrefix <> "q0" Or DontUsePrefixBol And TemplateName <> "" And OrderCnt <> 1 Then
                        PrintLine(2, Ss)
                    End If
                Else
                    FnDebug("Dup RecNodeVal " & NL & Ss)
                End If
            End If
            ' Set for each line, so the function reports True as soon as any item line has been
            ' processed.
            WriteRecs = True
            ET_RecNodeVal = Ss
        Next
Plh:
        FnDebug("Write Recs " & WriteRecs & SP & pOutReason)
        Exit Function

' Any error here writes status 16 and ends the run.
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Write Recs Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Inserts the extra-cell block as one element in front of column ETItemPtr, shifting that
    ''' column and all later ones right by one, and returns the tab-joined result. pSar receives the
    ''' new array, and the caller's block string is emptied. Example: columns a, b, c, d with
    ''' ETItemPtr 2 and the block "x\ty\t" give a, b, x, y, an empty cell, c, d. The empty cell
    ''' comes from the block's trailing tab plus the join tab. An empty block returns the columns
    ''' as they are.
    ''' </summary>
    Private Function DoETAdds(ByRef myExtraTagData2Add As String, ByRef myETSar() As String, ByRef myETSarcnt As Int32, ByRef pSar() As String, ByRef ETItemPtr As Int32, Optional ByVal pOutReason As String = "") As String
        Dim k, k0, k1, k2, k3 As Int32
        Dim Ss As String = ""
        Dim ItemOffset As Int32 = 0
        Dim S3 As String = ""
        Dim ET3, ET2, ET1 As String
        Dim ET3_NRV As String = ""
        Dim ET2_NRV As String = ""
        ET1 = "" 'not used
        ET2 = "" 'have
        ET3 = "" 'To add
        DoETAdds = ""
        On Error GoTo PrjErr
        If myExtraTagData2Add <> "" Then
            ' Sized using the header count, so the shifted columns fit. Slots left unfilled join
            ' as empty cells at the end of the line.
            ReDim pSar(myETSarcnt + UBound(ExtraTagHdrAR))
            For k = 0 To UBound(myETSar)
                If k < ETItemPtr Then
                    ItemOffset = k
                ElseIf k > ETItemPtr Then
                    k1 = k1
                    ItemOffset = k + 1
                ElseIf k = ETItemPtr Then
                    ItemOffset = k + 1
                    If myExtraTagData2Add <> "" Then
                        pSar(k) = myExtraTagData2Add
                        myExtraTagData2Add = ""
                    Else
                        k1 = k1
                        pOutReason = "ET no add dta "
                        FnDebug("Do ET Adds " & pOutReason)
                        GoTo Plh
                    End If
                End If
                pSar(ItemOffset) = myETSar(k)
            Next
            Ss = Join(pSar, Tab)
            k1 = k1
        Else
            Ss = Join(myETSar, Tab)
        End If
        DoETAdds = Ss
Plh:
        Exit Function

' Any error here writes status 16 and ends the run.
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do ET Adds Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg)
        CloseEnd()
        Exit Function
    End Function

    ''' <summary>
    ''' Reads XR node by node. Along the way it keeps the tag-path stack, decides where orders and
    ''' items begin, moves ThePtr onto known columns, and hands each node to DoStuff and each
    ''' element with attributes to DoTheAttributes. WriteRecs runs at each order boundary and once
    ''' at the end. The result is True after a full pass; an error caught by PrjErr leaves the
    ''' default False.
    ''' </summary>
    Private Function DoTheOrderFile() As Boolean
        Dim XRStr, XR2Str, XRDocStr As String
        Dim s, Ss As String
        Dim k, k0, k1 As Int32
        Dim Bo, Bo2 As Boolean
        Dim xTag As String
        Dim LastTagFN As String
        Dim CDataStr As String = ""
        On Error GoTo PrjErr
        ' Per-file reset. The column arrays start with 201 slots and grow in DoStuff, and ItemsCnt
        ' -1 means no item yet. OrderCnt, SavePrefix, FirstPref, StartPtr and HdrWrittenBol are
        ' not reset here.
        InItemsBol = False
        ThePtr = 0
        iET = 0
        InstanceId = "q"
        Instance1Done = False
        DoBumpBol = False

        ReDim TagFNLastPerFileAR(200)
        ReDim TagLastPerFileAR(200)
        ReDim RecAR(200)
        ItemRecPtr = 0

        iNodeCnt = 0
        ItemsCnt = -1
        ReDim ItemsRecAR(200, 10)
        Dim DoHdrNameChkBol As Boolean = False
        ReDim TagsCurrPerFileAR(200)
        ReDim PtrsPerFileAR(200)
        ReDim TagFNPerFileAR(200)
        TagsCurrPerFileNdx = 0
        ThisTagNdx = -333
        InElementBol = False
        iNodeCnt = 0
        ' With no StartTag, every node is processed. Otherwise nodes are skipped until one named
        ' StartTag (in any case) appears, and the loop stops at that element's end.
        Dim StartTagFnd As Boolean = (StartTag = "")
        While XR.Read()
            If iNodeCnt >= 51 Then
                k0 = k0
            End If
            If StartTagFnd = False Then
                If UCase(XR.Name) = UCase(StartTag) Then
                    StartTagFnd = True
                Else
                    GoTo NextNode
                End If
            End If

            If InStr(XR.Value, "4048034") > 0 Then
                k0 = k0
            End If
            XRLast = XR
            iNodeCnt = iNodeCnt + 1
            ThisPrefix = XR.Prefix

            ' Order detection, with And binding tighter than Or. In prefix mode, a node whose
            ' prefix begins with OrderPrefix belongs to an order, and a prefix different from
            ' SavePrefix starts a new one, such as q0 followed by q1. In prefix-free mode, each
            ' non-end node named OrderNodeName starts one.
            If Not DontUsePrefixBol And ThisPrefix <> "" And Left(ThisPrefix, Len(OrderPrefix)) = OrderPrefix Or DontUsePrefixBol And XR.Name = OrderNodeName And XR.NodeType <> XmlNodeType.EndElement Then
                MyPref = ThisPrefix
                If FirstPref = "" And MyPref <> "" Then
                    FirstPref = MyPref
                End If
                If Not DontUsePrefixBol And ThisPrefix <> SavePrefix Or DontUsePrefixBol And XR.Name = OrderNodeName Then
                    OrderCnt = OrderCnt + 1
                    If OrderCnt = 2 Then
                        k0 = k0
                    End If
                End If
            End If

            xTag = XR.Name
            If xTag = "BillingInfo" Then
                k0 = k0
            End If
            If Right(xTag, Len(ItemsTag)) = ItemsTag And XR.NodeType <> XmlNodeType.EndElement Then
                k0 = k0
            End If
            Dim CC As VariantType = XR.NodeType
            Dim Xr3Name As String = ""
            Dim Xr2Name As String = ""
            Dim Xr4Name As String = ""

            ' A new item starts at any non-end node whose local name ends with ItemsTag. From the
            ' second item on, ThePtr rewinds to ItemRecPtr and RecAR is cleared from there: if the
            ' first item filled columns 40 to 45, the second writes 40 to 45 again. For the first
            ' item, ItemRecPtr is still 0 at this point because it is set further down for the
            ' same node.
            If Right(XR.LocalName, Len(ItemsTag)) = ItemsTag And XR.NodeType <> XmlNodeType.EndElement Then
                ItemsCnt = ItemsCnt + 1
                If ItemsEndPtrNotUSed = 0 Then
                    If ThePtr <> 0 Then
                        ItemsEndPtrNotUSed = ThePtr
                    End If
                End If
                If ItemRecPtr <> 0 Then

                    ThePtr = ItemRecPtr
                    For k0 = ThePtr To UBound(RecAR) - 1
                        RecAR(k0) = ""
                    Next
                    k0 = k0
                Else
                    k0 = k0
                End If
            End If

            If ThisPrefix = "q20" Then
                k0 = k0
            End If
            If XR.Name = "AdminNotes" Then
                k0 = k0
            End If

            If XR.Name = "Archived" And OrderCnt = 2 Then
                k0 = k0
            End If
            ' Order boundary. The previous order's lines are written, then RecAR and ItemsRecAR
            ' are re-created empty at the same size. In prefix mode SavePrefix must
            ' also be an order prefix, so moving from a non-order prefix into the first order
            ' flushes nothing. In prefix-free mode, both start and end nodes named OrderNodeName
            ' trigger the flush. ThePtr then goes back to StartPtr once that is known.
            If SavePrefix <> "" Or DontUsePrefixBol Then
                If Not DontUsePrefixBol And ThisPrefix <> SavePrefix And Not ThisPrefix = "" And Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix Or DontUsePrefixBol And XR.Name = OrderNodeName Then
                    WriteRecs() 'all fields up to new order
                    ReDim RecAR(UBound(RecAR))
                    ReDim ItemsRecAR(UBound(ItemsRecAR, 1), UBound(ItemsRecAR, 2))
                    ItemsCnt = -1
                    If StartPtr > 0 Then
                        ThePtr = StartPtr
                    End If
                ElseIf Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix And xTag <> "" And InItemsBol And XR.NodeType <> System.Xml.XmlNodeType.EndElement Then
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    Xr4Name = Join(sAR3, "|")
                    Xr3Name = XR.LocalName
                    For k0 = 0 To UBound(TagFNPerFileAR)
                        If TagFNPerFileAR(k0) = "" Then
                            Exit For
                        End If
                        Xr2Name = TagFNPerFileAR(k0)
                        If Xr4Name = Xr2Name And Right(Xr3Name, Len(ItemsTag)) = ItemsTag Then
                            Exit For
                        End If
                    Next
                End If
            End If
            ' SavePrefix only follows prefixed nodes, so unprefixed children inside an order do
            ' not look like an order change.
            If ThisPrefix <> "" Then
                SavePrefix = ThisPrefix
            End If
            If XR.HasAttributes Then
                k0 = k0
            End If
            If XR.NodeType <> XmlNodeType.Attribute And AttrNmCnt > 0 Then
                AttrNmCnt = 0
            End If
            ' Finishes the pop for a self-closing element seen on the previous node. At depth 0
            ' the slot is only cleared.
            If PseudoEndTagBol Then
                If TagsCurrPerFileNdx = 0 Then
                    k0 = k0
                Else
                    TagsCurrPerFileNdx = TagsCurrPerFileNdx - 1
                End If
                TagsCurrPerFileAR(TagsCurrPerFileNdx) = ""
            End If
            PseudoEndTagBol = False
            xTag = UCase(XR.Name)
            If xTag = "WEIGHT" Then
                k0 = k0
            End If
            ' Entering an element named exactly ItemsTag, in any case, turns on item mode. The
            ' first time this happens in a file, the column is remembered as ItemRecPtr.
            If xTag = UCase(ItemsTag) And XR.NodeType = XmlNodeType.Element Then
                If Not InItemsBol And ItemRecPtr = 0 Then
                    ItemRecPtr = ThePtr
                End If
                InItemsBol = True
            End If

            If TagLast <> "" Then
                HdrLast = TagLast
            End If

            'MyTesting Only
            If XR.Name = "OrderNumber" Then
                k0 = k0
            End If
            If XR.Name = "Product" Then
                k1 = k1
            End If
            If XR.Name = "SKU" Then
                k1 = k1
            End If
            If MyTesting Then
                If UBound(RecAR) > 163 Then
                    If RecAR(162) = "" Or RecAR(163) = "" Then
                        k0 = k0
                    End If
                End If
            End If

            Select Case XR.NodeType
                ' When TagLast reads xmlns:name and name is not Soap, name becomes MyPref and
                ' TagLast keeps only "xmlns".
                Case XmlNodeType.Attribute
                    'INFO: This is an Attribute.
                    AttrNmCnt = AttrNmCnt + 1
                    sAR = Split(TagLast, ":")
                    k1 = UBound(sAR)
                    If k1 > 0 Then
                        If sAR(0) = XMLNS And sAR(1) <> Soap Then
                            MyPref = sAR(1)
                            TagLast = sAR(0)
                        End If
                    End If

                Case XmlNodeType.Element

                    InElementBol = True

                    'INFO: This is an element.
                    TagLast = XR.Name
                    RecNodeVal = ""
                    If InItemsBol Then
                        k1 = k1
                    End If
                    If InStr(XR.Name, ItemsTag) > 0 Then
                        k1 = k1
                    End If
                    Ss = TagLast
                    NoOfAttribs = 0
                    Bo = XR.HasAttributes
                    TagLast = Ss
                    ' Drops the "prefix:" part when the prefix is MyPref; for example,
                    ' "q0:OrderNumber" becomes "OrderNumber" through Mid from position 4.
                    If ThisPrefix <> "" And ThisPrefix = MyPref Then
                        TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
                    End If

                    ' The element is pushed onto the path stack, and the depth is recorded for the
                    ' current column. Both arrays grow by 10 when full.
                    If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap Then
                        If TagsCurrPerFileNdx > UBound(TagsCurrPerFileAR) Then
                            ReDim Preserve TagsCurrPerFileAR(TagsCurrPerFileNdx + 10)
                        End If
                        If ThePtr > UBound(PtrsPerFileAR) Then
                            ReDim Preserve PtrsPerFileAR(ThePtr + 10)
                        End If
                        PtrsPerFileAR(ThePtr) = TagsCurrPerFileNdx
                        If MyTesting Then
                            If InStr(TagLast, "SKU") > 0 Then
                                k1 = k1
                            End If
                        End If
                        TagsCurrPerFileAR(TagsCurrPerFileNdx) = TagLast
                        TagsCurrPerFileNdx = TagsCurrPerFileNdx + 1
                    End If
                    ThisTagNdx = -355
                    ' Ss is the whole open path joined with a literal "|", including the element
                    ' just pushed, for example "Order|BillingInfo|City".
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    Ss = Join(WorkNnsAllPerFileAR, "|")
                    If Ss <> "" Then
                        k1 = k1
                    End If

                    If XR.Name = "SizesText" Then
                        k0 = k0
                    End If
                    If InStr(Ss, UCase(ItemsTag)) > 0 Or InStr(Ss, UCase("OrderLineItemItem")) > 0 Then
                        k0 = k0
                    End If
                    If MyTesting Then
                        If InStr(Ss, "BillingInfo") > 0 Then
                            k1 = k1
                        End If

                    End If
                    k = 0
                    If OrderCnt = 2 Then
                        k0 = k0
                    End If
                    ' Looks the path up among the attribute-derived column names. On a match,
                    ' other than for ItemsTag itself, ThisTagNdx records it and ThePtr moves
                    ' forward to it, never backward. From the second order on, a path containing
                    ' any exclusion entry does not move ThePtr.
                    For k0 = 0 To UBound(TagFNLastPerFileAR)
                        Xr2Name = TagFNLastPerFileAR(k0)
                        If Xr2Name = "" Then
                            Exit For
                        End If
                        If MyTesting Then
                            If InStr(UCase(Ss), UCase(ItemsTag)) > 0 Then
                                k1 = k1
                            End If

                        End If
                        If Ss <> "" Then
                            k1 = k1
                        End If
                        If Ss = Xr2Name Then
                            If TagLast = ItemsTag Then
                                k1 = k1
                            Else
                                If MyTesting And OrderCnt = 2 Then
                                    If InStr(UCase(TagLast), "TITLE") > 0 Then
                                        k1 = k1
                                    End If
                                End If
                                Bo2 = True
                                If OrderCnt > 1 Then
                                    If DontUseTheseTagsForLookup <> "" Then
                                        For k1 = 0 To UBound(DontUseTheseTagsForLookupAR)
                                            If InStr(Ss, DontUseTheseTagsForLookupAR(k1)) > 0 Then
                                                Bo2 = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If

                                ThisTagNdx = k0
                                If Bo2 And k0 > ThePtr Then
                                    k1 = k1
                                    k1 = k0
                                    ThePtr = k0
                                End If

                            End If
                        End If
                    Next
                    If OrderCnt = 0 Then
                        k1 = k1
                    ElseIf OrderCnt = 1 Then
                        k1 = k1
                    End If

                    ' From the second order on, the first exact match among the template's column
                    ' names sets ThePtr to that column, backward or forward, unless the path
                    ' contains an exclusion entry. A match whose element is ItemsTag itself stops
                    ' the search without moving ThePtr.
                    If OrderCnt > 1 Then
                        For k0 = 0 To UBound(TagsFnAR)
                            Xr2Name = TagsFnAR(k0)
                            If Xr2Name = "" Then
                                Exit For
                            End If
                            If MyTesting Then
                                If InStr(UCase(Ss), UCase(ItemsTag)) > 0 Then
                                    k1 = k1
                                End If

                            End If
                            If Ss = Xr2Name And TagLast = ItemsTag Then
                                Exit For
                            End If
                            If Ss = Xr2Name Then
                                If MyTesting And OrderCnt = 2 Then
                                    If InStr(UCase(TagLast), "TITLE") > 0 Then
                                        k1 = k1
                                    End If
                                End If
                                Bo2 = True
                                If DontUseTheseTagsForLookup <> "" Then
                                    For k1 = 0 To UBound(DontUseTheseTagsForLookupAR)
                                        If InStr(Ss, DontUseTheseTagsForLookupAR(k1)) > 0 Then
                                            Bo2 = False
                                            Exit For
                                        End If
                                    Next
                                End If
                                ThisTagNdx = k0
                                If Bo2 Then
                                    k1 = k1
                                    k1 = k0
                                    If XR.Name = "LineItemList" Then
                                        k1 = k1
                                    End If
                                    ThePtr = k0
                                    Exit For
                                Else
                                    Exit For
                                End If
                            End If
                        Next

                        k1 = k1
                    End If

                    ' With no match (ThisTagNdx still negative, or a match at column 0), the path
                    ' is stored in TagFNPerFileAR at k0, which is wherever the last lookup loop
                    ' stopped. Blank slots up to that index get generated "BlankAAA_" names.
                    If ThisTagNdx <= 0 Then
                        If k0 > UBound(TagFNPerFileAR) Then
                            ReDim Preserve TagFNPerFileAR(k0 + 100)
                        End If

                        XRStr = Join(WorkNnsAllPerFileAR, "|")
                        TagFNPerFileAR(k0) = XRStr
                        If TagFNPerFileAR(k0) = "" Then
                            TagFNPerFileAR(k0) = "BlankAAA_" & k0
                        End If
                        For k1 = 0 To k0 - 1
                            If TagFNPerFileAR(k1) = "" Then
                                TagFNPerFileAR(k1) = "BlankAAA_" & k1
                            End If
                        Next
                        LastTagFN = TagFNPerFileAR(k0)
                        ThisTagNdx = k0 + 1 'Assume its the next one to use
                    End If
                    If FirstTag = "" Then
                        FirstTag = XR.Name
                    End If
                    ' Every start element sets DoBumpBol, so DoStuff always gives it a column,
                    ' empty for a container element. A following text node then writes into that
                    ' same column.
                    If XR.HasValue Then
                        RecNodeVal = XR.Value
                        DoBumpBol = True
                    ElseIf XR.IsEmptyElement Then
                        'INFO: Generate EndElement for Empty Elements.
                        DoBumpBol = True

                        PseudoEndTagBol = True
                    Else
                        DoBumpBol = True
                    End If

                ' An end element pops the path stack unless the node is named Soap. Leaving any
                ' element whose name contains ItemsTag, in any case, ends item mode.
                Case XmlNodeType.EndElement
                    xTag = XR.Name

                    If XR.Name = "SizesText" Then
                        k0 = k0
                    End If

                    If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap Then
                        TagsCurrPerFileNdx = TagsCurrPerFileNdx - 1
                        TagsCurrPerFileAR(TagsCurrPerFileNdx) = ""

                        If InStr(UCase(XR.Name), UCase(ItemsTag)) > 0 Then
                            InItemsBol = False
                        End If
                    End If

                    InElementBol = False

                ' Text carries the value for the column its element already opened, and DoStuff
                ' writes it back into that slot.
                Case XmlNodeType.Text
                    RecNodeVal = XR.Value
                    InElementBol = False

                    DoBumpBol = True
                    k1 = k1
                ' CDATA, processing-instruction and comment values set RecNodeVal but not
                ' DoBumpBol, so DoStuff does not give them a column of their own.
                Case XmlNodeType.CDATA
                    RecNodeVal = XR.Value

                Case XmlNodeType.ProcessingInstruction
                    TagLast = XR.Name
                    RecNodeVal = XR.Value

                Case XmlNodeType.Comment
                    RecNodeVal = XR.Value

                Case XmlNodeType.XmlDeclaration
                    k1 = k1

                Case XmlNodeType.Document
                    k1 = k1

                Case XmlNodeType.DocumentType
                    TagLast = XR.Name
                    RecNodeVal = XR.Value

                Case XmlNodeType.EntityReference
                    TagLast = XR.Name
                Case Else
            End Select

            If ThePtr < DebLastTagPtr Then
                k0 = k0
            End If

            ' Every node reaches DoStuff, which writes only when DoBumpBol is set.
            If Not DoStuff() Then
                k1 = k1
            End If

            DebLastTagPtr = ThePtr
            NoOfAttribs = 0
            ' Attribute values are handled right after the element's own column, so they take the
            ' next columns. DoTheAttributes returns the reader to the element before the next
            ' Read.
            If XR.HasAttributes And XR.NodeType = XmlNodeType.Element Then
                If OrderCnt > 0 And XR.Name = "LineItemList" Then
                    k1 = k1
                End If

                If Not DoTheAttributes() Then
                    k1 = k1
                End If
                If Right(XR.LocalName, Len(ItemsTag)) = ItemsTag And XR.NodeType <> XmlNodeType.EndElement Then
                    If ThePtr <> 0 Then
                        ItemsEndPtrNotUSed = ThePtr
                    End If
                End If
            End If
            ' The end of the StartTag element ends the pass, so anything after it is ignored.
            If StartTag <> "" And UCase(XR.Name) = UCase(StartTag) And XR.NodeType = XmlNodeType.EndElement Then
                Exit While
            End If
NextNode:
            ' StartPtr is fixed once, at the first node named OrderNodeName, as ThePtr - 1. For an
            ' order node without attributes, that is the element's own column after DoStuff's
            ' advance. It is never reset.
            If StartPtr = 0 And XR.Name = OrderNodeName Then
                StartPtr = ThePtr - 1
            End If
            If XR.Name <> "" Then
                TheLastName = XR.Name
            End If
            CDataStr = XR.ToString

        End While
        ' For a document without prefixed nodes whose header is still unwritten, ThePtr goes back
        ' to 0 before the final WriteRecs.
        If SavePrefix = "" Then
            If Not Instance1Done Then
                If Not HdrWrittenBol Then
                    If Left(xTag, 1) = NameSep Then
                        xTag = Mid(xTag, 2)
                    End If
                    Instance1Done = True
                End If
                ThePtr = 0
            End If
        End If
        ' Flushes the last order, which has no following boundary to trigger it.
        WriteRecs()
        Return True

' Errors go into ErrAR and set AnyErrors, so Main reports them after all files. A parse error (Err
' 5 whose text contains "occurred while parsing") asks the user: Yes retries the failing
' statement, No writes status 16 and ends the run. Other errors fall out with a False result.
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Err=" & Ern & SP & Erd
        FnDebug("ErrX " & Msg)
        ErrAR(UBound(ErrAR)) = Msg

        ReDim Preserve ErrAR(UBound(ErrAR) + 1)
        AnyErrors = True
        If MyTesting Then
            Stop
            Resume
        End If
        If Ern = 5 And InStr(Erd, "occurred while parsing") > 0 Then
            Msg = "Problem with file " & NL & TheFFn & NL & "some orders may be missing " & NL & NL & Msg
            FnDebug(Msg)
            retB = MsgBox(Msg & vbCrLf & "Attempt to Continue?", MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
            StatusWrite("16," & Msg)
            CloseEnd()
        End If
    End Function

    ''' <summary>
    ''' Turns each attribute of the current element into a column of its own, passing the value
    ''' through DoStuff like a text value. For first-order nodes it also records the column's full
    ''' name, path plus attribute name, in TagFNLastPerFileAR. Does nothing when DoAttribs is off.
    ''' It ends with NoOfAttribs holding the attribute count, so a following text node can find its
    ''' element's column.
    ''' </summary>
    Private Function DoTheAttributes(Optional ByVal pBackToContent As Boolean = True) As Boolean
        Dim Sx, Sc, St As String
        Dim k, k2, k1, k3 As Int32
        Dim xt As XmlNodeType
        Dim xc As Int16 = 0

        Dim AttrCount As UInt16

        Dim Sx2 As String = ""
        NoOfAttribs = 0

        If Not DoAttribs Then
            Return True
        End If

        On Error GoTo PrjErr


        Sx = XR.Name
        Sx2 = XR.Name
        TagLast = XR.Name
        xt = XR.NodeType
        xc = xt
        ' If the first order node has attributes, StartPtr is taken here as the column after the
        ' element's own.
        If StartPtr = 0 And XR.Name = OrderNodeName Then
            StartPtr = ThePtr
        End If

        If ThisPrefix <> "" And ThisPrefix = MyPref Then
            TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
        End If
        If InStr(TagLast, "OrderLineItemItem") > 0 Then
            xc = xc
        End If
        ' The loop walks the attributes with MoveToFirstAttribute and MoveToNextAttribute, reading
        ' XR.Name and XR.Value on each one.
        XR.MoveToFirstAttribute()
        AttrCount = XR.AttributeCount
        ' k3 saves the stack depth so the attribute names pushed below can be removed afterwards.
        k3 = TagsCurrPerFileNdx
        For k = 0 To AttrCount - 1
            Sx = XR.Name
            'These are tagnames then the attrvalue is in xr.value
            RecNodeVal = XR.Value
            RecNodeVal = Replace(RecNodeVal, vbLf, "")
            RecNodeVal = Replace(RecNodeVal, vbCr, "")
            RecNodeVal = Replace(RecNodeVal, vbTab, "")
            If Sx = "UnitOfMeasure" Then
                k = k
            End If
            If MyTesting Then
                If InStr(RecNodeVal, "12.8") > 0 Then
                    k = k
                End If
            End If
            TagLast = XR.Name
            ' An xmlns:name attribute sets MyPref to name unless name is Soap.
            sAR3 = Split(TagLast, ":")
            i3 = UBound(sAR3)
            If i3 > 0 Then
                If sAR3(0) = XMLNS Then
                    If XR.LocalName <> Soap Then
                        MyPref = XR.LocalName

                    End If
                    If ThisPrefix <> "" And ThisPrefix = MyPref Then
                        k = k
                    End If

                End If

            End If
            ' The column path is the current stack joined with NameSep, without a leading
            ' separator.
            sAR3 = TagsCurrPerFileAR
            ReDim Preserve sAR3(TagsCurrPerFileNdx - 1)
            s = Join(sAR3, NameSep)
            If Left(s, 1) = NameSep Then
                s = Mid(s, 2)
            End If


            ' Names are recorded only for the first order's prefix or an unprefixed element in
            ' prefix mode, and, in prefix-free mode, for attributes not named OrderNodeName, since
            ' XR now sits on the attribute. Each recorded name stays pushed for the rest of the
            ' loop, so a second attribute's path includes the first attribute's name.
            If Not DontUsePrefixBol And ThisPrefix <> FirstPref And Not ThisPrefix = "" Or DontUsePrefixBol And XR.Name = OrderNodeName Then
                k = k
            Else
                Ss = ""
                If s <> "" Then
                    Ss = NameSep
                End If
                If TagLast = "UnitPrice" Then
                    k = k
                End If
                TagFNLastPerFileAR(ThePtr) = s & Ss & TagLast
                TagsCurrPerFileAR(TagsCurrPerFileNdx) = TagLast
                TagsCurrPerFileNdx = TagsCurrPerFileNdx + 1
                If ThePtr > UBound(PtrsPerFileAR) Then
                    ReDim Preserve PtrsPerFileAR(ThePtr + 10)
                End If
                PtrsPerFileAR(ThePtr) = TagsCurrPerFileNdx

                If Left(TagFNLastPerFileAR(ThePtr), 1) = NameSep Then
                    TagFNLastPerFileAR(ThePtr) = Mid(TagFNLastPerFileAR(ThePtr), 2)
                End If
            End If
            If TagFNLastPerFileAR(ThePtr) = "" Then
                TagFNLastPerFileAR(ThePtr) = "BlankAAA__" & ThePtr
            End If

            If RecNodeVal = "3061" Then
                k = k
            End If
            ' Inside an item, the value is also stored directly in the item's cell at ThePtr.
            If InItemsBol Then
                ItemsRecAR(ThePtr, ItemsCnt) = RecNodeVal
            End If
            If RecNodeVal = "" Then
                k1 = k1
                k1 = k1
            End If
            DoBumpBol = True
            If Sx = "LineItemId" Then
                k1 = k1
            End If
            If RecNodeVal = "3061" Then
                k1 = k1
            End If
            Ss = RecNodeVal
            ' DoStuff writes the value at ThePtr and advances it by one, because an attribute node
            ' is not text and NoOfAttribs is 0 at this point.
            If Not DoStuff() Then
                k1 = k1
            End If


            XR.MoveToNextAttribute()
        Next
        RecNodeVal = ""

        'Remove attributes from tagcols
        For k = k3 To TagsCurrPerFileNdx
            TagsCurrPerFileAR(k) = ""
        Next
        If TagsCurrPerFileNdx <> k3 Then
            k1 = k1
        End If
        ' The slots that held attribute names are cleared and the depth saved in k3 is restored,
        ' so attribute names never stay on the stack past the element.
        TagsCurrPerFileNdx = k3

        ' MoveToContent moves the reader from an attribute back to the element that owns it, so
        ' the next Read continues with the element's content.
        If pBackToContent Then
            XR.MoveToContent()
        Else
            k1 = k1
        End If
        ' A following text node subtracts this count in DoStuff to reach its element's own column.
        NoOfAttribs = AttrCount
        Return True

PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do The Attributes Err=" & Ern & SP & Erd & SP & WhereAt
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg)
        End
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the pending value into RecAR and, once an item has started, into ItemsRecAR, then
    ''' advances ThePtr. For first-order nodes it also records the column's header name. It acts
    ''' only when DoBumpBol is set, and it clears that flag.
    ''' </summary>
    Private Function DoStuff() As Boolean
        Dim k, k0, k1, k2, k3 As Int32
        Dim Tag, Pref, FPref As String
        Dim IsNotLoc2 As Boolean
        Dim Bo As Boolean
        Dim Xr1Name, xRx1, Sc As String
        Dim RecNdx As Int16
        On Error GoTo PrjErr

        If MyTesting Then
            If InStr(RecNodeVal, "12.8") > 0 Then
                k1 = k1
            End If
        End If
        k = UBound(TagFNLastPerFileAR)
        ' When ThePtr reaches the end, the column arrays grow to 20 past it. ItemsRecAR is copied
        ' by hand because ReDim Preserve can change only the last dimension.
        If ThePtr >= UBound(TagFNLastPerFileAR) Then
            ReDim Preserve TagFNLastPerFileAR(ThePtr + 20)
            ReDim Preserve RecAR(ThePtr + 20)
            ReDim Preserve TagLastPerFileAR(ThePtr + 20)
            Dim Oldar(,) As String = ItemsRecAR
            ReDim ItemsRecAR(UBound(ItemsRecAR) + 20, UBound(ItemsRecAR, 2))
            For k0 = 0 To UBound(Oldar)
                For k1 = 0 To UBound(Oldar, 2)
                    ItemsRecAR(k0, k1) = Oldar(k0, k1)
                Next
            Next
        End If
        If MyTesting Then
            k1 = InStr(RecNodeVal, "3061")
            If k1 > 0 Then
                k1 = k1
            End If
        End If
        ' CR, LF and tab are removed because the output is tab-delimited with one line per item.
        RecNodeVal = Replace(RecNodeVal, vbLf, "")
        RecNodeVal = Replace(RecNodeVal, vbCr, "")
        RecNodeVal = Replace(RecNodeVal, vbTab, "")

        hSar = Split(TagLast, ":")
        iHdr = UBound(hSar)

        ' Drops a "prefix:" from the tag name when the node's prefix is MyPref.
        If iHdr <> 0 And ThisPrefix = MyPref And MyPref <> "" Then
            TagLast = hSar(1)
        End If

        sAR = Split(RecNodeVal, ":")

        iRec = UBound(sAR)
        ' A value that starts with the node's prefix keeps only the part after its first colon, so
        ' "q0:Active" becomes "Active".
        If iRec <> 0 And Left(RecNodeVal, Len(ThisPrefix)) = ThisPrefix And ThisPrefix <> "" Then
            RecNodeVal = sAR(1)
        End If
        If TagFNLastPerFileAR(ThePtr) = "" Then
            WorkNnsAllPerFileAR = TagsCurrPerFileAR
            ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
            Xr1Name = Join(WorkNnsAllPerFileAR, NameSep)
            k1 = k1
        Else
            k1 = k1
        End If
        If DoBumpBol Then
            DoBumpBol = False
            ' Nodes named Soap are skipped, while text nodes always pass.
            If XR.Name <> Soap And XR.LocalName <> Soap And XR.Prefix <> Soap And (MyPref <> "" Or MyPref = "") Or XR.NodeType = XmlNodeType.Text Then
                ' Header names come only from non-text nodes whose prefix equals FirstPref, so
                ' later orders fill values but never rename columns. In prefix-free mode both
                ' prefixes are empty and every node qualifies.
                If XR.NodeType <> XmlNodeType.Text And (ThisPrefix = FirstPref) Then

                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    If ThisPrefix <> "" Then
                        sAR = Split(TagLast, ":")
                        k2 = UBound(sAR)
                        If k2 > 0 And ThisPrefix = MyPref And MyPref <> "" Then
                            TagLast = sAR(1)
                        End If
                    End If
                    Xr1Name = Join(WorkNnsAllPerFileAR, NameSep)
                    k = UBound(WorkNnsAllPerFileAR)
                    If k > 0 And Left(TagLast, Len(MyPref)) = MyPref And MyPref <> "" Then
                        TagLast = Mid(TagLast, Len(MyPref) + 2)
                    End If
                    If Xr1Name = "AdminNotes" Or TagLast = "AdminNotes" Then
                        k1 = k1
                    End If
                    ' A column name is the NameSep-joined path, except column 0, which gets the
                    ' bare tag name.
                    If ThePtr > 0 Then
                        TagLastPerFileAR(ThePtr) = Xr1Name
                        k1 = k1
                    Else
                        TagLastPerFileAR(ThePtr) = TagLast
                    End If
                Else
                    xRx1 = Join(WorkNnsAllPerFileAR, NameSep) & NameSep & TagLast
                End If
                ' A column without a name gets a generated "BlankAAA____" name that includes its
                ' index, so the header keeps its width.
                If TagLastPerFileAR(ThePtr) = "" Then
                    TagLastPerFileAR(ThePtr) = "BlankAAA____" & ThePtr
                End If

                k = 0
                ' Text belongs to the column its element already took, so the write goes back over
                ' the element and its attributes, and ThePtr does not move. Example: an element at
                ' column 10 moves ThePtr to 11; its two attributes fill 11 and 12, leaving ThePtr
                ' at 13 and NoOfAttribs at 2. The text then lands at 13 - 1 - 2 = 10.
                If XR.NodeType = XmlNodeType.Text Then
                    k = -1
                End If
                If InItemsBol Then
                    k1 = k1
                End If

                ' When a new item exceeds the item columns, they grow to 30 past ItemsCnt. Only
                ' the last dimension changes, so Preserve is allowed.
                If ItemsCnt > UBound(ItemsRecAR, 2) Then
                    ReDim Preserve ItemsRecAR(UBound(ItemsRecAR, 1), ItemsCnt + 30)
                End If
                ' Once the order's first item has started, every written value is also copied into
                ' that item's cell.
                If ItemsCnt > -1 And ItemsCnt <= UBound(ItemsRecAR, 2) And ThePtr + k <= UBound(ItemsRecAR) Then
                    ItemsRecAR(ThePtr + k - NoOfAttribs, ItemsCnt) = RecNodeVal

                    k1 = k1
                End If

                RecNdx = ThePtr + k - NoOfAttribs
                If OrderCnt > 1 Then
                    k1 = k1
                End If
                Bo = True
                If 0 = 1 And DontUseTheseTagsForLookup <> "" And OrderCnt > 1 Then
                    For k1 = 0 To UBound(DontUseTheseTagsForLookupAR)
                        If InStr(TagLast, DontUseTheseTagsForLookupAR(k1)) > 0 Then
                            Bo = False
                            Exit For
                        End If
                    Next

                End If
                If Bo Then
                    k1 = k1
                End If
                If RecNdx = 162 Then
                    k1 = k1
                End If
                If MyTesting Then
                    If InStr(RecNodeVal, "12.8") > 0 Then
                        k1 = k1
                    End If
                End If

                RecAR(RecNdx) = RecNodeVal
                ' Advances by 1 for an element or attribute and by 0 for text.
                ThePtr = ThePtr + (1 + k)
                TagLast = ""
                RecNodeVal = ""

            Else
                k1 = k1

            End If

            If iHdr > 0 Then
                If Left(hSar(0), 1) = InstanceId Then
                    k2 = Val(Mid(hSar(0), 2))
                    Sc = TagLast
                    InstanceNo = Mid(hSar(0), 2)
                End If
            End If
        End If
        NoOfAttribs = 0
        Return True

' Any error here writes status 16 and ends the run.
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Stuff Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg)
        End
        Exit Function

    End Function

    ''' <summary>
    ''' Appends one line to the debug log in PthNotData: the assembly name, date, time, seconds
    ''' since the previous call, the message and WhereAt. The file is opened and closed on every
    ''' call, so each line reaches disk at once. The first call truncates the log and writes the
    ''' program's four-part version number.
    ''' </summary>
    Public Function FnDebug(ByVal pID) As Boolean
        Dim k As Int16 = 0
        Dim stTmp As String = ""
        Dim DbgPth As String = ""
        Dim xTimer As Double = 0
        Dim xDbgLogFnNoExt As String = ""
        On Error GoTo PrjErr
        Static DbgFFn As String = ""
        Static xTmp As Double
        Static DbgFno As Int32 = 95
        If MyTesting = False Then
            DbgPth = "_" & GetDateTimeString(, , Sss)
            Sss = "_" & Replace(Sss, "-", "")
        End If
        ' Timer counts seconds since midnight, so the difference is the time since the previous
        ' log line.
        xTimer = Timer - xTmp
        Sss = My.Application.Info.AssemblyName & SP & Today() & SP & TimeOfDay() & SP & Format(xTimer, "###0.0000") & SP

        If DbgFFn = "" Then
            xTimer = 0
            xDbgLogFnNoExt = OutFnNoExt
            If PthNotData = "" Then
                MsgBox("Path not set but have a debug log entry Entry" & vbCrLf & pID)
                Return True
            End If
            DbgFFn = PthNotData & "XMLSoap2tdtNPDebug" & xDbgLogFnNoExt & ".log"
            FileOpen(DbgFno, DbgFFn, OpenMode.Output)
            stTmp = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.MajorRevision & "." & My.Application.Info.Version.MinorRevision
            PrintLine(DbgFno, Sss & stTmp)
        Else
            FileOpen(DbgFno, DbgFFn, OpenMode.Append)
        End If
        PrintLine(DbgFno, Sss & pID & SP & WhereAt)
        FileClose(DbgFno)
        xTmp = Timer
        Return True
' A logging failure is only shown in a message box and returns False; the caller carries on.
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Fn Debug Err=" & Ern & SP & Erd
        MsgBox(Msg)
    End Function

    ''' <summary>
    ''' Returns the date and time as yyyyMMdd_HHmmss, taken from pDt and pTm or from the current
    ''' date and time. pOutDate and pOutTime receive yyyy-MM-dd and HH:mm:ss. A non-date pDt or pTm
    ''' returns an empty string. Example: the time 9:05:07 gives "090507" in the result and
    ''' "09:05:07" in pOutTime.
    ''' </summary>
    Public Function GetDateTimeString(Optional ByRef pDt As Object = Nothing, Optional ByRef pTm As Object = Nothing, Optional ByRef pOutDate As String = "", Optional ByRef pOutTime As String = "")
        Dim TmpDate As Date
        Dim TmpTime As Date
        Dim TimeParts, TimeObj, TimeStr As Object
        Dim i As Int32
        Dim h, mi, sec, m, d, y As Int16
        Dim CurrDateTime As Object = ""
        Dim DateStr As Object

        On Error GoTo PrjErr

        If Not IsNothing(pOutDate) Then
            pOutDate = ""
        End If

        If Not IsNothing(pOutTime) Then
            pOutTime = ""
        End If

        If Not IsNothing(pDt) Then
            If Not IsDate(pDt) Then
                Return CurrDateTime
            End If
        End If

        If Not IsNothing(pTm) Then
            If Not IsDate(pTm) Then
                Return CurrDateTime
            End If
        End If

        TmpDate = Today
        If Not IsNothing(pDt) Then
            TmpDate = pDt
        End If
        TmpTime = TimeOfDay
        If Not IsNothing(pTm) Then
            TmpTime = pTm
        End If

        TimeObj = TmpTime

        ' Year, month and day are zero-padded to 4, 2 and 2 digits so the string sorts in time
        ' order.
        DateStr = Format(Val(Year(TmpDate)), "0000") & Format(Val(Month(TmpDate)), "00") & Format(Val(Day(TmpDate)), "00")
        TimeParts = Split(TimeObj, ":")
        h = UBound(TimeParts)
        i = 0

        h = Hour(TimeObj)
        mi = Minute(TimeObj)
        sec = Second(TimeObj)
        TimeStr = Format(h, "00") & Format(mi, "00") & Format(sec, "00")
        TimeObj = DateStr & "_" & TimeStr
        If Not IsNothing(pOutDate) Then
            pOutDate = Left(DateStr, 4) & "-" & Mid(DateStr, 5, 2) & "-" & Right(DateStr, 2)
        End If
        If Not IsNothing(pOutTime) Then
            pOutTime = Left(TimeStr, 2) & ":" & Mid(TimeStr, 3, 2) & ":" & Right(TimeStr, 2)
        End If

        GoTo Plh

PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & SP & Erd

        If MyTesting Then
            Stop
            Return CurrDateTime

            Resume
        End If
        MsgBox(Msg)
        Return CurrDateTime

Plh:
        Return TimeObj
    End Function
    ''' <summary>
    ''' Logs the message to the debug log, then writes it as one line to the status file. The
    ''' default OpenMode.Output replaces the file on each call. Messages have the form code,text.
    ''' Without a StatusFFn, only a message box appears.
    ''' </summary>
    Public Function StatusWrite(ByVal pMsg As String, Optional ByVal pMode As OpenMode = OpenMode.Output, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Int16 = 3) As Boolean
        FnDebug(pMsg)
        If StatusFFn = "" Then
            MsgBox("Status File Name not set Msg=" & pMsg)
            Return True
        End If
        If pOpen = True Then
            FileOpen(pFno, StatusFFn, pMode)
        End If

        PrintLine(pFno, pMsg)

        If pClose = True Then
            FileClose(pFno)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies ReplaceCharsAR as from,to pairs, in order, with Replace. A later pair also sees text
    ''' produced by earlier ones, so the pairs x,y and y,z turn "x" into "z".
    ''' </summary>
    Public Function ReplaceBadChars(ByVal pS As String) As String
        Dim k2 As Int32 = 0, k0 As Int32 = 0, k1 As Int32 = 0
        Dim m = pS
        Dim FromStr As String
        Dim s, ToStr, s0 As String
        s = pS
        FromStr = ""
        ToStr = ""
        s0 = ""
        For k1 = 0 To UBound(ReplaceCharsAR) Step 2 + 0
            ' An unpaired last entry is ignored.
            If k1 + 1 > UBound(ReplaceCharsAR) Then Exit For
            If MyTesting Then
                k0 = InStr(m, ReplaceCharsAR(k1))
                FromStr = ReplaceCharsAR(k1)
                ToStr = ReplaceCharsAR(k1 + 1)
                If k0 > 0 Then
                    k1 = k1
                End If
            End If
            m = Replace(m, ReplaceCharsAR(k1), ReplaceCharsAR(k1 + 1))

        Next k1
        If InStr(m, "®") > 0 Then
            k1 = k1
        End If

        If m <> s Then
            k1 = k1
        End If

        Return m
    End Function

    ''' <summary>
    ''' Linear search for an exact match. When pNdx is 0 or more, only indexes 0 to pNdx are
    ''' searched. Returns the index, or -90 when the tag is not found.
    ''' </summary>
    Private Function FindTagFNinArray(ByVal pTag As String, ByVal pAR() As String, Optional ByVal pNdx As Int16 = -9) As Int16
        Dim k1 As Int16 = 0, k2 As Int16 = 0
        On Error GoTo PrjErr
        k2 = UBound(pAR)
        If pNdx > -1 Then
            k2 = pNdx
        End If
        For k1 = 0 To k2
            If pTag = pAR(k1) Then
                Return k1
            End If
        Next
        Return -90
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Find Tag Fn in Array Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg)
        Exit Function
    End Function

    ''' <summary>
    ''' Fills ReplaceCharsAR from ReplaceChars.dat in Pth when that file exists, otherwise from the
    ''' built-in list. Line breaks count as commas, so the file may hold one pair per line or one
    ''' long list.
    ''' </summary>
    Public Function LoadReplaceCharsDat() As Boolean
        Dim k As Int32 = 0, k4 As Int32 = 0
        Dim k5 As Int32 = 0
        Dim RepTxt As String = ""
        Dim Ss2 As String = ""

        Dim FS As FileStream
        Dim SR As StreamReader

        If My.Computer.FileSystem.FileExists(Pth & "ReplaceChars.dat") Then
            FnDebug("Pre Do It - have Replace Char Table")
            FS = New FileStream(Pth & "ReplaceChars.dat", FileMode.Open, FileAccess.Read)
            SR = New StreamReader(FS)
            RepTxt = SR.ReadToEnd()
            SR.Close()
            FS.Close()
        Else
            ' The built-in pairs map accented letters and symbols to plain ASCII letters, digits
            ' or punctuation.
            RepTxt = "†,+," & _
            "‡,+," & _
            "‰,%," & _
            "™,tm," & _
            "~,s," & _
            "–,-," & _
            "—,-," & _
            "¡,i," & _
            "¢,c," & _
            "£,e," & _
            "¤,c," & _
            "¥,y," & _
            "¦,l," & _
            "§,s," & _
            "¨,.," & _
            "©,c," & _
            "ª,a," & _
            "«,'," & _
            "¬,]," & _
            ChrW(173) & ",-," & _
            "®,c," & _
            "¯,-," & _
            "°,o," & _
            "±,+," & _
            "²,2," & _
            "³,3," & _
            "´,'," & _
            "µ,u," & _
            "¶,p," & _
            "·,.," & _
            "¸,.," & _
            "¹,1," & _
            "º,0," & _
            "»,)," & _
            "¼,4," & _
            "½,2," & _
            "¾,3," & _
            "¿,?," & _
            "À,A," & _
            "Á,A," & _
            "Â,A," & _
            "Ã,A," & _
            "Ä,A," & _
            "Å,A," & _
            "Æ,E," & _
            "Ç,C," & _
            "È,E," & _
            "É,E," & _
            "Ê,E," & _
            "Ë,E," & _
            "Ì,I," & _
            "Í,I," & _
            "Î,I," & _
            "Ï,I," & _
            "Ð,D," & _
            "Ñ,N," & _
            "Ò,O," & _
            "Ó,O," & _
            "Ô,O," & _
            "Õ,O," & _
            "Ö,O," & _
            "×,x," & _
            "Ø,O," & _
            "Ù,U," & _
            "Ú,u," & _
            "Û,u," & _
            "Ü,u," & _
            "Ý,y," & _
            "Þ,t," & _
            "ß,b," & _
            "à,a," & _
            "á,a," & _
            "â,a," & _
            "ã,a," & _
            "ä,a," & _
            "å,a," & _
            "æ,e," & _
            "ç,c," & _
            "è,e," & _
            "é,e," & _
            "ê,e," & _
            "ë,e," & _
            "ì,i," & _
            "í,i," & _
            "î,i," & _
            "ï,i," & _
            "ð,o," & _
            "ñ,n," & _
            "ò,o," & _
            "ó,o," & _
            "ô,o," & _
            "õ,o," & _
            "ö,o," & _
            "÷,/," & _
            "ø,o," & _
            "ù,u," & _
            "ú,u," & _
            "û,u," & _
            "ü,u," & _
            "ý,y," & _
            "þ,p," & _
            "ÿ,y"
        End If

        ' Even positions hold from values and odd positions hold to values. "a,b", a line break,
        ' then "c,d" becomes a, b, c, d. A trailing line break adds an empty last entry.
        ReplaceCharsAR = Split(Replace(RepTxt, NL, ","), ",")
        k = UBound(ReplaceCharsAR)
        ' An even upper bound means an odd entry count. This is only logged, and ReplaceBadChars
        ' ignores the unpaired entry.
        k4 = k Mod 2
        If k4 = 0 Then
            FnDebug("Main - Odd number of replacements entries.  Should be even " & k)
        End If
        ' A from value longer than one character that starts with A, in either case, is read as A
        ' followed by a character code; for example, "A65" becomes Chr(65).
        For k = 0 To UBound(ReplaceCharsAR) Step +2
            RepTxt = UCase(ReplaceCharsAR(k))
            If Len(RepTxt) > 1 Then
                If Left(RepTxt, 1) = "A" Then
                    Ss2 = Mid(RepTxt, 2)
                    k5 = Val(Ss2)
                    RepTxt = Chr(k5)
                    ReplaceCharsAR(k) = RepTxt
                End If
            End If
        Next
        If MyTesting Then
            For k = 0 To UBound(ReplaceCharsAR) Step +2
                If ReplaceCharsAR(k) = " " Then
                    k = k
                End If
            Next
        End If


    End Function

    ''' <summary>
    ''' Parses the extracted block, which its first tag names (for example
    ''' &lt;CheckoutQuestions&gt;), into header names and values. The block is cut into question
    ''' chunks. In each chunk, every opening tag adds its name plus "!" to a running header name,
    ''' and its text up to the next "&lt;" goes to pOutDataAR(header slot, chunk index). pOutHdrNdx
    ''' returns the next free header slot. PlhErr writes status 16 and returns False; runtime errors
    ''' end the run.
    ''' </summary>
    Public Function CheckoutQuestionsToArray(ByVal pXML As String, ByRef pOutHdrAR() As String, ByRef pOutDataAR(,) As String, ByRef pOutHdrNdx As Int32, ByRef pNoOfTags As Int32, _
                            Optional pBeg As String = "<", Optional pEnd As String = ">", Optional pBegEnd As String = "</", Optional pNullTag As String = "/>", Optional ByVal pOutReason As String = "") As Boolean
        Dim k3 As Int32 = 0
        Dim k As Int32 = 0, k1 As Int32 = 0, k2 As Int32 = 0, k0 As Int32 = 0
        Dim t As String
        Dim QuestStr As String = ""
        Dim HdrNo As Int16 = 0
        Dim StartPtr As Int32 = 1 'WriteRslt is wait its pre filled with pos 0
        Dim k1L As Int32 = 0
        Dim TagL As String = ""
        Dim TagToGet As String = ""
        Dim TagData As String = ""
        Dim k7 As Int32
        Dim DataArCnt As Int32 = 0
        Dim EndPtr As Int32
        Dim k9 As Int32
        Dim strOut As String = ""
        Dim strOutTmp As String = ""
        Dim HistoryNeedsAttrHdr As String = "!"
        Dim Answer As String
        Dim QuestHdr As String
        Dim HdrAR() As String
        Dim HdrArCnt As Int32 = 0
        Dim xHdr As String = ""
        Dim HdrFld As String = ""
        Dim TxtTrans As String = ""
        Dim TagFndInQuestHdr As String = ""
        Dim HdrTag As String = ""
        Dim TagFrom As String = ""
        Dim NdxInHdrAR As Int16 = -99
        Dim TagTo As String
        Dim ExtraTagAR() As String
        Static RecCnt2 As Int64 = 0


        CheckoutQuestionsToArray = False
        k2 = 0
        StartPtr = 1
        EndPtr = 0
        Answer = ""
        HdrAR = Nothing
        HdrArCnt = 0
        xHdr = ""
        HdrFld = ""
        TagFrom = ""
        TagFndInQuestHdr = ""
        NdxInHdrAR = -99

        On Error GoTo PrjErr

        k1L = 0
        ReDim ExtraTagAR(k1L + ExtraTagTags)
        t = "</Question>"

        ' pNoOfTags bounds the header and data slots. A chunk that produces more header slots than
        ' this raises an index error, which ends the run through PrjErr.
        ReDim pOutHdrAR(pNoOfTags)
        ReDim pOutDataAR(pNoOfTags, pNoOfTags)
        ReDim HdrAR(pNoOfTags)
        k1 = InStr(pXML, ">")
        ' TagFrom is the text between the first "<" and the first ">", so the block must start
        ' with its own opening tag, and that tag needs no attributes for the name to be clean.
        TagFrom = Mid(pXML, 2, k1 - 2)
        TagTo = pBegEnd & TagFrom & pEnd


        k2 = InStr(strOut, TagTo)  'Find use the tag

        HdrTag = TagFrom & HistoryNeedsAttrHdr
        pOutHdrAR(0) = HdrTag

        HdrNo = 1
        HdrAR(0) = TagFrom & HistoryNeedsAttrHdr
        HdrArCnt = 1


        StartPtr = InStr(pXML, ">")
        StartPtr = StartPtr + 1
        k = InStr(StartPtr, pXML, "<")
        k1 = InStr(k + 1, pXML, ">")
        TagToGet = HdrTag & Mid(pXML, k + 1, k1 - k - 1) & HistoryNeedsAttrHdr

        ' Each chunk runs from StartPtr to the end of the second "</Question>" found after it. The
        ' loop ends when only the block's closing tag (spaces aside) remains or when no second
        ' closing tag follows. A remainder with no "</Question>" at all goes to PlhErr. Main has
        ' already removed line breaks, so that comparison is not disturbed by them.
        Do Until StartPtr = 0 Or StartPtr > Len(pXML)
            EndPtr = InStr(StartPtr, pXML, t)

            If k1L > UBound(ExtraTagAR) Then
                ReDim Preserve ExtraTagAR(k1L + 20)
            End If

            If EndPtr > 0 Then
                k2 = InStr(EndPtr + 1, pXML, t)
                If k2 > 0 Then
                    k2 = k2 + Len(t)
                    ExtraTagAR(k1L) = Mid(pXML, StartPtr, k2 - StartPtr)  ' copy one question instance
                    k1L = k1L + 1
                End If
                StartPtr = k2
                If Trim(Mid(pXML, StartPtr)) = TagTo Then
                    Exit Do
                End If

            Else
                GoTo PlhErr
            End If
        Loop
        k = k

        ReDim Preserve ExtraTagAR(k1L)
        k = k
        If MyTesting Then
            RecCnt2 += 1
        End If
        'Have the tagdata Above 

        For k3 = 0 To k1L - 1
            ' Second phase: the tags in each chunk are scanned from the first "<", and closing
            ' tags only move StartPtr on.
            QuestStr = ExtraTagAR(k3) 'work on each question

            k = 1
            If TagFrom = "" Then
                TagFrom = Mid(QuestStr, 2, k - 2)
                TagTo = pBegEnd & TagFrom & pEnd
            End If
            k = k
            k = k
            StartPtr = InStr(k, QuestStr, pBeg)

            Do While StartPtr <= Len(QuestStr) And StartPtr > 0
                EndPtr = InStr(StartPtr, QuestStr, pEnd)
                If EndPtr = 0 Then
                    GoTo PlhErr
                End If

                TagL = Trim(Mid(QuestStr, StartPtr + 1, EndPtr - StartPtr - 1))
                If Left(TagL, 1) = "/" Then
                    k = k
                    StartPtr = InStr(StartPtr + 2, QuestStr, pBeg)
                Else
                    ' HdrTag is not reset between chunks, so header names keep growing along the
                    ' run of opening tags. For the first chunk
                    ' "<Question><Answer>a</Answer><Question>q</Question></Question>" with the
                    ' block tag CheckoutQuestions, slots 1 to 3 get "CheckoutQuestions!Question!",
                    ' then "…!Answer!", then "…!Answer!Question!". Their values in chunk 0 are "",
                    ' "a" and "q".
                    HdrTag = HdrTag & TagL & HistoryNeedsAttrHdr

                    If TagToGet = "" Then
                        k = k
                        pOutReason = "Checkout Questions to Array - Repeat tag blank "

                        FnDebug(pOutReason)

                        StatusWrite("12," & pOutReason)
                        CloseEnd()
                    Else

                        QuestHdr = HdrTag
                        ' In a later chunk, a header ending in Answer!Question! restarts both
                        ' header arrays from TagFrom. The header names left at the end are
                        ' therefore those built in the last chunk.
                        If QuestHdr.EndsWith("Answer!Question!") Then
                            k = k
                            If k3 > 0 Then
                                'After zeroth on repeat then can add new attributes
                                HdrTag = TagFrom & HistoryNeedsAttrHdr
                                ReDim pOutHdrAR(pNoOfTags)
                                ReDim HdrAR(pNoOfTags)
                                pOutHdrAR(0) = HdrTag
                                HdrTag = TagFrom & HistoryNeedsAttrHdr & TagL & HistoryNeedsAttrHdr
                                pOutHdrAR(1) = HdrTag
                                HdrNo = 2
                                HdrAR(0) = TagFrom
                                HdrAR(1) = TagL
                                HdrArCnt = 2 'TagFrom and TagL go in both empty and set arrays
                            Else

                                HdrAR(HdrArCnt) = TagL
                                HdrArCnt = HdrArCnt + 1
                            End If
                        Else
                            HdrAR(HdrArCnt) = TagL
                            HdrArCnt = HdrArCnt + 1
                        End If

                        NdxInHdrAR = -88
                        For k = 0 To HdrArCnt - 1
                            If HdrTag = HdrAR(k) Then
                                NdxInHdrAR = k
                                Exit For
                            End If
                        Next
                    End If

                    'This is the lookup tag
                    S1 = HdrTag
                    pOutHdrAR(HdrNo) = S1
                    HdrNo = HdrNo + 1
                    k = k
                    k7 = InStr(EndPtr, QuestStr, pBeg)
                    'hdr tag depends on place in section not raw tag alone
                    strOutTmp = Join(pOutHdrAR, "<")
                    ' GetTagData returns the text after this tag's ">" up to the next "<" and
                    ' reports that text's start in k9, from where the next tag is searched. A
                    ' closing tag found there is stepped over.
                    TagData = GetTagData(QuestStr, pBeg & TagL, StartPtr, "<", ">", k9)
                    If k3 > UBound(pOutDataAR, 1) Then
                        ReDim Preserve pOutDataAR(pNoOfTags, k3 + 20)
                    End If
                    pOutDataAR(HdrNo - 1, k3) = Trim(TagData)
                    k = k
                    k7 = k9 + 1
                    k = k + 1
                    k1 = InStr(k, QuestStr, pEnd)
                    k = k
                    StartPtr = InStr(k9, QuestStr, pBeg)
                    k = k
                    If Mid(QuestStr, StartPtr, Len(pBegEnd)) = pBegEnd Then
                        k = k
                        StartPtr = InStr(StartPtr + 1, QuestStr, pBeg)
                        k = k
                    End If
                End If
            Loop
            k = k
        Next
        ' The header list is trimmed to the slots used, and the data keeps one column per chunk.
        ReDim Preserve pOutHdrAR(HdrNo - 1)
        ReDim Preserve pOutDataAR(pNoOfTags, k1L)
        pOutHdrNdx = HdrNo
        k = k
        CheckoutQuestionsToArray = True
        Exit Function

' Reached when a chunk lacks a closing ">" or the block lacks a closing "</Question>"; it writes
' status 16 and returns False.
PlhErr:
        StatusWrite("16,Cannot find Extra data tags ")
PlhX:

        Exit Function
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Checkout Questions To Array Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg)
        CloseEnd()
        Exit Function
    End Function

    ''' <summary>
    ''' Ends the process at once with End. Callers write their status first. The output stays under
    ''' its "~" name because only Main renames it.
    ''' </summary>
    Public Sub CloseEnd()
        End
    End Sub

    ''' <summary>
    ''' Finds pFnd, an opening tag without its "&gt;" such as "&lt;Answer", from pStartLng. It skips
    ''' one more character for the "&gt;" and returns the text up to the next pEndDLM. pOutPtr gets
    ''' the 1-based start of that text; when the tag or the terminator is missing it gets -33 and ""
    ''' is returned. Example: "&lt;Answer&gt;a&lt;/Answer&gt;" with "&lt;Answer" gives "a" and
    ''' pOutPtr 9.
    ''' </summary>
    Public Function GetTagData(ByVal pS As String, ByVal pFnd As String, Optional ByVal pStartLng As Int32 = 1, Optional ByVal pEndDLM As String = "<", Optional ByVal pEndTagDLM As String = ">", Optional ByRef pOutPtr As Int32 = -3) As String
        Dim k As Int32 = 0, k1 As Int32 = 0, k2 As Int32 = 0
        Dim Cmd2 As String = ""
        Dim Tmp As String = ""
        Dim s4 As String = ""
        Dim s As String = ""

        On Error GoTo PrjErr
        pOutPtr = -33
        k = InStr(pStartLng, pS, pFnd)
        If k > 0 Then
            k = k + Len(pFnd) + 1
            If Right(pS, Len(pEndTagDLM)) <> pEndTagDLM Then
                k2 = InStr(k, pS, pEndTagDLM)
            End If
            k1 = InStr(k, pS, pEndDLM)

            If k1 > 0 Then
                s = Mid(pS, k, k1 - k)
                pOutPtr = k
            End If
        End If
        Return s
PrjErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Tag Data Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        StatusWrite("16," & Msg)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Counts occurrences of pFnd in pS, ignoring case unless pCaps is False. Matches may overlap
    ''' because the search restarts one character after each hit. When pWhere is passed, it receives
    ''' each 1-based position followed by a comma. Example: "aaa" and "aa" give 2 and "1,2,".
    ''' </summary>
    Public Function HowMany(ByRef pS As String, ByRef pFnd As String, Optional ByRef pWhere As String = Nothing, Optional ByRef pCaps As Boolean = True) As Int16
        Dim k, k1 As Object
        Dim S1 As String = ""
        Dim FndStr As String
        Dim Tmp As String = ""
        Dim strObj As String = ""
        FndStr = ""

        k = 1
        k1 = 0
        If Not IsNothing(pWhere) Then
            pWhere = ""
        End If
        S1 = pS
        FndStr = pFnd
        If pCaps Then
            S1 = UCase(S1)
            FndStr = UCase(FndStr)
        End If

        Do Until k = 0
            k = InStr(CInt(k), S1, FndStr)
            If k > 0 Then
                If Not IsNothing(pWhere) Then
                    pWhere = pWhere & k & ","
                End If
                k1 = k1 + 1
                k = k + 1
            End If
        Loop

        HowMany = k1
        Exit Function
    End Function
End Module
