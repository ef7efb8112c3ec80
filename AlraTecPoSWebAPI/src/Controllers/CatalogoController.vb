Imports System.Data.Entity
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Public Class CatalogoController
        Inherits ApiController

        ''' <summary>
        ''' Web API creates a new controller for each request, so every request works with its own
        ''' context.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities()

        ''' <summary>
        ''' The Route attribute fixes the URL, and the token is bound from its last path segment. A
        ''' request without that segment does not match this route at all.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllPromoVigente/{token}")>
        Public Function getAllPromoVigente(<FromUri> token As String) As HttpResponseMessage
            ' The operation text is built from the route, token included. It is only used in the
            ' 401 error body.
            Dim operation = $"catalogo/getAllPromoVigente/{token}"
            ' UserHostAddress is the direct peer's address and goes to ValidateToken with the
            ' token and True. It is read through HttpContext.Current, which is set only when the
            ' API runs inside the ASP.NET pipeline.
            Dim client = HttpContext.Current.Request.UserHostAddress
            ' The token is checked before any table is read. A failed check returns 401 and stops
            ' the method, so no catalog data is sent.
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                ' CreateResponse serializes the CreateError result through content negotiation, so
                ' the 401 body comes in the same format the client asked for on success.
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            Dim lst As New List(Of CatalogoModel)
            Dim c0 As New CatalogoModel
            ' Ids are strings. "True" and "False" match Boolean.ToString output, and "all" stands
            ' for no filter.
            c0.Id = "all"
            c0.Texto = "Todos"
            lst.Add(c0)
            Dim c1 As New CatalogoModel
            c1.Id = "True"
            c1.Texto = "Si"
            lst.Add(c1)
            Dim c2 As New CatalogoModel
            c2.Id = "False"
            c2.Texto = "No"
            lst.Add(c2)
            ' Once the token is valid, the response is always these three entries with status 200.
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Same check-then-build flow as getAllPromoVigente, with four fixed options: "all" plus
        ''' the codes CAT, PROD and SEG, each with a Spanish label.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoCatProdSeg/{token}")>
        Public Function getAllTipoCatProdSeg(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoCatProdSeg/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            Dim lst As New List(Of CatalogoModel)
            Dim c0 As New CatalogoModel
            c0.Id = "all"
            c0.Texto = "Todos"
            lst.Add(c0)
            Dim c1 As New CatalogoModel
            c1.Id = "CAT"
            c1.Texto = "Por Categoría"
            lst.Add(c1)
            Dim c2 As New CatalogoModel
            c2.Id = "PROD"
            c2.Texto = "Por Producto"
            lst.Add(c2)
            Dim c3 As New CatalogoModel
            c3.Id = "SEG"
            c3.Texto = "Por Segmento"
            lst.Add(c3)
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function


        ''' <summary>
        ''' Reads TipoPromocion and returns every row with its three flags. Unlike
        ''' getAllTipoPromoParaFiltro, it adds no sentinel entry.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoPromo/{token}")>
        Public Function getAllTipoPromo(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoPromo/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            ' If(x, False) on a nullable flag is a null-coalesce, so a NULL column becomes False
            ' while True and False pass through. ToList runs the query at this point, and an empty
            ' table yields an empty list with status 200.
            Dim lst = (From tp In _dbEntities.TipoPromocion
                       Order By tp.Orden
                       Select New TipoPromocionModel With {
                           .IdTipoPromocion = tp.IdTipoPromocion,
                           .Nombre = tp.Nombre,
                           .ValeEmpresarial = If(tp.ValeEmpresarial, False),
                           .Cupon = If(tp.Cupon, False),
                           .PublicoGeneral = If(tp.PublicoGeneral, False)
                       }).ToList
            ' Rows keep their Orden order, and every row carries all three flags.
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        <HttpGet>
        <Route("catalogo/getAllTipoPromoParaFiltro/{token}")>
        Public Function getAllTipoPromoParaFiltro(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoPromoParaFiltro/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            ' Only ValeEmpresarial is filled here. Cupon and PublicoGeneral keep the model's
            ' default, unlike getAllTipoPromo.
            Dim lst = (From tp In _dbEntities.TipoPromocion
                       Order By tp.Orden
                       Select New TipoPromocionModel With {
                           .IdTipoPromocion = tp.IdTipoPromocion,
                           .Nombre = tp.Nombre,
                           .ValeEmpresarial = If(tp.ValeEmpresarial, False)
                       }).ToList

            ' The fixed entry sets only Id and Nombre, so its flags keep the model defaults.
            Dim s0 As New TipoPromocionModel
            s0.IdTipoPromocion = "VEMPR"
            s0.Nombre = "Vale Empresarial"
            ' Insert at index 2 needs at least two table rows; otherwise List.Insert throws
            ' ArgumentOutOfRangeException and the request fails. With rows A, B, C the list
            ' becomes A, B, VEMPR, C here, and all, A, B, VEMPR, C after the next insert.
            lst.Insert(2, s0)
            ' agregamos valor "todos"
            Dim s1 As New TipoPromocionModel
            ' Like the VEMPR entry, the "all" entry sets only Id and Nombre and leaves every flag
            ' at its default.
            s1.IdTipoPromocion = "all"
            s1.Nombre = "Todos"
            ' This runs after the "Vale Empresarial" insert on purpose. Doing it first would shift
            ' that entry one place earlier, between the first and second table rows.
            lst.Insert(0, s1)

            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Returns TipoPublico rows ordered by Orden, with Detalle as well as Nombre. Nothing is
        ''' added or filtered.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoPublico/{token}")>
        Public Function getAllTipoPublico(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoPublico/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            Dim lst = (From tp In _dbEntities.TipoPublico
                       Order By tp.Orden
                       Select New TipoPublicoModel With {
                           .IdTipoPublico = tp.IdTipoPublico,
                           .Nombre = tp.Nombre,
                           .Detalle = tp.Detalle
                           }).ToList

            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' The next three actions share one shape. A table ordered by Orden is mapped to
        ''' CatalogoModel, with the table's key as Id and Nombre as Texto, and returned without any
        ''' "all" entry.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoTurno/{token}")>
        Public Function getAllTipoTurno(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoTurno/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            Dim lst = (From tt In _dbEntities.TipoTurno
                       Order By tt.Orden
                       Select New CatalogoModel With {
                           .Id = tt.IdTipoTurno,
                           .Texto = tt.Nombre
                           }).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Same shape as getAllTipoTurno, reading TipoAlta.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoAlta/{token}")>
        Public Function getAllTipoAlta(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoAlta/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            Dim lst = (From tt In _dbEntities.TipoAlta
                       Order By tt.Orden
                       Select New CatalogoModel With {
                           .Id = tt.IdTipoAlta,
                           .Texto = tt.Nombre
                           }).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Same shape as getAllTipoTurno, reading TipoBaja.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoBaja/{token}")>
        Public Function getAllTipoBaja(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoBaja/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            Dim lst = (From tt In _dbEntities.TipoBaja
                       Order By tt.Orden
                       Select New CatalogoModel With {
                           .Id = tt.IdTipoBaja,
                           .Texto = tt.Nombre
                           }).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' This is the first of three payment-type lists. All three read the same rows in the same
        ''' order and differ only in the fixed entries placed before those rows.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoPago/{token}")>
        Public Function getAllTipoPago(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoPago/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            ' Payment types are ordered by OrdenFactura, not Orden, in all three payment lists.
            Dim lst = (From t In _dbEntities.TipoPago Order By t.OrdenFactura Select New TipoPagoModel With {.IdTipoPago = t.IdTipoPago, .Nombre = t.Nombre}).ToList

            ' The insert runs after ToList, so "all" is at index 0 and the first table row moves
            ' to index 1. An empty table still returns this one entry.
            lst.Insert(0, New TipoPagoModel With {.IdTipoPago = "all", .Nombre = "Todos"})

            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Adds "Mixto" and "SinPago" after "all" and ahead of the table rows.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoPago2/{token}")>
        Public Function getAllTipoPago2(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoPago2/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            Dim lst = (From t In _dbEntities.TipoPago Order By t.OrdenFactura Select New TipoPagoModel With {.IdTipoPago = t.IdTipoPago, .Nombre = t.Nombre}).ToList

            ' The inserts run at indexes 0, 1, 2 in rising order, so each entry lands at the index
            ' it names, even on an empty table. With rows X, Y the result is all, Mixto, SinPago,
            ' X, Y. Running Insert(2) first would instead give all, Mixto, X, Y, SinPago.
            lst.Insert(0, New TipoPagoModel With {.IdTipoPago = "all", .Nombre = "Todos"})
            lst.Insert(1, New TipoPagoModel With {.IdTipoPago = "Mixto", .Nombre = "Mixto"})
            lst.Insert(2, New TipoPagoModel With {.IdTipoPago = "SinPago", .Nombre = "Sin Pago"})

            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Variant that puts only "all" and "Mixto" before the table rows.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllTipoPago3/{token}")>
        Public Function getAllTipoPago3(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllTipoPago3/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            Dim lst = (From t In _dbEntities.TipoPago Order By t.OrdenFactura Select New TipoPagoModel With {.IdTipoPago = t.IdTipoPago, .Nombre = t.Nombre}).ToList

            lst.Insert(0, New TipoPagoModel With {.IdTipoPago = "all", .Nombre = "Todos"})
            ' Same prefix as getAllTipoPago2 but without "Sin Pago"; the table rows start at index
            ' 2.
            lst.Insert(1, New TipoPagoModel With {.IdTipoPago = "Mixto", .Nombre = "Mixto"})

            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Returns only the statuses whose Id is "A" or "I", ordered by Orden.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllStatus/AI/{token}")>
        Public Function getAllStatusAI(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllStatus/AI/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            ' VB Or is translated to SQL OR here, so its non-short-circuit behaviour in .NET plays
            ' no part. If either code has no row, the list is just shorter.
            Dim lst = (From s In _dbEntities.Status
                       Where s.IdStatus = "A" Or s.IdStatus = "I"
                       Order By s.Orden
                           Select New CatalogoModel With {
                               .Id = s.IdStatus,
                               .Texto = s.Nombre
                               }).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Returns every Estado with its Id and name, with no "all" entry.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllEstados/{token}")>
        Public Function getAllEstados(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllEstados/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            ' States are sorted by Nombre because no Orden column is used here.
            Dim lst = (From c In _dbEntities.Estado Order By c.Nombre
                       Select New EstadoModel With {
                           .IdEstado = c.IdEstado,
                           .Nombre = c.Nombre
                           }).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Returns the municipalities of one state. idEstado comes from the path and is compared as
        ''' a string to Municipio.IdEstado.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllMunicipios/{idEstado}/{token}")>
        Public Function getAllMunicipios(<FromUri> idEstado As String, <FromUri> token As String) As HttpResponseMessage
            ' idEstado is part of the operation text, so a rejected call's error body shows the
            ' state that was asked for.
            Dim operation = $"catalogo/getAllMunicipios/{idEstado}/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            ' Order By before Where still yields a filtered, name-sorted list. An unknown idEstado
            ' returns an empty list with status 200, not an error.
            Dim lst = (From m In _dbEntities.Municipio Order By m.Nombre
                       Where m.IdEstado = idEstado
                       Select New MunicipioModel With {
                           .IdMunicipio = m.IdMunicipio,
                           .Nombre = m.Nombre
                           }).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Lists the Colonia rows for one postal code, sorted by Nombre and sent in upper case, and
        ''' always ends with an "OTRA" entry.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllColonias/{codigoPostal}/{token}")>
        Public Function getAllColonias(<FromUri> codigoPostal As String, <FromUri> token As String) As HttpResponseMessage
            ' The postal code from the path is matched exactly against Colonia.CodigoPostal and
            ' also copied into the "OTRA" entry.
            Dim operation = $"catalogo/getAllColonias/{codigoPostal}/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If
            ' This runs in SQL through LINQ to Entities, so ToUpper and the CodigoPostal1
            ' navigation become part of the query rather than .NET calls on loaded objects.
            Dim lst = (From c In _dbEntities.Colonia Order By c.Nombre
                       Where c.CodigoPostal = codigoPostal
                       Select New ColoniaModel With {
                           .CodigoPostal = c.CodigoPostal,
                           .IdColonia = c.IdColonia,
                           .Nombre = c.Nombre.ToUpper,
                           .IdMunicipio = c.CodigoPostal1.IdMunicipio,
                           .IdEstado = c.CodigoPostal1.IdEstado
                           }).ToList
            ' pone la opción OTRA al final...
            Dim c0 As New ColoniaModel With {
                .CodigoPostal = codigoPostal,
                .IdColonia = "-",
                .Nombre = "OTRA",
                .IdMunicipio = Nothing,
                .IdEstado = Nothing
                }
            ' Added after the query, so "OTRA" is always last and is returned even when the postal
            ' code matches no rows. In that case the list holds only this entry. It has no
            ' municipality or state, unlike the table rows.
            lst.Add(c0)
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Fixed three-entry list like getAllPromoVigente, but with "-" instead of "all" as the
        ''' first Id. No table is read.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllKit/{token}")>
        Public Function getAllKit(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllKit/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            Dim lst As New List(Of CatalogoModel)
            Dim c0 As New CatalogoModel
            ' This list uses "-" as the "all" value, while getAllPromoVigente and
            ' getAllTipoCatProdSeg use "all". Clients must send the value that matches the
            ' endpoint.
            c0.Id = "-"
            c0.Texto = "Todos"
            lst.Add(c0)
            Dim c1 As New CatalogoModel
            c1.Id = "True"
            c1.Texto = "Si"
            lst.Add(c1)
            Dim c2 As New CatalogoModel
            c2.Id = "False"
            c2.Texto = "No"
            lst.Add(c2)
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Builds the cashier list from profiles flagged PoSCaja. For each such profile it takes
        ''' one linked user, sorts the list by its text and puts "Todas" first.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllCajeros/{token}")>
        Public Function getAllCajeros(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllCajeros/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            ' ToList loads the profiles before the loop, so the per-profile queries below run with
            ' no reader still open on this one. The equality test also leaves out any row whose
            ' flag is NULL.
            Dim perfiles =
                (From p In _dbEntities.Perfil Where p.PoSCaja = True Select p).ToList

            Dim lst As New List(Of CatalogoModel)

            For Each pf In perfiles
                ' The query below captures pfx, and its IdPerfil is read when FirstOrDefault runs
                ' inside this same iteration.
                Dim pfx = pf
                ' Each profile adds at most one user, the first the database returns; with no
                ' Order By that choice is not fixed. Profiles with no user are skipped. A user
                ' linked to two cashier profiles is listed twice. This runs one query per profile.
                Dim c = (From up In _dbEntities.UsuarioPerfil Where up.IdPerfil = pfx.IdPerfil Select up.Usuario).FirstOrDefault
                If c IsNot Nothing Then
                    Dim c0 As New CatalogoModel
                    ' Id takes the user's Usuario1 value, which is repeated in the text. For
                    ' example, Nombre "N " with Usuario1 "u1" gives the text "N (u1)".
                    c0.Id = c.Usuario1
                    ' Nombre must not be null, or Trim throws and the request fails. The text
                    ' reads "name (user)", so the later sort orders by name first and by user only
                    ' when names tie.
                    c0.Texto = $"{c.Nombre.Trim} ({c.Usuario1})"
                    lst.Add(c0)
                End If
            Next
            ' The list is sorted before "Todas" is added, so that entry stays first whatever the
            ' names are.
            lst = (From x In lst Order By x.Texto Select x).ToList
            ' "Todas" uses "-" as its Id, like getAllKit and getAllConcesiones.
            lst.Insert(0, New CatalogoModel With {.Id = "-", .Texto = "Todas"})
            ' "Todas" is at index 0, followed by the cashiers. With no cashier profile, or none
            ' that has a user, the list holds only "Todas".
            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

        ''' <summary>
        ''' Concession list ordered by Orden, with two fixed entries in front.
        ''' </summary>
        <HttpGet>
        <Route("catalogo/getAllConcesiones/{token}")>
        Public Function getAllConcesiones(<FromUri> token As String) As HttpResponseMessage
            Dim operation = $"catalogo/getAllConcesiones/{token}"
            Dim client = HttpContext.Current.Request.UserHostAddress
            If Not (GlobalFunctions.ValidateToken(token, True, client).Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            ' Id is IdConcesion and Texto is the name, the same CatalogoModel shape as the other
            ' table-backed lists.
            Dim lst = (From c In _dbEntities.Concesion Order By c.Orden
                           Select New CatalogoModel With {
                               .Id = c.IdConcesion,
                               .Texto = c.Nombre
                               }).ToList
            ' Inserting at 0 and then 1 gives the order Todas, Sucursales PLS, then the table
            ' rows. Both inserts work on an empty table, because each index is at most the count
            ' at that moment.
            lst.Insert(0, New CatalogoModel With {.Id = "-", .Texto = "Todas"})
            ' "PLS" is a fixed entry at index 1, ahead of every table row. A table row with the
            ' same Id would appear a second time further down.
            lst.Insert(1, New CatalogoModel With {.Id = "PLS", .Texto = "Sucursales PLS"})

            Return Request.CreateResponse(HttpStatusCode.OK, lst)

        End Function

    End Class

End Namespace
