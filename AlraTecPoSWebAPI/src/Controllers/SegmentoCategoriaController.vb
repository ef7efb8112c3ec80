' Two Web API controllers serve read-only GET endpoints that return lookup lists: segment types
' and the categories flagged for inventory. Each action first checks the route token, together
' with the caller's IP address, through GlobalFunctions.ValidateToken, and returns 401 before any
' query runs. It then projects entity rows into model objects sorted by Orden. ReporteController
' is declared partial here with no members.
Imports System.Net
Imports System.Web.Http
Imports System.Net.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

    End Class

    Public Class SegmentoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Web API creates a new controller for each request, so this entity context lasts for that
        ''' one request.
        ''' </summary>
        Private ReadOnly _dbEntities As New ClassLibrary.AlraTecPoSEntities

        <HttpGet>
        <Route("segmento/getAllSegmentos/{token}")>
        Public Function getAllSegmentos(<FromUri()> ByVal token As String) As HttpResponseMessage
            Try
                '** Validamos el token
                Dim key As String = "segmento/getAllSegmentos/" & token
                Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
                Dim validation = GlobalFunctions.ValidateToken(token, True, ipAddress)

                If validation.Valido = False Then
                    'si no es válido el token, retornamos el error y ya no ejecutamos nada más
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, key, "El token es inválido"))
                End If

                'obtenemos lista de segmentos
                Dim lista As List(Of SegmentoModel) = (From s In _dbEntities.TipoSegmento Select s).OrderBy(Function(s) s.Orden).Select(Function(s) New SegmentoModel() With {.IdTipoSegmento = s.IdTipoSegmento, .Nombre = s.Nombre, .Orden = s.Orden}).ToList()
                Return Request.CreateResponse(HttpStatusCode.OK, lista)
            Catch ex As Exception
                ' Any exception, from validation or the query, comes back as 202 Accepted with
                ' just the message text, so clients cannot tell failure from the status alone.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try
        End Function
    End Class

    Public Class CategoriaController
        Inherits System.Web.Http.ApiController

        Private ReadOnly _dbEntities As New ClassLibrary.AlraTecPoSEntities

        <HttpGet>
        <Route("categoria/getAllCategorias/{token}")>
        Public Function getAllCategorias(<FromUri()> ByVal token As String) As HttpResponseMessage
            Try
                '** Validamos el token
                Dim key As String = "categoria/getAllCategorias/" & token
                Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
                Dim validation = GlobalFunctions.ValidateToken(token, True, ipAddress)

                If validation.Valido = False Then
                    'si no es válido el token, retornamos el error y ya no ejecutamos nada más
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, key, "El token es inválido"))
                End If

                'obtenemos lista de categorias
                Dim lista As List(Of CategoriaModel) = (From c In _dbEntities.Categoria Where c.SucursalInventario = True Select c).OrderBy(Function(c) c.Orden).Select(Function(c) New CategoriaModel() With {.IdCategoria = c.IdCategoria, .Nombre = c.Nombre, .SucursalInventario = c.SucursalInventario, .IEPS = c.IEPS, .IVA = c.IVA, .Orden = c.Orden}).ToList()
                Return Request.CreateResponse(HttpStatusCode.OK, lista)
            Catch ex As Exception
                ' Failures follow the same 202-with-message pattern as the segment endpoint.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try
        End Function

    End Class

End Namespace
