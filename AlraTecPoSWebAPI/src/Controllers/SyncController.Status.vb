' Serves sync downloads of reference catalogs: Status, Almacen and Concesion records changed since
' a cutoff, plus the full Sucursal list. All four endpoints are GETs that pass the token segment
' and the caller's host address to GlobalFunctions.ValidateToken before any query runs. When
' validation fails they return 401 with a body built by GlobalFunctions.CreateError. The three
' dated endpoints turn fechaTxt into a cutoff and keep only rows whose FechaCreacion or
' FechaEdicion is at or after it. Each endpoint projects the rows from the controller's
' _dbEntities context into a sync model list.
Imports AlraTec.PoS.ClassLibrary
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http
Imports System.Web
Imports SKIA.FuncionesComunes.Funciones
Imports AlraTec.PoS.WebAPI.modelosExt
Imports AlraTec.PoS.WebAPI.modelosExt.syncExt
Imports AlraTec.PoS.WebAPI.customExtensions
Imports System.Web.Http.Results
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

#Region "Syncs"

#Region "Sync Función"

#Region "Status"
        ''' <summary>
        ''' Both the cutoff text and the token are path segments, so a client asks for changes since
        ''' its last sync by putting both into the URL.
        ''' </summary>
        <Route("sync/getAllStatus/{fechaTxt}/{token}")>
        <HttpGet()>
        Public Function getAllStatus(<FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            ' The request path is rebuilt only so the 401 error body can report which endpoint
            ' rejected the call.
            Dim url As String = "sync/getAllStatus/" & fechaTxt & "/" & token
            Dim ipHost As String = HttpContext.Current.Request.UserHostAddress
            ' Validation must pass before the database is touched; the True flag and the caller's
            ' address go to ValidateToken with the token.
            If Not GlobalFunctions.ValidateToken(token, True, ipHost).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            Else
                ' The date text must convert: .Value is read directly, so text that yields no
                ' value raises an exception instead of producing a response here.
                Dim fecha As Date = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
                ' A row qualifies if either timestamp is at or after the cutoff. For example, a
                ' row created ten days before the cutoff but edited two days after it is sent
                ' again, while one untouched since before the cutoff is skipped. ToList runs the
                ' query here, so the response holds materialized models, not a live query.
                Dim status As List(Of StatusSyncModel) = (From c In _dbEntities.Status
                                                          Where c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha
                                                          Select New StatusSyncModel With {
                                                          .IdStatus = c.IdStatus,
                                                          .Nombre = c.Nombre,
                                                          .Entidad = c.Entidad,
                                                          .Orden = c.Orden,
                                                          .Orden2 = c.Orden2,
                                                          .ChartColor = c.ChartColor,
                                                          .ChartTexto = c.ChartTexto,
                                                          .FechaCreacion = c.FechaCreacion,
                                                          .UsuarioCreacion = c.UsuarioCreacion,
                                                          .UsuarioEdicion = c.UsuarioEdicion,
                                                          .FechaEdicion = c.FechaEdicion}).ToList()

                ' When nothing changed since the cutoff the list is empty but still returned with
                ' 200, which lets a client tell "no changes" apart from a rejected token.
                Return Request.CreateResponse(Of List(Of StatusSyncModel))(HttpStatusCode.OK, status)
            End If
        End Function
#End Region

#Region "Almacen"
        ''' <summary>
        ''' Same flow as getAllStatus: token check, cutoff conversion, then the creation-or-edit
        ''' filter.
        ''' </summary>
        <Route("sync/getAllAlmacenes/{fechaTxt}/{token}")>
        <HttpGet()>
        Public Function getAllAlmacenes(<FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            Dim url As String = "sync/getAllAlmacenes/" & fechaTxt & "/" & token
            Dim ipHost As String = HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, ipHost).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            Else
                Dim fecha As Date = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
                ' The four Facturacion flags are copied unchanged alongside the identity, ordering
                ' and audit columns; IdTipoAlmacen goes out as a raw key, so resolving it is left
                ' to the client.
                Dim almacenes As List(Of AlmacenSyncModel) = (From c In _dbEntities.Almacen
                                                              Where c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha
                                                              Select New AlmacenSyncModel With {
                                                              .IdAlmacen = c.IdAlmacen,
                                                              .Nombre = c.Nombre,
                                                              .NombreCorto = c.NombreCorto,
                                                              .IdTipoAlmacen = c.IdTipoAlmacen,
                                                              .Orden = c.Orden,
                                                              .FacturacionEmpresarial = c.FacturacionEmpresarial,
                                                              .FacturacionUber = c.FacturacionUber,
                                                              .FacturacionDidi = c.FacturacionDidi,
                                                              .FacturacionRappi = c.FacturacionRappi,
                                                              .FechaCreacion = c.FechaCreacion,
                                                              .UsuarioCreacion = c.UsuarioCreacion,
                                                              .FechaEdicion = c.FechaEdicion,
                                                              .UsuarioEdicion = c.UsuarioEdicion}).ToList()

                Return Request.CreateResponse(Of List(Of AlmacenSyncModel))(HttpStatusCode.OK, almacenes)
            End If
        End Function
#End Region

#Region "Concesion"
        ''' <summary>
        ''' Same token and cutoff handling as the other dated routes, applied to Concesion.
        ''' </summary>
        <Route("sync/getAllConcesiones/{fechaTxt}/{token}")>
        <HttpGet()>
        Public Function getAllConcesiones(<FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            Dim url As String = "sync/getAllConcesiones/" & fechaTxt & "/" & token
            Dim ipHost As String = HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, ipHost).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            Else
                Dim fecha As Date = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
                ' Each record carries the fiscal and address columns and IdListaPrecio one-to-one.
                ' IdPais, IdEstado, IdMunicipio and IdColonia are raw keys, so the client must
                ' resolve them against its own copies.
                Dim Concesiones As List(Of ConcesionSyncModel) = (From c In _dbEntities.Concesion
                                                                  Where c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha
                                                                  Select New ConcesionSyncModel With {
                                                              .IdConcesion = c.IdConcesion,
                                                              .Nombre = c.Nombre,
                                                              .Orden = c.Orden,
                                                              .FechaCreacion = c.FechaCreacion,
                                                              .UsuarioCreacion = c.UsuarioCreacion,
                                                              .FechaEdicion = c.FechaEdicion,
                                                              .UsuarioEdicion = c.UsuarioEdicion,
                                                             .RazonSocial = c.RazonSocial,
                                                             .RFC = c.RFC,
                                                             .IdPais = c.IdPais,
                                                             .IdEstado = c.IdEstado,
                                                             .IdMunicipio = c.IdMunicipio,
                                                             .Direccion = c.Direccion,
                                                             .NumeroExterior = c.NumeroExterior,
                                                             .NumeroInterior = c.NumeroInterior,
                                                             .IdColonia = c.IdColonia,
                                                             .CodigoPostal = c.CodigoPostal,
                                                             .Email = c.Email,
                                                             .Email2 = c.Email2,
                                                             .IdListaPrecio = c.IdListaPrecio}).ToList()

                ' An empty list comes back with 200 when no Concesion row was created or edited
                ' since the cutoff.
                Return Request.CreateResponse(Of List(Of ConcesionSyncModel))(HttpStatusCode.OK, Concesiones)
            End If
        End Function
#End Region


#Region "Sucursal"
        ''' <summary>
        ''' Unlike the other routes this one has no date segment. The route name also differs from
        ''' the method name; clients call sync/getAllSucursales/{token}.
        ''' </summary>
        <Route("sync/getAllSucursales/{token}")>
        <HttpGet()>
        Public Function getAllSucursalesParaMenu(<FromUri()> ByVal token As String) As HttpResponseMessage
            Dim url As String = "sync/getAllSucursales/" & token
            Dim ipHost As String = HttpContext.Current.Request.UserHostAddress
            ' The token check is the same as in the dated endpoints, but no date text is read
            ' afterwards.
            If Not GlobalFunctions.ValidateToken(token, True, ipHost).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            Else
                ' Every Sucursal row is returned on each call. ConcesionTxt is read through the
                ' Concesion navigation property, which Entity Framework translates into a join
                ' inside this single query rather than one lookup per branch.
                Dim sucursales As List(Of SucursalSyncModel) = (From s In _dbEntities.Sucursal
                            Select New SucursalSyncModel With {
                        .IdSucursal = s.IdSucursal,
                        .Nombre = s.Nombre,
                        .IdConcesion = s.IdConcesion,
                        .ConcesionTxt = s.Concesion.Nombre
                            }).ToList()


                ' The full list is sent with 200 even when it is empty, so a client replacing its
                ' branch menu from this response receives the complete current set each time.
                Return Request.CreateResponse(Of List(Of SucursalSyncModel))(HttpStatusCode.OK, sucursales)
            End If
        End Function
#End Region
#End Region
#End Region

    End Class
End Namespace
