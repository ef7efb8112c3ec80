' Serves three read-only GET endpoints for a points promotion: its linked segment types, its codes
' with usage details, and a check of one code. Each endpoint first validates the token against the
' caller's IP address and returns 401 with an ErrorModel if the check fails. All three read from
' the shared _dbEntities context.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits ApiController

#Region "Segmento"

        <HttpGet>
        <Route("promocionPuntos/getAllPromocionPuntosSegmento/{idPromocionPuntos}/{token}")>
        Public Function getAllPromocionSegmento(<FromUri> idPromocionPuntos As Integer, <FromUri> token As String) As HttpResponseMessage
            ' This route text is used only to build the error payload when the token check fails.
            Dim uri As String = "promocionPuntos/getAllPromocionPuntosSegmento/" & idPromocionPuntos & "/" & token
            Dim IpAddress As String = HttpContext.Current.Request.UserHostAddress
            ' The token check depends on the caller's IP address, and only the returned Valido
            ' flag is consulted.
            Dim tokenIsValid = ValidateToken(token, True, IpAddress)
            If Not tokenIsValid.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, uri, "El token es inválido"))

            ' The inner join excludes any segment type that has no PromocionPuntosSegmento row for
            ' this promotion. If the promotion has none, the response is an empty list with 200.
            ' IdTipoCompraDescuento comes from the link row, and the sort order comes from the
            ' segment type.
            Dim segmentos = From s In _dbEntities.TipoSegmento
                            Join ps In _dbEntities.PromocionPuntosSegmento
                              On s.IdTipoSegmento Equals ps.IdTipoSegmento
                            Where ps.IdPromocionPuntos = idPromocionPuntos
                            Order By s.Orden
                            Select New SegmentoModel With {
                                .IdTipoSegmento = s.IdTipoSegmento,
                                .Nombre = s.Nombre,
                                .IdTipoCompraDescuento = ps.IdTipoCompraDescuento,
                                .Orden = s.Orden
                            }

            Return Request.CreateResponse(Of List(Of SegmentoModel))(HttpStatusCode.OK, segmentos.ToList())
        End Function

#End Region

#Region "Código"

        <HttpGet>
        <Route("promocionPuntos/getAllPromocionPuntosCodigo/{idPromocionPuntos}/{token}")>
        Public Function getAllPromocionCodigo(<FromUri> idPromocionPuntos As Integer, <FromUri> token As String) As HttpResponseMessage
            Dim uri As String = "promocionPuntos/getAllPromocionPuntosCodigo/" & idPromocionPuntos & "/" & token
            Dim IpAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenIsValid = ValidateToken(token, True, IpAddress)
            If Not tokenIsValid.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, uri, "El token es inválido"))

            ' ToList materializes the models here so the loop below can fill the text fields on
            ' objects in memory. Codes are returned in their primary-key order.
            Dim codigos = (From p In _dbEntities.PromocionPuntosCodigo
                           Where p.IdPromocionPuntos = idPromocionPuntos
                           Order By p.IdPromocionPuntosCodigo
                           Select New PromocionPuntosCodigoModel With {
                               .Codigo = p.Codigo,
                               .SucursalTxt = p.Sucursal.Nombre,
                               .Usado = p.Usado,
                               .FechaUso = p.FechaUso,
                               .UsuarioUso = p.UsuarioUso
                           }).ToList()
            For Each objCodigo In codigos
                ' FechaUsoTxt stays unset for codes that were never used.
                If objCodigo.FechaUso.HasValue Then
                    objCodigo.FechaUsoTxt = FechaHoraMayusculasMinusculas(objCodigo.FechaUso)
                End If
                If objCodigo.UsuarioUso IsNot Nothing Then
                    ' This runs one extra query for each code that has a user. If no Usuario row
                    ' matches, FirstOrDefault yields Nothing, and VB's & treats it as empty. So
                    ' for user "ab" the result is "ab - ".
                    objCodigo.CajeroTxt = objCodigo.UsuarioUso & " - " & (From u In _dbEntities.Usuario
                                                                          Where u.Usuario1 = objCodigo.UsuarioUso
                                                                          Select u.Nombre).FirstOrDefault()
                End If
            Next

            Return Request.CreateResponse(Of List(Of PromocionPuntosCodigoModel))(HttpStatusCode.OK, codigos)
        End Function

#End Region

#Region "Validación"

        <HttpGet>
        <Route("promocionPuntos/getCodigoValido/{idPromocionPuntos}/{codigo}/{token}")>
        Public Function getCodigoValido(<FromUri> idPromocionPuntos As Integer, <FromUri> codigo As String, <FromUri> token As String) As HttpResponseMessage
            Dim uri As String = "promocionPuntos/getCodigoValido/" & idPromocionPuntos & "/" & codigo & "/" & token
            Dim IpAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenIsValid = ValidateToken(token, True, IpAddress)
            If Not tokenIsValid.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, uri, "El token es inválido"))

            ' SingleOrDefault assumes a code is unique within a promotion. A second match with the
            ' same promotion and code would throw instead of returning.
            Dim codigoPromocionPuntos = (From p In _dbEntities.PromocionPuntosCodigo
                                         Where p.IdPromocionPuntos = idPromocionPuntos _
                                           And p.Codigo = codigo
                                         Select p).SingleOrDefault()

            ' Every outcome returns 200, so callers must compare the message text. Only the
            ' literal "OK" means the code can be redeemed. The existence check comes before the
            ' used check.
            If codigoPromocionPuntos Is Nothing Then Return Request.CreateResponse(Of String)(HttpStatusCode.OK, "El código del vale no es válido.")

            ' Only the Usado flag decides redemption. FechaUso is not consulted.
            If codigoPromocionPuntos.Usado Then Return Request.CreateResponse(Of String)(HttpStatusCode.OK, "El código del vale ya fue canjeado.")

            Return Request.CreateResponse(Of String)(HttpStatusCode.OK, "OK")
        End Function

#End Region

    End Class

End Namespace
