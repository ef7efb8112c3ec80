' Manages points lists over HTTP: it lists products and branches together with their points or
' membership for one list, saves a list with its products and branches, and deletes a list. Every
' endpoint first checks the route token and answers 401 with an ErrorModel when it is not valid.
' Saving writes the header, products and branches to the local database through the shared
' context, then copies each of them to a second database opened with the "AlraTecWebCnx"
' connection, keeping the same key values there. After that it stamps the "ListasPuntos" Sync row,
' writes a Log entry and returns the list as it was read back. Deleting removes the rows from both
' databases in the same child-first order.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    Public Class ListaPuntosController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' A single context per controller instance, shared by every method of the request. Because
        ''' of that, a SaveChanges in any helper also persists whatever other helpers left pending
        ''' on it.
        ''' </summary>
        Dim _dbEntities As New AlraTecPoSEntities

        ''' <summary>
        ''' Returns every active product enabled for branches whose code is four characters long,
        ''' with the points this list assigns to it. A product with no row in the list still
        ''' appears, with both point values at 0.
        ''' </summary>
        <Route("listaPuntos/getAllProductos/{idListaPuntos}/{token}")>
        <HttpGet>
        Public Function getAllProductos(<FromUri> ByVal idListaPuntos As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
            ' The route text, token included, is used only as the resource field of the error
            ' body.
            Dim resource = "listaPuntos/getAllProductos/" &
                                      idListaPuntos & "/" & token
            Dim userIP As String = HttpContext.Current.Request.UserHostAddress

            ' Only the Valido flag of the result is checked here. Nothing below this point runs
            ' for an invalid token.
            Dim vToken = GlobalFunctions.ValidateToken(token, True, userIP)
            If vToken.Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized,
                                                         GlobalFunctions.CreateError(
                                                                    HttpStatusCode.Unauthorized,
                                                                       resource,
                                                                       "El token es inválido")
                                                       )
            End If

            ' The length filter makes every code four characters long, so ordering by length
            ' changes nothing and rows come out in plain string order of the code, e.g. "0012"
            ' before "0100". Points start at zero and are filled in from the list rows below.
            Dim allProductos = (From p In _dbEntities.Producto
                                Where p.IdStatus = "A" And
                                       p.Sucursal = True And
                                       p.CodigoProducto.Length = 4
                                Order By p.CodigoProducto.Length, p.CodigoProducto
                                       Select New ListaPuntosProductoModel With {
                                             .IdProducto = p.IdProducto,
                                             .CodigoProducto = p.CodigoProducto,
                                             .ProductoTxt = p.Nombre,
                                             .IdCategoria = p.IdCategoria,
                                             .CategoriaTxt = p.Categoria.Nombre,
                                             .IdStatus = p.IdStatus,
                                             .PuntosAcumulables = 0,
                                             .PuntosCanjeables = 0
                                            }
            ).ToList

            ' All rows of the list are loaded once, so the loop below filters them in memory
            ' instead of querying the database for each product.
            Dim productosLista = (From p In _dbEntities.ListaPuntosProducto
                           Where p.IdListaPuntos = idListaPuntos
                           Select p).ToList

            For Each item In allProductos
                ' Gives the query a variable local to this iteration. Sum runs the query
                ' immediately, so it always sees the current product.
                Dim localItem = item
                ' DefaultIfEmpty makes Sum return 0 for a product that has no row in the list.
                ' Duplicate rows add up: two rows for product 12 with 5 and 3 redeemable points
                ' give 8.
                item.PuntosCanjeables = (From s In productosLista Where s.IdProducto = localItem.IdProducto Select s.PuntosCanjeables).DefaultIfEmpty.Sum
                item.PuntosAcumulables = (From s In productosLista Where s.IdProducto = localItem.IdProducto Select s.PuntosAcumulables).DefaultIfEmpty.Sum
            Next

            Return Request.CreateResponse(Of List(Of ListaPuntosProductoModel))(HttpStatusCode.OK, allProductos)
        End Function


        ''' <summary>
        ''' Returns all active branches ordered by IdAlmacen and then Orden, each marked Checked
        ''' when the list includes it. The label joins IdAlmacen and Nombre, so IdAlmacen "02" with
        ''' Nombre "Centro" gives "02 - Centro".
        ''' </summary>
        <Route("listaPuntos/getAllSucursales/{idListaPuntos}/{token}")>
        <HttpGet>
        Public Function getAllSucursales(<FromUri> ByVal idListaPuntos As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim resource = "listaPuntos/getAllSucursales/" &
                                      idListaPuntos & "/" & token
            Dim userIP As String = HttpContext.Current.Request.UserHostAddress

            Dim vToken = GlobalFunctions.ValidateToken(token, True, userIP)
            If vToken.Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized,
                                                         GlobalFunctions.CreateError(
                                                                    HttpStatusCode.Unauthorized,
                                                                       resource,
                                                                       "El token es inválido")
                                                       )
            End If

            Dim allSucursales = (From s In _dbEntities.Sucursal
                                Where s.IdStatus = "A"
                                Order By s.IdAlmacen, s.Orden
                                Select New ListaPuntosSucursalModel With {
                                       .IdSucursal = s.IdSucursal,
                                       .SucursalTxt = s.IdAlmacen & " - " & s.Nombre,
                                       .Checked = False
                                    }
            ).ToList

            ' The list's branch rows are loaded once and matched in memory in the loop.
            Dim sucursalesLista = (From s In _dbEntities.ListaPuntosSucursal
                                   Where s.IdListaPuntos = idListaPuntos
                                   Select s).ToList

            For Each item In allSucursales
                Dim localItem = item
                ' Any number of matching rows, including duplicates, marks the branch as checked.
                ' No match leaves it False.
                item.Checked = (From s In sucursalesLista Where s.IdSucursal = localItem.IdSucursal).Count > 0
            Next

            Return Request.CreateResponse(Of List(Of ListaPuntosSucursalModel))(HttpStatusCode.OK, allSucursales)
        End Function

        ''' <summary>
        ''' Creates or updates a list from the body. The header is saved first, because the product
        ''' and branch rows need its key. Then the three hosting copies run, and finally the Sync
        ''' stamp, the log and the read-back.
        ''' </summary>
        <Route("listaPuntos/guardar/{UUID}/{token}")>
        <HttpPost>
        Public Function guardar(<FromBody> ByVal lista As ListaPuntosSaveModel, <FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim resource = "listaPuntos/guardar/" &
                                      UUID & "/" & token
            Dim userIP As String = HttpContext.Current.Request.UserHostAddress

            Dim vToken = GlobalFunctions.ValidateToken(token, True, userIP)
            If vToken.Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized,
                                                             GlobalFunctions.CreateError(
                                                                        HttpStatusCode.Unauthorized,
                                                                       resource,
                                                                       "El token es inválido")
                                                       )
            End If

            ' The token is checked before the model, so a request that fails both checks gets 401.
            ' A request that fails only this check gets status 405.
            If Not ModelState.IsValid Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed,
                                                         GlobalFunctions.CreateError(
                                                                    HttpStatusCode.MethodNotAllowed,
                                                                       resource,
                                                                       "El modelo envíado al WebAPI es inválido")
                                                       )
            End If

            ' For a new list, saveListaPuntos's SaveChanges assigns IdListaPuntos. The two child
            ' savers depend on that key being set.
            Dim newLista = saveListaPuntos(lista, token)
            saveProductos(lista, newLista, token)
            saveSucursales(lista, newLista, token)

            ' These run only after the local rows are saved, because each one reads them back from
            ' _dbEntities. If one of them throws, the local changes stay saved, and the Sync stamp
            ' and the log entry are never written.
            saveListaPuntosHosting(newLista.IdListaPuntos)
            saveProductosHosting(newLista.IdListaPuntos)
            saveSucursalesHosting(newLista.IdListaPuntos)

            ' Single throws unless exactly one Sync row has the id "ListasPuntos". The new edit
            ' time is saved by the next SaveChanges.
            Dim sync = (From a In _dbEntities.Sync Where a.IdSync = "ListasPuntos").Single
            sync.FechaEdicion = GlobalFunctions.MexicoTime(Now())
            sync.UsuarioEdicion = "admin"

            _dbEntities.SaveChanges()

            'Log
            Dim logItem As New Log
            logItem.Equipo = UUID
            ' ValidateToken is called again here, without the IP, to read the IP and user that the
            ' token carries.
            logItem.IP = GlobalFunctions.ValidateToken(token).IP
            logItem.Fecha = GlobalFunctions.MexicoTime(Now)
            logItem.Usuario = GlobalFunctions.ValidateToken(token).Usuario
            logItem.TipoItem1 = "Lista de Puntos"
            ' The log records the key the list ended up with, which for a new list is the one
            ' assigned during saving.
            logItem.Item1 = newLista.IdListaPuntos
            logItem.TipoItem2 = "Lista de Puntos"
            logItem.Item2 = lista.Nombre
            logItem.Detalle = "SE GUARDO LA LISTA DE PUNTOS"
            _dbEntities.Log.Add(logItem)
            _dbEntities.SaveChanges()

            ' The response is rebuilt from the database rather than from the request body.
            Dim newItem = getListaPuntos(newLista.IdListaPuntos)
            Return Request.CreateResponse(HttpStatusCode.OK, newItem)
        End Function

        ''' <summary>
        ''' Looks up the list by the id sent in the body. A missing row, for example one with id 0,
        ''' becomes a new entity with creation data. An existing row gets edit data instead. In both
        ''' cases the name, both dates and the status are then overwritten from the body.
        ''' </summary>
        Private Function saveListaPuntos(ByVal lista As ListaPuntosSaveModel, ByVal token As String) As ListaPuntos
            Dim newLista = (From i In _dbEntities.ListaPuntos
                            Where i.IdListaPuntos = lista.IdListaPuntos
                            Select i).SingleOrDefault

            If IsNothing(newLista) Then
                newLista = New ListaPuntos
                _dbEntities.ListaPuntos.Add(newLista)
                ' The status set here is replaced right afterwards by lista.IdStatus.
                newLista.IdStatus = "A"
                newLista.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                newLista.UsuarioCreacion = GlobalFunctions.ValidateToken(token).Usuario
            Else
                newLista.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                newLista.UsuarioEdicion = GlobalFunctions.ValidateToken(token).Usuario
            End If
            newLista.Nombre = lista.Nombre
            ' The dates come in as text and are converted by GlobalFunctions.ConvertToDate.
            newLista.FechaInicial = GlobalFunctions.ConvertToDate(lista.FechaInicialTxt)
            newLista.FechaFinal = GlobalFunctions.ConvertToDate(lista.FechaFinalTxt)
            newLista.IdStatus = lista.IdStatus

            ' For a new list, this save assigns the key to newLista.IdListaPuntos before the
            ' caller hands newLista to the child savers.
            _dbEntities.SaveChanges()

            Return newLista
        End Function

        ''' <summary>
        ''' Rebuilds the list's product rows from the body: when the body carries an id greater than
        ''' 0, every existing row is deleted, and then one row per sent product is inserted.
        ''' Example: list 7 had 3 rows and the body sends 2, so 3 are deleted and 2 new rows with
        ''' new keys are added. An empty AllProductos leaves the list with no products, and a
        ''' Nothing AllProductos makes the loop throw.
        ''' </summary>
        Private Sub saveProductos(ByVal lista As ListaPuntosSaveModel, ByVal newLista As ListaPuntos, ByVal token As String)
            If lista.IdListaPuntos > 0 Then
                Dim origProductos = (From p In _dbEntities.ListaPuntosProducto
                             Where p.IdListaPuntos = newLista.IdListaPuntos
                             Select p).ToList

                _dbEntities.ListaPuntosProducto.RemoveRange(origProductos)

                ' The deletions are saved on their own, before any inserts are added.
                _dbEntities.SaveChanges()
            End If

            For Each producto In lista.AllProductos
                Dim newProducto = New ListaPuntosProducto
                newProducto.IdListaPuntos = newLista.IdListaPuntos
                newProducto.IdProducto = producto.IdProducto
                newProducto.CodigoProducto = producto.CodigoProducto
                newProducto.PuntosAcumulables = producto.PuntosAcumulables
                newProducto.PuntosCanjeables = producto.PuntosCanjeables

                _dbEntities.ListaPuntosProducto.Add(newProducto)
            Next
            _dbEntities.SaveChanges()
        End Sub

        ''' <summary>
        ''' Same replace-all steps for branch rows: the old rows are deleted when the body id is
        ''' greater than 0, then one row is inserted per sent branch, so an empty AllSucursales
        ''' leaves the list with no branches.
        ''' </summary>
        Private Sub saveSucursales(ByVal lista As ListaPuntosSaveModel, ByVal newLista As ListaPuntos, ByVal token As String)
            If lista.IdListaPuntos > 0 Then
                Dim origSucursales = (From p In _dbEntities.ListaPuntosSucursal
                             Where p.IdListaPuntos = newLista.IdListaPuntos
                             Select p).ToList

                _dbEntities.ListaPuntosSucursal.RemoveRange(origSucursales)

                _dbEntities.SaveChanges()
            End If

            For Each sucursal In lista.AllSucursales
                Dim newSucursal = New ListaPuntosSucursal
                newSucursal.IdListaPuntos = newLista.IdListaPuntos
                newSucursal.IdSucursal = sucursal.IdSucursal

                _dbEntities.ListaPuntosSucursal.Add(newSucursal)
            Next
            _dbEntities.SaveChanges()
        End Sub

        ''' <summary>
        ''' Copies one list header to the second database as an insert or an update keyed on
        ''' IdListaPuntos, so both databases keep the same key. Single requires that the local row
        ''' exists, which guardar ensures by saving it first.
        ''' </summary>
        Private Sub saveListaPuntosHosting(ByVal idListaPuntos As Integer)
            Dim lista = (From l In _dbEntities.ListaPuntos
                        Where l.IdListaPuntos = idListaPuntos
                        Select l).Single

            ' A separate context on the "AlraTecWebCnx" connection, with a 300-second command
            ' timeout. It is disposed when this method ends.
            Using newEntity As New AlraTecPoSEntities("AlraTecWebCnx")
            newEntity.Database.CommandTimeout = 300

            ' The second database is checked through EF to choose between INSERT and UPDATE.
            Dim newItem = (From i In newEntity.ListaPuntos Where i.IdListaPuntos = idListaPuntos).SingleOrDefault
            If IsNothing(newItem) Then
                ' The open transaction keeps one connection for all three commands, so the
                ' IDENTITY_INSERT setting is still in force when the INSERT runs. If anything
                ' throws before Commit, disposing the transaction rolls it back.
                Using dbCtxTran = newEntity.Database.BeginTransaction()
                    Dim insertSql As String = "INSERT INTO [ListaPuntos]
                                                   ([IdListaPuntos]
                                                    ,[Nombre]
                                                    ,[IdStatus]
                                                    ,[FechaInicial]
                                                    ,[FechaFinal]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion]
                                                    ,[FechaEdicion]
                                                    ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdListaPuntos
                                                    ,@Nombre
                                                    ,@IdStatus
                                                    ,@FechaInicial
                                                    ,@FechaFinal
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion
                                                    ,@FechaEdicion
                                                    ,@UsuarioEdicion)"

                    Dim sqlParamList = New List(Of SqlParameter)
                    sqlParamList.Add(New SqlParameter("@IdListaPuntos", GlobalFunctions.DBNullIfNothing(lista.IdListaPuntos)))
                    sqlParamList.Add(New SqlParameter("@Nombre", GlobalFunctions.DBNullIfNothing(lista.Nombre)))
                    sqlParamList.Add(New SqlParameter("@IdStatus", GlobalFunctions.DBNullIfNothing(lista.IdStatus)))
                    sqlParamList.Add(New SqlParameter("@FechaInicial", GlobalFunctions.DBNullIfNothing(lista.FechaInicial)))
                    sqlParamList.Add(New SqlParameter("@FechaFinal", GlobalFunctions.DBNullIfNothing(lista.FechaFinal)))
                    sqlParamList.Add(New SqlParameter("@FechaCreacion", GlobalFunctions.DBNullIfNothing(lista.FechaCreacion)))
                    sqlParamList.Add(New SqlParameter("@UsuarioCreacion", GlobalFunctions.DBNullIfNothing(lista.UsuarioCreacion)))
                    sqlParamList.Add(New SqlParameter("@FechaEdicion", GlobalFunctions.DBNullIfNothing(lista.FechaEdicion)))
                    sqlParamList.Add(New SqlParameter("@UsuarioEdicion", GlobalFunctions.DBNullIfNothing(lista.UsuarioEdicion)))

                    ' In SQL Server, IDENTITY_INSERT ON lets the INSERT write the local
                    ' IdListaPuntos into the identity column instead of getting a new value.
                    ' Switching it OFF afterwards restores normal key generation for that table.
                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntos] ON")

                    newEntity.Database.ExecuteSqlCommand(insertSql, sqlParamList.ToArray)

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntos] OFF")

                    dbCtxTran.Commit()
                End Using
            Else
                Using dbCtxTran = newEntity.Database.BeginTransaction()
                    ' The UPDATE matches on IdListaPuntos and rewrites every other column,
                    ' creation data included, with the local values.
                    Dim updateSql As String = "UPDATE [ListaPuntos]
                                        SET 
                                            [Nombre] = @Nombre
                                            ,[IdStatus] = @IdStatus
                                            ,[FechaInicial] = @FechaInicial
                                            ,[FechaFinal] = @FechaFinal
                                            ,[FechaCreacion] = @FechaCreacion
                                            ,[UsuarioCreacion] = @UsuarioCreacion
                                            ,[FechaEdicion] = @FechaEdicion
                                            ,[UsuarioEdicion] = @UsuarioEdicion
                                        WHERE [IdListaPuntos] = @IdListaPuntos"

                    Dim sqlParamList = New List(Of SqlParameter)
                    sqlParamList.Add(New SqlParameter("@Nombre", GlobalFunctions.DBNullIfNothing(lista.Nombre)))
                    sqlParamList.Add(New SqlParameter("@IdStatus", GlobalFunctions.DBNullIfNothing(lista.IdStatus)))
                    sqlParamList.Add(New SqlParameter("@FechaInicial", GlobalFunctions.DBNullIfNothing(lista.FechaInicial)))
                    sqlParamList.Add(New SqlParameter("@FechaFinal", GlobalFunctions.DBNullIfNothing(lista.FechaFinal)))
                    sqlParamList.Add(New SqlParameter("@FechaCreacion", GlobalFunctions.DBNullIfNothing(lista.FechaCreacion)))
                    sqlParamList.Add(New SqlParameter("@UsuarioCreacion", GlobalFunctions.DBNullIfNothing(lista.UsuarioCreacion)))
                    sqlParamList.Add(New SqlParameter("@FechaEdicion", GlobalFunctions.DBNullIfNothing(lista.FechaEdicion)))
                    sqlParamList.Add(New SqlParameter("@UsuarioEdicion", GlobalFunctions.DBNullIfNothing(lista.UsuarioEdicion)))
                    sqlParamList.Add(New SqlParameter("@IdListaPuntos", GlobalFunctions.DBNullIfNothing(lista.IdListaPuntos)))

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntos] ON")

                    newEntity.Database.ExecuteSqlCommand(updateSql, sqlParamList.ToArray)

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntos] OFF")

                    dbCtxTran.Commit()
                End Using
            End If
            End Using
        End Sub

        ''' <summary>
        ''' Mirrors the list's product rows into the second database: it deletes all rows there for
        ''' this list, then inserts each local row with its local IdListaPuntosProducto under
        ''' IDENTITY_INSERT. Each row gets its own transaction, and the deletion has already been
        ''' saved, so a failure partway through leaves only the rows inserted before it.
        ''' </summary>
        Private Sub saveProductosHosting(ByVal idListaPuntos As Integer)
            Dim allProductos = (From p In _dbEntities.ListaPuntosProducto
                                Where p.IdListaPuntos = idListaPuntos
                                Order By p.CodigoProducto
                                Select p).ToList

            Using newEntity As New AlraTecPoSEntities("AlraTecWebCnx")
            newEntity.Database.CommandTimeout = 300

            'Como no tenemos un identificaro, mejor borramos todo y metemos de nuevo (son pocos registros)
            Dim allPrevios = (From p In newEntity.ListaPuntosProducto
                              Where p.IdListaPuntos = idListaPuntos
                              Select p).ToList
            newEntity.ListaPuntosProducto.RemoveRange(allPrevios)
            newEntity.SaveChanges()

            For Each itemProducto In allProductos
                ' One transaction per row keeps the IDENTITY_INSERT setting and the INSERT on the
                ' same connection, and commits that row on its own.
                Using dbCtxTran = newEntity.Database.BeginTransaction()
                    Dim insertSql As String = "INSERT INTO [ListaPuntosProducto]
                                                   ([IdListaPuntosProducto]
                                                    ,[IdListaPuntos]
                                                    ,[IdProducto]
                                                    ,[CodigoProducto]
                                                    ,[PuntosAcumulables]
                                                    ,[PuntosCanjeables])
                                             VALUES
                                                   (@IdListaPuntosProducto
                                                    ,@IdListaPuntos
                                                    ,@IdProducto
                                                    ,@CodigoProducto
                                                    ,@PuntosAcumulables
                                                    ,@PuntosCanjeables)"

                    Dim sqlParamList = New List(Of SqlParameter)
                    sqlParamList.Add(New SqlParameter("@IdListaPuntosProducto", GlobalFunctions.DBNullIfNothing(itemProducto.IdListaPuntosProducto)))
                    sqlParamList.Add(New SqlParameter("@IdListaPuntos", GlobalFunctions.DBNullIfNothing(itemProducto.IdListaPuntos)))
                    sqlParamList.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(itemProducto.IdProducto)))
                    sqlParamList.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(itemProducto.CodigoProducto)))
                    sqlParamList.Add(New SqlParameter("@PuntosAcumulables", GlobalFunctions.DBNullIfNothing(itemProducto.PuntosAcumulables)))
                    sqlParamList.Add(New SqlParameter("@PuntosCanjeables", GlobalFunctions.DBNullIfNothing(itemProducto.PuntosCanjeables)))

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntosProducto] ON")

                    newEntity.Database.ExecuteSqlCommand(insertSql, sqlParamList.ToArray)

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntosProducto] OFF")

                    dbCtxTran.Commit()
                End Using
            Next

            newEntity.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Mirrors the list's branch rows the same way as the products: it deletes all rows for the
        ''' list in the second database, then inserts each local row with its local
        ''' IdListaPuntosSucursal under IDENTITY_INSERT, one transaction per row.
        ''' </summary>
        Private Sub saveSucursalesHosting(ByVal idListaPuntos As Integer)
            Dim allSucursales = (From p In _dbEntities.ListaPuntosSucursal
                                Where p.IdListaPuntos = idListaPuntos
                                Order By p.IdSucursal
                                Select p).ToList

            Using newEntity As New AlraTecPoSEntities("AlraTecWebCnx")
            newEntity.Database.CommandTimeout = 300

            'Como no tenemos un identificaro, mejor borramos todo y metemos de nuevo (son pocos registros)
            Dim allPrevios = (From p In newEntity.ListaPuntosSucursal
                              Where p.IdListaPuntos = idListaPuntos
                              Select p).ToList
            newEntity.ListaPuntosSucursal.RemoveRange(allPrevios)
            newEntity.SaveChanges()

            For Each itemSucursal In allSucursales
                Using dbCtxTran = newEntity.Database.BeginTransaction()
                    Dim insertSql As String = "INSERT INTO [ListaPuntosSucursal]
                                                   ([IdListaPuntosSucursal]
                                                    ,[IdListaPuntos]
                                                    ,[IdSucursal])
                                             VALUES
                                                   (@IdListaPuntosSucursal
                                                    ,@IdListaPuntos
                                                    ,@IdSucursal)"

                    Dim sqlParamList = New List(Of SqlParameter)
                    sqlParamList.Add(New SqlParameter("@IdListaPuntosSucursal", GlobalFunctions.DBNullIfNothing(itemSucursal.IdListaPuntosSucursal)))
                    sqlParamList.Add(New SqlParameter("@IdListaPuntos", GlobalFunctions.DBNullIfNothing(itemSucursal.IdListaPuntos)))
                    sqlParamList.Add(New SqlParameter("@IdSucursal", GlobalFunctions.DBNullIfNothing(itemSucursal.IdSucursal)))

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntosSucursal] ON")

                    newEntity.Database.ExecuteSqlCommand(insertSql, sqlParamList.ToArray)

                    newEntity.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPuntosSucursal] OFF")

                    dbCtxTran.Commit()
                End Using
            Next

            newEntity.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Reads one list as the model sent back to the client. When no row matches, it returns a
        ''' model with Ok False and a message instead of Nothing. Otherwise it fills each date in
        ''' two text forms and sets Ok True.
        ''' </summary>
        Private Function getListaPuntos(ByVal IdListaPuntos As Integer) As ListaPuntosModel
            Dim lista = (From i In _dbEntities.ListaPuntos
                            Where i.IdListaPuntos = IdListaPuntos
                            Select New ListaPuntosModel With {
                             .IdListaPuntos = i.IdListaPuntos,
                             .FechaInicial = i.FechaInicial,
                             .FechaFinal = i.FechaFinal,
                             .IdStatus = i.IdStatus,
                             .StatusTxt = i.Status.Nombre
                         }).SingleOrDefault

            If IsNothing(lista) Then
                lista = New ListaPuntosModel
                lista.Ok = False
                lista.Msg = "No existe lista de puntos con el IdListaPuntos"
            Else
                ' Each date gets two renderings: DateToWebApp for the Txt fields and
                ' FechaMayusculasMinusculas for the Txt2 fields.
                lista.FechaInicialTxt = GlobalFunctions.DateToWebApp(lista.FechaInicial)
                lista.FechaInicialTxt2 = GlobalFunctions.FechaMayusculasMinusculas(lista.FechaInicial)
                lista.FechaFinalTxt = GlobalFunctions.DateToWebApp(lista.FechaFinal)
                lista.FechaFinalTxt2 = GlobalFunctions.FechaMayusculasMinusculas(lista.FechaFinal)

                lista.Ok = True
            End If

            Return lista
        End Function

        ''' <summary>
        ''' Deletes a list by the id in the body, first locally and then in the second database.
        ''' Product and branch rows are deleted before the header row. The Sync stamp and the log
        ''' entry are saved together at the end.
        ''' </summary>
        <Route("listaPuntos/eliminar/{UUID}/{token}")>
        <HttpPost>
        Public Function eliminar(<FromBody> ByVal lista As ListaPuntosSaveModel, <FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim resource = "listaPuntos/eliminar/" &
                                      UUID & "/" & token
            Dim userIP As String = HttpContext.Current.Request.UserHostAddress

            Dim vToken = GlobalFunctions.ValidateToken(token, True, userIP)
            If vToken.Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized,
                                                             GlobalFunctions.CreateError(
                                                                        HttpStatusCode.Unauthorized,
                                                                       resource,
                                                                       "El token es inválido")
                                                       )
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed,
                                                         GlobalFunctions.CreateError(
                                                                    HttpStatusCode.MethodNotAllowed,
                                                                       resource,
                                                                       "El modelo envíado al WebAPI es inválido")
                                                       )
            End If

            ' These DELETEs run directly as SQL, not through change tracking, so each one takes
            ' effect as soon as it executes.
            Dim sentence As String = "DELETE FROM ListaPuntosProducto WHERE IdListaPuntos = @IdListaPuntos"
            Dim parameters = New List(Of SqlParameter)
            parameters.Add(New SqlParameter("@IdListaPuntos", lista.IdListaPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sentence, parameters.ToArray)

            sentence = "DELETE FROM ListaPuntosSucursal WHERE IdListaPuntos = @IdListaPuntos"
            parameters = New List(Of SqlParameter)
            parameters.Add(New SqlParameter("@IdListaPuntos", lista.IdListaPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sentence, parameters.ToArray)

            sentence = "DELETE FROM ListaPuntos WHERE IdListaPuntos = @IdListaPuntos"
            parameters = New List(Of SqlParameter)
            parameters.Add(New SqlParameter("@IdListaPuntos", lista.IdListaPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sentence, parameters.ToArray)

            Using newEntity As New AlraTecPoSEntities("AlraTecWebCnx")
                newEntity.Database.CommandTimeout = 300
                ' The table names come only from this fixed array, while the id is passed as a
                ' parameter. Child tables are listed before ListaPuntos, matching the local order.
                For Each tabla In {"ListaPuntosProducto", "ListaPuntosSucursal", "ListaPuntos"}
                    newEntity.Database.ExecuteSqlCommand("DELETE FROM " & tabla & " WHERE IdListaPuntos = @IdListaPuntos", New SqlParameter("@IdListaPuntos", lista.IdListaPuntos))
                Next
            End Using

            ' Single throws unless exactly one "ListasPuntos" row exists, and in that case no log
            ' entry is written. The edit time is saved together with the log below.
            Dim sync = (From a In _dbEntities.Sync Where a.IdSync = "ListasPuntos").Single
            sync.FechaEdicion = GlobalFunctions.MexicoTime(Now())
            sync.UsuarioEdicion = "admin"

            'Log
            Dim logItem As New Log
            logItem.Equipo = UUID
            logItem.IP = GlobalFunctions.ValidateToken(token).IP
            logItem.Fecha = GlobalFunctions.MexicoTime(Now)
            logItem.Usuario = GlobalFunctions.ValidateToken(token).Usuario
            logItem.TipoItem1 = "Lista de Puntos"
            ' The id and the name come from the request body, because the list row no longer
            ' exists at this point.
            logItem.Item1 = lista.IdListaPuntos
            logItem.TipoItem2 = "Lista de Puntos"
            logItem.Item2 = lista.Nombre
            logItem.Detalle = "SE ELIMINO LA LISTA DE PUNTOS"
            _dbEntities.Log.Add(logItem)
            _dbEntities.SaveChanges()

            ' True is returned even when no row had the given id, since nothing here checks the
            ' number of rows deleted.
            Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)
        End Function

    End Class

End Namespace
