<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MsgWorkerGUI
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim lblReqPullTimeout As System.Windows.Forms.Label
        Dim lblRespPushTimeout As System.Windows.Forms.Label
        Dim lblPeerFileRetention As System.Windows.Forms.Label
        Dim lblLocalFileRetention As System.Windows.Forms.Label
        Dim lblPullSeconds As System.Windows.Forms.Label
        Dim lblPushSeconds As System.Windows.Forms.Label
        Dim lblPeerDays As System.Windows.Forms.Label
        Dim lblLocalDays As System.Windows.Forms.Label
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MsgWorkerGUI))
        Me.btnStartWorker = New System.Windows.Forms.Button
        Me.btnMS1970 = New System.Windows.Forms.Button
        Me.txt1970 = New System.Windows.Forms.TextBox
        Me.btnGetRemoteFile = New System.Windows.Forms.Button
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StartServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StopServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SetServiceAccountToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OnlineManualToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.WebsiteDocsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DiscussionForumToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EmailTechnicalSupportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.gpWeb = New System.Windows.Forms.GroupBox
        Me.btnDeleteWeb = New System.Windows.Forms.Button
        Me.btnAddWeb = New System.Windows.Forms.Button
        Me.cbWeb = New System.Windows.Forms.ComboBox
        Me.lblWeb = New System.Windows.Forms.Label
        Me.lblBaseURL = New System.Windows.Forms.Label
        Me.txtBaseURL = New System.Windows.Forms.TextBox
        Me.lblLogLevel = New System.Windows.Forms.Label
        Me.cbLogLevel = New System.Windows.Forms.ComboBox
        Me.nmReqPullTimeout = New System.Windows.Forms.NumericUpDown
        Me.nmRespPushTimeout = New System.Windows.Forms.NumericUpDown
        Me.lblUserName = New System.Windows.Forms.Label
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnRevert = New System.Windows.Forms.Button
        Me.nmPeerFileRetention = New System.Windows.Forms.NumericUpDown
        Me.nmLocalFileRetention = New System.Windows.Forms.NumericUpDown
        Me.btnConfigureDirectory = New System.Windows.Forms.Button
        Me.txtAlertEmail = New System.Windows.Forms.TextBox
        Me.lblAlertEmail = New System.Windows.Forms.Label
        lblReqPullTimeout = New System.Windows.Forms.Label
        lblRespPushTimeout = New System.Windows.Forms.Label
        lblPeerFileRetention = New System.Windows.Forms.Label
        lblLocalFileRetention = New System.Windows.Forms.Label
        lblPullSeconds = New System.Windows.Forms.Label
        lblPushSeconds = New System.Windows.Forms.Label
        lblPeerDays = New System.Windows.Forms.Label
        lblLocalDays = New System.Windows.Forms.Label
        Me.MenuStrip1.SuspendLayout()
        Me.gpWeb.SuspendLayout()
        CType(Me.nmReqPullTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nmRespPushTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nmPeerFileRetention, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nmLocalFileRetention, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblReqPullTimeout
        '
        lblReqPullTimeout.AutoSize = True
        lblReqPullTimeout.Location = New System.Drawing.Point(12, 240)
        lblReqPullTimeout.Name = "lblReqPullTimeout"
        lblReqPullTimeout.Size = New System.Drawing.Size(88, 13)
        lblReqPullTimeout.TabIndex = 14
        lblReqPullTimeout.Text = "Req Pull Timeout"
        '
        'lblRespPushTimeout
        '
        lblRespPushTimeout.AutoSize = True
        lblRespPushTimeout.Location = New System.Drawing.Point(12, 266)
        lblRespPushTimeout.Name = "lblRespPushTimeout"
        lblRespPushTimeout.Size = New System.Drawing.Size(100, 13)
        lblRespPushTimeout.TabIndex = 16
        lblRespPushTimeout.Text = "Resp Push Timeout"
        '
        'lblPeerFileRetention
        '
        lblPeerFileRetention.AutoSize = True
        lblPeerFileRetention.Location = New System.Drawing.Point(12, 292)
        lblPeerFileRetention.Name = "lblPeerFileRetention"
        lblPeerFileRetention.Size = New System.Drawing.Size(97, 13)
        lblPeerFileRetention.TabIndex = 22
        lblPeerFileRetention.Text = "Peer File Retention"
        '
        'lblLocalFileRetention
        '
        lblLocalFileRetention.AutoSize = True
        lblLocalFileRetention.Location = New System.Drawing.Point(12, 318)
        lblLocalFileRetention.Name = "lblLocalFileRetention"
        lblLocalFileRetention.Size = New System.Drawing.Size(101, 13)
        lblLocalFileRetention.TabIndex = 24
        lblLocalFileRetention.Text = "Local File Retention"
        '
        'lblPullSeconds
        '
        lblPullSeconds.AutoSize = True
        lblPullSeconds.Location = New System.Drawing.Point(297, 240)
        lblPullSeconds.Name = "lblPullSeconds"
        lblPullSeconds.Size = New System.Drawing.Size(49, 13)
        lblPullSeconds.TabIndex = 26
        lblPullSeconds.Text = "Seconds"
        '
        'lblPushSeconds
        '
        lblPushSeconds.AutoSize = True
        lblPushSeconds.Location = New System.Drawing.Point(297, 266)
        lblPushSeconds.Name = "lblPushSeconds"
        lblPushSeconds.Size = New System.Drawing.Size(49, 13)
        lblPushSeconds.TabIndex = 27
        lblPushSeconds.Text = "Seconds"
        '
        'lblPeerDays
        '
        lblPeerDays.AutoSize = True
        lblPeerDays.Location = New System.Drawing.Point(297, 292)
        lblPeerDays.Name = "lblPeerDays"
        lblPeerDays.Size = New System.Drawing.Size(31, 13)
        lblPeerDays.TabIndex = 28
        lblPeerDays.Text = "Days"
        '
        'lblLocalDays
        '
        lblLocalDays.AutoSize = True
        lblLocalDays.Location = New System.Drawing.Point(297, 318)
        lblLocalDays.Name = "lblLocalDays"
        lblLocalDays.Size = New System.Drawing.Size(31, 13)
        lblLocalDays.TabIndex = 29
        lblLocalDays.Text = "Days"
        '
        'btnStartWorker
        '
        Me.btnStartWorker.Location = New System.Drawing.Point(526, 326)
        Me.btnStartWorker.Name = "btnStartWorker"
        Me.btnStartWorker.Size = New System.Drawing.Size(75, 23)
        Me.btnStartWorker.TabIndex = 1000
        Me.btnStartWorker.Text = "Button1"
        Me.btnStartWorker.UseVisualStyleBackColor = True
        Me.btnStartWorker.Visible = False
        '
        'btnMS1970
        '
        Me.btnMS1970.Location = New System.Drawing.Point(329, 395)
        Me.btnMS1970.Name = "btnMS1970"
        Me.btnMS1970.Size = New System.Drawing.Size(94, 23)
        Me.btnMS1970.TabIndex = 1002
        Me.btnMS1970.Text = "MS Since 1970"
        Me.btnMS1970.UseVisualStyleBackColor = True
        Me.btnMS1970.Visible = False
        '
        'txt1970
        '
        Me.txt1970.Location = New System.Drawing.Point(429, 397)
        Me.txt1970.Name = "txt1970"
        Me.txt1970.Size = New System.Drawing.Size(149, 20)
        Me.txt1970.TabIndex = 1003
        Me.txt1970.Visible = False
        '
        'btnGetRemoteFile
        '
        Me.btnGetRemoteFile.Location = New System.Drawing.Point(538, 368)
        Me.btnGetRemoteFile.Name = "btnGetRemoteFile"
        Me.btnGetRemoteFile.Size = New System.Drawing.Size(75, 23)
        Me.btnGetRemoteFile.TabIndex = 1001
        Me.btnGetRemoteFile.Text = "Button2"
        Me.btnGetRemoteFile.UseVisualStyleBackColor = True
        Me.btnGetRemoteFile.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(613, 24)
        Me.MenuStrip1.TabIndex = 4
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartServiceToolStripMenuItem, Me.StopServiceToolStripMenuItem, Me.SetServiceAccountToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'StartServiceToolStripMenuItem
        '
        Me.StartServiceToolStripMenuItem.Name = "StartServiceToolStripMenuItem"
        Me.StartServiceToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.StartServiceToolStripMenuItem.Text = "Start Service"
        '
        'StopServiceToolStripMenuItem
        '
        Me.StopServiceToolStripMenuItem.Name = "StopServiceToolStripMenuItem"
        Me.StopServiceToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.StopServiceToolStripMenuItem.Text = "Stop Service"
        '
        'SetServiceAccountToolStripMenuItem
        '
        Me.SetServiceAccountToolStripMenuItem.Name = "SetServiceAccountToolStripMenuItem"
        Me.SetServiceAccountToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.SetServiceAccountToolStripMenuItem.Text = "Set Service Account"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem, Me.OnlineManualToolStripMenuItem, Me.WebsiteDocsToolStripMenuItem, Me.DiscussionForumToolStripMenuItem, Me.EmailTechnicalSupportToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'OnlineManualToolStripMenuItem
        '
        Me.OnlineManualToolStripMenuItem.Name = "OnlineManualToolStripMenuItem"
        Me.OnlineManualToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OnlineManualToolStripMenuItem.Text = "Online Manual"
        '
        'WebsiteDocsToolStripMenuItem
        '
        Me.WebsiteDocsToolStripMenuItem.Name = "WebsiteDocsToolStripMenuItem"
        Me.WebsiteDocsToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.WebsiteDocsToolStripMenuItem.Text = "All Website Docs"
        '
        'DiscussionForumToolStripMenuItem
        '
        Me.DiscussionForumToolStripMenuItem.Name = "DiscussionForumToolStripMenuItem"
        Me.DiscussionForumToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.DiscussionForumToolStripMenuItem.Text = "Discussion Forum"
        '
        'EmailTechnicalSupportToolStripMenuItem
        '
        Me.EmailTechnicalSupportToolStripMenuItem.Name = "EmailTechnicalSupportToolStripMenuItem"
        Me.EmailTechnicalSupportToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.EmailTechnicalSupportToolStripMenuItem.Text = "Email Technical Support"
        '
        'gpWeb
        '
        Me.gpWeb.Controls.Add(Me.btnDeleteWeb)
        Me.gpWeb.Controls.Add(Me.btnAddWeb)
        Me.gpWeb.Controls.Add(Me.cbWeb)
        Me.gpWeb.Controls.Add(Me.lblWeb)
        Me.gpWeb.Location = New System.Drawing.Point(15, 27)
        Me.gpWeb.Name = "gpWeb"
        Me.gpWeb.Size = New System.Drawing.Size(430, 71)
        Me.gpWeb.TabIndex = 0
        Me.gpWeb.TabStop = False
        '
        'btnDeleteWeb
        '
        Me.btnDeleteWeb.Location = New System.Drawing.Point(343, 26)
        Me.btnDeleteWeb.Name = "btnDeleteWeb"
        Me.btnDeleteWeb.Size = New System.Drawing.Size(75, 23)
        Me.btnDeleteWeb.TabIndex = 3
        Me.btnDeleteWeb.Text = "Delete Web"
        Me.btnDeleteWeb.UseVisualStyleBackColor = True
        '
        'btnAddWeb
        '
        Me.btnAddWeb.Location = New System.Drawing.Point(251, 26)
        Me.btnAddWeb.Name = "btnAddWeb"
        Me.btnAddWeb.Size = New System.Drawing.Size(75, 23)
        Me.btnAddWeb.TabIndex = 2
        Me.btnAddWeb.Text = "Add Web"
        Me.btnAddWeb.UseVisualStyleBackColor = True
        '
        'cbWeb
        '
        Me.cbWeb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbWeb.FormattingEnabled = True
        Me.cbWeb.Location = New System.Drawing.Point(74, 27)
        Me.cbWeb.Name = "cbWeb"
        Me.cbWeb.Size = New System.Drawing.Size(167, 21)
        Me.cbWeb.TabIndex = 1
        '
        'lblWeb
        '
        Me.lblWeb.AutoSize = True
        Me.lblWeb.Location = New System.Drawing.Point(12, 29)
        Me.lblWeb.Name = "lblWeb"
        Me.lblWeb.Size = New System.Drawing.Size(30, 13)
        Me.lblWeb.TabIndex = 9
        Me.lblWeb.Text = "Web"
        '
        'lblBaseURL
        '
        Me.lblBaseURL.AutoSize = True
        Me.lblBaseURL.Location = New System.Drawing.Point(12, 113)
        Me.lblBaseURL.Name = "lblBaseURL"
        Me.lblBaseURL.Size = New System.Drawing.Size(56, 13)
        Me.lblBaseURL.TabIndex = 10
        Me.lblBaseURL.Text = "Base URL"
        '
        'txtBaseURL
        '
        Me.txtBaseURL.Location = New System.Drawing.Point(118, 110)
        Me.txtBaseURL.MaxLength = 512
        Me.txtBaseURL.Name = "txtBaseURL"
        Me.txtBaseURL.Size = New System.Drawing.Size(483, 20)
        Me.txtBaseURL.TabIndex = 4
        '
        'lblLogLevel
        '
        Me.lblLogLevel.AutoSize = True
        Me.lblLogLevel.Location = New System.Drawing.Point(12, 214)
        Me.lblLogLevel.Name = "lblLogLevel"
        Me.lblLogLevel.Size = New System.Drawing.Size(54, 13)
        Me.lblLogLevel.TabIndex = 12
        Me.lblLogLevel.Text = "Log Level"
        '
        'cbLogLevel
        '
        Me.cbLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbLogLevel.FormattingEnabled = True
        Me.cbLogLevel.Items.AddRange(New Object() {"Errors", "Warnings", "Info", "Verbose"})
        Me.cbLogLevel.Location = New System.Drawing.Point(118, 214)
        Me.cbLogLevel.Name = "cbLogLevel"
        Me.cbLogLevel.Size = New System.Drawing.Size(167, 21)
        Me.cbLogLevel.TabIndex = 8
        '
        'nmReqPullTimeout
        '
        Me.nmReqPullTimeout.Location = New System.Drawing.Point(118, 240)
        Me.nmReqPullTimeout.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nmReqPullTimeout.Name = "nmReqPullTimeout"
        Me.nmReqPullTimeout.Size = New System.Drawing.Size(167, 20)
        Me.nmReqPullTimeout.TabIndex = 9
        '
        'nmRespPushTimeout
        '
        Me.nmRespPushTimeout.Location = New System.Drawing.Point(118, 266)
        Me.nmRespPushTimeout.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nmRespPushTimeout.Name = "nmRespPushTimeout"
        Me.nmRespPushTimeout.Size = New System.Drawing.Size(167, 20)
        Me.nmRespPushTimeout.TabIndex = 10
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Location = New System.Drawing.Point(12, 139)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(60, 13)
        Me.lblUserName.TabIndex = 18
        Me.lblUserName.Text = "User Name"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(118, 136)
        Me.txtUserName.MaxLength = 50
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(167, 20)
        Me.txtUserName.TabIndex = 5
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(118, 162)
        Me.txtPassword.MaxLength = 50
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(167, 20)
        Me.txtPassword.TabIndex = 6
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(12, 165)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 20
        Me.lblPassword.Text = "Password"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(94, 347)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 13
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnRevert
        '
        Me.btnRevert.Location = New System.Drawing.Point(210, 347)
        Me.btnRevert.Name = "btnRevert"
        Me.btnRevert.Size = New System.Drawing.Size(75, 23)
        Me.btnRevert.TabIndex = 14
        Me.btnRevert.Text = "Revert"
        Me.btnRevert.UseVisualStyleBackColor = True
        '
        'nmPeerFileRetention
        '
        Me.nmPeerFileRetention.Location = New System.Drawing.Point(118, 292)
        Me.nmPeerFileRetention.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nmPeerFileRetention.Name = "nmPeerFileRetention"
        Me.nmPeerFileRetention.Size = New System.Drawing.Size(167, 20)
        Me.nmPeerFileRetention.TabIndex = 11
        '
        'nmLocalFileRetention
        '
        Me.nmLocalFileRetention.Location = New System.Drawing.Point(118, 318)
        Me.nmLocalFileRetention.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nmLocalFileRetention.Name = "nmLocalFileRetention"
        Me.nmLocalFileRetention.Size = New System.Drawing.Size(167, 20)
        Me.nmLocalFileRetention.TabIndex = 12
        '
        'btnConfigureDirectory
        '
        Me.btnConfigureDirectory.Location = New System.Drawing.Point(434, 139)
        Me.btnConfigureDirectory.Name = "btnConfigureDirectory"
        Me.btnConfigureDirectory.Size = New System.Drawing.Size(167, 23)
        Me.btnConfigureDirectory.TabIndex = 15
        Me.btnConfigureDirectory.Text = "Configure Remote Directory"
        Me.btnConfigureDirectory.UseVisualStyleBackColor = True
        '
        'txtAlertEmail
        '
        Me.txtAlertEmail.Location = New System.Drawing.Point(118, 188)
        Me.txtAlertEmail.MaxLength = 50
        Me.txtAlertEmail.Name = "txtAlertEmail"
        Me.txtAlertEmail.Size = New System.Drawing.Size(167, 20)
        Me.txtAlertEmail.TabIndex = 7
        '
        'lblAlertEmail
        '
        Me.lblAlertEmail.AutoSize = True
        Me.lblAlertEmail.Location = New System.Drawing.Point(12, 191)
        Me.lblAlertEmail.Name = "lblAlertEmail"
        Me.lblAlertEmail.Size = New System.Drawing.Size(56, 13)
        Me.lblAlertEmail.TabIndex = 1005
        Me.lblAlertEmail.Text = "Alert Email"
        '
        'MsgWorkerGUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(613, 420)
        Me.Controls.Add(Me.lblAlertEmail)
        Me.Controls.Add(Me.txtAlertEmail)
        Me.Controls.Add(Me.btnConfigureDirectory)
        Me.Controls.Add(Me.nmLocalFileRetention)
        Me.Controls.Add(Me.nmPeerFileRetention)
        Me.Controls.Add(Me.btnRevert)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(lblLocalDays)
        Me.Controls.Add(lblPeerDays)
        Me.Controls.Add(lblPushSeconds)
        Me.Controls.Add(lblPullSeconds)
        Me.Controls.Add(lblLocalFileRetention)
        Me.Controls.Add(lblPeerFileRetention)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.nmRespPushTimeout)
        Me.Controls.Add(lblRespPushTimeout)
        Me.Controls.Add(Me.nmReqPullTimeout)
        Me.Controls.Add(lblReqPullTimeout)
        Me.Controls.Add(Me.cbLogLevel)
        Me.Controls.Add(Me.lblLogLevel)
        Me.Controls.Add(Me.txtBaseURL)
        Me.Controls.Add(Me.lblBaseURL)
        Me.Controls.Add(Me.gpWeb)
        Me.Controls.Add(Me.btnGetRemoteFile)
        Me.Controls.Add(Me.txt1970)
        Me.Controls.Add(Me.btnMS1970)
        Me.Controls.Add(Me.btnStartWorker)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimizeBox = False
        Me.Name = "MsgWorkerGUI"
        Me.Text = "CT Messaging Peer"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.gpWeb.ResumeLayout(False)
        Me.gpWeb.PerformLayout()
        CType(Me.nmReqPullTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nmRespPushTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nmPeerFileRetention, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nmLocalFileRetention, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnStartWorker As System.Windows.Forms.Button
    Friend WithEvents btnMS1970 As System.Windows.Forms.Button
    Friend WithEvents txt1970 As System.Windows.Forms.TextBox
    Friend WithEvents btnGetRemoteFile As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WebsiteDocsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DiscussionForumToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EmailTechnicalSupportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents gpWeb As System.Windows.Forms.GroupBox
    Friend WithEvents btnDeleteWeb As System.Windows.Forms.Button
    Friend WithEvents btnAddWeb As System.Windows.Forms.Button
    Friend WithEvents cbWeb As System.Windows.Forms.ComboBox
    Friend WithEvents lblWeb As System.Windows.Forms.Label
    Friend WithEvents lblBaseURL As System.Windows.Forms.Label
    Friend WithEvents txtBaseURL As System.Windows.Forms.TextBox
    Friend WithEvents lblLogLevel As System.Windows.Forms.Label
    Friend WithEvents cbLogLevel As System.Windows.Forms.ComboBox
    Friend WithEvents nmReqPullTimeout As System.Windows.Forms.NumericUpDown
    Friend WithEvents nmRespPushTimeout As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnRevert As System.Windows.Forms.Button
    Friend WithEvents nmPeerFileRetention As System.Windows.Forms.NumericUpDown
    Friend WithEvents nmLocalFileRetention As System.Windows.Forms.NumericUpDown
    Friend WithEvents StartServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StopServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnConfigureDirectory As System.Windows.Forms.Button
    Friend WithEvents txtAlertEmail As System.Windows.Forms.TextBox
    Friend WithEvents lblAlertEmail As System.Windows.Forms.Label
    Friend WithEvents SetServiceAccountToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OnlineManualToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
