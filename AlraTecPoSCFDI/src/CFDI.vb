Imports System.Globalization

''' <summary>
''' CFDI 3.3 invoicing through the PAC (the stamping and cancelling service).
''' </summary>
Public Class CFDI

    ''' <summary>
    ''' Seals and stamps comp at the PAC with the account usuario/pwd, and writes the stamped XML
    ''' and its PDF as ruta\archivo.xml and ruta\archivo.pdf.
    ''' </summary>
    Public Shared Function Timbrar(comp As Comprobante, info As InfAdicional, ruta As String, archivo As String, usuario As String, pwd As String) As TimbradoModel
        Return Timbrado.Timbrar(Timbrado.Serializar(comp, "cfdi", Comprobante.Cfd), info, ruta, archivo, usuario, pwd)
    End Function

    ''' <summary>
    ''' Cancels a stamped invoice at the PAC. No replacement invoice is named, so the SAT reason is
    ''' 02 (issued with errors, without relation). Any failure comes back as Valido = False with
    ''' the reason in Msg.
    ''' </summary>
    Public Shared Function Cancelar(f As FacturaPorCancelarModel, usuario As String, pwd As String) As CancelacionModel
        Dim resultado As New CancelacionModel
        Try
            Dim factura As New wsCancelacion.facturaCancelaRequest With {
                .uuid = f.UUID,
                .rfcEmisor = f.RFCEmisor,
                .rfcReceptor = f.RFCReceptor,
                .total = f.Total.ToString("0.00", CultureInfo.InvariantCulture),
                .motivo = "02"
            }
            Dim resp = New wsCancelacion.WSCancelacionesImpService().cancelarComprobantes(usuario, pwd, f.RFCEmisor, {factura}, Nothing, Nothing)
            resultado.Valido = resp.valido
            resultado.Msg = resp.mensaje
            Dim estatus = resp.estatusUuids?.FirstOrDefault(Function(e) e IsNot Nothing AndAlso e.uuid = f.UUID)
            If estatus IsNot Nothing Then
                resultado.AcuseCancelacion = estatus.acuseCancela
                resultado.AcuseConsultaEstatus = estatus.acuseConsultaEstatus
            End If
        Catch ex As Exception
            resultado.Valido = False
            resultado.Msg = ex.Message
        End Try
        Return resultado
    End Function

    ''' <summary>The stamping service's address from the settings.</summary>
    Public Shared Function GetWebServiceTimbradoURL() As String
        Return My.Settings.AlraTec_PoS_CFDI_wsTimbrado_WSTimbradoRFCImpService
    End Function

End Class
