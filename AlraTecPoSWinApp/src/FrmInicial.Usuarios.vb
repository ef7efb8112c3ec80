' Pulls user accounts, profiles and user-profile links changed since the last recorded sync from
' the web API and writes them into the local database, keeping the ids the API sends. GetUsuarios
' reads the last sync date and builds the request URL from the active branch and that date. It
' awaits one JSON response, then runs three upsert passes in a fixed order: users, then profiles,
' then links. Each record is written in its own transaction with raw SQL, and a failed record is
' logged and skipped while its pass continues. The sync date moves forward through
' SyncItemSaveUpdate only when no record failed, and the method returns a short count string.
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports Telerik.WinControls.UI.Docking
Imports Telerik.WinControls.UI.Localization
Imports System.Windows.Forms
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports Ionic.Zip
Imports Microsoft.Web.Administration
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports AlraTec.PoS.WinApp.Models
Imports Newtonsoft.Json
Imports Flurl.Http

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm


    ''' <summary>
    ''' Returns "users:profiles", the counts of users and profiles received, not how many were
    ''' written. An HTTP failure, or a missing list in the response, escapes as an exception because
    ''' only the per-record work sits inside Try blocks. Per-record failures are logged instead, and
    ''' they only stop the sync date from advancing.
    ''' </summary>
    Private Async Function GetUsuarios() As Task(Of String)
        ' One context serves the date lookup, the three local caches and every raw SQL command. It
        ' is disposed when the method ends, including when the web request throws.
        Using _Context As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities
        ' Shared by all three passes and never reset. One failed user, profile or link anywhere
        ' keeps the "Usuarios" sync date where it was.
        Dim TieneError As Boolean = False

        ' Takes the newest FechaUpdate among Sync rows whose IdSync is "Usuarios". When there is
        ' no such row, DefaultIfEmpty supplies a single empty element, so Max yields Nothing
        ' instead of throwing on an empty sequence.
        Dim LastSyncDate = (From a In _Context.Sync Where a.IdSync = "Usuarios" Select a.FechaUpdate).DefaultIfEmpty.Max
        ' With no earlier sync, 1 January 1900 is used, so the request covers every record dated
        ' after that.
        If Not LastSyncDate.HasValue Then LastSyncDate = New Date(1900, 1, 1)
        ' GlobalFunctions.DateTimeToWebAPI turns the date into the text placed in the route; the
        ' exact format is decided there.
        Dim fecha = GlobalFunctions.DateTimeToWebAPI(LastSyncDate)
        ' The active branch id becomes its own path segment of the request.
        Dim _IdSucursal = GetSucursalActiva()
        ' For example, with branch id 7 the path becomes "/sync/getAllUsuarios/7/" followed by the
        ' formatted date. The token is not part of this string; it is appended only for the
        ' request below, so the logged URL does not contain it.
        Dim webRequestURL As String = _webAPIUrl & "/sync/getAllUsuarios/" & _IdSucursal & "/" & fecha
        ' The URL is written to the message area before the call, so a request that hangs or fails
        ' can be traced to the exact address used.
        LlenarTxtMsg("Get >> Usuarios >> " & webRequestURL)

        ' Carries three lists: AllUsuarios, AllPerfiles and AllUsuarioPerfil. Each list is applied
        ' by its own pass below.
        Dim result As AllUsuariosSyncModel
        ' Flurl's WithTimeout takes seconds, so the call may run up to 1800 s, or 30 minutes,
        ' before it is abandoned. GetJsonAsync deserializes the body into AllUsuariosSyncModel.
        ' With Flurl's defaults, a non-success status throws here, outside any Try, so nothing is
        ' written and the sync date stays unchanged.
        result = Await (webRequestURL & "/" & _token) _
            .WithTimeout(1800) _
            .GetJsonAsync(Of AllUsuariosSyncModel)()


        ' Skipping an empty list avoids loading the whole local Usuario table for nothing. If the
        ' response carries no AllUsuarios list at all, Count throws here and ends the method
        ' before any table is touched.
        If result.AllUsuarios.Count > 0 Then
            ' The local Usuario table is read into memory once, so each incoming user is matched
            ' without a query per record. Rows inserted during this loop are not added to the
            ' list, so an IdUsuario that appears twice in one response is treated as new both
            ' times.
            Dim ActualUsuariosCache = (From c In _Context.Usuario Select c).ToList
            ' Users are applied one at a time, in the order the API lists them.
            For Each Item In result.AllUsuarios
                ' The Try covers one user's lookup, SQL and commit, so a bad record cannot stop
                ' the loop.
                Try
                    ' SingleOrDefault yields Nothing when the id is not held locally, which
                    ' selects the insert branch; a match selects the update branch. If two cached
                    ' rows shared an id it would throw, and that is caught below like any other
                    ' record failure.
                    Dim ActualUsuarioEdited = (From a In ActualUsuariosCache Where a.IdUsuario = Item.IdUsuario Select a).SingleOrDefault
                    ' The match only picks between INSERT and UPDATE. The cached entity is not
                    ' modified, and the raw SQL below bypasses the context's change tracking, so
                    ' the cached objects keep their old values.
                    If ActualUsuarioEdited Is Nothing Then
                        'Insert
                        Using dbContextTransaction As DbContextTransaction = _Context.Database.BeginTransaction()

                            ' Every column comes from the API record, the key included, so the
                            ' local row gets the same IdUsuario the server sent. Each record has
                            ' its own transaction. A failure rolls back only that record, when the
                            ' Using disposes the uncommitted transaction, and records committed
                            ' earlier stay.
                            Dim sql = "INSERT INTO [Usuario]
                                                   ([IdUsuario]
                                                   ,[Usuario]
                                                   ,[NumeroEmpleado]
                                                   ,[Nombre]
                                                   ,[Email]
                                                   ,[Telefono]
                                                   ,[Solicitante]
                                                   ,[Password]
                                                   ,[IdStatus]
                                                   ,[Sucursales]
                                                   ,[FechaCreacion]
                                                   ,[UsuarioCreacion]
                                                   ,[FechaEdicion]
                                                   ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdUsuario
                                                   ,@Usuario
                                                   ,@NumeroEmpleado
                                                   ,@Nombre
                                                   ,@Email
                                                   ,@Telefono
                                                   ,@Solicitante
                                                   ,@Password
                                                   ,@IdStatus
                                                   ,@Sucursales
                                                   ,@FechaCreacion
                                                   ,@UsuarioCreacion
                                                   ,@FechaEdicion
                                                   ,@UsuarioEdicion)"
                            ' Parameter names must match the @ placeholders in the statement, and
                            ' each value is passed through DBNullIfNothing before it is bound.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdUsuario", DBNullIfNothing(Item.IdUsuario)))
                            parameters.Add(New SqlParameter("@Usuario", DBNullIfNothing(Item.Usuario1)))
                            parameters.Add(New SqlParameter("@NumeroEmpleado", DBNullIfNothing(Item.NumeroEmpleado)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(Item.Nombre)))
                            parameters.Add(New SqlParameter("@Email", DBNullIfNothing(Item.Email)))
                            parameters.Add(New SqlParameter("@Telefono", DBNullIfNothing(Item.Telefono)))
                            parameters.Add(New SqlParameter("@Solicitante", DBNullIfNothing(Item.Solicitante)))
                            parameters.Add(New SqlParameter("@Password", DBNullIfNothing(Item.Password)))
                            parameters.Add(New SqlParameter("@IdStatus", DBNullIfNothing(Item.IdStatus)))
                            parameters.Add(New SqlParameter("@Sucursales", DBNullIfNothing(Item.Sucursales)))
                            ' Creation and edit dates and users are copied from the API as they
                            ' are, not stamped locally, so local rows carry the server's audit
                            ' values.
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(Item.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(Item.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(Item.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(Item.UsuarioEdicion)))

                            ' SQL Server rejects an explicit value for an identity column unless
                            ' IDENTITY_INSERT is ON for that table in the same session. The open
                            ' transaction keeps EF on one connection, so this setting, the insert
                            ' and the OFF below share a session. Only one table per session may
                            ' have the setting ON, so it is switched off before another table's
                            ' pass turns it on.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Usuario] ON")
                            _Context.Database.ExecuteSqlCommand(sql, parameters.ToArray)
                            ' If the insert throws, this line and the commit are skipped, and
                            ' control goes straight to the Catch with the transaction uncommitted.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Usuario] OFF")

                            ' Without this commit, leaving the Using block would roll the insert
                            ' back.
                            dbContextTransaction.Commit()
                        End Using
                    Else
                        'Update
                        Using dbContextTransaction As DbContextTransaction = _Context.Database.BeginTransaction()
                            ' Rewrites every column except the key from the API record,
                            ' FechaCreacion and UsuarioCreacion included, so the server's values
                            ' replace any local change to a synced user. If no row matched
                            ' IdUsuario, the UPDATE would affect zero rows without raising an
                            ' error.
                            Dim sql As String =
                                               "UPDATE [Usuario]
                                                   SET [Usuario] = @Usuario
                                                      ,[NumeroEmpleado] = @NumeroEmpleado
                                                      ,[Nombre] = @Nombre
                                                      ,[Email] = @Email
                                                      ,[Telefono] = @Telefono
                                                      ,[Solicitante] = @Solicitante
                                                      ,[Password] = @Password
                                                      ,[IdStatus] = @IdStatus
                                                      ,[Sucursales] = @Sucursales
                                                      ,[FechaCreacion] = @FechaCreacion
                                                      ,[UsuarioCreacion] = @UsuarioCreacion
                                                      ,[FechaEdicion] = @FechaEdicion
                                                      ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdUsuario = @IdUsuario"

                            ' Same values as the insert; only their place in the statement
                            ' differs.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@Usuario", DBNullIfNothing(Item.Usuario1)))
                            parameters.Add(New SqlParameter("@NumeroEmpleado", DBNullIfNothing(Item.NumeroEmpleado)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(Item.Nombre)))
                            parameters.Add(New SqlParameter("@Email", DBNullIfNothing(Item.Email)))
                            parameters.Add(New SqlParameter("@Telefono", DBNullIfNothing(Item.Telefono)))
                            parameters.Add(New SqlParameter("@Solicitante", DBNullIfNothing(Item.Solicitante)))
                            parameters.Add(New SqlParameter("@Password", DBNullIfNothing(Item.Password)))
                            parameters.Add(New SqlParameter("@IdStatus", DBNullIfNothing(Item.IdStatus)))
                            parameters.Add(New SqlParameter("@Sucursales", DBNullIfNothing(Item.Sucursales)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(Item.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(Item.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(Item.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(Item.UsuarioEdicion)))
                            ' IdUsuario is bound last because it feeds only the WHERE clause.
                            ' SqlClient matches parameters by name, so their order in the list
                            ' does not affect the statement.
                            parameters.Add(New SqlParameter("@IdUsuario", DBNullIfNothing(Item.IdUsuario)))

                            ' The ON/OFF pair also wraps the UPDATE, so the table's setting is OFF
                            ' again once the record finishes without error.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Usuario] ON")
                            _Context.Database.ExecuteSqlCommand(sql, parameters.ToArray)
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Usuario] OFF")

                            ' Committing per record means a later failure does not undo this
                            ' update.
                            dbContextTransaction.Commit()
                        End Using
                    End If
                Catch ex As Exception
                    ' Marks the run as incomplete, then the loop continues with the next user.
                    TieneError = True
                    ' The message is taken from two levels down when that exists, otherwise from
                    ' the exception itself. For example, if the thrown exception wraps another
                    ' that wraps a SqlException, the SqlException's text is logged. With only one
                    ' wrapper, the outer message is logged.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        ' Each failure produces one log line tagged with the user's id.
                        LlenarTxtMsg("Get >> Usuarios >> ERROR >> IdUsuario: " & Item.IdUsuario & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        ' Used when there is no inner exception, or the inner one has none of its
                        ' own, so no message is read from a missing object.
                        LlenarTxtMsg("Get >> Usuarios >> ERROR >> IdUsuario: " & Item.IdUsuario & " >> " & ex.Message)
                    End If
                End Try
            Next
        End If

        ' Profiles are applied after users and before links, only when the list is non-empty. As
        ' with users, a missing list makes Count throw here.
        If result.AllPerfiles.Count > 0 Then
            ' Loaded once, like the user cache: an in-memory lookup by IdPerfil that inserts in
            ' this loop do not refresh.
            Dim ActualPerfilesChache = (From c In _Context.Perfil Select c).ToList
            ' Each profile is handled on its own, in the order received.
            For Each Item In result.AllPerfiles
                ' As with users, the Try holds one profile's lookup, SQL and commit.
                Try
                    ' Nothing means the profile is new and selects the insert. A match selects the
                    ' update of every column except IdPerfil.
                    Dim ActualPerfilEdited = (From a In ActualPerfilesChache Where a.IdPerfil = Item.IdPerfil Select a).SingleOrDefault
                    If ActualPerfilEdited Is Nothing Then
                        'Insert
                        Using dbContextTransaction As DbContextTransaction = _Context.Database.BeginTransaction()
                            ' Inserts a full profile row with the values the API sent, IdPerfil
                            ' included: name, description, Administrador, each PoS* column and the
                            ' audit columns. The column list, the VALUES list and the parameters
                            ' below must name the same set. A new column has to be added to all
                            ' three and to the UPDATE.
                            Dim sql = "INSERT INTO [Perfil]
                                                   ([IdPerfil]
                                                   ,[Nombre]
                                                   ,[Descripcion]
                                                   ,[Administrador]
                                                   ,[PoSCaja]
                                                   ,[PoSCierreCaja]
                                                   ,[PoSFacturacion]
                                                   ,[PoSFacturacionGlobal]
                                                   ,[PoSFacturacionEmpresarial]
                                                   ,[PoSClientes]
                                                   ,[PoSVentas]
                                                   ,[PoSVentasCancelacion]
                                                   ,[PoSTraspasoRecepcion]
                                                   ,[PoSTraspasoSucursalNuevo]
                                                   ,[PoSTraspasoSucursalAutorizacion]
                                                   ,[PoSTraspasoConsulta]
                                                   ,[PoSAlta]
                                                   ,[PoSBaja]
                                                   ,[PoSInventario]
                                                   ,[PoSExistencias]
                                                   ,[PoSPromocionesConsulta]
                                                   ,[PoSPromocionesEdicion]
                                                   ,[PoSListaPreciosConsulta]
                                                   ,[PoSListaPreciosEdicion]
                                                   ,[PoSListaPreciosEdicionLista1]
                                                   ,[PoSParametrosGeneralesConsulta]
                                                   ,[PoSParametrosGeneralesEdicion]
                                                   ,[PoSSucursalesConsulta]
                                                   ,[PoSSucursalesEdicion]
                                                   ,[PoSProductosConsulta]
                                                   ,[PoSProductosEdicion]
                                                   ,[PoSUsuariosConsulta]
                                                   ,[PoSUsuariosEdicion]
                                                   ,[PoSSync]
                                                   ,[PoSReportesSucursales]
                                                   ,[Configuracion]
                                                   ,[Usuarios]
                                                   ,[FechaCreacion]
                                                   ,[UsuarioCreacion]
                                                   ,[FechaEdicion]
                                                   ,[UsuarioEdicion])
                                             VALUES
                                                   (@IdPerfil
                                                   ,@Nombre
                                                   ,@Descripcion
                                                   ,@Administrador
                                                   ,@PoSCaja
                                                   ,@PoSCierreCaja
                                                   ,@PoSFacturacion
                                                   ,@PoSFacturacionGlobal
                                                   ,@PoSFacturacionEmpresarial
                                                   ,@PoSClientes
                                                   ,@PoSVentas
                                                   ,@PoSVentasCancelacion
                                                   ,@PoSTraspasoRecepcion
                                                   ,@PoSTraspasoSucursalNuevo
                                                   ,@PoSTraspasoSucursalAutorizacion
                                                   ,@PoSTraspasoConsulta
                                                   ,@PoSAlta
                                                   ,@PoSBaja
                                                   ,@PoSInventario
                                                   ,@PoSExistencias
                                                   ,@PoSPromocionesConsulta
                                                   ,@PoSPromocionesEdicion
                                                   ,@PoSListaPreciosConsulta
                                                   ,@PoSListaPreciosEdicion
                                                   ,@PoSListaPreciosEdicionLista1
                                                   ,@PoSParametrosGeneralesConsulta
                                                   ,@PoSParametrosGeneralesEdicion
                                                   ,@PoSSucursalesConsulta
                                                   ,@PoSSucursalesEdicion
                                                   ,@PoSProductosConsulta
                                                   ,@PoSProductosEdicion
                                                   ,@PoSUsuariosConsulta
                                                   ,@PoSUsuariosEdicion
                                                   ,@PoSSync
                                                   ,@PoSReportesSucursales
                                                   ,@Configuracion
                                                   ,@Usuarios
                                                   ,@FechaCreacion
                                                   ,@UsuarioCreacion
                                                   ,@FechaEdicion
                                                   ,@UsuarioEdicion)"
                            ' One parameter per placeholder above. A placeholder with no matching
                            ' parameter makes SQL Server reject the statement, and that profile is
                            ' then logged and skipped.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdPerfil", DBNullIfNothing(Item.IdPerfil)))
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(Item.Nombre)))
                            parameters.Add(New SqlParameter("@Descripcion", DBNullIfNothing(Item.Descripcion)))
                            parameters.Add(New SqlParameter("@Administrador", DBNullIfNothing(Item.Administrador)))
                            parameters.Add(New SqlParameter("@PoSCaja", DBNullIfNothing(Item.PoSCaja)))
                            parameters.Add(New SqlParameter("@PoSCierreCaja", DBNullIfNothing(Item.PoSCierreCaja)))
                            parameters.Add(New SqlParameter("@PoSFacturacion", DBNullIfNothing(Item.PoSFacturacion)))
                            parameters.Add(New SqlParameter("@PoSFacturacionGlobal", DBNullIfNothing(Item.PoSFacturacionGlobal)))
                            parameters.Add(New SqlParameter("@PoSFacturacionEmpresarial", DBNullIfNothing(Item.PoSFacturacionEmpresarial)))
                            parameters.Add(New SqlParameter("@PosClientes", DBNullIfNothing(Item.PoSClientes)))
                            parameters.Add(New SqlParameter("@PoSVentas", DBNullIfNothing(Item.PoSVentas)))
                            parameters.Add(New SqlParameter("@PoSVentasCancelacion", DBNullIfNothing(Item.PoSVentasCancelacion)))
                            parameters.Add(New SqlParameter("@PoSTraspasoRecepcion", DBNullIfNothing(Item.PoSTraspasoRecepcion)))
                            parameters.Add(New SqlParameter("@PoSTraspasoSucursalNuevo", DBNullIfNothing(Item.PoSTraspasoSucursalNuevo)))
                            parameters.Add(New SqlParameter("@PoSTraspasoSucursalAutorizacion", DBNullIfNothing(Item.PoSTraspasoSucursalAutorizacion)))
                            parameters.Add(New SqlParameter("@PoSTraspasoConsulta", DBNullIfNothing(Item.PoSTraspasoConsulta)))
                            parameters.Add(New SqlParameter("@PoSAlta", DBNullIfNothing(Item.PoSAlta)))
                            parameters.Add(New SqlParameter("@PoSBaja", DBNullIfNothing(Item.PoSBaja)))
                            parameters.Add(New SqlParameter("@PoSInventario", DBNullIfNothing(Item.PoSInventario)))
                            parameters.Add(New SqlParameter("@PoSExistencias", DBNullIfNothing(Item.PoSExistencias)))
                            parameters.Add(New SqlParameter("@PoSPromocionesConsulta", DBNullIfNothing(Item.PoSPromocionesConsulta)))
                            parameters.Add(New SqlParameter("@PoSPromocionesEdicion", DBNullIfNothing(Item.PoSPromocionesEdicion)))
                            parameters.Add(New SqlParameter("@PoSListaPreciosConsulta", DBNullIfNothing(Item.PoSListaPreciosConsulta)))
                            parameters.Add(New SqlParameter("@PoSListaPreciosEdicion", DBNullIfNothing(Item.PoSListaPreciosEdicion)))
                            parameters.Add(New SqlParameter("@PoSListaPreciosEdicionLista1", DBNullIfNothing(Item.PoSListaPreciosEdicionLista1)))
                            parameters.Add(New SqlParameter("@PoSParametrosGeneralesConsulta", DBNullIfNothing(Item.PoSParametrosGeneralesConsulta)))
                            parameters.Add(New SqlParameter("@PoSParametrosGeneralesEdicion", DBNullIfNothing(Item.PoSParametrosGeneralesEdicion)))
                            parameters.Add(New SqlParameter("@PoSSucursalesConsulta", DBNullIfNothing(Item.PoSSucursalesConsulta)))
                            parameters.Add(New SqlParameter("@PoSSucursalesEdicion", DBNullIfNothing(Item.PoSSucursalesEdicion)))
                            parameters.Add(New SqlParameter("@PoSProductosConsulta", DBNullIfNothing(Item.PoSProductosConsulta)))
                            parameters.Add(New SqlParameter("@PoSProductosEdicion", DBNullIfNothing(Item.PoSProductosEdicion)))
                            parameters.Add(New SqlParameter("@PoSUsuariosConsulta", DBNullIfNothing(Item.PoSUsuariosConsulta)))
                            parameters.Add(New SqlParameter("@PoSUsuariosEdicion", DBNullIfNothing(Item.PoSUsuariosEdicion)))
                            parameters.Add(New SqlParameter("@PoSSync", DBNullIfNothing(Item.PoSSync)))
                            parameters.Add(New SqlParameter("@PoSReportesSucursales", DBNullIfNothing(Item.PoSReportesSucursales)))
                            parameters.Add(New SqlParameter("@Configuracion", DBNullIfNothing(Item.Configuracion)))
                            parameters.Add(New SqlParameter("@Usuarios", DBNullIfNothing(Item.Usuarios)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(Item.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(Item.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(Item.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(Item.UsuarioEdicion)))

                            ' Same identity handling as for users, applied to Perfil so the
                            ' profile keeps the IdPerfil sent by the API. The setting is switched
                            ' OFF again before the link pass turns it ON for UsuarioPerfil.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Perfil] ON")
                            _Context.Database.ExecuteSqlCommand(sql, parameters.ToArray)
                            ' Reached only when the insert succeeded; on failure the exception
                            ' skips it.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Perfil] OFF")

                            ' Commits this profile alone. Earlier profiles are already committed,
                            ' and later ones get their own transactions.
                            dbContextTransaction.Commit()
                        End Using
                    Else
                        'Update
                        Using dbContextTransaction As DbContextTransaction = _Context.Database.BeginTransaction()
                            ' Overwrites all profile columns with the API's values, permissions
                            ' and audit fields alike; IdPerfil is used only to find the row.
                            Dim sql As String =
                                               "UPDATE [Perfil]
                                                   SET [Nombre] = @Nombre
                                                      ,[Descripcion] = @Descripcion
                                                      ,[Administrador] = @Administrador
                                                      ,[PoSCaja] = @PoSCaja
                                                      ,[PoSCierreCaja] = @PoSCierreCaja
                                                      ,[PoSFacturacion] = @PoSFacturacion
                                                      ,[PoSFacturacionGlobal] = @PoSFacturacionGlobal
                                                      ,[PoSFacturacionEmpresarial] = @PoSFacturacionEmpresarial
                                                      ,[PoSClientes] = @PoSClientes
                                                      ,[PoSVentas] = @PoSVentas
                                                      ,[PoSVentasCancelacion] = @PoSVentasCancelacion
                                                      ,[PoSTraspasoRecepcion] = @PoSTraspasoRecepcion
                                                      ,[PoSTraspasoSucursalNuevo] = @PoSTraspasoSucursalNuevo
                                                      ,[PoSTraspasoSucursalAutorizacion] = @PoSTraspasoSucursalAutorizacion
                                                      ,[PoSTraspasoConsulta] = @PoSTraspasoConsulta
                                                      ,[PoSAlta] = @PoSAlta
                                                      ,[PoSBaja] = @PoSBaja
                                                      ,[PoSInventario] = @PoSInventario
                                                      ,[PoSExistencias] = @PoSExistencias
                                                      ,[PoSPromocionesConsulta] = @PoSPromocionesConsulta
                                                      ,[PoSPromocionesEdicion] = @PoSPromocionesEdicion
                                                      ,[PoSListaPreciosConsulta] = @PoSListaPreciosConsulta
                                                      ,[PoSListaPreciosEdicion] = @PoSListaPreciosEdicion
                                                      ,[PoSListaPreciosEdicionLista1] = @PoSListaPreciosEdicionLista1
                                                      ,[PoSParametrosGeneralesConsulta] = @PoSParametrosGeneralesConsulta
                                                      ,[PoSParametrosGeneralesEdicion] = @PoSParametrosGeneralesEdicion
                                                      ,[PoSSucursalesConsulta] = @PoSSucursalesConsulta
                                                      ,[PoSSucursalesEdicion] = @PoSSucursalesEdicion
                                                      ,[PoSProductosConsulta] = @PoSProductosConsulta
                                                      ,[PoSProductosEdicion] = @PoSProductosEdicion
                                                      ,[PoSUsuariosConsulta] = @PoSUsuariosConsulta
                                                      ,[PoSUsuariosEdicion] = @PoSUsuariosEdicion
                                                      ,[PoSSync] = @PoSSync
                                                      ,[PoSReportesSucursales] = @PoSReportesSucursales
                                                      ,[Configuracion] = @Configuracion
                                                      ,[Usuarios] = @Usuarios
                                                      ,[FechaCreacion] = @FechaCreacion
                                                      ,[UsuarioCreacion] = @UsuarioCreacion
                                                      ,[FechaEdicion] = @FechaEdicion
                                                      ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdPerfil = @IdPerfil"

                            ' The same set as the insert, with IdPerfil bound last for the WHERE
                            ' clause; binding is by name, not by position.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@Nombre", DBNullIfNothing(Item.Nombre)))
                            parameters.Add(New SqlParameter("@Descripcion", DBNullIfNothing(Item.Descripcion)))
                            parameters.Add(New SqlParameter("@Administrador", DBNullIfNothing(Item.Administrador)))
                            parameters.Add(New SqlParameter("@PoSCaja", DBNullIfNothing(Item.PoSCaja)))
                            parameters.Add(New SqlParameter("@PoSCierreCaja", DBNullIfNothing(Item.PoSCierreCaja)))
                            parameters.Add(New SqlParameter("@PoSFacturacion", DBNullIfNothing(Item.PoSFacturacion)))
                            parameters.Add(New SqlParameter("@PoSFacturacionGlobal", DBNullIfNothing(Item.PoSFacturacionGlobal)))
                            parameters.Add(New SqlParameter("@PoSFacturacionEmpresarial", DBNullIfNothing(Item.PoSFacturacionEmpresarial)))
                            parameters.Add(New SqlParameter("@PoSClientes", DBNullIfNothing(Item.PoSClientes)))
                            parameters.Add(New SqlParameter("@PoSVentas", DBNullIfNothing(Item.PoSVentas)))
                            parameters.Add(New SqlParameter("@PoSVentasCancelacion", DBNullIfNothing(Item.PoSVentasCancelacion)))
                            parameters.Add(New SqlParameter("@PoSTraspasoRecepcion", DBNullIfNothing(Item.PoSTraspasoRecepcion)))
                            parameters.Add(New SqlParameter("@PoSTraspasoSucursalNuevo", DBNullIfNothing(Item.PoSTraspasoSucursalNuevo)))
                            parameters.Add(New SqlParameter("@PoSTraspasoSucursalAutorizacion", DBNullIfNothing(Item.PoSTraspasoSucursalAutorizacion)))
                            parameters.Add(New SqlParameter("@PoSTraspasoConsulta", DBNullIfNothing(Item.PoSTraspasoConsulta)))
                            parameters.Add(New SqlParameter("@PoSAlta", DBNullIfNothing(Item.PoSAlta)))
                            parameters.Add(New SqlParameter("@PoSBaja", DBNullIfNothing(Item.PoSBaja)))
                            parameters.Add(New SqlParameter("@PoSInventario", DBNullIfNothing(Item.PoSInventario)))
                            parameters.Add(New SqlParameter("@PoSExistencias", DBNullIfNothing(Item.PoSExistencias)))
                            parameters.Add(New SqlParameter("@PoSPromocionesConsulta", DBNullIfNothing(Item.PoSPromocionesConsulta)))
                            parameters.Add(New SqlParameter("@PoSPromocionesEdicion", DBNullIfNothing(Item.PoSPromocionesEdicion)))
                            parameters.Add(New SqlParameter("@PoSListaPreciosConsulta", DBNullIfNothing(Item.PoSListaPreciosConsulta)))
                            parameters.Add(New SqlParameter("@PoSListaPreciosEdicion", DBNullIfNothing(Item.PoSListaPreciosEdicion)))
                            parameters.Add(New SqlParameter("@PoSListaPreciosEdicionLista1", DBNullIfNothing(Item.PoSListaPreciosEdicionLista1)))
                            parameters.Add(New SqlParameter("@PoSParametrosGeneralesConsulta", DBNullIfNothing(Item.PoSParametrosGeneralesConsulta)))
                            parameters.Add(New SqlParameter("@PoSParametrosGeneralesEdicion", DBNullIfNothing(Item.PoSParametrosGeneralesEdicion)))
                            parameters.Add(New SqlParameter("@PoSSucursalesConsulta", DBNullIfNothing(Item.PoSSucursalesConsulta)))
                            parameters.Add(New SqlParameter("@PoSSucursalesEdicion", DBNullIfNothing(Item.PoSSucursalesEdicion)))
                            parameters.Add(New SqlParameter("@PoSProductosConsulta", DBNullIfNothing(Item.PoSProductosConsulta)))
                            parameters.Add(New SqlParameter("@PoSProductosEdicion", DBNullIfNothing(Item.PoSProductosEdicion)))
                            parameters.Add(New SqlParameter("@PoSUsuariosConsulta", DBNullIfNothing(Item.PoSUsuariosConsulta)))
                            parameters.Add(New SqlParameter("@PoSUsuariosEdicion", DBNullIfNothing(Item.PoSUsuariosEdicion)))
                            parameters.Add(New SqlParameter("@PoSSync", DBNullIfNothing(Item.PoSSync)))
                            parameters.Add(New SqlParameter("@PoSReportesSucursales", DBNullIfNothing(Item.PoSReportesSucursales)))
                            parameters.Add(New SqlParameter("@Configuracion", DBNullIfNothing(Item.Configuracion)))
                            parameters.Add(New SqlParameter("@Usuarios", DBNullIfNothing(Item.Usuarios)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(Item.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(Item.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(Item.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(Item.UsuarioEdicion)))
                            parameters.Add(New SqlParameter("@IdPerfil", DBNullIfNothing(Item.IdPerfil)))

                            ' The ON/OFF pair again wraps the statement, leaving Perfil's setting
                            ' OFF after a successful record.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Perfil] ON")
                            _Context.Database.ExecuteSqlCommand(sql, parameters.ToArray)
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Perfil] OFF")

                            ' Commits this profile's update independently of the others.
                            dbContextTransaction.Commit()
                        End Using
                    End If
                Catch ex As Exception
                    ' Sets the flag shared with the other passes, and the loop moves on to the
                    ' next profile.
                    TieneError = True
                    ' Same two-level message choice as for users, so a wrapped SQL error shows its
                    ' own text.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        ' Tagged with IdPerfil so the failing profile can be identified in the
                        ' log.
                        LlenarTxtMsg("Get >> Usuarios >> ERROR >> IdPerfil: " & Item.IdPerfil & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        ' Fallback when the exception is not wrapped two levels deep.
                        LlenarTxtMsg("Get >> Usuarios >> ERROR >> IdPerfil: " & Item.IdPerfil & " >> " & ex.Message)
                    End If
                End Try

            Next
        End If

        ' Links are applied last, after this response's users and profiles have been written. A
        ' link's IdUsuario and IdPerfil can therefore refer to records that arrived in this same
        ' run.
        If result.AllUsuarioPerfil.Count > 0 Then
            ' Loaded once like the other caches. Matching is by IdUsuarioPerfil, the link's own
            ' id, so the code makes no check on the user/profile pair it joins.
            Dim ActualUsuarioPerfilChache = (From c In _Context.UsuarioPerfil Select c).ToList
            ' Each link is applied on its own, in the order the API lists them.
            For Each Item In result.AllUsuarioPerfil
                ' One link per Try, so a failed link leaves the remaining links to run.
                Try
                    ' Nothing selects the insert of a new link. A match selects an update, which
                    ' may point the link at a different user or profile.
                    Dim ActualUsuarioPerfilEdited = (From a In ActualUsuarioPerfilChache Where a.IdUsuarioPerfil = Item.IdUsuarioPerfil Select a).SingleOrDefault
                    ' The choice rests only on the cache loaded before the loop.
                    If ActualUsuarioPerfilEdited Is Nothing Then
                        'Insert
                        Using dbContextTransaction As DbContextTransaction = _Context.Database.BeginTransaction()
                            ' The link row keeps the IdUsuarioPerfil from the API, and both
                            ' foreign ids are written as sent.
                            Dim sql = "INSERT INTO [dbo].[UsuarioPerfil]
                                                       ([IdUsuarioPerfil]
                                                       ,[IdUsuario]
                                                       ,[IdPerfil]
                                                       ,[FechaCreacion]
                                                       ,[UsuarioCreacion]
                                                       ,[FechaEdicion]
                                                       ,[UsuarioEdicion])
                                                 VALUES
                                                       (@IdUsuarioPerfil
                                                       ,@IdUsuario
                                                       ,@IdPerfil
                                                       ,@FechaCreacion
                                                       ,@UsuarioCreacion
                                                       ,@FechaEdicion
                                                       ,@UsuarioEdicion)"
                            ' One parameter per placeholder; each value is passed through
                            ' DBNullIfNothing.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdUsuarioPerfil", DBNullIfNothing(Item.IdUsuarioPerfil)))
                            parameters.Add(New SqlParameter("@IdUsuario", DBNullIfNothing(Item.IdUsuario)))
                            parameters.Add(New SqlParameter("@IdPerfil", DBNullIfNothing(Item.IdPerfil)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(Item.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(Item.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(Item.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(Item.UsuarioEdicion)))

                            ' Same identity handling, now for UsuarioPerfil; it is the last table
                            ' switched ON in the method and is switched OFF right after the
                            ' insert.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [UsuarioPerfil] ON")
                            _Context.Database.ExecuteSqlCommand(sql, parameters.ToArray)
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [UsuarioPerfil] OFF")

                            ' Commits this link alone.
                            dbContextTransaction.Commit()
                        End Using
                    Else
                        'Update
                        Using dbContextTransaction As DbContextTransaction = _Context.Database.BeginTransaction()
                            ' Rewrites both foreign ids and the audit columns; IdUsuarioPerfil is
                            ' used only in the WHERE clause.
                            Dim sql As String = "UPDATE [dbo].[UsuarioPerfil]
                                                SET [IdUsuario] = @IdUsuario
                                                  ,[IdPerfil] = @IdPerfil
                                                  ,[FechaCreacion] = @FechaCreacion
                                                  ,[UsuarioCreacion] = @UsuarioCreacion
                                                  ,[FechaEdicion] = @FechaEdicion
                                                  ,[UsuarioEdicion] = @UsuarioEdicion
                                                 WHERE IdUsuarioPerfil = @IdUsuarioPerfil"

                            ' Same values as the insert, with the key moved last for the WHERE
                            ' clause.
                            Dim parameters As New List(Of SqlParameter)
                            parameters.Add(New SqlParameter("@IdUsuario", DBNullIfNothing(Item.IdUsuario)))
                            parameters.Add(New SqlParameter("@IdPerfil", DBNullIfNothing(Item.IdPerfil)))
                            parameters.Add(New SqlParameter("@FechaCreacion", DBNullIfNothing(Item.FechaCreacion)))
                            parameters.Add(New SqlParameter("@UsuarioCreacion", DBNullIfNothing(Item.UsuarioCreacion)))
                            parameters.Add(New SqlParameter("@FechaEdicion", DBNullIfNothing(Item.FechaEdicion)))
                            parameters.Add(New SqlParameter("@UsuarioEdicion", DBNullIfNothing(Item.UsuarioEdicion)))
                            parameters.Add(New SqlParameter("@IdUsuarioPerfil", DBNullIfNothing(Item.IdUsuarioPerfil)))

                            ' The ON/OFF pair wraps the update as in the other passes.
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [UsuarioPerfil] ON")
                            _Context.Database.ExecuteSqlCommand(sql, parameters.ToArray)
                            _Context.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [UsuarioPerfil] OFF")

                            ' Without this commit, leaving the Using would roll the update back.
                            dbContextTransaction.Commit()
                        End Using
                    End If
                Catch ex As Exception
                    ' A failed link also keeps the sync date from advancing, even when every user
                    ' and profile succeeded.
                    TieneError = True
                    ' Same inner-exception choice as in the user and profile passes.
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                        ' Tagged with IdUsuarioPerfil to identify the failing link.
                        LlenarTxtMsg("Get >> Usuarios >> ERROR >> IdUsuarioPerfil: " & Item.IdUsuarioPerfil & " >> " & ex.InnerException.InnerException.Message)
                    Else
                        ' Fallback message when the exception is not wrapped two levels deep.
                        LlenarTxtMsg("Get >> Usuarios >> ERROR >> IdUsuarioPerfil: " & Item.IdUsuarioPerfil & " >> " & ex.Message)
                    End If
                End Try
            Next
        End If

        ' This point is reached even when individual records failed, because those errors are
        ' caught inside the loops. The sync date advances only when every record was written, so
        ' a failed record is requested again on the next run.
        If Not TieneError Then SyncItemSaveUpdate("Usuarios")

        ' For example, 5 users and 2 profiles give "5:2", whatever the link count and whether or
        ' not any record failed. The string reflects what the API sent, not what was written. It
        ' is built inside the Using, and the context is disposed after the value is computed.
        Return result.AllUsuarios.Count & ":" & result.AllPerfiles.Count
        End Using

    End Function

End Class
