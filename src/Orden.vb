' Stores COMIBAN sheets, each a header row in COMIBAN plus lines in COMIBANDETALLE that share one
' CODOPERACION. It reads them back with purchase, collection and withholding totals from other
' tables, and loads Excel sheets into DataTables through the ACE OLE DB provider. The write
' methods open the shared connection through ser, run every statement on the shared cmd inside one
' named transaction, then commit and return True or roll back and return False, closing the
' connection in Finally. Most read methods clear a member DataTable, fill it through a
' SqlDataAdapter over cmd and return that same instance, showing errors in a message box instead
' of throwing. Grid amounts sent by the modify and copy methods are rewritten from '.' thousands
' and ',' decimal text into '.' decimal text before binding.
Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Imports System.IO
Imports System.Data.OleDb
''' <summary>
''' All methods share one SqlConnection, one SqlCommand, one transaction field and the loop index x,
''' so an instance must run one call at a time; a second call started while another is in progress
''' would reuse the same command, parameters and transaction.
''' </summary>
Public Class Orden
    ''' <summary>
    ''' Used only for funcion.Maximo, whose result plus one becomes the CODOPERACION of a new header
    ''' in Insertar and InsertarSubPlanilla.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Opens and closes sqlc for every database method through Abrir and Cerrar; each of those
    ''' methods calls Abrir before its Try, so an exception raised there reaches the caller instead
    ''' of becoming a False result or a message box.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' The read methods return these member tables themselves, not copies: each call first clears
    ''' the rows of its table and refills it, so a table a caller kept from an earlier call changes
    ''' under it, and columns added by an earlier fill remain on the table.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    ''' <summary>
    ''' dtCarga is returned by DsRecorrerFilas, DsRecorrerFilas_viejo and DsValidarparaEliminar
    ''' alike, so calling any one of them clears what another returned.
    ''' </summary>
    Dim dtCarga As New DataTable("CARGA")
    Dim dtaux As New DataTable("DESCRIPCION")
    Dim dtverifica As New DataTable("VERIFICA")
    ''' <summary>
    ''' dt is filled by DsRecorrerDetalle, but InsertarSubPlanilla and InsertarSubDetalle reassign
    ''' it to the DataTable the caller passes in; from then on DsRecorrerDetalle clears and fills
    ''' that caller's table.
    ''' </summary>
    Dim dt As New DataTable
    Dim dtFormaPago As New DataTable("FORMAPAGO")
    Dim dtCierre As DataTable
    Dim dtConsulta As New DataTable("CONSULTA")
    ''' <summary>
    ''' Used only in InsertarSubDetalle to read the single COUNT row; it has to be closed before the
    ''' next command runs on sqlc, because an open reader keeps the connection busy for other
    ''' commands.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' One command object serves every statement; methods set Connection, Transaction and
    ''' CommandText on it and clear Parameters before binding, and whatever they leave on it, such
    ''' as the last transaction, leftover parameters or a CommandTimeout, stays for the next call.
    ''' </summary>
    Dim cmd As New SqlCommand
    Dim sqlc As New SqlConnection
    Dim sql As String
    ''' <summary>
    ''' Set by each write method's BeginTransaction and used for its Commit and Rollback; the read
    ''' methods do not change it, and cmd.Transaction keeps pointing to the last one after it has
    ''' finished.
    ''' </summary>
    Dim myTrans As SqlTransaction
    Private NomCliente As String
    Private NroCuenta As String
    Private Estado As String
    Private FechaReclamo As String
    Private Telefono As String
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
    Private i As Integer
    ''' <summary>
    ''' x is a field rather than a local, and every row loop uses it as the loop variable, so after
    ''' a call it holds the loop's exit value, one past the last row index, or the index of the row
    ''' that failed.
    ''' </summary>
    Private x As Integer

    ''' <summary>
    ''' Creates a new sheet: one COMIBAN header with a fresh CODOPERACION, then one COMIBANDETALLE
    ''' line per row of dtDetalle, all in one transaction, so the header and every line are stored
    ''' together or not at all. The header takes the passed mes, anho and date range; each line
    ''' takes its own row's values. Lines are stored with estado 0, codsecuencia 0 and the DB,
    ''' MNPDA, CHEMI, CHPDA and DBSU flags at 0. Returns True on commit and False after a rollback.
    ''' </summary>
    Public Function Insertar(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable, ByVal FECHA1 As String, ByVal FECHA2 As String) As Boolean
        ' The key is computed before the connection and transaction open: if funcion.Maximo
        ' returns 41, the header and every line get CODOPERACION 42.
        Dim codigo_orden As Long = funcion.Maximo("CODOPERACION", "COMIBAN") + 1
        ' Abrir and BeginTransaction run outside the Try, so a failure to open or to start the
        ' transaction reaches the caller as an exception rather than as a False result.
        ser.Abrir(sqlc)
        ' The transaction name is reused in the Rollback call below; SqlTransaction.Rollback given
        ' the same name as BeginTransaction rolls back the whole transaction, not a savepoint.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            'Cargar Encabezado
            sql = ""
            ' FECGRA comes from the server's GETDATE(). codigo_orden, codUsuario and codEmpresa
            ' are numbers written into the SQL text, while MES, ANHO and the two dates travel as
            ' string parameters that the server converts as the columns need.
            sql = "INSERT INTO COMIBAN(CODOPERACION,MES,ANHO, FECGRA, CODUSUARIO, CODEMPRESA, FECHACOMPROBANTESDESDE, FECHACOMPROBANTESHASTA) " &
                  " VALUES ( " & codigo_orden & ",@MES, @ANHO, GETDATE(), " & codUsuario & ", " & codEmpresa & ", @FECHA1, @FECHA2)"
            cmd.Parameters.Clear()
            AgregarParametro("@MES", mes)
            AgregarParametro("@ANHO", anho)
            AgregarParametro("@FECHA1", FECHA1)
            AgregarParametro("@FECHA2", FECHA2)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'Cargar Detalle
            For x = 0 To dtDetalle.Rows.Count - 1
                Dim supcod As String
                Dim supervisor As String
                Dim agecod As String
                Dim cedula As String
                Dim interb As String
                Dim telefono As String
                Dim agente As String
                Dim nombre As String
                Dim nombres As String
                Dim nombreb As String

                Dim facant As String
                Dim descant As String
                Dim saldoant As String
                Dim comision As String
                Dim factura As String
                Dim descuento As String
                Dim pago As String
                Dim pagoban As String
                Dim pagobansu As String
                Dim pagoche As String
                Dim pagoefe As String
                Dim tcash As String
                Dim deposito As String
                Dim retencion As String
                Dim apagar As String
                Dim arecuperar As String
                Dim nopag As String
                Dim activo As String
                Dim remision As String
                Dim multa As String


                ' Each assignment converts the cell to String; a DBNull cell throws
                ' InvalidCastException and a missing column throws ArgumentException, and either
                ' ends the loop and rolls back the header together with every line written so far.
                ' Amounts are taken exactly as the grid holds them, without the '.'/',' rewriting
                ' that the modify methods apply.
                supcod = dtDetalle.Rows(x).Item("supcod")
                supervisor = dtDetalle.Rows(x).Item("supervisor")
                agecod = dtDetalle.Rows(x).Item("agecod")
                cedula = dtDetalle.Rows(x).Item("cedula")
                interb = dtDetalle.Rows(x).Item("interb")
                telefono = dtDetalle.Rows(x).Item("telefono")
                agente = dtDetalle.Rows(x).Item("agente")
                nombre = dtDetalle.Rows(x).Item("nombre")
                nombres = dtDetalle.Rows(x).Item("nombres")
                nombreb = dtDetalle.Rows(x).Item("nombreb")
                facant = dtDetalle.Rows(x).Item("facant")
                descant = dtDetalle.Rows(x).Item("descant")
                saldoant = dtDetalle.Rows(x).Item("saldoant")
                comision = dtDetalle.Rows(x).Item("comision")
                factura = dtDetalle.Rows(x).Item("factura")
                descuento = dtDetalle.Rows(x).Item("descuento")
                pago = dtDetalle.Rows(x).Item("pago")
                pagoban = dtDetalle.Rows(x).Item("pagoban")
                pagobansu = dtDetalle.Rows(x).Item("pagobansu")
                pagoche = dtDetalle.Rows(x).Item("pagoche")
                pagoefe = dtDetalle.Rows(x).Item("pagoefe")
                tcash = dtDetalle.Rows(x).Item("tcash")
                deposito = dtDetalle.Rows(x).Item("deposito")
                retencion = dtDetalle.Rows(x).Item("retencion")
                apagar = dtDetalle.Rows(x).Item("apagar")
                arecuperar = dtDetalle.Rows(x).Item("arecuperar")
                nopag = dtDetalle.Rows(x).Item("nopag")
                ' mes and anho are ByVal, so overwriting them with each row's values leaves the
                ' caller's variables alone; the header insert has already used the values passed
                ' in, and each line stores its own row's period.
                anho = dtDetalle.Rows(x).Item("anho")
                mes = dtDetalle.Rows(x).Item("mes")
                activo = dtDetalle.Rows(x).Item("activo")
                remision = dtDetalle.Rows(x).Item("nroremision")
                multa = dtDetalle.Rows(x).Item("multa")


                Dim estado As Integer
                Dim DB As Integer
                Dim MNPDA As Integer
                Dim chemi As Integer
                Dim chpda As Integer
                Dim dbsu As Integer

                ' Every new line starts with estado 0 and all five flags at 0; these are literal
                ' numbers written into the SQL text, not parameters.
                estado = 0
                DB = 0
                MNPDA = 0
                chemi = 0
                chpda = 0
                dbsu = 0

                sql = ""
                ' One INSERT per row, rebuilt from the same text on each pass; CODOPERACION, the
                ' flags, estado, codUsuario and codsecuencia 0 are concatenated, and every other
                ' column is a parameter bound below.
                sql = "" & _
                        " INSERT INTO COMIBANDETALLE(CODOPERACION, supcod , supervisor, agecod , cedula , interb , " & _
                        "telefono , agente , nombre , nombres, nombreb , facant , descant , saldoant , comision , factura , descuento , " & _
                        "pago , pagoban , /**/ pagobansu , /**/ pagoche , pagoefe , tcash , deposito , retencion , apagar , arecuperar , " & _
                        "nopag , anho , mes , activo , nroremision , multa, " & _
                        " DB, MNPDA, CHEMI, CHPDA, DBSU, " & _
                        " LINEANUMERO, estado, codusuario, codsecuencia)      " & _
                         "VALUES(" & _
                        "" & codigo_orden & "," & "@supcod, " & "@supervisor, " & "@agecod, " & "@cedula, " & "@interb, " & "@telefono, " & "@agente, " & "@nombre, " & "@nombres, " & "@nombreb, " & _
                        "@facant, @descant, @saldoant, @comision, @factura, @descuento, " & _
                        "@pago, @pagoban, /**/ @pagobansu, /**/ @pagoche, @pagoefe, @tcash, @deposito, @retencion, @apagar, @arecuperar, @nopag, " & _
                        "@anho, " & "@mes, " & "@activo, " & "@nroremision, " & "@multa, " & _
                        "" & DB & ", " & MNPDA & ", " & chemi & ", " & chpda & ",  " & dbsu & ", " & _
                        "@LIN, " & estado & ", " & codUsuario & ", 0)"
                ' Clearing first is what lets the same parameter names be added again for each
                ' row; without it the second row would declare @supcod twice and the server would
                ' reject the statement.
                cmd.Parameters.Clear()
                AgregarParametro("@supcod", supcod)
                AgregarParametro("@supervisor", supervisor)
                AgregarParametro("@agecod", agecod)
                AgregarParametro("@cedula", cedula)
                AgregarParametro("@interb", interb)
                AgregarParametro("@telefono", telefono)
                AgregarParametro("@agente", agente)
                AgregarParametro("@nombre", nombre)
                AgregarParametro("@nombres", nombres)
                AgregarParametro("@nombreb", nombreb)
                AgregarParametro("@anho", anho)
                AgregarParametro("@mes", mes)
                AgregarParametro("@nroremision", remision)
                AgregarParametro("@facant", facant)
                AgregarParametro("@descant", descant)
                AgregarParametro("@saldoant", saldoant)
                AgregarParametro("@comision", comision)
                AgregarParametro("@factura", factura)
                AgregarParametro("@descuento", descuento)
                AgregarParametro("@pago", pago)
                AgregarParametro("@pagoban", pagoban)
                AgregarParametro("@pagobansu", pagobansu)
                AgregarParametro("@pagoche", pagoche)
                AgregarParametro("@pagoefe", pagoefe)
                AgregarParametro("@tcash", tcash)
                AgregarParametro("@deposito", deposito)
                AgregarParametro("@retencion", retencion)
                AgregarParametro("@apagar", apagar)
                AgregarParametro("@arecuperar", arecuperar)
                AgregarParametro("@nopag", nopag)
                AgregarParametro("@activo", activo)
                AgregarParametro("@multa", multa)
                ' LINEANUMERO is copied from the row's LIN cell as it is, so the grid decides the
                ' numbering; duplicates or gaps in LIN are stored unchanged.
                AgregarParametro("@LIN", dtDetalle.Rows(x).Item("LIN"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            ' The commit happens only after the last row; with an empty dtDetalle the loop does
            ' nothing, and a header without lines is committed and True returned.
            myTrans.Commit()
            Insertar = True
        Catch exc As Exception
            Try
                ' The original error is shown only when this rollback succeeds; if the rollback
                ' itself throws, ex2 is shown instead, and only under the test below. Every path
                ' through this Catch returns False.
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(exc.ToString())
            Catch ex2 As Exception
                ' SqlTransaction.Connection is Nothing once the transaction is no longer valid, so
                ' ex2 is shown only while the transaction still counts as open.
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString())
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Finally runs on every path, including the early Return False, so the parameters are
            ' cleared and the connection closed whatever happened.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the sheet's lines, then writes every grid row as a new COMIBANDETALLE line under
    ''' codOperacion, with amounts converted from the '.'/',' text form. Each line keeps its row's LIN
    ''' and codsecuencia, and estado follows CONCILIAR.
    ''' </summary>
    Public Function Modificar(ByVal codOperacion As String, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable) As Boolean
        ' LIN starts at 0 and is set from the current row's LIN before that row's insert, so the
        ' error messages can name the line being written.
        Dim LIN As Long
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' The sheet's lines are removed first, so that after the loop they are the grid's rows.
            sql = "DELETE FROM COMIBANDETALLE WHERE CODOPERACION = @CODOPERACION"
            cmd.Parameters.Clear()
            AgregarParametro("@CODOPERACION", codOperacion)
            cmd.CommandText = sql
            ' The DELETE and the inserts share one transaction, so if any row fails, the rollback
            ' brings the deleted lines back; with an empty dtDetalle the commit leaves the sheet
            ' with no lines.
            cmd.ExecuteNonQuery()
            'CargarDetalle
            For x = 0 To dtDetalle.Rows.Count - 1

                If dtDetalle.Rows(x).Item("LIN") = 1075 Then
                    LIN = dtDetalle.Rows(x).Item("LIN")
                End If

                Dim agecod As String
                Dim multa As String
                Dim activo As String
                Dim remision As String


                Dim supcod As String
                Dim supervisor As String
                Dim agente As String
                Dim nombre As String
                Dim nombres As String
                Dim nombreb As String
                Dim cedula As String
                Dim interb As String
                Dim telefono As String
                Dim facant As String
                Dim descant As String
                Dim saldoant As String
                Dim comision As String
                Dim factura As String
                Dim descuento As String
                Dim retencion As String
                Dim apagar As String
                Dim arecuperar As String
                Dim nopag As String

                Dim pago As String
                Dim pagoban As String
                Dim pagobansu As String
                Dim pagoche As String
                Dim pagoefe As String
                Dim tcash As String
                Dim deposito As String

                Dim codsecuencia As String


                ' Text columns are stored as read; a DBNull cell throws InvalidCastException on
                ' the String assignment and rolls back the whole call, deleted lines included.
                supcod = dtDetalle.Rows(x).Item("supcod")
                supervisor = dtDetalle.Rows(x).Item("supervisor")
                agecod = dtDetalle.Rows(x).Item("agecod")
                cedula = dtDetalle.Rows(x).Item("cedula")
                interb = dtDetalle.Rows(x).Item("interb")
                telefono = dtDetalle.Rows(x).Item("telefono")
                agente = dtDetalle.Rows(x).Item("agente")
                nombre = dtDetalle.Rows(x).Item("nombre")
                nombres = dtDetalle.Rows(x).Item("nombres")
                nombreb = dtDetalle.Rows(x).Item("nombreb")

                ' codsecuencia is carried over from the grid, so base lines (0) and split lines
                ' keep their sequence through the delete and re-insert; the UPDATEs in
                ' ModificarSoloMarcados and ModificarSoloLinea match only lines whose codsecuencia
                ' is 0.
                codsecuencia = dtDetalle.Rows(x).Item("codsecuencia")

                facant = dtDetalle.Rows(x).Item("facant")
                ' Amounts arrive in display form, with '.' thousands and ',' decimals: "1.234,56"
                ' loses its dots to give "1234,56" and then becomes "1234.56". The order matters,
                ' because swapping the two steps would remove the new decimal point as well; text
                ' already in "1234.56" form would lose its point and become "123456".
                facant = facant.Replace(".", "")
                facant = facant.Replace(",", ".")

                descant = dtDetalle.Rows(x).Item("descant")
                descant = descant.Replace(".", "")
                descant = descant.Replace(",", ".")

                saldoant = dtDetalle.Rows(x).Item("saldoant")
                saldoant = saldoant.Replace(".", "")
                saldoant = saldoant.Replace(",", ".")


                comision = dtDetalle.Rows(x).Item("comision")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")

                factura = dtDetalle.Rows(x).Item("factura")
                factura = factura.Replace(".", "")
                factura = factura.Replace(",", ".")

                descuento = dtDetalle.Rows(x).Item("descuento")
                descuento = descuento.Replace(".", "")
                descuento = descuento.Replace(",", ".")

                pago = dtDetalle.Rows(x).Item("pago")
                pago = pago.Replace(".", "")
                pago = pago.Replace(",", ".")

                pagoban = dtDetalle.Rows(x).Item("pagoban")
                pagoban = pagoban.Replace(".", "")
                pagoban = pagoban.Replace(",", ".")

                pagobansu = dtDetalle.Rows(x).Item("pagobansu")
                pagobansu = pagobansu.Replace(".", "")
                pagobansu = pagobansu.Replace(",", ".")

                pagoche = dtDetalle.Rows(x).Item("pagoche")
                pagoche = pagoche.Replace(".", "")
                pagoche = pagoche.Replace(",", ".")

                pagoefe = dtDetalle.Rows(x).Item("pagoefe")
                pagoefe = pagoefe.Replace(".", "")
                pagoefe = pagoefe.Replace(",", ".")

                tcash = dtDetalle.Rows(x).Item("tcash")
                tcash = tcash.Replace(".", "")
                tcash = tcash.Replace(",", ".")


                deposito = dtDetalle.Rows(x).Item("deposito")
                deposito = deposito.Replace(".", "")
                deposito = deposito.Replace(",", ".")

                retencion = dtDetalle.Rows(x).Item("retencion")
                retencion = retencion.Replace(".", "")
                retencion = retencion.Replace(",", ".")

                apagar = dtDetalle.Rows(x).Item("apagar")
                apagar = apagar.Replace(".", "")
                apagar = apagar.Replace(",", ".")

                arecuperar = dtDetalle.Rows(x).Item("arecuperar")
                arecuperar = arecuperar.Replace(".", "")
                arecuperar = arecuperar.Replace(",", ".")

                nopag = dtDetalle.Rows(x).Item("nopag")
                nopag = nopag.Replace(".", "")
                nopag = nopag.Replace(",", ".")

                anho = dtDetalle.Rows(x).Item("anho")
                mes = dtDetalle.Rows(x).Item("mes")
                activo = dtDetalle.Rows(x).Item("activo")
                remision = dtDetalle.Rows(x).Item("nroremision")

                multa = dtDetalle.Rows(x).Item("multa")
                multa = multa.Replace(".", "")
                multa = multa.Replace(",", ".")

                ' A checked CONCILIAR stores estado 1 and an unchecked one stores 0; a DBNull cell
                ' cannot be compared with True and throws, which rolls back the call.
                Dim estado As Integer
                If dtDetalle.Rows(x).Item("CONCILIAR") = True Then
                    estado = 1
                Else
                    estado = 0
                End If


                sql = ""
                ' Unlike Insertar, the column list leaves out DB, MNPDA, CHEMI, CHPDA, DBSU and
                ' state columns such as ESTADOGIROS, so the values these had on the deleted lines
                ' are not carried into the re-inserted ones. CODOPERACION is bound here as the
                ' String codOperacion.
                sql = "" & _
                        " INSERT INTO COMIBANDETALLE(CODOPERACION, supcod , supervisor, agecod , cedula , interb , " & _
                        "telefono , agente , nombre , nombres, nombreb , facant , descant , saldoant , comision , factura , descuento , " & _
                        "pago , pagoban , /**/ pagobansu , /**/ pagoche , pagoefe , tcash , deposito , retencion , apagar , arecuperar , " & _
                        "nopag , anho , mes , activo , nroremision , multa , " & _
                        " LINEANUMERO, estado, codusuario, codsecuencia)      " & _
                        "VALUES(" & _
                        "@CODOPERACION," & "@supcod, " & "@supervisor, " & "@agecod, " & "@cedula, " & "@interb, " & "@telefono, " & "@agente, " & "@nombre, " & "@nombres, " & "@nombreb, " & _
                        "@facant, @descant, @saldoant, @comision, @factura, @descuento, " & _
                        "@pago, @pagoban, /**/ @pagobansu, /**/ @pagoche, @pagoefe, @tcash, @deposito, @retencion, @apagar, @arecuperar, @nopag, " & _
                        "@anho, " & "@mes, " & "@activo, " & "@nroremision, " & "@multa, " & _
                        "@LIN," & "" & estado & " ," & "" & codUsuario & ", " & "@codsecuencia)"
                cmd.Parameters.Clear()
                AgregarParametro("@CODOPERACION", codOperacion)
                AgregarParametro("@supcod", supcod)
                AgregarParametro("@supervisor", supervisor)
                AgregarParametro("@agecod", agecod)
                AgregarParametro("@cedula", cedula)
                AgregarParametro("@interb", interb)
                AgregarParametro("@telefono", telefono)
                AgregarParametro("@agente", agente)
                AgregarParametro("@nombre", nombre)
                AgregarParametro("@nombres", nombres)
                AgregarParametro("@nombreb", nombreb)
                AgregarParametro("@anho", anho)
                AgregarParametro("@mes", mes)
                AgregarParametro("@nroremision", remision)
                AgregarParametro("@facant", facant)
                AgregarParametro("@descant", descant)
                AgregarParametro("@saldoant", saldoant)
                AgregarParametro("@comision", comision)
                AgregarParametro("@factura", factura)
                AgregarParametro("@descuento", descuento)
                AgregarParametro("@pago", pago)
                AgregarParametro("@pagoban", pagoban)
                AgregarParametro("@pagobansu", pagobansu)
                AgregarParametro("@pagoche", pagoche)
                AgregarParametro("@pagoefe", pagoefe)
                AgregarParametro("@tcash", tcash)
                AgregarParametro("@deposito", deposito)
                AgregarParametro("@retencion", retencion)
                AgregarParametro("@apagar", apagar)
                AgregarParametro("@arecuperar", arecuperar)
                AgregarParametro("@nopag", nopag)
                AgregarParametro("@activo", activo)
                AgregarParametro("@multa", multa)
                AgregarParametro("@LIN", dtDetalle.Rows(x).Item("LIN"))
                AgregarParametro("@codsecuencia", codsecuencia)

                ' Set after binding and just before execution, so when ExecuteNonQuery throws, LIN
                ' names the row that failed.
                LIN = dtDetalle.Rows(x).Item("LIN")
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            myTrans.Commit()
            Modificar = True
        Catch exc As Exception
            ' The failing LIN is shown alone and then with the full error before the rollback is
            ' attempted, and once more after a rollback that succeeds, so a failure usually
            ' produces three message boxes.
            MsgBox(LIN.ToString)

            MsgBox(exc.ToString() & LIN.ToString)

            Try
                myTrans.Rollback("ModificarImportarDatos")
                MsgBox(exc.ToString() & LIN.ToString)
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString() & LIN.ToString)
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
    ''' Updates in place only the grid rows whose ModificoUsuario cell is "SI", leaving every other
    ''' line of the sheet untouched, all in one transaction. Each such row overwrites the amounts,
    ''' cedula, interb, the payment columns, codusuario, and the DB, MNPDA, CHEMI, CHPDA, DBSU and
    ''' three ESTADO flags of the matching base line.
    ''' </summary>
    Public Function ModificarSoloMarcados(ByVal codOperacion As String, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable) As Boolean
        Dim LIN As Long
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            'CargarDetalle
            For x = 0 To dtDetalle.Rows.Count - 1

                Dim agecod As String
                Dim multa As String
                Dim activo As String
                Dim remision As String


                Dim cedula As String
                Dim interb As String
                Dim facant As String
                Dim descant As String
                Dim saldoant As String
                Dim comision As String
                Dim factura As String
                Dim descuento As String
                Dim retencion As String
                Dim apagar As String
                Dim arecuperar As String
                Dim nopag As String

                Dim pago As String
                Dim pagoban As String
                Dim pagobansu As String
                Dim pagoche As String
                Dim pagoefe As String
                Dim tcash As String
                Dim deposito As String

                Dim estado As Integer
                Dim chemi As Integer
                Dim chpda As Integer
                Dim dbsu As Integer
                Dim giros As Integer
                Dim minicarga As Integer
                Dim contrarecibos As Integer

                Dim DB As Integer
                Dim MNPDA As Integer

                ' Rows that are not marked skip the whole block, so the transaction can commit
                ' with no statements at all and still return True.
                If dtDetalle.Rows(x).Item("ModificoUsuario") = "SI" Then
                    agecod = dtDetalle.Rows(x).Item("agecod")
                    cedula = dtDetalle.Rows(x).Item("cedula")
                    interb = dtDetalle.Rows(x).Item("interb")

                    facant = dtDetalle.Rows(x).Item("facant")
                    facant = facant.Replace(".", "")
                    facant = facant.Replace(",", ".")

                    descant = dtDetalle.Rows(x).Item("descant")
                    descant = descant.Replace(".", "")
                    descant = descant.Replace(",", ".")

                    saldoant = dtDetalle.Rows(x).Item("saldoant")
                    saldoant = saldoant.Replace(".", "")
                    saldoant = saldoant.Replace(",", ".")

                    comision = dtDetalle.Rows(x).Item("comision")
                    comision = comision.Replace(".", "")
                    comision = comision.Replace(",", ".")

                    factura = dtDetalle.Rows(x).Item("factura")
                    factura = factura.Replace(".", "")
                    factura = factura.Replace(",", ".")

                    descuento = dtDetalle.Rows(x).Item("descuento")
                    descuento = descuento.Replace(".", "")
                    descuento = descuento.Replace(",", ".")

                    pago = dtDetalle.Rows(x).Item("pago")
                    pago = pago.Replace(".", "")
                    pago = pago.Replace(",", ".")

                    pagoban = dtDetalle.Rows(x).Item("pagoban")
                    pagoban = pagoban.Replace(".", "")
                    pagoban = pagoban.Replace(",", ".")

                    pagobansu = dtDetalle.Rows(x).Item("pagobansu")
                    pagobansu = pagobansu.Replace(".", "")
                    pagobansu = pagobansu.Replace(",", ".")

                    pagoche = dtDetalle.Rows(x).Item("pagoche")
                    pagoche = pagoche.Replace(".", "")
                    pagoche = pagoche.Replace(",", ".")

                    pagoefe = dtDetalle.Rows(x).Item("pagoefe")
                    pagoefe = pagoefe.Replace(".", "")
                    pagoefe = pagoefe.Replace(",", ".")

                    tcash = dtDetalle.Rows(x).Item("tcash")
                    tcash = tcash.Replace(".", "")
                    tcash = tcash.Replace(",", ".")


                    deposito = dtDetalle.Rows(x).Item("deposito")
                    deposito = deposito.Replace(".", "")
                    deposito = deposito.Replace(",", ".")

                    retencion = dtDetalle.Rows(x).Item("retencion")
                    retencion = retencion.Replace(".", "")
                    retencion = retencion.Replace(",", ".")

                    apagar = dtDetalle.Rows(x).Item("apagar")
                    apagar = apagar.Replace(".", "")
                    apagar = apagar.Replace(",", ".")

                    arecuperar = dtDetalle.Rows(x).Item("arecuperar")
                    arecuperar = arecuperar.Replace(".", "")
                    arecuperar = arecuperar.Replace(",", ".")

                    nopag = dtDetalle.Rows(x).Item("nopag")
                    nopag = nopag.Replace(".", "")
                    nopag = nopag.Replace(",", ".")

                    anho = dtDetalle.Rows(x).Item("anho")
                    mes = dtDetalle.Rows(x).Item("mes")
                    activo = dtDetalle.Rows(x).Item("activo")
                    remision = dtDetalle.Rows(x).Item("nroremision")

                    multa = dtDetalle.Rows(x).Item("multa")
                    multa = multa.Replace(".", "")
                    multa = multa.Replace(",", ".")


                    ' A conciliated line is stored with estado 1 and apagar forced to 0, whatever
                    ' amount the grid shows; an unconciliated line keeps the grid's apagar.
                    If dtDetalle.Rows(x).Item("CONCILIAR") = True Then
                        estado = 1
                        ' Assigning the Integer 0 to the String apagar makes it "0", and that is
                        ' what @apagar then carries.
                        apagar = 0
                    Else
                        estado = 0
                    End If


                    ' Each check-box column becomes 1 or 0 and is concatenated into the SQL text;
                    ' as with CONCILIAR, a DBNull cell throws and rolls back every update already
                    ' made in this call.
                    If dtDetalle.Rows(x).Item("DB") = True Then
                        DB = 1
                    Else
                        DB = 0
                    End If

                    If dtDetalle.Rows(x).Item("MNPDA") = True Then
                        MNPDA = 1
                    Else
                        MNPDA = 0
                    End If

                    If dtDetalle.Rows(x).Item("CHEMI") = True Then
                        chemi = 1
                    Else
                        chemi = 0
                    End If

                    If dtDetalle.Rows(x).Item("CHPDA") = True Then
                        chpda = 1
                    Else
                        chpda = 0
                    End If


                    If dtDetalle.Rows(x).Item("DBSU") = True Then
                        dbsu = 1
                    Else
                        dbsu = 0
                    End If

                    ' giros, minicarga and contrarecibos are read under these names and written to
                    ' ESTADOGIROS, ESTADOMINI and ESTADOCONTRARECIBOS; DsRecorrerFilas returns
                    ' those columns as ESTADOGIRO, ESTADOMINI and ESTADOCONTRARECIBOS, so the grid
                    ' must also carry columns with the names read here, or the row throws
                    ' ArgumentException.
                    If dtDetalle.Rows(x).Item("giros") = True Then
                        giros = 1
                    Else
                        giros = 0
                    End If

                    If dtDetalle.Rows(x).Item("minicarga") = True Then
                        minicarga = 1
                    Else
                        minicarga = 0
                    End If

                    If dtDetalle.Rows(x).Item("contrarecibos") = True Then
                        contrarecibos = 1
                    Else
                        contrarecibos = 0
                    End If

                    sql = ""
                    ' The WHERE matches the operation, CODSECUENCIA 0 and the agent code, so only
                    ' the agent's base lines are reached: split lines with a sequence above 0 are
                    ' never changed here, two base lines with one agecod both receive the same
                    ' values, and a row whose agent has no base line updates nothing without
                    ' raising an error.
                    sql = " UPDATE COMIBANDETALLE SET " & _
                    " facant = @facant, " & _
                    " descant = @descant, " & _
                    " saldoant = @saldoant, " & _
                    " comision = @comision, " & _
                    " factura = @factura, " & _
                    " descuento = @descuento, " & _
                    " retencion = @retencion, " & _
                    " apagar = @apagar, " & _
                    " arecuperar = @arecuperar, " & _
                    " nopag = @nopag, " & _
                    " multa = @multa, " & _
                    " estado = " & estado & ", " & _
                    " codusuario = " & codUsuario & ", " & _
                    " cedula = @cedula, " & _
                    " interb = @interb, " & _
                    " PAGOBAN = @pagoban , /**/ " & _
                    " PAGOBANSU = @pagobansu , /**/ " & _
                    " PAGOEFE = @pagoefe , " & _
                    " PAGOCHE = @pagoche , " & _
                    " TCASH = @tcash , " & _
                    " DB = " & DB & ", " & _
                    " MNPDA = " & MNPDA & ", " & _
                    " CHEMI = " & chemi & ", " & _
                    " CHPDA = " & chpda & ", /**/ " & _
                    " DBSU = " & dbsu & ", /**/ " & _
                    " ESTADOGIROS = " & giros & ", " & _
                    " ESTADOMINI = " & minicarga & ", " & _
                    " ESTADOCONTRARECIBOS = " & contrarecibos & " " & _
                    " WHERE CODOPERACION = @CODOPERACION  " & _
                    " AND CODSECUENCIA = 0 and AGECOD = @agecod  "
                    ' @cedula and @interb feed the SET while @agecod feeds only the WHERE, so
                    ' cedula and interb can be changed here, but a different agecod in the grid
                    ' makes the row target another agent's base line.
                    cmd.Parameters.Clear()
                    AgregarParametro("@cedula", cedula)
                    AgregarParametro("@interb", interb)
                    AgregarParametro("@CODOPERACION", codOperacion)
                    AgregarParametro("@agecod", agecod)
                    AgregarParametro("@facant", facant)
                    AgregarParametro("@descant", descant)
                    AgregarParametro("@saldoant", saldoant)
                    AgregarParametro("@comision", comision)
                    AgregarParametro("@factura", factura)
                    AgregarParametro("@descuento", descuento)
                    AgregarParametro("@retencion", retencion)
                    AgregarParametro("@apagar", apagar)
                    AgregarParametro("@arecuperar", arecuperar)
                    AgregarParametro("@nopag", nopag)
                    AgregarParametro("@multa", multa)
                    AgregarParametro("@pagoban", pagoban)
                    AgregarParametro("@pagobansu", pagobansu)
                    AgregarParametro("@pagoefe", pagoefe)
                    AgregarParametro("@pagoche", pagoche)
                    AgregarParametro("@tcash", tcash)

                    ' LIN serves only the error messages: the line number of the row
                    ' being updated.
                    LIN = dtDetalle.Rows(x).Item("LIN")

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                End If
            Next
            ' The commit comes after the loop, so the marked rows are updated together or, on any
            ' failure, none of them.
            myTrans.Commit()
            Return True
        Catch exc As Exception
            MsgBox(LIN.ToString)

            MsgBox(exc.ToString() & LIN.ToString)

            Try
                myTrans.Rollback("ModificarImportarDatos")
                MsgBox(exc.ToString() & LIN.ToString)
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString() & LIN.ToString)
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
    ''' Follows the same update path as ModificarSoloMarcados but applies it to every grid row, with
    ''' a narrower SET: amounts, multa, estado, codusuario, cedula and interb, without the payment
    ''' columns or the check-box flags. Rows are matched by operation, CODSECUENCIA 0 and agecod, so
    ''' split lines are untouched, and several base lines of one agent all take the values of
    ''' whichever grid row for that agent comes last.
    ''' </summary>
    Public Function ModificarSoloLinea(ByVal codOperacion As String, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable) As Boolean
        Dim LIN As Long
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            'CargarDetalle
            For x = 0 To dtDetalle.Rows.Count - 1

                Dim agecod As String
                Dim multa As String
                Dim activo As String
                Dim remision As String


                Dim cedula As String
                Dim interb As String
                Dim facant As String
                Dim descant As String
                Dim saldoant As String
                Dim comision As String
                Dim factura As String
                Dim descuento As String
                Dim retencion As String
                Dim apagar As String
                Dim arecuperar As String
                Dim nopag As String

                Dim pago As String
                Dim pagoban As String
                Dim pagobansu As String
                Dim pagoche As String
                Dim pagoefe As String
                Dim tcash As String
                Dim deposito As String

                Dim estado As Integer

                agecod = dtDetalle.Rows(x).Item("agecod")
                cedula = dtDetalle.Rows(x).Item("cedula")
                interb = dtDetalle.Rows(x).Item("interb")

                facant = dtDetalle.Rows(x).Item("facant")
                facant = facant.Replace(".", "")
                facant = facant.Replace(",", ".")

                descant = dtDetalle.Rows(x).Item("descant")
                descant = descant.Replace(".", "")
                descant = descant.Replace(",", ".")

                saldoant = dtDetalle.Rows(x).Item("saldoant")
                saldoant = saldoant.Replace(".", "")
                saldoant = saldoant.Replace(",", ".")

                comision = dtDetalle.Rows(x).Item("comision")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")

                factura = dtDetalle.Rows(x).Item("factura")
                factura = factura.Replace(".", "")
                factura = factura.Replace(",", ".")

                descuento = dtDetalle.Rows(x).Item("descuento")
                descuento = descuento.Replace(".", "")
                descuento = descuento.Replace(",", ".")

                pago = dtDetalle.Rows(x).Item("pago")
                pago = pago.Replace(".", "")
                pago = pago.Replace(",", ".")

                pagoban = dtDetalle.Rows(x).Item("pagoban")
                pagoban = pagoban.Replace(".", "")
                pagoban = pagoban.Replace(",", ".")

                pagobansu = dtDetalle.Rows(x).Item("pagobansu")
                pagobansu = pagobansu.Replace(".", "")
                pagobansu = pagobansu.Replace(",", ".")

                pagoche = dtDetalle.Rows(x).Item("pagoche")
                pagoche = pagoche.Replace(".", "")
                pagoche = pagoche.Replace(",", ".")

                pagoefe = dtDetalle.Rows(x).Item("pagoefe")
                pagoefe = pagoefe.Replace(".", "")
                pagoefe = pagoefe.Replace(",", ".")

                tcash = dtDetalle.Rows(x).Item("tcash")
                tcash = tcash.Replace(".", "")
                tcash = tcash.Replace(",", ".")


                deposito = dtDetalle.Rows(x).Item("deposito")
                deposito = deposito.Replace(".", "")
                deposito = deposito.Replace(",", ".")

                retencion = dtDetalle.Rows(x).Item("retencion")
                retencion = retencion.Replace(".", "")
                retencion = retencion.Replace(",", ".")

                apagar = dtDetalle.Rows(x).Item("apagar")
                apagar = apagar.Replace(".", "")
                apagar = apagar.Replace(",", ".")

                arecuperar = dtDetalle.Rows(x).Item("arecuperar")
                arecuperar = arecuperar.Replace(".", "")
                arecuperar = arecuperar.Replace(",", ".")

                nopag = dtDetalle.Rows(x).Item("nopag")
                nopag = nopag.Replace(".", "")
                nopag = nopag.Replace(",", ".")

                anho = dtDetalle.Rows(x).Item("anho")
                mes = dtDetalle.Rows(x).Item("mes")
                activo = dtDetalle.Rows(x).Item("activo")
                remision = dtDetalle.Rows(x).Item("nroremision")

                multa = dtDetalle.Rows(x).Item("multa")
                multa = multa.Replace(".", "")
                multa = multa.Replace(",", ".")


                ' Here a conciliated line gets estado 1 but keeps its apagar amount, unlike
                ' ModificarSoloMarcados, which sets apagar to 0.
                If dtDetalle.Rows(x).Item("CONCILIAR") = True Then
                    estado = 1
                Else
                    estado = 0
                End If

                sql = ""
                ' cedula and interb are set while agecod only selects the line, so a grid row with
                ' an agecod that has no base line in the sheet updates nothing and raises no
                ' error.
                sql = " UPDATE COMIBANDETALLE SET " & _
                " facant = @facant, " & _
                " descant = @descant, " & _
                " saldoant = @saldoant, " & _
                " comision = @comision, " & _
                " factura = @factura, " & _
                " descuento = @descuento, " & _
                " retencion = @retencion, " & _
                " apagar = @apagar, " & _
                " arecuperar = @arecuperar, " & _
                " nopag = @nopag, " & _
                " estado = " & estado & ", " & _
                " codusuario = " & codUsuario & ", " & _
                " cedula = @cedula, " & _
                " multa = @multa, " & _
                " interb = @interb " & _
                " WHERE CODOPERACION = @CODOPERACION  " & _
                " AND CODSECUENCIA = 0 and AGECOD = @agecod"
                cmd.Parameters.Clear()
                AgregarParametro("@cedula", cedula)
                AgregarParametro("@interb", interb)
                AgregarParametro("@CODOPERACION", codOperacion)
                AgregarParametro("@agecod", agecod)
                AgregarParametro("@facant", facant)
                AgregarParametro("@descant", descant)
                AgregarParametro("@saldoant", saldoant)
                AgregarParametro("@comision", comision)
                AgregarParametro("@factura", factura)
                AgregarParametro("@descuento", descuento)
                AgregarParametro("@retencion", retencion)
                AgregarParametro("@apagar", apagar)
                AgregarParametro("@arecuperar", arecuperar)
                AgregarParametro("@nopag", nopag)
                AgregarParametro("@multa", multa)

                LIN = dtDetalle.Rows(x).Item("LIN")

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            myTrans.Commit()
            Return True
        Catch exc As Exception
            MsgBox(LIN.ToString)

            MsgBox(exc.ToString() & LIN.ToString)

            Try
                myTrans.Rollback("ModificarImportarDatos")
                MsgBox(exc.ToString() & LIN.ToString)
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString() & LIN.ToString)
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
    ''' Deletes a whole sheet, its lines first and then the header, in one transaction, so if either
    ''' DELETE fails nothing is removed. Unlike the other write methods, it shows no message on
    ''' failure and just returns False. A code with no header or lines still commits and returns
    ''' True.
    ''' </summary>
    Public Function Eliminar(ByVal codigo As String, ByVal detalle As DataTable, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM COMIBANDETALLE WHERE CODOPERACION = @CODIGO "
            cmd.Parameters.Clear()
            AgregarParametro("@CODIGO", codigo)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' The parameters are not cleared between the two statements, so this DELETE reuses the
            ' @CODIGO bound for the first one; clearing them here would leave @CODIGO undeclared.
            sql = "DELETE FROM COMIBAN WHERE CODOPERACION = @CODIGO "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Eliminar = True
        Catch exc As Exception
            Try
                ' The rollback failure is not shown either; both branches end in Return False.
                myTrans.Rollback("EliminarImportarDatos")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Finally does not clear cmd.Parameters, so @CODIGO stays on cmd until the next method
            ' clears the collection.
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns every CODOPERACION in COMIBAN with no filter and no ORDER BY, so the rows come in
    ''' whatever order the server returns them.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODOPERACION AS CODOPERACION FROM COMIBAN "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' The Catch below is empty, so errors are swallowed: the caller gets dtCodigo with
            ' whatever rows Fill added before failing, usually none, and cannot tell a failure
            ' from an empty COMIBAN.
            da.Fill(dtCodigo)
        Catch exc As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Lists the agecod of every line stored for the given MES and ANHO across all operations, one
    ''' row per line, so an agent appears once for each sheet line that holds it; an empty table
    ''' means no line exists for that period.
    ''' </summary>
    Public Function DsVerifica(ByVal mes As String, ByVal ano As String, ByVal agecod As String) As DataTable
        dtverifica.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        ' MES and ANHO are matched against the string values passed, so they must be written the
        ' same way the lines were stored.
        sql = " SELECT agecod FROM COMIBANDETALLE " & _
        " WHERE " & _
        "MES = @MES " & _
        "AND ANHO = @ANHO " & _
        " "
        cmd.Parameters.Clear()
        AgregarParametro("@MES", mes)
        AgregarParametro("@ANHO", ano)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtverifica)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtverifica
    End Function

    ''' <summary>
    ''' Reads the header of one operation: year, month and the two voucher dates, formatted by
    ''' CONVERT style 103 as dd/mm/yyyy text. An unknown code gives an empty table.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' codigo is a Long, so the concatenated text holds only digits.
        sql = " SELECT  ANHO, MES, " & _
        "CONVERT(VARCHAR(10),fechacomprobantesdesde,103) AS fechacomprobantesdesde, " & _
        "CONVERT(VARCHAR(10),fechacomprobanteshasta,103) AS fechacomprobanteshasta" & _
        "   FROM COMIBAN I " & _
        " WHERE I.CODOPERACION = " & codigo & ""
        Try
            cmd.Connection = sqlc

            ' CommandTimeout is in seconds, so 5 * 60000 sets 300000 s, about 83 hours; the value
            ' stays on the shared cmd, so every later command of this instance, writes included,
            ' keeps it.
            cmd.CommandTimeout = 5 * 60000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Returns the movements of one operation from IMPORTARDATOSDETALLE, not from COMIBANDETALLE:
    ''' the date, TIPO_MOV with trailing spaces trimmed, the voucher number as COMPROBANTE, and
    ''' IMPORTEC and IMPORTED with NULL turned into 0. The INNER JOIN drops detail rows whose
    ''' operation has no IMPORTARDATOS header.
    ''' </summary>
    Public Function DsRecorrerDetalle(ByVal codigo As Long) As DataTable
        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' FECHA_MOV comes back as dd/mm/yyyy text, not as a date, so sorting that column orders by
        ' day first, putting 02/01 before 15/12 whatever the year.
        sql = " SELECT CONVERT(VARCHAR(10),ID.FECHA_MOV,103) AS FECHA_MOV , RTRIM(ID.TIPO_MOV) AS TIPO_MOV, " & _
        " ID.COMPROBANTENRO AS COMPROBANTE," & _
        "ISNULL(ID.IMPORTEC,0) AS IMPORTEC ," & _
        "ISNULL(ID.IMPORTED,0) AS IMPORTED " & _
        " FROM IMPORTARDATOSDETALLE ID INNER JOIN IMPORTARDATOS I ON I.CODOPERACION = ID.CODOPERACION " & _
        " WHERE ID.CODOPERACION = " & codigo & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns all columns of the IMPORTARDATOSDETALLE rows of one operation whose comprobantenro
    ''' occurs more than once in that operation, sorted by comprobantenro so that each group of
    ''' repeats sits together.
    ''' </summary>
    Public Function DsRecorrerDetalleDuplicados(ByVal codigo As Long) As DataTable
        dtaux.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The correlated COUNT compares each row only with rows of its own operation: if voucher
        ' 77 appears three times, each of the three counts 3 and all three are returned, while a
        ' voucher seen once counts 1 and is left out. A NULL comprobantenro never equals anything,
        ' so it counts 0 and such rows are never returned.
        sql = " SELECT * FROM IMPORTARDATOSDETALLE af " & _
            " WHERE (SELECT COUNT(a.comprobantenro) FROM importardatosdetalle a " & _
            " where af.comprobantenro=a.comprobantenro and af.codoperacion=a.codoperacion ) > 1 " & _
            " AND af.codoperacion = " & codigo & " " & _
            " order by comprobantenro "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtaux)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtaux
    End Function

    ''' <summary>
    ''' Lists the COMIBAN headers of codEmpresa with their date range as dd/mm/yyyy, narrowed by
    ''' condicion, the SQL condition the caller appends (empty for all).
    ''' </summary>
    Public Function DsRecorrerConsulta(ByVal condicion As String, ByVal codEmpresa As Long) As DataTable
        dtConsulta.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' condicion is pasted after the CODEMPRESA filter as raw SQL text, so it must begin with a
        ' connector, as in " AND MES = '3'", or with an ORDER BY clause.
        sql = " SELECT CODOPERACION, MES, ANHO, " & _
        "CONVERT(VARCHAR(10),fechacomprobantesdesde,103) AS fechacomprobantesdesde, " & _
        "CONVERT(VARCHAR(10),fechacomprobanteshasta,103) AS fechacomprobanteshasta" & _
        "   FROM COMIBAN WHERE CODEMPRESA = @CODEMPRESA " & condicion
        cmd.Parameters.Clear()
        ' codEmpresa is a Long, so AddWithValue binds @CODEMPRESA as bigint.
        AgregarParametro("@CODEMPRESA", codEmpresa)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtConsulta)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtConsulta
    End Function

    ''' <summary>
    ''' Reads every row of one worksheet of an .xlsx workbook through the ACE OLE DB provider into a
    ''' new DataTable; with HDR=YES the sheet's first row supplies the column names. A missing file
    ''' shows a message and returns Nothing, while a failed read shows a message and returns an
    ''' empty or partly filled table.
    ''' </summary>
    Public Function Importar(ByVal Libro As String, ByVal Hoja As String, ByVal Rango As String) As DataTable
        Dim objConexion As OleDbConnection
        Dim Cadena As String
        Cadena = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Libro & ";Extended Properties=""Excel 12.0 Xml;HDR=YES;"""
        objConexion = New OleDbConnection(Cadena)
        Try
            ' Exit Function runs before any value is assigned, so the function returns its
            ' default, Nothing, rather than an empty table, and callers have to test for it.
            If Not System.IO.File.Exists(Libro) Then
                MsgBox("No se encontró el Libro: " & Libro, MsgBoxStyle.Critical, "Ruta no válida")
                Exit Function
            End If
        Catch ex As Exception
        End Try
        ' Selecciona  solo usando el libro de excel el nombre de la hoja 'Hoja1$'
        Dim objAdaptador As New OleDbDataAdapter("Select * " & _
                                         " From [" & Hoja & "$]", objConexion)

        ' try catch para mostrar error
        Dim objTabla As New DataTable

        Try
            ' Fill opens the closed OleDbConnection itself and closes it when done, so the
            ' connection is never opened explicitly here; the sheet name gets "$" appended and is
            ' wrapped in brackets, so "Datos" is read as [Datos$].
            objAdaptador.Fill(objTabla)
        Catch ex As Exception
            MsgBox("Error.... Verifique el Ubicación del Archivo y el Nombre de la Hoja... " & vbNewLine & "De lo Contrario comuniquese con el Administrador del Sistema..", _
                         MsgBoxStyle.Critical, "Ingreso Producto por Planilla")
        End Try
        'Cargamos la tabla del dataAdapter
        Importar = objTabla
    End Function

    ''' <summary>
    ''' Loads the lines of one operation for the sheet grid, each with its stored amounts and flags
    ''' (NULLs turned into 0) plus figures computed live for the agent over FECHA1 to FECHA2:
    ''' TOTALCOMPRA, TOTALDESCUENTO, TOTALRETENCION, the DEBITOBANCARIO count, and the agent's
    ''' CELGIRO and CELMINI. Purchases, collections and providers are tied to a line by matching
    ''' NUMEROTOL to the line's AGECOD. The result fills the shared dtCarga.
    ''' </summary>
    Public Function DsRecorrerFilas(ByVal codigo As String, ByVal FECHA1 As String, ByVal FECHA2 As String) As DataTable
        dtCarga.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""

        ' Each total picks its branch from the line's CODSECUENCIA: a line with sequence 2 sums
        ' only records with CODSECUENCIA 2, while a line with 0 or NULL sums only records whose
        ' CODSECUENCIA is NULL; a negative sequence matches neither branch and yields NULL.
        ' TOTALCOMPRA and TOTALRETENCION include only purchases holding a product of family '13';
        ' TOTALDESCUENTO sums 'REC' collections with CODCOMPROBANTE above 0, without a family
        ' test. DEBITOBANCARIO counts CODTIPOPAGO 10 payment rows of NULL-sequence family '13'
        ' purchases whatever the line's sequence. with (nolock) reads without shared locks, so
        ' uncommitted rows may be counted.
        sql = " SELECT CODOPERACION, " & vbNewLine & _
            "supcod , " & vbNewLine & _
            "supervisor, " & vbNewLine & _
            "agecod , " & vbNewLine & _
            "cedula , " & vbNewLine & _
            "interb , " & vbNewLine & _
            "telefono , " & vbNewLine & _
            "agente , " & vbNewLine & _
            "nombre , " & vbNewLine & _
            "nombres, " & vbNewLine & _
            "nombreb , " & vbNewLine & _
            "facant , " & vbNewLine & _
            "descant , " & vbNewLine & _
            "saldoant , " & vbNewLine & _
            "comision , " & vbNewLine & _
            "factura , " & vbNewLine & _
            "descuento , " & vbNewLine & _
            "pago , " & vbNewLine & _
            "pagoban , " & vbNewLine & _
            "/**/ " & vbNewLine & _
            "ISNULL(pagobansu,0) As pagobansu , " & vbNewLine & _
            "/**/ " & vbNewLine & _
            "pagoche , " & vbNewLine & _
            "pagoefe , " & vbNewLine & _
            "tcash , " & vbNewLine & _
            "deposito , " & vbNewLine & _
            "retencion , " & vbNewLine & _
            "apagar , " & vbNewLine & _
            "arecuperar , " & vbNewLine & _
            "nopag , " & vbNewLine & _
            "anho , " & vbNewLine & _
            "mes , " & vbNewLine & _
            "activo , " & vbNewLine & _
            "nroremision , " & _
            "isnull(codsecuencia,0) as codsecuencia, " & _
            "ISNULL(multa,0) AS multa, " & vbNewLine & _
            " LINEANUMERO, " & _
            "ISNULL(ESTADO,0) AS ESTADO, " & _
             vbNewLine & vbNewLine & _
            "ISNULL(CD.DB,0) AS DB , " & _
            "ISNULL(CD.MNPDA,0) AS MNPDA, " & _
            "ISNULL(CD.CHEMI,0) AS CHEMI, " & _
            "ISNULL(CD.CHPDA,0) AS CHPDA, " & _
            "ISNULL(CD.DBSU,0) AS DBSU, " & vbNewLine & _
            " ISNULL(CD.ADELANTO ,0) AS ADELANTO , " & _
            "ISNULL(CD.ESTADOMINI,0) AS ESTADOMINI, " & _
            "ISNULL(CD.ESTADOGIROS ,0) AS ESTADOGIRO, " & _
            "ISNULL(CD.ESTADOCONTRARECIBOS ,0) AS ESTADOCONTRARECIBOS, " & _
            "ISNULL(CD.REC,0) AS REC, " & vbNewLine & _
            " (SELECT CASE WHEN (CODSECUENCIA > 0) THEN " & vbNewLine & _
            "  ISNULL((SELECT SUM(TOTALCOMPRA) FROM COMPRAS CO with (nolock )  " & vbNewLine & _
            "  INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL  " & vbNewLine & _
            "  WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE  " & vbNewLine & _
            "  INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO   " & vbNewLine & _
            "  INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA   " & vbNewLine & _
            "  WHERE FA.NUMFAMILIA = '13')  " & vbNewLine & _
            "  AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA = CD.CODSECUENCIA " & _
            " AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0) " & _
            " " & vbNewLine & _
            " WHEN (CODSECUENCIA = 0 OR CODSECUENCIA IS NULL) THEN " & vbNewLine & _
            "  ISNULL((SELECT SUM(TOTALCOMPRA) FROM COMPRAS CO with (nolock )  " & vbNewLine & _
            "  INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL  " & vbNewLine & _
            "  WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE  " & vbNewLine & _
            "  INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO   " & vbNewLine & _
            "  INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA   " & vbNewLine & _
            "  WHERE FA.NUMFAMILIA = '13')  " & vbNewLine & _
            "  AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA IS NULL " & _
            " AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0)  " & vbNewLine & _
            " END ) AS TOTALCOMPRA,    " & vbNewLine & _
            " (SELECT CASE WHEN (CODSECUENCIA > 0) THEN " & vbNewLine & _
            "          ISNULL((SELECT SUM(IMPORTECOBRO) FROM COBRANZAS CO with (nolock )  " & vbNewLine & _
            "          INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    " & vbNewLine & _
            "          INNER JOIN CLIENTES CL ON CO.CODCLIENTE = CL.CODCLIENTE     " & vbNewLine & _
            "          INNER JOIN PROVEEDOR P ON CL.CODPROVEEDOR = P.CODPROVEEDOR    " & vbNewLine & _
            "          INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CO.CODFORCOBRO    " & vbNewLine & _
            "          WHERE RTRIM(P.NUMEROTOL) = CD.AGECOD  AND CO.CODCOMPROBANTE > 0 AND CO.CODSECUENCIA = CD.CODSECUENCIA " & _
            " AND CO.FECHACOBRO  >= @FECHA1 AND CO.FECHACOBRO <= @FECHA2 AND TF.NUMFORCOBRO = 'REC'),0)  " & vbNewLine & _
            " WHEN (CODSECUENCIA = 0 OR CODSECUENCIA IS NULL) THEN " & vbNewLine & _
            "          ISNULL((SELECT SUM(IMPORTECOBRO) FROM COBRANZAS CO with (nolock )  " & vbNewLine & _
            "          INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    " & vbNewLine & _
            "          INNER JOIN CLIENTES CL ON CO.CODCLIENTE = CL.CODCLIENTE     " & vbNewLine & _
            "          INNER JOIN PROVEEDOR P ON CL.CODPROVEEDOR = P.CODPROVEEDOR    " & vbNewLine & _
            "          INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CO.CODFORCOBRO    " & vbNewLine & _
            "          WHERE RTRIM(P.NUMEROTOL) = CD.AGECOD  AND CO.CODCOMPROBANTE > 0 AND CO.CODSECUENCIA IS NULL " & _
            " AND CO.FECHACOBRO  >= @FECHA1 AND CO.FECHACOBRO <= @FECHA2 AND TF.NUMFORCOBRO = 'REC'),0)  " & vbNewLine & _
            " END ) AS  TOTALDESCUENTO,    " & vbNewLine & _
            " (SELECT CASE WHEN (CODSECUENCIA > 0) THEN " & vbNewLine & _
            " ISNULL((SELECT SUM(IMPORTEIVA) FROM PAGORETENFACTURA PR with (nolock )   " & vbNewLine & _
            " INNER JOIN COMPRAS CO ON CO.CODCOMPRA = PR.CODCOMPRA  " & vbNewLine & _
            " INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL  " & vbNewLine & _
            " WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE  " & vbNewLine & _
            " INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO   " & vbNewLine & _
            " INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA   " & vbNewLine & _
            " WHERE FA.NUMFAMILIA = '13')  " & vbNewLine & _
            " AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA = CD.CODSECUENCIA AND CO.FECHACOMPRA " & _
            " >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0)  " & vbNewLine & _
            " WHEN (CODSECUENCIA = 0 OR CODSECUENCIA IS NULL) THEN " & vbNewLine & _
            " ISNULL((SELECT SUM(IMPORTEIVA) FROM PAGORETENFACTURA PR with (nolock )   " & vbNewLine & _
            " INNER JOIN COMPRAS CO ON CO.CODCOMPRA = PR.CODCOMPRA  " & vbNewLine & _
            " INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL  " & vbNewLine & _
            " WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE  " & vbNewLine & _
            " INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO   " & vbNewLine & _
            " INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA   " & vbNewLine & _
            " WHERE FA.NUMFAMILIA = '13')  " & vbNewLine & _
            " AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA IS NULL AND CO.FECHACOMPRA " & _
            " >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0) " & vbNewLine & _
            " END ) AS TOTALRETENCION,    " & vbNewLine & _
            "isnull((SELECT count(codtipopago) FROM COMPRAS CO with (nolock )   " & vbNewLine & _
            "         INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    " & vbNewLine & _
            " INNER JOIN COMPRASFORMAPAGO CF ON CF.CODCOMPRA = CO.CODCOMPRA AND CF.CODTIPOPAGO = 10 " & vbNewLine & _
            " WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE  " & vbNewLine & _
            " INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO   " & vbNewLine & _
            " INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA   " & vbNewLine & _
            " WHERE FA.NUMFAMILIA = '13')  " & vbNewLine & _
            " AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA IS NULL AND CO.NUMEROTOL <> '' AND CO.FECHACOMPRA " & _
            " >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0) as DEBITOBANCARIO, " & vbNewLine & _
            " ISNULL((SELECT CELGIRO FROM PROVEEDOR WHERE NUMEROTOL = CD.AGECOD),0) AS CELGIRO, " & _
            " ISNULL((SELECT CELMINI FROM PROVEEDOR WHERE NUMEROTOL = CD.AGECOD),0) AS CELMINI " & _
            " FROM COMIBANDETALLE CD with (nolock ) " & vbNewLine & _
            " WHERE CODOPERACION = @CODIGO "
        ' The same @FECHA1 and @FECHA2 serve every date range in the query, and both bounds are
        ' inclusive. If several PROVEEDOR rows share one NUMEROTOL, the CELGIRO or CELMINI
        ' subquery returns more than one value and the whole query fails, showing the error and
        ' leaving dtCarga empty.
        cmd.Parameters.Clear()
        AgregarParametro("@FECHA1", FECHA1)
        AgregarParametro("@FECHA2", FECHA2)
        AgregarParametro("@CODIGO", codigo)


        Try
            cmd.Connection = sqlc

            ' The same timeout as in DsRecorrerDescripcion, set here before this query with its
            ' many correlated subqueries per line.
            cmd.CommandTimeout = 5 * 60000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' A failed fill is only shown, so callers receive dtCarga empty or partly filled
            ' rather than an exception.
            da.Fill(dtCarga)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCarga
    End Function

    ''' <summary>
    ''' Returns the same per-line columns and totals as DsRecorrerFilas except CELGIRO and CELMINI,
    ''' with every family test on NUMFAMILIA '500' instead of '13'; the CODSECUENCIA branching, the
    ''' inclusive date bounds and the 'REC' collection filter are the same.
    ''' </summary>
    Public Function DsRecorrerFilas_viejo(ByVal codigo As String, ByVal FECHA1 As String, ByVal FECHA2 As String) As DataTable
        dtCarga.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""

        sql = " SELECT CODOPERACION, supcod , supervisor, agecod , cedula , interb , telefono , agente , nombre , nombres, nombreb , facant , descant , saldoant , comision , factura , descuento , pago , pagoban , /**/ ISNULL(pagobansu,0) As pagobansu , /**/ pagoche , pagoefe , tcash , deposito , retencion , apagar , arecuperar , nopag , anho , mes , activo , nroremision , isnull(codsecuencia,0) as codsecuencia, ISNULL(multa,0) AS multa,  LINEANUMERO, ISNULL(ESTADO,0) AS ESTADO, ISNULL(CD.DB,0) AS DB , ISNULL(CD.MNPDA,0) AS MNPDA, ISNULL(CD.CHEMI,0) AS CHEMI, ISNULL(CD.CHPDA,0) AS CHPDA, ISNULL(CD.DBSU,0) AS DBSU,  ISNULL(CD.ADELANTO ,0) AS ADELANTO , ISNULL(CD.ESTADOMINI,0) AS ESTADOMINI, ISNULL(CD.ESTADOGIROS ,0) AS ESTADOGIRO, ISNULL(CD.ESTADOCONTRARECIBOS ,0) AS ESTADOCONTRARECIBOS, ISNULL(CD.REC,0) AS REC,  " & _
            "(SELECT CASE WHEN (CODSECUENCIA > 0) THEN   ISNULL((SELECT SUM(TOTALCOMPRA) FROM COMPRAS CO with (nolock )    INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE    INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO     INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA     WHERE FA.NUMFAMILIA = '500')    AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA = CD.CODSECUENCIA " & _
            " AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0) " & _
            " " & _
            " WHEN (CODSECUENCIA = 0 OR CODSECUENCIA IS NULL) THEN   ISNULL((SELECT SUM(TOTALCOMPRA) FROM COMPRAS CO with (nolock )    INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE    INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO     INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA     WHERE FA.NUMFAMILIA = '500')    AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA IS NULL " & _
            " AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0)  " & _
            " END ) AS TOTALCOMPRA, " & _
            "  " & _
            "  (SELECT CASE WHEN (CODSECUENCIA > 0) THEN           ISNULL((SELECT SUM(IMPORTECOBRO) FROM COBRANZAS CO with (nolock )            INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL              INNER JOIN CLIENTES CL ON CO.CODCLIENTE = CL.CODCLIENTE               INNER JOIN PROVEEDOR P ON CL.CODPROVEEDOR = P.CODPROVEEDOR              INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CO.CODFORCOBRO              WHERE RTRIM(P.NUMEROTOL) = CD.AGECOD  AND CO.CODCOMPROBANTE > 0 AND CO.CODSECUENCIA = CD.CODSECUENCIA " & _
            " AND CO.FECHACOBRO  >= @FECHA1 AND CO.FECHACOBRO <= @FECHA2 AND TF.NUMFORCOBRO = 'REC'),0) " & _
            " " & _
            " WHEN (CODSECUENCIA = 0 OR CODSECUENCIA IS NULL) THEN           ISNULL((SELECT SUM(IMPORTECOBRO) FROM COBRANZAS CO with (nolock )            INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL              INNER JOIN CLIENTES CL ON CO.CODCLIENTE = CL.CODCLIENTE               INNER JOIN PROVEEDOR P ON CL.CODPROVEEDOR = P.CODPROVEEDOR              INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CO.CODFORCOBRO              WHERE RTRIM(P.NUMEROTOL) = CD.AGECOD  AND CO.CODCOMPROBANTE > 0 AND CO.CODSECUENCIA IS NULL " & _
            " AND CO.FECHACOBRO  >= @FECHA1 AND CO.FECHACOBRO <= @FECHA2 AND TF.NUMFORCOBRO = 'REC'),0)  " & _
            " END ) AS  TOTALDESCUENTO, " & _
            "  " & _
            "  (SELECT CASE WHEN (CODSECUENCIA > 0) THEN   ISNULL((SELECT SUM(IMPORTEIVA) FROM PAGORETENFACTURA PR with (nolock )     INNER JOIN COMPRAS CO ON CO.CODCOMPRA = PR.CODCOMPRA    INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE    INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO     INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA     WHERE FA.NUMFAMILIA = '500')    AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA = CD.CODSECUENCIA AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0)   WHEN (CODSECUENCIA = 0 OR CODSECUENCIA IS NULL) THEN   ISNULL((SELECT SUM(IMPORTEIVA) FROM PAGORETENFACTURA PR with (nolock )     INNER JOIN COMPRAS CO ON CO.CODCOMPRA = PR.CODCOMPRA    INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL    WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE    INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO     INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA     WHERE FA.NUMFAMILIA = '500')    AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA IS NULL AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0)  END ) AS TOTALRETENCION,    isnull((SELECT count(codtipopago) FROM COMPRAS CO with (nolock )             INNER JOIN SUCURSAL S ON CO.CODSUCURSAL = S.CODSUCURSAL      INNER JOIN COMPRASFORMAPAGO CF ON CF.CODCOMPRA = CO.CODCOMPRA AND CF.CODTIPOPAGO = 10   WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE    INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO     INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA     WHERE FA.NUMFAMILIA = '500')    AND RTRIM(CO.NUMEROTOL) = CD.AGECOD AND CO.CODSECUENCIA IS NULL AND CO.NUMEROTOL <> '' AND CO.FECHACOMPRA  >= @FECHA1 AND CO.FECHACOMPRA <= @FECHA2),0) as DEBITOBANCARIO  FROM COMIBANDETALLE CD with (nolock )  WHERE CODOPERACION = @CODIGO "
        cmd.Parameters.Clear()
        AgregarParametro("@FECHA1", FECHA1)
        AgregarParametro("@FECHA2", FECHA2)
        AgregarParametro("@CODIGO", codigo)

        Try
            cmd.Connection = sqlc

            cmd.CommandTimeout = 5 * 60000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCarga)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCarga
    End Function

    ''' <summary>
    ''' A non-empty result means the operation has at least one IMPORTARDATOSDETALLE row with
    ''' REALIZADO = 1, one row per match. Errors are shown and give an empty table.
    ''' </summary>
    Public Function DsValidarparaEliminar(ByVal codigo As Long) As DataTable
        dtCarga.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        ' codigo is a Long, so the concatenated text holds only digits; the test runs on
        ' IMPORTARDATOSDETALLE, not on the COMIBANDETALLE lines that Eliminar removes.
        sql = "SELECT CODOPERACION AS CODOPERACION FROM IMPORTARDATOSDETALLE  WHERE CODOPERACION = " & codigo & " AND REALIZADO = 1 "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCarga)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCarga
    End Function

    ''' <summary>
    ''' Marks every line of one operation inactive by setting ACTIVO to 0 in one transaction; the
    ''' header and all other columns stay as they are and nothing is deleted. An operation with no
    ''' lines still commits and returns True.
    ''' </summary>
    Public Function Desactivar(ByVal codOperacion As String, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "DesactivarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "UPDATE COMIBANDETALLE SET ACTIVO = 0 " & _
                  "WHERE CODOPERACION = @CODOPERACION"
            cmd.Parameters.Clear()
            AgregarParametro("@CODOPERACION", codOperacion)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Desactivar = True
        Catch exc As Exception
            Try
                myTrans.Rollback("DesactivarImportarDatos")
                MsgBox(exc.ToString())
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString())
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
    ''' Creates a new sheet holding copies of one agent's lines from an existing sheet: a fresh
    ''' COMIBAN header with the passed period and dates, then one COMIBANDETALLE line for each line
    ''' of codOperacionPadre whose agecod equals codigo_agente. Copies get estado 0, codsecuencia 0
    ''' and LINEANUMERO renumbered from 1, and the flag and ESTADO columns are left out of the
    ''' INSERT. The header, the read and the inserts share one transaction, so a failure leaves
    ''' neither the new header nor any copy.
    ''' </summary>
    Public Function InsertarSubPlanilla(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codOperacionPadre As Long, ByVal mes As String, ByVal anho As String, ByVal dtdetalle As DataTable, ByVal FECHA1 As String, ByVal FECHA2 As String, ByVal codigo_agente As String) As Boolean
        ' The rows passed in dtdetalle are never read: the table is emptied below and refilled
        ' with the parent's lines, so on return the caller's table holds those lines, with the
        ' COMIBANDETALLE columns added to it.
        dt = dtdetalle
        ' Same key rule as in Insertar: funcion.Maximo's result plus one, taken before the
        ' transaction starts.
        Dim codigo_orden As Long = funcion.Maximo("CODOPERACION", "COMIBAN") + 1
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            'Cargar Encabezado
            sql = ""
            ' Same header INSERT as in Insertar; the header uses the mes and anho passed in, while
            ' the copies below take the parent lines' own mes and anho.
            sql = "INSERT INTO COMIBAN(CODOPERACION,MES,ANHO, FECGRA, CODUSUARIO, CODEMPRESA, FECHACOMPROBANTESDESDE, FECHACOMPROBANTESHASTA) " &
                  " VALUES ( " & codigo_orden & ",@MES, @ANHO, GETDATE(), " & codUsuario & ", " & codEmpresa & ", @FECHA1, @FECHA2)"
            cmd.Parameters.Clear()
            AgregarParametro("@MES", mes)
            AgregarParametro("@ANHO", anho)
            AgregarParametro("@FECHA1", FECHA1)
            AgregarParametro("@FECHA2", FECHA2)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'Cargar Detalle

            dt.Rows.Clear()
            da = New SqlDataAdapter
            sql = ""
            ' The SELECT runs on cmd within the transaction that already holds the new header;
            ' codOperacionPadre is a Long concatenated as digits and the agent code is bound as
            ' @AGECOD. With no matching lines the loop is skipped, and a header without lines is
            ' committed and True returned.
            sql = "SELECT * FROM COMIBANDETALLE " & _
                 " WHERE CODOPERACION = " & codOperacionPadre & " AND agecod = @AGECOD "
            cmd.Parameters.Clear()
            AgregarParametro("@AGECOD", codigo_agente)

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            ' Each copied column is read from the database row into a String; a NULL in any of
            ' them, for example pagobansu, which DsRecorrerFilas wraps in ISNULL, throws
            ' InvalidCastException and rolls back the new header as well.
            For x = 0 To dt.Rows.Count - 1
                Dim supcod As String
                Dim supervisor As String
                Dim agecod As String
                Dim cedula As String
                Dim interb As String
                Dim telefono As String
                Dim agente As String
                Dim nombre As String
                Dim nombres As String
                Dim nombreb As String

                Dim comision As String
                Dim factura As String
                Dim retencion As String
                Dim apagar As String
                Dim multa As String
                Dim activo As String
                Dim remision As String

                Dim facant As String
                Dim descant As String
                Dim descuento As String
                Dim pago As String
                Dim pagoban As String
                Dim pagobansu As String
                Dim pagoche As String
                Dim pagoefe As String
                Dim tcash As String
                Dim deposito As String
                Dim arecuperar As String
                Dim nopag As String

                Dim saldoant As String


                supcod = dt.Rows(x).Item("supcod")
                supervisor = dt.Rows(x).Item("supervisor")
                agecod = dt.Rows(x).Item("agecod")
                cedula = dt.Rows(x).Item("cedula")
                interb = dt.Rows(x).Item("interb")
                telefono = dt.Rows(x).Item("telefono")
                agente = dt.Rows(x).Item("agente")
                nombre = dt.Rows(x).Item("nombre")
                nombres = dt.Rows(x).Item("nombres")
                nombreb = dt.Rows(x).Item("nombreb")
                facant = dt.Rows(x).Item("facant")
                descant = dt.Rows(x).Item("descant")
                saldoant = dt.Rows(x).Item("saldoant")
                comision = dt.Rows(x).Item("comision")
                factura = dt.Rows(x).Item("factura")
                descuento = dt.Rows(x).Item("descuento")
                pago = dt.Rows(x).Item("pago")
                pagoban = dt.Rows(x).Item("pagoban")
                pagobansu = dt.Rows(x).Item("pagobansu")
                pagoche = dt.Rows(x).Item("pagoche")
                pagoefe = dt.Rows(x).Item("pagoefe")
                tcash = dt.Rows(x).Item("tcash")
                deposito = dt.Rows(x).Item("deposito")
                retencion = dt.Rows(x).Item("retencion")
                apagar = dt.Rows(x).Item("apagar")
                arecuperar = dt.Rows(x).Item("arecuperar")
                nopag = dt.Rows(x).Item("nopag")
                anho = dt.Rows(x).Item("anho")
                mes = dt.Rows(x).Item("mes")
                activo = dt.Rows(x).Item("activo")
                remision = dt.Rows(x).Item("nroremision")
                multa = dt.Rows(x).Item("multa")

                Dim estado As Integer

                estado = 0

                ' The amounts are re-read and passed through the '.'/',' rewriting; a numeric cell
                ' first becomes text through the current culture, so under a culture with ',' as
                ' decimal separator and no grouping, 1234,5 becomes "1234.5".
                facant = dt.Rows(x).Item("facant")
                facant = facant.Replace(".", "")
                facant = facant.Replace(",", ".")

                descant = dt.Rows(x).Item("descant")
                descant = descant.Replace(".", "")
                descant = descant.Replace(",", ".")

                saldoant = dt.Rows(x).Item("saldoant")
                saldoant = saldoant.Replace(".", "")
                saldoant = saldoant.Replace(",", ".")

                comision = dt.Rows(x).Item("comision")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")

                factura = dt.Rows(x).Item("factura")
                factura = factura.Replace(".", "")
                factura = factura.Replace(",", ".")

                descuento = dt.Rows(x).Item("descuento")
                descuento = descuento.Replace(".", "")
                descuento = descuento.Replace(",", ".")

                pago = dt.Rows(x).Item("pago")
                pago = pago.Replace(".", "")
                pago = pago.Replace(",", ".")

                pagoban = dt.Rows(x).Item("pagoban")
                pagoban = pagoban.Replace(".", "")
                pagoban = pagoban.Replace(",", ".")

                pagobansu = dt.Rows(x).Item("pagobansu")
                pagobansu = pagobansu.Replace(".", "")
                pagobansu = pagobansu.Replace(",", ".")

                pagoche = dt.Rows(x).Item("pagoche")
                pagoche = pagoche.Replace(".", "")
                pagoche = pagoche.Replace(",", ".")

                pagoefe = dt.Rows(x).Item("pagoefe")
                pagoefe = pagoefe.Replace(".", "")
                pagoefe = pagoefe.Replace(",", ".")

                tcash = dt.Rows(x).Item("tcash")
                tcash = tcash.Replace(".", "")
                tcash = tcash.Replace(",", ".")

                deposito = dt.Rows(x).Item("deposito")
                deposito = deposito.Replace(".", "")
                deposito = deposito.Replace(",", ".")

                retencion = dt.Rows(x).Item("retencion")
                retencion = retencion.Replace(".", "")
                retencion = retencion.Replace(",", ".")

                apagar = dt.Rows(x).Item("apagar")
                apagar = apagar.Replace(".", "")
                apagar = apagar.Replace(",", ".")

                arecuperar = dt.Rows(x).Item("arecuperar")
                arecuperar = arecuperar.Replace(".", "")
                arecuperar = arecuperar.Replace(",", ".")

                nopag = dt.Rows(x).Item("nopag")
                nopag = nopag.Replace(".", "")
                nopag = nopag.Replace(",", ".")

                multa = dt.Rows(x).Item("multa")
                multa = multa.Replace(".", "")
                multa = multa.Replace(",", ".")

                sql = ""
                ' LINEANUMERO is x + 1, so the copies are numbered 1, 2, 3 in the order the SELECT
                ' returned them, whatever their numbers in the parent; that SELECT has no ORDER
                ' BY, so the order is the server's.
                sql = "" & _
                        " INSERT INTO COMIBANDETALLE(CODOPERACION, supcod , supervisor, agecod , cedula , interb , " & _
                        "telefono , agente , nombre , nombres, nombreb , facant , descant , saldoant , comision , factura , descuento , " & _
                        "pago , pagoban , /**/ pagobansu , /**/ pagoche , pagoefe , tcash , deposito , retencion , apagar , arecuperar , " & _
                        "nopag , anho , mes , activo , nroremision , multa ,  LINEANUMERO, estado, codusuario, codsecuencia)      " & _
                         "VALUES(" & _
                        "" & codigo_orden & ",@supcod, @supervisor, @agecod, @cedula, @interb, @telefono, @agente, @nombre, @nombres, @nombreb, " & _
                        "@facant, @descant, @saldoant, @comision, @factura, @descuento, " & _
                        "@pago, @pagoban, /**/ @pagobansu, /**/ @pagoche, @pagoefe, @tcash, @deposito, @retencion, @apagar, @arecuperar, @nopag, " & _
                        "@anho, @mes, " & "@activo, " & "@nroremision, " & "@multa, " & _
                        "" & x + 1 & ", " & "" & estado & ", " & "" & codUsuario & ", " & "0)"
                cmd.Parameters.Clear()
                AgregarParametro("@supcod", supcod)
                AgregarParametro("@supervisor", supervisor)
                AgregarParametro("@agecod", agecod)
                AgregarParametro("@cedula", cedula)
                AgregarParametro("@interb", interb)
                AgregarParametro("@telefono", telefono)
                AgregarParametro("@agente", agente)
                AgregarParametro("@nombre", nombre)
                AgregarParametro("@nombres", nombres)
                AgregarParametro("@nombreb", nombreb)
                AgregarParametro("@anho", anho)
                AgregarParametro("@mes", mes)
                AgregarParametro("@nroremision", remision)
                AgregarParametro("@facant", facant)
                AgregarParametro("@descant", descant)
                AgregarParametro("@saldoant", saldoant)
                AgregarParametro("@comision", comision)
                AgregarParametro("@factura", factura)
                AgregarParametro("@descuento", descuento)
                AgregarParametro("@pago", pago)
                AgregarParametro("@pagoban", pagoban)
                AgregarParametro("@pagobansu", pagobansu)
                AgregarParametro("@pagoche", pagoche)
                AgregarParametro("@pagoefe", pagoefe)
                AgregarParametro("@tcash", tcash)
                AgregarParametro("@deposito", deposito)
                AgregarParametro("@retencion", retencion)
                AgregarParametro("@apagar", apagar)
                AgregarParametro("@arecuperar", arecuperar)
                AgregarParametro("@nopag", nopag)
                AgregarParametro("@activo", activo)
                AgregarParametro("@multa", multa)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            myTrans.Commit()
            InsertarSubPlanilla = True
        Catch exc As Exception
            Try
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(exc.ToString())
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString())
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
    ''' Appends one agent's lines from codOperacionPadre to the existing sheet codOperacion without
    ''' creating a header: the parent's lines are read, the target's current line count is taken,
    ''' and each copy is inserted with estado 0, codsecuencia 0 and the next line number. It all
    ''' runs in one transaction and follows the same copying and '.'/',' rules as
    ''' InsertarSubPlanilla, including the columns the INSERT leaves out.
    ''' </summary>
    Public Function InsertarSubDetalle(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codOperacionPadre As Long, ByVal mes As String, ByVal anho As String, ByVal dtDetalle As DataTable, ByVal FECHA1 As String, ByVal FECHA2 As String, ByVal codigo_agente As String, ByVal codOperacion As Long) As Boolean
        Dim conta As Integer

        ' As in InsertarSubPlanilla, the caller's table is emptied and refilled with the parent's
        ' lines, so its previous rows are gone on return.
        dt = dtDetalle

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            dt.Rows.Clear()
            da = New SqlDataAdapter
            sql = ""
            sql = "SELECT * FROM COMIBANDETALLE " & _
                 " WHERE CODOPERACION = " & codOperacionPadre & " AND agecod = @AGECOD "
            cmd.Parameters.Clear()
            AgregarParametro("@AGECOD", codigo_agente)

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            sql = ""
            ' codOperacion is a Long concatenated as digits; the parameters are cleared because
            ' this query needs none.
            sql = "SELECT count(codoperacion) as con FROM COMIBANDETALLE " & _
                 " WHERE CODOPERACION = " & codOperacion & " "
            cmd.Parameters.Clear()

            cmd.Connection = sqlc
            cmd.CommandText = sql

            ' COUNT always returns exactly one row, so conta ends as the number of lines already
            ' in the target sheet, or 0 when it has none.
            dr = cmd.ExecuteReader
            While dr.Read
                conta = dr("CON")
            End While
            dr.Close()

            For x = 0 To dt.Rows.Count - 1
                Dim supcod As String
                Dim supervisor As String
                Dim agecod As String
                Dim cedula As String
                Dim interb As String
                Dim telefono As String
                Dim agente As String
                Dim nombre As String
                Dim nombres As String
                Dim nombreb As String

                Dim comision As String
                Dim factura As String
                Dim retencion As String
                Dim apagar As String
                Dim multa As String
                Dim activo As String
                Dim remision As String

                Dim facant As String
                Dim descant As String
                Dim descuento As String
                Dim pago As String
                Dim pagoban As String
                Dim pagobansu As String
                Dim pagoche As String
                Dim pagoefe As String
                Dim tcash As String
                Dim deposito As String
                Dim arecuperar As String
                Dim nopag As String

                Dim saldoant As String


                supcod = dt.Rows(x).Item("supcod")
                supervisor = dt.Rows(x).Item("supervisor")
                agecod = dt.Rows(x).Item("agecod")
                cedula = dt.Rows(x).Item("cedula")
                interb = dt.Rows(x).Item("interb")
                telefono = dt.Rows(x).Item("telefono")
                agente = dt.Rows(x).Item("agente")
                nombre = dt.Rows(x).Item("nombre")
                nombres = dt.Rows(x).Item("nombres")
                nombreb = dt.Rows(x).Item("nombreb")
                facant = dt.Rows(x).Item("facant")
                descant = dt.Rows(x).Item("descant")
                saldoant = dt.Rows(x).Item("saldoant")
                comision = dt.Rows(x).Item("comision")
                factura = dt.Rows(x).Item("factura")
                descuento = dt.Rows(x).Item("descuento")
                pago = dt.Rows(x).Item("pago")
                pagoban = dt.Rows(x).Item("pagoban")
                pagobansu = dt.Rows(x).Item("pagobansu")
                pagoche = dt.Rows(x).Item("pagoche")
                pagoefe = dt.Rows(x).Item("pagoefe")
                tcash = dt.Rows(x).Item("tcash")
                deposito = dt.Rows(x).Item("deposito")
                retencion = dt.Rows(x).Item("retencion")
                apagar = dt.Rows(x).Item("apagar")
                arecuperar = dt.Rows(x).Item("arecuperar")
                nopag = dt.Rows(x).Item("nopag")
                anho = dt.Rows(x).Item("anho")
                mes = dt.Rows(x).Item("mes")
                activo = dt.Rows(x).Item("activo")
                remision = dt.Rows(x).Item("nroremision")
                multa = dt.Rows(x).Item("multa")

                Dim estado As Integer

                estado = 0

                facant = dt.Rows(x).Item("facant")
                facant = facant.Replace(".", "")
                facant = facant.Replace(",", ".")

                descant = dt.Rows(x).Item("descant")
                descant = descant.Replace(".", "")
                descant = descant.Replace(",", ".")

                saldoant = dt.Rows(x).Item("saldoant")
                saldoant = saldoant.Replace(".", "")
                saldoant = saldoant.Replace(",", ".")

                comision = dt.Rows(x).Item("comision")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")

                factura = dt.Rows(x).Item("factura")
                factura = factura.Replace(".", "")
                factura = factura.Replace(",", ".")

                descuento = dt.Rows(x).Item("descuento")
                descuento = descuento.Replace(".", "")
                descuento = descuento.Replace(",", ".")

                pago = dt.Rows(x).Item("pago")
                pago = pago.Replace(".", "")
                pago = pago.Replace(",", ".")

                pagoban = dt.Rows(x).Item("pagoban")
                pagoban = pagoban.Replace(".", "")
                pagoban = pagoban.Replace(",", ".")

                pagobansu = dt.Rows(x).Item("pagobansu")
                pagobansu = pagobansu.Replace(".", "")
                pagobansu = pagobansu.Replace(",", ".")

                pagoche = dt.Rows(x).Item("pagoche")
                pagoche = pagoche.Replace(".", "")
                pagoche = pagoche.Replace(",", ".")

                pagoefe = dt.Rows(x).Item("pagoefe")
                pagoefe = pagoefe.Replace(".", "")
                pagoefe = pagoefe.Replace(",", ".")

                tcash = dt.Rows(x).Item("tcash")
                tcash = tcash.Replace(".", "")
                tcash = tcash.Replace(",", ".")

                deposito = dt.Rows(x).Item("deposito")
                deposito = deposito.Replace(".", "")
                deposito = deposito.Replace(",", ".")

                retencion = dt.Rows(x).Item("retencion")
                retencion = retencion.Replace(".", "")
                retencion = retencion.Replace(",", ".")

                apagar = dt.Rows(x).Item("apagar")
                apagar = apagar.Replace(".", "")
                apagar = apagar.Replace(",", ".")

                arecuperar = dt.Rows(x).Item("arecuperar")
                arecuperar = arecuperar.Replace(".", "")
                arecuperar = arecuperar.Replace(",", ".")

                nopag = dt.Rows(x).Item("nopag")
                nopag = nopag.Replace(".", "")
                nopag = nopag.Replace(",", ".")

                multa = dt.Rows(x).Item("multa")
                multa = multa.Replace(".", "")
                multa = multa.Replace(",", ".")

                sql = ""
                ' Line numbers continue after the count: a target holding 5 lines that receives 3
                ' copies numbers them 6, 7 and 8. The count gives how many lines exist, not their
                ' highest LINEANUMERO, so a target numbered with gaps can receive a number it
                ' already uses.
                sql = "" & _
                        " INSERT INTO COMIBANDETALLE(CODOPERACION, supcod , supervisor, agecod , cedula , interb , " & _
                        "telefono , agente , nombre , nombres, nombreb , facant , descant , saldoant , comision , factura , descuento , " & _
                        "pago , pagoban , /**/ pagobansu , /**/ pagoche , pagoefe , tcash , deposito , retencion , apagar , arecuperar , " & _
                        "nopag , anho , mes , activo , nroremision , multa ,  LINEANUMERO, estado, codusuario, codsecuencia)      " & _
                         "VALUES(" & _
                        "" & codOperacion & ",@supcod, @supervisor, @agecod, @cedula, @interb, @telefono, @agente, @nombre, @nombres, @nombreb, " & _
                        "@facant, @descant, @saldoant, @comision, @factura, @descuento, " & _
                        "@pago, @pagoban, /**/ @pagobansu, /**/ @pagoche, @pagoefe, @tcash, @deposito, @retencion, @apagar, @arecuperar, @nopag, " & _
                        "@anho, @mes, " & "@activo, " & "@nroremision, " & "@multa, " & _
                        "" & conta + x + 1 & ", " & "" & estado & ", " & "" & codUsuario & ", " & "0)"
                cmd.Parameters.Clear()
                AgregarParametro("@supcod", supcod)
                AgregarParametro("@supervisor", supervisor)
                AgregarParametro("@agecod", agecod)
                AgregarParametro("@cedula", cedula)
                AgregarParametro("@interb", interb)
                AgregarParametro("@telefono", telefono)
                AgregarParametro("@agente", agente)
                AgregarParametro("@nombre", nombre)
                AgregarParametro("@nombres", nombres)
                AgregarParametro("@nombreb", nombreb)
                AgregarParametro("@anho", anho)
                AgregarParametro("@mes", mes)
                AgregarParametro("@nroremision", remision)
                AgregarParametro("@facant", facant)
                AgregarParametro("@descant", descant)
                AgregarParametro("@saldoant", saldoant)
                AgregarParametro("@comision", comision)
                AgregarParametro("@factura", factura)
                AgregarParametro("@descuento", descuento)
                AgregarParametro("@pago", pago)
                AgregarParametro("@pagoban", pagoban)
                AgregarParametro("@pagobansu", pagobansu)
                AgregarParametro("@pagoche", pagoche)
                AgregarParametro("@pagoefe", pagoefe)
                AgregarParametro("@tcash", tcash)
                AgregarParametro("@deposito", deposito)
                AgregarParametro("@retencion", retencion)
                AgregarParametro("@apagar", apagar)
                AgregarParametro("@arecuperar", arecuperar)
                AgregarParametro("@nopag", nopag)
                AgregarParametro("@activo", activo)
                AgregarParametro("@multa", multa)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            myTrans.Commit()
            InsertarSubDetalle = True
        Catch exc As Exception
            Try
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(exc.ToString())
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString())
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
    ''' Adds a single base line to the existing sheet CODOPERACION from the values passed in,
    ''' numbering it after the rows of dtDetalle. pagoban through deposito, arecuperar and nopag are
    ''' stored as 0, activo as 1, nroremision as '0', and estado and codsecuencia as 0. Amounts are
    ''' bound as passed, without the '.'/',' rewriting, in a single INSERT inside its own
    ''' transaction.
    ''' </summary>
    Public Function InsertarUno(ByVal CODOPERACION As Long, ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal mes As String, ByVal anho As String, ByVal FECHA1 As String, ByVal FECHA2 As String, ByVal dtDetalle As DataTable, ByVal supcod As String, ByVal supervisor As String, ByVal agecod As String, ByVal cedula As String, ByVal interb As String, ByVal telefono As String, ByVal agente As String, ByVal nombre As String, ByVal nombres As String, ByVal nombreb As String, ByVal facant As String, ByVal descant As String, ByVal saldoant As String, ByVal comision As String, ByVal factura As String, ByVal descuento As String, ByVal pago As String, ByVal retencion As String, ByVal apagar As String, ByVal multa As String) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarImportarDatos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' Only the row count of dtDetalle is used: a grid of 12 rows gives LINEANUMERO 13,
            ' which follows the sheet's numbering only when the grid holds all of its lines.
            Dim cantidad As Integer = dtDetalle.Rows.Count + 1
            ' Estado here is the class's String field, not a local, so it is set to "0" and keeps
            ' that value after the call; it is concatenated into the SQL text below.
            Estado = 0

            sql = ""
            ' The literals fill the columns in order: after @pago come 0 for pagoban, pagobansu,
            ' pagoche, pagoefe, tcash and deposito, then @retencion and @apagar, then 0 for
            ' arecuperar and nopag; after @mes come 1 for activo and the quoted '0' for
            ' nroremision. Adding or moving a column means keeping this order in step with the
            ' column list.
            sql = "" & _
                    " INSERT INTO COMIBANDETALLE(CODOPERACION, supcod , supervisor, agecod , cedula , interb , " & _
                    "telefono , agente , nombre , nombres, nombreb , facant , descant , saldoant , comision , factura , descuento , " & _
                    "pago , pagoban , /**/ pagobansu , /**/ pagoche , pagoefe , tcash , deposito , retencion , apagar , arecuperar , " & _
                    "nopag , anho , mes , activo , nroremision , multa,  LINEANUMERO, estado, codusuario, codsecuencia)      " & _
                     "VALUES(" & _
                    "" & CODOPERACION & ",@supcod, @supervisor, @agecod, @cedula, @interb, @telefono, @agente, @nombre, @nombres, @nombreb, " & _
                    "@facant, @descant, @saldoant, @comision, @factura, @descuento, " & _
                    "@pago, " & "" & 0 & ", " & "/**/ " & "" & 0 & ", " & "/**/ " & "" & 0 & ", " & "" & 0 & ", " & "" & 0 & ", " & "" & 0 & ", " & "@retencion, @apagar, " & "" & 0 & ", " & "" & 0 & ", " & _
                    "@anho, @mes, " & "" & 1 & ", " & "'" & 0 & "', " & "@multa, " & _
                    "" & cantidad & ", " & "" & Estado & ", " & "" & codUsuario & ", " & "0)"
            cmd.Parameters.Clear()
            AgregarParametro("@supcod", supcod)
            AgregarParametro("@supervisor", supervisor)
            AgregarParametro("@agecod", agecod)
            AgregarParametro("@cedula", cedula)
            AgregarParametro("@interb", interb)
            AgregarParametro("@telefono", telefono)
            AgregarParametro("@agente", agente)
            AgregarParametro("@nombre", nombre)
            AgregarParametro("@nombres", nombres)
            AgregarParametro("@nombreb", nombreb)
            AgregarParametro("@anho", anho)
            AgregarParametro("@mes", mes)
            AgregarParametro("@facant", facant)
            AgregarParametro("@descant", descant)
            AgregarParametro("@saldoant", saldoant)
            AgregarParametro("@comision", comision)
            AgregarParametro("@factura", factura)
            AgregarParametro("@descuento", descuento)
            AgregarParametro("@pago", pago)
            AgregarParametro("@retencion", retencion)
            AgregarParametro("@apagar", apagar)
            AgregarParametro("@multa", multa)

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            InsertarUno = True
        Catch exc As Exception
            Try
                myTrans.Rollback("InsertarImportarDatos")
                MsgBox(exc.ToString())
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString())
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
    ''' Returns one row per payment-form entry of the agent's NUMFAMILIA '13' purchases in the date
    ''' range, with the type code ('' when NULL) and its amount. CODSECUENCIA is not filtered, so
    ''' purchases of base and split lines both appear. Errors are shown and give an empty table.
    ''' </summary>
    Public Function DsFormaPago(ByVal codigoAge As String, ByVal FECHA1 As String, ByVal FECHA2 As String) As DataTable
        dtFormaPago.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        ' The agent is matched on the trimmed NUMEROTOL and both date bounds are inclusive; a
        ' purchase with several payment rows yields several result rows, and the INNER JOIN on
        ' TIPOPAGO drops payments whose type has no TIPOPAGO row, so the ISNULL covers only a NULL
        ' stored in NUMTIPOPAGO.
        sql = " SELECT ISNULL(TP.NUMTIPOPAGO,'') AS NUMTIPOPAGO, ISNULL(CP.IMPORTE, 0) AS IMPORTE " & _
                " FROM COMPRAS CO " & _
                " INNER JOIN COMPRASFORMAPAGO CP ON CP.CODCOMPRA = CO.CODCOMPRA " & _
                " INNER JOIN TIPOPAGO TP ON TP.CODTIPOPAGO = CP.CODTIPOPAGO " & _
                " WHERE CO.CODCOMPRA IN ( SELECT CODCOMPRA FROM COMPRASDETALLE CDE " & _
                "  INNER JOIN PRODUCTOS PRO ON PRO.CODPRODUCTO = CDE.CODPRODUCTO " & _
                "   INNER JOIN FAMILIA FA ON FA.CODFAMILIA = PRO.CODFAMILIA     WHERE FA.NUMFAMILIA = '13') " & _
                "   /*AND CO.CODSECUENCIA IS NULL*/ " & _
                " AND CO.FECHACOMPRA  >= @FECHA1 " & _
                "  AND CO.FECHACOMPRA <= @FECHA2 " & _
                "  AND RTRIM(CO.NUMEROTOL) = @CODIGOAGE "
        cmd.Parameters.Clear()
        AgregarParametro("@FECHA1", FECHA1)
        AgregarParametro("@FECHA2", FECHA2)
        AgregarParametro("@CODIGOAGE", codigoAge)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtFormaPago)
        Catch exc As Exception
            MsgBox(exc.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtFormaPago
    End Function

    ''' <summary>
    ''' Reads a workbook the same way as Importar, with the same missing-file and read-error
    ''' handling, except that the first sheet row is not taken as column names.
    ''' </summary>
    Public Function ImportarEXPRECIO(ByVal Libro As String, ByVal Hoja As String, ByVal Rango As String) As DataTable
        Dim objConexion As OleDbConnection
        Dim Cadena As String
        ' HDR=no makes the provider treat the first sheet row as data and name the columns F1, F2
        ' and so on, so callers address cells by these position-based names and must skip any
        ' title row themselves.
        Cadena = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Libro & ";Extended Properties=""Excel 12.0 Xml;HDR=no;"""
        objConexion = New OleDbConnection(Cadena)
        Try
            If Not System.IO.File.Exists(Libro) Then
                MsgBox("No se encontró el Libro: " & Libro, MsgBoxStyle.Critical, "Ruta no válida")
                Exit Function
            End If
        Catch ex As Exception
        End Try
        ' Selecciona  solo usando el libro de excel el nombre de la hoja 'Hoja1$'
        Dim objAdaptador As New OleDbDataAdapter("Select * " & _
                                         " From [" & Hoja & "$]", objConexion)

        ' try catch para mostrar error
        Dim objTabla As New DataTable

        Try
            objAdaptador.Fill(objTabla)
        Catch ex As Exception
            MsgBox("Error.... Verifique el Ubicación del Archivo y el Nombre de la Hoja... " & vbNewLine & "De lo Contrario comuniquese con el Administrador del Sistema..", _
                         MsgBoxStyle.Critical, "Ingreso Producto por Planilla")
        End Try
        'Cargamos la tabla del dataAdapter
        ImportarEXPRECIO = objTabla
    End Function

    ''' <summary>
    ''' Appends one named value to the shared cmd; callers clear cmd.Parameters before each
    ''' statement so that no name is declared twice. AddWithValue infers the SQL type from the .NET
    ''' type: a String goes as nvarchar text that the server converts to the column's type, for
    ''' example "1234.56" into a numeric column, and a Long goes as bigint.
    ''' </summary>
    Private Sub AgregarParametro(ByVal nombre As String, ByVal valor As Object)
        ' Only Nothing becomes an empty string; DBNull.Value is not Nothing, so it is passed
        ' through and sent as SQL NULL.
        If valor Is Nothing Then
            valor = ""
        End If
        cmd.Parameters.AddWithValue(nombre, valor)
    End Sub

End Class
