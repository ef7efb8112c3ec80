Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    ''' <summary>
    ''' Re-issues invoices listed in FacturaConProblema in two phases. The cancelar routes cancel
    ''' each row's recorded UUID and store the returned acuses on both the Factura and the
    ''' FacturaConProblema row. The save routes then stamp a replacement comprobante that points
    ''' back to the old UUID. Every route answers HTTP 200: the body is True when every selected row
    ''' succeeded, or a string "IdFactura &gt;&gt; id &gt;&gt; message" for the first failure, and
    ''' rows after that failure are not processed.
    ''' </summary>
    Public Class RefacturarController
        Inherits ApiController

        ''' <summary>
        ''' Cancels every FacturaConProblema row dated on the day given by fechaTxt, in IdFactura
        ''' order. Rows already carrying an acuse are not filtered out, so they are sent for
        ''' cancellation again on a second call.
        ''' </summary>
        <HttpGet>
        <Route("Refacturar/cancelar/sat/{fechaTxt}/{token}")>
        Public Function cancelarSAT(<FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim fecha = GlobalFunctions.DateFromWebApp(fechaTxt)
            ' fecha and fechaSig bound a half-open range [fecha, fecha + 1 day), so a row stamped
            ' exactly at fechaSig belongs to the next day's run.
            Dim fechaSig = fecha.AddDays(1)

            Dim db As New AlraTecPoSEntities
            Dim facturasPorCancelar = (From f In db.FacturaConProblema
                                    Where (
                                        f.Fecha >= fecha And f.Fecha < fechaSig
                                        )
                                    Order By f.IdFactura
                                    Select f).ToList
            Dim prefijo As String = "FacturaEmisor_PLS_"
            ' Reads only the two credential rows built from prefijo ("FacturaEmisor_PLS_Usuario"
            ' and "FacturaEmisor_PLS_Pwd"), so each EndsWith filter below can match at most one of
            ' them.
            Dim sql As String = "SELECT * 
                                    FROM Configuracion 
                                    WHERE IdConfiguracion in ('" & prefijo & "Usuario', '" & prefijo & "Pwd')"
            Dim configuraciones As List(Of ConfiguracionModel) = db.Database.SqlQuery(Of ConfiguracionModel)(sql).ToList
            ' Single throws when the key is missing or duplicated in Configuracion, so the request
            ' fails before any cancellation is attempted.
            Dim pacUsr As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Usuario")
                            Select p.Valor
                        ).Single
            Dim pacPwd As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Pwd")
                            Select p.Valor
                        ).Single
            For Each f In facturasPorCancelar
                ' The Factura row supplies the RFCs and total sent to Cancelar, while the UUID
                ' comes from the problem row. Single throws if the Factura no longer exists.
                Dim fact = (From c In db.Factura
                        Where c.IdFactura = f.IdFactura
                        Select c).Single

                Dim result = CFDI.CFDI.Cancelar(New FacturaPorCancelarModel With {
                                                  .RFCEmisor = fact.EmisorRFC,
                                                  .RFCReceptor = fact.ReceptorRFC,
                                                  .Total = fact.Total,
                                                  .UUID = f.UUID
                                           },
                                           pacUsr,
                                           pacPwd
                )

                If result.Valido Then
                    fact.AcuseCancelacion = result.AcuseCancelacion
                    fact.AcuseConsultaEstatus = result.AcuseConsultaEstatus
                    fact.ErrorTimbrado = "Cancelado por LugarExpedicion"
                    ' The Factura changes are committed before the problem row's. If the second
                    ' SaveChanges fails, the Factura keeps its acuses while FacturaConProblema
                    ' does not, and the save routes will not pick that row up.
                    db.SaveChanges()

                    f.AcuseCancelacion = result.AcuseCancelacion
                    f.AcuseConsultaEstatus = result.AcuseConsultaEstatus
                    db.SaveChanges()
                Else
                    ' Stops at the first rejected cancellation. Rows before it stay cancelled and
                    ' saved, and rows after it are untouched, so a rerun for the same day resends
                    ' all of them.
                    Return Request.CreateResponse(HttpStatusCode.OK, "IdFactura >> " & f.IdFactura & " >> " & result.Msg)
                End If
            Next
            ' An empty selection also reaches here, because the credentials are still read but
            ' Cancelar is never called.
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

        ''' <summary>
        ''' Same cancellation as cancelarSAT, but selects rows by their original UUID instead of by
        ''' date. Several rows sharing that UUID are all processed.
        ''' </summary>
        <HttpGet>
        <Route("Refacturar/cancelar/sat/UUID/{UUID}/{token}")>
        Public Function cancelarSATPorUUID(<FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim db As New AlraTecPoSEntities
            Dim facturasPorCancelar = (From f In db.FacturaConProblema
                                    Where f.UUID = UUID
                                    Order By f.IdFactura
                                    Select f).ToList

            Dim prefijo As String = "FacturaEmisor_PLS_"
            Dim sql As String = "SELECT * 
                                    FROM Configuracion 
                                    WHERE IdConfiguracion in ('" & prefijo & "Usuario', '" & prefijo & "Pwd')"
            Dim configuraciones As List(Of ConfiguracionModel) = db.Database.SqlQuery(Of ConfiguracionModel)(sql).ToList
            Dim pacUsr As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Usuario")
                            Select p.Valor
                        ).Single
            Dim pacPwd As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Pwd")
                            Select p.Valor
                        ).Single
            For Each f In facturasPorCancelar
                Dim fact = (From c In db.Factura
                        Where c.IdFactura = f.IdFactura
                        Select c).Single

                Dim result = CFDI.CFDI.Cancelar(New FacturaPorCancelarModel With {
                                                  .RFCEmisor = fact.EmisorRFC,
                                                  .RFCReceptor = fact.ReceptorRFC,
                                                  .Total = fact.Total,
                                                  .UUID = f.UUID
                                           },
                                           pacUsr,
                                           pacPwd
                )

                ' Guard clause: nothing is written for the failing row, and earlier rows in the
                ' list are already committed.
                If Not result.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.OK, "IdFactura >> " & f.IdFactura & " >> " & result.Msg)
                End If
                fact.AcuseCancelacion = result.AcuseCancelacion
                fact.AcuseConsultaEstatus = result.AcuseConsultaEstatus
                fact.ErrorTimbrado = "Cancelado por LugarExpedicion"
                f.AcuseCancelacion = result.AcuseCancelacion
                f.AcuseConsultaEstatus = result.AcuseConsultaEstatus
                ' One SaveChanges commits both the Factura and the FacturaConProblema changes for
                ' this row together.
                db.SaveChanges()
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

        ''' <summary>
        ''' Stamps replacements for the day's problem rows. fechaTxt selects rows by their Fecha,
        ''' while fechaNuevaTxt becomes the date written on the new comprobantes.
        ''' </summary>
        <HttpGet>
        <Route("Refacturar/save/sat/{fechaTxt}/{fechaNuevaTxt}/{token}")>
        Public Function saveSAT(<FromUri> ByVal fechaTxt As String, <FromUri> ByVal fechaNuevaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim fecha = GlobalFunctions.DateFromWebApp(fechaTxt)
            Dim fechaSig = fecha.AddDays(1)

            Dim db As New AlraTecPoSEntities
            ' Only rows that were cancelled (AcuseCancelacion set) and not yet re-stamped
            ' (UUID_Nuevo empty) qualify. This makes the route rerunnable: a successful row sets
            ' UUID_Nuevo and drops out of later runs.
            Dim facturasPorTimbrar = (From f In db.FacturaConProblema
                                    Where (
                                        f.Fecha >= fecha And f.Fecha < fechaSig And
                                        f.AcuseCancelacion IsNot Nothing And
                                        f.UUID_Nuevo Is Nothing)
                                    Order By f.IdFactura
                                    Select f).ToList

            For Each f In facturasPorTimbrar
                Dim resultado As HttpResponseMessage
                ' "CLI" rows are rebuilt from their own Factura and client. Any other
                ' IdTipoFactura is treated as a global invoice.
                If f.IdTipoFactura = "CLI" Then
                    resultado = timbrarFacturaCliente(f, fechaNuevaTxt)
                Else
                    ' This change is made on the entity tracked by this method's db, which never
                    ' calls SaveChanges. The helper receives the entity but works through its own
                    ' context.
                    f.IdTipoFactura = "GLO"
                    resultado = timbrarFacturaGlobal(f, fechaNuevaTxt)
                End If
                Dim timbrado As Boolean
                ' The helpers return a Boolean body only on success. A string error body makes
                ' TryGetContentValue fail, and that response is passed straight back to the
                ' caller.
                If Not resultado.TryGetContentValue(timbrado) Then Return resultado
            Next
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

        ''' <summary>
        ''' UUID-based variant of saveSAT. Here fechaTxt is the date given to the new comprobante,
        ''' not a selection filter.
        ''' </summary>
        <HttpGet>
        <Route("Refacturar/save/sat/UUID/{UUID}/{fechaTxt}/{token}")>
        Public Function saveSATPorUUID(<FromUri> ByVal UUID As String, <FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim db As New AlraTecPoSEntities
            Dim facturasPorTimbrar = (From f In db.FacturaConProblema
                                    Where f.UUID = UUID And
                                        f.AcuseCancelacion IsNot Nothing And
                                        f.UUID_Nuevo Is Nothing
                                    Order By f.IdFactura
                                    Select f).ToList

            For Each f In facturasPorTimbrar
                Dim resultado As HttpResponseMessage
                If f.IdTipoFactura = "CLI" Then
                    resultado = timbrarFacturaCliente(f, fechaTxt)
                Else
                    f.IdTipoFactura = "GLO"
                    resultado = timbrarFacturaGlobal(f, fechaTxt)
                End If
                Dim timbrado As Boolean
                If Not resultado.TryGetContentValue(timbrado) Then Return resultado
            Next
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function
        ''' <summary>
        ''' Builds, stamps and records a replacement CFDI for a client invoice. Its result follows
        ''' the same True-or-string convention the callers test for.
        ''' </summary>
        Private Function timbrarFacturaCliente(ByVal factConProblema As FacturaConProblema, ByVal fechaTxt As String)
            Dim prefijo As String = "FacturaEmisor_PLS_"
            ' A separate context from the caller's, so factConProblema is only read here. Updates
            ' to the problem row go through the fact_nueva copies loaded from this context.
            Dim db As New AlraTecPoSEntities
            Dim sql As String = "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (
									'" & prefijo & "RazonSocial', '" & prefijo & "RFC', '" & prefijo & "RegimenFiscal',
									'" & prefijo & "Domicilio', '" & prefijo & "CP', '" & prefijo & "Municipio', '" & prefijo & "Estado',
                                    '" & prefijo & "Usuario', '" & prefijo & "Pwd',
									'FacturaVersion', 'FacturaSerie', 'FacturaMoneda', 'FacturaTipoComprobante', 'FacturaMetodoDePago')"
            ' Besides the credentials, this loads the emisor and invoice settings. Only Usuario
            ' and Pwd are used directly in this method.
            Dim configuraciones As List(Of ConfiguracionModel) = db.Database.SqlQuery(Of ConfiguracionModel)(sql).ToList
            Dim pacUsr As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Usuario")
                            Select p.Valor
                        ).Single
            Dim pacPwd As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Pwd")
                            Select p.Valor
                        ).Single

            Dim fact As Factura = (From f In db.Factura
                     Where f.IdFactura = factConProblema.IdFactura
                     Select f).Single
            ' The branch's postal code becomes the new LugarExpedicion. It is saved on the Factura
            ' before the comprobante is generated, so the value persists even if stamping later
            ' fails.
            Dim LugarExpedicion As String = (From s In db.Sucursal
                     Where s.IdSucursal = fact.IdSucursal
                     Select s.CodigoPostal).Single
            fact.LugarExpedicion = LugarExpedicion
            db.SaveChanges()

            Dim facturaCtrl As New FacturaController
            Dim cfdiComprobante As Comprobante = facturaCtrl.generarXMLComprobante(fact)
            Dim fecha = GlobalFunctions.DateFromWebApp(fechaTxt)
            ' The issue date is the start of the given day (hours, minutes and seconds set to
            ' zero), formatted by FechaCFDI.
            cfdiComprobante.Fecha = GlobalFunctions.FechaCFDI(New Date(fecha.Year, fecha.Month, fecha.Day, 0, 0, 0))
            Dim comprobanteCfdiRelacionadosCfdiRelacionado = New List(Of ComprobanteCfdiRelacionadosCfdiRelacionado)
            ' The replacement lists exactly one related CFDI, the original UUID from the problem
            ' row, with TipoRelacion "04".
            comprobanteCfdiRelacionadosCfdiRelacionado.Add(New ComprobanteCfdiRelacionadosCfdiRelacionado With {
                .UUID = factConProblema.UUID
            })
            Dim cfdiComprobanteCfdiRelacionados = New ComprobanteCfdiRelacionados
            cfdiComprobanteCfdiRelacionados.CfdiRelacionado = comprobanteCfdiRelacionadosCfdiRelacionado.ToArray
            cfdiComprobanteCfdiRelacionados.TipoRelacion = "04"
            cfdiComprobante.CfdiRelacionados = cfdiComprobanteCfdiRelacionados

            Dim cfdiInfoAdicional As InfAdicional = facturaCtrl.generarXMLInfoAdicional(fact)
            ' The file name is the folio plus the current local time. For example, folio 123 gives
            ' "cfdi.123." followed by the yyyyMMdd.HHmmss stamp. Two stampings of the same folio
            ' within one second would produce the same name.
            Dim nameFile As String = "cfdi." & cfdiComprobante.Folio & "." & Now.ToString("yyyyMMdd.HHmmss")
            ' MapPath through HttpContext.Current only works while an HTTP request is being
            ' served.
            Dim pathFiles As String = HttpContext.Current.Server.MapPath("~/cfdi")
            Dim cliente As Cliente = (From c In db.Cliente
                                  Where c.IdCliente = fact.IdCliente
                                  Select c
                        ).Single
            Dim ReceptorEmail As String = If(cliente.Email, "").Trim
            If cliente.Email2 IsNot Nothing AndAlso cliente.Email2.Trim <> "" Then
                ReceptorEmail = ReceptorEmail & "," & cliente.Email2
            End If

            Dim timbrarResult = CFDI.CFDI.Timbrar(cfdiComprobante, cfdiInfoAdicional, pathFiles, nameFile, pacUsr, pacPwd)
            If timbrarResult.Valido Then
                ' The Factura takes on the new stamp's date, file, UUID and seal, replacing the
                ' cancelled ones. The old UUID now survives only on the FacturaConProblema row.
                fact.FechaTimbrado = timbrarResult.FechaTimbrado
                fact.XMLFile = nameFile
                fact.UUID = timbrarResult.UUID
                fact.SelloCFD = timbrarResult.SelloCFD
                db.SaveChanges()

                ' The problem row is reloaded in this context so that its _Nuevo fields are saved
                ' by this db.
                Dim fact_nueva As FacturaConProblema = (From f In db.FacturaConProblema
                                Where f.IdFactura = factConProblema.IdFactura
                                Select f).Single
                fact_nueva.FechaTimbrado_Nuevo = timbrarResult.FechaTimbrado
                fact_nueva.XMLFile_Nuevo = nameFile
                ' Setting UUID_Nuevo is what excludes the row from later saveSAT and
                ' saveSATPorUUID runs.
                fact_nueva.UUID_Nuevo = timbrarResult.UUID
                fact_nueva.SelloCFD_Nuevo = timbrarResult.SelloCFD
                fact_nueva.LugarExpedicion_Nuevo = LugarExpedicion
                db.SaveChanges()

                ' The email is sent only after both saves have committed.
                facturaCtrl.EnviarEmail(fact.IdFactura)
            Else
                Dim fact_nueva As FacturaConProblema = (From f In db.FacturaConProblema
                                                        Where f.IdFactura = factConProblema.IdFactura
                                                        Select f).Single
                ' The PAC message is stored on the problem row. UUID_Nuevo stays empty, so the row
                ' is retried on the next save run.
                fact_nueva.ErrorTimbrado = timbrarResult.Msg
                db.SaveChanges()
                Return Request.CreateResponse(HttpStatusCode.OK, "IdFactura >> " & factConProblema.IdFactura & " >> " & timbrarResult.Msg)
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

        ''' <summary>
        ''' Global-invoice counterpart of timbrarFacturaCliente. The comprobante is built from the
        ''' sales linked to the invoice and from the FacturaGlobal settings rather than from a
        ''' client record.
        ''' </summary>
        Private Function timbrarFacturaGlobal(ByVal factConProblema As FacturaConProblema, ByVal fechaTxt As String)
            Dim prefijo As String = "FacturaEmisor_PLS_"
            Dim db As New AlraTecPoSEntities
            Dim sql As String = "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (
                                    'FacturaGlobalCliente', 'FacturaGlobalRazonSocial', 'FacturaGlobalRFC', 
                                    'FacturaGlobalClaveProducto', 'FacturaGlobalClaveUnidad', 'FacturaGlobalDescripcion',
									'" & prefijo & "RazonSocial', '" & prefijo & "RFC', '" & prefijo & "RegimenFiscal',
									'" & prefijo & "Domicilio', '" & prefijo & "CP', '" & prefijo & "Municipio', '" & prefijo & "Estado',
                                    '" & prefijo & "Usuario', '" & prefijo & "Pwd',
									'FacturaVersion', 'FacturaSerie', 'FacturaMoneda', 'FacturaTipoComprobante', 'FacturaMetodoDePago')"
            ' The FacturaGlobal* keys fetched here are passed whole, in configuraciones, to the
            ' global comprobante and info builders.
            Dim configuraciones As List(Of ConfiguracionModel) = db.Database.SqlQuery(Of ConfiguracionModel)(sql).ToList
            Dim pacUsr As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Usuario")
                            Select p.Valor
                        ).Single
            Dim pacPwd As String = (From p In configuraciones
                            Where p.IdConfiguracion.EndsWith("Pwd")
                            Select p.Valor
                        ).Single

            Dim fact As Factura = (From f In db.Factura
                     Where f.IdFactura = factConProblema.IdFactura
                     Select f).Single
            ' As in the client path, the branch postal code is stored as LugarExpedicion before
            ' the comprobante is generated.
            Dim LugarExpedicion As String = (From s In db.Sucursal
                         Where s.IdSucursal = fact.IdSucursal
                         Select s.CodigoPostal).Single
            fact.LugarExpedicion = LugarExpedicion
            db.SaveChanges()

            ' Collects the sales tied to this invoice by joining Venta with FacturaVenta on
            ' Ticket. These sales become the input for the global comprobante's content.
            Dim ventas As List(Of Venta) = (From v In db.Venta
                                            Join fv In db.FacturaVenta
                                                On v.Ticket Equals fv.Ticket
                                            Where fv.IdFactura = factConProblema.IdFactura
                                            Select v).ToList
            Dim facturaCtrl As New FacturaController
            Dim cfdiComprobante As Comprobante = facturaCtrl.generarXMLComprobanteGlobal(fact, ventas, configuraciones)
            Dim fecha = GlobalFunctions.DateFromWebApp(fechaTxt)
            ' Same midnight issue date and same single "04" relation to the old UUID as in the
            ' client path.
            cfdiComprobante.Fecha = GlobalFunctions.FechaCFDI(New Date(fecha.Year, fecha.Month, fecha.Day, 0, 0, 0))
            Dim comprobanteCfdiRelacionadosCfdiRelacionado = New List(Of ComprobanteCfdiRelacionadosCfdiRelacionado)
            comprobanteCfdiRelacionadosCfdiRelacionado.Add(New ComprobanteCfdiRelacionadosCfdiRelacionado With {
                .UUID = factConProblema.UUID
            })
            Dim cfdiComprobanteCfdiRelacionados = New ComprobanteCfdiRelacionados
            cfdiComprobanteCfdiRelacionados.CfdiRelacionado = comprobanteCfdiRelacionadosCfdiRelacionado.ToArray
            cfdiComprobanteCfdiRelacionados.TipoRelacion = "04"
            cfdiComprobante.CfdiRelacionados = cfdiComprobanteCfdiRelacionados

            Dim cfdiInfoAdicional As InfAdicional = facturaCtrl.generarXMLInfoAdicionalGlobal(fact, configuraciones)
            Dim nameFile As String = "cfdi." & cfdiComprobante.Folio & "." & Now.ToString("yyyyMMdd.HHmmss")
            Dim pathFiles As String = HttpContext.Current.Server.MapPath("~/cfdi")
            Dim ReceptorEmail As String = fact.ReceptorEmail
            If fact.ReceptorEmail2 IsNot Nothing AndAlso fact.ReceptorEmail2 <> "" Then
                ReceptorEmail = ReceptorEmail & "," & fact.ReceptorEmail2
            End If

            Dim timbrarResult = CFDI.CFDI.Timbrar(cfdiComprobante, cfdiInfoAdicional, pathFiles, nameFile, pacUsr, pacPwd)
            ' On success, the same two-step save as in the client path: the Factura gets the new
            ' stamp, then the problem row records it in its _Nuevo fields.
            If timbrarResult.Valido Then
                fact.FechaTimbrado = timbrarResult.FechaTimbrado
                fact.XMLFile = nameFile
                fact.UUID = timbrarResult.UUID
                fact.SelloCFD = timbrarResult.SelloCFD
                db.SaveChanges()

                Dim fact_nueva As FacturaConProblema = (From f In db.FacturaConProblema
                                Where f.IdFactura = factConProblema.IdFactura
                                Select f).Single
                fact_nueva.FechaTimbrado_Nuevo = timbrarResult.FechaTimbrado
                fact_nueva.XMLFile_Nuevo = nameFile
                fact_nueva.UUID_Nuevo = timbrarResult.UUID
                fact_nueva.SelloCFD_Nuevo = timbrarResult.SelloCFD
                fact_nueva.LugarExpedicion_Nuevo = LugarExpedicion
                db.SaveChanges()

                facturaCtrl.EnviarEmail(fact.IdFactura)
            Else
                ' On failure, the PAC message is kept on the problem row and returned as the
                ' string body, which stops the caller's loop.
                Dim fact_nueva As FacturaConProblema = (From f In db.FacturaConProblema
                                                        Where f.IdFactura = factConProblema.IdFactura
                                                        Select f).Single
                fact_nueva.ErrorTimbrado = timbrarResult.Msg
                db.SaveChanges()
                Return Request.CreateResponse(HttpStatusCode.OK, "IdFactura >> " & factConProblema.IdFactura & " >> " & timbrarResult.Msg)
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

    End Class
End Namespace
