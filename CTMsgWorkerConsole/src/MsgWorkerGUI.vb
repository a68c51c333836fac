' Windows Forms editor for the per-web settings in the peer service's XML config file, with menu
' commands that query, start and stop that Windows service and open help resources. The
' constructor works out the service root directory once. Every later config read or write loads
' bin\MsgPeerService.Config under that root afresh, takes the first WebSites element, and matches
' the child element whose name equals the web name, ignoring case. The cbWeb drop-down picks the
' web: LoadWebSettingsFromXML fills the controls, SaveWeb validates them and writes them back, and
' RemoveWeb deletes the element. Two flags connect the handlers: mbFormChanged marks unsaved edits
' and drives the save prompts, while mbNoOpChangeInProg is raised around changes made by code so
' they neither count as edits nor trigger the prompt again.
Imports CTMsgWorker
Imports System.Xml
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess
Imports RalneNo
Imports System.Runtime.InteropServices

Public Class MsgWorkerGUI
    ''' <summary>
    ''' Replaced by a new instance on every click of the start button.
    ''' </summary>
    Private WithEvents moMsgWorker As CTMsgWorker.MsgWorker
    ''' <summary>
    ''' Kept in fields only so their FormClosed handlers can dispose them, because a form shown with
    ''' ShowDialog is not disposed when it closes.
    ''' </summary>
    Private WithEvents moAbout As About
    ''' <summary>
    ''' When the add dialog closes, its FormClosed handler reloads the drop-down and selects the
    ''' name left in msAddWebReturnedWebName.
    ''' </summary>
    Private WithEvents moAddWeb As AddWeb
    Private WithEvents moMainSetRunAs As MainSetRunAs
    ''' <summary>
    ''' Name of a newly added web. It is cleared before each add dialog opens, so a non-empty value
    ''' after the dialog closes means a web was added and should be selected.
    ''' </summary>
    Private msAddWebReturnedWebName As String
    ''' <summary>
    ''' True when a control for the selected web has been edited since the last load or save. It is
    ''' checked before switching webs, adding, configuring or closing.
    ''' </summary>
    Private mbFormChanged As Boolean
    ''' <summary>
    ''' Raised while code itself changes the selection or control values. The change handlers then
    ''' skip marking edits, and cbWeb_SelectedIndexChanged skips prompting and loading.
    ''' </summary>
    Private mbNoOpChangeInProg As Boolean
    ''' <summary>
    ''' Index of the web whose values the controls currently hold, or -1 when there is none. It is
    ''' used to restore the selection on Cancel and to name the web to save when switching away.
    ''' </summary>
    Private miSelWebIndex As Integer
    ''' <summary>
    ''' Service root directory, ending in a backslash once the constructor succeeds.
    ''' msServiceDirectory gets the same value and is the base for the config file and the base
    ''' remote files.
    ''' </summary>
    Private msRootDirectory As String
    Private msServiceDirectory As String

    ''' <summary>
    ''' Nothing is turned into an empty string in both accessors, so readers can call Length or
    ''' ToUpper without a null check.
    ''' </summary>
    Friend Property AddWebReturnedWebName() As String
        Get
            If msAddWebReturnedWebName Is Nothing Then
                msAddWebReturnedWebName = String.Empty
            End If
            Return msAddWebReturnedWebName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            msAddWebReturnedWebName = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' sMsg records the step in progress so that a failure message names it.
        Dim sMsg As String = String.Empty
        Dim sComponent As String
        Try
            sComponent = String.Empty
            sMsg = "Reading registry for base settings"
            ' A failure anywhere in this block is only reported in a message box; the form still
            ' opens.
            msRootDirectory = Utils.GetCTMPHome(sComponent)
            sComponent = String.Empty
            sMsg = "Determining service directory name"
            msRootDirectory = msRootDirectory.Trim
            ' Guarantees a trailing backslash so later concatenations form valid paths. For
            ' example, C:\Peer becomes C:\Peer\, and the config file then resolves to
            ' C:\Peer\bin\MsgPeerService.Config.
            If (Not msRootDirectory.EndsWith("\")) Then
                msRootDirectory = msRootDirectory & "\"
            End If
            msServiceDirectory = msRootDirectory

            msAddWebReturnedWebName = String.Empty
            ' -1 means that no web has been loaded into the controls yet.
            miSelWebIndex = -1
        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        End Try

    End Sub

    Private Sub MsgWorkerGUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        LoadWebDropDown()
        If cbWeb.Items.Count > 0 Then
            ' Selecting index 0 raises cbWeb_SelectedIndexChanged, which loads that web because no
            ' edit is pending. Clearing mbFormChanged afterwards drops any edit marks raised while
            ' the controls were filled.
            cbWeb.SelectedIndex = 0
            miSelWebIndex = 0
            mbFormChanged = False
            cbWeb.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Prompts only when a selected web has unsaved edits. Cancel keeps the form open. Yes keeps it
    ''' open if the save fails on validation or an XML error. No closes without saving.
    ''' </summary>
    Private Sub MsgWorkerGUI_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Dim oDiagNoYes As DialogResult

        If mbFormChanged = True And cbWeb.SelectedIndex > -1 Then
            oDiagNoYes = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oDiagNoYes = Windows.Forms.DialogResult.Cancel Then
                e.Cancel = True
            ElseIf oDiagNoYes = Windows.Forms.DialogResult.Yes Then
                If Not SaveWeb(cbWeb.Text) Then
                    e.Cancel = True
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Modal forms are not disposed on close, so the About form is disposed here once it closes.
    ''' </summary>
    Private Sub moAbout_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moAbout.FormClosed

        moAbout.Dispose()

    End Sub

    ''' <summary>
    ''' Same disposal for the service account dialog after it closes.
    ''' </summary>
    Private Sub moMainSetRunAs_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moMainSetRunAs.FormClosed
        moMainSetRunAs.Dispose()

    End Sub

    ''' <summary>
    ''' Runs a worker inside this process. A fresh instance is created on each click and the
    ''' reference to the previous one is dropped.
    ''' </summary>
    Private Sub btnStartWorker_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartWorker.Click
        moMsgWorker = New CTMsgWorker.MsgWorker
        moMsgWorker.StartProcessing()
    End Sub

    ''' <summary>
    ''' Shows the current UTC time as milliseconds since the Unix epoch. DateDiff counts whole
    ''' seconds, so the value is always a multiple of 1000; a difference of 86401 seconds is shown
    ''' as 86401000.
    ''' </summary>
    Private Sub btnMS1970_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMS1970.Click
        Dim dtRefer As Date

        Dim dt1970 As Date

        dtRefer = Now.ToUniversalTime
        dt1970 = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim lDiffMS As Double
        lDiffMS = DateDiff(DateInterval.Second, dt1970, dtRefer) * 1000

        txt1970.Text = lDiffMS


    End Sub

    ''' <summary>
    ''' Fetches a fixed remote file through ClientUtility and writes its bytes to a fixed local
    ''' path, creating or overwriting that file. Nothing is written when no bytes come back.
    ''' </summary>
    Private Sub btnGetRemoteFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetRemoteFile.Click
        Dim oClientUtility As New ClientUtility
        Dim oRetVal As GetFileRetStruct

        oRetVal = oClientUtility.GetRemoteFile("Web1", "/foo/foo&bar.bmp")
        If oRetVal.FileBytes.Length > 0 Then
            Dim oFS As New FileStream("d:\foo.bmp", FileMode.Create)
            oFS.Write(oRetVal.FileBytes, 0, oRetVal.FileBytes.Length)
            oFS.Close()
            oFS.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Handles the File menu click, so the Start and Stop items are re-evaluated each time the menu
    ''' opens. Both start disabled, and at most one is enabled, and only if the service is found.
    ''' </summary>
    Private Sub FileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileToolStripMenuItem.Click

        Dim oCtrlr As ServiceProcess.ServiceController
        Dim sMsg As String = String.Empty
        Dim bFound As Boolean

        Try

            ' Both items are disabled before the lookup, so a failed lookup leaves both disabled.
            StartServiceToolStripMenuItem.Enabled = False
            StopServiceToolStripMenuItem.Enabled = False

            sMsg = "Ensuring that Message Peer service exists"
            ' Matches the service name case-insensitively by upper-casing both sides. A missing
            ' service leaves both items disabled.
            For Each oCtrlr In System.ServiceProcess.ServiceController.GetServices
                If oCtrlr.ServiceName.ToUpper = "CT Messaging Peer For PHP".ToUpper Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then
                sMsg = "Creating ServiceController instance for Message Peer Service"
                oCtrlr = New ServiceController("CT Messaging Peer For PHP")

                sMsg = "Checking status of Message Peer Service"
                ' Any status other than Stopped, including pending states such as StartPending,
                ' enables Stop. Start is enabled only for Stopped.
                If oCtrlr.Status <> ServiceControllerStatus.Stopped Then
                    StopServiceToolStripMenuItem.Enabled = True
                Else
                    StartServiceToolStripMenuItem.Enabled = True
                End If
            End If


        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        Finally
            Try
                ' Errors during disposal are swallowed so they cannot replace the message already
                ' shown.
                If Not (oCtrlr Is Nothing) Then
                    oCtrlr.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try



    End Sub

    ''' <summary>
    ''' Starts the service only from the Stopped state; any other state is reported by name instead.
    ''' Start returns once the request is issued, and Refresh only updates the cached status, so the
    ''' service may still be starting when this handler returns.
    ''' </summary>
    Private Sub StartServiceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartServiceToolStripMenuItem.Click

        Dim oCtrlr As ServiceProcess.ServiceController
        Dim sMsg As String = String.Empty

        Try

            sMsg = "Creating ServiceController instance for Message Peer Service"
            oCtrlr = New ServiceController("CT Messaging Peer For PHP")

            sMsg = "Checking status of Message Peer Service"
            If oCtrlr.Status = ServiceControllerStatus.Stopped Then

                ' The wait cursor is restored in Finally whether the start succeeds or throws.
                Me.Cursor = Cursors.WaitCursor

                sMsg = "Attempting to start Message Peer service"
                oCtrlr.Start()
                oCtrlr.Refresh()

            Else
                MessageBox.Show("Service state does not allow starting at this time: " & oCtrlr.Status.ToString)
            End If

        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        Finally

            Try
                Me.Cursor = Cursors.Default
                If Not (oCtrlr Is Nothing) Then
                    oCtrlr.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Requests a stop whenever the status is not Stopped, including pending states. When the
    ''' service is already stopped, it does nothing and shows no message.
    ''' </summary>
    Private Sub StopServiceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopServiceToolStripMenuItem.Click

        Dim oCtrlr As ServiceProcess.ServiceController
        Dim sMsg As String = String.Empty

        Try

            sMsg = "Creating ServiceController instance for Message Peer Service"
            oCtrlr = New ServiceController("CT Messaging Peer For PHP")

            sMsg = "Checking status of Message Peer Service"
            If oCtrlr.Status <> ServiceControllerStatus.Stopped Then

                Me.Cursor = Cursors.WaitCursor

                sMsg = "Attempting to stop Message Peer service"
                oCtrlr.Stop()
                oCtrlr.Refresh()
            End If

        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        Finally
            Try
                Me.Cursor = Cursors.Default
                If Not (oCtrlr Is Nothing) Then
                    oCtrlr.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try


    End Sub

    ''' <summary>
    ''' Opens the service account dialog modally; its FormClosed handler disposes it afterwards.
    ''' </summary>
    Private Sub SetServiceAccountToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetServiceAccountToolStripMenuItem.Click

        moMainSetRunAs = New MainSetRunAs
        moMainSetRunAs.ShowDialog()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click

        Me.Close()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click

        moAbout = New About
        moAbout.ShowDialog()

    End Sub

    ''' <summary>
    ''' Asks the shell to open the browser at the documentation address. Any launch failure is shown
    ''' to the user rather than thrown. The next two handlers follow the same pattern.
    ''' </summary>
    Private Sub OnlineManualToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OnlineManualToolStripMenuItem.Click
        Try
            Dim oInfo As New ProcessStartInfo
            oInfo.UseShellExecute = True
            oInfo.FileName = "iexplore"
            oInfo.Arguments = "-new http://www.vendor.example/downloads/MsgPeerForPHPUsrGuide.pdf"

            Process.Start(oInfo)

        Catch ex As Exception
            MessageBox.Show("Unable to start web browser to go to documentation web site; " & ex.Message)
        End Try
    End Sub

    Private Sub WebsiteDocsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WebsiteDocsToolStripMenuItem.Click

        Try
            Dim oInfo As New ProcessStartInfo
            oInfo.UseShellExecute = True
            oInfo.FileName = "iexplore"
            oInfo.Arguments = "-new http://www.vendor.example/All-Docs_ep_66.html"

            Process.Start(oInfo)

        Catch ex As Exception
            MessageBox.Show("Unable to start web browser to go to documentation web site; " & ex.Message)
        End Try

    End Sub

    Private Sub DiscussionForumToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DiscussionForumToolStripMenuItem.Click

        Try
            Dim oInfo As New ProcessStartInfo
            oInfo.UseShellExecute = True
            oInfo.FileName = "iexplore"
            oInfo.Arguments = "-new http://forums.vendor.example"

            Process.Start(oInfo)

        Catch ex As Exception
            MessageBox.Show("Unable to start web browser to go to discussion forum web site; " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passes a mailto address to the shell so the default mail client opens.
    ''' </summary>
    Private Sub EmailTechnicalSupportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EmailTechnicalSupportToolStripMenuItem.Click
        Try
            Process.Start("mailto:support@vendor.example")
        Catch ex As Exception
            MessageBox.Show("Unable to start email client; " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' When a name was reported, the drop-down is rebuilt from the config file and the matching
    ''' entry, compared case-insensitively, is selected. Rebuilding clears the list first, so if
    ''' nothing matches the selection stays -1 and the controls stay disabled. The flag stops the
    ''' normal selection handler, so the settings are loaded explicitly here.
    ''' </summary>
    Private Sub moAddWeb_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles moAddWeb.FormClosed
        Dim iPos As Integer

        If msAddWebReturnedWebName.Length > 0 Then
            mbNoOpChangeInProg = True
            LoadWebDropDown()
            For iPos = 0 To cbWeb.Items.Count - 1
                If CStr(cbWeb.Items(iPos)).ToUpper = msAddWebReturnedWebName.ToUpper Then
                    cbWeb.SelectedIndex = iPos
                    miSelWebIndex = iPos
                    Exit For
                End If
            Next
            If cbWeb.SelectedIndex > -1 Then LoadWebSettingsFromXML(CStr(cbWeb.Items(cbWeb.SelectedIndex)))
            mbNoOpChangeInProg = False
        End If

    End Sub

    ''' <summary>
    ''' Enables the settings controls only while a web is selected. On a change made by the user
    ''' with no pending edits, it loads the new web. With pending edits, it asks whether to save. At
    ''' that point the controls still hold the previous web's values, which is why Yes saves
    ''' cbWeb.Items(miSelWebIndex) rather than the new selection.
    ''' </summary>
    Private Sub cbWeb_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbWeb.SelectedIndexChanged

        Dim oDiagNoYes As DialogResult


        If cbWeb.SelectedIndex = -1 Then

            txtBaseURL.Enabled = False
            txtUserName.Enabled = False
            txtPassword.Enabled = False
            cbLogLevel.Enabled = False
            nmReqPullTimeout.Enabled = False
            nmRespPushTimeout.Enabled = False
            nmPeerFileRetention.Enabled = False
            nmLocalFileRetention.Enabled = False
        Else

            txtBaseURL.Enabled = True
            txtUserName.Enabled = True
            txtPassword.Enabled = True
            cbLogLevel.Enabled = True
            nmReqPullTimeout.Enabled = True
            nmRespPushTimeout.Enabled = True
            nmPeerFileRetention.Enabled = True
            nmLocalFileRetention.Enabled = True

            If cbWeb.SelectedIndex > -1 Then

                ' Changes that code makes under the flag stop here. This keeps the selection
                ' resets below from entering the prompt again.
                If mbNoOpChangeInProg = False Then
                    Dim sComponent As String = String.Empty
                    Dim sWebToSave As String

                    If mbFormChanged = False Then
                        mbNoOpChangeInProg = True
                        miSelWebIndex = cbWeb.SelectedIndex
                        LoadWebSettingsFromXML(cbWeb.Text)
                        mbFormChanged = False
                        mbNoOpChangeInProg = False
                    Else
                        ' Cancel puts back the old index. That assignment raises this handler
                        ' again, but with the flag set it only re-enables the controls. The edits
                        ' and mbFormChanged are left as they were.
                        oDiagNoYes = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If oDiagNoYes = Windows.Forms.DialogResult.Cancel Then
                            mbNoOpChangeInProg = True
                            cbWeb.SelectedIndex = miSelWebIndex
                            mbNoOpChangeInProg = False
                        ElseIf oDiagNoYes = Windows.Forms.DialogResult.No Then
                            ' No discards the edits by loading the newly selected web over them.
                            mbFormChanged = False
                            mbNoOpChangeInProg = True
                            miSelWebIndex = cbWeb.SelectedIndex
                            LoadWebSettingsFromXML(cbWeb.Text)
                            mbFormChanged = False
                            mbNoOpChangeInProg = False
                        ElseIf oDiagNoYes = Windows.Forms.DialogResult.Yes Then
                            sWebToSave = String.Empty
                            If cbWeb.SelectedIndex > -1 Then
                                sWebToSave = cbWeb.Items(miSelWebIndex).ToString
                            Else
                                Throw New Exception("Cannot identify web to save")
                            End If
                            ' When the save fails, its message has already been shown. The
                            ' selection then returns to the previous web so the unsaved edits stay
                            ' on screen.
                            If Not SaveWeb(sWebToSave) Then
                                mbNoOpChangeInProg = True
                                cbWeb.SelectedIndex = miSelWebIndex
                                mbNoOpChangeInProg = False
                            Else
                                mbFormChanged = False
                                mbNoOpChangeInProg = True
                                ' miSelWebIndex moves to the new selection only after the save,
                                ' because the save looked up the old web by this index.
                                miSelWebIndex = cbWeb.SelectedIndex
                                LoadWebSettingsFromXML(cbWeb.Text)
                                mbFormChanged = False
                                mbNoOpChangeInProg = False
                            End If
                        End If
                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Pending edits must be resolved before the add dialog opens. No reloads the current web to
    ''' discard them, and Yes requires a successful save. Cancel or a failed save leaves bGo False,
    ''' so the dialog does not open.
    ''' </summary>
    Private Sub btnAddWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddWeb.Click

        Dim bGo As Boolean
        Dim oDiagNoYes As DialogResult

        ' Cleared so that moAddWeb_FormClosed only reacts to a name set during this dialog.
        msAddWebReturnedWebName = String.Empty

        If mbFormChanged = False Or cbWeb.SelectedIndex = -1 Then
            bGo = True
        ElseIf mbFormChanged = True And cbWeb.SelectedIndex > -1 Then
            oDiagNoYes = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oDiagNoYes = Windows.Forms.DialogResult.No Then
                LoadWebSettingsFromXML(cbWeb.Text)
                bGo = True
            ElseIf oDiagNoYes = Windows.Forms.DialogResult.Yes Then
                If SaveWeb(cbWeb.Text) Then
                    bGo = True
                End If
            End If
        End If

        If bGo Then
            moAddWeb = New AddWeb(Me)
            moAddWeb.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected web from the config file after confirmation, then removes it from the
    ''' drop-down. The first remaining web is then selected and loaded explicitly, because the flag
    ''' stops the selection handler from loading it. With no webs left, the fields are blanked and
    ''' miSelWebIndex returns to -1.
    ''' </summary>
    Private Sub btnDeleteWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteWeb.Click

        Dim oDiagNoYes As DialogResult

        If cbWeb.SelectedIndex = -1 Then
            MessageBox.Show("Please select an application to delete")
            Exit Sub
        End If

        oDiagNoYes = MessageBox.Show("Are you sure you want to delete this web?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If Not oDiagNoYes = Windows.Forms.DialogResult.Yes Then
            Exit Sub
        End If

        If RemoveWeb(cbWeb.Text) Then
            cbWeb.Items.RemoveAt(cbWeb.SelectedIndex)
            If cbWeb.Items.Count > 0 Then
                mbNoOpChangeInProg = True
                cbWeb.SelectedIndex = 0
                miSelWebIndex = 0
                LoadWebSettingsFromXML(CStr(cbWeb.Items(0)))
                mbNoOpChangeInProg = False
            Else
                mbNoOpChangeInProg = True
                cbWeb.Text = String.Empty
                SetEmptyFieldValues()
                miSelWebIndex = -1
                mbNoOpChangeInProg = False
            End If
            ' Any pending edits belonged to the deleted web, so they are discarded.
            mbFormChanged = False
        End If

    End Sub

    ''' <summary>
    ''' Checks the inputs and saves pending edits. It then builds the per-web config file and
    ''' uploads it, followed by the other base files, to the peer's install script, and finally asks
    ''' the peer to validate. All missing-field messages are collected and shown together.
    ''' </summary>
    Private Sub btnConfigureDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureDirectory.Click

        Dim bRetVal As Boolean = True
        Dim sMsg As String
        Dim sErr As String = String.Empty

        sMsg = String.Empty

        If cbWeb.Text.Length = 0 Then
            sErr = sErr & "Please select a web from the drop-down" & Chr(13) & Chr(10)
            bRetVal = False
        End If

        If txtBaseURL.Text.Trim.Length = 0 Then
            sErr = sErr & "Please enter a base URL" & Chr(13) & Chr(10)
            bRetVal = False
        End If

        If txtUserName.Text.Trim.Length = 0 Then
            sErr = sErr & "Please enter a username" & Chr(13) & Chr(10)
            bRetVal = False
        End If

        If txtPassword.Text.Trim.Length = 0 Then
            sErr = sErr & "Please enter a password" & Chr(13) & Chr(10)
            bRetVal = False
        End If

        Dim sPeerWebConfigDir As String
        Dim sReadLine As String
        Dim sTargetUrl As String
        Dim sFileToPut As String
        Dim sPeerServerConfigurationfileToPut As String
        Dim sErrMsg As String = String.Empty
        ' The Open and DisposePending flags record which stream cleanup steps are still owed. The
        ' Catch block uses them to close and dispose only streams that were opened and not yet
        ' released.
        Dim bStreamReaderOpen As Boolean
        Dim bStreamReaderDisposePending As Boolean
        Dim bStreamWriterOpen As Boolean
        Dim bStreamWriterDisposePending As Boolean
        Dim oSR As StreamReader
        Dim oSW As StreamWriter
        Dim oWebUtil As WebUtils

        If Not bRetVal Then
            MessageBox.Show(sErr)
            Exit Sub
        End If

        ' Pending edits are saved first so the uploaded credentials match the config file. A
        ' failed save stops before anything is written or sent.
        If mbFormChanged Then
            If Not SaveWeb(cbWeb.Text) Then
                Exit Sub
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        Try

            sReadLine = String.Empty
            sErrMsg = String.Empty
            sTargetUrl = String.Empty

            'Ensures the existence of a subdirectory named the same as the web in 
            'the Message Peer Services folder
            sPeerWebConfigDir = msServiceDirectory & cbWeb.Text & "\PeerConfig"
            ' The per-web folder sits under the service directory; a web named Web1 gives <service
            ' dir>Web1\PeerConfig. CreateDirectory also creates any missing parent folders.
            If Not Directory.Exists(sPeerWebConfigDir) Then
                sMsg = "Creating " & sPeerWebConfigDir & " directory"
                Directory.CreateDirectory(sPeerWebConfigDir)
            End If

            'Open source file for reading (e.g. d:\cts99dev\BaseRemoteFiles\CTMPConfig.php)
            'Note path for the source file, but filename goes to the PeerConfig directory
            Dim sBaseRemoteFilesPath As String

            ' The base file is read from this shared folder, while the per-web copy is written to
            ' the PeerConfig folder.
            sBaseRemoteFilesPath = msServiceDirectory & "BaseRemoteFiles\"
            sPeerServerConfigurationfileToPut = sBaseRemoteFilesPath & "\CTMPConfig.php"
            sMsg = "Reading base config settings from " & sPeerServerConfigurationfileToPut
            oSR = New StreamReader(sPeerServerConfigurationfileToPut)
            bStreamReaderOpen = True
            bStreamReaderDisposePending = True

            'Open destination file for creation and writing
            'ex: d:\cts99dev\CTPeer\Web1\PeerConfig\CTMPConfig.php
            sFileToPut = sPeerWebConfigDir & "\CTMPConfig.php"
            sMsg = "Writing config settings to " & sFileToPut
            ' False means overwrite, so each run rebuilds the per-web file from the base file
            ' instead of appending to an earlier copy.
            oSW = New StreamWriter(sFileToPut, False)
            bStreamWriterOpen = True
            bStreamWriterDisposePending = True

            'Write the peer config file
            While oSR.EndOfStream = False
                ' Copies the base file line by line. Because WriteLine supplies its own line
                ' endings, the copy's line endings may differ from the source's.
                sReadLine = oSR.ReadLine
                oSW.WriteLine(sReadLine)
            End While

            'Close the base config file reader
            oSR.Close()
            ' Each flag is cleared right after its step, so a later failure does not close or
            ' dispose the reader a second time.
            bStreamReaderOpen = False
            oSR.Dispose()
            bStreamReaderDisposePending = False

            'Write the UN/PWD/Alert email to the config file
            oSW.WriteLine("adminmailrecip = " & Me.txtAlertEmail.Text.Trim)
            ' These setting lines follow the copied base content, so they end the file. Values are
            ' trimmed, as in SaveWeb.
            oSW.WriteLine("username = " & Me.txtUserName.Text.Trim)
            oSW.WriteLine("password = " & Me.txtPassword.Text.Trim)

            'Close the peer config file writer
            oSW.Close()
            bStreamWriterOpen = False
            oSW.Dispose()
            bStreamWriterDisposePending = False

            'Push the config file to the remote peer
            sMsg = "Pushing " & sFileToPut & " file to remote peer"

            ' The script URL is the base URL with a trailing slash ensured. A base ending in /peer
            ' gives /peer/CTInstall.php, and a base already ending in / does not get a doubled
            ' slash.
            sTargetUrl = txtBaseURL.Text.Trim
            If (Not sTargetUrl.EndsWith("/")) Then
                sTargetUrl = sTargetUrl & "/"
            End If
            sTargetUrl = sTargetUrl & "CTInstall.php"

            oWebUtil = New WebUtils
            ' On failure, the text in sErrMsg is thrown so the Catch block shows it together with
            ' the step named in sMsg.
            If Not oWebUtil.PushInstallFile(sFileToPut, sTargetUrl, sErrMsg) Then
                Throw New Exception(sErrMsg)
            End If
            oWebUtil.Dispose()

            'Get a list of the rest of the files to push to remote peer
            sMsg = "Getting directory listing of " & sBaseRemoteFilesPath & " directory"
            Dim sFiles As String()
            Dim sFile As String
            ' Lists only the top-level files of the base folder. The base config file is skipped
            ' because its per-web copy was already sent. CTInstall.php is skipped because it is
            ' the script receiving the uploads. The file-name endings are compared
            ' case-insensitively.
            sFiles = Directory.GetFiles(sBaseRemoteFilesPath)
            sFile = String.Empty
            For Each sFile In sFiles
                If (Not sFile.ToLower.EndsWith("CTMPConfig.php".ToLower)) _
                   And (Not sFile.ToLower.EndsWith("CTInstall.php".ToLower)) Then
                    sMsg = "Pushing " & sFile & " file to remote peer"
                    ' A separate WebUtils instance is created and disposed for each file.
                    oWebUtil = New WebUtils
                    If Not oWebUtil.PushInstallFile(sFile, sTargetUrl, sErrMsg) Then
                        Throw New Exception(sErrMsg)
                    End If
                    oWebUtil.Dispose()
                End If
            Next

            'Make the call to validate the peer config on the remote peer
            sMsg = "Making call to validate remote peer setup"
            oWebUtil = New WebUtils
            ' The literal VALIDATION is passed in place of a file path. After all files are sent,
            ' it asks the same script to check the peer setup.
            If Not oWebUtil.PushInstallFile("VALIDATION", sTargetUrl, sErrMsg) Then
                Throw New Exception(sErrMsg)
            End If
            oWebUtil.Dispose()

            MessageBox.Show("Configuration complete - please delete CTInstall.php from the remote machine")

        Catch ex As Exception
            sErrMsg = ex.Message
            ' A 404 in the message is taken to mean the install script was not found, so a hint
            ' about its location and URL case is added.
            If sErrMsg.IndexOf("404") >= 0 Then
                sErrMsg = sErrMsg & Chr(13) & Chr(10) & "Please ensure that CTInstall.php is present in the target directory on the remote machine." & Chr(13) & Chr(10) & "Also note that URLs may be case-sensitive"
            End If
            MessageBox.Show(sMsg & "; " & sErrMsg)
            ' The stream flags decide which cleanup is still needed. Errors during this cleanup
            ' are swallowed so the message already shown stands.
            Try
                If Not oWebUtil Is Nothing Then
                    oWebUtil.Dispose()
                End If
                If bStreamReaderOpen = True Then
                    oSR.Close()
                End If
                If bStreamReaderDisposePending Then
                    oSR.Dispose()
                End If
                If bStreamWriterOpen Then
                    oSW.Close()
                End If
                If bStreamWriterDisposePending Then
                    oSW.Dispose()
                End If
            Catch exInner As Exception
            End Try
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' SaveWeb itself clears mbFormChanged on success; the message only tells the user that the
    ''' save worked.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If cbWeb.SelectedIndex > -1 Then
            If SaveWeb(cbWeb.Text) Then
                MessageBox.Show("Save Complete")
                mbFormChanged = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reverting reloads the selected web from the config file, which also clears mbFormChanged.
    ''' </summary>
    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        Dim oDiagNoYes As DialogResult

        If cbWeb.SelectedIndex > -1 Then
            oDiagNoYes = MessageBox.Show("Discard Changes?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oDiagNoYes = Windows.Forms.DialogResult.No Then
                Exit Sub
            Else
                LoadWebSettingsFromXML(cbWeb.Text)
                mbFormChanged = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Marks the form changed only for user edits while a web is selected. The same test is
    ''' repeated in the handlers below.
    ''' </summary>
    Private Sub txtBaseURL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBaseURL.TextChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub txtUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.TextChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub txtAlertEmail_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAlertEmail.TextChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub cbLogLevel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLogLevel.SelectedIndexChanged
        ' Also ignores the -1 selection that SetEmptyFieldValues sets.
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 And cbLogLevel.SelectedIndex > -1 Then
            mbFormChanged = True
        End If

    End Sub

    Private Sub nmReqPullTimeout_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmReqPullTimeout.ValueChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub nmRespPushTimeout_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmRespPushTimeout.ValueChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub nmPeerFileRetention_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmPeerFileRetention.ValueChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    Private Sub nmLocalFileRetention_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmLocalFileRetention.ValueChanged
        If Not mbNoOpChangeInProg And cbWeb.SelectedIndex > -1 Then
            mbFormChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the drop-down from the web names in the config file. The list is cleared first, so
    ''' a failed read leaves it empty.
    ''' </summary>
    Private Sub LoadWebDropDown()
        Dim sMsg As String = String.Empty
        Dim sComponent As String
        Dim oList As ArrayList
        Dim sWeb As String


        cbWeb.Items.Clear()
        Try

            sComponent = String.Empty
            sMsg = "Getting list of web names from config file"
            oList = Utils.GetWebNamesFromConfig(False, sComponent)

            ' A non-empty sComponent after the call is treated as an error message.
            If sComponent.Length > 0 Then
                Throw New Exception(sComponent)
            End If

            ' The names are sorted before they are added, so drop-down indexes follow sorted order
            ' rather than file order.
            If oList.Count > 1 Then
                oList.Sort()
            End If

            sWeb = String.Empty
            For Each sWeb In oList
                cbWeb.Items.Add(sWeb)
            Next

        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Blanks the settings controls. The caller raises mbNoOpChangeInProg around this, so these
    ''' changes do not count as edits.
    ''' </summary>
    Private Sub SetEmptyFieldValues()

        txtBaseURL.Text = String.Empty
        txtUserName.Text = String.Empty
        txtPassword.Text = String.Empty
        cbLogLevel.SelectedIndex = -1
        nmReqPullTimeout.Value = 0
        nmRespPushTimeout.Value = 0
        nmPeerFileRetention.Value = 0
        nmLocalFileRetention.Value = 0

    End Sub

    ''' <summary>
    ''' Collects every validation problem into one message. If any was found, it returns False,
    ''' because Exit Function leaves bReturnValue at its default. Request pull timeout must be at
    ''' least MINREQRETRTIMEOUTSECONDS; the other three numeric values only need to be non-zero.
    ''' </summary>
    Private Function ValidateWebForSave() As Boolean

        Dim bReturnValue As Boolean
        Dim sErr As String = String.Empty
        Dim iLocalFileRetention As Integer
        Dim iPeerFileRetention As Integer
        Dim iReqTo As Integer
        Dim iRespTo As Integer

        If txtBaseURL.Text.Trim.Length = 0 Then
            sErr = sErr & "Please enter a base URL" & Chr(13) & Chr(10)
        End If

        If txtUserName.Text.Trim.Length = 0 Then
            sErr = sErr & "Please enter a user name" & Chr(13) & Chr(10)
        End If

        If txtPassword.Text.Trim.Length = 0 Then
            sErr = sErr & "Please enter a password" & Chr(13) & Chr(10)
        End If

        If cbLogLevel.SelectedIndex = -1 Then
            sErr = sErr & "Please select a log level" & Chr(13) & Chr(10)
        End If

        Try
            ' A conversion failure leaves the value at 0, which then fails the check below. The
            ' same holds for the three checks that follow.
            iReqTo = Convert.ToInt32(nmReqPullTimeout.Value)
        Catch ex As Exception
        End Try
        If iReqTo < CTMsgWorker.Constants.MINREQRETRTIMEOUTSECONDS Then
            sErr = sErr & "Please enter a request pull timeout greater than or equal to " & CTMsgWorker.Constants.MINREQRETRTIMEOUTSECONDS & Chr(13) & Chr(10)
        End If

        Try
            iRespTo = Convert.ToInt32(nmRespPushTimeout.Value)
        Catch ex As Exception
        End Try
        If iRespTo = 0 Then
            sErr = sErr & "Please enter a response push timeout" & Chr(13) & Chr(10)
        End If

        Try
            iPeerFileRetention = Convert.ToInt32(nmPeerFileRetention.Value)
        Catch ex As Exception
        End Try
        If iPeerFileRetention = 0 Then
            sErr = sErr & "Please enter a peer file retention period" & Chr(13) & Chr(10)
        End If

        Try
            iLocalFileRetention = Convert.ToInt32(nmLocalFileRetention.Value)
        Catch ex As Exception
        End Try
        If iLocalFileRetention = 0 Then
            sErr = sErr & "Please enter a local file retention period" & Chr(13) & Chr(10)
        End If

        If sErr.Length > 0 Then
            MessageBox.Show(sErr)
            Exit Function
        End If

        bReturnValue = True
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Validates, then rewrites the matching web element in the config file from the controls.
    ''' Returns True only when an element with that name was found and the file saved. With no
    ''' match, it returns False without a message, and any load, format or save error is shown and
    ''' also returns False. Child elements the form does not know are left untouched.
    ''' </summary>
    Private Function SaveWeb(ByVal sWeb As String) As Boolean
        Dim bReturnValue As Boolean
        Dim sMsg As String = String.Empty
        Dim sComponent As String
        Dim i As Integer
        Dim iNode As Integer
        Dim iLogLevel As Integer
        Dim iFileRetention As Integer
        Dim iReqTo As Integer
        Dim iRespTo As Integer

        ' Any validation failure has already been shown by ValidateWebForSave.
        If Not ValidateWebForSave() Then Return bReturnValue

        Try

            Dim oXMLDoc As New XmlDocument
            Dim sFileName As String

            sFileName = msServiceDirectory & "bin\MsgPeerService.Config"
            sMsg = "Loading XML from " & sFileName
            ' Whitespace is not preserved, so saving may change the file's indentation and blank
            ' lines.
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFileName)

            sMsg = "Finding WebSites node in XML doc"
            ' Only the first WebSites element is used. Its element children are the webs, each
            ' element named by the web name itself.
            Dim oWebSites As XmlNodeList = oXMLDoc.GetElementsByTagName("WebSites")
            If oWebSites.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            sMsg = "Updating nodes in XML file"

            Dim oWebSitesNode As XmlNode = oWebSites.Item(0)
            Dim oSiteNodes As XmlNodeList = oWebSitesNode.ChildNodes
            Dim oSiteNode As XmlNode
            Dim oWebNodes As XmlNodeList
            Dim oWebNode As XmlNode
            For i = 0 To oSiteNodes.Count - 1
                oSiteNode = oSiteNodes.Item(i)
                If oSiteNode.NodeType = XmlNodeType.Element Then
                    If oSiteNode.Name.ToUpper = sWeb.ToUpper Then
                        oWebNodes = oSiteNode.ChildNodes
                        For iNode = 0 To oWebNodes.Count - 1
                            oWebNode = oWebNodes.Item(iNode)
                            If oWebNode.NodeType = XmlNodeType.Element Then
                                If oWebNode.Name.ToUpper = "BaseURL".ToUpper Then
                                    oWebNode.InnerText = txtBaseURL.Text.Trim
                                ElseIf oWebNode.Name.ToUpper = "LogLevel".ToUpper Then
                                    ' The stored log level is the combo index plus one, clamped
                                    ' between Errors and DetailedDebug, so index 2 is written as 3
                                    ' when 3 lies in that range. LoadWebSettingsFromXML applies
                                    ' the inverse, subtracting one.
                                    iLogLevel = cbLogLevel.SelectedIndex + 1
                                    If iLogLevel < CTMsgWorker.Constants.LogLevel.Errors Then
                                        iLogLevel = CTMsgWorker.Constants.LogLevel.Errors
                                    End If
                                    If iLogLevel > CTMsgWorker.Constants.LogLevel.DetailedDebug Then
                                        iLogLevel = CTMsgWorker.Constants.LogLevel.DetailedDebug
                                    End If
                                    oWebNode.InnerText = iLogLevel
                                ElseIf oWebNode.Name.ToUpper = "ReqPullTimeout".ToUpper Then
                                    iReqTo = 0
                                    Try
                                        iReqTo = Convert.ToInt32(nmReqPullTimeout.Value)
                                    Catch ex As Exception
                                    End Try
                                    ' Values below 1 are replaced by the default constant before
                                    ' writing, the same fallback that loading applies. The same
                                    ' rule is used for the response timeout and both retention
                                    ' periods below.
                                    If iReqTo < 1 Then
                                        iReqTo = CTMsgWorker.Constants.DEFAULTREQPULLTIMEOUT
                                        oWebNode.InnerText = CStr(iReqTo)
                                    Else
                                        oWebNode.InnerText = CStr(iReqTo)
                                    End If
                                ElseIf oWebNode.Name.ToUpper = "RespPushTimeout".ToUpper Then
                                    iRespTo = 0
                                    Try
                                        iRespTo = Convert.ToInt32(nmRespPushTimeout.Value)
                                    Catch ex As Exception
                                    End Try
                                    If iRespTo < 1 Then
                                        iRespTo = CTMsgWorker.Constants.DEFAULTRESPPUSHTIMEOUT
                                        oWebNode.InnerText = CStr(iRespTo)
                                    Else
                                        oWebNode.InnerText = CStr(iRespTo)
                                    End If
                                ElseIf oWebNode.Name.ToUpper = "Username".ToUpper Then
                                    oWebNode.InnerText = txtUserName.Text.Trim
                                ElseIf oWebNode.Name.ToUpper = "Password".ToUpper Then
                                    oWebNode.InnerText = txtPassword.Text.Trim
                                ElseIf oWebNode.Name.ToUpper = "AlertEmail".ToUpper Then
                                    oWebNode.InnerText = txtAlertEmail.Text.Trim
                                ElseIf oWebNode.Name.ToUpper = "PeerFileRetentionDays".ToUpper Then
                                    iFileRetention = 0
                                    Try
                                        iFileRetention = Convert.ToInt32(nmPeerFileRetention.Value)
                                    Catch ex As Exception
                                    End Try
                                    If iFileRetention < 1 Then
                                        oWebNode.InnerText = CStr(CTMsgWorker.Constants.DEFAULTPEERRETDAYS)
                                    Else
                                        oWebNode.InnerText = iFileRetention
                                    End If
                                ElseIf oWebNode.Name.ToUpper = "LocalFileRetentionDays".ToUpper Then
                                    iFileRetention = 0
                                    Try
                                        iFileRetention = Convert.ToInt32(nmLocalFileRetention.Value)
                                    Catch ex As Exception
                                    End Try
                                    If iFileRetention < 1 Then
                                        oWebNode.InnerText = CStr(CTMsgWorker.Constants.DEFAULTLOCALRETDAYS)
                                    Else
                                        oWebNode.InnerText = iFileRetention
                                    End If
                                End If
                            End If
                        Next
                        sMsg = "Saving the XML file"
                        ' The file is saved as soon as the first matching web is updated, so any
                        ' later element with the same name is never visited.
                        oXMLDoc.Save(sFileName)
                        Me.mbFormChanged = False
                        bReturnValue = True
                        Exit For
                    End If
                End If

            Next

        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        End Try

        Return bReturnValue

    End Function


    ''' <summary>
    ''' Fills the controls from the named web's element. A log level that fails to convert starts at
    ''' Errors and is clamped into the Errors to DetailedDebug range. Timeouts and retention periods
    ''' below 1 use the default constants. An element missing from the web leaves its control
    ''' unchanged. Errors are shown rather than thrown.
    ''' </summary>
    Private Sub LoadWebSettingsFromXML(ByVal sWeb As String)


        Dim sMsg As String = String.Empty
        Dim i As Integer
        Dim iNode As Integer
        Dim iFileRetention As Integer
        Dim iLogLevel As Integer
        Dim iReqTo As Integer
        Dim iRespTo As Integer

        Try

            Dim oXMLDoc As New XmlDocument
            Dim sFileName As String

            sFileName = msServiceDirectory & "bin\MsgPeerService.Config"
            sMsg = "Loading XML from " & sFileName
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFileName)

            sMsg = "Finding WebSites node in XML doc"
            Dim oWebSites As XmlNodeList = oXMLDoc.GetElementsByTagName("WebSites")
            If oWebSites.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            sMsg = "Loading nodes from XML file"

            Dim oWebSitesNode As XmlNode = oWebSites.Item(0)
            Dim oSiteNodes As XmlNodeList = oWebSitesNode.ChildNodes
            Dim oSiteNode As XmlNode
            Dim oWebNodes As XmlNodeList
            Dim oWebNode As XmlNode
            For i = 0 To oSiteNodes.Count - 1
                oSiteNode = oSiteNodes.Item(i)
                If oSiteNode.NodeType = XmlNodeType.Element Then
                    ' Same case-insensitive lookup of the first matching web element as in
                    ' SaveWeb.
                    If oSiteNode.Name.ToUpper = sWeb.ToUpper Then
                        oWebNodes = oSiteNode.ChildNodes
                        For iNode = 0 To oWebNodes.Count - 1
                            oWebNode = oWebNodes.Item(iNode)
                            If oWebNode.NodeType = XmlNodeType.Element Then
                                If oWebNode.Name.ToUpper = "BaseURL".ToUpper Then
                                    Me.txtBaseURL.Text = oWebNode.InnerText.Trim
                                ElseIf oWebNode.Name.ToUpper = "LogLevel".ToUpper Then
                                    iLogLevel = CTMsgWorker.Constants.LogLevel.Errors
                                    Try
                                        iLogLevel = Convert.ToInt32(oWebNode.InnerText.Trim)
                                    Catch ex As Exception
                                    End Try
                                    If iLogLevel < CTMsgWorker.Constants.LogLevel.Errors Then
                                        iLogLevel = CTMsgWorker.Constants.LogLevel.Errors
                                    End If
                                    If iLogLevel > CTMsgWorker.Constants.LogLevel.DetailedDebug Then
                                        iLogLevel = CTMsgWorker.Constants.LogLevel.DetailedDebug
                                    End If
                                    ' Inverse of SaveWeb's mapping: level 3 selects combo index 2.
                                    Me.cbLogLevel.SelectedIndex = iLogLevel - 1
                                ElseIf oWebNode.Name.ToUpper = "ReqPullTimeout".ToUpper Then
                                    iReqTo = 0
                                    Try
                                        iReqTo = Convert.ToInt32(oWebNode.InnerText.Trim)
                                    Catch ex As Exception
                                    End Try
                                    If iReqTo < 1 Then
                                        iReqTo = CTMsgWorker.Constants.DEFAULTREQPULLTIMEOUT
                                    End If
                                    ' Setting Value outside the control's Minimum and Maximum
                                    ' throws. The outer Catch then ends the load with a message,
                                    ' and any elements after this one are not read.
                                    Me.nmReqPullTimeout.Value = iReqTo
                                ElseIf oWebNode.Name.ToUpper = "RespPushTimeout".ToUpper Then
                                    iRespTo = 0
                                    Try
                                        iRespTo = Convert.ToInt32(oWebNode.InnerText.Trim)
                                    Catch ex As Exception
                                    End Try
                                    If iRespTo < 1 Then
                                        iRespTo = CTMsgWorker.Constants.DEFAULTRESPPUSHTIMEOUT
                                    End If
                                    Me.nmRespPushTimeout.Value = iRespTo
                                ElseIf oWebNode.Name.ToUpper = "Username".ToUpper Then
                                    Me.txtUserName.Text = oWebNode.InnerText.Trim
                                ElseIf oWebNode.Name.ToUpper = "Password".ToUpper Then
                                    Me.txtPassword.Text = oWebNode.InnerText.Trim
                                ElseIf oWebNode.Name.ToUpper = "AlertEmail".ToUpper Then
                                    Me.txtAlertEmail.Text = oWebNode.InnerText.Trim
                                ElseIf oWebNode.Name.ToUpper = "PeerFileRetentionDays".ToUpper Then
                                    iFileRetention = 0
                                    Try
                                        iFileRetention = Convert.ToInt32(oWebNode.InnerText.Trim)
                                    Catch ex As Exception
                                    End Try
                                    If iFileRetention < 1 Then
                                        iFileRetention = CTMsgWorker.Constants.DEFAULTPEERRETDAYS
                                    End If
                                    Me.nmPeerFileRetention.Value = iFileRetention
                                ElseIf oWebNode.Name.ToUpper = "LocalFileRetentionDays".ToUpper Then
                                    iFileRetention = 0
                                    Try
                                        iFileRetention = Convert.ToInt32(oWebNode.InnerText.Trim)
                                    Catch ex As Exception
                                    End Try
                                    If iFileRetention < 1 Then
                                        iFileRetention = CTMsgWorker.Constants.DEFAULTLOCALRETDAYS
                                    End If
                                    Me.nmLocalFileRetention.Value = iFileRetention
                                End If
                            End If
                        Next
                        Exit For
                    End If
                End If

            Next

        Catch ex As Exception
            MessageBox.Show("Error loading config settings; " & sMsg & "; " & ex.Message)
        End Try

        ' Cleared in every case, so the value-changed handlers fired while filling the controls
        ' leave no pending-edit mark.
        mbFormChanged = False

    End Sub

    ''' <summary>
    ''' Deletes the first web element whose name matches, ignoring case, and saves the file. Returns
    ''' True whenever the file loads and has a WebSites element, even if no web matched; in that
    ''' case nothing is saved. Errors are shown and return False.
    ''' </summary>
    Private Function RemoveWeb(ByVal sWeb As String) As Boolean

        Dim bReturnValue As Boolean
        Dim sMsg As String = String.Empty
        Dim iNode As Integer

        Try

            Dim oXMLDoc As New XmlDocument
            Dim sFileName As String

            sFileName = msServiceDirectory & "bin\MsgPeerService.Config"
            sMsg = "Loading XML from " & sFileName
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFileName)

            sMsg = "Finding WebSites node in XML doc"
            Dim oWebSites As XmlNodeList = oXMLDoc.GetElementsByTagName("WebSites")
            If oWebSites.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            sMsg = "Removing node from XML file"

            Dim oWebSitesNode As XmlNode = oWebSites.Item(0)
            Dim oSiteNodes As XmlNodeList = oWebSitesNode.ChildNodes
            Dim oSiteNode As XmlNode
            For iNode = 0 To oSiteNodes.Count - 1
                oSiteNode = oSiteNodes.Item(iNode)
                If oSiteNode.NodeType = XmlNodeType.Element Then
                    If oSiteNode.Name.ToUpper = sWeb.ToUpper Then
                        ' Exit For follows straight away, because removing a child changes the
                        ' live ChildNodes list being indexed.
                        oWebSitesNode.RemoveChild(oSiteNode)
                        sMsg = "Saving the XML file"
                        oXMLDoc.Save(sFileName)
                        Exit For
                    End If
                End If
            Next
            bReturnValue = True

        Catch ex As Exception
            MessageBox.Show(sMsg & "; " & ex.Message)
        End Try

        Return bReturnValue

    End Function

End Class
