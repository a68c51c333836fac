''' <summary>
''' A dialog that adds a new website entry to the service's XML config file. Save asks for
''' confirmation and validates the typed name. It then builds an element with default settings for
''' that name, appends it under the first WebSites element, saves the file and passes the trimmed
''' name back to the parent form. The parent form from the constructor is kept only for reporting
''' that result. The shared reserved-name list is also reachable from other code in the project.
''' </summary>
Public Class AddWeb
    ''' <summary>
    ''' The parent's AddWebReturnedWebName is set only after a successful save, so closing any other
    ''' way leaves it untouched.
    ''' </summary>
    Private moParentForm As MsgWorkerGUI
    Public Sub New(ByRef oParentForm As MsgWorkerGUI)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        moParentForm = oParentForm
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim oResult As DialogResult
        ' Yes validates and saves, No closes without saving, and Cancel leaves the dialog open for
        ' more editing.
        oResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If oResult = Windows.Forms.DialogResult.No Then
            Me.Close()
        ElseIf oResult = Windows.Forms.DialogResult.Yes Then
            If ValidateWebName() Then
                ' sCurrStep is updated before each stage so that the catch message names the stage
                ' that failed.
                Dim sCurrStep As String = String.Empty
                Dim sHomeErrors As String = String.Empty
                Try
                    Dim oXMLDoc As New System.Xml.XmlDocument
                    sCurrStep = "Reading registry for base settings"
                    Dim sCTMPHome As String = Utils.GetCTMPHome(sHomeErrors)
                    ' Any error text from GetCTMPHome is discarded, so a bad home path only shows
                    ' up when the file fails to load.
                    sHomeErrors = String.Empty

                    sCurrStep = "Determining service directory name"
                    sCTMPHome = sCTMPHome.Trim
                    ' Adds a trailing backslash when missing, e.g. "C:\CTMP" becomes "C:\CTMP\"
                    ' and the path becomes "C:\CTMP\bin\MsgPeerService.Config".
                    If Not sCTMPHome.EndsWith("\") Then sCTMPHome += "\"
                    Dim sFilePath As String = sCTMPHome + "bin\MsgPeerService.Config"

                    sCurrStep = "Loading XML from " & sFilePath
                    oXMLDoc.PreserveWhitespace = False
                    oXMLDoc.Load(sFilePath)

                    sCurrStep = "Finding WebSites node in XML doc"
                    Dim oNodeList As System.Xml.XmlNodeList = oXMLDoc.GetElementsByTagName("WebSites")
                    ' Stops before anything is changed when the file has no WebSites element.
                    If oNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")

                    sCurrStep = "Getting reference to websites node in XML file"
                    ' When several WebSites elements exist, only the first receives the new entry.
                    Dim oMainNode As System.Xml.XmlNode = oNodeList(0)

                    Dim oNodeStr As New System.Text.StringBuilder
                    ' The web name becomes the element tag itself, which is why validation limits
                    ' it to letters, digits and underscore and rejects reserved tag names.
                    oNodeStr.AppendLine("<" & txtWebName.Text.Trim & ">")
                    oNodeStr.AppendLine("<BaseURL>http://localhost</BaseURL>")
                    oNodeStr.AppendLine("<LogLevel>" & CTMsgWorker.Constants.LogLevel.DetailedDebug & "</LogLevel>")
                    oNodeStr.AppendLine("<ReqPullTimeout>" & CTMsgWorker.Constants.DEFAULTREQPULLTIMEOUT & "</ReqPullTimeout>")
                    oNodeStr.AppendLine("<RespPushTimeout>" & CTMsgWorker.Constants.DEFAULTRESPPUSHTIMEOUT & "</RespPushTimeout>")
                    oNodeStr.AppendLine("<Username>obvezo</Username>")
                    oNodeStr.AppendLine("<Password>YOUR_PASSWORD</Password>")
                    oNodeStr.AppendLine("<AlertEmail></AlertEmail>")
                    oNodeStr.AppendLine("<PeerFileRetentionDays>" & CTMsgWorker.Constants.DEFAULTPEERRETDAYS & "</PeerFileRetentionDays>")
                    oNodeStr.AppendLine("<LocalFileRetentionDays>" & CTMsgWorker.Constants.DEFAULTLOCALRETDAYS & "</LocalFileRetentionDays>")
                    oNodeStr.AppendLine("</" & txtWebName.Text.Trim & ">")

                    sCurrStep = "Parsing XML for new XML node"
                    Dim oXMLToAdd As New System.Xml.XmlDocument
                    ' The fragment is parsed in its own document, so it must be imported into
                    ' oXMLDoc before AppendChild will accept it.
                    oXMLToAdd.LoadXml(oNodeStr.ToString)

                    sCurrStep = "Adding new XML node to document"
                    oMainNode.AppendChild(oXMLDoc.ImportNode(oXMLToAdd.DocumentElement, True))

                    sCurrStep = "Saving changes to the XML document"
                    ' Save overwrites the original file; if it throws, the parent is not updated
                    ' and the dialog stays open.
                    oXMLDoc.Save(sFilePath)
                    moParentForm.AddWebReturnedWebName = txtWebName.Text.Trim
                    Me.Close()
                Catch ex As Exception
                    MessageBox.Show("Error saving changes: " & sCurrStep & "; " & ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes; each rejection shows its own message, and an
    ''' exception while reading the config also returns False.
    ''' </summary>
    Private Function ValidateWebName() As Boolean
        Dim sCurrStep As String = String.Empty
        Try
            Dim sWebName As String = txtWebName.Text.Trim
            If sWebName.Length = 0 Then
                MessageBox.Show("Web name cannot be blank")
                Return False
            End If
            If Not CTCommon.Common.StringIsAlphaNumericOrUBar(sWebName) Then
                MessageBox.Show("Web name must only contain A-Z, 0-9, _")
                Return False
            End If
            Dim oReservedNames As ArrayList = AddWeb.GetReservedXMLTagNames
            If oReservedNames Is Nothing Then oReservedNames = New ArrayList
            ' Compares the uppercase form, e.g. "websites" becomes "WEBSITES" and matches the
            ' list, so the check ignores case.
            If oReservedNames.Contains(sWebName.ToUpper) Then
                MessageBox.Show(sWebName & " is a reserved word within the config file.  Please enter a different name.")
                Return False
            End If
            Dim sErrors As String = String.Empty
            Dim oExistingWebNames As New ArrayList
            sCurrStep = "Getting list of web names from config file"
            oExistingWebNames = Utils.GetWebNamesFromConfig(True, sErrors)
            ' Any error text from reading the config is treated as a failure instead of trusting a
            ' possibly partial list.
            If sErrors.Length > 0 Then Throw New Exception(sErrors)
            If oExistingWebNames.Contains(sWebName.ToUpper) Then
                MessageBox.Show("Web name is already in use.  Please enter a different name.")
                Return False
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("Error in validation: " & sCurrStep & "; " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds a new list on each call, with every entry uppercased to match the uppercase
    ''' comparisons. It covers the config's section names and the child tags written for each web
    ''' entry, so a new element cannot share a name with them.
    ''' </summary>
    Friend Shared Function GetReservedXMLTagNames() As ArrayList
        'the following can't be used as tag names in the config file
        Dim oReserved As New ArrayList
        oReserved.Add("Configuration".ToUpper)
        oReserved.Add("General".ToUpper)
        oReserved.Add("Inst1".ToUpper)
        oReserved.Add("Inst2".ToUpper)
        oReserved.Add("Instances".ToUpper)
        oReserved.Add("Internal".ToUpper)
        oReserved.Add("Routine".ToUpper)
        oReserved.Add("Routines".ToUpper)
        oReserved.Add("Uncommon".ToUpper)
        oReserved.Add("DotNetVersions".ToUpper)
        oReserved.Add("PreferredDotNetVersion".ToUpper)
        oReserved.Add("WebSites".ToUpper)
        oReserved.Add("BaseURL".ToUpper)
        oReserved.Add("LogLevel".ToUpper)
        oReserved.Add("ReqPullTimeout".ToUpper)
        oReserved.Add("RespPushTimeout".ToUpper)
        oReserved.Add("Username".ToUpper)
        oReserved.Add("Password".ToUpper)
        oReserved.Add("PeerFileRetentionDays".ToUpper)
        oReserved.Add("LocalFileRetentionDays".ToUpper)
        Return oReserved
    End Function

End Class
