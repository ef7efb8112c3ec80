' Receives a batch of client records from a branch, checks the token against the caller's address,
' and inserts or updates each record in the Cliente table, saving after every record. When the
' setting is enabled, each newly created client is also sent to an external business-partner web
' service. After the loop, it stamps the "Clientes" Sync row, creates or updates the branch's
' "SendCliente" LogSync row, and appends a Log entry. Success, caught exceptions and a missing
' body all return status Accepted, so callers must read the body to tell them apart.
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity
Imports System.Web
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json

Imports System.Data.Entity.Validation
Imports System.Web.Hosting
Imports AlraTec.PoS.CFDI
Imports Flurl.Http
Imports System.Web.UI

Namespace Controllers
Partial Public Class SyncController
    Inherits System.Web.Http.ApiController

#Region "Insert Data"

#Region "Clientes"

    <HttpPost()>
    <HttpOptions()>
    <Route("sync/updateClientes/{idSucursal}/{token}")>
    Public Async Function updateClientes(<FromBody()> allItems As AllClienteSyncModel2, <FromUri()> idSucursal As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)

        If allItems IsNot Nothing Then

            Dim fullUri As String = "sync/updateClientes/" & idSucursal & "/" & token
            Dim IPRemoto As String = HttpContext.Current.Request.UserHostAddress

            ' The token is checked together with the remote IP, and failure ends the request
            ' before anything touches the database.
            Dim validar As TokenModel = GlobalFunctions.ValidateToken(token, True, IPRemoto)
            If Not validar.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, fullUri,
                                                              "El token es inválido"))
            End If

            Dim respuestaSAP As String = "OK"

            Try

                ' Distinct ids let one query load every existing client in the batch, and that
                ' list then serves as an in-memory lookup.
                Dim idsCliente As List(Of String) = allItems.AllCliente.Select(Function(p) p.IdCliente).Distinct().ToList()
                Dim allCliente As List(Of Cliente) = _dbEntities.Cliente.Where(Function(t) idsCliente.Contains(t.IdCliente)).Select(Function(t) t).ToList
                For Each item As ClienteSyncModel2 In allItems.AllCliente
                    Dim newCliente As Boolean = False
                    Dim objCliente As Cliente = allCliente.Where(Function(t) t.IdCliente = item.IdCliente).Select(Function(t) t).SingleOrDefault
                    If objCliente Is Nothing Then
                        newCliente = True
                        objCliente = New Cliente
                        ' Reading .Value on the nullable result throws when the creation text
                        ' yields Nothing, and the Catch below handles that.
                        objCliente.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(item.FechaCreacionTxt).Value
                        objCliente.UsuarioCreacion = item.UsuarioCreacion
                        _dbEntities.Cliente.Add(objCliente)
                        ' Adding the new entity to the lookup means a repeated IdCliente later in
                        ' the same batch updates this entity instead of inserting a second one.
                        allCliente.Add(objCliente)
                    End If

                    objCliente.IdCliente = item.IdCliente
                    objCliente.IdClienteGestor = item.IdClienteGestor
                    objCliente.RazonSocial = item.RazonSocial
                    objCliente.RFC = item.RFC
                    objCliente.Direccion = item.Direccion
                    objCliente.NumeroExterior = item.NumeroExterior
                    objCliente.NumeroInterior = item.NumeroInterior
                    objCliente.Colonia = item.Colonia
                    objCliente.IdColonia = item.IdColonia
                    objCliente.CodigoPostal = item.CodigoPostal
                    objCliente.IdMunicipio = item.IdMunicipio
                    objCliente.IdEstado = item.IdEstado
                    objCliente.IdPais = item.IdPais
                    objCliente.Telefono1 = item.Telefono1
                    objCliente.Telefono2 = item.Telefono2
                    objCliente.Email = item.Email
                    objCliente.Email2 = item.Email2
                    objCliente.Email3 = item.Email3
                    objCliente.Email4 = item.Email4
                    objCliente.Email5 = item.Email5
                    objCliente.IdStatus = item.IdStatus
                    objCliente.IdRegimenFiscal = item.IdRegimenFiscal


                    ' The creation fields are reassigned for existing clients as well, so incoming
                    ' values overwrite the stored ones. FechaEdicion keeps the nullable result and
                    ' may be Nothing.
                    With objCliente
                        .FechaCreacion = GlobalFunctions.DateTimeFromWebApp(item.FechaCreacionTxt).Value
                        .UsuarioCreacion = item.UsuarioCreacion
                        .FechaEdicion = GlobalFunctions.DateTimeFromWebApp(item.FechaEdicionTxt)
                        .UsuarioEdicion = item.UsuarioEdicion

                        .Sync = True
                        ' FechaSync uses the server's local clock, while the log stamps below go
                        ' through MexicoTime.
                        .FechaSync = Now
                    End With

                    ' Saving per record commits the earlier records even if a later record or the
                    ' web-service call fails.
                    _dbEntities.SaveChanges()

                    ' Only clients created in this request are sent, and only after their row has
                    ' been saved.
                    If newCliente AndAlso My.Settings.SAPEnabled Then
                        Dim wsURL As String = My.Settings.SAPWebService & "/businessPartner/save/" & objCliente.IdCliente
                        ' WithTimeout(600) is in seconds, and a timeout or HTTP error propagates
                        ' to the Catch.
                        Dim wsSAP As String = Await (wsURL & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                    End If
                Next

                ' Single requires exactly one "Clientes" row, otherwise it throws after all client
                ' changes were already committed.
                Dim syncClientes As Sync = _dbEntities.Sync.Where(Function(a) a.IdSync = "Clientes").Select(Function(a) a).Single
                syncClientes.FechaEdicion = GlobalFunctions.MexicoTime(Now())
                syncClientes.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                _dbEntities.SaveChanges()

                ' Each branch keeps a single "SendCliente" row, which is reused and restamped on
                ' every sync.
                Dim logSyncSucursal As LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "SendCliente").Select(Function(l) l).FirstOrDefault
                If logSyncSucursal Is Nothing Then
                    logSyncSucursal = New LogSync
                    _dbEntities.LogSync.Add(logSyncSucursal)
                End If
                logSyncSucursal.IdSucursal = idSucursal
                logSyncSucursal.Fecha = GlobalFunctions.MexicoTime(Now())
                logSyncSucursal.Item = "SendCliente"
                _dbEntities.SaveChanges()

                ' Single throws when the branch id is unknown, and this surfaces as an error
                ' response even though the clients were saved.
                Dim sucursalSync As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single()

                Dim logEntry As New Log
                ' Equipo takes the address recorded with the token, while IP records the address
                ' of the current request.
                logEntry.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                logEntry.IP = IPRemoto
                logEntry.Fecha = GlobalFunctions.MexicoTime(Now())
                logEntry.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                logEntry.TipoItem1 = "Sync"
                logEntry.Item1 = ("Sucursal: " & sucursalSync.IdSucursal & " - " & sucursalSync.Nombre)
                logEntry.Detalle = "SYNC: CLIENTES"
                _dbEntities.Log.Add(logEntry)
                _dbEntities.SaveChanges()

                Return Request.CreateResponse(HttpStatusCode.Accepted, respuestaSAP)

            Catch ex As Exception
                ' Errors also return Accepted, with LogError's result as the body.
                Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))

            End Try

        Else
            Return Request.CreateResponse(HttpStatusCode.Accepted, "allItems is Nothing")

        End If

    End Function

#End Region

#End Region

End Class
End Namespace
