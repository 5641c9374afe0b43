' Exposes COM-callable helpers: an MD5 hex digest of a string, message boxes that echo their
' arguments, and a watcher for new files in a configured folder. Each DoMsgBox call first runs
' HouseKeeper, which disposes any previous FileSystemWatcher and starts a fresh one. New files
' then reach FileWatchEvent, which splits the name on dots into shared fields.
Imports System.IO
Imports System.Text
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class QuaroVoCL

    Public MyString As String
    Private FromObj As Object
    Private Retb As Short

    Private WatchFolder As System.IO.FileSystemWatcher 'watches for new stuff
    Private sAR() As String
    Private sarCnt As Short

    Public Function getMD5Hash(ByVal strToHash As String) As String

        Dim md5Obj As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' ASCII encoding turns each non-ASCII character into '?' before hashing.
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

        bytesToHash = md5Obj.ComputeHash(bytesToHash)

        Dim strResult As String = ""

        Dim b As Byte
        For Each b In bytesToHash

            ' Each byte becomes two lowercase hex digits, e.g. 10 gives "0a", so the 16-byte
            ' digest yields 32 characters.
            strResult &= b.ToString("x2")

        Next

        Return strResult

    End Function
    Public Function DoFunction(ByVal pKey As String, ByVal pFunction As String, ByVal pID As Integer, ByVal pValue As Boolean) As Boolean
        Retb = CShort(MsgBox(pFunction & " " & pID & " " & pValue))
        DoFunction = True
    End Function

    Public Function HouseKeeper() As Boolean
        FileWatchHouseKeeper()
        HouseKeeper = True
    End Function

    Public Function DoMsgBox(ByVal pS As String) As Short
        Dim FromThisApp As String = "Obj is nothing "
        Dim FromForm As Object = Nothing
        HouseKeeper()

        If FromObj Is Nothing = False Then
            FromThisApp = CStr(FromObj.TextBox1.text)
        End If

        ' The Yes/No/Cancel choice comes back as its MsgBoxResult value.
        DoMsgBox = CShort(MsgBox(pS & " " & MyString & " " & FromThisApp, MsgBoxStyle.YesNoCancel))
    End Function
    Public Sub FileWatchHouseKeeper()

        ' Stopping events and unhooking the handler before disposal keeps the old watcher from
        ' calling FileWatchEvent again.
        If WatchFolder IsNot Nothing Then
            WatchFolder.EnableRaisingEvents = False
            RemoveHandler WatchFolder.Created, AddressOf FileWatchEvent
            WatchFolder.Dispose()
        End If
        WatchFolder = New System.IO.FileSystemWatcher()
        WatchFolder.Path = My.Settings.WatchFolderPath
        WatchFolder.NotifyFilter = IO.NotifyFilters.FileName

        AddHandler WatchFolder.Created, AddressOf FileWatchEvent
        WatchFolder.EnableRaisingEvents = True

    End Sub

    Private Sub FileWatchEvent(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)

        Dim i As Integer = 0
        Dim sString As String = CStr(0)
        i = i
        sString = e.FullPath
        sString = e.Name
        sString = CStr(e.ChangeType)

        sAR = Split(e.Name, ".")
        ' UBound is one less than the part count, e.g. "a.b.txt" gives 2, so above 0 means the
        ' name contains a dot.
        sarCnt = CShort(UBound(sAR))
        If sarCnt > 0 Then
            i = i

        End If
    End Sub
End Class
