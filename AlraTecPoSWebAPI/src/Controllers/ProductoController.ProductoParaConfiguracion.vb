' Serves a GET endpoint that returns one product's configuration data. The action checks the token
' against the caller's host address, converts the id to an integer and calls the private helper.
' The helper projects the matching Producto row from the shared _dbEntities context into a
' ProductoConfiguracionModel. If no row matches, it returns a blank model with Ok set to False, so
' a missing product still gets a 200 response with a body.
Imports AlraTec.PoS.ClassLibrary
Imports System.Web.Http
Imports System.Data.Entity
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Data.Entity.Core.Common.CommandTrees.ExpressionBuilder

Namespace Controllers
    Partial Public Class ProductoController
        Inherits ApiController

#Region "getProductoParaConfiguracion"

        <HttpGet>
        <Route("producto/getProductoParaConfiguracion/{idProducto}/{token}")>
        Public Function getProductoParaConfiguracion(<FromUri> idProducto As String, <FromUri> token As String) As HttpResponseMessage
            Try

                ' The url is built only to identify the request in the Unauthorized error payload.
                Dim url = "producto/getProductoParaConfiguracion/" & idProducto & "/" & token
                Dim userHost = HttpContext.Current.Request.UserHostAddress

                ' The caller's host address goes to ValidateToken along with the token, so the
                ' same token can be judged differently per client.
                Dim tokenValido = ValidateToken(token, True, userHost)

                If Not tokenValido.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
                End If

                ' CInt throws on a non-numeric or out-of-range id such as "abc", and the catch
                ' block below handles that.
                Dim prod = getProdParaConfiguracion(CInt(idProducto))

                Return Request.CreateResponse(HttpStatusCode.OK, prod)

            Catch ex As Exception
                ' Failures come back as 202 with only the exception message as the body, so
                ' clients cannot rely on the status code alone to detect errors.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

        ''' <summary>
        ''' SingleOrDefault returns Nothing when no row has this id and throws if more than one
        ''' does. A null Kit column is projected as False.
        ''' </summary>
        Private Function getProdParaConfiguracion(idProducto As Integer) As ProductoConfiguracionModel

            'Se obtiene el producto
            Dim prod = (From p In _dbEntities.Producto Where p.IdProducto = idProducto Select New ProductoConfiguracionModel With {
                .IdProducto = p.IdProducto,
                .CodigoProducto = p.CodigoProducto,
                .Nombre = p.Nombre,
                .IdCategoria = p.IdCategoria,
                .IdTipoSegmento = p.IdTipoSegmento,
                .IdStatus = p.IdStatus,
                .Barcode = p.Barcode,
                .UtilizaTagRFID = p.UtilizaTagRFID,
                .ProductosPorTagRFID = p.ProductosPorTagRFID,
                .Imagen = p.Imagen,
                .UrlImagenPoS = p.UrlImagenPoS,
                .UrlImagenWeb = p.UrlImagenWeb,
                .IdArchivoImagenPoS = p.IdArchivoImagenPoS,
                .IdArchivoImagenWeb = p.IdArchivoImagenWeb,
                .IEPS = p.IEPS,
                .IVA = p.IVA,
                .IdClaveProdServicio = p.IdClaveProdServicio,
                .IdClaveUnidad = p.IdClaveUnidad,
                .Sucursal = p.Sucursal,
                .PedidoManual = p.PedidoManual,
                .PedidoAutomatico = p.PedidoAutomatico,
                .MaximoSucursal = p.MaximoSucursal,
                .MedioSucursal = p.MedioSucursal,
                .MinimoSucursal = p.MinimoSucursal,
                .PesoEnKilos = p.PesoEnKilos,
                .Kit = If(p.Kit Is Nothing, False, p.Kit)
            }).SingleOrDefault()

            ' The blank model sets IdProducto to 0 and an empty AllProductoKit list, so callers
            ' can read it without null checks.
            If prod Is Nothing Then
                'Si no existe el producto, se regresa uno en blanco
                'Para que el Controller pueda hacer un CreateResponse

                'Si falta alguna propiedad manejarla aquí

                prod = New ProductoConfiguracionModel With {
                    .IdProducto = 0,
                    .AllProductoKit = New List(Of ProductoKitModel),
                    .Ok = False,
                    .Msg = "No existe producto con ese IdProducto"
                }
            Else
                ' Ok is set only here, because the query projection does not assign it.
                prod.Ok = True
            End If

            Return prod
        End Function

#End Region

    End Class


End Namespace
