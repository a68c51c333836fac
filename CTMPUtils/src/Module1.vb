' Prepares the installation from the command line: Main reads the first argument and runs either
' the install or the uninstall routine, or prints usage. The install routine first grants the
' admin and actor groups full control on the application and IPC directories, then resolves both
' home directories from the registry and copies the library from the application's bin folder into
' the IPC Inst1, Inst2 and Development\Bin folders. Each routine writes progress to the console
' and to its own log file in the working directory. Copy and permission failures are logged and
' the run continues; only an empty home directory aborts the install.
Imports Microsoft
Imports System.IO
Imports CTCommon.Common

Module Module1

    ''' <summary>
    ''' Subkey under HKEY_LOCAL_MACHINE that GetCTMPHome opens read-only; CTMPHOMEREGKEY is the name
    ''' of the value read beneath it.
    ''' </summary>
    Private Const CTMPREGKEY As String = "SOFTWARE\Obvezo\MsgPeerForPHP"
    Private Const CTMPHOMEREGKEY As String = "CTMPPHP_HOME"
    Private Const BINSUBDIR As String = "bin"
    ''' <summary>
    ''' Used as both the source and the target file name, so every copy keeps the same name as the
    ''' file in the application's bin folder.
    ''' </summary>
    Private Const CLIUTILSDLLNAME As String = "RalneNo.dll"
    Private ACTORSGRP As String = "CTSIPC_Actors"
    Private ADMINSGRP As String = "CTSIPC_Admins"

    '--------------------------------------------------------------------
    Sub Main()

        Dim sCurrentTask As String = String.Empty

        Try
            Dim sArgs() As String

            sCurrentTask = "Obtaining command line arguments"
            ' Element 0 is the program's own path, so the option is element 1; e.g. "CTMPUtils.exe
            ' -i" gives {"...\CTMPUtils.exe", "-i"}.
            sArgs = System.Environment.GetCommandLineArgs()

            ' A null or empty array is replaced by a one-element array so the length check below
            ' can run without a null reference.
            If sArgs Is Nothing Then
                Dim sTemp(0) As String
                sTemp(0) = ""
                sArgs = sTemp
            ElseIf sArgs.Length = 0 Then
                Dim sTemp(0) As String
                sTemp(0) = ""
                sArgs = sTemp
            End If

            ' Fewer than two elements means only the program path was given, so there is no option
            ' to act on.
            If sArgs.Length < 2 Then
                WriteUsage()
                Exit Sub
            End If

            ' The option is compared after upper-casing and trimming, so " /i", "-I", "\i" and a
            ' bare "i" all select install. Any arguments after the first are ignored.
            If sArgs(1).ToUpper.Trim = "-I" Or _
               sArgs(1).ToUpper.Trim = "/I" Or _
               sArgs(1).ToUpper.Trim = "\I" Or _
               sArgs(1).ToUpper.Trim = "I" Then
                CustomInstall()
                Exit Sub
            ElseIf sArgs(1).ToUpper.Trim = "-U" Or _
                   sArgs(1).ToUpper.Trim = "/U" Or _
                   sArgs(1).ToUpper.Trim = "\U" Or _
                   sArgs(1).ToUpper.Trim = "U" Then
                CustomUnInstall()
                Exit Sub
            Else
                ' Every other option, including "-?", falls through to the usage text.
                WriteUsage()
                Exit Sub
            End If


        Catch ex As Exception
            ' Only the argument step sets sCurrentTask here; the install and uninstall routines
            ' catch and report their own errors.
            Console.WriteLine(sCurrentTask + "; " + ex.Message)
        End Try


    End Sub

    '------------------------------------------------
    Private Sub WriteUsage()
        Console.WriteLine("Usage: CTUMPtils [Option]")
        Console.WriteLine("Options:")
        Console.WriteLine("-i     Perform custom installation actions")
        Console.WriteLine("-u     Perform custom un-installation actions")
        Console.WriteLine("-?       Print this help message")
    End Sub

    '-------------------------------------------------
    Private Sub CustomInstall()

        Dim bLogOpen As Boolean
        Dim oLog As StreamWriter
        Dim sCurrentTask As String = String.Empty

        Try
            Dim sCTMPDir As String
            Dim sCTSIPCDir As String
            Dim sCTSIPCInst1File As String
            Dim sCTSIPCInst2LibDir As String
            Dim sCTSIPCInst2File As String
            Dim sCTSIPCDevBinFile As String
            Dim sErrors As String = String.Empty
            Dim bRet As Boolean
            Dim sMsg As String
            Dim sSourceFilePath As String

            sMsg = String.Empty
            sCTSIPCInst1File = String.Empty
            sSourceFilePath = String.Empty

            ' The relative path places the log in the current working directory, and this
            ' constructor overwrites any earlier log rather than appending to it.
            oLog = New StreamWriter("custominstallactions.log")

            bLogOpen = True

            sCurrentTask = "Setting initial directory permissions"
            Console.WriteLine(sCurrentTask)
            oLog.WriteLine(sCurrentTask)
            oLog.Flush()

            ' A failure here is logged but does not stop the install; the copies below still run.
            bRet = SetInitialDirectoryPermissions(sErrors)

            If Not bRet Or sErrors.Length > 0 Then
                sMsg = "Error setting directory permissions: " + sErrors
                Console.WriteLine(sMsg)
                oLog.WriteLine(sMsg)
                oLog.Flush()
            End If

            ' Cleared so permission errors are not carried into the registry lookups, which share
            ' this ByRef variable.
            sErrors = String.Empty

            sCurrentTask = "Getting WelnoRex home directory from registry"
            ' Only the returned path is checked; any text left in sErrors is not reported, and an
            ' empty path aborts the install through the outer catch.
            sCTMPDir = GetCTMPHome(sErrors)

            If sCTMPDir.Length = 0 Then
                Throw New Exception("Unable to obtain directory name from registry")
            End If

            ' Paths below are built by plain concatenation, e.g. "C:\App" becomes
            ' "C:\App\bin\RalneNo.dll".
            If Not sCTMPDir.EndsWith("\") Then
                sCTMPDir += "\"
            End If

            ' Source of every copy, e.g. home "C:\App" gives "C:\App\bin\" followed by
            ' CLIUTILSDLLNAME.
            sSourceFilePath = sCTMPDir & "bin\" & CLIUTILSDLLNAME

            sCurrentTask = "Getting SimpleIPC root directory name from registry"
            sCTSIPCDir = CTCommon.Common.GetCTSIPCHome(sErrors)

            If sCTSIPCDir.Length = 0 Then
                Throw New Exception("Unable to obtain directory name from registry")
            End If

            If Not sCTSIPCDir.EndsWith("\") Then
                sCTSIPCDir += "\"
            End If

            ' With IPC home "D:\Ipc\", targets are "D:\Ipc\Inst1\Routines\...",
            ' "D:\Ipc\Inst2\Routines\..." and "D:\Ipc\Development\Bin\..."; no folders are
            ' created, so a missing folder makes that copy fail.
            sCTSIPCInst1File = sCTSIPCDir & "Inst1\Routines\" & CLIUTILSDLLNAME
            sCTSIPCInst2LibDir = sCTSIPCDir & "Inst2\Routines"
            sCTSIPCInst2File = sCTSIPCDir & "Inst2\Routines\" & CLIUTILSDLLNAME
            sCTSIPCDevBinFile = sCTSIPCDir & "Development\Bin\" & CLIUTILSDLLNAME

            ' now save routines to SimpleIPC directories for consistency
            sCurrentTask = "Copying " + sSourceFilePath + " to " + sCTSIPCInst1File
            Console.WriteLine(sCurrentTask)
            oLog.WriteLine(sCurrentTask)

            Try
                ' Overwrite is True so an existing copy is replaced; a failure is logged and the
                ' next copy is still attempted.
                File.Copy(sSourceFilePath, sCTSIPCInst1File, True)
            Catch ex As Exception
                sMsg = "Error copying file: " + ex.Message
                Console.WriteLine(sMsg)
                oLog.WriteLine(sMsg)
                oLog.Flush()
            End Try

            ' Inst2 is optional: the copy is attempted only when its Routines folder exists, so a
            ' setup without it produces no error line.
            If Directory.Exists(sCTSIPCInst2LibDir) Then
                sCurrentTask = "Copying " + sSourceFilePath + " to " + sCTSIPCInst2File
                Console.WriteLine(sCurrentTask)
                oLog.WriteLine(sCurrentTask)

                Try
                    File.Copy(sSourceFilePath, sCTSIPCInst2File, True)
                Catch ex As Exception
                    sMsg = "Error copying file: " + ex.Message
                    Console.WriteLine(sMsg)
                    oLog.WriteLine(sMsg)
                    oLog.Flush()
                End Try
            End If

            sCurrentTask = "Copying " + sSourceFilePath + " to " + sCTSIPCDevBinFile
            Console.WriteLine(sCurrentTask)
            oLog.WriteLine(sCurrentTask)

            Try
                ' Last copy; like the others, a failure here does not prevent the completion
                ' message.
                File.Copy(sSourceFilePath, sCTSIPCDevBinFile, True)
            Catch ex As Exception
                sMsg = "Error copying file: " + ex.Message
                Console.WriteLine(sMsg)
                oLog.WriteLine(sMsg)
                oLog.Flush()
            End Try

            Console.WriteLine("Custom Installation Actions Complete")
            oLog.WriteLine("Custom Installation Actions Complete")
            ' Closing flushes the remaining buffered lines; bLogOpen is cleared so the check after
            ' the Try does not close the writer a second time.
            oLog.Close()
            bLogOpen = False
            oLog.Dispose()
        Catch ex As Exception
            ' oLog is still Nothing when the StreamWriter constructor itself threw, so nothing can
            ' be logged and only the console gets the error.
            If Not oLog Is Nothing Then
                oLog.WriteLine("ERROR: " + sCurrentTask + "; " + ex.Message)
                oLog.Close()
                bLogOpen = False
                oLog.Dispose()
            End If
            Console.WriteLine("ERROR: " + sCurrentTask + "; " + ex.Message)
        End Try

        ' Closes the writer only when neither the normal path nor the catch block has already done
        ' so.
        If bLogOpen Then
            oLog.Close()
            oLog.Dispose()
        End If
    End Sub

    '===============================================================
    Private Sub CustomUnInstall()

        Dim bLogOpen As Boolean
        Dim oLog As StreamWriter
        Dim sCurrentTask As String = String.Empty

        Try

            ' Creates or overwrites the uninstall log in the working directory; the only action
            ' that follows is recording completion.
            oLog = New StreamWriter("customuninstallactions.log")

            bLogOpen = True


            Console.WriteLine("Custom UnInstallation Actions Complete")
            oLog.WriteLine("Custom UnInstallation Actions Complete")
            oLog.Close()
            bLogOpen = False
            oLog.Dispose()
        Catch ex As Exception
            If Not oLog Is Nothing Then
                oLog.WriteLine("ERROR: " + sCurrentTask + "; " + ex.Message)
                oLog.Close()
                bLogOpen = False
                oLog.Dispose()
            End If
            Console.WriteLine("ERROR: " + sCurrentTask + "; " + ex.Message)
        End Try

        If bLogOpen Then
            oLog.Close()
            oLog.Dispose()
        End If

    End Sub

    '------------------------------------------------------------------
    Private Function SetInitialDirectoryPermissions(ByRef sErrors As String) As Boolean

        Dim sCurrentTask As String = String.Empty

        ' Stays False unless every grant below succeeds, so callers can tell a partial run from a
        ' complete one.
        SetInitialDirectoryPermissions = False

        Try
            Dim dir As DirectoryInfo
            Dim dirSec As Security.AccessControl.DirectorySecurity
            Dim sErrMsg As String = String.Empty
            Dim sActorsGroup As String = String.Empty
            Dim sAdminGroup As String = String.Empty
            Dim sCTMPDir As String = String.Empty
            Dim sCTSIPCHome As String = String.Empty

            sCurrentTask = "Getting Actors group name from registry"
            ' All four registry lookups run before any ACL change, so a missing home directory or
            ' group name leaves every directory untouched.
            sCTSIPCHome = CTCommon.Common.GetCTSIPCHome(sErrMsg)

            If sCTSIPCHome.Length = 0 Then
                Throw New Exception("Unable to obtain directory name from registry")
            End If

            ' we always give directories full access to actors group
            sCurrentTask = "Getting Actors group name from registry"
            sActorsGroup = CTCommon.Common.GetCTSIPCActorsGroup(sErrMsg)

            If sActorsGroup.Length = 0 Then
                Throw New Exception("Unable to obtain group name from registry")
            End If

            ' we always give directories full access to admins group
            sCurrentTask = "Getting Admins group name from registry"
            sAdminGroup = CTCommon.Common.GetCTSIPCAdminsGroup(sErrMsg)

            If sAdminGroup.Length = 0 Then
                Throw New Exception("Unable to obtain group name from registry")
            End If

            sCurrentTask = "Getting application root directory name from registry"
            sCTMPDir = GetCTMPHome(sErrMsg)

            If sCTMPDir.Length = 0 Then
                Throw New Exception("Unable to obtain directory name from registry")
            End If

            sCurrentTask = "Giving full permissions on application directory to " + sAdminGroup
            ' Each grant re-reads the directory's current ACL, adds an Allow rule and writes it
            ' back. The rule is built without inheritance flags, so it covers only the directory
            ' object itself, not its files or subfolders.
            dir = New DirectoryInfo(sCTMPDir)
            dirSec = dir.GetAccessControl
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(sAdminGroup, _
                                                                                 Security.AccessControl.FileSystemRights.FullControl, _
                                                                                 Security.AccessControl.AccessControlType.Allow))
            dir.SetAccessControl(dirSec)

            sCurrentTask = "Giving full permissions on application directory to " + sActorsGroup
            dir = New DirectoryInfo(sCTMPDir)
            dirSec = dir.GetAccessControl
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(sActorsGroup, _
                                                                                 Security.AccessControl.FileSystemRights.FullControl, _
                                                                                 Security.AccessControl.AccessControlType.Allow))
            dir.SetAccessControl(dirSec)

            sCurrentTask = "Giving full permissions on the SimpleIPC application directory to " + sActorsGroup
            dir = New DirectoryInfo(sCTSIPCHome)
            dirSec = dir.GetAccessControl
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(sActorsGroup, _
                                                                                 Security.AccessControl.FileSystemRights.FullControl, _
                                                                                 Security.AccessControl.AccessControlType.Allow))
            dir.SetAccessControl(dirSec)

            ' The first three grants use the home paths as read; the separator added here keeps
            ' the joins below well formed, e.g. "D:\Ipc" + "Bin" becomes "D:\Ipc\Bin".
            If Not sCTSIPCHome.EndsWith("\") Then
                sCTSIPCHome += "\"
            End If


            sCurrentTask = "Giving full permissions on the SimpleIPC bin application directory to " + sActorsGroup
            dir = New DirectoryInfo(sCTSIPCHome & "Bin")
            dirSec = dir.GetAccessControl
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(sActorsGroup, _
                                                                                 Security.AccessControl.FileSystemRights.FullControl, _
                                                                                 Security.AccessControl.AccessControlType.Allow))
            dir.SetAccessControl(dirSec)

            sCurrentTask = "Giving full permissions on the SimpleIPC Inst1 application directory to " + sActorsGroup
            dir = New DirectoryInfo(sCTSIPCHome & "Inst1")
            dirSec = dir.GetAccessControl
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(sActorsGroup, _
                                                                    Security.AccessControl.FileSystemRights.FullControl, _
                                                                    Security.AccessControl.AccessControlType.Allow))
            dir.SetAccessControl(dirSec)

            sCurrentTask = "Giving full permissions on the SimpleIPC Inst2 application directory to " + sActorsGroup
            ' Unlike the copy step, Inst2 is not checked for existence here; if it is missing,
            ' reading its ACL fails and the function returns False after the earlier grants have
            ' already been applied.
            dir = New DirectoryInfo(sCTSIPCHome & "Inst2")
            dirSec = dir.GetAccessControl
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(sActorsGroup, _
                                                    Security.AccessControl.FileSystemRights.FullControl, _
                                                    Security.AccessControl.AccessControlType.Allow))

            dir.SetAccessControl(dirSec)

            SetInitialDirectoryPermissions = True

        Catch e As Exception
            ' Records which step failed together with the exception text; grants made before the
            ' failure stay in place, since nothing is rolled back.
            sErrors = sCurrentTask + "; " + e.Message
        End Try

    End Function

    '--------------------------------------------------------
    Private Function GetCTMPHome(ByRef sErrors As String) As String
        Dim sReturn As String = String.Empty
        Dim sCurrentTask As String = String.Empty

        Try
            Dim key As Microsoft.Win32.RegistryKey
            Dim sValue As String = String.Empty

            sCurrentTask = "Opening registry " + CTMPREGKEY + " sub-key"
            ' Opened with writable set to False; a missing subkey returns Nothing, which skips the
            ' read and leaves the result empty.
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CTMPREGKEY, False)

            If Not key Is Nothing Then
                sCurrentTask = "Reading " + CTMPREGKEY + "\" + CTMPHOMEREGKEY + " value from registry"
                ' If the value name is absent, GetValue returns Nothing and calling ToString on it
                ' throws, so the catch records the error and the result stays empty.
                sValue = key.GetValue(CTMPHOMEREGKEY).ToString
                sReturn = sValue
                key.Close()
            End If
        Catch ex As Exception
            ' The step text and the exception message are joined directly, so sErrors describes
            ' where the read stopped.
            sErrors = sCurrentTask + ex.Message
        End Try

        ' Normalises Nothing to empty strings so the Length checks below and in callers cannot
        ' throw.
        If sReturn Is Nothing Then
            sReturn = String.Empty
        End If

        If sErrors Is Nothing Then
            sErrors = String.Empty
        End If

        ' Ensures an empty result always carries an explanation, e.g. when the subkey is missing;
        ' if the caller passed in sErrors that already held text, that text is kept unchanged.
        If sReturn.Length = 0 And sErrors.Length = 0 Then
            sErrors = "No value returned when reading " + CTMPREGKEY + "\" + CTMPHOMEREGKEY + " value from registry"
        End If

        Return sReturn
    End Function

End Module
