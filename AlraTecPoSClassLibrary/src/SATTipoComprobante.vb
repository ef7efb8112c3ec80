''' <summary>
''' Plain catalog row with string key IdTipoComprobante, Nombre and IdStatus, and no related
''' collections.
''' </summary>
Public Class SATTipoComprobante

    Public Property IdTipoComprobante As String

    Public Property Nombre As String

    Public Property IdStatus As String

End Class
