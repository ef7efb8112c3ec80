<%@ Page Language="C#" Inherits="System.Web.Mvc.ViewPage" %>
<!DOCTYPE html>
<html>
<head><title>Web API</title></head>
<body>
    <h1>Web API <%: ViewData["WebAPIVersion"] %></h1>
    <table>
        <tr><td>Hora</td><td><%: ViewData["Time"] %></td></tr>
        <tr><td>Servidor</td><td><%: ViewData["TipoServidor"] %></td></tr>
        <tr><td>Base de datos</td><td><%: ViewData["DBServer"] %></td></tr>
        <tr><td>Versión BD</td><td><%: ViewData["DBVersion"] %></td></tr>
        <tr><td>Sucursal activa</td><td><%: ViewData["SucursalActiva"] %></td></tr>
        <tr><td>WS facturación</td><td><%: ViewData["WSFacturacion"] %></td></tr>
        <tr><td>WS SAP B1</td><td><%: ViewData["WSSAPB1"] %></td></tr>
    </table>
</body>
</html>
