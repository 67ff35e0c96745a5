' Stand-in for SQL Server (it is not SQL Server): listens on 127.0.0.1, speaks enough TDS 7.4 for
' Mono's System.Data.SqlClient, and hands each statement, translated where T-SQL differs, to
' PostgreSQL through Npgsql. Only what SentOTFennobex sends is handled.
' A schema file named as the argument is loaded first. Settings: SQLSERVER_STANDIN_PORT (default 14330), SQLSERVER_STANDIN_PG (Npgsql connection string).
Imports System.Net
Imports System.Net.Sockets

Module Program
    Sub Main(ByVal args As String())
        Dim puerto = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "14330"))
        Dim pg = If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PG"), "Host=/var/run/postgresql;Username=root;Database=sentotfennobex")
        ' A schema file named on the command line is loaded, translated like every statement, before listening.
        If args.Length > 0 Then
            Using pgc As New Npgsql.NpgsqlConnection(pg), cmd As New Npgsql.NpgsqlCommand(Sesion.Traducir(IO.File.ReadAllText(args(0))), pgc)
                pgc.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & puerto)
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Call New Sesion(cliente, pg).Atender())
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub
End Module
