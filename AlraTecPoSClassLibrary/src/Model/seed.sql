-- Rows the program reads as fixed catalogs (codes it writes itself and looks up by name), loaded
-- with schema.sql into each new PoS database.

-- Statuses the stock, order and transfer routes write and join their lists on.
INSERT IGNORE INTO `Status` (`IdStatus`, `Nombre`, `Entidad`, `Orden`, `FechaCreacion`) VALUES
  ('A', 'Activo', 'General', 1, NOW()), ('I', 'Inactivo', 'General', 2, NOW()),
  ('PEN', 'Pendiente', 'Pedido', 3, NOW()), ('PR', 'En Proceso', 'Inventario', 4, NOW()),
  ('TER', 'Terminado', 'Inventario', 5, NOW()), ('ENV', 'Enviado', 'Traspaso', 6, NOW()),
  ('EN_REC', 'En Recepción', 'Traspaso', 7, NOW()), ('REC', 'Recibido', 'Traspaso', 8, NOW()),
  ('CAN', 'Cancelado', 'General', 9, NOW());
-- Sync rows whose edit stamp the saves of branch settings update.
INSERT IGNORE INTO `Sync` (`IdSync`, `Nombre`, `Orden`, `FechaEdicion`) VALUES ('Sucursales', 'Sucursales', 1, NOW());
-- Catalog, product, price-list and promotion saves: the status a deleted promotion keeps, the Sync
-- rows their saves stamp, and the promotion and audience types the promotions and the till read.
INSERT IGNORE INTO `Status` (`IdStatus`, `Nombre`, `Entidad`, `Orden`, `FechaCreacion`) VALUES
  ('DEL', 'Eliminado', 'General', 10, NOW());
INSERT IGNORE INTO `Sync` (`IdSync`, `Nombre`, `Orden`, `FechaEdicion`) VALUES
  ('Configuracion', 'Configuración', 2, NOW()), ('Productos', 'Productos', 3, NOW()),
  ('ListasPrecios', 'Listas de Precios', 4, NOW()), ('ListasPuntos', 'Listas de Puntos', 5, NOW()),
  ('Promociones', 'Promociones', 6, NOW()), ('PromocionesPuntos', 'Promociones de Puntos', 7, NOW());
INSERT IGNORE INTO `TipoPromocion` (`IdTipoPromocion`, `Nombre`, `Orden`, `ValeEmpresarial`, `Cupon`, `PublicoGeneral`) VALUES
  ('MONTO', 'Descuento por Monto', 1, 1, 1, 1), ('PORC', 'Descuento por Porcentaje', 2, 1, 1, 1),
  ('PORC2', 'Porcentaje en el 2o Producto', 3, 0, 0, 1), ('CUMPL', 'Cumpleaños', 4, 0, 0, 0),
  ('CUPON', 'Cupón', 5, 0, 1, 0);
INSERT IGNORE INTO `TipoPublico` (`IdTipoPublico`, `Nombre`, `Orden`, `Detalle`) VALUES
  ('PUB', 'Público en General', 1, NULL), ('LEA', 'Lealtad', 2, NULL), ('EMP', 'Empleados', 3, NULL),
  ('CUPON', 'Cupón', 4, NULL), ('VEMPR', 'Vale Empresarial', 5, NULL);
-- Sync rows the sync routes stamp or read: pulls of the branches, transfers, customers, updates.
INSERT IGNORE INTO `Sync` (`IdSync`, `Nombre`, `Orden`, `FechaEdicion`) VALUES
  ('Catalogos', 'Catálogos', 8, NOW()), ('Usuarios', 'Usuarios', 9, NOW()), ('Pedidos', 'Pedidos', 10, NOW()),
  ('TraspasosPT', 'Traspasos PT', 11, NOW()), ('TraspasosCV', 'Traspasos Compra-Venta', 12, NOW()),
  ('TraspasosSUC', 'Traspasos entre Sucursales', 13, NOW()), ('Clientes', 'Clientes', 14, NOW()),
  ('WinApp', 'WinApp', 15, '2000-01-01'), ('WebAPI', 'WebAPI', 16, '2000-01-01'), ('WebApp', 'WebApp', 17, '2000-01-01');
-- The other sync items (GlobalConstants.SYNC_*), and the minutes between the WinApp's sync
-- cycles. The program updates (Database, WinApp, WebAPI, WebApp) are stamped as never published,
-- so a branch downloads none until the central stamps one.
INSERT IGNORE INTO `Sync` (`IdSync`, `Nombre`, `Orden`, `FechaEdicion`) VALUES
  ('Database', 'Base de Datos', 18, '2000-01-01'), ('Version', 'Versión', 19, NOW()),
  ('CatalogosPais', 'Catálogos del País', 20, NOW()), ('Status', 'Estatus', 21, NOW()),
  ('Rutas', 'Rutas', 22, NOW()), ('Almacenes', 'Almacenes', 23, NOW()),
  ('Concesiones', 'Concesiones', 24, NOW()), ('Categorias', 'Categorías', 25, NOW()),
  ('Archivos', 'Archivos', 26, NOW()), ('PromoCodigos', 'Códigos de Promoción', 27, NOW()),
  ('SyncAllExistencias', 'Existencias', 28, NOW());
INSERT IGNORE INTO `Configuracion` (`IdConfiguracion`, `Nombre`, `Valor`, `Orden`, `PoS`, `Global`, `Sucursales`, `Almacen`, `Produccion`, `UsuarioCreacion`, `FechaCreacion`) VALUES
  ('SyncTime', 'Minutos entre sincronizaciones', '60', 1, 1, 0, 0, 0, 0, 'sistema', NOW());
-- Seasons and order levels the order routes name (their names are read back with Single).
INSERT IGNORE INTO `TipoTemporada` (`IdTipoTemporada`, `Nombre`, `Orden`) VALUES ('ALTA', 'Temporada Alta', 1), ('BAJA', 'Temporada Baja', 2);
INSERT IGNORE INTO `TipoNivelPedido` (`IdTipoNivelPedido`, `Nombre`, `Orden`) VALUES ('ALTO', 'Alto', 1), ('MEDIO', 'Medio', 2), ('BAJO', 'Bajo', 3);
-- Settings the till and the ticket printer read with Single(); "Sucursal" hands each to the
-- branch's own SucursalConfiguracion row. EFE: the payment type the sale writes for cash.
INSERT IGNORE INTO `Configuracion` (`IdConfiguracion`, `Nombre`, `Valor`, `Orden`, `PoS`, `Global`, `Sucursales`, `Almacen`, `Produccion`, `FechaCreacion`) VALUES
  ('VentaSoloExistencias', 'Venta solo con existencias', 'Sucursal', 1, 1, 1, 1, 0, 0, NOW()),
  ('Ticket', 'Imprimir ticket', 'Sucursal', 2, 1, 1, 1, 0, 0, NOW()),
  ('TicketMensaje', 'Impresora y mensajes del ticket', 'Sucursal', 3, 1, 1, 1, 0, 0, NOW());
INSERT IGNORE INTO `TipoPago` (`IdTipoPago`, `Nombre`, `NombreTicket`, `MostrarTerminacionTicket`, `OrdenFactura`, `IdFormaPago`) VALUES
  ('EFE', 'Efectivo', 'EFECTIVO', 0, 1, '01');
