Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
	Partial Public Class ReporteController
		Inherits ApiController

#Region "Propiedades"

#End Region

#Region "Reportes de existencias"

		''' <summary>
		''' Reporte de existencias actuales por sucursal
		''' </summary>
		''' <param name="idUsuario">Id del usuario que hace la consulta</param>
		''' <param name="fechaTxt">fecha del corte de inventario</param>		
		<HttpGet()>
		<Route("reportes/existenciasPorSucursal/{idUsuario}/{fechaTxt}")>
		Public Function existenciasPorSucursal(<FromUri> idUsuario As Integer, <FromUri> fechaTxt As String) As HttpResponseMessage
			' Declaraciones
			Dim fecha As DateTime = GlobalFunctions.DateFromWebApp(fechaTxt)

			' Declaraciones
			Dim nomArchivo As String
			' The download name and the path on disk differ. Only the path carries a GUID prefix.
			Dim rutaArchivo As String
			Dim sucursales As String
			Dim lstSucursales As List(Of SucursalModel)
			Dim lstReporte As List(Of ProductosPorSucursalModel)
			Dim exis As ExistenciasController
			Dim lstExistencia As List(Of ProductoExistenciaModel)
			Dim existencia As ProductosPorSucursalModel
			Dim fs As System.IO.FileStream

			' Creamos la fecha de corte para reporte
			Dim fechaCorte As String =
				 Convert.ToDateTime(fecha).ToString("dd") & Convert.ToDateTime(fecha).ToString("MMMyyyy").Replace(".", "").MayusculaPrimerLetra() & "." & Convert.ToDateTime(fecha).ToString("HHmm")

			' The download name carries only the request timestamp, so requests in the same second
			' share a name.
			nomArchivo = "ExistenciasPorSucursal." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
			nomArchivo = nomArchivo.Replace("ñ", "n")
			nomArchivo = nomArchivo.Replace("á", "a")
			nomArchivo = nomArchivo.Replace("é", "e")
			nomArchivo = nomArchivo.Replace("í", "i")
			nomArchivo = nomArchivo.Replace("ó", "o")
			nomArchivo = nomArchivo.Replace("ú", "u")
			nomArchivo = nomArchivo.Replace(" ", "_")
			' The "N" GUID prefix (32 hex digits, no hyphens) keeps simultaneous requests from
			' writing the same temporary file.
			rutaArchivo = HttpContext.Current.Server.MapPath("~/tmp/" & System.Guid.NewGuid().ToString("N") & "." & nomArchivo)

			' Single throws when no user, or more than one, has this id. Sucursales holds the
			' user's branch ids as comma-separated text.
			sucursales = (From u As ClassLibrary.Usuario In _dbEntities.Usuario
							  Where u.IdUsuario = idUsuario
							  Select listaSucursales = u.Sucursales).Single()

			lstSucursales = New List(Of SucursalModel)
			' A user with no list, or one containing "000", sees every active branch.
			If sucursales Is Nothing OrElse sucursales.Split(","c).Contains("000") Then
				lstSucursales = (From s In _dbEntities.Sucursal
									Where s.IdStatus = "A"
									Select New SucursalModel With {.IdSucursal = s.IdSucursal, .Nombre = s.Nombre}).ToList
			Else
				Dim arrSucursales() As String = sucursales.Split(","c)
				' Ids are matched exactly after Split, so spaces around commas prevent a match.
				' Inactive or unknown ids add nothing, and a repeated id adds its branch twice.
				For Each suc In arrSucursales
					lstSucursales.AddRange((From s In _dbEntities.Sucursal
												   Where s.IdStatus = "A" And s.IdSucursal = suc
												   Select New SucursalModel With {.IdSucursal = s.IdSucursal, .Nombre = s.Nombre}).ToList)
				Next
			End If

			lstReporte = New List(Of ProductosPorSucursalModel)
			For Each suc In lstSucursales
				exis = New ExistenciasController
				' Each branch gets a fresh ExistenciasController and its stock as of fecha. The
				' report keeps branches in the same order as lstSucursales.
				lstExistencia = exis.getExistenciasDia(suc.IdSucursal, 0, Nothing, fecha)

				existencia = New ProductosPorSucursalModel
				existencia.IdSucursal = suc.IdSucursal
				existencia.Sucursal = suc.Nombre
				existencia.AllExistencias = lstExistencia

				lstReporte.Add(existencia)
			Next

			existenciasPorSucursalDoExcel(rutaArchivo, fecha, lstReporte, lstSucursales)

			' DeleteOnClose deletes the GUID-named file once the response stream is closed.
			fs = New System.IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 4096, IO.FileOptions.DeleteOnClose)
			Dim result As New HttpResponseMessage(HttpStatusCode.OK)
			result.Content = New StreamContent(fs)
			result.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
			' The header is added as raw text, so the name is sent unquoted. It only contains
			' letters, digits, dots and underscores.
			result.Content.Headers.Add("content-disposition", "attachment; filename=" & nomArchivo)
			Return result
		End Function

#End Region

	End Class
End Namespace
