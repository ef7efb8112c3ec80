''' <summary>
''' CFDI 4.0 invoicing through the PAC (the stamping service).
''' </summary>
Public Class CFDI_v4

    ''' <summary>
    ''' Seals and stamps comp at the PAC with the account usuario/pwd, and writes the stamped XML
    ''' and its PDF as ruta\archivo.xml and ruta\archivo.pdf.
    ''' </summary>
    Public Shared Function Timbrar(comp As Comprobante, info As InfAdicional, ruta As String, archivo As String, usuario As String, pwd As String) As TimbradoModel
        Return Timbrado.Timbrar(Timbrado.Serializar(comp, "cfdi", Comprobante.Cfd), info, ruta, archivo, usuario, pwd)
    End Function

End Class
