' Computes a branch's stock per product as of the end of a given day by combining the latest
' finished physical count with the movements recorded after it. The method picks the count first
' and loads its counted lines through the entity context. It then runs a raw SQL sum of the later
' movements and merges the two lists by product id. Counted quantities are added onto the movement
' sums, and counted products without a nonzero movement sum are appended with the counted quantity
' alone. The shared context field _dbEntities serves both the LINQ queries and the raw SQL.
Imports System.Data
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits System.Web.Http.ApiController


        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Obtiene las existencias 
        ''' </summary>
        ''' <param name="idSucursal">Id de la sucursal</param>
        ''' <param name="idProducto">Id del producto</param>
        ''' <param name="codigoProducto">Código del producto</param>
        ''' <param name="fecha">Fecha para la que se requieren las existencias</param>
        ''' <returns>Modelo de existencias por producto</returns>
        ''' ------------------------------------------------------------------------------------------------
        Public Function getExistenciasDia(idSucursal As String, idProducto As Integer, codigoProducto As String, fecha As DateTime) As List(Of ProductoExistenciaModel)

            'Pasamos la fecha al día siguiente (para incluir lo que se pudiera haber vendido durante el día especificado)
            Dim fechaMovimiento As Date = New Date(fecha.AddDays(1).Year, fecha.AddDays(1).Month, fecha.AddDays(1).Day)

            'Obtenemos el último inventario tomado hasta la fecha (obtenemos vigente a la fecha)
            Dim ultimoInventario = (From i As ClassLibrary.SucursalInventario In _dbEntities.SucursalInventario
                                    Where If(i.FechaInventario < fechaMovimiento AndAlso
                                            i.IdSucursal = idSucursal AndAlso
                                            i.IdStatus = "TER", False)
                                    Order By i.FechaInventario Descending
                                    Select i).FirstOrDefault

            ' With no finished count before the cutoff, a placeholder with id 0 stands in. The SQL
            ' text and the parameter list below test that id to drop the lower date bound, so
            ' every movement before the cutoff is summed.
            If ultimoInventario Is Nothing Then
                ultimoInventario = New SucursalInventario
                ultimoInventario.IdSucursalInventario = 0
            End If

            'Recuperamos lo que hubiera de productos en el último conteo
            Dim existenciasUltimoConteo As List(Of InventarioTemporalModel)

            ' Only idProducto decides whether the count is filtered, and the filter itself
            ' compares codigoProducto. An idProducto of 0 loads every counted line of the chosen
            ' inventory.
            If idProducto = 0 Then
                existenciasUltimoConteo = (From invProducto As SucursalInventarioProducto In _dbEntities.SucursalInventarioProducto
                                           Where invProducto.IdSucursalInventario = ultimoInventario.IdSucursalInventario
                                           Select New InventarioTemporalModel With
                                                  {
                                                    .InventarioProducto = invProducto,
                                                    .Producto = invProducto.Producto
                                                  }).ToList
            Else
                existenciasUltimoConteo = (From invProducto As SucursalInventarioProducto In _dbEntities.SucursalInventarioProducto
                                           Where invProducto.IdSucursalInventario = ultimoInventario.IdSucursalInventario AndAlso
                                                 invProducto.CodigoProducto = codigoProducto
                                           Select New InventarioTemporalModel With
                                                  {
                                                    .InventarioProducto = invProducto,
                                                    .Producto = invProducto.Producto
                                                  }).ToList
            End If

            'Recupera las existencias actuales por castigo del conteo realizado a la fecha y los movimientos generados posteriormente
            Dim sqlBase As String

            ' The inner query sums, per product, the branch's movements that are newer than the
            ' count's date and older than the cutoff. Because those conditions sit in the ON
            ' clause of the LEFT JOIN, products without movements stay with ISNULL 0. The outer
            ' WHERE then drops every zero total, so such products return only through the count
            ' merge below. The count-date clause is added only when a real count exists, and the
            ' product clause only for a non-empty code.
            sqlBase =
                "SELECT tmp.IdProducto, tmp.CodigoProducto, tmp.ProductoTxt, 
									tmp.IdCategoria, tmp.CategoriaTxt, tmp.OrdenCategoria,
									tmp.IdStatus, tmp.CantidadExistencias
								 FROM 
									(
									SELECT p.IdProducto, p.CodigoProducto, p.Nombre as ProductoTxt, 
										p.IdCategoria, c.Nombre as CategoriaTxt, c.Orden as OrdenCategoria,
										p.IdStatus,
										ISNULL(SUM(m.Cantidad), 0) as CantidadExistencias
									FROM producto p
										JOIN categoria c ON p.IdCategoria = c.IdCategoria
										LEFT JOIN sucursalMovimiento m ON p.CodigoProducto = m.CodigoProducto 
											AND m.IdSucursal = @IdSucursal 
									" &
                    IIf(ultimoInventario.IdSucursalInventario = 0, "",
                       "       AND m.fechaCreacion > (SELECT FechaInventario 
								   FROM SucursalInventario 
								   WHERE IdSucursalInventario = @IdInventarioAnterior) -- Recupera movimientos posteriores al ultimo inventario
									") &
                    "
									AND m.fechaCreacion < @fecha 
									" &
                    IIf(codigoProducto <> "", " WHERE p.CodigoProducto = @CodigoProducto ", "") &
                    "
									GROUP BY p.IdProducto, p.CodigoProducto, p.Nombre, p.IdCategoria, c.Nombre, c.orden, p.IdStatus
									) tmp
								 WHERE tmp.CantidadExistencias <> 0"

            Dim parametros As New List(Of SqlParameter)

            ' Parameters mirror the optional clauses: @IdInventarioAnterior and @CodigoProducto
            ' are added under the same conditions that put them into the SQL text.
            parametros.Add(New SqlParameter("@IdSucursal", idSucursal))

            If ultimoInventario.IdSucursalInventario > 0 Then

                parametros.Add(New SqlParameter("@IdInventarioAnterior", ultimoInventario.IdSucursalInventario))

            End If

            parametros.Add(New SqlParameter("@fecha", fechaMovimiento))

            If codigoProducto <> "" Then

                parametros.Add(New SqlParameter("@CodigoProducto", codigoProducto))

            End If

            ' Columns are mapped by name onto ProductoExistenciaModel properties, so the aliases
            ' in the SELECT must match those property names.
            Dim existencias As List(Of ProductoExistenciaModel) = _dbEntities.Database.SqlQuery(Of ProductoExistenciaModel)(sqlBase, parametros.ToArray).ToList

            For Each existenciasProducto In existencias

                With existenciasProducto

                    ' Adds the counted quantity for the same product id, and DefaultIfEmpty makes
                    ' that sum 0 for products absent from the count. Example: a count of 10 and
                    ' movements summing to -3 give 7.
                    .CantidadExistencias += existenciasUltimoConteo.Where(Function(p) p.InventarioProducto.IdProducto = existenciasProducto.IdProducto).Select(Function(p) p.InventarioProducto.CantidadInventario).DefaultIfEmpty.Sum

                End With

            Next

            For Each inventarioItem In existenciasUltimoConteo

                ' Counted products missing from the SQL result, for instance because their
                ' movements net to zero, are added with the counted quantity as their whole stock.
                If Not (existencias.Where(Function(p) p.IdProducto = inventarioItem.InventarioProducto.IdProducto).Select(Function(p) p).Count > 0) Then

                    Dim nuevoProducto As New ProductoExistenciaModel

                    nuevoProducto.IdProducto = inventarioItem.InventarioProducto.IdProducto
                    nuevoProducto.CodigoProducto = inventarioItem.InventarioProducto.CodigoProducto
                    nuevoProducto.ProductoTxt = inventarioItem.Producto.Nombre
                    nuevoProducto.IdCategoria = inventarioItem.Producto.IdCategoria
                    ' OrdenCategoria is left unset on these rows, unlike the rows that come from
                    ' the SQL query.
                    nuevoProducto.CategoriaTxt = inventarioItem.Producto.Categoria.Nombre
                    nuevoProducto.IdStatus = inventarioItem.Producto.IdStatus
                    nuevoProducto.CantidadExistencias = inventarioItem.InventarioProducto.CantidadInventario

                    existencias.Add(nuevoProducto)

                End If

            Next

            'Si no se especificó un producto, se ponen las existencias ordenadas por código de producto
            If idProducto = 0 Then

                ' When a product is given, no sort is applied, so the SQL rows come first and the
                ' appended count rows follow them.
                existencias = (From a In existencias
                               Order By a.CodigoProducto).Select(Function(a) a).ToList

            End If

            For Each existencia In existencias

                ' Stamps the requested date on every row, not the next-day cutoff used for the
                ' queries.
                existencia.Fecha = fecha

            Next


            Return existencias

        End Function

    End Class

End Namespace
