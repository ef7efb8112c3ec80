' Downloads the buy-sell transfer headers and their product lines for the active branch from the
' web API, then writes each one into the local database with raw SQL. The download asks for
' everything changed since two days before the last recorded sync. Headers are written first, then
' lines. A row is inserted when its Id is not stored locally, and overwritten only while its
' header's local status is not "REC". Each row gets its own transaction and its own error handler,
' so a failing row is logged and skipped. Once both phases finish, the sync marker is saved and
' the received counts are returned.
Imports System.Data.Entity
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    ''' <summary>
    ''' Returns the counts of headers and lines received from the server as "headers:lines", for
    ''' example 3 headers and 7 lines give "3:7". The only await is the HTTP download. Progress is
    ''' shown on lblTimer, and messages go to the log through LlenarTxtMsg. Any failure outside the
    ''' per-row handlers reaches the caller.
    ''' </summary>
    Private Async Function GetTraspasosCV() As Task(Of String)

        Try

            ' One context serves the whole run: the Sync lookup, both snapshots, the status query
            ' and every raw SQL command. It is disposed at End Using, after the return value has
            ' been built.
            Using dbContext As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities

                ' DoEvents lets the label repaint before the blocking database work starts;
                ' without it the text would not show until the first await.
                Me.lblTimer.Text = "Sincronizando...."
                Application.DoEvents()

                '########################################################################################
                '## TraspasoCV
                '########################################################################################
                Dim LastSyncTraspasoCV = (From a In dbContext.Sync
                          Where a.IdSync = "TraspasosCV"
                          Select a.FechaUpdate).DefaultIfEmpty.Max

                ' When Sync has no "TraspasosCV" row, the Max over the empty sequence is Nothing.
                ' Falling back to 1 January 1900 makes a first run request the whole history.
                If (LastSyncTraspasoCV Is Nothing) Then
                    LastSyncTraspasoCV = New DateTime(1900, 1, 1)
                End If

                ' Keeps only the date part of the last sync and steps back two days. A sync at
                ' 15:40 on the 10th gives midnight on the 8th. Rows near the boundary are fetched
                ' again, and the exists check below turns those repeats into updates or skips.
                Dim fechaDesde As DateTime = New DateTime(Convert.ToDateTime(LastSyncTraspasoCV).Year, Convert.ToDateTime(LastSyncTraspasoCV).Month, Convert.ToDateTime(LastSyncTraspasoCV).Day).AddDays(-2)

                ' The start date and branch become the last two path segments of the request URL.
                Dim fromDate As String = DateTimeToWebAPI(fechaDesde)
                Dim IdSucursal As String = GetSucursalActiva()

                ' The logged URL leaves out the token; the token is appended as one more path
                ' segment only in the actual request below.
                Dim postURL As String = _webAPIUrl & "/sync/getAllTraspasosCV/" & IdSucursal & "/" & fromDate
                LlenarTxtMsg("Get >> Traspasos Compra-Venta >> " & postURL)

                ' Flurl's WithTimeout takes seconds, so the download may run for up to 30 minutes.
                ' GetJsonAsync deserializes the body into the sync model. A failed or non-success
                ' response throws here, before any row is written, and the error reaches the outer
                ' handler.
                Dim _AllTraspasoCVSyncModel As AllTraspasoCVSyncModel = Await (postURL & "/" & _token).WithTimeout(1800).GetJsonAsync(Of AllTraspasoCVSyncModel)()

                ' An empty header list skips only this phase; the product phase below still runs
                ' on its own list.
                If (_AllTraspasoCVSyncModel.AllTraspasoCV.Count > 0) Then

                    ' Every local header is loaded once, so each incoming row is matched in memory
                    ' instead of by a query. The list is not refreshed by the raw inserts below.
                    ' If the payload holds the same Id twice, both copies are seen as new, the
                    ' second insert fails, and that failure is logged.
                    Dim AllTraspasoCV = (From c In dbContext.TraspasoCV Select c).ToList

                    Dim I As Integer = 0
                    ' Total is the number of headers received, used only for the progress text.
                    Dim Total As Integer = _AllTraspasoCVSyncModel.AllTraspasoCV.Count
                    Dim P As Double
                    For Each TraspasoCVSyncModel As TraspasoCVSyncModel In _AllTraspasoCVSyncModel.AllTraspasoCV

                        I += 1

                        ' Percentage of rows reached so far. I=1 of Total=20 gives 5, shown as
                        ' "05" by the "{0:00}" format; the last row gives 100.
                        P = (I / Total) * 100
                        ' FormatNumber is called with no decimals and group separators, so 1234
                        ' shows with the current culture's thousands separator.
                        Me.lblTimer.Text = FormatNumber(I, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(Total, 0, TriState.False, TriState.False, TriState.True) & " traspasos (" & String.Format("{0:00}", P) & "%)"

                        ' Processes pending window messages on every row so the progress label
                        ' repaints during long runs.
                        Application.DoEvents()

                        ' A per-row handler keeps one bad record from stopping the loop; the error
                        ' is logged with the record's Id.
                        Try

                            ' Matches on IdTraspasoCV against the snapshot. SingleOrDefault throws
                            ' if the snapshot has two rows with that Id, and the per-row handler
                            ' logs it.
                            Dim TraspasoCV As TraspasoCV = (From a In AllTraspasoCV Where a.IdTraspasoCV = TraspasoCVSyncModel.IdTraspasoCV Select a).SingleOrDefault

                            If (TraspasoCV Is Nothing) Then

                                ' The three statements run in one transaction on the context's
                                ' connection, so the session-level IDENTITY_INSERT setting applies
                                ' to the insert. If anything throws before Commit, disposing the
                                ' transaction rolls it back.
                                Using dbTransaction As DbContextTransaction = dbContext.Database.BeginTransaction()

                                    Dim sql As String = "INSERT INTO [TraspasoCV]
                                                   ([IdTraspasoCV]
                                                    ,[FechaTraspaso]
                                                    ,[IdAlmacenOrigen]
                                                    ,[IdAlmacenDestino]
                                                    ,[IdSucursal]
                                                    ,[IdStatus]
                                                    ,[SAPStockTransferDocNum]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion]
                                                    ,[FechaEdicion]
                                                    ,[UsuarioEdicion]
                                                    ,[FechaRecepcion]
                                                    ,[UsuarioRecepcion])
                                             VALUES
                                                   (@IdTraspasoCV
                                                    ,@FechaTraspaso
                                                    ,@IdAlmacenOrigen
                                                    ,@IdAlmacenDestino
                                                    ,@IdSucursal
                                                    ,@IdStatus
                                                    ,@SAPStockTransferDocNum
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion
                                                    ,@FechaEdicion
                                                    ,@UsuarioEdicion
                                                    ,@FechaRecepcion
                                                    ,@UsuarioRecepcion)"

                                    ' Parameters are matched to the SQL by name, so their order in
                                    ' the list does not matter.
                                    Dim arParms As New List(Of SqlClient.SqlParameter)
                                    arParms.Add(New SqlClient.SqlParameter("@IdTraspasoCV", DBNullIfNothing(TraspasoCVSyncModel.IdTraspasoCV)))
                                    arParms.Add(New SqlClient.SqlParameter("@FechaTraspaso", DBNullIfNothing(TraspasoCVSyncModel.FechaTraspaso)))
                                    arParms.Add(New SqlClient.SqlParameter("@IdAlmacenOrigen", DBNullIfNothing(TraspasoCVSyncModel.IdAlmacenOrigen)))
                                    arParms.Add(New SqlClient.SqlParameter("@IdAlmacenDestino", DBNullIfNothing(TraspasoCVSyncModel.IdAlmacenDestino)))
                                    arParms.Add(New SqlClient.SqlParameter("@IdSucursal", DBNullIfNothing(TraspasoCVSyncModel.IdSucursal)))
                                    arParms.Add(New SqlClient.SqlParameter("@IdStatus", DBNullIfNothing(TraspasoCVSyncModel.IdStatus)))
                                    arParms.Add(New SqlClient.SqlParameter("@SAPStockTransferDocNum", DBNullIfNothing(TraspasoCVSyncModel.SAPStockTransferDocNum)))
                                    arParms.Add(New SqlClient.SqlParameter("@FechaCreacion", DBNullIfNothing(TraspasoCVSyncModel.FechaCreacion)))
                                    arParms.Add(New SqlClient.SqlParameter("@UsuarioCreacion", DBNullIfNothing(TraspasoCVSyncModel.UsuarioCreacion)))
                                    arParms.Add(New SqlClient.SqlParameter("@FechaEdicion", DBNullIfNothing(TraspasoCVSyncModel.FechaEdicion)))
                                    arParms.Add(New SqlClient.SqlParameter("@UsuarioEdicion", DBNullIfNothing(TraspasoCVSyncModel.UsuarioEdicion)))
                                    arParms.Add(New SqlClient.SqlParameter("@FechaRecepcion", DBNullIfNothing(TraspasoCVSyncModel.FechaRecepcion)))
                                    arParms.Add(New SqlClient.SqlParameter("@UsuarioRecepcion", DBNullIfNothing(TraspasoCVSyncModel.UsuarioRecepcion)))

                                    ' IDENTITY_INSERT ON lets the server's IdTraspasoCV be stored
                                    ' as the key, so local Ids match the server's. SQL Server
                                    ' allows only one table per session to have it on, so it is
                                    ' switched off again before commit.
                                    dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCV] ON")
                                    dbContext.Database.ExecuteSqlCommand(sql, arParms.ToArray)
                                    dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCV] OFF")

                                    dbTransaction.Commit()

                                End Using

                            Else

                                ' The status checked is the locally stored one from the snapshot,
                                ' not the incoming one. Once a header is "REC" locally, later
                                ' server changes to it are ignored.
                                If (TraspasoCV.IdStatus <> "REC") Then

                                    Using dbTransaction As DbContextTransaction = dbContext.Database.BeginTransaction()

                                        ' Every column except the key is overwritten with the
                                        ' server's values, including the creation fields.
                                        Dim sql As String = "UPDATE [TraspasoCV]
                                                 SET [FechaTraspaso] = @FechaTraspaso
                                                    ,[IdAlmacenOrigen] = @IdAlmacenOrigen
                                                    ,[IdAlmacenDestino] = @IdAlmacenDestino
                                                    ,[IdSucursal] = @IdSucursal
                                                    ,[IdStatus] = @IdStatus
                                                    ,[SAPStockTransferDocNum] = @SAPStockTransferDocNum
                                                    ,[FechaCreacion] = @FechaCreacion
                                                    ,[UsuarioCreacion] = @UsuarioCreacion
                                                    ,[FechaEdicion] = @FechaEdicion
                                                    ,[UsuarioEdicion] = @UsuarioEdicion
                                                    ,[FechaRecepcion] = @FechaRecepcion
                                                    ,[UsuarioRecepcion] = @UsuarioRecepcion
                                                 WHERE [IdTraspasoCV] = @IdTraspasoCV"

                                        ' The key parameter goes last only for readability; it
                                        ' feeds the WHERE clause by name.
                                        Dim arParms As New List(Of SqlClient.SqlParameter)
                                        arParms.Add(New SqlClient.SqlParameter("@FechaTraspaso", DBNullIfNothing(TraspasoCVSyncModel.FechaTraspaso)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdAlmacenOrigen", DBNullIfNothing(TraspasoCVSyncModel.IdAlmacenOrigen)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdAlmacenDestino", DBNullIfNothing(TraspasoCVSyncModel.IdAlmacenDestino)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdSucursal", DBNullIfNothing(TraspasoCVSyncModel.IdSucursal)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdStatus", DBNullIfNothing(TraspasoCVSyncModel.IdStatus)))
                                        arParms.Add(New SqlClient.SqlParameter("@SAPStockTransferDocNum", DBNullIfNothing(TraspasoCVSyncModel.SAPStockTransferDocNum)))
                                        arParms.Add(New SqlClient.SqlParameter("@FechaCreacion", DBNullIfNothing(TraspasoCVSyncModel.FechaCreacion)))
                                        arParms.Add(New SqlClient.SqlParameter("@UsuarioCreacion", DBNullIfNothing(TraspasoCVSyncModel.UsuarioCreacion)))
                                        arParms.Add(New SqlClient.SqlParameter("@FechaEdicion", DBNullIfNothing(TraspasoCVSyncModel.FechaEdicion)))
                                        arParms.Add(New SqlClient.SqlParameter("@UsuarioEdicion", DBNullIfNothing(TraspasoCVSyncModel.UsuarioEdicion)))
                                        arParms.Add(New SqlClient.SqlParameter("@FechaRecepcion", DBNullIfNothing(TraspasoCVSyncModel.FechaRecepcion)))
                                        arParms.Add(New SqlClient.SqlParameter("@UsuarioRecepcion", DBNullIfNothing(TraspasoCVSyncModel.UsuarioRecepcion)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdTraspasoCV", DBNullIfNothing(TraspasoCVSyncModel.IdTraspasoCV)))

                                        ' The same ON/OFF sequence brackets the update inside the
                                        ' transaction, so the table is switched off before commit
                                        ' just as on the insert path.
                                        dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCV] ON")
                                        dbContext.Database.ExecuteSqlCommand(sql, arParms.ToArray)
                                        dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCV] OFF")

                                        dbTransaction.Commit()

                                    End Using

                                End If

                            End If

                        Catch ex As Exception

                            ' When an exception carries two levels of inner exceptions, the
                            ' innermost of those two is logged, since it usually holds the
                            ' database's own message. Otherwise the top-level message is logged.
                            If (ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing) Then
                                LlenarTxtMsg("Get >> Traspasos Compra-Venta >> ERROR >> IdTraspasoCV: " & TraspasoCVSyncModel.IdTraspasoCV & " >> " & ex.InnerException.InnerException.Message)
                            Else
                                LlenarTxtMsg("Get >> Traspasos Compra-Venta >> ERROR >> IdTraspasoCV: " & TraspasoCVSyncModel.IdTraspasoCV & " >> " & ex.Message)
                            End If

                        End Try

                    Next

                End If

                '########################################################################################
                '## TraspasoCVProducto
                '########################################################################################
                If (_AllTraspasoCVSyncModel.AllTraspasoCVProducto.Count > 0) Then

                    ' The line snapshot is taken after the header phase has finished, as its own
                    ' in-memory lookup table. Headers are written first so that a line's header,
                    ' if it came in this payload, is already stored locally.
                    Dim AllTraspasoCVProducto = (From c In dbContext.TraspasoCVProducto Select c).ToList

                    Dim I As Integer = 0
                    ' Counts the lines received from the server; it drives only the progress text,
                    ' as in the header phase.
                    Dim Total As Integer = _AllTraspasoCVSyncModel.AllTraspasoCVProducto.Count
                    Dim P As Double
                    For Each TraspasoCVProductoSyncModel As TraspasoCVProductoSyncModel In _AllTraspasoCVSyncModel.AllTraspasoCVProducto

                        I += 1

                        P = (I / Total) * 100
                        ' Same progress format as the header phase, counting lines instead of
                        ' headers.
                        Me.lblTimer.Text = FormatNumber(I, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(Total, 0, TriState.False, TriState.False, TriState.True) & " productos del traspaso (" & String.Format("{0:00}", P) & "%)"

                        Application.DoEvents()

                        Try

                            ' Lines are matched on IdTraspasoCVProducto against the line snapshot.
                            ' Duplicate Ids behave as in the header phase: the second insert fails
                            ' and is logged.
                            Dim TraspasoCVProducto As TraspasoCVProducto = (From a In AllTraspasoCVProducto Where a.IdTraspasoCVProducto = TraspasoCVProductoSyncModel.IdTraspasoCVProducto Select a).SingleOrDefault

                            If (TraspasoCVProducto Is Nothing) Then

                                ' Inserts a new line with the server's key, inside its own
                                ' transaction and bracketed by IDENTITY_INSERT for this table.
                                Using dbTransaction As DbContextTransaction = dbContext.Database.BeginTransaction()

                                    Dim sql As String = "INSERT INTO [TraspasoCVProducto]
                                                   ([IdTraspasoCVProducto]
                                                    ,[IdTraspasoCV]
                                                    ,[IdProducto]
                                                    ,[CodigoProducto]
                                                    ,[CantidadTraspaso]
                                                    ,[RecepcionEnSucursal]
                                                    ,[CantidadRecibida]
                                                    ,[FechaRecepcion]
                                                    ,[UsuarioRecepcion])
                                             VALUES
                                                   (@IdTraspasoCVProducto
                                                    ,@IdTraspasoCV
                                                    ,@IdProducto
                                                    ,@CodigoProducto
                                                    ,@CantidadTraspaso
                                                    ,@RecepcionEnSucursal
                                                    ,@CantidadRecibida
                                                    ,@FechaRecepcion
                                                    ,@UsuarioRecepcion)"

                                    Dim arParms As New List(Of SqlClient.SqlParameter)
                                    arParms.Add(New SqlClient.SqlParameter("@IdTraspasoCVProducto", DBNullIfNothing(TraspasoCVProductoSyncModel.IdTraspasoCVProducto)))
                                    arParms.Add(New SqlClient.SqlParameter("@IdTraspasoCV", DBNullIfNothing(TraspasoCVProductoSyncModel.IdTraspasoCV)))
                                    arParms.Add(New SqlClient.SqlParameter("@IdProducto", DBNullIfNothing(TraspasoCVProductoSyncModel.IdProducto)))
                                    arParms.Add(New SqlClient.SqlParameter("@CodigoProducto", DBNullIfNothing(TraspasoCVProductoSyncModel.CodigoProducto)))
                                    arParms.Add(New SqlClient.SqlParameter("@CantidadTraspaso", DBNullIfNothing(TraspasoCVProductoSyncModel.CantidadTraspaso)))
                                    arParms.Add(New SqlClient.SqlParameter("@RecepcionEnSucursal", DBNullIfNothing(TraspasoCVProductoSyncModel.RecepcionEnSucursal)))
                                    arParms.Add(New SqlClient.SqlParameter("@CantidadRecibida", DBNullIfNothing(TraspasoCVProductoSyncModel.CantidadRecibida)))
                                    arParms.Add(New SqlClient.SqlParameter("@FechaRecepcion", DBNullIfNothing(TraspasoCVProductoSyncModel.FechaRecepcion)))
                                    arParms.Add(New SqlClient.SqlParameter("@UsuarioRecepcion", DBNullIfNothing(TraspasoCVProductoSyncModel.UsuarioRecepcion)))

                                    dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCVProducto] ON")
                                    dbContext.Database.ExecuteSqlCommand(sql, arParms.ToArray)
                                    dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCVProducto] OFF")

                                    dbTransaction.Commit()

                                End Using

                            Else

                                ' Reads the header status straight from the database, so it
                                ' includes any change the header phase just made. The header is
                                ' found through the line's locally stored IdTraspasoCV, not the
                                ' incoming one. Single throws when that header row is missing, and
                                ' the per-row handler logs it.
                                Dim Status = (From t In dbContext.TraspasoCV Where t.IdTraspasoCV = TraspasoCVProducto.IdTraspasoCV Select t.IdStatus).Single

                                ' A line whose header is received ("REC") keeps its local values,
                                ' including its received quantity.
                                If (Status <> "REC") Then

                                    Using dbTransaction As DbContextTransaction = dbContext.Database.BeginTransaction()

                                        ' The update can also move a line to another header,
                                        ' because IdTraspasoCV is among the columns it sets.
                                        Dim sql As String = "UPDATE [TraspasoCVProducto]
                                                 SET [IdTraspasoCV] = @IdTraspasoCV
                                                    ,[IdProducto] = @IdProducto
                                                    ,[CodigoProducto] = @CodigoProducto
                                                    ,[CantidadTraspaso] = @CantidadTraspaso
                                                    ,[RecepcionEnSucursal] = @RecepcionEnSucursal
                                                    ,[CantidadRecibida] = @CantidadRecibida
                                                    ,[FechaRecepcion] = @FechaRecepcion
                                                    ,[UsuarioRecepcion] = @UsuarioRecepcion
                                                 WHERE [IdTraspasoCVProducto] = @IdTraspasoCVProducto"

                                        ' Parameters bind by name, with the key last for the WHERE
                                        ' clause.
                                        Dim arParms As New List(Of SqlClient.SqlParameter)
                                        arParms.Add(New SqlClient.SqlParameter("@IdTraspasoCV", DBNullIfNothing(TraspasoCVProductoSyncModel.IdTraspasoCV)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdProducto", DBNullIfNothing(TraspasoCVProductoSyncModel.IdProducto)))
                                        arParms.Add(New SqlClient.SqlParameter("@CodigoProducto", DBNullIfNothing(TraspasoCVProductoSyncModel.CodigoProducto)))
                                        arParms.Add(New SqlClient.SqlParameter("@CantidadTraspaso", DBNullIfNothing(TraspasoCVProductoSyncModel.CantidadTraspaso)))
                                        arParms.Add(New SqlClient.SqlParameter("@RecepcionEnSucursal", DBNullIfNothing(TraspasoCVProductoSyncModel.RecepcionEnSucursal)))
                                        arParms.Add(New SqlClient.SqlParameter("@CantidadRecibida", DBNullIfNothing(TraspasoCVProductoSyncModel.CantidadRecibida)))
                                        arParms.Add(New SqlClient.SqlParameter("@FechaRecepcion", DBNullIfNothing(TraspasoCVProductoSyncModel.FechaRecepcion)))
                                        arParms.Add(New SqlClient.SqlParameter("@UsuarioRecepcion", DBNullIfNothing(TraspasoCVProductoSyncModel.UsuarioRecepcion)))
                                        arParms.Add(New SqlClient.SqlParameter("@IdTraspasoCVProducto", DBNullIfNothing(TraspasoCVProductoSyncModel.IdTraspasoCVProducto)))

                                        ' The same ON/OFF sequence brackets the line update inside
                                        ' its transaction before commit.
                                        dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCVProducto] ON")
                                        dbContext.Database.ExecuteSqlCommand(sql, arParms.ToArray)
                                        dbContext.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [TraspasoCVProducto] OFF")

                                        dbTransaction.Commit()

                                    End Using

                                End If

                            End If

                        Catch ex As Exception

                            ' Same two-level inner-exception logging as the header phase, keyed by
                            ' the line's Id.
                            If (ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing) Then
                                LlenarTxtMsg("Get >> Traspasos Compra-Venta >> ERROR >> IdTraspasoCVProducto: " & TraspasoCVProductoSyncModel.IdTraspasoCVProducto & " >> " & ex.InnerException.InnerException.Message)
                            Else
                                LlenarTxtMsg("Get >> Traspasos Compra-Venta >> ERROR >> IdTraspasoCVProducto: " & TraspasoCVProductoSyncModel.IdTraspasoCVProducto & " >> " & ex.Message)
                            End If

                        End Try

                    Next

                End If

                ' Restores the general label once both loops finish. The "TraspasosCV" sync item
                ' is then saved; this is the key read at the start, so the next run's window
                ' depends on it. It is reached even when individual rows failed, but not when an
                ' exception escaped.
                Me.lblTimer.Text = "Sincronizando...."
                Application.DoEvents()

                '########################################################################################
                '## SyncItem
                '########################################################################################
                SyncItemSaveUpdate("TraspasosCV")

                ' Both counts are of records received, not records applied: rows skipped because
                ' of "REC" status or logged as errors are still counted. Two empty lists give
                ' "0:0".
                Return CStr(_AllTraspasoCVSyncModel.AllTraspasoCV.Count) & ":" & CStr(_AllTraspasoCVSyncModel.AllTraspasoCVProducto.Count)

            End Using

        Catch ex As Exception

            ' Rethrows with the original stack trace. A failed download or context error skips the
            ' sync item update, so the next run asks again from the previous date.
            Throw

        End Try

    End Function

End Class
