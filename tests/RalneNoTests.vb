Imports RalneNo

''' <summary>
''' RalneNo's ClientUtility against the peer replacement, with the web's settings as the service's
''' config file and the web's PeerConfig\CTMPConfig.php give them.
''' </summary>
Public Class RalneNoTests

    ''' <summary>
    ''' Run ConfigurePeer before the copy so that WEB1/PeerConfig gets the freshly written peer
    ''' file, with the peer's password "pw". The client's config for WEB1 carries sPassword, so
    ''' passing anything other than "pw" makes the two sides disagree.
    ''' </summary>
    Private Shared Sub UseWeb(ByVal sPassword As String)
        TestHome.ConfigurePeer()
        TestHome.WriteConfig(TestHome.Web("WEB1", sPassword))
        Directory.CreateDirectory(TestHome.Dir & "WEB1/PeerConfig")
        File.Copy(TestHome.PeerDir & "CTMPConfig.php", TestHome.Dir & "WEB1/PeerConfig/CTMPConfig.php", True)
    End Sub

    ''' <summary>
    ''' Creates the parent folders first because sName may contain subfolders, such as
    ''' "listed/sub/b.txt", which File.WriteAllText would not create.
    ''' </summary>
    Private Shared Sub PutPeerFile(ByVal sName As String, ByVal sText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(TestHome.PeerDir & "uploads/" & sName))
        File.WriteAllText(TestHome.PeerDir & "uploads/" & sName, sText)
    End Sub

    <Fact>
    Public Sub UploadFileStoresTheFileInTheWebsUploadFolder()
        UseWeb("pw")
        File.WriteAllText(TestHome.Dir & "note.txt", "note for the peer")
        ' The remote path holds a folder, "docs/note.txt". The test expects RemoteFileName to hold
        ' only "note.txt" while the file itself lands in uploads/docs.
        Dim oResult As UploadFileRetStruct = New ClientUtility().UploadFile("WEB1", TestHome.Dir & "note.txt", "docs/note.txt")
        Assert.True(oResult.ReturnValue, oResult.Errors)
        Assert.Equal("note.txt", oResult.RemoteFileName)
        Assert.Equal("note for the peer", File.ReadAllText(TestHome.PeerDir & "uploads/docs/note.txt"))
    End Sub

    <Fact>
    Public Sub GetRemoteFileListListsFilesAndFolders()
        UseWeb("pw")
        PutPeerFile("listed/a.txt", "a")
        PutPeerFile("listed/sub/b.txt", "b")
        Dim oResult As ListFilesRetStruct = New ClientUtility().GetRemoteFileList("WEB1", "listed")
        Assert.Equal(String.Empty, oResult.Errors)
        ' Only the direct children of "listed" are returned: b.txt sits inside sub, so it appears
        ' in neither FileNames nor DirectoryNames.
        Assert.Equal({"a.txt"}, oResult.FileNames.Cast(Of String))
        Assert.Equal({"sub"}, oResult.DirectoryNames.Cast(Of String))
    End Sub

    <Fact>
    Public Sub GetRemoteFileReturnsTheBytesOrThePagesError()
        UseWeb("pw")
        PutPeerFile("fetched.txt", "fetched text")
        Dim oResult As GetFileRetStruct = New ClientUtility().GetRemoteFile("WEB1", "fetched.txt")
        Assert.Equal(String.Empty, oResult.Errors)
        Assert.Equal("fetched text", Text.Encoding.UTF8.GetString(oResult.FileBytes))
        ' For a missing file, Errors carries the peer page's message and FileBytes is an empty
        ' array rather than Nothing, since Assert.Empty needs a collection.
        oResult = New ClientUtility().GetRemoteFile("WEB1", "missing.txt")
        Assert.Equal("File not found", oResult.Errors)
        Assert.Empty(oResult.FileBytes)
    End Sub

    <Fact>
    Public Sub AWrongPasswordOrABlankWebGivesTheError()
        ' The client is configured with "wrong" while the peer still expects "pw", so upload, list
        ' and fetch each return the same credentials error.
        UseWeb("wrong")
        File.WriteAllText(TestHome.Dir & "note.txt", "note")
        Dim oClient As New ClientUtility
        Dim oUpload As UploadFileRetStruct = oClient.UploadFile("WEB1", TestHome.Dir & "note.txt", "refused.txt")
        Assert.False(oUpload.ReturnValue)
        Assert.Equal("Invalid user name or password", oUpload.Errors)
        Assert.Equal("Invalid user name or password", oClient.GetRemoteFileList("WEB1", "").Errors)
        Assert.Equal("Invalid user name or password", oClient.GetRemoteFile("WEB1", "fetched.txt").Errors)
        ' A web name made only of a space counts as blank and is refused before any password
        ' check.
        Assert.Equal("Web name cannot be blank", oClient.UploadFile(" ", TestHome.Dir & "note.txt", "x.txt").Errors)
    End Sub

End Class
