''' <summary>
''' Runs a batch of Amazon commands for a caller, which may be a COM client given the AutoDual class
''' interface. The caller first fills the ID, key and argument fields, then calls AmazonDoFunction.
''' That function splits AmazonArgStr on semicolons and each command on spaces, then hands each
''' command to AmazonSupport.DoMainFunction. Progress messages pass through OngoingStatusUpdate,
''' which logs them and forwards them to AmazonOngoingStatus.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="System.Diagnostics.Trace.WriteLine([System.Char]) ")> _
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="System.Console.WriteLine([System.Char]) ")> _
<Global.System.Runtime.InteropServices.ClassInterface(Global.System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class AmazonClass
    Public Const AmazonAppVerCon As String = AppVerCon
    Public AmazonArgStr As String = ""
    Public AmazonMarketplaceId As String = ""
    Public AmazonMerchantId As String = ""
    Public AmazonAccessKeyId As String = ""
    Public AmazonSecretAccessKey As String = ""

    Public AmazonResultsReason As String

    Public AmazonSleepTimeSecs1 As Short = 40
    Public AmazonSleepTimeSecs2 As Short = 20

    ''' <summary>
    ''' Late-bound target for status messages: Nothing drops them, a String is overwritten with each
    ''' message, and any other object must expose items.add.
    ''' </summary>
    Public AmazonOngoingStatus

    '---------------------------------------------
    Public Function OngoingStatusUpdate(ByVal pMsg As String) As Boolean
        ' If the target has no usable items.add, the error lands at Xit, where it is logged and
        ' the function returns False.
        On Error GoTo Xit
        CommonSCl.FnDebug(pMsg)
        If AmazonOngoingStatus Is Nothing Then
        ElseIf VarType(AmazonOngoingStatus) = VariantType.String Then
            AmazonOngoingStatus = pMsg
        Else
            AmazonOngoingStatus.items.add(pMsg)
        End If
        OngoingStatusUpdate = True
        Exit Function

Xit:
        Dim Ern As Integer
        Dim Erd, Msg As String
        Ern = Err.Number : Erd = Err.Description : Msg = "Ongoing Status Update Err=" & Ern & " " & Erd
        ' In testing mode the debugger stops here and Resume retries the failing line.
        If MyTesting Then
            Stop : Resume
        End If
        CommonSCl.FnDebug(Msg & vbCrLf & pMsg)
    End Function
    '------------------------------------------
    Public Function AmazonDoFunction(Optional ByRef pOutOnGoingStatus As String = "", Optional ByRef pOutReason As String = "") As Boolean
        Dim i As Short = 0
        Dim j As Short = 0
        Dim k As Short = 0
        Dim ArgsAR() As String
        Dim ndx As Short
        Dim uu As Short
        Dim ErMsg As String = ""
        Dim ThisParm As String = ""
        Dim FileNme As String = ""
        On Error GoTo ErrorHandler

        CommonSCl.FnDebug("Do Function Entered V" & AppVerCon & " Calling from=" & My.Application.Info.Version.ToString & " doing " & AmazonArgStr)

        ' Resets state declared outside this class so that values from an earlier call don't leak
        ' into this batch.
        WaitFor = True
        DelayTimeSecs = 40
        DelayTimeOutSecs = 240
        TheFn = ""
        TheFFn = ""
        TransNdx = 0 : TransIDAR = Nothing : TransSKUsAR = Nothing
        TheFFn = ""
        ProdPath = "" : StatusFFn = ""

        ' Running from one of these folders turns on testing mode, which makes both error handlers
        ' stop in the debugger.
        If InStr(My.Application.Info.DirectoryPath.ToLower, "\accnt\code\") > 0 _
                        OrElse InStr(My.Application.Info.DirectoryPath.ToLower, "\accntcodesuppport\") > 0 _
                        OrElse InStr(My.Application.Info.DirectoryPath.ToLower, "\accntcodepackaging\") > 0 Then
            MyTesting = True : TestingDontUpdate = False
            MyComputer = True
        End If

        ' Collapses runs of spaces in two passes; a run of five spaces becomes three, then two, so
        ' long runs can leave empty arguments after the split.
        AmazonArgStr = Replace(Replace(AmazonArgStr, "   ", " "), "  ", " ")

        uu = 0
        ndx = 0

        ArgsAR = Split(AmazonArgStr, ";")

        ndx = UBound(ArgsAR)
        i = ArgsAR.Length
        ' Stays as the reason, and the result stays False, when every command is blank.
        pOutReason = "No Requests"

        Dim X As String

        ' Each non-empty command overwrites the result, so it reflects the last command run,
        ' unless a Cancel ends the loop early.
        For uu = 0 To ndx
            X = ArgsAR(uu).Trim
            If X = "" Then
            Else
                ThisParm = X
                CommonSCl.FnDebug("Do Function Executing " & X)
                Dim DateStart As DateTime = Now
                Dim DateComplete As DateTime = Now

                ' IndexOf is zero-based but Mid and InStr are one-based, hence the extra 1; for x
                ' file "a.txt" the 'f' is at index 2, giving 9, the position of 'a', and Mid takes
                ' up to the closing quote.
                i = ThisParm.ToLower.IndexOf("file """)
                If i > 0 Then
                    i += Len("file """) + 1
                    j = InStr(i, ThisParm, """")
                    FileNme = Trim(Mid(ThisParm, i, j - i))
                    i = i
                End If

                My.MySettings.Default.marketplaceId = AmazonMarketplaceId
                My.MySettings.Default.merchantId = AmazonMerchantId

                ThisParm = Replace(Replace(ThisParm, "   ", " "), "  ", " ")

                ' Stored in the AmazonSupport.ArgsAR field and also passed as an argument.
                AmazonSupport.ArgsAR = Split(ThisParm, " ")
                OngoingStatusUpdate("Starting Amazon Function " & ThisParm)

                If AmazonSupport.DoMainFunction(AmazonSupport.ArgsAR, pOutReason, pOutOnGoingStatus) = False Then
                    i = i
                    ' RetB is set elsewhere; Cancel stops the whole batch, while any other failure
                    ' moves on to the next command.
                    If RetB = MsgBoxResult.Cancel Then
                        AmazonDoFunction = False
                        Exit For
                    End If
                    AmazonDoFunction = False
                Else
                    i = i
                    ' Clears any reason left by an earlier failed command.
                    pOutReason = ""
                    AmazonDoFunction = True
                End If
            End If
        Next ' next command
Xit:
        CommonSCl.FnDebug("Amazon Do Funnction Exit " & CStr(AmazonDoFunction) & " " & pOutReason)
        Exit Function

' Logs through StatusWrite, returns the message in pOutReason and reports False through Xit.
ErrorHandler:
        CommonSCl.Ern = Err.Number
        CommonSCl.Erd = Err.Description
        CommonSCl.Msg = "Amazon Do Function Err=" & CommonSCl.Ern & " " & CommonSCl.Erd
        If MyTesting Then
            Stop : Resume
        End If
        pOutReason = CommonSCl.Msg
        AmazonDoFunction = False
        CommonSCl.StatusWrite(CommonSCl.Msg, OpenMode.Output, True, True, 3, True)
        Resume Xit


    End Function

    ''' <summary>
    ''' Public parameterless constructor, which COM clients need in order to create the class.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
