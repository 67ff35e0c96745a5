' The library in use: imports a commission workbook with Orden.Importar, stores it with
' Orden.Insertar and prints the stored sheet's lines from DsRecorrerFilas.
' Arguments: [workbook] [sheet]; by default muestra.xlsx, sheet Comisiones.
Module Program
    Sub Main(ByVal args As String())
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Dim libro = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "muestra.xlsx"))
        Dim hoja = If(args.Length > 1, args(1), "Comisiones")
        Dim orden As New SentOTFennobex.Orden
        Dim planilla = orden.Importar(libro, hoja, "")
        If planilla Is Nothing OrElse Not orden.Insertar(1, 1, "12", "2026", planilla, "01/12/2026", "31/12/2026") Then
            Console.WriteLine("No se pudo guardar la planilla.")
            Environment.Exit(1)
        End If
        Dim codigo = orden.DsRecorrerCodigo(0).Rows.Cast(Of DataRow).Max(Function(r) CLng(r("CODOPERACION")))
        Console.WriteLine("Planilla " & codigo & " guardada:")
        For Each l As DataRow In orden.DsRecorrerFilas(codigo.ToString(), "01/12/2026", "31/12/2026").Rows
            Console.WriteLine("{0,3} {1,-6} {2,-20} comision {3,12:N0}  a pagar {4,12:N0}", l("LINEANUMERO"), l("agecod"), l("agente"), l("comision"), l("apagar"))
        Next
    End Sub
End Module
