' An ASP.NET Web API controller that keeps one AlraTecPoSEntities instance as its state.
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports System.Net.Http.Formatting
Imports SKIA.FuncionesComunes
Imports SKIA.FuncionesComunes.Tipos
Imports AlraTec.PoS.WebAPI.Utileria
Imports System.Web
Imports AlraTec.PoS.WebAPI.ModelJsonResult
Imports System.Web.Hosting

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits ApiController

        ''' <summary>
        ''' Initialized along with each controller instance, and Web API normally creates a
        ''' controller per request, so requests do not share this object.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities()

    End Class

End Namespace
