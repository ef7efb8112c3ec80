' Minimal pair of a sync id and a non-nullable update date.
Namespace Models
Public Class SyncModel2
  Public Property IdSync As String
  Public Property FechaUpdate As Date
End Class
End Namespace
