' Replacement for SQL Server Compact 4.0 (System.Data.SqlServerCe), whose engine is a Windows DLL
' that no registry serves. It holds only the members that Traducteur calls and hands the work on to
' SQLite through Microsoft.Data.Sqlite. The SQL stays as Traducteur writes it: Translate rewrites
' only what SQLite reads differently.

Public Class SqlCeEngine
    Implements IDisposable

    Private ReadOnly _ConnectionString As String

    Public Sub New(connectionString As String)
        _ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' Creates the empty database file named by Data Source.
    ''' </summary>
    Public Sub CreateDatabase()
        Dim builder As New SqliteConnectionStringBuilder(_ConnectionString) With {.Mode = SqliteOpenMode.ReadWriteCreate}
        Using connection As New SqliteConnection(builder.ToString)
            connection.Open()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SqlCeConnection
    Implements IDisposable

    Friend ReadOnly Inner As SqliteConnection

    Public Sub New(connectionString As String)
        ' Like SQL Server Compact, a connection opens only a file that CreateDatabase has made.
        Dim builder As New SqliteConnectionStringBuilder(connectionString) With {.Mode = SqliteOpenMode.ReadWrite}
        Inner = New SqliteConnection(builder.ToString)
    End Sub

    Public ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Function BeginTransaction() As SqlCeTransaction
        Return New SqlCeTransaction(Inner.BeginTransaction())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

Public Class SqlCeTransaction

    Friend ReadOnly Inner As SqliteTransaction

    Friend Sub New(inner As SqliteTransaction)
        Me.Inner = inner
    End Sub

    Public Sub Commit()
        Inner.Commit()
    End Sub

    Public Sub Rollback()
        Inner.Rollback()
    End Sub
End Class

Public Class SqlCeCommand
    Implements IDisposable

    Private ReadOnly _Inner As New SqliteCommand

    Public Property Connection As SqlCeConnection
    Public Property Transaction As SqlCeTransaction
    Public Property CommandText As String

    Public Property CommandTimeout As Integer
        Get
            Return _Inner.CommandTimeout
        End Get
        Set(value As Integer)
            _Inner.CommandTimeout = value
        End Set
    End Property

    Public ReadOnly Property Parameters As New SqlCeParameterCollection(_Inner.Parameters)

    ''' <summary>
    ''' SQL Server Compact's words that SQLite reads otherwise, each with what SQLite reads instead.
    ''' SQLite's text has no length, so widening a column to ntext becomes an empty statement.
    ''' </summary>
    Private Shared ReadOnly _Translations As String(,) = {
        {"\bbigint\s+identity\s+PRIMARY\s+KEY\b", "INTEGER PRIMARY KEY AUTOINCREMENT"},
        {"\bSELECT\s+@@IDENTITY\b", "SELECT last_insert_rowid()"},
        {"\bINFORMATION_SCHEMA\.Tables\b", "(SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table')"},
        {"\bINFORMATION_SCHEMA\.INDEXES\b", "(SELECT name AS INDEX_NAME, tbl_name AS TABLE_NAME FROM sqlite_master WHERE type = 'index')"},
        {"^\s*ALTER\s+TABLE\s+\w+\s+ALTER\s+COLUMN\s+\w+\s+ntext\s*$", ""}}

    Private Shared Function Translate(sql As String) As String
        For i As Integer = 0 To _Translations.GetUpperBound(0)
            sql = Regex.Replace(sql, _Translations(i, 0), _Translations(i, 1), RegexOptions.IgnoreCase)
        Next
        Return sql
    End Function

    Private Sub Prepare()
        _Inner.Connection = Connection.Inner
        _Inner.Transaction = If(Transaction Is Nothing, Nothing, Transaction.Inner)
        _Inner.CommandText = Translate(CommandText)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Prepare()
        If _Inner.CommandText = "" Then Return 0
        Return _Inner.ExecuteNonQuery()
    End Function

    Public Function ExecuteScalar() As Object
        Prepare()
        Return _Inner.ExecuteScalar()
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        Prepare()
        Return New SqlCeDataReader(_Inner.ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Inner.Dispose()
    End Sub
End Class

Public Class SqlCeParameterCollection

    Private ReadOnly _Inner As SqliteParameterCollection

    Friend Sub New(inner As SqliteParameterCollection)
        _Inner = inner
    End Sub

    Public Function Add(name As String, value As Object) As SqliteParameter
        Return _Inner.AddWithValue(name, value)
    End Function

    ''' <summary>
    ''' SQLite stores any value in any column, so the type is not passed on; the value is set later.
    ''' </summary>
    Public Function Add(name As String, type As SqlDbType) As SqliteParameter
        Return _Inner.Add(New SqliteParameter With {.ParameterName = name})
    End Function

    Public Sub Clear()
        _Inner.Clear()
    End Sub

    Default Public ReadOnly Property Item(name As String) As SqliteParameter
        Get
            Return _Inner(name)
        End Get
    End Property
End Class

Public Class SqlCeDataReader
    Implements IDisposable

    Private ReadOnly _Inner As SqliteDataReader

    Friend Sub New(inner As SqliteDataReader)
        _Inner = inner
    End Sub

    Public Function Read() As Boolean
        Return _Inner.Read()
    End Function

    Public Function GetInt64(ordinal As Integer) As Long
        Return _Inner.GetInt64(ordinal)
    End Function

    Public Function GetString(ordinal As Integer) As String
        Return _Inner.GetString(ordinal)
    End Function

    Public Function GetDateTime(ordinal As Integer) As Date
        Return _Inner.GetDateTime(ordinal)
    End Function

    Default Public ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return _Inner.GetValue(ordinal)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _Inner.Dispose()
    End Sub
End Class
