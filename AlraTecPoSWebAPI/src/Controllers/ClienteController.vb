Imports System.Net
Imports System.Net.Http
Imports Flurl.Http

Namespace Controllers
    Public Class ClienteController
        Inherits System.Web.Http.ApiController
        ''' <summary>
        ''' One entity context is created with the controller and shared by every method below, so
        ''' getCliente, called at the end of guardarAsync, reads through the same context that has
        ''' just saved the client, and the per-row lookups in migrar run on the context that
        ''' receives the inserts.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities()

#Region "Get"
        ''' <summary>
        ''' Route parameters use "-" as the "no filter" marker, because an empty path segment cannot
        ''' be passed. All three segments must be present for the route to match.
        ''' </summary>
        <System.Web.Http.HttpGet>
        <System.Web.Http.Route("cliente/getAllClientes/{rfc}/{razonSocial}/{token}")>
        Public Function getAllClientes(<System.Web.Http.FromUri> ByVal rfc As String, <System.Web.Http.FromUri> ByVal razonSocial As String, <System.Web.Http.FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage

            ' Everything, token check included, sits inside the Try. Any exception from validation
            ' or the query becomes a 202 response whose body is only the exception message, not an
            ' ErrorModel.
            Try
                ' The route text rebuilt from the inputs is passed to CreateError so that the
                ' error body names the call that failed.
                Dim Opcion As String = "cliente/getAllClientes/" & rfc & "/" & razonSocial & "/" & token
                Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress

                ' Only the Valido flag of the result is used here. The IP is read from the current
                ' HttpContext and passed along with the token.
                Dim tokenResponse = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, True, IP)
                If Not tokenResponse.Valido Then Return Request.CreateResponse(Of Models.ErrorModel)(HttpStatusCode.Unauthorized, AlraTec.PoS.WebAPI.GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, Opcion, "El token es inválido"))

                ' The actual search is delegated to getAllClientes2, which is public and free of
                ' HTTP concerns, so other code can call it without a token.
                Dim clientes As List(Of ClienteModel) = getAllClientes2(rfc, razonSocial)

                Return Request.CreateResponse(Of List(Of ClienteModel))(HttpStatusCode.OK, clientes)
            Catch ex As Exception
                Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try

        End Function
        ''' <summary>
        ''' When rfc and razonSocial are both "-", the If below is skipped and an empty list is
        ''' returned, not every client. When either one is a real value, all clients with a non-null
        ''' RFC and RazonSocial are first loaded into memory and then filtered in memory.
        ''' </summary>
        Public Function getAllClientes2(ByVal rfc As String, ByVal razonSocial As String) As List(Of ClienteModel)
            Dim result As New List(Of ClienteModel)
            ' Or is used so that the catalog load happens when at least one filter is real. For
            ' example, rfc "-" with razonSocial "abc" still enters.
            If rfc <> "-" Or razonSocial <> "-" Then
                ' The projection builds the display texts in the database query. RegimenFiscalTxt
                ' joins the id and the catalog name, e.g. id 601 with name "General" gives "601 -
                ' General". Municipio, Estado, Pais and Status names come through navigation
                ' properties.
                result = _dbEntities.Cliente _
                            .Where(Function(c) c.RFC IsNot Nothing AndAlso c.RazonSocial IsNot Nothing) _
                            .OrderBy(Function(c) razonSocial) _
                            .Select(Function(c) New ClienteModel With {
                                .IdCliente = c.IdCliente,
                                .IdClienteGestor = c.IdClienteGestor,
                                .RazonSocial = c.RazonSocial,
                                .RFC = c.RFC,
                                .IdRegimenFiscal = c.IdRegimenFiscal,
                                .RegimenFiscalTxt = String.Concat(c.IdRegimenFiscal, " - ", c.SATRegimenFiscal.Nombre),
                                .Direccion = c.Direccion,
                                .NumeroExterior = c.NumeroExterior,
                                .NumeroInterior = c.NumeroInterior,
                                .Colonia = c.Colonia,
                                .IdColonia = c.IdColonia,
                                .CodigoPostal = c.CodigoPostal,
                                .IdMunicipio = c.IdMunicipio,
                                .MunicipioTxt = c.Municipio.Nombre,
                                .IdEstado = c.IdEstado,
                                .EstadoTxt = c.Estado.Nombre,
                                .IdPais = c.IdPais,
                                .PaisTxt = c.Pais.Nombre,
                                .Telefono1 = c.Telefono1,
                                .Telefono2 = c.Telefono2,
                                .Email = c.Email,
                                .Email2 = c.Email2,
                                .Email3 = c.Email3,
                                .Email4 = c.Email4,
                                .Email5 = c.Email5,
                                .IdStatus = c.IdStatus,
                                .StatusTxt = c.Status.Nombre
                            }).ToList()

                ' With both filters given, a client matches if its RFC contains the rfc text or
                ' its RazonSocial contains the name text, so results are a union, not an
                ' intersection. The result is then sorted by RazonSocial.
                If rfc <> "-" And razonSocial <> "-" Then
                    ' Inputs are trimmed and uppercased because Contains below is a case-sensitive
                    ' in-memory comparison, and guardarAsync stores RazonSocial and RFC
                    ' uppercased. For example, " abc " becomes "ABC" and matches "ABC SA DE CV".
                    razonSocial = razonSocial.Trim.ToUpper
                    rfc = rfc.Trim.ToUpper
                    result = result.Where(Function(a) a.RFC.Contains(rfc) Or a.RazonSocial.Contains(razonSocial)).OrderBy(Function(a) a.RazonSocial).Select(Function(a) a).ToList
                Else
                    ' Only one of these two blocks can run in this Else, because reaching it means
                    ' exactly one filter is "-". The other list is left as loaded.
                    If rfc <> "-" Then
                        rfc = rfc.Trim.ToUpper
                        result = result.Where(Function(a) a.RFC.Contains(rfc)).OrderBy(Function(a) a.RazonSocial).Select(Function(a) a).ToList
                    End If
                    If razonSocial <> "-" Then
                        razonSocial = razonSocial.Trim.ToUpper
                        result = result.Where(Function(a) a.RazonSocial.Contains(razonSocial)).OrderBy(Function(a) a.RazonSocial).Select(Function(a) a).ToList
                    End If
                End If

                ' This pass normalises the colonia for display. Clients without a catalog colonia
                ' get the "-" marker, which guardarAsync turns back into Nothing, and keep their
                ' free-text Colonia. Clients with one get the catalog name instead. Each client
                ' with an IdColonia costs one extra database query.
                For Each item In result
                    ' Or evaluates both sides. The comparison with "" in VB also treats Nothing as
                    ' empty, so either test alone would catch a missing id.
                    If item.IdColonia Is Nothing Or item.IdColonia = "" Then
                        item.IdColonia = "-"
                        ' The free-text colonia is passed through DBNullIfNothingOrEmpty and
                        ' converted to text before uppercasing, so a Nothing value is not
                        ' uppercased directly.
                        item.Colonia = AlraTec.PoS.WebAPI.GlobalFunctions.DBNullIfNothingOrEmpty(item.Colonia).ToString.ToUpper
                    Else
                        ' The catalog match needs both IdColonia and CodigoPostal, because a
                        ' colonia id is only looked up together with its postal code. If nothing
                        ' matches, FirstOrDefault leaves ColoniaTxt as Nothing.
                        item.Colonia = Nothing
                        item.ColoniaTxt = _dbEntities.Colonia _
                                                     .Where(Function(c) c.IdColonia = item.IdColonia And c.CodigoPostal = item.CodigoPostal) _
                                                     .Select(Function(c) c.Nombre.ToUpper).FirstOrDefault
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Single throws when no client, or more than one client, has this IdCliente. Callers must
        ''' pass an id that exists, such as the one guardarAsync has just saved.
        ''' </summary>
        Public Function getCliente(ByVal idCliente As String) As ClienteModel
            Dim cliente As ClienteModel = _dbEntities.Cliente _
                                                              .Where(Function(c) c.IdCliente = idCliente) _
                                                              .Select(Function(c) New ClienteModel With {
                                                                .IdCliente = c.IdCliente,
                                                                .IdClienteGestor = c.IdClienteGestor,
                                                                .RazonSocial = c.RazonSocial,
                                                                .RFC = c.RFC,
                                                                .IdRegimenFiscal = c.IdRegimenFiscal,
                                                                .RegimenFiscalTxt = String.Concat(c.IdRegimenFiscal, " - ", c.SATRegimenFiscal.Nombre),
                                                                .Direccion = c.Direccion,
                                                                .NumeroExterior = c.NumeroExterior,
                                                                .NumeroInterior = c.NumeroInterior,
                                                                .Colonia = c.Colonia,
                                                                .IdColonia = c.IdColonia,
                                                                .CodigoPostal = c.CodigoPostal,
                                                                .IdMunicipio = c.IdMunicipio,
                                                                .MunicipioTxt = c.Municipio.Nombre,
                                                                .IdEstado = c.IdEstado,
                                                                .EstadoTxt = c.Estado.Nombre,
                                                                .IdPais = c.IdPais,
                                                                .PaisTxt = c.Pais.Nombre,
                                                                .Telefono1 = c.Telefono1,
                                                                .Telefono2 = c.Telefono2,
                                                                .Email = c.Email,
                                                                .Email2 = c.Email2,
                                                                .Email3 = c.Email3,
                                                                .Email4 = c.Email4,
                                                                .Email5 = c.Email5,
                                                                .IdStatus = c.IdStatus,
                                                                .StatusTxt = c.Status.Nombre
                                                              }).Single
            ' The same colonia rule as in getAllClientes2 applies here. An empty id becomes "-"
            ' with no catalog text, and the free-text Colonia is kept. OrElse short-circuits, so
            ' the "" test runs only for non-null ids.
            If cliente.IdColonia Is Nothing OrElse cliente.IdColonia = "" Then
                cliente.IdColonia = "-"
                cliente.ColoniaTxt = Nothing
            Else
                ' With a catalog colonia, the free-text field is cleared so that only ColoniaTxt,
                ' looked up by id plus postal code, is shown.
                cliente.Colonia = Nothing
                cliente.ColoniaTxt = _dbEntities.Colonia _
                                             .Where(Function(c) c.IdColonia = cliente.IdColonia And c.CodigoPostal = cliente.CodigoPostal) _
                                             .Select(Function(c) c.Nombre.ToUpper).FirstOrDefault
            End If
            ' When an id is present, the projected names are replaced by an uppercased lookup by
            ' id. If the lookup finds nothing, the text becomes Nothing. With an empty id, the
            ' name from the projection is kept.
            If cliente.IdMunicipio IsNot Nothing AndAlso cliente.IdMunicipio <> "" Then
                cliente.MunicipioTxt = _dbEntities.Municipio _
                                                     .Where(Function(c) c.IdMunicipio = cliente.IdMunicipio) _
                                                     .Select(Function(c) c.Nombre.ToUpper).FirstOrDefault
            End If
            If cliente.IdEstado IsNot Nothing AndAlso cliente.IdEstado <> "" Then
                cliente.EstadoTxt = _dbEntities.Estado _
                                                 .Where(Function(c) c.IdEstado = cliente.IdEstado) _
                                                 .Select(Function(c) c.Nombre.ToUpper).FirstOrDefault
            End If
            Return cliente
        End Function

        ''' <summary>
        ''' Administrative rebuild of the Cliente table from the FE100_CLI source table. It is
        ''' guarded by a fixed token from configuration instead of ValidateToken, and it reports how
        ''' many source rows were read.
        ''' </summary>
        <System.Web.Http.HttpGet>
        <System.Web.Http.Route("cliente/migrar/{token}")>
        Public Function migrar(<System.Web.Http.FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim Opcion As String = "cliente/migrar/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            ' A plain string comparison with the ClienteMigrarToken app setting. The IP read above
            ' is not used in this check.
            If token <> System.Configuration.ConfigurationManager.AppSettings("ClienteMigrarToken") Then Return Request.CreateResponse(Of Models.ErrorModel)(HttpStatusCode.Unauthorized, AlraTec.PoS.WebAPI.GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, Opcion, "El token es inválido"))
            ' Every existing client row is deleted before anything is copied. Because of this, the
            ' ids generated below can restart at PLS-C000001 without colliding with existing rows.
            _dbEntities.Database.ExecuteSqlCommand("DELETE FROM cliente")

            ' A second, separate context reads the source data. It is disposed right after ToList,
            ' which is safe because the rows are already in memory.
            Dim dbGestorEntities As New ClassLibrary.alraTecGestorEntities

            ' Ordering by CLIENTE makes the generated numbering follow the source client codes, so
            ' the first code in order gets PLS-C000001.
            Dim clientes As List(Of ClassLibrary.FE100_CLI) = dbGestorEntities.FE100_CLI.OrderBy(Function(a) a.CLIENTE).Select(Function(a) a).ToList
            dbGestorEntities.Dispose()
            Dim i As Integer = 1
            For Each row As AlraTec.PoS.ClassLibrary.FE100_CLI In clientes
                ' The insert is parameterised, so values from the source rows are never
                ' concatenated into the SQL text. Email5 and IdRegimenFiscal are not among the
                ' inserted columns.
                Dim insert As String = "INSERT INTO [dbo].[Cliente]
                                                    ([IdCliente]
                                                    ,[IdClienteGestor]
                                                    ,[RazonSocial]
                                                    ,[RFC]
                                                    ,[Direccion]
                                                    ,[NumeroExterior]
                                                    ,[NumeroInterior]
                                                    ,[Colonia]
                                                    ,[IdPais]
                                                    ,[Telefono1]
                                                    ,[Telefono2]
                                                    ,[Email]
                                                    ,[Email3]
                                                    ,[Email4]
                                                    ,[IdStatus]
                                                    ,[FechaCreacion]
                                                    ,[UsuarioCreacion]
                                                    ,[IdEstado]
                                                    ,[IdColonia]
                                                    ,[CodigoPostal]
                                                    ,[IdMunicipio]                                                    
													,[Email2])
											VALUES
                                                    (@IdCliente
													,@IdClienteGestor
                                                    ,@RazonSocial
                                                    ,@RFC
                                                    ,@Direccion
                                                    ,@NumeroExterior
                                                    ,@NumeroInterior
                                                    ,@Colonia
                                                    ,@IdPais
                                                    ,@Telefono1
                                                    ,@Telefono2
                                                    ,@Email
                                                    ,@Email3
                                                    ,@Email4
                                                    ,@IdStatus
                                                    ,@FechaCreacion
                                                    ,@UsuarioCreacion
													,@IdEstado
                                                    ,@IdColonia
                                                    ,@CodigoPostal
                                                    ,@IdMunicipio
                                                    ,@Email2)"
                Dim paramsArray As New List(Of SqlClient.SqlParameter)
                ' The id uses the loop counter padded to six digits. For example, i = 37 gives
                ' "PLS-C000037". This is the same "PLS-C" format that guardarAsync continues from
                ' on a central server.
                paramsArray.Add(New SqlClient.SqlParameter("@IdCliente", "PLS-C" & i.ToString.PadLeft(6, "0"c)))
                paramsArray.Add(New SqlClient.SqlParameter("@IdClienteGestor", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.CLIENTE)))
                paramsArray.Add(New SqlClient.SqlParameter("@RazonSocial", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.RAZON_SOCIAL)))
                paramsArray.Add(New SqlClient.SqlParameter("@RFC", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.RFC)))
                paramsArray.Add(New SqlClient.SqlParameter("@Direccion", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.DIRECCION)))
                paramsArray.Add(New SqlClient.SqlParameter("@NumeroExterior", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.NUM_EXTERIOR)))
                paramsArray.Add(New SqlClient.SqlParameter("@NumeroInterior", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.NUM_INTERIOR)))
                paramsArray.Add(New SqlClient.SqlParameter("@Colonia", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.COLONIA)))
                ' Country, status, creation user and creation time are fixed for every migrated
                ' row rather than taken from the source.
                paramsArray.Add(New SqlClient.SqlParameter("@IdPais", "MEX"))
                paramsArray.Add(New SqlClient.SqlParameter("@Telefono1", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.TEL_1)))
                paramsArray.Add(New SqlClient.SqlParameter("@Telefono2", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.TEL_2)))
                paramsArray.Add(New SqlClient.SqlParameter("@Email", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.EMAIL)))
                paramsArray.Add(New SqlClient.SqlParameter("@Email3", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.EMAIL_3)))
                paramsArray.Add(New SqlClient.SqlParameter("@Email4", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.EMAIL_4)))
                paramsArray.Add(New SqlClient.SqlParameter("@IdStatus", "A"))
                paramsArray.Add(New SqlClient.SqlParameter("@FechaCreacion", Now()))
                paramsArray.Add(New SqlClient.SqlParameter("@UsuarioCreacion", "soporte"))
                If row.ESTADO Is Nothing Then
                    paramsArray.Add(New SqlClient.SqlParameter("@IdEstado", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.ESTADO)))
                Else
                    Dim estado As String = row.ESTADO
                    ' Source state abbreviations are translated into the codes used by the Estado
                    ' table. For example, "NL" becomes "NLE", and both "COAH" and "COAHU" become
                    ' "COA". Any value not listed passes through unchanged.
                    Select Case estado
                        Case "AGS"
                            estado = "AGU"
                        Case "CHIS"
                            estado = "CHP"
                        Case "CHIU"
                            estado = "CHH"
                        Case "COAH"
                            estado = "COA"
                        Case "COAHU"
                            estado = "COA"
                        Case "DF"
                            estado = "DIF"
                        Case "DGO"
                            estado = "DUR"
                        Case "EDOMX"
                            estado = "MEX"
                        Case "GTO"
                            estado = "GUA"
                        Case "HGO"
                            estado = "HID"
                        Case "NL"
                            estado = "NLE"
                        Case "QRO"
                            estado = "QUE"
                        Case "QTR"
                            estado = "ROO"
                        Case "TLAX"
                            estado = "TLA"
                    End Select
                    paramsArray.Add(New SqlClient.SqlParameter("@IdEstado", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(estado)))
                End If


                ' Postal code and colonia are read as text so they can be compared in the catalog
                ' query. The colonia is matched by postal code plus its name, compared uppercased
                ' and trimmed.
                Dim cp As String = WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.CP).ToString
                Dim colonia As String = WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.COLONIA).ToString
                Dim idColonia As String = String.Empty
                Dim oColonia As ClassLibrary.Colonia = _dbEntities.Colonia.Where(Function(c) c.CodigoPostal = cp And c.Nombre.ToUpper = colonia.ToUpper.Trim).Select(Function(c) c).FirstOrDefault
                ' When no catalog colonia matches, idColonia stays empty and the parameter is
                ' built from the empty value. The free-text Colonia was already stored above.
                If oColonia IsNot Nothing Then
                    idColonia = oColonia.IdColonia
                End If
                paramsArray.Add(New SqlClient.SqlParameter("@IdColonia", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(idColonia)))
                Dim codigoPostal As String = String.Empty
                ' The postal code is written only if it exists in the CodigoPostal table.
                ' Otherwise the empty value is used, which keeps the insert within what
                ' guardarAsync detects as the FK_Cliente_CodigoPostal rule.
                Dim oCodigoPostal As ClassLibrary.CodigoPostal = _dbEntities.CodigoPostal.Where(Function(c) c.CodigoPostal1 = cp).Select(Function(c) c).FirstOrDefault
                If oCodigoPostal IsNot Nothing Then
                    codigoPostal = oCodigoPostal.CodigoPostal1
                End If
                paramsArray.Add(New SqlClient.SqlParameter("@CodigoPostal", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(codigoPostal)))
                Dim municipio As String = WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.MUNICIPIO).ToString
                ' The source municipality is kept only when it equals an existing IdMunicipio
                ' exactly. An unknown value is blanked rather than inserted.
                Dim oMunicipio As ClassLibrary.Municipio = _dbEntities.Municipio.Where(Function(c) c.IdMunicipio = municipio).Select(Function(c) c).FirstOrDefault
                If oMunicipio IsNot Nothing Then
                    municipio = oMunicipio.IdMunicipio
                Else
                    municipio = String.Empty
                End If
                paramsArray.Add(New SqlClient.SqlParameter("@IdMunicipio", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(municipio)))
                If WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.EMAIL).ToString.ToLower.Trim <> WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.EMAIL_2).ToString.ToLower.Trim Then
                    paramsArray.Add(New SqlClient.SqlParameter("@Email2", WebApi.GlobalFunctions.DBNullIfNothingOrEmpty(row.EMAIL_2)))
                Else
                    paramsArray.Add(New SqlClient.SqlParameter("@Email2", DBNull.Value))
                End If
                ' Each row is inserted with its own command. The counter advances only after a
                ' successful insert, so ids stay consecutive.
                _dbEntities.Database.ExecuteSqlCommand(insert, paramsArray.ToArray)
                i += 1
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, "Clientes Migrados: " & clientes.Count)
        End Function

#End Region

#Region "Post"
        ''' <summary>
        ''' Creates or updates one client from the posted model. It then persists, optionally
        ''' notifies the SAP web service, touches the "Clientes" sync marker, writes a log row, and
        ''' returns the client as re-read by getCliente. Save failures come back as 200 with Ok =
        ''' False and a message, not as an HTTP error.
        ''' </summary>
        <System.Web.Http.HttpPost>
        <System.Web.Http.Route("cliente/guardar/{token}")>
        Public Async Function guardarAsync(<System.Web.Http.FromBody()> cliente As ClienteModel, <System.Web.Http.FromUri> ByVal token As String) As Task(Of System.Net.Http.HttpResponseMessage)
            Dim Opcion As String = "cliente/guardar/" & token
            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress

            Dim tokenResponse = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, True, IP)
            If Not tokenResponse.Valido Then Return Request.CreateResponse(Of Models.ErrorModel)(HttpStatusCode.Unauthorized, AlraTec.PoS.WebAPI.GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, Opcion, "El token es inválido"))

            ' SingleOrDefault returns Nothing for an unknown or missing IdCliente, which is how a
            ' new client is recognised. Duplicate ids would throw.
            Dim oClienteEntity As AlraTec.PoS.ClassLibrary.Cliente = _dbEntities.Cliente.Where(Function(cl) cl.IdCliente = cliente.IdCliente).Select(Function(cl) cl).SingleOrDefault
            Dim esNuevo As Boolean = False

            If oClienteEntity Is Nothing Then
                oClienteEntity = New ClassLibrary.Cliente
                esNuevo = True
                ' New ids depend on the server role. A central server continues the "PLS-C"
                ' series, and a branch server uses its own prefix and counter.
                If My.Settings.ServidorCentral Then
                    ''Obtener el maximo ID de la tabla
                    Dim maxClienteID As String = _dbEntities.Cliente.Where(Function(c) c.IdCliente.StartsWith("PLS")).Select(Function(c) c.IdCliente).Max
                    ' When the table has no "PLS" ids yet, Max returns Nothing and the series
                    ' starts at 1.
                    If maxClienteID Is Nothing Then
                        ' After "PLS-C" is stripped, VB converts the numeric text when adding 1.
                        ' For example, "PLS-C000041" gives "000041", then 42, then "PLS-C000042".
                        oClienteEntity.IdCliente = "PLS-C000001"
                    Else
                        'recortar el ID representativo y realizar la conversion para aumentar una unidad al valor numerico del ID y agregar el prefijo
                        oClienteEntity.IdCliente = "PLS-C" & Convert.ToInt64(maxClienteID.Replace("PLS-C", "") + 1).ToString.PadLeft(6, "0"c)
                    End If
                ElseIf My.Settings.ServidorSucursal Then

                    ''Obtener el maximo ID de la tabla en relacion con el ID representativo de la sucursal que tiene certificado activo
                    Dim sucursalCertificadoActivo As String = _dbEntities.SucursalActiva.Select(Function(a) a.IdSucursal).FirstOrDefault

                    ' Single requires exactly one Sucursal matching the active branch id, and
                    ' throws otherwise. The branch's Cliente counter is the sequence source.
                    Dim oSucursal As ClassLibrary.Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = sucursalCertificadoActivo).Select(Function(s) s).Single

                    'aumentar en 1 el valor de la ultima secuencia de documentos por Cliente
                    oSucursal.Cliente += 1
                    ' The incremented counter stays tracked by the context and is persisted by the
                    ' same SaveChanges as the new client. For example, TicketCodigo "SUC1" with
                    ' counter 7 gives "SUC1-C000007".
                    oClienteEntity.IdCliente = oSucursal.TicketCodigo & "-C" & oSucursal.Cliente.ToString.PadLeft(6, "0"c)
                End If
                oClienteEntity.FechaCreacion = AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(DateTime.Now)
                ' The token is validated a second time, with False and an empty IP, only to obtain
                ' the user name for the audit fields.
                oClienteEntity.UsuarioCreacion = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, False, "").Usuario
                oClienteEntity.IdStatus = "A"
                _dbEntities.Cliente.Add(oClienteEntity)
            Else
                oClienteEntity.FechaEdicion = AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(DateTime.Now)
                oClienteEntity.UsuarioEdicion = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, False, "").Usuario
            End If
            ' Text fields are copied only when the model supplies them, so a Nothing value leaves
            ' the stored value unchanged on update. IdClienteGestor, CodigoPostal, IdMunicipio and
            ' IdEstado are always overwritten, and IdPais is always forced to "MEX".
            With oClienteEntity
                .IdClienteGestor = cliente.IdClienteGestor
                If cliente.RazonSocial IsNot Nothing Then .RazonSocial = cliente.RazonSocial.ToUpper
                If cliente.RFC IsNot Nothing Then .RFC = cliente.RFC.ToUpper
                If cliente.IdRegimenFiscal IsNot Nothing Then .IdRegimenFiscal = cliente.IdRegimenFiscal
                If cliente.Direccion IsNot Nothing Then .Direccion = cliente.Direccion.ToUpper
                If cliente.NumeroExterior IsNot Nothing Then .NumeroExterior = cliente.NumeroExterior.ToUpper
                If cliente.NumeroInterior IsNot Nothing Then .NumeroInterior = cliente.NumeroInterior.ToUpper
                If cliente.Colonia IsNot Nothing Then
                    .Colonia = cliente.Colonia.ToUpper
                End If
                ' The "-" marker that getCliente and getAllClientes2 put on clients without a
                ' catalog colonia is turned back into Nothing here. This keeps the marker itself
                ' from being stored as an id.
                If cliente.IdColonia IsNot Nothing AndAlso cliente.IdColonia <> "-" Then
                    .IdColonia = cliente.IdColonia
                Else
                    .IdColonia = Nothing
                End If
                .CodigoPostal = cliente.CodigoPostal
                .IdMunicipio = cliente.IdMunicipio
                .IdEstado = cliente.IdEstado
                .IdPais = "MEX"
                If cliente.Telefono1 IsNot Nothing Then .Telefono1 = cliente.Telefono1.ToUpper
                If cliente.Telefono2 IsNot Nothing Then .Telefono2 = cliente.Telefono2.ToUpper
                If cliente.Email IsNot Nothing Then .Email = cliente.Email.ToLower
                If cliente.Email2 IsNot Nothing Then .Email2 = cliente.Email2.ToLower
                If cliente.Email3 IsNot Nothing Then .Email3 = cliente.Email3.ToLower
                If cliente.Email4 IsNot Nothing Then .Email4 = cliente.Email4.ToLower
                If cliente.Email5 IsNot Nothing Then .Email5 = cliente.Email5.ToLower
                ' Clearing Sync and FechaSync marks the row as changed since the last
                ' synchronisation.
                .Sync = Nothing
                .FechaSync = Nothing

            End With
            Try
                _dbEntities.SaveChanges()
            Catch ex As Exception
                ' A violation of the FK_Cliente_CodigoPostal constraint is recognised from the
                ' message two exception levels down and gets a readable message. Every other
                ' failure reports the first inner message, or the outer one when there is none.
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException.Message.Contains("FK_Cliente_CodigoPostal") Then
                    cliente.Msg = "No existe el código postal."
                    cliente.Ok = False
                    Return Request.CreateResponse(Of ClienteModel)(HttpStatusCode.OK, cliente)
                End If
                If ex.InnerException Is Nothing Then
                    cliente.Msg = ex.Message
                Else
                    cliente.Msg = ex.InnerException.Message
                End If
                cliente.Ok = False
                Return Request.CreateResponse(Of ClienteModel)(HttpStatusCode.OK, cliente)
            End Try
            ' The SAP partner is created only for new clients on a central server with SAP
            ' enabled. The call happens after SaveChanges, so the id it sends already exists. Any
            ' failure or response is ignored, and the save still succeeds.
            If esNuevo AndAlso (My.Settings.SAPEnabled And My.Settings.ServidorCentral) Then
                'Consumir servicio
                Try
                    Dim urlWS As String = My.Settings.SAPWebService & "/businessPartner/save/" & oClienteEntity.IdCliente & "/" & token
                    ' The timeout of 600 is in seconds, so the request can hold the response for
                    ' up to ten minutes.
                    Dim contentResult As String = Await urlWS.WithTimeout(600).GetJsonAsync(Of String)()

                Catch ex As Exception

                End Try

            End If
            ' Single requires the "Clientes" row to exist in Sync. Updating its edit time and user
            ' signals that the client list has changed.
            Dim oSync As ClassLibrary.Sync = _dbEntities.Sync.Where(Function(a) a.IdSync = "Clientes").Select(Function(a) a).Single
            oSync.FechaEdicion = AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(Now)
            oSync.UsuarioEdicion = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            ' The log row records the saved client id with the user and IP taken from the token.
            ' It is saved separately from the sync marker.
            Dim log As New ClassLibrary.Log
            log.Equipo = ""
            log.IP = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, False, "").IP
            log.Fecha = AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(Now)
            log.Usuario = AlraTec.PoS.WebAPI.GlobalFunctions.ValidateToken(token, False, "").Usuario
            log.TipoItem1 = "Cliente"
            log.Item1 = oClienteEntity.IdCliente
            log.Detalle = "SE GUARDO EL CLIENTE"
            _dbEntities.Log.Add(log)
            _dbEntities.SaveChanges()

            ' The client is re-read rather than returning the posted model, so the response
            ' carries the generated id, uppercased values and the catalog texts resolved by
            ' getCliente.
            Dim cliente_post As ClienteModel = getCliente(oClienteEntity.IdCliente)
            cliente_post.Msg = "OK"
            cliente_post.Ok = True
            Return Request.CreateResponse(Of ClienteModel)(HttpStatusCode.OK, cliente_post)

        End Function


#End Region

    End Class
End Namespace
