' Database-first Entity Framework context: reads its connection from the named config entry and
' exposes customer rows through one set.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Public Class alraTecGestorEntities
    Inherits DbContext

    Public Sub New()
        MyBase.New("name=alraTecGestorEntities")
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Throwing here stops Code First model building, so the mapping must come from the
        ' existing entity model.
        Throw New UnintentionalCodeFirstException()
    End Sub

    Public Overridable Property FE100_CLI As DbSet(Of FE100_CLI)

End Class
