' Stands in for EF6's SQL Server provider services (System.Data.Entity.SqlServer) under the
' invariant name AlraTec.SqlServerStandIn: manifest and SQL generation for LINQ and SaveChanges
' are MySql.Data.Entity's; the commands of its definitions run on the stand-in's connection with
' EF's SQL untouched.
Imports System.Data.Common
Imports System.Data.Entity.Core.Common
Imports System.Data.Entity.Core.Common.CommandTrees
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
        Return New CommandDefinition(MariaDb.CreateCommandDefinition(providerManifest, commandTree))
    End Function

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
