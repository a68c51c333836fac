' Stand-in for the routine host's CTRClient assembly, which is not part of this repository. The
' routine host itself is not rebuilt: a session is a name handed out by this process, and a routine
' is a public method of a .NET class, run here in this process.
'
' ObtainSession refuses with these reason codes, the members of
' CTMsgWorker.Constants.ObtainSessionRejectReason:
'   1 BlankInstance      the instance name is blank
'   2 BlankApplication   the application name is blank
'   3 UnknownInstance    <host home>\<instance> is not a folder
Imports System.IO
Imports System.Reflection

Namespace CTRClient

    Public Class SessionEntry
        Private Const REJECTBLANKINSTANCE As Integer = 1
        Private Const REJECTBLANKAPPLICATION As Integer = 2
        Private Const REJECTUNKNOWNINSTANCE As Integer = 3

        ''' <summary>
        ''' Gives a session ID of five "+"-separated parts, the second being this process's ID.
        ''' </summary>
        Public Function ObtainSession(ByRef sSessionID As String, ByVal sInst As String, _
         ByVal sApp As String, ByRef iReason As Integer) As Boolean
            Dim sErrors As String = String.Empty
            If sInst Is Nothing OrElse sInst.Trim.Length = 0 Then
                iReason = REJECTBLANKINSTANCE
                Return False
            End If
            If sApp Is Nothing OrElse sApp.Trim.Length = 0 Then
                iReason = REJECTBLANKAPPLICATION
                Return False
            End If
            Dim sHome As String = CTCommon.Common.GetCTSIPCHome(sErrors)
            If sHome.Length = 0 OrElse Not Directory.Exists(Path.Combine(sHome, sInst)) Then
                iReason = REJECTUNKNOWNINSTANCE
                Return False
            End If
            sSessionID = String.Join("+", New String() {"CTS", _
             CStr(Process.GetCurrentProcess.Id), Environment.MachineName, sInst, Guid.NewGuid.ToString("N")})
            Return True
        End Function

        ''' <summary>
        ''' Runs public method sRoutine of the class named by sApp with the input arguments, each
        ''' converted to its parameter's type. The result's text is the one output argument; a
        ''' failure puts its message in oErrors and returns False.
        ''' </summary>
        Public Function BasicRoutineCall1(ByRef sSessionID As String, ByVal sInst As String, _
         ByVal sApp As String, ByVal sRoutine As String, ByVal oInArgs As ArrayList, _
         ByRef oOutArgs As ArrayList, ByRef oErrors As ArrayList, ByRef oWarnings As ArrayList) As Boolean
            Dim iReason As Integer
            oOutArgs = New ArrayList
            oErrors = New ArrayList
            oWarnings = New ArrayList
            If oInArgs Is Nothing Then oInArgs = New ArrayList
            Try
                If sSessionID Is Nothing OrElse sSessionID.Length = 0 Then
                    If Not ObtainSession(sSessionID, sInst, sApp, iReason) Then
                        Throw New Exception("Session refused with reason " & iReason)
                    End If
                End If
                Dim oType As Type = Type.GetType(sApp)
                If oType Is Nothing Then Throw New Exception("Application " & sApp & " not found")
                For Each oMethod As MethodInfo In oType.GetMethods()
                    Dim oParams() As ParameterInfo = oMethod.GetParameters()
                    If oMethod.Name = sRoutine And oParams.Length = oInArgs.Count Then
                        Dim oValues(oParams.Length - 1) As Object
                        Try
                            For i As Integer = 0 To oParams.Length - 1
                                oValues(i) = Convert.ChangeType(oInArgs(i), oParams(i).ParameterType)
                            Next
                        Catch ex As Exception
                            ' The arguments do not fit this overload; try the next one.
                            Continue For
                        End Try
                        Dim oTarget As Object = Nothing
                        If Not oMethod.IsStatic Then oTarget = Activator.CreateInstance(oType)
                        Dim oResult As Object = oMethod.Invoke(oTarget, oValues)
                        oOutArgs.Add(If(oResult Is Nothing, String.Empty, oResult.ToString))
                        Return True
                    End If
                Next
                Throw New Exception("Routine " & sRoutine & " with " & oInArgs.Count & " arguments not found in " & sApp)
            Catch ex As TargetInvocationException
                oErrors.Add(ex.InnerException.Message)
            Catch ex As Exception
                oErrors.Add(ex.Message)
            End Try
            Return False
        End Function
    End Class

End Namespace
