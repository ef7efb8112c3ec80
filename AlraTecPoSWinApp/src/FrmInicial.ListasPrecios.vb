' Downloads price lists, their product prices and their branch assignments from the web API and
' mirrors them into the local database behind this form. GetListasPrecios asks the server for the
' changes made since the last recorded sync date for the active branch. It writes each master list
' row by insert or update, keeping the server's identity value. For product and branch rows, it
' first deletes the local rows of every list in the payload and then writes them again. Each row
' is written in its own transaction, and a failed row is logged and flagged rather than stopping
' the run; the sync date moves forward through SyncItemSaveUpdate only when no row failed.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models
Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "ListasPrecios"

    ''' <summary>
    ''' Updates form controls before and after its single await, and uses Application.DoEvents so
    ''' the window repaints during the long loops. Returns the number of received lists and received
    ''' product rows, joined by a colon. Exceptions from the HTTP request or from the bulk deletes
    ''' are not caught here and reach the caller.
    ''' </summary>
    Private Async Function GetListasPrecios() As Task(Of String)
        ' One context serves the whole run: the master, product and branch sections all share it,
        ' and it is disposed when the function returns or throws.
        Using Db As New AlraTecPoSEntities
        ' Set by any per-row failure in any of the three sections; at the end it decides whether
        ' the sync date is advanced.
        Dim TieneError As Boolean = False
        Me.lblTimer.Text = "Sincronizando...."
        Application.DoEvents()

        ' Latest FechaUpdate recorded for the ListasPrecios sync entry. DefaultIfEmpty makes Max
        ' return Nothing instead of throwing when no Sync row exists yet, which is the first-run
        ' case.
        Dim lastDateUpdated As Date? = (From a In Db.Sync
                                        Where a.IdSync = "ListasPrecios"
                                        Select a.FechaUpdate).DefaultIfEmpty.Max
        ' With no earlier sync, a fixed early date is sent so the request covers all changes made
        ' after it.
        If lastDateUpdated Is Nothing Then lastDateUpdated = New Date(1900, 1, 1)
        ' GlobalFunctions.DateTimeToWebAPI turns the date into the text used as a URL path
        ' segment.
        Dim strLastDateUpdated As String = GlobalFunctions.DateTimeToWebAPI(lastDateUpdated)

        Dim rutaSucursal As String = GetSucursalActiva()
        ' URL shape is base/sync/getAllListasPrecios/{branch}/{date}. The token is appended as one
        ' more segment only when the request is made, so the URL logged below does not contain it.
        Dim urlGetAllObjetos As String = Me._webAPIUrl + "/sync/getAllListasPrecios/" + rutaSucursal + "/" + strLastDateUpdated

        LlenarTxtMsg("Get >> Listas de Precios >> " + urlGetAllObjetos)
        ' Flurl's WithTimeout takes seconds, so the request may run up to 30 minutes. The JSON is
        ' deserialized into one model with three collections: lists, list products and list
        ' branches. A network error, a timeout or a non-success HTTP status throws out of the
        ' function before any row is written, and the sync date is left unchanged.
        Dim AllListaPrecio As AllListaPrecioSyncModel = Await (urlGetAllObjetos + "/" + Me._token).WithTimeout(1800).GetJsonAsync(Of AllListaPrecioSyncModel)()

        'Aqui comenzamos a iterar en el resultado para guardar primero el master y despues el detalle
        If AllListaPrecio.AllListaPrecio.Count > 0 Then
            ' All local ListaPrecio rows are loaded once, so each incoming row is matched in
            ' memory instead of with one query per row. This snapshot is not refreshed inside the
            ' loop, so a list Id that appears twice in the payload takes the insert path both
            ' times.
            Dim AllListaPrecioDB As List(Of ListaPrecio) = Db.ListaPrecio.Select(Function(c) c).ToList

            Dim count As Integer = 0
            Dim total As Integer = AllListaPrecio.AllListaPrecio.Count

            For Each itemREST As ListaPrecioSyncModel In AllListaPrecio.AllListaPrecio
                count += 1
                ' Both operands are Integer, but VB's / operator gives a Double, so nothing is
                ' truncated. For example, 3 of 8 gives 37.5, which the {0:00} format shows as 38;
                ' the last row shows 100.
                Dim percent As Double = (count / total) * 100

                ' FormatNumber with digit grouping on shows 1234 as 1,234, using the current
                ' culture's separator. For example, row 1234 of 5000 reads "1,234 de 5,000 lista
                ' de precios (25%)", since 1234/5000 is 24.68%.
                Me.lblTimer.Text = FormatNumber(count, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(total, 0, TriState.False, TriState.False, TriState.True) + " lista de precios (" + String.Format("{0:00}", percent) + "%)"
                ' Lets the label repaint and the window respond between rows, because no await
                ' happens inside the loop.
                Application.DoEvents()

                'Aqui grabamos cada item
                Try
                    ' SingleOrDefault returns Nothing for a new Id and throws if the snapshot
                    ' holds two rows with the same Id. That throw is caught below and counted as a
                    ' row error.
                    Dim itemDB As ListaPrecio = AllListaPrecioDB.Where(Function(a) a.IdListaPrecio = itemREST.IdListaPrecio).Select(Function(a) a).SingleOrDefault
                    ' If the row is absent locally, it is inserted with the server's Id; if
                    ' present, all its columns are overwritten from the server.
                    If itemDB Is Nothing Then
                        ' Each row gets its own transaction. Rows already committed stay written
                        ' when a later row fails, and a failed row leaves nothing half written,
                        ' because leaving the Using without Commit rolls the transaction back.
                        Using transaction As DbContextTransaction = Db.Database.BeginTransaction
                            Dim strSQL As String = "INSERT INTO [ListaPrecio]
                                                   ([IdListaPrecio]
                                                   ,[Nombre]
                                                   ,[IdStatus]
                                                    ,[Uber]
                                                    ,[Rappi]
                                                    ,[Didi]
                                                   ,[FechaInicial]
                                                   ,[FechaFinal]
                                                   ,[FechaCreacion]
                                                   ,[UsuarioCreacion]
                                                   ,[FechaEdicion]
                                                   ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdListaPrecio
                                                   ,@Nombre
                                                   ,@IdStatus
                                                    ,@Uber
                                                    ,@Rappi
                                                    ,@Didi
                                                   ,@FechaInicial
                                                   ,@FechaFinal
                                                   ,@FechaCreacion
                                                   ,@UsuarioCreacion
                                                   ,@FechaEdicion
                                                   ,@UsuarioEdicion)"

                            Dim listParam As New List(Of SqlParameter)
                            ' Every value goes through GlobalFunctions.DBNullIfNothing before
                            ' binding. The SqlParameters are matched to the statement by name, not
                            ' by position.
                            listParam.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecio)))
                            listParam.Add(New SqlParameter("@Nombre", GlobalFunctions.DBNullIfNothing(itemREST.Nombre)))
                            listParam.Add(New SqlParameter("@IdStatus", GlobalFunctions.DBNullIfNothing(itemREST.IdStatus)))
                            listParam.Add(New SqlParameter("@Uber", GlobalFunctions.DBNullIfNothing(itemREST.Uber)))
                            listParam.Add(New SqlParameter("@Rappi", GlobalFunctions.DBNullIfNothing(itemREST.Rappi)))
                            listParam.Add(New SqlParameter("@Didi", GlobalFunctions.DBNullIfNothing(itemREST.Didi)))
                            listParam.Add(New SqlParameter("@FechaInicial", GlobalFunctions.DBNullIfNothing(itemREST.FechaInicial)))
                            listParam.Add(New SqlParameter("@FechaFinal", GlobalFunctions.DBNullIfNothing(itemREST.FechaFinal)))
                            listParam.Add(New SqlParameter("@FechaCreacion", GlobalFunctions.DBNullIfNothing(itemREST.FechaCreacion)))
                            listParam.Add(New SqlParameter("@UsuarioCreacion", GlobalFunctions.DBNullIfNothing(itemREST.UsuarioCreacion)))
                            listParam.Add(New SqlParameter("@FechaEdicion", GlobalFunctions.DBNullIfNothing(itemREST.FechaEdicion)))
                            listParam.Add(New SqlParameter("@UsuarioEdicion", GlobalFunctions.DBNullIfNothing(itemREST.UsuarioEdicion)))

                            'En este caso el querystring tiene los datos necesarios
                            'Ejecutamos el querystring para insertar
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecio] ON")
                            ' IDENTITY_INSERT is ON only around the insert, so the explicit
                            ' IdListaPrecio from the server is stored in the identity column. This
                            ' keeps local Ids equal to the server Ids that product and branch rows
                            ' refer to. It goes OFF right after because SQL Server allows it ON
                            ' for only one table per session, and the later sections switch it on
                            ' for their own tables.
                            Db.Database.ExecuteSqlCommand(strSQL, listParam.ToArray)
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecio] OFF")

                            ' Reached only when all three commands above succeeded; otherwise the
                            ' exception skips it and the transaction rolls back.
                            transaction.Commit()
                        End Using
                    Else
                        Using transaction As DbContextTransaction = Db.Database.BeginTransaction
                            ' Finds the row by IdListaPrecio and replaces every other column,
                            ' including the creation fields, with the server's values.
                            Dim strSQL As String = "UPDATE [ListaPrecio]
                                                   SET [Nombre] = @Nombre
                                                      ,[IdStatus] = @IdStatus
                                                      ,[Uber] = @Uber
                                                      ,[Rappi] = @Rappi
                                                      ,[Didi] = @Didi
                                                      ,[FechaInicial] = @FechaInicial
                                                      ,[FechaFinal] = @FechaFinal
                                                      ,[FechaCreacion] = @FechaCreacion
                                                      ,[UsuarioCreacion] = @UsuarioCreacion
                                                      ,[FechaEdicion] = @FechaEdicion
                                                      ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdListaPrecio = @IdListaPrecio"

                            Dim listParam As New List(Of SqlParameter)
                            listParam.Add(New SqlParameter("@Nombre", GlobalFunctions.DBNullIfNothing(itemREST.Nombre)))
                            listParam.Add(New SqlParameter("@IdStatus", GlobalFunctions.DBNullIfNothing(itemREST.IdStatus)))
                            listParam.Add(New SqlParameter("@Uber", GlobalFunctions.DBNullIfNothing(itemREST.Uber)))
                            listParam.Add(New SqlParameter("@Rappi", GlobalFunctions.DBNullIfNothing(itemREST.Rappi)))
                            listParam.Add(New SqlParameter("@Didi", GlobalFunctions.DBNullIfNothing(itemREST.Didi)))
                            listParam.Add(New SqlParameter("@FechaInicial", GlobalFunctions.DBNullIfNothing(itemREST.FechaInicial)))
                            listParam.Add(New SqlParameter("@FechaFinal", GlobalFunctions.DBNullIfNothing(itemREST.FechaFinal)))
                            listParam.Add(New SqlParameter("@FechaCreacion", GlobalFunctions.DBNullIfNothing(itemREST.FechaCreacion)))
                            listParam.Add(New SqlParameter("@UsuarioCreacion", GlobalFunctions.DBNullIfNothing(itemREST.UsuarioCreacion)))
                            listParam.Add(New SqlParameter("@FechaEdicion", GlobalFunctions.DBNullIfNothing(itemREST.FechaEdicion)))
                            listParam.Add(New SqlParameter("@UsuarioEdicion", GlobalFunctions.DBNullIfNothing(itemREST.UsuarioEdicion)))
                            ' The key parameter comes last here; order does not matter because
                            ' parameters bind by name.
                            listParam.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecio)))

                            'En este caso el querystring tiene los datos necesarios
                            'Ejecutamos el querystring para actualizar
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecio] ON")
                            Db.Database.ExecuteSqlCommand(strSQL, listParam.ToArray)
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecio] OFF")

                            transaction.Commit()
                        End Using
                    End If
                Catch ex As Exception
                    ' The error is recorded and the loop moves on to the next row instead of
                    ' stopping the sync.
                    TieneError = True
                    ' When the exception has two levels of inner exceptions, the message of the
                    ' second level is logged; otherwise the outer message is used. The log line
                    ' includes the row's Id so the failing row can be found.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Listas de Precios >> ERROR >> IdListaPrecio: " & itemREST.IdListaPrecio & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Listas de Precios >> ERROR >> IdListaPrecio: " & itemREST.IdListaPrecio & " >> " & ex.Message)
                    End If
                End Try
            Next

        End If

        'Aqui comenzamos a iterar en el resultado para guardar primero el master y despues el detalle
        If AllListaPrecio.AllListaPrecioProducto.Count > 0 Then
            ' Distinct Ids of the lists that have product rows in this payload.
            Dim listaPrecioIDs = (From a In AllListaPrecio.AllListaPrecioProducto
                                  Select a.IdListaPrecio).Distinct.ToList
            ' Every local product row of those lists is deleted and saved at once, so a product
            ' removed from a list on the server also disappears locally. Lists with no product
            ' rows in the payload keep theirs. This delete runs outside the per-row transactions
            ' and outside any Try, so a failure here throws out of the function. If later inserts
            ' fail, those lists stay partly filled until a later sync.
            Dim AllListaPrecioProductoDB As List(Of ListaPrecioProducto) = Db.ListaPrecioProducto.Where(Function(c) listaPrecioIDs.Contains(c.IdListaPrecio)).Select(Function(c) c).ToList
            Db.ListaPrecioProducto.RemoveRange(AllListaPrecioProductoDB)
            Db.SaveChanges()
            ' Reloaded after the delete. An incoming row finds a match here only when its
            ' IdListaPrecioProducto still exists under a list that was not in the payload;
            ' otherwise it is inserted.
            Dim AllListaPrecioProductoDB2 As List(Of ListaPrecioProducto) = Db.ListaPrecioProducto.Select(Function(c) c).ToList

            Dim count As Integer = 0
            Dim total As Integer = AllListaPrecio.AllListaPrecioProducto.Count

            For Each itemREST As ListaPrecioProductoSyncModel In AllListaPrecio.AllListaPrecioProducto
                count += 1
                Dim percent As Double = (count / total) * 100

                ' Same counter text as the list section. For example, row 45 of 120 reads "45 de
                ' 120 productos de las listas de precios (38%)", since 45/120 is 37.5%.
                Me.lblTimer.Text = FormatNumber(count, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(total, 0, TriState.False, TriState.False, TriState.True) + " productos de las listas de precios (" + String.Format("{0:00}", percent) + "%)"
                Application.DoEvents()

                'Aqui grabamos cada item
                Try
                    ' The snapshot is not refreshed in the loop, so an IdListaPrecioProducto
                    ' repeated in the payload takes the insert path again.
                    Dim itemDB As ListaPrecioProducto = AllListaPrecioProductoDB2.Where(Function(a) a.IdListaPrecioProducto = itemREST.IdListaPrecioProducto).Select(Function(a) a).SingleOrDefault
                    If itemDB Is Nothing Then
                        ' The list section above runs first, so a list committed there already
                        ' exists before its product rows are written. The server's
                        ' IdListaPrecioProducto is kept through IDENTITY_INSERT.
                        Using transaction As DbContextTransaction = Db.Database.BeginTransaction
                            Dim strSQL As String = "INSERT INTO [ListaPrecioProducto]
                                                   ([IdListaPrecioProducto]
                                                   ,[IdListaPrecio]
                                                   ,[IdProducto]
                                                   ,[CodigoProducto]
                                                   ,[PrecioLista])
                                                VALUES
                                                   (@IdListaPrecioProducto
                                                   ,@IdListaPrecio
                                                   ,@IdProducto
                                                   ,@CodigoProducto
                                                   ,@PrecioLista)"

                            Dim listParam As New List(Of SqlParameter)
                            listParam.Add(New SqlParameter("@IdListaPrecioProducto", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecioProducto)))
                            listParam.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecio)))
                            listParam.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(itemREST.IdProducto)))
                            listParam.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(itemREST.CodigoProducto)))
                            listParam.Add(New SqlParameter("@PrecioLista", GlobalFunctions.DBNullIfNothing(itemREST.PrecioLista)))

                            'En este caso el querystring tiene los datos necesarios
                            'Ejecutamos el querystring para insertar
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioProducto] ON")
                            Db.Database.ExecuteSqlCommand(strSQL, listParam.ToArray)
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioProducto] OFF")

                            transaction.Commit()
                        End Using
                    Else
                        Using transaction As DbContextTransaction = Db.Database.BeginTransaction
                            ' Also rewrites IdListaPrecio, which moves a row found under another
                            ' list onto the list the server names.
                            Dim strSQL As String = "UPDATE [ListaPrecioProducto]
                                                   SET [IdListaPrecio] = @IdListaPrecio
                                                      ,[IdProducto] = @IdProducto
                                                      ,[CodigoProducto] = @CodigoProducto
                                                      ,[PrecioLista] = @PrecioLista
                                                 WHERE IdListaPrecioProducto = @IdListaPrecioProducto"

                            Dim listParam As New List(Of SqlParameter)
                            listParam.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecio)))
                            listParam.Add(New SqlParameter("@IdProducto", GlobalFunctions.DBNullIfNothing(itemREST.IdProducto)))
                            listParam.Add(New SqlParameter("@CodigoProducto", GlobalFunctions.DBNullIfNothing(itemREST.CodigoProducto)))
                            listParam.Add(New SqlParameter("@PrecioLista", GlobalFunctions.DBNullIfNothing(itemREST.PrecioLista)))
                            ' Key parameter added last; binding is by name.
                            listParam.Add(New SqlParameter("@IdListaPrecioProducto", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecioProducto)))

                            'En este caso el querystring tiene los datos necesarios
                            'Ejecutamos el querystring para actualizar
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioProducto] ON")
                            Db.Database.ExecuteSqlCommand(strSQL, listParam.ToArray)
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioProducto] OFF")

                            transaction.Commit()
                        End Using
                    End If
                Catch ex As Exception
                    ' Same logging as the list section, keyed by IdListaPrecioProducto; the loop
                    ' goes on with the next row.
                    TieneError = True
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Listas de Precios >> ERROR >> IdListaPrecioProducto: " & itemREST.IdListaPrecioProducto & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Listas de Precios >> ERROR >> IdListaPrecioProducto: " & itemREST.IdListaPrecioProducto & " >> " & ex.Message)
                    End If
                End Try
            Next
        End If

        'Aqui comenzamos a iterar en el resultado para guardar primero el master y despues el detalle
        If AllListaPrecio.AllListaPrecioSucursal.Count > 0 Then
            ' Distinct Ids of the lists that have branch assignments in this payload.
            Dim listaPrecioIDs = (From a In AllListaPrecio.AllListaPrecioSucursal
                                  Select a.IdListaPrecio).Distinct.ToList
            ' Same delete-and-rewrite pattern as the product rows: the branch assignments of every
            ' list in the payload are removed and saved right away. A branch removed from a list
            ' on the server therefore disappears locally, and a failure here is not caught.
            Dim AllListaPrecioSucursalDB As List(Of ListaPrecioSucursal) = Db.ListaPrecioSucursal.Where(Function(c) listaPrecioIDs.Contains(c.IdListaPrecio)).Select(Function(c) c).ToList
            Db.ListaPrecioSucursal.RemoveRange(AllListaPrecioSucursalDB)
            Db.SaveChanges()
            ' Reload after the delete. A match is only possible for an IdListaPrecioSucursal still
            ' held by a list outside the payload.
            Dim AllListaPrecioSucursalDB2 As List(Of ListaPrecioSucursal) = Db.ListaPrecioSucursal.Select(Function(c) c).ToList

            Dim count As Integer = 0
            Dim total As Integer = AllListaPrecio.AllListaPrecioSucursal.Count

            For Each itemREST As ListaPrecioSucursalSyncModel In AllListaPrecio.AllListaPrecioSucursal
                count += 1
                Dim percent As Double = (count / total) * 100

                ' Same counter text, for the branch assignments of the lists.
                Me.lblTimer.Text = FormatNumber(count, 0, TriState.False, TriState.False, TriState.True) + " de " + FormatNumber(total, 0, TriState.False, TriState.False, TriState.True) + " sucursales de las listas de precios (" + String.Format("{0:00}", percent) + "%)"
                Application.DoEvents()

                'Aqui grabamos cada item
                Try
                    ' As in the other sections, a duplicate Id in the payload goes to the insert
                    ' path again, and two snapshot rows with the same Id make SingleOrDefault
                    ' throw into the Catch below.
                    Dim itemDB As ListaPrecioSucursal = AllListaPrecioSucursalDB2.Where(Function(a) a.IdListaPrecioSucursal = itemREST.IdListaPrecioSucursal).Select(Function(a) a).SingleOrDefault
                    If itemDB Is Nothing Then
                        Using transaction As DbContextTransaction = Db.Database.BeginTransaction
                            ' The server's IdListaPrecioSucursal is kept through IDENTITY_INSERT,
                            ' so both sides use the same Id.
                            Dim strSQL As String = "INSERT INTO [ListaPrecioSucursal]
                                                   ([IdListaPrecioSucursal]
                                                   ,[IdListaPrecio]
                                                   ,[IdSucursal])
                                                VALUES
                                                   (@IdListaPrecioSucursal
                                                   ,@IdListaPrecio
                                                   ,@IdSucursal)"

                            Dim listParam As New List(Of SqlParameter)
                            listParam.Add(New SqlParameter("@IdListaPrecioSucursal", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecioSucursal)))
                            listParam.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecio)))
                            listParam.Add(New SqlParameter("@IdSucursal", GlobalFunctions.DBNullIfNothing(itemREST.IdSucursal)))

                            'En este caso el querystring tiene los datos necesarios
                            'Ejecutamos el querystring para insertar
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioSucursal] ON")
                            Db.Database.ExecuteSqlCommand(strSQL, listParam.ToArray)
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioSucursal] OFF")

                            transaction.Commit()
                        End Using
                    Else
                        Using transaction As DbContextTransaction = Db.Database.BeginTransaction
                            ' Reassigns the existing row to the list and branch the server sends.
                            Dim strSQL As String = "UPDATE [ListaPrecioSucursal]
                                                 SET [IdListaPrecio] = @IdListaPrecio
                                                     ,[IdSucursal] = @IdSucursal
                                                 WHERE IdListaPrecioSucursal = @IdListaPrecioSucursal"

                            Dim listParam As New List(Of SqlParameter)
                            listParam.Add(New SqlParameter("@IdListaPrecio", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecio)))
                            listParam.Add(New SqlParameter("@IdSucursal", GlobalFunctions.DBNullIfNothing(itemREST.IdSucursal)))
                            listParam.Add(New SqlParameter("@IdListaPrecioSucursal", GlobalFunctions.DBNullIfNothing(itemREST.IdListaPrecioSucursal)))

                            'En este caso el querystring tiene los datos necesarios
                            'Ejecutamos el querystring para actualizar
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioSucursal] ON")
                            Db.Database.ExecuteSqlCommand(strSQL, listParam.ToArray)
                            Db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [ListaPrecioSucursal] OFF")

                            transaction.Commit()
                        End Using
                    End If
                Catch ex As Exception
                    ' Flags the run as failed so the sync date is not advanced, logs with
                    ' IdListaPrecioSucursal, and goes on with the next row.
                    TieneError = True
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        LlenarTxtMsg("Get >> Listas de Precios >> ERROR >> IdListaPrecioSucursal: " & itemREST.IdListaPrecioSucursal & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        LlenarTxtMsg("Get >> Listas de Precios >> ERROR >> IdListaPrecioSucursal: " & itemREST.IdListaPrecioSucursal & " >> " & ex.Message)
                    End If
                End Try
            Next
        End If


        'Vamos a actualizar la tabla de que ya llegue de listas de precios
        Me.lblTimer.Text = "Sincronizando...."
        ' Repaints the label before the final bookkeeping, which runs after all three sections
        ' have been processed.
        Application.DoEvents()
        ' The sync date is recorded only when no individual item failed, so failed records are
        ' fetched again on the next run.
        If Not TieneError Then SyncItemSaveUpdate("ListasPrecios")
        ' Returns the counts received, not the counts written. For example, 3 lists and 120
        ' product rows give "3:120" even if some rows failed; branch rows are not counted.
        Return CStr(AllListaPrecio.AllListaPrecio.Count) + ":" + CStr(AllListaPrecio.AllListaPrecioProducto.Count)
        End Using
    End Function

#End Region

End Class
