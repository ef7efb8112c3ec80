' Replaces the sales rows linked to a factura, and reads back a factura summary with a success
' flag. saveFacturaVentas removes and commits the factura's existing FacturaVenta rows, then adds
' one row per sale in the save model and commits again. getFactura2 looks up a single factura by
' id and sets Ok to false with a message when none matches.
Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Namespace Controllers
Partial Public Class FacturaController : Inherits ApiController
    Private Sub saveFacturaVentas(factura As FacturaSaveModel, newFactura As Factura)
        Dim oldVentas = (From v In _dbEntities.FacturaVenta Where v.IdFactura = newFactura.IdFactura Select v).ToList()
        _dbEntities.FacturaVenta.RemoveRange(oldVentas)
        ' Committing the removal first keeps the regenerated ids, which can repeat old ones, from
        ' clashing with the entries being deleted.
        _dbEntities.SaveChanges()
        Dim consIVenta As Integer = 1
        For Each newVenta In factura.AllVentas
            ' The id is IdFactura plus a counter padded to three digits, so factura "F1" gives
            ' "F1-001", "F1-002"; a 1000th sale gives "F1-1000". Every row gets the same
            ' IdTipoPagoFiltro from the save model.
            Dim venta As New FacturaVenta With {.IdFacturaVenta = $"{newFactura.IdFactura}-{consIVenta.ToString.PadLeft(3, "0"c)}", .IdFactura = newFactura.IdFactura, .IdVenta = newVenta.IdVenta, .Ticket = newVenta.Ticket, .IdTipoPagoFiltro = factura.IdTipoPagoFiltro, .Sync = Nothing, .FechaSync = Nothing}
            _dbEntities.FacturaVenta.Add(venta)
            consIVenta += 1
        Next
        _dbEntities.SaveChanges()
    End Sub
    Private Function getFactura2(idFactura As String) As FacturaModel
        ' SingleOrDefault throws if more than one factura shares this id.
        Dim fact = (From f In _dbEntities.Factura Where f.IdFactura = idFactura Select New FacturaModel With {.IdFactura = f.IdFactura, .Folio = f.Folio, .XMLFile = f.XMLFile, .UUID = f.UUID, .SAPInvoiceDocNum = f.SAPInvoiceDocNum, .SAPIncomingPaymentDocNum = f.SAPIncomingPaymentDocNum, .SAPDeliveryNoteDocNum = f.SAPDeliveryNoteDocNum, .SAPCreditNoteDocNum = f.SAPCreditNoteDocNum, .SAPReturnsDocNum = f.SAPReturnsDocNum}).SingleOrDefault
        If fact Is Nothing Then
            fact = New FacturaModel
            fact.Ok = False
            fact.Msg = "No existe factura con este IdFactura"
        Else
            fact.Ok = True
        End If
        Return fact
    End Function

End Class
End Namespace
