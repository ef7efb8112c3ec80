' Compares a branch's synchronized stock-movement IDs between the server and the client, so the
' client can see what each side lacks. The caller posts its own ID list. After the token is
' validated, the server's distinct non-null IdSync values for that branch are loaded, and the two
' sets are compared in both directions into one typed result list.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity
Imports Newtonsoft.Json
Imports System.Web.Configuration
Imports AlraTec.FEL.WebApi.Integracion
Imports System.IO
Imports AlraTec.PoS.CFDI
Imports System.Data.Entity.Validation
Imports AlraTec.PoS.WebAPI.Models.HH
Imports SKIA.FuncionesComunes.v14
Imports AlraTec.PoS.CFDI_v4
Imports Flurl
Imports Flurl.Http

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

#Region "Sync Existencias"
        <HttpPost>
        <Route("sync/getAllSyncExistDiferencias/servidor/{idSucursal}/{token}")>
        Public Function getAllSyncExistDiferenciasServidor(<FromBody> allItemsSucursal As List(Of Integer), <FromUri> idSucursal As String, <FromUri> token As String) As HttpResponseMessage
            Dim path As String = String.Concat("sync/getAllSyncExistErroresServidor/", idSucursal, "/", token)
            Dim userHostAddress As String = HttpContext.Current.Request.UserHostAddress

            ' The token is checked together with the caller's host address; if it fails, the
            ' request stops here with 401 and nothing is queried.
            Dim validate = GlobalFunctions.ValidateToken(token, False, userHostAddress)
            If Not validate.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            'Obtener idSucursales de SucursalMovimiento
            Dim allIdSucursal As List(Of Integer?) = (From s In _dbEntities.SucursalMovimiento
                                                      Where s.IdSucursal = idSucursal And s.IdSync IsNot Nothing
                                                      Select s.IdSync).Distinct().ToList()
            ' These are the client IDs missing from the server set; duplicates in the posted list
            ' are kept, since nothing here makes the result distinct.
            Dim allItems As List(Of Integer) = (From a In allItemsSucursal
                                                Where allIdSucursal.Select(Function(el) CType(el, Integer)).Contains(a) = False
                                                Select a).ToList()

            'Penultimo Filtro, buscar las existencias de la SucursalMovimiento con IdSync menos las que ya se mandaron
            Dim diferenciasSucMov As List(Of Integer?) = (From s In allIdSucursal
                                                          Where allItemsSucursal.Contains(s.Value) = False
                                                          Select s).ToList()
            ' Example: if the client posts [1,2,3] and the server holds {2,3,4}, the result is F/1
            ' followed by S/4; all F entries come before all S entries.
            Dim result As New List(Of SyncExistenciasDiferenciaModel)
            For Each item In allItems
                result.Add(New SyncExistenciasDiferenciaModel With {.Tipo = "F", .IdSucMov = item})
            Next
            ' These are the server IDs the client did not post; an empty posted list returns every
            ' server IdSync here.
            For Each idSucMov In diferenciasSucMov
                result.Add(New SyncExistenciasDiferenciaModel With {.Tipo = "S", .IdSucMov = idSucMov.Value})
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, result)
        End Function
#End Region

    End Class

End Namespace
