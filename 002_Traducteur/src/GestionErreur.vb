' Reports an exception by sending its type name, message and stack trace through Mail.Send, and
' ignores any failure.
Imports System.Windows
Imports System.Reflection

Public Module GestionErreur

    Public Sub Trace(ByVal ex As Exception)
        Try
            Mail.Send(ex.GetType.FullName & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ControlChars.NewLine & ex.StackTrace)
        Catch iex As Exception

        End Try
    End Sub
End Module
