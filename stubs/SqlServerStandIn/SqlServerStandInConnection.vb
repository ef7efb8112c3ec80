' Stands in for SqlConnection: a MySql.Data connection to MariaDB whose commands built by the
' program take SQL Server SQL and SqlParameters. The connection string goes to MySqlConnection as
' it is ("Sql Server Mode=true" included).
Imports System.Data
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class SqlServerStandInConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New MySqlConnection()
    Private _transaction As DbTransaction

    Public Sub New()
        AddHandler Inner.StateChange, Sub(sender, e) OnStateChange(e)
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
            Inner.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    ' MySql.Data leaves results in each column's own character set, and it cannot read the
    ' utf8mb3 columns of MariaDB's SHOW WARNINGS, which it runs after any statement that leaves a
    ' warning (it then drops the connection). Results come in utf8mb4 instead.
    Public Overrides Sub Open()
        Inner.Open()
        Using setResults As New MySqlCommand("SET character_set_results = utf8mb4", Inner)
            setResults.ExecuteNonQuery()
        End Using
    End Sub

    ' Like SQL Server, closing rolls back a transaction left pending. EF disposes a failed
    ' transaction through DbTransaction.Dispose, which MySqlTransaction does not override (only its
    ' IDisposable.Dispose rolls back), so the MySqlConnection would go back to its pool with the
    ' transaction open and the next BeginTransaction there would fail.
    Public Overrides Sub Close()
        EndTransaction()
        Inner.Close()
    End Sub

    Private Sub EndTransaction()
        If _transaction IsNot Nothing Then DirectCast(_transaction, IDisposable).Dispose()
        _transaction = Nothing
    End Sub

    ' EF asks for Unspecified, which MySqlConnection would send to the server as an empty level.
    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        _transaction = If(isolationLevel = IsolationLevel.Unspecified, Inner.BeginTransaction(), Inner.BeginTransaction(isolationLevel))
        Return _transaction
    End Function

    ' Commands the program (or EF on its behalf, for Database.SqlQuery/ExecuteSqlCommand) builds.
    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlServerStandInCommand(Me)
    End Function

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return SqlServerStandInFactory.Instance
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            EndTransaction()
            Inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
