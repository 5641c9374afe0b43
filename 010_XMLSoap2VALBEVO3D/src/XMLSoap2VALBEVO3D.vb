' Turns order XML files into one tab-separated text output, one row per item, and writes a
' numbered status line (0 ok, 8 not found, 12 or 16 failure, 20 rename or abort) for the caller.
' Main reads the comma-separated command line into module-level settings and paths, then
' DoTheFiles runs a pass over the template and then over each input, each time opening the shared
' reader XR and calling DoTheOrderFile. That walk keeps a stack of open tag names and a column
' pointer ThePtr, and DoStuff and DoTheAttributes store each value into RecAR (order values) and
' ItemsRecAR (per-item values). At each order boundary WriteRecs writes the rows. When an extra
' tag is set, DoExtraTagStuff1 first cuts each order's extra block out by text search,
' DoExtraTagStuffCOQ3 flattens it to tab-separated values stored by order id, and WriteRecs
' splices those values into each row through DoETAdds. Rows go to a "~"-prefixed file that is
' renamed once complete; most errors write status 16 and end the process.
Imports System.IO
Imports System.Xml


Module XMLSoap2VALBEVO3D

    ''' <summary>
    ''' Set for each order node by DoExtraTagStuffDoThisNode2 from the text of its OrderID tag; it
    ''' is the key under which that order's flattened extra data is stored in ExtraTagCol.
    ''' </summary>
    Dim theOrderID As String = ""
    ''' <summary>
    ''' Read from each order node at the same point as theOrderID, from the InvoiceNumber tag; it is
    ''' empty when the node has no such tag.
    ''' </summary>
    Dim TheInvoiceNumber As String = ""

    ''' <summary>
    ''' Entry point: fills the module-level settings from the command line, works out the working
    ''' folder, the status file and the template path, then hands all file work to DoTheFiles.
    ''' </summary>
    <STAThread>
    Public Sub Main()
        Dim i1 As Integer = 0
        Dim i2 As Integer = 0
        Dim i4 As Integer = 0
        Dim FileNo As Integer = 0
        Dim aa As String = ""

        ' Any runtime error before DoTheFiles is reached jumps to L4, which writes status 16 and
        ' ends the process.
        On Error GoTo L4
        ' Sets TLS 1.2 for any connection made through ServicePointManager in this process.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' ErrAR starts with one empty slot. A failure writes its message into the last slot, and
        ' DoTheOrderFile's handler grows the array by one, so the next failure lands in a fresh
        ' slot.
        ErrAR = New String(0) {}
        WinDir = Environment.GetEnvironmentVariable("WINDIR")
        ProgramFiles = Environment.GetEnvironmentVariable("ProgramFiles")
        Pth = ""
        ' Command() returns the arguments only, without the program path, so the first
        ' comma-separated field is the key.
        TheCmd = Command()
        aa = TheCmd
        ProdPath = My.Application.Info.DirectoryPath
        If Right(ProdPath, 1) <> "\" Then
            ProdPath = ProdPath & "\"
        End If
        ' Running from a folder path containing \ACCNT\CODE\ turns on the test flags; with
        ' MyTesting the error handlers stop in the debugger and retry, and a missing key no longer
        ' ends the run.
        If InStr(UCase(AppPath), "\ACCNT\CODE\") > 0 Then
            MyComputer = True
            MyTesting = True
            MyTesting2 = True
        End If

        ' Without a LorveTor folder under Program Files, the run ends silently, without a
        ' status file.
        If Not My.Computer.FileSystem.DirectoryExists("C:\Program Files\LorveTor") And
           Not My.Computer.FileSystem.DirectoryExists("C:\Program Files (X86)\LorveTor") And
           Not My.Computer.FileSystem.DirectoryExists(ProgramFiles & "\LorveTor") Then
            Exit Sub
        End If

        ' command line: key, input file, output file, file of names, then the options
        ArgsAR = Split(TheCmd, ",")
        ' ArgsPtr is the index of the last argument consumed, and each block below reads the next
        ' one only when ArgsMax shows there is one. Example: "K,C:\in\a,out" gives ArgsMax 2, so
        ' the key is K, the input is C:\in\a, the output is out, and every later block is skipped,
        ' leaving those settings at their defaults.
        ArgsMax = UBound(ArgsAR)
        ArgsPtr = -1
        If ArgsMax > ArgsPtr Then
            ExKey = ArgsAR(ArgsPtr + 1)
            ArgsPtr = ArgsPtr + 1
        End If
        ' An empty first field ends the run with a message box and no status file, unless testing.
        If ExKey = "" And Not MyTesting Then
            Msg = "XMLSoap2tdt3D.exe Key Missing "
            MsgBox(Msg)
            End
        End If

        InFnNoExt = ""
        InFFNNoExt = ""
        If ArgsMax > ArgsPtr Then
            ' The input is a full path without extension; it is split into the bare file name and
            ' its folder. Example: "C:\Shop\Data\orders" gives InFnNoExt "orders", and joining the
            ' parts with the last one blanked gives Pth "C:\Shop\Data\".
            InFFNNoExt = ArgsAR(ArgsPtr + 1)
            ArgsPtr = ArgsPtr + 1
            sAR2 = Split(InFFNNoExt, "\")
            i4 = UBound(sAR2)
            If i4 > 0 Then
                If i4 <= UBound(ArgsAR) Then
                    InFnNoExt = sAR2(i4)
                    sAR2(i4) = ""
                    Pth = Join(sAR2, "\")
                    sAR3 = Split(Pth, "\")
                    sAR3Cnt = UBound(sAR3)
                    If Right(Pth, 1) <> "\" Then
                        Pth = Pth & "\"
                    End If
                End If
            End If
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            OutFFnNoExt = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            InFFnFFns = ArgsAR(ArgsPtr)
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ' This flag and the other True/False options below are true when the argument starts
            ' with T or t; anything else, an empty field included, gives False.
            DoEachFileSeparatelyBol = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            If ArgsAR(ArgsPtr) <> "" Then
                ItemsTag = Trim(ArgsAR(ArgsPtr))
            End If
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            WriteMTCols = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            DoAttribs = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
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
            DoHdrNameChk = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ReportErr = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            StopOnErr = (UCase(Left(ArgsAR(ArgsPtr), 1)) = "T")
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
            ' Unlike the other flags, DontUsePrefixBol needs the whole argument to be T (either
            ' case), so "True" gives False here.
            DontUsePrefixBol = (UCase(ArgsAR(ArgsPtr)) = "T")
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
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
            ' Val turns a non-numeric field into 0, so a bad value gives zero extra sets and no
            ' padding columns in WriteRecs.
            ExtraTagSets = CShort(Val(ArgsAR(ArgsPtr)))
        End If
        If ArgsMax > ArgsPtr Then
            ArgsPtr = ArgsPtr + 1
            ExtraTagTags = CShort(Val(ArgsAR(ArgsPtr)))
        End If

        ' ExtraTagLast is made to end with "!", the separator DoExtraTagStuffCOQ3 puts between the
        ' parts of each header path.
        If ExtraTagLast <> "" Then
            If Not ExtraTagLast.EndsWith("!") Then
                ExtraTagLast = ExtraTagLast & "!"
            End If
        End If
        ' NameSep joins tag names into full column names in DoStuff and DoTheAttributes; the
        ' default "|" is also the separator WriteRecs looks for when finding the items and OrderID
        ' columns.
        If NameSep = "" Then
            NameSep = "|"
        End If
        ' Each ";"-separated entry blocks a column lookup in DoTheOrderFile when the current tag
        ' path contains it.
        If DontUseTheseTagsForLookup <> "" Then
            DontUseTheseTagsForLookupAR = Split(DontUseTheseTagsForLookup, ";")
        End If

        ' Only the last path part of the output argument is kept for file names. Example:
        ' "C:\out\res" gives "res".
        If OutFFnNoExt <> "" Then
            OutFnNoExt = OutFFnNoExt
            sAR = Split(OutFFnNoExt, "\")
            i2 = UBound(sAR)
            If i2 > 0 Then
                OutFnNoExt = sAR(i2)
            End If
        End If

        ' With no folder from the input argument, the folder comes from the input path, otherwise
        ' from the output path; a value without a backslash leaves Pth empty.
        If Pth = "" Then
            aa = InFFNNoExt
            If InFFNNoExt <> "" Then
                aa = InFFNNoExt
            ElseIf OutFFnNoExt <> "" Then
                aa = OutFFnNoExt
            End If
            sAR = Split(aa, "\")
            i1 = UBound(sAR)
            If i1 > 0 Then
                sAR(i1) = ""
                Pth = Join(sAR, "\")
            End If
        End If

        ' the status file goes to the folder above a Data folder
        PthNotData = Pth
        ' Scans the folder parts from the end for the first one named Data (any case) and blanks
        ' it. Example: Pth "C:\Shop\Data\" splits to "C:", "Shop", "Data", ""; the join then gives
        ' "C:\Shop\\" and the doubled backslash is cut, so PthNotData is "C:\Shop\". Without a
        ' Data part PthNotData equals Pth.
        sAR3 = Split(Pth, "\")
        sAR3Cnt = UBound(sAR3)
        If sAR3Cnt > 0 Then
            Do While sAR3Cnt >= 1
                If UCase(sAR3(sAR3Cnt)) = "DATA" Then
                    sAR3(sAR3Cnt) = ""
                    PthNotData = Join(sAR3, "\")
                    If Right(PthNotData, 1) <> "\" Then
                        PthNotData = PthNotData & "\"
                    End If
                    If Right(PthNotData, 2) = "\\" Then
                        PthNotData = Left(PthNotData, Len(PthNotData) - 1)
                    End If
                    Exit Do
                End If
                sAR3Cnt = sAR3Cnt - 1
            Loop
        End If

        FnDebug("Main Enter " & TheCmd)
        ' A blank template name falls back to a fixed default file name in the input folder.
        If TemplateName = "" Then
            TemplateName = "ChannelAdvisorsTemplate.XML"
            FnDebug("Template name was blank, using " & TemplateName)
        End If
        ' A name containing a backslash is used as a full path; a bare name is taken from Pth.
        If InStr(TemplateName, "\") > 0 Then
            TemplateFFn = TemplateName
        Else
            TemplateFFn = Pth & TemplateName
        End If

        aa = Mid(ExKey, 3, Len(ExKey) - 4)
        FnDebug("Enter ")
        aa = My.Application.Info.ProductName
        ' Example: PthNotData "C:\Shop\", output name "res" and the program's product name give
        ' the status file C:\Shop\ plus product name plus "res.log".
        StatusFFn = PthNotData & My.Application.Info.ProductName & OutFnNoExt & ".log"
        FnDebug("Status FFn=" & StatusFFn)
        ' DoTheFiles may end the process itself through End or CloseEnd, so control does not
        ' always come back here.
        DoTheFiles()
        Exit Sub
        ' An error before the files are reached writes status 16 and ends the run.
L4:
        Msg = "Err=" & Err.Number & " " & Err.Description
        FnDebug("ErrX " & Msg)
        StatusWrite("16,Error " & Msg, OpenMode.Output, True, True, 3)
        End
    End Sub

    ''' <summary>
    ''' The rest of Main, once the arguments are read: checks the input or reads the names file,
    ''' then runs the template and each input, with its extra data cut out, into the one output and
    ''' writes the status.
    ''' </summary>
    Friend Sub DoTheFiles()
        Dim i1 As Integer = 0
        Dim FileNo As Integer = 0
        Dim aa As String = ""

        On Error GoTo L4

        ' Only the single input named on the command line is checked here; files listed in a names
        ' file are checked one by one inside the loop below.
        If InFFNNoExt <> "" And InFFnFFns = "" Then
            If Not My.Computer.FileSystem.FileExists(InFFNNoExt & ".xml") Then
                StatusWrite("8, Not Found " & InFFNNoExt & ".xml", OpenMode.Output, True, True, 3)
                If ReportErr Then
                    MsgBox("File does not exists (12A)" & InFFNNoExt & ", status in " & StatusFFn)
                End If
                Exit Sub
            End If
        End If

        ' a file of names lists the input files, one per line
        If InFFnFFns <> "" Then
            If Not My.Computer.FileSystem.FileExists(InFFnFFns) Then
                StatusWrite("8, File of Names was not found, File=" & InFFnFFns, OpenMode.Output, True, True, 3)
                Exit Sub
            End If
            ' File number 5 holds the list while it is read. The array starts with 31 slots and
            ' grows by 20 when full; a blank line is stored but the count is not bumped, so the
            ' next line overwrites it.
            FileOpen(5, InFFnFFns, OpenMode.Input)
            InFFnCnt = 0
            ReDim InFFnAR(InFFnCnt + 30)
            Do While Not EOF(5)
                If InFFnCnt > UBound(InFFnAR) Then
                    ReDim Preserve InFFnAR(InFFnCnt + 20)
                End If
                InFFnAR(InFFnCnt) = LineInput(5)
                If InFFnAR(InFFnCnt) <> "" Then
                    InFFnCnt = InFFnCnt + 1
                End If
            Loop
            FileClose(5)
            ' The list is cut to InFFnCnt + 1 slots; the loop below reads only indexes 0 to
            ' InFFnCnt - 1.
            ReDim Preserve InFFnAR(InFFnCnt)
            FnDebug("File Names " & InFFnCnt)
        End If

        aa = InFnNoExt
        If OutFn <> "" Then
            aa = OutFnNoExt
        End If
        ' Rows are written to a working file whose name starts with "~" and are renamed to
        ' OutFnDone when done. RenameFile takes only a new name, not a path, which is why
        ' OutFnDone holds no folder.
        OutFFn = Pth & "~" & aa & "." & OutFnExt
        OutFnDone = aa & "." & OutFnExt
        OutFFnDone = Pth & OutFnDone
        FnDebug("Kill " & OutFFnDone)

        ' Errors are caught inline here because Kill with a wildcard raises an error when nothing
        ' matches, which is a normal case; the result is only logged.
        On Error Resume Next
        aa = Pth & "*xml_x2.xml"
        Kill(aa)
        Ern = Err.Number
        Erd = Err.Description
        On Error GoTo L4
        If Ern = 0 Then
            FnDebug("Delete " & aa & " ok")
        Else
            FnDebug("Delete " & aa & " failed " & Ern & " " & Erd)
        End If
        aa = ""

        ' An old final output is removed first, since renaming the working file onto an existing
        ' name would fail.
        If My.Computer.FileSystem.FileExists(OutFFnDone) Then
            Kill(OutFFnDone)
            If My.Computer.FileSystem.FileExists(OutFFnDone) Then
                FnDebug("Still there " & OutFFnDone)
            End If
        End If

        Dim FileNdx As Short = -3
        ' Without a file of names, the list holds just the input path from the command line, with
        ' the .xml checked above.
        If InFFnCnt = 0 Then
            ' The list is set to the single input, so the loop below treats both modes alike.
            ReDim InFFnAR(0)
            InFFnAR(0) = InFFNNoExt & ".xml"
            InFFnCnt = 1
        End If

        Dim FilesDone As Integer
        ' TagsFnAR starts empty, so the column lookups that use it find nothing during the
        ' template pass; after that pass it is replaced with the template's header paths.
        TagsFnAR = New String(200) {}
        FilesDone = 0
        HdrWrittenBol = False
        ' The replace data is loaded once, before the first ReplaceBadChars call in the loop.
        LoadReplaceCharsDat()

        ' pass -1 reads the template, the rest are the input files
        For FileNdx = -1 To InFFnCnt - 1
            ' Pass -1 is the template. If it is missing, answering No writes status 20 and ends
            ' the run; Yes jumps to L3, so no header paths are learned and TagsFnAR stays empty.
            If FileNdx = -1 Then
                FnDebug("Doing " & FileNdx)
                TheFFn = TemplateFFn
                If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                    Msg = "Template File not found " & vbCrLf & vbCrLf & TheFFn & vbCrLf & vbCrLf & "Continue anyway?"
                    FnDebug(Msg)
                    retB = MsgBox(Msg, MsgBoxStyle.YesNo)
                    If retB = MsgBoxResult.No Then
                        Msg = Msg & " No Entered "
                        StatusWrite("20," & Msg, OpenMode.Output, True, True, 3)
                        CloseEnd()
                    End If
                    GoTo L3
                End If
            Else
                TheFFn = InFFnAR(FileNdx)
            End If

            FnDebug("Doing " & TheFFn)
            ' A listed file that is missing ends the whole run with status 8, even after earlier
            ' files have been written.
            If Not My.Computer.FileSystem.FileExists(TheFFn) Then
                Msg = "File not found from FileNames File=" & TheFFn
                StatusWrite("8," & Msg, OpenMode.Output, True, True, 3)
                End
            End If

            aa = ""
            Dim NewAA As String = ""
            NewAA = aa
            Dim NodeStartTag As String = "<" & OrderNodeName & ">"
            Dim NodeEndTag As Object = "</" & OrderNodeName & ">"
            Dim MyNodePtr As Short = 0
            Dim myNodeAR As String() = Nothing
            Dim MyNodeNdx As Short = 0
            Dim myNewXML As String = ""
            Dim myExtraStr As String = ""
            Dim myExtraDataNodeRepStrAR As String() = Nothing
            ReDim myExtraDataNodeRepStrAR(0)

            If ExtraTag <> "" Then
                ' pull the extra data out of every order and write the reduced XML to an _x2 file
                Dim pOutReason As String = ""
                ' On return, myNewXML holds every order node with its extra block replaced by a
                ' marker element, joined with nothing between them, and TheFFn ends in _x2.xml if
                ' any node had extra data.
                DoExtraTagStuff1(myNodeAR, myExtraDataNodeRepStrAR, NodeStartTag, NodeEndTag, MyNodeNdx, MyNodePtr, myNewXML, myExtraStr, pOutReason)

                Dim x2FFn As String = TheFFn
                If Not x2FFn.EndsWith("_x2.xml") Then
                    x2FFn = x2FFn & "_x2.xml"
                End If
                ' CreateNew throws if the file already exists. Leftover *xml_x2.xml files in
                ' Pth are deleted near the start of DoTheFiles for that reason.
                Dim fs As New FileStream(x2FFn, FileMode.CreateNew, FileAccess.Write)
                ' When a node held extra data TheFFn already ends in _x2.xml, so x2FFn equals
                ' TheFFn and the rest of this pass reads the reduced file instead of the original.
                Dim sw As New StreamWriter(fs)
                ' A single root element wraps the nodes so the reduced text parses as one XML
                ' document; the text that came before the first order node is not written.
                sw.Write("<GetOrdersResponse>" & myNewXML & "</GetOrdersResponse>")
                sw.Close()
                fs.Close()
            End If

            ' The file is read as text, every BinZero occurrence is removed and the rest goes
            ' through ReplaceBadChars before any XML parsing.
            NewAA = My.Computer.FileSystem.ReadAllText(TheFFn)
            NewAA = Replace(NewAA, BinZero, "")
            aa = NewAA
            NewAA = ReplaceBadChars(NewAA)
            ' When cleaning changed the text, the original is copied to the same folder with "~"
            ' before its name (C:\in\a.xml to C:\in\~a.xml) and the cleaned text is written over
            ' the file, because XmlTextReader reads from the path, not from this string.
            If aa <> NewAA Then
                aa = NewAA
                sAR = Split(TheFFn, "\")
                sarCnt = UBound(sAR)
                If sarCnt > -1 Then
                    sAR(sarCnt) = "~" & sAR(sarCnt)
                    Dim BakFFn As String = Join(sAR, "\")
                    FnDebug("Rename changed file " & BakFFn)
                    If My.Computer.FileSystem.FileExists(BakFFn) Then
                        Kill(BakFFn)
                    End If
                    My.Computer.FileSystem.CopyFile(TheFFn, BakFFn)
                    My.Computer.FileSystem.WriteAllText(TheFFn, NewAA, False)
                End If
                aa = NewAA
            End If

            ' XR is module-level and shared by DoTheOrderFile, DoTheAttributes and DoStuff. With a
            ' null resolver, external references are not fetched; with Significant whitespace
            ' handling, indentation between tags produces no text nodes, so text values come only
            ' from real content.
            XR = New XmlTextReader(TheFFn)
            XR.XmlResolver = Nothing
            XR.WhitespaceHandling = WhitespaceHandling.Significant

            ' File number 2 is the output. In combined mode it is opened on the first pass, the
            ' template included, and stays open through every pass; HdrWrittenBol is reset so
            ' WriteRecs writes one header line per opened file.
            If Not OutputFileOpened Then
                FileOpen(2, OutFFn, OpenMode.Output)
                OutputFileOpened = True
                HdrWrittenBol = False
            End If
            FilesDone = FilesDone + 1

            ' The first operand is always true, so every pass, the template included, goes through
            ' DoTheOrderFile.
            If (1 = 1) Or (FileNdx > -1) Then
                If DoTheOrderFile() Then
                    FnDebug("Orders Done OK ")
                    ' In per-file mode the output is closed and renamed after each input file.
                    If DoEachFileSeparatelyBol And FileNdx >= 0 Then
                        ' In per-file mode each input gets its own output; the template pass is
                        ' excluded by the FileNdx test, so its rows stay in the file opened for it
                        ' and go on into the first input's output.
                        If OutputFileOpened Then
                            FileClose(2)
                        End If
                        OutputFileOpened = False
                        NameEachFileOutput(FileNdx)
                        ' Rename errors are caught here rather than jumping to L4, so a failed
                        ' rename gives status 20 and the loop goes on to the next file.
                        On Error Resume Next
                        My.Computer.FileSystem.RenameFile(OutFFn, OutFnDone)
                        Ern = Err.Number
                        Erd = Err.Description
                        On Error GoTo L4
                        FnDebug("Renaming " & OutFFnDone & Ern & " " & Erd)
                        If Ern = 0 Then
                            StatusWrite("0,OK ", OpenMode.Output, True, True, 3)
                        Else
                            StatusWrite("20, Rename failed " & OutFFnDone & " " & Ern & " " & Erd, OpenMode.Output, True, True, 3)
                        End If
                    End If
                Else
                    ' DoTheOrderFile returns False only when its handler falls through, and Msg
                    ' then holds its error text. Its handler has already stored the message and
                    ' grown ErrAR, so this line fills the new last slot: ErrAR {""} becomes {msg,
                    ' msg & file}.
                    FnDebug("Do the Order Failed")
                    StatusWrite("12,Failure " & Msg, OpenMode.Output, True, True, 3)
                    ErrAR(UBound(ErrAR)) = Msg & " " & TheFFn
                    ' With StopOnErr the sub returns at once, so the output is neither closed nor
                    ' renamed and stays under its "~" name.
                    If StopOnErr Then
                        Exit Sub
                    End If
                End If
            End If
L3:
            ' Each pass closes its reader here, the skipped template pass included, before the
            ' next file is opened.
            If XR IsNot Nothing Then XR.Close()
            If FileNdx = -1 And TagLastPerFileAR IsNot Nothing Then
                ' the template gives the header tags for the real files
                TagsFnAR = TagLastPerFileAR
            End If
        Next

        ' AnyErrors is set by DoTheOrderFile's handler. All stored messages are joined with
        ' spaces, shown, written as status 16, and the process ends, so in combined mode the
        ' working file is never renamed.
        If AnyErrors Then
            Dim FirstErr As Boolean = True
            Dim LastErr As Boolean = True
            Msg = ""
            For i1 = 0 To UBound(ErrAR)
                If i1 > 0 Then
                    FirstErr = False
                End If
                If i1 = UBound(ErrAR) - 1 Then
                    LastErr = True
                End If
                Msg = Msg & ErrAR(i1) & " "
                WhereAt = "StatusWrite " & FirstErr & " " & LastErr
            Next
            If Msg <> "" Then
                FnDebug(Msg)
                MsgBox(Msg)
                StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
            End If
            WhereAt = "ErrAR "
            End
        End If

        ' In combined mode the single output is closed and renamed only after every pass, giving
        ' status 0, or 20 when the rename fails.
        If Not DoEachFileSeparatelyBol Then
            FileClose(2)
            OutputFileOpened = False
            On Error Resume Next
            My.Computer.FileSystem.RenameFile(OutFFn, OutFnDone)
            Ern = Err.Number
            Erd = Err.Description
            On Error GoTo L4
            FnDebug("Renaming (2) " & OutFFnDone & " " & Ern & " " & Erd)
            If Ern = 0 Then
                StatusWrite("0,OK ", OpenMode.Output, True, True, 3)
            Else
                StatusWrite("20, Rename (2) failed " & OutFFnDone & " " & Ern & " " & Erd, OpenMode.Output, True, True, 3)
            End If
        End If

        ' Closes an output left open, such as one opened for the template pass in per-file mode
        ' with no input pass after it.
        If OutputFileOpened Then
            FileClose(2)
            OutputFileOpened = False
        End If
        FnDebug("Complete AnyErrors=" & AnyErrors & " " & UBound(ErrAR))
        Exit Sub
' Error 55 (file already open) and 75 (path or file access error) let the user free the file; Yes
' resumes at the failing statement. Any other error, or No, writes status 16 and ends. The later
' handlers follow the same pattern.
L4:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Err=" & Ern & " " & Erd
        FnDebug("ErrX " & Msg)
        If MyTesting Then
            Stop
            Resume
        End If
        If (Ern = 55) Or (Ern = 75) Then
            Msg = "File in Use: A file is being locked by another process. Continue?" & vbCrLf & "Please free file then click on YES, No will terminate" & vbCrLf & Msg
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        StatusWrite("16,Error " & Msg, OpenMode.Output, True, True, 3)
        End
    End Sub

    '**********************************************************************************************************************************
    Private Function DoExtraTagStuff1(ByRef myNodeAR As String(), ByRef myExtraDataNodeRepStrAR As String(), ByRef NodeStartTag As String, ByRef NodeEndTag As String,
                                      ByRef MyNodeNdx As Short, ByRef MyNodePtr As Short, ByRef myNewXML As String,
                                      ByRef myExtraStr As String, Optional ByRef pOutReason As String = "")

        ' reads the whole file, cuts it into order nodes and lets DoExtraTagStuffDoThisNode2
        '   replace the extra data of each node; the new XML comes back in myNewXML

        Dim i1 As Int32 = 0
        ' Error handler L0 follows DoTheFiles' pattern; the node arrays start at 31 slots each and
        ' grow together by 20 as nodes are found.
        Dim i2 As Int32 = 0
        Dim stop_TagStr1 As String = ""
        Dim S As String = ""
        Dim ss As String = ""

        On Error GoTo L0

        ReDim myNodeAR(30)
        ReDim myExtraDataNodeRepStrAR(30)

        ' The collection is emptied for each file, because a key repeated on Add raises an error
        ' and order ids from an earlier file would collide.
        CollectionClear(ExtraTagCol)

        ' first read whole file
        S = ""
        ' Encoding is taken from the reader after ReadToEnd, when it reflects the encoding the
        ' reader detected for the file.
        Dim fs As New FileStream(TheFFn, FileMode.Open, FileAccess.Read)
        Dim Reader As New StreamReader(fs)
        S = Reader.ReadToEnd()
        Encoding = Reader.CurrentEncoding
        L1 = Len(S)

        ' EndOfHdr is the count of characters before the first order start tag, measured before
        ' line breaks are removed. Example: "<a><Order>" gives InStr 4 and EndOfHdr 3; with no
        ' start tag InStr gives 0, EndOfHdr is -1 and the run ends.
        Dim EndOfHdr As Integer = InStr(S, NodeStartTag) - 1
        Reader.Close()
        fs.Close()

        ' Removing CR, LF and tabs makes each node one line and lets the tag searches below match
        ' across line breaks; positions taken after this no longer line up with EndOfHdr.
        S = Replace(Replace(Replace(Replace(S, vbCrLf, ""), vbCr, ""), vbLf, ""), vbTab, "")

        If EndOfHdr < 0 Then
            Msg = "Bad XML, End Of Header not found"
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
            CloseEnd()
            End
        End If

        ' scan back for the last order end tag
        For i1 = Len(S) To EndOfHdr Step -1
            stop_TagStr1 = "</" & OrderNodeName
            If Mid(S, i1, Len(stop_TagStr1)) = stop_TagStr1 Then
                i1 = i1 - 1
                Exit For
            End If
        Next

        ' StartPtr is module-level. Each round finds the next start tag from StartPtr, then its
        ' end tag, keeps both, and moves StartPtr to the end tag. Example: start at 10, end tag
        ' "</Order>" at 50 gives a node of 48 characters, and the next search starts at 50. The
        ' loop stops when no start tag remains and leaves StartPtr at 0, which DoTheOrderFile and
        ' DoTheAttributes test to set it again.
        StartPtr = 1
        While (StartPtr > 0) And (StartPtr < Len(S))
            i2 = 0
            i1 = InStr(StartPtr, S, NodeStartTag)
            ' A missing start or end tag is fatal only on the first search; later misses just end
            ' the loop.
            If i1 = 0 And StartPtr = 1 Then
                Msg = "Bad XML cannot find node start"
                StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
                CloseEnd()
            End If

            If i1 > 0 Then
                i2 = InStr(i1, S, NodeEndTag)
                If i2 = 0 And StartPtr = 1 Then
                    Msg = "Bad XML cannot find node end"
                    StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
                    CloseEnd()
                End If
            End If

            If i1 > 0 And i2 > 0 Then
                ' found both tags, save the node
                ss = Mid(S, i1, (i2 - i1) + Len(NodeEndTag))
                ' ExtraTagPrefix keeps the text before the first node; it is set only while empty
                ' and is not cleared between files.
                If ExtraTagPrefix = "" Then
                    ExtraTagPrefix = Left(S, i1 - 1)
                End If

                If MyNodeNdx > UBound(myNodeAR) Then
                    ReDim Preserve myNodeAR(MyNodeNdx + 20)
                    ReDim Preserve myExtraDataNodeRepStrAR(MyNodeNdx + 20)
                End If

                B = ss.Contains(ExtraTag)

                myNodeAR(MyNodeNdx) = ss
                MyNodeNdx = MyNodeNdx + 1

                StartPtr = i2
            Else
                StartPtr = 0
            End If
        End While

        Dim testStr As String = ""

        ' DoExtraTagStuffDoThisNode2 overwrites myNewXML for each node, so the results are
        ' gathered in testStr: two nodes give the first rebuilt node followed by the second.
        For MyNodePtr = 0 To MyNodeNdx - 1
            Dim myETStr As String = ""
            Dim MyNodeStr As String = myNodeAR(MyNodePtr)
            DoExtraTagStuffDoThisNode2(MyNodeStr, MyNodePtr, myExtraDataNodeRepStrAR, myNewXML, myExtraStr, myETStr)
            testStr = testStr & myNewXML
        Next

        ' return the string in the byRef argument for calling proc
        myNewXML = testStr

        DoExtraTagStuff1 = True
        FnDebug("Do Extra Tag Stuff 1 Exit " & DoExtraTagStuff1 & " " & pOutReason)
        Exit Function
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do This Node Err=" & Ern & " " & Erd
        FnDebug("ErrX " & Msg)
        If MyTesting Then
            Stop
            Resume
        End If
        If (Ern = 55) Or (Ern = 75) Then
            Msg = "File in Use: A file is being locked by another process. Continue?" & vbCrLf & "Please free file then click on YES, No will terminate" & vbCrLf & Msg
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        StatusWrite("16,Error " & Msg, OpenMode.Output, True, True, 3)
        End
    End Function


    ''' <summary>
    ''' For one order node: reads its OrderID and InvoiceNumber, cuts out the first block enclosed
    ''' by the extra tag, puts a marker element in its place and has DoExtraTagStuffCOQ3 flatten the
    ''' block. The flattened tab string is stored in ExtraTagCol under the order id and in the
    ''' per-node array, and the module-level header and data arrays take this node's results. It
    ''' returns True whether or not the node had a block; a failed flattening ends the run with
    ''' status 12.
    ''' </summary>
    Private Function DoExtraTagStuffDoThisNode2(ByRef pMyNodeStr As String, ByRef MyNodePtr As Short, ByRef myExtraDataNodeRepStrAR As String(), ByRef myNewXML As String, ByRef myExtraStr As String,
                                                Optional ByRef pOutReason As String = "") As Object

        ' one order node: find the extra tag, replace it by a marker and collect its data by order id

        Dim i1 As Int32 = 0
        Dim i2 As Int32 = 0
        Dim S1 As String = ""
        Dim S As String = ""
        Dim COQReason As String = ""

        On Error GoTo L0

        S = pMyNodeStr
        ' Only an opening tag written exactly as "<" & ExtraTag & ">" is found; the same tag
        ' carrying attributes gives i1 = 0 and the node passes through unchanged.
        i1 = InStr(S, "<" & ExtraTag & ">")

        ExtraTagData = "" ' clear from previous node

        ' read the header stuff for OrderID InvoiceNumber
        theOrderID = GetTagData(S, "<OrderID>")
        TheInvoiceNumber = GetTagData(S, "<InvoiceNumber>")
        Dim TheHdrARX As String() = Nothing
        Dim TheDataARY As String(,) = Nothing
        Dim TheDataNdx As Integer = 0
        If i1 > 0 Then
            S1 = "</" & ExtraTag & ">"
            ' The search for the closing tag starts just past the opening one. Example: ExtraTag
            ' "Q" at i1 5 spans 5 to 7, so the search starts at 8; for "<Q>x</Q>" the close is
            ' found at 9, i2 becomes 13, and ExtraTagData is the 8 characters "<Q>x</Q>", both
            ' tags included.
            i2 = InStr(i1 + Len(ExtraTag) + 2, S, S1)
            If i2 <> 0 Then
                i2 = i2 + Len(S1)
                ExtraTagData = Mid(S, i1, i2 - i1)
                ' The first block seen in the run is kept as ExtrTagTemplateStr and is not
                ' replaced by later ones.
                If ExtrTagTemplateStr = "" Then
                    ExtrTagTemplateStr = ExtraTagData
                End If
                myNewXML = Left(S, i1 - 1) & "<LorveTorExtraDataHere/>" & Mid(S, i2)
                ' Changing TheFFn here is what makes DoTheFiles write and then parse the reduced
                ' _x2 file for this pass.
                If Not TheFFn.EndsWith("_x2.xml") Then
                    TheFFn = TheFFn & "_x2.xml"
                End If
                ' ExtraTagTags sets the starting size of the header and data arrays inside
                ' DoExtraTagStuffCOQ3; the "<", ">", "</" and "/>" arguments are the tag
                ' delimiters it searches for.
                If Not DoExtraTagStuffCOQ3(ExtraTagData, TheHdrARX, TheDataARY, TheDataNdx, ExtraTagTags, myExtraStr, "<", ">", "</", "/>", COQReason) Then
                    Msg = "Check out Questions failed " & COQReason
                    FnDebug(Msg)
                    StatusWrite("12," & Msg, OpenMode.Output, True, True, 3)
                    CloseEnd()
                Else
                    ' A node without an OrderID gets no entry in the collection, so WriteRecs
                    ' cannot find its extra data by key; an order id seen twice raises an error on
                    ' Add and ends the run through L0.
                    If theOrderID <> "" Then
                        ExtraTagCol.Add(myExtraStr, theOrderID)
                    End If
                    myExtraDataNodeRepStrAR(MyNodePtr) = myExtraStr
                    ' Both branches assign the same values, so after the loop in DoExtraTagStuff1
                    ' the module-level arrays hold the results of the last node that had a block.
                    If (ExtraTagHdrAR Is Nothing) Then
                        ExtraTagHdrAR = TheHdrARX
                        ExtraTagDataAR = TheDataARY
                        ExtraTagNdx = TheDataNdx
                    Else
                        ExtraTagHdrAR = TheHdrARX
                        ExtraTagDataAR = TheDataARY
                        ExtraTagNdx = TheDataNdx
                    End If
                End If
            End If
            DoExtraTagStuffDoThisNode2 = True
        Else
            ' A node with no block is kept as it is and still counts as a success; the reason is
            ' only logged.
            myNewXML = pMyNodeStr
            pOutReason = "Do Extra Tag Stuff Do this node 2  - No Extra Data " & ExtraTag
            FnDebug("Do Extra Tag Suff Do This node 2 " & pOutReason)
            DoExtraTagStuffDoThisNode2 = True
        End If

        FnDebug("Do This sNode Extra Tag Exit " & DoExtraTagStuffDoThisNode2 & " " & pOutReason)
        Exit Function
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Extra Tag Stuff Do This Node2 Err=" & Ern & " " & Erd
        FnDebug("ErrX " & Msg)
        If MyTesting Then
            Stop
            Resume
        End If
        If (Ern = 55) Or (Ern = 75) Then
            Msg = "File in Use: A file is being locked by another process. Continue?" & vbCrLf & "Please free file then click on YES, No will terminate" & vbCrLf & Msg
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
        End If
        StatusWrite("16,Error " & Msg, OpenMode.Output, True, True, 3)
        End
    End Function
    '******************************************************************************************************


    Private Function WriteRecs(Optional ByRef pOutReason As String = "") As Boolean
        ' Here we're writing all accumulated records, one row per item

        Dim S As Integer
        ' Writes the rows for one order: an optional header line first, then one row per item,
        ' each row built from the order values with the item's values laid over them and the extra
        ' columns inserted. The Static values persist across calls and across files: iET and
        ' HaveOrderID are found once, from the first header line.
        Dim Column As Integer
        Dim iBToAdd As Integer
        Dim X As Integer
        Dim aa As String = ""
        Dim ItemPtr As Integer = 0
        Static iET As Short = 0
        Dim myETSar As String() = Nothing
        Dim myETSarCnt As Integer = 0
        Dim myETHdrStr As String = Join(ExtraTagHdrAR, "|")
        Dim ExtraTagStr As String = ""
        Static LastRec As String = ""
        Static HaveOrderID As Short = -3
        Dim P2 As Long

        On Error GoTo L1

        ' With an extra tag set but no extra data parsed, no rows are written and the function
        ' returns False, its default.
        If ExtraTag <> "" Then
            If ExtraTagDataAR Is Nothing Then
                pOutReason = "Write Recs ET but Data AR is nothing "
                GoTo L0
            End If
        End If

        ' ItemsCnt is -1 when the order had no items tag, so the loop does not run and such an
        ' order writes nothing.
        For ItemPtr = 0 To ItemsCnt

            Dim sar As String() = New String(UBound(ItemsRecAR)) {}
            Dim xsar As String() = New String(UBound(RecAR)) {}

            For Column = 0 To UBound(ItemsRecAR)
                sar(Column) = ItemsRecAR(Column, ItemPtr)
            Next

            ' the record values with this item's values laid over them
            For Column = 0 To UBound(ItemsRecAR)
                ' Item slots never written stay Nothing and keep the order value. Example: RecAR
                ' (id1, Ann, "") with item column 2 holding SKU5 gives the row (id1, Ann, SKU5).
                xsar(Column) = RecAR(Column)
                If ItemsRecAR(Column, ItemPtr) IsNot Nothing Then
                    aa = ItemsRecAR(Column, ItemPtr)
                    Ss = xsar(Column)
                    xsar(Column) = ItemsRecAR(Column, ItemPtr)
                End If
            Next

            sAR2 = Split(Join(RecAR, vbTab) & Join(xsar, vbTab), vbTab)

            If HdrWrittenBol = False Then
                ' the header line, once per output file
                sAR4 = TagLastPerFileAR
                ' sAR is the same array object as TagLastPerFileAR, not a copy, so writing the
                ' end-of-header marker at ThePtr changes TagLastPerFileAR too; after the template
                ' pass that array becomes TagsFnAR in DoTheFiles.
                sAR3 = TagsFnAR
                sAR2 = TagFNPerFileAR
                sAR = TagFNLastPerFileAR

                sAR = TagLastPerFileAR
                aa = sAR(ThePtr)
                sAR(ThePtr) = "LorveTorEndHdr"
                aa = Join(sAR, vbTab)

                ' Only a separator at the very start of the joined line is removed; the line is
                ' split on tabs, one header path per column.
                If Left(aa, 1) = NameSep Then
                    aa = Mid(aa, 2)
                End If

                Instance1Done = True

                If ExtraTag <> "" Then
                    myETSar = Split(aa, vbTab)
                    myETSarCnt = UBound(myETSar)

                    ExtraTagStr = "" ' this is our add if any
                    myETSar = Split(aa, vbTab)
                    myETSarCnt = UBound(myETSar)

                    ' one set of extra tag headers per extra tag set
                    For Column = 1 To ExtraTagSets
                        ' The extra header is ExtraTagSets copies of the header paths joined by
                        ' "|", whose bars turn into tabs before the insert. Example: paths Q! and
                        ' Q!Question! with 2 sets give four header columns.
                        ExtraTagStr = ExtraTagStr & myETHdrStr & vbTab
                    Next
                    ' The OrderID column is the first header ending in OrderID, searched only up
                    ' to the first empty header; the insert column iET is the first header ending
                    ' in "|" plus ItemsTag, so it is found only when the header paths use "|" as
                    ' separator.
                    If iET = 0 Then
                        If HaveOrderID < 0 Then
                            For S = 0 To UBound(myETSar)
                                If myETSar(S) = "" Then Exit For
                                If myETSar(S).EndsWith("OrderID") Then
                                    HaveOrderID = S
                                    Exit For
                                End If
                            Next
                        End If

                        ' the extra tag columns go in at the items tag
                        For S = 0 To UBound(myETSar)
                            If myETSar(S).EndsWith("|" & ItemsTag) Then
                                iET = S
                                Exit For
                            End If
                        Next
                    End If

                    ' The extra header columns go in at iET and the columns from there on move
                    ' right; when no items column was found, iET is 0 and the insert goes first.
                    aa = DoETAdds(Replace(ExtraTagStr, "|", vbTab), myETSar, myETSarCnt, sAR, iET)
                End If

                ' The header is written once per opened output file; DoTheFiles clears
                ' HdrWrittenBol whenever it opens one.
                If OutputFileOpened Then
                    PrintLine(2, aa)
                    HdrWrittenBol = True
                End If
            End If

            aa = Join(xsar, vbTab)

            If ExtraTag <> "" Then
                myETSar = Split(aa, vbTab)
                myETSarCnt = UBound(myETSar)

                P2 = UBound(ExtraTagDataAR, 2)
                ExtraTagStr = "" ' this is our add if any
                Dim ETptr1 As Int16 = 0
                Dim ETptr2 As Int16 = 0
                Dim ETEnd1 As Int16 = UBound(ExtraTagDataAR, 1)
                Dim ETEnd2 As Int16 = UBound(ExtraTagDataAR, 2)
                S2 = ""
                Dim KeyValStr As String = ""

                ' The row's OrderID value is the key into ExtraTagCol. A missing key raises an
                ' error that is caught inline, S2 stays empty, and the padding below then fills in
                ' all the sets as empty.
                If HaveOrderID > -1 Then
                    ' the extra data was saved by order id
                    KeyValStr = myETSar(HaveOrderID)

                    If KeyValStr <> "" Then
                        On Error Resume Next
                        S2 = ExtraTagCol(KeyValStr)
                        Ern = Err.Number
                        Erd = Err.Description
                        On Error GoTo L1

                        S = HowMany(S2, vbTab)
                        sAR = Split(S2, vbTab)
                        Column = CInt(S / ExtraTagTags)
                        iBToAdd = ExtraTagTags - S
                        S = HowMany(S2, vbTab)
                        Column = CInt(S / ExtraTagTags)
                        iBToAdd = ExtraTagSets - Column
                        ' pad the missing sets with tabs
                        Sss = StrDup(CInt(ExtraTagTags), vbTab)
                        ' Padding adds a block of ExtraTagTags tabs for each missing set. Example:
                        ' ExtraTagTags 3, ExtraTagSets 2 and a stored string with 3 tabs give
                        ' Column 1, so one block is added, making 6 tabs, which equals X and needs
                        ' no trimming.
                        For X = 1 To iBToAdd
                            S2 = S2 & Sss
                        Next
                        S = HowMany(S2, vbTab)
                        X = ExtraTagTags * ExtraTagSets
                        ' When the count still differs, extra fields are cut to X or tabs are
                        ' added, so the extra columns stay aligned with the header built above.
                        If S <> X Then
                            FnDebug("Write Recs count of t's <> expected " & S & " " & X)
                            If S > X Then
                                sAR = Split(S2, vbTab)
                                ReDim Preserve sAR(X - 1)
                                S2 = Join(sAR, vbTab)
                            Else
                                iBToAdd = X - S
                                S2 = S2 & StrDup(iBToAdd, vbTab)
                            End If
                        End If
                        ExtraTagStr = S2
                    End If
                End If

                ' Without a keyed string, values are read from ExtraTagDataAR, the arrays left by
                ' the last node that had extra data; indexes at or past its upper bounds give
                ' empty text.
                If ExtraTagStr = "" Then
                    For ETptr1 = 0 To ExtraTagSets - 1
                        For ETptr2 = 0 To ExtraTagTags - 1
                            If S2 = "" Then
                                If ETptr2 >= ETEnd1 Or ETptr1 >= ETEnd2 Then
                                    S2 = ""
                                Else
                                    S2 = ExtraTagDataAR(ETptr2, ETptr1)
                                End If
                            Else
                                ExtraTagStr = ExtraTagStr & S2 & vbTab
                            End If
                        Next
                    Next
                End If

                ' Without an items column the row is written without the extra columns, and the
                ' reason is only logged.
                If iET <= 0 Then
                    pOutReason = "Write Recs Extra Tags Item Ptr not found " & iET
                    FnDebug(pOutReason)
                Else
                    ' DoETAdds replaces sAR with the widened row; the returned text is split again
                    ' so xsar holds the final columns.
                    aa = DoETAdds(ExtraTagStr, myETSar, myETSarCnt, sAR, iET)
                    sAR = Split(aa, vbTab)
                    xsar = sAR
                End If
            End If

            HdrWrittenBol = True
            aa = Join(xsar, vbTab)
            ' A row whose fields are all empty is not written.
            If Replace(aa, vbTab, "") <> "" Then
                If (1 = 1) Or (aa <> LastRec) Then
                    ' A row is written when testing, when this is not the first order counted, or
                    ' in prefix mode when the current prefix is not q0, or in no-prefix mode with
                    ' a template name and not the first order. Example: prefix mode, OrderCnt 1
                    ' and SavePrefix q0 give no row.
                    If MyTesting Or Not (OrderCnt = 1) Or
                       (Not DontUsePrefixBol And SavePrefix <> "q0") Or
                       (DontUsePrefixBol And TemplateName <> "" And Not (OrderCnt = 1)) Then
                        If OutputFileOpened Then
                            PrintLine(2, aa)
                        End If
                    End If
                Else
                    FnDebug("Dup RecNodeVal " & vbCrLf & aa)
                End If
            End If
            ' WriteRecs returns True only when at least one item row was processed.
            WriteRecs = True
            LastRec = aa
        Next

L0:
        FnDebug("Write Recs " & WriteRecs & " " & pOutReason)
        Exit Function
L1:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Write Recs Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        pOutReason = Msg
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        CloseEnd()
    End Function

    ''' <summary>
    ''' The extra string is inserted at ETItemPtr, and every column from there on moves one
    ''' place right. Example: a, b, c with ETItemPtr 1 gives a, then the extra string, then b,
    ''' c. Sar is replaced with the new row, any spare slots join as empty fields, and the row
    ''' comes back as it is when there is nothing to add.
    ''' </summary>
    Private Function DoETAdds(ByRef myExtraTagData2Add As String, ByRef myETSar As String(), ByRef myETSarcnt As Integer,
                              ByRef Sar As String(), ByRef ETItemPtr As Int32, Optional ByRef pOutReason As String = "") As String
        ' insert the extra tag string into the row at ETItemPtr and join the row
        Dim I As Int32 = 0
        Dim I2 As Int32 = 0
        Dim ETAdd As String = ""
        Dim passString As String = ""

        On Error GoTo L1
        If myExtraTagData2Add <> "" Then

            ' Sar gets one slot per row column plus the header count; the extra string goes in as
            ' one element, and its own tabs become separate columns only when the row is joined
            ' and later split again.
            ReDim Sar(myETSarcnt + UBound(ExtraTagHdrAR))

            For I = 0 To UBound(myETSar)
                If I < ETItemPtr Then
                    I2 = I
                ElseIf I > ETItemPtr Then
                    I2 = I + 1
                ElseIf I = ETItemPtr Then
                    I2 = I + 1
                    ' The string is cleared once placed, so it is inserted a single time; with an
                    ' ETItemPtr past the last index nothing is inserted and the row comes back
                    ' unshifted.
                    If myExtraTagData2Add <> "" Then
                        Sar(I) = myExtraTagData2Add
                        myExtraTagData2Add = ""
                    Else
                        pOutReason = "ET no add dta "
                        FnDebug("Do ET Adds " & pOutReason)
                        GoTo L0
                    End If
                End If
                Sar(I2) = myETSar(I)
            Next
            ETAdd = Join(Sar, vbTab)
        Else
            ETAdd = Join(myETSar, vbTab)
        End If

        passString = ETAdd
L0:
        Return passString
L1:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do ET Adds Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If

        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        CloseEnd()
    End Function


    ''' <summary>
    ''' Walks every node of the file in XR, keeping a stack of open tag names and the column pointer
    ''' ThePtr. At each node it picks the column from earlier tag paths, stores the value through
    ''' DoStuff and the attributes through DoTheAttributes, and calls WriteRecs at each order
    ''' boundary and once more at the end. The per-file arrays are reset here, but OrderCnt,
    ''' SavePrefix and FirstPref keep their values across files, the template pass included. It
    ''' returns True when the whole file is read; an error stored by L6 and not resumed gives False.
    ''' </summary>
    Private Function DoTheOrderFile() As Boolean
        ' reads all nodes of the file, builds the tag names down to each level and the record values

        Dim I2 As Integer
        Dim TagNmLast As String

        On Error GoTo L6

        InItemsBol = False
        ThePtr = 0
        iET = 0
        InstanceId = "q"
        Instance1Done = False
        DoBumpBol = False
        ' Every per-file array starts with 201 slots; ItemsRecAR holds 11 items per column and
        ' grows in DoStuff.
        TagFNLastPerFileAR = New String(200) {}
        TagLastPerFileAR = New String(200) {}
        RecAR = New String(200) {}
        ItemRecPtr = 0
        iNodeCnt = 0
        ItemsCnt = -1
        ItemsRecAR = New String(200, 10) {}
        TagsCurrPerFileAR = New String(200) {}
        PtrsPerFileAR = New Integer(200) {}
        TagFNPerFileAR = New String(200) {}

        TagsCurrPerFileNdx = 0
        ThisTagNdx = -333
        InElementBol = False
        iNodeCnt = 0

        Dim I1 As Integer
        Dim aa As String
        Dim LocalNm As String
        Dim FnTagStr As String
        Dim sAR3Str As String
        Dim doit2 As Boolean = (StartTag = "")

        PrevName = ""
        PrevNodeType = -33

        Dim ElmLast As String
        Dim FinalWorkString As String
        Dim LastFndNdx As Integer
        Dim ThisNdx As Short

        '*************************************************************************************************************
        ' read all nodes; if a start tag is given we skip everything before it
        '*************************************************************************************************************
        While XR.Read()

            ' Until StartTag is met, nodes skip the work and go to L5, which still updates
            ' StartPtr and the last names seen.
            If doit2 = False Then
                If UCase(XR.Name) = UCase(StartTag) Then
                    doit2 = True
                Else
                    GoTo L5
                End If
            End If

            iNodeCnt = iNodeCnt + 1

            ThisPrefix = XR.Prefix

            ' a new prefix (or a new order node) starts the next order
            If (Not DontUsePrefixBol And ThisPrefix <> "" And Left(ThisPrefix, Len(OrderPrefix)) = OrderPrefix) Or
               (DontUsePrefixBol And XR.Name = OrderNodeName And Not (XR.NodeType = XmlNodeType.EndElement)) Then

                ' An order starts at a node whose prefix begins with OrderPrefix (prefix mode) or
                ' at an OrderNodeName node that is not an end tag. Example: OrderPrefix "q" and
                ' prefixes q0, q0, q1 raise OrderCnt at the first q0, if SavePrefix differed, and
                ' again at q1.
                MyPref = ThisPrefix

                If FirstPref = "" And MyPref <> "" Then
                    FirstPref = MyPref
                End If

                If (Not DontUsePrefixBol And ThisPrefix <> SavePrefix) Or
                   (DontUsePrefixBol And XR.Name = OrderNodeName) Then
                    OrderCnt = OrderCnt + 1
                End If
            End If

            TagNmLast = XR.Name

            LocalNm = ""
            FnTagStr = ""
            sAR3Str = ""
            TagNmLast = XR.LocalName

            ' each items tag starts a new item row
            If XR.LocalName.EndsWith(ItemsTag) And Not (XR.NodeType = XmlNodeType.EndElement) Then
                ' A new item rewinds ThePtr to ItemRecPtr, the first item column, and clears RecAR
                ' from there, so every item's values land in the same columns. Example: ItemRecPtr
                ' 12 clears slots 12 to 199. EndsWith means any tag ending in ItemsTag counts.
                ItemsCnt = ItemsCnt + 1
                If ItemsEndPtrNotUSed = 0 And ThePtr <> 0 Then
                    ItemsEndPtrNotUSed = ThePtr
                End If
                If ItemRecPtr <> 0 Then
                    ThePtr = ItemRecPtr
                    For I2 = ThePtr To UBound(RecAR) - 1
                        RecAR(I2) = ""
                    Next
                End If
            End If

            If SavePrefix <> "" Or DontUsePrefixBol Then
                If (Not DontUsePrefixBol And ThisPrefix <> SavePrefix And ThisPrefix <> "" And SavePrefix.StartsWith(OrderPrefix)) Or
                   (DontUsePrefixBol And XR.Name = OrderNodeName) Then
                    ' end of an order, write its rows
                    WriteRecs()
                    ' After the previous order's rows are written, RecAR and ItemsRecAR are
                    ' cleared with their bounds kept and ThePtr goes back to StartPtr. In
                    ' no-prefix mode this happens at both the start and the end tag of every order
                    ' node; a call with nothing gathered writes no rows, because ItemsCnt is -1.
                    ReDim RecAR(UBound(RecAR))
                    ReDim ItemsRecAR(UBound(ItemsRecAR, 1), UBound(ItemsRecAR, 2))
                    ItemsCnt = -1
                    If StartPtr > 0 Then
                        ThePtr = StartPtr
                    End If
                ElseIf Left(SavePrefix, Len(OrderPrefix)) = OrderPrefix And TagNmLast <> "" And InItemsBol And Not (XR.NodeType = XmlNodeType.EndElement) Then
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    sAR3Str = Join(sAR3, "|")
                    LocalNm = XR.LocalName
                    For I2 = 0 To UBound(TagFNPerFileAR)
                        If TagFNPerFileAR(I2) = "" Then Exit For
                        FnTagStr = TagFNPerFileAR(I2)
                        If sAR3Str = FnTagStr And Right(LocalNm, Len(ItemsTag)) = ItemsTag Then
                            Exit For
                        End If
                    Next
                End If
            End If

            If ThisPrefix <> "" Then
                ' SavePrefix is the last non-empty prefix seen; it is compared with the next
                ' node's prefix to detect a change of order.
                SavePrefix = ThisPrefix
            End If

            If Not (XR.NodeType = XmlNodeType.Attribute) And AttrNmCnt > 0 Then
                AttrNmCnt = 0
            End If

            ' an empty element has no end tag, close it here
            If PseudoEndTagBol Then
                ' An empty element such as <a/> produces no end tag node, so the stack entry
                ' pushed for it is popped at the node after it; the guard keeps the index from
                ' going below 0.
                If TagsCurrPerFileNdx <> 0 Then
                    TagsCurrPerFileNdx = TagsCurrPerFileNdx - 1
                End If
                TagsCurrPerFileAR(TagsCurrPerFileNdx) = ""
            End If
            PseudoEndTagBol = False

            TagNmLast = UCase(XR.Name)
            If TagNmLast = UCase(ItemsTag) And XR.NodeType = XmlNodeType.Element Then
                If Not InItemsBol And ItemRecPtr = 0 Then
                    ' ItemRecPtr is set at the first items element of the file and stays for the
                    ' rest of the file.
                    ItemRecPtr = ThePtr
                End If
                InItemsBol = True
            End If

            If TagLast <> "" Then
                HdrLast = TagLast
            End If

            Select Case XR.NodeType

                Case XmlNodeType.EndElement
                    TagNmLast = XR.Name
                    ' End tags pop the stack, except those named sXXoap, which were never pushed;
                    ' leaving a tag whose name contains ItemsTag ends item gathering.
                    If XR.Name <> "sXXoap" And XR.LocalName <> "sXXoap" And XR.Prefix <> "sXXoap" Then
                        TagsCurrPerFileNdx = TagsCurrPerFileNdx - 1
                        TagsCurrPerFileAR(TagsCurrPerFileNdx) = ""
                        If InStr(UCase(XR.Name), UCase(ItemsTag)) > 0 Then
                            InItemsBol = False
                        End If
                    End If

                    InElementBol = False
                    InCDATABol = False

                Case XmlNodeType.Text
                    ' Text gets the bump so DoStuff stores it in the column of the element just
                    ' above it.
                    RecNodeVal = XR.Value
                    InElementBol = False
                    DoBumpBol = True

                Case XmlNodeType.CDATA
                    RecNodeVal = XR.Value
                    InElementBol = False
                    DoBumpBol = True
                    InCDATABol = True

                Case XmlNodeType.Attribute
                    AttrNmCnt = AttrNmCnt + 1
                    sAR = Split(TagLast, ":")
                    I1 = UBound(sAR)
                    If I1 > 0 Then
                        If sAR(0) = XMLNS And sAR(1) <> "sXXoap" Then
                            ' make this the prefix, just one prefix allowed
                            MyPref = sAR(1)
                            TagLast = sAR(0)
                        End If
                    End If

                Case XmlNodeType.ProcessingInstruction
                    TagLast = XR.Name
                    RecNodeVal = XR.Value

                Case XmlNodeType.Comment
                    RecNodeVal = XR.Value

                Case XmlNodeType.XmlDeclaration

                Case XmlNodeType.Document

                Case XmlNodeType.DocumentType
                    TagLast = XR.Name
                    RecNodeVal = XR.Value

                Case XmlNodeType.EntityReference
                    TagLast = XR.Name

                Case XmlNodeType.Element
                    ' Element is a tag, it has two parts (or more) a name and it's value
                    InElementBol = True
                    ' TagLast keeps the element's qualified name; the prefix is removed only when
                    ' it matches MyPref.
                    TagLast = XR.Name
                    RecNodeVal = ""

                    ElmLast = TagLast
                    NoOfAttribs = 0
                    TagLast = ElmLast

                    If (ThisPrefix <> "") And (ThisPrefix = MyPref) Then
                        ' Example: prefix q1 and TagLast "q1:Total" give "Total", taken from the
                        ' character after the colon.
                        TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
                    End If

                    If (XR.Name <> "sXXoap") And (XR.LocalName <> "sXXoap") And (XR.Prefix <> "sXXoap") Then
                        ' PtrsPerFileAR records the stack depth at each column; both arrays grow
                        ' by 10 when full.
                        If TagsCurrPerFileNdx > UBound(TagsCurrPerFileAR) Then
                            ReDim Preserve TagsCurrPerFileAR(TagsCurrPerFileNdx + 10)
                        End If
                        If ThePtr > UBound(PtrsPerFileAR) Then ReDim Preserve PtrsPerFileAR(ThePtr + 10)
                        PtrsPerFileAR(ThePtr) = TagsCurrPerFileNdx
                        TagsCurrPerFileAR(TagsCurrPerFileNdx) = TagLast
                        TagsCurrPerFileNdx = TagsCurrPerFileNdx + 1
                    End If

                    ThisTagNdx = -355

                    ' find the column where this full tag name was seen before
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ' The stack joined with "|" gives the full name of the current element.
                    ' Example: stack Order, Items, Item gives "Order|Items|Item". A match among
                    ' the earlier full names moves ThePtr forward, never back; from the second
                    ' order on, a path containing an entry of the exclusion list leaves ThePtr
                    ' where it is.
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
                    FinalWorkString = Join(WorkNnsAllPerFileAR, "|")
                    LastFndNdx = 0

                    ThisNdx = 0
                    For ThisNdx = 0 To UBound(TagFNLastPerFileAR)
                        FnTagStr = TagFNLastPerFileAR(ThisNdx)
                        If FnTagStr = "" Then Exit For
                        If FinalWorkString = FnTagStr Then
                            If TagLast <> ItemsTag Then
                                Dim HasExc As Boolean = True
                                If OrderCnt > 1 Then
                                    If DontUseTheseTagsForLookup <> "" Then
                                        For I2 = 0 To UBound(DontUseTheseTagsForLookupAR)
                                            If InStr(FinalWorkString, DontUseTheseTagsForLookupAR(I2)) > 0 Then
                                                HasExc = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                ThisTagNdx = ThisNdx
                                If HasExc And (ThisNdx > ThePtr) Then
                                    ThePtr = ThisNdx
                                End If
                            End If
                        End If
                    Next

                    ' after the first order the template's tag names give the column
                    If OrderCnt > 1 Then
                        ' From the second order on, the template's header paths decide the column,
                        ' and here ThePtr can also move back; the first match wins, and the items
                        ' tag itself stops the search with no change.
                        For ThisNdx = 0 To UBound(TagsFnAR)
                            FnTagStr = TagsFnAR(ThisNdx)
                            If FnTagStr = "" Then Exit For
                            If FinalWorkString = FnTagStr And (TagLast = ItemsTag) Then
                                Exit For
                            End If
                            If FinalWorkString = FnTagStr Then
                                Dim UseIt As Boolean = True
                                If DontUseTheseTagsForLookup <> "" Then
                                    For I2 = 0 To UBound(DontUseTheseTagsForLookupAR)
                                        If InStr(FinalWorkString, DontUseTheseTagsForLookupAR(I2)) > 0 Then
                                            UseIt = False
                                            Exit For
                                        End If
                                    Next
                                End If
                                ThisTagNdx = ThisNdx
                                If UseIt Then
                                    ThePtr = ThisNdx
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    If ThisTagNdx <= 0 Then
                        ' An unknown path is recorded at the slot where the last lookup stopped.
                        ' Earlier empty slots get a placeholder, because the scans over these
                        ' arrays stop at the first empty entry.
                        If ThisNdx > UBound(TagFNPerFileAR) Then
                            ReDim Preserve TagFNPerFileAR(ThisNdx + 100)
                        End If
                        aa = Join(WorkNnsAllPerFileAR, "|")
                        TagFNPerFileAR(ThisNdx) = aa

                        If TagFNPerFileAR(ThisNdx) = "" Then
                            TagFNPerFileAR(ThisNdx) = "BlankAAA_" & ThisNdx
                        End If

                        Dim BlankNdx As Short = 0
                        For BlankNdx = 0 To ThisNdx - 1
                            If TagFNPerFileAR(BlankNdx) = "" Then
                                TagFNPerFileAR(BlankNdx) = "BlankAAA_" & BlankNdx
                            End If
                        Next

                        ThisTagNdx = ThisNdx + 1
                    End If

                    If FirstTag = "" Then
                        FirstTag = XR.Name
                    End If

                    ' here we are actually gathering the data
                    If XR.HasValue Then
                        ' Elements never carry a value in XmlTextReader, so this takes the else
                        ' branches: an empty element also marks the pop done at the next node.
                        RecNodeVal = XR.Value
                        DoBumpBol = True
                    ElseIf XR.IsEmptyElement Then
                        DoBumpBol = True
                        PseudoEndTagBol = True
                    Else
                        DoBumpBol = True
                    End If

            End Select

            ' DoStuff uses TagLast, RecNodeVal, DoBumpBol and NoOfAttribs as set above and clears
            ' them when it stores a value.
            DoStuff()

            DebLastTagPtr = ThePtr

            NoOfAttribs = 0

            ' after do stuff load the attributes of the element
            If XR.HasAttributes And XR.NodeType = XmlNodeType.Element Then
                ' Attributes are read after the element has taken its own column, so they occupy
                ' the columns after it; DoTheAttributes puts the reader back on the element before
                ' the next Read.
                DoTheAttributes(True)

                If (Right(XR.LocalName, Len(ItemsTag)) = ItemsTag) And Not (XR.NodeType = XmlNodeType.EndElement) Then
                    If ThePtr <> 0 Then
                        ItemsEndPtrNotUSed = ThePtr
                    End If
                End If
            End If

            If (StartTag <> "") And (UCase(XR.Name) = UCase(StartTag)) And (XR.NodeType = XmlNodeType.EndElement) Then
                '  this is where we hit the end tag, just exit (out of this loop}
                Exit While
            End If
L5:
            ' StartPtr is the column just before the first order node seen while it is 0;
            ' WriteRecs' callers reset ThePtr to it after each order.
            If StartPtr = 0 And XR.Name = OrderNodeName Then
                StartPtr = ThePtr - 1
            End If

            If XR.Name <> "" Then TheLastName = XR.Name

            If XR.Name <> "" Then
                PrevName = XR.Name
            End If

            PrevNodeType = XR.NodeType
        End While

        ' need one more record writing here to finish it off
        If SavePrefix = "" Then
            ' When no prefix was ever seen, ThePtr is reset before the final write; this only
            ' changes where WriteRecs places its end-of-header marker.
            If Not Instance1Done Then
                If HdrWrittenBol = False Then
                    If Left(TagNmLast, 1) = NameSep Then
                        TagNmLast = Mid(TagNmLast, 2)
                    End If
                    Instance1Done = True
                End If
                ThePtr = 0
            End If
        End If

        ' The last order has no following boundary to trigger its write, so it is written here.
        WriteRecs()

        Return True

L6:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Err=" & Ern & " " & Erd
        FnDebug("ErrX " & Msg)
        ' The message fills the last slot of ErrAR and the array grows by one for the next
        ' failure; DoTheFiles adds one more entry with the file name.
        ErrAR(UBound(ErrAR)) = Msg
        ReDim Preserve ErrAR(UBound(ErrAR) + 1)
        AnyErrors = True
        If MyTesting Then
            Stop
            Resume
        End If
        ' A parse error surfaces as error 5 with the reader's message; Yes resumes at the failing
        ' statement, No writes status 16 and ends. For other errors the function ends without a
        ' return value, which gives False.
        If Ern = 5 And InStr(Erd, "occurred while parsing") > 0 Then
            Msg = "Problem with file " & vbCrLf & TheFFn & vbCrLf & "some orders may be missing " & vbCrLf & vbCrLf & Msg
            FnDebug(Msg)
            retB = MsgBox(Msg & vbCrLf & "Attempt to Continue?", MsgBoxStyle.YesNo)
            If retB = MsgBoxResult.Yes Then
                Resume
            End If
            StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
            CloseEnd()
        End If
    End Function


    ''' <summary>
    ''' Turns each attribute of the current element into a column of its own when DoAttribs is on.
    ''' For each attribute the full name is the tag stack plus the attribute name, the value is
    ''' stored through DoStuff, and ThePtr moves on one column. The stack is restored afterwards and
    ''' NoOfAttribs is left at the attribute count for the next DoStuff call.
    ''' </summary>
    Private Function DoTheAttributes(Optional pBackToContent As Boolean = True) As Boolean
        Dim Column As Int16 = 0
        NoOfAttribs = 0

        If DoAttribs = False Then
            Return True
        End If

        On Error GoTo L0

        Dim AtCCnt As UShort
        Dim iRSave As Integer
        Dim ElmnNm As String = XR.Name

        TagLast = XR.Name

        Column = XR.NodeType

        ' When StartPtr is 0, the first order node with attributes sets it to the current column.
        If StartPtr = 0 And XR.Name = OrderNodeName Then
            StartPtr = ThePtr
        End If

        If (ThisPrefix <> "") And (ThisPrefix = MyPref) Then
            TagLast = Mid(TagLast, Len(ThisPrefix) + 2)
        End If

        ' each attribute becomes a column of its own under the element's tag names
        XR.MoveToFirstAttribute()
        ' Each attribute is pushed on the stack and stays there until the end, so the paths build
        ' on each other. Example: Order with id and date gives "Order|id" and then
        ' "Order|id|date".
        AtCCnt = XR.AttributeCount
        iRSave = TagsCurrPerFileNdx
        For Column = 0 To AtCCnt - 1
            ElmnNm = XR.Name
            RecNodeVal = XR.Value
            RecNodeVal = Replace(Replace(Replace(RecNodeVal, vbLf, ""), vbCr, ""), vbTab, "")

            TagLast = XR.Name
            sAR3 = Split(TagLast, ":")
            i3 = UBound(sAR3)
            If i3 > 0 Then
                ' make this the prefix, just one prefix allowed
                If sAR3(0) = XMLNS And XR.LocalName <> "sXXoap" Then
                    MyPref = XR.LocalName
                End If
            End If

            sAR3 = TagsCurrPerFileAR
            ReDim Preserve sAR3(TagsCurrPerFileNdx - 1)

            s = Join(sAR3, NameSep)

            If Left(s, 1) = NameSep Then
                s = Mid(s, 2)
            End If

            ' Attributes of a node that starts a new order in either mode get no name recorded,
            ' and only the placeholder is set if the slot is empty.
            If Not ((Not DontUsePrefixBol And ThisPrefix <> FirstPref And ThisPrefix <> "") Or
                    (DontUsePrefixBol And XR.Name = OrderNodeName)) Then
                Ss = ""

                If s <> "" Then
                    Ss = NameSep
                End If

                TagFNLastPerFileAR(ThePtr) = s & Ss & TagLast

                TagsCurrPerFileAR(TagsCurrPerFileNdx) = TagLast
                TagsCurrPerFileNdx = TagsCurrPerFileNdx + 1

                If ThePtr > UBound(PtrsPerFileAR) Then ReDim Preserve PtrsPerFileAR(ThePtr + 10)
                PtrsPerFileAR(ThePtr) = TagsCurrPerFileNdx

                If Left(TagFNLastPerFileAR(ThePtr), 1) = NameSep Then TagFNLastPerFileAR(ThePtr) = Mid(TagFNLastPerFileAR(ThePtr), 2)
            End If

            If TagFNLastPerFileAR(ThePtr) = "" Then
                TagFNLastPerFileAR(ThePtr) = "BlankAAA__" & ThePtr
            End If

            ' Inside an item the value is also stored in the item's column of ItemsRecAR, so
            ' WriteRecs can lay it over the order value.
            If InItemsBol Then
                ItemsRecAR(ThePtr, ItemsCnt) = RecNodeVal
            End If

            DoBumpBol = True
            Ss = RecNodeVal
            DoStuff()

            XR.MoveToNextAttribute()
        Next

        RecNodeVal = ""

        ' Every slot from the saved depth up to the current one is cleared, and the depth is
        ' restored to what the element had.
        For Column = iRSave To TagsCurrPerFileNdx
            TagsCurrPerFileAR(Column) = ""
        Next

        TagsCurrPerFileNdx = iRSave

        If pBackToContent Then
            XR.MoveToContent()
        End If

        ' The next DoStuff subtracts this count from its column. Example: element at column 10
        ' moves ThePtr to 11, two attributes use 11 and 12 and leave 13; the text then goes to 13
        ' - 1 - 2 = 10, the element's own column.
        NoOfAttribs = AtCCnt

        Return True

L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do The Attributes Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        End
    End Function

    ''' <summary>
    ''' Stores the current RecNodeVal into RecAR, and for items into ItemsRecAR, at the column given
    ''' by ThePtr, records that column's header path, and advances ThePtr. It does the storing only
    ''' when DoBumpBol is set, and it always clears NoOfAttribs.
    ''' </summary>
    Private Function DoStuff() As Boolean

        ' here all the work is done: the value goes to its column in the record and the item arrays
        '*****************************************************
        Dim S As Integer
        Dim I1 As Integer
        Dim tstItemCntL As Int32
        Dim tstItemCntU As Int32
        Dim aa As String
        Dim MyInt As Short = 0

        On Error GoTo L0

        ' All column arrays grow by 20 together when ThePtr reaches the end. ItemsRecAR is copied
        ' cell by cell, because ReDim Preserve can change only the last dimension.
        If ThePtr >= UBound(TagFNLastPerFileAR) Then
            ReDim Preserve TagFNLastPerFileAR(ThePtr + 20)
            ReDim Preserve RecAR(ThePtr + 20)
            ReDim Preserve TagLastPerFileAR(ThePtr + 20)
            Dim tempBigItemsRecAR As String(,) = ItemsRecAR
            ReDim ItemsRecAR(UBound(ItemsRecAR, 1) + 20, UBound(ItemsRecAR, 2))
            tstItemCntL = UBound(tempBigItemsRecAR, 1)
            tstItemCntU = UBound(tempBigItemsRecAR, 2)
            For S = 0 To tstItemCntL
                For I1 = 0 To tstItemCntU
                    ItemsRecAR(S, I1) = tempBigItemsRecAR(S, I1)
                Next
            Next
        End If

        ' Line breaks and tabs are removed from values, since a tab inside a value would split the
        ' output row.
        RecNodeVal = Replace(Replace(Replace(RecNodeVal, vbLf, ""), vbCr, ""), vbTab, "")

        hSar = Split(TagLast, ":")
        iHdr = UBound(hSar)

        If (iHdr > 0) And (ThisPrefix = MyPref) And (MyPref <> "") Then
            TagLast = hSar(1)
        End If

        sAR = Split(RecNodeVal, ":")
        iRec = UBound(sAR)

        ' A value starting with the current prefix and a colon keeps only the part after the first
        ' colon. Example: prefix q1 and value "q1:Paid" give "Paid".
        If (iRec > 0) And (Left(RecNodeVal, Len(ThisPrefix)) = ThisPrefix) And (ThisPrefix <> "") Then
            RecNodeVal = sAR(1)
        End If

        If TagFNLastPerFileAR(ThePtr) = "" Then
            ' get the string of tags currently available up to and including the current tag
            WorkNnsAllPerFileAR = TagsCurrPerFileAR
            ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)
            aa = Join(WorkNnsAllPerFileAR, NameSep)
        End If

        If DoBumpBol = True Then
            DoBumpBol = False

            If (XR.Name <> "sXXoap") And (XR.LocalName <> "sXXoap") And (XR.Prefix <> "sXXoap") And ((MyPref <> "") Or (MyPref = "")) Or
               ((XR.NodeType = XmlNodeType.Text) Or Not (XR.NodeType = XmlNodeType.CDATA)) Then

                ' Only element-type nodes whose prefix is the first one seen set the header:
                ' column 0 gets the bare tag name and later columns get the full stack path joined
                ' with NameSep; an empty header gets a placeholder.
                If (XR.NodeType <> XmlNodeType.Text AndAlso Not (XR.NodeType = XmlNodeType.CDATA)) And (ThisPrefix = FirstPref) Then
                    WorkNnsAllPerFileAR = TagsCurrPerFileAR
                    ReDim Preserve WorkNnsAllPerFileAR(TagsCurrPerFileNdx - 1)

                    If (ThisPrefix <> "") Then
                        sAR = Split(TagLast, ":")
                        I1 = UBound(sAR)
                        If I1 > 0 And ThisPrefix = MyPref And MyPref <> "" Then
                            TagLast = sAR(1)
                        End If
                    End If

                    aa = Join(WorkNnsAllPerFileAR, NameSep)
                    I1 = UBound(WorkNnsAllPerFileAR)

                    If (I1 > 0) And (Left(TagLast, Len(MyPref)) = MyPref) And (MyPref <> "") Then
                        TagLast = Mid(TagLast, Len(MyPref) + 2)
                    End If

                    If ThePtr > 0 Then
                        TagLastPerFileAR(ThePtr) = aa
                    Else
                        TagLastPerFileAR(ThePtr) = TagLast
                    End If
                End If

                If TagLastPerFileAR(ThePtr) = "" Then
                    TagLastPerFileAR(ThePtr) = "BlankAAA____" & ThePtr
                End If

                ' text and CDATA belong to the column of their element
                MyInt = 0
                ' Text and CDATA go to the column before ThePtr and leave ThePtr where it is (1 +
                ' -1). Example: <Name>Bob</Name> at column 5: the element stores "" at 5 and moves
                ' ThePtr to 6, then the text stores Bob at 5 and ThePtr stays 6.
                If (XR.NodeType = XmlNodeType.Text) Or (XR.NodeType = XmlNodeType.CDATA) Then
                    MyInt = -1
                End If

                ' The item dimension grows by 30 past the current item; ReDim Preserve is allowed
                ' here because it is the last dimension.
                If ItemsCnt > UBound(ItemsRecAR, 2) Then
                    ReDim Preserve ItemsRecAR(UBound(ItemsRecAR, 1), ItemsCnt + 30)
                End If

                If (ItemsCnt > -1) And (ItemsCnt <= UBound(ItemsRecAR, 2)) And (ThePtr + MyInt <= UBound(ItemsRecAR, 1)) Then
                    ItemsRecAR(ThePtr + MyInt - NoOfAttribs, ItemsCnt) = RecNodeVal
                End If

                Dim Column As Short = ThePtr + MyInt - NoOfAttribs

                V = XR.NodeType

                Dim tVal As String = RecAR(Column)
                If Column <= UBound(TagsFnAR) Then tVal = TagsFnAR(Column)

                RecAR(Column) = RecNodeVal

                ThePtr = ThePtr + (1 + MyInt)

                TagLast = ""
                RecNodeVal = ""
            End If

            ' A prefix made of InstanceId and a number gives the instance number. Example:
            ' "q3:Total" gives InstanceNo "3".
            If (iHdr > 0) And (Left(hSar(0), 1) = InstanceId) Then
                I1 = CInt(Val(Mid(hSar(0), 2)))
                InstanceNo = Mid(hSar(0), 2)
            End If
        End If

        NoOfAttribs = 0

        Return True

L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Do Stuff Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        End
    End Function


    ''' <summary>
    ''' Flattens one extra-data block of question elements into a header array of "!"-separated tag
    ''' paths (taken from the first question), a data array of trimmed values, and a tab-separated
    ''' string of all values. The block is first cut into question chunks by searching for the
    ''' closing question tag, then each chunk's tags are walked, with end tags taking a level off
    ''' the path. It returns True on success; when no closing question tag is found it writes status
    ''' 16 and returns False, which makes DoExtraTagStuffDoThisNode2 end the run.
    ''' </summary>
    Public Function DoExtraTagStuffCOQ3(ByVal pXML As String, ByRef pOutHdrAR As String(), ByRef pOutDataAR As String(,), ByRef pOutHdrNdx As Integer, ByRef pNoOfTags As Integer, ByRef pOutETStr As String,
                                        Optional pBeg As String = "<", Optional pEnd As String = ">", Optional pBegEnd As String = "</",
                                        Optional pNullTag As String = "/>", Optional ByRef pOutReason As String = "") As Boolean
        ' splits the checkout questions into a header array of tag paths and a data array of values,
        '   the values also come back tab separated in pOutETStr

        Dim Ptr1 As Int32 = 0
        Dim Ptr2 As Int32 = 0
        Dim DataEndPtr As Int32 = 0
        Dim HdrNdx As Short = 0
        Dim HdrHiNdx As Short = 0
        Dim TagEndPtr As Int32 = 0
        Dim Ptr0 As Int32 = 1
        Dim QEndPtr As Int32 = 0
        Dim TagBegPtr As Int32 = 0
        Dim TagNm As String = ""
        Dim SemiChar As String = "!"
        Dim NodeList As String() = Nothing
        Dim NodeCnt As Int32 = 0
        Dim NodeLastHdrName As String = ""
        Dim NodeLastDataName As String = ""
        Dim NodeStr As String = ""
        Dim TagVal As String = ""
        Dim FirstSubPath As String = ""
        Dim ArObj As String()
        Dim QuestCnt As Int32 = 0
        Dim HDR As String = ""

        On Error GoTo L3
        retB = 0
        QuestCnt = 0
        ReDim ArObj(QuestCnt + ExtraTagTags)
        Dim AllQuest As String = "</Question>"
        pOutETStr = ""
        ' The header, data and path arrays start with pNoOfTags + 1 slots; the data array grows as
        ' questions are added, and both arrays are cut to size at the end.
        ReDim pOutHdrAR(pNoOfTags)
        ReDim pOutDataAR(pNoOfTags, pNoOfTags)
        NodeList = New String(pNoOfTags) {}

        ' the first tag names the whole group
        Ptr1 = InStr(pXML, ">")

        ' The group name is the text of the first tag, assumed to start at position 1. Example:
        ' "<Qs><Question>..." gives Ptr1 5 and the name "Qs", so header paths start with "Qs!".
        If Ptr1 = 0 Then
            pOutReason = "Invalid XML end tag not found > - DETSCOQ3001960"
            retB = MsgBoxResult.Cancel
        Else
            NodeLastDataName = Mid(pXML, 2, Ptr1 - 2)
            NodeStr = pBegEnd & NodeLastDataName & pEnd
            Ptr2 = InStr(HDR, NodeStr)

            NodeLastHdrName = NodeLastDataName & SemiChar
            pOutHdrAR(0) = NodeLastHdrName
            HdrNdx = 1
            NodeList(0) = NodeLastDataName & SemiChar
            NodeCnt = 1

            Ptr0 = InStr(pXML, ">")
            Ptr0 = Ptr0 + 1
            Ptr1 = InStr(Ptr0, pXML, "<")
            Ptr2 = InStr(Ptr1 + 1, pXML, ">")
            ' Example: after "<Qs>" the next tag is Question, so FirstSubPath is "Qs!Question!";
            ' it must not be empty for the tag walk below.
            FirstSubPath = NodeLastHdrName & Mid(pXML, Ptr1 + 1, Ptr2 - Ptr1 - 1) & SemiChar

            ' cut the group into its questions
            While Not (Ptr0 = 0 Or Ptr0 > Len(pXML))
                ' Each chunk runs from Ptr0 to the end of the second closing question tag after
                ' it, so one chunk spans two such tags.
                Ptr1 = InStr(Ptr0, pXML, AllQuest)
                If QuestCnt > UBound(ArObj) Then
                    ReDim Preserve ArObj(QuestCnt + 20)
                End If
                If Ptr1 > 0 Then
                    QEndPtr = InStr(Ptr1 + 1, pXML, AllQuest)
                    If QEndPtr > 0 Then
                        QEndPtr = QEndPtr + Len(AllQuest)
                        ArObj(QuestCnt) = Mid(pXML, Ptr0, QEndPtr - Ptr0)
                        QuestCnt = QuestCnt + 1
                    End If
                    Ptr0 = QEndPtr
                    ' The loop ends when only the group's closing tag (spaces aside) is left, or
                    ' when no further closing question tag is found (Ptr0 = 0).
                    If Trim(Mid(pXML, Ptr0)) = pBegEnd & NodeLastDataName & pEnd Then
                        Exit While
                    End If
                Else
                    ' With no closing question tag left, L1 writes status 16 and the function
                    ' returns its default, False.
                    GoTo L1
                End If
            End While

            ReDim Preserve ArObj(QuestCnt)

            Dim QuestStr As String
            Dim QuestNdx As Integer
            QuestStr = ""
            QuestNdx = 0
            For QuestNdx = 0 To QuestCnt - 1
                ' Each question's values start with a tab, and each value adds its own trailing
                ' tab.
                pOutETStr = pOutETStr & vbTab
                QuestStr = ""
                HDR = ArObj(QuestNdx)
                Ptr1 = 1
                If NodeLastDataName = "" Then
                    NodeLastDataName = Mid(HDR, 2, Ptr1 - 2)
                    NodeStr = pBegEnd & NodeLastDataName & pEnd
                End If

                TagBegPtr = InStr(Ptr1, HDR, pBeg)
                While TagBegPtr <= Len(HDR) And TagBegPtr > 0
                    TagEndPtr = InStr(TagBegPtr, HDR, pEnd)
                    If TagEndPtr = 0 Then
                        GoTo L1
                    End If
                    TagNm = Trim(Mid(HDR, TagBegPtr + 1, TagEndPtr - TagBegPtr - 1))
                    If TagNm.StartsWith("/") Then
                        ' an end tag takes one level off the path
                        TagBegPtr = InStr(TagBegPtr + 2, HDR, pBeg)
                        ' An end tag drops the deepest path entry and rebuilds the current path
                        ' from what is left.
                        NodeList(NodeCnt - 1) = ""
                        NodeCnt = NodeCnt - 1
                        ReDim Preserve NodeList(NodeCnt)
                        NodeLastHdrName = Join(NodeList, SemiChar)
                    Else
                        NodeLastHdrName = NodeLastHdrName & TagNm & SemiChar
                        If FirstSubPath = "" Then
                            pOutReason = "Checkout Questions to Array - Repeat tag blank "
                            FnDebug(pOutReason)
                            StatusWrite("12," & pOutReason, OpenMode.Output, True, True, 3)
                            CloseEnd()
                        Else
                            ' Question!Answer! paths are not pushed, so the path stays at the
                            ' question level for the next tag.
                            If Not NodeLastHdrName.EndsWith("Question!Answer!") Then
                                If NodeCnt > UBound(NodeList) Then
                                    ReDim Preserve NodeList(NodeCnt + 20)
                                End If
                                NodeList(NodeCnt) = TagNm
                                NodeCnt = NodeCnt + 1
                            End If
                            ' An empty entry among the first NodeCnt path entries ends the
                            ' function at once with its default False.
                            For Ptr1 = 0 To NodeCnt - 1
                                If NodeList(Ptr1) = "" Then
                                    Exit Function
                                End If
                                If NodeLastHdrName = NodeList(Ptr1) Then
                                    Exit For
                                End If
                            Next
                        End If
                        S1 = NodeLastHdrName
                        ' the first question gives the header
                        If QuestNdx = 0 Then
                            ' Only the first question adds header paths, so the column layout
                            ' follows the first question's tags.
                            pOutHdrAR(HdrNdx) = NodeLastHdrName
                            HdrNdx = HdrNdx + 1
                            If HdrNdx > HdrHiNdx Then
                                HdrHiNdx = HdrNdx
                            End If
                        End If
                        ' The value is the text after "<" plus the tag name and one more character
                        ' up to the next "<", and DataEndPtr is where it starts. Example:
                        ' "<Answer>Yes</Answer>" gives "Yes", and the next tag search starts at
                        ' that value.
                        TagVal = GetTagData(HDR, pBeg & TagNm, TagBegPtr, "<", ">", DataEndPtr)
                        If QuestNdx > UBound(pOutDataAR, 1) Then
                            ReDim Preserve pOutDataAR(pNoOfTags, QuestNdx + 20)
                        End If
                        pOutDataAR(HdrNdx - 1, QuestNdx) = Trim(TagVal)
                        TagVal = Trim(TagVal)
                        pOutETStr = pOutETStr & TagVal & vbTab
                        L = Len(pOutETStr)
                        QuestStr = QuestStr & TagVal & SemiChar
                        Ptr1 = Ptr1 + 1
                        Ptr2 = InStr(Ptr1, HDR, pEnd)
                        TagBegPtr = InStr(DataEndPtr, HDR, pBeg)
                    End If
                    ' After a later question reaches an answer, the path is reset to group!tag!
                    ' with two entries, so the next question starts from the same level.
                    If NodeLastHdrName.EndsWith("Question!Answer!") Then
                        If QuestNdx > 0 Then
                            NodeLastHdrName = NodeLastDataName & SemiChar
                            NodeList = New String(pNoOfTags) {}
                            NodeLastHdrName = NodeLastDataName & SemiChar & TagNm & SemiChar
                            NodeList(0) = NodeLastDataName
                            NodeList(1) = TagNm
                            NodeCnt = 2
                        Else
                            If NodeCnt > UBound(NodeList) Then
                                ReDim Preserve NodeList(NodeCnt + 20)
                            End If
                        End If
                    End If
                End While
            Next

            ' The header array is cut to the highest count reached (at least one slot) and the
            ' data array to one column per question plus one.
            Ptr1 = HdrHiNdx
            If Ptr1 < 1 Then Ptr1 = 1
            ReDim Preserve pOutHdrAR(Ptr1 - 1)
            ReDim Preserve pOutDataAR(pNoOfTags, QuestCnt)
            pOutHdrNdx = HdrNdx
            DoExtraTagStuffCOQ3 = True
            Ptr1 = HowMany(pOutETStr, vbTab)
            GoTo L2

L1:
            StatusWrite("16,Cannot find Extra data tags ", OpenMode.Output, True, True, 3)

        End If

L2:
        Exit Function
L3:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Checkout Questions To Array Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        CloseEnd()
    End Function

    ''' <summary>
    ''' Ends the process at once; the callers write their status line before calling it.
    ''' </summary>
    Public Sub CloseEnd()
        End
    End Sub

    ''' <summary>
    ''' Returns the text that follows pFnd up to the next pEndDLM, starting the search at pStartLng,
    ''' and sets pOutPtr to where the value starts. When pFnd does not end with pEndTagDLM, one more
    ''' character is skipped for the closing "&gt;". Example: "&lt;OrderID&gt;55&lt;" searched with
    ''' "&lt;OrderID&gt;" gives "55". If the tag or the delimiter after it is not found, the result
    ''' is empty and pOutPtr is -33.
    ''' </summary>
    Public Function GetTagData(ByVal pS As String, ByVal pFnd As String, Optional ByVal pStartLng As Integer = 1, Optional ByVal pEndDLM As String = "<",
                               Optional ByVal pEndTagDLM As String = ">", Optional ByRef pOutPtr As Integer = -3) As String
        ' the text after the tag pFnd up to the next pEndDLM
        Dim Ptr1 As Integer = 0
        Dim Ptr2 As Integer = 0
        Dim TagVal As String = ""

        On Error GoTo L0
        pOutPtr = -33
        Ptr1 = InStr(pStartLng, pS, pFnd)
        If Ptr1 > 0 Then
            If Not pFnd.EndsWith(pEndTagDLM) Then
                Ptr1 = Ptr1 + Len(pFnd) + 1
            Else
                Ptr1 = Ptr1 + Len(pFnd)
            End If
            Ptr2 = InStr(Ptr1, pS, pEndDLM)
            If Ptr2 > 0 Then
                TagVal = Mid(pS, Ptr1, Ptr2 - Ptr1)
                pOutPtr = Ptr1
            End If
        End If
        Return TagVal
L0:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Tag Data Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWrite("16," & Msg, OpenMode.Output, True, True, 3)
        CloseEnd()
    End Function

    Public Function HowMany(ByRef pS As String, ByRef pFnd As String, Optional ByRef pWhere As String = Nothing, Optional ByRef pCaps As Boolean = True) As Short
        ' counts pFnd in pS, pWhere gets the positions
        Dim Ptr As Object = 1
        ' Counts pFnd in pS, case-insensitive unless pCaps is False, moving on one character after
        ' each hit, so matches may overlap: "aaa" holds "aa" twice. Example: "a" & tab & "b" & tab
        ' gives 2. When pWhere is not Nothing it collects the 1-based positions followed by
        ' commas, such as "2,4,". The result is a Short.
        Dim Cnt As Object = 0
        Dim tS As String = ""
        Dim tFnd As String = ""

        If Not IsNothing(pWhere) Then
            pWhere = ""
        End If
        tS = pS
        tFnd = pFnd
        If pCaps Then
            tS = UCase(tS)
            tFnd = UCase(tFnd)
        End If
        Do While Ptr <> 0
            Ptr = InStr(Ptr, tS, tFnd)
            If Ptr > 0 Then
                If Not IsNothing(pWhere) Then
                    pWhere = pWhere & Ptr & ","
                End If
                Cnt = Cnt + 1
                Ptr = Ptr + 1
            End If
        Loop
        HowMany = Cnt
    End Function

End Module
