' Serves the price-list screens: it lists active products with each product's list price and a
' rounded public price, lists active branches with a flag for those linked to a list, and saves or
' deletes a list. It also refreshes list prices from the ITM1 table read over the AlraTecSAPCnx
' connection. Every endpoint validates the route token first and answers 401 when it is invalid.
' Reads, the sync stamp and the logs go through the controller's shared context. The save helpers
' each open their own context, chosen between the default connection and AlraTecWebCnx. Saving
' writes the default database first and the central one second, then stamps the "ListasPrecios"
' Sync row and adds a Log row.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Web

Namespace Controllers

    ''' <summary>
    ''' All routes carry the token as the last URI segment. Write endpoints also take a device UUID,
    ''' which is stored as the log's Equipo.
    ''' </summary>
    Public Class ListaPreciosController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' One context per controller instance, shared by every endpoint and by getListaPrecios.
        ''' The private save helpers declare a local variable with this same name, which hides this
        ''' field inside their Using blocks.
        ''' </summary>
        Private ReadOnly _dbEntities As New ClassLibrary.AlraTecPoSEntities()

        <System.Web.Http.Route("listaPrecios/getAllProductos/{idListaPrecios}/{token}")>
        <System.Web.Http.HttpGet()>
        Public Function getAllProductos(<System.Web.Http.FromUri()> ByVal idListaPrecios As Integer, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            ' The path is only used to fill the error body when validation fails, so it echoes the
            ' route as received.
            Dim path As String = "listaPrecios/getAllProductos/" & idListaPrecios & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            ' The True argument and the client IP go to ValidateToken. Only its Valido flag is
            ' checked here, and nothing else is read from this result in this method.
            Dim tokenModel = GlobalFunctions.ValidateToken(token, True, ip)
            If tokenModel.Valido = False Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, path, "El token es inválido"))

            ' Only active products ("A") with Sucursal set are listed. Codes are sorted by length
            ' first and then by text, so "2", "10" and "100" come out in that order rather than
            ' "10", "100", "2". Missing IEPS or IVA percentages become 0, and PrecioLista starts
            ' at 0 and is filled in below.
            Dim resultado As List(Of Models.ListaPrecioProductoModel) = _
                (From p In _dbEntities.Producto
                 Where p.IdStatus = "A" And p.Sucursal = True
                 Order By p.CodigoProducto.Length, p.CodigoProducto
                 Select New Models.ListaPrecioProductoModel() With {
                     .IdProducto = p.IdProducto,
                     .CodigoProducto = p.CodigoProducto,
                     .ProductoTxt = p.Nombre,
                     .IdCategoria = p.IdCategoria,
                     .CategoriaTxt = p.Categoria.Nombre,
                     .IdStatus = p.IdStatus,
                     .IEPSPorcentaje = If(p.IEPS Is Nothing, 0, p.IEPS),
                     .IVAPorcentaje = If(p.IVA Is Nothing, 0, p.IVA),
                     .PrecioLista = 0.0}).ToList()


            ' The list's rows are loaded into memory once, so the per-product lookup in the loop
            ' below runs without another query for each product.
            Dim allListasPrecios As List(Of ClassLibrary.ListaPrecioProducto) =
                (From p In _dbEntities.ListaPrecioProducto
                 Where p.IdListaPrecio = idListaPrecios
                 Select p).ToList()
            ' The public price is the list price plus IEPS and IVA, with each tax rounded to cents
            ' and the total rounded to a whole unit. For example, a list price of 86.21 with IVA
            ' 16 and IEPS 0 gives IVA 13.79 (from 13.7936) and a total of 100.00, which rounds to
            ' 100.
            For Each p In resultado
                ' DefaultIfEmpty makes a product with no row in this list price at 0 instead of
                ' failing. If a product has several rows, their prices are added together.
                p.PrecioLista = (From s In allListasPrecios Where s.IdProducto = p.IdProducto Select s.PrecioLista).DefaultIfEmpty.Sum()
                Dim vIEPSTasa As Double = Math.Round(((p.PrecioLista * p.IEPSPorcentaje) / 100), 2, MidpointRounding.AwayFromZero)
                Dim vIVATasa As Double = Math.Round(((p.PrecioLista * p.IVAPorcentaje) / 100), 2, MidpointRounding.AwayFromZero)
                p.PrecioPublico = p.PrecioLista + vIEPSTasa + vIVATasa
                ' AwayFromZero sends halves up, so 123.5 becomes 124; the default banker's
                ' rounding would also give 124 here, but it would give 122 for 122.5.
                p.PrecioPublico = Math.Round(p.PrecioPublico, 0, MidpointRounding.AwayFromZero)
            Next

            ' The list contains every active product, including those priced at 0 because the list
            ' does not contain them.
            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, resultado)
        End Function

        <System.Web.Http.Route("listaPrecios/getAllSucursales/{idListaPrecios}/{token}")>
        <System.Web.Http.HttpGet()>
        Public Function getAllSucursales(<System.Web.Http.FromUri()> ByVal idListaPrecios As Integer, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim path As String = "listaPrecios/getAllSucursales/" & idListaPrecios & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenModel = GlobalFunctions.ValidateToken(token, True, ip)
            If tokenModel.Valido = False Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, path, "El token es inválido"))

            ' Active branches are ordered by IdAlmacen and then Orden. The label joins IdAlmacen
            ' and the name with " - ".
            Dim resultado As List(Of Models.ListaPrecioSucursalModel) =
                (From s In _dbEntities.Sucursal
                 Where s.IdStatus = "A"
                 Order By s.IdAlmacen, s.Orden
                 Select New Models.ListaPrecioSucursalModel() With {
                     .IdSucursal = s.IdSucursal,
                     .SucursalTxt = s.IdAlmacen & " - " & s.Nombre,
                     .Checked = False}).ToList()
            ' The list's branch links are loaded once so the loop below can match them in memory.
            Dim allSucursales As List(Of ClassLibrary.ListaPrecioSucursal) =
                (From s In _dbEntities.ListaPrecioSucursal
                 Where s.IdListaPrecio = idListaPrecios
                 Select s).ToList()
            ' A branch is Checked when at least one link row for this list has its IdSucursal;
            ' duplicate links still give True.
            For Each r In resultado
                r.Checked = (From s In allSucursales Where s.IdSucursal = r.IdSucursal Select s.IdSucursal).Count > 0
            Next

            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, resultado)
        End Function

        <System.Web.Http.Route("listaPrecios/guardar/{UUID}/{token}")>
        <System.Web.Http.HttpPost()>
        Public Function guardar(<System.Web.Http.FromBody()> lista As Models.ListaPrecioSaveModel, <System.Web.Http.FromUri()> ByVal UUID As String, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim path As String = "listaPrecios/guardar/" & UUID & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenModel = GlobalFunctions.ValidateToken(token, True, ip)
            If tokenModel.Valido = False Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, path, "El token es inválido"))
            ' An invalid body returns 405 (MethodNotAllowed) with the same error shape as the
            ' token failure.
            If Not ModelState.IsValid Then Return Me.Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(Net.HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))

            'Primero aseguramos que se guarda en el servidor de producci&oacute;n
            Dim newLista As ClassLibrary.ListaPrecio = saveListaPrecios(lista, False, token)
            ' Passing False for soloMayoresCero stores every submitted product, including those
            ' priced at 0. The branch links are written after the products, against the same
            ' header.
            saveProductos(lista, newLista, False, False, token)
            saveSucursales(lista, newLista, False, token)

            'Ahora en el servidor central
            If My.Settings.ServidorCentral = True Then
            ' saveListaPrecios looks the header up by lista.IdListaPrecio inside the AlraTecWebCnx
            ' database. An update there therefore depends on the same Id already existing in that
            ' database.
            Dim newListaWeb As ClassLibrary.ListaPrecio = saveListaPrecios(lista, True, token)
            ' The second pass uses web = True, which selects AlraTecWebCnx. It runs only when
            ' My.Settings.ServidorCentral is True, so the default connection is not written
            ' again.
            saveProductos(lista, newListaWeb, False, True, token)
            ' The central pass passes web = True to both helpers, so products and branch links go
            ' to the same context choice as the header.
            saveSucursales(lista, newListaWeb, True, token)
            End If

            'Actualizamos la fecha de Edici&oacute;n de la lista de Precios para que se sincronice con los clientes
            Dim quSync As ClassLibrary.Sync =
                (From a In _dbEntities.Sync
                 Where a.IdSync = "ListasPrecios"
                 Select a).Single()
            ' Single requires exactly one "ListasPrecios" row and throws otherwise. In that case
            ' the list data above is already committed in both databases.
            quSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            ' This endpoint stamps the edit user as the literal "admin". The sync endpoints use
            ' the token's user instead.
            quSync.UsuarioEdicion = "admin"
            _dbEntities.SaveChanges()

            'Creamos un log
            Dim log As New ClassLibrary.Log() With {
                .Equipo = UUID,
                .IP = GlobalFunctions.ValidateToken(token, False, "").IP,
                .Fecha = GlobalFunctions.MexicoTime(Now),
                .Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario,
                .TipoItem1 = "Lista de Precios",
                .Item1 = newLista.IdListaPrecio,
                .TipoItem2 = "Lista de Precios",
                .Item2 = lista.Nombre,
                .Detalle = "SE GUARDO LA LISTA DE PRECIOS"}
            ' The log's IP and Usuario come from a second ValidateToken call (False, "") rather
            ' than from the request IP read above. Item1 holds the default-database Id, not the
            ' central one.
            _dbEntities.Log.Add(log)
            _dbEntities.SaveChanges()

            ' The response is re-read through the controller's context, which points at the
            ' default connection. It therefore reflects the row written in the first pass.
            Dim resultado As Models.ListaPrecioModel = getListaPrecios(newLista.IdListaPrecio)

            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, resultado)
        End Function

        ''' <summary>
        ''' Upserts the list header by lista.IdListaPrecio. It writes to the AlraTecWebCnx database
        ''' when web and ServidorCentral are both True, and to the default one otherwise. It uses
        ''' its own context, so the returned entity is not tracked by the controller's _dbEntities;
        ''' callers only read its IdListaPrecio.
        ''' </summary>
        Private Function saveListaPrecios(lista As Models.ListaPrecioSaveModel, ByVal web As Boolean, ByVal token As String) As ClassLibrary.ListaPrecio
            Using _dbEntities As ClassLibrary.AlraTecPoSEntities = If(My.Settings.ServidorCentral = True And web = True, New ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx"), New ClassLibrary.AlraTecPoSEntities())

            Dim newLista As ClassLibrary.ListaPrecio =
                (From i In _dbEntities.ListaPrecio
                 Where i.IdListaPrecio = lista.IdListaPrecio
                 Select i).SingleOrDefault()
            ' No matching Id, including Id 0 for a new list, adds a header and stamps creation. A
            ' match stamps the edit date and user instead.
            If newLista Is Nothing Then
                newLista = New ClassLibrary.ListaPrecio()
                _dbEntities.ListaPrecio.Add(newLista)
                ' This default is replaced a few lines below by lista.IdStatus, so the stored
                ' status always comes from the request.
                newLista.IdStatus = "A"
                newLista.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                newLista.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Else
                newLista.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                newLista.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            End If

            newLista.Nombre = lista.Nombre
            ' Dates arrive as text and are converted by GlobalFunctions.ConvertToDate before they
            ' are assigned.
            newLista.FechaInicial = GlobalFunctions.ConvertToDate(lista.FechaInicialTxt)
            newLista.FechaFinal = GlobalFunctions.ConvertToDate(lista.FechaFinalTxt)
            newLista.IdStatus = lista.IdStatus
            newLista.Uber = lista.Uber
            newLista.Rappi = lista.Rappi
            newLista.Didi = lista.Didi
            ' Callers read IdListaPrecio after this save, so a store-generated key on a new row is
            ' available to them.
            _dbEntities.SaveChanges()

            Return newLista
            End Using
        End Function

        ''' <summary>
        ''' Replaces the list's product rows. Existing rows are deleted only when the request
        ''' carried an Id above 0. One row is then added for each submitted product whose IdProducto
        ''' exists in the target database's Producto table. For example, submitting products 5, 7
        ''' and 99 when 99 is not in Producto stores two rows.
        ''' </summary>
        Private Sub saveProductos(lista As Models.ListaPrecioSaveModel, newLista As ClassLibrary.ListaPrecio, ByVal soloMayoresCero As Boolean, ByVal web As Boolean, ByVal token As String)
            Using _dbEntities As ClassLibrary.AlraTecPoSEntities = If(My.Settings.ServidorCentral = True And web = True, New ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx"), New ClassLibrary.AlraTecPoSEntities())

            ' The test uses the incoming Id, while the delete targets newLista's Id. A new list
            ' (Id 0) skips the delete because it has no rows yet.
            If lista.IdListaPrecio > 0 Then
                'Borramos lo productos de la lista de Precios
                Dim allPro As List(Of ClassLibrary.ListaPrecioProducto) =
                    (From p In _dbEntities.ListaPrecioProducto
                     Where p.IdListaPrecio = newLista.IdListaPrecio
                     Select p).ToList()
                ' The delete is committed on its own before any insert. If the inserts later fail,
                ' the list is left without products.
                _dbEntities.ListaPrecioProducto.RemoveRange(allPro)
                _dbEntities.SaveChanges()
            End If

            ' All product Ids are loaded once, so each Contains check below runs in memory.
            Dim allProductos As List(Of Integer) =
                (From p In _dbEntities.Producto
                 Select p.IdProducto).ToList()
            For Each Item In lista.AllProductos
                If allProductos.Contains(Item.IdProducto) Then
                    ' With soloMayoresCero True, only prices above 0 are kept. With False, every
                    ' known product is kept whatever its price.
                    If (soloMayoresCero = False) Or (soloMayoresCero = True AndAlso Item.PrecioLista > 0) Then
                        Dim newPro As New ClassLibrary.ListaPrecioProducto
                        newPro.IdListaPrecio = newLista.IdListaPrecio
                        newPro.IdProducto = Item.IdProducto
                        newPro.CodigoProducto = Item.CodigoProducto
                        newPro.PrecioLista = Item.PrecioLista
                        _dbEntities.ListaPrecioProducto.Add(newPro)
                    End If
                End If
            Next
            ' All inserts are committed in one SaveChanges call.
            _dbEntities.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Same replace pattern as saveProductos, applied to branch links. IdSucursal is a string,
        ''' and submitted branches not found in Sucursal are skipped.
        ''' </summary>
        Private Sub saveSucursales(lista As Models.ListaPrecioSaveModel, newLista As ClassLibrary.ListaPrecio, ByVal web As Boolean, ByVal token As String)
            Using _dbEntities As ClassLibrary.AlraTecPoSEntities = If(My.Settings.ServidorCentral = True And web = True, New ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx"), New ClassLibrary.AlraTecPoSEntities())

            ' Branch links are deleted only for an existing list, and that delete is committed
            ' before the new links are added.
            If lista.IdListaPrecio > 0 Then
                'Borramos las sucursales de la lista de Precios
                Dim allPro As List(Of ClassLibrary.ListaPrecioSucursal) =
                    (From p In _dbEntities.ListaPrecioSucursal
                     Where p.IdListaPrecio = newLista.IdListaPrecio
                     Select p).ToList()
                _dbEntities.ListaPrecioSucursal.RemoveRange(allPro)
                _dbEntities.SaveChanges()
            End If

            ' Branch Ids are loaded into memory once for the Contains checks in the loop.
            Dim allSString As List(Of String) =
                (From s In _dbEntities.Sucursal
                 Select s.IdSucursal).ToList()
            For Each Item In lista.AllSucursales
                If allSString.Contains(Item.IdSucursal) Then
                    Dim newSuc As New ClassLibrary.ListaPrecioSucursal
                    newSuc.IdListaPrecio = newLista.IdListaPrecio
                    newSuc.IdSucursal = Item.IdSucursal
                    _dbEntities.ListaPrecioSucursal.Add(newSuc)
                End If
            Next
            _dbEntities.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Reads the header through the controller's shared context, adds display text for both
        ''' dates, and sets Ok. When no row matches, it returns an empty model with Ok False and a
        ''' message instead of Nothing.
        ''' </summary>
        Private Function getListaPrecios(ByVal idListaPrecio As Integer) As Models.ListaPrecioModel
            Dim resultado As Models.ListaPrecioModel =
                (From i In _dbEntities.ListaPrecio
                 Where i.IdListaPrecio = idListaPrecio
                 Select New Models.ListaPrecioModel() With {
                     .IdListaPrecio = i.IdListaPrecio,
                     .FechaInicial = i.FechaInicial,
                     .FechaFinal = i.FechaFinal,
                     .IdStatus = i.IdStatus,
                     .StatusTxt = i.Status.Nombre,
                     .Uber = i.Uber,
                     .Rappi = i.Rappi,
                     .Didi = i.Didi}).SingleOrDefault()
            ' SingleOrDefault yields Nothing when the Id has no row. It would throw if the Id
            ' matched more than one row.
            If resultado Is Nothing Then
                resultado = New Models.ListaPrecioModel()
                resultado.Ok = False
                resultado.Msg = "No existe inventario con ese IdInventario"
            Else
                ' Each date gets two text forms, one from DateToWebApp and one from
                ' FechaMayusculasMinusculas.
                resultado.FechaInicialTxt = GlobalFunctions.DateToWebApp(resultado.FechaInicial)
                resultado.FechaInicialTxt2 = GlobalFunctions.FechaMayusculasMinusculas(resultado.FechaInicial)
                resultado.FechaFinalTxt = GlobalFunctions.DateToWebApp(resultado.FechaFinal)
                resultado.FechaFinalTxt2 = GlobalFunctions.FechaMayusculasMinusculas(resultado.FechaFinal)
                resultado.Ok = True
            End If

            Return resultado
        End Function

        <System.Web.Http.Route("listaPrecios/eliminar/{UUID}/{token}")>
        <System.Web.Http.HttpPost()>
        Public Function eliminar(<System.Web.Http.FromBody()> lista As Models.ListaPrecioSaveModel, <System.Web.Http.FromUri()> ByVal UUID As String, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim path As String = "listaPrecios/eliminar/" & UUID & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenModel = GlobalFunctions.ValidateToken(token, True, ip)
            If tokenModel.Valido = False Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, path, "El token es inválido"))
            If Not ModelState.IsValid Then Return Me.Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(Net.HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))

            ' The child tables are deleted before the header, so rows referencing the list are
            ' gone first. If foreign keys exist, reversing this order could make the header delete
            ' fail.
            Dim sqlCmd1 As String = "DELETE FROM listaPrecioProducto WHERE IdListaPrecio = @IdListaPrecio"
            Dim params1 As New List(Of SqlParameter)
            params1.Add(New SqlParameter("@IdListaPrecio", lista.IdListaPrecio))
            ' ExecuteSqlCommand runs at once, outside the context's change tracking. Each of the
            ' three deletes commits separately.
            _dbEntities.Database.ExecuteSqlCommand(sqlCmd1, params1.ToArray)

            Dim sqlCmd2 As String = "DELETE FROM listaPrecioSucursal WHERE IdListaPrecio = @IdListaPrecio"
            Dim params2 As New List(Of SqlParameter)
            params2.Add(New SqlParameter("@IdListaPrecio", lista.IdListaPrecio))
            _dbEntities.Database.ExecuteSqlCommand(sqlCmd2, params2.ToArray)

            Dim sqlCmd3 As String = "DELETE FROM listaPrecio WHERE IdListaPrecio = @IdListaPrecio"
            Dim params3 As New List(Of SqlParameter)
            params3.Add(New SqlParameter("@IdListaPrecio", lista.IdListaPrecio))
            ' Only the controller's default connection is used. The AlraTecWebCnx copy written by
            ' guardar is not touched by this endpoint.
            _dbEntities.Database.ExecuteSqlCommand(sqlCmd3, params3.ToArray)

            'Creamos un log
            Dim log As New ClassLibrary.Log() With {
                .Equipo = UUID,
                .IP = GlobalFunctions.ValidateToken(token, False, "").IP,
                .Fecha = GlobalFunctions.MexicoTime(Now),
                .Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario,
                .TipoItem1 = "Lista de Precios",
                .Item1 = lista.IdListaPrecio,
                .TipoItem2 = "Lista de Precios",
                .Item2 = lista.Nombre,
                .Detalle = "SE ELIMINO LA LISTA DE PRECIOS"}
            _dbEntities.Log.Add(log)
            ' The log keeps the Id and Nombre from the request body, because the header row is
            ' already gone.
            _dbEntities.SaveChanges()

            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, True)
        End Function

        ''' <summary>
        ''' Refreshes every local list from the ITM1 table, using the list's Id as the PriceList.
        ''' Rows whose code matches a local product are inserted or updated in ListaPrecioProducto.
        ''' Local rows with no matching ITM1 row are left unchanged. This endpoint does not touch
        ''' the central database.
        ''' </summary>
        <System.Web.Http.Route("listaPrecios/sync/{UUID}/{token}")>
        <System.Web.Http.HttpPost()>
        Public Function sync(<System.Web.Http.FromUri()> ByVal UUID As String, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim path As String = "listaPrecios/sync/" & UUID & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenModel = GlobalFunctions.ValidateToken(token, True, ip)
            If tokenModel.Valido = False Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, path, "El token es inválido"))
            If Not ModelState.IsValid Then Return Me.Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(Net.HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))

            ' Lists are processed in Id order, and each one gets its own ITM1 query.
            Dim listasPrecios As List(Of ClassLibrary.ListaPrecio) =
                (From l In _dbEntities.ListaPrecio
                 Order By l.IdListaPrecio
                 Select l).ToList()

            For Each Item In listasPrecios
                ' The query casts PriceList to INT so it maps onto IdListaPrecio, and a NULL Price
                ' becomes 0. The ORDER BY uses the same length-then-code order as getAllProductos.
                Dim sqlCmd As String = "SELECT ItemCode as CodigoProducto, 
                                               CAST(PriceList AS INT) as IdListaPrecio, 
                                               ISNULL(CAST(Price AS FLOAT), 0) as PrecioLista
                                            FROM ITM1 
                                            WHERE PriceList = @PriceList
                                            ORDER BY len(itemCode), itemCode"
                ' SAP is read through a separate context on the AlraTecSAPCnx connection, one per
                ' list.
                Dim allItems As List(Of Models.ListaPrecioProductoModel) = (
                    New ClassLibrary.AlraTecPoSEntities("AlraTecSAPCnx")).Database.SqlQuery(Of Models.ListaPrecioProductoModel)(sqlCmd, New SqlParameter("@PriceList", Item.IdListaPrecio)).ToList()
                ' The product Ids and codes are re-read for every list.
                Dim allProductos =
                    (From p In _dbEntities.Producto
                     Select p.IdProducto, p.CodigoProducto).ToList()
                ' The existing rows for this list are loaded once. The rows written below by raw
                ' SQL are not added to this in-memory list.
                Dim allCurrentListas As List(Of ClassLibrary.ListaPrecioProducto) =
                    (From p In _dbEntities.ListaPrecioProducto
                     Where p.IdListaPrecio = Item.IdListaPrecio
                     Select p).ToList()

                For Each Producto In allItems
                    ' The existing row is matched by code. If the list holds several rows with the
                    ' same code, only the first one is updated.
                    Dim quCurrentLista As ClassLibrary.ListaPrecioProducto =
                        (From p In allCurrentListas
                         Where p.CodigoProducto = Producto.CodigoProducto
                         Select p).FirstOrDefault()
                    ' Because the query selects a plain Integer, SingleOrDefault returns 0 when no
                    ' product has the code. The result then converts to an Integer? with HasValue
                    ' True, so the > 0 test is what skips unknown codes. Two products sharing a
                    ' code make SingleOrDefault throw.
                    Dim vIdProducto As Integer? =
                        (From p In allProductos
                         Where p.CodigoProducto = Producto.CodigoProducto
                         Select p.IdProducto).SingleOrDefault()
                    If vIdProducto.HasValue Then
                        If vIdProducto > 0 Then
                            ' With no existing row, a new one is inserted. Otherwise that row is
                            ' updated by its IdListaPrecioProducto.
                            If quCurrentLista Is Nothing Then
                                'Insertamos el producto en la Lista de SAP a Visual u OnPremise
                                Dim sql2 As String = "INSERT INTO [ListaPrecioProducto]
                                                           ([IdListaPrecio]
                                                           ,[IdProducto]
                                                           ,[CodigoProducto]
                                                           ,[PrecioLista])
                                                        VALUES
                                                           (@IdListaPrecio
                                                           ,@IdProducto
                                                           ,@CodigoProducto
                                                           ,@PrecioLista)"
                                Dim params2 As New List(Of SqlParameter)
                                params2.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(Item.IdListaPrecio)))
                                params2.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(vIdProducto)))
                                params2.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(Producto.CodigoProducto)))
                                params2.Add(New SqlParameter("@PrecioLista", GlobalFunctions.DBNullIfNothing(Producto.PrecioLista)))
                                ' The raw INSERT runs immediately and is not tracked by
                                ' _dbEntities.
                                _dbEntities.Database.ExecuteSqlCommand(sql2, params2.ToArray)
                            Else
                                'Hacemos el Update en la lista de precios Visual u OnPremise
                                Dim sql2 As String = "UPDATE [ListaPrecioProducto]
                                                   SET [IdListaPrecio] = @IdListaPrecio
                                                      ,[IdProducto] = @IdProducto
                                                      ,[CodigoProducto] = @CodigoProducto
                                                      ,[PrecioLista] = @PrecioLista
                                                 WHERE IdListaPrecioProducto = @IdListaPrecioProducto"
                                Dim params2 As New List(Of SqlParameter)
                                ' IdListaPrecio is written back with the row's own value. In
                                ' effect the update changes only IdProducto, CodigoProducto and
                                ' PrecioLista.
                                params2.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(quCurrentLista.IdListaPrecio)))
                                params2.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(vIdProducto)))
                                params2.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(Producto.CodigoProducto)))
                                params2.Add(New SqlParameter("@PrecioLista", GlobalFunctions.DBNullIfNothing(Producto.PrecioLista)))
                                params2.Add(New SqlParameter("@IdListaPrecioProducto", GlobalFunctions.DBNullIfNothing(quCurrentLista.IdListaPrecioProducto)))
                                _dbEntities.Database.ExecuteSqlCommand(sql2, params2.ToArray)
                            End If
                        End If
                    End If
                Next

                ' Stamping and saving inside the loop commits each list's edit date as soon as
                ' that list is processed. If a later list fails, the earlier ones stay updated.
                Item.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                Item.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                _dbEntities.SaveChanges()
            Next

            'Actualizamos la fecha de Edici&oacute;n de la lista de Precios para que se sincronice con los clientes
            Dim quSync As ClassLibrary.Sync =
                (From a In _dbEntities.Sync
                 Where a.IdSync = "ListasPrecios"
                 Select a).Single()
            quSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            quSync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            'Creamos un log
            Dim log As New ClassLibrary.Log() With {
                .Equipo = UUID,
                .IP = GlobalFunctions.ValidateToken(token, False, "").IP,
                .Fecha = GlobalFunctions.MexicoTime(Now),
                .Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario,
                .Detalle = "SE SINCRONIZARON LAS LISTAS DE PRECIOS DESDE SAP B1"}
            ' This log has no item fields because it covers all lists.
            _dbEntities.Log.Add(log)
            _dbEntities.SaveChanges()

            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, "OK")
        End Function

        ''' <summary>
        ''' Route values bind by name, so idListaPrecios is filled from its segment even though it
        ''' is not the first parameter in the signature.
        ''' </summary>
        <System.Web.Http.Route("listaPrecios/sync/{idListaPrecios}/{UUID}/{token}")>
        <System.Web.Http.HttpPost()>
        Public Function sync(<System.Web.Http.FromUri()> ByVal UUID As String, <System.Web.Http.FromUri()> ByVal idListaPrecios As Integer, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim path As String = "listaPrecios/sync/" & UUID & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenModel = GlobalFunctions.ValidateToken(token, True, ip)
            If tokenModel.Valido = False Then Return Me.Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, path, "El token es inválido"))
            If Not ModelState.IsValid Then Return Me.Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(Net.HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))

            ' Single throws when the Id does not exist, so an unknown list ends in an unhandled
            ' exception and not in a 404.
            Dim listasPrecio As ClassLibrary.ListaPrecio =
                (From l In _dbEntities.ListaPrecio
                 Where l.IdListaPrecio = idListaPrecios
                 Select l).Single()
            Dim sqlCmd As String = "SELECT ItemCode as CodigoProducto, 
                                           CAST(PriceList AS INT) as IdListaPrecio, 
                                           ISNULL(CAST(Price AS FLOAT), 0) as PrecioLista
                                        FROM ITM1 
                                        WHERE PriceList = @PriceList
                                        ORDER BY len(itemCode), itemCode"
            Dim allItems As List(Of Models.ListaPrecioProductoModel)
            ' Here the connection to ITM1 is opened in a Using block, so it is disposed before the
            ' local writes begin.
            Using dbSAP As New ClassLibrary.AlraTecPoSEntities("AlraTecSAPCnx")
                allItems = dbSAP.Database.SqlQuery(Of Models.ListaPrecioProductoModel)(sqlCmd, New SqlParameter("@PriceList", listasPrecio.IdListaPrecio)).ToList()
            End Using
            Dim allProductos =
                (From p In _dbEntities.Producto
                 Select p.IdProducto, p.CodigoProducto).ToList()
            Dim allCurrentListas As List(Of ClassLibrary.ListaPrecioProducto) =
                (From p In _dbEntities.ListaPrecioProducto
                 Where p.IdListaPrecio = listasPrecio.IdListaPrecio
                 Select p).ToList()

            ' The local upsert repeats the all-lists sync. A missing code gives 0 and is skipped,
            ' the first existing row with the code is updated, and otherwise a row is inserted.
            For Each Producto In allItems
                Dim quCurrentLista As ClassLibrary.ListaPrecioProducto =
                    (From p In allCurrentListas
                     Where p.CodigoProducto = Producto.CodigoProducto
                     Select p).FirstOrDefault()
                Dim vIdProducto As Integer? =
                    (From p In allProductos
                     Where p.CodigoProducto = Producto.CodigoProducto
                     Select p.IdProducto).SingleOrDefault()
                If vIdProducto.HasValue Then
                    If vIdProducto > 0 Then
                        If quCurrentLista Is Nothing Then
                            'Insertamos el producto en la Lista de SAP a Visual u OnPremise
                            Dim sql2 As String = "INSERT INTO [ListaPrecioProducto]
                                                       ([IdListaPrecio]
                                                       ,[IdProducto]
                                                       ,[CodigoProducto]
                                                       ,[PrecioLista])
                                                    VALUES
                                                       (@IdListaPrecio
                                                       ,@IdProducto
                                                       ,@CodigoProducto
                                                       ,@PrecioLista)"
                            Dim params2 As New List(Of SqlParameter)
                            params2.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(listasPrecio.IdListaPrecio)))
                            params2.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(vIdProducto)))
                            params2.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(Producto.CodigoProducto)))
                            params2.Add(New SqlParameter("@PrecioLista", GlobalFunctions.DBNullIfNothing(Producto.PrecioLista)))
                            _dbEntities.Database.ExecuteSqlCommand(sql2, params2.ToArray)
                        Else
                            'Hacemos el Update en la lista de precios Visual u OnPremise
                            Dim sql2 As String = "UPDATE [ListaPrecioProducto]
                                                SET [IdListaPrecio] = @IdListaPrecio
                                                      ,[IdProducto] = @IdProducto
                                                      ,[CodigoProducto] = @CodigoProducto
                                                      ,[PrecioLista] = @PrecioLista
                                                 WHERE IdListaPrecioProducto = @IdListaPrecioProducto"
                            Dim params2 As New List(Of SqlParameter)
                            params2.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(quCurrentLista.IdListaPrecio)))
                            params2.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(vIdProducto)))
                            params2.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(Producto.CodigoProducto)))
                            params2.Add(New SqlParameter("@PrecioLista", GlobalFunctions.DBNullIfNothing(Producto.PrecioLista)))
                            params2.Add(New SqlParameter("@IdListaPrecioProducto", GlobalFunctions.DBNullIfNothing(quCurrentLista.IdListaPrecioProducto)))
                            _dbEntities.Database.ExecuteSqlCommand(sql2, params2.ToArray)
                        End If
                    End If
                End If
            Next


            ' The list's edit stamp is committed before the central copy is attempted. A failure
            ' in the central step therefore leaves the local data updated.
            listasPrecio.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            listasPrecio.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            'Ahora sincronizamos el WebAPI de la Central
            Using dbCentral As New ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx")

            ' The central context always uses AlraTecWebCnx here, whatever
            ' My.Settings.ServidorCentral says. The delete is committed before the new rows are
            ' added, so a failure while adding leaves the central list empty.
            If listasPrecio.IdListaPrecio > 0 Then
                'Borramos lo productos de la lista de Precios
                Dim allPro As List(Of ClassLibrary.ListaPrecioProducto) =
                    (From p In dbCentral.ListaPrecioProducto
                     Where p.IdListaPrecio = listasPrecio.IdListaPrecio
                     Select p).ToList()
                dbCentral.ListaPrecioProducto.RemoveRange(allPro)
                dbCentral.SaveChanges()
            End If


            ' Central products are matched by code against the central Producto table. The
            ' IdProducto stored centrally is the central one, which need not equal the local Id.
            Dim centralProductos =
                (From p In dbCentral.Producto
                 Select p.IdProducto, p.CodigoProducto).ToList()
            ' The central list is rebuilt from every ITM1 row whose code exists centrally,
            ' including rows priced at 0. Unlike the local upsert, rows missing from ITM1
            ' disappear from the central list.
            For Each pro In allItems
                ' SingleOrDefault on an anonymous type returns Nothing when no product matches, so
                ' the IsNot Nothing test below skips unknown codes. Duplicate codes in the central
                ' Producto table make it throw.
                Dim quPro = (From p In centralProductos
                             Where p.CodigoProducto = pro.CodigoProducto
                             Select p).SingleOrDefault()
                If quPro IsNot Nothing Then
                    Dim newPro As New ClassLibrary.ListaPrecioProducto
                    newPro.IdListaPrecio = listasPrecio.IdListaPrecio
                    newPro.IdProducto = quPro.IdProducto
                    newPro.CodigoProducto = pro.CodigoProducto
                    newPro.PrecioLista = pro.PrecioLista
                    dbCentral.ListaPrecioProducto.Add(newPro)
                End If
            Next
            ' All central inserts are committed in one SaveChanges call, after the earlier delete
            ' commit.
            dbCentral.SaveChanges()
            End Using

            'Actualizamos la fecha de Edici&oacute;n de la lista de Precios para que se sincronice con los clientes
            Dim quSync As ClassLibrary.Sync =
                (From a In _dbEntities.Sync
                 Where a.IdSync = "ListasPrecios"
                 Select a).Single()
            ' The sync stamp records the token user, and Single requires the "ListasPrecios" row
            ' to exist.
            quSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            quSync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            'Creamos un log
            Dim log As New ClassLibrary.Log() With {
                .Equipo = UUID,
                .IP = GlobalFunctions.ValidateToken(token, False, "").IP,
                .Fecha = GlobalFunctions.MexicoTime(Now),
                .Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario,
                .Detalle = "SE SINCRONIZO LA LISTA DE PRECIOS DESDE SAP B1",
                .TipoItem1 = "Lista de Precios", .Item1 = idListaPrecios}
            ' The log records the requested Id as Item1, so a log entry can be traced back to the
            ' list that was refreshed.
            _dbEntities.Log.Add(log)
            _dbEntities.SaveChanges()

            Return Me.Request.CreateResponse(Net.HttpStatusCode.OK, "OK")
        End Function


    End Class


End Namespace
