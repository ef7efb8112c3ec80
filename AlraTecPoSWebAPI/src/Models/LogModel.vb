Namespace Models

    ''' <summary>
    ''' Fecha keeps the value and FechaTxt2 the text form; they are set independently.
    ''' </summary>
    Public Class LogModel

        ''' <summary>
        ''' Detalle 
        ''' </summary>
        Public Property Detalle As String

        ''' <summary>
        ''' Fecha
        ''' </summary>
        Public Property Fecha As Date

        ''' <summary>
        ''' Fecha
        ''' </summary>
        Public Property FechaTxt2 As String

        ''' <summary>
        ''' Usuario
        ''' </summary>
        Public Property UsuarioTxt As String

    End Class

End Namespace
