' Looks up the redeemable and accumulable points for a product at a branch. It first picks the
' points list that is active today for that branch, then reads that product's row from the list.
' When there is no active list, or the product is not in it, it returns zero for both values.
Imports System.Data.Entity
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports System.Data.Entity.Validation
Imports System.Web
Imports AlraTec.PoS.CFDI_v4
Imports SKIA.FuncionesComunes
Imports AlraTec.PoS.WebAPI.Models.TarjetaPuntos
Imports Flurl.Http
Imports Newtonsoft.Json

Namespace Controllers
    Partial Public Class CajaController
        Inherits ApiController

#Region "Campos privados"
#End Region




        Private Function getPuntos(codigo As String, idSucursal As String) As ListaPuntosProducto
            ' The time is cut to midnight so that both inclusive bounds compare by day only; for
            ' example, 14:30 becomes 00:00 of the same day.
            Dim fechaActual = GlobalFunctions.MexicoTime(Now)
            fechaActual = New Date(fechaActual.Year, fechaActual.Month, fechaActual.Day)

            ' When several active lists overlap, the ascending order makes the earliest-edited
            ' list win.
            Dim lp As ListaPuntosModel = (From l In _dbEntities.ListaPuntos
                                          Join suc In _dbEntities.ListaPuntosSucursal
                                          On l.IdListaPuntos Equals suc.IdListaPuntos
                                          Where suc.IdSucursal = idSucursal AndAlso fechaActual >= l.FechaInicial AndAlso fechaActual <= l.FechaFinal
                                          Order By l.FechaEdicion, l.FechaCreacion
                                          Select New ListaPuntosModel() With {.IdListaPuntos = l.IdListaPuntos}).FirstOrDefault
            If lp Is Nothing Then
                Return New ListaPuntosProducto With {
                    .PuntosCanjeables = 0,
                    .PuntosAcumulables = 0
                }
            End If
            ' SingleOrDefault throws if the same product code appears twice in one list.
            Dim pp As ListaPuntosProducto = (From p In _dbEntities.ListaPuntosProducto
                    Where p.IdListaPuntos = lp.IdListaPuntos AndAlso p.CodigoProducto = codigo
                    Select p).SingleOrDefault
            ' This zero-point object is never added to the context, so nothing is stored.
            If pp Is Nothing Then
                pp = New ListaPuntosProducto With {
                    .PuntosCanjeables = 0,
                    .PuntosAcumulables = 0
                }
            End If
            Return pp
        End Function

#Region "Sincronizar Ventas"

#Region "Modelos"
#End Region
#End Region

#Region "Tarjeta Puntos"


#End Region

    End Class
End Namespace
