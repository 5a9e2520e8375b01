''' <summary>
''' Checks the balance queries of SentSaldoCliente.SaldoCliente, which return open data readers that
''' each test walks inside a Using block. The constructor replaces each table's rows through
''' Semilla.Filas. The fixtures mix paid and open debts, two currencies, cheques of several states
''' and due dates, and another client's rows, so each assertion shows which rows a query keeps.
''' </summary>
Public Class SaldoClientePrueba

    Private ReadOnly saldos As New SentSaldoCliente.SaldoCliente

    ' Client 1 owes instalments of a sale in GS (69.505, one paid off) and one in US (10 at 7.000), promissory notes of
    ' 13.901 GS and 10 US (one paid off), cheques in states '0' (one due after 31/03/2024, one before), '1' and '2', and
    ' cash-desk cheques in state '0' (one due after, one before) and '1'. Client 2 has rows of its own.
    Public Sub New()
        BaseDatos.Iniciar()
        Semilla.Filas("TIPOCOMPROBANTE(CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,NCREDITO,CODEMPRESA)", "1,'FAC','FACTURA',0,1")
        Semilla.Filas("MONEDA(CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,CODEMPRESA)", "1,'GS','GUARANIES',0,1", "2,'US','DOLARES',2,1")
        Semilla.Filas("ZONA(CODZONA,NUMZONA,DESZONA)", "1,'Z1','CENTRO'")
        Semilla.Filas("CLIENTES(CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,DIRECCION,LIMCREDITO,CODZONA,CODEMPRESA)", "1,'C1','PEREZ','JUAN','PALMA 100',500000,1,1", "2,'C2','GOMEZ','ANA','',0,1,1")
        ' Dates are written as 'yyyymmdd' strings, a form SQL Server reads the same under any
        ' language setting.
        Semilla.Filas("VENTAS(CODVENTA,CODEMPRESA,CODCLIENTE,CODCOMPROBANTE,CODMONEDA,COTIZACION1,NUMVENTA,FECHAVENTA)", "1,1,1,1,1,1,'001-0001','20240110'", "2,1,1,1,2,7000,'001-0002','20240112'", "3,1,2,1,1,1,'001-0003','20240115'")
        Semilla.Filas("FACTURACOBRAR(CODVENTA,CODNUMEROCUOTA,CODEMPRESA,FECHAVCTO,IMPORTECUOTA,SALDOCUOTA)", "1,1,1,'20240310',69505,0", "1,2,1,'20240410',69505,69505", "2,1,1,'20240210',10,10", "3,1,1,'20240101',999,999")
        Semilla.Filas("PAGARE(CODPAGARE,NUMPAGARE,DESPAGARE,CODCLIENTE,CODEMPRESA,CODMONEDA,COTIZACION1,IMPORTE,SALDOPAGARE,FECHAEMISION,FECHAVCTO)",
            "1,'PG1','PAGARE UNO',1,1,1,1,13901,13901,'20240110','20240510'", "2,'PG2','PAGARE DOS',1,1,1,1,5000,0,'20240110','20240120'", "3,'PG3','PAGARE TRES',1,1,2,7000,10,10,'20240112','20240420'", "4,'PG4','OTRO',2,1,1,1,99,99,'20240110','20240101'")
        Semilla.Filas("PAGAREFACTURA(CODPAGARE,CODVENTA,CODNUMEROCUOTA)", "1,1,2", "2,1,1", "3,2,1", "4,3,1")
        Semilla.Filas("ESTADOCHEQUE(CODESTADO,NUMESTADO,CODEMPRESA)", "1,'0',1", "2,'1',1", "3,'2',1")
        Semilla.Filas("TIPOFORMACOBRO(CODFORCOBRO,NUMFORCOBRO,DESFORCOBRO)", "2,'CHE','CHEQUE'")
        Semilla.Filas("COBRANZAS(CODCOBRANZA,CODEMPRESA,CODCLIENTE,CODFORCOBRO,VUELTOMR,COTIZACION1MR)", "1,1,1,2,0,1", "2,1,2,2,0,1")
        Semilla.Filas("CHEQUERECIBIDO(CODCOBRANZA,CODFORCOBRO,CODESTADO,FECHAVCTO,IMPORTE,COTIZACION1)",
            "1,2,1,'20240415',100,1", "1,2,1,'20240301',1000,1", "1,2,2,'20240101',200,1", "1,2,3,'20240101',300,1", "2,2,2,'20240101',7000,1")
        Semilla.Filas("CAJAFACTURASCOBRADAS(CODINGRESO,CODVENTA)", "5,1")
        Semilla.Filas("CAJACHEQUESRECIBIDOS(CODINGRESO,CODESTADO,FECHAVCTO,IMPORTE,COTIZACION1)", "5,1,'20240420',50,1", "5,1,'20240301',500,1", "5,2,'20240420',80,1")
    End Sub

    <Fact>
    Public Sub SaldoFacturaDaLasCuotasAbiertasPorVencimiento()
        ' Only client 1's open instalments are expected, earliest due first. The paid first
        ' instalment of sale 1 and client 2's sale 3 are left out.
        Using dr As SqlDataReader = saldos.SaldoFactura(1, 1)
            Dim filas As New List(Of String)
            While dr.Read()
                filas.Add(dr("TIPO").ToString.Trim & " " & dr("NRO_DEBITO") & " " & dr("CUOTA") & " " & CDec(dr("SALDO")).ToString("0") & " " & dr("DESMONEDA") & " " & CDate(dr("VENCIMIENTO")).ToString("dd/MM/yyyy"))
            End While
            Assert.Equal({"FAC 001-0002 1 10 DOLARES 10/02/2024", "FAC 001-0001 2 69505 GUARANIES 10/04/2024"}, filas.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SaldoPagareDaLosPagaresAbiertosPorVencimiento()
        Using dr As SqlDataReader = saldos.SaldoPagare(1, 1)
            Dim filas As New List(Of String)
            While dr.Read()
                filas.Add(dr("NUMPAGARE") & " " & CDec(dr("SALDO")).ToString("0") & " " & dr("DESMONEDA") & " " & dr("CUOTA") & " " & CDate(dr("VENCIMIENTO")).ToString("dd/MM/yyyy"))
            End While
            ' CUOTA is the instalment each note is tied to in PAGAREFACTURA: PG3 to instalment 1
            ' of sale 2, and PG1 to instalment 2 of sale 1. PG2 is paid and PG4 belongs to client
            ' 2, so neither appears.
            Assert.Equal({"PG3 10 DOLARES 1 20/04/2024", "PG1 13901 GUARANIES 2 10/05/2024"}, filas.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SaldoClienteConvierteLasOtrasMonedasYSumaLosCheques()
        ' In US at 6.950,50: notes 13.901 GS = 2 and 10 US, instalments 69.505 GS = 10 and 10 US, cheques 100 + 200 + 300.
        Using dr As SqlDataReader = saldos.SaldoCliente(1, 1, 2, "6.950,50", "31/03/2024")
            Assert.True(dr.Read())
            ' The total is 2 + 10 in notes, plus 10 + 10 in instalments, plus 600 in cheques,
            ' which gives 632. The state '0' cheque of 1000 due before the cut-off is excluded,
            ' and so are all the cash-desk cheques.
            Assert.Equal(632D, Math.Round(CDec(dr("SALDOCLIENTE")), 2))
            ' CLIENTE joins the surname and first name with " , ".
            Assert.Equal({"C1", "PEREZ , JUAN", "Z1"}, {dr("NUMCLIENTE"), dr("CLIENTE"), dr("NUMZONA")})
        End Using
    End Sub

    <Fact>
    Public Sub SaldoCliente2DaFacturasYChequesAparteConVencimientosYCuentas()
        Using dr As SqlDataReader = saldos.SaldoCliente2(1, 1, "31/03/2024")
            Assert.True(dr.Read())
            ' Instalments at each sale's rate: 69.505 + 10 x 7.000; cheques 100 + 200 + 300 and the cash-desk one of 50.
            Assert.Equal(139505D, CDec(dr("SALDOCLIENTE")))
            ' Cash-desk cheques count only in state '0' and due after the cut-off. So 50 is in,
            ' while 500 (due earlier) and 80 (state '1') are out.
            Assert.Equal(650D, CDec(dr("SALDOCHEQUE")))
            ' These are the earliest due dates among open notes (PG3, which falls before PG1) and
            ' among open instalments (sale 2's).
            Assert.Equal({#4/20/2024#, #2/10/2024#}, {CDate(dr("VENCIMIENTOPAGARE")), CDate(dr("VENCIMIENTOFACTURA"))})
            ' The counts are two open notes, PG1 and PG3, and two open instalments.
            Assert.Equal({2, 2}, {CInt(dr("CUENTAPAGARE")), CInt(dr("CUENTAFACTURA"))})
        End Using
    End Sub

End Class
