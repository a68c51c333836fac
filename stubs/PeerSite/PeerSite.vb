' Stand-in for the peer web site's PHP pages, the product's other half, which is not part of this
' repository. It serves, on http://127.0.0.1:<port>/ with HttpListener, the pages that the service,
' the console and RalneNo post to, and keeps its files in one folder:
'   requests\      pending requests, one file each, put there by the user (the file name is the
'                  request's token, the text a <Req> document)
'   responses\     the responses posted back, stored as <ReqID>.xml
'   CTMPConfig.php and any other installed file, and the uploaded files, in the folder itself.
' Every page but CTInstall.php checks the caller's user name and password against the username
' and password lines of the installed CTMPConfig.php.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml

Public Class PeerSite
    Private Const FILEHDRLENGTH As Integer = 255
    Private moListener As HttpListener
    Private msRoot As String
    Private msRequestsDir As String
    Private msResponsesDir As String

    Public Sub New(ByVal iPort As Integer, ByVal sFolder As String)
        msRoot = Path.GetFullPath(sFolder).TrimEnd("/"c) & "/"
        msRequestsDir = Path.Combine(msRoot, "requests")
        msResponsesDir = Path.Combine(msRoot, "responses")
        Directory.CreateDirectory(msRequestsDir)
        Directory.CreateDirectory(msResponsesDir)
        moListener = New HttpListener
        moListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
    End Sub

    Public Sub Start()
        moListener.Start()
        Dim oThread As New Threading.Thread(AddressOf Serve)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    ''' <summary>
    ''' Answers one call at a time, so the pages never work on the same files together.
    ''' </summary>
    Private Sub Serve()
        Do While moListener.IsListening
            Try
                Dim oContext As HttpListenerContext = moListener.GetContext()
                Dim oBody As New MemoryStream
                oContext.Request.InputStream.CopyTo(oBody)
                Dim sPage As String = oContext.Request.Url.AbsolutePath
                Dim abReply() As Byte = Answer(sPage.Substring(sPage.LastIndexOf("/"c) + 1).ToLower, oBody.ToArray)
                If abReply Is Nothing Then
                    oContext.Response.StatusCode = 404
                Else
                    oContext.Response.OutputStream.Write(abReply, 0, abReply.Length)
                End If
                oContext.Response.Close()
            Catch ex As Exception
                Console.WriteLine("PeerSite: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The page's reply, with a failure's message in its Errs element; Nothing for an unknown page.
    ''' </summary>
    Private Function Answer(ByVal sPage As String, ByVal abBody() As Byte) As Byte()
        Dim oOut As New XmlDocument
        Try
            Select Case sPage
                Case "ctretrieverequests.php"
                    oOut.LoadXml("<ReqRet><AckAcks /><NewRequests /><Errs /></ReqRet>")
                    RetrieveRequests(FormField(abBody, "acks"), oOut)
                Case "ctacceptresponse.php"
                    oOut.LoadXml("<AcRespRet><Ret>false</Ret><Errs /></AcRespRet>")
                    AcceptResponse(FormField(abBody, "resp"), oOut)
                Case "ctpurgefiles.php"
                    oOut.LoadXml("<PurgeRet><Ret>false</Ret><Errs /></PurgeRet>")
                    PurgeFiles(FormField(abBody, "purge"), oOut)
                Case "ctinstall.php"
                    oOut.LoadXml("<RetStruct><Ret>false</Ret><Errs /></RetStruct>")
                    Install(abBody, oOut)
                Case "ctacceptfile.php"
                    oOut.LoadXml("<AccFile><Ret>false</Ret><FileName /><Errs /></AccFile>")
                    AcceptFile(abBody, oOut)
                Case "ctlistfiles.php"
                    oOut.LoadXml("<ListFiles><Files /><Dirs /><Errs /></ListFiles>")
                    ListFiles(FormField(abBody, "lfiles"), oOut)
                Case "ctgetfile.php"
                    oOut.LoadXml("<GetFile><Errs /></GetFile>")
                    Return GetFile(FormField(abBody, "gfile"))
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            oOut.DocumentElement("Errs").InnerText = ex.Message
        End Try
        Return Encoding.UTF8.GetBytes(oOut.OuterXml)
    End Function

    Private Sub RetrieveRequests(ByVal oIn As XmlDocument, ByVal oOut As XmlDocument)
        CheckLogin(oIn, "//AckMsg/AuthHdr/")
        Dim sAcked As New List(Of String)
        For Each sToken As String In oIn.SelectSingleNode("//AckMsg/Acks").InnerText.Split("|"c)
            ' A token is listed as its request file spells it, so that a service on a
            ' case-sensitive file system finds its acknowledgement file.
            If sToken.Length > 0 Then
                For Each sFile As String In Directory.GetFiles(msRequestsDir)
                    If Path.GetFileNameWithoutExtension(sFile).ToUpper = sToken.ToUpper Then
                        sToken = Path.GetFileNameWithoutExtension(sFile)
                        File.Delete(sFile)
                    End If
                Next
                sAcked.Add(sToken)
            End If
        Next
        oOut.SelectSingleNode("//ReqRet/AckAcks").InnerText = String.Join("|", sAcked)
        For Each sFile As String In Directory.GetFiles(msRequestsDir)
            Dim oNewReq As XmlNode = oOut.SelectSingleNode("//ReqRet/NewRequests").AppendChild(oOut.CreateElement("NewReq"))
            oNewReq.AppendChild(oOut.CreateElement("FName")).InnerText = Path.GetFileName(sFile)
            oNewReq.AppendChild(oOut.CreateElement("Content")).InnerText = File.ReadAllText(sFile)
        Next
    End Sub

    Private Sub AcceptResponse(ByVal oIn As XmlDocument, ByVal oOut As XmlDocument)
        CheckLogin(oIn, "//Resp/AuthHdr/")
        Dim sReqID As String = oIn.SelectSingleNode("//Resp/ReqID").InnerText
        If sReqID.Length = 0 Or sReqID.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 Or sReqID.Contains("\") Then
            Throw New Exception("Invalid ReqID " & sReqID)
        End If
        oIn.Save(Path.Combine(msResponsesDir, sReqID & ".xml"))
        oOut.SelectSingleNode("//AcRespRet/Ret").InnerText = "true"
    End Sub

    Private Sub PurgeFiles(ByVal oIn As XmlDocument, ByVal oOut As XmlDocument)
        CheckLogin(oIn, "//Purge/AuthHdr/")
        Dim dThreshold As Date = Date.UtcNow.AddDays(-CInt(oIn.SelectSingleNode("//Purge/Days").InnerText))
        For Each sDir As String In New String() {msRequestsDir, msResponsesDir}
            For Each sFile As String In Directory.GetFiles(sDir)
                If File.GetLastWriteTimeUtc(sFile) < dThreshold Then File.Delete(sFile)
            Next
        Next
        oOut.SelectSingleNode("//PurgeRet/Ret").InnerText = "true"
    End Sub

    ''' <summary>
    ''' Stores the posted file by its bare name; the name VALIDATION checks the installation instead.
    ''' </summary>
    Private Sub Install(ByVal abBody() As Byte, ByVal oOut As XmlDocument)
        Dim sName As String = FileHeader(abBody).SelectSingleNode("//FileHdr/FileName").InnerText
        sName = sName.Substring(sName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        If sName = "VALIDATION" Then
            ReadLogin()
        ElseIf sName.Length = 0 Then
            Throw New Exception("No file name in the header")
        Else
            File.WriteAllBytes(msRoot & sName, FileBytes(abBody))
        End If
        oOut.SelectSingleNode("//RetStruct/Ret").InnerText = "true"
    End Sub

    Private Sub AcceptFile(ByVal abBody() As Byte, ByVal oOut As XmlDocument)
        Dim oHdr As XmlDocument = FileHeader(abBody)
        CheckLogin(oHdr, "//FileHdr/")
        Dim sName As String = oHdr.SelectSingleNode("//FileHdr/FileName").InnerText
        Dim sFile As String = InsideRoot(sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllBytes(sFile, FileBytes(abBody))
        oOut.SelectSingleNode("//AccFile/FileName").InnerText = sName
        oOut.SelectSingleNode("//AccFile/Ret").InnerText = "true"
    End Sub

    Private Sub ListFiles(ByVal oIn As XmlDocument, ByVal oOut As XmlDocument)
        CheckLogin(oIn, "//ListFilesHdr/")
        Dim sDir As String = InsideRoot(oIn.SelectSingleNode("//ListFilesHdr/StartDir").InnerText)
        If Not Directory.Exists(sDir) Then Throw New Exception("Folder not found")
        For Each sFile As String In Directory.GetFiles(sDir)
            oOut.SelectSingleNode("//ListFiles/Files").AppendChild(oOut.CreateElement("File")).InnerText = Path.GetFileName(sFile)
        Next
        For Each sSubDir As String In Directory.GetDirectories(sDir)
            oOut.SelectSingleNode("//ListFiles/Dirs").AppendChild(oOut.CreateElement("Dir")).InnerText = Path.GetFileName(sSubDir)
        Next
    End Sub

    Private Function GetFile(ByVal oIn As XmlDocument) As Byte()
        CheckLogin(oIn, "//GetFileHdr/")
        Dim sFile As String = InsideRoot(oIn.SelectSingleNode("//GetFileHdr/FilePath").InnerText)
        If Not File.Exists(sFile) Then Throw New Exception("File not found")
        Return File.ReadAllBytes(sFile)
    End Function

    ''' <summary>
    ''' Throws unless the Uname and Pwd under sHdrXPath match the installed CTMPConfig.php.
    ''' </summary>
    Private Sub CheckLogin(ByVal oIn As XmlDocument, ByVal sHdrXPath As String)
        Dim oLogin As Dictionary(Of String, String) = ReadLogin()
        If oIn.SelectSingleNode(sHdrXPath & "Uname").InnerText <> oLogin("username") _
         Or oIn.SelectSingleNode(sHdrXPath & "Pwd").InnerText <> oLogin("password") Then
            Throw New Exception("Invalid user name or password")
        End If
    End Sub

    ''' <summary>
    ''' The "name = value" lines of the installed CTMPConfig.php; throws when it is missing or lacks
    ''' the username or password line.
    ''' </summary>
    Private Function ReadLogin() As Dictionary(Of String, String)
        Dim sConfig As String = msRoot & "CTMPConfig.php"
        Dim oValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If File.Exists(sConfig) Then
            For Each sLine As String In File.ReadAllLines(sConfig)
                Dim iEq As Integer = sLine.IndexOf("="c)
                If iEq > 0 Then oValues(sLine.Substring(0, iEq).Trim) = sLine.Substring(iEq + 1).Trim
            Next
        End If
        If Not oValues.ContainsKey("username") Or Not oValues.ContainsKey("password") Then
            Throw New Exception("The peer is not configured: no CTMPConfig.php with username and password is installed")
        End If
        Return oValues
    End Function

    ''' <summary>
    ''' The full path of a name given relative to the folder; throws when it leads outside it.
    ''' </summary>
    Private Function InsideRoot(ByVal sName As String) As String
        Dim sFull As String = Path.GetFullPath(msRoot & sName.Replace("\"c, "/"c).TrimStart("/"c))
        If Not (sFull & "/").StartsWith(msRoot) Then Throw New Exception("Path " & sName & " is outside the site's folder")
        Return sFull
    End Function

    Private Function FormField(ByVal abBody() As Byte, ByVal sName As String) As XmlDocument
        Return ParseXml(HttpUtility.ParseQueryString(Encoding.UTF8.GetString(abBody))(sName))
    End Function

    ''' <summary>
    ''' The XML header in the first 255 bytes of a posted file, padded with spaces.
    ''' </summary>
    Private Function FileHeader(ByVal abBody() As Byte) As XmlDocument
        Return ParseXml(Encoding.GetEncoding(28591).GetString(abBody, 0, Math.Min(FILEHDRLENGTH, abBody.Length)).Trim)
    End Function

    ''' <summary>
    ''' A caller's XML, read without fetching external DTDs or entities.
    ''' </summary>
    Private Function ParseXml(ByVal sXml As String) As XmlDocument
        Dim oDoc As New XmlDocument
        oDoc.XmlResolver = Nothing
        oDoc.LoadXml(sXml)
        Return oDoc
    End Function

    Private Function FileBytes(ByVal abBody() As Byte) As Byte()
        Dim abFile(Math.Max(abBody.Length - FILEHDRLENGTH, 0) - 1) As Byte
        Array.Copy(abBody, FILEHDRLENGTH, abFile, 0, abFile.Length)
        Return abFile
    End Function

End Class

Module Program
    Sub Main(ByVal asArgs() As String)
        If asArgs.Length < 2 Then
            Console.WriteLine("Usage: PeerSite.exe <port> <folder>")
            Return
        End If
        Dim oSite As New PeerSite(CInt(asArgs(0)), asArgs(1))
        oSite.Start()
        Console.WriteLine("Peer site replacement on http://127.0.0.1:" & asArgs(0) & "/ with its files in " & asArgs(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
