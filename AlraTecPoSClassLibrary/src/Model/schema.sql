-- MariaDB schema of AlraTecPoSEntities (databases alratecpos, alratecweb, alratecsuc).
-- One table per entity set of the model beside this file (AlraTecPoS.ssdl); no foreign key constraints,
-- since the code inserts rows before the rows they point to. Run on a database of its own.
SET NAMES utf8mb4;

CREATE TABLE `Almacen` (
  `IdAlmacen` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `NombreCorto` VARCHAR(255) NULL,
  `IdTipoAlmacen` VARCHAR(100) NULL,
  `Orden` INT NULL,
  `FacturacionEmpresarial` TINYINT(1) NOT NULL,
  `FacturacionUber` TINYINT(1) NOT NULL,
  `FacturacionDidi` TINYINT(1) NOT NULL,
  `FacturacionRappi` TINYINT(1) NOT NULL,
  `FechaCreacion` DATETIME NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdAlmacen`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Alta` (
  `IdAlta` VARCHAR(100) NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `Folio` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdAlta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `AltaProducto` (
  `IdAltaProducto` VARCHAR(100) NOT NULL,
  `IdAlta` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `CantidadExistencias` INT NOT NULL,
  `CantidadAlta` INT NOT NULL,
  `IdTipoAlta` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdAltaProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Archivo` (
  `IdArchivo` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `NombreArchivo` VARCHAR(255) NULL,
  `NombreArchivoOriginal` VARCHAR(255) NULL,
  `Accion` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdArchivo`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Aviso` (
  `IdAviso` VARCHAR(100) NOT NULL,
  `Texto` TEXT NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdAviso`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Baja` (
  `IdBaja` VARCHAR(100) NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `Folio` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdBaja`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `BajaProducto` (
  `IdBajaProducto` VARCHAR(100) NOT NULL,
  `IdBaja` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `CantidadExistencias` INT NOT NULL,
  `CantidadBaja` INT NOT NULL,
  `IdTipoBaja` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdBajaProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CajaApertura` (
  `IdCajaApertura` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `IdTipoTurno` VARCHAR(100) NULL,
  `Cajero` VARCHAR(255) NULL,
  `Monto` DOUBLE NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdSucursalCaja` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdCajaApertura`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CajaCorte` (
  `IdCajaCorte` INT NOT NULL AUTO_INCREMENT,
  `IdCajaApertura` INT NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `IdTipoTurno` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdSucursalCaja` INT NOT NULL,
  `Cajero` VARCHAR(255) NULL,
  `SaldoInicial` DOUBLE NOT NULL,
  `Venta` DOUBLE NOT NULL,
  `SaldoFinal` DOUBLE NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdCajaCorte`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Camion` (
  `IdCamion` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdCamion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Carrito` (
  `IdCarrito` INT NOT NULL AUTO_INCREMENT,
  `IdTipoPedido` VARCHAR(100) NULL,
  `Fecha` DATETIME NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NULL,
  `FechaEdicion` DATETIME NULL,
  `DeviceUUID` VARCHAR(255) NULL,
  `Token` TEXT NULL,
  PRIMARY KEY (`IdCarrito`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CarritoProducto` (
  `IdCarritoProducto` INT NOT NULL AUTO_INCREMENT,
  `IdCarrito` INT NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdProductoWeb` INT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `Cantidad` INT NOT NULL,
  `IdTamano` VARCHAR(100) NULL,
  `PrecioPublico` VARCHAR(255) NULL,
  `IEPSMonto` DOUBLE NOT NULL,
  `IEPSPorcentaje` DOUBLE NOT NULL,
  `Subtotal` DOUBLE NOT NULL,
  `SubtotalAntesDeImpuestos` DOUBLE NOT NULL,
  `IVAMonto` DOUBLE NOT NULL,
  `IVAPorcentaje` DOUBLE NOT NULL,
  `DescuentoMontoTotal` DOUBLE NOT NULL,
  `DescuentoPorcentaje` DOUBLE NOT NULL,
  `MensajeTarjeta` TEXT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdCarritoProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Categoria` (
  `IdCategoria` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IEPS` DOUBLE NULL,
  `IVA` DOUBLE NULL,
  `Orden` INT NULL,
  `SucursalInventario` TINYINT(1) NOT NULL,
  `CompraVenta` TINYINT(1) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdCategoria`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CategoriaWeb` (
  `IdCategoriaWeb` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdCategoriaWeb`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Chofer` (
  `IdChofer` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdChofer`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Cliente` (
  `IdCliente` VARCHAR(100) NOT NULL,
  `IdClienteGestor` VARCHAR(100) NULL,
  `RazonSocial` VARCHAR(255) NULL,
  `RFC` VARCHAR(100) NULL,
  `Direccion` VARCHAR(255) NULL,
  `NumeroExterior` VARCHAR(255) NULL,
  `NumeroInterior` VARCHAR(255) NULL,
  `Colonia` VARCHAR(255) NULL,
  `IdColonia` VARCHAR(100) NULL,
  `CodigoPostal` VARCHAR(100) NULL,
  `IdMunicipio` VARCHAR(100) NULL,
  `IdEstado` VARCHAR(100) NULL,
  `IdPais` VARCHAR(100) NULL,
  `Telefono1` VARCHAR(255) NULL,
  `Telefono2` VARCHAR(255) NULL,
  `Email` VARCHAR(255) NULL,
  `Email2` VARCHAR(255) NULL,
  `Email3` VARCHAR(255) NULL,
  `Email4` VARCHAR(255) NULL,
  `Email5` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `IdClienteSAP` VARCHAR(100) NULL,
  `IdRegimenFiscal` VARCHAR(100) NULL,
  PRIMARY KEY (`IdCliente`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CodigoPostal` (
  `CodigoPostal` VARCHAR(100) NOT NULL,
  `IdMunicipio` VARCHAR(100) NULL,
  `IdEstado` VARCHAR(100) NULL,
  PRIMARY KEY (`CodigoPostal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Colonia` (
  `IdColonia` VARCHAR(100) NOT NULL,
  `CodigoPostal` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  PRIMARY KEY (`IdColonia`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Concesion` (
  `IdConcesion` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `RazonSocial` VARCHAR(255) NULL,
  `RFC` VARCHAR(100) NULL,
  `IdPais` VARCHAR(100) NULL,
  `IdEstado` VARCHAR(100) NULL,
  `IdMunicipio` VARCHAR(100) NULL,
  `Direccion` VARCHAR(255) NULL,
  `NumeroExterior` VARCHAR(255) NULL,
  `NumeroInterior` VARCHAR(255) NULL,
  `IdColonia` VARCHAR(100) NULL,
  `CodigoPostal` VARCHAR(100) NULL,
  `Email` VARCHAR(255) NULL,
  `Email2` VARCHAR(255) NULL,
  `IdListaPrecio` INT NULL,
  PRIMARY KEY (`IdConcesion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Configuracion` (
  `IdConfiguracion` VARCHAR(100) NOT NULL,
  `IdTipoConfiguracion` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  `Valor` TEXT NULL,
  `Orden` INT NOT NULL,
  `PoS` TINYINT(1) NOT NULL,
  `Global` TINYINT(1) NOT NULL,
  `Sucursales` TINYINT(1) NOT NULL,
  `ValoresPermitidosGlobales` TEXT NULL,
  `ValoresPermitidosLocales` TEXT NULL,
  `Almacen` TINYINT(1) NOT NULL,
  `Produccion` TINYINT(1) NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdConfiguracion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Dispositivo` (
  `IdDispositivo` INT NOT NULL AUTO_INCREMENT,
  `NumeroDispositivo` INT NOT NULL,
  `UUID` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  PRIMARY KEY (`IdDispositivo`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Error` (
  `IdError` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `Usuario` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `URL` TEXT NULL,
  `Mensaje` TEXT NULL,
  `AppVersion` VARCHAR(255) NULL,
  `WebAPILocalVersion` VARCHAR(255) NULL,
  `DBLocalVersion` VARCHAR(255) NULL,
  `WebAPIServerVersion` VARCHAR(255) NULL,
  `DBServerVersion` VARCHAR(255) NULL,
  `DeviceUUID` VARCHAR(255) NULL,
  `DeviceIPAddressPublic` VARCHAR(255) NULL,
  `DeviceOSVersion` VARCHAR(255) NULL,
  `DevicePlatform` VARCHAR(255) NULL,
  `DeviceScreenResolution` VARCHAR(255) NULL,
  PRIMARY KEY (`IdError`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Estado` (
  `IdEstado` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdPais` VARCHAR(100) NULL,
  `Clave` VARCHAR(255) NULL,
  PRIMARY KEY (`IdEstado`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Existencia` (
  `IdExistencia` INT NOT NULL AUTO_INCREMENT,
  `IdSucursal` VARCHAR(100) NULL,
  `ExistenciasServidor` INT NOT NULL,
  `ExistenciasSucursal` INT NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdExistencia`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Factura` (
  `IdFactura` VARCHAR(100) NOT NULL,
  `IdTipoFactura` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `Folio` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `FechaInicial` DATETIME NULL,
  `FechaFinal` DATETIME NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdCliente` VARCHAR(100) NULL,
  `ReceptorRazonSocial` VARCHAR(255) NULL,
  `ReceptorRFC` VARCHAR(100) NULL,
  `ReceptorIdPais` VARCHAR(100) NULL,
  `ReceptorIdEstado` VARCHAR(100) NULL,
  `ReceptorIdMunicipio` VARCHAR(100) NULL,
  `ReceptorDireccion` VARCHAR(255) NULL,
  `ReceptorNumeroExterior` VARCHAR(255) NULL,
  `ReceptorNumeroInterior` VARCHAR(255) NULL,
  `ReceptorColonia` VARCHAR(255) NULL,
  `ReceptorIdColonia` VARCHAR(100) NULL,
  `ReceptorCodigoPostal` VARCHAR(100) NULL,
  `ReceptorEmail` VARCHAR(255) NULL,
  `ReceptorEmail2` VARCHAR(255) NULL,
  `ReceptorEmail3` VARCHAR(255) NULL,
  `ReceptorEmail4` VARCHAR(255) NULL,
  `ReceptorEmail5` VARCHAR(255) NULL,
  `Version` DOUBLE NOT NULL,
  `IdUsoCFDI` VARCHAR(100) NULL,
  `Serie` VARCHAR(255) NULL,
  `TipoDeComprobante` VARCHAR(255) NULL,
  `IdTipoPago` VARCHAR(100) NULL,
  `IdMetodoPago` VARCHAR(100) NULL,
  `IdFormaPago` VARCHAR(100) NULL,
  `IdMoneda` VARCHAR(100) NULL,
  `NoCertificado` VARCHAR(255) NULL,
  `Certificado` MEDIUMTEXT NULL,
  `LugarExpedicion` VARCHAR(255) NULL,
  `EmisorRazonSocial` VARCHAR(255) NULL,
  `EmisorRFC` VARCHAR(100) NULL,
  `EmisorRegimenFiscal` VARCHAR(255) NULL,
  `SubTotal` DOUBLE NOT NULL,
  `Descuento` DOUBLE NOT NULL,
  `Total` DOUBLE NOT NULL,
  `TotalImpuestosTrasladados` DOUBLE NULL,
  `IVATasa` DOUBLE NULL,
  `IVAImporte` DOUBLE NULL,
  `IEPSTasa` DOUBLE NULL,
  `IEPSImporte` DOUBLE NULL,
  `TimbreVersion` DOUBLE NULL,
  `XMLFile` MEDIUMTEXT NULL,
  `UUID` VARCHAR(100) NULL,
  `FechaTimbrado` DATETIME NULL,
  `RFCProvCertif` VARCHAR(255) NULL,
  `SelloCFD` TEXT NULL,
  `AcuseCancelacion` MEDIUMTEXT NULL,
  `AcuseConsultaEstatus` MEDIUMTEXT NULL,
  `ErrorTimbrado` TEXT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `IdTipoPagoFiltro` VARCHAR(100) NULL,
  `SAPDeliveryNoteDocEntry` VARCHAR(255) NULL,
  `SAPDeliveryNoteDocNum` VARCHAR(255) NULL,
  `SAPDeliveryNoteMsg` VARCHAR(255) NULL,
  `SAPInvoiceDocEntry` VARCHAR(255) NULL,
  `SAPInvoiceDocNum` VARCHAR(255) NULL,
  `SAPInvoiceMsg` VARCHAR(255) NULL,
  `SAPIncomingPaymentDocEntry` VARCHAR(255) NULL,
  `SAPIncomingPaymentDocNum` VARCHAR(255) NULL,
  `SAPIncomingPaymentMsg` VARCHAR(255) NULL,
  `SAPCreditNoteDocEntry` VARCHAR(255) NULL,
  `SAPCreditNoteDocNum` VARCHAR(255) NULL,
  `SAPCreditNoteMsg` VARCHAR(255) NULL,
  `SAPReturnsDocEntry` VARCHAR(255) NULL,
  `SAPReturnsDocNum` VARCHAR(255) NULL,
  `SAPReturnsMsg` VARCHAR(255) NULL,
  `IdTipoPlataforma` VARCHAR(100) NULL,
  `IdAlmacen` VARCHAR(100) NULL,
  `FechaTransferencia` DATETIME NULL,
  `ReferenciaBancaria` VARCHAR(255) NULL,
  `ReceptorRegimenFiscal` VARCHAR(255) NULL,
  `Periodicidad` VARCHAR(255) NULL,
  `Meses` VARCHAR(255) NULL,
  `Año` VARCHAR(255) NULL,
  `IdEventoFactura` VARCHAR(100) NULL,
  `ComisionPT` DOUBLE NULL,
  `ComisionCV` DOUBLE NULL,
  `SubTotalSinComisiones` DOUBLE NULL,
  `DescuentoSinComisiones` DOUBLE NULL,
  `IVAImporteSinComisiones` DOUBLE NULL,
  `IEPSImporteSinComisiones` DOUBLE NULL,
  `TotalImpuestosTrasladadosSinComisiones` DOUBLE NULL,
  `TotalSinComisiones` DOUBLE NULL,
  PRIMARY KEY (`IdFactura`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `FacturaConProblema` (
  `IdFactura` VARCHAR(100) NOT NULL,
  `IdTipoFactura` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `Folio` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `LugarExpedicion` VARCHAR(255) NULL,
  `IdCliente` VARCHAR(100) NULL,
  `ReceptorRazonSocial` VARCHAR(255) NULL,
  `ReceptorRFC` VARCHAR(100) NULL,
  `XMLFile` MEDIUMTEXT NULL,
  `UUID` VARCHAR(100) NULL,
  `FechaTimbrado` DATETIME NULL,
  `SelloCFD` TEXT NULL,
  `AcuseCancelacion` MEDIUMTEXT NULL,
  `AcuseConsultaEstatus` MEDIUMTEXT NULL,
  `ErrorTimbrado` TEXT NULL,
  `XMLFile_Nuevo` MEDIUMTEXT NULL,
  `UUID_Nuevo` VARCHAR(255) NULL,
  `FechaTimbrado_Nuevo` DATETIME NULL,
  `SelloCFD_Nuevo` TEXT NULL,
  `LugarExpedicion_Nuevo` VARCHAR(255) NULL,
  PRIMARY KEY (`IdFactura`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `FacturaVenta` (
  `IdFacturaVenta` VARCHAR(100) NOT NULL,
  `IdFactura` VARCHAR(100) NULL,
  `IdVenta` INT NOT NULL,
  `Ticket` VARCHAR(100) NULL,
  `IdTipoPagoFiltro` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdFacturaVenta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Fecha` (
  `Fecha` DATETIME NOT NULL,
  `IdLote` VARCHAR(100) NOT NULL,
  `Tag` INT NOT NULL,
  PRIMARY KEY (`Fecha`, `IdLote`, `Tag`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ListaPrecio` (
  `IdListaPrecio` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaInicial` DATETIME NOT NULL,
  `FechaFinal` DATETIME NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Uber` TINYINT(1) NOT NULL,
  `Rappi` TINYINT(1) NOT NULL,
  `Didi` TINYINT(1) NOT NULL,
  PRIMARY KEY (`IdListaPrecio`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ListaPrecioProducto` (
  `IdListaPrecioProducto` INT NOT NULL AUTO_INCREMENT,
  `IdListaPrecio` INT NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `PrecioLista` DOUBLE NOT NULL,
  PRIMARY KEY (`IdListaPrecioProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ListaPrecioSucursal` (
  `IdListaPrecioSucursal` INT NOT NULL AUTO_INCREMENT,
  `IdListaPrecio` INT NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  PRIMARY KEY (`IdListaPrecioSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ListaPuntos` (
  `IdListaPuntos` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaInicial` DATETIME NOT NULL,
  `FechaFinal` DATETIME NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdListaPuntos`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ListaPuntosProducto` (
  `IdListaPuntosProducto` INT NOT NULL AUTO_INCREMENT,
  `IdListaPuntos` INT NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `PuntosAcumulables` INT NOT NULL,
  `PuntosCanjeables` INT NOT NULL,
  PRIMARY KEY (`IdListaPuntosProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ListaPuntosSucursal` (
  `IdListaPuntosSucursal` INT NOT NULL AUTO_INCREMENT,
  `IdListaPuntos` INT NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  PRIMARY KEY (`IdListaPuntosSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Log` (
  `IdLog` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NULL,
  `Detalle` TEXT NULL,
  `Usuario` VARCHAR(100) NULL,
  `Item1` VARCHAR(255) NULL,
  `TipoItem1` VARCHAR(255) NULL,
  `Item2` VARCHAR(255) NULL,
  `TipoItem2` VARCHAR(255) NULL,
  `Item3` VARCHAR(255) NULL,
  `TipoItem3` VARCHAR(255) NULL,
  `Equipo` VARCHAR(255) NULL,
  `IP` VARCHAR(255) NULL,
  PRIMARY KEY (`IdLog`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `LogKeyPressed` (
  `IdLogKeyPressed` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `Ticket` VARCHAR(100) NULL,
  `KeyCode` VARCHAR(255) NULL,
  `Key` VARCHAR(255) NULL,
  PRIMARY KEY (`IdLogKeyPressed`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `LogSAP` (
  `IdLogSAP` INT NOT NULL AUTO_INCREMENT,
  `BusinessObject` VARCHAR(255) NULL,
  `Date` DATETIME NOT NULL,
  `DocNum` VARCHAR(255) NULL,
  `Comments` TEXT NULL,
  `JournalMemo` TEXT NULL,
  `FromWarehouse` VARCHAR(255) NULL,
  `Comentarios` TEXT NULL,
  `Fecha` DATETIME NOT NULL,
  PRIMARY KEY (`IdLogSAP`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `LogSAPItem` (
  `IdLogSAPItem` INT NOT NULL AUTO_INCREMENT,
  `IdLogSAP` INT NOT NULL,
  `ItemCode` VARCHAR(255) NULL,
  `ItemDescription` VARCHAR(255) NULL,
  `Quantity` INT NULL,
  `WarehouseCode` VARCHAR(255) NULL,
  `SerialNumber` VARCHAR(255) NULL,
  `SerialNumberQuantity` INT NULL,
  PRIMARY KEY (`IdLogSAPItem`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `LogSync` (
  `IdLogSync` INT NOT NULL AUTO_INCREMENT,
  `IdSucursal` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `Item` VARCHAR(255) NULL,
  `AppVersion` VARCHAR(255) NULL,
  `WebAPIServerURL` VARCHAR(255) NULL,
  `WebAPIServerVersion` VARCHAR(255) NULL,
  `DBServer` VARCHAR(255) NULL,
  `DBServerVersion` VARCHAR(255) NULL,
  `WebAPILocalURL` VARCHAR(255) NULL,
  `WebAPILocalVersion` VARCHAR(255) NULL,
  `DBLocal` VARCHAR(255) NULL,
  `DBLocalVersion` VARCHAR(255) NULL,
  `DeviceUUID` VARCHAR(255) NULL,
  `DeviceManufacturer` VARCHAR(255) NULL,
  `DeviceModel` VARCHAR(255) NULL,
  `DeviceOS` VARCHAR(255) NULL,
  `DeviceOSVersion` VARCHAR(255) NULL,
  `DevicePlatform` VARCHAR(255) NULL,
  `DeviceIPAddressPublic` VARCHAR(255) NULL,
  `DeviceScreenResolution` VARCHAR(255) NULL,
  `DeviceLat` DOUBLE NULL,
  `DeviceLng` DOUBLE NULL,
  `BrowserName` VARCHAR(255) NULL,
  `BrowserVersion` VARCHAR(255) NULL,
  `WinAppLocalVersion` VARCHAR(255) NULL,
  `VentasTotal` DOUBLE NULL,
  `VentasPagoTotal` DOUBLE NULL,
  `VentasProductoTotal` DOUBLE NULL,
  `VentasPiezas` DOUBLE NULL,
  `FacturasClienteCantidad` DOUBLE NULL,
  `FacturasClienteTotal` DOUBLE NULL,
  `FacturasClienteVentasCantidad` DOUBLE NULL,
  `FacturasClienteVentasTotal` DOUBLE NULL,
  `FacturasGlobalCantidad` DOUBLE NULL,
  `FacturasGlobalTotal` DOUBLE NULL,
  `FacturasGlobalVentasCantidad` DOUBLE NULL,
  `FacturasGlobalVentasTotal` DOUBLE NULL,
  `ExistenciasCantidad` DOUBLE NULL,
  `ExistenciasTotal` DOUBLE NULL,
  `SyncTxt` TEXT NULL,
  `UsuariosWebCantidad` DOUBLE NULL,
  `UsuariosWebPuntos` DOUBLE NULL,
  `VentaPuntosCantidad` DOUBLE NULL,
  `VentaPuntosAcumulados` DOUBLE NULL,
  `VentaPuntosCanjeados` DOUBLE NULL,
  PRIMARY KEY (`IdLogSync`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Municipio` (
  `IdMunicipio` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdEstado` VARCHAR(100) NULL,
  `IdPais` VARCHAR(100) NULL,
  PRIMARY KEY (`IdMunicipio`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Pais` (
  `IdPais` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPais`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Pedido` (
  `IdPedido` INT NOT NULL AUTO_INCREMENT,
  `Folio` VARCHAR(100) NULL,
  `IdTipoPedido` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdArchivo` INT NULL,
  `EnArmado` TINYINT(1) NOT NULL,
  `Armado` TINYINT(1) NOT NULL,
  `EnTraspaso_Ant_Tunel` TINYINT(1) NOT NULL,
  `EnTraspaso_Ant_Aduana` TINYINT(1) NOT NULL,
  `Enviado` TINYINT(1) NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `FechaEnvio` DATETIME NULL,
  `UsuarioEnvio` VARCHAR(100) NULL,
  `IdRutaConfiguracion` VARCHAR(100) NULL,
  `IdCamion` VARCHAR(100) NULL,
  `IdChofer` INT NULL,
  `Orden` INT NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `IdSync` INT NULL,
  `IdTipoTemporada` VARCHAR(100) NULL,
  `IdTipoNivel` VARCHAR(100) NULL,
  `Comentarios` TEXT NULL,
  PRIMARY KEY (`IdPedido`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PedidoProducto` (
  `IdPedidoProducto` INT NOT NULL AUTO_INCREMENT,
  `IdPedido` INT NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `Cantidad` INT NOT NULL,
  `EnArmado` TINYINT(1) NOT NULL,
  `Armado` TINYINT(1) NOT NULL,
  `CantidadArmado` INT NOT NULL,
  `EnTraspaso` TINYINT(1) NOT NULL,
  `Enviado` TINYINT(1) NOT NULL,
  `CantidadTraspaso` INT NOT NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `Orden` INT NULL,
  `OrdenTxt` VARCHAR(255) NULL,
  `CantidadExistencias` INT NOT NULL DEFAULT 0,
  `CantidadMax` INT NOT NULL DEFAULT 0,
  `CantidadPedidoSugerido` INT NOT NULL DEFAULT 0,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdPedidoProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Perfil` (
  `IdPerfil` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `Descripcion` TEXT NULL,
  `Administrador` TINYINT(1) NULL,
  `AlmacenEntradaPT` TINYINT(1) NULL,
  `AlmacenVerificacionPT` TINYINT(1) NULL,
  `AlmacenPedidos` TINYINT(1) NULL,
  `AlmacenArmado` TINYINT(1) NULL,
  `AlmacenTraspasoAlmacenDestino` TINYINT(1) NULL,
  `AlmacenTraspasoAlmacenDestinoConsulta` TINYINT(1) NULL,
  `AlmacenMovimientosEntradaPT` TINYINT(1) NULL,
  `AlmacenMovimientosTraspasoAlmacenDestino` TINYINT(1) NULL,
  `AlmacenInventario` TINYINT(1) NULL,
  `AlmacenDevolucion` TINYINT(1) NULL,
  `AlmacenDevolucionConsulta` TINYINT(1) NULL,
  `AlmacenSalidas` TINYINT(1) NULL,
  `AlmacenImpresionEtiquetas` TINYINT(1) NULL,
  `AlmacenConsultas` TINYINT(1) NULL,
  `PoSCaja` TINYINT(1) NULL,
  `PoSFacturacion` TINYINT(1) NULL,
  `PoSClientes` TINYINT(1) NULL,
  `PoSVentas` TINYINT(1) NULL,
  `PoSTraspasoRecepcion` TINYINT(1) NULL,
  `PoSInventario` TINYINT(1) NULL,
  `PoSExistencias` TINYINT(1) NULL,
  `PoSConfig` TINYINT(1) NULL,
  `PoSSync` TINYINT(1) NULL,
  `ProdPlanProduccionNuevo` TINYINT(1) NULL,
  `ProdPlanProduccion` TINYINT(1) NULL,
  `ProdPlanProduccionConsulta` TINYINT(1) NULL,
  `ProdPlanProduccionAutorizacion` TINYINT(1) NULL,
  `ProdPlanAutorizacionPantalla` TINYINT(1) NULL,
  `ProdEmpaque` TINYINT(1) NULL,
  `ProdPanificacion` TINYINT(1) NULL,
  `ProdPanificacionReposteria` TINYINT(1) NULL,
  `ProdPanificacionL3` TINYINT(1) NULL,
  `ProdPanificacionCerrar` TINYINT(1) NULL,
  `ProdPanificacionExistencias` TINYINT(1) NULL,
  `ProdPanificacionPantalla` TINYINT(1) NULL,
  `Configuracion` TINYINT(1) NULL,
  `Usuarios` TINYINT(1) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `PoSCierreCaja` TINYINT(1) NULL,
  `PoSTraspasoSucursalNuevo` TINYINT(1) NULL,
  `PoSTraspasoSucursalAutorizacion` TINYINT(1) NULL,
  `PoSBaja` TINYINT(1) NULL,
  `PoSReportesSucursales` TINYINT(1) NULL,
  `PoSFacturacionGlobal` TINYINT(1) NULL,
  `PoSProductosConsulta` TINYINT(1) NULL,
  `PoSProductosEdicion` TINYINT(1) NULL,
  `PoSUsuariosConsulta` TINYINT(1) NULL,
  `PoSUsuariosEdicion` TINYINT(1) NULL,
  `PoSListaPreciosConsulta` TINYINT(1) NULL,
  `PoSListaPreciosEdicion` TINYINT(1) NULL,
  `PoSPromocionesConsulta` TINYINT(1) NULL,
  `PoSPromocionesEdicion` TINYINT(1) NULL,
  `PoSSucursalesConsulta` TINYINT(1) NULL,
  `PoSSucursalesEdicion` TINYINT(1) NULL,
  `PoSParametrosGeneralesConsulta` TINYINT(1) NULL,
  `PoSParametrosGeneralesEdicion` TINYINT(1) NULL,
  `PoSFacturacionEmpresarial` TINYINT(1) NULL,
  `PoSAlta` TINYINT(1) NULL,
  `PoSVentasCancelacion` TINYINT(1) NULL,
  `PoSTraspasoConsulta` TINYINT(1) NULL,
  `PoSListaPreciosEdicionLista1` TINYINT(1) NULL,
  `PoSSAPInvoiceReenviar` TINYINT(1) NULL,
  `PoSSAPDeliveryNoteAbiertos` TINYINT(1) NULL,
  `PoSSAPInvoiceAbiertos` TINYINT(1) NULL,
  `PoSCierreCajaCancelacion` TINYINT(1) NULL,
  `PoSVentaEnLinea` TINYINT(1) NULL,
  `PoSPedidos` TINYINT(1) NULL,
  `PoSPedidosEdicion` TINYINT(1) NULL,
  `PoSPedidosAutorizacion` TINYINT(1) NULL,
  `PoSFacturacionPlataformas` TINYINT(1) NULL,
  `PoSPuntosPorProducto` TINYINT(1) NULL,
  `PoSPuntosPromocionesConsulta` TINYINT(1) NULL,
  `PoSPuntosPromocionesEdicion` TINYINT(1) NULL,
  `PoSPedidosSugerenciaStock` TINYINT(1) NULL,
  `PoSUsuariosFidelidad` TINYINT(1) NULL,
  PRIMARY KEY (`IdPerfil`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Producto` (
  `IdProducto` INT NOT NULL AUTO_INCREMENT,
  `CodigoProducto` VARCHAR(100) NULL,
  -- Some of the code's own statements name the product code Codigo (central and warehouse databases).
  `Codigo` VARCHAR(100) AS (`CodigoProducto`) VIRTUAL,
  `Nombre` VARCHAR(255) NULL,
  `IdCategoria` VARCHAR(100) NULL,
  `IdTipoSegmento` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `Barcode` VARCHAR(255) NULL,
  `Caducidad` TINYINT(1) NULL,
  `DiasCaducidad` INT NULL,
  `Refrigeracion` TINYINT(1) NULL,
  `NombreEtiqueta` VARCHAR(255) NULL,
  `UtilizaTagRFID` TINYINT(1) NOT NULL,
  `ProductosPorTagRFID` INT NOT NULL,
  `Imagen` MEDIUMTEXT NULL,
  `UrlImagenPoS` TEXT NULL,
  `UrlImagenWeb` TEXT NULL,
  `IEPS` DOUBLE NULL,
  `IVA` DOUBLE NULL,
  `IdClaveProdServicio` VARCHAR(100) NULL,
  `IdClaveUnidad` VARCHAR(100) NULL,
  `Sucursal` TINYINT(1) NOT NULL,
  `PedidoManual` TINYINT(1) NOT NULL,
  `PedidoAutomatico` TINYINT(1) NOT NULL,
  `ProduccionPanificacion` TINYINT(1) NULL,
  `ProduccionEmpaque` TINYINT(1) NULL,
  `MaximoSucursal` INT NOT NULL,
  `MedioSucursal` INT NOT NULL,
  `MinimoSucursal` INT NOT NULL,
  `Tanda` INT NULL,
  `TemperaturaHorno` INT NULL,
  `IdLineaPanificacion` VARCHAR(100) NULL,
  `PosicionPanificacion` INT NULL,
  `IdLineaEmpaque` VARCHAR(100) NULL,
  `PosicionEmpaque` INT NULL,
  `IdSabor` VARCHAR(100) NULL,
  `PanEnRefrigerador` TINYINT(1) NULL,
  `CantidadPorDiaInventario` INT NULL,
  `MaximoAlmacen` INT NULL,
  `MedioAlmacen` INT NULL,
  `MinimoAlmacen` INT NULL,
  `PesoEnKilos` DOUBLE NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Kit` TINYINT(1) NULL,
  `IdArchivoImagenPoS` INT NULL,
  `IdArchivoImagenWeb` INT NULL,
  `MostrarEnWeb` TINYINT(1) NULL,
  `MostrarEnApp` TINYINT(1) NULL,
  PRIMARY KEY (`IdProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ProductoKit` (
  `IdProductoKit` INT NOT NULL AUTO_INCREMENT,
  `IdProductoCompra` INT NOT NULL,
  `CodigoProductoCompra` VARCHAR(100) NULL,
  `IdProductoIncluido` INT NOT NULL,
  `CodigoProductoIncluido` VARCHAR(100) NULL,
  `Cantidad` INT NOT NULL,
  PRIMARY KEY (`IdProductoKit`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ProductoWeb` (
  `IdProductoWeb` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `IdCategoriaWeb` VARCHAR(100) NULL,
  `UrlImagen` TEXT NULL,
  `UrlImagenDetalle` TEXT NULL,
  `IdTipoSegmento` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `Orden` INT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdProductoWeb`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ProductoWebTamano` (
  `IdProductoWebTamano` INT NOT NULL AUTO_INCREMENT,
  `IdProductoWeb` INT NOT NULL,
  `IdTipoTamano` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  PRIMARY KEY (`IdProductoWebTamano`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Promocion` (
  `IdPromocion` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `Texto` TEXT NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdTipoPublico` VARCHAR(100) NULL,
  `IdTipoPromocion` VARCHAR(100) NULL,
  `IdTipoCatProdSegCompra` VARCHAR(100) NULL,
  `IdTipoCatProdSegDescuento` VARCHAR(100) NULL,
  `Porcentaje` DOUBLE NULL,
  `Monto` DOUBLE NULL,
  `TodasSucursales` TINYINT(1) NULL,
  `FechaInicial` DATETIME NOT NULL,
  `FechaFinal` DATETIME NOT NULL,
  `HoraInicial` DATETIME NULL,
  `HoraFinal` DATETIME NULL,
  `Domingo` TINYINT(1) NOT NULL,
  `Lunes` TINYINT(1) NOT NULL,
  `Martes` TINYINT(1) NOT NULL,
  `Miercoles` TINYINT(1) NOT NULL,
  `Jueves` TINYINT(1) NOT NULL,
  `Viernes` TINYINT(1) NOT NULL,
  `Sabado` TINYINT(1) NOT NULL,
  `UrlImagenPoS` TEXT NULL,
  `UrlImagenWeb` TEXT NULL,
  `IdArchivoImagenPoS` INT NULL,
  `IdArchivoImagenWeb` INT NULL,
  `Automatica` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Web` TINYINT(1) NOT NULL,
  `PoS` TINYINT(1) NOT NULL,
  `AplicaProductoMenorPrecio` TINYINT(1) NOT NULL,
  `IdCliente` VARCHAR(100) NULL,
  `GenerarCodigos` TINYINT(1) NULL,
  `CantidadCodigos` INT NULL,
  `IdAlmacenSAP` VARCHAR(100) NULL,
  `IdAlmacenTraspaso` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionCategoria` (
  `IdPromocionCategoria` INT NOT NULL AUTO_INCREMENT,
  `IdPromocion` INT NOT NULL,
  `IdCategoria` VARCHAR(100) NULL,
  `IdTipoCompraDescuento` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionCategoria`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionCodigo` (
  `IdPromocionCodigo` INT NOT NULL AUTO_INCREMENT,
  `IdPromocion` INT NOT NULL,
  `Codigo` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `Usado` TINYINT(1) NULL,
  `FechaUso` DATETIME NULL,
  `UsuarioUso` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  PRIMARY KEY (`IdPromocionCodigo`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionProducto` (
  `IdPromocionProducto` INT NOT NULL AUTO_INCREMENT,
  `IdPromocion` INT NOT NULL,
  `IdTipoCompraDescuento` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionPuntos` (
  `IdPromocionPuntos` INT NOT NULL AUTO_INCREMENT,
  `Nombre` VARCHAR(255) NULL,
  `Texto` TEXT NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdTipoPublico` VARCHAR(100) NULL,
  `IdTipoPromocion` VARCHAR(100) NULL,
  `IdTipoCatProdSegCompra` VARCHAR(100) NULL,
  `IdTipoCatProdSegDescuento` VARCHAR(100) NULL,
  `Porcentaje` DOUBLE NULL,
  `Monto` DOUBLE NULL,
  `TodasSucursales` TINYINT(1) NULL,
  `FechaInicial` DATETIME NOT NULL,
  `FechaFinal` DATETIME NOT NULL,
  `HoraInicial` DATETIME NULL,
  `HoraFinal` DATETIME NULL,
  `Domingo` TINYINT(1) NOT NULL,
  `Lunes` TINYINT(1) NOT NULL,
  `Martes` TINYINT(1) NOT NULL,
  `Miercoles` TINYINT(1) NOT NULL,
  `Jueves` TINYINT(1) NOT NULL,
  `Viernes` TINYINT(1) NOT NULL,
  `Sabado` TINYINT(1) NOT NULL,
  `UrlImagenPoS` TEXT NULL,
  `UrlImagenWeb` TEXT NULL,
  `IdArchivoImagenPoS` INT NULL,
  `IdArchivoImagenWeb` INT NULL,
  `Automatica` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Web` TINYINT(1) NOT NULL,
  `PoS` TINYINT(1) NOT NULL,
  `AplicaProductoMenorPrecio` TINYINT(1) NOT NULL,
  `IdCliente` VARCHAR(100) NULL,
  `GenerarCodigos` TINYINT(1) NULL,
  `CantidadCodigos` INT NULL,
  `IdAlmacenSAP` VARCHAR(100) NULL,
  `IdAlmacenTraspaso` VARCHAR(100) NULL,
  `AplicaAcumulacion` TINYINT(1) NULL,
  `AplicaCanje` TINYINT(1) NULL,
  PRIMARY KEY (`IdPromocionPuntos`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionPuntosCategoria` (
  `IdPromocionPuntosCategoria` INT NOT NULL AUTO_INCREMENT,
  `IdPromocionPuntos` INT NOT NULL,
  `IdTipoCompraDescuento` VARCHAR(100) NULL,
  `IdCategoria` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionPuntosCategoria`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionPuntosCodigo` (
  `IdPromocionPuntosCodigo` INT NOT NULL AUTO_INCREMENT,
  `IdPromocionPuntos` INT NOT NULL,
  `Codigo` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `Usado` TINYINT(1) NULL,
  `FechaUso` DATETIME NULL,
  `UsuarioUso` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  PRIMARY KEY (`IdPromocionPuntosCodigo`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionPuntosProducto` (
  `IdPromocionPuntosProducto` INT NOT NULL AUTO_INCREMENT,
  `IdPromocionPuntos` INT NOT NULL,
  `IdTipoCompraDescuento` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionPuntosProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionPuntosSegmento` (
  `IdPromocionPuntosSegmento` INT NOT NULL AUTO_INCREMENT,
  `IdPromocionPuntos` INT NOT NULL,
  `IdTipoCompraDescuento` VARCHAR(100) NULL,
  `IdTipoSegmento` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionPuntosSegmento`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionPuntosSucursal` (
  `IdPromocionPuntosSucursal` INT NOT NULL AUTO_INCREMENT,
  `IdPromocionPuntos` INT NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionPuntosSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionSegmento` (
  `IdPromocionSegmento` INT NOT NULL AUTO_INCREMENT,
  `IdPromocion` INT NOT NULL,
  `IdTipoSegmento` VARCHAR(100) NULL,
  `IdTipoCompraDescuento` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionSegmento`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PromocionSucursal` (
  `IdPromocionSucursal` INT NOT NULL AUTO_INCREMENT,
  `IdPromocion` INT NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPromocionSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `RutaConfiguracion` (
  `IdRutaConfiguracion` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdTipoRuta` VARCHAR(100) NULL,
  `IdTipoFrecuencia` VARCHAR(100) NULL,
  `IdAlmacen` VARCHAR(100) NULL,
  `Orden` INT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdRutaConfiguracion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `RutaConfiguracionCamion` (
  `IdRutaConfiguracionCamion` INT NOT NULL AUTO_INCREMENT,
  `IdRutaConfiguracion` VARCHAR(100) NULL,
  `IdCamion` VARCHAR(100) NULL,
  `Orden` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdRutaConfiguracionCamion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `RutaConfiguracionDetalle` (
  `IdRutaConfiguracionDetalle` INT NOT NULL AUTO_INCREMENT,
  `IdRutaConfiguracion` VARCHAR(100) NULL,
  `Dia` INT NOT NULL,
  `DiaTxt` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdRutaConfiguracionDetalle`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATFormaPago` (
  `IdFormaPago` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdFormaPago`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATImpuesto` (
  `IdImpuesto` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdImpuesto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATMeses` (
  `IdMeses` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdMeses`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATMetodoPago` (
  `IdMetodoPago` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdMetodoPago`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATMoneda` (
  `IdMoneda` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdMoneda`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATPeriodicidad` (
  `IdPeriodicidad` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdPeriodicidad`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATProductoServicio` (
  `IdClaveProdServicio` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdClaveProdServicio`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATRegimenFiscal` (
  `IdRegimenFiscal` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdRegimenFiscal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATTipoComprobante` (
  `IdTipoComprobante` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdTipoComprobante`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATUnidad` (
  `IdClaveUnidad` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  PRIMARY KEY (`IdClaveUnidad`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SATUsoCFDI` (
  `IdUsoCFDI` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `AplicaPersonaFisica` TINYINT(1) NOT NULL,
  `AplicaPersonaMoral` TINYINT(1) NOT NULL,
  PRIMARY KEY (`IdUsoCFDI`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Status` (
  `IdStatus` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Entidad` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  `Orden2` INT NULL,
  `ChartColor` VARCHAR(255) NULL,
  `ChartTexto` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdStatus`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `StatusVentaWeb` (
  `IdStatusVentaWeb` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  PRIMARY KEY (`IdStatusVentaWeb`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `StockSugerido` (
  `IdStockSugerido` VARCHAR(100) NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `DiasAEvaluar` INT NOT NULL,
  `PorcentajeEnRojoParaSugerirCambio` INT NOT NULL,
  `PorcentajeEnVerdeParaSugerirCambio` INT NOT NULL,
  `CantidadProductosAjuste` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdStockSugerido`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `StockSugeridoCalendario` (
  `IdStockSugeridoCalendario` VARCHAR(100) NOT NULL,
  `FechaInicial` DATETIME NOT NULL,
  `FechaFinal` DATETIME NOT NULL,
  `Comentarios` TEXT NULL,
  PRIMARY KEY (`IdStockSugeridoCalendario`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `StockSugeridoProducto` (
  `IdStockSugeridoProducto` VARCHAR(100) NOT NULL,
  `IdStockSugerido` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `NivelRojo` INT NOT NULL,
  `NivelAmarillo` INT NOT NULL,
  `NivelVerde` INT NOT NULL,
  `PorcentajeRojo` DOUBLE NOT NULL,
  `PorcentajeAmarillo` DOUBLE NOT NULL,
  `PorcentajeVerde` DOUBLE NOT NULL,
  `PorcentajeAzul` DOUBLE NOT NULL,
  `CantidadRojo` INT NOT NULL,
  `CantidadAmarillo` INT NOT NULL,
  `CantidadVerde` INT NOT NULL,
  `CantidadAzul` INT NOT NULL,
  `Sugerencia` TINYINT(1) NOT NULL,
  `SugerenciaNivelVerde` INT NULL,
  `SugerenciaAjuste` TEXT NULL,
  `SugerenciaError` TEXT NULL,
  PRIMARY KEY (`IdStockSugeridoProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `StockSugeridoProductoFecha` (
  `IdStockSugeridoProductoFecha` VARCHAR(100) NOT NULL,
  `IdStockSugeridoProducto` VARCHAR(100) NULL,
  `IdStockSugerido` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `Existencia` INT NOT NULL,
  `Rojo` TINYINT(1) NOT NULL,
  `Amarillo` TINYINT(1) NOT NULL,
  `Verde` TINYINT(1) NOT NULL,
  `Azul` TINYINT(1) NOT NULL,
  PRIMARY KEY (`IdStockSugeridoProductoFecha`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Sucursal` (
  `IdSucursal` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdConcesion` VARCHAR(100) NULL,
  `IdAlmacen` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdTipoSucursal` VARCHAR(100) NULL,
  `IdRutaConfiguracion` VARCHAR(100) NULL,
  `Orden` INT NULL,
  `OrdenRuta` INT NULL,
  `OrdenWeb` INT NULL,
  `PedidoColumnIndex` VARCHAR(255) NULL,
  `Ticket` INT NOT NULL,
  `TicketCodigo` VARCHAR(255) NULL,
  `Domicilio` TEXT NULL,
  `Telefono1` VARCHAR(255) NULL,
  `Telefono2` VARCHAR(255) NULL,
  `HorarioTxt` TEXT NULL,
  `IdZona` VARCHAR(100) NULL,
  `Lat` DOUBLE NULL,
  `Lng` DOUBLE NULL,
  `Zoom` INT NULL,
  `ColorHEX` VARCHAR(255) NULL,
  `VentaMovil` TINYINT(1) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `PalabraClave1` VARCHAR(255) NULL,
  `PalabraClave2` VARCHAR(255) NULL,
  `TraspasoSucursal` INT NOT NULL,
  `Baja` INT NOT NULL,
  `Factura` INT NOT NULL,
  `Cliente` INT NOT NULL,
  `Calle` VARCHAR(255) NULL,
  `NumeroInterior` VARCHAR(255) NULL,
  `IdColonia` VARCHAR(100) NULL,
  `CodigoPostal` VARCHAR(100) NULL,
  `IdMunicipio` VARCHAR(100) NULL,
  `IdEstado` VARCHAR(100) NULL,
  `IdPais` VARCHAR(100) NULL,
  `NumeroExterior` VARCHAR(255) NULL,
  `Alta` INT NOT NULL,
  `Email` VARCHAR(255) NULL,
  `EmailPassword` VARCHAR(255) NULL,
  `EmailFacturas` VARCHAR(255) NULL,
  `Pedido` INT NOT NULL,
  `StockSugerido` INT NOT NULL,
  PRIMARY KEY (`IdSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalActiva` (
  `Id` VARCHAR(100) NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  PRIMARY KEY (`Id`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalCaja` (
  `IdSucursalCaja` INT NOT NULL AUTO_INCREMENT,
  `IdSucursal` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdSucursalCaja`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalConfiguracion` (
  `IdSucursalConfiguracion` INT NOT NULL AUTO_INCREMENT,
  `IdConfiguracion` VARCHAR(100) NULL,
  `IdTipoConfiguracion` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  `Valor` TEXT NULL,
  PRIMARY KEY (`IdSucursalConfiguracion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalInventario` (
  `IdSucursalInventario` INT NOT NULL AUTO_INCREMENT,
  `IdTipoInventario` VARCHAR(100) NULL,
  `Fecha` DATETIME NOT NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdAlmacen` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `FechaInventario` DATETIME NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdSucursalInventario`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalInventarioProducto` (
  `IdSucursalInventarioProducto` INT NOT NULL AUTO_INCREMENT,
  `IdSucursalInventario` INT NOT NULL,
  `Fecha` DATETIME NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `CantidadExistencias` INT NOT NULL,
  `CantidadInventario` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdSucursalInventarioProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalMovimiento` (
  `IdSucursalMovimiento` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `IdTipoProceso` VARCHAR(100) NULL,
  `IdTipoMovimiento` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdAlmacenOrigen` VARCHAR(100) NULL,
  `IdAlmacenDestino` VARCHAR(100) NULL,
  `IdPedido` INT NULL,
  `IdTraspasoCV` INT NULL,
  `IdVenta` INT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `Kit` TINYINT(1) NULL,
  `Cantidad` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `IdProductoCompra` INT NULL,
  `CodigoProductoCompra` VARCHAR(100) NULL,
  `IdTraspasoSucursal` VARCHAR(100) NULL,
  `IdSucursalOrigen` VARCHAR(100) NULL,
  `IdSucursalDestino` VARCHAR(100) NULL,
  `IdBaja` VARCHAR(100) NULL,
  `IdTipoBaja` VARCHAR(100) NULL,
  `IdTraspasoPT` INT NULL,
  `IdAlta` VARCHAR(100) NULL,
  `IdTipoAlta` VARCHAR(100) NULL,
  PRIMARY KEY (`IdSucursalMovimiento`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalPedido` (
  `IdSucursalPedido` INT NOT NULL AUTO_INCREMENT,
  `IdSucursal` VARCHAR(100) NULL,
  `IdTipoTemporada` VARCHAR(100) NULL,
  `Baja_Lun` VARCHAR(100) NULL,
  `Baja_Mar` VARCHAR(100) NULL,
  `Baja_Mie` VARCHAR(100) NULL,
  `Baja_Jue` VARCHAR(100) NULL,
  `Baja_Vie` VARCHAR(100) NULL,
  `Baja_Sab` VARCHAR(100) NULL,
  `Baja_Dom` VARCHAR(100) NULL,
  `Alta_Lun` VARCHAR(100) NULL,
  `Alta_Mar` VARCHAR(100) NULL,
  `Alta_Mie` VARCHAR(100) NULL,
  `Alta_Jue` VARCHAR(100) NULL,
  `Alta_Vie` VARCHAR(100) NULL,
  `Alta_Sab` VARCHAR(100) NULL,
  `Alta_Dom` VARCHAR(100) NULL,
  `Hora` DATETIME NULL,
  PRIMARY KEY (`IdSucursalPedido`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `SucursalProducto` (
  `IdSucursalProducto` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `Maximo` INT NOT NULL,
  `Medio` INT NOT NULL,
  `Minimo` INT NOT NULL,
  `FechaCreacion` DATETIME NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `TemporadaAltaNivelAlto` INT NOT NULL DEFAULT 0,
  `TemporadaAltaNivelMedio` INT NOT NULL DEFAULT 0,
  `TemporadaAltaNivelBajo` INT NOT NULL DEFAULT 0,
  `TemporadaBajaNivelAlto` INT NOT NULL DEFAULT 0,
  `TemporadaBajaNivelMedio` INT NOT NULL DEFAULT 0,
  `TemporadaBajaNivelBajo` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdSucursalProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Sync` (
  `IdSync` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  `FechaUpdate` DATETIME NULL,
  `FechaEdicion` DATETIME NOT NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdSync`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Tag` (
  `IdTag` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `Hora` DATETIME NOT NULL,
  `IdTipoProceso` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `IdStatus2` VARCHAR(100) NULL,
  `IdPedido` INT NULL,
  `IdPedidoProducto` INT NULL,
  `Tag` VARCHAR(255) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `IdLote` VARCHAR(100) NULL,
  `Cantidad` INT NOT NULL,
  `FechaElaboracion` DATETIME NULL,
  `FechaCaducidad` DATETIME NULL,
  `SAPGoodsReceipt` TINYINT(1) NOT NULL,
  `SAPGoodsReceiptDocNum` VARCHAR(255) NULL,
  `SAPGoodsReceiptDefecto` TINYINT(1) NOT NULL,
  `SAPGoodsReceiptDocNumDefecto` VARCHAR(255) NULL,
  `SAPStockTransfer` TINYINT(1) NOT NULL,
  `SAPStockTransferDocNum` VARCHAR(255) NULL,
  `SAPStockTransferDefecto` TINYINT(1) NOT NULL,
  `SAPStockTransferDocNumDefecto` VARCHAR(255) NULL,
  `SAPStockTransferDocNumCancelacion` VARCHAR(255) NULL,
  `SAPStockTransferDocNumCancelado` VARCHAR(255) NULL,
  `SAPStockTransferDocNumTodosCancelados` VARCHAR(255) NULL,
  `SAPStockTransferDevolucion` TINYINT(1) NOT NULL,
  `SAPStockTransferDocNumDevolucion` VARCHAR(255) NULL,
  `SAPStockTransferMovimiento` TINYINT(1) NOT NULL,
  `SAPStockTransferDocNumMovimiento` VARCHAR(255) NULL,
  `SAPGoodsIssue` TINYINT(1) NOT NULL,
  `SAPGoodsIssueDocNum` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `FechaProductoTerminado` DATETIME NULL,
  `UsuarioProductoTerminado` VARCHAR(100) NULL,
  `FechaTraspaso` DATETIME NULL,
  `UsuarioTraspaso` VARCHAR(100) NULL,
  `FechaDefecto` DATETIME NULL,
  `UsuarioDefecto` VARCHAR(100) NULL,
  `Caducidad` TINYINT(1) NULL,
  `DiasCaducidad` INT NULL,
  `Refrigeracion` TINYINT(1) NULL,
  `FechaVerificacion` DATETIME NULL,
  `UsuarioVerificacion` VARCHAR(100) NULL,
  `FechaInactivo` DATETIME NULL,
  `UsuarioInactivo` VARCHAR(100) NULL,
  `FechaSurtido` DATETIME NULL,
  `UsuarioSurtido` VARCHAR(100) NULL,
  `IdTipoDevolucion` VARCHAR(100) NULL,
  `FechaDevolucion` DATETIME NULL,
  `UsuarioDevolucion` VARCHAR(100) NULL,
  `IdTagDevolucion` INT NULL,
  `IdTagMovimiento` INT NULL,
  `IdAlmacenOrigen` VARCHAR(100) NULL,
  `IdAlmacenDestino` VARCHAR(100) NULL,
  `FechaSalida` DATETIME NULL,
  `UsuarioSalida` VARCHAR(100) NULL,
  `IdTipoSalida` VARCHAR(100) NULL,
  `RegistradoEnTraspaso` TINYINT(1) NULL,
  `IdPedidoTemporal` INT NULL,
  `RecepcionEnSucursal` TINYINT(1) NULL,
  `CantidadRecibidaEnSucursal` INT NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdLineaEmpaque` VARCHAR(100) NULL,
  `PreVerificado` TINYINT(1) NULL,
  `FechaPreVerificacion` DATETIME NULL,
  `UsuarioPreVerificacion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdTag`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoAlmacen` (
  `IdTipoAlmacen` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoAlmacen`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoAlta` (
  `IdTipoAlta` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoAlta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoBaja` (
  `IdTipoBaja` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoBaja`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoCatProdSeg` (
  `IdTipoCatProdSeg` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  PRIMARY KEY (`IdTipoCatProdSeg`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoCompraDescuento` (
  `IdTipoCompraDescuento` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoCompraDescuento`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoConfiguracion` (
  `IdTipoConfiguracion` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  PRIMARY KEY (`IdTipoConfiguracion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoDevolucion` (
  `IdTipoDevolucion` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `IdTipoDevolucionCategoria` VARCHAR(36) NULL,
  `Orden` INT NOT NULL,
  `UsaDefecto` TINYINT(1) NOT NULL,
  `IdAlmacenDevolucion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdTipoDevolucion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoDevolucionCategoria` (
  `IdTipoDevolucionCategoria` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoDevolucionCategoria`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoFactura` (
  `IdTipoFactura` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoFactura`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoFrecuencia` (
  `IdTipoFrecuencia` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  PRIMARY KEY (`IdTipoFrecuencia`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoInventario` (
  `IdTipoInventario` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `IdTipoAlmacen` VARCHAR(36) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoInventario`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoLineaEmpaque` (
  `IdLineaEmpaque` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdLineaEmpaque`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoLineaPanificacion` (
  `IdLineaPanificacion` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdLineaPanificacion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoMovimiento` (
  `IdTipoMovimiento` VARCHAR(36) NOT NULL,
  `Nombre` VARCHAR(250) NOT NULL,
  PRIMARY KEY (`IdTipoMovimiento`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoNivelPedido` (
  `IdTipoNivelPedido` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoNivelPedido`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoPago` (
  `IdTipoPago` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `NombreTicket` VARCHAR(255) NULL,
  `MostrarTerminacionTicket` TINYINT(1) NOT NULL,
  `OrdenFactura` INT NULL,
  `IdFormaPago` VARCHAR(100) NULL,
  PRIMARY KEY (`IdTipoPago`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoPedido` (
  `IdTipoPedido` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NULL,
  PRIMARY KEY (`IdTipoPedido`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoPlataforma` (
  `IdTipoPlataforma` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  `RazonSocial` VARCHAR(255) NULL,
  `RFC` VARCHAR(100) NULL,
  `IdPais` VARCHAR(100) NULL,
  `IdEstado` VARCHAR(100) NULL,
  `IdMunicipio` VARCHAR(100) NULL,
  `Direccion` VARCHAR(255) NULL,
  `NumeroExterior` VARCHAR(255) NULL,
  `NumeroInterior` VARCHAR(255) NULL,
  `IdColonia` VARCHAR(100) NULL,
  `CodigoPostal` VARCHAR(100) NULL,
  `Email` VARCHAR(255) NULL,
  `Email2` VARCHAR(255) NULL,
  `Telefono1` VARCHAR(255) NULL,
  `Telefono2` VARCHAR(255) NULL,
  `IdCliente` VARCHAR(100) NULL,
  `ComisionPT` DOUBLE NULL,
  `ComisionCV` DOUBLE NULL,
  PRIMARY KEY (`IdTipoPlataforma`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoProceso` (
  `IdTipoProceso` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  PRIMARY KEY (`IdTipoProceso`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoPromocion` (
  `IdTipoPromocion` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NULL,
  `ValeEmpresarial` TINYINT(1) NULL,
  `Cupon` TINYINT(1) NULL,
  `PublicoGeneral` TINYINT(1) NULL,
  PRIMARY KEY (`IdTipoPromocion`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoPublico` (
  `IdTipoPublico` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NULL,
  `Detalle` TEXT NULL,
  PRIMARY KEY (`IdTipoPublico`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoRuta` (
  `IdTipoRuta` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  PRIMARY KEY (`IdTipoRuta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoSabor` (
  `IdSabor` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdSabor`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoSegmento` (
  `IdTipoSegmento` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoSegmento`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoSucursal` (
  `IdTipoSucursal` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  PRIMARY KEY (`IdTipoSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoTamano` (
  `IdTamano` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTamano`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoTemporada` (
  `IdTipoTemporada` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoTemporada`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoTurno` (
  `IdTipoTurno` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NULL,
  PRIMARY KEY (`IdTipoTurno`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoVenta` (
  `IdTipoVenta` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdTipoVenta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TipoZona` (
  `IdZona` VARCHAR(100) NOT NULL,
  `Nombre` VARCHAR(255) NULL,
  `Lat` DOUBLE NULL,
  `Lng` DOUBLE NULL,
  `Zoom` DOUBLE NULL,
  `Orden` INT NOT NULL,
  PRIMARY KEY (`IdZona`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TraspasoCV` (
  `IdTraspasoCV` INT NOT NULL AUTO_INCREMENT,
  `FechaTraspaso` DATETIME NOT NULL,
  `IdAlmacenOrigen` VARCHAR(100) NULL,
  `IdAlmacenDestino` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `SAPStockTransferDocNum` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  PRIMARY KEY (`IdTraspasoCV`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TraspasoCVProducto` (
  `IdTraspasoCVProducto` INT NOT NULL AUTO_INCREMENT,
  `IdTraspasoCV` INT NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `CantidadTraspaso` INT NOT NULL,
  `RecepcionEnSucursal` TINYINT(1) NULL,
  `CantidadRecibida` INT NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  PRIMARY KEY (`IdTraspasoCVProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TraspasoPT` (
  `IdTraspasoPT` INT NOT NULL AUTO_INCREMENT,
  `FechaTraspaso` DATETIME NOT NULL,
  `IdAlmacenOrigen` VARCHAR(100) NULL,
  `IdAlmacenDestino` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `SAPStockTransferDocNum` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  PRIMARY KEY (`IdTraspasoPT`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TraspasoPTProducto` (
  `IdTraspasoPTProducto` INT NOT NULL AUTO_INCREMENT,
  `IdTraspasoPT` INT NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `CantidadTraspaso` INT NOT NULL,
  `RecepcionEnSucursal` TINYINT(1) NULL,
  `CantidadRecibida` INT NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  PRIMARY KEY (`IdTraspasoPTProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TraspasoSucursal` (
  `IdTraspasoSucursal` VARCHAR(100) NOT NULL,
  `FechaTraspaso` DATETIME NOT NULL,
  `IdConcesion` VARCHAR(100) NULL,
  `IdAlmacenOrigen` VARCHAR(100) NULL,
  `IdAlmacenDestino` VARCHAR(100) NULL,
  `IdSucursalOrigen` VARCHAR(100) NULL,
  `IdSucursalDestino` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `Folio` VARCHAR(100) NULL,
  PRIMARY KEY (`IdTraspasoSucursal`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `TraspasoSucursalProducto` (
  `IdTraspasoSucursalProducto` VARCHAR(100) NOT NULL,
  `IdTraspasoSucursal` VARCHAR(100) NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `CantidadTraspaso` INT NOT NULL,
  `RecepcionEnSucursal` TINYINT(1) NULL,
  `CantidadRecibida` INT NULL,
  `FechaRecepcion` DATETIME NULL,
  `UsuarioRecepcion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `CantidadExistencias` INT NOT NULL,
  PRIMARY KEY (`IdTraspasoSucursalProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Usuario` (
  `IdUsuario` INT NOT NULL AUTO_INCREMENT,
  `Usuario` VARCHAR(100) NULL,
  `NumeroEmpleado` VARCHAR(255) NULL,
  `Nombre` VARCHAR(255) NULL,
  `Email` VARCHAR(255) NULL,
  `Telefono` VARCHAR(255) NULL,
  `Solicitante` VARCHAR(255) NULL,
  `Password` VARCHAR(255) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sucursales` VARCHAR(255) NULL,
  PRIMARY KEY (`IdUsuario`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UsuarioPerfil` (
  `IdUsuarioPerfil` INT NOT NULL AUTO_INCREMENT,
  `IdUsuario` INT NOT NULL,
  `IdPerfil` INT NOT NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  PRIMARY KEY (`IdUsuarioPerfil`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UsuarioWeb` (
  `Usuario` VARCHAR(100) NULL,
  `Folio` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  `Email` VARCHAR(255) NULL,
  `Telefono` VARCHAR(255) NULL,
  `Domicilio` TEXT NULL,
  `Password` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NULL,
  `FechaEdicion` DATETIME NULL,
  `IdStatus` VARCHAR(100) NULL,
  `DeviceUUID` VARCHAR(255) NULL,
  `FechaNacimiento` DATETIME NULL,
  `PuntosTotales` INT NULL,
  `Colonia` VARCHAR(255) NULL,
  `IdColonia` VARCHAR(100) NULL,
  `CodigoPostal` VARCHAR(100) NULL,
  `IdMunicipio` VARCHAR(100) NULL,
  `IdEstado` VARCHAR(100) NULL,
  `IdPais` VARCHAR(100) NULL,
  `Sexo` VARCHAR(255) NULL,
  `Avatar` MEDIUMTEXT NULL,
  `PrimerLogin` TINYINT(1) NULL,
  `PlayerId` VARCHAR(255) NULL,
  `IdUsuario` INT NOT NULL,
  `IdFacebook` VARCHAR(100) NULL,
  PRIMARY KEY (`IdUsuario`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Venta` (
  `IdVenta` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `IdTipoVenta` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdAlmacenOrigen` VARCHAR(100) NULL,
  `IdCajaApertura` INT NULL,
  `IdCajaCorte` INT NULL,
  `IdSucursalCaja` INT NULL,
  `Cajero` VARCHAR(255) NULL,
  `Ticket` VARCHAR(100) NULL,
  `IdStatus` VARCHAR(100) NULL,
  `Partidas` INT NOT NULL,
  `Cantidad` INT NOT NULL,
  `DescuentoMonto` DOUBLE NOT NULL,
  `IEPSMonto` DOUBLE NOT NULL,
  `IEPSPorcentaje` DOUBLE NOT NULL,
  `IVAMonto` DOUBLE NOT NULL,
  `IVAPorcentaje` DOUBLE NOT NULL,
  `SubtotalAntesDeImpuestos` DOUBLE NOT NULL,
  `Total` DOUBLE NOT NULL,
  `Facturado` TINYINT(1) NOT NULL,
  `Cobrado` TINYINT(1) NOT NULL,
  `Uber` TINYINT(1) NOT NULL,
  `Rappi` TINYINT(1) NOT NULL,
  `Didi` TINYINT(1) NOT NULL,
  `Vale` TINYINT(1) NOT NULL,
  `IdVale` INT NULL,
  `AppVersion` VARCHAR(255) NULL,
  `WebAPIServerURL` VARCHAR(255) NULL,
  `WebAPIServerVersion` VARCHAR(255) NULL,
  `DBServer` VARCHAR(255) NULL,
  `DBServerVersion` VARCHAR(255) NULL,
  `WebAPILocalURL` VARCHAR(255) NULL,
  `WebAPILocalVersion` VARCHAR(255) NULL,
  `DBLocal` VARCHAR(255) NULL,
  `DBLocalVersion` VARCHAR(255) NULL,
  `DeviceUUID` VARCHAR(255) NULL,
  `DeviceManufacturer` VARCHAR(255) NULL,
  `DeviceModel` VARCHAR(255) NULL,
  `DeviceOS` VARCHAR(255) NULL,
  `DeviceOSVersion` VARCHAR(255) NULL,
  `DevicePlatform` VARCHAR(255) NULL,
  `DeviceIPAddressPublic` VARCHAR(255) NULL,
  `DeviceScreenResolution` VARCHAR(255) NULL,
  `DeviceLat` DOUBLE NULL,
  `DeviceLng` DOUBLE NULL,
  `BrowserName` VARCHAR(255) NULL,
  `BrowserVersion` VARCHAR(255) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `IdStatusFactura` VARCHAR(100) NULL,
  `SAPDeliveryNoteDocNum` VARCHAR(255) NULL,
  `SAPDeliveryNoteDocEntry` VARCHAR(255) NULL,
  `SAPDeliveryNoteMsg` VARCHAR(255) NULL,
  `SAPInvoiceDocEntry` VARCHAR(255) NULL,
  `SAPInvoiceDocNum` VARCHAR(255) NULL,
  `SAPInvoiceMsg` VARCHAR(255) NULL,
  `SAPIncomingPaymentDocEntry` VARCHAR(255) NULL,
  `SAPIncomingPaymentDocNum` VARCHAR(255) NULL,
  `SAPIncomingPaymentMsg` VARCHAR(255) NULL,
  `SAPCreditNoteDocEntry` VARCHAR(255) NULL,
  `SAPCreditNoteDocNum` VARCHAR(255) NULL,
  `SAPCreditNoteMsg` VARCHAR(255) NULL,
  `SAPReturnsDocEntry` VARCHAR(255) NULL,
  `SAPReturnsDocNum` VARCHAR(255) NULL,
  `SAPReturnsMsg` VARCHAR(255) NULL,
  `IdAlmacenTraspaso` VARCHAR(100) NULL,
  `SAPStockTransferDocEntry` VARCHAR(255) NULL,
  `SAPStockTransferDocNum` VARCHAR(255) NULL,
  `SAPStockTransferMsg` VARCHAR(255) NULL,
  `SAPStockTransferCancelDocEntry` VARCHAR(255) NULL,
  `SAPStockTransferCancelDocNum` VARCHAR(255) NULL,
  `SAPStockTransferCancelMsg` VARCHAR(255) NULL,
  `PedidoPlataforma` VARCHAR(255) NULL,
  `Ventaweb` TINYINT(1) NULL,
  `IdCarrito` INT NULL,
  `IdPayPal` VARCHAR(100) NULL,
  `IdTipoPedido` VARCHAR(100) NULL,
  `Domicilio` TEXT NULL,
  `UserLatitude` DOUBLE NULL,
  `UserLongitude` DOUBLE NULL,
  `Municipio` VARCHAR(255) NULL,
  `IdStatusVentaWeb` VARCHAR(100) NULL,
  `MotivoCancelacion` TEXT NULL,
  `NombreCliente` VARCHAR(255) NULL,
  `IdUsuarioWeb` INT NULL,
  `FolioUsuarioWeb` VARCHAR(255) NULL,
  `PuntosAcumulados` INT NULL,
  `PuntosCanjeados` INT NULL,
  `ComisionPT` DOUBLE NULL,
  `ComisionCV` DOUBLE NULL,
  `SubTotalConComisiones` DOUBLE NULL,
  `DescuentoConComisiones` DOUBLE NULL,
  `IVAImporteConComisiones` DOUBLE NULL,
  `IEPSImporteConComisiones` DOUBLE NULL,
  `TotalImpuestosTrasladadosConComisiones` DOUBLE NULL,
  `TotalConComisiones` DOUBLE NULL,
  `SubTotalSinComisiones` DOUBLE NULL,
  `DescuentoSinComisiones` DOUBLE NULL,
  `IVAImporteSinComisiones` DOUBLE NULL,
  `IEPSImporteSinComisiones` DOUBLE NULL,
  `TotalImpuestosTrasladadosSinComisiones` DOUBLE NULL,
  `TotalSinComisiones` DOUBLE NULL,
  PRIMARY KEY (`IdVenta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `VentaPago` (
  `IdVentaPago` INT NOT NULL AUTO_INCREMENT,
  `IdVenta` INT NOT NULL,
  `IdTipoPago` VARCHAR(100) NULL,
  `Monto` DOUBLE NOT NULL,
  `Terminacion` VARCHAR(255) NULL,
  `Aprobacion` VARCHAR(255) NULL,
  `EfectivoRecibido` DOUBLE NULL,
  `Cambio` DOUBLE NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  PRIMARY KEY (`IdVentaPago`, `IdVenta`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `VentaProducto` (
  `IdVentaProducto` INT NOT NULL AUTO_INCREMENT,
  `IdVenta` INT NOT NULL,
  `NumeroPartida` INT NOT NULL,
  `IdProducto` INT NOT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `Kit` TINYINT(1) NULL,
  `Cantidad` DOUBLE NOT NULL,
  `IdListaPrecio` INT NOT NULL,
  `PrecioLista` DOUBLE NOT NULL,
  `PrecioPublico` DOUBLE NOT NULL,
  `IdPromocion` INT NULL,
  `DescuentoMontoUnitario` DOUBLE NOT NULL,
  `DescuentoMontoTotal` DOUBLE NOT NULL,
  `DescuentoPorcentaje` DOUBLE NOT NULL,
  `IEPSMonto` DOUBLE NOT NULL,
  `IEPSPorcentaje` DOUBLE NOT NULL,
  `IVAMonto` DOUBLE NOT NULL,
  `IVAPorcentaje` DOUBLE NOT NULL,
  `SubtotalAntesDeImpuestos` DOUBLE NOT NULL,
  `Subtotal` DOUBLE NOT NULL,
  `IdClaveProdServicio` VARCHAR(100) NULL,
  `IdClaveUnidad` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `CodigoPromocion` VARCHAR(100) NULL,
  `IdAlmacenTraspaso` VARCHAR(100) NULL,
  `SAPStockTransferDocEntry` VARCHAR(255) NULL,
  `SAPStockTransferDocNum` VARCHAR(255) NULL,
  `SAPStockTransferMsg` VARCHAR(255) NULL,
  `SAPStockTransferCancelDocEntry` VARCHAR(255) NULL,
  `SAPStockTransferCancelDocNum` VARCHAR(255) NULL,
  `SAPStockTransferCancelMsg` VARCHAR(255) NULL,
  `IEPSMontoPrecioLista` DOUBLE NULL,
  `IVAMontoPrecioLista` DOUBLE NULL,
  `SubtotalAntesDeImpuestosPrecioLista` DOUBLE NULL,
  `SubtotalPrecioLista` DOUBLE NULL,
  `IdUsuarioWeb` INT NULL,
  `FolioUsuarioWeb` VARCHAR(255) NULL,
  `PuntosAcumulados` INT NULL,
  `PuntosCanjeados` INT NULL,
  `ComisionPT` DOUBLE NULL,
  `ComisionCV` DOUBLE NULL,
  `SubTotalConComisiones` DOUBLE NULL,
  `IVAImporteConComisiones` DOUBLE NULL,
  `IEPSImporteConComisiones` DOUBLE NULL,
  `TotalConComisiones` DOUBLE NULL,
  `SubTotalSinComisiones` DOUBLE NULL,
  `DescuentoSinComisiones` DOUBLE NULL,
  `IVAImporteSinComisiones` DOUBLE NULL,
  `IEPSImporteSinComisiones` DOUBLE NULL,
  `TotalImpuestosTrasladadosSinComisiones` DOUBLE NULL,
  `TotalSinComisiones` DOUBLE NULL,
  PRIMARY KEY (`IdVentaProducto`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `VentaPuntos` (
  `IdVentaPuntos` INT NOT NULL AUTO_INCREMENT,
  `Fecha` DATETIME NOT NULL,
  `Ticket` VARCHAR(100) NULL,
  `IdSucursal` VARCHAR(100) NULL,
  `IdProducto` INT NULL,
  `CodigoProducto` VARCHAR(100) NULL,
  `Cantidad` INT NULL,
  `PrecioPublico` DOUBLE NULL,
  `Subtotal` DOUBLE NULL,
  `IdUsuarioWeb` INT NOT NULL,
  `FolioUsuarioWeb` VARCHAR(255) NULL,
  `PuntosAcumulados` INT NULL,
  `PuntosCanjeados` INT NULL,
  `IdTipoVenta` VARCHAR(100) NULL,
  `FechaCreacion` DATETIME NOT NULL,
  `UsuarioCreacion` VARCHAR(100) NULL,
  `FechaEdicion` DATETIME NULL,
  `UsuarioEdicion` VARCHAR(100) NULL,
  `Sync` TINYINT(1) NULL,
  `FechaSync` DATETIME NULL,
  `IdSync` INT NULL,
  `Folio` VARCHAR(100) NULL,
  `AbonoDirecto` TINYINT(1) NULL,
  `Observaciones` TEXT NULL,
  PRIMARY KEY (`IdVentaPuntos`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Version` (
  `Id` VARCHAR(100) NOT NULL,
  `Version` VARCHAR(255) NULL,
  `VersionDB` VARCHAR(255) NULL,
  `VersionWebAPI` VARCHAR(255) NULL,
  `VersionWebApp` VARCHAR(255) NULL,
  `VersionWinApp` VARCHAR(255) NULL,
  PRIMARY KEY (`Id`)
) ENGINE=InnoDB ROW_FORMAT=DYNAMIC DEFAULT CHARSET=utf8mb4;
