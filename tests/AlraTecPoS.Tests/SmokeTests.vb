Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub EntityAltaHoldsItsLines()
        Dim alta As New AlraTec.PoS.ClassLibrary.Alta
        Assert.Empty(alta.AltaProducto)
    End Sub
End Class
