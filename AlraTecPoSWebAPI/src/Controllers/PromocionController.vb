' Web API controller portion in which each controller instance creates its own AlraTecPoSEntities
' data context in its parameterless constructor.
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class PromocionController
        Inherits System.Web.Http.ApiController

        Private ReadOnly _dbEntities As AlraTecPoSEntities

        Public Sub New()
            _dbEntities = New AlraTecPoSEntities()
        End Sub
    End Class
End Namespace
