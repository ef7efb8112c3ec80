' Stands in for SqlDataReader on the statements the program writes: the values of a MariaDB reader
' in the .NET types SQL Server gives for them, so EF materialises them into the program's models.
' COUNT and CAST AS INT (BIGINT here) and SUM of integers (DECIMAL(n,0) here) come back Int32;
' columns cast AS BIT, and ISNULL of a bit column (which MariaDB widens from TINYINT(1) to an
' INT of width 4), come back Boolean.
Imports System.Data
Imports System.Data.Common

Friend NotInheritable Class SqlServerStandInDataReader
    Inherits DbDataReader

    Private ReadOnly _inner As DbDataReader
    Private ReadOnly _columns As IDictionary(Of String, SqlServerDialect.ColumnRule)
    Private _types As Type()

    Friend Sub New(inner As DbDataReader, columns As IDictionary(Of String, SqlServerDialect.ColumnRule))
        _inner = inner
        _columns = columns
    End Sub

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        If _types Is Nothing Then
            Dim schema = _inner.GetSchemaTable()
            _types = New Type(_inner.FieldCount - 1) {}
            For i = 0 To _types.Length - 1
                Dim t = _inner.GetFieldType(i)
                Dim rule As SqlServerDialect.ColumnRule
                Dim known = _columns.TryGetValue(_inner.GetName(i), rule)
                If known AndAlso (rule = SqlServerDialect.ColumnRule.Bit OrElse
                                  (t Is GetType(Integer) AndAlso Convert.ToInt32(schema.Rows(i)("ColumnSize")) = 4)) Then
                    t = GetType(Boolean)
                ElseIf t Is GetType(Long) OrElse (t Is GetType(Decimal) AndAlso Convert.ToInt32(schema.Rows(i)("NumericScale")) = 0) Then
                    t = GetType(Integer)
                End If
                _types(i) = t
            Next
        End If
        Return _types(ordinal)
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        Dim value = _inner.GetValue(ordinal)
        Dim t = GetFieldType(ordinal)
        If value Is DBNull.Value OrElse value.GetType() Is t Then Return value
        Return Convert.ChangeType(value, t)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Dim n = Math.Min(values.Length, FieldCount)
        For i = 0 To n - 1
            values(i) = GetValue(i)
        Next
        Return n
    End Function

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    ''' <summary>
    ''' Any nonzero number reads as True here, where SqlDataReader throws InvalidCastException on a
    ''' column that is not bit.
    ''' </summary>
    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return Convert.ToBoolean(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(GetValue(ordinal))
    End Function

    ''' <summary>
    ''' Any value Convert can turn into Int32 is taken, a DECIMAL 2.5 giving 2 by rounding to even,
    ''' where SqlDataReader throws InvalidCastException on a column that is not int.
    ''' </summary>
    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(GetValue(ordinal))
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(GetValue(ordinal))
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(GetValue(ordinal))
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return _inner.GetString(ordinal)
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return _inner.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Return _inner.GetGuid(ordinal)
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return _inner.GetChar(ordinal)
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Return _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Return _inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    ''' <summary>
    ''' MariaDB's type names, which can differ from the types GetFieldType reports.
    ''' </summary>
    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return _inner.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return _inner.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Return _inner.GetOrdinal(name)
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return _inner.IsDBNull(ordinal)
    End Function

    ''' <summary>
    ''' MariaDB's schema, with the types before GetFieldType changes them, so the two can disagree;
    ''' SqlDataReader's schema matches its field types.
    ''' </summary>
    Public Overrides Function GetSchemaTable() As DataTable
        Return _inner.GetSchemaTable()
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return _inner.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return _inner.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _inner.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _inner.RecordsAffected
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return _inner.Depth
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        Return _inner.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        _types = Nothing
        Return _inner.NextResult()
    End Function

    Public Overrides Sub Close()
        _inner.Close()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
