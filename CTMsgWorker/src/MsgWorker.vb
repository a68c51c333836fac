' Relays request and response messages between this machine and one or more configured peer web
' sites, each of which is served by its own set of long-running thread-pool loops. StartProcessing
' reads the product root and the per-site XML settings, stops any external session processes still
' recorded as busy, and then queues four loops per site. ReadRequests posts acknowledgements to
' the peer and writes the returned requests as files into the site's req directory.
' AssignRequestProcessors scans that directory, hands each request to ProcessRequestRoutine, and
' hands each finished response to PostRequestResponse, which pushes it back to the peer and
' archives it; two purge loops trim old files on the peer and on local disk. All loops run until
' the shared stop flag is set, and they coordinate through the per-site directories and the two
' in-progress accessors rather than through direct calls.
Imports System.IO
Imports System.Xml
Imports CTCommon
Imports CTSHost
Imports CTRClient
Imports System.Threading
Imports System.Web

Public Class MsgWorker
    ''' <summary>
    ''' Raised when startup throws, when no site survives configuration, or when a worker loop
    ''' cannot create its directories. Raising it does not end the loops by itself; only the
    ''' directory-failure paths also set the stop flag.
    ''' </summary>
    Public Event PerformStop()

    ''' <summary>
    ''' Read at the top of every worker loop. Once StopProcessing or a directory failure sets it,
    ''' each loop exits after its current pass and sleep, so the purge loops can take a full purge
    ''' interval to notice.
    ''' </summary>
    Private mbStopMode As Boolean

    ''' <summary>
    ''' Sleep between passes, in milliseconds, set in StartProcessing: 100 ms between pull cycles in
    ''' ReadRequests and 250 ms between scans in AssignRequestProcessors.
    ''' </summary>
    Private miReqSvcSleepInterval, miRespSvcSleepInterval As Integer
    ''' <summary>
    ''' Log-throttling windows in seconds: 900 for repeated network failures and 20 for repeated
    ''' errors reported by the peer, both used only by ReadRequests.
    ''' </summary>
    Private miIncreasedNetworkLogIntervalSecs, miIncreasedPeerIssueLogIntervalSecs As Integer
    ''' <summary>
    ''' After StartProcessing the root directory always ends with a backslash, so site paths are
    ''' built as root &amp; name &amp; "\req" and so on.
    ''' </summary>
    Private msRootDirectory, msServiceLogDirectory As String
    Private moLogUtil As LogUtil
    ''' <summary>
    ''' Keyed by the upper-cased site name; each value is a boxed WebSiteConfig that is handed to
    ''' the worker loops.
    ''' </summary>
    Private moWebsiteConfigsHT As Hashtable
    ''' <summary>
    ''' Upper-cased site names in the order their elements appear in the config file; used for
    ''' queuing loops and for stopping servers.
    ''' </summary>
    Private moWebSiteNamesAL As ArrayList
    ''' <summary>
    ''' Upper-cased site name to log level; assigned to LogUtil.LogLevels after the config has been
    ''' read.
    ''' </summary>
    Private moLogLevelHT As Hashtable
    ''' <summary>
    ''' Millisecond fallbacks (60000, which is 60 seconds) used when a site's timeout element is
    ''' missing, unparsable or below 1.
    ''' </summary>
    Private miDefaultReqPullTimeout, miDefaultRespPushTimeout As Integer

    ''' <summary>
    ''' Runtime type of HostWorker, passed to GetServerStatsFromSessionID when deciding whether to
    ''' kill a session's process.
    ''' </summary>
    Private moHostWorkerType As Type
    ''' <summary>
    ''' Shared in-progress stores obtained from each class's Instance property; keys are site name
    ''' plus upper-cased request ID.
    ''' </summary>
    Private moInProgRequestsAccessor As InProgRequestsAccessor
    Private moInProgResponsesAccessor As InProgResponsesAccessor

    ''' <summary>
    ''' Per-site settings. This is a structure, so each worker unboxes its own copy from the Object
    ''' parameter and later changes to one copy are never seen by another. Both timeouts hold
    ''' milliseconds.
    ''' </summary>
    Private Structure WebSiteConfig
        Dim Name As String
        Dim BaseURL As String
        Dim RetrieveRequestsTimeout As Double
        Dim PushResponseTimeout As Integer
        Dim LogLevel As Constants.LogLevel
        Dim Username As String
        Dim Password As String
        Dim PeerFileRetentionDays As Integer
        Dim LocalFileRetentionDays As Integer
    End Structure

    ''' <summary>
    ''' Work item passed to ProcessRequestRoutine. The file names are full paths into the site's req
    ''' and resp directories.
    ''' </summary>
    Private Structure RequestAssignment
        Dim RequestID As String
        Dim RequestFileName As String
        Dim WebName As String
        Dim ResponseFileName As String
    End Structure

    ''' <summary>
    ''' Work item passed to PostRequestResponse. When the response is re-posted from the archive,
    ''' ResponseFileName and ResponseArchiveFileName are the same path and CreateArchiveFile is
    ''' False.
    ''' </summary>
    Private Structure ResponseAssignment
        Dim RequestID As String
        Dim ResponseFileName As String
        Dim WebName As String
        Dim ResponseArchiveFileName As String
        Dim ResponseWebPage As String
        Dim PostResponseTimeout As Double
        Dim Username As String
        Dim Password As String
        Dim CreateArchiveFile As Boolean
    End Structure

    ''' <summary>
    ''' Friend wrapper over mbStopMode; StopProcessing sets it, while the worker loops read the
    ''' field directly.
    ''' </summary>
    Friend Property StopMode() As Boolean
        Get
            Return mbStopMode
        End Get
        Set(ByVal Value As Boolean)
            mbStopMode = Value
        End Set
    End Property
    ''' <summary>
    ''' Entry point: it must run before anything else, because it fills the root directory, the
    ''' intervals and the site tables that every loop and StopAnyInProgServers read.
    ''' </summary>
    Public Sub StartProcessing()
        Dim sMsg As String = String.Empty

        ' The accessors are fetched before the Try so that StopAnyInProgServers and every queued
        ' loop find them set even if a later step fails.
        moLogUtil = LogUtil.Instance
        moInProgRequestsAccessor = InProgRequestsAccessor.Instance
        moInProgResponsesAccessor = InProgResponsesAccessor.Instance
        Try

            Dim oHostWorker As HostWorker
            Dim oUserWPrincipal As System.Security.Principal.WindowsPrincipal
            Dim sMissingMemberships, sErrorMsg, sWebSite As String

            sErrorMsg = String.Empty
            sWebSite = String.Empty
            oUserWPrincipal = New System.Security.Principal.WindowsPrincipal( _
                    System.Security.Principal.WindowsIdentity.GetCurrent())
            sMissingMemberships = String.Empty
            ' Intervals and timeouts are fixed here rather than read from config; the per-site
            ' timeouts only override the two 60000 ms defaults.
            miReqSvcSleepInterval = 100
            miRespSvcSleepInterval = 250
            miIncreasedNetworkLogIntervalSecs = 900
            miIncreasedPeerIssueLogIntervalSecs = 20
            miDefaultReqPullTimeout = 60000
            miDefaultRespPushTimeout = 60000

            sMsg = "Reading registry for base settings"
            'use registry to get root directory for the product; subordinate directories will have hard-coded names
            msRootDirectory = Common.GetCTMPHome(sErrorMsg)
            sErrorMsg = String.Empty
            sMsg = "Determining service directory name"
            ' Trimmed and given a trailing backslash, so "C:\CT" becomes "C:\CT\" and
            ' "bin\MsgPeerService.Config" can be appended directly.
            msRootDirectory = msRootDirectory.Trim
            If Not msRootDirectory.EndsWith("\") Then
                msRootDirectory = msRootDirectory & "\"
            End If

            sMsg = "Checking for required group membership for process identity"

            ' Each failed membership check adds its own "; ..." clause. sErrorMsg is cleared
            ' between the checks so each clause carries only its own error text.
            If Not Common.UserIsInCTCliUsersGrp(oUserWPrincipal, sErrorMsg) Then
                sMissingMemberships = sMissingMemberships & _
                    "; user is not a member of the CTSIPC_CliUsers group (" & sErrorMsg & ")"
            End If
            sErrorMsg = String.Empty

            If Not Common.UserIsInCTActorsGrp(oUserWPrincipal, sErrorMsg) Then
                sMissingMemberships = sMissingMemberships & "; user is not a member of the CTSIPC_Actors group (" & sErrorMsg & ")"
            End If

            sErrorMsg = String.Empty


            ' Missing groups are only logged; startup carries on under the current identity.
            If sMissingMemberships.Length > 0 Then
                LogUtil.LogOutputGeneric("Group membership problem for process (service) identity " & sMissingMemberships)
            End If

            sMsg = "Instantiating HostWorker object for classtype information"
            ' The object is created only to capture its runtime type for the session-stat lookups
            ' made during shutdown of servers.
            oHostWorker = New HostWorker()
            moHostWorkerType = oHostWorker.GetType

            sMsg = "Reading service configuration file"

            ' The tables are created fresh before ReadSystemConfigEntries fills them, and
            ' LogLevels is assigned only afterwards, so LogUtil receives the fully read level map.
            moWebsiteConfigsHT = New Hashtable
            moWebSiteNamesAL = New ArrayList
            moLogLevelHT = New Hashtable
            ReadSystemConfigEntries()
            moLogUtil.LogLevels = moLogLevelHT

            ' PerformStop is raised but execution continues; with an empty name list the server
            ' stop and the queuing loop below do nothing.
            If moWebsiteConfigsHT.Count = 0 Then
                LogUtil.LogOutputGeneric("WelnoRex server start; no web sites configured in " & msRootDirectory)
                RaiseEvent PerformStop()
            End If

            sMsg = "Stopping any external servers that appear to have started work before this service was restarted"
            ' Runs before any work item is queued, so any in-progress entries it acts on were not
            ' created by this start's loops.
            StopAnyInProgServers()

            ' Each site gets four work items, each receiving the same boxed config, and each loop
            ' runs until stop mode. With N sites, 4N pool threads stay occupied for the life of
            ' the service.
            For Each sWebSite In moWebSiteNamesAL
                'launch main processing threads for each web
                System.Threading.ThreadPool.QueueUserWorkItem( _
                                New System.Threading.WaitCallback( _
                                AddressOf ReadRequests), moWebsiteConfigsHT(sWebSite))

                System.Threading.ThreadPool.QueueUserWorkItem( _
                                New System.Threading.WaitCallback( _
                                AddressOf AssignRequestProcessors), moWebsiteConfigsHT(sWebSite))

                System.Threading.ThreadPool.QueueUserWorkItem( _
                    New System.Threading.WaitCallback( _
                    AddressOf PurgePeerFiles), moWebsiteConfigsHT(sWebSite))

                System.Threading.ThreadPool.QueueUserWorkItem( _
                    New System.Threading.WaitCallback( _
                    AddressOf PurgeLocalFiles), moWebsiteConfigsHT(sWebSite))

            Next

        Catch exc As Exception
            ' sMsg holds the last step started, so the log shows which step of startup threw.
            LogUtil.LogOutputGeneric("Error in WelnoRex server start: " & sMsg & "; " & exc.Message)
            RaiseEvent PerformStop()
        End Try

    End Sub

    ''' <summary>
    ''' Reads root\bin\MsgPeerService.Config. Only the first WebSites element is used, and each of
    ''' its child elements that has children becomes a site named after the element. Any exception
    ''' is logged and swallowed, so the sites added before the failure stay configured.
    ''' </summary>
    Private Sub ReadSystemConfigEntries()
        Dim sMsg As String = String.Empty

        Try
            Dim sSystemConfigFilePath As String
            Dim oConfigDoc As XmlDocument
            Dim oConfigNodeList, oSubConfigNodeList As XmlNodeList
            Dim oConfigNode, oSubConfigNode As XmlNode
            Dim oWebSiteConfig As CTMsgWorker.MsgWorker.WebSiteConfig
            Dim iSiteCtr, iSubCtr As Integer
            Dim iLogLevel, iTimeoutSecs, iRetentionDays As Integer

            'get name of service config file
            sSystemConfigFilePath = msRootDirectory & "bin\MsgPeerService.Config"

            sMsg = "Loading XML from " & sSystemConfigFilePath
            oConfigDoc = New XmlDocument
            ' Whitespace nodes are dropped, so the child lists below hold fewer text nodes to
            ' skip.
            oConfigDoc.PreserveWhitespace = False
            oConfigDoc.Load(sSystemConfigFilePath)

            sMsg = "Finding WebSites node in XML doc"
            oConfigNodeList = oConfigDoc.GetElementsByTagName("WebSites")
            If oConfigNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sMsg = "Reading settings for named web sites"
            oConfigNode = oConfigNodeList(0)
            oConfigNodeList = oConfigNode.ChildNodes
            For iSiteCtr = 0 To oConfigNodeList.Count - 1
                oConfigNode = oConfigNodeList(iSiteCtr)
                ' An empty site element such as <Site1/> has no children and is skipped here; an
                ' element without a BaseURL child is dropped at registration below.
                If oConfigNode.NodeType = XmlNodeType.Element AndAlso oConfigNode.HasChildNodes Then
                    ' A site without a PeerFileRetentionDays or LocalFileRetentionDays element
                    ' keeps 5 days, the same fallback as for a value below 1.
                    oWebSiteConfig = New CTMsgWorker.MsgWorker.WebSiteConfig
                    oWebSiteConfig.PeerFileRetentionDays = Constants.DEFAULTPEERRETDAYS
                    oWebSiteConfig.LocalFileRetentionDays = Constants.DEFAULTLOCALRETDAYS
                    ' The element name keeps its case here; it is upper-cased only when the site
                    ' is registered in the tables.
                    oWebSiteConfig.Name = oConfigNode.Name
                    oWebSiteConfig.BaseURL = String.Empty
                    oWebSiteConfig.RetrieveRequestsTimeout = miDefaultReqPullTimeout
                    oWebSiteConfig.PushResponseTimeout = miDefaultRespPushTimeout
                    oWebSiteConfig.LogLevel = Constants.LogLevel.Errors
                    oWebSiteConfig.Username = String.Empty
                    oWebSiteConfig.Password = String.Empty
                    oSubConfigNodeList = oConfigNode.ChildNodes
                    For iSubCtr = 0 To oSubConfigNodeList.Count - 1
                        oSubConfigNode = oSubConfigNodeList(iSubCtr)
                        If oSubConfigNode.NodeType = XmlNodeType.Element Then


                            ' Setting names match in any case because both sides are upper-cased.
                            ' Unknown elements are ignored, and a repeated element overwrites the
                            ' earlier value.
                            If oSubConfigNode.Name.ToUpper = "BaseURL".ToUpper Then
                                oWebSiteConfig.BaseURL = oSubConfigNode.InnerText.Trim
                            ElseIf oSubConfigNode.Name.ToUpper = "LogLevel".ToUpper Then
                                ' An unparsable value leaves 0 and is clamped like any other
                                ' value: anything below Errors becomes Errors and anything above
                                ' DetailedDebug becomes DetailedDebug.
                                iLogLevel = 0
                                Try
                                    iLogLevel = Convert.ToInt32(oSubConfigNode.InnerText)
                                Catch ex As Exception
                                    'do nothing for now
                                End Try

                                If iLogLevel < Constants.LogLevel.Errors Then
                                    oWebSiteConfig.LogLevel = Constants.LogLevel.Errors
                                ElseIf iLogLevel > Constants.LogLevel.DetailedDebug Then
                                    oWebSiteConfig.LogLevel = Constants.LogLevel.DetailedDebug
                                Else
                                    oWebSiteConfig.LogLevel = CType(iLogLevel, Constants.LogLevel)
                                End If
                            ElseIf oSubConfigNode.Name.ToUpper = "ReqPullTimeout".ToUpper Then
                                ' The config gives seconds and the structure stores milliseconds:
                                ' 30 becomes 30000, while 0, a negative value or unparsable text
                                ' falls back to 60000.
                                iTimeoutSecs = 0
                                Try
                                    iTimeoutSecs = Convert.ToInt32(oSubConfigNode.InnerText)
                                Catch ex As Exception
                                    'do nothing for now
                                End Try

                                If iTimeoutSecs < 1 Then
                                    oWebSiteConfig.RetrieveRequestsTimeout = miDefaultReqPullTimeout
                                Else
                                    oWebSiteConfig.RetrieveRequestsTimeout = iTimeoutSecs * 1000
                                End If
                            ElseIf oSubConfigNode.Name.ToUpper = "RespPushTimeout".ToUpper Then
                                ' Same rule as the pull timeout: a value of 45 becomes 45000 ms,
                                ' and anything below 1 uses the 60000 ms default.
                                iTimeoutSecs = 0
                                Try
                                    iTimeoutSecs = Convert.ToInt32(oSubConfigNode.InnerText)
                                Catch ex As Exception
                                    'do nothing for now
                                End Try

                                If iTimeoutSecs < 1 Then
                                    oWebSiteConfig.PushResponseTimeout = miDefaultRespPushTimeout
                                Else
                                    oWebSiteConfig.PushResponseTimeout = iTimeoutSecs * 1000
                                End If
                            ElseIf oSubConfigNode.Name.ToUpper = "Username".ToUpper Then
                                oWebSiteConfig.Username = oSubConfigNode.InnerText.Trim
                            ElseIf oSubConfigNode.Name.ToUpper = "Password".ToUpper Then
                                oWebSiteConfig.Password = oSubConfigNode.InnerText.Trim
                            ElseIf oSubConfigNode.Name.ToUpper = "PeerFileRetentionDays".ToUpper Then
                                ' Zero, a negative value or unparsable text falls back to the same
                                ' peer default that was set before the loop.
                                iRetentionDays = 0
                                Try
                                    iRetentionDays = Convert.ToInt32(oSubConfigNode.InnerText)
                                Catch ex As Exception
                                    'do nothing for now
                                End Try

                                If iRetentionDays <= 0 Then
                                    iRetentionDays = Constants.DEFAULTPEERRETDAYS
                                End If
                                oWebSiteConfig.PeerFileRetentionDays = iRetentionDays
                            ElseIf oSubConfigNode.Name.ToUpper = "LocalFileRetentionDays".ToUpper Then
                                ' Same fallback rule as the peer setting, using the local default
                                ' constant.
                                iRetentionDays = 0
                                Try
                                    iRetentionDays = Convert.ToInt32(oSubConfigNode.InnerText)
                                Catch ex As Exception
                                    'do nothing for now
                                End Try

                                If iRetentionDays <= 0 Then
                                    iRetentionDays = Constants.DEFAULTLOCALRETDAYS
                                End If
                                oWebSiteConfig.LocalFileRetentionDays = iRetentionDays
                            End If
                        End If
                    Next

                    ' Name is never empty for an element, so in practice this requires a BaseURL.
                    ' Hashtable.Add throws on a duplicate key, so two sites whose names differ
                    ' only in case make the outer Catch end the reading of all remaining sites.
                    If oWebSiteConfig.Name.Length > 0 _
                    And oWebSiteConfig.BaseURL.Length > 0 Then
                        'make sure to convert name to upper case since names will 
                        '  always be returned by converting to upper case
                        moWebsiteConfigsHT.Add(oWebSiteConfig.Name.ToUpper, oWebSiteConfig)
                        ' The name list is appended only after the table Add succeeds, so a
                        ' duplicate never leaves a name without a config.
                        moWebSiteNamesAL.Add(oWebSiteConfig.Name.ToUpper)
                        moLogLevelHT.Add(oWebSiteConfig.Name.ToUpper, oWebSiteConfig.LogLevel)
                    End If
                End If
            Next

        Catch exc As Exception
            ' The file path or parse step in sMsg shows where reading stopped; the caller then
            ' sees whatever was added so far.
            LogUtil.LogOutputGeneric("Error in WelnoRex ReadSystemConfigEntries(): " & sMsg & "; " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The stop flag is set first so the loops wind down, and then session processes still recorded
    ''' as busy are killed.
    ''' </summary>
    Public Sub StopProcessing()
        StopMode = True
        StopAnyInProgServers()
    End Sub
    ''' <summary>
    ''' For every configured site, looks up the requests recorded as in progress and kills the
    ''' process behind each recorded session. It kills at most one time per process per site, and a
    ''' failure on one request is logged without stopping the rest.
    ''' </summary>
    Private Sub StopAnyInProgServers()
        Dim iProcID As Integer
        Dim oInProgRequestStruct As Common.InProgRequestStruct
        Dim oInProgReqIDsAL As ArrayList
        Dim oServerStatStruct As CTCommon.Common.ServerStatStruct
        Dim oProcessIDsStoppedAL As ArrayList
        Dim oInProgRequestsHT As Hashtable
        Dim sMsg As String = String.Empty
        Dim sRequest As String
        Dim sErrorMsg As String = String.Empty
        Dim sSessionID As String
        Dim sWebSite As String = String.Empty

        sSessionID = String.Empty
        oProcessIDsStoppedAL = New ArrayList
        oInProgRequestsHT = New Hashtable
        sRequest = String.Empty

        oInProgReqIDsAL = New ArrayList

        For Each sWebSite In moWebSiteNamesAL
            Try
                'if external process appears to be working on a request or response for this web, stop it
                sMsg = "Attempting to stop any external servers currently processing requests for web " & sWebSite
                moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, sWebSite, sMsg)

                ' All three collections are reset at the start of each site so IDs and stopped
                ' process IDs from the previous site don't carry over.
                oInProgRequestsHT.Clear()
                oInProgReqIDsAL.Clear()
                oProcessIDsStoppedAL.Clear()

                ' The IDs are copied into a list first, so the kill loop below works over a fixed
                ' set of keys rather than enumerating the table's Keys while it reads entries.
                oInProgRequestsHT = moInProgRequestsAccessor.GetInProgressRequestsForWeb(sWebSite)
                For Each sRequest In oInProgRequestsHT.Keys
                    oInProgReqIDsAL.Add(sRequest)
                Next

                For Each sRequest In oInProgReqIDsAL
                    Try
                        sMsg = "Shutting down external server processing request " & sRequest & " if necessary"
                        moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, sWebSite, sMsg)
                        oInProgRequestStruct = oInProgRequestsHT(sRequest)
                        ' A Nothing session ID is normalised to empty; a request with no session
                        ' has no process to stop and is skipped.
                        If oInProgRequestStruct.SessionID Is Nothing Then
                            oInProgRequestStruct.SessionID = String.Empty
                        End If

                        If oInProgRequestStruct.SessionID.Length > 0 Then
                            sSessionID = oInProgRequestStruct.SessionID
                            iProcID = 0
                            ' A process ID of 0 means no process could be derived from the
                            ' session, so nothing is killed.
                            iProcID = Common.GetProcessIDFromSessionID(sSessionID)

                            If iProcID <> 0 Then

                                ' Several requests can share one hosting process; the stopped list
                                ' makes sure it is killed only once per site.
                                If Not oProcessIDsStoppedAL.Contains(iProcID) Then
                                    'get process ID of process hosting session in IIS
                                    oServerStatStruct = New CTCommon.Common.ServerStatStruct
                                    sMsg = "Determining if process handling request is still running; session id = " & sSessionID
                                    ' A kill happens only when the stats lookup succeeds and
                                    ' reports a non-Nothing Application for the session.
                                    If Common.GetServerStatsFromSessionID(sSessionID, moHostWorkerType, oServerStatStruct, sErrorMsg) Then
                                        If oServerStatStruct.Application IsNot Nothing Then

                                            sMsg = "Stopping process hosting session " & sSessionID
                                            'kill the process
                                            Process.GetProcessById(iProcID).Kill()
                                            oProcessIDsStoppedAL.Add(iProcID)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Catch inner As Exception
                        ' The inner handler keeps one bad entry from skipping the other requests
                        ' of the same site.
                        LogUtil.LogOutputGeneric("Error in WelnoRex StopAnyInProgServers(): " & sMsg & "; " & inner.Message)
                    End Try
                Next
            Catch exc As Exception
                LogUtil.LogOutputGeneric("Error in WelnoRex StopAnyInProgServers(): " & sMsg & "; " & exc.Message)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Pull loop for one site. Each pass posts the IDs found in reqack as acknowledgements along
    ''' with a request for new work, then has Common write the returned requests into req, reqack,
    ''' reqtimeout or reqdup. It repeats every 100 ms until stop mode, logging failures with
    ''' throttling.
    ''' </summary>
    Private Sub ReadRequests(ByVal oParams As Object)
        Dim sMsg As String = String.Empty
        Dim sWebPage, sPreReqDir, sAckAckDir, sTimeoutDir, sDupDir, sRetVal As String
        Dim sErr, sReqRetErrs As String
        Dim dLastNetworkLogTime As Date
        Dim dLastServerProblemLogTime As Date
        Dim iNetworkTimeoutCount As Integer
        Dim iNonNetworkTimeoutCount As Integer
        Dim oReqRetDoc As XmlDocument
        Dim oReqRetFileNamesAL As ArrayList
        Dim oWebConfigStruct As WebSiteConfig
        Dim oAcksDoc As XmlDocument
        Dim bNetworkError As Boolean

        ' The unboxed config is a private copy for this loop.
        oWebConfigStruct = CType(oParams, WebSiteConfig)
        sPreReqDir = String.Empty
        sAckAckDir = String.Empty
        sTimeoutDir = String.Empty
        sDupDir = String.Empty
        sErr = String.Empty
        oAcksDoc = New XmlDocument
        oReqRetFileNamesAL = New ArrayList
        sWebPage = String.Empty
        sRetVal = String.Empty
        oReqRetDoc = New XmlDocument
        sReqRetErrs = String.Empty

        ' The trailing-slash check gives exactly one slash whether BaseURL ends in "/" or not.
        If oWebConfigStruct.BaseURL.EndsWith("/") Then
            sWebPage = oWebConfigStruct.BaseURL & "CTRetrieveRequests.php"
        Else
            sWebPage = oWebConfigStruct.BaseURL & "/CTRetrieveRequests.php"
        End If

        Try
            ' CreateDirectory also creates missing parents, so a new site only needs the root to
            ' exist. Each path gets its trailing backslash only after the existence check.
            sPreReqDir = msRootDirectory & oWebConfigStruct.Name & "\req"
            If Not Directory.Exists(sPreReqDir) Then
                sMsg = "Creating directory " & sPreReqDir
                Directory.CreateDirectory(sPreReqDir)
            End If
            sPreReqDir = sPreReqDir & "\"

            sAckAckDir = msRootDirectory & oWebConfigStruct.Name & "\reqack"
            If Not Directory.Exists(sAckAckDir) Then
                sMsg = "Creating directory " & sAckAckDir
                Directory.CreateDirectory(sAckAckDir)
            End If
            sAckAckDir = sAckAckDir & "\"

            sTimeoutDir = msRootDirectory & oWebConfigStruct.Name & "\reqtimeout"
            If Not Directory.Exists(sTimeoutDir) Then
                sMsg = "Creating directory " & sTimeoutDir
                Directory.CreateDirectory(sTimeoutDir)
            End If
            sTimeoutDir = sTimeoutDir & "\"

            sDupDir = msRootDirectory & oWebConfigStruct.Name & "\reqdup"
            If Not Directory.Exists(sDupDir) Then
                sMsg = "Creating directory " & sDupDir
                Directory.CreateDirectory(sDupDir)
            End If
            sDupDir = sDupDir & "\"

        Catch exc As Exception
            ' A directory failure sets the shared stop flag, so the loop below never starts and
            ' every other loop of every site ends after its current pass.
            moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                "ReadRequests(): Cannot create required directories: " & sMsg & "; " & exc.Message)
            mbStopMode = True
            RaiseEvent PerformStop()
        End Try

        While Not mbStopMode
            Try

                sMsg = "Collecting outbound request acknowledgements"
                oReqRetFileNamesAL.Clear()
                ' File names without extension in reqack are the IDs still to be acknowledged to
                ' the peer.
                oReqRetFileNamesAL = Common.CollectFileNamesNoExt(sAckAckDir, sErr)
                oAcksDoc = New XmlDocument
                ' A new document is built on every pass so acknowledgements from an earlier pass
                ' are not resent from stale XML.
                oAcksDoc.LoadXml("<AckMsg><AuthHdr><Uname /><Pwd /></AuthHdr><Acks /><Timeout /></AckMsg>")
                ' The Timeout element is in seconds: the configured milliseconds divided by 1000,
                ' minus the allotment constant, so a 60000 ms setting sends 60 less that constant.
                oAcksDoc.SelectSingleNode("//AckMsg/Timeout").InnerText = _
                        CType(oWebConfigStruct.RetrieveRequestsTimeout / 1000 - Constants.REQRETRTIMEOUTALLOTMENT, String)
                oAcksDoc.SelectSingleNode("//AckMsg/AuthHdr/Uname").InnerText = oWebConfigStruct.Username
                oAcksDoc.SelectSingleNode("//AckMsg/AuthHdr/Pwd").InnerText = oWebConfigStruct.Password

                ' The IDs are joined with "|", so reqack files A.xml and B.xml give the text
                ' "A|B".
                If oReqRetFileNamesAL.Count > 0 Then
                    'querying for new requests will include acknowledgements
                    '  so that those needn't be posted via a separate call to the servers
                    oAcksDoc.SelectSingleNode("//AckMsg/Acks").InnerText = Common.GetDelimitedStringFromAL(oReqRetFileNamesAL, "|")
                End If

                sMsg = "Posting acknowledgements and retrieving new requests"
                ' A new WebClientWorker is created and disposed on each pass.
                Using oWebClientWorker As New WebClientWorker
                    sRetVal = String.Empty
                    sErr = String.Empty
                    bNetworkError = False

                    ' The whole AckMsg document is URL-encoded into a single "acks" form field,
                    ' and the post waits up to RetrieveRequestsTimeout milliseconds.
                    If Not oWebClientWorker.DoPost(sWebPage, oWebConfigStruct.RetrieveRequestsTimeout, _
                                "acks=" & HttpUtility.UrlEncode(oAcksDoc.InnerXml), sRetVal, _
                                bNetworkError, sErr) Then

                        ' Failures that DoPost reports with bNetworkError True are counted as
                        ' consecutive network errors. The first two are each logged. The third is
                        ' logged with a note that logging is being reduced. After that, at most one
                        ' entry is logged every 900 seconds. Any other failure, and any successful
                        ' round trip, resets the count.
                        If bNetworkError Then
                            iNetworkTimeoutCount += 1
                            ' At the third failure the time is recorded, and later entries wait
                            ' until more than 900 seconds have passed since that time.
                            If iNetworkTimeoutCount >= 3 Then
                                If iNetworkTimeoutCount = 3 Then
                                    moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                        "ReadRequests(): " & sMsg & "; " & sErr & "; several consecutive network errors, so reducing logging frequency")

                                    dLastNetworkLogTime = Now.ToUniversalTime
                                Else
                                    If DateDiff(DateInterval.Second, dLastNetworkLogTime, Now.ToUniversalTime) > miIncreasedNetworkLogIntervalSecs Then
                                        moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                            "ReadRequests(): " & sMsg & "; " & sErr)

                                        dLastNetworkLogTime = Now.ToUniversalTime
                                    End If
                                End If
                            Else
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                    "ReadRequests(): " & sMsg & "; " & sErr)

                            End If
                        Else
                            ' A failure that is not a network error resets the network counter and
                            ' is always logged.
                            iNetworkTimeoutCount = 0
                            moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                "ReadRequests(): " & sMsg & "; " & sErr)

                        End If
                    Else
                        'got through on the network
                        iNetworkTimeoutCount = 0

                        ' An empty reply is treated as nothing to do and skips all parsing for
                        ' this pass.
                        If sRetVal.Length > 0 Then
                            oReqRetDoc = New XmlDocument
                            ' With no resolver, external DTDs or entities named in the peer's
                            ' reply are not fetched while parsing.
                            oReqRetDoc.XmlResolver = Nothing
                            oReqRetDoc.LoadXml(sRetVal.Trim)
                            sErr = String.Empty
                            sMsg = "Logging any errors"
                            sReqRetErrs = String.Empty
                            ' If the reply has no ReqRet/Errs node, SelectSingleNode returns
                            ' Nothing and the resulting exception is logged by the outer Catch,
                            ' which skips the ack and request handling for this pass.
                            sReqRetErrs = oReqRetDoc.SelectSingleNode("//ReqRet/Errs").InnerText
                            If sReqRetErrs.Length > 0 Then
                                ' Peer-reported errors are counted separately from network
                                ' failures: the first two are each logged, the third adds a note,
                                ' and after that at most one entry is logged every 20 seconds. A
                                ' reply with empty Errs resets the count.
                                iNonNetworkTimeoutCount += 1
                                If iNonNetworkTimeoutCount >= 3 Then
                                    If iNonNetworkTimeoutCount = 3 Then
                                        moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                            "ReadRequests(): Error returned when querying for new requests: " & sReqRetErrs & "; several consecutive errors, so reducing logging frequency")

                                        dLastServerProblemLogTime = Now.ToUniversalTime
                                    Else
                                        If DateDiff(DateInterval.Second, dLastServerProblemLogTime, Now.ToUniversalTime) > miIncreasedPeerIssueLogIntervalSecs Then
                                            moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                                "ReadRequests(): Error returned when querying for new requests: " & sReqRetErrs)

                                            dLastServerProblemLogTime = Now.ToUniversalTime
                                        End If
                                    End If
                                Else
                                    moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                        "ReadRequests(): Error returned when querying for new requests: " & sReqRetErrs)

                                End If


                            Else
                                iNonNetworkTimeoutCount = 0
                            End If

                            sMsg = "Processing returned AckAcks"
                            ' A False result is logged as an error; a True result that still
                            ' carries text in sErr is logged only as a warning.
                            If Not Common.ProcessReqAckAcks(oReqRetDoc, sAckAckDir, sErr) Then
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                    "ReadRequests(): " & sMsg & "; " & sErr)

                            ElseIf sErr.Length > 0 Then
                                moLogUtil.LogOutput(Constants.LogLevel.Warnings, oWebConfigStruct.Name, _
                                    "ReadRequests(): " & sMsg & "; " & sErr)

                            End If

                            sMsg = "Writing returned requests as files"
                            sErr = String.Empty
                            ' Common decides for each returned request which of the four
                            ' directories its file goes to; only the error text is checked here.
                            Common.WriteNewRequests(oReqRetDoc, sPreReqDir, sAckAckDir, sTimeoutDir, _
                                sDupDir, sErr)

                            If sErr.Length > 0 Then
                                'log so you don't lose sight of errors
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                                    "ReadRequests(): " & sMsg & "; " & sErr)

                            End If
                        End If
                    End If

                End Using

            Catch exc As Exception
                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebConfigStruct.Name, _
                    "ReadRequests(): " & sMsg & "; " & exc.Message)

            End Try
            ' The 100 ms sleep follows every pass, so a failing post costs its own timeout plus
            ' this sleep before the next try.
            Thread.Sleep(miReqSvcSleepInterval)
        End While

    End Sub

    ''' <summary>
    ''' Dispatcher loop for one site, running every 250 ms. For each request file in req it checks
    ''' the response, archive and in-progress state, then starts processing, starts or restarts a
    ''' response post, times the request out, or cleans up archived files. It also moves orphaned
    ''' response files to resptimeout.
    ''' </summary>
    Private Sub AssignRequestProcessors(ByVal oParams As Object)
        Dim sMsg As String = String.Empty
        Dim bResponseExists, bResponseArchived, bRequestArchived, bRequestInProgress, bResponsePostInProgress As Boolean
        Dim oRespLevelFileNamesAL As ArrayList
        Dim oInProgRequestStruct As Common.InProgRequestStruct
        Dim oMasterReqIDsAL, oEarlierReqIDsAL As ArrayList

        Dim oRequestAsgmnt As RequestAssignment
        Dim oResponseAsgmnt As ResponseAssignment
        Dim oWebsiteConfig As WebSiteConfig
        Dim sErrorMsg, sPreReqDir, sReqArchDir, sReqErrDir, sReqTimeoutDir As String
        Dim sRespArchDir As String
        Dim sRequestFileName, sRequestID, sReqArchFileName As String
        Dim sResponseFileName, sResponseArchFileName, sReqTimeoutFileName, sResponseLevelFilename As String
        Dim sReqWebPage As String

        oWebsiteConfig = CType(oParams, WebSiteConfig)

        Dim sRespDir As String = String.Empty
        sReqArchDir = String.Empty
        sReqErrDir = String.Empty
        sRespArchDir = String.Empty
        Dim sRespTimeoutDir As String = String.Empty
        Dim sWebDir As String = msRootDirectory & oWebsiteConfig.Name & "\"

        ' req and reqtimeout are created by ReadRequests; this loop creates only the five
        ' directories below.
        sPreReqDir = msRootDirectory & oWebsiteConfig.Name & "\req\"
        sReqTimeoutDir = msRootDirectory & oWebsiteConfig.Name & "\reqtimeout\"

        sErrorMsg = String.Empty
        oMasterReqIDsAL = New ArrayList
        sRequestID = String.Empty
        sRequestFileName = String.Empty
        sResponseFileName = String.Empty
        sReqTimeoutFileName = String.Empty
        sReqArchFileName = String.Empty
        sReqWebPage = String.Empty
        sResponseArchFileName = String.Empty

        oRespLevelFileNamesAL = New ArrayList
        oEarlierReqIDsAL = New ArrayList
        sResponseLevelFilename = String.Empty

        ' Responses are posted to CTAcceptResponse.php under the same base URL, with the same
        ' single-slash rule as the pull page.
        If oWebsiteConfig.BaseURL.EndsWith("/") Then
            sReqWebPage = oWebsiteConfig.BaseURL & "CTAcceptResponse.php"
        Else
            sReqWebPage = oWebsiteConfig.BaseURL & "/CTAcceptResponse.php"
        End If


        Try
            ' Any failure here sets the shared stop flag, so the dispatch loop below never runs.
            sRespDir = msRootDirectory & oWebsiteConfig.Name & "\resp"
            If Not Directory.Exists(sRespDir) Then
                sMsg = "Creating directory " & sRespDir
                Directory.CreateDirectory(sRespDir)
            End If
            sRespDir = sRespDir & "\"

            sReqArchDir = msRootDirectory & oWebsiteConfig.Name & "\reqarch"
            If Not Directory.Exists(sReqArchDir) Then
                sMsg = "Creating directory " & sReqArchDir
                Directory.CreateDirectory(sReqArchDir)
            End If
            sReqArchDir = sReqArchDir & "\"

            sReqErrDir = msRootDirectory & oWebsiteConfig.Name & "\reqerr"
            If Not Directory.Exists(sReqErrDir) Then
                sMsg = "Creating directory " & sReqErrDir
                Directory.CreateDirectory(sReqErrDir)
            End If
            sReqErrDir = sReqErrDir & "\"

            sRespArchDir = msRootDirectory & oWebsiteConfig.Name & "\resparch"
            If Not Directory.Exists(sRespArchDir) Then
                sMsg = "Creating directory " & sRespArchDir
                Directory.CreateDirectory(sRespArchDir)
            End If
            sRespArchDir = sRespArchDir & "\"

            sRespTimeoutDir = msRootDirectory & oWebsiteConfig.Name & "\resptimeout"
            If Not Directory.Exists(sRespTimeoutDir) Then
                sMsg = "Creating directory " & sRespTimeoutDir
                Directory.CreateDirectory(sRespTimeoutDir)
            End If
            sRespTimeoutDir = sRespTimeoutDir & "\"

        Catch exc As Exception
            moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                    "AssignRequestProcessors(): Cannot create required directories: " & sMsg & "; " & exc.Message)
            mbStopMode = True
            RaiseEvent PerformStop()
        End Try

        While Not mbStopMode
            Try
                sMsg = "Collecting new requests"
                oMasterReqIDsAL.Clear()
                ' Each ID is a file name without extension, and it maps to the same-named .xml in
                ' every directory: ID R1 gives req\R1.xml, resp\R1.xml, reqarch\R1.xml,
                ' resparch\R1.xml and reqtimeout\R1.xml.
                oMasterReqIDsAL = Common.CollectFileNamesNoExt(sPreReqDir, sErrorMsg)

                For Each sRequestID In oMasterReqIDsAL
                    sRequestFileName = sPreReqDir & sRequestID & ".xml"
                    sResponseFileName = sRespDir & sRequestID & ".xml"
                    sReqTimeoutFileName = sReqTimeoutDir & sRequestID & ".xml"
                    sReqArchFileName = sReqArchDir & sRequestID & ".xml"
                    sResponseArchFileName = sRespArchDir & sRequestID & ".xml"


                    ' These five flags give this request's state. They are sampled here, once per
                    ' request per pass. The branches below act on these snapshots, not on fresh
                    ' file checks.
                    bResponseExists = False
                    bResponseArchived = False
                    bRequestArchived = False
                    bRequestInProgress = False
                    bResponsePostInProgress = False

                    sMsg = "Determining if the request appears to be in progress in the in-memory collection"
                    oInProgRequestStruct = New Common.InProgRequestStruct
                    ' The in-progress stores are keyed by the upper-cased ID, while file paths
                    ' keep the ID's original case.
                    If moInProgRequestsAccessor.GetInProgressRequest(oWebsiteConfig.Name, sRequestID.ToUpper, oInProgRequestStruct) Then
                        bRequestInProgress = True
                    End If

                    sMsg = "Determining if file exists in response directory"
                    If File.Exists(sResponseFileName) Then
                        bResponseExists = True
                    End If

                    sMsg = "Determining if file exists in response archive directory"
                    If File.Exists(sResponseArchFileName) Then
                        bResponseArchived = True
                    End If

                    sMsg = "Determining if file exists in request archive directory"
                    If File.Exists(sReqArchFileName) Then
                        bRequestArchived = True
                    End If

                    sMsg = "Determining if the response posting appears to be in progress in the in-memory collection"

                    If moInProgResponsesAccessor.InProgressResponseExists(oWebsiteConfig.Name, sRequestID.ToUpper) Then
                        bResponsePostInProgress = True
                    End If


                    ' When a response is already on disk, the in-memory entry is dropped.
                    ' bRequestInProgress keeps its sampled value, so the branches below still treat
                    ' the request as in progress for this pass.
                    If (bResponseExists Or bResponseArchived) And bRequestInProgress Then
                        'try to remove in progress request entries for requests with 
                        'already complete response files for quick removal from memory
                        moInProgRequestsAccessor.RemoveInProgressRequest(oWebsiteConfig.Name, sRequestID.ToUpper)
                    End If

                    'can at least move all new requests to the timeout directory
                    If Not bResponseExists _
                        And Not bResponseArchived _
                        And Not bRequestInProgress Then
                        'log the fact that processing has actually started
                        oInProgRequestStruct = New Common.InProgRequestStruct
                        oInProgRequestStruct.RequestID = sRequestID.ToUpper
                        ' Expiration comes from the request ID alone, so it is the same value
                        ' however many times the request is seen.
                        oInProgRequestStruct.Expiration = Common.AssumedReqProcessFailureTime(sRequestID)
                        oInProgRequestStruct.SessionID = String.Empty
                        ' The request expired before it was ever started, so it is not run at all.
                        If oInProgRequestStruct.Expiration < Now.ToUniversalTime Then
                            sMsg = "Request " & sRequestID & " has timed out, so moving it to the timeout directory"
                            moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, oWebsiteConfig.Name, _
                                "AssignRequestProcessors(): " & sMsg)

                            Try
                                'move it to the timeout directory
                                If File.Exists(sReqTimeoutFileName) Then
                                    sMsg = "Request " & sRequestID & " has timed out, so deleting the request file"
                                    File.Delete(sRequestFileName)
                                Else
                                    sMsg = "Request " & sRequestID & " has timed out, so moving the request file to the timeout directory"
                                    File.Move(sRequestFileName, sReqTimeoutFileName)
                                End If
                            Catch exc As Exception
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)
                            End Try

                        Else

                            sMsg = "Assigning a thread to process request " & sRequestID
                            moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, oWebsiteConfig.Name, _
                                "AssignRequestProcessors(): " & sMsg)

                            ' The assignment carries full paths so the worker needs no directory
                            ' knowledge of its own.
                            oRequestAsgmnt = New RequestAssignment
                            oRequestAsgmnt.RequestID = sRequestID
                            oRequestAsgmnt.RequestFileName = sRequestFileName
                            oRequestAsgmnt.WebName = oWebsiteConfig.Name
                            oRequestAsgmnt.ResponseFileName = sResponseFileName

                            'begin processing request 
                            moInProgRequestsAccessor.SetInProgressRequest(oWebsiteConfig.Name, oInProgRequestStruct)

                            ' The in-progress entry set just above must come before the work item
                            ' is queued. The next pass runs about 250 ms later, and it must see
                            ' bRequestInProgress True so it doesn't dispatch the same request a
                            ' second time. If the order is swapped, a slow start could see a request
                            ' processed twice.
                            System.Threading.ThreadPool.QueueUserWorkItem( _
                                New System.Threading.WaitCallback( _
                                AddressOf ProcessRequestRoutine), oRequestAsgmnt)

                        End If

                    End If

                    ' A finished response that is not archived and has no post in flight is queued
                    ' for posting, reading from resp and creating the archive on success.
                    If bResponseExists And Not bResponseArchived And Not bResponsePostInProgress Then

                        sMsg = "Assigning a thread to post response for request " & sRequestID
                        moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, oWebsiteConfig.Name, _
                            "AssignRequestProcessors(): " & sMsg)

                        oResponseAsgmnt = New ResponseAssignment
                        oResponseAsgmnt.RequestID = sRequestID
                        oResponseAsgmnt.WebName = oWebsiteConfig.Name
                        oResponseAsgmnt.ResponseFileName = sResponseFileName
                        oResponseAsgmnt.ResponseArchiveFileName = sResponseArchFileName
                        oResponseAsgmnt.ResponseWebPage = sReqWebPage
                        oResponseAsgmnt.PostResponseTimeout = oWebsiteConfig.PushResponseTimeout
                        oResponseAsgmnt.Username = oWebsiteConfig.Username
                        oResponseAsgmnt.Password = oWebsiteConfig.Password
                        oResponseAsgmnt.CreateArchiveFile = True

                        System.Threading.ThreadPool.QueueUserWorkItem( _
                              New System.Threading.WaitCallback( _
                              AddressOf PostRequestResponse), oResponseAsgmnt)

                        bResponsePostInProgress = True
                        ' This mark makes later passes skip the post branch until
                        ' PostRequestResponse removes it after success, failure or timeout.
                        moInProgResponsesAccessor.AddInProgressResponse(oWebsiteConfig.Name, sRequestID.ToUpper)
                    End If

                    ' The request is being processed but still has no response; once its
                    ' expiration passes, it is timed out.
                    If Not bResponseExists And Not bResponseArchived And bRequestInProgress Then

                        If Common.AssumedReqProcessFailureTime(sRequestID) < Now.ToUniversalTime Then

                            Try
                                'move the request file to the timeout directory 
                                '  if the time configured for answering the request elapses
                                sMsg = "Moving the request file to the timeout directory since the allowed response time has elapsed for request " & sRequestID
                                ' If reqtimeout already holds this ID, Move throws, the Catch logs
                                ' it, and the in-progress entry stays until a later pass.
                                File.Move(sRequestFileName, sReqTimeoutFileName)

                                sMsg = "Removing in-progress indicator for request " & sRequestID & " because the timeout has elapsed"
                                moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg)

                                moInProgRequestsAccessor.RemoveInProgressRequest(oWebsiteConfig.Name, sRequestID.ToUpper)
                            Catch exc As Exception
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)
                            End Try

                        End If

                    End If

                    ' The response was already accepted by the peer and archived, so only cleanup
                    ' or a re-post from the archive remains.
                    If bResponseArchived And Not bResponsePostInProgress Then

                        ' The request is archived only now: it is copied to reqarch with overwrite
                        ' and then removed from req.
                        If Not bRequestArchived Then

                            Try
                                ' The existence check is repeated because bRequestArchived was
                                ' sampled earlier in the pass.
                                If Not File.Exists(sReqArchFileName) Then
                                    sMsg = "Copying the request file to the archive directory since the response archive file already exists for request " & sRequestID
                                    File.Copy(sRequestFileName, sReqArchFileName, True)
                                End If

                                sMsg = "Deleting the request file since the response archive file already exists for request " & sRequestID
                                File.Delete(sRequestFileName)

                            Catch exc As Exception
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)

                            End Try
                        Else
                            ' The request was already archived yet reappeared in req. If it has
                            ' not expired, the archived response is posted again from resparch
                            ' without writing a new archive file.
                            If Common.AssumedReqProcessFailureTime(sRequestID) > Now.ToUniversalTime Then

                                sMsg = "Assigning a thread to post already existing response for request " & sRequestID
                                moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg)

                                oResponseAsgmnt = New ResponseAssignment
                                oResponseAsgmnt.RequestID = sRequestID
                                oResponseAsgmnt.WebName = oWebsiteConfig.Name
                                oResponseAsgmnt.ResponseFileName = sResponseArchFileName
                                oResponseAsgmnt.ResponseArchiveFileName = sResponseArchFileName
                                oResponseAsgmnt.ResponseWebPage = sReqWebPage
                                oResponseAsgmnt.PostResponseTimeout = oWebsiteConfig.PushResponseTimeout
                                oResponseAsgmnt.Username = oWebsiteConfig.Username
                                oResponseAsgmnt.Password = oWebsiteConfig.Password
                                oResponseAsgmnt.CreateArchiveFile = False

                                System.Threading.ThreadPool.QueueUserWorkItem( _
                                      New System.Threading.WaitCallback( _
                                      AddressOf PostRequestResponse), oResponseAsgmnt)

                                bResponsePostInProgress = True

                                moInProgResponsesAccessor.AddInProgressResponse(oWebsiteConfig.Name, sRequestID.ToUpper)

                            Else
                                moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): Not processing request " & sRequestID & " because it has already timed out")
                            End If

                            ' The req copy is deleted whether or not a re-post was queued, since
                            ' the archive already holds the request.
                            Try
                                sMsg = "Deleting the request file since the response archive file already exists for request " & sRequestID
                                File.Delete(sRequestFileName)
                            Catch exc As Exception
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)
                            End Try
                        End If

                        ' The resp copy is redundant once resparch holds the response, so it is
                        ' deleted.
                        If bResponseExists Then
                            Try
                                sMsg = "Deleting response file since the response archive file already exists for request " & sRequestID
                                File.Delete(sResponseFileName)
                            Catch exc As Exception
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)
                            End Try

                        End If
                    End If

                    sMsg = "Collecting set of existing response files"
                    oRespLevelFileNamesAL.Clear()
                    ' Response files in resp whose ID has no file in this pass's req listing are
                    ' moved to resptimeout, or deleted when resptimeout already has that ID. This
                    ' scan runs once for each request ID in the pass.
                    oRespLevelFileNamesAL = Common.CollectFileNamesNoExt(sRespDir, sErrorMsg)
                    'remove request level file names gathered earlier not present in this list of response files
                    oEarlierReqIDsAL.Clear()

                    For Each sResponseLevelFilename In oRespLevelFileNamesAL
                        If Not oMasterReqIDsAL.Contains(sResponseLevelFilename) Then
                            Try
                                sMsg = "Moving completed response file to the response timeout directory since the request seems to have timed out for request " & sResponseLevelFilename

                                If File.Exists(sRespTimeoutDir & sResponseLevelFilename & ".xml") Then
                                    File.Delete(sRespDir & sResponseLevelFilename & ".xml")
                                Else
                                    File.Move(sRespDir & sResponseLevelFilename & ".xml", sRespTimeoutDir & sResponseLevelFilename & ".xml")
                                End If

                            Catch exc As Exception
                                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                    "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)
                            End Try
                        End If
                    Next
                Next

            Catch exc As Exception
                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebsiteConfig.Name, _
                                "AssignRequestProcessors(): " & sMsg & "; " & exc.Message)
            End Try
            ' Sleeps 250 ms after each full scan, including one that threw part way through.
            Thread.Sleep(miRespSvcSleepInterval)
        End While
    End Sub

    ''' <summary>
    ''' Runs one request: loads it from its req file, calls the routine through a CTRClient session,
    ''' and writes the result to the resp file. AssignRequestProcessors then picks that file up for
    ''' posting. The in-progress entry is updated with each session used, and it is removed only if
    ''' something throws.
    ''' </summary>
    Private Sub ProcessRequestRoutine(ByVal oParams As Object)
        Dim sSessionID, sRejectReason, sSessionErr As String
        Dim sMsg As String = String.Empty
        Dim sWebName As String = String.Empty
        Dim sRequestID As String = String.Empty
        Dim sErr As String
        Dim oStruct As CTMsgWorker.Common.RequestRoutine
        Dim sRespFileName As String
        Dim bRetVal, bRetrySession, bNewSessionReqd As Boolean
        Dim iReason As Integer
        Dim oOutputArgsColl, oOutputArgValuesAL, oInstancePropsAL As ArrayList
        Dim oSessionEntry As CTRClient.SessionEntry
        Dim oInProgRequestStruct As Common.InProgRequestStruct
        Dim oMsgWorkerRequestAsgmnt As RequestAssignment

        Try
            sErr = String.Empty
            oStruct = New Common.RequestRoutine

            oMsgWorkerRequestAsgmnt = CType(oParams, RequestAssignment)
            sWebName = oMsgWorkerRequestAsgmnt.WebName
            sRequestID = oMsgWorkerRequestAsgmnt.RequestID
            moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, sWebName, _
                "Starting process of processing request " & sRequestID & " and preparing response")

            sMsg = "Loading XML from " & oMsgWorkerRequestAsgmnt.RequestFileName
            ' A request file that cannot be loaded throws, and the Catch below removes the
            ' in-progress entry, so a later dispatch pass can start the request again until it
            ' expires.
            If Not Common.LoadRequestRoutineStructFromFile(oMsgWorkerRequestAsgmnt.RequestFileName, _
                        oStruct, sErr) Then
                Throw New Exception(sErr)
            End If

            oSessionEntry = New CTRClient.SessionEntry
            oOutputArgsColl = New ArrayList
            oOutputArgValuesAL = New ArrayList
            oInstancePropsAL = New ArrayList
            sRespFileName = String.Empty
            bNewSessionReqd = True
            sSessionID = String.Empty
            sRejectReason = String.Empty
            sSessionErr = String.Empty
            oInProgRequestStruct = New Common.InProgRequestStruct
            oInProgRequestStruct.RequestID = oMsgWorkerRequestAsgmnt.RequestID.ToUpper
            ' The entry is rebuilt from the ID with the same expiration rule the dispatcher used,
            ' so overwriting the dispatcher's entry keeps the deadline.
            oInProgRequestStruct.Expiration = Common.AssumedReqProcessFailureTime(oMsgWorkerRequestAsgmnt.RequestID)
            oInProgRequestStruct.SessionID = String.Empty
            ' A stateful request that carries a session ID first tries that session; a stateless
            ' request, or one with an empty ID, goes straight to obtaining a new session.
            If Not oStruct.Stateless _
            And oStruct.SessionID.Length > 0 Then
                'try using already established session first -- most likely if request
                '  was established on a newly received session ID
                'since we're not yet sure that a session will be returned for this
                '  request, don't assume this session ID is good (coming in within the 
                '  first seconds or so of it's receipt from the peer)
                bNewSessionReqd = False
                ' The session is recorded before the call so StopAnyInProgServers can find and
                ' kill its process if the service stops mid-call.
                oInProgRequestStruct.SessionID = oStruct.SessionID
                moInProgRequestsAccessor.SetInProgressRequest(sWebName, oInProgRequestStruct)

                sMsg = "Making call to BasicRoutineCall1 for request " & sRequestID
                bRetVal = oSessionEntry.BasicRoutineCall1( _
                            oStruct.SessionID, _
                            oStruct.Inst, _
                            oStruct.App, _
                            oStruct.Routine, _
                            oStruct.InputArgs, _
                            oOutputArgsColl, _
                            oOutputArgValuesAL, _
                            oInstancePropsAL)

                If Not bRetVal Then
                    'if the call was just bounced due to a timeout on the client end, attempt to create 
                    '  a new session rather than bailing out

                    bRetrySession = True

                    ' Any other failure retries once on the same session. A first output value
                    ' equal to "12001" skips that retry and goes to obtaining a new session
                    ' instead.
                    If oOutputArgValuesAL.Count > 0 _
                        AndAlso oOutputArgValuesAL(0) = "12001" Then
                        bNewSessionReqd = True
                        bRetrySession = False
                    End If

                    If bRetrySession Then

                        ' The response file is written whatever the retry returns, with bRetVal
                        ' recording success or failure, so the peer always gets an answer on this
                        ' path.
                        bRetVal = oSessionEntry.BasicRoutineCall1( _
                            oStruct.SessionID, _
                            oStruct.Inst, _
                            oStruct.App, _
                            oStruct.Routine, _
                            oStruct.InputArgs, _
                            oOutputArgsColl, _
                            oOutputArgValuesAL, _
                            oInstancePropsAL)

                        sMsg = "Writing response file for request " & sRequestID
                        If Not Common.WriteRoutineRespFile( _
                                    oMsgWorkerRequestAsgmnt.ResponseFileName, _
                                            sRequestID, _
                                            oStruct.SessionID, _
                                            bRetVal, _
                                            oOutputArgsColl, _
                                            oOutputArgValuesAL, _
                                            oInstancePropsAL, _
                                            sErr) Then

                            moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "ProcessRequestRoutine(): request " & sRequestID & _
                                                    ", " & sMsg & "; " & sErr)

                        End If
                    End If
                Else
                    sMsg = "Writing response file for request " & sRequestID
                    ' The first call succeeded, so its outputs go straight to the response file
                    ' under the request's own session ID.
                    If Not Common.WriteRoutineRespFile( _
                                oMsgWorkerRequestAsgmnt.ResponseFileName, _
                                        sRequestID, _
                                        oStruct.SessionID, _
                                        bRetVal, _
                                        oOutputArgsColl, _
                                        oOutputArgValuesAL, _
                                        oInstancePropsAL, _
                                        sErr) Then

                        moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "ProcessRequestRoutine(): request " & sRequestID & _
                                                ", " & sMsg & "; " & sErr)

                    End If
                End If

            End If

            ' Reached for stateless requests, for requests with no session ID, and when the first
            ' call returned "12001"; ObtainSession is tried twice at most.
            If bNewSessionReqd Then
                sMsg = "Attempting to obtain a new session for request " & sRequestID
                bRetVal = oSessionEntry.ObtainSession(sSessionID, oStruct.Inst, oStruct.App, iReason)

                If Not bRetVal Then
                    'try again; if failed, give up
                    bRetVal = oSessionEntry.ObtainSession(sSessionID, oStruct.Inst, oStruct.App, iReason)
                End If

                If Not bRetVal Then
                    Try
                        ' An undefined code still converts, and ToString then gives the number
                        ' itself, for example "7" rather than a member name.
                        sRejectReason = CType(iReason, Constants.ObtainSessionRejectReason).ToString
                    Catch exc As Exception
                        'do nothing
                    End Try
                    ' No response file is written on this path, so the request stays in progress
                    ' until the dispatcher's expiration check moves it to reqtimeout.
                    sSessionErr = "session failure code is " & sRejectReason & "; request will most likely time out"
                    moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "ProcessRequestRoutine(): request " & sRequestID & _
                        ", " & sMsg & "; " & sSessionErr)

                Else

                    oInProgRequestStruct.SessionID = sSessionID
                    ' The entry now carries the new session, replacing any ID from the first
                    ' attempt, so a stop kills the right process.
                    moInProgRequestsAccessor.SetInProgressRequest(sWebName, oInProgRequestStruct)

                    sMsg = "Making call to BasicRoutineCall1 for request " & sRequestID
                    bRetVal = oSessionEntry.BasicRoutineCall1( _
                            sSessionID, _
                            oStruct.Inst, _
                            oStruct.App, _
                            oStruct.Routine, _
                            oStruct.InputArgs, _
                            oOutputArgsColl, _
                            oOutputArgValuesAL, _
                            oInstancePropsAL)

                    If Not bRetVal _
                    AndAlso oOutputArgValuesAL.Count > 0 Then
                        Try
                            ' Output codes 12001, 12004 and 12005 trigger one more call with an
                            ' empty session ID. A non-numeric first value makes CType throw, which
                            ' is ignored, so the failed result is written unchanged.
                            If CType(oOutputArgValuesAL(0), Integer) = 12001 Or _
                                CType(oOutputArgValuesAL(0), Integer) = 12004 _
                                Or CType(oOutputArgValuesAL(0), Integer) = 12005 Then
                                sSessionID = String.Empty
                                bRetVal = oSessionEntry.BasicRoutineCall1( _
                                        sSessionID, _
                                        oStruct.Inst, _
                                        oStruct.App, _
                                        oStruct.Routine, _
                                        oStruct.InputArgs, _
                                        oOutputArgsColl, _
                                        oOutputArgValuesAL, _
                                        oInstancePropsAL)
                            End If
                        Catch ex As Exception
                            'ignore; something unexpected was returned in the array
                        End Try
                    End If

                    sMsg = "Writing response file for request " & sRequestID

                    ' The session ID written is empty when the fallback call above ran, otherwise
                    ' the newly obtained one.
                    If Not Common.WriteRoutineRespFile( _
                                oMsgWorkerRequestAsgmnt.ResponseFileName, _
                                        sRequestID, _
                                        sSessionID, _
                                        bRetVal, _
                                        oOutputArgsColl, _
                                        oOutputArgValuesAL, _
                                        oInstancePropsAL, _
                                        sErr) Then

                        moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "ProcessRequestRoutine(): request " & sRequestID & _
                                                ", " & sMsg & "; " & sErr)

                    End If

                End If
            End If

        Catch exc As Exception
            ' Any exception logs the step reached and removes the in-progress entry, so the
            ' dispatcher may start the request again on a later pass.
            moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "ProcessRequestRoutine(): request " & sRequestID & _
                            ", " & sMsg & "; " & exc.Message)
            Try
                moInProgRequestsAccessor.RemoveInProgressRequest(sWebName, sRequestID.ToUpper)
            Catch ex As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Pushes one response file to the peer's accept page. It first waits for the file to load,
    ''' then retries the post for a bounded time. On a True reply it archives the response when
    ''' asked to. The in-progress post mark is removed on every path, so the dispatcher can re-queue
    ''' the post after any failure.
    ''' </summary>
    Private Sub PostRequestResponse(ByVal oParams As Object)
        Dim sErr As String
        Dim sLogMsg As String = String.Empty
        Dim sWebName As String = String.Empty
        Dim sRequestID As String = String.Empty
        Dim oQuitTime As DateTime
        Dim i As Integer
        Dim bNetworkError, bCompleted, bStart As Boolean
        Dim oResponseAsgmnt As ResponseAssignment
        Dim oOutDoc As XmlDocument
        Dim oRetDoc As XmlDocument
        Dim oWebClientWorker As WebClientWorker
        Dim sLoadResult, sRemoteReturnValue As String

        Try
            sLoadResult = String.Empty
            oResponseAsgmnt = CType(oParams, ResponseAssignment)
            sWebName = oResponseAsgmnt.WebName
            sRequestID = oResponseAsgmnt.RequestID
            oWebClientWorker = New WebClientWorker
            sRemoteReturnValue = String.Empty
            oOutDoc = New XmlDocument
            ' A load that fails, for example because the file is still being written or is locked,
            ' is retried every 500 ms until WRITERESPFILETIMEOUTSECS have passed.
            oQuitTime = DateAdd(DateInterval.Second, Constants.WRITERESPFILETIMEOUTSECS, Now.ToUniversalTime)
            sErr = String.Empty
            moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, sWebName, "Starting process of posting prepared response to request " & sRequestID & " back to the remote peer")

            sLogMsg = "Loading response XML from " & oResponseAsgmnt.ResponseFileName
            Do While oQuitTime > Now.ToUniversalTime And Not bStart
                Try
                    oOutDoc.Load(oResponseAsgmnt.ResponseFileName)
                    bStart = True
                    Exit Do
                Catch exc As Exception
                    'ignore
                    sLoadResult = exc.Message
                End Try
                'try again soon until time expiration, when failure 
                '  will be assumed and this thread will end
                Thread.Sleep(500)
            Loop

            ' When the wait runs out, the last load error is thrown; the Catch then waits and
            ' releases the post mark.
            If Not bStart Then
                'failure occurred
                Throw New Exception(sLoadResult)
            End If
            sLoadResult = String.Empty

            sLogMsg = "Adding authentication header information"
            ' The response XML must already contain Resp/AuthHdr/Uname and Pwd nodes; if either is
            ' missing, the exception goes to the Catch below.
            oOutDoc.SelectSingleNode("//Resp/AuthHdr/Uname").InnerText = oResponseAsgmnt.Username
            oOutDoc.SelectSingleNode("//Resp/AuthHdr/Pwd").InnerText = oResponseAsgmnt.Password

            ' Posting is retried until POSTRESPMETHODDURATIONSECS pass. Only the first failed
            ' attempt is logged, because i counts failures, and a successful attempt exits before
            ' the sleep.
            oQuitTime = DateAdd(DateInterval.Second, Constants.POSTRESPMETHODDURATIONSECS, Now.ToUniversalTime)
            Do While oQuitTime > Now.ToUniversalTime And Not bCompleted
                sLogMsg = "Attempting to post response for request " & sRequestID
                sRemoteReturnValue = String.Empty
                bCompleted = oWebClientWorker.DoPost(oResponseAsgmnt.ResponseWebPage, _
                        oResponseAsgmnt.PostResponseTimeout, _
                        "resp=" & HttpUtility.UrlEncode(oOutDoc.InnerXml), _
                        sRemoteReturnValue, _
                        bNetworkError, _
                        sLoadResult)

                If bCompleted Then
                    Exit Do
                Else
                    If i = 0 Then
                        moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "PostRequestResponse(): request " & sRequestID & _
                                        ", " & sLogMsg & "; " & sLoadResult)
                    End If
                    i += 1
                End If

                Thread.Sleep(Constants.SLEEPMILLSBETWEENFAILEDRESPPOSTS)
            Loop

            If Not bCompleted Then
                ' The response is still in resp and not archived, so releasing the mark lets the
                ' next dispatch pass queue the post again.
                moInProgResponsesAccessor.RemoveInProgressResponse(sWebName, sRequestID.ToUpper)
            Else
                'response posting completed
                sLogMsg = "Loading response after completing call to push response for request " & sRequestID
                oRetDoc = New XmlDocument
                oRetDoc.XmlResolver = Nothing
                ' An empty or non-XML reply makes LoadXml throw, which is logged by the Catch and
                ' followed by the same delayed release of the mark.
                oRetDoc.LoadXml(sRemoteReturnValue.Trim)
                sErr = String.Empty
                ' The peer's Ret value is compared case-insensitively, so "True" and "TRUE" both
                ' count as accepted.
                If oRetDoc.SelectSingleNode("//AcRespRet/Ret").InnerText.ToLower = "true" Then
                    ' The archive file is written before the in-progress mark is removed below.
                    ' Once resparch holds the file, bResponseArchived is True, so later passes
                    ' never queue another post for this request. If the removal came first, a pass
                    ' in between would see a response file with no archive and no post running, and
                    ' it would post again.
                    If oResponseAsgmnt.CreateArchiveFile Then
                        sLogMsg = "Call to push response for request " & sRequestID & " succeeded, so creating file in response archive directory"
                        moLogUtil.LogOutput(Constants.LogLevel.DetailedDebug, sWebName, _
                            "PostRequestResponse(): " & sLogMsg)
                        ' An existing archive file is left as it is rather than overwritten.
                        If Not File.Exists(oResponseAsgmnt.ResponseArchiveFileName) Then
                            oOutDoc.Save(oResponseAsgmnt.ResponseArchiveFileName)
                        End If
                    End If
                    moInProgResponsesAccessor.RemoveInProgressResponse(sWebName, sRequestID.ToUpper)

                Else
                    sLogMsg = "Call to push response for request " & sRequestID & " succeeded, but the return value from the remote peer was false; " & _
                                oRetDoc.SelectSingleNode("//AcRespRet/Errs").InnerText
                    moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "PostRequestResponse(): request " & sRequestID & _
                        ", " & sLogMsg)
                    ' The pause before the mark is released spaces out re-posts, since the
                    ' dispatcher would otherwise re-queue this response within about 250 ms.
                    Thread.Sleep(Constants.SLEEPMILLSBETWEENFAILEDRESPPOSTS)
                    moInProgResponsesAccessor.RemoveInProgressResponse(sWebName, sRequestID.ToUpper)
                End If
            End If

            oWebClientWorker.Dispose()

        Catch exc As Exception
            ' The worker is disposed on the error path as well; the Nothing check covers an
            ' exception thrown before it was created.
            If oWebClientWorker IsNot Nothing Then oWebClientWorker.Dispose()
            moLogUtil.LogOutput(Constants.LogLevel.Errors, sWebName, "PostRequestResponse(): request " & sRequestID & _
                           ", " & sLogMsg & "; " & exc.Message)
            Try
                Thread.Sleep(Constants.SLEEPMILLSBETWEENFAILEDRESPPOSTS)
                moInProgResponsesAccessor.RemoveInProgressResponse(sWebName, sRequestID.ToUpper)
            Catch ex As Exception

            End Try

        End Try
    End Sub

    ''' <summary>
    ''' Repeatedly asks the peer to delete its files older than the site's PeerFileRetentionDays,
    ''' sleeping REMOTEPURGEJOBSLEEPINTERVAL between requests. Failures are logged and the loop
    ''' simply waits for the next round.
    ''' </summary>
    Private Sub PurgePeerFiles(ByVal oParams As Object)
        Dim oWebSiteConfig As WebSiteConfig
        Dim sMsg, sError, sPostURL As String
        Dim sRetVal As String
        Dim bNetworkError As Boolean
        Dim oOutDoc As XmlDocument
        Dim oInDoc As XmlDocument
        Dim oWebClientWorker As WebClientWorker

        sMsg = String.Empty
        oWebSiteConfig = CType(oParams, WebSiteConfig)
        sError = String.Empty
        oOutDoc = New XmlDocument
        sPostURL = String.Empty
        sRetVal = String.Empty
        oInDoc = New XmlDocument
        If oWebSiteConfig.BaseURL.EndsWith("/") Then
            sPostURL = oWebSiteConfig.BaseURL & "CTPurgeFiles.php"
        Else
            sPostURL = oWebSiteConfig.BaseURL & "/CTPurgeFiles.php"
        End If

        Do While Not mbStopMode
            Try
                sMsg = "Preparing XML for making request for the peer to purge old files"
                oOutDoc = New XmlDocument
                oOutDoc.LoadXml( _
                    "<Purge><AuthHdr><Uname /><Pwd /></AuthHdr><Days /></Purge>")

                ' Days is sent as the whole number from config, for example "5".
                oOutDoc.SelectSingleNode("//Purge/Days").InnerText = CType(oWebSiteConfig.PeerFileRetentionDays, String)
                oOutDoc.SelectSingleNode("//Purge/AuthHdr/Uname").InnerText = oWebSiteConfig.Username
                oOutDoc.SelectSingleNode("//Purge/AuthHdr/Pwd").InnerText = oWebSiteConfig.Password

                sMsg = "Posting purge request"
                oWebClientWorker = New WebClientWorker
                sRetVal = String.Empty
                sError = String.Empty
                ' PURGEREQTIMEOUT is in seconds and is converted to milliseconds for DoPost.
                If Not oWebClientWorker.DoPost(sPostURL, Constants.PURGEREQTIMEOUT * 1000, _
                                "purge=" & HttpUtility.UrlEncode(oOutDoc.InnerXml), _
                                sRetVal, _
                                bNetworkError, _
                                sError) Then
                    moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebSiteConfig.Name, _
                            "PurgePeerFiles(): " & sMsg & "; " & sError)
                Else
                    If sRetVal.Length > 0 Then
                        sMsg = "Reading purge request return value"
                        oInDoc = New XmlDocument
                        oInDoc.XmlResolver = Nothing
                        oInDoc.LoadXml(sRetVal.Trim)
                        sError = String.Empty
                        ' Unlike the response post, the comparison here is case-sensitive, so only
                        ' the exact text "true" counts as success.
                        If oInDoc.SelectSingleNode("//PurgeRet/Ret").InnerText <> "true" Then
                            moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebSiteConfig.Name, _
                                    "PurgePeerFiles(): remote request returned false; " & oInDoc.SelectSingleNode("//PurgeRet/Errs").InnerText)
                        End If
                    End If
                End If
                oWebClientWorker.Dispose()
            Catch exc As Exception
                If oWebClientWorker IsNot Nothing Then oWebClientWorker.Dispose()
                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebSiteConfig.Name, _
                        "PurgePeerFiles(): " & sMsg & "; " & exc.Message)
            End Try
            'run again in 6 hours
            Thread.Sleep(Constants.REMOTEPURGEJOBSLEEPINTERVAL)
        Loop

    End Sub

    ''' <summary>
    ''' Deletes local files past the site's LocalFileRetentionDays: dated log subdirectories by
    ''' name, and files in the nine message directories by creation time. It runs once per
    ''' LOCALPURGEJOBSLEEPINTERVAL until stop mode.
    ''' </summary>
    Private Sub PurgeLocalFiles(ByVal oParams As Object)
        Dim dNowUTC, dSysDate As DateTime
        Dim oFileInfo As FileInfo
        Dim sMsg, sDirName, sFileName, sThresholdDirName As String
        Dim oWebSiteConfig As WebSiteConfig
        Dim sFileNames() As String

        sMsg = String.Empty
        oWebSiteConfig = CType(oParams, WebSiteConfig)
        sFileName = String.Empty
        sThresholdDirName = String.Empty
        sDirName = String.Empty
        ' Log subdirectories are compared by name, as eight-digit year-month-day text, against the
        ' threshold built below.
        Dim sLogDir As String = msRootDirectory & oWebSiteConfig.Name & "\log"
        Dim oCommDirs As ArrayList
        oCommDirs = New ArrayList

        ' All nine message directories of the site are listed, including req and resp, so even
        ' unprocessed files older than the retention are removed.
        Dim sQDir As String = msRootDirectory & oWebSiteConfig.Name & "\req"
        oCommDirs.Add(sQDir)
        Dim sAckDir As String = msRootDirectory & oWebSiteConfig.Name & "\reqack"
        oCommDirs.Add(sAckDir)
        Dim sRqArchDir As String = msRootDirectory & oWebSiteConfig.Name & "\reqarch"
        oCommDirs.Add(sRqArchDir)
        Dim sRqDupDir As String = msRootDirectory & oWebSiteConfig.Name & "\reqdup"
        oCommDirs.Add(sRqDupDir)
        Dim sRqErrDir As String = msRootDirectory & oWebSiteConfig.Name & "\reqerr"
        oCommDirs.Add(sRqErrDir)
        Dim sRqTimeoutDir As String = msRootDirectory & oWebSiteConfig.Name & "\reqtimeout"
        oCommDirs.Add(sRqTimeoutDir)
        Dim sRespDir As String = msRootDirectory & oWebSiteConfig.Name & "\resp"
        oCommDirs.Add(sRespDir)
        Dim sRespArchDir As String = msRootDirectory & oWebSiteConfig.Name & "\resparch"
        oCommDirs.Add(sRespArchDir)
        Dim sRespTimeoutDir As String = msRootDirectory & oWebSiteConfig.Name & "\resptimeout"
        oCommDirs.Add(sRespTimeoutDir)

        Do While Not mbStopMode
            Try
                sMsg = "Performing date addition in accordance with local file retention setting"
                dNowUTC = Now.ToUniversalTime
                ' The threshold is the current UTC time minus the retention days; with 5 days it
                ' is exactly five days before the moment of the pass.
                dSysDate = DateAdd(DateInterval.Day, -1 * oWebSiteConfig.LocalFileRetentionDays, dNowUTC)

                sMsg = "Constructing directory name from current date"
                ' Month and day are zero-padded so the names sort like dates: year Y, month 3, day
                ' 7 gives "Y0307", which sorts after "Y0306" and before "Y1001".
                sThresholdDirName = CType(dSysDate.Year, String)
                If dSysDate.Month < 10 Then
                    sThresholdDirName = sThresholdDirName & "0"
                End If
                sThresholdDirName = sThresholdDirName & CType(dSysDate.Month, String)
                If dSysDate.Day < 10 Then
                    sThresholdDirName = sThresholdDirName & "0"
                End If
                sThresholdDirName = sThresholdDirName & CType(dSysDate.Day, String)

                'cleanup on sub-directories
                sMsg = "Cleaning up sub-directories under " & sLogDir & " directory"
                ' GetDirectories throws if the log directory is missing; the outer Catch then logs
                ' it and the message directories are skipped for this round.
                sFileNames = Directory.GetDirectories(sLogDir)
                For Each sDirName In sFileNames
                    ' Any subdirectory whose final path segment sorts below the threshold is
                    ' removed, whether or not its name is a date.
                    If String.Compare(CTCommon.Common.ParseCurrentDirectoryFromPath(sDirName), sThresholdDirName) < 0 Then
                        Try
                            'delete files in the directory first, to avoid a failure to delete 
                            '  if too many files already exist in the directory
                            For Each sFileName In Directory.GetFiles(sDirName)
                                File.Delete(sFileName)
                            Next
                        Catch ex As Exception
                            'will make another attempt to delete area below
                        End Try
                        ' The recursive delete is tried even when the file loop failed, and errors
                        ' from it are ignored until the next round.
                        Try
                            'attempt to delete directory
                            Directory.Delete(sDirName, True)
                        Catch ex As Exception
                            'ignore
                        End Try
                    End If
                Next

                ' Directories that don't exist yet are skipped, and an error inside one directory
                ' stops only that directory's cleanup.
                For Each sDirName In oCommDirs
                    If Directory.Exists(sDirName) Then
                        sMsg = "Cleaning up files under " & sDirName & " directory"
                        Try
                            For Each sFileName In Directory.GetFiles(sDirName)
                                oFileInfo = New FileInfo(sFileName)
                                ' Files are compared with the full threshold timestamp, not a day
                                ' boundary, so a file created one hour after the threshold
                                ' survives this round.
                                If oFileInfo.CreationTime.ToUniversalTime < dSysDate Then
                                    File.Delete(sFileName)
                                End If
                            Next

                        Catch exc As Exception
                            'ignore
                        End Try
                    End If
                Next
            Catch exc As Exception
                moLogUtil.LogOutput(Constants.LogLevel.Errors, oWebSiteConfig.Name, _
                        "PurgeLocalFiles(): " & sMsg & "; " & exc.Message)
            End Try
            'run again in 6 hours
            Thread.Sleep(Constants.LOCALPURGEJOBSLEEPINTERVAL)
        Loop

    End Sub

End Class
