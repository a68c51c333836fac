' Stand-in for the routine host's CTCSUtils assembly, which is not part of this repository. The real
' one manages Windows accounts; this one creates no account and changes no group. It refuses blank
' names and otherwise reports in sLog what would be done.

Namespace CTCSUtils

    Public Class AcctHelper

        Public Shared Function GetAdminsGrpName(ByRef sDomain As String, ByRef sGroup As String, _
         ByRef sErrors As String) As Boolean
            sDomain = "BUILTIN"
            sGroup = "Administrators"
            Return True
        End Function

        Public Shared Function CreateLocalUser(ByVal sUser As String, ByVal sPwd As String, _
         ByRef sLog As String, ByRef sErrors As String) As Boolean
            If sUser Is Nothing OrElse sUser.Trim.Length = 0 Then
                sErrors = "User name cannot be blank"
                Return False
            End If
            sLog &= "Would create local user " & sUser & vbCrLf
            Return True
        End Function

        Public Shared Function AddUserToGroup(ByVal sDomain As String, ByVal sUser As String, _
         ByVal sGroup As String, ByRef sLog As String, ByRef sErrors As String) As Boolean
            If sUser Is Nothing OrElse sUser.Trim.Length = 0 Then
                sErrors = "User name cannot be blank"
                Return False
            End If
            If sGroup Is Nothing OrElse sGroup.Trim.Length = 0 Then
                sErrors = "Group name cannot be blank"
                Return False
            End If
            sLog &= "Would add " & sDomain & "\" & sUser & " to the " & sGroup & " group" & vbCrLf
            Return True
        End Function
    End Class

End Namespace
