/*
 * Tests the receipt and cash-income printouts. The constructor seeds two collections for company
 * 1: 10 pays invoices in March, and 11 pays no invoice in October. Each test adds the breakdown,
 * cheque or income rows it needs before calling the report. Expected dates and amounts in words
 * are built by the two helpers so that they match the printed layout.
 */
using Xunit;
using static InformesPruebas.D;

namespace InformesPruebas
{
    public class InformesReciboPrueba
    {
        public InformesReciboPrueba()
        {
            Base();
            Sql(@"INSERT INTO COBRANZAS (CODCOBRANZA, CODEMPRESA, CODUSUARIO, CODCLIENTE, CODCOMPROBANTE, NUMCOMPROBANTE, CODMONEDA, MON_CODMONEDA, CODFORCOBRO, FECHACOBRO, IMPORTERECIBO, IMPORTECOBRO) VALUES
(10, 1, 7, 1, 2, '001-0005', 1, 1, 1, '05/03/2024', 150000, 150000), (11, 1, 7, 1, 2, '001-0006', 1, 1, 3, '12/10/2024', 300000, 300000);");
        }

        /// <summary>Day, month name and the year's last two digits as the preprinted form places them.</summary>
        static string Fecha(string dia, string mes) => dia + new string(' ', 24) + mes + new string(' ', 23) + "24";

        /// <summary>
        /// Receipts follow the amount in words with ".------", which is shorter than the invoice
        /// filler.
        /// </summary>
        static string Letras(decimal importe) => Funcion.Funcion.NumeroaLetras(importe) + ".------";

        [Fact]
        public void ImpReciboDaUnaFilaPorBilleteYNombraLasFacturasCobradas()
        {
            Sql(@"INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES (1, 10, 1, 1);
INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA) VALUES (1, 1);
INSERT INTO DESGLOSEBILLETEDET (CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE) VALUES (1, 1, 1, 1, 50000), (1, 1, 2, 1, 100000);
INSERT INTO BILLETES (CODBILLETE, DESBILLETE) VALUES (1, '50.000'), (2, '100.000');
INSERT INTO FACTURAAFECTADA (CODCOBRANZA, CODVENTA) VALUES (10, 2), (10, 1);");
            Venta(1, "1001", "15/03/2024", 1, 0, 1, "1", "0", "100000", "0");
            Venta(2, "1002", "02/04/2024", 1, 0, 1, "1", "0", "50000", "0");
            // The breakdown's two bill lines give two identical rows. The concept lists the
            // invoices' months in date order, 03/2024 before 04/2024, even though FACTURAAFECTADA
            // holds sale 2 first.
            var ds = Inf().impRecibo(10);
            var fila = "1|( 001-0005 )|( OPERADOR :ANA )|" + Fecha("5", "MARZO") + "|PEREZ JUAN ( C1 )|COBRO FACTURA 03/2024, 04/2024|"
                + Letras(150000) + "|150000";
            Assert.Equal(new[] { fila, fila }, Filas(ds, "Campo1", "Campo2", "Campo10", "Campo5", "Campo6", "Campo4", "Campo9", "Numero9"));
        }

        [Fact]
        public void ImpReciboSinFacturaEsCobroAnticipadoConUnaFilaPorCheque()
        {
            Sql(@"INSERT INTO BANCO (CODBANCO, DESBANCO) VALUES (1, 'BANCO UNO');
INSERT INTO CHEQUERECIBIDO (CODCOBRANZA, COB_CODMONEDA, CODFORCOBRO, CODBANCO, NUMCHEQUE, FECHAVCTO, IMPORTE) VALUES
(11, 1, 3, 1, 'CH1', '20/10/2024', 200000), (11, 1, 3, 1, 'CH2', '30/10/2024', 100000), (10, 1, 3, 1, 'CH3', '30/10/2024', 100000);");
            // Collection 11 has no affected invoice, so its concept is COBRO ANTICIPADO. Its two
            // cheques give two rows, and CH3 of collection 10 is left out. Each row carries the
            // receipt total 300000, not the cheque amount.
            var ds = Inf().impRecibo(11);
            var fila = "COBRO ANTICIPADO |" + Fecha("12", "OCTUBRE") + "|300000";
            Assert.Equal(new[] { fila, fila }, Filas(ds, "Campo4", "Campo5", "Numero9"));
        }

        [Fact]
        public void ImpCajaIngresosImprimeElIngresoConSuConcepto()
        {
            Sql(@"INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODEMPRESA, NUMCAJA, CODMONEDA, CODTIPOEGRESO, IMPORTE, FECINGRESO, OBSERVACION)
VALUES (20, 1, 1, 1, 1, 1, 75000, '05/03/2024', 'APORTE DEL SOCIO'), (21, 1, 1, 1, 1, 2, 1000, '05/03/2024', 'OTRO')");
            // Only ingress 20 is printed. Its CODTIPOEGRESO 1 prints as INGRESO VARIO, and its
            // OBSERVACION becomes the concept.
            var ds = Inf().impCajaIngresos(20);
            Assert.Equal(new[] { "1|" + Fecha("5", "MARZO") + "|APORTE DEL SOCIO|INGRESO VARIO|" + Letras(75000) + "|75000" },
                Filas(ds, "Campo1", "Campo5", "Campo6", "Campo4", "Campo9", "Numero9"));
        }
    }
}
