''' <summary>
''' Writes the audit rows. Each method runs on the command it is handed, which the caller has bound
''' to its connection and transaction, so the audit row is kept or undone with the caller's change.
''' The alta, modificacion and baja flags tell an insert (1,0,0), an update (0,1,0) or a delete (0,0,1).
''' </summary>
Public Class Auditoria

    ''' <summary>Audit row of a change to a master table (AUDITORIATABLA).</summary>
    Public Sub InsertarTabla(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
        Ejecutar(cmd, "INSERT INTO AUDITORIATABLA(TABLA, CODIGO, DESCRIPCION, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                 "VALUES(@TABLA, @CODIGO, @DESCRIPCION, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA, GETDATE())", _
                 tabla, codigo, descripcion, alta, modificacion, baja, codUsuario, codEmpresa)
    End Sub

    ''' <summary>Audit row of a movement such as a sale or a cash closing (AUDITORIAMOVIMIENTO).</summary>
    Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal comprobante As String, ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal fechaMovimiento As String, ByVal detalle As String, ByVal importe As String, ByVal cantidad As String, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
        Ejecutar(cmd, "INSERT INTO AUDITORIAMOVIMIENTO(MODULO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHA, FECHAMOVIMIENTO, DETALLE, IMPORTE, CANTIDAD, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                 "VALUES(@MODULO, @SUCURSAL, @COMPROBANTE, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHA, @FECHAMOVIMIENTO, @DETALLE, @IMPORTE, @CANTIDAD, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA, GETDATE())", _
                 modulo, sucursal, comprobante, numero, moneda, cotizacion1, cotizacion2, fecha, fechaMovimiento, detalle, importe, cantidad, alta, modificacion, baja, codUsuario, codEmpresa)
    End Sub

    ' Runs the INSERT on the caller's command, its @names taking the values in order, then clears
    ' the parameters so that the caller can go on using the command.
    Private Sub Ejecutar(ByVal cmd As SqlCommand, ByVal sql As String, ByVal ParamArray valores() As Object)
        Dim nombres As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(sql.Substring(sql.IndexOf("VALUES")), "@\w+")
        cmd.CommandText = sql
        cmd.Parameters.Clear()
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue(nombres(i).Value, If(valores(i), ""))
        Next
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
    End Sub

End Class
