Public Class UpdateTests

    ''' <summary>
    ''' The updater, run under Mono in the display that the test run is given, downloads
    ''' Traducteur.exe through the stand-in, writes it beside itself, starts it and closes.
    ''' </summary>
    <Fact>
    Public Sub UpdaterWritesTheServedTraducteurBesideItselfAndCloses()
        Using server As New StandInServer
            Dim served As String = Path.Combine(server.Folder, "Logiciels", "Traducteur", "Traducteur.exe")
            IO.File.Copy(StandInServer.BuiltFile("Traducteur.exe"), served)
            Dim appFolder As String = StandInServer.NewFolder()
            For Each name As String In {"UpdateApplication.exe", "UpdateApplication.exe.config"}
                IO.File.Copy(StandInServer.BuiltFile(name), Path.Combine(appFolder, name))
            Next

            Dim start As New ProcessStartInfo("mono", """" & Path.Combine(appFolder, "UpdateApplication.exe") & """") With {.UseShellExecute = False}
            start.EnvironmentVariables("http_proxy") = server.Proxy
            Using updater As Process = Process.Start(start)
                Dim closed As Boolean = updater.WaitForExit(60000)
                If Not closed Then updater.Kill()
                Assert.True(closed, "the updater did not close by itself")
            End Using

            Assert.Equal(IO.File.ReadAllBytes(served), IO.File.ReadAllBytes(Path.Combine(appFolder, "Traducteur.exe")))
        End Using
    End Sub

    ''' <summary>
    ''' An error traced by Traducteur reaches the report host's mail.php with its type and message.
    ''' </summary>
    <Fact>
    Public Sub TracedErrorIsSentToTheReportHost()
        Using server As New StandInServer
            WebRequest.DefaultWebProxy = New WebProxy(server.Proxy)
            GestionErreur.Trace(New InvalidOperationException("Ligne introuvable"))

            Dim log As String = Path.Combine(server.Folder, "mail.log")
            For i As Integer = 1 To 100
                If IO.File.Exists(log) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.StartsWith("ErreurTraducteur: System.InvalidOperationException" & vbCrLf & "Ligne introuvable", IO.File.ReadAllText(log))
        End Using
    End Sub
End Class
