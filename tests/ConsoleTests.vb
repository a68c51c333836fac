Imports CTMsgWorkerConsole

''' <summary>
''' The console's jobs, driven through its own forms as a user drives them.
''' </summary>
Public Class ConsoleTests

    ''' <summary>
    ''' Writes a config holding just the given webs before the console is built, so that it loads
    ''' them on opening; each test disposes the returned console at its end.
    ''' </summary>
    Private Shared Function OpenConsole(ByVal ParamArray asWebs() As String) As MsgWorkerGUI
        TestHome.WriteConfig(asWebs.Select(Function(sWeb) TestHome.Web(sWeb)).ToArray)
        Dim oGui As New MsgWorkerGUI
        oGui.Show()
        Return oGui
    End Function

    ''' <summary>
    ''' FormDriver runs the returned step only once a modal dialog is on top; clicking save raises
    ''' the Save Changes? prompt that the test's answer list must cover.
    ''' </summary>
    Private Shared Function AddWebStep(ByVal sName As String) As Action
        Return Sub()
                   Dim oAdd As AddWeb = Application.OpenForms.OfType(Of AddWeb).Single
                   oAdd.txtWebName.Text = sName
                   oAdd.btnSave.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Reads the saved config from disk rather than the form, so a check sees only what was
    ''' written; a missing web or setting gives Nothing, which the delete test relies on.
    ''' </summary>
    Private Shared Function Setting(ByVal sWeb As String, ByVal sName As String) As String
        Dim oConfig As New Xml.XmlDocument
        oConfig.Load(TestHome.Dir & "bin/MsgPeerService.Config")
        Dim oNode As Xml.XmlNode = oConfig.SelectSingleNode("//WebSites/" & sWeb & "/" & sName)
        Return If(oNode Is Nothing, Nothing, oNode.InnerText)
    End Function

    <Fact>
    Public Sub AddWebRefusesBadNamesAndAddsAGoodOne()
        Dim oGui As MsgWorkerGUI = OpenConsole("AAA", "CCC")
        ' Answers pair up per step: Yes confirms the save prompt and OK closes the refusal that
        ' follows, four times over, then a last Yes saves BBB; each later step still finds an
        ' AddWeb dialog, so a refused name does not close it.
        Dim Yes As DialogResult = DialogResult.Yes, OK As DialogResult = DialogResult.OK
        Using oDriver As New FormDriver({Yes, OK, Yes, OK, Yes, OK, Yes, OK, Yes}, _
         AddWebStep(""), AddWebStep("BB-B"), AddWebStep("BaseURL"), AddWebStep("aaa"), AddWebStep("BBB"))
            oGui.btnAddWeb.PerformClick()
            ' aaa is refused as in use although the existing web is AAA, so names clash regardless
            ' of case; BaseURL is refused because it is also a setting name inside each web.
            Assert.Equal({"Save Changes?", "Web name cannot be blank", _
             "Save Changes?", "Web name must only contain A-Z, 0-9, _", _
             "Save Changes?", "BaseURL is a reserved word within the config file.  Please enter a different name.", _
             "Save Changes?", "Web name is already in use.  Please enter a different name.", _
             "Save Changes?"}, oDriver.Messages.ToArray)
        End Using
        ' The new web is placed in sorted order between AAA and CCC, becomes the selected web, and
        ' is saved with the default base URL.
        Assert.Equal({"AAA", "BBB", "CCC"}, oGui.cbWeb.Items.Cast(Of String).ToArray)
        Assert.Equal("BBB", oGui.cbWeb.Text)
        Assert.Equal("http://localhost", Setting("BBB", "BaseURL"))
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub EditsOfANewlyAddedWebAreSavedToItWhenSwitchingWebs()
        Dim oGui As MsgWorkerGUI = OpenConsole("AAA", "CCC")
        ' The first Yes saves the new web; the second answers the Save Changes? prompt raised by
        ' switching away with an unsaved edit.
        Using oDriver As New FormDriver({DialogResult.Yes, DialogResult.Yes}, AddWebStep("BBB"))
            oGui.btnAddWeb.PerformClick()
            oGui.txtBaseURL.Text = "http://edited/"
            ' With the webs sorted as AAA, BBB, CCC, index 2 is CCC; the edit made while BBB is
            ' shown must land on BBB, and AAA keeps its original URL.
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
        ' The first save is refused with one OK'd message listing both faults, the second gives
        ' Save Complete, and Revert's Discard Changes? is answered Yes.
        Using oDriver As New FormDriver({DialogResult.OK, DialogResult.OK, DialogResult.Yes})
            oGui.txtBaseURL.Text = ""
            oGui.nmReqPullTimeout.Value = 19
            oGui.btnSave.PerformClick()
            oGui.txtBaseURL.Text = "http://saved/"
            oGui.nmReqPullTimeout.Value = 20
            ' Log level index 2 is stored as 3, one more than the index, as the checks below show.
            oGui.cbLogLevel.SelectedIndex = 2
            oGui.btnSave.PerformClick()
            oGui.txtBaseURL.Text = "http://not-saved/"
            ' Revert reloads the web from the saved config, so the box shows the saved URL rather
            ' than the unsaved one.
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
        ' Index 1 is BBB, and a timeout of 10 is below the minimum of 20 that save enforces.
        oGui.cbWeb.SelectedIndex = 1
        ' A web whose fields are below their minimums can still be deleted.
        oGui.nmReqPullTimeout.Value = 10
        Using oDriver As New FormDriver({DialogResult.Yes, DialogResult.Yes})
            ' After the confirmed delete AAA is shown, so index 1 now means CCC; switching to it
            ' prompts to save, and the edit must go to AAA while CCC keeps its URL.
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
        ' Deleting the peer's config first means the later check proves the console wrote it.
        File.Delete(TestHome.PeerDir & "CTMPConfig.php")
        Directory.CreateDirectory(TestHome.Dir & "BaseRemoteFiles")
        File.Copy(TestHome.BinDir & "BaseRemoteFiles/CTMPConfig.php", TestHome.Dir & "BaseRemoteFiles/CTMPConfig.php", True)
        Dim oGui As MsgWorkerGUI = OpenConsole("WEB1")
        Using oDriver As New FormDriver({})
            oGui.btnConfigureDirectory.PerformClick()
            Assert.Equal({"Configuration complete - please delete CTInstall.php from the remote machine"}, oDriver.Messages.ToArray)
        End Using
        ' The same settings must appear both in the web's own PeerConfig copy and in the peer's
        ' folder.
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
        ' True when only Start is enabled; the File menu is opened on every call, so polling it
        ' with WaitFor picks up the change after a stop.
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
            ' Stopping only signals the service process, which ends later, so the test polls until
            ' Start is offered again.
            Assert.True(TestHome.WaitFor(fStartOffered))
            Assert.Empty(oDriver.Messages)
        End Using
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub SetServiceAccountChecksTheFieldsAndAddsTheUserToTheGroupsInTurn()
        Dim oGui As MsgWorkerGUI = OpenConsole("WEB1")
        Dim sOutput As String = String.Empty
        Dim fSetUser As Func(Of String, String, Action) = _
         Function(sUser, sPassword2) _
          Sub()
              Dim oSetRunAs As MainSetRunAs = Application.OpenForms.OfType(Of MainSetRunAs).Single
              oSetRunAs.rbNewLocalUser.Checked = True
              oSetRunAs.txtUser.Text = sUser
              oSetRunAs.txtPassword.Text = "pw1"
              oSetRunAs.txtPassword2.Text = sPassword2
              oSetRunAs.btnSetUser.PerformClick()
              sOutput = oSetRunAs.txtOutput.Text
          End Sub
        Dim Yes As DialogResult = DialogResult.Yes, OK As DialogResult = DialogResult.OK
        ' The first two steps are refused, each with Yes to confirm and OK to close the complaint;
        ' the third proceeds after its Yes, its last OK closes the grant error, and the fourth
        ' step closes the dialog.
        Using oDriver As New FormDriver({Yes, OK, Yes, OK, Yes, OK}, fSetUser("", "pw1"), fSetUser("svcuser", "pw2"), fSetUser("svcuser", "pw1"), _
         Sub() Application.OpenForms.OfType(Of MainSetRunAs).Single.Close())
            oGui.SetServiceAccountToolStripMenuItem.PerformClick()
            Dim sConfirm As String = "This operation will set the Messaging Peer service identity.  Proceed?"
            Assert.Equal({sConfirm, "Please provide a user name", sConfirm, "The two entered passwords do not match.  Please try again.", sConfirm}, _
             oDriver.Messages.Take(5).ToArray)
            ' The sixth message is the grant step's error, led by the operations it had reached;
            ' the output still lists each account step in order and ends with the completion line.
            Assert.StartsWith("Granting the Logon As Service right to user svcuser; Obtaining policy handle on local machine; ", oDriver.Messages(5))
        End Using
        Assert.Equal("Creating local user svcuser" & vbCrLf & _
         "Adding user svcuser to the CTSIPC_CliUsers group" & vbCrLf & _
         "Adding user svcuser to the CTSIPC_Actors group" & vbCrLf & _
         "Adding user svcuser to the local admins group" & vbCrLf & _
         "Granting the Logon As Service right to user svcuser" & vbCrLf & _
         "Processing complete.  Please review the output above for any errors.", sOutput)
        oGui.Dispose()
    End Sub

    <Fact>
    Public Sub TheHelpLinksAndAboutsLinkOpenTheBrowserAtTheirAddresses()
        Dim sBrowserDir As String = TestHome.Dir & "browser/"
        Directory.CreateDirectory(sBrowserDir)
        ' A fake browser script found first on PATH appends its arguments, one line per launch, to
        ' a file that the test reads back.
        File.WriteAllText(sBrowserDir & "iexplore", "#!/bin/sh" & vbLf & "echo ""$*"" >> " & sBrowserDir & "opened" & vbLf)
        Process.Start("chmod", "+x " & sBrowserDir & "iexplore").WaitForExit()
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", sBrowserDir & ":" & sPath)
        Dim oGui As MsgWorkerGUI = OpenConsole("WEB1")
        Try
            Using oDriver As New FormDriver({}, _
             Sub()
                 Dim oAbout As About = Application.OpenForms.OfType(Of About).Single
                 ' The link click is raised by invoking LinkLabel's non-public OnLinkClicked
                 ' through reflection with the label's first link, and then the About dialog is
                 ' closed.
                 GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                  .Invoke(oAbout.lblURL, {New LinkLabelLinkClickedEventArgs(oAbout.lblURL.Links(0))})
                 oAbout.btnOK.PerformClick()
             End Sub)
                oGui.OnlineManualToolStripMenuItem.PerformClick()
                oGui.WebsiteDocsToolStripMenuItem.PerformClick()
                oGui.DiscussionForumToolStripMenuItem.PerformClick()
                oGui.AboutToolStripMenuItem.PerformClick()
                Assert.Empty(oDriver.Messages)
            End Using
        Finally
            ' PATH is restored in Finally so that later tests find the real commands even when an
            ' assertion fails.
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
        ' The launches may finish after the clicks return, so the test waits for all four lines
        ' and compares them sorted, as their order is not fixed.
        Assert.True(TestHome.WaitFor(Function() File.Exists(sBrowserDir & "opened") AndAlso File.ReadAllLines(sBrowserDir & "opened").Length = 4))
        Assert.Equal({"-new http://forums.vendor.example", "-new http://www.obvezo.com", "-new http://www.vendor.example/All-Docs_ep_66.html", _
         "-new http://www.vendor.example/downloads/MsgPeerForPHPUsrGuide.pdf"}, File.ReadAllLines(sBrowserDir & "opened").OrderBy(Function(s) s))
        oGui.Dispose()
    End Sub

End Class
