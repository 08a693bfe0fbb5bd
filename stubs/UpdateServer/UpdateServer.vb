' Stand-in for the maker's web server, the update and report host that the code names and that
' can't be had here. It serves the files of the folder given on its command line by URL path
' (/Logiciels/Traducteur/LastVersion.txt, /Logiciels/Traducteur/Traducteur.exe), 404 for a file the
' folder lacks, and records the subject and message of each /Logiciels/mail.php request, printed and
' appended to mail.log in that folder. It answers requests sent to it as an HTTP proxy too (with the
' absolute URL in the request line), so a run reaches it through http_proxy and the code's host
' names stay as they are.
'
' Usage: mono UpdateServer.exe FOLDER PORT
Module UpdateServer

    Private _Folder As String

    Sub Main(args As String())
        _Folder = Path.GetFullPath(args(0))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("Serving " & _Folder & " on http://127.0.0.1:" & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(client))
        Loop
    End Sub

    Private Sub Answer(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Text.Encoding.ASCII)
                ' Request line, then the headers up to the blank line; these requests have no body.
                Dim target As String = reader.ReadLine().Split(" "c)(1)
                Do Until String.IsNullOrEmpty(reader.ReadLine())
                Loop

                Dim url As New Uri(New Uri("http://localhost/"), target)
                Dim status As String = "200 OK"
                Dim body As Byte() = {}
                If url.AbsolutePath = "/Logiciels/mail.php" Then
                    Dim query = Web.HttpUtility.ParseQueryString(url.Query)
                    Dim line As String = query("subject") & ": " & query("message")
                    Console.WriteLine(line)
                    SyncLock _Folder
                        File.AppendAllText(Path.Combine(_Folder, "mail.log"), line & Environment.NewLine)
                    End SyncLock
                Else
                    Dim filePath As String = Path.Combine(_Folder, Uri.UnescapeDataString(url.AbsolutePath).TrimStart("/"c))
                    If File.Exists(filePath) Then
                        body = File.ReadAllBytes(filePath)
                    Else
                        status = "404 Not Found"
                    End If
                End If
                Console.WriteLine(status & " " & url.ToString)

                Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
                    "Content-Type: application/octet-stream" & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf &
                    "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
End Module
