' Sends an error report as a fire-and-forget HTTP GET, with the message URL-encoded into the query
' string. MailCallback only ends the request and closes the response, and failures at either step
' are swallowed.
Imports System.Net
Imports System.Web

Public Module Mail

    Public Sub Send(message As String)
        Try
            Dim id As String = "support@reports.example"
            message = HttpUtility.UrlEncode(message)
            Dim uri As String = "http://reports.example/Logiciels/mail.php?id=app&to=" & id & "&subject=ErreurTraducteur&message=" & message
            Dim hr As HttpWebRequest = HttpWebRequest.Create(uri)
            hr.BeginGetResponse(AddressOf MailCallback, hr)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MailCallback(ByVal ar As IAsyncResult)
        Try
            Dim hr As HttpWebRequest = ar.AsyncState
            Dim res As HttpWebResponse = hr.EndGetResponse(ar)
            res.Close()
        Catch ex As Exception
        End Try
    End Sub
End Module
