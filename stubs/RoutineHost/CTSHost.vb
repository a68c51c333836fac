' Stand-in for the routine host's CTSHost assembly, which is not part of this repository. HostWorker
' is the host's remote object; the stand-in host (CTRClient.SessionEntry) runs routines in the
' calling process and never publishes it, so an ipc:// lookup of it finds no process to stop.

Namespace CTSHost

    Public Class HostWorker
        Inherits MarshalByRefObject

        Public Function GetServerStats() As CTCommon.Common.ServerStatStruct
            Return New CTCommon.Common.ServerStatStruct
        End Function

        Public Sub ReleaseSession(ByVal sSessionID As String)
        End Sub
    End Class

End Namespace
