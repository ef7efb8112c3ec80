Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports AlraTec.PoS.WinApp
Imports Xunit

''' <summary>
''' The WinApp's sync cycle (FrmInicial.Sincronizar) against the started Web API, with the branch
''' database alratecsuc of its App.config. The form runs in an AppDomain of its own whose config is
''' a copy of AlraTecPoSWinApp.exe.config pointed at the Web API under test (ALRATEC_API) and at
''' the test's user. WinForms needs an X display: run under xvfb-run.
''' </summary>
Public Class WinAppSyncTests
    Inherits ApiTest

    ''' <summary>Runs one cycle (with a token already held, when given) and returns the log box.</summary>
    Private Function Ciclo(Optional token As String = Nothing) As String
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim cfg As String = Path.Combine(Path.GetTempPath(), codigo & ".config")
        File.WriteAllText(cfg, File.ReadAllText(Path.Combine(bin, "AlraTecPoSWinApp.exe.config")).
            Replace("http://127.0.0.1:8080", Api.TrimEnd("/"c)).
            Replace("""usuarioSync"" value=""sistema""", """usuarioSync"" value=""" & codigo & """").
            Replace("""passwordSync"" value=""sistema""", """passwordSync"" value=""clave"""))
        Dim dominio = AppDomain.CreateDomain(codigo, Nothing, New AppDomainSetup With {.ApplicationBase = bin, .ConfigurationFile = cfg})
        Try
            Dim winApp = CType(dominio.CreateInstanceAndUnwrap(GetType(CicloWinApp).Assembly.FullName, GetType(CicloWinApp).FullName), CicloWinApp)
            Return winApp.Correr(token)
        Finally
            AppDomain.Unload(dominio)
            File.Delete(cfg)
        End Try
    End Function

    <Fact>
    Public Sub CicloEnviaLaVentaDeLaSucursalYRecibeLaListaDePreciosCentral()
        Token()
        ' The branch serves the test's branch unless one is already active; the central knows it.
        Sql("alratecsuc", "INSERT IGNORE INTO SucursalActiva (Id, IdSucursal) VALUES ('actual', @c)")
        Sql("alratecpos", "INSERT INTO Sucursal (IdSucursal, Nombre, IdAlmacen, IdStatus, Ticket, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido, FechaCreacion)
                           VALUES (@c, @c, @c, 'A', 0, 0, 0, 0, 0, 0, 0, 0, NOW())")
        Sql("alratecsuc", "INSERT INTO CajaApertura (Fecha, Cajero, Monto, IdSucursal, IdSucursalCaja, IdStatus, FechaCreacion) SELECT NOW(), @c, 0, IdSucursal, 0, 'A', NOW() FROM SucursalActiva LIMIT 1;
                           INSERT INTO Venta (Fecha, IdSucursal, IdCajaApertura, IdSucursalCaja, Cajero, Ticket, IdStatus, Partidas, Cantidad, DescuentoMonto, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje, SubtotalAntesDeImpuestos, Total, Facturado, Cobrado, Uber, Rappi, Didi, Vale, FechaCreacion, UsuarioCreacion)
                           SELECT NOW(), IdSucursal, LAST_INSERT_ID(), 0, @c, @c, 'A', 1, 1, 0, 0, 0, 0, 0, 10, 10, 0, 1, 0, 0, 0, 0, NOW(), @c FROM SucursalActiva LIMIT 1")
        ' A central list made after the branch's last price-list sync, stamped as its save does.
        Sql("alratecpos", "INSERT INTO ListaPrecio (Nombre, IdStatus, Uber, Rappi, Didi, FechaInicial, FechaFinal, FechaCreacion)
                           SELECT @c, 'A', 0, 0, 0, NOW(), NOW(), IFNULL(MAX(FechaUpdate), NOW()) + INTERVAL 1 SECOND FROM alratecsuc.Sync WHERE IdSync = 'ListasPrecios'")
        Sql("alratecpos", "UPDATE Sync SET FechaEdicion = (SELECT FechaCreacion FROM ListaPrecio WHERE Nombre = @c)
                           WHERE IdSync = 'ListasPrecios' AND FechaEdicion < (SELECT FechaCreacion FROM ListaPrecio WHERE Nombre = @c)")
        ' The list is assigned to this branch alone; the branch still holds an assignment the central dropped.
        Sql("alratecpos", "INSERT INTO ListaPrecioSucursal (IdListaPrecio, IdSucursal) SELECT IdListaPrecio, @c FROM ListaPrecio WHERE Nombre = @c")
        Sql("alratecsuc", "INSERT INTO ListaPrecioSucursal (IdListaPrecioSucursal, IdListaPrecio, IdSucursal)
                           SELECT IdListaPrecioSucursal + 1, IdListaPrecio, CONCAT(@c, '-') FROM alratecpos.ListaPrecioSucursal WHERE IdSucursal = @c")

        Dim log As String = Ciclo()

        Assert.Contains("Sync >> Ok", log)
        Assert.Equal(1L, Sql("alratecpos", "SELECT COUNT(*) FROM Venta WHERE Ticket = @c AND IdSync IS NOT NULL"))
        Assert.Equal(1L, Sql("alratecsuc", "SELECT COUNT(*) FROM Venta WHERE Ticket = @c AND Sync = 1"))
        Assert.Equal(1L, Sql("alratecsuc", "SELECT COUNT(*) FROM ListaPrecio WHERE Nombre = @c"))
        Assert.Equal(codigo, Sql("alratecsuc", "SELECT GROUP_CONCAT(s.IdSucursal) FROM ListaPrecioSucursal s JOIN ListaPrecio l ON l.IdListaPrecio = s.IdListaPrecio WHERE l.Nombre = @c"))
    End Sub

    <Fact>
    Public Sub CicloConservaElCodigoDePromocionQueLaSucursalUsoYNoHaEnviado()
        Token()
        Sql("alratecsuc", "INSERT IGNORE INTO SucursalActiva (Id, IdSucursal) VALUES ('actual', @c)")
        ' A central promotion with one unused code, made after the branch's last promotion sync.
        Sql("alratecpos", "INSERT INTO Promocion (Nombre, IdStatus, FechaInicial, FechaFinal, Domingo, Lunes, Martes, Miercoles, Jueves, Viernes, Sabado, Automatica, Web, PoS, AplicaProductoMenorPrecio, FechaCreacion)
                           SELECT @c, 'A', NOW(), NOW(), 1, 1, 1, 1, 1, 1, 1, 0, 0, 1, 0, IFNULL(MAX(FechaUpdate), NOW()) + INTERVAL 1 SECOND FROM alratecsuc.Sync WHERE IdSync = 'Promociones';
                           INSERT INTO PromocionCodigo (IdPromocion, Codigo, Usado, FechaCreacion, Sync) SELECT IdPromocion, @c, 0, NOW(), 1 FROM Promocion WHERE Nombre = @c;
                           UPDATE Sync SET FechaEdicion = (SELECT FechaCreacion FROM Promocion WHERE Nombre = @c)
                           WHERE IdSync = 'Promociones' AND FechaEdicion < (SELECT FechaCreacion FROM Promocion WHERE Nombre = @c)")
        ' The branch has used that code in a sale and not sent the use yet (Sync NULL).
        Sql("alratecsuc", "INSERT INTO PromocionCodigo (IdPromocionCodigo, IdPromocion, Codigo, IdSucursal, Usado, FechaCreacion)
                           SELECT IdPromocionCodigo, IdPromocion, Codigo, @c, 1, NOW() FROM alratecpos.PromocionCodigo WHERE Codigo = @c")

        Assert.Contains("Get >> Promociones >> Ok", Ciclo())
        Assert.Equal(1L, Sql("alratecsuc", "SELECT COUNT(*) FROM PromocionCodigo WHERE Codigo = @c AND Usado = 1"))
    End Sub

    <Fact>
    Public Sub TokenRechazadoDetieneElCicloConSuMensaje()
        Dim log As String = Ciclo("in{valido}")

        Assert.Matches("Sync >> ERROR >> .*401.*/sync/getAllSyncItems/\*{8}\r", log)
        Assert.DoesNotContain("Get >> ", log)
    End Sub

    Protected Overrides Sub Limpiar()
        For Each db In {"alratecpos", "alratecsuc"}
            Sql(db, "DELETE FROM Venta WHERE Ticket = @c; DELETE FROM CajaApertura WHERE Cajero = @c; DELETE FROM ListaPrecio WHERE Nombre = @c; DELETE FROM Sucursal WHERE IdSucursal = @c;
                     DELETE FROM ListaPrecioSucursal WHERE IdSucursal LIKE CONCAT(@c, '%'); DELETE FROM Promocion WHERE Nombre = @c; DELETE FROM PromocionCodigo WHERE Codigo = @c;
                     DELETE FROM LogSync WHERE IdSucursal = @c; DELETE FROM Log WHERE Usuario = @c")
        Next
        Sql("alratecsuc", "DELETE FROM SucursalActiva WHERE IdSucursal = @c; DELETE FROM Usuario WHERE Usuario = @c")
    End Sub

End Class

''' <summary>The WinApp's main window inside the test's AppDomain: one sync cycle, its log box back.</summary>
Public Class CicloWinApp
    Inherits MarshalByRefObject

    Public Function Correr(token As String) As String
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using form As New FrmInicial
            If token IsNot Nothing Then GetType(FrmInicial).GetField("_token", flags).SetValue(form, token)
            Dim ciclo = CType(GetType(FrmInicial).GetMethod("Sincronizar", flags).Invoke(form, Nothing), Task)
            While Not ciclo.IsCompleted
                Application.DoEvents()
                Thread.Sleep(20)
            End While
            Return CStr(GetType(FrmInicial).GetProperty("txtMsg", flags).GetValue(form).Text)
        End Using
    End Function
End Class
