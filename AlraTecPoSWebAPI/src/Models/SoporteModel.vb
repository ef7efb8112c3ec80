' Carries a single Texto string as a model, with no logic.
Namespace Models
  Public Class SoporteModel
    Public Property Texto As String

  End Class
End Namespace
