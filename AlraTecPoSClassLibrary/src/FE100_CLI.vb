''' <summary>
''' Customer row read through alraTecGestorEntities. Property names and types must match the entity
''' model, which maps by name, so renaming one breaks loading.
''' </summary>
Public Class FE100_CLI

    ''' <summary>
    ''' No attribute marks a key or column length here. Those come from the entity model that
    ''' alraTecGestorEntities loads, and this class validates nothing.
    ''' </summary>
    Public Property CLIENTE As String
    Public Property SUCURSAL As String
    ''' <summary>
    ''' String properties hold Nothing when the column is null. Nothing here trims them or supplies
    ''' a default, so callers must test for Nothing before using string methods.
    ''' </summary>
    Public Property RAZON_SOCIAL As String
    Public Property RFC As String
    Public Property CURP As String
    ''' <summary>
    ''' Nullable dates and numbers are Nothing for a null column. Read them with HasValue or
    ''' GetValueOrDefault, because .Value throws when they are empty.
    ''' </summary>
    Public Property FECHA_ALTA As Nullable(Of Date)
    Public Property ESTATUS As Nullable(Of Short)
    Public Property DIRECCION As String
    Public Property NUM_EXTERIOR As String
    Public Property NUM_INTERIOR As String
    Public Property ENTRE_CALLES As String
    Public Property COLONIA As String
    Public Property LOCALIDAD As String
    Public Property CP As String
    Public Property MUNICIPIO As String
    Public Property ESTADO As String
    Public Property PAIS As String
    Public Property TEL_1 As String
    Public Property TEL_2 As String
    Public Property FAX As String
    Public Property EMAIL As String
    ''' <summary>
    ''' ENVIA_XML is Integer while ENVIA_PDF is Short, so code that compares or copies the two must
    ''' convert between them.
    ''' </summary>
    Public Property ENVIA_XML As Nullable(Of Integer)
    Public Property LISTA_PRECIOS As Nullable(Of Short)
    Public Property IMPUESTO As String
    Public Property TIPO_ADENDA As Nullable(Of Integer)
    Public Property GLN_PROVEEDOR As String
    Public Property GLN_CONSIGNATARIO As String
    Public Property GLN_ID_SECUNDARIA As String
    Public Property GLN_VENDEDOR As String
    Public Property GLN_ID_EMISOR As String
    Public Property GLN_ID_RECEPTOR As String
    Public Property NUM_DEPTO_COMPRAS As String
    Public Property CARPETA_ELECTRONICA As String
    Public Property DI_ID_USUARIO As Nullable(Of Integer)
    Public Property DF_FECHA_MOD As Nullable(Of Date)
    Public Property DIAS_CREDITO As Nullable(Of Integer)
    Public Property ENVIA_PDF As Nullable(Of Short)
    Public Property EMAIL_2 As String
    Public Property LEYENDA_FAC_USD_ING As Nullable(Of Short)
    Public Property FEMSA_EMPAQUE As Nullable(Of Short)
    Public Property CLASE_ADDENDA As Nullable(Of Short)
    Public Property DIR_ENV_FISCAL As Nullable(Of Short)
    Public Property LOTE As Nullable(Of Short)
    Public Property METODO_PAGO_FACE As String
    Public Property NUM_CTA_PAGO_FACE As String
    Public Property DESGLOSA_IEPS As Nullable(Of Short)
    Public Property PERMITIR_DIR_ALTERNA As Nullable(Of Short)
    ''' <summary>
    ''' The _CE properties repeat address fields such as COLONIA and CP under separate names, so the
    ''' two sets are stored and read independently.
    ''' </summary>
    Public Property NumRegIdTrib_CE As String
    Public Property Incoterm_CE As String
    Public Property Subdivision_CE As Nullable(Of Short)
    Public Property Colonia_CE As String
    Public Property Municipio_CE As String
    Public Property Estado_CE As String
    Public Property Pais_CE As String
    Public Property C_MetodoPago33 As String
    Public Property C_UsoCFDI As String
    Public Property CP_CE As String
    ''' <summary>
    ''' EMAIL, EMAIL_2, EMAIL_3 and EMAIL_4 are four unrelated properties, so code that gathers
    ''' every address must read each one.
    ''' </summary>
    Public Property EMAIL_3 As String
    Public Property EMAIL_4 As String

End Class
