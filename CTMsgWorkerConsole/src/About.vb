' A dialog that closes on OK and, when its link is clicked, opens the link label's text in a new
' Internet Explorer window.
Imports System.Drawing.Image
Public Class About
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub lblURL_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblURL.LinkClicked

        Dim stinfo As ProcessStartInfo = New ProcessStartInfo

        Try
            ' Shell execution lets "iexplore" be found by name without a full path.
            stinfo.UseShellExecute = True
            stinfo.FileName = "iexplore"
            stinfo.Arguments = "-new " & Me.lblURL.Text
            ' If the browser fails to start, the empty Catch swallows the error and the click does
            ' nothing.
            Process.Start(stinfo)
        Catch ex As Exception
        End Try
    End Sub
End Class
