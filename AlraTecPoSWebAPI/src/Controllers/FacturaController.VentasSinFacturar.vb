' Two token-protected GET endpoints report a branch's sales that have no invoice yet. The first
' finds the date of the oldest qualifying sale since the branch's latest global invoice, and falls
' back to today's date. The second checks the requested version and date arguments, then passes
' the listing to getAllVentasSinFacturar2 for "3.3" or getAllVentasSinFacturar4 for "4.0". Both
' use the shared _dbEntities context, and neither queries it until ValidateToken succeeds.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports System.Math
Imports System.Data.Entity
Imports SKIA.PrintTicket
Imports SKIA.FuncionesComunes.v14
Imports System.ServiceModel.Description
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports Flurl.Http
Imports AlraTec.PoS.CFDI_v4
Imports System.Data.Entity.SqlServer
Imports System.Collections.Generic
Imports System.Data.Entity.Core.Objects
Imports AlraTec.PoS.WebAPI.facturasDB
Imports System.Web.Configuration
Imports System.Data.Entity.Infrastructure
Imports System.InvalidCastException
Imports System.Net.Mail

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        <HttpGet()>
        <Route("factura/getVentaSinFacturarMasVieja/{idSucursal}/{token}")>
        Public Function getVentaSinFacturarMasVieja(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            ' The route text is rebuilt only for the error payload, so it echoes the token as
            ' received.
            Dim route = "factura/getVentaSinFacturarMasVieja/" & idSucursal & "/" & token
            Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            ' A failed check returns 401 before any database access.
            Dim tokenValidation = ValidateToken(token, True, ipAddress)
            If Not tokenValidation.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido"))
            End If
            Dim ventaMasVieja As DateTime?
            ' The latest global ("GLO") invoice of the branch, by FechaFinal, sets the lower bound
            ' of the sale search.
            Dim ultimaFacturaGlobal As Factura = (From f In _dbEntities.Factura
                                                       Where f.IdTipoFactura = "GLO" And f.IdSucursal = idSucursal
                                                       Order By f.FechaFinal Descending).FirstOrDefault()
            If ultimaFacturaGlobal IsNot Nothing Then
                ' A sale qualifies if it is collected, has all three channel flags False, and is
                ' not fully invoiced (Facturado False or a status other than "FAC"). Ordering by
                ' Ticket returns the lowest ticket's date, which need not be the earliest Fecha.
                ventaMasVieja = (From v In _dbEntities.Venta
                                 Where (v.Facturado = False Or v.IdStatusFactura <> "FAC") And
                                        v.IdSucursal = idSucursal And v.Cobrado = True And
                                        v.Uber = False And v.Rappi = False And v.Didi = False And v.Fecha >= ultimaFacturaGlobal.FechaFinal
                                 Order By v.Ticket
                                 Select v.Fecha).FirstOrDefault()
                ' No match, or a year before 2021 such as 2019, gives today at midnight instead.
                If Not ventaMasVieja.HasValue OrElse ventaMasVieja.Value.Year < 2021 Then
                    ventaMasVieja = New DateTime(Now.Year, Now.Month, Now.Day)
                Else
                    ' Drops the time of day so the client receives a plain date.
                    ventaMasVieja = New Date(ventaMasVieja.Value.Year, ventaMasVieja.Value.Month, ventaMasVieja.Value.Day)
                End If
            Else
                ' A branch with no global invoice yet also starts from today.
                ventaMasVieja = New DateTime(Now.Year, Now.Month, Now.Day)
            End If

            Dim ventaMasViejaStr As String = DateTimeToWebApp(ventaMasVieja.Value)

            Return Request.CreateResponse(HttpStatusCode.OK, ventaMasViejaStr)

        End Function


        <HttpGet()>
        <Route("factura/getAllVentasSinFacturar/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idTipoPago}/{version}/{año}/{idPeriodicidad}/{idMeses}/{token}")>
        Public Function getAllVentasSinFacturar(<FromUri> ByVal idSucursal As String, <FromUri> ByVal fechaInicialTxt As String, <FromUri> ByVal fechaFinalTxt As String, <FromUri> ByVal idTipoPago As String, <FromUri> ByVal version As String, <FromUri> ByVal año As String, <FromUri> ByVal idPeriodicidad As String, <FromUri> ByVal idMeses As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim route = "factura/getAllVentasSinFacturar/" & idSucursal & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & idTipoPago & "/" & version & "/" & año & "/" & idPeriodicidad & "/" & idMeses & "/" & token
            Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenValidation = ValidateToken(token, True, ipAddress)
            If Not tokenValidation.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido"))
            End If
            ' Version 3.3 needs both dates. A "-" in either one gets an empty list with status
            ' 200, not an error.
            If version = "3.3" And (fechaInicialTxt = "-" Or fechaFinalTxt = "-") Then
                Dim VentasSinFactura3 As List(Of VentaModel) = New List(Of VentaModel)
                Return Request.CreateResponse(HttpStatusCode.OK, VentasSinFactura3)
            End If

            Dim ventasAll As List(Of VentaModel) = New List(Of VentaModel)
            If version = "3.3" Then
                Dim fechaInicial = DateFromWebApp(fechaInicialTxt)
                ' The day after the final date is passed, so a final date of the 10th is sent as
                ' the 11th at midnight.
                Dim fechaFinal = DateFromWebApp(fechaFinalTxt).AddDays(1)
                ventasAll = getAllVentasSinFacturar2(idSucursal, fechaInicial, fechaFinal, idTipoPago)
            ElseIf version = "4.0" Then
                Dim fechaInicial As DateTime
                ' With "-", fechaInicial keeps DateTime's default value, and the period is given
                ' by año, idPeriodicidad and idMeses.
                If fechaInicialTxt <> "-" Then
                    fechaInicial = DateFromWebApp(fechaInicialTxt)
                End If
                ventasAll = getAllVentasSinFacturar4(idSucursal, idPeriodicidad, fechaInicial, año, idMeses, idTipoPago)
            End If

            ' Any other version string falls through and returns an empty list with 200.
            Return Request.CreateResponse(HttpStatusCode.OK, ventasAll)

        End Function

    End Class
End Namespace
