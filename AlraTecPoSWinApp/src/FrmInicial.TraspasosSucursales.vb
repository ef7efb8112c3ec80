' Downloads branch-to-branch transfers and their product lines from the web API and upserts them
' into the local Entity Framework database. The last successful sync date stored under
' "TraspasosSUC" picks which records to request, and one response carries both the transfer
' headers and a flat list of product lines. Each header is saved first, then its products, and for
' cancelled transfers the linked branch movements are zeroed. Each transfer runs in its own Try,
' so one failure is logged and the loop continues. The sync date only moves forward when every
' transfer succeeded, so failed ones are requested again on the next run.
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models
Imports System.Data.Entity

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    Private Async Function GetTraspasosSucursales() As Task(Of String)
        Using syncData As New AlraTecPoSEntities

        lblTimer.Text = "Sincronizando...."
        Application.DoEvents()

        Dim TieneError As Boolean = False
        'Traspasos de Sucursales
        Dim MaxFechaMovimientosSUC = (From a In syncData.Sync Where a.IdSync = "TraspasosSUC" Select a.FechaUpdate).DefaultIfEmpty().Max()
        ' With no prior sync, 1900-01-01 is sent so the server returns the full history.
        If Not MaxFechaMovimientosSUC.HasValue Then MaxFechaMovimientosSUC = New DateTime(1900, 1, 1)
        '20200919 Pasar a hora del centro de mexico
        Dim syncDate = DateTimeToWebAPI(MaxFechaMovimientosSUC)
        Dim IdSucursalActiva = GetSucursalActiva()
        Dim getTraspasoSucurlsalServicio As String = $"{_webAPIUrl}/sync/getAllTraspasosSucursal/{IdSucursalActiva}/{syncDate}"
        Me.LlenarTxtMsg($"Get >> Traspasos entre Sucursales >> {getTraspasoSucurlsalServicio}")
        ' Flurl's WithTimeout takes seconds, so 30 * 60 allows 30 minutes. The token is appended
        ' as the last path segment.
        Dim movimientosAllTraspasoSucursal = Await $"{getTraspasoSucurlsalServicio}/{_token}".WithTimeout(30 * 60).GetJsonAsync(Of AllTraspasoSucursalSyncModel)()
        If movimientosAllTraspasoSucursal.AllTraspasoSucursal.Count > 0 Then
            ' Loads every local transfer once so each incoming header is matched in memory instead
            ' of by a query per item.
            Dim existTraspasosSucursales = syncData.TraspasoSucursal.Select(Function(c) c).ToList()
            Dim cuentaTraspasos As Integer = 0
            Dim totalTraspasos As Integer = movimientosAllTraspasoSucursal.AllTraspasoSucursal.Count
            For Each syncTraspasoSucursal As TraspasoSucursalSyncModel In movimientosAllTraspasoSucursal.AllTraspasoSucursal
                cuentaTraspasos += 1
                ' Example: item 3 of 8 gives 37.5, which the "{0:00}" format shows as 38%.
                Dim cuentaTraspasosPorciento As Double = ((cuentaTraspasos / totalTraspasos) * 100)
                lblTimer.Text = $"{FormatNumber(cuentaTraspasos, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(totalTraspasos, 0, TriState.False, TriState.False, TriState.True)} traspasos ({String.Format("{0:00}", cuentaTraspasosPorciento)}%)"
                Application.DoEvents()

                Try
                    ' SingleOrDefault throws if two local rows share the id; the Catch below logs
                    ' it and skips the transfer.
                    Dim TraspasoEnBase = existTraspasosSucursales.Where(Function(a) a.IdTraspasoSucursal = syncTraspasoSucursal.IdTraspasoSucursal).Select(Function(a) a).SingleOrDefault()
                    ' Skips the update when the local copy is already "REC" (received) and the
                    ' server still says "ENV" (sent), so a local receipt is not reverted to sent.
                    If Not (TraspasoEnBase IsNot Nothing AndAlso TraspasoEnBase.IdStatus = "REC" AndAlso syncTraspasoSucursal.IdStatus = "ENV") Then
                        If TraspasoEnBase Is Nothing Then
                            TraspasoEnBase = New TraspasoSucursal
                            syncData.TraspasoSucursal.Add(TraspasoEnBase)
                        End If

                        With TraspasoEnBase
                            .IdTraspasoSucursal = syncTraspasoSucursal.IdTraspasoSucursal
                            .Folio = syncTraspasoSucursal.Folio
                            .FechaTraspaso = syncTraspasoSucursal.FechaTraspaso
                            .IdConcesion = syncTraspasoSucursal.IdConcesion
                            .IdAlmacenOrigen = syncTraspasoSucursal.IdAlmacenOrigen
                            .IdAlmacenDestino = syncTraspasoSucursal.IdAlmacenDestino
                            .IdSucursalOrigen = syncTraspasoSucursal.IdSucursalOrigen
                            .IdSucursalDestino = syncTraspasoSucursal.IdSucursalDestino
                            .IdStatus = syncTraspasoSucursal.IdStatus
                            .FechaCreacion = syncTraspasoSucursal.FechaCreacion
                            .UsuarioCreacion = syncTraspasoSucursal.UsuarioCreacion
                            .FechaEdicion = syncTraspasoSucursal.FechaEdicion
                            .UsuarioEdicion = syncTraspasoSucursal.UsuarioEdicion
                            .FechaRecepcion = syncTraspasoSucursal.FechaRecepcion
                            .UsuarioRecepcion = syncTraspasoSucursal.UsuarioRecepcion
                            .Sync = True
                            .FechaSync = MexicoTime(Now())
                        End With
                        ' The header is committed on its own, before its products, so it stays
                        ' saved even if a later product step fails.
                        syncData.SaveChanges()

                        ' Product lines come in one flat list for all transfers and are picked out
                        ' by the header id.
                        Dim TraspasosSucursalesProductos = movimientosAllTraspasoSucursal.AllTraspasoSucursalProducto.Where(Function(a) a.IdTraspasoSucursal = TraspasoEnBase.IdTraspasoSucursal).Select(Function(p) p).ToList()
                        Dim IdsTraspasoSucursalProducto = (From p In TraspasosSucursalesProductos Select p.IdTraspasoSucursalProducto).Distinct().ToList()

                        ' Only local products whose ids appear in this transfer's lines are
                        ' loaded, to decide insert versus update.
                        Dim existTraspasoSucursalProducto = syncData.TraspasoSucursalProducto.Where(Function(a) IdsTraspasoSucursalProducto.Contains(a.IdTraspasoSucursalProducto)).Select(Function(a) a).ToList()

                        For Each syncTraspasoSucursalProducto As TraspasoSucursalProductoSyncModel In TraspasosSucursalesProductos
                            Dim TraspasoSucursalProductoEnBase = existTraspasoSucursalProducto.Where(Function(a) a.IdTraspasoSucursalProducto = syncTraspasoSucursalProducto.IdTraspasoSucursalProducto).Select(Function(a) a).SingleOrDefault()
                            If (TraspasoSucursalProductoEnBase Is Nothing) Then
                                TraspasoSucursalProductoEnBase = New TraspasoSucursalProducto
                                syncData.TraspasoSucursalProducto.Add(TraspasoSucursalProductoEnBase)
                            End If

                            With TraspasoSucursalProductoEnBase
                                .IdTraspasoSucursalProducto = syncTraspasoSucursalProducto.IdTraspasoSucursalProducto
                                .IdTraspasoSucursal = syncTraspasoSucursalProducto.IdTraspasoSucursal
                                .IdProducto = syncTraspasoSucursalProducto.IdProducto
                                .CodigoProducto = syncTraspasoSucursalProducto.CodigoProducto
                                .CantidadExistencias = syncTraspasoSucursalProducto.CantidadExistencias
                                .CantidadTraspaso = syncTraspasoSucursalProducto.CantidadTraspaso
                                .RecepcionEnSucursal = syncTraspasoSucursalProducto.RecepcionEnSucursal
                                .CantidadRecibida = syncTraspasoSucursalProducto.CantidadRecibida
                                .FechaRecepcion = syncTraspasoSucursalProducto.FechaRecepcion
                                .UsuarioRecepcion = syncTraspasoSucursalProducto.UsuarioRecepcion
                                .Sync = True
                                .FechaSync = MexicoTime(Now())
                            End With
                            ' Each product line is committed as soon as it is filled in.
                            syncData.SaveChanges()
                        Next

                        ' A cancelled transfer keeps its movement rows but sets their quantity to
                        ' 0. Sync = False marks them as not yet synced.
                        If syncTraspasoSucursal.IdStatus = "CAN" Then
                            Dim movimientos = syncData.SucursalMovimiento.Where(Function(mov) mov.IdTraspasoSucursal = syncTraspasoSucursal.IdTraspasoSucursal).Select(Function(mov) mov).ToList()
                            For Each movimiento In movimientos
                                With movimiento
                                    .Cantidad = 0
                                    .FechaEdicion = MexicoTime(Now())
                                    .Sync = False
                                End With
                            Next
                            syncData.SaveChanges()
                        End If
                    End If
                Catch ex As Exception
                    TieneError = True
                    ' The context is shared by the whole loop. Detaching the unsaved entries stops
                    ' the next SaveChanges, for the next transfer, from retrying the failed
                    ' changes.
                    For Each entrada In syncData.ChangeTracker.Entries().Where(Function(e) e.State <> EntityState.Unchanged).ToList()
                        entrada.State = EntityState.Detached
                    Next

                    ' Entity Framework often wraps the database message two exceptions deep, so
                    ' the innermost message is logged when it is present.
                    If (ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing) Then
                        Me.LlenarTxtMsg($"Get >> Traspasos entre Sucursales >> ERROR >> IdTraspasoSucursal: {syncTraspasoSucursal.IdTraspasoSucursal} >> {ex.InnerException.InnerException.Message}")
                    Else
                        Me.LlenarTxtMsg($"Get >> Traspasos entre Sucursales >> ERROR >> IdTraspasoSucursal: {syncTraspasoSucursal.IdTraspasoSucursal} >> {ex.Message}")
                    End If
                End Try
            Next
        End If

        lblTimer.Text = "Sincronizando...."
        Application.DoEvents()

        ' A single failed transfer keeps the old sync date, so the whole window is fetched again
        ' next time. Transfers that already succeeded are matched by id and updated, not
        ' duplicated.
        If Not TieneError Then
            SyncItemSaveUpdate("TraspasosSUC")
        End If

        ' Returns the counts received from the server as "headers:lines", for example "5:12".
        ' These counts include transfers that were skipped or failed.
        Return CStr(movimientosAllTraspasoSucursal.AllTraspasoSucursal.Count) & ":" & CStr(movimientosAllTraspasoSucursal.AllTraspasoSucursalProducto.Count)
        End Using
    End Function

End Class
