Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The started Web API: its status page, the sign-in route and the token every other route checks.</summary>
Public Class WebApiTests
    Inherits ApiTest

    <Fact>
    Public Sub StatusPageShowsTheDatabase()
        Dim r = http.GetAsync(Api).Result
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Dim pagina = r.Content.ReadAsStringAsync().Result
        Assert.Contains("alratecpos@127.0.0.1", pagina)
        ' The version ends in the build's date and time, not in the 1 January 2000 of no build version.
        Assert.Matches("v1\.1\.6\.\d{6}\.\d{4}", pagina)
        Assert.DoesNotContain("v1.1.6.000101.", pagina)
    End Sub

    <Fact>
    Public Sub SignedInUserReachesATokenRoute()
        Dim r = http.GetAsync($"{Api}sucursal/getAllSucursales/{Token()}").Result
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Assert.IsType(Of JArray)(JToken.Parse(r.Content.ReadAsStringAsync().Result))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Token()
        Dim r = Post("usuarios/login", New JObject From {{"Usuario", codigo}, {"Password", "otra"}})
        Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
    End Sub

    <Fact>
    Public Sub ChangedTokenIsRefused()
        Dim t = Token()
        Dim cambiado = t.Substring(0, 5) & If(t(5) = "A"c, "B", "A") & t.Substring(6)
        Dim r = http.GetAsync($"{Api}sucursal/getAllSucursales/{Uri.EscapeDataString(cambiado)}").Result
        Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
        Assert.Equal("El token es inválido", JObject.Parse(r.Content.ReadAsStringAsync().Result)("Mensaje").ToString())
    End Sub
End Class
