''' <summary>
''' Checks OrdenAdelantos against the database. It covers inserting an advance sheet with numbered
''' detail lines, editing only user-flagged rows, deactivation and deletion, the read queries,
''' appending single lines and sub-sheets, payment forms and the customer credit check. Most tests
''' build their own sheet through the inherited helpers and find it by CODOPERACION, which each
''' insert takes as the previous maximum plus one. Because the database is shared, listing queries
''' are asserted with Contains or filtered by code rather than by exact counts.
''' </summary>
Public Class OrdenAdelantosTests
    Inherits Ayudas

    <Fact>
    Public Sub Insertar_GuardaEncabezadoYLineas()
        ' MAX is null on an empty table, hence the fallback to zero; the new sheet is then
        ' expected at anterior + 1.
        Dim anterior = CLng(If(Valor("SELECT MAX(CODOPERACION) FROM ADELANTOS"), 0D))
        Dim grilla = GrillaAdelantos("J1", "J2")
        grilla.Rows(1)("fechaAdelanto") = "11/12/2026"
        ' The header date comes from the last argument, while each line keeps its own grid date,
        ' as the second row's 11/12/2026 shows.
        Assert.True(New OrdenAdelantos().Insertar(1, 7, "12", "2026", grilla, "09/12/2026"))
        Assert.Equal(New Date(2026, 12, 9), Valor("SELECT FECHAADELANTO FROM ADELANTOS WHERE CODOPERACION = @p0", anterior + 1))
        Dim l = LineasDe("ADELANTOSDETALLE", anterior + 1)
        Assert.Equal({"J1", "J2"}, {l.Rows(0)("AGECOD"), l.Rows(1)("AGECOD")})
        ' New lines start active with every status flag at 0 and are numbered from 1.
        Assert.Equal({1D, 0D, 0D, 0D, 1D, 1000D}, {l.Rows(0)("ACTIVO"), l.Rows(0)("ESTADO"), l.Rows(0)("ESTADOMINI"), l.Rows(0)("ESTADOGIROS"), l.Rows(0)("LINEANUMERO"), l.Rows(0)("ADELANTO")})
        Assert.Equal(New Date(2026, 12, 11), l.Rows(1)("FECHAADELANTO"))
    End Sub

    <Fact>
    Public Sub ModificarSoloMarcados_PorAgenteYFecha()
        Dim codigo = HojaAdelantos("B1", "B2")
        Dim grilla = GrillaAdelantos("B1", "B2")
        grilla.Rows(0)("ModificoUsuario") = "SI"
        ' Dots are thousand separators here, so 1.500.000 must be stored as 1500000.
        grilla.Rows(0)("adelanto") = "1.500.000"
        grilla.Rows(0)("CONCILIAR") = True
        grilla.Rows(0)("minicarga") = True
        ' The second row is not flagged as modified, so its 9 is ignored and the stored 1000
        ' stays.
        grilla.Rows(1)("adelanto") = "9"
        Assert.True(New OrdenAdelantos().ModificarSoloMarcados(codigo.ToString(), 1, 7, "12", "2026", grilla))
        Dim l = LineasDe("ADELANTOSDETALLE", codigo)
        Assert.Equal({1500000D, 1D, 0D, 1D}, {l.Rows(0)("ADELANTO"), l.Rows(0)("ESTADO"), l.Rows(0)("ESTADOGIROS"), l.Rows(0)("ESTADOMINI")})
        Assert.Equal(1000D, CDec(l.Rows(1)("ADELANTO")))
        ' With the flagged row's date changed, no stored line matches by agent and date, so the
        ' earlier 1500000 survives the second call.
        grilla.Rows(0)("fechaAdelanto") = "01/12/2026"
        grilla.Rows(0)("adelanto") = "5"
        Assert.True(New OrdenAdelantos().ModificarSoloMarcados(codigo.ToString(), 1, 7, "12", "2026", grilla))
        Assert.Equal(1500000D, CDec(LineasDe("ADELANTOSDETALLE", codigo).Rows(0)("ADELANTO")))
    End Sub

    <Fact>
    Public Sub EliminarYDesactivar()
        Dim codigo = HojaAdelantos("X1", "X2")
        Dim otra = HojaAdelantos("X3")
        Dim o As New OrdenAdelantos
        ' Only this sheet's lines are deactivated; the X3 sheet keeps ACTIVO 1.
        Assert.True(o.Desactivar(codigo.ToString(), 1, 7, "12", "2026", Nothing))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM ADELANTOSDETALLE WHERE CODOPERACION = @p0 AND ACTIVO <> 0", codigo))
        Assert.Equal(1D, CDec(Valor("SELECT ACTIVO FROM ADELANTOSDETALLE WHERE CODOPERACION = @p0", otra)))
        Assert.True(o.Eliminar(codigo.ToString(), Nothing, 7, 1))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM ADELANTOS WHERE CODOPERACION = @p0", codigo))
        Assert.Equal(0, LineasDe("ADELANTOSDETALLE", codigo).Rows.Count)
    End Sub

    <Fact>
    Public Sub Consultas_CodigoDescripcionFilasVerificaYConsulta()
        Dim codigo = HojaAdelantos("R1", "R2")
        Sql("UPDATE ADELANTOSDETALLE SET ESTADOGIROS = 1 WHERE CODOPERACION = @p0 AND LINEANUMERO = 2", codigo)
        Dim o As New OrdenAdelantos
        Assert.Contains(o.DsRecorrerCodigo(0).Rows.Cast(Of DataRow), Function(r) CLng(r("CODOPERACION")) = codigo)
        Assert.Equal("10/12/2026", o.DsRecorrerDescripcion(codigo).Rows(0)("fechaAdelanto"))
        Dim filas = o.DsRecorrerFilas(codigo.ToString(), "")
        Assert.Equal({"R1", "R2"}, filas.Rows.Cast(Of DataRow).Select(Function(r) r("agecod")))
        Assert.Equal({0D, 1D}, {filas.Rows(0)("ESTADOGIRO"), filas.Rows(1)("ESTADOGIRO")})
        ' Asked about R1 on the sheet's date, the check returns rows that include R2; a date with
        ' no advance returns no rows.
        Dim agentes = o.DsVerificaAdelanto("12", "2026", "10/12/2026", "R1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AGECOD")))
        Assert.Contains("R2", agentes)
        Assert.Empty(o.DsVerificaAdelanto("12", "2026", "11/11/2026", "R1").Rows)
        ' The condition is an SQL fragment that begins with AND; an empty string applies no extra
        ' filter.
        Assert.Equal(1, o.DsRecorrerConsulta(" AND CODOPERACION = " & codigo, 1).Rows.Count)
        Assert.Equal("10/12/2026", o.DsRecorrerConsulta("", 1).Rows.Cast(Of DataRow).First(Function(r) CLng(r("CODOPERACION")) = codigo)("fechaAdelanto"))
    End Sub

    <Fact>
    Public Sub InsertarUnoAdelanto_NumeraTrasLaGrilla()
        Dim codigo = HojaAdelantos("T1", "T2")
        ' The grid already holds two lines, so T3 is numbered 3 and its amount text "250" is
        ' stored as 250.
        Assert.True(New OrdenAdelantos().InsertarUnoAdelanto(codigo, 1, 7, "12", "2026", Desde, Hasta, "10/12/2026", GrillaAdelantos("T1", "T2"), "T3", "C", "I", "Z", "Zona", "Agente", "250"))
        Dim l = LineasDe("ADELANTOSDETALLE", codigo).Rows(2)
        Assert.Equal({"T3", 3D, 250D, 1D}, {l("AGECOD"), l("LINEANUMERO"), l("ADELANTO"), l("ACTIVO")})
    End Sub

    <Fact>
    Public Sub InsertarSubPlanillaYSubDetalle_CopianLasLineasDelAgente()
        ' The parent holds G1 twice, so the G1 sub-sheet copies both of those lines and fills the
        ' passed table with two rows.
        Dim padre = HojaAdelantos("G1", "G2", "G1")
        Dim o As New OrdenAdelantos
        Dim tabla As New DataTable
        Assert.True(o.InsertarSubPlanilla(1, 7, padre, "12", "2026", tabla, Desde, Hasta, "G1"))
        Assert.Equal(2, tabla.Rows.Count)
        Dim hija = padre + 1
        Assert.Equal(New Date(2026, 12, 31), Valor("SELECT FECHACOMPROBANTESHASTA FROM ADELANTOS WHERE CODOPERACION = @p0", hija))
        Dim l = LineasDe("ADELANTOSDETALLE", hija)
        Assert.Equal({"G1", 1D, "G1", 2D}, {l.Rows(0)("AGECOD"), l.Rows(0)("LINEANUMERO"), l.Rows(1)("AGECOD"), l.Rows(1)("LINEANUMERO")})
        Assert.Equal("Z1", l.Rows(0)("NROZONA"))
        Assert.True(o.InsertarSubDetalle(1, 7, padre, "12", "2026", New DataTable, Desde, Hasta, "G2", hija))
        l = LineasDe("ADELANTOSDETALLE", hija)
        Assert.Equal({"G2", 3D}, {l.Rows(2)("AGECOD"), l.Rows(2)("LINEANUMERO")})
    End Sub

    <Fact>
    Public Sub DsFormaPago_PagosDeFamiliaQuinientos()
        ' Only the first purchase yields a payment row: the second is family 13 and the third is
        ' dated January 2027, leaving one DEBITO row of 70.
        Compra(131, "Q5", 100, "15/12/2026", Nothing, 500, 10, 70)
        Compra(132, "Q5", 100, "15/12/2026", Nothing, 13, 20, 100)
        Compra(133, "Q5", 100, "15/01/2027", Nothing, 500, 20, 100)
        Dim t = New OrdenAdelantos().DsFormaPago("Q5", Desde, Hasta)
        Assert.Equal({"DEBITO", 70D}, {t.Rows(0)("NUMTIPOPAGO"), t.Rows(0)("IMPORTE")})
        Assert.Equal(1, t.Rows.Count)
    End Sub

    <Fact>
    Public Sub VerificarSaldoCliente_ContraElLimiteDeCredito()
        Proveedor(301, "S1", 1000)
        Proveedor(302, "S2", 0)
        Sql("INSERT INTO VENTAS VALUES (1, 301, 1, 1)")
        Sql("INSERT INTO VENTAS VALUES (2, 301, 2, 10)")
        Sql("INSERT INTO VENTAS VALUES (3, 302, 1, 1)")
        Sql("INSERT INTO FACTURACOBRAR VALUES (1, 300)")
        Sql("INSERT INTO FACTURACOBRAR VALUES (2, 20)")
        Sql("INSERT INTO FACTURACOBRAR VALUES (3, 5000)")
        Dim o As New OrdenAdelantos
        Assert.False(o.VerificarSaldoCliente("301", "600", 1))
        Assert.True(o.VerificarSaldoCliente("301", "400", 1))
        ' 302, with a zero third argument, passes with 9000 despite its 5000 receivable, while
        ' 303, with no sales, fails at 500 and passes at 50 against its 100.
        Assert.True(o.VerificarSaldoCliente("302", "9000", 1))
        Proveedor(303, "S3", 100)
        Assert.False(o.VerificarSaldoCliente("303", "500", 1))
        Assert.True(o.VerificarSaldoCliente("303", "50", 1))
    End Sub
End Class
