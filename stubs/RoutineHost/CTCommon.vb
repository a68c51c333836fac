' Stand-in for the routine host's CTCommon assembly, which is not part of this repository. It holds
' only the members that this repository calls. The host's home folder and its three group names are
' read from values under HKEY_LOCAL_MACHINE\SOFTWARE\RoutineHostStandIn: Home, ActorsGroup,
' CliUsersGroup and AdminsGroup (the README says how to set them).
Imports Microsoft.Win32

Namespace CTCommon

    Public Class Common
        Private Const HOSTREGKEY As String = "SOFTWARE\RoutineHostStandIn"

        ''' <summary>
        ''' What the host reports of a server process; Application is Nothing when it hosts none.
        ''' </summary>
        Public Structure ServerStatStruct
            Dim Application As String
        End Structure

        ''' <summary>
        ''' The file name of a path without its folder and extension, with either separator:
        ''' "C:\x\ABC.xml" and "/x/ABC.xml" both give "ABC".
        ''' </summary>
        Public Shared Function ParseTokenFileName(ByVal sPath As String) As String
            Dim sName As String = ParseCurrentDirectoryFromPath(sPath)
            Dim iDot As Integer = sName.LastIndexOf("."c)
            If iDot > 0 Then sName = sName.Substring(0, iDot)
            Return sName
        End Function

        ''' <summary>
        ''' The last name in a path, with either separator: ".../log/20261215" gives "20261215".
        ''' </summary>
        Public Shared Function ParseCurrentDirectoryFromPath(ByVal sPath As String) As String
            If sPath Is Nothing Then Return String.Empty
            sPath = sPath.TrimEnd("\"c, "/"c)
            Return sPath.Substring(sPath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function

        ''' <summary>
        ''' True only when every character is A-Z, a-z, 0-9 or an underscore.
        ''' </summary>
        Public Shared Function StringIsAlphaNumericOrUBar(ByVal sValue As String) As Boolean
            If sValue Is Nothing Then Return False
            For Each c As Char In sValue
                If Not ((c >= "A"c And c <= "Z"c) Or (c >= "a"c And c <= "z"c) _
                 Or (c >= "0"c And c <= "9"c) Or c = "_"c) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Shared Function GetCTSIPCHome(ByRef sErrors As String) As String
            Return ReadHostValue("Home", sErrors)
        End Function

        Public Shared Function GetCTSIPCActorsGroup(ByRef sErrors As String) As String
            Return ReadHostValue("ActorsGroup", sErrors)
        End Function

        Public Shared Function GetCTSIPCCliUsersGroup(ByRef sErrors As String) As String
            Return ReadHostValue("CliUsersGroup", sErrors)
        End Function

        Public Shared Function GetCTSIPCAdminsGroup(ByRef sErrors As String) As String
            Return ReadHostValue("AdminsGroup", sErrors)
        End Function

        ''' <summary>
        ''' Reads one value of the host's key; a missing key or value gives an empty result with
        ''' sErrors set. Does not throw an exception.
        ''' </summary>
        Private Shared Function ReadHostValue(ByVal sName As String, ByRef sErrors As String) As String
            Dim sValue As String = String.Empty
            Dim sOp As String = "Opening registry " & HOSTREGKEY & " sub-key"
            Try
                Dim oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(HOSTREGKEY, False)
                If oKey IsNot Nothing Then
                    sOp = "Reading " & HOSTREGKEY & "\" & sName & " value from registry"
                    sValue = oKey.GetValue(sName).ToString
                    oKey.Close()
                End If
            Catch ex As Exception
                sErrors = sOp & "; " & ex.Message
            End Try
            If sErrors Is Nothing Then sErrors = String.Empty
            If sValue.Length = 0 And sErrors.Length = 0 Then
                sErrors = "No value returned when reading " & HOSTREGKEY & "\" & sName & " value from registry"
            End If
            Return sValue
        End Function
    End Class

End Namespace
