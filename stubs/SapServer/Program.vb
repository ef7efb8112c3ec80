' Stand-in for the SAP Business One web service that the Web API calls through Flurl at
' My.Settings.SAPWebService; its database is sap.sql (database alratecsap). Every call is a GET
' whose path ends in /{key}/{token}. The answer is a JSON string: "true" when the document was
' created or cancelled, "false" when there was nothing to do (already created, nothing open to
' cancel), any other text an error that the caller reports:
'   businessPartner/save/{IdCliente}                   OCRD from the PoS customer; sets Cliente.IdClienteSAP
'   deliveryNotes/save|cancel/{Ticket}                 ODLN + DLN1 from the sale; Venta.SAPDeliveryNote*
'   invoice/ventaMostrador/save|cancel/{Ticket}        OINV + INV1 from the sale; Venta and its CLI Factura .SAPInvoice*
'   payment/ventaMostrador/save|cancel/{Ticket}        ORCT for the sale's total; Venta and its CLI Factura .SAPIncomingPayment*
'   invoice/global/save|cancel/{IdFactura}             OINV + INV1 from the invoice's sales; Factura.SAPInvoice*
'   payment/global/save|cancel/{IdFactura}             ORCT for the invoice's total; Factura.SAPIncomingPayment*
'   existencias/getExistenciasParaPedido/{IdSucursal}  [{ItemCode, Existencias, MaxStock}] of that warehouse (OITW)
' A saved document writes its DocEntry and DocNum (here the same number) into the PoS rows named
' above, which is what the Web API checks before it sends a step again. A cancelled document keeps
' them, as SAP keeps the number of a cancelled document.
' Usage: mono SapServer.exe [port, default 8091] [connection string of the SAP database, default
'        alratecsap on 127.0.0.1:3306] [PoS database on that same server, default alratecpos]
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Module Program

    ' Route -> SAP header table, line table (none for payments), prefix of the PoS columns.
    ReadOnly Documentos As New Dictionary(Of String, (Tabla As String, Lineas As String, Campo As String)) From {
        {"deliveryNotes", ("ODLN", "DLN1", "SAPDeliveryNote")},
        {"invoice/ventaMostrador", ("OINV", "INV1", "SAPInvoice")},
        {"invoice/global", ("OINV", "INV1", "SAPInvoice")},
        {"payment/ventaMostrador", ("ORCT", Nothing, "SAPIncomingPayment")},
        {"payment/global", ("ORCT", Nothing, "SAPIncomingPayment")}}

    Dim pos As String
    Dim cadena As String

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8091)
        cadena = If(args.Length > 1, args(1), "server=127.0.0.1;port=3306;user id=alratec;password=alratec;database=alratecsap;SslMode=None")
        pos = If(args.Length > 2, args(2), "alratecpos")
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"SAP stand-in listening on http://127.0.0.1:{port}/")
        Do
            Dim ctx = listener.GetContext()
            Dim status = 200
            Dim respuesta As Object
            Try
                ' {route}/{action}/{key}/{token}; the Web API's base URL may end in "/", giving "//".
                Dim s = ctx.Request.Url.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Uri.UnescapeDataString).ToArray()
                Dim ruta = String.Join("/", s.Take(s.Length - 3)), accion = If(s.Length > 3, s(s.Length - 3), ""), clave = If(s.Length > 3, s(s.Length - 2), "")
                Using cn As New MySqlConnection(cadena)
                    cn.Open()
                    If ruta = "existencias" AndAlso accion = "getExistenciasParaPedido" Then
                        respuesta = Existencias(cn, clave)
                    ElseIf ruta = "businessPartner" AndAlso accion = "save" Then
                        respuesta = GuardarSocio(cn, clave)
                    ElseIf Documentos.ContainsKey(ruta) AndAlso accion = "save" Then
                        respuesta = Guardar(cn, ruta, clave)
                    ElseIf Documentos.ContainsKey(ruta) AndAlso accion = "cancel" Then
                        respuesta = If(Sql(cn, $"UPDATE {Documentos(ruta).Tabla} SET CANCELED = 'Y' WHERE NumAtCard = @k AND CANCELED = 'N'", clave).ExecuteNonQuery() > 0, "true", "false")
                    Else
                        status = 404
                        respuesta = "No existe la ruta " & ctx.Request.Url.AbsolutePath
                    End If
                End Using
            Catch ex As Exception
                status = 500
                respuesta = ex.Message
            End Try
            Dim json = JsonConvert.SerializeObject(respuesta)
            Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} -> {status} {json}")
            Dim bytes = Encoding.UTF8.GetBytes(json)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>A command on the SAP database with the key as @k and a DocEntry as @e.</summary>
    Private Function Sql(cn As MySqlConnection, texto As String, clave As String, Optional docEntry As Object = Nothing) As MySqlCommand
        Dim cmd As New MySqlCommand(texto, cn)
        cmd.Parameters.AddWithValue("@k", clave)
        cmd.Parameters.AddWithValue("@e", docEntry)
        Return cmd
    End Function

    ''' <summary>Stock and maximum of every item in the warehouse, as the strings ExistenciasSAPModel2 holds.</summary>
    Private Function Existencias(cn As MySqlConnection, almacen As String) As List(Of Object)
        Dim lista As New List(Of Object)
        Using r = Sql(cn, "SELECT ItemCode, COALESCE(OnHand, 0), COALESCE(MaxStock, 0) FROM OITW WHERE WhsCode = @k ORDER BY ItemCode", almacen).ExecuteReader()
            While r.Read()
                lista.Add(New With {.ItemCode = r.GetString(0), .Existencias = r.GetDouble(1).ToString(CultureInfo.InvariantCulture), .MaxStock = r.GetDouble(2).ToString(CultureInfo.InvariantCulture)})
            End While
        End Using
        Return lista
    End Function

    ''' <summary>Creates or refreshes the customer's business partner (CardCode "C" + IdCliente).</summary>
    Private Function GuardarSocio(cn As MySqlConnection, idCliente As String) As String
        Dim existia = CInt(Sql(cn, "SELECT COUNT(*) FROM OCRD WHERE CardCode = CONCAT('C', @k)", idCliente).ExecuteScalar()) > 0
        If Sql(cn, $"REPLACE INTO OCRD (CardCode, CardName, LicTradNum, E_Mail)
                     SELECT CONCAT('C', IdCliente), RazonSocial, RFC, Email FROM {pos}.Cliente WHERE IdCliente = @k", idCliente).ExecuteNonQuery() = 0 Then
            Return "No existe el cliente " & idCliente
        End If
        Sql(cn, $"UPDATE {pos}.Cliente SET IdClienteSAP = CONCAT('C', IdCliente) WHERE IdCliente = @k", idCliente).ExecuteNonQuery()
        Return If(existia, "false", "true")
    End Function

    ''' <summary>
    ''' Creates the document of a sale (key: ticket) or of a global invoice (key: IdFactura) unless
    ''' one is open for that key, and writes its number into the PoS rows.
    ''' </summary>
    Private Function Guardar(cn As MySqlConnection, ruta As String, clave As String) As String
        Dim d = Documentos(ruta)
        Dim deFactura = ruta.EndsWith("/global")
        Dim docEntry = Sql(cn, $"SELECT DocEntry FROM {d.Tabla} WHERE NumAtCard = @k AND CANCELED = 'N'", clave).ExecuteScalar()
        Dim creado = docEntry Is Nothing
        If creado Then
            Dim origen = If(deFactura, $"SELECT IdFactura, Fecha, Total FROM {pos}.Factura WHERE IdFactura = @k",
                                       $"SELECT Ticket, Fecha, Total FROM {pos}.Venta WHERE Ticket = @k")
            Dim insert = Sql(cn, $"INSERT INTO {d.Tabla} (NumAtCard, DocDate, DocTotal) {origen}", clave)
            If insert.ExecuteNonQuery() = 0 Then Return If(deFactura, "No existe la factura ", "No existe la venta ") & clave
            docEntry = insert.LastInsertedId
            If d.Lineas IsNot Nothing Then
                Sql(cn, $"INSERT INTO {d.Lineas} (DocEntry, LineNum, ItemCode, Quantity, Price, WhsCode)
                          SELECT @e, ROW_NUMBER() OVER (ORDER BY v.IdVenta, p.NumeroPartida) - 1, p.CodigoProducto, p.Cantidad, p.PrecioPublico, v.IdSucursal
                          FROM {pos}.VentaProducto p JOIN {pos}.Venta v ON v.IdVenta = p.IdVenta " &
                        If(deFactura, $"JOIN {pos}.FacturaVenta fv ON fv.Ticket = v.Ticket WHERE fv.IdFactura = @k", "WHERE v.Ticket = @k"), clave, docEntry).ExecuteNonQuery()
            End If
        End If

        Dim columnas = $"{d.Campo}DocEntry = @e, {d.Campo}DocNum = @e"
        If deFactura Then
            Sql(cn, $"UPDATE {pos}.Factura SET {columnas} WHERE IdFactura = @k", clave, docEntry).ExecuteNonQuery()
        Else
            Sql(cn, $"UPDATE {pos}.Venta SET {columnas} WHERE Ticket = @k", clave, docEntry).ExecuteNonQuery()
            ' A counter sale's invoice and payment are also those of the customer invoice made from it.
            If d.Campo <> "SAPDeliveryNote" Then
                Sql(cn, $"UPDATE {pos}.Factura f JOIN {pos}.FacturaVenta fv ON fv.IdFactura = f.IdFactura SET {columnas.Replace("SAP", "f.SAP")}
                          WHERE fv.Ticket = @k AND f.IdTipoFactura = 'CLI' AND COALESCE(f.IdStatus, '') <> 'CAN'", clave, docEntry).ExecuteNonQuery()
            End If
        End If
        Return If(creado, "true", "false")
    End Function

End Module
