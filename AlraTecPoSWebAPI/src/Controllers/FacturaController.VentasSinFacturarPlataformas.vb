' Handles an authenticated GET that collects a platform's unbilled sales for a set of branches and
' a date range, then prices every sale line for a platform invoice. After the token check, branch
' selectors are expanded into branch ids and the sales are loaded through
' getAllVentasSinFacturarPlataformas2. When a target invoice total is given, the PT surcharge is
' recomputed so that CV and PT lines together reach that target. Results are grouped per branch;
' line amounts are computed and rounded first, then summed into each sale and then into the
' branch. The sale and line objects are changed in place.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Namespace Controllers
	Partial Public Class FacturaController
		Inherits ApiController

		<HttpGet>
		<Route("factura/getAllVentasSinFacturarPlataformas/{idPlataforma}/{sucursalesTxt}/{fechaInicialTxt}/{fechaFinalTxt}/{comisionPT}/{comisionCV}/{totalFactura}/{token}")>
		Public Function getAllVentasSinFacturarPlataformas(<FromUri> ByVal idPlataforma As String,
														   <FromUri> ByVal sucursalesTxt As String,
														   <FromUri> ByVal fechaInicialTxt As String,
														   <FromUri> ByVal fechaFinalTxt As String,
														   <FromUri> ByVal comisionPT As Double,
														   <FromUri> ByVal comisionCV As Double,
														   <FromUri> ByVal totalFactura As Double,
														   <FromUri> ByVal token As String) As HttpResponseMessage

			' Within this method, this path is used only to identify the request in the error
			' body.
			Dim urlPath As String = "factura/getAllVentasSinFacturarPlataformas/" & idPlataforma & "/" & sucursalesTxt & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & comisionPT & "/" & comisionCV & "/" & token
			Dim clientIP = HttpContext.Current.Request.UserHostAddress

			Dim respValidacion = ValidateToken(token, True, clientIP)
			If Not respValidacion.Valido Then
				Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, urlPath, "El token es inv" & ChrW(225) & "lido"))
			End If

			Dim allSucursales = New List(Of String)
			' Each comma-separated entry is a selector. Any entry containing "PLS" adds all active
			' PLS-type branches, "C:x" adds the active branches of concession x, and an entry
			' containing "000" adds every active branch. Anything else is taken as a literal
			' branch id. The checks run in order, so "C:000" is treated as a concession.
			' Overlapping selectors can add the same id more than once.
			For Each sucursalTxt In sucursalesTxt.Split(",").ToList
				If sucursalTxt.Contains("PLS") Then
					allSucursales.AddRange((From s In _dbEntities.Sucursal Where s.IdStatus = "A" Where s.IdTipoSucursal = "PLS" Select s.IdSucursal).ToList)
				ElseIf sucursalTxt.Contains("C:") Then
					' Takes the text between the first colon and the next colon, if there is one.
					Dim concesion = sucursalTxt.Split(":")(1)
					allSucursales.AddRange((From s In _dbEntities.Sucursal Where s.IdStatus = "A" And s.IdConcesion = concesion Select s.IdSucursal).ToList)
				ElseIf sucursalTxt.Contains("000") Then
					allSucursales.AddRange((From s In _dbEntities.Sucursal Where s.IdStatus = "A" Select s.IdSucursal).ToList)
				Else
					allSucursales.Add(sucursalTxt)
				End If
			Next

			Dim fechaInicial = DateFromWebApp(fechaInicialTxt)
			Dim fechaFinal = DateFromWebApp(fechaFinalTxt)

			' The final date is moved one day forward before being passed on, so a range ending on
			' the 10th passes the 11th.
			Dim allVentas = getAllVentasSinFacturarPlataformas2(idPlataforma, allSucursales, fechaInicial, fechaFinal.AddDays(1))

			' DefaultIfEmpty makes this 0 when no sales are found.
			Dim totalFactura2 = allVentas.Select(Function(a) a.Total).DefaultIfEmpty().Sum()

			' The PT percentage is recalculated only when a target was sent and it differs from
			' the actual total. Example: target 1100, actual 1000, CV subtotals 200 and comisionCV
			' 10 give CV 220 and PT 880. The available PT is 800, so comisionPT becomes 10. With
			' Double arithmetic, an available PT of 0 yields Infinity or NaN, not an exception.
			If totalFactura > 0 AndAlso totalFactura <> totalFactura2 Then
				Dim sumaElegidaPT As Double = 0
				Dim sumaDisponiblePT As Double = 0
				Dim sumaElegidaCV As Double = 0
				Dim sumaDisponibleCV As Double = 0

				' This loop covers the sales of every branch, not one branch.
				For Each venta In allVentas
					For Each partida In venta.AllPartidas
						' Only codes of exactly four characters are PT; all others count as the CV class here.
						' Whatever remains of the target is assigned to PT.
						If partida.CodigoProducto.Length <> 4 Then
							sumaDisponibleCV += partida.Subtotal
							sumaElegidaCV += partida.Subtotal + (partida.Subtotal * comisionCV / 100)
						End If
					Next
				Next

				sumaElegidaPT = totalFactura - sumaElegidaCV
				sumaDisponiblePT = totalFactura2 - sumaDisponibleCV
				' Equivalent to sumaElegidaPT / sumaDisponiblePT * 100 - 100, the percent change
				' applied to PT subtotals. It is negative when they must be reduced.
				comisionPT = -1 * (100 - (sumaElegidaPT * 100 / sumaDisponiblePT))
			End If

			' Key properties make the anonymous objects compare by value, so Distinct keeps one
			' entry per id and name pair.
			Dim allVentasPorSucursal = allVentas.OrderBy(Function(s) s.IdSucursal).Select(Function(s) New With {Key .IdSucursal = s.IdSucursal, Key .SucursalTxt = s.SucursalTxt}).Distinct.ToList


			Dim allVentasPorSucursalRes = New List(Of VentaPorSucursalModel)
			For Each ventaPorSucursal In allVentasPorSucursal
				Dim ventaPorSucursalRes = New VentaPorSucursalModel()
				ventaPorSucursalRes.IdSucursal = ventaPorSucursal.IdSucursal
				ventaPorSucursalRes.SucursalTxt = ventaPorSucursal.SucursalTxt
				ventaPorSucursalRes.ComisionCV = comisionCV
				ventaPorSucursalRes.ComisionPT = comisionPT
				ventaPorSucursalRes.AllVentas = (From a In allVentas Where a.IdSucursal = ventaPorSucursal.IdSucursal Order By a.Ticket Select a).ToList

				ventaPorSucursalRes.SubtotalAntesDeImpuestos = ventaPorSucursalRes.AllVentas.Select(Function(a) a.SubtotalAntesDeImpuestos).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.DescuentoMonto = ventaPorSucursalRes.AllVentas.Select(Function(a) a.DescuentoMonto).DefaultIfEmpty().Sum()
				' Takes the first nonzero rate among the branch's sales, or 0 if none has one.
				ventaPorSucursalRes.IVAPorcentaje = (From a In ventaPorSucursalRes.AllVentas Where a.IVAPorcentaje > 0 Select a.IVAPorcentaje).FirstOrDefault
				ventaPorSucursalRes.IVAMonto = ventaPorSucursalRes.AllVentas.Select(Function(a) a.IVAMonto).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.IEPSPorcentaje = (From a In ventaPorSucursalRes.AllVentas Where a.IEPSPorcentaje > 0 Select a.IEPSPorcentaje).FirstOrDefault
				ventaPorSucursalRes.IEPSMonto = ventaPorSucursalRes.AllVentas.Select(Function(a) a.IEPSMonto).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.Total = ventaPorSucursalRes.AllVentas.Select(Function(a) a.Total).DefaultIfEmpty().Sum()

				For Each venta In ventaPorSucursalRes.AllVentas
					For Each partida In venta.AllPartidas
						' Four-character codes carry IEPS and no IVA. Example: Subtotal 100 with
						' comisionPT 10 gives 110, and with IEPS 8 that is 110 / 1.08 = 101.85
						' before taxes, leaving IEPS 8.15.
						If partida.CodigoProducto.Length = 4 Then
							partida.SubtotalFacPlataforma = Math.Round(partida.Subtotal + (partida.Subtotal * comisionPT / 100), 2, MidpointRounding.AwayFromZero)
							partida.SubtotalAntesDeImpuestosFacPlataforma = Math.Round(partida.SubtotalFacPlataforma / (1 + (partida.IEPSPorcentaje / 100)), 2, MidpointRounding.AwayFromZero)
							partida.IVAMontoFacPlataforma = 0
							partida.IEPSMontoFacPlataforma = Math.Round(partida.SubtotalFacPlataforma - partida.SubtotalAntesDeImpuestosFacPlataforma, 2, MidpointRounding.AwayFromZero)
						Else
							' Other lines carry IVA and no IEPS. Example: Subtotal 100 with
							' comisionCV 5 gives 105, and with IVA 16 that is 90.52 before taxes,
							' leaving IVA 14.48.
							partida.SubtotalFacPlataforma = Math.Round(partida.Subtotal + (partida.Subtotal * comisionCV / 100), 2, MidpointRounding.AwayFromZero)
							partida.SubtotalAntesDeImpuestosFacPlataforma = Math.Round(partida.SubtotalFacPlataforma / (1 + (partida.IVAPorcentaje / 100)), 2, MidpointRounding.AwayFromZero)
							partida.IVAMontoFacPlataforma = Math.Round(partida.SubtotalFacPlataforma - partida.SubtotalAntesDeImpuestosFacPlataforma, 2, MidpointRounding.AwayFromZero)
							partida.IEPSMontoFacPlataforma = 0
						End If
					Next
				Next
				' Must run after the line pass above. Sale totals are sums of already rounded line
				' amounts, so they can differ by cents from the target total. The discount is
				' taken from DescuentoMontoTotal without any surcharge.
				For Each venta In ventaPorSucursalRes.AllVentas
					venta.SubtotalAntesDeImpuestosFacPlataforma = venta.AllPartidas.Select(Function(p) p.SubtotalAntesDeImpuestosFacPlataforma).DefaultIfEmpty().Sum()
					venta.DescuentoMontoFacPlataforma = venta.AllPartidas.Select(Function(p) p.DescuentoMontoTotal).DefaultIfEmpty().Sum()
					venta.IVAMontoFacPlataforma = venta.AllPartidas.Select(Function(p) p.IVAMontoFacPlataforma).DefaultIfEmpty().Sum()
					venta.IEPSMontoFacPlataforma = venta.AllPartidas.Select(Function(p) p.IEPSMontoFacPlataforma).DefaultIfEmpty().Sum()
					venta.TotalFacPlataforma = venta.AllPartidas.Select(Function(p) p.SubtotalFacPlataforma).DefaultIfEmpty().Sum()
				Next
				' Branch invoice figures are summed from the sale figures just computed.
				ventaPorSucursalRes.SubtotalAntesDeImpuestosFacPlataforma = ventaPorSucursalRes.AllVentas.Select(Function(a) a.SubtotalAntesDeImpuestosFacPlataforma).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.DescuentoMontoFacPlataforma = ventaPorSucursalRes.AllVentas.Select(Function(a) a.DescuentoMontoFacPlataforma).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.IVAMontoFacPlataforma = ventaPorSucursalRes.AllVentas.Select(Function(a) a.IVAMontoFacPlataforma).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.IEPSMontoFacPlataforma = ventaPorSucursalRes.AllVentas.Select(Function(a) a.IEPSMontoFacPlataforma).DefaultIfEmpty().Sum()
				ventaPorSucursalRes.TotalFacPlataforma = ventaPorSucursalRes.AllVentas.Select(Function(a) a.TotalFacPlataforma).DefaultIfEmpty().Sum()

				allVentasPorSucursalRes.Add(ventaPorSucursalRes)
			Next

			' If no sales were found, the list is empty and still returned with OK.
			Return Request.CreateResponse(HttpStatusCode.OK, allVentasPorSucursalRes)

		End Function

	End Class
End Namespace
