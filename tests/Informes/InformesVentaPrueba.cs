/*
 * Tests the sale invoice printout and two sales listings. Invoice tests seed one sale with its
 * lines, then check the item rows, the header on the first Detalle row and the totals on the last.
 * Listing tests share the sales from Ventas and a fixed filter set, changing only the condition
 * text, total kind, mode and order.
 */
using System.Linq;
using Xunit;
using static InformesPruebas.D;

namespace InformesPruebas
{
    public class InformesVentaPrueba
    {
        public InformesVentaPrueba() => Base();

        /// <summary>
        /// The totals row is the last Detalle row. It holds the exempt, 5 % and 10 % subtotals, the
        /// grand total, the two VAT parts and their sum, then the amount in words and the note
        /// passed to the report.
        /// </summary>
        static string Pie(System.Data.DataSet ds) =>
            Fila(ds.Tables["Detalle"].Rows.Cast<System.Data.DataRow>().Last(), "Numero6", "Numero7", "Numero8", "Numero9", "Numero10", "Numero11", "Numero12", "Campo9", "Campo10");

        static string Letras(decimal total) => Funcion.Funcion.NumeroaLetras(total) + "----------";

        [Fact]
        public void ImpFacturaVentaDetallaLasLineasYAjustaElIvaAlGuardado()
        {
            Venta(1, "1001", "05/03/2024", 0, 0, 1, "1", "5000", "18614", "1386");
            Linea(1, 1, 1, "1", "5000", "5000", 0);
            Linea(1, 2, 2, "1", "10000", "10000", 5);
            Linea(1, 3, 3, "2", "5000", "5000", 10);
            // Each line lands in the column of its rate (0, 5 or 10), followed by a blank row and
            // the PIE row. The stored VAT 1386 is kept: 10000/11 rounds to 909, and the 5 % part
            // prints 477, one above 10000/21 ≈ 476.
            var ds = Inf().ImpFacturaVenta(1, 0, "PRES 9", true, "CJ1", "ANA");
            Assert.Equal(new[] { "ARROZ|1|5000|5000|0|0", "AZUCAR|1|10000|0|10000|0", "CERVEZA|2|5000|0|0|10000", "|||||", "PIE|||||" },
                Filas(ds, "Campo8", "Numero1", "Numero2", "Numero3", "Numero4", "Numero5"));
            Assert.Equal(" 1001 |X||5 DE MARZO DE 2024|PEREZ JUAN ( C1 )|800-1|CJ1 - ANA|P1",
                Fila(ds.Tables["Detalle"].Rows[0], "Campo2", "Campo3", "Campo4", "Campo5", "Campo6", "Campo7", "Campo10", "Campo17"));
            Assert.Equal("5000|10000|10000|25000|477|909|1386|" + Letras(25000) + "|PRES 9", Pie(ds));
            Assert.Equal("0", Fila(Cab(ds), "Numero1"));
        }

        [Fact]
        public void ImpFacturaVentaResumidaConDescuentoPorcentualDaSubtotalYDescuento()
        {
            Venta(2, "1002", "12/10/2024", 1, 0, 1, "1", "10000", "18363", "1637", "3000", "10");
            Linea(2, 1, 3, "1", "20000", "18000", 10);
            Linea(2, 2, 1, "1", "10000", "9000", 0);
            // With false, the lines collapse into one CONSUMISIÓN DE ALIMENTOS row. It is followed
            // by the undiscounted subtotals and a DESCUENTO 10 % row worth 1000 of 10000 and 2000
            // of 20000.
            var ds = Inf().ImpFacturaVenta(2, 0, "", false, "CJ1", "ANA");
            Assert.Equal(new[] { "CONSUMISIÓN DE ALIMENTOS|1|||", "SUB TOTALES SIN DESCUENTO||10000|0|20000", "DESCUENTO 10 %||1000|0|2000", "||||", "PIE||||" },
                Filas(ds, "Campo8", "Numero1", "Numero3", "Numero4", "Numero5"));
            Assert.Equal("1002||XXX|12 DE OCTUBRE DE 2024", Fila(ds.Tables["Detalle"].Rows[0], "Campo2", "Campo3", "Campo4", "Campo5"));
            // The net amounts give 9000 + 18000 = 27000. The 10 % VAT prints the stored 1637,
            // although 18000/11 rounds to 1636.
            Assert.Equal("9000|0|18000|27000|0|1637|1637|" + Letras(27000) + "|", Pie(ds));
        }

        [Fact]
        public void ImpFacturaVentaConDescuentoPorLineaLlevaLaDiferenciaAlCincoPorCiento()
        {
            Venta(3, "1003", "05/03/2024", 0, 0, 1, "1", "0", "30101", "1900", "2100");
            Linea(3, 1, 2, "2", "10500", "9450", 5, "10");
            Linea(3, 2, 3, "1", "11000", "11000", 10);
            var ds = Inf().ImpFacturaVenta(3, 0, "", true, "CJ1", "ANA");
            Assert.Equal(new[] { "AZUCAR|0|21000|0", "CERVEZA|0|0|11000", "SUB TOTALES SIN DESCUENTO|0|21000|11000", "DESCUENTO |0|2100|0", "PIE|||" },
                Filas(ds, "Campo8", "Numero3", "Numero4", "Numero5"));
            // 18901 is one above 21000 − 2100 = 18900, because the difference is carried in the 5
            // % column, which gives the total 29901. The VAT parts 900 and 1000 add up to the
            // stored 1900.
            Assert.Equal("0|18901|11000|29901|900|1000|1900|" + Letras(29901) + "|", Pie(ds));
        }

        /// <summary>Sale 1001 (cash, guaraníes) entered after sale 1002 (credit, dollars at 7000); an annulled sale.</summary>
        static void Ventas()
        {
            Venta(1, "1001", "05/03/2024", 0, 0, 1, "1", "0", "22000", "2000", fecgra: "07/03/2024 10:00");
            Venta(2, "1002", "06/03/2024", 1, 0, 2, "7000", "0", "10", "1", fecgra: "04/03/2024 09:00");
            Venta(3, "1003", "06/03/2024", 0, 1, 1, "1", "0", "5000", "0");
            Linea(1, 1, 1, "2", "7000", "6300", 0, "10");
            Linea(1, 2, 3, "1", "12000", "12000", 10);
            Linea(2, 1, 2, "1", "11", "11", 5);
            Linea(3, 1, 1, "1", "5000", "5000", 0);
        }

        /// <summary>
        /// All filters except the condition text, total kind, mode and order are fixed: company 1,
        /// guaraníes, March 2024, and single-value ranges for the other codes.
        /// </summary>
        static System.Data.DataSet Carga(string condiciones, byte total, byte modalidad, string orden) =>
            Inf().infControlCargaVentas(1, "GUARANIES", "1", 0, "01", "CENTRAL", "01", "CENTRAL", "C1", "PEREZ", "C1", "PEREZ",
                "V1", "LUIS", "V1", "LUIS", "FAC", "FACTURA", "FAC", "FACTURA", "1", "9999", "Z1", "NORTE", "Z1", "NORTE",
                "GS", "GUARANIES", "US", "DOLARES", "01/03/2024", "31/03/2024", condiciones, 1, total, 1, modalidad, orden);

        [Fact]
        public void InfControlCargaVentasPorFechaDeVenta()
        {
            Ventas();
            // The annulled sale 1003 is absent. Dollar sale 1002 shows 11 in Numero13 and 11 ×
            // 7000 = 77000 in Numero5. The P1 line of 1001 shows gross 2 × 7000 = 14000 and net
            // 12600 after its 10 % discount.
            var ds = Carga(" AND V.FECHAVENTA BETWEEN '01/03/2024' AND '31/03/2024'", 1, 0, "V.FECHAVENTA");
            Assert.Equal(new[] {
                "05/03/2024|1001|P1|NORTE|MINORISTA|CONTADO|2|14000|12600|24000",
                "05/03/2024|1001|P3|NORTE|MINORISTA|CONTADO|1|12000|12000|24000",
                "06/03/2024|1002|P2|NORTE|MINORISTA|CRÉDITO|1|11|77000|77000" },
                Filas(ds, "Campo2", "Campo4", "Campo8", "Campo12", "Campo10", "Campo13", "Numero2", "Numero13", "Numero5", "Numero12"));
            Assert.Equal("LA EMPRESA|GUARANIES|1|Minorista|TODOS|CENTRAL", Fila(Cab(ds), "Campo1", "Campo2", "Numero2", "Campo3", "Campo4", "Campo16"));
        }

        [Fact]
        public void InfControlCargaVentasPorFechaDeIngresoConTotalNeto()
        {
            Ventas();
            // Ordered by entry date, 1002 (entered 04/03) comes before 1001 (entered 07/03). With
            // total 0, Numero13 holds the net 12600 instead of the gross 14000.
            var ds = Carga(" AND V.FECGRA BETWEEN '01/03/2024' AND '31/03/2024'", 0, 2, "V.FECGRA");
            Assert.Equal(new[] { "04/03/2024|1002|11", "07/03/2024|1001|12600", "07/03/2024|1001|12000" }, Filas(ds, "Campo2", "Campo4", "Numero13"));
            Assert.Equal("CRÉDITO", Cab(ds)["Campo4"]);
        }

        [Fact]
        public void InfMovimientoVentaListaCadaProductoEnLaMonedaDelInforme()
        {
            Ventas();
            // Amounts are converted at 7000 per dollar and shown to two decimals. For P1, 14000
            // gives 2 and its 1400 discount gives 0.2, and for P3, 12000 gives 1.71. Dollar sale
            // 1002 keeps 11.
            var ds = Inf().InfMovimientoVenta(2, "DOLARES", "7.000", 2, "01", "CENTRAL", "01", "CENTRAL", "C1", "PEREZ", "C1", "PEREZ",
                "V1", "LUIS", "V1", "LUIS", "P1", "ARROZ", "P3", "CERVEZA", "01/03/2024", "31/03/2024", "CJ1", "CJ1",
                "T1", "MAÑANA", "T1", "MAÑANA", " AND V.FECHAVENTA BETWEEN '01/03/2024' AND '31/03/2024'", 1, 0, 0);
            Assert.Equal(new[] {
                "P1|05/03/2024|FACTURA|1001|PEREZ JUAN|LUIS|CONTADO|CJ1|T1   MAÑANA|14000|1400|2|0.2|3",
                "P2|06/03/2024|FACTURA|1002|PEREZ JUAN|LUIS|CRÉDITO|CJ1|T1   MAÑANA|11|0|11|0|3",
                "P3|05/03/2024|FACTURA|1001|PEREZ JUAN|LUIS|CONTADO|CJ1|T1   MAÑANA|12000|0|1.71|0|3" },
                Filas(ds, "Campo10", "Campo2", "Campo3", "Campo4", "Campo5", "Campo7", "Campo12", "Campo13", "Campo14",
                    "Numero4", "Numero5", "Numero6", "Numero7", "Numero8"));
            Assert.Equal("LA EMPRESA|DOLARES|7000|ARROZ|CERVEZA", Fila(Cab(ds), "Campo1", "Campo14", "Numero2", "Campo22", "Campo23"));
        }
    }
}
