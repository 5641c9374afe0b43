' Tests the QuaroVoCL class: its MD5 hash through a late-bound COM object, and HouseKeeper against
' the WatchFolderPath setting changed in memory.
Imports System.IO
Imports Xunit

Public Class QuaroVoCLTests

    <Fact>
    Public Sub GetMD5HashGivesLowercaseHexOfTheAsciiText()
        Dim Obj As Object = CreateObject("QuaroVo.QuaroVoCL")
        ' These are the standard MD5 digests of "hello" and of the empty string, in lowercase hex.
        Assert.Equal("5d41402abc4b2a76b9719d911017c592", Obj.getMD5Hash("hello"))
        Assert.Equal("d41d8cd98f00b204e9800998ecf8427e", Obj.getMD5Hash(""))
    End Sub

    <Fact>
    Public Sub HouseKeeperWatchesTheSetFolderAndFailsOnAMissingOne()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "QuaroVoWatch" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim Obj As New Global.QuaroVo.QuaroVoCL
        Try
            Global.QuaroVo.My.MySettings.Default("WatchFolderPath") = Folder
            Assert.True(Obj.HouseKeeper())
            Global.QuaroVo.My.MySettings.Default("WatchFolderPath") = Path.Combine(Folder, "missing")
            ' A folder that does not exist makes HouseKeeper throw rather than return False.
            Assert.Throws(Of ArgumentException)(Function() Obj.HouseKeeper())
        Finally
            ' The setting is put back before the folder is deleted, so later tests do not watch a
            ' folder that no longer exists.
            Global.QuaroVo.My.MySettings.Default("WatchFolderPath") = "Z:\"
            Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
