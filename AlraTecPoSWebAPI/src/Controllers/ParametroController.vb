' Web API controller holding a database context but exposing no actions.
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
	Public Class ParametroController
		Inherits ApiController

		Private _dbEntities As New AlraTecPoSEntities

	End Class
End Namespace
