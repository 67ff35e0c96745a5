Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Math
Imports System.String

''' <summary>
''' Keeps advance batches in two tables: one ADELANTOS header per batch, keyed by CODOPERACION, and
''' its ADELANTOSDETALLE lines. Writing methods open the connection, begin a named transaction, run
''' every statement through the one cmd, commit, and close the connection in Finally. Reading
''' methods fill a DataTable field and return it. All methods share cmd, sqlc, myTrans, sql, da and
''' the loop counter x, so calls on one instance must not overlap.
''' </summary>
Public Class OrdenAdelantos

    Private funcion As New Funcion.Funcion ' Instancion de la clase funciones 
    Private auditoria As New SentAuditoria.Auditoria ' Instancion de la clase auditoria 
    Private ser As New BD.ABD 'Instancion a la clase de acceso a datos
    Private sqlc As SqlConnection 'Objeto de conexion de la clase de acceso a datos
    Private cmd As SqlCommand 'objeto que se usa para lanzar las sentencias de sql a la base de datos
    Private myTrans As SqlTransaction
    Private sql As String 'Variable de cadena usada para las sentencias

    ''' <summary>
    ''' Each Ds method clears and refills one of these instances and returns it. A caller holding a
    ''' returned table sees it change on the next call that uses the same field.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dtCarga As New DataTable("CARGA")
    Private dtverifica As New DataTable("VERIFICA")
    ''' <summary>
    ''' Shared by DsRecorrerDetalle and the two sub-insert methods. The sub-insert methods point it
    ''' at the caller's table, so afterwards it is no longer the instance created here.
    ''' </summary>
    Private dt As New DataTable 'Objeto de tipo tabla para recorrer los datos y escribir en la base de datos
    Private dtaux As New DataTable("DESCRIPCION")
    Private dtFormaPago As New DataTable("FORMAPAGO")
    Private dtSaldoCliente As New DataTable("SALDOCLIENTE")
    Private dtCierre As DataTable
    Private dtConsulta As New DataTable("CONSULTA")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    Private NomCliente As String
    Private NroCuenta As String
    Private Estado As String
    Private FechaReclamo As String
    Private NROZONA As String
    Private agente As String
    Private observacion As String
    Private NroContrato As String
    Private IPCliente As String
    Private NroOrden As String
    Private Direccion As String
    Private Vlan As String
    Private Ciudad As String
    Private codTiposerv As String
    Private codsegmento As String
    Private codPlanCliente As String
    Private Codcelda As String
    Private NroCliente As String
    Private codTipoReclamo As String
    Private Contacto As String
    Private fechaContacto As Date
    Private fecha_mov As Date
    Private segmento As String
    Private PLANCLIENTE As String
    Private TipoReclamo As String
    Private CELDA As String
    Private tipo_mov As String
    Private comprobantenro As String
    Private importeC As String
    Private importeD As String
    ''' <summary>
    ''' Used as the loop index by Insertar, ModificarSoloMarcados and the two sub-insert methods.
    ''' InsertarSubPlanilla also uses it to build LINEANUMERO.
    ''' </summary>
    Private i As Integer
    Private x As Integer

    ''' <summary>
    ''' Creates the command and connection once; every later call reuses them. The connection is
    ''' opened and closed around each operation through ser.Abrir and ser.Cerrar.
    ''' </summary>
    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    ''' <summary>
    ''' Creates a new batch: one header row plus one detail row for each row of dtDetalle, all in
    ''' one transaction. dtDetalle must have the columns agecod, cedula, interb, zona, deszona,
    ''' agente, adelanto, fechaAdelanto and LIN. A DBNull in any of these fails the String
    ''' conversion, which rolls back the whole batch. Returns True only after the commit.
    ''' </summary>
    Public Function Insertar(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable, ByVal FechaAdelanto As String) As Boolean
        Dim AGENTE As String
        Dim NOMAGENTE As String
        Dim ADELANTO As String
        Dim CEDULA As String
        Dim INTERB As String
        Dim ZONA As String
        Dim DESZONA As String
        Dim FECHADETALLE As String
        'Obtenemos el código para la OrdenAdelantos nueva
        Dim codoperacion As Long = funcion.Maximo("CODOPERACION", "ADELANTOS") + 1
        ser.Abrir(sqlc)
        ' The connection must already be open here, because BeginTransaction needs an open
        ' connection. The name passed here is reused in the Rollback call below.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")

        cmd.Connection = sqlc
        ' With a transaction pending on the connection, SqlCommand requires its Transaction
        ' property to be set before it runs. Otherwise every ExecuteNonQuery below would throw.
        cmd.Transaction = myTrans
        Try
            sql = ""

            'Insertamos la OrdenAdelantos
            sql = "INSERT INTO ADELANTOS(CODOPERACION,MES,ANHO, FECGRA, CODUSUARIO, CODEMPRESA,  FECHAADELANTO) " & _
                   " VALUES ( " & codoperacion & _
                   ",@MES, @ANHO" & _
                   ", GETDATE(), " & codUsuario & ", " & codEmpresa & _
                   ", @FECHAADELANTO )"

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@MES", mes)
            AgregarParametro("@ANHO", anho)
            AgregarParametro("@FECHAADELANTO", FechaAdelanto)
            ' The header goes in first, so the detail rows inserted next refer to a CODOPERACION
            ' that already exists in the same transaction.
            cmd.ExecuteNonQuery()
            'recorremos el datattable
            For x = 0 To dtDetalle.Rows.Count - 1
                'Llenar campos
                AGENTE = dtDetalle.Rows(x)("agecod")
                CEDULA = dtDetalle.Rows(x)("cedula")
                INTERB = dtDetalle.Rows(x)("interb")
                ZONA = dtDetalle.Rows(x)("zona")
                DESZONA = dtDetalle.Rows(x)("deszona")
                NOMAGENTE = dtDetalle.Rows(x)("agente")
                ADELANTO = dtDetalle.Rows(x)("adelanto")
                FECHADETALLE = dtDetalle.Rows(x)("fechaAdelanto")
                sql = ""
                ' New lines start with ACTIVO = 1, and ESTADO, ESTADOMINI, ESTADOGIROS and
                ' CODSECUENCIA all 0. The month and year come from the method arguments, not from
                ' each row.
                sql = " INSERT INTO ADELANTOSDETALLE(CODOPERACION, " & _
                   " AGECOD , " & _
                   " CEDULA , " & _
                   " INTERB , " & _
                   " NROZONA , " & _
                   " DESZONA , " & _
                   " AGENTE , " & _
                   " ADELANTO , " & _
                   " ANHO , " & _
                   " MES , " & _
                   " ACTIVO , " & _
                   " ESTADO , " & _
                   " ESTADOMINI , " & _
                   " ESTADOGIROS, " & _
                   " FECHAADELANTO, " & _
                   " CODUSUARIO, CODSECUENCIA, LINEANUMERO) " & _
                   " VALUES(" & codoperacion & "," & _
                   "@AGECOD, " & _
                   "@CEDULA, " & _
                   "@INTERB, " & _
                   "@NROZONA, " & _
                   "@DESZONA, " & _
                   "@AGENTE, " & _
                   "@ADELANTO, " & "@ANHO, " & _
                   "@MES, " & "1, " & "0, 0, 0, " & _
                   " @FECHAADELANTO , " & codUsuario & ", 0, @LINEANUMERO )"

                cmd.CommandText = sql
                ' Parameters are cleared on every pass, because AddWithValue appends and a second
                ' @AGECOD on the same command would fail.
                cmd.Parameters.Clear()
                AgregarParametro("@AGECOD", AGENTE)
                AgregarParametro("@CEDULA", CEDULA)
                AgregarParametro("@INTERB", INTERB)
                AgregarParametro("@NROZONA", ZONA)
                AgregarParametro("@DESZONA", DESZONA)
                AgregarParametro("@AGENTE", NOMAGENTE)
                AgregarParametro("@ADELANTO", ADELANTO)
                AgregarParametro("@ANHO", anho)
                AgregarParametro("@MES", mes)
                AgregarParametro("@FECHAADELANTO", FECHADETALLE)
                ' LINEANUMERO is copied from the caller's LIN column as text, so line numbering is
                ' the caller's responsibility in this method.
                AgregarParametro("@LINEANUMERO", dtDetalle.Rows(x)("LIN").ToString())
                cmd.ExecuteNonQuery()

            Next
            ' Commit only runs after every detail row has been inserted. Any exception before this
            ' point leaves neither header nor details in the database.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If the rollback itself fails and the transaction still has a connection, the
                ' method returns False at once. In every other case it also ends with False.
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(ex.ToString)
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    MsgBox(ex2.ToString)
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Finally runs even after the Return statements in Try and Catch. The parameters are
            ' therefore always cleared and the connection always closed, whatever the outcome.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Updates only the detail lines the user marked, inside one transaction. Rows whose
    ''' ModificoUsuario is not "SI" are skipped. If no row is marked, the method commits an empty
    ''' transaction and returns True.
    ''' </summary>
    Public Function ModificarSoloMarcados(ByVal codOperacion As String, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarImportarDatos")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Dim agecod, cedula, adelanto, interb, zona, deszona, fechaAdelanto As String
        Dim estado, estadogiros, estadomini As Integer
        Dim Activo As String
        Dim LIN As Long
        Try
            ' recorremos el datattable
            For x = 0 To dtDetalle.Rows.Count - 1
                'Llenar campos
                If dtDetalle.Rows(x)("ModificoUsuario") = "SI" Then
                    agecod = dtDetalle.Rows(x)("agecod")
                    cedula = dtDetalle.Rows(x)("cedula")
                    interb = dtDetalle.Rows(x)("interb")
                    zona = dtDetalle.Rows(x)("zona")
                    deszona = dtDetalle.Rows(x)("deszona")
                    adelanto = dtDetalle.Rows(x)("adelanto")
                    ' Turns a locally formatted amount into a dot-decimal one. For example,
                    ' "1.234,56" loses its dots to give "1234,56", and the comma then becomes a
                    ' point, giving "1234.56". The input must therefore use "." only for thousands
                    ' and "," only for decimals.
                    adelanto = adelanto.Replace(".", "")
                    adelanto = adelanto.Replace(",", ".")
                    anho = dtDetalle.Rows(x)("anho")
                    mes = dtDetalle.Rows(x)("mes")
                    Activo = dtDetalle.Rows(x)("activo")
                    fechaAdelanto = dtDetalle.Rows(x)("fechaAdelanto")
                    ' The CONCILIAR, giros and minicarga columns are compared with True. The
                    ' resulting 1 or 0 is written straight into the SQL text, not sent as a
                    ' parameter.
                    If dtDetalle.Rows(x)("CONCILIAR") = True Then
                        estado = 1
                    Else
                        estado = 0
                    End If
                    If dtDetalle.Rows(x)("giros") = True Then
                        estadogiros = 1
                    Else
                        estadogiros = 0
                    End If
                    If dtDetalle.Rows(x)("minicarga") = True Then
                        estadomini = 1
                    Else
                        estadomini = 0
                    End If

                    sql = ""

                    ' A line is identified by operation, agent and advance date, with CODSECUENCIA
                    ' = 0. If one agent has two lines with the same date in the operation, both
                    ' receive the same values.
                    sql = " UPDATE ADELANTOSDETALLE SET " & _
                        " ADELANTO = @ADELANTO, " & _
                       " ESTADO = " & estado & ", " & _
                       " CODUSUARIO = " & codUsuario & ", " & _
                       " CEDULA = @CEDULA, " & _
                       " INTERB = @INTERB, " & _
                       " ESTADOGIROS = " & estadogiros & ", " & _
                       " ESTADOMINI = " & estadomini & "  WHERE CODOPERACION = @CODOPERACION" & _
                       "   AND CODSECUENCIA = 0" & _
                       " AND AGECOD = @AGECOD" & _
                       " AND FECHAADELANTO = @FECHAADELANTO "


                    ' LIN is read only so the error messages can show the row being processed. It
                    ' keeps the value of the last marked row that reached this point.
                    LIN = dtDetalle.Rows(x)("LIN")
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    AgregarParametro("@ADELANTO", adelanto)
                    AgregarParametro("@CEDULA", cedula)
                    AgregarParametro("@INTERB", interb)
                    AgregarParametro("@CODOPERACION", codOperacion)
                    AgregarParametro("@AGECOD", agecod)
                    AgregarParametro("@FECHAADELANTO", fechaAdelanto)
                    cmd.ExecuteNonQuery()
                End If

            Next

            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' The failing line number is shown before the rollback is tried, so it is visible even
            ' if the rollback also fails.
            MsgBox(LIN.ToString)
            MsgBox(ex.ToString & LIN.ToString)
            Try
                myTrans.Rollback("ModificarImportarDatos")
                MsgBox(ex.ToString & LIN.ToString)
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    MsgBox(ex2.ToString & LIN.ToString)
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Removes a whole batch, detail lines first and then the header, in one transaction so that
    ''' either both deletes take effect or neither does.
    ''' </summary>
    Public Function Eliminar(ByVal codigo As String, ByVal detalle As DataTable, _
                                ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarImportarDatos")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            sql = ""
            sql = "DELETE FROM ADELANTOSDETALLE WHERE CODOPERACION = @CODOPERACION "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' The @CODOPERACION parameter added here stays on the command. The second DELETE
            ' reuses it, which is why no Clear or AddWithValue comes before that statement.
            AgregarParametro("@CODOPERACION", codigo)
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ADELANTOS WHERE CODOPERACION = @CODOPERACION "

            cmd.CommandText = sql
            ' This runs with the same parameter as the previous DELETE. If it fails, the detail
            ' deletion above is rolled back too.
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' Unlike the other writing methods, this one shows no message on failure; the
                ' caller only receives False.
                myTrans.Rollback("EliminarImportarDatos")
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns every CODOPERACION stored in ADELANTOS. The Catch block is empty, so a failed query
    ''' returns the table as cleared at the start, with no error shown.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODOPERACION AS CODOPERACION FROM ADELANTOS "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Finds the agents that already have a detail line for the given month, year and advance date.
    ''' A caller can check a non-empty result before inserting. Parameters are added before the Try,
    ''' so a failure while building them is not caught here.
    ''' </summary>
    Public Function DsVerificaAdelanto(ByVal mes As String, ByVal ano As String, ByVal fechaAdelanto As String, ByVal agecod As String) As DataTable
        dtverifica.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = " SELECT AGECOD FROM ADELANTOSDETALLE " & _
              " WHERE  MES = @MES" & _
              " AND ANHO = @ANHO" & _
              " AND FECHAADELANTO = @FECHAADELANTO "
        cmd.Parameters.Clear()
        AgregarParametro("@MES", mes)
        AgregarParametro("@ANHO", ano)
        AgregarParametro("@FECHAADELANTO", fechaAdelanto)


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtverifica)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtverifica
    End Function


    ''' <summary>
    ''' Reads the header of one batch. FECHAADELANTO is formatted with SQL Server style 103, so it
    ''' comes back as text in the form dd/mm/yyyy.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT " & _
              " ANHO," & _
              " MES, CONVERT(VARCHAR(10),FECHAADELANTO,103) as fechaAdelanto " & _
              "   FROM ADELANTOS I " & _
              " WHERE I.CODOPERACION = " & codigo & ""
        Try
            cmd.Connection = sqlc
            ' The timeout is set on the shared command and is never reset. Every later command run
            ' through cmd keeps this very long limit.
            cmd.CommandTimeout = 300000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function


    ''' <summary>
    ''' Reads the movement lines of an IMPORTARDATOS operation, not of ADELANTOS. Missing IMPORTEC
    ''' and IMPORTED amounts come back as 0, and TIPO_MOV comes back with trailing spaces removed.
    ''' </summary>
    Public Function DsRecorrerDetalle(ByVal codigo As Long) As DataTable
        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT CONVERT(VARCHAR(10),ID.FECHA_MOV,103) AS FECHA_MOV , " & _
                "RTRIM(ID.TIPO_MOV) AS TIPO_MOV, " & _
                " ID.COMPROBANTENRO AS COMPROBANTE," & _
                "ISNULL(ID.IMPORTEC,0) AS IMPORTEC ," & _
               "ISNULL(ID.IMPORTED,0) AS IMPORTED " & _
               " FROM IMPORTARDATOSDETALLE ID " & _
               "INNER JOIN IMPORTARDATOS I ON I.CODOPERACION = ID.CODOPERACION " & _
               " WHERE ID.CODOPERACION = " & codigo & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function


    Public Function DsRecorrerDetalleDuplicados(ByVal codigo As Long) As DataTable
        dtaux.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The correlated subquery counts the rows in the same operation that share this row's
        ' comprobantenro. Only rows with a count above 1 are kept. For example, two lines with
        ' comprobante 55 both appear, next to each other because of the ORDER BY.
        sql = " SELECT * FROM IMPORTARDATOSDETALLE af  " & _
              "WHERE (SELECT COUNT(a.comprobantenro) FROM importardatosdetalle a  " & _
              "where af.comprobantenro=a.comprobantenro and af.codoperacion=a.codoperacion ) > 1  " & _
              "AND af.codoperacion = " & codigo & "  " & _
              "order by comprobantenro "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtaux)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtaux
    End Function


    ''' <summary>
    ''' Lists the batch headers of one company. condicion is appended as-is after the company
    ''' filter, so it must be empty or begin with a connector, for example " AND MES = 3".
    ''' </summary>
    Public Function DsRecorrerConsulta(ByVal condicion As String, ByVal codEmpresa As Long) As DataTable
        dtConsulta.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT CODOPERACION, MES, ANHO, CONVERT(VARCHAR(10),FECHAADELANTO,103) as fechaAdelanto " & _
              "   FROM ADELANTOS WHERE CODEMPRESA = @CODEMPRESA " & condicion
        cmd.Parameters.Clear()
        ' codEmpresa is a Long, but AgregarParametro takes a String, so the value is converted to
        ' text before it is sent.
        AgregarParametro("@CODEMPRESA", codEmpresa)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtConsulta)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtConsulta
    End Function

    ''' <summary>
    ''' Reads a whole worksheet from an Excel workbook through the ACE OLE DB provider into a new
    ''' DataTable. Because of HDR=YES, the first sheet row supplies the column names.
    ''' </summary>
    Public Function Importar(ByVal Libro As String, ByVal Hoja As String, _
                            ByVal Rango As String) As DataTable

        Dim strConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Libro & ";Extended Properties=""Excel 12.0 Xml;HDR=YES;"""
        Dim cnConnectionExcel As New OleDbConnection(strConnectionString)
        Try
            ' A missing file makes the function exit without a return value, so the caller
            ' receives Nothing rather than an empty table.
            If File.Exists(Libro) = False Then
                MsgBox("No se encontró el Libro: " & Libro, MsgBoxStyle.Critical, "Ruta no válida")
                Exit Function
            End If
        Catch ex2 As Exception
        End Try
        ' The sheet name is placed in brackets with a "$" suffix, which is how the Excel provider
        ' addresses a whole worksheet. A wrong name makes Fill fail, and the message below is
        ' shown.
        Dim daExcel As New OleDbDataAdapter("Select *  From [" & Hoja & "$]", cnConnectionExcel)
        Dim dtExcel As New DataTable
        Try

            daExcel.Fill(dtExcel)
        Catch ex As Exception
            MsgBox("Error.... Verifique el Ubicación del Archivo y el Nombre de la Hoja... " & vbCrLf & "De lo Contrario comuniquese con el Administrador del Sistema..", MsgBoxStyle.Critical, "Ingreso Producto por Planilla")
        End Try
        ' After a failed Fill, this is an empty table with no columns. The caller has to check for
        ' that as well as for Nothing.
        Return dtExcel
    End Function


    ''' <summary>
    ''' Loads every detail line of one operation, with missing CODSECUENCIA and status values
    ''' returned as 0. The ESTADOGIROS value is aliased ESTADOGIRO. The fechaAdelanto argument does
    ''' not appear in the query.
    ''' </summary>
    Public Function DsRecorrerFilas(ByVal codigo As String, ByVal fechaAdelanto As String) As DataTable
        dtCarga.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The NOLOCK hint lets this read see rows from transactions that have not committed yet,
        ' in exchange for not waiting on their locks.
        sql = " SELECT CODOPERACION, " & _
               "agecod , " & _
               "cedula , " & _
               "interb , " & _
               "NROZONA , " & _
               "DESZONA, " & _
               "agente , " & _
               "ADELANTO , " & _
               "FECHAADELANTO , " & _
               "anho , " & _
               "mes , " & _
               "activo , " & _
               " isnull(codsecuencia,0) as codsecuencia, " & _
               " LINEANUMERO, ISNULL(ESTADO,0) AS ESTADO, ISNULL(ESTADOMINI,0) AS ESTADOMINI, ISNULL(ESTADOGIROS,0) AS ESTADOGIRO " & _
               " FROM ADELANTOSDETALLE CD with (nolock ) " & _
               " WHERE CODOPERACION = @CODOPERACION "
        cmd.Parameters.Clear()
        AgregarParametro("@CODOPERACION", codigo)


        Try
            cmd.Connection = sqlc
            cmd.CommandTimeout = 300000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCarga)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCarga
    End Function


    ''' <summary>
    ''' Returns the IMPORTARDATOSDETALLE rows of the operation that have REALIZADO = 1, so a
    ''' non-empty result marks lines already processed. It fills dtCarga, the same table
    ''' DsRecorrerFilas returns, and so clears what that method handed out.
    ''' </summary>
    Public Function DsValidarparaEliminar(ByVal codigo As Long) As DataTable
        dtCarga.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODOPERACION AS CODOPERACION FROM IMPORTARDATOSDETALLE " & _
                " WHERE CODOPERACION = " & codigo & " AND REALIZADO = 1 "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCarga)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCarga
    End Function

    ''' <summary>
    ''' Marks every detail line of the operation inactive by setting ACTIVO = 0. No row is deleted,
    ''' and the header is left unchanged.
    ''' </summary>
    Public Function Desactivar(ByVal codOperacion As String, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "DesactivarImportarDatos")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            sql = ""
            sql = "UPDATE ADELANTOSDETALLE SET ACTIVO = 0 WHERE CODOPERACION = @CODOPERACION "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@CODOPERACION", codOperacion)
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("DesactivarImportarDatos")
                MsgBox(ex.ToString)
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    MsgBox(ex2.ToString)
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new operation that copies the detail lines of the agent codigo_agente from the
    ''' parent operation. FECHA1 and FECHA2 are stored as the header's comprobante date range. The
    ''' copied lines are renumbered from 1, with estado 0 and the given user.
    ''' </summary>
    Public Function InsertarSubPlanilla(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codOperacionPadre As Long, ByVal mes As String, ByVal anho As String, ByVal dtdetalle As DataTable, ByVal FECHA1 As String, ByVal FECHA2 As String, ByVal codigo_agente As String) As Boolean

        ' dt now refers to the caller's table. The Rows.Clear below therefore also empties
        ' dtdetalle as the caller sees it, and the parent lines are then loaded into that same
        ' table.
        dt = dtdetalle
        'Obtenemos el código para la OrdenAdelantos nueva
        Dim codoperacion As Long = funcion.Maximo("CODOPERACION", "ADELANTOS") + 1

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            Dim AGENTE, CEDULA, INTERB, ZONA, NOMAGENTE As String
            Dim SUPCOD, SUPERVISOR, NOMBRE, NOMBRES, NOMBREB As String
            Dim estado As Integer
            Dim FACANT As String
            Dim DESCANT As String
            Dim SALDOANT As String
            Dim comision As String
            Dim FACTURA As String
            Dim DESCUENTO As String
            Dim PAGO As String
            Dim pagoban As String
            Dim pagoche As String
            Dim pagoefe As String
            Dim tcash As String
            Dim deposito As String
            Dim retencion As String
            Dim apagar As String
            Dim arecuperar As String
            Dim nopag As String
            Dim ACTIVO As String
            Dim nroremision As String

            sql = ""

            'Insertamos la OrdenAdelantos
            sql = "INSERT INTO ADELANTOS(CODOPERACION,MES,ANHO, FECGRA, CODUSUARIO, CODEMPRESA, FECHACOMPROBANTESDESDE, FECHACOMPROBANTESHASTA) " & _
                   " VALUES ( " & codoperacion & _
                   ",@MES, @ANHO" & _
                   ", GETDATE(), " & codUsuario & ", " & codEmpresa & _
                   ", @FECHA1, @FECHA2)"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@MES", mes)
            AgregarParametro("@ANHO", anho)
            AgregarParametro("@FECHA1", FECHA1)
            AgregarParametro("@FECHA2", FECHA2)
            ' The header is inserted before the parent lines are read. The new CODOPERACION
            ' therefore exists in this transaction before any copied line refers to it.
            cmd.ExecuteNonQuery()

            'Limpiamos el data table para volverlo a llenar con la OrdenAdelantos padre
            dt.Rows.Clear()
            da = New SqlDataAdapter

            'Insertamos el detalle
            'creamos la OrdenAdelantos 
            sql = ""
            sql = "SELECT * FROM ADELANTOSDETALLE " & _
                            " WHERE CODOPERACION = " & codOperacionPadre & " AND agecod = @AGECOD "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@AGECOD", codigo_agente)
            ' The adapter uses cmd, which already carries the transaction. That is required for a
            ' SELECT on a connection with a pending transaction.
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            'recorremos el datattable
            For x = 0 To dt.Rows.Count - 1
                'Llenar campos
                SUPCOD = dt.Rows(x)("supcod")
                SUPERVISOR = dt.Rows(x)("supervisor")
                AGENTE = dt.Rows(x)("agecod")
                CEDULA = dt.Rows(x)("cedula")
                INTERB = dt.Rows(x)("interb")
                ZONA = dt.Rows(x)("NROZONA")
                NOMAGENTE = dt.Rows(x)("agente")
                NOMBRE = dt.Rows(x)("nombre")
                NOMBRES = dt.Rows(x)("nombres")
                NOMBREB = dt.Rows(x)("nombreb")

                FACANT = dt.Rows(x)("facant")
                DESCANT = dt.Rows(x)("descant")
                SALDOANT = dt.Rows(x)("saldoant")
                comision = dt.Rows(x)("comision")
                FACTURA = dt.Rows(x)("factura")
                DESCUENTO = dt.Rows(x)("descuento")
                PAGO = dt.Rows(x)("pago")
                pagoban = dt.Rows(x)("pagoban")
                pagoche = dt.Rows(x)("pagoche")
                pagoefe = dt.Rows(x)("pagoefe")
                tcash = dt.Rows(x)("tcash")
                deposito = dt.Rows(x)("deposito")
                retencion = dt.Rows(x)("retencion")
                apagar = dt.Rows(x)("apagar")
                arecuperar = dt.Rows(x)("arecuperar")
                nopag = dt.Rows(x)("nopag")
                ' Month and year are taken from each parent line for the detail rows. The header
                ' above already used the mes and anho arguments, so the two can differ.
                anho = dt.Rows(x)("anho")
                mes = dt.Rows(x)("mes")
                ACTIVO = dt.Rows(x)("activo")
                nroremision = dt.Rows(x)("nroremision")

                'Llenar campos
                estado = 0

                ' Every amount is normalized in the same way. For example, "12.500,75" becomes
                ' "12500,75" and then "12500.75". A value already written as "12500.75" would
                ' instead become "1250075".
                FACANT = dt.Rows(x)("facant")
                FACANT = FACANT.Replace(".", "")
                FACANT = FACANT.Replace(",", ".")
                DESCANT = dt.Rows(x)("descant")
                DESCANT = DESCANT.Replace(".", "")
                DESCANT = DESCANT.Replace(",", ".")
                SALDOANT = dt.Rows(x)("saldoant")
                SALDOANT = SALDOANT.Replace(".", "")
                SALDOANT = SALDOANT.Replace(",", ".")
                comision = dt.Rows(x)("comision")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")
                FACTURA = dt.Rows(x)("factura")
                FACTURA = FACTURA.Replace(".", "")
                FACTURA = FACTURA.Replace(",", ".")
                DESCUENTO = dt.Rows(x)("descuento")
                DESCUENTO = DESCUENTO.Replace(".", "")
                DESCUENTO = DESCUENTO.Replace(",", ".")
                PAGO = dt.Rows(x)("pago")
                PAGO = PAGO.Replace(".", "")
                PAGO = PAGO.Replace(",", ".")
                pagoban = dt.Rows(x)("pagoban")
                pagoban = pagoban.Replace(".", "")
                pagoban = pagoban.Replace(",", ".")
                pagoche = dt.Rows(x)("pagoche")
                pagoche = pagoche.Replace(".", "")
                pagoche = pagoche.Replace(",", ".")
                pagoefe = dt.Rows(x)("pagoefe")
                pagoefe = pagoefe.Replace(".", "")
                pagoefe = pagoefe.Replace(",", ".")
                tcash = dt.Rows(x)("tcash")
                tcash = tcash.Replace(".", "")
                tcash = tcash.Replace(",", ".")
                deposito = dt.Rows(x)("deposito")
                deposito = deposito.Replace(".", "")
                deposito = deposito.Replace(",", ".")
                retencion = dt.Rows(x)("retencion")
                retencion = retencion.Replace(".", "")
                retencion = retencion.Replace(",", ".")
                apagar = dt.Rows(x)("apagar")
                apagar = apagar.Replace(".", "")
                apagar = apagar.Replace(",", ".")
                arecuperar = dt.Rows(x)("arecuperar")
                arecuperar = arecuperar.Replace(".", "")
                arecuperar = arecuperar.Replace(",", ".")
                nopag = dt.Rows(x)("nopag")
                nopag = nopag.Replace(".", "")
                nopag = nopag.Replace(",", ".")

                sql = ""
                ' LINEANUMERO is x + 1 written straight into the SQL text, so the copied lines are
                ' numbered 1, 2, 3 and so on, in the order the parent SELECT returned them.
                sql = " INSERT INTO ADELANTOSDETALLE(CODOPERACION, " & _
                    "supcod , " & _
                   "supervisor, " & _
                   "agecod , " & _
                   "cedula , " & _
                   "interb , " & _
                   "NROZONA , " & _
                   "agente , " & _
                   "nombre , " & _
                   "nombres, " & _
                   "nombreb , " & _
                   "facant , " & _
                   "descant , " & _
                   "saldoant , " & _
                   "comision , " & _
                   "factura , " & _
                   "descuento , " & _
                   "pago , " & _
                   "pagoban , " & _
                   "pagoche , " & _
                   "pagoefe , " & _
                   "tcash , " & _
                   "deposito , " & _
                   "retencion , " & _
                   "apagar , " & _
                   "arecuperar , " & _
                   "nopag , " & _
                   "anho , " & _
                   "mes , " & _
                   "activo , " & _
                   "nroremision , " & _
                   " LINEANUMERO, estado, codusuario, codsecuencia) " & _
                   "     VALUES(" & codoperacion & ",@SUPCOD, @SUPERVISOR, " & _
                   "@AGECOD, @CEDULA, @INTERB, @NROZONA" & _
                   ", @AGENTE, @NOMBRE, @NOMBRES" & _
                   ", @NOMBREB, @FACANT, @DESCANT" & _
                   ", @SALDOANT, @COMISION, @FACTURA" & _
                   ", @DESCUENTO, @PAGO, @PAGOBAN" & _
                   ", @PAGOCHE, @PAGOEFE, @TCASH" & _
                   ", @DEPOSITO, @RETENCION, @APAGAR" & _
                   ", @ARECUPERAR, @NOPAG" & _
                   ", @ANHO, @MES, " & _
                   "@ACTIVO, @NROREMISION, " & x + 1 & ", " & estado & ", " & codUsuario & ", 0)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                AgregarParametro("@SUPCOD", SUPCOD)
                AgregarParametro("@SUPERVISOR", SUPERVISOR)
                AgregarParametro("@AGECOD", AGENTE)
                AgregarParametro("@CEDULA", CEDULA)
                AgregarParametro("@INTERB", INTERB)
                AgregarParametro("@NROZONA", ZONA)
                AgregarParametro("@AGENTE", NOMAGENTE)
                AgregarParametro("@NOMBRE", NOMBRE)
                AgregarParametro("@NOMBRES", NOMBRES)
                AgregarParametro("@NOMBREB", NOMBREB)
                AgregarParametro("@FACANT", FACANT)
                AgregarParametro("@DESCANT", DESCANT)
                AgregarParametro("@SALDOANT", SALDOANT)
                AgregarParametro("@COMISION", comision)
                AgregarParametro("@FACTURA", FACTURA)
                AgregarParametro("@DESCUENTO", DESCUENTO)
                AgregarParametro("@PAGO", PAGO)
                AgregarParametro("@PAGOBAN", pagoban)
                AgregarParametro("@PAGOCHE", pagoche)
                AgregarParametro("@PAGOEFE", pagoefe)
                AgregarParametro("@TCASH", tcash)
                AgregarParametro("@DEPOSITO", deposito)
                AgregarParametro("@RETENCION", retencion)
                AgregarParametro("@APAGAR", apagar)
                AgregarParametro("@ARECUPERAR", arecuperar)
                AgregarParametro("@NOPAG", nopag)
                AgregarParametro("@ANHO", anho)
                AgregarParametro("@MES", mes)
                AgregarParametro("@ACTIVO", ACTIVO)
                AgregarParametro("@NROREMISION", nroremision)
                cmd.ExecuteNonQuery()

            Next
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(ex.ToString)
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    MsgBox(ex2.ToString)
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Like InsertarSubPlanilla, but it appends the parent's lines for one agent to an existing
    ''' operation codOperacion instead of creating a header. It also clears the caller's dtDetalle,
    ''' because dt is pointed at it. FECHA1, FECHA2 and codEmpresa do not appear in its SQL.
    ''' </summary>
    Public Function InsertarSubDetalle(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
                                       ByVal codOperacionPadre As Long, ByVal mes As String, ByVal anho As String, _
                                       ByVal dtDetalle As DataTable, ByVal FECHA1 As String, ByVal FECHA2 As String, ByVal codigo_agente As String, ByVal codOperacion As Long) As Boolean


        dt = dtDetalle

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            Dim AGENTE, CEDULA, INTERB, ZONA, NOMAGENTE As String
            Dim SUPCOD, SUPERVISOR, NOMBRE, NOMBRES, NOMBREB As String
            Dim estado As Integer
            Dim FACANT As String
            Dim DESCANT As String
            Dim SALDOANT As String
            Dim comision As String
            Dim FACTURA As String
            Dim DESCUENTO As String
            Dim PAGO As String
            Dim pagoban As String
            Dim pagoche As String
            Dim pagoefe As String
            Dim tcash As String
            Dim deposito As String
            Dim retencion As String
            Dim apagar As String
            Dim arecuperar As String
            Dim nopag As String
            Dim ACTIVO As String
            Dim nroremision As String
            Dim conta As Integer

            'Limpiamos el data table para volverlo a llenar con la OrdenAdelantos padre
            dt.Rows.Clear()
            da = New SqlDataAdapter

            'Insertamos el detalle
            'creamos la OrdenAdelantos 
            sql = ""
            sql = "SELECT * FROM ADELANTOSDETALLE " & _
                            " WHERE CODOPERACION = " & codOperacionPadre & " AND agecod = @AGECOD "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@AGECOD", codigo_agente)
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            sql = ""
            ' The count of lines already in the target operation sets where the numbering of the
            ' appended lines starts.
            sql = "SELECT count(codoperacion) as con FROM ADELANTOSDETALLE " & _
                        " WHERE CODOPERACION = " & codOperacion & " "

            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The reader must be closed before the next ExecuteNonQuery on this connection,
            ' because a connection cannot run a command while a reader is still open on it. COUNT
            ' returns a single row, so the loop assigns conta once. The "CON" lookup matches the
            ' alias "con" because the name match ignores case.
            dr = cmd.ExecuteReader()
            While dr.Read()
                conta = dr("CON")
            End While
            dr.Close()
            'recorremos el datattable
            For x = 0 To dt.Rows.Count - 1
                'Llenar campos
                SUPCOD = dt.Rows(x)("supcod")
                SUPERVISOR = dt.Rows(x)("supervisor")
                AGENTE = dt.Rows(x)("agecod")
                CEDULA = dt.Rows(x)("cedula")
                INTERB = dt.Rows(x)("interb")
                ZONA = dt.Rows(x)("NROZONA")
                NOMAGENTE = dt.Rows(x)("agente")
                NOMBRE = dt.Rows(x)("nombre")
                NOMBRES = dt.Rows(x)("nombres")
                NOMBREB = dt.Rows(x)("nombreb")

                FACANT = dt.Rows(x)("facant")
                DESCANT = dt.Rows(x)("descant")
                SALDOANT = dt.Rows(x)("saldoant")
                comision = dt.Rows(x)("comision")
                FACTURA = dt.Rows(x)("factura")
                DESCUENTO = dt.Rows(x)("descuento")
                PAGO = dt.Rows(x)("pago")
                pagoban = dt.Rows(x)("pagoban")
                pagoche = dt.Rows(x)("pagoche")
                pagoefe = dt.Rows(x)("pagoefe")
                tcash = dt.Rows(x)("tcash")
                deposito = dt.Rows(x)("deposito")
                retencion = dt.Rows(x)("retencion")
                apagar = dt.Rows(x)("apagar")
                arecuperar = dt.Rows(x)("arecuperar")
                nopag = dt.Rows(x)("nopag")
                anho = dt.Rows(x)("anho")
                mes = dt.Rows(x)("mes")
                ACTIVO = dt.Rows(x)("activo")
                nroremision = dt.Rows(x)("nroremision")

                'Llenar campos
                estado = 0

                FACANT = dt.Rows(x)("facant")
                FACANT = FACANT.Replace(".", "")
                FACANT = FACANT.Replace(",", ".")
                DESCANT = dt.Rows(x)("descant")
                DESCANT = DESCANT.Replace(".", "")
                DESCANT = DESCANT.Replace(",", ".")
                SALDOANT = dt.Rows(x)("saldoant")
                SALDOANT = SALDOANT.Replace(".", "")
                SALDOANT = SALDOANT.Replace(",", ".")
                comision = dt.Rows(x)("comision")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")
                FACTURA = dt.Rows(x)("factura")
                FACTURA = FACTURA.Replace(".", "")
                FACTURA = FACTURA.Replace(",", ".")
                DESCUENTO = dt.Rows(x)("descuento")
                DESCUENTO = DESCUENTO.Replace(".", "")
                DESCUENTO = DESCUENTO.Replace(",", ".")
                PAGO = dt.Rows(x)("pago")
                PAGO = PAGO.Replace(".", "")
                PAGO = PAGO.Replace(",", ".")
                pagoban = dt.Rows(x)("pagoban")
                pagoban = pagoban.Replace(".", "")
                pagoban = pagoban.Replace(",", ".")
                pagoche = dt.Rows(x)("pagoche")
                pagoche = pagoche.Replace(".", "")
                pagoche = pagoche.Replace(",", ".")
                pagoefe = dt.Rows(x)("pagoefe")
                pagoefe = pagoefe.Replace(".", "")
                pagoefe = pagoefe.Replace(",", ".")
                tcash = dt.Rows(x)("tcash")
                tcash = tcash.Replace(".", "")
                tcash = tcash.Replace(",", ".")
                deposito = dt.Rows(x)("deposito")
                deposito = deposito.Replace(".", "")
                deposito = deposito.Replace(",", ".")
                retencion = dt.Rows(x)("retencion")
                retencion = retencion.Replace(".", "")
                retencion = retencion.Replace(",", ".")
                apagar = dt.Rows(x)("apagar")
                apagar = apagar.Replace(".", "")
                apagar = apagar.Replace(",", ".")
                arecuperar = dt.Rows(x)("arecuperar")
                arecuperar = arecuperar.Replace(".", "")
                arecuperar = arecuperar.Replace(",", ".")
                nopag = dt.Rows(x)("nopag")
                nopag = nopag.Replace(".", "")
                nopag = nopag.Replace(",", ".")

                sql = ""
                ' The new lines continue the existing numbering. For example, with conta = 4, the
                ' first copied line gets 4 + 0 + 1 = 5 and the second gets 6.
                sql = " INSERT INTO ADELANTOSDETALLE(CODOPERACION, " & _
                    "supcod , " & _
                   "supervisor, " & _
                   "agecod , " & _
                   "cedula , " & _
                   "interb , " & _
                   "NROZONA , " & _
                   "agente , " & _
                   "nombre , " & _
                   "nombres, " & _
                   "nombreb , " & _
                   "facant , " & _
                   "descant , " & _
                   "saldoant , " & _
                   "comision , " & _
                   "factura , " & _
                   "descuento , " & _
                   "pago , " & _
                   "pagoban , " & _
                   "pagoche , " & _
                   "pagoefe , " & _
                   "tcash , " & _
                   "deposito , " & _
                   "retencion , " & _
                   "apagar , " & _
                   "arecuperar , " & _
                   "nopag , " & _
                   "anho , " & _
                   "mes , " & _
                   "activo , " & _
                   "nroremision , " & _
                   " LINEANUMERO, estado, codusuario, codsecuencia) " & _
                   "     VALUES(" & codOperacion & ",@SUPCOD, @SUPERVISOR, " & _
                   "@AGECOD, @CEDULA, @INTERB, @NROZONA" & _
                   ", @AGENTE, @NOMBRE, @NOMBRES" & _
                   ", @NOMBREB, @FACANT, @DESCANT" & _
                   ", @SALDOANT, @COMISION, @FACTURA" & _
                   ", @DESCUENTO, @PAGO, @PAGOBAN" & _
                   ", @PAGOCHE, @PAGOEFE, @TCASH" & _
                   ", @DEPOSITO, @RETENCION, @APAGAR" & _
                   ", @ARECUPERAR, @NOPAG" & _
                   ", @ANHO, @MES, " & _
                   "@ACTIVO, @NROREMISION, " & conta + x + 1 & ", " & estado & ", " & codUsuario & ", 0)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                AgregarParametro("@SUPCOD", SUPCOD)
                AgregarParametro("@SUPERVISOR", SUPERVISOR)
                AgregarParametro("@AGECOD", AGENTE)
                AgregarParametro("@CEDULA", CEDULA)
                AgregarParametro("@INTERB", INTERB)
                AgregarParametro("@NROZONA", ZONA)
                AgregarParametro("@AGENTE", NOMAGENTE)
                AgregarParametro("@NOMBRE", NOMBRE)
                AgregarParametro("@NOMBRES", NOMBRES)
                AgregarParametro("@NOMBREB", NOMBREB)
                AgregarParametro("@FACANT", FACANT)
                AgregarParametro("@DESCANT", DESCANT)
                AgregarParametro("@SALDOANT", SALDOANT)
                AgregarParametro("@COMISION", comision)
                AgregarParametro("@FACTURA", FACTURA)
                AgregarParametro("@DESCUENTO", DESCUENTO)
                AgregarParametro("@PAGO", PAGO)
                AgregarParametro("@PAGOBAN", pagoban)
                AgregarParametro("@PAGOCHE", pagoche)
                AgregarParametro("@PAGOEFE", pagoefe)
                AgregarParametro("@TCASH", tcash)
                AgregarParametro("@DEPOSITO", deposito)
                AgregarParametro("@RETENCION", retencion)
                AgregarParametro("@APAGAR", apagar)
                AgregarParametro("@ARECUPERAR", arecuperar)
                AgregarParametro("@NOPAG", nopag)
                AgregarParametro("@ANHO", anho)
                AgregarParametro("@MES", mes)
                AgregarParametro("@ACTIVO", ACTIVO)
                AgregarParametro("@NROREMISION", nroremision)
                cmd.ExecuteNonQuery()
            Next
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(ex.ToString)
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    MsgBox(ex2.ToString)
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Returns the payment type and amount of each purchase payment made between FECHA1 and FECHA2
    ''' by the agent whose trimmed NUMEROTOL equals codigoAge. Only purchases with at least one
    ''' product whose family has NUMFAMILIA '500' are included. A missing type comes back as '' and
    ''' a missing amount as 0.
    ''' </summary>
    Public Function DsFormaPago(ByVal codigoAge As String, ByVal FECHA1 As String, ByVal FECHA2 As String) As DataTable
        dtFormaPago.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = " SELECT ISNULL(TP.NUMTIPOPAGO,'') AS NUMTIPOPAGO, ISNULL(CP.IMPORTE, 0) AS IMPORTE " & _
              " FROM COMPRAS CO " & _
              " INNER JOIN COMPRASFORMAPAGO CP ON CP.CODCOMPRA = CO.CODCOMPRA " & _
              " INNER JOIN TIPOPAGO TP ON TP.CODTIPOPAGO = CP.CODTIPOPAGO " & _
              " WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE  " & _
              " INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO   " & _
              " INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA    " & _
              " WHERE FA.NUMFAMILIA = '500')   " & _
              " /*AND CO.CODSECUENCIA IS NULL*/ " & _
              " AND CO.FECHACOMPRA  >= @FECHA1 " & _
              " AND CO.FECHACOMPRA <= @FECHA2 " & _
              " AND RTRIM(CO.NUMEROTOL) = @NUMEROTOL "
        cmd.Parameters.Clear()
        AgregarParametro("@FECHA1", FECHA1)
        AgregarParametro("@FECHA2", FECHA2)
        AgregarParametro("@NUMEROTOL", codigoAge)

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtFormaPago)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtFormaPago
    End Function
    ''' <summary>
    ''' Adds a single detail line to an existing operation in its own transaction. It starts as
    ''' active with every status 0. FECHA1, FECHA2 and codEmpresa do not appear in its SQL.
    ''' </summary>
    Public Function InsertarUnoAdelanto(ByVal CODOPERACION As Long, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal FECHA1 As String, ByVal FECHA2 As String, ByVal fechaAdelanto As String, ByVal dtDetalle As DataTable, ByVal agecod As String, _
                                      ByVal cedula As String, ByVal interb As String, ByVal Zona As String, ByVal desZona As String, ByVal agente As String, ByVal Adelanto As String) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' The line number is one more than the number of rows in dtDetalle. For example, 5
            ' lines already shown give number 6. The caller must therefore pass the operation's
            ' complete current list of lines.
            Dim numero As Integer = dtDetalle.Rows.Count + 1
            ' This assigns the class field Estado, not a local variable; the INSERT below writes
            ' literal zeros.
            Estado = 0
            sql = ""
            sql = " INSERT INTO ADELANTOSDETALLE(CODOPERACION, " & _
                " AGECOD , " & _
                " CEDULA , " & _
                " INTERB , " & _
                " NROZONA , " & _
                " DESZONA , " & _
                " AGENTE , " & _
                " ADELANTO , " & _
                " ANHO , " & _
                " MES , " & _
                " ACTIVO , " & _
                " ESTADO , " & _
                " ESTADOMINI , " & _
                " ESTADOGIROS, " & _
                " FECHAADELANTO, " & _
                " CODUSUARIO, CODSECUENCIA, LINEANUMERO) " & _
                " VALUES(" & CODOPERACION & "," & _
                "@AGECOD, " & _
                "@CEDULA, " & _
                "@INTERB, " & _
                "@NROZONA, " & _
                "@DESZONA, " & _
                "@AGENTE, " & _
                "@ADELANTO, " & "@ANHO, " & _
                "@MES, " & "1, " & "0, 0, 0, " & _
                " @FECHAADELANTO , " & codUsuario & ", 0, " & numero & " )"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@AGECOD", agecod)
            AgregarParametro("@CEDULA", cedula)
            AgregarParametro("@INTERB", interb)
            AgregarParametro("@NROZONA", Zona)
            AgregarParametro("@DESZONA", desZona)
            AgregarParametro("@AGENTE", agente)
            AgregarParametro("@ADELANTO", Adelanto)
            AgregarParametro("@ANHO", anho)
            AgregarParametro("@MES", mes)
            AgregarParametro("@FECHAADELANTO", fechaAdelanto)
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(ex.ToString)
            Catch ex2 As Exception
                If (myTrans.Connection IsNot Nothing) Then
                    MsgBox(ex2.ToString)
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the customer's open balance plus the new advance stays within the credit
    ''' limit, or when the limit is not above 0. Any exception, including a failed lookup or
    ''' conversion, returns False.
    ''' </summary>
    Public Function VerificarSaldoCliente(ByVal codproveedor As String, ByVal adelanto As String, ByVal codEmpresa As Long) As Boolean
        dtSaldoCliente.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        ' Adds up the remaining balance of every receivable of the customer. Installments in
        ' currency 1 are taken as they are; the others are multiplied by COTIZACION1. ISNULL makes
        ' a customer with no receivables give 0.
        sql = " SELECT ISNULL(SUM(CASE V.CODMONEDA  WHEN 1 THEN FC.SALDOCUOTA  ELSE FC.SALDOCUOTA * V.COTIZACION1 END), 0) AS SALDOFACTURA " & _
              " FROM FACTURACOBRAR FC, VENTAS V, CLIENTES C WHERE FC.CODVENTA = V.CODVENTA AND C.CODCLIENTE = V.CODCLIENTE " & _
              " AND C.CODEMPRESA =   " & codEmpresa & " AND C.CODPROVEEDOR =  @CODPROVEEDOR"
        cmd.Parameters.Clear()
        AgregarParametro("@CODPROVEEDOR", codproveedor)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtSaldoCliente)
            Dim i As Integer
            Dim total As Double = 0
            ' A SUM without GROUP BY returns exactly one row, so this assignment runs once and
            ' needs no accumulation.
            For i = 0 To dtSaldoCliente.Rows.Count - 1
                total = dtSaldoCliente.Rows(i)("SALDOFACTURA")
            Next
            ' The customer code is found from the supplier code, and the credit limit is then read
            ' for that customer through the funcion helpers.
            Dim codCliente As String = funcion.Descripcion_Tabla("CODCLIENTE", "CLIENTES", "CODPROVEEDOR", codproveedor, codEmpresa)
            Dim importeLimiteCredito As Double = Convert.ToDouble(funcion.TraeImporte("LIMCREDITO", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa))
            ' adelanto is a String and is converted to a number implicitly when added. For
            ' example, a balance of 800 plus "300" gives 1100. Against a limit of 1000 that
            ' returns False; against a limit of 0 it returns True.
            total = total + adelanto
            If importeLimiteCredito > 0 Then
                If total > importeLimiteCredito Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Every value is sent as a string, and SQL Server converts it to the column's type. Nothing is
    ''' replaced with "", because AddWithValue given Nothing leaves the parameter without a value,
    ''' and the command then fails asking for it.
    ''' </summary>
    Private Sub AgregarParametro(ByVal nombre As String, ByVal valor As String)
        If valor Is Nothing Then valor = ""
        cmd.Parameters.AddWithValue(nombre, valor)
    End Sub
End Class
