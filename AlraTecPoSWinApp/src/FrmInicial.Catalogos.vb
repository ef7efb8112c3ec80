Imports System.Data.Entity
Imports System.Net.WebRequestMethods
Imports System.Security.Cryptography
Imports Telerik.WinControls
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models
Imports Flurl.Http
Imports Telerik.WinControls.Layouts


Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region " Catalogos"

#Region " Catalogos >> Get_Catalogos "
    ''' <summary>
    ''' Load Record
    ''' </summary>
    Private Async Function Get_Catalogos() As Task(Of Integer)
        ' Pulls every catalogue changed since the last "Catalogos" sync for the active branch and
        ' inserts or updates each row in the local tables. It returns the sum of the received list
        ' counts shown at the end. Errors on single rows are logged and skipped. A failed
        ' download, or a failure in the final SATUnidad flush, leaves the method before
        ' SyncItemSaveUpdate runs.
        Using bd As New AlraTecPoSEntities
            ' TieneError is a single flag shared by every catalogue block below. It starts False
            ' and only the catch blocks set it, and nothing sets it back, so one failed row in any
            ' catalogue, even in the last block, is enough to keep the sync date where it was.
            Dim TieneError As Boolean = False
            ' Obtengo la última fecha de Actualizado
            Dim sl = From a In bd.Sync Where a.IdSync = "Catalogos" Select a
            ' With no matching Sync row, DefaultIfEmpty supplies one Nothing, so Max returns
            ' Nothing instead of throwing on an empty sequence. Entity Framework runs this as a
            ' database query.
            Dim xFecha = (From a In sl Select a.FechaUpdate).DefaultIfEmpty().Max
            ' The fixed early floor makes the request cover every change the server holds, so the
            ' first run receives each catalogue in full.
            If Not xFecha.HasValue Then xFecha = New Date(1900, 1, 1)

            ' The date travels as a URL path segment, so whatever DateTimeToWebAPI returns has to
            ' be valid inside a path.
            Dim strFechaUltimaActualizacion As String = DateTimeToWebAPI(xFecha)


            ' catalogos stays Nothing until the awaited download fills it. Each block below reads
            ' its list's Count with no Nothing check, so the response must carry every list, even
            ' an empty one. Otherwise the first missing list throws out of the method before any
            ' later block runs and before SyncItemSaveUpdate.
            Dim catalogos As AllCatalogosSyncModel

            ' GetSucursalActiva is read once, before the download. The request therefore names
            ' whichever branch is active when the sync starts, and a change of branch while the
            ' download runs does not alter this request.
            Dim strIdSucursal As String = GetSucursalActiva()
            ' The branch id and the date are path segments of the URL. The token is appended only
            ' on the request line below, so the message logged on the next line never contains it.
            Dim strWebAPIUrl As String = $"{_webAPIUrl}/sync/getAllCatalogos/{strIdSucursal}/{strFechaUltimaActualizacion}"
            ' The logged address matches the requested one except for its final segment. Comparing
            ' these lines across runs shows which branch and which date each run asked for.
            LlenarTxtMsg($"Get >> Catálogos >> {strWebAPIUrl}")
            ' Flurl's WithTimeout takes seconds, so this call may wait up to 1800 s (30 minutes)
            ' for the whole response. A transport error or a non-success status throws out of the
            ' method, so no table is touched and SyncItemSaveUpdate is not reached. Everything
            ' after the Await writes to lblTimer directly, so it relies on resuming on the UI
            ' thread that started the call.
            catalogos = Await $"{strWebAPIUrl}/{_token}".WithTimeout(1800).GetJsonAsync(Of AllCatalogosSyncModel)()

            ' An empty list from the server skips the block without reading the local table.
            If catalogos.AllTipoAlmacen.Count > 0 Then
                ' The whole local table is read once and tracked by bd. Each lookup below runs in
                ' memory, and property changes on a found row are picked up by SaveChanges. Rows
                ' added during the loop are not appended to tbl, so lookups only see rows that
                ' existed before the loop started.
                Dim tbl = (From a In bd.TipoAlmacen Select a).ToList()

                ' x is the 1-based position of the current item. It is declared inside this If
                ' block, so each catalogue block below can declare its own x, m and tbl under the
                ' same names without clashing.
                Dim x As Integer = 0
                ' m is at least 1 here because the guard above only enters when Count is above 0,
                ' so the percentage never divides by zero. Worked example: with m = 7, the third
                ' item gives (3 / 7) * 100 = 42.857, shown as 43%.
                Dim m As Integer = catalogos.AllTipoAlmacen.Count

                ' Items are handled in the order the server lists them. Because tbl is not
                ' refreshed, an Id that appears twice in the same list is treated as new both
                ' times, and the second pass adds another entity with that Id.
                For Each item In catalogos.AllTipoAlmacen
                    ' x is increased before the label is built, so the first item already shows 1
                    ' and the last shows m. The label never shows 0.
                    x += 1
                    ' VB's / divides in floating point even with Integer operands, so 1 of 3 gives
                    ' 33.33 rather than 0. The {0:00} format rounds to a whole number of at least
                    ' two digits: 1 of 300 shows "00", 2 of 3 shows "67" and m of m shows "100".
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' FormatNumber with 0 decimals, no forced leading digit, no parentheses and
                    ' grouping turned on renders 1234 as "1,234", using the current culture's
                    ' group separator.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo Tipo Almacen ({String.Format("{0:00}", mPorcentaje)}%)"
                    ' This lets the label repaint during the loop. It also dispatches any queued
                    ' input, so other handlers on this form can run between two rows.
                    Application.DoEvents()

                    ' The Try covers the lookup, the Add, the field copy and the save. A failure
                    ' at any of these steps takes the same path: set the flag, call
                    ' DescartarCambiosPendientes with bd, log, and go on with the next item.
                    Try
                        ' SingleOrDefault throws if two local rows share the same IdTipoAlmacen.
                        ' The catch below logs it and this item is skipped.
                        Dim reg = tbl.Where(Function(a) a.IdTipoAlmacen = item.IdTipoAlmacen).Select(Function(a) a).SingleOrDefault
                        ' Nothing here means the Id was absent from the snapshot taken before the
                        ' loop. It does not prove the Id is absent from the database at this
                        ' moment.
                        If reg Is Nothing Then
                            ' The new entity starts empty. Only its key is set before it is handed
                            ' to bd, and the With block below fills the remaining fields.
                            reg = New TipoAlmacen
                            ' Because the key is set before Add, the entity enters bd's tracker
                            ' already carrying the Id it will be stored under.
                            reg.IdTipoAlmacen = item.IdTipoAlmacen
                            ' Add only marks the entity for insert. The row reaches the database
                            ' at the SaveChanges below.
                            bd.TipoAlmacen.Add(reg)
                        End If

                        ' The With block serves both paths, so a new row and an existing one
                        ' receive exactly the same values. A field added to the received item
                        ' reaches neither kind of row until it is assigned here.
                        With reg
                            ' For a found row this writes back the value it was matched on, so the
                            ' key itself never changes.
                            .IdTipoAlmacen = item.IdTipoAlmacen
                            ' Server values overwrite local ones on every sync, so a local edit to
                            ' Nombre or Orden is lost the next time the server sends this row.
                            ' This method never deletes rows, so a row the server drops stays in
                            ' the local table.
                            .Nombre = item.Nombre
                            ' Orden is copied as received, with no check on its value. Repeated
                            ' numbers or gaps sent by the server are stored exactly as they
                            ' arrive.
                            .Orden = item.Orden
                        End With
                        ' One SaveChanges per row means rows saved before an error stay written
                        ' and each failure is logged under its own Id. The cost is one database
                        ' round trip per received row.
                        bd.SaveChanges()
                    Catch ex As Exception
                        ' Setting the flag is the only lasting mark the failure leaves on the rest
                        ' of the method. The loop itself carries on with the next item.
                        TieneError = True
                        ' bd is the same context every later SaveChanges in this method uses. In
                        ' Entity Framework an entity whose save failed stays tracked with its
                        ' pending state, so this call on bd comes before any further save is
                        ' attempted.
                        DescartarCambiosPendientes(bd)
                        ' Entity Framework wraps the database error twice, so the innermost
                        ' message is the one that names the key or column involved. Errors without
                        ' that depth, such as a SingleOrDefault failure, fall back to the outer
                        ' message.
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            ' The loop goes on after logging, and the failed row is not tried
                            ' again in this run.
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoAlmacen >> {item.IdTipoAlmacen} >> {ex.InnerException.InnerException.Message}")
                        Else
                            ' In Entity Framework 6 a validation failure raises
                            ' DbEntityValidationException with no inner exception. Such an error
                            ' lands here, and the log gets only its general message, not the
                            ' property that failed.
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoAlmacen >> {item.IdTipoAlmacen} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoBaja follows the same upsert as TipoAlmacen, matched on IdTipoBaja. Nombre and
            ' Orden are overwritten with the server values.
            If catalogos.AllTipoBaja.Count > 0 Then
                ' The snapshot is loaded through bd, so the TipoBaja entities join the TipoAlmacen
                ' ones already tracked. Every entity loaded in this method stays in bd's tracker
                ' until the Using block ends, so the tracker grows block by block.
                Dim tbl = (From a In bd.TipoBaja Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoBaja.Count

                For Each item In catalogos.AllTipoBaja
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' From block to block the label differs only in the catalogue name, which is
                    ' how the screen shows the catalogue being processed. Worked example: item 5
                    ' of 6 gives 83.33, shown as 83%.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo Tipo Baja ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoBaja = item.IdTipoBaja).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoBaja
                            reg.IdTipoBaja = item.IdTipoBaja
                            bd.TipoBaja.Add(reg)
                        End If

                        With reg
                            .IdTipoBaja = item.IdTipoBaja
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' Because rows are saved one by one, a lost connection partway through
                        ' this list leaves the earlier TipoBaja rows saved. The later ones each
                        ' fail into the catch, which sets the flag, so the next run asks for them
                        ' again.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoBaja >> {item.IdTipoBaja} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoBaja >> {item.IdTipoBaja} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoAlta is matched on IdTipoAlta. Nombre and Orden come from the server on every
            ' sync.
            If catalogos.AllTipoAlta.Count > 0 Then
                ' The snapshot comes from the whole local table, not just the Ids the server sent.
                ' Rows the server does not send are loaded too, and then left untouched.
                Dim tbl = (From a In bd.TipoAlta Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoAlta.Count

                For Each item In catalogos.AllTipoAlta
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo Tipo Alta ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoAlta = item.IdTipoAlta).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoAlta
                            reg.IdTipoAlta = item.IdTipoAlta
                            bd.TipoAlta.Add(reg)
                        End If

                        With reg
                            .IdTipoAlta = item.IdTipoAlta
                            .Nombre = item.Nombre
                            ' Orden replaces the local value even when it is the same. When every
                            ' copied value equals the stored one, Entity Framework does not mark
                            ' the row as modified, and the save writes nothing for it.
                            .Orden = item.Orden
                        End With
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            ' The logged Id is the server's value. For a new row it is also the
                            ' key of the insert that failed.
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoAlta >> {item.IdTipoAlta} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoAlta >> {item.IdTipoAlta} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoCatProdSeg carries no Orden, so only Nombre is refreshed for an existing row.
            If catalogos.AllTipoCatProdSeg.Count > 0 Then
                ' TipoCatProdSeg is loaded only after the six blocks above have finished their
                ' saves. Nothing in this block reads their tables, so its place in the sequence
                ' does not matter to this code.
                Dim tbl = (From a In bd.TipoCatProdSeg Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoCatProdSeg.Count

                For Each item In catalogos.AllTipoCatProdSeg
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' Worked example for this label: with 1,500 rows, the 10th shows "10 de
                    ' 1,500", and (10 / 1500) * 100 = 0.67, which the two-digit format shows as
                    ' 01%.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Categoría/Producto/Segmento ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoCatProdSeg = item.IdTipoCatProdSeg).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoCatProdSeg
                            reg.IdTipoCatProdSeg = item.IdTipoCatProdSeg
                            bd.TipoCatProdSeg.Add(reg)
                        End If

                        With reg
                            .IdTipoCatProdSeg = item.IdTipoCatProdSeg
                            ' Nombre is the only descriptive value copied here. An existing row
                            ' that differs only in a field not listed in this With block is left
                            ' as it is.
                            .Nombre = item.Nombre
                        End With
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoCatProdSeg >> {item.IdTipoCatProdSeg} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoCatProdSeg >> {item.IdTipoCatProdSeg} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoCompraDescuento is matched on IdTipoCompraDescuento. Nombre and Orden are
            ' overwritten.
            If catalogos.AllTipoCompraDescuento.Count > 0 Then
                ' The lookup that follows scans this list in memory for every received item, so
                ' the cost grows with both the local table size and the number of rows received.
                Dim tbl = (From a In bd.TipoCompraDescuento Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoCompraDescuento.Count

                For Each item In catalogos.AllTipoCompraDescuento
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' The screen text reads "Compra/Descuento/Regalo" while the table is
                    ' TipoCompraDescuento. Only the label uses that wording; the log lines use the
                    ' key name.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Compra/Descuento/Regalo ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoCompraDescuento = item.IdTipoCompraDescuento).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoCompraDescuento
                            reg.IdTipoCompraDescuento = item.IdTipoCompraDescuento
                            bd.TipoCompraDescuento.Add(reg)
                        End If

                        With reg
                            .IdTipoCompraDescuento = item.IdTipoCompraDescuento
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' A failure here is logged with the IdTipoCompraDescuento prefix.
                        ' Searching the log for that name finds every failure of this block in a
                        ' run.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoCompraDescuento >> {item.IdTipoCompraDescuento} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoCompraDescuento >> {item.IdTipoCompraDescuento} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoConfiguracion sets its key only when the row is created. An existing row gets
            ' only Nombre refreshed.
            If catalogos.AllTipoConfiguracion.Count > 0 Then
                ' TipoConfiguracion has no Orden among the values copied, so an existing row can
                ' only change in Nombre during a sync.
                Dim tbl = (From a In bd.TipoConfiguracion Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoConfiguracion.Count

                For Each item In catalogos.AllTipoConfiguracion
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' Worked example: with 4 configuration types, the labels read 25%, 50%, 75%
                    ' and 100%, since each step adds exactly a quarter.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Configuración ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoConfiguracion = item.IdTipoConfiguracion).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoConfiguracion
                            reg.IdTipoConfiguracion = item.IdTipoConfiguracion
                            bd.TipoConfiguracion.Add(reg)
                        End If

                        With reg
                            .Nombre = item.Nombre
                        End With
                        ' For an existing row whose Nombre is unchanged, this save has no modified
                        ' values and writes nothing for that row.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoConfiguracion >> {item.IdTipoConfiguracion} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoConfiguracion >> {item.IdTipoConfiguracion} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' This block runs before TipoDevolucion. Categories that arrive in the same payload
            ' are therefore saved before any return type that points at them is written.
            If catalogos.AllTipoDevolucionCategoria.Count > 0 Then
                ' The categories are loaded and saved before the TipoDevolucion snapshot is taken,
                ' so that later block starts only after every category in this payload has had its
                ' save attempted.
                Dim tbl = (From a In bd.TipoDevolucionCategoria Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoDevolucionCategoria.Count

                For Each item In catalogos.AllTipoDevolucionCategoria
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Devolución Categoría ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' SingleOrDefault here runs against the in-memory list, not the database.
                        ' Two local categories with the same Id would make it throw, and that
                        ' error carries no inner exception.
                        Dim reg = tbl.Where(Function(a) a.IdTipoDevolucionCategoria = item.IdTipoDevolucionCategoria).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoDevolucionCategoria
                            reg.IdTipoDevolucionCategoria = item.IdTipoDevolucionCategoria
                            bd.TipoDevolucionCategoria.Add(reg)
                        End If

                        With reg
                            .IdTipoDevolucionCategoria = item.IdTipoDevolucionCategoria
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' A category whose save fails is logged and skipped. Any return type below
                        ' that refers to it is still attempted, and that row's own save decides
                        ' whether it fails.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            ' The innermost exception is normally the database's own error. When a
                            ' key is violated, that message names the constraint and the
                            ' duplicated value.
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoDevolucionCategoria >> {item.IdTipoDevolucionCategoria} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoDevolucionCategoria >> {item.IdTipoDevolucionCategoria} >> {ex.Message}")
                        End If

                    End Try
                Next
            End If

            ' TipoDevolucion copies six fields, including its category and the return store, from
            ' the server on every sync.
            If catalogos.AllTipoDevolucion.Count > 0 Then
                ' TipoDevolucion is loaded only after its categories are saved, but the snapshot
                ' covers every local return type, including those not in this payload.
                Dim tbl = (From a In bd.TipoDevolucion Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoDevolucion.Count

                For Each item In catalogos.AllTipoDevolucion
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Devolución ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoDevolucion = item.IdTipoDevolucion).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoDevolucion
                            reg.IdTipoDevolucion = item.IdTipoDevolucion
                            bd.TipoDevolucion.Add(reg)
                        End If

                        With reg
                            .IdTipoDevolucion = item.IdTipoDevolucion
                            .Nombre = item.Nombre
                            ' The value refers to the categories synced in the block above. Moving
                            ' this block ahead of that one would write references to categories
                            ' that are not stored locally yet.
                            .IdTipoDevolucionCategoria = item.IdTipoDevolucionCategoria
                            .Orden = item.Orden
                            ' UsaDefecto is copied as received. Nothing here checks how many
                            ' return types have it set, so that count depends entirely on the
                            ' server.
                            .UsaDefecto = item.UsaDefecto
                            ' No block in this method syncs the table this Id may point to. The
                            ' value is stored without being checked against anything here.
                            .IdAlmacenDevolucion = item.IdAlmacenDevolucion
                        End With
                        ' If the category or store referred to above is missing locally and the
                        ' database enforces the reference, the error arises at this save, and the
                        ' catch below logs it under IdTipoDevolucion.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoDevolucion >> {item.IdTipoDevolucion} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoDevolucion >> {item.IdTipoDevolucion} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoFactura only carries Nombre besides its key.
            If catalogos.AllTipoFactura.Count > 0 Then
                ' TipoFactura is read in full as soon as at least one invoice type arrives, even
                ' if only one row changed on the server.
                Dim tbl = (From a In bd.TipoFactura Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoFactura.Count

                For Each item In catalogos.AllTipoFactura
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' Worked example: with 3 invoice types, the labels show 33%, 67% and 100%, the
                    ' middle one being 66.67 rounded by the two-digit format.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Tipos de Facturas ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoFactura = item.IdTipoFactura).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoFactura
                            reg.IdTipoFactura = item.IdTipoFactura
                            bd.TipoFactura.Add(reg)
                        End If

                        With reg
                            .IdTipoFactura = item.IdTipoFactura
                            .Nombre = item.Nombre
                        End With
                        ' This per-row save is independent of the others in the block. One failed
                        ' invoice type does not roll back those saved before it.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoFactura >> {item.IdTipoFactura} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoFactura >> {item.IdTipoFactura} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If


            ' TipoFrecuencia only carries Nombre besides its key.
            If catalogos.AllTipoFrecuencia.Count > 0 Then
                ' Frequencies depend on no other catalogue in this method, so this block would
                ' behave the same at any position in the sequence.
                Dim tbl = (From a In bd.TipoFrecuencia Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoFrecuencia.Count

                For Each item In catalogos.AllTipoFrecuencia
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    ' The label text for this block is "Catálogo de Frecuencia". A sync that hangs
                    ' on this label with a fixed count points to the row that count names.
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Frecuencia ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoFrecuencia = item.IdTipoFrecuencia).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoFrecuencia
                            reg.IdTipoFrecuencia = item.IdTipoFrecuencia
                            bd.TipoFrecuencia.Add(reg)
                        End If

                        With reg
                            .IdTipoFrecuencia = item.IdTipoFrecuencia
                            .Nombre = item.Nombre
                        End With
                        ' Each call to SaveChanges opens its own transaction around the single
                        ' pending row, so the database sees one short write per frequency
                        ' received.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoFrecuencia >> {item.IdTipoFrecuencia} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoFrecuencia >> {item.IdTipoFrecuencia} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoInventario depends on TipoAlmacen through IdTipoAlmacen, which is why it comes
            ' after that block.
            If catalogos.AllTipoInventario.Count > 0 Then
                ' The snapshot is taken after TipoAlmacen has been saved earlier in this run. The
                ' storage type behind each inventory type therefore already has its save
                ' attempted.
                Dim tbl = (From a In bd.TipoInventario Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoInventario.Count

                For Each item In catalogos.AllTipoInventario
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Tipo Inventario ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoInventario = item.IdTipoInventario).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoInventario
                            reg.IdTipoInventario = item.IdTipoInventario
                            bd.TipoInventario.Add(reg)
                        End If

                        With reg
                            .IdTipoInventario = item.IdTipoInventario
                            ' Nombre and Orden are overwritten together with the storage type
                            ' link, so a server change of storage type for an inventory type takes
                            ' effect here.
                            .Nombre = item.Nombre
                            ' This matches the key synced by the TipoAlmacen block at the top,
                            ' which runs first, so storage types sent in this payload are already
                            ' saved here.
                            .IdTipoAlmacen = item.IdTipoAlmacen
                            ' Orden travels with each inventory type as received and is not
                            ' compared with the Orden of other inventory types.
                            .Orden = item.Orden
                        End With
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            ' A storage type that failed to save in the first block makes any
                            ' inventory type pointing at it fail here too, if the database
                            ' enforces that reference. Both failures appear in the log under their
                            ' own key names.
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoInventario >> {item.IdTipoInventario} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoInventario >> {item.IdTipoInventario} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' The key here is IdLineaEmpaque, not IdTipoLineaEmpaque, and the error log uses the
            ' same name.
            If catalogos.AllTipoLineaEmpaque.Count > 0 Then
                ' TipoLineaEmpaque is loaded in full and tracked. Its entities stay in bd's
                ' tracker for the rest of the method, as do those of the earlier blocks.
                Dim tbl = (From a In bd.TipoLineaEmpaque Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoLineaEmpaque.Count

                For Each item In catalogos.AllTipoLineaEmpaque
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Línea de Empaque ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The match compares IdLineaEmpaque on both sides. The property names
                        ' match on the server item and the local entity, which is what lets the
                        ' same expression serve both.
                        Dim reg = tbl.Where(Function(a) a.IdLineaEmpaque = item.IdLineaEmpaque).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoLineaEmpaque
                            reg.IdLineaEmpaque = item.IdLineaEmpaque
                            bd.TipoLineaEmpaque.Add(reg)
                        End If

                        With reg
                            .IdLineaEmpaque = item.IdLineaEmpaque
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' A save failure here is flagged and logged under IdLineaEmpaque, so the
                        ' search term for this catalogue in the log is not its table name.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdLineaEmpaque >> {item.IdLineaEmpaque} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdLineaEmpaque >> {item.IdLineaEmpaque} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' The key here is IdLineaPanificacion, and only Nombre is refreshed.
            If catalogos.AllTipoLineaPanificacion.Count > 0 Then
                ' Like the other blocks without dependencies, this block reads nothing saved by
                ' the blocks before it.
                Dim tbl = (From a In bd.TipoLineaPanificacion Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoLineaPanificacion.Count

                For Each item In catalogos.AllTipoLineaPanificacion
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Línea de Panificación ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' IdLineaPanificacion is both the lookup key and the Id printed on a
                        ' failure. A row that keeps failing shows the same Id on every run until
                        ' its cause is removed.
                        Dim reg = tbl.Where(Function(a) a.IdLineaPanificacion = item.IdLineaPanificacion).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoLineaPanificacion
                            reg.IdLineaPanificacion = item.IdLineaPanificacion
                            bd.TipoLineaPanificacion.Add(reg)
                        End If

                        With reg
                            .IdLineaPanificacion = item.IdLineaPanificacion
                            .Nombre = item.Nombre
                        End With
                        ' Since only Nombre is copied, an existing row is written only when its
                        ' Nombre changed on the server.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdLineaPanificacion >> {item.IdLineaPanificacion} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdLineaPanificacion >> {item.IdLineaPanificacion} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoSegmento is matched on IdTipoSegmento. Nombre and Orden are overwritten.
            If catalogos.AllTipoSegmento.Count > 0 Then
                ' The segment table is read once here. Each received segment is then matched
                ' against this list, not against the database.
                Dim tbl = (From a In bd.TipoSegmento Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoSegmento.Count

                For Each item In catalogos.AllTipoSegmento
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Segmento ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' With several thousand local segments and a few received, the in-memory
                        ' scan stays cheap. The full load of the table above dominates the cost.
                        Dim reg = tbl.Where(Function(a) a.IdTipoSegmento = item.IdTipoSegmento).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoSegmento
                            reg.IdTipoSegmento = item.IdTipoSegmento
                            bd.TipoSegmento.Add(reg)
                        End If

                        With reg
                            .IdTipoSegmento = item.IdTipoSegmento
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' As elsewhere, the save runs once per segment. A segment list of 200
                        ' costs 200 database round trips, apart from those that end in the catch.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoSegmento >> {item.IdTipoSegmento} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoSegmento >> {item.IdTipoSegmento} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoMovimiento only carries Nombre besides its key.
            If catalogos.AllTipoMovimiento.Count > 0 Then
                ' Movement types are matched on IdTipoMovimiento. The block reads nothing from the
                ' catalogues synced before it.
                Dim tbl = (From a In bd.TipoMovimiento Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoMovimiento.Count

                For Each item In catalogos.AllTipoMovimiento
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Movimientos ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The Where followed by Select(Function(a) a) returns the same elements as
                        ' the Where alone. The projection does not change which row is found.
                        Dim reg = tbl.Where(Function(a) a.IdTipoMovimiento = item.IdTipoMovimiento).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoMovimiento
                            reg.IdTipoMovimiento = item.IdTipoMovimiento
                            bd.TipoMovimiento.Add(reg)
                        End If

                        With reg
                            .IdTipoMovimiento = item.IdTipoMovimiento
                            ' Only Nombre is refreshed. An existing movement type keeps every
                            ' other local value it holds.
                            .Nombre = item.Nombre
                        End With
                        ' A failed save for one movement type leaves the flag set for the whole
                        ' run. The catalogue dates of every block then stay where they were, not
                        ' just this one.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoMovimiento >> {item.IdTipoMovimiento} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoMovimiento >> {item.IdTipoMovimiento} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATFormaPago is synced ahead of TipoPago, whose rows refer to it through
            ' IdFormaPago.
            If catalogos.AllSATFormaPago.Count > 0 Then
                ' Forms of payment are loaded before TipoPago is read, and all of them have their
                ' save attempted before the first payment type is written.
                Dim tbl = (From a In bd.SATFormaPago Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATFormaPago.Count

                For Each item In catalogos.AllSATFormaPago
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Forma Pago ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The key is IdFormaPago, and TipoPago rows later point to the same
                        ' values. A form of payment that fails here can make the matching TipoPago
                        ' rows fail as well.
                        Dim reg = tbl.Where(Function(a) a.IdFormaPago = item.IdFormaPago).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATFormaPago
                            reg.IdFormaPago = item.IdFormaPago
                            bd.SATFormaPago.Add(reg)
                        End If

                        With reg
                            .IdFormaPago = item.IdFormaPago
                            .Nombre = item.Nombre
                            ' IdStatus is copied as received, so a status change made on the
                            ' server reaches the terminal here.
                            .IdStatus = item.IdStatus
                        End With
                        ' A payment form saved here is already committed when the TipoPago block
                        ' runs, so TipoPago does not depend on any later save.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdFormaPago >> {item.IdFormaPago} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdFormaPago >> {item.IdFormaPago} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoPago copies its ticket text and invoice order from the server as well, so local
            ' changes to them do not survive a sync.
            If catalogos.AllTipoPago.Count > 0 Then
                ' The payment type snapshot is taken after all forms of payment in this payload
                ' have been processed.
                Dim tbl = (From a In bd.TipoPago Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoPago.Count

                For Each item In catalogos.AllTipoPago
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Pago ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoPago = item.IdTipoPago).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoPago
                            reg.IdTipoPago = item.IdTipoPago
                            bd.TipoPago.Add(reg)
                        End If

                        With reg
                            .IdTipoPago = item.IdTipoPago
                            .Nombre = item.Nombre
                            ' NombreTicket is copied beside Nombre, so the two texts can differ
                            ' and each is kept exactly as the server sent it.
                            .NombreTicket = item.NombreTicket
                            ' MostrarTerminacionTicket is copied as received. Nothing in this
                            ' method interprets its value.
                            .MostrarTerminacionTicket = item.MostrarTerminacionTicket
                            ' OrdenFactura is copied with no check against the values of other
                            ' payment types, so any repetition comes from the server.
                            .OrdenFactura = item.OrdenFactura
                            ' This must match a SATFormaPago row. That block runs earlier in this
                            ' method, so forms of payment sent in the same payload are already
                            ' saved.
                            .IdFormaPago = item.IdFormaPago
                        End With
                        ' A payment type whose form of payment failed to save above can fail here.
                        ' Each failure is logged under its own key name, so the log shows both.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPago >> {item.IdTipoPago} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPago >> {item.IdTipoPago} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoPedido is matched on IdTipoPedido. Nombre and Orden are overwritten.
            If catalogos.AllTipoPedido.Count > 0 Then
                ' Order types are matched on IdTipoPedido against the whole local table loaded
                ' here.
                Dim tbl = (From a In bd.TipoPedido Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoPedido.Count

                For Each item In catalogos.AllTipoPedido
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Pedido ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' As in every list-based block, a second local row with the same
                        ' IdTipoPedido would make SingleOrDefault throw. That item is then only
                        ' logged and not written.
                        Dim reg = tbl.Where(Function(a) a.IdTipoPedido = item.IdTipoPedido).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoPedido
                            reg.IdTipoPedido = item.IdTipoPedido
                            bd.TipoPedido.Add(reg)
                        End If

                        With reg
                            .IdTipoPedido = item.IdTipoPedido
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' Each order type is committed on its own, so a later failure in this list
                        ' does not undo the order types before it.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPedido >> {item.IdTipoPedido} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPedido >> {item.IdTipoPedido} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If


            ' TipoProceso only carries Nombre besides its key.
            If catalogos.AllTipoProceso.Count > 0 Then
                ' Process types are loaded and matched like the other Nombre-only catalogues.
                Dim tbl = (From a In bd.TipoProceso Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoProceso.Count

                For Each item In catalogos.AllTipoProceso
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Proceso ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' IdTipoProceso is the matching key, and the same value appears in the
                        ' failure log below.
                        Dim reg = tbl.Where(Function(a) a.IdTipoProceso = item.IdTipoProceso).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoProceso
                            reg.IdTipoProceso = item.IdTipoProceso
                            bd.TipoProceso.Add(reg)
                        End If

                        With reg
                            .IdTipoProceso = item.IdTipoProceso
                            .Nombre = item.Nombre
                        End With
                        ' If Nombre is unchanged, the row has nothing modified and this save
                        ' writes nothing for it.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoProceso >> {item.IdTipoProceso} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoProceso >> {item.IdTipoProceso} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoPromocion also copies ValeEmpresarial on every sync.
            If catalogos.AllTipoPromocion.Count > 0 Then
                ' TipoPromocion carries one extra value, ValeEmpresarial, beyond the usual Nombre
                ' and Orden.
                Dim tbl = (From a In bd.TipoPromocion Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoPromocion.Count

                For Each item In catalogos.AllTipoPromocion
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Promoción ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdTipoPromocion = item.IdTipoPromocion).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoPromocion
                            reg.IdTipoPromocion = item.IdTipoPromocion
                            bd.TipoPromocion.Add(reg)
                        End If

                        With reg
                            .IdTipoPromocion = item.IdTipoPromocion
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                            ' ValeEmpresarial is copied as received, so the server alone decides
                            ' this value for every promotion type it sends.
                            .ValeEmpresarial = item.ValeEmpresarial
                        End With
                        ' A promotion type is saved as soon as its four fields are set. If the
                        ' save fails, all four local values stay as they were.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPromocion >> {item.IdTipoPromocion} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPromocion >> {item.IdTipoPromocion} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoPublico is matched on IdTipoPublico. Nombre and Orden are overwritten.
            If catalogos.AllTipoPublico.Count > 0 Then
                ' Audience types are read in full before the loop. Rows added later in this loop
                ' do not appear in that list.
                Dim tbl = (From a In bd.TipoPublico Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoPublico.Count

                For Each item In catalogos.AllTipoPublico
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Público ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The IdTipoPublico match runs in memory. Its result depends on the
                        ' snapshot, not on rows saved earlier in this same loop.
                        Dim reg = tbl.Where(Function(a) a.IdTipoPublico = item.IdTipoPublico).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoPublico
                            reg.IdTipoPublico = item.IdTipoPublico
                            bd.TipoPublico.Add(reg)
                        End If

                        With reg
                            .IdTipoPublico = item.IdTipoPublico
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' A per-row save means the time spent on this block grows with the number
                        ' of audience types received, one round trip each.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPublico >> {item.IdTipoPublico} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoPublico >> {item.IdTipoPublico} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoRuta only carries Nombre besides its key.
            If catalogos.AllTipoRuta.Count > 0 Then
                ' Route types are synced with Nombre only and depend on no other catalogue here.
                Dim tbl = (From a In bd.TipoRuta Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoRuta.Count

                For Each item In catalogos.AllTipoRuta
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Tipo de Ruta ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' A route type not found in the snapshot is created, even if another
                        ' process inserted it since the snapshot was taken. The save then decides
                        ' the outcome.
                        Dim reg = tbl.Where(Function(a) a.IdTipoRuta = item.IdTipoRuta).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoRuta
                            reg.IdTipoRuta = item.IdTipoRuta
                            bd.TipoRuta.Add(reg)
                        End If

                        With reg
                            .IdTipoRuta = item.IdTipoRuta
                            .Nombre = item.Nombre
                        End With
                        ' A failed route type is logged with its Id and skipped, and the loop goes
                        ' on to the next one.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoRuta >> {item.IdTipoRuta} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoRuta >> {item.IdTipoRuta} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' The key here is IdSabor, which the error log uses as well.
            If catalogos.AllTipoSabor.Count > 0 Then
                ' Flavours use IdSabor as their key, and the block reads the full flavour table
                ' into memory first.
                Dim tbl = (From a In bd.TipoSabor Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoSabor.Count

                For Each item In catalogos.AllTipoSabor
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de  Sabor ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The lookup compares IdSabor, the same name on the received item and the
                        ' local entity.
                        Dim reg = tbl.Where(Function(a) a.IdSabor = item.IdSabor).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoSabor
                            reg.IdSabor = item.IdSabor
                            bd.TipoSabor.Add(reg)
                        End If

                        With reg
                            .IdSabor = item.IdSabor
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' Worked example: with 12 flavours, the ninth save is preceded by a label
                        ' of (9 / 12) * 100 = 75%.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdSabor >> {item.IdSabor} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdSabor >> {item.IdSabor} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoSucursal only carries Nombre besides its key.
            If catalogos.AllTipoSucursal.Count > 0 Then
                ' Branch types are synced with Nombre only. Nothing here touches the active branch
                ' read at the top.
                Dim tbl = (From a In bd.TipoSucursal Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoSucursal.Count

                For Each item In catalogos.AllTipoSucursal
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Tipo de Sucursal ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The key for this block is IdTipoSucursal, which the lookup and the log
                        ' both use.
                        Dim reg = tbl.Where(Function(a) a.IdTipoSucursal = item.IdTipoSucursal).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoSucursal
                            reg.IdTipoSucursal = item.IdTipoSucursal
                            bd.TipoSucursal.Add(reg)
                        End If

                        With reg
                            .IdTipoSucursal = item.IdTipoSucursal
                            .Nombre = item.Nombre
                        End With
                        ' Branch types saved here are independent of the branch id used in the
                        ' request URL. That value is not written anywhere in this method.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoSucursal >> {item.IdTipoSucursal} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoSucursal >> {item.IdTipoSucursal} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If


            ' The key here is IdTamano, which the error log uses as well.
            If catalogos.AllTipoTamano.Count > 0 Then
                ' Sizes are keyed on IdTamano. The whole size table is read into memory before the
                ' loop.
                Dim tbl = (From a In bd.TipoTamano Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoTamano.Count

                For Each item In catalogos.AllTipoTamano
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Tamaño ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The match runs on IdTamano. A size whose key exists locally keeps its
                        ' key and gets new Nombre and Orden.
                        Dim reg = tbl.Where(Function(a) a.IdTamano = item.IdTamano).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoTamano
                            reg.IdTamano = item.IdTamano
                            bd.TipoTamano.Add(reg)
                        End If

                        With reg
                            .IdTamano = item.IdTamano
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' Worked example: with 1,000 sizes, item 996 shows (996 / 1000) * 100 =
                        ' 99.6, which the two-digit format rounds to 100% before the last four
                        ' items are done.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTamano >> {item.IdTamano} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTamano >> {item.IdTamano} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoTurno is matched on IdTipoTurno. Nombre and Orden are overwritten.
            If catalogos.AllTipoTurno.Count > 0 Then
                ' Shifts are keyed on IdTipoTurno and read in full before the loop.
                Dim tbl = (From a In bd.TipoTurno Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoTurno.Count

                For Each item In catalogos.AllTipoTurno
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Turno ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' As with the other blocks, a shift missing from the snapshot is added,
                        ' and one present is updated in place.
                        Dim reg = tbl.Where(Function(a) a.IdTipoTurno = item.IdTipoTurno).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoTurno
                            reg.IdTipoTurno = item.IdTipoTurno
                            bd.TipoTurno.Add(reg)
                        End If

                        With reg
                            .IdTipoTurno = item.IdTipoTurno
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' A shift saved here is committed at once. It stays in the database even
                        ' if a later block in this run fails and the sync date is not advanced.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoTurno >> {item.IdTipoTurno} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoTurno >> {item.IdTipoTurno} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' TipoVenta is matched on IdTipoVenta. Nombre and Orden are overwritten.
            If catalogos.AllTipoVenta.Count > 0 Then
                ' Sale types are keyed on IdTipoVenta and depend on no other block in this method.
                Dim tbl = (From a In bd.TipoVenta Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoVenta.Count

                For Each item In catalogos.AllTipoVenta
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Tipo de Venta ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' IdTipoVenta is matched in memory against the snapshot read just above.
                        Dim reg = tbl.Where(Function(a) a.IdTipoVenta = item.IdTipoVenta).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoVenta
                            reg.IdTipoVenta = item.IdTipoVenta
                            bd.TipoVenta.Add(reg)
                        End If

                        With reg
                            .IdTipoVenta = item.IdTipoVenta
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' The per-row save keeps one failed sale type from affecting the others in
                        ' the list.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoVenta >> {item.IdTipoVenta} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoVenta >> {item.IdTipoVenta} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' The key here is IdZona, which the error log uses as well.
            If catalogos.AllTipoZona.Count > 0 Then
                ' Zones use IdZona as their key, and the zone table is read into memory here.
                Dim tbl = (From a In bd.TipoZona Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllTipoZona.Count

                For Each item In catalogos.AllTipoZona
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Zona ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The IdZona match uses the same key name on the received item and the
                        ' local entity, as the log does.
                        Dim reg = tbl.Where(Function(a) a.IdZona = item.IdZona).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New TipoZona
                            reg.IdZona = item.IdZona
                            bd.TipoZona.Add(reg)
                        End If

                        With reg
                            .IdZona = item.IdZona
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                        End With
                        ' Once the zone block ends, every Tipo catalogue has been processed. The
                        ' remaining blocks handle the SAT catalogues.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdZona >> {item.IdZona} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdZona >> {item.IdZona} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATImpuesto is refreshed with Nombre and IdStatus, like the other SAT tables.
            If catalogos.AllSATImpuesto.Count > 0 Then
                ' Tax entries are matched on IdImpuesto. The full local tax table is loaded into
                ' memory first.
                Dim tbl = (From a In bd.SATImpuesto Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATImpuesto.Count

                For Each item In catalogos.AllSATImpuesto
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Impuestos ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The lookup runs against the snapshot, so an IdImpuesto saved earlier in
                        ' this same loop is not seen here.
                        Dim reg = tbl.Where(Function(a) a.IdImpuesto = item.IdImpuesto).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATImpuesto
                            reg.IdImpuesto = item.IdImpuesto
                            bd.SATImpuesto.Add(reg)
                        End If

                        With reg
                            .IdImpuesto = item.IdImpuesto
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                        End With
                        ' A tax entry whose IdStatus changes on the server is updated here.
                        ' Nothing in this block acts on the status beyond storing it.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdImpuesto >> {item.IdImpuesto} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdImpuesto >> {item.IdImpuesto} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If


            ' SATMetodoPago is matched on IdMetodoPago. Its status comes from the server.
            If catalogos.AllSATMetodoPago.Count > 0 Then
                ' Payment methods are keyed on IdMetodoPago and loaded in full before the loop.
                Dim tbl = (From a In bd.SATMetodoPago Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATMetodoPago.Count

                For Each item In catalogos.AllSATMetodoPago
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Metodo Pago ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' IdMetodoPago is compared in memory. A duplicate local Id makes
                        ' SingleOrDefault throw, and that item is only logged.
                        Dim reg = tbl.Where(Function(a) a.IdMetodoPago = item.IdMetodoPago).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATMetodoPago
                            reg.IdMetodoPago = item.IdMetodoPago
                            bd.SATMetodoPago.Add(reg)
                        End If

                        With reg
                            .IdMetodoPago = item.IdMetodoPago
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                        End With
                        ' Each payment method is committed separately. One failure leaves the
                        ' others saved but keeps the sync date from moving.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdMetodoPago >> {item.IdMetodoPago} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdMetodoPago >> {item.IdMetodoPago} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATMoneda is matched on IdMoneda. Its status comes from the server.
            If catalogos.AllSATMoneda.Count > 0 Then
                ' Currencies are keyed on IdMoneda and read in full before the loop.
                Dim tbl = (From a In bd.SATMoneda Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATMoneda.Count

                For Each item In catalogos.AllSATMoneda
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Moneda ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The IdMoneda lookup scans the in-memory list once per received currency.
                        Dim reg = tbl.Where(Function(a) a.IdMoneda = item.IdMoneda).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATMoneda
                            reg.IdMoneda = item.IdMoneda
                            bd.SATMoneda.Add(reg)
                        End If

                        With reg
                            .IdMoneda = item.IdMoneda
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                        End With
                        ' The save copies Nombre and IdStatus for a currency. A currency whose
                        ' values are unchanged causes no write.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdMoneda >> {item.IdMoneda} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdMoneda >> {item.IdMoneda} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATProductoServicio is matched on IdClaveProdServicio, and the whole local table is
            ' read into memory first.
            If catalogos.AllSATProductoServicio.Count > 0 Then
                ' Every block looks rows up with an in-memory scan of its full list. The cost is
                ' one comparison per local row for each received row, so 1,000 received product
                ' keys against 50,000 local ones take 50 million comparisons.
                Dim tbl = (From a In bd.SATProductoServicio Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATProductoServicio.Count

                For Each item In catalogos.AllSATProductoServicio
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Producto Servicio ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' SingleOrDefault keeps scanning after the first match to confirm no
                        ' second one exists. Each lookup therefore visits the whole list, even
                        ' when the key is found early.
                        Dim reg = tbl.Where(Function(a) a.IdClaveProdServicio = item.IdClaveProdServicio).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATProductoServicio
                            reg.IdClaveProdServicio = item.IdClaveProdServicio
                            bd.SATProductoServicio.Add(reg)
                        End If

                        With reg
                            .IdClaveProdServicio = item.IdClaveProdServicio
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                        End With
                        ' Each product-service key costs its own round trip. For a large first
                        ' sync this block can account for most of the database calls in the
                        ' method.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdClaveProdServicio >> {item.IdClaveProdServicio} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdClaveProdServicio >> {item.IdClaveProdServicio} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATRegimenFiscal is matched on IdRegimenFiscal. Its status comes from the server.
            If catalogos.AllSATRegimenFiscal.Count > 0 Then
                ' Tax regimes are keyed on IdRegimenFiscal and read in full before the loop.
                Dim tbl = (From a In bd.SATRegimenFiscal Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATRegimenFiscal.Count

                For Each item In catalogos.AllSATRegimenFiscal
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Regimen Fiscal ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' The match runs in memory against the snapshot. A regime added earlier in
                        ' this loop is not visible to later lookups.
                        Dim reg = tbl.Where(Function(a) a.IdRegimenFiscal = item.IdRegimenFiscal).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATRegimenFiscal
                            reg.IdRegimenFiscal = item.IdRegimenFiscal
                            bd.SATRegimenFiscal.Add(reg)
                        End If

                        With reg
                            .IdRegimenFiscal = item.IdRegimenFiscal
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                        End With
                        ' A regime whose save fails is logged under IdRegimenFiscal. It is
                        ' requested again only if the sync date stays put, which that failure
                        ' ensures.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdRegimenFiscal >> {item.IdRegimenFiscal} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdRegimenFiscal >> {item.IdRegimenFiscal} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATTipoComprobante is matched on IdTipoComprobante. Its status comes from the
            ' server.
            If catalogos.AllSATTipoComprobante.Count > 0 Then
                ' Receipt types are keyed on IdTipoComprobante. This is the last catalogue saved
                ' through tracked entities before the raw SQL block.
                Dim tbl = (From a In bd.SATTipoComprobante Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATTipoComprobante.Count

                For Each item In catalogos.AllSATTipoComprobante
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Tipo Comprobante ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        ' IdTipoComprobante is compared in memory, like every other list-based
                        ' lookup in this method.
                        Dim reg = tbl.Where(Function(a) a.IdTipoComprobante = item.IdTipoComprobante).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATTipoComprobante
                            reg.IdTipoComprobante = item.IdTipoComprobante
                            bd.SATTipoComprobante.Add(reg)
                        End If

                        With reg
                            .IdTipoComprobante = item.IdTipoComprobante
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                        End With
                        ' The save sends Nombre and IdStatus for a receipt type. An existing row
                        ' with equal values is not written.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoComprobante >> {item.IdTipoComprobante} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdTipoComprobante >> {item.IdTipoComprobante} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' SATUnidad is written differently from every other block. It uses batched raw SQL
            ' instead of tracked entities, so these rows never pass through bd's change tracker or
            ' SaveChanges.
            If catalogos.AllSATUnidad.Count > 0 Then
                ' i counts all items and drives the progress text. c counts items in the current
                ' batch and returns to 0 after each flush.
                Dim i As Integer = 0
                ' c returns to 0 after each batch run, including a failed one, because the reset
                ' sits in the Finally below.
                Dim c As Integer = 0
                ' StrSQL collects the statements of one batch, separated by semicolons. The line
                ' breaks and spaces inside each statement are whitespace that SQL ignores.
                Dim StrSQL As String = ""
                ' The list holds the parameter values of the current batch. ToArray turns it into
                ' the Object array that ExecuteSqlCommand takes as its parameter values.
                Dim sqlParams As New List(Of Object)
                ' m is the total number of units received. Here it feeds only the progress text,
                ' not the batching.
                Dim m As Integer = catalogos.AllSATUnidad.Count

                ' Units are handled in the order the server lists them. Each one adds one
                ' statement and three values to the current batch.
                For Each item In catalogos.AllSATUnidad
                    ' i is never reset, so the progress text counts units from the start of the
                    ' list, not from the start of the batch.
                    i += 1
                    ' c is increased before the lookup. A unit whose lookup throws still counts
                    ' toward the batch size, even though it added no statement, so that batch is
                    ' run with 24 statements instead of 25.
                    c += 1

                    ' This Try covers both building the statement and running a full batch. Either
                    ' kind of failure is handled by the same catch below.
                    Try
                        ' This looks up the database for each item instead of a preloaded list. It
                        ' only sees rows already committed, not statements still waiting in
                        ' StrSQL, so an Id that appears twice within one batch produces two INSERT
                        ' statements.
                        Dim reg = (From a In bd.SATUnidad Where a.IdClaveUnidad = item.IdClaveUnidad Select a).SingleOrDefault
                        ' Placeholders are positional: EF6 names the values of the object array
                        ' @p0, @p1 and so on, in array order. Each item's three placeholders start
                        ' at the current count. For the third item of a batch nParam is 6, giving
                        ' @p6, @p7 and @p8.
                        Dim nParam As Integer = sqlParams.Count
                        ' Nothing here means the unit was not committed when the query ran. The
                        ' choice between INSERT and UPDATE is made per unit at that moment.
                        If reg Is Nothing Then
                            ' The values are not written into the SQL text. Only the placeholder
                            ' names are built from nParam, and the values travel as separate
                            ' parameters.
                            StrSQL &= $"INSERT INTO [SATUnidad]
                                    ([IdClaveUnidad], [Nombre], [IdStatus])
                                VALUES
                                    (@p{nParam}, @p{nParam + 1}, @p{nParam + 2});"
                        Else

                            ' This uses the same three slots as the INSERT, in the same order: the
                            ' key at nParam, Nombre at +1 and IdStatus at +2.
                            StrSQL &= $"UPDATE [SATUnidad]
                                SET [Nombre] = @p{nParam + 1}, [IdStatus] = @p{nParam + 2}
                                WHERE [IdClaveUnidad] = @p{nParam};"
                        End If
                        ' These three Adds must stay in this order to line up with the
                        ' placeholders above. Every value is sent as a string, so the columns rely
                        ' on the database converting it. An interpolated Nothing becomes an empty
                        ' string, not NULL.
                        sqlParams.Add($"{item.IdClaveUnidad}")
                        ' Nombre is added second to match the @p{nParam + 1} slot used by both
                        ' statements.
                        sqlParams.Add($"{item.Nombre}")
                        ' IdStatus is added third to match @p{nParam + 2}. Reordering these three
                        ' Adds would put values into the wrong columns with no error raised.
                        sqlParams.Add($"{item.IdStatus}")
                        ' A batch of 25 items with 3 values each sends 75 parameters per command.
                        ' SQL Server accepts at most 2,100 parameters per request, so at three
                        ' values per row a batch could not grow past 700 rows.
                        If c = 25 Then
                            ' EF6 runs ExecuteSqlCommand inside its own transaction by default, so
                            ' the 25 statements commit or roll back together. An error here is
                            ' logged under the Id of the item that completed the batch, although
                            ' any statement in it may have caused it.
                            Try
                                ' The count of affected rows that ExecuteSqlCommand returns is
                                ' ignored. An UPDATE whose WHERE matches nothing passes without
                                ' notice.
                                bd.Database.ExecuteSqlCommand(StrSQL, sqlParams.ToArray())
                            Finally
                                ' The reset sits in Finally, so a failed batch is dropped rather
                                ' than carried into the next one. The next unit starts a fresh
                                ' batch at @p0.
                                StrSQL = String.Empty
                                ' Clearing the list restarts the placeholder numbering. Worked
                                ' example: with 26 units, the 26th is written after the loop as
                                ' @p0, @p1 and @p2.
                                sqlParams.Clear()
                                ' After a failed batch the count restarts at 0, so the next batch
                                ' again holds up to 25 units.
                                c = 0
                            End Try

                            ' Progress moves only at batch boundaries. With 60 units the label
                            ' shows 25 (42%) and then 50 (83%), and the last 10 items pass without
                            ' an update.
                            Dim mPorcentaje As Double = (i / m) * 100
                            ' Worked example: with 50 units, the label shows 25 (50%) and then 50
                            ' (100%), and nothing is left for the flush after the loop.
                            lblTimer.Text = $"{FormatNumber(i, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Unidades ({String.Format("{0:00}", mPorcentaje)}%)"
                            ' The repaint happens only after a batch has run, so during a long
                            ' batch the label keeps the previous count.
                            Application.DoEvents()
                        End If
                    Catch ex As Exception
                        ' This catch does not call DescartarCambiosPendientes. This block adds no
                        ' entities to bd, only raw statements, so there are no added entities to
                        ' discard.
                        TieneError = True
                        ' A failed batch is reported once, under the unit that completed it. The
                        ' other units in that batch produce no log line of their own.
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdClaveUnidad >> {item.IdClaveUnidad} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdClaveUnidad >> {item.IdClaveUnidad} >> {ex.Message}")
                        End If
                    End Try

                Next
                ' This flushes whatever is left after the loop. With 60 units that is the last 10
                ' items and 30 parameters. It sits outside the Try, so an error here leaves the
                ' whole method before SyncItemSaveUpdate.
                If sqlParams.Count > 0 Then
                    ' This runs only when units remain after the last full batch. An error here
                    ' escapes the Using, bd is disposed, and the awaiting caller receives the
                    ' exception from the task instead of a count.
                    bd.Database.ExecuteSqlCommand(StrSQL, sqlParams.ToArray())
                End If
            End If


            ' SATUsoCFDI goes back to the per-row entity upsert and also copies both applicability
            ' flags from the server.
            If catalogos.AllSATUsoCFDI.Count > 0 Then
                ' SATUsoCFDI is loaded through bd after the raw SQL block. Its entities are
                ' tracked like those of the earlier list-based blocks.
                Dim tbl = (From a In bd.SATUsoCFDI Select a).ToList()

                Dim x As Integer = 0
                Dim m As Integer = catalogos.AllSATUsoCFDI.Count

                For Each item In catalogos.AllSATUsoCFDI
                    x += 1
                    Dim mPorcentaje As Double = (x / m) * 100
                    lblTimer.Text = $"{FormatNumber(x, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(m, 0, TriState.False, TriState.False, TriState.True)} Catálogo de SAT Uso CFDI ({String.Format("{0:00}", mPorcentaje)}%)"
                    Application.DoEvents()

                    Try
                        Dim reg = tbl.Where(Function(a) a.IdUsoCFDI = item.IdUsoCFDI).Select(Function(a) a).SingleOrDefault
                        If reg Is Nothing Then
                            reg = New SATUsoCFDI
                            reg.IdUsoCFDI = item.IdUsoCFDI
                            bd.SATUsoCFDI.Add(reg)
                        End If

                        With reg
                            .IdUsoCFDI = item.IdUsoCFDI
                            .Nombre = item.Nombre
                            .IdStatus = item.IdStatus
                            ' AplicaPersonaFisica is copied as received. Nothing here checks it
                            ' against AplicaPersonaMoral, so both, one or neither may end up set.
                            .AplicaPersonaFisica = item.AplicaPersonaFisica
                            ' AplicaPersonaMoral is the fifth value copied for this catalogue, the
                            ' most of any SAT block in this method.
                            .AplicaPersonaMoral = item.AplicaPersonaMoral
                        End With
                        ' This is the last save in the method. A failure here still only sets the
                        ' flag, so the count below is returned, but the sync date is left where it
                        ' was.
                        bd.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        DescartarCambiosPendientes(bd)
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            ' A failure in this last block is logged like the others. It is also
                            ' the last chance for the flag to be set before the date update is
                            ' decided.
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdUsoCFDI >> {item.IdUsoCFDI} >> {ex.InnerException.InnerException.Message}")
                        Else
                            LlenarTxtMsg($"Get >> Catálogos >> ERROR >> IdUsoCFDI >> {item.IdUsoCFDI} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' The argument is the same IdSync value the query at the top filters on, so the two
            ' strings have to stay identical. The date advances only when no single row failed, so
            ' a failed row is requested again on the next run.
            If Not TieneError Then SyncItemSaveUpdate("Catalogos")

            ' This is the number of rows received in the lists summed here, not the number
            ' written. Rows that failed and were only logged still count.
            Return catalogos.AllSATMetodoPago.Count + catalogos.AllSATMoneda.Count + catalogos.AllSATProductoServicio.Count + catalogos.AllSATUnidad.Count + _
                            catalogos.AllSATUsoCFDI.Count + catalogos.AllTipoAlmacen.Count + catalogos.AllTipoBaja.Count + catalogos.AllTipoAlta.Count + _
                            catalogos.AllTipoCatProdSeg.Count + catalogos.AllTipoCompraDescuento.Count + catalogos.AllTipoConfiguracion.Count + catalogos.AllTipoDevolucion.Count + _
                            catalogos.AllTipoDevolucionCategoria.Count + catalogos.AllTipoFrecuencia.Count + catalogos.AllTipoInventario.Count + _
                            catalogos.AllTipoLineaEmpaque.Count + catalogos.AllTipoLineaPanificacion.Count + catalogos.AllTipoSegmento.Count + _
                            catalogos.AllTipoMovimiento.Count + catalogos.AllTipoPago.Count + catalogos.AllTipoPedido.Count + catalogos.AllTipoProceso.Count + _
                            catalogos.AllTipoPromocion.Count + catalogos.AllTipoPublico.Count + catalogos.AllTipoRuta.Count + catalogos.AllTipoSabor.Count + _
                            catalogos.AllTipoSucursal.Count + catalogos.AllTipoTamano.Count + catalogos.AllTipoTurno.Count + catalogos.AllTipoVenta.Count + catalogos.AllTipoZona.Count + _
                            catalogos.AllSATFormaPago.Count + catalogos.AllSATImpuesto.Count + catalogos.AllSATRegimenFiscal.Count + catalogos.AllSATTipoComprobante.Count

        End Using

    End Function
#End Region

#End Region


End Class
