// Shared rows and readers of the report tests: every test starts from Base() (tables emptied,
// the catalogue rows put back) and reads the report's Detalle rows as "col|col|..." text.
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using Comun;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace InformesPruebas
{
    static class D
    {
        /// <summary>
        /// A new report object for each call. The company name given here is what the header checks
        /// expect in Cabecera.Campo1, and Informes.xml is looked up in the test output directory.
        /// </summary>
        public static TalnoTec.Informes Inf() =>
            new TalnoTec.Informes(1, "LA EMPRESA", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Informes.xml"));

        public static void Sql(string sql) => BaseDatos.Ejecutar(sql);

        public static void Base()
        {
            // The tests share one database, which is why the assembly turns off parallel test
            // runs. Any table that a new test writes to belongs in this list, so the next test
            // starts without its rows.
            BaseDatos.Iniciar();
            BaseDatos.Vaciar("MONEDA", "SUCURSAL", "CLIENTES", "COBRADOR", "CAJA", "USUARIO", "TIPOCOMPROBANTE", "TIPOEGRESO",
                "TIPOFORMACOBRO", "VENDEDOR", "ZONA", "TURNO", "IVA", "UNIDADMEDIDA", "PRODUCTOS", "VENTAS", "VENTASDETALLE",
                "CAJAINGRESOS", "CAJAEGRESOS", "CAJAFORMACOBRO", "CAJAFACTURASCOBRADAS", "CAJATARJETAS", "TIPOTARJETA",
                "CAJACIERRE", "CAJASALDO", "COBRANZAS", "DESGLOSEBILLETE", "DESGLOSEBILLETEDETALLE", "DESGLOSEBILLETEDET",
                "BILLETES", "DEFINIDOS", "CHEQUERECIBIDO", "BANCO", "FACTURAAFECTADA", "TIPOLISTA", "PRECIOPRIORIDAD");
            // These are the catalogue codes that later rows rely on: currencies 1 and 2, register
            // 1 whose collector 1 has user 7, voucher types 1 (invoice) and 2, income and expense
            // types 1 and 2, collection forms 1 to 4, and tax codes 1, 2 and 3 for 0, 5 and 10
            // percent.
            Sql(@"INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA) VALUES (1, 'GS', 'GUARANIES'), (2, 'US', 'DOLARES');
INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (1, '01', 'CENTRAL', 1);
INSERT INTO CLIENTES (CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE, RUC, NUMCEDULA, DIRECCION, TELEFONO, CODZONA, LIMCREDITO) VALUES (1, 'C1', 'PEREZ', 'JUAN', '800-1', '123', 'CALLE 1', '021555', 1, 0);
INSERT INTO COBRADOR (CODCOBRADOR, DESCOBRADOR, USUARIO) VALUES (1, 'ANA', 7);
INSERT INTO CAJA (NUMCAJA, NUMEROCAJA, CODCOBRADOR) VALUES (1, 'CJ1', 1);
INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, CODEMPRESA) VALUES (7, 'ANA', 1);
INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (1, 'FAC', 'FACTURA'), (2, 'REC', 'RECIBO');
INSERT INTO TIPOEGRESO (CODTIPOEGRESO, NUMTIPOEGRESO, DESTIPOEGRESO) VALUES (1, 'IV', 'INGRESO VARIO'), (2, 'GA', 'GASTO');
INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO) VALUES (1, 'EFE', 'EFECTIVO'), (2, 'TAR', 'TARJETA'), (3, 'CHE', 'CHEQUE'), (4, 'NC', 'NOTA DE CREDITO');
INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR, DESVENDEDOR) VALUES (1, 'V1', 'LUIS');
INSERT INTO ZONA (CODZONA, NUMZONA, DESZONA) VALUES (1, 'Z1', 'NORTE');
INSERT INTO TURNO (CODTURNO, NUMTURNO, DESTURNO) VALUES (1, 'T1', 'MAÑANA');
INSERT INTO IVA (CODIVA, PORCENTAJEIVA) VALUES (1, 0), (2, 5), (3, 10);
INSERT INTO UNIDADMEDIDA (CODMEDIDA, DESMEDIDA) VALUES (1, 'UNIDAD');
INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODIVA, CODMEDIDA) VALUES (1, 'P1', 'ARROZ', 1, 1), (2, 'P2', 'AZUCAR', 2, 1), (3, 'P3', 'CERVEZA', 3, 1);");
        }

        /// <summary>A sale of client 1 at branch 1 by user 7 on register 1; amounts as T-SQL numbers.</summary>
        public static void Venta(int cod, string num, string fecha, int modalidad, int estado, int moneda, string cot,
            string exenta, string gravada, string iva, string descuento = "0", string porcentaje = "0", string fecgra = null)
        {
            // Only num, fecha and fecgra are quoted. cot and the amounts go in as bare T-SQL
            // literals, so they need a period as the decimal separator. FECGRA falls back to the
            // sale date when fecgra is null. Vendor, user, register, shift, sale type and price
            // type are fixed at 1, 7, 1, 1, 1 and 1.
            Sql($@"INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODCLIENTE, CODMONEDA,
COTIZACION1, CODVENDEDOR, CODUSUARIO, NUMCAJA, CODTURNO, TIPOVENTA, MODALIDADPAGO, TIPOPRECIO, ESTADO, PORCENTAJEDESCUENTO,
TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, FECGRA) VALUES ({cod}, 1, 1, 1, '{num}', '{fecha}', 1, {moneda}, {cot},
1, 7, 1, 1, 1, {modalidad}, 1, {estado}, {porcentaje}, {exenta}, {gravada}, {iva}, {descuento}, '{fecgra ?? fecha}')");
        }

        /// <summary>
        /// DESC is bracketed because it is a T-SQL keyword; the commission percentage is always 3.
        /// </summary>
        public static void Linea(int venta, int linea, int producto, string cantidad, string bruto, string neto, int iva, string desc = "0") =>
            Sql($@"INSERT INTO VENTASDETALLE (CODVENTA, LINEANUMERO, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO, IVA, [DESC], PORCENCOMI)
VALUES ({venta}, {linea}, {producto}, {cantidad}, {bruto}, {neto}, {iva}, {desc}, 3)");

        /// <summary>The Detalle rows, each as its given columns joined by '|' (amounts without trailing zeros).</summary>
        public static string[] Filas(DataSet ds, params string[] columnas) => Filas(ds.Tables["Detalle"], columnas);

        /// <summary>
        /// Rows keep the table's order, so a test's expected array also fixes the order the report
        /// produces.
        /// </summary>
        public static string[] Filas(DataTable t, params string[] columnas) =>
            t.Rows.Cast<DataRow>().Select(r => Fila(r, columnas)).ToArray();

        /// <summary>
        /// Decimals print with at most two decimals and no trailing zeros, so 110000.00 becomes
        /// 110000 and 15.714 becomes 15.71. A DBNull prints as an empty string, which is why a
        /// missing amount shows as two adjacent pipes.
        /// </summary>
        public static string Fila(DataRow r, params string[] columnas) =>
            string.Join("|", columnas.Select(c => r[c] is decimal d ? d.ToString("0.##", CultureInfo.InvariantCulture) : Convert.ToString(r[c])));

        /// <summary>
        /// Only the first header row is read.
        /// </summary>
        public static DataRow Cab(DataSet ds) => ds.Tables["Cabecera"].Rows[0];
    }
}
