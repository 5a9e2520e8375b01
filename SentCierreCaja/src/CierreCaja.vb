' Closes a cash register and runs the checks around a closing. RealizarCierre writes one
' CAJACIERRE header and the CAJASALDO rows in a single transaction, then records an audit entry
' through the same command. VerificarCierre, ValidarRendicionCobranza and ValidarCobroFacturas
' each open their own connection, run one query with the date passed as a parameter, and answer
' True or False. RecorrerCotizacion instead hands back an open reader. Every method overwrites the
' shared sql and cnn fields, so one instance should not run two of them at the same time.
Imports System.Data.SqlClient
Imports System.Globalization

Public Class CierreCaja

#Region "Declaracion Variables Generales"
    Private ser As New BD.ABD()
    ''' <summary>
    ''' max supplies the next closing number, while sentFuncion looks up the branch and currency
    ''' descriptions for the audit entry.
    ''' </summary>
    Private max As New Funcion.Funcion
    Private sentFuncion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    Private sql As String
    Private myTrans As SqlTransaction  'declaracion de la transaccion a la BD
    Private cmd As SqlCommand
    Private ds As DataSet
    Private dr As SqlDataReader  'objeto para recoger los datos 
    Private da As SqlDataAdapter
    Private cnn As SqlConnection 'objeto conectar
#End Region

#Region "Declaracion Metodos Personalizados"
    'Variables Uso Local
    Dim strFecha As String
    Dim formato As New CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim fechaActual As Date
    ''' <summary>
    ''' RealizarCierre's loops overwrite these for each row. What they hold afterwards belongs to
    ''' the last processed row, and that is what the audit entry records.
    ''' </summary>
    Dim cotizacion1 As String, cotizacion2 As String, importe As String, moneda As String
    Dim i As Integer
#End Region

    ''' <summary>
    ''' Metodo para realizar el cierre de caja.
    ''' </summary>
    ''' <param name="numCaja">Numero de caja</param>
    ''' <param name="codCobrador">Codigo del cobrador</param>
    ''' <param name="codUsuario">Codigo del usuario</param>
    ''' <param name="codEmpresa">Codigo de la empresa</param>
    ''' <param name="fechaCierre">Fecha de cierre</param>
    ''' <param name="dtSaldo">Datatable con los saldos de cierre</param>
    ''' <returns>True, False</returns>
    Public Function RealizarCierre(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, _
                                  ByVal fechaCierre As String, ByVal dtSaldo As DataTable, ByVal codsucursal As Long) As Boolean

        ' This local command hides the cmd field. Every statement of the closing, the audit
        ' included, runs through it and its transaction.
        Dim cmd As New SqlCommand()
        cnn = Me.ser.Abrir

        Dim numCierre As Long
        ' The transaction is named "CierreCaja", and the rollback below uses the same name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")

        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' The number is taken inside the transaction, and its lock holds back another
            ' register's closing until the commit, so two closings never get the same number. It
            ' is the same for the header and all balance rows. A result of 0 becomes 1.
            numCierre = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn, myTrans)

            If numCierre = 0 Then
                numCierre = 1
            End If
            sql = ""
            ' FECAPERTURA comes from this register's highest-numbered earlier closing for the
            ' company, read before the INSERT runs. On the register's first closing the subquery
            ' yields NULL, and the opening date falls back to the closing date itself.
            Me.sql = "DECLARE @ULTIMAFECHA AS DATETIME SET @ULTIMAFECHA = (SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) FROM CAJACIERRE CC WHERE CC.NUMCIERRE = " & _
            "(SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI WHERE CCI.NUMCAJA = " & numCaja & " AND CCI.CODEMPRESA = " & codEmpresa & "))" & _
            "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA) " & _
            "VALUES(" & numCierre & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & _
            ", " & codCobrador & ", ISNULL(@ULTIMAFECHA, @FECHACIERRE), @FECHACIERRE, GETDATE()) "
            cmd.CommandText = Me.sql
            ' A Nothing date is sent as an empty string.
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))
            cmd.ExecuteNonQuery()
            ' The command is reused, so its parameters are cleared after each statement. Without
            ' this, the next statement would add a second parameter of the same name and fail.
            cmd.Parameters.Clear()

            ' There is one CAJASALDO row per dtSaldo row, all under the same numCierre.
            For Me.i = 0 To dtSaldo.Rows.Count - 1
                Me.cotizacion1 = dtSaldo.Rows(Me.i)("Cotizacion1")
                ' Dots are removed before commas become dots. For example, "6.850,25" becomes
                ' "6850,25" and then "6850.25". Doing the steps in the other order would strip the
                ' decimal point as well.
                Me.cotizacion1 = Me.cotizacion1.Replace(".", "")
                Me.cotizacion1 = Me.cotizacion1.Replace(",", ".")

                Me.cotizacion2 = dtSaldo.Rows(Me.i)("Cotizacion2")
                Me.cotizacion2 = Me.cotizacion2.Replace(".", "")
                Me.cotizacion2 = Me.cotizacion2.Replace(",", ".")

                Me.importe = dtSaldo.Rows(Me.i)("Importe")
                Me.importe = Me.importe.Replace(".", "")
                Me.importe = Me.importe.Replace(",", ".")
                Me.moneda = dtSaldo.Rows(Me.i)("CodMoneda")
                Me.sql = ""

                ' SALDOINICIAL is this currency's SALDOCIERRE on the register's latest closing
                ' other than the one just inserted. If there is no earlier closing or no row for
                ' this currency, it is 0.
                Me.sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) SET @SALDOINICIAL = ISNULL((SELECT CS.SALDOCIERRE  AS SALDOINICIAL FROM CAJASALDO CS WHERE CS.CODMONEDA = @CODMONEDA" & _
      " AND CS.NUMCIERRE = (SELECT MAX(NUMCIERRE) FROM CAJACIERRE C WHERE C.NUMCIERRE <> " & numCierre & " AND C.CODEMPRESA = " & codEmpresa & " AND C.NUMCAJA = " & numCaja & ")), 0) " & _
      "INSERT INTO CAJASALDO(NUMCIERRE, CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE) " & _
      "VALUES(" & numCierre & ", @CODMONEDA, @COTIZACION1, @COTIZACION2, @SALDOINICIAL, @IMPORTE) "

                cmd.CommandText = Me.sql
                cmd.Parameters.AddWithValue("@CODMONEDA", dtSaldo.Rows(Me.i)("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            Me.sql = ""
            ' This selects currencies whose closing balance was nonzero on the previous closing
            ' but that are absent from dtSaldo. For example, if the previous closing left currency
            ' 3 at 120 and dtSaldo lacks it, a row (numCierre, 3, rates, 120, 0) is added,
            ' carrying the balance over as the opening and closing at 0.
            Me.sql = "SELECT CS.CODMONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE  AS SALDOINICIAL FROM CAJASALDO CS WHERE CS.NUMCIERRE = (SELECT MAX(NUMCIERRE) FROM CAJACIERRE C WHERE C.NUMCIERRE <> " & numCierre & " AND C.CODEMPRESA = " & codEmpresa & " AND C.NUMCAJA = " & numCaja & ") AND CS.CODMONEDA NOT IN(SELECT CODMONEDA FROM CAJASALDO WHERE NUMCIERRE = " & numCierre & ") AND CS.SALDOCIERRE <> 0 "
            cmd.CommandText = Me.sql
            dr = cmd.ExecuteReader()
            Try
                Me.sql = ""
                ' The INSERTs are collected into one batch instead of running here. A command
                ' cannot run on the connection while this reader is open, so the batch executes
                ' only after the reader closes.
                While dr.Read()
                    ' These values get the same dot-removal and comma-to-dot swap as the dtSaldo
                    ' rows. They are then spliced into the INSERT as numeric literals.
                    Me.cotizacion1 = dr("COTIZACION1")
                    Me.cotizacion1 = Me.cotizacion1.Replace(".", "")
                    Me.cotizacion1 = Me.cotizacion1.Replace(",", ".")

                    Me.cotizacion2 = dr("COTIZACION2")
                    Me.cotizacion2 = Me.cotizacion2.Replace(".", "")
                    Me.cotizacion2 = Me.cotizacion2.Replace(",", ".")

                    Me.importe = dr("SALDOINICIAL")
                    Me.importe = Me.importe.Replace(".", "")
                    Me.importe = Me.importe.Replace(",", ".")
                    Me.sql = Me.sql + "INSERT INTO CAJASALDO(NUMCIERRE,CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE) VALUES(" & numCierre & ", " & dr("CODMONEDA") & ", " & cotizacion1 & ", " & cotizacion2 & ", " & importe & ", 0) " & vbNewLine
                    Me.moneda = dr("codmoneda")
                End While
            Catch ex As Exception
                MsgBox(ex.ToString)
                ' Rethrowing sends the error to the outer Catch, which rolls back. The Finally
                ' closes the reader first.
                Throw
            Finally
                dr.Close()
            End Try

            ' An empty batch means no currency had to be carried over.
            If Me.sql <> "" Then
                cmd.CommandText = Me.sql
                cmd.ExecuteNonQuery()
            End If

            ' The audit call receives cmd, which carries the open transaction, so it runs before
            ' the commit. The row count of dtSaldo is passed as text.
            Me.auditoria.InsertarMovimiento("Cierre de Caja", Me.sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(codsucursal), codEmpresa), "", " Cierre Nro.: " & numCierre, Me.sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", Me.moneda, codEmpresa), Me.cotizacion1, Me.cotizacion2, fechaCierre, "", "", Me.importe, CStr(dtSaldo.Rows.Count), 1, 0, 0, codUsuario, codEmpresa, cmd)

            Me.myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If the named rollback itself throws while the transaction is still tied to its
                ' connection, the method returns False without showing a message.
                Me.myTrans.Rollback("CierreCaja")
            Catch ext As Exception
                If Not Me.myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ' Whether the closing commits, rolls back or returns early, the connection is closed
            ' here.
            Me.ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Metodo para verificar el cierre de caja.
    ''' </summary>
    ''' <param name="numCaja">Numero de caja</param>
    ''' <param name="codEmpresa">Codigo de la empresa</param>
    ''' <param name="fechaCierre">Fecha de cierre</param>
    ''' <returns>True, False</returns>
    Public Function VerificarCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String) As Boolean
        Dim cmd As New SqlCommand()
        Me.sql = ""
        ' forma is spliced in as the comparison between the given date and this register's latest
        ' FECCIERRE. For example, with "<=" the result is True when the date is not after the last
        ' closing. If the register has no closings, MAX is NULL, no row matches, and the method
        ' returns False.
        Me.sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " & numCaja & " AND C.CODEMPRESA = " & codEmpresa & " AND ( CAST(@FECHACIERRE AS DATETIME) " & forma & " (SELECT MAX(CC.FECCIERRE) FROM CAJACIERRE CC " & _
          " WHERE CC.NUMCAJA = " & numCaja & " AND CC.CODEMPRESA = " & codEmpresa & " )) "
        ' dr stays Nothing if opening the connection or the query throws, which is why the Finally
        ' checks it before closing.
        Dim dr As SqlDataReader
        Try
            cnn = ser.Abrir
            cmd.Connection = Me.cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))

            dr = cmd.ExecuteReader()
            ' Only the existence of a row matters. Returning from inside Try still runs the
            ' Finally, which closes the reader and the connection.
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            Me.ser.Cerrar(cnn)

        End Try

    End Function

    ''' <summary>
    ''' Metodo para recorrer monedas con cotizaciones
    ''' </summary>
    ''' <param name="codigo_empresa">Codigo de la empresa</param>
    ''' <returns>DataReader</returns>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader
        Dim cmd As New SqlCommand()
        Me.sql = ""

        ' This gives one row per currency of the company, taken from the COTIZACION row with the
        ' latest FECHAMOVIMIENTO for that currency. Currencies without any rate are dropped by the
        ' join, and two rates sharing the latest date both appear. The date comes back as
        ' dd/mm/yyyy text, and missing factors come back as 0.
        Me.sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " & _
          "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"

        Try
            cnn = ser.Abrir
            cmd.Connection = Me.cnn
            cmd.CommandText = sql

            Dim dr As SqlDataReader
            ' The reader is returned open, so the caller must close it; closing it closes the
            ' connection. On error the connection is closed and the function returns Nothing.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            Me.ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Metodo para validar la entrega de la rendicion de cobranza en caja.
    ''' </summary>
    ''' <param name="fecha">Fecha del ultimo cierre de caja</param>
    ''' <param name="codEmpresa">Codigo de la empresa</param>
    ''' <returns>True, False</returns>
    Public Function ValidarRendicionCobranza(ByVal fecha As String, ByVal codEmpresa As Long) As Boolean
        Dim cmd As New SqlCommand()
        Me.sql = ""
        ' This counts credit-invoice entries with no CODINGRESO whose collection for this company
        ' was processed on the given date. The method returns True when at least one exists.
        Me.sql = "SELECT COUNT(*) AS CANTIDAD FROM CAJAFACTURASCREDITO C INNER JOIN COBRANZAS CO ON C.CODCOBRANZA = CO.CODCOBRANZA AND C.MON_CODMONEDA = CO.MON_CODMONEDA AND C.CODFORCOBRO = CO.CODFORCOBRO " & _
          "WHERE C.CODINGRESO IS NULL AND CO.CODEMPRESA = " & codEmpresa & " AND CO.FECHAPROCESO = CAST(@FECHA AS DATETIME) "
        Dim dr As SqlDataReader
        Try
            cnn = ser.Abrir
            cmd.Connection = Me.cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            dr = cmd.ExecuteReader()
            ' COUNT(*) always yields exactly one row, so the loop body runs once and returns from
            ' inside it.
            While dr.Read()
                If dr("CANTIDAD") > 0 Then
                    Return True
                Else
                    Return False
                End If
            End While
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            Me.ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the company has at least one sale on the given date with MODALIDADPAGO 0
    ''' and ESTADO 0 whose CODVENTA is not in CAJAFACTURASCOBRADAS. It returns False on error.
    ''' </summary>
    Public Function ValidarCobroFacturas(ByVal fecha As String, ByVal codEmpresa As Long) As Boolean
        Dim cmd As New SqlCommand()
        Me.sql = ""
        Me.sql = "SELECT COUNT(*) AS CANTIDAD FROM VENTAS V WHERE V.CODVENTA NOT IN(SELECT CODVENTA FROM CAJAFACTURASCOBRADAS) AND V.CODEMPRESA = " & codEmpresa & " AND V.FECHAVENTA = CAST(@FECHA AS DATETIME) AND V.MODALIDADPAGO = 0 " & _
          "AND V.ESTADO = 0"
        Dim dr As SqlDataReader
        Try
            cnn = ser.Abrir
            cmd.Connection = Me.cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            dr = cmd.ExecuteReader()
            While dr.Read()
                ' The single COUNT row decides the result on the loop's first pass.
                If dr("CANTIDAD") > 0 Then
                    Return True
                Else
                    Return False
                End If
            End While
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            Me.ser.Cerrar(cnn)
        End Try

    End Function

End Class
