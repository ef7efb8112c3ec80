Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController


#Region "Venta puntos"

        ''' <summary>
        ''' Upserts point-earning sales keyed by Folio. After each one, it recomputes the owning web
        ''' user's point balance from every stored point sale with that user folio. Then the
        ''' branch's LogSync marker and a Log entry are written.
        ''' </summary>
        <HttpPost>
        <HttpOptions>
        <Route("sync/updateVentaPuntos/{idSucursal}/{token}")>
        Public Function updateVentaPuntos(<FromBody()> allItems As List(Of Models.VentaPuntosSyncModel), <FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            If allItems IsNot Nothing Then
                Dim serviceName As String = "sync/updateVentaPuntos/" & idSucursal & "/" & token
                Dim clientAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
                Dim tokenValidation = GlobalFunctions.ValidateToken(token, True, clientAddress)

                ' An invalid token returns 401 before any data is read.
                If Not tokenValidation.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, serviceName, "El token es inválido"))
                End If


                Dim respuesta As String = "OK"

                Try


                    ' Stored rows for all folios in the payload are loaded in one query. The loop
                    ' then uses that list as an in-memory cache instead of querying per item.
                    Dim idsFolios = allItems.Select(Function(x) x.Folio).Distinct().ToList()

                    Dim allVentaPuntosWithSameFolio = _dbEntities.VentaPuntos.Where(Function(v) idsFolios.Contains(v.Folio)).Select(Function(v) v).ToList()


                    For Each it In allItems
                        ' SingleOrDefault throws if two stored rows share a folio, or if a folio
                        ' added earlier in this loop is also stored.
                        Dim vp = allVentaPuntosWithSameFolio.Where(Function(x) x.Folio = it.Folio).Select(Function(x) x).SingleOrDefault
                        If vp Is Nothing Then
                            vp = New VentaPuntos
                            ' .Value throws when DateTimeFromWebApp yields no date, and the outer
                            ' Catch then reports it. Creation fields are set only on insert, so an
                            ' existing row keeps its original ones.
                            vp.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(it.FechaCreacionTxt).Value
                            vp.UsuarioCreacion = it.UsuarioCreacion

                            _dbEntities.VentaPuntos.Add(vp)
                            ' Adding the new entity to the cache makes a repeated folio later in
                            ' the same payload update this row instead of inserting a second one.
                            allVentaPuntosWithSameFolio.Add(vp)

                        End If



                        vp.Folio = it.Folio
                        With vp
                            .Fecha = GlobalFunctions.DateTimeFromWebApp(it.FechaTxt).Value
                            .Ticket = it.Ticket
                            .IdSucursal = it.IdSucursal
                            .IdProducto = it.IdProducto
                            .CodigoProducto = it.CodigoProducto
                            .Cantidad = it.Cantidad
                            .PrecioPublico = it.PrecioPublico
                            .Subtotal = it.Subtotal
                            .IdUsuarioWeb = it.IdUsuarioWeb
                            .FolioUsuarioWeb = it.FolioUsuarioWeb
                            .PuntosAcumulados = it.PuntosAcumulados
                            .PuntosCanjeados = it.PuntosCanjeados
                            .IdTipoVenta = it.IdTipoVenta
                            .AbonoDirecto = it.AbonoDirecto
                            .Observaciones = it.Observaciones
                            .FechaEdicion = GlobalFunctions.DateTimeFromWebApp(it.FechaEdicionTxt)
                            .UsuarioEdicion = it.UsuarioEdicion
                            .Sync = True
                            ' IdSync keeps the branch's own id, while Folio stays the matching
                            ' key.
                            .IdSync = it.IdVentaPuntos
                            .FechaSync = Now
                        End With
                        ' Saved per row so the sums below, which query the database, already
                        ' include this sale.
                        _dbEntities.SaveChanges()


                        ' The sums cover every stored sale with that user folio, not only this
                        ' payload. The If(..., 0) below turns a null sum into 0. For example,
                        ' stored accrued points of 120 and redeemed points of 50 give
                        ' PuntosTotales 70.
                        Dim acumulados As Integer? = (From s In _dbEntities.VentaPuntos Where s.FolioUsuarioWeb = it.FolioUsuarioWeb).Select(Function(s) s.PuntosAcumulados).DefaultIfEmpty().Sum()
                        Dim canjeados As Integer? = (From s In _dbEntities.VentaPuntos Where s.FolioUsuarioWeb = it.FolioUsuarioWeb).Select(Function(s) s.PuntosCanjeados).DefaultIfEmpty().Sum()

                        ' Single throws when no UsuarioWeb has that folio. The Catch then returns,
                        ' with earlier rows and balances already saved.
                        Dim usuarioWeb = (From s In _dbEntities.UsuarioWeb Where s.Folio = it.FolioUsuarioWeb).Select(Function(s) s).Single
                        usuarioWeb.PuntosTotales = If(acumulados, 0) - If(canjeados, 0)
                        usuarioWeb.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                        _dbEntities.SaveChanges()

                    Next


                    ' One LogSync marker per branch for "SendVentaPuntos", created on the first
                    ' sync. FirstOrDefault updates the first if there are duplicates.
                    Dim logSync As LogSync = (From l In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "SendVentaPuntos").Select(Function(l) l).FirstOrDefault
                    If logSync Is Nothing Then
                        logSync = New LogSync
                        _dbEntities.LogSync.Add(logSync)
                    End If
                    logSync.IdSucursal = idSucursal
                    logSync.Fecha = GlobalFunctions.MexicoTime(Now)
                    logSync.Item = "SendVentaPuntos"
                    _dbEntities.SaveChanges()


                    ' Loaded inside the Try, so a missing branch is reported through LogError
                    ' after all data is already saved.
                    Dim sucursal = (From s In _dbEntities.Sucursal
                                    Where s.IdSucursal = idSucursal).Select(Function(s) s).Single


                    Dim log As New Log
                    ' Equipo gets the IP held with the token, while IP gets the address of the
                    ' current request.
                    log.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                    log.IP = System.Web.HttpContext.Current.Request.UserHostAddress
                    log.Fecha = GlobalFunctions.MexicoTime(Now)
                    log.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    log.TipoItem1 = "Sync"
                    log.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                    log.Detalle = "SYNC: VENTA PUNTOS"
                    _dbEntities.Log.Add(log)
                    _dbEntities.SaveChanges()


                    Return Request.CreateResponse(HttpStatusCode.Accepted, respuesta)

                Catch ex As Exception
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try

            Else
                ' A null body returns 202 with "-" without checking the token.
                Return Request.CreateResponse(HttpStatusCode.Accepted, "-")
            End If
        End Function

#End Region


    End Class
End Namespace
