Imports CTMsgWorkerConsole

''' <summary>
''' The console's jobs, driven through its own forms as a user drives them.
''' </summary>
Public Class ConsoleTests

    Private Shared Function OpenConsole(ByVal ParamArray asWebs() As String) As MsgWorkerGUI
        TestHome.WriteConfig(asWebs.Select(Function(sWeb) TestHome.Web(sWeb)).ToArray)
        Dim oGui As New MsgWorkerGUI
        oGui.Show()
        Return oGui
    End Function

    Private Shared Function AddWebStep(ByVal sName As String) As Action
        Return Sub()
                   Dim oAdd As AddWeb = Application.OpenForms.OfType(Of AddWeb).Single
                   oAdd.txtWebName.Text = sName
                   oAdd.btnSave.PerformClick()
               End Sub
    End Function

    Private Shared Function Setting(ByVal sWeb As String, ByVal sName As String) As String
        Dim oConfig As New Xml.XmlDocument
        oConfig.Load(TestHome.Dir & "bin/MsgPeerService.Config")
        Dim oNode As Xml.XmlNode = oConfig.SelectSingleNode("//WebSites/" & sWeb & "/" & sName)
        Return If(oNode Is Nothing, Nothing, oNode.InnerText)
    End Function

    <Fact>
    Public Sub AddWebRefusesBadNamesAndAddsAGoodOne()
        Dim oGui As MsgWorkerGUI = OpenConsole("AAA", "CCC")
        Dim Yes As DialogResult = DialogResult.Yes, OK As DialogResult = DialogResult.OK
        Using oDriver As New FormDriver({Yes, OK, Yes, OK, Yes, OK, Yes, OK, Yes}, _
         AddWebStep(""), AddWebStep("BB-B"), AddWebStep("BaseURL"), AddWebStep("aaa"), AddWebStep("BBB"))
            oGui.btnAddWeb.PerformClick()
            Assert.Equal({"Save Changes?", "Web name cannot be blank", _
             "Save Changes?", "Web name must only contain A-Z, 0-9, _", _
             "Save Changes?", "BaseURL is a reserved word within the config file.  Please enter a different name.", _
             "Save Changes?", "Web name is already in use.  Please enter a different name.", _
             "Save Changes?"}, oDriver.Messages.ToArray)
        End Using
        Assert.Equal({"AAA", "BBB", "CCC"}, oGui.cbWeb.Items.Cast(Of String).ToArray)
        Assert.Equal("BBB", oGui.cbWeb.Text)
        Assert.Equal("http://localhost", Setting("BBB", "BaseURL"))
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub EditsOfANewlyAddedWebAreSavedToItWhenSwitchingWebs()
        Dim oGui As MsgWorkerGUI = OpenConsole("AAA", "CCC")
        Using oDriver As New FormDriver({DialogResult.Yes, DialogResult.Yes}, AddWebStep("BBB"))
            oGui.btnAddWeb.PerformClick()
            oGui.txtBaseURL.Text = "http://edited/"
            oGui.cbWeb.SelectedIndex = 2
            Assert.Equal({"Save Changes?", "Save Changes?"}, oDriver.Messages.ToArray)
        End Using
        Assert.Equal("http://edited/", Setting("BBB", "BaseURL"))
        Assert.Equal(TestHome.BaseURL, Setting("AAA", "BaseURL"))
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub SaveChecksTheFieldsWritesTheWebAndRevertReloadsIt()
        Dim oGui As MsgWorkerGUI = OpenConsole("AAA")
        Using oDriver As New FormDriver({DialogResult.OK, DialogResult.OK, DialogResult.Yes})
            oGui.txtBaseURL.Text = ""
            oGui.nmReqPullTimeout.Value = 19
            oGui.btnSave.PerformClick()
            oGui.txtBaseURL.Text = "http://saved/"
            oGui.nmReqPullTimeout.Value = 20
            oGui.cbLogLevel.SelectedIndex = 2
            oGui.btnSave.PerformClick()
            oGui.txtBaseURL.Text = "http://not-saved/"
            oGui.btnRevert.PerformClick()
            Assert.Equal({"Please enter a base URL" & vbCrLf & _
             "Please enter a request pull timeout greater than or equal to 20" & vbCrLf, _
             "Save Complete", "Discard Changes?"}, oDriver.Messages.ToArray)
        End Using
        Assert.Equal("http://saved/", Setting("AAA", "BaseURL"))
        Assert.Equal("20", Setting("AAA", "ReqPullTimeout"))
        Assert.Equal("3", Setting("AAA", "LogLevel"))
        Assert.Equal("http://saved/", oGui.txtBaseURL.Text)
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub DeleteWebRemovesItAndLaterEditsGoToTheWebShown()
        Dim oGui As MsgWorkerGUI = OpenConsole("AAA", "BBB", "CCC")
        oGui.cbWeb.SelectedIndex = 1
        Using oDriver As New FormDriver({DialogResult.Yes, DialogResult.Yes})
            oGui.btnDeleteWeb.PerformClick()
            Assert.Equal("AAA", oGui.cbWeb.Text)
            oGui.txtBaseURL.Text = "http://edited/"
            oGui.cbWeb.SelectedIndex = 1
            Assert.Equal({"Are you sure you want to delete this web?", "Save Changes?"}, oDriver.Messages.ToArray)
        End Using
        Assert.Null(Setting("BBB", "BaseURL"))
        Assert.Equal("http://edited/", Setting("AAA", "BaseURL"))
        Assert.Equal(TestHome.BaseURL, Setting("CCC", "BaseURL"))
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub ConfigureRemoteDirectoryInstallsThePeersConfig()
        File.Delete(TestHome.PeerDir & "CTMPConfig.php")
        Directory.CreateDirectory(TestHome.Dir & "BaseRemoteFiles")
        File.Copy(TestHome.BinDir & "BaseRemoteFiles/CTMPConfig.php", TestHome.Dir & "BaseRemoteFiles/CTMPConfig.php", True)
        Dim oGui As MsgWorkerGUI = OpenConsole("WEB1")
        Using oDriver As New FormDriver({})
            oGui.btnConfigureDirectory.PerformClick()
            Assert.Equal({"Configuration complete - please delete CTInstall.php from the remote machine"}, oDriver.Messages.ToArray)
        End Using
        Dim sExpected As String = "uploaddir = uploads" & vbLf & "adminmailrecip = a@b.c" & vbLf & "username = tester" & vbLf & "password = pw"
        Assert.Equal(sExpected, File.ReadAllText(TestHome.Dir & "WEB1/PeerConfig/CTMPConfig.php").Trim)
        Assert.Equal(sExpected, File.ReadAllText(TestHome.PeerDir & "CTMPConfig.php").Trim)
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub TheFileMenuStartsTheServiceAndThenStopsIt()
        TestHome.SetValue("SYSTEM\CurrentControlSet\Services\CT Messaging Peer For PHP", "ImagePath", TestHome.BinDir & "CTMsgWorker.exe")
        TestHome.ConfigurePeer()
        Dim sReqID As String = ServiceTests.NewRequestID(1)
        ServiceTests.PutRequest("Tok1", sReqID, "Inst1")
        Dim oGui As MsgWorkerGUI = OpenConsole("WEB1")
        Dim fStartOffered As Func(Of Boolean) = _
         Function()
             oGui.FileToolStripMenuItem.PerformClick()
             Return oGui.StartServiceToolStripMenuItem.Enabled And Not oGui.StopServiceToolStripMenuItem.Enabled
         End Function
        Using oDriver As New FormDriver({})
            Assert.True(fStartOffered())
            oGui.StartServiceToolStripMenuItem.PerformClick()
            Assert.True(TestHome.WaitFor(Function() File.Exists(TestHome.PeerDir & "responses/" & sReqID & ".xml")))
            Assert.False(fStartOffered())
            Assert.True(oGui.StopServiceToolStripMenuItem.Enabled)
            oGui.StopServiceToolStripMenuItem.PerformClick()
            Assert.True(TestHome.WaitFor(fStartOffered))
            Assert.Empty(oDriver.Messages)
        End Using
        oGui.Dispose()
    End Sub

End Class
