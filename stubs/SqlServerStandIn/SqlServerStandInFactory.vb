' Stands in for SQL Server's ADO.NET provider factory (System.Data.SqlClient): registered under the
' invariant name AlraTec.SqlServerStandIn, it hands out connections to MariaDB through MySql.Data.
Imports System.Data.Common

Public NotInheritable Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlServerStandInConnection()
    End Function

End Class
