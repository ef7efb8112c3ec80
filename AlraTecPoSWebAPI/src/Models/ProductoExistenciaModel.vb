' Carries one product's stock view for a branch as a flat record of auto-implemented properties.
' It holds identifiers and texts for product, category, segment and branch, current thresholds and
' Temporada level triples, and five numbered day slots of counts. Day data is spread across
' parallel DiaN properties rather than a collection. No property validates, derives or links to
' another, so unset Integers read 0, Strings Nothing, Kit False and Fecha the Date default.
Namespace Models

    Public Class ProductoExistenciaModel

        Public Property IdProducto() As Integer
        Public Property ProductoTxt() As String
        Public Property CodigoProducto() As String

        Public Property IdCategoria() As String
        Public Property CategoriaTxt() As String
        ''' <summary>
        ''' OrdenCategoria and OrdenTipoSegmento are plain Integers beside their String ids and
        ''' default to 0 when unset.
        ''' </summary>
        Public Property OrdenCategoria() As Integer

        Public Property IdTipoSegmento() As String
        Public Property TipoSegmentoTxt() As String
        Public Property OrdenTipoSegmento() As Integer

        ''' <summary>
        ''' CodigoProductoKit and Kit are independent: setting one does not change the other.
        ''' </summary>
        Public Property CodigoProductoKit() As String
        Public Property Kit() As Boolean

        Public Property IdSucursal() As String
        Public Property SucursalTxt() As String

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

        ''' <summary>
        ''' Fecha and FechaTxt are separate values; nothing here keeps the text in step with the
        ''' Date.
        ''' </summary>
        Public Property Fecha() As Date
        Public Property FechaTxt() As String

        ''' <summary>
        ''' The numeric suffix ties properties into one day: FechaDiaTxtN, CantidadExistenciasDiaN,
        ''' CantidadMaxDiaN, CantidadMedDiaN and CantidadMinDiaN all describe day N. The count is
        ''' fixed at five; a sixth day would need a new property in each of the five groups.
        ''' </summary>
        Public Property FechaDiaTxt1() As String
        Public Property FechaDiaTxt2() As String
        Public Property FechaDiaTxt3() As String
        Public Property FechaDiaTxt4() As String
        Public Property FechaDiaTxt5() As String

        Public Property CantidadExistenciasDia1() As Integer
        Public Property CantidadExistenciasDia2() As Integer
        Public Property CantidadExistenciasDia3() As Integer
        Public Property CantidadExistenciasDia4() As Integer
        Public Property CantidadExistenciasDia5() As Integer

        Public Property CantidadMaxDia1() As Integer
        Public Property CantidadMaxDia2() As Integer
        Public Property CantidadMaxDia3() As Integer
        Public Property CantidadMaxDia4() As Integer
        Public Property CantidadMaxDia5() As Integer

        Public Property CantidadMedDia1() As Integer
        Public Property CantidadMedDia2() As Integer
        Public Property CantidadMedDia3() As Integer
        Public Property CantidadMedDia4() As Integer
        Public Property CantidadMedDia5() As Integer

        Public Property CantidadMinDia1() As Integer
        Public Property CantidadMinDia2() As Integer
        Public Property CantidadMinDia3() As Integer
        Public Property CantidadMinDia4() As Integer
        Public Property CantidadMinDia5() As Integer

    End Class

End Namespace
