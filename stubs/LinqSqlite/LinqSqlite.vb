' Stand-in for SQL Server under LINQ to SQL: a provider whose connection hands LINQ to SQL's T-SQL commands to
' SQLite (Mono.Data.Sqlite), rewriting only what SQLite lacks: the dbo schema and the identity read after an insert.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public NotInheritable Class LinqSqliteFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New LinqSqliteFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New LinqSqliteConnection()
    End Function
End Class

Public Class LinqSqliteConnection
    Inherits DbConnection

    Private ReadOnly _inner As New SqliteConnection()

    Public Overrides Property ConnectionString As String
        Get
            Return _inner.ConnectionString
        End Get
        Set(value As String)
            _inner.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return _inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return _inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return _inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _inner.State
        End Get
    End Property

    Public Overrides Sub Open()
        _inner.Open()
    End Sub

    Public Overrides Sub Close()
        _inner.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        _inner.ChangeDatabase(databaseName)
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return New LinqSqliteTransaction(Me, _inner.BeginTransaction(isolationLevel))
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New LinqSqliteCommand(_inner.CreateCommand()) With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class LinqSqliteTransaction
    Inherits DbTransaction

    Private ReadOnly _connection As DbConnection
    Friend ReadOnly Inner As DbTransaction

    Public Sub New(connection As DbConnection, inner As DbTransaction)
        _connection = connection
        Me.Inner = inner
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return Inner.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        Inner.Commit()
    End Sub

    Public Overrides Sub Rollback()
        Inner.Rollback()
    End Sub
End Class

Public Class LinqSqliteCommand
    Inherits DbCommand

    Private ReadOnly _inner As DbCommand
    Private _transaction As DbTransaction

    Public Sub New(inner As DbCommand)
        _inner = inner
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return _inner.CommandText
        End Get
        Set(value As String)
            ' Unlike SqlCommand, reading CommandText back gives the rewritten SQLite text, not the
            ' text that was set.
            _inner.CommandText = Regex.Replace(value.Replace("[dbo].", ""), "\s*SELECT CONVERT\(Int,SCOPE_IDENTITY\(\)\) AS \[value\]", ";SELECT last_insert_rowid()")
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return _inner.CommandTimeout
        End Get
        Set(value As Integer)
            _inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return _inner.CommandType
        End Get
        Set(value As CommandType)
            _inner.CommandType = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return _inner.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            _inner.UpdatedRowSource = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Connection here only records it. The inner command stays on the connection it was
    ''' created from, whereas SqlCommand would run on the newly assigned connection.
    ''' </summary>
    Protected Overrides Property DbConnection As DbConnection

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _inner.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _transaction
        End Get
        Set(value As DbTransaction)
            _transaction = value
            _inner.Transaction = CType(value, LinqSqliteTransaction)?.Inner
        End Set
    End Property

    Public Overrides Sub Cancel()
        _inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        _inner.Prepare()
    End Sub

    Public Overrides Function ExecuteNonQuery() As Integer
        Return _inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return _inner.ExecuteScalar()
    End Function

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return _inner.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return _inner.ExecuteReader(behavior)
    End Function
End Class
