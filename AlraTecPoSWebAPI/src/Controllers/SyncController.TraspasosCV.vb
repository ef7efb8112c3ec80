' Copies SAP stock transfers from origin warehouse '103' into the TraspasoCV and
' TraspasoCVProducto tables for each active sucursal, then returns the stored transfers since a
' date. After the token checks, a raw SQL query on the SAP connection reads the transfer lines for
' each sucursal's warehouse. The lines are grouped into one header per document number, and each
' header is either inserted with its lines or, when its stored line count differs, reconciled line
' by line. Products the sucursal lacks go to SucursalController.saveProducto, and Sync rows are
' stamped when anything changed. The class-level _dbEntities context is disposed and recreated
' after each document it writes and after each sucursal, so the final read, product reactivation
' and LogSync update run on a fresh context.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.Entity

Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports System.Web.UI
Imports System.ServiceModel
Imports Newtonsoft.Json

Namespace Controllers
Partial Public Class SyncController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Obtiene los traspasos que se han hecho a una sucursal ( traspasos por compras en punto de venta y traspasos por recibos CFD de Compra/venta )
    ''' </summary>
    ''' <param name="idSucursal"></param>
    ''' <param name="fechaTxt">Fecha desde la cual se van a estar obteniendo los traspasos CV</param>
    ''' <param name="token"></param>
    <HttpGet>
    <Route("sync/getAllTraspasosCV/{idSucursal}/{fechaTxt}/{token}")>
    Public Function getAllTraspasosCV(<FromUri> ByVal idSucursal As String, <FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
        ' Rebuilds the request path, token included, so the 401 error can report which call
        ' failed.
        Dim msgErrorUrl As String = "sync/getAllTraspasosCV/" & idSucursal & "/" & fechaTxt & "/" & token
        Dim ipHost As String = System.Web.HttpContext.Current.Request.UserHostAddress

        ' Primero validamos que el token sea válido
        If Not ValidateToken(token, True, ipHost).Valido Then
            ' The response carries an ErrorModel with status 401, and nothing is read or written
            ' before this check.
            Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, msgErrorUrl, "El token es inválido"))
        End If

        ' This context is opened on the "AlraTecSAPCnx" connection and is used only for the raw
        ' SQL query below; all the other reads and writes go through _dbEntities.
        Dim dbEntities As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities("AlraTecSAPCnx")
        ' The second ValidateToken call is made only to read the user name, which is stored as
        ' UsuarioCreacion on new headers.
        Dim usuario As String = ValidateToken(token, False, "").Usuario

        ' The same date serves two purposes: it is the lower bound on SAP DocDate, and later it
        ' filters the returned headers by FechaCreacion or FechaTraspaso.
        Dim fecha As DateTime = DateTimeFromWebApp(fechaTxt)

        ' Any parsed date before 2021-01-01 is replaced by a 30-day window; for example, a date of
        ' 2020-12-31 becomes today minus 30 days.
        If fecha < New DateTime(2021, 1, 1) Then fecha = Now.AddDays(-30)
        ' Only sucursales with IdStatus "A" are processed, in IdSucursal order.
        Dim sucursales As List(Of Sucursal) = (From s In _dbEntities.Sucursal
                                               Where s.IdStatus = "A"
                                               Order By s.IdSucursal Select s).ToList()


        ' "000" means all active sucursales; any other value narrows the list, and an unknown id
        ' leaves it empty, so no SAP query runs.
        If idSucursal <> "000" Then
            'Solo obtener los productos de la sucursal proporcionada------
            sucursales = sucursales.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).ToList()
            '--------------------------------------------------------------
        End If

        ' The Using block disposes the SAP context once every sucursal is done, including when an
        ' exception leaves the loop.
        Using dbEntities
        For Each suc As Sucursal In sucursales

            'Consultar todos los traspasos desde cierta fecha******
            'Parametros para Consulta
            Dim ps_addFHaux As String = ""
            ' Only warehouses whose code starts with "C" get the keyword clause, which keeps
            ' transfers whose memo or comments contain either keyword; other warehouses take every
            ' matching transfer.
            If suc.IdAlmacen.StartsWith("C") Then
                ps_addFHaux = " AND (UPPER(T1.JrnlMemo) LIKE '%' + @PalabraClave1 + '%' OR 
                                   UPPER(T1.JrnlMemo) LIKE '%' + @PalabraClave2 + '%' OR 
                                   UPPER(T1.Comments) LIKE '%' + @PalabraClave1 + '%' OR 
                                   UPPER(T1.Comments) LIKE '%' + @PalabraClave2 + '%') 
"
            End If

            ' Interpolation inserts only the fixed keyword clause, while warehouse, date and
            ' keywords travel as parameters. Lines with a quantity that casts to zero or less, and
            ' memos containing CANCELADO, are excluded.
            Dim sSQLNC As String = $"SELECT T1.Filler as 'IdAlmacenOrigen', 
                                        T0.WhsCode as 'IdAlmacenDestino', 
                                        UPPER(T1.JrnlMemo) as JrnlMemo, 
                                        CAST(T1.DocNum as VARCHAR) as SAPStockTransferDocNum, 
                                        T1.DocDate as FechaTraspaso, 
                                        T0.ItemCode as CodigoProducto, 
                                        CAST(T0.Quantity as INT) as CantidadTraspaso
                                    FROM WTR1 T0 
                                        INNER JOIN OWTR T1 ON T0.DocEntry = T1.DocEntry 
                                    WHERE T1.DocDate >= @Fecha
                                        AND T1.Filler = '103' -- Almacen Origen Compra Venta
                                        AND T0.WhsCode = @IdAlmacen
                                        AND CAST(T0.Quantity as INT) > 0
                                        AND UPPER(T1.JrnlMemo) NOT LIKE '%CANCELADO%' 
{ps_addFHaux} ORDER BY T1.DocNum, t0.ItemCode"

            Dim params As New List(Of SqlParameter)
            params.Add(New SqlParameter("@IdAlmacen", suc.IdAlmacen))
            params.Add(New SqlParameter("@Fecha", fecha))
            ' A null keyword takes the other one, so an empty pattern does not match every memo;
            ' with both null it becomes an empty string because a parameter whose value is Nothing is
            ' not sent to the server.
            params.Add(New SqlParameter("@PalabraClave1", If(suc.PalabraClave1, If(suc.PalabraClave2, ""))))
            params.Add(New SqlParameter("@PalabraClave2", If(suc.PalabraClave2, If(suc.PalabraClave1, ""))))

            ' Each result row is one transfer line, so a document with three items yields three
            ' rows sharing one SAPStockTransferDocNum.
            Dim allTraspasosNC As List(Of TraspasoCVModel) = dbEntities.Database.SqlQuery(Of TraspasoCVModel)(sSQLNC, params.ToArray()).ToList()
            ' The Key fields make Distinct compare by value, which collapses the lines into one
            ' entry per document. The document number is text, so "1000" sorts before "999".
            Dim allTraspasosNC2 = allTraspasosNC.OrderBy(Function(f) f.SAPStockTransferDocNum).Select(Function(t) New With {Key t.FechaTraspaso, Key t.SAPStockTransferDocNum, Key t.IdAlmacenOrigen, Key t.IdAlmacenDestino}).Distinct().ToList()
            '----------------------------------------------------#


            Dim allProductoIDs = (From p In _dbEntities.Producto Select New With {
                                                                .IdProducto = p.IdProducto,
                                                                .CodigoProducto = p.CodigoProducto
                                                                }).ToList()

            ' This is a snapshot of the sucursal's products; it is not reloaded after
            ' saveProducto, which is why the codes already sent are tracked separately.
            Dim allSucProductos As List(Of SucursalProducto) = (From p In _dbEntities.SucursalProducto
                                               Where p.IdSucursal = suc.IdSucursal
                                               Select p).ToList()


            ' Both flags and the code list reset per sucursal and decide which Sync rows are
            ' stamped after its documents.
            Dim CodeProductosSincronizado As List(Of String) = New List(Of String)
            Dim Sincronizado As Boolean = False
            Dim Actualizado As Boolean = False

            Dim missingProducts As String = ""

            For Each traspaso In allTraspasosNC2

                ' SingleOrDefault throws if two TraspasoCV rows share a document number, so that
                ' number must stay unique.
                Dim newTraspaso As TraspasoCV = (From t In _dbEntities.TraspasoCV
                                                 Where t.SAPStockTransferDocNum = traspaso.SAPStockTransferDocNum
                                                 Select t).SingleOrDefault()

                If newTraspaso IsNot Nothing Then

                    ' These are the SAP lines of this document only, taken from the rows already
                    ' queried.
                    Dim cProductosDeTraspaso As List(Of TraspasoCVModel) = (From t1 As TraspasoCVModel In allTraspasosNC
                                                                            Where t1.SAPStockTransferDocNum = traspaso.SAPStockTransferDocNum
                                                                            Select t1).ToList()

                    ' Reconciliation runs only when the SAP and stored line counts differ; with
                    ' equal counts the document is skipped even if its quantities changed in SAP.
                    Dim productosTraspaso As List(Of TraspasoCVProducto) = (From p In _dbEntities.TraspasoCVProducto
                                                                            Where p.IdTraspasoCV = newTraspaso.IdTraspasoCV
                                                                            Select p).ToList()

                    'guardar todos los productos de este traspaso****

                    If cProductosDeTraspaso.Count <> productosTraspaso.Count Then

                        Dim allProductos = (From t1 As TraspasoCVModel In allTraspasosNC
                                            Where t1.SAPStockTransferDocNum = traspaso.SAPStockTransferDocNum).OrderBy(Function(p) p.CodigoProducto).Select(Function(p) New With {p.CodigoProducto, p.CantidadTraspaso}).ToList()
                        For Each pr In allProductos

                            ' An unknown item code does not stop the loop; it is appended to a
                            ' comma-separated list, and the remaining lines are still written.
                            If Not ((From p In allProductoIDs Where p.CodigoProducto = pr.CodigoProducto Select p.IdProducto).Count() > 0) Then
                                If missingProducts <> "" Then missingProducts += ", "
                                missingProducts += pr.CodigoProducto
                            Else
                                'Buscar si el Traspaso CV Producto ya se habia agregado
                                Dim newTraspasoP As TraspasoCVProducto = (From p In productosTraspaso Where p.CodigoProducto = pr.CodigoProducto Select p).SingleOrDefault()
                                ' An existing line is matched by item code; a new line is added to
                                ' the context and filled in below.
                                If newTraspasoP Is Nothing Then
                                    newTraspasoP = New TraspasoCVProducto()
                                    newTraspasoP.CantidadRecibida = 0
                                    _dbEntities.TraspasoCVProducto.Add(newTraspasoP)
                                End If

                                newTraspasoP.IdTraspasoCV = newTraspaso.IdTraspasoCV
                                newTraspasoP.IdProducto = allProductoIDs.Where(Function(p) p.CodigoProducto = pr.CodigoProducto).Select(Function(p) p.IdProducto).Single()
                                newTraspasoP.CodigoProducto = pr.CodigoProducto
                                newTraspasoP.CantidadTraspaso = pr.CantidadTraspaso
                                ' Re-saving an existing line keeps its received quantity; only
                                ' new lines start at 0.

                                _dbEntities.SaveChanges()

#Region "Guardar Producto si no existe"

                                ' The product is checked against the sucursal snapshot taken
                                ' before this loop.
                                Dim sucProd As SucursalProducto = (From p In allSucProductos Where p.CodigoProducto = pr.CodigoProducto Select p).FirstOrDefault()
                                ' Prevents a second saveProducto call for a code already sent
                                ' during this sucursal's pass, because the snapshot does not show
                                ' it.
                                Dim yaSincronizado As Boolean = (From c In CodeProductosSincronizado Where c = pr.CodigoProducto Select c).Count() > 0

                                If sucProd Is Nothing And Not yaSincronizado Then

                                    Dim sc As New SucursalController()

                                    ' Uses the same token as this request.
                                    sc.saveProducto(suc.IdSucursal, newTraspasoP.IdProducto, newTraspasoP.CodigoProducto, token)

                                    CodeProductosSincronizado.Add(pr.CodigoProducto)
                                    Actualizado = True
                                End If

#End Region
                            End If
                        Next

                        If missingProducts <> "" Then

                            ' The exception leaves the action after the known lines have already
                            ' been saved one by one, so those lines stay stored while the whole
                            ' request fails.
                            Throw New Exception("No existen productos. Códigos: " & missingProducts)

                        End If

                        _dbEntities.SaveChanges()

                        ' Replacing the context drops every tracked entity; the new one uses the
                        ' default constructor, not the SAP connection name.
                        _dbEntities.Dispose()
                        _dbEntities = New AlraTecPoSEntities()

                        Sincronizado = True
                    End If

                    'Fin de guardar productos+++++++++++++++++++++++++++

                Else

                    ' Agregar Nuevo maestro de traspaso
                    Dim newTraspasoM As New TraspasoCV With {
                        .FechaTraspaso = traspaso.FechaTraspaso,
                        .IdAlmacenOrigen = traspaso.IdAlmacenOrigen,
                        .IdAlmacenDestino = traspaso.IdAlmacenDestino,
                        .IdSucursal = suc.IdSucursal,
                        .SAPStockTransferDocNum = traspaso.SAPStockTransferDocNum,
                        .IdStatus = "ENV",
                        .FechaCreacion = MexicoTime(Now),
                        .UsuarioCreacion = usuario
                        }
                    ' New headers start in status "ENV", with a creation time from MexicoTime and
                    ' the caller's user.
                    _dbEntities.TraspasoCV.Add(newTraspasoM)

                    ' The header is saved before its lines are built because each line reads
                    ' newTraspasoM.IdTraspasoCV.
                    _dbEntities.SaveChanges()

                    'guardar todos los productos de este traspaso****
                    Dim allProductos = (From t1 As TraspasoCVModel In allTraspasosNC
                                        Where t1.SAPStockTransferDocNum = traspaso.SAPStockTransferDocNum).OrderBy(Function(p) p.CodigoProducto).Select(Function(p) New With {p.CodigoProducto, p.CantidadTraspaso}).ToList()
                    For Each pr In allProductos

                        Dim newTraspasoP As New TraspasoCVProducto
                        newTraspasoP.IdTraspasoCV = newTraspasoM.IdTraspasoCV
                        ' Single throws if the item code is not in Producto. The header saved
                        ' above then keeps fewer lines than SAP has, so on a later call the count
                        ' mismatch sends it to the reconciliation branch, which reports the
                        ' missing codes.
                        newTraspasoP.IdProducto = allProductoIDs.Where(Function(p) p.CodigoProducto = pr.CodigoProducto).Select(Function(p) p.IdProducto).Single()
                        newTraspasoP.CodigoProducto = pr.CodigoProducto
                        newTraspasoP.CantidadTraspaso = pr.CantidadTraspaso
                        newTraspasoP.CantidadRecibida = 0
                        _dbEntities.TraspasoCVProducto.Add(newTraspasoP)
                        ' Each line is saved on its own, so a failure on a later line leaves the
                        ' earlier ones stored.
                        _dbEntities.SaveChanges()

#Region "Guardar Producto si no existeSucursal"

                        Dim sucProd As SucursalProducto = (From p In allSucProductos Where p.CodigoProducto = pr.CodigoProducto Select p).FirstOrDefault()
                        Dim yaSincronizado As Boolean = (From c In CodeProductosSincronizado Where c = pr.CodigoProducto Select c).Count() > 0

                        If sucProd Is Nothing And Not yaSincronizado Then

                            Dim sc As New SucursalController()

                            sc.saveProducto(suc.IdSucursal, newTraspasoP.IdProducto, newTraspasoP.CodigoProducto, token)

                            CodeProductosSincronizado.Add(pr.CodigoProducto)
                            Actualizado = True
                        End If

#End Region
                    Next

                    _dbEntities.SaveChanges()

                    _dbEntities.Dispose()
                    _dbEntities = New AlraTecPoSEntities()

                    Sincronizado = True
                End If

            Next

            ' The "Sucursales" Sync row is stamped only when saveProducto was called; Single
            ' throws if that row is absent.
            If Actualizado Then

                Dim syncItem As Sync = (From a In _dbEntities.Sync Where a.IdSync = "Sucursales" Select a).Single()
                syncItem.FechaEdicion = MexicoTime(Now)
                syncItem.UsuarioEdicion = "admin"
                _dbEntities.SaveChanges()
            End If

            ' Set whenever any document was inserted or reconciled for this sucursal.
            If Sincronizado Then

                Dim syncItem As Sync = (From a In _dbEntities.Sync Where a.IdSync = "TraspasosCV" Select a).Single()
                syncItem.FechaEdicion = MexicoTime(Now)
                syncItem.UsuarioEdicion = "admin"

                _dbEntities.SaveChanges()
            End If


            ' The context is recreated after each sucursal, so the next pass starts with an empty
            ' change tracker.
            _dbEntities.Dispose()
            _dbEntities = New AlraTecPoSEntities()

        Next
        End Using

        '*************************************************************

        Dim allTraspasos As New AllTraspasoCVSyncModel
        ' The response covers every stored header created or transferred on or after the date, not
        ' only those written by this call. For example, a header created yesterday for an older
        ' transfer still qualifies through FechaCreacion.
        allTraspasos.AllTraspasoCV = (From c In _dbEntities.TraspasoCV
                                      Where c.FechaCreacion >= fecha Or
                                      c.FechaTraspaso >= fecha
                             Order By c.SAPStockTransferDocNum
                             Select New TraspasoCVSyncModel With {
                                 .IdTraspasoCV = c.IdTraspasoCV,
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
                             }).ToList()

        ' Lines are selected by their header's dates, and IdSucursal is copied from the header so
        ' the lines can be filtered by sucursal below.
        allTraspasos.AllTraspasoCVProducto = (From c In _dbEntities.TraspasoCVProducto
                                              Where c.TraspasoCV.FechaCreacion >= fecha Or
                                              c.TraspasoCV.FechaTraspaso >= fecha
                                     Order By c.CodigoProducto
                                     Select New TraspasoCVProductoSyncModel With {
                                         .IdTraspasoCVProducto = c.IdTraspasoCVProducto,
                                         .IdTraspasoCV = c.IdTraspasoCV,
                                         .IdProducto = c.IdProducto,
                                         .CodigoProducto = c.CodigoProducto,
                                         .CantidadTraspaso = c.CantidadTraspaso,
                                         .RecepcionEnSucursal = c.RecepcionEnSucursal,
                                         .CantidadRecibida = c.CantidadRecibida,
                                         .FechaRecepcion = c.FechaRecepcion,
                                         .UsuarioRecepcion = c.UsuarioRecepcion,
                                         .IdSucursal = c.TraspasoCV.IdSucursal
                                     }).ToList()

        ' Both lists are loaded for all sucursales and narrowed in memory, keeping their original
        ' sort keys.
        If idSucursal <> "000" Then
            allTraspasos.AllTraspasoCV = allTraspasos.AllTraspasoCV.Where(Function(p) p.IdSucursal = idSucursal).OrderBy(Function(p) p.SAPStockTransferDocNum).Select(Function(p) p).ToList()
            allTraspasos.AllTraspasoCVProducto = allTraspasos.AllTraspasoCVProducto.Where(Function(p) p.IdSucursal = idSucursal).OrderBy(Function(p) p.CodigoProducto).Select(Function(p) p).ToList()
        End If

        'Obtener productos (para que los traspasos puedan ser sincronizados)
        Dim IDs_Productos As List(Of Integer) = allTraspasos.AllTraspasoCVProducto.Select(Function(l) l.IdProducto).Distinct().ToList()

        ' Contains becomes an IN list over the distinct product ids; only products that are
        ' inactive or have Sucursal False are selected.
        Dim productosSync As List(Of Producto) = (From p In _dbEntities.Producto
                                                  Where
                                             IDs_Productos.Contains(p.IdProducto) And (
                                             p.IdStatus = "I" Or p.Sucursal = False
                                             )
                                             Select p).ToList()

        ' These products are reactivated so that the returned transfer lines refer to products the
        ' sucursales will receive; when this happens, the "Productos" Sync row is stamped as well.
        If productosSync.Count > 0 Then

            For Each p As Producto In productosSync
                p.IdStatus = "A"
                p.Sucursal = True
                p.FechaEdicion = MexicoTime(Now)
                p.UsuarioEdicion = "admin"
            Next
            _dbEntities.SaveChanges()
            'Actualizar datos de sincronización
            Dim syncItem As Sync = (From a In _dbEntities.Sync Where a.IdSync = "Productos" Select a).Single()
            syncItem.FechaEdicion = MexicoTime(Now)
            syncItem.UsuarioEdicion = "admin"

            _dbEntities.SaveChanges()
        End If

        'Mandar Log si hay traspasos
        If allTraspasos.AllTraspasoCV.Count > 0 Then

            'Agregar un Log para indicar que sucursal le solicito esta información
            Dim LogSync1 As LogSync = (From l In _dbEntities.LogSync
                                       Where l.IdSucursal = idSucursal And l.Item = "GetTraspasoCV"
                                       Select l).FirstOrDefault()
            ' There is one LogSync row per sucursal for "GetTraspasoCV", updated on each call that
            ' returns headers; a request for "000" is logged under "000".
            If LogSync1 Is Nothing Then
                LogSync1 = New LogSync()
                _dbEntities.LogSync.Add(LogSync1)
            End If

            LogSync1.IdSucursal = idSucursal
            LogSync1.Fecha = MexicoTime(Now)
            LogSync1.Item = "GetTraspasoCV"

            _dbEntities.SaveChanges()

        End If

        ' The response is 200 with both lists, which may be empty.
        Return Request.CreateResponse(Of AllTraspasoCVSyncModel)(HttpStatusCode.OK, allTraspasos)

    End Function

End Class
End Namespace
