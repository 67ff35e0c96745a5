Imports System.Globalization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared helpers: the users' culture, direct SQL through the SQL Server stand-in for setting up and
''' checking data, and the grids a calling program hands to the sheets.
''' </summary>
Public MustInherit Class Ayudas
    Protected Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
    End Sub

    Protected Shared Function Tabla(ByVal sql As String, ParamArray valores() As Object) As DataTable
        Using con As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            Dim cmd As New SqlCommand(sql, con)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim resultado As New DataTable
            con.Open()
            resultado.Load(cmd.ExecuteReader())
            Return resultado
        End Using
    End Function

    Protected Shared Function Valor(ByVal sql As String, ParamArray valores() As Object) As Object
        Dim t = Tabla(sql, valores)
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
    End Function
End Class
