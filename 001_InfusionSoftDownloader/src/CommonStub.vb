' Shared globals and helpers: a debug logger, a status-file writer and small string, collection,
' date and XML helpers. fnDebug appends tab-separated lines to a dated log under Pth, each
' carrying the seconds since its previous call and the current throttle and timing counters.
' StatusWrite records each message in ErrsAR and tracks the highest leading error level. It then
' logs the message through fnDebug and passes it to DoSortMessages, which uses the main form's
' sorted combo box to put higher levels first before the text is printed to the status file. Both
' loggers keep their open state, recursion guard and last-call timer in Static locals, so that
' state persists across calls.
Option Explicit On
Imports System.IO
Imports System.IO.FileSystemWatcher

Module CommonStub

    Public Const OurExt As String = "AID"

    ''' <summary>
    ''' MaxErrLvl holds the highest number seen before the first comma of any StatusWrite message,
    ''' and MaxErrLvlPtr holds the ErrsAR slot where it was stored; "3, timeout" at slot 4 sets them
    ''' to 3 and 4. ErrsNdx is the next free slot.
    ''' </summary>
    Public MaxErrLvl As Integer = 0
    Public ErrsNdx As Short = 0
    Public MaxErrLvlPtr As Short = 0

    Public Const Comma As String = ","
    ''' <summary>
    ''' Must be dimensioned before the first StatusWrite, because StatusWrite calls UBound on it
    ''' before storing anything and has no error handler.
    ''' </summary>
    Public ErrsAR() As String
    Public Const DateNilCon As Date = #12:00:00 AM#
    Public DateNil As Date
    ''' <summary>
    ''' Created by late-bound COM creation when the module is first used, so the Scripting runtime
    ''' must be available on the machine.
    ''' </summary>
    Public SysFileObj As Scripting.FileSystemObject = CreateObject("Scripting.FileSystemObject")
    Public Ern As Integer = 0, Erd As String = "", Msg As String = ""
    Public MyTesting As Boolean = False

    ''' <summary>
    ''' Command() returns the arguments after the program name as one string, captured once when the
    ''' module initialises.
    ''' </summary>
    Public Args As String = Command()
    Public ArgsCnt As Short = -9
    Public ArgsAR() As String = Nothing
    Public StatusFFn As String = ""
    Public Pth As String = ""

    Public Const NIL As String = "" : Public Const NL As String = vbNewLine, t As String = vbTab, TS2 As String = vbTab & vbTab, TS3 As String = vbTab & vbTab & vbTab, TS4 As String = vbTab & vbTab & vbTab & vbTab
    Public Const SP As String = " " ' Single Space
    Public sAR() As String, sAR2() As String, sAR3() As String, DebSAR() As String, DebSAR2() As String, sarCnt As Short, sar2Cnt As Short, sar3Cnt As Short
    Public Const TheWildCard As String = "%"
    Public B As Boolean, B1 As Boolean, B2 As Boolean, B3 As Boolean, WatchFolder As FileSystemWatcher
    Public D As Double, D1 As Double, D2 As Double, D3 As Double, D4 As Double, D5 As Double, V, V1, V2, V3, V4, V5, O, O1, O2, O3, O4, O5
    ''' <summary>
    ''' Read by the testing error handlers after Stop: it is reset to 0 first, so unless changed in
    ''' the debugger the failing line is retried; 1 exits the function and 2 resumes at the next
    ''' statement.
    ''' </summary>
    Private DebugStopAt As Long

    ''' <summary>
    ''' Errors are ignored so that neither the log call nor closing file number 2 can stop End from
    ''' terminating the process.
    ''' </summary>
    Sub CloseEnd()
        On Error Resume Next
        Call fnDebug("Close End - ThrottleCnt=" & ThrottleCnt & " max obtained=" & ThrotteMaxObtained & " at " & ThrottleMaxObtainedDT)
        FileClose(2)
        End
    End Sub

    ''' <summary>
    ''' Writes one entry only when Debuglevel is above 0 and pLevel is not above it. Normally the
    ''' entry is date, time, seconds since the previous logged call, pID and the throttle and timing
    ''' counters; with pJustData only pID is written. The writer stays open between calls and is
    ''' flushed after every entry. Returns True when the write completes.
    ''' </summary>
    Function fnDebug(ByRef pID As String, Optional ByVal pLevel As Short = 5, Optional ByVal pJustData As Boolean = False, _
    Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pMayBeOpened As Boolean = False, Optional ByVal pReset As Boolean = False) As Boolean
        Static D As Boolean, FnOpened As Boolean, FnClosed As Boolean, LastWasOpened As Boolean, LastID As Boolean, LastStopped As Boolean
        Static LastMyFerr As Double, Lastcnt As Long, MyTwriter As TextWriter
        Const Fno As Integer = 122
        Dim DebugRetryCnt As Short, MyFerr As Double
        Dim Dfn As String, Dbug2 As String, TmPath As String, Dtm As String, Dbug1 As String
        Dim LostME As Integer = 0

        If FnClosed Then Exit Function
        If D Then Exit Function 'Don't recurse
        Dim Dbug As String, Msg1 As String
        Dim DbugErr As String = ""
        On Error GoTo fnErr
        Static DebugLogName As String = ""
        Dfn = "DebugEldeLix.Log"
        Static DebugName As String = ""

        Msg1 = pID

        ' Kept only so the handler can tell whether error 76 should be recorded.
        TmPath = ProdPath

        If pReset Then FnClosed = False
        If pLevel > Debuglevel Then Exit Function
        If Debuglevel <= 0 Then Exit Function
        If Pth = "" Then GoTo nopath
        If Not My.Computer.FileSystem.DirectoryExists(Pth) Then D = True : MsgBox("Folder not found " & Pth, MsgBoxStyle.OkOnly, MsgBoxInfo) : CloseEnd()

nopath:
        ' The date suffix is computed once per run and kept in a Static, so a run that passes
        ' midnight keeps writing to the first day's file; in testing the suffix stays empty.
        If Not MyTesting Then If DebugLogName = "" Then DebugLogName = "_" & Format(Today, "yyyyMMdd")
        Dim ThisTimer As Double = DateAndTime.Timer
        ' Timer counts seconds since midnight. On the first call LastMyFerr is 0, so the gap is
        ' forced to 0 rather than reporting the whole time since midnight.
        MyFerr = ThisTimer - LastMyFerr
        If LastMyFerr = 0 Then
            Dtm = "0000.00"
            MyFerr = 0
        Else
            Dtm = Format(ThisTimer - LastMyFerr, "0000.00000")
        End If

        ' Set only after the early exits, and cleared at the normal end and in the handler.
        D = True
        ' Closes any writer this function still holds, ignoring errors, before the file is opened
        ' again below.
        If pMayBeOpened Then
            On Error Resume Next
            If MyTwriter IsNot Nothing Then MyTwriter.Close() : MyTwriter.Dispose()
            On Error GoTo fnErr
        End If

        Dbug = Today & " " & TimeOfDay & " " & Format(MyFerr, "0000.0000") & " "

        Dbug2 = Dbug & pID & " " & WhereAt & vbTab & " CallType=" & vbTab & DoingCallType & vbTab & " ThrottleCnt=" & vbTab & Format(ThrottleCnt, "00000") & vbTab & " Max=" & ThrottleMax & vbTab & " MaxCntObtained=" & vbTab & ThrotteMaxObtained & vbTab & " at " & vbTab & ThrottleMaxObtainedDT & vbTab & " TimeBetweenCalls=" & vbTab & Format(TimerDiffBetweenCalls, "##00.0000") & vbTab & " TimeFor1Call=" & vbTab & Format(TimerDiffFor1Calls, "##00.0000")

        ' On first use the path is built from Pth, the file is opened for append and a header line
        ' is written with the version, assembly name, folder, testing flag and ProdPath. Later, if
        ' no writer is open, the same file is reopened for append. If a writer is open and pOpen
        ' is set, a fresh append writer is assigned.
        If Not FnOpened OrElse MyTwriter Is Nothing Then
            If DebugName = "" Then
                Dfn = "DebugEldeLix" & DebugLogName & ".Log"
                DebugName = Pth & Dfn
                MyTwriter = New StreamWriter(DebugName, True)
                Call MyTwriter.WriteLine(Today.Date & " " & TimeOfDay & vbTab & vbTab & "EldeLix Debug Log Version " & AppVer & " " & My.Application.Info.AssemblyName & " " & My.Application.Info.DirectoryPath & vbTab & "Testing=" & MyTesting & vbTab & "PP=" & ProdPath)
                FnOpened = True
            Else
                ' When the caller did not ask to open, a failure to reopen is ignored here.
                If Not pOpen Then
                    On Error Resume Next
                End If
                MyTwriter = New StreamWriter(DebugName, True)
                On Error GoTo fnErr
                FnOpened = True
            End If
        ElseIf pOpen Then ' close it so it gets flushed incase the user shuts off the system
            On Error Resume Next
            MyTwriter = New StreamWriter(DebugName, True)
            FnOpened = True
        Else
            LostME = LostME
        End If
        On Error GoTo fnErr

        ' DbugErr is a fresh local on every call, so this writes only text that the handler
        ' collected during this same call before resuming.
        If DbugErr <> NIL Then
            MyTwriter.WriteLine(DbugErr)
            DbugErr = NIL
        End If
        If pJustData Then
            MyTwriter.WriteLine(pID)
        Else
            Dbug1 = NIL

            If DebugRetryCnt > 0 Then
                Dbug1 = Dbug1 & " ---DebugRetryCnt=" & DebugRetryCnt
            End If

            If pReset Then
                Dbug1 = Dbug1 & "---DEBUGRESET---"
            End If
            ' Above level 5, the current invoice and payment ids are appended to each entry.
            If Debuglevel > 5 Then
                Dbug2 = Dbug2 & " InvoiceId=" & TheInvoiceId & " PaymentId=" & ThePaymentId
            End If
            MyTwriter.WriteLine(Dbug2)

        End If
        ' Marks any gap longer than 5 seconds since the previous logged call, except on the first
        ' call.
        If MyFerr > 5 Then If LastMyFerr > 0 Then Call MyTwriter.WriteLine(">>>>>>>>>>>>>>>>>>>>>>>> long time <<<<<<<<<<<<<<<<<<<<<<<<<")
        MyTwriter.Flush()
        ' With pClose the writer is released only once Lastcnt reaches DebugCloseAfterCnt; Lastcnt
        ' resets to 0 and is then incremented. With DebugCloseAfterCnt 10, the first close comes
        ' on the 11th closing call and then on every 10th. Calls with pClose False neither close
        ' nor count.
        If pClose Then
            If Lastcnt >= DebugCloseAfterCnt Then
                If MyTwriter IsNot Nothing Then
                    MyTwriter.Close()
                    MyTwriter.Dispose()
                    MyTwriter = Nothing
                    Lastcnt = 0
                End If
                FnOpened = False
            End If
            Lastcnt += 1
        Else ' if dont close it then dont count them
            LostME = LostME
        End If
        D = False

        LastStopped = pClose
        LastWasOpened = pOpen
        LastID = FnOpened
        ' Updated only on a completed write, so the next gap is measured from the last logged
        ' entry.
        LastMyFerr = ThisTimer
        fnDebug = True
        Exit Function
' DebugRetryCnt is a local, so retry counting applies within one call; retries are capped at 50
' and the sleep is clamped to 0 to 30 seconds.
fnErr:
        Ern = Err.Number
        Erd = Err.Description
        DebugRetryCnt += 1
        Msg = "Fndebug Err=" & Ern & " " & Erd & " File#=" & Fno & " name=" & DebugName
        If DebugMaxRetries > 50 Then DebugMaxRetries = 50
        If DebugSleepSecs > 30.0 Then DebugSleepSecs = 30
        If DebugSleepSecs < 0.0 Then DebugSleepSecs = 0
        If Ern = 56 Then '  Buffer Overflow
            DbugErr = DbugErr & Msg & SP & DbugErr & NL
            Resume Next
        End If
        If Ern = 76 Then  ' Path does not exist
            If TmPath <> NIL Then DbugErr = DbugErr & Msg & "==DebugErr=" & Dbug2 & NL
        End If
        ' Error 75 is treated as a locked file: the note is kept, the handler sleeps and the same
        ' statement is retried until DebugRetryCnt passes DebugMaxRetries.
        If Ern = 75 Then
            If DebugRetryCnt <= DebugMaxRetries Then
                Msg = "Debug File is locked " & Msg

                DbugErr = DbugErr & Msg & "==DebugErr=" & Dbug2 & NL
                If DebugSleepSecs > 0 Then Call Sleep(CInt(DebugSleepSecs * 1000))
                Resume
            End If
        End If

        ' Errors 76, 75 past the retry limit and any others reach here. In testing, the
        ' DebugStopAt value chosen in the debugger decides whether to retry, exit or continue.
        Msg = Msg & vbNewLine & vbNewLine & "Debug log tracing turned off"
        D = False
        If MyTesting Then
            DebugStopAt = 0

            Stop
            If DebugStopAt = 0 Then
                Resume
            ElseIf DebugStopAt = 1 Then
                Exit Function

            ElseIf DebugStopAt = 2 Then
                Resume Next
            End If
        End If
        DbugErr = DbugErr & Msg & "==DebugErr=" & Dbug2 & NL
        ' Once the retry count reaches the limit, FnClosed permanently silences the logger for
        ' this run and the message is shown; otherwise the function ends returning False.
        If DebugRetryCnt >= DebugMaxRetries Then
            FnClosed = True
            ' have to put this in as we always seem to get some recursing and we want to stop trying after a couple of goes
            MsgBox(Msg, MsgBoxStyle.Critical, Nothing)
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Opens the log in append mode on file number 5, prints one line and closes it again on each
    ''' call, so every entry reaches disk. While Pth is empty, lines are held in TestDebug and
    ''' written after the header once a file is first opened.
    ''' </summary>
    Function FnDebugOld(ByVal pID As String) As Boolean
        Static NoDebug As Boolean
        Dim T1 As Double, Dfn As String, Dbug2 As String, Dummy As Short = 0, Dbug As String, DoOpenMode As OpenMode, DebugRetryCnt As Integer
        Dim DebugErr As String = "", MsgX As String, DebugStr As String = "", e1 As String = ""
        T1 = 0.0
        FnDebugOld = True
        Static DebugStFn As String = ""
        Static DebugFno As Integer = 5
        Static MyFerr As Double = 0
        Static TestDebug As String = ""
        Dfn = "DebugEldeLix.Log"
        MsgX = "" : Dbug = ""
        DebugRetryCnt = 0
        On Error GoTo ErrorGoTo1
        Dbug2 = ""
        Dim T2 As Double = 0
        Static DebugLogName As String = ""

        If InStr(UCase(Pth), "PROGRAM FILES") > 0 Then
        End If

        If MyFerr = 0 Then Dummy = Dummy
        DoOpenMode = OpenMode.Append
        If NoDebug Then Exit Function
        If Pth = "" Then GoTo nopath
        If Not My.Computer.FileSystem.DirectoryExists(Pth) Then MsgBox("Folder not found " & Pth, MsgBoxStyle.OkOnly, MsgBoxInfo) : CloseEnd()
nopath:
        ' MyFerr is the Timer value of the previous call, so T2 is the gap in seconds; the first
        ' call reports 0.
        If MyFerr > 0 Then
            T2 = DateAndTime.Timer - MyFerr
        Else
            T2 = 0
        End If

        If Not MyTesting Then If DebugLogName = "" Then DebugLogName = "_" & Format(Today, "yyyyMMdd") Else Dummy = Dummy
        Dbug = Today & " " & TimeOfDay & " " & Format(T2, "0000.0000") & " "

        Dbug2 = Dbug & pID & " " & WhereAt & vbTab & " CallType=" & vbTab & DoingCallType & vbTab & " ThrottleCnt=" & vbTab & Format(ThrottleCnt, "00000") & vbTab & " Max=" & ThrottleMax & vbTab & " MaxCntObtained=" & vbTab & ThrotteMaxObtained & vbTab & " at " & vbTab & ThrottleMaxObtainedDT & vbTab & " TimeBetweenCalls=" & vbTab & Format(TimerDiffBetweenCalls, "##00.0000") & vbTab & " TimeFor1Call=" & vbTab & Format(TimerDiffFor1Calls, "##00.0000")
        If ThrottleMax > 9000 OrElse ThrotteMaxObtained > 9010 Then Dummy = Dummy
        If Debuglevel > 5 Then
            Dbug2 = Dbug2 & " InvoiceId=" & TheInvoiceId & " PaymentId=" & ThePaymentId
        End If
        If T2 > LongTimeSecs Then PrintLine(DebugFno, ">>>>>>>>>>>>>>>>>>>>>>>> long time <<<<<<<<<<<<<<<<<<<<<<<<<")
        ' The first call with a path builds the file name, writes a version header and flushes any
        ' buffered TestDebug text; later calls just reopen the stored name.
        If DebugStFn = "" Then
            If Pth = "" Then TestDebug = TestDebug & Dbug2 & NL : GoTo L6
            Dfn = "DebugEldeLix" & DebugLogName & ".Log"
            DebugStFn = Pth & Dfn
            FileOpen(DebugFno, DebugStFn, OpenMode.Append)
            PrintLine(DebugFno, "EldeLix " & My.Application.Info.Version.ToString & " " & Today & " " & TimeOfDay)
            If TestDebug <> "" Then PrintLine(DebugFno, Today & " " & TimeString & MsgX & "- Debug Msgs " & TestDebug & " " & WhereAt) : TestDebug = ""
        Else
            FileOpen(DebugFno, DebugStFn, OpenMode.Append)
        End If
        PrintLine(DebugFno, Dbug2)
        FileClose(DebugFno)
L6:
        MyFerr = DateAndTime.Timer

        Exit Function

' Error 52 reopens the file and retries the statement, and error 55 keeps the line in TestDebug
' and skips ahead; each is allowed fewer than 5 times in one call.
ErrorGoTo1:
        Ern = Err.Number : Erd = Err.Description
        Msg = "Fn debug Err=" & Ern & " " & Erd

        DebugRetryCnt += 1
        If Ern = 52 AndAlso DebugRetryCnt < 5 Then
            TestDebug = TestDebug & Msg & NL
            FileOpen(DebugFno, DebugStFn, OpenMode.Append)
            Resume
        End If
        If Ern = 55 AndAlso DebugRetryCnt < 5 Then  ' File not open
            TestDebug = TestDebug & Dbug2 & NL

            Resume Next
        End If
        If MyTesting Then Stop : Resume
        ' Any other failure disables this logger for the run through NoDebug. Messages about
        ' access errors are not shown, and Resume L6 still records the call time.
        NoDebug = True

        If InStr(LCase(Erd), "access") = 0 Then MsgBox(Msg, MsgBoxStyle.OkOnly, MsgBoxInfo) Else Msg = "Access Error - This is a user permissions problem. " & Msg
        Resume L6
    End Function

    '---------------------------------------------------------------------- Status Write
    Function StatusWrite(ByVal pMsg As String, Optional ByVal pMode As OpenMode = OpenMode.Output, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True _
    , Optional ByVal pFno As Integer = 3, Optional ByVal pExit As Boolean = False) As Boolean
        ' StatusFileOpen persists between calls, so with pClose False the file stays open on pFno
        ' for later writes.
        Static StatusFileOpen As Boolean
        Dim Pos As Integer = 0, ThisErrLvl As Integer = 0, I As Integer = 0, MyMsg As String, Th As String = "", MyReason As String = "", OrigMsg As String = ""
        ' Val takes the level from the text before the first comma: "3, timeout" gives 3, and a
        ' non-numeric prefix gives 0.
        Pos = InStr(pMsg, Comma)
        Call fnDebug("Status Write - ThrottleCnt=" & ThrottleCnt & " max obtained=" & ThrotteMaxObtained & " at " & ThrottleMaxObtainedDT)
        If Pos > 0 Then
            Th = Trim(Left(pMsg, Pos - 1))
            Pos = CInt(Val(Th))
            If Pos > MaxErrLvl Then MaxErrLvl = Pos : MaxErrLvlPtr = ErrsNdx
        End If
        ' Grows the history with spare slots when full: if UBound is 9 and ErrsNdx is 10, it is
        ' resized to 20.
        If ErrsNdx > UBound(ErrsAR) Then ReDim Preserve ErrsAR(ErrsNdx + 10)
        ErrsAR(ErrsNdx) = pMsg : ErrsNdx += 1
        MyMsg = pMsg
        ' An OK arriving after earlier messages is replaced by the whole history, this OK
        ' included, one per line with the trailing newline removed.
        If ErrsNdx > 1 Then
            If pMsg = "0,OK" OrElse pMsg = "0, OK" Then
                MyMsg = NIL
                For Pos = 0 To ErrsNdx - 1
                    MyMsg = MyMsg & ErrsAR(Pos) & NL
                Next
                If Right(MyMsg, Len(NL)) = NL Then MyMsg = Left(MyMsg, Len(MyMsg) - Len(NL))
            End If
        End If
        ' Only a closed file is opened; the default mode Output overwrites the status file on each
        ' fresh open.
        If Not StatusFileOpen OrElse (pOpen AndAlso Not StatusFileOpen) Then
            FileOpen(pFno, StatusFFn, pMode)
            StatusFileOpen = True
        End If
        Call fnDebug("Status Write - " & MyMsg)


        ' Replace with a count of 1 removes only the first newline in TheStatusWriteMsg before it
        ' is put in front of the message.
        MyMsg = Replace(TheStatusWriteMsg, NL, NIL, , 1) & NL & MyMsg


        Call DoSortMessages(MyMsg, OrigMsg)

        PrintLine(pFno, MyMsg)
        If pClose Then
            FileClose(pFno)
            StatusFileOpen = False
        End If
        StatusWrite = True
        ' In testing, the function returns before pExit can end the process.
        If MyTesting Then Exit Function
        If pExit Then
            Call CloseEnd()
            Exit Function
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' The CR-LF pair is replaced first, so it becomes one space rather than two; "a|b" followed by
    ''' CR-LF and "c" becomes "a b c", which keeps a value on one line of a pipe-delimited record.
    ''' </summary>
    Function CleanFldSub(ByVal pS As String) As String
        Dim MyS As String = pS
        MyS = Replace(Replace(Replace(Replace(Replace(MyS, NL, " "), vbCr, " "), vbLf, " "), vbTab, " "), "|", " ")
        Return MyS
    End Function

    ''' <summary>
    ''' Removes items from the front because removal renumbers the 1-based collection. Errors are
    ''' stored in Ern and stop the loop. The caller's variable always ends as a new empty
    ''' Collection, even when Nothing was passed.
    ''' </summary>
    Sub CollectionClear(ByRef pCol As Object)
        Dim I As Integer
        Ern = 0 '  Local error notice
        On Error GoTo ErrorGoTo1
        If pCol Is Nothing Then
            I = I
        Else
            For I = 0 To pCol.count - 1
                If Ern <> 0 Then Exit For
                pCol.Remove(1) '  always remove the 1st one as each time they are removed then the next one becomes the 1st one 
                If Ern <> 0 Then Exit For

            Next
        End If
        On Error GoTo 0
        pCol = New Collection
        Exit Sub
ErrorGoTo1:
        Ern = Err.Number : Erd = Err.Description
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns pDt and pTm (defaulting to today and the current time) as yyyyMMdd_HHmmss, and fills
    ''' pOutDate as yyyy-MM-dd and pOutTime as HH:mm:ss. A time of 9:05:07 gives "090507" and
    ''' "09:05:07". Input that is not a date returns an empty string.
    ''' </summary>
    Function GetDateTimeString(Optional ByRef pDt As Object = Nothing, Optional ByRef pTm As Object = Nothing, Optional ByRef pOutDate As String = "", _
    Optional ByRef pOutTime As String = "") As Object
        On Error GoTo ErrorGoTo1
        Dim dte As Date, tme As Date, DtTm As Object, Yeardt As Object, TimeStr As Object
        Dim Sar As Object, Idx As Object, I As Integer, HH As Short, MM As Short, SS As Short
        GetDateTimeString = NIL
        If Not IsNothing(pOutDate) Then pOutDate = ""
        If Not IsNothing(pOutTime) Then pOutTime = ""
        If Not IsNothing(pDt) Then If Not IsDate(pDt) Then Exit Function
        If Not IsNothing(pTm) Then If Not IsDate(pTm) Then Exit Function
        dte = Today
        If Not IsNothing(pDt) Then dte = CDate(pDt)

        tme = TimeOfDay
        If Not IsNothing(pTm) Then tme = CDate(pTm)

        DtTm = tme
        Yeardt = Format(Val(CStr(Year(dte))), "0000") & Format(Val(CStr(Month(dte))), "00") & Format(Val(CStr(Day(dte))), "00")

        Sar = Split(DtTm, ":")
        Idx = UBound(Sar)
        I = 0
        HH = Hour(DtTm)
        MM = Minute(DtTm)
        SS = Second(DtTm)
        TimeStr = Format(HH, "00") & Format(MM, "00") & Format(SS, "00")

        DtTm = Yeardt & "_" & TimeStr

        If Not IsNothing(pOutDate) Then pOutDate = Left(Yeardt, 4) & "-" & Mid(Yeardt, 5, 2) & "-" & Right(Yeardt, 2)
        If Not IsNothing(pOutTime) Then pOutTime = Left(TimeStr, 2) & ":" & Mid(TimeStr, 3, 2) & ":" & Right(TimeStr, 2)

        Return DtTm
        Exit Function
' Outside testing, the error is shown in a message box and the empty result is returned.
ErrorGoTo1:  '\\\\\\\\\\\\   ERROR CODE AREA
        Ern = Err.Number : Erd = Err.Description
        Msg = "Get Date time String Err=" & Ern & " " & Erd
        If MyTesting Then
            Stop
            Exit Function
            Resume
        Else
            MsgBox(Msg, MsgBoxStyle.OkOnly, Nothing)
            Exit Function
        End If
    End Function ' gets the date and time in yyyymmdd_hhmmss format

    ''' <summary>
    ''' Each search restarts one character past the last match, so overlapping matches count: "AA"
    ''' in "AAAA" gives 3 and pWhere "1,2,3,". Case is ignored unless pCaps is False.
    ''' </summary>
    Function HowMany(ByVal pS As String, ByVal pFnd As String, Optional ByRef pWhere As String = NIL, Optional ByVal pCaps As Boolean = True) As Short

        Dim Pos As Object = 1, ThisCnt As Object = 0, S1 = pS, FindWhat = pFnd
        pWhere = NIL
        If pCaps Then S1 = UCase(S1) : FindWhat = UCase(FindWhat)
        Do Until Pos = 0
            Pos = InStr(Pos, S1, FindWhat)
            If Pos > 0 Then
                pWhere &= Pos & ","
                ThisCnt = ThisCnt + 1
                Pos += 1
            End If
        Loop

        Return CShort(ThisCnt)
    End Function


    Sub DoSortMessages(ByRef MyMsg As String, Optional ByRef poutReason As String = NIL)
        Dim I As Integer, Pos As Integer, Strt As Integer, MsgsAR() As String, Sp1 As String = NIL, EndStr As String = NIL, OrigMsgs As String = NIL
        InfusionSoftDownloaderM.FormMain.cboSort.Items.Clear()
        InfusionSoftDownloaderM.FormMain.cboSort.Sorted = True

        MsgsAR = Split(MyMsg, NL)
        For I = 0 To MsgsAR.Length - 1
            Sp1 = Trim(MsgsAR(I))
            If Sp1 <> NIL Then
                sAR2 = Split(Sp1, Comma)
                If sAR2.Length > 0 Then Sp1 = Format(Val(sAR2(0)), "000") & Comma & Format(I, "0000") Else I = I

                InfusionSoftDownloaderM.FormMain.cboSort.Items.Add(Sp1)
            End If
        Next
        OrigMsgs = MyMsg
        MyMsg = NIL

        For I = InfusionSoftDownloaderM.FormMain.cboSort.Items.Count - 1 To 0 Step -1
            Sp1 = InfusionSoftDownloaderM.FormMain.cboSort.Items.Item(I).ToString
            If Sp1 <> NIL Then
                Pos = Sp1.IndexOf(Comma)
                If Pos < 0 Then
                    I = I
                Else
                    ' IndexOf is 0-based and Mid is 1-based, so Pos + 2 starts just after the
                    ' comma and yields the original line index.
                    Strt = CInt(Val(Mid(Sp1, Pos + 2)))

                    MyMsg &= MsgsAR(Strt) & NL
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Serialises the object with an XmlSerializer for its runtime type and returns the XML text.
    ''' When pFFn is given, it also writes the XML to that file, replacing any existing content. A
    ''' blank file name still returns the text but sets pOutReason, and a Nothing object returns an
    ''' empty string with a reason.
    ''' </summary>
    Function XmlSerializeObj2String(ByVal pMyAddObj As Object, Optional ByVal pFFn As String = "", Optional ByRef pOutReason As String = "") As String
        Dim I As Integer = 0, MyTmp As String = NIL
        XmlSerializeObj2String = ""
        On Error GoTo ErrorGoTo1

        If Not pMyAddObj Is Nothing Then


            Dim serializer As New Xml.Serialization.XmlSerializer(pMyAddObj.GetType)
            'create StringWriter to hold XML
            Dim stringWriter As New StringWriter()

            'serialize filter into stringWriter
            serializer.Serialize(stringWriter, pMyAddObj)

            'create string version of XML
            XmlSerializeObj2String = stringWriter.ToString
            If pFFn = NIL Then pOutReason = "File name is blank" : Exit Function
            If pFFn = NIL Then pFFn = ProdPath & "XML.XML"
            'create stream writer to save XML to disk
            Dim streamWriter As New StreamWriter(pFFn)

            'serialize filter into streamWriter
            Dim serializer2 As New Xml.Serialization.XmlSerializer(pMyAddObj.GetType)
            serializer2.Serialize(streamWriter, pMyAddObj)

            streamWriter.Close()

        Else
            pOutReason = "Object is nothing "

        End If

        Exit Function
' pOutReason carries the error text, and the return value is whatever had been assigned before the
' failure.
ErrorGoTo1:  '\\\\\\\\\\\\   ERROR CODE AREA
        Ern = Err.Number : Erd = Err.Description
        pOutReason = "XML Serialization Obj 2 String Err=" & Ern & " " & Erd
        If MyTesting Then
            DebugStopAt = 0
            Stop
            If DebugStopAt = 0 Then
                Resume
            End If
            If DebugStopAt = 1 Then
                XmlSerializeObj2String = False
                Exit Function
            ElseIf DebugStopAt = 2 Then
                Resume Next
            End If
        End If
    End Function

End Module
