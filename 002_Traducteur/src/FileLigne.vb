' Holds one line of a file and writes a change of translation straight to its FileContent row.
Imports System.Data.SqlServerCe

Public Class FileLigne

    ''' <summary>
    ''' Setting the field directly keeps construction from the database from triggering the setter's
    ''' UPDATE.
    ''' </summary>
    Public Sub New(texteTraduit As String)
        Me._texteTraduit = texteTraduit
    End Sub
    Private _IdLine As Long
    Public Property IdLine() As Long
        Get
            Return _IdLine
        End Get
        Set(value As Long)
            _IdLine = value
        End Set
    End Property

    Private _Header As String
    Public Property Header() As String
        Get
            Return _Header
        End Get
        Set(value As String)
            _Header = value
        End Set
    End Property

    Private _Texte As String
    Public Property Texte() As String
        Get
            Return _Texte
        End Get
        Set(value As String)
            _Texte = value
        End Set
    End Property

    Private _texteTraduit As String
    Public Property TexteTraduit() As String
        Get
            Return _texteTraduit
        End Get
        Set(value As String)

            Try
                ' No write happens between Nothing and "". IdLine must be set first because it
                ' selects the row, and on failure the old value stays. No change notification is
                ' raised.
                If _texteTraduit = value Then Return

                Using db As New DbData
                    db.CommandText = "UPDATE FileContent SET texteTraduit = @value WHERE IdLine = " & IdLine.ToString
                    db.Parameters.Add("@value", value)
                    db.ExecuteNonquery()
                End Using

                _texteTraduit = value
            Catch ex As Exception
                MsgBox("Erreur enregistrement traduction")
            End Try
        End Set
    End Property

End Class
