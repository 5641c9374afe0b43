' Shared constants, global state and helper routines for the converter: command-line splitting and
' checking, date and time stamps, status-file and debug-log writing, substring counting and
' collection clearing. The routines share module-level globals. Error handlers store the number
' and description in Ern and Erd and build Msg, then either Stop under MyTesting or report through
' FnDebug, StatusWrite or StatusWriteBadEnd, several of which end the process. StatusWrite and
' FnDebug build file names from XMLPath and Pth, so those should be set before the first write.
' FnDebug holds messages in memory until Pth names an existing folder.
Imports IOF = System.IO.File


Module Common

    '***********************************************
    Public Const NIL As String = ""
    ''' <summary>
    ''' NL is the two-character carriage-return plus line-feed pair; t is a single tab character and
    ''' TS2 to TS4 repeat it.
    ''' </summary>
    Public Const NL As String = Microsoft.VisualBasic.ControlChars.CrLf
    Public Const SP As String = " "
    Public Const SP2 As String = "  "
    Public Const SP3 As String = "   "
    Public Const t As String = ChrW(9)
    Public Const TS2 As String = t & t
    Public Const TS3 As String = t & t & t
    Public Const TS4 As String = t & t & t & t

    ''' <summary>
    ''' Overwritten by every error handler in this module, so they describe only the most recent
    ''' failure.
    ''' </summary>
    Public Ern As Integer ' main error number
    Public Erd As String ' main error description
    Public Msg As String

    Public Const DateNil As Date = Nothing
    Public XSLTName As String
    Public DontUseNewRead As Boolean
    Public DontReplaceNewCtls As Boolean
    Public sAR() As String
    Public sAR2() As String
    Public sAR3() As String
    Public sAR4() As String
    Public sarCnt As Short
    Public sar2Cnt As Short
    Public sar3Cnt As Short
    ''' <summary>
    ''' Filled once at module start from the raw command line, which excludes the program name.
    ''' </summary>
    Public Args As String = Command()
    Public ArgsCnt As Short = -9
    Public ArgsAR() As String = Nothing
    Public ArgsPtr As Short = 0
    Public MyTesting As Boolean = False
    Public StatusFFn As String = ""
    Public DoReadXMLFile As Boolean = True
    Public OutFFn As String = ""
    Public Pth As String = ""
    Public ProdPath As String = ""
    Public CMDPath As String = ""
    Public XMLPath As String = ""
    Public StatusPath As String = ""
    Public retB As Integer = 0
    Public WhereAt As String = ""
    Public MyTokenId As String = ""
    Public TokenID As String = ""
    Public TheStore As String = ""
    Public ConvertFFn As String = ""
    Public NamesFFn As String = ""
    Public iniFn As String = "XMLConverter.ini"
    Public iniFFn As String = ""
    Public TheFFn As String = ""
    Public theStatus As String = ""

    Public B, B1, B2, B3 As Boolean
    Public D, D1, D2, D3, D4, D5 As Double
    Public L, L1, L2 As Long
    Public V, V1, V2, V3, V4, V5 As Object
    Public O, O1, O2, O3, O4, O5 As Object

    ''' <summary>
    ''' These are the two-character escape texts (backslash plus a letter), not the control
    ''' characters themselves.
    ''' </summary>
    Public Const NLc As String = "\" & "n" ' newline
    Public Const Tc As String = "\" & "t" ' tab
    Public Const CRc As String = "\" & "r" ' carriage return
    Public Const LFc As String = "\" & "l" ' line feed

    ''' <summary>
    ''' Numeric character references as text, for writing control characters into markup.
    ''' </summary>
    Public Const hCR As String = "&" & "#13;" ' html carriage return
    Public Const hLF As String = "&" & "#10;" ' html line feed
    Public Const hNL As String = hCR & hLF
    Public Const hT As String = "&" & "#9;" ' html tab

    ''' <summary>
    ''' End stops the process at once; On Error Resume Next keeps any failure here from reaching a
    ''' handler.
    ''' </summary>
    Public Sub CloseEnd()
        On Error Resume Next
        End
    End Sub

    ''' <summary>
    ''' Removes a "/DATA=value" token from pArgs, stores the key from that value in TokenID, and
    ''' splits the rest on pDLM into pArgsAR. The cleaned string is returned and written back to
    ''' pArgs. Append mode adds non-blank pieces after the first empty slot. The first word of the
    ''' full command line must then equal a number derived from today's date, or the process ends
    ''' unless MyTesting is set.
    ''' </summary>
    Public Function GetArgs(ByRef pArgsAR() As String, ByRef pArgs As String, ByRef pArgsCnt As Short, _
                         Optional ByVal pAppend As Boolean = False, Optional ByVal pDLM As String = "/") As String
        '****************************************
        Dim m, i As Integer
        Dim x As String
        Dim j, f, ArgsCntX, ArgsPtrX As Short
        Dim jX As Short
        Dim TempStr As String = ""
        Dim sTemp As String = ""
        Dim sTemp2 As String = ""

        x = pArgs

        On Error GoTo EH

        Dim sARX() As String = Nothing
        Dim sarCntX As Short = 0
        jX = 0
        ' sARX is split from the incoming pArgs before the /DATA= token is removed, so appended
        ' pieces still include that token.
        If pAppend Then
            sARX = Split(pArgs, pDLM)
            sarCntX = UBound(sARX)
            ' find blank spot in pArgsAR
            For jX = 0 To UBound(pArgsAR)
                If pArgsAR(jX) = NIL Then
                    Exit For
                End If
            Next
            ' Grows the array to max(old upper bound + 30, jX + sarCntX). Example: upper bound 5,
            ' first blank at 2, four pieces (sarCntX 3) gives ReDim to 35.
            If jX > 0 Or jX + sarCntX > UBound(pArgsAR) Then
                ReDim Preserve pArgsAR(Math.Max(UBound(pArgsAR) + 30, jX + sarCntX))
            End If
        End If

        i = 0
        m = 0
        ' A leading ";" skips all parsing, so pArgsAR and pArgsCnt keep their incoming values for
        ' the trim loop.
        If Left(x, 1) <> ";" Then
            TempStr = x.ToUpper
            ' Searching an upper-cased copy matches "/data=" in any case; the found positions are
            ' then reused on x.
            i = InStr(TempStr, "/DATA=") ' find
            If i > 0 Then ' found something
                j = i + 6 ' start of key word found
                ' The value runs from just after "/DATA=" to the next space or the end of the
                ' string. Example: "/A/DATA=abc /B" gives i=3, j=9, m=12 and the value "abc".
                m = InStr(j, TempStr, SP) ' find first " " after start
                If m = 0 Then
                    m = Len(TempStr) + 1
                End If
                If m > 0 Then
                    sTemp2 = Trim(Mid(x, j, m - j))
                    ' The character comparisons below only fill sAR to sAR4 and cnt56. They do not
                    ' change TokenID or the returned string.
                    TokenID = GetKeyFromData(sTemp2)
                    If TokenID <> MyTokenId Then
                        Dim cnt56 As Integer = 0
                        If sTemp2 <> MyTokenId Then
                            f = f
                            'checks how many char's different
                            ReDim sAR3(Len(sTemp2))
                            ' first array has the TModel in it
                            For f = 0 To Len(sTemp2) - 1
                                sAR3(f) = Mid(sTemp2, f + 1, 1)
                            Next
                            ReDim sAR4(Len(MyTokenId))
                            ' second Array has the new TModel in it
                            For f = 0 To Len(MyTokenId) - 1
                                sAR4(f) = Mid(MyTokenId, f + 1, 1)
                            Next
                            'need to be the same length to check
                            If Len(sTemp2) <> Len(MyTokenId) Then
                                f = f
                            Else
                                'If testing
                                If MyTesting Then
                                    cnt56 = 0
                                    ReDim sAR(Len(sTemp2))
                                    ReDim sAR2(Len(sTemp2))
                                    For f = 1 To Len(sTemp2) - 1
                                        If Mid$(sTemp2, f, 1) <> Mid(MyTokenId, f, 1) Then
                                            sAR(f + 1) = Mid$(sTemp2, f, 1)
                                            sAR2(f + 1) = Mid(MyTokenId, f, 1)
                                            cnt56 = cnt56 + 1
                                        End If
                                    Next
                                    f = f
                                End If
                            End If
                        End If
                    End If
                    f = f
                    ' This masked copy is overwritten further down, before TempStr is used again.
                    sTemp = Left(TempStr, i + 5) & "nnnn" & Mid(TempStr, m)
                    TempStr = sTemp ' debug only, not needed
                    f = f
                    ' Cuts "/DATA=value" out but keeps the following space. The example becomes
                    ' "/A /B", which later splits and trims to "A" and "B".
                    sTemp = Left(x, i - 1) & Mid(x, m)
                    x = sTemp
                End If
            End If
            TempStr = x
            ' Dropping one leading delimiter keeps element 0 from being an empty string.
            If Left(TempStr, 1) = pDLM Then
                TempStr = Mid(TempStr, 2)
            End If

            If pAppend = False Then
                ' In replacement mode the array is rebuilt, and pArgsCnt is its upper bound, not
                ' its length.
                pArgsAR = Split(TempStr, pDLM)
                pArgsCnt = UBound(pArgsAR)
            Else 'append
                For f = 0 To UBound(sARX)
                    TempStr = Trim(sARX(f))
                    If TempStr <> NIL Then
                        pArgsAR(jX) = Trim(sARX(f))
                        jX = jX + 1
                    End If
                Next
                pArgsCnt = UBound(pArgsAR)
            End If


        End If ' is commented out skip pAppend
        ' Trims every element up to pArgsCnt.
        For f = 0 To pArgsCnt
            pArgsAR(f) = Trim(pArgsAR(f))
        Next
        TempStr = Microsoft.VisualBasic.Command()
        ' Everything before the first space of the full command line is the check value. x is cut
        ' at the same character position, and element 0 is blanked.
        f = InStr(TempStr, SP) ' get rid of any commands before the path
        If f > 0 Then
            TempStr = Left(TempStr, f - 1).Trim
            x = Mid(x, f + 1).Trim
            pArgsAR(0) = NIL
        End If

        ' check for valid args
        D = (Today.Day * 129 + Today.Month * 157 + Today.Year * 13) + Today.Year
        If Val(TempStr) <> D And MyTesting = False Then
            MsgBox("Incorrect arguments")
            If MyTesting = False Then
                End
            End If
            Stop
        End If
        pArgs = x
        Return x
' Outside testing, the error is shown and logged. The function returns Nothing, because its own
' value is never assigned.
EH:
        Ern = Err.Number
        Erd = Err.Description

        Msg = "Get Args Err=" & Ern & SP & Erd & SP & WhereAt
        If MyTesting Then
            Stop
            Return NIL
            Resume
        End If
        Console.WriteLine(Msg)
        MsgBox(Msg)
        FnDebug(Msg)

        Return GetArgs
    End Function

    ''' <summary>
    ''' Appends a backslash unless the text is empty or already ends with one; "data" becomes
    ''' "data\".
    ''' </summary>
    Public Function SlashAdd(ByVal ps) As String
        Dim s As String
        '
        On Error GoTo EH
        '
        s = ps
        '
        If ps <> NIL Then
            If Right(ps, 1) <> "\" Then
                s = s & "\"
            End If
        End If
        '
        Return s
        '
EH:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Slash Add  Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWriteBadEnd(Msg)
        Return SlashAdd
    End Function

    ''' <summary>
    ''' Returns a stamp shaped yyyyMMdd_HHmmss and, through the ByRef outputs, yyyy-MM-dd and
    ''' HH:mm:ss. It uses today and the current time unless pDt or pTm are given. An unparsable
    ''' input returns NIL with both outputs NIL.
    ''' </summary>
    Public Function GetDateTimeString(ByRef pOutDate As String, ByRef pOutTime As String, _
                                       Optional ByVal pDt As String = NIL, Optional ByVal pTm As String = NIL) As String
        Dim d, t As Date
        Dim i, j, k As Integer
        Dim x, rt As String
        Dim ry As Integer

        On Error GoTo ehTop
        GetDateTimeString = NIL
        pOutDate = NIL
        pOutTime = NIL
        If pDt <> NIL Then
            If IsDate(pDt) = False Then
                Exit Function
            End If
        End If
        If pTm <> NIL Then
            If IsDate(pTm) = False Then
                Exit Function
            End If
        End If

        d = Today
        If pDt <> NIL Then
            d = pDt
        End If
        t = TimeOfDay
        If pTm <> NIL Then
            t = pTm
        End If
        rt = CStr(t)
        ' The year, month and day digits are joined into an eight-digit integer, which fits in
        ' Integer. pOutDate slices that number back apart into its year, month and day positions.
        ry = CInt(Format(Val(Year(d)), "0000") & _
                    Format(Val(Month(d)), "00") & Format(Val(Microsoft.VisualBasic.DateAndTime.Day(d)), "00"))
        '
        sAR = Split(rt, ":")
        i = UBound(sAR)
        k = 0 ' count of saves
        ' Hour, minute and second are re-parsed from the time's string form and zero-padded to two
        ' digits each.
        j = Hour(CDate(rt))
        k = Minute(CDate(rt))
        Dim kx As Integer = Second(CDate(rt))
        rt = Format(j, "00") & Format(k, "00") & Format(kx, "00")
        x = ry & "_" & rt
        pOutDate = Left(CStr(ry), 4) & "-" & Mid(CStr(ry), 5, 2) & "-" & Right(CStr(ry), 2)
        pOutTime = Left(rt, 2) & ":" & Mid(rt, 3, 2) & ":" & Right(rt, 2)
        Return x

ehTop:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Exit Function
            Resume
        End If
        ' On failure, writes "16," plus the message as the whole status file, then ends the
        ' process.
        StatusWrite("16" & "," & Msg, OpenMode.Output, True, True, 3)
        CloseEnd()
        Exit Function

    End Function

    ''' <summary>
    ''' Writes one line to the status file, whose path defaults on first call to XMLPath plus
    ''' XMLConverterStatus.txt and then stays fixed in StatusFFn. pOpen and pClose let a caller keep
    ''' file number pFno open across several calls: open without closing, write with neither flag,
    ''' then close. Output mode replaces the file; pAppend forces Append.
    ''' </summary>
    Public Function StatusWrite(ByVal pMsg As String, Optional ByVal pMode As OpenMode = OpenMode.Output, _
                                Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, _
                                Optional ByVal pFno As Short = 3, Optional ByVal pExit As Boolean = False, _
                                Optional ByVal pAppend As Boolean = False) As Boolean
        '*********************************************
        ' Writes the status file
        '
        If StatusFFn = NIL Then
            StatusFFn = XMLPath & "XMLConverterStatus.txt"
        End If
        Dim sFFn As String = StatusFFn
        Dim myMode As OpenMode = pMode
        Dim sMsg As String = pMsg
        On Error GoTo ehTop
        If pAppend Then
            myMode = OpenMode.Append
        End If

        ' Every status line is also copied to the debug log first.
        FnDebug("Status Write - " & sMsg & SP & sFFn)

        If pOpen Then
            FileSystem.FileOpen(pFno, sFFn, myMode)
        End If

        PrintLine(pFno, sMsg)

        If pClose Then
            FileSystem.FileClose(pFno)
        End If

        If MyTesting Then
        End If

        ' pExit ends the process after the line is written.
        If pExit Then
            CloseEnd()
        End If
        Return True

' Any failure is logged, printed and shown, then the process ends.
ehTop:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Status Write err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        FnDebug(Msg)
        Console.WriteLine(Msg)
        MsgBox(Msg)
        CloseEnd()

    End Function

    ''' <summary>
    ''' Replaces the status file with "16," plus the message, shows it and ends the process. Under
    ''' MyTesting it stops and then returns instead.
    ''' </summary>
    Public Sub StatusWriteBadEnd(ByVal pS As String)
        'Cases 02
        On Error GoTo EH
        FnDebug(pS)
        StatusWrite("16" & "," & pS, OpenMode.Output, True, True, 3)
        MsgBox("16" & "," & pS)
        Dim B As Integer = 0
        If MyTesting Then
            Stop
            If B = 0 Then Exit Sub
        End If
        End
EH:
        Ern = Err.Number
        Erd = Err.Description

        Msg = "Status Write Bad End  Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        MsgBox(Msg)
        End
    End Sub


    ''' <summary>
    ''' Counts matches of pFnd in pS, case-insensitive unless pCaps is False. If pWhere is supplied,
    ''' it is reset and receives the comma-terminated match positions.
    ''' </summary>
    Public Function HowMany(ByRef pS, ByRef pFnd, _
                             Optional ByRef pWhere = Nothing, Optional ByRef pCaps = True) As Short
        '********************************************
        ' Finds how many target string is found in searching string
        '
        Const SP As String = " " '
        '
        Dim s, fnd As String
        Dim where As String = ""
        Dim es As String = NIL
        Dim n As Integer
        Dim w, wx As Integer
        '
        '
        On Error GoTo EH
        '
        n = 1
        w = 0
        If IsNothing(pWhere) = False Then
            pWhere = NIL
        End If

        s = CStr(pS)
        fnd = CStr(pFnd)
        If pCaps Then
            s = UCase(s)
            fnd = UCase(fnd)
        End If
        While n <> 0
            ' Restarting one character after each match start counts overlapping matches. "AAA"
            ' searched for "AA" finds positions 1 and 2, giving 2 and "1,2,".
            n = InStr(n, s, fnd)
            If n > 0 Then
                If IsNothing(pWhere) = False Then pWhere = pWhere & n.ToString & ","
                w = w + 1
                n = n + 1 'JIC this is a single character fnd
            End If
        End While
        If IsNothing(pWhere) = True Then
        End If
        HowMany = CShort(w)
        Return CShort(w)
        '
        '
EH:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "How Many  Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        ' A failure ends the process through StatusWriteBadEnd.
        StatusWriteBadEnd(Msg)
        End
        Return HowMany
    End Function


    ''' <summary>
    ''' Appends a timestamped line to Pth &amp; "DebugXMLConverter" &amp; TheStore &amp; "_" &amp;
    ''' date &amp; ".log", opening and closing file number 5 on each call. Until Pth names an
    ''' existing folder, messages are only printed, shown and held in HoldAR. They are written with
    ''' a "Held msg" prefix on the first call that succeeds.
    ''' </summary>
    Public Function FnDebug(ByVal pID As String) As Boolean
        '****************************************
        ' write a note to the debug log file in Pth
        ' Notes are held while the debug folder is not available
        '
        Dim FnDebugN As Integer = 0
        Static FnDebugFFn As String = NIL
        Static FnDebugFno As Integer = 5
        Dim x As String = NIL
        Dim s As String = NIL
        Static AlreadyUp As Boolean
        Static FirstDone As Boolean

        Static StartTime As Double = 0
        Static HoldNX As Integer = -1
        Static HoldAR() As String
        Dim TimeSH As Double = 0
        Dim s1 As String = NIL

        On Error GoTo EH

        If AlreadyUp Then Return True

        If HoldNX < 0 Then
            HoldNX = 0
            ReDim HoldAR(HoldNX + 10)
        End If

        If InStr(UCase(Pth), "PROGRAM FILES") > 0 Then
        Else
        End If
        ' The date suffix is used only when the file name is first built, so a run that crosses
        ' midnight keeps writing to the first day's file.
        s = Format(Today, "yyyyMMdd")
        FnDebugN = InStr(s, "_")
        If FnDebugN > 0 Then
            s = Left(s, FnDebugN - 1)
        End If

        If s <> NIL Then
            s = "_" & s
        End If

        If FnDebugFFn = NIL Then
            ' The hold buffer grows by 10 slots whenever it fills.
            If HoldNX > UBound(HoldAR) Then
                ReDim Preserve HoldAR(HoldNX + 10)
            End If


            If Pth = NIL Then
                Console.WriteLine(pID)
                HoldAR(HoldNX) = pID
                HoldNX = HoldNX + 1
                MsgBox("Debug Folder and Pth is blank msg=" & NL & NL & pID)
                Return True
            End If
            If My.Computer.FileSystem.DirectoryExists(Pth) = False Then
                Console.WriteLine(pID)
                HoldAR(HoldNX) = pID
                HoldNX = HoldNX + 1
                MsgBox("Debug Folder blank and path not found Pth=" & Pth)
                Return True
            End If
        End If

        If FnDebugFFn = NIL Then
            FnDebugFFn = Pth & "DebugXMLConverter" & TheStore & s & ".log"
            FileOpen(FnDebugFno, FnDebugFFn, OpenMode.Append)
            ' The application version is written once, when the log file name is first fixed.
            PrintLine(FnDebugFno, My.Application.Info.Version.ToString)
        Else
            FileOpen(FnDebugFno, FnDebugFFn, OpenMode.Append)
        End If
        If FirstDone = False Then
            FirstDone = True
        Else
        End If

        If HoldNX > 0 Then
            For FnDebugN = 0 To HoldNX - 1
                PrintLine(FnDebugFno, "Held msg " & HoldAR(FnDebugN))
            Next
            ' Held messages are written once, then the buffer is emptied.
            ReDim HoldAR(0)
        End If
        HoldNX = 0
        If StartTime > 0 Then
            TimeSH = Microsoft.VisualBasic.DateAndTime.Timer - StartTime
        End If
        ' The number after the time is the seconds elapsed since the previous logged line, 0 for
        ' the first.
        s1 = Today & SP & TimeOfDay & SP & Format(TimeSH, "###0.0000") & SP
        PrintLine(FnDebugFno, s1 & pID & SP & WhereAt)
        If MyTesting Then
        End If
        FileClose(FnDebugFno)
        StartTime = Microsoft.VisualBasic.DateAndTime.Timer
        Return True

' Logging errors never end the process; they return False. Access-related errors get a permissions
' prefix in Msg but no message box.
EH:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Fn debug Err=" & Ern & SP & Erd
        If InStr(LCase(Erd), "access") = 0 Then

            MsgBox(Msg)
        Else
            Msg = "Access Error - This is a user permissions problem. " & Msg
        End If
        Return False
    End Function

    ''' <summary>
    ''' Replaces the file XMLPath &amp; "~" &amp; StatusFn with a single line, using file number 13.
    ''' A missing ProdPath only produces a warning box.
    ''' </summary>
    Public Function StatusWriteTemp(ByVal pMsg As String)
        ' Writes the temporary status file
        On Error GoTo ehTop
        Dim sFFn As String = XMLPath & "~" & StatusFn
        If My.Computer.FileSystem.DirectoryExists(ProdPath) = False Then
            retB = MsgBox("Prodpath not found " & ProdPath)
        End If
        FnDebug("Status Write Temp - " & pMsg)
        FileSystem.FileOpen(13, sFFn, OpenMode.Output)
        Dim fileN As Integer = 13
        PrintLine(fileN, pMsg)
        FileClose(13)

        Return True
ehTop:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Status Write Temp  Err=" & Ern & SP & Erd
        If MyTesting Then
            Stop
            Resume
        End If
        StatusWriteBadEnd(Msg)
    End Function

    ''' <summary>
    ''' Removes the first item once per original count, then points the caller's variable at a new,
    ''' empty Collection.
    ''' </summary>
    Public Sub CollectionClear(ByRef pCol As Object)
        Dim i As Object
        Ern = Nothing
        On Error GoTo EH ' Note for loops can't have Goto in code !!!
        For i = 0 To (pCol.count() - 1)
            ' After an error, Resume Next returns inside the loop, and this check stops further
            ' removals.
            If Ern <> 0 Then Exit For
            pCol.Remove(1)
        Next

        ' Turning the handler off lets a failure when making the new Collection reach the caller.
        On Error GoTo 0

        pCol = New Collection

        Exit Sub

EH:
        Ern = Err.Number
        Erd = Err.Description
        ' Clr Collection Err=91  Object variable or With block variable not set.
        Resume Next
    End Sub
End Module
