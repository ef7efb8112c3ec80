' Stands in for EF6's SQL Server provider services (System.Data.Entity.SqlServer) under the
' invariant name AlraTec.SqlServerStandIn: manifest and SQL generation for LINQ and SaveChanges
' are MySql.Data.Entity's; the commands of its definitions run on the stand-in's connection with
' EF's SQL untouched. Before MySql.Data.Entity writes a query's SQL, the group keys computed from
' columns (a LENGTH, a sum) are read back through an aggregate (GroupKeys below).
Imports System.Data.Common
Imports System.Data.Entity.Core.Common
Imports System.Data.Entity.Core.Common.CommandTrees
Imports System.Data.Entity.Core.Common.CommandTrees.ExpressionBuilder
Imports System.Data.Entity.Core.Metadata.Edm
Imports MySql.Data.MySqlClient

Public NotInheritable Class SqlServerStandInProviderServices
    Inherits DbProviderServices

    Public Shared ReadOnly Instance As New SqlServerStandInProviderServices()

    Private Shared ReadOnly MariaDb As New MySqlProviderServices()

    Protected Overrides Function GetDbProviderManifestToken(connection As DbConnection) As String
        Return MariaDb.GetProviderManifestToken(DirectCast(connection, SqlServerStandInConnection).Inner)
    End Function

    Protected Overrides Function GetDbProviderManifest(manifestToken As String) As DbProviderManifest
        Return MariaDb.GetProviderManifest(manifestToken)
    End Function

    Protected Overrides Function CreateDbCommandDefinition(providerManifest As DbProviderManifest, commandTree As DbCommandTree) As DbCommandDefinition
        Dim query = TryCast(commandTree, DbQueryCommandTree)
        If query IsNot Nothing Then
            commandTree = New DbQueryCommandTree(query.MetadataWorkspace, query.DataSpace, query.Query.Accept(New GroupKeys()), True, query.UseDatabaseNullSemantics)
        End If
        Return New CommandDefinition(MariaDb.CreateCommandDefinition(providerManifest, commandTree))
    End Function

    ' MySql.Data.Entity selects a group key only when it is a column, yet names every key (K1, K2,
    ' ...) in the query around the grouping, so a computed key is read from a column its subquery
    ' lacks. Each computed key here also gets an aggregate, MAX of itself (one value per group),
    ' and the rows of the grouping take that aggregate for the key.
    Private NotInheritable Class GroupKeys
        Inherits DefaultExpressionVisitor

        ' Set while a key is taken over to its grouping's group variable, where aggregates read the rows.
        Private _grupo As DbGroupExpressionBinding

        Public Overrides Function Visit(expression As DbVariableReferenceExpression) As DbExpression
            Return If(expression.VariableName = _grupo?.VariableName, _grupo.GroupVariable, MyBase.Visit(expression))
        End Function

        Public Overrides Function Visit(expression As DbGroupByExpression) As DbExpression
            Dim grupo = DirectCast(MyBase.Visit(expression), DbGroupByExpression)
            Dim fila = DirectCast(DirectCast(grupo.ResultType.EdmType, CollectionType).TypeUsage.EdmType, RowType).Properties
            Dim calculadas = Enumerable.Range(0, grupo.Keys.Count).Where(Function(i) TypeOf grupo.Keys(i) IsNot DbPropertyExpression).ToList()
            If calculadas.Count = 0 Then Return grupo
            Dim maximos = calculadas.Select(Function(i) New KeyValuePair(Of String, DbAggregate)("MAX_" & fila(i).Name,
                EdmFunctions.Max(DbExpressionBuilder.NewCollection(grupo.Keys(i))).Function.Aggregate(grupo.Keys(i).Accept(New GroupKeys With {._grupo = grupo.Input}))))
            Dim nuevo = grupo.Input.GroupBy(grupo.Keys.Select(Function(k, i) New KeyValuePair(Of String, DbExpression)(fila(i).Name, k)),
                grupo.Aggregates.Select(Function(a, i) New KeyValuePair(Of String, DbAggregate)(fila(grupo.Keys.Count + i).Name, a)).Concat(maximos)).Bind()
            Return nuevo.Project(DbExpressionBuilder.NewRow(fila.Select(Function(p, i) New KeyValuePair(Of String, DbExpression)(p.Name,
                nuevo.Variable.Property(If(calculadas.Contains(i), "MAX_", "") & p.Name)))))
        End Function

    End Class

    Private NotInheritable Class CommandDefinition
        Inherits DbCommandDefinition

        Private ReadOnly _mariaDb As DbCommandDefinition

        Public Sub New(mariaDb As DbCommandDefinition)
            _mariaDb = mariaDb
        End Sub

        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlServerStandInCommand(_mariaDb.CreateCommand())
        End Function

    End Class

End Class
