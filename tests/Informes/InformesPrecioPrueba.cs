/*
 * Checks the two price-setup reports, list types and price priorities, against rows seeded for
 * company 1 and one row for company 2 that must not appear. Each test rebuilds the database
 * through Base and reads report rows as pipe-joined values of the named columns.
 */
using Xunit;
using static InformesPruebas.D;

namespace InformesPruebas
{
    public class InformesPrecioPrueba
    {
        public InformesPrecioPrueba()
        {
            Base();
            Sql(@"INSERT INTO TIPOLISTA (CODLISTA, NUMLISTA, DESLISTA, CODMONEDA, CODLISTABASE, PORCENTAJE, REDONDEO, CODEMPRESA) VALUES
(1, '10', 'MAYORISTA', 1, NULL, 0, 0, 1), (2, '9', 'MINORISTA', 2, 1, 10, 50, 1), (3, '2', 'OTRA', 1, NULL, 0, 0, 2);
INSERT INTO PRECIOPRIORIDAD (CODPRIORIDAD, NUMPRIORIDAD, DESPRIORIDAD, ORDEN, CODEMPRESA) VALUES
(1, '10', 'CLIENTE', 2, 1), (2, '9', 'LISTA', 1, 1), (3, '1', 'OTRA', 1, 2);");
        }

        [Fact]
        public void InfTIpoListaPrecioPorNumeroConMonedaYListaBase()
        {
            // MINORISTA shows its currency DOLARES, its base list MAYORISTA, and 10 and 50 from
            // PORCENTAJE and REDONDEO. MAYORISTA has no base list, so that column is empty.
            var ds = Inf().InfTIpoListaPrecio(1, "LISTAS");
            Assert.Equal(new[] { "9|MINORISTA|DOLARES|MAYORISTA|10|50", "10|MAYORISTA|GUARANIES||0|0" },
                Filas(ds, "Campo1", "Campo2", "Campo4", "Campo5", "Numero1", "Numero2"));
            Assert.Equal("LA EMPRESA|LISTAS", Fila(Cab(ds), "Campo1", "Campo2"));
        }

        [Fact]
        public void InfPrecioPrioridadPorNumero()
        {
            var ds = Inf().infPrecioPrioridad(1);
            Assert.Equal(new[] { "9|LISTA|1", "10|CLIENTE|2" }, Filas(ds, "Campo1", "Campo2", "Numero1"));
            Assert.Equal("LA EMPRESA", Cab(ds)["Campo1"]);
        }

        [Fact]
        public void ConOtroTipoAmbosInformesOrdenanElCodigoComoTexto()
        {
            // With type 0 both reports put "10" before "9", which is text order rather than
            // numeric order.
            Assert.Equal(new[] { "10", "9" }, Filas(Inf().InfTIpoListaPrecio(0), "Campo1"));
            Assert.Equal(new[] { "10", "9" }, Filas(Inf().infPrecioPrioridad(0), "Campo1"));
        }
    }
}
