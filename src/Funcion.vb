Namespace Global.Funcion
    ''' <summary>
    ''' Lookups shared by the sheets: the highest code of a table, and one field of a company's row.
    ''' </summary>
    Public Class Funcion
        Dim ser As New BD.ABD

        ''' <summary>The highest campo in tabla, 0 when the table is empty.</summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Dim valor As Object = Consultar("SELECT MAX(" & campo & ") FROM " & tabla, Nothing, Nothing, 0)
            If IsDBNull(valor) OrElse valor Is Nothing Then Return 0
            Return CLng(valor)
        End Function

        ''' <summary>campo of the row of tabla whose campoFiltro is valor in codEmpresa, "" when none.</summary>
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoFiltro As String, ByVal valor As String, ByVal codEmpresa As Long) As String
            Dim resultado As Object = Consultar("SELECT " & campo & " FROM " & tabla & " WHERE " & campoFiltro & " = @VALOR AND CODEMPRESA = @CODEMPRESA", campoFiltro, valor, codEmpresa)
            If IsDBNull(resultado) OrElse resultado Is Nothing Then Return ""
            Return resultado.ToString()
        End Function

        ''' <summary>The same lookup as an amount, 0 when there is no row.</summary>
        Public Function TraeImporte(ByVal campo As String, ByVal tabla As String, ByVal campoFiltro As String, ByVal valor As String, ByVal codEmpresa As Long) As Decimal
            Dim resultado As Object = Consultar("SELECT " & campo & " FROM " & tabla & " WHERE " & campoFiltro & " = @VALOR AND CODEMPRESA = @CODEMPRESA", campoFiltro, valor, codEmpresa)
            If IsDBNull(resultado) OrElse resultado Is Nothing Then Return 0
            Return CDec(resultado)
        End Function

        Private Function Consultar(ByVal sql As String, ByVal campoFiltro As String, ByVal valor As String, ByVal codEmpresa As Long) As Object
            Dim sqlc As New SqlClient.SqlConnection
            ser.Abrir(sqlc)
            Try
                Dim cmd As New SqlClient.SqlCommand(sql, sqlc)
                If campoFiltro IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@VALOR", valor)
                    cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                End If
                Return cmd.ExecuteScalar()
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function
    End Class
End Namespace
