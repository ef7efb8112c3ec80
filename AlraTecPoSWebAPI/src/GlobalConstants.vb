''' <summary>
''' Holds the fixed string codes used across the Web API: status and process codes, log item labels,
''' promotion and payment types, warehouse numbers, sync section and action names, and exception
''' messages. Every member is a Public Const String, so the class keeps no state and is read as
''' GlobalConstants.NAME without an instance. VB inlines Const values at compile time into every
''' referencing assembly, so a changed value reaches other assemblies only after they are rebuilt.
''' Several groups reuse the same literal, so a code has meaning only next to the field it is
''' compared against.
''' </summary>
Public Class GlobalConstants

    Public Const OK As String = "OK"
    ''' <summary>
    ''' USUARIO_SISTEMA is all lowercase, so a case-sensitive equality test against "Sistema" would
    ''' not match it.
    ''' </summary>
    Public Const USUARIO_SISTEMA As String = "sistema"

    ''' <summary>
    ''' Standard MIME type strings for JSON and URL-encoded form bodies, usable directly as
    ''' Content-Type header values.
    ''' </summary>
    Public Const CONTENT_TYPE_JSON As String = "application/json"
    Public Const CONTENT_TYPE_URLENCODED As String = "application/x-www-form-urlencoded"

    ''' <summary>
    ''' Status codes run from one to six characters ("A" up to "EN_ARM"), so any field that stores
    ''' them must hold at least six characters.
    ''' </summary>
    Public Const STATUS_ACTIVO As String = "A"
    Public Const STATUS_INACTIVO As String = "I"
    Public Const STATUS_PENDIENTE As String = "PEN"
    Public Const STATUS_EN_PROCESO As String = "PR"
    Public Const STATUS_TERMINADO As String = "TER"
    Public Const STATUS_VERIFICADO As String = "VER"
    Public Const STATUS_DEFECTO As String = "DEF"
    Public Const STATUS_ERROR As String = "ERR"
    ''' <summary>
    ''' Each EN_ code ends with a shorter code ("EN_REC" ends in "REC"), so a Contains or EndsWith
    ''' test for "REC" would match both; only whole-value equality separates them.
    ''' </summary>
    Public Const STATUS_EN_ARMADO As String = "EN_ARM"
    Public Const STATUS_ARMADO_CONFIRMADO As String = "ARM"
    Public Const STATUS_EN_TRASPASO As String = "EN_TRA"
    Public Const STATUS_ENVIADO As String = "ENV"
    Public Const STATUS_EN_RECEPCION As String = "EN_REC"
    Public Const STATUS_RECIBIDO As String = "REC"
    Public Const STATUS_CANCELADO As String = "CAN"
    Public Const STATUS_DEVUELTO As String = "DEV"
    Public Const STATUS_CADUCADO As String = "CAD"
    Public Const STATUS_SALIDA As String = "SAL"
    Public Const STATUS_ELIMINADO As String = "DEL"
    Public Const STATUS_FACTURADO As String = "FAC"

    ''' <summary>
    ''' "ARM", "DEV" and "SAL" are both process codes here and status codes above, so a bare "ARM"
    ''' cannot be classed as process or status without knowing which field it came from.
    ''' </summary>
    Public Const PROCESO_PRODUCTO_TERMINADO As String = "PT"
    Public Const PROCESO_TRASPASO_SUCURSALES As String = "TRA"
    Public Const PROCESO_ARMADO_PEDIDO As String = "ARM"
    Public Const PROCESO_DEVOLUCION As String = "DEV"
    Public Const PROCESO_MOVIMIENTO_ENTRE_ALMACENES As String = "MOV"
    Public Const PROCESO_ALTA As String = "ALT"
    Public Const PROCESO_SALIDA_BAJA As String = "SAL"
    ''' <summary>
    ''' Same value "TRA" as PROCESO_TRASPASO_SUCURSALES, so a comparison against either name matches
    ''' the same stored data and the two cannot be told apart at run time.
    ''' </summary>
    Public Const PROCESO_TRASPASO_A_SUCURSAL As String = "TRA"
    Public Const PROCESO_VENTA As String = "VEN"

    ''' <summary>
    ''' Log item labels are display text, not short codes: some contain spaces ("Sucursal Origen")
    ''' and accented letters ("Promoción"), so the source file's encoding must keep the non-ASCII
    ''' characters intact.
    ''' </summary>
    Public Const LOGITEM_USUARIO As String = "Usuario"
    Public Const LOGITEM_PERFIL As String = "Perfil"
    Public Const LOGITEM_CAJA As String = "Caja"
    Public Const LOGITEM_CAJA_APERTURA As String = "Apertura"
    Public Const LOGITEM_CAJA_CIERRE As String = "Cierre"
    Public Const LOGITEM_VENTA As String = "Venta"
    Public Const LOGITEM_TICKET As String = "Ticket"
    Public Const LOGITEM_FACTURA As String = "Factura"
    Public Const LOGITEM_ARCHIVO As String = "Archivo"
    Public Const LOGITEM_PEDIDO As String = "Pedido"
    Public Const LOGITEM_TRASPASO_PT As String = "TraspasoPT"
    Public Const LOGITEM_TRASPASO_CV As String = "TraspasoCV"
    Public Const LOGITEM_TRASPASO_SUC As String = "TraspasoSuc"
    Public Const LOGITEM_ALTA As String = "Alta"
    Public Const LOGITEM_BAJA As String = "Baja"
    Public Const LOGITEM_INVENTARIO As String = "Inventario"
    Public Const LOGITEM_EXISTENCIAS As String = "Existencias"
    Public Const LOGITEM_PRODUCTO As String = "Producto"
    Public Const LOGITEM_SUCURSAL As String = "Sucursal"
    Public Const LOGITEM_SUCURSAL_ORIGEN As String = "Sucursal Origen"
    Public Const LOGITEM_SUCURSAL_DESTINO As String = "Sucursal Destino"
    Public Const LOGITEM_FECHA As String = "Fecha"
    Public Const LOGITEM_PROMOCION As String = "Promoción"
    Public Const LOGITEM_LISTA_PRECIOS As String = "Lista de Precios"
    Public Const LOGITEM_PROMOCION_PUNTOS As String = "Promoción de Puntos"
    Public Const LOGITEM_LISTA_PUNTOS As String = "Lista de Puntos"
    Public Const LOGITEM_SYNC As String = "Sync"
    Public Const LOGITEM_CLIENTE As String = "Cliente"
    Public Const LOGITEM_EMAIL As String = "Email"

    ''' <summary>
    ''' Two camelCase values differing only in their first word; they match only when spelled and
    ''' cased exactly as written.
    ''' </summary>
    Public Const SERVIDOR_DESAROLLO As String = "developmentServer"
    Public Const SERVIDOR_PRODUCCION As String = "productionServer"

    ''' <summary>
    ''' Full sentences with accented characters rather than codes; any code that compares an
    ''' exception message against them depends on this exact wording.
    ''' </summary>
    Public Const EXCEPTION_TOKEN_INVALIDO As String = "El token es inválido"
    Public Const EXCEPTION_PARAMETROS_INVALIDOS As String = "Los parámetros envíados al WebAPI son inválidos"
    Public Const EXCEPTION_MODELO_INVALIDO As String = "El modelo envíado al WebAPI es inválido"

    ''' <summary>
    ''' Warehouse numbers are strings, so comparisons are textual: "201" does not equal "0201", and
    ''' a text sort would place a code like "1000" before "201".
    ''' </summary>
    Public Const ALMACEN_PRODUCTO_TERMINADO As String = "201"
    Public Const ALMACEN_PRODUCTO_TERMINADO_DEFECTOS As String = "205"
    Public Const ALMACEN_REDECORACION_DE_VENTAS As String = "204"
    Public Const ALMACEN_DEVOLUCIONES_MERMAS_DE_SUCURSALES As String = "300"

    Public Const TIPO_SUCURSAL_PLS As String = "PLS"
    Public Const TIPO_SUCURSAL_CONCESION As String = "CON"

    Public Const TIPO_PUBLICO_PUBLICO As String = "PUB"
    Public Const TIPO_PUBLICO_LEALTAD As String = "LEA"
    Public Const TIPO_PUBLICO_EMPLEADOS As String = "EMP"

    ''' <summary>
    ''' "PORC" is a prefix of "PORC2", so a StartsWith("PORC") test would accept both types; only
    ''' exact equality separates them.
    ''' </summary>
    Public Const TIPO_PROMOCION_MONTO As String = "MONTO"
    Public Const TIPO_PROMOCION_PORCENTAJE As String = "PORC"
    Public Const TIPO_PROMOCION_PORCENTAJE_2o_PRODUCTO As String = "PORC2"
    Public Const TIPO_PROMOCION_CUMPLEAÑOS As String = "CUMPL"
    Public Const TIPO_PROMOCION_CUPON As String = "CUPON"
    Public Const TIPO_PROMOCION_VALE_EMPRESARIAL As String = "VEMPR"

    ''' <summary>
    ''' The categoria, producto and segmento groups reuse "all", "COM" and "DESC", and
    ''' TIPO_COMPRA_DESC_ITEM repeats "COM" and "DESC"; these groups are interchangeable by value,
    ''' and "all" is the only lowercase code among them.
    ''' </summary>
    Public Const PROMOCION_CATEGORIA_TODAS As String = "all"
    Public Const PROMOCION_CATEGORIA_COMPRA As String = "COM"
    Public Const PROMOCION_CATEGORIA_DESCUENTO As String = "DESC"

    Public Const PROMOCION_PRODUCTO_TODAS As String = "all"
    Public Const PROMOCION_PRODUCTO_COMPRA As String = "COM"
    Public Const PROMOCION_PRODUCTO_DESCUENTO As String = "DESC"
    Public Const PROMOCION_PRODUCTO_REGALO As String = "REG"

    Public Const PROMOCION_SEGMENTO_TODAS As String = "all"
    Public Const PROMOCION_SEGMENTO_COMPRA As String = "COM"
    Public Const PROMOCION_SEGMENTO_DESCUENTO As String = "DESC"

    Public Const TIPO_COMPRA_DESC_ITEM_COMPRA As String = "COM"
    Public Const TIPO_COMPRA_DESC_ITEM_DESCUENTO As String = "DESC"

    Public Const TIPO_PAGO_EFECTIVO As String = "EFE"
    Public Const TIPO_PAGO_TARJETA_CREDITO As String = "TC"
    Public Const TIPO_PAGO_TARJETA_DEBITO As String = "TD"

    ''' <summary>
    ''' Movement types are single letters, and "I" is also the value of STATUS_INACTIVO, so the
    ''' field being read decides which meaning applies.
    ''' </summary>
    Public Const TIPO_MOVIMIENTO_ENTRADA As String = "E"
    Public Const TIPO_MOVIMIENTO_SALIDA As String = "S"
    Public Const TIPO_MOVIMIENTO_INVENTARIO As String = "I"
    Public Const TIPO_MOVIMIENTO_CANCELACION As String = "C"

    ''' <summary>
    ''' Sync names form three lists: bare section names here, then action values carrying a "Get" or
    ''' "Send" prefix.
    ''' </summary>
    Public Const SYNC_DATABASE As String = "Database"
    Public Const SYNC_WEBAPI As String = "WebAPI"
    Public Const SYNC_WEBAPP As String = "WebApp"
    Public Const SYNC_VERSION As String = "Version"
    Public Const SYNC_CATALOGOS As String = "Catalogos"
    Public Const SYNC_CONFIGURACION As String = "Configuracion"
    Public Const SYNC_STATUS As String = "Status"
    Public Const SYNC_RUTAS As String = "Rutas"
    Public Const SYNC_ALMACENES As String = "Almacenes"
    Public Const SYNC_CONCESIONES As String = "Concesiones"
    Public Const SYNC_SUCURSALES As String = "Sucursales"
    Public Const SYNC_CATEGORIAS As String = "Categorias"
    Public Const SYNC_PRODUCTOS As String = "Productos"
    Public Const SYNC_LISTAS_PRECIOS As String = "ListasPrecios"
    Public Const SYNC_LISTAS_PUNTOS As String = "ListasPuntos"
    Public Const SYNC_PROMOCIONES As String = "Promociones"
    Public Const SYNC_PROMOCIONES_PUNTOS As String = "PromocionesPuntos"
    Public Const SYNC_ARCHIVOS As String = "Archivos"
    Public Const SYNC_PEDIDOS As String = "Pedidos"
    Public Const SYNC_TRASPASOS_CV As String = "TraspasosCV"
    Public Const SYNC_TRASPASOS_SUC As String = "TraspasosSUC"
    Public Const SYNC_TRASPASOS_PT As String = "TraspasosPT"
    Public Const SYNC_CLIENTES As String = "Clientes"
    Public Const SYNC_USUARIOS As String = "Usuarios"
    ''' <summary>
    ''' "SyncLog" is a prefix of "SyncLogin", so a StartsWith check would send a "SyncLogin" value
    ''' down the SYNC_LOG path; exact equality keeps them apart.
    ''' </summary>
    Public Const SYNC_LOGIN As String = "SyncLogin"
    Public Const SYNC_LOG As String = "SyncLog"

    Public Const SYNC_GET_DBSCRIPT As String = "GetDBScript"
    ''' <summary>
    ''' The compared value is "GetDBWebAPI", which differs from the constant's name, so any caller
    ''' building or matching this text must use the value, not the name.
    ''' </summary>
    Public Const SYNC_GET_WEBAPI As String = "GetDBWebAPI"
    Public Const SYNC_GET_WEBAPP As String = "GetDBWebApp"
    Public Const SYNC_GET_WINAPP As String = "GetDBWinApp"
    Public Const SYNC_GET_CATALOGOS As String = "GetCatalogos"
    Public Const SYNC_GET_CONFIGURACION As String = "GetConfiguracion"
    Public Const SYNC_GET_USUARIO As String = "GetUsuario"
    Public Const SYNC_GET_SUCURSAL As String = "GetSucursal"
    Public Const SYNC_GET_PRODUCTO As String = "GetProducto"
    Public Const SYNC_GET_LISTA_PRECIOS As String = "GetListaPrecios"
    Public Const SYNC_GET_PROMOCION As String = "GetPromocion"
    Public Const SYNC_GET_CLIENTE As String = "GetCliente"
    Public Const SYNC_GET_PEDIDO As String = "GetPedido"
    Public Const SYNC_GET_TRASPASO_PT As String = "GetTraspasoPT"
    Public Const SYNC_GET_TRASPASO_CV As String = "GetTraspasoCV"
    Public Const SYNC_GET_TRASPASO_SUC As String = "GetTraspasoSuc"
    Public Const SYNC_GET_PROMO_CODIGO As String = "GetPromoCodigo"
    Public Const SYNC_GET_LISTA_PUNTOS As String = "GetListaPuntos"
    Public Const SYNC_GET_PROMOCION_PUNTOS As String = "GetPromocionPuntos"

    Public Const SYNC_SEND_PEDIDO As String = "SendPedido"
    Public Const SYNC_SEND_TRASPASO_PT As String = "SendTraspasoPT"
    Public Const SYNC_SEND_TRASPASO_CV As String = "SendTraspasoCV"
    Public Const SYNC_SEND_TRASPASO_SUC As String = "SendTraspasoSuc"
    Public Const SYNC_SEND_BAJA As String = "SendBaja"
    Public Const SYNC_SEND_ALTA As String = "SendAlta"
    Public Const SYNC_SEND_EXISTENCIAS As String = "SendExistencias"
    Public Const SYNC_SEND_CLIENTE As String = "SendCliente"
    Public Const SYNC_SEND_VENTA As String = "SendVenta"
    Public Const SYNC_SEND_FACTURA As String = "SendFactura"
    Public Const SYNC_SEND_PROMO_CODIGO As String = "SendPromoCodigo"
    Public Const SYNC_SEND_STOCK_SUGERIDO As String = "SendStockSugerido"
    Public Const SYNC_SEND_VENTA_PUNTOS As String = "SendVentaPuntos"

    Public Const TIPO_FACTURA_CLIENTE As String = "CLI"
    Public Const TIPO_FACTURA_GLOBAL As String = "GLO"
    Public Const TIPO_FACTURA_PLATAFORMA As String = "PLAT"

    ''' <summary>
    ''' Upload modes are single letters; "A" is also the value of STATUS_ACTIVO.
    ''' </summary>
    Public Const UPLOAD_PEDIDO_NUEVO As String = "N"
    Public Const UPLOAD_PEDIDO_REEMPLAZAR As String = "R"
    Public Const UPLOAD_PEDIDO_AGREGAR As String = "A"

    Public Const TIPO_PEDIDO_AUTOMATICO As String = "AUTO"
    Public Const TIPO_PEDIDO_MANUAL As String = "MANUAL"
    Public Const TIPO_PEDIDO_SUCURSAL As String = "SUC"
    Public Const TIPO_PEDIDO_DESCONOCIDO As String = "UNK"
    ''' <summary>
    ''' "VeL" is the only mixed-case order type, so a case-sensitive comparison with "VEL" fails and
    ''' stored values must keep this casing.
    ''' </summary>
    Public Const TIPO_PEDIDO_VENTAENLINEA As String = "VeL"
    Public Const TIPO_PEDIDO_ARCHIVO As String = "XLS"
    ''' <summary>
    ''' The CNX_ values are fixed identifiers without spaces; any lookup keyed by them must use the
    ''' same spelling.
    ''' </summary>
    Public Const CNX_ALMACEN As String = "AlraTecAlmacenCnx"
    Public Const CNX_SAPB1 As String = "AlraTecSAPCnx"
    Public Const CNX_WEB As String = "AlraTecWebCnx"
End Class
