' Saves a points promotion sent as a PromocionPuntosSaveModel, creating it when no row has its id
' and updating it otherwise, then rebuilding its child rows. guardar checks the token, fills the
' header entity and saves it first, so that each helper receives the promotion's
' IdPromocionPuntos. Each child helper deletes that promotion's existing rows with raw SQL, adds
' the rows from the model's lists and saves, so child sets are replaced rather than merged.
' Afterwards the PromocionesPuntos Sync row is stamped and a Log entry is written, each with its
' own SaveChanges.
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits System.Web.Http.ApiController

        <HttpPost>
        <Route("promocionPuntos/guardar/{UUID}/{token}")>
        Public Function guardar(<FromBody> promocionPuntos As PromocionPuntosSaveModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage

            ' Built only to be placed in the error body of the unauthorized response.
            Dim endpoint As String = "promocionPuntos/savePromocion/" & UUID & "/" & token
            Dim IP = HttpContext.Current.Request.UserHostAddress
            ' Only this first check passes True and the caller's IP. Later calls pass False and an
            ' empty IP, and only read Usuario or IP from the result.
            If ValidateToken(token, True, IP).Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, endpoint, "El token es inválido"))
            End If

            Dim nuevo As Boolean = False
            ' An id with no matching row gives Nothing and sends the request to the create branch.
            ' More than one match would throw.
            Dim prom = _dbEntities.PromocionPuntos.SingleOrDefault(Function(p) p.IdPromocionPuntos = promocionPuntos.IdPromocionPuntos)

            ' A new promotion gets only the creation stamps and an existing one only the edit
            ' stamps, so the other pair keeps its earlier value.
            If prom Is Nothing Then
                nuevo = True
                prom = New PromocionPuntos()
                prom.UsuarioCreacion = ValidateToken(token, False, "").Usuario
                prom.FechaCreacion = MexicoTime(Now)
                ' The entity is added before its fields are filled. The assignments below still
                ' reach the database because the context tracks this same object.
                _dbEntities.PromocionPuntos.Add(prom)
            Else
                prom.UsuarioEdicion = ValidateToken(token, False, "").Usuario
                prom.FechaEdicion = MexicoTime(Now)
            End If

            With prom
                .Nombre = promocionPuntos.Nombre
                .Texto = promocionPuntos.Texto
                .IdStatus = promocionPuntos.IdStatus
                .IdTipoPromocion = promocionPuntos.IdTipoPromocion
                .IdTipoPublico = promocionPuntos.IdTipoPublico
                ' The lowest-price flag is copied only for PORC2 promotions. For other types, an
                ' edit keeps whatever value was stored before.
                If promocionPuntos.IdTipoPromocion = "PORC2" Then
                    .AplicaProductoMenorPrecio = promocionPuntos.AplicaProductoMenorPrecio
                End If
                ' An empty purchase segment category leaves the stored value unchanged. The
                ' discount segment category below is always overwritten, even with an empty value.
                If promocionPuntos.IdTipoCatProdSegCompra <> "" Then
                    .IdTipoCatProdSegCompra = promocionPuntos.IdTipoCatProdSegCompra
                End If
                .IdTipoCatProdSegDescuento = promocionPuntos.IdTipoCatProdSegDescuento
                .FechaInicial = ConvertToDate(promocionPuntos.FechaInicialTxt)
                .FechaFinal = ConvertToDate(promocionPuntos.FechaFinalTxt)
                .Domingo = promocionPuntos.Domingo
                .Lunes = promocionPuntos.Lunes
                .Martes = promocionPuntos.Martes
                .Miercoles = promocionPuntos.Miercoles
                .Jueves = promocionPuntos.Jueves
                .Viernes = promocionPuntos.Viernes
                .Sabado = promocionPuntos.Sabado
                ' Empty hour text is stored as Nothing instead of being passed to ConvertToHour.
                ' The same rule applies to HoraFinal.
                If promocionPuntos.HoraInicialTxt = "" Then
                    .HoraInicial = Nothing
                Else
                    .HoraInicial = ConvertToHour(promocionPuntos.HoraInicialTxt)
                End If
                If promocionPuntos.HoraFinalTxt = "" Then
                    .HoraFinal = Nothing
                Else
                    .HoraFinal = ConvertToHour(promocionPuntos.HoraFinalTxt)
                End If
                .Porcentaje = promocionPuntos.Porcentaje
                .Monto = promocionPuntos.Monto
                .Automatica = promocionPuntos.Automatica
                .Web = promocionPuntos.Web
                .PoS = promocionPuntos.PoS
                .AplicaAcumulacion = promocionPuntos.AplicaAcumulacion
                .AplicaCanje = promocionPuntos.AplicaCanje
                ' Client and code settings are copied only for the VEMPR audience. For other
                ' audiences, an edit keeps the earlier values.
                If promocionPuntos.IdTipoPublico = "VEMPR" Then
                    .IdCliente = promocionPuntos.IdCliente
                    .GenerarCodigos = promocionPuntos.GenerarCodigos
                    .CantidadCodigos = promocionPuntos.CantidadCodigos
                End If
                .IdAlmacenTraspaso = promocionPuntos.IdAlmacenTraspaso
                ' True when "000" appears anywhere in the branch list. For example, {"000","12"}
                ' gives True and {"12"} gives False. savePromocionPuntosSucursales uses the same
                ' test.
                .TodasSucursales = (From s In promocionPuntos.AllSucursales Where s = "000" Select s).Count > 0
            End With

            ' This save has to come before the helpers. The id handed to them is read from prom
            ' after this save, which is what a newly added row needs.
            _dbEntities.SaveChanges()

            'Guardar Imagenes
            saveImagenPoS(prom.IdPromocionPuntos, promocionPuntos)
            saveImagenWeb(prom.IdPromocionPuntos, promocionPuntos)

            'Guardar Categorias
            savePromocionPuntosCategorias(prom.IdPromocionPuntos, promocionPuntos, token)

            'Guardar Productos
            savePromocionPuntosProductos(prom.IdPromocionPuntos, promocionPuntos, token)

            'Guardar Segmentos
            savePromocionPuntosSegmentos(prom.IdPromocionPuntos, promocionPuntos, token)

            'Guardar Sucursales
            savePromocionPuntosSucursales(prom.IdPromocionPuntos, promocionPuntos, token)

            'Guardar Codigos
            If nuevo And promocionPuntos.GenerarCodigos Then
                ' Codes are generated only when the promotion is created. Editing an existing
                ' promotion never adds codes, even with GenerarCodigos set.
                savePromocionPuntosCodigos(prom.IdPromocionPuntos, promocionPuntos, token)
            End If

            ' Single throws when there is no Sync row with this id, or when there is more than
            ' one.
            Dim s1 = _dbEntities.Sync.Single(Function(a) a.IdSync = "PromocionesPuntos")
            s1.FechaEdicion = MexicoTime(Now)
            s1.UsuarioEdicion = ValidateToken(token, False, "").Usuario
            ' Saved separately from the child rows, so the sync stamp is written only after every
            ' helper has finished.
            _dbEntities.SaveChanges()

            Dim log As New Log

            'Quí guardamos un Item diferente para cada lugar donde queremos que aparezca el log:
            'TipoItem1 = Módulo en el programa donde se hizo la modificación
            'Item1 = Folio del documento
            'TipoItem2= Tipo de documento que se grabó
            'Item2=Identificador del documento
            log.Equipo = UUID
            ' The IP comes from the token result, not from the request address read at the start.
            log.IP = ValidateToken(token, False, "").IP
            log.Fecha = MexicoTime(Now)
            log.Usuario = ValidateToken(token, False, "").Usuario
            log.TipoItem1 = "Promoción de Puntos"
            ' Item1 gets the numeric id and Item2 the promotion name, matching the layout
            ' described above.
            log.Item1 = prom.IdPromocionPuntos
            log.TipoItem2 = "Promoción de Puntos"
            log.Item2 = prom.Nombre
            log.Detalle = "SE GUARDO LA PROMOCION DE PUNTOS"
            _dbEntities.Log.Add(log)
            _dbEntities.SaveChanges()

            ' The response body is only the promotion id, which a caller needs to refer to a newly
            ' created promotion.
            Return Request.CreateResponse(Of Integer)(HttpStatusCode.OK, prom.IdPromocionPuntos)
        End Function

        ''' <summary>
        ''' Replaces the promotion's category rows: purchase categories become COM rows and discount
        ''' categories become DESC rows. A category in both lists yields two rows that differ only
        ''' in IdTipoCompraDescuento.
        ''' </summary>
        Private Function savePromocionPuntosCategorias(idPromocionPuntos As Integer, promocion As PromocionPuntosSaveModel, token As String) As Boolean
            Dim deleteSql = "DELETE FROM PromocionPuntosCategoria WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim deleteSqlp As New List(Of SqlParameter)
            deleteSqlp.Add(New SqlParameter("@IdPromocionPuntos", idPromocionPuntos))
            ' ExecuteSqlCommand runs at once rather than waiting for SaveChanges. That guarantees
            ' the old rows are gone before the new ones are inserted below.
            _dbEntities.Database.ExecuteSqlCommand(deleteSql, deleteSqlp.ToArray)

            For Each c In promocion.AllCategoriasCompra

                Dim pc As New PromocionPuntosCategoria
                pc.IdPromocionPuntos = idPromocionPuntos
                pc.IdCategoria = c
                pc.IdTipoCompraDescuento = "COM"
                _dbEntities.PromocionPuntosCategoria.Add(pc)

            Next

            For Each c In promocion.AllCategoriasDescuento

                Dim pc As New PromocionPuntosCategoria
                pc.IdPromocionPuntos = idPromocionPuntos
                pc.IdCategoria = c
                pc.IdTipoCompraDescuento = "DESC"
                _dbEntities.PromocionPuntosCategoria.Add(pc)

            Next

            _dbEntities.SaveChanges()

            Return True

        End Function

        ''' <summary>
        ''' Replaces the promotion's product rows from three lists: purchase (COM), discount (DESC)
        ''' and gift (REG).
        ''' </summary>
        Private Function savePromocionPuntosProductos(idPromocionPuntos As Integer, promocion As PromocionPuntosSaveModel, token As String) As Boolean
            Dim deleteSql = "DELETE FROM PromocionPuntosProducto WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim deleteSqlp As New List(Of SqlParameter)
            deleteSqlp.Add(New SqlParameter("@IdPromocionPuntos", idPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(deleteSql, deleteSqlp.ToArray)

            For Each c In promocion.AllProductosCompra

                Dim pp As New PromocionPuntosProducto
                With pp
                    .IdPromocionPuntos = idPromocionPuntos
                    ' Each entry has the form "id:code". For example, "15:ABC" gives IdProducto 15
                    ' and CodigoProducto "ABC". An entry without a colon, or with a non-numeric
                    ' id, throws.
                    .IdProducto = CInt(c.Split(":")(0))
                    .CodigoProducto = c.Split(":")(1)
                    .IdTipoCompraDescuento = "COM"
                End With

                _dbEntities.PromocionPuntosProducto.Add(pp)

            Next

            For Each c In promocion.AllProductosDescuento

                Dim pp As New PromocionPuntosProducto
                With pp
                    .IdPromocionPuntos = idPromocionPuntos
                    .IdProducto = CInt(c.Split(":")(0))
                    .CodigoProducto = c.Split(":")(1)
                    .IdTipoCompraDescuento = "DESC"
                End With
                _dbEntities.PromocionPuntosProducto.Add(pp)

            Next

            ' Gift products share the table with the other two lists and are told apart only by
            ' the REG type.
            For Each c In promocion.AllProductosRegalo

                Dim pp As New PromocionPuntosProducto
                With pp
                    .IdPromocionPuntos = idPromocionPuntos
                    .IdProducto = CInt(c.Split(":")(0))
                    .CodigoProducto = c.Split(":")(1)
                    .IdTipoCompraDescuento = "REG"
                End With
                _dbEntities.PromocionPuntosProducto.Add(pp)

            Next

            _dbEntities.SaveChanges()

            Return True

        End Function


        ''' <summary>
        ''' Replaces the promotion's segment rows, with COM rows for purchase segments and DESC rows
        ''' for discount segments, in the same way as categories.
        ''' </summary>
        Private Function savePromocionPuntosSegmentos(idPromocionPuntos As Integer, promocion As PromocionPuntosSaveModel, token As String) As Boolean
            Dim deleteSql = "DELETE FROM PromocionPuntosSegmento WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim deleteSqlp As New List(Of SqlParameter)
            deleteSqlp.Add(New SqlParameter("@IdPromocionPuntos", idPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(deleteSql, deleteSqlp.ToArray)

            For Each c In promocion.AllSegmentosCompra

                Dim ps As New PromocionPuntosSegmento
                ps.IdPromocionPuntos = idPromocionPuntos
                ps.IdTipoSegmento = c
                ps.IdTipoCompraDescuento = "COM"
                _dbEntities.PromocionPuntosSegmento.Add(ps)

            Next

            For Each c In promocion.AllSegmentosDescuento

                Dim ps As New PromocionPuntosSegmento
                ps.IdPromocionPuntos = idPromocionPuntos
                ps.IdTipoSegmento = c
                ps.IdTipoCompraDescuento = "DESC"
                _dbEntities.PromocionPuntosSegmento.Add(ps)

            Next

            _dbEntities.SaveChanges()

            Return True

        End Function


        ''' <summary>
        ''' Replaces the promotion's branch rows. The marker "000" stands for all branches, and any
        ''' other id is stored as given.
        ''' </summary>
        Private Function savePromocionPuntosSucursales(idPromocionPuntos As Integer, promocion As PromocionPuntosSaveModel, token As String) As Boolean
            Dim deleteSql = "DELETE FROM PromocionPuntosSucursal WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim deleteSqlp As New List(Of SqlParameter)
            deleteSqlp.Add(New SqlParameter("@IdPromocionPuntos", idPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(deleteSql, deleteSqlp.ToArray)

            ' When "000" is present, every other id in the list is ignored. The promotion is
            ' linked instead to each branch with IdStatus "A" at the time of saving, so branches
            ' activated later are not included.
            If (From s In promocion.AllSucursales Where s = "000" Select s).Count > 0 Then

                Dim sucs = (From s In _dbEntities.Sucursal Where s.IdStatus = "A" Select s.IdSucursal).ToList

                For Each s In sucs

                    Dim ps As New PromocionPuntosSucursal
                    ps.IdPromocionPuntos = idPromocionPuntos
                    ps.IdSucursal = s
                    _dbEntities.PromocionPuntosSucursal.Add(ps)

                Next

            Else

                ' Explicit list: "000" cannot reach this branch, but the check still keeps it out
                ' of the table.
                For Each c In promocion.AllSucursales

                    If c <> "000" Then

                        Dim ps As New PromocionPuntosSucursal
                        ps.IdPromocionPuntos = idPromocionPuntos
                        ps.IdSucursal = c
                        _dbEntities.PromocionPuntosSucursal.Add(ps)

                    End If

                Next

            End If

            _dbEntities.SaveChanges()

            Return True

        End Function


        ''' <summary>
        ''' Adds CantidadCodigos new unused codes to the promotion. Existing codes are not deleted.
        ''' </summary>
        Private Function savePromocionPuntosCodigos(idPromocionPuntos As Integer, promocion As PromocionPuntosSaveModel, token As String) As Boolean

            ' CantidadCodigos is read through Value, which throws when it is Nothing. A value of 0
            ' adds no codes, and a value of 3 adds three.
            For i As Integer = 1 To promocion.CantidadCodigos.Value

                Dim pc As New PromocionPuntosCodigo
                pc.IdPromocionPuntos = idPromocionPuntos
                With pc
                    ' A new GUID with its dashes removed, giving a 32-character hexadecimal code.
                    .Codigo = Guid.NewGuid.ToString.Replace("-", "")
                    .Usado = False
                    .UsuarioCreacion = ValidateToken(token, False, "").Usuario
                    .FechaCreacion = MexicoTime(Now)
                End With
                _dbEntities.PromocionPuntosCodigo.Add(pc)

            Next

            ' A single save writes all the generated codes at once.
            _dbEntities.SaveChanges()

            Return True

        End Function

    End Class

End Namespace
