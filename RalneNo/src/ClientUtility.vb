' Uploads a local file, lists remote files and directories, and downloads a remote file's bytes by
' delegating to WebClientUtility. Each call first checks that the web name is not blank and passes
' the shared Timeout along. Exceptions raised inside the Try blocks are caught, and their messages
' are reported in the result's Errors text. The three result classes expose read-only properties
' filled through Friend setters. Their getters turn any null into an empty string, array or list,
' so callers can read them without null checks.
Imports System
Imports System.IO

Public Class ClientUtility
    
    ''' <summary>
    ''' 180000 ms is 3 minutes; every remote call passes this value unchanged, and the Timeout
    ''' setter accepts any Long without range checks.
    ''' </summary>
    Private miTimeOut As Long = 180000 ' Milliseconds = 3 minutes
    Public Property Timeout() As Long
        Get
            Return miTimeOut
        End Get
        Set(ByVal value As Long)
            miTimeOut = value
        End Set
    End Property

    ' sWeb - The web to be posted to
    Public Function UploadFile(ByVal sWeb As String, ByVal sLocalFilePathAndName As String, _
                              ByVal sRemoteFileName As String _
                              ) As UploadFileRetStruct

        ' ReturnValue starts False, so it stays False on every path except a successful PushFile.
        Dim ret As New UploadFileRetStruct

        Try


            ' A null or whitespace-only web name trims to empty and is rejected; for example "  "
            ' becomes "" and the exception message ends up in Errors.
            If (sWeb Is Nothing) Then sWeb = String.Empty
            sWeb = sWeb.Trim()
            If (sWeb.Length = 0) Then Throw New Exception("Web name cannot be blank")

            ' Unlike the web name, an empty remote file name is not rejected here; it is passed on
            ' as is.
            If (sRemoteFileName Is Nothing) Then sRemoteFileName = String.Empty

            Dim oWebClientUtility As WebClientUtility
            Dim sErr As String = String.Empty
            oWebClientUtility = New WebClientUtility()

            ' PushFile's Boolean result picks the branch, and the remote name is recorded only on
            ' success; on failure the text in sErr becomes the Errors value.
            If (oWebClientUtility.PushFile(sWeb, sLocalFilePathAndName, sRemoteFileName, Me.Timeout, sErr)) Then
                ret.SetReturnVal(True)
                ret.SetRemoteFileName(sRemoteFileName)
            Else
                ret.SetErrors(sErr)
            End If

            oWebClientUtility.Dispose()

        Catch ex As Exception
            ret.SetErrors(ex.Message)
        End Try

        Return ret
    End Function

    Public Function GetRemoteFileList(ByVal sWeb As String, _
                                      ByVal sStartDir As String) As ListFilesRetStruct

        Dim ret As New ListFilesRetStruct
        ' Created before the Try so that the Catch block can also dispose it.
        Dim oWebClientUtility As New WebClientUtility()
        Try
            Dim sErr As String = String.Empty

            Dim oFilesAL As New ArrayList
            Dim oDirsAL As New ArrayList

            If (sWeb Is Nothing) Then sWeb = String.Empty
            sWeb = sWeb.Trim()
            If (sWeb.Length = 0) Then Throw New Exception("Web name cannot be blank")
            If (sStartDir Is Nothing) Then sStartDir = String.Empty

            ' The two ArrayLists are handed in to be filled with file and directory names, which
            ' the result object then holds.
            oWebClientUtility.GetRemoteFileList(sWeb, sStartDir, Me.Timeout, oFilesAL, oDirsAL, sErr)
            ret.SetDirectoryNames(oDirsAL)
            ret.SetFileNames(oFilesAL)
            ' Errors is always set here, even to an empty string, so callers tell success from
            ' failure by checking whether Errors is empty; there is no Boolean as in UploadFile.
            ret.SetErrors(sErr)

            oWebClientUtility.Dispose()
        Catch ex As Exception
            oWebClientUtility.Dispose()
            ret.SetErrors(ex.Message)
        End Try

        Return ret
    End Function

    Public Function GetRemoteFile(ByVal sWeb As String, ByVal sPathAndFile As String) As GetFileRetStruct

        Dim ret As New GetFileRetStruct
        Dim oWebClientUtility As New WebClientUtility()
        Try
            Dim sErr As String = String.Empty
            ' Storing an empty array first means FileBytes is empty rather than stale if
            ' validation below throws.
            Dim bFileBytes As Byte() = New Byte() {}
            ret.SetFileBytes(bFileBytes)

            If (sWeb Is Nothing) Then sWeb = String.Empty
            sWeb = sWeb.Trim()
            If (sWeb.Length = 0) Then Throw New Exception("Web name cannot be blank")
            If (sPathAndFile Is Nothing) Then sPathAndFile = String.Empty
            ' The file name is not trimmed, so a name of only spaces passes this check.
            If (sPathAndFile.Length = 0) Then Throw New Exception("File name cannot be blank")

            oWebClientUtility.GetRemoteFileBytes(sWeb, sPathAndFile, Me.Timeout, bFileBytes, sErr)

            ret.SetFileBytes(bFileBytes)
            ret.SetErrors(sErr)

            oWebClientUtility.Dispose()
        Catch ex As Exception
            oWebClientUtility.Dispose()
            ret.SetErrors(ex.Message)
        End Try

        Return ret
    End Function

End Class

''' <summary>
''' Carries downloaded bytes plus error text; FileBytes is never null for readers.
''' </summary>
Public Class GetFileRetStruct

    Private mbFileBytes As Byte() = New Byte() {}
    Public ReadOnly Property FileBytes() As Byte()
        Get
            If (mbFileBytes Is Nothing) Then mbFileBytes = New Byte() {}
            Return mbFileBytes
        End Get
    End Property
    ''' <summary>
    ''' Keeps the caller's array reference itself; a null argument is replaced with an empty array.
    ''' </summary>
    Friend Sub SetFileBytes(ByVal sVal As Byte())
        If (sVal Is Nothing) Then
            mbFileBytes = New Byte() {}
        Else
            mbFileBytes = sVal
        End If
    End Sub

    Private msErrors As String = String.Empty
    Public ReadOnly Property Errors() As String
        Get
            If (msErrors Is Nothing) Then msErrors = String.Empty
            Return msErrors
        End Get
    End Property
    Friend Sub SetErrors(ByVal sVal As String)
        If (sVal Is Nothing) Then
            msErrors = String.Empty
        Else
            msErrors = sVal
        End If
    End Sub

End Class

''' <summary>
''' Holds directory and file name lists plus error text. The setters store the passed ArrayList
''' itself, so later changes to that list show through FileNames or DirectoryNames.
''' </summary>
Public Class ListFilesRetStruct

    Private moFileNames As New ArrayList
    Public ReadOnly Property FileNames() As ArrayList
        Get
            If (moFileNames Is Nothing) Then moFileNames = New ArrayList
            Return moFileNames
        End Get
    End Property
    Friend Sub SetFileNames(ByVal sVal As ArrayList)
        If (sVal Is Nothing) Then
            moFileNames = New ArrayList
        Else
            moFileNames = sVal
        End If
    End Sub

    Private moDirectoryNames As New ArrayList
    Public ReadOnly Property DirectoryNames() As ArrayList
        Get
            If (moDirectoryNames Is Nothing) Then moDirectoryNames = New ArrayList
            Return moDirectoryNames
        End Get
    End Property
    Friend Sub SetDirectoryNames(ByVal sVal As ArrayList)
        If (sVal Is Nothing) Then
            moDirectoryNames = New ArrayList
        Else
            moDirectoryNames = sVal
        End If
    End Sub

    Private msErrors As String = String.Empty
    Public ReadOnly Property Errors() As String
        Get
            If (msErrors Is Nothing) Then msErrors = String.Empty
            Return msErrors
        End Get
    End Property
    Friend Sub SetErrors(ByVal sVal As String)
        If (sVal Is Nothing) Then
            msErrors = String.Empty
        Else
            msErrors = sVal
        End If
    End Sub

End Class

''' <summary>
''' Reports an upload outcome. RemoteFileName is filled only when ReturnValue is True, and Errors
''' only on failure.
''' </summary>
Public Class UploadFileRetStruct

    Private mbReturn As Boolean
    Public ReadOnly Property ReturnValue() As Boolean
        Get
            Return mbReturn
        End Get
    End Property
    Friend Sub SetReturnVal(ByVal bVal As Boolean)
        mbReturn = bVal
    End Sub

    Private msRemoteFileName As String = String.Empty
    Public ReadOnly Property RemoteFileName() As String
        Get
            If (msRemoteFileName Is Nothing) Then msRemoteFileName = String.Empty
            Return msRemoteFileName
        End Get
    End Property
    Friend Sub SetRemoteFileName(ByVal sVal As String)
        If (sVal Is Nothing) Then
            msRemoteFileName = String.Empty
        Else
            msRemoteFileName = sVal
        End If
    End Sub

    Private msErrors As String = String.Empty
    Public ReadOnly Property Errors() As String
        Get
            If (msErrors Is Nothing) Then msErrors = String.Empty
            Return msErrors
        End Get
    End Property
    Friend Sub SetErrors(ByVal sVal As String)
        If (sVal Is Nothing) Then
            msErrors = String.Empty
        Else
            msErrors = sVal
        End If
    End Sub

End Class
