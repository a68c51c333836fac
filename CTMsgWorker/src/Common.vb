' Shared helpers for a message worker that exchanges requests and responses through directories of
' files and reaches host worker processes over .NET remoting IPC. WriteNewRequests writes an
' incoming XML document's NewRequests element out as per-request .xml files plus zero-byte
' acknowledgement files, while its AckAcks element drives ProcessReqAckAcks to delete
' acknowledgement .txt files. Request files are read back into a RequestRoutine by
' LoadRequestRoutineStructFromFile, and results go to disk through WriteRoutineRespFile.
' AssumedReqProcessFailureTime decides from the request ID whether a request has already expired,
' and session IDs are split on '+' to find a host process endpoint or PID. Most functions catch
' their own exceptions and report through a ByRef sErrors string, so callers must check both the
' return value and sErrors.
Imports CTCommon.Common
Imports CTSHost.HostWorker
Imports System.Xml
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Net

Friend Class Common
    ''' <summary>
    ''' Describes one routine call parsed from a request file; LoadRequestRoutineStructFromFile sets
    ''' Stateless to True, SessionID to empty and InputArgs to a new list before reading, so after a
    ''' failed load Inst, App or Routine may still be Nothing.
    ''' </summary>
    Friend Structure RequestRoutine
        Dim Stateless As Boolean
        Dim SessionID As String
        Dim Inst As String
        Dim App As String
        Dim Routine As String
        Dim InputArgs As ArrayList
    End Structure

    Friend Structure InProgRequestStruct
        Dim RequestID As String
        Dim Expiration As Date
        Dim SessionID As String
    End Structure

    ''' <summary>
    ''' Opens the local-machine sub-key read-only and returns its CTMPPHP_HOME value as a string.
    ''' When the key is absent the result stays empty and the final check supplies a "No value
    ''' returned" message; when the key exists but the value does not, GetValue yields Nothing, the
    ''' ToString call throws, and sErrors receives the current operation text followed by the
    ''' exception message.
    ''' </summary>
    Friend Shared Function GetCTMPHome( _
     ByRef sErrors As String) As String

        '
        'Reads CTMP PHP home directory from registry
        'Should return blank if not found 
        'Does not throw an exception
        'Errors returned in sErrors
        '

        Dim myRegistryKey As RegistryKey
        Dim sPHPHome As String = String.Empty
        Dim sOp As String = String.Empty

        GetCTMPHome = String.Empty

        Try
            ' sOp tracks the current step so sErrors shows whether opening the key or reading the
            ' value failed.
            sOp = "Opening registry SOFTWARE\Obvezo\MsgPeerForPHP sub-key"
            sPHPHome = String.Empty
            myRegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Obvezo\MsgPeerForPHP", False)
            If Not myRegistryKey Is Nothing Then
                sOp = "Reading SOFTWARE\Obvezo\MsgPeerForPHP\CTMPPHP_HOME value from registry"
                sPHPHome = myRegistryKey.GetValue("CTMPPHP_HOME").ToString
                GetCTMPHome = sPHPHome
                myRegistryKey.Close()
            End If
        Catch ex As Exception
            sErrors = sOp & ex.Message
        End Try

        ' Normalizes both outputs so the Length tests below cannot fail on Nothing; sErrors
        ' arrives as Nothing when the caller did not initialize it.
        If GetCTMPHome Is Nothing Then
            GetCTMPHome = String.Empty
        End If

        If sErrors Is Nothing Then
            sErrors = String.Empty
        End If

        ' An empty result with no error covers both a missing sub-key and an empty value, so a
        ' message is added and callers can treat empty plus sErrors as failure; an sErrors already
        ' filled by the caller suppresses this message.
        If GetCTMPHome.Length = 0 And sErrors.Length = 0 Then
            sErrors = "No value returned when reading SOFTWARE\Obvezo\" _
             & "MsgPeerForPHP\CTMPPHP_HOME value from registry"
        End If
    End Function

    ''' <summary>
    ''' Returns one entry per file in sDir, each full path passed through ParseTokenFileName and
    ''' upper-cased, so lookups against the list must upper-case their keys too. A missing directory
    ''' yields an empty list and leaves sErrors untouched; on an exception the list keeps whatever
    ''' was added before it, and sErrors is only written on failure, so the caller should clear it
    ''' first.
    ''' </summary>
    Friend Shared Function CollectFileNamesNoExt( _
     ByVal sDir As String, _
     ByRef sErrors As String) _
     As ArrayList

        '
        'Returns a listing of all the files in a directory
        'Returns ArrayList containing a listing of all the file names
        'File names are expected to be tokens
        '
        'Does not throw an exception
        'Errors returned in sErrors
        '

        Dim oAL As New ArrayList
        Dim sFileName As String
        Dim sFileNames() As String

        Try
            If Directory.Exists(sDir) Then
                sFileNames = Directory.GetFiles(sDir)
                For Each sFileName In sFileNames
                    oAL.Add(CTCommon.Common.ParseTokenFileName(sFileName).ToUpper())
                Next
            End If
        Catch ex As Exception
            sErrors = ex.Message
        End Try

        CollectFileNamesNoExt = oAL
    End Function

    ''' <summary>
    ''' Joins items with sDelim between them, never before the first; Nothing items become empty
    ''' strings, so ["a", Nothing, "c"] with "|" gives "a||c". A Nothing list or delimiter, an empty
    ''' list, or any conversion failure returns an empty string, discarding partial output.
    ''' </summary>
    Friend Shared Function GetDelimitedStringFromAL( _
     ByVal oAL As ArrayList, _
     ByVal sDelim As String) _
        As String

        '
        'Parses an arraylist into a single string delimited by the
        'specified character and returns the string
        '
        'Does not throw an exception
        '

        Dim sTemp As String = String.Empty
        Dim i As Integer

        GetDelimitedStringFromAL = sTemp

        If Not oAL Is Nothing And Not sDelim Is Nothing Then
            If oAL.Count > 0 Then
                Try
                    Dim sSBReturn As New Text.StringBuilder
                    Dim sValue As String = String.Empty
                    For i = 0 To oAL.Count - 1
                        If oAL.Item(i) Is Nothing Then
                            sValue = String.Empty
                        Else
                            ' CType converts non-string items by Visual Basic rules; an item that
                            ' cannot convert throws, and the catch leaves sTemp empty.
                            sValue = CType(oAL.Item(i), String)
                        End If
                        If i > 0 Then
                            sSBReturn.Append(sDelim)
                        End If
                        sSBReturn.Append(sValue)
                    Next
                    sTemp = sSBReturn.ToString()
                Catch ex As Exception
                    'Eat it
                End Try
            End If
        End If

        GetDelimitedStringFromAL = sTemp
    End Function

    ''' <summary>
    ''' Reads the pipe-separated ID list from //ReqRet/AckAcks and deletes sDir &amp; ID &amp;
    ''' ".txt" for each non-empty ID. sDir is concatenated without a separator, so it must end with
    ''' one. Returns False when sDir is missing (with sErrors empty) or when the element is absent,
    ''' since SelectSingleNode yields Nothing and InnerText throws; per-ID failures still return
    ''' True.
    ''' </summary>
    Friend Shared Function ProcessReqAckAcks( _
     ByRef oXMLDoc As System.Xml.XmlDocument, _
     ByVal sDir As String, _
     ByRef sErrors As String) _
     As Boolean

        '
        'Processes the AcknowledgeAcks element in an Xml doc
        'Deletes files specified in the doc
        'Does not check for existence of the Ack Acks element
        'Returns true if files removed or no files specified for deletion
        'Errors returned in sErrors
        'Does not throw an exception
        '

        Dim sAcks As String
        Dim sIDs() As String
        Dim sID As String

        ProcessReqAckAcks = False
        sErrors = String.Empty

        Try
            If Directory.Exists(sDir) Then
                sAcks = oXMLDoc.SelectSingleNode("//ReqRet/AckAcks").InnerText
                If Not sAcks Is Nothing Then
                    sIDs = sAcks.Split(("|"c))
                    sID = String.Empty
                    For Each sID In sIDs
                        ' Example: "A|B||C" splits into four pieces; the empty piece from the
                        ' doubled pipe is skipped by this length check.
                        If sID.Length > 0 Then
                            Try
                                ' Rejecting IDs with invalid file-name characters, including
                                ' directory separators, keeps the deleted path inside sDir; the
                                ' rejection is handled like any other per-ID error and the loop
                                ' continues.
                                If Not IsPlainFileName(sID) Then
                                    Throw New ArgumentException("Invalid acknowledgement ID")
                                End If
                                If File.Exists(sDir & sID & ".txt") Then
                                    File.Delete(sDir & sID & ".txt")
                                End If
                            Catch ex As Exception
                                ' Only the first failing ID is reported; later failures are
                                ' skipped without a message so one bad ID does not stop the rest.
                                If sErrors.Length = 0 Then
                                    sErrors = "Problem processing " & sID & "; " & ex.Message
                                End If
                            End Try
                        End If
                    Next
                End If
                ProcessReqAckAcks = True
            End If
        Catch ex As Exception
            sErrors = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Walks each NewReq element under //ReqRet/NewRequests; an FName child produces a zero-byte
    ''' acknowledgement file in sReqAckDir, and a Content child holds an escaped request document
    ''' that is parsed and saved under its ReqID. Only sReqDir and sReqAckDir are checked for
    ''' existence; the time-out and duplicate directories must already exist and, like the others,
    ''' end with a path separator. Returns True whenever both checked directories exist, even if
    ''' individual requests failed, and appends each failure to sErrors prefixed with "; ".
    ''' </summary>
    Friend Shared Function WriteNewRequests( _
     ByRef oXMLDoc As System.Xml.XmlDocument, _
     ByVal sReqDir As String, _
     ByVal sReqAckDir As String, _
     ByVal sReqTimeOutDir As String, _
     ByVal sReqDupDir As String, _
     ByRef sErrors As String) _
     As Boolean

        '
        'Processes the NewRequests element in an XML doc
        'Writes the request to the requests directory
        'Does not check for existence of the NewRequests element
        'Warning: If request already exists and is a zero byte file,
        'the existing request file is deleted and a new request file
        'is written.
        'Returns true if successfully wrote out new requests or
        'if none specified
        'Errors returned in sErrors
        'Does not throw an exception
        '

        Dim bFileDel As Boolean 'True if file will be deleted
        Dim bZeroByteFile As Boolean 'True if file does not exist or is 0 bytes
        Dim iLoopCount As Integer = 0 'Loop counter
        Dim i, cnt As Integer 'Loop counters
        Dim oNode, oNewReq, oChildNode, oReqIDNode As System.Xml.XmlNode 'XML nodes
        Dim oChildNodes As XmlNodeList 'XML node list
        Dim sReqFileName As String 'Name of user's requests
        Dim sTokenPart As String
        Dim oLoadedXMLDoc As XmlDocument
        Dim sReqAckAckFileName As String
        Dim sReqID As String
        Dim MyException As System.Exception

        Dim oTempFileInfo As FileInfo

        WriteNewRequests = False

        Try
            If Directory.Exists(sReqDir) And Directory.Exists(sReqAckDir) Then

                oNode = oXMLDoc.SelectSingleNode("//ReqRet/NewRequests")

                If Not oNode Is Nothing AndAlso oNode.HasChildNodes Then

                    oLoadedXMLDoc = New XmlDocument
                    sReqID = String.Empty

                    cnt = oNode.ChildNodes.Count

                    sReqFileName = String.Empty
                    sReqAckAckFileName = String.Empty
                    sTokenPart = String.Empty

                    ' Iterates by index over a count taken up front; nothing in the loop edits
                    ' oNode's children, so the count stays valid.
                    Do While iLoopCount < cnt
                        bFileDel = False
                        bZeroByteFile = False
                        sReqID = String.Empty
                        oNewReq = oNode.ChildNodes.Item(iLoopCount)
                        ' Element names are compared upper-cased, so NewReq, FName and Content
                        ' match in any letter case; text, comment and whitespace nodes are
                        ' skipped.
                        If oNewReq.NodeType = XmlNodeType.Element _
                         AndAlso oNewReq.Name.ToUpper = "NewReq".ToUpper Then
                            oChildNodes = oNewReq.ChildNodes
                            For i = 0 To oChildNodes.Count - 1
                                oChildNode = oChildNodes.Item(i)
                                If oChildNode.NodeType = XmlNodeType.Element Then
                                    If oChildNode.Name.ToUpper = "FName".ToUpper Then
                                        'Try to write request acknowledgement
                                        sTokenPart = String.Empty
                                        Try
                                            sTokenPart = oChildNode.InnerText()
                                            ' The FName text is reduced by ParseTokenFileName
                                            ' before the .txt suffix is added; an existing
                                            ' acknowledgement file is left as is, so repeating the
                                            ' same request does not touch it.
                                            sReqAckAckFileName = sReqAckDir & ParseTokenFileName(sTokenPart) & ".txt"
                                            ' File.Create returns an open stream; closing it at
                                            ' once leaves an empty file and releases the handle.
                                            If Not File.Exists(sReqAckAckFileName) Then
                                                'File does not exist
                                                'Create a 0 byte file
                                                File.Create(sReqAckAckFileName).Close()
                                            End If
                                        Catch ex As Exception
                                            sErrors &= "; Error writing acknowledgement for  " & sTokenPart & "; " & ex.Message()
                                        End Try
                                    ElseIf oChildNode.Name.ToUpper = "Content".ToUpper Then
                                        'Try to write child node lines 
                                        Try
                                            oLoadedXMLDoc = New XmlDocument
                                            ' The Content text is itself an XML document; LoadXml
                                            ' throws on malformed text, and the error is recorded
                                            ' with an empty request ID because sReqID was reset
                                            ' for this NewReq.
                                            oLoadedXMLDoc.LoadXml(oChildNode.InnerText())
                                            oReqIDNode = oLoadedXMLDoc.SelectSingleNode("//Req/ReqID")
                                            If Not oReqIDNode Is Nothing Then
                                                sReqID = oReqIDNode.InnerText()
                                                ' A Content document without a ReqID element, or
                                                ' with an empty one, is dropped without adding any
                                                ' error.
                                                If sReqID.Length > 0 Then
                                                    If Not IsPlainFileName(sReqID) Then
                                                        Throw New ArgumentException("Invalid request ID")
                                                    End If
                                                    sReqFileName = sReqDir & sReqID & ".xml"
                                                    ' Three cases follow: no file yet, so it will be
                                                    ' written; an existing zero-byte file, which is
                                                    ' replaced; an existing non-empty file, which is
                                                    ' kept while the new copy is saved once to
                                                    ' sReqDupDir as ID_.xml.
                                                    If File.Exists(sReqFileName) Then
                                                        'File already exists
                                                        'Check if it is empty (no bytes)
                                                        oTempFileInfo = New FileInfo(sReqFileName)
                                                        ' A zero-byte file counts as a placeholder; setting
                                                        ' both flags lets the expired branch below delete it
                                                        ' as well as rewrite it.
                                                        If oTempFileInfo.Length = 0 Then
                                                            'File is 0 bytes, delete and resubmit
                                                            bFileDel = True
                                                            bZeroByteFile = True
                                                        Else
                                                            'File contains one or more requests.  Leave request file intact.
                                                            'Save a request duplicate
                                                            If Not File.Exists(sReqDupDir & sReqID & "_.xml") Then
                                                                'Save request duplicate
                                                                oLoadedXMLDoc.Save(sReqDupDir & sReqID & "_.xml")
                                                            End If
                                                        End If
                                                    Else
                                                        'File does not exist
                                                        bFileDel = True
                                                    End If
                                                    ' The request's assumed failure time is compared
                                                    ' with the current UTC time: an expired request goes
                                                    ' to sReqTimeOutDir and never to sReqDir, and a
                                                    ' zero-byte placeholder in sReqDir is removed; a
                                                    ' live request is saved to sReqFileName, overwriting
                                                    ' any zero-byte file in place.
                                                    If bFileDel Then
                                                        'Need to (re)write and delete 0 byte file
                                                        If AssumedReqProcessFailureTime(sReqID) < Now.ToUniversalTime() Then
                                                            'Write request to req time out dir; request already failed
                                                            oLoadedXMLDoc.Save(sReqTimeOutDir & sReqID & ".xml")
                                                            'If necessary, delete request file
                                                            If bZeroByteFile Then
                                                                Try
                                                                    ' A failed delete is not reported, and the zero-byte
                                                                    ' file stays in sReqDir.
                                                                    File.Delete(sReqFileName)
                                                                Catch ex As Exception
                                                                    'Eat it.  Will get picked up by GetTimedOutRequestsAndResponses
                                                                End Try
                                                            End If
                                                        Else
                                                            'Write request to req dir
                                                            oLoadedXMLDoc.Save(sReqFileName)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            sErrors &= "; Error writing request " & sReqID & "; " & ex.Message()
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                        ' Advances for every child node, including non-element ones, so each child
                        ' is visited exactly once.
                        iLoopCount += 1
                    Loop
                End If
                WriteNewRequests = True
            End If
        Catch MyException
            ' This assignment replaces, rather than appends to, any per-request errors gathered so
            ' far.
            sErrors = MyException.Message
        End Try
    End Function

    ''' <summary>
    ''' True when sName is not Nothing and contains none of the platform's invalid file-name
    ''' characters, which on Windows include both slash characters; an empty string passes, so
    ''' callers check its length first.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal sName As String) As Boolean
        Return Not sName Is Nothing AndAlso sName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

    Friend Shared Function HandleMalformedRequest( _
     ByVal sReqID As String, _
     ByVal sErrMsg As String, _
     ByVal sReqAckDir As String, _
     ByVal sRespDir As String, _
     ByRef sErrors As String) _
     As Boolean

        '
        'Writes out an acknowledgement and note for the user
        'Does not throw an exception
        '

        HandleMalformedRequest = False
    End Function

    Friend Shared Function GetServerStatsFromSessionID( _
     ByVal sSessionID As String, _
     ByVal oHostWorkerType As Type, _
     ByRef oServerStatStruct As ServerStatStruct, _
     ByRef sErrors As String) _
     As Boolean

        '
        'Returns an instance of HostWorker object 
        'Does not throw an exception
        'Errors returned in sErrors
        '

        Dim oHostWorker As CTSHost.HostWorker
        Dim sSessionElements() As String
        Dim sProcessName As String

        Try

            ' A fresh struct is assigned first so the ByRef output is reset even when the lookup
            ' fails.
            oServerStatStruct = New ServerStatStruct()

            sErrors = String.Empty
            If sSessionID Is Nothing Then
                sSessionID = String.Empty
            End If

            If sSessionID.Length > 0 Then

                sProcessName = String.Empty

                sSessionElements = sSessionID.Split(("+"c))
                If sSessionElements.Length = 5 Then
                    sProcessName = sSessionElements(1) & "+" & sSessionElements(2) & "+" & sSessionElements(3)
                    ' Activator.GetObject only builds a remoting proxy without contacting the
                    ' server, so an unreachable host process surfaces as an exception from
                    ' GetServerStats, which the catch turns into sErrors.
                    oHostWorker = CType( _
                     Activator.GetObject( _
                     oHostWorkerType, _
                     "ipc://" & sProcessName & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)
                    If Not oHostWorker Is Nothing Then
                        oServerStatStruct = oHostWorker.GetServerStats
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            sErrors = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Uses part 1 of a five-part '+'-separated session ID, the same part that begins the IPC port
    ''' name; "a+1234+b+c+d" gives 1234. A non-numeric or out-of-range part makes Convert.ToInt32
    ''' throw, and the result stays 0.
    ''' </summary>
    Friend Shared Function GetProcessIDFromSessionID( _
     ByVal sSessionID As String) As Integer

        '
        'Parses ProcessID from SessionID
        'Returns 0 if not identified
        'Does not throw an exception
        '

        Dim iPID As Integer 'Return value
        Dim sSessionElements() As String

        Try

            If sSessionID Is Nothing Then
                sSessionID = String.Empty
            End If
            If sSessionID.Length > 0 Then
                sSessionElements = sSessionID.Split(("+"c))
                If sSessionElements.Length = 5 Then
                    iPID = Convert.ToInt32(sSessionElements(1))
                End If
            End If

        Catch ex As Exception
            'Ignore
        End Try

        'Return result
        GetProcessIDFromSessionID = iPID
    End Function

    ''' <summary>
    ''' Builds the same IPC proxy URL as GetServerStatsFromSessionID and asks the host to release
    ''' the session. All failures, including an unreachable host, are swallowed, so callers get no
    ''' sign of whether the session was released.
    ''' </summary>
    Friend Shared Sub LogOffWorkerSession( _
     ByVal sSessionID As String, _
     ByVal oHostWorkerType As Type)

        '
        'Logs off session
        'Does not throw exeption
        '

        Dim oHostWorker As CTSHost.HostWorker
        Dim sSessionElements() As String
        Dim sProcessName As String

        Try

            If sSessionID Is Nothing Then
                sSessionID = String.Empty
            End If

            If sSessionID.Length > 0 Then
                sProcessName = String.Empty
                sSessionElements = sSessionID.Split(("+"c))
                If sSessionElements.Length = 5 Then
                    sProcessName = sSessionElements(1) & "+" & sSessionElements(2) & "+" & sSessionElements(3)
                    oHostWorker = CType( _
                     Activator.GetObject( _
                     oHostWorkerType, _
                     "ipc://" & sProcessName & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)
                    If Not oHostWorker Is Nothing Then
                        ' ReleaseSession receives the full five-part session ID, not the port
                        ' name.
                        oHostWorker.ReleaseSession(sSessionID)
                    End If
                End If
            End If
        Catch ' Deliberately eat it
        End Try
    End Sub

    ''' <summary>
    ''' The ID must split on '_' into exactly three parts: the first is a request time whose last
    ''' three digits are dropped before it is used as seconds since the Unix epoch, the third is a
    ''' timeout in seconds, and the middle part is ignored. Any other shape keeps the preset of one
    ''' second before now in UTC, so WriteNewRequests treats such a request as already expired.
    ''' </summary>
    Friend Shared Function AssumedReqProcessFailureTime(ByVal sReqID As String) As Date

        '
        '1. Parses request time from request ID 
        'Request ID = RequestTime + "_" + RequestCount
        '2. Adds reqestimeout && 2 * hostworkerreaper
        'Does not throw an exception
        '

        Dim sRequestTime As String 'Request Time
        Dim sRequestTimeOut As String 'Request TimeOut
        Dim dbRequestTime As Double 'Request Time expressed as double
        Dim dbRequestTimeOut As Double 'Request TimeOut expressed as a double
        Dim dbtUnivTime As DateTime 'Jan 1 1970 (seconds from this are really the universal time)
        Dim parts() As String 'Used to parse request id

        'Pre-set return value
        AssumedReqProcessFailureTime = Microsoft.VisualBasic.DateAdd(Microsoft.VisualBasic.DateInterval.Second, -1, Microsoft.VisualBasic.Now).ToUniversalTime()

        Try

            If Not sReqID Is Nothing AndAlso sReqID.Length > 0 Then
                parts = sReqID.Split("_"c)
                If parts.Length = 3 Then

                    sRequestTime = parts(0)
                    sRequestTimeOut = parts(2)
                    dbtUnivTime = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

                    'Convert request time to double
                    If sRequestTime.Length > 3 Then
                        ' Dropping the last three digits truncates without rounding, so "5000123"
                        ' becomes "5000"; a time of three digits or fewer is used as is.
                        sRequestTime = sRequestTime.Substring(0, sRequestTime.Length - 3)
                    End If

                    Try
                        ' On a parse failure the value stays 0, placing the failure time just a
                        ' few hours after the epoch, which is already past.
                        dbRequestTime = Convert.ToDouble(sRequestTime)
                    Catch ex As Exception
                        'Eat it
                    End Try

                    ' A timeout of "0" means unspecified and becomes 86400 seconds; an unparsable
                    ' timeout stays 0.
                    If sRequestTimeOut = "0" Then
                        dbRequestTimeOut = 60 * 60 * 24 'Assume if timeout is not specified it is 24 hours
                    Else
                        Try
                            dbRequestTimeOut = Convert.ToDouble(sRequestTimeOut)
                        Catch ex As Exception
                            'Eat it
                        End Try
                    End If

                    ' Worked example: "5000123_7_60" gives 5000 + 60 + 3600 + 3600 = 12260 seconds
                    ' after the epoch.
                    AssumedReqProcessFailureTime = Microsoft.VisualBasic.DateAdd(Microsoft.VisualBasic.DateInterval.Second, _
                     (dbRequestTime + dbRequestTimeOut + (60 * 60) + (60 * 60)), dbtUnivTime)
                End If
            End If
        Catch 'Eat it
        End Try
    End Function

    ''' <summary>
    ''' Builds the response in two passes: first a skeleton string with one empty OutArg, Err or
    ''' Warn element per list item, then, after loading it, fills each placeholder by index from the
    ''' matching list. Because the skeleton has no whitespace, the ChildNodes of OutputArgs, Errs
    ''' and Warns are exactly those placeholders in list order, and setting InnerText escapes any
    ''' markup in the values. Nothing or empty lists produce empty container elements. On failure
    ''' sErrors names the stage reached and False is returned.
    ''' </summary>
    Friend Shared Function WriteRoutineRespFile( _
     ByVal sFileName As String, _
     ByVal sReqID As String, _
     ByVal sSessionID As String, _
     ByVal bReturn As Boolean, _
     ByVal oOutArgs As ArrayList, _
     ByVal oErrors As ArrayList, _
     ByVal oWarnings As ArrayList, _
     ByRef sErrors As String) _
     As Boolean

        '
        'Builds XML document to hold routine response
        'Stores the XML doc at specified location
        'Returns true on success
        'Errors are returned in sErrors
        'Does not generate exceptions
        '

        Dim iArg As Integer
        Dim sOperation As String = String.Empty
        Dim sbSkeleton As New Text.StringBuilder
        Dim oDocument As New XmlDocument
        Dim oArgs As XmlNodeList

        Try

            sOperation = "Building skeleton XML doc"
            ' AuthHdr with empty Uname and Pwd is always emitted; this function never writes a
            ' value into it.
            sbSkeleton.Append("<Resp><AuthHdr><Uname /><Pwd /></AuthHdr><ReqID /><SessionID /><Ret />")
            sbSkeleton.Append("<OutputArgs>")
            If Not oOutArgs Is Nothing Then
                If oOutArgs.Count > 0 Then
                    iArg = 0
                    Do While iArg < oOutArgs.Count
                        sbSkeleton.Append("<OutArg />")
                        iArg += 1
                    Loop
                End If
            End If
            sbSkeleton.Append("</OutputArgs>")

            'Put error lines
            sbSkeleton.Append("<Errs>")
            If Not oErrors Is Nothing Then
                If oErrors.Count > 0 Then
                    iArg = 0
                    Do While iArg < oErrors.Count
                        sbSkeleton.Append("<Err />")
                        iArg += 1
                    Loop
                End If
            End If
            sbSkeleton.Append("</Errs>")

            'Put warning lines
            sbSkeleton.Append("<Warns>")
            If Not oWarnings Is Nothing Then
                If oWarnings.Count > 0 Then
                    iArg = 0
                    Do While iArg < oWarnings.Count
                        sbSkeleton.Append("<Warn />")
                        iArg += 1
                    Loop
                End If
            End If
            sbSkeleton.Append("</Warns>")
            sbSkeleton.Append("</Resp>")

            sOperation = "Loading skeleton XML doc and populating attribute values"
            oDocument.LoadXml(sbSkeleton.ToString())

            oDocument.SelectSingleNode("//Resp/ReqID").InnerText = sReqID
            oDocument.SelectSingleNode("//Resp/SessionID").InnerText = sSessionID

            If bReturn Then
                oDocument.SelectSingleNode("//Resp/Ret").InnerText = "true"
            Else
                oDocument.SelectSingleNode("//Resp/Ret").InnerText = "false"
            End If

            'Set output args
            If Not oOutArgs Is Nothing Then
                If oOutArgs.Count > 0 Then
                    oArgs = oDocument.SelectSingleNode("//Resp/OutputArgs").ChildNodes
                    iArg = 0
                    Do While iArg < oOutArgs.Count
                        ' An item that cannot convert to String aborts the whole response, with
                        ' the loading-and-populating stage named in sErrors.
                        oArgs.Item(iArg).InnerText = CType(oOutArgs.Item(iArg), String)
                        iArg += 1
                    Loop
                End If
            End If

            'Set error args
            If Not oErrors Is Nothing Then
                If oErrors.Count > 0 Then
                    oArgs = oDocument.SelectSingleNode("//Resp/Errs").ChildNodes
                    iArg = 0
                    Do While iArg < oErrors.Count
                        oArgs.Item(iArg).InnerText = CType(oErrors.Item(iArg), String)
                        iArg += 1
                    Loop
                End If
            End If

            'Set warning args
            If Not oWarnings Is Nothing Then
                If oWarnings.Count > 0 Then
                    oArgs = oDocument.SelectSingleNode("//Resp/Warns").ChildNodes
                    iArg = 0
                    Do While iArg < oWarnings.Count
                        oArgs.Item(iArg).InnerText = CType(oWarnings.Item(iArg), String)
                        iArg += 1
                    Loop
                End If
            End If

            sOperation = "Saving XML as " & sFileName
            ' Save overwrites any existing file at sFileName.
            oDocument.Save(sFileName)

            WriteRoutineRespFile = True

        Catch MyException As System.Exception
            sErrors = sOperation & "; " & MyException.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads a request file whose root is Req and fills oRequestRoutine. Stateless and SessionID
    ''' are optional and read inside their own Try blocks, so a missing element keeps the defaults;
    ''' Inst, App and Rtn are required, and a missing one makes InnerText throw, returning False
    ''' with sErrors naming the field being read. InArgs is optional as well, and only its InArg
    ''' element children are added, as strings in document order.
    ''' </summary>
    Friend Shared Function LoadRequestRoutineStructFromFile( _
     ByVal sFileName As String, _
     ByRef oRequestRoutine As RequestRoutine, _
     ByRef sErrors As String) _
     As Boolean

        '
        'Error returned in sErrors
        'Exception never thrown
        '

        Dim sOperation As String = String.Empty 'Current operation
        Dim oDocRequest As XmlDocument 'XML request doc
        Dim oNode As XmlNode 'XML element node
        Dim oNodes As XmlNodeList 'XML node collection

        Dim MyException, e As System.Exception

        Dim cnt, iArg As Integer 'Loop counters

        Try

            'Initialize request
            oRequestRoutine = New RequestRoutine
            oRequestRoutine.Stateless = True
            oRequestRoutine.SessionID = String.Empty
            oRequestRoutine.InputArgs = New ArrayList

            'Load file
            oDocRequest = New XmlDocument
            sOperation = "Loading XML from " & sFileName
            oDocRequest.Load(sFileName)

            'Get if stateless - not mandatory, blank will resolve to true
            Try
                ' Only the text "false" in any letter case turns Stateless off; an empty or other
                ' value leaves it True.
                If oDocRequest.SelectSingleNode("//Req/Stateless").InnerText.ToLower = "false" Then
                    oRequestRoutine.Stateless = False
                End If
            Catch MyException
                'Eat it
            End Try

            'Get sessionid if exists - not mandatory
            Try
                oRequestRoutine.SessionID = oDocRequest.SelectSingleNode("//Req/SessionID").InnerText
            Catch e
                'Eat it
            End Try

            'Read required fields
            sOperation = "Reading instance name from XML"
            oRequestRoutine.Inst = oDocRequest.SelectSingleNode("//Req/Inst").InnerText
            sOperation = "Reading app name from XML"
            oRequestRoutine.App = oDocRequest.SelectSingleNode("//Req/App").InnerText
            sOperation = "Reading routine name from XML"
            oRequestRoutine.Routine = oDocRequest.SelectSingleNode("//Req/Rtn").InnerText

            'Read args
            Try

                oNodes = oDocRequest.SelectSingleNode("//Req/InArgs").ChildNodes()
                cnt = oNodes.Count()
                iArg = 0
                Do While iArg < cnt
                    oNode = oNodes.Item(iArg)
                    If oNode.NodeType = XmlNodeType.Element AndAlso oNode.Name.ToUpper = "InArg".ToUpper Then
                        oRequestRoutine.InputArgs.Add(oNode.InnerText)
                    End If
                    iArg += 1
                Loop
            Catch e
                'Eat it
            End Try

            Return True

        Catch MyException
            sErrors = sOperation & "; " & MyException.Message
        End Try
    End Function

    ''' <summary>
    ''' Gets the group name through GetCTSIPCCliUsersGroup and tests the role formed by the
    ''' upper-cased host name, a backslash and that name; for host srv1 and group G the role checked
    ''' is SRV1\G. Returns False both when the user is not a member, leaving sErrors untouched, and
    ''' on failure, when sErrors names the step reached.
    ''' </summary>
    Friend Shared Function UserIsInCTCliUsersGrp( _
     ByVal oUser As WindowsPrincipal, _
     ByRef sErrors As String) As Boolean

        '
        'Returns true if user is in CTSIPC_CliUsers group
        'Errors returned in sErrors
        'No exceptions thrown
        '

        Dim sOperation As String = String.Empty
        Dim sNTGroupName As String
        Dim sGrpErrors As String
        Dim sUser As String
        Dim MyException As System.Exception

        Try
            sGrpErrors = String.Empty
            sOperation = "Reading name of CTSIPC_CliUsers group from registry"
            sNTGroupName = GetCTSIPCCliUsersGroup(sGrpErrors)
            ' An empty group name is turned into an exception so the lookup's own errors reach
            ' sErrors instead of testing a role with no group name.
            If sNTGroupName.Length = 0 Then
                Throw New Exception("Unable to read group name from registry; " & sGrpErrors)
            End If

            sGrpErrors = String.Empty
            sOperation = "Determining user name"
            sUser = oUser.Identity.Name
            sOperation = "Determining if user " & sUser & " is in the " & sNTGroupName & " group"

            If oUser.IsInRole(Dns.GetHostName.ToUpper() & "\" & sNTGroupName) Then
                Return True
            End If
        Catch MyException
            sErrors = sOperation & "; " & MyException.Message
        End Try
    End Function

    ''' <summary>
    ''' Same steps as UserIsInCTCliUsersGrp, but the group name comes from GetCTSIPCActorsGroup; the
    ''' role string is again qualified with the upper-cased local host name, so the check targets a
    ''' group on this machine.
    ''' </summary>
    Friend Shared Function UserIsInCTActorsGrp( _
     ByVal oUser As WindowsPrincipal, _
     ByRef sErrors As String) As Boolean

        '
        'Returns true if user is in CTSIPC_Actors group
        'Errors returned in sErrors
        'No exceptions thrown
        '

        Dim sOperation As String = String.Empty
        Dim sNTGroupName As String
        Dim sGrpErrors As String
        Dim sUser As String
        Dim MyException As System.Exception

        Try
            sGrpErrors = String.Empty
            sOperation = "Reading name of CTSIPC_Actors group from registry"
            sNTGroupName = GetCTSIPCActorsGroup(sGrpErrors)
            If sNTGroupName.Length = 0 Then
                Throw New Exception("Unable to read group name from registry; " & sGrpErrors)
            End If

            sGrpErrors = String.Empty
            sOperation = "Determining user name"
            sUser = oUser.Identity.Name
            sOperation = "Determining if user " & sUser & " is in the " & sNTGroupName & " group"

            If oUser.IsInRole(Dns.GetHostName.ToUpper() & "\" & sNTGroupName) Then
                Return True
            End If
        Catch MyException
            sErrors = sOperation & "; " & MyException.Message
        End Try
    End Function
End Class
