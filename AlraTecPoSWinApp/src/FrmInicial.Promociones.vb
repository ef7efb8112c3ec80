Imports System.Data.SqlClient
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports Telerik.WinControls.UI.Localization
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http.Headers
Imports AlraTec.PoS.WinApp.Models
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Deployment.Application
Imports Microsoft.Win32
Imports AlraTec.PoS.ClassLibrary
Imports Flurl
Imports Flurl.Http
Imports System.Data.Entity

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    ''' <summary>
    ''' This pulls the promotion data changed since the last recorded sync for the active branch and
    ''' writes it into the local database. It then downloads promotion images, stamps the sync, and
    ''' returns a count summary. Sections run in a fixed order: files, types, promotions, then
    ''' categories, products, segments, branches and codes. Each table is thus written after the
    ''' tables whose ids its rows carry (IdArchivoImagenPoS, IdTipoPromocion, IdPromocion).
    ''' Everything shares one context, and a single row's error is logged without stopping its
    ''' section.
    ''' </summary>
    Private Async Function GetPromociones() As Task(Of String)
        ' The context stays open until End Using, after the Return expression has been built.
        ' Every section, the image step and the returned counts therefore run while it is open,
        ' and an exception from any unguarded step still disposes it on the way out.
        Using _context As New AlraTecPoSEntities
            ' Only the per-row Catch blocks of the table sections set this flag. A failed image
            ' download is logged but leaves it False, and an exception that escapes the method
            ' never reaches the check that reads it.
            Dim TieneError As Boolean = False

            ' DefaultIfEmpty.Max gives Nothing when no "Promociones" row exists in Sync. The
            ' fallback to 1900-01-01 then asks the server for everything.
            Dim lastSync = (From a In _context.Sync
                            Where a.IdSync = "Promociones"
                            Select a.FechaUpdate).DefaultIfEmpty.Max
            ' Max over a nullable date skips null values, so a Promociones row whose FechaUpdate
            ' is null also ends up here, the same as having no row at all.
            If Not lastSync.HasValue Then
                ' The fallback exists only in this local variable and in the request built from
                ' it. Nothing here writes it back to Sync.
                lastSync = New Date(1900, 1, 1)
            End If
            ' The converted text becomes one path segment of the URL below, so a slash in whatever
            ' DateTimeToWebAPI produces would split it into two segments.
            Dim dtlastsync = GlobalFunctions.DateTimeToWebAPI(lastSync)
            ' The branch value is placed in the URL as text through its default ToString, ahead of
            ' the date segment.
            Dim sucursalActiva = Me.GetSucursalActiva()

            ' With a branch of 3 the request takes the form
            ' {_webAPIUrl}/sync/getAllPromociones/3/{date}/{token}. _webAPIUrl is joined with a
            ' leading slash, so a base that already ends in a slash would give a double slash.
            Dim urlPromociones = $"{_webAPIUrl}/sync/getAllPromociones/{sucursalActiva}/{dtlastsync}"
            ' The logged URL leaves out the token, which is appended only on the request itself.
            LlenarTxtMsg($"Get >> Promociones >> {urlPromociones}")
            ' WithTimeout takes seconds, so 1800 allows the download up to 30 minutes. If the
            ' request or the JSON parse fails, the exception leaves this method before anything is
            ' written and before the sync is stamped. When called from the UI thread, the Await
            ' resumes there, and the loops below set lblTimer directly.
            Dim allPromocionSync = Await $"{urlPromociones}/{_token}".WithTimeout(1800).GetJsonAsync(Of AllPromocionSyncModel)()

            ' Each collection in the payload must be present, even when empty. Count on a missing
            ' one throws and ends the sync.
            If allPromocionSync.AllArchivos.Count > 0 Then
                ' All local Archivo rows are read once and looked up in memory. Rows inserted
                ' during the loop are not added to this list, so a repeated IdArchivo in the
                ' payload takes the insert path twice and the second insert fails on the key.
                Dim allArchivosDB = (From c In _context.Archivo
                                     Select c).ToList
                ' The counter is raised before the percentage is taken, so the first file reports
                ' 1 of n rather than 0 of n, and the last reports exactly 100.
                Dim iCont As Integer = 0
                ' The total is read once. The payload list is not changed inside the loop, so the
                ' value holds for every iteration.
                Dim iTotal As Integer = allPromocionSync.AllArchivos.Count
                ' Nothing after the single Await above awaits again, so this loop and every
                ' section after it run to the end without yielding. Only the DoEvents calls let
                ' the window process messages.
                For Each archivo In allPromocionSync.AllArchivos
                    iCont += 1
                    ' VB's / operator divides Integers as Double, so 1 / 3 gives 0.333 rather than
                    ' 0 and no cast is needed. The variable is declared inside the loop but is
                    ' assigned before each use.
                    Dim porcentaje As Double
                    ' For example, item 1 of 3 gives 33.33, shown as "33". Item 7 of 100 shows as
                    ' "07", because "00" sets only a minimum of two digits. The last item shows
                    ' "100". The Count > 0 check above keeps iTotal from being zero.
                    porcentaje = (iCont / iTotal) * 100
                    ' FormatNumber here uses no decimals and digit grouping, so 1234 shows as
                    ' "1,234" under an English culture.
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} archivos de promociones ({String.Format("{0:00}", porcentaje)}%)"
                    ' DoEvents lets the label repaint while this loop holds the UI thread. It also
                    ' runs any queued UI events, clicks included, in the middle of the sync while
                    ' _context is still open.
                    Application.DoEvents()
                    ' The Try covers the lookup, the transaction and all three statements.
                    ' Anything thrown inside is logged against this IdArchivo, and the loop
                    ' carries on with the next file.
                    Try
                        ' CLng turns the local key into a Long so it compares with the payload's
                        ' id.
                        Dim archivoDB = (From a In allArchivosDB
                                         Where CLng(a.IdArchivo) = archivo.IdArchivo
                                         Select a).SingleOrDefault
                        ' Insert or update is chosen against the snapshot read before the loop,
                        ' not against the table. A row added to Archivo by another session after
                        ' that read would therefore still be sent down the insert path.
                        If archivoDB Is Nothing Then
                            ' One transaction per file. If the INSERT throws, the OFF statement is
                            ' skipped, and leaving the Using without Commit rolls the row back.
                            ' The Catch then logs the error and the loop moves on to the next
                            ' file.
                            Using contextTransaction = _context.Database.BeginTransaction
                                ' The XML literal's Value is the element's text, line breaks and
                                ' indentation included, which SQL Server reads as whitespace. A
                                ' literal < inside the SQL would have to be escaped to keep the
                                ' XML well-formed.
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [Archivo]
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
                                               ,@UsuarioEdicion)</sql>.Value

                                ' The two-argument SqlParameter constructor infers the SQL type
                                ' from the runtime type of each value, so the payload model's
                                ' property types decide how every column is bound.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                ' Each parameter name must match a placeholder in the INSERT text.
                                ' A placeholder with no matching parameter in this list makes SQL
                                ' Server reject the statement, and the Catch then logs the error
                                ' for this file.
                                paramsInsertarArchivo.Add(New SqlParameter("@IdArchivo", DBNullIfNothing(archivo.IdArchivo)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Fecha", DBNullIfNothing(archivo.Fecha)))
                                paramsInsertarArchivo.Add(New SqlParameter("@NombreArchivo", DBNullIfNothing(archivo.NombreArchivo)))
                                paramsInsertarArchivo.Add(New SqlParameter("@NombreArchivoOriginal", DBNullIfNothing(archivo.NombreArchivoOriginal)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Accion", DBNullIfNothing(archivo.Accion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(archivo.FechaCreacion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(archivo.UsuarioCreacion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(archivo.FechaEdicion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(archivo.UsuarioEdicion)))

                                ' IDENTITY_INSERT lets the row keep the server's IdArchivo, so the
                                ' ids promotions carry in IdArchivoImagenPoS and
                                ' IdArchivoImagenWeb match locally. The setting belongs to the
                                ' session. EF6 keeps one connection open while a BeginTransaction
                                ' transaction is active, which is why ON, the statement and OFF
                                ' all run inside it. SQL Server allows IDENTITY_INSERT ON for only
                                ' one table per session at a time.
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] ON")
                                ' ExecuteSqlCommand returns the affected row count, which is not
                                ' checked. A constraint or type error throws instead and skips the
                                ' OFF and Commit that follow.
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                ' OFF runs before Commit, so the session is back to its normal
                                ' state before the next file's ON, which targets the same table
                                ' again.
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] OFF")

                                ' Each file commits on its own, so files written earlier in the
                                ' loop stay saved even when a later one fails.
                                contextTransaction.Commit()
                            End Using
                        Else
                            ' The update path opens its own transaction in the same way, so a
                            ' failed UPDATE is rolled back without touching files already
                            ' committed.
                            Using contextTransaction = _context.Database.BeginTransaction
                                ' The UPDATE finds its row by IdArchivo, the same key the lookup
                                ' matched after converting it with CLng.
                                Dim sqlActualizarArchivo As String = ""
                                ' The update overwrites every column, creation fields included,
                                ' with the server's values.
                                sqlActualizarArchivo = <sql>UPDATE [Archivo]
                                                             SET [Fecha] = @Fecha
                                                                ,[NombreArchivo] = @NombreArchivo
                                                                ,[NombreArchivoOriginal] = @NombreArchivoOriginal
                                                                ,[Accion] = @Accion
                                                                ,[FechaCreacion] = @FechaCreacion
                                                                ,[UsuarioCreacion] = @UsuarioCreacion
                                                                ,[FechaEdicion] = @FechaEdicion
                                                                ,[UsuarioEdicion] = @UsuarioEdicion
                                                             WHERE IdArchivo = @IdArchivo</sql>.Value

                                ' This list binds the same nine values as the insert, with the key
                                ' added last for the WHERE clause instead of first.
                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@Fecha", DBNullIfNothing(archivo.Fecha)))
                                paramsActualizarArchivo.Add(New SqlParameter("@NombreArchivo", DBNullIfNothing(archivo.NombreArchivo)))
                                paramsActualizarArchivo.Add(New SqlParameter("@NombreArchivoOriginal", DBNullIfNothing(archivo.NombreArchivoOriginal)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Accion", DBNullIfNothing(archivo.Accion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(archivo.FechaCreacion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(archivo.UsuarioCreacion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(archivo.FechaEdicion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(archivo.UsuarioEdicion)))
                                ' SqlClient binds parameters by name, so adding the key last does
                                ' not matter.
                                paramsActualizarArchivo.Add(New SqlParameter("@IdArchivo", DBNullIfNothing(archivo.IdArchivo)))

                                ' As on the insert path, ON, the statement and OFF all run on the
                                ' connection the transaction holds, and Archivo is the only table
                                ' switched on during this step.
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] ON")
                                ' If no Archivo row has this IdArchivo when the UPDATE runs, it
                                ' changes zero rows without error. The count is not read, so
                                ' nothing is inserted in its place.
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Archivo] OFF")

                                ' Commit makes the overwrite permanent. A failure before it leaves
                                ' the local row as it was.
                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        ' Setting the flag here holds back the sync date at the end, so a file
                        ' that failed once is requested again on the next run, from the same
                        ' lastSync.
                        TieneError = True
                        ' SaveChanges wraps database errors as DbUpdateException, then
                        ' UpdateException, then SqlException, so the message two levels down is
                        ' the one from SQL Server. Otherwise the top message is logged. Errors are
                        ' logged per item and never stop the loop.
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            ' The log line puts the failing IdArchivo next to the innermost
                            ' message this check reaches, so each line maps back to one payload
                            ' entry.
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdArchivo: {archivo.IdArchivo} >> {ex.InnerException.InnerException.Message}")
                        Else
                            ' This branch covers exceptions with no inner exception or with a
                            ' single inner level. In the single-level case the outer message is
                            ' logged, not the inner one.
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdArchivo: {archivo.IdArchivo} >> {ex.Message}")
                        End If
                    End Try

                Next
            End If

            ' Promotion types go through EF change tracking rather than raw SQL, with the key
            ' taken from the payload.
            If allPromocionSync.AllTipoPromocion.Count > 0 Then
                ' Unlike the Archivo snapshot, these are tracked entities. The property
                ' assignments below on a matched entity are therefore what SaveChanges writes
                ' back.
                Dim allTipoPromocionDB = (From c In _context.TipoPromocion
                                          Select c).ToList
                ' The counter and total are local to this section, so its progress restarts at 1
                ' of its own count.
                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllTipoPromocion.Count
                ' Each type is matched, filled and saved in turn. The label counts types
                ' processed, not types saved.
                For Each item In allPromocionSync.AllTipoPromocion
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} Catálogo de Tipo de Promociones ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    ' The Try spans the lookup, the Add and SaveChanges, so a failure in any of
                    ' them is logged against this IdTipoPromocion.
                    Try
                        ' Matching is by key only, against the list loaded before the loop, and no
                        ' conversion is applied to either side.
                        Dim dbModel = (From a In allTipoPromocionDB
                                       Where a.IdTipoPromocion = item.IdTipoPromocion
                                       Select a).SingleOrDefault

                        ' New entities are not added to allTipoPromocionDB. A repeated
                        ' IdTipoPromocion in the payload is therefore added as a second new entity
                        ' instead of updating the first.
                        If dbModel Is Nothing Then
                            ' A new entity is created only when the key is absent from the
                            ' snapshot. Its key comes from the payload, so local and server types
                            ' share ids.
                            dbModel = New TipoPromocion
                            dbModel.IdTipoPromocion = item.IdTipoPromocion
                            ' Add puts the entity in the Added state. The row reaches the table
                            ' only when SaveChanges runs below.
                            _context.TipoPromocion.Add(dbModel)
                        End If

                        ' The same assignments serve both paths. They fill a new entity. For a
                        ' loaded one, EF compares them with the values it read, so an unchanged
                        ' type is saved without an UPDATE.
                        With dbModel
                            ' On a matched entity this assigns the key it already holds, because
                            ' the lookup matched on that same value.
                            .IdTipoPromocion = item.IdTipoPromocion
                            .Nombre = item.Nombre
                            .Orden = item.Orden
                            .ValeEmpresarial = item.ValeEmpresarial
                        End With

                        ' Saving one item at a time ties each error to its own id. A row that
                        ' fails to save is discarded in the Catch, so later SaveChanges calls on
                        ' this context do not try it again.
                        _context.SaveChanges()

                    Catch ex As Exception
                        ' A type that fails here leaves promotions carrying its IdTipoPromocion
                        ' with no local type of that id, and the promotion section below does not
                        ' check for one.
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdTipoPromocion: {item.IdTipoPromocion} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdTipoPromocion: {item.IdTipoPromocion} >> {ex.Message}")
                        End If
                        DescartarCambiosPendientes(_context)
                    End Try
                Next
            End If

            ' For each promotion, its child rows are deleted first, then the promotion row is
            ' inserted or overwritten with the server's values.
            If allPromocionSync.AllPromocion.Count > 0 Then
                ' These Promocion entities are loaded only to test which ids exist. The writes
                ' below use raw SQL, so the loaded entities are never modified and keep the values
                ' they were read with.
                Dim allPromocionDB = (From c In _context.Promocion
                                      Select c).ToList
                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllPromocion.Count
                ' Promotions are processed in payload order. The children of each are written only
                ' later, in their own sections, after every promotion has been handled.
                For Each promocion In allPromocionSync.AllPromocion
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} promoción ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()

                    ' These three deletes sit before the Try and outside any transaction. Each one
                    ' commits at once, and an exception here leaves the loop and ends the whole
                    ' sync before the sync date is stamped. They run whatever the child
                    ' collections hold, so a promotion sent with no categories, products or
                    ' branches ends up with none locally. Segments and codes are not touched here.
                    ' They are cleared only in their own sections below, and only when that
                    ' section's collection is non-empty.
                    _context.Database.ExecuteSqlCommand("DELETE FROM PromocionCategoria WHERE IdPromocion = @IdPromocion", New SqlParameter("@IdPromocion", promocion.IdPromocion))
                    ' These deletes bind IdPromocion directly, without DBNullIfNothing, so the
                    ' parameter type comes straight from the payload property's type.
                    _context.Database.ExecuteSqlCommand("DELETE FROM PromocionProducto WHERE IdPromocion = @IdPromocion", New SqlParameter("@IdPromocion", promocion.IdPromocion))
                    ' Because categories, products and branches are deleted here for each listed
                    ' promotion, a promotion whose write then fails keeps none of them locally
                    ' until a later run writes it again.
                    _context.Database.ExecuteSqlCommand("DELETE FROM PromocionSucursal WHERE IdPromocion = @IdPromocion", New SqlParameter("@IdPromocion", promocion.IdPromocion))

                    ' The lookup and the chosen write sit inside this Try, so an SQL error on one
                    ' promotion is logged and the loop continues with the next.
                    Try
                        ' The lookup uses the list read before the loop, so a repeated IdPromocion
                        ' in the payload takes the insert path again and fails on the key.
                        Dim promocionDB = (From a In allPromocionDB
                                           Where a.IdPromocion = promocion.IdPromocion
                                           Select a).SingleOrDefault

                        ' The choice uses the snapshot taken before the loop. The deletes above
                        ' touch only child tables, so the snapshot of Promocion itself is still
                        ' current for this test.
                        If promocionDB Is Nothing Then
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [Promocion]
                                                               ([IdPromocion]
                                                                ,[Nombre]
                                                                ,[Texto]
                                                                ,[IdStatus]
                                                                ,[IdTipoPublico]
                                                                ,[IdTipoPromocion]
                                                                ,[AplicaProductoMenorPrecio]
                                                                ,[IdTipoCatProdSegCompra]
                                                                ,[IdTipoCatProdSegDescuento]
                                                                ,[Porcentaje]
                                                                ,[Monto]
                                                                ,[TodasSucursales]
                                                                ,[FechaInicial]
                                                                ,[FechaFinal]
                                                                ,[HoraInicial]
                                                                ,[HoraFinal]
                                                                ,[Domingo]
                                                                ,[Lunes]
                                                                ,[Martes]
                                                                ,[Miercoles]
                                                                ,[Jueves]
                                                                ,[Viernes]
                                                                ,[Sabado]
                                                                ,[UrlImagenPoS]
                                                                ,[UrlImagenWeb]
                                                                ,[IdArchivoImagenPoS]
                                                                ,[IdArchivoImagenWeb]
                                                                ,[PoS]
                                                                ,[Web]
                                                                ,[Automatica]
                                                                ,[IdCliente]
                                                                ,[GenerarCodigos]
                                                                ,[CantidadCodigos]
                                                                ,[IdAlmacenTraspaso]
                                                                ,[FechaCreacion]
                                                                ,[UsuarioCreacion]
                                                                ,[FechaEdicion]
                                                                ,[UsuarioEdicion])
                                                         VALUES
                                                               (@IdPromocion
                                                                ,@Nombre
                                                                ,@Texto
                                                                ,@IdStatus
                                                                ,@IdTipoPublico
                                                                ,@IdTipoPromocion
                                                                ,@AplicaProductoMenorPrecio
                                                                ,@IdTipoCatProdSegCompra
                                                                ,@IdTipoCatProdSegDescuento
                                                                ,@Porcentaje
                                                                ,@Monto
                                                                ,@TodasSucursales
                                                                ,@FechaInicial
                                                                ,@FechaFinal
                                                                ,@HoraInicial
                                                                ,@HoraFinal
                                                                ,@Domingo
                                                                ,@Lunes
                                                                ,@Martes
                                                                ,@Miercoles
                                                                ,@Jueves
                                                                ,@Viernes
                                                                ,@Sabado
                                                                ,@UrlImagenPoS
                                                                ,@UrlImagenWeb
                                                                ,@IdArchivoImagenPoS
                                                                ,@IdArchivoImagenWeb
                                                                ,@PoS
                                                                ,@Web
                                                                ,@Automatica
                                                                ,@IdCliente
                                                                ,@GenerarCodigos
                                                                ,@CantidadCodigos
                                                                ,@IdAlmacenTraspaso
                                                                ,@FechaCreacion
                                                                ,@UsuarioCreacion
                                                                ,@FechaEdicion
                                                                ,@UsuarioEdicion)</sql>.Value

                                ' The INSERT lists 38 columns, and this list binds one parameter
                                ' for each. Syncing a further column means adding it to the column
                                ' list, the VALUES list, this list and the UPDATE with its
                                ' parameter.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocion.IdPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Nombre", DBNullIfNothing(promocion.Nombre)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Texto", DBNullIfNothing(promocion.Texto)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdStatus", DBNullIfNothing(promocion.IdStatus)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoPublico", DBNullIfNothing(promocion.IdTipoPublico)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoPromocion", DBNullIfNothing(promocion.IdTipoPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@AplicaProductoMenorPrecio", DBNullIfNothing(promocion.AplicaProductoMenorPrecio)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoCatProdSegCompra", DBNullIfNothing(promocion.IdTipoCatProdSegCompra)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoCatProdSegDescuento", DBNullIfNothing(promocion.IdTipoCatProdSegDescuento)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Porcentaje", DBNullIfNothing(promocion.Porcentaje)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Monto", DBNullIfNothing(promocion.Monto)))
                                paramsInsertarArchivo.Add(New SqlParameter("@TodasSucursales", DBNullIfNothing(promocion.TodasSucursales)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaInicial", DBNullIfNothing(promocion.FechaInicial)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaFinal", DBNullIfNothing(promocion.FechaFinal)))
                                paramsInsertarArchivo.Add(New SqlParameter("@HoraInicial", DBNullIfNothing(promocion.HoraInicial)))
                                paramsInsertarArchivo.Add(New SqlParameter("@HoraFinal", DBNullIfNothing(promocion.HoraFinal)))
                                ' The seven day flags are copied one to one from the payload.
                                ' Nothing here derives them or checks them against each other.
                                paramsInsertarArchivo.Add(New SqlParameter("@Domingo", DBNullIfNothing(promocion.Domingo)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Lunes", DBNullIfNothing(promocion.Lunes)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Martes", DBNullIfNothing(promocion.Martes)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Miercoles", DBNullIfNothing(promocion.Miercoles)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Jueves", DBNullIfNothing(promocion.Jueves)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Viernes", DBNullIfNothing(promocion.Viernes)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Sabado", DBNullIfNothing(promocion.Sabado)))
                                ' UrlImagenPoS and UrlImagenWeb are stored as sent. The same
                                ' values later decide which image files the download step fetches.
                                paramsInsertarArchivo.Add(New SqlParameter("@UrlImagenPoS", DBNullIfNothing(promocion.UrlImagenPoS)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UrlImagenWeb", DBNullIfNothing(promocion.UrlImagenWeb)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdArchivoImagenPoS", DBNullIfNothing(promocion.IdArchivoImagenPoS)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdArchivoImagenWeb", DBNullIfNothing(promocion.IdArchivoImagenWeb)))
                                paramsInsertarArchivo.Add(New SqlParameter("@PoS", DBNullIfNothing(promocion.PoS)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Web", DBNullIfNothing(promocion.Web)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Automatica", DBNullIfNothing(promocion.Automatica)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdCliente", DBNullIfNothing(promocion.IdCliente)))
                                ' GenerarCodigos and CantidadCodigos are copied as data only. No
                                ' code rows are generated here; codes arrive in AllPromocionCodigo
                                ' and are written in their own section.
                                paramsInsertarArchivo.Add(New SqlParameter("@GenerarCodigos", DBNullIfNothing(promocion.GenerarCodigos)))
                                paramsInsertarArchivo.Add(New SqlParameter("@CantidadCodigos", DBNullIfNothing(promocion.CantidadCodigos)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdAlmacenTraspaso", DBNullIfNothing(promocion.IdAlmacenTraspaso)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(promocion.FechaCreacion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(promocion.UsuarioCreacion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(promocion.FechaEdicion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(promocion.UsuarioEdicion)))

                                ' IdPromocion must keep the server's value, because every child
                                ' table below carries it to refer to its promotion.
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Promocion] ON")
                                ' Any SQL error here, such as a violated constraint, throws before
                                ' OFF and Commit, and the promotion is logged as failed.
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                ' OFF comes before Commit, which leaves the session free for the
                                ' category, product and other tables that are switched on later.
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Promocion] OFF")

                                ' Once committed here, the promotion row is in place before its
                                ' children are written in the sections below, so those rows can
                                ' refer to it.
                                contextTransaction.Commit()
                            End Using
                        Else
                            ' The update path overwrites all 37 non-key columns with the server's
                            ' values. Local edits to a promotion do not survive the next run that
                            ' includes it.
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlActualizarArchivo As String = ""
                                sqlActualizarArchivo = <sql>UPDATE [Promocion]
                                                               SET [Nombre] = @Nombre
                                                                ,[Texto] = @Texto
                                                                ,[IdStatus] = @IdStatus
                                                                ,[IdTipoPublico] = @IdTipoPublico
                                                                ,[IdTipoPromocion] = @IdTipoPromocion
                                                                ,[AplicaProductoMenorPrecio] = @AplicaProductoMenorPrecio
                                                                ,[IdTipoCatProdSegCompra] = @IdTipoCatProdSegCompra
                                                                ,[IdTipoCatProdSegDescuento] = @IdTipoCatProdSegDescuento
                                                                ,[Porcentaje] = @Porcentaje
                                                                ,[Monto] = @Monto
                                                                ,[TodasSucursales] = @TodasSucursales
                                                                ,[FechaInicial] = @FechaInicial
                                                                ,[FechaFinal] = @FechaFinal
                                                                ,[HoraInicial] = @HoraInicial
                                                                ,[HoraFinal] = @HoraFinal
                                                                ,[Domingo] = @Domingo
                                                                ,[Lunes] = @Lunes
                                                                ,[Martes] = @Martes
                                                                ,[Miercoles] = @Miercoles
                                                                ,[Jueves] = @Jueves
                                                                ,[Viernes] = @Viernes
                                                                ,[Sabado] = @Sabado
                                                                ,[UrlImagenPoS] = @UrlImagenPoS
                                                                ,[UrlImagenWeb] = @UrlImagenWeb
                                                                ,[IdArchivoImagenPoS] = @IdArchivoImagenPoS
                                                                ,[IdArchivoImagenWeb] = @IdArchivoImagenWeb
                                                                ,[PoS] = @PoS
                                                                ,[Web] = @Web
                                                                ,[Automatica] = @Automatica
                                                                ,[IdCliente] = @IdCliente
                                                                ,[GenerarCodigos] = @GenerarCodigos
                                                                ,[CantidadCodigos] = @CantidadCodigos
                                                                ,[IdAlmacenTraspaso] = @IdAlmacenTraspaso
                                                                ,[FechaCreacion] = @FechaCreacion
                                                                ,[UsuarioCreacion] = @UsuarioCreacion
                                                                ,[FechaEdicion] = @FechaEdicion
                                                                ,[UsuarioEdicion] = @UsuarioEdicion
                                                             WHERE IdPromocion = @IdPromocion</sql>.Value

                                ' Thirty-seven SET parameters plus the key, bound last, make 38
                                ' entries: the same set as the insert, in a different order.
                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@Nombre", DBNullIfNothing(promocion.Nombre)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Texto", DBNullIfNothing(promocion.Texto)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdStatus", DBNullIfNothing(promocion.IdStatus)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoPublico", DBNullIfNothing(promocion.IdTipoPublico)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoPromocion", DBNullIfNothing(promocion.IdTipoPromocion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@AplicaProductoMenorPrecio", DBNullIfNothing(promocion.AplicaProductoMenorPrecio)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoCatProdSegCompra", DBNullIfNothing(promocion.IdTipoCatProdSegCompra)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoCatProdSegDescuento", DBNullIfNothing(promocion.IdTipoCatProdSegDescuento)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Porcentaje", DBNullIfNothing(promocion.Porcentaje)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Monto", DBNullIfNothing(promocion.Monto)))
                                paramsActualizarArchivo.Add(New SqlParameter("@TodasSucursales", DBNullIfNothing(promocion.TodasSucursales)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaInicial", DBNullIfNothing(promocion.FechaInicial)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaFinal", DBNullIfNothing(promocion.FechaFinal)))
                                paramsActualizarArchivo.Add(New SqlParameter("@HoraInicial", DBNullIfNothing(promocion.HoraInicial)))
                                paramsActualizarArchivo.Add(New SqlParameter("@HoraFinal", DBNullIfNothing(promocion.HoraFinal)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Domingo", DBNullIfNothing(promocion.Domingo)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Lunes", DBNullIfNothing(promocion.Lunes)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Martes", DBNullIfNothing(promocion.Martes)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Miercoles", DBNullIfNothing(promocion.Miercoles)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Jueves", DBNullIfNothing(promocion.Jueves)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Viernes", DBNullIfNothing(promocion.Viernes)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Sabado", DBNullIfNothing(promocion.Sabado)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UrlImagenPoS", DBNullIfNothing(promocion.UrlImagenPoS)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UrlImagenWeb", DBNullIfNothing(promocion.UrlImagenWeb)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdArchivoImagenPoS", DBNullIfNothing(promocion.IdArchivoImagenPoS)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdArchivoImagenWeb", DBNullIfNothing(promocion.IdArchivoImagenWeb)))
                                paramsActualizarArchivo.Add(New SqlParameter("@PoS", DBNullIfNothing(promocion.PoS)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Web", DBNullIfNothing(promocion.Web)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Automatica", DBNullIfNothing(promocion.Automatica)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdCliente", DBNullIfNothing(promocion.IdCliente)))
                                paramsActualizarArchivo.Add(New SqlParameter("@GenerarCodigos", DBNullIfNothing(promocion.GenerarCodigos)))
                                paramsActualizarArchivo.Add(New SqlParameter("@CantidadCodigos", DBNullIfNothing(promocion.CantidadCodigos)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdAlmacenTraspaso", DBNullIfNothing(promocion.IdAlmacenTraspaso)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(promocion.FechaCreacion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(promocion.UsuarioCreacion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(promocion.FechaEdicion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(promocion.UsuarioEdicion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocion.IdPromocion)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Promocion] ON")
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Promocion] OFF")

                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        ' A failed promotion write does not stop its categories, products,
                        ' segments, branches or codes from being processed below. Those sections
                        ' take their ids from the payload, not from the rows saved here.
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocion: {promocion.IdPromocion} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocion: {promocion.IdPromocion} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' This section runs only when the payload has categories. If it has none, the
            ' categories of listed promotions still stay deleted by the per-promotion statements
            ' above.
            If allPromocionSync.AllPromocionCategoria.Count > 0 Then
                ' Child rows are cleared only for promotions present in this payload. Rows the
                ' payload sends for other promotions are matched and written, but the siblings of
                ' those rows stay. An empty AllPromocion leaves this id list empty, so nothing is
                ' removed.
                Dim allIdsPromocion = (From c In allPromocionSync.AllPromocion
                                       Select c.IdPromocion).Distinct.ToList

                ' Contains on a local list becomes an IN list in the SQL that EF sends, one value
                ' per promotion id.
                Dim allPromocionCategoriaDB = (From c In _context.PromocionCategoria
                                               Where allIdsPromocion.Contains(c.IdPromocion)
                                               Select c).ToList

                ' RemoveRange marks each loaded row Deleted, and EF6 sends one DELETE per row at
                ' SaveChanges. For 4 promotions with 5 categories each that would be 20
                ' statements, though the raw per-promotion deletes above normally leave none of
                ' these rows by now.
                _context.PromocionCategoria.RemoveRange(allPromocionCategoriaDB)
                ' SaveChanges also pushes any entity still pending in the context. A failure can
                ' therefore surface here, and this call is outside any Try, so it ends the sync.
                _context.SaveChanges()

                ' This is read again after the removal, so it holds only rows of promotions not
                ' listed in this payload.
                Dim otroAllPromocionCategoriaDB = (From c In _context.PromocionCategoria
                                                   Select c).ToList

                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllPromocionCategoria.Count
                ' Entries are written in payload order, each in its own transaction.
                For Each promocionCategoria In allPromocionSync.AllPromocionCategoria
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} categorias de promociones ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    ' A failed lookup or write inside this Try is logged for this entry alone, and
                    ' the loop goes on with the next category.
                    Try
                        ' A local row matches either by its own id or by the same promotion and
                        ' category. Rows of promotions in this payload were removed above, so a
                        ' match can only be a row of another promotion or a row already holding
                        ' this id. If one row matches by id and another by the pair,
                        ' SingleOrDefault throws and the item is only logged. This list is not
                        ' refreshed after inserts, so an id repeated later in the payload takes
                        ' the insert path again and fails on the key.
                        Dim promocionCategoriaDB = (From a In otroAllPromocionCategoriaDB
                                                    Where a.IdPromocionCategoria = promocionCategoria.IdPromocionCategoria Or (a.IdPromocion = promocionCategoria.IdPromocion And a.IdCategoria = promocionCategoria.IdCategoria)
                                                    Select a).SingleOrDefault
                        ' The insert keeps the server's IdPromocionCategoria. The update below
                        ' then finds the row by that id on the next sync.
                        If promocionCategoriaDB Is Nothing Then
                            ' A row not found locally is inserted with its server id. With
                            ' IDENTITY_INSERT on, it does not take the table's next identity
                            ' value.
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [PromocionCategoria]
                                                       ([IdPromocionCategoria]
                                                       ,[IdPromocion]
                                                       ,[IdCategoria]
                                                       ,[IdTipoCompraDescuento])
                                                 VALUES
                                                       (@IdPromocionCategoria
                                                       ,@IdPromocion
                                                       ,@IdCategoria
                                                       ,@IdTipoCompraDescuento)</sql>.Value

                                ' Four values, key first, in the same order as the INSERT's four
                                ' columns.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocionCategoria", DBNullIfNothing(promocionCategoria.IdPromocionCategoria)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionCategoria.IdPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdCategoria", DBNullIfNothing(promocionCategoria.IdCategoria)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoCompraDescuento", DBNullIfNothing(promocionCategoria.IdTipoCompraDescuento)))

                                ' IDENTITY_INSERT is switched on for PromocionCategoria only for
                                ' the span of this one statement.
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCategoria] ON")
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCategoria] OFF")

                                contextTransaction.Commit()
                            End Using
                        Else
                            ' The update finds its row by IdPromocionCategoria alone and rewrites
                            ' IdPromocion, IdCategoria and IdTipoCompraDescuento.
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlActualizarArchivo As String = ""
                                sqlActualizarArchivo = <sql>UPDATE [PromocionCategoria]
                                                       SET [IdPromocion] = @IdPromocion
                                                          ,[IdCategoria] = @IdCategoria
                                                          ,[IdTipoCompraDescuento] = @IdTipoCompraDescuento
                                                     WHERE IdPromocionCategoria = @IdPromocionCategoria</sql>.Value

                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionCategoria.IdPromocion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdCategoria", DBNullIfNothing(promocionCategoria.IdCategoria)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoCompraDescuento", DBNullIfNothing(promocionCategoria.IdTipoCompraDescuento)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocionCategoria", DBNullIfNothing(promocionCategoria.IdPromocionCategoria)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCategoria] ON")
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCategoria] OFF")

                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        ' The next run asks again from the same date. Entries that did succeed
                        ' this time then take the update path instead of failing on the key.
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionCategoria: {promocionCategoria.IdPromocionCategoria} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionCategoria: {promocionCategoria.IdPromocionCategoria} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' Products follow the same pattern as categories: clear the rows of listed promotions,
            ' reload what remains, then insert or update each entry. With no products in the
            ' payload, the per-promotion delete above has still removed them.
            If allPromocionSync.AllPromocionProducto.Count > 0 Then
                ' The id list is rebuilt from AllPromocion and does not depend on which promotions
                ' were written successfully, so a promotion that failed above still has its
                ' products written here.
                Dim allIdsPromocion = (From c In allPromocionSync.AllPromocion
                                       Select c.IdPromocion).Distinct.ToList

                ' As with categories, the raw per-promotion delete above has normally removed
                ' these rows already, so this query usually returns none.
                Dim allPromocionProductoDB = (From c In _context.PromocionProducto
                                              Where allIdsPromocion.Contains(c.IdPromocion)
                                              Select c).ToList

                _context.PromocionProducto.RemoveRange(allPromocionProductoDB)
                ' The removals commit here, before any product entry is written, so they stay even
                ' if every entry in the loop fails.
                _context.SaveChanges()

                ' The whole table is read into memory, and each lookup in the loop is a linear
                ' scan of it. With 10,000 rows and 500 payload entries that is about 5,000,000
                ' comparisons.
                Dim otroAllPromocionProductoDB = (From c In _context.PromocionProducto
                                                  Select c).ToList

                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllPromocionProducto.Count
                For Each promocionProducto In allPromocionSync.AllPromocionProducto
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} productos de las promociones ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    Try
                        ' Matching works as for categories: by own id, or by the same promotion
                        ' and product.
                        Dim promocionProductoDB = (From a In otroAllPromocionProductoDB
                                                   Where a.IdPromocionProducto = promocionProducto.IdPromocionProducto Or (a.IdPromocion = promocionProducto.IdPromocion And a.IdProducto = promocionProducto.IdProducto)
                                                   Select a).SingleOrDefault
                        ' An entry is inserted when no remaining row has its id or the same
                        ' IdPromocion and IdProducto pair.
                        If promocionProductoDB Is Nothing Then
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [PromocionProducto]
                                                       ([IdPromocionProducto]
                                                       ,[IdPromocion]
                                                       ,[IdProducto]
                                                       ,[CodigoProducto]
                                                       ,[IdTipoCompraDescuento])
                                                 VALUES
                                                       (@IdPromocionProducto
                                                       ,@IdPromocion
                                                       ,@IdProducto
                                                       ,@CodigoProducto
                                                       ,@IdTipoCompraDescuento)</sql>.Value

                                ' Five values, in the INSERT's column order: key, promotion,
                                ' product, CodigoProducto and IdTipoCompraDescuento.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocionProducto", DBNullIfNothing(promocionProducto.IdPromocionProducto)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionProducto.IdPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdProducto", DBNullIfNothing(promocionProducto.IdProducto)))
                                ' CodigoProducto is stored as the server sent it. Nothing here
                                ' checks it against IdProducto.
                                paramsInsertarArchivo.Add(New SqlParameter("@CodigoProducto", DBNullIfNothing(promocionProducto.CodigoProducto)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoCompraDescuento", DBNullIfNothing(promocionProducto.IdTipoCompraDescuento)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionProducto] ON")
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionProducto] OFF")

                                contextTransaction.Commit()
                            End Using
                        Else
                            ' Updates find their row by IdPromocionProducto and rewrite the other
                            ' four columns, IdPromocion included.
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlActualizarArchivo As String = ""
                                sqlActualizarArchivo = <sql>UPDATE [PromocionProducto]
                                                       SET [IdPromocion] = @IdPromocion
                                                          ,[IdProducto] = @IdProducto
                                                          ,[CodigoProducto] = @CodigoProducto
                                                          ,[IdTipoCompraDescuento] = @IdTipoCompraDescuento
                                                     WHERE IdPromocionProducto = @IdPromocionProducto</sql>.Value

                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionProducto.IdPromocion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdProducto", DBNullIfNothing(promocionProducto.IdProducto)))
                                paramsActualizarArchivo.Add(New SqlParameter("@CodigoProducto", DBNullIfNothing(promocionProducto.CodigoProducto)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoCompraDescuento", DBNullIfNothing(promocionProducto.IdTipoCompraDescuento)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocionProducto", DBNullIfNothing(promocionProducto.IdPromocionProducto)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionProducto] ON")
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionProducto] OFF")

                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionProducto: {promocionProducto.IdPromocionProducto} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionProducto: {promocionProducto.IdPromocionProducto} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' Segments are cleared only here, and only when the payload sends at least one
            ' segment. If it sends none, the old segments of the listed promotions remain.
            If allPromocionSync.AllPromocionSegmento.Count > 0 Then
                ' Segments have no per-promotion raw delete above, so unlike categories, products
                ' and branches, this is the step that actually clears them.
                Dim allIdsPromocion = (From c In allPromocionSync.AllPromocion
                                       Select c.IdPromocion).Distinct.ToList

                Dim allPromocionSegmentoDB = (From c In _context.PromocionSegmento
                                              Where allIdsPromocion.Contains(c.IdPromocion)
                                              Select c).ToList

                _context.PromocionSegmento.RemoveRange(allPromocionSegmentoDB)
                ' The segment deletes commit here, before the loop. If every segment entry then
                ' fails, the listed promotions end up with no segments.
                _context.SaveChanges()

                Dim otroAllPromocionSegmentoDB = (From s In _context.PromocionSegmento
                                                  Select s).ToList

                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllPromocionSegmento.Count
                ' Each segment entry is written in its own transaction, in payload order.
                For Each promocionSegmento In allPromocionSync.AllPromocionSegmento
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} segmentos de promociones ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    Try
                        ' Matching works as for categories: by own id, or by the same promotion
                        ' and segment type.
                        Dim promocionSegmentoDB = (From a In otroAllPromocionSegmentoDB
                                                   Where a.IdPromocionSegmento = promocionSegmento.IdPromocionSegmento Or (a.IdPromocion = promocionSegmento.IdPromocion And a.IdTipoSegmento = promocionSegmento.IdTipoSegmento)
                                                   Select a).SingleOrDefault

                        ' An entry is inserted when no remaining row shares its id or its
                        ' IdPromocion and IdTipoSegmento pair.
                        If promocionSegmentoDB Is Nothing Then
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [PromocionSegmento]
                                                       ([IdPromocionSegmento]
                                                       ,[IdPromocion]
                                                       ,[IdTipoSegmento]
                                                       ,[IdTipoCompraDescuento])
                                                 VALUES
                                                       (@IdPromocionSegmento
                                                       ,@IdPromocion
                                                       ,@IdTipoSegmento
                                                       ,@IdTipoCompraDescuento)</sql>.Value

                                ' Key first, then promotion, segment type and
                                ' IdTipoCompraDescuento, in the INSERT's order.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocionSegmento", DBNullIfNothing(promocionSegmento.IdPromocionSegmento)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionSegmento.IdPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoSegmento", DBNullIfNothing(promocionSegmento.IdTipoSegmento)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdTipoCompraDescuento", DBNullIfNothing(promocionSegmento.IdTipoCompraDescuento)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSegmento] ON")
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSegmento] OFF")

                                contextTransaction.Commit()
                            End Using
                        Else
                            ' The update finds its row by IdPromocionSegmento and rewrites the
                            ' three other columns.
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlActualizarArchivo As String = ""
                                sqlActualizarArchivo = <sql>UPDATE [PromocionSegmento]
                                                       SET [IdPromocion] = @IdPromocion
                                                          ,[IdTipoSegmento] = @IdTipoSegmento
                                                          ,[IdTipoCompraDescuento] = @IdTipoCompraDescuento
                                                     WHERE IdPromocionSegmento = @IdPromocionSegmento</sql>.Value

                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionSegmento.IdPromocion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoSegmento", DBNullIfNothing(promocionSegmento.IdTipoSegmento)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdTipoCompraDescuento", DBNullIfNothing(promocionSegmento.IdTipoCompraDescuento)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocionSegmento", DBNullIfNothing(promocionSegmento.IdPromocionSegmento)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSegmento] ON")
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSegmento] OFF")

                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionSegmento: {promocionSegmento.IdPromocionSegmento} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionSegmento: {promocionSegmento.IdPromocionSegmento} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' Branch rows of listed promotions were already deleted per promotion above, so this
            ' removal usually finds nothing left to remove.
            If allPromocionSync.AllPromocionSucursal.Count > 0 Then
                ' With no branch entries in the payload this section is skipped, yet the listed
                ' promotions have already lost their branches to the per-promotion delete above.
                Dim allIdsPromocion = (From c In allPromocionSync.AllPromocion
                                       Select c.IdPromocion).Distinct.ToList

                Dim allPromocionSucursalDB = (From c In _context.PromocionSucursal
                                              Where allIdsPromocion.Contains(c.IdPromocion)
                                              Select c).ToList

                _context.PromocionSucursal.RemoveRange(allPromocionSucursalDB)
                _context.SaveChanges()

                ' Rows of promotions not in this payload remain in this list, and they are the
                ' rows the pair match can find.
                Dim otroAllPromocionSucursalDB = (From c In _context.PromocionSucursal
                                                  Select c).ToList

                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllPromocionSucursal.Count
                For Each promocionSucursal In allPromocionSync.AllPromocionSucursal
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} sucursales por promoción ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    Try
                        ' Matching works as for categories: by own id, or by the same promotion
                        ' and branch.
                        Dim promocionSucursalDB = (From a In otroAllPromocionSucursalDB
                                                   Where a.IdPromocionSucursal = promocionSucursal.IdPromocionSucursal Or (a.IdPromocion = promocionSucursal.IdPromocion And a.IdSucursal = promocionSucursal.IdSucursal)
                                                   Select a).SingleOrDefault

                        ' An entry is inserted when no remaining row has its IdPromocionSucursal
                        ' or the same IdPromocion and IdSucursal. For a listed promotion that is
                        ' normally every entry, since its branches were deleted.
                        If promocionSucursalDB Is Nothing Then
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [PromocionSucursal]
                                                       ([IdPromocionSucursal]
                                                       ,[IdPromocion]
                                                       ,[IdSucursal])
                                                 VALUES
                                                       (@IdPromocionSucursal
                                                       ,@IdPromocion
                                                       ,@IdSucursal)</sql>.Value

                                ' Three values: key, promotion and branch.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocionSucursal", DBNullIfNothing(promocionSucursal.IdPromocionSucursal)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionSucursal.IdPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(promocionSucursal.IdSucursal)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSucursal] ON")
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSucursal] OFF")

                                contextTransaction.Commit()
                            End Using
                        Else
                            ' Both IdPromocion and IdSucursal are rewritten, so an update by
                            ' IdPromocionSucursal can move a row to another promotion or branch.
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlActualizarArchivo As String = ""
                                sqlActualizarArchivo = <sql>UPDATE [PromocionSucursal]
                                                       SET [IdPromocion] = @IdPromocion
                                                          ,[IdSucursal] = @IdSucursal
                                                     WHERE IdPromocionSucursal = @IdPromocionSucursal</sql>.Value

                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionSucursal.IdPromocion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(promocionSucursal.IdSucursal)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocionSucursal", DBNullIfNothing(promocionSucursal.IdPromocionSucursal)))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSucursal] ON")
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionSucursal] OFF")

                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionSucursal: {promocionSucursal.IdPromocionSucursal} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionSucursal: {promocionSucursal.IdPromocionSucursal} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If

            ' Codes are cleared only here, and only when the payload sends at least one code. If
            ' it sends none, the old codes of the listed promotions remain.
            If allPromocionSync.AllPromocionCodigo.Count > 0 Then
                ' The id list is taken from AllPromocion again. Codes of promotions not in this
                ' payload are never deleted here, only matched.
                Dim allIdsPromocion = (From c In allPromocionSync.AllPromocion
                                       Select c.IdPromocion).Distinct.ToList

                ' VB's And here does not short-circuit. EF translates it into an SQL AND alongside
                ' the IN list, and the Sync test becomes IS NOT NULL.
                Dim allPromocionCodigoDB = (From c In _context.PromocionCodigo
                                            Where allIdsPromocion.Contains(c.IdPromocion) And c.Sync IsNot Nothing
                                            Select c).ToList

                ' Codes of promotions in this payload are removed here unless their Sync is null,
                ' that is, not yet uploaded. Those stay, and the Sync guard in the UPDATE below
                ' leaves them as they are.
                _context.PromocionCodigo.RemoveRange(allPromocionCodigoDB)
                ' The removal commits before any code is written, so codes that then fail to
                ' insert stay absent locally until a later run.
                _context.SaveChanges()

                ' This reload still holds the unsynced codes of listed promotions. A payload code
                ' with the same id, or the same promotion and Codigo text, therefore takes the
                ' update path, where the Sync guard leaves the local row unchanged and no second
                ' row is inserted.
                Dim otroAllPromocionCodigoDB = (From c In _context.PromocionCodigo
                                                Select c).ToList

                Dim iCont As Integer = 0
                Dim iTotal As Integer = allPromocionSync.AllPromocionCodigo.Count
                For Each promocionCodigo In allPromocionSync.AllPromocionCodigo
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} codigos de promoción ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    Try
                        ' A local code matches by its own id, or by the same promotion and code
                        ' text.
                        Dim promocionCodigoDB = (From a In otroAllPromocionCodigoDB
                                                 Where a.IdPromocionCodigo = promocionCodigo.IdPromocionCodigo Or (a.IdPromocion = promocionCodigo.IdPromocion And a.Codigo = promocionCodigo.Codigo)
                                                 Select a).SingleOrDefault

                        ' A code found neither by id nor by text is inserted with its server id
                        ' and marked as synced.
                        If promocionCodigoDB Is Nothing Then
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlInsertarArchivo As String = ""
                                sqlInsertarArchivo = <sql>INSERT INTO [PromocionCodigo]
                                                       ([IdPromocionCodigo]
                                                        ,[IdPromocion]
                                                        ,[Codigo]
                                                        ,[IdSucursal]
                                                        ,[Usado]
                                                        ,[FechaUso]
                                                        ,[UsuarioUso]
                                                        ,[FechaCreacion]
                                                        ,[UsuarioCreacion]
                                                        ,[FechaEdicion]
                                                        ,[UsuarioEdicion]
                                                        ,[Sync]
                                                        ,[FechaSync])
                                                 VALUES
                                                       (@IdPromocionCodigo
                                                        ,@IdPromocion
                                                        ,@Codigo
                                                        ,@IdSucursal
                                                        ,@Usado
                                                        ,@FechaUso
                                                        ,@UsuarioUso
                                                        ,@FechaCreacion
                                                        ,@UsuarioCreacion
                                                        ,@FechaEdicion
                                                        ,@UsuarioEdicion
                                                        ,@Sync
                                                        ,@FechaSync)</sql>.Value

                                ' Thirteen columns. Eleven come from the payload, and the last
                                ' two, Sync and FechaSync, are set locally.
                                Dim paramsInsertarArchivo As New List(Of SqlParameter)
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocionCodigo", DBNullIfNothing(promocionCodigo.IdPromocionCodigo)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionCodigo.IdPromocion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@Codigo", DBNullIfNothing(promocionCodigo.Codigo)))
                                paramsInsertarArchivo.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(promocionCodigo.IdSucursal)))
                                ' Usado, FechaUso and UsuarioUso take the server's values, so the
                                ' server's record of use is what gets stored.
                                paramsInsertarArchivo.Add(New SqlParameter("@Usado", DBNullIfNothing(promocionCodigo.Usado)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaUso", DBNullIfNothing(promocionCodigo.FechaUso)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioUso", DBNullIfNothing(promocionCodigo.UsuarioUso)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(promocionCodigo.FechaCreacion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(promocionCodigo.UsuarioCreacion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(promocionCodigo.FechaEdicion)))
                                paramsInsertarArchivo.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(promocionCodigo.UsuarioEdicion)))
                                ' Codes written here get Sync = 1, with this machine's current
                                ' time as FechaSync.
                                paramsInsertarArchivo.Add(New SqlParameter("@Sync", True))
                                ' Now is local time, not UTC, and it is read separately for each
                                ' code, so codes written in one run carry slightly different
                                ' FechaSync values.
                                paramsInsertarArchivo.Add(New SqlParameter("@FechaSync", Now))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCodigo] ON")
                                _context.Database.ExecuteSqlCommand(sqlInsertarArchivo, paramsInsertarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCodigo] OFF")

                                contextTransaction.Commit()
                            End Using
                        Else
                            Using contextTransaction = _context.Database.BeginTransaction
                                Dim sqlActualizarArchivo As String = ""
                                sqlActualizarArchivo = <sql>UPDATE [PromocionCodigo]
                                                       SET  [IdPromocion] = @IdPromocion
                                                        ,[Codigo] = @Codigo
                                                        ,[IdSucursal] = @IdSucursal
                                                        ,[Usado] = @Usado
                                                        ,[FechaUso] = @FechaUso
                                                        ,[UsuarioUso] = @UsuarioUso
                                                        ,[FechaCreacion] = @FechaCreacion
                                                        ,[UsuarioCreacion] = @UsuarioCreacion
                                                        ,[FechaEdicion] = @FechaEdicion
                                                        ,[UsuarioEdicion] = @UsuarioEdicion
                                                        ,[Sync] = @Sync
                                                        ,[FechaSync] = @FechaSync
                                                     WHERE [IdPromocionCodigo] = @IdPromocionCodigo 
                                                        AND [SYNC] IS NOT NULL</sql>.Value

                                ' Eleven payload values plus the locally set Sync and FechaSync.
                                ' Codigo is among the rewritten columns, so a code's text can
                                ' change under the same id.
                                Dim paramsActualizarArchivo As New List(Of SqlParameter)
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocion", DBNullIfNothing(promocionCodigo.IdPromocion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Codigo", DBNullIfNothing(promocionCodigo.Codigo)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdSucursal", DBNullIfNothing(promocionCodigo.IdSucursal)))
                                paramsActualizarArchivo.Add(New SqlParameter("@Usado", DBNullIfNothing(promocionCodigo.Usado)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaUso", DBNullIfNothing(promocionCodigo.FechaUso)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioUso", DBNullIfNothing(promocionCodigo.UsuarioUso)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(promocionCodigo.FechaCreacion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(promocionCodigo.UsuarioCreacion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(promocionCodigo.FechaEdicion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(promocionCodigo.UsuarioEdicion)))
                                paramsActualizarArchivo.Add(New SqlParameter("@IdPromocionCodigo", DBNullIfNothing(promocionCodigo.IdPromocionCodigo)))
                                ' Sync is bound as True, so an updated row stays marked as synced,
                                ' with FechaSync moved to the current local time.
                                paramsActualizarArchivo.Add(New SqlParameter("@Sync", True))
                                paramsActualizarArchivo.Add(New SqlParameter("@FechaSync", Now))

                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCodigo] ON")
                                ' When the guard excludes the row or the id is absent, the UPDATE
                                ' affects zero rows and raises no error. Such codes are neither
                                ' logged nor counted as failures.
                                _context.Database.ExecuteSqlCommand(sqlActualizarArchivo, paramsActualizarArchivo.ToArray)
                                _context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [PromocionCodigo] OFF")

                                contextTransaction.Commit()
                            End Using
                        End If
                    Catch ex As Exception
                        TieneError = True
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionCodigo: {promocionCodigo.IdPromocionCodigo} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> IdPromocionCodigo: {promocionCodigo.IdPromocionCodigo} >> {ex.Message}")
                        End If
                    End Try
                Next
            End If
            ' Anything the image step throws outside the per-file Catch is discarded, so images
            ' never stop the sync from being stamped below.
            Try

                'Descarga de archivos de promociones
                Dim strUrls = (From a In allPromocionSync.AllPromocion
                               Where a.UrlImagenPoS IsNot Nothing
                               Select a.UrlImagenPoS).Union(
                               (From a In allPromocionSync.AllPromocion
                                Where a.UrlImagenWeb IsNot Nothing
                                Select a.UrlImagenWeb)).Distinct.ToList

                ' The counts shown here are of distinct image names, not of promotions, so two
                ' promotions sharing one image count once.
                Dim iCont As Integer = 0
                ' With no image names, the loop does not run, so the percentage never divides by
                ' zero.
                Dim iTotal As Integer = strUrls.Count
                ' The names come from every promotion in the payload, including those whose row
                ' write failed above. Union compares them as ordinal, case-sensitive strings, so
                ' two names differing only in case are both fetched to the same Windows path, and
                ' the second download overwrites the first.
                For Each item In strUrls
                    iCont += 1
                    Dim porcentaje As Double
                    porcentaje = (iCont / iTotal) * 100
                    Me.lblTimer.Text = $"{FormatNumber(iCont, 0, TriState.False, TriState.False, TriState.True)} de {FormatNumber(iTotal, 0, TriState.False, TriState.False, TriState.True)} archivos de imágenes de promociones ({String.Format("{0:00}", porcentaje)}%)"
                    Application.DoEvents()
                    ' The name is appended to the URL exactly as the server sent it.
                    Dim urlRemoteFile = $"{_webAPIUrl}/images/promociones/{item}"
                    ' This inner Try catches each file's failure, the path check included, so one
                    ' bad name is logged and the next image is still fetched.
                    Try
                        ' The destination folder is fixed and must already exist, because
                        ' DownloadFile does not create folders.
                        Dim carpetaImagenes = System.IO.Path.GetFullPath("C:\www\pos\webapi\images\promociones\")
                        ' Combine followed by GetFullPath resolves ".." and rooted names.
                        ' "..\x.png" becomes "C:\www\pos\webapi\images\x.png". A rooted name such
                        ' as "D:\x.png" replaces the folder entirely. Both fail the prefix check
                        ' and are logged without downloading. The folder path ends in a backslash,
                        ' so a sibling folder such as "promociones2" cannot pass the check.
                        Dim rutaLocal = System.IO.Path.GetFullPath(System.IO.Path.Combine(carpetaImagenes, item))
                        ' A name of "oferta.png" resolves to
                        ' "C:\www\pos\webapi\images\promociones\oferta.png", which starts with the
                        ' folder path and is downloaded. The comparison ignores case, as Windows
                        ' does for paths.
                        If Not rutaLocal.StartsWith(carpetaImagenes, StringComparison.OrdinalIgnoreCase) Then
                            ' The Catch just below takes this exception and only logs it. It does
                            ' not set TieneError, so a rejected name never holds back the sync
                            ' date.
                            Throw New ArgumentException($"El nombre de archivo queda fuera de la carpeta de imágenes: {item}")
                        End If
                        ' The image request is a plain GET built from _webAPIUrl and the name,
                        ' with no token appended, unlike the data request above.
                        Dim _WebClient As New System.Net.WebClient()
                        ' DownloadFile overwrites a file of the same name, so every run refreshes
                        ' the images of the promotions it received.
                        _WebClient.DownloadFile(New Uri(urlRemoteFile), rutaLocal)
                    Catch ex As Exception
                        ' The message carries the full remote URL rather than the local path, so a
                        ' rejected or unavailable name can be matched to the promotion that sent
                        ' it.
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> Imagen: {urlRemoteFile} >> {ex.InnerException.InnerException.Message}")
                        Else
                            Me.LlenarTxtMsg($"Get >> Promociones >> ERROR >> Imagen: {urlRemoteFile} >> {ex.Message}")
                        End If
                    End Try
                Next

            Catch ex As Exception

            End Try

            ' The date advances only when no row above failed, so a failed row is requested again.
            If Not TieneError Then Me.SyncItemSaveUpdate("Promociones")

            ' The counts are joined by colons in the order promotions, products, categories,
            ' segments, branches, for example "12:40:5:3:8". They are counts as received, not as
            ' saved. Files, types and codes are not included.
            Return $"{allPromocionSync.AllPromocion.Count}:{allPromocionSync.AllPromocionProducto.Count}:{allPromocionSync.AllPromocionCategoria.Count}:{allPromocionSync.AllPromocionSegmento.Count}:{allPromocionSync.AllPromocionSucursal.Count}"

        End Using

    End Function


End Class
