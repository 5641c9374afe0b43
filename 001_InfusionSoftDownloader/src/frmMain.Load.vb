' Startup and control handling for the main form. The Load handler creates the XML-RPC proxy,
' applies command-line and ini settings, and preloads lookup caches. It then either runs the
' download or replays sync queries over a date range, writes a status line and, unless asked to
' stay open, ends the process. Output goes first to a temp-prefixed file that replaces the real
' output file after a run. SetCtls toggles the wait cursor and the command buttons together.
Option Explicit On
Imports CookComputing.XmlRpc
Imports Scripting

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cmdClear.Click

        ListBox1.Items.Clear()

    End Sub

    ''' <summary>
    ''' True restores the normal cursor and enables the three fetch buttons; False shows the wait
    ''' cursor and disables them.
    ''' </summary>
    Sub SetCtls(ByVal pTF As Boolean)
        If pTF Then
            Me.Cursor = Cursors.Default
        Else
            Me.Cursor = Cursors.WaitCursor
        End If
        cmdGetOrders.Enabled = pTF
        cmdGetAffiliates.Enabled = pTF
        cmdGetProducts.Enabled = pTF
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load
        Dim I, I2 As Short
        Dim iniFFn As String
        Dim LastSync As String = ""
        Dim RetMsg As String = ""
        Dim CurDate As String = ""
        Dim iniAR() As String
        Dim iniCnt As Short
        Dim iniStr As String
        Dim iniReader As System.IO.TextReader
        Dim NewSync As Date
        Dim LastDate As Date
        Dim CurrentDate As Date
        Dim Datear() As String
        Dim DaysDif As Short

        On Error GoTo DoErr

        ' The proxy is created here, but its Url is assigned only after the arguments and the ini
        ' file have been processed.
        TheInterface = XmlRpcProxyGen.Create(GetType(iFace))
        If TheCo = "" Then TheCo = "TheCo"
        If SyncedStr = "" Then SyncedStr = txtSynced.Text

        If MyTesting Then
            lblMsg.Text = Args
            If TestKey <> "" Then
                APIKey = TestKey
                txtKey.Text = TestKey
            End If
            If TestName <> "" Then
                txtCompany.Text = TestName
                TheCo = TestName
            End If
            GroupBox1.Visible = True
        End If
        ' A negative ArgsCnt triggers InfusionSoftDownloaderM.Main before any arguments are
        ' applied.
        If ArgsCnt < 0 Then InfusionSoftDownloaderM.Main()
        If ArgsCnt > 0 Then
            SetArgs(ArgsAR, ArgsCnt)
        End If
        ' A missing working folder is reported and the program closed through CloseEnd.
        If My.Computer.FileSystem.DirectoryExists(Pth) = False Then
            MsgBox("Folder not found " & Pth, , MsgBoxInfo)
            CloseEnd()
        End If
        fnDebug("form load - Args " & Args, 5, False, True, True, False, False)
        If StatusFFn = "" Then StatusFFn = Pth & "EldeLix.log"
        fnDebug("StatusFFn=" & StatusFFn, 5, False, True, True, False, False)

        ProdPath = Pth
        iniFFn = ProdPath & "EldeLix.ini"
        If My.Computer.FileSystem.DirectoryExists(ProdPath) = False Then fnDebug("ProdPath not found " & ProdPath, 5, False, True, True, False, False)

        ' Ini settings are applied after the command-line ones, through the same GetArgs and
        ' SetArgs pair.
        If (My.Computer.FileSystem.FileExists(iniFFn)) Then
            iniReader = New System.IO.StreamReader(iniFFn)
            iniStr = ""
            iniAR = Nothing
            iniCnt = 0
            iniStr = iniReader.ReadToEnd()
            iniReader.Close()
            fnDebug("INI FILE  FOUND " & iniFFn, 5, False, True, True, False, False)

            ' Turns each ini line into a slash-prefixed argument. CRLF becomes a space plus slash,
            ' lone CR or LF become spaces, and a leading slash is added, so lines a=1 and b=2 give
            ' "/a=1 /b=2 /". The trailing slash is then trimmed off.
            iniStr = Trim("/" & Replace(Replace(Replace(iniStr, vbCrLf, " /"), vbCr, " "), vbLf, " "))
            If Strings.Right(iniStr, 1) = "/" Then iniStr = Trim(Strings.Left(iniStr, Len(iniStr) - 1))
            GetArgs(iniAR, iniStr, iniCnt, False)
            SetArgs(iniAR, iniCnt)
            If iniAR Is Nothing Then
                fnDebug("main - INI ARGS is Nothing " & iniFFn, 5, False, True, True, False, False)
            Else
                For I = 0 To iniCnt
                    fnDebug("Ini " & iniAR(I), 5, False, True, True, False, False)
                Next
            End If
        Else
            fnDebug("INI FILE NOT FOUND " & iniFFn, 5, False, True, True, False, False)
        End If

        PopulateRetFields()
        ' A ServerUrl app setting wins. Only when it is absent (Nothing) is the default URL built,
        ' with TheCo as the subdomain.
        TheInterface.Url = If(Configuration.ConfigurationManager.AppSettings("ServerUrl"), "https://" & TheCo & ".infusionsoft.com:443/api/xmlrpc")
        ' Each enabled cache must load; any failure writes status 20 with the reason and closes
        ' through CloseEnd.
        If LoadInvoiceItemsBol Then
            If Not LoadInvoiceItems("", RetMsg) Then
                StatusWrite("20,Failed to load Invoice Items Records " & RetMsg, OpenMode.Output, True, True, 3, True)
                CloseEnd()
            End If
        End If
        If LoadJobsBol Then
            If Not LoadJobs("", RetMsg) Then
                StatusWrite("20,Failed to load Job Records " & RetMsg, OpenMode.Output, True, True, 3, True)
                CloseEnd()
            End If
        End If
        If DoingProductLookUPs Or LoadProductsBol Then
            If Not LoadProductRecs(Nothing, Nothing, "Product", 1000, 0, True, RetMsg) Then
                StatusWrite("20,Failed to load ProductCategoryAssign Records " & RetMsg, OpenMode.Output, True, True, 3, True)
                CloseEnd()
            End If
        End If

        If LoadProductCategoriesBol Then
            If Not LoadProductCategoryRecs(Nothing, Nothing, "ProductCategory", 1000, 0, True, RetMsg) Then
                StatusWrite("20,Failed to load ProductCategory Records " & RetMsg, OpenMode.Output, True, True, 3, True)
                CloseEnd()
            End If
            If Not LoadProductCategoryAssignRecs(Nothing, Nothing, "ProductCategoryAssign", 1000, 0, True, RetMsg) Then
                StatusWrite("20,Failed to load ProductCategoryAssign Records " & RetMsg, OpenMode.Output, True, True, 3, True)
                CloseEnd()
            End If
        End If

        If DoingCreditCardLookUPs Then
            If DoCreditCard Then
                If Not LoadCreditCardRecs(Nothing, Nothing, "CreditCard", 1000, 0, True, RetMsg) Then
                    StatusWrite("20,Failed to load CreditCardCategoryAssign Records " & RetMsg, OpenMode.Output, True, True, 3, True)
                    CloseEnd()
                End If
            End If
        End If

        ' Output is written under a temp name, with TempID put before the file name only, so
        ' C:\out\orders.txt with TempID tmp_ becomes C:\out\tmp_orders.txt. With TempID empty the
        ' temp name equals the output name, and no move happens later.
        TempFFn = TempID & txtOutFFn.Text
        sAR = Split(txtOutFFn.Text, "\")
        sarCnt = UBound(sAR)
        If sarCnt > -1 Then
            If TempID <> "" Then
                LastSync = TempID & sAR(sarCnt)
                sAR(sarCnt) = LastSync
                TempFFn = Join(sAR, "\")
            End If
            sAR(sarCnt) = ""
        End If
        If DoRun Then
            If Not DoIt(RetMsg) Then I = I
            If Not StayOpenAfterRun Then
                If Not MyTesting Then
                End If
            End If
        ElseIf DoSetSyncBol Then
            ' Set-sync mode reads txtDate as start<=end and calls the payment and invoice sync
            ' queries once per day, both ends included. A start two days before the end gives
            ' DaysDif 2 and three passes.
            CurDate = txtDate.Text
            If CurDate <> "" Then
                Datear = Split(txtDate.Text, "<=")
                If Datear.Length = 2 Then
                    CurrentDate = Datear(0)
                    LastDate = Datear(1)
                    DaysDif = DateDiff(DateInterval.Day, CurrentDate, LastDate)
                    LastSync = Datear(0)
                    For I = 0 To DaysDif
                        NewSync = DateAdd(DateInterval.Day, I, CurrentDate)
                        ' Format "u" puts a space between date and time, so only the date part
                        ' before the space is passed on.
                        CurDate = Format(NewSync, "u")
                        I2 = InStr(CurDate, " ")
                        If I2 > 0 Then
                            CurDate = Trim(Strings.Left(CurDate, I2 - 1))
                        End If

                        If DoPayments Then
                            If Not DoPaymentQueryWithSetSync("", CurDate, "", False, False, False, SyncedStr, "", False, "", RetMsg) Then I = I
                        End If

                        If DoInvoiceSync Then
                            If Not DoInvoiceQueryWithSetSync("", CurDate, "", False, False, False, SyncedStr, "", False, "", RetMsg) Then I = I
                        End If
                    Next
                End If
            Else
                I = I
            End If
        End If
        ' The status line is 0,OK when no messages were collected; otherwise it is code 4 with the
        ' messages joined by three spaces.
        If MsgsNdx = 0 Then
            StatusWrite("0,OK", OpenMode.Output, True, True, 3, False)
        Else
            LastSync = Join(MsgsAR, "   ")
            StatusWrite("4," & LastSync, OpenMode.Output, True, True, 3, False)
        End If

        FileClose(2)

        ' After a run the temp file replaces the output file, and any existing output file is
        ' deleted first.
        If DoRun Then
            If TempFFn <> txtOutFFn.Text Then
                If My.Computer.FileSystem.FileExists(txtOutFFn.Text) Then Kill(txtOutFFn.Text)
                My.Computer.FileSystem.MoveFile(TempFFn, txtOutFFn.Text, True)
            End If
        End If

        SetCtls(True)
        txtPth.Text = Pth
        fnDebug("Form Load Exit ", 5, False, True, True, False, False)
        ' Without StayOpenAfterRun the process ends here, so the monitor timer and the API-key
        ' check below run only when the form stays open.
        If StayOpenAfterRun = False Then
            If MyTesting = False Then
                End
            Else
                Stop
                End
            End If
        End If
        ' Monitoring sets TimeToEnd from txtInactiveCloseTime, forced to at least 1, and starts
        ' Timer1 with a one-second interval.
        If chkMonitor.Checked Then
            FileWatchHouseKeeper()
            TimeToEnd = Val(txtInactiveCloseTime.Text)
            If TimeToEnd <= 0 Then TimeToEnd = 1
            TimeToEndRunning = TimeToEnd
            Timer1.Interval = 1000
            Timer1.Enabled = True
        End If
        If APIKey = "" Then
            Msg = "API key is missing (3)"
            fnDebug(Msg, 5, False, True, True, False, False)
            StatusWrite("28," & Msg, OpenMode.Output, True, True, 3, False)
            CloseEnd()
        End If

        Exit Sub
DoErr:
        Ern = Err.Number
        Erd = Err.Description
        Msg = "LorveTor Infusionsoft Downloader Load Err=" & Ern & " " & Erd & " " & WhereAt
        If MyTesting Then
            Stop
            Resume
        End If
        ' Error 55 means a file is already open. Yes retries the failed statement through Resume,
        ' and No closes through CloseEnd. Any other error is logged and shown, and the load ends.
        If Ern = 55 Then 'file already open error
            Msg = "File locked by another process. Please free the file and hit yes to retry, no to terminate"
            fnDebug(Msg, 5, False, True, True, False, False)
            Dim TestAnswer As MsgBoxResult = MsgBox(Msg, MsgBoxStyle.YesNo, MsgBoxInfo)
            If TestAnswer = MsgBoxResult.No Then CloseEnd()
            Resume
        Else
            fnDebug(Msg, 5, False, True, True, False, False)
            MsgBox(Msg, MsgBoxStyle.OkOnly, MsgBoxInfo)
        End If
    End Sub

End Class
