''' <summary>
''' Holds a log header with a business object, document number, comments, journal memo, source
''' warehouse and two dates. [Date] is bracketed because Date is a Visual Basic keyword. Its
''' LogSAPItem lines start as an empty HashSet.
''' </summary>
Public Class LogSAP
    Public Property IdLogSAP As Integer
    Public Property BusinessObject As String
    Public Property [Date] As Date
    Public Property DocNum As String
    Public Property Comments As String
    Public Property JournalMemo As String
    Public Property FromWarehouse As String
    Public Property Comentarios As String
    Public Property Fecha As Date
    Public Overridable Property LogSAPItem As ICollection(Of LogSAPItem) = New HashSet(Of LogSAPItem)
End Class
