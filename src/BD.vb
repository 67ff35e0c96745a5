Namespace Global.BD
    ''' <summary>
    ''' Data access: opens the callers' SqlConnection with the connection string named "BD" in the
    ''' calling program's configuration, and closes it.
    ''' </summary>
    Public Class ABD
        Public Sub Abrir(ByVal sqlc As SqlClient.SqlConnection)
            If sqlc.State <> ConnectionState.Open Then
                sqlc.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString
                sqlc.Open()
            End If
        End Sub

        Public Sub Cerrar(ByVal sqlc As SqlClient.SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
