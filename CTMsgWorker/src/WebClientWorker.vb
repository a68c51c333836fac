Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Posts form data to a page of the remote peer and hands back the reply's body. Used once per
''' call and then disposed.
''' </summary>
Friend Class WebClientWorker
    Implements IDisposable

    ''' <summary>
    ''' Posts sPostData (form data such as "acks=...") to sURL, waiting iTimeout milliseconds.
    ''' Returns True with the reply's body in sRetVal when the reply came back. On failure returns
    ''' False with sErrors set, and bNetworkError True when the failure was a network failure, i.e.
    ''' its message holds one of the texts in Constants.WEBTIMEDOUTMSGS.
    ''' Does not throw an exception.
    ''' </summary>
    Friend Function DoPost( _
     ByVal sURL As String, _
     ByVal iTimeout As Integer, _
     ByVal sPostData As String, _
     ByRef sRetVal As String, _
     ByRef bNetworkError As Boolean, _
     ByRef sErrors As String) _
     As Boolean

        Dim sOp As String = String.Empty
        Dim oReq As HttpWebRequest
        Dim oResp As WebResponse
        Dim oStrm As Stream
        Dim abData() As Byte
        Dim sMsg As String

        bNetworkError = False
        Try
            sOp = "Preparing post to " & sURL
            abData = Encoding.UTF8.GetBytes(sPostData)
            oReq = CType(WebRequest.Create(sURL), HttpWebRequest)
            oReq.KeepAlive = False
            oReq.Timeout = iTimeout
            oReq.ReadWriteTimeout = iTimeout
            oReq.Method = "POST"
            oReq.ContentType = "application/x-www-form-urlencoded"
            oReq.ContentLength = abData.Length

            sOp = "Posting form data to " & sURL
            oStrm = oReq.GetRequestStream()
            oStrm.Write(abData, 0, abData.Length)
            oStrm.Close()

            sOp = "Reading reply from " & sURL
            oResp = oReq.GetResponse()
            Using oReader As New StreamReader(oResp.GetResponseStream())
                sRetVal = oReader.ReadToEnd()
            End Using
            oResp.Close()
            Return True
        Catch ex As Exception
            sErrors = sOp & "; " & ex.Message
            For Each sMsg In Constants.WEBTIMEDOUTMSGS.Split("|"c)
                If ex.Message.IndexOf(sMsg, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    bNetworkError = True
                End If
            Next
        End Try
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
