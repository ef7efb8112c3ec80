' Declares part of a Web API controller that owns one entity-context instance, which all its
' members use.
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports ZXing
Imports System.Web
Imports SKIA.FuncionesComunes.v14
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports SKIA.PrintTicket
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json
Imports Flurl.Http
Imports Microsoft.AspNet.Identity
Imports System.Web.Http.Results


Namespace Controllers
Partial Public Class CajaController
    Inherits System.Web.Http.ApiController
    ''' <summary>
    ''' Initialized when each controller instance is constructed; ReadOnly prevents reassigning the
    ''' field but not changing the context's state.
    ''' </summary>
    Private ReadOnly _dbEntities As New AlraTecPoSEntities
End Class


End Namespace
