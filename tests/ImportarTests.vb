''' <summary>
''' Exercises the spreadsheet import of both order classes against one workbook kept beside the test
''' binaries. It checks that header cells name the columns, that blank cells read as DBNull, that
''' headerless reads name columns F1, F2, and what a missing book or sheet yields. The last test
''' feeds Importar straight into Insertar, so the imported table must already have the shape
''' Insertar expects.
''' </summary>
Public Class ImportarTests
    Inherits Ayudas

    Private Shared ReadOnly Libro As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", "planilla.xlsx")

    <Fact>
    Public Sub OrdenImportar_EncabezadoDaLasColumnas()
        Dim t = New Orden().Importar(Libro, "Comisiones", "")
        Assert.Equal({"supcod", "supervisor", "agecod"}, t.Columns.Cast(Of DataColumn).Take(3).Select(Function(c) c.ColumnName))
        Assert.Equal(2, t.Rows.Count)
        ' Index 1 is the second data row, and only two rows are counted, so the header row is not
        ' returned as data.
        Assert.Equal({"X02", 98000.0}, {t.Rows(1)("agecod"), t.Rows(1)("comision")})
    End Sub

    <Fact>
    Public Sub OrdenAdelantosImportar_CeldaVaciaEsNula()
        Dim t = New OrdenAdelantos().Importar(Libro, "Adelantos", "")
        Assert.Equal({"Y01", 50000.0, "10/12/2026"}, {t.Rows(0)("agecod"), t.Rows(0)("adelanto"), t.Rows(0)("fechaAdelanto")})
        Assert.IsType(Of DBNull)(t.Rows(1)("adelanto"))
    End Sub

    <Fact>
    Public Sub ImportarEXPRECIO_SinEncabezado()
        Dim t = New Orden().ImportarEXPRECIO(Libro, "Precios", "")
        Assert.Equal({"F1", "F2"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' Without a header every cell comes back as text, so 1500 is the string "1500" and "dos
        ' mil" passes through unchanged.
        Assert.Equal({"P1", "1500", "dos mil"}, {t.Rows(0)("F1"), t.Rows(0)("F2"), t.Rows(1)("F2")})
    End Sub

    <Fact>
    Public Sub Importar_LibroUHojaQueFalta()
        ' A missing workbook yields Nothing, while a missing sheet in an existing workbook yields
        ' an empty table, so callers must handle both.
        Assert.Null(New Orden().Importar("/no/existe.xlsx", "Comisiones", ""))
        Dim t = New OrdenAdelantos().Importar(Libro, "NoEsta", "")
        Assert.Equal(0, t.Rows.Count)
    End Sub

    <Fact>
    Public Sub ImportarEInsertar_GuardaLaPlanilla()
        Dim o As New Orden
        Assert.True(o.Insertar(1, 7, "12", "2026", o.Importar(Libro, "Comisiones", ""), Desde, Hasta))
        Dim l = LineasDe("COMIBANDETALLE", CLng(Valor("SELECT MAX(CODOPERACION) FROM COMIBAN")))
        Assert.Equal({"X01", 150000D, "X02", 98000D}, {l.Rows(0)("agecod"), l.Rows(0)("comision"), l.Rows(1)("agecod"), l.Rows(1)("comision")})
    End Sub
End Class
