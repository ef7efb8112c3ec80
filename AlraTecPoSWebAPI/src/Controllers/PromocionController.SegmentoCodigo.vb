' Three GET endpoints on the promotion controller read a promotion's segments and discount codes
' and check whether one code can still be redeemed. Each one first validates the caller's token
' against the client IP. If that fails it returns 401 with an error body built from the operation
' path. Otherwise it queries the controller's shared _dbEntities context. The segment and code
' listings return JSON lists, while the code check always answers 200 with a plain message string.
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionController
        Inherits ApiController

#Region "Promociones"

#Region "Segmentos"

        ''' <summary>
        ''' Inner-joins segment types to the promotion's segment links on IdTipoSegmento, so only
        ''' linked types appear. They are sorted by the type's Orden. An unknown promotion yields an
        ''' empty list with 200, not an error.
        ''' </summary>
        <HttpGet()>
        <Route("promocion/getAllPromocionSegmento/{idPromocion}/{token}")>
        Public Function getAllPromocionSegmento(<FromUri> ByVal idPromocion As Integer, <FromUri> ByVal token As String) As HttpResponseMessage

            Const nombreClase As String = "promocion"
            Const nombreMetodo As String = "getAllPromocionSegmento"
            ' The operation path includes the raw token and is used only as context in the 401
            ' error. For example, promotion 5 with token "abc" gives
            ' "promocion/getAllPromocionSegmento/5/abc".
            Dim nombreOperacion As String = String.Concat(nombreClase, "/", nombreMetodo, "/", idPromocion, "/", token)

            Dim _userIp As String = HttpContext.Current.Request.UserHostAddress
            ' The client IP from the current HTTP request is passed along with the token. Only the
            ' result's Valido flag is checked here.
            Dim tokenValido = GlobalFunctions.ValidateToken(token, True, _userIp)

            If Not tokenValido.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, nombreOperacion, "El token es inválido"))
            End If

            ' The anonymous pair keeps both rows because IdTipoCompraDescuento comes from the
            ' promotion link, while name and order come from the segment type.
            Dim segmentos = _dbEntities.TipoSegmento.Join(_dbEntities.PromocionSegmento, Function(s) s.IdTipoSegmento, Function(ps) ps.IdTipoSegmento, Function(s, ps) New With {s, ps}).Where(Function(ps) ps.ps.IdPromocion = idPromocion).OrderBy(Function(ps) ps.s.Orden).Select(Function(x) New SegmentoModel() With {
                    .IdTipoSegmento = x.s.IdTipoSegmento,
                    .Nombre = x.s.Nombre,
                    .IdTipoCompraDescuento = x.ps.IdTipoCompraDescuento,
                    .Orden = x.s.Orden
                    }).ToList()

            Return Request.CreateResponse(HttpStatusCode.OK, segmentos)

        End Function
#End Region

#Region "Códigos"

        <HttpGet()>
        <Route("promocion/getAllPromocionCodigo/{idPromocion}/{token}")>
        Public Function getAllPromocionCodigo(<FromUri> ByVal idPromocion As Integer, <FromUri> ByVal token As String) As HttpResponseMessage

            Const nombreClase As String = "promocion"
            Const nombreMetodo As String = "getAllPromocionCodigo"
            Dim nombreOperacion As String = String.Concat(nombreClase, "/", nombreMetodo, "/", idPromocion, "/", token)

            Dim _userIp As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenValido = GlobalFunctions.ValidateToken(token, True, _userIp)

            If Not tokenValido.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, nombreOperacion, "El token es inválido"))
            End If

            ' Codes keep insertion order via IdPromocionCodigo. The branch name is read through
            ' the Sucursal navigation inside the query. ToList materializes the rows so the loop
            ' below can fill text fields the query cannot compute.
            Dim codigos = _dbEntities.PromocionCodigo.Where(Function(p) p.IdPromocion = idPromocion).OrderBy(Function(p) p.IdPromocionCodigo).Select(
                    Function(p) New PromocionCodigoModel() With {
                       .Codigo = p.Codigo,
                       .SucursalTxt = p.Sucursal.Nombre,
                       .Usado = p.Usado,
                       .FechaUso = p.FechaUso,
                       .UsuarioUso = p.UsuarioUso
                       }).ToList()

            For Each c In codigos
                ' FechaUsoTxt is set only for used codes with a date. Otherwise it keeps the
                ' model's default.
                If c.FechaUso.HasValue Then
                    c.FechaUsoTxt = GlobalFunctions.FechaHoraMayusculasMinusculas(c.FechaUso)
                End If

                If c.UsuarioUso IsNot Nothing Then
                    ' Runs one extra query per code that has a user. If no Usuario row matches,
                    ' FirstOrDefault gives Nothing and the text is just the user plus " - ", for
                    ' example "u1 - ".
                    c.CajeroTxt = c.UsuarioUso & " - " & _dbEntities.Usuario.Where(Function(u) u.Usuario1 = c.UsuarioUso).Select(Function(u) u.Nombre).FirstOrDefault()
                End If

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, codigos)

        End Function

        <HttpGet()>
        <Route("promocion/getCodigoValido/{idPromocion}/{codigo}/{token}")>
        Public Function getCodigoValido(<FromUri> ByVal idPromocion As Integer, <FromUri> ByVal codigo As String, <FromUri> ByVal token As String) As HttpResponseMessage

            Const nombreClase As String = "promocion"
            Const nombreMetodo As String = "getCodigoValido"
            Dim nombreOperacion As String = String.Concat(nombreClase, "/", nombreMetodo, "/", idPromocion, "/", codigo, "/", token)

            Dim _userIp As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenValido = GlobalFunctions.ValidateToken(token, True, _userIp)

            If Not tokenValido.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, nombreOperacion, "El token es inválido"))
            End If

            ' SingleOrDefault throws if the same code appears twice for one promotion, so codes
            ' must be unique per promotion.
            Dim cod = _dbEntities.PromocionCodigo.Where(Function(p) p.IdPromocion = idPromocion And p.Codigo = codigo).Select(Function(p) p).SingleOrDefault()

            ' Every outcome returns 200, so callers must compare the body to "OK" to tell a valid
            ' code from an unknown or already used one.
            If cod Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.OK, "El código del vale no es válido.")
            End If

            If cod.Usado Then
                Return Request.CreateResponse(HttpStatusCode.OK, "El código del vale ya fue canjeado.")
            End If

            Return Request.CreateResponse(HttpStatusCode.OK, "OK")

        End Function

#End Region

#End Region

    End Class
End Namespace
