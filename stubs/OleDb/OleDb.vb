' Stand-in for the ACE OLE DB provider (Microsoft.ACE.OLEDB.12.0), a Windows component that Mono
' lacks: only the members that Orden and OrdenAdelantos call. The workbook named by Data Source is
' read through ExcelDataReader; HDR and the [Sheet$] of the select are honoured.
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly Libro As String
        Friend ReadOnly ConEncabezado As Boolean

        Public Sub New(ByVal connectionString As String)
            Libro = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            ConEncabezado = Regex.Match(connectionString, "HDR=(\w+)", RegexOptions.IgnoreCase).Groups(1).Value.ToUpperInvariant() = "YES"
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly hoja As String
        Private ReadOnly conexion As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            hoja = Regex.Match(selectCommandText, "\[(.*)\$\]").Groups(1).Value
            conexion = selectConnection
        End Sub

        ''' <summary>
        ''' Adds the sheet's rows to tabla: numbers as Double, text as String, dates as DateTime and
        ''' empty cells as DBNull; a column holding anything but numbers is String. Throws when the
        ''' sheet is missing.
        ''' </summary>
        Public Function Fill(ByVal tabla As DataTable) As Integer
            Dim filas As New List(Of Object())
            Using flujo = IO.File.OpenRead(conexion.Libro), lector = ExcelDataReader.ExcelReaderFactory.CreateReader(flujo)
                While Not String.Equals(lector.Name, hoja, StringComparison.OrdinalIgnoreCase)
                    If Not lector.NextResult() Then Throw New InvalidOperationException("'" & hoja & "$' is not a sheet of " & conexion.Libro)
                End While
                While lector.Read()
                    Dim fila(lector.FieldCount - 1) As Object
                    lector.GetValues(fila)
                    filas.Add(fila)
                End While
            End Using
            Dim nombres = If(conexion.ConEncabezado AndAlso filas.Count > 0, filas(0), New Object() {})
            If conexion.ConEncabezado AndAlso filas.Count > 0 Then filas.RemoveAt(0)
            Dim columnas = Math.Max(nombres.Length, If(filas.Count = 0, 0, filas.Max(Function(f) f.Length)))
            Dim nuevas(columnas - 1) As String
            For i = 0 To columnas - 1
                Dim nombre = If(i < nombres.Length AndAlso nombres(i) IsNot Nothing, nombres(i).ToString(), "F" & (i + 1))
                Dim valores = filas.Select(Function(f) If(i < f.Length, f(i), Nothing)).Where(Function(v) v IsNot Nothing).ToList()
                Dim tipo = If(valores.All(Function(v) TypeOf v Is Double), GetType(Double), If(valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is DateTime), GetType(DateTime), GetType(String)))
                If Not tabla.Columns.Contains(nombre) Then tabla.Columns.Add(nombre, tipo)
                nuevas(i) = nombre
            Next
            For Each f In filas
                Dim fila = tabla.NewRow()
                For i = 0 To columnas - 1
                    If i < f.Length AndAlso f(i) IsNot Nothing Then fila(nuevas(i)) = If(tabla.Columns(nuevas(i)).DataType Is GetType(String), Convert.ToString(f(i)), f(i))
                Next
                tabla.Rows.Add(fila)
            Next
            Return filas.Count
        End Function
    End Class
End Namespace
