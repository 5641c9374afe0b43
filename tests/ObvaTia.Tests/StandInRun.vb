Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a work folder holding ObvaTia.exe with its shipped config, pointed at the MWS stand-in,
''' which is started on the example data and stopped afterwards. Work folders stay, since the
''' program's debug log keeps the first folder it writes to.
''' </summary>
Public MustInherit Class StandInRun
    Implements IDisposable
    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ObvaTiaTests", Guid.NewGuid().ToString("N")) & "/"
    ''' <summary>The work folder with backslashes, as the program's keys take it.</summary>
    Protected ReadOnly WinDir As String = Dir.Replace("/", "\")
    Protected ReadOnly TransLog As String = Dir & "TransObvaTia" & Today.ToString("yyyyMMdd") & ".log"
    Private ReadOnly server As MwsStandIn.StandIn

    Protected Sub New()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Dir)
        For Each f In {"ObvaTia.exe", "ObvaTia.exe.config", "MarketplaceWebService.dll", "mws-data.xml"}
            File.Copy(Path.Combine(bin, f), Dir & f)
        Next
        server = New MwsStandIn.StandIn(Dir & "mws-data.xml")
        server.Start(MwsStandIn.StandIn.DefaultPrefix)
        Environment.CurrentDirectory = Dir
        Global.ObvaTia.My.MySettings.Default("serviceURL") = "http://127.0.0.1:18004"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    ''' <summary>
    ''' Runs "mono ObvaTia.exe args" from the work folder, with no display, so a message box
    ''' would end the run instead of waiting. Mono splits the arguments as a shell does, so
    ''' backslashes are doubled.
    ''' </summary>
    Protected Sub Run(args As String)
        Dim info As New ProcessStartInfo("mono", Dir & "ObvaTia.exe " & args.Replace("\", "\\")) With {.WorkingDirectory = Dir, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables.Remove("DISPLAY")
        Using p = Process.Start(info)
            Assert.True(p.WaitForExit(120000))
        End Using
    End Sub

    ''' <summary>The COM path: CreateObject("ObvaTia.AmazonClass"), AmazonArgStr, AmazonDoFunction.</summary>
    Protected Function RunCom(argStr As String, ByRef reason As String) As Boolean
        Global.ObvaTia.CommonSCl.ErrLogFFn = ""
        Dim amazon = CreateObject("ObvaTia.AmazonClass")
        amazon.AmazonArgStr = argStr
        Dim status As String = ""
        Return amazon.AmazonDoFunction(status, reason)
    End Function

    Protected Function Rows(name As String) As String()
        Return File.ReadAllLines(Dir & name)
    End Function

    ''' <summary>The stand-in's data element of the kind whose attribute has the value.</summary>
    Protected Function Held(kind As String, attribute As String, value As String) As XElement
        Return XElement.Load(Dir & "mws-data.xml").Elements(kind).FirstOrDefault(Function(e) e.Attribute(attribute)?.Value = value)
    End Function
End Class
