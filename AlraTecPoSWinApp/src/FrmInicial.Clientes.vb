' Sends customer records not yet synchronized to the web API for the active branch, then marks
' them synchronized once the server accepts them. SendClientes collects customers whose Sync flag
' is False or null and copies them into a sync model. It posts the batch as JSON, with the token
' appended to the URL. On an "OK" reply it sets Sync and FechaSync and saves; any other reply is
' raised as an exception.
Imports System.IO.Compression
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports AlraTec.FEL.FELgatewayPAC
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models
Imports Newtonsoft.Json
Imports Telerik.WinControls
Imports System.Data.Entity
Imports System.Runtime.CompilerServices
Imports Telerik.WinControls.UI
Imports Telerik.WinControls.UI.Hosting
Imports System.Data.Entity.SqlServer
Imports AlraTec.FEL.FELgatewayMex
Imports Flurl.Http
Imports System.Net.Http

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "Sync cliente"
    ''' <summary>
    ''' Returns the number of customers sent, as text, or "0" when nothing is sent.
    ''' </summary>
    Private Async Function SendClientes() As Task(Of String)
        Using c As New AlraTecPoSEntities
        Dim _url As String
        Dim reply As String

        Dim Sucursal As String = GetSucursalActiva()
        ' Branch "000" skips syncing entirely and returns "0".
        If Sucursal <> "000" Then
            Dim AllCliente As New AllClienteSyncModel
            'Obteniendo los datos de la sucursal antes de enviarlos
            Dim IdsCliente = (From t In c.Cliente Where (t.Sync = False Or t.Sync Is Nothing) Select t.IdCliente).Distinct.ToList()
            If IdsCliente.Count > 0 Then
                ' The ID list selects the rows for the payload and is reused after the post to
                ' choose which rows to mark.
                AllCliente.AllCliente = (From t In c.Cliente Where IdsCliente.Contains(t.IdCliente) Select New ClienteSyncModel With {
                .IdCliente = t.IdCliente,
                .IdClienteGestor = t.IdClienteGestor,
                .RazonSocial = t.RazonSocial,
                .RFC = t.RFC,
                .Direccion = t.Direccion,
                .NumeroExterior = t.NumeroExterior,
                .NumeroInterior = t.NumeroInterior,
                .Colonia = t.Colonia,
            .IdColonia = t.IdColonia,
                .CodigoPostal = t.CodigoPostal,
            .IdMunicipio = t.IdMunicipio,
            .IdEstado = t.IdEstado,
            .IdPais = t.IdPais,
                .Telefono1 = t.Telefono1,
                .Telefono2 = t.Telefono2,
                .Email = t.Email,
                .Email2 = t.Email2,
                .Email3 = t.Email3,
                .Email4 = t.Email4,
                .Email5 = t.Email5,
                .IdStatus = t.IdStatus,
                .FechaCreacion = t.FechaCreacion,
            .UsuarioCreacion = t.UsuarioCreacion,
                .FechaEdicion = t.FechaEdicion,
                .UsuarioEdicion = t.UsuarioEdicion
            }).ToList()
                For Each itm In AllCliente.AllCliente
                    ' Each payload item also carries text forms of both dates, produced by
                    ' GlobalFunctions.DateTimeToWebAPI.
                    itm.FechaCreacionTxt = GlobalFunctions.DateTimeToWebAPI(itm.FechaCreacion)
                    itm.FechaEdicionTxt = GlobalFunctions.DateTimeToWebAPI(itm.FechaEdicion)
                Next

                ' For branch "012" the URL becomes _webAPIUrl & "/sync/updateClientes/012", and
                ' the post then appends "/" and the token.
                _url = Me._webAPIUrl & "/sync/updateClientes/" & Sucursal

                LlenarTxtMsg("Send >> Clientes >> " & _url)
                ' Flurl treats the integer timeout as seconds, so this allows 30 minutes.
                reply = Await String.Concat(_url, "/", Me._token) _
                    .WithTimeout(1800) _
                    .PostJsonAsync(AllCliente) _
                    .ReceiveJson(Of String)()

                ' Only the exact reply "OK" counts as success; any other text becomes the
                ' exception message, and no row is marked.
                If reply = "OK" Then
                    Dim clienteList = (From a In c.Cliente Where IdsCliente.Contains(a.IdCliente) Select a).ToList
                    For Each item In clienteList
                        ' Records edited after the payload was built stay unsynchronized.
                        If Not AllCliente.AllCliente.Any(Function(x) x.IdCliente = item.IdCliente AndAlso Object.Equals(x.FechaEdicion, item.FechaEdicion)) Then Continue For
                        item.Sync = True
                        item.FechaSync = Now()
                    Next
                    ' One SaveChanges commits all the Sync flags together.
                    c.SaveChanges()
                Else
                    Throw New Exception(reply)
                End If
                ' The count covers the whole payload, including rows left unmarked by the edit
                ' check.
                Return CStr(AllCliente.AllCliente.Count)
            Else
                Return "0"
            End If
        Else
            Return "0"
        End If
        End Using

    End Function
#End Region

End Class
