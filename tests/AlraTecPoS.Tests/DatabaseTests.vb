Imports System.Data.Entity
Imports System.Linq.Expressions
Imports AlraTec.PoS.ClassLibrary
Imports Xunit

''' <summary>
''' The entity model (the class library's embedded metadata) on the MariaDB that scripts/db-start.sh starts. Each
''' test works inside a transaction it never commits, so it leaves no rows behind.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Public Sub InsertReadsBackItsIdentityKey()
        ' The transaction is disposed with the context at the end of Using without a commit, so
        ' every row written here is rolled back.
        Using db As New AlraTecPoSEntities, tx = db.Database.BeginTransaction()
            Dim log As New Log With {.Fecha = Now, .Detalle = "Año y señal", .Usuario = "prueba"}
            db.Log.Add(log)
            ' SaveChanges reads the key the database generated back into IdLog.
            db.SaveChanges()

            Assert.True(log.IdLog > 0)
            ' AsNoTracking makes EF query the database instead of returning the tracked object.
            ' That way the accented and ñ characters are checked after a real round trip.
            Assert.Equal("Año y señal", db.Log.AsNoTracking().Single(Function(l) l.IdLog = log.IdLog).Detalle)
        End Using
    End Sub

    <Fact>
    Public Sub PromotionReachesEachOfItsTwoFiles()
        Using db As New AlraTecPoSEntities, tx = db.Database.BeginTransaction()
            Dim pos As New Archivo With {.Fecha = Today, .NombreArchivo = "pos.png", .FechaCreacion = Now}
            Dim web As New Archivo With {.Fecha = Today, .NombreArchivo = "web.png", .FechaCreacion = Now}
            db.Archivo.Add(pos)
            db.Archivo.Add(web)
            ' The two files are saved first so their keys exist before the promotion's two foreign
            ' keys refer to them.
            db.SaveChanges()
            Dim promocion As New Promocion With {.Nombre = "2x1", .IdStatus = "I", .FechaInicial = Today, .FechaFinal = Today,
                .FechaCreacion = Now, .IdArchivoImagenPoS = pos.IdArchivo, .IdArchivoImagenWeb = web.IdArchivo}
            db.Promocion.Add(promocion)
            db.SaveChanges()

            ' The test expects Archivo to follow the PoS image key and Archivo1 the web image key.
            ' The last check walks the web file's Promocion1 collection back to this same
            ' promotion.
            Dim p = db.Promocion.AsNoTracking().Include(Function(x) x.Archivo).Include(Function(x) x.Archivo1).
                Single(Function(x) x.IdPromocion = promocion.IdPromocion)
            Assert.Equal("pos.png", p.Archivo.NombreArchivo)
            Assert.Equal("web.png", p.Archivo1.NombreArchivo)
            Assert.Equal(promocion.IdPromocion,
                         db.Archivo.Where(Function(a) a.IdArchivo = web.IdArchivo).SelectMany(Function(a) a.Promocion1).Single().IdPromocion)
        End Using
    End Sub

    <Fact>
    Public Sub RawQueryTakesAParameter()
        Using db As New AlraTecPoSEntities, tx = db.Database.BeginTransaction()
            Dim log As New Log With {.Fecha = Now, .Detalle = "consulta directa"}
            db.Log.Add(log)
            db.SaveChanges()

            ' The id is bound to @p0 as a parameter rather than pasted into the SQL text.
            Assert.Equal("consulta directa", db.Database.SqlQuery(Of String)("SELECT Detalle FROM Log WHERE IdLog = @p0", log.IdLog).Single())
        End Using
    End Sub

    <Fact>
    Public Sub EverySetOfBothContextsCanBeQueried()
        Using db As New AlraTecPoSEntities
            ' No transaction is opened here, because the helper only reads.
            QueryEverySet(db)
        End Using
        Using db As New alraTecGestorEntities
            QueryEverySet(db)
        End Using
    End Sub

    ''' <summary>Runs Take(1) on each DbSet property of the context.</summary>
    Private Shared Sub QueryEverySet(db As DbContext)
        ' Only public properties whose type is a closed DbSet(Of T) count. Assert.NotEmpty fails
        ' if reflection finds none.
        Dim sets = db.GetType().GetProperties().Where(Function(p) p.PropertyType.IsGenericType AndAlso
                                                          p.PropertyType.GetGenericTypeDefinition() Is GetType(DbSet(Of )))
        Assert.NotEmpty(sets)
        For Each p In sets
            Dim q = CType(p.GetValue(db), IQueryable)
            ' Builds Queryable.Take(source, 1) as an expression for the set's element type and
            ' lets the provider turn it into a query. The empty loop enumerates it, which runs the
            ' SQL, so any entity whose mapping does not fit its table throws here.
            Dim take = q.Provider.CreateQuery(Expression.Call(GetType(Queryable), "Take", {q.ElementType}, q.Expression, Expression.Constant(1)))
            For Each row In take
            Next
        Next
    End Sub

End Class
