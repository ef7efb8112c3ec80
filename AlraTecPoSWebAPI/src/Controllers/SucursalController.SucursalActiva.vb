Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SucursalController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Saves the product's branch catalogue in a fixed order. Every existing row for the
        ''' product is set to status "I". Any row dated today is deleted. Then one active row dated
        ''' today is added for each active branch, and finally the "Sucursales" Sync row is stamped.
        ''' </summary>
        Public Sub saveProductoEnSucursales(idProducto As Integer, codigoProducto As String, token As String)
            ' poner todos los productos
            Dim queryString As String = "UPDATE sucursalProducto 
                                SET IdStatus = 'I' 
                                WHERE idProducto = " & idProducto
            ' ExecuteSqlCommand runs at once in the database. It does not go through the context's
            ' change tracking, so it is not part of the SaveChanges calls below.
            _dbEntities.Database.ExecuteSqlCommand(queryString)
            ' borrar algun posible
            queryString = "DELETE FROM sucursalProducto 
                                    WHERE idProducto = " & idProducto & "
                                        AND fecha = '" & Now.ToString("yyyy-MM-dd") & "'"
            ' Deleting today's rows before the inserts means a second call on the same day
            ' replaces those rows instead of duplicating them. Rows from earlier days stay, with
            ' status "I" from the update above.
            _dbEntities.Database.ExecuteSqlCommand(queryString)
            ' pasar por el producto al catalogo de productos de cada sucursal
            Dim listaSucursales As List(Of Sucursal) = (From s In _dbEntities.Sucursal
                              Where s.IdStatus = "A"
                              Order By s.IdSucursal
                              Select s).ToList
            Dim nvoSucursalProducto As SucursalProducto
            For Each suc As Sucursal In listaSucursales
                nvoSucursalProducto = New SucursalProducto
                With nvoSucursalProducto
                    ' Keeps only the date part of Now. This matches the yyyy-MM-dd text that the
                    ' delete above compares against fecha.
                    .Fecha = New DateTime(Now.Year, Now.Month, Now.Day)
                    .IdProducto = idProducto
                    .CodigoProducto = codigoProducto
                    .IdSucursal = suc.IdSucursal
                    .IdStatus = "A"
                    ' Maximo, Medio and Minimo all start at 0 for every branch.
                    .Maximo = 0
                    .Medio = 0
                    .Minimo = 0
                    .FechaCreacion = MexicoTime(Now)
                    ' ValidateToken is called once per active branch inside this loop, and only
                    ' its Usuario is used.
                    .UsuarioCreacion = ValidateToken(token, False, "").Usuario
                    _dbEntities.SucursalProducto.Add(nvoSucursalProducto)
                    ' The branch is an entity tracked by the context, so this stamp is written by
                    ' the SaveChanges that follows.
                    suc.FechaEdicion = MexicoTime(Now)

                End With
            Next
            ' A single SaveChanges writes every new SucursalProducto row and every branch stamp
            ' together.
            _dbEntities.SaveChanges()
            ' Single throws if there is no "Sucursales" row, or more than one. By then the product
            ' rows above are already saved.
            Dim syncSucursales As Sync = (From a In _dbEntities.Sync
                          Where a.IdSync = "Sucursales"
                          Select a).Single
            syncSucursales.FechaEdicion = MexicoTime(Now)
            ' The edit user is the fixed "admin", not the user from the token.
            syncSucursales.UsuarioEdicion = "admin"
            _dbEntities.SaveChanges()

        End Sub

        ''' <summary>
        ''' SingleOrDefault throws if more than one branch has this id. When none matches, the
        ''' result is an empty model with Ok False and a message. Unlike the other listings,
        ''' SucursalTxt starts with IdSucursal, not IdAlmacen.
        ''' </summary>
        Private Function getSucursal(idSucursal As String) As SucursalModel
            Dim resultado As SucursalModel = (From s In _dbEntities.Sucursal
                                              Where s.IdSucursal = idSucursal
                                              Select New SucursalModel With {
                                                  .IdSucursal = s.IdSucursal,
                                                  .SucursalTxt = s.IdSucursal & " - " & s.Nombre,
                                                  .Nombre = s.Nombre,
                                                  .IdConcesion = s.IdConcesion,
                                                  .IdAlmacen = s.IdAlmacen,
                                                  .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre,
                                                  .IdStatus = s.IdStatus,
                                                  .IdTipoSucursal = s.IdTipoSucursal}).SingleOrDefault
            If resultado Is Nothing Then
                resultado = New SucursalModel
                resultado.Ok = False
                resultado.Msg = "No existe sucursal con ese IdSucursal"
            Else
                resultado.Ok = True
            End If

            Return resultado
        End Function

        ''' <summary>
        ''' Errors in this endpoint return 500 with the exception text, not the 202 that the listing
        ''' endpoints use.
        ''' </summary>
        <HttpGet>
        <Route("sucursal/getSucursalActiva/{token}")>
        Function getSucursalActiva(<FromUri()> token As String) As System.Net.Http.HttpResponseMessage
            Try
                Dim url As String = $"sucursal/getSucursalActiva/{token}"
                Dim userIP As String = HttpContext.Current.Request.UserHostAddress
                ' An invalid token gets 401, with an error body built from the route text in url.
                Dim tokenValido As Boolean = ValidateToken(token, True, userIP).Valido
                If Not tokenValido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                         CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
                End If
                ' The join has no Order By, so when SucursalActiva holds several rows, the
                ' database decides which one FirstOrDefault returns. An empty table gives Nothing,
                ' which is sent as a 200 with a null body.
                Dim resultado As SucursalModel = (From sa In _dbEntities.SucursalActiva
                                                  Join s In _dbEntities.Sucursal On sa.IdSucursal Equals s.IdSucursal
                                                  Select New SucursalModel With {
                                                      .IdSucursal = s.IdSucursal,
                                                      .SucursalTxt = s.IdAlmacen & " - " & s.Nombre,
                                                      .Nombre = s.Nombre,
                                                      .IdConcesion = s.IdConcesion,
                                                      .IdAlmacen = s.IdAlmacen,
                                                      .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre,
                                                      .IdStatus = s.IdStatus,
                                                      .IdTipoSucursal = s.IdTipoSucursal,
                                                      .Domicilio = s.Domicilio}).FirstOrDefault
                Return Request.CreateResponse(HttpStatusCode.OK, resultado)
            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Lists a branch's registers with no status filter. There is no try/catch, so query errors
        ''' go to the Web API pipeline.
        ''' </summary>
        <HttpGet>
        <Route("sucursal/getAllSucursalCajas/{idSucursal}/{token}")>
        Function getAllSucursalCajas(<FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            Dim url As String = $"sucursal/getAllSucursalCajas/{idSucursal}/{token}"
            Dim userIP As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenValido As Boolean = ValidateToken(token, True, userIP).Valido
            If Not tokenValido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                     CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            Dim sucursalCajas As New List(Of SucursalCajaModel)
            ' "000" means every branch: registers are sorted by their branch's IdAlmacen and then
            ' by name. Any other id returns only that branch's registers, sorted by name.
            If idSucursal = "000" Then
                sucursalCajas = (From c In _dbEntities.SucursalCaja.OrderBy(Function(a) a.Sucursal.IdAlmacen).ThenBy(Function(b) b.Nombre)
                                 Select New SucursalCajaModel With {
                                     .IdSucursalCaja = c.IdSucursalCaja,
                                     .IdSucursal = c.IdSucursal,
                                     .SucursalTxt = c.Sucursal.Nombre,
                                     .Nombre = c.Nombre,
                                     .IdStatus = c.IdStatus,
                                     .StatusTxt = c.Status.Nombre}).ToList
            Else
                sucursalCajas = (From c In _dbEntities.SucursalCaja
                                 Where c.IdSucursal = idSucursal
                                 Order By c.Nombre
                                 Select New SucursalCajaModel With {
                                     .IdSucursalCaja = c.IdSucursalCaja,
                                     .IdSucursal = c.IdSucursal,
                                     .SucursalTxt = c.Sucursal.Nombre,
                                     .Nombre = c.Nombre,
                                     .IdStatus = c.IdStatus,
                                     .StatusTxt = c.Status.Nombre}).ToList
            End If

            ' An id that matches no register gives 200 with an empty list.
            Return Request.CreateResponse(HttpStatusCode.OK, sucursalCajas)
        End Function

        ''' <summary>
        ''' Unlike the endpoint above, only registers with status "A" are returned. There is no
        ''' "000" case, so "000" matches only registers whose IdSucursal is literally "000".
        ''' </summary>
        <HttpGet>
        <Route("sucursal/getAllSucursalCajas/A/{idSucursal}/{token}")>
        Function getAllSucursalCajasActivas(<FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            Dim url As String = $"sucursal/getAllSucursalCajas/activas/{idSucursal}/{token}"
            Dim userIP As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenValido As Boolean = ValidateToken(token, True, userIP).Valido
            If Not tokenValido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                     CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            Dim sucursalCajas As List(Of SucursalCajaModel) = (From c In _dbEntities.SucursalCaja
                             Where c.IdSucursal = idSucursal And
                             c.IdStatus = "A"
                             Order By c.Nombre
                             Select New SucursalCajaModel With {
                                 .IdSucursalCaja = c.IdSucursalCaja,
                                 .IdSucursal = c.IdSucursal,
                                 .SucursalTxt = c.Sucursal.Nombre,
                                 .Nombre = c.Nombre,
                                 .IdStatus = c.IdStatus,
                                 .StatusTxt = c.Status.Nombre}).ToList
            ' No matching registers gives 200 with an empty list.
            Return Request.CreateResponse(HttpStatusCode.OK, sucursalCajas)
        End Function

    End Class
End Namespace
