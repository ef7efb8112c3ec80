Imports System.Data.Entity
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports Xunit

''' <summary>
''' Raw SQL in SQL Server's dialect with SqlParameters, as the Web API and the WinApp send it through
''' AlraTecPoSEntities, running on MariaDB through the SQL Server stand-in (stubs/SqlServerStandIn).
''' </summary>
Public Class SqlServerStandInTests

    ''' <summary>The columns of the sales summary by branch (VentaController), as the Web API's model reads them.</summary>
    Public Class VentaPorSucursal
        ''' <summary>
        ''' Property names match the query's column aliases, which SqlQuery maps onto the model by
        ''' name.
        ''' </summary>
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property Cantidad As Integer
        Public Property ClientesAtendidos As Integer
        Public Property Total As Double
    End Class

    <Fact>
    Public Sub SummaryWithCountAndSumReadsIntoTheModel()
        ' A random 8-hex-digit suffix after "SS" keeps the branch id apart from other rows.
        Dim idSucursal = "SS" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using db As New AlraTecPoSEntities
            db.Sucursal.Add(New Sucursal With {.IdSucursal = idSucursal, .IdAlmacen = "A1", .Nombre = "Centro", .FechaCreacion = Now})
            For Each cantidad In {2, 3}
                ' Two sales of 2 and 3 units at 10.5 each on the same day; the expected summary is
                ' Cantidad 5, two tickets counted and total 21.0.
                db.Venta.Add(New Venta With {.IdSucursal = idSucursal, .IdStatus = "A", .Ticket = "T" & cantidad, .Cantidad = cantidad,
                                             .Total = 10.5, .Fecha = #2024-01-15 10:30:00#, .FechaCreacion = Now})
            Next
            db.SaveChanges()

            ' SQL Server dialect under test: + joins text, and convert(date, ...) drops the 10:30
            ' time so the sale falls on the 2024-01-15 bounds, passed as text parameters.
            Dim sql = "SELECT v.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt,
                              sum(v.Total) as Total, sum(v.Cantidad) as Cantidad, count(v.ticket) as ClientesAtendidos
                       FROM venta v
                           JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                       WHERE v.IdStatus = 'A' AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0  AND v.IdSucursal IN (@idSucursal)
                           AND convert(date, v.fecha) >= @fechaInicio AND convert(date, v.fecha) <= @fechaFin
                       GROUP BY v.IdSucursal, suc.IdAlmacen, suc.Nombre"
            ' Single requires the GROUP BY to yield one row for the one branch.
            Dim row = db.Database.SqlQuery(Of VentaPorSucursal)(sql, New SqlParameter("@idSucursal", idSucursal),
                                                                 New SqlParameter("@fechaInicio", "2024-01-15"),
                                                                 New SqlParameter("@fechaFin", "2024-01-15")).Single()

            Assert.Equal("A1 - Centro", row.SucursalTxt)
            Assert.Equal(5, row.Cantidad)
            Assert.Equal(2, row.ClientesAtendidos)
            Assert.Equal(21.0, row.Total)
        End Using
    End Sub

    <Fact>
    Public Sub IdentityInsertKeepsTheExplicitId()
        Using db As New AlraTecPoSEntities
            ' The id is the largest existing IdArchivo plus 1000, or 1000 when the table is empty,
            ' since Max over Integer? then gives Nothing and If turns it into 0.
            Dim id = If(db.Archivo.Max(Function(a) CType(a.IdArchivo, Integer?)), 0) + 1000
            ' The transaction keeps the three commands on one connection; IDENTITY_INSERT holds
            ' only for the session that sets it.
            Using tx = db.Database.BeginTransaction()
                db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] ON")
                db.Database.ExecuteSqlCommand("INSERT INTO [dbo].[Archivo] ([IdArchivo], [Fecha], [NombreArchivo], [FechaCreacion])
                                               VALUES (@IdArchivo, @Fecha, @NombreArchivo, @FechaCreacion)",
                                              New SqlParameter("@IdArchivo", id), New SqlParameter("@Fecha", Today),
                                              New SqlParameter("@NombreArchivo", "promo.png"), New SqlParameter("@FechaCreacion", Now))
                db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] OFF")
                tx.Commit()
            End Using

            ' Reading the row back by the explicit id shows the value was kept.
            Assert.Equal("promo.png", db.Archivo.Single(Function(a) a.IdArchivo = id).NombreArchivo)
        End Using
    End Sub

    <Fact>
    Public Sub StyledConvertConcatenatesAsSqlServerText()
        ' The transaction is disposed without Commit, so the added row is rolled back.
        Using db As New AlraTecPoSEntities, tx = db.Database.BeginTransaction()
            Dim fila As New SucursalProducto With {.IdSucursal = "S9", .IdProducto = 7, .CodigoProducto = "P7", .Fecha = #2024-01-05 08:00:00#}
            db.SucursalProducto.Add(fila)
            db.SaveChanges()

            ' Each convert(varchar, ...) turns its value into text, and style 112 writes the date
            ' as yyyymmdd, so 2024-01-05 becomes 20240105 and the key reads S9|7|20240105.
            Dim clave = db.Database.SqlQuery(Of String)(
                "SELECT convert(varchar, p2.IdSucursal) + '|' + convert(varchar, p2.IdProducto) + '|' + convert(varchar, p2.fecha, 112)
                 FROM SucursalProducto p2 WHERE p2.IdSucursalProducto = @id", New SqlParameter("@id", fila.IdSucursalProducto)).Single()

            Assert.Equal("S9|7|20240105", clave)
        End Using
    End Sub

    <Fact>
    Public Sub BackupDatabaseWritesADumpOfItsTables()
        ' A fresh GUID name in the temp folder gives each run its own backup file.
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bak")
        Using db As New AlraTecPoSEntities, tx = db.Database.BeginTransaction()
            db.Sucursal.Add(New Sucursal With {.IdSucursal = "RSP", .IdAlmacen = "A1", .Nombre = "Respaldo", .FechaCreacion = Now})
            db.SaveChanges()

            ' DoNotEnsureTransaction keeps Entity Framework from starting a transaction of its own
            ' for this command; the dump must still hold the RSP row added in the open
            ' transaction.
            db.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, $"BACKUP DATABASE alratecpos TO DISK = '{archivo}'")
        End Using

        ' The file is read and deleted before the assertions, so a failing check leaves no file
        ' behind.
        Dim dump = IO.File.ReadAllText(archivo)
        IO.File.Delete(archivo)
        ' Each dot matches any one character, so the quote around the table name may be of any
        ' kind.
        Assert.Matches("CREATE TABLE .sucursal. \(", dump)
        ' Values follow the column order, 'RSP' then 'Respaldo'.
        Assert.Contains("INSERT INTO `sucursal` VALUES ('RSP','Respaldo',", dump)
    End Sub

End Class
