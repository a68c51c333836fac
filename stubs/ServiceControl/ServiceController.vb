' Stand-in for the Windows service manager behind System.ServiceProcess.ServiceController, which
' Mono does not implement on Linux. It holds only the members that the console calls. A service is
' installed when HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\<name> has an ImagePath value
' (the service's exe), as Windows keeps it. The service runs under mono-service with the lock file
' <ImagePath>.lock, and it is Running while that file names a live process.
Imports Microsoft.Win32

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable

        Private Const SERVICESKEY As String = "SYSTEM\CurrentControlSet\Services"
        Private ReadOnly msServiceName As String

        Public Sub New(ByVal sName As String)
            msServiceName = sName
        End Sub

        ''' <summary>
        ''' One controller per installed service.
        ''' </summary>
        Public Shared Function GetServices() As ServiceController()
            Dim oServices As New List(Of ServiceController)
            Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(SERVICESKEY)
                If Not (oKey Is Nothing) Then
                    For Each sName As String In oKey.GetSubKeyNames
                        If Not (ImagePathOf(sName) Is Nothing) Then oServices.Add(New ServiceController(sName))
                    Next
                End If
            End Using
            Return oServices.ToArray
        End Function

        Public ReadOnly Property ServiceName() As String
            Get
                Return msServiceName
            End Get
        End Property

        ''' <summary>
        ''' Read each time it is asked, so Refresh has nothing to reload.
        ''' </summary>
        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                Try
                    ' A process that has ended, or ended and was never reaped, is not found.
                    Process.GetProcessById(LockedPid())
                    Return ServiceControllerStatus.Running
                Catch ex As Exception
                    Return ServiceControllerStatus.Stopped
                End Try
            End Get
        End Property

        Public Sub Start()
            Dim sImagePath As String = ImagePath()
            Dim oInfo As New ProcessStartInfo("mono-service", "-l:""" & sImagePath & ".lock"" -d:""" & _
             IO.Path.GetDirectoryName(sImagePath) & """ """ & sImagePath & """")
            oInfo.UseShellExecute = False
            Process.Start(oInfo).WaitForExit()
        End Sub

        ''' <summary>
        ''' Sends SIGTERM, on which mono-service runs the service's OnStop and ends.
        ''' </summary>
        Public Sub [Stop]()
            Dim oInfo As New ProcessStartInfo("kill", LockedPid().ToString)
            oInfo.UseShellExecute = False
            Process.Start(oInfo).WaitForExit()
        End Sub

        Public Sub Refresh()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function LockedPid() As Integer
            Return CInt(IO.File.ReadAllText(ImagePath() & ".lock").Trim)
        End Function

        Private Function ImagePath() As String
            Dim sImagePath As String = ImagePathOf(msServiceName)
            If sImagePath Is Nothing Then Throw New InvalidOperationException("Service " & msServiceName & " was not found")
            Return sImagePath
        End Function

        Private Shared Function ImagePathOf(ByVal sName As String) As String
            Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(SERVICESKEY & "\" & sName)
                If oKey Is Nothing Then Return Nothing
                Return CStr(oKey.GetValue("ImagePath"))
            End Using
        End Function

    End Class

End Namespace
