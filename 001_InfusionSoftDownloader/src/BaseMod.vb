''' <summary>
''' Holds shared settings and flags, and watches a folder for new files. FileWatchHouseKeeper points
''' a watcher at the WatchFolder app setting, or Z:\ when that setting is absent, and FileWatchEvent
''' passes each newly created file ending in .AID (any case) to frmMain.DoInFileProcess.
''' </summary>
Module BaseMod
    Public APIKey As String = ""
    Public Report As Boolean = False
    Public SyncedStr As String = ""
    Public WhereAt As String = ""
    Public DoPayPlan As Boolean = False
    Public IsPayPlan As Boolean = False

    Public Debuglevel As Integer = 5
    Public DebugSleepSecs As Double = 0.5
    Public DebugMaxRetries As Integer = 5
    Public DebugCloseAfterCnt As Int64 = 1000

    Public TimeToEnd As Integer
    Public RetB As Integer = 0
    Public TimeToEndRunning As Integer

    Public NoDontGetSubscriptions As Boolean

    Public Sub FileWatchHouseKeeper()

        WatchFolder = New System.IO.FileSystemWatcher

        WatchFolder.Path = If(Configuration.ConfigurationManager.AppSettings("WatchFolder"), "Z:\")
        WatchFolder.NotifyFilter = IO.NotifyFilters.FileName
        ' Raises the Created events on frmMain's thread, so the handler can call into the form
        ' directly.
        WatchFolder.SynchronizingObject = frmMain
        AddHandler WatchFolder.Created, AddressOf FileWatchEvent

        WatchFolder.EnableRaisingEvents = True
    End Sub

    Private Sub FileWatchEvent(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        Dim z As Integer = 0
        Dim t As String = 0
        z = z

        t = e.FullPath
        t = e.Name

        t = CStr(e.ChangeType)

        sAR = Split(e.Name, ".")

        sarCnt = UBound(sAR)

        ' For "x.aid", UBound is 1 and the last part is checked; a name without a dot gives 0 and
        ' is skipped.
        If sarCnt > 0 Then
            If UCase(sAR(sarCnt)) = "AID" Then
                Call frmMain.DoInFileProcess(e.FullPath)
            End If
        End If

    End Sub


End Module
