Imports RalneNo

''' <summary>
''' Example of ClientUtility: uploads a local file to a web, lists the web's upload folder and
''' downloads the file again. The web's BaseURL, Username and Password come from
''' home\bin\MsgPeerService.Config, its upload folder from home\web\PeerConfig\CTMPConfig.php.
''' Run: RalneNoExample.exe web file
''' </summary>
Module Example

    Sub Main(ByVal asArgs() As String)
        If asArgs.Length < 2 Then
            Console.WriteLine("Usage: RalneNoExample.exe <web> <local file>")
            Return
        End If
        Dim sWeb As String = asArgs(0)
        Dim sName As String = IO.Path.GetFileName(asArgs(1))
        Dim oClient As New ClientUtility

        Dim oUpload As UploadFileRetStruct = oClient.UploadFile(sWeb, asArgs(1), sName)
        Console.WriteLine("UploadFile: returned " & oUpload.ReturnValue & ", remote name " & _
         oUpload.RemoteFileName & ", errors: " & oUpload.Errors)

        Dim oList As ListFilesRetStruct = oClient.GetRemoteFileList(sWeb, String.Empty)
        Console.WriteLine("GetRemoteFileList: files " & String.Join(", ", oList.FileNames.ToArray) & _
         "; folders " & String.Join(", ", oList.DirectoryNames.ToArray) & "; errors: " & oList.Errors)

        Dim oFile As GetFileRetStruct = oClient.GetRemoteFile(sWeb, sName)
        Console.WriteLine("GetRemoteFile: " & oFile.FileBytes.Length & " bytes, errors: " & oFile.Errors)
        If oFile.FileBytes.Length > 0 Then
            Console.WriteLine(Text.Encoding.UTF8.GetString(oFile.FileBytes))
        End If
    End Sub

End Module
