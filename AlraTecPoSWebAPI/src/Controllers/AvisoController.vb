Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    ''' <summary>
    ''' Returns the active notices as Id/Texto catalog pairs ordered by IdAviso, over two GET routes
    ''' that run the same query on one entity context per controller instance. The route with a
    ''' token in its path first validates that token together with the caller's IP address, and
    ''' answers 401 with an ErrorModel when validation fails.
    ''' </summary>
    Public Class AvisoController
        Inherits System.Web.Http.ApiController
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

        <HttpGet>
        <Route("aviso/getAllAvisos")>
        Public Function getAllAvisos() As System.Net.Http.HttpResponseMessage

            ' Only rows whose IdStatus is "A" are returned; when none match, the response is an
            ' empty list with status 200.
            Dim res = (From a In _dbEntities.Aviso
                       Where a.IdStatus = "A"
                       Order By a.IdAviso
                       Select New CatalogoModel With {.Id = a.IdAviso, .Texto = a.Texto}).ToList()

            Return Request.CreateResponse(Of List(Of CatalogoModel))(HttpStatusCode.OK, res)

        End Function

        <HttpGet>
        <Route("aviso/getAllAvisos/{token}")>
        Public Function getAllAvisos2(<FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage
            ' Builds the requested path, token included, so the error body can name the resource.
            Dim direccionrecurso As String = "aviso/getAllAvisos/" & token
            Dim clientip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            ' Any result whose Valido is false stops the request before the database is queried.
            If Not GlobalFunctions.ValidateToken(token, True, clientip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(
                    HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, direccionrecurso, "El token es inválido"))
            End If

            Dim res = (From a In _dbEntities.Aviso
                       Where a.IdStatus = "A"
                       Order By a.IdAviso
                       Select New CatalogoModel With {.Id = a.IdAviso, .Texto = a.Texto}).ToList()

            Return Request.CreateResponse(Of List(Of CatalogoModel))(HttpStatusCode.OK, res)

        End Function

    End Class
End Namespace
