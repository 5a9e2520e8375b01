' Manages rows of the IVA table for one company. Insertar, Modificar and Eliminar each open the
' shared connection and start a named ReadCommitted transaction. Each then runs its statement,
' writes an audit record through the same command and commits. On any exception it rolls back and
' returns False, and its Finally block closes the connection. The read methods fill class-level
' DataTables, or a new DataSet, with rate codes or with one rate joined to its debit and credit
' accounts in PLANCUENTAS. All methods share one connection, one SqlCommand and the sql field, so
' each call overwrites the command text and connection left by the one before.
Imports System.Data.SqlClient
Imports BD

Public Class IVA

    'Instances 
    Private objFuncion As Funcion.Funcion = New Funcion.Funcion
    Private auditoria As SentAuditoria.Auditoria = New SentAuditoria.Auditoria
    Private ser As BD.ABD = New BD.ABD
    ''' <summary>
    ''' ser opens and closes this around each write and the first two reads, and cmd is bound to it
    ''' again on every call.
    ''' </summary>
    Private sqlc As SqlConnection
    ''' <summary>
    ''' Writes clear its parameters before reuse and pass it, with its transaction set, to the audit
    ''' call.
    ''' </summary>
    Private cmd As SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String

    'DtCodigo DtDescripcion 
    Private dtCodigo As DataTable = New DataTable("CODIGO")
    Private dtDescripcion As DataTable = New DataTable("DESCRIPCION")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    ''' <summary>
    ''' Receives the connection that ser.Abrir returns for the DataSet query, separate from sqlc.
    ''' </summary>
    Private cnn As SqlConnection

    '-------------------Nueva Conexión con Prociones------------------------------
    Private ds As DataSet

    'Constructor de la clase 
    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub


    ''' <summary>
    ''' The codigo argument is stored as NUMIVA, not as the key. Returns True only after the commit
    ''' succeeds.
    ''' </summary>
    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal porcentaje_iva As String, ByVal coheficiente As String, ByVal prioridad As Integer, ByVal cuenta_debe As String, ByVal cuenta_haber As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        ' The name given here is the one Rollback uses below.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarIVA")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        ' Only a rate saved with priority 1 triggers the check, and existing priorities are then
        ' set to 0 through EstablerPrioridad, inside this transaction.
        If (prioridad = 1) Then
            If objFuncion.ExistePrioridad("IVA", "CODIVA", codEmpresa, "codempresa", "prioridad") Then
                objFuncion.EstablerPrioridad("IVA", codUsuario, codEmpresa, "CODUSUARIO", "FECGRA", "codempresa", "prioridad", 0, myTrans)
            End If
        End If
        ' Val reads a leading number, so "", "0" or "abc" give 0 and the account is stored as
        ' NULL, while "12x" gives 12 and the original string is kept.
        If (Val(cuenta_debe) = 0) Then
            cuenta_debe = "NULL"
        End If
        If (Val(cuenta_haber) = 0) Then
            cuenta_haber = "NULL"
        End If
        Try
            sql = ""
            ' The key is one more than the largest CODIVA in the whole table, not per company: an
            ' empty table gives 1, and a maximum of 7 gives 8.
            sql = "DECLARE @CODIGO AS " & _
                    "NUMERIC(18) " & _
                  "SET @CODIGO = (SELECT ISNULL(MAX(CODIVA), 0) + 1 FROM IVA) " & _
                  "INSERT INTO IVA(CODIVA, NUMIVA, DESIVA, " & _
                                  "PORCENTAJEIVA, COHEFICIENTE, PRIORIDAD, CUENTADEBE, CUENTAHABER, " & _
                                  "CODUSUARIO, CODEMPRESA, FECGRA) " & _
                         "VALUES(@CODIGO, @NUMIVA, @DESIVA, @PORCENTAJEIVA, @COHEFICIENTE, " & prioridad & ", @CUENTADEBE, @CUENTAHABER, " & _
                                codUsuario & ", " & codEmpresa & ", GETDATE())"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMIVA", codigo)
            cmd.Parameters.AddWithValue("@DESIVA", descripcion)
            cmd.Parameters.AddWithValue("@PORCENTAJEIVA", porcentaje_iva)
            cmd.Parameters.AddWithValue("@COHEFICIENTE", coheficiente)
            ' The "NULL" marker set above becomes DBNull, so the column gets SQL NULL rather than
            ' the text.
            cmd.Parameters.AddWithValue("@CUENTADEBE", If(cuenta_debe = "NULL", CObj(DBNull.Value), cuenta_debe))
            cmd.Parameters.AddWithValue("@CUENTAHABER", If(cuenta_haber = "NULL", CObj(DBNull.Value), cuenta_haber))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' The audit flag order is 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in Eliminar.
            auditoria.InsertarTabla("IVA", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' False comes back whether the rollback succeeds or throws.
            Try
                myTrans.Rollback("InsertarIVA")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Finally also runs after the Return statements, so the connection is closed on both
            ' paths.
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' codigo is the CODIVA key used in the WHERE clause. numcodigo is only passed to the audit
    ''' call, and NUMIVA itself is left unchanged.
    ''' </summary>
    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal porcentaje_iva As String, ByVal coheficiente As String, ByVal prioridad As Integer, ByVal cuenta_debe As String, ByVal cuenta_haber As String, ByVal codUsuario As Long, ByVal codempresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarIVA")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        If (prioridad = 1) Then
            If objFuncion.ExistePrioridad("IVA", "CODIVA", codempresa, "codempresa", "prioridad") Then
                objFuncion.EstablerPrioridad("IVA", codUsuario, codempresa, "CODUSUARIO", "FECGRA", "codempresa", "prioridad", 0, myTrans)
            End If
        End If
        If (Val(cuenta_debe) = 0) Then
            cuenta_debe = "NULL"
        End If
        If (Val(cuenta_haber) = 0) Then
            cuenta_haber = "NULL"
        End If
        Try
            sql = ""
            ' The row is matched by CODIVA alone, without CODEMPRESA, and CODEMPRESA keeps its old
            ' value.
            sql = "UPDATE IVA SET DESIVA = @DESIVA, PORCENTAJEIVA = @PORCENTAJEIVA, COHEFICIENTE = @COHEFICIENTE, PRIORIDAD = " & prioridad & ", CUENTADEBE = @CUENTADEBE, CUENTAHABER = @CUENTAHABER, CODUSUARIO = " & codUsuario & ", FECGRA = GETDATE() WHERE CODIVA = " & codigo & ""
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESIVA", descripcion)
            cmd.Parameters.AddWithValue("@PORCENTAJEIVA", porcentaje_iva)
            cmd.Parameters.AddWithValue("@COHEFICIENTE", coheficiente)
            cmd.Parameters.AddWithValue("@CUENTADEBE", If(cuenta_debe = "NULL", CObj(DBNull.Value), cuenta_debe))
            cmd.Parameters.AddWithValue("@CUENTAHABER", If(cuenta_haber = "NULL", CObj(DBNull.Value), cuenta_haber))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("IVA", numcodigo, descripcion, 0, 1, 0, codUsuario, codempresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarIVA")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            ' Unlike the other writes, this one shows the full exception text in a message box
            ' before returning False.
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIVA")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' This statement uses no parameters, and the command runs with whatever parameter
            ' collection it already has.
            sql = "DELETE FROM IVA WHERE CODIVA = " & codigo & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            auditoria.InsertarTabla("IVA", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarIVA")
            Catch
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
    ''' codigo is compared with CODEMPRESA, so the result lists every CODIVA belonging to that
    ''' company.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODIVA FROM IVA WHERE CODEMPRESA = " & codigo & ""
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
    ''' Both account joins are LEFT, so a rate with no accounts still returns one row, with 0 codes
    ''' and a single space for the account numbers and descriptions.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long, ByVal codigoEmpresa As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT RTRIM(I.NUMIVA) AS NUMIVA, " & _
                     "RTRIM(I.DESIVA) AS DESIVA, " & _
                     "I.PORCENTAJEIVA AS PORCENTAJEIVA, " & _
                     "I.COHEFICIENTE AS COHEFICIENTE, " & _
                     "I.PRIORIDAD AS PRIORIDAD, " & _
                     "ISNULL(PD.CODPLANCUENTA, 0) AS CUENTADEBE, " & _
                     "ISNULL(RTRIM(PD.NUMPLANCUENTA), ' ') AS NUMCUENTADEBE, " & _
                     "ISNULL(RTRIM(PD.DESPLANCUENTA), ' ') AS DESCUENTADEBE, " & _
                     "ISNULL(PH.CODPLANCUENTA, 0) AS CUENTAHABER, " & _
                     "ISNULL(RTRIM(PH.NUMPLANCUENTA), ' ') AS NUMCUENTAHABER, " & _
                     "ISNULL(RTRIM(PH.DESPLANCUENTA),' ') AS DESCUENTAHABER " & _
              "FROM IVA I LEFT OUTER JOIN PLANCUENTAS PD ON I.CUENTADEBE = PD.CODPLANCUENTA " & _
                         "LEFT OUTER JOIN PLANCUENTAS PH ON I.CUENTAHABER = PH.CODPLANCUENTA " & _
              "WHERE I.CODIVA = " & codigo & " and I.CODEMPRESA = " & codigoEmpresa & ""
        ' As in DsRecorrerCodigo, any query error leaves the table empty instead of raising.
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

    '----------------------------Nueva Conexión Procedimientos-------------------------------------------
    Public Function DsRecorrerDescripcionVenta(ByVal codigo_de_busqueda As Long, ByVal cod_empresa As Long) As DataSet
        ' The connection comes from the parameterless overload of ser.Abrir and is closed through
        ' cnn.
        cnn = ser.Abrir
        sql = ""
        ' Each account number and description comes from a scalar subquery, so a missing account
        ' yields NULL rather than the space returned by DsRecorrerDescripcion. Percentage,
        ' coefficient and account codes fall back to 0.
        sql = " SELECT I.CODUSUARIO, RTRIM(I.DESIVA) AS DESIVA, RTRIM(I.NUMIVA) AS NUMIVA,  " & _
              " I.FECGRA, ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA, ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTE, I.PRIORIDAD,  " & _
              " ISNULL(I.CUENTADEBE, 0) AS CODCUENTADEBE,  " & _
              " RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTADEBE = PLA.CODPLANCUENTA)) AS NUMCUENTADEBE, " & _
              " RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTADEBE = PLA.CODPLANCUENTA)) AS DESCUENTADEBE, " & _
              " ISNULL(I.CUENTAHABER, 0)AS CODCUENTAHABER, " & _
              " RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTAHABER = PLA.CODPLANCUENTA)) AS NUMCUENTAHABER, " & _
              " RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE I.CUENTAHABER = PLA.CODPLANCUENTA)) AS DESCUENTAHABER " & _
              " FROM IVA I " & _
              " WHERE I.CODIVA = " & codigo_de_busqueda & " AND I.CODEMPRESA = " & cod_empresa & ""
        da = New SqlDataAdapter(sql, cnn)
        ' A new DataSet is created on every call, so earlier results are not overwritten.
        ds = New DataSet
        ' With no Catch block, query errors reach the caller, and the connection is still closed.
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function


End Class
