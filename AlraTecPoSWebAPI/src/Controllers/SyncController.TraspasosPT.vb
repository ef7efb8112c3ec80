' Serves a sync endpoint that copies finished-goods stock transfers from the ERP database into the
' app's TraspasoPT and TraspasoPTProducto tables, then returns the stored transfers from a start
' date onward. After the token check, it runs a raw SQL query per active branch, keyed on that
' branch's warehouse. Each transfer document not yet stored is saved as a header with its lines in
' one transaction. Missing branch-product links are added, Sync timestamps are bumped, and
' products in the returned lines are reactivated. The result is filtered to the calling branch
' unless it is "000", and a LogSync row records the call.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Data.Entity

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        <HttpGet>
        <Route("sync/getAllTraspasosPT/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllTraspasosPT(<FromUri> ByVal idSucursal As String,
                                        <FromUri> ByVal fechaTxt As String,
                                        <FromUri> ByVal token As String) As HttpResponseMessage
            ' Built from the route values and used only as the operation label in the error body
            ' of the 401 reply.
            Dim methodName As String = "sync/getAllTraspasosPT/" & idSucursal & "/" & fechaTxt & "/" & token
            Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' The token is checked against the caller's IP before any database work; a failed
            ' check returns 401 at once.
            Dim validate As Boolean = GlobalFunctions.ValidateToken(token, True, ipAddress).Valido
            If Not validate Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))
            End If

            Using dbEntities As New AlraTecPoSEntities("AlraTecSAPCnx")
            ' A second validation call, passing False and an empty address, is used only to read
            ' the token's user, who is stamped as UsuarioCreacion on new headers.
            Dim usuarioToken As String = GlobalFunctions.ValidateToken(token, False, "").Usuario
            ' The text date must parse to a value, or .Value throws before anything is written.
            Dim fecha As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
            ' Any date before the cutoff in the code is replaced by 30 days before now, so very
            ' old or default dates never widen the scan beyond a month.
            If fecha < New DateTime(2021, 1, 1) Then
                fecha = Now.AddDays(-30)
            End If

            ' The branch list is loaded in full and then narrowed in memory; "000" means every
            ' active branch is processed.
            Dim sucursales As List(Of Sucursal) = (From s In _dbEntities.Sucursal
                                       Where s.IdStatus = "A"
                                       Order By s.IdSucursal
                                       Select s).ToList

            If idSucursal <> "000" Then
                sucursales = (From s In sucursales
                              Where s.IdSucursal = idSucursal
                              Select s).ToList
            End If

            For Each sucursalActual In sucursales

                Dim camposBusqueda As String = ""

                ' Only warehouses whose code starts with "C" get the extra keyword filter on the
                ' journal memo or comments; others take every matching transfer.
                If sucursalActual.IdAlmacen.StartsWith("C") Then 'Centro de costo
                    camposBusqueda = " AND (UPPER(T1.JrnlMemo) LIKE '%' + @PalabraClave1 + '%' OR 
                                   UPPER(T1.JrnlMemo) LIKE '%' + @PalabraClave2 + '%' OR 
                                   UPPER(T1.Comments) LIKE '%' + @PalabraClave1 + '%' OR 
                                   UPPER(T1.Comments) LIKE '%' + @PalabraClave2 + '%') 
"
                End If

                ' Joins ERP transfer lines (WTR1) to their headers (OWTR) and keeps transfers from
                ' the fixed origin list into this branch's warehouse. Quantities are cast to INT,
                ' which truncates, so 2.7 counts as 2 and 0.4 becomes 0 and is dropped by the > 0
                ' test. The NOT LIKE tests are paired with IS NULL because NOT LIKE on NULL is not
                ' true, and null fields would otherwise drop the row.
                Dim queryTraspasosCV As String = "SELECT T1.Filler as 'IdAlmacenOrigen', 
                                        T0.WhsCode as 'IdAlmacenDestino', 
                                        UPPER(T1.JrnlMemo) as JrnlMemo, 
                                        UPPER(t1.Comments) as Comments,
                                        CAST(T1.DocNum as VARCHAR) as SAPStockTransferDocNum, 
                                        T1.DocDate as FechaTraspaso, 
                                        T0.ItemCode as CodigoProducto, 
                                        CAST(T0.Quantity as INT) as CantidadTraspaso
                                    FROM WTR1 T0 
                                        INNER JOIN OWTR T1 ON T0.DocEntry = T1.DocEntry 
                                    WHERE T1.DocDate >= @Fecha
                                        AND T1.Filler IN ('093', '094', '015', '020', '201', '200') -- Didi / Uber / Colonias / Almacen Origen PT / Camionsito
                                        AND T0.WhsCode = @IdAlmacen
                                        AND CAST(T0.Quantity as INT) > 0
                                        AND (UPPER(t1.Comments) NOT LIKE 'TRASPASO DESDE APP:%' or t1.Comments IS NULL) 
                                        AND (UPPER(T1.JrnlMemo) NOT LIKE '%CANCELADO%' or T1.JrnlMemo IS NULL)
" & camposBusqueda & " ORDER BY T1.DocNum, t0.ItemCode"

                Dim paramsSQLTraspasosCV As New List(Of SqlParameter)
                paramsSQLTraspasosCV.Add(New SqlParameter("@IdAlmacen", sucursalActual.IdAlmacen))
                paramsSQLTraspasosCV.Add(New SqlParameter("@Fecha", fecha))
                If sucursalActual.IdAlmacen.StartsWith("C") Then
                    ' A null keyword takes the other one. With both null they become empty strings,
                    ' and LIKE '%%' then matches any non-null memo or comment. So a "C" warehouse
                    ' with no keywords keeps every row that has either field set.
                    paramsSQLTraspasosCV.Add(New SqlParameter("@PalabraClave1", If(sucursalActual.PalabraClave1, If(sucursalActual.PalabraClave2, ""))))
                    paramsSQLTraspasosCV.Add(New SqlParameter("@PalabraClave2", If(sucursalActual.PalabraClave2, If(sucursalActual.PalabraClave1, ""))))
                End If
                ' The ERP query runs through the context opened on "AlraTecSAPCnx", while every
                ' app table below is read and written through _dbEntities.
                Dim traspasosCV As List(Of TraspasoCVModel) = dbEntities.Database.SqlQuery(Of TraspasoCVModel)(queryTraspasosCV, paramsSQLTraspasosCV.ToArray).ToList()
                ' Reduces the line rows to one entry per document (date, number, origin and
                ' destination), so each document becomes one header. The lines are picked out
                ' again by DocNum inside the loop.
                Dim traspasosCVAgrupados = (From t In traspasosCV
                                            Order By t.SAPStockTransferDocNum
                                            Select t.FechaTraspaso, t.SAPStockTransferDocNum, t.IdAlmacenOrigen, t.IdAlmacenDestino).Distinct().ToList()

                'Traer todos los Traspasos que ya se recibieron en la APP
                Dim existentes = (From a In _dbEntities.TraspasoPT
                                  Where a.FechaTraspaso >= fecha
                                  Select a.SAPStockTransferDocNum).ToList

                'Traer todos los Productos en CATPRO
                Dim catProductos = (From p In _dbEntities.Producto Select p.IdProducto, p.CodigoProducto).ToList

                'Traer todos los Productos en la tabla SucursalProducto de la Sucursal en donde se está Actualizando el Registro
                Dim catSucursalProductos = (From p In _dbEntities.SucursalProducto
                                            Where p.IdSucursal = sucursalActual.IdSucursal
                                            Select p).ToList

                ' Reset for each branch: it tracks product codes already linked to this branch
                ' during this run, so a product on several new documents is linked once.
                Dim codigosProductosNuevos As New List(Of String)
                Dim insertedNewProds As Boolean = False
                For Each Traspaso In traspasosCVAgrupados
                    ' A document is skipped when its DocNum is already in existentes. That list
                    ' holds only headers with FechaTraspaso on or after fecha, taken once before
                    ' the loop, across all branches.
                    If Not (From t In existentes
                            Where t = Traspaso.SAPStockTransferDocNum
                            Select t).Count > 0 Then
                        'Grabamos un Documento nuevo
                        Dim nuevoTraspaso As New TraspasoPT
                        nuevoTraspaso.FechaTraspaso = Traspaso.FechaTraspaso
                        nuevoTraspaso.IdAlmacenOrigen = Traspaso.IdAlmacenOrigen
                        nuevoTraspaso.IdAlmacenDestino = Traspaso.IdAlmacenDestino

                        nuevoTraspaso.IdSucursal = sucursalActual.IdSucursal
                        nuevoTraspaso.SAPStockTransferDocNum = Traspaso.SAPStockTransferDocNum
                        ' New headers start with status "ENV", and their lines start with
                        ' CantidadRecibida 0 (set at 150), so nothing counts as received yet.
                        nuevoTraspaso.IdStatus = "ENV"
                        nuevoTraspaso.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                        nuevoTraspaso.UsuarioCreacion = usuarioToken

                        ' The header, the TraspasosPT Sync bump and all of the document's lines
                        ' share one transaction. An exception before Commit leaves the transaction
                        ' uncommitted, and disposing it rolls everything back.
                        Using tx = _dbEntities.Database.BeginTransaction()
                        _dbEntities.TraspasoPT.Add(nuevoTraspaso)
                        ' The header is saved before its lines so that the lines can copy its
                        ' stored IdTraspasoPT at 142.
                        _dbEntities.SaveChanges()

                        'Actualizamos Sync
                        Dim syncItem As Sync = (From s In _dbEntities.Sync
                                                Where s.IdSync = "TraspasosPT").Single
                        syncItem.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                        syncItem.UsuarioEdicion = "admin"
                        _dbEntities.SaveChanges()

                        'Traer todos los Productos de ese Traspaso
                        Dim prodsCV = (From t In traspasosCV
                                       Where t.SAPStockTransferDocNum = Traspaso.SAPStockTransferDocNum
                                       Order By t.CodigoProducto
                                       Select t.CodigoProducto, t.CantidadTraspaso).ToList
                        'Crear los Productos del Traspaso
                        For Each PT In prodsCV
                            Dim nuevoProducto As New TraspasoPTProducto
                            nuevoProducto.IdTraspasoPT = nuevoTraspaso.IdTraspasoPT

                            ' Single throws if the ERP item code has no product, or more than one,
                            ' in Producto. The header is saved inside the same transaction, so it
                            ' is rolled back together with the lines.
                            nuevoProducto.IdProducto = (From p In catProductos Where p.CodigoProducto = PT.CodigoProducto Select p.IdProducto).Single
                            nuevoProducto.CodigoProducto = PT.CodigoProducto
                            nuevoProducto.CantidadTraspaso = PT.CantidadTraspaso
                            nuevoProducto.CantidadRecibida = 0
                            _dbEntities.TraspasoPTProducto.Add(nuevoProducto)

                            'Insertar a SucursalProducto los Nuevos
                            Dim sucProd = (From p In catSucursalProductos Where p.CodigoProducto = PT.CodigoProducto Select p).FirstOrDefault

                            ' A link is requested only if the branch's snapshot taken before the
                            ' loop has no row for the code and this run has not already requested
                            ' it. Example: code X on two new documents with no existing row
                            ' triggers saveProducto once.
                            If sucProd Is Nothing And Not (From p In codigosProductosNuevos Where p = PT.CodigoProducto Select p).Count > 0 Then
                                'Insertar
                                Dim sucController As New SucursalController()
                                ' The product link is written by SucursalController.saveProducto
                                ' with the caller's token, not through this method's Add calls.
                                sucController.saveProducto(sucursalActual.IdSucursal, nuevoProducto.IdProducto, nuevoProducto.CodigoProducto, token)
                                codigosProductosNuevos.Add(PT.CodigoProducto)
                                insertedNewProds = True
                            End If
                        Next
                        ' Saves the added lines, then commits; only after Commit are the header,
                        ' Sync bump and lines kept together.
                        _dbEntities.SaveChanges()
                        tx.Commit()
                        End Using
                    End If
                Next

                'Si ya se creó un registro de SucursalProducto con algún Producto nuevo, actualizar Sync
                If insertedNewProds Then
                    Dim syncItem As Sync = (From s In _dbEntities.Sync
                                            Where s.IdSync = "Sucursales").Single
                    syncItem.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                    syncItem.UsuarioEdicion = "admin"
                    _dbEntities.SaveChanges()
                End If
            Next

            Dim AllTraspasoPT As New AllTraspasoPTSyncModel()
            ' Collects every stored header created or transferred on or after fecha, from all
            ' branches, including ones stored before this call.
            AllTraspasoPT.AllTraspasoPT = (From c In _dbEntities.TraspasoPT
                                                 Where c.FechaCreacion >= fecha Or c.FechaTraspaso >= fecha
                                                 Order By c.SAPStockTransferDocNum
                                                 Select New TraspasoPTSyncModel With {
                                                    .IdTraspasoPT = c.IdTraspasoPT,
                                                    .FechaTraspaso = c.FechaTraspaso,
                                                    .IdAlmacenOrigen = c.IdAlmacenOrigen,
                                                    .IdAlmacenDestino = c.IdAlmacenDestino,
                                                    .IdSucursal = c.IdSucursal,
                                                    .IdStatus = c.IdStatus,
                                                    .SAPStockTransferDocNum = c.SAPStockTransferDocNum,
                                                    .FechaCreacion = c.FechaCreacion,
                                                    .UsuarioCreacion = c.UsuarioCreacion,
                                                    .FechaRecepcion = c.FechaRecepcion,
                                                    .UsuarioRecepcion = c.UsuarioRecepcion
                                                 }).ToList

            ' Lines are selected by the same date rule applied to their header. Each line carries
            ' the header's IdSucursal, so the branch filter below can apply to lines too.
            AllTraspasoPT.AllTraspasoPTProducto = (From c In _dbEntities.TraspasoPTProducto
                                                 Where c.TraspasoPT.FechaCreacion >= fecha Or c.TraspasoPT.FechaTraspaso >= fecha
                                                 Order By c.CodigoProducto
                                                 Select New TraspasoPTProductoSyncModel With {
                                                    .IdTraspasoPTProducto = c.IdTraspasoPTProducto,
                                                    .IdTraspasoPT = c.IdTraspasoPT,
                                                    .IdProducto = c.IdProducto,
                                                    .CodigoProducto = c.CodigoProducto,
                                                    .CantidadTraspaso = c.CantidadTraspaso,
                                                    .RecepcionEnSucursal = c.RecepcionEnSucursal,
                                                    .CantidadRecibida = c.CantidadRecibida,
                                                    .FechaRecepcion = c.FechaRecepcion,
                                                    .UsuarioRecepcion = c.UsuarioRecepcion,
                                                    .IdSucursal = c.TraspasoPT.IdSucursal
                                                 }).ToList

            'Si la sucursal que me sync no es la 000
            If idSucursal <> "000" Then
                ' For a specific branch both lists are filtered in memory; with "000" the caller
                ' receives every branch's transfers.
                AllTraspasoPT.AllTraspasoPT = (From t In AllTraspasoPT.AllTraspasoPT
                                                    Where t.IdSucursal = idSucursal
                                                    Order By t.SAPStockTransferDocNum
                                                    Select t).ToList()

                AllTraspasoPT.AllTraspasoPTProducto = (From t In AllTraspasoPT.AllTraspasoPTProducto
                                                    Where t.IdSucursal = idSucursal
                                                    Order By t.CodigoProducto
                                                    Select t).ToList()
            End If


            ' Distinct product ids across the lines being returned, used to reactivate them below.
            Dim catProd As List(Of Integer) = (From o In AllTraspasoPT.AllTraspasoPTProducto Select o.IdProducto Distinct).ToList
            ' Picks those products that are inactive ("I") or have Sucursal False. Example: a
            ' product in a returned line with status "I" is set to "A" with Sucursal True.
            Dim catProd2 = (From p In _dbEntities.Producto
                            Where catProd.Contains(p.IdProducto) And ((p.IdStatus = "I") Or (p.Sucursal = False))
                            Select p).ToList()
            If catProd2.Count > 0 Then
                For Each catProdUpdate In catProd2
                    catProdUpdate.IdStatus = "A"
                    catProdUpdate.Sucursal = True
                    catProdUpdate.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                    catProdUpdate.UsuarioEdicion = "admin"
                Next

                ' Product changes are saved before the "Productos" Sync bump, which is saved
                ' separately at 247.
                _dbEntities.SaveChanges()

                Dim syncItem As Sync = (From s In _dbEntities.Sync
                                        Where s.IdSync = "Productos").Single
                syncItem.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                syncItem.UsuarioEdicion = "admin"

                _dbEntities.SaveChanges()
            End If

            ' Logging happens only when at least one header is returned. The LogSync row is looked
            ' up by branch and item "GetTraspasoPT" and reused, so each branch keeps one row
            ' holding the latest time.
            If AllTraspasoPT.AllTraspasoPT.Count > 0 Then
                Dim syncLog As LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "GetTraspasoPT").FirstOrDefault
                If syncLog Is Nothing Then
                    syncLog = New LogSync()
                    _dbEntities.LogSync.Add(syncLog)
                End If
                syncLog.IdSucursal = idSucursal
                syncLog.Fecha = GlobalFunctions.MexicoTime(Now)
                syncLog.Item = "GetTraspasoPT"

                _dbEntities.SaveChanges()
            End If
            ' Replies 200 with both lists; with no matching transfers both lists are empty.
            Return Request.CreateResponse(HttpStatusCode.OK, AllTraspasoPT)
            End Using
        End Function

    End Class
End Namespace
