' Stand-in for SQL Server: one client connection, spoken in TDS 7.4 and answered by PostgreSQL.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Serves one client connection by reading each TDS request, running it on a single PostgreSQL
''' connection opened on first use and sending the reply, unlike SQL Server, which runs statements
''' itself. Only prelogin, login, SQL batch, RPC and transaction-manager requests are acted on. Each
''' reply is built in salida, which is cleared for every request, and Enviar splits it into packets.
''' </summary>
Class Sesion
    Private Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const TamPaquete As Integer = 4096
    Private ReadOnly cliente As TcpClient
    Private ReadOnly flujo As NetworkStream
    Private ReadOnly cadenaPg As String
    Private pg As NpgsqlConnection
    Private enTransaccion As Boolean
    Private idTransaccion As Long
    Private salida As New MemoryStream

    Sub New(ByVal cliente As TcpClient, ByVal cadenaPg As String)
        Me.cliente = cliente
        flujo = cliente.GetStream()
        Me.cadenaPg = cadenaPg
    End Sub

    Sub Atender()
        Try
            Do
                Dim tipo, estado As Byte
                Dim carga = LeerMensaje(tipo, estado)
                If carga Is Nothing Then Exit Do
                salida.SetLength(0)
                ' A reset-connection status only rolls back an open transaction here, while SQL
                ' Server resets the whole session state before it runs the request.
                If (estado And &H8) <> 0 AndAlso enTransaccion Then
                    Consultar("ROLLBACK")
                    enTransaccion = False
                End If
                Select Case tipo
                    Case &H12 : Prelogin()
                    Case &H10 : Login()
                    Case &H1 : Ejecutar(Encoding.Unicode.GetString(carga, SaltarCabeceras(carga), carga.Length - SaltarCabeceras(carga)), New List(Of String), False)
                    Case &H3 : Rpc(carga)
                    Case &HE : Transaccion(carga)
                    Case Else : Done(&HFD, &H20, 0, 0)
                End Select
                Enviar()
            Loop
        Catch ex As IOException
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            cliente.Close()
        End Try
    End Sub

    ' A message is the payload of its packets, joined until the end-of-message status bit.
    Private Function LeerMensaje(ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim primero = True
        Do
            Dim cabecera = LeerBytes(8)
            If cabecera Is Nothing Then Return Nothing
            If primero Then tipo = cabecera(0) : estado = cabecera(1) : primero = False
            Dim largo = (CInt(cabecera(2)) << 8) Or cabecera(3)
            Dim datos = LeerBytes(largo - 8)
            If datos Is Nothing Then Return Nothing
            mensaje.Write(datos, 0, datos.Length)
            If (cabecera(1) And &H1) <> 0 Then Return mensaje.ToArray()
        Loop
    End Function

    Private Function LeerBytes(ByVal cantidad As Integer) As Byte()
        Dim datos(cantidad - 1) As Byte
        Dim leidos = 0
        While leidos < cantidad
            Dim n = flujo.Read(datos, leidos, cantidad - leidos)
            If n = 0 Then Return Nothing
            leidos += n
        End While
        Return datos
    End Function

    Private Sub Enviar()
        Dim datos = salida.ToArray()
        Dim posicion = 0, numero = 1
        Do
            Dim parte = Math.Min(TamPaquete - 8, datos.Length - posicion)
            Dim ultimo = posicion + parte >= datos.Length
            Dim cabecera As Byte() = {&H4, CByte(If(ultimo, 1, 0)), CByte((parte + 8) >> 8), CByte((parte + 8) And &HFF), 0, &H33, CByte(numero And &HFF), 0}
            flujo.Write(cabecera, 0, 8)
            flujo.Write(datos, posicion, parte)
            posicion += parte
            numero += 1
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION = 2 (not supported, so no TLS), INSTOPT, THREADID, MARS; then their data.
        salida.Write({0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF}, 0, 26)
        salida.Write({15, 0, 7, &HD0, 0, 0, 2, 0, 0}, 0, 9)
    End Sub

    ''' <summary>
    ''' Every login is accepted without reading its credentials, unlike SQL Server, which checks
    ''' them; the reply always names the database sentotfennobex, whatever database the client asked
    ''' for.
    ''' </summary>
    Private Sub Login()
        Dim nombre = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        salida.WriteByte(&HAD)
        U16(CUShort(1 + 4 + 1 + nombre.Length + 4))
        salida.WriteByte(1)
        salida.Write({&H74, 0, 0, &H4}, 0, 4)
        salida.WriteByte(CByte(nombre.Length \ 2))
        salida.Write(nombre, 0, nombre.Length)
        salida.Write({15, 0, 7, &HD0}, 0, 4)
        EnvCambioTexto(1, "sentotfennobex", "master")
        salida.WriteByte(&HE3)
        U16(1 + 1 + 5 + 1)
        salida.WriteByte(7)
        salida.WriteByte(5)
        salida.Write(Colacion, 0, 5)
        salida.WriteByte(0)
        EnvCambioTexto(4, TamPaquete.ToString(), TamPaquete.ToString())
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub EnvCambioTexto(ByVal tipo As Byte, ByVal nuevo As String, ByVal viejo As String)
        salida.WriteByte(&HE3)
        U16(CUShort(1 + 1 + nuevo.Length * 2 + 1 + viejo.Length * 2))
        salida.WriteByte(tipo)
        BVarchar(nuevo)
        BVarchar(viejo)
    End Sub

    ' ALL_HEADERS opens every batch, RPC and transaction request: a 4-byte total length.
    Private Shared Function SaltarCabeceras(ByVal carga As Byte()) As Integer
        Return BitConverter.ToInt32(carga, 0)
    End Function

    ' Transaction Manager request: 5 begin, 7 commit, 8 rollback.
    Private Sub Transaccion(ByVal carga As Byte())
        Dim pos = SaltarCabeceras(carga)
        Dim pedido = BitConverter.ToUInt16(carga, pos)
        Dim tipo As Byte
        If pedido = 5 Then
            ' Begin always uses READ COMMITTED and ignores the isolation level the request
            ' carries, while SQL Server applies the requested one.
            Consultar("BEGIN ISOLATION LEVEL READ COMMITTED")
            enTransaccion = True
            idTransaccion += 1
            tipo = 8
        Else
            ' Every request type other than 5 and 7 is run as a rollback here, while SQL Server
            ' also handles other types such as savepoints.
            Consultar(If(pedido = 7, "COMMIT", "ROLLBACK"))
            enTransaccion = False
            tipo = CByte(If(pedido = 7, 9, 10))
        End If
        salida.WriteByte(&HE3)
        U16(1 + 1 + 8 + 1)
        salida.WriteByte(tipo)
        If tipo = 8 Then salida.WriteByte(8) : I64(idTransaccion) : salida.WriteByte(0) Else salida.WriteByte(0) : salida.WriteByte(8) : I64(idTransaccion)
        Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: sp_executesql (ProcID 10) with the statement, the declaration and the values.
    Private Sub Rpc(ByVal carga As Byte())
        ' The procedure name or ProcID is skipped, so every RPC is handled in sp_executesql form;
        ' SQL Server runs the procedure the request names.
        Dim pos = SaltarCabeceras(carga)
        Dim largoNombre = BitConverter.ToUInt16(carga, pos)
        pos += 2
        If largoNombre = &HFFFF Then pos += 2 Else pos += largoNombre * 2
        pos += 2
        Dim nombres As New List(Of String), valores As New List(Of String)
        While pos < carga.Length
            Dim largo = carga(pos)
            nombres.Add(Encoding.Unicode.GetString(carga, pos + 1, largo * 2))
            pos += 1 + largo * 2 + 1
            valores.Add(LeerValor(carga, pos))
        End While
        Dim sql = valores(0)
        Dim usados As New List(Of String)
        sql = Regex.Replace(sql, "@(\w+)", Function(m)
                                                Dim i = nombres.FindIndex(Function(n) String.Equals(n, m.Value, StringComparison.OrdinalIgnoreCase))
                                                If i < 2 Then Return m.Value
                                                usados.Add(valores(i))
                                                Return "$" & usados.Count
                                            End Function)
        Ejecutar(sql, usados, True)
    End Sub

    ' One parameter's TYPE_INFO and value, as the text PostgreSQL converts to the column's type.
    Private Shared Function LeerValor(ByVal c As Byte(), ByRef pos As Integer) As String
        Dim tipo = c(pos)
        pos += 1
        Select Case tipo
            Case &HE7
                pos += 2 + 5
                Dim largo = BitConverter.ToUInt16(c, pos)
                pos += 2
                If largo = &HFFFF Then Return Nothing
                pos += largo
                Return Encoding.Unicode.GetString(c, pos - largo, largo)
            Case &H63
                pos += 4 + 5
                Dim largo = BitConverter.ToInt32(c, pos)
                pos += 4
                If largo = -1 Then Return Nothing
                pos += largo
                Return Encoding.Unicode.GetString(c, pos - largo, largo)
            Case &H26, &H6D, &H68, &H6F
                Dim largo = c(pos + 1)
                pos += 2 + largo
                If largo = 0 Then Return Nothing
                Dim p = pos - largo
                Select Case tipo
                    Case &H26
                        If largo = 1 Then Return c(p).ToString()
                        If largo = 2 Then Return BitConverter.ToInt16(c, p).ToString()
                        If largo = 4 Then Return BitConverter.ToInt32(c, p).ToString()
                        Return BitConverter.ToInt64(c, p).ToString()
                    Case &H6D
                        If largo = 4 Then Return BitConverter.ToSingle(c, p).ToString("R", CultureInfo.InvariantCulture)
                        Return BitConverter.ToDouble(c, p).ToString("R", CultureInfo.InvariantCulture)
                    Case &H68
                        Return If(c(p) <> 0, "1", "0")
                    Case Else
                        Dim fecha = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(c, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(c, p + 4) * 10 / 3))
                        Return fecha.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                End Select
            Case &H6A, &H6C
                Dim escala = c(pos + 2)
                Dim largo = c(pos + 3)
                pos += 4 + largo
                If largo = 0 Then Return Nothing
                Dim magnitud As New BigInteger(c.Skip(pos - largo + 1).Take(largo - 1).Concat({CByte(0)}).ToArray())
                Dim texto = magnitud.ToString().PadLeft(escala + 1, "0"c)
                If escala > 0 Then texto = texto.Insert(texto.Length - escala, ".")
                Return If(c(pos - largo) = 0, "-", "") & texto
            Case Else
                Throw New NotSupportedException("parameter type 0x" & tipo.ToString("X2"))
        End Select
    End Function

    ' Only what the given T-SQL needs from PostgreSQL's dialect.
    Friend Shared Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "GETDATE\s*\(\s*\)", "LOCALTIMESTAMP", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "COALESCE(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*VARCHAR\s*\(\s*10\s*\)\s*,\s*([^,()]+?)\s*,\s*103\s*\)", "TO_CHAR($1,'DD/MM/YYYY')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        If Regex.IsMatch(sql, "^\s*(--[^\n]*\n\s*)*CREATE\b", RegexOptions.IgnoreCase) Then sql = Regex.Replace(sql, "\bDATETIME\b", "TIMESTAMP(3)", RegexOptions.IgnoreCase)
        Return sql
    End Function

    Private Sub Consultar(ByVal sql As String)
        Conectar()
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Conectar()
        If pg IsNot Nothing Then Return
        pg = New NpgsqlConnection(cadenaPg)
        pg.Open()
        Using cmd As New NpgsqlCommand("SET DateStyle = 'ISO, DMY'", pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs the statement and writes its result sets, row counts or error as TDS tokens.
    Private Sub Ejecutar(ByVal sql As String, ByVal valores As List(Of String), ByVal esRpc As Boolean)
        Dim fin As Byte = If(esRpc, &HFF, &HFD)
        Try
            Conectar()
            Using cmd As New NpgsqlCommand(Traducir(sql), pg)
                For Each valor In valores
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(valor, CObj(DBNull.Value)), .NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown})
                Next
                Using lector = cmd.ExecuteReader()
                    Dim conFilas = False
                    Do
                        If lector.FieldCount > 0 Then
                            conFilas = True
                            Done(fin, &H10, &HC1, EscribirResultado(lector, sql))
                        End If
                    Loop While lector.NextResult()
                    If Not conFilas Then Done(fin, &H10, 0, Math.Max(lector.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            salida.SetLength(0)
            ErrorTds(ex.Message)
            Done(&HFD, &H2, 0, 0)
            Return
        End Try
        If esRpc Then
            salida.WriteByte(&H79)
            salida.Write(BitConverter.GetBytes(0), 0, 4)
            Done(&HFE, 0, 0, 0)
        End If
    End Sub

    ' Writes COLMETADATA and the rows; gives the row count.
    Private Function EscribirResultado(ByVal lector As NpgsqlDataReader, ByVal sql As String) As Long
        Dim n = lector.FieldCount
        Dim filas As New List(Of Object())
        While lector.Read()
            Dim fila(n - 1) As Object
            lector.GetValues(fila)
            filas.Add(fila)
        End While
        Dim escalas(n - 1) As Integer
        salida.WriteByte(&H81)
        U16(CUShort(n))
        For i = 0 To n - 1
            Dim tipo = lector.GetFieldType(i)
            salida.Write({0, 0, 0, 0, 1, 0}, 0, 6)
            If tipo Is GetType(Short) OrElse tipo Is GetType(Integer) Then
                salida.Write({&H26, 4}, 0, 2)
            ElseIf tipo Is GetType(Long) Then
                salida.Write({&H26, 8}, 0, 2)
            ElseIf tipo Is GetType(Decimal) Then
                For Each fila In filas
                    If TypeOf fila(i) Is Decimal Then escalas(i) = Math.Max(escalas(i), CDec(fila(i)).Scale)
                Next
                ' Decimal columns are always declared with precision 38 and the largest scale
                ' found in the rows, while SQL Server reports the column's own precision and
                ' scale.
                salida.Write({&H6A, 17, 38, CByte(escalas(i))}, 0, 4)
            ElseIf tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then
                salida.Write({&H6D, 8}, 0, 2)
            ElseIf tipo Is GetType(DateTime) OrElse tipo Is GetType(DateOnly) Then
                salida.Write({&H6F, 8}, 0, 2)
            ElseIf tipo Is GetType(Boolean) Then
                salida.Write({&H68, 1}, 0, 2)
            Else
                ' Every column of another type is sent as nvarchar of 8000 bytes, while SQL Server
                ' reports each column's real type.
                salida.WriteByte(&HE7)
                U16(8000)
                salida.Write(Colacion, 0, 5)
            End If
            BVarchar(NombreComoEnSql(lector.GetName(i), sql))
        Next
        For Each fila In filas
            salida.WriteByte(&HD1)
            For i = 0 To n - 1
                EscribirValor(fila(i), lector.GetFieldType(i), escalas(i))
            Next
        Next
        Return filas.Count
    End Function

    ' Column names come back spelled as in the statement, where they appear there.
    Private Shared Function NombreComoEnSql(ByVal nombre As String, ByVal sql As String) As String
        Dim m = Regex.Match(sql, "(?<![\w@])" & Regex.Escape(nombre) & "(?!\w)", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Value, nombre)
    End Function

    Private Sub EscribirValor(ByVal valor As Object, ByVal tipo As Type, ByVal escala As Integer)
        Dim nulo = valor Is Nothing OrElse TypeOf valor Is DBNull
        If tipo Is GetType(Short) OrElse tipo Is GetType(Integer) Then
            If nulo Then salida.WriteByte(0) Else salida.WriteByte(4) : salida.Write(BitConverter.GetBytes(Convert.ToInt32(valor)), 0, 4)
        ElseIf tipo Is GetType(Long) Then
            If nulo Then salida.WriteByte(0) Else salida.WriteByte(8) : I64(CLng(valor))
        ElseIf tipo Is GetType(Decimal) Then
            If nulo Then
                salida.WriteByte(0)
            Else
                Dim d = CDec(valor)
                Dim magnitud = BigInteger.Parse(Math.Abs(d).ToString("F" & escala, CultureInfo.InvariantCulture).Replace(".", ""))
                Dim bytes = magnitud.ToByteArray()
                salida.WriteByte(17)
                salida.WriteByte(CByte(If(d < 0, 0, 1)))
                For i = 0 To 15
                    salida.WriteByte(If(i < bytes.Length, bytes(i), CByte(0)))
                Next
            End If
        ElseIf tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then
            If nulo Then salida.WriteByte(0) Else salida.WriteByte(8) : salida.Write(BitConverter.GetBytes(Convert.ToDouble(valor)), 0, 8)
        ElseIf tipo Is GetType(DateTime) OrElse tipo Is GetType(DateOnly) Then
            If nulo Then
                salida.WriteByte(0)
            Else
                Dim fecha = If(TypeOf valor Is DateOnly, CType(valor, DateOnly).ToDateTime(TimeOnly.MinValue), CDate(valor))
                salida.WriteByte(8)
                salida.Write(BitConverter.GetBytes((fecha.Date - New DateTime(1900, 1, 1)).Days), 0, 4)
                salida.Write(BitConverter.GetBytes(CInt(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 3 / 10))), 0, 4)
            End If
        ElseIf tipo Is GetType(Boolean) Then
            If nulo Then salida.WriteByte(0) Else salida.WriteByte(1) : salida.WriteByte(CByte(If(CBool(valor), 1, 0)))
        Else
            If nulo Then
                U16(&HFFFF)
            Else
                Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(valor, CultureInfo.InvariantCulture))
                U16(CUShort(bytes.Length))
                salida.Write(bytes, 0, bytes.Length)
            End If
        End If
    End Sub

    Private Sub ErrorTds(ByVal mensaje As String)
        Dim servidor = "standin"
        salida.WriteByte(&HAA)
        U16(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + servidor.Length * 2 + 1 + 4))
        ' Every failure goes out as error 50000, state 1, severity 16 with the PostgreSQL message,
        ' unlike SQL Server, which gives each error its own number and severity.
        salida.Write(BitConverter.GetBytes(50000), 0, 4)
        salida.WriteByte(1)
        salida.WriteByte(16)
        U16(CUShort(mensaje.Length))
        Dim bytes = Encoding.Unicode.GetBytes(mensaje)
        salida.Write(bytes, 0, bytes.Length)
        BVarchar(servidor)
        BVarchar("")
        salida.Write(BitConverter.GetBytes(1), 0, 4)
    End Sub

    Private Sub Done(ByVal token As Byte, ByVal estado As UShort, ByVal comando As UShort, ByVal filas As Long)
        salida.WriteByte(token)
        U16(estado)
        U16(comando)
        I64(filas)
    End Sub

    Private Sub U16(ByVal valor As UShort)
        salida.Write(BitConverter.GetBytes(valor), 0, 2)
    End Sub

    Private Sub I64(ByVal valor As Long)
        salida.Write(BitConverter.GetBytes(valor), 0, 8)
    End Sub

    Private Sub BVarchar(ByVal texto As String)
        salida.WriteByte(CByte(texto.Length))
        Dim bytes = Encoding.Unicode.GetBytes(texto)
        salida.Write(bytes, 0, bytes.Length)
    End Sub
End Class
