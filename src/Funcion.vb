Namespace Global.Funcion
    ''' <summary>
    ''' Lookups shared by the sheets: the highest code of a table, and one field of a company's row.
    ''' </summary>
    Public Class Funcion
        Dim ser As New BD.ABD

        ''' <summary>The highest campo in tabla, 0 when the table is empty.</summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Dim valor As Object = Consultar("SELECT MAX(" & campo & ") FROM " & tabla)
            If IsDBNull(valor) OrElse valor Is Nothing Then Return 0
            Return CLng(valor)
        End Function

        ''' <summary>campo of the row of tabla whose campoFiltro is valor in codEmpresa, "" when none.</summary>
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoFiltro As String, ByVal valor As String, ByVal codEmpresa As Long) As String
            Dim resultado As Object = CampoDeFila(campo, tabla, campoFiltro, valor, codEmpresa)
            If IsDBNull(resultado) OrElse resultado Is Nothing Then Return ""
            Return resultado.ToString()
        End Function

        ''' <summary>The same lookup as an amount, 0 when there is no row.</summary>
        Public Function TraeImporte(ByVal campo As String, ByVal tabla As String, ByVal campoFiltro As String, ByVal valor As String, ByVal codEmpresa As Long) As Decimal
            Dim resultado As Object = CampoDeFila(campo, tabla, campoFiltro, valor, codEmpresa)
            If IsDBNull(resultado) OrElse resultado Is Nothing Then Return 0
            Return CDec(resultado)
        End Function

        Private Function CampoDeFila(ByVal campo As String, ByVal tabla As String, ByVal campoFiltro As String, ByVal valor As String, ByVal codEmpresa As Long) As Object
            Return Consultar("SELECT " & campo & " FROM " & tabla & " WHERE " & campoFiltro & " = @P0 AND CODEMPRESA = @P1", valor, codEmpresa)
        End Function

        Private Function Consultar(ByVal sql As String, ParamArray valores() As Object) As Object
            Dim sqlc As New SqlClient.SqlConnection
            ser.Abrir(sqlc)
            Try
                Dim cmd As New SqlClient.SqlCommand(sql, sqlc)
                For i = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@P" & i, valores(i))
                Next
                Return cmd.ExecuteScalar()
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function
    End Class
End Namespace
