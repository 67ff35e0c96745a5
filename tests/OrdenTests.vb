Public Class OrdenTests
    Inherits Ayudas

    <Fact>
    Public Sub Probar()
        Assert.Equal(1, CInt(Valor("SELECT 1 AS uno WHERE 2 = @p0", 2)))
        Dim o As New Orden
        Assert.Equal(0, o.DsRecorrerCodigo(0).Rows.Count)
    End Sub
End Class
