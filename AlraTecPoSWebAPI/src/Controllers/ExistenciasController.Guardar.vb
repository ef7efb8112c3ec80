' Works out kit stock from the stock of its components, reads the latest maximum, medium and
' minimum limits per product for a branch, and saves one product's limits through a POST endpoint.
' The guardar endpoint checks the token and model, then calls saveProductos, which sets the
' branch's existing SucursalProducto rows for the product to 'I', deletes today's row and inserts
' a new active row dated today. After that it stamps the "Sucursales" Sync row and adds a Log
' entry. All database work goes through _dbEntities.
Imports System.Data.Entity.Core.Objects
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Helpers
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits ApiController

        ''' <summary>
        ''' Changes the list it receives in place and returns that same list. For each kit, each
        ''' day's count is the smallest number of whole kits any component can supply. For example,
        ''' a kit needing 2 of A and 1 of B, with 7 A and 2 B, gives A→3 and B→2, so the kit gets 2.
        ''' </summary>
        Private Function getExistenciasKit(idSucursal As String, allProductos As List(Of ProductoExistenciaModel))

            For Each pr In allProductos

                If pr.Kit = True Then
                    ' Nothing means no component has been counted yet for that day. The first
                    ' component sets the value and later components can only lower it.
                    Dim cantExist As Nullable(Of Integer) = Nothing
                    Dim cantExistDia2 As Nullable(Of Integer) = Nothing
                    Dim cantExistDia3 As Nullable(Of Integer) = Nothing
                    Dim cantExistDia4 As Nullable(Of Integer) = Nothing
                    Dim cantExistDia5 As Nullable(Of Integer) = Nothing

                    ' If a kit has no ProductoKit rows, its counts stay Nothing and are written
                    ' back as 0.
                    Dim kits = _dbEntities.ProductoKit.Where(Function(a) a.IdProductoCompra = pr.IdProducto).ToList()
                    For Each k In kits
                        ' Components are looked up only in allProductos, not in the database, so a
                        ' component missing from the list sets the kit to zero. SingleOrDefault
                        ' throws if the list holds the same IdProducto twice.
                        Dim comps = allProductos.Where(Function(e) e.IdProducto = k.IdProductoIncluido)
                        Dim pComp = comps.Select(Function(p) p).SingleOrDefault()

                        ' Exit For leaves the remaining components unvisited, so only the
                        ' components before this one get the kit code appended.
                        If pComp Is Nothing Then
                            cantExist = 0
                            cantExistDia2 = 0
                            cantExistDia3 = 0
                            cantExistDia4 = 0
                            cantExistDia5 = 0
                            Exit For
                        End If

                        If cantExist Is Nothing Then
                            ' Only whole kits count: with 7 units and 2 per kit, 3.5 becomes 3;
                            ' with 5 units, 2.5 becomes 2.
                            cantExist = kitsCompletos(pComp.CantidadExistenciasDia1, k.Cantidad)
                        ElseIf kitsCompletos(pComp.CantidadExistenciasDia1, k.Cantidad) < cantExist Then
                            cantExist = kitsCompletos(pComp.CantidadExistenciasDia1, k.Cantidad)
                        End If

                        ' Each day is tracked on its own, so the day-2 minimum can come from a
                        ' different component than the day-1 minimum.
                        If cantExistDia2 Is Nothing Then
                            cantExistDia2 = kitsCompletos(pComp.CantidadExistenciasDia2, k.Cantidad)
                        ElseIf kitsCompletos(pComp.CantidadExistenciasDia2, k.Cantidad) < cantExistDia2 Then
                            cantExistDia2 = kitsCompletos(pComp.CantidadExistenciasDia2, k.Cantidad)
                        End If

                        If cantExistDia3 Is Nothing Then
                            cantExistDia3 = kitsCompletos(pComp.CantidadExistenciasDia3, k.Cantidad)
                        ElseIf kitsCompletos(pComp.CantidadExistenciasDia3, k.Cantidad) < cantExistDia3 Then
                            cantExistDia3 = kitsCompletos(pComp.CantidadExistenciasDia3, k.Cantidad)
                        End If

                        If cantExistDia4 Is Nothing Then
                            cantExistDia4 = kitsCompletos(pComp.CantidadExistenciasDia4, k.Cantidad)
                        ElseIf kitsCompletos(pComp.CantidadExistenciasDia4, k.Cantidad) < cantExistDia4 Then
                            cantExistDia4 = kitsCompletos(pComp.CantidadExistenciasDia4, k.Cantidad)
                        End If

                        If cantExistDia5 Is Nothing Then
                            cantExistDia5 = kitsCompletos(pComp.CantidadExistenciasDia5, k.Cantidad)
                        ElseIf kitsCompletos(pComp.CantidadExistenciasDia5, k.Cantidad) < cantExistDia5 Then
                            cantExistDia5 = kitsCompletos(pComp.CantidadExistenciasDia5, k.Cantidad)
                        End If

                        'codigo del Kit
                        pComp.CodigoProductoKit &= "-" & pr.CodigoProducto
                    Next
                    ' CantidadExistencias always equals the day-1 result.
                    pr.CantidadExistencias = cantExist.GetValueOrDefault()
                    pr.CantidadExistenciasDia1 = cantExist.GetValueOrDefault()
                    pr.CantidadExistenciasDia2 = cantExistDia2.GetValueOrDefault()
                    pr.CantidadExistenciasDia3 = cantExistDia3.GetValueOrDefault()
                    pr.CantidadExistenciasDia4 = cantExistDia4.GetValueOrDefault()
                    pr.CantidadExistenciasDia5 = cantExistDia5.GetValueOrDefault()
                End If


            Next

            Return allProductos

        End Function

        ''' <summary>
        ''' Math.Floor rounds down, so negative stock stays negative: -1 units with 2 per kit gives
        ''' -1, not 0. Convert.ToDecimal turns Nothing into 0, and a cantidad of 0 makes the decimal
        ''' division throw.
        ''' </summary>
        Private Function kitsCompletos(existencias As Object, cantidad As Object) As Integer
            Return Convert.ToInt32(Math.Floor(Convert.ToDecimal(existencias) / Convert.ToDecimal(cantidad)))
        End Function

        Private Function getMaxMinDia(idSucursal As String, idProducto As Integer, fecha As Date) As List(Of ProductoExistenciaModel)
            ' Midnight of the day after fecha, so the "< @Fecha" test includes every row dated on
            ' fecha itself. For example, a fecha of 15:30 on one day becomes 00:00 of the next
            ' day.
            Dim partFecha As New DateTime(fecha.AddDays(1).Year, fecha.AddDays(1).Month, fecha.AddDays(1).Day)
            ' The inner query finds, for each product of the branch, its latest date up to and
            ' including fecha, and builds a branch|product|yyyymmdd key from it. The outer query
            ' returns the rows matching those keys, so every row on that latest date comes back.
            ' When idProducto is 0 or less, the product filter is left out and all of the branch's
            ' products are read.
            Dim sqlString As String = "SELECT convert(varchar, p2.IdSucursal) + '|' + convert(varchar, p2.IdProducto) + '|' + convert(varchar, p2.fecha, 112), 
									p2.IdProducto, p2.CodigoProducto, 
									p2.Maximo as CantidadMax, p2.Medio as CantidadMed, p2.Minimo as CantidadMin
								FROM SucursalProducto p2
								WHERE p2.IdSucursal + '|' + convert(varchar, p2.IdProducto) + '|' + convert(varchar, p2.fecha, 112)
									IN (
										SELECT p.IdSucursal + '|' + convert(varchar, p.IdProducto) + '|' + convert(varchar, MAX(p.fecha), 112) as Fecha
										FROM SucursalProducto p
										WHERE p.Fecha < @Fecha
											AND p.IdSucursal = @IdSucursal " & IIf(idProducto > 0, " AND p.IdProducto = " & idProducto, "") &
                            " 
										GROUP BY p.IdSucursal, p.IdProducto
										)"

            Dim listSqlParam As New List(Of SqlParameter)
            listSqlParam.Add(New SqlParameter("@Fecha", partFecha))
            listSqlParam.Add(New SqlParameter("@IdSucursal", idSucursal))

            ' Rows map to ProductoExistenciaModel by column alias, which is why Maximo, Medio and
            ' Minimo are renamed to CantidadMax, CantidadMed and CantidadMin.
            Dim result = _dbEntities.Database.SqlQuery(Of ProductoExistenciaModel)(sqlString, listSqlParam.ToArray()).ToList()
            For Each item As ProductoExistenciaModel In result
                ' Fecha is set to the requested date, not to the date of the row that was actually
                ' found.
                item.Fecha = fecha
            Next
            Return result
        End Function

        <HttpPost>
        <Route("existencias/guardar/{UUID}/{token}")>
        Function guardar(<FromBody()> producto As ProductoExistenciaModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            ' Used only as the context text in the error responses below.
            Dim controllerName As String = "sucursal/guardar/" & UUID & "/" & token
            Dim strIP As String = HttpContext.Current.Request.UserHostAddress

            ' Only this call passes True and the client IP. The later ValidateToken calls pass
            ' False and "" and only read Usuario or IP from the result.
            If Not GlobalFunctions.ValidateToken(token, True, strIP).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, controllerName, "El token es inválido"))
            End If

            ' An invalid model is answered with 405 MethodNotAllowed.
            If Me.ModelState.IsValid = False Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, controllerName, "El modelo envíado al WebAPI es inválido"))
            End If

            ' ExecuteSqlCommand runs the limit changes right away, before either SaveChanges call
            ' below, so they are already written if a later step throws.
            saveProductos(producto, token)

            ' Single throws unless exactly one Sync row has IdSync "Sucursales".
            Dim updateSync As Sync = (From a In _dbEntities.Sync Where a.IdSync = "Sucursales").Single()
            updateSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            updateSync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            ' Throws if producto.IdSucursal matches no branch, and the limits have already been
            ' saved by this point.
            Dim sucursal As Sucursal = (From s In _dbEntities.Sucursal Where s.IdSucursal = producto.IdSucursal).Single()

            ' The log records the device UUID, the token's IP and user, and the branch and product
            ' as readable "id - name" pairs.
            Dim Log As New Log
            Log.Equipo = UUID
            Log.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            Log.Fecha = GlobalFunctions.MexicoTime(Now)
            Log.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Log.TipoItem1 = "Sucursal"
            Log.Item1 = sucursal.IdSucursal & " - " & sucursal.Nombre
            Log.TipoItem2 = "Producto"
            Log.Item2 = producto.IdProducto & " - " & producto.ProductoTxt
            Log.Detalle = "SE GUARDO LA CONFIGURACION DEL PRODUCTO (LIMITES)"
            _dbEntities.Log.Add(Log)
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(HttpStatusCode.OK, "OK")
        End Function

        Private Sub saveProductos(item As ProductoExistenciaModel, token As String)

            ' Runs three steps in order: set every date's row for this branch and product to 'I',
            ' delete today's row, then insert a new row for today with status 'A'. Afterwards the
            ' new row is the only active row for that branch and product.
            Dim sqlString As String = "UPDATE sucursalProducto 
								SET IdStatus = 'I'
								WHERE IdSucursal = @IdSucursal 
									AND IdProducto = " & item.IdProducto
            _dbEntities.Database.ExecuteSqlCommand(sqlString, New SqlParameter("@IdSucursal", If(item.IdSucursal, "")))

            ' se elimina la info para no sobrecargar la tabla y la info es historica por lo que si se borra y se tiene que volver a sincronizar se carga con el nuevo precio
            Dim sqlString2 As String = "DELETE FROM sucursalProducto 
									WHERE IdSucursal = @IdSucursal 
										AND IdProducto = " & item.IdProducto & "
										AND fecha = '" & Now.ToString("yyyy-MM-dd") & "'"

            Dim sqlString3 As String = "INSERT INTO [SucursalProducto]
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

            ' The delete runs before the insert, so saving twice on the same day replaces that
            ' day's row instead of adding a second one. The delete's date comes from server Now,
            ' the same source as the @Fecha parameter.
            _dbEntities.Database.ExecuteSqlCommand(sqlString2, New SqlParameter("@IdSucursal", If(item.IdSucursal, "")))

            Dim listSqlParam As New List(Of SqlParameter)
            ' The date has no time part, so it matches the delete's yyyy-MM-dd test and
            ' getMaxMinDia's date key. FechaCreacion, by contrast, uses MexicoTime.
            listSqlParam.Add(New SqlParameter("@Fecha", GlobalFunctions.DBNullIfNothing(New Date(Now.Year, Now.Month, Now.Day))))
            listSqlParam.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(item.IdProducto)))
            listSqlParam.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(item.CodigoProducto)))
            listSqlParam.Add(New SqlParameter("@IdSucursal", GlobalFunctions.DBNullIfNothing(item.IdSucursal)))
            listSqlParam.Add(New SqlParameter("@IdStatus", GlobalFunctions.DBNullIfNothing("A")))
            listSqlParam.Add(New SqlParameter("@Maximo", GlobalFunctions.DBNullIfNothing(item.CantidadMax)))
            listSqlParam.Add(New SqlParameter("@Medio", GlobalFunctions.DBNullIfNothing(item.CantidadMed)))
            listSqlParam.Add(New SqlParameter("@Minimo", GlobalFunctions.DBNullIfNothing(item.CantidadMin)))
            listSqlParam.Add(New SqlParameter("@FechaCreacion", GlobalFunctions.DBNullIfNothing(GlobalFunctions.MexicoTime(Now))))
            listSqlParam.Add(New SqlParameter("@UsuarioCreacion", GlobalFunctions.DBNullIfNothing(GlobalFunctions.ValidateToken(token, False, "").Usuario)))
            _dbEntities.Database.ExecuteSqlCommand(sqlString3, listSqlParam.ToArray())

        End Sub
    End Class
End Namespace
