' Keeps the PRECIOPRIORIDAD price-priority entries of a company in a numbered ORDEN sequence as
' entries are added, moved and removed, and reads them back. Insertar, Modificar and Eliminar each
' call ser.Abrir, run their SQL in a named transaction on the shared command, and pass that same
' command to the audit writer before committing. Any exception rolls back and returns False, and
' ser.Cerrar runs in Finally. The read methods refill reusable DataTable fields or return the
' highest order. Every method reuses one connection, command and adapter field, so an instance
' handles one call at a time.
Imports System.Data.SqlClient

Public Class sentPrecioPrioridad
    Private funcion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    Private ser As New BD.ABD
    Private sqlc As SqlClient.SqlConnection
    Private cmd As SqlClient.SqlCommand
    Private myTrans As SqlClient.SqlTransaction
    Private sql As String
    ''' <summary>
    ''' Each read clears and refills these tables, so every call returns the same DataTable object,
    ''' and a reference kept by a caller shows the latest rows.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dr As SqlClient.SqlDataReader
    Private da As SqlClient.SqlDataAdapter

    Sub New()
        cmd = New SqlClient.SqlCommand
        sqlc = New SqlClient.SqlConnection
    End Sub

    Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal orden As Long, ByVal ordenanterior As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        ' The name given here is the one passed to Rollback in the Catch. The command is bound to
        ' this transaction, so the batch and whatever the audit call runs on that command commit
        ' or roll back together.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "InsertarPrecioPrioridad")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' Opens a slot at @ORDEN by moving the company's entries from @ORDEN up to, but not
            ' including, @ORDENANTERIOR down one place. With orden 3 and ordenanterior 6, orders 3, 4 and 5
            ' become 4, 5 and 6. If orden is not below ordenanterior, no rows move.
            sql = "UPDATE PRECIOPRIORIDAD SET ORDEN = ORDEN+1 WHERE ORDEN >= @ORDEN and ORDEN < @ORDENANTERIOR AND CODEMPRESA = @CODEMPRESA "

            ' CODPRIORIDAD is one more than the highest value in the whole table, across all
            ' companies, and an empty table gives 1. The shift UPDATE and this INSERT go to the
            ' server as one batch in a single ExecuteNonQuery.
            sql = sql + " DECLARE @CODIGO AS NUMERIC(18) " & _
                        "SET @CODIGO = (SELECT ISNULL(MAX(CODPRIORIDAD), 0) + 1 FROM PRECIOPRIORIDAD) " & _
                        "INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, NUMPRIORIDAD, DESPRIORIDAD, ORDEN, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                        "VALUES(@CODIGO, @NUMPRIORIDAD, @DESPRIORIDAD, @ORDEN, @CODUSUARIO, @CODEMPRESA, GETDATE())"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ORDEN", orden)
            cmd.Parameters.AddWithValue("@ORDENANTERIOR", ordenanterior)
            ' A Nothing code or description is sent as an empty string, so each parameter carries
            ' a value.
            cmd.Parameters.AddWithValue("@NUMPRIORIDAD", If(codigo, String.Empty))
            cmd.Parameters.AddWithValue("@DESPRIORIDAD", If(descripcion, String.Empty))
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' Parameters are cleared before the command goes to the audit call, still bound to the
            ' open transaction. The numeric flags 1, 0, 0 here differ from the 0, 1, 0 in
            ' Modificar and the 0, 0, 1 in Eliminar.
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("Prioridad de Precio", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch e As Exception
            ' If Rollback itself throws, both branches still end by returning False.
            Try
                myTrans.Rollback("InsertarPrecioPrioridad")
            Catch g As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal orden As Long, ByVal ordenanterior As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarPrecioPrioridad")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' When the two orders are equal, no other row shifts and the batch only rewrites the
            ' edited row.
            If ordenanterior <> orden Then
                If ordenanterior < orden Then
                    ' Moving to a later place, for example from 2 to 5, turns the company's orders
                    ' 3, 4 and 5 into 2, 3 and 4. The edited row's own order is outside both ranges, so the
                    ' last UPDATE places it.
                    sql = "UPDATE PRECIOPRIORIDAD SET ORDEN = ORDEN - 1 WHERE ORDEN > @ORDENANTERIOR and ORDEN <= @ORDEN AND CODEMPRESA = @CODEMPRESA "
                Else
                    ' Moving to an earlier place, for example from 5 to 2, turns the company's orders
                    ' 2, 3 and 4 into 3, 4 and 5.
                    sql = "UPDATE PRECIOPRIORIDAD SET ORDEN = ORDEN + 1 WHERE ORDEN >= @ORDEN and ORDEN < @ORDENANTERIOR AND CODEMPRESA = @CODEMPRESA "
                End If
            End If

            ' NUMPRIORIDAD is not changed, and numcodigo only reaches the audit record. The edited
            ' row is found by CODPRIORIDAD alone, while the shifting UPDATEs above are limited to
            ' CODEMPRESA.
            sql = sql + " UPDATE PRECIOPRIORIDAD " & _
                        "SET DESPRIORIDAD = @DESPRIORIDAD, ORDEN = @ORDEN, CODUSUARIO = @CODUSUARIO" & _
                        ", FECGRA = GETDATE() WHERE CODPRIORIDAD = @CODPRIORIDAD"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ORDEN", orden)
            cmd.Parameters.AddWithValue("@ORDENANTERIOR", ordenanterior)
            cmd.Parameters.AddWithValue("@DESPRIORIDAD", If(descripcion, String.Empty))
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODPRIORIDAD", codigo)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("Prioridad de Precio", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch e As Exception
            Try
                myTrans.Rollback("ModificarPrecioPrioridad")
            Catch g As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            ' Unlike Insertar and Eliminar, a failure here also shows the full exception text in a
            ' message box before returning False.
            MsgBox(e.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal orden As Long, ByVal ordenanterior As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "EliminarPrecioPrioridad")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' The row is found by CODPRIORIDAD alone, and the audit record takes numcodigo and
            ' descripcion as given by the caller.
            sql = "DELETE FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = @CODPRIORIDAD "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODPRIORIDAD", codigo)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("Prioridad de Precio", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch e As Exception
            Try
                myTrans.Rollback("EliminarPrecioPrioridad")
            Catch g As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' The company code arrives in the parameter named codigo. Errors are swallowed, so a
        ' failed query returns the table left empty by this Clear.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODPRIORIDAD FROM PRECIOPRIORIDAD WHERE CODEMPRESA = @CODEMPRESA"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODEMPRESA", codigo)
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' RTRIM removes trailing spaces from the code and description before they reach the
        ' caller's table.
        sql = "SELECT RTRIM(NUMPRIORIDAD) AS NUMPRIORIDAD, RTRIM(DESPRIORIDAD) AS DESPRIORIDAD, ORDEN FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = @CODPRIORIDAD"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODPRIORIDAD", codigo)
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch e As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    Function NuevoRegistro(ByVal codEmpresa As Long) As Long
        ser.Abrir(sqlc)
        sql = ""
        ' This gives the highest ORDEN for the company, or 0 when it has no entries. With orders 1
        ' to 4 the result is 4.
        sql = "SELECT ISNULL(MAX(ORDEN),0) AS maximo FROM PRECIOPRIORIDAD WHERE CODEMPRESA = @CODEMPRESA"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            dr = cmd.ExecuteReader()
            ' A failed Read or conversion returns 0. The connection is passed to ser.Cerrar in
            ' both this inner Finally and the outer one.
            Try
                dr.Read()
                Return CLng(dr.Item("maximo"))
            Catch e As Exception
                Return 0
            Finally
                ser.Cerrar(sqlc)
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

End Class
