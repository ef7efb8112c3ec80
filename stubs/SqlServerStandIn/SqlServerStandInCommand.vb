' Stands in for SqlCommand. A command the program builds (its CommandText written for SQL Server,
' its parameters SqlParameters or any DbParameter) runs on MariaDB in MariaDB's dialect, with
' MySqlParameters carrying the same names, values, types and directions, and reads back the types
' SQL Server would give. A command made from EF's command definitions runs EF's own MySQL SQL,
' but for the LIKE patterns MySql.Data.Entity writes for StartsWith/Contains/EndsWith of a
' variable: it quotes the parameter's name ('p__linq__0%'), which the pattern's CONCAT restores.
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Public Class SqlServerStandInCommand
    Inherits DbCommand

    Private ReadOnly _inner As DbCommand
    Private ReadOnly _fromProgram As Boolean
    Private ReadOnly _parameters As DbParameterCollection
    Private _connection As SqlServerStandInConnection
    Private _text As String

    Friend Sub New(connection As SqlServerStandInConnection)
        _inner = New MySqlCommand()
        _fromProgram = True
        _parameters = New ParameterList()
        Me.Connection = connection
    End Sub

    Friend Sub New(efCommand As DbCommand)
        _inner = efCommand
        _inner.CommandText = Regex.Replace(efCommand.CommandText, "'(%?)(p__linq__\d+)(%?)'", "CONCAT('$1', @$2, '$3')")
        _parameters = efCommand.Parameters
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return If(_fromProgram, _text, _inner.CommandText)
        End Get
        Set(value As String)
            If _fromProgram Then _text = value Else _inner.CommandText = value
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
        Get
            Return _inner.DesignTimeVisible
        End Get
        Set(value As Boolean)
            _inner.DesignTimeVisible = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return _inner.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            _inner.UpdatedRowSource = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
        Set(value As DbConnection)
            _connection = DirectCast(value, SqlServerStandInConnection)
            _inner.Connection = _connection?.Inner
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _inner.Transaction
        End Get
        Set(value As DbTransaction)
            _inner.Transaction = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _parameters
        End Get
    End Property

    Protected Overrides Function CreateDbParameter() As DbParameter
        ' Gives a MySqlParameter, where SqlCommand.CreateParameter gives a SqlParameter;
        ' PrepareProgramStatement copies it like any other DbParameter.
        Return _inner.CreateParameter()
    End Function

    Public Overrides Sub Cancel()
        _inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        _inner.Prepare()
    End Sub

    ' Puts the program's statement on the MySqlCommand in MariaDB's dialect, with its parameters;
    ' False when nothing is left to run (a batch of SET IDENTITY_INSERT alone, or an empty one).
    Private Function PrepareProgramStatement(columns As IDictionary(Of String, SqlServerDialect.ColumnRule)) As Boolean
        _inner.CommandText = SqlServerDialect.ToMariaDb(If(_text, ""), columns)
        _inner.Parameters.Clear()
        For Each p As DbParameter In _parameters
            ' Only name, value, DbType and direction are copied, and nothing flows back: after
            ' execution the program's output parameters keep the values they had, unlike
            ' SqlCommand, which writes them back.
            _inner.Parameters.Add(New MySqlParameter(p.ParameterName, If(p.Value, DBNull.Value)) With {.DbType = p.DbType, .Direction = p.Direction})
        Next
        Return _inner.CommandText.Trim(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab) <> ""
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        If _fromProgram AndAlso SqlServerBackup.Run(_text, _connection.Inner) Then Return -1
        If _fromProgram AndAlso Not PrepareProgramStatement(New Dictionary(Of String, SqlServerDialect.ColumnRule)) Then Return -1
        Return _inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        If _fromProgram AndAlso Not PrepareProgramStatement(New Dictionary(Of String, SqlServerDialect.ColumnRule)) Then Return Nothing
        Return _inner.ExecuteScalar()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        If Not _fromProgram Then Return _inner.ExecuteReader(behavior)
        Dim columns As New Dictionary(Of String, SqlServerDialect.ColumnRule)(StringComparer.OrdinalIgnoreCase)
        PrepareProgramStatement(columns)
        Return New SqlServerStandInDataReader(_inner.ExecuteReader(behavior), columns)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ' Holds whatever DbParameters the program adds (SqlParameter above all), which MySql.Data's own
    ' collection refuses.
    Private NotInheritable Class ParameterList
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of DbParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _items
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            ' A Nothing is stored as it is, where SqlParameterCollection throws
            ' ArgumentNullException; it then fails only when a name is looked up or the statement
            ' is prepared.
            _items.Add(DirectCast(value, DbParameter))
            Return _items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return _items.Contains(TryCast(value, DbParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return _items.IndexOf(TryCast(value, DbParameter))
        End Function

        ' Names match with or without the @ that SQL Server's parameters carry.
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return _items.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _items.Insert(index, DirectCast(value, DbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            _items.Remove(DirectCast(value, DbParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            ' An unknown name makes IndexOf give -1, so this and the name-based GetParameter and
            ' SetParameter throw ArgumentOutOfRangeException, where SqlParameterCollection throws
            ' IndexOutOfRangeException.
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return _items(IndexOf(parameterName))
        End Function

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _items(index) = value
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _items(IndexOf(parameterName)) = value
        End Sub

    End Class

End Class
