Imports System.IO
Imports System.Net

Public Class Form1
    Private WithEvents _wc As New WebClient
    ''' <summary>
    ''' Target file sits next to this program, so each write replaces the copy already in the
    ''' startup folder.
    ''' </summary>
    Private _Path As String = Path.Combine(Application.StartupPath, "Traducteur.exe")

    Sub New()
        InitializeComponent()
        ' Download starts only after InitializeComponent, so ProgressBar1 exists when progress
        ' events arrive.
        _wc.DownloadDataAsync(New Uri("http://updates.example/Logiciels/Traducteur/Traducteur.exe"))
    End Sub

    Private Sub _wc_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles _wc.DownloadProgressChanged
        ' ProgressPercentage runs 0 to 100, which matches the progress bar's default range.
        Me.ProgressBar1.Value = e.ProgressPercentage
    End Sub

    Private Sub _wc_DownloadDataCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs) Handles _wc.DownloadDataCompleted
        Try
            With e
                Try
                    ' Reading Result throws if the download failed or was cancelled; a write
                    ' failure waits 500 ms and retries.
                    File.WriteAllBytes(_Path, .Result)
                    Process.Start(_Path)
                    Exit Sub
                Catch ex As Exception
                    Threading.Thread.Sleep(500)
                End Try
                Try
                    File.WriteAllBytes(_Path, .Result)
                    Process.Start(_Path)
                    Exit Sub
                Catch ex As Exception
                    Threading.Thread.Sleep(800)
                End Try
                ' Third and last attempt; any exception here reaches the outer handler's message.
                File.WriteAllBytes(_Path, .Result)
                Process.Start(_Path)
            End With
        Catch ex As Exception
            MsgBox("Erreur de téléchargement")
        Finally
            ' Runs after success or failure, so this program always closes.
            Application.Exit()
        End Try
    End Sub

End Class
