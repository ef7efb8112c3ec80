Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class TraspasoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Undoes the branch reception of one transfer so that it can be received again. The first
        ''' true flag, checked in the order TraspasoPT, TraspasoPTSinPedido, TraspasoCV,
        ''' TraspasoSuc, picks the tables. Each branch resets the received quantities, zeroes the
        ''' related movements, sets the header status back to 'ENV' and writes one Log row, all
        ''' inside a single transaction. If no flag is set, nothing is written, but the current
        ''' transfer is still returned with Ok = True.
        ''' </summary>
        <HttpPost()>
        <Route("traspaso/cancelar/{UUID}/{token}")>
        Public Function cancelar(<FromBody()> traspaso As TraspasoSaveModel, <FromUri> ByVal UUID As String, <FromUri()> token As String) As Net.Http.HttpResponseMessage
            Dim Url As String = "traspaso/cancelar/" & UUID & "/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            ' The call with True and the request IP decides access. The later calls with False and
            ' an empty IP are used only to read Usuario or IP from the result.
            If Not GlobalFunctions.ValidateToken(token, True, IP).Valido Then 'Obtengo el usuario del token valido, si es que lo es 
                Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, CreateError(Net.HttpStatusCode.Unauthorized, Url, "El token es inválido"))
            ElseIf Not ModelState.IsValid Then
                ' An invalid body is answered with 405 MethodNotAllowed, not 400, so clients must
                ' treat that status as a model error.
                Return Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, CreateError(Net.HttpStatusCode.MethodNotAllowed, Url, "El modelo envíado al WebAPI es inválido"))
            End If
            'Continuo si el token es valido
            Dim usuario As String = GlobalFunctions.ValidateToken(token, False, "").Usuario

            ' Left unassigned here. It is filled once, after whichever branch ran, at the end of
            ' the method.
            Dim res As TraspasoModel

            ' If a caller sets several flags, only the first one in this chain is applied. The
            ' others are ignored.
            If traspaso.TraspasoPT Then
                ' The raw SQL commands and SaveChanges share this transaction. If any step throws,
                ' the Using block disposes it without Commit, so the earlier UPDATEs are rolled
                ' back together with the Log row.
                Using tran = _dbEntities.Database.BeginTransaction()

                'Actualizo la cantidadRecibida a cero para que se pueda hacer de nuevo la recepcion
                Dim sqlUpdate As String = "UPDATE tag 
									  SET CantidadRecibidaEnSucursal = 0, RecepcionEnSucursal = 0 
									  WHERE IdPedido = @p0 
										AND CantidadRecibidaEnSucursal > 0 
										AND recepcionEnSucursal = 1"
                ' Only lines already received (quantity above zero and flag 1) are reset, and @p0
                ' binds positionally to IdPedido. Lines never received keep their values, so
                ' running the cancel twice changes nothing the second time.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdPedido)

                'Actualizo en los movimientos a la cantidad recibida original que se traspaso por primera vez
                sqlUpdate = "UPDATE sucursalMovimiento 
												SET cantidad = 0, sync = null
												WHERE IdPedido = @p0"
                ' Unlike the previous statement, this one has no received-state filter. Every
                ' movement of the order gets cantidad 0 and a null sync, whatever it held before.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdPedido)

                sqlUpdate = "UPDATE Pedido 
										   SET IdStatus = 'ENV', sync = null
										   WHERE IdPedido = @p0"
                ' 'ENV' is the status that getAllStatus lists as "Pendiente", so the order shows
                ' as pending again. Clearing sync here follows the same pattern as the movements.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdPedido)

                'Guardo el evento
                Dim evento As New Log
                evento.Equipo = UUID
                ' The logged IP comes from the token result, not from the IP variable read from
                ' the current request.
                evento.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                evento.Fecha = GlobalFunctions.MexicoTime(Now)
                evento.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                evento.TipoItem1 = "Pedido"
                evento.Item1 = traspaso.IdPedido
                evento.TipoItem2 = "Sucursal"
                evento.Item2 = traspaso.SucursalTxt
                evento.TipoItem3 = "Fecha"
                ' Item3 stores FechaTxt2 exactly as the client sent it, with no parsing or check.
                evento.Item3 = traspaso.FechaTxt2
                evento.Detalle = "SE CANCELO LA RECEPCION DE UN TRASPASO/PEDIDO"
                _dbEntities.Log.Add(evento)

                ' By this point the raw UPDATEs have already run. SaveChanges only inserts the Log
                ' row, and Commit then makes both permanent together.
                _dbEntities.SaveChanges()
                tran.Commit()
                End Using

            ElseIf traspaso.TraspasoPTSinPedido Then
                ' Same reset sequence for a finished-product transfer without an order, keyed by
                ' IdTraspasoPT on the product, movement and header tables.
                Using tran = _dbEntities.Database.BeginTransaction()

                'Actualizo la cantidadRecibida a cero para que se pueda hacer de nuevo la recepcion
                Dim sqlUpdate As String = "UPDATE TraspasoPTProducto 
												SET CantidadRecibida = 0, RecepcionEnSucursal = 0 
												WHERE IdTraspasoPT = @p0 
													AND CantidadRecibida > 0 
													AND recepcionEnSucursal = 1"
                ' As in the order branch, only received lines are touched. For example, a line
                ' with CantidadRecibida 5 and flag 1 goes to 0 and 0, while a line with 0 stays as
                ' it is.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdTraspasoPT)
                'Actualizo en los movimientos a la cantidad recibida original que se traspaso por primera vez
                sqlUpdate = "UPDATE sucursalMovimiento 
												SET cantidad = 0, sync = null
												WHERE IdTraspasoPT = @p0"
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdTraspasoPT)

                sqlUpdate = "UPDATE TraspasoPT 
										   SET IdStatus = 'ENV', sync = null 
										   WHERE IdTraspasoPT = @p0"
                ' The header goes back to 'ENV' with sync cleared, which matches the order branch.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdTraspasoPT)

                'Guardo el evento
                Dim evento As New Log
                evento.Equipo = UUID
                evento.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                evento.Fecha = GlobalFunctions.MexicoTime(Now)
                evento.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                evento.TipoItem1 = "TraspasoPT"
                evento.Item1 = traspaso.IdTraspasoPT
                evento.TipoItem2 = "Sucursal"
                evento.Item2 = traspaso.SucursalTxt
                evento.TipoItem3 = "Fecha"
                evento.Item3 = traspaso.FechaTxt2
                evento.Detalle = "SE CANCELO LA RECEPCION DE UN TRASPASO DE PT SIN PEDIDO"
                _dbEntities.Log.Add(evento)

                _dbEntities.SaveChanges()
                tran.Commit()
                End Using

            ElseIf traspaso.TraspasoCV Then
                ' Same reset sequence for a purchase-sale transfer, keyed by IdTraspasoCV.
                Using tran = _dbEntities.Database.BeginTransaction()

                'Actualizo la cantidadRecibida a cero para que se pueda hacer de nuevo la recepcion
                Dim sqlUpdate As String = "UPDATE TraspasoCVProducto 
												SET CantidadRecibida = 0, RecepcionEnSucursal = 0 
												WHERE IdTraspasoCV = @p0 
													AND CantidadRecibida > 0 
													AND recepcionEnSucursal = 1"
                ' The column is CantidadRecibida here, while the order branch resets
                ' CantidadRecibidaEnSucursal on the tag table.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdTraspasoCV)
                'Actualizo en los movimientos a la cantidad recibida original que se traspaso por primera vez
                sqlUpdate = "UPDATE sucursalMovimiento 
												SET cantidad = 0, sync = null
												WHERE IdTraspasoCV = @p0"
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdTraspasoCV)

                sqlUpdate = "UPDATE TraspasoCV 
										   SET IdStatus = 'ENV', sync = null 
										   WHERE IdTraspasoCV = @p0"
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, traspaso.IdTraspasoCV)


                'Guardo el evento
                Dim evento As New Log
                evento.Equipo = UUID
                evento.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                evento.Fecha = GlobalFunctions.MexicoTime(Now)
                evento.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                evento.TipoItem1 = "TraspasoCV"
                evento.Item1 = traspaso.IdTraspasoCV
                evento.TipoItem2 = "Sucursal"
                evento.Item2 = traspaso.SucursalTxt
                evento.TipoItem3 = "Fecha"
                evento.Item3 = traspaso.FechaTxt2
                evento.Detalle = "SE CANCELO LA RECEPCION DE UN TRASPASO DE COMPRA VENTA"
                _dbEntities.Log.Add(evento)

                _dbEntities.SaveChanges()
                tran.Commit()
                End Using

            ElseIf traspaso.TraspasoSuc Then
                ' Same reset sequence for a transfer between branches, keyed by
                ' IdTraspasoSucursal.
                Using tran = _dbEntities.Database.BeginTransaction()

                'Actualizo la cantidadRecibida a cero para que se pueda hacer de nuevo la recepcion
                Dim sqlUpdate As String = "UPDATE TraspasoSucursalProducto 
												SET CantidadRecibida = 0, RecepcionEnSucursal = 0 
												WHERE IdTraspasoSucursal = @p0 
													AND CantidadRecibida > 0 
													AND recepcionEnSucursal = 1"
                ' A Nothing id is sent as an empty string, so the parameter is never null. The
                ' WHERE then matches only rows whose id is literally empty, and normally none.
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, If(traspaso.IdTraspasoSucursal, ""))
                'Actualizo en los movimientos a la cantidad recibida original que se traspaso por primera vez
                sqlUpdate = "UPDATE sucursalMovimiento 
												SET cantidad = 0, sync = null
												WHERE IdTraspasoSucursal = @p0"
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, If(traspaso.IdTraspasoSucursal, ""))

                sqlUpdate = "UPDATE TraspasoSucursal 
										   SET IdStatus = 'ENV', sync = null 
										   WHERE IdTraspasoSucursal = @p0"
                _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, If(traspaso.IdTraspasoSucursal, ""))

                'Guardo el evento
                Dim evento As New Log
                evento.Equipo = UUID
                evento.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                evento.Fecha = GlobalFunctions.MexicoTime(Now)
                evento.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                evento.TipoItem1 = "TraspasoSuc"
                evento.Item1 = traspaso.IdTraspasoSucursal
                ' This branch logs the origin and destination branch names instead of a single
                ' branch and a date. Readers of the log must look at TipoItem2 and TipoItem3 to
                ' know what Item2 and Item3 hold.
                evento.TipoItem2 = "Sucursal Origen"
                evento.Item2 = traspaso.SucursalOrigenTxt
                evento.TipoItem3 = "Sucursal Destino"
                evento.Item3 = traspaso.SucursalDestinoTxt
                evento.Detalle = "SE CANCELO LA RECEPCION DE UN TRASPASO ENTRE SUCURSALES"
                _dbEntities.Log.Add(evento)

                _dbEntities.SaveChanges()
                tran.Commit()
                End Using

            End If

            ' Reloaded after the commit, so the response reflects the reset quantities and status.
            ' It also runs when no flag matched, and then returns the unchanged transfer.
            res = getTraspaso(traspaso)
            res.Ok = True
            res.Msg = ""

            Return Request.CreateResponse(Net.HttpStatusCode.OK, res)
        End Function

        ''' <summary>
        ''' Deletes a transfer between branches outright. Only TraspasoSuc is handled; any other
        ''' kind returns OK with False and nothing changed, so callers must check the Boolean, not
        ''' the HTTP status.
        ''' </summary>
        <HttpPost()>
        <Route("traspaso/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody()> traspaso As TraspasoSaveModel, <FromUri> ByVal UUID As String, <FromUri()> token As String) As Net.Http.HttpResponseMessage
            Dim Url As String = "traspaso/eliminar/" & UUID & "/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, IP).Valido Then 'Obtengo el usuario del token valido, si es que lo es 
                Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, CreateError(Net.HttpStatusCode.Unauthorized, Url, "El token es inválido"))
            ElseIf Not ModelState.IsValid Then
                Return Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, CreateError(Net.HttpStatusCode.MethodNotAllowed, Url, "El modelo envíado al WebAPI es inválido"))
            End If
            'Continuo si el token es valido
            Dim usuario As String = GlobalFunctions.ValidateToken(token, False, "").Usuario

            If traspaso.TraspasoSuc Then
                Using tran = _dbEntities.Database.BeginTransaction()

                'Actualizo el movimiento
                Dim sqlDELETE As String = "DELETE FROM sucursalMovimiento 
												WHERE IdTraspasoSucursal = @p0"
                ' Rows that carry the transfer id are removed, movements first, then products,
                ' then the traspasoSucursal header. Unlike cancelar, nothing is kept, so the
                ' transfer cannot be received or cancelled afterwards.
                _dbEntities.Database.ExecuteSqlCommand(sqlDELETE, If(traspaso.IdTraspasoSucursal, ""))
                sqlDELETE = "DELETE FROM traspasoSucursalProducto 
										 WHERE IdTraspasoSucursal = @p0"
                _dbEntities.Database.ExecuteSqlCommand(sqlDELETE, If(traspaso.IdTraspasoSucursal, ""))

                sqlDELETE = "DELETE FROM traspasoSucursal 
											 WHERE IdTraspasoSucursal = @p0"
                ' If the id is unknown, all three DELETEs affect zero rows. A Log entry is still
                ' written and True is returned.
                _dbEntities.Database.ExecuteSqlCommand(sqlDELETE, If(traspaso.IdTraspasoSucursal, ""))

                'Guardo el evento
                Dim evento As New Log
                evento.Equipo = UUID
                evento.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                evento.Fecha = GlobalFunctions.MexicoTime(Now)
                evento.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                evento.TipoItem1 = "TraspasoSuc"
                evento.Item1 = traspaso.IdTraspasoSucursal
                evento.TipoItem2 = "Sucursal Origen"
                ' Here the raw branch ids are logged, while the cancel methods log the branch name
                ' text. The same TipoItem labels therefore carry different kinds of value.
                evento.Item2 = traspaso.IdSucursalOrigen
                evento.TipoItem3 = "Sucursal Destino"
                evento.Item3 = traspaso.IdSucursalDestino
                evento.Detalle = "SE ELIMINO UN TRASPASO ENTRE SUCURSALES"
                _dbEntities.Log.Add(evento)

                _dbEntities.SaveChanges()
                tran.Commit()
                End Using

                ' Success returns True rather than the transfer model, since the rows it would be
                ' built from no longer exist.
                Return Request.CreateResponse(Net.HttpStatusCode.OK, True)
            Else
                Return Request.CreateResponse(Net.HttpStatusCode.OK, False)
            End If
        End Function

        ''' <summary>
        ''' Returns a fixed status catalog with no database access. "all" is a filter choice, not a
        ''' stored status, and 'ENV' appears to the user as "Pendiente".
        ''' </summary>
        <HttpGet()>
        <Route("traspaso/getAllStatus/{token}")>
        Public Function getAllStatus(<FromUri> ByVal token As String) As Net.Http.HttpResponseMessage
            Dim Url As String = "traspaso/getAllStatus/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, IP).Valido Then 'Obtengo el usuario del token valido, si es que lo es 
                Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, CreateError(Net.HttpStatusCode.Unauthorized, Url, "El token es inválido"))
            End If

            'Continuo si el token es valido
            Dim res As New List(Of CatalogoModel)

            ' The list order, "all" first, is the order the client receives.
            Dim cat As New CatalogoModel
            cat.Id = "all"
            cat.Texto = "Todos"
            res.Add(cat)

            cat = New CatalogoModel
            cat.Id = "REC"
            cat.Texto = "Recibido"
            res.Add(cat)

            cat = New CatalogoModel
            cat.Id = "EN_REC"
            cat.Texto = "En Recepción"
            res.Add(cat)

            cat = New CatalogoModel
            cat.Id = "ENV"
            cat.Texto = "Pendiente"
            res.Add(cat)

            Return Request.CreateResponse(Net.HttpStatusCode.OK, res)
        End Function

        ''' <summary>
        ''' Cancels a transfer between branches for good. The steps mirror the TraspasoSuc branch of
        ''' cancelar, but the header ends as 'CAN' instead of 'ENV'. The TraspasoSuc flag is not
        ''' checked, so only IdTraspasoSucursal matters.
        ''' </summary>
        <HttpPost()>
        <Route("traspaso/cancelarTraspasoSuc/{UUID}/{token}")>
        Public Function cancelarTraspasoSuc(<FromBody()> traspaso As TraspasoSaveModel, <FromUri> ByVal UUID As String, <FromUri()> token As String) As Net.Http.HttpResponseMessage
            Dim Url As String = "traspaso/cancelarTraspasoSuc/" & UUID & "/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, IP).Valido Then 'Obtengo el usuario del token valido, si es que lo es 
                Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, CreateError(Net.HttpStatusCode.Unauthorized, Url, "El token es inválido"))
            ElseIf Not ModelState.IsValid Then
                Return Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, CreateError(Net.HttpStatusCode.MethodNotAllowed, Url, "El modelo envíado al WebAPI es inválido"))
            End If
            'Continuo si el token es valido
            Dim usuario As String = GlobalFunctions.ValidateToken(token, False, "").Usuario
            ' One transaction covers the three UPDATEs and the Log insert, so a failure in any
            ' step leaves the transfer as it was.
            Using tran = _dbEntities.Database.BeginTransaction()

            'Actualizo la cantidadRecibida a cero para que se pueda hacer de nuevo la recepcion
            Dim sqlUpdate As String = "UPDATE TraspasoSucursalProducto 
											SET CantidadRecibida = 0, RecepcionEnSucursal = 0 
											WHERE IdTraspasoSucursal = @p0 
												AND CantidadRecibida > 0 
												AND recepcionEnSucursal = 1"
            _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, If(traspaso.IdTraspasoSucursal, ""))

            'Actualizo en los movimientos a la cantidad recibida original que se traspaso por primera vez
            sqlUpdate = "UPDATE sucursalMovimiento 
											SET cantidad = 0, sync = null
											WHERE IdTraspasoSucursal = @p0"
            _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, If(traspaso.IdTraspasoSucursal, ""))


            sqlUpdate = "UPDATE TraspasoSucursal 
										   SET IdStatus = 'CAN', sync = null 
										   WHERE IdTraspasoSucursal = @p0"
            ' 'CAN' is the only difference from the reception cancel in cancelar. That method sets
            ' 'ENV', so the transfer can be received again, while this one leaves it cancelled.
            _dbEntities.Database.ExecuteSqlCommand(sqlUpdate, If(traspaso.IdTraspasoSucursal, ""))

            'Guardo el evento
            Dim evento As New Log
            evento.Equipo = UUID
            evento.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            evento.Fecha = GlobalFunctions.MexicoTime(Now)
            evento.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            evento.TipoItem1 = "TraspasoSuc"
            evento.Item1 = traspaso.IdTraspasoSucursal
            evento.TipoItem2 = "Sucursal Origen"
            evento.Item2 = traspaso.SucursalOrigenTxt
            evento.TipoItem3 = "Sucursal Destino"
            evento.Item3 = traspaso.SucursalDestinoTxt
            evento.Detalle = "SE CANCELO UN TRASPASO ENTRE SUCURSALES"
            _dbEntities.Log.Add(evento)

            _dbEntities.SaveChanges()
            tran.Commit()
            End Using

            ' Read after the commit so the caller sees the 'CAN' status and the zeroed quantities.
            Dim res As TraspasoModel = getTraspaso(traspaso)
            res.Ok = True
            res.Msg = ""

            Return Request.CreateResponse(Net.HttpStatusCode.OK, res)
        End Function

        ''' <summary>
        ''' Lists the Log events whose Item1 equals the given id, oldest first. Item1 is matched
        ''' without checking TipoItem1, so events of any transfer kind that share the same id text
        ''' appear together.
        ''' </summary>
        <HttpGet()>
        <Route("traspaso/getAllEventos/{idTraspaso}/{token}")>
        Public Function getAllEventos(<FromUri> ByVal idTraspaso As String, <FromUri()> ByVal token As String) As Net.Http.HttpResponseMessage
            Dim Url As String = "traspaso/getAllEventos/" & idTraspaso & "/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, IP).Valido Then 'Obtengo el usuario del token valido, si es que lo es 
                Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, CreateError(Net.HttpStatusCode.Unauthorized, Url, "El token es inválido"))
            End If
            'Continuo si el token es valido
            Dim res As List(Of LogModel) = (From l In _dbEntities.Log Where l.Item1 = idTraspaso Order By l.Fecha
                                            Select New LogModel With {.Fecha = l.Fecha, .Detalle = l.Detalle, .UsuarioTxt = l.Usuario}).ToList
            'Salvar la descripcion del usuario, desde la tabla de usuario
            For Each eq In res
                ' Fecha is kept as is, and FechaTxt2 adds a formatted copy for display.
                eq.FechaTxt2 = GlobalFunctions.FechaHoraSegundosMayusculasMinusculas(eq.Fecha)

                ' One query runs per event. SingleOrDefault throws if two Usuario rows share
                ' Usuario1. An unknown user leaves UsuarioTxt as the bare login, while a match
                ' turns "u1" into "u1 - " followed by that user's Nombre.
                Dim user As String = (From u In _dbEntities.Usuario Where u.Usuario1 = eq.UsuarioTxt Select u.Nombre).SingleOrDefault
                If user IsNot Nothing Then
                    eq.UsuarioTxt += " - " & user
                End If
            Next

            Return Request.CreateResponse(Net.HttpStatusCode.OK, res)
        End Function

    End Class
End Namespace
