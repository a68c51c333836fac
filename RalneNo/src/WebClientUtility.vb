' Lets a local peer push a file to a remote web peer, list a remote directory and fetch a remote
' file, all by HTTP POST to fixed pages under a per-web base URL. Each public operation follows
' the same path: it reads the base URL and credentials from an XML config file, reads the upload
' directory name from a local per-web settings file, and resolves both files from a home directory
' stored in the registry. It then prefixes the caller's path with that upload directory, posts a
' request and parses the XML reply. Errors are returned through a ByRef string that records the
' step in progress rather than being thrown.
Imports System.IO
Imports System.Xml
Imports System.Web.HttpUtility
Imports System.Net
Imports Microsoft.Win32
''' <summary>
''' Keeps no settings between calls, so each operation re-reads the registry and both config files,
''' and edits to those files apply on the next call.
''' </summary>
Friend Class WebClientUtility
    Implements IDisposable

#Region " Local consts "
    ''' <summary>
    ''' Registry sub-key under LocalMachine that GetCTMPHome opens, read-only.
    ''' </summary>
    Private Const CTMPREGKEY As String = "SOFTWARE\Obvezo\MsgPeerForPHP"
    ''' <summary>
    ''' Value name under that sub-key that holds the home directory used to build every config path.
    ''' </summary>
    Public Const CTMPHOMEREGKEY As String = "CTMPPHP_HOME"
    ''' <summary>
    ''' XML config file name, looked up as home\bin\&lt;this name&gt; by GetSettingsFromConfig.
    ''' </summary>
    Private Const MSGPEERCONFIG As String = "MsgPeerService.Config"
    ''' <summary>
    ''' Sub-directory of the home directory that holds the XML config file.
    ''' </summary>
    Private Const BINSUBDIR As String = "bin"
    ' XML structure and field settings
    Private Const XMLWEBSITESTAG As String = "WebSites"
    ''' <summary>
    ''' Child element names matched case-insensitively inside a web's element in the XML config
    ''' file.
    ''' </summary>
    Private Const XMLBASEURLTAG As String = "BaseURL"
    Private Const XMLUSERNAMETAG As String = "Username"
    Private Const XMLPASSWORDTAG As String = "Password"
#End Region

#Region " CTAcceptFile.php settings "
    ''' <summary>
    ''' Fixed byte length of the header that PushFile sends before the file bytes; the receiving
    ''' page relies on the file data starting at this offset.
    ''' </summary>
    Private Const FILEHDRLENGTH As Integer = 255
    Private Const ACCEPTFILEPAGE As String = "CTAcceptFile.php"
    ''' <summary>
    ''' Template whose three empty elements are filled via the XPaths below before the header is
    ''' written out byte by byte.
    ''' </summary>
    Private Const BASEFILEHDRXML As String = "<FileHdr><FileName /><Uname /><Pwd /></FileHdr>"
    Private Const FILEHDRFILENAMEXPATH As String = "//FileHdr/FileName"
    Private Const FILEHDRUNAMEXPATH As String = "//FileHdr/Uname"
    Private Const FILEHDRPWDXPATH As String = "//FileHdr/Pwd"
    ''' <summary>
    ''' Reply XPaths for a push: Ret holds "true" on success, FileName holds the stored name, and
    ''' Errs holds the server's error text.
    ''' </summary>
    Private Const PUSHFILERETVALXPATH As String = "//AccFile/Ret"
    Private Const PUSHFILENEWFILENAMEXPATH As String = "//AccFile/FileName"
    Private Const PUSHFILEERRSXPATH As String = "//AccFile/Errs"
    ''' <summary>
    ''' Setting key searched for, case-insensitively, at the start of a line in the per-web settings
    ''' file.
    ''' </summary>
    Private Const UPLOADDIRSETTINGNAME As String = "uploaddir"
    ''' <summary>
    ''' Used as the upload directory when the settings file has no usable line for it.
    ''' </summary>
    Private Const DEFAULTUPLOADDIRNAME As String = "uploads"
#End Region

#Region " CTListFiles.php settings "
    ''' <summary>
    ''' Public so other code can build the same path, home\&lt;web&gt;\PeerConfig\CTMPConfig.php,
    ''' that GetUploadDirectoryName reads.
    ''' </summary>
    Public Const LOCALPHPCONFIGDIR As String = "PeerConfig"
    Public Const MPCONFIGFILENAME As String = "CTMPConfig.php"
    ' List files page
    Private Const BASELISTFILESXML As String = "<ListFilesHdr><StartDir /><Uname /><Pwd /></ListFilesHdr>"
    ''' <summary>
    ''' The XPaths fill the ListFilesHdr template; the filled XML is URL-encoded and sent as the
    ''' single form field named below.
    ''' </summary>
    Private Const LISTFILESSTARTDIRXPATH As String = "//ListFilesHdr/StartDir"
    Private Const LISTFILESUNAMEXPATH As String = "//ListFilesHdr/Uname"
    Private Const LISTFILESPWDXPATH As String = "//ListFilesHdr/Pwd"
    ''' <summary>
    ''' Form field name, so the POST body reads lfiles=&lt;url-encoded XML&gt;.
    ''' </summary>
    Private Const LISTFILESFORMFIELDNAME As String = "lfiles"
    Private Const LISTFILESPAGE As String = "CTListFiles.php"
    Private Const LISTFILESFILENAMESXPATH As String = "//ListFiles/Files"
    Private Const LISTFILESDIRNAMESXPATH As String = "//ListFiles/Dirs"
    Private Const LISTFILESERRSXPATH As String = "//ListFiles/Errs"
#End Region

#Region " CTGetFile.php settings "
    ' Get file page
    Private Const BASEGETTFILEXML As String = "<GetFileHdr><FilePath /><Uname /><Pwd /></GetFileHdr>"
    Private Const GETFILEFILEPATHXPATH As String = "//GetFileHdr/FilePath"
    Private Const GETFILEUNAMEXPATH As String = "//GetFileHdr/Uname"
    Private Const GETFILEPWDXPATH As String = "//GetFileHdr/Pwd"
    ''' <summary>
    ''' Form field name, so the POST body reads gfile=&lt;url-encoded XML&gt;.
    ''' </summary>
    Private Const GETFILEFORMFIELDNAME As String = "gfile"
    Private Const GETFILEPAGE As String = "CTGetFile.php"
    Private Const GETFILEERRSXPATH As String = "//GetFile/Errs"
#End Region

#Region " Interface methods "
    ''' <summary>
    ''' ServicePointManager is process-wide, so this callback replaces any earlier one and applies
    ''' to every HTTPS request in the application, not just this instance's requests.
    ''' </summary>
    Public Sub New()
        ' Set up the certificate validation used by the web client
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
    End Sub
    ''' <summary>
    ''' Sends a local file to the web's accept page and returns True only when the reply's Ret
    ''' element is "true". On success sRemoteFileName is overwritten with the last path segment of
    ''' the name the server reports. On failure sErrors holds either the server's Errs text or
    ''' "step; exception message". The timeout is passed straight to HttpWebRequest.Timeout, in
    ''' milliseconds.
    ''' </summary>
    Friend Function PushFile(ByVal sWeb As String, ByVal sLocalFilePathAndName As String, _
      ByRef sRemoteFileName As String, ByVal iTimeout As Long, ByRef sErrors As String) _
      As Boolean
        Dim bReturn As Boolean
        Dim oNewStream As Stream = Nothing
        Dim oResponse As HttpWebResponse = Nothing
        Dim oReader As StreamReader = Nothing
        Dim fs As FileStream = Nothing
        Dim sLastAction As String = String.Empty
        Dim msg As String
        Dim msgBytes() As Byte
        Dim sBaseURL As String
        Dim sUserName As String
        Dim sPassword As String
        Dim sUploadDirName As String
        Dim sResult, sRemoteURL As String
        Dim iFileLen, iPostDataLen As Long
        Try
            sUserName = String.Empty
            sPassword = String.Empty
            sBaseURL = String.Empty
            sResult = String.Empty
            msg = String.Empty
            sRemoteURL = String.Empty
            sUploadDirName = String.Empty
            ' Some validation
            sLastAction = "Checking supplied web name"
            ' Null and whitespace-only web names are rejected here, before any file or registry
            ' access.
            If sWeb Is Nothing Then sWeb = String.Empty
            sWeb = sWeb.Trim
            If sWeb.Length = 0 Then
                Throw New System.Exception("Web name cannot be blank")
            End If
            ' A null remote name is treated the same as an empty one, which selects the upload
            ' directory itself below.
            If sRemoteFileName Is Nothing Then
                sRemoteFileName = String.Empty
            Else
                sRemoteFileName = sRemoteFileName.Trim
            End If
            sLastAction = "Reading config settings for web " & sWeb
            If Not GetSettingsFromConfig(sWeb, sBaseURL, sUserName, sPassword, msg) Then
                Throw New System.Exception(msg)
            End If
            sLastAction = "Reading setting for name of peer upload directory"
            sUploadDirName = GetUploadDirectoryName(sWeb, msg)
            If sUploadDirName.Length = 0 Then
                Throw New System.Exception(msg)
            End If
            If sRemoteFileName.Length = 0 Then
                ' No file name parameter supplied; just write the file to the remote peers upload dir
                sRemoteFileName = sUploadDirName
            Else
                ' With an upload dir of "uploads", a name "docs/a.txt" becomes "/docs/a.txt" and
                ' then "uploads/docs/a.txt"; a leading slash is added only when one is missing.
                If Not sRemoteFileName.StartsWith("/") Then
                    sRemoteFileName = "/" & sRemoteFileName
                End If
                sRemoteFileName = sUploadDirName & sRemoteFileName
            End If
            ' Read file
            sLastAction = "Reading file " & sLocalFilePathAndName
            ' Opened read-only with FileMode.Open, so the file must exist. Files of 2 GB or more
            ' fail in Convert.ToInt32.
            fs = New FileStream(sLocalFilePathAndName, FileMode.Open, FileAccess.Read)
            ' Also fixes the length used for the header buffer, the read and the Content-Length,
            ' so all three agree.
            iFileLen = Convert.ToInt32(fs.Length)
            ' Read the file bytes to the end of the file header
            msgBytes = GetFileHeaderBytes(sRemoteFileName, sUserName, sPassword, iFileLen)
            ' Read the rest of the file bytes
            fs.Read(msgBytes, FILEHDRLENGTH, iFileLen)
            fs.Close()
            ' Post data to remote web server
            iPostDataLen = iFileLen + FILEHDRLENGTH
            sLastAction = "Pushing file contents to remote peer"
            ' Post page to web
            If Not sBaseURL.EndsWith("/") Then sBaseURL &= "/"
            sRemoteURL = sBaseURL & ACCEPTFILEPAGE
            Dim oReq As HttpWebRequest = DirectCast(WebRequest.Create(sRemoteURL), HttpWebRequest)
            ' Each request opens its own connection; nothing is reused between operations.
            oReq.KeepAlive = False
            oReq.Timeout = iTimeout
            oReq.Method = "POST"
            ' The body is raw header-plus-file bytes, not URL-encoded form data, so this length
            ' must match the count written below exactly.
            oReq.ContentLength = iPostDataLen
            oReq.ContentType = "application/x-www-form-urlencoded"
            sLastAction = "Getting handle to request stream"
            oNewStream = oReq.GetRequestStream()
            sLastAction = "Posting form data"
            ' Writes only iPostDataLen bytes; the buffer from GetFileHeaderBytes holds one more
            ' element than that, and that final byte is never sent.
            oNewStream.Write(msgBytes, 0, iPostDataLen)
            oNewStream.Close()
            ' Read response from remote web site
            sLastAction = "Reading remote peer response from push of file"
            oResponse = DirectCast(oReq.GetResponse(), HttpWebResponse)
            oReader = New StreamReader(oResponse.GetResponseStream)
            sResult = oReader.ReadToEnd()
            oReader.Close()
            oResponse.Close()
            ' An empty or whitespace-only reply leaves bReturn False and sErrors untouched, so the
            ' caller sees failure with no error text.
            If Not sResult Is Nothing Then
                sResult = sResult.Trim
                If sResult.Length > 0 Then
                    ' Parse through XML response to look for values we need
                    Dim oXMLDoc As New XmlDocument
                    oXMLDoc.LoadXml(sResult)
                    ' A reply missing Ret, FileName or Errs makes SelectSingleNode return Nothing,
                    ' and the resulting exception is reported through the Catch block below.
                    If oXMLDoc.SelectSingleNode(PUSHFILERETVALXPATH).InnerText.ToLower = "true" Then
                        sRemoteFileName = oXMLDoc.SelectSingleNode(PUSHFILENEWFILENAMEXPATH).InnerText
                        ' Strip out possible path name
                        Dim sWork() As String = sRemoteFileName.Split("/"c)
                        ' Keeps the part after the last "/", e.g. "uploads/docs/a2.txt" gives
                        ' "a2.txt"; a name with no slash is kept whole.
                        If sWork.Length > 0 Then
                            sRemoteFileName = sWork(sWork.Length - 1)
                        End If
                        bReturn = True
                    Else
                        sErrors = oXMLDoc.SelectSingleNode(PUSHFILEERRSXPATH).InnerText
                    End If
                End If
            End If

        Catch ex As System.Exception
            ' Every failure path ends here, so sErrors always names the last step reached, e.g.
            ' "Reading file C:\x.txt; Could not find file ...".
            sErrors = sLastAction & "; " & ex.Message
            If Not fs Is Nothing Then fs.Close()
            If Not oNewStream Is Nothing Then
                Try
                    oNewStream.Close()
                Catch ex2 As System.Exception
                End Try
            End If
            If Not oReader Is Nothing Then
                Try
                    oReader.Close()
                Catch ex2 As System.Exception
                End Try
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch ex2 As System.Exception
                End Try
            End If
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Posts a list request for a directory under the web's upload directory and appends the
    ''' trimmed names it returns to oFilesAL and oDirsAL. It returns True whenever the request and
    ''' parse complete, even when the server put text in Errs, so callers must also check sErrors.
    ''' The lists are created if Nothing and are not cleared, so entries add to any the caller
    ''' passed in.
    ''' </summary>
    Friend Function GetRemoteFileList(ByVal sWeb As String, ByVal sStartDir As String, _
      ByVal iTimeout As Long, ByRef oFilesAL As ArrayList, ByRef oDirsAL As ArrayList, _
      ByRef sErrors As String) As Boolean
        Dim bReturn As Boolean
        Dim oNewStream As Stream = Nothing
        Dim oResponse As HttpWebResponse = Nothing
        Dim oReader As StreamReader = Nothing
        Dim sLastAction As String = String.Empty
        Try
            Dim msgBytes() As Byte
            Dim sMsg As String = String.Empty
            Dim sBaseURL As String = String.Empty
            Dim sUserName As String = String.Empty
            Dim sPassword As String = String.Empty
            Dim sResult As String = String.Empty
            Dim sRemoteURL As String = String.Empty
            Dim sUploadDirName As String = String.Empty
            Dim sLFilesXML As String = String.Empty
            Dim oXMLDoc As XmlDocument
            ' Some validation
            sLastAction = "Checking supplied web name"
            If sWeb Is Nothing Then sWeb = String.Empty
            sWeb = sWeb.Trim
            If sWeb.Length = 0 Then
                Throw New System.Exception("Web name cannot be blank")
            End If
            If sStartDir Is Nothing Then
                sStartDir = String.Empty
            Else
                sStartDir = sStartDir.Trim
            End If
            ' Lists are created only when Nothing, so the caller always gets back non-null lists,
            ' even when the reply is empty.
            If oFilesAL Is Nothing Then oFilesAL = New ArrayList
            If oDirsAL Is Nothing Then oDirsAL = New ArrayList
            sLastAction = "Reading config settings for web " & sWeb
            If Not GetSettingsFromConfig(sWeb, sBaseURL, sUserName, sPassword, sMsg) Then
                Throw New System.Exception(sMsg)
            End If
            sLastAction = "Reading setting for name of peer upload directory"
            sUploadDirName = GetUploadDirectoryName(sWeb, sMsg)
            If sUploadDirName.Length = 0 Then
                Throw New System.Exception(sMsg)
            End If
            ' An empty start directory lists the upload directory itself; otherwise "sub" becomes
            ' "uploads/sub" with an upload dir of "uploads".
            If sStartDir.Length = 0 Then
                ' No start directory supplied; just list the remote peers upload dir
                sStartDir = sUploadDirName
            Else
                If Not sStartDir.StartsWith("/") Then
                    sStartDir = "/" & sStartDir
                End If
                sStartDir = sUploadDirName & sStartDir
            End If
            sLastAction = "Preparing web request"
            oXMLDoc = New XmlDocument
            oXMLDoc.LoadXml(BASELISTFILESXML)
            oXMLDoc.SelectSingleNode(LISTFILESSTARTDIRXPATH).InnerText = sStartDir
            oXMLDoc.SelectSingleNode(LISTFILESUNAMEXPATH).InnerText = sUserName
            oXMLDoc.SelectSingleNode(LISTFILESPWDXPATH).InnerText = sPassword
            ' InnerXml is URL-encoded so that characters such as &, = and + in the escaped
            ' credentials survive form decoding on the server.
            sLFilesXML = LISTFILESFORMFIELDNAME & "=" & UrlEncode(oXMLDoc.InnerXml)
            ' Post page to web
            If Not sBaseURL.EndsWith("/") Then sBaseURL &= "/"
            sRemoteURL = sBaseURL & LISTFILESPAGE
            sLastAction = "Converting POST data to bytes"
            ' Content-Length must be the byte count, not the character count; after URL encoding
            ' these are equal for this text, but converting first keeps them in step.
            msgBytes = System.Text.Encoding.UTF8.GetBytes(sLFilesXML)
            sLastAction = "Instantiating HttpWebRequest"
            Dim oReq As HttpWebRequest = DirectCast(WebRequest.Create(sRemoteURL), HttpWebRequest)
            oReq.KeepAlive = False
            oReq.Timeout = iTimeout
            oReq.Method = "POST"
            oReq.ContentLength = msgBytes.Length
            oReq.ContentType = "application/x-www-form-urlencoded"
            sLastAction = "Getting handle to request stream"
            oNewStream = oReq.GetRequestStream()
            sLastAction = "Posting form data"
            oNewStream.Write(msgBytes, 0, msgBytes.Length)
            oNewStream.Close()
            ' Read response from remote web site
            sLastAction = "Reading web method response"
            oResponse = DirectCast(oReq.GetResponse(), HttpWebResponse)
            oReader = New StreamReader(oResponse.GetResponseStream)
            sResult = oReader.ReadToEnd()
            oReader.Close()
            oResponse.Close()
            If Not sResult Is Nothing Then
                sResult = sResult.Trim
                If sResult.Length > 0 Then
                    ' Parse through XML response to look for values we need
                    oXMLDoc = New XmlDocument
                    oXMLDoc.LoadXml(sResult)
                    Dim iFilesXCount As Integer
                    Dim oFiles As XmlNode
                    Dim xFile As XmlNode
                    Dim oFileNodes As XmlNodeList
                    Dim oDirs As XmlNode
                    oFiles = oXMLDoc.SelectSingleNode(LISTFILESFILENAMESXPATH)
                    ' A missing Files or Dirs node is allowed and simply adds nothing to that
                    ' list.
                    If Not oFiles Is Nothing Then
                        ' Iterate through files if there are any
                        If oFiles.HasChildNodes Then
                            oFileNodes = oFiles.ChildNodes
                            For iFilesXCount = 0 To oFileNodes.Count - 1
                                xFile = oFileNodes(iFilesXCount)
                                ' Only element children are taken, so whitespace or comment nodes
                                ' between entries are skipped.
                                If xFile.NodeType = XmlNodeType.Element Then
                                    oFilesAL.Add(xFile.InnerText.Trim)
                                End If
                            Next iFilesXCount
                        End If
                    End If
                    oDirs = oXMLDoc.SelectSingleNode(LISTFILESDIRNAMESXPATH)
                    If Not oDirs Is Nothing Then
                        ' Iterate through directories if there are any
                        If oDirs.HasChildNodes Then
                            oFileNodes = oDirs.ChildNodes
                            For iFilesXCount = 0 To oFileNodes.Count - 1
                                xFile = oFileNodes(iFilesXCount)
                                If xFile.NodeType = XmlNodeType.Element Then
                                    oDirsAL.Add(xFile.InnerText.Trim)
                                End If
                            Next iFilesXCount
                        End If
                    End If
                    ' Unlike Files and Dirs, the Errs node must be present; without it
                    ' SelectSingleNode returns Nothing and the call ends in the Catch block with a
                    ' False result.
                    sErrors = oXMLDoc.SelectSingleNode(LISTFILESERRSXPATH).InnerText
                End If
            End If
            ' Reached with an empty reply too, which returns True with no entries added.
            bReturn = True
        Catch ex As System.Exception
            ' Lists keep whatever was appended before the failure, so a False result can come with
            ' partly filled lists.
            sErrors = sLastAction & "; " & ex.Message
            If Not oNewStream Is Nothing Then
                Try
                    oNewStream.Close()
                Catch ex2 As System.Exception
                End Try
            End If
            If Not oReader Is Nothing Then
                Try
                    oReader.Close()
                Catch ex2 As System.Exception
                End Try
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch ex2 As System.Exception
                End Try
            End If
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Fetches a file from under the web's upload directory into bFileBytes. The reply body is
    ''' either the file itself or an XML error document. The body is kept as bytes, then tried as
    ''' XML, and it counts as an error only if it parses and has a GetFile/Errs node. Returns True
    ''' with the bytes set for a file, or False with sErrors set for an error reply or an exception;
    ''' bFileBytes is left unchanged when False.
    ''' </summary>
    Friend Function GetRemoteFileBytes(ByVal sWeb As String, ByVal sPathAndFile As String, _
      ByVal iTimeout As Long, ByRef bFileBytes() As Byte, ByRef sErrors As String) _
      As Boolean

        Dim bReturn As Boolean
        Dim oMemStream As MemoryStream = Nothing
        Dim oNewStream As Stream = Nothing
        Dim oResponse As HttpWebResponse = Nothing
        Dim oReader As StreamReader = Nothing
        Dim sLastAction As String = String.Empty
        Dim bXMLDataBytes() As Byte
        Dim bXMLDocReceived As Boolean
        Try
            Dim bytes() As Byte
            Dim iBytesRead As Integer
            Dim iByteCount As Long
            Dim msgBytes() As Byte
            Dim oReq As HttpWebRequest
            Dim oRespStream As Stream
            Dim oXMLDoc As XmlDocument
            Dim sMsg As String = String.Empty
            Dim sBaseURL As String = String.Empty
            Dim sUserName As String = String.Empty
            Dim sPassword As String = String.Empty
            Dim sRemoteURL As String = String.Empty
            Dim sUploadDirName As String = String.Empty
            Dim sGetFileXML As String = String.Empty
            Dim sResult As String = String.Empty
            ' Some validation
            sLastAction = "Checking supplied web name"
            If sWeb Is Nothing Then sWeb = String.Empty
            sWeb = sWeb.Trim
            If sWeb.Length = 0 Then
                Throw New System.Exception("Web name cannot be blank")
            End If
            If sPathAndFile Is Nothing Then
                sPathAndFile = String.Empty
            Else
                sPathAndFile = sPathAndFile.Trim
            End If
            ' Unlike the other operations, an empty path is rejected rather than defaulting to the
            ' upload directory.
            If sPathAndFile.Length = 0 Then
                Throw New System.Exception("File name cannot be blank")
            End If
            sLastAction = "Reading config settings for web " & sWeb
            If Not GetSettingsFromConfig(sWeb, sBaseURL, sUserName, sPassword, sMsg) Then
                Throw New System.Exception(sMsg)
            End If
            sLastAction = "Reading setting for name of peer upload directory"
            sUploadDirName = GetUploadDirectoryName(sWeb, sMsg)
            If sUploadDirName.Length = 0 Then
                Throw New System.Exception(sMsg)
            End If

            ' Expect a full path and file name from the client php page and add the remote peer
            ' upload dir path to it
            If Not sPathAndFile.StartsWith("/") Then
                sPathAndFile = "/" & sPathAndFile
            End If
            ' With an upload dir of "uploads", "docs/a.pdf" becomes "uploads/docs/a.pdf".
            sPathAndFile = sUploadDirName & sPathAndFile

            sLastAction = "Preparing web request"
            oXMLDoc = New XmlDocument
            oXMLDoc.LoadXml(BASEGETTFILEXML)
            oXMLDoc.SelectSingleNode(GETFILEFILEPATHXPATH).InnerText = sPathAndFile
            oXMLDoc.SelectSingleNode(GETFILEUNAMEXPATH).InnerText = sUserName
            oXMLDoc.SelectSingleNode(GETFILEPWDXPATH).InnerText = sPassword
            ' Same request shape as GetRemoteFileList, using the GetFileHdr template and the gfile
            ' field.
            sGetFileXML = GETFILEFORMFIELDNAME & "=" & UrlEncode(oXMLDoc.InnerXml)

            ' Post page to web
            If Not sBaseURL.EndsWith("/") Then sBaseURL &= "/"
            sRemoteURL = sBaseURL & GETFILEPAGE
            sLastAction = "Converting POST data to bytes"
            msgBytes = System.Text.Encoding.UTF8.GetBytes(sGetFileXML)
            sLastAction = "Instantiating HttpWebRequest"
            oReq = DirectCast(WebRequest.Create(sRemoteURL), HttpWebRequest)
            oReq.KeepAlive = False
            oReq.Timeout = iTimeout
            oReq.Method = "POST"
            oReq.ContentLength = msgBytes.Length
            oReq.ContentType = "application/x-www-form-urlencoded"
            sLastAction = "Getting handle to request stream"
            oNewStream = oReq.GetRequestStream()
            sLastAction = "Posting form data"
            oNewStream.Write(msgBytes, 0, msgBytes.Length)
            oNewStream.Close()
            ' Read response from remote web site
            sLastAction = "Reading web method response"
            oResponse = DirectCast(oReq.GetResponse(), HttpWebResponse)
            ' Read response into memory stream so that we can later verify if this contains
            ' a valid XML doc
            bytes = New Byte(256) {}
            ' The body is copied into memory rather than read through a StreamReader, so binary
            ' file content is kept byte for byte before any text decoding is attempted.
            oMemStream = New MemoryStream
            oRespStream = oResponse.GetResponseStream()
            ' Reads in 257-byte chunks (New Byte(256) has upper bound 256) until Read returns 0 at
            ' the end of the body.
            iBytesRead = oRespStream.Read(bytes, 0, bytes.Length)
            While iBytesRead > 0
                oMemStream.Write(bytes, 0, iBytesRead)
                iBytesRead = oRespStream.Read(bytes, 0, bytes.Length)
            End While
            oRespStream.Close() : oRespStream.Dispose()
            oResponse.Close()
            ' Pick up file length and convert mem stream to byte array
            oMemStream.Seek(0, SeekOrigin.Begin)
            iByteCount = oMemStream.Length
            oMemStream.Seek(0, SeekOrigin.Begin)
            ' Sized to the exact body length, e.g. 1000 bytes gives upper bound 999; an empty body
            ' gives a zero-length array.
            ReDim bXMLDataBytes(CInt(iByteCount) - 1)
            oMemStream.Read(bXMLDataBytes, 0, iByteCount)
            ' Move back to beginning of stream so we can copy the response into a stream reader
            ' to test for an XML doc
            oMemStream.Seek(0, SeekOrigin.Begin)
            ' Parse failure is the expected outcome for a binary or non-XML file, so the inner
            ' Catch swallows it and the bytes are treated as file content.
            Try
                oReader = New StreamReader(oMemStream)
                sResult = oReader.ReadToEnd
                sResult = sResult.Trim
                oReader.Close() : oReader.Dispose()
                ' Feed memory stream to an XmlDoc so that we can find out if it contains
                ' any errors
                Dim oXmlDoc2 As New XmlDocument
                oXmlDoc2.LoadXml(sResult)
                ' If the body parses as XML but has no GetFile/Errs node, this throws into the
                ' inner Catch, so such an XML file is still returned as file bytes.
                sErrors = oXmlDoc2.SelectSingleNode(GETFILEERRSXPATH).InnerText
                bXMLDocReceived = True
            Catch ex As Exception
                ' If we get here, memory stream contains file bytes rather than XML data
            End Try
            ' Feed whatever we've found back to client manager
            If Not bXMLDocReceived Then
                ' The bytes are a copy taken before the reader consumed the stream; closing the
                ' reader and the memory stream afterwards does not affect them.
                bFileBytes = bXMLDataBytes
            End If
            oMemStream.Close()
            oMemStream.Dispose()
            ' An error reply returns False.
            bReturn = Not bXMLDocReceived
        Catch ex As System.Exception
            ' Reached only through an outer exception, so the message names the step, e.g.
            ' "Posting form data; ..."; a server-side error reply is reported above instead.
            sErrors = sLastAction & "; " & ex.Message
            If Not oNewStream Is Nothing Then
                Try
                    oNewStream.Close()
                Catch ex2 As Exception
                End Try
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch ex2 As Exception
                End Try
            End If
            If Not oMemStream Is Nothing Then
                Try
                    oMemStream.Close()
                    oMemStream.Dispose()
                Catch ex2 As Exception
                End Try
            End If
            If Not oReader Is Nothing Then
                Try
                    oReader.Close()
                    oReader.Dispose()
                Catch ex2 As Exception
                End Try
            End If
        End Try
        Return bReturn
    End Function
#End Region

#Region " Local methods "
    ''' <summary>
    ''' Builds one buffer with the filled FileHdr XML written as single-byte characters into the
    ''' first FILEHDRLENGTH positions, padded with spaces. The file bytes are read into the
    ''' remaining positions by PushFile. The array is declared with upper bound iFileLength +
    ''' FILEHDRLENGTH, so for a 1000-byte file it has 1256 elements.
    ''' </summary>
    Private Function GetFileHeaderBytes(ByVal sFileName As String, ByVal sUserName As String, _
      ByVal sPassword As String, ByVal iFileLength As Integer) As Byte()
        If sFileName Is Nothing Then sFileName = String.Empty
        Dim bReturn() As Byte
        Dim bSpace As Byte
        Dim cHdrChars() As Char
        Dim iCount As Integer
        Dim oXMLDoc As New XmlDocument
        ' Values set through InnerText are XML-escaped by XmlDocument, so names or passwords
        ' containing < or & cannot break the header structure.
        oXMLDoc.LoadXml(BASEFILEHDRXML)
        oXMLDoc.SelectSingleNode(FILEHDRFILENAMEXPATH).InnerText = sFileName
        oXMLDoc.SelectSingleNode(FILEHDRUNAMEXPATH).InnerText = sUserName
        oXMLDoc.SelectSingleNode(FILEHDRPWDXPATH).InnerText = sPassword
        ' Room for the fixed-length header followed by the file bytes
        bReturn = New Byte(iFileLength + FILEHDRLENGTH) {}
        ' InnerXml serialises the filled template without an XML declaration, so the header starts
        ' directly with <FileHdr>.
        cHdrChars = oXMLDoc.InnerXml.ToCharArray
        Dim sSpace As String = " "
        bSpace = Convert.ToByte(sSpace.ToCharArray()(0))
        ' Copy the header XML and pad the rest of the header with spaces
        While iCount < FILEHDRLENGTH
            ' Only the first FILEHDRLENGTH characters are copied; a header XML longer than that is
            ' cut at 255 bytes with no error.
            If iCount < cHdrChars.Length Then
                ' Each character becomes one byte. Convert.ToByte throws for characters above
                ' U+00FF, and PushFile reports that through sErrors. Escaped values such as &amp;
                ' count toward the fixed length.
                bReturn(iCount) = Convert.ToByte(cHdrChars(iCount))
            Else
                bReturn(iCount) = bSpace
            End If
            iCount += 1
        End While
        Return bReturn
    End Function
    ''' <summary>
    ''' Returns the text after the last backslash: "C:\dir\a.txt" gives "a.txt", "a.txt" stays
    ''' "a.txt", a trailing backslash gives "", and null or empty gives "".
    ''' </summary>
    Private Function ParseFileNameFromPath(ByVal sPath As String) As String
        Dim sReturn As String = String.Empty
        Dim iPos As Integer
        If sPath Is Nothing Then sPath = String.Empty
        If sPath.Length > 0 Then
            iPos = sPath.LastIndexOf("\")
            If iPos = -1 Then
                sReturn = sPath
            Else
                iPos += 1
                ' iPos is moved past the backslash so the backslash itself is excluded from the
                ' result.
                sReturn = sPath.Substring(iPos, sPath.Length - iPos)
            End If
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Returns the registry home directory, or "" with sErrors set. The error case covers a missing
    ''' key, a missing value and an empty value. Shared, so it can be called without an instance.
    ''' </summary>
    Friend Shared Function GetCTMPHome(ByRef sErrors As String) As String
        Dim sReturn As String = String.Empty
        Dim sLastAction As String = String.Empty
        Try
            sLastAction = "Opening registry SOFTWARE\Obvezo\MsgPeerForPHP sub-key"
            Dim oRegKey As RegistryKey
            Dim sSubKeyValue As String = String.Empty
            ' Read subkey from LOCAL_MACHINE
            oRegKey = Registry.LocalMachine.OpenSubKey(CTMPREGKEY, False)
            If Not oRegKey Is Nothing Then
                sLastAction = "Reading SOFTWARE\Obvezo\MsgPeerForPHP\CTMPPHP_HOME value from registry"
                ' A missing value makes GetValue return Nothing, and calling ToString on it
                ' throws, so that case lands in the Catch with the value's step text.
                sSubKeyValue = oRegKey.GetValue(CTMPHOMEREGKEY).ToString
                sReturn = sSubKeyValue
                oRegKey.Close()
            End If

        Catch ex As System.Exception
            ' No separator is inserted, so the message is the step text followed directly by the
            ' exception text.
            sErrors = sLastAction & ex.Message
        End Try
        If sReturn Is Nothing Then sReturn = String.Empty
        If sErrors Is Nothing Then sErrors = String.Empty
        ' Covers the case where the key exists with an empty value, or does not exist at all, and
        ' no exception occurred.
        If sReturn.Length = 0 And sErrors.Length = 0 Then
            sErrors = "No value returned when reading SOFTWARE\Obvezo\MsgPeerForPHP\CTMPPHP_HOME value from registry"
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Loads home\bin\MsgPeerService.Config and copies the BaseURL, Username and Password of the
    ''' first child of the first WebSites element whose name matches sWeb case-insensitively. It
    ''' returns True whenever the file loads and has a WebSites element. The ByRef outputs are only
    ''' assigned for elements found, so callers pre-set them to "".
    ''' </summary>
    Private Function GetSettingsFromConfig(ByVal sWeb As String, ByRef sBaseURL As String, _
      ByRef sUserName As String, ByRef sPassword As String, ByRef sErrors As String) _
      As Boolean
        Dim bReturn As Boolean
        Dim sLastAction As String = String.Empty
        Try
            Dim oWebSitesNode, oThisSiteNode As XmlNode
            Dim iSScount, iSSRecCount As Integer
            Dim sHomeErrors As String = String.Empty
            Dim sWorkDir As String = String.Empty
            Dim sConfigFileName As String = String.Empty
            Dim oXMLDoc As New XmlDocument
            Dim oWebSitesNodes As XmlNodeList
            Dim oThisSiteNodeList As XmlNodeList
            Dim oThisSiteRecordNodes As XmlNodeList
            Dim oSSRecordNode As XmlNode
            sLastAction = "Reading registry for base settings"
            ' Registry errors are discarded here; a missing home shows up as a failure to load the
            ' config file path built from it.
            sWorkDir = GetCTMPHome(sHomeErrors)
            sHomeErrors = String.Empty
            sLastAction = "Determining service directory name"
            sWorkDir = sWorkDir.Trim
            If Not sWorkDir.EndsWith("\") Then sWorkDir = sWorkDir & "\"
            ' e.g. a home of "C:\Peer" gives "C:\Peer\bin\MsgPeerService.Config"; the backslash
            ' check above keeps a single separator.
            sConfigFileName = sWorkDir & BINSUBDIR & "\" & MSGPEERCONFIG
            sLastAction = "Loading XML from " & sConfigFileName
            ' Peer xml config file settings
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFileName)
            sLastAction = "Finding WebSites node in XML doc"
            ' Searches the whole document, so WebSites may be nested anywhere; only the first one
            ' found is used.
            oWebSitesNodes = oXMLDoc.GetElementsByTagName(XMLWEBSITESTAG)
            ' Validate return results
            If oWebSitesNodes.Count = 0 Then
                Throw New System.Exception("XML doc not in the expected format")
            End If
            sLastAction = "Loading nodes from XML file"
            oWebSitesNode = oWebSitesNodes(0)
            oThisSiteNodeList = oWebSitesNode.ChildNodes
            ' Go through each section of settings for this web site
            For iSScount = 0 To oThisSiteNodeList.Count - 1
                oThisSiteNode = oThisSiteNodeList(iSScount)
                ' Web names are matched against element names, so "MyWeb", "myweb" and "MYWEB" all
                ' select <MyWeb>.
                If oThisSiteNode.NodeType = XmlNodeType.Element AndAlso _
                  oThisSiteNode.Name.ToUpper = sWeb.ToUpper Then
                    ' Found right section; read settings into output variables
                    oThisSiteRecordNodes = oThisSiteNode.ChildNodes
                    ' Read File section XML
                    For iSSRecCount = 0 To oThisSiteRecordNodes.Count - 1
                        oSSRecordNode = oThisSiteRecordNodes(iSSRecCount)
                        If oSSRecordNode.NodeType = XmlNodeType.Element Then
                            ' Within the matched section, a repeated setting element overwrites
                            ' the earlier one, so the last occurrence wins.
                            If oSSRecordNode.Name.ToUpper = XMLBASEURLTAG.ToUpper Then
                                sBaseURL = oSSRecordNode.InnerText.Trim
                            ElseIf oSSRecordNode.Name.ToUpper = XMLUSERNAMETAG.ToUpper Then
                                sUserName = oSSRecordNode.InnerText.Trim
                            ElseIf oSSRecordNode.Name.ToUpper = XMLPASSWORDTAG.ToUpper Then
                                sPassword = oSSRecordNode.InnerText.Trim
                            End If
                        End If
                    Next iSSRecCount
                    ' Stops at the first matching web element; later elements with the same name
                    ' are ignored.
                    Exit For
                End If
            Next iSScount
            bReturn = True
        Catch ex As System.Exception
            sErrors = "Error loading config settings; " & sLastAction & "; " & ex.Message
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Returns the upload directory name from the first line of
    ''' home\&lt;web&gt;\PeerConfig\CTMPConfig.php that starts with "uploaddir". Given the line
    ''' "uploaddir = files" it returns "files". If no such line exists, or the line does not split
    ''' into exactly two parts, it returns "uploads". Callers treat an empty result as failure and
    ''' throw sErrors.
    ''' </summary>
    Private Function GetUploadDirectoryName(ByVal sWeb As String, ByRef sErrors As String) As String
        Dim bReaderOpen, bReaderDisposePending As Boolean
        Dim oStrReader As StreamReader = Nothing
        Dim sLastAction As String = String.Empty
        ' Starts at the default so a file without the setting still yields a usable directory.
        Dim sReturn As String = DEFAULTUPLOADDIRNAME
        Try
            Dim sHomeErrors As String = String.Empty
            Dim sWorkDir As String = String.Empty
            Dim sConfigFileName As String = String.Empty
            Dim sDataLine As String = String.Empty
            Dim sLines() As String
            sLastAction = "Reading registry for base settings"
            sWorkDir = GetCTMPHome(sHomeErrors)
            sHomeErrors = String.Empty
            sLastAction = "Determining service directory name"
            sWorkDir = sWorkDir.Trim
            If Not sWorkDir.EndsWith("\") Then sWorkDir = sWorkDir & "\"
            ' sWeb comes from the caller and becomes a path segment, so values such as "..\x"
            ' could point outside the home directory; the next check guards this.
            sConfigFileName = sWorkDir & sWeb & "\" & LOCALPHPCONFIGDIR & "\" & MPCONFIGFILENAME
            ' Both paths are made absolute first, so "C:\Peer\..\x\PeerConfig\CTMPConfig.php"
            ' resolves to "C:\x\..." and is rejected when home is "C:\Peer\".
            If Not IsPathUnderDirectory(sConfigFileName, sWorkDir) Then
                Throw New System.Exception("Web name " & sWeb & " does not resolve to a directory under " & sWorkDir)
            End If
            sLastAction = "Reading base config settings from " & sConfigFileName
            oStrReader = New StreamReader(sConfigFileName)
            bReaderOpen = True : bReaderDisposePending = True
            Do Until oStrReader.EndOfStream
                sDataLine = oStrReader.ReadLine
                sDataLine = sDataLine.Trim
                ' Matching is on the trimmed line's start, case-insensitively, so
                ' "UploadDir=files" also matches, and so does any longer key starting with
                ' "uploaddir".
                If sDataLine.ToUpper.StartsWith(UPLOADDIRSETTINGNAME.ToUpper) Then
                    sLines = sDataLine.Split("="c)
                    ' A value containing "=" splits into more than two parts, so "uploaddir=a=b"
                    ' stops the search and keeps the default.
                    If sLines.Length <> 2 Then
                        ' Invalid content in file
                        Exit Do
                    Else
                        sReturn = sLines(1).Trim
                        Exit Do
                    End If
                End If
            Loop
            oStrReader.Close() : bReaderOpen = False
            oStrReader.Dispose() : bReaderDisposePending = False
            ' Only an explicit empty value such as "uploaddir=" gives an empty result and this
            ' message.
            If sReturn.Length = 0 Then
                sErrors = "No upload directory name setting appears to exist in the peer config file"
            End If
        Catch ex As System.Exception
            sErrors = "Error reading name of remote peer upload directory; " & _
              sLastAction & "; " & ex.Message
            Try
                If bReaderOpen Then
                    oStrReader.Close()
                End If
                If bReaderDisposePending Then
                    oStrReader.Dispose()
                End If
            Catch ex2 As System.Exception
            End Try
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns True only when sPath, made absolute, lies inside sBaseDir. The comparison ignores
    ''' case to match Windows path rules.
    ''' </summary>
    Private Function IsPathUnderDirectory(ByVal sPath As String, ByVal sBaseDir As String) As Boolean
        Dim sFullBase As String = Path.GetFullPath(sBaseDir)
        ' A trailing separator stops a sibling such as "C:\PeerX\f" matching a base of "C:\Peer",
        ' since the base becomes "C:\Peer\".
        If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then
            sFullBase &= Path.DirectorySeparatorChar
        End If
        Dim sFullPath As String = Path.GetFullPath(sPath)
        Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

#Region " CheckCertificate options "
    ''' <summary>
    ''' Installed as the process-wide callback in New; the sender, certificate and chain arguments
    ''' are not inspected.
    ''' </summary>
    Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when the framework reported no name, chain or
        ' availability errors; any policy error fails the HTTPS request.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call so that later calls skip the disposing branch.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch is empty, so Dispose only records that it ran; the class holds no
        ' resources beyond locals closed inside each method.
        If Not Me.disposedValue Then
            If disposing Then

            End If
        End If
        ' Set on every call, including repeats, which leaves the flag True.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime no finalizer call is needed once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
