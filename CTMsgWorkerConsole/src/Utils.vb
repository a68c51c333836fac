Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Public Class Utils

#Region "Lsa*"
    '+ enums
    Public Enum SID_NAME_USE
        ''' <summary>
        ''' Values start at 1 and increase by one, matching the Windows SID_NAME_USE numbering.
        ''' </summary>
        SidTypeUser = 1
        SidTypeGroup
        SidTypeDomain
        SidTypeAlias
        SidTypeWellKnownGroup
        SidTypeDeletedAccount
        SidTypeInvalid
        SidTypeUnknown
    End Enum

    '+ structures
    Public Structure LSA_OBJECT_ATTRIBUTES
        Public Length As Integer
        Public RootDirectory As IntPtr
        Public ObjectName As IntPtr
        Public Attributes As Integer
        Public SecurityDescriptor As IntPtr
        Public SecurityQualityOfService As IntPtr
    End Structure

    Public Structure LSA_UNICODE_STRING
        Public Length As Short
        Public MaximumLength As Short
        <MarshalAs(UnmanagedType.LPWStr)> Public buffer As String
    End Structure

    '+ the windows imports...
    'these definitions were gleaned from various .net forums, MS KB articles and such
    Private Declare Unicode Function LsaOpenPolicy Lib "advapi32.dll" Alias "LsaOpenPolicy" (ByRef SystemName As LSA_UNICODE_STRING, ByRef ObjectAttributes As LSA_OBJECT_ATTRIBUTES, ByVal DesiredAccess As Integer, ByRef PolicyHandle As IntPtr) As Integer
    Private Declare Unicode Function LsaClose Lib "advapi32.dll" Alias "LsaClose" (ByVal ObjectHandle As IntPtr) As Integer
    Private Declare Auto Function LookupAccountName Lib "advapi32.dll" Alias "LookupAccountName" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSystemName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReferenceDomainName As String, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean
    Private Declare Unicode Function LsaAddAccountRights Lib "advapi32.dll" Alias "LsaAddAccountRights" (ByVal PolicyHandle As IntPtr, ByVal AccountSid As IntPtr, ByRef UserRights As LSA_UNICODE_STRING, ByVal CountOfRights As Integer) As Integer
    Private Declare Ansi Function LsaNtStatusToWinError Lib "advapi32.dll" Alias "LsaNtStatusToWinError" (ByVal NTStatus As IntPtr) As Integer

#End Region

    Private Shared Function LSAUnicodeStrFromStr(ByVal sVal As String) As LSA_UNICODE_STRING

        Dim oRetVal As New LSA_UNICODE_STRING

        If IsNothing(sVal) Then sVal = String.Empty

        ' Empty or Nothing input leaves both lengths 0 and the buffer Nothing.
        If sVal.Length > 0 Then
            ' Lengths are in bytes, not characters. "HOST1" gives Length 10 and MaximumLength 12,
            ' counting the terminating null. Strings over 16382 characters overflow Short and
            ' throw.
            oRetVal.Length = CType(sVal.Length * 2, Short)
            oRetVal.MaximumLength = CType((sVal.Length + 1) * 2, Short)
            oRetVal.buffer = sVal
        End If

        Return oRetVal

    End Function

    ''' <summary>
    ''' The caller owns the SID memory in oSid, allocated with AllocHGlobal, and must release it
    ''' with FreeHGlobal. sErrors is set only on failure.
    ''' </summary>
    Public Shared Function MngdLookupAccountName(ByVal sMachineName As String, ByVal sUser As String, ByRef oSid As IntPtr, ByRef sErrors As String) As Boolean

        Dim bRetVal As Boolean
        Dim eAccountType As SID_NAME_USE
        Dim iBufferSize As Integer
        Dim iAcctNmSz As Integer
        Dim hHandle As IntPtr
        Dim sOpName As String = String.Empty

        Try

            Dim sDomainName As New System.Text.StringBuilder

            'make the call first to get the needed buffer sizes
            sOpName = "Making first call to LookupAccountName to get buffer sizes"

            ' This first call passes no buffers, so it returns False but fills iAcctNmSz with the
            ' SID size in bytes and iBufferSize with the domain name length.
            Call LookupAccountName(sMachineName, sUser, hHandle,
                                    iAcctNmSz, Nothing, iBufferSize, eAccountType)

            'by now we have stuff we can use for the call

            'the SID buffer goes into an IntPtr so allocate the necessary space
            oSid = Marshal.AllocHGlobal(iAcctNmSz)

            'fill the domain name builder to the size the first call gave, as the buffer passed is its text
            sDomainName.Append(Chr(0), iBufferSize)

            '...and make the actual call
            sOpName = "Making second call to LookupAccountName"

            If LookupAccountName(sMachineName, sUser, oSid, _
                                iAcctNmSz, sDomainName.ToString, iBufferSize, eAccountType) Then

                'yay!
                bRetVal = True

            Else

                sErrors = "Error returned is " & Marshal.GetLastWin32Error

            End If

        Catch oEx As Exception

            sErrors = sOpName & "; " & oEx.Message

        End Try

        Return bRetVal

    End Function

    Friend Shared Function GrantLogonAsService(ByVal sDomain As String, ByVal sUser As String, ByRef sErrors As String) As Boolean

        'gleaned from the web; the namespace and lsa* functions and such

        Dim bPolicyOpened As Boolean
        Dim bOpenRequested As Boolean
        Dim bAccountNameFound As Boolean
        Dim bAddRequested As Boolean
        Dim bRetVal As Boolean
        Dim oLUStr As LSA_UNICODE_STRING
        Dim ipPolicyHandle As IntPtr
        Dim oRights As LSA_UNICODE_STRING
        Dim iDesiredAccess As Integer
        Dim iOpenRetVal As Integer
        Dim lRetVal As Long
        Dim sOpName As String = String.Empty
        Dim oSid As IntPtr = IntPtr.Zero

        'POLICY_ALL_ACCESS
        iDesiredAccess = &HF0FFF

        ipPolicyHandle = IntPtr.Zero

        Try

            Dim sLookupErrors As String = String.Empty
            Dim ipAddRightsStatus As IntPtr = IntPtr.Zero

            sOpName = "Obtaining policy handle on local machine"

            'get the local system name into a unicode string
            Dim sSysName As String = System.Net.Dns.GetHostName
            oLUStr = LSAUnicodeStrFromStr(sSysName)

            bOpenRequested = True

            Dim oAttribs As New LSA_OBJECT_ATTRIBUTES 'pass in an empty structure; not used

            'open the policy; ensure the ref to the byref handle parameter is correct
            iOpenRetVal = LsaOpenPolicy(oLUStr, oAttribs, iDesiredAccess, ipPolicyHandle)
            ' Set before the status check so the close below runs whenever the open call returned,
            ' even with an error status.
            bPolicyOpened = True 'doesn't throw if "success" which frankly is a big head-scratcher deal for all these
            ' A negative NTSTATUS means failure; it is turned into a Win32 code for the message.
            If iOpenRetVal < 0 Then Throw New Exception("Error " & LsaNtStatusToWinError(CType(iOpenRetVal, IntPtr)) & " returned")

            'now we have an open policy handle and the machine name parameter into useful variables

            'get what we need for the account add function
            sOpName = "Looking up account name SID for designated user"

            bAccountNameFound = MngdLookupAccountName(sSysName, sUser, oSid, sLookupErrors)

            If Not bAccountNameFound Then

                'toss everything and go home bustin' out all over
                Throw New Exception(sLookupErrors)

            End If

            'carry on...

            'setup the rights structure...it is typed as logon-as-service in the caller's signature
            sOpName = "Granting Logon As Service right to the designated user"
            ' "SeServiceLogonRight" is the Windows name of the log on as a service right.
            oRights = LSAUnicodeStrFromStr("SeServiceLogonRight")

            bAddRequested = True

            ipAddRightsStatus = CType(LsaAddAccountRights(ipPolicyHandle, oSid, oRights, 1), IntPtr)

            ' A Win32 code of 0 means the right was added.
            lRetVal = LsaNtStatusToWinError(ipAddRightsStatus)

            If lRetVal = 0 Then

                'yay!
                bRetVal = True

            Else

                sErrors = "Adding logon as service right failed with error " & lRetVal

            End If

        Catch oEx As Exception

            sErrors = sOpName & "; " & oEx.Message

        End Try

        'clean up
        If oSid <> IntPtr.Zero Then Marshal.FreeHGlobal(oSid)
        If bPolicyOpened Then

            Try

                Call LsaClose(ipPolicyHandle)

            Catch oInEx As Exception
                'do nothing
            End Try

        End If

        'give it back
        Return bRetVal

    End Function

    Friend Shared Function GetWebNamesFromConfig(ByVal bForceUpperCase As Boolean, ByRef sErrors As String) As ArrayList

        'just shoves 'em in an arraylist

        Dim oRetVal As New ArrayList
        Dim sOpName As String = String.Empty

        Try

            Dim sHomeErrors As String = String.Empty

            'read the registry to get the home dir for php
            Dim oXML As New XmlDocument

            sOpName = "Reading registry for base settings"

            'get the config file name
            Dim sConfigFile As String

            Dim sPHPBase As String = GetCTMPHome(sHomeErrors)
            ' Registry errors are dropped. An empty home gives the base "\", the load below then
            ' fails, and that failure is what reaches sErrors.
            sHomeErrors = String.Empty

            sOpName = "Determining service directory name"
            sPHPBase = sPHPBase.Trim
            If Not sPHPBase.EndsWith("\") Then sPHPBase += "\"
            sConfigFile = sPHPBase & "bin\" & "MsgPeerService.Config"

            'go load the config file
            sOpName = "Loading XML from " & sConfigFile
            oXML.PreserveWhitespace = False 'oddly, didn"t used to do this and w/ entities it would "break"; they went away after re-save...
            oXML.Load(sConfigFile)

            'look for <WebSites></WebSites>
            sOpName = "Finding WebSites node in XML doc"

            Dim oNds As XmlNodeList

            ' Only the first WebSites element is read. Site names are the child element tag names,
            ' not their text.
            oNds = oXML.GetElementsByTagName("WebSites")

            If oNds.Count = 0 Then Throw New Exception("XML doc not in the expected format")

            'and now for the "payload"
            sOpName = "Reading web names from XML file"

            Dim oListNd As XmlNode = oNds(0)
            Dim iNdx As Integer
            Dim ioNdx As Integer
            Dim oChildNds As XmlNodeList
            Dim oChildNd As XmlNode

            'get the child nodes "collection
            oChildNds = oListNd.ChildNodes
            ioNdx = oChildNds.Count

            For iNdx = 0 To ioNdx - 1

                'for fun just overwrite the same node object over and over...
                oChildNd = oChildNds.Item(iNdx)

                ' Comments, text and whitespace nodes are skipped.
                If oChildNd.NodeType = XmlNodeType.Element Then

                    'shove in the list item
                    If bForceUpperCase Then

                        oRetVal.Add(oChildNd.Name.ToUpper)

                    Else

                        oRetVal.Add(oChildNd.Name)

                    End If

                End If

            Next

        Catch oEx As Exception

            ' On failure the list still holds any names added before the error.
            sErrors = sOpName & "; " & oEx.Message

        End Try

        'give it back
        Return oRetVal

    End Function

    Friend Shared Function ParseFileNameFromPath(ByVal sPath As String) As String

        'just pulls the file name from provided path; used to skinny the install file name that gets pushed over to the web servers

        Dim sRetVal As String = String.Empty

        If IsNothing(sPath) Then sPath = String.Empty

        If sPath.Length > 0 Then

            Dim iPathSepOndx As Integer = sPath.LastIndexOf("\")

            If iPathSepOndx = -1 Then

                'no path
                sRetVal = sPath

            Else

                'skinny it down
                iPathSepOndx = iPathSepOndx + 1
                ' "C:\a\b.zip" gives separator index 4, start 5, length 10 - 5 = 5, so "b.zip". A
                ' trailing backslash gives an empty string. Only backslashes count as separators.
                sRetVal = sPath.Substring(iPathSepOndx, sPath.Length - iPathSepOndx)

            End If

        End If

        Return sRetVal

    End Function

    Friend Shared Function GetCTMPHome(ByRef sErrors As String) As String

        Dim sRetVal As String = String.Empty
        Dim sOpName As String = String.Empty

        Try

            'open the registry key was there was resident in the file...
            sOpName = "Opening registry SOFTWARE\Obvezo\MsgPeerForPHP sub-key"

            Dim oRegKey As Microsoft.Win32.RegistryKey
            Dim sWrk As String = String.Empty

            oRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                "SOFTWARE\Obvezo\MsgPeerForPHP", False _
                )

            If Not oRegKey Is Nothing Then

                sOpName = "Reading SOFTWARE\Obvezo\MsgPeerForPHP\CTMPPHP_HOME value from registry"

                ' A missing value makes GetValue return Nothing, and ToString then throws, which
                ' ends up in sErrors.
                sWrk = oRegKey.GetValue("CTMPPHP_HOME").ToString

                sRetVal = sWrk
                oRegKey.Close()

            End If

        Catch oEx As Exception

            sErrors = sOpName & oEx.Message

        End Try

        If sRetVal Is Nothing Then sRetVal = String.Empty
        If sErrors Is Nothing Then sErrors = String.Empty

        ' A missing key raises no exception, so this line gives sErrors a message whenever nothing
        ' was read.
        If sRetVal.Length = 0 And sErrors.Length = 0 Then sErrors = "No value returned when reading SOFTWARE\Obvezo\MsgPeerForPHP\CTMPPHP_HOME value from registry"

        Return sRetVal

    End Function

    Public Shared Function GetCScriptEXEPath(ByRef sErrors As String) As String

        Dim sRetVal As String = String.Empty
        Dim sOpName As String = String.Empty

        Try

            sOpName = "Getting windows directory"

            Dim sWinDir As String
            Dim sWork As String

            sWork = System.Environment.GetEnvironmentVariable("windir")

            If IsNothing(sWork) Then sWork = String.Empty

            If sWork.Length = 0 Then Throw New Exception("Unable to read environmental variable")

            If Not sWork.EndsWith("\") Then sWork += "\"
            sWinDir = sWork

            ' "C:\Windows" becomes "C:\Windows\system32\cscript.exe". On failure the result is
            ' empty and sErrors is set.
            sRetVal = sWinDir & "system32\cscript.exe"

        Catch oEx As Exception

            sErrors = sOpName & "; " & oEx.Message

        End Try

        Return sRetVal

    End Function

End Class

Class WebUtils
    Implements IDisposable

    Public Sub New()
        ' The callback is process-wide on ServicePointManager, so every HTTPS request in the
        ' process, not only these pushes, gets this check. Each new instance sets it again.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
    End Sub

    Friend Function PushInstallFile(ByVal sFileName As String, ByVal sURL As String, ByRef sErrors As String) As Boolean

        'direct def. of the timeout; makes sense "cuz we are pushing into file
        Dim iTimeOut As Integer = (3 * 60) * 1000
        Dim bRetVal As Boolean
        Dim oFileStream As IO.FileStream
        Dim oPostStream As IO.Stream
        Dim oResp As System.Net.HttpWebResponse
        Dim oStrm As IO.StreamReader
        Dim sOpName As String = String.Empty

        Try

            Dim abBytesOut() As Byte
            Dim iFileLength As Integer
            Dim iPostBytesLngth As Integer
            Dim oReq As System.Net.HttpWebRequest
            Dim sWrkRetVal As String = String.Empty

            ' Any casing of "VALIDATION" sends only the header, with no file read.
            If sFileName.ToUpper = "VALIDATION".ToUpper Then

                'no file to read; just the header goes over
                abBytesOut = GetInstallFileHeaderBytes("VALIDATION", 0)
                iPostBytesLngth = CTMsgWorker.Constants.FILEHDRLENGTH

            Else

                sOpName = "Reading file " & sFileName

                'various prep work; get a byte array to read into and size of inbound file--define/declare total size of posted bytes
                oFileStream = New IO.FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read)
                iFileLength = Convert.ToInt32(oFileStream.Length)
                abBytesOut = GetInstallFileHeaderBytes(sFileName, iFileLength)
                ' File data lands right after the 255-byte header. For a 1000-byte file the header
                ' fills 0..254 and the file fills 255..1254.
                oFileStream.Read(abBytesOut, CTMsgWorker.Constants.FILEHDRLENGTH, iFileLength)
                oFileStream.Close()

                'total data length; just the buffer and the length of the actual file
                iPostBytesLngth = iFileLength + CTMsgWorker.Constants.FILEHDRLENGTH

            End If

            sOpName = "Pushing file contents to remote peer"

            'mk the http and make it tell the truth
            oReq = System.Net.HttpWebRequest.Create(sURL)
            ' The connection is closed after each push rather than reused.
            oReq.KeepAlive = False

            'timeout in millisecs; big file = long time in this particular case
            oReq.Timeout = iTimeOut

            'stipulate the post
            oReq.Method = "POST"
            oReq.ContentLength = iPostBytesLngth
            oReq.ContentType = "application/x-www-form-urlencoded"

            sOpName = "Getting handle to request stream"

            'get the stream for the request
            oPostStream = oReq.GetRequestStream

            'send it vio the stream
            sOpName = "Posting form data"
            oPostStream.Write(abBytesOut, 0, iPostBytesLngth)
            oPostStream.Close()

            'get the response
            sOpName = "Reading remote peer response from push of file"

            oResp = oReq.GetResponse
            oStrm = New IO.StreamReader(oResp.GetResponseStream)
            sWrkRetVal = oStrm.ReadToEnd
            oStrm.Close()

            'this should be an xml encoded string value
            oResp.Close()

            ' An empty or blank response returns False and leaves sErrors untouched.
            If Not sWrkRetVal Is Nothing Then

                sWrkRetVal = sWrkRetVal.Trim

                If sWrkRetVal.Length > 0 Then

                    Dim oXmlDoc As New XmlDocument

                    ' With no resolver, the response cannot make the parser fetch external DTDs or
                    ' entities.
                    oXmlDoc.XmlResolver = Nothing
                    oXmlDoc.LoadXml(sWrkRetVal)

                    'almost certian the element ordinal won't change so don't sweat it...
                    If oXmlDoc.SelectSingleNode("//RetStruct/Ret").InnerText.ToLower = "true" Then

                        'yay!
                        bRetVal = True

                    Else

                        sErrors = oXmlDoc.SelectSingleNode("//RetStruct/Errs").InnerText

                    End If

                End If

            End If

        Catch oEx As Exception

            sErrors = sOpName & "; " & oEx.Message

            'clean up
            If Not oFileStream Is Nothing Then oFileStream.Close()
            If Not oPostStream Is Nothing Then

                Try
                    oPostStream.Close()
                Catch oInEx As Exception
                    'do nothing
                End Try

            End If

            If Not oStrm Is Nothing Then

                Try
                    oStrm.Close()
                Catch oInEx As Exception
                    'do nothing
                End Try

            End If

            If Not oResp Is Nothing Then

                Try
                    oResp.Close()
                Catch oInEx As Exception
                    'do nothing
                End Try

            End If

        End Try

        Return bRetVal

    End Function

    Private Function GetInstallFileHeaderBytes(ByVal sFileName As String, ByVal iFileLength As Integer) As Byte()

        'mk an xml to carry the file name; cast all as bytes

        If IsNothing(sFileName) Then sFileName = String.Empty

        Dim abRetVal() As Byte
        Dim bBlank As Byte
        Dim cBlank() As Char
        Dim iNdx As Integer
        Dim oXml As New XmlDocument
        Dim sBlank As String

        'the file name is all we need in the xml; file length comes from outside
        oXml.LoadXml("<FileHdr><FileName /></FileHdr>")

        oXml.SelectSingleNode("//FileHdr/FileName").InnerText = Utils.ParseFileNameFromPath(sFileName)

        'redim the return val--we do this because 'way back when everything is a byte; doing it this way makes the
        'global constants in the msg pump work
        ReDim abRetVal(iFileLength + CTMsgWorker.Constants.FILEHDRLENGTH)

        'pack in the xml over to the control length characters
        cBlank = oXml.InnerXml.ToCharArray
        sBlank = " "

        ' Convert.ToByte on a Char throws OverflowException above U+00FF, so a file name with such
        ' characters fails here and the push reports the error.
        bBlank = Convert.ToByte(sBlank.ToCharArray()(0))

        ' Only the first 255 bytes form the header; the XML is padded with spaces, and XML longer
        ' than 255 characters is cut off. File bytes follow from offset 255.
        For iNdx = 0 To CTMsgWorker.Constants.FILEHDRLENGTH - 1
            If iNdx < cBlank.Length Then
                abRetVal(iNdx) = Convert.ToByte(cBlank(iNdx))
            Else
                abRetVal(iNdx) = bBlank
            End If
        Next

        'give it back
        Return abRetVal

    End Function

    Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when the chain and name checks reported no policy
        ' errors.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private disposedValue As Boolean = False  ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are held, so disposing only sets the flag.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
