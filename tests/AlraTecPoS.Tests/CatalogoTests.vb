Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Catalogs, settings, branches, products, price and points lists and promotions over HTTP: each
''' job saved through its route and read back through the routes, and the mistakes they check
''' for. Every row is named with the test's code (branch, category, segment, product, list and
''' promotion names) and removed afterwards, the copies in the web database (alratecweb) and the
''' SAP stand-in's rows (alratecsap) included.
''' </summary>
Public Class CatalogoTests
    Inherits ApiTest

    ''' <summary>Parses JSON written with single quotes, @c standing for the test's code.</summary>
    Private Function Json(texto As String) As JToken
        ' Newtonsoft accepts the single-quoted, unquoted-key text once @c is replaced.
        Return JToken.Parse(texto.Replace("@c", codigo))
    End Function

    Private Function Obtener(ruta As String) As JToken
        ' Unlike CajaVentaTests.T, the token is appended here without escaping.
        Return GetJson($"{ruta}/{Token()}")
    End Function

    Private Function Guardar(ruta As String, cuerpo As String) As JToken
        ' Save routes take the code as the segment before the token.
        Return PostJson($"{ruta}/{codigo}/{Token()}", Json(cuerpo))
    End Function

    ''' <summary>An active branch, a category and a segment named with the code.</summary>
    Private Sub Catalogos()
        ' Rows the save routes point at by id: the branch, the category for products and
        ' promotions, and the segment promotions discount by.
        Sql("alratecpos", "INSERT INTO Sucursal (IdSucursal, Nombre, IdStatus, Ticket, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido, FechaCreacion)
                               VALUES (@c, @c, 'A', 0, 0, 0, 0, 0, 0, 0, 0, NOW());
                           INSERT INTO Categoria (IdCategoria, Nombre, Orden, SucursalInventario, FechaCreacion) VALUES (@c, @c, 1, 1, NOW());
                           INSERT INTO TipoSegmento (IdTipoSegmento, Nombre, Orden) VALUES (@c, @c, 1)")
    End Sub

    ''' <summary>Uploads a file named with the code through archivo/upload; its IdArchivo.</summary>
    Private Function Subir() As Integer
        Using contenido As New MultipartFormDataContent
            ' Three bytes posted as code.png, without a token. The image routes later serve this
            ' file under that name.
            contenido.Add(New ByteArrayContent({1, 2, 3}), "file", codigo & ".png")
            Dim r = http.PostAsync(Api & "archivo/upload", contenido).Result
            ' Blocks on the async call and reads IdArchivo from the reply.
            Return CInt(JObject.Parse(r.Content.ReadAsStringAsync().Result)("IdArchivo"))
        End Using
    End Function

    Private Function GuardarProducto(cuerpo As String) As JToken
        ' The defaults come first and cuerpo is spliced inside the same braces, so cuerpo is a
        ' comma-separated list of properties with no braces of its own.
        Return Guardar("producto/guardar", "{IdCategoria:'@c', IdStatus:'A', ProductosPorTagRFID:1, PedidoManual:true, PedidoAutomatico:true, IVA:16, " &
                       "AllSucursalProducto1N:[], AllSucursalProducto3N:[], " & cuerpo & "}")
    End Function

    Private Function GuardarPromocion(ruta As String, cuerpo As String) As Integer
        ' Defaults: 10% off, bought by the code's category and discounted on the code's segment,
        ' valid every day from 2020 to 2099, for the PoS and the web. The reply itself is the new
        ' id.
        Return CInt(Guardar(ruta, "{Nombre:'@c', Texto:'@c', IdStatus:'A', IdTipoPromocion:'PORC', Porcentaje:10, IdTipoCatProdSegCompra:'CAT', " &
                            "IdTipoCatProdSegDescuento:'PROD', FechaInicialTxt:'20200101', FechaFinalTxt:'20991231', HoraInicialTxt:'08:00', HoraFinalTxt:'', " &
                            "Domingo:true, Lunes:true, Martes:true, Miercoles:true, Jueves:true, Viernes:true, Sabado:true, PoS:true, Web:true, " &
                            "AllCategoriasCompra:['@c'], AllCategoriasDescuento:[], AllProductosCompra:[], AllProductosDescuento:[], AllProductosRegalo:[], " &
                            "AllSegmentosCompra:[], AllSegmentosDescuento:['@c'], " & cuerpo & "}"))
    End Function

    ''' <summary>The public token of a device: its UUID encrypted, "/" written as "{".</summary>
    Private Function TokenPublico(dispositivo As String) As String
        ' "/" in the encrypted text would split the path, so it is swapped for "{" and the result
        ' is escaped.
        Return Uri.EscapeDataString(GetJson("soporte/encrypt/" & dispositivo).ToString().Replace("/", "{"))
    End Function

    <Fact>
    Public Sub CatalogosListanSusFilas()
        Catalogos()

        ' "Todos", the first two promotion types, then "Vale Empresarial".
        Dim tipos = Obtener("catalogo/getAllTipoPromoParaFiltro")
        ' Only the first four entries are checked, in their listed order.
        Assert.Equal({"all", "MONTO", "PORC", "VEMPR"}, tipos.Take(4).Select(Function(t) t("IdTipoPromocion").ToString()))
        Assert.Contains(Obtener("segmento/getAllSegmentos"), Function(s) s("IdTipoSegmento").ToString() = codigo)
        Assert.Contains(Obtener("categoria/getAllCategorias"), Function(c) c("IdCategoria").ToString() = codigo)
        ' A route whose path holds "ñ": 2021 through this year.
        Assert.Equal(Now.Year - 2020, Obtener("catalogoSAT/getAllAños").Count())
    End Sub

    <Fact>
    Public Sub ConfiguracionGuardadaSeLee()
        Sql("alratecpos", "INSERT INTO Configuracion (IdConfiguracion, IdTipoConfiguracion, Nombre, Valor, Orden, PoS, `Global`, Sucursales, ValoresPermitidosGlobales, Almacen, Produccion, FechaCreacion)
                               VALUES (@c, 'BOOLEAN', @c, 'False', 1, 1, 1, 0, 'True:Si,False:No', 0, 0, NOW())")

        ' ValorBoolean true is saved for a BOOLEAN setting.
        Assert.Equal("OK", Guardar("configuracion/guardar", "[{IdConfiguracion:'@c', IdTipoConfiguracion:'BOOLEAN', ValorBoolean:true}]").ToString())

        Dim config = Obtener("configuracion/getAllConfiguraciones").Single(Function(c) c("IdConfiguracion").ToString() = codigo)
        Assert.True(CBool(config("ValorBoolean")))
        ' The allowed values 'True:Si,False:No' come back as two entries.
        Assert.Equal(2, config("AllValoresPermitidos").Count)
    End Sub

    <Fact>
    Public Sub ConfiguracionDesconocidaNoGuardaNinguna()
        Sql("alratecpos", "INSERT INTO Configuracion (IdConfiguracion, IdTipoConfiguracion, Nombre, Valor, Orden, PoS, `Global`, Sucursales, Almacen, Produccion, FechaCreacion)
                               VALUES (@c, 'TEXT', @c, 'antes', 1, 1, 1, 0, 0, 0, NOW())")

        ' The second id has no Configuracion row.
        Dim r = Post($"configuracion/guardar/{codigo}/{Token()}", Json("[{IdConfiguracion:'@c', Valor:'despues'}, {IdConfiguracion:'@cX', Valor:'x'}]"))

        Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode)
        ' The server error leaves the known setting unchanged as well, so the batch is saved as
        ' all or nothing.
        Assert.Equal("antes", Sql("alratecpos", "SELECT Valor FROM Configuracion WHERE IdConfiguracion = @c"))
    End Sub

    <Fact>
    Public Sub SucursalGuardadaSeLeeConSuPedidoYSuCaja()
        ' The season and time go in ConfiguracionPedido and come back through getAllConfigPedido.
        Dim suc = Guardar("sucursal/guardar", "{IdSucursal:'@c', Nombre:'@c', Domicilio:'Centro', AllProductos:[], " &
                          "AllConfiguraciones:[{IdConfiguracion:'PedidosTipoStock', IdTipoConfiguracion:'ITEMS', Nombre:'Tipo', Valor:'3N'}], " &
                          "ConfiguracionPedido:{IdTipoTemporada:'BAJA', HoraTxt:'09:30', Alta_Lun:'1'}}")
        Assert.True(CBool(suc("Ok")))

        Assert.Contains(Obtener("sucursal/getAllSucursales/A"), Function(s) s("IdSucursal").ToString() = codigo)
        ' A user kept to branch "<code>000" sees that branch alone: 000 gives every branch only as an entry of its own.
        Sql("alratecpos", "UPDATE Usuario SET Sucursales = CONCAT(@c, '000') WHERE Usuario = @c")
        ' After the update, the branch drops out of this user's own list.
        Assert.DoesNotContain(Obtener("sucursal/getAllSucursales/A"), Function(s) s("IdSucursal").ToString() = codigo)
        Dim pedido = Obtener("sucursal/getAllConfigPedido/" & codigo)
        Assert.Equal("BAJA", pedido("IdTipoTemporada").ToString())
        Assert.Equal("09:30", pedido("HoraTxt").ToString())
        Dim caja = Guardar("sucursal/guardarSucursalCaja", "{IdSucursal:'@c', Nombre:'Caja @c', IdStatus:'A'}")
        Assert.Equal("Activo", caja("StatusTxt").ToString())
        ' The till saved just above is the branch's only one.
        Assert.Equal("Caja " & codigo, Obtener("sucursal/getAllSucursalCajas/A/" & codigo).Single()("Nombre").ToString())
    End Sub

    <Fact>
    Public Sub SucursalQueFallaAlGuardarSusProductosConservaSusNiveles()
        ' Existing stock levels of 9, 6 and 3 for the branch.
        Sql("alratecpos", "INSERT INTO SucursalProducto (Fecha, IdProducto, CodigoProducto, IdSucursal, IdStatus, Maximo, Medio, Minimo) VALUES (CURDATE(), 1, @c, @c, 'A', 9, 6, 3)")
        ' Without AllProductos the products step fails after it set the old rows aside.
        Dim r = Post($"sucursal/guardar/{codigo}/{Token()}", Json("{IdSucursal:'@c', Nombre:'@c', AllConfiguraciones:[], ConfiguracionPedido:{IdTipoTemporada:'BAJA'}}"))
        Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode)
        ' The failing save still leaves the old row active.
        Assert.Equal(1L, Sql("alratecpos", "SELECT COUNT(*) FROM SucursalProducto WHERE IdSucursal = @c AND IdStatus = 'A'"))
    End Sub

    <Fact>
    Public Sub SucursalSinTemporadaQuedaSinPedido()
        ' An empty IdTipoTemporada is refused before any order row is written.
        Dim suc = Guardar("sucursal/guardar", "{IdSucursal:'@c', Nombre:'@c', AllConfiguraciones:[], AllProductos:[], ConfiguracionPedido:{IdTipoTemporada:''}}")

        Assert.False(CBool(suc("Ok")))
        Assert.StartsWith("No se capturó la temporada", suc("Msg").ToString())
        Assert.Equal(0L, Sql("alratecpos", "SELECT COUNT(*) FROM SucursalPedido WHERE IdSucursal = @c"))
    End Sub

    <Fact>
    Public Sub ProductoGuardadoConImagenYKitSeLee()
        Catalogos()
        Dim idArchivo = Subir()
        ' Image from Subir, and a 1N stock maximum of 5 for the branch.
        Dim prod = GuardarProducto("IdProducto:0, CodigoProducto:'@c', Nombre:'@c', IdArchivoImagenPoS:" & idArchivo & ", " &
                                   "AllSucursalProducto1N:[{IdSucursal:'@c', TipoStock:'1N', CantidadMax:5}]")
        Dim idProducto = CInt(prod("IdProducto"))
        ' The kit holds two of the first product. Its code is the code plus K, which Limpiar's
        ' LIKE match covers.
        Dim kit = GuardarProducto($"IdProducto:0, CodigoProducto:'@cK', Nombre:'@c', Kit:true, AllProductoKit:[{{IdProducto:{idProducto}, CodigoProducto:'@c', Cantidad:2}}]")

        Dim leido = Obtener("producto/getProductoParaConfiguracion/" & idProducto)
        Assert.Equal(codigo & ".png", leido("UrlImagenPoS").ToString())
        ' The uploaded file is served under images/productos by its name.
        Assert.Equal(HttpStatusCode.OK, http.GetAsync($"{Api}images/productos/{codigo}.png").Result.StatusCode)
        Assert.Equal(5, CInt(Obtener("sucursal/getAllProductos/" & codigo).Single(Function(p) CInt(p("IdProducto")) = idProducto)("CantidadMax")))
        ' The products of the kit come first.
        Dim incluido = Obtener("producto/getAllProductosKit/" & kit("IdProducto").ToString()).First()
        Assert.Equal(idProducto, CInt(incluido("IdProducto")))
        Assert.Equal(2, CInt(incluido("Cantidad")))
    End Sub

    <Fact>
    Public Sub ProductoInexistenteSeContestaSinDatos()
        Dim prod = Obtener("producto/getProductoParaConfiguracion/-1")

        Assert.False(CBool(prod("Ok")))
        Assert.Equal("No existe producto con ese IdProducto", prod("Msg").ToString())
    End Sub

    <Fact>
    Public Sub ProductoDeSapSeDaDeAlta()
        ' A SAP item keyed by the code, with a 13-digit barcode.
        Sql("alratecsap", "INSERT INTO OITM (ItemCode, ItemName, CodeBars, QryGroup5, QryGroup32, QryGroup50) VALUES (@c, @c, '7501234567890', 'Y', 'Y', 'Y')")

        Assert.Equal("OK", PostJson($"producto/sync/{codigo}/{Token()}", New JObject).ToString())

        Dim prod = Obtener("producto/getAllProductosParaConfiguracion/CV/TRAD/A/-/" & codigo).Single()
        Assert.Equal(codigo, prod("Nombre").ToString())
        ' The stored barcode is the SAP one without its last digit.
        Assert.Equal("750123456789", Sql("alratecpos", "SELECT Barcode FROM Producto WHERE CodigoProducto = @c"))
    End Sub

    <Fact>
    Public Sub ProductoWebSoloParaSuDispositivo()
        Sql("alratecpos", "INSERT INTO CategoriaWeb (IdCategoriaWeb, Nombre, FechaCreacion) VALUES (@c, @c, NOW());
                           INSERT INTO ProductoWeb (Nombre, IdCategoriaWeb, IdStatus, UrlImagen, FechaCreacion) VALUES (@c, @c, 'A', 'web.png', NOW())")
        ' The device is the code itself.
        Dim publico = TokenPublico(codigo)

        Dim web = GetJson($"producto/getAllProductosWeb/{codigo}/-/{codigo}/{publico}").Single()
        Assert.Equal(codigo, web("Nombre").ToString())
        ' The list gives blank.jpg while the single product gives its own image.
        Assert.Equal("blank.jpg", web("UrlImagen").ToString())
        Assert.Equal("web.png", GetJson($"producto/getProductoWeb/{web("IdProductoWeb")}/{codigo}/{publico}")("UrlImagen").ToString())
        ' The same token with another device id gets 401.
        Dim otro = http.GetAsync($"{Api}producto/getProductoWeb/{web("IdProductoWeb")}/otro/{publico}").Result
        Assert.Equal(HttpStatusCode.Unauthorized, otro.StatusCode)
    End Sub

    <Fact>
    Public Sub ListaDePreciosSeLeeSeCopiaALaWebYSeSincronizaConSap()
        Catalogos()
        Dim idProducto = CInt(GuardarProducto("IdProducto:0, CodigoProducto:'@c', Nombre:'@c'")("IdProducto"))
        Dim lista = Guardar("listaPrecios/guardar", "{IdListaPrecio:0, Nombre:'@c', IdStatus:'A', FechaInicialTxt:'20200101', FechaFinalTxt:'20991231', Uber:true, " &
                            $"AllProductos:[{{IdProducto:{idProducto}, CodigoProducto:'@c', PrecioLista:12.5}}], AllSucursales:[{{IdSucursal:'@c'}}]}}")
        ' The new list's id, which also keys the SAP price row below.
        Dim id = CInt(lista("IdListaPrecio"))

        ' 12.50 plus 16% IVA is 14.50, rounded away from zero to 15.
        Dim precio = Obtener($"listaPrecios/getAllProductos/{id}").Single(Function(p) CInt(p("IdProducto")) = idProducto)
        Assert.Equal(15.0, CDbl(precio("PrecioPublico")))
        Assert.True(CBool(Obtener($"listaPrecios/getAllSucursales/{id}").Single(Function(s) s("IdSucursal").ToString() = codigo)("Checked")))
        ' The web copy keeps the list; the product, unknown to the web database, is left out.
        Assert.Equal(1L, Sql("alratecweb", "SELECT COUNT(*) FROM ListaPrecio WHERE Nombre = @c AND Uber = 1"))
        Assert.Equal(0L, Sql("alratecweb", "SELECT COUNT(*) FROM ListaPrecioProducto WHERE CodigoProducto = @c"))

        ' A SAP price of 20 for this list and item; the sync replaces the list price with it.
        Sql("alratecsap", $"INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES (@c, {id}, 20)")
        Assert.Equal("OK", PostJson($"listaPrecios/sync/{id}/{codigo}/{Token()}", New JObject).ToString())
        Assert.Equal(20.0, CDbl(Obtener($"listaPrecios/getAllProductos/{id}").Single(Function(p) CInt(p("IdProducto")) = idProducto)("PrecioLista")))
    End Sub

    <Fact>
    Public Sub ListaDePuntosSeLeeYSeCopiaALaWeb()
        Catalogos()
        ' The product is given by id 1 and the code, with no product row created.
        Dim lista = Guardar("listaPuntos/guardar", "{IdListaPuntos:0, Nombre:'@c', IdStatus:'A', FechaInicialTxt:'20200101', FechaFinalTxt:'20991231', " &
                            "AllProductos:[{IdProducto:1, CodigoProducto:'@c', PuntosAcumulables:5, PuntosCanjeables:50}], AllSucursales:[{IdSucursal:'@c'}]}")
        Dim id = CInt(lista("IdListaPuntos"))

        Assert.True(CBool(lista("Ok")))
        Assert.True(CBool(Obtener($"listaPuntos/getAllSucursales/{id}").Single(Function(s) s("IdSucursal").ToString() = codigo)("Checked")))
        ' The hosted copy keeps the local ids.
        Assert.Equal(50, CInt(Sql("alratecweb", $"SELECT PuntosCanjeables FROM ListaPuntosProducto WHERE IdListaPuntos = {id} AND CodigoProducto = @c")))
        Assert.Equal(codigo, Sql("alratecweb", $"SELECT IdSucursal FROM ListaPuntosSucursal WHERE IdListaPuntos = {id}"))
    End Sub

    <Fact>
    Public Sub PromocionConCodigosEImagenSeLee()
        Catalogos()
        Dim idArchivo = Subir()
        ' Two vouchers are generated, plus an image from Subir.
        Dim id = GuardarPromocion("promocion/guardar", $"IdTipoPublico:'VEMPR', IdArchivoImagenPoS:{idArchivo}, GenerarCodigos:true, CantidadCodigos:2, AllSucursales:['@c']")

        Dim promo = Obtener($"promocion/getPromocion/{id}")
        Assert.Equal(codigo & ".png", promo("UrlImagenPoS").ToString())
        Assert.Equal(HttpStatusCode.OK, http.GetAsync($"{Api}images/promociones/{codigo}.png").Result.StatusCode)
        ' The purchase category is stored as COM and the discount segment as DESC.
        Assert.Equal("COM", Obtener($"promocion/getAllPromocionCategoria/{id}").Single()("IdTipoCompraDescuento").ToString())
        Assert.Equal("DESC", Obtener($"promocion/getAllPromocionSegmento/{id}").Single()("IdTipoCompraDescuento").ToString())
        Assert.Equal(codigo, Obtener($"promocion/getAllPromocionSucursal/{id}").Single()("IdSucursal").ToString())
        Dim listada = Obtener($"promocion/getAllPromociones/{codigo}/vempr/-/-/-/all/false").Single()
        Assert.Equal("Vale Empresarial", listada("TipoPublicoTxt").ToString())
        Dim codigos = Obtener($"promocion/getAllPromocionCodigo/{id}")
        Assert.Equal(2, codigos.Count)
        ' The first generated code is accepted.
        Assert.Equal("OK", Obtener($"promocion/getCodigoValido/{id}/{codigos(0)("Codigo")}").ToString())
    End Sub

    <Fact>
    Public Sub CodigoDeValeInvalidoOCanjeadoSeRechaza()
        Catalogos()
        Dim id = GuardarPromocion("promocion/guardar", "IdTipoPublico:'VEMPR', GenerarCodigos:true, CantidadCodigos:1, AllSucursales:['@c']")
        ' Marks the single code used, and the batch's closing SELECT returns it.
        Dim usado = Sql("alratecpos", $"UPDATE PromocionCodigo SET Usado = 1 WHERE IdPromocion = {id}; SELECT Codigo FROM PromocionCodigo WHERE IdPromocion = {id}")

        ' The test code is not one of the generated codes.
        Assert.Equal("El código del vale no es válido.", Obtener($"promocion/getCodigoValido/{id}/{codigo}").ToString())
        Assert.Equal("El código del vale ya fue canjeado.", Obtener($"promocion/getCodigoValido/{id}/{usado}").ToString())
    End Sub

    <Fact>
    Public Sub PromocionVencidaSeListaInactiva()
        Catalogos()
        ' The end date has passed, so the list shows it as I.
        Dim id = GuardarPromocion("promocion/guardar", "IdTipoPublico:'PUB', FechaFinalTxt:'20200131', AllSucursales:['@c']")

        Dim listada = Obtener($"promocion/getAllPromociones/{codigo}/all/-/-/-/all/false").Single()

        Assert.Equal(id, CInt(listada("IdPromocion")))
        Assert.Equal("I", listada("IdStatus").ToString())
    End Sub

    <Fact>
    Public Sub PromocionPublicaSeListaParaLaWebYLaApp()
        Catalogos()
        GuardarPromocion("promocion/guardar", "IdTipoPublico:'PUB', IdTipoPromocion:'MONTO', Monto:5, AllSucursales:['@c']")
        Dim publico = TokenPublico(codigo)

        Assert.Equal(codigo, GetJson($"promocion/getAllPromocionesWeb/{codigo}/{codigo}/{publico}").Single()("Nombre").ToString())
        Assert.Contains(GetJson($"promocion/getAllPromocionesApp/{codigo}/{publico}"), Function(p) p("Nombre").ToString() = codigo)
    End Sub

    <Fact>
    Public Sub PromocionDePuntosParaTodasLasSucursalesSeLee()
        Catalogos()
        ' '000' stands for every branch.
        Dim id = GuardarPromocion("promocionPuntos/guardar", "IdTipoPublico:'VEMPR', AplicaAcumulacion:true, GenerarCodigos:true, CantidadCodigos:1, AllSucursales:['000']")

        Assert.Equal("000", Obtener($"promocionPuntos/getAllPromocionPuntosSucursal/{id}").Single()("IdSucursal").ToString())
        ' Besides the 000 entry, the code's own branch gets a row.
        Assert.Equal(1L, Sql("alratecpos", $"SELECT COUNT(*) FROM PromocionPuntosSucursal WHERE IdPromocionPuntos = {id} AND IdSucursal = @c"))
        Dim listada = Obtener($"promocionPuntos/getAllPromocionesPuntos/{codigo}/all/{codigo}/-/-/A/false").Single()
        ' A promotion for every branch is listed as "Todas".
        Assert.Equal("Todas", listada("SucursalTxt").ToString())
        Dim cod = Obtener($"promocionPuntos/getAllPromocionPuntosCodigo/{id}").Single()("Codigo")
        Assert.Equal("OK", Obtener($"promocionPuntos/getCodigoValido/{id}/{cod}").ToString())
        Assert.Equal("El código del vale no es válido.", Obtener($"promocionPuntos/getCodigoValido/{id}/{codigo}").ToString())
    End Sub

    Protected Overrides Sub Limpiar()
        Sql("alratecsap", "DELETE FROM OITM WHERE ItemCode = @c; DELETE FROM ITM1 WHERE ItemCode = @c")
        For Each db In {"alratecpos", "alratecweb"}
            ' Lists are copied to alratecweb, so both databases are cleaned by name.
            Sql(db, "DELETE FROM ListaPrecioProducto WHERE IdListaPrecio IN (SELECT IdListaPrecio FROM ListaPrecio WHERE Nombre = @c);
                     DELETE FROM ListaPrecioSucursal WHERE IdListaPrecio IN (SELECT IdListaPrecio FROM ListaPrecio WHERE Nombre = @c);
                     DELETE FROM ListaPrecio WHERE Nombre = @c;
                     DELETE FROM ListaPuntosProducto WHERE IdListaPuntos IN (SELECT IdListaPuntos FROM ListaPuntos WHERE Nombre = @c);
                     DELETE FROM ListaPuntosSucursal WHERE IdListaPuntos IN (SELECT IdListaPuntos FROM ListaPuntos WHERE Nombre = @c);
                     DELETE FROM ListaPuntos WHERE Nombre = @c")
        Next
        For Each t In {"Promocion", "PromocionPuntos"}
            ' Builds the child deletes for each family. For example, t = "Promocion" and h =
            ' "Codigo" give DELETE FROM PromocionCodigo WHERE IdPromocion IN (SELECT IdPromocion
            ' FROM Promocion WHERE Nombre = @c); the head row goes last.
            Dim hijas = From h In {"Categoria", "Producto", "Segmento", "Sucursal", "Codigo"}
                        Select $"DELETE FROM {t}{h} WHERE Id{t} IN (SELECT Id{t} FROM {t} WHERE Nombre = @c);"
            Sql("alratecpos", String.Concat(hijas) & $"DELETE FROM {t} WHERE Nombre = @c")
        Next
        ' The LIKE matches also catch the kit's code+K product and its ProductoKit row.
        Sql("alratecpos", "DELETE FROM ProductoKit WHERE CodigoProductoIncluido = @c OR CodigoProductoCompra LIKE CONCAT(@c, '%');
                           DELETE FROM SucursalProducto WHERE IdSucursal = @c OR CodigoProducto LIKE CONCAT(@c, '%');
                           DELETE FROM Producto WHERE CodigoProducto LIKE CONCAT(@c, '%');
                           DELETE FROM ProductoWeb WHERE Nombre = @c; DELETE FROM CategoriaWeb WHERE IdCategoriaWeb = @c;
                           DELETE FROM SucursalCaja WHERE IdSucursal = @c; DELETE FROM SucursalPedido WHERE IdSucursal = @c;
                           DELETE FROM SucursalConfiguracion WHERE IdSucursal = @c; DELETE FROM Sucursal WHERE IdSucursal = @c;
                           DELETE FROM Categoria WHERE IdCategoria = @c; DELETE FROM TipoSegmento WHERE IdTipoSegmento = @c;
                           DELETE FROM Configuracion WHERE IdConfiguracion = @c; DELETE FROM Archivo WHERE NombreArchivo = CONCAT(@c, '.png');
                           DELETE FROM Log WHERE Usuario = @c")
    End Sub
End Class
