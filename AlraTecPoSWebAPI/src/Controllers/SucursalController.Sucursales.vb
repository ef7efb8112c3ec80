' Serves three token-protected GET endpoints that return branch or warehouse lists as JSON for the
' point-of-sale clients. Each endpoint first validates the token against the caller's host through
' GlobalFunctions.ValidateToken and answers 401 with a CreateError body when it is invalid; only
' then does it query the class's _dbEntities context. Branch rows are projected into SucursalModel
' with display texts of the form "IdAlmacen - Nombre". Which branches the invoicing list returns
' depends on whether the application settings mark this instance as the central server or a branch
' server.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    Partial Public Class SucursalController
        Inherits ApiController

        ''' <summary>
        ''' Returns the active branches (IdStatus "A") of one concession, ordered by warehouse and
        ''' then by Orden; an unknown concession gives an empty list with 200.
        ''' </summary>
        <HttpGet>
        <Route("sucursal/getAllSucursalesPorConcesion/{idConcesion}/{token}")>
        Public Function getAllSucursalesPorConcesion(<FromUri> idConcesion As String, <FromUri> token As String) As HttpResponseMessage
            Try
                Dim oRet As List(Of SucursalModel)
                ' The url is used only to describe the request inside the 401 error body.
                Dim url As String = "sucursal/getAllSucursalesPorConcesion/" & idConcesion & "/" & token
                Dim host As String = HttpContext.Current.Request.UserHostAddress
                Dim tokenInfo As TokenModel = GlobalFunctions.ValidateToken(token, True, host)
                If Not tokenInfo.Valido Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
                ' SucursalTxt joins warehouse id and branch name, e.g. IdAlmacen "01" and Nombre
                ' "Centro" give "01 - Centro"; AlmacenTxt uses the related Almacen's name instead.
                oRet = (From s In _dbEntities.Sucursal
                        Where s.IdStatus = "A" And s.IdConcesion = idConcesion
                        Order By s.IdAlmacen, s.Orden
                        Select New SucursalModel With {.IdSucursal = s.IdSucursal, .SucursalTxt = s.IdAlmacen & " - " & s.Nombre, .Nombre = s.Nombre, .IdConcesion = s.IdConcesion, .IdAlmacen = s.IdAlmacen, .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre, .IdStatus = s.IdStatus, .IdTipoSucursal = s.IdTipoSucursal, .Domicilio = s.Domicilio}).ToList
                Return Request.CreateResponse(HttpStatusCode.OK, oRet)
            Catch ex As Exception
                ' Any failure in the query comes back as status 202 with the exception message as
                ' the body, so callers must check the status code rather than only success.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene una lista de sucursales que son plaza
        ''' </summary>
        <HttpGet>
        <Route("sucursal/getAllSucursalesParaFacturacionGlobal/{token}")>
        Public Function getAllSucursalesParaFacturacionGlobal(<FromUri> token As String) As HttpResponseMessage
            Try
                Dim url As String = "sucursal/getAllSucursalesParaFacturacionGlobal/" & token
                Dim host As String = HttpContext.Current.Request.UserHostAddress
                Dim tokenInfo As TokenModel = GlobalFunctions.ValidateToken(token, True, host)
                If Not tokenInfo.Valido Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
                ' Starting from an empty list means an instance flagged as neither server type
                ' answers 200 with no branches.
                Dim lst As New List(Of SucursalModel)
                'Solamente el servidor central
                If My.Settings.ServidorCentral Then
                    ' On the central server only active branches of type "PLS" are candidates
                    ' before the per-user restriction below.
                    lst = (From s In _dbEntities.Sucursal
                           Where s.IdStatus = "A" And s.IdTipoSucursal = "PLS"
                           Order By s.IdAlmacen, s.Orden
                           Select New SucursalModel With {.IdSucursal = s.IdSucursal, .SucursalTxt = s.IdAlmacen & " - " & s.Nombre, .Nombre = s.Nombre, .IdConcesion = s.IdConcesion, .IdAlmacen = s.IdAlmacen, .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre, .IdStatus = s.IdStatus, .IdTipoSucursal = s.IdTipoSucursal, .Domicilio = s.Domicilio}).ToList
                    'Agregar restriccion por el usuario 
                    Dim idUsuario = GlobalFunctions.ValidateToken(token, True, host).IdUsuario
                    ' Single throws if the token's user is missing or duplicated, which the Catch
                    ' turns into a 202 response.
                    Dim user = (From u In _dbEntities.Usuario Where u.IdUsuario = idUsuario Select u).Single
                    ' A null Sucursales list, or one with a comma-separated entry equal to "000",
                    ' means no restriction, so every active PLS branch is returned.
                    If Not user.Sucursales Is Nothing AndAlso Not user.Sucursales.Split(","c).Contains("000") Then
                        ' For example Sucursales "005,012" keeps only branches whose IdSucursal is
                        ' exactly "005" or "012"; entries are not trimmed, so " 012" would not
                        ' match.
                        Dim sucursales = user.Sucursales.Split(","c).ToList
                        Dim [sub] = (From su In lst
                                     Where sucursales.Contains(su.IdSucursal)
                                     Select su).ToList
                        lst = [sub]
                    End If
                ElseIf My.Settings.ServidorSucursal Then
                    ' On a branch server the list is whatever SucursalActiva references, with no
                    ' status, type, ordering or user filter.
                    lst = (From sa In _dbEntities.SucursalActiva
                           Join s In _dbEntities.Sucursal On sa.IdSucursal Equals s.IdSucursal
                           Select New SucursalModel With {.IdSucursal = s.IdSucursal, .SucursalTxt = s.IdAlmacen & " - " & s.Nombre, .Nombre = s.Nombre, .IdConcesion = s.IdConcesion, .IdAlmacen = s.IdAlmacen, .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre, .IdStatus = s.IdStatus, .IdTipoSucursal = s.IdTipoSucursal, .Domicilio = s.Domicilio}).ToList
                End If
                Return Request.CreateResponse(HttpStatusCode.OK, lst)
            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Returns warehouses flagged FacturacionEmpresarial ordered by id, with Nombre carrying
        ''' "IdAlmacen - Nombre"; there is no Try here, so exceptions reach the Web API pipeline.
        ''' </summary>
        <HttpGet>
        <Route("sucursal/getAllAlmacenesParaFacturacionEmpresarial/{token}")>
        Public Function getAllAlmacenesParaFacturacionEmpresarial(<FromUri> token As String) As HttpResponseMessage
            Dim url As String = "sucursal/getAllAlmacenesParaFacturacionEmpresarial/" & token
            Dim host As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenInfo As TokenModel = GlobalFunctions.ValidateToken(token, True, host)
            If Not tokenInfo.Valido Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            Dim lst As List(Of AlmacenModel) = (From a In _dbEntities.Almacen Where a.FacturacionEmpresarial = True Order By a.IdAlmacen Select New AlmacenModel With {.IdAlmacen = a.IdAlmacen, .Nombre = a.IdAlmacen & " - " & a.Nombre}).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)
        End Function

    End Class

End Namespace
