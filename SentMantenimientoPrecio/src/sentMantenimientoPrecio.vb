' Maintains the PRECIO table of product prices by branch, list, currency and company, and reads
' product and price data for display. Insertar and Modificar open a transaction on the main
' connection and build one multi-statement SQL batch. The batch writes the edited price and
' recalculates prices for lists whose base is the edited list, and for those lists' own
' dependents. It runs in a single ExecuteNonQuery, then an audit row is written through the same
' command, and the work is committed or rolled back. The dependency lookups run on two separate
' connections while the batch is still being built. Connections, commands, readers and result
' tables are instance fields reused across calls, so one instance should serve one call at a time.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Imports SentAuditoria
''' <summary>
''' Every public method opens the connection it uses through ser.Abrir before touching it and
''' releases it with ser.Cerrar in a Finally block.
''' </summary>
Public Class sentMantenimientoPrecio


    Private funcion As New Funcion.Funcion
    Private Auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Auditoria.InsertarTabla is handed cmd after the price statements have run, when cmd still
    ''' carries the open transaction of the calling method.
    ''' </summary>
    Private ser As New BD.ABD

    ''' <summary>
    ''' sqlc carries the transactional writes and the plain reads, sqlc1 serves only
    ''' RetornaCodListaDependientes and sqlc2 only VerificaExistencia. Both lookups are called while
    ''' sqlc has a pending transaction, and SqlClient rejects a command on that connection that is
    ''' not enlisted in it.
    ''' </summary>
    Private sqlc, sqlc1, sqlc2 As SqlConnection
    ''' <summary>
    ''' cmd holds the parameters of the batch being built, so the lookups use cmd1 and cmd2 and
    ''' leave cmd's parameters and text untouched.
    ''' </summary>
    Private cmd, cmd1, cmd2 As SqlCommand
    Private myTrans As SqlTransaction
    ''' <summary>
    ''' sql accumulates the batch across the dependency loops; the lookups write sql1 and sql2 so
    ''' they never overwrite it mid-loop.
    ''' </summary>
    Private sql, sql1, sql2 As String
    ''' <summary>
    ''' These tables are returned by reference and cleared at the start of the next call, so a
    ''' caller still holding an earlier result sees it replaced.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")

    Private dr As SqlDataReader
    ''' <summary>
    ''' Every fill in the class assigns a new adapter to this one field.
    ''' </summary>
    Private da As SqlDataAdapter
    Private ds As DataSet
    ''' <summary>
    ''' Filled by CargarPrecio; RetornaCodListaDependientes and VerificaExistencia declare local
    ''' tables of the same name that hide it.
    ''' </summary>
    Private dt As New DataTable("RESULTADO")


    ''' <summary>
    ''' Only creates the objects; no connection is opened until a method calls ser.Abrir.
    ''' </summary>
    Public Sub New()
        cmd = New SqlCommand
        cmd1 = New SqlCommand
        cmd2 = New SqlCommand
        sqlc = New SqlConnection
        sqlc1 = New SqlConnection
        sqlc2 = New SqlConnection
    End Sub

    ''' <summary>
    ''' Inserts the price for CodLista and cascades derived prices to dependent lists in one
    ''' transaction. Returns True after commit, or False after any failure and rollback.
    ''' </summary>
    Public Function Insertar(ByVal CodProducto As Long, ByVal CodLista As Long, _
    ByVal CodMoneda As Long, ByVal CodPrioridad As Long, _
    ByVal Codigo_Sucursal As Long, ByVal PrecioVenta As String, ByVal CodListabase As String, ByVal porcentaje As String, ByVal redondeo As String, _
    ByVal Codigo_Usuario As Long, ByVal Codigo_Empresa As Long, ByVal estado As Integer) As Boolean


        Dim PrecioVentaComa As String
        ' PrecioVenta arrives with "." as thousands separator and "," as decimal separator. For
        ' example "1.234,56" becomes "1234.56" for the @precioventa parameter.
        PrecioVentaComa = PrecioVenta
        PrecioVentaComa = PrecioVentaComa.Replace(".", "")
        PrecioVentaComa = PrecioVentaComa.Replace(",", ".")

        ' "0" means the price has no base list. The marker is turned into DBNull when the
        ' parameter is added below.
        If CodListabase = "0" Then
            CodListabase = "NULL"
        End If

        ser.Abrir(sqlc)
        ' The name given here is the one passed to Rollback in the Catch block.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans


        Try
            sql = ""

            ' Key values are concatenated as numbers, and CODTIPOCLIENTE is fixed at 1. Price,
            ' base list, percentage and rounding go through parameters.
            sql = " INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODTIPOCLIENTE, " & _
            "CODMONEDA,CODEMPRESA, PRECIOVENTA,CODPRIORIDAD,CODLISTABASE,PORCENTAJE," & _
            "REDONDEO,CODUSUARIO, FECGRA,ESTADO) " & vbCrLf & _
            " VALUES (" & CodProducto & ", " & Codigo_Sucursal & ", " & CodLista & ",1,  " & CodMoneda & ", " & _
            Codigo_Empresa & ", @precioventa, " & CodPrioridad & ", " & _
            "@codlistabase, @porcentaje, @redondeo," & Codigo_Usuario & ", GETDATE (),"

            ' The trailing line break separates this first statement from the UPDATE or INSERT
            ' statements appended by the loops.
            sql = sql & estado & ") " & vbCrLf

            ' Clears parameters left on the shared cmd by an earlier call before adding this
            ' call's values.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@precioventa", PrecioVentaComa)
            cmd.Parameters.AddWithValue("@codlistabase", If(CodListabase = "NULL", CObj(DBNull.Value), CObj(CodListabase)))
            cmd.Parameters.AddWithValue("@porcentaje", porcentaje)
            cmd.Parameters.AddWithValue("@redondeo", redondeo)

            Dim PrecioVentabase As Decimal = Decimal.Zero
            Dim PrecioVentaCalculo As String = ""
            Dim porcentaje_dependiente As String = ""
            Dim precioventadependiente As String = ""
            Dim dtdependiente As DataTable = New DataTable
            Dim dtdependiente2 As DataTable = New DataTable

            'Modificacion iterada de los precios que tienen Nivel de Importancia.
            dtdependiente = RetornaCodListaDependientes(CodLista, Codigo_Empresa)
            ' Walks the lists whose CODLISTABASE is CodLista. With no dependents the batch
            ' contains only the insert above.
            For i As Integer = 0 To dtdependiente.Rows.Count - 1

                ''existe?
                PrecioVentabase = VerificaExistencia(dtdependiente.Rows(i)("CODLISTA"), CodMoneda, Codigo_Sucursal, CodProducto, Codigo_Empresa)
                ' The DataRow value is turned into a string under the current culture and is
                ' reformatted as a SQL literal further down.
                porcentaje_dependiente = dtdependiente.Rows(i)("PORCENTAJE")
                ' Uses the raw PrecioVenta, not PrecioVentaComa, so CDec parses it under the
                ' current culture. For example, with a comma-decimal culture "100,00" and a 10
                ' percent dependent give 110, which is assigned back to the string with a comma.
                PrecioVentaCalculo = Math.Round(CDec(PrecioVenta) + ((CDec(PrecioVenta) * CDec(porcentaje_dependiente)) / 100), 5)
                ' Keeps the culture-formatted price before it is rewritten as a literal, because
                ' CDec on the second level must parse it in that form.
                precioventadependiente = PrecioVentaCalculo
                ' Same separator swap as for PrecioVenta, e.g. "110,5" becomes "110.5", so the
                ' value can be placed directly in the SQL text.
                PrecioVentaCalculo = PrecioVentaCalculo.Replace(".", "")
                PrecioVentaCalculo = PrecioVentaCalculo.Replace(",", ".")
                porcentaje_dependiente = porcentaje_dependiente.Replace(".", "")
                porcentaje_dependiente = porcentaje_dependiente.Replace(",", ".")

                ' A stored price of zero or NULL comes back as 0 and is handled as if no row
                ' existed. The lookup sees the table as it was before this call, since the batch
                ' runs only after both loops.
                If PrecioVentabase > 0 Then
                    ' The UPDATE points the dependent row at CodLista as its base, stores the
                    ' list's percentage and rounding, and resets ESTADO to 0.
                    sql += "UPDATE PRECIO SET PRECIOVENTA = " & PrecioVentaCalculo & ",  ESTADO= 0, CODPRIORIDAD = " & CodPrioridad & ", CODTIPOCLIENTE = 1,  CODLISTABASE = " & CodLista & ", PORCENTAJE = " & porcentaje_dependiente & ",  REDONDEO = " & dtdependiente.Rows(i)("REDONDEO") & "  WHERE CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & "  AND CODPRODUCTO = " & CodProducto & " AND CODLISTA = " & dtdependiente.Rows(i)("CODLISTA") & "  AND CODMONEDA = " & CodMoneda & " " & vbCrLf

                Else

                    'no existe
                    sql = sql + "INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODTIPOCLIENTE, " & _
                    " CODMONEDA,CODEMPRESA, PRECIOVENTA,CODPRIORIDAD,CODLISTABASE,PORCENTAJE,REDONDEO, " & _
                    " CODUSUARIO, FECGRA,ESTADO) " & vbCrLf & _
                    " VALUES(" & CodProducto & "," & Codigo_Sucursal & "," & dtdependiente.Rows(i)("CODLISTA") & ", 1, " & CodMoneda & ",  " & _
                    Codigo_Empresa & ", " & PrecioVentaCalculo & ",  " & CodPrioridad & ", " & CodLista & ", " & porcentaje_dependiente & ",  " & _
                    dtdependiente.Rows(i)("REDONDEO") & ", " & Codigo_Usuario & ", GETDATE(), 0 )" & vbCrLf

                End If


                'Codigo para priorizar precios
                dtdependiente2 = RetornaCodListaDependientes(dtdependiente.Rows(i)("CODLISTA"), Codigo_Empresa)

                ' Second level: lists whose base is the dependent just handled. Lists depending on
                ' these are not recalculated by this method.
                If dtdependiente2.Rows.Count > 0 Then


                    For ii As Integer = 0 To dtdependiente2.Rows.Count - 1

                        ' Resets the values so a failed lookup cannot reuse the previous
                        ' iteration's numbers.
                        PrecioVentabase = Decimal.Zero
                        PrecioVentaCalculo = ""
                        porcentaje_dependiente = ""

                        'existe?
                        PrecioVentabase = VerificaExistencia(dtdependiente2.Rows(ii)("CODLISTA"), CodMoneda, Codigo_Sucursal, CodProducto, Codigo_Empresa)
                        porcentaje_dependiente = dtdependiente2.Rows(ii)("PORCENTAJE")
                        ' Compounds on the first-level price rather than on PrecioVenta. For
                        ' example, 100 at 10 percent gives 110, and a grandchild at 5 percent gets
                        ' 110 + 5.5 = 115.5.
                        PrecioVentaCalculo = Math.Round(CDec(precioventadependiente) + ((CDec(precioventadependiente) * CDec(porcentaje_dependiente)) / 100), 5)
                        PrecioVentaCalculo = PrecioVentaCalculo.Replace(".", "")
                        PrecioVentaCalculo = PrecioVentaCalculo.Replace(",", ".")
                        porcentaje_dependiente = porcentaje_dependiente.Replace(".", "")
                        porcentaje_dependiente = porcentaje_dependiente.Replace(",", ".")

                        ' Here the base list written is the first-level list, not CodLista.
                        If PrecioVentabase > 0 Then
                            sql += "UPDATE PRECIO SET PRECIOVENTA = " & PrecioVentaCalculo & ",  ESTADO= 0, CODPRIORIDAD = " & CodPrioridad & ", CODTIPOCLIENTE = 1,  CODLISTABASE = " & dtdependiente.Rows(i)("CODLISTA") & ", PORCENTAJE = " & porcentaje_dependiente & ",  REDONDEO = " & dtdependiente2.Rows(ii)("REDONDEO") & "  WHERE CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & "  AND CODPRODUCTO = " & CodProducto & " AND CODLISTA = " & dtdependiente2.Rows(ii)("CODLISTA") & "  AND CODMONEDA = " & CodMoneda & " " & vbCrLf

                        Else
                            'no existe
                            sql = sql & "INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODTIPOCLIENTE, " & _
                            " CODMONEDA,CODEMPRESA, PRECIOVENTA,CODPRIORIDAD,CODLISTABASE,PORCENTAJE,REDONDEO, " & _
                            " CODUSUARIO, FECGRA,ESTADO) " & vbCrLf & _
                            " VALUES(" & CodProducto & "," & Codigo_Sucursal & "," & dtdependiente2.Rows(ii)("CODLISTA") & ", 1, " & CodMoneda & ",  " & _
                            Codigo_Empresa & ", " & PrecioVentaCalculo & ",  " & CodPrioridad & ", " & dtdependiente.Rows(i)("CODLISTA") & ", " & porcentaje_dependiente & ",  " & _
                            dtdependiente2.Rows(ii)("REDONDEO") & ", " & Codigo_Usuario & ", GETDATE(), 0 )" & vbCrLf
                        End If

                    Next

                End If

            Next


            ' The whole batch runs as one command. The four parameters are referenced only by the
            ' first INSERT, and the appended statements carry literal values.
            cmd.CommandText = sql
            ' If any statement in the batch fails, the exception skips the audit and the commit
            ' and leads to the rollback below.
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit row is written before commit, through cmd. The three integer flags are
            ' 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in both deletes.
            Auditoria.InsertarTabla("Precios", "Producto: " & funcion.Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO", CodProducto, Codigo_Empresa), "Lista: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", CodLista, Codigo_Empresa) & " Precio:" & PrecioVentaComa & " Actualiza todas las Listas Bases que correpondan", 1, 0, 0, Codigo_Usuario, Codigo_Empresa, cmd)
            ' Commit happens only after both the batch and the audit call succeeded.
            myTrans.Commit()

            Return True


        Catch ex As Exception
            ' Shows the exception text to the user before rolling back.
            MsgBox(ex.ToString())

            Try
                ' Rolling back with the transaction's own name undoes the whole transaction,
                ' including the audit row if it was written through it.
                myTrans.Rollback("InsertarPrecio")

            Catch ex2 As SqlException

                ' Both branches end in False; a rollback that raises a SqlException is not
                ' rethrown.
                If Not myTrans.Connection Is Nothing Then
                    Return False

                End If
            End Try

            Return False
        Finally
            ' Runs on success and failure alike, after the Return value has been set.
            ser.Cerrar(sqlc)
        End Try

    End Function
    ''' <summary>
    ''' Inserts a single price row with no cascade to dependent lists, inside its own transaction.
    ''' Returns True on commit and False after rollback.
    ''' </summary>
    Public Function InsertarMigracion(ByVal CodProducto As Long, ByVal CodLista As Long, _
    ByVal CodMoneda As Long, ByVal CodPrioridad As Long, _
    ByVal Codigo_Sucursal As Long, ByVal PrecioVenta As String, ByVal CodListabase As String, ByVal porcentaje As String, ByVal redondeo As String, _
    ByVal Codigo_Usuario As Long, ByVal Codigo_Empresa As Long, ByVal estado As Integer) As Boolean

        Dim PrecioVentaComa As String

        ' No separator conversion here, so PrecioVenta must already be in a form SQL Server
        ' accepts for the PRECIOVENTA column.
        PrecioVentaComa = PrecioVenta

        If CodListabase = "0" Then
            CodListabase = "NULL"
        End If

        ser.Abrir(sqlc)
        ' Uses the same transaction name as Insertar, matched by the Rollback call below.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""

            sql = " INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODTIPOCLIENTE, " & _
            "CODMONEDA,CODEMPRESA, PRECIOVENTA,CODPRIORIDAD,CODLISTABASE,PORCENTAJE," & _
            "REDONDEO,CODUSUARIO, FECGRA,ESTADO) " & vbCrLf & _
            " VALUES (" & CodProducto & ", " & Codigo_Sucursal & ", " & CodLista & ",1,  " & CodMoneda & ", " & _
            Codigo_Empresa & ", @precioventa, " & CodPrioridad & ", " & _
            "@codlistabase, @porcentaje, @redondeo," & Codigo_Usuario & ", GETDATE (),"

            sql = sql & estado & ") " & vbCrLf


            ' The command text is set before the parameters are added. This works because they are
            ' only read when ExecuteNonQuery runs.
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@precioventa", PrecioVentaComa)
            cmd.Parameters.AddWithValue("@codlistabase", If(CodListabase = "NULL", CObj(DBNull.Value), CObj(CodListabase)))
            cmd.Parameters.AddWithValue("@porcentaje", porcentaje)
            cmd.Parameters.AddWithValue("@redondeo", redondeo)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit text is identical to Insertar's, including the note about base lists,
            ' although no dependent list is touched here.
            Auditoria.InsertarTabla("Precios", "Producto: " & funcion.Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO", CodProducto, Codigo_Empresa), "Lista: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", CodLista, Codigo_Empresa) & " Precio:" & PrecioVentaComa & " Actualiza todas las Listas Bases que correpondan", 1, 0, 0, Codigo_Usuario, Codigo_Empresa, cmd)
            myTrans.Commit()

            Return True


        Catch ex As Exception
            MsgBox(ex.ToString())

            Try
                myTrans.Rollback("InsertarPrecio")

            Catch ex2 As SqlException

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
    ''' Deletes one price row. Unlike Modificar, the key also includes CODPRIORIDAD. Dependent lists
    ''' are left as they are, and PrecioVenta only feeds the audit text.
    ''' </summary>
    Public Function Eliminar(ByVal CodProducto As Long, ByVal codlista As Long, ByVal CodMoneda As Long, ByVal CodPrioridad As Long, ByVal Codigo_Sucursal As Long, ByVal PrecioVenta As String, ByVal Codigo_Usuario As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPrecios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""

            ' Deletes zero rows without error if nothing matches, and still commits and returns
            ' True.
            sql = "DELETE FROM PRECIO WHERE CODSUCURSAL = " & Codigo_Sucursal & " " & "AND CODPRODUCTO=" & CodProducto & " AND CODLISTA = " & codlista & " AND CODPRIORIDAD = " & CodPrioridad & " AND CODMONEDA = " & CodMoneda & " AND CODEMPRESA=" & Codigo_Empresa & ""

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Delete flags 0,0,1, with the price text appended as received.
            Auditoria.InsertarTabla("Precios", "Producto: " & funcion.Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO", CodProducto, Codigo_Empresa), "Lista: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", codlista, Codigo_Empresa) & " Precio: " & PrecioVenta, 0, 0, 1, Codigo_Usuario, Codigo_Empresa, cmd)
            myTrans.Commit()

            Return True

        Catch ex As Exception

            ' No message is shown here, unlike Insertar; the caller only receives False.
            Try
                myTrans.Rollback("EliminarPrecios")

            Catch ex2 As SqlException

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
    ''' Removes every price of a product in the company, across all branches, lists, currencies and
    ''' priorities, and writes one audit row for the whole set.
    ''' </summary>
    Public Function EliminarTodo(ByVal CodProducto As Long, ByVal codigo_usuario As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTodosPrecios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""

            ' No branch, list or currency filter, so a product with no prices still commits and
            ' returns True.
            sql = "DELETE FROM PRECIO WHERE CODPRODUCTO=" & CodProducto & " AND CODEMPRESA=" & Codigo_Empresa & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit detail is fixed text, since no individual list is named.
            Auditoria.InsertarTabla("Precios", "Producto: " & funcion.Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO", CodProducto, Codigo_Empresa), "Todas las listas que tiene el producto", 0, 0, 1, codigo_usuario, Codigo_Empresa, cmd)
            myTrans.Commit()

            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarTodosPrecios")

            Catch ex2 As SqlException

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
    ''' Updates the existing row for CodLista and cascades recalculated prices to dependent lists
    ''' exactly as Insertar does. The row is matched without CODPRIORIDAD, and CODLISTABASE,
    ''' PORCENTAJE and REDONDEO of that row are not changed.
    ''' </summary>
    Public Function Modificar(ByVal CodProducto As Long, ByVal CodLista As Long, _
    ByVal CodMoneda As Long, ByVal CodPrioridad As Long, ByVal Codigo_Sucursal As Long, _
    ByVal PrecioVenta As String, ByVal codlistabase As String, ByVal porcentaje As String, ByVal redondeo As String, _
    ByVal Codigo_Usuario As Long, ByVal Codigo_Empresa As Long, ByVal estado As Integer) As Boolean

        Dim PrecioVentaComa As String


        PrecioVentaComa = PrecioVenta
        ' Same conversion as Insertar, e.g. "2.500,75" becomes "2500.75".
        PrecioVentaComa = PrecioVentaComa.Replace(".", "")
        PrecioVentaComa = PrecioVentaComa.Replace(",", ".")

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' Sets the priority and ESTADO from the arguments. If no row matches, the statement
            ' updates nothing and the dependents are still recalculated.
            sql = "UPDATE PRECIO SET PRECIOVENTA = @precioventa, ESTADO=" & estado & " ,codprioridad = " & CodPrioridad & ", CODTIPOCLIENTE = 1 WHERE codempresa = " & Codigo_Empresa & " and codsucursal = " & Codigo_Sucursal & " and codproducto = " & CodProducto & " and codlista = " & CodLista & "  and codmoneda = " & CodMoneda & "  "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@precioventa", PrecioVentaComa)

            Dim PrecioVentabase As Decimal = Decimal.Zero
            Dim PrecioVentaCalculo As String = ""
            Dim porcentaje_dependiente As String = ""
            Dim precioventadependiente As String = ""
            Dim dtdependiente As DataTable = New DataTable
            Dim dtdependiente2 As DataTable = New DataTable

            'Modificacion iterada de los precios que tienen Nivel de Importancia.
            dtdependiente = RetornaCodListaDependientes(CodLista, Codigo_Empresa)
            ' Same two-level cascade as Insertar, so a change in one must be repeated in the other
            ' to keep both paths producing the same prices.
            For i As Integer = 0 To dtdependiente.Rows.Count - 1

                ''existe?
                PrecioVentabase = VerificaExistencia(dtdependiente.Rows(i)("CODLISTA"), CodMoneda, Codigo_Sucursal, CodProducto, Codigo_Empresa)
                porcentaje_dependiente = dtdependiente.Rows(i)("PORCENTAJE")
                ' Parses the unconverted PrecioVenta under the current culture, as in Insertar.
                PrecioVentaCalculo = Math.Round(CDec(PrecioVenta) + ((CDec(PrecioVenta) * CDec(porcentaje_dependiente)) / 100), 5)
                precioventadependiente = PrecioVentaCalculo
                PrecioVentaCalculo = PrecioVentaCalculo.Replace(".", "")
                PrecioVentaCalculo = PrecioVentaCalculo.Replace(",", ".")
                porcentaje_dependiente = porcentaje_dependiente.Replace(".", "")
                porcentaje_dependiente = porcentaje_dependiente.Replace(",", ".")

                If PrecioVentabase > 0 Then
                    ' Existing dependents are re-pointed at CodLista with ESTADO 0; missing ones
                    ' are inserted.
                    sql += "UPDATE PRECIO SET PRECIOVENTA = " & PrecioVentaCalculo & ",  ESTADO= 0, CODPRIORIDAD = " & CodPrioridad & ", CODTIPOCLIENTE = 1,  CODLISTABASE = " & CodLista & ", PORCENTAJE = " & porcentaje_dependiente & ",  REDONDEO = " & dtdependiente.Rows(i)("REDONDEO") & "  WHERE CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & "  AND CODPRODUCTO = " & CodProducto & " AND CODLISTA = " & dtdependiente.Rows(i)("CODLISTA") & "  AND CODMONEDA = " & CodMoneda & " " & vbCrLf

                Else

                    'no existe
                    sql = sql + "INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODTIPOCLIENTE, " & _
                    " CODMONEDA,CODEMPRESA, PRECIOVENTA,CODPRIORIDAD,CODLISTABASE,PORCENTAJE,REDONDEO, " & _
                    " CODUSUARIO, FECGRA,ESTADO) " & vbCrLf & _
                    " VALUES(" & CodProducto & "," & Codigo_Sucursal & "," & dtdependiente.Rows(i)("CODLISTA") & ", 1, " & CodMoneda & ",  " & _
                    Codigo_Empresa & ", " & PrecioVentaCalculo & ",  " & CodPrioridad & ", " & CodLista & ", " & porcentaje_dependiente & ",  " & _
                    dtdependiente.Rows(i)("REDONDEO") & ", " & Codigo_Usuario & ", GETDATE(), 0 )" & vbCrLf

                End If


                'Codigo para priorizar precios
                dtdependiente2 = RetornaCodListaDependientes(dtdependiente.Rows(i)("CODLISTA"), Codigo_Empresa)

                If dtdependiente2.Rows.Count > 0 Then

                    For ii As Integer = 0 To dtdependiente2.Rows.Count - 1

                        PrecioVentabase = Decimal.Zero
                        PrecioVentaCalculo = ""
                        porcentaje_dependiente = ""

                        'existe?
                        PrecioVentabase = VerificaExistencia(dtdependiente2.Rows(ii)("CODLISTA"), CodMoneda, Codigo_Sucursal, CodProducto, Codigo_Empresa)
                        porcentaje_dependiente = dtdependiente2.Rows(ii)("PORCENTAJE")
                        ' Builds on the first-level price, so percentages compound across the two
                        ' levels.
                        PrecioVentaCalculo = Math.Round(CDec(precioventadependiente) + ((CDec(precioventadependiente) * CDec(porcentaje_dependiente)) / 100), 5)
                        PrecioVentaCalculo = PrecioVentaCalculo.Replace(".", "")
                        PrecioVentaCalculo = PrecioVentaCalculo.Replace(",", ".")
                        porcentaje_dependiente = porcentaje_dependiente.Replace(".", "")
                        porcentaje_dependiente = porcentaje_dependiente.Replace(",", ".")

                        If PrecioVentabase > 0 Then
                            sql += "UPDATE PRECIO SET PRECIOVENTA = " & PrecioVentaCalculo & ",  ESTADO= 0, CODPRIORIDAD = " & CodPrioridad & ", CODTIPOCLIENTE = 1,  CODLISTABASE = " & dtdependiente.Rows(i)("CODLISTA") & ", PORCENTAJE = " & porcentaje_dependiente & ",  REDONDEO = " & dtdependiente2.Rows(ii)("REDONDEO") & "  WHERE CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & "  AND CODPRODUCTO = " & CodProducto & " AND CODLISTA = " & dtdependiente2.Rows(ii)("CODLISTA") & "  AND CODMONEDA = " & CodMoneda & " " & vbCrLf

                        Else
                            'no existe
                            sql = sql & "INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODTIPOCLIENTE, " & _
                            " CODMONEDA,CODEMPRESA, PRECIOVENTA,CODPRIORIDAD,CODLISTABASE,PORCENTAJE,REDONDEO, " & _
                            " CODUSUARIO, FECGRA,ESTADO) " & vbCrLf & _
                            " VALUES(" & CodProducto & "," & Codigo_Sucursal & "," & dtdependiente2.Rows(ii)("CODLISTA") & ", 1, " & CodMoneda & ",  " & _
                            Codigo_Empresa & ", " & PrecioVentaCalculo & ",  " & CodPrioridad & ", " & dtdependiente.Rows(i)("CODLISTA") & ", " & porcentaje_dependiente & ",  " & _
                            dtdependiente2.Rows(ii)("REDONDEO") & ", " & Codigo_Usuario & ", GETDATE(), 0 )" & vbCrLf
                        End If

                    Next

                End If

            Next

            ' One batch: the parameterised UPDATE followed by all the literal dependent
            ' statements.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Modify flags 0,1,0.
            Auditoria.InsertarTabla("Precios", "Producto: " & funcion.Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO", CodProducto, Codigo_Empresa), "Lista: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", CodLista, Codigo_Empresa) & " Precio:" & PrecioVentaComa & " Modifica todas las Listas Bases que correpondan", 0, 1, 0, Codigo_Usuario, Codigo_Empresa, cmd)
            myTrans.Commit()

            Return True

        Catch ex As Exception

            Try
                ' The name matches the one given to BeginTransaction above.
                myTrans.Rollback("ModificarPrecio")

            Catch ex2 As SqlException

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
    ''' Returns the codes of active products of the company in the shared dtCodigo table.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal Codigo_Empresa As Long) As DataTable

        ' Clearing rows keeps the columns from the first fill, which the next Fill reuses.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE " & _
        "CODEMPRESA = " & Codigo_Empresa & " " & _
        "AND PRODUCTOACTIVO = 1"

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            ' Errors are swallowed, so a failed query returns an empty table, indistinguishable
            ' from a company with no active products.
            da.Fill(dtCodigo)


        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        ' Always the same table instance across calls.
        Return dtCodigo

    End Function

    ''' <summary>
    ''' Returns code, trimmed barcode and trimmed description of one product in the shared
    ''' dtDescripcion, empty if not found or on error.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal empcodigo As Long) As DataTable

        ' Cleared first so the table holds only this call's product.
        dtDescripcion.Rows.Clear()

        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODPRODUCTO, RTRIM(CODIGOBARRA) AS CODIGOBARRA, RTRIM(DESPRODUCTO) AS DESPRODUCTO FROM  PRODUCTOS WHERE " & _
        "CODPRODUCTO = " & codigo_de_busqueda & " AND CODEMPRESA = " & empcodigo & ""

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
    ''' True when the product has at least one price row in the company.
    ''' </summary>
    Public Function ExistePrecio(ByVal Codigo_Producto As String, ByVal Codigo_Empresa As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        ' The CASE returns the text 'True' or 'False', and a count cannot be negative, so '<= 0'
        ' means exactly zero rows.
        sql = "select case when (SELECT count(*) as cantidad FROM PRECIO " & _
                    "where codempresa = " & Codigo_Empresa & " and codproducto = @codproducto) <= 0 " & _
                    " then 'False' when (SELECT count(*) as cantidad FROM PRECIO " & _
                "where codempresa = " & Codigo_Empresa & " and codproducto = @codproducto) > 0 " & _
                            " then 'True' end as Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            ' The product code is sent as a string parameter, and SQL Server converts it when
            ' comparing with CODPRODUCTO.
            cmd.Parameters.AddWithValue("@codproducto", Codigo_Producto)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                ' The reader value is compared as text against the string produced by the CASE.
                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                ' An error while reading is swallowed by the empty Catch. The function then ends
                ' without a Return, which gives Boolean's default False.
                dr.Close()
                cmd.Parameters.Clear()
                ser.Cerrar(sqlc)
            End Try
        Finally
            ' Also runs when the inner Finally has already closed the connection.
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Same check as ExistePrecio, narrowed to one branch, list and currency.
    ''' </summary>
    Public Function ExisteDetallePrecio(ByVal Codigo_Producto As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, ByVal CodLista As Long, ByVal Codigo_Moneda As Long, ByVal CodTipoListaBase As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        ' The count is evaluated twice, once per WHEN, with the same filters.
        sql = "select case when (SELECT count(*) as cantidad FROM PRECIO " & _
                    "where codempresa = " & Codigo_Empresa & " and CODPRODUCTO = @codproducto and codsucursal = " & Codigo_Sucursal & "  and codlista = " & CodLista & " and codmoneda = " & Codigo_Moneda & ") <= 0 " & _
                    " then 'False' when (SELECT count(*) as cantidad FROM PRECIO " & _
                        "where codempresa = " & Codigo_Empresa & " and CODPRODUCTO = @codproducto and codsucursal = " & Codigo_Sucursal & " and codlista = " & CodLista & "  and codmoneda = " & Codigo_Moneda & ") > 0 " & _
                                    " then 'True' end as Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codproducto", Codigo_Producto)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                cmd.Parameters.Clear()
                ' As in ExistePrecio, a read error ends with the default False.
                ser.Cerrar(sqlc)
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Loads every price row of a product with descriptive columns from branch, currency, list,
    ''' priority, product, VAT and base list into the shared dt.
    ''' </summary>
    Public Function CargarPrecio(ByVal codigo_de_busqueda As Long, ByVal canDecimales As Integer, ByVal empcodigo As Long) As DataTable

        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""

        ' The INNER JOIN on SUCURSAL drops prices whose branch has no SUCURSAL row, while the
        ' other joins keep rows with NULL descriptions. PRECIOVENTABRUTO is always returned as
        ' 0.00000, and DESLISTA1 becomes an empty string when there is no base list.
        sql = "SELECT PR.CODLISTA, RTRIM(TC.NUMLISTA) AS NUMLISTA, " & _
      "RTRIM(TC.DESLISTA) AS DESLISTA, PR.CODSUCURSAL,RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL," & _
      "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
      "PR.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
      " RTRIM(M.DESMONEDA) AS DESMONEDA, PR.CODPRIORIDAD," & _
      "RTRIM(PP.NUMPRIORIDAD) AS NUMPRIORIDAD,RTRIM(PP.DESPRIORIDAD) AS DESPRIORIDAD, " & _
      "PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA," & _
      "RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & _
      "PR.CODUSUARIO, PR.CODEMPRESA, PR.PRECIOVENTA AS PRECIOVENTANETO, " & _
      "0.00000 AS PRECIOVENTABRUTO, I.COHEFICIENTE AS COHEFICIENTE, " & _
      "PR.FECGRA, M.DECIMALES,RTRIM(LB.NUMLISTA) AS NUMLISTA1," & _
      "ISNULL(RTRIM(LB.DESLISTA),'') AS DESLISTA1,PR.PORCENTAJE, " & _
      "ISNULL(PR.REDONDEO,0) AS REDONDEO " & _
      "FROM PRECIO PR INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & _
      "LEFT OUTER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
      "LEFT OUTER JOIN TIPOLISTA TC ON PR.CODLISTA = TC.CODLISTA " & _
      "LEFT OUTER JOIN PRECIOPRIORIDAD PP ON PR.CODPRIORIDAD = PP.CODPRIORIDAD " & _
      "LEFT OUTER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & _
      "LEFT OUTER JOIN IVA I ON PO.CODIVA = I.CODIVA " & _
      "LEFT OUTER JOIN TIPOLISTA LB ON PR.CODLISTABASE = LB.CODLISTA " & _
      "WHERE PR.CODPRODUCTO = " & codigo_de_busqueda & " AND PR.CODEMPRESA = " & empcodigo & ""
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' Fill adds rows to the cleared shared table, reusing the columns from the first call.
            da.Fill(dt)

        Catch ex As Exception
            ' On error the message is shown and the table is returned with whatever rows it holds.
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dt

    End Function
    'Agregado para las Listas dependientes
    Public Function RetornaCodListaDependientes(ByVal codlista As Long, ByVal empCodigo As Long) As DataTable

        ' A new local table per call, so the result survives later calls, unlike the shared tables
        ' above.
        Dim dt As New DataTable

        sql1 = ""

        ' Lists with this base list in the company, with NULLs turned into 0. A missing percentage
        ' therefore yields a dependent price equal to its base.
        sql1 = "SELECT ISNULL(TL.CODLISTA,0) AS CODLISTA, ISNULL(TL.PORCENTAJE,0) AS PORCENTAJE, ISNULL(TL.CODMONEDA,0) AS CODMONEDA, ISNULL(TL.REDONDEO,0) AS REDONDEO " & _
            " FROM TIPOLISTA TL " & _
            "WHERE TL.CODEMPRESA = " & empCodigo & " AND TL.CODLISTABASE = " & codlista & " "
        Try
            ' Opens sqlc1, not sqlc, because Insertar and Modificar call this while sqlc has a
            ' pending transaction.
            ser.Abrir(sqlc1)

            cmd1.Connection = sqlc1
            cmd1.CommandText = sql1
            da = New SqlDataAdapter(cmd1)
            da.Fill(dt)


        Catch ex As Exception
            ' On error a message is shown and an empty table is returned, so the cascade loops
            ' simply do nothing.
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc1)
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Returns the stored price of one product, list, branch and currency, or 0 when there is none.
    ''' The declared type is String, and callers assign the result to a Decimal, which converts it
    ''' back.
    ''' </summary>
    Public Function VerificaExistencia(ByVal codlista As Long, ByVal codmoneda As Long, ByVal codsucursal As Long, ByVal codproducto As Long, ByVal codempresa As Long) As String

        Dim dt As New DataTable

        sql2 = ""

        ' Uses sql2, so the batch in sql and the dependency query in sql1 stay intact.
        sql2 = "SELECT ISNULL(PRECIOVENTA,0) AS PRECIOVENTA " & _
            " FROM PRECIO WHERE CODEMPRESA = " & codempresa & " " & _
            "AND CODMONEDA = " & codmoneda & " " & _
            "AND CODLISTA = " & codlista & " " & _
            " AND CODPRODUCTO = " & codproducto & " " & _
            "AND CODSUCURSAL = " & codsucursal & " "
        Try
            ' Uses its own connection for the same reason as RetornaCodListaDependientes.
            ser.Abrir(sqlc2)

            cmd2.Connection = sqlc2
            cmd2.CommandText = sql2
            da = New SqlDataAdapter(cmd2)
            da.Fill(dt)

            Try
                ' Zero rows gives 0, which callers take as "insert a new row".
                If dt.Rows.Count = 0 Then
                    Return 0
                Else
                    ' With several matching rows only the first one's price is used. A stored NULL
                    ' already arrives as 0 through ISNULL.
                    Return dt.Rows(0)("PRECIOVENTA")
                End If
            Catch ex As Exception
                MsgBox(ex.ToString())
                Return 0
            End Try

        Catch ex As Exception
            ' A query error shows a message and falls through to the final Return 0.
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc2)
        End Try

        Return 0

    End Function

End Class
