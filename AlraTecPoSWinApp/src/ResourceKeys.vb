Imports System.Resources

'''<summary>
'''  Contiene una clase fuertemente tipada de constantes de cadena.
'''</summary>
''' <summary>
''' Const values are compiled into every caller, so rebuild dependents after edits.
''' </summary>
Public Class ResourceKeys
    '''<summary>
    '''  Versión del sistema
    '''</summary>
    Public Const VERSION_SISTEMA As String = "v1.0.51"
End Class
