' Stand-in for Texto of the maker's private library SKIA.FuncionesComunes (v14).
Imports System.Runtime.CompilerServices

Public Module Texto

    ''' <summary>
    ''' The text with its first letter in upper case ("lun." gives "Lun."); the rest is kept as is.
    ''' </summary>
    <Extension>
    Public Function MayusculaPrimerLetra(cadena As String) As String
        If String.IsNullOrEmpty(cadena) Then Return cadena
        Return Char.ToUpper(cadena(0)) & cadena.Substring(1)
    End Function

End Module
