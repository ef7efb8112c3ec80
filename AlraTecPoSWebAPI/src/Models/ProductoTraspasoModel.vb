' Groups a product's identity, category, segment, status, order and transfer ids, quantities and
' tags into plain properties with no logic.
Imports AlraTec.PoS.ClassLibrary


Namespace Models

	Public Class ProductoTraspasoModel
		Property IdProducto As Int32

		Property ProductoTxt As String
		Property CodigoProducto As String

		Property IdCategoria As String
		Property CategoriaTxt As String
		Property OrdenCategoria As Int32

		Property IdTipoSegmento As String
		Property TipoSegmentoTxt As String
		Property OrdenTipoSegmento As Int32

		Property IdStatus As String
		Property StatusTxt As String

		Property IdAlmacen As String

		Property IdPedidoProducto As Int32
		Property IdPedido As Int32

		Property IdTraspasoPTProducto As Int32
		Property IdTraspasoPT As Int32

		Property IdTraspasoCVProducto As Int32
		Property IdTraspasoCV As Int32

		''' <summary>
		''' Unlike the Int32 transfer ids above, these are String, so unset means Nothing rather
		''' than 0.
		''' </summary>
		Property IdTraspasoSucursalProducto As String
		Property IdTraspasoSucursal As String

		Property Cantidad As Int32
		Property CantidadPedido As Int32
		Property CantidadTraspaso As Int32
		Property CantidadExistencias As Int32

		Property Recibido As Boolean
		Property CantidadRecibida As Int32

		Property Collapsed As Boolean
		''' <summary>
		''' Has no initializer, so AllTags stays Nothing until assigned; check it before iterating.
		''' </summary>
		Property AllTags As List(Of TagModel)

	End Class


End Namespace
