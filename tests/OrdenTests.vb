''' <summary>
''' Checks Orden, whose sheets live in COMIBAN with lines in COMIBANDETALLE. The tests cover
''' inserting, rejecting a grid with an empty cell without leaving any rows, reading back, deleting,
''' full and partial edits, and deactivation. They also cover the IMPORTARDATOS readers and the
''' per-line totals drawn from purchases, withholdings and collections. Most tests build their own
''' sheet through the inherited helpers and assert on the rows read back, so they rely only on each
''' insert taking the next code.
''' </summary>
Public Class OrdenTests
    Inherits Ayudas

    <Fact>
    Public Sub Insertar_GuardaEncabezadoYLineas()
        Dim anterior = CLng(If(Valor("SELECT MAX(CODOPERACION) FROM COMIBAN"), 0D))
        Dim grilla = GrillaOrden("I1", "I2")
        ' LIN becomes LINEANUMERO, so with I1 set to 5 the lines come back with I2 (2) before I1
        ' (5).
        grilla.Rows(0)("LIN") = 5
        Assert.True(New Orden().Insertar(1, 7, "11", "2025", grilla, "01/11/2025", "30/11/2025"))
        Dim codigo = anterior + 1
        Dim cabecera = Sql("SELECT MES, ANHO, FECHACOMPROBANTESDESDE, FECHACOMPROBANTESHASTA, CODEMPRESA FROM COMIBAN WHERE CODOPERACION = @p0", codigo).Rows(0)
        Assert.Equal({11D, 2025D, 1D}, {cabecera("MES"), cabecera("ANHO"), cabecera("CODEMPRESA")})
        Assert.Equal(New Date(2025, 11, 30), cabecera("FECHACOMPROBANTESHASTA"))
        Dim lineas = LineasDe("COMIBANDETALLE", codigo)
        Assert.Equal({"I2", "I1"}, {lineas.Rows(0)("agecod"), lineas.Rows(1)("agecod")})
        Assert.Equal({2D, 5D}, {lineas.Rows(0)("LINEANUMERO"), lineas.Rows(1)("LINEANUMERO")})
        ' The line month is 12, taken from the grid, not the header month 11 passed to Insertar.
        Assert.Equal(12D, CDec(lineas.Rows(0)("mes")))
    End Sub

    <Fact>
    Public Sub Insertar_ConCeldaNulaNoGuardaNada()
        Dim anterior = Valor("SELECT COUNT(*) FROM COMIBAN")
        Dim grilla = GrillaOrden("N1", "N2")
        ' One null cell makes Insertar return False and leaves neither the header nor even the
        ' valid first line N1.
        grilla.Rows(1)("cedula") = DBNull.Value
        Assert.False(New Orden().Insertar(1, 7, "12", "2026", grilla, Desde, Hasta))
        Assert.Equal(anterior, Valor("SELECT COUNT(*) FROM COMIBAN"))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM COMIBANDETALLE WHERE agecod = 'N1'"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoYDescripcion_DanLaHoja()
        Dim codigo = HojaOrden("D1")
        Dim o As New Orden
        Assert.Contains(o.DsRecorrerCodigo(0).Rows.Cast(Of DataRow), Function(r) CLng(r("CODOPERACION")) = codigo)
        Dim d = o.DsRecorrerDescripcion(codigo).Rows(0)
        Assert.Equal({"2026", "12", Desde, Hasta}, {d("ANHO").ToString(), d("MES").ToString(), d("fechacomprobantesdesde"), d("fechacomprobanteshasta")})
    End Sub

    <Fact>
    Public Sub Eliminar_BorraEncabezadoYLineas()
        Dim codigo = HojaOrden("E1", "E2")
        Assert.True(New Orden().Eliminar(codigo.ToString(), Nothing, 7, 1))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM COMIBAN WHERE CODOPERACION = @p0", codigo))
        Assert.Equal(0, LineasDe("COMIBANDETALLE", codigo).Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_LasLineasSonLasDeLaGrilla()
        Dim codigo = HojaOrden("M1", "M2")
        Dim grilla = GrillaOrden("M1", "M2")
        ' Comma decimals and dot thousands: 1.234,56 is stored as 1234.56.
        grilla.Rows(0)("facant") = "1.234,56"
        grilla.Rows(1)("codsecuencia") = "3"
        grilla.Rows(1)("CONCILIAR") = True
        Dim o As New Orden
        ' Running Modificar twice still leaves two lines, so it replaces the sheet's lines with
        ' the grid's rather than adding to them.
        Assert.True(o.Modificar(codigo.ToString(), 1, 7, "12", "2026", grilla))
        Assert.True(o.Modificar(codigo.ToString(), 1, 7, "12", "2026", grilla))
        Dim lineas = LineasDe("COMIBANDETALLE", codigo)
        Assert.Equal(2, lineas.Rows.Count)
        Assert.Equal(1234.56D, CDec(lineas.Rows(0)("facant")))
        Assert.Equal({0D, 3D}, {lineas.Rows(0)("codsecuencia"), lineas.Rows(1)("codsecuencia")})
        ' estado follows the CONCILIAR flag, 1 only on the second row, and the text "3" becomes
        ' codsecuencia 3.
        Assert.Equal({0D, 1D}, {lineas.Rows(0)("estado"), lineas.Rows(1)("estado")})
    End Sub

    <Fact>
    Public Sub ModificarSoloMarcados_CambiaSoloLoMarcado()
        Dim codigo = HojaOrden("K1", "K2", "K1")
        ' The third line, a second K1 with sequence 2, must stay untouched although it shares the
        ' agent of the edited first line.
        Sql("UPDATE COMIBANDETALLE SET codsecuencia = 2 WHERE CODOPERACION = @p0 AND LINEANUMERO = 3", codigo)
        Dim grilla = GrillaOrden("K1", "K2")
        grilla.Rows(0)("ModificoUsuario") = "SI"
        ' The checkboxes map to stored flags: DB to DB, CHPDA to CHPDA, giros to ESTADOGIROS and
        ' contrarecibos to ESTADOCONTRARECIBOS, while apagar, MNPDA and ESTADOMINI stay 0.
        For Each c In {"CONCILIAR", "DB", "CHPDA", "giros", "contrarecibos"}
            grilla.Rows(0)(c) = True
        Next
        grilla.Rows(0)("comision") = "2.500,5"
        ' Row two is not flagged, so its 9 is ignored and the stored 100 stays.
        grilla.Rows(1)("comision") = "9"
        Assert.True(New Orden().ModificarSoloMarcados(codigo.ToString(), 1, 7, "12", "2026", grilla))
        Dim l = LineasDe("COMIBANDETALLE", codigo)
        Assert.Equal({2500.5D, 100D, 100D}, {l.Rows(0)("comision"), l.Rows(1)("comision"), l.Rows(2)("comision")})
        Assert.Equal({1D, 0D, 1D, 0D}, {l.Rows(0)("estado"), l.Rows(0)("apagar"), l.Rows(0)("DB"), l.Rows(0)("MNPDA")})
        Assert.Equal({1D, 1D, 0D, 1D}, {l.Rows(0)("CHPDA"), l.Rows(0)("ESTADOGIROS"), l.Rows(0)("ESTADOMINI"), l.Rows(0)("ESTADOCONTRARECIBOS")})
        ' The third line keeps estado 0, so matching uses more than the agent code.
        Assert.Equal(0D, CDec(l.Rows(2)("estado")))
    End Sub

    <Fact>
    Public Sub ModificarSoloLinea_CambiaImportesYNoPagos()
        Dim codigo = HojaOrden("L1", "L2")
        Dim grilla = GrillaOrden("L1", "L2")
        For Each r As DataRow In grilla.Rows
            ' Every amount and text column changes on each row, including pagoban, which must not
            ' be written.
            r("factura") = "1.234,56" : r("multa") = "7" : r("cedula") = "X" : r("interb") = "Y" : r("pagoban") = "55"
            r("CONCILIAR") = True
        Next
        Assert.True(New Orden().ModificarSoloLinea(codigo.ToString(), 1, 7, "12", "2026", grilla))
        For Each l As DataRow In LineasDe("COMIBANDETALLE", codigo).Rows
            ' Amounts, multa, estado and the texts take the grid values, while pagoban keeps its
            ' stored 100.
            Assert.Equal({1234.56D, 7D, 1D, 100D}, {l("factura"), l("multa"), l("estado"), l("pagoban")})
            Assert.Equal({"X", "Y"}, {l("cedula"), l("interb")})
        Next
    End Sub

    <Fact>
    Public Sub Desactivar_SoloLaHoja()
        Dim codigo = HojaOrden("A1", "A2")
        Dim otra = HojaOrden("A3")
        ' Only this sheet's lines are deactivated; the A3 sheet stays active.
        Assert.True(New Orden().Desactivar(codigo.ToString(), 1, 7, "12", "2026", Nothing))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM COMIBANDETALLE WHERE CODOPERACION = @p0 AND ACTIVO <> 0", codigo))
        Assert.Equal(1D, CDec(Valor("SELECT ACTIVO FROM COMIBANDETALLE WHERE CODOPERACION = @p0", otra)))
    End Sub

    <Fact>
    Public Sub DsVerifica_DaLosAgentesDelMes()
        Dim grilla = GrillaOrden("V7", "V8")
        ' Only V8's line gets month 3 while V7 keeps the grid's 12, and only V8 comes back.
        grilla.Rows(1)("mes") = "3"
        Assert.True(New Orden().Insertar(1, 7, "3", "2026", grilla, Desde, Hasta))
        Dim t = New Orden().DsVerifica("3", "2026", "V8")
        Assert.Equal({"V8"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("agecod")))
    End Sub

    <Fact>
    Public Sub DsRecorrerConsulta_ConYSinCondicion()
        Dim codigo = HojaOrden("Q1")
        Dim o As New Orden
        Dim todas = o.DsRecorrerConsulta("", 1)
        Assert.Contains(todas.Rows.Cast(Of DataRow), Function(r) CLng(r("CODOPERACION")) = codigo AndAlso r("fechacomprobantesdesde") = Desde)
        ' Every sheet here is created for company 1, so passing 2 returns nothing.
        Assert.Equal(0, o.DsRecorrerConsulta("", 2).Rows.Count)
        Dim una = o.DsRecorrerConsulta(" AND CODOPERACION = " & codigo, 1)
        Assert.Equal(1, una.Rows.Count)
    End Sub

    <Fact>
    Public Sub DetalleDuplicadosYValidar_LeenImportarDatos()
        Sql("INSERT INTO IMPORTARDATOS VALUES (900)")
        ' TIPO_MOV is stored with trailing spaces and must read back trimmed as DEP.
        Sql("INSERT INTO IMPORTARDATOSDETALLE VALUES (900, '05/12/2026', 'DEP  ', 'A1', 10, 0, 1)")
        Sql("INSERT INTO IMPORTARDATOSDETALLE VALUES (900, '06/12/2026', 'EXT', 'A1', 0, 20, 0)")
        Sql("INSERT INTO IMPORTARDATOSDETALLE VALUES (900, '07/12/2026', 'EXT', 'B2', NULL, 5, NULL)")
        Sql("INSERT INTO IMPORTARDATOSDETALLE VALUES (901, '07/12/2026', 'EXT', 'C3', 1, 1, 0)")
        Dim o As New Orden
        Dim detalle = o.DsRecorrerDetalle(900)
        Assert.Equal(3, detalle.Rows.Count)
        Assert.Equal({"05/12/2026", "DEP", "A1"}, {detalle.Rows(0)("FECHA_MOV"), detalle.Rows(0)("TIPO_MOV"), detalle.Rows(0)("COMPROBANTE")})
        ' A NULL IMPORTEC reads back as 0.
        Assert.Equal(0D, CDec(detalle.Rows(2)("IMPORTEC")))
        Assert.Equal(3, New OrdenAdelantos().DsRecorrerDetalle(900).Rows.Count)
        ' Only A1 appears twice under 900, so both of its rows come back and 901's C3 is not
        ' counted.
        Assert.Equal({"A1", "A1"}, o.DsRecorrerDetalleDuplicados(900).Rows.Cast(Of DataRow).Select(Function(r) r("comprobantenro")))
        Assert.Equal(1, o.DsValidarparaEliminar(900).Rows.Count)
        Assert.Equal(0, New OrdenAdelantos().DsValidarparaEliminar(901).Rows.Count)
    End Sub

    <Fact>
    Public Sub DsRecorrerFilas_TotalesPorLineaYSecuencia()
        ' Both lines are F1 and the update leaves them differing only in sequence, so the totals
        ' must split by sequence.
        Dim codigo = HojaOrden("F1", "F1")
        Sql("UPDATE COMIBANDETALLE SET codsecuencia = 2 WHERE CODOPERACION = @p0 AND LINEANUMERO = 2", codigo)
        Compra(101, "F1", 100, Desde, Nothing, 13, 10, 100)
        Compra(102, "F1", 50, Hasta, Nothing, 13)
        Compra(103, "F1", 70, "15/12/2026", 2, 13)
        Compra(104, "F1", 1000, "15/12/2026", Nothing, 500, 10, 1000)
        Compra(105, "F1", 999, "01/01/2027", Nothing, 13)
        ' The retention of 10 on 101 is the base line's TOTALRETENCION; the sequence line gets 0.
        Sql("INSERT INTO PAGORETENFACTURA VALUES (101, 10)")
        Proveedor(201, "F1", 0)
        ' Of the four collections, 30 goes to the base line and 20, with sequence 2, to the other;
        ' 40 and 50 each differ in one flag column and are excluded.
        For Each cobro In {New Object() {30, 1, 1, Nothing}, New Object() {20, 1, 1, 2}, New Object() {40, 1, 0, Nothing}, New Object() {50, 2, 1, Nothing}}
            Sql("INSERT INTO COBRANZAS VALUES (@p0, 1, 201, @p1, @p2, @p3, '10/12/2026')", cobro)
        Next
        Dim filas = New Orden().DsRecorrerFilas(codigo.ToString(), Desde, Hasta)
        Dim b = filas.Rows(0), s = filas.Rows(1)
        Assert.Equal({150D, 30D, 10D, 1L, 5D, 6D}, {b("TOTALCOMPRA"), b("TOTALDESCUENTO"), b("TOTALRETENCION"), b("DEBITOBANCARIO"), b("CELGIRO"), b("CELMINI")})
        Assert.Equal({70D, 20D, 0D, 1L}, {s("TOTALCOMPRA"), s("TOTALDESCUENTO"), s("TOTALRETENCION"), s("DEBITOBANCARIO")})
    End Sub

    <Fact>
    Public Sub DsRecorrerFilasViejo_FamiliaQuinientos()
        Dim codigo = HojaOrden("W1")
        Compra(111, "W1", 100, Desde, Nothing, 13)
        Compra(112, "W1", 1000, Hasta, Nothing, 500, 10, 1000)
        ' Unlike DsRecorrerFilas, this version totals the family 500 purchase, 1000, and leaves
        ' out the family 13 one.
        Dim b = New Orden().DsRecorrerFilas_viejo(codigo.ToString(), Desde, Hasta).Rows(0)
        Assert.Equal({1000D, 1L}, {b("TOTALCOMPRA"), b("DEBITOBANCARIO")})
    End Sub

    <Fact>
    Public Sub DsFormaPago_PagosDeFamiliaTrece()
        ' Only 121 is family 13 and dated in the period, so its 60 by debit and 40 in cash are all
        ' that is returned; 122 is family 500 and 123 is dated November.
        Compra(121, "P1", 100, "15/12/2026", Nothing, 13, 10, 60, 20, 40)
        Compra(122, "P1", 100, "15/12/2026", 4, 500, 20, 100)
        Compra(123, "P1", 100, "15/11/2026", 4, 13, 20, 100)
        Dim t = New Orden().DsFormaPago("P1", Desde, Hasta)
        ' Rows are sorted before comparing because their order is not part of the contract.
        Assert.Equal({"DEBITO:60", "EFECTIVO:40"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("NUMTIPOPAGO") & ":" & CInt(r("IMPORTE"))).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub InsertarUno_NumeraTrasLaGrilla()
        Dim codigo = HojaOrden("U1", "U2")
        ' The new line is numbered 3 after the grid's two rows and reads back apagar 9, multa 10,
        ' pagoban and codsecuencia 0, activo 1 and nroremision as the text "0".
        Assert.True(New Orden().InsertarUno(codigo, 1, 7, "12", "2026", Desde, Hasta, GrillaOrden("U1", "U2"), "S", "Sup", "U3", "C", "I", "T", "Agente", "N", "Ns", "Nb", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10"))
        Dim l = LineasDe("COMIBANDETALLE", codigo).Rows(2)
        Assert.Equal({3D, 9D, 0D, 1D, 10D, 0D}, {l("LINEANUMERO"), l("apagar"), l("pagoban"), l("activo"), l("multa"), l("codsecuencia")})
        Assert.Equal("0", l("nroremision"))
    End Sub

    <Fact>
    Public Sub InsertarSubPlanillaYSubDetalle_CopianLasLineasDelAgente()
        Dim padre = HojaOrden("H1", "H2", "H1")
        ' facant is set on the parent so the copy can be seen to carry amounts over.
        Sql("UPDATE COMIBANDETALLE SET facant = 1234.56 WHERE CODOPERACION = @p0", padre)
        Dim o As New Orden
        Dim tabla As New DataTable
        ' The passed table is filled with H1's two lines, and the child sheet takes the next code
        ' after the parent.
        Assert.True(o.InsertarSubPlanilla(1, 7, padre, "12", "2026", tabla, Desde, Hasta, "H1"))
        Assert.Equal(2, tabla.Rows.Count)
        Dim hija = CLng(Valor("SELECT MAX(CODOPERACION) FROM COMIBAN"))
        Assert.Equal(padre + 1, hija)
        Dim l = LineasDe("COMIBANDETALLE", hija)
        Assert.Equal({1D, 2D}, {l.Rows(0)("LINEANUMERO"), l.Rows(1)("LINEANUMERO")})
        Assert.Equal({"H1", "H1"}, {l.Rows(0)("agecod"), l.Rows(1)("agecod")})
        Assert.Equal(1234.56D, CDec(l.Rows(0)("facant")))
        Assert.True(o.InsertarSubDetalle(1, 7, padre, "12", "2026", New DataTable, Desde, Hasta, "H2", hija))
        l = LineasDe("COMIBANDETALLE", hija)
        Assert.Equal({"H2", 3D}, {l.Rows(2)("agecod"), l.Rows(2)("LINEANUMERO")})
    End Sub
End Class
