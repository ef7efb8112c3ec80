''' <summary>
''' Plain catalog row with string key IdImpuesto, Nombre and IdStatus, and no related collections.
''' </summary>
Public Class SATImpuesto

    Public Property IdImpuesto As String

    Public Property Nombre As String

    Public Property IdStatus As String

End Class
