' Stores, changes and reads price list types in the TIPOLISTA table. Insertar, Modificar and
' Eliminar each open the connection through ser, run one statement inside a named transaction, and
' log an audit entry through auditoria with the same command. They then commit, or roll back on
' error, and close the connection. The two lookup methods fill DataTables held in fields, clear
' them on every call and return the same instances. Connection, command, transaction and SQL text
' are fields that every method overwrites, so calls on one instance depend on running one at a
' time.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports SentAuditoria
Public Class TipoListaPrecio
    Dim funcion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
#Region " Declaracion Objetos "
    Private ser As New BD.ABD
    Private sqlc As New SqlConnection
    Private cmd As New SqlCommand
    ''' <summary>
    ''' Replaced by a new transaction at the start of each write method and used by its Commit or
    ''' Rollback.
    ''' </summary>
    Private myTrans As SqlTransaction
    Private sql As String
    ''' <summary>
    ''' Reused across calls, so a table returned earlier is emptied and refilled by the next lookup.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
#End Region
#Region " Metodos "

#Region " Insertar,Modificar y Eliminar "
    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal producto1 As String, ByVal codmoneda As Long, ByVal codlistabase As Long, ByVal redondeo As String, ByVal porcentaje As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        Dim mcodbase1 As String, mcodmoneda As String

        ' Zero means no currency and becomes the SQL literal NULL. Any other value is concatenated
        ' as digits, so 5 becomes the text 5 inside the VALUES list.
        If codmoneda = 0 Then
            mcodmoneda = "NULL"
        Else
            mcodmoneda = CStr(codmoneda)
        End If

        If codlistabase = 0 Then
            mcodbase1 = "NULL"
        Else
            mcodbase1 = CStr(codlistabase)
        End If

        ' The transaction name is passed again to Rollback in the Catch block.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTipoListaPrecio")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' The new key is computed in the same batch as one more than the highest CODLISTA in
            ' the whole table, across all companies. An empty table gives 1, and a highest key of
            ' 7 gives 8. The caller's codigo is stored as NUMLISTA, not as the key.
            Me.sql = _
             "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODLISTA), 0) + 1 FROM TIPOLISTA) " & _
            "INSERT INTO TIPOLISTA(CODLISTA, " & _
                                                      "NUMLISTA, " & _
                                                      "DESLISTA," & _
                                                      "CODMONEDA," & _
                                                      "CODLISTABASE, " & _
                                                      "PORCENTAJE," & _
                                                      "REDONDEO, " & _
                                                      "CODUSUARIO, " & _
                                                      "CODEMPRESA, " & _
                                                      "FECGRA) " & _
                                                "VALUES(@CODIGO, @NUMLISTA, @DESLISTA, " & mcodmoneda & "," & mcodbase1 & ",@PORCENTAJE,@REDONDEO," & codUsuario & "," & codEmpresa & ", GETDATE())"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' Prefixing "" turns a Nothing argument into an empty string, so no parameter is ever
            ' sent as null.
            cmd.Parameters.AddWithValue("@NUMLISTA", "" & codigo)
            cmd.Parameters.AddWithValue("@DESLISTA", "" & descripcion)
            cmd.Parameters.AddWithValue("@PORCENTAJE", "" & porcentaje)
            cmd.Parameters.AddWithValue("@REDONDEO", "" & redondeo)
            cmd.ExecuteNonQuery()
            ' Parameters are cleared before cmd is handed to the audit call. The command still
            ' carries the open connection and transaction.
            cmd.Parameters.Clear()

            ' The three flags 1,0,0 mark an insert. Modificar passes 0,1,0 and Eliminar passes
            ' 0,0,1.
            auditoria.InsertarTabla("" & producto1 & "", codigo, descripcion, 1, 0, 0, _
                                   codUsuario, codEmpresa, cmd)


            myTrans.Commit()
            Insertar = True
        Catch ex As Exception
            ' A failed rollback is swallowed, and the result is False either way.
            Try
                myTrans.Rollback("InsertarTipoListaPrecio")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Insertar = False
                End If
            End Try

            Insertar = False
        Finally
            ' Runs on success and failure, so the connection is closed after every call.
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' codigo is the CODLISTA key used in the WHERE clause. numcodigo is only passed to the audit
    ''' entry. NUMLISTA and CODEMPRESA are left as they are.
    ''' </summary>
    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal producto1 As String, ByVal codmoneda As Long, ByVal codlistabase As Long, ByVal redondeo As String, ByVal porcentaje As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        Dim mcodbase As String, mcodmoneda As String

        ' Same zero-to-NULL mapping as in Insertar.
        If codmoneda = 0 Then
            mcodmoneda = "NULL"
        Else
            mcodmoneda = CStr(codmoneda)
        End If

        If codlistabase = 0 Then
            mcodbase = "NULL"
        Else
            mcodbase = CStr(codlistabase)
        End If

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTipoListaPrecio")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            Me.sql = "UPDATE TIPOLISTA SET DESLISTA = @DESLISTA,CODMONEDA=" & mcodmoneda & ",CODLISTABASE=" & mcodbase & _
                     ", REDONDEO=@REDONDEO,PORCENTAJE=@PORCENTAJE" & _
                     ",CODUSUARIO = " & codUsuario & _
                     ", FECGRA = GETDATE() WHERE CODLISTA = " & codigo & ""


            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESLISTA", "" & descripcion)
            cmd.Parameters.AddWithValue("@REDONDEO", "" & redondeo)
            cmd.Parameters.AddWithValue("@PORCENTAJE", "" & porcentaje)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("" & producto1 & "", numcodigo, descripcion, 0, 1, 0, _
                                   codUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarTipoListaPrecio")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Modificar = False
                End If
            End Try

            ' Unlike the other write methods, a failure here also shows the full exception text in
            ' a message box before returning False.
            MsgBox(ex.ToString)
            Modificar = False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the CODLISTA key alone. numcodigo and descripcion only describe the row in the
    ''' audit entry.
    ''' </summary>
    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal producto1 As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTipoListaPrecio")


        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            sql = "DELETE FROM TIPOLISTA WHERE CODLISTA = " & codigo & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit entry is written after the DELETE and is committed with it.
            auditoria.InsertarTabla("" & producto1 & "", numcodigo, descripcion, 0, 0, 1, _
                                   codUsuario, codEmpresa, cmd)


            myTrans.Commit()
            Eliminar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarTipoListaPrecio")
            Catch
                If Not myTrans.Connection Is Nothing Then
                    Eliminar = False
                End If
            End Try

            Eliminar = False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region
#Region " Buscadores "

    ''' <summary>
    ''' The argument is matched against CODEMPRESA. The result lists the CODLISTA key of every price
    ''' list of that company.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' Clearing is needed because Fill appends to existing rows.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODLISTA FROM TIPOLISTA WHERE CODEMPRESA = " & codigo & ""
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
    ''' The argument is a CODLISTA key. At most one row comes back, combining the list with its
    ''' currency and with its base list from a second TIPOLISTA alias.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The left joins keep lists that have no currency or base list. ISNULL then gives 0 or an
        ' empty string, but CODLISTABASE stays NULL.
        sql = "SELECT RTRIM(T.NUMLISTA) AS NUMLISTA, RTRIM(T.DESLISTA) AS DESLISTA, " & _
              "ISNULL(M.CODMONEDA,0)AS CODMONEDA,ISNULL(RTRIM(M.NUMMONEDA),'') AS NUMMONEDA,  " & _
              "ISNULL(RTRIM(M.DESMONEDA),'') AS DESMONEDA,T.CODLISTABASE AS CODLISTABASE,  " & _
              "ISNULL(RTRIM(T1.NUMLISTA),'') AS NUMLISTA1, ISNULL(RTRIM(T1.DESLISTA),'')AS DESLISTA1, " & _
             " T.REDONDEO,T.PORCENTAJE" & _
              " FROM TIPOLISTA T LEFT OUTER JOIN MONEDA M ON T.CODMONEDA=M.CODMONEDA" & _
              " LEFT OUTER JOIN TIPOLISTA T1 ON T.CODLISTABASE=T1.CODLISTA" & _
              " WHERE T.CODLISTA = " & codigo & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Returns the shared field, so its contents change on the next call.
        Return dtDescripcion
    End Function

#End Region

#End Region

End Class
