' Two token-checked GET endpoints answer per-branch ordering questions from the controller's
' shared _dbEntities context. Each one first validates the token together with the caller's IP
' address, and returns 401 with an error body when the token is rejected. getDiaPedido reads the
' branch's order schedule row and reports whether today is an ordering day in its current season.
' getTipoStock returns the branch's configured stock type for orders, with a fixed default when
' none is configured.
Imports System.Net
Imports System.Net.Http
Imports System.Data.Entity
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http.Cors
Imports OfficeOpenXml
Imports OfficeOpenXml.Table
Imports SKIA.FuncionesComunes
Imports System.Net.Mail
Imports System.Web

Namespace Controllers
    Partial Public Class PedidoController
        Inherits System.Web.Http.ApiController

        <HttpGet>
        <System.Web.Http.Route("pedido/getDiaPedido/{idSucursal}/{token}")>
        Public Function getDiaPedido(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            ' The route text is built only to label the error body that CreateError builds.
            Dim apiName As String = $"pedido/getDiaPedido/{idSucursal}/{token}"
            Dim userIPAddress As String = HttpContext.Current.Request.UserHostAddress

            ' Validamos el token.
            Dim tokenValidation = GlobalFunctions.ValidateToken(token, True, userIPAddress)
            If Not tokenValidation.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, apiName, "El token es inválido"))
            End If

            ' FirstOrDefault yields Nothing when the branch has no schedule row, and takes the
            ' first match if there are several.
            Dim pedido = _dbEntities.SucursalPedido.Where(Function(p) p.IdSucursal = idSucursal).Select(Function(p) p).FirstOrDefault
            If pedido IsNot Nothing AndAlso pedido.IdTipoTemporada IsNot Nothing Then
                Dim esDiaPedido As Boolean = False
                ' Today is the server's local date, so a call made near midnight from another time
                ' zone uses the server's weekday.
                Dim hoy = Today.DayOfWeek
                ' The season match ignores case, so "Baja" and "BAJA" both select the low-season
                ' columns. Any season other than baja or alta leaves esDiaPedido False.
                If pedido.IdTipoTemporada.ToLower = "baja" Then
                    Select Case hoy
                        Case DayOfWeek.Monday
                            ' Only whether the day column is set matters, not its value. For
                            ' example, with season "alta" on a Thursday and Alta_Jue holding any
                            ' value, the result is True.
                            esDiaPedido = pedido.Baja_Lun IsNot Nothing
                        Case DayOfWeek.Tuesday
                            esDiaPedido = pedido.Baja_Mar IsNot Nothing
                        Case DayOfWeek.Wednesday
                            esDiaPedido = pedido.Baja_Mie IsNot Nothing
                        Case DayOfWeek.Thursday
                            esDiaPedido = pedido.Baja_Jue IsNot Nothing
                        Case DayOfWeek.Friday
                            esDiaPedido = pedido.Baja_Vie IsNot Nothing
                        Case DayOfWeek.Saturday
                            esDiaPedido = pedido.Baja_Sab IsNot Nothing
                        Case DayOfWeek.Sunday
                            esDiaPedido = pedido.Baja_Dom IsNot Nothing
                    End Select
                ElseIf pedido.IdTipoTemporada.ToLower = "alta" Then
                    Select Case hoy
                        Case DayOfWeek.Monday
                            esDiaPedido = pedido.Alta_Lun IsNot Nothing
                        Case DayOfWeek.Tuesday
                            esDiaPedido = pedido.Alta_Mar IsNot Nothing
                        Case DayOfWeek.Wednesday
                            esDiaPedido = pedido.Alta_Mie IsNot Nothing
                        Case DayOfWeek.Thursday
                            esDiaPedido = pedido.Alta_Jue IsNot Nothing
                        Case DayOfWeek.Friday
                            esDiaPedido = pedido.Alta_Vie IsNot Nothing
                        Case DayOfWeek.Saturday
                            esDiaPedido = pedido.Alta_Sab IsNot Nothing
                        Case DayOfWeek.Sunday
                            esDiaPedido = pedido.Alta_Dom IsNot Nothing
                    End Select
                End If

                ' The body is a bare Boolean, not a wrapped object.
                Return Request.CreateResponse(HttpStatusCode.OK, esDiaPedido)
            End If
            ' A branch with no order schedule row, or no season, gets the same 200 OK with
            ' False as a non-ordering day, so callers cannot tell them apart.
            Return Request.CreateResponse(HttpStatusCode.OK, False)
        End Function

        <HttpGet>
        <System.Web.Http.Route("pedido/getTipoStock/{idSucursal}/{token}")>
        Public Function getTipoStock(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim apiName As String = $"pedido/getTipoStock/{idSucursal}/{token}"
            Dim userIPAddress As String = HttpContext.Current.Request.UserHostAddress

            ' Validamos el token.
            Dim tokenValidation = GlobalFunctions.ValidateToken(token, True, userIPAddress)
            If Not tokenValidation.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, apiName, "El token es inválido"))
            End If

            ' The configuration key "PedidosTipoStock" selects one setting row per branch.
            ' FirstOrDefault returns Nothing when the row is absent.
            Dim tipoStock = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdSucursal = idSucursal And c.IdConfiguracion = "PedidosTipoStock").Select(Function(c) c).FirstOrDefault
            If tipoStock Is Nothing Then
                ' A missing setting is answered with 200 and the default "1N" rather than an
                ' error.
                Return Request.CreateResponse(HttpStatusCode.OK, "1N")
            Else
                ' The stored Valor is passed through unchanged.
                Return Request.CreateResponse(HttpStatusCode.OK, tipoStock.Valor)
            End If
        End Function

    End Class
End Namespace
