' Holds one product's stock settings at a branch as plain auto-implemented properties: identifiers
' with display texts, a current count, Max/Med/Min thresholds and a Bajo/Medio/Alto level triple
' for each of two Temporada groups. There is no logic, so each Integer starts at 0 and each String
' at Nothing until a caller assigns it.
Namespace Models

    Public Class ProductoExistenciaConfigModel

        ''' <summary>
        ''' IdProducto is the only Integer identifier; every other Id property here is a String.
        ''' </summary>
        Public Property IdProducto() As Integer
        Public Property ProductoTxt() As String
        Public Property CodigoProducto() As String
        Public Property IdCategoria() As String
        Public Property CategoriaTxt() As String
        Public Property IdAlmacen() As String
        Public Property IdSucursal() As String
        Public Property SucursalTxt() As String
        Public Property TipoStock() As String
        Public Property IdStatus() As String
        Public Property CantidadExistencias() As Integer
        Public Property CantidadMax() As Integer
        Public Property CantidadMed() As Integer
        Public Property CantidadMin() As Integer

        Public Property TemporadaAltaNivelBajo() As Integer
        Public Property TemporadaAltaNivelMedio() As Integer
        Public Property TemporadaAltaNivelAlto() As Integer

        Public Property TemporadaBajaNivelBajo() As Integer
        Public Property TemporadaBajaNivelMedio() As Integer
        Public Property TemporadaBajaNivelAlto() As Integer

    End Class

End Namespace
