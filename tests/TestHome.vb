Imports Microsoft.Win32

' The tests share one home folder, registry and peer, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The one home folder of a test run (LogUtil reads the home once a process), set as
''' CTMPPHP_HOME with the routine host stand-in's values, and the peer replacement that the webs'
''' BaseURL points at. The registry values found before are put back when the run ends.
''' </summary>
Friend Class TestHome
    Friend Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath, "ctmp-tests-" & Process.GetCurrentProcess.Id) & "/"
    Friend Shared ReadOnly PeerDir As String = Dir & "peer/"
    Friend Shared ReadOnly HostDir As String = Dir & "host/"
    Friend Shared ReadOnly BaseURL As String
    ''' <summary>
    ''' The folder of the built tests, which holds the parts' build output.
    ''' </summary>
    Friend Shared ReadOnly BinDir As String = Path.GetDirectoryName(GetType(TestHome).Assembly.Location) & "/"
    Private Shared ReadOnly moPeer As PeerSite.PeerSite

    Shared Sub New()
        Directory.CreateDirectory(Dir & "bin")
        Directory.CreateDirectory(HostDir & "Inst1/Routines")
        Directory.CreateDirectory(HostDir & "Development/Bin")
        SetValue("SOFTWARE\Obvezo\MsgPeerForPHP", "CTMPPHP_HOME", Dir)
        SetValue("SOFTWARE\RoutineHostStandIn", "Home", HostDir)
        SetValue("SOFTWARE\RoutineHostStandIn", "ActorsGroup", "CTSIPC_Actors")
        SetValue("SOFTWARE\RoutineHostStandIn", "CliUsersGroup", "CTSIPC_CliUsers")
        SetValue("SOFTWARE\RoutineHostStandIn", "AdminsGroup", "CTSIPC_Admins")
        Dim oFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oFree.Start()
        Dim iPort As Integer = CType(oFree.LocalEndpoint, Net.IPEndPoint).Port
        oFree.Stop()
        BaseURL = "http://127.0.0.1:" & iPort & "/"
        moPeer = New PeerSite.PeerSite(iPort, PeerDir)
        moPeer.Start()
        ConfigurePeer()
    End Sub

    Friend Shared Sub SetValue(ByVal sKey As String, ByVal sName As String, ByVal sValue As String)
        Dim oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
        Dim oOld As Object = oKey.GetValue(sName)
        oKey.SetValue(sName, sValue)
        oKey.Close()
        AddHandler AppDomain.CurrentDomain.ProcessExit, _
         Sub()
             Dim oRestore As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
             If oOld Is Nothing Then oRestore.DeleteValue(sName, False) Else oRestore.SetValue(sName, oOld)
             oRestore.Close()
         End Sub
    End Sub

    ''' <summary>
    ''' Installs the peer's CTMPConfig.php with the credentials that Web gives by default.
    ''' </summary>
    Friend Shared Sub ConfigurePeer()
        File.WriteAllText(PeerDir & "CTMPConfig.php", "uploaddir = uploads" & vbLf & "username = tester" & vbLf & "password = pw" & vbLf)
    End Sub

    ''' <summary>
    ''' Writes bin\MsgPeerService.Config holding the given web elements.
    ''' </summary>
    Friend Shared Sub WriteConfig(ByVal ParamArray asWebs() As String)
        File.WriteAllText(Dir & "bin/MsgPeerService.Config", "<Configuration><WebSites>" & String.Join("", asWebs) & "</WebSites></Configuration>")
    End Sub

    Friend Shared Function Web(ByVal sName As String, Optional ByVal sPassword As String = "pw") As String
        Return "<" & sName & "><BaseURL>" & BaseURL & "</BaseURL><LogLevel>4</LogLevel><ReqPullTimeout>60</ReqPullTimeout>" & _
         "<RespPushTimeout>60</RespPushTimeout><Username>tester</Username><Password>" & sPassword & "</Password><AlertEmail>a@b.c</AlertEmail>" & _
         "<PeerFileRetentionDays>5</PeerFileRetentionDays><LocalFileRetentionDays>5</LocalFileRetentionDays></" & sName & ">"
    End Function

    ''' <summary>
    ''' Runs an action with the machine's time zone set to sZone, then sets the old one back.
    ''' </summary>
    Friend Shared Sub InTimeZone(ByVal sZone As String, ByVal oAction As Action)
        Dim sOld As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", sZone)
        TimeZoneInfo.ClearCachedData()
        Try
            oAction()
        Finally
            Environment.SetEnvironmentVariable("TZ", sOld)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    ''' <summary>
    ''' Waits up to 20 seconds for a condition.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal fCondition As Func(Of Boolean)) As Boolean
        Dim dEnd As Date = Now.AddSeconds(20)
        Do Until fCondition() Or Now > dEnd
            Threading.Thread.Sleep(100)
        Loop
        Return fCondition()
    End Function
End Class
