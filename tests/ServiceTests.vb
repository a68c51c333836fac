Imports CTMsgWorker

''' <summary>
''' The service's jobs, run by MsgWorker as the service runs it, against the peer replacement.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' Builds an ID from milliseconds since the Unix epoch in UTC, then the count, then "_30". At
    ''' 1,700,000,000,000 ms with count 1 it gives "1700000000000_1_30". The count keeps IDs made in
    ''' the same millisecond apart.
    ''' </summary>
    Friend Shared Function NewRequestID(ByVal iCount As Integer) As String
        Return CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalMilliseconds) & "_" & iCount & "_30"
    End Function

    ''' <summary>
    ''' Files the request under the peer's requests folder, named by its token. The request asks for
    ''' System.String.Concat over "ab" and "cd", which is why the response check expects "abcd".
    ''' </summary>
    Friend Shared Sub PutRequest(ByVal sToken As String, ByVal sReqID As String, ByVal sInst As String)
        File.WriteAllText(TestHome.PeerDir & "requests/" & sToken & ".xml", "<Req><ReqID>" & sReqID & "</ReqID><Inst>" & sInst & _
         "</Inst><App>System.String</App><Rtn>Concat</Rtn><InArgs><InArg>ab</InArg><InArg>cd</InArg></InArgs></Req>")
    End Sub

    ''' <summary>
    ''' Joins every .log file under the folder and its subfolders into one string, so a test can
    ''' search all of a web's dated log folders at once.
    ''' </summary>
    Private Shared Function ReadLogs(ByVal sFolder As String) As String
        Return String.Join("", Directory.GetFiles(TestHome.Dir & sFolder, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    <Fact>
    Public Sub ARequestRunsThroughTheHostAndItsResponseIsPostedAndArchived()
        TestHome.WriteConfig(TestHome.Web("WEB1"))
        TestHome.ConfigurePeer()
        Dim sGood As String = NewRequestID(1)
        Dim sUnknown As String = NewRequestID(2)
        PutRequest("Tok1", sGood, "Inst1")
        ' TestHome creates a routine folder only for Inst1, so "NoSuchInst" has no instance and
        ' its session attempt fails with UnknownInstance.
        PutRequest("Tok2", sUnknown, "NoSuchInst")
        Dim oWorker As New MsgWorker
        oWorker.StartProcessing()
        Try
            ' The archived request is the signal that the good request is finished, so the
            ' response archive is checked straight after without waiting again.
            Assert.True(TestHome.WaitFor(Function() File.Exists(TestHome.Dir & "WEB1/reqarch/" & sGood & ".xml")))
            Assert.True(File.Exists(TestHome.Dir & "WEB1/resparch/" & sGood & ".xml"))
            Dim oResp As New Xml.XmlDocument
            ' The worker posts the response to the peer, which stores it under responses named by
            ' request ID. Ret "true" plus the concatenated argument shows the host call succeeded.
            oResp.Load(TestHome.PeerDir & "responses/" & sGood & ".xml")
            Assert.Equal("true", oResp.SelectSingleNode("//Resp/Ret").InnerText)
            Assert.Equal("abcd", oResp.SelectSingleNode("//Resp/OutputArgs/OutArg").InnerText)
            ' Both requests were acknowledged, and the peer's acknowledgement of that cleared reqack.
            Assert.True(TestHome.WaitFor(Function() Directory.GetFiles(TestHome.PeerDir & "requests").Length = 0 _
             And Directory.GetFiles(TestHome.Dir & "WEB1/reqack").Length = 0))
            ' The unknown-instance request is only logged: the next assertion shows no response is
            ' posted for it.
            Assert.True(TestHome.WaitFor(Function() ReadLogs("WEB1/log").Contains( _
             "Attempting to obtain a new session for request " & sUnknown & "; session failure code is UnknownInstance")))
            Assert.False(File.Exists(TestHome.PeerDir & "responses/" & sUnknown & ".xml"))
        Finally
            ' Stopping in Finally keeps the worker from running on into the next test, which
            ' shares the same home folder and peer.
            oWorker.StopProcessing()
        End Try
    End Sub

    <Fact>
    Public Sub FilesPastTheirRetentionArePurgedHereAndOnThePeer()
        ' WEB2 has no retention elements, so it keeps its files and the peer's for 5 days too.
        TestHome.WriteConfig(TestHome.Web("WEB1"), TestHome.Web("WEB2").Replace("<PeerFileRetentionDays>5</PeerFileRetentionDays><LocalFileRetentionDays>5</LocalFileRetentionDays>", ""))
        TestHome.ConfigurePeer()
        Dim sOld As String = NewRequestID(4) & ".xml"
        Dim sNew As String = NewRequestID(5) & ".xml"
        ' The same file name is placed in WEB1's archive, WEB2's archive and the peer's responses,
        ' so one backdating covers local and peer retention for both webs.
        Dim asOld() As String = {TestHome.Dir & "WEB1/reqarch/" & sOld, TestHome.Dir & "WEB2/reqarch/" & sOld, TestHome.PeerDir & "responses/" & sOld}
        Dim asNew() As String = {TestHome.Dir & "WEB1/reqarch/" & sNew, TestHome.Dir & "WEB2/reqarch/" & sNew, TestHome.PeerDir & "responses/" & sNew}
        Directory.CreateDirectory(TestHome.Dir & "WEB1/reqarch")
        Directory.CreateDirectory(TestHome.Dir & "WEB2/reqarch")
        ' This folder is created just now, so its write time is current. Expecting its removal
        ' means a dated log folder is judged by its yyyyMMdd name, while today's UTC-named folder
        ' must survive.
        Directory.CreateDirectory(TestHome.Dir & "WEB1/log/20200101")
        Dim sTodaysLog As String = TestHome.Dir & "WEB1/log/" & Date.UtcNow.ToString("yyyyMMdd")
        Directory.CreateDirectory(sTodaysLog)
        For Each sFile As String In asOld.Concat(asNew)
            File.WriteAllText(sFile, "<Req />")
        Next
        For Each sFile As String In asOld
            ' Ten days back is past the 5-day retention, whether that value comes from WEB1's
            ' elements or from WEB2's default. The new files keep the current time and must stay.
            File.SetLastWriteTimeUtc(sFile, Date.UtcNow.AddDays(-10))
        Next
        Dim oWorker As New MsgWorker
        oWorker.StartProcessing()
        Try
            Assert.True(TestHome.WaitFor(Function() Not asOld.Any(AddressOf File.Exists) _
             And Not Directory.Exists(TestHome.Dir & "WEB1/log/20200101")))
            Assert.All(asNew, Sub(sFile) Assert.True(File.Exists(sFile), sFile))
            Assert.True(Directory.Exists(sTodaysLog))
        Finally
            oWorker.StopProcessing()
        End Try
    End Sub

    <Fact>
    Public Sub WithNoWebSitesTheServiceLogsItAndAsksToStop()
        ' With no arguments the WebSites element is empty.
        TestHome.WriteConfig()
        Dim oWorker As New MsgWorker
        Dim bStopAsked As Boolean
        ' bStopAsked is checked right after StartProcessing without waiting, so the test expects
        ' PerformStop to be raised during that call.
        AddHandler oWorker.PerformStop, Sub() bStopAsked = True
        oWorker.StartProcessing()
        Assert.True(bStopAsked)
        ' With no web there is no web log folder, so the message goes to the home's Log folder.
        Assert.Contains("; no web sites configured in " & TestHome.Dir, ReadLogs("Log"))
    End Sub

    <Fact>
    Public Sub PostFailuresTellNetworkErrorsFromOthers()
        ' Port 0 lets the OS pick a free loopback port. The listener is started but never answers
        ' HTTP, so the post runs into its 1000 ms timeout and must be reported as a network
        ' failure.
        Dim oSilent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Dim oWorker As New WebClientWorker
        Dim sRet As String = String.Empty, sErr As String = String.Empty, bNetwork As Boolean
        oSilent.Start()
        Try
            Assert.False(oWorker.DoPost("http://127.0.0.1:" & CType(oSilent.LocalEndpoint, Net.IPEndPoint).Port & "/CTRetrieveRequests.php", _
             1000, "acks=", sRet, bNetwork, sErr))
            Assert.True(bNetwork, sErr)
        Finally
            oSilent.Stop()
        End Try
        ' A missing page on the live peer is a failure too, but the server did answer, so bNetwork
        ' must be False.
        Assert.False(oWorker.DoPost(TestHome.BaseURL & "NoSuchPage.php", 5000, "acks=", sRet, bNetwork, sErr))
        Assert.False(bNetwork, sErr)
    End Sub

    <Fact>
    Public Sub NewRequestsAreFiledByIDAndAcknowledgedByTheirTokensFileName()
        Dim sDir As String = TestHome.Dir & "filing/"
        Dim sFresh As String = NewRequestID(3)
        Dim sErr As String = String.Empty
        Dim oReply As New Xml.XmlDocument
        For Each sSub As String In {"req", "reqack", "reqtimeout", "reqdup"}
            Directory.CreateDirectory(sDir & sSub)
        Next
        ' The token file names come as a full Windows path and as a relative path climbing two
        ' folders. Both are reduced to their bare names, ABC and DEF, in reqack, whatever folders
        ' FName holds.
        oReply.LoadXml("<ReqRet><AckAcks /><NewRequests>" & _
         "<NewReq><FName>C:\peer\queue\ABC.xml</FName><Content>&lt;Req&gt;&lt;ReqID&gt;" & sFresh & "&lt;/ReqID&gt;&lt;/Req&gt;</Content></NewReq>" & _
         "<NewReq><FName>../../DEF.xml</FName><Content>&lt;Req&gt;&lt;ReqID&gt;1000_1_30&lt;/ReqID&gt;&lt;/Req&gt;</Content></NewReq>" & _
         "</NewRequests><Errs /></ReqRet>")
        Assert.True(Common.WriteNewRequests(oReply, sDir & "req/", sDir & "reqack/", sDir & "reqtimeout/", sDir & "reqdup/", sErr), sErr)
        Assert.Equal({"ABC", "DEF"}, Common.CollectFileNamesNoExt(sDir & "reqack/", sErr).Cast(Of String).OrderBy(Function(s) s))
        Assert.True(File.Exists(sDir & "req/" & sFresh & ".xml"))
        ' A request whose time is long past goes to reqtimeout instead.
        Assert.True(File.Exists(sDir & "reqtimeout/1000_1_30.xml"))
        Assert.False(File.Exists(sDir & "req/1000_1_30.xml"))

        ' AckAcks is a pipe-separated list of tokens. "ABC" clears reqack/ABC, while "../DEF" is
        ' refused with a message yet the call still returns True, and DEF stays.
        oReply.SelectSingleNode("//ReqRet/AckAcks").InnerText = "ABC|../DEF"
        Assert.True(Common.ProcessReqAckAcks(oReply, sDir & "reqack/", sErr))
        Assert.Equal("Problem processing ../DEF; Invalid acknowledgement ID", sErr)
        Assert.Equal({"DEF"}, Common.CollectFileNamesNoExt(sDir & "reqack/", sErr).Cast(Of String))

        ' On a host east of UTC a fresh request is still fresh.
        Dim sEast As String = NewRequestID(6)
        ' Under Tokyo's UTC+9 a local-time reading of the ID's UTC milliseconds would be off by
        ' nine hours. The test expects the fresh ID to still be filed in req, not reqtimeout.
        oReply.LoadXml("<ReqRet><AckAcks /><NewRequests><NewReq><FName>GHI.xml</FName><Content>&lt;Req&gt;&lt;ReqID&gt;" & sEast & _
         "&lt;/ReqID&gt;&lt;/Req&gt;</Content></NewReq></NewRequests><Errs /></ReqRet>")
        TestHome.InTimeZone("Asia/Tokyo", Sub() Common.WriteNewRequests(oReply, sDir & "req/", sDir & "reqack/", sDir & "reqtimeout/", sDir & "reqdup/", sErr))
        Assert.True(File.Exists(sDir & "req/" & sEast & ".xml"))
    End Sub

    <Fact>
    Public Sub RequestsAndResponsesStoredAtOnceForANewWebAreAllKept()
        ' Errors from every round and thread collect in one thread-safe bag, which must stay
        ' empty.
        Dim oErrors As New Concurrent.ConcurrentBag(Of Exception)
        ' Each round uses a new web name, so the first store for that web is what the four threads
        ' contend over.
        For iRound As Integer = 1 To 1000
            Dim sWeb As String = "RACE" & iRound
            Dim oStart As New Threading.Barrier(4)
            ' Each lambda captures its own i from Select, giving IDs R0 to R3. The Barrier of 4
            ' holds every thread until all four are ready, then releases them together.
            Dim aoThreads As List(Of Threading.Thread) = Enumerable.Range(0, 4).Select(Function(i) New Threading.Thread( _
             Sub()
                 Dim oRequest As New Common.InProgRequestStruct
                 oRequest.RequestID = "R" & i
                 oStart.SignalAndWait()
                 Try
                     InProgRequestsAccessor.Instance.SetInProgressRequest(sWeb, oRequest)
                     InProgResponsesAccessor.Instance.AddInProgressResponse(sWeb, oRequest.RequestID)
                 Catch ex As Exception
                     oErrors.Add(ex)
                 End Try
             End Sub)).ToList
            aoThreads.ForEach(Sub(oThread) oThread.Start())
            aoThreads.ForEach(Sub(oThread) oThread.Join())
            Assert.Empty(oErrors)
            ' All four requests and all four responses must be present, none lost to a concurrent
            ' first insert for the web.
            Assert.Equal(4, InProgRequestsAccessor.Instance.GetInProgressRequestsForWeb(sWeb).Count)
            Assert.Equal(4, InProgResponsesAccessor.Instance.GetInProgressResponsesForWeb(sWeb).Count)
        Next
    End Sub

End Class
