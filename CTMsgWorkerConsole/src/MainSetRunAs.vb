Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports CTMsgWorkerConsole.Utils
Imports CTCommon.Common
Imports CTCSUtils.AcctHelper
Imports System.IO


''' <summary>
''' Dialog that sets the account the messaging service runs under. Each step runs in order and stops
''' at the first failure, and steps already done stay in place.
''' </summary>
Public Class MainSetRunAs

    Public Sub New()

        InitializeComponent()

        '* initialize any control values that need it

        Try
            ' If the host name lookup fails the domain box stays empty and the dialog still opens.
            txtDomain.Text = System.Net.Dns.GetHostName

        Catch ex As Exception

        End Try

    End Sub

    Private Sub rbExistingUser_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles rbExistingUser.CheckedChanged

        '* set up a user to pick from a list of existing users

        '   setting domain to enabled so we can later specify the actual domain
        If rbExistingUser.Checked = True Then
            ' Only enables the box; the host name already in it stays until the user changes it.
            txtDomain.Enabled = True
        End If

    End Sub

    Private Sub rbNewLocalUser_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles rbNewLocalUser.CheckedChanged

        '* set up a user to create a new user on the local machine

        '   setting domain
        '   disabling domain so that user must leave it on local machine
        Try
            If rbNewLocalUser.Checked = True Then
                txtDomain.Text = System.Net.Dns.GetHostName
                ' A new user is always created on this machine, so the domain is locked to the
                ' host name.
                txtDomain.Enabled = False
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' CurrentStep always holds the step being attempted, so an error message names where it stopped.
    ''' </summary>
    Private Sub btnSetUser_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnSetUser.Click

        ' throughout this sub we will process error then try to continue
        ' on with the process.  This will allow a user to interpret the 
        ' aftermath of a failed process.

        Dim CurrentStep As String = String.Empty

        Try

            txtOutput.Text = String.Empty

            Dim dr As DialogResult

            ' Button1 makes Yes the default answer.
            dr = MessageBox.Show( _
                "This operation will set the Messaging Peer service identity.  " & _
                "Proceed?", "", _
                MessageBoxButtons.YesNo, _
                MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)


            If dr = Windows.Forms.DialogResult.No Then Exit Sub

            CurrentStep = "Making sure password fields match each other"

            '* initialize some variables for use throughout
            Dim Domain As String = txtDomain.Text.Trim
            Dim User As String = txtUser.Text.Trim
            ' Both passwords are trimmed before comparing and using them, so leading or trailing
            ' spaces never reach the account.
            Dim Pwd1 As String = txtPassword.Text.Trim
            Dim Pwd2 As String = txtPassword2.Text.Trim

            Dim LogEntry As String = String.Empty
            Dim ErrMsg As String = String.Empty

            '* validate form fields

            If User.Length = 0 Then
                MessageBox.Show("Please provide a user name")
                Exit Sub
            ElseIf Pwd1.Length = 0 Or Pwd2.Length = 0 Then
                MessageBox.Show("Please enter and re-enter the password")
                Exit Sub
            ElseIf Pwd1 <> Pwd2 Then
                MessageBox.Show("The two entered passwords do not match.  Please try again.")
                Exit Sub
            End If

            ' Set only after validation, so the early Exit Subs above never leave the wait cursor
            ' showing.
            Me.Cursor = Cursors.WaitCursor

            Try

                '* get Actors and Client Users groups from registry

                Dim ActorsGrp As String = String.Empty
                Dim CliUsersGrp As String = String.Empty
                Dim BuiltInAdmins As String = String.Empty
                Dim AdminsGrp As String = String.Empty

                CurrentStep = "Getting Actors group name from registry"
                ActorsGrp = GetCTSIPCActorsGroup(ErrMsg)
                If ActorsGrp.Length = 0 Or ErrMsg.Length > 0 Then _
                    Throw New Exception("Unable to obtain group name from registry; " & ErrMsg)

                CurrentStep = "Getting Client Users group name from registry"
                CliUsersGrp = GetCTSIPCCliUsersGroup(ErrMsg)
                If CliUsersGrp.Length = 0 Or ErrMsg.Length > 0 Then _
                    Throw New Exception("Unable to obtain group name from registry; " & ErrMsg)

                '* get the name and domain of the admins group

                '   most are of course "BUILTIN\Administrators", but in other languages
                '   it could be something completely different.
                '   However, it looks like it is always "BUILTIN" for the domain name
                '   regardless of language.

                CurrentStep = "Getting the localized name of the BUILTIN\Administrators group"
                Dim OK As Boolean = _
                    GetAdminsGrpName(BuiltInAdmins, AdminsGrp, ErrMsg)

                ' If the localized name can't be read, the English default is used instead.
                If Not OK Or ErrMsg.Length > 0 Then
                    BuiltInAdmins = "BUILTIN"
                    AdminsGrp = "Administrators"
                End If

                '* reinitialize for postponed errors in case the following doesn't cause one
                ErrMsg = String.Empty

                ' Only a new local user is created here; an existing user must already exist under
                ' Domain.
                If rbNewLocalUser.Checked = True Then
                    CurrentStep = "Creating local user " & User
                    txtOutput.Text = txtOutput.Text & CurrentStep & vbCrLf

                    ' A throw skips every later step, and nothing done so far is undone.
                    If CreateLocalUser(User, Pwd1, LogEntry, ErrMsg) = False Then
                        Throw New Exception(ErrMsg)
                    End If
                End If

                CurrentStep = "Adding user " & User & " to the " & CliUsersGrp & " group"
                txtOutput.Text = txtOutput.Text & CurrentStep & vbCrLf

                ' Groups are added in order: client users, Actors, then local admins.
                If AddUserToGroup(Domain, User, CliUsersGrp, LogEntry, ErrMsg) _
                    = False Then
                    Throw New Exception(ErrMsg)
                End If

                '*  adding user to Actors group.  
                '   This used to be necessary to grant anonymous access rights
                '   to this user on a program start by the peer (running as the user)
                '   However, now, the renamed program is in WelnoRexphp.exe, which is
                '   also installed as an in-proc dll to iis.  Thus the group allows
                '   WelnoRexphp.exe to be copied into proc space and so have 
                '   anonymous access each request to message peer.  We keep this
                '   here for now


                CurrentStep = "Adding user " & User & " to the " & ActorsGrp & " group"
                txtOutput.Text = txtOutput.Text & CurrentStep & vbCrLf

                If AddUserToGroup(Domain, User, ActorsGrp, LogEntry, ErrMsg) _
                    = False Then
                    Throw New Exception(ErrMsg)
                End If

                '*  adding user to the BuiltInAdmins\Administrators group.
                '   allows user to manage and configure server

                CurrentStep = "Adding user " & User & " to the local admins group"
                txtOutput.Text = txtOutput.Text & CurrentStep & vbCrLf

                If AddUserToGroup(Domain, User, AdminsGrp, LogEntry, ErrMsg) _
                    = False Then
                    Throw New Exception(ErrMsg)
                End If

                '* grant the Logon As Service privilege to the user 

                CurrentStep = "Granting the Logon As Service right to user " & User
                txtOutput.Text = txtOutput.Text & CurrentStep & vbCrLf

                ' Without this right the service can't start under the chosen account.
                If GrantLogonAsService(Domain, User, ErrMsg) = False Then
                    Throw New Exception(ErrMsg)
                End If

                '* set the WelnoRexPHP service identity to the user    

                CurrentStep = "Setting user " & User & " as the service identity"
                txtOutput.Text = txtOutput.Text & CurrentStep & vbCrLf

                ' 1) get the dir structure where we located the cscript code

                CurrentStep = "Getting the service directory"
                ' A blank home stops here with the lookup's error.
                Dim CTMPHome As String = GetCTMPHome(ErrMsg)
                CTMPHome = CTMPHome.Trim
                If CTMPHome.Length = 0 Then Throw New Exception(ErrMsg)
                ' Makes sure a backslash separates home and the script path, e.g. "C:\CTMP"
                ' becomes "C:\CTMP\bin\SetServiceIdentity.vbs".
                If CTMPHome.EndsWith("\") = False Then CTMPHome = CTMPHome & "\"

                Dim CodePath As String = CTMPHome & "bin\SetServiceIdentity.vbs"

                ' 2) get path to cscript.exe

                CurrentStep = "Getting path to cscript.exe"
                Dim Exe As String = GetCScriptEXEPath(ErrMsg)
                ' A Nothing result is treated like an empty one, so the next test covers both.
                If Exe Is Nothing Then Exe = String.Empty
                If Exe.Length = 0 Then
                    Throw New Exception("Unable to determine location of cscript.exe: " & _
                        ErrMsg)
                End If

                '   run the cscript code by starting the new process, trap output.

                CurrentStep = "Starting new process to set service identity to user " & _
                    User & " via cscript.exe"

                Dim psi As New System.Diagnostics.ProcessStartInfo
                psi.CreateNoWindow = True
                psi.UseShellExecute = False
                ' Arguments are the script path, the service name, Domain\User and the password,
                ' each in double quotes.
                psi.FileName = Exe

                '   program must have name of actual service.  We can get this from
                '   CTMPConfig.xml but defining as constant here to avoid possible
                '   value change.  Service Name was changed from WelnoRexPHP 
                '   to "CT Messaging Peer For PHP" for some reason.

                psi.Arguments = """" & CodePath & """ " & """CT Messaging Peer For PHP"" " & _
                    """" & Domain & "\" & User & """ " & """" & Pwd1 & """"
                ' Redirecting output needs UseShellExecute set to False, as above.
                psi.RedirectStandardOutput = True

                Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                ' The output is read before waiting, so a full pipe cannot block the script.
                LogEntry = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                proc.Dispose()
                ' The exit code is not checked; the script's output is shown for the user to
                ' judge.
                txtOutput.Text = txtOutput.Text & LogEntry & vbCrLf
                LogEntry = String.Empty

            Catch ex As Exception
                ' The error is shown, and then the completion note is still appended below.
                MessageBox.Show(CurrentStep & "; " & ex.Message())
            Finally
                ' Runs on success and failure, so the cursor always comes back.
                Me.Cursor = Cursors.Default
            End Try

            txtOutput.Text = txtOutput.Text & "Processing complete.  Please review " & _
                "the output above for any errors."


        Catch ex As Exception
            MessageBox.Show(CurrentStep & "; " & ex.Message())
        End Try

    End Sub

End Class
