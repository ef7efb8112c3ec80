''' <summary>
''' Holds the shared string constants for the program: the OK marker and system user name, HTTP
''' content types, object status codes, log item names, server identifiers, exception messages and
''' sync step names. Every member is a Const, so its value is compiled into each caller as a
''' literal, and assemblies that reference it must be rebuilt after a value changes.
''' </summary>
Public Class GlobalConstants

    Public Const OK As String = "OK"
	Public Const USUARIO_SISTEMA As String = "sistema"

	' Tipos MIME y Content-Types
	Public Const CONTENT_TYPE_JSON As String = "application/json"
    ''' <summary>
    ''' These values must match the standard MIME type strings exactly, because they are meant for
    ''' HTTP content-type headers.
    ''' </summary>
    Public Const CONTENT_TYPE_URLENCODED As String = "application/x-www-form-urlencoded"

    ' Estatus generales de objetos manipulados
	Public Const STATUS_ACTIVO As String = "A"
	''' <summary>
	''' The status codes differ in length: "A" and "I" have one character, while "EN_ARM", "EN_TRA"
	''' and "EN_REC" have six. Any field that stores these codes must hold at least six characters.
	''' </summary>
	Public Const STATUS_INACTIVO As String = "I"
	Public Const STATUS_PENDIENTE As String = "PEN"
	Public Const STATUS_EN_PROCESO As String = "PR"
	Public Const STATUS_TERMINADO As String = "TER"
	Public Const STATUS_VERIFICADO As String = "VER"
	Public Const STATUS_DEFECTO As String = "DEF"
	Public Const STATUS_ERROR As String = "ERR"
	''' <summary>
	''' The codes come in pairs, such as EN_ARM with ARM and EN_REC with REC. Each name marks one
	''' code of a pair as in progress and the other as confirmed or done.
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

    ' Nombre de LogItem
    Public Const LOGITEM_USUARIO As String = "Usuario"
    ''' <summary>
    ''' A value can differ from its constant's name. LOGITEM_PEDIDOS holds the singular "Pedido", so
    ''' search by the value when tracing log entries.
    ''' </summary>
    Public Const LOGITEM_PERFIL As String = "Perfil"
    Public Const LOGITEM_TAG As String = "Tag"
    Public Const LOGITEM_DEFECTO As String = "Defecto"
    Public Const LOGITEM_TAG_DEFECTO As String = "TagDefecto"
    Public Const LOGITEM_ARCHIVO As String = "Archivo"
    Public Const LOGITEM_PEDIDOS As String = "Pedido"
    Public Const LOGITEM_RUTA_CAMION As String = "RutaCamion"
    Public Const LOGITEM_SAPB1 As String = "SAPB1"
    Public Const LOGITEM_SAPB1_GOODSRECEIPT As String = "GoodsReceipt"
    Public Const LOGITEM_SAPB1_STOCKTRANSFER As String = "StockTransfer"
    Public Const LOGITEM_IMPRESION_ETIQUETAS As String = "ImpresionEtiquetas"

    ' Servidores
    Public Const SERVIDOR_DESAROLLO As String = "developmentServer"
    ''' <summary>
    ''' Unlike the other groups, these values are camelCase identifiers rather than Spanish text.
    ''' </summary>
    Public Const SERVIDOR_PRODUCCION As String = "productionServer"

	' Excepciones
	Public Const EXCEPTION_TOKEN_INVALIDO As String = "El token es inválido"
	''' <summary>
	''' These are user-facing Spanish messages with accented characters. Editing the text changes
	''' what every caller shows or matches.
	''' </summary>
	Public Const EXCEPTION_PARAMETROS_INVALIDOS As String = "Los parámetros envíados al WebAPI son inválidos"
    Public Const EXCEPTION_MODELO_INVALIDO As String = "El modelo envíado al WebAPI es inválido"

    ' Sync
    Public Const SYNC_DATABASE As String = "Database"
    Public Const SYNC_WINAPP As String = "WinApp"
    Public Const SYNC_WEBAPI As String = "WebAPI"
    Public Const SYNC_WEBAPP As String = "WebApp"
    Public Const SYNC_VERSION As String = "Version"
    Public Const SYNC_CATALOGOS As String = "Catalogos"
    Public Const SYNC_CATALOGOS_PAIS As String = "CatalogosPais"
    Public Const SYNC_CONFIGURACION As String = "Configuracion"
    Public Const SYNC_STATUS As String = "Status"
    Public Const SYNC_RUTAS As String = "Rutas"
    Public Const SYNC_ALMACENES As String = "Almacenes"
    Public Const SYNC_CONCESIONES As String = "Concesiones"
    Public Const SYNC_SUCURSALES As String = "Sucursales"
    Public Const SYNC_CATEGORIAS As String = "Categorias"
    Public Const SYNC_PRODUCTOS As String = "Productos"
    Public Const SYNC_LISTAS_PRECIOS As String = "ListasPrecios"
    Public Const SYNC_PROMOCIONES As String = "Promociones"
    Public Const SYNC_ARCHIVOS As String = "Archivos"
    Public Const SYNC_PEDIDOS As String = "Pedidos"
    Public Const SYNC_TRASPASOS_PT As String = "TraspasosPT"
    Public Const SYNC_TRASPASOS_CV As String = "TraspasosCV"
    Public Const SYNC_TRASPASOS_SUC As String = "TraspasosSUC"
    ''' <summary>
    ''' The constant name is singular, but its value "PromoCodigos" is plural.
    ''' </summary>
    Public Const SYNC_PROMO_CODIGO As String = "PromoCodigos"
    Public Const SYNC_CLIENTES As String = "Clientes"
    Public Const SYNC_USUARIOS As String = "Usuarios"

    ''' <summary>
    ''' This entry stands apart from the sync group, and its value carries a "Sync" prefix that none
    ''' of the others have.
    ''' </summary>
    Public Const SYNC_ALL_EXISTENCIAS As String = "SyncAllExistencias"

End Class
