Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net.Mail
Imports System.Data.Entity.Core.Objects
Imports AlraTec.PoS.WebAPI.WebApiApplication

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

        ''' <summary>
        ''' Builds the additional invoice data from the customer's and the issuing branch's
        ''' addresses, the sale details and the filled email text.
        ''' </summary>
        Public Function generarXMLInfoAdicional(fac As Factura) As InfAdicional
            ' The result is built in four independent parts (receptor address, emitter address,
            ' sale data and email text), and each part is assigned to info as soon as it is
            ' filled.
            Dim info As New InfAdicional

            Dim domrec As New InfAdicionalDomicilioReceptor
            With domrec
                ' Street, postal code and exterior number are copied as stored, without
                ' upper-casing, while the emitter's street and number below are upper-cased.
                .calle = fac.ReceptorDireccion
                .codigoPostal = fac.ReceptorCodigoPostal
                .noExterior = fac.ReceptorNumeroExterior
                If fac.ReceptorIdColonia IsNot Nothing Then
                    ' The neighbourhood must match both the id and the customer's postal code.
                    .colonia = (From c In _dbEntities.Colonia
                                Where c.IdColonia = fac.ReceptorIdColonia AndAlso c.CodigoPostal = fac.ReceptorCodigoPostal
                                Select c.Nombre).FirstOrDefault

                    ' The null-conditional keeps colonia as Nothing when no row matches both the
                    ' id and the postal code, so a mismatch leaves the field empty and does not
                    ' throw.
                    .colonia = .colonia?.ToUpper
                Else
                    ' With no colony id, the invoice's free-text colony is used. It is upper-cased
                    ' when present and stays Nothing otherwise.
                    .colonia = fac.ReceptorColonia?.ToUpper
                End If

                ' Municipality, state and country are each looked up by id. FirstOrDefault yields
                ' Nothing when the id has no row, so these fields can end up empty without raising
                ' an error.
                .municipio = (From c In _dbEntities.Municipio
                             Where c.IdMunicipio = fac.ReceptorIdMunicipio
                             Select c.Nombre).FirstOrDefault
                .estado = (From c In _dbEntities.Estado
                            Where c.IdEstado = fac.ReceptorIdEstado
                            Select c.Nombre).FirstOrDefault
                .pais = (From c In _dbEntities.Pais
                          Where c.IdPais = fac.ReceptorIdPais
                          Select c.Nombre).FirstOrDefault
            End With
            info.DomicilioReceptor = domrec

            Dim domemi As New InfAdicionalDomicilioEmisor
            ' Single throws unless exactly one branch has the invoice's IdSucursal, so every later
            ' step can rely on sucursal.
            Dim sucursal = (From s In _dbEntities.Sucursal
                        Where s.IdSucursal = fac.IdSucursal
                        Select New SucursalModel With {
                            .Nombre = s.Nombre,
                            .Calle = s.Calle,
                            .CodigoPostal = s.CodigoPostal,
                            .NumeroExterior = s.NumeroExterior,
                            .NumeroInterior = s.NumeroInterior,
                            .IdColonia = s.IdColonia,
                            .IdMunicipio = s.IdMunicipio,
                            .MunicipioTxt = s.Municipio.Nombre,
                            .IdEstado = s.IdEstado,
                            .EstadoTxt = s.Estado.Nombre,
                            .IdPais = s.IdPais,
                            .PaisTxt = s.Pais.Nombre
                        }).Single
            With domemi
                .calle = sucursal.Calle.ToUpper
                ' Interior number is appended only when present, and the whole result is
                ' upper-cased: "12" and "b" give "12 INT. B".
                .noExterior = String.Concat(sucursal.NumeroExterior, If(sucursal.NumeroInterior IsNot Nothing, " Int. " & sucursal.NumeroInterior, "")).ToUpper
                ' The first lookup requires both the branch's colony id and its postal code, as
                ' for the receptor.
                .colonia = (From c In _dbEntities.Colonia
                            Where c.IdColonia = sucursal.IdColonia And c.CodigoPostal = sucursal.CodigoPostal
                            Select c.Nombre).FirstOrDefault
                ' If no colony matches both values, the lookup is retried with the id alone. A
                ' branch whose postal code disagrees with its colony record still gets a colony
                ' name this way.
                If .colonia Is Nothing Then
                    .colonia = (From c In _dbEntities.Colonia
                                Where c.IdColonia = sucursal.IdColonia
                                Select c.Nombre).FirstOrDefault
                End If
                ' There is no null-conditional here. If neither lookup finds a row, calling
                ' ToUpper on Nothing throws, so the branch's colony id must exist in Colonia.
                .colonia = .colonia.ToUpper
                .codigoPostal = sucursal.CodigoPostal
                ' State, municipality and country names are used as stored, not upper-cased like
                ' the street.
                .estado = sucursal.EstadoTxt
                .municipio = sucursal.MunicipioTxt
                .pais = sucursal.PaisTxt
            End With
            info.DomicilioEmisor = domemi

            Dim vta As New InfAdicionalVenta
            With vta
                ' The customer number is the invoice's own client id. The global builders take it
                ' from configuration instead.
                .NoCliente = fac.IdCliente
                .Notas = ""
                .Idpdf = "PLS_I"
                .OC = ""
                ' Due date is always the issue day, in server local time, formatted
                ' day/month/year.
                .Vencimiento = Today.ToString("dd/MM/yyyy")
            End With
            ' ExpedidoEn is the branch's municipality name, the same value the global builders
            ' assign inside their With block.
            vta.ExpedidoEn = sucursal.MunicipioTxt
            info.Venta = vta

            Dim correos As New InfAdicionalCorreos
            With correos
                ' HttpContext.Current only exists during a request, so this method needs one; the
                ' template is read from disk on every call.
                Dim leyenda As String = File.ReadAllText(HttpContext.Current.Server.MapPath("~/email/Factura.v01.txt"))
                ' Replace is case-sensitive and substitutes every occurrence of each placeholder.
                leyenda = leyenda.Replace("<<ReceptorRazonSocial>>", fac.ReceptorRazonSocial)
                leyenda = leyenda.Replace("<<Folio>>", fac.Folio)
                ' Of the substituted values, only the branch name is upper-cased. The receptor
                ' name, folio, municipality and state go in as stored.
                leyenda = leyenda.Replace("<<SucursalTxt>>", sucursal.Nombre.ToUpper)
                leyenda = leyenda.Replace("<<MunicipioTxt>>", sucursal.MunicipioTxt)
                leyenda = leyenda.Replace("<<EstadoTxt>>", sucursal.EstadoTxt)
                .Leyenda = leyenda
            End With
            info.Correos = correos

            Return info
        End Function

        ''' <summary>
        ''' CFDI 3.3 twin of generarXMLInfoAdicionalGlobal_v4: the global invoice's receptor has the
        ''' fixed city, state and country, the client is "FacturaGlobalCliente" from allConfig, and
        ''' the emitter address and email text are built as in generarXMLInfoAdicional.
        ''' </summary>
        Public Function generarXMLInfoAdicionalGlobal(ByVal fac As Factura, ByVal allConfig As List(Of ConfiguracionModel)) As InfAdicional
            Dim info As New InfAdicional

            ' The receptor gets no street or colony. Number and postal code are explicitly
            ' Nothing, and city, state and country are fixed upper-case strings that do not depend
            ' on the invoice.
            Dim domrec As New InfAdicionalDomicilioReceptor
            domrec.noExterior = Nothing
            domrec.codigoPostal = Nothing
            domrec.municipio = "SALTILLO"
            domrec.estado = "COAHUILA"
            domrec.pais = "MEXICO"
            info.DomicilioReceptor = domrec

            ' This projection fills fewer fields than the one in generarXMLInfoAdicional. The
            ' municipality, state and country ids are left unset, and only their names are read.
            ' The lookup sits outside the Try, so a missing or duplicated branch throws its own
            ' exception.
            Dim sucursal = (From s In _dbEntities.Sucursal
                            Where s.IdSucursal = fac.IdSucursal
                            Select New SucursalModel With {
                                .Nombre = s.Nombre,
                                .Calle = s.Calle,
                                .CodigoPostal = s.CodigoPostal,
                                .NumeroExterior = s.NumeroExterior,
                                .NumeroInterior = s.NumeroInterior,
                                .IdColonia = s.IdColonia,
                                .MunicipioTxt = s.Municipio.Nombre,
                                .EstadoTxt = s.Estado.Nombre,
                                .PaisTxt = s.Pais.Nombre
                            }).Single
            Dim domemi As New InfAdicionalDomicilioEmisor
            ' The Try covers only the emitter address. Any exception inside it, such as a null
            ' street, is replaced by one fixed message, and the original exception is not attached
            ' as the inner exception.
            Try
                With domemi
                    .calle = sucursal.Calle.ToUpper
                    .noExterior = String.Concat(sucursal.NumeroExterior, If(sucursal.NumeroInterior IsNot Nothing, " Int. " & sucursal.NumeroInterior, "")).ToUpper
                    .colonia = (From c In _dbEntities.Colonia
                                Where c.IdColonia = sucursal.IdColonia And c.CodigoPostal = sucursal.CodigoPostal
                                Select c.Nombre).FirstOrDefault
                    ' A colony that matches no row with both the id and the postal code stays
                    ' Nothing here. Unlike generarXMLInfoAdicional, there is no retry by id alone.
                    .colonia = .colonia?.ToUpper
                    .codigoPostal = sucursal.CodigoPostal
                    .estado = sucursal.EstadoTxt
                    .municipio = sucursal.MunicipioTxt
                    .pais = sucursal.PaisTxt
                End With
                info.DomicilioEmisor = domemi
            Catch ex As Exception
                Throw New Exception("-------Existe un error en los datos del domicilio del emisor / sucursal--------")
            End Try

            Dim vta As New InfAdicionalVenta
            With vta
                ' Single requires exactly one "FacturaGlobalCliente" entry in allConfig, and none
                ' or several throw. This lookup is outside the Try, so its exception is not
                ' replaced by the fixed message.
                .NoCliente = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalCliente" Select p.Valor).Single
                .Notas = ""
                .Idpdf = "PLS_I"
                .OC = ""
                .Vencimiento = Today.ToString("dd/MM/yyyy")
                .ExpedidoEn = sucursal.MunicipioTxt
            End With
            info.Venta = vta

            Dim correos As New InfAdicionalCorreos
            ' In this builder the recipient list is a fixed value, whereas generarXMLInfoAdicional
            ' leaves correos unset.
            correos.correos = "facturacion@empresa.example"
            ' The same template and placeholders as in generarXMLInfoAdicional are used, so the
            ' global email text differs only by the invoice's receptor name and folio and by the
            ' branch data.
            Dim leyenda As String = File.ReadAllText(HttpContext.Current.Server.MapPath("~/email/Factura.v01.txt"))
            leyenda = leyenda.Replace("<<ReceptorRazonSocial>>", fac.ReceptorRazonSocial)
            leyenda = leyenda.Replace("<<Folio>>", fac.Folio)
            leyenda = leyenda.Replace("<<SucursalTxt>>", sucursal.Nombre.ToUpper)
            leyenda = leyenda.Replace("<<MunicipioTxt>>", sucursal.MunicipioTxt)
            leyenda = leyenda.Replace("<<EstadoTxt>>", sucursal.EstadoTxt)
            correos.Leyenda = leyenda
            info.Correos = correos

            Return info
        End Function

    End Class
End Namespace
