Imports Scripting
Module YahooServicesMainM
    ''' <summary>
    ''' Status codes are distinct Short values from 0 to 8, one per order state named in each
    ''' constant.
    ''' </summary>
    Public Const YahooOrderStatusOKen As Short = 0
    Public Const YahooOrderStatusFrauden As Short = 1
    Public Const YahooOrderStatusCancelleden As Short = 2
    Public Const YahooOrderStatusReturneden As Short = 3
    Public Const YahooOrderStatusOnHoldEn As Short = 4
    Public Const YahooOrderStatusPendingEn As Short = 5
    Public Const YahooOrderStatusShipPartEn As Short = 6
    Public Const YahooOrderStatusShippedEn As Short = 7
    Public Const YahooOrderStatusTrackedEn As Short = 8
    Public StatusID As String
    Public StatusIDOKAR() As String
    Public StatusIDNGAR() As String
    Public isMoreOrderExists As Boolean = True
    Public OrderWorkingOn As Integer = 0
    ''' <summary>
    ''' Writes pS to a debug file only while TestMain.MyTesting is set. The file name comes from
    ''' pFFn, or else from pFN placed under Z:\Temp\, or else Z:\Temp\XMLDEB.XML.
    ''' </summary>
    Function XMLDeb(ByRef pS As String, Optional ByRef pNL As Boolean = False, Optional ByRef pEnding As String = "", Optional ByRef pFFn As String = "", Optional pFN As String = "") As Boolean
        Dim J As Short = 0
        Dim Fn As String
        Dim Fna() As String
        Dim n As Short
        Dim Path1 As String = ""
        Fn = pFFn
        ' When not testing, nothing is written and the result is still True.
        If Not TestMain.MyTesting Then Return True
        If pFN <> "" And Fn = "" Then
            Fn = "Z:\Temp\" & pFN
        End If
        ' A name with no dot gets ".XML" added. For example, pFN "Order1" gives "Z:\Temp\Order1",
        ' which splits into one part, so n is 0 and the name becomes "Z:\Temp\Order1.XML".
        Fna = Split(Fn, ".")
        n = UBound(Fna)
        If n = 0 And Fn <> "" Then Fn = Fn & ".XML"
        If Fn <> "" Then
            Fna = Split(pFFn, "\")
            n = UBound(Fna)
            If n > 1 Then
                Fna(n) = ""
                Path1 = Join(Fna, "\")
            End If
        End If
        If Fn = "" Then Fn = "Z:\Temp\XMLDEB.XML"
        ' This check is case-sensitive. The flag is stored in TestMain.B and passed on as
        ' pUseTextWrite.
        TestMain.B = InStr(pS, "UTF-16") > 0
        XMLWriteToFile(pS, pNL, pEnding, Fn, TestMain.B)
        Return True
    End Function
    ''' <summary>
    ''' Overwrites the target file with pS. The default pFFn is not Nothing, so the name built from
    ''' pEnding is used only when a caller passes Nothing explicitly.
    ''' </summary>
    Function XMLWriteToFile(ByRef pS As String, Optional ByRef pNL As Boolean = False, Optional ByRef pEnding As String = "", Optional ByRef pFFn As String = "Z:\Temp\XMLDebug", Optional ByVal pUseTextWrite As Boolean = False) As Boolean
        Dim J As Short = 0
        Dim K As Short = 0
        Dim L As Short = 0
        Dim M As Short = 0
        Dim N As Short = 0
        On Error GoTo ErrorHandler
        TestMain.retB = 0
        Dim Fn As String
        Dim s1 As String
        If Not IsNothing(pS) Then
            s1 = pS
        End If
        Fn = "Z:\temp\XMLDebug" & pEnding & ".xml"
        If Not IsNothing(pFFn) Then
            Fn = pFFn
        End If
        s1 = pS
        J = InStr(pS, "utf-8")
        If J > 0 Then
        End If
        ' With pNL set, RepWNL puts a line break after every ">", so each tag ends its own line.
        If pNL Then
            s1 = RepWNL(s1)
        End If
        ' "utf-16" is replaced in any letter case. WriteAllText without an encoding writes UTF-8, so
        ' the declaration then matches the bytes.
        s1 = Replace(s1, "utf-16", "utf-8", 1, -1, CompareMethod.Text)
        If Not pUseTextWrite Then
            My.Computer.FileSystem.WriteAllText(Fn, s1, False)
        Else
            My.Computer.FileSystem.WriteAllText(Fn, s1, False)
        End If
        Return True
' The error number and description are kept in TestMain. While testing, Stop breaks into the
' debugger and Resume retries the failing line; otherwise the result is False.
ErrorHandler:
        TestMain.Ern = Err.Number
        TestMain.Erd = Err.Description
        TestMain.Msg = "XML WRite to File Err=" & TestMain.Ern & " " & TestMain.Erd
        If TestMain.MyTesting Then
            Stop
            Resume
        End If
        Return False
    End Function
    ''' <summary>
    ''' Counts matches of pFnd in pS and returns their 1-based positions in pOutWhere, each followed
    ''' by a comma. Both strings are uppercased when pCaps is True.
    ''' </summary>
    Function xHowMany(pS As String, pFnd As String, Optional ByRef pOutWhere As String = "", Optional pCaps As Boolean = True) As Integer
        Dim FndIt As Boolean, K As Integer = 1, KK As Integer = 0
        Dim S1 As Object = "", Fnd As String = ""
        Dim S2 As Object = "", S3 As Object = ""
        FndIt = (pOutWhere <> "")
        pOutWhere = ""
        S1 = pS
        Fnd = pFnd
        If pCaps Then
            S1 = UCase(S1)
            Fnd = UCase(Fnd)
        End If
        Do Until K = 0
            K = InStr(K, S1, Fnd)
            If K > 0 Then
                pOutWhere = pOutWhere & K & ","
                KK = KK + 1
                ' The next search starts one past the current match, so overlaps count: "aaa" with
                ' "aa" gives 2 and "1,2,".
                K = K + 1
            End If
        Loop
        Return KK
    End Function
    Public Function RepWNL(ByRef pStr) As String
        Dim RetS As String
        RetS = Replace(pStr, ">", ">" & vbCrLf)
        Return RetS
    End Function
    ''' <summary>
    ''' Returns the text after pFnd up to the next pEndDLM, or "" if either is missing. For example,
    ''' "&lt;Id&gt;42&lt;/Id&gt;" with "&lt;Id&gt;" puts K at 5 and K2 at 7, giving "42".
    ''' </summary>
    Public Function GetTagData(pS As String, pFnd As String, Optional ByVal pStartLng As Integer = 1, Optional ByVal pEndDLM As String = "<", Optional ByVal pEndTagDLM As String = ">") As String
        Dim K As Integer, K2 As Integer, K3 As Integer
        Dim S, S1 As String, S2 As String
        S1 = ""
        S = ""
        S2 = ""
        K = InStr(pStartLng, pS, pFnd)
        If K > 0 Then
            K = K + Len(pFnd)
            If Microsoft.VisualBasic.Right(pS, Len(pEndTagDLM)) <> pEndTagDLM Then
                K3 = InStr(K, pS, pEndTagDLM)
            End If
            K2 = InStr(K, pS, pEndDLM)
            If K2 > 0 Then
                S1 = Mid(pS, K, K2 - K)
            End If
        End If
        Return S1
    End Function
End Module
