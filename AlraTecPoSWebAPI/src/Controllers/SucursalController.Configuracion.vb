' Serves three GET endpoints for one branch: its settings, its order schedule and its per-product
' stock levels. Each endpoint first checks the token against the caller's IP and returns 401 with
' an error body when the check fails. After that it reads the shared _dbEntities context and maps
' the rows into models. Branch-specific rows are fetched once and then matched in memory onto the
' general catalog rows, and the result comes back as 200.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SucursalController
        Inherits ApiController

#Region "Declaraciones"

#End Region

#Region "Methods"

        <HttpGet>
        <Route("sucursal/getAllConfiguraciones/{idSucursal}/{token}")>
        Public Function getAllConfiguraciones(<FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage

            ' This string only identifies the service inside the unauthorized error body.
            Dim service As String = $"sucursal/getAllConfiguraciones/{idSucursal}/{token}"

            Dim ip = System.Web.HttpContext.Current.Request.UserHostAddress
            ' The token is checked together with the client's IP address, and only the Valido flag
            ' of the result decides whether the request goes on.
            Dim validToken = GlobalFunctions.ValidateToken(token, True, ip)

            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, service, "El token es inválido"))
            End If

            ' The catalog holds the settings flagged for both PoS and branches, in Orden sequence,
            ' and ValoresPermitidosLocales supplies the allowed values.
            Dim resultado As List(Of ConfiguracionModel) = (From c In _dbEntities.Configuracion Where c.PoS = True And c.Sucursales = True Order By c.Orden Select New ConfiguracionModel With {.IdConfiguracion = c.IdConfiguracion, .Nombre = c.Nombre, .IdTipoConfiguracion = c.IdTipoConfiguracion, .ValoresPermitidos = c.ValoresPermitidosLocales}).ToList
            ' All of this branch's stored values are loaded in one query, so the loop below
            ' matches them in memory with no query per setting.
            Dim configuraciones = (From c In _dbEntities.SucursalConfiguracion Where c.IdSucursal = idSucursal).ToList

            For Each config In resultado
                ' A setting whose allowed values are exactly this string is treated as BOOLEAN
                ' whatever its stored type, so it never reaches the ITEMS parsing.
                If config.ValoresPermitidos = "True:Si,False:No" Then
                    config.IdTipoConfiguracion = "BOOLEAN"
                ElseIf config.IdTipoConfiguracion = "ITEMS" Then
                    config.AllValoresPermitidos = New List(Of CatalogoModel)
                    ' Each comma-separated pair is split at the colon, so "A:Uno,B:Dos" gives two
                    ' items, (Id A, Texto Uno) and (Id B, Texto Dos).
                    Dim all = config.ValoresPermitidos.Split(CChar(","))
                    For Each i As String In all
                        config.AllValoresPermitidos.Add(New CatalogoModel With {.Id = i.Split(CChar(":"))(0), .Texto = i.Split(CChar(":"))(1)})
                    Next
                End If

                ' The value is Nothing when the branch has never stored one, and SingleOrDefault
                ' throws if the branch has two rows for the same setting.
                config.Valor = (From c In configuraciones Where c.IdConfiguracion = config.IdConfiguracion Select c.Valor).SingleOrDefault()

                ' Convert.ToBoolean accepts "True" or "False" in any letter case, and any other
                ' text throws FormatException.
                If Not config.Valor Is Nothing AndAlso config.IdTipoConfiguracion = "BOOLEAN" Then
                    config.ValorBoolean = Convert.ToBoolean(config.Valor)
                End If
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, resultado)
        End Function

        <HttpGet>
        <Route("sucursal/getAllConfigPedido/{idSucursal}/{token}")>
        Public Function getAllConfigPedido(<FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            Dim service As String = $"sucursal/getAllConfigPedido/{idSucursal}/{token}"

            Dim ip = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = GlobalFunctions.ValidateToken(token, True, ip)

            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, service, "El token es inválido"))
            End If


            ' SingleOrDefault assumes at most one order row per branch and throws if there are
            ' more.
            Dim resultado As SucursalPedidoModel = (From s In _dbEntities.SucursalPedido Where s.IdSucursal = idSucursal Select New SucursalPedidoModel With {.IdSucursalPedido = s.IdSucursalPedido, .IdTipoTemporada = s.IdTipoTemporada, .Hora = s.Hora, .Baja_Lun = s.Baja_Lun, .Baja_Mar = s.Baja_Mar, .Baja_Mie = s.Baja_Mie, .Baja_Jue = s.Baja_Jue, .Baja_Vie = s.Baja_Vie, .Baja_Sab = s.Baja_Sab, .Baja_Dom = s.Baja_Dom, .Alta_Lun = s.Alta_Lun, .Alta_Mar = s.Alta_Mar, .Alta_Mie = s.Alta_Mie, .Alta_Jue = s.Alta_Jue, .Alta_Vie = s.Alta_Vie, .Alta_Sab = s.Alta_Sab, .Alta_Dom = s.Alta_Dom}).SingleOrDefault

            ' A branch with no row still gets a 200 response, carrying an empty model instead of
            ' null.
            If resultado Is Nothing Then
                resultado = New SucursalPedidoModel
            ElseIf resultado.Hora.HasValue Then
                ' The time is formatted on a 24-hour clock, so 2:05 PM becomes "14:05".
                resultado.HoraTxt = Convert.ToDateTime(resultado.Hora).ToString("HH:mm")
            End If

            Return Request.CreateResponse(HttpStatusCode.OK, resultado)

        End Function

        <HttpGet>
        <Route("sucursal/getAllProductos/{idSucursal}/{token}")>
        Public Function getAllProductos(<FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            Dim service As String = $"sucursal/getAllProductos/{idSucursal}/{token}"

            Dim ip = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = GlobalFunctions.ValidateToken(token, True, ip)

            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, service, "El token es inválido"))
            End If


            ' Sorting by code length before the code itself puts short codes first, so "9" comes
            ' before "10" and not after it.
            Dim resultado As List(Of ProductoExistenciaConfigModel) = (From p In _dbEntities.Producto Where p.Sucursal = True And p.IdStatus = "A" Order By p.CodigoProducto.Length Ascending, p.CodigoProducto Ascending Select New ProductoExistenciaConfigModel With {.IdProducto = p.IdProducto, .ProductoTxt = p.Nombre, .CodigoProducto = p.CodigoProducto, .IdCategoria = p.IdCategoria, .CategoriaTxt = p.Categoria.Nombre, .IdStatus = p.IdStatus}).ToList
            ' Only this branch's active product rows are loaded, all in one query.
            Dim productos = (From p In _dbEntities.SucursalProducto Where p.IdSucursal = idSucursal And p.IdStatus = "A").ToList

            For Each prod In resultado
                ' When a product has several rows, the one with the latest FechaCreacion wins.
                Dim sucursalProducto = (From p In productos Where p.IdProducto = prod.IdProducto Order By p.FechaCreacion Descending Select p).FirstOrDefault
                ' Products with no branch row keep the model's default values for every level
                ' field.
                If Not sucursalProducto Is Nothing Then

                    prod.CantidadMax = sucursalProducto.Maximo
                    prod.CantidadMed = sucursalProducto.Medio
                    prod.CantidadMin = sucursalProducto.Minimo
                    prod.TemporadaAltaNivelAlto = sucursalProducto.TemporadaAltaNivelAlto
                    prod.TemporadaAltaNivelMedio = sucursalProducto.TemporadaAltaNivelMedio
                    prod.TemporadaAltaNivelBajo = sucursalProducto.TemporadaAltaNivelBajo
                    prod.TemporadaBajaNivelAlto = sucursalProducto.TemporadaBajaNivelAlto
                    prod.TemporadaBajaNivelMedio = sucursalProducto.TemporadaBajaNivelMedio
                    prod.TemporadaBajaNivelBajo = sucursalProducto.TemporadaBajaNivelBajo

                End If
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, resultado)
        End Function


#End Region

    End Class
End Namespace
