' Builds the additional-information block attached to a version 4 invoice: receptor and emitter
' addresses, sale data and an email legend. Receptor fields come from the invoice, with colonia,
' municipio, estado and pais names looked up by id in the database context. The emitter address
' comes from the invoice's branch. The email text is a server template file whose placeholders are
' filled with invoice and branch values. The result is only returned; nothing is saved.
Imports System.Data.Entity
Imports System.IO
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity.Core.Objects
Imports System.Web
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity.SqlServer
Imports SKIA.FuncionesComunes.v14
Imports SKIA.PrintTicket
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

#Region "v4"
#Region "Info Adicional"

        Public Function generarXMLInfoAdicional_v4(fac As Factura) As CFDI_v4.InfAdicional
            Dim di As New CFDI_v4.InfAdicional
            Dim dr As New CFDI_v4.InfAdicionalDomicilioReceptor
            With dr
                .calle = fac.ReceptorDireccion
                .codigoPostal = fac.ReceptorCodigoPostal
                .noExterior = fac.ReceptorNumeroExterior
                'Colonia
                If fac.ReceptorIdColonia IsNot Nothing Then
                    ' The colonia must match both the id and the receptor postal code, so an id
                    ' under another postal code gives Nothing; the ?. on the next line keeps that
                    ' Nothing instead of throwing.
                    .colonia = (From c As Colonia In _dbEntities.Colonia Where c.IdColonia = fac.ReceptorIdColonia AndAlso c.CodigoPostal = fac.ReceptorCodigoPostal Select c.Nombre).FirstOrDefault
                    .colonia = .colonia?.ToUpper
                Else
                    ' Without a colonia id, the free-text colonia is used, uppercased.
                    .colonia = fac.ReceptorColonia?.ToUpper
                End If
                ' FirstOrDefault leaves municipio, estado and pais as Nothing when the id is empty
                ' or not found.
                .municipio = (From c As Municipio In _dbEntities.Municipio Where c.IdMunicipio = fac.ReceptorIdMunicipio Select c.Nombre).FirstOrDefault
                .estado = (From c As Estado In _dbEntities.Estado Where c.IdEstado = fac.ReceptorIdEstado Select c.Nombre).FirstOrDefault
                .pais = (From c As Pais In _dbEntities.Pais Where c.IdPais = fac.ReceptorIdPais Select c.Nombre).FirstOrDefault
            End With
            di.DomicilioReceptor = dr
            Dim de As New CFDI_v4.InfAdicionalDomicilioEmisor
            ' Single throws unless exactly one branch matches the invoice. The projection reads
            ' the municipio, estado and pais names through navigation properties in the same
            ' query.
            Dim sucursal As SucursalModel = (From suc As Sucursal In _dbEntities.Sucursal Where suc.IdSucursal = fac.IdSucursal
                                             Select New SucursalModel With {.Nombre = suc.Nombre,
                                                                            .Calle = suc.Calle, .CodigoPostal = suc.CodigoPostal,
                                                                            .NumeroExterior = suc.NumeroExterior, .NumeroInterior = suc.NumeroInterior,
                                                                            .IdColonia = suc.IdColonia, .IdMunicipio = suc.IdMunicipio, .MunicipioTxt = suc.Municipio.Nombre,
                                                                            .IdEstado = suc.IdEstado, .EstadoTxt = suc.Estado.Nombre,
                                                                            .IdPais = suc.IdPais, .PaisTxt = suc.Pais.Nombre}).Single
            With de
                ' The branch street must be non-null here, since ToUpper is called without ?.
                .calle = sucursal.Calle.ToUpper
                ' For exterior "12" and interior "b" this gives "12 INT. B"; with no interior it
                ' gives just "12".
                .noExterior = $"{sucursal.NumeroExterior}{If(sucursal.NumeroInterior IsNot Nothing, $" Int. {sucursal.NumeroInterior}", "")}".ToUpper
                ' Uses the same id plus postal-code match as the receptor colonia.
                .colonia = (From c As Colonia In _dbEntities.Colonia Where c.IdColonia = sucursal.IdColonia And c.CodigoPostal = sucursal.CodigoPostal Select c.Nombre).FirstOrDefault
                .colonia = .colonia?.ToUpper
                .codigoPostal = sucursal.CodigoPostal
                .estado = sucursal.EstadoTxt
                .municipio = sucursal.MunicipioTxt
                .pais = sucursal.PaisTxt
            End With
            di.DomicilioEmisor = de
            Dim v As New CFDI_v4.InfAdicionalVenta
            With v
                .NoCliente = fac.IdCliente
                .Notas = ""
                .Idpdf = "PLS_I"
                .OC = ""
                ' Vencimiento is the current date formatted as day/month/year, not a value read
                ' from the invoice.
                .Vencimiento = Today.ToString("dd/MM/yyyy")
                .ExpedidoEn = sucursal.MunicipioTxt
            End With
            di.Venta = v

            Dim ic As New CFDI_v4.InfAdicionalCorreos
            With ic
                ' The template is read from disk on every call through the current HTTP context,
                ' so this needs an active request and an existing file.
                Dim body As String = File.ReadAllText(HttpContext.Current.Server.MapPath("~/email/Factura.v01.txt"))
                ' Replace substitutes every occurrence of a placeholder; any placeholder not
                ' listed here stays in the text literally.
                body = body.Replace("<<ReceptorRazonSocial>>", fac.ReceptorRazonSocial)
                body = body.Replace("<<Folio>>", fac.Folio)
                body = body.Replace("<<SucursalTxt>>", sucursal.Nombre.ToUpper)
                body = body.Replace("<<MunicipioTxt>>", sucursal.MunicipioTxt)
                body = body.Replace("<<EstadoTxt>>", sucursal.EstadoTxt)
                .Leyenda = body
            End With
            di.Correos = ic

            Return di
        End Function

#End Region
#End Region
    End Class
End Namespace
