' Serves a GET endpoint that validates the caller's token against the client IP, then returns the
' branch's stock data from getAllExistencias2 with status 200, or a 401 error body when the token
' is rejected.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits ApiController


        Private ReadOnly _dbEntities As AlraTecPoSEntities

        ''' <summary>
        ''' Each controller instance creates its own entity context here.
        ''' </summary>
        Public Sub New()
            _dbEntities = New AlraTecPoSEntities()
        End Sub

        ''' <summary>
        ''' Gets the catalog of products with the amount of stock by branch.
        ''' </summary>
        ''' <param name="idSucursal">Id of the branch.</param>
        ''' <param name="fechaTxt">Date used.</param>
        ''' <param name="token">Access token.</param>
        ''' <returns>List of products with stocks.</returns>
        <HttpGet>
        <Route("existencias/getAllExistencias/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllExistencias(<FromUri> idSucursal As String,
                                            <FromUri> fechaTxt As String,
                                            <FromUri> token As String) As HttpResponseMessage


            Dim actionName As String = "existencias/getAllExistencias/" & idSucursal & "/" & token
            ' The client address is read from HttpContext.Current, so this relies on ASP.NET
            ' hosting having set it.
            Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress


            ' The token is checked before any data work, so a rejected token returns early.
            If Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido Then
                Return Me.Request.CreateResponse(HttpStatusCode.Unauthorized,
                                                 GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, actionName, "El token es inválido"))
            End If

            ' The branch id and date text are passed on as unparsed strings.
            Return Me.Request.CreateResponse(HttpStatusCode.OK, getAllExistencias2(idSucursal, fechaTxt))

        End Function
    End Class
End Namespace
