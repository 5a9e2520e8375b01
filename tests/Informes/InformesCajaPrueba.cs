/*
 * Checks the invoice-control and cash-register reports against data that each test writes itself.
 * Every test starts from Base(), which the constructor runs. It then adds sales with Facturas or
 * Venta and register movements with CajaDia or its own SQL. Next it calls one report method with
 * SQL filter fragments that use the report's aliases V, CI, CE and C. Last, it compares chosen
 * Detalle and Cabecera columns as pipe-joined text, so each expected array fixes both the values
 * and the row order.
 */
using Xunit;
using static InformesPruebas.D;

namespace InformesPruebas
{
    public class InformesCajaPrueba
    {
        /// <summary>
        /// xUnit creates a new instance for every test, so this reset runs before each test and no
        /// test sees another's rows.
        /// </summary>
        public InformesCajaPrueba() => Base();

        /// <summary>
        /// These filters are appended to the income and expense queries and cover both days of
        /// CajaDia on register 1.
        /// </summary>
        const string Ing = " AND CI.FECINGRESO BETWEEN '05/03/2024' AND '06/03/2024' AND C.NUMCAJA = 1",
            Egr = " AND CE.FECHAMOVIMIENTO BETWEEN '05/03/2024' AND '06/03/2024' AND C.NUMCAJA = 1";

        /// <summary>Register 1 on 05/03/2024: a sundry income, a cash sale's income paid by forma (with change), an
        /// expense and that day's closing; on 06/03/2024 another sundry income and no closing.</summary>
        static void CajaDia(int forma)
        {
            // Income 2 is a sale's income of 100000 with 5000 change, paid by one row of 105000 in
            // the given form. The closing balance of 140000 is 10000 initial plus 50000 plus
            // 105000, minus the 20000 expense and the 5000 change. The second day's income of
            // 30000 has no closing row.
            Sql($@"INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODEMPRESA, NUMCAJA, CODMONEDA, CODTIPOEGRESO, COTIZACION1, IMPORTE, VUELTO, FECINGRESO, FECGRA, OBSERVACION) VALUES
(1, 1, 1, 1, 1, 1, 1, 50000, NULL, '05/03/2024', '05/03/2024 08:00', 'APORTE'), (2, 0, 1, 1, 1, NULL, 1, 100000, 5000, '05/03/2024', '05/03/2024 09:00', NULL),
(3, 1, 1, 1, 1, 1, 1, 30000, NULL, '06/03/2024', '06/03/2024 08:00', NULL);
INSERT INTO CAJAFORMACOBRO (CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, IMPORTE) VALUES (1, 2, {forma}, 1, 1, 105000);
INSERT INTO CAJAEGRESOS (NUMCAJA, CODTIPOEGRESO, CODMONEDA, CODEMPRESA, IMPORTE, COTIZACION1, FECHAMOVIMIENTO, FECGRA, OBSERVACION) VALUES (1, 2, 1, 1, 20000, 1, '05/03/2024', '05/03/2024 10:00', 'LUZ');
INSERT INTO CAJACIERRE (NUMCIERRE, NUMCAJA, CODEMPRESA, FECCIERRE) VALUES (1, 1, 1, '05/03/2024');
INSERT INTO CAJASALDO (NUMCIERRE, CODMONEDA, COTIZACION1, SALDOINICIAL, SALDOCIERRE) VALUES (1, 1, 1, 10000, 140000);");
        }

        static void Facturas()
        {
            // Sale 1 is linked to income 2 below and so counts as collected. Sale 2 is a cash sale
            // with no link, sale 3 is on credit (modalidad 1) in currency 2 at 7000, sale 4 has
            // estado 1, and sale 5 falls in the next month, outside every range used.
            Venta(1, "1001", "05/03/2024", 0, 0, 1, "1", "0", "100000", "10000");
            Venta(2, "1002", "06/03/2024", 0, 0, 1, "1", "0", "50000", "0");
            Venta(3, "1003", "07/03/2024", 1, 0, 2, "7000", "0", "100", "10");
            Venta(4, "1004", "08/03/2024", 0, 1, 1, "1", "0", "50000", "0");
            Venta(5, "1005", "05/04/2024", 0, 0, 1, "1", "0", "1", "0");
            Sql("INSERT INTO CAJAFACTURASCOBRADAS (CODINGRESO, CODVENTA) VALUES (2, 1)");
        }

        [Fact]
        public void InfControlFacturasMarcaAnuladasYNoCobradas()
        {
            Facturas();
            var ds = Inf().infControlFacturas("01", "01", "01/03/2024", "31/03/2024", 1, "GUARANIES", "1", 0, "FACTURA",
                " AND V.FECHAVENTA BETWEEN '01/03/2024' AND '31/03/2024' AND V.CODEMPRESA = 1");
            // A cash sale's total goes in Numero2 (100000 + 10000 = 110000). The credit sale goes
            // in Numero3, converted at its rate: 110 × 7000 = 770000. Sale 2 shows NO COBRADO and
            // sale 4 shows ANULADO in place of the client.
            Assert.Equal(new[] {
                "01|CENTRAL|05/03/2024|1001|PEREZ JUAN|110000|",
                "01|CENTRAL|06/03/2024|1002|NO COBRADO|50000|",
                "01|CENTRAL|07/03/2024|1003|PEREZ JUAN||770000",
                "01|CENTRAL|08/03/2024|1004|ANULADO|50000|" },
                Filas(ds, "Campo1", "Campo2", "Campo3", "Numero1", "Campo4", "Numero2", "Numero3"));
            Assert.Equal("LA EMPRESA|01/03/2024|31/03/2024|FACTURA|1", Fila(Cab(ds), "Campo1", "Campo4", "Campo5", "Campo7", "Numero2"));
        }

        [Fact]
        public void InfControlFacturasConvierteOtraMonedaPorLaCotizacion()
        {
            Facturas();
            var ds = Inf().infControlFacturas("01", "01", "01/03/2024", "31/03/2024", 2, "DOLARES", "7.000", 2, "FACTURA",
                " AND V.FECHAVENTA BETWEEN '01/03/2024' AND '07/03/2024'");
            // The rate string 7.000 reaches the header as 7000, and guaraní amounts are divided by
            // it: 110000 / 7000 = 15.714…, compared as 15.71, and 50000 / 7000 gives 7.14. The
            // dollar credit sale stays at 110. The range ends before sale 4.
            Assert.Equal(new[] { "15.71|", "7.14|", "|110" }, Filas(ds, "Numero2", "Numero3"));
            Assert.Equal(7000m, Cab(ds)["Numero2"]);
        }

        [Fact]
        public void InfDiarioCajaAbreConElSaldoInicialDelCierreDelDia()
        {
            CajaDia(1);
            var ds = Inf().infDiarioCaja("CJ1", "CJ1", "05/03/2024", "05/03/2024", "07:00", "18:00", true, 1, "GUARANIES", "1", 0, 0,
                " AND CI.FECINGRESO = '05/03/2024'", " AND CE.FECHAMOVIMIENTO = '05/03/2024'");
            // With the last int at 0, the day opens with its closing's initial balance of 10000.
            // The 105000 is a cash income, the 5000 change is a negative income, and the expense
            // sits in Numero3 and Numero4. No SALDO REAL row appears.
            Assert.Equal(new[] {
                "05/03/2024|CJ1 - ANA|SALDO INICIAL|GS|10000|10000||",
                "05/03/2024|CJ1 - ANA|INGRESO VARIO|GS|50000|50000||",
                "05/03/2024|CJ1 - ANA|EFECTIVO POR FACTURAS CONTADO |GS|105000|105000||",
                "05/03/2024|CJ1 - ANA|GASTO|GS|||20000|20000",
                "05/03/2024|CJ1 - ANA|VUELTO|GS|-5000|-5000||" },
                Filas(ds, "Campo1", "Campo2", "Campo3", "Campo4", "Numero1", "Numero2", "Numero3", "Numero4"));
            Assert.Equal("LA EMPRESA|CJ1|07:00|18:00", Fila(Cab(ds), "Campo1", "Campo4", "Campo7", "Campo8"));
        }

        [Fact]
        public void InfDiarioCajaTipo1DaElSaldoRealYSinCierreDelDiaTomaElAnterior()
        {
            CajaDia(1);
            var ds = Inf().infDiarioCaja("CJ1", "CJ1", "05/03/2024", "06/03/2024", "", "", false, 1, "GUARANIES", "1", 0, 1, Ing, Egr);
            // With the last int at 1, a day that has a closing adds SALDO REAL with its closing
            // balance of 140000. The second day has no closing of its own, so it opens with the
            // previous closing's 140000. The expense's Numero1 is empty.
            Assert.Equal(new[] {
                "05/03/2024|SALDO INICIAL|10000", "05/03/2024|SALDO REAL|140000", "05/03/2024|INGRESO VARIO|50000",
                "05/03/2024|EFECTIVO POR FACTURAS CONTADO |105000", "05/03/2024|GASTO|", "05/03/2024|VUELTO|-5000",
                "06/03/2024|SALDO INICIAL|140000", "06/03/2024|INGRESO VARIO|30000" },
                Filas(ds, "Campo1", "Campo3", "Numero1"));
        }

        [Fact]
        public void InfDiarioCajaDaLosSaldosDeCadaCajaDelMismoDia()
        {
            Sql(@"INSERT INTO CAJA (NUMCAJA, NUMEROCAJA, CODCOBRADOR) VALUES (2, 'CJ2', 1);
INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODEMPRESA, NUMCAJA, CODMONEDA, CODTIPOEGRESO, COTIZACION1, IMPORTE, FECINGRESO) VALUES
(1, 1, 1, 1, 1, 1, 1, 50000, '05/03/2024'), (2, 1, 1, 2, 1, 1, 1, 30000, '05/03/2024');
INSERT INTO CAJACIERRE (NUMCIERRE, NUMCAJA, CODEMPRESA, FECCIERRE) VALUES (1, 1, 1, '05/03/2024'), (2, 2, 1, '05/03/2024');
INSERT INTO CAJASALDO (NUMCIERRE, CODMONEDA, COTIZACION1, SALDOINICIAL, SALDOCIERRE) VALUES (1, 1, 1, 10000, 60000), (2, 1, 1, 20000, 50000);");
            var ds = Inf().infDiarioCaja("CJ1", "CJ2", "05/03/2024", "05/03/2024", "", "", false, 1, "GUARANIES", "1", 0, 1,
                " AND CI.FECINGRESO = '05/03/2024'", " AND CE.FECHAMOVIMIENTO = '05/03/2024'");
            // Each register gets its own block, in register order, with the initial and closing
            // balances of its own closing row.
            Assert.Equal(new[] {
                "CJ1 - ANA|SALDO INICIAL|10000", "CJ1 - ANA|SALDO REAL|60000", "CJ1 - ANA|INGRESO VARIO|50000",
                "CJ2 - ANA|SALDO INICIAL|20000", "CJ2 - ANA|SALDO REAL|50000", "CJ2 - ANA|INGRESO VARIO|30000" },
                Filas(ds, "Campo2", "Campo3", "Numero1"));
        }

        [Fact]
        public void InfPlanillaRendicionCajaAgrupaPorTituloConTarjetasYNotasDeCredito()
        {
            CajaDia(4);
            // Income 2's payment is split into 65000 by credit note and 40000 by card, which
            // together still make 105000.
            Sql(@"UPDATE CAJAFORMACOBRO SET IMPORTE = 65000;
INSERT INTO CAJAFORMACOBRO (CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, IMPORTE) VALUES (2, 2, 2, 1, 1, 40000);
INSERT INTO CAJATARJETAS (CODFORMACOBRO, CODINGRESO, CODTARJETA) VALUES (2, 2, 1);
INSERT INTO TIPOTARJETA (CODTARJETA, NUMTIPOTARJE, DESTARJETA) VALUES (1, 'VI', 'VISA');");
            Venta(3, "1003", "05/03/2024", 1, 0, 2, "7000", "0", "100", "10");
            Venta(4, "1004", "05/03/2024", 0, 1, 1, "1", "0", "50000", "0");
            var ds = Inf().infPlanillaRendicionCaja("CJ1", "05/03/2024", 1, "GUARANIES", "1", 0, " AND CI.FECINGRESO = '05/03/2024' AND CI.NUMCAJA = 1",
                " AND CE.FECHAMOVIMIENTO = '05/03/2024' AND CE.NUMCAJA = 1", " AND V.FECHAVENTA = '05/03/2024' AND C.NUMCAJA = 1");
            // Rows are grouped by the section number in Campo11. The 5000 change stays under
            // EFECTIVO in section 1 even though no cash payment row exists. The credit sale shows
            // its 110 dollars in Numero1 and 770000 at the rate in Numero2.
            Assert.Equal(new[] {
                "1|Ventas por Factura Contado|EFE|EFECTIVO|GS|GUARANIES||||-5000|-5000",
                "1|Ventas por Factura Contado|NC|NOTA DE CREDITO|GS|GUARANIES||NC||65000|65000",
                "1|Ventas por Factura Contado|TAR|TARJETA|VI|VISA|TAR|||40000|40000",
                "2|Ventas por Factura Crédito|FAC 1003|FAC 1003 - PEREZ JUAN|US|DOLARES||||110|770000",
                "3|Facturas Anuladas|FAC 1004|FAC 1004 - PEREZ JUAN|GS|GUARANIES||||50000|50000",
                "4|Ingresos Varios|IV|INGRESO VARIO|GS|GUARANIES||||50000|50000",
                "5|Egresos Varios|GA|GASTO|GS|GUARANIES|||LUZ|20000|20000" },
                Filas(ds, "Campo11", "Campo12", "Campo3", "Campo4", "Campo5", "Campo6", "Campo7", "Campo10", "Campo13", "Numero1", "Numero2"));
            // Every detail row carries the requested day and the register label.
            Assert.True(ds.Tables["Detalle"].Select("Campo1 <> '05/03/2024' OR Campo2 <> 'CJ1 - ANA'").Length == 0);
            Assert.Equal("LA EMPRESA|05/03/2024|CJ1", Fila(Cab(ds), "Campo1", "Campo2", "Campo4"));
        }

        [Fact]
        public void InfRangoTotalConceptoCajaSumaCadaConceptoEnElRango()
        {
            CajaDia(2);
            var ds = Inf().infRangoTotalConceptoCaja("CJ1", "CJ1", "05/03/2024", "06/03/2024", 2, "DOLARES", "5.000", 2, 0, Ing, Egr);
            // Amounts are summed over both days and divided by the rate of 5000. Incomes of 50000
            // + 30000 = 80000 give 16, 105000 gives 21, the change of -5000 gives -1, and the
            // 20000 expense gives 4. Campo1 is 1 for incomes and 2 for expenses. With a card
            // payment the change is still listed under cash.
            Assert.Equal(new[] {
                "1|CJ1 - ANA|EFECTIVO POR FACTURAS CONTADO |-5000|-1||",
                "1|CJ1 - ANA|INGRESO VARIO|80000|16||",
                "1|CJ1 - ANA|TARJETA POR FACTURAS CONTADO |105000|21||",
                "2|CJ1 - ANA|GASTO|||20000|4" },
                Filas(ds, "Campo1", "Campo2", "Campo3", "Numero1", "Numero2", "Numero3", "Numero4"));
            Assert.Equal("LA EMPRESA|05/03/2024|06/03/2024|DOLARES", Fila(Cab(ds), "Campo1", "Campo2", "Campo3", "Campo6"));
        }
    }
}
