' Records client-reported errors as rows in the Error table. Each action copies the posted fields
' into a new Error entity, stamps Fecha on the server with MexicoTime(Now), adds it to the shared
' context and saves it at once. save takes the nested ErrorModel shape and can fill an empty
' branch from SucursalActiva. save2 takes the flat entity shape and copies it field by field.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Namespace Controllers

    Public Class ErrorController
        Inherits ApiController

        ''' <summary>
        ''' One context serves both actions of this controller instance, so each Add is followed at
        ''' once by its own SaveChanges.
        ''' </summary>
        Private ReadOnly _dbEntities As New ClassLibrary.AlraTecPoSEntities()

        <HttpPost>
        <Route("error/save")>
        Public Function save(<FromBody()> err As Models.ErrorModel) As HttpResponseMessage

            Dim newError As New ClassLibrary.Error

            With newError
                .Fecha = MexicoTime(Now)
                .Usuario = err.Usuario.Usuario
                ' VB string equality treats Nothing as "", so a null IdSucursal also takes this
                ' branch. SingleOrDefault then yields Nothing when no "actual" row exists and
                ' throws if there are several.
                If (err.Usuario.IdSucursal = "") Then
                    .IdSucursal = (From s In _dbEntities.SucursalActiva
                                   Where s.Id = "actual"
                                   Select s.IdSucursal).SingleOrDefault
                Else
                    .IdSucursal = err.Usuario.IdSucursal
                End If
                .URL = err.URL
                .Mensaje = err.Mensaje
                .AppVersion = err.DeviceInfo.AppVersion
                .WebAPILocalVersion = err.DeviceInfo.WebAPILocalVersion
                .DBLocalVersion = err.DeviceInfo.DBLocalVersion
                .WebAPIServerVersion = err.DeviceInfo.WebAPIServerVersion
                .DBServerVersion = err.DeviceInfo.DBServerVersion
                .DeviceUUID = err.DeviceInfo.DeviceUUID
                .DeviceIPAddressPublic = err.DeviceInfo.DeviceIPAddressPublic
                .DeviceOSVersion = err.DeviceInfo.DeviceOSVersion
                .DevicePlatform = err.DeviceInfo.DevicePlatform
                .DeviceScreenResolution = err.DeviceInfo.DeviceScreenResolution
            End With

            _dbEntities.Error.Add(newError)
            _dbEntities.SaveChanges()

            ' The body is the entity just saved.
            Return Request.CreateResponse(HttpStatusCode.OK, newError)

        End Function

        Public Function save2(<FromBody()> err As ClassLibrary.Error) As Boolean

            ' A fresh entity means Fecha comes from the server, not the client, and only the
            ' listed fields are taken from the body.
            Dim newError As New ClassLibrary.Error

            With newError
                .Fecha = MexicoTime(Now)
                .Usuario = err.Usuario
                .IdSucursal = err.IdSucursal
                .URL = err.URL
                .Mensaje = err.Mensaje
                .AppVersion = err.AppVersion
                .WebAPILocalVersion = err.WebAPILocalVersion
                .DBLocalVersion = err.DBLocalVersion
                .WebAPIServerVersion = err.WebAPIServerVersion
                .DBServerVersion = err.DBServerVersion
                .DeviceUUID = err.DeviceUUID
                .DeviceIPAddressPublic = err.DeviceIPAddressPublic
                .DeviceOSVersion = err.DeviceOSVersion
                .DevicePlatform = err.DevicePlatform
                .DeviceScreenResolution = err.DeviceScreenResolution
            End With

            _dbEntities.Error.Add(newError)
            _dbEntities.SaveChanges()

            Return True

        End Function

    End Class

End Namespace
