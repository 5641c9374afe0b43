' Shared module for the program. It holds global state and constants and provides logging, console
' output, debug dumps and hashing. FnDebug writes timestamped trace lines to a debug log; it
' buffers them in memory until ProdPath is set and then flushes them. OpenLog, CloseLog and
' WriteLog share file number TransLogFno, the cached name ErrLogFFn and the LogOpened flag, so
' whichever of them runs first fixes the transaction log's name. StatusWrite always copies its
' message to FnDebug, while ConsoleWrite reports there only when writing fails.
Option Strict Off
Option Explicit On

Imports MarketplaceWebService
Imports MarketplaceWebService.Model

Imports System.Text
Imports System.Security.Cryptography

Module CommonSCl
    Public DoingXML As String = ""
	Public RetB As MsgBoxResult = vbFalse
    ''' <summary>
    ''' File number reserved for the transaction log. OpenLog, CloseLog and WriteLog all print
    ''' through it rather than through their pFno argument.
    ''' </summary>
    Public TransLogFno As Integer = 113
    ''' <summary>
    ''' Cached transaction log path. Whichever log routine runs first sets it, and it is reused
    ''' afterwards; clearing it makes the next call rebuild the name.
    ''' </summary>
    Public ErrLogFFn As String = ""
    Public TransLogFn = "TransObvaTia"
    Public AppVer As String = My.Application.Info.Version.ToString()
    Public AppVerFormat4 As String = ""
    ''' <summary>
    ''' True while TransLogFno is open; WriteLog checks it so that it does not reopen a file that is
    ''' already open.
    ''' </summary>
    Public LogOpened As Boolean
    ''' <summary>
    ''' Folder prefix for the logs. It is joined directly to file names, so it should end in a
    ''' backslash, which SlashAdd provides; while it is empty, FnDebug buffers its lines in memory.
    ''' </summary>
    Public ProdPath As String = ""
    Public ProdPathSCI As String = ""
    ''' <summary>
    ''' Ern, Erd and Msg are shared error slots, overwritten by FnDebug and CollectionClear.
    ''' </summary>
    Public Ern As Integer = 0
    Public Erd As String = ""
    Public Msg As String = ""
    Public L As Long = 0
    Public L1 As Long = 0
    Public L2 As Long = 0

	''' <summary>
	''' When True, FnDebug and OpenLog drop the date suffix from log names, and error handlers Stop
	''' and then Resume to retry the failing line.
	''' </summary>
	Public MyTesting As Boolean = False
    Public TestingDontUpdate As Boolean = False
	Public MyComputer As Boolean = False

    ''' <summary>
    ''' Target file for StatusWrite; when it is empty, status messages go only to the debug log.
    ''' </summary>
    Public StatusFFn As String = ""
    Public Pth As String = ""

	''' <summary>
	''' Appended to every FnDebug line to mark the current location.
	''' </summary>
	Public WhereAt As String = ""

    Public sAR() As String
    Public sarCnt As Short
    Public sAR2() As String
    Public sar2Cnt As Short
    Public sAR3() As String
    Public sar3Cnt As Short


    Public Const SemiColon As String = ";"
    Public Const Colon As String = ":"
    ''' <summary>
    ''' rBracket holds the opening brace and lBracket the closing one.
    ''' </summary>
    Public Const rBracket As String = "{"
    Public Const lBracket As String = "}"
    Public Const Comma As String = ","
    Public Const Slash As String = "\"

    Public Const Tilde As String = "~"
    Public Const ParenOp As String = "("
    Public Const ParenCl As String = ")"
    Public Const LorveTorGuidGenMaster As String = "{30FDD6FC-BA43-4a7c-9429-7FA334FF2411}"
    Public B As Boolean
    Public B1 As Boolean
    Public B2 As Boolean
    Public B3 As Boolean

    Public Const OurExt As String = "AID"
    Public Const SP As String = " "
    Public Const SP2 As String = "  "
    Public Const SP3 As String = "   "
    Public Const NIL As String = ""
    Public Const NL As String = vbNewLine
    Public Const t As String = vbTab
    Public Const TS2 As String = vbTab & vbTab
    Public Const TS3 As String = vbTab & vbTab & vbTab
    Public Const TS4 As String = vbTab & vbTab & vbTab & vbTab
    Public Const DQ As String = """"
    Public Const DDQ As String = """" & """"
    Public Const SQ As String = "'"

    Public Const accessKeyId0 As String = "YOUR_ACCESS_KEY_ID_0"
    Public Const TheAccessKeyId As String = "YOUR_ACCESS_KEY_ID"
    Public Const accessKeyId1 As String = "YOUR_ACCESS_KEY_ID_1"
    Public Const secretAccessKey0 As String = "YOUR_SECRET_ACCESS_KEY_0"
    Public Const ThesecretAccessKey As String = "YOUR_SECRET_ACCESS_KEY"
    Public Const secretAccessKey1 As String = "YOUR_SECRET_ACCESS_KEY_1"
    Public D As Double
    Public D1 As Double
    Public D2 As Double
    Public D3 As Double
    Public D4 As Double
    Public D5 As Double
    Public V
    Public V1
    Public V2
    Public V3
    Public V4
    Public V5
    Public O
    Public O1
    Public O2
    Public O3
    Public O4
    Public O5
    Public Const TheWildCard As String = "%"


	Public Const ArgDownload As String = "download"
	Public Const ArgDownloadFBA As String = "downloadfba"
	Public Const ArgDownloadOrdersAndByDateAndFBA As String = "DownloadOrdersAndByDateAndFBA"


    ''' <summary>
    ''' Appends a backslash unless pS is empty or already ends with one, so "logs" becomes "logs\"
    ''' and "logs\" stays the same. Because pS is ByRef, the caller's variable is changed as well as
    ''' returned.
    ''' </summary>
    Public Function SlashAdd(ByRef pS As String) As String
        If pS & "" = "" Or Right(pS, 1) & "" = "\" Then
        Else
            pS = pS & "\"
        End If
        SlashAdd = pS
    End Function
''' <summary>
''' Appends one line to the debug log: date, time, seconds since the previous call formatted
''' "###0.0000" (1.5 gives "1.5000"), then pID and WhereAt. Static fields keep state between calls:
''' X caches the log name, DA and CA buffer lines while ProdPath is empty, and First controls the
''' header.
''' </summary>
Function FnDebug(pID) As Boolean
Static X As String = ""
Static Fno As Integer = 15
Static First As Boolean
Static LastDT As Double = 0
Static TempAccumFFn As String
Static DA() As String
Static CA As Short = 0
' Once the error handler sets this flag, every later call returns False at once without touching
' the file.
Static DebugFailed As Boolean

    Dim RetStr As String
    Dim D As Double
    Dim FFn As String = ""
    Dim y As String = ""
    Dim Z As String = ""
    Dim b As Short = 0

    D = 0
	RetStr = ""
    On Error GoTo Err_Err
    If DebugFailed Then
        FnDebug = False
        Exit Function
    End If
    FFn = ""
    If ProdPath = "" Then
    End If
    FFn = ProdPath
    ' LastDT is zero only before the first successful write, so the first line shows 0.0000
    ' elapsed.
    If LastDT > 0 Then D = Timer - LastDT
    RetStr = Today() & SP & TimeOfDay() & SP & Format(D, "###0.0000") & SP
    ' Without ProdPath, the line is also kept in DA (indices 0 to 200) and the log is named after
    ' a temp file. The first temp name is remembered in TempAccumFFn and reused, except while
    ' testing, when each call takes a fresh one.
    If ProdPath = "" Then
        If CA = 0 Then
            ReDim DA(200)
        End If
        FFn = My.Computer.FileSystem.GetTempFileName
        If MyTesting Then
        ElseIf Not TempAccumFFn = "" Then
            FFn = TempAccumFFn
        Else
            TempAccumFFn = FFn
        End If
        DA(CA) = RetStr & pID & SP & WhereAt
        CA += 1
    Else
        b = b
    End If

    If InStr(UCase(Pth), "PROGRAM FILES") > 0 Then
    End If
    ' The name is built once: folder or temp path, then DebugObvaTia, then _yyyyMMdd unless
    ' testing, then .log.
    If X = "" Then
        y = ""
        If Not MyTesting Then
            y = "_" & Format(Today(), "yyyyMMdd")
        End If
        X = FFn & "DebugObvaTia" & y & ".log"
    End If
    ' Only the first write of the run adds the header with the assembly name, version and folder.
    If Not First Then
        Microsoft.VisualBasic.FileOpen(Fno, X, OpenMode.Append)
        PrintLine(Fno, My.Application.Info.AssemblyName.ToString & SP & My.Application.Info.Version.ToString & " " & My.Application.Info.DirectoryPath.ToString & " this module bld 1.0.1.14")
    Else
        Microsoft.VisualBasic.FileOpen(Fno, X, OpenMode.Append)
    End If
    ' Once ProdPath is available, the buffered lines are flushed ahead of the current line and the
    ' buffer count is reset.
    If CA > 0 And Not ProdPath = "" Then
        PrintLine(Fno, "Temp file=" & TempAccumFFn & " this module bld 1.0.1.14")
        For b = 0 To CA - 1
            PrintLine(Fno, DA(b))
        Next b
        CA = 0
    End If
    If Not First Then First = True
    PrintLine(Fno, RetStr & pID & SP & WhereAt)
    ' The file is closed after each line, so earlier lines are already on disk and file number 15
    ' is free between calls.
    FileClose(Fno)
    LastDT = Timer
    ' Clearing X while ProdPath is empty makes the next call rebuild the name, so the log moves
    ' under ProdPath once it is set.
    If ProdPath = "" Then
        X = ""
    End If
    FnDebug = True
    Exit Function
Err_Err:
    Ern = Err.Number
    Erd = Err.Description
    Msg = "Fn debug Err=" & Ern & SP & Erd
    If MyTesting Then
        Stop
        Resume
    End If
    DebugFailed = True
	' Errors whose text mentions access are reported as a permissions problem. Either way a
	' message box is shown and debug logging stops for the rest of the run.
	If InStr(LCase(Erd), "access") Then
		Msg = "Access Error - This is a user permissions problem. " & Msg
		MsgBox(Msg & " debug terminating ")
	Else
		MsgBox(Msg)
	End If
	FnDebug = False
End Function
''' <summary>
''' Writes only the version header; pMsg is not printed. Whichever of OpenLog, CloseLog or WriteLog
''' sets ErrLogFFn first decides the file name for all of them. Here it is
''' "TransObvaTia_yyyyMMdd.log", with no date while testing.
''' </summary>
Function OpenLog(ByVal pMsg As String, Optional ByVal pMode As Microsoft.VisualBasic.OpenMode = OpenMode.Append, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Integer = 3, Optional ByVal pExit As Boolean = False) As Boolean

'*****************************************************************
    Dim TempStr As String = ""
    Dim k As Integer = 0

    If ErrLogFFn = "" Then
        TempStr = "_" & Format(Today, "yyyyMMdd")
        If MyTesting Then
            TempStr = ""
        End If
        ErrLogFFn = ProdPath & TransLogFn & TempStr & ".log"
    End If

    ' With pOpen False, the caller must already have TransLogFno open, or PrintLine raises an
    ' error.
    If pOpen Then
        FileOpen(TransLogFno, ErrLogFFn, pMode)
        LogOpened = True
    End If

    PrintLine(TransLogFno, "ObvaTia ver=" & AppVer & " This module Bld 1.0.1.14")

    If pClose Then
        FileClose(TransLogFno)
        LogOpened = False
    End If
End Function
''' <summary>
''' Builds the name the same way as OpenLog, but with no underscore before the date, and likewise
''' prints only the version header and not pMsg.
''' </summary>
Function CloseLog(ByVal pMsg As String, Optional ByVal pMode As Microsoft.VisualBasic.OpenMode = OpenMode.Append, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Integer = 3, Optional ByVal pExit As Boolean = False) As Boolean
'*****************************************************************
    Dim k As Integer = 0
    Dim TempStr As String = ""
    If ErrLogFFn = "" Then
        TempStr = Format(Today, "yyyyMMdd")
        If MyTesting Then
            TempStr = ""
        End If
        ErrLogFFn = ProdPath & TransLogFn & TempStr & ".log"
    End If

    If pOpen Then
        FileOpen(TransLogFno, ErrLogFFn, pMode)
        LogOpened = True
    End If

    PrintLine(TransLogFno, "ObvaTia ver=" & AppVer & " This module Bld 1.0.1.14")

    If pClose Then
        FileClose(TransLogFno)
        LogOpened = False
    End If
End Function
''' <summary>
''' Prints pMsg to the transaction log, opening the file only if it is not already open and closing
''' it when pClose is True. Passing pClose False keeps the file open across several calls.
''' </summary>
Function WriteLog(ByVal pMsg As String, Optional ByVal pMode As Microsoft.VisualBasic.OpenMode = OpenMode.Append, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Integer = 3, Optional ByVal pExit As Boolean = False) As Boolean
'*****************************************************************
    Dim k As Integer = 0
    Dim TempStr As String = ""
    Static SI As Integer = 0

    ' On the first call of the run, a tilde in ProdPath becomes a space, the date is appended even
    ' while testing, and opening is forced.
    If ErrLogFFn = "" Then
        LogOpened = False
        ErrLogFFn = Replace(ProdPath, Tilde, SP) & TransLogFn & TempStr & ".log"
        TempStr = Format(Today, "yyyyMMdd")
        ErrLogFFn = Replace(ProdPath, Tilde, SP) & TransLogFn & TempStr & ".log"
        pOpen = True
    End If

    If pOpen And Not LogOpened Then
        FileOpen(TransLogFno, ErrLogFFn, pMode)
        LogOpened = True
        ' SI counts the lines written this run, so the version header is printed only on the first
        ' open.
        If SI = 0 Then
            PrintLine(TransLogFno, "ObvaTia ver=" & AppVer & " This module Bld 1.0.1.14")
            SI += 1
        End If
    End If

    TempStr = Format(Today, "yyyyd")
	PrintLine(TransLogFno, pMsg) : SI += 1
	If pClose Then
        FileClose(TransLogFno)
        LogOpened = False
    End If
End Function
''' <summary>
''' The default Output mode means each call replaces the status file's contents with pMsg, and the
''' message is also copied to the debug log. The function always returns True.
''' </summary>
Function StatusWrite(ByVal pMsg As String, Optional ByVal pMode As Microsoft.VisualBasic.OpenMode = OpenMode.Output, Optional ByVal pOpen As Boolean = True, Optional ByVal pClose As Boolean = True, Optional ByVal pFno As Integer = 3, Optional ByVal pExit As Boolean = False) As Boolean
    If StatusFFn = "" Then
        FnDebug("Status Write no file- " & pMsg)
    Else
        If pOpen Then
            FileOpen(pFno, StatusFFn, pMode)
        End If
        FnDebug("Status Write - " & pMsg)
        PrintLine(pFno, pMsg)
        If pClose Then
            FileClose(pFno)
        End If
    End If

    If MyTesting Then
    End If

    Return True
End Function
''' <summary>
''' Removes the first item once for each item in the original count, stopping at the first error,
''' whose number and text stay in Ern and Erd. The caller's variable is then replaced with a new
''' empty Collection regardless.
''' </summary>
Public Sub CollectionClear(ByRef pCol As Object)
    Dim i As Integer
    Ern = 0
    On Error GoTo Err_Handler
    For i = 0 To pCol.count - 1
        If Not Ern = 0 Then Exit For
        pCol.Remove(1)
        If Not Ern = 0 Then Exit For
    Next i
    On Error GoTo 0
    pCol = New Collection

    Exit Sub
Err_Handler:
    Ern = Err.Number
    Erd = Err.Description
    Resume Next

End Sub
''' <summary>
''' Closes file number 2, ignoring the error raised if it is not open, and sets RetB to vbCancel.
''' </summary>
Sub CloseEnd()
    ' this procedure simulates a close for end and makes sure everything is closed
    On Error Resume Next
    FileClose(2)
    RetB = vbCancel
End Sub
''' <summary>
''' Inserts a CRLF after each "&gt;" so that every tag starts a new line; pPrint has no effect on
''' the result.
''' </summary>
Public Function RepWNl(ByRef pXML As Object, Optional ByRef pPrint As Object = False) As String
    Dim TS As String
    TS = Replace(pXML, ">", ">" & vbCrLf)
    If CBool(pPrint) Then
    End If
    RepWNl = TS
End Function
''' <summary>
''' Overwrites an .xml file in a fixed temp folder on drive Z, named XMLDebug plus pEnding, or
''' pFnNoExt when given, using file number 7. When pNL is True, RepWNl first splits the tags onto
''' separate lines.
''' </summary>
Public Function XMLDeb(ByRef pS As Object, Optional ByRef pNL As Object = False, Optional ByRef pEnding As Object = "", Optional ByRef pFnNoExt As String = "") As Boolean
    Dim LS As String
    Dim Fn As String
    Fn = "Z:\temp\XMLDebug" & pEnding
    If Not pFnNoExt & "" = "" Then Fn = "Z:\temp\" & pFnNoExt
    LS = pS
    FileOpen(7, Fn & ".xml", OpenMode.Output)
    If CBool(pNL) Then PrintLine(7, RepWNl(LS)) Else PrintLine(7, LS)
    FileClose(7)
    XMLDeb = True
End Function
''' <summary>
''' Writes pS without a newline and returns True. On failure it logs the error through FnDebug and
''' returns False; its local Ern and Msg shadow the module fields, which stay unchanged.
''' </summary>
Function ConsoleWrite(ByVal pS As String) As Boolean
    Dim Rtn As Boolean
    On Error GoTo Err_Handler
    Console.Write(pS)
    Return True
Err_Handler:
    Dim Ern As Integer
    Dim ErrDesc As String
    Dim Msg As String
    Ern = Err.Number
    ErrDesc = Err.Description
    Msg = "Console Write Err=" & Ern & SP & ErrDesc
    If MyTesting Then
        Stop
        Resume
    End If
    FnDebug(Msg)
    Return False
End Function
''' <summary>
''' Adds vbNewLine to pS before writing it.
''' </summary>
Function ConsoleWriteLine(ByVal pS As String) As Boolean
    Dim Rtn As Boolean
    Rtn = ConsoleWrite(pS & NL)
    Return Rtn
End Function
Function SignIt(ByVal HTTP_Verb As String, ByRef pEntireRequest As String, ByRef pHeaders As String) As String
Dim RetStr As String
Dim Z As Integer
Z = 0
RetStr = ""
Dim LocalNL As String
Dim TimeStamp As String
Dim Signature As String
Dim EntireString As String


LocalNL = NL
TimeStamp = Format(Date.UtcNow(), "yyyy-MM-ddTHH:mm:ss")
Signature = ""
EntireString = pHeaders

Return RetStr
End Function
''' <summary>
''' With no key, hashes the ASCII bytes of pS with MD5 and returns 32 lowercase hex digits (16
''' bytes, two digits each). With a key, returns the Base64 of an HMAC-SHA1 over the UTF-8 bytes,
''' keyed with pKey; the 20-byte digest gives 28 characters.
''' </summary>
Function DoMD5(ByRef pS As String, Optional pKey As String = "") As String
    Dim RetStr As String = ""
    Dim HasherMD5 As System.Security.Cryptography.MD5CryptoServiceProvider
    HasherMD5 = New System.Security.Cryptography.MD5CryptoServiceProvider()
    Dim theMD5HashB() As Byte
    Dim theMD5HashStr As String

    
    If pKey = "" Then
        ' ASCII encoding turns characters above 127 into "?", so such input hashes differently
        ' from its UTF-8 form.
        Dim toHash() As Byte = System.Text.Encoding.ASCII.GetBytes(pS)
        toHash = HasherMD5.ComputeHash(toHash)

        For Each b As Byte In toHash
            RetStr &= b.ToString("x2")
        Next
        Return RetStr
    End If

    Dim theSecretKey() As Byte
    Dim theDataToSign() As Byte
    Dim theHasher As System.Security.Cryptography.HMACSHA1
    Dim theHasher256 As HMACSHA256

    Dim Encoding As New System.Text.UTF8Encoding()
    theSecretKey = Encoding.GetBytes(pKey)
    theDataToSign = Encoding.GetBytes(pS)

    theHasher = New HMACSHA1(theSecretKey)

    theHasher256 = New HMACSHA256(theSecretKey)

    theMD5HashB = theHasher.ComputeHash(theDataToSign)


    theMD5HashStr = Convert.ToBase64String(theMD5HashB)

    RetStr = theMD5HashStr

    Return RetStr
End Function
End Module
