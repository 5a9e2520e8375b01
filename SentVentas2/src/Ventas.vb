Imports BD
Imports System.Data.SqlClient
''' <summary>
''' Records, annuls, deletes and edits sales in a SQL Server database, and loads the lookup tables a
''' sales screen needs. Every write method opens the shared connection through ser and starts a
''' named transaction on it. It then runs its statements through the single shared cmd, logs an
''' audit movement with that same command, and commits, or rolls back and reports failure, closing
''' the connection in Finally. Insertar writes the sale header, its lines, stock, installments, cash
''' receipt and payment breakdown in one transaction, while eliminar and Anular remove the cash rows
''' in the reverse order. Amounts arrive as text with dots for thousands and a comma for decimals,
''' and are normalised before they are parsed or spliced into SQL.
''' </summary>
Public Class Ventas

    ''' <summary>
    ''' Supplies the lookups used beside the SQL: Descripcion_Tabla turns codes into the texts
    ''' written to the audit log, and the Validar_Tabla calls return the codes that Insertar,
    ''' eliminar and Anular need.
    ''' </summary>
    Private objFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Every write method calls InsertarMovimiento as its last step before committing, passing cmd
    ''' while cmd.Transaction still holds that method's transaction.
    ''' </summary>
    Private auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Created in the constructor. Each method opens sqlc through Abrir before touching the
    ''' database, and most close it through Cerrar in a Finally block.
    ''' </summary>
    Private ser As BD.ABD
    ''' <summary>
    ''' One connection and one command per instance, reused by every method. Each method resets
    ''' cmd.Connection, and the write methods also reset cmd.Transaction, so calls on one instance
    ''' must run one at a time.
    ''' </summary>
    Private sqlc As New SqlConnection
    Private cmd As New SqlCommand
    ''' <summary>
    ''' Transaction used by Insertar and ModificarComision. The other write methods declare a local
    ''' of the same name, which leaves this field untouched.
    ''' </summary>
    Private myTrans As SqlTransaction
    Private sql As String
    ''' <summary>
    ''' Shared reader: Insertar and ProductoSucursal reuse it, and BuscarConfiguracion hands it back
    ''' to the caller still open.
    ''' </summary>
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    ''' <summary>
    ''' Result tables for the loaders below. Each loader clears the rows of its table, fills it
    ''' again and returns the same object, so a reference kept from an earlier call shows the newest
    ''' load. Insertar's parameters with the same names shadow the payment tables declared here.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dtDetalle As New DataTable("DETALLE")
    Private dtProducto As New DataTable("PRODUCTO")
    Private dtPrioridad As New DataTable("PRIORIDAD")
    Private dtPrecio As New DataTable("PRECIO")
    Private dtFormaCobro As New DataTable("FORMACOBRO")
    Private dtCheque As New DataTable("CHEQUE")
    Private dtTarjeta As New DataTable("TARJETA")
    Private dtNotaCredito As New DataTable("NOTACREDITO")
    Private dtPresupuestoVenta As New DataTable("PRESUPUESTOVENTA")
    Private dt As New DataTable
    Private costo_promedio As String
    Private ds As DataSet
    Private strFecha As String
    ''' <summary>
    ''' Culture used by ModificarComision to format Now and parse it back into fechaActual.
    ''' </summary>
    Private formato As New Globalization.CultureInfo("es-PY", True)
    Private fecha, fechaActual As Date

    Public Sub New()
        ser = New ABD
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Float, which accept a sign, one dot as
    ''' the decimal point and an exponent, but no thousands separators. Callers therefore drop the
    ''' dots first and then turn the comma into a dot. Example: "1.234,56" becomes "1234,56", then
    ''' "1234.56", then 1234.56. An empty or non-numeric string raises FormatException, which inside
    ''' a write method leads to the rollback.
    ''' </summary>
    Private Shared Function ValorNumerico(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
    End Function


#Region " Insertar "
    ''' <summary>
    ''' Writes a complete sale in one transaction and returns its new CODVENTA, or 0 after a failure
    ''' has been shown and rolled back. Amount arguments must be text such as "1.234,56". If
    ''' detcobranza has rows, detalles needs at least one row, because its product is copied into
    ''' every installment. Payment tables are read only when modalidad is "0". In that case
    ''' dtFormaCobro needs a primary key on the line number, so that cheque, card and credit-note
    ''' rows can find their payment line.
    ''' </summary>
    Public Function Insertar(ByVal codMoneda As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal numsucursal As String, ByVal codCliente As Long, ByVal codComprobante As Integer, ByVal numVenta As String, ByVal numVentaTimbrado As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, ByVal porcendescuento As String, ByVal codvendedor As Integer, ByVal estado As Integer, ByVal tipoVenta As String, _
            ByVal detalles As DataTable, ByVal detcobranza As DataTable, _
            ByVal modalidad As String, ByVal DirEnvio As String, ByVal codigo_ip As String, ByVal numCaja As Long, _
            ByVal vuelto As String, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal dtPresupuestoVenta As DataTable, ByVal codLista As Long, ByVal codTurno As Long, ByVal nrotimbrado As String) As Long

        ' Abrir must leave sqlc open, because BeginTransaction just below needs an open
        ' connection.
        ser.Abrir(sqlc)
        Dim codigo_ultimo_registrado As Long
        Dim codigo_ultimo_insertado As Long
        Dim importeCuota As String
        Dim cantidad As String
        Dim precioVentaBruto As String
        Dim precioVentaNeto As String
        Dim precioVentaLista As String
        Dim COSTOPROMEDIO As String
        Dim costoUltimo As String
        Dim Iva As String
        Dim Desc As String
        Dim comision As String
        Dim NumComprobante As String
        Dim cotizacionCobro1 As String
        Dim cotizacionCobro2 As String
        Dim linea As Integer
        Dim i As Integer
        Dim porcentajeDev As New Decimal(100)
        Dim total As New Decimal(0)
        ' The transaction is named so that the Catch can roll it back by that name. The
        ' five-minute timeout applies to each statement sent through cmd below.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "insertarventas")
        cmd.Connection = sqlc
        cmd.CommandTimeout = 5 * 60
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' Batch that sets CODVENTA to the highest existing value plus one, then looks for a
            ' free invoice number. The sequence starts at DETPC.ULTIMO plus one for this company,
            ' branch, terminal IP, comprobante and timbrado, and the candidate is branch + IP +
            ' sequence left-padded to seven digits. While that text already exists in VENTAS for
            ' the same branch, comprobante and timbrado, the sequence goes up by one. The sale is
            ' stored with the full text as NUMVENTA and the bare sequence as NUMVENTATIMBRADO,
            ' DETPC.ULTIMO is set to the sequence used, and both results are selected back.
            sql = "DECLARE @EXISTE NUMERIC(18), @CONDICION INTEGER, @NUMEROCOMPROBANTE VARCHAR(20), @NUMEROCOMPROBANTE1 AS VARCHAR(20), @NUMORDEN NUMERIC(18), @CODIGO AS NUMERIC(18), @NUMSUCURSAL AS CHAR(3) " & _
                  "SET @CODIGO = (SELECT ISNULL(MAX(CODVENTA), 0) + 1 FROM VENTAS) " & _
                  "SET @NUMSUCURSAL = @NUMSUCURSALVENTA " & _
                  "SET @CONDICION = 10 " & _
                  "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO + 1,1) AS ULTIMO FROM DETPC D WHERE D.CODEMPRESA = " & codEmpresa & " AND D.CODSUCURSAL = " & codSucursal & " AND D.IP = @CODIGOIP AND D.CODCOMPROBANTE = " & codComprobante & " AND D.NROTIMBRADO = @NROTIMBRADO) " & _
                  "WHILE @CONDICION = 10 " & _
                  vbTab & "BEGIN " & _
                  "       SET @NUMEROCOMPROBANTE1 = @NUMSUCURSAL + @CODIGOIP + REPLICATE('0', 7 - LEN(@NUMORDEN)) + RTRIM(@NUMORDEN) " & _
                  vbTab & vbTab & "SELECT @EXISTE=ISNULL(MAX(CODVENTA),0) FROM VENTAS " & _
                  "       WHERE NUMVENTA = @NUMEROCOMPROBANTE1 " & _
                  "        AND CODSUCURSAL = " & codSucursal & _
                  "        AND CODCOMPROBANTE = " & codComprobante & _
                  "        AND NROTIMBRADO = @NROTIMBRADO" & _
                  " " & vbTab & vbTab & "IF @EXISTE = 0 " & _
                  vbTab & vbTab & vbTab & "BEGIN " & _
                  vbTab & vbTab & vbTab & vbTab & "SET @NUMEROCOMPROBANTE = @NUMEROCOMPROBANTE1 " & _
                  vbTab & vbTab & vbTab & vbTab & "SET @CONDICION = 20 " & _
                  vbTab & vbTab & vbTab & "END " & _
                  vbTab & vbTab & "ELSE " & _
                  vbTab & vbTab & vbTab & "BEGIN " & _
                  vbTab & vbTab & vbTab & vbTab & "SET @NUMORDEN = @NUMORDEN + 1 " & _
                  vbTab & vbTab & vbTab & "END " & _
                  vbTab & "END " & _
            "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, COTIZACION1, COTIZACION2, MODALIDADPAGO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA, DIRENVIO, CODLISTA, NUMCAJA, CODTURNO, NROTIMBRADO) " & _
                  "VALUES (@CODIGO," & codMoneda & ", " & codUsuario & ", " & codEmpresa & ", " & codSucursal & ", " & codCliente & ", " & codComprobante & ", @NUMEROCOMPROBANTE1, @NUMORDEN, @FECHAVENTA, @PORCENDESCUENTO, " & codvendedor & ", @TIPOVENTA, @COTIZACION1, @COTIZACION2, @MODALIDAD, @TOTALEXENTA, @TOTALGRAVADA, @TOTALIVA, @TOTALDESCUENTO, " & estado & ", GETDATE(), @DIRENVIO, " & codLista & "," & numCaja & ", " & codTurno & ", @NROTIMBRADO) " & _
                  "UPDATE DETPC SET ULTIMO =  @NUMORDEN WHERE IP = @CODIGOIP AND CODEMPRESA = " & codEmpresa & " AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codComprobante & " AND NROTIMBRADO = @NROTIMBRADO " & _
                  "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            ' Example: branch "001", IP "002" and ULTIMO 44 give sequence 45 and the candidate
            ' "0010020000045"; if that is taken, the next try is "0010020000046". @NUMSUCURSAL is
            ' CHAR(3), so a longer branch text is cut to three characters and a shorter one is
            ' padded with spaces. When DETPC has no matching row, the subquery yields NULL rather
            ' than 1, because ISNULL only acts on a returned row.
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' Null strings are replaced by empty strings, so that every parameter has a value to
            ' send.
            cmd.Parameters.AddWithValue("@NUMSUCURSALVENTA", If(numsucursal, ""))
            cmd.Parameters.AddWithValue("@CODIGOIP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@NROTIMBRADO", If(nrotimbrado, ""))
            cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
            ' Each amount is normalised before ValorNumerico: dots are removed and the comma
            ' becomes the decimal point, so "10,5" becomes 10.5. tipoVenta is parsed as it
            ' arrives, so it must already be a plain number.
            cmd.Parameters.AddWithValue("@PORCENDESCUENTO", ValorNumerico(porcendescuento.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@TIPOVENTA", ValorNumerico(tipoVenta))
            cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacion1.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacion2.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@MODALIDAD", If(modalidad, ""))
            cmd.Parameters.AddWithValue("@TOTALEXENTA", ValorNumerico(total_exenta.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@TOTALGRAVADA", ValorNumerico(total_gravada.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@TOTALIVA", ValorNumerico(total_iva.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@TOTALDESCUENTO", ValorNumerico(total_descuento.Replace(".", "").Replace(",", ".")))
            cmd.Parameters.AddWithValue("@DIRENVIO", If(DirEnvio, ""))
            ' The batch's final SELECT returns one row. CODIGO becomes the sale key used by every
            ' later insert, and NUMERO is the invoice number written to the audit log.
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                codigo_ultimo_insertado = dr.Item("CODIGO")
                NumComprobante = dr.Item("NUMERO")
                dr.Close()
            End If
            ' Cleared because the same command now runs a statement with a different parameter
            ' set.
            cmd.Parameters.Clear()

            ' Kept as SQL text because they are spliced into the INSERT below. The literal NULL
            ' stores a database null when no authorisation applies.
            Dim usuAut As String = "NULL"
            Dim usuDesc As String = "NULL"

            sql = ""
            ' Looks for an authorisation recorded for this terminal IP that carries either a
            ' discount or an authorising user. Only the first matching row is read.
            sql = " SELECT IP, USUDESCUENTO, USUAUT FROM AUTORIZACION WHERE  IP = @CODIGOIP AND (TOTALDESCUENTO > 0 OR USUAUT IS NOT NULL) "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@CODIGOIP", If(codigo_ip, ""))
            dr = cmd.ExecuteReader

            ' Errors in this authorisation block are shown and then swallowed. The sale goes on
            ' without the AUTORIZACIONDESCUENTO row instead of rolling back.
            Try

                If dr.HasRows Then
                    dr.Read()

                    ' The user columns are copied only when IP compares above zero; otherwise both
                    ' stay NULL.
                    If dr.Item("IP") > 0 Then
                        If IsDBNull(dr("USUDESCUENTO")) Then
                            usuDesc = "NULL"
                        Else
                            usuDesc = dr.Item("USUDESCUENTO")
                        End If

                        If IsDBNull(dr("USUAUT")) Then
                            usuAut = "NULL"
                        Else
                            usuAut = dr.Item("USUAUT")
                        End If
                    End If

                End If
                dr.Close()
                sql = ""
                ' Once the lookup succeeds, one row is inserted for the sale whether or not an
                ' authorisation was found. Values are spliced unquoted: sale 120 with no discount
                ' user and authorising user 7 gives VALUES(120, NULL, 7 ).
                sql = " INSERT INTO AUTORIZACIONDESCUENTO (CODVENTA, USUDESCUENTO, USUAUT) " & _
                    " VALUES(" & codigo_ultimo_insertado & ", " & usuDesc & ", " & usuAut & " ) "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dr.Close()
            End Try


            ' Clears the @CODIGOIP parameter left from the authorisation query before the per-line
            ' statements.
            cmd.Parameters.Clear()

            ' One VENTASDETALLE row per detail row, numbered by i from 0, so that
            ' DsRecorrerDetalle can return the lines in entry order. Every numeric column is read
            ' as text and normalised like the header amounts. A missing column or a DBNull in
            ' these cells makes the string conversion throw, and the whole sale rolls back.
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                precioVentaBruto = detalles.Rows(i).Item("PrecioVentaBruto")
                precioVentaBruto = precioVentaBruto.Replace(".", "")
                precioVentaBruto = precioVentaBruto.Replace(",", ".")
                precioVentaNeto = detalles.Rows(i).Item("PrecioVentaNeto")
                precioVentaNeto = precioVentaNeto.Replace(".", "")
                precioVentaNeto = precioVentaNeto.Replace(",", ".")
                precioVentaLista = detalles.Rows(i).Item("PrecioVentaLista")
                precioVentaLista = precioVentaLista.Replace(".", "")
                precioVentaLista = precioVentaLista.Replace(",", ".")
                COSTOPROMEDIO = detalles.Rows(i).Item("CostoPromedio")
                COSTOPROMEDIO = COSTOPROMEDIO.Replace(".", "")
                COSTOPROMEDIO = COSTOPROMEDIO.Replace(",", ".")
                costoUltimo = detalles.Rows(i).Item("UltimoCosto")
                costoUltimo = costoUltimo.Replace(".", "")
                costoUltimo = costoUltimo.Replace(",", ".")
                Iva = detalles.Rows(i).Item("PorIva")
                Iva = Iva.Replace(".", "")
                Iva = Iva.Replace(",", ".")
                Desc = detalles.Rows(i).Item("PorDesc")
                Desc = Desc.Replace(".", "")
                Desc = Desc.Replace(",", ".")
                comision = detalles.Rows(i).Item("COMISION")
                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")


                ' Inserts the line and moves stock for the sale's branch. An existing
                ' PRODUCTOSUCURSAL row loses the sold quantity; otherwise a row is created with
                ' the quantity negated, initial stock 0 and the sale date as the last inventory
                ' date. Example: selling 3 units with 10 on hand leaves 7, and selling 3 units of
                ' a product with no stock row leaves -3.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
                                          "SET @CODPRODUCTO = @PRODUCTO " & vbCrLf & _
                                          "SET @CODSUCURSAL = " & codSucursal & " " & vbCrLf & _
                                          "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO,COSTOULTIMO, IVA, [DESC], PORCENCOMI, LINEANUMERO) " & _
                                          "VALUES (@CODPRODUCTO, " & codigo_ultimo_insertado & ", @MONEDAPRODUCTO, @CANTIDAD, @PRECIOVENTABRUTO, @PRECIOVENTANETO, @PRECIOVENTALISTA, @COSTOPROMEDIO, @COSTOULTIMO, @IVA, @DESCUENTO, @COMISION, " & i & ")" & vbCrLf & _
                                          "IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                                          "BEGIN" & _
                                          "    UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD" & _
                                          "    WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL" & _
                                          " END " & vbCrLf & _
                                          "ELSE" & _
                                          " BEGIN" & _
                                          "    INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD," & _
                                          "    STOCKINICIAL, ULTIMOINVENTARIO,FECGRA)" & _
                                          "    VALUES(@CODPRODUCTO,@CODSUCURSAL,- @CANTIDAD, 0, @FECHAVENTA, GETDATE()) " & _
                                          "END " & vbCrLf
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                ' Product and currency codes are passed as the raw cell values; the other
                ' parameters are the parsed decimals.
                cmd.Parameters.AddWithValue("@PRODUCTO", detalles.Rows(i).Item("CodProducto"))
                cmd.Parameters.AddWithValue("@MONEDAPRODUCTO", detalles.Rows(i).Item("CodMonedaProducto"))
                cmd.Parameters.AddWithValue("@CANTIDAD", ValorNumerico(cantidad))
                cmd.Parameters.AddWithValue("@PRECIOVENTABRUTO", ValorNumerico(precioVentaBruto))
                cmd.Parameters.AddWithValue("@PRECIOVENTANETO", ValorNumerico(precioVentaNeto))
                cmd.Parameters.AddWithValue("@PRECIOVENTALISTA", ValorNumerico(precioVentaLista))
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO", ValorNumerico(COSTOPROMEDIO))
                cmd.Parameters.AddWithValue("@COSTOULTIMO", ValorNumerico(costoUltimo))
                cmd.Parameters.AddWithValue("@IVA", ValorNumerico(Iva))
                cmd.Parameters.AddWithValue("@DESCUENTO", ValorNumerico(Desc))
                cmd.Parameters.AddWithValue("@COMISION", ValorNumerico(comision))
                cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            sql = ""
            ' One FACTURACOBRAR row per installment. SALDOCUOTA starts equal to IMPORTECUOTA, so a
            ' new installment owes its full amount. After the loop, importeCuota holds the last
            ' installment's amount, and that value is what the audit entry records; with no
            ' installments it stays Nothing.
            For i = 0 To detcobranza.Rows.Count - 1
                importeCuota = detcobranza.Rows(i).Item("Importe")
                importeCuota = importeCuota.Replace(".", "")
                importeCuota = importeCuota.Replace(",", ".")
                sql = ""
                sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA, CODCLIENTE, CODPRODUCTO) " & _
                "VALUES (" & codigo_ultimo_insertado & ", @CUOTA, " & codUsuario & ", " & codEmpresa & ", @VENCIMIENTO, @IMPORTE, @IMPORTE, GETDATE(), " & codCliente & ", @PRODUCTO) "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CUOTA", detcobranza.Rows(i).Item("CUOTA"))
                cmd.Parameters.AddWithValue("@VENCIMIENTO", detcobranza.Rows(i).Item("VENCIMIENTO"))
                cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(importeCuota))
                ' Every installment takes the product of the first detail line, however many lines
                ' the sale has.
                cmd.Parameters.AddWithValue("@PRODUCTO", detalles.Rows(0).Item("CODPRODUCTO"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Only modalidad "0" records a cash receipt and its payment breakdown; any other value
            ' skips this whole block.
            If modalidad = "0" Then
                vuelto = vuelto.Replace(".", "")
                vuelto = vuelto.Replace(",", ".")
                sql = ""
                ' Creates the receipt with CODINGRESO set to the highest existing value plus one,
                ' and links it to the sale through CAJAFACTURASCOBRADAS. It then returns the new
                ' code so that the payment rows below can point at it. The change given (vuelto)
                ' is normalised like the other amounts.
                sql = "DECLARE @CODIGO NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODINGRESO),0) + 1 FROM CAJAINGRESOS )" & vbCrLf & _
                          "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION, CODTURNO) " & _
                          "VALUES(@CODIGO, 0, " & codUsuario & ", " & codEmpresa & ", " & numCaja & ", " & codMoneda & ", @COTIZACION1, @COTIZACION2, @VUELTO, @FECHAVENTA, GETDATE(), '', " & codTurno & ") " & vbCrLf & _
                          "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(@CODIGO, " & codigo_ultimo_insertado & ") " & _
                          "SELECT @CODIGO AS CODIGO "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacion1.Replace(".", "").Replace(",", ".")))
                cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacion2.Replace(".", "").Replace(",", ".")))
                cmd.Parameters.AddWithValue("@VUELTO", ValorNumerico(vuelto))
                cmd.Parameters.AddWithValue("@FECHAVENTA", fechaVenta)
                ' The final SELECT @CODIGO is read into codigo_ultimo_registrado, the receipt key
                ' that every payment row below uses.
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    codigo_ultimo_registrado = dr.Item("CODIGO")
                    dr.Close()
                End If
                cmd.Parameters.Clear()

                sql = ""
                ' One CAJAFORMACOBRO row per payment line, numbered within the receipt by the
                ' caller's LINEA value. Cheques, cards and credit notes below reuse that number as
                ' their CODFORMACOBRO, which ties each of them to its payment line.
                For i = 0 To dtFormaCobro.Rows.Count - 1

                    cotizacionCobro1 = dtFormaCobro.Rows(i).Item("cotizacion1")
                    cotizacionCobro2 = dtFormaCobro.Rows(i).Item("cotizacion2")
                    Dim importeformacobro As String = dtFormaCobro.Rows(i).Item("importeformacobro")

                    cotizacionCobro1 = cotizacionCobro1.Replace(".", "")
                    cotizacionCobro1 = cotizacionCobro1.Replace(",", ".")

                    cotizacionCobro2 = cotizacionCobro2.Replace(".", "")
                    cotizacionCobro2 = cotizacionCobro2.Replace(",", ".")

                    importeformacobro = importeformacobro.Replace(".", "")
                    importeformacobro = importeformacobro.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) " & _
                    "VALUES(@LINEA, " & codigo_ultimo_registrado & ", @CODFORCOBRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, @IMPORTE) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@LINEA", dtFormaCobro.Rows(i).Item("LINEA"))
                    cmd.Parameters.AddWithValue("@CODFORCOBRO", dtFormaCobro.Rows(i).Item("CODFORCOBRO"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", dtFormaCobro.Rows(i).Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacionCobro1))
                    cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacionCobro2))
                    cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(importeformacobro))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                sql = ""
                ' Cheque rows carry no amount, currency or rates of their own. These come from the
                ' payment line found through the cheque's linea value.
                For i = 0 To dtCheque.Rows.Count - 1
                    'PARA OBTENER LA LINEA DE LA FORMA DE COBRO DONDE SE REALIZO EL COBRO DE CHEQUE
                    Dim _drFC As DataRow

                    linea = dtCheque.Rows(i).Item("linea")
                    ' Rows.Find searches the table's primary key, so dtFormaCobro must have one on
                    ' the line column. A missing key throws, and an unmatched line leaves _drFC as
                    ' Nothing; both cases end in the rollback.
                    _drFC = dtFormaCobro.Rows.Find(linea)

                    cotizacionCobro1 = _drFC.Item("cotizacion1")
                    cotizacionCobro2 = _drFC.Item("cotizacion2")
                    Dim importeformacobro As String = _drFC.Item("importeformacobro")

                    cotizacionCobro1 = cotizacionCobro1.Replace(".", "")
                    cotizacionCobro1 = cotizacionCobro1.Replace(",", ".")

                    cotizacionCobro2 = cotizacionCobro2.Replace(".", "")
                    cotizacionCobro2 = cotizacionCobro2.Replace(",", ".")

                    importeformacobro = importeformacobro.Replace(".", "")
                    importeformacobro = importeformacobro.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) " & _
                    "VALUES(" & linea & ", " & codigo_ultimo_registrado & ", @CODBANCO, @NUMCHEQUE, @CODMONEDA, " & codSucursal & ", @CODESTADO, " & codUsuario & ", " & codEmpresa & ", @VENCIMIENTO, @IMPORTE, @COTIZACION1, @COTIZACION2, GETDATE(), @LIBRADOR) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CODBANCO", dtCheque.Rows(i).Item("CODBANCO"))
                    ' The cheque number and drawer are sent through ToString, so a DBNull cell
                    ' becomes an empty string instead of throwing.
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", dtCheque.Rows(i).Item("NUMERO").ToString)
                    cmd.Parameters.AddWithValue("@CODMONEDA", _drFC.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@CODESTADO", dtCheque.Rows(i).Item("CODESTADO"))
                    cmd.Parameters.AddWithValue("@VENCIMIENTO", dtCheque.Rows(i).Item("VENCIMIENTO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(importeformacobro))
                    cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacionCobro1))
                    cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacionCobro2))
                    cmd.Parameters.AddWithValue("@LIBRADOR", dtCheque.Rows(i).Item("LIBRADOR").ToString)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                sql = ""
                ' Card rows follow the cheque pattern: amount, currency and rates come from the
                ' matching payment line, and ESTADO starts at 0.
                For i = 0 To dtTarjeta.Rows.Count - 1
                    'PARA OBTENER LA LINEA DE LA FORMA DE COBRO DONDE SE REALIZO EL COBRO DE TARJETA
                    Dim _drFC As DataRow

                    linea = dtTarjeta.Rows(i).Item("linea")
                    _drFC = dtFormaCobro.Rows.Find(linea)

                    cotizacionCobro1 = _drFC.Item("cotizacion1")
                    cotizacionCobro2 = _drFC.Item("cotizacion2")
                    Dim importeformacobro As String = _drFC.Item("importeformacobro")

                    cotizacionCobro1 = cotizacionCobro1.Replace(".", "")
                    cotizacionCobro1 = cotizacionCobro1.Replace(",", ".")

                    cotizacionCobro2 = cotizacionCobro2.Replace(".", "")
                    cotizacionCobro2 = cotizacionCobro2.Replace(",", ".")

                    importeformacobro = importeformacobro.Replace(".", "")
                    importeformacobro = importeformacobro.Replace(",", ".")

                    sql = " "
                    sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                    "VALUES(" & linea & ", " & codigo_ultimo_registrado & ", @CODTARJETA, @NUMTARJETA, @IMPORTE, 0, @CODMONEDA, @COTIZACION1, @COTIZACION2) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CODTARJETA", dtTarjeta.Rows(i).Item("CODTARJETA"))
                    cmd.Parameters.AddWithValue("@NUMTARJETA", dtTarjeta.Rows(i).Item("NUMERO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(importeformacobro))
                    cmd.Parameters.AddWithValue("@CODMONEDA", _drFC.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacionCobro1))
                    cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacionCobro2))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                'Validando si existe el codigo de comprobante para nota de credito
                Dim codRespuestaNC As Long = objFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)
                sql = ""
                ' Credit-note rows look up their payment line the same way as cheques and cards.
                ' The note number comes from the row's NUMERO column, and ESTADO starts at 0.
                For i = 0 To dtNotaCredito.Rows.Count - 1
                    'PARA OBTENER LA LINEA DE LA FORMA DE COBRO DONDE SE REALIZO EL COBRO DE NOTA DE CREDITO
                    Dim _drFC As DataRow

                    linea = dtNotaCredito.Rows(i).Item("linea")
                    _drFC = dtFormaCobro.Rows.Find(linea)

                    'Si codRespuestaNC es Cero, es porque no existen comprobantes para nota de credito.
                    If codRespuestaNC = 0 Then
                        ' Once replaced, codRespuestaNC is no longer zero, so every later note in
                        ' this loop reuses the first note's CODFORCOBRO.
                        codRespuestaNC = _drFC.Item("CODFORCOBRO")
                    End If

                    cotizacionCobro1 = _drFC.Item("cotizacion1")
                    cotizacionCobro2 = _drFC.Item("cotizacion2")
                    Dim importeformacobro As String = _drFC.Item("importeformacobro")

                    cotizacionCobro1 = cotizacionCobro1.Replace(".", "")
                    cotizacionCobro1 = cotizacionCobro1.Replace(",", ".")

                    cotizacionCobro2 = cotizacionCobro2.Replace(".", "")
                    cotizacionCobro2 = cotizacionCobro2.Replace(",", ".")

                    importeformacobro = importeformacobro.Replace(".", "")
                    importeformacobro = importeformacobro.Replace(",", ".")

                    sql = ""
                    sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                    "VALUES(" & linea & ", " & codigo_ultimo_registrado & ", " & codRespuestaNC & ", @NUMNOTACREDITO, @IMPORTE, 0, @CODMONEDA, @COTIZACION1, @COTIZACION2) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@NUMNOTACREDITO", dtNotaCredito.Rows(i).Item("NUMERO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(importeformacobro))
                    cmd.Parameters.AddWithValue("@CODMONEDA", _drFC.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacionCobro1))
                    cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacionCobro2))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
            End If

            sql = ""
            ' Links the sale to each budget it came from. This runs for every payment mode, not
            ' only modalidad "0".
            For i = 0 To dtPresupuestoVenta.Rows.Count - 1

                sql = ""
                sql = "INSERT INTO VENTASPRESUPUESTO(CODVENTA, CODPRESUPUESTO) " & _
                    "VALUES(" & codigo_ultimo_insertado & ", @CODPRESUPUESTO)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODPRESUPUESTO", dtPresupuestoVenta.Rows(i).Item("CODPRESUPUESTOVENTA"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            'INSERTANDO DATOS DE AUDITORIA.
            auditoria.InsertarMovimiento("Ventas", objFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), objFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", NumComprobante, objFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, "CLIENTE : " & objFuncion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), importeCuota, detalles.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' Commit comes only after the audit call has returned.
            myTrans.Commit()
        Catch excepcion As Exception
            ' Every failure above lands here: the error is shown, the named transaction is rolled
            ' back, and the method returns 0 whether or not the rollback itself throws a
            ' SqlException. Finally still closes the connection.
            MsgBox(excepcion.ToString)
            Try
                myTrans.Rollback("insertarventas")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Reached only after a commit.
        Return codigo_ultimo_insertado
    End Function
#End Region

    ''' <summary>
    ''' Deletes a sale outright, together with its cash receipt, payment details, installments and
    ''' budget links, in one transaction. Returns True on commit and False after a rollback. Unlike
    ''' Anular, it does not put stock back into PRODUCTOSUCURSAL. importes is normalised only for
    ''' the audit entry.
    ''' </summary>
    Function eliminar(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal Usucodigo As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codcomprobante As Long, ByVal codmoneda As Long, ByVal codcliente As Long, ByVal importes As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal anulado As Long, ByVal fechaventa As String, ByVal ModalidadPago As Long) As Boolean

        importes = importes.Replace(".", "")
        importes = importes.Replace(",", ".")

        ser.Abrir(sqlc)

        Dim cod_ingreso As Long
        Dim myTrans As SqlTransaction
        ' A local transaction that shadows the field, named so that the Catch can roll it back by
        ' name.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "Comprobanteventas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' Finds the cash receipt code linked to this sale; every cash-table delete below is
            ' filtered by it.
            cod_ingreso = objFuncion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)
            sql = ""
            ' Payment detail tables go first, then CAJAFORMACOBRO, then the link to the sale, and
            ' finally the receipt header. This is the reverse of the order in which Insertar
            ' writes them.
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Installments are deleted only for ModalidadPago 1, and only when the caller passed
            ' installment rows.
            If ModalidadPago = 1 Then
                If detcobranza.Rows.Count > 0 Then
                    sql = ""
                    sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End If
            End If

            sql = ""
            ' Budget links, then lines, then the header go last, after every other row that refers
            ' to the sale by CODVENTA.
            sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ventasdetalle WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ventas WHERE codventa = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'INSERTANDO DATOS DE AUDITORIA.
            auditoria.InsertarMovimiento("Ventas", objFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), objFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & "  ", numero, objFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechaventa, Now.ToShortDateString, "CLIENTE : " & objFuncion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codcliente, codempresa), importes, detalles.Rows.Count, 0, 0, 1, Usucodigo, codempresa, cmd)

            ' The audit movement has already been logged on cmd before this commit.
            myTrans.Commit()
            Return True
        Catch excepcion As Exception
            MsgBox(excepcion.ToString)
            Try
                ' After the rollback, it sends deletes for this sale's rows in VENTASDETALLE_ELI
                ' and VENTAS_ELI on the same command. The method returns False in either case.
                myTrans.Rollback("Comprobanteventas")

                sql = ""
                sql = "DELETE FROM VENTASDETALLE_ELI WHERE CODVENTA = " & cod_venta & " " & vbCrLf & _
                "DELETE FROM VENTAS_ELI WHERE CODVENTA = " & cod_venta & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Annuls a sale but keeps its record. In one transaction it removes the cash receipt and its
    ''' payment details, puts the sold quantities back into branch stock, deletes installments and
    ''' budget links, and sets ESTADO to 1. Returns True on commit and False after a rollback.
    ''' </summary>
    Function Anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal codCliente As Long, ByVal clientes As String, ByVal importes As String, ByVal codusuario As Long) As Boolean
        ser.Abrir(sqlc)
        Dim cod_ingreso As Long
        Dim cantidad As String
        Dim i As Integer
        Dim myTrans As SqlTransaction
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "AnularVentas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' Same cash-side deletes as eliminar, with detail rows removed before the receipt
            ' header.
            cod_ingreso = objFuncion.Validar_Tabla_Sin_Empresa("CODINGRESO", "CAJAFACTURASCOBRADAS", "CODVENTA", cod_venta)
            sql = ""
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & cod_ingreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            sql = ""
            ' Builds one batch with an UPDATE per line that adds the sold quantity back. For
            ' example, lines of 3 and "2,5" units give CANTIDAD + 3 and CANTIDAD + 2.5 for their
            ' products. Only existing stock rows change; none are created. The column names
            ' "cantidad" and "Codproducto" match DataRow columns regardless of case.
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                sql = sql & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + " & cantidad & _
                " WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " " & vbCrLf
            Next

            ' The whole batch runs in one call. With no detail lines its text is empty, and
            ' ADO.NET refuses to run an empty command by throwing, which sends the annulment to
            ' the rollback.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            ' Installments are removed whenever rows were passed, regardless of payment mode,
            ' unlike in eliminar.
            If detcobranza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            sql = ""
            sql = "DELETE FROM VENTASPRESUPUESTO WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' The header stays in VENTAS with ESTADO 1, so the invoice number remains on record.
            sql = "UPDATE VENTAS SET ESTADO = 1 WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'INSERTANDO DATOS DE AUDITORIA.
            auditoria.InsertarMovimiento("Ventas", objFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), objFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ANULACIÓN DE FACTURAS. ", numero, objFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "ANULACIÓN DE FACTURAS DEL CLIENTE : " & clientes, importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True
        Catch excepcion As Exception
            MsgBox(excepcion.ToString)
            Try
                myTrans.Rollback("AnularVentas")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Changes either the sale date (tipo 0) or the seller (tipo 1) of one sale, and logs which
    ''' field changed. Returns True on commit; on failure it rolls back without showing a message
    ''' and returns False.
    ''' </summary>
    Function CambiarDatos(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal clientes As String, ByVal importes As String, ByVal codusuario As Long, ByVal vendedor As Long, ByVal fechanueva As String, ByVal vendedornuevo As Long, ByVal tipo As Integer) As Boolean

        ser.Abrir(sqlc)
        Dim campo As String
        Dim myTrans As SqlTransaction
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "Cambiar")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' Any other tipo leaves the text empty, so ExecuteNonQuery throws and the method
            ' returns False.
            If tipo = 0 Then
                sql = "UPDATE VENTAS SET FECHAVENTA = @FECHANUEVA WHERE CODVENTA = " & cod_venta & " "
                cmd.Parameters.Clear()
                ' The date arrives as text and is sent as a string parameter, so SQL Server
                ' converts it to FECHAVENTA using the session's date format.
                cmd.Parameters.AddWithValue("@FECHANUEVA", If(fechanueva, ""))
            ElseIf tipo = 1 Then
                sql = "UPDATE VENTAS SET CODVENDEDOR = " & vendedornuevo & " WHERE CODVENTA = " & cod_venta & " "
            End If
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit label treats every tipo other than 0 as a seller change.
            If tipo = 0 Then
                campo = "FECHA"
            Else
                campo = "VENDEDOR"
            End If
            'INSERTANDO DATOS DE AUDITORIA.
            auditoria.InsertarMovimiento("Ventas", objFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), objFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " CAMBIO DE DATOS EN LA FACTURA - TIPO " & campo & " ", numero, objFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "CAMBIO DE DATOS DE FACTURAS DEL CLIENTE : " & clientes, importes, 0, 0, 0, 1, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True

        Catch excepcion As Exception
            Try
                myTrans.Rollback("Cambiar")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

#Region "DataSets"
    ''' <summary>
    ''' Lists every sale code of a company. Errors are swallowed and leave the table empty, so an
    ''' empty result does not tell a company without sales apart from a failed read.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODVENTA AS CODVENTA FROM VENTAS WHERE CODEMPRESA = " & codigo_empresa & " /*AND ESTADO <> 5*/ "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Me.dtCodigo
    End Function


    ''' <summary>
    ''' Loads one sale's header with the client, seller, currency, branch, comprobante and
    ''' price-list texts, plus its receipt's change and total collected. Because those joins are
    ''' INNER, a sale missing any of those rows, or with a null CODLISTA, returns nothing.
    ''' FECHAVENTA comes back as dd/mm/yyyy text (style 103).
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable
        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()

        sql = ""
        ' IMPORTECOBRO converts each payment into the receipt's currency: the sum of IMPORTE ×
        ' COTIZACION1, divided by the receipt's COTIZACION1. Example: 100 at rate 7000 plus 50000
        ' at rate 1, on a receipt at rate 1, gives 750000. A sale with no receipt gets 0 for this
        ' and for VUELTO through ISNULL.
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, " & _
        "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & _
        "V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, V.TOTALDESCUENTO, " & _
        "V.COTIZACION1, V.COTIZACION2, V.NUMVENTA,ISNULL(RTRIM(V.NUMVENTATIMBRADO),'') AS NUMVENTATIMBRADO, V.FECGRA, V.TIPOVENTA, " & _
        "V.MODALIDADPAGO, V.CODVENDEDOR, RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, " & _
        "RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
        "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
        "V.PORCENTAJEDESCUENTO, V.ESTADO, ISNULL(RTRIM(V.DIRENVIO), '') AS DIRENVIO, " & _
        "ISNULL((SELECT SUM(CFC.IMPORTE * CFC.COTIZACION1) / CI.COTIZACION1 " & _
        "FROM CAJAFORMACOBRO CFC WHERE CFC.CODINGRESO = CI.CODINGRESO), 0) AS IMPORTECOBRO, " & _
        "ISNULL(CI.VUELTO, 0) AS VUELTO, ISNULL(RTRIM(TL.NUMLISTA),'') AS NUMLISTA, " & _
        "ISNULL(V.CODLISTA,0) AS CODLISTA, ISNULL(RTRIM(TL.DESLISTA),'') AS DESLISTA " & _
        "FROM VENTAS V INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & _
        "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
        "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & _
        "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
        "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO " & _
        "INNER JOIN TIPOLISTA TL ON V.CODLISTA = TL.CODLISTA " & _
        "LEFT OUTER JOIN CAJAFACTURASCOBRADAS CF ON V.CODVENTA = CF.CODVENTA " & _
        "LEFT OUTER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO " & _
        "WHERE V.CODVENTA = " & codigo_de_busqueda & " /*AND V.ESTADO <> 5*/"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' tipo 0 reads a sale's lines in LINEANUMERO order, which is the order Insertar numbered them.
    ''' Any other tipo reads a budget's lines, renaming DESCUENTO to DESC and setting COSTOPROMEDIO
    ''' to 0, so the rows resemble sale lines for the caller.
    ''' </summary>
    Public Function DsRecorrerDetalle(ByVal codigo As Long, Optional ByVal tipo As Integer = 0) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        If tipo = 0 Then
            sql = "SELECT V.CODVENTA, V.CODPRODUCTO, V.CANTIDADVENTA AS CANTIDAD, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
          "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, " & _
          "I.COHEFICIENTE, " & _
          "V.CODSUCURSAL AS CODSUCURSAL, " & _
          "ISNULL(CL.CLIENTEEXENTO,0) AS CLIENTEEXENTO " & _
          "FROM VENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & _
          "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
          "INNER JOIN VENTAS VE ON V.CODVENTA = VE.CODVENTA " & _
          "INNER JOIN CLIENTES CL ON VE.CODCLIENTE = CL.CODCLIENTE " & _
          "WHERE V.CODVENTA = " & codigo & " ORDER BY V.LINEANUMERO"

        Else
            sql = "SELECT PRE.CODPRESUPUESTO, PRE.CODPRODUCTO, PRE.CANTIDAD AS CANTIDAD, " & _
                    "0 AS COSTOPROMEDIO, PRE.PRECIOVENTABRUTO, PRE.PRECIOVENTANETO, PRE.PRECIOVENTALISTA, " & _
                    "PRE.COSTOULTIMO, PRE.IVA, PRE.DESCUENTO AS 'DESC', PRE.PORCENCOMI, " & _
                    "PREV.CODMONEDA AS MONEDAPRESUPUESTO, PREV.COTIZACION1 AS COTIZACION, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
                    "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, CL.CLIENTEEXENTO " & _
                    "FROM PRESUPUESTOVENTASDETALLE PRE INNER JOIN PRODUCTOS P ON PRE.CODPRODUCTO = P.CODPRODUCTO " & _
                    "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
                    "INNER JOIN PRESUPUESTOVENTAS PREV ON PRE.CODPRESUPUESTO = PREV.CODPRESUPUESTO " & _
                    "INNER JOIN CLIENTES CL ON PREV.CODCLIENTE = CL.CODCLIENTE " & _
                    "WHERE PRE.CODPRESUPUESTO = " & codigo & " ORDER BY PRE.LINEANUMERO"

        End If

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            ' Fill adds any columns the table lacks, and Rows.Clear keeps existing columns. After
            ' both kinds have been loaded, the shared table therefore carries both column sets,
            ' with nulls wherever a query supplied no value.
            da.Fill(dtDetalle)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Me.dtDetalle
    End Function

    ''' <summary>
    ''' Payment lines of one receipt in CODFORMACOBRO order, with payment type and currency codes
    ''' for display. The column names match what Insertar reads from its own payment table.
    ''' </summary>
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtFormaCobro.Rows.Clear()
        sql = ""
        sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, " & _
        "FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, FC.IMPORTE AS IMPORTEFORMACOBRO, " & _
        "COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 " & _
        "FROM CAJAFORMACOBRO FC INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " & _
        "INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & _
        "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtFormaCobro)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtFormaCobro
    End Function

    ''' <summary>
    ''' Cheques of one receipt, with bank texts and the due date as dd/mm/yyyy text. CODFORMACOBRO
    ''' ties each cheque to its payment line.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtCheque.Rows.Clear()
        sql = ""
        sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO)AS DESBANCO, " & _
        "RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, C.CODESTADO AS CODESTADO, RTRIM(C.LIBRADOR) AS LIBRADOR," & _
        "CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO FROM CAJACHEQUESRECIBIDOS C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
        "WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCheque)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCheque
    End Function

    ''' <summary>
    ''' Card payments of one receipt with the card type description, linked to their payment line by
    ''' CODFORMACOBRO.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)
        dtTarjeta.Rows.Clear()
        sql = ""
        sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, RTRIM(T.DESTARJETA) AS DESTARJETA, " & _
        "RTRIM(CT.NUMTARJETA) AS NUMTARJETA FROM CAJATARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & _
        "WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtTarjeta)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtTarjeta
    End Function

    ''' <summary>
    ''' Credit notes used as payment in one receipt; only the payment line and the note number are
    ''' returned.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As DataTable

        ser.Abrir(sqlc)
        dtNotaCredito.Rows.Clear()
        sql = ""
        sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO FROM CAJANOTACREDITO NC WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtNotaCredito)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtNotaCredito
    End Function

    ''' <summary>
    ''' Builds a new table on each call instead of reusing a field, so earlier results are
    ''' unaffected. The columns CUOTA, IMPORTE and VENCIMIENTO match what Insertar reads from
    ''' detcobranza. With no Catch, a failed query reaches the caller after Finally closes the
    ''' connection.
    ''' </summary>
    Public Function DsRecorrerCuotas(ByVal codigo_venta As Long) As DataTable
        Dim dt As New DataTable("COBRANZA")
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, F.FECHAVCTO AS VENCIMIENTO, F.FECGRA " & _
        "FROM FACTURACOBRAR F WHERE F.CODVENTA = " & codigo_venta & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Finally
            ser.Cerrar(sqlc)

        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Budgets linked to a sale, with their comprobante abbreviation and number, sorted by those
    ''' two.
    ''' </summary>
    Public Function DsRecorrerPresupuestoVenta(ByVal codigo As Long) As DataTable
        ser.Abrir(sqlc)
        dtPresupuestoVenta.Rows.Clear()
        sql = ""
        sql = "SELECT P.CODPRESUPUESTO, " & _
              "T.CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, " & _
              "P.NUMPRESUPUESTO " & _
              "FROM VENTASPRESUPUESTO VP INNER JOIN PRESUPUESTOVENTAS P ON VP.CODPRESUPUESTO = P.CODPRESUPUESTO " & _
              "INNER JOIN TIPOCOMPROBANTE T ON P.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
              "WHERE VP.CODVENTA = " & codigo & " ORDER BY COMPROBANTE, NUMPRESUPUESTO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPresupuestoVenta)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Me.dtPresupuestoVenta
    End Function


    ''' <summary>
    ''' One product's description, currency, discount percentage, costs and VAT rate. The inner join
    ''' on DESCUENTOPRODUCTO means a product without a matching discount row returns nothing.
    ''' COSTOPP falls back to 0.
    ''' </summary>
    Public Function ProductoDatos(ByVal codigoProducto As Long) As DataTable
        ser.Abrir(sqlc)
        dtProducto.Rows.Clear()
        sql = ""
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, " & _
        "PORCENTAJEDESCUENTO, COSTOANTERIOR, ULTIMOCOSTO, ISNULL(COSTOPP, 0) AS COSTOPP, I.PORCENTAJEIVA, I.COHEFICIENTE " & _
        "FROM PRODUCTOS P INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        "INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO WHERE CODPRODUCTO = " & codigoProducto & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtProducto)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtProducto
    End Function

    ''' <summary>
    ''' Generic loader. The code, number and description columns and the table name are spliced in
    ''' as given, and only the company's rows with ORDEN = 1 are returned. The number and
    ''' description columns come back trimmed under their own names.
    ''' </summary>
    Public Function OrdenPrioridad(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long) As DataTable
        ser.Abrir(sqlc)
        dtPrioridad.Rows.Clear()
        sql = ""
        sql = "SELECT " & campo_Cod & " , RTRIM(" & campo_Num & ") AS " & campo_Num & " , RTRIM(" & campo_Des & ") AS  " & campo_Des & " " & _
        " FROM " & nombre_tabla & " " & _
        " WHERE CODEMPRESA = " & valor_empresa & " " & _
        " AND ORDEN = 1"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPrioridad)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPrioridad
    End Function

    ''' <summary>
    ''' Price rows of a product for a company. With a branch code the query also filters by branch
    ''' and includes CODLISTA; branch 0 returns prices from all branches without that column.
    ''' </summary>
    Public Function ProductoPrecio(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataTable
        ser.Abrir(sqlc)
        dtPrecio.Rows.Clear()
        sql = ""
        If codigo_sucursal <> 0 Then
            sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9) " & _
                  "SET @EMPRE = " & codigo_empresa & " " & _
                  "SET @SUCU = " & codigo_sucursal & " " & _
                  "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, " & _
                  "PR.CODLISTA, PR.PRECIOVENTA AS PRECIOVENTA FROM PRECIO PR " & _
                  "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE " & _
                  "AND PR.CODSUCURSAL = @SUCU"
        Else
            sql = "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, " & _
                  "PR.PRECIOVENTA AS PRECIOVENTA FROM PRECIO PR " & _
                  "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = " & codigo_empresa & " "
        End If
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPrecio)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPrecio
    End Function

    ''' <summary>
    ''' Current stock of a product in one branch. No matching row and any error both give 0, so a 0
    ''' does not tell an empty shelf apart from a failed read.
    ''' </summary>
    Public Function ProductoSucursal(ByVal codigoProducto As Long, ByVal codigoSucursal As Long) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & codigoProducto & " " & _
               "AND PS.CODSUCURSAL = " & codigoSucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                ProductoSucursal = dr.Item("CANTIDAD")
            Else
                ProductoSucursal = 0
            End If
        Catch ex As Exception
            ProductoSucursal = 0
        Finally
            If Not dr Is Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return ProductoSucursal

    End Function

    ''' <summary>
    ''' Branches where the product has non-zero stock, with their location. Failures fall through,
    ''' and the function returns Nothing.
    ''' </summary>
    Public Function Existencia_total_Producto(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long) As DataSet

        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, S.DESSUCURSAL, ISNULL(PS.CANTIDAD,0) AS CANTIDAD, ISNULL(PS.UBICACION,'') AS UBICACION FROM PRODUCTOSUCURSAL PS, SUCURSAL S " & _
        "WHERE PS.CODSUCURSAL = S.CODSUCURSAL " & _
        "AND PS.CODPRODUCTO = " & codigo_de_producto & " AND PS.CANTIDAD<>0 "
        Try
            da = New SqlClient.SqlDataAdapter(sql, sqlc)
            ds = New DataSet
            da.Fill(ds)
            Return ds
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Gathers everything shown for a product: codes, texts of each related table scoped to the
    ''' company, and account codes. It also returns the price for the given branch, price list and
    ''' currency whose priority has ORDEN 1, or 0 when there is none. The LEFT JOIN to PRECIO yields
    ''' one row per price row of the product, each repeating the same PRECIOVENTA. If more than one
    ''' price matches the subquery, SQL Server raises an error and Fill throws.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long, ByVal codigo_tipolista As Long, ByVal codigo_moneda As Long) As DataSet
        ser.Abrir(sqlc)
        sql = ""
        sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9), @TIPOLI NUMERIC(9), @MONEDAVENTA NUMERIC(9) " & _
        "SET @EMPRE = " & codigo_empresa & " " & _
        "SET @SUCU = " & codigo_sucursal & _
        " SET @TIPOLI = " & codigo_tipolista & _
        " SET @MONEDAVENTA = " & codigo_moneda & _
        " SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, P.CODIVA, P.CODMEDIDA, P.CODMONEDA, " & _
        "P.CODESTADOPRODUCTO, ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , " & _
        "ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
        "P.COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, ISNULL(P.COMISION,0) AS COMISION, " & _
        "ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, P.PRODUCTOACTIVO, ISNULL(P.COSTOPP,0) AS COSTOPP, " & _
        "ISNULL(TL.CODLISTA,0) AS CODLISTA, ISNULL(RTRIM(TL.NUMLISTA),'') AS NUMLISTA, ISNULL(RTRIM(TL.DESLISTA),'') DESLISTA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & _
        "ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " & _
        "ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & _
        "ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO, " & _
        "ISNULL((SELECT ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR, PRECIOPRIORIDAD PP WHERE P.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE AND PR.CODSUCURSAL = @SUCU AND PR.CODLISTA = @TIPOLI AND PR.CODMONEDA = @MONEDAVENTA AND PR.CODPRIORIDAD = PP.CODPRIORIDAD AND PP.ORDEN = 1),0) AS PRECIOVENTA " & _
        "FROM PRODUCTOS P LEFT OUTER JOIN PRECIO PR ON PR.CODPRODUCTO = P.CODPRODUCTO LEFT OUTER JOIN TIPOLISTA TL ON PR.CODLISTA = TL.CODLISTA " & _
        "WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""
        ' There is no Catch, so a query error reaches the caller after Finally closes the
        ' connection.
        da = New SqlDataAdapter(sql, sqlc)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' All price rows of a product for a company, across branches. The select lists CODLISTA twice,
    ''' so the filled table holds CODLISTA and CODLISTA1, the second with nulls shown as 0. On error
    ''' the message is shown and the function returns Nothing.
    ''' </summary>
    Public Function Producto_Precio(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataSet
        ser.Abrir(sqlc)
        sql = ""
        sql = "DECLARE @empre numeric(9), @sucu numeric(9) " & _
        "set @empre = " & codigo_empresa & " " & _
        "set @sucu = " & codigo_sucursal & " " & _
        "SELECT PR.CODPRODUCTO, PR.CODLISTA, PR.CODPRIORIDAD, PR.CODMONEDA, ISNULL(PR.CODLISTA,0) AS CODLISTA, ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA " & _
        "FROM PRECIO PR " & _
        "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE "
        Try
            da = New SqlClient.SqlDataAdapter(sql, sqlc)
            ds = New DataSet
            da.Fill(ds)
            ser.Cerrar(sqlc)
            Return ds
        Catch excepcion As Exception
            MsgBox(excepcion.ToString)
        Finally

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Stores a sale's commission average in VENTAS.PROMEDIOCOMISION and logs it, in one
    ''' transaction. importes is normalised and spliced, so "12,5" becomes PROMEDIOCOMISION = 12.5.
    ''' Returns True on commit, or False after a rollback that shows no message.
    ''' </summary>
    Function ActualizaPromedioComision(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal codCliente As Long, ByVal clientes As String, ByVal importes As String, ByVal codusuario As Long) As Boolean
        ser.Abrir(sqlc)
        Dim myTrans As SqlTransaction
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "ActualizaPromedioComision")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            importes = importes.Replace(".", "")
            importes = importes.Replace(",", ".")
            'cambiando los valores calculados para la ventas.............................
            sql = ""
            sql = "UPDATE VENTAS SET PROMEDIOCOMISION = " & importes & " WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'INSERTANDO DATOS DE AUDITORIA.
            auditoria.InsertarMovimiento("Ventas", objFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), objFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ACTUALIZA PROMEDIO COMISION. ", numero, objFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "ACTUALIZA PROMEDIO COMISION : ", importes, detalles.Rows.Count, 0, 0, 0, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True
        Catch excepcion As Exception
            Try
                myTrans.Rollback("ActualizaPromedioComision")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the commission percentage of each sale line and logs the change. Lines are matched
    ''' by sale and product, so when a product appears on several lines, every one of them ends with
    ''' the value from the last detail row for that product. Returns True on commit, or False after
    ''' a rollback that shows no message.
    ''' </summary>
    Public Function ModificarComision(ByVal cod_venta As Long, ByVal codMoneda As Long, ByVal codUsuario As _
    Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codCliente As Long, ByVal _
    codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, _
    ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal _
    total_gravada As String, ByVal total_iva As String, ByVal total_descuento As String, _
    ByVal porcendescuento As String, ByVal codvendedor As Integer, ByVal estado As Integer, _
    ByVal tipoVenta As String, ByVal detalles As DataTable, ByVal detcobranza As DataTable, _
    ByVal modalidad As String, ByVal codigo_ip As String, ByVal tipoprecio As Integer, ByVal direnvio As String, ByVal codigo_ip2 As String, ByVal codCompro As Integer, ByVal comisionprofesional As String, ByVal codClienteprofesional As String, ByVal codruta As Long, ByVal codcondicion As Long, ByVal codlista As Long, ByVal codchofer As Long, ByVal numSucursal As Integer, ByVal promedioComision As String, ByVal numSucursalPertenece As String, Optional ByVal codpresupuesto As Long = 0) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "Comisionventas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        ' Formats Now with the es-PY culture and parses it back, storing the result in fechaActual
        ' and, as text, in strFecha.
        fechaActual = Date.Parse(Now.ToString(formato), formato)
        strFecha = fechaActual
        Try
            Dim comision As String
            Dim i As Integer
            For i = 0 To detalles.Rows.Count - 1
                comision = detalles.Rows(i).Item("COMISION")

                comision = comision.Replace(".", "")
                comision = comision.Replace(",", ".")

                'cambiando los valores calculados para la ventas.............................
                sql = ""
                ' The commission text is normalised and spliced, so "2,5" gives PORCENCOMI = 2.5.
                sql = "UPDATE VENTASDETALLE SET PORCENCOMI = " & comision & " " & _
                "WHERE CODVENTA = " & cod_venta & " AND CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & "  "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            'INSERTANDO DATOS DE AUDITORIA.

            auditoria.InsertarMovimiento("Ventas - Actualización de Comisión", objFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), objFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numVenta, objFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, "CLIENTE : " & objFuncion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", codCliente, codEmpresa), 0, detalles.Rows.Count, 0, 1, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True
        Catch excepcion As Exception
            Try
                myTrans.Rollback("Comisionventas")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Returns an open reader over the company's sales settings, with nulls read as 0. The
    ''' connection stays open so the caller can read it; only an error closes the connection here,
    ''' and the function then returns Nothing.
    ''' </summary>
    Public Function BuscarConfiguracion(ByVal Codigo_Empresa As Long) As SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT V.CODCONFIG, V.CODEMPRESA, isnull(V.VENCIMIENTOFACTURA, 0) as VENCIMIENTOFACTURA, " & _
        " isnull(V.PORCIENTODESCUENTO, 0) as PORCIENTODESCUENTO, " & _
        " isnull(V.CONTROLLIMITE, 0) as CONTROLLIMITE, " & _
        " isnull(V.MODIFICAPRECIO, 0) as MODIFICAPRECIO, " & _
        " isnull(V.STOCKNEGATIVO, 0) as STOCKNEGATIVO " & _
        " FROM VENTASCONFIG V WHERE V.CODEMPRESA = " & Codigo_Empresa & ""
        Try
            ' Replaces the shared cmd with a new command; later methods reuse this object after
            ' setting its connection.
            cmd = New SqlCommand(sql, sqlc)
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            ser.Cerrar(sqlc)
        Finally

        End Try
    End Function

End Class
