' The stamped invoice to cancel.
Public Class FacturaPorCancelarModel
    Public Property UUID As String
    Public Property RFCEmisor As String
    Public Property RFCReceptor As String
    Public Property Total As Double
End Class
