' Downloads the active branch's order data from the web API and merges it into the local database,
' so the local copy follows the server. GetPedidos asks for everything changed since two days
' before the last recorded "Pedidos" sync. It then walks the response in a fixed order: files,
' order types, trucks, drivers, route configurations, orders, order lines and tags, so rows that
' are referenced are written before the rows that name them. Some sections save through the Entity
' Framework change tracker; others run parameterized SQL with IDENTITY_INSERT on, which keeps the
' server's ids. A failing row is logged and skipped, and DescartarCambiosPendientes clears
' whatever a failed SaveChanges left tracked.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.ServiceProcess
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Data.Entity.Infrastructure
Imports Telerik.WinControls
Imports SKIA.FuncionesComunes

Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models

Imports Flurl
Imports Flurl.Http
Imports System.Net.Http

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "Pedidos"


    ''' <summary>
    ''' Runs one full download-and-merge pass and returns the number of orders, order lines and tags
    ''' received, joined by colons. The single Await is the HTTP call. All database work after it
    ''' runs synchronously with no further awaits, which is why progress is shown through lblTimer
    ''' plus Application.DoEvents. Exceptions from the HTTP call, or from reading the response
    ''' lists, are not caught here and reach the caller. Exceptions inside each row's Try are logged
    ''' and the pass continues with the next row.
    ''' </summary>
    Private Async Function GetPedidos() As Task(Of String)
        ' This one context serves the first six sections. It is replaced before the order-line and
        ' tag sections and every 50 rows inside them, so code added between those points must use
        ' the current ContextLocal rather than a saved reference to an earlier one. It is disposed
        ' at the end of a normal run.
        Dim ContextLocal As New AlraTecPoSEntities

        ' The label is the only progress display. It is set to this text at the start and again
        ' just before the sync record is written, with row counters shown in between.
        Me.lblTimer.Text = "Sincronizando...."
        ' DoEvents processes pending window messages, so the new label text is painted before the
        ' blocking database query below runs.
        Application.DoEvents()

        ' Reads the last update time stored for the "Pedidos" sync key. DefaultIfEmpty makes Max
        ' yield Nothing when no row exists, and the check that follows handles that case on a
        ' first run. If several rows share the key, the latest time wins.
        Dim SyncLast = ContextLocal.Sync.Where(Function(a) a.IdSync = "Pedidos").Select(Function(a) a.FechaUpdate).DefaultIfEmpty().Max()

        ' With no sync recorded, a fixed early date stands in, so the first run asks the server
        ' for changes from far back.
        If Not (SyncLast).HasValue Then SyncLast = New Date(1900, 1, 1)
        ' Drops the time of day and steps back two whole days, so each request overlaps the
        ' previous one. For example, a last sync at 10:42 on day D becomes 00:00 on day D minus 2,
        ' and the previous run's last hours are fetched again. Fetching a row twice is harmless
        ' here, because every section below matches rows by id and takes the update path for rows
        ' it already has.
        Dim SyncLastParam = New Date(Convert.ToDateTime(SyncLast).Year, Convert.ToDateTime(SyncLast).Month, Convert.ToDateTime(SyncLast).Day).AddDays(-2)

        '#### Enviar al API ####
        Dim ParamSyncLastParam As String = GlobalFunctions.DateTimeToWebAPI(SyncLastParam)
        ' The value from GetSucursalActiva becomes a path segment of the request, which scopes the
        ' download to that branch.
        Dim paramIdSucursal = GetSucursalActiva()

        ' The path takes the form base/sync/getAllPedidos/v1/{branch}/{since}. The token is added
        ' as one more segment, but only in the request itself.
        Dim ServerURL As String = _webAPIUrl + "/sync/getAllPedidos/v1/" + paramIdSucursal + "/" + ParamSyncLastParam
        ' The logged line stops before the token segment, so the token does not appear in the
        ' message log.
        LlenarTxtMsg("Get >> Pedidos >> " + ServerURL)

        ' Flurl's WithTimeout takes seconds, so the request may run for up to 1800 s (30 minutes)
        ' on a large download. GetJsonAsync deserializes the body into AllPedidosSyncModel. A
        ' timeout, a non-success status or an unreadable body throws. Since there is no Try here,
        ' the method then ends before touching the database or the sync record. After the Await
        ' the code resumes on the captured context, which is what lets it keep setting
        ' lblTimer.Text.
        Dim ModelResult = Await (ServerURL + "/" + _token).WithTimeout(1800).GetJsonAsync(Of AllPedidosSyncModel)

        ' Each section tests its list with Count, so an empty list skips the whole section. A list
        ' that came back as Nothing would throw here and end the method before the sync record is
        ' written.
        If ModelResult.AllArchivos.Count > 0 Then

            ' Loads every local Archivo row into memory once, so each incoming file is matched by
            ' a list search instead of a database query. The list is not updated by the inserts
            ' below. If the download held the same IdArchivo twice, both copies would take the
            ' insert branch.
            Dim ListArchivos As List(Of Archivo) = (From c In ContextLocal.Archivo
                                                    Select c).ToList()
            ' Cont counts rows attempted, including rows that fail, and TotalFilas is fixed at the
            ' list size, so the progress text always ends at the full count.
            Dim Cont As Integer = 0
            Dim TotalFilas As Integer = ModelResult.AllArchivos.Count
            ' The files loop only writes through raw SQL. It never changes the tracked entities in
            ' ListArchivos, so nothing from this section is pending for later SaveChanges calls.
            For Each ServItem In ModelResult.AllArchivos


                Cont += 1
                ' In Visual Basic, dividing one Integer by another with / yields a Double, so 1 of
                ' 3 gives 33.33 and not 0.
                Dim Porc As Double = (Cont / TotalFilas) * 100

                ' FormatNumber with zero decimals and digit grouping turns 1200 into "1,200" under
                ' a comma-grouping culture. "{0:00}" pads to at least two digits, so 1 of 1200
                ' shows "(00%)", 1 of 3 shows "(33%)" and the last row shows "(100%)".
                Me.lblTimer.Text = FormatNumber(Cont, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(TotalFilas, 0, TriState.False, TriState.False, TriState.True) + " archivos de pedidos (" + String.Format("{0:00}", Porc) + "%)"
                ' Without this call the label would only show its final value, since the loop
                ' never yields the thread between rows.
                Application.DoEvents()


                ' Each file gets its own Try, so one bad row is logged with its IdArchivo and the
                ' loop moves on to the next.
                Try

                    ' SingleOrDefault returns Nothing for a new file. It throws if the local list
                    ' holds more than one row with this id, and that exception lands in the Catch
                    ' below, skipping the row. Only whether a match exists is used, not its
                    ' values.
                    Dim DatoLocal = ListArchivos.Where(Function(a) a.IdArchivo = ServItem.IdArchivo).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        ' The explicit transaction keeps all three commands on one open
                        ' connection. Otherwise Entity Framework's ExecuteSqlCommand opens and
                        ' closes the connection for each call, while SET IDENTITY_INSERT lasts
                        ' only for the session that issued it. If any command throws, Commit is
                        ' never reached, and disposing the transaction at End Using rolls it back.
                        Using transaction = ContextLocal.Database.BeginTransaction()
                            '#### INSERTAR ####
                            Dim sql As String = "INSERT INTO [Archivo]
                                                   ([IdArchivo]
                                                   ,[Fecha]
                                                   ,[NombreArchivo]
                                                   ,[NombreArchivoOriginal]
                                                   ,[Accion]
                                                   ,[FechaCreacion]
                                                   ,[UsuarioCreacion]
                                                   ,[FechaEdicion]
                                                   ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdArchivo
                                                   ,@Fecha
                                                   ,@NombreArchivo
                                                   ,@NombreArchivoOriginal
                                                   ,@Accion
                                                   ,@FechaCreacion
                                                   ,@UsuarioCreacion
                                                   ,@FechaEdicion
                                                   ,@UsuarioEdicion)"

                            ' ExecuteSqlCommand binds these parameters by name, so their order in
                            ' the array does not matter. A missing or misspelled name makes the
                            ' statement fail and sends this file to the Catch.
                            Dim Params() = {New SqlParameter("@IdArchivo", DBNullIfNothing(ServItem.IdArchivo)),
                                            New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                            New SqlParameter("@NombreArchivo", DBNullIfNothing(ServItem.NombreArchivo)),
                                            New SqlParameter("@NombreArchivoOriginal", DBNullIfNothing(ServItem.NombreArchivoOriginal)),
                                            New SqlParameter("@Accion", DBNullIfNothing(ServItem.Accion)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                            New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion))}

                            ' SQL Server allows IDENTITY_INSERT on for only one table per session
                            ' at a time. Switching it on here and off right after the statement
                            ' leaves the later sections free to switch it on for Chofer, Pedido,
                            ' PedidoProducto and Tag. While it is on, the explicit IdArchivo from
                            ' the server is stored instead of a locally generated identity value.
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] ON")
                            ' If this statement fails, the OFF below is skipped. The exception
                            ' leaves the Using block, which rolls the transaction back, and the
                            ' Catch logs it with the file's id.
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] OFF")
                            ' Commit ends the transaction. Only from this point is the new row
                            ' visible to other connections reading committed data.
                            transaction.Commit()
                        End Using

                    Else

                        ' An existing file follows the same transaction pattern. Every column but
                        ' the key is overwritten with the server's values, so local edits to a
                        ' file row are replaced on each sync that includes it.
                        Using transaction = ContextLocal.Database.BeginTransaction()

                            '#### ACTUALIZAR ####
                            Dim sql As String = "UPDATE [Archivo]
                                                 SET [Fecha] = @Fecha
                                                    ,[NombreArchivo] = @NombreArchivo
                                                    ,[NombreArchivoOriginal] = @NombreArchivoOriginal
                                                    ,[Accion] = @Accion
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdArchivo = @IdArchivo"

                            ' @IdArchivo comes last here, after the SET values. It is used only in
                            ' the WHERE clause, to pick the row being overwritten.
                            Dim Params() = {New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                            New SqlParameter("@NombreArchivo", DBNullIfNothing(ServItem.NombreArchivo)),
                                            New SqlParameter("@NombreArchivoOriginal", DBNullIfNothing(ServItem.NombreArchivoOriginal)),
                                            New SqlParameter("@Accion", DBNullIfNothing(ServItem.Accion)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                            New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion)),
                                            New SqlParameter("@IdArchivo", DBNullIfNothing(ServItem.IdArchivo))}


                            ' The ON and OFF pair also surrounds the update, so the
                            ' IDENTITY_INSERT setting ends up off on this session whichever branch
                            ' ran.
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] ON")
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] OFF")
                            transaction.Commit()
                        End Using

                    End If

                Catch ex As Exception

                    ' Errors raised through SaveChanges come wrapped in layers, and the second
                    ' inner level, when present, is logged because it carries the database
                    ' message. A SqlException thrown directly by ExecuteSqlCommand typically has
                    ' no such nesting, so it falls to the Else and its own message is logged.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        ' The log line names the section and the IdArchivo, so a failing file can
                        ' be found in the message log.
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdArchivo: " & ServItem.IdArchivo & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdArchivo: " & ServItem.IdArchivo & " >> " & ex.Message)
                    End If

                End Try
            Next
        End If

        '#### AllTipoPedido ####
        If ModelResult.AllTipoPedido.Count > 0 Then

            ' As with files, the local order types are loaded once. Because they come through
            ' ContextLocal they are tracked, so setting their properties below is enough for
            ' SaveChanges to write an UPDATE.
            Dim ListTipoPedido As List(Of TipoPedido) = (From c In ContextLocal.TipoPedido
                                                         Select c).ToList()

            ' Order types carry no progress text; the label keeps the last files counter until the
            ' orders section starts.
            For Each ServItem In ModelResult.AllTipoPedido

                ' The Try covers both the property changes and the save, so a failure in either is
                ' logged under this IdTipoPedido.
                Try

                    ' A match here is a tracked entity from the list; no match means a new
                    ' TipoPedido is created. New entities are not added to ListTipoPedido, so a
                    ' repeated IdTipoPedido in the same download would be added again rather than
                    ' updated.
                    Dim DatoLocal = ListTipoPedido.Where(Function(a) a.IdTipoPedido = ServItem.IdTipoPedido).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        ' The id is taken from the server rather than generated, so the local and
                        ' server rows share the same key.
                        DatoLocal = New TipoPedido()
                        DatoLocal.IdTipoPedido = ServItem.IdTipoPedido

                        ' Add only marks the entity as Added. It reaches the database at the
                        ' SaveChanges call below.
                        ContextLocal.TipoPedido.Add(DatoLocal)

                    End If

                    '#### ACTUALIZAR ####
                    With DatoLocal

                        ' Only Nombre and Orden are copied for order types, so any other column of
                        ' an existing row keeps its local value.
                        .Nombre = ServItem.Nombre
                        .Orden = ServItem.Orden

                    End With
                    ' The save runs per record so a failure can be tied to this IdTipoPedido.
                    ' SaveChanges writes every pending change in ContextLocal. An entity whose
                    ' save failed is discarded in the Catch, so later saves do not send it again.
                    ContextLocal.SaveChanges()

                Catch ex As Exception

                    ' A failed SaveChanges throws an exception whose inner exception in turn holds
                    ' the database error, which is why the second level is checked first.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdTipoPedido: " + ServItem.IdTipoPedido + " >> " + ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdTipoPedido: " + ServItem.IdTipoPedido + " >> " + ex.Message)
                    End If
                    ' Discarding also reverts Modified entities held in ListTipoPedido to their
                    ' loaded values, so the in-memory list matches the database again for any
                    ' later row with the same id.
                    DescartarCambiosPendientes(ContextLocal)

                End Try

            Next
        End If

        '#### AllCamiones ####
        If ModelResult.AllCamiones.Count > 0 Then

            ' Trucks follow the same tracked-entity pattern as order types. Unlike order types,
            ' they also take the creation and edit audit fields from the server.
            Dim ListCamion As List(Of Camion) = (From c In ContextLocal.Camion
                                                 Select c).ToList()

            ' The loop mirrors the order-type loop: look up, create if missing, copy fields, save
            ' once per row, discard on failure.
            For Each ServItem In ModelResult.AllCamiones

                Try

                    ' If ListCamion holds two rows with this IdCamion, SingleOrDefault throws
                    ' here, and the Catch logs the error under this id.
                    Dim DatoLocal = ListCamion.Where(Function(a) a.IdCamion = ServItem.IdCamion).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        DatoLocal = New Camion()
                        ' The server's IdCamion becomes the local key, so later orders that name
                        ' this truck find it under the same id.
                        DatoLocal.IdCamion = ServItem.IdCamion

                        ContextLocal.Camion.Add(DatoLocal)

                    End If

                    '#### ACTUALIZAR ####
                    With DatoLocal

                        ' Every listed field, including the creation audit pair, is overwritten on
                        ' existing trucks, so the local row mirrors the server's values for these
                        ' columns.
                        .Nombre = ServItem.Nombre
                        .Orden = ServItem.Orden

                        '#### AUDITORIA ####
                        .UsuarioCreacion = ServItem.UsuarioCreacion
                        .FechaCreacion = ServItem.FechaCreacion
                        .FechaEdicion = ServItem.FechaEdicion
                        .UsuarioEdicion = ServItem.UsuarioEdicion

                    End With
                    ' As with order types, a failed save is discarded from ContextLocal in the
                    ' Catch.
                    ContextLocal.SaveChanges()

                Catch ex As Exception

                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdCamion: " + ServItem.IdCamion + " >> " + ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdCamion: " + ServItem.IdCamion + " >> " + ex.Message)
                    End If
                    ' Reverts what the failed save left in the context. Without this, the rejected
                    ' entity would also be sent again by the SaveChanges of the next sections.
                    DescartarCambiosPendientes(ContextLocal)

                End Try

            Next
        End If

        '#### AllChoferes ####
        If ModelResult.AllChoferes.Count > 0 Then

            ' Drivers are loaded into a list only to choose between insert and update. The writes
            ' themselves bypass the change tracker through raw SQL, so these entities stay
            ' Unchanged.
            Dim ListChofer As List(Of Chofer) = (From c In ContextLocal.Chofer
                                                 Select c).ToList()

            ' Drivers switch back to the raw SQL pattern used for files, with the same transaction
            ' and IDENTITY_INSERT handling.
            For Each ServItem In ModelResult.AllChoferes

                Try

                    ' The list is not refreshed by the inserts in this loop, so two copies of one
                    ' IdChofer in the download would both take the insert branch.
                    Dim DatoLocal = ListChofer.Where(Function(a) a.IdChofer = ServItem.IdChofer).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        '#### INSERTAR ####
                        Using transaction = ContextLocal.Database.BeginTransaction()

                            ' The insert names IdChofer explicitly, which works only while
                            ' IDENTITY_INSERT is on for Chofer.
                            Dim sql As String = "INSERT INTO [dbo].[Chofer]
                                                       ([IdChofer]
                                                       ,[Nombre]
                                                       ,[IdStatus]
                                                       ,[FechaCreacion]
                                                       ,[UsuarioCreacion]
                                                       ,[FechaEdicion]
                                                       ,[UsuarioEdicion])
                                                 VALUES
                                                       (@IdChofer
                                                       ,@Nombre
                                                       ,@IdStatus
                                                       ,@FechaCreacion
                                                       ,@UsuarioCreacion
                                                       ,@FechaEdicion
                                                       ,@UsuarioEdicion)"

                            Dim Params() = {New SqlParameter("@IdChofer", DBNullIfNothing(ServItem.IdChofer)),
                                            New SqlParameter("@Nombre", DBNullIfNothing(ServItem.Nombre)),
                                            New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                            New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion))}

                            ' As with files, the transaction keeps ON, INSERT and OFF on one
                            ' session. OFF must run before another table can have IDENTITY_INSERT
                            ' switched on.
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Chofer] ON")
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Chofer] OFF")
                            transaction.Commit()
                        End Using

                    Else

                        '#### ACTUALIZAR ####
                        Using transaction = ContextLocal.Database.BeginTransaction()

                            ' Creation audit columns are overwritten on update as well, so an
                            ' existing driver takes the server's creation date and user along with
                            ' its edit values.
                            Dim sql As String = "UPDATE [Chofer]
                                                 SET [Nombre] = @Nombre
                                                    ,[IdStatus] = @IdStatus
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdChofer = @IdChofer"

                            ' @IdChofer is bound last and used only in the WHERE clause to select
                            ' the row.
                            Dim Params() = {New SqlParameter("@Nombre", DBNullIfNothing(ServItem.Nombre)),
                                            New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                            New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion)),
                                            New SqlParameter("@IdChofer", DBNullIfNothing(ServItem.IdChofer))}

                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Chofer] ON")
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Chofer] OFF")
                            transaction.Commit()
                        End Using

                    End If

                Catch ex As Exception

                    ' No DescartarCambiosPendientes call is made here, because raw SQL leaves
                    ' nothing in the change tracker to discard.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdChofer: " & ServItem.IdChofer & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdChofer: " & ServItem.IdChofer & " >> " & ex.Message)
                    End If

                End Try

            Next
        End If

        '#### AllRutaConfiguracion ####
        If ModelResult.AllRutaConfiguracion.Count > 0 Then

            ' Route configurations go back to the tracked-entity pattern, copying several data
            ' fields and the audit fields from the server.
            Dim ListRutaConfiguracion As List(Of RutaConfiguracion) = (From c In ContextLocal.RutaConfiguracion
                                                                       Select c).ToList()

            For Each ServItem In ModelResult.AllRutaConfiguracion

                Try

                    ' Same lookup rule as the other tracked sections: duplicates in the local list
                    ' throw and are logged, and new entities are not added to the list.
                    Dim DatoLocal = ListRutaConfiguracion.Where(Function(a) a.IdRutaConfiguracion = ServItem.IdRutaConfiguracion).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        DatoLocal = New RutaConfiguracion()
                        DatoLocal.IdRutaConfiguracion = ServItem.IdRutaConfiguracion

                        ' Staged as Added, and written by the SaveChanges below together with the
                        ' property values set next.
                        ContextLocal.RutaConfiguracion.Add(DatoLocal)

                    End If

                    '#### ACTUALIZAR ####
                    With DatoLocal

                        ' The ids copied here are taken as sent. Whether the rows they name exist
                        ' is left to the database at SaveChanges, and any error it raises is
                        ' logged under this IdRutaConfiguracion.
                        .Nombre = ServItem.Nombre
                        .IdTipoRuta = ServItem.IdTipoRuta
                        .IdTipoFrecuencia = ServItem.IdTipoFrecuencia
                        .IdAlmacen = ServItem.IdAlmacen
                        .Orden = ServItem.Orden

                        '#### AUDITORIA ####
                        .UsuarioCreacion = ServItem.UsuarioCreacion
                        .FechaCreacion = ServItem.FechaCreacion
                        .FechaEdicion = ServItem.FechaEdicion
                        .UsuarioEdicion = ServItem.UsuarioEdicion

                    End With
                    ' A failed save here is also discarded from this context in the Catch.
                    ContextLocal.SaveChanges()

                Catch ex As Exception

                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdRutaConfiguracion: " + ServItem.IdRutaConfiguracion + " >> " + ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdRutaConfiguracion: " + ServItem.IdRutaConfiguracion + " >> " + ex.Message)
                    End If
                    ' Clears the failed route configuration from the context, so the orders
                    ' section starts with no pending tracked changes.
                    DescartarCambiosPendientes(ContextLocal)

                End Try

            Next
        End If

        '#### AllPedidos ####
        If ModelResult.AllPedidos.Count > 0 Then

            ' Orders get their own counter, so the label restarts at 1 for this section.
            Dim Cont As Integer = 0
            Dim TotalFilas As Integer = ModelResult.AllPedidos.Count
            ' Orders come after every table they name (file, order type, truck, driver, route
            ' configuration), so those rows already exist locally when an order is written.
            For Each ServItem In ModelResult.AllPedidos

                Cont += 1
                Dim Porc As Double = (Cont / TotalFilas) * 100

                Me.lblTimer.Text = FormatNumber(Cont, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(TotalFilas, 0, TriState.False, TriState.False, TriState.True) + " pedidos (" + String.Format("{0:00}", Porc) + "%)"
                Application.DoEvents()

                ' Each order has its own Try. The two child deletes inside it have their own
                ' nested Try blocks, so a failed delete does not stop the update.
                Try


                    ' Unlike the earlier sections, each order is looked up with a database query.
                    ' Orders inserted earlier in this loop are therefore seen, and a repeated
                    ' IdPedido in the download takes the update branch the second time. The result
                    ' is a tracked entity, but only its IdStatus is read.
                    Dim DatoLocal = ContextLocal.Pedido.Where(Function(a) a.IdPedido = ServItem.IdPedido).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        '#### INSERTAR ####
                        Using transaction = ContextLocal.Database.BeginTransaction()

                            ' New orders are inserted with every column from the server, including
                            ' the server's IdPedido, which is why IDENTITY_INSERT on Pedido
                            ' surrounds this statement.
                            Dim sql As String = "INSERT INTO [Pedido]
                                                   ([IdPedido]
                                                   ,[Folio]
                                                   ,[IdTipoPedido]
                                                   ,[Fecha]
                                                   ,[IdSucursal]
                                                   ,[IdStatus]
                                                   ,[IdArchivo]
                                                   ,[EnArmado]
                                                   ,[Armado]
                                                   ,[EnTraspaso_Ant_Tunel]
                                                   ,[EnTraspaso_Ant_Aduana]
                                                   ,[Enviado]
                                                   ,[FechaEnvio]
                                                   ,[UsuarioEnvio]
                                                   ,[IdRutaConfiguracion]
                                                   ,[IdCamion]
                                                   ,[IdChofer]
                                                   ,[Orden]
                                                   ,[UsuarioCreacion]
                                                   ,[FechaCreacion]
                                                   ,[FechaEdicion]
                                                   ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdPedido
                                                   ,@Folio
                                                   ,@IdTipoPedido
                                                   ,@Fecha
                                                   ,@IdSucursal
                                                   ,@IdStatus
                                                   ,@IdArchivo
                                                   ,@EnArmado
                                                   ,@Armado
                                                   ,@EnTraspaso_Ant_Tunel
                                                   ,@EnTraspaso_Ant_Aduana
                                                   ,@Enviado
                                                   ,@FechaEnvio
                                                   ,@UsuarioEnvio
                                                   ,@IdRutaConfiguracion
                                                   ,@IdCamion
                                                   ,@IdChofer
                                                   ,@Orden
                                                   ,@UsuarioCreacion
                                                   ,@FechaCreacion
                                                   ,@FechaEdicion
                                                   ,@UsuarioEdicion)"

                            ' The array lists @FechaCreacion before @UsuarioCreacion, while the
                            ' column list has them the other way round. Binding is by name, so
                            ' this order has no effect.
                            Dim Params() = {New SqlParameter("@IdPedido", DBNullIfNothing(ServItem.IdPedido)),
                                            New SqlParameter("@Folio", DBNullIfNothing(ServItem.Folio)),
                                            New SqlParameter("@IdTipoPedido", DBNullIfNothing(ServItem.IdTipoPedido)),
                                            New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                            New SqlParameter("@IdSucursal", DBNullIfNothing(ServItem.IdSucursal)),
                                            New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                            New SqlParameter("@IdArchivo", DBNullIfNothing(ServItem.IdArchivo)),
                                            New SqlParameter("@EnArmado", DBNullIfNothing(ServItem.EnArmado)),
                                            New SqlParameter("@Armado", DBNullIfNothing(ServItem.Armado)),
                                            New SqlParameter("@EnTraspaso_Ant_Tunel", DBNullIfNothing(ServItem.EnTraspaso_Ant_Tunel)),
                                            New SqlParameter("@EnTraspaso_Ant_Aduana", DBNullIfNothing(ServItem.EnTraspaso_Ant_Aduana)),
                                            New SqlParameter("@Enviado", DBNullIfNothing(ServItem.Enviado)),
                                            New SqlParameter("@FechaEnvio", DBNullIfNothing(ServItem.FechaEnvio)),
                                            New SqlParameter("@UsuarioEnvio", DBNullIfNothing(ServItem.UsuarioEnvio)),
                                            New SqlParameter("@IdRutaConfiguracion", DBNullIfNothing(ServItem.IdRutaConfiguracion)),
                                            New SqlParameter("@IdCamion", DBNullIfNothing(ServItem.IdCamion)),
                                            New SqlParameter("@IdChofer", DBNullIfNothing(ServItem.IdChofer)),
                                            New SqlParameter("@Orden", DBNullIfNothing(ServItem.Orden)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                            New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion))}

                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Pedido] ON")
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Pedido] OFF")
                            transaction.Commit()
                        End Using

                    Else

                        ' An existing order whose local IdStatus is "REC" is left entirely
                        ' untouched: no child deletion and no update. The later sections also skip
                        ' updating its lines and tags. Any other status lets the server overwrite
                        ' the order, including a missing one, which Visual Basic compares as an
                        ' empty string.
                        If DatoLocal.IdStatus <> "REC" Then

                            '#### Eliminar Tag de pedidos ####
                            Try
                                ' Before the order is rewritten, its local tags are deleted, so
                                ' only tags present in this download come back through the tag
                                ' section. The delete runs outside the transaction below and takes
                                ' effect on its own, even if the update later fails.
                                ContextLocal.Database.ExecuteSqlCommand("DELETE FROM Tag WHERE IdPedido = @IdPedido", New SqlParameter("@IdPedido", ServItem.IdPedido))
                            Catch ex As Exception
                                ' A failed delete is logged, and the method still goes on to the
                                ' line deletion and the update. The order can then be updated
                                ' while some of its old children remain.
                                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                                    LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedido: " & ServItem.IdPedido & " >> " & ex.InnerException.InnerException.Message)
                                Else
                                    LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedido: " & ServItem.IdPedido & " >> " & ex.Message)
                                End If
                            End Try

                            '#### Eliminar PedidoProducto de pedidos ####
                            Try
                                ' Lines are deleted after tags, since each tag row carries an
                                ' IdPedidoProducto naming one of these lines. Lines present in
                                ' this download are inserted again in the order-line section.
                                ContextLocal.Database.ExecuteSqlCommand("DELETE FROM PedidoProducto WHERE IdPedido = @IdPedido", New SqlParameter("@IdPedido", ServItem.IdPedido))
                            Catch ex As Exception
                                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                                    LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedido: " & ServItem.IdPedido & " >> " & ex.InnerException.InnerException.Message)
                                Else
                                    LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedido: " & ServItem.IdPedido & " >> " & ex.Message)
                                End If
                            End Try

                            ' From here the update follows the same transaction and
                            ' IDENTITY_INSERT pattern as the insert branch.
                            Using transaction = ContextLocal.Database.BeginTransaction()

                                '#### ACTUALIZAR ####
                                Dim sql As String = "UPDATE [Pedido]
                                                 SET [Folio] = @Folio
                                                   ,[IdTipoPedido] = @IdTipoPedido
                                                   ,[Fecha] = @Fecha
                                                   ,[IdSucursal] = @IdSucursal
                                                   ,[IdStatus] = @IdStatus
                                                   ,[IdArchivo] = @IdArchivo
                                                   ,[EnArmado] = @EnArmado
                                                   ,[Armado] = @Armado
                                                   ,[EnTraspaso_Ant_Tunel] = @EnTraspaso_Ant_Tunel
                                                   ,[EnTraspaso_Ant_Aduana] = @EnTraspaso_Ant_Aduana
                                                   ,[Enviado] = @Enviado
                                                   ,[FechaEnvio] = @FechaEnvio
                                                   ,[UsuarioEnvio] = @UsuarioEnvio
                                                   ,[IdRutaConfiguracion] = @IdRutaConfiguracion
                                                   ,[IdCamion] = @IdCamion
                                                   ,[IdChofer] = @IdChofer
                                                   ,[Orden] = @Orden
                                                   ,[UsuarioCreacion] = @UsuarioCreacion
                                                   ,[FechaCreacion] = @FechaCreacion
                                                   ,[FechaEdicion] = @FechaEdicion
                                                   ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdPedido = @IdPedido"

                                ' Every column is overwritten, IdStatus included. If the server
                                ' sends "REC" for this order, the next sync finds it with that
                                ' status and skips it.
                                Dim Params() = {New SqlParameter("@Folio", DBNullIfNothing(ServItem.Folio)),
                                                New SqlParameter("@IdTipoPedido", DBNullIfNothing(ServItem.IdTipoPedido)),
                                                New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                                New SqlParameter("@IdSucursal", DBNullIfNothing(ServItem.IdSucursal)),
                                                New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                                New SqlParameter("@IdArchivo", DBNullIfNothing(ServItem.IdArchivo)),
                                                New SqlParameter("@EnArmado", DBNullIfNothing(ServItem.EnArmado)),
                                                New SqlParameter("@Armado", DBNullIfNothing(ServItem.Armado)),
                                                New SqlParameter("@EnTraspaso_Ant_Tunel", DBNullIfNothing(ServItem.EnTraspaso_Ant_Tunel)),
                                                New SqlParameter("@EnTraspaso_Ant_Aduana", DBNullIfNothing(ServItem.EnTraspaso_Ant_Aduana)),
                                                New SqlParameter("@Enviado", DBNullIfNothing(ServItem.Enviado)),
                                                New SqlParameter("@FechaEnvio", DBNullIfNothing(ServItem.FechaEnvio)),
                                                New SqlParameter("@UsuarioEnvio", DBNullIfNothing(ServItem.UsuarioEnvio)),
                                                New SqlParameter("@IdRutaConfiguracion", DBNullIfNothing(ServItem.IdRutaConfiguracion)),
                                                New SqlParameter("@IdCamion", DBNullIfNothing(ServItem.IdCamion)),
                                                New SqlParameter("@IdChofer", DBNullIfNothing(ServItem.IdChofer)),
                                                New SqlParameter("@Orden", DBNullIfNothing(ServItem.Orden)),
                                                New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                                New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                                New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                                New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion)),
                                                New SqlParameter("@IdPedido", DBNullIfNothing(ServItem.IdPedido))}
                                ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Pedido] ON")
                                ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                                ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Pedido] OFF")
                                transaction.Commit()
                            End Using

                        End If

                    End If

                Catch ex As Exception

                    ' Errors from the lookup query, the insert or the update land here. Failures
                    ' of the two deletes were already logged inside their own Try blocks and do
                    ' not reach this point.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedido: " & ServItem.IdPedido & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedido: " & ServItem.IdPedido & " >> " & ex.Message)
                    End If

                End Try

            Next
        End If

        '#### AllPedidosProducto ####
        If ModelResult.AllPedidosProducto.Count > 0 Then

            Dim Cont As Integer = 0
            Dim TotalFilas As Integer = ModelResult.AllPedidosProducto.Count

            ' ContFilas counts successful rows since the context was last replaced, starting at 1,
            ' so the 50th such row triggers the swap further down.
            Dim ContFilas As Integer = 1
            ' Replacing the context drops every entity tracked by the earlier sections. Order
            ' entities loaded in the orders loop still hold the IdStatus they had before the raw
            ' SQL update. A fresh context reads orders as this run left them in the database,
            ' which the "REC" check below depends on.
            ContextLocal.Dispose()
            ContextLocal = New AlraTecPoSEntities

            ' Order lines come after orders, so each line's parent order has already been inserted
            ' or updated in this run.
            For Each ServItem In ModelResult.AllPedidosProducto

                Cont += 1
                Dim Porc As Double = (Cont / TotalFilas) * 100

                Me.lblTimer.Text = FormatNumber(Cont, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(TotalFilas, 0, TriState.False, TriState.False, TriState.True) + " productos de los pedidos (" + String.Format("{0:00}", Porc) + "%)"
                Application.DoEvents()

                ' Each line is handled in its own Try, so a failure is logged under its
                ' IdPedidoProducto and the loop continues.
                Try

                    ' Each line is queried from the database, so lines inserted earlier in this
                    ' loop and the deletions done in the orders section are both seen. For an
                    ' order that was not "REC", its old lines were deleted there, so its lines in
                    ' this download arrive on the insert branch.
                    Dim DatoLocal = ContextLocal.PedidoProducto.Where(Function(a) a.IdPedidoProducto = ServItem.IdPedidoProducto).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        '#### INSERTAR ####
                        Using transaction = ContextLocal.Database.BeginTransaction()
                            ' Lines are inserted whatever their parent order's status; the "REC"
                            ' check below applies only to lines that already exist locally. The
                            ' edit audit columns are not written by this insert or by the update.
                            Dim sql As String = "INSERT INTO [PedidoProducto]
                                                   ([IdPedidoProducto]
                                                   ,[IdPedido]
                                                   ,[Fecha]
                                                   ,[IdSucursal]
                                                   ,[IdProducto]
                                                   ,[CodigoProducto]
                                                   ,[Cantidad]
                                                   ,[EnArmado]
                                                   ,[Armado]
                                                   ,[CantidadArmado]
                                                   ,[EnTraspaso]
                                                   ,[Enviado]
                                                   ,[CantidadTraspaso]
                                                   ,[IdStatus]
                                                   ,[FechaCreacion]
                                                   ,[UsuarioCreacion]
                                                   ,[Orden]
                                                   ,[OrdenTxt])
                                                 VALUES
                                                   (@IdPedidoProducto
                                                   ,@IdPedido
                                                   ,@Fecha
                                                   ,@IdSucursal
                                                   ,@IdProducto
                                                   ,@CodigoProducto
                                                   ,@Cantidad
                                                   ,@EnArmado
                                                   ,@Armado
                                                   ,@CantidadArmado
                                                   ,@EnTraspaso
                                                   ,@Enviado
                                                   ,@CantidadTraspaso
                                                   ,@IdStatus
                                                   ,@FechaCreacion
                                                   ,@UsuarioCreacion
                                                   ,@Orden
                                                   ,@OrdenTxt)"

                            Dim Params() = {New SqlParameter("@IdPedidoProducto", DBNullIfNothing(ServItem.IdPedidoProducto)),
                                            New SqlParameter("@IdPedido", DBNullIfNothing(ServItem.IdPedido)),
                                            New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                            New SqlParameter("@IdSucursal", DBNullIfNothing(ServItem.IdSucursal)),
                                            New SqlParameter("@IdProducto", DBNullIfNothing(ServItem.IdProducto)),
                                            New SqlParameter("@CodigoProducto", DBNullIfNothing(ServItem.CodigoProducto)),
                                            New SqlParameter("@Cantidad", DBNullIfNothing(ServItem.Cantidad)),
                                            New SqlParameter("@EnArmado", DBNullIfNothing(ServItem.EnArmado)),
                                            New SqlParameter("@Armado", DBNullIfNothing(ServItem.Armado)),
                                            New SqlParameter("@CantidadArmado", DBNullIfNothing(ServItem.CantidadArmado)),
                                            New SqlParameter("@EnTraspaso", DBNullIfNothing(ServItem.EnTraspaso)),
                                            New SqlParameter("@Enviado", DBNullIfNothing(ServItem.Enviado)),
                                            New SqlParameter("@CantidadTraspaso", DBNullIfNothing(ServItem.CantidadTraspaso)),
                                            New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@Orden", DBNullIfNothing(ServItem.Orden)),
                                            New SqlParameter("@OrdenTxt", DBNullIfNothing(ServItem.OrdenTxt))}

                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PedidoProducto] ON")
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PedidoProducto] OFF")
                            transaction.Commit()
                        End Using

                    Else
                        ' For an existing line, the parent order is reached through the Pedido
                        ' navigation property, and its local status decides: a line of a "REC"
                        ' order is kept as it is. If the navigation yields Nothing, the resulting
                        ' exception is caught below and logged with this IdPedidoProducto.
                        If DatoLocal.Pedido.IdStatus <> "REC" Then

                            Using transaction = ContextLocal.Database.BeginTransaction()

                                '#### ACTUALIZAR ####
                                Dim sql As String = "UPDATE [PedidoProducto]
                                                SET [IdPedido] = @IdPedido
                                                    ,[Fecha] = @Fecha
                                                    ,[IdSucursal] = @IdSucursal
                                                    ,[IdProducto] = @IdProducto
                                                    ,[CodigoProducto] = @CodigoProducto
                                                    ,[Cantidad] = @Cantidad
                                                    ,[EnArmado] = @EnArmado
                                                    ,[Armado] = @Armado
                                                    ,[CantidadArmado] = @CantidadArmado
                                                    ,[EnTraspaso] = @EnTraspaso
                                                    ,[Enviado] = @Enviado
                                                    ,[CantidadTraspaso] = @CantidadTraspaso
                                                    ,[IdStatus] = @IdStatus
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[Orden] = @Orden
                                                    ,[OrdenTxt] = @OrdenTxt
                                                 WHERE IdPedidoProducto = @IdPedidoProducto"

                                ' IdPedido is among the overwritten columns, so a line the server
                                ' has moved to another order follows it locally.
                                Dim Params() = {New SqlParameter("@IdPedido", DBNullIfNothing(ServItem.IdPedido)),
                                                New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                                New SqlParameter("@IdSucursal", DBNullIfNothing(ServItem.IdSucursal)),
                                                New SqlParameter("@IdProducto", DBNullIfNothing(ServItem.IdProducto)),
                                                New SqlParameter("@CodigoProducto", DBNullIfNothing(ServItem.CodigoProducto)),
                                                New SqlParameter("@Cantidad", DBNullIfNothing(ServItem.Cantidad)),
                                                New SqlParameter("@EnArmado", DBNullIfNothing(ServItem.EnArmado)),
                                                New SqlParameter("@Armado", DBNullIfNothing(ServItem.Armado)),
                                                New SqlParameter("@CantidadArmado", DBNullIfNothing(ServItem.CantidadArmado)),
                                                New SqlParameter("@EnTraspaso", DBNullIfNothing(ServItem.EnTraspaso)),
                                                New SqlParameter("@Enviado", DBNullIfNothing(ServItem.Enviado)),
                                                New SqlParameter("@CantidadTraspaso", DBNullIfNothing(ServItem.CantidadTraspaso)),
                                                New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                                New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                                New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                                New SqlParameter("@Orden", DBNullIfNothing(ServItem.Orden)),
                                                New SqlParameter("@OrdenTxt", DBNullIfNothing(ServItem.OrdenTxt)),
                                                New SqlParameter("@IdPedidoProducto", DBNullIfNothing(ServItem.IdPedidoProducto))}

                                ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PedidoProducto] ON")
                                ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                                ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PedidoProducto] OFF")
                                transaction.Commit()
                            End Using

                        End If

                    End If

                    ' Every 50 successful rows the context is saved, disposed and replaced, so the
                    ' entities loaded by lookups and navigation properties never pile up beyond
                    ' one batch. The counter step sits inside the Try after the writes, so a
                    ' failing row does not advance it. For example, if row 10 fails, the swap
                    ' comes after row 51 instead of row 50.
                    If ContFilas = 50 Then
                        ContextLocal.SaveChanges()
                        ContextLocal.Dispose()
                        ContextLocal = New AlraTecPoSEntities
                        ContFilas = 1
                    Else
                        ContFilas += 1
                    End If

                Catch ex As Exception

                    ' The log line carries the IdPedidoProducto, because one failing line does not
                    ' stop the other lines of the same order.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedidoProducto: " & ServItem.IdPedidoProducto & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdPedidoProducto: " & ServItem.IdPedidoProducto & " >> " & ex.Message)
                    End If

                End Try

            Next

        End If

        '#### AllTags ####

        If ModelResult.AllTags.Count > 0 Then

            ' Tags get their own counter, so the label restarts at 1 for this section.
            Dim Cont As Integer = 0
            Dim TotalFilas As Integer = ModelResult.AllTags.Count

            Dim ContFilas As Integer = 1
            ' Same reset as before the order lines: entities loaded in that loop, including the
            ' parent orders read through navigation, are dropped before the tag loop starts.
            ContextLocal.Dispose()
            ContextLocal = New AlraTecPoSEntities

            ' Tags come last because each one names both an order and an order line, and both
            ' sections have already run.
            For Each ServItem In ModelResult.AllTags

                Cont += 1
                Dim Porc As Double = (Cont / TotalFilas) * 100

                Me.lblTimer.Text = FormatNumber(Cont, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(TotalFilas, 0, TriState.False, TriState.False, TriState.True) + " tags de los pedidos (" + String.Format("{0:00}", Porc) + "%)"
                Application.DoEvents()

                Try

                    ' Each tag is looked up with a database query, so tags deleted in the orders
                    ' section are not found and take the insert branch, while tags inserted
                    ' earlier in this loop are found.
                    Dim DatoLocal = ContextLocal.Tag.Where(Function(a) a.IdTag = ServItem.IdTag).SingleOrDefault
                    If DatoLocal Is Nothing Then

                        '#### INSERTAR ####
                        Using transaction = ContextLocal.Database.BeginTransaction()

                            ' Every tag column is inserted from the server's copy, keeping its
                            ' IdTag. When a column is added, the column list, the VALUES list and
                            ' the parameter array must all change together.
                            Dim sql As String = "INSERT INTO [Tag]
                                                   ([IdTag]
                                                    ,[Fecha]
                                                    ,[Hora]
                                                    ,[IdTipoProceso]
                                                    ,[IdStatus]
                                                    ,[IdStatus2]
                                                    ,[IdPedido]
                                                    ,[IdPedidoProducto]
                                                    ,[Tag]
                                                    ,[IdProducto]
                                                    ,[CodigoProducto]
                                                    ,[IdLote]
                                                    ,[Cantidad]
                                                    ,[FechaElaboracion]
                                                    ,[FechaCaducidad]
                                                    ,[SAPGoodsReceipt]
                                                    ,[SAPGoodsReceiptDocNum]
                                                    ,[SAPGoodsReceiptDefecto]
                                                    ,[SAPGoodsReceiptDocNumDefecto]
                                                    ,[SAPStockTransfer]
                                                    ,[SAPStockTransferDocNum]
                                                    ,[SAPStockTransferDefecto]
                                                    ,[SAPStockTransferDocNumDefecto]
                                                    ,[SAPStockTransferDocNumCancelacion]
                                                    ,[SAPStockTransferDocNumCancelado]
                                                    ,[SAPStockTransferDocNumTodosCancelados]
                                                    ,[SAPStockTransferDevolucion]
                                                    ,[SAPStockTransferDocNumDevolucion]
                                                    ,[SAPStockTransferMovimiento]
                                                    ,[SAPStockTransferDocNumMovimiento]
                                                    ,[SAPGoodsIssue]
                                                    ,[SAPGoodsIssueDocNum]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion]
                                                    ,[FechaEdicion]
                                                    ,[UsuarioEdicion]
                                                    ,[FechaProductoTerminado]
                                                    ,[UsuarioProductoTerminado]
                                                    ,[FechaTraspaso]
                                                    ,[UsuarioTraspaso]
                                                    ,[FechaDefecto]
                                                    ,[UsuarioDefecto]
                                                    ,[Caducidad]
                                                    ,[DiasCaducidad]
                                                    ,[Refrigeracion]
                                                    ,[FechaVerificacion]
                                                    ,[UsuarioVerificacion]
                                                    ,[FechaInactivo]
                                                    ,[UsuarioInactivo]
                                                    ,[FechaSurtido]
                                                    ,[UsuarioSurtido]
                                                    ,[IdTipoDevolucion]
                                                    ,[FechaDevolucion]
                                                    ,[UsuarioDevolucion]
                                                    ,[IdTagDevolucion]
                                                    ,[IdTagMovimiento]
                                                    ,[IdAlmacenOrigen]
                                                    ,[IdAlmacenDestino]
                                                    ,[FechaSalida]
                                                    ,[UsuarioSalida]
                                                    ,[IdTipoSalida]
                                                    ,[RegistradoEnTraspaso]
                                                    ,[IdPedidoTemporal]
                                                    ,[RecepcionEnSucursal]
                                                    ,[CantidadRecibidaEnSucursal]
                                                    ,[FechaRecepcion]
                                                    ,[UsuarioRecepcion])
                                                 VALUES
                                                   (@IdTag
                                                    ,@Fecha
                                                    ,@Hora
                                                    ,@IdTipoProceso
                                                    ,@IdStatus
                                                    ,@IdStatus2
                                                    ,@IdPedido
                                                    ,@IdPedidoProducto
                                                    ,@Tag
                                                    ,@IdProducto
                                                    ,@CodigoProducto
                                                    ,@IdLote
                                                    ,@Cantidad
                                                    ,@FechaElaboracion
                                                    ,@FechaCaducidad
                                                    ,@SAPGoodsReceipt
                                                    ,@SAPGoodsReceiptDocNum
                                                    ,@SAPGoodsReceiptDefecto
                                                    ,@SAPGoodsReceiptDocNumDefecto
                                                    ,@SAPStockTransfer
                                                    ,@SAPStockTransferDocNum
                                                    ,@SAPStockTransferDefecto
                                                    ,@SAPStockTransferDocNumDefecto
                                                    ,@SAPStockTransferDocNumCancelacion
                                                    ,@SAPStockTransferDocNumCancelado
                                                    ,@SAPStockTransferDocNumTodosCancelados
                                                    ,@SAPStockTransferDevolucion
                                                    ,@SAPStockTransferDocNumDevolucion
                                                    ,@SAPStockTransferMovimiento
                                                    ,@SAPStockTransferDocNumMovimiento
                                                    ,@SAPGoodsIssue
                                                    ,@SAPGoodsIssueDocNum
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion
                                                    ,@FechaEdicion
                                                    ,@UsuarioEdicion
                                                    ,@FechaProductoTerminado
                                                    ,@UsuarioProductoTerminado
                                                    ,@FechaTraspaso
                                                    ,@UsuarioTraspaso
                                                    ,@FechaDefecto
                                                    ,@UsuarioDefecto
                                                    ,@Caducidad
                                                    ,@DiasCaducidad
                                                    ,@Refrigeracion
                                                    ,@FechaVerificacion
                                                    ,@UsuarioVerificacion
                                                    ,@FechaInactivo
                                                    ,@UsuarioInactivo
                                                    ,@FechaSurtido
                                                    ,@UsuarioSurtido
                                                    ,@IdTipoDevolucion
                                                    ,@FechaDevolucion
                                                    ,@UsuarioDevolucion
                                                    ,@IdTagDevolucion
                                                    ,@IdTagMovimiento
                                                    ,@IdAlmacenOrigen
                                                    ,@IdAlmacenDestino
                                                    ,@FechaSalida
                                                    ,@UsuarioSalida
                                                    ,@IdTipoSalida
                                                    ,@RegistradoEnTraspaso
                                                    ,@IdPedidoTemporal
                                                    ,@RecepcionEnSucursal
                                                    ,@CantidadRecibidaEnSucursal
                                                    ,@FechaRecepcion
                                                    ,@UsuarioRecepcion)"

                            Dim Params() = {New SqlParameter("@IdTag", DBNullIfNothing(ServItem.IdTag)),
                                            New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                            New SqlParameter("@Hora", DBNullIfNothing(ServItem.Hora)),
                                            New SqlParameter("@IdTipoProceso", DBNullIfNothing(ServItem.IdTipoProceso)),
                                            New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                            New SqlParameter("@IdStatus2", DBNullIfNothing(ServItem.IdStatus2)),
                                            New SqlParameter("@IdPedido", DBNullIfNothing(ServItem.IdPedido)),
                                            New SqlParameter("@IdPedidoProducto", DBNullIfNothing(ServItem.IdPedidoProducto)),
                                            New SqlParameter("@Tag", DBNullIfNothing(ServItem.Tag)),
                                            New SqlParameter("@IdProducto", DBNullIfNothing(ServItem.IdProducto)),
                                            New SqlParameter("@CodigoProducto", DBNullIfNothing(ServItem.CodigoProducto)),
                                            New SqlParameter("@IdLote", DBNullIfNothing(ServItem.IdLote)),
                                            New SqlParameter("@Cantidad", DBNullIfNothing(ServItem.Cantidad)),
                                            New SqlParameter("@FechaElaboracion", DBNullIfNothing(ServItem.FechaElaboracion)),
                                            New SqlParameter("@FechaCaducidad", DBNullIfNothing(ServItem.FechaCaducidad)),
                                            New SqlParameter("@SAPGoodsReceipt", DBNullIfNothing(ServItem.SAPGoodsReceipt)),
                                            New SqlParameter("@SAPGoodsReceiptDocNum", DBNullIfNothing(ServItem.SAPGoodsReceiptDocNum)),
                                            New SqlParameter("@SAPGoodsReceiptDefecto", DBNullIfNothing(ServItem.SAPGoodsReceiptDefecto)),
                                            New SqlParameter("@SAPGoodsReceiptDocNumDefecto", DBNullIfNothing(ServItem.SAPGoodsReceiptDocNumDefecto)),
                                            New SqlParameter("@SAPStockTransfer", DBNullIfNothing(ServItem.SAPStockTransfer)),
                                            New SqlParameter("@SAPStockTransferDocNum", DBNullIfNothing(ServItem.SAPStockTransferDocNum)),
                                            New SqlParameter("@SAPStockTransferDefecto", DBNullIfNothing(ServItem.SAPStockTransferDefecto)),
                                            New SqlParameter("@SAPStockTransferDocNumDefecto", DBNullIfNothing(ServItem.SAPStockTransferDocNumDefecto)),
                                            New SqlParameter("@SAPStockTransferDocNumCancelacion", DBNullIfNothing(ServItem.SAPStockTransferDocNumCancelacion)),
                                            New SqlParameter("@SAPStockTransferDocNumCancelado", DBNullIfNothing(ServItem.SAPStockTransferDocNumCancelado)),
                                            New SqlParameter("@SAPStockTransferDocNumTodosCancelados", DBNullIfNothing(ServItem.SAPStockTransferDocNumTodosCancelados)),
                                            New SqlParameter("@SAPStockTransferDevolucion", DBNullIfNothing(ServItem.SAPStockTransferDevolucion)),
                                            New SqlParameter("@SAPStockTransferDocNumDevolucion", DBNullIfNothing(ServItem.SAPStockTransferDocNumDevolucion)),
                                            New SqlParameter("@SAPStockTransferMovimiento", DBNullIfNothing(ServItem.SAPStockTransferMovimiento)),
                                            New SqlParameter("@SAPStockTransferDocNumMovimiento", DBNullIfNothing(ServItem.SAPStockTransferDocNumMovimiento)),
                                            New SqlParameter("@SAPGoodsIssue", DBNullIfNothing(ServItem.SAPGoodsIssue)),
                                            New SqlParameter("@SAPGoodsIssueDocNum", DBNullIfNothing(ServItem.SAPGoodsIssueDocNum)),
                                            New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                            New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                            New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                            New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion)),
                                            New SqlParameter("@FechaProductoTerminado", DBNullIfNothing(ServItem.FechaProductoTerminado)),
                                            New SqlParameter("@UsuarioProductoTerminado", DBNullIfNothing(ServItem.UsuarioProductoTerminado)),
                                            New SqlParameter("@FechaTraspaso", DBNullIfNothing(ServItem.FechaTraspaso)),
                                            New SqlParameter("@UsuarioTraspaso", DBNullIfNothing(ServItem.UsuarioTraspaso)),
                                            New SqlParameter("@FechaDefecto", DBNullIfNothing(ServItem.FechaDefecto)),
                                            New SqlParameter("@UsuarioDefecto", DBNullIfNothing(ServItem.UsuarioDefecto)),
                                            New SqlParameter("@Caducidad", DBNullIfNothing(ServItem.Caducidad)),
                                            New SqlParameter("@DiasCaducidad", DBNullIfNothing(ServItem.DiasCaducidad)),
                                            New SqlParameter("@Refrigeracion", DBNullIfNothing(ServItem.Refrigeracion)),
                                            New SqlParameter("@FechaVerificacion", DBNullIfNothing(ServItem.FechaVerificacion)),
                                            New SqlParameter("@UsuarioVerificacion", DBNullIfNothing(ServItem.UsuarioVerificacion)),
                                            New SqlParameter("@FechaInactivo", DBNullIfNothing(ServItem.FechaInactivo)),
                                            New SqlParameter("@UsuarioInactivo", DBNullIfNothing(ServItem.UsuarioInactivo)),
                                            New SqlParameter("@FechaSurtido", DBNullIfNothing(ServItem.FechaSurtido)),
                                            New SqlParameter("@UsuarioSurtido", DBNullIfNothing(ServItem.UsuarioSurtido)),
                                            New SqlParameter("@IdTipoDevolucion", DBNullIfNothing(ServItem.IdTipoDevolucion)),
                                            New SqlParameter("@FechaDevolucion", DBNullIfNothing(ServItem.FechaDevolucion)),
                                            New SqlParameter("@UsuarioDevolucion", DBNullIfNothing(ServItem.UsuarioDevolucion)),
                                            New SqlParameter("@IdTagDevolucion", DBNullIfNothing(ServItem.IdTagDevolucion)),
                                            New SqlParameter("@IdTagMovimiento", DBNullIfNothing(ServItem.IdTagMovimiento)),
                                            New SqlParameter("@IdAlmacenOrigen", DBNullIfNothing(ServItem.IdAlmacenOrigen)),
                                            New SqlParameter("@IdAlmacenDestino", DBNullIfNothing(ServItem.IdAlmacenDestino)),
                                            New SqlParameter("@FechaSalida", DBNullIfNothing(ServItem.FechaSalida)),
                                            New SqlParameter("@UsuarioSalida", DBNullIfNothing(ServItem.UsuarioSalida)),
                                            New SqlParameter("@IdTipoSalida", DBNullIfNothing(ServItem.IdTipoSalida)),
                                            New SqlParameter("@RegistradoEnTraspaso", DBNullIfNothing(ServItem.RegistradoEnTraspaso)),
                                            New SqlParameter("@IdPedidoTemporal", DBNullIfNothing(ServItem.IdPedidoTemporal)),
                                            New SqlParameter("@RecepcionEnSucursal", DBNullIfNothing(ServItem.RecepcionEnSucursal)),
                                            New SqlParameter("@CantidadRecibidaEnSucursal", DBNullIfNothing(ServItem.CantidadRecibidaEnSucursal)),
                                            New SqlParameter("@FechaRecepcion", DBNullIfNothing(ServItem.FechaRecepcion)),
                                            New SqlParameter("@UsuarioRecepcion", DBNullIfNothing(ServItem.UsuarioRecepcion))}

                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Tag] ON")
                            ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                            ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Tag] OFF")
                            transaction.Commit()
                        End Using

                    Else
                        ' A tag is matched to its order through the Pedido navigation property,
                        ' and a tag of a "REC" order is left unchanged. Existing tags of other
                        ' orders reach this point only when the orders section did not delete
                        ' them, for example when their order was not in this download. Such tags
                        ' are overwritten in full.
                        If DatoLocal.Pedido.IdStatus <> "REC" Then

                            Using transaction = ContextLocal.Database.BeginTransaction()

                                '#### ACTUALIZAR ####
                                Dim sql As String = "UPDATE [Tag]
                                                SET [Fecha] = @Fecha
                                                    ,[Hora] = @Hora
                                                    ,[IdTipoProceso] = @IdTipoProceso
                                                    ,[IdStatus] = @IdStatus
                                                    ,[IdStatus2] = @IdStatus2
                                                    ,[IdPedido] = @IdPedido
                                                    ,[IdPedidoProducto] = @IdPedidoProducto
                                                    ,[Tag] = @Tag
                                                    ,[IdProducto] = @IdProducto
                                                    ,[CodigoProducto] = @CodigoProducto
                                                    ,[IdLote] = @IdLote
                                                    ,[Cantidad] = @Cantidad
                                                    ,[FechaElaboracion] = @FechaElaboracion
                                                    ,[FechaCaducidad] = @FechaCaducidad
                                                    ,[SAPGoodsReceipt] = @SAPGoodsReceipt
                                                    ,[SAPGoodsReceiptDocNum] = @SAPGoodsReceiptDocNum
                                                    ,[SAPGoodsReceiptDefecto] = @SAPGoodsReceiptDefecto
                                                    ,[SAPGoodsReceiptDocNumDefecto] = @SAPGoodsReceiptDocNumDefecto
                                                    ,[SAPStockTransfer] = @SAPStockTransfer
                                                    ,[SAPStockTransferDocNum] = @SAPStockTransferDocNum
                                                    ,[SAPStockTransferDefecto] = @SAPStockTransferDefecto
                                                    ,[SAPStockTransferDocNumDefecto] = @SAPStockTransferDocNumDefecto
                                                    ,[SAPStockTransferDocNumCancelacion] = @SAPStockTransferDocNumCancelacion
                                                    ,[SAPStockTransferDocNumCancelado] = @SAPStockTransferDocNumCancelado
                                                    ,[SAPStockTransferDocNumTodosCancelados] = @SAPStockTransferDocNumTodosCancelados
                                                    ,[SAPStockTransferDevolucion] = @SAPStockTransferDevolucion
                                                    ,[SAPStockTransferDocNumDevolucion] = @SAPStockTransferDocNumDevolucion
                                                    ,[SAPStockTransferMovimiento] = @SAPStockTransferMovimiento
                                                    ,[SAPStockTransferDocNumMovimiento] = @SAPStockTransferDocNumMovimiento
                                                    ,[SAPGoodsIssue] = @SAPGoodsIssue
                                                    ,[SAPGoodsIssueDocNum] = @SAPGoodsIssueDocNum
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                    ,[FechaProductoTerminado] = @FechaProductoTerminado
                                                    ,[UsuarioProductoTerminado] = @UsuarioProductoTerminado
                                                    ,[FechaTraspaso] = @FechaTraspaso
                                                    ,[UsuarioTraspaso] = @UsuarioTraspaso
                                                    ,[FechaDefecto] = @FechaDefecto
                                                    ,[UsuarioDefecto] = @UsuarioDefecto
                                                    ,[Caducidad] = @Caducidad
                                                    ,[DiasCaducidad] = @DiasCaducidad
                                                    ,[Refrigeracion] = @Refrigeracion
                                                    ,[FechaVerificacion] = @FechaVerificacion
                                                    ,[UsuarioVerificacion] = @UsuarioVerificacion
                                                    ,[FechaInactivo] = @FechaInactivo
                                                    ,[UsuarioInactivo] = @UsuarioInactivo
                                                    ,[FechaSurtido] = @FechaSurtido
                                                    ,[UsuarioSurtido] = @UsuarioSurtido
                                                    ,[IdTipoDevolucion] = @IdTipoDevolucion
                                                    ,[FechaDevolucion] = @FechaDevolucion
                                                    ,[UsuarioDevolucion] = @UsuarioDevolucion
                                                    ,[IdTagDevolucion] = @IdTagDevolucion
                                                    ,[IdTagMovimiento] = @IdTagMovimiento
                                                    ,[IdAlmacenOrigen] = @IdAlmacenOrigen
                                                    ,[IdAlmacenDestino] = @IdAlmacenDestino
                                                    ,[FechaSalida] = @FechaSalida
                                                    ,[UsuarioSalida] = @UsuarioSalida
                                                    ,[IdTipoSalida] = @IdTipoSalida
                                                    ,[RegistradoEnTraspaso] = @RegistradoEnTraspaso
                                                    ,[IdPedidoTemporal] = @IdPedidoTemporal
                                                    ,[RecepcionEnSucursal] = @RecepcionEnSucursal
                                                    ,[CantidadRecibidaEnSucursal] = @CantidadRecibidaEnSucursal
                                                    ,[FechaRecepcion] = @FechaRecepcion
                                                    ,[UsuarioRecepcion] = @UsuarioRecepcion
                                                 WHERE [IdTag] = @IdTag"

                                ' IdPedido and IdPedidoProducto are overwritten as well, so the
                                ' server can move a tag to another order or line.
                                Dim Params() = {New SqlParameter("@Fecha", DBNullIfNothing(ServItem.Fecha)),
                                                New SqlParameter("@Hora", DBNullIfNothing(ServItem.Hora)),
                                                New SqlParameter("@IdTipoProceso", DBNullIfNothing(ServItem.IdTipoProceso)),
                                                New SqlParameter("@IdStatus", DBNullIfNothing(ServItem.IdStatus)),
                                                New SqlParameter("@IdStatus2", DBNullIfNothing(ServItem.IdStatus2)),
                                                New SqlParameter("@IdPedido", DBNullIfNothing(ServItem.IdPedido)),
                                                New SqlParameter("@IdPedidoProducto", DBNullIfNothing(ServItem.IdPedidoProducto)),
                                                New SqlParameter("@Tag", DBNullIfNothing(ServItem.Tag)),
                                                New SqlParameter("@IdProducto", DBNullIfNothing(ServItem.IdProducto)),
                                                New SqlParameter("@CodigoProducto", DBNullIfNothing(ServItem.CodigoProducto)),
                                                New SqlParameter("@IdLote", DBNullIfNothing(ServItem.IdLote)),
                                                New SqlParameter("@Cantidad", DBNullIfNothing(ServItem.Cantidad)),
                                                New SqlParameter("@FechaElaboracion", DBNullIfNothing(ServItem.FechaElaboracion)),
                                                New SqlParameter("@FechaCaducidad", DBNullIfNothing(ServItem.FechaCaducidad)),
                                                New SqlParameter("@SAPGoodsReceipt", DBNullIfNothing(ServItem.SAPGoodsReceipt)),
                                                New SqlParameter("@SAPGoodsReceiptDocNum", DBNullIfNothing(ServItem.SAPGoodsReceiptDocNum)),
                                                New SqlParameter("@SAPGoodsReceiptDefecto", DBNullIfNothing(ServItem.SAPGoodsReceiptDefecto)),
                                                New SqlParameter("@SAPGoodsReceiptDocNumDefecto", DBNullIfNothing(ServItem.SAPGoodsReceiptDocNumDefecto)),
                                                New SqlParameter("@SAPStockTransfer", DBNullIfNothing(ServItem.SAPStockTransfer)),
                                                New SqlParameter("@SAPStockTransferDocNum", DBNullIfNothing(ServItem.SAPStockTransferDocNum)),
                                                New SqlParameter("@SAPStockTransferDefecto", DBNullIfNothing(ServItem.SAPStockTransferDefecto)),
                                                New SqlParameter("@SAPStockTransferDocNumDefecto", DBNullIfNothing(ServItem.SAPStockTransferDocNumDefecto)),
                                                New SqlParameter("@SAPStockTransferDocNumCancelacion", DBNullIfNothing(ServItem.SAPStockTransferDocNumCancelacion)),
                                                New SqlParameter("@SAPStockTransferDocNumCancelado", DBNullIfNothing(ServItem.SAPStockTransferDocNumCancelado)),
                                                New SqlParameter("@SAPStockTransferDocNumTodosCancelados", DBNullIfNothing(ServItem.SAPStockTransferDocNumTodosCancelados)),
                                                New SqlParameter("@SAPStockTransferDevolucion", DBNullIfNothing(ServItem.SAPStockTransferDevolucion)),
                                                New SqlParameter("@SAPStockTransferDocNumDevolucion", DBNullIfNothing(ServItem.SAPStockTransferDocNumDevolucion)),
                                                New SqlParameter("@SAPStockTransferMovimiento", DBNullIfNothing(ServItem.SAPStockTransferMovimiento)),
                                                New SqlParameter("@SAPStockTransferDocNumMovimiento", DBNullIfNothing(ServItem.SAPStockTransferDocNumMovimiento)),
                                                New SqlParameter("@SAPGoodsIssue", DBNullIfNothing(ServItem.SAPGoodsIssue)),
                                                New SqlParameter("@SAPGoodsIssueDocNum", DBNullIfNothing(ServItem.SAPGoodsIssueDocNum)),
                                                New SqlParameter("@FechaCreacion", DBNullIfNothing(ServItem.FechaCreacion)),
                                                New SqlParameter("@UsuarioCreacion", DBNullIfNothing(ServItem.UsuarioCreacion)),
                                                New SqlParameter("@FechaEdicion", DBNullIfNothing(ServItem.FechaEdicion)),
                                                New SqlParameter("@UsuarioEdicion", DBNullIfNothing(ServItem.UsuarioEdicion)),
                                                New SqlParameter("@FechaProductoTerminado", DBNullIfNothing(ServItem.FechaProductoTerminado)),
                                                New SqlParameter("@UsuarioProductoTerminado", DBNullIfNothing(ServItem.UsuarioProductoTerminado)),
                                                New SqlParameter("@FechaTraspaso", DBNullIfNothing(ServItem.FechaTraspaso)),
                                                New SqlParameter("@UsuarioTraspaso", DBNullIfNothing(ServItem.UsuarioTraspaso)),
                                                New SqlParameter("@FechaDefecto", DBNullIfNothing(ServItem.FechaDefecto)),
                                                New SqlParameter("@UsuarioDefecto", DBNullIfNothing(ServItem.UsuarioDefecto)),
                                                New SqlParameter("@Caducidad", DBNullIfNothing(ServItem.Caducidad)),
                                                New SqlParameter("@DiasCaducidad", DBNullIfNothing(ServItem.DiasCaducidad)),
                                                New SqlParameter("@Refrigeracion", DBNullIfNothing(ServItem.Refrigeracion)),
                                                New SqlParameter("@FechaVerificacion", DBNullIfNothing(ServItem.FechaVerificacion)),
                                                New SqlParameter("@UsuarioVerificacion", DBNullIfNothing(ServItem.UsuarioVerificacion)),
                                                New SqlParameter("@FechaInactivo", DBNullIfNothing(ServItem.FechaInactivo)),
                                                New SqlParameter("@UsuarioInactivo", DBNullIfNothing(ServItem.UsuarioInactivo)),
                                                New SqlParameter("@FechaSurtido", DBNullIfNothing(ServItem.FechaSurtido)),
                                                New SqlParameter("@UsuarioSurtido", DBNullIfNothing(ServItem.UsuarioSurtido)),
                                                New SqlParameter("@IdTipoDevolucion", DBNullIfNothing(ServItem.IdTipoDevolucion)),
                                                New SqlParameter("@FechaDevolucion", DBNullIfNothing(ServItem.FechaDevolucion)),
                                                New SqlParameter("@UsuarioDevolucion", DBNullIfNothing(ServItem.UsuarioDevolucion)),
                                                New SqlParameter("@IdTagDevolucion", DBNullIfNothing(ServItem.IdTagDevolucion)),
                                                New SqlParameter("@IdTagMovimiento", DBNullIfNothing(ServItem.IdTagMovimiento)),
                                                New SqlParameter("@IdAlmacenOrigen", DBNullIfNothing(ServItem.IdAlmacenOrigen)),
                                                New SqlParameter("@IdAlmacenDestino", DBNullIfNothing(ServItem.IdAlmacenDestino)),
                                                New SqlParameter("@FechaSalida", DBNullIfNothing(ServItem.FechaSalida)),
                                                New SqlParameter("@UsuarioSalida", DBNullIfNothing(ServItem.UsuarioSalida)),
                                                New SqlParameter("@IdTipoSalida", DBNullIfNothing(ServItem.IdTipoSalida)),
                                                New SqlParameter("@RegistradoEnTraspaso", DBNullIfNothing(ServItem.RegistradoEnTraspaso)),
                                                New SqlParameter("@IdPedidoTemporal", DBNullIfNothing(ServItem.IdPedidoTemporal)),
                                                New SqlParameter("@RecepcionEnSucursal", DBNullIfNothing(ServItem.RecepcionEnSucursal)),
                                                New SqlParameter("@CantidadRecibidaEnSucursal", DBNullIfNothing(ServItem.CantidadRecibidaEnSucursal)),
                                                New SqlParameter("@FechaRecepcion", DBNullIfNothing(ServItem.FechaRecepcion)),
                                                New SqlParameter("@UsuarioRecepcion", DBNullIfNothing(ServItem.UsuarioRecepcion)),
                                                New SqlParameter("@IdTag", DBNullIfNothing(ServItem.IdTag))}

                                ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Tag] ON")
                                ContextLocal.Database.ExecuteSqlCommand(sql, Params.ToArray)
                                ContextLocal.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Tag] OFF")
                                transaction.Commit()
                            End Using

                        End If

                    End If

                    ' Same 50-row context swap as in the order-line section, with a counter local
                    ' to the tag loop.
                    If ContFilas = 50 Then
                        ContextLocal.SaveChanges()
                        ContextLocal.Dispose()
                        ContextLocal = New AlraTecPoSEntities
                        ContFilas = 1
                    Else
                        ContFilas += 1
                    End If

                Catch ex As Exception

                    ' The log line names the IdTag, so individual tag failures can be traced among
                    ' thousands of rows.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdTag: " & ServItem.IdTag & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Pedidos >> ERROR >> IdTag: " & ServItem.IdTag & " >> " & ex.Message)
                    End If

                End Try

            Next

        End If

        '#### Actualizar Sync ####

        Me.lblTimer.Text = "Sincronizando...."
        ' Repaints the reset label before the sync record is written.
        Application.DoEvents()

        ' SyncItemSaveUpdate receives the same "Pedidos" key that the Sync query at the top reads.
        ' It is reached even when individual rows failed, since each row failure is caught and
        ' logged. Only an exception outside those Try blocks, such as one from the HTTP call,
        ' prevents it.
        SyncItemSaveUpdate("Pedidos")

        ' Disposes whichever context is current; after the order-line or tag sections, that is the
        ' last one created there.
        ContextLocal.Dispose()

        ' The counts are rows received, not rows written. With 3 orders, 120 lines and 800 tags in
        ' the response, the result is "3:120:800", even if some rows failed or were skipped for
        ' "REC" orders.
        Return ModelResult.AllPedidos.Count.ToString() & ":" & ModelResult.AllPedidosProducto.Count.ToString() & ":" & ModelResult.AllTags.Count.ToString()

    End Function

    ''' <summary>
    ''' Rolls a context back to its last saved state after a failed SaveChanges, so one bad row does
    ''' not break the saves that follow. Added entries are detached, which removes them from the
    ''' context without touching the database. Modified entries get their original values back and
    ''' are marked Unchanged. Deleted and Unchanged entries are left as they are.
    ''' </summary>
    Private Sub DescartarCambiosPendientes(ctx As DbContext)
        ' ToList takes a snapshot of the entries first, because changing an entry's state while
        ' enumerating the tracker's live collection could alter that collection mid-loop.
        For Each entry In ctx.ChangeTracker.Entries().ToList()
            If entry.State = EntityState.Added Then
                ' A detached entity is no longer tracked. The callers never put new entities into
                ' their lookup lists, so a later row with the same id simply creates a new one.
                entry.State = EntityState.Detached
            ElseIf entry.State = EntityState.Modified Then
                ' Copying OriginalValues back before marking the entry Unchanged matters. The
                ' entity objects stay in the callers' lists and are reused for later rows with the
                ' same id. Without the copy they would keep the rejected values while the context
                ' treats them as clean.
                entry.CurrentValues.SetValues(entry.OriginalValues)
                entry.State = EntityState.Unchanged
            End If
        Next
    End Sub

#End Region

End Class
