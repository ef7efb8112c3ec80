Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq
Imports OfficeOpenXml
Imports Xunit

' The tests share the databases and some routes read whole catalogs: one class at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests that go over HTTP to the Web API that scripts/start.sh starts (central on
''' 127.0.0.1:8080, branch on 127.0.0.1:8081; ALRATEC_API and
''' ALRATEC_API_SUC point elsewhere). Each test gets a fresh code (@c in Sql) to name the
''' rows it puts in the databases, a user of its own signed in through usuarios/login, and removes
''' its rows in Dispose.
''' </summary>
Public MustInherit Class ApiTest
    Implements IDisposable

    Public Shared ReadOnly Api As String = If(Environment.GetEnvironmentVariable("ALRATEC_API"), "http://127.0.0.1:8080/")
    Public Shared ReadOnly ApiSucursal As String = If(Environment.GetEnvironmentVariable("ALRATEC_API_SUC"), "http://127.0.0.1:8081/")
    Protected ReadOnly codigo As String = "T" & Guid.NewGuid.ToString("N").Substring(0, 7)
    Protected ReadOnly http As New HttpClient With {.Timeout = TimeSpan.FromMinutes(5)}
    Private _token As String

    ''' <summary>Runs SQL on one database with the test's code as @c; the first value of the last result.</summary>
    Protected Function Sql(db As String, texto As String) As Object
        Using cn As New MySqlConnection("server=127.0.0.1;port=3306;user id=alratec;password=alratec;SslMode=None;database=" & db),
              cmd As New MySqlCommand(texto, cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Signs in (once) a user of this test on the central server and returns its token.</summary>
    Protected Function Token() As String
        If _token Is Nothing Then
            Sql("alratecpos", "INSERT INTO Usuario (Usuario, Nombre, Password, IdStatus) VALUES (@c, @c, 'clave', 'A')")
            _token = PostJson("usuarios/login", New JObject From {{"Usuario", codigo}, {"Password", "clave"}})("Token").ToString()
        End If
        Return _token
    End Function

    Protected Function GetJson(ruta As String, Optional baseUrl As String = Nothing) As JToken
        Return JToken.Parse(http.GetStringAsync(If(baseUrl, Api) & ruta).Result)
    End Function

    Protected Function Post(ruta As String, cuerpo As JToken, Optional baseUrl As String = Nothing) As HttpResponseMessage
        Return http.PostAsync(If(baseUrl, Api) & ruta, New StringContent(cuerpo.ToString(), Encoding.UTF8, "application/json")).Result
    End Function

    Protected Function PostJson(ruta As String, cuerpo As JToken, Optional baseUrl As String = Nothing) As JToken
        Return JToken.Parse(Post(ruta, cuerpo, baseUrl).Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>The workbook a report route answers.</summary>
    Protected Function Libro(ruta As String, Optional baseUrl As String = Nothing) As ExcelPackage
        Dim r = http.GetAsync(If(baseUrl, Api) & ruta).Result
        Assert.Equal("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", r.Content.Headers.ContentType.MediaType)
        Return New ExcelPackage(New MemoryStream(r.Content.ReadAsByteArrayAsync().Result))
    End Function

    ''' <summary>Removes the test's rows; the user is removed here, the rest by each test class.</summary>
    Protected Overridable Sub Limpiar()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpiar()
        Sql("alratecpos", "DELETE FROM Usuario WHERE Usuario = @c")
        http.Dispose()
    End Sub
End Class
