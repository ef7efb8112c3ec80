' Saves the settings of one branch, sent as a SucursalModel, through the Entity Framework context
' in _dbEntities. It saves per-setting values, the single replenishment-order row and the dated
' per-product stock levels. Each method loads or creates the matching entities, copies values from
' the model and calls SaveChanges itself, so each call persists on its own. The two product
' methods run raw SQL inside a transaction before adding new rows. That SQL retires earlier rows
' and deletes today's, so only the rows just added stay active for the branch, or for the branch
' and product. In the 3N stock mode, the stored levels depend on the season in
' ConfiguracionPedido.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
Partial Public Class SucursalController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Inserts or updates each setting in suc.AllConfiguraciones. The branch's stored rows are
    ''' loaded once into memory and matched by IdConfiguracion. Stored settings missing from the
    ''' model are left as they are, and none are deleted.
    ''' </summary>
    Private Sub saveConfiguracion(suc As SucursalModel, token As String)
        Dim configsDB = (From c In _dbEntities.SucursalConfiguracion Where c.IdSucursal = suc.IdSucursal Select c).ToList()
        For Each config As ConfiguracionModel In suc.AllConfiguraciones
            ' SingleOrDefault throws if two stored rows for this branch share an IdConfiguracion.
            Dim configDB = (From c In configsDB
                            Where c.IdConfiguracion = config.IdConfiguracion
                            Select c).SingleOrDefault()

            ' Type and name are set only on new rows. For an existing row only Valor changes, so
            ' its stored type and name stay.
            If configDB Is Nothing Then
                configDB = New SucursalConfiguracion
                configDB.IdConfiguracion = config.IdConfiguracion
                configDB.IdTipoConfiguracion = config.IdTipoConfiguracion
                configDB.Nombre = config.Nombre
                configDB.IdSucursal = suc.IdSucursal
                _dbEntities.SucursalConfiguracion.Add(configDB)
            End If

            ' Boolean settings store the text of ValorBoolean, so True is saved as "True", and the
            ' Valor string is ignored. The comparison is case-sensitive, so any other spelling is
            ' stored from Valor as sent.
            If config.IdTipoConfiguracion = "BOOLEAN" Then
                configDB.Valor = config.ValorBoolean.ToString
            Else
                configDB.Valor = config.Valor
            End If
        Next
        ' A single SaveChanges writes all inserts and value updates together.
        _dbEntities.SaveChanges()
    End Sub

    ''' <summary>
    ''' Keeps one SucursalPedido row per branch, updating it or creating it the first time.
    ''' </summary>
    Private Sub saveSucursalPedido(suc As SucursalModel, token As String)
        ' Validation runs before anything is touched, so a missing season leaves the context
        ' unchanged.
        If suc.ConfiguracionPedido.IdTipoTemporada Is Nothing OrElse suc.ConfiguracionPedido.IdTipoTemporada = "" Then
            Throw New Exception("No se capturó la temporada de venta, requerida para el resurtido de productos.")
        End If

        ' SingleOrDefault throws if the branch already has more than one row.
        Dim sp = (From s In _dbEntities.SucursalPedido
                 Where s.IdSucursal = suc.IdSucursal
                 Select s).SingleOrDefault

        If sp Is Nothing Then
            sp = New SucursalPedido()
            _dbEntities.SucursalPedido.Add(sp)
        End If

        With sp
            .IdSucursal = suc.IdSucursal
            .IdTipoTemporada = suc.ConfiguracionPedido.IdTipoTemporada
            ' In Visual Basic a Nothing string equals "", so both an empty and a missing HoraTxt
            ' clear the hour. Any other text is parsed by ConvertToHour.
            If suc.ConfiguracionPedido.HoraTxt = "" Then
                .Hora = Nothing
            Else
                .Hora = GlobalFunctions.ConvertToHour(suc.ConfiguracionPedido.HoraTxt)
            End If
            ' Low-season (Baja_) and high-season (Alta_) day flags are copied one to one from the
            ' model.
            .Baja_Lun = suc.ConfiguracionPedido.Baja_Lun
            .Baja_Mar = suc.ConfiguracionPedido.Baja_Mar
            .Baja_Mie = suc.ConfiguracionPedido.Baja_Mie
            .Baja_Jue = suc.ConfiguracionPedido.Baja_Jue
            .Baja_Vie = suc.ConfiguracionPedido.Baja_Vie
            .Baja_Sab = suc.ConfiguracionPedido.Baja_Sab
            .Baja_Dom = suc.ConfiguracionPedido.Baja_Dom
            .Alta_Lun = suc.ConfiguracionPedido.Alta_Lun
            .Alta_Mar = suc.ConfiguracionPedido.Alta_Mar
            .Alta_Mie = suc.ConfiguracionPedido.Alta_Mie
            .Alta_Jue = suc.ConfiguracionPedido.Alta_Jue
            .Alta_Vie = suc.ConfiguracionPedido.Alta_Vie
            .Alta_Sab = suc.ConfiguracionPedido.Alta_Sab
            .Alta_Dom = suc.ConfiguracionPedido.Alta_Dom
        End With

        _dbEntities.SaveChanges()
    End Sub

    Public Sub saveSucursalProductos(suc As SucursalModel, token As String)
        ' Every earlier row for the branch goes inactive and today's rows are deleted, so saving
        ' twice in a day replaces today's set. Older days stay as inactive history. These commands
        ' and SaveChanges share one transaction, so a later failure leaves the old rows as they
        ' were.
        Using tx = _dbEntities.Database.BeginTransaction()
        Dim sSQL = "UPDATE sucursalProducto SET IdStatus = 'I' WHERE idSucursal = @p0"
        ' A Nothing branch id is passed as "" so the SQL parameter is never null.
        _dbEntities.Database.ExecuteSqlCommand(sSQL, If(suc.IdSucursal, ""))

        sSQL = "DELETE FROM sucursalProducto 
                                    WHERE idSucursal = @p0 
                                        AND fecha = @p1"
        ' The day is the server's local date as yyyy-MM-dd, and the new rows' Fecha is also built
        ' from Now, so the delete and the inserts refer to the same day.
        _dbEntities.Database.ExecuteSqlCommand(sSQL, If(suc.IdSucursal, ""), Now.ToString("yyyy-MM-dd"))

        'los checamos ahorita porque de pronto en la subasignada el producto ya no existe en la principal
        If suc.AllProductos.Where(Function(p) p.CantidadMax > 0 Or p.CantidadMed > 0 Or p.CantidadMin > 0 Or p.TemporadaAltaNivelAlto > 0 Or p.TemporadaAltaNivelMedio > 0 Or p.TemporadaAltaNivelBajo > 0 Or p.TemporadaBajaNivelAlto > 0 Or p.TemporadaBajaNivelMedio > 0 Or p.TemporadaBajaNivelBajo > 0).Select(Function(p) p).Count = 0 Then
            ' Sorting by code length first puts shorter codes ahead, giving "9", "10", "100"
            ' instead of the plain string order "10", "100", "9".
            Dim productos = (From p In _dbEntities.Producto
                            Where p.IdStatus = "A" AndAlso p.Sucursal = True
                            Order By p.CodigoProducto.Length, p.CodigoProducto).ToList()
            For Each producto In productos
                Dim sp = New SucursalProducto
                With sp
                    .Fecha = New Date(Now.Year, Now.Month, Now.Day)
                    .IdProducto = producto.IdProducto
                    .CodigoProducto = producto.CodigoProducto
                    .IdSucursal = suc.IdSucursal
                    .IdStatus = "A"

                    .Maximo = producto.MaximoSucursal
                    ' Only 4-character codes keep medium and minimum levels. For example, "1234"
                    ' copies all three catalog levels, while "12345" keeps only its maximum and
                    ' gets 0 for the others.
                    If producto.CodigoProducto.Length = 4 Then
                        .Medio = producto.MedioSucursal
                        .Minimo = producto.MinimoSucursal
                    Else
                        .Medio = 0
                        .Minimo = 0
                    End If

                    ' Default rows carry no season levels.
                    .TemporadaAltaNivelAlto = 0
                    .TemporadaAltaNivelMedio = 0
                    .TemporadaAltaNivelBajo = 0
                    .TemporadaBajaNivelAlto = 0
                    .TemporadaBajaNivelMedio = 0
                    .TemporadaBajaNivelBajo = 0

                    .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                    ' Here the token is always validated, with no "soporte" fallback as in the
                    ' other branch.
                    .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                End With
                _dbEntities.SucursalProducto.Add(sp)
            Next
        Else
            ' The stock mode is read from the submitted settings, not from the database.
            ' SingleOrDefault throws if PedidosTipoStock appears twice.
            Dim ConfigTipoStock = suc.AllConfiguraciones.Where(Function(c) c.IdConfiguracion = "PedidosTipoStock").Select(Function(c) c.Valor).SingleOrDefault
            For Each prod As ProductoExistenciaModel In suc.AllProductos
                ' Products whose levels are all zero get no row, so they drop out of today's set.
                If prod.CantidadMax > 0 Or prod.CantidadMed > 0 Or prod.CantidadMin > 0 Or prod.TemporadaAltaNivelAlto > 0 Or prod.TemporadaAltaNivelMedio > 0 Or prod.TemporadaAltaNivelBajo > 0 Or prod.TemporadaBajaNivelAlto > 0 Or prod.TemporadaBajaNivelMedio > 0 Or prod.TemporadaBajaNivelBajo > 0 Then
                    Dim sp = New SucursalProducto
                    With sp
                        .Fecha = New Date(Now.Year, Now.Month, Now.Day)
                        .IdProducto = prod.IdProducto
                        .CodigoProducto = prod.CodigoProducto
                        .IdSucursal = suc.IdSucursal
                        .IdStatus = "A"

                        ' In 3N mode each season's high level comes from the model. Otherwise both
                        ' season highs are set to CantidadMax. The medium and low season levels
                        ' are handled the same way in both cases.
                        If ConfigTipoStock IsNot Nothing AndAlso ConfigTipoStock = "3N" Then
                            .Maximo = prod.CantidadMax
                            .TemporadaAltaNivelAlto = prod.TemporadaAltaNivelAlto
                            .TemporadaBajaNivelAlto = prod.TemporadaBajaNivelAlto
                            If prod.CodigoProducto.Length = 4 Then
                                .Medio = prod.CantidadMed
                                .Minimo = prod.CantidadMin

                                .TemporadaAltaNivelMedio = prod.TemporadaAltaNivelMedio
                                .TemporadaAltaNivelBajo = prod.TemporadaAltaNivelBajo

                                .TemporadaBajaNivelMedio = prod.TemporadaBajaNivelMedio
                                .TemporadaBajaNivelBajo = prod.TemporadaBajaNivelBajo
                            Else
                                .Medio = 0
                                .Minimo = 0
                                .TemporadaAltaNivelMedio = 0
                                .TemporadaAltaNivelBajo = 0
                                .TemporadaBajaNivelMedio = 0
                                .TemporadaBajaNivelBajo = 0
                            End If
                        Else
                            .Maximo = prod.CantidadMax
                            .TemporadaAltaNivelAlto = prod.CantidadMax
                            .TemporadaBajaNivelAlto = prod.CantidadMax
                            If prod.CodigoProducto.Length = 4 Then
                                .Medio = prod.CantidadMed
                                .Minimo = prod.CantidadMin

                                .TemporadaAltaNivelMedio = prod.TemporadaAltaNivelMedio
                                .TemporadaAltaNivelBajo = prod.TemporadaAltaNivelBajo

                                .TemporadaBajaNivelMedio = prod.TemporadaBajaNivelMedio
                                .TemporadaBajaNivelBajo = prod.TemporadaBajaNivelBajo
                            Else
                                .Medio = 0
                                .Minimo = 0
                                .TemporadaAltaNivelMedio = 0
                                .TemporadaAltaNivelBajo = 0
                                .TemporadaBajaNivelMedio = 0
                                .TemporadaBajaNivelBajo = 0
                            End If
                        End If

                        .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                        ' An empty or Nothing token records "soporte" as the creating user instead
                        ' of validating it.
                        If token = "" Then
                            .UsuarioCreacion = "soporte"
                        Else
                            .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                        End If
                    End With
                    ' In 3N mode the working levels are replaced by the current season's, compared
                    ' case-insensitively. For example, with "Alta" and high-season levels 10/6/3,
                    ' Maximo, Medio and Minimo become 10, 6 and 3. For a code that is not 4
                    ' characters, Medio and Minimo become 0. Any other season keeps the
                    ' CantidadMax/Med/Min values. A Nothing season throws at ToLower, and the
                    ' uncommitted transaction is then discarded.
                    If ConfigTipoStock IsNot Nothing AndAlso ConfigTipoStock = "3N" Then 'si ya lo tenemos configurado solo pasamos la de la temporada actual
                        If suc.ConfiguracionPedido.IdTipoTemporada.ToLower = "alta" Then
                            sp.Maximo = sp.TemporadaAltaNivelAlto
                            sp.Medio = sp.TemporadaAltaNivelMedio
                            sp.Minimo = sp.TemporadaAltaNivelBajo
                        ElseIf suc.ConfiguracionPedido.IdTipoTemporada.ToLower = "baja" Then
                            sp.Maximo = sp.TemporadaBajaNivelAlto
                            sp.Medio = sp.TemporadaBajaNivelMedio
                            sp.Minimo = sp.TemporadaBajaNivelBajo
                        End If
                    End If
                    _dbEntities.SucursalProducto.Add(sp)
                End If
            Next
        End If
        _dbEntities.SaveChanges()
        ' Commit runs only after SaveChanges succeeds. Leaving the Using block without it rolls
        ' back the UPDATE and DELETE above.
        tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Resets a single product of a branch to zero levels for today, following the same retire,
    ''' delete and insert order as saveSucursalProductos.
    ''' </summary>
    Public Sub saveProducto(idSucursal As String, idProducto As Integer, codigoProducto As String, token As String)
        Using tx = _dbEntities.Database.BeginTransaction()
        Dim sSQL = "UPDATE sucursalProducto 
                                SET IdStatus = 'I' 
                                WHERE idSucursal = @p0 
                                    AND idProducto = @p1"
        ' Only this product's rows are retired, so the branch's other products keep their active
        ' rows.
        _dbEntities.Database.ExecuteSqlCommand(sSQL, If(idSucursal, ""), idProducto)

        sSQL = "DELETE FROM sucursalProducto 
                                    WHERE idSucursal = @p0 
                                        AND idProducto = @p1
                                        AND fecha = @p2"
        ' Deleting today's row for the product lets repeated calls on the same day replace it
        ' instead of stacking rows.
        _dbEntities.Database.ExecuteSqlCommand(sSQL, If(idSucursal, ""), idProducto, Now.ToString("yyyy-MM-dd"))

        Dim sp = New SucursalProducto
        With sp
            .Fecha = New Date(Now.Year, Now.Month, Now.Day)
            .IdProducto = idProducto
            .CodigoProducto = codigoProducto
            .IdSucursal = idSucursal
            .IdStatus = "A"
            ' The new active row carries zero maximum, medium and minimum.
            .Maximo = 0
            .Medio = 0
            .Minimo = 0

            .FechaCreacion = GlobalFunctions.MexicoTime(Now)
            ' The token must validate here, and there is no "soporte" fallback.
            .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
        End With
        _dbEntities.SucursalProducto.Add(sp)

        _dbEntities.SaveChanges()
        ' Nothing is committed unless SaveChanges succeeded, so a failure leaves the earlier rows
        ' unchanged.
        tx.Commit()
        End Using
    End Sub

End Class

End Namespace
