' Web API controller with two token-guarded endpoints over the Configuracion table. One reads
' global PoS settings and expands them into models ready for display. The other writes edited
' values back. Both endpoints first call ValidateToken with the caller's IP and return 401 with an
' error body when the token is invalid. The save path updates settings, then stamps the
' "Configuracion" Sync row, then adds a Log entry, calling SaveChanges after each step, so a
' failure partway leaves the earlier steps committed.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
Public Class ConfiguracionController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' One context per controller instance; the save action edits entities this context loaded, so
    ''' SaveChanges persists those edits.
    ''' </summary>
    Private _dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities

    ''' <summary>
    ''' Regresar all configuraciones globales
    ''' </summary>
    ''' <param name="token"></param>
    ''' <returns></returns>
    <HttpGet()>
    <Route("configuracion/getAllConfiguraciones/{token}")>
    Public Function getAllConfiguraciones(<FromUri()> token As String) As HttpResponseMessage

        ' Identifies the endpoint in the error body and includes the token text as received.
        Dim _service As String = "configuracion/getAllConfiguraciones/" & token
        Dim _ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

        'Si el token es inválido...
        Dim _tokenResponse As TokenModel = ValidateToken(token, True, _ip)
        If Not _tokenResponse.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, _service, "El token es inválido"))
        End If

        ' Only rows flagged both PoS and Global are returned, in Orden sequence;
        ' ValoresPermitidosGlobales supplies the raw permitted-values string.
        Dim allConfg As List(Of ConfiguracionModel) = (From c In _dbEntities.Configuracion
                                                       Where c.PoS = True And c.Global = True
                                                       Order By c.Orden
                                                       Select New ConfiguracionModel() With {
                                                           .IdConfiguracion = c.IdConfiguracion,
                                                           .Nombre = c.Nombre,
                                                           .Valor = c.Valor,
                                                           .IdTipoConfiguracion = c.IdTipoConfiguracion,
                                                           .ValoresPermitidos = c.ValoresPermitidosGlobales
                                                           }).ToList

        For Each iConfig As ConfiguracionModel In allConfg
            ' Convert.ToBoolean accepts "True" or "False" in any case and throws FormatException
            ' on other text, which fails the whole request.
            If iConfig.IdTipoConfiguracion = "BOOLEAN" Then
                iConfig.ValorBoolean = Convert.ToBoolean(iConfig.Valor)
            End If

            ' AllValoresPermitidos is set to a non-null list for every row and stays empty when no
            ' permitted values are stored.
            iConfig.AllValoresPermitidos = New List(Of CatalogoModel)
            If iConfig.ValoresPermitidos IsNot Nothing Then
                ' Expected format is "id:texto,id:texto"; for example, "A:Uno,B:Dos" yields Id "A"
                ' with Texto "Uno" and Id "B" with Texto "Dos". An item without a colon throws
                ' IndexOutOfRangeException, and text after a second colon is dropped.
                Dim valores As List(Of String) = iConfig.ValoresPermitidos.Split(","c).ToList()
                For Each iValue As String In valores
                    Dim iCat As New CatalogoModel()
                    iCat.Id = iValue.Split(":"c)(0)
                    iCat.Texto = iValue.Split(":"c)(1)
                    iConfig.AllValoresPermitidos.Add(iCat)
                Next
            End If
        Next

        Return Request.CreateResponse(HttpStatusCode.OK, allConfg)

    End Function

    ''' <summary>
    ''' Guardar toda la información
    ''' </summary>
    ''' <param name="allConfig">Todos los datos de configuraciones</param>
    ''' <param name="UUID">El ID del equipo</param>
    ''' <param name="token">El token</param>
    ''' <returns></returns>
    <HttpPost()>
    <Route("configuracion/guardar/{UUID}/{token}")>
    Public Function guardarGlobal(<FromBody()> allConfig As List(Of ConfiguracionModel), <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim _service As String = "configuracion/guardar/" & UUID & "/" & token
        Dim _ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

        'Si el token es inválido...
        Dim _tokenResponse As TokenModel = ValidateToken(token, True, _ip)
        If Not _tokenResponse.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, _service, "El token es inválido"))
        End If

        ' Loads every PoS row, not only global ones, so incoming ids are matched in memory.
        Dim allDbConfig As List(Of Configuracion) = (From c In _dbEntities.Configuracion
                                                     Where c.PoS = True
                                                     Select c).ToList

        For Each iConfig As ConfiguracionModel In allConfig
            ' Single throws when an incoming id has no PoS row; because nothing is saved before
            ' this loop ends, such a request changes no settings.
            Dim config As Configuracion = (From c In allDbConfig Where c.IdConfiguracion = iConfig.IdConfiguracion Select c).Single

            ' Stores ValorBoolean.ToString, "True" or "False", which is the same text the read
            ' action parses back.
            If iConfig.IdTipoConfiguracion = "BOOLEAN" Then
                config.Valor = iConfig.ValorBoolean.ToString
            Else
                config.Valor = iConfig.Valor
            End If
            config.FechaEdicion = MexicoTime(Now)
            ' The editing user comes from a second ValidateToken call with False and an empty IP.
            config.UsuarioEdicion = ValidateToken(token, False, "").Usuario
        Next

        ' The first commit persists the setting edits before the Sync row is touched.
        _dbEntities.SaveChanges()

        'Actualizamos el sync
        Dim syncDB As Sync = (From a In _dbEntities.Sync
                              Where a.IdSync = "Configuracion"
                              Select a).Single

        ' The Sync row keyed "Configuracion" must exist exactly once, or the Single call above
        ' throws after the settings are already saved.
        syncDB.FechaEdicion = MexicoTime(Now)
        syncDB.UsuarioEdicion = ValidateToken(token, False, "").Usuario

        _dbEntities.SaveChanges()

        'GUARDAR EL LOG
        Dim Log As New ClassLibrary.Log
        ' The entry records the device UUID, plus the IP and user taken from the token, with a
        ' formatted timestamp as Item1.
        With Log
            .Equipo = UUID
            .IP = ValidateToken(token, False, "").IP
            .Fecha = MexicoTime(Now)
            .Usuario = ValidateToken(token, False, "").Usuario
            .TipoItem1 = "Fecha"
            .Item1 = FechaHoraMayusculasMinusculas(Now)
            .Detalle = "SE GUARDO LA CONFIGURACION GLOBAL"
        End With
        _dbEntities.Log.Add(Log)
        _dbEntities.SaveChanges()

        Return Request.CreateResponse(HttpStatusCode.OK, "OK")

    End Function

End Class
End Namespace
