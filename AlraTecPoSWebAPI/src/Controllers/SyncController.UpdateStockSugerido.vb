Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.SqlClient

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

#Region "StockSugerido"

        ''' <summary>
        ''' Receives a branch's suggested-stock data as three lists: headers, per-product rows and
        ''' per-product dated rows. Each row is upserted into the central tables by the id it
        ''' carries, and the sync is then recorded in LogSync and Log. An exception inside the Try
        ''' comes back as status 202 with the LogError text, so a caller can only tell success by
        ''' the body being "OK".
        ''' </summary>
        <HttpPost>
        <HttpOptions>
        <Route("sync/updateStockSugerido/{idSucursal}/{token}")>
        Public Function updateStockSugerido(<FromBody()> allItems As AllStockSugeridoSyncModel, <FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            ' A null body skips token validation entirely and returns 202 with the text "allItems
            ' is Nothing".
            If allItems Is Nothing = False Then
                Dim endpoint As String = "sync/updateStockSugerido/" & idSucursal & "/" & token

                Dim currentIPAddress As String = HttpContext.Current.Request.UserHostAddress

                Dim tmpToken As TokenModel

                ' The token is checked before any database work. An invalid token returns 401 with
                ' an error built from the endpoint string, and that string contains the token
                ' itself.
                tmpToken = GlobalFunctions.ValidateToken(token, True, currentIPAddress)

                If tmpToken.Valido = False Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, endpoint, "El token es inválido"))
                End If

                Dim rst As String = "OK"
                ' This lookup sits outside the Try. Single throws when idSucursal matches no
                ' branch or more than one, and that exception leaves the method instead of
                ' becoming a LogError response. The branch is loaded up front because the Log
                ' entry at the end needs its Nombre.
                Dim sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single

                Try
                    ' Each header gets its own short-lived context and SaveChanges. Rows saved
                    ' before a failure stay committed, and the rows after it are not written.
                    ' Headers run first, so the product rows below, which carry IdStockSugerido,
                    ' find their parents from the same payload already stored.
                    For Each sug In allItems.AllStockSugerido
                        Using _dbStockSugerido As New AlraTecPoSEntities
                        ' SingleOrDefault returns Nothing for an unknown id, which leads to the
                        ' insert path. It throws if the id matches more than one stored row.
                        Dim exist = _dbStockSugerido.StockSugerido.Where(Function(p) p.IdStockSugerido = sug.IdStockSugerido).Select(Function(p) p).SingleOrDefault

                        If exist Is Nothing Then
                            exist = New StockSugerido
                            exist.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(sug.FechaCreacionTxt)
                            exist.UsuarioCreacion = sug.UsuarioCreacion
                            _dbStockSugerido.StockSugerido.Add(exist)
                        End If

                        ' The key comes from the payload, so central rows keep the branch's own
                        ' ids. The creation date and user are assigned again below, so an existing
                        ' row also takes the incoming creation values.
                        exist.IdStockSugerido = sug.IdStockSugerido
                        exist.IdSucursal = sug.IdSucursal
                        exist.Fecha = GlobalFunctions.DateTimeFromWebApp(sug.FechaTxt)
                        exist.DiasAEvaluar = sug.DiasAEvaluar
                        exist.PorcentajeEnRojoParaSugerirCambio = sug.PorcentajeEnRojoParaSugerirCambio
                        exist.PorcentajeEnVerdeParaSugerirCambio = sug.PorcentajeEnVerdeParaSugerirCambio
                        exist.CantidadProductosAjuste = sug.CantidadProductosAjuste
                        exist.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(sug.FechaCreacionTxt)
                        exist.UsuarioCreacion = sug.UsuarioCreacion
                        exist.FechaEdicion = GlobalFunctions.DateTimeFromWebApp(sug.FechaEdicionTxt)
                        exist.UsuarioEdicion = sug.UsuarioEdicion
                        ' Sync and FechaSync mark the row as received here. FechaSync uses the
                        ' server's local Now, not MexicoTime.
                        exist.Sync = True
                        exist.FechaSync = Now

                        _dbStockSugerido.SaveChanges()
                        End Using
                    Next

                    ' Same one-context-per-row upsert, keyed by IdStockSugeridoProducto. These
                    ' rows carry no creation or edit audit fields.
                    For Each sug In allItems.AllStockSugeridoProducto
                        Using _dbStockSugeridoProducto As New AlraTecPoSEntities
                        Dim exist = _dbStockSugeridoProducto.StockSugeridoProducto.Where(Function(p) p.IdStockSugeridoProducto = sug.IdStockSugeridoProducto).Select(Function(p) p).SingleOrDefault

                        If exist Is Nothing Then
                            exist = New StockSugeridoProducto
                            _dbStockSugeridoProducto.StockSugeridoProducto.Add(exist)
                        End If

                        exist.IdStockSugeridoProducto = sug.IdStockSugeridoProducto
                        exist.IdStockSugerido = sug.IdStockSugerido
                        exist.IdProducto = sug.IdProducto
                        exist.CodigoProducto = sug.CodigoProducto
                        exist.NivelRojo = sug.NivelRojo
                        exist.NivelAmarillo = sug.NivelAmarillo
                        exist.NivelVerde = sug.NivelVerde
                        exist.PorcentajeRojo = sug.PorcentajeRojo
                        exist.PorcentajeAmarillo = sug.PorcentajeAmarillo
                        exist.PorcentajeVerde = sug.PorcentajeVerde
                        exist.PorcentajeAzul = sug.PorcentajeAzul
                        exist.CantidadRojo = sug.CantidadRojo
                        exist.CantidadAmarillo = sug.CantidadAmarillo
                        exist.CantidadVerde = sug.CantidadVerde
                        exist.CantidadAzul = sug.CantidadAzul
                        exist.Sugerencia = sug.Sugerencia
                        exist.SugerenciaNivelVerde = sug.SugerenciaNivelVerde
                        exist.SugerenciaAjuste = sug.SugerenciaAjuste
                        exist.SugerenciaError = sug.SugerenciaError

                        _dbStockSugeridoProducto.SaveChanges()
                        End Using
                    Next

                    ' Dated rows are handled last, after the headers and product rows that they
                    ' reference by IdStockSugerido and IdStockSugeridoProducto.
                    For Each sug In allItems.AllStockSugeridoProductoFecha
                        Using _dbStockSugeridoProductoFecha As New AlraTecPoSEntities
                        Dim exist = _dbStockSugeridoProductoFecha.StockSugeridoProductoFecha.Where(Function(p) p.IdStockSugeridoProductoFecha = sug.IdStockSugeridoProductoFecha).Select(Function(p) p).SingleOrDefault

                        If exist Is Nothing Then
                            exist = New StockSugeridoProductoFecha
                            _dbStockSugeridoProductoFecha.StockSugeridoProductoFecha.Add(exist)
                        End If

                        exist.IdStockSugeridoProductoFecha = sug.IdStockSugeridoProductoFecha
                        exist.IdStockSugeridoProducto = sug.IdStockSugeridoProducto
                        exist.IdStockSugerido = sug.IdStockSugerido
                        exist.IdProducto = sug.IdProducto
                        exist.CodigoProducto = sug.CodigoProducto
                        exist.Fecha = GlobalFunctions.DateTimeFromWebApp(sug.FechaTxt)
                        exist.Existencia = sug.Existencia
                        exist.Rojo = sug.Rojo
                        exist.Amarillo = sug.Amarillo
                        exist.Verde = sug.Verde
                        exist.Azul = sug.Azul

                        _dbStockSugeridoProductoFecha.SaveChanges()
                        End Using
                    Next

                    ' LogSync holds one marker per branch and Item, created on the first sync.
                    ' FirstOrDefault takes the first match if duplicates exist. Its Fecha records
                    ' when this branch last sent suggested stock.
                    Dim _LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "SendStockSugerido").Select(Function(l) l).FirstOrDefault

                    If _LogSync Is Nothing Then
                        _LogSync = New LogSync
                        _dbEntities.LogSync.Add(_LogSync)
                    End If

                    _LogSync.IdSucursal = idSucursal
                    _LogSync.Fecha = GlobalFunctions.MexicoTime(Now)
                    _LogSync.Item = "SendStockSugerido"

                    _dbEntities.SaveChanges()

                    Dim _Log As New Log
                    ' ValidateToken is called twice more, with False and an empty address, to read
                    ' the token's IP and user. Equipo gets the IP stored with the token, while IP
                    ' gets the address of the current request.
                    _Log.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                    _Log.IP = HttpContext.Current.Request.UserHostAddress
                    _Log.Fecha = GlobalFunctions.MexicoTime(Now)
                    _Log.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    _Log.TipoItem1 = "Sync"
                    _Log.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                    _Log.Detalle = "SYNC: StockSugerido"
                    _dbEntities.Log.Add(_Log)
                    _dbEntities.SaveChanges()

                    ' Reached only after all three lists and both log writes have been saved.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, rst)
                Catch ex As Exception
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try
            Else
                Return Request.CreateResponse(HttpStatusCode.Accepted, "allItems is Nothing")
            End If
        End Function

#End Region

    End Class
End Namespace
