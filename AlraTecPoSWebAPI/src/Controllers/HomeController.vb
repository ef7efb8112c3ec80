' Builds a diagnostic status page for the Web API by filling ViewData with version, server time,
' database, server-role, active-branch and web-service details, then rendering the default view.
' Every lookup that touches the database or a helper call sits in its own Try block, so one
' failure shows "-" for that item only and the rest of the page still renders.
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.UI
Imports AlraTec.PoS.CFDI.CFDI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.GlobalFunctions

Namespace Controllers
    Public Class HomeController
        Inherits Controller

        ''' <summary>
        ''' One database context per controller instance, shared by the version and branch queries
        ''' in Index.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

        Function Index() As ActionResult
            ViewData("WebAPIVersion") = "v1.1.6." & VersionAssembly()
            ViewData("Time") = FechaHoraSegundosMayusculasMinusculas(MexicoTime(Now))
            ViewData("DBServer") = _dbEntities.Database.Connection.Database & "@" & _dbEntities.Database.Connection.DataSource

            ' ServidorCentral is checked first, so if both settings are true the page reports
            ' ServidorCentral.
            If My.Settings.ServidorCentral Then
                ViewData("TipoServidor") = "ServidorCentral"
            ElseIf My.Settings.ServidorSucursal Then
                ViewData("TipoServidor") = "ServidorSucursal"
            Else
                ViewData("TipoServidor") = "-"
            End If

            Try
                ' An empty Version table yields Nothing rather than "-"; only an exception
                ' produces "-".
                ViewData("DBVersion") = _dbEntities.Version _
                    .Select(Function(p) p.VersionDB) _
                    .FirstOrDefault()
            Catch ex As Exception
                ViewData("DBVersion") = "-"
            End Try

            Try
                ' Inner join on IdSucursal keeps only active entries that match a branch; the
                ' first match is shown as id and name, e.g. "01 - Centro".
                Dim sucursalActiva As String = _dbEntities.SucursalActiva _
                    .Join(_dbEntities.Sucursal, _
                        Function(sa As SucursalActiva) sa.IdSucursal, _
                        Function(s As Sucursal) s.IdSucursal, _
                        Function(sa As SucursalActiva, s As Sucursal) s.IdSucursal + " - " + s.Nombre) _
                   .FirstOrDefault()
                If sucursalActiva Is Nothing Or sucursalActiva = "" Then
                    ViewData("SucursalActiva") = "-"
                Else
                    ViewData("SucursalActiva") = sucursalActiva
                End If
            Catch ex As Exception
                ViewData("SucursalActiva") = "-"
            End Try

            Try
                ViewData("WSFacturacion") = GetWebServiceTimbradoURL()
            Catch ex As Exception
                ViewData("WSFacturacion") = "-"
            End Try

            Try
                ' The Boolean setting is concatenated as text, e.g. "Enabled: True Url: …".
                ViewData("WSSAPB1") = "Enabled: " & My.Settings.SAPEnabled & " Url: " & My.Settings.SAPWebService()
            Catch ex As Exception
                ViewData("WSSAPB1") = "-"
            End Try

            Return View()
        End Function
    End Class

End Namespace
