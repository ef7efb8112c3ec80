' Two HTTP POST endpoints for products. `eliminar` checks the token and model state, then deletes
' a product's kit rows and the product row in one transaction and writes a `Log` entry after the
' commit. `sync` reads selling items from the `OITM` table through a second context built on the
' `AlraTecSAPCnx` connection. For each item it derives status, category, segment and tax values
' from query-group flags, then inserts or updates the matching `Producto` row by `CodigoProducto`.
' Both endpoints work on the controller's `_dbEntities` context and finish by saving a `Log` row;
' `sync` also stamps the `Sync` record named `Productos`.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ProductoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Deletes the product whose `IdProducto` comes in the body and returns `True` with status
        ''' 200. Only `IdProducto`, `CodigoProducto` and `Nombre` of the body are read: the first
        ''' drives the deletes, and all three go into the log entry.
        ''' </summary>
        <HttpPost>
        <Route("producto/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody> producto As ProductoConfiguracionModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage

            Dim route As String = $"producto/eliminar/{UUID}/{token}"
            ' The request IP is passed only to the first `ValidateToken` call, the one with
            ' `True`. Later calls pass `False` and an empty address, and only read `IP` and
            ' `Usuario` from the result.
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            ' The token is checked before the model, so a bad token gets 401 even when the body is
            ' also invalid.
            If Not ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, route, "El modelo envíado al WebAPI es inválido"))
            End If
            ' Set only after the commit, so the catch block can tell a failed delete apart from a
            ' failure while writing the log.
            Dim eliminado As Boolean = False
            Try
                ' Both deletes share this transaction. If an exception skips `Commit`, disposing
                ' the transaction at `End Using` rolls it back, so neither delete persists.
                Using transaccion = _dbEntities.Database.BeginTransaction
                    ' The `ProductoKit` rows whose `IdProductoCompra` equals the product id are
                    ' removed before the product row, inside the same transaction.
                    Dim SQLQuery = "DELETE FROM ProductoKit WHERE IdProductoCompra = @IdProducto"
                    Dim parameters = New List(Of SqlParameter)
                    parameters.Add(New SqlParameter("@IdProducto", producto.IdProducto))
                    _dbEntities.Database.ExecuteSqlCommand(SQLQuery, parameters.ToArray)

                    ' The affected-row count is ignored. An `IdProducto` that matches nothing
                    ' deletes zero rows and the method still logs and returns `True`.
                    Dim SQLQuery2 = "DELETE FROM Producto WHERE IdProducto = @IdProducto"
                    Dim parameters2 = New List(Of SqlParameter)
                    parameters2.Add(New SqlParameter("@IdProducto", producto.IdProducto))
                    _dbEntities.Database.ExecuteSqlCommand(SQLQuery2, parameters2.ToArray)
                    transaccion.Commit()
                    eliminado = True
                End Using

                ' The log entry is built and saved outside the transaction. If saving it fails,
                ' the product stays deleted.
                Dim bitacora = New Log
                bitacora.Equipo = UUID
                ' `Log.IP` comes from the token result, not from the `ip` read off the request
                ' above.
                bitacora.IP = ValidateToken(token, False, "").IP
                bitacora.Fecha = MexicoTime(Now)
                bitacora.Usuario = ValidateToken(token, False, "").Usuario
                bitacora.TipoItem1 = "Producto"
                bitacora.Item1 = producto.IdProducto
                bitacora.TipoItem2 = "Producto"
                bitacora.Item2 = producto.CodigoProducto
                bitacora.TipoItem3 = "Producto"
                bitacora.Item3 = producto.Nombre
                bitacora.Detalle = $"SE ELIMINO EL PRODUCTO"
                _dbEntities.Log.Add(bitacora)
                ' This `SaveChanges` persists only the log row; the deletes were already committed
                ' through raw SQL.
                _dbEntities.SaveChanges()


                Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)
            Catch ex As Exception
                ' After a commit, the original exception is rethrown unchanged. Before a commit,
                ' any failure in the deletes, whatever its cause, becomes the same generic
                ' message, and the original exception is not attached.
                If eliminado Then
                    Throw
                End If
                Throw New Exception("El producto no puede eliminarse porque esta ligado a mas entidades en el sistema.")
            End Try
        End Function

        ''' <summary>
        ''' Pulls every selling item from `OITM` and upserts it into `Producto`. It then stamps the
        ''' `Productos` sync record, logs the run, and returns the string `OK`.
        ''' </summary>
        <HttpPost>
        <Route("producto/sync/{UUID}/{token}")>
        Public Function sync(<FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim route As String = $"producto/sync/{UUID}/{token}"
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido"))
            End If

            ' This method has no body parameter, so the model state covers only the route values.
            If Not ModelState.IsValid Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, route, "El modelo envíado al WebAPI es inválido"))
            End If

            ' Ordering by code length first keeps numeric-looking codes in numeric order: "A9"
            ' (length 2) is processed before "A10" (length 3).
            Dim SQLQuery = "SELECT 
                                    o.ItemCode, o.ItemName, o.*
                                FROM OITM o
                                where o.sellItem = 'Y'
                                ORDER BY len(o.ItemCode), o.ItemCode"

            ' The whole result is loaded into a list of `ProductoSAPModel` before any local write
            ' starts.
            Dim productosSAP = New AlraTecPoSEntities("AlraTecSAPCnx").Database.SqlQuery(Of ProductoSAPModel)(SQLQuery).ToList

            ' All local products are loaded once. Every existence check in the loop runs against
            ' this snapshot, so rows inserted during the loop are not seen; a code that appeared
            ' twice in the item list would take the insert path both times.
            Dim productos As List(Of Producto) = (From p In _dbEntities.Producto
                                                  Select p).ToList

            ' Each item is written by its own command with no surrounding transaction. An
            ' exception stops the loop, but items already processed stay written, and the sync
            ' stamp and log are skipped.
            For Each prod In productosSAP
                Try
                    ' Barcodes are cut to their first 12 characters: a 13-character
                    ' "7501234567890" is stored as "750123456789". A null barcode is left null.
                    If prod.CodeBars IsNot Nothing AndAlso prod.CodeBars.Length > 12 Then
                        prod.CodeBars = prod.CodeBars.Substring(0, 12)
                    End If

                    ' Status starts as "A". `QryGroup40` turns it to "I", and `QryGroup44` is
                    ' checked last, so an item with both flags set ends as "A".
                    Dim status = "A"
                    If prod.QryGroup40 = "Y" Then
                        status = "I"
                    End If
                    If prod.QryGroup44 = "Y" Then
                        status = "A"
                    End If

                    ' Every flag is checked in order and the last one set wins. An item with both
                    ' `QryGroup5` and `QryGroup42` set gets "PAY"; groups 25, 26 and 27 all map to
                    ' "REB"; no flag leaves "OTROS".
                    Dim categoria As String = "OTROS"
                    If prod.QryGroup5 = "Y" Then
                        categoria = "CV"
                    End If
                    If prod.QryGroup6 = "Y" Then
                        categoria = "DECO"
                    End If
                    If prod.QryGroup7 = "Y" Then
                        categoria = "DES"
                    End If
                    If prod.QryGroup8 = "Y" Then
                        categoria = "VELAS"
                    End If
                    If prod.QryGroup13 = "Y" Then
                        categoria = "PAST"
                    End If
                    If prod.QryGroup23 = "Y" Then
                        categoria = "REPOS"
                    End If
                    If prod.QryGroup24 = "Y" Then
                        categoria = "QUEQ"
                    End If
                    If prod.QryGroup25 = "Y" Then
                        categoria = "REB"
                    End If
                    If prod.QryGroup26 = "Y" Then
                        categoria = "REB"
                    End If
                    If prod.QryGroup27 = "Y" Then
                        categoria = "REB"
                    End If
                    If prod.QryGroup42 = "Y" Then
                        categoria = "PAY"
                    End If

                    ' The segment stays `Nothing` unless a flag is set, and the last flag set
                    ' wins. For example, `QryGroup49` plus `QryGroup27` gives "REB". Groups 23,
                    ' 24, 25, 26 and 27 also set the category above, and 25 and 26 both give
                    ' "POST".
                    Dim tipoSegmento As String = Nothing
                    If prod.QryGroup49 = "Y" Then
                        tipoSegmento = "PREM"
                    End If
                    If prod.QryGroup50 = "Y" Then
                        tipoSegmento = "TRAD"
                    End If
                    If prod.QryGroup51 = "Y" Then
                        tipoSegmento = "CAS"
                    End If
                    If prod.QryGroup23 = "Y" Then
                        'REP
                        tipoSegmento = "REP"
                    End If
                    If prod.QryGroup24 = "Y" Then
                        'QUEQ
                        tipoSegmento = "QUEQ"
                    End If
                    If prod.QryGroup25 = "Y" Then
                        'NOCHEBUENA
                        tipoSegmento = "POST"
                    End If
                    If prod.QryGroup26 = "Y" Then
                        'POSTRE
                        tipoSegmento = "POST"
                    End If
                    If prod.QryGroup27 = "Y" Then
                        'REB
                        tipoSegmento = "REB"
                    End If

                    ' IVA is stored as 16 or 0 and IEPS as 8 or 0, as whole integers driven only
                    ' by `QryGroup32` and `QryGroup33`.
                    Dim iva As Integer = 0
                    If prod.QryGroup32 = "Y" Then
                        iva = 16
                    End If
                    Dim ieps As Integer = 0
                    If prod.QryGroup33 = "Y" Then
                        ieps = 8
                    End If

                    'si ya existe actualizamos 

                    Dim relaciones As IEnumerable(Of Producto) = From r In productos
                                                                 Where r.CodigoProducto IsNot Nothing _
                                                                     AndAlso r.CodigoProducto = prod.ItemCode

                    ' Matching is by exact `CodigoProducto`. Local rows with a null code never
                    ' match, so they are never updated here.
                    If relaciones.Select(Function(p) p).FirstOrDefault Is Nothing Then
                        'No existe lo insertamos
                        Dim SQLQuery2 = "INSERT INTO [Producto]
                                                           ([CodigoProducto]
                                                            ,[Nombre]
                                                            ,[IdCategoria] " & If(tipoSegmento IsNot Nothing, " ,[IdTipoSegmento] ", "") & ",[IdStatus]
                                                            ,[Barcode]
                                                            ,[UtilizaTagRFID]
                                                            ,[ProductosPorTagRFID]
                                                            ,[IVA]
                                                            ,[IEPS]
                                                            ,[Sucursal]
                                                            ,[PedidoManual]
                                                            ,[PedidoAutomatico]
                                                            ,[MaximoSucursal]
                                                            ,[MedioSucursal]
                                                            ,[MinimoSucursal]
                                                            ,[PesoEnKilos]
                                                            ,[FechaCreacion]
                                                            ,[UsuarioCreacion]
                                                            ,[Kit])
                                                        VALUES
                                                           (@CodigoProducto
                                                            ,@Nombre
                                                            ,@IdCategoria " & If(tipoSegmento IsNot Nothing, " ,@IdTipoSegmento ", "") & ",@IdStatus
                                                            ,@Barcode
                                                            ,@UtilizaTagRFID
                                                            ,@ProductosPorTagRFID
                                                            ,@IVA
                                                            ,@IEPS
                                                            ,@Sucursal
                                                            ,@PedidoManual
                                                            ,@PedidoAutomatico
                                                            ,@MaximoSucursal
                                                            ,@MedioSucursal
                                                            ,@MinimoSucursal
                                                            ,@PesoEnKilos
                                                            ,@FechaCreacion
                                                            ,@UsuarioCreacion
                                                            ,@Kit)"
                        ' The `IdTipoSegmento` column, its value placeholder and its parameter are
                        ' each added only when a segment was derived. These three places must
                        ' change together, or the column list and the values list no longer line
                        ' up.
                        Dim parameters2 = New List(Of SqlParameter)
                        parameters2.Add(New SqlParameter("@CodigoProducto", DBNullIfNothing(prod.ItemCode)))
                        parameters2.Add(New SqlParameter("@Nombre", DBNullIfNothing(prod.ItemName)))
                        parameters2.Add(New SqlParameter("@IdCategoria", categoria))
                        If tipoSegmento IsNot Nothing Then
                            parameters2.Add(New SqlParameter("@IdTipoSegmento", tipoSegmento))
                        End If
                        parameters2.Add(New SqlParameter("@IdStatus", status))
                        parameters2.Add(New SqlParameter("@Barcode", DBNullIfNothing(prod.CodeBars)))
                        ' New products get fixed defaults: no RFID tag, 1 product per tag, branch
                        ' and both order flags on, stock levels maximum 6, middle 4, minimum 2,
                        ' weight 0, and not a kit.
                        parameters2.Add(New SqlParameter("@UtilizaTagRFID", False))
                        parameters2.Add(New SqlParameter("@ProductosPorTagRFID", 1))
                        parameters2.Add(New SqlParameter("@IVA", iva))
                        parameters2.Add(New SqlParameter("@IEPS", ieps))
                        parameters2.Add(New SqlParameter("@Sucursal", True))
                        parameters2.Add(New SqlParameter("@PedidoManual", True))
                        parameters2.Add(New SqlParameter("@PedidoAutomatico", True))
                        parameters2.Add(New SqlParameter("@MaximoSucursal", 6))
                        parameters2.Add(New SqlParameter("@MedioSucursal", 4))
                        parameters2.Add(New SqlParameter("@MinimoSucursal", 2))
                        parameters2.Add(New SqlParameter("@PesoEnKilos", 0))
                        parameters2.Add(New SqlParameter("@FechaCreacion", MexicoTime(Now)))
                        ' The creating user is read from the token result on each insert.
                        parameters2.Add(New SqlParameter("@UsuarioCreacion", ValidateToken(token, False, "").Usuario))
                        parameters2.Add(New SqlParameter("@Kit", False))
                        _dbEntities.Database.ExecuteSqlCommand(SQLQuery2, parameters2.ToArray)
                    Else
                        'Ya existe actualizamos
                        Dim SQLQuery2 = "UPDATE [Producto]
                                                   SET  [Nombre] = @Nombre
                                                    ,[IdStatus] = @IdStatus
                                                    ,[Barcode] = @Barcode
                                                    ,[IVA] = @IVA
                                                    ,[IEPS] = @IEPS
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE CodigoProducto = @CodigoProducto"
                        ' An update rewrites only name, status, barcode, taxes and the edit
                        ' stamps. Category, segment, stock levels and the other insert-time
                        ' defaults keep whatever values the row already has. The `WHERE` clause on
                        ' `CodigoProducto` updates every local row that has that code.
                        Dim parameters2 = New List(Of SqlParameter)
                        parameters2.Add(New SqlParameter("@Nombre", DBNullIfNothing(prod.ItemName)))
                        parameters2.Add(New SqlParameter("@IdStatus", status))
                        parameters2.Add(New SqlParameter("@Barcode", DBNullIfNothing(prod.CodeBars)))
                        parameters2.Add(New SqlParameter("@IVA", iva))
                        parameters2.Add(New SqlParameter("@IEPS", ieps))
                        parameters2.Add(New SqlParameter("@FechaEdicion", MexicoTime(Now)))
                        parameters2.Add(New SqlParameter("@UsuarioEdicion", ValidateToken(token, False, "").Usuario))
                        parameters2.Add(New SqlParameter("@CodigoProducto", DBNullIfNothing(prod.ItemCode)))
                        _dbEntities.Database.ExecuteSqlCommand(SQLQuery2, parameters2.ToArray)
                    End If
                Catch ex As Exception
                    ' The message gets the item's code and name appended so the failing item can
                    ' be identified, and the original exception is kept as the inner exception.
                    Throw New Exception($"{ex.Message}-------{prod.ItemCode} - {prod.ItemName}-------", ex)
                End Try
            Next

            ' `Single` throws unless exactly one `Sync` row has the id `Productos`. This stamp is
            ' reached only after every item succeeded.
            Dim syncProductos = (From a In _dbEntities.Sync Where a.IdSync = "Productos" Select a).Single
            syncProductos.FechaEdicion = MexicoTime(Now)
            syncProductos.UsuarioEdicion = ValidateToken(token, False, "").Usuario
            ' Saves the sync stamp on its own, before the log row is added.
            _dbEntities.SaveChanges()

            ' The log entry for a sync records only the device, IP, user, time and a fixed detail;
            ' no item fields are set.
            Dim bitacora = New Log
            bitacora.Equipo = UUID
            bitacora.IP = ValidateToken(token, False, "").IP
            bitacora.Fecha = MexicoTime(Now)
            bitacora.Usuario = ValidateToken(token, False, "").Usuario
            bitacora.Detalle = $"SE SINCRONIZARON LOS PRODUCTOS DESDE SAP B1"
            _dbEntities.Log.Add(bitacora)
            _dbEntities.SaveChanges()

            ' The response body is the string `OK`. Per-item counts or results are not returned.
            Return Request.CreateResponse(Of String)(HttpStatusCode.OK, "OK")
        End Function
    End Class
End Namespace
