' Defines a row type and a container that groups many lists of those rows together with a few
' nullable totals. Every list uses the same row shape, so one row type serves all the groupings.
Namespace Models
    Public Class CajaCorteDatosModel
        ''' <summary>
        ''' Most row fields are nullable and start as Nothing, so a missing value stays distinct
        ''' from zero.
        ''' </summary>
        Public Property Orden As Nullable(Of Integer)
        Public Property Seccion As String
        Public Property IdCajaCorte As Nullable(Of Integer)
        Public Property Descripcion As String
        Public Property Cantidad As Nullable(Of Double)
        Public Property Conteo As Nullable(Of Integer)
        Public Property Precio As Nullable(Of Double)
        Public Property Descuento As Nullable(Of Double)
        ''' <summary>
        ''' Total is a plain Double, so it reads 0 rather than Nothing when unset.
        ''' </summary>
        Public Property Total As Double
        Public Property PuntosCanjeados As Nullable(Of Integer)
        Public Property UsuarioTxt As String
    End Class

    Public Class CajaCorteTotalModel
        Public Property IdCajaCorte As Nullable(Of Integer)
        ''' <summary>
        ''' The list properties are not created here, so each is Nothing until a caller assigns it;
        ''' code reading them must check for Nothing before iterating.
        ''' </summary>
        Public Property TotalPorCategoria As List(Of CajaCorteDatosModel)
        Public Property TotalPTCompraVenta As List(Of CajaCorteDatosModel)
        Public Property TotalPorFormaDePago As List(Of CajaCorteDatosModel)
        Public Property TotalNetoEImpuestos As List(Of CajaCorteDatosModel)
        Public Property TotalPorProducto As List(Of CajaCorteDatosModel)
        Public Property TotalFinal As List(Of CajaCorteDatosModel)
        Public Property CancelacionesPorProducto As List(Of CajaCorteDatosModel)
        Public Property TotalPromociones As List(Of CajaCorteDatosModel)
        Public Property PromocionesPorProducto As List(Of CajaCorteDatosModel)
        Public Property SaldoInicial As Nullable(Of Double)
        Public Property Venta As Nullable(Of Double)
        Public Property SaldoFinal As Nullable(Of Double)
        ''' <summary>
        ''' The per-app sale amounts are nullable, so an absent amount stays distinct from a sale of
        ''' 0.
        ''' </summary>
        Public Property VentaUber As Nullable(Of Double)
        Public Property VentaRappi As Nullable(Of Double)
        Public Property VentaDidi As Nullable(Of Double)

        Public Property TotalPorAppReparto As List(Of CajaCorteDatosModel)
        Public Property TotalUberPorProducto As List(Of CajaCorteDatosModel)
        Public Property TotalRappiPorProducto As List(Of CajaCorteDatosModel)
        Public Property TotalDidiPorProducto As List(Of CajaCorteDatosModel)
        Public Property TotalFacturacion As List(Of CajaCorteDatosModel)
        Public Property TotalPorFidelidad As List(Of CajaCorteDatosModel)
    End Class
End Namespace
