' Header record linking an origin and a destination Almacen, a Sucursal and a Status. It carries
' creation, edit, reception and sync audit fields, and owns its product lines in
' TraspasoCVProducto.
Imports System.Collections.Generic


Partial Public Class TraspasoCV
    Public Sub New()
        Me.TraspasoCVProducto = New HashSet(Of TraspasoCVProducto)()
    End Sub

    Public Property IdTraspasoCV As Integer
    Public Property FechaTraspaso As Date
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property IdSucursal As String
    Public Property IdStatus As String
    Public Property SAPStockTransferDocNum As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    ''' <summary>
    ''' Creation fields are required, while the edit, reception and sync fields are nullable, so a
    ''' record can exist before any of those steps are set.
    ''' </summary>
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

    Public Overridable Property Almacen As Almacen
    Public Overridable Property Almacen1 As Almacen
    Public Overridable Property Status As Status
    Public Overridable Property TraspasoCVProducto As ICollection(Of TraspasoCVProducto)
    Public Overridable Property Sucursal As Sucursal

End Class
