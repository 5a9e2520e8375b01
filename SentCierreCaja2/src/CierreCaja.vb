' Records a cash register closing and checks or reads data that a closing depends on, all through
' SQL Server. RealizarCierre runs every write of a closing in one transaction on one connection:
' the closing header, one balance row per currency passed in, then zero-closing rows for
' currencies left over from the previous closing. Each step finds "the previous closing" as the
' highest other NUMCIERRE for the same register and company, so the header insert must come first.
' The working fields such as sql, cnn and the quote strings are shared by all methods and keep
' their values between calls.
Imports System.Data.SqlClient
Imports System.Globalization

Public Class CierreCaja

    Dim ser As New BD.ABD()
    Dim max As New Funcion.Funcion()
    Private sql As String

    ''' <summary>
    ''' The transaction is set by RealizarCierre and used by its commit and its rollback.
    ''' </summary>
    Dim myTrans As SqlTransaction
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection

    Dim strFecha As String
    Dim formato As CultureInfo
    Dim fecha As Date
    Dim fechaActual As Date

    ''' <summary>
    ''' These text fields hold values converted to SQL decimal notation, and they are overwritten
    ''' for each row in RealizarCierre.
    ''' </summary>
    Dim cotizacion1 As String
    Dim cotizacion2 As String
    Dim importe As String
    Dim i As Integer

    Sub New()
        formato = New System.Globalization.CultureInfo("es-PY", True)
    End Sub

    ''' <summary>
    ''' dtSaldo must have the columns Cotizacion1, Cotizacion2, Importe and CodMoneda, with numbers
    ''' written with "." for thousands and "," for decimals. It returns True only after the commit;
    ''' on any error it rolls back and returns False.
    ''' </summary>
    Public Function RealizarCierre(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, _
                                   ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal dtSaldo As DataTable) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim maximo As Long
        cnn = ser.Abrir()

        ' Snapshot isolation is used, and the name "CierreCaja" is the one the rollback below
        ' refers to.
        myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "CierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            ' The number is taken inside the transaction, and its lock holds back another
            ' register's closing until the commit, so two closings never get the same number.
            maximo = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn, myTrans)
            ' A result of 0 from MaximoMas1 becomes closing number 1.
            If maximo = 0 Then
                maximo = 1
            End If
            'INSERTAMOS EL CIERRE
            sql = ""
            ' @ULTIMAFECHA is the FECCIERRE of this register's highest-numbered closing, formatted
            ' as dd/mm/yyyy (style 103). The new closing opens on that date, or on its own closing
            ' date when the register has no earlier closing.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME SET @ULTIMAFECHA = (SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) FROM CAJACIERRE CC WHERE CC.NUMCIERRE = " & _
                 "(SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI WHERE CCI.NUMCAJA = " & numCaja & " AND CCI.CODEMPRESA = " & codEmpresa & _
                "))" & _
                "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA) " & _
                "VALUES(" & maximo & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & _
                ", ISNULL(@ULTIMAFECHA, @FECHACIERRE), @FECHACIERRE, GETDATE()) "

            cmd.CommandText = sql
            ' A null date is sent as an empty string. This parameter stays on cmd only until the
            ' Clear in the loop.
            cmd.Parameters.Add("@FECHACIERRE", SqlDbType.VarChar).Value = If(fechaCierre, "")
            cmd.ExecuteNonQuery()

            'INSERTAMOS EL SALDO
            For Me.i = 0 To dtSaldo.Rows.Count - 1
                ' Example: "1.234,56" loses its dots to give "1234,56", and the comma then becomes
                ' a point, giving "1234.56".
                cotizacion1 = dtSaldo.Rows.Item(i).Item("Cotizacion1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = dtSaldo.Rows.Item(i).Item("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                importe = dtSaldo.Rows.Item(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")


                sql = ""
                ' The previous closing is this register's latest one for the company, leaving out
                ' the closing inserted above. Its closing balance for the currency becomes this
                ' opening balance, or 0 when there is none.
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) SET @SALDOINICIAL = ISNULL((SELECT CS.SALDOCIERRE  AS SALDOINICIAL FROM CAJACIERRE C, CAJASALDO CS WHERE C.NUMCIERRE = CS.NUMCIERRE AND C.CODEMPRESA = " & codEmpresa & _
                " AND C.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI WHERE CCI.NUMCIERRE <> " & maximo & " AND CCI.NUMCAJA = " & numCaja & " AND CCI.CODEMPRESA = " & codEmpresa & ") AND CS.CODMONEDA = @CODMONEDA ), 0) " & _
                "INSERT INTO CAJASALDO(NUMCIERRE,CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE) " & _
                "VALUES(" & maximo & ", @CODMONEDA, @COTIZACION1, @COTIZACION2, @SALDOINICIAL, @IMPORTE) "
                cmd.CommandText = sql
                ' Clear runs on every row so that each insert carries only its own currency's
                ' parameters.
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@CODMONEDA", dtSaldo.Rows.Item(i).Item("CodMoneda")))
                cmd.Parameters.Add("@COTIZACION1", SqlDbType.VarChar).Value = cotizacion1
                cmd.Parameters.Add("@COTIZACION2", SqlDbType.VarChar).Value = cotizacion2
                cmd.Parameters.Add("@IMPORTE", SqlDbType.VarChar).Value = importe
                cmd.ExecuteNonQuery()
            Next
            ' The carry-forward query below takes no parameters, so the last row's parameters are
            ' removed.
            cmd.Parameters.Clear()

            sql = ""

            ' Carries forward every currency that had a non-zero closing balance in this register's
            ' previous closing but was not saved in the new one. It keeps the old balance as the opening
            ' balance and 0 as the closing balance.
            sql = "SELECT CS.CODMONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE  AS SALDOINICIAL " & _
                        "FROM CAJACIERRE C, CAJASALDO CS " & _
                        "WHERE(C.NUMCIERRE = CS.NUMCIERRE) " & _
                        "AND C.CODEMPRESA = " & codEmpresa & " " & _
                        "AND C.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI WHERE CCI.NUMCIERRE <> " & maximo & " AND CCI.NUMCAJA = " & numCaja & " AND CCI.CODEMPRESA = " & codEmpresa & ") " & _
                        "AND CS.CODMONEDA NOT IN(SELECT CODMONEDA FROM CAJASALDO WHERE NUMCIERRE = " & maximo & ") AND CS.SALDOCIERRE <> 0 "
            cmd.CommandText = sql
            ' The reader uses the same connection and transaction, so it has to be closed before
            ' the batch below can run on cmd.
            dr = cmd.ExecuteReader()
            Try
                sql = ""
                While dr.Read()
                    ' Values read back from the database get the same dot and comma conversion
                    ' because they are joined straight into the SQL text without quotes.
                    cotizacion1 = dr.Item("COTIZACION1")
                    cotizacion1 = cotizacion1.Replace(".", "")
                    cotizacion1 = cotizacion1.Replace(",", ".")

                    cotizacion2 = dr.Item("COTIZACION2")
                    cotizacion2 = cotizacion2.Replace(".", "")
                    cotizacion2 = cotizacion2.Replace(",", ".")

                    importe = dr.Item("SALDOINICIAL")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    ' The inserts are joined into one batch, one line per carried-forward
                    ' currency, and the batch runs in a single call.
                    sql = sql & "INSERT INTO CAJASALDO(NUMCIERRE,CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE) " & _
                    "VALUES(" & maximo & ", " & dr.Item("CODMONEDA") & ", " & cotizacion1 & ", " & cotizacion2 & ", " & importe & ", 0) " & vbNewLine
                End While
            Catch ex As Exception
                MsgBox(ex.ToString)
                Throw
            Finally
                dr.Close()
            End Try
            ' The batch is empty when the previous closing had no leftover non-zero currency, or
            ' when there was no previous closing.
            If sql <> "" Then
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            'COMMIT-ROLLBACK
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' If the rollback itself fails while the transaction still has a connection, the
            ' function returns False without showing the message.
            Try
                myTrans.Rollback("CierreCaja")
            Catch ex2 As Exception
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ' The connection is passed to ser.Cerrar on every path, including after the Return
            ' statements.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' It returns True when the register has a closing in shift CodTurno for the company and the
    ''' date meets the condition forma against the register's latest FECCIERRE over all shifts. If
    ''' the register has no closing, MAX is NULL, no row matches and the result is False.
    ''' </summary>
    Public Function VerificarCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String, ByVal CodTurno As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As SqlDataReader
        sql = ""
        ' forma is joined into the SQL text, so it must be one of the six comparison operators.
        ' Any other value, including Nothing, returns False without running a query.
        Select Case If(forma, "").Trim()
            Case "=", "<", ">", "<=", ">=", "<>"
            Case Else
                Return False
        End Select
        sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " & numCaja & " AND C.CODTURNO = " & CodTurno & " AND C.CODEMPRESA = " & codEmpresa & _
                " AND ( CAST(@FECHACIERRE AS DATETIME) " & forma & " (SELECT MAX(CC.FECCIERRE) FROM CAJACIERRE CC " & _
                " WHERE CC.NUMCAJA = " & numCaja & "  /*AND CC.CODTURNO = " & CodTurno & "*/ AND CC.CODEMPRESA = " & codEmpresa & " )) "
        Try
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The server converts this text to DATETIME through CAST, so its meaning depends on
            ' the server's date format.
            cmd.Parameters.Add("@FECHACIERRE", SqlDbType.VarChar).Value = If(fechaCierre, "")

            rdr = cmd.ExecuteReader()
            If rdr.HasRows() Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If Not rdr Is Nothing Then
                rdr.Close()
            End If
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' For each currency of the company, it gets the rate with the latest FECHAMOVIMIENTO for that
    ''' currency. A missing factor is read as 0, and the date is returned as dd/mm/yyyy text.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As SqlDataReader
        sql = ""
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " & _
        "FROM MONEDA M, COTIZACION C " & _
        "WHERE(M.CODMONEDA = C.CODMONEDA) " & _
        "AND M.CODEMPRESA = " & codigo_empresa & " " & _
        "AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql

            ' The reader is returned open, and the caller must close it; closing it closes the
            ' connection. On error the connection is closed and the function returns Nothing.
            rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return rdr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally

        End Try

    End Function
End Class
