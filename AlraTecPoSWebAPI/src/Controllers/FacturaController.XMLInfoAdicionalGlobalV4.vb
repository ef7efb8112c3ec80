' Builds the additional-information block for a global invoice from a Factura and the
' configuration list. The receptor address uses fixed values. The emisor address comes from the
' branch row matched by fac.IdSucursal. The sale section takes its customer number from the
' "FacturaGlobalCliente" configuration entry. The email legend is a template file whose
' placeholders are filled from the invoice and branch. The method needs an active HTTP request,
' exactly one matching branch and exactly one matching configuration entry.
Imports System.Data.Entity
Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports Flurl
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json
Imports System.Web.Http.Results.NegotiatedContentResult(Of System.Collections.Generic.List(Of AlraTec.PoS.WebAPI.Models.SucursalModel))
Imports AlraTec.PoS.CFDI_v4
Imports System.Web.Http.Results

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

#Region "Declaraciones"

#End Region

        Public Function generarXMLInfoAdicionalGlobal_v4(ByVal fac As Factura, ByVal allConfig As List(Of ConfiguracionModel)) As InfAdicional

            Dim infoAdicional = New InfAdicional()
            '--------------------DOmicilioReceptor--------------
            Dim ied = New InfAdicionalDomicilioReceptor

            ' The receptor's exterior number and postal code stay Nothing, and its location is
            ' always the same fixed municipality, state and country.
            ied.noExterior = Nothing
            ied.codigoPostal = Nothing
            ied.municipio = "SALTILLO"
            ied.estado = "COAHUILA"
            ied.pais = "MEXICO"
            infoAdicional.DomicilioReceptor = ied

            '-----------------------DomicilioEmisor----------
            Dim suc = (From s In _dbEntities.Sucursal
                Where s.IdSucursal = fac.IdSucursal
                Select New SucursalModel() With {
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
            Dim ide = New InfAdicionalDomicilioEmisor()
            ' Any error while filling the emisor address, such as a null Calle hitting ToUpper, is
            ' rethrown as a generic exception without the original as inner exception.
            Try

                With ide
                    .calle = suc.Calle.ToUpper()
                    ' The interior number is appended only when it is not Nothing, so exterior
                    ' "12" with interior "b" gives "12 INT. B", and exterior "12" with no interior
                    ' gives "12".
                    .noExterior = String.Concat(suc.NumeroExterior, If(suc.NumeroInterior IsNot Nothing, String.Concat(" Int. ", suc.NumeroInterior), "")).ToUpper()
                    ' Colony must match both the branch's colony id and postal code; with no match
                    ' this yields Nothing and the colony stays empty.
                    .colonia = (From c In _dbEntities.Colonia
                        Where c.IdColonia = suc.IdColonia And c.CodigoPostal = suc.CodigoPostal
                        Select c.Nombre).FirstOrDefault
                    ' The null-conditional call keeps colonia as Nothing when no colony matched,
                    ' rather than throwing.
                    .colonia = .colonia?.ToUpper()
                    .codigoPostal = suc.CodigoPostal
                    .estado = suc.EstadoTxt
                    .municipio = suc.MunicipioTxt
                    .pais = suc.PaisTxt

                End With
                infoAdicional.DomicilioEmisor = ide
            Catch ex As Exception
                Throw New Exception("-------Existe un error en los datos del domicilio del emisor / sucursal--------")
            End Try

            '--------------------informacion de la venta necesaria para imprimir el ticket--------
            Dim infoVenta = New InfAdicionalVenta()
            With infoVenta
                ' Single throws if the "FacturaGlobalCliente" entry is missing or appears more
                ' than once.
                .NoCliente = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalCliente" Select p.Valor).Single
                .Notas = ""
                .Idpdf = "PLS_I"
                .OC = ""
                ' The due date is the server's current date, formatted as two-digit day, two-digit
                ' month and four-digit year.
                .Vencimiento = Today.ToString("dd/MM/yyyy")
                .ExpedidoEn = suc.MunicipioTxt
            End With
            infoAdicional.Venta = infoVenta

            '----------seccion para los correos a los que se envia ----------
            Dim correo As New InfAdicionalCorreos
            correo.correos = "facturacion@empresa.example"
            With correo
                Dim email As String
                ' The template is read from disk on every call, and MapPath depends on
                ' HttpContext.Current, so this fails outside a web request.
                email = File.ReadAllText(HttpContext.Current.Server.MapPath("~/email/Factura.v01.txt"))
                ' Replace substitutes every occurrence of the placeholder in the template.
                email = email.Replace("<<ReceptorRazonSocial>>", fac.ReceptorRazonSocial)
                email = email.Replace("<<Folio>>", fac.Folio)

                ' This line is outside the Try, so a branch with a null Nombre throws a
                ' NullReferenceException here rather than the emisor-address message.
                email = email.Replace("<<SucursalTxt>>", suc.Nombre.ToUpper())
                email = email.Replace("<<MunicipioTxt>>", suc.MunicipioTxt)
                email = email.Replace("<<EstadoTxt>>", suc.EstadoTxt)

                .Leyenda = email
            End With
            infoAdicional.Correos = correo

            Return infoAdicional
        End Function

    End Class

End Namespace
