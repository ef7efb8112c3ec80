' Serves branch lists to web clients: each endpoint checks the token in the route against the
' caller's IP, then answers with branch models built from the entity context. Two endpoints rely
' on getAllSucursalesActivas2, which filters active branches by the user's allowed list and puts a
' "Todas" entry first. The concessions endpoint builds on that list by inserting its own rows
' right after that first entry. Errors caught inside an endpoint come back as 202 Accepted with
' the exception message in place of a list.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class SucursalController
        Inherits ApiController

        ''' <summary>
        ''' A single context per controller instance, so every query in the endpoints and in
        ''' getAllSucursalesActivas2 runs through the same context.
        ''' </summary>
        Dim _dbEntities As New AlraTecPoSEntities

        <HttpGet>
        <Route("sucursal/getAllSucursales/{token}")>
        Public Function getAllSucursales(<FromUri()> token As String) As HttpResponseMessage
            Try
                ' Built only to go into the Unauthorized error body, so the client can see which
                ' route refused the token.
                Dim uri As String = "sucursal/getAllSucursales/" & token
                Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

                ' The result carries Valido, which gates the request, and IdUsuario, which the
                ' other endpoints read.
                Dim validacion = ValidateToken(token, True, ip)

                If Not validacion.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                                                      CreateError(HttpStatusCode.Unauthorized,
                                                                  uri, "El token es inválido"))
                End If
                ' Every branch is returned whatever its status, in Orden order. The display text
                ' joins warehouse id and name, so warehouse 12 and name Centro give "12 - Centro".
                Dim items As List(Of Models.SucursalModel) = (From s In _dbEntities.Sucursal
                                                              Order By s.Orden
                                                              Select New Models.SucursalModel With {
                                                                  .IdSucursal = s.IdSucursal,
                                                                  .SucursalTxt = s.IdAlmacen & " - " & s.Nombre,
                                                                  .Nombre = s.Nombre,
                                                                  .IdConcesion = s.IdConcesion,
                                                                  .IdAlmacen = s.IdAlmacen,
                                                                  .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre,
                                                                  .IdStatus = s.IdStatus,
                                                                  .IdTipoSucursal = s.IdTipoSucursal,
                                                                  .Domicilio = s.Domicilio
                                                                  }).ToList

                Return Request.CreateResponse(HttpStatusCode.OK, items)
            Catch ex As Exception
                ' The status is 202 rather than an error code, so clients must check the body type
                ' to tell a failure from a list.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try
        End Function

        <HttpGet>
        <Route("sucursal/getAllSucursales/A/{token}")>
        Public Function getAllSucursalesActivas(<FromUri()> token As String) As HttpResponseMessage
            Try
                Dim uri As String = "sucursal/getAllSucursales/A/" & token
                Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

                ' The same check as in getAllSucursales, but only Valido is read here.
                If Not ValidateToken(token, True, ip).Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                                                      CreateError(HttpStatusCode.Unauthorized,
                                                                  uri, "El token es inválido"))
                End If

                ' A second validation call is used to get the user id for filtering.
                Dim idUsuario As Integer = ValidateToken(token, True, ip).IdUsuario

                ' The list already holds "Todas" at index 0 and only the branches this user may
                ' see.
                Dim items As List(Of Models.SucursalModel) = getAllSucursalesActivas2(idUsuario)

                Return Request.CreateResponse(HttpStatusCode.OK, items)
            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try
        End Function
        <HttpGet>
        <Route("sucursal/getAllSucursales/C/{token}")>
        Public Function getAllSucursalesConcesiones(<FromUri()> token As String) As HttpResponseMessage
            Try
                Dim uri As String = "sucursal/getAllSucursales/C/" & token
                Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

                If Not ValidateToken(token, True, ip).Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                                                      CreateError(HttpStatusCode.Unauthorized,
                                                                  uri, "El token es inválido"))
                End If

                Dim idUsuario As Integer = ValidateToken(token, True, ip).IdUsuario

                Dim items As List(Of Models.SucursalModel) = getAllSucursalesActivas2(idUsuario)
                ' These are the concessions of the user's branches, which the query below lists.
                Dim idsSucursales = items.Select(Function(a) a.IdConcesion).Distinct.ToList

                ' Concession rows reuse the branch model. Their id is given a "C:" prefix and
                ' their type is "C", so clients can tell them apart from real branches.
                Dim concesiones = (From c In _dbEntities.Concesion
                                   Where idsSucursales.Contains(c.IdConcesion)
                                   Order By c.Nombre
                                   Select New Models.SucursalModel With {
                                       .IdSucursal = "C:" & c.IdConcesion,
                                       .SucursalTxt = c.Nombre,
                                       .Nombre = c.Nombre,
                                       .IdConcesion = c.IdConcesion,
                                       .IdAlmacen = c.IdConcesion,
                                       .AlmacenTxt = c.IdConcesion & " - " & c.Nombre,
                                       .IdTipoSucursal = "C"
                                       }).ToList

                ' The inserts start at index 1, so the "Todas" entry stays first and the
                ' concessions follow it in name order. For example, [Todas, S1, S2] with
                ' concession X becomes [Todas, C:X, S1, S2]. If there are no concessions, the loop
                ' does not run.
                For index = 1 To concesiones.Count
                    items.Insert(index, concesiones(index - 1))
                Next

                ' This compares each row's IdSucursal against the collected concession ids. If any
                ' row is not among them, a "PLS" row is inserted at index 1, ahead of the
                ' concession rows.
                If items.Where(Function(a) Not idsSucursales.Contains(a.IdSucursal)).Select(Function(a) a.IdSucursal).Count > 0 Then
                    items.Insert(1, New Models.SucursalModel With {
                                 .IdSucursal = "PLS",
                                 .SucursalTxt = "Sucursales PLS",
                                 .Nombre = "Sucursales PLS"
                    })
                End If


                Return Request.CreateResponse(HttpStatusCode.OK, items)
            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try
        End Function

        ''' <summary>
        ''' Not routed, and it is called directly by the two endpoints. The result is always
        ''' non-empty, because "Todas" is added after filtering.
        ''' </summary>
        Public Function getAllSucursalesActivas2(idUsuario As Integer) As List(Of Models.SucursalModel)

            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' Only status "A" is kept, ordered by warehouse and then by name. This order comes
            ' before the user filter below, and the filter does not change it.
            Dim items As List(Of Models.SucursalModel) = (From s In _dbEntities.Sucursal
                                                          Where s.IdStatus = "A"
                                                          Order By s.IdAlmacen, s.Nombre
                                                          Select New Models.SucursalModel With {
                                                       .IdSucursal = s.IdSucursal,
                                                       .SucursalTxt = s.IdAlmacen & " - " & s.Nombre,
                                                       .Nombre = s.Nombre,
                                                       .IdConcesion = s.IdConcesion, .ConcesionTxt = s.Concesion.Nombre,
                                                       .IdAlmacen = s.IdAlmacen,
                                                       .AlmacenTxt = s.IdAlmacen & " - " & s.Almacen.Nombre,
                                                       .IdStatus = s.IdStatus,
                                                       .IdTipoSucursal = s.IdTipoSucursal,
                                                       .Domicilio = s.Domicilio
                                                       }).ToList


            ' Single throws if the id matches no user or more than one. In the endpoints, that
            ' exception becomes the 202 reply.
            Dim usuario As Usuario = (From u In _dbEntities.Usuario
                                      Where u.IdUsuario = idUsuario
                                      Select u).Single
            ' A null list means no filter, so the user gets all active branches.
            If Not usuario.Sucursales Is Nothing Then
                ' A "000" entry in the comma-separated text skips the filter, so the user sees
                ' every active branch.
                If Not usuario.Sucursales.Split(","c).Contains("000") Then
                    ' Entries are matched to IdSucursal as exact strings without trimming, so
                    ' "01,02" keeps branches 01 and 02, while "01, 02" keeps only 01.
                    Dim sucursales As List(Of String) = usuario.Sucursales.Split(","c).ToList
                    items = items.Where(Function(a) sucursales.Contains(a.IdSucursal)).Select(Function(a) a).ToList
                End If
            End If

            ' This is added after filtering so it survives any user list. Index 0 is where
            ' getAllSucursalesConcesiones expects to find it.
            items.Insert(0, New Models.SucursalModel With {
                                 .IdSucursal = "000",
                                 .SucursalTxt = "Todas",
                                 .Nombre = "Todas"
                        })
            Return items
        End Function
    End Class
End Namespace
