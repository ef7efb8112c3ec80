' Gives this Web API controller a single database context, created with the controller, for its
' other partial declarations to use.
Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Object

Namespace Controllers
    Partial Public Class VentaController
        Inherits ApiController

#Region "Propiedades"
        ''' <summary>
        ''' Created once per controller instance; Web API normally builds a new controller for each
        ''' request.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities
#End Region

    End Class
End Namespace
