' Serves SAT catalog lists and the global-invoice configuration as JSON over Web API GET routes,
' each taking the caller's token as the last route segment. Every action first checks that token
' and the client IP through GlobalFunctions.ValidateToken, and on failure returns 401 with an
' error body before any query runs. Catalog actions project table rows into CatalogoModel Id/Texto
' pairs, sort them, then rewrite Texto in memory. One Entity Framework context per controller
' instance serves every query of the request and is released in Dispose. Exceptions come back as
' status 202 with the exception message as the body.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Public Class CatalogoSATController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Context owned by this controller. Every query below runs against it, and Dispose
        ''' releases it.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("catalogoSAT/getAllUsoCFDI/{token}")>
        Public Function getAllUsoCFDI(
            <FromUri()> ByVal token As String) As HttpResponseMessage

            Try
                Dim StrucCatalogo As List(Of CatalogoModel)

                ' Route text echoed into the error body when the token is rejected.
                Dim metodo As String = "catalogoSAT/getAllUsoCFDI/" & token
                Dim ip = HttpContext.Current.Request.UserHostAddress
                ' Validation runs before any query, so a rejected token never reaches the
                ' database.
                Dim strucToken = GlobalFunctions.ValidateToken(token, True, ip)
                If Not strucToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
                End If

                'Leemos los datos de la tabla 
                StrucCatalogo = (From u In _dbEntities.SATUsoCFDI Select New CatalogoModel With {.Id = u.IdUsoCFDI, .Texto = u.Nombre}).OrderBy(Function(u) u.Texto).ToList()

                ' Rows were sorted by the raw Nombre before the Id prefix is added, so the order
                ' follows the name, not the code.
                For Each item In StrucCatalogo
                    ' Label becomes "Id - NAME": Id "X1" with Nombre " abc " gives "X1 - ABC". A
                    ' null Nombre throws here and ends in the catch.
                    item.Texto = item.Id & " - " & item.Texto.Trim.ToUpper
                Next

                Return Request.CreateResponse(HttpStatusCode.OK, StrucCatalogo)

            Catch ex As Exception
                ' Any failure, query errors included, is returned as 202 with only the exception
                ' message as the body, not a CreateError object.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("catalogoSAT/getAllRegimenFiscal/{token}")>
        Public Function getAllRegimenFiscal(
            <FromUri()> ByVal token As String) As HttpResponseMessage

            Try

                Dim StrucCatalogo As List(Of CatalogoModel)

                Dim metodo As String = "catalogoSAT/getAllRegimenFiscal/" & token
                Dim ip = HttpContext.Current.Request.UserHostAddress
                Dim strucToken = GlobalFunctions.ValidateToken(token, True, ip)
                If Not strucToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
                End If

                'Leemos los datos de la tabla 
                StrucCatalogo = (From u In _dbEntities.SATRegimenFiscal Where u.IdStatus = "A" Select New CatalogoModel With {.Id = u.IdRegimenFiscal, .Texto = u.Nombre}).OrderBy(Function(u) u.Id).ToList()

                ' Rows were limited to IdStatus "A" and ordered by Id before relabelling. The
                ' label gets the same "Id - NAME" form as the uso CFDI list.
                For Each item In StrucCatalogo
                    item.Texto = item.Id & " - " & item.Texto.Trim.ToUpper
                Next

                Return Request.CreateResponse(HttpStatusCode.OK, StrucCatalogo)

            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("catalogoSAT/getAllPeriodicidad/{idStatus}/{token}")>
        Public Function getAllPeriodicidad(
            <FromUri()> ByVal idStatus As String, <FromUri()> ByVal token As String) As HttpResponseMessage

            Try

                Dim StrucCatalogo As New List(Of CatalogoModel)

                Dim metodo As String = "catalogoSAT/getAllPeriodicidad/" & idStatus & "/" & token
                Dim ip = HttpContext.Current.Request.UserHostAddress
                Dim strucToken = GlobalFunctions.ValidateToken(token, True, ip)
                If Not strucToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
                End If

                'Leemos los datos de la tabla 
                If idStatus = "all" Then

                    ' "all" returns every row whatever its status. Any other value is compared
                    ' exactly with IdStatus, so an unknown status yields an empty list with 200.
                    StrucCatalogo = (From u In _dbEntities.SATPeriodicidad Select New CatalogoModel With {.Id = u.IdPeriodicidad, .Texto = u.Nombre}).OrderBy(Function(u) u.Id).ToList()

                Else

                    StrucCatalogo = (From u In _dbEntities.SATPeriodicidad Where u.IdStatus = idStatus Select New CatalogoModel With {.Id = u.IdPeriodicidad, .Texto = u.Nombre}).OrderBy(Function(u) u.Id).ToList()

                End If

                For Each item In StrucCatalogo
                    ' Unlike the uso CFDI and régimen lists, the label here is only the trimmed,
                    ' upper-cased name, with no Id prefix.
                    item.Texto = item.Texto.Trim.ToUpper
                Next

                Return Request.CreateResponse(HttpStatusCode.OK, StrucCatalogo)

            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("catalogoSAT/getAllMeses/{idPeriodicidad}/{token}")>
        Public Function getAllMeses(
            <FromUri()> ByVal idPeriodicidad As String, <FromUri()> ByVal token As String) As HttpResponseMessage

            Try

                ' Stays an empty list when idPeriodicidad is neither "04" nor "05", so such
                ' requests get 200 with an empty array.
                Dim StrucCatalogo As New List(Of CatalogoModel)

                ' idPeriodicidad is not part of this text, so error bodies show only the token.
                Dim metodo As String = "catalogoSAT/getAllMeses/" & token
                Dim ip = HttpContext.Current.Request.UserHostAddress
                Dim strucToken = GlobalFunctions.ValidateToken(token, True, ip)
                If Not strucToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
                End If

                'Leemos los datos de la tabla 
                If idPeriodicidad = "04" Then
                    ' AsEnumerable loads the whole SATMeses table into memory so CDbl can run on
                    ' each IdMeses. "04" keeps ids whose numeric value is up to 12. An id that is
                    ' not numeric makes CDbl throw, which ends in the catch.
                    StrucCatalogo = (From u In _dbEntities.SATMeses.AsEnumerable() Where CDbl(u.IdMeses) <= 12 Select New CatalogoModel With {.Id = u.IdMeses, .Texto = u.Nombre}).OrderBy(Function(u) u.Id).ToList()
                ElseIf idPeriodicidad = "05" Then
                    ' "05" keeps ids of 13 and above, the complement of the "04" branch. For
                    ' example, "12" appears only under "04" and "13" only under "05".
                    StrucCatalogo = (From u In _dbEntities.SATMeses.AsEnumerable() Where CDbl(u.IdMeses) >= 13 Select New CatalogoModel With {.Id = u.IdMeses, .Texto = u.Nombre}).OrderBy(Function(u) u.Id).ToList()
                End If

                For Each item In StrucCatalogo
                    item.Texto = item.Texto.Trim.ToUpper
                Next

                Return Request.CreateResponse(HttpStatusCode.OK, StrucCatalogo)

            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("catalogoSAT/getAllAños/{token}")>
        Public Function getAllAños(
            <FromUri()> ByVal token As String) As HttpResponseMessage

            Try
                Dim i As Integer

                Dim StrucCatalogo As New List(Of CatalogoModel)

                Dim metodo As String = "catalogoSAT/getAllAños/" & token
                Dim ip = HttpContext.Current.Request.UserHostAddress
                Dim strucToken = GlobalFunctions.ValidateToken(token, True, ip)
                If Not strucToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
                End If

                ' Adds one entry per year from 2021 through the server clock's current year
                ' inclusive, which is Now.Year minus 2020 entries. Id and Texto both hold the year
                ' text. The list is empty if the clock reads earlier than 2021.
                For i = 2021 To Now.Year
                    StrucCatalogo.Add(New CatalogoModel With {.Id = CStr(i), .Texto = CStr(i)})
                Next


                Return Request.CreateResponse(HttpStatusCode.OK, StrucCatalogo)

            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function


        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("catalogoSAT/getAllConfigFacturaGlobal/{idSucursal}/{token}")>
        Public Function getAllConfigFacturaGlobal(
            <FromUri()> ByVal idSucursal As String, <FromUri()> ByVal token As String) As HttpResponseMessage

            Try
                Dim metodo As String = "catalogoSAT/getAllConfigFacturaGlobal/" & token
                Dim ip = HttpContext.Current.Request.UserHostAddress
                Dim strucToken = GlobalFunctions.ValidateToken(token, True, ip)
                If Not strucToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
                End If
                Dim ConfigFacturaGlobal As ConfigFacturaGlobal
                ' An id of the form "prefix:concession" is resolved to a branch. The text after
                ' the first colon, up to any next colon, is matched against Sucursal.IdConcesion,
                ' and the text before the colon is ignored. For example, "a:b:c" looks up
                ' concession "b". First throws when no branch has that concession, which returns
                ' the 202 message.
                If idSucursal.Contains(":") Then
                    Dim split As String() = idSucursal.Split(":"c)
                    Dim concesion = split(1)
                    idSucursal = (From s In _dbEntities.Sucursal Where s.IdConcesion = concesion Select valorIdSucursal = s.IdSucursal).First

                End If
                ' The resolved or given branch id is handed to the helper, which performs all
                ' remaining lookups.
                ConfigFacturaGlobal = getAllConfigFacturaGlobal2(idSucursal)

                Return Request.CreateResponse(HttpStatusCode.OK, ConfigFacturaGlobal)

            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

        ''' <summary>
        ''' Builds the global-invoice settings from Configuracion keys plus per-branch email and
        ''' version overrides. Each Single throws when its key is missing or appears twice, so all
        ''' six FacturaGlobal keys must exist exactly once.
        ''' </summary>
        Public Function getAllConfigFacturaGlobal2(idSucursal As String) As ConfigFacturaGlobal
            Dim ConfigFacturaGlobal = New ConfigFacturaGlobal()
            With ConfigFacturaGlobal
                .RFC = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalRFC" Select c.Valor).Single
                .RazonSocial = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalRazonSocial" Select c.Valor).Single
                .IdUsoCFDI = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalUsoCFDI" Select c.Valor).Single
                .ClaveProducto = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalClaveProducto" Select c.Valor).Single
                .ClaveUnidad = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalClaveUnidad" Select c.Valor).Single
                .Descripcion = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalDescripcion" Select c.Valor).Single
            End With
            ' SingleOrDefault gives Nothing for an unknown branch or a null EmailFacturas, and
            ' then Email1 and Email2 stay unset. More than one matching branch throws.
            Dim EmailFacturas As String = (From s In _dbEntities.Sucursal Where s.IdSucursal = idSucursal Select valorEmail = s.EmailFacturas).SingleOrDefault
            If EmailFacturas IsNot Nothing Then
                With ConfigFacturaGlobal
                    Try
                        ' EmailFacturas is a comma list: "a@x,b@y" gives Email1 "a@x" and Email2
                        ' "b@y". Parts are not trimmed, so a space after the comma stays in
                        ' Email2.
                        .Email1 = EmailFacturas.Split(","c)(0)
                    Catch ex As Exception
                        .Email1 = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalEmail1" Select c.Valor).Single
                    End Try
                    Try
                        ' With a single address there is no index 1. The resulting exception sets
                        ' Email2 from the FacturaGlobalEmail2 value, while Email1 keeps the branch
                        ' address.
                        .Email2 = EmailFacturas.Split(","c)(1)
                    Catch ex As Exception
                        .Email2 = (From c In _dbEntities.Configuracion Where c.IdConfiguracion = "FacturaGlobalEmail2" Select c.Valor).Single
                    End Try

                End With
            End If
            ' Per-branch version comes from SucursalConfiguracion. With no row, the default "3.3"
            ' is used below, and duplicate rows make SingleOrDefault throw.
            Dim version As String = (From c In _dbEntities.SucursalConfiguracion Where c.IdSucursal = idSucursal And c.IdConfiguracion = "FacturaVersionSucursal" Select c.Valor).SingleOrDefault
            If version Is Nothing Then
                ConfigFacturaGlobal.Version = "3.3"
            Else
                ConfigFacturaGlobal.Version = version
            End If

            Return ConfigFacturaGlobal
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Releases the context only on explicit disposal. Web API disposes the controller
                ' once the request ends, so the context lives for a single request.
                _dbEntities.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
