' Reads a client's open receivables from SQL Server and returns each result as a forward-only
' SqlDataReader. SaldoFactura and SaldoPagare list the open items, which are unpaid sale
' instalments and promissory notes, each sorted by due date. SaldoCliente and SaldoCliente2 return
' at most one row with the client's header data and balances summed by correlated subqueries.
' Every method takes a connection from ser.Abrir, builds its SQL with named parameters and runs it
' with CloseConnection. Only SaldoCliente catches errors; the other three let any exception reach
' the caller.
Imports System.Data.SqlClient
Imports System.Globalization
''' <summary>
''' cnn, cmd and dr are shared fields that every call overwrites. Each reader is returned with its
''' connection still open, and the caller has to read and close it; closing it closes the connection.
''' </summary>
Public Class SaldoCliente
    Private sql As String
    Private cmd As SqlCommand
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Dim cnn As SqlConnection

    ''' <summary>
    ''' Abrir supplies the connection each query runs on, and SaldoCliente passes that connection to
    ''' Cerrar when its query fails.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim cadenas As New Funcion.Cadenas

    Dim codA As Long
    Dim costo_promedio As Decimal
    Dim ds As DataSet
    Private myTrans As SqlTransaction
    Private strFecha As String
    Private formato As New CultureInfo("es-PY", True)
    Private fecha As Date
    Private fechaActual As Date
    ''' <summary>
    ''' Lists each instalment of the client's sales in this company whose SALDOCUOTA is above zero,
    ''' one row per instalment, with its voucher type and currency. The constant columns hold the
    ''' same value in every row: APAGAR is 0.00, FACPAG is 1, and CODPAGARE, COBMONEDA and
    ''' COBFORCOBRO are 0.
    ''' </summary>
    Public Function SaldoFactura(ByVal codcliente As Long, ByVal EmpCodigo As Long) As SqlDataReader
        cnn = ser.Abrir
        sql = ""
        ' The company filter applies only to FACTURACOBRAR. The comma joins act as inner joins, so
        ' an instalment whose sale has no matching voucher type or currency row is left out.
        sql = "SELECT TC.NUMTIPOCOMPRO AS TIPO, " & _
            "V.CODVENTA, V.NUMVENTA AS NRO_DEBITO, FC.SALDOCUOTA AS SALDO,  " & _
            "FC.CODNUMEROCUOTA AS CUOTA, 0.00 AS APAGAR, V.FECHAVENTA AS EMISION, " & _
            "FC.FECHAVCTO AS VENCIMIENTO, V.CODCLIENTE AS CLIENTE, V.CODMONEDA, " & _
            "V.COTIZACION1, RTRIM(M.DESMONEDA) AS DESMONEDA, 1 AS FACPAG, 0 AS CODPAGARE, " & _
            "0 as COBMONEDA, 0 as COBFORCOBRO " & _
            "FROM TIPOCOMPROBANTE TC, VENTAS V, FACTURACOBRAR FC, MONEDA M " & _
            "WHERE FC.CODEMPRESA = @EmpCodigo " & _
            "AND FC.CODVENTA = V.CODVENTA AND FC.SALDOCUOTA > 0 AND V.CODCLIENTE = @codcliente " & _
            "AND TC.CODCOMPROBANTE = V.CODCOMPROBANTE AND V.CODMONEDA = M.CODMONEDA " & _
            "ORDER BY FC.FECHAVCTO"
        ' There is no Catch, so an error while building or running the command reaches the caller;
        ' the empty Finally does nothing.
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@EmpCodigo", EmpCodigo)
            cmd.Parameters.AddWithValue("@codcliente", codcliente)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Lists the client's notes with SALDOPAGARE above zero, taking currency and rate from the sale
    ''' each note is linked to through PAGAREFACTURA. A note linked to more than one instalment
    ''' appears once per link with its full balance: a note with balance 500 tied to two instalments
    ''' gives two rows that both show SALDO 500.
    ''' </summary>
    Public Function SaldoPagare(ByVal codcliente As Long, ByVal EmpCodigo As Long) As SqlDataReader
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT P.CODPAGARE, RTRIM(P.NUMPAGARE) AS NUMPAGARE, " & _
            "RTRIM(P.DESPAGARE) AS DESPAGARE, P.SALDOPAGARE AS SALDO, " & _
            "P.FECHAEMISION AS EMISION, P.FECHAVCTO AS VENCIMIENTO, " & _
            "P.CODCLIENTE AS CLIENTE, P.IMPORTE , V.CODMONEDA, V.COTIZACION1, " & _
            "RTRIM(M.DESMONEDA) AS DESMONEDA, PF.CODNUMEROCUOTA AS CUOTA " & _
            "FROM PAGARE P, PAGAREFACTURA PF, VENTAS V, MONEDA M " & _
            "WHERE P.CODEMPRESA = @EmpCodigo " & _
            "AND P.CODPAGARE = PF.CODPAGARE AND PF.CODVENTA = V.CODVENTA AND V.CODMONEDA = M.CODMONEDA AND P.SALDOPAGARE > 0 AND P.CODCLIENTE = @codcliente " & _
            "ORDER BY P.FECHAVCTO"
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@EmpCodigo", EmpCodigo)
            cmd.Parameters.AddWithValue("@codcliente", codcliente)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns one row with the client's header, zone and SALDOCLIENTE, which totals notes, cheques
    ''' and instalments. Notes and instalments in codMoneda count at face value. Others are
    ''' multiplied by their own rate and divided by cotizacion, so a balance of 100 at rate 7000
    ''' with cotizacion 7000 counts as 100.
    ''' </summary>
    Public Function SaldoCliente(ByVal codcliente As Long, ByVal EmpCodigo As Long, ByVal codMoneda As Long, ByVal cotizacion As String, ByVal hastafecha As String) As SqlDataReader
        Dim valorCotizacion As Decimal
        cnn = ser.Abrir
        ' The rate arrives with '.' for thousands and ',' for decimals: '7.350,50' becomes
        ' '7350,50' and then '7350.50', which the invariant parse below reads as 7350.50.
        cotizacion = cotizacion.Replace(".", "")
        cotizacion = cotizacion.Replace(",", ".")
        sql = ""
        ' Cheques are added in three groups, by state code '0', '1' and '2', and only state '0' is
        ' limited to due dates after hastafecha. Each cheque counts as amount times rate minus its
        ' collection's change times that change's rate, with no division by cotizacion, and only
        ' for CODFORCOBRO 2. Each ESTADOCHEQUE lookup has to return a single row. The instalment
        ' subquery has no SALDOCUOTA filter. The ZONA inner join drops a client with no matching
        ' zone, which leaves the reader empty.
        sql = "SELECT CL.CODCLIENTE AS CODCLIENTE , " & _
            "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
            "RTRIM(CL.APELLIDO) + ' , ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & _
            "RTRIM(CL.DIRECCION) AS DIRECCION, " & _
            "CL.LIMCREDITO AS LIMITECREDITO, (" & _
            "ISNULL((SELECT SUM(CASE P.CODMONEDA WHEN @codMoneda THEN P.SALDOPAGARE ELSE P.SALDOPAGARE * P.COTIZACION1 / @cotizacion END) AS SALDOPAGARE FROM PAGARE P WHERE P.CODCLIENTE = CL.CODCLIENTE), 0) + " & _
            "ISNULL((SELECT SUM((CR.IMPORTE*CR.COTIZACION1)-(CB.VUELTOMR*CB.COTIZACION1MR)) FROM CHEQUERECIBIDO CR, COBRANZAS CB " & _
            "WHERE  CR.FECHAVCTO > CONVERT(DATETIME,@hastafecha,103) AND CR.CODESTADO = (SELECT CODESTADO FROM ESTADOCHEQUE EC WHERE EC.CODEMPRESA = @EmpCodigo AND EC.NUMESTADO = '0') AND CR.CODCOBRANZA = CB.CODCOBRANZA AND CB.CODCLIENTE = CL.CODCLIENTE AND CB.CODFORCOBRO = 2),0) + " & _
            "ISNULL((SELECT SUM((CR.IMPORTE*CR.COTIZACION1)-(CB.VUELTOMR*CB.COTIZACION1MR)) FROM CHEQUERECIBIDO CR, COBRANZAS CB " & _
            "WHERE CR.CODESTADO = (SELECT CODESTADO FROM ESTADOCHEQUE EC WHERE EC.CODEMPRESA = @EmpCodigo AND EC.NUMESTADO = '1') AND CR.CODCOBRANZA = CB.CODCOBRANZA AND CB.CODCLIENTE = CL.CODCLIENTE AND CB.CODFORCOBRO = 2),0) + " & _
            "ISNULL((SELECT SUM((CR.IMPORTE*CR.COTIZACION1)-(CB.VUELTOMR*CB.COTIZACION1MR)) FROM CHEQUERECIBIDO CR, COBRANZAS CB " & _
            "WHERE CR.CODESTADO = (SELECT CODESTADO FROM ESTADOCHEQUE EC WHERE EC.CODEMPRESA = @EmpCodigo AND EC.NUMESTADO = '2') AND CR.CODCOBRANZA = CB.CODCOBRANZA AND CB.CODCLIENTE = CL.CODCLIENTE AND CB.CODFORCOBRO = 2),0) + " & _
            "ISNULL((SELECT SUM(CASE V.CODMONEDA WHEN @codMoneda THEN FC.SALDOCUOTA ELSE FC.SALDOCUOTA * V.COTIZACION1 / @cotizacion END) AS SALDOFACTURA " & _
            "FROM FACTURACOBRAR FC, VENTAS V WHERE FC.CODVENTA = V.CODVENTA AND V.CODCLIENTE = CL.CODCLIENTE), 0)" & _
            ") AS SALDOCLIENTE, RTRIM(Z.NUMZONA) AS NUMZONA, RTRIM(Z.DESZONA) AS DESZONA " & _
            "FROM CLIENTES CL INNER JOIN ZONA Z ON CL.CODZONA = Z.CODZONA " & _
            "WHERE CL.CODEMPRESA = @EmpCodigo " & _
            "AND CL.CODCLIENTE = @codcliente"

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@EmpCodigo", EmpCodigo)
            cmd.Parameters.AddWithValue("@codcliente", codcliente)
            cmd.Parameters.AddWithValue("@codMoneda", codMoneda)
            ' If the cleaned text is not a number, the raw string is sent instead and SQL Server
            ' must convert it when the query runs, so a bad value surfaces in ExecuteReader and
            ' goes to the Catch.
            If Decimal.TryParse(cotizacion, NumberStyles.Number, CultureInfo.InvariantCulture, valorCotizacion) Then
                cmd.Parameters.AddWithValue("@cotizacion", valorCotizacion)
            Else
                cmd.Parameters.AddWithValue("@cotizacion", cotizacion)
            End If
            ' A Nothing date is sent as an empty string, which CONVERT with style 103 turns into
            ' 1900-01-01, so every state '0' cheque counts.
            cmd.Parameters.AddWithValue("@hastafecha", If(hastafecha, ""))
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            ' On any error the message is shown, the connection is closed through ser.Cerrar, and
            ' dr is cleared so that a reader from an earlier call is not returned. Callers must
            ' check for Nothing.
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            dr = Nothing
        Finally
        End Try

        Return dr
    End Function
    ''' <summary>
    ''' Returns one row with header data and separate totals: SALDOCLIENTE for instalments,
    ''' SALDOCHEQUE for cheques, and the earliest due date and count of open notes and of open
    ''' instalments. Unlike SaldoCliente, it takes no currency or rate and subtracts no change from
    ''' cheque amounts. Without the zone join, a client with no zone still gets a row.
    ''' </summary>
    Public Function SaldoCliente2(ByVal codcliente As Long, ByVal EmpCodigo As Long, ByVal hastafecha As String) As SqlDataReader
        cnn = ser.Abrir
        sql = ""
        ' SALDOCLIENTE covers invoices only, at each sale's own rate. Cheques are totalled
        ' separately in SALDOCHEQUE, which also adds cash-desk cheques. Those and the state '0'
        ' cheques both read @hastafecha as dd/mm/yyyy (style 103), whatever the server's date
        ' settings. The 'CHE' lookup has to return a single row. With no open notes or
        ' instalments, MIN gives NULL, and ISNULL with '' turns that into 1900-01-01. COUNT never
        ' returns NULL, so the counts come back as 0.
        sql = "SELECT CL.CODCLIENTE AS CODCLIENTE , " & _
            "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
            "RTRIM(CL.APELLIDO) + ' , ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & _
            "RTRIM(CL.DIRECCION) AS DIRECCION, " & _
            "CL.LIMCREDITO AS LIMITECREDITO, " & _
            "ISNULL((SELECT SUM(FC.SALDOCUOTA * V.COTIZACION1) AS SALDOFACTURA FROM FACTURACOBRAR FC, VENTAS V WHERE FC.CODVENTA = V.CODVENTA AND V.CODCLIENTE = CL.CODCLIENTE), 0) AS SALDOCLIENTE, " & _
            "(ISNULL((SELECT SUM((CR.IMPORTE*CR.COTIZACION1)) FROM CHEQUERECIBIDO CR, COBRANZAS CB " & _
            "WHERE  CR.FECHAVCTO > CONVERT(DATETIME,@hastafecha,103) AND CR.CODESTADO = (SELECT CODESTADO FROM ESTADOCHEQUE EC WHERE EC.CODEMPRESA = @EmpCodigo" & _
            " AND EC.NUMESTADO = '0') AND CR.CODCOBRANZA = CB.CODCOBRANZA AND CB.CODCLIENTE = CL.CODCLIENTE AND CB.CODFORCOBRO = (SELECT CODFORCOBRO FROM TIPOFORMACOBRO WHERE NUMFORCOBRO='CHE')),0) + " & _
            "ISNULL((SELECT SUM((CR.IMPORTE*CR.COTIZACION1)) FROM CHEQUERECIBIDO CR, COBRANZAS CB " & _
            "WHERE CR.CODESTADO = (SELECT CODESTADO FROM ESTADOCHEQUE EC WHERE EC.CODEMPRESA = @EmpCodigo" & _
            " AND EC.NUMESTADO = '1') AND CR.CODCOBRANZA = CB.CODCOBRANZA AND CB.CODCLIENTE = CL.CODCLIENTE AND CB.CODFORCOBRO = (SELECT CODFORCOBRO FROM TIPOFORMACOBRO WHERE NUMFORCOBRO='CHE')),0) + " & _
            "ISNULL((SELECT SUM((CR.IMPORTE*CR.COTIZACION1)) FROM CHEQUERECIBIDO CR, COBRANZAS CB " & _
            "WHERE CR.CODESTADO = (SELECT CODESTADO FROM ESTADOCHEQUE EC WHERE EC.CODEMPRESA = @EmpCodigo" & _
            " AND EC.NUMESTADO = '2') AND CR.CODCOBRANZA = CB.CODCOBRANZA AND CB.CODCLIENTE = CL.CODCLIENTE AND CB.CODFORCOBRO = (SELECT CODFORCOBRO FROM TIPOFORMACOBRO WHERE NUMFORCOBRO='CHE')),0) + " & _
            "ISNULL(( SELECT SUM(CH.IMPORTE*CH.COTIZACION1) FROM CAJACHEQUESRECIBIDOS CH, CAJAFACTURASCOBRADAS CFC, ESTADOCHEQUE E, VENTAS V WHERE CFC.CODINGRESO = CH.CODINGRESO AND CFC.CODVENTA = V.CODVENTA AND V.CODCLIENTE = CL.CODCLIENTE AND E.CODESTADO = CH.CODESTADO AND E.NUMESTADO = '0' AND CH.FECHAVCTO > CONVERT(DATETIME,@hastafecha,103)),0)) AS SALDOCHEQUE, " & _
            "ISNULL((SELECT MIN(P.FECHAVCTO) AS VENCIMIENTOPAGARE FROM PAGARE P WHERE P.CODCLIENTE = CL.CODCLIENTE AND P.SALDOPAGARE>0), '') AS VENCIMIENTOPAGARE, " & _
            "ISNULL((SELECT COUNT(P.FECHAVCTO) AS CUENTAPAGARE FROM PAGARE P WHERE P.CODCLIENTE = CL.CODCLIENTE AND P.SALDOPAGARE>0), '') AS CUENTAPAGARE, " & _
            "ISNULL((SELECT MIN(FC.FECHAVCTO) AS VENCIMIENTOFACTURA FROM FACTURACOBRAR FC, VENTAS V WHERE FC.CODVENTA = V.CODVENTA AND V.CODCLIENTE = CL.CODCLIENTE AND FC.SALDOCUOTA>0), '') AS VENCIMIENTOFACTURA, " & _
            "ISNULL((SELECT COUNT(FC.FECHAVCTO) AS CUENTAFACTURA FROM FACTURACOBRAR FC, VENTAS V WHERE FC.CODVENTA = V.CODVENTA AND V.CODCLIENTE = CL.CODCLIENTE AND FC.SALDOCUOTA>0), '') AS CUENTAFACTURA" & _
            "/*, RTRIM(Z.NUMZONA) AS NUMZONA, RTRIM(Z.DESZONA) AS DESZONA*/ " & _
            "FROM CLIENTES CL " & _
            "/*INNER JOIN ZONA Z ON CL.CODZONA = Z.CODZONA */" & _
            "WHERE CL.CODEMPRESA = @EmpCodigo " & _
            "AND CL.CODCLIENTE = @codcliente"
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@EmpCodigo", EmpCodigo)
            cmd.Parameters.AddWithValue("@codcliente", codcliente)
            cmd.Parameters.AddWithValue("@hastafecha", If(hastafecha, ""))
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try

    End Function
End Class
