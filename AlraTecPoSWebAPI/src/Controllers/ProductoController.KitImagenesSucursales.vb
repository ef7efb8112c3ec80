' Saves three parts of a product's setup through the shared _dbEntities context: its kit
' components, its PoS and web images, and its stock levels per branch. The kit method swaps out
' all component rows of the purchased product. The two image methods link an Archivo record to the
' product and copy its file from the uploads folder into the product images folder. The branch
' method marks older stock rows inactive, writes one active row per branch for today, then stamps
' the branch and the "Sucursales" Sync record with time and user. Each method calls SaveChanges on
' its own, so writes already saved stay committed when a later step throws.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.classes
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ProductoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' A Nothing or empty AllProductoKit leaves the existing kit rows untouched, so this method
        ''' cannot clear a kit.
        ''' </summary>
        Private Sub saveProductosKit(producto As ProductoConfiguracionModel)

            If producto.AllProductoKit IsNot Nothing AndAlso producto.AllProductoKit.Count > 0 Then

                ' Loads only rows where this product is the purchased one; rows where it appears
                ' as an included component are kept.
                Dim itemProductoKit As List(Of ProductoKit) = (From p In _dbEntities.ProductoKit
                                                               Where p.IdProductoCompra = producto.IdProducto
                                                               Select p).ToList()
                _dbEntities.ProductoKit.RemoveRange(itemProductoKit)
                ' The deletion is committed before any new row is added, so a failure while adding
                ' leaves the product with no kit rows.
                _dbEntities.SaveChanges()

                ' Each entry becomes one row pairing the purchased product's id and code with the
                ' included product's id, code and quantity; repeated entries produce repeated
                ' rows.
                For Each rec In producto.AllProductoKit

                    Dim newProductoKit As New ProductoKit
                    newProductoKit.IdProductoCompra = producto.IdProducto
                    newProductoKit.CodigoProductoCompra = producto.CodigoProducto
                    newProductoKit.IdProductoIncluido = rec.IdProducto
                    newProductoKit.CodigoProductoIncluido = rec.CodigoProducto
                    newProductoKit.Cantidad = rec.Cantidad

                    _dbEntities.ProductoKit.Add(newProductoKit)
                Next

                ' All new component rows are committed together by this single save.
                _dbEntities.SaveChanges()

            End If

        End Sub

        ''' <summary>
        ''' Returns True whenever it returns; a missing Producto or Archivo record makes Single
        ''' throw instead. Nothing changes when IdArchivoImagenPoS is Nothing or not positive.
        ''' </summary>
        Private Function saveImagenPoS(ByVal idProducto As Integer, ByVal producto As ProductoConfiguracionModel) As Boolean

            Dim itemProducto As Producto = (From p In _dbEntities.Producto
                                            Where p.IdProducto = idProducto
                                            Select p).Single()

            'Se obtiene la ruta física de la carpeta temporal de imágenes
            Dim uploadPath As String = HttpContext.Current.Server.MapPath("~/uploads")
            ' Both folders are resolved through HttpContext.Current, so the method needs a live
            ' request.
            Dim uploadProductImg As String = HttpContext.Current.Server.MapPath("~/images/productos")

            If producto.IdArchivoImagenPoS IsNot Nothing AndAlso producto.IdArchivoImagenPoS > 0 Then

                Dim archivoPoS As Archivo = (From a In _dbEntities.Archivo
                                             Where (a.IdArchivo = producto.IdArchivoImagenPoS)
                                             Select a).Single()

                ' Only the file name is stored as the URL; full paths are built by joining it to a
                ' folder with "/".
                itemProducto.IdArchivoImagenPoS = producto.IdArchivoImagenPoS
                itemProducto.UrlImagenPoS = archivoPoS.NombreArchivo

                'Se mueve el archivo físico a la carpeta de productos
                If Not File.Exists(uploadProductImg & "/" & itemProducto.UrlImagenPoS) Then

                    ' This block runs only when the productos folder has no file of that name yet;
                    ' an existing file is kept as is, and any error from Delete is ignored.
                    Try
                        File.Delete(uploadProductImg & "/" & itemProducto.UrlImagenPoS)
                    Catch ex As Exception

                    End Try

                    ' Copy errors are rethrown, so the new UrlImagenPoS is not saved when no
                    ' file reached the productos folder.
                    Try
                        File.Copy(uploadPath & "/" & itemProducto.UrlImagenPoS, uploadProductImg & "/" & itemProducto.UrlImagenPoS, True)
                    Catch ex As Exception
                        Throw
                    End Try

                End If

                ' The new id and file name are saved even when the file already existed and no
                ' copy was made.
                _dbEntities.SaveChanges()

            End If

            Return True
        End Function

        ''' <summary>
        ''' Follows the same steps as saveImagenPoS, using IdArchivoImagenWeb and UrlImagenWeb with
        ''' the same folders and the same copy rule.
        ''' </summary>
        Private Function saveImagenWeb(ByVal idProducto As Integer, ByVal producto As ProductoConfiguracionModel) As Boolean

            Dim itemProducto As Producto = (From p In _dbEntities.Producto
                                                 Where p.IdProducto = idProducto
                                                 Select p).Single()

            'Se obtiene la ruta física de la carpeta temporal de imágenes
            Dim uploadPath As String = HttpContext.Current.Server.MapPath("~/uploads")
            Dim uploadProductImg As String = HttpContext.Current.Server.MapPath("~/images/productos")

            If producto.IdArchivoImagenWeb IsNot Nothing AndAlso producto.IdArchivoImagenWeb > 0 Then

                Dim archivoWeb As Archivo = (From a In _dbEntities.Archivo
                                             Where (a.IdArchivo = producto.IdArchivoImagenWeb)
                                             Select a).Single()

                itemProducto.IdArchivoImagenWeb = producto.IdArchivoImagenWeb
                itemProducto.UrlImagenWeb = archivoWeb.NombreArchivo

                'Se mueve el archivo físico a la carpeta de productos
                If Not File.Exists(uploadProductImg & "/" & itemProducto.UrlImagenWeb) Then

                    Try
                        File.Delete(uploadProductImg & "/" & itemProducto.UrlImagenWeb)
                    Catch ex As Exception

                    End Try

                    ' As in saveImagenPoS, a failed copy propagates, so the SaveChanges below is
                    ' skipped.
                    Try
                        File.Copy(uploadPath & "/" & itemProducto.UrlImagenWeb, uploadProductImg & "/" & itemProducto.UrlImagenWeb, True)
                    Catch ex As Exception
                        Throw
                    End Try

                End If

                _dbEntities.SaveChanges()

            End If

            Return True
        End Function

        ''' <summary>
        ''' Both lists must be non-null, because AddRange throws ArgumentNullException on Nothing.
        ''' The 1N and 3N lists are merged into one loop, and each entry's TipoStock picks how its
        ''' levels are filled.
        ''' </summary>
        Public Sub saveSucursalProductos(ByVal itemProducto As Producto, ByVal allSucursalProducto1N As List(Of ProductoExistenciaConfigModel), ByVal allSucursalProducto3N As List(Of ProductoExistenciaConfigModel), ByVal token As String)

            Dim allSucursalProducto As New List(Of ProductoExistenciaConfigModel)
            allSucursalProducto.AddRange(allSucursalProducto1N)
            allSucursalProducto.AddRange(allSucursalProducto3N)

            For Each itemSucursal As ProductoExistenciaConfigModel In allSucursalProducto

                'Se cambia el estatus de los demás registros a "I"
                Dim cmdQueryI As String = "UPDATE sucursalProducto 
                                 SET IdStatus = 'I' 
                                 WHERE idSucursal = @idSucursal
                                    AND codigoProducto = @codigoProducto"
                ' Every earlier row for this branch and product code is set to "I" first, so only
                ' the row inserted below remains "A".
                _dbEntities.Database.ExecuteSqlCommand(cmdQueryI,
                                                       New SqlParameter("@idSucursal", If(itemSucursal.IdSucursal, String.Empty)),
                                                       New SqlParameter("@codigoProducto", If(itemProducto.CodigoProducto, String.Empty)))

                'Se elimina el registro del mismo día si es que existe para evitar duplicidad
                Dim cmdQueryD As String = "DELETE FROM sucursalProducto 
                                        WHERE idSucursal = @idSucursal
                                            AND codigoProducto = @codigoProducto
                                            AND fecha = @fecha"
                ' Today's date is sent as text in year-month-day form, so a second run on the same
                ' day replaces that day's row instead of adding another.
                _dbEntities.Database.ExecuteSqlCommand(cmdQueryD,
                                                       New SqlParameter("@idSucursal", If(itemSucursal.IdSucursal, String.Empty)),
                                                       New SqlParameter("@codigoProducto", If(itemProducto.CodigoProducto, String.Empty)),
                                                       New SqlParameter("@fecha", Now.ToString("yyyy-MM-dd")))

                Dim newSucursalProducto As New SucursalProducto

                With newSucursalProducto
                    ' The time part is dropped so the stored date matches the same-day DELETE
                    ' filter above.
                    .Fecha = New Date(Now.Year, Now.Month, Now.Day)
                    .IdProducto = itemProducto.IdProducto
                    .CodigoProducto = itemProducto.CodigoProducto
                    .IdSucursal = itemSucursal.IdSucursal
                    .IdStatus = "A"

                    ' 3N entries take each season's high level from the model; other types copy
                    ' CantidadMax into the maximum and into both seasonal high levels.
                    If itemSucursal.TipoStock IsNot Nothing AndAlso itemSucursal.TipoStock = "3N" Then

                        .Maximo = itemSucursal.CantidadMax
                        .TemporadaAltaNivelAlto = itemSucursal.TemporadaAltaNivelAlto
                        .TemporadaBajaNivelAlto = itemSucursal.TemporadaBajaNivelAlto

                        ' Only product codes of exactly four characters keep medium and low
                        ' levels. For example, code "A123" copies CantidadMed and CantidadMin,
                        ' while a six-character code gets 0 for every medium and low field.
                        If itemProducto.CodigoProducto.Length = 4 Then

                            .Medio = itemSucursal.CantidadMed
                            .Minimo = itemSucursal.CantidadMin
                            .TemporadaAltaNivelMedio = itemSucursal.TemporadaAltaNivelMedio
                            .TemporadaAltaNivelBajo = itemSucursal.TemporadaAltaNivelBajo
                            .TemporadaBajaNivelMedio = itemSucursal.TemporadaBajaNivelMedio
                            .TemporadaBajaNivelBajo = itemSucursal.TemporadaBajaNivelBajo

                        Else

                            .Medio = 0
                            .Minimo = 0
                            .TemporadaAltaNivelMedio = 0
                            .TemporadaAltaNivelBajo = 0
                            .TemporadaBajaNivelMedio = 0
                            .TemporadaBajaNivelBajo = 0

                        End If

                    Else

                        ' For example, CantidadMax 10 gives Maximo 10 and 10 for both seasonal
                        ' high levels.
                        .Maximo = itemSucursal.CantidadMax
                        .TemporadaAltaNivelAlto = itemSucursal.CantidadMax
                        .TemporadaBajaNivelAlto = itemSucursal.CantidadMax

                        If itemProducto.CodigoProducto.Length = 4 Then

                            .Medio = itemSucursal.CantidadMed
                            .Minimo = itemSucursal.CantidadMin
                            .TemporadaAltaNivelMedio = itemSucursal.TemporadaAltaNivelMedio
                            .TemporadaAltaNivelBajo = itemSucursal.TemporadaAltaNivelBajo
                            .TemporadaBajaNivelMedio = itemSucursal.TemporadaBajaNivelMedio
                            .TemporadaBajaNivelBajo = itemSucursal.TemporadaBajaNivelBajo

                        Else

                            .Medio = 0
                            .Minimo = 0
                            .TemporadaAltaNivelMedio = 0
                            .TemporadaAltaNivelBajo = 0
                            .TemporadaBajaNivelMedio = 0
                            .TemporadaBajaNivelBajo = 0

                        End If

                    End If

                    .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                    ' The creator recorded is the Usuario that GlobalFunctions.ValidateToken
                    ' returns for the request token; the same call supplies the branch and sync
                    ' stamps below.
                    .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario

                End With

                'Se obtiene la temporada de la sucursal para obtener las cantidades máximas del sucursalProducto
                If itemSucursal.TipoStock = "3N" Then

                    ' SingleOrDefault yields Nothing when the branch has no SucursalPedido row and
                    ' throws when it has more than one.
                    Dim idTipoTemporada As String = (From a In _dbEntities.SucursalPedido
                                                     Where (a.IdSucursal = itemSucursal.IdSucursal)
                                                     Select tipoTemporada = a.IdTipoTemporada).SingleOrDefault()

                    ' In VB, comparing a String with = Nothing is also true for an empty string,
                    ' so a missing or empty season both default to "ALTA".
                    If idTipoTemporada = Nothing Then
                        idTipoTemporada = "ALTA"
                    End If

                    ' The comparison ignores case and overwrites max, medium and low with the
                    ' chosen season's levels. For example, TemporadaAltaNivelAlto 20, medio 12 and
                    ' bajo 5 give 20/12/5. Any other season value keeps the values set in the With
                    ' block.
                    If idTipoTemporada.ToLower = "alta" Then

                        newSucursalProducto.Maximo = newSucursalProducto.TemporadaAltaNivelAlto
                        newSucursalProducto.Medio = newSucursalProducto.TemporadaAltaNivelMedio
                        newSucursalProducto.Minimo = newSucursalProducto.TemporadaAltaNivelBajo

                    ElseIf idTipoTemporada.ToLower = "baja" Then

                        newSucursalProducto.Maximo = newSucursalProducto.TemporadaBajaNivelAlto
                        newSucursalProducto.Medio = newSucursalProducto.TemporadaBajaNivelMedio
                        newSucursalProducto.Minimo = newSucursalProducto.TemporadaBajaNivelBajo

                    End If

                End If

                _dbEntities.SucursalProducto.Add(newSucursalProducto)
                ' Each branch is saved as it is processed, so branches handled before an error
                ' stay written.
                _dbEntities.SaveChanges()

                ' Single throws when no Sucursal row has this IdSucursal, after the stock row
                ' above is already saved.
                Dim itemSucursalU As Sucursal = (From s In _dbEntities.Sucursal
                                         Where s.IdSucursal = itemSucursal.IdSucursal
                                         Select s).Single()
                itemSucursalU.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                itemSucursalU.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario

                _dbEntities.SaveChanges()

            Next

            ' Stamped once after the loop, even when both lists were empty; Single requires
            ' exactly one Sync row with id "Sucursales".
            Dim lastSync As Sync = (From a In _dbEntities.Sync
                                    Where a.IdSync = "Sucursales"
                                    Select a).Single()

            lastSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            lastSync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario

            _dbEntities.SaveChanges()

        End Sub

    End Class
End Namespace
