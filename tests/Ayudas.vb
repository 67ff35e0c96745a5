Imports System.Globalization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared helpers: the users' culture, direct SQL through the SQL Server stand-in to write test data
''' and read what the library stored, and the grids a calling program hands to the sheets.
''' </summary>
Public MustInherit Class Ayudas
    Public Const Desde As String = "01/12/2026"
    Public Const Hasta As String = "31/12/2026"

    Protected Sub New()
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("es-PY")
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        If CLng(Valor("SELECT COUNT(*) FROM SUCURSAL")) = 0 Then
            Sql("INSERT INTO SUCURSAL VALUES (1)")
            Sql("INSERT INTO FAMILIA VALUES (13, '13')")
            Sql("INSERT INTO FAMILIA VALUES (500, '500')")
            Sql("INSERT INTO PRODUCTOS VALUES (13, 13)")
            Sql("INSERT INTO PRODUCTOS VALUES (500, 500)")
            Sql("INSERT INTO TIPOPAGO VALUES (10, 'DEBITO')")
            Sql("INSERT INTO TIPOPAGO VALUES (20, 'EFECTIVO')")
            Sql("INSERT INTO TIPOFORMACOBRO VALUES (1, 'REC')")
            Sql("INSERT INTO TIPOFORMACOBRO VALUES (2, 'EFE')")
        End If
    End Sub

    Protected Shared Function Sql(ByVal texto As String, ParamArray valores() As Object) As DataTable
        Using con As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            Dim cmd As New SqlCommand(texto, con)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            Dim resultado As New DataTable
            con.Open()
            resultado.Load(cmd.ExecuteReader())
            Return resultado
        End Using
    End Function

    Protected Shared Function Valor(ByVal texto As String, ParamArray valores() As Object) As Object
        Dim t = Sql(texto, valores)
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
    End Function

    ''' <summary>A purchase of family '13' or '500' by agente, with its payment types and amounts.</summary>
    Protected Shared Sub Compra(ByVal codigo As Integer, ByVal agente As String, ByVal total As Decimal, ByVal fecha As String, ByVal secuencia As Object, ByVal familia As Integer, ParamArray pagos() As Integer)
        Sql("INSERT INTO COMPRAS VALUES (@p0, @p1, 1, @p2, @p3, @p4)", codigo, total, agente, secuencia, fecha)
        Sql("INSERT INTO COMPRASDETALLE VALUES (@p0, @p1)", codigo, familia)
        For i = 0 To pagos.Length - 1 Step 2
            Sql("INSERT INTO COMPRASFORMAPAGO VALUES (@p0, @p1, @p2)", codigo, pagos(i), pagos(i + 1))
        Next
    End Sub

    ''' <summary>A provider whose NUMEROTOL is the agent's code, and its client in company 1.</summary>
    Protected Shared Sub Proveedor(ByVal codigo As Integer, ByVal agente As String, ByVal limite As Decimal)
        Sql("INSERT INTO PROVEEDOR VALUES (@p0, @p1, 5, 6)", codigo, agente)
        Sql("INSERT INTO CLIENTES VALUES (@p0, @p0, 1, @p1)", codigo, limite)
    End Sub

    ''' <summary>A commission grid as the calling program builds it: text cells, one row an agent.</summary>
    Protected Shared Function GrillaOrden(ParamArray agentes() As String) As DataTable
        Dim t As New DataTable
        For Each c In "supcod supervisor agecod cedula interb telefono agente nombre nombres nombreb facant descant saldoant comision factura descuento pago pagoban pagobansu pagoche pagoefe tcash deposito retencion apagar arecuperar nopag anho mes activo nroremision multa codsecuencia ModificoUsuario".Split(" "c)
            t.Columns.Add(c, GetType(String)).DefaultValue = "100"
        Next
        t.Columns.Add("LIN", GetType(Integer))
        For Each c In "CONCILIAR DB MNPDA CHEMI CHPDA DBSU giros minicarga contrarecibos".Split(" "c)
            t.Columns.Add(c, GetType(Boolean)).DefaultValue = False
        Next
        For Each a In agentes
            Dim r = t.Rows.Add()
            r("agecod") = a : r("agente") = "Agente " & a : r("cedula") = "C" & a : r("anho") = "2026" : r("mes") = "12"
            r("activo") = "1" : r("multa") = "0" : r("codsecuencia") = "0" : r("ModificoUsuario") = "NO" : r("LIN") = t.Rows.Count
        Next
        Return t
    End Function

    ''' <summary>Stores a commission sheet of these agents through Orden.Insertar and gives its number.</summary>
    Protected Shared Function HojaOrden(ParamArray agentes() As String) As Long
        Assert.True(New Orden().Insertar(1, 7, "12", "2026", GrillaOrden(agentes), Desde, Hasta))
        Return CLng(Valor("SELECT MAX(CODOPERACION) FROM COMIBAN"))
    End Function

    ''' <summary>An advance grid: one row an agent, with the advance's date and its marks.</summary>
    Protected Shared Function GrillaAdelantos(ParamArray agentes() As String) As DataTable
        Dim t As New DataTable
        For Each c In "agecod cedula interb zona deszona agente adelanto fechaAdelanto anho mes activo ModificoUsuario".Split(" "c)
            t.Columns.Add(c, GetType(String))
        Next
        t.Columns.Add("LIN", GetType(Integer))
        For Each c In "CONCILIAR giros minicarga".Split(" "c)
            t.Columns.Add(c, GetType(Boolean)).DefaultValue = False
        Next
        For Each a In agentes
            t.Rows.Add(a, "C" & a, "I" & a, "Z1", "Zona 1", "Agente " & a, "1000", "10/12/2026", "2026", "12", "1", "NO", t.Rows.Count + 1)
        Next
        Return t
    End Function

    ''' <summary>Stores an advance sheet of these agents through OrdenAdelantos.Insertar and gives its number.</summary>
    Protected Shared Function HojaAdelantos(ParamArray agentes() As String) As Long
        Assert.True(New OrdenAdelantos().Insertar(1, 7, "12", "2026", GrillaAdelantos(agentes), "10/12/2026"))
        Return CLng(Valor("SELECT MAX(CODOPERACION) FROM ADELANTOS"))
    End Function

    Protected Shared Function LineasDe(ByVal tabla As String, ByVal codigo As Long) As DataTable
        Return Sql("SELECT * FROM " & tabla & " WHERE CODOPERACION = @p0 ORDER BY LINEANUMERO", codigo)
    End Function
End Class
