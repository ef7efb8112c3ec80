' Builds a web-users Excel report from a workbook template. The template is copied to the target
' path, the score label goes into C4, and each user becomes one row starting at row 9. Rows are
' inserted, so any template content below them moves down as the list grows.
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        Private Sub usuariosWebDoExcel(ByVal path As String, ByVal puntajeTxt As String, allUsuarios As List(Of UsuarioWebModel))
            Dim rutaTemplate = HttpContext.Current.Server.MapPath("~/templates/Fidelidad.Usuarios.v01.xlsx")

            If File.Exists(path) Then
                File.Delete(path)
            End If

            File.Copy(rutaTemplate, path, True)

            Using excel As New ExcelPackage(New FileInfo(path))
            Dim sheet As ExcelWorksheet = Nothing
            sheet = excel.Workbook.Worksheets(1)
            sheet.Cells("C4").Value = puntajeTxt

            Dim indexRenglon = 9

            For Each usuario In allUsuarios
                ' Inserting at indexRenglon pushes the existing row down. Copying A:J back up
                ' gives the new row that row's formatting. For example, the first user inserts at
                ' 9, the old row 9 moves to 10, and 10 is copied onto 9.
                sheet.InsertRow(indexRenglon, 1)
                sheet.Cells("A" & (indexRenglon + 1) & ":J" & (indexRenglon + 1)).Copy(sheet.Cells("A" & indexRenglon & ":J" & indexRenglon))

                sheet.Cells(indexRenglon, 2).Value = usuario.Folio
                sheet.Cells(indexRenglon, 3).Value = usuario.Nombre
                sheet.Cells(indexRenglon, 4).Value = usuario.CodigoPostal

                ' Colonia takes precedence over ColoniaTxt. If both are Nothing, column E stays
                ' blank.
                If usuario.Colonia IsNot Nothing Then
                    sheet.Cells(indexRenglon, 5).Value = usuario.Colonia.ToUpper
                Else
                    If usuario.ColoniaTxt IsNot Nothing Then
                        sheet.Cells(indexRenglon, 5).Value = usuario.ColoniaTxt.ToUpper
                    End If
                End If

                sheet.Cells(indexRenglon, 6).Value = usuario.MunicipioTxt
                sheet.Cells(indexRenglon, 7).Value = usuario.EstadoTxt
                sheet.Cells(indexRenglon, 8).Value = usuario.PuntosTotales

                indexRenglon += 1
            Next

            ' This saves the copy at path, leaving the template unchanged.
            excel.Save()
            End Using
        End Sub
    End Class
End Namespace
