' Serves a GET endpoint that returns daily sales totals per branch over a date range. It validates
' the token, then works out which branches the caller may see from the user's comma-separated
' branch list, where "000" grants every branch. It builds a parameterized IN list of @sucN
' placeholders and runs a raw SQL aggregate over Venta joined to Sucursal. Before returning the
' rows, it fills in the two text date fields on each one.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class CajaCorteController
        Inherits System.Web.Http.ApiController

        <Route("cajaCorte/getAllCajaCorteDiario/{idSucursal}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
        <HttpGet()>
        Public Function getAllCajaCorteDiario(<FromUri> ByVal idSucursal As String, <FromUri> ByVal fechaInicioTxt As String, <FromUri> ByVal fechaFinTxt As String, <FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage
            ' The rebuilt route is used only as context in error responses.
            Dim route As String = "cajaCorte/getAllCajaCorteDiario/" & idSucursal & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
            ' Every later branch lookup uses oToken.IdUsuario, so nothing runs past this check for
            ' an invalid token.
            Dim oToken As TokenModel = ValidateToken(token, True, ipAddress)
            If Not oToken.Valido Then
                Return Request.CreateResponse(
                    HttpStatusCode.Unauthorized,
                    CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido")
                )
            End If

            Dim sucursales As String = ""
            Dim sucursalList As New List(Of String)

            ' Both dates must be "-" to get the default range; a single "-" is passed through
            ' unchanged as a query parameter. For today D, the range becomes D-14 through D+1,
            ' which is 16 calendar days including today.
            If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                Dim fecha As DateTime = MexicoTime(Now)
                fecha = fecha.AddDays(-14)
                fechaInicioTxt = fecha.ToString("yyyy-MM-dd")

                fecha = MexicoTime(Now)
                fecha = fecha.AddDays(1)
                fechaFinTxt = fecha.ToString("yyyy-MM-dd")
            End If

            ' Both "all" and "-" mean every branch the user may see.
            If idSucursal = "all" Or idSucursal = "-" Then
                'Tomar todas las sucursales de Usuario

                Dim listSucursales As List(Of SucursalModel) = (From s In _dbEntities.Sucursal
                                                                Select New SucursalModel() With {
                                                                            .IdSucursal = s.IdSucursal,
                                                                            .Nombre = s.Nombre
                                                                        }).ToList()

                'IdUsuario
                Dim idUsuario As Integer = oToken.IdUsuario

                ' Single throws if the user row is missing or duplicated.
                Dim sucursalesUsuario As String =
                        (From u In _dbEntities.Usuario
                         Where u.IdUsuario = idUsuario
                         Select sucursalesUsr = u.Sucursales).Single

                ' A null list or one containing "000" keeps all branches. Split does not trim, so
                ' an entry such as " 2" will not match "2".
                If Not (sucursalesUsuario Is Nothing) AndAlso Not (sucursalesUsuario.Split(","c).Contains("000")) Then
                    Dim listSucursalesUsuario As List(Of String) =
                            sucursalesUsuario.Split(","c).ToList()

                    listSucursales = (From s In listSucursales
                                      Where listSucursalesUsuario.Contains(s.IdSucursal)
                                      Select s).ToList()
                End If

                ' If no branch is left, sucursales stays empty and an empty result is returned
                ' without running the query.
                For Each s As SucursalModel In listSucursales
                    If sucursales.Length > 0 Then
                        sucursales &= ","
                    End If

                    ' The index comes from sucursalList.Count before the Add, so placeholder names
                    ' line up with list positions; three branches give "@suc0,@suc1,@suc2".
                    sucursales &= "@suc" & sucursalList.Count
                    sucursalList.Add(s.IdSucursal)
                Next

                If sucursales.Length = 0 Then
                    Return Request.CreateResponse(HttpStatusCode.OK, New List(Of CajaCorteModel))
                End If
            Else
                Dim idUsuario As Integer = oToken.IdUsuario

                Dim sucursalesUsuario As String =
                        (From u In _dbEntities.Usuario
                         Where u.IdUsuario = idUsuario
                         Select sucursalesUsr = u.Sucursales).Single

                ' A specific branch is refused only when the list is non-null, lacks "000" and
                ' lacks idSucursal. The id is not checked against Sucursal, so an unknown id
                ' simply yields no rows.
                If Not (sucursalesUsuario Is Nothing) AndAlso Not (sucursalesUsuario.Split(","c).Contains("000")) AndAlso
                        Not sucursalesUsuario.Split(","c).Contains(idSucursal) Then
                    Return Request.CreateResponse(
                        HttpStatusCode.Unauthorized,
                        CreateError(HttpStatusCode.Unauthorized, route, "La sucursal no está asignada al usuario")
                    )
                End If

                ' This single placeholder matches index 0 in the parameter loop below.
                sucursales = "@suc0"
                sucursalList.Add(idSucursal)
            End If

            ' Only placeholder names are concatenated into the SQL; branch ids and dates go in as
            ' parameters. Cancelled ('CAN') and uncollected sales are excluded. Dates are compared
            ' as DATE, so time of day is ignored and both ends of the range are inclusive.
            Dim query As String =
                        "SELECT	CONVERT(DATE, v.fecha) as Fecha, 
									v.IdSucursal, s.IdAlmacen, s.Nombre as SucursalTxt, 
									ISNULL(SUM(v.total), 0) as Venta
								FROM Venta v
									JOIN Sucursal s ON v.IdSucursal = s.IdSucursal
								WHERE v.IdStatus NOT IN ('CAN') 
									AND v.Cobrado = 1
									AND CONVERT(DATE, v.fecha) >= @fechaInicio 
									AND CONVERT(DATE, v.fecha) <= @fechaFin 
									AND v.IdSucursal in (" & sucursales & ")
								GROUP BY CONVERT(DATE, v.fecha), v.IdSucursal, s.Nombre, s.IdAlmacen
								ORDER BY CONVERT(DATE, v.fecha) DESC, s.IdAlmacen, v.IdSucursal"

            Dim parametros As New List(Of Object)
            ' The dates are sent as strings and converted by SQL Server when compared with the
            ' DATE values.
            parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
            parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))
            For n As Integer = 0 To sucursalList.Count - 1
                parametros.Add(New SqlParameter("@suc" & n, sucursalList(n)))
            Next

            ' SqlQuery maps result columns to CajaCorteModel properties by name, so the SQL
            ' aliases must match those property names.
            Dim cajasDiarias As List(Of CajaCorteModel) =
                    _dbEntities.Database.SqlQuery(Of CajaCorteModel)(query, parametros.ToArray()).ToList()

            For Each c As CajaCorteModel In cajasDiarias
                ' Rows with a null fecha fail the date filter, so Fecha always has a value here.
                c.FechaTxt = FechaMayusculasMinusculas(c.Fecha)
                c.FechaTxt2 = DateToWebApp(c.Fecha.Value)
            Next

            ' Returns an empty list when no sales match.
            Return Request.CreateResponse(HttpStatusCode.OK, cajasDiarias)
        End Function
    End Class
End Namespace
