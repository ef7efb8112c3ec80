Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Stamping through the PAC, shared by the CFDI 3.3 and 4.0 facades (AlraTecPoSCFDIv4 compiles
''' this file too, against its own proxy and models).
''' </summary>
Friend Module Timbrado

    Private ReadOnly Tfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"

    ''' <summary>
    ''' UTF-8 XML of obj, its root namespace bound to prefijo (none: no namespace declarations).
    ''' </summary>
    Friend Function Serializar(obj As Object, Optional prefijo As String = "", Optional ns As String = "") As String
        Dim nss As New XmlSerializerNamespaces
        nss.Add(prefijo, ns)
        Using ms As New MemoryStream
            Using w = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                Call New XmlSerializer(obj.GetType).Serialize(w, obj, nss)
            End Using
            Return Encoding.UTF8.GetString(ms.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' Sends the CFDI and its additional data to the PAC, which seals and stamps it. A stamped
    ''' CFDI is written to ruta\archivo.xml and its printed form to ruta\archivo.pdf. Any failure,
    ''' the PAC's refusal included, comes back as Valido = False with the reason in Msg.
    ''' </summary>
    Friend Function Timbrar(xml As String, info As InfAdicional, ruta As String, archivo As String, usuario As String, pwd As String) As TimbradoModel
        Dim resultado As New TimbradoModel
        Try
            Dim ws As New wsTimbrado.WSTimbradoRFCImpService
            Dim resp = ws.timbrarComprobanteCorreo(xml, usuario, pwd, info.Correos?.correos, Serializar(info))
            resultado.Valido = resp.valido
            resultado.UUID = resp.uuid
            resultado.Msg = If(resp.codigoError Is Nothing, resp.mensaje, resp.codigoError & " - " & resp.mensaje)
            If resp.valido Then
                Dim timbre = XDocument.Parse(resp.xmlString).Descendants(Tfd + "TimbreFiscalDigital").Single
                resultado.FechaTimbrado = Date.Parse(timbre.@FechaTimbrado, CultureInfo.InvariantCulture)
                resultado.SelloCFD = timbre.@SelloCFD
                Directory.CreateDirectory(ruta)
                File.WriteAllText(Path.Combine(ruta, archivo & ".xml"), resp.xmlString)
                If resp.timbreBytes IsNot Nothing Then File.WriteAllBytes(Path.Combine(ruta, archivo & ".pdf"), resp.timbreBytes)
            End If
        Catch ex As Exception
            resultado.Valido = False
            resultado.Msg = ex.Message
        End Try
        Return resultado
    End Function

End Module
