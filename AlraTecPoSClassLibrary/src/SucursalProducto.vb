''' <summary>
''' Plain data holder linking one product to one branch and one status by id, with maximum, middle
''' and minimum levels, six season-specific levels, audit fields and related-object properties.
''' </summary>
Public Class SucursalProducto
#Region "Campos de Tabla"
    Public Property IdSucursalProducto As Integer
    Public Property Fecha As DateTime
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property IdSucursal As String
    Public Property IdStatus As String
    Public Property Maximo As Integer
    Public Property Medio As Integer
    Public Property Minimo As Integer
    ''' <summary>
    ''' Creation and edit dates are nullable, so unset values stay Nothing, while Fecha defaults to
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property FechaCreacion As Nullable(Of DateTime)
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String
    Public Property TemporadaAltaNivelAlto As Integer
    Public Property TemporadaAltaNivelMedio As Integer
    Public Property TemporadaAltaNivelBajo As Integer
    Public Property TemporadaBajaNivelAlto As Integer
    Public Property TemporadaBajaNivelMedio As Integer
    Public Property TemporadaBajaNivelBajo As Integer
#End Region

#Region "Tablas de relación"
    ''' <summary>
    ''' Overridable lets derived types replace these related objects; nothing here keeps them
    ''' matched with the id fields.
    ''' </summary>
    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Producto As Producto
#End Region

End Class
