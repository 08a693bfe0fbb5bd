' Wraps one SQL Server Compact connection and one command, so callers set CommandText and
' Parameters and then run them. The connection is built from the shared ConnectionString in New
' and opened by whichever Execute or BeginTran call comes first; it stays open until Dispose.
' BeginTran attaches a transaction to the command, so every later execute runs inside it until
' CommitTran or RollbackTran detaches it.
Imports System.Data.SqlServerCe

Public Class DbData
    Implements IDisposable

    ''' <summary>
    ''' Read only in New, so it must be set before an instance is created; changing it later affects
    ''' only new instances.
    ''' </summary>
    Public Shared ConnectionString As String
    Private _Connection As SqlCeConnection
    Private _Command As SqlCeCommand
    Private _Transaction As SqlCeTransaction

    Public Sub New()
        _Connection = New SqlCeConnection(ConnectionString)
        _Command = New SqlCeCommand
        _Command.Connection = _Connection
    End Sub

    Public Property CommandText As String
        Get
            Return _Command.CommandText
        End Get
        Set(value As String)
            _Command.CommandText = value
        End Set
    End Property

    Public Property CommandTimeout As Integer
        Get
            Return _Command.CommandTimeout
        End Get
        Set(value As Integer)
            _Command.CommandTimeout = value
        End Set
    End Property

    Public ReadOnly Property Parameters As SqlCeParameterCollection
        Get
            Return _Command.Parameters
        End Get
    End Property

    Public Sub ExecuteNonquery()
        ' Opens only when not already Open, so repeated executes on one instance reuse the same
        ' open connection.
        If _Connection.State <> ConnectionState.Open Then
            _Connection.Open()
        End If

        _Command.ExecuteNonQuery()
    End Sub

    Public Function ExecuteScalar() As Object
        If _Connection.State <> ConnectionState.Open Then
            _Connection.Open()
        End If

        Return _Command.ExecuteScalar()
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        If _Connection.State <> ConnectionState.Open Then
            _Connection.Open()
        End If

        ' Nothing here closes the connection, so the returned reader stays usable until this
        ' object is disposed.
        Return _Command.ExecuteReader()
    End Function

    Public Sub BeginTran()
        If _Connection.State <> ConnectionState.Open Then
            _Connection.Open()
        End If

        ' The connection is opened first because BeginTransaction needs an open connection.
        _Transaction = _Connection.BeginTransaction
        _Command.Transaction = _Transaction
    End Sub

    Public Sub RollbackTran()
        ' Needs a prior BeginTran; otherwise _Transaction is Nothing and this call throws a
        ' NullReferenceException.
        _Transaction.Rollback()
        _Transaction = Nothing
        _Command.Transaction = _Transaction
    End Sub

    Public Sub CommitTran()
        _Transaction.Commit()
        _Transaction = Nothing
        ' Detaching the transaction makes later executes run outside any transaction.
        _Command.Transaction = _Transaction
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Once disposedValue is set, later calls do nothing. Each resource has its own Try, so a
        ' failure on the command still lets the connection be disposed, and no error reaches the
        ' caller.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    _Command.Dispose()
                Catch ex As Exception
                End Try

                Try
                    _Connection.Dispose()
                Catch ex As Exception
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ce code est ajouté par Visual Basic pour implémenter correctement le modèle de suppression par défaut.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Insérez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
