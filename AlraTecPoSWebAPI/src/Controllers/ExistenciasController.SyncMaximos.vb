' Copies each warehouse's maximum stock level from the SAP B1 table OITW into the POS
' SucursalProducto table, and builds the rows of a product's movement history for a branch.
' syncMaximos checks the token and reads all SAP maximums once. It then rebuilds the rows of each
' active PLS branch inside that branch's own transaction, and finally stamps the Sync and Log
' tables. The private Add* helpers each return ProductoMovimientoModel rows of one kind: initial
' stock, counts, entries, exits or cancellations. The entry, exit and cancellation helpers share
' one idOrdenesCV list whose OK flags record which SAP documents are already matched, so the order
' they are called in decides which movement gets a document.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns 401 for a rejected token, 405 when ModelState is invalid, and 200 "OK" once
        ''' every branch has been processed. UUID is only written to the log as the device. An
        ''' exception in a later step propagates after earlier branches have already been committed.
        ''' </summary>
        <Route("existencias/syncMaximos/{UUID}/{token}")>
        <HttpPost>
        Public Function syncMaximos(<FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage
            ' Path reported inside the error bodies below, built from the same UUID and token as
            ' the request.
            Dim sURL As String = "sucursal/syncMaximos/" & UUID & "/" & token
            Dim IP As String = HttpContext.Current.Request.UserHostAddress

            Dim rspValidation As TokenModel

            ' Only this call passes the caller's address with True. The later ValidateToken calls
            ' pass False and an empty address, and only read Usuario or IP from the result.
            rspValidation = GlobalFunctions.ValidateToken(token, True, IP)
            If Not (rspValidation.Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, sURL, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, sURL, "El modelo envíado al WebAPI es inválido"))
            End If

            'traer los máximos de sap
            Dim strQuery As String = "SELECT ItemCode as CodigoProducto, 
									WhsCode as IdAlmacen, 
									ISNULL(cast(MaxStock as int), 0) as CantidadMax
								 FROM OITW
								 WHERE WhsCode NOT IN ('201', '203', '204', '205', '300', '301', '302')
								 ORDER BY WhsCode, ItemCode"

            ' All SAP maximums are loaded before the loop, so SAP is queried once. The query drops
            ' the listed warehouses for every branch, and ISNULL turns a missing MaxStock into 0.
            Dim allMaxsSAP As List(Of ProductoExistenciaConfigModel)
            Using dbSAP As New AlraTecPoSEntities("AlraTecSAPCnx")
            allMaxsSAP = dbSAP.Database.SqlQuery(Of ProductoExistenciaConfigModel)(strQuery).ToList
            End Using

            ' trae todos los productos
            Dim allPOS = (_dbEntities.Producto.Select(Function(p) New With {p.IdProducto, p.CodigoProducto})).ToList

            ' carga todas las sucursales
            Dim sucursales As List(Of Sucursal) = (From s In _dbEntities.Sucursal Where s.IdStatus = "A" And s.IdTipoSucursal = "PLS" Select s).ToList

            ' Only branches with status "A" and type "PLS" are processed. A branch's IdSucursal is
            ' matched against the SAP WhsCode, so SAP rows for warehouses without such a branch
            ' are ignored.
            For Each cfg As Sucursal In sucursales
              ' If anything throws before Commit, leaving the Using block rolls back this branch's
              ' deactivation, deletion and inserts. Branches committed in earlier iterations stay
              ' changed.
              Using tx = _dbEntities.Database.BeginTransaction()

                Dim strQuery2 As String = "UPDATE sucursalProducto 
										SET IdStatus = 'I'
										WHERE IdSucursal = @IdSucursal"
                ' Every existing row of the branch is marked inactive first, so after the sync
                ' only the rows inserted in this run are active.
                _dbEntities.Database.ExecuteSqlCommand(strQuery2, New System.Data.SqlClient.SqlParameter("@IdSucursal", cfg.IdSucursal))

                Dim strQuery3 As String = "DELETE FROM sucursalProducto 
										WHERE IdSucursal = @IdSucursal
										AND fecha = @Fecha"
                ' Rows already dated today are removed, so a second run on the same day replaces
                ' them instead of duplicating them. Rows from older days stay as inactive history.
                ' The day comes from the server clock as a yyyy-MM-dd string.
                _dbEntities.Database.ExecuteSqlCommand(strQuery3, New System.Data.SqlClient.SqlParameter("@IdSucursal", cfg.IdSucursal), New System.Data.SqlClient.SqlParameter("@Fecha", Now.ToString("yyyy-MM-dd")))

                ' recorre todas las configuraciones de máximos de SAP
                For Each cfgP As ProductoExistenciaConfigModel In allMaxsSAP.Where(Function(e) e.IdAlmacen = cfg.IdSucursal).OrderBy(Function(a) a.CodigoProducto).Select(Function(a) a).ToList

                    ' busca el producto en POS
                    Dim existeProducto As Integer? = allPOS.Where(Function(p) p.CodigoProducto = cfgP.CodigoProducto).Select(Function(p) p.IdProducto).SingleOrDefault

                    ' When no POS product has the SAP code, SingleOrDefault yields the default
                    ' value, which fails this test, so the SAP row is skipped. Two POS products
                    ' with the same code make SingleOrDefault throw, which rolls back the branch.
                    If existeProducto > 0 Then

                        ' inserta máximos
                        Dim strQuery4 = "INSERT INTO [SucursalProducto]
                                                   ([Fecha]
                                                    ,[IdProducto]
                                                    ,[CodigoProducto]
                                                    ,[IdSucursal]
                                                    ,[IdStatus]
                                                    ,[Maximo]
                                                    ,[Medio]
                                                    ,[Minimo]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion])
                                             VALUES
                                                   (@Fecha
                                                    ,@IdProducto
                                                    ,@CodigoProducto
                                                    ,@IdSucursal
                                                    ,@IdStatus
                                                    ,@Maximo
                                                    ,@Medio
                                                    ,@Minimo
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion)"

                        Dim listSqlParam As New List(Of System.Data.SqlClient.SqlParameter)
                        ' Fecha is today's server date with no time part, the same day the delete
                        ' above compares against.
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@Fecha", GlobalFunctions.DBNullIfNothing(New DateTime(Now.Year, Now.Month, Now.Day))))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(existeProducto)))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(cfgP.CodigoProducto)))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@IdSucursal", GlobalFunctions.DBNullIfNothing(cfg.IdSucursal)))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@IdStatus", GlobalFunctions.DBNullIfNothing("A")))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@Maximo", GlobalFunctions.DBNullIfNothing(cfgP.CantidadMax)))
                        ' Medio and Minimo are two thirds and one third of the SAP maximum,
                        ' rounded to whole units. For CantidadMax 10 that gives 6.67 → 7 and 3.33
                        ' → 3, and a maximum of 0 gives 0 for both. A third never leaves a
                        ' fraction of exactly .5, so the ToEven rule changes no result.
                        Dim valMedio As Integer = Math.Round(2 * (cfgP.CantidadMax / 3), 0, MidpointRounding.ToEven)
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@Medio", GlobalFunctions.DBNullIfNothing(valMedio)))
                        Dim valMin As Integer = Math.Round(1 * (cfgP.CantidadMax / 3), 0, MidpointRounding.ToEven)
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@Minimo", GlobalFunctions.DBNullIfNothing(valMin)))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@FechaCreacion", GlobalFunctions.DBNullIfNothing(GlobalFunctions.MexicoTime(Now))))
                        listSqlParam.Add(New System.Data.SqlClient.SqlParameter("@UsuarioCreacion", GlobalFunctions.DBNullIfNothing(GlobalFunctions.ValidateToken(token, False, "").Usuario)))

                        _dbEntities.Database.ExecuteSqlCommand(strQuery4, listSqlParam.ToArray)

                    End If

                Next

                ' The branch's edit stamp is saved inside the same transaction, so it changes only
                ' when that branch's rows commit.
                cfg.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                cfg.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                _dbEntities.SaveChanges()
                tx.Commit()
              End Using
            Next

            ' guarda el registro
            Dim regSync As Sync = (From a In _dbEntities.Sync Where a.IdSync = "Sucursales" Select a).Single
            ' The query above uses Single, so it needs exactly one Sync row with IdSync
            ' "Sucursales". With none or several it throws, and by then every branch has already
            ' been committed.
            regSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            regSync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            '---- Log ---------------------------------------------
            Dim newAccess As New Log
            ' The log records the device from the route, and the IP and user returned by
            ' ValidateToken.
            newAccess.Equipo = UUID
            newAccess.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            newAccess.Fecha = GlobalFunctions.MexicoTime(Now)
            newAccess.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            newAccess.Detalle = "SE SINCRONIZARON MAXIMOS DE PRODUCTO POR SUCURSAL DESDE SAP B1"
            _dbEntities.Log.Add(newAccess)
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(HttpStatusCode.OK, "OK")

        End Function

        ''' <summary>
        ''' Builds the opening "INI" row at fechaInicial. Its stock is the first row
        ''' getExistenciasDia returns for the day before fechaInicial, or 0 when that list is empty.
        ''' Its SAP text shows the Existencias of the first allExistSAP entry.
        ''' </summary>
        Private Function AddExistenciasIniciales(ByVal idSucursal As String, ByVal idProducto As Integer, ByVal codigoProducto As String, ByVal fechaInicial As Date, ByVal allExistSAP As List(Of ExistenciasSAPModel)) As ProductoMovimientoModel

            Dim movim As New ProductoMovimientoModel
            movim.IdTipoMovimiento = "INI"
            movim.MovimientoTxt = "EXISTENCIA INICIAL"
            movim.Fecha = fechaInicial
            movim.FechaTxt = GlobalFunctions.FechaHoraSegundosMayusculasMinusculas(fechaInicial)

            ' busca existencia f inicial
            Dim fechaExist As Date = fechaInicial.AddDays(-1)
            Dim existsP As List(Of ProductoExistenciaModel) = getExistenciasDia(idSucursal, idProducto, codigoProducto, fechaExist)
            If existsP.Count = 0 Then
                movim.CantidadExistencias = 0
            Else
                movim.CantidadExistencias = existsP(0).CantidadExistencias
            End If

            ' Any exception while reading the first SAP entry, such as an index error on an empty
            ' list, is caught here. The row then shows "-" with SAPOk "NOT OK" instead of the
            ' exception propagating.
            Try
                movim.SAPTxt = "Existencia Inicial:<br/>" & allExistSAP(0).Existencias
                movim.SAPOk = "OK"
            Catch ex As Exception
                movim.SAPTxt = "-"
                movim.SAPOk = "NOT OK"
            End Try

            Return movim
        End Function

        ''' <summary>
        ''' One "I" movement per completed count (IdStatus "TER") of the branch between both dates.
        ''' Its stock is the product's counted quantity (0 when it was not counted); the running
        ''' balance of getAllMovimientos restarts from it.
        ''' </summary>
        Private Function AddInventarios(ByVal idSucursal As String, ByVal idProducto As Integer, ByVal codigoProducto As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date) As List(Of ProductoMovimientoModel)
            ' The upper bound is the day after fechaFinal and is compared with a strict less-than.
            ' For a fechaFinal with no time part, this includes counts made at any hour of that
            ' final day.
            Dim fechaLimite As Date = fechaFinal.AddDays(1)
            ' If(..., False) turns a comparison against a null FechaInventario into False. Counts
            ' with no date are therefore excluded, and the .Value read below cannot fail.
            Dim inventarios = (From i In _dbEntities.SucursalInventario
                               Where If(i.IdSucursal = idSucursal AndAlso i.IdStatus = "TER" AndAlso
                                        i.FechaInventario >= fechaInicial AndAlso i.FechaInventario < fechaLimite, False)
                               Order By i.FechaInventario
                               Select i.IdSucursalInventario, i.FechaInventario).ToList()

            Dim movimientos As New List(Of ProductoMovimientoModel)
            For Each inventario In inventarios
                Dim idInventario As Integer = inventario.IdSucursalInventario
                Dim movim As New ProductoMovimientoModel
                movim.IdTipoMovimiento = "I"
                movim.MovimientoTxt = "INVENTARIO"
                movim.Fecha = inventario.FechaInventario.Value
                movim.FechaTxt = GlobalFunctions.FechaHoraSegundosMayusculasMinusculas(movim.Fecha)
                ' The sum runs in memory after ToList, so several rows of the same product in one
                ' count are added together.
                movim.CantidadExistencias = (From p In _dbEntities.SucursalInventarioProducto
                                             Where p.IdSucursalInventario = idInventario AndAlso p.CodigoProducto = codigoProducto
                                             Select p.CantidadInventario).ToList().Sum()
                movim.SAPTxt = "-"
                movim.SAPOk = "-"
                movimientos.Add(movim)
            Next

            Return movimientos
        End Function

        ''' <summary>
        ''' The three wrappers differ only in the type code they pass on. AddMovimientos filters by
        ''' codigoProducto, so idProducto is not forwarded.
        ''' </summary>
        Private Function AddEntradas(ByVal idSucursal As String, ByVal idProducto As Integer, ByVal codigoProducto As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date, ByVal idOrdenesCV As List(Of ExistenciasSAPModel)) As List(Of ProductoMovimientoModel)
            Return AddMovimientos("E", idSucursal, codigoProducto, fechaInicial, fechaFinal, idOrdenesCV)
        End Function

        Private Function AddSalidas(ByVal idSucursal As String, ByVal idProducto As Integer, ByVal codigoProducto As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date, ByVal idOrdenesCV As List(Of ExistenciasSAPModel)) As List(Of ProductoMovimientoModel)
            Return AddMovimientos("S", idSucursal, codigoProducto, fechaInicial, fechaFinal, idOrdenesCV)
        End Function

        Private Function AddCancelaciones(ByVal idSucursal As String, ByVal idProducto As Integer, ByVal codigoProducto As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date, ByVal idOrdenesCV As List(Of ExistenciasSAPModel)) As List(Of ProductoMovimientoModel)
            Return AddMovimientos("C", idSucursal, codigoProducto, fechaInicial, fechaFinal, idOrdenesCV)
        End Function

        ''' <summary>
        ''' The product's SucursalMovimiento rows of one type between both dates: entries ("E") and
        ''' cancellations ("C") go to CantidadEntrada, exits ("S", stored negative) to
        ''' CantidadSalida. Each takes the first SAP document of idOrdenesCV not yet taken with its
        ''' date and quantity, and marks it OK so the later calls skip it.
        ''' </summary>
        Private Function AddMovimientos(ByVal idTipoMovimiento As String, ByVal idSucursal As String, ByVal codigoProducto As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date, ByVal idOrdenesCV As List(Of ExistenciasSAPModel)) As List(Of ProductoMovimientoModel)
            ' Same next-day upper bound as AddInventarios, applied here to FechaCreacion.
            Dim fechaLimite As Date = fechaFinal.AddDays(1)
            Dim lstMovimientos = (From m In _dbEntities.SucursalMovimiento
                                  Where m.IdSucursal = idSucursal AndAlso m.CodigoProducto = codigoProducto AndAlso
                                        m.IdTipoMovimiento = idTipoMovimiento AndAlso
                                        m.FechaCreacion >= fechaInicial AndAlso m.FechaCreacion < fechaLimite
                                  Order By m.FechaCreacion
                                  Select m.FechaCreacion, m.IdTipoProceso, m.Cantidad,
                                         MovimientoTxt = m.TipoMovimiento.Nombre & " - " & m.TipoProceso.Nombre).ToList()

            Dim movimientos As New List(Of ProductoMovimientoModel)
            For Each m In lstMovimientos
                Dim movim As New ProductoMovimientoModel
                movim.IdTipoMovimiento = idTipoMovimiento
                movim.IdTipoProceso = m.IdTipoProceso
                ' A null joined text falls back to an empty string before upper-casing.
                movim.MovimientoTxt = If(m.MovimientoTxt, "").ToUpper()
                movim.Fecha = m.FechaCreacion
                movim.FechaTxt = GlobalFunctions.FechaHoraSegundosMayusculasMinusculas(m.FechaCreacion)
                If idTipoMovimiento = "S" Then
                    movim.CantidadSalida = m.Cantidad
                Else
                    movim.CantidadEntrada = m.Cantidad
                End If

                Dim cantidad As Integer = m.Cantidad
                Dim fecha As Date = m.FechaCreacion.Date
                ' Dates are compared by calendar day only, and the quantity is compared against
                ' the document's net InQty minus OutQty. For example, an exit stored as -5 matches
                ' a document with InQty 0 and OutQty 5 on the same day. When several documents
                ' fit, the order of idOrdenesCV decides which one is taken.
                Dim docSAP = idOrdenesCV.FirstOrDefault(Function(d) Not d.OK AndAlso d.DocDate.Date = fecha AndAlso d.InQty - d.OutQty = cantidad)
                If docSAP Is Nothing Then
                    movim.SAPTxt = "-"
                    movim.SAPOk = "NOT OK"
                Else
                    docSAP.OK = True
                    movim.SAPTxt = docSAP.DocType & " " & docSAP.DocId & "<br/>" & docSAP.Comments
                    movim.SAPOk = "OK"
                End If
                movimientos.Add(movim)
            Next

            Return movimientos
        End Function

    End Class

End Namespace
