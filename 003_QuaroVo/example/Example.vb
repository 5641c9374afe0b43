' Uses QuaroVoCL the way a COM caller does: QuaroVoExample.exe <text>
' The watch folder comes from App.config (QuaroVo.My.MySettings WatchFolderPath).
Module Example

    Sub Main(ByVal Args() As String)
        Dim Obj As Object = CreateObject("QuaroVo.QuaroVoCL")
        Obj.MyString = "from the example"
        Console.WriteLine("getMD5Hash: " & Obj.getMD5Hash(If(Args.Length > 0, Args(0), "")))
        Console.WriteLine("DoMsgBox: " & Obj.DoMsgBox("Continue?"))
    End Sub

End Module
