' Two token-protected GET endpoints that read products from the database and return them as lists.
' Each builds the route text and reads the caller's IP, then checks the token with both. A failed
' check returns 401 with an error body naming the route. A passing check runs a LINQ query on the
' shared entity context and materializes it with ToList.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Namespace Controllers
    Partial Public Class ProductoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Entity context used by both actions; each query goes through this one instance of the
        ''' controller.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

#Region "Requests"
        <HttpGet>
        <Route("producto/getAllProductos/{token}")>
        Public Function getAllProductos(<FromUri()> token As String) As HttpResponseMessage
            ' Route text including the token; it is passed to CreateError only, to identify the
            ' failing request in the 401 body.
            Dim ruta As String = "producto/getAllProductos/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not GlobalFunctions.ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, ruta, "El token es inválido"))
            End If

            ' The inner join with Status drops products whose IdStatus has no matching Status row.
            ' Sorting by code length before the code puts "9" ahead of "10", because length 1
            ' comes before 2; plain string order would put "10" first.
            Dim productos As List(Of ProductoModel) = (From p In _dbEntities.Producto Join s In _dbEntities.Status On p.IdStatus Equals s.IdStatus
                                                  Order By p.CodigoProducto.Length, p.CodigoProducto
                                                  Select New ProductoModel With {
                                                      .IdProducto = p.IdProducto,
                                                      .CodigoProducto = p.CodigoProducto,
                                                      .Nombre = p.Nombre,
                                                      .ProductoTxt = p.CodigoProducto & " - " & p.Nombre,
                                                      .IdCategoria = p.IdCategoria,
                                                      .CategoriaTxt = p.Categoria.Nombre,
                                                      .IdStatus = p.IdStatus,
                                                      .StatusTxt = s.Nombre,
                                                      .Barcode = p.Barcode}).ToList

            Return Request.CreateResponse(HttpStatusCode.OK, productos)
        End Function

        <HttpGet>
        <Route("producto/getAllProductosParaDashboard/{token}")>
        Public Function getAllProductosParaDashboard(<FromUri()> token As String) As HttpResponseMessage
            Dim ruta As String = "producto/getAllProductosParaDashboard/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not GlobalFunctions.ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, ruta, "El token es inválido"))
            End If

            ' Only products with Sucursal set and status "A" are returned, using the same
            ' length-then-code order. There is no join, and each item carries just the id and the
            ' "code - name" text.
            Dim productos As List(Of ProductoParaDDLModel) = (From p In _dbEntities.Producto
                                                                   Where p.Sucursal = True And p.IdStatus = "A"
                                                                   Order By p.CodigoProducto.Length, p.CodigoProducto
                                                                   Select New ProductoParaDDLModel With {
                                                      .IdProducto = p.IdProducto,
                                                      .ProductoTxt = p.CodigoProducto & " - " & p.Nombre}).ToList

            Return Request.CreateResponse(HttpStatusCode.OK, productos)
        End Function

#End Region

    End Class
End Namespace
