''' <summary>
''' Runs the update-server stand-in from stubs/ under Mono on a free port, serving a new temporary
''' folder, until disposed.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    ''' <summary>
    ''' Each instance serves its own new folder.
    ''' </summary>
    Public ReadOnly Folder As String = NewFolder()
    Public ReadOnly Proxy As String
    Private ReadOnly _Process As Process

    Public Sub New()
        ' The folder the served files are copied into must exist before a test writes there.
        Directory.CreateDirectory(Path.Combine(Folder, "Logiciels", "Traducteur"))
        ' Port 0 makes the system pick a free port. The listener is stopped so the child process
        ' can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Proxy = "http://127.0.0.1:" & port
        _Process = Process.Start(New ProcessStartInfo("mono", """" & BuiltFile("UpdateServer.exe") & """ """ & Folder & """ " & port) With {.UseShellExecute = False})
        ' Polls up to 100 times, 100 ms apart, until a connection succeeds.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Shared Function BuiltFile(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    Public Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' Kill is needed because the server's accept loop never ends by itself.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Process.Kill()
        _Process.Dispose()
    End Sub
End Class
