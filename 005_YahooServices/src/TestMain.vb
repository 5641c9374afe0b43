Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO
Imports Scripting
''' <summary>
''' Downloads a range of orders by number into an XML file, then flattens and reloads that file and
''' passes it to the converter that writes the text export. Settings come from a slash-separated
''' command line: GetArgs splits it, and SetArgs writes the values into module fields before Main
''' builds any file name from them. Main reports each outcome through StatusWrite. StatusWrite
''' writes a "code,text" line to the status file and echoes it to the debug log kept by FnDebug.
''' CloseEnd ends the process, so every check that calls it stops the run there.
''' </summary>
Module TestMain
    ''' <summary>
    ''' These four are literal backslash-letter pairs, not control characters, because VB strings
    ''' have no escapes; Main uses them to strip escaped sequences left in the downloaded text.
    ''' </summary>
    Public Const NLc As String = "\n"
    Public Const Tc As String = "\t"
    Public Const CRc As String = "\r"
    Public Const LFc As String = "\l"
    ''' <summary>
    ''' retB is shared: after a failed download Main treats 7 as a normal end of the range, and the
    ''' error handler stores the message-box answer in it (6 = Yes).
    ''' </summary>
    Public TotalOrderCnt As Integer = 0, TotalOrdersNotOkCnt As Integer = 0, retB As Integer = 0
    Private TheStore As String = ""
    Public TheXMLTextWriter As XmlTextWriter
    Public Const Product As String = "ObmeLia"
    Public Const Program As String = "ObmeLia"
    Public Const ProdID As String = "YAHSV1"
    Public B As Boolean, B1 As Boolean, B2 As Boolean, B3 As Boolean
    Public WhereAt As String = ""
    Public Const OurExt As String = "AID"
    Public Ern As Integer = 0, Erd As String = "", Msg As String = ""
    Public Const NIL As String = ""
    Public Const NL As String = Chr(13) & Chr(10)
    Public Const t As String = Chr(9)
    Public Const TS2 As String = Chr(9) & Chr(9)
    Public Const TS3 As String = Chr(9) & Chr(9) & Chr(9)
    Public Const TS4 As String = Chr(9) & Chr(9) & Chr(9) & Chr(9)
    Public Const SP As String = " "
    Public sAR() As String, sAR2() As String, sAR3() As String
    Public sarCnt As Int16, sar2Cnt As Int16, sar3Cnt As Int16
    Public D As Double, D1 As Double, D2 As Double, D3 As Double, D4 As Double, D5 As Double
    Public V, V1, V2, V3, V4, V5
    Public O, O1, O2, O3, O4, O5
    ''' <summary>
    ''' Set by Main when the program runs from a folder path containing \ACCNT\CODE\. Error handlers
    ''' then Stop and Resume, StatusWrite stops instead of exiting, and the debug log name gets no
    ''' date suffix.
    ''' </summary>
    Public MyTesting As Boolean = False 'If in ACCNT
    Public Const TheWildCard As String = "%"
    Public Args As String = Microsoft.VisualBasic.Command
    Public ArgsCnt As Int16 = -9, ArgsAR() As String = Nothing
    Dim ArgsPtr As Int16 = 0
    Dim MaxFldSize As Int16 = 500
    Dim DoRun As Boolean = True, SyncedStr As String = "", TimeToEnd As Int32
    Public StatusBaseFn As String = "ObmeLia"
    Public StatusFn As String = StatusBaseFn + ".log"
    Public StatusFFn As String = ""
    Public Pth As String = SlashAdd(My.Application.Info.DirectoryPath)
    Public SysFileObj As Scripting.FileSystemObject = CreateObject("Scripting.FileSystemObject")
    Dim OutFFn As String = ""
    Dim StoreIx As String = "YOUR_STORE_ID_1", StoreID As String = "YOUR_STORE_ID_2"
    Dim StoreI2 As String = "YOUR_STORE_ID_3", StoreI3 As String = "YOUR_STORE_ID_4"
    Dim OrderId As Integer = 0
    Dim DummmyB3 As String = "DUMMY_PLACEHOLDER_B3"
    Dim Dddddddd As String = "3343-3439adfads-343dadf-34adf-'"
    Dim TokenID3 As String = "YOUR_TOKEN_PART_3"
    Dim DummmyA3 As String = "DUMMY_PLACEHOLDER_A3"
    Dim dummyaa1 As String = "DUMMY_PLACEHOLDER_AA1"
    Dim TokenID1 As String = "YOUR_TOKEN_PART_1"
    Dim TokenID2 As String = "YOUR_TOKEN_PART_2"
    Dim DummycC2 As String = "DUMMY_PLACEHOLDER_CC2"
    ''' <summary>
    ''' Replaced by whatever GetKeyFromData returns when a DATA argument is given.
    ''' </summary>
    Dim TokenID As String = TokenID1 + TokenID2 + TokenID3
    Dim xx As String = "YOUR_TOKEN_PART_1YOUR_TOKEN_PART_2YOUR_TOKEN_PART_3"
    Dim ToID As String = "", FromID As String = ""
    Sub Main()
        Dim xd As XmlDocument
        Dim kk As Integer, j As Integer = 0, j2 As Integer, TextOutLine As String = ""
        Dim yp As YahooService
        Dim Xml As String = String.Empty
        Dim I As Object = String.Empty
        ' All run-time errors in Main jump to the handler at the end, which can retry the failing
        ' line or end the process.
        On Error GoTo ERror_Renamed

        yp = New YahooService()
        If InStr(UCase(My.Application.Info.DirectoryPath), "\ACCNT\CODE\") > 0 Then
            MyTesting = True
        End If
        ' Negative so that, if GetArgs returns early on a leading ";" without splitting, the
        ' ArgsCnt >= 0 test skips SetArgs.
        ArgsCnt = -3
        ' Built before SetArgs runs, so PTH or STORE arguments do not move the status file; only
        ' LOGFFN replaces it.
        StatusFFn = Pth + StatusBaseFn + TheStore + ".LOG"
        GetArgs(ArgsAR, Args, ArgsCnt)
        ' The OK list starts as the single entry "0"; StatusOK and StatusNG arguments replace
        ' these arrays.
        StatusIDOKAR = New String(0) {}
        StatusIDNGAR = New String(0) {}
        StatusIDOKAR(0) = "0"
        If (ArgsCnt >= 0) Then
            If Not SetArgs(ArgsAR, ArgsCnt) Then CloseEnd()
        End If
        ' Checked after SetArgs, so a PTH argument is what gets tested.
        If Not My.Computer.FileSystem.DirectoryExists(Pth) Then
            Call StatusWrite("12,Path does not exist " + Pth, 2)
            CloseEnd()
        End If
        If OutFFn = "" Then
            OutFFn = Pth + "Yahoo" + TheStore + ".txt"
        End If
        Dim fromId2 As Integer = 3, toId2 As Integer = 0
        Dim fromNum As Integer = 0, toNum As Integer = 0
        ' Either end of the range fills in for the other. FROM=1005 alone gives 1005 to 1005.
        ' FROM=1000 TO=1004 gives a count of 5 in fromId2. A non-numeric value becomes 0 through
        ' Val and ends the run with status 8.
        If ToID = "" Then
            ToID = FromID
        End If
        If FromID = "" Then
            FromID = ToID
        End If
        fromNum = Val(FromID)
        toNum = Val(ToID)
        If fromNum = 0 Then fromNum = toNum
        If toNum = 0 Then toNum = fromNum
        fromId2 = Val(ToID) - fromNum + 1
        If fromNum = 0 Or toNum = 0 Then
            Call StatusWrite("8, From / start order is zeror From=" + FromID + " to=" + ToID, 2)
            CloseEnd()
        End If
        ' FROM=1010 TO=1005 gives 1005 - 1010 + 1 = -4, so status 8 is written and the run ends.
        If fromId2 <= 0 Then
            StatusWrite("8, From order > To Order From=" + FromID + ">" + ToID, 2)
            CloseEnd()
        End If
        SpecCharHouseKeeping()
        Dim Fn As String = "", fs As System.IO.TextReader, FileContents As String
        Fn = OutFFn
        ' Only the last dot-separated part is replaced. For example, D:\data\orders.txt gives
        ' D:\data\orders.XML. A name with no dot leaves Fn equal to OutFFn.
        sAR = Split(Fn, ".")
        sarCnt = UBound(sAR)
        If sarCnt > 0 Then
            sAR(sarCnt) = "XML"
            Fn = Join(sAR, ".")
        End If
        ' Each run starts a new download file, so a rerun does not export earlier orders again.
        System.IO.File.Delete(Fn)
        ' Created on OutFFn itself, not on the XML download file, so the export path is created or
        ' overwritten before any download starts.
        TheXMLTextWriter = New System.Xml.XmlTextWriter(OutFFn, Nothing)

        If MyTesting Then
            ' Only the token length is logged, never the token itself.
            FnDebug("Token" + NL + "length " + CStr(Len(TokenID)))
        End If
        ' A failed download with retB 7 stops the loop and goes on to conversion. Any other
        ' failure writes status 4 and leaves Main without calling CloseEnd.
        For OrderWorkingOn = fromNum To toNum
            If Not yp.DownloadOrder(Fn, StoreID, TokenID, OrderWorkingOn, I) Then
                If retB <> 7 Then
                    Call StatusWrite("4,Download Orders failed " & I, 2)
                    Exit Sub
                End If
                Exit For
            End If
            If Not isMoreOrderExists Then
                Exit For
            End If
        Next
        Dim TextToClean As String = ""
        If Not My.Computer.FileSystem.FileExists(Fn) Then
            Call StatusWrite("12, Temp output file does not exist " + Fn, 2)
            CloseEnd()
        End If
        fs = System.IO.File.OpenText(Fn)
        FileContents = fs.ReadToEnd()
        fs.Close()
        TextToClean = FileContents
        ' The CR+LF pair is replaced first so that it becomes one space, not two.
        TextToClean = Replace(Replace(Replace(Replace(TextToClean, NL, " "), Chr(13), " "), Chr(10), " "), Chr(9), " ")
        TextToClean = Replace(Replace(Replace(Replace(TextToClean, NLc, " "), CRc, " "), LFc, " "), Tc, " ")
        xd = New XmlDocument
        ' The added root element gives LoadXml a single document element even when the file holds
        ' several top-level elements.
        xd.LoadXml("<root>" + TextToClean + "</root>")
        yp.ConvertToText(xd, OutFFn)
        Call StatusWrite("0,OK, Count=" + CStr(TotalOrderCnt), 2)
        Exit Sub

' For error 57 the user is asked to free the file: Yes resumes the failing line, No leaves Main.
' Every other error writes status 16 and ends the process.
ERror_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "ObmeLia Err=" + CStr(Ern) + " " + Erd
        If Ern = 57 Then
            Msg = "Another process is using the file. Please close hit then click on YES, No to termrinate " + NL + OutFFn
            retB = MsgBox(Msg, MsgBoxStyle.YesNo)
            If retB = 6 Then
                Resume 'Try Again
            End If
            Exit Sub
        End If
        If MyTesting Then
            Stop
            Resume
        End If
        Call StatusWrite("16," + Msg, 2)
        CloseEnd()
    End Sub
    ''' <summary>
    ''' Each argument has the form NAME=value, and names are compared case-insensitively. An unknown
    ''' name writes status 12 and returns False, leaving later arguments unapplied. Main ignores the
    ''' result. A name other than SYNCED with no "=value" raises an index error, which shows a
    ''' message, writes status 16 and ends the process.
    ''' </summary>
    Private Function SetArgs(ByVal pArgsAR() As String, ByVal pArgsCnt As Int16) As Boolean
        Dim I As Int32 = 0, j As Int32 = 0, k As Int32 = 0
        Dim L As Int32 = 0, M As Int32 = 0, W As String = ""
        Dim X As String = "", Y As String = "", Z As String = ""
        On Error GoTo ERror_Renamed
        For ArgsPtr = 0 To pArgsCnt
            sAR = Split(pArgsAR(ArgsPtr), "=")
            sarCnt = UBound(sAR)
            If UCase(sAR(0)) = "SYNCED" Then
                If sarCnt > 0 Then
                    SyncedStr = sAR(1)
                Else
                    ' With no value, SyncedStr holds the text "True".
                    SyncedStr = True
                End If
            ElseIf UCase(sAR(0)) = "MAXFLDSIZE" Then
                MaxFldSize = Val(sAR(1))
            ElseIf UCase(sAR(0)) = "STORE" Then
                TheStore = sAR(1)
                I = I
            ElseIf UCase(sAR(0)) = "TIMEOUT" Then
                TimeToEnd = Val(sAR(1))
            ElseIf UCase(sAR(0)) = "FROM" Then
                FromID = sAR(1)
            ElseIf UCase(sAR(0)) = "TO" Then
                ToID = sAR(1)
            ElseIf UCase(sAR(0)) = "PTH" Then
                Pth = SlashAdd(sAR(1))
            ElseIf UCase(sAR(0)) = UCase("StatusOK") Then
                StatusIDOKAR = Split(sAR(1), ",")
            ElseIf UCase(sAR(0)) = UCase("StatusNG") Then
                StatusIDNGAR = Split(sAR(1), ",")
            ElseIf UCase(sAR(0)) = "OUTFFN" Then
                ' The directory part becomes Pth only when Pth is empty. For example,
                ' C:\exp\out.txt splits into C:, exp, out.txt; blanking the last part and
                ' rejoining gives C:\exp\.
                Z = sAR(1)
                sAR3 = Split(Z, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then
                        Pth = SlashAdd(Join(sAR3, "\"))
                    End If
                End If
                OutFFn = sAR(1)
            ElseIf UCase(sAR(0)) = "LOGFFN" Then
                StatusFFn = sAR(1)
                sAR3 = Split(StatusFFn, "\")
                sar3Cnt = UBound(sAR3)
                If sar3Cnt > 0 Then
                    sAR3(sar3Cnt) = ""
                    If Pth = "" Then
                        Pth = SlashAdd(Join(sAR3, "\"))
                    End If
                End If
            ElseIf UCase(sAR(0)) = "RUN" Then
                DoRun = True
            ElseIf UCase(sAR(0)) = "STOREID" Then
                StoreID = sAR(1)
            ElseIf UCase(sAR(0)) = "DATA" Then
                Z = sAR(1)
                TokenID = GetKeyFromData(Z)
            Else
                Call StatusWrite("12,Set Args Load wrong parameter " + sAR(0), 2)
                Return False
            End If
        Next
        Return True
ERror_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Set Args Err=" + CStr(Ern) + " " + Erd
        If MyTesting Then
            Stop
            Resume
        End If
        MsgBox(Msg)
        Call StatusWrite("16," + Msg, 2)
        End
    End Function
    ''' <summary>
    ''' Stores the given value in TokenID and returns it unchanged.
    ''' </summary>
    Private Function GetKeyFromData(ByVal TheKey As String) As String

        Dim I As Int16 = 0, j As Int16 = 0, k As Int16 = 0, w As Int16 = 0, aa As Int16 = 0, X As String = "", Y As String = "", Z As String = ""
        TokenID = TheKey
        Return TokenID
        On Error GoTo ERror_Renamed

        TokenID = ""
        If Mid(TheKey, 7, 1) = "0" Then
            Z = Mid(TheKey, 11, 1) + Mid(TheKey, 13, 1) + Mid(TheKey, 8, 1) + Mid(TheKey, 16, 1)
            k = Val(Z)
            k = k / 3
            I = Month(Today()) * 32 + Day(Today()) + 1
            If k = I Or MyTesting Then
                Y = ""
                Y = Mid(TheKey, 4, 1) + Mid(TheKey, 2, 1) + Mid(TheKey, 5, 1) + Mid(TheKey, 3, 1)
                j = Val(Y)
                TokenID = ""
                For I = j To 1 Step -1
                    X = Mid(TheKey, I + 20 - 1, 1)
                    TokenID += X
                Next
                I = I
                If MyTesting Then
                End If
            Else
                FnDebug("From Load i3 " + CStr(k) + "/" + CStr(I))
                Return ""
            End If
        Else
            I = I
        End If
        Return TokenID
ERror_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Args Err=" + CStr(Ern) + " " + Erd + " " + WhereAt
        If MyTesting Then
            Stop
            Resume
        End If
        FnDebug(Msg)
        MsgBox(Msg)
        Exit Function
    End Function
    ''' <summary>
    ''' A leading ";" leaves the array and the count untouched. Otherwise one leading slash is
    ''' dropped and the rest is split on "/". For example, "/FROM=100 / TO=105" gives "FROM=100" and
    ''' "TO=105" after trimming, with a count of 1. A value containing "/" would be split too.
    ''' </summary>
    Sub GetArgs(ByRef pArgsAR() As String, ByVal pArgs As String, ByRef pArgsCnt As Int16)
        Dim I As Int16 = 0, X As String = ""
        On Error GoTo ERror_Renamed
        If Left(pArgs, 1) = ";" Then 'pass thru
            Exit Sub
        End If
        X = pArgs
        If Left(X, 1) = "/" Then
            X = Mid(X, 2)
        End If
        pArgsAR = Split(X, "/")
        pArgsCnt = UBound(pArgsAR)
        For I = 0 To pArgsCnt
            pArgsAR(I) = Trim(pArgsAR(I))
        Next

        Exit Sub
ERror_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Get Args Err=" + CStr(Ern) + " " + Erd + " " + WhereAt
        If MyTesting Then
            Stop
            Resume
        End If
        FnDebug(Msg)
        MsgBox(Msg)
    End Sub

    ''' <summary>
    ''' For example, C:\a becomes C:\a\. A path already ending in a backslash, or an empty string,
    ''' is returned as given.
    ''' </summary>
    Function SlashAdd(ByVal ps) As String

        SlashAdd = ps
        If ps <> "" Then
            If Right(ps, 1) <> "\" Then
                SlashAdd = SlashAdd + "\"
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends one line per call to a debug file in Pth, using file number 5, and opens and closes
    ''' the file each time. The name, including the date suffix, is fixed on the first call for the
    ''' rest of the process, and that first call also writes the version. Each line carries the
    ''' date, the time and the seconds since the previous call (0 on the first). A missing folder
    ''' ends the run; other errors return False, and access errors show no message box.
    ''' </summary>
    Function FnDebug(ByVal pID) As Boolean
        Static Fno As Int32 = 5, LogFn As String = "", Heading As Boolean, LastTime As Double = 0
        Dim Elp As Double = 0, s As String = "", s2 As String = ""
        On Error GoTo ERror_Renamed
        If InStr(UCase(Pth), "PROGRAM FILES") > 0 Then
        End If
        If Not SysFileObj.FolderExists(Pth) Then
            MsgBox("Debug Folder not found " + Pth)
            CloseEnd()
        End If
        If LogFn = "" Then
            s2 = ""
            If Not MyTesting Then
                s2 = "_" + Format(Today, "yyyyMMdd")
            End If
            LogFn = Pth + "DebugObmeLia" + s2 + ".log"
            FileOpen(Fno, LogFn, OpenMode.Append)
            PrintLine(Fno, My.Application.Info.Version.ToString)
        Else
            FileOpen(Fno, LogFn, OpenMode.Append)
        End If
        If Not Heading Then
            Heading = True
        End If
        If LastTime > 0 Then
            Elp = Timer - LastTime
        End If
        s = Today + " " + TimeOfDay + " " + Format(Elp, "###0.0000") + " "
        PrintLine(Fno, s & pID & " " & WhereAt)
        FileClose(Fno)
        LastTime = Timer
        Return True
ERror_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "Fn debug Err=" + CStr(Ern) + " " + Erd
        If InStr(LCase(Erd), "access") = 0 Then
            MsgBox(Msg)
        Else
            Msg = "Access Error - This is a user permissions problem. " + Msg
        End If
        Return False
    End Function
    ''' <summary>
    ''' A mode of 2 is OpenMode.Output, so each call replaces the status file and the file ends
    ''' holding only the last message. Codes used: 0 OK, 4 download, 8 range, 12 path or argument,
    ''' 16 run-time error. In testing it stops and returns before pExit is checked.
    ''' </summary>
    Function StatusWrite(ByVal pMsg, Optional ByVal pMode = 2, Optional ByVal pOpen = True _
     , Optional ByVal pClose = True, Optional ByVal pFno = 3, Optional ByVal pExit = False) As Boolean
        If pOpen Then
            FileOpen(pFno, StatusFFn, pMode)
        End If
        FnDebug("Status Write - " & pMsg)
        PrintLine(pFno, pMsg)
        If pClose Then
            FileClose(pFno)
        End If
        If MyTesting Then
            Stop
            Return True
        End If
        If pExit Then CloseEnd()
        Return True
    End Function
    ''' <summary>
    ''' Removes the first item once per original count and stops at the first error, which is
    ''' recorded in Ern and Erd. The caller's variable is then given a new Collection in any case.
    ''' </summary>
    Sub CollectionClear(ByRef pCol)
        Dim i2
        Ern = 0
        On Error GoTo ERror_Renamed
        For i2 = 0 To pCol.count - 1
            If Ern <> 0 Then Exit For
            pCol.Remove(1)
        Next
        On Error GoTo 0
        pCol = New Collection
        Exit Sub
ERror_Renamed:
        Ern = Err.Number
        Erd = Err.Description
        Resume Next
    End Sub
    ''' <summary>
    ''' Closes file number 2, ignoring errors, and terminates the process, so no statement after a
    ''' call to it runs.
    ''' </summary>
    Sub CloseEnd()
        On Error Resume Next
        FileClose(2)
        End
    End Sub
End Module
