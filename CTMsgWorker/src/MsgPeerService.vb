Imports System.ServiceProcess

''' <summary>
''' The Windows service "CT Messaging Peer For PHP": its start runs a MsgWorker, its stop stops it,
''' and a MsgWorker that raises PerformStop stops the service.
''' </summary>
Public Class MsgPeerService
    Inherits ServiceBase

    Private WithEvents moMsgWorker As MsgWorker

    Public Sub New()
        Me.ServiceName = Constants.MSGPEERSERVICENAME
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New MsgPeerService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        moMsgWorker = New MsgWorker
        moMsgWorker.StartProcessing()
    End Sub

    Protected Overrides Sub OnStop()
        moMsgWorker.StopProcessing()
    End Sub

    Private Sub moMsgWorker_PerformStop() Handles moMsgWorker.PerformStop
        Me.Stop()
    End Sub

End Class
