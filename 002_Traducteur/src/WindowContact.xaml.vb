' Contact dialog: one button copies a fixed address to the clipboard, confirms it and closes the
' window; the other only closes it.
Imports System.Windows

Public Class WindowContact

    Private Sub ButtonCopyMail_Click(sender As Object, e As Windows.RoutedEventArgs)
        Try
            ' If the clipboard call throws, the error is traced and the window stays open.
            Clipboard.SetText("contact@mail.example")
            MsgBox("Adresse mail copiée")
            Me.Close()
        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As Windows.RoutedEventArgs)
        Try
            Me.Close()
        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try
    End Sub
End Class
