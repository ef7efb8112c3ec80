Imports System.Data.SqlClient
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models
Imports Telerik.WinControls.UI

Partial Public Class FrmInicial
    Inherits RadForm

    ''' <summary>
    ''' Pulls every branch-related change since the last "Sucursales" sync for the active branch. It
    ''' writes them locally in seven passes: branch types, zones, setting types, branches, cash
    ''' registers, branch settings and branch products. Returns "branches:products:registers", for
    ''' example "12:340:5". These are the sizes of the received lists, not the number of rows
    ''' written.
    ''' </summary>
    Private Async Function GetSucursales() As Task(Of String)
        ' A single context serves all seven passes and is disposed when the Using block ends,
        ' after the return value is built. Change tracking is shared across passes, so an entity
        ' added or edited in one pass stays tracked while the next pass runs.
        Using _AlraTecPoSDbContext As New AlraTecPoSEntities
        ' Any per-record or per-pass catch in any of the seven passes sets this flag, and nothing
        ' clears it. It is read once, at the end, to decide whether the "Sucursales" sync date
        ' moves forward. Exceptions that escape the method, such as a failed request, never reach
        ' that check.
        Dim TieneError As Boolean = False
        ' DefaultIfEmpty makes Max return Nothing instead of throwing when no Sync row exists for
        ' "Sucursales".
        Dim LastFechaSyncDB = (From a In _AlraTecPoSDbContext.Sync
                               Where a.IdSync = "Sucursales"
                               Select a.FechaUpdate).DefaultIfEmpty.Max
        ' With no recorded sync, 1900-01-01 acts as "since the beginning", so the first run asks
        ' for everything.
        If Not LastFechaSyncDB.HasValue Then
            LastFechaSyncDB = New Date(1900, 1, 1)
        End If
        ' The date now always has a value. DateTimeToWebAPI turns it into the text used as the
        ' last path segment, so the service must accept whatever format that helper produces.
        Dim LastFechaSync As String = DateTimeToWebAPI(LastFechaSyncDB)

        ' The active branch id goes into the path as text, so the request depends on which branch
        ' GetSucursalActiva reports at the moment of the call.
        Dim IdSucursalActiva As String = GetSucursalActiva()
        ' The request path is base/sync/getAllSucursales/{active branch}/{last sync}/{token}. The
        ' token is appended in the call below, so the logged path never includes it.
        Dim PathAux As String = _webAPIUrl & "/sync/getAllSucursales/" & IdSucursalActiva & "/" & LastFechaSync
        ' The path is logged before the request is sent, so the log shows it even when the call
        ' then fails or times out.
        LlenarTxtMsg("Get >> Sucursales >> " & PathAux)
        ' Flurl's WithTimeout takes seconds, so this waits up to 1800 s, which is thirty minutes.
        ' A failed or timed-out request is not caught here. It leaves the method before any local
        ' write and before SyncItemSaveUpdate runs.
        Dim _AllSucursalSyncModel As AllSucursalSyncModel = Await (PathAux & "/" & _token).WithTimeout(1800).GetJsonAsync(Of AllSucursalSyncModel)()

        ' Every list in the response is read with Count, so the service must send each one, empty
        ' rather than null. Catalogs are processed before branches, and branches before their
        ' registers, settings and products. This way any foreign key on IdTipoSucursal, IdZona,
        ' IdTipoConfiguracion or IdSucursal finds its parent already saved.
        If _AllSucursalSyncModel.AllTipoSucursal.Count > 0 Then
            ' The table is read once, and matching runs against this in-memory snapshot. Rows
            ' added during the loop are not in it.
            Dim ListaTipoSucursalDB = (From c In _AlraTecPoSDbContext.TipoSucursal Select c).ToList
            ' Each payload record is matched by id against the snapshot. A hit is updated in place
            ' and a miss is created. Nothing local is deleted in this pass, so a branch type that
            ' is absent from the payload stays as it is.
            For Each TipoSucursalSyncModel In _AllSucursalSyncModel.AllTipoSucursal
                Try
                    ' SingleOrDefault returns Nothing when there is no match. It throws if the
                    ' snapshot holds two rows with the same id. That throw lands in the catch
                    ' below and is logged with its own message, because it has no inner exception.
                    Dim TipoSucursalDB = (From a In ListaTipoSucursalDB Where a.IdTipoSucursal = TipoSucursalSyncModel.IdTipoSucursal Select a).SingleOrDefault
                    ' A miss means the type exists only on the server so far, so a new entity is
                    ' built for it.
                    If TipoSucursalDB Is Nothing Then
                        ' Ids come from the server and are assigned on insert, so local and
                        ' central keys stay the same.
                        TipoSucursalDB = New TipoSucursal
                        TipoSucursalDB.IdTipoSucursal = TipoSucursalSyncModel.IdTipoSucursal
                        ' Add only marks the new entity for insertion; the SaveChanges below
                        ' writes it. The entity is not appended to the snapshot list. If the
                        ' payload repeated the same id, the second copy would also take this
                        ' branch.
                        _AlraTecPoSDbContext.TipoSucursal.Add(TipoSucursalDB)
                    End If
                    ' The With block runs for both new and existing rows, so an existing type
                    ' simply has its name overwritten with the server's value.
                    With TipoSucursalDB
                        .Nombre = TipoSucursalSyncModel.Nombre
                    End With
                    ' Saving per record lets one bad record fail alone in the catch below while
                    ' the rest are still written.
                    _AlraTecPoSDbContext.SaveChanges()
                Catch ex As Exception
                    ' The whole sync is marked as failed, yet the remaining types in this pass and
                    ' the later passes still run.
                    TieneError = True
                    ' EF wraps provider errors twice (DbUpdateException around UpdateException
                    ' around the SqlException), so the second inner exception carries the SQL
                    ' Server message. Shallower exceptions fall back to their own message.
                    Dim _msg As String = ""
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        _msg = ex.InnerException.InnerException.Message
                    Else
                        _msg = ex.Message
                    End If
                    ' The same context is saved again for every later record and pass, and
                    ' SaveChanges sends every pending change it tracks. Handing the context to
                    ' DescartarCambiosPendientes here keeps the failed record's changes from being
                    ' resent, and failing again, on the next save.
                    DescartarCambiosPendientes(_AlraTecPoSDbContext)
                    ' The log line names the pass, the failing id and the extracted message, so
                    ' the bad record can be found in the payload.
                    LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdTipoSucursal >> " & TipoSucursalSyncModel.IdTipoSucursal & " >> " & _msg)
                End Try

            Next
        End If

        ' Zones follow the same snapshot, match, update-or-create and per-record save pattern as
        ' branch types, keyed on IdZona.
        If _AllSucursalSyncModel.AllTipoZona.Count > 0 Then
            Dim ListaTipoZonaDB = (From c In _AlraTecPoSDbContext.TipoZona Select c).ToList
            For Each TipoZonaSyncModel In _AllSucursalSyncModel.AllTipoZona
                Try
                    ' The match is against the snapshot taken just above, not a fresh query per
                    ' zone.
                    Dim TipoZonaDB = (From a In ListaTipoZonaDB Where a.IdZona = TipoZonaSyncModel.IdZona Select a).SingleOrDefault
                    If TipoZonaDB Is Nothing Then
                        TipoZonaDB = New TipoZona
                        TipoZonaDB.IdZona = TipoZonaSyncModel.IdZona
                        _AlraTecPoSDbContext.TipoZona.Add(TipoZonaDB)
                    End If
                    ' Every zone field except the key is overwritten for both new and existing
                    ' zones.
                    With TipoZonaDB
                        .Nombre = TipoZonaSyncModel.Nombre
                        ' Coordinates, zoom and order are copied exactly as received. No range or
                        ' consistency check is made here.
                        .Lat = TipoZonaSyncModel.Lat
                        .Lng = TipoZonaSyncModel.Lng
                        .Zoom = TipoZonaSyncModel.Zoom
                        .Orden = TipoZonaSyncModel.Orden
                    End With
                    ' Each zone is saved alone, so a failure affects only that zone.
                    _AlraTecPoSDbContext.SaveChanges()
                Catch ex As Exception
                    TieneError = True
                    Dim _msg As String = ""
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        _msg = ex.InnerException.InnerException.Message
                    Else
                        _msg = ex.Message
                    End If
                    ' As with branch types, the shared context must lose this zone's pending
                    ' changes before the next zone is saved.
                    DescartarCambiosPendientes(_AlraTecPoSDbContext)
                    LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdTipoZona >> " & TipoZonaSyncModel.IdZona & " >> " & _msg)
                End Try
            Next
        End If

        ' Setting types are keyed on IdTipoConfiguracion, and only their name is copied. They are
        ' written before the branch settings pass, which carries that id.
        If _AllSucursalSyncModel.AllTipoConfiguracion.Count > 0 Then
            Dim ListaTipoConfiguracionDB = (From c In _AlraTecPoSDbContext.TipoConfiguracion Select c).ToList
            For Each TipoConfiguracionSyncModel In _AllSucursalSyncModel.AllTipoConfiguracion
                Try
                    ' A duplicate id in the snapshot makes SingleOrDefault throw, and the catch
                    ' logs it under this record's id.
                    Dim TipoConfiguracionDB = (From a In ListaTipoConfiguracionDB Where a.IdTipoConfiguracion = TipoConfiguracionSyncModel.IdTipoConfiguracion Select a).SingleOrDefault
                    If TipoConfiguracionDB Is Nothing Then
                        TipoConfiguracionDB = New TipoConfiguracion
                        TipoConfiguracionDB.IdTipoConfiguracion = TipoConfiguracionSyncModel.IdTipoConfiguracion
                        _AlraTecPoSDbContext.TipoConfiguracion.Add(TipoConfiguracionDB)
                    End If
                    With TipoConfiguracionDB
                        .Nombre = TipoConfiguracionSyncModel.Nombre
                    End With
                    ' Each setting type is committed on its own through SaveChanges.
                    _AlraTecPoSDbContext.SaveChanges()
                Catch ex As Exception
                    TieneError = True
                    Dim _msg As String = ""
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        _msg = ex.InnerException.InnerException.Message
                    Else
                        _msg = ex.Message
                    End If
                    ' This discards the failed setting type's tracked changes so they do not ride
                    ' along with the next save.
                    DescartarCambiosPendientes(_AlraTecPoSDbContext)
                    LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdTipoConfiguracion >> " & TipoConfiguracionSyncModel.IdTipoConfiguracion & " >> " & _msg)
                End Try

            Next
        End If

        ' Branches are written through EF like the three catalogs. The register, setting and
        ' product passes that follow are the ones written with raw SQL and IDENTITY_INSERT.
        If _AllSucursalSyncModel.AllSucursal.Count > 0 Then
            ' This outer handler only sees failures outside the per-record Try, such as loading
            ' the branch table. Each record's failure is logged by the inner handler.
            Try

                ' The whole branch table is loaded inside the outer Try. A failure here skips
                ' every branch, but the register, setting and product passes below still run.
                Dim ListaSucursalDB = (From c In _AlraTecPoSDbContext.Sucursal Select c).ToList
                For Each SucursalSyncModel In _AllSucursalSyncModel.AllSucursal
                    Try
                        ' A match means the branch already exists locally, and every column
                        ' assigned below is overwritten with the server's value.
                        Dim SucursalDB = (From a In ListaSucursalDB Where a.IdSucursal = SucursalSyncModel.IdSucursal Select a).SingleOrDefault
                        If SucursalDB Is Nothing Then
                            SucursalDB = New Sucursal
                            ' The server's IdSucursal becomes the local key, so the branch ids
                            ' later passes send line up with this row.
                            SucursalDB.IdSucursal = SucursalSyncModel.IdSucursal
                            ' Ticket is set only when the branch is created. An existing branch
                            ' keeps its local value because the block below never assigns it.
                            SucursalDB.Ticket = 0
                            ' The branch is only marked for insertion here; it reaches the
                            ' database at the SaveChanges after the assignments.
                            _AlraTecPoSDbContext.Sucursal.Add(SucursalDB)
                        End If
                        ' The same assignments serve new and existing branches. Values are copied
                        ' as received, with no merge against what the local row already holds.
                        With SucursalDB
                            .Nombre = SucursalSyncModel.Nombre
                            .IdConcesion = SucursalSyncModel.IdConcesion
                            .IdAlmacen = SucursalSyncModel.IdAlmacen
                            .IdStatus = SucursalSyncModel.IdStatus
                            .IdTipoSucursal = SucursalSyncModel.IdTipoSucursal
                            .IdRutaConfiguracion = SucursalSyncModel.IdRutaConfiguracion
                            .Orden = SucursalSyncModel.Orden
                            .OrdenRuta = SucursalSyncModel.OrdenRuta
                            .OrdenWeb = SucursalSyncModel.OrdenWeb
                            .PedidoColumnIndex = SucursalSyncModel.PedidoColumnIndex
                            .TicketCodigo = SucursalSyncModel.TicketCodigo
                            .Domicilio = SucursalSyncModel.Domicilio
                            .Calle = SucursalSyncModel.Calle
                            .NumeroExterior = SucursalSyncModel.NumeroExterior
                            .NumeroInterior = SucursalSyncModel.NumeroInterior
                            .IdColonia = SucursalSyncModel.IdColonia
                            .CodigoPostal = SucursalSyncModel.CodigoPostal
                            .IdMunicipio = SucursalSyncModel.IdMunicipio
                            .IdEstado = SucursalSyncModel.IdEstado
                            .IdPais = SucursalSyncModel.IdPais
                            .Telefono1 = SucursalSyncModel.Telefono1
                            .Telefono2 = SucursalSyncModel.Telefono2
                            .HorarioTxt = SucursalSyncModel.HorarioTxt
                            .IdZona = SucursalSyncModel.IdZona
                            .Lat = SucursalSyncModel.Lat
                            .Lng = SucursalSyncModel.Lng
                            .Zoom = SucursalSyncModel.Zoom
                            .ColorHEX = SucursalSyncModel.ColorHEX
                            .VentaMovil = SucursalSyncModel.VentaMovil
                            .PalabraClave1 = SucursalSyncModel.PalabraClave1
                            .PalabraClave2 = SucursalSyncModel.PalabraClave2
                            .Email = SucursalSyncModel.Email
                            .EmailPassword = SucursalSyncModel.EmailPassword
                            .EmailFacturas = SucursalSyncModel.EmailFacturas
                            .UsuarioCreacion = SucursalSyncModel.UsuarioCreacion
                            ' The audit columns take the server's values. Local creation and edit
                            ' dates therefore describe the server record, not the moment of this
                            ' sync.
                            .FechaCreacion = SucursalSyncModel.FechaCreacion
                            .FechaEdicion = SucursalSyncModel.FechaEdicion
                            .UsuarioEdicion = SucursalSyncModel.UsuarioEdicion
                        End With
                        ' Branches are saved one at a time. A failed branch is logged, and the
                        ' rest of the list continues.
                        _AlraTecPoSDbContext.SaveChanges()
                    Catch ex As Exception
                        TieneError = True
                        Dim _msg As String = ""
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            _msg = ex.InnerException.InnerException.Message
                        Else
                            _msg = ex.Message
                        End If
                        ' This drops the failed branch's pending insert or edit so the next
                        ' branch's SaveChanges does not resend it.
                        DescartarCambiosPendientes(_AlraTecPoSDbContext)
                        LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdSucursal >> " & SucursalSyncModel.IdSucursal & " >> " & _msg)
                    End Try

                Next
            Catch ex As Exception
                ' The flag is set here too, so a failed table load also keeps the sync date from
                ' advancing.
                TieneError = True
                Dim _msg As String = ""
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                    _msg = ex.InnerException.InnerException.Message
                Else
                    _msg = ex.Message
                End If
                ' This log line carries no id, because no single record is at fault.
                LlenarTxtMsg("Get >> Sucursales >> ERROR >> " & _msg)
            End Try
        End If

        ' Registers bypass EF change tracking. Each one is written with hand-written SQL inside
        ' its own transaction, so each INSERT or UPDATE commits or rolls back alone.
        If _AllSucursalSyncModel.AllSucursalCaja.Count > 0 Then
            ' The snapshot is used only to choose between INSERT and UPDATE. The SQL paths never
            ' add to it, so a register inserted here is still absent from it for the rest of the
            ' loop.
            Dim ListaSucursalCajaDB = (From c In _AlraTecPoSDbContext.SucursalCaja Select c).ToList
            ' The counter and total feed the progress label only. The total is the payload size,
            ' not the number of rows that end up written.
            Dim SucursalCajaContador As Integer = 0
            Dim SucursalCajaTotal As Integer = _AllSucursalSyncModel.AllSucursalCaja.Count
            For Each SucursalCajaSyncModel In _AllSucursalSyncModel.AllSucursalCaja
                SucursalCajaContador += 1
                ' The If above guarantees a total above zero, so this never divides by zero. For
                ' example, 3 of 8 gives 37.5, shown as "38" by "{0:00}"; the last item shows
                ' "100".
                Dim SucursalCajaProgress As Double = (SucursalCajaContador / SucursalCajaTotal) * 100
                ' FormatNumber is called with digit grouping on, so 1234 displays as "1,234" under
                ' a culture that uses commas.
                lblTimer.Text = FormatNumber(SucursalCajaContador, 0, False, False, True) & " de " & FormatNumber(SucursalCajaTotal, 0, False, False, True) & " cajas (" & String.Format("{0:00}", SucursalCajaProgress) & "%)"
                ' This loop runs on the UI thread, so DoEvents is what lets the label repaint
                ' between records. It also processes any other pending input.
                Application.DoEvents()
                ' The progress label has already advanced for this record, so it counts attempts,
                ' including ones that fail below.
                Try
                    ' A match takes the UPDATE path. A miss inserts the register under the
                    ' server's id.
                    Dim SucursalCajaDB = (From a In ListaSucursalCajaDB Where a.IdSucursalCaja = SucursalCajaSyncModel.IdSucursalCaja Select a).SingleOrDefault
                    If SucursalCajaDB Is Nothing Then

                        ' IdSucursalCaja keeps the server's id, and writing an identity column
                        ' needs SET IDENTITY_INSERT. That setting belongs to the SQL session, and
                        ' Database.ExecuteSqlCommand may otherwise open and close the connection
                        ' per call. The transaction keeps ON, the INSERT and OFF on one
                        ' connection. Only one table per session may have IDENTITY_INSERT on, so
                        ' OFF must come before another table's pass turns it on.
                        Using dbContextTransaction = _AlraTecPoSDbContext.Database.BeginTransaction()

                            ' The column list names IdSucursalCaja explicitly. SQL Server accepts
                            ' a value for an identity column only while IDENTITY_INSERT is ON for
                            ' that table.
                            Dim sqlCommand1 = "INSERT INTO [SucursalCaja]
                                                   ([IdSucursalCaja]
                                                    ,[IdSucursal]
                                                    ,[Nombre]
                                                    ,[IdStatus]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion]
                                                    ,[FechaEdicion]
                                                    ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdSucursalCaja
                                                    ,@IdSucursal
                                                    ,@Nombre
                                                    ,@IdStatus
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion
                                                    ,@FechaEdicion
                                                    ,@UsuarioEdicion)"
                            ' There is one SqlParameter per placeholder in the INSERT text. A
                            ' placeholder without a matching parameter makes the command fail.
                            Dim parameters As New List(Of SqlParameter)
                            ' ADO.NET treats a parameter whose Value is Nothing as not supplied
                            ' and fails the command, so each value is passed through
                            ' DBNullIfNothing before binding.
                            parameters.Add(New SqlParameter("@IdSucursalCaja", DBNullIfNothing(SucursalCajaSyncModel.IdSucursalCaja)))
                            ' IdSucursal links the register to a branch that the branches pass
                            ' above was meant to write first.
                            parameters.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(SucursalCajaSyncModel.IdSucursal)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(SucursalCajaSyncModel.Nombre)))
                            parameters.Add(New SqlParameter("@IdStatus", DBNullIfNothing(SucursalCajaSyncModel.IdStatus)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(SucursalCajaSyncModel.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(SucursalCajaSyncModel.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(SucursalCajaSyncModel.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(SucursalCajaSyncModel.UsuarioEdicion)))

                            ' These three commands run inside the transaction begun above. If the
                            ' INSERT throws, Commit is skipped, and disposing the transaction
                            ' rolls the insert back.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalCaja] ON")
                            ' The list is passed as an array because ExecuteSqlCommand takes its
                            ' parameters as a parameter array.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand(sqlCommand1, parameters.ToArray)
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalCaja] OFF")

                            ' Each record has its own transaction. Disposing it without Commit
                            ' rolls back only this record.
                            dbContextTransaction.Commit()

                        End Using

                    Else

                        ' The update also gets its own transaction, so a failed update rolls back
                        ' without touching registers already committed.
                        Using dbContextTransaction = _AlraTecPoSDbContext.Database.BeginTransaction()

                            ' Every non-key column is overwritten with the server's value. The row
                            ' is found by IdSucursalCaja, which is never changed.
                            Dim sqlCommand1 = "UPDATE [SucursalCaja]
                                                 SET [IdSucursal] = @IdSucursal
                                                    ,[Nombre] = @Nombre
                                                    ,[IdStatus] = @IdStatus
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdSucursalCaja = @IdSucursalCaja"

                            ' These are the same values as the INSERT, minus the key, which goes
                            ' last for the WHERE clause.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(SucursalCajaSyncModel.IdSucursal)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(SucursalCajaSyncModel.Nombre)))
                            parameters.Add(New SqlParameter("@IdStatus", DBNullIfNothing(SucursalCajaSyncModel.IdStatus)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(SucursalCajaSyncModel.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(SucursalCajaSyncModel.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(SucursalCajaSyncModel.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(SucursalCajaSyncModel.UsuarioEdicion)))
                            ' SqlClient binds parameters by name, so the key can be added last
                            ' even though the WHERE clause uses it.
                            parameters.Add(New SqlParameter("@IdSucursalCaja", DBNullIfNothing(SucursalCajaSyncModel.IdSucursalCaja)))

                            ' The UPDATE sets no identity column. IdSucursalCaja appears only in
                            ' the WHERE clause, so the row keeps its key.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalCaja] ON")
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand(sqlCommand1, parameters.ToArray)
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalCaja] OFF")

                            ' The commit makes this register's change permanent before the loop
                            ' moves to the next one.
                            dbContextTransaction.Commit()

                        End Using

                    End If
                Catch ex As Exception
                    ' No DescartarCambiosPendientes call is made here. Commands sent through
                    ' ExecuteSqlCommand leave nothing pending in the change tracker, and the
                    ' uncommitted transaction was rolled back when it was disposed.
                    TieneError = True
                    Dim _msg As String = ""
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        _msg = ex.InnerException.InnerException.Message
                    Else
                        _msg = ex.Message
                    End If
                    ' The id is followed by a colon here rather than " >> ", unlike the log lines
                    ' of the EF-based passes.
                    LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdSucursalCaja: " & SucursalCajaSyncModel.IdSucursalCaja & " >> " & _msg)
                End Try
            Next
        End If

        ' Branch settings use the same raw SQL pattern as registers. They are keyed on
        ' IdSucursalConfiguracion and show their own progress label.
        If _AllSucursalSyncModel.AllSucursalConfiguracion.Count > 0 Then
            ' This snapshot only decides INSERT versus UPDATE and is never refreshed during the
            ' loop.
            Dim ListaSucursalConfiguracionDB = (From c In _AlraTecPoSDbContext.SucursalConfiguracion Select c).ToList
            Dim SucursalConfiguracionContador As Integer = 0
            Dim SucursalConfiguracionTotal As Integer = _AllSucursalSyncModel.AllSucursalConfiguracion.Count
            For Each SucursalConfiguracionSyncModel In _AllSucursalSyncModel.AllSucursalConfiguracion
                SucursalConfiguracionContador += 1
                ' For example, 1 of 300 gives about 0.33, shown as "00". The guard above keeps the
                ' total above zero.
                Dim SucursalConfiguracionProgress As Double = (SucursalConfiguracionContador / SucursalConfiguracionTotal) * 100
                lblTimer.Text = FormatNumber(SucursalConfiguracionContador, 0, False, False, True) & " de " & FormatNumber(SucursalConfiguracionTotal, 0, False, False, True) & " configuración sucursal (" & String.Format("{0:00}", SucursalConfiguracionProgress) & "%)"
                ' The label repaints for each setting because the loop runs on the UI thread.
                Application.DoEvents()
                Try
                    ' A match updates the existing setting. A miss inserts it with the server's
                    ' IdSucursalConfiguracion.
                    Dim SucursalConfiguracionDB = (From a In ListaSucursalConfiguracionDB Where a.IdSucursalConfiguracion = SucursalConfiguracionSyncModel.IdSucursalConfiguracion Select a).SingleOrDefault
                    If SucursalConfiguracionDB Is Nothing Then

                        ' Each setting gets its own transaction, so the three commands below
                        ' succeed or roll back together for this record only.
                        Using dbContextTransaction = _AlraTecPoSDbContext.Database.BeginTransaction()

                            ' Each setting row carries both IdTipoConfiguracion and IdSucursal,
                            ' written in the two earlier passes.
                            Dim sqlCommand1 = "INSERT INTO [SucursalConfiguracion]
                                                   ([IdSucursalConfiguracion]
                                                    ,[IdConfiguracion]
                                                    ,[IdTipoConfiguracion]
                                                    ,[IdSucursal]
                                                    ,[Nombre]
                                                    ,[Valor])
                                             VALUES
                                                   (@IdSucursalConfiguracion
                                                    ,@IdConfiguracion
                                                    ,@IdTipoConfiguracion
                                                    ,@IdSucursal
                                                    ,@Nombre
                                                    ,@Valor)"
                            ' Names match the placeholders in the INSERT text, and each value goes
                            ' through DBNullIfNothing.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdSucursalConfiguracion", DBNullIfNothing(SucursalConfiguracionSyncModel.IdSucursalConfiguracion)))
                            parameters.Add(New SqlParameter("@IdConfiguracion", DBNullIfNothing(SucursalConfiguracionSyncModel.IdConfiguracion)))
                            parameters.Add(New SqlParameter("@IdTipoConfiguracion", DBNullIfNothing(SucursalConfiguracionSyncModel.IdTipoConfiguracion)))
                            parameters.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(SucursalConfiguracionSyncModel.IdSucursal)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(SucursalConfiguracionSyncModel.Nombre)))
                            parameters.Add(New SqlParameter("@Valor", DBNullIfNothing(SucursalConfiguracionSyncModel.Valor)))

                            ' IDENTITY_INSERT is switched for this table alone. The register pass
                            ' already turned it OFF for SucursalCaja, so only one table has it ON
                            ' at a time.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalConfiguracion] ON")
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand(sqlCommand1, parameters.ToArray)
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalConfiguracion] OFF")

                            ' The commit keeps this setting even if a later one fails.
                            dbContextTransaction.Commit()

                        End Using

                    Else

                        ' The UPDATE path runs in its own transaction, like the insert.
                        Using dbContextTransaction = _AlraTecPoSDbContext.Database.BeginTransaction()

                            ' Nombre and Valor are overwritten along with the links. The row is
                            ' found by its key only, and the key never changes.
                            Dim sqlCommand1 = "UPDATE [SucursalConfiguracion]
                                                 SET [IdConfiguracion] = @IdConfiguracion
                                                    ,[IdTipoConfiguracion] = @IdTipoConfiguracion
                                                    ,[IdSucursal] = @IdSucursal
                                                    ,[Nombre] = @Nombre
                                                    ,[Valor] = @Valor
                                                 WHERE IdSucursalConfiguracion = @IdSucursalConfiguracion"
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdConfiguracion", DBNullIfNothing(SucursalConfiguracionSyncModel.IdConfiguracion)))
                            parameters.Add(New SqlParameter("@IdTipoConfiguracion", DBNullIfNothing(SucursalConfiguracionSyncModel.IdTipoConfiguracion)))
                            parameters.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(SucursalConfiguracionSyncModel.IdSucursal)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(SucursalConfiguracionSyncModel.Nombre)))
                            parameters.Add(New SqlParameter("@Valor", DBNullIfNothing(SucursalConfiguracionSyncModel.Valor)))
                            ' The key parameter goes last and is matched by name to the WHERE
                            ' placeholder.
                            parameters.Add(New SqlParameter("@IdSucursalConfiguracion", DBNullIfNothing(SucursalConfiguracionSyncModel.IdSucursalConfiguracion)))

                            ' The key is read only in the WHERE clause. No identity column is
                            ' written by this UPDATE.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalConfiguracion] ON")
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand(sqlCommand1, parameters.ToArray)
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalConfiguracion] OFF")

                            ' Committing here makes the update permanent before the next setting
                            ' is read.
                            dbContextTransaction.Commit()

                        End Using

                    End If

                Catch ex As Exception
                    ' Marks the run as failed. The raw SQL left no tracked changes to discard, so
                    ' the loop simply goes on.
                    TieneError = True
                    Dim _msg As String = ""
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        _msg = ex.InnerException.InnerException.Message
                    Else
                        _msg = ex.Message
                    End If
                    ' The log line names the setting id with a colon separator, as in the register
                    ' pass.
                    LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdSucursalConfiguracion: " & SucursalConfiguracionSyncModel.IdSucursalConfiguracion & " >> " & _msg)
                End Try
            Next
        End If

        ' Products are replaced per branch, not merged. Every local row of each branch present in
        ' the payload is deleted first. A branch that sends no products keeps its existing rows.
        If _AllSucursalSyncModel.AllSucursalProducto.Count > 0 Then
            ' For example, 340 product rows spread over three branches give a list of three ids.
            ' Only those three branches have their products replaced.
            Dim ListaSucursalesAGuardar As List(Of String) = (_AllSucursalSyncModel.AllSucursalProducto.Select(Function(a) a.IdSucursal)).Distinct.ToList
            ' Contains becomes a SQL IN list of the distinct branch ids.
            Dim ListaSucursalProducto2DB = (From c In _AlraTecPoSDbContext.SucursalProducto Where ListaSucursalesAGuardar.Contains(c.IdSucursal) Select c).ToList
            ' RemoveRange marks each loaded row as deleted in the context, and EF6 can only delete
            ' entities it tracks, which is why they were loaded first. This delete and its save
            ' sit outside any Try. A failure here leaves the method with the exception, before any
            ' product insert and before the sync date check.
            _AlraTecPoSDbContext.SucursalProducto.RemoveRange(ListaSucursalProducto2DB)
            ' The delete is saved on its own, before any insert and outside the per-record
            ' transactions. A record whose insert then fails stays missing locally.
            _AlraTecPoSDbContext.SaveChanges()
            ' This reload happens after the delete, so for branches in the payload every incoming
            ' row takes the INSERT path. UPDATE is reached only when an IdSucursalProducto is
            ' already stored under some other branch.
            Dim ListaSucursalProductoDB = (From c In _AlraTecPoSDbContext.SucursalProducto Select c).ToList
            ' The counter and total drive the progress label only, as in the earlier raw SQL
            ' passes.
            Dim SucursalProductoContador As Integer = 0
            Dim SucursalProductoTotal As Integer = _AllSucursalSyncModel.AllSucursalProducto.Count
            ' Records are processed in payload order. Each one runs in its own transaction, as in
            ' the register pass.
            For Each SucursalProductoSyncModel In _AllSucursalSyncModel.AllSucursalProducto
                SucursalProductoContador += 1
                ' With 340 products, the first gives about 0.29, shown as "00", and the 340th
                ' gives "100".
                Dim SucursalProductoProgress As Double = (SucursalProductoContador / SucursalProductoTotal) * 100
                lblTimer.Text = FormatNumber(SucursalProductoContador, 0, False, False, True) & " de " & FormatNumber(SucursalProductoTotal, 0, False, False, True) & " productos para sucursales (" & String.Format("{0:00}", SucursalProductoProgress) & "%)"
                ' DoEvents lets the label repaint between product records on this long loop.
                Application.DoEvents()
                Try
                    Dim SucursalProductoDB = (From a In ListaSucursalProductoDB Where a.IdSucursalProducto = SucursalProductoSyncModel.IdSucursalProducto Select a).SingleOrDefault
                    If SucursalProductoDB Is Nothing Then

                        ' The transaction holds this product's identity switch and insert on one
                        ' connection and rolls back only this product if the insert fails.
                        Using dbContextTransaction = _AlraTecPoSDbContext.Database.BeginTransaction()

                            ' Maximo, Medio and Minimo are written as received. No check is made
                            ' here that they are in order.
                            Dim sqlCommand1 = "INSERT INTO [SucursalProducto]
                                                   ([IdSucursalProducto]
                                                    ,[Fecha]
                                                    ,[IdProducto]
                                                    ,[CodigoProducto]
                                                    ,[IdSucursal]
                                                    ,[IdStatus]
                                                    ,[Maximo]
                                                    ,[Medio]
                                                    ,[Minimo]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion]
                                                    ,[FechaEdicion]
                                                    ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdSucursalProducto
                                                    ,@Fecha
                                                    ,@IdProducto
                                                    ,@CodigoProducto
                                                    ,@IdSucursal
                                                    ,@IdStatus
                                                    ,@Maximo
                                                    ,@Medio
                                                    ,@Minimo
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion
                                                    ,@FechaEdicion
                                                    ,@UsuarioEdicion)"
                            Dim parameters As New List(Of SqlParameter)
                            ' IdSucursalProducto keeps the server's id, as registers and settings
                            ' do.
                            parameters.Add(New SqlParameter("@IdSucursalProducto", DBNullIfNothing(SucursalProductoSyncModel.IdSucursalProducto)))
                            parameters.Add(New SqlParameter("@Fecha", DBNullIfNothing(SucursalProductoSyncModel.Fecha)))
                            parameters.Add(New SqlParameter("@IdProducto", DBNullIfNothing(SucursalProductoSyncModel.IdProducto)))
                            parameters.Add(New SqlParameter("@CodigoProducto", DBNullIfNothing(SucursalProductoSyncModel.CodigoProducto)))
                            ' IdSucursal ties the row to a branch. Its earlier rows for that
                            ' branch were deleted just before this loop.
                            parameters.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(SucursalProductoSyncModel.IdSucursal)))
                            parameters.Add(New SqlParameter("@IdStatus", DBNullIfNothing(SucursalProductoSyncModel.IdStatus)))
                            parameters.Add(New SqlParameter("@Maximo", DBNullIfNothing(SucursalProductoSyncModel.Maximo)))
                            parameters.Add(New SqlParameter("@Medio", DBNullIfNothing(SucursalProductoSyncModel.Medio)))
                            parameters.Add(New SqlParameter("@Minimo", DBNullIfNothing(SucursalProductoSyncModel.Minimo)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(SucursalProductoSyncModel.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(SucursalProductoSyncModel.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(SucursalProductoSyncModel.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(SucursalProductoSyncModel.UsuarioEdicion)))

                            ' IDENTITY_INSERT is ON only for SucursalProducto here. The settings
                            ' pass already switched its own table OFF.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalProducto] ON")
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand(sqlCommand1, parameters.ToArray)
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalProducto] OFF")

                            ' The commit keeps this product even if a later product fails.
                            dbContextTransaction.Commit()

                        End Using

                    Else

                        ' The update path also runs in its own transaction.
                        Using dbContextTransaction = _AlraTecPoSDbContext.Database.BeginTransaction()

                            ' IdSucursal is among the overwritten columns, so this UPDATE can move
                            ' a stored row to the branch named in the payload.
                            Dim sqlCommand1 = "UPDATE [SucursalProducto]
                                                 SET [Fecha] = @Fecha
                                                    ,[IdProducto] = @IdProducto
                                                    ,[CodigoProducto] = @CodigoProducto
                                                    ,[IdSucursal] = @IdSucursal
                                                    ,[IdStatus] = @IdStatus
                                                    ,[Maximo] = @Maximo
                                                    ,[Medio] = @Medio
                                                    ,[Minimo] = @Minimo
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdSucursalProducto = @IdSucursalProducto"
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@Fecha", DBNullIfNothing(SucursalProductoSyncModel.Fecha)))
                            parameters.Add(New SqlParameter("@IdProducto", DBNullIfNothing(SucursalProductoSyncModel.IdProducto)))
                            parameters.Add(New SqlParameter("@CodigoProducto", DBNullIfNothing(SucursalProductoSyncModel.CodigoProducto)))
                            parameters.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(SucursalProductoSyncModel.IdSucursal)))
                            parameters.Add(New SqlParameter("@IdStatus", DBNullIfNothing(SucursalProductoSyncModel.IdStatus)))
                            parameters.Add(New SqlParameter("@Maximo", DBNullIfNothing(SucursalProductoSyncModel.Maximo)))
                            parameters.Add(New SqlParameter("@Medio", DBNullIfNothing(SucursalProductoSyncModel.Medio)))
                            parameters.Add(New SqlParameter("@Minimo", DBNullIfNothing(SucursalProductoSyncModel.Minimo)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(SucursalProductoSyncModel.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(SucursalProductoSyncModel.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(SucursalProductoSyncModel.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(SucursalProductoSyncModel.UsuarioEdicion)))
                            ' The key parameter goes last and is matched by name to the WHERE
                            ' placeholder.
                            parameters.Add(New SqlParameter("@IdSucursalProducto", DBNullIfNothing(SucursalProductoSyncModel.IdSucursalProducto)))

                            ' The UPDATE writes no identity column. IdSucursalProducto is used
                            ' only to find the row.
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalProducto] ON")
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand(sqlCommand1, parameters.ToArray)
                            _AlraTecPoSDbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [SucursalProducto] OFF")

                            ' Committing here keeps this product's update even if a later product
                            ' fails.
                            dbContextTransaction.Commit()

                        End Using
                    End If
                Catch ex As Exception
                    ' Marks the run as failed. As in the other raw SQL passes, there are no
                    ' tracked changes to discard.
                    TieneError = True
                    Dim _msg As String = ""
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        _msg = ex.InnerException.InnerException.Message
                    Else
                        _msg = ex.Message
                    End If
                    ' The failed product is already gone locally if its branch was in the payload,
                    ' because the delete above was saved before this insert ran.
                    LlenarTxtMsg("Get >> Sucursales >> ERROR >> IdSucursalProducto: " & SucursalProductoSyncModel.IdSucursalProducto & " >> " & _msg)
                End Try
            Next
        End If

        ' The date advances only when no single record failed, so a failed one is requested again.
        If Not TieneError Then SyncItemSaveUpdate("Sucursales")
        ' The string is built before End Using disposes the context. Its counts come from the
        ' received lists, so they are the same whether or not any record failed.
        Return _AllSucursalSyncModel.AllSucursal.Count & ":" & _AllSucursalSyncModel.AllSucursalProducto.Count & ":" & _AllSucursalSyncModel.AllSucursalCaja.Count
        End Using

    End Function

End Class
